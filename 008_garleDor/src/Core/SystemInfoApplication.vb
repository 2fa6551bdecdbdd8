' Exposes system-level services to add-ins: the add-in DLL path list, a ping, application folder
' lookup, a core-process state report and per-owner file watching. Most calls forward to
' Master.Applications or MasterHolder.GetMainUI and wrap the result in a response object. File
' watching keeps one list of watcher references, each keyed by owner GUID and file, and that list
' is shared by the start, stop, exist and changed calls. WatchFileStart must succeed for a pair
' before WatchFileChanged can report anything other than False.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Interfaces
Imports garleDor.Response

Namespace Core
<Serializable>
Public NotInheritable Class SystemInfoApplication : Inherits BaseApplication : Implements IAddInSystemInfoInterface

#Region "System Interface Properties"
    Public Function GetAddinDllPaths() As GenericResponse(Of List(Of String)) Implements IAddInSystemInfoInterface.GetAddinDllPaths
        Dim r As New GenericResponse(Of List(Of String))
        ' The path list comes straight from the strategy application, and the response carries no
        ' errors of its own.
        r.Data = Master.Applications.Strategy.GetAddinDllPaths
        Return r
    End Function

#End Region

#Region "Pings"

    Public Function Ping() As BasicResponse Implements IAddInSystemInfoInterface.Ping
        ' A new empty BasicResponse is the whole answer, so a caller only learns that the call
        ' returned.
        Return New BasicResponse
    End Function

#End Region

#Region "Paths"

    Public Function GetApplicationPathFolder(e As AddInSystemInfoApplication.EnumSubDirectory) As String Implements IAddInSystemInfoInterface.GetApplicationPathFolder
        Return Master.Applications.IO.GetApplicationPathFolder(e)
    End Function

#End Region

    Sub New(e As MasterApplication)
        MyBase.New(e)
    End Sub

    Public Overrides Function GetSystemStateReport() As Abstracts.SystemStateReport
        Dim SubReport As New SystemStateReport("Core Processes")
        Try
            With SubReport

                ' This count holds the workers that are non-null and busy, while the next line
                ' counts every non-null worker. With four slots, one Nothing and two busy, the
                ' values are 2 and 3.
                Dim TotalCore = (From w In MasterHolder.GetMainUI.DataProviderProcessor.Workers Select If(w IsNot Nothing AndAlso w.IsBusy, 1, 0)).Sum
                Dim runningcore = (From w In MasterHolder.GetMainUI.DataProviderProcessor.Workers Select If(w IsNot Nothing, 1, 0)).Sum

                ' The non-null count goes under "Total Core Processes" and the busy count under
                ' "Core Processes Running".
                .Add(New SystemStateReportItem("Total Core Processes", runningcore))
                .Add(New SystemStateReportItem("Core Processes Running", TotalCore))

                ' The extra item appears whenever any non-null worker is idle. Its value is that
                ' idle count, which is 3 - 2 = 1 in the example above.
                If runningcore <> TotalCore Then
                    .Add(New SystemStateReportItem("Error - Running doesn't equal total core", runningcore - TotalCore))
                End If
            End With

        Catch ex As Exception
            ' The fixed message is added before the exception, so Errors.First and Errors.Last
            ' below pick those two entries when Errors starts empty.
            SubReport.Errors.Add("Unable to report state. This is most likely due to data collections changing while we gathered report. Please try again.")
            SubReport.Errors.Add(ex)
            SubReport.Add(New SystemStateReportItem("Errors"))
            ' Items.Last is the "Errors" item added just above, so both problems nest under it.
            SubReport.Items.Last.Add(New SystemStateReportItem("Problem", SubReport.Errors.First.Problem))
            SubReport.Items.Last.Add(New SystemStateReportItem("Problem", SubReport.Errors.Last.Problem))
        End Try

        Return SubReport
    End Function

