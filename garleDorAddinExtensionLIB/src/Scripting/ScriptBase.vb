Namespace Scripting

    ''' <summary>
    ''' A user's script: its code and language, how it is compiled (debug information, compiler
    ''' version), whether a file on disk feeds it (WatchMode, WatchScriptFile), and the outcome of
    ''' its last run (Errors, HasSyntaxErrors, ReturnValue). A full script holds a class named
    ''' garleDorScript with a function RunScript; a garleDor_Script is just the body of RunScript.
    ''' </summary>
    <Serializable()> Public Class ScriptBase : Inherits Abstracts.BaseAbstract

        Public Enum EnumScriptingCodeType
            Unspecified = 0
            CSharp = 1
            VisualBasic = 2
            ''' <summary>C# statements that form the body of RunScript(garleDor As Object) As Object.</summary>
            garleDor_Script = 3
            vb_net = 4
        End Enum

        Public Enum EnumScriptWatcherMode
            Off = 0
            watchfile = 1
            watchfolder = 2
            watchfolder_recursive = 3
            Dedicated = 4
            [Shared] = 5
        End Enum

        Public Enum EnumCompilerVersion
            [Default] = 0
            v3_5 = 1
            v4_0 = 2
        End Enum

        <NonSerialized()> Private _ReturnValue As Object

        Public Property Code As String
        Public Property CodeType As EnumScriptingCodeType
        Public Property CompilerVersion As EnumCompilerVersion
        Public Property IncludeDebugInformation As Boolean
        Public Property WatchMode As EnumScriptWatcherMode
        Public Property WatchScriptFile As String
        Public Property HasSyntaxErrors As Boolean

        ''' <summary>What the last run returned (not saved).</summary>
        Public Property ReturnValue As Object
            Get
                Return _ReturnValue
            End Get
            Set(value As Object)
                _ReturnValue = value
            End Set
        End Property

        ''' <summary>True when the script's code comes from a watched file while it runs.</summary>
        Public ReadOnly Property WatchesFileWhileExecuting As Boolean
            Get
                Return WatchMode <> EnumScriptWatcherMode.Off AndAlso Not String.IsNullOrEmpty(WatchScriptFile)
            End Get
        End Property

        ''' <summary>True when the script is compiled with debug information.</summary>
        Public ReadOnly Property IsDebugMode As Boolean
            Get
                Return IncludeDebugInformation
            End Get
        End Property

        ''' <summary>True for the Visual Basic code types.</summary>
        Public ReadOnly Property IsVisualBasic As Boolean
            Get
                Return CodeType = EnumScriptingCodeType.VisualBasic OrElse CodeType = EnumScriptingCodeType.vb_net
            End Get
        End Property

        Public Overrides Function IsValid() As Boolean
            Errors.Clear()
            If String.IsNullOrWhiteSpace(Code) Then Errors.Add("Empty Code Part")
            If CodeType = EnumScriptingCodeType.Unspecified Then Errors.Add("No scripting language set.")
            Return Not Errors.HasErrors
        End Function

        ''' <summary>The name of the class a script must hold.</summary>
        Public Shared Function ScriptMainClassTypename() As String
            Return "garleDorScript"
        End Function

        ''' <summary>The name of the function of that class the program runs.</summary>
        Public Shared Function ScriptEntryFunctionName() As String
            Return "RunScript"
        End Function

        ''' <summary>A script of the given language that compiles and runs (it answers True).</summary>
        Public Shared Function GetValidCodeSample(e As EnumScriptingCodeType) As String
            Select Case e
                Case EnumScriptingCodeType.CSharp
                    Return String.Join(vbCrLf, {
                        "public class " & ScriptMainClassTypename(),
                        "{",
                        "    public static object " & ScriptEntryFunctionName() & "(object garleDor)",
                        "    {",
                        "        return true;",
                        "    }",
                        "}"})
                Case EnumScriptingCodeType.VisualBasic, EnumScriptingCodeType.vb_net
                    Return String.Join(vbCrLf, {
                        "Public NotInheritable Class " & ScriptMainClassTypename(),
                        "    Public Shared Function " & ScriptEntryFunctionName() & "(garleDor As Object) As Object",
                        "        Return True",
                        "    End Function",
                        "End Class"})
                Case EnumScriptingCodeType.garleDor_Script
                    Return "return true;"
                Case Else
                    Return String.Empty
            End Select
        End Function

    End Class

End Namespace
