Namespace DataProvider

    ''' <summary>Fixed values the data providers share.</summary>
    Public Module Constants

        ''' <summary>
        ''' The provider IDs (AddinClassInfo.UniqueGUID, so ProviderID) of the brokers that name
        ''' theirs here; the others write theirs as literals: garleDor 0, E*Trade 1, TradeKing 2,
        ''' Practice 101 7, Interactive Brokers 9.
        ''' </summary>
        Public Enum EnumBrokerType
            Tradier = 3
            Questrade = 4
        End Enum

    End Module

End Namespace
