' Hosts a content object in a panel placed on a Canvas that the user drags by its header and
' resizes by its edge, and can move that content into a separate garleDorWindow and back. The
' panel's position is its Margin left and top, and the mouse handlers share the state recorded on
' mouse down: grip side, press point and starting bounds. SetupNativeWindow and
' CleanupNativeWindow move WindowContent between GridHelper and the native window, carrying its
' size and position across. LoadLayout and SaveLayout turn the panel and its content into XML.
' Close raises Closed, which the class handles itself by saving the position if asked and
' disposing; once disposal starts, IsDisposing makes the other entry points return early.
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Xml.Linq
Imports garleDor.Tools

Partial Public NotInheritable Class gsWindow
    Inherits UserControl
    Implements Interfaces.ILayout
    Implements IDisposable

    ''' <summary>
    ''' Suffix of the settings key "gsWindow_" &amp; WindowSettingsKey used by SavePosition and
    ''' LoadPosition; it is also saved in the layout. Panels with the same key read and overwrite
    ''' the same stored position.
    ''' </summary>
    Friend WindowSettingsKey As String = "W1"
    ''' <summary>
    ''' Read by gsWindow_Closed to decide whether SavePosition runs; set by LoadPosition and by a
    ''' loaded layout.
    ''' </summary>
    Friend SaveOnClose As Boolean
    Private mIsNativeWindow As Boolean

#Region "Events"
    Delegate Sub ClosedEventHandler(sender As Object, e As System.EventArgs)
    Public Event Closed As ClosedEventHandler
    Delegate Sub OnHeaderMouseLeftUpEventHandler(sender As Object, e As MouseButtonEventArgs)
    Public Event OnHeaderMouseLeftUp As OnHeaderMouseLeftUpEventHandler
    Delegate Sub OnHeaderMouseLeftDownEventHandler(sender As Object, e As MouseButtonEventArgs)
    Public Event OnHeaderMouseLeftDown As OnHeaderMouseLeftDownEventHandler
#End Region

    ''' <summary>
    ''' Tells OnApplyTemplate whether the content belongs in the native window (SetupNativeWindow)
    ''' or in the panel (CleanupNativeWindow).
    ''' </summary>
    Friend Property IsNativeWindow As Boolean
        Get
            Return mIsNativeWindow
        End Get
        Set(value As Boolean)
            mIsNativeWindow = value
        End Set
    End Property

    ''' <summary>
    ''' Bounds kept between pop-outs, written in CleanupNativeWindow and gsadSaveLayout and stored
    ''' in the layout as "x,y" and "w,h".
    ''' </summary>
    Friend NativeWindowPosition As Point = New Point(0, 0)
    ''' <summary>
    ''' A width or height of exactly 1 means not yet set; SetupNativeWindow replaces it with the
    ''' panel's own size.
    ''' </summary>
    Friend NativeWindowSize As Size = New Size(1, 1)
    ''' <summary>
    ''' Declared WithEvents so the Closing and Closed handlers below follow whichever window is
    ''' currently assigned here.
    ''' </summary>
    Private WithEvents _NativeWindow As garleDorWindow
    ''' <summary>
    ''' Built in code rather than in the template; it starts collapsed, and a click on it pops the
    ''' content out through SetupNativeWindow.
    ''' </summary>
    Private WithEvents _Button As Button = New Button

    ''' <summary>
    ''' Defaults are set after InitializeComponent so that they override the markup values.
    ''' BitmapCache makes WPF render the panel into a cached bitmap.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        VerticalResizeCorner = 1
        HorizontalResizeCorner = 1
        CanMaximize = False
        MaximizeButtonVisibility = Visibility.Collapsed
        CacheMode = New BitmapCache
        HorizontalContentAlignment = HorizontalAlignment.Stretch
        VerticalContentAlignment = VerticalAlignment.Stretch
        Dim NativeWindowImage As New Image
        With NativeWindowImage
            .Width = 17
            .Height = 9
            .Source = New ImageSourceConverter().ConvertFromString("pack://application:,,,/Resources/Graphics/NativeWindow.png")
            .HorizontalAlignment = HorizontalAlignment.Center
            .VerticalAlignment = VerticalAlignment.Center
            .Cursor = Cursors.Hand
        End With
        With _Button
            .Width = 27
            .Height = 16
            .HorizontalAlignment = HorizontalAlignment.Right
            .VerticalAlignment = VerticalAlignment.Top
            .Cursor = Cursors.Hand
            .Visibility = Visibility.Collapsed
        End With
        _Button.Content = NativeWindowImage
    End Sub

    ''' <summary>
    ''' Position comes from Margin, not from Canvas.Left/Top, because every move and load in this
    ''' class writes the margin.
    ''' </summary>
    Private ReadOnly Property Y As Double
        Get
            Return Margin.Top
        End Get
    End Property

    Private ReadOnly Property X As Double
        Get
            Return Margin.Left
        End Get
    End Property

