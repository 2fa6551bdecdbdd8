Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Xml
Imports System.Xml.Linq
Imports SylaTro.Communications.ZalbeVia
Imports garleDor.Abstracts
Imports garleDor.Core
Imports garleDor.DataProvider
Imports garleDor.TradeDeskWS
Imports garleDor.Provider
Imports garleDor.Interfaces
Imports garleDor.License
Imports garleDor.Provider.Security
Imports garleDor.Response
Imports garleDor.Tools

Partial Public NotInheritable Class garleDorLogin
    Inherits UserControl
    Implements IDisposable

    ''' <summary>
    ''' Raised by SaveLastOAuthBrokerChoice with the assembled account and broker data once a logon
    ''' path finishes; the host takes over from there.
    ''' </summary>
    Friend Event OnReturnToLogin()
    Friend Event OnLogin(e As LoginInfo)

    ''' <summary>
    ''' A new GUID for each instance of the form. It is sent to the server with the credentials, and
    ''' the logon counts as accepted only when the returned MACID equals it.
    ''' </summary>
    Private LocalAPPID1 As String = Guid.NewGuid.ToString
    ''' <summary>
    ''' Filled property by property from the server's validation XML. It is then copied into the
    ''' LoginInfo that OnLogin carries.
    ''' </summary>
    Private User As New LoginCredentials
    ''' <summary>
    ''' When True, the form is in credential-retrieval mode. Only Toggle flips it, and GetXMLAsync
    ''' uses it to choose between the retrieval call and the validation call.
    ''' </summary>
    Private NoPasswordLogon As Boolean

    Public Sub New()
        InitializeComponent()
        ' The logo controls are added in code, so each form instance gets its own logo controls.
        garleDorLogoPanel.Children.Add(New Logo)
        garleDorLogoSmallPanel.Children.Add(New SmallLogo)
        Dim host As String = GetHost()
        If Not host.EndsWith("/") Then host &= "/"
        Dim versionUri As New Uri(host & "XML/garleDorVersion.XML")
        w = New WebClient
        ' This download runs asynchronously. Its result arrives in w_DownloadStringCompleted,
        ' which passes the text to ProcessVersionXML.
        w.DownloadStringAsync(versionUri)
        versionUri = Nothing
        host = Nothing
    End Sub

#Region "Web Services"
    ''' <summary>
    ''' Used only for the version XML download. ProcessVersionXML sets it back to Nothing when
    ''' parsing finishes.
    ''' </summary>
    Private WithEvents w As WebClient

    ''' <summary>
    ''' Carries the OAuth request-token download. The phase passed as user state comes back in
    ''' DataStringCompleted, which routes the response to ProcessTokenResponse.
    ''' </summary>
    Private WithEvents webClient As New HttpHelper

