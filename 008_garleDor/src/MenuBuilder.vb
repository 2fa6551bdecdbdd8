' Builds WPF menu panels from XML, where each child element is a menu entry. An entry is kept only
' if it passes the license check and the visibility attributes, and is then turned into a
' MenuItemEx with a title, a command tag and an optional packed image. LoadMenus fills one panel
' in document order. LoadMenusTools groups entries by Category into headed columns in a horizontal
' row. Leaf command items forward left clicks through OnMenuItem_Clicked, while items tagged
' UserControl create an instance named by their Text instead.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports A
Imports System.Xml.Linq

Public NotInheritable Class MenuBuilder
    Implements IDisposable
    ''' <summary>
    ''' The sender is the clicked MenuItemEx, whose Tag holds the element's Command attribute.
    ''' </summary>
    Public Event OnMenuItem_Clicked(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    Private Sub Mbr_Click(ByVal sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        RaiseEvent OnMenuItem_Clicked(sender, e)
    End Sub
    ''' <summary>
    ''' Elements without a LIC attribute are always allowed. Otherwise the LIC value is passed to
    ''' the license HasAccess check.
    ''' </summary>
    Friend Shared Function IsLicenced(ByVal e As XElement) As Boolean
        If e.Attribute("LIC") IsNot Nothing Then
            Return A.MasterHolder.GetMaster.Applications.LIC.HasAccess(e.Attribute("LIC").Value)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Options builder and options chain depend on the primary provider's advanced options order
    ''' support, and top lists on its equity top list support. Every other tool is reported as
    ''' supported.
    ''' </summary>
    Friend Shared Function SupportsTool(t As Core.UIApplication.EnumTools) As Boolean
        Select Case t
            Case Core.UIApplication.EnumTools.Options_Builder, Core.UIApplication.EnumTools.Options_Chain
                Return (A.MasterHolder.GetMaster.PrimaryProvider.SupportsOptionsAdvancedOrders)
            Case Core.UIApplication.EnumTools.Top_List
                Return (A.MasterHolder.GetMaster.PrimaryProvider.SupportsEquityTopLists())
        End Select
        Return True
    End Function
    ''' <summary>
    ''' The two requirement flags can only hide an item, and only when the flag is true and the
    ''' provider lacks the feature. After that, a Visible attribute decides, and an item with
    ''' neither is shown.
    ''' </summary>
    Friend Shared Function IsVisible(ByVal e As XElement) As Boolean
        If e.Attribute("MustSupportsOptionsAdvancedOrders") IsNot Nothing Then
            If (CBool(e.Attribute("MustSupportsOptionsAdvancedOrders").Value)) Then
                If (Not SupportsTool(Core.UIApplication.EnumTools.Options_Builder)) Then Return False
            End If
        End If
        If e.Attribute("MustSupportTopLists") IsNot Nothing Then
            If (CBool(e.Attribute("MustSupportTopLists").Value)) Then
                If (Not SupportsTool(Core.UIApplication.EnumTools.Top_List)) Then Return False
            End If
        End If
        If e.Attribute("Visible") IsNot Nothing Then
            Return CBool(e.Attribute("Visible").Value)
        End If
        Return True
    End Function
    ''' <summary>
    ''' The first pass collects distinct categories in order of first appearance. Example:
    ''' categories A, B, A, C give the columns A, B and C.
    ''' </summary>
    Friend Sub LoadMenusTools(ByVal mnu As XElement, lb As StackPanel)
        lb.Background = New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))
        lb.Margin = New Thickness(0)
        Dim lst As New List(Of String)
        For Each o In mnu.Elements
            If o.Attribute("Category") IsNot Nothing Then
                Dim caption As String = o.Attribute("Category").Value
                If Not lst.Contains(caption) Then lst.Add(caption)
            End If
        Next

        ' A white horizontal row that holds one group panel per category.
        Dim t As New StackPanel
        t.Orientation = Orientation.Horizontal
        t.Background = New SolidColorBrush(Colors.White)
        t.Background.Freeze()

        lb.Children.Add(t)
        For Each s In lst
            Dim sp As New StackPanel
            sp.MinWidth = 150
            Dim groupPanel As New StackPanel
            Dim lbl As New Label
            lbl.MinWidth = sp.MinWidth
            lbl.BorderThickness = New Thickness(0, 0, 0, 1)
            lbl.BorderBrush = New SolidColorBrush(Colors.LightGray)
            lbl.BorderBrush.Freeze()
            lbl.HorizontalAlignment = Windows.HorizontalAlignment.Center
            lbl.Margin = New Thickness(4, 4, 4, 8)
            lbl.FontSize = 13
            lbl.Content = s
            groupPanel.Children.Add(lbl)
            groupPanel.Children.Add(sp)
            groupPanel.Margin = New Thickness(8)
            ' Elements without a Category attribute are never shown by this method.
            For Each o In mnu.Elements
                If IsLicenced(o) Then
                    If (Not IsVisible(o)) Then Continue For
                    If o.Attribute("Category") IsNot Nothing Then
                        If (s = o.Attribute("Category").Value) Then
                            ' A group panel is added to the row on its first licensed, visible
                            ' match. Categories whose items are all filtered out therefore produce
                            ' no column, and the Parent check keeps a group from being added
                            ' twice.
                            If groupPanel.Parent Is Nothing Then t.Children.Add(groupPanel)
                            LoadMenu(o, sp)
                        End If
                    End If
                End If
            Next
        Next
    End Sub
    Friend Function LoadMenuItem(ByVal Title As String, ByVal ImageName As String, ByVal Command As String) As UIElement
        Return Nothing
    End Function
    ''' <summary>
    ''' Only StackPanel and ListBox targets receive the element; any other panel type ignores it.
    ''' </summary>
    Private Sub AddToPanel(ByVal panel As UIElement, ByVal AddedElement As UIElement)
        If TypeOf (panel) Is StackPanel Then
            DirectCast(panel, StackPanel).Children.Add(AddedElement)
        End If
        If TypeOf (panel) Is ListBox Then
            DirectCast(panel, ListBox).Items.Add(AddedElement)
        End If
    End Sub
    ''' <summary>
    ''' Returns a new empty panel of the same kind as the given StackPanel or ListBox, or Nothing
    ''' for any other type.
    ''' </summary>
    Private Function CreateVisualTemplate(ByVal type As UIElement) As UIElement
        Dim created As StackPanel = TryCast(type, StackPanel)
        If Not created Is Nothing Then
            Return New StackPanel
        End If
        Dim created1 As ListBox = TryCast(type, ListBox)
        If Not created1 Is Nothing Then
            Return New ListBox
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The Text attribute is required. Text "-" adds a bare MenuItemEx and stops there.
    ''' </summary>
    Friend Sub LoadMenu(ByVal e As XElement, ByVal lb As UIElement)
        Dim menuText As String = e.Attribute("Text").Value
        If menuText = "-" Then
            AddToPanel(lb, New MenuItemEx())
            Return
        End If
        Dim mbr As New MenuItemEx
        mbr.Title = menuText
        If e.Attribute("Command") IsNot Nothing Then mbr.Tag = e.Attribute("Command").Value
        mbr.Cursor = Cursors.Hand
        If e.Attribute("Image") IsNot Nothing Then
            Dim path = "pack://application:,,,/Resources/Graphics/"
            mbr.ImageSource = New ImageSourceConverter().ConvertFromString(path & e.Attribute("Image").Value)
        End If
        ' Items tagged UserControl are never added themselves; a leaf with that tag instead adds
        ' an instance created from the type name held in its Title.
        If Not mbr.Tag = "UserControl" Then
            AddToPanel(lb, mbr)
        End If
        ' Items with child elements are added, but they get no click handler and their children
        ' are not loaded here.
        If e.HasElements() Then
        Else
            If mbr.Tag = "UserControl" Then
                AddToPanel(lb, DirectCast(Abstracts.SuperSubBaseAbstract.CreateObjectInstance(mbr.Title), UIElement))
            Else
                ' Only leaf command items close on click and raise OnMenuItem_Clicked.
                mbr.CloseOnClick = True
                AddHandler mbr.MouseLeftButtonDown, AddressOf Mbr_Click
            End If
        End If
    End Sub
    Friend Sub LoadMenus(ByVal mnu As XElement, ByVal lb As UIElement)
        For Each e In mnu.Elements
            If IsLicenced(e) Then
                If (Not IsVisible(e)) Then Continue For
                LoadMenu(e, lb)
            End If
        Next
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)
        ' There is nothing to release, so only the flag is set.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
