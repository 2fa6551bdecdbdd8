''' <summary>
''' Serializable strategy-utility input whose SubTitle shows the Symbol followed by the bar Interval
''' inside I(...) and the Time_Span inside T(...).
''' </summary>
<Serializable>
Public NotInheritable Class DataPrimerInput
    Inherits Addin.StrategyUtilityInput

    Public Overrides ReadOnly Property SubTitle As String
        Get

            Return String.Format(Symbol & " I({0}) T({1})  ", Interval.ToString, Time_Span.ToString)
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
