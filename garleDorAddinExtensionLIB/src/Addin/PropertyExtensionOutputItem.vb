Namespace Addin

    ''' <summary>
    ''' The value a property extension writes into the target property.
    ''' </summary>
    <Serializable()> Public Class PropertyExtensionOutputItem

        Public Sub New()
        End Sub

        Public Sub New(PropertyExtensionValue As Object)
            Me.PropertyExtensionValue = PropertyExtensionValue
        End Sub

        Public Property PropertyExtensionValue As Object

    End Class

End Namespace
