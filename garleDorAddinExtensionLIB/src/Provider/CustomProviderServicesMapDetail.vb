Namespace Provider

    ''' <summary>
    ''' A provider's own background service, known by its key (the provider serves it in RequestCustomService).
    ''' </summary>
    <Serializable()> Public Class CustomProviderServicesMapDetail : Inherits ProviderServicesMapDetail

        Public Sub New(CustomServiceKey As String, MaximumItemsPerRequest As Integer)
            MyBase.New(ProviderBase.EnumProviderServices.Request_Any_Custom_Service, MaximumItemsPerRequest)
            Me.CustomServiceKey = CustomServiceKey
        End Sub

    End Class

End Namespace
