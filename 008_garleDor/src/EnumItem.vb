''' <summary>
''' Pairs an enumeration member's name with its integer value for display in lists. DisplayTitle
''' returns an explicit caption when one is set, and otherwise the name with underscores turned into
''' spaces, so Open_Layout shows as Open Layout. The single-argument constructor expects an enum
''' value it can cast to Integer.
''' </summary>
Public NotInheritable Class EnumItem


#Region "Properties"


	''' <summary>
	''' Name of enumaration item
	''' </summary>
	''' <returns></returns>
	Public Property Title As String

	''' <summary>
	''' Id inside enumeration
	''' </summary>
	''' <returns></returns>
	Public Property Value As Integer

	Private DisplayTitle__ As String
	Public Property DisplayTitle As String
		Get
			If DisplayTitle__ = Nothing Then Return Title.Replace("_", " ")
			Return DisplayTitle__
		End Get
		Set(ByVal value As String)
			DisplayTitle__ = value
		End Set
	End Property
#End Region


#Region "Contructors"

	Sub New(ByVal EnumerationItem As Object)
		Title = EnumerationItem.ToString
		Value = CType(EnumerationItem, Integer)
	End Sub

	Sub New(ByVal iTitle As String, ByVal iValue As Integer)
		Me.Title = iTitle
		Me.Value = iValue
	End Sub

	Sub New(ByVal iDisplayTitle As String, ByVal iTitle As String, ByVal iValue As Integer)
		DisplayTitle = iDisplayTitle
		Title = iTitle
		Value = iValue
	End Sub

#End Region


End Class
