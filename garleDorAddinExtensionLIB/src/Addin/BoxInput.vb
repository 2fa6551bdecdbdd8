Namespace Addin

    ''' <summary>
    ''' The input of a BoxAddinBase add-in (a control panel box); Behavior says how the box acts.
    ''' </summary>
    <Serializable()> Public Class BoxInput : Inherits InputBase

        Public Enum EnumBoxAddinType
            ControlPanel = 0
        End Enum

        Public Property BoxType As EnumBoxAddinType

        ''' <summary>The box's properties that take their value from another module's output.</summary>
        Public Property MappedProperties As New List(Of Data.PropertyMappingReference)

        ''' <summary>
        ''' Takes p into MappedProperties: it replaces the mapping of the same property from the same
        ''' module, else it is added.
        ''' </summary>
        Public Sub UpdatePropertyMappingReference(p As Data.PropertyMappingReference)
            Dim i As Integer = MappedProperties.FindIndex(Function(m) Abstracts.CommonShared.StringEquals(m.PropertyName, p.PropertyName) AndAlso m.IsMatchTypeByGUID(p.SourceGUID))
            If i >= 0 Then
                MappedProperties(i) = p
            Else
                MappedProperties.Add(p)
            End If
        End Sub

        Public Overridable ReadOnly Property Behavior As BoxBehavior
            Get
                Return New BoxBehavior With {.BoxAddinType = BoxType}
            End Get
        End Property

    End Class

End Namespace
