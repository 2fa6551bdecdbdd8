Imports garleDor.Interfaces

''' <summary>
''' Tool host of BracketOrderPlusTower (UIApplication.EnumTools.Order_Bracketed): MarketToolsWorkspace creates it by
''' name and puts it into a gsWindow; the layout is the view's own.
''' </summary>
Partial Public NotInheritable Class gsTT_Order_Bracketed
    Inherits UserControl
    Implements ILayout, IWindowsSetup, ISubscribe, IDisposable

    Public Property ItemGUID As String = Guid.NewGuid.ToString Implements ISubscribe.ItemGUID

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property WindowSetup As Abstracts.WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            Return New Abstracts.WindowsSetup With {.Width = 450, .Height = 600, .MinWidth = 200, .MinHeight = 150, .CanResize = True, .SavesToLayout = True, .Title = "Bracketed Order"}
        End Get
    End Property

    Public Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
        BracketOrderPlusTower1.LoadLayout(e)
    End Sub

    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        BracketOrderPlusTower1.SaveLayout(e)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        BracketOrderPlusTower1.Dispose()
    End Sub
End Class
