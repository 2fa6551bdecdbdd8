' Maps a bound string to a ComboBox selected index by matching it against the Tag of each
' ComboBoxItem in the ComboBox passed as the converter parameter. ConvertBack maps the index to
' that item's Tag again. -1 means no selection.
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class CustomListFromStringComboxSelectedIndexConvertor
	Implements System.Windows.Data.IValueConverter

	Public Sub New()
		MyBase.New()
	End Sub

	Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Try
			' Null or empty values give -1, which clears the selection.
			If value Is Nothing AndAlso Not IsNumeric(value) Then Return -1
			If String.IsNullOrEmpty(value) AndAlso Not IsNumeric(value) Then Return -1

			' The parameter must be the ComboBox itself, and every item must be a ComboBoxItem.
			' Otherwise the cast throws and the Catch returns -1.
			For Each _Item As ComboBoxItem In CType(parameter, ComboBox).Items
				' The first matching Tag wins. With Tags A, B, C and the value B, the result is
				' index 1.
				If _Item.Tag = value Then
					Return CType(parameter, ComboBox).Items.IndexOf(_Item)
				End If
			Next

			Return -1

		Catch ex As Exception
		End Try

		Return -1
	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		If value Is Nothing Then Return Nothing
		If parameter Is Nothing Then Return Nothing

		' Returns the Tag at the selected index. -1 returns Nothing; an out-of-range index throws.
		Dim _Index As Int32 = CType(value, Int32)
		If _Index < 0 Then Return Nothing
		Return CType(CType(parameter, ComboBox).Items.Item(_Index), ComboBoxItem).Tag
	End Function

End Class
