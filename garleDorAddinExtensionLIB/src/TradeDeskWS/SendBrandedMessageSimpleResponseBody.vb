Namespace TradeDeskWS

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute(Namespace:="http://tempuri.org/")>  _
    Public Class SendBrandedMessageSimpleResponseBody

        ''' <summary>
        ''' EmitDefaultValue is not switched off, so the Boolean result is always serialized,
        ''' including False.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=0)>  _
        Public SendBrandedMessageSimpleResult As Boolean
    End Class
End Namespace
