' Hosts gsWindow instances on a canvas inside a scroll viewer, and loads and saves them as XML
' layout elements. Windows come in through Add, which checks the one-per-view rule, builds the
' grid, scroll viewer and canvas on first use, wires the window's events and shows it on the
' canvas. Mouse and size changes on any window, and size changes on the view itself, call
' ResizeCanvas. ResizeCanvas sizes the canvas to the union of the visible area and all window
' rectangles, so scroll bars appear only when windows extend past the edges. When the last window
' closes, an EmptyLayout placeholder is shown, and the next Add clears it before rebuilding the
' grid.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Control
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Xml.Linq
Imports garleDor.Abstracts
Imports garleDor.Core
Imports garleDor.Interfaces
Imports A

Public NotInheritable Class LayoutView
    Inherits UserControl
    Implements IDisposable
    Implements Interfaces.ILayout

    ''' <summary>
    ''' Windows currently hosted, in the order they were added. Save, resize, z-order and the
    ''' one-per-view check all read this list. It is cleared and released on Dispose.
    ''' </summary>
    Private _aw As New List(Of gsWindow)


#Region "ILAYOUT PROPERTIES"

    Public Property Text As String
    Public Property IsFixed As Boolean
    Public Property CanRemove As Boolean
    Public Property SaveAsPartOfLayout As Boolean

