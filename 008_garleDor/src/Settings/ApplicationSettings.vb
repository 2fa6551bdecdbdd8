Imports System.Windows.Controls
Imports System.Windows.Media
Imports garleDor.Interfaces
Imports garleDor.Data
Imports garleDor.Attributes
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports garleDor.Abstracts

Namespace Settings

    ''' <summary>
    ''' SMTP settings shown on the data form, with an action button on Test_Message that sends a
    ''' test e-mail using them.
    ''' </summary>
    <Serializable, Bindable(True)> Public NotInheritable Class EmailSetting : Inherits ConfigSetting : Implements IDataformSupportActionButtonResponse, System.ComponentModel.IEditableObject


        <Display(Description:="Provides a global email to send messages from. For example Alerts may make use of your email address.")> Public Property Email_From As String

        <Display(Description:="Provides a global email to send messages to. For example Alerts may make use of your email address.")> Public Property Email_To As String

        <Display(Description:="The name or IP address of the host used for email transactions.")> Public Property SMTP_Server As String

        <Display(Name:="User Name", Description:="The user name associated with the email credentials.")> Public Property UserName As String

        <Display(Description:="The password for the user name associated with the email credentials.")> Public Property Password As String

        <Display(Description:="The port used for email transactions.")> Public Property Port As Integer = 25

        <Display(Name:="Enable SSl", Description:="Specify whether the System.Net.Mail.SmtpClient uses Secure Sockets Layer (SSL) to encrypt the connection.")> Public Property EnableSsl As Boolean

        <Display(Description:="Message Use to test email.")> <FormSeparator()> <ActionButton(ToolTip:="Press here to send test email.")> Public Property Test_Message() As String = "Hello test message"
        Public Property Test_Message_Subject() As String = "garleDor : Email Test"

        Public Sub ProcessActionButton(PropertyName As String) Implements Interfaces.IDataformSupportActionButtonResponse.ProcessActionButton

            Dim M As New System.Net.Mail.MailMessage
            Try
            With M
                ' Email_To and Email_From must hold valid addresses. To.Add and the MailAddress
                ' constructor throw on null, empty or malformed input, which is caught below and
                ' shown to the user.
                .To.Add(Me.Email_To)
                .From = New System.Net.Mail.MailAddress(Me.Email_From)
                .Body = Me.Test_Message
                .Subject = Me.Test_Message_Subject
            End With
            Catch ex As Exception
                System.Windows.MessageBox.Show(ex.Message)
                Return
            End Try

            If A.MasterHolder.GetMaster.Applications.Messaging.Send(M) Then
                System.Windows.MessageBox.Show("Test email sent!")
            Else
                System.Windows.MessageBox.Show(A.MasterHolder.GetMaster.Applications.Messaging.Errors.Last.Problem)
            End If

        End Sub


        ''' <summary>
        ''' This event is used internally in order to monitor when the OnEndEdit event is fired
        ''' </summary>
        Public Event OnEndEdit()

        Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit
        End Sub

        Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit
        End Sub

        ''' <summary>
        ''' Called when end editing is triggered by the grid
        ''' </summary>
        Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit
            RaiseEvent OnEndEdit()
        End Sub
    End Class

    <Serializable, Bindable(True)> Public NotInheritable Class ColorSettings : Inherits ConfigSetting : Implements System.ComponentModel.IEditableObject

        ''' <summary>
        ''' This event is used internally in order to monitor when the OnEndEdit event is fired
        ''' </summary>
        Public Event OnEndEdit()

        Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit
        End Sub

        Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit
        End Sub

        ''' <summary>
        ''' Called when end editing is triggered by the grid
        ''' </summary>
        Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit
            RaiseEvent OnEndEdit()
        End Sub
    End Class

