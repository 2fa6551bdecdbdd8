Namespace TradeDeskWS

    ''' <summary>
    ''' Content of the SendTextMessageResponse element, read by DataContractSerializer in the
    ''' tempuri.org namespace.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute(Namespace:="http://tempuri.org/")>  _
    Public Class SendTextMessageResponseBody

        ''' <summary>
        ''' EmitDefaultValue is left on here, so False is written, and an absent element also reads
        ''' as False.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=0)>  _
        Public SendTextMessageResult As Boolean
    End Class
End Namespace
