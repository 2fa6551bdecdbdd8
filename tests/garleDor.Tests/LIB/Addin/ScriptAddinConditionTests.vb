Imports garleDor.Abstracts
Imports Xunit

Namespace AddinFramework

    ' A condition whose input class lives in an add-in compiled from a script (*.isl.cs), saved and
    ' read back by a program started again (a new AppDomain), before the add-ins are loaded.
    Public Class ScriptAddinConditionTests

        ''' <summary>
        ''' Inheriting MarshalByRefObject lets the test call into the second AppDomain, so LoadInput
        ''' runs there with only what that domain loads.
        ''' </summary>
        Public Class Restarted : Inherits MarshalByRefObject
            Public Function LoadInput(Xml As String) As String
                Dim input = New MarketCondition(XElement.Parse(Xml)).Input
                ' CObj makes Period a late-bound lookup, since this assembly has no compile-time
                ' type for the script class. The result joins the type's full name and the value,
                ' so one string shows that both came back.
                Return input.GetType.FullName & "=" & CStr(CObj(input).Period)
            End Function
        End Class

        <Fact>
        Public Sub AScriptAddinsSavedConditionLoadsAgainAfterARestart()
            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".isl.cs")
            ' The script holds one InputBase subclass with one property, enough to check that a
            ' type and a value survive.
            IO.File.WriteAllText(file, "public class ScriptedInput : garleDor.Addin.InputBase { public int Period { get; set; } }")
            Dim domain As AppDomain = Nothing
            Try
                Dim loaded = Global.garleDor.Scripting.ScriptingHelper.LoadAssemblyFromFile(file)
                Assert.Empty(loaded.Errors)
                Dim input = DirectCast(loaded.Data.CreateInstance("ScriptedInput"), Global.garleDor.Addin.InputBase)
                input.SetPropertyByName(input, "Period", 9)
                Dim xml = New MarketCondition With {.Input = input}.Save().ToString()

                ' The new domain shares this domain's setup information. The XML loaded there must
                ' find the script's input type for the assertion to hold.
                domain = AppDomain.CreateDomain("restarted", Nothing, AppDomain.CurrentDomain.SetupInformation)
                Dim other = DirectCast(domain.CreateInstanceAndUnwrap(GetType(Restarted).Assembly.FullName, GetType(Restarted).FullName), Restarted)
                Assert.Equal("ScriptedInput=9", other.LoadInput(xml))
            Finally
                ' This is guarded because a failure can come before the domain exists.
                If domain IsNot Nothing Then AppDomain.Unload(domain)
                IO.File.Delete(file)
            End Try
        End Sub

    End Class

End Namespace
