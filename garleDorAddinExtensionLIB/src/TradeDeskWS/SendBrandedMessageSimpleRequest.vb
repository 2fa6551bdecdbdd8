Namespace TradeDeskWS

    ''' <summary>
    ''' This is an unwrapped message contract: the SOAP body holds the Body element directly, with
    ''' no wrapper element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class SendBrandedMessageSimpleRequest

        ''' <summary>
        ''' The body is sent as the SendBrandedMessageSimple element in tempuri.org. That name must
        ''' match the service operation.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="SendBrandedMessageSimple", Order:=0)>  _
        Public Body As SendBrandedMessageSimpleRequestBody
    End Class
End Namespace
