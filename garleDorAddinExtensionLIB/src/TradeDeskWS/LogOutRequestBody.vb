Namespace TradeDeskWS

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute(Namespace:="http://tempuri.org/")>  _
    Public Class LogOutRequestBody

        ''' <summary>
        ''' This is the single argument of the call, sent under the element name e. When it is
        ''' Nothing the element is left out.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public e As String
    End Class
End Namespace
