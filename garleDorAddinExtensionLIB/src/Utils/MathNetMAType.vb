Namespace Utils

    ''' <summary>
    ''' The kind of moving average an input asks for.
    ''' </summary>
    Public Enum MathNetMAType
        Simple = 0
    End Enum

End Namespace
