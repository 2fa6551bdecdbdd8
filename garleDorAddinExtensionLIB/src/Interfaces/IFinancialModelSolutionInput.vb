Namespace Interfaces

    ''' <summary>
    ''' The input of a financial-model solution.
    ''' </summary>
    Public Interface IFinancialModelSolutionInput
    End Interface

End Namespace
