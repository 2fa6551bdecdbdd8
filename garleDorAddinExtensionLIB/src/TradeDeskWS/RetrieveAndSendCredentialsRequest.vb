Namespace TradeDeskWS

    ''' <summary>
    ''' This is an unwrapped message contract: the SOAP body holds the Body element directly, with
    ''' no wrapper element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class RetrieveAndSendCredentialsRequest

        ''' <summary>
        ''' The body is serialized as RetrieveAndSendCredentials in the tempuri.org namespace, which
        ''' the service matches by name.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="RetrieveAndSendCredentials", Order:=0)>  _
        Public Body As RetrieveAndSendCredentialsRequestBody
    End Class
End Namespace
