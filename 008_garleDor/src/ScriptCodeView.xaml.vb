' A WPF editor control for a script held in a ScriptBase object: it shows the code in an
' AvalonEdit text box, lets the user pick language and compiler version, and writes edits back
' into Script when the editor loses focus. Layout XML and custom-setting XML both store the
' script, the editor font and the watched file path. While values are restored, _StartUpLoading
' stops the selection handlers from writing them back or requesting another save. Two
' FileSystemWatcher fields follow external copies of the script, one chosen by the user and one
' created for an external IDE session, and both feed OnWatcherFileChanged, which reloads the text
' on the UI thread. HostType decides whether Script is a Script or a ScriptMC, and the export and
' import handlers pick the matching class.
Imports garleDor.Abstracts
Imports garleDor.Abstracts.SuperSubBaseAbstract
Imports garleDor.Scripting


Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.ComponentModel
Imports A.MasterHolder.GetMaster

Partial Public NotInheritable Class ScriptCodeView
    Implements garleDor.Interfaces.IDialogFilter, garleDor.Interfaces.ILayout, garleDor.Interfaces.ISaveLoadCustomControlSettingResponse, IDisposable
#Region "Properties"



#Region "Property - Script"
    ''' <summary>
    ''' Starts as a full-access Script. The constructor, LoadLayout and the HostType setter replace
    ''' it through InitializeScriptAsPerHost, so other code should read this field each time rather
    ''' than keep an earlier reference.
    ''' </summary>
    Friend Script As Scripting.ScriptBase = New Scripting.Script()
#End Region

#Region " Property CompiledObject"
    Private _CompiledObject As Object

    ''' <summary>
    ''' Fetched lazily from ScriptingHelper.GetScriptType(Script) on first read and then cached.
    ''' Setting Nothing, as ResetCompiledObject does, makes the next read fetch it again, so callers
    ''' must reset after the code changes or they keep reading the old result.
    ''' </summary>
    Friend Property CompiledObject As Object
        Get
            If _CompiledObject Is Nothing Then
                Dim response = Scripting.ScriptingHelper.GetScriptType(Script)
                _CompiledObject = response.Data
            End If
            Return _CompiledObject
        End Get
        Set(value As Object)
            _CompiledObject = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Follows the script file produced for an external IDE session. WatchVisualStudioFile creates
    ''' it, and OpenWithVisualStudio and Dispose drop it.
    ''' </summary>
    Private WithEvents watcher As IO.FileSystemWatcher
#Region "Property GreenEyewatcher"
    ''' <summary>
    ''' Follows a file the user chose in ToggleWatchScriptFile, or one restored from
    ''' WatchScriptFile. StartWatchingScriptFile disposes and recreates it on each call.
    ''' </summary>
    Private WithEvents GreenEyewatcher As IO.FileSystemWatcher
#End Region

    ''' <summary>
    ''' Selects the concrete script class: MarketConditionForm maps to ScriptMC and
    ''' Full_Script_Access to Script, both in InitializeScriptAsPerHost and in the export and import
    ''' handlers.
    ''' </summary>
    Public Enum EnumCodeHostType
        MarketConditionForm
        Full_Script_Access
    End Enum

    Private _HostType As EnumCodeHostType = EnumCodeHostType.Full_Script_Access

    Public Property HostType As EnumCodeHostType
        Get
            Return _HostType
        End Get
        Set(value As EnumCodeHostType)
            _HostType = value
            ' Setting the host rebuilds Script at once from the current instance, so its class
            ' follows the new value.
            InitializeScriptAsPerHost()
        End Set
    End Property

    ''' <summary>
    ''' Backed by the button's visibility rather than a field; Collapsed, not Hidden, is used so the
    ''' button takes no space when turned off.
    ''' </summary>
    Friend Property ShowSamplesButton As Boolean
        Get
            Return BtnCodeSample.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            BtnCodeSample.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Each branch builds a new script object from the current Script. The call is therefore
    ''' repeated after anything that loads or replaces Script, so its class keeps matching
    ''' _HostType.
    ''' </summary>
    Private Sub InitializeScriptAsPerHost()
        Select Case _HostType
            Case EnumCodeHostType.MarketConditionForm
                Script = New Scripting.ScriptMC(Script)
            Case EnumCodeHostType.Full_Script_Access
                Script = New Scripting.Script(Script)
        End Select
    End Sub
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


        ' InitializeComponent must run first because InitializeData fills the combo boxes it
        ' creates.
        InitializeData()
    End Sub