#Region "Dialog"
    ''' <summary>
    ''' Opens the native window centred on the screen.
    ''' </summary>
    Friend Sub ShowDialog()
        ShowDialog(System.Windows.WindowStartupLocation.CenterScreen)
    End Sub
    ''' <summary>
    ''' Window.Show is used, so this returns at once and the caller is not blocked. It does not move
    ''' WindowContent into the window; SetupNativeWindow does that.
    ''' </summary>
    Friend Sub ShowDialog(ByVal e As WindowStartupLocation)
        NativeWindow.WindowStartupLocation = e
        NativeWindow.Show()
    End Sub

#End Region

#Region "HelperProperties"
    ''' <summary>
    ''' The grid's content. CleanupNativeWindow sets it to GridHelper, and WindowContent sits inside
    ''' that grid, so this is not the hosted object itself.
    ''' </summary>
    Public Property content
        Get
            Return ContentGrid.Content
        End Get
        Set(value)
            ContentGrid.Content = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a bare window on first use, with only the minimum size and title. SetupNativeWindow
    ''' fully configures a window only when it creates one itself, so a window made here first keeps
    ''' these plain settings.
    ''' </summary>
    Friend ReadOnly Property NativeWindow As garleDorWindow
        Get
            If _NativeWindow Is Nothing Then
                _NativeWindow = New garleDorWindow
                With _NativeWindow
                    .MinHeight = MinHeight
                    .MinWidth = MinWidth
                    .Title = TitleContent
                End With
            End If
            Return _NativeWindow
        End Get
    End Property

    Public Property CanResize As Boolean

    Public Property IsMaximized As Boolean

    ''' <summary>
    ''' Kept in Label1 and copied to the native window's Title when that window is created or a
    ''' layout is loaded.
    ''' </summary>
    Public Property TitleContent
        Get
            Return Label1.Content
        End Get
        Set(value)
            Label1.Content = value
        End Set
    End Property

    Public Property RemainInsideParent As Boolean

    Public Property DialogMode As WindowStyle

#End Region

    Private Property VerticalResizeCorner As Integer
    Private Property HorizontalResizeCorner As Integer
    Private Property CanMaximize As Boolean
    Private Property MaximizeButtonVisibility As Visibility

    Public Property CanDrag As Boolean
    Private Property ResizeGripVisibility As Visibility

    ''' <summary>
    ''' Chosen by SetupDialog. ToolBox makes the native window a topmost tool window and delays the
    ''' panel's close.
    ''' </summary>
    Private DialogType As DialogTypes = DialogTypes.Normal


#Region "NativeWindow"

    Public Property NativeWindowButtonVisibility As Visibility
        Get
            Return btnNativeWIndow.Visibility
        End Get
        Set(value As Visibility)
            btnNativeWIndow.Visibility = value
        End Set
    End Property

    ''' <summary>
    ''' Runs each time the template is applied, so the content ends up in the host that
    ''' IsNativeWindow names.
    ''' </summary>
    Private Sub NativeWindowInternalOnApplyTemplate()
        If IsDisposing() = True Then Return
        If IsNativeWindow = True Then
            SetupNativeWindow()
        Else
            CleanupNativeWindow()
        End If
    End Sub

    ''' <summary>
    ''' Detaches the content from both hosts first, because a WPF element can have only one parent
    ''' and adding it to the other host while it is still attached throws.
    ''' </summary>
    Private Sub ClearWindowHelper()
        GridHelper?.Children.Clear()
        If _NativeWindow IsNot Nothing Then _NativeWindow.Content = Nothing
    End Sub

    ''' <summary>
    ''' Pops the content out: it empties the panel's host, creates and sizes the window if none
    ''' exists, hides the panel and gives the window the content.
    ''' </summary>
    Private Sub SetupNativeWindow()
        ClearWindowHelper()
        If IsDisposing() = True Then Return
        IsNativeWindow = True

        If _NativeWindow Is Nothing Then
            _NativeWindow = New garleDorWindow
            ' Example: a panel 300 wide with MinWidth 200 and no stored size opens a window 300
            ' wide.
            If NativeWindowSize.Width = 1 Then NativeWindowSize.Width = Math.Max(Width, MinWidth)
            If NativeWindowSize.Height = 1 Then NativeWindowSize.Height = Math.Max(Height, MinHeight)
            With _NativeWindow
                .Top = NativeWindowPosition.Y
                .Left = NativeWindowPosition.X
                .Width = Math.Max(NativeWindowSize.Width, MinWidth)
                .Height = Math.Max(NativeWindowSize.Height, MinHeight)
                .MinWidth = MinWidth
                .MinHeight = MinHeight
                .MaxWidth = MaxWidth
                .MaxHeight = MaxHeight
                .Title = TitleContent
                .Visibility = Visibility.Visible
                .DialogType = DialogType
                .WindowState = WindowState.Normal
                ' The grip is shown only when CanResize is set; otherwise the user cannot resize
                ' the window.
                .ResizeMode = If(CanResize, System.Windows.ResizeMode.CanResizeWithGrip, System.Windows.ResizeMode.NoResize)
                If DialogType = DialogTypes.ToolBox Then
                    .Topmost = True
                    .WindowStyle = WindowStyle.ToolWindow
                End If
            End With
        End If

        ' Hidden, not Collapsed, so the panel keeps its place in the canvas layout while its
        ' content is elsewhere.
        Me.Visibility = Visibility.Hidden

        ' Content is assigned only while the window is empty, so calling this again does not
        ' re-parent it.
        If NativeWindow.Content Is Nothing Then NativeWindow.Content = WindowContent
        NativeWindow.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Brings the content back: it records the window's last bounds so the next pop-out reopens
    ''' there, disposes the window, then puts WindowContent back into GridHelper.
    ''' </summary>
    Private Sub CleanupNativeWindow()
        ClearWindowHelper()

        If IsDisposing() = True Then Return

        If _NativeWindow IsNot Nothing Then
            NativeWindowSize = New Size(_NativeWindow.Width, _NativeWindow.Height)
            NativeWindowPosition = New Point(_NativeWindow.Left, _NativeWindow.Top)
            _NativeWindow.Dispose()
            _NativeWindow = Nothing
        End If

        IsNativeWindow = False

        ' ClearWindowHelper has just emptied the grid, so it is rebuilt on every call that gets
        ' this far. A fully transparent brush, unlike a null background, makes the grid take mouse
        ' hits.
        If GridHelper.Children.Count = 0 Then
            With GridHelper
                .Background = New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))
                .HorizontalAlignment = HorizontalAlignment.Stretch
                .VerticalAlignment = VerticalAlignment.Stretch
                If WindowContent IsNot Nothing Then .Children.Add(WindowContent)
            End With
        End If
        ' The grid becomes the panel's content only when the panel has none yet.
        If content Is Nothing Then content = GridHelper
        Visibility = Visibility.Visible
    End Sub
