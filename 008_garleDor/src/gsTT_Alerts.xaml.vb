Imports garleDor.Interfaces

''' <summary>
''' Tool host of AlertWorkspace (UIApplication.EnumTools.Alerts): MarketToolsWorkspace creates it by
''' name and puts it into a gsWindow; the alerts keep no layout.
''' </summary>
Partial Public NotInheritable Class gsTT_Alerts
    Inherits UserControl
    Implements IWindowsSetup, ISubscribe, IDisposable

    Public Property ItemGUID As String = Guid.NewGuid.ToString Implements ISubscribe.ItemGUID

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property WindowSetup As Abstracts.WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            Return New Abstracts.WindowsSetup With {.Width = 500, .Height = 400, .MinWidth = 200, .MinHeight = 150, .CanResize = True, .SavesToLayout = True, .Title = "Alerts"}
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        AlertWorkspace1.Dispose()
    End Sub
End Class
