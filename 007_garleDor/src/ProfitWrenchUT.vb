Imports garleDor.Abstracts
Imports garleDor.Addin

<Serializable> _
Public NotInheritable Class ProfitWrenchUT
    Inherits StrategyUtilityBase

#Region " AddinClassInfo "

    ''' <summary>
    ''' A new info object is built on every read rather than cached.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            ' The title and description are set in the initializer and the identity fields in the
            ' With block below, so each read returns a fully populated object.
            Dim _AddinInfo As AddinClassInfo = New AddinClassInfo With {.Title = "[i] Profit Wrench",
                                                        .Description = "Special profit locking stop utilizing multiple stages and triggers to trap profit. This solution only adjust the order leg stop dynamically . "}
            With _AddinInfo
                .UniqueGUID = "D0C5F3F9-4D31-43C0-A33A-D74080DF5086"
                ' Registering the utility as a Trigger fits what GetData returns: a single true
                ' status when the price condition is met.
                .AddinType = AddinClassInfo.EnumAddinType.Trigger
                .Released = #5/2/2016#
                .QuickInfoURL = "http://www.vendor.example/DataWarehouse/Help/Manual/05_Working_With_Vendor/_Strategies/Strategy_Reference/Triggers/20_Profit_Wrench.htm"
            End With
            Return _AddinInfo
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Wraps the shared profit wrench calculation for the strategy framework. The input goes
    ''' unchanged to ProfitWrench.GetDataShared, and only the PriceConditionMet flag and the errors
    ''' of its result reach the generic output.
    ''' </summary>
    Public Function GetData(e As ProfitWrenchInput) As Addin.StrategyUtilityOutput
        Dim _StrategyTriggerOutput As New StrategyUtilityOutput

        Dim _ProfitWrenchTriggerOutput As ProfitWrenchTriggerOutput = ProfitWrench.GetDataShared(e)
        ' Success adds one status item. Otherwise the output has no items and carries whatever
        ' errors the profit wrench returned.
        If _ProfitWrenchTriggerOutput.PriceConditionMet Then
            _StrategyTriggerOutput.Add(New Addin.StrategyUtilityItemStatus(True))
        Else
            _StrategyTriggerOutput.Errors.Add(_ProfitWrenchTriggerOutput.Errors)
        End If
        _ProfitWrenchTriggerOutput = Nothing
        ' A new output object is built on every call, so results are never shared between calls.
        Return _StrategyTriggerOutput
    End Function

End Class
