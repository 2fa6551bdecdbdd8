' Provides core application services: ScriptingApplication checks and runs user scripts through
' ScriptingHelper with an AddInConnectionMCS, formats compiler messages, and prepares per-ID
' Visual Studio workspaces from zip templates under the Scriptings folder. Its Start clears old
' workspaces and temp script files before pointing ScriptingHelper at the temp folder, and
' ShutDown clears workspaces again. StoreBaseApplication keeps items in an observable list of
' groups and saves or loads them as XML through the IO application under a data-store key.
' TradeJournalApplication and TradePlanApplication only forward their constructor to
' GenericItemsApplication.
Option Strict On
Option Explicit On
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Xml
Imports System.Windows

Imports csas = ICSharpCode.AvalonEdit.TextEditor

Imports GSC.Networking
Imports GSC.Networking.Interfaces
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.CodeDom.Compiler
Imports garleDor.Response
Imports garleDor.Addin
Imports garleDor.Arguments
Imports garleDor.Common
Imports garleDor.Scripting
Imports garleDor.Collections
Imports garleDor.Abstracts
Imports System.ComponentModel.DataAnnotations
Imports Csv
Namespace Core

    <Serializable()>
    Public NotInheritable Class ScriptingApplication
        Inherits BaseApplication
        ''' <summary>
        ''' Connection built once in the constructor and reused by the one-argument
        ''' GetConditionResult, so those runs share it.
        ''' </summary>
        Private _ScriptingExt As AddInConnectionMCS
        Sub New(m As MasterApplication)
            MyBase.New(m)
            _ScriptingExt = New AddInConnectionMCS(m)
        End Sub
        ''' <summary>
        ''' A fresh connection carrying the request argument is built for each call, leaving the
        ''' shared _ScriptingExt unchanged.
        ''' </summary>
        Function GetConditionResult(e As ScriptBase, r As MarketConditonRequestArgument) As ScriptBase
            Return GetConditionResult(e, New AddInConnectionMCS(Master, r))
        End Function
        Public Function GetConditionResult(e As ScriptBase) As ScriptBase
            Return GetConditionResult(e, _ScriptingExt)
        End Function
        ''' <summary>
        ''' Checks run in order (null object, empty code, unspecified language), and each returns
        ''' early with HasSyntaxErrors set and one message, without running anything. The null case
        ''' returns a new ScriptBase rather than Nothing, so callers can always read Errors.
        ''' </summary>
        Public Function GetConditionResult(e As ScriptBase, srt As AddInConnectionMCS) As ScriptBase
            If e Is Nothing Then
                e = New ScriptBase
                e.HasSyntaxErrors = True
                e.Errors.Add("Null Code object")
                Return e
            End If
            If e.Code = Nothing Then
                e.HasSyntaxErrors = True
                e.Errors.Add("Empty Code Part")
                Return e
            End If

            If e.CodeType = ScriptBase.EnumScriptingCodeType.Unspecified Then
                e.HasSyntaxErrors = True
                e.Errors.Add("No scripting language set.")
                Return e
            End If

            Try
                ' Cleared only after validation passes, so stale errors from an earlier run cannot
                ' mark a now-valid script as failed; the early returns above append to whatever
                ' Errors already held.
                e.Errors.Clear()
                Dim runResult = ScriptingHelper.RunScript(e, {srt})
                ' Any run error sets ReturnValue to False instead of the data, so a script that
                ' itself returns False can only be told apart by checking Errors.
                If Enumerable.Any(runResult.Errors) Then
                    e.Errors.Add(runResult.Errors)
                    e.ReturnValue = False
                Else
                    e.ReturnValue = runResult.Data
                End If
            Catch ex As Exception
                ' An exception leaves ReturnValue False and adds its message as an error entry.
                e.Errors.Add(ex.Message)
                e.ReturnValue = False
            End Try
            Return e
        End Function

        ''' <summary>
        ''' Runs with Nothing in place of the connection array, so the script gets no add-in
        ''' connection.
        ''' </summary>
        Friend Shared Function RunScript(s As ScriptBase) As GenericResponse(Of Object)
            Return ScriptingHelper.RunScript(s, Nothing)
        End Function
        Private Function ConvertToErrorsItems(r As CompilerResults) As Abstracts.Errors
            Dim j As Errors = New Errors()
            Dim warn As Errors = New Errors()
            Dim f As String = Nothing
            Dim e As String = Nothing
            If r Is Nothing Then
                j.Add("Errors : Check syntax and language type.")
            Else
                f = Nothing
                e = Nothing
                If r.Errors.Count > 0 Then
                    For Each er As CompilerError In r.Errors
                        f = If(er.IsWarning, "Warning :", "Error :")
                        e = String.Format("{3} Line {0} - {1} {2}", er.Line, er.ErrorNumber, er.ErrorText, f)
                        If er.IsWarning Then
                            warn.Add(e)
                        Else
                            j.Add(e)
                        End If

                    Next
                    'warnings are appended after the errors
                    j.AddRange(warn)
                End If
            End If
            Return j
        End Function
        ''' <summary>
        ''' Compiles the script and returns only the compile errors, discarding the compiled result.
        ''' </summary>
        Friend Function CheckSyntax(s As ScriptBase) As Abstracts.Errors
            Dim res = ScriptingHelper.GetScriptTypeCompiledAssembly(s)
            Return res.Errors
        End Function

        Friend Sub StopScript(s As ScriptBase)

        End Sub
        ''' <summary>
        ''' Joins every item's Problem into one message box, one per line; msg starts as Nothing,
        ''' which &amp;= treats as an empty string.
        ''' </summary>
        Public Sub ShowSyntaxErrors(r As Errors)

            If r.HasErrors Then
                Dim msg As String = Nothing
                For Each errorItem In r
                    msg &= errorItem.Problem & vbNewLine
                Next
                MessageBox.Show(msg)
            Else
                MessageBox.Show("Syntax valid!")
            End If

        End Sub
