' Provides a context menu and its items that funnel registered items' Click events into one
' OnItemClick event on the root menu. Registering sets an item's RootParent and attaches the
' shared handler. Adding a child through MenuItemExtended.Add moves the handler from the parent to
' the child, so the leaf raises the event. Disposal walks down the tree, unhooking handlers and
' clearing items and references.
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class MenuItemExtended
	Inherits MenuItem
	Implements IDisposable


#Region "Public Properties"

	''' <summary>
	''' Set by MenuExtended.AddEvent. While it is Nothing, Add moves no handlers and Dispose unhooks
	''' nothing.
	''' </summary>
	Friend RootParent As MenuExtended
	Public Property Content As Object
		Get
			Return MyBase.Header
		End Get
		Set(ByVal value As Object)
			MyBase.Header = value
		End Set
	End Property

	Public Overloads Sub Clear()
		' Every entry must be a MenuItemExtended for this cast. Disposing each one clears its own
		' children and unhooks its Click in turn.
		For Each _Item As MenuItemExtended In Items
			_Item.Dispose()
		Next
		Items.Clear()
	End Sub

	Overloads Sub Add(ByVal m As MenuItemExtended)

		m.HorizontalAlignment = HorizontalAlignment.Right
		HorizontalContentAlignment = HorizontalAlignment.Right

		MyBase.Items.Add(m)
		' Once m is in Items, its Parent is this item. The parent's Click is unhooked and m's is
		' hooked, so only the leaf reports clicks. This works only if this item was registered
		' with a root before the children are added.
		If Not m.Parent Is Nothing AndAlso Not RootParent Is Nothing Then

			If TypeOf m.Parent Is MenuItemExtended Then
				RootParent.RemoveEvent(CType(m.Parent, MenuItemExtended))
				RootParent.AddEvent(m)
			End If
		End If
	End Sub

	Sub New()
	End Sub
	Sub New(ByVal Content As Object)
		Me.Content = Content
	End Sub
	Sub New(ByVal Content As Object, ByVal Tag As Object)
		Me.Content = Content
		Me.Tag = Tag
	End Sub

	''' <summary>
	''' Shows the member name with underscores as spaces and keeps its integer value in Tag.
	''' </summary>
	Public Shared Function FromEnum(ByVal s As Object) As Global.garleDor.MenuItemExtended
		Return New Global.garleDor.MenuItemExtended(s.ToString.Replace("_", " "), CType(s, Integer))
	End Function


#End Region

#Region "Disposables"

	Private Resources As Boolean
	Protected Overloads Sub Dispose(ByVal disposing As Boolean)
		' The flag makes later calls do nothing. It is set even when disposing is False.
		If Resources = False Then
			If disposing Then
				Clear()

				If Not RootParent Is Nothing Then
					RootParent.RemoveEvent(Me)
				End If
				MyBase.Header = Nothing
				Me.Tag = Nothing
				RootParent = Nothing
			End If
		End If
		Resources = True
	End Sub
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region


End Class

Public NotInheritable Class MenuExtended
	Inherits ContextMenu
	Implements IDisposable


#Region "Public Functions"

	Overloads Sub Clear()
		For Each _Item In Me.Items
			' Only disposable entries, such as MenuItemExtended, are disposed. Separators are just
			' removed.
			If TypeOf _Item Is IDisposable Then _Item.Dispose()
		Next
		Items.Clear()
	End Sub

	Friend Sub AddEvent(ByVal m As MenuItemExtended)
		' Setting RootParent lets nested items added later move the handler through
		' MenuItemExtended.Add.
		m.RootParent = Me
		AddHandler m.Click, AddressOf ItemClick
	End Sub

	Friend Sub RemoveEvent(ByVal m As MenuItemExtended)
		RemoveHandler m.Click, AddressOf ItemClick
	End Sub

	Overloads Sub Add(ByVal m As MenuItemExtended)
		m.HorizontalAlignment = HorizontalAlignment.Right
		AddEvent(m)
		MyBase.Items.Add(m)
	End Sub


	''' <summary>
	''' Registers child with this menu and places it under m, which need not be registered. Unlike
	''' MenuItemExtended.Add, this leaves m's own Click hooked if it already was.
	''' </summary>
	Overloads Sub Add(ByVal m As MenuItemExtended, ByVal child As MenuItemExtended)
		m.HorizontalAlignment = HorizontalAlignment.Right
		AddEvent(child)
		m.Items.Add(child)
	End Sub

	Private Sub ItemClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		RaiseEvent OnItemClick(sender, e)
	End Sub

	Public Event OnItemClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

#End Region


#Region "Disposal"

	Private Resources As Boolean

	Protected Overloads Sub Dispose(ByVal disposing As Boolean)
		If Resources = False Then
			If disposing Then
				Clear()
				' Dropping PlacementTarget releases the menu's reference to the element it opened
				' on.
				PlacementTarget = Nothing
			End If
		End If
		Resources = True
	End Sub
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

#End Region


#Region "Public Methods"

	Public Sub AddSeparator()
		MyBase.Items.Add(New Separator)
	End Sub

#End Region


End Class
