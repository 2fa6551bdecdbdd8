Imports garleDor
Namespace Global.A
''' <summary>
''' Tag holds the protocol field number of the member it marks.
''' </summary>
<AttributeUsage(AttributeTargets.All)> _
Friend Class ZC : Inherits System.Attribute

    Public Tag As Integer
    Public HasSpecialCondition As Boolean
    Public Sub New(ByVal t As Integer)
        Me.Tag = t
    End Sub
End Class

Friend Class YC : Inherits BrokerXmlMessage

    <ZC(35)>
    Public Property MsgType As String
    <ZC(1)>
    Public Property Account As String
    <ZC(263)>
    Public Property SubscriptionReqType As String
    <ZC(347)>
    Public Property MessageEncoding As String
    <ZC(553)>
    Public Property Username As String
    <ZC(554)>
    Public Property Password As String

    <ZC(710)>
    Public Property PosReqID As String = System.Guid.NewGuid.ToString
    <ZC(724)>
    Public Property PosReqType As Integer = 0

End Class

End Namespace
