Namespace Addin

    ''' <summary>
    ''' Watches the file an add-in was loaded from (a *.isl.dll, *.isl.cs or *.isl.vb). When the file
    ''' changes it is loaded again and a fresh instance of the add-in's class becomes the add-in's
    ''' LoadedAddinState, which the host then hands out instead of the old instance.
    ''' </summary>
    Public Class AddinFromFileHelper : Implements IDisposable

        Private ReadOnly _Addin As Interfaces.IAddinFromFileWithUpdate
        Private WithEvents _Watcher As IO.FileSystemWatcher

        Public Sub New(Addin As Interfaces.IAddinFromFileWithUpdate, Path As String)
            _Addin = Addin
            Me.Path = Path
            Dim f As New IO.FileInfo(Path)
            If f.Directory IsNot Nothing AndAlso f.Directory.Exists Then
                _Watcher = New IO.FileSystemWatcher(f.DirectoryName, f.Name) With {
                    .NotifyFilter = IO.NotifyFilters.LastWrite Or IO.NotifyFilters.Size,
                    .EnableRaisingEvents = True}
            End If
        End Sub

        Public ReadOnly Property Path As String

        ''' <summary>Loads the file again; the errors of the load, none when the new instance is in place.</summary>
        Public Function Reload() As Abstracts.Errors
            Dim r As New Abstracts.Errors
            Dim loaded = Scripting.ScriptingHelper.LoadAssemblyFromFile(Path)
            If loaded.Errors.HasErrors Then
                r.Add(loaded.Errors)
                Return r
            End If
            Dim instance = loaded.Data.CreateInstance(_Addin.GetType.FullName, True)
            If instance Is Nothing Then
                r.Add("The changed file no longer holds " & _Addin.GetType.FullName & ".")
            Else
                _Addin.LoadedAddinState = instance
            End If
            Return r
        End Function

        Private Sub _Watcher_Changed(sender As Object, e As IO.FileSystemEventArgs) Handles _Watcher.Changed
            Reload()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Watcher IsNot Nothing Then
                _Watcher.EnableRaisingEvents = False
                _Watcher.Dispose()
                _Watcher = Nothing
            End If
        End Sub

    End Class

End Namespace
