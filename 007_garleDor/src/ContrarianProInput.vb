' Holds the settings for a quote signal that acts on candles. The settings cover a size range, an
' actionable fraction of the candle, and where, on which price, and in which context to trigger.
' The interval and time span are exposed through interfaces. No validation of these values appears
' here.
Imports System.Windows
Imports garleDor.Data
Imports garleDor.Extensions

Public NotInheritable Class ContrarianProInput
    Inherits Addin.QuoteSignalInput
    Implements Interfaces.IInputInterval
    Implements Interfaces.IInputTimeSpan


    <ComponentModel.DataAnnotations.Display(Description:="Minimum size of candle to be considered.")>
    Public Property Minimum_Candle_Size As Decimal
    <ComponentModel.DataAnnotations.Display(Description:="Maximum size of candle to be considered.")>
    Public Property Maximum_Candle_Size As Decimal
    <ComponentModel.DataAnnotations.Display(Description:="Percentage of candle deemed to be actionable. Valid values are decimals ranging from 0 to 1.")>
    Public Property Percentage As Decimal = 0.1
    <ComponentModel.DataAnnotations.Display(Description:="Specifies where to trigger.")>
    Public Property Trigger_Location As DataHelper.EnumLevelAboveBelowType = DataHelper.EnumLevelAboveBelowType.Below
    <ComponentModel.DataAnnotations.Display(Description:="Specifies what type of price will trigger.")>
    Public Shadows Property Trigger_Price As Abstracts.CommonShared.EnumQuotePriceType
    <ComponentModel.DataAnnotations.Display(Description:="Specifies context of order.")>
    Public Property Trigger_Target As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.In_Event
    ''' <summary>
    ''' Because these properties shadow the base members, code that reaches this object through a
    ''' base-class reference gets the base property. Code that goes through the interface, or
    ''' through this type, gets this one. Interval defaults to M5. Time_Span has no initializer, so
    ''' it starts at its enum's zero value.
    ''' </summary>
    Public Shadows Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval = HistQuoteDataBaseRequest.EnumBarInterval.M5 Implements Interfaces.IInputInterval.Interval
    Public Shadows Property Time_Span As HistQuoteDataBaseRequest.EnumBarTimeSpan Implements Interfaces.IInputTimeSpan.Time_Span

End Class
