Namespace TradeDeskWS

    ''' <summary>
    ''' This is an unwrapped message contract: the SOAP body holds the Body element directly, with
    ''' no wrapper.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class LogOutRequest

        ''' <summary>
        ''' The body is serialized as the LogOut element in the tempuri.org namespace expected by
        ''' the service.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Name:="LogOut", Order:=0)>  _
        Public Body As LogOutRequestBody
    End Class
End Namespace
