Namespace Provider

    ''' <summary>
    ''' A provider with a fixed disclaimer the program shows.
    ''' </summary>
    Public Interface ISupportFixedDisclaimerMessage
        Function GetFixedDisclaimerMessage() As String
    End Interface

End Namespace
