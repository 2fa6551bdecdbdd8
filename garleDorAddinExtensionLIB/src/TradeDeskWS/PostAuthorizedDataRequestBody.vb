Namespace TradeDeskWS

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute(Namespace:="http://tempuri.org/")>  _
    Public Class PostAuthorizedDataRequestBody

        ''' <summary>
        ''' Order fixes the element sequence as URL, DataToPost, then authorzationHeader. The data
        ''' contract serializer reads members in that order, so the numbers must not be changed
        ''' independently.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public URL As String

        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=1)>  _
        Public DataToPost As String

        ''' <summary>
        ''' EmitDefaultValue False omits this header, like the other fields, when it is Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=2)>  _
        Public authorzationHeader As String
    End Class
End Namespace
