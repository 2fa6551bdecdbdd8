Namespace Addin

    ''' <summary>
    ''' The base of a financial-model solution: GetData(input) answers with a FinancialModelSolutionOutput.
    ''' </summary>
    <Serializable()> Public MustInherit Class FinancialModelSolutionRegistrant : Inherits AddinBase
    End Class

End Namespace
