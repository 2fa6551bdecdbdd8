Namespace Addin

    ''' <summary>
    ''' One value of a technical line at a time.
    ''' </summary>
    <Serializable()> Public Class TechnicalOutputItem

        Public Sub New()
        End Sub

        Public Sub New(Value As Double, [Date] As Date)
            Me.Value = Value
            Me.Date = [Date]
        End Sub

        Public Property Value As Double
        Public Property [Date] As Date

    End Class

End Namespace