#End Region
    ''' <summary>
    ''' Raises the window with the smallest Z by calling SetTopMost. Example: with Z values 3, 1 and
    ''' 2, the window with Z 1 is raised; on a tie, the earliest added window wins.
    ''' </summary>
    Private Sub MakeMostTopWindow()
        If (_aw.Any) Then
            Dim lowestZIndex As Integer = _aw.Min(Function(o As gsWindow) o.Z)
            Dim lowestWin As gsWindow = _aw.FirstOrDefault(Function(o As gsWindow) (Not o Is Nothing AndAlso o.Z = lowestZIndex))
            If (Not lowestWin Is Nothing) Then lowestWin.SetTopMost()
            lowestWin = Nothing
        End If
    End Sub

    Public Sub New()
    End Sub
    Public Sub New(ByVal e As XElement)
        LoadLayout(e)
    End Sub

    ''' <summary>
    ''' BaseAbstract.Load applies the element's data to this view. Each child element then becomes a
    ''' new gsWindow, which is added before its own element is read, so the CanAdd check sees the
    ''' freshly constructed window.
    ''' </summary>
    Public Sub LoadLayout(ByVal e As XElement) Implements Interfaces.ILayout.LoadLayout
        Dim att As New Abstracts.BaseAbstract
        att.Load(e, Me)
        Dim w As gsWindow
        For Each sup In e.Elements
            w = New gsWindow
            Add(w)
            w.LoadLayout(sup)
        Next
        ' A layout element with no children still shows the placeholder instead of an empty view.
        If e.Elements.Count = 0 Then CheckForEmptyLayout()
        att = Nothing
        w = Nothing
    End Sub

    ''' <summary>
    ''' Mirrors LoadLayout. It writes one element for this view with its four properties, lets each
    ''' window append its own child element in add order, and then appends the result to e.
    ''' </summary>
    Public Sub SaveLayout(ByVal e As XElement) Implements Interfaces.ILayout.SaveLayout
        Dim sup As XElement = Abstracts.SuperSubBaseAbstract.CreateNewXElement(Me)
        Abstracts.SuperSubBaseAbstract.SaveAttributeShared(sup, "Text", Me.Text)
        Abstracts.SuperSubBaseAbstract.SaveAttributeShared(sup, "IsFixed", Me.IsFixed)
        Abstracts.SuperSubBaseAbstract.SaveAttributeShared(sup, "CanRemove", Me.CanRemove)
        Abstracts.SuperSubBaseAbstract.SaveAttributeShared(sup, "SaveAsPartOfLayout", Me.SaveAsPartOfLayout)
        For Each win As gsWindow In _aw
            win.SaveLayout(sup)
        Next
        e.Add(sup)
    End Sub

    ''' <summary>
    ''' Stops early when there is no content, no parent, or only the placeholder. The parent must be
    ''' a ContentControl. All exceptions are swallowed.
    ''' </summary>
    Friend Sub ResizeCanvas()
        Try
            If Me.Content Is Nothing Then Exit Sub
            If Me.Parent Is Nothing Then Exit Sub

            If TypeOf (Me.Content) Is EmptyLayout Then
                Exit Sub
            End If

            Dim vs As New Size
            Dim w As ContentControl = DirectCast(Me.Parent, ContentControl)
            vs.Width = w.ActualWidth
            vs.Height = w.ActualHeight
            w = Nothing
            If TypeOf (Me.Content) Is Grid Then
                ' The union starts from the visible area at the origin, so the canvas is never
                ' smaller than the view. Example: with a parent of 800x600 and one window covering
                ' 700,500 to 1000,700, the union is 1000x700 and both scroll bars become visible.
                Dim maxx As New Rect(0, 0, vs.Width, vs.Height)

                For Each s In _aw
                    maxx.Union(s.GetRectangle)
                Next
                With ScrollCanvas
                    .Height = Math.Max(maxx.Height, 0) : .Width = Math.Max(maxx.Width, 0)
                End With
                With ScrollViewer1
                    .VerticalScrollBarVisibility = If(vs.Height < maxx.Height, ScrollBarVisibility.Visible, ScrollBarVisibility.Hidden)
                    .HorizontalScrollBarVisibility = If(vs.Width < maxx.Width, ScrollBarVisibility.Visible, ScrollBarVisibility.Hidden)
                End With
                ' When a bar is hidden, the offset is reset so content is not left scrolled with
                ' no bar to scroll it back.
                If ScrollViewer1.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden Then ScrollViewer1.ScrollToTop()
                If ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Hidden Then ScrollViewer1.ScrollToLeftEnd()

                vs = Nothing
                maxx = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub Window_Changed(ByVal sender As Object, ByVal e As Object)
        ResizeCanvas()
    End Sub
    Private WithEvents ScrollViewer1 As New ScrollViewer
    Private WithEvents ScrollCanvas As New System.Windows.Controls.Canvas
    Private WithEvents RootGrid As New Grid
    ''' <summary>
    ''' Returns False for Nothing, and True for content that does not implement IWindowsSetup or
    ''' whose setup allows more than one window per view. Otherwise it searches for an existing
    ''' window with the same ItemGUID; a match is brought to the front and into view, and False is
    ''' returned.
    ''' </summary>
    Friend Function CanAdd(w As gsWindow) As Boolean
        If w Is Nothing Then Return False
        If w.WindowContent Is Nothing Then Return True
        If Not TypeOf (w.WindowContent) Is IWindowsSetup Then Return True
        Dim ws = DirectCast(w.WindowContent, IWindowsSetup).WindowSetup
        If (ws Is Nothing OrElse ws.AllowOnlyOnePerLayoutView = False) Then
            ws = Nothing
            Return True
        End If
        For Each existingWindow As gsWindow In _aw
            If (existingWindow Is Nothing) Then Continue For
            If (existingWindow.WindowContent Is Nothing) Then Continue For
            ' An ItemGUID equal to Nothing never counts as a match, so such windows are always
            ' allowed.
            If TypeOf (existingWindow.WindowContent) Is IWindowsSetup AndAlso DirectCast(existingWindow.WindowContent, IWindowsSetup).WindowSetup.ItemGUID = ws.ItemGUID AndAlso (ws.ItemGUID <> Nothing) Then
                existingWindow.SetTopMost()
                existingWindow.BringIntoView()
                ws = Nothing
                Return False
            End If
        Next
        ws = Nothing
        Return True
    End Function
    ''' <summary>
    ''' The Children.Count guard builds the grid, scroll viewer and canvas chain only once, even
    ''' when this runs again after the placeholder is cleared. Setting Content to the Grid is what
    ''' lets ResizeCanvas do its work.
    ''' </summary>
    Private Sub StartLayout()
        Me.Content = RootGrid
        If RootGrid.Children.Count = 0 Then
            ScrollViewer1.Content = ScrollCanvas
            Me.RootGrid.Children.Add(ScrollViewer1)
        End If
        ScrollViewer1.Margin = New Thickness(0)
        ScrollCanvas.Margin = New Thickness(0)
        ScrollViewer1.Padding = New Thickness(0)
        ScrollViewer1.BorderThickness = New Thickness(0)
        ScrollCanvas.Background = New SolidColorBrush(Colors.Transparent)


        ScrollViewer1.Background = New SolidColorBrush(Colors.Transparent)
        Me.HorizontalContentAlignment = HorizontalAlignment.Stretch
        Me.VerticalContentAlignment = VerticalAlignment.Stretch

        Canvas.SetLeft(ScrollViewer1, 0)
        Canvas.SetTop(ScrollViewer1, 0)
        Canvas.SetLeft(ScrollCanvas, 0)
        Canvas.SetTop(ScrollCanvas, 0)

        ScrollViewer1.HorizontalContentAlignment = HorizontalAlignment.Stretch
        ScrollViewer1.VerticalContentAlignment = VerticalAlignment.Stretch
        ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        ScrollViewer1.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
    End Sub
    ''' <summary>
    ''' A rejected window only produces a message, with its title when its content implements
    ''' IWindowsSetup. For an accepted window, events are wired before it is listed and shown, and
    ''' the final resize includes it in the canvas bounds.
    ''' </summary>
    Friend Sub Add(w As gsWindow)
        If Not CanAdd(w) Then
            Dim t As String = Nothing
            If (Not w.WindowContent Is Nothing AndAlso TypeOf (w.WindowContent) Is Interfaces.IWindowsSetup) Then
                t = "'" & DirectCast(w.WindowContent, Interfaces.IWindowsSetup).WindowSetup.Title & "' "
            End If
            MessagePlusBox.Show(String.Format("Only one {0}window is allowed per layout view.", t))
            Exit Sub
        End If
        ' Content is cleared so that StartLayout runs and replaces the placeholder with the grid.
        If Me.Content IsNot Nothing AndAlso TypeOf (Me.Content) Is EmptyLayout Then
            Me.Content = Nothing
        End If
        If Me.Content Is Nothing Then
            StartLayout()
        End If
        AddRemoveWindowEvents(w, True)
        _aw.Add(w)
        w.Show(ScrollCanvas)
        ResizeCanvas()
    End Sub
    Friend Sub AddEmptyLayout()
        Add(New EmptyLayout)
    End Sub
    ''' <summary>
    ''' True attaches and False detaches the same five handlers. The two calls must stay paired, or
    ''' closed windows would keep calling back into this view.
    ''' </summary>
    Friend Sub AddRemoveWindowEvents(ByVal w As gsWindow, e As Boolean)
        Try
            If (e) Then
                AddHandler w.Closed, AddressOf Closed
                AddHandler w.MouseLeftButtonDown, AddressOf Window_Changed
                AddHandler w.MouseLeftButtonUp, AddressOf Window_Changed
                AddHandler w.MouseLeave, AddressOf Window_Changed
                AddHandler w.SizeChanged, AddressOf Window_Changed
            Else
                RemoveHandler w.Closed, AddressOf Closed
                RemoveHandler w.MouseLeftButtonDown, AddressOf Window_Changed
                RemoveHandler w.MouseLeftButtonUp, AddressOf Window_Changed
                RemoveHandler w.MouseLeave, AddressOf Window_Changed
                RemoveHandler w.SizeChanged, AddressOf Window_Changed
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Removes the window from the list and the canvas, detaches and disposes it, and then shows
    ''' the placeholder if no window remains.
    ''' </summary>
    Friend Sub Closed(sender As Object, e As EventArgs)
        _aw.Remove(DirectCast(sender, gsWindow))
        ScrollCanvas.Children.Remove(DirectCast(sender, UIElement))

        RemoveWindowEvents(DirectCast(sender, gsWindow))

        CheckForEmptyLayout()
    End Sub
    Private Sub CheckForEmptyLayout()
        Try

            If _aw.Count = 0 Then
                AddEmptyLayout()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Replaces the content directly without tracking it in the window list.
    ''' </summary>
    Friend Sub Add(w As UserControl)
        Me.Content = w
    End Sub


    Private Sub LayoutView_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Only the left Shift key is checked, so Shift+Tab with the right Shift key does nothing
        ' here.
        If Keyboard.IsKeyDown(Key.LeftShift) AndAlso e.Key = Key.Tab Then
            MakeMostTopWindow()
        End If
    End Sub

    Private Sub LayoutView_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ResizeCanvas()
    End Sub
    ''' <summary>
    ''' Detaches the window's handlers and then disposes the window itself.
    ''' </summary>
    Private Sub RemoveWindowEvents(lay As gsWindow)
        AddRemoveWindowEvents(lay, False)
        lay.Dispose()
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overloads Sub Dispose(disposing As Boolean)
        ' On the first call, every window is detached and disposed, then the list is cleared and
        ' released and a garbage collection is forced. Later calls only set the flag again.
        If Not Me.disposedValue Then
            If disposing Then

                For Each s In _aw
                    RemoveWindowEvents(s)
                Next
                _aw.Clear()
            End If

            _aw = Nothing
            GC.Collect()
        End If
        Me.disposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
