' Writes exception details to text files in a DEBUGINFO folder beside the executing assembly and
' can empty and remove that folder. GetDebugFolder creates the folder on demand, so every dump
' method can call it without checking first. Full dumps walk the whole inner-exception chain and
' get unique timestamped names; direct dumps keep only the top exception under a fixed title-based
' name.
Imports System.IO
Imports System.Reflection

Namespace Abstracts
<Serializable> _
Public NotInheritable Class DebugMessage
    Inherits BaseAbstract

    Public Sub New()
        Created = Now
    End Sub

    Public Property Title As String
    Public Property Message As String
    Public Property Created As DateTime

    Public Shared Function GetDebugFolder() As String
        Dim mPath = (New System.IO.FileInfo(Assembly.GetExecutingAssembly().Location)).Directory.FullName

        mPath = mPath & "\DEBUGINFO\"
        ' Collapses a doubled separator: a root directory "C:\" plus "\DEBUGINFO\" gives
        ' "C:\\DEBUGINFO\", reduced to "C:\DEBUGINFO\".
        mPath = mPath.Replace("\\", "\")
        If Not System.IO.Directory.Exists(mPath) Then System.IO.Directory.CreateDirectory(mPath)
        Return mPath
    End Function

    Public Shared Sub CleanDebugFolder()
        Try
            ' GetDebugFolder recreates the folder if absent, so the delete below always has a
            ' target.
            Dim mPath = GetDebugFolder()
            If System.IO.Directory.GetFiles(mPath).Count > 0 Then
                For Each mFile In System.IO.Directory.GetFiles(mPath)
                    System.IO.File.Delete(mFile)
                Next
            End If
            ' Non-recursive delete; any failure, such as a subfolder, is silently ignored.
            System.IO.Directory.Delete(mPath)
        Catch

        End Try
    End Sub

    Public Shared Function GetFullErrorStack(ByVal e As Exception) As String
        If (e Is Nothing) Then Return Nothing
        Dim sErrors = e.Message & vbCrLf & vbCrLf & e.StackTrace
        If e.InnerException IsNot Nothing Then
            ' Recursion appends each inner exception after four line breaks, down to the
            ' innermost.
            sErrors = sErrors & vbCrLf & vbCrLf & vbCrLf & vbCrLf & GetFullErrorStack(e.InnerException)
        End If
        Return sErrors
    End Function

    Public Shared Sub DumpDebugInformation(ByVal e As Exception, Optional ByVal Tag As String = "errors")

        If (e Is Nothing) Then Return
        Dim sPath = GetDebugFolder()
        ' Ticks makes each file name distinct, so repeated dumps do not overwrite each other.
        Dim sFile = sPath & "DEBUG_" & Tag & "_" & Now.Ticks & "_ERRORS.txt"
        Dim sErrors = GetFullErrorStack(e)
        System.IO.File.WriteAllText(sFile, sErrors)
    End Sub

    Public Shared Sub DumpDebugInformationDirect(ByVal e As Exception, ByVal Title As String)

        If (e Is Nothing) Then Return
        Dim sPath = GetDebugFolder()
        ' The name depends only on Title, so a later dump with the same title overwrites the file.
        Dim sFile = sPath & "DEBUG_" & Title & "_ERRORS.txt"
        Dim sErrors = e.Message & vbCrLf & vbCrLf & e.StackTrace
        System.IO.File.WriteAllText(sFile, sErrors)
    End Sub


End Class
End Namespace
