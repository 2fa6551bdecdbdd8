Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes
Imports garleDor.Linx.API.Configuration
Imports garleDor.Linx.API.Configuration.LinxServiceConfigurationBase

Namespace Settings
''' <summary>
''' Host options for linx services: startup, binding, address, metadata publishing and buffer
''' limits. Only Enabled raises OnStateChanged; the other properties are auto-properties and raise
''' no event.
''' </summary>
<Serializable(), System.ComponentModel.Bindable(True)>
Public NotInheritable Class LinxSetting
    Inherits ConfigSetting
    Implements IEditableObject

#Region "Events"
    Public Event OnEndEdit()
    Public Event OnStateChanged()
#End Region

    Public Sub New()
        ' These defaults go through the property setters. Enabled, HttpGetEnabled and
        ' HttpsGetEnabled are not set here, so they start as False.
        Run_at_Startup = False
        BindingType = EnumBindingType.TCPWithSecurity 'this is a more secure protocol. Suggested as default.
        Host = "localhost:9000"
        ' DefaultSizes is 2048 * 1024 = 2,097,152 bytes (2 MB). The same value is used for the
        ' pool, buffer and received-message sizes. This keeps MaxBufferSize equal to
        ' MaxReceivedMessageSize, as the description requires for buffered messages.
        MaxBufferPoolSize = DefaultSizes
        MaxBufferSize = DefaultSizes
        MaxConnections = 25
        MaxReceivedMessageSize = DefaultSizes
    End Sub

    ''' <summary>
    ''' Starts host linx services at start up
    ''' </summary>
    <Display(Description:="Starts host linx services at start up.")>
    Public Property Run_at_Startup As Boolean

    ''' <summary>
    ''' Enables/ disables host linx services
    ''' </summary>
    <Display(Description:="Enables/ disables host linx services.")>
    Public Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal value As Boolean)
            ' This is the only setter in this class that raises OnStateChanged.
            _enabled = value
            RaiseEvent OnStateChanged()
        End Set
    End Property
    Dim _enabled As Boolean

    ''' <summary>
    ''' Determines the binding type to use for API data transports.
    ''' </summary>
    <Display(Description:="Gets or sets the binding type to use for API data transports.")>
    Public Property BindingType As EnumBindingType 

    ''' <summary>
    ''' Internet address of the connecting host.
    ''' </summary>
    <Display(Description:="Host location for linx services.")>
    Public Property Host As String

    ''' <summary>
    ''' Gets or sets a value that indicates whether to publish service metadata for retrieval using an HTTP/GET request.
    ''' </summary>
    <Display(Description:="Gets or sets a value that indicates whether to publish service metadata for retrieval using an HTTP/GET request.")>
    Public Property HttpGetEnabled As Boolean

    ''' <summary>
    ''' Gets or sets a value that indicates whether to publish service metadata for retrieval using an HTTPS/GET request.
    ''' </summary>
    <Display(Description:="Gets or sets a value that indicates whether to publish service metadata for retrieval using an HTTPS/GET request.")>
    Public Property HttpsGetEnabled As Boolean

    ''' <summary>
    ''' Arbitrary sizing variables used to begin receiving values while some values remain persistent in memory while others are being cleared from memory after use.
    ''' </summary>
    Private Const DefaultSizes As Integer = 2048 * 1024

    ''' <summary>
    ''' Gets or sets the maximum amount of memory allocated, in bytes, for the buffer manager that manages the buffers required by endpoints using this binding.
    ''' </summary>
    <Display(Description:="Gets or sets the maximum amount of memory allocated, in bytes, for the buffer manager that manages the buffers required by endpoints using this binding."),
     FormSeparator()>
    Public Property MaxBufferPoolSize As Integer

    ''' <summary>
    ''' Gets or sets the maximum size for a buffer used when sending and receiving data using the binding.
    ''' </summary>
    <Display(Description:="Gets or sets the maximum size of the buffer to use. For buffered messages this value is the same as MaxReceivedMessageSize. For streamed messages, this value is the maximum size of the SOAP headers, which must be read in buffered mode.")>
    Public Property MaxBufferSize As Integer

    ''' <summary>
    ''' Gets or sets a value that controls the maximum number of connections to be pooled for subsequent reuse on the client and the maximum number of connections allowed to be pending dispatch on the server. 
    ''' </summary>
    <Display(Description:="Gets or sets a value that controls the maximum number of connections to be pooled for subsequent reuse on the client and the maximum number of connections allowed to be pending dispatch on the server.")>
    Public Property MaxConnections As Integer

    ''' <summary>
    ''' Gets or sets the maximum size for a message that can be received on a channel configured with this binding.
    ''' </summary>
    <Display(Description:="Gets or sets the maximum size for a message that can be received on a channel configured with this binding.")>
    Public Property MaxReceivedMessageSize As Integer 

    Public Sub BeginEdit() Implements IEditableObject.BeginEdit

    End Sub

    Public Sub CancelEdit() Implements IEditableObject.CancelEdit

    End Sub

    Public Sub EndEdit() Implements IEditableObject.EndEdit
        ' Only signals the end of an edit. No values are validated or copied here.
        RaiseEvent OnEndEdit()
    End Sub

End Class
End Namespace
