Imports System.Globalization

Namespace Abstracts

    ''' <summary>
    ''' The values a back-test optimisation tries for one property of an input (PropertyName of
    ''' the input ItemGUID). It steps through SelectedValues like one wheel of an odometer:
    ''' IncrementFactorial moves to the next value, IsComplete is true past the last one.
    ''' </summary>
    <Serializable()> Public Class OptimizationSetting
        Inherits BaseAbstract

        Public Enum EnumSourceType
            Numeric
            [Boolean]
            [Enum]
        End Enum

        Public Property PropertyName As String
        Public Property Enabled As Boolean
        Public Property SourceType As EnumSourceType
        Public Property CurrentIndex As Integer
        Public Property SelectedValues As New List(Of Decimal)

        Public Function HasSettingsAndEnabled() As Boolean
            Return Enabled AndAlso HasSettings()
        End Function

        Public Function HasSettings() As Boolean
            Return SelectedValues IsNot Nothing AndAlso SelectedValues.Count > 0
        End Function

        Public Sub Initialize()
            ResetIndex()
        End Sub

        Public Sub ResetIndex()
            CurrentIndex = 0
        End Sub

        Public Sub IncrementFactorial()
            CurrentIndex += 1
        End Sub

        Public Function IsComplete() As Boolean
            Return CurrentIndex >= SelectedValues.Count
        End Function

        ''' <summary>The value at the current index, typed as the property expects; invalid past the end.</summary>
        Public Function GetCurrentValue() As OptimizationSettingResult
            If CurrentIndex < 0 OrElse CurrentIndex >= SelectedValues.Count Then Return New OptimizationSettingResult
            Dim v As Decimal = SelectedValues(CurrentIndex)
            Select Case SourceType
                Case EnumSourceType.Boolean : Return New OptimizationSettingResult(v <> 0)
                Case EnumSourceType.Enum : Return New OptimizationSettingResult(CInt(v))
                Case Else : Return New OptimizationSettingResult(v)
            End Select
        End Function

        ''' <summary>Saves the properties and the selected values (invariant culture, separated by ';').</summary>
        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            SaveAttribute(x, "SelectedValues", String.Join(";", SelectedValues.Select(Function(v) v.ToString(CultureInfo.InvariantCulture)).ToArray))
            Return x
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            SelectedValues = New List(Of Decimal)
            Dim s = LoadAttribute(e, "SelectedValues")
            If String.IsNullOrEmpty(s) Then Exit Sub
            For Each p In s.Split(";"c)
                SelectedValues.Add(Decimal.Parse(p, CultureInfo.InvariantCulture))
            Next
        End Sub

    End Class

End Namespace
