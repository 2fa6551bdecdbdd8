' Builds a composite signal that fires only where several per-price-point calculations agree. A
' dictionary of string settings, keyed by price point type names, records which price point types
' are switched on. Settings_1 reads and writes that dictionary as XML, and the form-generation
' overrides route names that are not real properties to the dictionary's binding source. GetData
' loads the input, runs a general calculation once for each enabled price point type with relative
' level on, and keeps only the items whose date and signal type appear in every run.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Rules
Imports garleDor.Simplifynet

#Region " Composite "
<Serializable>
Public NotInheritable Class CriticalPointsAndVectorSolutionsInput_Composite
    Inherits CriticalPointsAndVectorSolutionsInput_BaseClass


#Region " Settings "
    ''' <summary>
    ''' Keys are price point type names and values are boolean text read with CBool in GetData; a
    ''' type whose key is absent counts as switched off.
    ''' </summary>
    Private InnerDynamicSettings As New Dictionary(Of String, String)
    Private InnerBindingSource As New GenericSettingsBindingSource(InnerDynamicSettings)
    ''' <summary>
    ''' Writes each entry as a child element of "root", named by its key and holding its value, so
    ''' {"Key":"True"} becomes &lt;root&gt;&lt;Key&gt;True&lt;/Key&gt;&lt;/root&gt;; an empty value
    ''' gives an empty element, and keys must be valid XML names.
    ''' </summary>
    Private Function SettingsToString(ByVal d As Dictionary(Of String, String)) As String
        Dim x As New System.Xml.Linq.XDocument
        Dim root As New System.Xml.Linq.XElement("root")
        Dim element As System.Xml.Linq.XElement
        For Each kvp As KeyValuePair(Of String, String) In d
            element = New System.Xml.Linq.XElement(kvp.Key)
            If Not String.IsNullOrEmpty(kvp.Value) Then element.Value = kvp.Value
            root.Add(element)
        Next
        x.Add(root)
        Return x.ToString
    End Function
    Private Sub StringToSettings(ByVal d As Dictionary(Of String, String), ByVal settings As String)
        ' In Visual Basic an empty string also equals Nothing, so empty input leaves the
        ' dictionary untouched; any other input replaces its whole content.
        If Not settings = Nothing Then
            d.Clear()
            Dim readersettings As New System.Xml.XmlReaderSettings With {.IgnoreWhitespace = True}
            ' Expects the document's first node to be the root element; the cast fails if anything
            ' else, such as a comment, comes first.
            Dim root As System.Xml.Linq.XElement = CType(System.Xml.Linq.XDocument.Load(System.Xml.XmlReader.Create(New System.IO.StringReader(settings), readersettings)).FirstNode, System.Xml.Linq.XElement)
            For Each n As System.Xml.Linq.XElement In root.Elements
                ' A repeated element name overwrites the earlier value rather than failing.
                d(n.Name.LocalName) = n.Value
            Next
        End If
    End Sub
#End Region

#Region " InputBase "

    <HideFormMember>
    Public Overrides Property Include As SignalOutputItem.BuySellInclusionFilter

    <FormSeparator("General")>
    <Display(Description:="Specifies what signal to emit when the criteria is 'TRUE'.", Order:=-1)>
    Public Property Signals As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Buy

#End Region

#Region " Composite DataPoint types Settings "
    <FormCustomControl(FormCustomControlAttribute.EnumCustomControl.Settings)>
    <DataFormGenerateMulitpleProperties>
    <FormSeparator("Composite Data Point Types")>
    <HideSettingFromAddinAutoTitleDisplay>
    Public Property Settings_1 As String
        Get
            ' Rebuilt from the dictionary on every read, so it always reflects edits made through
            ' SetPropertyValue or the binding source.
            Return SettingsToString(InnerDynamicSettings)
        End Get
        Set(ByVal value As String)
            StringToSettings(InnerDynamicSettings, value)
        End Set
    End Property
#End Region

    Sub New()

    End Sub

#Region " Relative Level "
    <Display(Description:="Specifies the accuracy of candlestick calculation of critical points. Higher numbers yield a coarse set of data points, while lower number yield a refined data set.")>
    <FormSeparator("Relative Level")>
    Public Property Tolerance As Decimal = 0.05D

    <FormDisplayTrigger()>
    Public Property Point_1 As SimplifyUtility.EnumCriticalPointType = SimplifyUtility.EnumCriticalPointType.Last_Swing_Up

    <Display(Name:="Custom_Point_Index 1", Description:="Specifies a point. 0 represents the last point, while 5 would represent 5 points from the current point. If the index ( i.e. 17 ) doesn't exist the solutions is false.")>
    Public Property Relative_Level_Custom_Point_Index_1 As Integer

    <FormDisplayTrigger()>
    Public Property Point_2 As SimplifyUtility.EnumCriticalPointType = SimplifyUtility.EnumCriticalPointType.Second_From_Last_Swing_Up
    <Display(Name:="Custom_Point_Index 2", Description:="Specifies a point. 0 represents the last point, while 5 would represent 5 points from the current point. If the index ( i.e. 17 ) doesn't exist the solutions is false.")>
    Public Property Relative_Level_Custom_Point_Index_2 As Integer

    Public Property Point_1_Relative_to_Point_2 As DataHelper.EnumLevelAboveBelowType

#End Region

#Region " GetDataFormDisplayRules "
    ''' <summary>
    ''' Only Point_1 and Point_2 yield rules; for any other name the empty rule is returned.
    ''' </summary>
    Public Overrides Function GetDataFormDisplayRules(ByVal PropertyName As String) As DataFormDisplayRule
        Dim r As New DataFormDisplayRule
        Dim properties As New List(Of String)
        Select Case PropertyName
            Case NameOf(Point_2)
                properties.AddRange({NameOf(Relative_Level_Custom_Point_Index_2)})
                HandleCustomPoint(r, properties, Point_2)
            Case NameOf(Point_1)
                properties.AddRange({NameOf(Relative_Level_Custom_Point_Index_1)})
                HandleCustomPoint(r, properties, Point_1)
        End Select
        Return r
    End Function
