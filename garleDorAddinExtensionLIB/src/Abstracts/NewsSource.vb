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
        ''' <summary>
        ''' The feed was last downloaded longer ago than the four hours its disc copy is kept
        ''' (NewsApplication.LoadFeed); the root source, dated ahead, never requires it.
        ''' </summary>
        Public ReadOnly Property RequiresUpdate As Boolean
            Get
                Return LastUpdated < Now.AddHours(-4)
            End Get
        End Property
        Public Property RequiresRankUpdate As Boolean
        Public Property LastUpdated As DateTime
        Public Property Keywords As New ObjectModel.ObservableCollection(Of KeyWord)

        Public Sub New()
        End Sub

        Public Sub New(Title As String, URL As String)
            Me.Title = Title
            Me.URL = URL
            Word = Title
        End Sub

        ''' <summary>Saved with its keywords, so the news store keeps what a source is ranked by.</summary>
        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            x.Add(SaveItems("Keywords", Keywords.Where(Function(i) i IsNot Nothing)))
            Return x
        End Function

        ''' <summary>A source read from the store has not been downloaded in this session yet (IsUpdated).</summary>
        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            IsUpdated = False
            Keywords.Clear()
            If e.Element("Keywords") Is Nothing Then Exit Sub
            For Each x In e.Element("Keywords").Elements
                Dim k As New KeyWord
                k.Load(x)
                Keywords.Add(k)
            Next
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
