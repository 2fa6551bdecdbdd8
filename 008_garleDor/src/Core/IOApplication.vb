' Persists the application's data through three channels: string settings in the Windows registry,
' text and XML files in folders under the executable's directory, and resources embedded in the
' assembly, plus file-dialog import and export. GetSubDirectory and GetApplicationPathFolder build
' every folder path, creating folders on demand. They split folders into common ones and ones
' keyed by the primary provider's KeyName. Layout content is exchanged through events:
' OnSaveLayout and OnLoadLayout carry the XML to subscribers, while this class handles the files,
' the status text and the order of steps. Writes go through SaveStore, which writes a temporary
' copy first and can keep a backup. Reads return Nothing when a file is missing or empty.
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Management
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Xml
Imports System.Xml.Linq
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Provider
Imports garleDor.Tools
Imports Microsoft.Win32

Namespace Core
<Serializable()>
Public NotInheritable Class IOApplication
    Inherits BaseApplication

    Private Const UserSettingKey As String = "Software\garleDor\UserSettings"
    ''' <summary>
    ''' CustomUserSettingKey is opened under HKEY_CURRENT_USER and CustomComputerSettingKey under
    ''' HKEY_LOCAL_MACHINE; each setting is one named value inside that key.
    ''' </summary>
    Private Const CustomUserSettingKey As String = "Software\garleDor\CustomUser"
    Private Const CustomComputerSettingKey As String = "Software\garleDor\Computer"
    ''' <summary>
    ''' Stored without the dot: LayoutFilter adds "*." in front, and loadDefaultOrLastSavedLayout
    ''' compares layout titles against it.
    ''' </summary>
    Public Const LayoutExt As String = "iwl"
    ''' <summary>
    ''' GetStoreFileName appends this after a dot to any name, and GetFullFilePath does so for names
    ''' that contain no dot.
    ''' </summary>
    Public Const DataFileNameExt As String = "garleDor_Data"
    ''' <summary>
    ''' Keeps the master in the WithEvents field _Master so that _Master_OnDoCommand receives its
    ''' toolbar commands; the base class keeps its own reference, which the rest of the code reaches
    ''' as Master.
    ''' </summary>
    Public Sub New(e As MasterApplication)
        MyBase.New(e)
        Me._Master = e


    End Sub
    ''' <summary>
    ''' SaveLayout, SaveScreen, OpenLayout and ClearLayout raise these events; subscribers fill or
    ''' read the XML, so the file format of a layout is decided by the handlers, not here.
    ''' </summary>
    Public Event OnFileCommand(e As EnumFileCommands)
    Public Event OnLoadLayoutScreen(e As Layout)
    Public Event OnSaveLayoutScreen(e As Layout)
    Public Event OnSaveLayout(e As System.Xml.Linq.XElement)
    Public Event AfterLayoutSaved()
    Public Event OnLoadLayout(e As XDocument)
    Public Event OnStart()
    Public Event OnShowConfigurationSettings()
    Public Event OnClearLayout()
    Public Event OnLoadLayoutBegin()
    Public Event OnLoadLayoutComplete()

    ''' <summary>
    ''' Member names become store file names through ToString, for example Charts gives
    ''' "Charts.garleDor_Data". Renaming a member orphans its saved file.
    ''' </summary>
    Enum EnumDataStore
        NoneSet = 0
        Configuration = 1
        Discipline = 2
        Conditions_V2 = 3
        OrderQue = 4
        PracticeAccount_OrderList = 5
        PracticeAccount_Positions = 6
        Accounts = 7
        Account_Groups = 8
        NavigationLayout_V2 = 9
        TradePlans = 10
        TradeJournal = 11
        Sentiment_Builder = 12
        Pin_Action = 13
        ROBOT = 14
        News = 15
        NewsNavigation = 16
        Calendar = 17
        Alerts = 18
        Info_Central = 19
        Charts = 20
        Strategy = 21
        Prepared_ORders = 22
        Permissions = 23
        Scanner_Settings = 24
        EventLogs = 25
        DEBUG = 99
    End Enum

    ''' <summary>
    ''' ExecuteFileCommand has a case for each of these four members.
    ''' </summary>
    Enum EnumFileCommands
        LayoutOpen = 1
        LayoutSave = 2
        LayoutSaveAs = 3
        LogOut = 4
    End Enum
    ''' <summary>
    ''' Subscribers empty their part of the workspace; OpenLayout calls this before raising
    ''' OnLoadLayout, and NewLayoutFromFileSystem calls it between two saves.
    ''' </summary>
    Friend Sub ClearLayout()
        RaiseEvent OnClearLayout()
    End Sub

    Friend Sub ShowSettings()
        RaiseEvent OnShowConfigurationSettings()
    End Sub
    Public Overrides Sub Start()
        RaiseEvent OnStart()
    End Sub


    ''' <summary>
    ''' Removes every subfolder of dir recursively but leaves files directly in dir; a folder that
    ''' fails to delete is skipped, so the remaining folders are still tried.
    ''' </summary>
    Friend Sub DeleteSubFolders(dir As String)
        For Each d As String In Directory.GetDirectories(dir)
            Try
                Directory.Delete(d, True)
            Catch
            End Try
        Next
    End Sub


