Imports System.IO
Imports System.Reflection
Imports System.ServiceModel
Imports System.Windows

Partial Public Class MainWindow
#Region "Update"

    ''' <summary>
    ''' InstallClient is declared WithEvents so its OnUpdateBegin, OnUpdateCompleted, Progress and
    ''' Status events reach the handlers at the end of this class. It also supplies every local path
    ''' and the host used below.
    ''' </summary>
    Private WithEvents InstallClient As New InstallClient

#End Region

#Region "OnForm"
    Sub New()
        InitializeComponent()
        Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        Me.WindowState = Windows.WindowState.Normal
        ' With no window style there is no title bar, so ButtonClose and the code paths that call
        ' CloseWindow are the way out.
        Me.WindowStyle = Windows.WindowStyle.None

        Me.Height = 350

        Try
            ' UBound returns the array length minus one, so n > 0 means another process with this
            ' name runs besides the current one. For example, two running copies give UBound 1.
            ' Any exception from the lookup is swallowed and startup continues.
            Dim n As Integer = UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName))
            If n > 0 Then
                MessageBox.Show("garleDor is already running on this computer.")
                End
            End If
        Catch
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' StartUp runs after Loaded and again from ButtonTryAgain. It first hides every action button
    ''' and the progress and error areas, so a retry starts from the same screen. It then fires the
    ''' version request, whose completed handler decides what appears next.
    ''' </summary>
    Private Sub StartUp()
        ButtonInstall.Visibility = Windows.Visibility.Hidden
        ButtonUpdateLater.Visibility = Windows.Visibility.Hidden
        ButtonTryAgain.Visibility = Windows.Visibility.Hidden
        ButtonUpdateManually.Visibility = Windows.Visibility.Hidden
        PanelProgress.Visibility = Windows.Visibility.Hidden
        TextErrors.Visibility = Windows.Visibility.Hidden

        ' The instructions are written to the same path that the version handler later passes to
        ' AddinsRequireUpdate, so this runs before the request is sent.
        CreateInstallInStructions()
        GetRemoteVerion()
        InstallerVersion.Text = "garleDor Installer " & GetLocalVerion()

    End Sub

    ''' <summary>
    ''' Declared WithEvents so both *Completed handlers below receive the asynchronous results; it
    ''' is created lazily by TradeDeskService.
    ''' </summary>
    Private WithEvents _TradeDeskService As TradeDeskWS.TradeDeskWSSoapClient
    Public Sub ClearErrors()
        Me.TextErrors.Text = ""
    End Sub
    ''' <summary>
    ''' ShowErrors also makes TextErrors visible, while ClearErrors only empties the text and leaves
    ''' visibility unchanged.
    ''' </summary>
    Public Sub ShowErrors(ByVal e As String)
        Me.TextErrors.Text = e
        Me.TextErrors.Visibility = Windows.Visibility.Visible
    End Sub

    Private Function GetLocalVerion() As String
        Return System.Reflection.Assembly.GetExecutingAssembly().FullName.Split(",")(1).Split("=")(1)
    End Function
    Private ReadOnly Property TradeDeskService() As TradeDeskWS.TradeDeskWSSoapClient
        Get
            ' The client is built once and reused, so both asynchronous calls raise events on this
            ' one WithEvents instance. The ticks are concatenated before String.Format replaces
            ' {0} with the host.
            If _TradeDeskService Is Nothing Then
                _TradeDeskService = New TradeDeskWS.TradeDeskWSSoapClient(New BasicHttpBinding(), New System.ServiceModel.EndpointAddress(String.Format("{0}/ws/TradeDeskWS.asmx?e=" & Now.Ticks, InstallClient.GetHost())))
            End If
            Return _TradeDeskService
        End Get
    End Property
    ''' <summary>
    ''' Used both when starting a call throws and when a completed event reports an error;
    ''' ButtonTryAgain reruns StartUp.
    ''' </summary>
    Private Sub ServerConnectionIsBadToGARLEDOR()
        ShowErrors("garleDor servers could not be contacted. Please check your internet connection and try again. See support pages for details.")
        ButtonTryAgain.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub GetRemoteVerion()
        Try
            ' This only starts the call; the result arrives in GetCurrentVersionWPFCompleted.
            TradeDeskService.GetCurrentVersionWPFAsync()
        Catch ex As Exception
            ServerConnectionIsBadToGARLEDOR()
        End Try
    End Sub
    Private Sub Startup_garleDor()
        ' GetLocalDirectoryPath is joined to the file name by plain concatenation, so it is
        ' expected to end with a path separator.
        Dim alreLixExecuatble As String = InstallClient.GetLocalDirectoryPath() & "garleDor_Trading.exe"
        If IO.File.Exists(alreLixExecuatble) Then
            ' In both branches the process ends through CloseWindow, either after starting the
            ' program or after the message.
            Process.Start(alreLixExecuatble)
            Me.CloseWindow()
        Else
            MessageBox.Show("Please place this program in the garleDor directory.")
            Me.CloseWindow()
        End If

    End Sub
    Private Sub CloseWindow()
        ' Close only closes the window; End then terminates the whole process.
        Me.Close()
        End
    End Sub
    Private Sub ButtonClose_Click(sender As Object, e As RoutedEventArgs) Handles ButtonClose.Click
        Me.CloseWindow()
    End Sub
    Private Sub _TradeDeskService_GetInstallInstructionsWPFCompleted(sender As Object, e As TradeDeskWS.GetInstallInstructionsWPFCompletedEventArgs) Handles _TradeDeskService.GetInstallInstructionsWPFCompleted
        ' Reached after LaunchAutoUpdateProcess. The returned instructions start the install from
        ' the local directory into the local install directory, and progress then comes back
        ' through the InstallClient events.
        If e.Error IsNot Nothing OrElse e.Cancelled Then
            ServerConnectionIsBadToGARLEDOR()
            Return
        End If
        Me.InstallClient.BeginInstall(e.Result, InstallClient.GetLocalDirectoryPath(), InstallClient.GetLocalInstallDirectoryPath())
    End Sub
    ''' <summary>
    ''' Receives the remote version from the server.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _TradeDeskService_GetCurrentVersionWPFCompleted(sender As Object, e As TradeDeskWS.GetCurrentVersionWPFCompletedEventArgs) Handles _TradeDeskService.GetCurrentVersionWPFCompleted
        ' On success, the XML part from the server is parsed into a VersionInfo for comparison
        ' with the local file.
        If e.Error IsNot Nothing Then ServerConnectionIsBadToGARLEDOR() : Return
        Dim remoteVersion As Abstracts.VersionInfo = New Abstracts.VersionInfo()
        remoteVersion.LoadFromXMLPart(e.Result)
        Dim localVersion As Abstracts.VersionInfo = GetLocalVerionWPF()

        'should any idle addins require updates? if so then add these additional files'
        '  to the update set - included in either trade desk update or force desk update if nothing else 
        '  updates
        Dim addinsUpdate As Boolean
        Try
            ' A failure here leaves addinsUpdate False, so an error in the addin check alone does
            ' not block startup.
            addinsUpdate = InstallClient.AddinsRequireUpdate(InstallClient.GetLocalInstallInstructionsPath())
        Catch ex As Exception
        End Try

        Try
            ' Equal versions with addins needing updates launch the update, and equal versions
            ' otherwise start the program. Differing versions, or any exception while comparing,
            ' offer the update. For example, local 1.0 and remote 1.1 show the update option.
            If localVersion.Version = remoteVersion.Version AndAlso addinsUpdate Then
                LaunchAutoUpdateProcess()
            ElseIf localVersion.Version = remoteVersion.Version Then
                Startup_garleDor()
            Else
                ShowUpdateOption(remoteVersion)
            End If
        Catch
            ShowUpdateOption(remoteVersion)
        End Try
    End Sub
    Private Function GetLocalVerionWPF() As Abstracts.VersionInfo
        ' When the file is missing, an unloaded VersionInfo is still returned, so the caller
        ' always gets an object.
        Dim localVersionInstallFile As String = InstallClient.GetLocalDirectoryPath() & "garleDorVersion_WPF.XML"
        Dim local As New Abstracts.VersionInfo
        If File.Exists(localVersionInstallFile) Then
            local.LoadFromXMLPart(File.ReadAllText(localVersionInstallFile))
            Return local
        Else
            Return local
        End If

    End Function
    ''' <summary>
    ''' These delegates wrap InstallClientProgress and InstallClientStatus so the event handlers can
    ''' pass them to the window's Dispatcher.
    ''' </summary>
    Private Delegate Sub UpdateProgressDelegate(e As Integer)

    Private updatePbDelegate As New UpdateProgressDelegate(AddressOf InstallClientProgress)

    Private Delegate Sub UpdateStatusDelegate(e As String)

    Private updateStDelegate As New UpdateStatusDelegate(AddressOf InstallClientStatus)

    ''' <summary>
    ''' Show the update
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowUpdateOption(v As Abstracts.VersionInfo)
        ButtonInstall.Visibility = Windows.Visibility.Visible

        ' ForceUpdate from the remote version hides the Later button, leaving install or close as
        ' the choices.
        If v.ForceUpdate Then
            ButtonUpdateLater.Visibility = Windows.Visibility.Hidden
        Else
            ButtonUpdateLater.Visibility = Windows.Visibility.Visible
        End If

        Me.UpdateLayout()
    End Sub

    ''' <summary>
    ''' Startup the auto update of garleDor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ButtonInstall_Click(sender As Object, e As RoutedEventArgs) Handles ButtonInstall.Click
        ' Both this button and the addins-only case go through LaunchAutoUpdateProcess, which
        ' first fetches instructions from the service.
        Me.LaunchAutoUpdateProcess()

    End Sub
    Private Sub ButtonUpdateLater_Click(sender As Object, e As RoutedEventArgs) Handles ButtonUpdateLater.Click
        Me.Startup_garleDor()
    End Sub
    Private Sub ButtonUpdateManually_Click(sender As Object, e As RoutedEventArgs) Handles ButtonUpdateManually.Click
        ' Opens the launch page on the same host with the shell's default handler, then exits.
        Process.Start(InstallClient.GetHost() & "/Pages/Launch/LaunchApp.aspx")
        Me.CloseWindow()
    End Sub

    ''' <summary>
    ''' Launches the background auto update process for WPF or Win Form garleDor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LaunchAutoUpdateProcess()
        ' Only requests instructions; the install itself begins in
        ' GetInstallInstructionsWPFCompleted.
        TradeDeskService.GetInstallInstructionsWPFAsync()
    End Sub

    Private Sub ButtonTryAgain_Click(sender As Object, e As RoutedEventArgs) Handles ButtonTryAgain.Click
        Me.StartUp()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The sleep blocks the window's thread for three seconds after loading, before StartUp
        ' runs.
        System.Threading.Thread.Sleep(3000)
        StartUp()
    End Sub

    ''' <summary>
    ''' Creates the install instructions file which tells the updater what files to check for on the server
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateInstallInStructions()
        ' Two directory rules are built. The first covers the application folder with subfolders
        ' appended from the root and a fixed remote update folder. The second covers the addins
        ' folder, marked as an addin path.
        Dim s As New InstallSources
        Dim idd As New InstallDirectoryDirection
        Dim iddAddins As New InstallDirectoryDirection

        idd.Folder = InstallClient.GetLocalDirectoryPath()
        idd.IncludeSubdirectories = True
        idd.IncludeSubdirectoriesWithSpecialInclusionFlag = True
        idd.WebUpdateStyle = InstallDirectoryDirection.EnumWebUpdateStyle.AppendIfSubFolderFromRoot

        With idd
            .IncludePatterns.Add("*.*")
            .UpdateFolder = "http://www.appfiles.example/Install/AppFiles/"

            .ExcludePatterns.Add(".pdb")
            .ExcludePatterns.Add(".bak")
            .ExcludePatterns.Add(".exe_hold")

            .ExcludePatterns.Add(".vshost.exe")
            .ExcludePatterns.Add(".vshost.exe.config")
            .ExcludePatterns.Add(".Install.Dir")

        End With

        iddAddins.Folder = InstallClient.GetLocalDirectoryPath() & "Data\Common\StrategyCenter\Final\Addins\"
        iddAddins.IncludeSubdirectories = True
        ' Unlike the main folder, the special inclusion flag is off here and no UpdateFolder is
        ' set.
        iddAddins.IncludeSubdirectoriesWithSpecialInclusionFlag = False
        With iddAddins
            .IncludePatterns.Add("*.*")
            .WebUpdateStyle = InstallDirectoryDirection.EnumWebUpdateStyle.Addin

            .ExcludePatterns.Add(".pdb")
            .ExcludePatterns.Add(".bak")
            .ExcludePatterns.Add(".exe_hold")
            .IsAddinPath = True
        End With

        With s
            .Items.Add(idd)
            .Items.Add(iddAddins)
        End With
        ' The rules are written to GetLocalInstallInstructionsPath, with the local directory
        ' passed as the base.
        Me.InstallClient.CreateInstallInStructions(s, InstallClient.GetLocalInstallInstructionsPath(), InstallClient.GetLocalDirectoryPath())

    End Sub

    ''' <summary>
    ''' Auto Update is checking for new files on the server
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InstallClient_OnUpdateBegin() Handles InstallClient.OnUpdateBegin
        ' While an update runs, the choices are hidden and ButtonClose is disabled, so the window
        ' cannot be closed through it mid-install.
        Me.ButtonUpdateLater.Visibility = Windows.Visibility.Hidden
        Me.ButtonUpdateManually.Visibility = Windows.Visibility.Hidden
        Me.ButtonInstall.Visibility = Windows.Visibility.Hidden
        Me.ButtonClose.IsEnabled = False

        Me.UpdateLayout()

    End Sub
    ''' <summary>
    ''' Autoupdate has completed
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub InstallClient_OnUpdateCompleted(e As Boolean) Handles InstallClient.OnUpdateCompleted
        Me.ButtonClose.IsEnabled = True
        ' On failure, Later and Manually become visible so the user can still start the existing
        ' program or use the web page. On success, the program starts at once.
        Me.ButtonUpdateLater.Visibility = If(Not e, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        Me.ButtonUpdateManually.Visibility = If(Not e, Windows.Visibility.Visible, Windows.Visibility.Hidden)

        Me.PanelProgress.Visibility = Windows.Visibility.Hidden
        Me.ButtonClose.IsEnabled = True

        Me.UpdateLayout()

        If e Then
            Startup_garleDor()
        Else
            MessageBox.Show("The auto update failed. Please update manually garleDor.")
        End If

    End Sub

    ''' <summary>
    ''' Auto Update Progress
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub InstallClient_Progress(e As Integer) Handles InstallClient.Progress
        ' Dispatcher.Invoke runs InstallClientProgress on the window's thread at Background
        ' priority and waits for it before returning.
        Me.Dispatcher.Invoke(updatePbDelegate, Windows.Threading.DispatcherPriority.Background, New Object() {e})

    End Sub
    ''' <summary>
    '''Auto Update Status
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub InstallClient_Status(e As String) Handles InstallClient.Status
        Me.Dispatcher.Invoke(updateStDelegate, Windows.Threading.DispatcherPriority.Background, New Object() {e})

    End Sub
    Private Sub InstallClientProgress(e As Integer)
        ' The bar shows only strictly between 1 and 100. For example, 0, 1 and 100 hide it, while
        ' 50 shows it half full; the panel is shown either way.
        Me.ProgressBar1.Visibility = If(e > 1 And e < 100, Windows.Visibility.Visible, Windows.Visibility.Hidden)
        Me.ProgressBar1.Value = e
        Me.PanelProgress.Visibility = Windows.Visibility.Visible
        Me.UpdateLayout()
    End Sub
    Private Sub InstallClientStatus(e As String)
        ' In VB a string compared with Nothing counts Nothing as empty, so both null and "" hide
        ' the label and set a single space as its content.
        Me.Status.Visibility = If(e <> Nothing, Windows.Visibility.Visible, Windows.Visibility.Hidden)
        Me.Status.Content = If(e = Nothing, " ", e)
        Me.PanelProgress.Visibility = Windows.Visibility.Visible

        Me.UpdateLayout()

    End Sub
#End Region

End Class
