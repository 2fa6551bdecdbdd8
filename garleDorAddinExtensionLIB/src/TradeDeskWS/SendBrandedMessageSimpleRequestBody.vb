Namespace TradeDeskWS

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute(Namespace:="http://tempuri.org/")>  _
    Public Class SendBrandedMessageSimpleRequestBody

        ''' <summary>
        ''' Order gives the element sequence HTMLMessagePart, Subject, ToEmail, FromEmail. This
        ''' differs from SendTextMessageRequestBody, where ToEmail comes first, so fields must not
        ''' be copied between the two by position.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public HTMLMessagePart As String

        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=1)>  _
        Public Subject As String

        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=2)>  _
        Public ToEmail As String

        ''' <summary>
        ''' EmitDefaultValue False on every field means each Nothing value is left out of the
        ''' request instead of being sent empty.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=3)>  _
        Public FromEmail As String
    End Class
End Namespace
