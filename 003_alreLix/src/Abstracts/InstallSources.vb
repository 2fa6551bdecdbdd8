Imports alreLix.Abstracts


''' <summary>
''' reppresents a file and knows if it requires update!
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class InstallFileSource
    Inherits SuperBaseAbstract

    ''' <summary>
    ''' Set by ProcessUpdateRequirements from the comparison with the other side's entry, or forced
    ''' True by the direction's MarkAsRequiresUpdate; InstallDirectoryDirection.Download fetches
    ''' only the items where it is True.
    ''' </summary>
    Friend RequiresUpdate As Boolean

    Public Property Path As String
    Public Property Created As DateTime
    Public Property Size As Long
    Public Property WebUpdateFolder As String

    Friend Update As Boolean

    Public Sub New()
    End Sub

    Public Sub New(Root As String, f As IO.FileInfo)
        Init(Root, f, Nothing)
    End Sub

    Public Sub New(Root As String, f As IO.FileInfo, UpdateFolder As String)
        Init(Root, f, UpdateFolder)
    End Sub

    Private Sub Init(Root As String, f As IO.FileInfo, UpdateFolder As String)
        ' The relative path is the full name with Root's length cut off, so the file must lie
        ' under Root: with Root C:\App and file C:\App\bin\a.dll it becomes \bin\a.dll, leading
        ' separator included.
        Path = f.FullName.Substring(Root.Length)
        Created = f.CreationTime
        Size = f.Length
        WebUpdateFolder = UpdateFolder
    End Sub

    Public Function IsTheSame(i As InstallFileSource) As Boolean
        ' Identity ignores date and size; VB string equality treats Nothing and an empty string as
        ' equal, so an item with no update folder matches one with an empty folder.
        Return i.Path = Path And i.WebUpdateFolder = WebUpdateFolder
    End Function

    Public Sub ProcessUpdateRequirements(e As InstallFileSource)
        ' True only for the same item whose creation time or size differs; e must not be Nothing,
        ' which the direction ensures by checking Contains before it looks e up.
        RequiresUpdate = IsTheSame(e) And (e.Created <> Created Or e.Size <> Size)
    End Sub

    ''' <summary>
    ''' downloads this item to the new folder root but preserves the directory structure
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Download(TempRoot As String) As Boolean
        ' The path check comes before any folder is created or any request is made.
        If Not StaysInsideRoot(Path) Then
            Return False
        End If

        Dim Cli As New System.Net.WebClient

        Dim Name As String = Path
        Dim ext As String = Nothing
        ' With Path \bin\a.dll, Name is a.dll and ext is \bin\, so TempRoot gains \bin\ and the
        ' file lands in the same relative folder it had under the install root.
        If Path.Contains("\") Then
            Name = Path.Substring(Path.LastIndexOf("\") + 1)
            ext = Path.Substring(0, Path.LastIndexOf("\") + 1)
            TempRoot &= ext
        End If


        Dim LocalURLFolder As String = WebUpdateFolder

        ' Comparing a string with Nothing in VB is also True for an empty string, so both fall
        ' back to the client's default install folder.
        If LocalURLFolder = Nothing Then
            LocalURLFolder = InstallClient.GetDefaultInstallFolder
        End If

        If IO.Directory.Exists(TempRoot) = False Then
            IO.Directory.CreateDirectory(TempRoot)
        End If
        Try
            ' The URL is plain concatenation of folder and name, so the folder must end with its
            ' own separator, as LoadFromRoot gives subfolder entries; any download error returns
            ' False, and the client is disposed on both paths.
            Cli.DownloadFile(LocalURLFolder & Name, TempRoot & Name)
            Return True
        Catch ex As Exception
            Return False
        Finally
            Cli.Dispose()
        End Try
    End Function

    Private Shared Function StaysInsideRoot(p As String) As Boolean
        ' A Nothing path passes; a segment between \ or / fails when it is two or more characters
        ' of only dots and spaces, such as .., or holds a character invalid in file names, while a
        ' single dot passes the length test.
        If p Is Nothing Then Return True
        For Each seg In p.Split("\"c, "/"c)
            If seg.Length > 1 AndAlso seg.Trim(" "c, "."c).Length = 0 Then Return False
            If seg.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Next
        Return True
    End Function
End Class

<Serializable()>
Partial Public Class InstallDirectoryDirection
    Inherits SuperBaseAbstract

    Public Enum EnumWebUpdateStyle
        Addin
        AppendFromRoot
        AppendIfSubFolderFromRoot
    End Enum

    Public Property Folder As String
    ''' <summary>
    ''' Include entries are wildcard patterns for Directory.GetFiles; exclude entries are
    ''' case-sensitive name endings, so .pdb drops a.pdb but not A.PDB.
    ''' </summary>
    Public Property IncludePatterns As New List(Of String)
    Public Property ExcludePatterns As New List(Of String)
    Public Property IncludeSubdirectories As Boolean
    ''' <summary>
    ''' When set, a subfolder is walked only if it directly holds a file matching *.Install.Dir, and
    ''' the same test repeats at every level.
    ''' </summary>
    Public Property IncludeSubdirectoriesWithSpecialInclusionFlag As Boolean

    Public Property WebUpdateStyle As EnumWebUpdateStyle = EnumWebUpdateStyle.Addin
    Public Property IsAddinPath As Boolean

    'if WebUpdateStyle is Append root then UpdateFolder should be the foldername inside the install files root folder
    'if WebUpdateStyle is Addin( another update for a legal addin) then  UpdateFolder should be
    '                               the folder inside the root install files folder
    '                           and AddinInfo name should be the {AddinIFileName}.Dll.isl.Xml ( case sensitive) and should belong to the AddinPath
    '               if such a file does not exist, well then the update style is AppendIfSubfolderFromRoot , but I don't know if the addin needs to update then
    Public Property UpdateFolder As String
    Public Property AddinInfoName As String

    Public Property Items As New List(Of InstallFileSource)
    ''' <summary>
    ''' Set during the scan to the folder of the last file found; SaveAddinInstruction writes into
    ''' that folder.
    ''' </summary>
    Public Property FileSourceFolderPath As String

    Public Function RequiresUpdate() As Boolean
        Return Items.Any(Function(f) f.RequiresUpdate)
    End Function

    Public Function GetFiles() As List(Of IO.FileInfo)
        Dim l As New List(Of IO.FileInfo)
        GetFiles(l, Folder)
        Return l
    End Function

    ''' <summary>
    ''' Files are gathered once per include pattern, so a file matched by two patterns is added
    ''' twice; the recursive calls share the one list and this direction's patterns.
    ''' </summary>
    Public Sub GetFiles(l As List(Of IO.FileInfo), Folder As String)
        For Each Pat In IncludePatterns
            If IO.Directory.Exists(Folder) Then
                For Each FL In IO.Directory.GetFiles(Folder, Pat)
                    Dim f As New IO.FileInfo(FL)
                    FileSourceFolderPath = f.Directory.FullName
                    If ExcludePatterns.Any(Function(ext) f.Name.EndsWith(ext)) = False Then
                        l.Add(f)
                    End If
                Next
            End If
        Next

        If IncludeSubdirectories Then
            For Each FLD In IO.Directory.GetDirectories(Folder)
                If IncludeSubdirectoriesWithSpecialInclusionFlag Then
                    If IO.Directory.GetFiles(FLD, "*.Install.Dir").Count > 0 Then
                        GetFiles(l, FLD)
                    End If
                Else
                    GetFiles(l, FLD)
                End If
            Next
        End If
    End Sub

    Public Function HasUpdateFolder() As Boolean
        ' False for both Nothing and an empty string.
        Return UpdateFolder <> Nothing
    End Function

    Public Sub LoadFromRoot(Root As String)
        Dim l = GetFiles()
        If l.Count > 0 Then
            ' Only the Addin style derives UpdateFolder, from the info files beside the first file
            ' found, and AddinInfoName is looked up only when that yields a folder.
            Select Case WebUpdateStyle
                Case EnumWebUpdateStyle.Addin
                    UpdateFolder = InstallSources.GetSpecialAddinFolderURL(l(0))
                    If HasUpdateFolder() Then
                        AddinInfoName = InstallSources.GetSpecialAddin_ISL_XML_Filename(l(0))
                    End If
            End Select
        End If
        ' Items are rebuilt from scratch so repeated loads do not stack duplicates.
        Items.Clear()
        For Each f In l
            Dim LocalUpdateFolder As String
            LocalUpdateFolder = UpdateFolder
            Select Case WebUpdateStyle
                Case EnumWebUpdateStyle.AppendFromRoot
                Case EnumWebUpdateStyle.AppendIfSubFolderFromRoot
                    ' Files directly in Root get no folder and so download from the default
                    ' install folder; files in subfolders get UpdateFolder plus their relative
                    ' folder.
                    LocalUpdateFolder = Nothing
                    Dim RootInfoParent As New IO.DirectoryInfo(Root) 'Dev\DEV8 last element
                    ' Both sides are rebuilt from parent plus name and uppercased, so a trailing
                    ' separator or differing case in Root does not make the top folder look like a
                    ' subfolder.
                    Dim FolderInfoParent As String = IO.Path.Combine(f.Directory.Parent.FullName, f.Directory.Name).ToUpper 'Dev\DEV8\Desktop => parent Dev\Dev8 
                    Dim t As String = IO.Path.Combine(RootInfoParent.Parent.FullName, RootInfoParent.Name).ToUpper 'Dev\DEV8 =>  Dev\Dev8
                    If FolderInfoParent <> t Then
                        LocalUpdateFolder = UpdateFolder
                        ' With Root C:\App, UpdateFolder upd and a file in C:\App\bin, this gives
                        ' upd\bin, then upd/bin after the slash swap, then upd/bin/.
                        LocalUpdateFolder = UpdateFolder & f.Directory.FullName.Substring(Root.Length)
                        LocalUpdateFolder = LocalUpdateFolder.Replace("\", "/")
                        If LocalUpdateFolder.EndsWith("/") = False Then LocalUpdateFolder &= "/"
                    End If
            End Select

            Items.Add(New InstallFileSource(Root, f, LocalUpdateFolder))
        Next
    End Sub

    Public Overrides Function Save() As System.Xml.Linq.XElement
        ' Items are written as child elements after what the base Save produces.
        Dim e = MyBase.Save(True)
        For Each i In Items
            e.Add(i.Save(True))
        Next
        Return e
    End Function

    Public Overrides Sub Load(e As System.Xml.Linq.XElement)
        MyBase.Load(e)
        Dim i As New InstallFileSource
        ' Every child element is read as an InstallFileSource, and Items is not cleared first, so
        ' loading into a filled object appends to it.
        For Each fe In e.Elements
            i = New InstallFileSource
            i.Load(fe)
            Items.Add(i)
        Next
    End Sub

    'returns something like {AddinName}.isl.dll.install.xml
    Private Function GetAddInstallFileName() As String
        ' Text comparison makes the match case-insensitive, and a count of -1 replaces every
        ' occurrence: X.isl.DLL.xml becomes X.isl.dll.install.xml.
        Return Microsoft.VisualBasic.Strings.Replace(AddinInfoName, ".dll.", ".dll.install.", 1, -1, CompareMethod.Text)
    End Function

    ''' <summary>
    ''' saves the plugins install instruction on theis folder
    '''  {AddinName}.Dll.install.xml
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub SaveAddinInstruction(e As InstallSources)
        ' Runs only for addin directions whose info name is neither Nothing nor empty; And
        ' evaluates both sides.
        If IsAddinPath And AddinInfoName <> Nothing Then
            ' The written sources keep e's settings but list only this direction, under the same
            ' name that UpdateRemoteAddinDirections requests below UpdateFolder.
            Dim act As InstallSources = e.Copy
            act.Items.Clear()
            act.Items.Add(Copy)

            IO.File.WriteAllText(FileSourceFolderPath & "\" & GetAddInstallFileName, act.Save.ToString)
        End If
    End Sub

    Public Function IsTheSame(e As InstallDirectoryDirection) As Boolean
        ' Directions match by addin flag, update folder and info name, not by Folder, so two
        ' non-addin directions with the same UpdateFolder count as one.
        Return e.IsAddinPath = IsAddinPath And e.UpdateFolder = UpdateFolder And e.AddinInfoName = AddinInfoName
    End Function

    ''' <summary>
    ''' For addin only, so the items should come from a '"+addin.isl..." file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateRemoteAddinDirections()
        Try
            If IsAddinPath Then
                Dim r As String = UpdateFolder & GetAddInstallFileName()
                Dim cli As New System.Net.WebClient
                Try
                    Dim s As String = cli.DownloadString(r)
                    Dim l As New InstallSources
                    l.LoadSourcesXML(s)
                    ' Items are cleared only after the text downloads and parses, so a failure
                    ' leaves them as they were; an empty remote list leaves them cleared,
                    ' otherwise the first remote direction is taken on through CopyFrom.
                    Items.Clear()
                    If l.Items.Count > 0 Then
                        CopyFrom(l.Items(0))
                    End If
                    l = Nothing
                Catch
                End Try
                cli.Dispose()
                cli = Nothing
            End If
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    Public Sub ProcessUpdateRequirements(e As InstallDirectoryDirection)
        ' Items of e not found here are ignored, and local items missing from e keep their earlier
        ' flag, which InstallSources.ProcessUpdateRequirements sets True beforehand.
        For Each f In Items
            If e.Contains(f) Then
                f.ProcessUpdateRequirements(e.Items.FirstOrDefault(Function(p) p.IsTheSame(f)))
            End If
        Next
    End Sub

    Public Sub MarkAsRequiresUpdate()
        For Each f In Items
            f.RequiresUpdate = True
        Next
    End Sub

    Private Function Contains(i As InstallFileSource) As Boolean
        Return Items.Any(Function(e) e.IsTheSame(i))
    End Function

    ''' <returns>true if successfull. If an error occurs then the return value is FALSE</returns>
    Public Function Download(TempRoot As String, c As InstallClient, ByRef ItemsTObeDownadloed As Integer) As Boolean
        Dim All As Boolean = True
        Dim ItemsDownloaded As Integer
        For Each f In Items
            ItemsDownloaded += 1
            Try
                ' Percent of the running total: 3 of 12 reports 25; with a total of 0 the division
                ' gives infinity, CInt throws, and -1 is reported instead.
                c.ReportProgress(CInt(ItemsDownloaded / ItemsTObeDownadloed * 100))
            Catch
                c.ReportProgress(-1)
            End Try
            If f.RequiresUpdate Then
                ' A failed download ends a non-addin direction with False at once, skipping the
                ' total update below; failed addin items are passed over.
                If f.Download(TempRoot) = False AndAlso IsAddinPath = False Then
                    Return False
                End If
            End If
        Next
        ' The ByRef total drops by this direction's item count while the counter restarts for the
        ' next call: with 4 then 8 items and a total of 12, the first reports 8 to 33 and the
        ' second counts against 8.
        ItemsTObeDownadloed -= Items.Count  'removes the downloaded items from the lisrt
        Return All
    End Function

    Public Function GetAllItemCOunt() As Integer
        Return Items.Count
    End Function
End Class

<Serializable()>
Partial Public Class InstallSources
    Inherits SuperBaseAbstract

    Public Property Items As New List(Of InstallDirectoryDirection)

    Public Function ToInstallInStructions(Root As String) As String
        For Each di In Items
            ' Each direction rescans the disk before the whole set is serialised.
            di.LoadFromRoot(Root)
        Next
        Return Save.ToString
    End Function

    Public Function ToAddinInstallInStruction(Root As String, e As InstallDirectoryDirection) As String
        ' The current sources are saved before e is scanned, and e joins only the output, not
        ' Items.
        Dim m = Save()
        e.LoadFromRoot(Root)
        m.Add(e.Save)
        Return m.ToString
    End Function

    Public Shared Function ToElement(Root As String, f As IO.FileInfo, UpdateFolder As String) As System.Xml.Linq.XElement
        Return New InstallFileSource(Root, f, UpdateFolder).Save
    End Function

    ''' <summary>
    ''' creates the install instruction from the RootPath as root
    ''' </summary>
    ''' <param name="RootPath"></param>
    ''' <remarks></remarks>
    Public Sub LoadFromRootPath(RootPath As String)
        LoadSourcesXML(ToInstallInStructions(RootPath))
    End Sub

    ''' <summary>
    ''' reads the current source instruction collection from ATOM String format
    ''' </summary>
    ''' <param name="RemoteSourcesXML"></param>
    ''' <remarks></remarks>
    Public Sub LoadSourcesXML(RemoteSourcesXML As String)
        LoadFromXMLPart(RemoteSourcesXML)
    End Sub

    Public Overrides Function Save() As System.Xml.Linq.XElement
        Dim e = MyBase.Save()
        For Each i In Items
            e.Add(i.Save)
        Next
        Return e
    End Function

    Public Overrides Sub Load(e As System.Xml.Linq.XElement)
        MyBase.Load(e)
        Dim i As New InstallDirectoryDirection
        For Each fe In e.Elements
            i = New InstallDirectoryDirection
            i.Load(fe)
            Items.Add(i)
        Next
    End Sub

    ''' <summary>
    ''' returns something like {AddinName}.isl.dll.xml
    ''' </summary>
    ''' <param name="f"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSpecialAddin_ISL_XML_Filename(f As IO.FileInfo) As String
        ' Takes the first file the directory listing returns; Nothing when the folder holds none.
        Dim l = f.Directory.GetFiles("*.isl.dll.xml")
        If l.Count > 0 Then
            Return l(0).Name
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' searches the files like {AddinName}.isl.dll.xml in the folder of the given file
    ''' and returns the first update folder found in them
    ''' </summary>
    ''' <param name="f"></param>
    ''' <returns>return value found in the AddinInfo definition file. Any value can be returned depending on the addin developer CMS</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSpecialAddinFolderURL(f As IO.FileInfo) As String
        Dim s As String = Nothing
        Dim inf As New Addin.AddinClassInfo
        ' Info files that fail to read or parse are skipped; the first with a non-empty
        ' UpdateURLFolder wins, and Nothing comes back when none has one.
        For Each InfoFile In IO.Directory.GetFiles(f.Directory.FullName, "*.isl.dll.xml")
            Try
                inf.LoadFromXMLPart(IO.File.ReadAllText(InfoFile))
                If inf.UpdateURLFolder <> Nothing Then
                    s = inf.UpdateURLFolder
                    Exit For
                End If
            Catch
            End Try
        Next
        Return s
    End Function

    Public Function Exist(e As InstallDirectoryDirection) As Boolean
        Return Items.Any(Function(c) c.IsTheSame(e))
    End Function

    Public Sub UpdateRemoteAddinDirections()
        For Each i In Items
            i.UpdateRemoteAddinDirections()
        Next
    End Sub

    Public Sub ProcessUpdateRequirements(l As InstallSources)
        ' Every direction is first marked wholly out of date; one also found in l then has each
        ' matching item re-judged by date and size, so only new or changed files stay marked.
        For Each d In Items
            d.MarkAsRequiresUpdate()
            If l.Contains(d) Then
                d.ProcessUpdateRequirements(l.GetSame(d))
            End If
        Next
    End Sub

    Private Function Contains(e As InstallDirectoryDirection) As Boolean
        Return Items.Any(Function(b) b.IsTheSame(e))
    End Function

    Private Function GetSame(e As InstallDirectoryDirection) As InstallDirectoryDirection
        Return Items.FirstOrDefault(Function(b) b.IsTheSame(e))
    End Function

    Public Function GetAllItemCOunt() As Integer
        Return Items.Sum(Function(c) c.GetAllItemCOunt)
    End Function
End Class
