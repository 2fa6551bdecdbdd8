' Stand-in for DynamicDataDisplay's HorizontalDateTimeAxis (not served): dates are plotted as
' their ticks.
Namespace Charts
    Public Class HorizontalDateTimeAxis
        Inherits ContentControl

        Public Function ConvertToDouble(value As Date) As Double
            Return value.Ticks
        End Function

        Public Function ConvertFromDouble(value As Double) As Date
            Return New Date(CLng(Math.Max(Date.MinValue.Ticks, Math.Min(Date.MaxValue.Ticks, value))))
        End Function
    End Class
End Namespace
