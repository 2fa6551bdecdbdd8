' EventDataType carries a client name and an event message as a data contract for a web service.
' Each property setter stores a new value only when it is a different reference, then raises
' PropertyChanged so bound views refresh. ExtensionData keeps members the contract does not
' define, so they survive a read and a later write.
Namespace Webservices
<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
 System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/SylaTro.Web.WebServices", Name:="EventDataType")> _
Public Class EventDataType
    Implements System.ComponentModel.INotifyPropertyChanged, System.Runtime.Serialization.IExtensibleDataObject

    ''' <summary>
    ''' Marked NonSerialized so binary serialization skips it.
    ''' </summary>
    <System.NonSerialized()> _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

    ''' <summary>
    ''' OptionalField lets binary deserialization succeed when the stream has no value for this
    ''' field.
    ''' </summary>
    <System.Runtime.Serialization.OptionalField()> _
    Private ClientNameField As String

    <System.Runtime.Serialization.OptionalField()> _
    Private EventMessageField As String

    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property ClientName() As String
        Get
            Return Me.ClientNameField
        End Get
        Set
            ' ReferenceEquals compares instances, not text, so an equal string from another
            ' instance still raises the event, while setting Nothing over Nothing raises none.
            If (Not (Object.ReferenceEquals(Me.ClientNameField, value) = True)) Then
                Me.ClientNameField = value
                Me.RaisePropertyChanged("ClientName")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property EventMessage() As String
        Get
            Return Me.EventMessageField
        End Get
        Set
            If (Not (Object.ReferenceEquals(Me.EventMessageField, value) = True)) Then
                Me.EventMessageField = value
                Me.RaisePropertyChanged("EventMessage")
            End If
        End Set
    End Property

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' With no handlers attached, RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

End Class
End Namespace
