' Keeps a titled group of BaseAbstract items and carries them through XML. Load builds one item
' for each child element, chosen by its local name. Save appends each item's XML to the base
' element in collection order.
Imports garleDor.Abstracts
Imports System.Collections.ObjectModel
Imports System.Xml.Linq

Namespace Collections
	<Serializable()>
	Public NotInheritable Class Group
		Inherits BaseAbstract

		Public Property Title As String
		Public Items As New ObservableCollection(Of BaseAbstract)


#Region "Public Methods"


		Public Overrides Sub Load(ByVal e As System.Xml.Linq.XElement)
			MyBase.Load(e)

			Dim _Item As BaseAbstract
			For Each _XElement As XElement In e.Elements
				_Item = SuperSubBaseAbstract.CreateObjectInstance(_XElement.Name.LocalName)
				' Child elements whose name yields no instance are skipped, so the next Save drops
				' them. Items is not cleared here, so each Load adds to whatever the collection
				' already holds.
				If Not _Item Is Nothing Then
					_Item.Load(_XElement)
					Items.Add(_Item)
				End If
			Next
			_Item = Nothing
		End Sub

		Public Overrides Function Save() As System.Xml.Linq.XElement
			Dim iXml As XElement = MyBase.Save
			For Each _Item As BaseAbstract In Items
				iXml.Add(_Item.Save)
			Next
			Return iXml
		End Function

#End Region


	End Class
End Namespace
