Imports Xunit

Namespace AddinFramework

    Public Class ScriptingHelperTests

        ''' <summary>
        ''' Only the code and its language are set, so each test shows what the helpers do with
        ''' nothing else given.
        ''' </summary>
        Private Shared Function NewScript(Code As String, t As Global.garleDor.Scripting.ScriptBase.EnumScriptingCodeType) As Global.garleDor.Scripting.ScriptMC
            Return New Global.garleDor.Scripting.ScriptMC With {.Code = Code, .CodeType = t}
        End Function

        <Fact>
        Public Sub AConditionScriptInCSharpRunsWithTheInputItIsGiven()
            ' The C# form defines the class and the RunScript entry itself. GetConditionResult
            ' passes 5 as x, and 5 > 3 comes back as ReturnValue True.
            Dim s = NewScript("public class garleDorScript { public static object RunScript(object x) { return (int)x > 3; } }",
                              Global.garleDor.Scripting.ScriptBase.EnumScriptingCodeType.CSharp)
            Dim r = Global.garleDor.Scripting.ScriptingHelper.GetConditionResult(s, Nothing, 5)
            Assert.Empty(r.Errors)
            Assert.Equal(True, r.ReturnValue)
        End Sub

        <Fact>
        Public Sub AScriptBodyRunsAsTheEntryFunction()
            ' A garleDor_Script body runs as the entry function, so a bare return statement yields
            ' 42. This call reports its result in Data, where the condition calls use ReturnValue.
            Dim r = Global.garleDor.Scripting.ScriptingHelper.RunScript(
                NewScript("return 6 * 7;", Global.garleDor.Scripting.ScriptBase.EnumScriptingCodeType.garleDor_Script), Nothing)
            Assert.Empty(r.Errors)
            Assert.Equal(42, r.Data)
        End Sub

        <Fact>
        Public Sub ASyntaxErrorIsReportedWithItsLine()
            Dim s = NewScript("return 6 * ;", Global.garleDor.Scripting.ScriptBase.EnumScriptingCodeType.garleDor_Script)
            Dim r = Global.garleDor.Scripting.ScriptingHelper.GetConditionResultToAddInConnectionMCS(s, Nothing)
            Assert.True(r.HasSyntaxErrors)
            Assert.Contains(r.Errors, Function(e) e.Problem.Contains("Line 1"))
            Assert.Null(r.ReturnValue)
        End Sub

    End Class

End Namespace
