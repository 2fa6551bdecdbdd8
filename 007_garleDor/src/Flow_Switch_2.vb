' Decides whether a strategy step may proceed by checking one order tied to it against a
' long/short and asset-type rule. Flow_Switch_2Input holds the user's choices.
' Flow_Switch_2.GetData first validates that input, then picks the target order: either the
' associated root order, the current leg, or a first/last entering or exiting entry in the root
' order's OrderHistory. It then tests direction first and asset type second. It returns a
' StrategyUtilityOutput holding one status item whose Value is the pass/fail result, plus an error
' message whenever the result is false.
Imports garleDor.Addin
Imports garleDor.Abstracts
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes

<Serializable>
Public NotInheritable Class Flow_Switch_2Input
    Inherits StrategyUtilityInput

    <Display(Name:="Source", Description:="Specifies the source order to observe.")>
    <FormDisplayTrigger()>
    Public Property Target As EnumTarget

#Region "Order Information"
    ''' <summary>
    ''' Root and current-leg targets are taken directly from the associated order info; the four
    ''' first/last members search the root order's OrderHistory instead.
    ''' </summary>
    Public Enum EnumTarget
        Associated_Root_Order
        Associated_Current_Order_Leg
        Associated_First_Entry_Order
        Associated_Last_Entry_Order
        Associated_First_Exiting_Order
        Associated_Last_Exiting_Order
    End Enum

    <Display(Description:="Specifies target to be long or short.")>
    Public Property Order_Type As EnumOrderType

    Public Enum EnumOrderType
        [Long]
        [Short]
    End Enum

#End Region

#Region "Market Information"

    <Display(Description:="Specifies the type of asset to observe.")>
    Public Property Asset_Type As EnumAssetType

    Public Enum EnumAssetType
        ''' <summary>
        ''' Auto_Detect has no case in GetData, so no asset check is applied and the long/short
        ''' result stands as the final Value.
        ''' </summary>
        Auto_Detect
        [Option]
        Stock_ETF
    End Enum

#End Region

    Public Overrides Function GetIconName(a As AddinClassInfo) As String
        Return "Addin_Flow_Switch_Reading.png"
    End Function

    ''' <summary>
    ''' Symbol, Interval and Time_Span are hidden from the form, and GetData never reads them.
    ''' </summary>
    <HideFormMember()>
    Public Overrides Property Symbol As String
    <HideFormMember()>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
    <HideFormMember()>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetAutoInputTitle()
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
    Public Overrides Function IsValid() As Boolean
        Return MyBase.IsValid
    End Function
End Class

<Serializable>
Public NotInheritable Class Flow_Switch_2
    Inherits StrategyUtilityBase

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo With {
                    .Title = "[i] Flow Switch Per Order Criteria",
                    .Description = "Used to control strategy flow based on various order criteria.",
                    .Version = 1,
                    .Released = New Date(2016, 8, 9),
                    .UniqueGUID = "AC0975E5-AEF3-4E70-A10D-D7523CE5558E",
                    .AddinType = AddinClassInfo.EnumAddinType.Flow_Switch
                    }
        End Get
    End Property

    Public Overloads Function GetData(e As Flow_Switch_2Input) As StrategyUtilityOutput
        Dim o As New StrategyUtilityOutput

#Region "Input Validation"

        ' The output's errors are replaced by the input's own errors, and a generic message is
        ' added if the input supplied none, so a failed validation always returns at least one
        ' error and no status item.
        If Not e.IsValid Then
            o.Errors.Clear()
            o.Errors.Add(e.Errors)
            If Not o.Errors.HasErrors Then o.Errors.Add("Check input")
            Return o
        End If

#End Region

        Dim s As New StrategyUtilityItemStatus
        Dim TargOrder As OrderBase = Nothing
        ' The root order is resolved once for every target, including the current-leg case, which
        ' does not use it.
        Dim RootTargOrder As OrderBase = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)


        Select Case e.Target
            Case Flow_Switch_2Input.EnumTarget.Associated_Root_Order
                TargOrder = RootTargOrder
            Case Flow_Switch_2Input.EnumTarget.Associated_Current_Order_Leg
                TargOrder = e.AssociatedOrderInfo.AssociatedOrder
            Case Flow_Switch_2Input.EnumTarget.Associated_First_Entry_Order
                ' First and Last follow the order of OrderHistory. When no entry matches, or no
                ' root order is found, the result is Nothing and is caught by the check below.
                TargOrder = RootTargOrder?.OrderHistory.FirstOrDefault(Function(x As OrderHistoryReference) x.IsEnteringTrade)
            Case Flow_Switch_2Input.EnumTarget.Associated_First_Exiting_Order
                TargOrder = RootTargOrder?.OrderHistory.FirstOrDefault(Function(x As OrderHistoryReference) x.IsExitingTrade)
            Case Flow_Switch_2Input.EnumTarget.Associated_Last_Entry_Order
                TargOrder = RootTargOrder?.OrderHistory.LastOrDefault(Function(x As OrderHistoryReference) x.IsEnteringTrade)
            Case Flow_Switch_2Input.EnumTarget.Associated_Last_Exiting_Order
                TargOrder = RootTargOrder?.OrderHistory.LastOrDefault(Function(x As OrderHistoryReference) x.IsExitingTrade)
        End Select


        ' An unresolved target returns an error without adding a status item, unlike a criteria
        ' failure, which still adds one.
        If TargOrder Is Nothing Then
            o.Errors.Add("Target order can't be found")
            Return o
        End If

        ' Long passes any order that is not sold short, and Short passes only orders that are sold
        ' short.
        Select Case e.Order_Type
            Case Flow_Switch_2Input.EnumOrderType.Long
                s.Value = Not TargOrder.IsSoldShort
            Case Flow_Switch_2Input.EnumOrderType.Short
                s.Value = TargOrder.IsSoldShort
        End Select

        ' The asset check runs only after the direction passes. For example, with Short and Option
        ' set, a short sale of stock gives True for direction, then IsOption gives False, so the
        ' final Value is False.
        If s.Value Then
            Select Case e.Asset_Type
                Case Flow_Switch_2Input.EnumAssetType.Option
                    s.Value = TargOrder.Quote.IsOption
                Case Flow_Switch_2Input.EnumAssetType.Stock_ETF
                    s.Value = TargOrder.IsCommonTrade
            End Select

        End If

        ' On failure the status item is still appended with Value False, so callers see both the
        ' error and the false result.
        If Not s.Value Then o.Errors.Add("Value didn't meet criteria")

        o.Add(s)
        Return o

    End Function

End Class