#Region "CONFIG SETTING CATEGORIES"
    ''' <summary>
    ''' All settings should use this class to pass variables back and forth from and to
    ''' the control structures that manipulate the variables.
    ''' </summary>
    <Serializable()> Public Class ConfigSetting : Inherits BaseAbstract

        ''' <summary>
        ''' Tells the startup procedure if a license is required to initialize this class.
        ''' </summary>
        Public RequiresLicense As Boolean

        ''' <summary>
        ''' Stores the license required for the meta data ensitied withing this setting.
        ''' </summary>
        Public MinimumLicense As garleDor.Core.LicApplication.EnumLicenseTypes = garleDor.Core.LicApplication.EnumLicenseTypes.NONE

        Public Overridable Sub ApplyStartUpRules()

        End Sub


    End Class

    <Serializable(), Bindable(True)> Public NotInheritable Class GeneralSetting : Inherits ConfigSetting : Implements System.ComponentModel.IEditableObject


        <Display(Name:="Link", Description:="Provides a global link to resources online that are related to a market instrument. '{0}' is the template text that is replaced by a symbol."), FormSeparator()> Public Property Link As String = "http://www.google.com/finance?q={0}"


        <FormSeparator(), Display(Name:="Display Unrealized Gain", Description:="This option displays the unrealized gain next to the gain on the account view form. Setting changes may not be evident until a new account view window is opened or new session start.")> Public Property DisplayUnRealizedGain As Boolean = True


        <Display(Name:="Display Unrealized Gain Only", Description:="This option displays the unrealized gain only on the account view form. Setting changes may not be evident until a new account view window is opened or new session start.")> Public Property DisplayUnRealizedGainOnly As Boolean = False


        <Display(Name:="Use Time Accuracy Snapping", Description:="Specifies the time will be snapped to the nearest minute. This setting is suggested when using signals, patterns and other time based indicators to direct order placement."), FormSeparator()> Public Property UseTimeAccuracySnapping As Boolean = True

        ''' <summary>
        ''' Gets or sets the edge rendering mode for the chart. Option applied only at startup. Restart Required. This setting will not have any effect on any chart already on screen.
        ''' </summary>
        <Display(Name:="Rendering_Mode", Description:="Determines how the edges of non-text drawing primitives are rendered. This setting is applied only at startup and requires a restart to apply changes.")> Public Property Rendering_EdgeMode As EdgeMode

        ''' <summary>
        ''' This event is used internally in order to monitor when the OnEndEdit event is fired
        ''' </summary>
        Public Event OnEndEdit()

        Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit
        End Sub

        Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit
        End Sub

        ''' <summary>
        ''' Called when end editing is triggered by the grid
        ''' </summary>
        Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit
            RaiseEvent OnEndEdit()
        End Sub
    End Class

    ''' <summary>
    ''' Sound settings: global mode and volume, plus one sound file per activity event kept in a
    ''' string dictionary and carried as XML through Settings_1.
    ''' </summary>
    <Serializable(), Bindable(True)> Public NotInheritable Class SoundSettings : Inherits ConfigSetting : Implements IDataFormAlternateDataBindingSource, ICreateCustomDataFormList, IDataFormGenerateMultipleProperties, IDataformSupportActionButtonResponse, System.ComponentModel.IEditableObject


        Public Function GenerateMultipleProperties(ByVal p As System.Reflection.PropertyInfo) As System.Collections.Generic.List(Of PropertyInfoShell) Implements Interfaces.IDataFormGenerateMultipleProperties.GenerateMultipleProperties
            Dim mResults As New List(Of PropertyInfoShell)
            ' One property is generated per activity event type, named by the enum value's
            ' ToString. Those names are the dictionary keys that GetMediaArgument looks up, so
            ' renaming an enum member orphans its stored sound choice.
            For Each Item As ActivityEvent.EnumActivityEventType In System.Enum.GetValues(GetType(ActivityEvent.EnumActivityEventType))

                mResults.Add(New PropertyInfoShell(p, Item.ToString, Me))
            Next
            Return mResults
        End Function

#Region "Editable Button"

        ''' <summary>
        ''' This event is used internally in order to monitor when the OnEndEdit event is fired
        ''' </summary>
        Public Event OnEndEdit()

        Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit
        End Sub

        Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit
        End Sub

        ''' <summary>
        ''' Called when end editing is triggered by the grid
        ''' </summary>
        Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit
            RaiseEvent OnEndEdit()
        End Sub
#End Region

        ''' <summary>
        ''' When set to Disabled, GetMediaArgument returns Nothing for every event.
        ''' </summary>
        <Display(Name:="Enable / Disable Sound Globally", Description:="Enables / disables all sounds"), FormSeparator("Main Controls")> Public Property Mode() As SoundMediaArgument.EnumSoundMode

        <Display(Description:="Enables \ disables sound during backtest")> Public Property Enabled_During_Backtest() As Boolean

        Private InnerDynamicSettings As New Dictionary(Of String, String)
        ''' <summary>
        ''' Field initializers run in declaration order, so InnerDynamicSettings must stay declared
        ''' above this line. The binding source wraps that same dictionary instance.
        ''' </summary>
        Private InnerBindingSource As New Data.GenericSettingsBindingSource(Me.InnerDynamicSettings)


