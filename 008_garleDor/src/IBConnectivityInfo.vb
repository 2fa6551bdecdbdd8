Imports garleDor.Abstracts

#Region " Data Provider Provider "

''' <summary>
''' Defines the Connection information to be used to connect or to connected to the pre defined broker.
''' </summary>
<Serializable()>
Public NotInheritable Class IBConnectivityInfo
   Inherits BaseAbstract

#Region " Public Constructor "
   ''' <summary>
   ''' Defaults target a gateway on this machine through the loopback address, with port 4001 and
   ''' client number 1; all three are settable properties.
   ''' </summary>
   Public Sub New()
      'set the defaults to point to the default IB client
      Me.Host = "127.0.0.1"
      Me.Port = 4001
      Me.Client_ID = 1
   End Sub
#End Region 'Public Constructor

#Region " Public Fields and Properties "

   ''' <summary>
   ''' IsConnected has no default set here, so a new instance starts as False.
   ''' </summary>
   <Attributes.HideFormMemberAttribute()>
   Public Property IsConnected As Boolean

#Region " Public Connectioon Configuration Propertiess "

   Public Property Host As String
   Public Property Port As Integer
   Public Property Client_ID As Integer
#End Region 'Public Connectioon Configuration Propertiess

#End Region 'Public Fields and Properties

End Class

#End Region 'Data Provider Provider
