' Base box input for this project. It names its icon after the runtime type and offers a one-item
' context menu whose Publish Box command calls the overridable, empty Publish_Box.
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Indicators
Imports garleDor.Interfaces
Imports garleDor.Data
Imports System.ComponentModel.DataAnnotations
Public Class LocalBoxInput
    Inherits BoxInput
    Implements IExtendContentMenu
    Public Overridable Sub Publish_Box() Implements IExtendContentMenu.Publish_Box

    End Sub

    Public Overrides Function GetIconName(a As AddinClassInfo) As String


        ' Uses the runtime subclass name, so ClearBoxInput yields "Addin_ClearBoxInput.png".
        Return "Addin_" & Me.GetType.Name & ".png"
    End Function
    Public Overridable Function GetExtendedContextMenu() As System.Collections.Generic.List(Of System.Windows.Controls.MenuItem) Implements IExtendContentMenu.GetExtendedContextMenu
        Dim mnuPubBuy As New System.Windows.Controls.MenuItem
        Dim mnuPubs As New List(Of System.Windows.Controls.MenuItem)

        mnuPubBuy.Header = "Publish Box"
        mnuPubBuy.Command = New UI.CustomComand(AddressOf Publish_Box)
        mnuPubs.Add(mnuPubBuy)
        Return mnuPubs
    End Function


End Class
