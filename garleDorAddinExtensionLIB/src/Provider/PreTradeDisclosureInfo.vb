Namespace Provider

    ''' <summary>
    ''' A disclaimer a broker shows before trading: HTML text, or else a page (Url).
    ''' </summary>
    Public Class PreTradeDisclosureInfo

        Public Property HTML As String
        Public Property Url As String

        Public ReadOnly Property RequiresCompliance As Boolean
            Get
                Return Not String.IsNullOrEmpty(HTML) OrElse Not String.IsNullOrEmpty(Url)
            End Get
        End Property

    End Class

End Namespace
