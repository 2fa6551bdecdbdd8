' Dispatches command-line arguments to a method on a fresh CommandLineFunctions instance. The
' first argument names the method, with ">" turned into spaces, and the remaining arguments become
' its parameters. Lookup ignores case and only considers public methods marked with
' CommnadlineMethodAttribute. An unknown name or a failure during invocation is stored in the
' returned CommandLineResult instead of being thrown. With no arguments, Process returns an empty
' result.
Namespace CommandLine.Common
    Public NotInheritable Class CommandHUB
        Private ReadOnly COMMAND_SPLITTER As String = ">"

        Public Enum EnumProcessingBehavior
            End_Program
            Continue_Program_UI
        End Enum

        Public Sub New()


        End Sub
        Public Function Process() As CommandLineResult
            ' Skip(1) drops element 0 of GetCommandLineArgs, which is the executable path.
            Return Process(Environment.GetCommandLineArgs.Skip(1).ToArray)
        End Function

        Public Function Process(arguments As String()) As CommandLineResult
            Dim result As CommandLineResult = New CommandLineResult
            If arguments.Any Then result = ExecuteArguments(arguments)
            Return result
        End Function

        Friend Function ExecuteArguments(arguments As String()) As CommandLineResult
            Dim result As CommandLineResult = New CommandLineResult
            ' For example, "Dump>File" becomes "Dump File" before it is matched against method
            ' names.
            Dim MethodName As String = arguments(0).Replace(COMMAND_SPLITTER, " ")
            Dim CommandLineClass As CommandLineFunctions = New CommandLineFunctions
            Try

                If IsCommand(CommandLineClass, MethodName) Then
                    ' Reflection Invoke requires this count to equal the method's parameter count.
                    ' A mismatch throws, and the Catch below records it.
                    Dim remainingArguments As Object() = arguments.Skip(1).ToList.ToArray
                    Dim x = GetMethodByName(CommandLineClass, MethodName)
                    ' The command's own CommandLineResult replaces the empty one, so any exception
                    ' the command stored itself is kept.
                    result = x.Invoke(CommandLineClass, remainingArguments)
                    result.ProcessingBehavior = GetProcessingBehavior(x)
                Else
                    result.Exception = New Exception($"Command {MethodName} doesn't exist! Use Exe -Help")
                End If
            Catch ex As Exception
                result.Exception = ex
            End Try
            Return result
        End Function

        Friend Shared Function GetMethodByName(x As Object, MethodName As String) As System.Reflection.MethodInfo
            ' Both sides are upper-cased, so "help" and "HELP" both resolve to Help. If several
            ' marked methods share a name, FirstOrDefault takes the first.
            Return x.GetType.GetMethods.FirstOrDefault(Function(o) o.Name.ToUpper = MethodName.ToUpper AndAlso CommandHUB.IsCommandType(o))
        End Function

        Friend Shared Function IsCommand(x As Object, MethodName As String) As Boolean
            Return x.GetType.GetMethods.Any(Function(o) o.Name.ToUpper = MethodName.ToUpper AndAlso CommandHUB.IsCommandType(o))
        End Function

        Friend Shared Function IsCommandType(p As System.Reflection.MethodInfo) As Boolean
            Return Attribute.IsDefined(p, GetType(CommandLine.Attributes.CommnadlineMethodAttribute), True) = True
        End Function

        ''' <summary>
        ''' Both branches return End_Program, so every dispatched command reports End_Program.
        ''' </summary>
        Friend Shared Function GetProcessingBehavior(p As System.Reflection.MethodInfo) As EnumProcessingBehavior
            If Attribute.IsDefined(p, GetType(CommandLine.Attributes.CommnadlineMethodAttribute), True) = True Then
                Return EnumProcessingBehavior.End_Program
            Else
                Return EnumProcessingBehavior.End_Program
            End If
        End Function

    End Class

End Namespace
