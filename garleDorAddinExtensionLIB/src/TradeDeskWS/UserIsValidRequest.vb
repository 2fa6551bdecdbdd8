Namespace TradeDeskWS

    ''' <summary>
    ''' Request message for UserIsValid. It is unwrapped, so the single Body member is written as
    ''' the UserIsValid element of the SOAP body.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class UserIsValidRequest

        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="UserIsValid", Order:=0)>  _
        Public Body As UserIsValidRequestBody
    End Class
End Namespace
