' Holds the settings of a candlestick swing-point input: a signal type, a tolerance, two
' critical-point selectors with custom indices and how they compare, plus a dictionary of dynamic
' string settings. That dictionary is reached in three ways: Settings_1 stores it as flat XML, a
' binding source wraps it for the data form, and SetPropertyValue writes into it.
' GenerateMultipleProperties turns each price point type into a form entry backed by Settings_1.
' The binding overrides send any name that is not a real property of this class to the dictionary.
Imports garleDor.Data
Imports System.Xml.Linq
Imports garleDor.Interfaces
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Rules
Imports System.Reflection
Imports garleDor.Simplifynet


<Serializable()>
Public NotInheritable Class Swing_Point_Solutions_Input_Candlesticks
	Inherits Swing_Point_Solutions_Input_BaseClass

	''' <summary>
	''' Keys are price point type names or other dynamic names, and values are raw strings.
	''' Settings_1, InnerBindingSource and SetPropertyValue all read and write this same instance.
	''' </summary>
	Private InnerDynamicSettings As New Dictionary(Of String, String)
	''' <summary>
	''' Wraps the dictionary above, so edits made through data binding go straight into
	''' InnerDynamicSettings.
	''' </summary>
	Private InnerBindingSource As New GenericSettingsBindingSource(InnerDynamicSettings)

#Region "Input Controls"

#Region "Nasty Deign"

#Region "Special code to pick show or hide properties"
	''' <summary>
	''' Writes one child element per entry under "root", named by the key; a null or empty value
	''' gives an empty element. Example: {Close:"1", Open:""} becomes
	''' &lt;root&gt;&lt;Close&gt;1&lt;/Close&gt;&lt;Open /&gt;&lt;/root&gt;. A key that is not a
	''' valid XML name makes XElement throw.
	''' </summary>
	Private Function GetXML(ByVal A As Dictionary(Of String, String)) As String
		Dim xmlDoc As New XDocument
		Dim root As New XElement("root")
		For Each v In A
			Dim keyElement = New XElement(v.Key)
			If Not String.IsNullOrEmpty(v.Value) = True Then
				keyElement.Value = v.Value
			End If
			root.Add(keyElement)
		Next
		xmlDoc.Add(root)
		Return xmlDoc.ToString
	End Function

	''' <summary>
	''' Clears the dictionary and refills it from the children of the first node, reversing GetXML.
	''' Nothing or an empty string leaves the dictionary untouched.
	''' </summary>
	Private Sub ApplyXDocument(ByVal A As Dictionary(Of String, String), xmlstring As String)
		If xmlstring <> Nothing Then
			A.Clear()
			' Whitespace is ignored so that FirstNode is the root element rather than an
			' indentation text node.
			Dim settings As New System.Xml.XmlReaderSettings With {.IgnoreWhitespace = True}
			Dim xml = System.Xml.XmlReader.Create(New System.IO.StringReader(xmlstring), settings)
			Dim xdoc = XDocument.Load(xml)
			Dim root = CType(xdoc.FirstNode, XElement)
			For Each element In root.Elements
				' Empty elements read back as "", so an entry that had no value returns as an
				' empty string; a repeated element name keeps the last value.
				A(element.Name.LocalName) = element.Value
			Next
		End If
	End Sub
#End Region

#End Region

	Public Sub New()
	End Sub


#End Region

#Region "General"

#Region "Do not show in display"
	<HideFormMember()>
	Public Overrides Property Include As SignalOutputItem.BuySellInclusionFilter
#End Region

	<Display(Description:="Specifies what signal to emit when the criteria is 'TRUE'.", Order:=-1)>
	<FormSeparator("General")>
	Public Property Signals As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Trend_Up

	<DataFormGenerateMulitpleProperties>
	<FormCustomControl(FormCustomControlAttribute.EnumCustomControl.Multiple)>
	<FormSeparator("Composite Data Point Types")>
	<HideSettingFromAddinAutoTitleDisplay()>
	Public Property Settings_1 As String
		Get
			Return GetXML(InnerDynamicSettings)
		End Get
		Set(ByVal value As String)
			ApplyXDocument(InnerDynamicSettings, value)
		End Set
	End Property


	<FormSeparator("Relative Level")>
	<Display(Description:="Specifies the accuracy of candlestick calculation of critical points. Higher numbers yield a coarse set of data points, while lower number yield a refined data set.")>
	Public Property Tolerance As Decimal = 0.05D

	<FormDisplayTrigger>
	Public Property Point_1 As SimplifyUtility.EnumCriticalPointType = SimplifyUtility.EnumCriticalPointType.Last_Swing_Up

	<Display(Name:="Custom_Point_Index 1", Description:="Specifies a point. 0 represents the last point, while 5 would represent 5 points from the current point. If the index ( i.e. 17 ) doesn't exist the solutions is false.")>
	Public Property Relative_Level_Custom_Point_Index_1 As Integer


	<FormDisplayTrigger>
	Public Property Point_2 As SimplifyUtility.EnumCriticalPointType = SimplifyUtility.EnumCriticalPointType.Second_From_Last_Swing_Up


	<Display(Name:="Custom_Point_Index 2", Description:="Specifies a point. 0 represents the last point, while 5 would represent 5 points from the current point. If the index ( i.e. 17 ) doesn't exist the solutions is false.")>
	Public Property Relative_Level_Custom_Point_Index_2 As Integer

	Public Property Point_1_Relative_to_Point_2 As DataHelper.EnumLevelAboveBelowType

