Namespace Provider

    ''' <summary>
    ''' A provider's answer that carries no data, only how the request ended.
    ''' </summary>
    <Serializable()> Public Class ProviderDataResponseBasic : Implements IProviderDataResponse

        Public Sub New()
            Me.New(ProviderDataResponseStatus.EnumResponseStatus.Unknown_Data_Request_Sent)
        End Sub

        Public Sub New(Status As ProviderDataResponseStatus.EnumResponseStatus)
            ResponseStatus = New ProviderDataResponseStatus(Status)
        End Sub

        Public ReadOnly Property ResponseStatus As ProviderDataResponseStatus Implements IProviderDataResponse.ResponseStatus

        Private ReadOnly Property DataObject As Object Implements IProviderDataResponse.Data
            Get
                Return Nothing
            End Get
        End Property

    End Class

End Namespace
