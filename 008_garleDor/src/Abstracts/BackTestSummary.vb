' Holds the totals of a back test: profit shown as currency, winning and losing day counts, wins
' and losses, plus counts of entries, exits, targets hit and stop-outs that only this assembly can
' reach.
Imports System.ComponentModel.DataAnnotations

Namespace Abstracts


    <Serializable()> <System.ComponentModel.Bindable(True)> Public NotInheritable Class BackTestSummary : Inherits BaseAbstract

        <DisplayFormat(DataFormatString:="C")> _
        Property Profit As Decimal

        ''' <summary>
        ''' Derived as Winning_Days + Losing_Days, so 3 winning and 2 losing days give 5; the setter
        ''' discards its value.
        ''' </summary>
        Property Days_Traded As Integer
            Get
                Return Winning_Days + Losing_Days
            End Get
            Set(value As Integer)
            End Set
        End Property

        Property Winning_Days As Integer

        Property Losing_Days As Integer

        Property Wins As Integer

        Property Losses As Integer

        Friend Property Entering_Trades As Integer

        Friend Property Exiting_Trades As Integer

        Friend Property Targets_Hit As Integer

        Friend Property Stopped_Out As Integer

    End Class

End Namespace
