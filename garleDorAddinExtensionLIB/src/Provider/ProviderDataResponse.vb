Namespace Provider

    ''' <summary>
    ''' A provider's answer: the data (Data) and how the request ended (ResponseStatus).
    ''' </summary>
    <Serializable()> Public Class ProviderDataResponse(Of T) : Implements IProviderDataResponse

        Public Sub New()
            Me.New(Nothing, ProviderDataResponseStatus.EnumResponseStatus.Unknown_Data_Request_Sent)
        End Sub

        Public Sub New(Data As T, Status As ProviderDataResponseStatus.EnumResponseStatus)
            Me.Data = Data
            ResponseStatus = New ProviderDataResponseStatus(Status)
        End Sub

        Public Sub New(Data As T, Status As ProviderDataResponseStatus.EnumResponseStatus, Description As String)
            Me.Data = Data
            ResponseStatus = New ProviderDataResponseStatus(Status, Description)
        End Sub

        Public Property Data As T
        Public ReadOnly Property ResponseStatus As ProviderDataResponseStatus Implements IProviderDataResponse.ResponseStatus

        Private ReadOnly Property DataObject As Object Implements IProviderDataResponse.Data
            Get
                Return Data
            End Get
        End Property

    End Class

End Namespace
