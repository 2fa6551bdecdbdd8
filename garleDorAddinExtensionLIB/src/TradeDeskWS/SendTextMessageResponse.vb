Namespace TradeDeskWS

    ''' <summary>
    ''' Message contract for the SendTextMessage reply. With IsWrapped false, Body's element alone
    ''' forms the SOAP body.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class SendTextMessageResponse

        ''' <summary>
        ''' The element name and namespace must match the reply element for Body to be filled.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="SendTextMessageResponse", Order:=0)>  _
        Public Body As SendTextMessageResponseBody
    End Class
End Namespace