#Region "provider OAuth login"

    ''' <summary>
    ''' Stored as a string cookie with a default of "0", so a first run restores index 0. That is
    ''' the "Select Broker" placeholder, or the single broker when only one exists.
    ''' </summary>
    Private Property lastBroherIndex As Integer
        Get
            Return CInt(IOApplication.Cookie("Login_BrokerList_Index", CStr(0)))
        End Get
        Set(value As Integer)
            IOApplication.Cookie("Login_BrokerList_Index") = CStr(value)
        End Set
    End Property

    ''' <summary>
    ''' Controls whether Prepare refills the user name and password fields from the cookies.
    ''' </summary>
    Private Property lastRemeberLogin As Boolean
        Get
            Return CBool(IOApplication.Cookie("Login_RememberLogin", CStr(False)))
        End Get
        Set(value As Boolean)
            IOApplication.Cookie("Login_RememberLogin") = CStr(value)
        End Set
    End Property

    ''' <summary>
    ''' The cookie holds the DPAPI-protected form produced by ProtectPassword. Reading it goes
    ''' through UnprotectPassword, and assigning Nothing stores Nothing unchanged.
    ''' </summary>
    Private Property lastSavedPassword As String
        Get
            Return UnprotectPassword(IOApplication.Cookie("Login_LastSavedPassword", CStr(0)))
        End Get
        Set(value As String)
            IOApplication.Cookie("Login_LastSavedPassword") = ProtectPassword(value)
        End Set
    End Property

    ''' <summary>
    ''' Encrypts with Windows DPAPI under the current user scope and stores the result as base64.
    ''' Only the same Windows user account can decrypt it again. Null or empty input is returned as
    ''' it is.
    ''' </summary>
    Private Shared Function ProtectPassword(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Return Convert.ToBase64String(ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(value), Nothing, DataProtectionScope.CurrentUser))
    End Function

    ''' <summary>
    ''' Reverses ProtectPassword. When the stored text is not valid base64, or DPAPI cannot decrypt
    ''' it (another user, or a value stored unprotected), the raw stored text is returned instead of
    ''' throwing.
    ''' </summary>
    Private Shared Function UnprotectPassword(stored As String) As String
        If String.IsNullOrEmpty(stored) Then Return stored
        Try
            Return System.Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(stored), Nothing, DataProtectionScope.CurrentUser))
        Catch ex As FormatException
            Return stored
        Catch ex As CryptographicException
            Return stored
        End Try
    End Function

    Private Property lastSavedUserName As String
        Get
            Return IOApplication.Cookie("Login_LastSavedUserName", "")
        End Get
        Set(value As String)
            IOApplication.Cookie("Login_LastSavedUserName") = value
        End Set
    End Property

    ''' <summary>
    ''' Packages the current Provider's OAuth state and the validated User into a LoginInfo and
    ''' raises OnLogin. It is the last step of every successful path: bypass, custom workflow,
    ''' no-special-process, and token completion.
    ''' </summary>
    Private Sub SaveLastOAuthBrokerChoice()
        Dim LoginInfo As New LoginInfo
        Dim pi As New DataProvider.ProviderInfo With
            {
                .oauth_consumer_key = Provider.OAuth_Consumer_Key,
                .oauth_consumer_secret = Provider.OAuth_Consumer_Secret,
                .oauth_token = Provider.OAuth_Token,
                .oauth_token_secret = Provider.OAuth_Token_Secret,
                .oauth_verifier = Provider.OAuth_Verifier,
                .Ticks = Now.Ticks,
                .BrokerID = Provider.ProviderID
            }
        ' The trading password box may be empty or hidden, and any failure while reading it is
        ' ignored, so the login still proceeds without that value.
        Try
            pi.TK_TradingPassword = Trim(TK_TradingPassword.Text)
        Catch ex As Exception
        End Try
        ' This is the only ProviderInfo added, so it is marked as the primary one.
        pi.IsPrimary = True
        With LoginInfo
            .ProvidersInfo.Add(pi)
            .User.CopyFrom(User)
            .User.ItemGUID = User.MemberGUID
            .User.ID = User.MemberID
            ' The account info is rebuilt from the User's own serialized state, not shared with
            ' the User object.
            .AccountInfo.Load(User.Save)
        End With
        RaiseEvent OnLogin(LoginInfo)
    End Sub

    ''' <summary>
    ''' Returns the public static fields of a type. For an enum type, these are its named members.
    ''' </summary>
    Public Shared Function GetEnumerator(ByVal t As Type) As FieldInfo()
        Return t.GetFields(BindingFlags.Public Or BindingFlags.Static)
    End Function

    ''' <summary>
    ''' Lists each non-null broker provider that is not hidden on the logon form, as a banner image
    ''' tagged with its add-in GUID. Provider_Check later looks the provider up by that tag.
    ''' </summary>
    Private Sub FillBrokerCombo()
        BrokerList.Items.Clear()
        Dim i As Image
        Dim item As New ComboBoxItem()
        Dim blanker As String = Nothing
        For Each p As Broker In GetMaster.Applications.Providers.Providers.Where(Function(b) b IsNot Nothing AndAlso b.IsBroker AndAlso Not b.HiddenOnLogonForm).ToList
            item = New ComboBoxItem
            i = New Image
            Try
                ' A banner that cannot be loaded leaves an empty image, so one bad icon does not
                ' stop the list from filling.
                i.Source = p.IconBanner
            Catch ex As Exception
            End Try
            i.Width = 260
            i.Height = 35
            ' The image is not hit-testable, so clicks reach the combo item rather than the image.
            i.IsHitTestVisible = False
            item.Content = i
            item.Tag = p.AddinInfo.UniqueGUID
            BrokerList.Items.Add(item)
        Next
        Dim lbl As New Label
        ' With exactly one broker, it is selected directly and no placeholder is added.
        ' Enabled_Check accepts index 0 in that case.
        If BrokerList.Items.Count = 1 Then
            BrokerList.SelectedIndex = 0
            Provider_Check()
        Else
            item = New ComboBoxItem
            lbl.Content = "Select Broker"
            lbl.FontSize = 26
            lbl.HorizontalAlignment = HorizontalAlignment.Center
            item.Content = lbl
            item.Tag = 0

            ' The placeholder sits at index 0, so real brokers start at 1. With three brokers
            ' there are four items, and index 2 is the second broker.
            BrokerList.Items.Insert(0, item)
            BrokerList.SelectedIndex = 0
        End If

        ' Restores the last successful broker choice. An index outside the current list is
        ' swallowed, so a shrunk broker list falls back to the selection made above.
        Try
            BrokerList.SelectedIndex = lastBroherIndex
            Provider_Check()
        Catch ex As Exception
        End Try
        BrokerList.UpdateLayout()
    End Sub

    Private Function GetCurrentVersionStr() As String
        Return Assembly.GetExecutingAssembly.FullName.Split(CChar(",")) _
            (1).Split(CChar("="))(1)
    End Function

    ''' <summary>
    ''' Calls the service synchronously. Any failure, such as no connection, is ignored so the form
    ''' still loads.
    ''' </summary>
    Private Sub GetLaunchVersion()
        Try
            TradeDeskService.GetCurrentVerion()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resets the form to its starting state. It runs on Loaded and on Reset, and cancels any
    ''' request the current provider still has pending before rebuilding the broker list.
    ''' </summary>
    Private Sub Prepare()
        Dim CurrentVer As String = GetCurrentVersionStr()
        If Provider IsNot Nothing Then Provider.CancelPendingRequest()
        LabelVersion.Content = (String.Format("Version {0}", CurrentVer))
        PanelInstall.Visibility = Visibility.Collapsed
        LoginPanel.Visibility = Visibility.Collapsed
        GetLaunchVersion()
        LoginPanel.Visibility = Visibility.Visible
        FillBrokerCombo()
        webClient.AltProcessorPage = Nothing
        Password.Password = ""
        UserName.Text = ""
        ' Remembered credentials are restored only when the remember flag cookie is set. The
        ' password comes back through UnprotectPassword.
        If lastRemeberLogin Then
            RememberPasswordCheck.IsChecked = True
            Password.Password = lastSavedPassword
            UserName.Text = lastSavedUserName
        End If
        Enabled_Check()
        BtnLogon.IsEnabled = False
        GridPassword.Visibility = Visibility.Visible
        GridEtradeToken.Visibility = Visibility.Collapsed
        ' The token grid takes the password grid's margin so it appears in the same place when the
        ' two are swapped.
        GridEtradeToken.Margin = GridPassword.Margin
        LoginStatus.Visibility = Visibility.Collapsed
        btnGetToken.Visibility = Visibility.Visible
        EtradeTokenCode.Text = String.Empty
        ' The token box stays disabled until Button2_Click has opened the provider's authorization
        ' page.
        EtradeTokenCode.IsEnabled = False
        EtradeTokenCode_Check()
        Enabled_Check()
    End Sub

    ''' <summary>
    ''' The broker chosen in BrokerList, set by Provider_Check. WithEvents lets
    ''' Provider_OnNotifyProcessTokensComplete receive its token completion.
    ''' </summary>
    Private WithEvents Provider As ProviderBase
    Private Sub GetRequestTokenAsync()
        ' Builds the provider-specific request-token URL from the consumer key and secret. The
        ' RequestToken phase travels as user state so ProcessTokenResponse knows how to read the
        ' reply.
        Dim url As String = Provider.GetRequestTokenURL(Provider.OAuth_Consumer_Key, Provider.OAuth_Consumer_Secret)
        webClient.DownloadStringAsync(New Uri(url), OAuthSilverLight.OAuthBase.EnumProcessPhase.RequestToken)
    End Sub

    Private Sub GetAccessTokenAsync()
        ' The provider performs the access-token exchange itself. It reports back through
        ' OnNotifyProcessTokensComplete, not through webClient.
        Provider.GetAccessTokenAsync()
    End Sub

    Private WithEvents _TradeDeskService As TradeDeskWSSoapClient

    Friend Shared Function GetHost() As String
        Dim mu As Uri = ToolSet.GetCurrentUri
        Return mu.GetLeftPart(UriPartial.Authority).ToLower
    End Function

    ''' <summary>
    ''' Get TradeDeskWS.  If not set, create a new client with a valid endpoint
    ''' </summary>
    Private ReadOnly Property TradeDeskService As TradeDeskWSSoapClient
        Get
            If _TradeDeskService Is Nothing Then
                ' Created once, on first use. HTTPS hosts get transport security and plain HTTP
                ' hosts get none, so the binding matches the scheme of the address built from the
                ' same host.
                _TradeDeskService = New TradeDeskWSSoapClient(New BasicHttpBinding(If(GetHost.StartsWith(Uri.UriSchemeHttps & ":"), BasicHttpSecurityMode.Transport, BasicHttpSecurityMode.None)), New EndpointAddress(String.Format("{0}/ws/TradeDeskWS.asmx", GetHost)))
            End If
            Return _TradeDeskService
        End Get
    End Property

