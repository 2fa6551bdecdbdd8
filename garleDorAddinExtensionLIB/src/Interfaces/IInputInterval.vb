Namespace Interfaces

    ''' <summary>
    ''' An input with a bar interval.
    ''' </summary>
    Public Interface IInputInterval

        Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
    End Interface

End Namespace
