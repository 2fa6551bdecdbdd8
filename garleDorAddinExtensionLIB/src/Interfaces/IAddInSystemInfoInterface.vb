Namespace Interfaces

    ''' <summary>
    ''' The system services (folders, watched files, ping) the running program offers add-ins; 008's SystemInfoApplication implements it.
    ''' </summary>
    Public Interface IAddInSystemInfoInterface

        Function GetAddinDllPaths() As Response.GenericResponse(Of List(Of String))
        Function Ping() As Response.BasicResponse
        Function GetApplicationPathFolder(e As Addin.AddInSystemInfoApplication.EnumSubDirectory) As String
        Function GetWatchFileStart(OwnerGUID As String, f As IO.FileInfo) As IOUtil.ScriptFileWatcherReferenence
        Function WatchFileStart(OwnerGUID As String, f As IO.FileInfo) As Response.BasicResponse
        Function WatchFileStop(OwnerGUID As String, f As IO.FileInfo) As Response.BasicResponse
        Function WatchFileExist(OwnerGUID As String, f As IO.FileInfo) As Boolean
        Function WatchFileChanged(OwnerGUID As String, f As IO.FileInfo) As Boolean
    End Interface

End Namespace
