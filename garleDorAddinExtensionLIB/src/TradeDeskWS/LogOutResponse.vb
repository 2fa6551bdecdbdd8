Namespace TradeDeskWS

    ''' <summary>
    ''' This is an unwrapped message contract, so the reply body is read directly into the Body
    ''' field.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class LogOutResponse

        ''' <summary>
        ''' The reply element must be named LogOutResponse in tempuri.org for Body to be filled.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="LogOutResponse", Order:=0)>  _
        Public Body As LogOutResponseBody
    End Class
End Namespace
