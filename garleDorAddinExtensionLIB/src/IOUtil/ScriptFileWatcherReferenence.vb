Namespace IOUtil

    ''' <summary>
    ''' A script file watched for one owner (a script add-in): the file's text (Code) and when it
    ''' last changed. A change on disk marks it Changed and reads the text again.
    ''' </summary>
    Public Class ScriptFileWatcherReferenence

        Private WithEvents _Watcher As IO.FileSystemWatcher

        Public Sub New()
        End Sub

        Public Sub New(OwnerGUID As String, f As IO.FileInfo)
            Me.OwnerGUID = OwnerGUID
            Me.File = f
            Try
                If f Is Nothing OrElse Not f.Exists Then
                    Errors.Add("The script file doesn't exist.")
                    Return
                End If
                LoadScript()
                _Watcher = New IO.FileSystemWatcher(f.DirectoryName, f.Name) With {
                    .NotifyFilter = IO.NotifyFilters.LastWrite Or IO.NotifyFilters.Size,
                    .EnableRaisingEvents = True}
            Catch ex As Exception
                Errors.Add(ex)
            End Try
        End Sub

        Public Property OwnerGUID As String
        Public Property File As IO.FileInfo
        Public Property Code As String
        Public Property LastChanged As Date
        Public Property Changed As Boolean
        Public Property Errors As New Abstracts.Errors

        ''' <summary>True when this watcher is the owner's watcher of the file.</summary>
        Public Function IsTheSame(OwnerGUID As String, f As IO.FileInfo) As Boolean
            Return Me.OwnerGUID = OwnerGUID AndAlso File IsNot Nothing AndAlso f IsNot Nothing AndAlso String.Equals(File.FullName, f.FullName, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Reads the file's text (shared, so an editor may keep it open) and its change time.</summary>
        Public Sub LoadScript()
            File.Refresh()
            Using fs As New IO.FileStream(File.FullName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite),
                  sr As New IO.StreamReader(fs)
                Code = Scripting.ScriptingHelper.ReplaceCodeHelpers(sr.ReadToEnd)
            End Using
            LastChanged = File.LastWriteTime
        End Sub

        Public Sub DisconnectWatcher()
            If _Watcher Is Nothing Then Return
            _Watcher.EnableRaisingEvents = False
            _Watcher.Dispose()
            _Watcher = Nothing
        End Sub

        Private Sub _Watcher_Changed(sender As Object, e As IO.FileSystemEventArgs) Handles _Watcher.Changed
            Try
                LoadScript()
                Changed = True
            Catch ex As IO.IOException
                ' The editor still writes the file; the next change event reads it.
            End Try
        End Sub

    End Class

End Namespace
