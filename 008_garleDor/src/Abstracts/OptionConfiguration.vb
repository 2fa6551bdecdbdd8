Imports System.ComponentModel

Namespace Abstracts
    ''' <summary>
    ''' The root of an option strategy (an *.OptionOrderType file): its title, description, icon,
    ''' summary and warning, and the stock and option legs, which the builder may keep in leg
    ''' containers until the strategy is saved.
    ''' </summary>
    <Serializable()>
    <Bindable(True)>
    Public Class OptionConfiguration
        Inherits OptionConfigurationBase

        Public Sub New()
        End Sub

        Public Sub New(e As XElement)
            MyBase.New(e)
        End Sub

        <Bindable(True)> Public Property Title As String
        <Bindable(True)> Public Property Description As String
        <Bindable(True)> Public Property Icon_Image As String
        <Bindable(True)> Public Property StrategySummary As String
        <Bindable(True)> Public Property Warning As String

        Public Function HasDescription() As Boolean
            Return Description <> Nothing
        End Function

        Public Function HasIcon() As Boolean
            Return Icon_Image <> Nothing
        End Function

        Public Function HasWarning() As Boolean
            Return Warning <> Nothing
        End Function

        ''' <summary>The strategy can be saved when every item under the root is valid.</summary>
        Public Function CanSave() As Boolean
            Return AllValid(Me)
        End Function

        Private Shared Function AllValid(e As OptionConfigurationBase) As Boolean
            Dim valid = True
            For Each i In e.Items
                valid = i.IsValid() And AllValid(i) And valid
            Next
            Return valid
        End Function

        ''' <summary>Moves the legs out of their containers to the root, numbered per leg type.</summary>
        Public Sub TransfuseLegs()
            Dim legs = Items.SelectMany(Function(i) If(i.IsLeg, New List(Of OptionConfigurationBase) From {i}, i.Items.Where(Function(l) l.IsLeg).ToList)).ToList
            Items.Clear()
            legs.ForEach(Sub(l) Add(l))
        End Sub

        ''' <summary>The order forms show the root's legs, so the legs are brought to the root first.</summary>
        Public Sub UpdateDisplayForLegs()
            TransfuseLegs()
        End Sub

    End Class
End Namespace
