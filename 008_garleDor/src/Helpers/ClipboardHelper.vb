' Places objects on the system clipboard as text wrapped in a ClipboardItem's XML. Each is tagged
' with a format name taken from its element name. They are read back only when the stored format
' equals the one requested.
Imports garleDor
Imports garleDor.Abstracts
Imports garleDor.Interfaces

Namespace Global.Helpers
	Friend Class ClipboardHelper

		Public Shared Function CanPaste(ByVal Format As String) As Boolean
			Return GetClipboardItem().Format = Format
		End Function

		Public Shared Sub SetText(ByVal e As ISaveLoad)
			' The XML element name of the object serves as the format, so only the same kind of
			' object can paste it.
			SetText(SuperSubBaseAbstract.GetXElementName(e), e.Save.ToString)
		End Sub

		Public Shared Sub SetText(ByVal e As SuperBaseAbstract)
			If Not e Is Nothing Then SetText(e.GetXElementName, e.Save.ToString)
		End Sub

		Public Shared Sub SetText(ByVal e As ClipboardItem)
			System.Windows.Clipboard.SetText(e.Save.ToString)
		End Sub

		Public Shared Sub SetText(ByVal Format As String, ByVal Data As String)
			SetText(New ClipboardItem(Format, Data))
		End Sub

		Public Shared Function GetText(ByVal Format As String) As String
			Dim _Item As ClipboardItem = GetClipboardItem()
			If _Item.Format = Format Then Return _Item.Data
			Return Nothing
		End Function

		Public Shared Function GetClipboardItem() As ClipboardItem
			' Clipboard text without the ClipboardItem element name yields an item whose Format
			' and Data stay unset, so a requested format does not match it.
			Return New ClipboardItem(System.Windows.Clipboard.GetText)
		End Function

	End Class
End Namespace
