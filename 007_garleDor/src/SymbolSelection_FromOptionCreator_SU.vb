' Picks an option symbol through the shared option-creator lookup and writes it onto an order leg
' as a strategy utility step. The input class adds three settings to the option-creator input:
' which leg to target, whether to set the option only once, and whether to take the underlier from
' the leg. GetData first reads the session flag SetAlready and may fill the underlier from the
' leg's quote. It then calls SymbolSelection_FromOptionCreator.GetDataShared, updates the current
' leg or the root order, and sets the flag.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Helper.ModuleAddinHelper
Imports System.ComponentModel.DataAnnotations

Public NotInheritable Class SymbolSelection_FromOptionCreator_SU_Input
    Inherits SymbolSelection_FromOptionCreator_Input

    Public Enum EnumApplyToLeg
        Current_Leg_Only
        Root_Leg_And_All_Child_Legs
    End Enum

    Public Property Target_Leg As EnumApplyToLeg

    <Display(Description:="Specifies the Option to be set only once. Otherwise it will continually calculate a new option.")>
    Public Property Set_Only_Once As Boolean
    <Display(Description:="If the underlier symbol is not set it will pull it from the order leg.")>
    Public Property Auto_Set_Underlier_From_Leg As Boolean
    ''' <summary>
    ''' With Auto_Set_Underlier_From_Leg on, the base checks are skipped, so an unset underlier is
    ''' not an error here; GetData fills it from the leg's quote before the lookup.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        If Auto_Set_Underlier_From_Leg Then
            Errors.Clear()
        Else
            MyBase.IsValid()
        End If
        Return Not Errors.HasErrors
    End Function
End Class

Public NotInheritable Class SymbolSelection_FromOptionCreator_SU
    Inherits StrategyUtilityBase
    Public Function GetData(ByVal e As SymbolSelection_FromOptionCreator_SU_Input) As StrategyUtilityOutput
        ' The flag is kept in the session and set only after a symbol has been written, so with
        ' Set_Only_Once each later call returns a True status at once without recalculating.
        Dim SetAlready As Boolean = CBool(e.Session.Values("SetAlready", False))
        Dim rv As StrategyUtilityOutput = New StrategyUtilityOutput
        If SetAlready AndAlso e.Set_Only_Once Then
            rv.Add(New StrategyUtilityItemStatus(True))
            Return rv
        End If

        If e.Auto_Set_Underlier_From_Leg Then
            Dim AssociatedQuote = e.garleDor.Data.Quote(e.Symbol)
            ' If the quote has no data yet, a False status is returned without touching the order,
            ' and a later call tries again. An option leg yields its underlier; any other leg
            ' yields its own symbol.
            If AssociatedQuote.IsAnyDataReady Then
                If AssociatedQuote.IsOption Then
                    e.Underlier_Symbol = AssociatedQuote.optionUnderlier
                Else
                    e.Underlier_Symbol = AssociatedQuote.symbol
                End If
                AssociatedQuote = Nothing
            Else
                rv.Add(New StrategyUtilityItemStatus(False))
                Return rv
            End If
        End If

        'If the option creator as an input errorwe will not continue if Auto_Set_Underlier_From_Leg is not enabled
        Dim Result = SymbolSelection_FromOptionCreator.GetDataShared(e)
        ' With the auto-underlier switch on, lookup errors are not returned; the code goes on and
        ' acts only if a symbol came back.
        If Result.Errors.HasErrors AndAlso e.Auto_Set_Underlier_From_Leg = False Then
            rv.Errors.Add(Result.Errors)
            Return rv
        End If

        Dim getOptionResult As String
        getOptionResult = Result.Data.FirstOrDefault
        ' When no option symbol comes back, no leg changes and SetAlready stays unset, so a later
        ' call tries again.
        If getOptionResult <> Nothing Then
            Select Case e.Target_Leg
                Case SymbolSelection_FromOptionCreator_SU_Input.EnumApplyToLeg.Current_Leg_Only
                    Dim ord As OrderBase = e.AssociatedOrderInfo.AssociatedOrder
                    ord.Quote = New Quote(getOptionResult)
                    ord.orderAction = Order.ConvertOrderAction(e.AssociatedOrderInfo.AssociatedOrder.orderAction, Quote.EnumType.Option)
                Case SymbolSelection_FromOptionCreator_SU_Input.EnumApplyToLeg.Root_Leg_And_All_Child_Legs
                    ' For the root-and-children case, the new quote goes on the root order, but
                    ' its action is converted from the current leg's action, not the root's. A
                    ' missing root ends with an error and no change.
                    Dim ordBase As Order = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
                    If ordBase Is Nothing Then
                        rv.Errors.Add("Requires Root order")
                        Return rv
                    End If
                    ordBase.Quote = New Quote(getOptionResult)
                    ordBase.orderAction = Order.ConvertOrderAction(e.AssociatedOrderInfo.AssociatedOrder.orderAction, Quote.EnumType.Option)
                    ordBase.SyncOrderSymbol()
            End Select
            rv.Add(New StrategyUtilityItemStatus(True))
            e.Session.Values("SetAlready") = True
        End If

        Return rv
    End Function
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Dim ai As AddinClassInfo = New AddinClassInfo With {.Title = "[i] Option Auto Selector", .Description = "Selects option automatically based on various criteria i.e. ATM offsets and other criteria."}
            ai.UniqueGUID = "257F153D-29A0-42A9-B0E8-03C57741DF10"
            ai.AddinType = AddinClassInfo.EnumAddinType.Strategy_Utility
            ai.Released = New Date(2016, 5, 12)
            Return ai
        End Get
    End Property

End Class
