Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Interfaces
Imports garleDor.Response
Imports garleDor.Scripting
Imports garleDor.Tools
Imports System.Data
Imports System.IO.Compression
Imports System.Reflection
Imports garleDor.Arguments
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel

Namespace Core

    ''' <summary>
    ''' A class structure that helps assembly connectivity of project related extensions and objects
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public NotInheritable Class StrategyApplication : Inherits BaseApplication

        Enum EnumStrategyTypes
            Technicals
            Signals
            Patterns
            CustomWindows
            Programs
            Orders
            Quote_Signals
            Price_Levels
        End Enum

#Region "Save Load Types"
        ''' <summary>
        ''' Values start at 1, so a variable of this type left at its default of 0 matches neither
        ''' member.
        ''' </summary>
        Enum EnumOutputType
            Proj = 1
            DLL = 2
        End Enum


#End Region

        ''' <summary>
        ''' The Addins collections stay empty until Start runs, and every lookup below goes through
        ''' the MasterApplication handed to the base class.
        ''' </summary>
        Public Sub New(m As MasterApplication)
            MyBase.New(m)
        End Sub

        ''' <summary>
        ''' OnLoadAddinsBegin is raised only after the running assembly's add-ins are already
        ''' registered. OnLoadAddinsComplete is raised whether the folder scan finishes or fails.
        ''' </summary>
        Public Event OnLoadAddinsComplete()
        Public Event OnLoadAddinsBegin()

        ''' <summary>
        ''' Addins Strategy Object Collection
        ''' </summary>
        ''' <remarks></remarks>
        Friend Addins As New Dictionary(Of AddinClassInfo.EnumAddinType, ObservableCollection(Of AddinClassInfo))
        ''' <summary>
        ''' Shared across every StrategyApplication and created on first need by LoadAddin(path,
        ''' name). It keeps one instance per file path for add-ins that implement
        ''' IAddinFromFileWithUpdate, so all callers of that path share it.
        ''' </summary>
        Private Shared LoadedAddinFromFile As Concurrent.ConcurrentDictionary(Of String, AddinBase)

        ''' <summary>
        ''' Each Strategy property indexes Addins without a ContainsKey check. Reading one before
        ''' LoadAddinSolutions has added the empty collections throws KeyNotFoundException, unless
        ''' an add-in of that type was already registered. The returned collection is the live one,
        ''' so adds made by LoadAddinInfo reach bound views.
        ''' </summary>
        Public ReadOnly Property StrategyAnalysisWindow As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.AnalysisWindow)
            End Get
        End Property
        Public ReadOnly Property StrategyDataMiner As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.DataMiner)
            End Get
        End Property

        Public ReadOnly Property StrategyCustomWindows As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.CustomWindow)
            End Get
        End Property

        Public ReadOnly Property StrategyPropertyExtension As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.PropertyExtension)
            End Get
        End Property


        Public ReadOnly Property StrategyCandleStickPatterns As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.CandleStickPatternBuilder)
            End Get
        End Property

        Public ReadOnly Property StrategyFinancialModelSolution As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.FinancialModelSolution)
            End Get
        End Property
        Public ReadOnly Property StrategyPrograms As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.ProgramAddin)
            End Get
        End Property

        Public ReadOnly Property StrategyQuoteSignals As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.QuoteSignalsGenerator)
            End Get
        End Property
        Public ReadOnly Property StrategyScannerProvider As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.ScannerProvider)
            End Get
        End Property

        Public ReadOnly Property StrategyOnDemandDataProvider As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.OnDemandDataProvider)
            End Get
        End Property

        ''' <summary>
        ''' 'Constructed from on demand data.
        ''' </summary>
        ''' <remarks></remarks>

        Public ReadOnly Property OnDemandDataProvider As ObservableCollection(Of AddinClassInfo)
            Get
                ' Returns the same collection object as StrategyOnDemandDataProvider, so the two
                ' properties are interchangeable.
                Return Addins(AddinClassInfo.EnumAddinType.OnDemandDataProvider)
            End Get
        End Property

        Public ReadOnly Property StrategyPriceLevels As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.PriceLevelsProvider)
            End Get
        End Property

        Public ReadOnly Property StrategySignals As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.Signals)
            End Get
        End Property

        Public ReadOnly Property StrategySymbolSelector As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.SymbolSelector)
            End Get
        End Property

        Public ReadOnly Property StrategyTechnicals As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.Technicals)
            End Get
        End Property


        Public ReadOnly Property StrategyTriggers As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.Triggers)
            End Get
        End Property


        Public ReadOnly Property StrategyUtilites As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.Utility)
            End Get
        End Property


        Public ReadOnly Property StrategyChartPatterns As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.ChartPatterns)
            End Get
        End Property


        Public ReadOnly Property StrategyBoxes As ObservableCollection(Of AddinClassInfo)
            Get
                Return Addins(AddinClassInfo.EnumAddinType.Box)
            End Get
        End Property


        ''' <summary>
        ''' Order matters here. Add-ins compiled into the running assembly are registered before the
        ''' folder scan, and LoadAddinSolutions only adds empty collections for types still missing,
        ''' so those entries survive and come first in their lists.
        ''' </summary>
        Public Overrides Sub Start()

            LoadExtensionAssemblies()

            LoadAddinSolutions()

        End Sub

#Region "Ioin connection"
        ''' <summary>
        ''' Created on first read by the matching properties further down. Inputs and platform
        ''' windows get separate AddInConnection objects, both built from Master.
        ''' </summary>
        Private _garleDorAddInConnection As AddInConnection
        Private _garleDorAddInConnectionUIWindow As AddInConnection

        Private _AddInConnectionAnalysisWindow As AddInConnectionAnalysis
#End Region

#Region "Load Save Extensions from File"

#End Region
        ''' <summary>
        ''' Shared by every StrategyApplication and keyed by the path string exactly as passed,
        ''' using Dictionary's default ordinal, case-sensitive comparer, so two spellings of one
        ''' file produce two entries. Only LoadAssemblyFromCache and the two-argument LoadAssembly
        ''' read or fill it.
        ''' </summary>
        Private Shared Assembliess As New Dictionary(Of String, Assembly)


#Region "Parser"

#End Region
        ''' <summary>
        ''' Registers add-ins built into the host's own assembly. Any exception is swallowed, so
        ''' Start still goes on to the folder scan.
        ''' </summary>
        Private Sub LoadExtensionAssemblies()

            Try

                LoadAssembly(Reflection.Assembly.GetExecutingAssembly().Location)
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Walks the base-type chain of childType. When parentType is generic, each generic
        ''' ancestor is compared by its generic type definition. For Class Foo : Inherits Base(Of
        ''' Integer), IsSubclassOf(GetType(Foo), GetType(Base(Of ))) reaches Base(Of Integer),
        ''' reduces it to Base(Of ) and returns True. A type counts as its own subclass here, and
        ''' interfaces are never matched because only BaseType is followed.
        ''' </summary>
        Public Function IsSubclassOf(childType As Type, parentType As Type) As Boolean
            Return IsSubclassOfInternal(childType, parentType, parentType.IsGenericType)
        End Function

        Private Function IsSubclassOfInternal(childType As Type, parentType As Type, parentIsGeneric As Boolean) As Boolean
            ' Recursion ends here once the chain passes Object, whose BaseType is Nothing.
            If childType Is Nothing Then
                Return False
            End If

            If parentIsGeneric AndAlso childType.IsGenericType Then
                childType = childType.GetGenericTypeDefinition()
            End If

            If childType Is parentType Then
                Return True
            End If

            Return IsSubclassOfInternal(childType.BaseType, parentType, parentIsGeneric)
        End Function



        ''' <summary>
        ''' Each public, non-abstract IgarleDorAddin class is instantiated once so its AddinInfo can
        ''' be read, and the probe is then disposed. Later uses create new instances through
        ''' LoadAddin. A load error in the assembly returns silently with nothing registered. This
        ''' path does not go through the Assembliess cache.
        ''' </summary>
        Private Sub LoadAssembly(ByVal AssemblyLoc As String)

            ' LoadAddinSolutions hands this same loader .isl.dll, .isl.cs and .isl.vb paths. Any
            ' reported error skips the whole file.
            Dim Response = ScriptingHelper.LoadAssemblyFromFile(AssemblyLoc)
            If Response.Errors.Any Then Return

            Dim b = Response.Data

            Dim ts As Type()

            Dim Addin As Object = Nothing

            Dim AddinInfo As AddinClassInfo = Nothing

            Try
                ' The sidecar XML is removed first so that the write later in the loop reflects
                ' this load. When the add-in sets no UpdateURLFolder, the file simply stays gone.
                ' A failed delete is ignored.
                If System.IO.File.Exists(AssemblyLoc & ".xml") Then
                    System.IO.File.Delete(AssemblyLoc & ".xml")
                End If
            Catch ex As Exception

            End Try


            Try
                ' GetTypes throws when some types cannot be loaded, and the whole assembly is then
                ' skipped with nothing registered.
                ts = b.GetTypes()
            Catch ex As Exception
                Return
            End Try

            Dim ivarImplType = GetType(IgarleDorAddin)

            Dim currentImplType As System.Type
            Dim currentType As System.Type


            Dim FullnameSpaceClassName As String

            For Each currentImplType In ts
                currentType = currentImplType
                ' Only public, concrete classes assignable to IgarleDorAddin are probed. Nested
                ' public types report IsPublic as False, so they are skipped too.
                If currentType.IsClass AndAlso (Not currentType.IsAbstract) AndAlso currentType.IsPublic AndAlso ivarImplType.IsAssignableFrom(currentType) Then

                    Try
                        ' Creates a throwaway instance through the shared overload, which looks
                        ' the name up case-insensitively and uses a parameterless constructor.
                        ' Nothing means the type could not be constructed, and the class is
                        ' skipped.
                        Addin = LoadAddin(b, currentType.FullName)
                        If Addin IsNot Nothing Then
                            FullnameSpaceClassName = currentType.FullName
                            ' Every add-in class must also implement IAddinClassInfo. A failed
                            ' cast throws into the Catch below, and the probe is disposed without
                            ' registering anything.
                            AddinInfo = CType(Addin, IAddinClassInfo).AddinInfo
                            If AddinInfo IsNot Nothing AndAlso Addin IsNot Nothing Then

                                AddinInfo.Version = currentType.Assembly.FullName.Split(",")(1).Split("=")(1)


                                ' A class implementing IGenerateMulitpleAddins registers every
                                ' entry of its dynamic list instead of its own AddinInfo. All
                                ' those entries share this file path and class name, and LoadAddin
                                ' later tells each new instance which entry it is through
                                ' InitiateAddinInfo.
                                If TypeOf Addin Is IGenerateMulitpleAddins Then
                                    CType(Addin, IGenerateMulitpleAddins).GetDynamicAddinList.ToList.ForEach(Sub(h) LoadAddinInfo(Addin, h, AssemblyLoc, FullnameSpaceClassName))
                                Else

                                    LoadAddinInfo(Addin, AddinInfo, AssemblyLoc, FullnameSpaceClassName)
                                End If
                                Try

                                    ' In VB, a string compared with Nothing also equals the empty
                                    ' string, so both a null and an empty UpdateURLFolder skip the
                                    ' XML export. Export failures are ignored.
                                    If AddinInfo.UpdateURLFolder <> Nothing Then

                                        If System.IO.File.Exists(AssemblyLoc & ".xml") = False Then
                                            ' The file was deleted at the top, so this normally
                                            ' writes fresh content. Several classes in one
                                            ' assembly share this one file name, so the first
                                            ' class with an UpdateURLFolder writes it and later
                                            ' ones leave it.
                                            System.IO.File.WriteAllText(AssemblyLoc & ".xml", AddinInfo.Save.ToString)
                                        End If


                                    End If


                                Catch ex As Exception

                                End Try

                                ' The probe exists only to read its info. It is disposed here on
                                ' success and in the Catch on failure, and later uses build new
                                ' instances.
                                ToolSet.Dispose(Addin)
                            End If
                        End If
                    Catch ex As Exception
                        ToolSet.Dispose(Addin)
                    End Try
                End If
            Next
            ivarImplType = Nothing
            Addin = Nothing
            AddinInfo = Nothing
            b = Nothing
        End Sub


        Private Sub LoadAddinSolutions()
            Try
                RaiseEvent OnLoadAddinsBegin()

                ' Enumerates every EnumAddinType value, with the ChartPatterns member only
                ' supplying the enum's Type. This gives each property above a collection to
                ' return, even an empty one.
                For Each i As AddinClassInfo.EnumAddinType In [Enum].GetValues(AddinClassInfo.EnumAddinType.ChartPatterns.GetType)
                    ' The member whose value is 0 gets no empty collection. Its key exists only if
                    ' an add-in of that type registers itself through LoadAddinInfo.
                    If i = 0 Then Continue For

                    ' Keeps collections already filled by LoadExtensionAssemblies instead of
                    ' replacing them.
                    If Addins.ContainsKey(i) = False Then
                        Addins.Add(i, New ObservableCollection(Of AddinClassInfo))
                    End If
                Next


                Master.ReportStatus("Loading Addins")
                ' GetAllAddinFolders may list a folder that does not exist, such as a bad line in
                ' AddinFolders.txt. Such folders are dropped here, before GetDirectories would
                ' throw on them.
                Dim Folders As List(Of String) = GetAllAddinFolders().Where(Function(f) IO.Directory.Exists(f)).ToList

                ' Folders that do not exist are skipped. Any other exception ends the whole scan,
                ' but OnLoadAddinsComplete is still raised and the status text is cleared.
                For Each Folder In Folders
                    ' Only the immediate subfolders of each listed folder are searched, and
                    ' GetFiles is not recursive. Root\A\x.isl.dll is found, but files placed
                    ' directly in Root\ or in Root\A\B\ are not.
                    For Each Subfolder In IO.Directory.GetDirectories(Folder)
                        For Each file In IO.Directory.GetFiles(Subfolder, "*.isl.dll")
                            LoadAssembly(file)
                        Next
                    Next

                Next

                ' The second and third passes over the same folders register all DLL add-ins from
                ' every folder before any C# script, and all C# scripts before any VB script. That
                ' is the order entries appear in each collection.
                For Each Folder In Folders

                    For Each Subfolder In IO.Directory.GetDirectories(Folder)
                        For Each file In IO.Directory.GetFiles(Subfolder, "*.isl.cs")
                            LoadAssembly(file)
                        Next
                    Next

                Next

                For Each Folder In Folders

                    For Each Subfolder In IO.Directory.GetDirectories(Folder)
                        For Each file In IO.Directory.GetFiles(Subfolder, "*.isl.vb")
                            LoadAssembly(file)
                        Next
                    Next

                Next

                RaiseEvent OnLoadAddinsComplete()
                Master.ReportStatus("")
            Catch ex As Exception
                ' Any exception ends the remaining passes, but listeners are still told that
                ' loading finished.
                RaiseEvent OnLoadAddinsComplete()
                Master.ReportStatus("")
            End Try


        End Sub

        ''' <summary>
        ''' Checks only interface assignability. Unlike the scan in LoadAssembly, it does not reject
        ''' abstract, non-public or non-class types.
        ''' </summary>
        Private Function IsAddinType(ByVal ClassType As Type) As Boolean
            Return GetType(IgarleDorAddin).IsAssignableFrom(ClassType)
        End Function

        ''' <summary>
        ''' Returns the Version field of the running assembly's full name, parsed with the same
        ''' comma and equals split used for add-in versions in LoadAssembly.
        ''' </summary>
        Private Function GetNotMainAddinTypes() As String
            Dim Name As String

            Name = System.Reflection.Assembly.GetExecutingAssembly.FullName.Split(",")(1).Split("=")(1)

            Return Name
        End Function


        ''' <summary>
        ''' Stamps the file path and class name on the info so LoadAddin can recreate the add-in
        ''' later. No duplicate check is made: scanning the same file twice, for example through a
        ''' folder listed twice, adds the entry twice.
        ''' </summary>
        Private Sub LoadAddinInfo(obj As Object, info As AddinClassInfo, newAssLocation As String, newFullnameSpaceClassName As String)

            With info
                .Path = newAssLocation
                .FullNameSpaceClassName = newFullnameSpaceClassName
            End With

            If Not Addins.ContainsKey(info.AddinType) Then
                Addins.Add(info.AddinType, New ObservableCollection(Of AddinClassInfo))
            End If


            Addins(info.AddinType).Add(info)


        End Sub


        ''' <summary>
        ''' Matches by path suffix and exact class name, and takes the first registered custom
        ''' window. EndsWith is a plain suffix test, so any registered path ending in ModuleName
        ''' qualifies.
        ''' </summary>
        Friend Function LoadCustomWindowsAddinByModule(ModuleName As String, FullClassName As String) As Object


            Dim a = StrategyCustomWindows.Where(Function(s) s.Path.EndsWith(ModuleName) AndAlso s.FullNameSpaceClassName = FullClassName).FirstOrDefault
            If a Is Nothing Then Return Nothing

            Return LoadAddin(a)
        End Function

        ''' <summary>
        ''' Goes through GetAddinsCollection, which indexes Addins directly, so an add-in type with
        ''' no collection throws KeyNotFoundException instead of returning Nothing. When several
        ''' entries share a GUID, the first registered wins.
        ''' </summary>
        Friend Function GetAddinClassInfo(e As AddinClassInfo.EnumAddinType, GUID As String) As AddinClassInfo
            Dim AddinClassInfo = GetAddinsCollection(e).Where(Function(s As AddinClassInfo) s.UniqueGUID = GUID).FirstOrDefault

            Return AddinClassInfo

        End Function

        ''' <summary>
        ''' Returns Nothing both when no entry has this GUID and when LoadAddin cannot build an
        ''' instance, so callers cannot tell the two cases apart.
        ''' </summary>
        Friend Function LoadAddinByGUID(ByVal e As AddinClassInfo.EnumAddinType, ByVal GUID As String) As Object

            Dim AddinClassInfo = GetAddinClassInfo(e, GUID)

            If AddinClassInfo Is Nothing Then Return Nothing

            Return LoadAddin(AddinClassInfo)

        End Function

        Friend Function LoadCustomWindowsAddinByGUID(ByVal GUID As String) As Object

            Return LoadAddinByGUID(AddinClassInfo.EnumAddinType.CustomWindow, GUID)

        End Function


        ''' <summary>
        ''' Looks the GUID up in the custom windows collection and builds a fresh instance, giving
        ''' the same result as LoadCustomWindowsAddinByGUID.
        ''' </summary>
        Friend Function LoadAddInPlatformWindow(UniqueGUID As String) As Object
            If StrategyCustomWindows.Where(Function(c) c.UniqueGUID = UniqueGUID).Any Then
                Return LoadAddin(StrategyCustomWindows.Where(Function(c) c.UniqueGUID = UniqueGUID).FirstOrDefault)
            End If

            Return Nothing

        End Function
        Private Function GetAddinsCollection(e As AddinClassInfo.EnumAddinType) As ObservableCollection(Of AddinClassInfo)
            Return Addins(e)

        End Function


        ''' <summary>
        ''' Used when an info's stored Path no longer exists on disk. The entry registered at
        ''' startup with the same type and GUID is copied over Info, and LoadAddin then checks
        ''' Info.Path again. Nothing changes when no such entry is registered.
        ''' </summary>
        Private Sub FetchDLLAddinClassInfoIfNotExist(Info As AddinClassInfo)
            If IO.File.Exists(Info.Path) = False Then
                Dim info2 = GetAddinClassInfo(Info.AddinType, Info.UniqueGUID)

                If info2 IsNot Nothing Then
                    Info.CopyFrom(info2)
                End If


            End If
        End Sub


        ''' <summary>
        ''' Builds a new add-in instance from an AddinClassInfo. Under a routed data-source context,
        ''' the call is handed to the real master's strategy application, so the add-in resolves
        ''' against that instance's registrations. A missing file triggers one retry against the
        ''' currently registered path.
        ''' </summary>
        Friend Function LoadAddin(ByVal e As AddinClassInfo) As Object


            If Master.DataSourceContext.Route Then Return Master.Applications.BackTest.RealMaster.Applications.Strategy.LoadAddin(e)

            Dim Obj = LoadAddin(e.Path, e.FullNameSpaceClassName)

            If Obj IsNot Nothing Then
                ' A class that produced several entries is told which entry this instance stands
                ' for.
                If TypeOf Obj Is IGenerateMulitpleAddins Then CType(Obj, IGenerateMulitpleAddins).InitiateAddinInfo(e)
            Else

                ' Example: a project saved with Path OldDir\A.isl.dll after the add-in moved to
                ' NewDir\A.isl.dll. The first attempt fails, the registered entry is copied in,
                ' the assembly at the new path is cached under the old path key, and the recursive
                ' call loads from the new path. The retry cannot loop, because it happens only
                ' when the file is missing and the retried path exists.
                If IO.File.Exists(e.Path) = False Then
                    Dim str = e.Path
                    FetchDLLAddinClassInfoIfNotExist(e)
                    If IO.File.Exists(e.Path) Then
                        LoadAssembly(str, e.Path)
                        Obj = LoadAddin(e)



                    End If

                End If
            End If
            Return Obj
        End Function

        ''' <summary>
        ''' Returns Nothing for a null or empty path, for an assembly that cannot be loaded, for an
        ''' unknown class and for any exception. For IAddinFromFileWithUpdate add-ins, one instance
        ''' per path is kept in LoadedAddinFromFile. The first one is given a file watcher and
        ''' stored. Later calls still build an instance but return the stored one, or its
        ''' LoadedAddinState when that is set.
        ''' </summary>
        Shared Function LoadAddin(FullPath As String, FullNameSpaceClassName As String) As Object
            Try
                If FullPath = Nothing Then Return Nothing


                Dim Addin As Object = LoadAddin(LoadAssemblyFromCache(FullPath), FullNameSpaceClassName)


                If (Addin IsNot Nothing) AndAlso TypeOf Addin Is IAddinFromFileWithUpdate Then

                    If LoadedAddinFromFile Is Nothing Then LoadedAddinFromFile = New Concurrent.ConcurrentDictionary(Of String, AddinBase)

                    If LoadedAddinFromFile.ContainsKey(FullPath) Then
                        Addin = LoadedAddinFromFile(FullPath)
                    Else

                        If (CType(Addin, IAddinFromFileWithUpdate).FileWatcher Is Nothing) Then CType(Addin, IAddinFromFileWithUpdate).FileWatcher = New AddinFromFileHelper(CType(Addin, IAddinFromFileWithUpdate), FullPath)
                        ' The non-generic IDictionary.Add is used because Addin is typed Object.
                        ' The dictionary holds AddinBase, so an add-in that is not an AddinBase
                        ' throws here, and the Catch returns Nothing.
                        CType(LoadedAddinFromFile, IDictionary).Add(FullPath, Addin)

                    End If


                    If CType(Addin, IAddinFromFileWithUpdate).LoadedAddinState Is Nothing Then Return Addin Else Return CType(Addin, IAddinFromFileWithUpdate).LoadedAddinState
                Else
                    Return Addin
                End If
            Catch

                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' CreateInstance with ignoreCase True matches the class name regardless of case and uses a
        ''' public parameterless constructor. It returns Nothing when the name is not found, and a
        ''' constructor failure is caught and also yields Nothing.
        ''' </summary>
        Shared Function LoadAddin(a As Assembly, FullNameSpaceClassName As String) As Object

            Try
                If a Is Nothing Then Return Nothing

                Return a.CreateInstance(FullNameSpaceClassName, True)

            Catch
                Return Nothing

            End Try
        End Function

        Public Event OnNewProjectStart()
        Public Event OnProjectOpened()
        Public Event OnProjectSaved()

        Public Event OnPublishTemplate()

        Public Event OnProjectsCleared()

        Public Event OnBeforeProjectsCleared()
        Public Event OnProjectRemoved(StrategyProjectGUID As String)

#Region "Strategy projects"

        Public Const DataFileNameExt As String = "garleDor_Data"


        Public Const StrategyProjectFileNameExt As String = "sproj"


#Region "Helper Functions"


#End Region

#End Region

        ''' <summary>
        ''' Folders come in this order: the installed-add-in folder, the StrategyCenter add-in root,
        ''' then the folders from AddinFolders.txt. Duplicates are kept, and nonexistent entries are
        ''' not removed here.
        ''' </summary>
        Public Function GetAllAddinFolders() As List(Of String)
            Dim Folders = GetAddinRootFolders()
            Folders.AddRange(GetOtherAddinFolders)
            Return Folders
        End Function

        ''' <summary>
        ''' GetAddinRootFolder creates its folder if needed, so calling this method has that side
        ''' effect.
        ''' </summary>
        Public Function GetAddinRootFolders() As List(Of String)
            Dim Folders = New List(Of String)
            Folders.Add(Master.Applications.IO.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.InstalledAddinDlls))
            Folders.Add(GetAddinRootFolder())
            Return Folders
        End Function

        ''' <summary>
        ''' Reads extra parent folders from AddinFolders.txt beside the application. Lines that are
        ''' empty or contain // anywhere are skipped, and a trailing backslash is added to the rest.
        ''' A leading backslash makes the path relative to the application folder: \Extra becomes
        ''' the base folder combined with Extra\, while D:\Addins becomes D:\Addins\.
        ''' </summary>
        Private Function GetOtherAddinFolders() As IEnumerable(Of String)

            Dim Folders As New List(Of String)

            Try
                Dim baseFolder As String = IOApplication.GetApplicationPathFolder()

                Dim addinFoldersDef As String = IO.Path.Combine(baseFolder, "AddinFolders.txt")

                If IO.File.Exists(addinFoldersDef) Then
                    Folders.AddRange(IO.File.ReadLines(addinFoldersDef).Where(Function(t) Not String.IsNullOrEmpty(t) AndAlso Not t.Contains("//")).Select(Function(t)
                                                                                                                                                             If Not t.EndsWith("\") Then t &= "\"
                                                                                                                                                             Return If(t.StartsWith("\"), IO.Path.Combine(baseFolder, t.Substring(1)), t)
                                                                                                                                                         End Function).ToList)
                Else
                    ' On first run, a template is written whose only line starts with //. That
                    ' line is ignored on the next read, so the list stays empty until the user
                    ' adds paths.
                    IO.File.WriteAllText(addinFoldersDef, "// Add absolute or exe relative parent folder paths that contain isl.dll, isl.cs or isl.vb based addins. See 'Building Connectivity for an Add-in' under 'Developer API and Scripting' topics. Note : these folders must be parent folders that contain folders the locatable code. Example: Use 'C:\MyAddinFolders\' instead of 'C:\MyAddinFolders\MyAddin1\' to locate a file at 'C:\MyAddinFolders\MyAddin1\MyAddin.isl.dll'")
                End If
            Catch ex As Exception
                ' Any read or write error is logged. The lines are fully read before AddRange, so
                ' a failure while reading adds no lines and an empty list is returned.
                Master.Applications.IO.WriteDebugFile("AddinFolders.Error.txt", ex.Message)
            End Try


            Return Folders

        End Function

        Public Function GetAddinRootFolder() As String
            Return IOApplication.CreateDirectoryIfNotExist(GetbaseFolder() & "Final\Addins\")

        End Function

        Public Function GetbaseFolder() As String
            Return Master.Applications.IO.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.StrategyCenter)
        End Function

        Public Property ProjectFilePath As String

        Public Property SelectTemplate As String


        Public Property IsDirty As Boolean

#Region "Addins APIs"

        ''' <summary>
        ''' Walks base types up to Object. It is true only for OutputBase or a class derived from
        ''' it, and false for interfaces, whose BaseType is Nothing.
        ''' </summary>
        Private Function IsOutputClass(t As Type) As Boolean

            If t Is Nothing OrElse t Is GetType(Object) Then Return False

            If t Is GetType(OutputBase) Then Return True

            Return IsOutputClass(t.BaseType)

        End Function


        ''' <summary>
        ''' Same walk as IsOutputClass, but it accepts InputBase, InputSuperBase or anything derived
        ''' from either.
        ''' </summary>
        Private Function IsInputClass(t As Type) As Boolean

            If t Is Nothing OrElse t Is GetType(Object) Then Return False

            If t Is GetType(InputBase) OrElse t Is GetType(InputSuperBase) Then Return True

            Return IsInputClass(t.BaseType)

        End Function


        ''' <summary>
        ''' A candidate add-in entry point takes exactly one parameter, and that parameter's type
        ''' must be an input class.
        ''' </summary>
        Private Function IsValidInputMethod(s As MethodInfo) As Boolean
            If s.GetParameters.Count <> 1 Then Return False
            Return IsInputClass(s.GetParameters()(0).ParameterType)
        End Function

        ''' <summary>
        ''' Finds an add-in's input type by instantiating the add-in and taking the first public
        ''' method that returns an output class and takes a single input-class parameter. That
        ''' parameter type is then created by name from the add-in's own assembly: Public Function
        ''' GetData(i As MyInput) As MyOutput gives a new MyInput. GetMethods has no fixed order, so
        ''' with several such methods the pick is not defined. If the input type is not in the
        ''' add-in's assembly or lacks a public parameterless constructor, Nothing is returned.
        ''' </summary>
        Public Function GetAddinInputObject(a As AddinClassInfo) As InputSuperBase
            Dim obj = LoadAddin(a)
            If obj Is Nothing Then Return Nothing

            Dim mt = obj.GetType.GetMethods.Where(Function(m) IsOutputClass(m.ReturnType)).ToList.Where(Function(m) IsValidInputMethod(m)).FirstOrDefault

            If mt Is Nothing Then Return Nothing

            Try

                Return obj.GetType.Assembly.CreateInstance(mt.GetParameters(0).ParameterType.FullName, True)
            Catch ex As Exception
                Return Nothing

            End Try

        End Function

        ''' <summary>
        ''' Connects an input to the shared garleDorAddInConnection only on its first use. Order
        ''' info and StrategyID are copied from the request only when the input had no connection
        ''' yet, so a reused input keeps the values from its first request.
        ''' </summary>
        Public Sub LoadGarleDorAddinConnection(ByVal Input As InputBase, e As MarketConditonRequestArgument)

            If Input IsNot Nothing Then
                If Input.garleDor Is Nothing Then
                    Input.garleDor = garleDorAddInConnection
                    If e IsNot Nothing Then
                        Input.AssociatedOrderInfo = e.GetAssociatedOrderInfo()
                        Input.StrategyID = e.ItemGUID


                    End If
                End If

            End If

            ' This step does not check Input, so a request flagged OutputForPropertyExtensionsUse
            ' needs a non-null Input.
            If e IsNot Nothing AndAlso e.OutputForPropertyExtensionsUse = True Then
                Input.PropertyExtensionContext = InputBase.EnumPropertyExtensionContext.TradeManager

            End If


        End Sub
        ''' <summary>
        ''' Returns at once for a Nothing input. The argument e, by contrast, must be non-null,
        ''' because e.Order is read below.
        ''' </summary>
        Friend Sub LoadAddinInputObject(ByVal Input As InputBase, OrderQuote As Quote, e As MarketConditonRequestArgument)
            If Input Is Nothing Then Exit Sub

            LoadGarleDorAddinConnection(Input, e)

            If OrderQuote IsNot Nothing AndAlso (TypeOf Input Is IQuoteSymbol) Then
                With CType(Input, IQuoteSymbol)
                    ' Only a blank symbol is filled in, where null and empty both count as blank
                    ' under VB comparison. A symbol already set on the input wins over the
                    ' quote's.
                    If .Symbol = Nothing Then .Symbol = OrderQuote.symbol
                End With


            End If

            ' The master's data-source context is copied into the input only for requests that
            ' carry an order. Otherwise the input keeps its own context.
            If e.Order IsNot Nothing Then
                With Input
                    .DataSourceContext.CopyFrom(Master.DataSourceContext)

                End With
            End If


        End Sub


        ''' <summary>
        ''' Runs a custom trigger add-in for an order. Like GetConditionResultForTechnical, it
        ''' caches the loaded solution on c. A missing add-in, solution or input comes back as an
        ''' error in the TriggerOutput rather than as an exception.
        ''' </summary>
        Friend Function GetCustomTriggerResult(c As garleDor.Addin.InputAndAddinReference, o As OrderBase, e As MarketConditonRequestArgument) As TriggerOutput

            Dim DataOutput As New TriggerOutput
            If c.Addin Is Nothing Then
                DataOutput.Errors.Add("There is no addin associated with condition.")
                Return DataOutput
            End If

            If c.AddinSolution Is Nothing Then
                c.AddinSolution = LoadAddin(c.Addin)
                If c.AddinSolution Is Nothing Then

                    DataOutput.Errors.Add("Can't load addin.")
                    Return DataOutput
                End If
            End If

            If c.Input Is Nothing Then
                DataOutput.Errors.Add("Can't load addin input.")
                Return DataOutput

            End If
            With c.Input
                ' The order o must be non-null, since its Quote is read here.
                LoadAddinInputObject(c.Input, o.Quote, e)

                o.CustomTrigger.DataSourceContext.CopyFrom(Master.DataSourceContext)
                ' The solution must derive from TriggerBase. This cast sits outside the Try, so a
                ' non-trigger add-in throws to the caller. Both the order's custom trigger and the
                ' solution get the master's current context before GetData runs.
                CType(c.AddinSolution, TriggerBase).SetDataSourceContext(Master.DataSourceContext)
                Try
                    ' When GetData throws, the error is added to the TriggerOutput made at the
                    ' top. The Nothing check below covers only a GetData result of Nothing.
                    DataOutput = CType(c.AddinSolution.GetData(c.Input), TriggerOutput)

                Catch ex As Exception
                    DataOutput.Errors.Add(ex.Message)
                    Return DataOutput
                End Try

                If DataOutput Is Nothing Then
                    DataOutput = New TriggerOutput
                    DataOutput.Errors.Add("Addin didn't response with an output.")
                    Return DataOutput

                End If

            End With
            Return DataOutput

        End Function

        ''' <summary>
        ''' How a condition runs its add-in (technicals, signals, scripts, data miners, strategy
        ''' add-ins), for conditions, robots and back-tests alike: the solution is loaded once and
        ''' cached on the condition, its input is connected to this program and to the request's
        ''' quote and order, a data miner gets the pooled results of the condition's children
        ''' (e.ChildData), and its GetData runs. The output is the status's DataResult, and the
        ''' output's errors are the status's errors: an add-in reports an unmet condition as errors.
        ''' A signal add-in's condition holds only when the latest bar carries its signal, a quote
        ''' signal's only when it fires (answers other than None, Neutral or Condition, 007's "no signal").
        ''' </summary>
        Friend Function GetConditionResultForTechnical(c As MarketCondition, e As MarketConditonRequestArgument) As MarketConditionStatus
            Dim res As New MarketConditionStatus
            If c.Addin Is Nothing Then
                res.Errors.Add("There is no addin associated with condition.")
                Return res
            End If
            ' Loaded once and kept on the condition, so later evaluations reuse the same instance
            ' and whatever state it holds.
            If c.AddinSolution Is Nothing Then c.AddinSolution = LoadAddin(c.Addin)
            If c.AddinSolution Is Nothing Then
                res.Errors.Add("Can't load addin.")
                Return res
            End If
            If c.Input Is Nothing Then
                res.Errors.Add("Can't load addin input.")
                Return res
            End If
            LoadAddinInputObject(c.Input, e.Quote, e)
            ' Child results replace a data miner's DataSource only when the request carries them.
            If e.ChildData IsNot Nothing AndAlso TypeOf c.Input Is DataMinerInput Then CType(c.Input, DataMinerInput).DataSource = e.ChildData
            Try
                res.DataResult = c.AddinSolution.GetData(c.Input)
            Catch ex As Exception
                ' An exception from GetData becomes an error, and DataResult stays unset.
                res.Errors.Add(ex)
                Return res
            End Try
            If res.DataResult Is Nothing Then
                res.Errors.Add("Addin didn't response with an output.")
            Else
                ' Errors the add-in put on its output are merged in first, so the signal checks
                ' below run only for outputs without errors.
                res.Errors.Add(res.DataResult.Errors)
                If Not res.Errors.HasErrors AndAlso TypeOf res.DataResult Is SignalOutput Then
                    ' The input's own OHLC series supplies the latest bar, and Nothing is passed
                    ' when there is no series. The input is passed as IAddinInputSignals, or as
                    ' Nothing if it does not implement that interface.
                    Dim bars = c.Input.garleDor.Data.OHLC(c.Input)
                    If Not CType(res.DataResult, SignalOutput).HasSignalOn(If(bars Is Nothing, Nothing, bars.Data.LastOrDefault), TryCast(c.Input, IAddinInputSignals)) Then res.Errors.Add("No signal on the latest bar.")
                ElseIf Not res.Errors.HasErrors AndAlso TypeOf res.DataResult Is QuoteSignalOutput Then
                    If {SignalOutputItem.EnumSignalType.None, SignalOutputItem.EnumSignalType.Neutral, SignalOutputItem.EnumSignalType.Condition}.Contains(CType(res.DataResult, QuoteSignalOutput).Data.SignalType) Then res.Errors.Add("The quote signal didn't fire.")
                End If
            End If
            Return res
        End Function

#End Region

        ''' <summary>
        ''' Created on first read and then reused. Every input wired through
        ''' LoadGarleDorAddinConnection shares this one object for the life of this
        ''' StrategyApplication.
        ''' </summary>
        Public ReadOnly Property garleDorAddInConnection As AddInConnection
            Get
                If _garleDorAddInConnection Is Nothing Then _garleDorAddInConnection = New AddInConnection(Master)
                Return _garleDorAddInConnection
            End Get

        End Property

        ''' <summary>
        ''' A separate AddInConnection, built the same way, which AttachAddinConnection hands to
        ''' platform windows.
        ''' </summary>
        Public ReadOnly Property garleDorAddInConnectionUIWindow As AddInConnection
            Get
                If _garleDorAddInConnectionUIWindow Is Nothing Then _garleDorAddInConnectionUIWindow = New AddInConnection(Master)
                Return _garleDorAddInConnectionUIWindow
            End Get


        End Property

        ''' <summary>
        ''' Analysis windows get their own AddInConnectionAnalysis, which is also created on first
        ''' read.
        ''' </summary>
        Public ReadOnly Property garleDorConnectionAnalysisWindow As AddInConnectionAnalysis
            Get
                If _AddInConnectionAnalysisWindow Is Nothing Then _AddInConnectionAnalysisWindow = New AddInConnectionAnalysis(Master)
                Return _AddInConnectionAnalysisWindow
            End Get


        End Property


        ''' <summary>
        ''' The overload is chosen at compile time from the argument's declared type.
        ''' </summary>
        Friend Sub AttachAddinConnection(w As AddInAnalysisWindow)
            w.garleDor = garleDorConnectionAnalysisWindow
        End Sub

        Friend Sub AttachAddinConnection(w As AddInPlatformWindow)
            w.garleDor = garleDorAddInConnectionUIWindow
        End Sub


#Region "Module Call"

#End Region


#Region "Get Property Extension Values"

#End Region


#Region "Title Info"

#End Region

#Region "Saving and loading helper"


#End Region


#Region "Analysis binding"

#End Region

#Region "Analyze"


#End Region

#Region "Module Call"


        ''' <summary>
        ''' Lists .isl.dll files in the immediate subfolders of every add-in folder, leaving out the
        ''' script files. Unlike LoadAddinSolutions, this does not filter folders for existence, so
        ''' a nonexistent folder from AddinFolders.txt makes GetDirectories throw out of this
        ''' method.
        ''' </summary>
        Public Function GetAddinDllPaths() As List(Of String)

            Dim Paths As New List(Of String)

            Dim FolderBasePath = GetAllAddinFolders()
            For Each b In FolderBasePath
                For Each Subfolder In IO.Directory.GetDirectories(b)
                    For Each file In IO.Directory.GetFiles(Subfolder, "*.isl.dll")
                        Paths.Add(file)
                    Next

                Next
            Next
            Return Paths

        End Function

        ''' <summary>
        ''' Loads each path once and returns the cached Assembly afterwards. A nonexistent file, or
        ''' a load with no Data, returns Nothing without caching, so the next call tries again.
        ''' </summary>
        Private Shared Function LoadAssemblyFromCache(ByVal AssemblyLoc As String) As System.Reflection.Assembly

            If Not Assembliess.ContainsKey(AssemblyLoc) = True Then

                If Not IO.File.Exists(AssemblyLoc) Then Return Nothing


                Dim Response = ScriptingHelper.LoadAssemblyFromFile(AssemblyLoc)


                If Response.Data Is Nothing Then Return Nothing


                Assembliess.Add(AssemblyLoc, Response.Data)

            End If

            Return Assembliess(AssemblyLoc)

        End Function
        ''' <summary>
        ''' Caches the assembly loaded from Source under the AssemblyLoc key. LoadAddin uses this to
        ''' map a stale path to the assembly now at the registered path, so later lookups of the
        ''' stale path resolve directly. Only a Nothing response is refused: a response whose Data
        ''' is Nothing is stored, and lookups of that key then return Nothing from the cache.
        ''' </summary>
        Private Shared Function LoadAssembly(ByVal AssemblyLoc As String, ByVal Source As String) As System.Reflection.Assembly

            If Not Assembliess.ContainsKey(AssemblyLoc) = True Then

                Dim Response = ScriptingHelper.LoadAssemblyFromFile(Source)
                If Response Is Nothing Then Return Nothing

                Assembliess.Add(AssemblyLoc, Response.Data)

            End If

            Return Assembliess(AssemblyLoc)


        End Function


        ''' <summary>
        ''' automated call to gets order status by name without any 
        ''' </summary>
        ''' <param name="e"></param>
        ''' <param name="ModuleName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function GotoModuleByName(e As Order, ModuleName As String) As MarketConditionStatus
            ' Wraps the order and module name in a ModuleArgument and delegates to
            ' GotoModuleAdvanced. Nothing else is set on the argument.
            Dim k As New ModuleArgument
            k.OrderReference = e
            k.ModuleName = ModuleName
            Return GotoModuleAdvanced(k)

        End Function
        ''' <summary>
        ''' Finds a module by name in the order's entry conditions, then in its cancel conditions,
        ''' and stops at the first match; each FindModuleByName call gets the whole list. The
        ''' module's items are then evaluated with the order's quote and route, its ItemGUID and the
        ''' argument's value overrides. Inputs that implement IRequireDataReults go through
        ''' GetConditionStatusDirect with AttachDataResult set, and all others use
        ''' GetConditionStatus.
        ''' </summary>
        Friend Function GotoModuleAdvanced(e As ModuleArgument) As MarketConditionStatus
            Dim p As New MarketConditionStatus

            Dim FoundModule As MarketCondition = Nothing
            With e.OrderReference
                If .HasAnyRealConditions = True Then
                    For Each i In .Conditions
                        FoundModule = i.FindModuleByName(e.OrderReference, .Conditions.ToList, e.ModuleName)

                        If FoundModule IsNot Nothing Then

                            Exit For

                        End If
                    Next
                End If

                If FoundModule Is Nothing AndAlso .HasCancelConditions Then

                    For Each i In .CancelConditions
                        FoundModule = i.FindModuleByName(e.OrderReference, .CancelConditions.ToList, e.ModuleName)

                        If FoundModule IsNot Nothing Then

                            Exit For

                        End If
                    Next
                End If


                If FoundModule Is Nothing Then
                    p.Errors.Add("Can't locate module.")
                Else
                    Try
                        Dim o = New MarketConditonRequestArgument(FoundModule.Items, .Quote, e.OrderReference.DataSourceRoute, e.OrderReference, FoundModule.ItemGUID, e.GetValueOverridesOrNull())


                        If TypeOf FoundModule.Input Is IRequireDataReults Then
                            o.AttachDataResult = True
                            p = Master.Applications.Conditions.GetConditionStatusDirect(o)
                        Else
                            p = Master.Applications.Conditions.GetConditionStatus(o)
                        End If

                    Catch ex As Exception
                        ' An exception becomes one error whose text joins the prefix and the
                        ' message with no separator, for example "module call errorTimeout".
                        p.AddError(New Exception("module call error" & ex.Message))

                    End Try

                End If
            End With
            Return p
        End Function

        ''' <summary>
        ''' Evaluates the condition that holds the requesting property extension's strategy and
        ''' returns the signal type of the last item of its SignalOutput. The search matches
        ''' GetPropertyExtensionOutputValue and GetChildStrategyOutput: entry conditions first, then
        ''' cancel conditions, taking the first FindAddin hit on StrategyID. Only the module's first
        ''' item is run, with the property-extension flag and the caller's validation behavior. A
        ''' non-signal output or an empty signal list throws, and the outer Catch turns that into an
        ''' error.
        ''' </summary>
        Friend Function GetPropertyExtensionOutputSignal(e As PropertyExtensionInput) As GenericResponse(Of SignalOutputItem.EnumSignalType)
            Dim p As New GenericResponse(Of SignalOutputItem.EnumSignalType)

            Try
                If TypeOf e Is IPropertyExtensionOutputValueInputType Then
                    With e
                        Dim FoundModule As MarketCondition = Nothing
                        With .AssociatedOrderInfo.AssociatedOrder
                            If .HasAnyRealConditions = True Then
                                For Each i In .Conditions
                                    FoundModule = i.FindAddin(e.StrategyID)

                                    If FoundModule IsNot Nothing Then


                                        Exit For

                                    End If
                                Next
                            End If

                            If FoundModule Is Nothing AndAlso .HasCancelConditions Then

                                For Each i In .CancelConditions
                                    FoundModule = i.FindAddin(e.StrategyID)
                                    If FoundModule IsNot Nothing Then


                                        Exit For

                                    End If
                                Next
                            End If


                            If FoundModule Is Nothing Then
                                p.Errors.Add("Can't locate module.")
                                Return p
                            End If
                            Dim o = New MarketConditonRequestArgument(FoundModule.Items, .Quote, e.DataSourceRoute, e.AssociatedOrderInfo.AssociatedOrder, FoundModule.ItemGUID)
                            o.OutputForPropertyExtensionsUse = True
                            o.PropertyExtension_Validation_Behavior = e.Validation_Behavior


                            Dim u = Master.Applications.Conditions.GetConditionStatusDirect(FoundModule.Items(0), .Quote, e.DataSourceRoute, o)


                            If u.Errors.HasErrors Then
                                p.Errors.Add(u.Errors)
                                Return p
                            End If


                            p = New GenericResponse(Of SignalOutputItem.EnumSignalType)(CType(u.DataResult, SignalOutput).Data.Last.SignalType)

                        End With
                    End With
                Else
                    p.Errors.Add(" The request can not complete. The requester is not a typeof IPropertyExtensionOutputValueInputType")
                End If
            Catch ex As Exception
                p.Errors.Add(ex)
            End Try


            Return p
        End Function

        ''' <summary>
        ''' Runs the module that holds the requesting input. The search stops at the first condition
        ''' whose FindAddinInput matches StrategyID, even if FindModule then returns Nothing. Cancel
        ''' conditions are searched only when no module was found. Only GetConditionStatus is inside
        ''' the Try, so an exception during the search, such as from a Nothing AssociatedOrderInfo,
        ''' reaches the caller.
        ''' </summary>
        Friend Function GotoModule(e As InputBase) As MarketConditionStatus
            Dim p As New MarketConditionStatus


            If TypeOf e Is IDirectModuleBehaviorForAddin Then


                With e
                    Dim FoundModule As MarketCondition = Nothing
                    With .AssociatedOrderInfo.AssociatedOrder
                        If .HasAnyRealConditions = True Then
                            For Each i In .Conditions

                                If i.FindAddinInput(e.StrategyID) IsNot Nothing Then
                                    FoundModule = i.FindModule(e, .Conditions.ToList)


                                    Exit For

                                End If
                            Next
                        End If


                        If FoundModule Is Nothing AndAlso .HasCancelConditions Then

                            For Each i In .CancelConditions

                                If i.FindAddinInput(e.StrategyID) IsNot Nothing Then
                                    FoundModule = i.FindModule(e, .CancelConditions.ToList)

                                    Exit For

                                End If
                            Next
                        End If

                        If FoundModule Is Nothing Then
                            p.Errors.Add("Can't locate module.")
                        Else

                            Try
                                p = Master.Applications.Conditions.GetConditionStatus(New MarketConditonRequestArgument(FoundModule.Items, .Quote, e.DataSourceRoute, e.AssociatedOrderInfo.AssociatedOrder, FoundModule.ItemGUID))

                            Catch ex As Exception
                                p.AddError(New Exception("module call error" & ex.Message))
                            End Try

                        End If
                    End With
                End With

            Else
                p.Errors.Add(" The request can not complete. The requester is not a typeof IDirectModuleBehaviorForAddin")

            End If
            Return p
        End Function

        ''' <summary>
        ''' Uses the same lookup as GetPropertyExtensionOutputValue, but without the interface check
        ''' on the requester and with validation behavior None. The first item's raw output is
        ''' returned in Data.
        ''' </summary>
        Friend Function GetChildStrategyOutput(e As InputBase) As GenericResponse(Of OutputBase)
            Dim p As New GenericResponse(Of OutputBase)
            Try
                With e
                    Dim FoundModule As MarketCondition = Nothing
                    With .AssociatedOrderInfo.AssociatedOrder
                        If .HasAnyRealConditions = True Then
                            For Each i In .Conditions

                                FoundModule = i.FindAddin(e.StrategyID)
                                If FoundModule IsNot Nothing Then


                                    Exit For

                                End If
                            Next
                        End If

                        If FoundModule Is Nothing AndAlso .HasCancelConditions Then

                            For Each i In .CancelConditions
                                FoundModule = i.FindAddin(e.StrategyID)
                                If FoundModule IsNot Nothing Then


                                    Exit For

                                End If
                            Next
                        End If


                        If FoundModule Is Nothing Then
                            p.Errors.Add("Can't locate strategy.")
                            Return p
                        End If
                        Dim o = New MarketConditonRequestArgument(FoundModule.Items, .Quote, e.DataSourceRoute, e.AssociatedOrderInfo.AssociatedOrder, FoundModule.ItemGUID)
                        o.OutputForPropertyExtensionsUse = True
                        o.PropertyExtension_Validation_Behavior = PropertyExtensionInput.EnumPropertyExtensionInputBehavior.None


                        Dim u = Master.Applications.Conditions.GetConditionStatusDirect(FoundModule.Items(0), .Quote, e.DataSourceRoute, o)


                        If u.Errors.HasErrors Then
                            p.Errors.Add(u.Errors)
                            Return p
                        End If


                        p.Data = u.DataResult

                    End With
                End With


            Catch ex As Exception
                p.Errors.Add(ex)
            End Try


            Return p
        End Function

        ''' <summary>
        ''' After the same search and the direct evaluation of the module's first item, the item's
        ''' own input converts the output into this property extension's Double through
        ''' GetPropertyExtensionOutputValue.
        ''' </summary>
        Friend Function GetPropertyExtensionOutputValue(e As PropertyExtensionInput) As GenericResponse(Of Double)
            Dim p As New GenericResponse(Of Double)
            Try
                If TypeOf e Is IPropertyExtensionOutputValueInputType Then
                    With e
                        Dim FoundModule As MarketCondition = Nothing
                        With .AssociatedOrderInfo.AssociatedOrder
                            If .HasAnyRealConditions = True Then
                                For Each i In .Conditions
                                    FoundModule = i.FindAddin(e.StrategyID)

                                    If FoundModule IsNot Nothing Then


                                        Exit For

                                    End If
                                Next
                            End If

                            If FoundModule Is Nothing AndAlso .HasCancelConditions Then

                                For Each i In .CancelConditions
                                    FoundModule = i.FindAddin(e.StrategyID)
                                    If FoundModule IsNot Nothing Then


                                        Exit For

                                    End If
                                Next
                            End If


                            If FoundModule Is Nothing Then
                                p.Errors.Add("Can't locate module.")
                                Return p
                            End If
                            Dim o = New MarketConditonRequestArgument(FoundModule.Items, .Quote, e.DataSourceRoute, e.AssociatedOrderInfo.AssociatedOrder, FoundModule.ItemGUID)
                            o.OutputForPropertyExtensionsUse = True
                            o.PropertyExtension_Validation_Behavior = e.Validation_Behavior


                            Dim u = Master.Applications.Conditions.GetConditionStatusDirect(FoundModule.Items(0), .Quote, e.DataSourceRoute, o)


                            If u.Errors.HasErrors Then
                                p.Errors.Add(u.Errors)
                                Return p
                            End If


                            p = FoundModule.Items(0).Input.GetPropertyExtensionOutputValue(e, u.DataResult)

                        End With
                    End With
                Else
                    p.Errors.Add(" The request can not complete. The requester is not a typeof IPropertyExtensionOutputValueInputType")
                End If
            Catch ex As Exception
                p.Errors.Add(ex)
            End Try


            Return p
        End Function


#End Region

        Public Sub InitializeDataRequest(o As Order)

        End Sub

        ''' <summary>
        ''' Walks the tree depth first and publishes a node before its children. Every descendant is
        ''' visited whatever a publish returns, and the results are ignored.
        ''' </summary>
        Public Sub PublishStrategyLinksSupportingAutoPublishOnExit(e As MarketCondition)
            If e.ConditionType = MarketCondition.EnumConditionTypes.StrategyLink AndAlso e.StrategyLinkPublishOnExit Then e.PublishStrategyLink()

            For Each i In e.Items


                PublishStrategyLinksSupportingAutoPublishOnExit(i)


            Next

        End Sub

        ''' <summary>
        ''' Checks come first: an empty strategy link, or one with reciprocal links, shows a message
        ''' and returns Cancel. When there is no existing saved location, or PublishAs is set, the
        ''' user is asked for a location only if OpenDialogIfNeed is True. After a successful export
        ''' the method calls itself with both flags False, so the dialog cannot reopen. Example:
        ''' PublishAs True on a link already saved shows the export dialog, and a cancelled dialog
        ''' returns Cancel.
        ''' </summary>
        Public Function PublishStrategyLink(e As MarketCondition, OpenDialogIfNeed As Boolean, PublishAs As Boolean) As Windows.Forms.DialogResult

            If e.ConditionType = MarketCondition.EnumConditionTypes.StrategyLink AndAlso e.Items.Count = 0 Then
                Windows.MessageBox.Show("A strategy link must contain at least one child strategy in order to publish.")
                Return Windows.Forms.DialogResult.Cancel
            End If
            If e.HasReciprocalLinks Then
                Windows.MessageBox.Show("This strategy link contains child items that refer to a parent strategy link path." & vbCrLf & "Please remove or replace any child item that has a path to the same strategy link as any parent item.")
                Return Windows.Forms.DialogResult.Cancel
            End If

            ' Reads as: (location set and file present) is False, or PublishAs is set. VB treats a
            ' null and an empty location alike here.
            If (e.StrategyLinkLocation <> Nothing AndAlso System.IO.File.Exists(e.StrategyLinkLocation)) = False OrElse PublishAs Then

                If OpenDialogIfNeed Then

                    Dim j = Master.Applications.IO.ExportPlus(e)


                    If j.Successful Then
                        e.StrategyLinkLocation = j.Path

                        Return PublishStrategyLink(e, False, False)
                    End If
                End If
                Return Windows.Forms.DialogResult.Cancel


            End If

            ' Yes or No reports whether the link's own publish succeeded.
            Return If(e.PublishStrategyLink(), Windows.Forms.DialogResult.Yes, Windows.Forms.DialogResult.No)

        End Function

        ''' <summary>
        ''' Writes a help XML for an add-in into the AddinInfo folder beside the running assembly,
        ''' in a subfolder named after the add-in type that is created if needed. The file is named
        ''' after the title, with slashes replaced so the title stays one file name: Buy/Sell
        ''' becomes Buy_2_Sell.xml. The add-in is instantiated to list its input parameters, and any
        ''' error silently skips the file.
        ''' </summary>
        Private Sub ExportAddinXMLInfo(obj As Object, AddinInfo As AddinClassInfo)

            Try

                Dim FilePath As String = New IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).Directory.FullName & "\"
                FilePath = FilePath & "AddinInfo\"
                Dim FileLoc As String

                Dim Info = New AddinClassInfoHelpExtension()
                Info.CopyFrom(AddinInfo)
                Dim Folder As AddinClassInfo.EnumAddinType = Info.AddinType
                If Not IO.Directory.Exists(FilePath & Folder.ToString()) Then
                    IO.Directory.CreateDirectory(FilePath & Folder.ToString())
                End If

                FileLoc = String.Format(FilePath & "{0}\" & "{1}.xml", Folder.ToString, Info.Title.Replace("\", "_1_").Replace("/", "_2_"))

                Info.AddParameters(GetAddinInputObject(Info))
                IO.File.WriteAllText(FileLoc, Info.Save.ToString)
            Catch ex As Exception
            End Try

        End Sub


#Region "Strategy projects"


#End Region

    End Class

End Namespace