#Region "UI Load"
    Public Sub LoadLayout(ByVal e As XElement) Implements Interfaces.ILayout.LoadLayout
        ' Set before any combo index changes, so the SelectionChanged handlers return early
        ' instead of writing into Script and raising a save request while values are restored.
        _StartUpLoading = True
        ' Each step has its own Try, so a missing or bad key only skips that one setting; for
        ' example, a broken font element still lets the watch path load.
        Try
            CType(Script, SuperSubBaseAbstract).LoadByKey(e, "Script")
            ScriptingCodeTextBox1.Text = Script.Code
        Catch
        End Try
        Try
            ' The combo index is taken as the enum's integer value. This matches only while the
            ' enum values run 0, 1, 2 and so on, in the order InitializeData added them.
            ScriptingLangauageSelection.SelectedIndex = CInt(Script.CodeType)
            CodeLanguage = Script.CodeType
        Catch
        End Try
        Try
            ScriptingLangauageCompilerVersion.SelectedIndex = CInt(Script.CompilerVersion)
        Catch
        End Try

        Try

            If CommonShared.KeyExist(e, "Font") Then
                ' The stored element is turned back into a SimpleFont whose size is already in WPF
                ' units, the same value SaveLayout wrote, so no point conversion is needed here.
                Dim tmpSimpleFont As SimpleFont = CType(CreateObjectInstance(GetLoadByKey(e, "Font")), SimpleFont)
                With ScriptingCodeTextBox1
                    .FontFamily = New FontFamily(tmpSimpleFont.FontFamily)
                    .FontSize = tmpSimpleFont.FontSize
                    .FontWeight = If(tmpSimpleFont.Bold, FontWeights.Bold, FontWeights.Regular)
                    .FontStyle = If(tmpSimpleFont.Italic, FontStyles.Italic, FontStyles.Normal)
                End With
            End If

        Catch ex As Exception

        End Try

        Try
            WatchScriptFile = LoadAttributeShared(e, "WatchScriptFile", Nothing)
        Catch ex As Exception

        End Try

        ' Restarting both watchers after the path is read lets a session resume following the
        ' user's file, and any external IDE file that still exists.
        WatchScriptFileHandler()
        WatchViusalStudioScriptFileIfExist()
        ' Run after loading because LoadByKey loaded into the existing object, whose class must
        ' still match _HostType.
        InitializeScriptAsPerHost()

        _StartUpLoading = False
    End Sub
#End Region

#Region "UI Save"
    ''' <summary>
    ''' Writes the three pieces LoadLayout reads: the script under key Script, the font under Font,
    ''' and the watched path as an attribute. Unlike SaveCustomControlSettingRequest, the script
    ''' code is kept.
    ''' </summary>
    Public Sub SaveLayout(ByVal e As XElement) Implements Interfaces.ILayout.SaveLayout
        CType(Script, SuperSubBaseAbstract).SaveToByKey(e, "Script")
        Dim tmpFontElement = CreateNewByName("Font")
        Dim tmpFont = New SimpleFont
        With tmpFont
            .FontFamily = ScriptingCodeTextBox1.FontFamily.Source
            .FontSize = ScriptingCodeTextBox1.FontSize
            .Bold = (ScriptingCodeTextBox1.FontWeight = FontWeights.Bold)
            .Italic = (ScriptingCodeTextBox1.FontStyle = FontStyles.Italic)
        End With

        SaveToByKey(e, "Font", tmpFont.Save())
        SaveAttributeShared(e, "WatchScriptFile", WatchScriptFile)
    End Sub

#End Region

#Region "UI Shared"
    ''' <summary>
    ''' Runs from the constructor. It fills the combos from the default Script, then fixes Script's
    ''' class for the current host type.
    ''' </summary>
    Private Sub InitializeData()
        InitializeData(Script)
        InitializeScriptAsPerHost()
    End Sub
#End Region
#Region "Scripting Language Selection"
#Region "UI - ScriptingSelection"


    ''' <summary>
    ''' On the first call, fills each combo with one item per enum value and selects the item
    ''' matching sourceScript. Later calls only look up and select the matching index. The
    ''' SelectionChanged handlers read each item's Tag back as the enum value.
    ''' </summary>
    Private Sub InitializeData(ByVal sourceScript As Scripting.ScriptBase)
        If (ScriptingLangauageSelection.Items.Count = 0) Then
            For Each item As Scripting.ScriptBase.EnumScriptingCodeType In [Enum].GetValues(GetType(Scripting.ScriptBase.EnumScriptingCodeType))
                ScriptingLangauageSelection.Items.Add(UIHelper.GetListItemByEnum(item))
                If (sourceScript.CodeType = item) Then
                    ScriptingLangauageSelection.SelectedItem = CType(ScriptingLangauageSelection.Items(ScriptingLangauageSelection.Items.Count - 1), ComboBoxItem)
                End If
            Next
        Else
            ScriptingLangauageSelection.SelectedIndex = UIHelper.FindComboIndex(ScriptingLangauageSelection, sourceScript.CodeType)
        End If
        If (ScriptingLangauageCompilerVersion.Items.Count = 0) Then
            For Each item As ScriptBase.EnumCompilerVersion In [Enum].GetValues(GetType(ScriptBase.EnumCompilerVersion))
                ScriptingLangauageCompilerVersion.Items.Add(UIHelper.GetListItemByEnum(item))
                If (sourceScript.CompilerVersion = item) Then
                    ScriptingLangauageCompilerVersion.SelectedItem = CType(ScriptingLangauageCompilerVersion.Items(ScriptingLangauageCompilerVersion.Items.Count - 1), ComboBoxItem)
                End If
            Next
        Else
            ScriptingLangauageCompilerVersion.SelectedIndex = UIHelper.FindComboIndex(ScriptingLangauageCompilerVersion, sourceScript.CompilerVersion)

        End If

    
    End Sub