#End Region

#Region "Data Functions"

	''' <summary>
	''' Reuses Settings_1's PropertyInfo once per EnumPricePointType name, so each price point shows
	''' as its own form entry. It then adds this class's read/write properties, and CanAddproperty
	''' drops Settings_1 itself from that list.
	''' </summary>
	Public Overrides Function GenerateMultipleProperties(p As PropertyInfo) As List(Of PropertyInfoShell)
		Dim Properties As New List(Of PropertyInfoShell)
		Dim NewPropertyInfo As PropertyInfo = GetPropertyInfo("Settings_1")


		For Each enumItem In [Enum].GetValues(HistoricalDataPoint.EnumPricePointType.Close.GetType)
			Dim enumName = CType(enumItem, HistoricalDataPoint.EnumPricePointType)
			Properties.Add(New PropertyInfoShell(NewPropertyInfo, enumName.ToString, Me))
		Next

		For Each Pinfo In Me.GetType.GetProperties
			If CanReadWrite(Pinfo) AndAlso CanAddproperty(Pinfo.Name) Then Properties.Add(New PropertyInfoShell(Pinfo, Me))
		Next
		Return Properties
	End Function

	''' <summary>
	''' Names with no real property here, such as the price point names, bind to InnerBindingSource;
	''' real properties bind to this object.
	''' </summary>
	Public Overrides Function GetAlternateDataBindingSource(p As PropertyInfo) As Object
		Dim pi = GetPropertyInfo(p.Name)
		If pi Is Nothing Then Return InnerBindingSource
		Return Me
	End Function

	''' <summary>
	''' Applies the same routing as GetAlternateDataBindingSource and returns the PropertyInfo taken
	''' from whichever source matches.
	''' </summary>
	Public Overrides Function GetPropertyInfoForCustomDatabinding(SourceObject As Object, PropertyName As String) As PropertyInfo
		If GetPropertyInfo(PropertyName) Is Nothing Then
			Return GetPropertyInfo(InnerBindingSource, PropertyName)
		Else
			Return GetPropertyInfo(Me, PropertyName)
		End If
	End Function


	Public Overrides Function GetData(e As Swing_Point_Solutions_Input) As SignalOutput
		' Pulls the connection and then the values from the shared input into this instance before
		' evaluating it.
		ConnectFrom(e)
		CopyFrom(e)
		Return GetData(Me)
	End Function


	Public Overloads Function GetData(e As Swing_Point_Solutions_Input_Candlesticks) As SignalOutput
		Dim result As New SignalOutput
		' The input's errors replace any in the result; "Check input" is added when they carry
		' none, so an invalid result never comes back without an error.
		If e.IsValid = False Then
			result.Errors.Clear()
			result.Errors.Add(e.Errors)
			If result.Errors.HasErrors = False Then
				result.Errors.Add("Check input")
			End If
			Return result
		End If

		Return result
	End Function

	Public Overrides ReadOnly Property SubTitle() As String
		Get
			Return GetAutoInputTitle()
		End Get
	End Property

	Public Overrides Function IsSafeRequest() As Boolean
		Return True
	End Function

	Public Overrides Function CanAddproperty(PropertyName As String) As Boolean
		Select Case PropertyName
			Case "Settings_1"
				Return False
			Case Else
				Return MyBase.CanAddproperty(PropertyName)
		End Select
	End Function

	''' <summary>
	''' A name that is not a real property is stored as a string, added or overwritten in the
	''' dictionary; a real property is set through reflection.
	''' </summary>
	Public Overrides Sub SetPropertyValue(PropertyName As String, Value As Object)
		If GetPropertyInfo(PropertyName) Is Nothing Then
			If InnerDynamicSettings.ContainsKey(PropertyName) Then
				InnerDynamicSettings(PropertyName) = CStr(Value)
			Else
				InnerDynamicSettings.Add(PropertyName, CStr(Value))
			End If
		Else
			SuperSubBaseAbstract.SetPropertyByName(Me, PropertyName, Value)
		End If
	End Sub
#End Region

End Class