#Region "File Watcher"
    ''' <summary>
    ''' Each entry pairs an owner GUID with a watched file. The list only changes through
    ''' WatchFileStart and WatchFileStop.
    ''' </summary>
    Private _FileWatcher As List(Of IOUtil.ScriptFileWatcherReferenence)


    Private ReadOnly Property FileWatcher As List(Of IOUtil.ScriptFileWatcherReferenence)
        Get
            ' The list is created on first access, so every reader below sees an empty list rather
            ' than Nothing.
            If _FileWatcher Is Nothing Then _FileWatcher = New List(Of IOUtil.ScriptFileWatcherReferenence)

            Return _FileWatcher
        End Get
    End Property

    Public Function GetWatchFileStart(OwnerGUID As String, f As IO.FileInfo) As IOUtil.ScriptFileWatcherReferenence Implements IAddInSystemInfoInterface.GetWatchFileStart
        Dim res As New IOUtil.ScriptFileWatcherReferenence
        ' This registers the watcher if needed and then returns the stored reference rather than a
        ' copy.
        With WatchFileStart(OwnerGUID, f)
            If .Errors.HasErrors Then
                ' Only a generic "Errors" entry is returned, and the detailed errors from
                ' WatchFileStart are not passed on.
                res.Errors.Add("Errors")
            Else
                ' First throws if no stored entry satisfies IsTheSame for this owner and file.
                res = FileWatcher.First(Function(s) s.IsTheSame(OwnerGUID, f))
            End If
        End With

        Return res
    End Function
    Public Function WatchFileStart(OwnerGUID As String, f As IO.FileInfo) As BasicResponse Implements IAddInSystemInfoInterface.WatchFileStart
        Dim res As New BasicResponse
        Try
            ' A second start for the same owner and full path does nothing and still returns a
            ' response with no errors.
            If Not WatchFileExist(OwnerGUID, f) Then
                Dim w As New IOUtil.ScriptFileWatcherReferenence(OwnerGUID, f)
                ' A watcher whose constructor reported errors is not stored, and its errors are
                ' passed back in the response.
                If SafeEnumerableExtensions.Any(w.Errors) Then
                    res.AddError(w.Errors)
                Else
                    FileWatcher.Add(w)
                End If
            End If
        Catch ex As Exception
            res.AddError(ex)
        End Try

        Return res
    End Function

    Public Function WatchFileStop(OwnerGUID As String, f As IO.FileInfo) As BasicResponse Implements IAddInSystemInfoInterface.WatchFileStop
        Try
            ' The loop runs over a copy of the list, so removing from FileWatcher inside it does
            ' not disturb the enumeration. Every match is disconnected before it is removed.
            SafeEnumerableExtensions.ToList(FileWatcher).ForEach(Sub(r)
                                               If r.IsTheSame(OwnerGUID, f) Then
                                                   r.DisconnectWatcher()
                                                   FileWatcher.Remove(r)
                                               End If
                                           End Sub)
            Return New BasicResponse
        Catch ex As Exception
            Return New BasicResponse(ex)
        End Try
    End Function

    Public Function WatchFileExist(OwnerGUID As String, f As IO.FileInfo) As Boolean Implements IAddInSystemInfoInterface.WatchFileExist
        ' A match needs both the same owner GUID and the same FileInfo.FullName.
        Return SafeEnumerableExtensions.Any(FileWatcher, Function(w)
                                       Return w.OwnerGUID = OwnerGUID AndAlso
                                       w.File.FullName = f.FullName
                                   End Function)
    End Function

    Public Function WatchFileChanged(OwnerGUID As String, f As IO.FileInfo) As Boolean Implements IAddInSystemInfoInterface.WatchFileChanged
        Dim l = SafeEnumerableExtensions.FirstOrDefault(FileWatcher, Function(w)
                                                   Return w.OwnerGUID = OwnerGUID AndAlso
                                                   w.File.FullName = f.FullName
                                               End Function)
        ' An unknown owner or file gives False, the same answer as an unchanged watched file.
        If l Is Nothing Then Return False Else Return l.Changed
    End Function

#End Region

End Class
End Namespace
