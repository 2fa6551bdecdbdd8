Namespace TradeDeskWS

    ''' <summary>
    ''' This is an unwrapped message contract: the SOAP body holds the Body element directly, with
    ''' no extra wrapper around it.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class GetCurrentVerionRequest

        ''' <summary>
        ''' The element name and the tempuri.org namespace must match what the service expects, or
        ''' the call is not recognized.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="GetCurrentVerion", Order:=0)>  _
        Public Body As GetCurrentVerionRequestBody
    End Class
End Namespace
