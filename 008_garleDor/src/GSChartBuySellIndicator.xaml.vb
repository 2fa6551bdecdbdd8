' Builds a chart marker for a buy or sell signal. The constructor colours the flag. UpdateControls
' then shapes and colours the arrow, orders the grid rows and labels the signal, and it does this
' work once per instance.
Imports System.Windows.Controls
Imports System.Windows.Media

Public NotInheritable Class GSChartBuySellIndicator
    Private _Initialized As Boolean = False

    Public Sub New(FlagColor As Color)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Flag.Fill = New SolidColorBrush(FlagColor)
    End Sub

    Friend Sub UpdateControls(e As Addin.SignalOutputItem.EnumSignalType, FlagColor As Color)
        ' Later calls return at once, so only the first signal type and colour passed here take
        ' effect.
        If (_Initialized) Then Return

        Dim arrowPoints As String = Nothing
        Select Case e
            Case Addin.SignalOutputItem.EnumSignalType.Buy
                ' Buy puts the arrow in the top row pointing up. Sell reverses both the row order
                ' and the point order, so its arrow sits at the bottom pointing down.
                arrowPoints = "5,0 10,5 10,30 0,30, 0,5"
                Grid.SetRow(Arrow, 0)
                Grid.SetRow(Flag, 1)
                Grid.SetRow(Label1, 2)

                Arrow.Fill = New SolidColorBrush(Colors.Green)

            Case Addin.SignalOutputItem.EnumSignalType.Sell
                arrowPoints = "5,30 0,25  0,0  10,0 10,25"
                Grid.SetRow(Label1, 0)
                Grid.SetRow(Flag, 1)
                Grid.SetRow(Arrow, 2)

                Arrow.Fill = New SolidColorBrush(Colors.Red)

        End Select

        Arrow.Points = PointCollection.Parse(arrowPoints)

        Label1.Content = e.ToString
        Flag.Fill = New SolidColorBrush(FlagColor)

        Flag.Fill.Freeze()
        Arrow.Fill.Freeze()

        _Initialized = True
    End Sub

End Class
