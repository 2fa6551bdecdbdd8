Namespace Data

    ''' <summary>Asks for the last MaxTicks ticks of a symbol.</summary>
    <Serializable()> Public Class TickRequest
        Inherits Abstracts.BaseAbstract

        Public Property Symbol As String
        Public Property MaxTicks As Integer

    End Class

End Namespace
