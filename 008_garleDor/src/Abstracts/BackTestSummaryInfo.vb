' Describes one back-test run for display and binding: the symbol, the span from Starting to
' Ending, the index of the most profitable strategy, and that strategy's profit, fees and net.
' Each date defaults to the moment the object is created. CurentDate is marked to be hidden from
' forms. Strategy_Net is computed from the other two strategy amounts rather than stored.
Imports garleDor.Attributes
Imports System.ComponentModel.DataAnnotations

Namespace Abstracts


    <Serializable()> <System.ComponentModel.Bindable(True)> Public NotInheritable Class BackTestSummaryInfo : Inherits BaseAbstract


        <DisplayFormat(DataFormatString:="C")> _
        Property Symbol As String

        <DisplayFormat(DataFormatString:="ddd MMM d, yyyy")> _
        <Display(Name:="Date")> _
        <HideFormMember()> _
        Property CurentDate As Date = Now


        <Display(Name:="From")> _
        <DisplayFormat(DataFormatString:="ddd MMM d, yyyy")> _
        Property Starting As Date = Now


        <DisplayFormat(DataFormatString:="ddd MMM d, yyyy")> _
        <Display(Name:="To")> _
        Property Ending As Date = Now


        <Display(Description:="Strategy Index of a strategy with the highest profit.")> _
        Property Best_Strategy As Integer = 0

        <DisplayFormat(DataFormatString:="C")> _
        <Display(Description:="Total profit for all days using the same strategy.")> _
        Property Strategy_Profit As Decimal

        <DisplayFormat(DataFormatString:="C")> _
        <Display(Description:="Total Brokerage fees.")> _
        Property Strategy_Fees As Double

        <Display(Description:="Total net profit for all days using the same strategy.")> _
        <DisplayFormat(DataFormatString:="C")> _
        Property Strategy_Net As Double
            Get
                ' Converts the Decimal profit to Double before subtracting the fees, so 120.50
                ' profit with 4.50 fees gives 116. The setter ignores its value.
                Return CDbl(Strategy_Profit) - Strategy_Fees
            End Get
            Set(ByVal value As Double)

            End Set
        End Property

    End Class

End Namespace
