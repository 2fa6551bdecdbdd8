' Settings window that builds one tab per settings group by reflection, lets the user edit each
' group in a DataForm and saves the result. Both constructors go through InitializeDialog, which
' creates the dialog's own Config, fills the tabs and raises On_DialogOpen. OK runs ApplyChanges
' and closes only if it returns True. Cancel raises On_DialogClose before closing. Dispose
' releases each tab's content.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports garleDor.Settings
Imports garleDor.Tools

Partial Public NotInheritable Class SettingsDialog : Inherits Window
    Implements IDisposable


#Region "Constructors"

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' NoneSet selects a tab only if some property name occurs inside that enum name; otherwise
        ' the tab control keeps its default selection.
        InitializeDialog(garleDor.Core.ConfigApplication.EnumSettingPanels.NoneSet)
    End Sub

    Sub New(ByVal e As garleDor.Core.ConfigApplication.EnumSettingPanels)
        ' This call is required by the designer.
        InitializeComponent()
        InitializeDialog(e)
    End Sub

#End Region

#Region "Event Handlers"


    Private Sub Dialog_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Escape Then : Me.Close()

        End If
    End Sub

#End Region

#Region "Properties"

    Private WithEvents Config As garleDor.Core.ConfigApplication

    Friend ReadOnly Property Master() As garleDor.Core.MasterApplication
        Get
            ' Looked up on every access rather than cached in a field.
            Return Global.A.MasterHolder.GetMaster
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Config is a second ConfigApplication of the master: its save writes the program's settings
    ''' and its BeforeSaveChanges is handed on to the program's Config (the same instance would hand
    ''' it to itself without end). Fills one tab per settings group, brings the given panel to the
    ''' front and raises On_DialogOpen, as CloseDialog raises On_DialogClose.
    ''' </summary>
    Private Sub InitializeDialog(ByVal Panel As garleDor.Core.ConfigApplication.EnumSettingPanels)
        Config = New garleDor.Core.ConfigApplication(Master)
        LoadSettings(Panel)
        Master.Applications.UI.ExecuteUIEvent(Core.UIApplication.EnumUIEvent.On_DialogOpen)
    End Sub

    Friend Sub CloseDialog()
        ' Only raises the UI event and does not close the window, which is why Cancel calls Close
        ' afterwards.
        Master.Applications.UI.ExecuteUIEvent(Core.UIApplication.EnumUIEvent.On_DialogClose)
    End Sub

#Region "Events"

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        CloseDialog()
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOK.Click
        ' A False result means an error was already shown, so the window stays open with the
        ' user's edits intact.
        If Not Me.ApplyChanges() Then Return
        Me.DialogResult = True
        Me.Close()
    End Sub