#Region "Setting"

    ''' <summary>
    ''' Selects the registry hive: HKEY_LOCAL_MACHINE, HKEY_CURRENT_USER or HKEY_CLASSES_ROOT, in
    ''' that order.
    ''' </summary>
    Enum SettingType
        LocalComputer
        PerUser
        ClassRoot
    End Enum

    ''' <summary>
    ''' Machine-wide custom value under CustomComputerSettingKey; DefaultValue is returned when the
    ''' value is absent or the registry call fails.
    ''' </summary>
    Friend Shared Property CustomPerComputer(Key As String, Optional DefaultValue As String = Nothing) As String
        Get
            Return Registry(SettingType.LocalComputer, CustomComputerSettingKey, Key, DefaultValue)
        End Get
        Set(ByVal value As String)
            Registry(SettingType.LocalComputer, CustomComputerSettingKey, Key, DefaultValue) = value
        End Set
    End Property

    ''' <summary>
    ''' ExtendedKeyPath is concatenated without a separator, so it must begin with a backslash to
    ''' name a subkey; for example "\Charts" gives "Software\garleDor\CustomUser\Charts".
    ''' </summary>
    Friend Shared Property CustomPerUser(Key As String, Optional DefaultValue As String = Nothing, Optional ByVal ExtendedKeyPath As String = "") As String
        Get
            Return Registry(SettingType.PerUser, CustomUserSettingKey + ExtendedKeyPath, Key, DefaultValue)
        End Get
        Set(ByVal value As String)
            Registry(SettingType.PerUser, CustomUserSettingKey + ExtendedKeyPath, Key, DefaultValue) = value

        End Set
    End Property

    ''' <summary>
    ''' Reads or writes one string value named SubKey inside the registry key Key of the chosen
    ''' hive; every exception is swallowed, so a read falls back to DefaultValue and a failed write
    ''' does nothing.
    ''' </summary>
    Friend Shared Property Registry(t As SettingType, Key As String, SubKey As String, Optional DefaultValue As String = Nothing) As String
        Get

            Try
                Dim k As RegistryKey = Nothing
                Select Case t
                    Case SettingType.LocalComputer
                        ' CreateSubKey is used even for reading, so reading a missing key creates
                        ' it empty before GetValue returns the default.
                        k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Key)
                    Case SettingType.PerUser
                        k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Key)
                    Case SettingType.ClassRoot
                        k = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(Key)
                End Select
                If k IsNot Nothing Then
                    ' GetValue returns DefaultValue when the value name is absent; CStr turns a
                    ' non-string registry value into text.
                    DefaultValue = CStr(k.GetValue(SubKey, DefaultValue))
                    k.Close()
                    k = Nothing
                End If
            Catch

            End Try
            Return DefaultValue
        End Get
        Set(value As String)
            Try
                Dim k As RegistryKey = Nothing
                Select Case t
                    Case SettingType.LocalComputer
                        k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Key)
                    Case SettingType.PerUser
                        k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Key)
                    Case SettingType.ClassRoot
                        k = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(Key)
                End Select
                If k IsNot Nothing Then
                    ' Stored as a string value; a Nothing value makes SetValue throw, the Catch
                    ' swallows it, and nothing is written.
                    k.SetValue(SubKey, value)
                    k.Close()
                    k = Nothing
                End If
            Catch
            End Try
        End Set
    End Property


#Region "Persistency"
    ''' <summary>
    ''' Per-user value under CustomUserSettingKey, with no extended path.
    ''' </summary>
    Public Shared Property Cookie(Key As String, Optional DefaultValue As String = Nothing) As String
        Get
            Dim Value As String = CustomPerUser(Key)
            ' In Visual Basic a string equals Nothing when it is empty, so an empty stored value
            ' also yields DefaultValue.
            If Value = Nothing Then
                Value = DefaultValue
            End If
            Return Value
        End Get
        Set(ByVal value As String)
            CustomPerUser(Key) = value
        End Set
    End Property

    ''' <summary>
    ''' Stores a value per broker by prefixing the key, so two providers keep separate copies of the
    ''' same setting.
    ''' </summary>
    Public Shared Property CookiePerBroker(Key As String, BrokerKeyName As String, Optional DefaultValue As String = Nothing) As String
        Get
            Try
                ' One literal broker name is exempt from the prefix; for any other, key "Theme"
                ' with broker "X" becomes value "X_Theme".
                If BrokerKeyName <> "Etrade" Then Key = BrokerKeyName & "_" & Key
                Return Cookie(Key, DefaultValue)
            Catch ex As Exception
                Return DefaultValue
            End Try
        End Get
        Set(value As String)
            If BrokerKeyName <> "Etrade" Then Key = BrokerKeyName.ToString & "_" & Key
            Cookie(Key) = value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Full path of the assembly file itself, file name included; GetApplicationPathFolder strips
    ''' it down to the folder.
    ''' </summary>
    Friend Shared Function GetApplicationPath() As String
        Return Assembly.GetExecutingAssembly().Location
    End Function

    ''' <summary>
    ''' For example, with the assembly in "...\App\", Workspaces_Layout resolves to
    ''' "...\App\Data\Common\Workspaces_Layout\", created if missing.
    ''' </summary>
    Function GetApplicationPathFolder(e As Addin.AddInSystemInfoApplication.EnumSubDirectory) As String
        Return CreateDirectoryIfNotExist(GetApplicationPathFolder() & GetSubDirectory(e))
    End Function
    Function GetApplicationPathFolder(e As Addin.AddInSystemInfoApplication.EnumSubDirectory, b As Provider.Broker) As String
        Return CreateDirectoryIfNotExist(GetApplicationPathFolder() & GetSubDirectory(e, b))

    End Function

