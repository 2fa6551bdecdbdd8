Namespace Addin

    ''' <summary>
    ''' An add-in as a chart, screener, condition or price tower uses it: the catalogue entry (Addin),
    ''' its configured input (Input) and the loaded solution (AddinSolution, not saved). Saved as
    ''' XML with the input's assembly and class, so loading creates the add-in's own input again.
    ''' </summary>
    <Serializable()> Public Class InputAndAddinReference : Inherits Abstracts.BaseAbstract

        Private Const AddinKey As String = "Addin"
        Private Const InputKey As String = "Input"

        <NonSerialized()> Private _AddinSolution As Object

        Public Sub New()
        End Sub

        Public Sub New(Addin As AddinClassInfo)
            Me.Addin = Addin
        End Sub

        Public Sub New(Addin As AddinClassInfo, Input As InputBase)
            Me.Addin = Addin
            Me.Input = Input
        End Sub

        ''' <summary>A reference read back from the XML that Save wrote.</summary>
        Public Sub New(e As XElement)
            Load(e)
        End Sub

        Public Property Addin As AddinClassInfo
        Public Property Input As InputBase
        Public Property SignalType As SignalOutputItem.EnumSignalType
        Public Property Visible As Boolean = True
        ''' <summary>The data route and times the trigger runs in, handed on to its add-in.</summary>
        Public Property DataSourceContext As New Data.DataSourceContext

        ''' <summary>The loaded add-in instance; the host loads it again after a reload.</summary>
        Public Property AddinSolution As Object
            Get
                Return _AddinSolution
            End Get
            Set(value As Object)
                _AddinSolution = value
            End Set
        End Property

        ''' <summary>The title lists show: the add-in's title and its input's subtitle.</summary>
        Public ReadOnly Property Title As String
            Get
                If Addin Is Nothing Then Return Nothing
                If Input Is Nothing OrElse String.IsNullOrWhiteSpace(Input.SubTitle) Then Return Addin.Title
                Return Addin.Title & " " & Input.SubTitle.Trim
            End Get
        End Property

        ''' <summary>Tells lists that show Title that it changed (after the input was edited).</summary>
        Public Sub UpdateTitle()
            NotifyChange("Title")
        End Sub

        ''' <summary>True when both the add-in entry and its input are there.</summary>
        Public ReadOnly Property IsPopulated As Boolean
            Get
                Return Addin IsNot Nothing AndAlso Input IsNot Nothing
            End Get
        End Property

        Public Overrides Function Save() As XElement
            Dim r As XElement = MyBase.Save()
            If Addin IsNot Nothing Then r.Add(New XElement(AddinKey, Addin.Save()))
            If Input IsNot Nothing Then
                Dim i As XElement = Input.Save()
                i.SetAttributeValue("MappedAssemblyReferenceDLL", Input.MappedAssemblyReferenceDLL)
                i.SetAttributeValue("MappedAssemblyReferenceTypeName", Input.MappedAssemblyReferenceTypeName)
                r.Add(New XElement(InputKey, i))
            End If
            Return r
        End Function

        Public Overrides Sub Load(e As XElement)
            If e Is Nothing Then Return
            MyBase.Load(e)
            Addin = Nothing
            If e.Element(AddinKey) IsNot Nothing AndAlso e.Element(AddinKey).Elements.Any Then
                Addin = New AddinClassInfo
                Addin.Load(e.Element(AddinKey).Elements.First)
            End If
            Input = Nothing
            If e.Element(InputKey) IsNot Nothing AndAlso e.Element(InputKey).Elements.Any Then
                Input = TryCast(CreateObjectInstanceFromMappedAssemblyReference(InputKey, e), InputBase)
            End If
        End Sub

        ''' <summary>A copy through the saved form: entry and input are new objects; the loaded solution is shared.</summary>
        Public Overrides Function Copy() As Object
            Dim r As New InputAndAddinReference
            r.Load(Me.Save())
            r.AddinSolution = Me.AddinSolution
            Return r
        End Function

    End Class

End Namespace