#End Region


    ''' <summary>
    ''' Each block swallows its own errors, so a failure in the debug step still lets the save
    ''' run; a failed save is reported and returns False, which keeps the dialog open.
    ''' </summary>
    Friend Function ApplyChanges() As Boolean

        Try
            ' The layout setting is copied to the master and then reset in the config, so it acts
            ' as a one-time request; when it was on, debug files are cleared.
            Master.DebugMode = Master.Applications.Config.Layout.DebugMode
            Master.Applications.Config.Layout.DebugMode = False
            If Master.DebugMode Then : Master.Applications.IO.ClearDebugFiles()
            End If
        Catch ex As Exception

        End Try

        Try
            ' Saves first, then reloads every setting into the program's Config so it holds the
            ' saved values, and only then notifies listeners.
            Config.SaveChanges()
            With Master.Applications.Config
                .LoadAllSettings()
                .NotifySaveChanges()
            End With
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
        Return True

    End Function

    Friend Sub SetupForm(ByVal f As DataForm)
        With f
            .AutoCommit = False
        End With
    End Sub

    Friend Sub LoadSettings()
        ' The parameterless overload opens on the Disk_Space panel.
        Me.LoadSettings(garleDor.Core.ConfigApplication.EnumSettingPanels.Disk_Space_Panel)
    End Sub

    Friend Sub LoadSettings(ByVal Panel As garleDor.Core.ConfigApplication.EnumSettingPanels)

        ' Tabs are cleared first, so calling this again rebuilds them instead of adding
        ' duplicates.
        Me.WorkspaceTabs.Items.Clear()

        Dim proptext As String
        Dim HeaderItem As TabItem
        Dim asPropInfo As ConfigSetting
        Dim SkipTab As Boolean
        Dim f As DataForm = Nothing

        Try

            ' Property names come from Config's type and are sorted, so tabs appear in
            ' alphabetical order; values are read from the program's Config, which has the same
            ' type, so each PropertyInfo applies to it.
            For Each p As PropertyInfo In Config.GetType().GetProperties.OrderBy(Function(p1) p1.Name)

                ' An error on one property is swallowed, so the remaining tabs still load.
                Try
                    ' Properties whose value is not a ConfigSetting are skipped.
                    If TypeOf p.GetValue(Master.Applications.Config, Nothing) Is ConfigSetting Then

                        asPropInfo = CType(p.GetValue(Master.Applications.Config, Nothing), ConfigSetting)
                        ' And does not short-circuit, so HasAccessSpecialConditions is called even
                        ' for settings that need no license; the tab appears if no license is
                        ' needed or the license grants MinimumLicense.
                        If (asPropInfo.RequiresLicense And Master.Applications.LIC.HasAccessSpecialConditions(asPropInfo.MinimumLicense)) _
                            OrElse Not asPropInfo.RequiresLicense Then

                            ' Underscores become spaces in the header, so "Disk_Space" becomes
                            ' "Disk Space".
                            proptext = p.Name.Replace("_", " ")

                            HeaderItem = New TabItem
                            HeaderItem.Header = proptext
                            SkipTab = False

                            ' Disk_Space and Social get no tab, but they still take part in the
                            ' selection check below.
                            Select Case p.Name
                                Case "Disk_Space"
                                    SkipTab = True
                                Case "Social"
                                    SkipTab = True
                                Case Else
                                    f = New DataForm
                                    ' Auto scroll bars let forms that are larger than the tab area
                                    ' scroll.
                                    Dim sv As New ScrollViewer
                                    sv.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
                                    sv.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                                    sv.Content = f
                                    HeaderItem.Content = sv
                                    Select Case p.Name
                                        Case "Linx"
                                            HeaderItem.Header = "Linx API"
                                    End Select
                                    SetupForm(f)
                                    ' The form edits the ConfigSetting object held by the
                                    ' program's Config.
                                    f.DataFormItem = asPropInfo
                            End Select
                            If Not SkipTab Then Me.WorkspaceTabs.Items.Add(HeaderItem)
                            ' Selects the last tab added. With Disk_Space_Panel,
                            ' "Disk_Space_Panel" contains "Disk_Space", which was skipped, so the
                            ' selection lands on the tab added just before it, or -1 if there is
                            ' none.
                            If Panel.ToString.Contains(p.Name) Then
                                Me.WorkspaceTabs.SelectedIndex = Me.WorkspaceTabs.Items.Count - 1
                            End If
                        End If

                    End If

                Catch ex As Exception
                End Try

            Next

        Finally
        End Try

    End Sub

    Private Sub Config_BeforeSaveChanges() Handles Config.BeforeSaveChanges
        Master.Applications.Config.NotifyBeforeSaveChanges()
    End Sub

#End Region

#Region "Disposable Objects"

    Protected Sub Dispose(disposing As Boolean)
        If Not Me.IsDisposed Then
            If disposing Then
                ' Code to dispose the managed resource of the class
                Dim a As TabItem
                ' Each tab's content, the ScrollViewer holding the form, is passed to
                ' ToolSet.Dispose and then detached before the tabs are cleared.
                For Each a In Me.WorkspaceTabs.Items
                    garleDor.Tools.ToolSet.Dispose(a.Content)
                    a.Content = Nothing
                Next
                Me.WorkspaceTabs.Items.Clear()
            End If
            ' Code to dispose the un-managed resource of the class

        End If
        Me.IsDisposed = True
    End Sub

    Private IsDisposed As Boolean
    ' Public implementation of Dispose pattern callable by consumers.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
