' A topmost window that previews an order before the user confirms it. StackPanel1 shows a
' QuoteView for the order's quote above a NameValueView listing chosen order properties. The Hide
' flags and IgnoreBind are read inside Add, so they must be set before Add is called. OK sets
' DialogResult to True and closes, while Cancel and Escape close without setting it. Dispose
' disposes both child views and drops them.
Option Explicit On
Option Strict Off

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports garleDor.Abstracts


Public NotInheritable Class PreviewOrderPanelDialog
    Inherits Window
    Implements IDisposable

    ''' <summary>
    ''' When True, Add calls UpdateView on the quote instead of Bind.
    ''' </summary>
    Public IgnoreBind As Boolean
    Public HideOrderAction As Boolean
    Public HideAccountID As Boolean
    Public Hidesymbol As Boolean
    Public HideroutingDestination As Boolean
    ''' <summary>
    ''' Both views are created once and reused, so calling Add twice appends the second order's
    ''' pairs after the first.
    ''' </summary>
    Public NameValueViewControl As New NameValueView
    Public QuoteViewControl As New QuoteView

    Public Sub New()
        WireInit()
    End Sub
    ''' <summary>
    ''' The Hide flags are still False here, so this constructor lists every optional field and
    ''' binds the quote.
    ''' </summary>
    Public Sub New(e As Order)
        WireInit()
        Add(e)
    End Sub
    Private Sub WireInit()


        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        With QuoteViewControl
            .DisplayMode = QuoteView.EnumDisplayMode.Big_OrderView
            .Width = 375
            .HideBidAsk = True
        End With
        Topmost = True
    End Sub


    Public Sub Clear()
        ' This removes the views from the panel without emptying them, and the Parent checks in
        ' Add put them back.
        StackPanel1.Children.Clear()
    End Sub

    Public Sub Add(o As Order)



        If IgnoreBind Then

            QuoteViewControl.UpdateView(o.Quote)

        Else
            QuoteViewControl.Bind(o.Quote)


        End If

        ' The order of these names is the order in which the pairs are displayed.
        Dim v As New List(Of String)
        With v

            If Not Hidesymbol Then
                .Add("symbol")
            End If
            If Not HideAccountID Then
                .Add("accountID")
            End If

            If Not HideOrderAction Then
                .Add("orderAction")
            End If


            .Add("orderedQuantity")
            .Add("orderTerm")

            .Add("priceType")

            If Not HideroutingDestination Then .Add("routingDestination")


        End With

        ' Bracketed orders always list limit, target and stop-loss prices. Other orders list no
        ' price when market-priced, and otherwise add limit and/or stop depending on the type
        ' checks.
        If o.groupOrderType = OrderBaseSupersub.EnumGroupOrderType.Bracketed Then
            v.Add("limitPrice")
            v.Add("TargetPrice")
            v.Add("StopLossPrice")
        Else

            If Not o.IsMarketPriceType() Then
                If o.IsLimitPriceType Then v.Add("limitPrice")
                If o.IsStopPriceType Then v.Add("stopPrice")

            End If


        End If

        If Not o.CanAllowAllOrNone Then v.Add("allOrNone")


        NameValueViewControl.Add(o, v)

        'Option expiration must be included in name value.

        If (OrderBase.IsOptionOrderAction(o.orderAction)) And o.Quote.IsOption Then

            With NameValueViewControl
                .Add(" ", " ")
                ' MonthName turns a month number into a full name, so 3 becomes March, and it
                ' throws for numbers outside 1 to 12.
                .Add("Expiration", String.Format("{0} {1}, {2} ", MonthName(o.Quote.expirationMonth, False), o.Quote.expirationDay, o.Quote.expirationYear))
                .Add("Strike Price", o.Quote.strikePrice)
                .Add("Option Type", o.Quote.OptionType)

            End With

        End If
        'End of option expiration.

        NameValueViewControl.Margin = New Thickness(0, 0, 0, 2)

        ' An element that already has a parent cannot be added again. The checks also fix the
        ' order on first use: quote first, then the pairs.
        If QuoteViewControl.Parent Is Nothing Then

            StackPanel1.Children.Add(QuoteViewControl)
        End If

        If NameValueViewControl.Parent Is Nothing Then

            StackPanel1.Children.Add(NameValueViewControl)
        End If

        StackPanel1.Margin = New Thickness(8)

        ' This margin of 8 replaces the bottom-only margin set above.
        NameValueViewControl.Margin = New Thickness(8)
    End Sub


    Private Sub Dialog_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub


    Private Sub PreviewOrderPanel_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            ' Any exception while copying the width is swallowed, so resizing continues.
            QuoteViewControl.Width = StackPanel1.Width
        Catch ex As Exception

        End Try
    End Sub

    ' To detect redundant calls
    Private _disposed As Boolean


    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                ' Free other state (managed objects).
                NameValueViewControl.Dispose()
                QuoteViewControl.Dispose()
                ' Once these are Nothing, a later Add throws NullReferenceException.
                NameValueViewControl = Nothing
                QuoteViewControl = Nothing

            End If

        End If
        Me._disposed = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' True tells a ShowDialog caller that the order was confirmed.
        DialogResult = True
        Me.Close()
    End Sub

#End Region

End Class