#End Region

#Region "Drag_and_Resize"
    Public Property CanSnap As Boolean

    ''' <summary>
    ''' Bounds in the parent's coordinates, built from the margin and the rendered size.
    ''' </summary>
    Friend Function GetRectangle() As Rect
        Return New Rect(X, Y, ActualWidth, ActualHeight)
    End Function


    Private Sub EscapeKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Escape
                Close()
                Exit Sub
        End Select
    End Sub
    ''' <summary>
    ''' Opt-in Escape-to-close. Each call adds one more handler.
    ''' </summary>
    Friend Sub AddEscapeKeyClose()
        AddHandler KeyDown, AddressOf EscapeKeyDown
    End Sub


    Private Function gsWindowKey() As String
        Return "gsWindow_" & WindowSettingsKey
    End Function
    ''' <summary>
    ''' Stored as "x,y" in the invariant culture; a margin of 120.5, 40 is saved as "120.5,40"
    ''' whatever the user's locale.
    ''' </summary>
    Friend Sub SavePosition()
        Dim gsWindowPoint = New Point(Margin.Left, Margin.Top)
        Global.A.MasterHolder.GetMaster.Applications.IO(gsWindowKey(), Nothing) = gsWindowPoint.X.ToString(Globalization.CultureInfo.InvariantCulture) & "," & gsWindowPoint.Y.ToString(Globalization.CultureInfo.InvariantCulture)
    End Sub

    Friend Sub LoadPosition()
        LoadPosition(True)
    End Sub

    ''' <summary>
    ''' Reads the stored point and clamps it to the main UI. Example: "900,-20" on an 800x600 UI
    ''' with Width 300 gives X 800-300=500 and Y 0. The negative checks run after the overflow
    ''' checks, so a panel wider than the UI lands at 0. If no point is stored, the margin is left
    ''' unchanged.
    ''' </summary>
    Friend Sub LoadPosition(SavePositionOnClose As Boolean)
        SaveOnClose = SavePositionOnClose
        Dim gsWindowPoint As String = Global.A.MasterHolder.GetMaster.Applications.IO(gsWindowKey(), Nothing)
        If gsWindowPoint <> Nothing Then
            Dim TmpPoint = New Point(Double.Parse(gsWindowPoint.Split(",")(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(gsWindowPoint.Split(",")(1), Globalization.CultureInfo.InvariantCulture))
            Dim MainUI = A.MasterHolder.GetMainUI
            If TmpPoint.X > MainUI.ActualWidth Then TmpPoint.X = MainUI.ActualWidth - Width
            If TmpPoint.X < 0 Then TmpPoint.X = 0
            If TmpPoint.Y > MainUI.ActualHeight Then TmpPoint.Y = MainUI.ActualHeight - Height
            If TmpPoint.Y < 0 Then TmpPoint.Y = 0
            Margin = New Thickness(TmpPoint.X, TmpPoint.Y, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' The in-panel host for WindowContent, filled by CleanupNativeWindow.
    ''' </summary>
    Private WithEvents GridHelper As Grid = New Grid

    ''' <summary>
    ''' The hosted object, shown either in GridHelper or in the native window. Add only records it;
    ''' it appears once SetupNativeWindow or CleanupNativeWindow places it.
    ''' </summary>
    Friend Property WindowContent

    Friend Sub Add(e)
        WindowContent = e
    End Sub

    ''' <summary>
    ''' ToolBox fixes the size at the current Width and Height, centres the panel on the active
    ''' window (or on the main window if none is active) and pops it out at once. Example: an active
    ''' window at Left 100 and Width 800 with a panel 200 wide gives X = 100+400-100 = 400.
    ''' </summary>
    Friend Sub SetupDialog(e As DialogTypes)
        DialogType = e
        Select Case e
            Case DialogTypes.ToolBox
                MaximizeButtonVisibility = Visibility.Collapsed
                ResizeGripVisibility = Visibility.Collapsed
                CanResize = False
                RemainInsideParent = True
                _Button.Visibility = Visibility.Collapsed
                IsNativeWindow = True
                MaxWidth = Width
                MinWidth = Width
                MaxHeight = Height
                MinHeight = Height

                ' Falls back to the main window when no window reports IsActive.
                Dim SelectedWin As Window = Application.Current.MainWindow

                For Each win In Application.Current.Windows
                    If win.IsActive = True Then
                        SelectedWin = win
                        Exit For
                    End If
                Next
                NativeWindowPosition.Y = SelectedWin.Top + (SelectedWin.Height / 2) - (Height / 2)
                NativeWindowPosition.X = SelectedWin.Left + (SelectedWin.Width / 2) - (Width / 2)

                ' IsNativeWindow was set above, so in the ToolBox branch this check is true.
                If IsNativeWindow Then
                    SetupNativeWindow()
                End If
        End Select
    End Sub


#End Region

    ''' <summary>
    ''' The border is cleared before the host is synced. Re-applying the template moves the content
    ''' again.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        BorderThickness = New Thickness(0)
        NativeWindowInternalOnApplyTemplate()
    End Sub

    ''' <summary>
    ''' Handles the class's own Closed event, so every Close ends this instance's life; the position
    ''' is saved before Dispose clears the content.
    ''' </summary>
    Private Sub gsWindow_Closed(sender As Object, e As EventArgs) Handles MyClass.Closed
        If SaveOnClose = True Then SavePosition()
        Dispose()
    End Sub

#Region "Serialization"
    Public Sub LoadLayout(e As XElement) Implements Interfaces.ILayout.LoadLayout
        If IsDisposing() = True Then Return
        gsadLoadLayout(e)
    End Sub

    ''' <summary>
    ''' Each window attribute falls back to the current value, except size, Z and position, which
    ''' pass Nothing. The content is rebuilt from the first child element: from an add-in id if
    ''' AddInPlatformWindowInfo is present, otherwise from the element's local name taken as a type.
    ''' A failure while building the content is swallowed, and the native bounds below are still
    ''' read.
    ''' </summary>
    Private Sub gsadLoadLayout(ByVal gsLayout As XElement)
        Dim attributeHelper As New Abstracts.BaseAbstract
        IsMaximized = attributeHelper.LoadAttribute(gsLayout, "IsMaximized", IsMaximized)
        CanResize = attributeHelper.LoadAttribute(gsLayout, "CanResize", CanResize)
        MinWidth = attributeHelper.LoadAttribute(gsLayout, "MinWidth", MinWidth)
        MinHeight = attributeHelper.LoadAttribute(gsLayout, "MinHeight", MinHeight)
        TitleContent = attributeHelper.LoadAttribute(gsLayout, "TitleContent", TitleContent)
        SaveOnClose = attributeHelper.LoadAttribute(gsLayout, "SaveOnClose", SaveOnClose)
        WindowSettingsKey = attributeHelper.LoadAttribute(gsLayout, "WindowSettingsKey", WindowSettingsKey)

        IsNativeWindow = attributeHelper.LoadAttribute(gsLayout, "IsNativeWindow", IsNativeWindow)
        Width = attributeHelper.LoadAttribute(gsLayout, "Width", Nothing)
        Height = attributeHelper.LoadAttribute(gsLayout, "Height", Nothing)
        Z = attributeHelper.LoadAttribute(gsLayout, "Z", Nothing)
        Margin = New Thickness(attributeHelper.LoadAttribute(gsLayout, "X", Nothing), attributeHelper.LoadAttribute(gsLayout, "Y", Nothing), 0, 0)

        If gsLayout IsNot Nothing Then
            If gsLayout.HasElements Then
                Dim temp As String = attributeHelper.LoadAttribute(gsLayout, "AddInPlatformWindowInfo", Nothing)
                Try
                    Dim CreatedObject As Object
                    If temp = Nothing Then
                        CreatedObject = attributeHelper.CreateObjectInstance(gsLayout.Elements.First.Name.LocalName)
                    Else
                        CreatedObject = A.MasterHolder.GetMaster.Applications.Strategy.LoadCustomWindowsAddinByGUID(temp)
                        A.MasterHolder.GetMaster.Applications.Strategy.AttachAddinConnection(CreatedObject)
                    End If


                    If CreatedObject IsNot Nothing Then
                        ' Content that supplies a WindowSetup sets the panel's minimum size before
                        ' it is added.
                        If TypeOf CreatedObject Is Interfaces.IWindowsSetup Then
                            With CType(CreatedObject, Interfaces.IWindowsSetup).WindowSetup
                                MinHeight = .MinHeight
                                MinWidth = .MinWidth
                            End With
                        End If
                        Add(CreatedObject)
                        If TypeOf CreatedObject Is Interfaces.ILayout Then
                            ' The same first child that named the content is given to it, matching
                            ' what gsadSaveLayout writes.
                            If gsLayout.Elements.Count > 0 Then CType(CreatedObject, Interfaces.ILayout).LoadLayout(gsLayout.Elements.First)
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        End If

        ' Parsed from the "w,h" and "x,y" strings written by gsadSaveLayout, in the invariant
        ' culture.
        Dim bBufferWindow As String = attributeHelper.LoadAttribute(gsLayout, "NativeWindowSize", Nothing)
        If bBufferWindow <> Nothing Then
            NativeWindowSize = New Size(Double.Parse(bBufferWindow.Split(",")(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(bBufferWindow.Split(",")(1), Globalization.CultureInfo.InvariantCulture))
        End If
        bBufferWindow = attributeHelper.LoadAttribute(gsLayout, "NativeWindowPosition", Nothing)
        If bBufferWindow <> Nothing Then
            NativeWindowPosition = New Point(Double.Parse(bBufferWindow.Split(",")(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(bBufferWindow.Split(",")(1), Globalization.CultureInfo.InvariantCulture))
        End If

        ' The NativeWindow getter creates a bare window if none exists. When OnApplyTemplate later
        ' calls SetupNativeWindow, it finds that window and skips its own sizing, so the bounds
        ' must be set here.
        If IsNativeWindow Then
            NativeWindow.Width = NativeWindowSize.Width
            NativeWindow.Height = NativeWindowSize.Height
            NativeWindow.Left = NativeWindowPosition.X
            NativeWindow.Top = NativeWindowPosition.Y
            NativeWindow.Title = TitleContent
        End If

    End Sub

    ''' <summary>
    ''' Counterpart of gsadLoadLayout: one element with the window's attributes and, as its first
    ''' child, an element named by the content's type that the content fills through ILayout.
    ''' </summary>
    Private Sub gsadSaveLayout(ByVal e As XElement)
        Dim attributeHelper As New Abstracts.BaseAbstract
        Dim gsLayout As XElement = Abstracts.SuperBaseAbstract.CreateNewXElement(Me)
        attributeHelper.SaveAttribute(gsLayout, "IsMaximized", IsMaximized)
        attributeHelper.SaveAttribute(gsLayout, "CanResize", CanResize)
        attributeHelper.SaveAttribute(gsLayout, "MinWidth", MinWidth)
        attributeHelper.SaveAttribute(gsLayout, "MinHeight", MinHeight)
        attributeHelper.SaveAttribute(gsLayout, "TitleContent", TitleContent)
        attributeHelper.SaveAttribute(gsLayout, "SaveOnClose", SaveOnClose)
        attributeHelper.SaveAttribute(gsLayout, "WindowSettingsKey", WindowSettingsKey)
        attributeHelper.SaveAttribute(gsLayout, "IsNativeWindow", IsNativeWindow)
        attributeHelper.SaveAttribute(gsLayout, "Width", Width)
        attributeHelper.SaveAttribute(gsLayout, "Height", Height)
        attributeHelper.SaveAttribute(gsLayout, "Z", Z)
        attributeHelper.SaveAttribute(gsLayout, "X", Margin.Left)
        attributeHelper.SaveAttribute(gsLayout, "Y", Margin.Top)
        ' Takes the bounds from the live window so that moves the user made since the last pop-out
        ' are saved.
        If IsNativeWindow AndAlso _NativeWindow IsNot Nothing Then
            NativeWindowSize = New Size(_NativeWindow.Width, _NativeWindow.Height)
            NativeWindowPosition = New Point(_NativeWindow.Left, _NativeWindow.Top)
        End If
        attributeHelper.SaveAttribute(gsLayout, "NativeWindowSize", NativeWindowSize.Width.ToString(Globalization.CultureInfo.InvariantCulture) & "," & NativeWindowSize.Height.ToString(Globalization.CultureInfo.InvariantCulture))
        attributeHelper.SaveAttribute(gsLayout, "NativeWindowPosition", NativeWindowPosition.X.ToString(Globalization.CultureInfo.InvariantCulture) & "," & NativeWindowPosition.Y.ToString(Globalization.CultureInfo.InvariantCulture))
        ' Stores the add-in id so that loading recreates the content through the add-in strategy
        ' instead of by type name.
        If TypeOf WindowContent Is Addin.AddInPlatformWindow Then
            attributeHelper.SaveAttribute(gsLayout, "AddInPlatformWindowInfo", CType(WindowContent, Addin.AddInPlatformWindow).AddinInfo.UniqueGUID)
        End If
        If WindowContent IsNot Nothing Then
            Dim content As XElement = Abstracts.SuperBaseAbstract.CreateNewXElement(WindowContent)
            ' The child element is added even when the content has no ILayout, because loading
            ' needs its name to create the object.
            If TypeOf WindowContent Is Interfaces.ILayout Then CType(WindowContent, Interfaces.ILayout).SaveLayout(content)
            gsLayout.Add(content)
        End If
        ' Appends to the caller's element rather than replacing anything in it.
        e.Add(gsLayout)
    End Sub
#End Region

    Public Sub SaveLayout(e As XElement) Implements Interfaces.ILayout.SaveLayout
        If IsDisposing() = True Then Return
        gsadSaveLayout(e)
    End Sub

    ''' <summary>
    ''' DisposeOnce makes Dispose do its work only once. DisposeActive is set when teardown starts
    ''' and is read by IsDisposing, so handlers fired during teardown (native Closing, template,
    ''' layout) return early.
    ''' </summary>
    Private DisposeOnce As Boolean, DisposeActive As Boolean
    Friend Function IsDisposing() As Boolean
        Return DisposeActive
    End Function
    ''' <summary>
    ''' Teardown order: button, both hosts, native window, content, grid. The content leaves both
    ''' hosts before it is disposed through ToolSet.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.DisposeOnce Then
            If disposing Then
                DisposeActive = True

                If _Button IsNot Nothing Then
                    _Button.Content = Nothing
                    _Button.Style = Nothing
                End If
                _Button = Nothing

                ClearWindowHelper()

                If _NativeWindow IsNot Nothing Then
                    _NativeWindow.Dispose()
                    ' The window is closed only if it is still visible and no ToolBox close is in
                    ' progress; in that case the Closing handler set AvoidClosingEvents because
                    ' the window is already closing.
                    If Not AvoidClosingEvents Then If _NativeWindow.IsVisible Then _NativeWindow.Close()
                End If
                _NativeWindow = Nothing

                If WindowContent IsNot Nothing Then garleDor.Tools.ToolSet.Dispose(WindowContent)
                GridHelper.Children.Clear()
                GridHelper = Nothing

                content = Nothing
                CacheMode = Nothing
                DataContext = Nothing
                content = Nothing
                WindowContent = Nothing
            End If
            GC.Collect()
        End If
        Me.DisposeOnce = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Two-tick delay for a ToolBox close. The first tick after Closing only clears
    ''' AvoidCancelClosingEvent. The second tick stops the timer and calls Close, so the panel
    ''' closes about 200 ms after its native window.
    ''' </summary>
    Private WithEvents TimerDataProc As System.Windows.Threading.DispatcherTimer
    Private AvoidCancelClosingEvent As Boolean
    Private AvoidClosingEvents As Boolean
    Private Sub TimerDataProc_Tick(sender As Object, e As EventArgs) Handles TimerDataProc.Tick
        If AvoidCancelClosingEvent = False Then
            TimerDataProc.Stop()
            Close()
        End If
        AvoidCancelClosingEvent = False
    End Sub

    Private Sub _Button_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles _Button.Click
        SetupNativeWindow()
    End Sub

    ''' <summary>
    ''' Adds the panel to the canvas only if it has no parent yet; a panel already in another
    ''' container stays where it is.
    ''' </summary>
    Public Sub Show(c As Canvas)
        If Parent Is Nothing Then
            c.Children.Add(Me)
        End If
    End Sub

    ''' <summary>
    ''' Places the panel at a left and top margin from 0 to 49.
    ''' </summary>
    Public Sub SetRandomPosition()
        Margin = New Thickness(New Random().Next(50), New Random().Next(50), 0, 0)
    End Sub

    ''' <summary>
    ''' Stored as the Canvas ZIndex attached property, so the parent canvas orders its children by
    ''' this value; it is also saved in the layout.
    ''' </summary>
    Public Property Z As Integer
        Get
            Return Canvas.GetZIndex(Me)
        End Get
        Set(value As Integer)
            Canvas.SetZIndex(Me, value)
        End Set
    End Property

    Private Function GetNewZIndex() As Integer
        Return GetMaxZIndex() + 1
    End Function

    ''' <summary>
    ''' Every child of the parent Canvas is cast to gsWindow, so the parent must be a Canvas holding
    ''' only gsWindow items. Example: siblings at Z 2 and 5 give 5, and SetTopMost sets 6. With no
    ''' parent the result is 0.
    ''' </summary>
    Private Function GetMaxZIndex() As Integer
        Dim zMax As Integer = 0
        If Parent IsNot Nothing Then
            For Each w As gsWindow In CType(Parent, Canvas).Children
                If Not w Is Me Then zMax = Math.Max(w.Z, zMax)
            Next w
        End If
        Return zMax
    End Function

    ''' <summary>
    ''' Called from the tunnelling PreviewMouseLeftButtonDown, so any click in the panel brings it
    ''' to the front before a child control handles the click.
    ''' </summary>
    Friend Sub SetTopMost()
        Z = GetNewZIndex()
    End Sub


    ''' <summary>
    ''' Shared drag state: cgrGrip is the edge being resized, blnGrip is true while the button is
    ''' down, cgrPoint is the press point in the parent, and cgrRect is the panel's bounds at the
    ''' press. System.Drawing types hold these as whole pixels.
    ''' </summary>
    Private cgrGrip As gsWindow.EnumGripLocation = EnumGripLocation.Grip_Bottom
    Private blnGrip As Boolean
    Private cgrPoint As System.Drawing.Point
    Private cgrRect As System.Drawing.Rectangle
    Private blnOffset As Boolean
    ''' <summary>
    ''' Records the starting state and captures the mouse on the header or edge, so moves outside it
    ''' keep arriving until ManageMouseDownUp releases it.
    ''' </summary>
    Public Sub ManageMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        blnGrip = True
        cgrPoint = Convert(e.GetPosition(Parent))
        cgrRect = New System.Drawing.Rectangle(X, Y, Width, Height)
        sender.CaptureMouse()
    End Sub
    Public Function Convert(ByVal [e] As System.Windows.Point) As System.Drawing.Point
        Return New System.Drawing.Point([e].X, [e].Y)
    End Function
    ''' <summary>
    ''' Picks the grip only while no button is held, so the edge being dragged does not change
    ''' during a resize. A point outside a rectangle inset 10 px counts as near an edge. Example: a
    ''' panel at 100,100 sized 200x150 has inner bounds 110..290 by 110..240, so (105,245) gives
    ''' Grip_BottomLeft.
    ''' </summary>
    Private Sub ManageMouseMove(sender As Object, e As System.Drawing.Point)
        If blnGrip Then Exit Sub
        Dim LocalPoint As New System.Drawing.Point(e.X, e.Y)
        Dim intExitRange As Integer = 10
        Dim SmallerRectangle As New System.Drawing.Rectangle(X + intExitRange, Y + intExitRange, Width - (intExitRange * 2), Height - (intExitRange * 2))
        If Not SmallerRectangle.Contains(LocalPoint) Then
            Dim conditioncheck As Boolean = True
            ' Select Case True: the first matching case wins, so the corners are tested before the
            ' sides.
            Select Case conditioncheck
                Case e.X < SmallerRectangle.Left And e.Y < SmallerRectangle.Top : cgrGrip = EnumGripLocation.Grip_TopLeft
                Case e.X > SmallerRectangle.Right And e.Y < SmallerRectangle.Top : cgrGrip = EnumGripLocation.Grip_TopRight
                Case e.X > SmallerRectangle.Right And e.Y > SmallerRectangle.Bottom : cgrGrip = EnumGripLocation.Grip_BottomRight
                Case e.X < SmallerRectangle.Left And e.Y > SmallerRectangle.Bottom : cgrGrip = EnumGripLocation.Grip_BottomLeft
                Case e.X < SmallerRectangle.Left : cgrGrip = EnumGripLocation.Grip_Left
                Case e.X > SmallerRectangle.Right : cgrGrip = EnumGripLocation.Grip_Right
                Case e.Y < SmallerRectangle.Top : cgrGrip = EnumGripLocation.Grip_Top
                Case e.Y > SmallerRectangle.Bottom : cgrGrip = EnumGripLocation.Grip_Bottom
            End Select
            Select Case cgrGrip
                Case gsWindow.EnumGripLocation.Grip_Top, gsWindow.EnumGripLocation.Grip_Bottom
                    sender.Cursor = Cursors.ScrollNS
                Case gsWindow.EnumGripLocation.Grip_TopRight, gsWindow.EnumGripLocation.Grip_BottomLeft
                    sender.Cursor = Cursors.SizeNESW
                Case gsWindow.EnumGripLocation.Grip_Left, gsWindow.EnumGripLocation.Grip_Right
                    sender.Cursor = Cursors.ScrollWE
                Case gsWindow.EnumGripLocation.Grip_BottomRight, gsWindow.EnumGripLocation.Grip_TopLeft
                    sender.Cursor = Cursors.SizeNWSE
            End Select
        Else
            sender.Cursor = Cursors.Arrow
        End If
    End Sub


    Private Sub ManageMouseRectangle(e As System.Windows.Rect)
        ManageMouseLocation(e.X, e.Y)
        Width = e.Width
        Height = e.Height
    End Sub
    Private Sub ManageMouseDownUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        blnGrip = False
        sender.ReleaseMouseCapture()
    End Sub
    ''' <summary>
    ''' Updates the grip and cursor, then resizes only while the button is held, the mouse is
    ''' captured and the cursor shows a resize shape (not the Arrow set inside the inset).
    ''' </summary>
    Public Sub ManageMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim pnt As System.Windows.Point = e.GetPosition(Parent)
        Dim NewPoint As System.Drawing.Point = Convert(pnt)
        ManageMouseMove(sender, NewPoint)
        If blnGrip And sender.IsMouseCaptured Then
            Try
                If Not sender.Cursor Is Cursors.Arrow Then
                    Dim OtherPoint As New System.Windows.Point(NewPoint.X - cgrPoint.X, NewPoint.Y - cgrPoint.Y)
                    ManageMouseGrip(cgrGrip, OtherPoint)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Parent here is the mouse offset since the press, not the control's Parent. Each move starts
    ''' again from cgrRect, so the offset is counted from the press. Sizes stay at least 1. Dragging
    ''' past the opposite edge flips the panel: with width 200, a right-grip offset of -250 gives
    ''' 200-250=-50, so X moves left by 50 and the width becomes 50.
    ''' </summary>
    Private Sub ManageMouseGrip(ByVal sense As EnumGripLocation, ByVal Parent As System.Windows.Point)
        Dim Child As New System.Windows.Rect(cgrRect.X, cgrRect.Y, cgrRect.Width, cgrRect.Height)
        Try
            Select Case sense
                Case gsWindow.EnumGripLocation.Grip_Right
                    If Child.Width + Parent.X < 0 Then
                        Child.X = Child.X - Math.Abs(Child.Width + Parent.X)
                    End If
                    Child.Width = Math.Max(Math.Abs(Child.Width + Parent.X), 1)
                Case gsWindow.EnumGripLocation.Grip_Left
                    If Child.Width - Parent.X > 0 Then
                        Child.X = Child.X + (Parent.X)
                    Else
                        Child.X = Child.X + (Child.Width - 1)
                    End If
                    Child.Width = Math.Max(Math.Abs(Child.Width - Parent.X), 1)
                Case gsWindow.EnumGripLocation.Grip_Bottom
                    If Child.Height + Parent.Y < 0 Then
                        Child.Y = Child.Y - Math.Abs(Child.Height + Parent.Y)
                    End If
                    Child.Height = Math.Max(Math.Abs(Child.Height + Parent.Y), 1)
                Case gsWindow.EnumGripLocation.Grip_Top
                    If Child.Height - Parent.Y > 0 Then
                        Child.Y = Child.Y + (Parent.Y)
                    Else
                        Child.Y = Child.Y + (Child.Height - 1)
                    End If
                    Child.Height = Math.Max(Math.Abs(Child.Height - Parent.Y), 1)
                Case gsWindow.EnumGripLocation.Grip_TopLeft
                    If Child.Height - Parent.Y > 0 Then
                        Child.Y = Child.Y + (Parent.Y)
                    Else
                        Child.Y = Child.Y + (Child.Height - 1)
                    End If
                    Child.Height = Math.Max(Math.Abs(Child.Height - Parent.Y), 1)
                    If Child.Width - Parent.X > 0 Then
                        Child.X = Child.X + (Parent.X)
                    Else
                        Child.X = Child.X + (Child.Width - 1)
                    End If
                    Child.Width = Math.Max(Math.Abs(Child.Width - Parent.X), 1)
                Case gsWindow.EnumGripLocation.Grip_BottomLeft
                    If Child.Width - Parent.X > 0 Then
                        Child.X = Child.X + (Parent.X)
                    Else
                        Child.X = Child.X + (Child.Width - 1)
                    End If
                    Child.Width = Math.Max(Math.Abs(Child.Width - Parent.X), 1)
                    If Child.Height + Parent.Y < 0 Then
                        Child.Y = Child.Y - Math.Abs(Child.Height + Parent.Y)
                    End If
                    Child.Height = Math.Max(Math.Abs(Child.Height + Parent.Y), 1)
                Case gsWindow.EnumGripLocation.Grip_BottomRight
                    If Child.Height + Parent.Y < 0 Then
                        Child.Y = Child.Y - Math.Abs(Child.Height + Parent.Y)
                    End If
                    Child.Height = Math.Max(Math.Abs(Child.Height + Parent.Y), 1)
                    If Child.Width + Parent.X < 0 Then
                        Child.X = Child.X - Math.Abs(Child.Width + Parent.X)
                    End If
                    Child.Width = Math.Max(Math.Abs(Child.Width + Parent.X), 1)
                Case gsWindow.EnumGripLocation.Grip_TopRight
                    If Child.Height - Parent.Y > 0 Then
                        Child.Y = Child.Y + (Parent.Y)
                    Else
                        Child.Y = Child.Y + (Child.Height - 1)
                    End If
                    Child.Height = Math.Max(Math.Abs(Child.Height - Parent.Y), 1)
                    If Child.Width + Parent.X < 0 Then
                        Child.X = Child.X - Math.Abs(Child.Width + Parent.X)
                    End If
                    Child.Width = Math.Max(Math.Abs(Child.Width + Parent.X), 1)
            End Select
            ' Errors during the resize are swallowed; the new bounds reach the panel through the
            ' margin and the Width and Height.
            ManageMouseRectangle(Child)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Closing only raises Closed; gsWindow_Closed then saves the position and disposes.
    ''' </summary>
    Public Sub Close()
        RaiseEvent Closed(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Left and top are clamped to at least 5, so the panel cannot leave the parent's top-left; the
    ''' right and bottom are not clamped.
    ''' </summary>
    Private Sub ManageMouseLocation(posX As Double, posY As Double)
        Margin = New Thickness(Math.Max(posX, 5), Math.Max(posY, 5), 0, 0)
    End Sub


    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Close()
    End Sub
    Private Sub btnNativeWIndow_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnNativeWIndow.Click
        SetupNativeWindow()
    End Sub

    Private Sub edge_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Edge.MouseMove
        ManageMouseMove(sender, e)
    End Sub
    Private Sub edge_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Edge.MouseLeftButtonDown
        ManageMouseDown(sender, e)
    End Sub
    Private Sub edge_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Edge.MouseLeftButtonUp
        ManageMouseDownUp(sender, e)
    End Sub
    Private Sub Header_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Header.MouseLeftButtonDown
        ManageMouseDown(sender, e)
        RaiseEvent OnHeaderMouseLeftDown(sender, e)
    End Sub
    Private Sub Header_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Header.MouseLeftButtonUp
        ManageMouseDownUp(sender, e)
        RaiseEvent OnHeaderMouseLeftUp(sender, e)
    End Sub
    ''' <summary>
    ''' New margin = starting bounds + mouse offset. Example: a panel at (100,50) pressed at
    ''' (120,60) and now at (170,40) moves to (150,30).
    ''' </summary>
    Private Sub Header_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Header.MouseMove
        Me.Cursor = Cursors.Arrow
        If Me.Header.IsMouseCaptured And blnGrip Then
            Dim pnt As System.Windows.Point = e.GetPosition(Parent)
            pnt = New System.Windows.Point(cgrRect.X + (pnt.X - cgrPoint.X), cgrRect.Y + (pnt.Y - cgrPoint.Y))
            ManageMouseLocation(pnt.X, pnt.Y)
        End If
    End Sub
    Private Sub gsWindow_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles MyClass.PreviewMouseLeftButtonDown
        SetTopMost()
    End Sub

    Private Sub _NativeWindow_Closed(sender As Object, e As System.EventArgs) Handles _NativeWindow.Closed
        ' The pop-out is made on the panel's thread and shares the application's dispatcher, which
        ' must keep running; only a dispatcher of the pop-out's own is shut down.
        If _NativeWindow.Dispatcher IsNot Dispatcher Then _NativeWindow.Dispatcher.InvokeShutdown()
    End Sub

    ''' <summary>
    ''' A ToolBox window starts the delayed close of the panel. Any other window hands the content
    ''' back to the panel through CleanupNativeWindow.
    ''' </summary>
    Private Sub _NativeWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles _NativeWindow.Closing
        If IsDisposing() = True Then Return
        If DialogType = DialogTypes.ToolBox Then
            AvoidClosingEvents = True
            AvoidCancelClosingEvent = True
            TimerDataProc = New System.Windows.Threading.DispatcherTimer
            TimerDataProc.Interval = TimeSpan.FromMilliseconds(100)
            TimerDataProc.Start()
        Else
            CleanupNativeWindow()
        End If
    End Sub

    ''' <summary>
    ''' Edge or corner used for resizing, numbered clockwise from TopLeft. The code only compares
    ''' these values and never uses their numbers.
    ''' </summary>
    Enum EnumGripLocation
        ''' <summary>
        ''' The top left corner of the control.
        ''' </summary> 
        Grip_TopLeft = 0
        ''' <summary>
        ''' The top middle of the control.
        ''' </summary> 
        Grip_Top = Grip_TopLeft + 1
        ''' <summary>
        ''' The top right corner of the control.
        ''' </summary> 
        Grip_TopRight = Grip_Top + 1
        ''' <summary>
        ''' The right center of the control.
        ''' </summary> 
        Grip_Right = Grip_TopRight + 1
        ''' <summary>
        ''' The bottom right corner of the control.
        ''' </summary> 
        Grip_BottomRight = Grip_Right + 1
        ''' <summary>
        ''' The bottom center of the control.
        ''' </summary> 
        Grip_Bottom = Grip_BottomRight + 1
        ''' <summary>
        ''' The bottom left corner of the control.
        ''' </summary> 
        Grip_BottomLeft = Grip_Bottom + 1
        ''' <summary>
        ''' The left center of the control.
        ''' </summary> 
        Grip_Left = Grip_BottomLeft + 1
    End Enum

    ''' <summary>
    ''' ToolBox gives a fixed-size topmost tool window that pops out at once; Normal keeps the
    ''' panel's default behaviour.
    ''' </summary>
    Enum DialogTypes
        Normal
        ToolBox
    End Enum

End Class