#End Region

#Region " Composite Data Point "
    ''' <summary>
    ''' The first loop creates one entry per price point type, all backed by Settings_1's
    ''' PropertyInfo but named after the enum value; these become the on/off entries the form shows.
    ''' </summary>
    Public Overrides Function GenerateMultipleProperties(ByVal p As System.Reflection.PropertyInfo) As System.Collections.Generic.List(Of garleDor.Data.PropertyInfoShell)
        Dim results As New List(Of garleDor.Data.PropertyInfoShell)
        Dim propertyinfo As Reflection.PropertyInfo = MyBase.GetPropertyInfo(NameOf(Settings_1))
        For Each pt As HistoricalDataPoint.EnumPricePointType In System.Enum.GetValues(GetType(HistoricalDataPoint.EnumPricePointType))
            results.Add(New PropertyInfoShell(propertyinfo, pt.ToString, Me))
        Next
        ' CanAddproperty rejects Settings_1 here, so the raw XML property is not listed beside the
        ' entries built from it.
        For Each pi In Me.GetType.GetProperties
            If SuperSubBaseAbstract.CanReadWrite(pi) AndAlso CanAddproperty(pi.Name) Then
                results.Add(New PropertyInfoShell(pi, Me))
            End If
        Next
        Return results
    End Function

    ''' <summary>
    ''' A name that is not a real property is one of the per-type entries, so it binds to the
    ''' settings binding source instead of this object.
    ''' </summary>
    Public Overrides Function GetAlternateDataBindingSource(p As Reflection.PropertyInfo) As Object
        If MyBase.GetPropertyInfo(p.Name) Is Nothing Then
            Return InnerBindingSource
        Else
            Return Me
        End If
    End Function

    Public Overrides Function GetPropertyInfoForCustomDatabinding(SourceObject As Object, PropertyName As String) As Reflection.PropertyInfo
        If MyBase.GetPropertyInfo(PropertyName) Is Nothing Then
            Return SuperSubBaseAbstract.GetPropertyInfo(InnerBindingSource, PropertyName)
        End If
        Return SuperSubBaseAbstract.GetPropertyInfo(Me, PropertyName)
    End Function
