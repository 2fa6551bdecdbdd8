' Hosts a web start page in WebBrowser1 next to the current user's name. The constructor calls
' Start, which resets margins, subscribes to the master application's UI event and navigates to a
' URL built from the current URI's authority, the primary provider's ID and this assembly's
' version. BeforeStart and BeforeStop are raised ahead of each navigation and stop, so subscribers
' act first. The browser is shown only once LoadCompleted fires. Dispose stops the browser and
' removes the handler.
Imports System.ComponentModel
Imports System.Drawing.Text
Imports System.Linq
Imports System.Net.Cache
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports garleDor.Abstracts
Imports garleDor.Core
Imports System.Reflection
Imports garleDor.Linx.Network.Packets
Imports garleDor.Tools

Public NotInheritable Class StartPage
    Implements IDisposable
    Private WithEvents _masterApplication As MasterApplication
    Dim disposedValue As Boolean
    Friend Event BeforeStart()
    Friend Event BeforeStop()
    Public Sub New(m As MasterApplication)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _masterApplication = m
        Start()

    End Sub
    Private Sub MasterApplication_OnUIEvent(A As UIApplication.EnumUIEvent)
    End Sub


    Private Sub StartPage_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            StackControls.Width = e.NewSize.Width
            StackControls.Height = e.NewSize.Height

            ' The width is the new width minus 3 and the height is the new height minus the header
            ' minus 6, each clamped to at least 1. For example, 400x300 with a 50-pixel header
            ' gives 397x244. Errors are swallowed.
            WebBrowser1.Width = Math.Max(1, e.NewSize.Width - 3)
            WebBrowser1.Height = Math.Max(1, e.NewSize.Height - imageHeader.Height - 6)
        Catch
        End Try
    End Sub


    Private Function GetVersion() As String
        Dim ver As String = Assembly.GetExecutingAssembly().FullName.Split(New Char() {","c})(1).Split(New Char() {"="c})(1)
        Return ver
    End Function

    Friend Sub StartWebBrowser()
        StartWebBrowser(URL)
    End Sub
    ''' <summary>
    ''' A malformed string throws from the Uri constructor, outside the Try in the Uri overload, so
    ''' the exception reaches the caller.
    ''' </summary>
    Friend Sub StartWebBrowser(url As String)
        RaiseEvent BeforeStart()
        NavigateTo(url)
    End Sub

    ''' <summary>
    ''' Hiding the browser here means only LoadCompleted makes it visible again.
    ''' </summary>
    Friend Sub StopWebBrowser()
        RaiseEvent BeforeStop()
        WebBrowser1.Visibility = Visibility.Collapsed
        WebBrowser1.Navigate(New Uri("about:blank"))
    End Sub

    Private Sub NavigateTo(u As Uri)
        Try
            WebBrowser1.Source = u
        Catch
        End Try
    End Sub

    Private Sub NavigateTo(s As String)
        NavigateTo(New Uri(s))
    End Sub



    Private Function URL() As String
        Dim u As Uri = ToolSet.GetCurrentUri()
        ' The scheme, host and port are lowercased, and the fixed page path and query are
        ' appended; the provider ID is sent as an integer.
        Dim theurl As String = u.GetLeftPart(UriPartial.Authority).ToLower()
        theurl &= "/Pages/HomePage/garleDor_Application_StartPage.aspx?Broker=" & CStr(CInt(CType(A.MasterHolder.GetMaster.PrimaryProvider, Provider.ProviderBase).ProviderID))
        theurl &= "&garleDorVersion=" + GetVersion()
        Return theurl
    End Function

    Private Sub WebBrowser1_LoadCompleted(sender As Object, e As Navigation.NavigationEventArgs) Handles WebBrowser1.LoadCompleted
        WebBrowser1.Visibility = Visibility.Visible
    End Sub
    '
    ' (Re)start Control
    '
    Public Sub Start()
        'initial setting
        WebBrowser1.Margin = New Thickness(0)
        imageHeader.Margin = New Thickness(0)
        StackControls.Margin = New Thickness(0)

        ' Removing before adding keeps a single subscription when Start is called again to
        ' restart.
        RemoveHandler _masterApplication.Applications.UI.OnUIEvent, AddressOf MasterApplication_OnUIEvent
        AddHandler _masterApplication.Applications.UI.OnUIEvent, AddressOf MasterApplication_OnUIEvent
        LabelYourName.Content = _masterApplication.CurrentUser.FullName
        StartWebBrowser()
    End Sub

    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                StopWebBrowser()

                RemoveHandler _masterApplication.Applications.UI.OnUIEvent, AddressOf MasterApplication_OnUIEvent
            End If

        End If
        ' Set even when disposing is False, so repeated calls do nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
