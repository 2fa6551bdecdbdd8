Namespace TradeDeskWS

    ''' <summary>
    ''' The class is marked DebuggerStepThrough, so the debugger steps over it. EditorBrowsable
    ''' Advanced hides it from default completion lists.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class GetCurrentVersionWPFRequest

        ''' <summary>
        ''' The body is serialized as the GetCurrentVersionWPF element in the tempuri.org namespace,
        ''' which the service matches by name.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="GetCurrentVersionWPF", Order:=0)>  _
        Public Body As GetCurrentVersionWPFRequestBody
    End Class
End Namespace
