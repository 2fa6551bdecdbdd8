Namespace Abstracts

    ''' <summary>
    ''' A news feed (URL) ranked by its keywords: Rank above zero reads bullish, below bearish;
    ''' when UseAsIndicator is set the rank is shown as a trade indicator.
    ''' </summary>
    <Serializable()> Public Class NewsSource
        Inherits KeyWord

        Public Property Title As String
        Public Property URL As String
        Public Property UseAsIndicator As Boolean
        Public Property IsUpdated As Boolean
        Public Property RequiresUpdate As Boolean = True
        Public Property RequiresRankUpdate As Boolean = True
        Public Property LastUpdated As DateTime
        Public Property Keywords As New ObjectModel.ObservableCollection(Of KeyWord)

        Public Sub New()
        End Sub

        Public Sub New(Title As String, URL As String)
            Me.Title = Title
            Me.URL = URL
            Word = Title
        End Sub

        Public Sub TimeStampLastUpdated()
            LastUpdated = Now
        End Sub

        Public Sub RemoveKeywordsThatAreEmpty()
            For Each k In Keywords.Where(Function(x) Not x.IsRankable).ToList
                Keywords.Remove(k)
            Next
        End Sub

        Public Function RankTitle() As String
            If Rank > 0 Then Return "Bullish"
            If Rank < 0 Then Return "Bearish"
            Return "Neutral"
        End Function

        Public Function GetIndicatorColorAsString() As String
            If Rank > 0 Then Return "Green"
            If Rank < 0 Then Return "Red"
            Return "Gray"
        End Function

        Public Function GetIndicatorColor() As Color
            If Rank > 0 Then Return Colors.Green
            If Rank < 0 Then Return Colors.Red
            Return Colors.Gray
        End Function

    End Class

End Namespace
