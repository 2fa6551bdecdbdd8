' Plain data holders for an account's balance figures. AccountBalance carries top-level Decimal
' values and owns one each of BuyingPowerBalance, MoneyBalance and SecuritiesBalance.
' SecuritiesBalance adds two read-only sums of its own fields.
Imports garleDor
Imports System.ComponentModel
Imports System.Security
Imports gsCommunication
Imports ION = garleDor.Linx.Server

Namespace Global.A
Friend Class AccountBalance : Inherits BrokerXmlMessage
    Public Property accountvalue As Decimal
    Public Property shortmv As Decimal
    Public Property longmv As Decimal
    Public Property marginmv As Decimal
    Public Property cashbalance As Decimal
    Public Property fedcall As Decimal
    Public Property housecall As Decimal
    ''' <summary>
    ''' Each initializer creates a fresh nested instance per AccountBalance, so these read as
    ''' non-Nothing unless replaced.
    ''' </summary>
    Public Property BuyingPower As New BuyingPowerBalance
    Public Property Money As New MoneyBalance
    Public Property Securities As New SecuritiesBalance
End Class
Friend Class BuyingPowerBalance : Inherits BrokerXmlMessage
    Public Property cashavailableforwithdrawal As Decimal
    Public Property daytrading As Decimal
    ''' <summary>
    ''' Kept as String, unlike its Decimal neighbours, so arithmetic needs a conversion first.
    ''' </summary>
    Public Property equitypercentage As String
    Public Property options As Decimal
    Public Property soddaytrading As Decimal
    Public Property sodoptions As Decimal
    Public Property sodstock As Decimal
    Public Property stock As Decimal
End Class
Friend Class MoneyBalance : Inherits BrokerXmlMessage
    Public Property accruedinterest As Decimal
    Public Property cash As Decimal
    Public Property cashavailable As Decimal
    Public Property marginbalance As Decimal
    Public Property mmf As Decimal
    Public Property total As Decimal
    Public Property uncleareddeposits As Decimal
    Public Property unsettledfunds As Decimal
    ''' <summary>
    ''' Brackets are needed because Yield is a Visual Basic keyword.
    ''' </summary>
    Public Property [yield] As Decimal
End Class
Friend Class SecuritiesBalance : Inherits BrokerXmlMessage
    Public Property longoptions As Decimal
    Public Property longstocks As Decimal
    Public Property options As Decimal
    Public Property shortoptions As Decimal
    Public Property shortstocks As Decimal
    Public Property stocks As Decimal
    Public Property total As Decimal

    ''' <summary>
    ''' Recomputed on every read and never compared with total; longoptions 1500 plus longstocks
    ''' 3000 gives 4500.
    ''' </summary>
    Friend ReadOnly Property totalLongValue As Decimal
        Get
            Return longoptions + longstocks
        End Get
    End Property

    ''' <summary>
    ''' Shortoptions 200 plus shortstocks 800 gives 1000.
    ''' </summary>
    Friend ReadOnly Property totalShortValue As Decimal
        Get
            Return shortoptions + shortstocks
        End Get
    End Property
End Class
End Namespace
