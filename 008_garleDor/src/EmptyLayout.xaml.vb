Imports System.Windows
Imports System.Windows.Controls

Partial Public NotInheritable Class EmptyLayout
    Implements IDisposable
    Private _disposed As Boolean = False

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The logo starts as a 700 by 700 square at 20% opacity until the first SizeChanged
        ' resizes it.
        Me.LogoHolder.Width = 700
        Me.LogoHolder.Height = 700
        Me.LogoHolder.Opacity = 0.2

        Me.LogoHolder.Children.Add(New SmallLogo)
        ' A ZIndex of 1 draws the logo above the label.
        Panel.SetZIndex(Me.LogoHolder, 1)
    End Sub


    Private Sub EmptyLayout_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' The logo is a square at 95% of the smaller side. At 1000x600 it is 570, placed at left
        ' 215 and top 15.
        LogoHolder.Width = Math.Min(e.NewSize.Width, e.NewSize.Height) * 0.95
        LogoHolder.Height = LogoHolder.Width

        Canvas.SetLeft(LogoHolder, e.NewSize.Width / 2 - LogoHolder.Width / 2)
        Canvas.SetTop(LogoHolder, e.NewSize.Height / 2 - LogoHolder.Height / 2)

        ' The label is centred using its size from the last layout pass.
        Canvas.SetLeft(label1, e.NewSize.Width / 2 - label1.ActualWidth / 2)
        Canvas.SetTop(label1, e.NewSize.Height / 2 - label1.ActualHeight / 2)
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)

        If Not _disposed Then
            If disposing Then
                LogoHolder.Children.Clear()
                LayoutRoot.Children.Clear()
            End If
        End If
        _disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Call the overridden Dispose(Boolean) method. Pass True for disposing to indicate
        ' we are not being called via a finalizer call.
        Dispose(True)
        ' Added to signal the Garbage Collector that this instance has already been disposed of
        ' so the finalizer does not need to run.
        GC.SuppressFinalize(Me)
    End Sub

End Class
