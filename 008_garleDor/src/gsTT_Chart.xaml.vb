Imports garleDor.Interfaces

''' <summary>
''' Tool host of ChartView (UIApplication.EnumTools.Chart): MarketToolsWorkspace creates it by
''' name and puts it into a gsWindow; the layout is the view's own. The symbol entry above the
''' chart hands the typed symbol to ChartView.SetQuote.
''' </summary>
Partial Public NotInheritable Class gsTT_Chart
    Inherits UserControl
    Implements ILayout, IWindowsSetup, ISubscribe, IDisposable

    Public Property ItemGUID As String = Guid.NewGuid.ToString Implements ISubscribe.ItemGUID

    Public Sub New()
        InitializeComponent()
        ChartView1.ItemGUID = ItemGUID
    End Sub

    Public ReadOnly Property WindowSetup As Abstracts.WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            Return New Abstracts.WindowsSetup With {.Width = 600, .Height = 400, .MinWidth = 200, .MinHeight = 150, .CanResize = True, .SavesToLayout = True, .Title = "Chart"}
        End Get
    End Property

    Public Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
        ChartView1.LoadLayout(e)
    End Sub

    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        ChartView1.SaveLayout(e)
    End Sub

    ''' <summary>The symbol typed in the entry box is charted.</summary>
    Private Sub QuoteEntry1_OnSymbolChange(q As Abstracts.Quote) Handles QuoteEntry1.OnSymbolChange
        If q IsNot Nothing Then ChartView1.SetQuote(q)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ChartView1.Dispose()
    End Sub
End Class
