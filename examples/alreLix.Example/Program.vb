''' <summary>
''' alreLix.Example FOLDER: updates FOLDER as alreLix's window does (which needs WPF): asks the
''' TradeDeskWS host of the settings for the version, and when it differs from FOLDER's
''' garleDorVersion_WPF.XML, installs the changed files named by the server's install instructions.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Usage: alreLix.Example FOLDER")
            Return 1
        End If
        ' The path is made absolute and ends with exactly one separator, so joins such as folder &
        ' "garleDorVersion_WPF.XML" give a valid path. For example, both "app" and "app\" become
        ' "<current dir>\app\".
        Dim folder As String = Path.GetFullPath(args(0)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim c As New InstallClient, s As New InstallSources, idd As New InstallDirectoryDirection
        idd.Folder = folder
        idd.IncludeSubdirectories = True
        idd.IncludeSubdirectoriesWithSpecialInclusionFlag = True
        idd.WebUpdateStyle = InstallDirectoryDirection.EnumWebUpdateStyle.AppendIfSubFolderFromRoot
        idd.IncludePatterns.Add("*.*")
        idd.UpdateFolder = InstallClient.GetDefaultInstallFolder()
        s.Items.Add(idd)
        ' This writes an instructions file describing every file in the folder and its subfolders
        ' into the folder itself.
        c.CreateInstallInStructions(s, folder & "garleDorInstallInstructions_WPF.XML", folder)

        Dim soap As New garleDor.TradeDeskWS.TradeDeskWSSoapClient(New BasicHttpBinding(), New EndpointAddress(InstallClient.GetHost() & "/ws/TradeDeskWS.asmx"))
        Try
            Dim remote As New garleDor.Abstracts.VersionInfo, local As New garleDor.Abstracts.VersionInfo
            remote.LoadFromXMLPart(soap.GetCurrentVersionWPF())
            local.LoadFromFile(folder & "garleDorVersion_WPF.XML")
            Console.WriteLine("Version here {0}, on the server {1}", local.Version, remote.Version)
            ' When the versions are equal, the program exits with 0 and installs nothing.
            If local.Version = remote.Version Then Return 0

            ' OnUpdateCompleted stores the result in ok and sets done. Main blocks on done, with
            ' no timeout, until the install reports back.
            Dim done As New Threading.ManualResetEvent(False), ok As Boolean
            AddHandler c.Status, Sub(e) Console.WriteLine(e)
            AddHandler c.Progress, Sub(e) Console.WriteLine("{0} %", e)
            AddHandler c.OnUpdateCompleted, Sub(e)
                                                ok = e
                                                done.Set()
                                            End Sub
            ' The server's install instructions are applied to the folder, with an Install
            ' subfolder of it as the third argument.
            c.BeginInstall(soap.GetInstallInstructionsWPF(), folder, folder & "Install" & Path.DirectorySeparatorChar)
            done.WaitOne()
            Console.WriteLine(If(ok, "Updated.", "The update failed."))
            Return If(ok, 0, 2)
        Catch ex As Exception
            Console.WriteLine("The server could not be contacted: " & ex.Message)
            Return 2
        End Try
    End Function
End Module
