' Holds voice-alert settings and turns activity events into text-to-speech requests. Mode,
' backtest flag, volume and rate are ordinary properties; per-event spoken texts live in a string
' dictionary that Settings_1 stores as XML and that the form expands into one generated row per
' EnumActivityEventType member, bound through a separate source and grouped under titles taken
' from the member name. The form requests dropdown lists and forwards test-button presses here,
' while GetMediaArgument builds the speech request for an event.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports System.Reflection
Imports System.Speech.Synthesis
Imports garleDor.Abstracts
Imports garleDor.Abstracts.ActivityEvent
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Interfaces

Namespace Settings
<Serializable>
<Bindable(True)>
Public NotInheritable Class VoiceSettings
    Inherits ConfigSetting
    Implements ICreateCustomDataFormList
    Implements IDataFormAlternateDataBindingSource
    Implements IDataFormAltersFormSeparator
    Implements IDataFormGenerateMultipleProperties
    Implements IDataformSupportActionButtonResponse
    Implements IEditableObject

    ''' <summary>
    ''' Maps an event member name to its spoken text; "-" silences that event, and a missing or
    ''' empty entry falls back to the member name.
    ''' </summary>
    Private InnerDynamicSettings As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Must follow InnerDynamicSettings, because field initializers run in order and would
    ''' otherwise pass Nothing.
    ''' </summary>
    Private InnerBindingSource As GenericSettingsBindingSource = New GenericSettingsBindingSource(InnerDynamicSettings)

    ''' <summary>
    ''' One shell per enum member, named by the member, so Settings_1 shows as one row per activity
    ''' type; Complete only supplies the enum type.
    ''' </summary>
    Public Function GenerateMultipleProperties(p As PropertyInfo) As List(Of PropertyInfoShell) Implements IDataFormGenerateMultipleProperties.GenerateMultipleProperties
        Dim lst As New List(Of PropertyInfoShell)
        For Each e In System.Enum.GetValues(EnumActivityEventType.Complete.GetType)
            lst.Add(New PropertyInfoShell(p, CType(e, EnumActivityEventType).ToString, Me))
        Next
        Return lst
    End Function

    Event OnEndEdit()

    <FormSeparator("Main Controls")>
    <Display(Name:="Enable / Disable Voice Globally", Description:="Enables / disables all voice alerts")>
    Property Mode As SoundMediaArgument.EnumSoundMode

    <Display(Description:="Enables \ disables voice during backtest")>
    Property Enabled_During_Backtest As Boolean

    <ActionButton(ToolTip:="Test Voice")>
    <Display(Description:="Volume for voice alerts")>
    <GeneratesCustomListOnDataForm>
    Property Volume As Integer = 10

    Private ListOfVolume As New List(Of KeyValuePair(Of String, String))

    <ActionButton(ToolTip:="Test Voice")>
    <Display(Description:="Rate of voice")>
    <GeneratesCustomListOnDataForm>
    Property Rate As Integer = 0

    Private ListOfRate As New List(Of KeyValuePair(Of String, String))

    Private ListOfVoices As New List(Of KeyValuePair(Of String, String))

    ''' <summary>
    ''' Reading serializes the whole dictionary to XML and writing replaces its contents, so the
    ''' stored string round-trips every per-event entry.
    ''' </summary>
    <ActionButton(ToolTip:="Test Voice")>
    <DataFormAltersFormSeparator>
    <Display(Description:="Enter the Minus '-' sign to silence voice alert for specific type.")>
    <FormSeparator>
    <DataFormGenerateMulitpleProperties>
    Property Settings_1 As String
        Get
            Return GetDictionary(InnerDynamicSettings)
        End Get
        Set(value As String)
            SetDictionary(InnerDynamicSettings, value)
        End Set
    End Property

    Public Sub BeginEdit() Implements IEditableObject.BeginEdit

    End Sub

    Public Sub CancelEdit() Implements IEditableObject.CancelEdit

    End Sub

    Public Sub EndEdit() Implements IEditableObject.EndEdit
        RaiseEvent OnEndEdit()
    End Sub

    ''' <summary>
    ''' Lists are built once and cached: Volume gives 11 entries 0 to 10, Rate 21 entries -10 to 10,
    ''' and "Voice" the installed synthesizer voice names, each with key equal to its text. Other
    ''' names return Nothing.
    ''' </summary>
    Public Function GetCustomDataFormList(PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements ICreateCustomDataFormList.GetCustomDataFormList

        Select Case PropertyName
            Case NameOf(Volume)
                If ListOfVolume.Count = 0 Then
                    For vol As Integer = 0 To 10
                        ListOfVolume.Add(New KeyValuePair(Of String, String)(CStr(vol), CStr(vol)))
                    Next
                End If

                Return ListOfVolume

            Case NameOf(Rate)
                If ListOfRate.Count = 0 Then
                    For r As Integer = -10 To 10
                        ListOfRate.Add(New KeyValuePair(Of String, String)(CStr(r), CStr(r)))
                    Next
                End If

                Return ListOfRate

            Case "Voice"
                If ListOfVoices.Count = 0 Then
                    Dim sp As SpeechSynthesizer = New SpeechSynthesizer
                    For Each v As InstalledVoice In sp.GetInstalledVoices
                        ListOfVoices.Add(New KeyValuePair(Of String, String)(v.VoiceInfo.Name, v.VoiceInfo.Name))
                    Next
                    sp.Dispose()
                    sp = Nothing
                End If
                Return ListOfVoices
            Case Else

        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Mode is forced to Enabled so a test sounds even when voice is globally disabled; any
    ''' exception ends the test without a message.
    ''' </summary>
    Public Sub ProcessActionButton(PropertyName As String) Implements IDataformSupportActionButtonResponse.ProcessActionButton
        Try
            Dim media As New SoundMediaArgument
            media.Mode = SoundMediaArgument.EnumSoundMode.Enabled
            media.Rate = Rate

            Select Case PropertyName
                Case NameOf(Volume), NameOf(Rate)
                    media.Media = MasterHolder.GetMaster.CurrentUser.FullName & ", Welcome to garleDor!"
                Case Else
                    Dim m As String = Nothing
                    If InnerDynamicSettings.ContainsKey(PropertyName) Then
                        m = InnerDynamicSettings(PropertyName)
                    End If
                    ' A VB String compared to Nothing with = is also true when empty, so a missing
                    ' or blank entry speaks the name with underscores as commas, e.g. "A_B" gives
                    ' "A,B".
                    If m = Nothing Then
                        media.Media = PropertyName.Replace("_", ",")
                    Else
                        media.Media = m
                    End If
            End Select

            MasterHolder.GetMaster.Applications.Media.PlayTextToSpeech(media)
            media = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Generated rows have no real property, so when GetPropertyInfo cannot resolve p.Name the form
    ''' binds to the dictionary-backed source instead of this object.
    ''' </summary>
    Public Function GetAlternateDataBindingSource(p As PropertyInfo) As Object Implements IDataFormAlternateDataBindingSource.GetAlternateDataBindingSource
        If GetPropertyInfo(p.Name) Is Nothing Then
            Return InnerBindingSource
        End If
        Return Me
    End Function

    ''' <summary>
    ''' Each pair becomes an element named by its key under "root", e.g. {X: "hi"} gives
    ''' &lt;root&gt;&lt;X&gt;hi&lt;/X&gt;&lt;/root&gt; indented; keys must be valid XML names or
    ''' XElement throws.
    ''' </summary>
    Private Function GetDictionary(D As Dictionary(Of String, String)) As String
        Dim xdoc As New XDocument

        Dim root As New XElement("root")
        For Each kv As KeyValuePair(Of String, String) In D
            Dim ele As New XElement(kv.Key)
            ele.Value = kv.Value
            root.Add(ele)
        Next

        xdoc.Add(root)
        Return xdoc.ToString
    End Function

    ''' <summary>
    ''' Nothing or empty input leaves the dictionary as is; otherwise it is cleared first, so keys
    ''' absent from the XML are dropped and a repeated element keeps its last value.
    ''' </summary>
    Private Sub SetDictionary(D As Dictionary(Of String, String), Xml As String)
        If Xml = Nothing Then
            Return
        End If

        D.Clear()
        Dim xmlStringReaderSettings As New System.Xml.XmlReaderSettings With {.IgnoreWhitespace = True}
        Dim xdoc As XDocument = XDocument.Load(System.Xml.XmlReader.Create(New StringReader(Xml), xmlStringReaderSettings))
        Dim root As XElement = DirectCast(xdoc.FirstNode, XElement)
        For Each ele As XElement In root.Elements
            D(ele.Name.LocalName) = ele.Value
        Next
    End Sub

    ''' <summary>
    ''' Retrieves media argument.
    ''' </summary>
    ''' <param name="e">Activity.</param>
    Public Function GetMediaArgument(e As EnumActivityEventType) As SoundMediaArgument
        If Mode <> SoundMediaArgument.EnumSoundMode.Disabled Then
            Dim M As New SoundMediaArgument
            M.Mode = Mode
            M.Enabled_During_Backtest = Enabled_During_Backtest
            M.Rate = Rate
            Try
                Dim m2 As String = Nothing
                If InnerDynamicSettings.ContainsKey(e.ToString) Then
                    m2 = InnerDynamicSettings(e.ToString)
                End If

                ' "-" returns the request with Media unset, following the silencing rule in the
                ' Settings_1 description.
                If m2 = "-" Then
                    Return M
                End If

                ' Unlike the test button, underscores become spaces here, e.g. "A_B" speaks as "A
                ' B".
                If m2 = Nothing Then
                    m2 = e.ToString.Replace("_"c, " "c)
                End If
                M.Media = m2
                Return M
            Catch ex As Exception
            End Try
        Else
            Return Nothing
        End If
        ' Reached only when the try block throws.
        Return Nothing
    End Function

    Public Sub ProcessAltersFormSeparator(p As PropertyInfo, s As FormSeparatorAttribute) Implements IDataFormAltersFormSeparator.ProcessAltersFormSeparator
        Dim ev As EnumActivityEventType

        ' p.Name must be an enum member name, as GenerateMultipleProperties produces; any other
        ' name makes Enum.Parse throw.
        ev = CType(System.Enum.Parse(EnumActivityEventType.Complete.GetType, p.Name), EnumActivityEventType)

        Select Case ev
            Case EnumActivityEventType.AutoTrade
                s.Title = "Robot"
                Return
        End Select

        ' Title is the text before the first underscore, e.g. "A_B" gets "A", so members sharing a
        ' prefix group under one separator.
        s.Title = p.Name.Split("_"c)(0)
    End Sub

    Public Function GetPropertyInfoForCustomDatabinding(SourceObject As Object, PropertyName As String) As PropertyInfo Implements IDataFormAlternateDataBindingSource.GetPropertyInfoForCustomDatabinding
        Return Nothing
    End Function

    Public Sub SetPropertyValue(PropertyName As String, Value As Object) Implements IDataFormAlternateDataBindingSource.SetPropertyValue
    End Sub
End Class
End Namespace
