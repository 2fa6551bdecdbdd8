' Two scanner-related classes live here. FinScan downloads a screener web page, turns the first
' innermost HTML table whose text contains "Ticker" and "No." into a DataTable, and maps that
' table's second column to Quote objects. Script_AddinInput holds a script's code and saved editor
' state, compiles the script on demand, and caches an instance of the script's input type in
' _ScriptInputObject. Form settings that match no property of the class are kept as strings in
' InnerDynamicSettings and round-trip as XML through Settings_1. The Version flag makes sure those
' settings are copied onto the script object only once, and InputObjectState saves the object
' again before report data changes.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Interfaces
Imports garleDor.Provider
Imports System.ComponentModel.DataAnnotations
Imports HtmlAgilityPack
Imports System.Reflection
Imports garleDor.Scripting

Public NotInheritable Class FinScan
    Inherits ScannerProvider

    ''' <summary>
    ''' GetData runs outside the Try, so download or parse exceptions reach the caller. Only
    ''' failures while turning rows into quotes are caught, and then the list keeps the quotes added
    ''' before the failure. When no table was found, Data is Nothing and the result is an empty
    ''' list.
    ''' </summary>
    Public Function GetScannerResultsOnDemand(ByVal e As FinScanInput) As List(Of Quote)
        Dim result As New List(Of Quote)

        Dim output As ScannerProviderOutput = Me.GetData(e)

        Try
            If Not (output Is Nothing) Then
                If Not output.Data Is Nothing Then
                    For Each row In output.Data.Rows
                        ' SymbolColumnIndex is set to 1 by GetData, so the symbol is read from the
                        ' second column of each parsed row.
                        result.Add(New Quote(CStr(row(output.SymbolColumnIndex))))
                    Next
                End If
            End If
        Catch ex As Exception

        End Try

        Return result
    End Function


    ''' <summary>
    ''' A new AddinClassInfo is built on every read of this property, so callers never share one
    ''' instance.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Dim info As New AddinClassInfo
            With info
                .Title = "[i] garleDor Market Scan"
                .Description = "Filters stocks based on user-defined metrics."
                .UniqueGUID = "4B382E78-FE94-42A3-B00A-F32E57A751AB"
                .AddinType = AddinClassInfo.EnumAddinType.ScannerDirectoryService
                .Released = New Date(2014, 4, 25)
            End With

            Return info
        End Get
    End Property

    ''' <summary>
    ''' Always returns a non-null output object. Data and SymbolColumnIndex are set only when
    ''' ExtractData found a matching table.
    ''' </summary>
    Public Function GetData(ByVal e As FinScanInput) As ScannerProviderOutput
        Dim result As ScannerProviderOutput = New ScannerProviderOutput()
        Dim wClient As String = DownloadData(e.GetURL)

        Dim ds As DataSet = ExtractData(wClient)

        ' ExtractData always returns a DataSet, but it has zero tables when no HTML table matched,
        ' so the count check is what detects "nothing found".
        If Not (ds Is Nothing) AndAlso ds.Tables.Count > 0 Then
            result.Data = ds.Tables(0)
            result.SymbolColumnIndex = 1
        End If

        Return result
    End Function

    ''' <summary>
    ''' In VB, comparing a string to Nothing is also true for "", so both a Nothing URL and an empty
    ''' URL fall back to the default screener page.
    ''' </summary>
    Private Function DownloadData(ByVal strSource As String) As String
        Using wClient As System.Net.WebClient = New System.Net.WebClient()

            wClient.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")

            If strSource = Nothing Then
                strSource = "http://finviz.com/screener.ashx?v=111"
            End If
            Return wClient.DownloadString(strSource)
        End Using
    End Function

    ''' <summary>
    ''' The page is parsed with HtmlAgilityPack, and only tables that contain no nested table are
    ''' examined. The first one whose text contains both headings becomes the single table in the
    ''' returned DataSet. Its rows are rebuilt by splitting the raw inner HTML rather than by
    ''' walking the DOM.
    ''' </summary>
    Private Function ExtractData(str As String) As DataSet


        Dim ds As New DataSet

        Dim htmlSnippet As New HtmlDocument()
        htmlSnippet.LoadHtml(str)

        Dim dt As New DataTable
        Dim xDR As DataRow
        Dim xpath As String = "//table[not(.//table)]"

        For Each htmlNode As HtmlNode In htmlSnippet.DocumentNode.SelectNodes(xpath)

            ' Both sides are upper-cased, so the heading match ignores case.
            If htmlNode.InnerText.ToUpper.Contains("Ticker".ToUpper) AndAlso htmlNode.InnerText.ToUpper().Contains("No.".ToUpper) Then
                dt = New DataTable
                ' htmlSnippet is reloaded below with each row fragment. This is acceptable only
                ' because the Exit For after the table is processed stops the outer loop over the
                ' original nodes.
                str = htmlNode.InnerHtml

                ' Splitting on "<tr" strips each row's tag start. For example,
                ' "<tr><td>No.</td><td>Ticker</td></tr><tr><td>1</td><td>A</td></tr>" gives
                ' "><td>No.</td><td>Ticker</td></tr>" and "><td>1</td><td>A</td></tr>", and each
                ' piece is re-prefixed with "<tr " below. RemoveEmptyEntries drops the empty piece
                ' before a leading "<tr".
                Dim r() As String = str.Split(New String() {"<tr"}, StringSplitOptions.RemoveEmptyEntries)
                Dim iCount As Integer = 0


                For Each sstr In r

                    ' Fragments that are only whitespace (text between rows) are skipped and are
                    ' not counted by iCount.
                    If sstr.Trim <> Nothing Then

                        ' The closing tag is appended so that each fragment parses on its own as
                        ' one complete row element.
                        If Not sstr.EndsWith("</tr>") Then
                            sstr += "</tr>"
                        End If

                        htmlSnippet.LoadHtml("<tr " + sstr)

                        ' iCount counts non-blank fragments, so the first one is taken as the
                        ' header row and every later one as data.
                        If iCount = 0 Then 'Create Columns
                            For Each htmlDOMNode In htmlSnippet.DocumentNode.SelectNodes("tr").FirstOrDefault().SelectNodes("td")

                                Try
                                    ' Column names are the cell texts with spaces removed. A
                                    ' duplicate name makes Columns.Add throw, and the fallback
                                    ' then adds a default-named column so that column positions
                                    ' still line up with cell positions.
                                    dt.Columns.Add(htmlDOMNode.InnerText.Replace(" ", ""))
                                Catch ex As Exception
                                    dt.Columns.Add()
                                End Try

                            Next
                        Else
                            ' Cells are assigned by position. A row with more cells than there are
                            ' columns throws on the extra cells, which are then dropped. A row
                            ' with fewer cells leaves the remaining columns DBNull.
                            xDR = dt.NewRow
                            Dim icolcount As Integer = 0

                            For Each htmlDOMNode In htmlSnippet.DocumentNode.SelectNodes("tr").FirstOrDefault().SelectNodes("td")


                                Try
                                    xDR(icolcount) = htmlDOMNode.InnerText
                                Catch ex As Exception
                                End Try

                                icolcount += 1
                            Next
                            dt.Rows.Add(xDR)
                        End If

                        iCount += 1
                    End If

                Next

                ' Only this first matching table is added; Exit For ignores any later matches.
                ds.Tables.Add(dt)
                Exit For
            End If
        Next

        Return ds
    End Function

End Class

''' <summary>
''' Form input object for a script add-in. The editor shows its own properties plus properties
''' generated from the compiled script's input object, and it persists both kinds as strings.
''' </summary>
<Serializable()>
Public Class Script_AddinInput
    Inherits StrategyUtilityInput
    Implements IDataformSupportActionButtonResponse, IRequestFormRedraw, ISupportScriptRuntime, IDataFormGenerateMultipleProperties, IDataFormGeneratePropertyInfo, IHandleOnBeforeFormRedraw, IDataFormAlternateDataBindingSource, IHandleOnBeforeReportDataChanged


    Public Overrides Function GetIconName(ByVal classInfo As AddinClassInfo) As String
        Return "Advanced_Script_Addin.png"
    End Function

    ''' <summary>
    ''' Interval, Symbol and Time_Span are plain backing-field overrides that are hidden from the
    ''' form.
    ''' </summary>
    Dim _Interval As HistQuoteDataBaseRequest.EnumBarInterval
    <HideFormMemberAttribute()>
    Public Overrides Property Interval() As HistQuoteDataBaseRequest.EnumBarInterval
        Get
            Return _Interval
        End Get
        Set(ByVal value As HistQuoteDataBaseRequest.EnumBarInterval)
            _Interval = value
        End Set
    End Property

    Dim _Symbol As String
    <HideFormMemberAttribute()>
    Public Overrides Property Symbol() As String
        Get
            Return _Symbol
        End Get
        Set(ByVal value As String)
            _Symbol = value
        End Set
    End Property

    Dim _Time_Span As HistQuoteDataBaseRequest.EnumBarTimeSpan
    <HideFormMemberAttribute()>
    Public Overrides Property Time_Span() As HistQuoteDataBaseRequest.EnumBarTimeSpan
        Get
            Return _Time_Span
        End Get
        Set(ByVal value As HistQuoteDataBaseRequest.EnumBarTimeSpan)
            _Time_Span = value
        End Set
    End Property

    Dim _Script As String

    ''' <summary>
    ''' Version 0 means InnerDynamicSettings have not yet been applied to the script object. It
    ''' becomes 1 either when a saved InputObjectState is loaded into the object or after
    ''' GetPopulatedScriptInputObject applies the settings. While it is above 0, Settings_1 reads as
    ''' "" and the settings are not applied again.
    ''' </summary>
    <HideFormMemberAttribute()>
    Public Property Version As Short = 0



    ''' <summary>
    ''' Pressing this button reaches ProcessActionButton with "Refresh_Form", which raises
    ''' OnRequestFormRedraw.
    ''' </summary>
    <ActionButton(),
HideDisplayPropertyExtensionControl(),
FormHideInputControl(),
Display(Description:="Press to refresh form", Order:=-20001)>
    Public Property Refresh_Form As String
    <HideFormMemberAttribute()>
    Public Property Runtime_Mode As AddInConnectionBase.EnumRuntimeMode

    <HideDisplayPropertyExtensionControl(),
HideSettingFromAddinAutoTitleDisplay(),
Display(Order:=100000),
FormCustomControlAttribute(FormCustomControlAttribute.EnumCustomControl.ScriptingControl, "ScriptingControlState")>
    Public Shadows Property Script() As String
        Get
            Return _Script

        End Get
        Set(ByVal value As String)
            ' Only a real change clears the cached script object, which forces the next
            ' GetScriptInputObject call to recompile from the new code.
            If Not _Script = value Then
                _Script = value
                _ScriptInputObject = Nothing
                NotifyChange("Script")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Editor state XML. GetScriptInputObject requires it to contain a "garleDor.Scripting.Script"
    ''' element.
    ''' </summary>
    <HideFormMemberAttribute(), HideSettingFromAddinAutoTitleDisplay()>
    Public Property ScriptingControlState As String


    Public Overrides ReadOnly Property SubTitle() As String
        Get
            ' Always a single space.
            Return String.Format(" ")
        End Get
    End Property
    ''' <summary>
    ''' Returns a flag indicating to the caller whether this object is in a
    ''' safe state to be serialized. Caller must check this prior to serialization
    ''' of this object.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Returns a flag controlling whether or not a specific source in the given Datagrid
    ''' gets added from the Add Additional Property dialog.
    ''' </summary>
    Public Function CanAddproperty(PropertyName As String) As Boolean
        ' The match is case-sensitive, and "Flag_Color" is the only name refused.
        Select Case PropertyName
            Case "Flag_Color"
                Return False
            Case Else
                Return True
        End Select
    End Function
    ''' <summary>
    ''' Cleared by the Script setter, filled by GetScriptInputObject, and also writable through
    ''' InnerInputObject.
    ''' </summary>
    Private _ScriptInputObject As IScriptingAddInConnection 'instantiated script object
    ''' <summary>
    ''' Returns the current script object associated with this utility. If the script is valid and an object cannot be instantiated an exception will be thrown.
    ''' If this object was initialized and loaded from XML this function will populate the dynamic portions of the object.
    ''' </summary>
    Public Function GetScriptInputObject() As IScriptingAddInConnection Implements Interfaces.ISupportScriptRuntime.GetScriptInputObject

        'a script object already had been instantiated, use the same one
        If Not _ScriptInputObject Is Nothing Then Return _ScriptInputObject

        ' Needs both the script text and a saved control state containing a
        ' "garleDor.Scripting.Script" element. Otherwise Nothing is returned and nothing is
        ' cached.
        If Not String.IsNullOrEmpty(Script) AndAlso Not String.IsNullOrEmpty(ScriptingControlState) AndAlso ScriptingControlState.Contains("garleDor.Scripting.Script") Then

            'populate script base object from the stored XML which contains a copy of RTF
            Try
                ' The stored element provides the script metadata; the code itself and the runtime
                ' mode come from this object's properties.
                Dim _store As ScriptMC = New ScriptMC()
                Dim stateDocument = Xml.Linq.XDocument.Load(New IO.StringReader(ScriptingControlState))
                _store.Load(stateDocument.Descendants("garleDor.Scripting.Script").FirstOrDefault())

                'Set script specific uncoupled objects
                _store.Code = Script
                _store.Runtime_Mode = Runtime_Mode
                _store.IncludeDebugInformation = _store.IsDebugMode

                'Set the strategy ID in the case that the dynamic dll is a module based strategy
                If StrategyID = Nothing Then StrategyID = _store.ItemGUID
                _store.ItemGUID = Me.StrategyID

                ' A Nothing assembly returns Nothing without caching anything, so the next call
                ' tries to compile again.
                Dim scriptAssembly As Assembly = ScriptingHelper.GetScriptTypeCompiledAssembly(_store).Data
                If scriptAssembly Is Nothing Then
                    Return Nothing
                End If

                'find the main class reference
                Dim mainClassTypename As String = ScriptBase.ScriptMainClassTypename()
                ' Both the type and the method are found by substring match on their names, and
                ' the first hit wins.
                Dim type As Type = scriptAssembly.GetTypes.FirstOrDefault(Function(t As Type) t.FullName.Contains(mainClassTypename))
                If type Is Nothing Then Return Nothing

                'find the main entry function
                Dim functionname As String = ScriptBase.ScriptEntryFunctionName()
                Dim ctor As MethodInfo = type.GetMethods.FirstOrDefault(Function(n As MethodInfo) n.Name.Contains(functionname))
                If ctor Is Nothing Then Return Nothing 'must have a matching script function

                'find the entry function's first parameter
                Dim ctorParameter As ParameterInfo = ctor.GetParameters.FirstOrDefault()
                If ctorParameter Is Nothing Then Return Nothing

                'create the instance
                Try
                    ' If the created object does not implement IScriptingAddInConnection, CType
                    ' throws, the inner Catch returns Nothing, and the cache stays empty.
                    _ScriptInputObject = CType(scriptAssembly.CreateInstance(ctorParameter.ParameterType.FullName, True), IScriptingAddInConnection)
                    ' A non-empty saved state is loaded into the new object, and Version becomes 1
                    ' so the dynamic settings do not overwrite the restored values.
                    If _InputObjectState <> Nothing AndAlso Not _ScriptInputObject Is Nothing Then
                        CType(_ScriptInputObject, SuperSubBaseAbstract).LoadFromXMLPart(_InputObjectState)
                        Me.Version = 1
                    End If

                Catch ex As Exception
                    Return Nothing
                End Try

            Catch ex As Exception
                Return Nothing
            End Try

        Else
            Return Nothing
        End If

        Return _ScriptInputObject
    End Function
    ''' <summary>
    ''' Returns the property info pack for the given name. Enables the override abilities on certain properties
    ''' </summary>
    Public Function GeneratePropertyInfo(p As String) As PropertyInfoShell _
        Implements IDataFormGeneratePropertyInfo.GeneratePropertyInfo

        Dim pi As PropertyInfoShell = Nothing

        ' Returns Nothing when no script object can be obtained. Otherwise the named property is
        ' looked up on the script object and wrapped with that object as its binding target.
        _ScriptInputObject = GetScriptInputObject()
        If Not _ScriptInputObject Is Nothing Then

            Dim pat As Reflection.PropertyInfo = SuperSubBaseAbstract.GetPropertyInfo(_ScriptInputObject, p)

            pi = New PropertyInfoShell(pat, _ScriptInputObject)
        End If
        Return pi

    End Function

    ''' <summary>
    ''' Returns the list of properties as a data form input for a given propery info. Used to unpack subgroups of properties for views that are acting as formsinput object
    ''' </summary>
    Public Function GenerateMultipleProperties(p As PropertyInfo) As List(Of PropertyInfoShell) _
        Implements IDataFormGenerateMultipleProperties.GenerateMultipleProperties

        'the list result to fill
        Dim result As List(Of PropertyInfoShell) = New List(Of PropertyInfoShell)

        ' Only properties declared directly on the script object's runtime type are listed. Those
        ' carrying DataFormGenerateMulitplePropertiesAttribute are expanded by the script object
        ' itself when it implements the same interface; all others are wrapped one-to-one.
        _ScriptInputObject = GetScriptInputObject()
        If Not _ScriptInputObject Is Nothing Then

            'get the sub properties
            Dim subProps As List(Of PropertyInfo) = Me.GetSubPropertyList(_ScriptInputObject)

            'append each sub property including the sub sub objects
            For Each pinfo As PropertyInfo In subProps

                'sub sub property
                If TypeOf (_ScriptInputObject) Is IDataFormGenerateMultipleProperties AndAlso System.Attribute.IsDefined(pinfo, GetType(DataFormGenerateMulitplePropertiesAttribute), True) Then
                    result.AddRange(DirectCast(_ScriptInputObject, IDataFormGenerateMultipleProperties).GenerateMultipleProperties(pinfo))
                Else
                    result.Add(New PropertyInfoShell(pinfo, _ScriptInputObject))
                End If
            Next

        End If

        Return result
    End Function

#Region "Implements Scripting Input Object"
    Public Event OnRequestFormRedraw(ByVal obj As Object) Implements IRequestFormRedraw.OnRequestFormRedraw

#End Region

    ''' <summary>
    ''' Builds a "root" element with one child per key, skipping Nothing values, so each key must be
    ''' a valid XML name. Before storing, "&amp;lt;" and "&amp;gt;" are turned back into "&lt;" and
    ''' "&gt;" and double quotes become single quotes; for example a "b" is stored as a 'b'.
    ''' </summary>
    Private Function DictionaryToXml(ByVal dic As Dictionary(Of String, String)) As String
        Dim xd As New Xml.Linq.XDocument
        Dim xmlex As New Xml.Linq.XElement("root")
        For Each itm In dic
            If Not itm.Value Is Nothing Then
                xmlex.Add(New Xml.Linq.XElement(itm.Key, itm.Value.Replace("&lt;", "<").Replace("&gt;", ">").Replace(""""c, "'"c)))
            End If
        Next
        xd.Add(xmlex)
        Return xd.ToString
    End Function

    ''' <summary>
    ''' A Nothing or empty string leaves the dictionary untouched. Otherwise the dictionary is
    ''' cleared and refilled in place, so the same instance is kept.
    ''' </summary>
    Private Sub XmlToDictionary(ByVal dic As Dictionary(Of String, String), ByVal strxml As String)
        If strxml <> Nothing Then
            dic.Clear()
            Dim xrs As New System.Xml.XmlReaderSettings
            xrs.IgnoreWhitespace = True
            xrs.IgnoreComments = True
            xrs.IgnoreProcessingInstructions = True
            ' Turning every double quote into a single quote still yields valid XML attributes and
            ' matches the quote replacement done by DictionaryToXml.
            strxml = strxml.Replace(""""c, "'"c)
            Dim xmlex As Xml.Linq.XElement = CType(Xml.Linq.XDocument.Load(Xml.XmlReader.Create(New IO.StringReader(strxml), xrs)).FirstNode, Xml.Linq.XElement)
            For Each itm In xmlex.Elements
                ' An element that has no text but has child markup stores its first child node as
                ' XML text; for example <k><sub/></k> stores "<sub />".
                If itm.Value = Nothing AndAlso itm.FirstNode IsNot Nothing Then
                    dic.Item(itm.Name.LocalName) = itm.FirstNode.ToString
                Else
                    dic.Item(itm.Name.LocalName) = itm.Value
                End If
            Next
        End If
    End Sub

    Public Sub ProcessActionButton(ByVal PropertyName As String) Implements IDataformSupportActionButtonResponse.ProcessActionButton
        Try
            ' Any other property name is ignored.
            Select Case PropertyName
                Case "Refresh_Form"

                    RaiseEvent OnRequestFormRedraw(Me)
            End Select

        Catch ex As Exception

        End Try
    End Sub

    Public Function GetAlternateDataBindingSource(ByVal p As PropertyInfo) As Object Implements IDataFormAlternateDataBindingSource.GetAlternateDataBindingSource
        Dim SourceObject As Object = Me
        ' A name that is not a property of this class is a dynamically added script setting, so it
        ' binds to the dictionary-backed source instead.
        If GetPropertyInfo(p.Name) Is Nothing Then 'must be a dynamically added property to the script object
            SourceObject = InnerBindingSource
        End If
        Return SourceObject

    End Function

    <FormSeparator("Script Input Parameters"), HideSettingFromAddinAutoTitleDisplay(), DataFormGenerateMulitplePropertiesAttribute()>
    Public Property Settings_1() As String

        Get
            ' Once Version is above 0, the settings already live on the script object and its
            ' saved state, so no dictionary XML is emitted.
            If Me.Version > 0 Then
                Return ""
            Else
                Return DictionaryToXml(InnerDynamicSettings)
            End If
        End Get
        Set(ByVal Val As String)
            XmlToDictionary(InnerDynamicSettings, Val)
        End Set
    End Property

    ''' <summary>
    ''' Holds the string values of script properties, keyed by property name; SetPropertyValue and
    ''' the Settings_1 setter fill it.
    ''' </summary>
    Private InnerDynamicSettings As New Dictionary(Of String, String)
    Private InnerBindingSource As New GenericSettingsBindingSource(InnerDynamicSettings)


    ''' <summary>
    ''' The XML save state of the script data object
    ''' </summary>
    <HideSettingFromAddinAutoTitleDisplay()> <HideFormMemberAttribute()> Public Property InputObjectState() As String
        Get
            Return _InputObjectState
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing or "" is ignored, so a saved state can only be replaced, never
            ' cleared, through this setter.
            If value <> Nothing Then _InputObjectState = value
        End Set
    End Property
    Dim _InputObjectState As String

    Private Property InnerInputObject() As Object
        Get
            Return CType(_ScriptInputObject, Object)
        End Get
        Set(ByVal value As Object)
            _ScriptInputObject = CType(value, IScriptingAddInConnection)
        End Set
    End Property

    ''' <summary>
    ''' Gets or creates the script object and copies the dictionary settings onto it once. It
    ''' returns Nothing when the object cannot be built or when an unexpected exception occurs.
    ''' </summary>
    Friend Function GetPopulatedScriptInputObject() As Object

        'get the input script object if it has not yet been instantiated
        Try

            If Me.InnerInputObject Is Nothing Then
                Me.InnerInputObject = Me.GetScriptInputObject
            End If


            'the input object has already transformed the dynamic settings into actionable values
            If Me.Version > 0 Then
                Return Me.InnerInputObject
            End If

            ' Sets Version to 1 only when an object exists, so with no script object the settings
            ' stay pending for a later call.
            If Not Me.InnerInputObject Is Nothing Then

                Dim publicProperties As List(Of Reflection.PropertyInfo) = Me.GetSubPropertyList(Me.InnerInputObject)

                Dim tempAbstraction As BaseAbstract = New BaseAbstract

                For Each pinfo As Reflection.PropertyInfo In publicProperties
                    Try
                        'have the dynamic property bag specify the property in question
                        If Me.InnerDynamicSettings.ContainsKey(pinfo.Name) Then

                            ' Sub-object properties are created when null and then loaded from the
                            ' setting's XML text; simple properties are set from the string value.
                            ' Each property has its own Try, so one bad setting does not stop the
                            ' rest.
                            If pinfo.PropertyType.IsSubclassOf(GetType(SuperSubBaseAbstract)) Then
                                If CType(Me.InnerInputObject, SuperSubBaseAbstract).GetValue(pinfo) Is Nothing Then CType(Me.InnerInputObject, SuperSubBaseAbstract).SetProperty(pinfo, SuperSubBaseAbstract.CreateObjectInstance(pinfo.PropertyType.FullName))
                                CType(CType(Me.InnerInputObject, SuperSubBaseAbstract).GetValue(pinfo), SuperSubBaseAbstract).LoadFromXMLPart(Me.InnerDynamicSettings.Item(pinfo.Name))

                            Else
                                tempAbstraction.SetProperty(Me.InnerInputObject, pinfo, Me.InnerDynamicSettings.Item(pinfo.Name))
                            End If
                        End If
                    Catch
                    End Try

                Next

                'this will prevent this data initialization from happening again.
                Me.Version = 1
            End If


            Return Me.InnerInputObject
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Comparing DeclaringType with the runtime type excludes inherited properties, which leaves
    ''' only the ones the script itself declares.
    ''' </summary>
    Private Function GetSubPropertyList(ByVal scriptInputObject As IScriptingAddInConnection) As List(Of Reflection.PropertyInfo)

        'returns the referenced property
        Return scriptInputObject.GetType.GetProperties.Where(Function(c As Reflection.PropertyInfo) c.DeclaringType Is scriptInputObject.GetType()).ToList

    End Function


    Public Function GetPropertyInfoForCustomDatabinding(ByVal SourceObject As Object, ByVal PropertyName As String) As Reflection.PropertyInfo Implements IDataFormGenerateMultipleProperties.GetPropertyInfoForCustomDatabinding
        Try
            ' If no populated object is available, the NullReferenceException is caught and
            ' Nothing is returned.
            Return GetPopulatedScriptInputObject().GetType.GetProperty(PropertyName)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Names that are not properties of this class are stored as strings in InnerDynamicSettings,
    ''' adding or overwriting the entry. Known names go through SetPropertyByName, and any exception
    ''' is discarded.
    ''' </summary>
    Public Sub SetPropertyValue(ByVal PropertyName As String, ByVal Value As Object) Implements IDataFormGenerateMultipleProperties.SetPropertyValue
        Try
            If GetPropertyInfo(PropertyName) Is Nothing Then
                If Me.InnerDynamicSettings.ContainsKey(PropertyName) Then
                    Me.InnerDynamicSettings.Item(PropertyName) = CStr(Value)
                Else
                    Me.InnerDynamicSettings.Add(PropertyName, CStr(Value))
                End If
            Else
                SetPropertyByName(PropertyName, Value)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes the field directly, bypassing the InputObjectState setter; with no script object, the
    ''' previous state is kept.
    ''' </summary>
    Private Sub ProcessInputObjectState()
        If Not Me.InnerInputObject Is Nothing Then
            Me._InputObjectState = CType(Me.InnerInputObject, SuperSubBaseAbstract).Save().ToString
        End If
    End Sub

    Public Sub OnBeforeFormRedraw() Implements IHandleOnBeforeFormRedraw.OnBeforeFormRedraw
    End Sub

    ''' <summary>
    ''' Snapshots the script object's current values before report data changes, so a later
    ''' GetScriptInputObject can restore them.
    ''' </summary>
    Public Sub OnBeforeReportDataChanged() Implements Interfaces.IHandleOnBeforeReportDataChanged.OnBeforeReportDataChanged
        ProcessInputObjectState()
    End Sub
End Class
