Namespace Interfaces

    ''' <summary>
    ''' An input that compares a value with Value_1 (and Value_2 for two-value operators).
    ''' </summary>
    Public Interface IAddinInputComparesValuesWithOperator

        Property [Operator] As Abstracts.CommonShared.EnumOperatorTypes
        Property Value_1 As Double
        Property Value_2 As Double
    End Interface

End Namespace
