Namespace Provider

    ''' <summary>
    ''' A provider's answer: how the request ended and, where the call gives one, the object it
    ''' returned (an order list, or a data router wrapping it).
    ''' </summary>
    <Serializable()> Public Class ProviderDataResponseBasic : Implements IProviderDataResponse

        Public Sub New()
            Me.New(ProviderDataResponseStatus.EnumResponseStatus.Unknown_Data_Request_Sent)
        End Sub

        Public Sub New(Status As ProviderDataResponseStatus.EnumResponseStatus)
            ResponseStatus = New ProviderDataResponseStatus(Status)
        End Sub

        Public Sub New(Data As Object, Status As ProviderDataResponseStatus.EnumResponseStatus)
            Me.New(Status)
            Me.Data = Data
        End Sub

        Public ReadOnly Property ResponseStatus As ProviderDataResponseStatus Implements IProviderDataResponse.ResponseStatus

        Public ReadOnly Property Data As Object Implements IProviderDataResponse.Data

        Public Property Status As ProviderDataResponseStatus.EnumResponseStatus
            Get
                Return ResponseStatus.Status
            End Get
            Set(value As ProviderDataResponseStatus.EnumResponseStatus)
                ResponseStatus.Status = value
            End Set
        End Property

        Public Function DataIsNothing() As Boolean
            Return Data Is Nothing
        End Function

    End Class

End Namespace
