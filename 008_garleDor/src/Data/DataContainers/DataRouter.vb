' Carries one message through the data services: the payload and its service path, the request
' that caused it, and whether it is a callback, postback or system-produced result. It also holds
' an error flag and a lazily created dictionary of extra parameters. The constructors set subsets
' of these fields, and Dispose clears the payload, the parameters and the request reference.
Imports garleDor.Abstracts
Namespace Data.DataContainers

<Serializable()>
Public NotInheritable Class DataRouter
    Implements IDisposable
    ''' <summary>Gets or sets the service path.</summary>
    ''' <value>The service path.</value>
    Public Property CustomServicePathID As Integer
    ''' <summary>Defines the type of data being communicated</summary>
    Public Enum EnumDataRouterType
        ''' <summary>Data retrieved from other systems, disk
        ''' or our internal datapool
        ''' </summary>
        System_Processor = 2
        ''' <summary>
        ''' CallBack is 0, so a DataRouter built with only a service path defaults to CallBack.
        ''' </summary>
        CallBack = 0
        Postback = 1
    End Enum

    Public Data As Object
    Public ServicePath As DataPoolManager.EnumServicesSubTypes

    Private _AdditionalParameters As Dictionary(Of String, Object)
    Public ReadOnly Property AdditionalParameters As Dictionary(Of String, Object)
        Get
            ' Created on first read, so callers never receive Nothing; Dispose reads it too, so
            ' disposing creates an empty dictionary if none existed.
            If Me._AdditionalParameters Is Nothing Then Me._AdditionalParameters = New Dictionary(Of String, Object)
            Return Me._AdditionalParameters
        End Get
    End Property

    Public OriginalRequestObject As BaseAbstract
    Public DataRouterType As EnumDataRouterType

    Public HasErrors As Boolean
    ''' <summary>
    ''' The only constructor that sets OriginalRequestObject; the others leave it Nothing, and
    ''' HasErrors stays False unless passed.
    ''' </summary>
    Public Sub New(s As DataPoolManager.EnumServicesSubTypes, NewData As Object, OriginalData As BaseAbstract, t As EnumDataRouterType, IHaveErrors As Boolean)
        Me.Data = NewData
        Me.OriginalRequestObject = OriginalData
        Me.ServicePath = s
        Me.DataRouterType = t
        Me.HasErrors = IHaveErrors
    End Sub

    Public Sub New(s As DataPoolManager.EnumServicesSubTypes, d As Object, t As EnumDataRouterType, IHaveErrors As Boolean)
        Me.Data = d
        Me.ServicePath = s
        Me.DataRouterType = t
        Me.HasErrors = IHaveErrors
    End Sub

    Public Sub New(s As DataPoolManager.EnumServicesSubTypes, d As Object, t As EnumDataRouterType)
        Me.Data = d
        Me.ServicePath = s
        Me.DataRouterType = t
    End Sub

    ''' <summary>
    ''' Leaves Data Nothing, HasErrors False and DataRouterType CallBack.
    ''' </summary>
    Public Sub New(s As DataPoolManager.EnumServicesSubTypes)
        Me.ServicePath = s
    End Sub
#Region "region IDisposable Support"
    Private disposedValue As Boolean
    Protected Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposedValue Then
            If disposing Then

                Me.Data = Nothing
                Me.AdditionalParameters.Clear()
                Me.OriginalRequestObject = Nothing
            End If
        End If
        ' Set even when disposing is False, so after any call a later Dispose(True) clears
        ' nothing.
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace
