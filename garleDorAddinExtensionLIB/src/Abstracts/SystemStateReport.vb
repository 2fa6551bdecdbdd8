Namespace Abstracts

    ''' <summary>A titled report of a part's state: its lines and the reports of its sub-parts.</summary>
    <Serializable()> Public Class SystemStateReport
        Inherits BaseAbstract

        Public Property Title As String
        Public Property Items As New List(Of SystemStateReportItem)
        Public Property Reports As New List(Of SystemStateReport)

        Public Sub New()
        End Sub

        Public Sub New(Title As String)
            Me.Title = Title
        End Sub

        Public Sub Add(e As SystemStateReportItem)
            If e IsNot Nothing Then Items.Add(e)
        End Sub

        Public Sub Add(e As SystemStateReport)
            If e IsNot Nothing Then Reports.Add(e)
        End Sub

        ''' <summary>The report as indented text.</summary>
        Public Overrides Function ToString() As String
            Dim sb As New Text.StringBuilder
            Write(sb, 0)
            Return sb.ToString
        End Function

        Private Sub Write(sb As Text.StringBuilder, Depth As Integer)
            sb.AppendLine(New String(" "c, Depth * 2) & Title)
            For Each i In Items
                WriteItem(sb, i, Depth + 1)
            Next
            For Each e In Errors
                sb.AppendLine(New String(" "c, (Depth + 1) * 2) & "Error: " & e.Problem)
            Next
            For Each r In Reports
                r.Write(sb, Depth + 1)
            Next
        End Sub

        Private Shared Sub WriteItem(sb As Text.StringBuilder, i As SystemStateReportItem, Depth As Integer)
            sb.AppendLine(New String(" "c, Depth * 2) & i.ToString)
            For Each c In i.Items
                WriteItem(sb, c, Depth + 1)
            Next
        End Sub

    End Class

End Namespace
