Namespace Abstracts

    ''' <summary>The root of the order types: an order is kept under its account (accountID, BrokerID); where it came from and how a trailing price moves (by value or by percent).</summary>
    <Serializable()> Public Class OrderBaseSupersub
        Inherits AccountBase

        ''' <summary>Orders and positions are rows of their own, not of their account: the row is the item's ItemGUID.</summary>
        Public Overrides ReadOnly Property RowID As String
            Get
                Return ItemGUID
            End Get
        End Property

        Public Enum EnumOrderOrigin
            Backtesting
            OrderTicket
            OrderEntryForm
            UI
            RobotOrderModel
            Button
            Final
            Robot
            User
        End Enum

        Public Enum EnumTrailByType
            NotSet
            Value
        End Enum

        Public Enum EnumSide
            Buy
            Sell
        End Enum

        Public Enum EnumGroupOrderType
            Template
            Bracketed
            Primary
            none
            enum_GroupOrderType_PrimaryGroupRoot
            Bracket
            MESO_Groups
            Market
            OSO_Groups
            Pacakged
            SingleOrder
        End Enum

        Public Property TrailByType As EnumTrailByType
        Public Property orderId As String
        Public Property clientOrderId As String
        Public Property RoutingDestination As OrderBase.EnumRoutingDestination

    End Class

End Namespace