#Region "Custom Data Source List Generator"
        Private ListofSoundFiles As New List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        Private ListOfVolume As New List(Of System.Collections.Generic.KeyValuePair(Of String, String))

        Public Function GetCustomDataFormList(PropertyName As String) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)) Implements Interfaces.ICreateCustomDataFormList.GetCustomDataFormList

            Select Case PropertyName
                Case "Volume"
                    ' Built once per instance: eleven entries, "0" through "10", with key and
                    ' display text equal.
                    If ListOfVolume.Count = 0 Then
                        For item As Integer = 0 To 10
                            ListOfVolume.Add(New KeyValuePair(Of String, String)(CStr(item), CStr(item)))
                        Next
                    End If
                    Return ListOfVolume
                Case Else
                    ' Every property other than Volume gets the sound list. It is cached on first
                    ' use, so sound files added later appear only on a new instance.
                    If ListofSoundFiles.Count = 0 Then

                        Dim mList As List(Of String) = A.MasterHolder.GetMaster.Applications.Media.GetSoundFileNames()

                        ' "None" goes first so an event can be set to play nothing.
                        ListofSoundFiles.Add(New KeyValuePair(Of String, String)("None", "None"))

                        For Each item In mList
                            ListofSoundFiles.Add(New KeyValuePair(Of String, String)(item, item))
                        Next
                    End If
                    Return ListofSoundFiles

            End Select


        End Function

#End Region

#Region "Button Action"

        Public Sub ProcessActionButton(PropertyName As String) Implements Interfaces.IDataformSupportActionButtonResponse.ProcessActionButton
            Try

                Dim mArg As New SoundMediaArgument
                ' Forced to Enabled so the test plays even when sound is globally disabled by
                ' Mode.
                mArg.Mode = SoundMediaArgument.EnumSoundMode.Enabled
                ' An event with no stored entry makes the indexer throw, which ends in the Catch
                ' below, so nothing plays.
                Dim mPath As String = Me.InnerDynamicSettings(PropertyName)

                ' Null and empty paths both compare equal to Nothing here.
                If mPath = Nothing OrElse mPath = "None" Then Return
                mArg.Media = mPath

                A.MasterHolder.GetMaster.Applications.Media.PlaySound(mArg)

            Catch ex As Exception
                Debug.Assert(False)
            End Try
        End Sub
#End Region

#Region "DataBinding Routines"
        Public Function GetAlternateDataBindingSource(p As System.Reflection.PropertyInfo) As Object Implements Interfaces.IDataFormAlternateDataBindingSource.GetAlternateDataBindingSource

            ' Names that GetPropertyInfo does not resolve, such as the generated per-event names,
            ' bind to the dictionary wrapper. Declared properties like Mode and Volume bind to
            ' this object.
            If Me.GetPropertyInfo(p.Name) Is Nothing Then
                ' Then take care of the dynamic configuration settings
                Return InnerBindingSource
            End If
            Return Me
        End Function

        Public Function GetPropertyInfoForCustomDatabinding(SourceObject As Object, PropertyName As String) As System.Reflection.PropertyInfo Implements Interfaces.IDataFormAlternateDataBindingSource.GetPropertyInfoForCustomDatabinding
            Return Nothing
        End Function

        Public Sub SetPropertyValue(PropertyName As String, Value As Object) Implements Interfaces.IDataFormAlternateDataBindingSource.SetPropertyValue

        End Sub

