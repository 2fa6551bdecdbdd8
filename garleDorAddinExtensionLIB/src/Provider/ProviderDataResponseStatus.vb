Namespace Provider

    ''' <summary>
    ''' How a provider request ended, with a description for the log. The names that mean the same
    ''' outcome share a value (OK, Success, Successful, Request_Success).
    ''' </summary>
    <Serializable()> Public Class ProviderDataResponseStatus

        Public Enum EnumResponseStatus
            Unknown_Data_Request_Sent = 0
            Success = 1
            OK = Success
            Successful = Success
            Request_Success = Success
            Success_Although_No_DataReturned = 2
            Request_LocalData = 3
            Order_State_When_Requested_Canceled = 4
            Order_State_When_Requested_Filled = 5
            Already_Executed = 6
            Empty = 7
            NoData = Empty
            Busy = 8
            [Error] = 9
            Error_Connecting_Server = 10
            Exception = 11
            ProcessingError = 12
            Request_Failed = 13
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(Status As EnumResponseStatus)
            Me.Status = Status
        End Sub

        Public Sub New(Status As EnumResponseStatus, Description As String)
            Me.Status = Status
            Me.Description = Description
        End Sub

        Public Property Status As EnumResponseStatus
        Public Property Description As String

        ''' <summary>True for the outcomes that delivered what was asked (data, none needed, or a final order state).</summary>
        Public ReadOnly Property IsSuccess As Boolean
            Get
                Select Case Status
                    Case EnumResponseStatus.Success, EnumResponseStatus.Success_Although_No_DataReturned, EnumResponseStatus.Request_LocalData,
                         EnumResponseStatus.Order_State_When_Requested_Canceled, EnumResponseStatus.Order_State_When_Requested_Filled
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property

    End Class

End Namespace
