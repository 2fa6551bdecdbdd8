Imports garleDor.Interfaces

''' <summary>
''' Tool host of Options_Builder_Form (UIApplication.EnumTools.Options_Builder): MarketToolsWorkspace creates it by
''' name and puts it into a gsWindow; the layout is the view's own.
''' </summary>
Partial Public NotInheritable Class gsTT_Options_Builder
    Inherits UserControl
    Implements ILayout, IWindowsSetup, ISubscribe, IDisposable

    Public Property ItemGUID As String = Guid.NewGuid.ToString Implements ISubscribe.ItemGUID

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property WindowSetup As Abstracts.WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            Return New Abstracts.WindowsSetup With {.Width = 600, .Height = 450, .MinWidth = 200, .MinHeight = 150, .CanResize = True, .SavesToLayout = True, .Title = "Options Builder"}
        End Get
    End Property

    Public Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
        Options_Builder_Form1.LoadLayout(e)
    End Sub

    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        Options_Builder_Form1.SaveLayout(e)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Options_Builder_Form1.Dispose()
    End Sub
End Class