#End Region

    ''' <summary>
    ''' Always ends in a backslash, so callers append sub-directory text directly.
    ''' </summary>
    Public Shared Function GetApplicationPathFolder() As String
        Dim path As String = GetApplicationPath()
        Dim f As New FileInfo(path)
        Return f.Directory.FullName & "\"
    End Function

    ''' <summary>
    ''' Queries WMI Win32_DiskDrive and returns the first serial that is not empty; it returns
    ''' Nothing when no drive reports one.
    ''' </summary>
    Friend Shared Function GetFirstHardDriveID() As String
        Dim d As New ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive")
        Dim Id As String = Nothing
        For Each m As ManagementBaseObject In d.Get()
            Id = CStr(m("SerialNumber"))
            ' An empty serial also compares equal to Nothing, so the loop moves on to the next
            ' drive.
            If Id <> Nothing Then
                Exit For
            End If
        Next
        d.Dispose()
        Return Id
    End Function
    ''' <summary>
    ''' Uses the primary provider of the master returned for the route context, so broker folders
    ''' follow whichever provider is primary at call time.
    ''' </summary>
    Public Function GetSubDirectory(s As Addin.AddInSystemInfoApplication.EnumSubDirectory) As String
        Return GetSubDirectory(s, Master.GetRealMaster(Master.DataSourceContext.Route).PrimaryProvider)
    End Function

    Public Function GetSubDirectory(s As Addin.AddInSystemInfoApplication.EnumSubDirectory, b As Broker) As String
        ' Values named here, and those in the numeric ranges, go under "Data\Common\"; 13 and 22
        ' sit directly in the application folder; every other value goes under
        ' "Data\Broker\<KeyName>\". Each path ends with the enum's ToString plus a backslash.
        Select Case s
            Case Addin.AddInSystemInfoApplication.EnumSubDirectory.Workspaces_Layout _
                , 7 To 9 _
                , Addin.AddInSystemInfoApplication.EnumSubDirectory.Import_Export _
                , 11, 12, 14 _
                , 16 To 19 _
                , Addin.AddInSystemInfoApplication.EnumSubDirectory.FormDefaultSetting
                Return "Data\Common\" & s.ToString & "\"
            Case 13, 22
                Return s.ToString & "\"
            Case Else
                Return "Data\Broker\" & b.KeyName.ToString & "\" & s.ToString & "\"
        End Select


    End Function

    ''' <summary>
    ''' Deletes the files in the DEBUG folder but not its subfolders; a failure stops the loop
    ''' silently, so later files may remain.
    ''' </summary>
    Friend Sub ClearDebugFiles()
        Try
            For Each f As String In Directory.GetFiles(GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.DEBUG))
                File.Delete(f)
            Next
        Catch

        End Try
    End Sub



    ''' <summary>
    ''' Keeps at most 100 files before debug mode is switched off.
    ''' </summary>
    Friend Function WriteDebugFile(Title As String, e As String) As Boolean
        Return WriteDebugFile(Title, e, 100, True)
    End Function
    ''' <summary>
    ''' Each call writes a new file named from Title (spaces become underscores) and the number of
    ''' files already in the DEBUG folder. For example, Title "Order Error" with 3 files present
    ''' gives "garleDor_DEBUG_Order_Error_3.xml". Returns True once that count reaches MaxMessages.
    ''' </summary>
    Friend Function WriteDebugFile(Title As String, Message As String, MaxMessages As Integer, AutoShutDown As Boolean) As Boolean
        ' This count sets both the file's suffix and the limit test below, so files removed by
        ' ClearDebugFiles restart the numbering at 0.
        Dim c As Integer = Directory.GetFiles(GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.DEBUG)).Count
        Dim FileName As String = String.Format("garleDor_DEBUG_{1}_{0}.xml", c, Title.Replace(" ", "_"))

        Dim s As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication()
        Dim debugFolder As Addin.AddInSystemInfoApplication.EnumSubDirectory = Addin.AddInSystemInfoApplication.EnumSubDirectory.DEBUG
        Dim t As String = GetSubDirectory(debugFolder)
        Dim fname As String = GetSubDirectory(debugFolder) & FileName
        Dim d As New XDocument()

        If s.FileExists(fname) Then
            d = loadStoreAsXML(FileName, t)
        End If
        s.Dispose()
        s = Nothing

        Dim D1 As New Abstracts.DebugMessage
        D1.Title = Title
        D1.Message = Message
        d.Add(D1.Save)
        If d.Elements.Count > MaxMessages Then
            d.Elements.First.Remove()
        End If

        ' The text saved to disk gets a timestamp header. Each OAuth value of the primary provider
        ' that is set is replaced with "PRIVATE" before the write, so credentials are masked in the
        ' file; an unset one (Nothing or empty) has nothing to mask and String.Replace would throw.
        Message = Now.ToString & vbNewLine & vbNewLine & Message
        If Master.PrimaryProvider.OAuth_Consumer_Secret <> Nothing Then Message = Message.Replace(Master.PrimaryProvider.OAuth_Consumer_Secret, "PRIVATE")
        If Master.PrimaryProvider.OAuth_Consumer_Key <> Nothing Then Message = Message.Replace(Master.PrimaryProvider.OAuth_Consumer_Key, "PRIVATE")
        If Master.PrimaryProvider.OAuth_Token <> Nothing Then Message = Message.Replace(Master.PrimaryProvider.OAuth_Token, "PRIVATE")
        If Master.PrimaryProvider.OAuth_Token_Secret <> Nothing Then Message = Message.Replace(Master.PrimaryProvider.OAuth_Token_Secret, "PRIVATE")
        If Master.PrimaryProvider.OAuth_Verifier <> Nothing Then Message = Message.Replace(Master.PrimaryProvider.OAuth_Verifier, "PRIVATE")
        ' Written into the DEBUG sub-directory without a backup.
        SaveStore(FileName, debugFolder, Message)
        ' With MaxMessages 100, the call that finds 100 files (c = 100) still writes its file,
        ' then turns DebugMode off and returns True.
        If AutoShutDown Then
            If Not c < MaxMessages Then
                Master.DebugMode = False
            End If
        End If
        D1 = Nothing
        Return c >= MaxMessages
    End Function
    Public Function LayoutFilter() As String
        ' For example, this gives "garleDor Workspace Layout files |*.iwl".
        Return String.Format("garleDor Workspace Layout files |*.{0}", LayoutExt)
    End Function

    ''' <summary>
    ''' If the current title has no saved file, OpenLayout still runs with Nothing: the layout is
    ''' cleared and subscribers receive a Nothing document.
    ''' </summary>
    Friend Sub OpenDefaultOrLastOpenedLayout()
        OpenLayout(loadDefaultOrLastSavedLayout())
    End Sub


    ''' <summary>
    ''' Joins each filter with "|"; for example "A |*.a" and "B |*.b" give "A |*.a|B |*.b". An empty
    ''' list returns Nothing.
    ''' </summary>
    Public Shared Function GetDialogFilterGeneric(e As List(Of Abstracts.DialogFilter)) As String
        Dim r As String = Nothing
        For Each f As Abstracts.DialogFilter In e
            If r = Nothing Then
                r = GetDialogFilterGeneric(f)
            Else
                r &= "|" & GetDialogFilterGeneric(f)
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' Produces the "description |pattern" pair used by file dialogs.
    ''' </summary>
    Public Shared Function GetDialogFilterGeneric(e As Abstracts.DialogFilter) As String
        Return String.Format("{0} |{1}", e.Description, e.ExtensionFilter)
    End Function


    Public Shared Function DialogFilter(e As SuperBaseAbstract) As String
        Return ToolSet.DialogFilterFromObject(e)
    End Function

    Public Shared Function DialogFilter(e As XElement) As String
        Return ToolSet.GetgarleDorTypeDialogFilter(e.Name.LocalName)
    End Function

    ''' <summary>
    ''' The first save keeps the current work under its old title; after the title becomes the
    ''' chosen file name and the layout is cleared, the second save writes the new file.
    ''' </summary>
    Public Sub NewLayoutFromFileSystem()
        Dim d As New Microsoft.Win32.SaveFileDialog
        With d
            .InitialDirectory = GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Workspaces_Layout)
            .CheckFileExists = False
            .Filter = LayoutFilter()
        End With

        Dim a As Boolean? = d.ShowDialog()
        ' A Nullable Boolean that is Nothing or False skips the block, so cancelling changes
        ' nothing.
        If a Then
            SaveLayout()
            Master.CurrentLayout.Title = d.SafeFileName
            ClearLayout()
            SaveLayout()
        End If
    End Sub


    ''' <summary>
    ''' Saves the current layout before opening the chosen one, so its unsaved changes are kept.
    ''' </summary>
    Public Sub OpenLayoutFromFileSystem()
        Dim d As New Forms.OpenFileDialog
        With d
            .InitialDirectory = GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Workspaces_Layout)
            .Multiselect = False
            .CheckFileExists = True
            .Filter = LayoutFilter()
        End With

        Dim a As Forms.DialogResult = d.ShowDialog()
        If a = Forms.DialogResult.OK Then
            SaveLayout()
            OpenLayout(New FileInfo(d.FileName))
        End If
    End Sub



    Friend Sub SaveLayoutFromFileSystem()
        SaveLayoutFromFileSystem(False)
    End Sub

    ''' <summary>
    ''' Save As writes the current layout under its old title, then again under the chosen name, so
    ''' both files hold the same content; without Save As it only saves.
    ''' </summary>
    Friend Sub SaveLayoutFromFileSystem(IsSaveAS As Boolean)
        If IsSaveAS Then
            Dim d As New Microsoft.Win32.SaveFileDialog
            With d
                .InitialDirectory = GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Workspaces_Layout)
                .Filter = LayoutFilter()
            End With
            Dim a As Boolean? = d.ShowDialog()
            If a Then
                SaveLayout()
                Master.CurrentLayout.Title = d.SafeFileName
                SaveLayout()
            End If
        Else
            SaveLayout()
        End If

    End Sub


    ''' <summary>
    ''' The type's full name selects the dialog filter through the tool set.
    ''' </summary>
    Public Function Import(e As ILayout) As Boolean
        Return Import(e, e.GetType.FullName)
    End Function

    ''' <summary>
    ''' Returns False when the user cancels or the file cannot be read; otherwise the element is
    ''' handed to LoadLayout.
    ''' </summary>
    Public Function Import(e As ILayout, baseName As String) As Boolean
        Dim c As XElement = ImportXML(ToolSet.GetgarleDorTypeDialogFilter(baseName))
        If c IsNot Nothing Then
            e.LoadLayout(c)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Import(e As SuperBaseAbstract) As Boolean
        Return Import(e, GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Import_Export))
    End Function

    ''' <summary>
    ''' Objects that supply their own open filters use them, with the application filters added;
    ''' others get the filter derived from their type.
    ''' </summary>
    Public Function Import(e As SuperBaseAbstract, InitialDirectory As String) As Boolean
        Dim c As XElement = Nothing
        If TypeOf e Is IOpenDialogFilter Then
            c = ImportXML(GetSaveOpenDialogFilter(CType(e, IOpenDialogFilter), True), InitialDirectory)
        Else
            c = ImportXML(DialogFilter(e), InitialDirectory)
        End If
        If c Is Nothing Then
            Return False
        Else
            e.Load(c)
            Return True
        End If
    End Function
    ''' <summary>
    ''' Unlike Import, this never returns Nothing: a cancel or failure yields a new, empty argument
    ''' and the object is left unchanged.
    ''' </summary>
    Public Function ImportPlus(e As BaseAbstract) As IOImportExportArgument
        Dim c As IOImportExportArgument = Nothing

        If TypeOf e Is IOpenDialogFilter Then
            c = ImportXMLPLus(GetSaveOpenDialogFilter(CType(e, IOpenDialogFilter), True))
        Else
            c = ImportXMLPLus(DialogFilter(CType(e, SuperBaseAbstract)))
        End If
        If c IsNot Nothing Then
            CType(e, BaseAbstract).Load(c.Data)
            Return c
        Else
            Return New IOImportExportArgument
        End If
    End Function
    ''' <summary>
    ''' Starts the dialog in the Import_Export folder.
    ''' </summary>
    Public Function ImportXML(Filter As String) As XElement
        Return ImportXML(Filter, GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Import_Export))
    End Function

    ''' <summary>
    ''' Returns only the data of the argument, dropping its path and date; Nothing on cancel or
    ''' failure.
    ''' </summary>
    Public Function ImportXML(Filter As String, InitialDirectory As String) As XElement
        Dim d As IOImportExportArgument = ImportXMLPLus(Filter, InitialDirectory)
        If d Is Nothing Then
            Return Nothing
        End If
        Return d.Data

    End Function

    Overloads Function ImportXMLPLus(Filter As String) As IOImportExportArgument
        Return ImportXMLPLus(Filter, GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Import_Export))
    End Function
    ''' <summary>
    ''' Opens a file dialog and reads the file into an argument holding the first node of the
    ''' document, the chosen path and the file's last write time.
    ''' </summary>
    Overloads Function ImportXMLPLus(Filter As String, InitialDirectory As String) As IOImportExportArgument
        Dim d As New Forms.OpenFileDialog
        Dim v As XElement = Nothing
        With d
            .InitialDirectory = InitialDirectory
            .Filter = Filter
        End With
        If d.ShowDialog = Forms.DialogResult.OK Then
            Try
                Dim fInfo As New FileInfo(d.FileName)
                Dim document As XDocument = loadStoreAsXML(fInfo)
                ' Read before the FileInfo reference is dropped; the argument carries it to the
                ' caller.
                Dim dated As Date = fInfo.LastWriteTime
                fInfo = Nothing
                If Not document Is Nothing Then
                    Return New IOImportExportArgument(document.FirstNode, d.FileName, dated)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                ' Any read or parse error shows a message and falls through to return Nothing.
                MessageBox.Show("Couldn't load file.")
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Deletes the target before writing it; returns False on any I/O error instead of throwing.
    ''' </summary>
    Function SaveDirect(e As System.Xml.Linq.XElement, Path As String) As Boolean
        Try
            If File.Exists(Path) Then : File.Delete(Path) : End If
            File.WriteAllText(Path, e.ToString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function SaveDirect(e As SuperBaseAbstract, path As String) As Boolean
        Return SaveDirect(e.Save, path)
    End Function
    ''' <summary>
    ''' Guards the default-form-setting methods, which cast their argument to SuperBaseAbstract.
    ''' </summary>
    Public Shared Function CanLoadSaveDefaults(e As Object) As Boolean
        Return (e IsNot Nothing AndAlso TypeOf e Is SuperBaseAbstract)
    End Function
    Public Function DefaultFormSettingExist(e As Object) As Boolean
        Return DefaultFormSettingExist(e, e.GetType.FullName)
    End Function
    ''' <summary>
    ''' The cast throws for objects that are not SuperBaseAbstract, so callers check
    ''' CanLoadSaveDefaults first.
    ''' </summary>
    Public Function DefaultFormSettingExist(e As Object, SettingTypeName As String) As Boolean
        Return File.Exists(GetDefaultFormSettingPath(CType(e, SuperBaseAbstract), SettingTypeName))
    End Function
    Public Function LoadDefaultFormSetting(e As SuperBaseAbstract) As Object
        Return LoadDefaultFormSetting(e, e.GetType.FullName)
    End Function

    ''' <summary>
    ''' Loads into e in place and returns the same object; Nothing when the file is missing or
    ''' LoadFromFile reports failure.
    ''' </summary>
    Public Function LoadDefaultFormSetting(e As SuperBaseAbstract, SettingTypeName As String) As Object
        Dim p As String = GetDefaultFormSettingPath(e, SettingTypeName)
        If (File.Exists(p)) Then
            Dim b As Boolean = e.LoadFromFile(p)
            If b Then
                Return e
            Else
                Return Nothing
            End If
        End If
        Return Nothing
    End Function

    Public Function SaveDefaultFormSetting(e As SuperBaseAbstract) As Boolean
        Return SaveDefaultFormSetting(e, e.GetType.FullName)
    End Function
    ''' <summary>
    ''' For example, a type named "garleDor.Foo" maps to "&lt;FormDefaultSetting
    ''' folder&gt;garleDor.Foo.ids_FormDefaultSetting".
    ''' </summary>
    Public Function GetDefaultFormSettingPath(e As SuperBaseAbstract, SettingTypeName As String) As String
        Return GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.FormDefaultSetting) & SettingTypeName & ".ids_FormDefaultSetting"
    End Function

    ''' <summary>
    ''' Returns False when the path or the write fails.
    ''' </summary>
    Public Function SaveDefaultFormSetting(e As SuperBaseAbstract, SettingTypeName As String) As Boolean

        Try
            Dim p As String = GetDefaultFormSettingPath(e, SettingTypeName)
            Return SaveDirect(e, p)
        Catch ex As Exception

        End Try
        Return False
    End Function
    Public Sub ExportWithOptions(e As IExport)
        ExportWithOptions(e, GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Import_Export))
    End Sub

    ''' <summary>
    ''' Lets the exporter pick the format from its own filter list; the result is reported to the
    ''' user in a message box.
    ''' </summary>
    Public Sub ExportWithOptions(e As IExport, InitialDirectory As String)
        Dim d As List(Of Abstracts.DialogFilter) = e.GetExportFilters

        Dim r As New IOImportExportArgument


        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
        With saveFileDialog
            .InitialDirectory = InitialDirectory
            .Filter = GetDialogFilterGeneric(d)
        End With

        Dim UserClickedOK? As Boolean = saveFileDialog.ShowDialog()

        ' Process save file dialog box results
        If UserClickedOK Then
            ' FilterIndex is 1-based while the list is 0-based, so picking the second filter
            ' passes index 1, which is d(1).
            If e.SaveExport(saveFileDialog.FilterIndex - 1, saveFileDialog.FileName, d) Then
                MessageBox.Show("File saved!.")
            Else
                MessageBox.Show("Couldn't save file. Please check permissions.")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds an element named after the layout's type, lets the layout fill it, then writes it to
    ''' Path with a type-derived extension.
    ''' </summary>
    Public Function Export(e As ILayout, Path As String, Basename As String) As Boolean
        Dim ox As System.Xml.Linq.XElement = SuperSubBaseAbstract.CreateNewByName(e.GetType.FullName)
        e.SaveLayout(ox)
        Return Export(ox, Path, Basename)
    End Function

    Public Function Export(n As SuperBaseAbstract, Path As String, Basename As String) As Boolean
        Return Export(n.Save, Path, Basename)
    End Function
    Function Export(n As XElement, Path As String, Basename As String) As Boolean
        Try
            ' The extension is the text after the first dot of the type's filter; for a filter "X
            ' files |*.abc" this gives "Basename.abc". The description part must therefore contain
            ' no dot.
            Path = System.IO.Path.Combine(Path, Basename & "." & ToolSet.GetgarleDorTypeDialogFilter(n.Name.LocalName).Split("."c)(1).Trim)
            If File.Exists(Path) Then
                File.Delete(Path)
            End If
            File.WriteAllText(Path, n.ToString)
            Return True
        Catch
            Return False
        End Try

    End Function
    Public Function Export(e As ILayout) As Boolean
        Return Export(e, e.GetType.FullName)
    End Function
    ''' <summary>
    ''' Lets the user pick the file in a save dialog; any exception returns False.
    ''' </summary>
    Public Function Export(e As ILayout, OutputBaseName As String) As Boolean
        Try
            Dim w As XElement = SuperSubBaseAbstract.CreateNewByName(OutputBaseName)
            e.SaveLayout(w)
            Return Export(w)
        Catch

        End Try

        Return False
    End Function

    ''' <summary>
    ''' Objects with their own save filters use them without the application filters; others use the
    ''' filter derived from the element name.
    ''' </summary>
    Public Function ExportPlus(e As SuperBaseAbstract) As IOImportExportArgument
        If TypeOf e Is ISaveDialogFilter Then
            Return ExportPlus(e.Save, GetSaveOpenDialogFilter(CType(e, ISaveDialogFilter), False))
        Else
            Return ExportPlus(e.Save)
        End If
    End Function

    Public Function Export(e As SuperBaseAbstract) As Boolean
        If TypeOf e Is ISaveDialogFilter Then
            Return Export(e.Save, GetSaveOpenDialogFilter(CType(e, ISaveDialogFilter), False))
        Else
            Return Export(e.Save)
        End If
    End Function

    Friend Function ExportPlus(e As XElement) As IOImportExportArgument
        Return ExportPlus(e, DialogFilter(e))
    End Function

    Friend Function Export(e As XElement) As Boolean
        Return Export(e, DialogFilter(e))
    End Function

    Friend Function Export(e As XElement, Filter As String) As Boolean
        Return ExportPlus(e, Filter).Successful
    End Function

    ''' <summary>
    ''' Successful stays False and Path stays unset when the user cancels or the write fails; on
    ''' success the argument also carries the saved element.
    ''' </summary>
    Friend Function ExportPlus(e As XElement, Filter As String) As IOImportExportArgument
        Dim r As New IOImportExportArgument

        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
        With saveFileDialog
            .InitialDirectory = GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Import_Export)
            .Filter = Filter
        End With
        Dim UserClickedOK? As Boolean = saveFileDialog.ShowDialog()

        ' Process save file dialog box results
        If UserClickedOK = True Then

            Try
                ' Deleting first means a later write failure leaves no file at that path.
                If File.Exists(saveFileDialog.FileName) Then
                    File.Delete(saveFileDialog.FileName)
                End If
                File.WriteAllText(saveFileDialog.FileName, e.ToString)
                r.Path = saveFileDialog.FileName
                r.Data = e
                r.Successful = True
                Return r
            Catch
                MsgBox("Couldn't save file. Please check permissions.")
                saveFileDialog = Nothing
                Return r
            Finally

            End Try
        Else
            Return r
        End If
    End Function
#Region "Working with garleDor layout. Should be in a different class"
    ''' <summary>
    ''' Order matters: the begin event, then a clear so OnLoadLayout handlers start from an empty
    ''' layout, then the load, then completion after the status text is reset.
    ''' </summary>
    Private Sub OpenLayout(e As XDocument)

        RaiseEvent OnLoadLayoutBegin()
        Master.ReportStatus("Loading Layout...")
        ClearLayout()
        RaiseEvent OnLoadLayout(e)
        Master.ReportStatus("")
        RaiseEvent OnLoadLayoutComplete()
    End Sub
    ''' <summary>
    ''' The title is set before loading, so it changes even when the file is missing and a Nothing
    ''' document is passed on.
    ''' </summary>
    Friend Sub OpenLayout(e As FileInfo)
        Master.CurrentLayout.Title = e.Name
        OpenLayout(loadLayoutAsXML(e))
    End Sub
    Friend Sub OpenLayout(FileBaseName As String)
        Master.CurrentLayout.Title = FileBaseName
        OpenLayout(loadLayoutAsXML(FileBaseName))
    End Sub

    ''' <summary>
    ''' Routed through ExecuteFileCommand so the save gets the status messages.
    ''' </summary>
    Friend Sub SaveLayout()
        ExecuteFileCommand(EnumFileCommands.LayoutSave)
    End Sub

    ''' <summary>
    ''' All four members are handled here, so OnFileCommand is raised only for values outside the
    ''' enumeration.
    ''' </summary>
    Friend Sub ExecuteFileCommand(e As EnumFileCommands)
        Select Case e
            Case EnumFileCommands.LayoutOpen
                Master.Applications.UI.TogglePanel(UIApplication.EnumUIPanels.LayoutManager)
            Case EnumFileCommands.LayoutSave
                Master.ReportStatus("Saving Layout....")
                SaveLayout(Master.CurrentLayout)
                Master.ClearStatus()
            Case EnumFileCommands.LayoutSaveAs
                ' Saves a freshly created Layout, using its file name and its title.
                SaveLayout(New Layout)
            Case EnumFileCommands.LogOut
                Master.ReportStatus("Logging Off....")
                Master.Applications.UI.LogOut()
            Case Else
                RaiseEvent OnFileCommand(e)
        End Select


    End Sub
    ''' <summary>
    ''' Returns an empty Layout when its screen file does not exist.
    ''' </summary>
    Friend Function LoadScreen(index As Integer) As Layout
        Dim x As New Layout
        Dim d As XDocument = loadLayoutAsXML(x.GetScreenFileName)
        If d IsNot Nothing Then
            CType(x, SuperSubBaseAbstract).Load(d.FirstNode)
        End If
        Return x
    End Function

    ''' <summary>
    ''' The event is raised before Save so handlers can update the Layout that is about to be
    ''' serialized.
    ''' </summary>
    Friend Sub SaveScreen(Layout As Layout)
        Dim d As New XDocument
        RaiseEvent OnSaveLayoutScreen(Layout)
        d.Add(CType(Layout, Abstracts.SuperSubBaseAbstract).Save)
        SaveLayout(Layout.GetScreenFileName, d)
        d = Nothing
    End Sub
    ''' <summary>
    ''' Subscribers fill the "Layout" element; the result is saved with a backup, and the layout's
    ''' title then becomes the current one.
    ''' </summary>
    Friend Sub SaveLayout(Layout As Layout)
        Dim d As New XDocument

        Dim lay As XElement = Abstracts.SuperSubBaseAbstract.CreateNewByName("Layout")
        Try
            ' A failing handler is ignored so that the file is still written with whatever was
            ' added.
            RaiseEvent OnSaveLayout(lay)
        Catch ex As Exception

        End Try

        d.Add(lay)
        SaveLayout(Layout.GetlayoutFileName, d)
        Master.CurrentLayout.Title = Layout.Title
        Try
            RaiseEvent AfterLayoutSaved()
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' For example, "Charts" gives "Charts.garleDor_Data".
    ''' </summary>
    Friend Function GetStoreFileName(e As String) As String
        Return e & "." & DataFileNameExt
    End Function
    Friend Function GetStoreFileName(e As EnumDataStore) As String
        Return GetStoreFileName(e.ToString)
    End Function
    ''' <summary>
    ''' Default property: settings stored per user in the registry and separated per primary broker
    ''' through CookiePerBroker.
    ''' </summary>
    Friend Default Property AppSetting(Key As String, Optional DefaultValue As String = Nothing) As String
        Get
            Return CookiePerBroker(Key, Master.PrimaryProvider.KeyName, DefaultValue)
        End Get
        Set(value As String)
            CookiePerBroker(Key, Master.PrimaryProvider.KeyName) = value
        End Set
    End Property

    ''' <summary>
    ''' Copies an embedded manifest resource to a file, overwriting it; returns False if the
    ''' resource is missing or any I/O step fails.
    ''' </summary>
    Friend Function ExtractResourceToDisk(ResourceName As String, FileToExtractTo As String) As Boolean
        Try
            Dim s As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(ResourceName)
            Dim fs As New FileStream(FileToExtractTo, FileMode.Create)
            ' A Visual Basic array declared with upper bound s.Length holds s.Length + 1 bytes, so
            ' writing C.Length - 1 bytes writes exactly the resource's length.
            Dim C As Byte() = New Byte(CInt(s.Length)) {}
            s.Read(C, 0, CInt(s.Length))
            With fs
                .Write(C, 0, C.Length - 1)
                .Flush()
                .Close()
            End With
            fs = Nothing
            s.Close()
            s = Nothing
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The match is a case-sensitive substring test on the full resource names.
    ''' </summary>
    Friend Function GetAllManifestResourceNamesByPartialKeyName(PartialKeyName As String) As List(Of String)
        Dim L As List(Of String) = Assembly.GetExecutingAssembly().GetManifestResourceNames.ToList
        Return L.Where(Function(b As String) b.Contains(PartialKeyName)).ToList
    End Function

    ''' <summary>
    ''' Reads a WPF resource as UTF-16 text and writes it out; errors are collected in the response
    ''' instead of being thrown.
    ''' </summary>
    Friend Function WriteManifestResourceNamesTopath(ResourcePath As String, TargetPathToFile As String) As Response.BasicResponse
        Dim R As New Response.BasicResponse
        Try
            Dim resourceInfo As System.Windows.Resources.StreamResourceInfo = Application.GetResourceStream(New Uri(ResourcePath, UriKind.Absolute))
            Dim reader As StreamReader = New StreamReader(resourceInfo.Stream, System.Text.Encoding.Unicode)
            File.WriteAllText(TargetPathToFile, reader.ReadToEnd)
            reader.Close()
        Catch ex As Exception
            R.Errors.Add(ex)
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Closes the resource stream after parsing; parse errors are not caught here.
    ''' </summary>
    Friend Function LoadResourceFileToXML(path As String) As XDocument
        Dim resourceInfo As System.Windows.Resources.StreamResourceInfo = Application.GetResourceStream(New Uri(path, UriKind.Relative))
        Dim D As XDocument = System.Xml.Linq.XDocument.Load(System.Xml.XmlReader.Create(resourceInfo.Stream))
        resourceInfo.Stream.Close()
        resourceInfo = Nothing
        Return D
    End Function


    ''' <summary>
    ''' Layout files always get a backup copy before being overwritten.
    ''' </summary>
    Friend Sub SaveLayout(FileName As String, x As XDocument)
        SaveStore(FileName, Addin.AddInSystemInfoApplication.EnumSubDirectory.Workspaces_Layout, x.ToString, True)
    End Sub

    Friend Sub SaveStore(e As EnumDataStore, x As XDocument)
        SaveStore(e, x.ToString)
    End Sub

    ''' <summary>
    ''' Every enumerated store lives in the Common_Setting folder, named by GetStoreFileName.
    ''' </summary>
    Friend Sub SaveStore(e As EnumDataStore, d As String)
        SaveStore(GetStoreFileName(e), Addin.AddInSystemInfoApplication.EnumSubDirectory.Common_Setting, d)
    End Sub

    ''' <summary>
    ''' Duration makes the age absolute; with d of 7 days, a file created 8 days ago is deleted. Any
    ''' failure stops the whole cleanup silently.
    ''' </summary>
    Friend Sub CleanStaleFiles(e As Addin.AddInSystemInfoApplication.EnumSubDirectory, pattern As String, d As TimeSpan)
        Dim Path As String = GetApplicationPathFolder(e)
        Try
            Dim a As List(Of String) = Directory.GetFiles(Path, pattern).Where(Function(l As String) Now.Subtract(New FileInfo(l).CreationTime).Duration > d).ToList
            a.ForEach(Sub(l As String) File.Delete(l))
        Catch

        End Try
        Path = Nothing

    End Sub
    ''' <summary>
    ''' Wraps the saved form of every non-null item in one element and stores the document as text;
    ''' any error abandons the save silently.
    ''' </summary>
    Friend Sub SaveStore(FileName As String, e As Addin.AddInSystemInfoApplication.EnumSubDirectory, c As IEnumerable(Of SuperBaseAbstract))

        Dim d As New XDocument
        Try
            Dim s As System.Xml.Linq.XElement = SuperSubBaseAbstract.CreateNewXElement(Me)
            c.ToList.ForEach(Sub(o)
                                 If o IsNot Nothing Then
                                     s.Add(CType(o, SuperSubBaseAbstract).Save)
                                 End If
                             End Sub)
            d.Add(s)

            Master.Applications.IO.SaveStore(FileName, e, d.ToString)
        Catch

        End Try
    End Sub

    Friend Sub SaveStore(FileName As String, e As Addin.AddInSystemInfoApplication.EnumSubDirectory, d As String)
        SaveStore(FileName, e, d, False)
    End Sub
    ''' <summary>
    ''' A Nothing or empty file name returns at once, before any path is built.
    ''' </summary>
    Friend Sub SaveStore(FileName As String, e As Addin.AddInSystemInfoApplication.EnumSubDirectory, d As String, backup As Boolean)
        If FileName = Nothing Then
            Return
        End If


        FileName = GetFullFilePath(FileName, e)
        Dim f As New FileInfo(FileName)
        Try
            If backup Then
                If File.Exists(FileName) Then

                    ' The backup sits in a "BackUp" folder beside the file under the same name;
                    ' each save overwrites it, so only the previous version is kept.
                    Dim bck As String = f.Directory.FullName & "\BackUp\"
                    If Not Directory.Exists(bck) Then
                        Directory.CreateDirectory(bck)
                    End If
                    File.Copy(FileName, bck & f.Name, True)
                End If
            End If
        Catch

        End Try

        Dim t As String = ".tmp"

        Try
            ' Empty content is never written, so an existing file is not replaced by an empty one.
            If d.Length > 0 Then

                If Not Directory.Exists(f.Directory.FullName) Then
                    Directory.CreateDirectory(f.Directory.FullName)
                End If
                ' Writing a temporary file and then copying it over the target means a failed text
                ' write leaves the previous file intact.
                File.WriteAllText(FileName & t, d)
                File.Copy(FileName & t, FileName, True)
            End If
        Catch ex As Exception
            ' The store is not saved: the failure goes to the event log.
            Master.Applications.Monitor.LogEvent(New LogEvent("Save Store", ex.Message, "IO", FileName, BaseMonitoring.EnumRecordStyle.ERRORRECORD))
        End Try
        ' Removes the temporary copy whether or not the save succeeded.
        Try
            If File.Exists(FileName & t) Then
                File.Delete(FileName & t)
            End If
        Catch

        End Try


    End Sub

#Region "Loading Stores"

    ''' <summary>
    ''' Falls back to the default bundled in the application resources when no saved store exists or
    ''' it is empty.
    ''' </summary>
    Friend Function loadDefaultOrSavedStoreAsXML(e As EnumDataStore) As XDocument
        Dim d As XDocument = loadStoreAsXML(e)
        If d Is Nothing Then
            d = loadInternalStoreDefaultAsXML(e, Addin.AddInSystemInfoApplication.EnumSubDirectory.Common_Setting)
        End If
        Return d
    End Function

    Friend Function loadInternalStoreDefaultAsXML(e As EnumDataStore, s As Addin.AddInSystemInfoApplication.EnumSubDirectory) As XDocument
        Return loadInternalFileXML(e.ToString, s)
    End Function
    Friend Function loadInternalFileXML(StoreBaseName As String, s As Addin.AddInSystemInfoApplication.EnumSubDirectory) As XDocument
        Return LoadResourceFileToXML(String.Format("pack://application:,,,/Resources/{1}/{0}.xml", StoreBaseName, s.ToString))
    End Function
    ''' <summary>
    ''' Returns Nothing for a missing, unreadable or empty file; malformed XML throws to the caller.
    ''' </summary>
    Friend Function loadStoreAsXML(e As FileInfo) As XDocument
        Dim l As String = LoadStore(e)
        If l = Nothing Then
            Return Nothing
        End If
        Return XDocument.Load(New StringReader(l))

    End Function


    Friend Function loadStoreAsXML(e As FileInfo, b As Broker) As XDocument
        Dim l As String = LoadStore(e)
        If l = Nothing Then
            Return Nothing
        End If
        Return XDocument.Load(New StringReader(l))

    End Function
    ''' <summary>
    ''' Unlike the other loaders, this one returns Nothing for any read or parse error.
    ''' </summary>
    Friend Function loadXML(Filepath As String) As XDocument

        Try
            Return XDocument.Parse(File.ReadAllText(Filepath))
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    Friend Function loadStoreAsXML(FileName As String, SubDirectory As Addin.AddInSystemInfoApplication.EnumSubDirectory) As XDocument
        Dim l As String = LoadStore(FileName, SubDirectory)
        If l = Nothing Then
            Return Nothing
        End If
        Return XDocument.Load(New StringReader(l))

    End Function


    ''' <summary>
    ''' Missing or empty stores give Nothing; malformed content throws.
    ''' </summary>
    Friend Function loadStoreAsXML(e As EnumDataStore) As XDocument

        Dim l As String = LoadStore(e)
        If l = Nothing Then
            Return Nothing
        End If
        Return XDocument.Load(New StringReader(l))

    End Function
