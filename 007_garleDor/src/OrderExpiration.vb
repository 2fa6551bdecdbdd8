' Turns order expiration input into an order adjustment flagged to apply expiration, but only once
' quote data for the input symbol is ready. Invalid input, or quote data that is not ready, yields
' an output with errors and no adjustment.
Imports garleDor.Interfaces
Imports garleDor.Abstracts
Imports garleDor.Addin

<Serializable()>
Public NotInheritable Class OrderExpiration
    Inherits StrategyUtilityBase


    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim i As New AddinClassInfo With {
            .Title = "[i] Order Expiration",
            .Description = "Grants the ability to cancel an order after a specified time."
            }
            i.UniqueGUID = "1BCD167B-D459-4259-9435-2A856043DCDE"
            i.AddinType = AddinClassInfo.EnumAddinType.StrategyUtility
            i.Version = 2
            i.Released = New Date(2015, 4, 15)
            Return i
        End Get
    End Property


    Public Function GetData(e As OrderExpirationInput) As StrategyUtilityOutput
        Dim Result As New StrategyUtilityOutput
        If Not e.IsValid Then
            Result.Errors.Clear()
            Result.Errors.Add(e.Errors)
            ' When the input reports itself invalid but supplies no error text, this guarantees
            ' the output still carries at least one error.
            If Not Result.Errors.HasErrors Then Result.Errors.Add("Check input")
            Return Result
        End If

        ' Readiness is checked through this utility's own garleDor instance rather than the one on
        ' the input.
        If Me.garleDor.Data.Quote(e.Symbol).IsDataReady Then

            Dim so As New StrategyUtilityOrderAdjustment
            so.CopyFrom(e)
            so.Apply_Order_Expiration = True
            Result.Add(so)
        Else
            Result.Errors.Add("Quote not Ready input")
        End If

        Return Result

    End Function


End Class
