' An info icon whose visibility follows whether a tip URL is set. Clicking it asks the application
' UI to open a quick-tip window for that URL.
Imports System.Windows.Input

Partial Public NotInheritable Class QuickInfoHelper
    Private tipUrlValue As String
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Property TipURL() As String
        Get
            Return tipUrlValue
        End Get
        Set(ByVal value As String)
            tipUrlValue = value
            Image1.Visibility = UIHelper.ToVisibilityHidden(value <> Nothing)
        End Set
    End Property
    Private Sub Image1_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Image1.MouseLeftButtonDown
        GetMaster.Applications.UI.ShowQuickTipWindow(tipUrlValue)
    End Sub
End Class
