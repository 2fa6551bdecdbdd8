Namespace TradeDeskWS

    ''' <summary>
    ''' This is an unwrapped message contract, so the reply body is read straight into the Body
    ''' field below.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class GetCurrentVerionResponse

        ''' <summary>
        ''' The service's reply element must carry this name and namespace for the Body to be
        ''' filled.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="GetCurrentVerionResponse", Order:=0)>  _
        Public Body As GetCurrentVerionResponseBody
    End Class
End Namespace
