Namespace Addin

    ''' <summary>
    ''' The connection a user's condition script receives: the add-in connection plus the market
    ''' condition request the script is evaluated for (Nothing outside a condition).
    ''' </summary>
    Public Class AddInConnectionMCS : Inherits AddInConnection : Implements Interfaces.IScriptingAddInConnection

        Public Sub New(Master As Object)
            MyBase.New(Master)
        End Sub

        Public Sub New(Master As Object, Request As Abstracts.MarketConditonRequestArgument)
            MyBase.New(Master)
            Me.Request = Request
        End Sub

        Public ReadOnly Property Request As Abstracts.MarketConditonRequestArgument

    End Class

End Namespace
