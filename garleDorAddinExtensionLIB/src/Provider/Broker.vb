Namespace Provider

    ''' <summary>
    ''' A provider that takes orders: besides the provider's services it carries its commissions
    ''' per asset class (Fees). The names of an asset class that brokers use share a value.
    ''' </summary>
    <Serializable()> Public MustInherit Class Broker : Inherits ProviderBase

        Public Enum EnumCommssionBasedAssetClass
            Equity = 0
            Equities = Equity
            Stock = Equity
            ETF_STOCK = Equity
            us_equities = Equity
            ASSET_CLASS_EQUITY = Equity
            [Option] = 1
            Options = [Option]
            option_contracts = [Option]
            us_options = [Option]
            ASSET_CLASS_OPTIONS = [Option]
        End Enum

        Public Property Fees As New Dictionary(Of EnumCommssionBasedAssetClass, BrokerCommissionStructure)

        ''' <summary>The largest order the broker takes (10,000 shares, 1000 option lots, as OrderSetting says); larger orders are split unless the settings override it.</summary>
        Public Property Stock_Shares_Reallocation_Limit As Integer = 10000
        Public Property Option_Lot_Reallocation_Limit As Integer = 1000

        Public Overrides ReadOnly Property IsBroker As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>The commission for stocks; no fees when the broker lists none.</summary>
        Public ReadOnly Property FeesForEquites As BrokerCommissionStructure
            Get
                Dim r As BrokerCommissionStructure = Nothing
                If Fees.TryGetValue(EnumCommssionBasedAssetClass.Equity, r) Then Return r
                Return New BrokerCommissionStructure(0, 0, 0, 0, False)
            End Get
        End Property

    End Class

End Namespace
