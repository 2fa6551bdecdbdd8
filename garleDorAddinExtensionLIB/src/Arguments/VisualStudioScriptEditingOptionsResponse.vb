Namespace Arguments

    ''' <summary>Where the script's Visual Studio project was laid out, and the editor's process.</summary>
    <Serializable()> Public Class VisualStudioScriptEditingOptionsResponse

        Public Property ScriptProjectRootPath As String
        Public Property ZipFileName As String
        Public Property ZipFilePath As String
        Public Property ProjectExtension As String
        Public Property ScriptFileName As String
        Public Property ScriptFilePath As String
        Public Property ScriptFileProjectPath As String
        Public Property ProcessID As Integer

    End Class

End Namespace
