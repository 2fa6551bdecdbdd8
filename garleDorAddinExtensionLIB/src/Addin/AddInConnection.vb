Namespace Addin

    ''' <summary>
    ''' The connection the host hands an add-in through its input (e.garleDor): the program's data,
    ''' orders, system information, monitor, accounts, robots, messaging and script control. Each
    ''' facade forwards to the matching part of the master the host passes in.
    ''' </summary>
    Public Class AddInConnection : Inherits AddInConnectionBase

        Private Shared _Current As AddInConnection

        Private _Order As AddInOrderApplication
        Private _SystemInfo As AddInSystemInfoApplication
        Private _Monitor As AddInMonitorApplication
        Private _Account As AddInAccountApplication
        Private _Robot As AddInRobotApplication
        Private _Messaging As AddInMessagingApplication
        Private _Script As AddInScriptApplication

        Public Sub New(Master As Object)
            MyBase.New(Master)
        End Sub

        ''' <summary>
        ''' The connection last handed to an input. An add-in solution reads it when the host gave the
        ''' connection only to the input (SignalBase.AddinConnection, StrategyUtilityBase.garleDor).
        ''' </summary>
        Public Shared Property Current As AddInConnection
            Get
                Return _Current
            End Get
            Set(value As AddInConnection)
                _Current = value
            End Set
        End Property

        Public ReadOnly Property Order As AddInOrderApplication
            Get
                If _Order Is Nothing Then _Order = New AddInOrderApplication(Master)
                Return _Order
            End Get
        End Property

        Public ReadOnly Property SystemInfo As AddInSystemInfoApplication
            Get
                If _SystemInfo Is Nothing Then _SystemInfo = New AddInSystemInfoApplication(Master)
                Return _SystemInfo
            End Get
        End Property

        Public ReadOnly Property Monitor As AddInMonitorApplication
            Get
                If _Monitor Is Nothing Then _Monitor = New AddInMonitorApplication(Master)
                Return _Monitor
            End Get
        End Property

        Public ReadOnly Property Account As AddInAccountApplication
            Get
                If _Account Is Nothing Then _Account = New AddInAccountApplication(Master)
                Return _Account
            End Get
        End Property

        Public ReadOnly Property Robot As AddInRobotApplication
            Get
                If _Robot Is Nothing Then _Robot = New AddInRobotApplication(Master)
                Return _Robot
            End Get
        End Property

        Public ReadOnly Property Messaging As AddInMessagingApplication
            Get
                If _Messaging Is Nothing Then _Messaging = New AddInMessagingApplication(Master)
                Return _Messaging
            End Get
        End Property

        Public ReadOnly Property Script As AddInScriptApplication
            Get
                If _Script Is Nothing Then _Script = New AddInScriptApplication
                Return _Script
            End Get
        End Property

        ''' <summary>The data route and time of the program (live, practice or a back test's simulated time).</summary>
        Public ReadOnly Property DataSourceContext As Data.DataSourceContext
            Get
                If Master Is Nothing Then Return Nothing
                Return CType(CallByName(Master, "DataSourceContext", CallType.Get), Data.DataSourceContext)
            End Get
        End Property

    End Class

End Namespace