#End Region

#Region "Selection"

#Region " Scripting Library "

    Private Sub ScriptingLangauageSelection_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ScriptingLangauageSelection.SelectionChanged
        ' Ignores changes raised while settings are being restored.
        If _StartUpLoading Then Return

        ' Order matters: CodeType is set first, then highlighting is updated and Script is marked
        ' changed, and only then is a save requested, so the saved settings carry the new
        ' language.
        Script.CodeType = CInt(ScriptingLangauageSelection.SelectedItem.tag)
        CodeLanguage = CType(Script.CodeType, Abstracts.MarketCondition.EnumCodeType)
        Script.NotifyChange()
        OnRequestSaveCustomControlSetting()


    End Sub

    Private Sub ScriptingLangauageCompilerVersion_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ScriptingLangauageCompilerVersion.SelectionChanged
        If _StartUpLoading Then Return
        Script.CompilerVersion = CInt(ScriptingLangauageCompilerVersion.SelectedItem.tag)
        Script.NotifyChange()

        OnRequestSaveCustomControlSetting()

    End Sub

#End Region


#End Region
#Region "Script Syntax Texting"
    Private Property CodeLanguage As Abstracts.MarketCondition.EnumCodeType
        Get
            Return Nothing
        End Get
        Set(value As Abstracts.MarketCondition.EnumCodeType)
            Try

                Select Case value
                    ' Value 0 leaves the current highlighting untouched. Any other value looks up
                    ' a definition using the enum member's name with a leading dot as the file
                    ' extension. Errors are swallowed so highlighting can never break loading.
                    Case 0
                    Case Else
                        ScriptingCodeTextBox1.SyntaxHighlighting = ICSharpCode.AvalonEdit.Highlighting.HighlightingManager.Instance.GetDefinitionByExtension("." & value.ToString)
                End Select

               
            Catch

            End Try

        End Set
    End Property
#End Region


