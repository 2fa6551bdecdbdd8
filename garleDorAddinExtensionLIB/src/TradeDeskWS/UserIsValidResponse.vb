Namespace TradeDeskWS

    ''' <summary>
    ''' Reply message for UserIsValid. It is unwrapped, so the SOAP body's UserIsValidResponse
    ''' element is read straight into Body.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class UserIsValidResponse

        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="UserIsValidResponse", Order:=0)>  _
        Public Body As UserIsValidResponseBody
    End Class
End Namespace
