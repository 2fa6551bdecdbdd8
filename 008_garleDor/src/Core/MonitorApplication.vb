' Keeps two in-memory, size-capped collections keyed by unique key: log events and benchmarks.
' Repeated keys update the stored entry instead of adding a new one. Both collections are created
' lazily and shared by the logging, benchmark, query, clear and report members. They are read back
' as GenericResponse lists and as a system-state report that also counts the master's data pools.
' When the master raises its log-off event, the logs can be written to an XML file, with older
' files in that folder rotated out first.
Imports System.Xml.Linq
Imports garleDor.Interfaces
Imports garleDor.Abstracts

Imports garleDor.Core
Imports garleDor.Response

Namespace Core
    <Serializable()>
    Public NotInheritable Class MonitorApplication
        Inherits BaseApplication
        Implements IAddInMonitorInterface

#Region "Properties"

        ''' <summary>
        ''' Declared WithEvents so the Handles clause on Master_OnLogOffANdUnlockSession can attach
        ''' to the master's log-off event.
        ''' </summary>
        Private WithEvents _Master As MasterApplication
        Public Property LoggingEnabled As Boolean = True
        ''' <summary>
        ''' Caps LogItems. Zero or a negative value turns the cap off, because LogEvent only trims
        ''' when the value is greater than zero.
        ''' </summary>
        Public Property LoggingMaxDepth As Integer = 100000

        Public Property BenchmarkingEnabled As Boolean = True
        Public Property BenchmarkMaxDepth As Integer = 100000

        Private _BenchmarkItems As Dictionary(Of String, Benchmark)
        Public ReadOnly Property BenchmarkItems As Dictionary(Of String, Benchmark)
            Get
                ' Created on first access, so the property never returns Nothing. ClearBenchmarks
                ' empties this same instance rather than replacing it.
                If _BenchmarkItems Is Nothing Then _BenchmarkItems = New Dictionary(Of String, Benchmark)
                Return _BenchmarkItems
            End Get
        End Property


        Private _LogItems As Dictionary(Of String, Abstracts.LogEvent)
        Public ReadOnly Property LogItems As Dictionary(Of String, Abstracts.LogEvent)
            Get
                If _LogItems Is Nothing Then _LogItems = New Dictionary(Of String, Abstracts.LogEvent)
                Return _LogItems
            End Get
        End Property

#End Region

        Public Sub New(ByVal e As MasterApplication)
            MyBase.New(e)
            Me._Master = e
        End Sub

