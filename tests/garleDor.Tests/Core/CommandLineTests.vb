Imports garleDor.CommandLine.Common
Imports Xunit

' The command line (Application_Startup hands its arguments to CommandHUB, which runs the marked
' CommandLineFunctions methods).
Public Class CommandLineTests
    <Fact>
    Public Sub HelpListsTheCommandsByGroup()
        Dim text As New IO.StringWriter, was = Console.Out
        ' Help writes to the console, so output goes to a StringWriter, and the Finally puts the
        ' old writer back even if Process throws.
        Console.SetOut(text)
        Dim r As CommandLineResult
        Try
            r = New CommandHUB().Process({"help"})
        Finally
            Console.SetOut(was)
        End Try
        Assert.Null(r.Exception)
        Dim s = text.ToString
        Assert.Contains("[ System & Deployment ]", s)
        Assert.Contains("DumpVersionFile  - Writes the current version info to system xml file.", s)
        ' The syntax lines are matched word for word, spelling included.
        Assert.Contains("Syntax - .EXE DumperVersionFile2 t p", s)
        Assert.Contains("Syntax - .EXE Help", s)
    End Sub

    <Fact>
    Public Sub AnUnknownCommandComesBackInTheResult()
        Dim r = New CommandHUB().Process({"NoSuchCommand"})
        ' An unknown command doesn't throw: the error comes back in the result, with End_Program
        ' as the behaviour.
        Assert.Equal("Command NoSuchCommand doesn't exist! Use Exe -Help", r.Exception.Message)
        Assert.Equal(CommandHUB.EnumProcessingBehavior.End_Program, r.ProcessingBehavior)
    End Sub

    <Fact>
    Public Sub DumpVersionFileWritesTheVersionXml()
        Dim exe = GetType(CommandHUB).Assembly
        ' The program builds the path with "\", which stays part of the file name on Linux.
        Dim path = IO.Path.GetDirectoryName(exe.Location) & "\garleDorVersion_WPF.XML"
        ' The command writes its XML file next to the assembly holding CommandHUB, at the path
        ' built above.
        Dim r = New CommandHUB().Process({"DumpVersionFile"})
        Assert.Null(r.Exception)
        Dim text = IO.File.ReadAllText(path)
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8"" ?>", text)
        ' The file must carry the version of that same assembly.
        Assert.Contains(exe.GetName.Version.ToString, text)
        Assert.Contains("6359abd6-a8cf-422a-9776-8b673b852e36", text)
    End Sub
End Class
