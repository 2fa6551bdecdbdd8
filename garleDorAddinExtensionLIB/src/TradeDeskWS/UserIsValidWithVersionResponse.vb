Namespace TradeDeskWS

    ''' <summary>
    ''' Reply message for UserIsValidWithVersion. With IsWrapped false, the
    ''' UserIsValidWithVersionResponse element in the SOAP body is deserialized into Body.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class UserIsValidWithVersionResponse

        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="UserIsValidWithVersionResponse", Order:=0)>  _
        Public Body As UserIsValidWithVersionResponseBody
    End Class
End Namespace
