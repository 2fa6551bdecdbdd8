Namespace Addin

    ''' <summary>
    ''' A change a utility asks the host to make to its order: each Apply_ flag switches one change
    ''' on. Its properties carry the names of the adjusting inputs, so CopyFrom(input) fills it.
    ''' </summary>
    <Serializable()> Public Class StrategyUtilityOrderAdjustment : Inherits StrategyUtilityOutputItem

        Public Enum EnumExpirationType
            Time_Added_To_Input_System_Date_Time = 0
            Interval_Count
        End Enum

        Public Property Apply_Symbol As Boolean
        Public Property Symbol As String
        Public Property Apply_Account As Boolean
        Public Property AccountID As String
        Public Property Apply_Quantity As Boolean
        Public Property orderedQuantity As Single
        Public Property Apply_Order_Action As Boolean
        Public Property orderAction As Abstracts.OrderBase.enumOrderAction
        Public Property Apply_Order_Term As Boolean
        Public Property Order_Term As Abstracts.OrderBase.EnumOrderTerm
        Public Property Apply_Order_Expiration As Boolean
        Public Property Expiration_Unit As EnumExpirationType
        Public Property Expiration_Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
        Public Property Expiration_Offset As Decimal

        Public Overrides ReadOnly Property Type As EnumStrategyUtilityOutputItemType
            Get
                Return EnumStrategyUtilityOutputItemType.OrderAdjustment
            End Get
        End Property

    End Class

End Namespace
