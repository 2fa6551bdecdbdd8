Imports System.CodeDom.Compiler
Imports System.Reflection

Namespace Scripting

    ''' <summary>
    ''' Compiles and runs users' scripts and add-ins written as source, with the framework's CodeDom
    ''' providers (C# and Visual Basic). A script's class garleDorScript and its function RunScript
    ''' are found by name; RunScript receives as many of the given arguments as it has parameters.
    ''' Compiled scripts are kept by their code, so a script that runs again is not compiled again.
    ''' </summary>
    Public NotInheritable Class ScriptingHelper

        Private Shared ReadOnly _Compiled As New Concurrent.ConcurrentDictionary(Of String, Assembly)
        Private Shared ReadOnly _SourceFiles As New Concurrent.ConcurrentDictionary(Of Assembly, String)

        ''' <summary>The program's folder for the compiler's temporary files; the system temp folder when not set.</summary>
        Public Shared Property TempScriptingsDirectory As String

        Private Sub New()
        End Sub

#Region "Compiling"

        ''' <summary>The assembly compiled from the script's code (errors: the compiler's, by line).</summary>
        Public Shared Function GetScriptTypeCompiledAssembly(s As ScriptBase) As Response.GenericResponse(Of Assembly)
            Dim r As New Response.GenericResponse(Of Assembly)
            If s Is Nothing Then
                r.AddError("Null Code object")
                Return r
            End If
            If String.IsNullOrWhiteSpace(s.Code) Then
                r.AddError("Empty Code Part")
                Return r
            End If
            Dim language As String
            Dim source As String = s.Code
            Dim headerLines As Integer = 0
            Select Case s.CodeType
                Case ScriptBase.EnumScriptingCodeType.CSharp
                    language = "CSharp"
                Case ScriptBase.EnumScriptingCodeType.VisualBasic, ScriptBase.EnumScriptingCodeType.vb_net
                    language = "VisualBasic"
                Case ScriptBase.EnumScriptingCodeType.garleDor_Script
                    language = "CSharp"
                    Dim header As String = "using System; using System.Linq; using System.Collections.Generic;" & vbLf &
                        "public class " & ScriptBase.ScriptMainClassTypename() & " { public static object " & ScriptBase.ScriptEntryFunctionName() & "(object garleDor) {" & vbLf
                    headerLines = 2
                    source = header & s.Code & vbLf & "} }"
                Case Else
                    r.AddError("No scripting language set.")
                    Return r
            End Select
            Dim key As String = String.Join("|", language, s.IncludeDebugInformation, s.CompilerVersion, source)
            Dim a As Assembly = Nothing
            If _Compiled.TryGetValue(key, a) Then
                r.Data = a
                Return r
            End If
            r = Compile(language, source, s.IncludeDebugInformation, s.CompilerVersion, headerLines)
            If r.Data IsNot Nothing Then _Compiled.TryAdd(key, r.Data)
            Return r
        End Function

        Private Shared Function Compile(Language As String, Source As String, IncludeDebugInformation As Boolean, Version As ScriptBase.EnumCompilerVersion, HeaderLines As Integer) As Response.GenericResponse(Of Assembly)
            Dim r As New Response.GenericResponse(Of Assembly)
            Dim options As New Dictionary(Of String, String)
            Select Case Version
                Case ScriptBase.EnumCompilerVersion.v3_5
                    options("CompilerVersion") = "v3.5"
                Case ScriptBase.EnumCompilerVersion.v4_0
                    options("CompilerVersion") = "v4.0"
            End Select
            Using provider As CodeDomProvider = If(Language = "CSharp",
                                                   CType(New Microsoft.CSharp.CSharpCodeProvider(options), CodeDomProvider),
                                                   New Microsoft.VisualBasic.VBCodeProvider(options))
                Dim p As New CompilerParameters With {
                    .GenerateInMemory = True,
                    .GenerateExecutable = False,
                    .IncludeDebugInformation = IncludeDebugInformation}
                If Not String.IsNullOrEmpty(TempScriptingsDirectory) Then
                    IO.Directory.CreateDirectory(TempScriptingsDirectory)
                    p.TempFiles = New TempFileCollection(TempScriptingsDirectory, False)
                End If
                p.ReferencedAssemblies.AddRange(GetReferences())
                Dim results As CompilerResults
                Try
                    results = provider.CompileAssemblyFromSource(p, Source)
                Catch ex As Exception
                    r.AddError("The " & Language & " compiler can't run: " & ex.Message)
                    Return r
                End Try
                For Each er As CompilerError In results.Errors
                    If Not er.IsWarning Then
                        r.AddError(String.Format("Error : Line {0} - {1} {2}", Math.Max(1, er.Line - HeaderLines), er.ErrorNumber, er.ErrorText))
                    End If
                Next
                If Not r.Errors.HasErrors Then r.Data = results.CompiledAssembly
            End Using
            Return r
        End Function

        ''' <summary>Every assembly the program has loaded from a file, one per name: a script may use them all.</summary>
        Private Shared Function GetReferences() As String()
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim r As New List(Of String)
            For Each a In AppDomain.CurrentDomain.GetAssemblies()
                Try
                    If a.IsDynamic OrElse String.IsNullOrEmpty(a.Location) Then Continue For
                    If names.Add(a.GetName.Name) Then r.Add(a.Location)
                Catch ex As NotSupportedException
                    ' An assembly without a location (made in memory) can't be referenced.
                End Try
            Next
            Return r.ToArray
        End Function

        ''' <summary>Loads an add-in assembly (*.dll), or compiles an add-in written as source (*.cs, *.vb).</summary>
        Public Shared Function LoadAssemblyFromFile(Path As String) As Response.GenericResponse(Of Assembly)
            Dim r As New Response.GenericResponse(Of Assembly)
            Try
                If String.IsNullOrEmpty(Path) OrElse Not IO.File.Exists(Path) Then
                    r.AddError("File not found: " & Path)
                    Return r
                End If
                Select Case IO.Path.GetExtension(Path).ToLowerInvariant
                    Case ".cs", ".vb"
                        ' The same source gives the same assembly (a saved input found through its file, then the add-in).
                        Dim language = If(IO.Path.GetExtension(Path).ToLowerInvariant = ".cs", "CSharp", "VisualBasic")
                        Dim source = IO.File.ReadAllText(Path)
                        Dim key As String = String.Join("|", language, False, ScriptBase.EnumCompilerVersion.Default, source)
                        If Not _Compiled.TryGetValue(key, r.Data) Then
                            r = Compile(language, source, False, ScriptBase.EnumCompilerVersion.Default, 0)
                            If r.Data Is Nothing Then Return r
                            r.Data = _Compiled.GetOrAdd(key, r.Data)
                        End If
                        _SourceFiles(r.Data) = IO.Path.GetFullPath(Path)
                    Case Else
                        r.Data = Assembly.LoadFrom(Path)
                End Select
            Catch ex As Exception
                r.AddError(ex.Message)
            End Try
            Return r
        End Function

        ''' <summary>The source file an add-in assembly was compiled from, or Nothing for one loaded from a dll.</summary>
        Public Shared Function GetSourceFile(a As Assembly) As String
            Dim f As String = Nothing
            _SourceFiles.TryGetValue(a, f)
            Return f
        End Function

#End Region

#Region "Running"

        ''' <summary>The script's main class (garleDorScript).</summary>
        Public Shared Function GetScriptType(s As ScriptBase) As Response.GenericResponse(Of Object)
            Dim r As New Response.GenericResponse(Of Object)
            Dim m = GetEntry(s)
            If m.Errors.HasErrors Then
                r.Errors.Add(m.Errors)
            Else
                r.Data = m.Data.DeclaringType
            End If
            Return r
        End Function

        ''' <summary>The parameters of the script's RunScript function.</summary>
        Public Shared Function GetParameters(s As ScriptBase) As Response.GenericResponse(Of ParameterInfo())
            Dim r As New Response.GenericResponse(Of ParameterInfo())
            Dim m = GetEntry(s)
            If m.Errors.HasErrors Then
                r.Errors.Add(m.Errors)
            Else
                r.Data = m.Data.GetParameters
            End If
            Return r
        End Function

        Private Shared Function GetEntry(s As ScriptBase) As Response.GenericResponse(Of MethodInfo)
            Dim r As New Response.GenericResponse(Of MethodInfo)
            Dim a = GetScriptTypeCompiledAssembly(s)
            If a.Errors.HasErrors Then
                r.Errors.Add(a.Errors)
                Return r
            End If
            Dim t = a.Data.GetTypes.FirstOrDefault(Function(x) x.Name = ScriptBase.ScriptMainClassTypename())
            If t Is Nothing Then
                r.AddError("The script has no class named " & ScriptBase.ScriptMainClassTypename() & ".")
                Return r
            End If
            r.Data = t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance).FirstOrDefault(Function(x) x.Name = ScriptBase.ScriptEntryFunctionName())
            If r.Data Is Nothing Then r.AddError("The class " & t.Name & " has no public function " & ScriptBase.ScriptEntryFunctionName() & ".")
            Return r
        End Function

        ''' <summary>
        ''' Compiles the script and runs its RunScript function with the first arguments (as many as
        ''' it takes; missing ones get their default). Data is what it returned.
        ''' </summary>
        Public Shared Function RunScript(s As ScriptBase, Arguments As Object()) As Response.GenericResponse(Of Object)
            Dim r As New Response.GenericResponse(Of Object)
            Dim m = GetEntry(s)
            If m.Errors.HasErrors Then
                r.Errors.Add(m.Errors)
                Return r
            End If
            Dim ps = m.Data.GetParameters
            Dim values(ps.Length - 1) As Object
            For i As Integer = 0 To ps.Length - 1
                If Arguments IsNot Nothing AndAlso i < Arguments.Length Then
                    values(i) = Arguments(i)
                ElseIf ps(i).IsOptional Then
                    values(i) = ps(i).DefaultValue
                End If
            Next
            Try
                Dim target As Object = If(m.Data.IsStatic, Nothing, Activator.CreateInstance(m.Data.DeclaringType))
                r.Data = m.Data.Invoke(target, values)
            Catch ex As TargetInvocationException
                r.AddError("Script error: " & If(ex.InnerException, ex).Message)
            Catch ex As Exception
                r.AddError("Script error: " & ex.Message)
            End Try
            Return r
        End Function

        ''' <summary>
        ''' Runs a condition script with the given input object (a script add-in's own input), or with
        ''' a connection to the program when there is none; the outcome is written to the script.
        ''' </summary>
        Public Shared Function GetConditionResult(s As ScriptBase, e As Addin.InputBase, Input As Object) As ScriptBase
            Return Run(s, If(Input, ToConnection(e)))
        End Function

        ''' <summary>Runs a condition script with a condition connection to the program made from the input's connection.</summary>
        Public Shared Function GetConditionResultToAddInConnectionMCS(s As ScriptBase, e As Addin.InputBase) As ScriptBase
            Return Run(s, ToConnection(e))
        End Function

        Private Shared Function ToConnection(e As Addin.InputBase) As Addin.AddInConnectionMCS
            Dim c As Addin.AddInConnection = If(e Is Nothing, Nothing, e.garleDor)
            If TypeOf c Is Addin.AddInConnectionMCS Then Return CType(c, Addin.AddInConnectionMCS)
            Return New Addin.AddInConnectionMCS(If(c Is Nothing, Nothing, c.Master))
        End Function

        Private Shared Function Run(s As ScriptBase, Argument As Object) As ScriptBase
            If s Is Nothing Then
                s = New ScriptBase
                s.HasSyntaxErrors = True
                s.Errors.Add("Null Code object")
                Return s
            End If
            s.Errors.Clear()
            s.ReturnValue = Nothing
            Dim compiled = GetScriptTypeCompiledAssembly(s)
            s.HasSyntaxErrors = compiled.Errors.HasErrors
            Dim r = RunScript(s, {Argument})
            If r.Errors.HasErrors Then
                s.Errors.Add(r.Errors)
            Else
                s.ReturnValue = r.Data
            End If
            Return s
        End Function

        ''' <summary>Readies code read from a script file: without a byte-order mark, with Windows line ends.</summary>
        Public Shared Function ReplaceCodeHelpers(Code As String) As String
            If Code Is Nothing Then Return Nothing
            Return Code.TrimStart(ChrW(&HFEFF)).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
        End Function

#End Region

    End Class

End Namespace