#End Region


    Friend Function loadLayoutAsXML(e As FileInfo) As XDocument

        Return loadStoreAsXML(e)

    End Function
    Friend Function loadLayoutAsXML(FileName As String) As XDocument
        Return loadStoreAsXML(FileName, Addin.AddInSystemInfoApplication.EnumSubDirectory.Workspaces_Layout)
    End Function

    ''' <summary>
    ''' The layout file name comes from the current title, with ".iwl" appended when missing; for
    ''' example "Morning" becomes "Morning.iwl".
    ''' </summary>
    Friend Function loadDefaultOrLastSavedLayout() As XDocument
        Dim fn As String = Master.CurrentLayout.Title
        ' The test is on "iwl" without its dot, so a title such as "Morningiwl" is used unchanged.
        If Not fn.EndsWith(LayoutExt) Then
            fn &= ".iwl"
        End If
        Dim d As XDocument = loadLayoutAsXML(fn)
        If d Is Nothing Then
            Return Nothing
        Else
            Return d
        End If

    End Function

#Region "Working with Stores"
    ''' <summary>
    ''' Reads the enumerated store from Common_Setting.
    ''' </summary>
    Friend Function LoadStore(e As EnumDataStore) As String
        Return LoadStore(GetStoreFileName(e), Addin.AddInSystemInfoApplication.EnumSubDirectory.Common_Setting)
    End Function
    Friend Function LoadStore(e As EnumDataStore, b As Broker) As String
        Return LoadStore(GetStoreFileName(e), Addin.AddInSystemInfoApplication.EnumSubDirectory.Common_Setting)
    End Function
    ''' <summary>
    ''' Names without any "." get the data store extension. For example, "Charts" becomes
    ''' "Charts.garleDor_Data". Any name containing a dot is used as is.
    ''' </summary>
    Friend Function GetFullFilePath(FileName As String, e As Addin.AddInSystemInfoApplication.EnumSubDirectory, b As Broker) As String
        If FileName = Nothing Then
            Return Nothing
        End If
        If Not FileName.Contains(".") Then
            FileName = GetStoreFileName(FileName)
        End If


        Return GetApplicationPathFolder(e, b) & FileName
    End Function

    ''' <summary>
    ''' Same naming rule as the overload above, but broker folders come from the current primary
    ''' provider.
    ''' </summary>
    Friend Function GetFullFilePath(FileName As String, e As Addin.AddInSystemInfoApplication.EnumSubDirectory) As String
        If FileName = Nothing Then
            Return Nothing
        End If
        If Not FileName.Contains(".") Then
            FileName = GetStoreFileName(FileName)
        End If

        Return GetApplicationPathFolder(e) & FileName
    End Function

    ''' <summary>
    ''' A missing file or a failed delete is ignored.
    ''' </summary>
    Friend Sub DeleteStore(FileName As String, e As Addin.AddInSystemInfoApplication.EnumSubDirectory)
        If FileName = Nothing Then
            Return
        End If
        FileName = GetFullFilePath(FileName, e)
        Try
            If File.Exists(FileName) Then
                File.Delete(FileName)
            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Missing files and read errors both return Nothing, so callers cannot tell them apart.
    ''' </summary>
    Friend Function LoadStore(e As FileInfo) As String

        Try
            If File.Exists(e.FullName) Then
                Return File.ReadAllText(e.FullName)
            Else
                Return Nothing
            End If
        Catch

            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Resolves the name like SaveStore does, so a name saved there is read back from the same
    ''' path.
    ''' </summary>
    Friend Function LoadStore(FileName As String, e As Addin.AddInSystemInfoApplication.EnumSubDirectory) As String
        Try
            If FileName = Nothing Then
                Return Nothing
            End If

            FileName = GetFullFilePath(FileName, e)
            Try
                If File.Exists(FileName) Then
                    Return File.ReadAllText(FileName)
                Else
                    Return Nothing
                End If
            Catch

                Return Nothing

            End Try

        Catch ex As Exception

        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Broker-specific folders use b instead of the primary provider.
    ''' </summary>
    Friend Function LoadStore(FileName As String, e As Addin.AddInSystemInfoApplication.EnumSubDirectory, b As Broker) As String
        Try
            If FileName = Nothing Then
                Return Nothing
            End If

            FileName = GetFullFilePath(FileName, e, b)
            Try
                If File.Exists(FileName) Then
                    Return File.ReadAllText(FileName)
                Else
                    Return Nothing
                End If
            Catch

                Return Nothing

            End Try

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

