' User control that hosts a set of GSWorldClock controls in WrapPanel1 and saves them to, or
' restores them from, layout XML as Clock elements with Title and Offset attributes. Each clock's
' OnAdd and OnRemove events are wired to AddClock and RemoveClock, so a clock can add a sibling or
' remove itself. Those handlers are detached and the clock is disposed whenever it leaves the
' panel. The constructor starts with one default clock, and LoadLayout replaces every clock
' present. The class is compiled only when SILVERLIGHT is False.
Imports System.Collections.Generic, garleDorAddinExtensionLIB, System.Xml.Linq
Imports System.Windows
Imports System.Windows.Controls

#If SILVERLIGHT = False Then
Partial Public NotInheritable Class gsTT_World_Clock
    Inherits UserControl
    Implements garleDor.Interfaces.ILayout, Interfaces.IWindowsSetup, IDisposable

    Public Sub New()
        InitializeComponent()
        AddClock(Nothing)
    End Sub

    Public Sub LoadLayout(e As XElement) Implements Interfaces.ILayout.LoadLayout
        ClearClocks()
        If e.HasElements Then
            For Each x As XElement In e.Elements
                ' Every child element needs both a Title and an Offset attribute, and Offset must
                ' parse as an integer through CInt.
                AddClock(x.Attribute("Title").Value, CInt(x.Attribute("Offset").Value))
            Next
        Else
            ' An empty layout still yields one default clock, so the panel is never left empty.
            AddClock(Nothing)
        End If
    End Sub

    Public Sub SaveLayout(e As XElement) Implements Interfaces.ILayout.SaveLayout
        Dim el As XElement

        ' The loop casts every panel child to GSWorldClock, so the panel may hold only clocks.
        For Each c As GSWorldClock In WrapPanel1.Children
            el = Abstracts.SuperSubBaseAbstract.CreateNewByName("Clock")
            Abstracts.SuperSubBaseAbstract.SaveAttributeShared(el, "Title", c.TimeZone.Title)
            Abstracts.SuperSubBaseAbstract.SaveAttributeShared(el, "Offset", CStr(c.TimeZone.Offset))
            e.Add(el)
        Next
        el = Nothing
    End Sub

    Public ReadOnly Property WindowSetup As Abstracts.WindowsSetup Implements Interfaces.IWindowsSetup.WindowSetup
        Get
            Dim w As New Abstracts.WindowsSetup
            With w
                .Width = 200
                .Height = 200
                .MinHeight = 130
                .MinWidth = 130
                .CanResize = True
                .SavesToLayout = True
            End With
            Return w
        End Get
    End Property

    Public Sub RemoveClock(ByVal e As Object)
        ' The last remaining clock can't be removed.
        If WrapPanel1.Children.Count <= 1 Then
            Exit Sub
        End If
        ' The handlers are detached before disposal so the removed clock no longer calls back into
        ' this control.
        RemoveHandler (CType(e, GSWorldClock)).OnAdd, AddressOf AddClock
        RemoveHandler (CType(e, GSWorldClock)).OnRemove, AddressOf RemoveClock
        CType(e, GSWorldClock).Dispose()
        WrapPanel1.Children.Remove(e)
    End Sub

    Public Sub AddClock(ByVal e As Object)
        ' A Nothing offset arrives as 0, and the Nothing title keeps the clock's default time
        ' zone.
        AddClock(Nothing, Nothing)
    End Sub

    Friend Sub AddClock(ByVal Title As String, ByVal Offset As Int32)
        ' Adding is allowed while the count is 20 or less, so at 20 clocks one more is added and
        ' at 21 the call is ignored.
        If WrapPanel1.Children.Count > 20 Then
            Exit Sub
        End If
        Dim cl As New GSWorldClock With {.Margin = New Thickness(4)}
        ' In VB an empty title also equals Nothing, so it too keeps the defaults.
        If Title <> Nothing Then
            cl.TimeZone.Title = Title
            cl.TimeZone.Offset = Offset
        End If
        AddHandler cl.OnAdd, AddressOf AddClock
        AddHandler cl.OnRemove, AddressOf RemoveClock
        WrapPanel1.Children.Add(cl)
        cl = Nothing
    End Sub

    Private Sub LayoutRoot_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles ScrollArea.MouseEnter
        ScrollArea.VerticalScrollBarVisibility = Controls.ScrollBarVisibility.Auto
    End Sub

    Private Sub LayoutRoot_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles ScrollArea.MouseLeave
        ScrollArea.VerticalScrollBarVisibility = Controls.ScrollBarVisibility.Hidden
    End Sub

    Private Sub LayoutRoot_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles LayoutRoot.SizeChanged
        ' The scroll area is kept 8 units narrower than the root.
        ScrollArea.Width = e.NewSize.Width - 8
    End Sub

    Private Sub ClearClocks()
        For Each c As GSWorldClock In WrapPanel1.Children
            c.StopClock()
            RemoveHandler c.OnAdd, AddressOf AddClock
            RemoveHandler c.OnRemove, AddressOf RemoveClock
            c.Dispose()
        Next
        ' Children are cleared after the loop, because removing them inside the For Each would
        ' break the enumeration.
        WrapPanel1.Children.Clear()
    End Sub
    Private disposed As Boolean = False
    Protected Sub Dispose(disposing As Boolean)
        ' The flag makes repeat Dispose calls do nothing.
        If Not Me.disposed Then
            If disposing Then
                ClearClocks()
                LayoutRoot.Children.Clear()
            End If
            disposed = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

#End If
