' Control panel box input. Its subtitle and behavior mark it as the ControlPanel box type, and its
' menu override returns Nothing instead of building the inherited Publish Box item.
Imports garleDor.Addin
<Serializable>
Public NotInheritable Class ClearBoxInput
    Inherits LocalBoxInput

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return "Control Panel"
        End Get
    End Property

    Public Overrides Function GetExtendedContextMenu() As System.Collections.Generic.List(Of System.Windows.Controls.MenuItem)
        Return Nothing
    End Function

    Public Overrides ReadOnly Property Behavior As BoxBehavior
        Get
            Return New BoxBehavior With {.BoxAddinType = BoxInput.EnumBoxAddinType.ControlPanel}
        End Get
    End Property
End Class
