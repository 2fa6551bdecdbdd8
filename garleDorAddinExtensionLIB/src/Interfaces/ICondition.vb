Namespace Interfaces

    ''' <summary>
    ''' An object that carries market conditions by key.
    ''' </summary>
    Public Interface ICondition

        Property Conditions As Dictionary(Of String, Abstracts.MarketConditionSettingReference)
    End Interface

End Namespace