#End Region


#End Region

#Region "Master Commands"
    ''' <summary>
    ''' Declared WithEvents so _Master_OnDoCommand is attached when the constructor assigns it.
    ''' </summary>
    Private WithEvents _Master As MasterApplication

    ''' <summary>
    ''' Returns the path unchanged so it can be used inline.
    ''' </summary>
    Public Shared Function CreateDirectoryIfNotExist(Path As String) As String
        If Not Directory.Exists(Path) Then
            Directory.CreateDirectory(Path)
        End If
        Return Path
    End Function

    ''' <summary>
    ''' Only the three layout commands are handled; other toolbar commands are ignored here.
    ''' </summary>
    Private Sub _Master_OnDoCommand(e As ToolbarCommand.Commands) Handles _Master.OnDoCommand
        Select Case e
            Case ToolbarCommand.Commands.NewLayOut
                NewLayoutFromFileSystem()
            Case ToolbarCommand.Commands.OpenLayOut
                OpenLayoutFromFileSystem()
            Case ToolbarCommand.Commands.SaveLayOut
                SaveLayoutFromFileSystem()
        End Select
    End Sub
#End Region


    ''' <summary>
    ''' Returns Nothing for empty text or malformed XML.
    ''' </summary>
    Public Shared Function LoadFromTextToDocument(e As String) As XDocument
        Try
            If e <> Nothing Then
                Return XDocument.Load(New StringReader(e))
            End If
        Catch

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' When parsing fails, the document is Nothing and reading Root throws; the Catch turns that
    ''' into a Nothing result.
    ''' </summary>
    Public Shared Function LoadFromTextToElement(e As String) As XElement
        Try
            If e <> Nothing Then
                Return LoadFromTextToDocument(e).Root
            End If
        Catch

        End Try
        Return Nothing
    End Function