#End Region

#End Region

    ''' <summary>
    ''' The HTTP helper may complete off the UI thread, so processing is queued to the dispatcher at
    ''' background priority before any controls are touched.
    ''' </summary>
    Private Sub webClient_DataStringCompleted(sender As Object, e As DataCompletedEventArgs) Handles webClient.DataStringCompleted
        Dispatcher.BeginInvoke(New Action(
            Sub()
                ' UserState is the phase value passed in GetRequestTokenAsync, converted back from
                ' its integer form.
                ProcessTokenResponse(CType(CInt(e.UserState), OAuthSilverLight.OAuthBase.EnumProcessPhase), e.Result)
            End Sub), System.Windows.Threading.DispatcherPriority.Background, Nothing)
    End Sub

    ''' <summary>
    ''' Handles both OAuth phases. For RequestToken it stores the temporary token and secret, then
    ''' switches the form to token entry with the authorization URL ready. For RequestAccessToken it
    ''' hands the reply to the provider.
    ''' </summary>
    Private Sub ProcessTokenResponse(phase As OAuthSilverLight.OAuthBase.EnumProcessPhase, result As String)
        Try
            Select Case phase
                Case OAuthSilverLight.OAuthBase.EnumProcessPhase.RequestToken
                    'parse then redirect to login/authorize screen to get verfication key
                    Dim s As String
                    If Not Provider.SkipsFirstAuthorizationProcess Then
                        'Only for compatible providers.
                        Dim QueryString As Dictionary(Of String, String) = BrokersInternalBase.ParseQuerystring(result)
                        ' Both keys must be present in the reply. A missing key throws, and the
                        ' outer Catch reports that the broker servers could not be reached.
                        Provider.OAuth_Token = QueryString("oauth_token")
                        Provider.OAuth_Token_Secret = QueryString("oauth_token_secret")
                    End If
                    s = Provider.GetAccessTokenRedirectURL(Provider.OAuth_Consumer_Key, Provider.OAuth_Token)

                    GridEtradeToken.Visibility = Visibility.Visible   'enable token section below
                    GridPassword.Visibility = Visibility.Collapsed
                    TK_TradingPassword.Visibility = Visibility.Collapsed
                    TK_TradingPWLabel.Visibility = TK_TradingPassword.Visibility

                    ' Button2_Click reads this tag and opens the authorization page from it.
                    btnGetToken.Tag = s
                    TokenLabel.Content = "Token"

                    ' Providers that need no verifier skip the token entry step and finish the
                    ' login immediately.
                    If Provider.ByPassGetTokenProcess Then
                        SaveLastOAuthBrokerChoice()
                        Exit Sub
                    End If
                Case OAuthSilverLight.OAuthBase.EnumProcessPhase.RequestAccessToken
                    Dim ok As Boolean = True
                    Try
                        'Get Access Tokens from Results
                        Provider.ProcessTokens(result)
                    Catch ex As Exception
                        ok = False
                        MessagePlusBox.Show("Your token was not valid. Please or clear entry and get a new token.")
                    End Try
            End Select
        Catch ex As Exception
            DebugMessage.DumpDebugInformationDirect(ex, "ProcessTokens")
            MessagePlusBox.Show("Broker servers could not be contacted at this time. See support pages for details.")
        End Try
    End Sub

    Private Function GetMacAddress() As String
        ' Reads the stored machine ID cookie, passing a fresh GUID as the default. SetMacAddress
        ' replaces the cookie after a successful logon.
        Return IOApplication.Cookie("MACID", Guid.NewGuid.ToString)
    End Function

    Private Sub SetMacAddress(k As String)
        ' The cookie write is queued on the dispatcher, so it happens after the current handler
        ' returns.
        Dispatcher.BeginInvoke(Sub() IOApplication.Cookie("MACID") = k)
    End Sub

    ''' <summary>
    ''' Starts one of two asynchronous service calls depending on the mode. Replies arrive in the
    ''' matching Completed handlers on _TradeDeskService.
    ''' </summary>
    Private Sub GetXMLAsync()
        Try
            If NoPasswordLogon Then
                TradeDeskService.RetrieveAndSendCredentialsAsync(UserName.Text)
            Else
                ' Sends the stored machine ID and this instance's LocalAPPID1 together, so the
                ' server can tell whether another session holds the account.
                TradeDeskService.UserIsValidWithVersionAsync(
                        UserName.Text, Password.Password, GetMacAddress, LocalAPPID1, GetCurrentVersionStr)
            End If
        Catch ex As Exception
            ExceptionHandle(ex)
            ServerConnectionFailedExceptionMessageBox()
        End Try
    End Sub

    ''' <summary>
    ''' Logs the exception. A failure inside logging is swallowed so error handling cannot throw.
    ''' </summary>
    Private Sub ExceptionHandle(ex As Exception)
        Try
            DebugMessage.DumpDebugInformation(ex, "Login")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A broker that gathers extra pre-logon data can hold back the logon through CanProceed. Other
    ''' brokers go straight to validation.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles BtnLogon.Click
        If TypeOf Provider Is IBrokerHaveSpecialPreLogonInfoToGather Then
            If CType(Provider, IBrokerHaveSpecialPreLogonInfoToGather).CanProceed Then
                GetXMLAsync()
            Else
                ' already did a pre-login event.  Don't do again.
            End If
        Else
            GetXMLAsync()
        End If
    End Sub

    ''' <summary>
    ''' Serves two steps. With the token box empty, it opens the authorization page and unlocks
    ''' token entry. With text entered, it stores the trimmed text as the OAuth verifier and
    ''' requests the access token.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles btnGetToken.Click
        If EtradeTokenCode.Text = String.Empty Then
            HTMLLink.Navigate(New Uri(CStr(CType(sender, Button).Tag)), "PROVIDER")
            EtradeTokenCode.IsEnabled = True
            TK_TradingPassword.IsEnabled = True
        Else
            Try
                Provider.OAuth_Verifier = Trim(EtradeTokenCode.Text)
            Catch ex As Exception
            End Try
            GetAccessTokenAsync()
        End If

    End Sub

    ''' <summary>
    ''' The logon button needs both fields filled and a real broker. That means an index above the
    ''' placeholder, or the single broker at index 0.
    ''' </summary>
    Private Sub Enabled_Check()
        BtnLogon.IsEnabled =
         UserName.Text <> String.Empty AndAlso Password.Password <> String.Empty _
         AndAlso (BrokerList.SelectedIndex > 0 OrElse BrokerList.Items.Count = 1)
    End Sub

    ''' <summary>
    ''' Switches the button text between fetching and submitting a token, and tints the box once
    ''' text is entered. The trading password appears only for provider ID "2" after a token is
    ''' typed.
    ''' </summary>
    Private Sub EtradeTokenCode_Check()
        If EtradeTokenCode.Text = String.Empty Then
            btnGetToken.Content = "Get Token"
            EtradeTokenCode.Background = New SolidColorBrush(Colors.White)
        Else
            EtradeTokenCode.Background = New SolidColorBrush(Color.FromArgb(55, 0, 166, 0))
            btnGetToken.Content = "Enter garleDor"
        End If

        TK_TradingPassword.Visibility = UIHelper.ToVisibilityCollasped(Provider IsNot Nothing AndAlso Provider.ProviderID = "2" _
            AndAlso EtradeTokenCode.Text <> Nothing)
        TK_TradingPWLabel.Visibility = TK_TradingPassword.Visibility
    End Sub

    Private Sub EtradeTokenCode_TextChanged(sender As Object, e As TextChangedEventArgs) Handles EtradeTokenCode.TextChanged
        EtradeTokenCode_Check()
    End Sub

    Private Sub Password_KeyDown(sender As Object, e As KeyEventArgs) Handles Password.KeyDown
        Select Case e.Key
            ' Enter runs the same logon path as the button, but only while the button is enabled,
            ' so the checks in Enabled_Check still apply.
            Case Key.Enter
                'Check
                EtradeTokenCode_Check()
                'Try to LogOn
                If BtnLogon.IsEnabled Then Button1_Click(BtnLogon, New RoutedEventArgs)
        End Select
    End Sub

    Private Sub Password_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles Password.PasswordChanged
        Enabled_Check()

    End Sub

    Private Sub UserName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles UserName.TextChanged
        Enabled_Check()
    End Sub

    ''' <summary>
    ''' The broker list and remembered credentials are loaded only once the control is in the visual
    ''' tree.
    ''' </summary>
    Private Sub MainPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Prepare()
    End Sub

    ''' <summary>
    ''' Display message
    ''' </summary>
    ''' <param name="msg">Text message</param>
    ''' <param name="vs">Show message if visibile</param>
    ''' <remarks></remarks>
    Private Sub Display_LoginStatus(msg As String, vs As Visibility)
        ' Shows the message in red, since it passes False for the colour flag.
        Display_LoginStatus(msg, vs, False)
    End Sub

    ''' <summary>
    ''' Display message
    ''' </summary>
    ''' <param name="msg">Text message</param>
    ''' <param name="vs">Show message if visibile</param>
    ''' <param name="yup">Set Green font color if true, red if False </param>
    ''' <remarks></remarks>
    Private Sub Display_LoginStatus(msg As String, vs As Visibility, yup As Boolean)
        LoginStatus.Content = msg
        LoginStatus.Visibility = vs
        LoginStatus.Foreground = New SolidColorBrush(If(yup, Colors.Green, Colors.Red))
    End Sub

    ''' <summary>
    ''' Reads the first child of the version document's root into VersionInfo, then builds Version
    ''' objects for the published and running versions. A malformed version string throws here, and
    ''' w_DownloadStringCompleted logs it.
    ''' </summary>
    Private Sub ProcessVersionXML(XMLText As String)
        Dim latestVersion As New VersionInfo
        Dim S As New XmlReaderSettings
        S.IgnoreWhitespace = True
        Dim XML As XDocument = XDocument.Load(
             XmlReader.Create(New StringReader(XMLText), S))
        latestVersion.LoadChildrenByValueAttribute(CType(XML.Root.FirstNode, XElement))

        Try
        Catch ex As Exception
        End Try

        Dim LatestLaunchVersion As New Version(latestVersion.Version)
        Dim CurrentLaunchAssembly As New Version(GetCurrentVersionStr)
        XML = Nothing
        latestVersion = Nothing
        CurrentLaunchAssembly = Nothing
        LatestLaunchVersion = Nothing
        ' Releases the version downloader once its one download has been handled.
        w = Nothing
    End Sub

    Private Sub RetrieveAndSendCredentials_Response(sender As Object,
                                                    response As garleDor.TradeDeskWS.RetrieveAndSendCredentialsResponse)
        Try
            ' A successful retrieval returns the form to password mode through Toggle.
            If response.Body.RetrieveAndSendCredentialsResult Then
                Display_LoginStatus("Credentials found!", Visibility.Visible, True)
                Toggle()
            Else
                Display_LoginStatus("Credentials not found.", Visibility.Visible, False)
            End If
        Catch ex As Exception
            ExceptionHandle(ex)
            ServerConnectionFailedExceptionMessageBox()
        End Try
    End Sub

    Private Sub InvalidTokenMessageBox()
        MessageBox.Show("Invalid Token, Please check your token and try again.")
    End Sub

    Private Sub ServerConnectionFailedExceptionMessageBox()
        MessageBox.Show("garleDor servers could not be contacted. " &
                        "Please check your internet connection and try again. " &
                        "See support pages for details.")
    End Sub

    ''' <summary>
    ''' Reset rebuilds the whole form through Prepare, which also cancels any provider request still
    ''' pending.
    ''' </summary>
    Private Sub btnReset_Click(sender As Object, e As RoutedEventArgs) Handles btnReset.Click
        Prepare()
    End Sub


