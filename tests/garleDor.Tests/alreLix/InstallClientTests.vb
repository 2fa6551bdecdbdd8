Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports alreLix
Imports Xunit

''' <summary>
''' 003's install model driven as MainWindow drives it: the TradeDeskWS stand-in serves the version
''' and the install instructions, an HTTP folder on 127.0.0.1 serves the files.
''' </summary>
Public Class InstallClientTests
    Implements IDisposable

    ''' <summary>
    ''' The trailing separator lets the paths below be built by plain concatenation.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString) & Path.DirectorySeparatorChar
    Private ReadOnly App As String = Folder & "App" & Path.DirectorySeparatorChar
    Private ReadOnly Install As String = Folder & "Install" & Path.DirectorySeparatorChar
    ''' <summary>
    ''' The local instructions file that CreateInstallInStructions writes and the tests read back.
    ''' </summary>
    Private ReadOnly Instructions As String = Folder & "InstallInstructions.XML"
    ''' <summary>
    ''' The web service host serves the version and install-instruction files from this folder.
    ''' </summary>
    Private ReadOnly ServerFolder As String = Folder & "Server"
    ''' <summary>
    ''' The HTTP folder serves the download files from here.
    ''' </summary>
    Private ReadOnly AppFiles As String = Folder & "AppFiles"
    Private ReadOnly Server As ServiceHost
    Private ReadOnly Http As New HttpListener

    ''' <summary>
    ''' The order matters here. Host is set before the service opens on that same port, and
    ''' DefaultInstallFolder is Shared, so each test instance points it at its own listener.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(App)
        Directory.CreateDirectory(ServerFolder)
        Directory.CreateDirectory(AppFiles)
        File.WriteAllText(App & "a.txt", "a")
        File.WriteAllText(App & "b.txt", "b")
        ' GetCurrentVersionWPF returns this file, and the first test expects version 2.0 from it.
        File.WriteAllText(Path.Combine(ServerFolder, "garleDorVersion_WPF.XML"), "<garleDor.Abstracts.VersionInfo Version=""2.0"" />")
        Dim port As Integer = FreePort()
        InstallClient.Host = "http://127.0.0.1:" & port
        Server = Global.TradeDeskWS.Server.TradeDeskWSHost.Open(ServerFolder, "127.0.0.1", port)
        ' A second free port for the file server; the listener prefix is exactly
        ' DefaultInstallFolder, including its trailing slash.
        InstallClient.DefaultInstallFolder = "http://127.0.0.1:" & FreePort() & "/AppFiles/"
        Http.Prefixes.Add(InstallClient.DefaultInstallFolder)
        Http.Start()
        ' Serve loops on a pool thread until Dispose closes the listener.
        Task.Run(AddressOf Serve)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes the pending GetContext throw, which ends Serve's loop.
        Http.Close()
        Server.Close()
        Directory.Delete(Folder, True)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>The HTTP folder: the files of AppFiles, 404 for any other.</summary>
    Private Sub Serve()
        Do
            Dim c As HttpListenerContext
            Try
                ' GetContext blocks until a request arrives and throws once Http is closed, which
                ' is the loop's only exit.
                c = Http.GetContext()
            Catch
                Return
            End Try
            ' Only the last segment of the URL path is used, so every file is looked up directly
            ' in AppFiles.
            Dim f As String = Path.Combine(AppFiles, Path.GetFileName(c.Request.Url.LocalPath))
            If File.Exists(f) Then
                Dim b As Byte() = File.ReadAllBytes(f)
                c.Response.OutputStream.Write(b, 0, b.Length)
            Else
                ' A missing file is answered with a 404 and no body.
                c.Response.StatusCode = 404
            End If
            c.Response.Close()
        Loop
    End Sub

    ''' <summary>The client as MainWindow builds it.</summary>
    Private Shared Function TradeDeskService() As garleDor.TradeDeskWS.TradeDeskWSSoapClient
        ' The address is built from InstallClient.GetHost, so it follows whatever Host the test
        ' set last. Now.Ticks in the query gives each client a different address.
        Return New garleDor.TradeDeskWS.TradeDeskWSSoapClient(New BasicHttpBinding(), New EndpointAddress(String.Format("{0}/ws/TradeDeskWS.asmx?e=" & Now.Ticks, InstallClient.GetHost())))
    End Function

    ''' <summary>
    ''' MainWindow's instructions for the program's folder; writes the server's: b.txt changed, c.txt new.
    ''' </summary>
    Private Function CreateInstructions(c As InstallClient) As String
        Dim s As New InstallSources, idd As New InstallDirectoryDirection
        idd.Folder = App
        idd.IncludeSubdirectories = True
        idd.IncludeSubdirectoriesWithSpecialInclusionFlag = True
        idd.WebUpdateStyle = InstallDirectoryDirection.EnumWebUpdateStyle.AppendIfSubFolderFromRoot
        idd.IncludePatterns.Add("*.*")
        idd.UpdateFolder = InstallClient.DefaultInstallFolder.Replace("/AppFiles/", "/Sub/")
        s.Items.Add(idd)
        ' The local instructions record a.txt and b.txt as they currently are on disk.
        c.CreateInstallInStructions(s, Instructions, App)

        Dim remote As New InstallSources
        remote.LoadFromFile(Instructions)
        ' A size of 2 differs from the local one-byte b.txt, which marks it as changed, and
        ' matches the "bb" written below.
        remote.Items(0).Items.First(Function(f) f.Path = "b.txt").Size = 2
        ' c.txt is listed only on the server side, so it counts as a new file.
        remote.Items(0).Items.Add(New InstallFileSource With {.Path = "c.txt"})
        File.WriteAllText(Path.Combine(AppFiles, "b.txt"), "bb")
        File.WriteAllText(Path.Combine(AppFiles, "c.txt"), "c")
        ' GetInstallInstructionsWPF returns this server copy of the instructions.
        File.WriteAllText(Path.Combine(ServerFolder, "garleDorInstallInstructions_WPF.XML"), remote.Save.ToString)
        ' The same XML is returned for tests that call BeginInstall directly, without the web
        ' service.
        Return remote.Save.ToString
    End Function

    <Fact>
    Public Async Function TheChangedFilesOfANewVersionAreDownloadedAndInstalled() As Task
        Dim c As New InstallClient, soap = TradeDeskService()
        CreateInstructions(c)
        Dim version As New TaskCompletionSource(Of String), done As New TaskCompletionSource(Of Boolean), progress As New List(Of Integer)
        ' The SOAP completion feeds a TaskCompletionSource so the test can await the event-based
        ' call.
        AddHandler soap.GetCurrentVersionWPFCompleted, Sub(s, e) If e.Error Is Nothing Then version.SetResult(e.Result) Else version.SetException(e.Error)
        ' When the instructions arrive, the install starts as MainWindow starts it: App is the
        ' target and Install is the working folder.
        AddHandler soap.GetInstallInstructionsWPFCompleted, Sub(s, e) If e.Error Is Nothing Then c.BeginInstall(e.Result, App, Install) Else done.SetException(e.Error)
        AddHandler c.Progress, Sub(p) progress.Add(p)
        AddHandler c.OnUpdateCompleted, Sub(ok) done.SetResult(ok)

        soap.GetCurrentVersionWPFAsync()
        Dim remoteVersion As New garleDor.Abstracts.VersionInfo
        remoteVersion.LoadFromXMLPart(Await version.Task)
        Assert.Equal("2.0", remoteVersion.Version)

        soap.GetInstallInstructionsWPFAsync()
        Assert.True(Await done.Task)
        ' a.txt is unchanged, b.txt is replaced by "bb" and c.txt is added.
        Assert.Equal({"a", "bb", "c"}, {"a.txt", "b.txt", "c.txt"}.Select(Function(f) File.ReadAllText(App & f)))
        Assert.Equal(100, progress.Last)
        ' The working folder is removed after a successful install.
        Assert.False(Directory.Exists(Install))
    End Function

    <Fact>
    Public Async Function AnUnreachableServerComesBackAsAnError() As Task
        Dim c As New InstallClient
        Dim remote As String = CreateInstructions(c)
        Dim version As New TaskCompletionSource(Of Exception), done As New TaskCompletionSource(Of Boolean)
        ' Host now points at a port with nothing listening. The client below is built afterwards,
        ' so it uses this host.
        InstallClient.Host = "http://127.0.0.1:" & FreePort()
        Dim soap = TradeDeskService()
        AddHandler soap.GetCurrentVersionWPFCompleted, Sub(s, e) version.SetResult(e.Error)
        soap.GetCurrentVersionWPFAsync()
        ' The call to the dead host completes with an Error instead of throwing.
        Assert.NotNull(Await version.Task)

        ' The file folder is moved to a dead port too, so every download fails.
        InstallClient.DefaultInstallFolder = "http://127.0.0.1:" & FreePort() & "/AppFiles/"
        AddHandler c.OnUpdateCompleted, Sub(ok) done.SetResult(ok)
        c.BeginInstall(remote, App, Install)
        ' The install reports False and leaves App as it was: b.txt keeps its old text and c.txt
        ' is not created.
        Assert.False(Await done.Task)
        Assert.Equal("b", File.ReadAllText(App & "b.txt"))
        Assert.False(File.Exists(App & "c.txt"))
    End Function

    <Fact>
    Public Async Function TheUpdaterInUseGetsItsNewVersionAsHoldAnotherProgramIsMovedAside() As Task
        Dim c As New InstallClient, done As New TaskCompletionSource(Of Boolean), exes = {"alreLix.exe", "u.exe"}
        For Each f In exes
            ' Written before CreateInstructions runs, so both executables are listed locally with
            ' a size of 1.
            File.WriteAllText(App & f, "u")
        Next
        Dim remote As New InstallSources
        remote.LoadSourcesXML(CreateInstructions(c))
        For Each f In exes
            ' A size of 2 matches the "uu" served from AppFiles and marks both files as changed.
            remote.Items(0).Items.First(Function(i) i.Path = f).Size = 2
            File.WriteAllText(Path.Combine(AppFiles, f), "uu")
        Next
        AddHandler c.OnUpdateCompleted, Sub(ok) done.SetResult(ok)
        ' both run (alreLix.exe is this updater, u.exe the desk): each can be moved aside but not overwritten
        Using running As New FileStream(App & "alreLix.exe", FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Delete),
              desk As New FileStream(App & "u.exe", FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Delete)
            ' FileShare.Delete lets the install rename the open files, while the open handles stop
            ' them from being overwritten.
            c.BeginInstall(remote.Save.ToString, App, Install)
            Assert.True(Await done.Task)
        End Using
        ' (Mono empties a file when the copy over it fails, so the old texts aren't checked)
        Assert.Equal({"uu", "uu", "bb", "c"}, {"alreLix.exe_hold", "u.exe", "b.txt", "c.txt"}.Select(Function(f) File.ReadAllText(App & f)))
        ' The other program's old file is kept beside it as u.exe.bak, whereas the updater's new
        ' file lands under the _hold name asserted above.
        Assert.True(File.Exists(App & "u.exe.bak"))
    End Function

    <Fact>
    Public Async Function AnAddinWhoseUpdateFolderListsChangedFilesJoinsTheInstall() As Task
        Dim c As New InstallClient, s As New InstallSources, iddAddins As New InstallDirectoryDirection
        Dim addins As String = App & "Addins" & Path.DirectorySeparatorChar
        Directory.CreateDirectory(addins)
        File.WriteAllText(addins & "X.isl.dll", "old")
        ' The add-in's info file names DefaultInstallFolder as its update folder, so its
        ' instructions are fetched from the HTTP folder.
        File.WriteAllText(addins & "X.isl.dll.xml", "<garleDor.Addin.AddinClassInfo UpdateURLFolder=""" & InstallClient.DefaultInstallFolder & """ />")
        iddAddins.Folder = addins
        iddAddins.IncludeSubdirectories = True
        iddAddins.IncludePatterns.Add("*.*")
        ' Marks this folder as holding add-ins that are checked against their own update folders.
        iddAddins.IsAddinPath = True
        s.Items.Add(iddAddins)
        ' the add-ins' folder is the root here: Download takes a sub-folder from "\" paths only
        c.CreateInstallInStructions(s, Instructions, addins)
        ' Before the server has the add-in's instructions, no add-in needs an update.
        Assert.False(c.AddinsRequireUpdate(Instructions))

        Dim remote As New InstallSources
        remote.LoadFromFile(Instructions)
        ' A size of 4 differs from the local three-byte "old", so the add-in is seen as changed.
        remote.Items(0).Items.First(Function(f) f.Path.EndsWith("X.isl.dll")).Size = 4
        ' The add-in's remote instructions are served under its file name plus ".install.xml".
        File.WriteAllText(Path.Combine(AppFiles, "X.isl.dll.install.xml"), remote.Save.ToString)
        File.WriteAllText(Path.Combine(AppFiles, "X.isl.dll"), "new")
        Assert.True(c.AddinsRequireUpdate(Instructions))

        ' nothing of the desk changes: the add-in's files alone make the update
        Dim done As New TaskCompletionSource(Of Boolean)
        AddHandler c.OnUpdateCompleted, Sub(ok) done.SetResult(ok)
        ' Empty instructions for the desk, with the add-ins folder as the target.
        c.BeginInstall(New InstallSources().Save.ToString, addins, Install)
        Assert.True(Await done.Task)
        ' The add-in file was replaced by the served copy.
        Assert.Equal("new", File.ReadAllText(addins & "X.isl.dll"))
    End Function
End Class