#End Region

    ''' <summary>
    ''' Copies the incoming input's state into this instance, then evaluates with this instance's
    ''' own per-type settings.
    ''' </summary>
    Public Overrides Function GetData(e As CriticalPointsAndVectorSolutionsInput) As SignalOutput
        Me.ConnectFrom(e)
        MyBase.CopyFrom(e)
        Return GetData(Me)
    End Function
    Public Overloads Function GetData(ByVal e As CriticalPointsAndVectorSolutionsInput_Composite) As SignalOutput
        Dim result As New SignalOutput
        ' Invalid input returns errors only; "Check input" is added when validation reported none.
        If Not CType(e, SuperSubBaseAbstract).IsValid Then
            result.Errors.Clear()
            result.Errors.Add(e.Errors)
            If Not result.Errors.HasErrors Then
                result.Errors.Add("Check input")
            End If
            Return result
        End If
        '*** create a list of price point types needed
        Dim PointTypes As New List(Of HistoricalDataPoint.EnumPricePointType)
        For Each p As HistoricalDataPoint.EnumPricePointType In System.Enum.GetValues(GetType(HistoricalDataPoint.EnumPricePointType))
            ' CBool throws on text that is not boolean, so stored values must be boolean strings.
            If e.InnerDynamicSettings.ContainsKey(p.ToString) AndAlso CBool(e.InnerDynamicSettings(p.ToString)) Then
                PointTypes.Add(p)
            End If
        Next
        If PointTypes.Count > 0 Then
            '**** I don't want to do the same calculations over and over. So create my general
            Dim g As New CriticalPointsAndVectorSolutionsInput_General
            g.ConnectFrom(e)
            CType(g, SuperSubBaseAbstract).CopyFrom(e)
            Dim results As New List(Of SignalOutput)
            Dim r As New SignalOutput
            For Each p In PointTypes
                r = New SignalOutput
                g.Use_Relative_Level = True
                g.Point_Type = p
                r = g.GetData(g)
                ' The first failing run stops the loop; its errors are recorded and no data is
                ' returned.
                If Not r.Errors.HasErrors Then
                    results.Add(r)
                Else
                    result.Errors.Add(r.Errors)
                    Exit For
                End If
            Next
            If Not result.Errors.HasErrors Then
                '*** ok we have all our data. Find the one with the most output
                Dim item As SignalOutput = results.OrderBy(Function(hh)
                                                               Return hh.Data.Count
                                                           End Function).LastOrDefault
                If Not item Is Nothing Then
                    '**** ok, now tally up the results
                    item.Data.ForEach(Sub(o)
                                          ' An item survives only if every run, including the
                                          ' candidate's own, has an item with the same date and
                                          ' signal type; values are not compared. For runs A =
                                          ' {(d1, Buy), (d2, Sell)} and B = {(d1, Buy)}, only d1
                                          ' Buy survives, carrying A's value.
                                          If results.All(Function(d)
                                                             Return d.Data.Any(Function(u)
                                                                                   Return u.Date = o.Date AndAlso u.SignalType = o.SignalType
                                                                               End Function)
                                                         End Function) Then
                                              result.Data.Add(New SignalOutputItem(o.Value, o.Date, o.SignalType))
                                          End If
                                      End Sub)
                Else
                    result.Errors.Add("No elements select to create composite")
                End If
            End If
        Else
            ' Reached when no price point type is switched on.
            result.Errors.Add("No elements select to create composite")
        End If
        Return result
    End Function

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetAutoInputTitle()
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Settings_1 is left out because GenerateMultipleProperties already exposes it as one entry
    ''' per price point type.
    ''' </summary>
    Public Overrides Function CanAddproperty(PropertyName As String) As Boolean
        Select Case PropertyName
            Case NameOf(Settings_1) : Return False
        End Select
        Return MyBase.CanAddproperty(PropertyName)
    End Function
    ''' <summary>
    ''' A name with no real property is stored as text in the settings dictionary, added if new and
    ''' overwritten otherwise; real properties are set by reflection.
    ''' </summary>
    Public Overrides Sub SetPropertyValue(PropertyName As String, Value As Object)
        Dim info As Reflection.PropertyInfo = MyBase.GetPropertyInfo(PropertyName)
        If info Is Nothing Then
            If InnerDynamicSettings.ContainsKey(PropertyName) Then
                InnerDynamicSettings(PropertyName) = CStr(Value)
            Else
                InnerDynamicSettings.Add(PropertyName, CStr(Value))
            End If
        Else
            SuperSubBaseAbstract.SetPropertyByName(Me, PropertyName, Value)
        End If
    End Sub

End Class
#End Region