#Region "IDisposable Support"
    ''' <summary>
    ''' Set on the first Dispose call. No resources are released beyond setting this flag.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overloads Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub Button1_Click_1(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Try
        Catch ex As Exception
            MessageBox.Show(String.Format("Congratulations {0} is already installed! " &
                                          "To start {0}, launch the application from your desktop or " &
                                          "menu at anytime.", "garleDor"))
        End Try
    End Sub

    ''' <summary>
    ''' Marks right-clicks as handled, so the event stops routing up the element tree.
    ''' </summary>
    Private Sub garleDorLogin_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseRightButtonDown
        e.Handled = True
    End Sub

#Region "login options"
    ''' <summary>
    ''' Switches between password logon and credential retrieval. The labels are set from the old
    ''' mode, then the flag flips, and the button visibility is computed from the new flag.
    ''' </summary>
    Private Sub Toggle()
        If NoPasswordLogon Then
            Password.Visibility = Visibility.Visible

            linkForgotPassword.Content = "Forgot Password?"
            labelUserName.Content = "User ID"
        Else
            Password.Visibility = Visibility.Collapsed
            linkForgotPassword.Content = "<< Back to login"
            labelUserName.Content = "Email"

        End If

        ' From this line on, NoPasswordLogon holds the new mode, so the visibility assignments
        ' below follow it.
        NoPasswordLogon = Not NoPasswordLogon
        BtnLogon.Visibility = UIHelper.ToVisibilityCollasped(Not NoPasswordLogon)
        BtnFindPassword.Visibility = UIHelper.ToVisibilityCollasped(NoPasswordLogon)
        RememberPasswordCheck.Visibility = BtnLogon.Visibility

        Label5.Visibility = Password.Visibility
    End Sub

#End Region

    ''' <summary>
    ''' Replaces Provider only when a real broker is selected. On the placeholder, the previous
    ''' Provider stays. It then rebuilds the optional pre-logon panel for brokers that supply one.
    ''' </summary>
    Private Sub Provider_Check()
        If BrokerList.SelectedIndex > 0 OrElse BrokerList.Items.Count = 1 Then Provider = GetMaster.Applications.Providers.GetByGUID(CStr(BrokerList.SelectedItem.tag))

        Stack_LogonAddtionalInfo.Children.Clear()
        ' Hidden rather than collapsed, so the panel keeps its layout space.
        Stack_LogonAddtionalInfoBorder.Visibility = Visibility.Hidden
        If Provider IsNot Nothing AndAlso TypeOf Provider Is IBrokerHaveSpecialPreLogonInfoToGather Then
            'Displayer special login info if applicable
            Try
                ' The broker's control is sized and placed to match LoginPanel, then the broker is
                ' told the control has been added. Any failure leaves the panel hidden.
                Dim pui As Control = CType(Provider, IBrokerHaveSpecialPreLogonInfoToGather).GetPreLogonUI
                If pui IsNot Nothing Then
                    pui.Width = LoginPanel.Width
                    Stack_LogonAddtionalInfoBorder.Visibility = Visibility.Visible
                    Stack_LogonAddtionalInfoBorder.Margin = LoginPanel.Margin
                    Stack_LogonAddtionalInfoBorder.HorizontalAlignment = LoginPanel.HorizontalAlignment
                    Stack_LogonAddtionalInfoBorder.Width = LoginPanel.Width
                    Stack_LogonAddtionalInfo.Children.Add(pui)
                    CType(Provider, IBrokerHaveSpecialPreLogonInfoToGather).ControlAdded(pui)
                End If
            Catch
            End Try
        End If
    End Sub

    Private Sub BrokerList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles BrokerList.SelectionChanged
        Enabled_Check()
        Provider_Check()
    End Sub

    Private Sub BtnFindPassword_Click(sender As Object, e As RoutedEventArgs) Handles BtnFindPassword.Click
        GetXMLAsync()
    End Sub

    Private Sub RememberPasswordCheck_Checked(sender As Object, e As RoutedEventArgs) Handles RememberPasswordCheck.Checked
        ' Shared by the Checked and Unchecked handlers, so the cookie always follows the box.
        lastRemeberLogin = RememberPasswordCheck.IsChecked.Value
    End Sub

    Private Sub RememberPasswordCheck_Unchecked(sender As Object, e As RoutedEventArgs) Handles RememberPasswordCheck.Unchecked
        lastRemeberLogin = RememberPasswordCheck.IsChecked.Value
    End Sub

    Friend Sub LogOffANdUnlockSession()
        ' Sends the stored machine ID synchronously so the server can release the session tied to
        ' it.
        TradeDeskService.LogOut(GetMacAddress)
    End Sub

    Private Sub w_DownloadStringCompleted(sender As Object, e As DownloadStringCompletedEventArgs) Handles w.DownloadStringCompleted
        Try
            ProcessVersionXML(e.Result)
        Catch ex As Exception
            ExceptionHandle(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns to the UI thread. An empty result means the credentials were rejected. Otherwise the
    ''' XML fills User and its licenses, and the session check decides whether the logon continues.
    ''' </summary>
    Private Sub _TradeDeskService_UserIsValidWithVersionCompleted(sender As Object,
                                                                  e As UserIsValidWithVersionCompletedEventArgs) Handles _TradeDeskService.UserIsValidWithVersionCompleted
        Try
            If e.Result = String.Empty Then
                Display_LoginStatus("Logon Failed.", Visibility.Visible)
                Exit Sub
            End If
            Display_LoginStatus("", Visibility.Collapsed)
            User.ProductLicenses.Clear()
            Dim doc As XDocument = XDocument.Load(New StringReader(e.Result))
            ' Each child of the first element under the root names a User property, and its Value
            ' attribute holds the value. Unknown names or missing attributes are skipped one at a
            ' time.
            For Each element As XElement In doc.Root.Elements.First.Elements
                Try
                    User.SetPropertyByName(User, element.Name.LocalName, element.Attribute(XName.Get("Value")).Value)
                Catch
                End Try
            Next
            ' Each license element's children fill one garleDorLicense the same way, and each
            ' license is added to User.ProductLicenses.
            Dim p As IEnumerable(Of XElement) = doc.Root.Elements().First.Elements("ProductLicenses")
            If p IsNot Nothing Then
                Dim l As New garleDorLicense
                For Each element As XElement In p.Elements
                    l = New garleDorLicense
                    For Each item As XElement In element.Elements
                        Try
                            User.SetPropertyByName(l, item.Name.LocalName, item.Attribute(XName.Get("Value")).Value)
                        Catch
                        End Try
                    Next
                    If l IsNot Nothing Then User.ProductLicenses.Add(l)
                Next
            End If
            p = Nothing ' Release if we can
            ' The server echoes back the ID of the session it accepted. A match means this
            ' instance holds the session, and a mismatch means another login is active.
            If User.MACID = LocalAPPID1 Then
                ' The broker index and remembered credentials are saved only after a successful
                ' logon, so failed attempts do not overwrite them.
                lastBroherIndex = BrokerList.SelectedIndex

                lastRemeberLogin = RememberPasswordCheck.IsChecked.Value
                If lastRemeberLogin Then
                    lastSavedPassword = Password.Password
                    lastSavedUserName = UserName.Text
                Else
                    lastSavedPassword = Nothing
                    lastSavedUserName = Nothing
                End If
                ' This instance's ID becomes the stored machine ID, so the next launch and LogOut
                ' send the same value.
                SetMacAddress(LocalAPPID1)
                If Provider.ByPassGetTokenProcess Then
                    SaveLastOAuthBrokerChoice()
                    Exit Sub
                End If
                Select Case Provider.Authentication.AuthenticationMethod
                    Case (AuthenticationInfo.EnumAuthenticationMethod.CustomMethod)
                        Dim bi As New BasicResponse
                        ' An exception from the custom workflow is recorded as an error on the
                        ' response rather than thrown. A Nothing result also counts as failure.
                        Try
                            bi = Provider.AuthenticateUsingCustomWorkflow
                        Catch ex As Exception
                            bi.AddError(ex)
                        End Try
                        If bi Is Nothing Then
                            bi = New BasicResponse
                            bi.Errors.Add("Failed")
                        End If
                        If bi.Errors.Any Then
                            MessageBox.Show("Your access was not authenticated!" & vbCrLf &
                                            bi.Errors.First.Problem & vbCrLf &
                                            "Contact us at tradingdesk.example if you need further assistance.",
                                            "garleDor")
                        Else
                            SaveLastOAuthBrokerChoice()
                        End If

                    Case (AuthenticationInfo.EnumAuthenticationMethod.NoSpecialProcess)
                        SaveLastOAuthBrokerChoice()
                    ' Any other authentication method goes through the OAuth request-token flow,
                    ' which continues in ProcessTokenResponse.
                    Case Else


                        GetRequestTokenAsync()

                End Select
            Else
                MessageBox.Show("There is a user already logged in with the same credentials." & vbCrLf &
                                "Login from last computer and 'Log Off' properly from the 'File' menu." & vbCrLf &
                                "Contact us at tradingdesk.example if you need further assistance.", "garleDor")
            End If
        Catch ex As Exception
            ExceptionHandle(ex)
            ServerConnectionFailedExceptionMessageBox()
        End Try
    End Sub

    Private Sub _TradeDeskService_RetrieveAndSendCredentialsCompleted(sender As Object,
                                                                      e As RetrieveAndSendCredentialsCompletedEventArgs) Handles _TradeDeskService.RetrieveAndSendCredentialsCompleted
        Try
            ' True means the server found the account. Toggle returns the form to password mode
            ' before the message appears.
            If e.Result Then
                Toggle()
                MessageBox.Show("Credentials found! Check your email.", "garleDor")
            Else
                MessageBox.Show("Credentials not found.", "garleDor")
            End If
        Catch ex As Exception
            ExceptionHandle(ex)
            ServerConnectionFailedExceptionMessageBox()
        End Try
    End Sub

    Private Sub linkForgotPassword_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles linkForgotPassword.MouseLeftButtonDown
        Toggle()
    End Sub

    ''' <summary>
    ''' Final step of the OAuth access-token path. Success raises OnLogin through
    ''' SaveLastOAuthBrokerChoice, and failure shows the invalid-token message. Errors while raising
    ''' the login offer to open a help page.
    ''' </summary>
    Private Sub Login_Complete(Success As Boolean)

        Try
            If Success Then
                SaveLastOAuthBrokerChoice()
            Else
                InvalidTokenMessageBox()
            End If
        Catch ex As Exception
            Try
                DebugMessage.DumpDebugInformation(ex, "Process_Tokens")
            Catch
            End Try
            If MessagePlusBox.Show("There was a problem starting the application." & vbCrLf &
                             "You can fix this issue at http:\\start.tradingdesk.example." & vbCrLf &
                             "Visit the webpage now?", "garleDor",
                             MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                System.Diagnostics.Process.Start("http:\\start.tradingdesk.example")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The provider may raise this event off the UI thread, so Login_Complete is queued on the
    ''' dispatcher.
    ''' </summary>
    Private Sub Provider_OnNotifyProcessTokensComplete(yup As Boolean) Handles Provider.OnNotifyProcessTokensComplete
        Dispatcher.BeginInvoke(Sub()
                                   Login_Complete(yup)
                               End Sub)
    End Sub
End Class
