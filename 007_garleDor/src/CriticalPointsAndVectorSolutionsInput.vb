' Wraps a choice between two solution input objects and forwards nearly every form and signal call
' to the one chosen by Solution. This covers subtitle, safety check, property generation, data
' binding, display rules and property setting. GetSolution creates each solution object on first
' use and keeps it in _State, so each enum value keeps its own settings object for the life of
' this input. Solution settings are persisted through SolutionData, and Save and Load use Version
' to tell this layout apart from older saved data.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Enums
Imports garleDor.Interfaces
Imports garleDor.Rules
<Serializable()> _
Public Class CriticalPointsAndVectorSolutionsInput
Inherits LocalSignalInputBase
    Implements IDataFormAlternateDataBindingSource
    Implements IDataFormGenerateMultipleProperties
    Implements IGenerateDataFormDisplayRules


#Region " Hidden Form fields"

    ''' <summary>
    ''' The base input's chart and signal fields are overridden only to hide them from the form.
    ''' </summary>
    <HideFormMember()> Public Overrides Property Interval As HistQuoteDataBaseRequest.EnumBarInterval
    <HideFormMember()> Public Overrides Property [Include] As SignalOutputItem.BuySellInclusionFilter
    <HideFormMember()> Public Overrides Property Invert_Signals As Boolean
    <HideFormMember()> Public Overrides Property Normalize_Signal As Boolean
    <HideFormMember()> Public Overrides Property Symbol As String
    <HideFormMember()> Public Overrides Property Time_Span As HistQuoteDataBaseRequest.EnumBarTimeSpan

    <HideFormMember()> Public Property Version As Integer

#End Region


    ''' <summary>
    ''' Order -1000 places this selector ahead of the other fields, and changing it triggers a form
    ''' redraw.
    ''' </summary>
    <Display(Name:="Critical Points Solution Type", Order:=-1000)>
    <FormDisplayReDrawTrigger()>
    Public Overridable Property Solution As EnumSolution

    ''' <summary>
    ''' Reads and writes the settings of whichever solution is current at that moment. Solution must
    ''' therefore already hold its final value before this is set.
    ''' </summary>
    <DataFormGenerateMulitplePropertiesAttribute()> _
    Public Property SolutionData As String
        Get
            Return GetSolution.Save.ToString
        End Get
        Set(value As String)
            GetSolution.LoadFromXMLPart(value)
        End Set
    End Property


    Enum EnumSolution
        Multiple_Technicals
        Relative_Level_Composite
    End Enum

    ''' <summary>
    ''' Holds one solution object per enum value, so switching Solution back and forth keeps each
    ''' object's earlier settings.
    ''' </summary>
    Private _State As New Dictionary(Of EnumSolution, CriticalPointsAndVectorSolutionsInput_BaseClass)


    Friend ReadOnly Property GetSolution As CriticalPointsAndVectorSolutionsInput_BaseClass
        Get
            ' Created through GetInput the first time a Solution value is asked for, then reused.
            If Not _State.ContainsKey(Solution) Then _State.Add(Solution, GetInput)

            Return _State.Item(Solution)

        End Get
    End Property


    Public Overrides Function Save() As XElement
        ' Version is set to 1 before the base save, so saved data is marked with the current
        ' layout.
        Version = 1
        Return MyBase.Save
    End Function
    Public Overrides Sub Load(e As XElement)
        Call MyBase.Load(e)

        ' A Version still 0 after the base load marks older saved data. In that case the current
        ' solution object reads its settings from the same element instead of through
        ' SolutionData.
        If Version = 0 Then
            GetSolution.Load(e)
        End If

    End Sub

    Private Function GetInput() As CriticalPointsAndVectorSolutionsInput_BaseClass

        Select Case Solution
            Case EnumSolution.Multiple_Technicals
                Return New CriticalPointsAndVectorSolutionsInput_General
            Case EnumSolution.Relative_Level_Composite
                Return New CriticalPointsAndVectorSolutionsInput_Composite

            Case Else
                Return Nothing
        End Select

    End Function


    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetSolution.SubTitle
        End Get
    End Property
    Public Overrides Function IsSafeRequest() As Boolean
        Return GetSolution.IsSafeRequest

    End Function

    Public Function GenerateMultipleProperties(p As Reflection.PropertyInfo) As List(Of Data.PropertyInfoShell) Implements IDataFormGenerateMultipleProperties.GenerateMultipleProperties
        Return GetSolution.GenerateMultipleProperties(p)
    End Function

    Public Function GetAlternateDataBindingSource(p As Reflection.PropertyInfo) As Object Implements IDataFormAlternateDataBindingSource.GetAlternateDataBindingSource
        ' Generated fields carry their source object and bind to it directly. Solution binds to
        ' this object, and any other property is resolved by the solution object.
        If TypeOf p Is PropertyInfoShell AndAlso DirectCast(p, PropertyInfoShell).SourceObject IsNot Nothing Then
            Return DirectCast(p, PropertyInfoShell).SourceObject
        End If
        If p.Name = "Solution" Then Return Me

        Return Me.GetSolution.GetAlternateDataBindingSource(p)

    End Function
    Public Function GetPropertyInfoForCustomDatabinding(SourceObject As Object, PropertyName As String) As Reflection.PropertyInfo Implements garleDor.Interfaces.IDataFormAlternateDataBindingSource.GetPropertyInfoForCustomDatabinding
        Return GetSolution.GetPropertyInfoForCustomDatabinding(SourceObject, PropertyName)
    End Function

    Public Overrides Function GetIconName(ByVal info As AddinClassInfo) As String
        Return "Addin_CriticalPointsAndVectorSolutions.png"
    End Function

    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Return GetSolution.GetDataFormDisplayRules(PropertyName)
    End Function

    Public Sub SetPropertyValue(PropertyName As String, Value As Object) Implements IDataFormAlternateDataBindingSource.SetPropertyValue
        Dim SolutionInputObject = GetSolution

        ' The solution object handles the assignment itself when it implements the binding
        ' interface. Otherwise the value is set by name through its SuperSubBaseAbstract base.
        If TypeOf SolutionInputObject Is IDataFormAlternateDataBindingSource Then
            DirectCast(SolutionInputObject, IDataFormAlternateDataBindingSource).SetPropertyValue(PropertyName, Value)
        Else
            DirectCast(SolutionInputObject, SuperSubBaseAbstract).SetPropertyByName(PropertyName, Value)
        End If
    End Sub
End Class
