Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports System.Xml
Imports System.Xml.Linq
Imports garleDor.Tools
Imports garleDor.Abstracts

Public NotInheritable Class GSWorldClock : Implements IDisposable

#Region "MEMBER_VARIABLES"
    Private WithEvents dt As DispatcherTimer
    Private _timeZone As New Abstracts.TimeZone("", 0)
    Private _timeZone2 As Abstracts.TimeZone
    Private _time As DateTime = _timeZone.Time
    Private _angle As New RotateTransform()
    Private c1 As Integer = _time.Hour
    Private _initialized As Boolean = False
#End Region


#Region "CONTSTRUCTORS"
    Public Sub New()
        InitializeComponent()
        dt = New DispatcherTimer
        ' Loading selects the first zone and draws the face, so the clock is correct before the
        ' first tick.
        LoadTimeZones()
        HideTimeZoneOptions()
        dt.Interval = TimeSpan.FromSeconds(1)
        dt.Start()
    End Sub
#End Region

#Region "PROPERTIES"
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Starts the clock ticking
    ''' </summary>
    Friend Sub StartClock()
        dt.Start()
    End Sub

    ''' <summary>
    ''' Stops the clock ticking
    ''' </summary>
    Friend Sub StopClock()
        dt.Stop()
    End Sub

    ''' <summary>
    ''' Loads the time zones to the combo box so it will be ready for binding
    ''' </summary>
    Friend Sub LoadTimeZones()


        Dim xDoc As XDocument = ToolSet.LoadXML("/;component/Resources/TimeZone/TimeZones.xml")
        Dim item As ComboBoxItem
        For Each tz As XElement In xDoc.Root.Elements
            _timeZone2 = New Abstracts.TimeZone(tz.Attribute("Name").Value, CInt(tz.Attribute("Offset").Value))
            item = New ComboBoxItem
            item.Content = String.Format("({0}) - {1}", _timeZone2.Offset, _timeZone2.Title)
            item.Tag = _timeZone2
            TimeZoneOptions.Items.Add(item)
            _timeZone2 = Nothing 'garbage collect the item bc it is referenced in item.Tag
        Next
        item = Nothing
        'garbage collect the XDocument now that the time zone list has been loaded
        xDoc = Nothing
        'initialize the combo box and the time zone based on the first item loaded in the initial state
        TimeZoneOptions.SelectedIndex = 0
        ' Needs at least one element in the XML; with none, SelectedItem is Nothing and reading
        ' Tag throws.
        SetTimeZoneBasedOnDrop()
    End Sub

    ''' <summary>
    ''' Gets or sets the currently selected time zone for the clock
    ''' </summary>
    Friend Property TimeZone As Abstracts.TimeZone
        Get
            Return _timeZone
        End Get
        Set(value As Abstracts.TimeZone)
            _timeZone = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the drop down list of available time zones
    ''' </summary>
    Friend Sub ShowTimeZoneOptions()
        If StackPanel1.Visibility <> Windows.Visibility.Visible Then
            StackPanel1.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Hides the drop-down list of available time zones
    ''' </summary>
    Friend Sub HideTimeZoneOptions()
        If StackPanel1.Visibility <> Windows.Visibility.Collapsed Then
            StackPanel1.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
#End Region

#Region "EVENTS"

    ''' <summary>
    ''' Responsible for updating the GUI when a new tick is received
    ''' </summary>
    Private Sub dt_Tick(sender As Object, e As EventArgs) Handles dt.Tick

        UpdateGUI()
    End Sub

    ''' <summary>
    ''' Is a helper method that handles updating the GUI when the dispatch timer ticks
    ''' </summary>
    Private Sub UpdateGUI()
        'Gets the currently selected time zone's time
        _time = _timeZone.Time
        _angle = New RotateTransform
        'Sets the title of the clock
        TextBlockDigital.Text = _timeZone.Title

        'Sets the AM/PM
        AMPM.Text = _time.ToString("tt", CultureInfo.InvariantCulture).ToLower()

        'Updates the Second Angles
        _angle.Angle = _time.Second * 6
        ' A hand and its shadow share one transform, so they always point the same way.
        Second.RenderTransform = _angle
        SecondShadow.RenderTransform = _angle

        'Updates the Minute Angles
        _angle = New RotateTransform()
        ' 6 degrees per minute; the minute hand ignores seconds and steps once a minute.
        _angle.Angle = _time.Minute * 6
        Minute.RenderTransform = _angle
        MinuteShadow.RenderTransform = _angle

        'Updates the Hour Angles
        '********Hour goes all the way to 12, not 24
        c1 = _time.Hour
        ' Folds the 0-23 hour onto the 12-hour dial, so 15 becomes 3 (90 degrees).
        If c1 >= 12 Then
            c1 -= 12
        End If
        ' Each hand needs its own transform; changing the Angle of a shared instance would move
        ' every hand that uses it.
        _angle = New RotateTransform()
        ' Hour hand moves 30 degrees per hour plus half a degree per minute; "/" gives a Double,
        ' so 3:31 is 90 + 15.5 = 105.5 degrees.
        _angle.Angle = c1 * 30 + _time.Minute / 2
        Hour.RenderTransform = _angle
        HourShadow.RenderTransform = _angle

        Me._angle = Nothing
        Me.c1 = Nothing
    End Sub

    ''' <summary>
    ''' Makes changes to the clock to represent a different time zone when an item on the drop-down is selected
    ''' </summary>
    Friend Sub SetTimeZoneBasedOnDrop()
        ' Tag must hold an Abstracts.TimeZone, as set in LoadTimeZones.
        TimeZone = DirectCast(DirectCast(TimeZoneOptions.SelectedItem, ComboBoxItem).Tag, Abstracts.TimeZone)
        UpdateGUI()
    End Sub

    ''' <summary>
    ''' The zone is applied only when the list closes, not on each selection change.
    ''' </summary>
    Private Sub TimeZoneOptions_DropDownClosed(sender As Object, e As EventArgs) Handles TimeZoneOptions.DropDownClosed
        SetTimeZoneBasedOnDrop()
        HideTimeZoneOptions()
    End Sub

#End Region

    Private Sub ParentCanvas_MouseEnter(sender As Object, e As Windows.Input.MouseEventArgs) Handles ParentCanvas.MouseEnter
        ShowTimeZoneOptions()
    End Sub

    Private Sub GSWorldClock_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        ' While the list is open the picker stays visible; DropDownClosed hides it instead.
        If TimeZoneOptions.IsDropDownOpen = False Then
            HideTimeZoneOptions()
        End If
    End Sub

    ''' <summary>
    ''' Both events pass this clock as sender and leave adding or removing to the host.
    ''' </summary>
    Public Event OnAdd(sender As Object)
    Public Event OnRemove(sender As Object)

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        RaiseEvent OnAdd(Me)
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnRemove.Click
        RaiseEvent OnRemove(Me)
    End Sub

    Dim disposed As Boolean = False
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' The timer is stopped before fields are cleared, so no tick runs against them.
                dt.Stop()
                _time = Nothing
                _angle = Nothing
                dt = Nothing
                _timeZone = Nothing
                TimeZoneOptions = Nothing
                ParentCanvas.Children.Clear()

            End If

        End If
        ' Set on every call, so a second Dispose does nothing.
        Me.disposed = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


End Class
