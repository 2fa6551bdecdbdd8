Namespace Interfaces

    ''' <summary>
    ''' An input with a time span.
    ''' </summary>
    Public Interface IInputTimeSpan

        Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
    End Interface

End Namespace
