' Input settings for a day-to-day price comparison signal: the comparison direction, the
' historical price point to compare, the signal to emit and how many trading days back to look.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.API
Imports garleDor.Addin
Imports garleDor.Data

#Region "Input"

<Serializable()>
Public NotInheritable Class TradingDayComparisonInput
    Inherits QuoteSignalInput

    Enum EnumSignalConditions
        Below
        Above
    End Enum

    <Display(Description:="Specifies the condition for comparing.")>
    Public Property [When] As EnumSignalConditions = EnumSignalConditions.Above

    <Display(Description:="Specifies the type of price for comparing.")>
    Public Property Price_Type As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.lastTrade


    <Display(Description:="Specifies the type of signal to emit when conditions are valid.")>
    Public Property This_Signals As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Buy

    Private _Days_Back As Integer = 1
    <Display(Description:="Day to select from current day. Must be 1 or greater. Weekends will be avoided.")>
    Public Property Days_Back As Integer
        Get
            Return _Days_Back
        End Get
        Set(value As Integer)
            ' Values below 1, including zero and negatives, are clamped to 1 rather than rejected,
            ' so Days_Back is always at least 1.
            If value < 1 Then value = 1
            _Days_Back = value
        End Set
    End Property

    ''' <summary>
    ''' This is a Friend field rather than a property, so only code in the same assembly can change
    ''' it, and it starts as true.
    ''' </summary>
    Friend Avoid_Weekends As Boolean = True

End Class

#End Region
