''' <summary>
''' Holds a clipboard payload as a format string plus a data string. The single-string constructor
''' fills it from XML only when the text contains this type's element name, and otherwise leaves
''' both properties unset.
''' </summary>
<Serializable()>
Public NotInheritable Class ClipboardItem
	Inherits Abstracts.BaseAbstract

#Region "Properties"

	Public Property Format As String
	Public Property Data As String

#End Region


#Region "Constructors"

	Public Sub New(ByVal eFormat As String, ByVal iData As String)
		Me.Format = eFormat
		Me.Data = iData
	End Sub

	Public Sub New(ByVal e As String)
		If e = Nothing Then Exit Sub
		If e.Contains(Me.GetXElementName) = True Then Me.LoadFromXMLPart(e)
	End Sub

#End Region


End Class
