Namespace Abstracts

    ''' <summary>
    ''' A titled report of a part's state: the root item of a tree of lines (items), where the
    ''' reports of sub-parts are items too.
    ''' </summary>
    <Serializable()> Public Class SystemStateReport
        Inherits SystemStateReportItem

        Public Sub New()
        End Sub

        Public Sub New(Title As String)
            MyBase.New(Title)
        End Sub

        ''' <summary>The report as indented text, with the problems of each part under it.</summary>
        Public Overrides Function ToString() As String
            Dim sb As New Text.StringBuilder
            WriteItem(sb, Me, 0)
            Return sb.ToString
        End Function

        Private Shared Sub WriteItem(sb As Text.StringBuilder, i As SystemStateReportItem, Depth As Integer)
            sb.AppendLine(New String(" "c, Depth * 2) & If(TypeOf i Is SystemStateReport, i.Title, i.ToString))
            For Each c In i.Items
                WriteItem(sb, c, Depth + 1)
            Next
            For Each e In i.Errors
                sb.AppendLine(New String(" "c, (Depth + 1) * 2) & "Error: " & e.Problem)
            Next
        End Sub

    End Class

End Namespace