#End Region

        ''' <summary>
        ''' Each key becomes an element name, e.g. a key "X" with value "a.wav" gives
        ''' &lt;root&gt;&lt;X&gt;a.wav&lt;/X&gt;&lt;/root&gt;. Keys must be valid XML names or
        ''' XElement throws; enum member names are.
        ''' </summary>
        Private Function GenericSettingsToXML(Settings As Dictionary(Of String, String)) As String
            Dim mDocument As New XDocument
            Dim mRoot As New XElement("root")
            Dim mElement As XElement
            For Each Item In Settings
                mElement = New XElement(Item.Key)
                mElement.Value = Item.Value
                mRoot.Add(mElement)
            Next
            mDocument.Add(mRoot)
            Return mDocument.ToString
        End Function

        Private Sub GenericSettingsFromXML(Settings As Dictionary(Of String, String), Value As String)
            ' A null or empty string compares equal to Nothing, so either one leaves the current
            ' choices untouched.
            If Value <> Nothing Then
                ' The dictionary is cleared and refilled rather than replaced, so
                ' InnerBindingSource keeps pointing at the live data. Event names missing from the
                ' XML are dropped. A parse error thrown after this line leaves the dictionary
                ' empty.
                Settings.Clear()
                Dim mReaderSettings As New System.Xml.XmlReaderSettings
                mReaderSettings.IgnoreWhitespace = True
                Dim mDocument As XDocument = XDocument.Load(System.Xml.XmlReader.Create(New System.IO.StringReader(Value), mReaderSettings))
                ' The root written by GenericSettingsToXML is the first node. A comment ahead of
                ' it would make this cast fail.
                Dim mRoot As XElement = CType(mDocument.FirstNode, XElement)
                For Each Item In mRoot.Elements()
                    ' Assigning by key means a repeated element name keeps its last value.
                    Settings(Item.Name.LocalName) = Item.Value
                Next
            End If
        End Sub

        '' PUT UP HERE LITTLE NEED TO PROPERTY NAME IN ADD NEW SETTING FOR EACH NEW EVENT AS IT CAN BE AUTO GENERATED
        <GeneratesCustomListOnDataForm(), Display(Description:="Sound"), DataFormGenerateMulitplePropertiesAttribute(), ActionButton([ToolTip]:="Test Sound")> Public Property Settings_1() As String
            Get
                ' The per-event choices are read and written as XML through this property. The
                ' getter rebuilds the string from the dictionary on every read.
                Return Me.GenericSettingsToXML(Me.InnerDynamicSettings)
            End Get
            Set(ByVal Value As String)
                Me.GenericSettingsFromXML(Me.InnerDynamicSettings, Value)
            End Set
        End Property



        Public Function GetMediaArgument(e As ActivityEvent.EnumActivityEventType) As SoundMediaArgument
            ' Disabled yields Nothing, while an event with no file yields an argument with no
            ' Media set. Callers need to handle both.
            If Mode = SoundMediaArgument.EnumSoundMode.Disabled Then Return Nothing

            Dim arg As New SoundMediaArgument

            arg.Mode = Mode
            arg.Enabled_During_Backtest = Enabled_During_Backtest

            Try

                Dim mPath As String = Nothing

                If Me.InnerDynamicSettings.ContainsKey(e.ToString) Then
                    mPath = Me.InnerDynamicSettings(e.ToString)
                End If

                ' "None" is the first entry of the sound list and means no sound for this event.
                If mPath = Nothing OrElse mPath = "None" Then
                    Return arg
                End If

                arg.Media = mPath

                Return arg

            Catch ex As Exception
                Debug.Assert(False)
            End Try


            ' Reached only when the lookup above threw.
            Return Nothing
        End Function

        '' NOT PUT UP HERE LITTLE NEED TO PROPERTY NAME IN ADD NEW SETTING FOR EACH, YOU CAN RETURN A LIST IF YOU LIST SHOULD BE DYNAMIC
        ''' <summary>
        ''' Provides either a select option for the following controls : MenuItemGroupCollectionData, MenuItemCollectionData,  the DataGrid, ComboBox, FontSelection box. For default selection values on a list, set the alternate value.
        ''' </summary>
        <GeneratesCustomListOnDataForm(), Display(Description:="Volume for sound alerts")> Public Property Volume() As Integer = 5

    End Class
#End Region
End Namespace
