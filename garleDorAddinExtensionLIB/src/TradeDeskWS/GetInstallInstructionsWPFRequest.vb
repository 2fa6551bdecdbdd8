Namespace TradeDeskWS

    ''' <summary>
    ''' This is an unwrapped message contract: the SOAP body holds the Body element itself, without
    ''' an extra wrapper element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class GetInstallInstructionsWPFRequest

        ''' <summary>
        ''' The body is sent as the GetInstallInstructionsWPF element in the tempuri.org namespace.
        ''' That name must match the service operation.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="GetInstallInstructionsWPF", Order:=0)>  _
        Public Body As GetInstallInstructionsWPFRequestBody
    End Class
End Namespace
