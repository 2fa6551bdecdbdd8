Namespace TradeDeskWS

    ''' <summary>
    ''' Carries no fields, so the request element is sent empty and the operation takes no
    ''' arguments.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute(Namespace:="http://tempuri.org/")>  _
    Public Class GetCurrentVersionWPFRequestBody
    End Class
End Namespace
