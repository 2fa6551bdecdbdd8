' Draws a trade's profit study as three rectangles stacked on a canvas: a profit band between the
' entry and exit price levels, and two bands beside it labelled unrealized gain and drawdown.
' UpdateControls sizes and places them from a ProfitStudyItem's pixel levels. It chooses which
' band goes above the profit band by whether the entry was a short sale. It then sets the colour
' and the tooltips from the orders' executed prices.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media


Partial Public NotInheritable Class GSChartProfitStudyIndicator
    Inherits UserControl

    Dim se As ProfitStudyItem
    Sub New(e As ProfitStudyItem)
        InitializeComponent()
    End Sub

    Friend Sub UpdateControls(ByVal e As ProfitStudyItem)
        ' Any exception is caught and discarded, so a failing item leaves the rectangles as far as
        ' the update had got.
        Try

            Dim Profit = e.Top - e.Bottom
            Dim TotalHeight = e.High - e.Low
            Me.RectDrawDown.Width = Convert.ToDouble(e.Width)
            Me.RectProfit.Width = Convert.ToDouble(e.Width)

            ' The profit band starts at HighestPriceLevel and spans the gap between the entry and
            ' exit levels, whatever their order.
            Canvas.SetTop(Me.RectProfit, Convert.ToDouble(e.HighestPriceLevel))
            Me.RectProfit.Height = Convert.ToDouble(Math.Abs(e.EntryPriceLevel - e.ExitPriceLevel))

            Me.RectDrawUp.Width = Convert.ToDouble(e.Width)

            Dim Gain As Boolean
            Dim Gain1 = e.ExitOrder.executedPrice - e.EntryOrder.executedPrice

            ' Example: Top 10, entry level 40, exit level 70, Bottom 120, HighestPriceLevel 10
            ' gives a profit height of 30, a before height of |10-40| = 30, and an after height of
            ' 120-10-(30+30) = 50. The upper band's top is then 10-30 = -20, and the lower band's
            ' top is 10+30 = 40.
            Dim Height_BeforeProfit = Math.Abs(e.Top - Math.Min(e.ExitPriceLevel, e.EntryPriceLevel))
            Dim Height_AfterProfit = CDec(e.Bottom - e.Top - (Me.RectProfit.Height + Height_BeforeProfit))

            Dim Top_RectUp = e.HighestPriceLevel - Height_BeforeProfit
            Dim Top_RectDown = CDec(e.HighestPriceLevel + Me.RectProfit.Height)


            Dim RectDrawUpToolTipText As Decimal
            Dim RectDrawDownToolTipText As Decimal

            ' For a short sale the drawdown band takes the upper slot and the unrealized band the
            ' lower. A gain means the exit executed below the entry.
            If e.EntryOrder.IsSoldShort Then
                Gain = Gain1 < 0
                RectDrawUpToolTipText = e.Low - e.ExitOrder.executedPrice
                RectDrawDownToolTipText = e.High - e.EntryOrder.executedPrice

                ' Math.Max clamps negative heights to zero, which the visibility step below then
                ' hides.
                Me.RectDrawDown.Height = Math.Max(0, Height_BeforeProfit)
                Me.RectDrawUp.Height = Math.Max(0, Height_AfterProfit)
                Canvas.SetTop(Me.RectDrawDown, Convert.ToDouble(Top_RectUp))
                Canvas.SetTop(Me.RectDrawUp, Convert.ToDouble(Top_RectDown))

            Else
                Gain = Gain1 > 0
                RectDrawUpToolTipText = e.High - e.ExitOrder.executedPrice
                RectDrawDownToolTipText = e.Low - e.EntryOrder.executedPrice

                Me.RectDrawUp.Height = Math.Max(0, Height_BeforeProfit)
                Me.RectDrawDown.Height = Math.Max(0, Height_AfterProfit)
                Canvas.SetTop(Me.RectDrawUp, Convert.ToDouble(Top_RectUp))
                Canvas.SetTop(Me.RectDrawDown, Convert.ToDouble(Top_RectDown))


            End If

            ' Alpha 50 keeps the green or red profit band translucent over the chart. Freezing the
            ' new brush makes it unmodifiable.
            Me.RectProfit.Fill = If(Gain,
                New Media.SolidColorBrush(Color.FromArgb(50, 0, 255, 0)),
                New Media.SolidColorBrush(Color.FromArgb(50, 255, 0, 0)))
            Me.RectProfit.Fill.Freeze()
            If Gain Then
                ' "0.00###" shows two to five decimals, so 1.5 gives "1.50" and 1.234567 gives
                ' "1.23457". The raw difference is shown unsigned-adjusted, so a short entry at 10
                ' exiting at 8 reads "$-2.00 Gain".
                RectProfitToolTip.Content = String.Format("${0} Gain", String.Format("{0:0.00###}", Gain1))
            Else
                RectProfitToolTip.Content = String.Format("${0} Loss", String.Format("{0:0.00###}", Gain1))
            End If

            RectDrawUpToolTip.Content = String.Format("${0} Unrealized Gain", String.Format("{0:0.00###}", RectDrawUpToolTipText))
            RectDrawDownToolTip.Content = String.Format("${0} Drawdown", String.Format("{0:0.00###}", RectDrawDownToolTipText))

            ' Hidden, unlike Collapsed, keeps the rectangle in layout while not drawing it. Only
            ' an exact zero height, including a clamped negative, hides a band.
            Me.RectProfit.Visibility = If(Me.RectProfit.Height = 0.0, Visibility.Hidden, Visibility.Visible)
            Me.RectDrawUp.Visibility = If(Me.RectDrawUp.Height = 0.0, Visibility.Hidden, Visibility.Visible)
            Me.RectDrawDown.Visibility = If(Me.RectDrawDown.Height = 0.0, Visibility.Hidden, Visibility.Visible)
        Catch ex As Exception

        End Try
    End Sub
End Class
