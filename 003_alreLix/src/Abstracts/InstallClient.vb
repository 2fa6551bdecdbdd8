''' <summary>
''' Runs the install model of InstallSources.vb for the updater: writes the local install instructions,
''' compares the server's with them, downloads the changed files in the background into the install
''' folder and moves them into the program's folder.
''' </summary>
''' <remarks>OnUpdateBegin and OnUpdateCompleted come on the thread that called BeginInstall,
''' Progress and Status on the worker.</remarks>
Public Class InstallClient

    Public Event OnUpdateBegin()
    Public Event OnUpdateCompleted(e As Boolean)
    Public Event Progress(e As Integer)
    Public Event Status(e As String)

    ''' <summary>The TradeDeskWS host, such as http://127.0.0.1:8080: setting Host in alreLix.exe.config.</summary>
    Public Shared Property Host As String = Configuration.ConfigurationManager.AppSettings("Host")
    ''' <summary>The URL folder of the files in the program's root: setting DefaultInstallFolder.</summary>
    Public Shared Property DefaultInstallFolder As String = Configuration.ConfigurationManager.AppSettings("DefaultInstallFolder")

    Private WithEvents Worker As New ComponentModel.BackgroundWorker
    Private InstructionsPath As String = GetLocalInstallInstructionsPath()
    Private AddinUpdates As New List(Of InstallDirectoryDirection)

    Public Shared Function GetHost() As String
        Return Host
    End Function

    Public Shared Function GetDefaultInstallFolder() As String
        Return DefaultInstallFolder
    End Function

    ''' <summary>The program's folder, ending with the separator.</summary>
    Public Shared Function GetLocalDirectoryPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    ''' <summary>The folder the files are downloaded into before they replace the program's.</summary>
    Public Shared Function GetLocalInstallDirectoryPath() As String
        Return GetLocalDirectoryPath() & "Install" & IO.Path.DirectorySeparatorChar
    End Function

    Public Shared Function GetLocalInstallInstructionsPath() As String
        Return GetLocalDirectoryPath() & "garleDorInstallInstructions_WPF.XML"
    End Function

    ''' <summary>
    ''' Scans the folders of s from Root and saves the result at Path; BeginInstall compares the
    ''' server's instructions with it.
    ''' </summary>
    Public Sub CreateInstallInStructions(s As InstallSources, Path As String, Root As String)
        For Each d In s.Items
            IO.Directory.CreateDirectory(d.Folder)
        Next
        IO.File.WriteAllText(Path, s.ToInstallInStructions(Root))
        InstructionsPath = Path
    End Sub

    ''' <summary>
    ''' Asks each add-in's update folder for its install instructions; the add-ins whose files
    ''' differ from the local ones join the next BeginInstall.
    ''' </summary>
    Public Function AddinsRequireUpdate(Path As String) As Boolean
        Dim local As New InstallSources, remote As New InstallSources
        local.LoadSourcesXML(IO.File.ReadAllText(Path))
        remote.LoadSourcesXML(IO.File.ReadAllText(Path))
        remote.UpdateRemoteAddinDirections()
        remote.ProcessUpdateRequirements(local)
        AddinUpdates = remote.Items.Where(Function(d) d.IsAddinPath AndAlso d.RequiresUpdate).ToList
        Return AddinUpdates.Count > 0
    End Function

    ''' <summary>
    ''' Downloads in the background the files of RemoteInstructions that differ from the local
    ''' instructions into InstallDirectory, then moves them into LocalDirectory.
    ''' </summary>
    Public Sub BeginInstall(RemoteInstructions As String, LocalDirectory As String, InstallDirectory As String)
        RaiseEvent OnUpdateBegin()
        Worker.RunWorkerAsync({RemoteInstructions, LocalDirectory, InstallDirectory})
    End Sub

    Public Sub ReportProgress(e As Integer)
        RaiseEvent Progress(e)
    End Sub

    Private Sub Worker_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
        Dim LocalDirectory As String = e.Argument(1), InstallDirectory As String = e.Argument(2)
        Dim remote As New InstallSources, local As New InstallSources
        remote.LoadSourcesXML(e.Argument(0))
        remote.Items.AddRange(AddinUpdates.Where(Function(d) Not remote.Exist(d)).ToList)
        local.LoadFromFile(InstructionsPath)
        remote.ProcessUpdateRequirements(local)

        RaiseEvent Status("Downloading the updated files...")
        If IO.Directory.Exists(InstallDirectory) Then IO.Directory.Delete(InstallDirectory, True)
        IO.Directory.CreateDirectory(InstallDirectory)
        Dim count As Integer = remote.GetAllItemCOunt
        For Each d In remote.Items
            If Not d.Download(InstallDirectory, Me, count) Then
                e.Result = False
                Return
            End If
        Next

        RaiseEvent Status("Installing the updated files...")
        For Each f In IO.Directory.GetFiles(InstallDirectory, "*", IO.SearchOption.AllDirectories)
            InstallFile(f, LocalDirectory & f.Substring(InstallDirectory.Length))
        Next
        IO.Directory.Delete(InstallDirectory, True)
        e.Result = True
    End Sub

    ''' <summary>
    ''' This running updater can't be overwritten: its new file is written beside it as alreLix.exe_hold,
    ''' which the trading desk's start copies over alreLix.exe and the install instructions exclude.
    ''' Any other file in use (the desk, or the LIB the updater has loaded) is moved aside as .bak and replaced.
    ''' </summary>
    Private Shared Sub InstallFile(Source As String, Target As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Target))
        Try
            IO.File.Copy(Source, Target, True)
        Catch ex As IO.IOException When IO.Path.GetFileName(Target).Equals(IO.Path.GetFileName(Reflection.Assembly.GetExecutingAssembly.Location), StringComparison.OrdinalIgnoreCase)
            IO.File.Copy(Source, Target & "_hold", True)
        Catch ex As IO.IOException
            IO.File.Delete(Target & ".bak")
            IO.File.Move(Target, Target & ".bak")
            IO.File.Copy(Source, Target)
        End Try
    End Sub

    Private Sub Worker_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs) Handles Worker.RunWorkerCompleted
        If e.Error IsNot Nothing Then RaiseEvent Status(e.Error.Message)
        RaiseEvent OnUpdateCompleted(e.Error Is Nothing AndAlso e.Result)
    End Sub
End Class
