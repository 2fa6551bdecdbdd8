Namespace Abstracts

    ''' <summary>
    ''' A word or phrase the news ranking looks for. Each occurrence in a headline (and summary,
    ''' unless RankHeadlineOnly) counts Weight (positive bullish, negative bearish); news older than
    ''' DaysBack days is not ranked.
    ''' </summary>
    <Serializable()> Public Class KeyWord
        Inherits BaseAbstract

        Public Property Word As String
        Public Property Weight As Integer = 1
        Public Property RankHeadlineOnly As Boolean
        Public Property DaysBack As Integer
        Public Property Rank As Decimal

        Public Function IsRankable() As Boolean
            Return Not String.IsNullOrWhiteSpace(Word)
        End Function

        Public Function CanRankByDate(d As DateTime) As Boolean
            Return DaysBack <= 0 OrElse d >= Now.AddDays(-DaysBack)
        End Function

        ''' <summary>Weight times the number of times the word appears in the text (any case).</summary>
        Public Function RankText(Text As String) As Decimal
            If Not IsRankable() OrElse String.IsNullOrEmpty(Text) Then Return 0
            Dim n = 0, i = Text.IndexOf(Word, StringComparison.OrdinalIgnoreCase)
            Do While i >= 0
                n += 1
                i = Text.IndexOf(Word, i + Word.Length, StringComparison.OrdinalIgnoreCase)
            Loop
            Return n * Weight
        End Function

        ''' <summary>The store file of this item.</summary>
        Public Function GetFilename() As String
            Return ItemGUID & ".xml"
        End Function

    End Class

End Namespace
