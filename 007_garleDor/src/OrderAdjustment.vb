' An order-type strategy utility that turns an OrderAdjustmentInput into a
' StrategyUtilityOrderAdjustment and returns it inside a StrategyUtilityOutput. GetData first
' checks the input's validity. Invalid input returns only the input's errors. Valid input is
' copied onto a new adjusted order. When the quantity is applied as a dollar amount, that amount
' is converted to a share count from the symbol's current quote before the order is added to the
' output.
#Region " Imports "

Imports garleDor.Addin

#End Region

#Region " OrderAdjustment "

<Serializable()>
Public NotInheritable Class OrderAdjustment
    Inherits StrategyUtilityBase

#Region " AddinInfo "

    Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim R As New Addin.AddinClassInfo
            With R
                .UniqueGUID = "AE395E55-A9DA-4D58-A9CF-B685BCB82D8B"
                .AddinType = AddinClassInfo.EnumAddinType.Order
                .Title = "[i] Order Adjustment"
                .Description = "Grants the ability to adjust certain parameters of an order prior to placement."
                .QuickInfoURL = "http://www.addinhelp.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/Strategy_Utility/20_Order_Adjustment.htm"
                .Version = 2
                .Released = #4/15/2015#
            End With
            Return R
        End Get
    End Property

#End Region

    Public Function GetData(e As OrderAdjustmentInput) As StrategyUtilityOutput

        Dim OutputData As New StrategyUtilityOutput
        If Not e.IsValid Then
            OutputData.Errors.Clear()
            OutputData.Errors.Add(e.Errors)
            ' Makes sure the failed output carries at least one error even when the input reported
            ' no messages, so callers can rely on HasErrors.
            If Not OutputData.Errors.HasErrors Then OutputData.Errors.Add("Check input")
            Return OutputData
        Else
            Dim AdjustedOrder As New StrategyUtilityOrderAdjustment
            AdjustedOrder.CopyFrom(e)

            ' Conversion runs only when the quantity is applied and is given in dollars.
            ' By_Shares_or_Lots keeps the quantity copied by CopyFrom.
            If e.Apply_Quantity AndAlso e.Conversion_Type = Abstracts.MarketMath.EnumShareConversionType.By_Dollar_Amount Then
                Dim Quote = e.garleDor.Data.Quote(e.Symbol)
                ' Quote?.IsDataReady yields Nothing for a missing quote, and If treats Nothing as
                ' False, so a missing quote and an unready quote both take the error branch.
                If Quote?.IsDataReady Then
                    ' Here orderedQuantity holds a money amount. CInt rounds the Single to a whole
                    ' number before ConvertShares is asked to round the share result Down.
                    AdjustedOrder.orderedQuantity = Abstracts.MarketMath.ConvertShares(Quote, e.Convert_Using, CInt(e.orderedQuantity), e.Conversion_Type, Abstracts.MarketMath.EnumShareConversionTypeRoundingDirection.Down, 0)
                Else
                    OutputData.Errors.Add("Quote not Ready : can't convert shares from dollar amount.")
                    ' Returns without adding AdjustedOrder, so no unconverted dollar amount is
                    ' emitted as a share quantity.
                    Return OutputData
                End If
            End If

            OutputData.Add(AdjustedOrder)

            Return OutputData
        End If

    End Function

End Class

#End Region