#Region "Monitor Appplication Method "

        Public Sub LogEvent(ByVal e As Abstracts.LogEvent) Implements IAddInMonitorInterface.LogEvent

            If Me.LoggingEnabled = True Then

                ' Any exception while storing the event is caught and dropped, so logging never
                ' raises to the caller.
                Try

                    'Remove the first one if we are full
                    If Me.LoggingMaxDepth > 0 Then
                        ' Trimming is checked before the duplicate-key test. With a cap of 3 and
                        ' keys A, B, C, logging B again removes A and then replaces B, leaving 2
                        ' items.
                        If Me.LogItems.Count >= Me.LoggingMaxDepth Then RemoveOldest(Me.LogItems)
                    End If

                    Dim tmpLogEvent As Abstracts.LogEvent = Nothing
                    ' For a key already present, the stored count is copied onto the new event
                    ' before the old entry is removed. The new event then replaces it: a first log
                    ' of a key gives LogCount 1, and a second gives 2.
                    If Me.LogItems.ContainsKey(e.UniqueKey) Then
                        tmpLogEvent = Me.LogItems(e.UniqueKey)
                        e.LogCount = tmpLogEvent.LogCount
                        Me.LogItems.Remove(e.UniqueKey)
                    End If

                    e.LogCount += 1
                    Me.LogItems.Add(e.UniqueKey, e)

                Catch ex As Exception

                End Try

            End If

        End Sub


        ''' <summary>
        ''' Removes the oldest entry and rebuilds the rest in order, so that Keys.First stays the oldest
        ''' (a Dictionary fills a removed entry's slot with the next one added).
        ''' </summary>
        Private Shared Sub RemoveOldest(Of T)(Items As Dictionary(Of String, T))
            Items.Remove(Items.Keys.First)
            ' The pairs are copied to a list before Clear so they can be re-added in their current
            ' enumeration order.
            Dim Kept = Items.ToList
            Items.Clear()
            Kept.ForEach(Sub(p) Items.Add(p.Key, p.Value))
        End Sub

        Public Sub StartBenchmark(ByVal e As Benchmark) Implements IAddInMonitorInterface.StartBenchmark

            If Me.BenchmarkingEnabled = True Then

                'Remove the first one if we are full
                If Me.BenchmarkMaxDepth > 0 Then
                    ' Uses the same trimming rule as LogEvent. The oldest benchmark is dropped
                    ' even when the incoming key already exists.
                    If Me.BenchmarkItems.Count >= Me.BenchmarkMaxDepth Then RemoveOldest(Me.BenchmarkItems)
                End If

                ' For a known key, the stored Benchmark is restarted and the passed instance is
                ' discarded. Any state kept by the stored object carries over.
                If Me.BenchmarkItems.ContainsKey(e.UniqueKey) = True Then
                    e = Me.BenchmarkItems(e.UniqueKey)
                Else
                    Me.BenchmarkItems.Add(e.UniqueKey, e)
                End If

                e.Start()

            End If

        End Sub


        Public Function GetBenchmarks() As GenericResponse(Of List(Of Benchmark))

            Dim FinalResponse As New GenericResponse(Of List(Of Benchmark))
            ' Data is never Nothing: an empty collection gives an empty list, and a failure is
            ' recorded through AddError rather than thrown.
            FinalResponse.Data = New List(Of Benchmark)

            Try

                If Me.BenchmarkItems.Count > 0 Then
                    FinalResponse.Data = Me.BenchmarkItems.Select(Function(b) b.Value).ToList
                End If

            Catch ex As Exception
                FinalResponse.AddError(ex)
            End Try

            Return FinalResponse

        End Function


        Public Function GetLAllLogEvents() As GenericResponse(Of List(Of Abstracts.LogEvent))
            Return GetLogEvents(New Abstracts.RangeOfItemsRequest With {.SelectionType = RangeOfItemsRequest.EnumType.All})
        End Function

        Public Function GetLogEvents(q As RangeOfItemsRequest) As GenericResponse(Of List(Of Abstracts.LogEvent))

            Dim FinalResponse As New GenericResponse(Of List(Of Abstracts.LogEvent))
            FinalResponse.Data = New List(Of Abstracts.LogEvent)

            Try

                If Me.LogItems.Count > 0 Then
                    ' MaxItems of 0 means every item. The caller's request object is changed in
                    ' place.
                    If q.MaxItems = 0 Then q.MaxItems = Me.LogItems.Count
                    Select Case q.SelectionType
                        Case RangeOfItemsRequest.EnumType.First
                            ' "First" follows the dictionary's enumeration order, which
                            ' RemoveOldest keeps with the oldest entry at the front.
                            FinalResponse.Data = Me.LogItems.Take(q.MaxItems).Select(Function(b) b.Value).ToList
                        Case RangeOfItemsRequest.EnumType.Last
                            ' With 10 items and MaxItems 3, this skips 7 and takes 3, giving the
                            ' last three. If MaxItems exceeds the count, the negative skip skips
                            ' nothing and all items are returned.
                            FinalResponse.Data = Me.LogItems.Skip(Me.LogItems.Count - q.MaxItems).Take(q.MaxItems).Select(Function(b) b.Value).ToList
                        Case RangeOfItemsRequest.EnumType.All
                            FinalResponse.Data = Me.LogItems.Select(Function(b) b.Value).ToList
                    End Select
                End If

            Catch ex As Exception
                FinalResponse.AddError(ex)
            End Try

            Return FinalResponse

        End Function


        Public Sub ClearBenchmarks() Implements IAddInMonitorInterface.ClearBenchmarks
            Me.BenchmarkItems.Clear()
        End Sub


        Public Sub ClearLogEvents() Implements IAddInMonitorInterface.ClearLogEvents
            Me.LogItems.Clear()
        End Sub


        Public Function GetSystemStateSummary() As GenericResponse(Of SystemStateReport) Implements IAddInMonitorInterface.GetSystemStateSummary

            Dim Report As New GenericResponse(Of SystemStateReport)

            ' Builds a root report holding the Monitor, SystemInfo, Data and Order reports. There
            ' is no Try block here, so a failure in any of them reaches the caller.
            Report.Data = New SystemStateReport("Root")
            Report.Data.Add(Me.Master.Applications.Monitor.GetSystemStateReport)
            Report.Data.Add(Me.Master.Applications.SystemInfo.GetSystemStateReport)
            Report.Data.Add(Me.Master.Applications.Data.GetSystemStateReport)
            Report.Data.Add(Me.Master.Applications.Order.GetSystemStateReport)

            Return Report

        End Function


        Public Overrides Function IHaveSystemStateReport() As Boolean
            Return True
        End Function

        Public Overrides Function GetSystemStateReport() As SystemStateReport

            Dim Report As New SystemStateReport("Monitor")

            Try

                Dim Benchmarks = Me.GetBenchmarks()
                Report.Add(New SystemStateReportItem("Benchmarks"))
                ' Items.Last is the section just added, so each section must be added before its
                ' child rows are attached.
                Report.Items.Last.Add(New SystemStateReportItem("Total", Benchmarks.Data.Count))

                Dim BenchmarkForEach As New SystemStateReportItem("Full Benchmark Report")
                Benchmarks.Data.ForEach(Sub(c) BenchmarkForEach.Add(c.GetSystemStateReportItem))
                Report.Items.Last.Add(BenchmarkForEach)


                ''Logs
                Dim LogGInfo = Me.GetLogEvents(New RangeOfItemsRequest)
                Report.Add(New SystemStateReportItem("Logs"))
                Report.Items.Last.Add(New SystemStateReportItem("Total", LogGInfo.Data.Count))

                Dim BLogInfoEach As New SystemStateReportItem("Full Event Log Report")
                LogGInfo.Data.ForEach(Sub(c) BLogInfoEach.Add(c.GetSystemStateReportItem))
                Report.Items.Last.Add(BLogInfoEach)


                ' Adds one section per data pool with its item count, then one per account within
                ' each typed pool.
                For Each DataPool In Me.Master.DataManager.Pools
                    Report.Add(New SystemStateReportItem(DataPool.Key.ToString))
                    Report.Items.Last.Add(New SystemStateReportItem("Total", DataPool.Value.Items.Count))
                Next

                For Each DataPoolbyType In Me.Master.DataManager.PoolsByAccountByTypeAll
                    For Each DataPool In DataPoolbyType.Value
                        Report.Add(New SystemStateReportItem(String.Format("Data Pool {0} ACCT {1} ", DataPoolbyType.Key.ToString, DataPool.Key)))
                        Report.Items.Last.Add(New SystemStateReportItem("Total", DataPool.Value.Items.Count))
                    Next
                Next


            Catch ex As Exception

                ' These two entries are the first and last errors read below, as long as the new
                ' report started with no errors.
                Report.Errors.Add("Unable to report state. This is most likely due to data collections changing while we gathered report. Please try again")
                Report.Errors.Add(ex)

                Report.Add(New SystemStateReportItem("Errors"))
                Report.Items.Last.Add(New SystemStateReportItem("Problem", Report.Errors.First.Problem))
                Report.Items.Last.Add(New SystemStateReportItem("Problem", Report.Errors.Last.Problem))

            End Try

            Return Report

        End Function

        ''' <summary>
        '''  This takes a string and does a benchmark.Start
        ''' </summary>
        Public Sub StartBenchmarkSimple(ByVal UniqueKey As String) Implements IAddInMonitorInterface.StartBenchmarkSimple
            If Me.BenchmarkingEnabled = True Then
                ' Always builds a new Benchmark for the key. StartBenchmark discards it if that
                ' key is already stored and restarts the stored one.
                Me.StartBenchmark(New Benchmark(UniqueKey))
            End If
        End Sub

        Public Sub StopBenchmark(ByVal UniqueKey As String) Implements IAddInMonitorInterface.StopBenchmark
            If Me.BenchmarkingEnabled = True Then
                ' Keys never started are ignored without error.
                If Me.BenchmarkItems.ContainsKey(UniqueKey) Then
                    Me.BenchmarkItems(UniqueKey).Stop()
                End If
            End If
        End Sub

        Public Sub StopAllBenchmarks() Implements IAddInMonitorInterface.StopAllBenchmarks
            If Me.BenchmarkingEnabled = True Then
                ' The pairs are copied to a list first, so Stop runs over a snapshot of the
                ' dictionary.
                Dim MyBenchmarks = Me.BenchmarkItems.ToList
                MyBenchmarks.ForEach(Sub(b) b.Value.Stop())
            End If
        End Sub

        Public Sub SaveLogOnExitPerPreference()

            Try

                If Me.Master.Applications.Config.Monitoring.Auto_Save_Logs_On_Exit = True Then

                    Dim Response = Me.GetLAllLogEvents()
                    ' The root element comes from a LogEvent, and each stored event's Save output
                    ' is appended beneath it.
                    Dim LogSave As XElement = New Abstracts.LogEvent(Abstracts.LogEvent.EnumLogType.Main, "Root").Save

                    Response.Data.ForEach(Sub(p) LogSave.Add(p.Save))
                    ' The namespace prefix is removed from the XML text, for example from type
                    ' names written into it.
                    Dim XmlString = LogSave.ToString.Replace("garleDor.Abstracts.", "")
                    ' Date parts are not zero-padded, and the name stops at the minute. Two saves
                    ' within the same minute therefore use the same file name.
                    Dim FileName As String = String.Format("garleDor Event Log {0} {1} {2} {3} {4}", Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute) & ".xml"
                    Dim FolderPath As String = Me.Master.Applications.IO.GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.EventLogs)

                    'Rotate out log deletes
                    Dim FileCount = IO.Directory.GetFiles(FolderPath).Count
                    ' Every file in the folder is counted, not only XML files. The count is taken
                    ' before the new file is saved, so after the save the folder can hold
                    ' Logs_to_Retain + 1 files.
                    If FileCount > Me.Master.Applications.Config.Monitoring.Logs_to_Retain Then
                        Dim MaxLogsToRetain As Integer = Me.Master.Applications.Config.Monitoring.Logs_to_Retain
                        Dim loop1 As Integer = 0
                        While True

                            ' Deletes the oldest file by creation time until the count is within
                            ' the limit, running at most MaxLogsToRetain + 1 times. With a limit
                            ' of 2 and 10 files, it deletes 3 files and stops with 7 left.
                            If FileCount <= MaxLogsToRetain OrElse loop1 > MaxLogsToRetain Then Exit While
                            Dim OldestFIle As String = (From file In IO.Directory.GetFiles(FolderPath)
                                                        Order By New IO.FileInfo(file).CreationTime Ascending).FirstOrDefault
                            If IO.File.Exists(OldestFIle) = True Then IO.File.Delete(OldestFIle)
                            FileCount -= 1
                            loop1 += 1

                        End While

                    End If


                    ' The new log is saved only after rotation, into the same EventLogs
                    ' subdirectory. Any failure in this method is swallowed.
                    Me.Master.Applications.IO.SaveStore(FileName, Addin.AddInSystemInfoApplication.EnumSubDirectory.EventLogs, XmlString)

                End If

            Catch ex As Exception

            End Try


        End Sub


        ''' <summary>
        ''' Writes the event log when the master raises OnLogOffANdUnlockSession, if the
        ''' configuration enables it.
        ''' </summary>
        Private Sub Master_OnLogOffANdUnlockSession() Handles _Master.OnLogOffANdUnlockSession
            Me.SaveLogOnExitPerPreference()
        End Sub


        Public Sub LogNotification(e As Addin.NotificationOutputItem) Implements IAddInMonitorInterface.LogNotification
            ' Wraps the notification's title, message, source and GUID in a Comprehensive log
            ' event tagged "Notification". It then goes through LogEvent, so the enable flag and
            ' cap apply.
            Me.LogEvent(New Abstracts.LogEvent(e.Title, e.Message, "Notification", e.Source, Abstracts.LogEvent.EnumRecordStyle.Comprehensive, e.ItemGUID))
        End Sub


        Public Function SubscribeToEvents() As GenericResponse(Of Boolean) Implements IAddInMonitorInterface.SubscribeToEvents
            ' Subscription is handled by the Linx host, and its response is returned unchanged.
            Return Me.Master.Applications.Linx.Host.SubscribeToEvents
        End Function

        Public Function UnSubscribeToEvents() As GenericResponse(Of Boolean) Implements IAddInMonitorInterface.UnSubscribeToEvents
            Return Me.Master.Applications.Linx.Host.UnSubscribeToEvents
        End Function

#End Region

    End Class
End Namespace
