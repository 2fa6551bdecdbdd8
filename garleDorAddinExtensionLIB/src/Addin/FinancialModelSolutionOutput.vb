Namespace Addin

    ''' <summary>
    ''' The answer of a financial-model solution: the model.
    ''' </summary>
    <Serializable()> Public Class FinancialModelSolutionOutput : Inherits OutputBase

        Public Property Data As FinancialModel

    End Class

End Namespace