#Region "Script Language Editing Integration"
        ''' <summary>
        ''' Builds &lt;Scriptings&gt;\Projects\&lt;id&gt;\&lt;language&gt;; for example, id "abc"
        ''' with CSharp gives ...Projects\abc\CSharp. Each folder helper here creates its directory
        ''' if missing and returns that path.
        ''' </summary>
        Private Function GetSolutionPath(id As String, s As ScriptBase.EnumScriptingCodeType) As String
            Dim p As String = GetProjectsDirectory() & id & "\" & s.ToString
            Return IOApplication.CreateDirectoryIfNotExist(p)
        End Function
        Private Function GetAllSolutionsParentPath() As String
            Dim p As String = Master.Applications.IO.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.Scriptings)
            Return IOApplication.CreateDirectoryIfNotExist(p)
        End Function
        Private Function GetProjectsDirectory() As String
            Dim p As String = GetAllSolutionsParentPath() & "Projects\"
            Return IOApplication.CreateDirectoryIfNotExist(p)
        End Function
        Public Function GetScriptingFilesRootFolder() As String
            Return IOApplication.CreateDirectoryIfNotExist(GetAllSolutionsParentPath() & "Scripts\")
        End Function
        Public Function GetScriptingTempFolder() As String
            Return IOApplication.CreateDirectoryIfNotExist(GetAllSolutionsParentPath() & "TempScriptFiles\")
        End Function
        Private Function GetZipFilesDirectory() As String
            Dim p As String = GetAllSolutionsParentPath() & "Zip\"
            Return IOApplication.CreateDirectoryIfNotExist(p)
        End Function

        ''' <summary>
        ''' Works out template, project and script paths for one script ID without extracting
        ''' anything. An ID is issued first because it names the workspace folder and is the text
        ''' searched for in window titles.
        ''' </summary>
        Friend Function GetViusalStudioConnectionInfo(a As VisualStudioScriptEditingOptions) As GenericResponse(Of VisualStudioScriptEditingOptionsResponse)
            Dim r As New GenericResponse(Of VisualStudioScriptEditingOptionsResponse)(New VisualStudioScriptEditingOptionsResponse)
            r.Data.ScriptFilePath = ""

            If a.CodeType = ScriptBase.EnumScriptingCodeType.Unspecified Then
                r.Errors.Add("Please select script language.")
                Return r
            End If

            a.ReissueIDIfEmpty()

            r.Data.ScriptProjectRootPath = GetSolutionPath(a.ID, a.CodeType)
            ' For example, CSharp gives "garleDor_CSharp_VSSPT.zip", which is looked up in the Zip
            ' folder.
            r.Data.ZipFileName = String.Format("garleDor_{0}_VSSPT.zip", a.CodeType.ToString) 'solution script project templete name 
            r.Data.ZipFilePath = GetZipFilesDirectory() & r.Data.ZipFileName
            Select Case a.CodeType
                Case ScriptBase.EnumScriptingCodeType.CSharp
                    r.Data.ProjectExtension = ".csproj"
                    r.Data.ScriptFileName = "script.cs"
                Case ScriptBase.EnumScriptingCodeType.VisualBasic
                    r.Data.ProjectExtension = ".vbproj"
                    r.Data.ScriptFileName = "script.vb"
            End Select

            Try
                ' Takes the first file anywhere under the workspace whose name ends with the
                ' extension, ignoring case. A failed search is swallowed and leaves the path
                ' unset.
                r.Data.ScriptFileProjectPath = Enumerable.FirstOrDefault(Directory.GetFiles(r.Data.ScriptProjectRootPath, "*.*", SearchOption.AllDirectories), Function(f As String) f.ToLower.EndsWith(r.Data.ProjectExtension.ToLower)) 'get project file
            Catch ex As Exception
            End Try
            Try
                r.Data.ScriptFilePath = Enumerable.FirstOrDefault(Directory.GetFiles(r.Data.ScriptProjectRootPath, "*.*", SearchOption.AllDirectories), Function(f As String) f.ToLower.EndsWith(r.Data.ScriptFileName.ToLower)) 'get script file
            Catch ex As Exception
            End Try

            ' ProcessID is filled only when some window title already contains this ID, that is,
            ' when the workspace is already open.
            Dim p As Process = GetVisualStudioAssociatedWindowProcessID(a.ID)
            If p IsNot Nothing Then r.Data.ProcessID = p.Id
            Return r
        End Function


        ''' <summary>
        ''' Opens or reuses the workspace in these steps: extract the template if needed, merge the
        ''' script into the template file, give the project file the ID, fix its paths, then launch
        ''' it with the shell.
        ''' </summary>
        Friend Function OpenScriptWithVisualStudio(a As VisualStudioScriptEditingOptions) As GenericResponse(Of VisualStudioScriptEditingOptionsResponse)
            Dim r As New GenericResponse(Of VisualStudioScriptEditingOptionsResponse)(New VisualStudioScriptEditingOptionsResponse), x As String = Nothing
            Try
                r = GetViusalStudioConnectionInfo(a)
                If r.HasErrors Then Return r

                If Not (IO.File.Exists(r.Data.ZipFilePath)) Then
                    r.Errors.Add("Can't find script source zip file.")
                    Return r
                End If
                Try
                    ' Extraction happens only when the workspace root has no files at its top
                    ' level. The non-recursive Delete may fail and is ignored, and extraction
                    ' recreates the folder from the template.
                    If Not (Enumerable.Any(IO.Directory.GetFiles(r.Data.ScriptProjectRootPath, "*.*"))) Then
                        Try
                            Directory.Delete(r.Data.ScriptProjectRootPath)
                        Catch ex As Exception
                        End Try
                        IO.Compression.ZipFile.ExtractToDirectory(r.Data.ZipFilePath, r.Data.ScriptProjectRootPath)
                    End If
                Catch ex As Exception
                End Try
                Try
                    r.Data.ScriptFileProjectPath = Enumerable.FirstOrDefault(IO.Directory.GetFiles(r.Data.ScriptProjectRootPath, "*.*", SearchOption.AllDirectories), Function(f As String) f.ToLower.EndsWith(r.Data.ProjectExtension.ToLower)) 'get project file
                    r.Data.ScriptFilePath = Enumerable.FirstOrDefault(IO.Directory.GetFiles(r.Data.ScriptProjectRootPath, "*.*", SearchOption.AllDirectories), Function(f As String) f.ToLower.EndsWith(r.Data.ScriptFileName.ToLower)) 'get script file

                    ' The AddError entries record which file and folder were missing, and the
                    ' checks below then add a short message and stop. The script file is checked
                    ' before the project.
                    If String.IsNullOrEmpty(r.Data.ScriptFileProjectPath) Then r.AddError($"ScriptFileProjectPath : Can't find {r.Data.ProjectExtension & vbNewLine} : in  {r.Data.ScriptProjectRootPath} ")
                    If String.IsNullOrEmpty(r.Data.ScriptFilePath) Then r.AddError($"ScriptFilePath : Can't find {  r.Data.ScriptFileName & vbNewLine} : in  {r.Data.ScriptProjectRootPath} ")
                    If String.IsNullOrEmpty(r.Data.ScriptFilePath) Then
                        r.Errors.Add("Can't find scripting file." & vbNewLine)
                        Return r
                    End If
                    If String.IsNullOrEmpty(r.Data.ScriptFileProjectPath) Then
                        r.Errors.Add("Can't find scripting project.")
                        Return r
                    End If
                    Dim scode = IO.File.ReadAllText(r.Data.ScriptFilePath)
                    ' Code that is empty or lacks "garleDorScript" (ignoring case) is treated as a
                    ' body and put in place of the marker comment, in either VB (') or C# (//)
                    ' form. Code that contains it is taken as a whole file and written as is. This
                    ' changes the caller's a.ScriptCode.
                    If String.IsNullOrEmpty(a.ScriptCode) OrElse (Not a.ScriptCode.ToLower.Contains("garleDorScript".ToLower)) Then
                        a.ScriptCode = scode.Replace("'XX00XX_CODE_REPLACE_XX00XX", a.ScriptCode).Replace("//XX00XX_CODE_REPLACE_XX00XX", a.ScriptCode)
                    End If

                    IO.File.WriteAllText(r.Data.ScriptFilePath, a.ScriptCode)

                    Try

                        ' For example, ".csproj" with ID "abc" gives ".abc.csproj", so the project
                        ' name carries the same string the window-title search looks for. The
                        ' Contains check stops a second rename when the workspace is reopened.
                        Dim idSuffix = $".{a.ID}{r.Data.ProjectExtension}"
                        If Not (r.Data.ScriptFileProjectPath.Contains(idSuffix)) Then
                            Dim renamedProjectPath = r.Data.ScriptFileProjectPath.Replace(r.Data.ProjectExtension, idSuffix)
                            File.Move(r.Data.ScriptFileProjectPath, renamedProjectPath)
                            r.Data.ScriptFileProjectPath = renamedProjectPath

                        End If

                        ' Points the template's relative reference folder at the running
                        ' application's own folder and strips the SAK source-control binding
                        ' entries. Failures here are swallowed, so the project may open with the
                        ' template's paths.
                        Dim appd = New IO.FileInfo(IOApplication.GetApplicationPath).Directory.FullName & "\"
                        scode = IO.File.ReadAllText(r.Data.ScriptFileProjectPath)
                        Dim tp = "..\..\..\..\garleDor_WPF\bin\Debug\"
                        If scode.Contains(tp) Then scode = scode.Replace(tp, appd)
                        scode = scode.Replace("<SccProjectName>SAK</SccProjectName>", "")
                        scode = scode.Replace("<SccLocalPath>SAK</SccLocalPath>", "")
                        scode = scode.Replace("<SccAuxPath>SAK</SccAuxPath>", "")
                        scode = scode.Replace("<SccProvider>SAK</SccProvider>", "")
                        IO.File.WriteAllText(r.Data.ScriptFileProjectPath, scode)
                    Catch ex As Exception

                    End Try

                    Try
                        ' Opens the project file with whatever program the shell associates with
                        ' it, and its process ID is returned to the caller.
                        Dim vs = Process.Start(r.Data.ScriptFileProjectPath)
                        r.Data.ProcessID = vs.Id
                    Catch ex As Exception
                        r.Errors.Add(ex)
                        Return r
                    End Try
                Catch ex As Exception
                    r.Errors.Add(ex)
                    Return r
                End Try

            Catch ex As Exception
                r.Errors.Add(ex)
            End Try

            Return r

        End Function

        ''' <summary>
        ''' Deletes every per-ID workspace under Projects, ignoring failures. Because Start and
        ''' ShutDown both call it, workspaces do not carry over between runs.
        ''' </summary>
        Public Sub CleanUpVisualStudioProjects()
            Try
                Master.Applications.IO.DeleteSubFolders(GetProjectsDirectory)
            Catch ex As Exception
            End Try
        End Sub

        Public Overrides Sub ShutDown()
            CleanUpVisualStudioProjects()
        End Sub
#End Region


        ''' <summary>
        ''' DirectoryInfo.Delete without recursion fails on a non-empty folder. In that case each
        ''' top-level file is deleted one by one, each failure is ignored, and subfolders stay.
        ''' </summary>
        Private Sub CleanUpTempScripts()
            Try
                Dim d As System.IO.DirectoryInfo = New DirectoryInfo(GetScriptingTempFolder)
                Try
                    d.Delete()
                Catch deleteEx As Exception
                    Try
                        Dim ds As FileInfo() = d.GetFiles()
                        Array.ForEach(Of FileInfo)(ds, Sub(f As FileInfo)
                                                           Try
                                                               f.Delete()
                                                           Catch fileEx As Exception

                                                           End Try
                                                       End Sub)
                    Catch filesEx As Exception

                    End Try

                End Try
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Cleanup runs before the temp path is handed to ScriptingHelper; GetScriptingTempFolder
        ''' recreates the folder if the cleanup removed it.
        ''' </summary>
        Public Overrides Sub Start()
            CleanUpVisualStudioProjects()
            CleanUpTempScripts()
            ScriptingHelper.TempScriptingsDirectory = GetScriptingTempFolder()

        End Sub

        ''' <summary>
        ''' Get the associated process WINDOW ID for visual studio the current ID (Guid)
        ''' </summary>
        Friend Function GetVisualStudioAssociatedWindowProcessID(scriptIDGUID As String) As Process
            Try
                ' Matches any process, not only Visual Studio, whose main window title contains
                ' the ID; untitled processes are skipped. Any exception while listing or reading
                ' processes gives Nothing.
                Return Enumerable.FirstOrDefault(Process.GetProcesses, Function(p As Process) (Not String.IsNullOrEmpty(p.MainWindowTitle)) AndAlso p.MainWindowTitle.Contains(scriptIDGUID))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Friend Sub CloseVisualStudioAssociatedWindow(ID As String)
            Try
                Dim q = GetVisualStudioAssociatedWindowProcessID(ID)
                If Not (q Is Nothing) Then
                    ' Kill ends the process without prompting, so unsaved edits in that window are
                    ' lost; errors are ignored.
                    q.Kill() : q.Close() : q.Dispose()
                End If
            Catch ex As Exception
            End Try

        End Sub

    End Class
    <Serializable()>
    Public Class StoreBaseApplication
        Inherits BaseApplication
        ''' <summary>
        ''' An ObservableCollection, so bound views see added, cleared and reloaded groups.
        ''' </summary>
        Public Groups As New ObservableCollection(Of Group)
        Private StoreKey As IOApplication.EnumDataStore
        Sub New(m As MasterApplication, s As IOApplication.EnumDataStore)
            MyBase.New(m)
            StoreKey = s
        End Sub

        Public Sub AddGroup()
            AddGroup(New Group())
        End Sub

        Public Sub AddGroup(e As Group)
            Groups.Add(e)
        End Sub

        Public Sub Add(e As BaseAbstract)
            Add(e, 0)
        End Sub
        ''' <summary>
        ''' Creates group 0 on demand, so Add(e) on an empty store adds e to a new first group. An
        ''' index at or past Count shows a message, for example "Group doesn't exist1" for index 1
        ''' with one group, and the item is dropped.
        ''' </summary>
        Public Sub Add(e As BaseAbstract, Groupindex As Integer)
            If Groups.Count = 0 Then
                AddGroup()
            End If
            If Groupindex >= Groups.Count OrElse Groups(Groupindex) Is Nothing Then
                MessagePlusBox.Show("Group doesn't exist" & Groupindex)
            Else
                Groups(Groupindex).Items.Add(e)
            End If

        End Sub

        Public Overridable Function GetStoreKey() As IOApplication.EnumDataStore
            Return StoreKey
        End Function

        ''' <summary>
        ''' The root element is named after the runtime type's full name and holds one child per
        ''' group from Group.Save, saved under GetStoreKey. It always returns True.
        ''' </summary>
        Public Overridable Function SaveStore() As Boolean
            Dim x As New Xml.Linq.XDocument
            Dim Name1 As XName = Me.GetType().FullName
            Dim root As New XElement(Name1)

            For Each g In Groups
                root.Add(g.Save)
            Next
            x.Add(root)

            Master.Applications.IO.SaveStore(GetStoreKey(), x)
            x = Nothing : root = Nothing : Name1 = Nothing
            Return True
        End Function

        ''' <summary>
        ''' The first top-level element is taken as root without checking its name, and Groups is
        ''' refilled in place with one Group per child, so existing bindings keep the same
        ''' collection. First throws if the document has no elements.
        ''' </summary>
        Public Overridable Function LoadStore() As Boolean
            Dim x As Xml.Linq.XDocument = Master.Applications.IO.loadDefaultOrSavedStoreAsXML(GetStoreKey())
            Dim root As XElement = x.Elements.First
            Groups.Clear()
            Dim g As New Group
            For Each i In root.Elements
                g = New Group
                g.Load(i)
                Groups.Add(g)
            Next
            x = Nothing : root = Nothing
            Return True
        End Function

        Public Overrides Sub Start()
            MyBase.Start()

        End Sub

    End Class

    ''' <summary>
    ''' Adds nothing to GenericItemsApplication beyond passing the master and the data-store key to
    ''' its constructor.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TradeJournalApplication
        Inherits GenericItemsApplication
        Sub New(m As MasterApplication, d As IOApplication.EnumDataStore)
            MyBase.New(m, d)
        End Sub
    End Class

    <Serializable()>
    Public NotInheritable Class TradePlanApplication
        Inherits GenericItemsApplication
        Sub New(m As MasterApplication, d As IOApplication.EnumDataStore)
            MyBase.New(m, d)
        End Sub
    End Class
End Namespace
