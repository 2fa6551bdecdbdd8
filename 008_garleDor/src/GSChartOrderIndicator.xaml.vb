' Builds a chart marker for a filled order. The constructor runs UpdateControls once, which
' colours the arrow by short or long side, then shapes and rotates it depending on entry or exit.
' Finally it writes a one-line tooltip summary.
Imports System.Windows.Media
Imports garleDor.Abstracts

Public NotInheritable Class GSChartOrderIndicator

    Private _Initialized As Boolean = False

    Public Sub New(e As OrderList)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        UpdateControls(e)
    End Sub

    Friend Sub UpdateControls(e As OrderList)
        If (_Initialized) Then Return

        If CType(e, OrderBase).IsSoldShort Then
            Arrow.Fill = New SolidColorBrush(Colors.MediumVioletRed)

        Else
            Arrow.Fill = New SolidColorBrush(Colors.CornflowerBlue)

        End If

        ' Entries draw an unrotated pointer shifted 16 left. Exits draw a box rotated 45 degrees
        ' and shifted 8 right.
        If CType(e, OrderBase).IsEnteringTrade Then
            Arrow.Points = PointCollection.Parse("0,8 0,0 16,8 0,16")
            rAngle.Angle = 0
            Arrow.Margin = New Windows.Thickness(-16, 0, 0, 0)
        Else
            Arrow.Points = PointCollection.Parse("0,8 0,0 16,0 16,16 0,16")
            Arrow.Margin = New Windows.Thickness(8, 0, 0, 0)
            rAngle.Angle = 45
        End If

        ' The price shows two to five decimals, so 12.5 gives 12.50 and 1.234567 gives 1.23457;
        ' the time uses a 12-hour clock with seconds.
        ToolTip1.Text = Trim(e.GetBuySellTitle & " < " & CType(e, OrderBase).symbol & " > - " & e.filledQuantity & " @ " & String.Format("{0:0.00###}", e.executedPrice) & "   " & e.orderExecutedTime.ToString("h:mm:ss tt"))

        Arrow.Fill.Freeze()
        _Initialized = True
    End Sub

End Class
