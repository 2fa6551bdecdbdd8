Namespace TradeDeskWS

    ''' <summary>
    ''' This is an unwrapped message contract, so the reply body is read straight into the Body
    ''' field.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class SendBrandedMessageSimpleResponse

        ''' <summary>
        ''' The reply element must be SendBrandedMessageSimpleResponse in tempuri.org, otherwise
        ''' Body stays Nothing.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="SendBrandedMessageSimpleResponse", Order:=0)>  _
        Public Body As SendBrandedMessageSimpleResponseBody
    End Class
End Namespace
