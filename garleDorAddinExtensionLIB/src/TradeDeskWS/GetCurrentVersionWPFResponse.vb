Namespace TradeDeskWS

    ''' <summary>
    ''' This is an unwrapped message contract, so the reply body is deserialized directly into the
    ''' Body field.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class GetCurrentVersionWPFResponse

        ''' <summary>
        ''' The reply element must be named GetCurrentVersionWPFResponse in tempuri.org, otherwise
        ''' Body stays Nothing after the call.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="GetCurrentVersionWPFResponse", Order:=0)>  _
        Public Body As GetCurrentVersionWPFResponseBody
    End Class
End Namespace
