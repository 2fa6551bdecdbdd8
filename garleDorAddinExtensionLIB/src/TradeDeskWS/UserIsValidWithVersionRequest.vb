Namespace TradeDeskWS

    ''' <summary>
    ''' Request message for UserIsValidWithVersion, laid out like UserIsValidRequest. Body is
    ''' written unwrapped as the UserIsValidWithVersion element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class UserIsValidWithVersionRequest

        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="UserIsValidWithVersion", Order:=0)>  _
        Public Body As UserIsValidWithVersionRequestBody
    End Class
End Namespace
