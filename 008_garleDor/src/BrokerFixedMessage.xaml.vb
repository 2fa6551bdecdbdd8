' Shows the primary provider's fixed disclaimer text in an embedded web browser, loading it as
' soon as the control is constructed. Disposing blanks and hides the browser before disposing it.
Imports System.ComponentModel
Imports System.Windows
Imports garleDor.Core
Imports garleDor.Provider

Public NotInheritable Class BrokerFixedMessage

    Implements IDisposable

    Private _Master As MasterApplication
    Private ReadOnly Property Master As MasterApplication
        Get
            Return Me._Master
        End Get
    End Property

    Private _isDisposed As Boolean

    Sub New(ByVal m As MasterApplication)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._Master = m

        Me.StartWebBrowser()
    End Sub

    Friend Sub StartWebBrowser()
        Me.WebBrowser1.Visibility = Windows.Visibility.Visible
        Try
            ' The primary provider must implement ISupportFixedDisclaimerMessage; if the cast or
            ' the call throws, the catch shows a fixed error text and construction still succeeds.
            Me.WebBrowser1.NavigateToString(DirectCast(Me.Master.PrimaryProvider, ISupportFixedDisclaimerMessage).GetFixedDisclaimerMessage())
        Catch
            Me.WebBrowser1.NavigateToString("Error displaying fixed message")
        End Try
    End Sub

    Friend Sub StopWebBrowser()
        Me.WebBrowser1.Visibility = Windows.Visibility.Collapsed
        Me.WebBrowser1.Navigate(New Uri("about:blank"))
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me._isDisposed Then
            If disposing Then
                Me.StopWebBrowser()
                Me.WebBrowser1.Dispose()
            End If
        End If

        Me._isDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