#Region "Property Script Text"
    ''' <summary>
    ''' Registered as two-way by default, so a binding on ScriptText pushes committed editor text
    ''' back to its source without an explicit mode. UpdateScriptFromDependancy copies the value the
    ''' other way, into the editor.
    ''' </summary>
    Public Shared ReadOnly ScriptTextProperty As DependencyProperty = DependencyProperty.Register("ScriptText", GetType(String), GetType(ScriptCodeView), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Property ScriptText As String
        Get
            Return GetValue(ScriptTextProperty)
        End Get
        Set(value As String)
            SetValue(ScriptTextProperty, value)
        End Set
    End Property
#End Region

#Region "Property WatchScriptFile"
    ''' <summary>
    ''' Path of the file the user is watching. It is stored in layout and settings, and reset to
    ''' Nothing when watching is turned off.
    ''' </summary>
    Public Property WatchScriptFile As String

#End Region

    Public Event ScriptingCodeTextBoxLostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)

    ''' <summary>
    ''' Raised before the editor text is committed, so listeners still see Script as it was.
    ''' </summary>
    Public Event OnBeforeScriptChangeFromUpdate(ByVal sender As Object, ByVal e As RoutedEventArgs)

    Public Event OnSaveCustomControlSettingRequest As Interfaces.ISaveLoadCustomControlSettingResponse.OnSaveCustomControlSettingRequestEventHandler Implements Interfaces.ISaveLoadCustomControlSettingResponse.OnSaveCustomControlSettingRequest

    ''' <summary>
    ''' Commit path for editor text: notify listeners, copy the text into Script and ScriptText,
    ''' mark Script changed, notify again, then request a settings save. Listener exceptions are
    ''' caught so a failing handler cannot stop the commit.
    ''' </summary>
    Private Sub OnScriptingCodeTextBoxLostFocus()
        If _StartUpLoading Then Return
        Try

            RaiseEvent OnBeforeScriptChangeFromUpdate(Me, Nothing)
        Catch ex As Exception

        End Try
        Script.Code = ScriptingCodeTextBox1.Text


        ScriptText = ScriptingCodeTextBox1.Text
        Script.NotifyChange()

        Try

            RaiseEvent ScriptingCodeTextBoxLostFocus(Me, Nothing)
        Catch ex As Exception

        End Try
        OnRequestSaveCustomControlSetting()
    End Sub

    ''' <summary>
    ''' Builds a fresh ScriptSettings element holding the current options and raises it to the host,
    ''' passing the element as the first argument and this control as the second.
    ''' </summary>
    Private Sub OnRequestSaveCustomControlSetting()
        Dim tmpSettingsXElement = CreateNewByName("ScriptSettings")
        SaveCustomControlSettingRequest(tmpSettingsXElement)

        RaiseEvent OnSaveCustomControlSettingRequest(tmpSettingsXElement, Me)
    End Sub

#End Region

    Private Sub ScriptingCodeTextBox1_LostFocus(sender As Object, e As RoutedEventArgs) Handles ScriptingCodeTextBox1.LostFocus
        OnScriptingCodeTextBoxLostFocus()
    End Sub


    ''' <summary>
    ''' After confirmation, appends the sample rather than replacing the code, and commits it
    ''' straight into Script without waiting for focus loss.
    ''' </summary>
    Private Sub BtnCodeSample_Click(sender As Object, e As RoutedEventArgs) Handles BtnCodeSample.Click

        If MessageBox.Show("Insert example and the end of script?", "Question", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
            Try
                ' The language combo index is cast to the enum, so this depends on the items being
                ' in enum-value order starting at zero.
                ScriptingCodeTextBox1.Text = ScriptingCodeTextBox1.Text + vbNewLine + Scripting.ScriptBase.GetValidCodeSample(CType(ScriptingLangauageSelection.SelectedIndex, ScriptBase.EnumScriptingCodeType))
                Script.Code = ScriptingCodeTextBox1.Text
                Script.NotifyChange()
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Exports Script cast to the class that HostType selects.
    ''' </summary>
    Private Sub saveFileClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Select Case HostType
            Case EnumCodeHostType.Full_Script_Access
                A.MasterHolder.GetMaster.Applications.IO.Export(CType(Script, garleDor.Scripting.Script))
            Case EnumCodeHostType.MarketConditionForm
                A.MasterHolder.GetMaster.Applications.IO.Export(CType(Script, garleDor.Scripting.ScriptMC))
        End Select
    End Sub
    Private Sub openFileClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Imports into a fresh object, so a cancelled or failed import leaves Script untouched.
        Dim tmpBackup As Object = Nothing
        Dim tmpResult As Boolean
        Select Case HostType
            Case EnumCodeHostType.Full_Script_Access
                tmpBackup = New Scripting.Script
                tmpResult = A.MasterHolder.GetMaster.Applications.IO.Import(CType(tmpBackup, Scripting.Script))
            Case EnumCodeHostType.MarketConditionForm

                tmpBackup = New Scripting.ScriptMC
                tmpResult = A.MasterHolder.GetMaster.Applications.IO.Import(CType(tmpBackup, Scripting.ScriptMC))
        End Select

        ' Stops if the import reported failure, before the user is asked anything.
        If Not (tmpResult) Then Return


        If MessageBox.Show("You are about to import script and existing script will be lost. Continue?", "", MessageBoxButton.OKCancel) <> MessageBoxResult.OK Then Return
        ' Snapshot of the editor state, restored if copying the imported script throws.
        Dim tmpScriptCodeHolder = ScriptingCodeTextBox1.Text
        Dim tmpScriptCompiledLanguageIndex = ScriptingLangauageSelection.SelectedIndex
        Dim tmpScriptCompilerVersionIndex = ScriptingLangauageCompilerVersion.SelectedIndex

        Try
            ' The imported object gets a new GUID before its values are copied into Script.
            CType(tmpBackup, BaseAbstract).ReIssueGUID()
            Script.CopyFrom(tmpBackup)
            ScriptingLangauageSelection.SelectedIndex = UIHelper.FindComboIndex(ScriptingLangauageSelection, CType(tmpBackup, Scripting.ScriptBase).CodeType)
            ScriptingLangauageCompilerVersion.SelectedIndex = UIHelper.FindComboIndex(ScriptingLangauageCompilerVersion, CType(tmpBackup, Scripting.ScriptBase).CompilerVersion)

            ScriptingCodeTextBox1.Text = Script.Code
            Script.NotifyChange()
        Catch
            MessageBox.Show("Script could not be loaded.")
            ScriptingCodeTextBox1.Text = tmpScriptCodeHolder
            ScriptingLangauageSelection.SelectedIndex = tmpScriptCompiledLanguageIndex
            ScriptingLangauageCompilerVersion.SelectedIndex = tmpScriptCompilerVersionIndex
            Script.NotifyChange()

        End Try

    End Sub

    ''' <summary>
    ''' Set at the end of every Dispose(Boolean) call, so later calls skip cleanup; for example, a
    ''' second Dispose() neither disposes the watchers again nor closes associated windows twice.
    ''' </summary>
    Private _DispXElement As Boolean
    Protected Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not _DispXElement Then
            If (disposing) Then
                ' free managed resources
                Try
                    If (watcher IsNot Nothing) Then
                        watcher.Dispose()
                        watcher = Nothing
                    End If
                Catch ex As Exception

                End Try

                Try
                    If (GreenEyewatcher IsNot Nothing) Then
                        GreenEyewatcher.Dispose()
                        GreenEyewatcher = Nothing
                    End If
                Catch ex As Exception

                End Try
                ' Closes the external editor window only when CloseAssociatedWindows finds both of
                ' its conditions set.
                CloseAssociatedWindows()

            End If
        End If
        _DispXElement = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Runs the syntax check on Script and passes the resulting errors to the display routine.
    ''' </summary>
    Private Sub BtnCodeSyntaxCheck_Click(sender As Object, e As RoutedEventArgs) Handles BtnCodeSyntaxCheck.Click
        Dim tmpErrors = A.MasterHolder.GetMaster.Applications.Scripting.CheckSyntax(Script)
        A.MasterHolder.GetMaster.Applications.Scripting.ShowSyntaxErrors(tmpErrors)
    End Sub


    ''' <summary>
    ''' Clears the cached result so the next CompiledObject read fetches it again from the current
    ''' Script.
    ''' </summary>
    Public Sub ResetCompiledObject()
        CompiledObject = Nothing
    End Sub

    Public Function Getparameters() As Reflection.ParameterInfo()
        ' Commits the editor text first, so the parameters reflect what is on screen rather than
        ' the last focus-loss commit.
        UpdateLayoutScript()
        Return Scripting.ScriptingHelper.GetParameters(Script).Data
    End Function

    ''' <summary>
    ''' True only while LoadLayout or LoadCustomControlSetting is running.
    ''' </summary>
    Private _StartUpLoading As Boolean
    ''' <summary>
    ''' Pulls the bound ScriptText into the editor, then checks again for an external IDE file to
    ''' follow.
    ''' </summary>
    Friend Sub UpdateScriptFromDependancy()
        ScriptingCodeTextBox1.Text = ScriptText

        WatchViusalStudioScriptFileIfExist()
    End Sub

    ''' <summary>
    ''' Copies only the code; language and compiler version are already kept in Script by the
    ''' selection handlers.
    ''' </summary>
    Friend Sub UpdateLayoutScript()
        With Script
            .Code = ScriptingCodeTextBox1.Text
        End With

    End Sub
    ''' <summary>
    ''' Extracts an embedded XML form from the script code. For x&lt;Form&gt;a&lt;/Form&gt;,
    ''' &lt;Form&gt; is at index 1 and &lt;/Form&gt; at 8, so the substring starts at 1 with length
    ''' 8-1+6+1=14, which is exactly &lt;Form&gt;a&lt;/Form&gt;.
    ''' </summary>
    Public Function FormParameters() As XElement
        UpdateLayoutScript()
        'need to extract parameters
        Dim tmpCode As String = Script.Code

        ' In VB, a string compared with Nothing is also equal when empty, so both Nothing and
        ' empty code return Nothing.
        If tmpCode = Nothing Then
            Return Nothing
        Else
            If tmpCode.IndexOf("</Form>") > 0 And tmpCode.Trim.IndexOf("<Form>") > 0 Then
                If tmpCode.IndexOf("</Form>") > tmpCode.Trim.IndexOf("<Form>") Then tmpCode = tmpCode.Substring(tmpCode.IndexOf("<Form>"), tmpCode.IndexOf("</Form>") - tmpCode.IndexOf("<Form>") + "<Form>".Length + 1)
            End If

            Dim tmpXMLDoc As XDocument
            Try
                ' Removes the ' and /// comment prefixes in front of tags, so a form written
                ' inside VB or C# comments parses, and strips line breaks. Any parse failure falls
                ' through to return Nothing.
                tmpCode = tmpCode.Replace("'<", "<").Replace("///<", "<").Replace(vbNewLine, "")
                tmpXMLDoc = XDocument.Load(New IO.StringReader(tmpCode))
                Return DirectCast(tmpXMLDoc.FirstNode, XElement)
            Catch ex As Exception
            End Try
        End If

        Return Nothing
    End Function


    Private Sub btnFont_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFont.Click
        Try
            Dim tmpFontDLG As New System.Windows.Forms.FontDialog
            ' WPF font sizes are in 1/96 inch and FontDialog sizes are in points, so dividing by
            ' 96/72 converts them; a 16-unit editor font opens as 12 pt.
            tmpFontDLG.Font = New System.Drawing.Font(ScriptingCodeTextBox1.FontFamily.Source, CType(ScriptingCodeTextBox1.FontSize / 1.3333333333333333, Single))
            Dim tmpResult = tmpFontDLG.ShowDialog()
            If tmpResult = Windows.Forms.DialogResult.Cancel Then
                Return
            End If
            ScriptingCodeTextBox1.FontFamily = New System.Windows.Media.FontFamily(tmpFontDLG.Font.Name)
            ' Reverse conversion: a 12 pt choice becomes 12*96/72 = 16 units.
            ScriptingCodeTextBox1.FontSize = tmpFontDLG.Font.Size * 96.0 / 72.0
            ScriptingCodeTextBox1.FontWeight = If(tmpFontDLG.Font.Bold, FontWeights.Bold, FontWeights.Regular)
            ScriptingCodeTextBox1.FontStyle = If(tmpFontDLG.Font.Italic, FontStyles.Italic, FontStyles.Normal)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

#Region "Save and Load Dialog Setting"
    ''' <summary>
    ''' Fills the snapshot raised by OnRequestSaveCustomControlSetting with a copy of Script whose
    ''' Code is cleared, so only options are stored, plus the font and the watched path.
    ''' </summary>
    Public Sub SaveCustomControlSettingRequest(ByVal e As XElement) Implements Interfaces.ISaveLoadCustomControlSettingResponse.SaveCustomControlSettingRequest
        Dim tmpScript = CType(Script.Copy, Scripting.Script)
        ' Clearing the copy, not Script, keeps the live code intact.
        tmpScript.Code = Nothing
        tmpScript.SaveToByKey(e, "Script")
        Dim tmpFontElement = CreateNewByName("Font")
        Dim tmpFont = New SimpleFont
        With tmpFont
            .FontFamily = ScriptingCodeTextBox1.FontFamily.Source
            .FontSize = ScriptingCodeTextBox1.FontSize
            .Bold = (ScriptingCodeTextBox1.FontWeight = FontWeights.Bold)
            .Italic = (ScriptingCodeTextBox1.FontStyle = FontStyles.Italic)
        End With

        SaveToByKey(e, "Font", tmpFont.Save())
        SaveAttributeShared(e, "WatchScriptFile", WatchScriptFile)
    End Sub

    ''' <summary>
    ''' Mirrors LoadLayout but puts no code into the editor, since saved settings carry none. It
    ''' also does not rebuild Script for the host or look for an external IDE file.
    ''' </summary>
    Public Sub LoadCustomControlSetting(ByVal e As XElement) Implements Interfaces.ISaveLoadCustomControlSettingResponse.LoadCustomControlSetting
        _StartUpLoading = True
        Try
            CType(Script, SuperSubBaseAbstract).LoadByKey(e, "Script")
        Catch
        End Try
        Try
            ScriptingLangauageSelection.SelectedIndex = CInt(Script.CodeType)
            CodeLanguage = Script.CodeType
        Catch
        End Try
        Try
            ScriptingLangauageCompilerVersion.SelectedIndex = CInt(Script.CompilerVersion)
        Catch
        End Try

        Try

            If CommonShared.KeyExist(e, "Font") Then
                Dim tmpSimpleFont As SimpleFont = CType(CreateObjectInstance(GetLoadByKey(e, "Font")), SimpleFont)
                With ScriptingCodeTextBox1
                    .FontFamily = New FontFamily(tmpSimpleFont.FontFamily)
                    .FontSize = tmpSimpleFont.FontSize
                    .FontWeight = If(tmpSimpleFont.Bold, FontWeights.Bold, FontWeights.Regular)
                    .FontStyle = If(tmpSimpleFont.Italic, FontStyles.Italic, FontStyles.Normal)
                End With
            End If
        Catch ex As Exception

        End Try

        Try
            WatchScriptFile = LoadAttributeShared(e, "WatchScriptFile", Nothing)
            ' Restarting the watcher inside this Try means a bad path only skips watching.
            WatchScriptFileHandler()
        Catch ex As Exception

        End Try
        _StartUpLoading = False
    End Sub
#End Region

    ''' <summary>
    ''' Both watchers route through OnWatcherFileChanged with the changed file's full path, so
    ''' either source replaces the script the same way.
    ''' </summary>
    Private Sub watcher_Changed(ByVal sender As Object, ByVal e As IO.FileSystemEventArgs) Handles watcher.Changed
        OnWatcherFileChanged(e.FullPath)


    End Sub

    Private Sub GreenEyewatcher_Changed(sender As Object, e As IO.FileSystemEventArgs) Handles GreenEyewatcher.Changed
        OnWatcherFileChanged(e.FullPath)
    End Sub

    Public Property CloseVisualStudioWhenScriptingIsDone As Boolean

    Public Property ItemGUID As String

#Region "File Watch"
    Private Sub ToggleWatchScriptFile(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)


        ' The selector returns a pair: the dialog result, and the chosen watch settings seeded
        ' from Script's current mode and debug flag.
        Dim tmpResult = FormFileWatchModeSelector.ShowDialogResult("Watch Type", "Select Watch Type", Me.Script.WatchMode, Script.IncludeDebugInformation)


        If tmpResult.Item1 = Forms.DialogResult.Cancel Then Return


        ' Off tears down the user watcher and clears the path. Shared and Dedicated ask for a file
        ' and start watching it; cancelling the file dialog or failing to watch returns before
        ' Script is changed.
        Select Case tmpResult.Item2.WatchMode
            Case Scripting.ScriptBase.EnumScriptWatcherMode.Off
                If GreenEyewatcher IsNot Nothing Then GreenEyewatcher.Dispose()
                GreenEyewatcher = Nothing
                WatchScriptFile = Nothing
                MessageBox.Show("Script watching is turned 'OFF'.")
            Case Scripting.ScriptBase.EnumScriptWatcherMode.Shared, Scripting.ScriptBase.EnumScriptWatcherMode.Dedicated

                Dim tmpOpenDLGCSV = A.MasterHolder.GetMaster.Applications.IO.GetOpenFileDialog(Me, A.MasterHolder.GetMaster.Applications.Scripting.GetScriptingFilesRootFolder())
                If tmpOpenDLGCSV.ShowDialog() Then

                    If StartWatchingScriptFile(tmpOpenDLGCSV.FileName) Then
                        MessageBox.Show("Script watching is turned 'On'.")
                    Else
                        Return
                    End If
                Else
                    Return
                End If

        End Select


        ' Reached only after Off or after watching has started, so Script's mode and path follow
        ' the new watcher state before the save request.
        Me.Script.WatchMode = tmpResult.Item2.WatchMode
        Me.Script.WatchScriptFile = WatchScriptFile

        Script.IncludeDebugInformation = tmpResult.Item2.IncludeDebugInformation


        If (Script.IncludeDebugInformation) Then
        End If
        OnRequestSaveCustomControlSetting()
    End Sub

    Private Function WatchScriptFileHandler() As Boolean
        Return StartWatchingScriptFile(WatchScriptFile)
    End Function

    ''' <summary>
    ''' Always drops the current watcher first. A Nothing, empty or missing path leaves no watcher
    ''' and returns False. For C:\work\rule.vb the watcher gets folder C:\work and filter rule.vb,
    ''' and WatchScriptFile is set only after events are enabled. Exceptions show a message and
    ''' return False.
    ''' </summary>
    Private Function StartWatchingScriptFile(ByVal filepath As String) As Boolean
        Try

            If GreenEyewatcher IsNot Nothing Then GreenEyewatcher.Dispose()
            If filepath = Nothing OrElse Not IO.File.Exists(filepath) Then
                GreenEyewatcher = Nothing
                Return False
            End If

            GreenEyewatcher = New IO.FileSystemWatcher

            Dim tmpfile = New IO.FileInfo(filepath)
            GreenEyewatcher.Path = tmpfile.Directory.FullName

            GreenEyewatcher.Filter = tmpfile.Name
            ' Adds name, attribute, write, access and creation changes to the watcher's existing
            ' filter, so saves that replace the file or only touch it still trigger a reload. One
            ' save can raise several events, and each one rereads the file.
            GreenEyewatcher.NotifyFilter = GreenEyewatcher.NotifyFilter Or IO.NotifyFilters.FileName Or IO.NotifyFilters.Attributes Or IO.NotifyFilters.LastWrite Or IO.NotifyFilters.LastAccess Or IO.NotifyFilters.CreationTime
            GreenEyewatcher.EnableRaisingEvents = True
            WatchScriptFile = filepath
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try


    End Function
#End Region

    ''' <summary>
    ''' Asks for the external IDE file tied to this script's GUID and follows it only when the
    ''' lookup has no errors and the file exists; otherwise nothing changes.
    ''' </summary>
    Public Sub WatchViusalStudioScriptFileIfExist()

        Dim tmpScriptFileInfoResponse = A.MasterHolder.GetMaster.Applications.Scripting.GetViusalStudioConnectionInfo(GetVisualStudioConnectionInfo())
        If tmpScriptFileInfoResponse.HasErrors Then Return
        If Not IO.File.Exists(tmpScriptFileInfoResponse.Data.ScriptFilePath) Then Return
        WatchVisualStudioFile(tmpScriptFileInfoResponse)

    End Sub

#Region "Debugging"
    Private Sub DebugScript(sender As Object, e As RoutedEventArgs)
        
    End Sub
#End Region

#Region "Visual Studio Launch"
    Private Sub OpenWithVisualStudio(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Drops the previous IDE watcher before opening again, so that watcher cannot fire a
        ' reload during the new session.
        If watcher IsNot Nothing Then watcher.Dispose()
        watcher = Nothing
        ' Commits the editor text first, so the connection info carries the current code.
        OnScriptingCodeTextBoxLostFocus()
        Dim tmpScriptFileInfoResponse = A.MasterHolder.GetMaster.Applications.Scripting.OpenScriptWithVisualStudio(GetVisualStudioConnectionInfo())
        If tmpScriptFileInfoResponse.HasErrors Then
            MessageBox.Show(tmpScriptFileInfoResponse.Errors.First.Problem)
            Return
        End If


        WatchVisualStudioFile(tmpScriptFileInfoResponse)

    End Sub


    Private Function GetVisualStudioConnectionInfo() As Arguments.VisualStudioScriptEditingOptions
        ' Keyed by Script.ItemGUID, the same key CloseAssociatedWindows uses to close the window
        ' later.
        Return GetVisualStudioConnectionInfo(Script.ItemGUID)
    End Function

    Private Function GetVisualStudioConnectionInfo(ByVal id As String) As Arguments.VisualStudioScriptEditingOptions
        Dim tmpArgs As New Arguments.VisualStudioScriptEditingOptions
        tmpArgs.ID = id
        tmpArgs.ScriptCode = Script.Code
        tmpArgs.CodeType = Script.CodeType
        Return tmpArgs
    End Function

    Private Sub WatchVisualStudioFile(ByVal tmpScriptFileInfoResponse As Response.GenericResponse(Of Arguments.VisualStudioScriptEditingOptionsResponse))
        ' Set before the watcher is built, so CloseAssociatedWindows can still close the window
        ' even if setting up the watcher fails below.
        _BroughtVisualStudio = True
        Try
            If watcher IsNot Nothing Then watcher.Dispose()
            watcher = New IO.FileSystemWatcher
            Dim tmpfile = New IO.FileInfo(tmpScriptFileInfoResponse.Data.ScriptFilePath)


            watcher.Path = tmpfile.Directory.FullName

            watcher.Filter = tmpfile.Name

            watcher.NotifyFilter = watcher.NotifyFilter Or IO.NotifyFilters.FileName Or IO.NotifyFilters.Attributes Or IO.NotifyFilters.LastWrite Or IO.NotifyFilters.LastAccess Or IO.NotifyFilters.CreationTime
            watcher.EnableRaisingEvents = True

        Catch ex As Exception
        End Try
    End Sub

    Private Sub OnWatcherFileChanged(ByVal filepath As String)
        Try

    
            ' Opened with FileShare.ReadWrite, so reading works while the editor still holds the
            ' file open for writing.
            Dim fs As New IO.FileStream(filepath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Dim sr As New IO.StreamReader(fs)
            Dim lastcontent As String = Nothing
            Try
                ' The file text passes through ReplaceCodeHelpers before it becomes the script
                ' code.
                lastcontent = Scripting.ScriptingHelper.ReplaceCodeHelpers(sr.ReadToEnd)
            Finally
                sr.Dispose()
                fs.Dispose()
            End Try


          
            ' FileSystemWatcher raises its events on a pool thread, so the UI and Script updates
            ' are queued onto the control's dispatcher. A read error is swallowed and leaves the
            ' script unchanged.
            Dispatcher.BeginInvoke(Sub() NotifyNewScript(lastcontent))

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sets Script.Code, ScriptText and the editor text, then runs the normal commit so listeners
    ''' and the settings save see the new code. OnScriptUpdatedFromFileWatch is raised last.
    ''' </summary>
    Private Sub NotifyNewScript(ByVal code As String)
        Me.Script.Code = code
        ScriptText = code
        ScriptingCodeTextBox1.Text = code
        Me.Script.NotifyChange()
        OnScriptingCodeTextBoxLostFocus()
        RaiseEvent OnScriptUpdatedFromFileWatch()
    End Sub

    Public Event OnScriptUpdatedFromFileWatch()

#End Region

    Public Sub CloseAssociatedWindows()
        ' Acts only when this control started an external IDE session and
        ' CloseVisualStudioWhenScriptingIsDone is set. The flag is then cleared, so the window is
        ' closed once.
        If _BroughtVisualStudio AndAlso CloseVisualStudioWhenScriptingIsDone Then
            A.MasterHolder.GetMaster.Applications.Scripting.CloseVisualStudioAssociatedWindow(Script.ItemGUID)
            _BroughtVisualStudio = False
        End If

    End Sub

    Private _BroughtVisualStudio As Boolean

#Region "Interface Dialog Filter"


    ''' <summary>
    ''' Returns two entries for the open dialog, in this order: C# files (*.cs), then VB.NET files
    ''' (*.vb).
    ''' </summary>
    Public Function GetOpenDialogFilter() As List(Of Abstracts.DialogFilter) Implements Interfaces.IDialogFilter.GetOpenDialogFilter
        Dim openext As New List(Of Abstracts.DialogFilter)
        openext.Add(New Abstracts.DialogFilter)
        openext.Last.ExtensionFilter = ("*.cs")
        openext.Last.Description = ("C# Script")
        openext.Add(New Abstracts.DialogFilter)
        openext.Last.Description = ("Vb.Net Script")
        openext.Last.ExtensionFilter = "*.vb"
        Return openext
    End Function
#End Region
End Class
