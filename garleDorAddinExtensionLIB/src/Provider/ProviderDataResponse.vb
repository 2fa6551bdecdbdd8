Namespace Provider

    ''' <summary>
    ''' A provider's answer: the data (Data) and how the request ended (ResponseStatus).
    ''' </summary>
    <Serializable()> Public Class ProviderDataResponse(Of T) : Implements IProviderDataResponse

        Public Sub New()
            Me.New(Nothing, ProviderDataResponseStatus.EnumResponseStatus.Unknown_Data_Request_Sent)
        End Sub

        ''' <summary>
        ''' From what a request returned: a basic response hands on its data and status; any other
        ''' value is the data (Success), Nothing gives NoData.
        ''' </summary>
        Public Sub New(Result As Object)
            If TypeOf Result Is ProviderDataResponseBasic Then
                Dim b = CType(Result, ProviderDataResponseBasic)
                If TypeOf b.Data Is T Then Data = CType(b.Data, T)
                ResponseStatus = New ProviderDataResponseStatus(b.Status, b.ResponseStatus.Description)
            Else
                If TypeOf Result Is T Then Data = CType(Result, T)
                ResponseStatus = New ProviderDataResponseStatus(If(Result Is Nothing, ProviderDataResponseStatus.EnumResponseStatus.NoData, ProviderDataResponseStatus.EnumResponseStatus.Success))
            End If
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
