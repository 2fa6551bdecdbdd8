Namespace TradeDeskWS

    ''' <summary>
    ''' This is an unwrapped message contract, so the reply's body element is mapped straight onto
    ''' the Body field.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class GetInstallInstructionsWPFResponse

        ''' <summary>
        ''' The reply element must be GetInstallInstructionsWPFResponse in tempuri.org, or Body
        ''' remains Nothing after the call.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="GetInstallInstructionsWPFResponse", Order:=0)>  _
        Public Body As GetInstallInstructionsWPFResponseBody
    End Class
End Namespace
