Namespace Addin

    ''' <summary>
    ''' The input of an add-in that reads a chart: besides symbol, interval and time span it may carry
    ''' the chart's own date range and extra request instructions (several days back).
    ''' </summary>
    <Serializable()> Public Class InputIndicatorBase : Inherits InputBase

        <Attributes.HideFormMember()> Public Property Chart_DateStart As Date
        <Attributes.HideFormMember()> Public Property Chart_DateEnd As Date
        ''' <summary>The variable name under which the formula editor reads this technical's value.</summary>
        <Attributes.HideFormMember()> Public Property _Formula_Variable As String
        <Attributes.HideFormMember()> Public Property AdditionalChartRequestInstructions As Data.HistoricalQuoteDataRequest

    End Class

End Namespace
