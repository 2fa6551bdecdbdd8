Namespace TradeDeskWS

    ''' <summary>
    ''' This is an unwrapped message contract: the SOAP body holds the Body element directly,
    ''' without an extra wrapper.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class SendTextMessageRequest

        ''' <summary>
        ''' The body is serialized as the SendTextMessage element in tempuri.org, the name the
        ''' service matches.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="SendTextMessage", Order:=0)>  _
        Public Body As SendTextMessageRequestBody
    End Class
End Namespace
