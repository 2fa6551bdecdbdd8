' Wraps the DataGrid as a read-only grid that remembers scroll positions as percentages and can
' restore them. When the template is applied it looks up the template's scrollbars, hooks their
' Scroll events and the routed mouse-button events, and each scroll or mouse release saves the
' current position for the axes enabled by the AutoSave flags. Restoring goes through
' ScrollToPercent, which drives the grid's automation peer and its IScrollProvider rather than
' setting the scrollbar value. GetScrollbar falls back to a recursive visual-tree search under a
' second pair of part names when the template lookup found nothing.
Imports System.Windows.Controls
Imports System.Windows.Automation
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports System.Windows.Controls.Primitives
Imports garleDorAddinExtensionLIB
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Input

Namespace Silverlight.UI.Scroll
Public NotInheritable Class ScrollDataGrid
  Inherits DataGrid
  Implements IDisposable
  ''' <summary>
  ''' Only these two values are matched by the Select Case blocks; GetScrollbar and ScrollToPercent
  ''' treat anything other than Vertical as horizontal.
  ''' </summary>
  Public Enum ScrollMode
    Vertical = 1
    Horizontal = 2
  End Enum
  Dim SB_VERT As ScrollBar
  Dim SB_HORIZ As ScrollBar
  ''' <summary>
  ''' Both fields hold percentages from GetPercentagePosition, not raw scrollbar values, so
  ''' reloading before any save scrolls to 0 percent.
  ''' </summary>
  Private lastSavedVScrollPosition As Single = 0
  Private lastSavedHScrollPosition As Single = 0

  Public Sub New()
    MyBase.New()
    CanUserAddRows = False
    CanUserDeleteRows = False
    IsReadOnly = True
    EnableRowVirtualization = True
  End Sub

  Public Event VerticalScroll As System.EventHandler(Of System.Windows.Controls.Primitives.ScrollEventArgs)
  Public Event HorizontalScroll As System.EventHandler(Of System.Windows.Controls.Primitives.ScrollEventArgs)
  ''' <summary>
  ''' By default only the vertical position is saved automatically on scroll and mouse release.
  ''' </summary>
  Public AutoSaveVerticalScroll As Boolean = True
  Public AutoSaveHorizontalScroll As Boolean = False

  Public Overrides Sub OnApplyTemplate()

    MyBase.OnApplyTemplate()

    GetVerticalScrollBar()
  End Sub
  ''' <summary>
  ''' If a named template child is missing, the field stays Nothing and GetScrollbar later tries the
  ''' visual-tree search instead.
  ''' </summary>
  Private Sub GetVerticalScrollBar()
    SB_VERT = GetTemplateChild("VerticalScrollbar")
    If SB_VERT Is Nothing = False Then
      ' Maximum stays 0 until UpdateMaximumValue runs; a percentage read then divides by zero in
      ' Double arithmetic, giving NaN or Infinity rather than an exception.
      SB_VERT.Maximum = 0
      AddHandler SB_VERT.Scroll, AddressOf OnVerticalScroll
    End If
    SB_HORIZ = GetTemplateChild("HorizontalScrollbar")
    If SB_HORIZ Is Nothing = False Then
      SB_HORIZ.Maximum = 0

      AddHandler SB_HORIZ.Scroll, AddressOf OnHorizontalScroll
    End If
    ' Passing True for handledEventsToo makes these handlers run even after the DataGrid has
    ' marked the click handled, such as during cell selection.
    Me.AddHandler(UIElement.MouseLeftButtonDownEvent, New System.Windows.Input.MouseButtonEventHandler(AddressOf OnMouseLeftButtonDown), True)
    Me.AddHandler(UIElement.MouseLeftButtonUpEvent, New System.Windows.Input.MouseButtonEventHandler(AddressOf OnMouseLeftButtonUp), True)
  End Sub
  Public Event MouseLeftButtonDown As MouseLeftButtonDownEventHandler
  Public Delegate Sub MouseLeftButtonDownEventHandler(ByVal sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

  Private Sub OnMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    ' IsScrollBar returns False for every argument, so every left press sets the flag and
    ' re-raises the event.
    If Me.IsScrollBar(e) = False Then
      m_mouseIsDown = True
      RaiseEvent MouseLeftButtonDown(sender, e)
    End If
  End Sub

  Public Event MouseLeftButtonUp As MouseLeftButtonUpEventHandler
  Public Delegate Sub MouseLeftButtonUpEventHandler(ByVal sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
  Private Sub OnMouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    ' The position is saved before the flag is cleared, so a drag that ends with the mouse release
    ' still records where it stopped.
    onHorizontalOrVerticalScroll()
    m_mouseIsDown = False
    RaiseEvent MouseLeftButtonUp(sender, e)
  End Sub
  Private m_mouseIsDown As Boolean
  Public ReadOnly Property MouseIsDown As Boolean
    Get
      Return m_mouseIsDown
    End Get
  End Property
  Private Sub onHorizontalOrVerticalScroll()
    If AutoSaveHorizontalScroll = True Then
      SaveScrollPosition(ScrollMode.Horizontal)
    End If
    If AutoSaveVerticalScroll = True Then
      SaveScrollPosition(ScrollMode.Vertical)
    End If
  End Sub
  Private Sub OnVerticalScroll(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.ScrollEventArgs)
    ' The empty Catch also swallows exceptions thrown by VerticalScroll subscribers.
    Try
      onHorizontalOrVerticalScroll()

      RaiseEvent VerticalScroll(sender, e)
    Catch
    End Try
  End Sub

  Private Sub OnHorizontalScroll(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.ScrollEventArgs)
    Try
      onHorizontalOrVerticalScroll()
      RaiseEvent HorizontalScroll(sender, e)
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Returns Value divided by Maximum times 100. For example, Value 50 and Maximum 200 give 25.
  ''' Maximum 0 gives NaN for Value 0, or Infinity otherwise, and both are later handled by
  ''' ScrollToPercent.
  ''' </summary>
  Public Function GetPercentagePosition(ByVal e As ScrollMode) As Single
    Try
      Select Case e
        Case ScrollMode.Vertical
          If SB_VERT Is Nothing Then Return 0
          Return CSng(SB_VERT.Value / SB_VERT.Maximum * 100)
        Case ScrollMode.Horizontal
          If SB_HORIZ Is Nothing Then Return 0
          Return CSng(SB_HORIZ.Value / SB_HORIZ.Maximum * 100)
      End Select
    Catch ex As Exception
    End Try
    Return 0
  End Function
  Public Sub SaveScrollPosition(ByVal e As ScrollMode)
    Select Case e
      Case ScrollMode.Horizontal : lastSavedHScrollPosition = GetPercentagePosition(e)
      Case ScrollMode.Vertical : lastSavedVScrollPosition = GetPercentagePosition(e)
    End Select
  End Sub
  Public Sub UpdateMaximumValue(ByVal e As ScrollMode, ByVal TotalItemHeight As Single)

    ' Maximum becomes the content size minus one viewport. For example, 1000 minus a viewport of
    ' 250 gives 750, so Value ends where the last viewport is shown.
    If GetScrollbar(e) Is Nothing = False Then
      GetScrollbar(e).Maximum = TotalItemHeight - GetScrollbar(e).ViewportSize
    End If
  End Sub
  ''' <summary>
  ''' Picks the saved percentage for the axis and delegates to the overload, whose failures are
  ''' swallowed.
  ''' </summary>
  Public Sub ReloadScrollPosition(ByVal e As ScrollMode)
    Select Case e
      Case ScrollMode.Horizontal : ReloadScrollPosition(e, lastSavedHScrollPosition)
      Case ScrollMode.Vertical : ReloadScrollPosition(e, lastSavedVScrollPosition)
    End Select
  End Sub
  Public Sub ReloadScrollPosition(ByVal e As ScrollMode, ByVal pct As Single)
    Try
      ScrollToPercent(e, pct)
    Catch
    End Try
  End Sub

  Public Sub ScrollToPercent(mode As ScrollMode, percent As Single)
    Dim sp As IScrollProvider
    ' Clamps to 0 through 100, so an Infinity from a zero Maximum becomes 100.
    If percent < 0 Then
      percent = 0
    ElseIf percent > 100 Then
      percent = 100
    End If
    sp = GetScrollProvider()
    ' NaN fails both comparisons above, so it passes the clamp unchanged and must be rejected
    ' here.
    If (sp Is Nothing) OrElse Single.IsNaN(percent) Then
      Exit Sub
    End If
    If mode = ScrollMode.Vertical Then
      ' An argument of -1 is the UI Automation NoScroll value, so only the requested axis moves.
      sp.SetScrollPercent(-1, percent)
    Else
      sp.SetScrollPercent(percent, -1)
    End If
    sp = Nothing
  End Sub

  Public Function GetRowsPresenter(ByVal p As Point) As DataGridRowsPresenter
    Dim presenter As New DataGridRowsPresenter()
    Return presenter
  End Function
  Public Function IsScrollBar(e As MouseButtonEventArgs) As Boolean
    Return False
  End Function
  Public Function GetRows() As IEnumerable(Of UIElement)
    Return GetRows(New Point())
  End Function

  Public Function GetRows(ByVal p As Point) As IEnumerable(Of UIElement)
    Dim children As IEnumerable(Of UIElement) = GetRowsPresenter(p).Children.Cast(Of UIElement)()
    Return children.Where(Function(c) TypeOf c Is DataGridRow).ToList()
  End Function
  Public Function GetRow(ByVal e As MouseButtonEventArgs) As DataGridRow
    Return GetRow(e.GetPosition(Nothing))
  End Function
  Public Function GetRow(ByVal p As Point) As DataGridRow
    Dim presenter As DataGridRowsPresenter = GetRowsPresenter(p)
    Dim row As New DataGridRow
    presenter = Nothing
    If row Is Nothing Then
      row = New DataGridRow
    End If
    Return row
  End Function

  Public Function GetScrollPosition(ByVal e As ScrollMode) As Single
    Return GetScrollbar(e).Value
  End Function
  Public Function GetScrollMaximum(ByVal e As ScrollMode) As Single
    Return GetScrollbar(e).Maximum
  End Function
  ''' <summary>
  ''' Converts a raw position to a percentage of Maximum. For example, 300 of 600 gives 50. This
  ''' throws if no scrollbar is found, because GetScrollMaximum dereferences it directly.
  ''' </summary>
  Public Sub Scroll(ByVal e As ScrollMode, ByVal position As Single)
    Dim percent As Single = (position / GetScrollMaximum(e)) * 100
    Me.ScrollToPercent(e, percent)
  End Sub
  ''' <summary>
  ''' Reuses the existing automation peer or creates one. If the peer lacks the Scroll pattern,
  ''' TryCast yields Nothing and ScrollToPercent exits without scrolling.
  ''' </summary>
  Private Function GetScrollProvider() As IScrollProvider
    Dim peer As AutomationPeer
    peer = UIElementAutomationPeer.FromElement(Me)
    If peer Is Nothing Then
      peer = UIElementAutomationPeer.CreatePeerForElement(Me)
    End If
    Return TryCast(peer.GetPattern(PatternInterface.Scroll), IScrollProvider)
  End Function
  ''' <summary>
  ''' The result is cached in the same fields OnApplyTemplate fills, so the tree search runs only
  ''' while a field is still Nothing.
  ''' </summary>
  Public Function GetScrollbar(ByVal mode As ScrollMode) As System.Windows.Controls.Primitives.ScrollBar
    If mode = ScrollMode.Vertical Then
      If SB_VERT Is Nothing Then SB_VERT = FindScrollBar(Me, "PART_VerticalScrollBar")
      Return SB_VERT
    Else
      If SB_HORIZ Is Nothing Then SB_HORIZ = FindScrollBar(Me, "PART_HorizontalScrollBar")
      Return SB_HORIZ
    End If

  End Function
  ''' <summary>
  ''' A depth-first search that returns the first ScrollBar with a matching Name in visual child
  ''' order, or Nothing if none exists under root.
  ''' </summary>
  Private Function FindScrollBar(root As System.Windows.DependencyObject, ScrollBarName As String) As System.Windows.Controls.Primitives.ScrollBar
    Dim ChildCount As Integer = VisualTreeHelper.GetChildrenCount(root) - 1
    For i = 0 To ChildCount
      Dim child As System.Windows.DependencyObject = VisualTreeHelper.GetChild(root, i)
      If child Is Nothing = False AndAlso TypeOf child Is System.Windows.Controls.Primitives.ScrollBar AndAlso DirectCast(child, System.Windows.Controls.Primitives.ScrollBar).Name = ScrollBarName Then Return TryCast(child, System.Windows.Controls.Primitives.ScrollBar)
      Dim result As System.Windows.Controls.Primitives.ScrollBar = FindScrollBar(child, ScrollBarName)
      If result Is Nothing = False Then Return result
    Next
    Return Nothing
  End Function

  Private m_disposed As Boolean

    Public AllowDefualtSelectionBehavior  As Boolean
  Protected Sub Dispose(ByVal disposing As Boolean)
    ' Only the first call clears ItemsSource; the flag is set afterwards either way, so later
    ' calls do nothing.
    If m_disposed = False Then
      If disposing = True Then
        Me.ItemsSource = Nothing
      End If

    End If
    m_disposed = True
  End Sub
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)

  End Sub
  Private Sub ScrollDataGrid_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Me.SelectionChanged
    ' Unless AllowDefualtSelectionBehavior is True, every selection is cleared as soon as it is
    ' made, so the grid never keeps a selected item.
    If AllowDefualtSelectionBehavior = False Then Me.SelectedItem = Nothing
  End Sub
End Class
End Namespace
