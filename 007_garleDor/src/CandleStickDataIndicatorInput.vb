Imports System.Windows.Media

''' <summary>
''' Holds the settings the candle stick indicator reads: the price type, whether to average and how,
''' and the window shift and size. The indicator passes this object straight to
''' DataHelper.GetSelectionData, and the window members implement the selection interface. The base
''' flag color is hidden from the generated form, and a drawing pen is added.
''' </summary>
Public NotInheritable Class CandleStickDataIndicatorInput
    Inherits Addin.SignalInput
    Implements Interfaces.IGenerateDataFormDisplayRules
    Implements Interfaces.IHistoricalDataWindowSelection

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The subtitle is produced by the base class's automatic input title.
            Return Me.GetAutoInputTitle
        End Get
    End Property

    <ComponentModel.DataAnnotations.Display(Description:="Specifies what type of price will be observed.")>
    Public Overloads Property Price_Type As Data.HistoricalDataPoint.EnumPricePointType

    Public Overloads Property Apply_Math_Average As Boolean
    Public Overloads Property Calculation_Type As Enums.EnumMathAverageType

#Region "Implement Interfaces"

#Region "IHistoricalDataWindowSelection"

    <ComponentModel.DataAnnotations.Display(Name:="Selection Shift", Description:="Specifies the amount to shift the candle selection in the past from the current candle.")>
    Public Overloads Property Selection_Shift As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift
    Public Overloads Property Selection_Window_Size As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size

#End Region

#Region "IGenerateDataFormDisplayRules"

    ''' <summary>
    ''' Returns a fresh default rule whatever the property name is, so no property gets a custom
    ''' display rule here.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Return New Rules.DataFormDisplayRule
    End Function

#End Region

#End Region

#Region "Hide Base Properties"
    ''' <summary>
    ''' Overloads shadows the base member so the attribute can hide it from the form.
    ''' </summary>
    <Attributes.HideFormMember> Public Overloads Property Flag_Color As Color
#End Region

    <ComponentModel.DataAnnotations.Display(Name:="Pen Color", Order:=1000)>
    Public Property Period_Color As Pen = New Pen(New SolidColorBrush(Colors.Black), 1)

End Class
