Imports garleDor
Namespace Global.A
''' <summary>
''' Tag holds the protocol field number of the member it marks.
''' </summary>
<AttributeUsage(AttributeTargets.All)> _
Friend Class FixTagAttribute : Inherits System.Attribute

    ''' <summary>
    ''' Set from the constructor argument. HasSpecialCondition stays False unless it is given as a
    ''' named argument.
    ''' </summary>
    Public Tag As Integer
    Public HasSpecialCondition As Boolean
    Public Sub New(ByVal t As Integer)
        Me.Tag = t
    End Sub
End Class

''' <summary>
''' Load fills these properties by attribute name, and that loader does not read the FixTag numbers.
''' </summary>
Friend Class FixRequestForPositions : Inherits BrokerXmlMessage

    <FixTag(35)>
    Public Property MsgType As String
    <FixTag(1)>
    Public Property Account As String
    <FixTag(263)>
    Public Property SubscriptionReqType As String
    <FixTag(347)>
    Public Property MessageEncoding As String
    <FixTag(553)>
    Public Property Username As String
    <FixTag(554)>
    Public Property Password As String

    ''' <summary>
    ''' Each new request gets its own GUID string, which Load or a caller may overwrite.
    ''' </summary>
    <FixTag(710)>
    Public Property PosReqID As String = System.Guid.NewGuid.ToString
    <FixTag(724)>
    Public Property PosReqType As Integer = 0

End Class

End Namespace
