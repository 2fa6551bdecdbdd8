' Wraps one technical-line add-in as a swing-point input. Technical_Line picks the add-in, either
' as a short numeric moving-average code or as an add-in identifier. GetSolution scans this
' assembly once for TechnicalBase add-ins allowed on the price chart, resolves the choice, and
' caches one input object per identifier in _State. It keeps the active input in AssRef, which
' Solution_State saves as XML. The data form lists the chosen add-in's input properties with this
' class's own, and GetData copies these settings into that input, runs the add-in and turns its
' output into swing-point signals.
Imports garleDor.Data
Imports System.Xml.Linq
Imports garleDor.Interfaces
Imports System.Reflection
Imports garleDor.Rules
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Options

<Serializable()>
Public NotInheritable Class Swing_Point_Solutions_Input_Mutiple_Technicals
	Inherits Swing_Point_Solutions_Input_BaseClass
	Implements ISwing_Point_Solution
	Implements ICreateCustomDataFormList

	Public Overrides Function GetSolutionTitle() As String
		Return "Various Technical Lines"
	End Function

	''' <summary>
	''' GetSolution returns Nothing on any failure, so the call then throws and the title falls back
	''' to an empty string.
	''' </summary>
	Public Overrides Function GetAutoInputTitle() As String
		Try
			Return GetSolution.GetAutoInputTitle()
		Catch ex As Exception
			Return ""
		End Try
	End Function

	''' <summary>
	''' Supplies the options for Technical_Line as identifier and title pairs, building the list on
	''' first use.
	''' </summary>
	Public Function GetCustomDataFormList(PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements ICreateCustomDataFormList.GetCustomDataFormList
		GenerateList()
		Return AddinList
	End Function

	<FormSeparator("Data Source")>
	<FormDisplayReDrawTrigger>
	<GeneratesCustomListOnDataForm()>
	<Display(Order:=-1000)>
	<HideSettingFromAddinAutoTitleDisplay()>
	<FormDisplayTrigger()>
	Public Property Technical_Line As String = "3"

	Public ReadOnly Property Addins As List(Of AddinClassInfo)
		Get
			If _Addins Is Nothing Then _Addins = New List(Of AddinClassInfo)
			Return _Addins
		End Get
	End Property

	Private _Addins As List(Of AddinClassInfo)
	Public ReadOnly Property AddinList As List(Of KeyValuePair(Of String, String))
		Get
			If _AddinList Is Nothing Then _AddinList = New List(Of KeyValuePair(Of String, String))
			Return _AddinList
		End Get
	End Property

	Private _AddinList As List(Of KeyValuePair(Of String, String))

	''' <summary>
	''' Does nothing once AddinList has entries; if no type qualifies, the scan runs again on the
	''' next call. Each public, concrete TechnicalBase type is loaded, and only entries allowed on
	''' the price chart are kept. An add-in that implements IGenerateMulitpleAddins adds its dynamic
	''' entries instead of its own info.
	''' </summary>
	Private Sub GenerateList()
		If AddinList.Any = True Then Return 'already done.
		Dim ThisAssembly = Me.GetType.Assembly
		Dim BaseType As Type = GetType(TechnicalBase)
		Dim obj As Object = Nothing
		Dim Info = CType(Nothing, AddinClassInfo)
		For Each t In ThisAssembly.GetTypes
			If t.IsClass AndAlso Not t.IsAbstract AndAlso t.IsPublic AndAlso BaseType.IsAssignableFrom(t) Then
				Try
					obj = DataHelper.LoadAddin(ThisAssembly, t.FullName)
					If obj IsNot Nothing Then
						Info = CType(obj, IAddinClassInfo).AddinInfo
						If Info IsNot Nothing AndAlso obj IsNot Nothing Then
							Info.FullNameSpaceClassName = t.FullName
							' Takes the second comma-separated part of the assembly full name and
							' keeps the text after "=", which is the Version field in the standard
							' name format.
							Info.Version = t.Assembly.FullName.Split(CChar(","))(1).Split(CChar("="))(1)
							If TypeOf (obj) Is IGenerateMulitpleAddins Then
								CType(obj, IGenerateMulitpleAddins).GetDynamicAddinList.ToList.ForEach(Sub(a)
																										   If a.ChartType = AddinClassInfo.EnumChartType.AddinDisplayOnPriceChartAllowed Then
																											   AddinList.Add(New KeyValuePair(Of String, String)(a.UniqueGUID, a.Title))
																											   Addins.Add(CType(a.Copy, AddinClassInfo))
																										   End If
																									   End Sub)
							Else

								If Info.ChartType = AddinClassInfo.EnumChartType.AddinDisplayOnPriceChartAllowed Then
									AddinList.Add(New KeyValuePair(Of String, String)(Info.UniqueGUID, Info.Title))
									Addins.Add(CType(Info.Copy, AddinClassInfo))
								End If
							End If
							Tools.ToolSet.Dispose(obj)
						End If
					End If
				Catch
					Tools.ToolSet.Dispose(obj)
				End Try
			End If
		Next
	End Sub

	Public Overrides Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule
		Dim rule = New DataFormDisplayRule
		Dim subrules = New List(Of String)
		Return rule
	End Function

	''' <summary>
	''' Drops add-in properties whose name and type match a property of this class, so the merged
	''' form list has no duplicates, and also drops Flag_Color and SolutionData.
	''' </summary>
	Public Overloads Function CanAddproperty(p As PropertyInfo) As Boolean
		If Me.GetType.GetProperties.Any(Function(o) o.Name = p.Name AndAlso o.PropertyType.Equals(p.PropertyType)) Then Return False
		Select Case p.Name
			Case "Flag_Color", "SolutionData"
				Return False
			Case Else
				Return True
		End Select
	End Function

	''' <summary>
	''' Add-in input properties come first, bound to the add-in's input object, followed by the base
	''' class entries.
	''' </summary>
	Public Overrides Function GenerateMultipleProperties(p As PropertyInfo) As List(Of PropertyInfoShell)
		Dim Properties As New List(Of PropertyInfoShell)
		Dim x As InputBase = GetSolution
		If x IsNot Nothing Then
			For Each pi In x.GetType.GetProperties
				If CanReadWrite(pi) AndAlso CanAddproperty(pi) Then Properties.Add(New PropertyInfoShell(pi, x))
			Next
		End If


		Properties.AddRange(MyBase.GenerateMultipleProperties(p))
		Return Properties
	End Function

	Friend ReadOnly Property GetSolution As InputBase
		Get
			Try
				GenerateList()
				' Resolution runs only the first time a Technical_Line value is seen; after that
				' the cached state is reused.
				If Technical_Line <> Nothing AndAlso _State.ContainsKey(Technical_Line) = False Then
					If Technical_Line.Length < 5 Then
						' Example: "3" becomes 3 and is matched against MovingAverageListPlus. An
						' unknown code falls back to the first listed add-in, or Nothing if there
						' is none. Short text that is not a number makes CInt throw, and Nothing
						' is returned.
						Select Case CInt(Technical_Line)
							Case DataHelper.MovingAverageListPlus.Kalman_Filter : Technical_Line = "A4BF977D-B3AC-47D7-AFF9-DA5C7576C2AB"
							Case DataHelper.MovingAverageListPlus.VWAP : Technical_Line = "C4E22BB3-1F47-4878-B2FE-3245E653D653"
							Case DataHelper.MovingAverageListPlus.Tsf : Technical_Line = "7d888952-03c1-4ad5-bea7-89c4c12176fb"
							Case DataHelper.MovingAverageListPlus.Kama : Technical_Line = "c2c3a53a-4eae-4df8-8e17-05b664a9d5f5"
							Case DataHelper.MovingAverageListPlus.Ema : Technical_Line = "0e6bdaa3-3fd9-43fe-85ee-ca9267786f70"
							Case DataHelper.MovingAverageListPlus.Dema : Technical_Line = "366c9348-674e-427b-ada9-9066af8693cf"
							Case DataHelper.MovingAverageListPlus.Sma : Technical_Line = "78c187b3-35e7-4e1d-bede-1097e42433b0"
							Case DataHelper.MovingAverageListPlus.Wma : Technical_Line = "058c5e9b-f40d-46a1-b381-ac4af0761498"
							Case Else : Technical_Line = Addins.FirstOrDefault?.UniqueGUID
						End Select
					End If
					' AddinInfo must be set here, because GetState builds the input from it.
					If Addins.Any Then AddinInfo = Addins.FirstOrDefault(Function(a) a.UniqueGUID = Technical_Line)
					Dim NewState = GetState()
					' Only a successfully built state is cached, so a failure is tried again on
					' the next access.
					If NewState IsNot Nothing Then _State.Add(Technical_Line, NewState)
				End If

				' Replaces AssRef.Input only when it is missing or of another type, so an input
				' restored through Solution_State keeps its values. A missing key throws and the
				' property returns Nothing.
				If AssRef.Input Is Nothing OrElse CType(AssRef.Input, Object).GetType IsNot CType(_State.Item(Technical_Line), Object).GetType Then AssRef.Input = _State.Item(Technical_Line)

				Return AssRef.Input
			Catch ex As Exception
				Return Nothing
			End Try
		End Get
	End Property

	Private _State As New Dictionary(Of String, InputBase)
	Private Function GetState() As InputBase
		' If Technical_Line is empty, it takes AddinInfo's identifier; a Nothing AddinInfo throws
		' here, outside the Try.
		If Technical_Line = Nothing Then Technical_Line = AddinInfo.UniqueGUID
		Try
			Dim a = DataHelper.GetAddinInputObject(AddinInfo)
			If a IsNot Nothing Then Return CType(a, InputBase)
		Catch ex As Exception
		End Try
		Return Nothing
	End Function
	Public Overrides Function GetData(e As Swing_Point_Solutions_Input) As SignalOutput
		ConnectFrom(e)
		CopyFrom(e)
		Return GetData(Me)
	End Function

#Region "Data Form Unhider Code"

#Region "Nasty Deign"

	<HideFormMember()>
	Public Property Solution_State As String
		Get
			Return AssRef.Save.ToString
		End Get
		Set(value As String)
			AssRef.LoadFromXMLPart(value)
		End Set
	End Property
	Private _AssRef As InputAndAddinReference

	Public ReadOnly Property AssRef As InputAndAddinReference
		Get
			If _AssRef Is Nothing Then _AssRef = New InputAndAddinReference
			Return _AssRef
		End Get
	End Property

	Public Property AddinInfo As AddinClassInfo
		Get
			Return AssRef.Addin
		End Get
		Set(value As AddinClassInfo)
			AssRef.Addin = value
		End Set
	End Property


#End Region

#End Region

	''' <summary>
	''' Returns an empty TechnicalOutput when there is no input or the add-in cannot be loaded.
	''' Otherwise it copies this object's values and connection into the input and passes
	''' chart-request instructions to indicator inputs. It gives generic loaders the add-in tag,
	''' then calls the add-in's GetData late-bound.
	''' </summary>
	Friend Overloads Function GetData() As TechnicalOutput
		Dim x = AssRef.Input
		If x Is Nothing Then Return New TechnicalOutput

		Dim obj As Object = DataHelper.LoadAddin(AssRef.Addin)
		If obj Is Nothing Then Return New TechnicalOutput
		x.CopyFrom(Me)
		x.ConnectFrom(Me)
		If TypeOf (x) Is InputIndicatorBase Then CType(x, InputIndicatorBase).AdditionalChartRequestInstructions = Me.AdditionalChartRequestInstructions

		If TypeOf obj Is GenericTechnicalLoader Then CType(obj, GenericTechnicalLoader).AddinInfo.Tag = AssRef.Addin.Tag

		Return CType(obj.GetData(x), TechnicalOutput)
	End Function


	''' <summary>
	''' The argument is not used; the output comes from this instance's AssRef.
	''' </summary>
	Public Overloads Function GetData(e As Swing_Point_Solutions_Input_Mutiple_Technicals) As SignalOutput
		Return DataHelper.GenerateSwingPointSignals(GetData())
	End Function


	Public Overrides ReadOnly Property SubTitle() As String
		Get
			Return GetAutoInputTitle()
		End Get
	End Property

	Public Overrides Function IsSafeRequest() As Boolean
		Return True
	End Function

End Class
