' Holds the commands that CommandHUB can dispatch. Each is a public method marked
' CommnadlineMethod and described by a DataAnnotations Display attribute. Help reads those
' attributes by reflection to print a grouped, ordered listing, and GetHelp formats each entry.
' DumpVersionFile writes version XML beside the executing assembly. Every command returns a
' CommandLineResult and stores exceptions in it instead of throwing them.
Imports System.ComponentModel.DataAnnotations

Namespace CommandLine.Common
Public NotInheritable Class CommandLineFunctions
    ''' <summary>
    ''' Dispatch through CommandHUB must supply exactly two further arguments, matching t and p, or
    ''' invocation fails.
    ''' </summary>
    <CommandLine.Attributes.CommnadlineMethod>
    <Display(GroupName:="System & Deployment", Description:="Writes the current version info to system xml file 2.")>
    Public Function DumperVersionFile2(t As String, p As String) As CommandLineResult
        Dim res As New CommandLineResult
        Return res
    End Function

    <CommandLine.Attributes.CommnadlineMethod>
    <Display(GroupName:="System & Deployment", Description:="Writes the current version info to system xml file.")>
    Public Function DumpVersionFile() As CommandLineResult
        Dim res As New CommandLineResult
        Try
            Dim x = System.Reflection.Assembly.GetExecutingAssembly()
            ' The file sits in the directory of the executing assembly and is joined with a
            ' backslash.
            Dim fqpath = New System.IO.FileInfo(x.Location).Directory.FullName & "\garleDorVersion_WPF.XML"
            ' The XML declaration comes first, and vi.Save's text is appended on the next line.
            Dim fileText = $"<?xml version=""1.0"" encoding=""utf-8"" ?>"
            Dim vi As garleDor.Abstracts.VersionInfo = New garleDor.Abstracts.VersionInfo
            ' Only Version comes from the assembly; every other field is a fixed string.
            vi.Version = x.GetName.Version.ToString
            vi.EngineVersion = "3.0.0"
            vi.ForceUpdate = "False"
            vi.Description = "Intraday Chart, Options Updates, Robot Improvements"
            vi.MarkedForRemoval = "False"
            vi.ItemGUID = "6359abd6-a8cf-422a-9776-8b673b852e36"
            vi.IsDirty = "False"
            fileText &= vbCrLf & vi.Save.ToString
            ' Any previous file at fqpath is removed before the new text is written.
            If System.IO.File.Exists(fqpath) Then System.IO.File.Delete(fqpath)
            System.IO.File.WriteAllText(fqpath, fileText)
        Catch ex As Exception
            ' Path, delete and write failures all end up here instead of propagating.
            res.Exception = ex
        End Try

        Return res
    End Function

    <CommandLine.Attributes.CommnadlineMethod>
    <Display(Order:=-99)>
    Public Function Help() As CommandLineResult
        ' One variable is shared by both lambdas, and each lambda reassigns it before reading it.
        Dim da As DisplayAttribute
        Dim res As New CommandLineResult
        ' Methods are filtered to marked commands, sorted by Display Order (missing counts as 0),
        ' and grouped by GroupName (missing becomes "-"). GroupBy keeps first-appearance order, so
        ' Help at -99 puts group "-" first, and the two order-0 version commands then form "System
        ' & Deployment".
        Dim m = Me.GetType().GetMethods()
        m.Where(Function(mi As System.Reflection.MethodInfo) CommandHUB.IsCommandType(mi)).OrderBy(
            Function(mi)
                da = DirectCast(System.Attribute.GetCustomAttribute(mi, GetType(DisplayAttribute), True), DisplayAttribute)
                ' Reading DisplayAttribute.Order when it was never set throws, so GetOrder is
                ' checked first.
                Return If(da IsNot Nothing AndAlso da.GetOrder.HasValue, da.Order, 0)
            End Function).GroupBy(Of String)(
            Function(mi)
                da = DirectCast(System.Attribute.GetCustomAttribute(mi, GetType(DisplayAttribute), True), DisplayAttribute)
                Return If(da IsNot Nothing AndAlso da.GroupName IsNot Nothing, da.GroupName, "-")
            End Function).ToList.ForEach(
            Sub(p)
                ' Each group is printed after two blank lines as a bracketed header, and each
                ' entry is followed by a blank line.
                Console.WriteLine()
                Console.WriteLine()
                Console.WriteLine("[ " & p.Key & " ]")
                Console.WriteLine()
                For Each mi In p
                    Console.WriteLine(GetHelp(mi))
                    Console.WriteLine()
                Next
            End Sub)

        Return res
    End Function

    Private Function GetHelp(method As System.Reflection.MethodInfo) As String
        Dim sb As New System.Text.StringBuilder
        ' Example for DumperVersionFile2: "DumperVersionFile2  - Writes ... file 2.", then
        ' "Parameters - < t - String > < p - String >", then "Syntax - .EXE DumperVersionFile2 t p
        ' ".
        Dim f As DisplayAttribute = DirectCast(System.Attribute.GetCustomAttribute(method, GetType(DisplayAttribute), True), DisplayAttribute)
        sb.Append(method.Name & " ")
        If f IsNot Nothing Then
            ' VB treats Nothing as an empty string here, so both a missing and an empty
            ' Description are skipped.
            If f.Description <> Nothing Then sb.Append(" - " & f.Description & vbCrLf)
        End If
        If method.GetParameters.Count <> 0 Then
            ' notFirst lives outside the lambda, so its value carries across parameters.
            Dim parameterText As String : Dim notFirst As Boolean
            sb.Append("Parameters - ")
            method.GetParameters.ToList.ForEach(
            Sub(p)
                parameterText = $"< {p.Name} - {p.ParameterType.Name} >"
                ' After the first parameter, notFirst makes every later one start with a space.
                If notFirst = True Then parameterText = " " & parameterText
                notFirst = True
                sb.Append(parameterText)
            End Sub)
        End If
        ' This break is always added, so the Syntax line starts on its own line even when there is
        ' no description or parameter.
        sb.Append(vbCrLf)

        sb.Append(String.Format("Syntax - .EXE {0} {1} ", method.Name, String.Join(" ", method.GetParameters.ToList.Select(Function(ss) ss.Name).ToArray)))
        Return sb.ToString
    End Function

End Class
End Namespace
