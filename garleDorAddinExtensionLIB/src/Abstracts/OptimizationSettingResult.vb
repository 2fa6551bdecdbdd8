Namespace Abstracts

    ''' <summary>The value an optimisation setting gives for the current step, when it has one.</summary>
    Public Class OptimizationSettingResult

        Public ReadOnly Property IsValid As Boolean
        Public ReadOnly Property Value As Object

        Public Sub New()
        End Sub

        Public Sub New(Value As Object)
            Me.Value = Value
            IsValid = True
        End Sub

    End Class

End Namespace
