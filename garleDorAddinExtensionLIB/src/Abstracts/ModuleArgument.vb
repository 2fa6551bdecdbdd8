Namespace Abstracts

    ''' <summary>Asks for one module (a named node of an order's condition trees) to be evaluated, with values that override its inputs.</summary>
    Public Class ModuleArgument
        Inherits BaseAbstract

        Public Property OrderReference As Order
        Public Property ModuleName As String
        Public Property StrategyID As String
        Public Property ValueOverrides As Object

        Public Function GetValueOverridesOrNull() As Object
            Return ValueOverrides
        End Function

    End Class

End Namespace
