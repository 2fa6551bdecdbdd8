Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Interfaces
Imports garleDor.Rules

''' <summary>
''' Wraps one input object per swing point solution and hands settings, form binding and signal
''' work to the one picked by Solution.
''' </summary>
<Serializable()>
Public Class Swing_Point_Solutions_Input
    Inherits LocalSignalInputBase
    Implements IDataFormAlternateDataBindingSource
    Implements IDataFormGenerateMultipleProperties
    Implements IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Each value keys one cached solution input; Candlesticks maps to the candlestick input and
    ''' every other value to the multiple technicals input.
    ''' </summary>
    Enum EnumSolution
        Multiple_Technicals
        Candlesticks
    End Enum

    <Display(Name:="Swing Point Solution Type", Order:=-1000)>
    <FormDisplayReDrawTrigger()>
    Public Overridable Property Solution As EnumSolution

    ''' <summary>The picked solution's settings; Solution must be set before this value.</summary>
    <DataFormGenerateMulitplePropertiesAttribute()>
    Public Property SolutionData As String
        Get
            ' Reads through GetSolution, so the saved text holds only the current solution's
            ' settings; other cached solutions are left out.
            Return GetSolution.Save.ToString
        End Get
        Set(value As String)
            ' Loads into whichever input Solution names at that moment, so restoring this before
            ' Solution puts the settings into the wrong solution input.
            GetSolution.LoadFromXMLPart(value)
        End Set
    End Property

    ''' <summary>One cached input per solution, so switching keeps each one's settings.</summary>
    Private _State As New Dictionary(Of EnumSolution, Swing_Point_Solutions_Input_BaseClass)

    Friend ReadOnly Property GetSolution As Swing_Point_Solutions_Input_BaseClass
        Get
            ' Inputs are created on first access, so each enum value gets at most one input for
            ' the life of this object.
            If Not _State.ContainsKey(Solution) Then
                ' The CType gives both branches of If the common base type; any value other than
                ' Candlesticks, even an undefined number, gets a multiple technicals input.
                _State.Add(Solution, If(Solution = EnumSolution.Candlesticks, CType(New Swing_Point_Solutions_Input_Candlesticks, Swing_Point_Solutions_Input_BaseClass), New Swing_Point_Solutions_Input_Mutiple_Technicals))
            End If
            Return _State.Item(Solution)
        End Get
    End Property

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The solution title and that input's own subtitle are joined with one space.
            Return GetSolution.GetSolutionTitle & " " & GetSolution.SubTitle
        End Get
    End Property

    ''' <summary>
    ''' This member and the interface members below all forward to the current solution, so their
    ''' results follow any change to Solution.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return GetSolution.IsSafeRequest
    End Function

    Public Function GenerateMultipleProperties(p As Reflection.PropertyInfo) As List(Of PropertyInfoShell) Implements IDataFormGenerateMultipleProperties.GenerateMultipleProperties
        Return GetSolution.GenerateMultipleProperties(p)
    End Function

    Public Function GetAlternateDataBindingSource(p As Reflection.PropertyInfo) As Object Implements IDataFormAlternateDataBindingSource.GetAlternateDataBindingSource
        ' Generated shell properties that carry their own source object bind to it before any
        ' other rule applies.
        If TypeOf p Is PropertyInfoShell AndAlso DirectCast(p, PropertyInfoShell).SourceObject IsNot Nothing Then
            Return DirectCast(p, PropertyInfoShell).SourceObject
        End If
        ' Solution is declared on this wrapper, not on the solution inputs, so it binds here
        ' instead of being forwarded.
        If p.Name = NameOf(Solution) Then Return Me
        Return GetSolution.GetAlternateDataBindingSource(p)
    End Function

    Public Function GetPropertyInfoForCustomDatabinding(SourceObject As Object, PropertyName As String) As Reflection.PropertyInfo Implements IDataFormAlternateDataBindingSource.GetPropertyInfoForCustomDatabinding
        Return GetSolution.GetPropertyInfoForCustomDatabinding(SourceObject, PropertyName)
    End Function

    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Return GetSolution.GetDataFormDisplayRules(PropertyName)
    End Function

    Public Sub SetPropertyValue(PropertyName As String, Value As Object) Implements IDataFormAlternateDataBindingSource.SetPropertyValue
        GetSolution.SetPropertyValue(PropertyName, Value)
    End Sub

End Class
