Imports garleDor.Provider

Namespace DataProvider
''' <summary>
''' The providers the logged-in user works with (MasterApplication.ActiveProviders); the primary
''' one is the broker the login marked IsPrimary.
''' </summary>
Public NotInheritable Class Providers
    Inherits List(Of ProviderBase)

    Public Property PrimaryProvider As Broker

    ''' <summary>
    ''' Adds the loaded provider of each login entry (found by its BrokerID), carrying the entry's
    ''' OAuth keys and tokens over to it. An id that no loaded provider has is skipped.
    ''' </summary>
    Public Sub From(infos As List(Of ProviderInfo), m As Core.MasterApplication)
        For Each i In infos
            Dim p = m.Applications.Providers.GetByGUID(i.BrokerID)
            If p Is Nothing Then Continue For
            With p
                .OAuth_Consumer_Key = i.oauth_consumer_key
                .OAuth_Consumer_Secret = i.oauth_consumer_secret
                .OAuth_Token = i.oauth_token
                .OAuth_Token_Secret = i.oauth_token_secret
                .OAuth_Verifier = i.oauth_verifier
            End With
            If TypeOf p Is TradeKINGDataProvider Then CType(p, TradeKINGDataProvider).TKI_TRADEPASS = i.TK_TradingPassword
            Me.Add(p)
            If i.IsPrimary AndAlso TypeOf p Is Broker Then Me.PrimaryProvider = CType(p, Broker)
        Next
    End Sub
End Class
End Namespace
