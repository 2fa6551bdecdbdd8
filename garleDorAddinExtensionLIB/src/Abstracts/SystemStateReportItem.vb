Namespace Abstracts

    ''' <summary>One line of a system state report (title and value) with the lines below it.</summary>
    <Serializable()> Public Class SystemStateReportItem
        Inherits BaseAbstract

        Public Property Title As String
        Public Property Value As String
        ''' <summary>
        ''' Items starts as an empty list, so report writers can loop over it without a null check.
        ''' </summary>
        Public Property Items As New List(Of SystemStateReportItem)

        Public Sub New()
        End Sub

        Public Sub New(Title As String, Optional Value As Object = Nothing)
            Me.Title = Title
            ' A Nothing value leaves Value unset, so ToString shows only the title; any other
            ' value is kept as its text.
            If Value IsNot Nothing Then Me.Value = Value.ToString
        End Sub

        Public Sub Add(e As SystemStateReportItem)
            ' Nothing is skipped, so Items never holds null entries.
            If e IsNot Nothing Then Items.Add(e)
        End Sub

        Public Overrides Function ToString() As String
            ' For example, Title "Orders" with Value "3" gives "Orders: 3".
            Return If(Value Is Nothing, Title, Title & ": " & Value)
        End Function

    End Class

End Namespace
