' Holds the program's settings groups. Each group is created the first time it is read and filled
' from a stored XML document, keyed by its type name in the Import_Export subdirectory. Start
' loads every group by reflecting over the public properties, then raises OnStart. SaveChanges
' raises BeforeSaveChanges, writes each group to its own document, and raises OnSaveChanges only
' if every group saved. Both passes read the groups through Master.Applications.Config, not
' through Me, and state changes on the monitoring group are copied into the monitor application.
Imports garleDor.Core.UIApplication

Namespace Core

    <Serializable>
    Public NotInheritable Class ConfigApplication : Inherits BaseApplication

        ''' <summary>
        ''' The master reference is handed to the base class, which exposes it as Master for the IO,
        ''' UI and Monitor lookups below.
        ''' </summary>
        Public Sub New(ByRef e As MasterApplication)

            MyBase.New(e)

        End Sub

        ''' <summary>
        ''' Raised by Start only after LoadAllSettings has run, so handlers see the stored values
        ''' rather than the constructor defaults.
        ''' </summary>
        Event OnStart()
        ''' <summary>
        ''' Raised after _saveAll returns; if any group failed, _saveAll throws first and this event
        ''' is not raised.
        ''' </summary>
        Event OnSaveChanges()


        ''' <summary>
        ''' Every group property follows the same pattern: a null field means the group has not been
        ''' read yet, so the getter creates it, loads it, and caches it; later reads return the same
        ''' instance. Because the field is WithEvents, handlers attach as soon as it is assigned,
        ''' before LoadSettings runs.
        ''' </summary>
        Dim WithEvents _SoundSetting As Settings.SoundSettings
        Public ReadOnly Property Sound() As garleDor.Settings.SoundSettings
            Get
                If _SoundSetting Is Nothing Then
                    _SoundSetting = New garleDor.Settings.SoundSettings()
                    LoadSettings(_SoundSetting)
                End If
                Return _SoundSetting
            End Get
        End Property

        Dim WithEvents _VoiceSettings As Settings.VoiceSettings
        Public ReadOnly Property Voice() As garleDor.Settings.VoiceSettings
            Get
                If _VoiceSettings Is Nothing Then
                    _VoiceSettings = New garleDor.Settings.VoiceSettings()
                    LoadSettings(_VoiceSettings)
                End If
                Return _VoiceSettings
            End Get
        End Property

        Dim WithEvents _SystemProcessesSetting As Settings.SystemProcessesSettings
        Public ReadOnly Property System() As garleDor.Settings.SystemProcessesSettings
            Get
                If _SystemProcessesSetting Is Nothing Then
                    _SystemProcessesSetting = New garleDor.Settings.SystemProcessesSettings()
                    LoadSettings(_SystemProcessesSetting)
                End If
                Return _SystemProcessesSetting
            End Get
        End Property

        Dim WithEvents _DataSettings As Settings.DataSettings
        Public ReadOnly Property Data() As garleDor.Settings.DataSettings
            Get
                If _DataSettings Is Nothing Then
                    _DataSettings = New garleDor.Settings.DataSettings()
                    LoadSettings(_DataSettings)
                End If
                Return _DataSettings
            End Get
        End Property

        Dim WithEvents _LinxSetting As Settings.LinxSetting
        Public ReadOnly Property Linx() As garleDor.Settings.LinxSetting
            Get
                If _LinxSetting Is Nothing Then
                    _LinxSetting = New garleDor.Settings.LinxSetting()
                    LoadSettings(_LinxSetting)
                End If
                Return _LinxSetting
            End Get
        End Property

        Dim WithEvents _MonitoringSetting As Settings.MonitoringSetting
        Public ReadOnly Property Monitoring() As garleDor.Settings.MonitoringSetting
            Get
                If _MonitoringSetting Is Nothing Then
                    _MonitoringSetting = New garleDor.Settings.MonitoringSetting()
                    LoadSettings(_MonitoringSetting)
                End If
                Return _MonitoringSetting
            End Get
        End Property

        Dim WithEvents _LayoutSetting As Settings.LayoutSetting
        Public ReadOnly Property Layout() As garleDor.Settings.LayoutSetting
            Get
                If _LayoutSetting Is Nothing Then
                    _LayoutSetting = New garleDor.Settings.LayoutSetting()
                    LoadSettings(_LayoutSetting)
                End If
                Return _LayoutSetting
            End Get
        End Property

        Dim WithEvents _GeneralSetting As Settings.GeneralSetting
        Public ReadOnly Property General() As garleDor.Settings.GeneralSetting
            Get
                If _GeneralSetting Is Nothing Then
                    _GeneralSetting = New garleDor.Settings.GeneralSetting()
                    LoadSettings(_GeneralSetting)
                End If
                Return _GeneralSetting
            End Get
        End Property

        Dim WithEvents _EmailSetting As Settings.EmailSetting
        Public ReadOnly Property Email() As garleDor.Settings.EmailSetting
            Get
                If _EmailSetting Is Nothing Then
                    _EmailSetting = New garleDor.Settings.EmailSetting()
                    LoadSettings(_EmailSetting)
                End If
                Return _EmailSetting
            End Get
        End Property
        Dim WithEvents _OrderSetting As Settings.OrderSetting
        Public ReadOnly Property Order() As garleDor.Settings.OrderSetting
            Get
                If _OrderSetting Is Nothing Then
                    _OrderSetting = New garleDor.Settings.OrderSetting()
                    LoadSettings(_OrderSetting)
                End If
                Return _OrderSetting
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other fields, this one is not named after its settings type, but it follows
        ''' the same lazy create-and-load pattern.
        ''' </summary>
        Dim WithEvents _Robot As Settings.RobotConfigSetting
        Public ReadOnly Property Robot() As garleDor.Settings.RobotConfigSetting
            Get
                If _Robot Is Nothing Then
                    _Robot = New garleDor.Settings.RobotConfigSetting()
                    LoadSettings(_Robot)
                End If
                Return _Robot

            End Get
        End Property

        Dim WithEvents _PracticeAccountSettings As Settings.PracticeAccountSettings
        Public ReadOnly Property Practice_Account() As garleDor.Settings.PracticeAccountSettings
            Get
                If _PracticeAccountSettings Is Nothing Then

                    _PracticeAccountSettings = New garleDor.Settings.PracticeAccountSettings()
                    LoadSettings(_PracticeAccountSettings)

                End If
                Return _PracticeAccountSettings
            End Get
        End Property

        Dim WithEvents _ToolBarSettings As Settings.ToolBarSettings
        Public ReadOnly Property Toolbar() As garleDor.Settings.ToolBarSettings
            Get

                If _ToolBarSettings Is Nothing Then
                    _ToolBarSettings = New garleDor.Settings.ToolBarSettings()
                    LoadSettings(_ToolBarSettings)
                End If
                Return _ToolBarSettings
            End Get
        End Property

        ''' <summary>
        ''' Writes one group as its own document: a root element for this application wrapping the
        ''' group's saved element, under the key and subdirectory (Import_Export) that LoadSettings
        ''' reads. A failure is returned rather than thrown, so one bad group does not stop the
        ''' others from saving.
        ''' </summary>
        Private Function _SaveSetting(c As garleDor.Settings.ConfigSetting) As Exception
            Try

                Dim nAllAppSettingDoc = New XDocument
                ' The wrapper element is built from this application, so every saved group
                ' document has the same root, and the group sits as its only child.
                Dim xApp As XElement = garleDor.Abstracts.SuperSubBaseAbstract.CreateNewXElement(Me)
                ' The type name is the storage key, and LoadSettings uses the same key. Two groups
                ' whose types share a name would therefore write to the same store entry.
                Dim itemSetting As String = c.GetType.Name

                xApp.Add(c.Save())

                nAllAppSettingDoc.Add(xApp)

                Master.Applications.IO.SaveStore(itemSetting, Addin.AddInSystemInfoApplication.EnumSubDirectory.Import_Export, nAllAppSettingDoc.ToString())

                nAllAppSettingDoc = Nothing
                xApp = Nothing
                itemSetting = Nothing

            Catch ex As Exception
                Return ex
            End Try
            Return Nothing
        End Function

        Private Sub _saveAll()

            ' Only the first failure is kept. The loop still saves every remaining group before it
            ' reports that failure.
            Dim cSetting As Settings.ConfigSetting = Nothing
            Dim saveError As Exception = Nothing

            ' Any public property whose value is a ConfigSetting is saved, so adding a new group
            ' property is enough to include it. The order in which the properties come back is not
            ' fixed.
            For Each prop As Reflection.PropertyInfo In Me.GetType.GetProperties

                If TypeOf prop.GetValue(Master.Applications.Config, Nothing) Is Settings.ConfigSetting Then
                    cSetting = CType(prop.GetValue(Master.Applications.Config, Nothing), Settings.ConfigSetting)
                    Dim failure As Exception = _SaveSetting(cSetting)
                    ' Example: if the second and fifth groups fail, saveError holds the second
                    ' group's exception and the fifth's is dropped.
                    If saveError Is Nothing Then saveError = failure
                End If

            Next prop

            ' The first failure becomes the inner exception. SaveChanges then stops before
            ' OnSaveChanges is raised.
            If saveError IsNot Nothing Then Throw New InvalidOperationException("A settings group could not be saved.", saveError)

        End Sub

        Sub LoadAllSettings()

            Try

                For Each prop As Reflection.PropertyInfo In Me.GetType.GetProperties
                    If TypeOf prop.GetValue(Master.Applications.Config, Nothing) Is Settings.ConfigSetting Then
                        LoadSettings(CType(prop.GetValue(Master.Applications.Config, Nothing), Settings.ConfigSetting))
                    End If
                Next prop

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' A missing document leaves the group with its constructor values. Any exception from
        ''' reading, Load or ApplyStartUpRules is discarded, so the group may be left partly loaded.
        ''' </summary>
        Sub LoadSettings(m As Settings.ConfigSetting)
            Try
                Dim fileName As String = m.GetType.Name
                Dim xroot As XDocument = Master.Applications.IO.loadStoreAsXML(fileName, Addin.AddInSystemInfoApplication.EnumSubDirectory.Import_Export)
                If xroot IsNot Nothing Then
                    ' The saved document holds one child under the root, which is the group's own
                    ' element. If there are more children, each one is loaded in turn, with the
                    ' startup rules applied after each.
                    For Each x As XElement In xroot.Root.Elements
                        m.Load(x)
                        m.ApplyStartUpRules()
                    Next
                End If
                xroot = Nothing
                fileName = Nothing
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Opens or closes the configuration panel through the UI application. No settings are read
        ''' or written here.
        ''' </summary>
        Sub ShowSettings()
            Master.Applications.UI.TogglePanel(EnumUIPanels.ConfigurationSettings)
        End Sub

        Event BeforeSaveChanges()
        ''' <summary>
        ''' The order matters: BeforeSaveChanges lets listeners push pending edits into the groups
        ''' before they are written, and OnSaveChanges follows only a save that did not throw.
        ''' </summary>
        Sub SaveChanges()
            NotifyBeforeSaveChanges()
            _saveAll()
            NotifySaveChanges()
        End Sub

        Sub NotifyBeforeSaveChanges()
            RaiseEvent BeforeSaveChanges()
        End Sub
        Sub NotifySaveChanges()
            RaiseEvent OnSaveChanges()
        End Sub

        ''' <summary>
        ''' Loading happens first, so OnStart listeners and anything they start see the stored
        ''' settings.
        ''' </summary>
        Public Overrides Sub Start()

            LoadAllSettings()
            RaiseEvent OnStart()

        End Sub

        ''' <summary>
        ''' Runs the same reflection-based save as SaveChanges, but raises neither event. A failure
        ''' still propagates as the InvalidOperationException.
        ''' </summary>
        Private Sub _UpdateAll()

            _saveAll()

        End Sub

        ''' <summary>
        ''' Runs on each OnStateChanged from the monitoring group and copies its four values into
        ''' the monitor. The handler is attached only once the Monitoring getter has created the
        ''' group.
        ''' </summary>
        Private Sub MONITORING_UpdateStates() Handles _MonitoringSetting.OnStateChanged

            Dim m = Master.Applications.Monitor
            m.BenchmarkMaxDepth = _MonitoringSetting.Benchmark_Max
            m.BenchmarkingEnabled = _MonitoringSetting.Benchmarking_Enabled
            m.LoggingEnabled = _MonitoringSetting.Logging_Enabled
            m.LoggingMaxDepth = _MonitoringSetting.Logging_Max
            m = Nothing

        End Sub

#Region "Presentation Layer"

        ''' <summary>
        ''' NoneSet comes first, so it is the value an unassigned variable of this type holds.
        ''' </summary>
        Enum EnumSettingPanels
            NoneSet
            Practice_Account_Panel
            Disk_Space_Panel
            Performance_Panel
            Toolbar_Panel
            Robot_Panel
        End Enum


#End Region

    End Class

End Namespace