#Region "Improved Import Export"

    ''' <summary>
    ''' Includes the application filters by default.
    ''' </summary>
    Public Function GetSaveOpenDialogFilter(e As Object, IMportRight As Boolean) As String
        Return GetSaveOpenDialogFilter(e, IMportRight, True)
    End Function

    ''' <summary>
    ''' Joins the chosen filters with "|", converting each one with or without the application
    ''' filters; an empty list returns Nothing.
    ''' </summary>
    Public Function GetSaveOpenDialogFilter(e As Object, IMportRight As Boolean, AppenedgarleDorFilters As Boolean) As String
        Dim d As New List(Of Abstracts.DialogFilter)


        If IMportRight Then
            d = CType(e, IOpenDialogFilter).GetOpenDialogFilter
        Else
            ' Called late-bound on Object, so e must expose GetSaveDialogFilter or this throws at
            ' run time.
            d = e.GetSaveDialogFilter
        End If
        Dim rs As String = Nothing
        Dim s As String = Nothing
        For Each g As Abstracts.DialogFilter In d
            If AppenedgarleDorFilters Then
                s = ToolSet.GetgarleDorDialogFilter(g)
            Else
                s = ToolSet.GetNormalialogFilter(g)
            End If


            If rs = Nothing Then
                rs = s
            Else
                rs &= "|" & s
            End If
        Next
        Return rs
    End Function

    ''' <summary>
    ''' Uses the plain form of each filter, without the application filters.
    ''' </summary>
    Public Function GetOpenDialogFilter(e As IDialogFilter) As String
        Dim d As New List(Of Abstracts.DialogFilter)
        d = e.GetOpenDialogFilter
        Dim rs As String = Nothing
        Dim s As String = Nothing

        For Each g As Abstracts.DialogFilter In d

            s = ToolSet.GetNormalialogFilter(g)


            If rs = Nothing Then
                rs = s
            Else
                rs &= "|" & s
            End If
        Next
        Return rs
    End Function

    ''' <summary>
    ''' The path is recorded before writing, so it is set even when saving fails; Successful
    ''' reflects the exporter's own result.
    ''' </summary>
    Public Function Export(t As IExportMulitpleTypes, UseGarleDorDialogFilter As Boolean) As IOImportExportArgument
        Dim r As New IOImportExportArgument


        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
        With saveFileDialog
            .InitialDirectory = GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Import_Export)
            .Filter = GetSaveOpenDialogFilter(t, False, UseGarleDorDialogFilter)

        End With

        Dim UserClickedOK? As Boolean = saveFileDialog.ShowDialog()

        ' Process save file dialog box results
        If UserClickedOK Then


            r.Path = saveFileDialog.FileName
            Try
                If File.Exists(saveFileDialog.FileName) Then
                    File.Delete(saveFileDialog.FileName)
                End If

                ' FilterIndex is passed unchanged, so here the first filter is 1, unlike
                ' ExportWithOptions.
                r.Successful = t.SaveExportData(saveFileDialog.FileName, saveFileDialog.FilterIndex)

            Catch
                MsgBox("Couldn't save file. Please check permissions.")

            Finally

            End Try
        End If

        Return r


    End Function
    ''' <summary>
    ''' Returns the dialog without showing it; an empty InitialDirectory leaves the dialog's default
    ''' folder.
    ''' </summary>
    Public Function GetOpenFileDialog(t As IDialogFilter, InitialDirectory As String) As Microsoft.Win32.OpenFileDialog
        Dim d As New Microsoft.Win32.OpenFileDialog
        With d
            If Not String.IsNullOrEmpty(InitialDirectory) Then
                .InitialDirectory = InitialDirectory
            End If

            .Filter = GetOpenDialogFilter(t)
        End With
        Return d
    End Function

    ''' <summary>
    ''' Reads from the broker folder of b; missing or empty files give Nothing.
    ''' </summary>
    Friend Function loadStoreAsXML(filename As String, SubDirectory As Addin.AddInSystemInfoApplication.EnumSubDirectory, b As Broker) As XDocument
        Dim l As String = LoadStore(filename, SubDirectory, b)
        If l = Nothing Then
            Return Nothing
        End If
        Return XDocument.Load(New StringReader(l))

    End Function

#End Region


End Class
End Namespace
