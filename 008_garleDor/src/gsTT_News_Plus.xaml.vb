' A WPF control that shows a tree of news-source navigation nodes next to two tabs, one for a feed
' panel and one for a keyword panel. Selecting a tree node runs Context, which makes the node the
' DataContext, looks up its news source, adjusts the tabs and passes the node to both panels. A
' context menu built from an XML resource adds categories, adds sources or removes nodes, and all
' of its clicks go through MenuItem_Clicked. LoadLayout and SaveLayout keep the selected node's
' GUID per primary provider, and UpdateGUI redraws the rank indicator whenever the source, feed or
' keywords change.
Imports System.ComponentModel
Imports System.ServiceModel.Syndication
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports garleDor.Abstracts

Public NotInheritable Class gsTT_News_Plus
    Implements Interfaces.ILayout
    Implements Interfaces.ISubscribe
    Implements Interfaces.IWindowsSetup
    Implements IDisposable

#Region "ISubscribe"
    Public Property ItemGUID As String Implements Interfaces.ISubscribe.ItemGUID
#End Region


#Region "Trigger Menu"

    Private WithEvents TriggerMenu As New MenuExtended

    ''' <summary>
    ''' Fills one menu item from an XML element and recurses into its children. A Title of "-"
    ''' leaves the item untouched. When both URL and Command are present, Command wins because it is
    ''' assigned second. For a URL the tag becomes "parentTitle|URL", so an element with URL "u"
    ''' under a parent titled "World" gets the tag "World|u". That parent must carry a Title
    ''' attribute.
    ''' </summary>
    Friend Sub LoadMenu(e As XElement, mi As MenuItemExtended)
        Dim header As String = e.Attribute("Title").Value
        If header = "-" Then

        Else

            mi.Content = header

            If e.Attribute("URL") IsNot Nothing Then
                mi.Tag = e.Parent.Attribute("Title").Value + "|" + e.Attribute("URL").Value
            End If

            If e.Attribute("Command") IsNot Nothing Then
                mi.Tag = e.Attribute("Command").Value
            End If

            mi.Cursor = Cursors.Hand

            If e.Attribute("Image") IsNot Nothing Then
            End If

            ' Each child element gets its own nested item, added before the recursion, so submenu
            ' order follows XML order.
            If (e.HasElements) Then
                Dim m As New MenuItemExtended
                For Each x In e.Elements()
                    m = New MenuItemExtended
                    mi.Add(m)
                    LoadMenu(x, m)
                Next
            Else
                If mi.Tag = "UserControl" Then

                Else

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes every child of mnu to LoadMenu against the same item lb.
    ''' </summary>
    Friend Sub LoadMenus(mnu As XElement, lb As MenuItemExtended)
        For Each x In mnu.Elements
            LoadMenu(x, lb)
        Next
    End Sub

    ''' <summary>
    ''' Creates one top-level menu item per child element of mnu and fills each one recursively.
    ''' </summary>
    Friend Sub LoadMenus(mnu As XElement, x As MenuExtended)
        Dim m As New MenuItemExtended
        For Each e In mnu.Elements
            m = New MenuItemExtended
            x.Add(m)
            LoadMenu(e, m)
        Next
    End Sub

    ''' <summary>
    ''' Builds the menu from the first root-level element of the XML resource, so the resource must
    ''' contain such an element.
    ''' </summary>
    Private Sub LoadTriggerMenus(target As MenuExtended)
        Dim q As XDocument = Tools.ToolSet.LoadXML(";component/Resources/Data/NewSourceList.xml")
        Dim Menu As XElement = q.Elements.ElementAtOrDefault(0)
        LoadMenus(Menu, target)
        q = Nothing
    End Sub

#End Region


#Region "Layout"
    ''' <summary>
    ''' The child panels restore their own layout first. The saved node GUID is then read from a
    ''' cookie keyed by this type's full name and the primary provider's key name. If no node
    ''' matches, the first tree item (the root) is shown. Any exception, such as an empty tree, is
    ''' swallowed and leaves the view unchanged.
    ''' </summary>
    Public Sub LoadLayout(e As XElement) Implements Interfaces.ILayout.LoadLayout

        NewPlus_Feed1.LoadLayout(e)
        NewsPlus_KeywordBuilder1.LoadLayout(e)

        Dim strCookieGUID As String = Core.IOApplication.CookiePerBroker(Me.GetType.FullName, MasterHolder.GetMaster.PrimaryProvider.KeyName, "ROOT")

        Try
            Dim n = DirectCast(Treeview1.Items(0), NewsSourceNavigation).Find(strCookieGUID)
            If n Is Nothing Then
                Context(DirectCast(Treeview1.Items(0), NewsSourceNavigation))

            Else
                Context((n))
            End If

        Catch

        End Try


    End Sub

    Public Sub SaveLayout(e As XElement) Implements Interfaces.ILayout.SaveLayout
        If DataContext IsNot Nothing Then
            ' Writes under the same type-and-provider key that LoadLayout reads, so the same node
            ' is reselected next time.
            Core.IOApplication.CookiePerBroker(Me.GetType.FullName, MasterHolder.GetMaster.PrimaryProvider.KeyName, Nothing) = DirectCast(DataContext, NewsSourceNavigation).ItemGUID
        End If
        MasterHolder.GetMaster.Applications.News.SaveItems()
        NewPlus_Feed1.SaveLayout(e)
        NewsPlus_KeywordBuilder1.SaveLayout(e)
    End Sub
#End Region


#Region "Window Layout Template"
    ''' <summary>
    ''' A new WindowsSetup is built on every read. AllowOnlyOnePerLayoutView limits a layout view to
    ''' one instance of this control, and ItemGUID is its fixed identifier.
    ''' </summary>
    Public ReadOnly Property WindowSetup As Abstracts.WindowsSetup Implements Interfaces.IWindowsSetup.WindowSetup
        Get
            Dim ws As New Abstracts.WindowsSetup
            With ws
                .Width = 600
                .Height = 400
                .MinHeight = 130
                .MinWidth = 130
                .CanResize = True
                .SavesToLayout = True
                .AllowOnlyOnePerLayoutView = True
                .ItemGUID = "8BBC2654-F533-4821-AB3C-4AC8FC0D175E"
            End With
            Return ws
        End Get
    End Property
#End Region


    Private WithEvents NewPlus_Feed1 As New NewPlus_Feed
    Private WithEvents NewsPlus_KeywordBuilder1 As New NewsPlus_KeywordBuilder


    Private Sub InitializeScreenProperties()

        ' The tabs are created in code. News is added first, so it sits at index 0, which Context
        ' relies on when it sets SelectedIndex to 0.
        TabItemNews.Header = "News"
        TabItemNews.Content = NewPlus_Feed1
        TabControl1.Items.Add(TabItemNews)


        TabItemKeywords.Header = "Keywords"
        TabItemKeywords.Content = NewsPlus_KeywordBuilder1
        TabControl1.Items.Add(TabItemKeywords)

        ' The tree is bound through a CollectionViewSource view over the shared navigation
        ' collection, so changes to that collection show up in the tree.
        ViewSource.Source = MasterHolder.GetMaster.Applications.News.Navigation
        Treeview1.ItemsSource = ViewSource.View
        LoadTriggerMenus(TriggerMenu)
        Treeview1.ContextMenu = TriggerMenu
    End Sub

    ''' <summary>
    ''' InitializeComponent must run before InitializeScreenProperties because the latter uses the
    ''' named XAML elements.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeScreenProperties()

    End Sub


    Private ViewSource As New CollectionViewSource
    Private TabItemKeywords As New TabItem
    Private TabItemNews As New TabItem
    ''' <summary>
    ''' Declared WithEvents so that each reassignment in Context moves the PropertyChanged handler
    ''' to the newly selected source.
    ''' </summary>
    Private WithEvents _NewsSource As New Abstracts.NewsSource

    ''' <summary>
    ''' Nothing is ignored. Reselecting the current node only refreshes both panels. Any other node
    ''' switches the whole view to that node.
    ''' </summary>
    Private Sub Context(navigation As NewsSourceNavigation)

        If navigation Is Nothing Then Return
        If DataContext Is navigation Then
            NewPlus_Feed1.Refresh()
            NewsPlus_KeywordBuilder1.Refresh()
        Else

            ' Shows the indicator panel for Node entries. UpdateGUI, called at the end of this
            ' branch, then recomputes the panel from the source's rank.
            PanelullishIndicator.Visibility = UIHelper.ToVisibilityCollasped(navigation.NavigationType = Abstracts.NewsSourceNavigation.EnumType.Node)

            DataContext = navigation
            ' The lookup may return Nothing; UpdateGUI handles that case by hiding the indicator.
            _NewsSource = MasterHolder.GetMaster.Applications.News.GetByGUID(navigation.NewsSourceGUID)

            ' Categories have no keyword tab.
            TabItemKeywords.Visibility = If(navigation.NavigationType = Abstracts.NewsSourceNavigation.EnumType.Category, Visibility.Collapsed, Visibility.Visible)


            Select Case navigation.NavigationType
                Case Abstracts.NewsSourceNavigation.EnumType.Category
                    TabItemNews.Header = "Category"
                    TabItemKeywords.Header = "Keywords"

                Case Abstracts.NewsSourceNavigation.EnumType.Node
                    TabItemNews.Header = "News"
                    TabItemKeywords.Header = "Keywords"

                Case Abstracts.NewsSourceNavigation.EnumType.Root
                    TabItemKeywords.Header = "Global Keywords"
                    TabItemNews.Header = "Overview"
            End Select


            ' Selects the News tab for categories so the hidden Keywords tab is not left selected.
            If navigation.NavigationType = Abstracts.NewsSourceNavigation.EnumType.Category Then
                TabControl1.SelectedIndex = 0
            End If

            NewPlus_Feed1.ContextChange(navigation)
            NewsPlus_KeywordBuilder1.ContextChange(navigation)
            UpdateGUI()
        End If

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        ' Detaches the tree and view source before clearing tabs. The child panels are disposed
        ' before their references are dropped. disposedValue is set even when disposing is False,
        ' so a later call does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                _NewsSource = Nothing
                Treeview1.ItemsSource = Nothing
                ViewSource.Source = Nothing
                ViewSource = Nothing
                TabControl1.Items.Clear()

                NewPlus_Feed1.Dispose()
                NewsPlus_KeywordBuilder1.Dispose()

                TabItemKeywords = Nothing
                TabItemNews = Nothing

                NewPlus_Feed1 = Nothing
                NewsPlus_KeywordBuilder1 = Nothing


                LayoutRoot.Children.Clear()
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

    ''' <summary>
    ''' The single shared menu is re-anchored to whichever element was right-clicked before it
    ''' opens.
    ''' </summary>
    Private Sub ItemRightClick(sender As Object, e As MouseButtonEventArgs)
        If TriggerMenu.PlacementTarget IsNot sender Then
            TriggerMenu.PlacementTarget = sender
        End If
        TriggerMenu.IsOpen = True
    End Sub

    Private Sub tbLostFocus(sender As Object, e As RoutedEventArgs)


    End Sub

    Private Sub ItemClick(sender As Object, e As MouseButtonEventArgs)


    End Sub

    ''' <summary>
    ''' A Title change on the current source is copied onto the selected node so the tree label
    ''' follows it. The indicator is refreshed for every property change.
    ''' </summary>
    Private Sub _NewsSource_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _NewsSource.PropertyChanged
        If e.PropertyName = "Title" Then
            If DataContext IsNot Nothing Then
                If TypeOf DataContext Is NewsSourceNavigation Then
                    DirectCast(DataContext, NewsSourceNavigation).Title = _NewsSource.Title
                End If
            End If
        End If
        UpdateGUI()
    End Sub


    Private Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' The indicator is shown only when Rank is nonzero. The arrow image name combines the colour
    ''' string with size 128, so a colour string "Green" would give "Arrow_Green_128.png".
    ''' </summary>
    Private Sub UpdateGUI()
        If _NewsSource IsNot Nothing Then
            PanelullishIndicator.Visibility = UIHelper.ToVisibilityCollasped(_NewsSource.Rank <> 0)
            LabelBullishIndicator.Content = _NewsSource.RankTitle
            BullBearArrow.Source = Tools.ToolSet.GetImage(String.Format("Arrow_{0}_{1}.png", _NewsSource.GetIndicatorColorAsString, 128))
            LabelBullishIndicator.Foreground = New SolidColorBrush(_NewsSource.GetIndicatorColor)

        Else

            PanelullishIndicator.Visibility = UIHelper.ToVisibilityCollasped(False)
        End If
        ' ImageIcon is visible exactly when the indicator panel is collapsed, so one of the two
        ' always shows.
        ImageIcon.Visibility = UIHelper.ToVisibilityCollasped(PanelullishIndicator.Visibility = Visibility.Collapsed)
    End Sub


    Private Sub NewPlus_Feed1_Changed(Feed As SyndicationFeed) Handles NewPlus_Feed1.OnSydicationFeedLoaded
        UpdateGUI()
    End Sub

    Private Sub NewsPlus_KeywordBuilder1_KeyWordsChanged() Handles NewsPlus_KeywordBuilder1.KeyWordsChanged
        UpdateGUI()
    End Sub

#Region "Menu Click"
    ''' <summary>
    ''' Dispatches on the clicked item's tag. "Remove" and "AddCategory" are commands, and any other
    ''' tag is treated as "category|URL" from LoadMenu.
    ''' </summary>
    Private Sub MenuItem_Clicked(sender As Object, e As RoutedEventArgs)

        Dim value As String = sender.tag
        Select Case value
            Case "Remove"
                Try
                    If Treeview1.SelectedItem IsNot Nothing Then
                        ' The first tree item is the root and cannot be removed.
                        If Treeview1.SelectedItem IsNot Treeview1.Items(0) Then

                            Dim nvg = DirectCast(Treeview1.SelectedItem, NewsSourceNavigation)

                            ' The node is removed from the application store first and then
                            ' detached from its parent in the tree. FindParent searches from the
                            ' root by ItemGUID. Exceptions here are swallowed.
                            MasterHolder.GetMaster.Applications.News.RemoveNewsSourceNavigation(nvg)
                            Dim parent = DirectCast(Treeview1.Items(0), NewsSourceNavigation).FindParent(DirectCast(Treeview1.Items(0), NewsSourceNavigation), nvg.ItemGUID)

                            If parent IsNot Nothing Then
                                parent.Items.Remove(nvg)
                            End If
                        Else
                            MessagePlusBox.Show("This item cannot be removed.")
                            Return
                        End If
                    Else
                        MessagePlusBox.Show("Please select item to remove.")
                        Return
                    End If
                Catch ex As Exception

                End Try

            Case "AddCategory"
                ' New categories always go directly under the root, whatever node is selected.
                Dim item = DirectCast(Treeview1.Items(0), NewsSourceNavigation)
                Dim f = New NewsSourceNavigation
                f.NavigationType = f.NavigationType.Category
                f.Title = "New Category"
                item.Items.Add(f)
            Case Else

                Dim selCategory As NewsSourceNavigation

                If Treeview1.SelectedItem Is Nothing Then
                    MessagePlusBox.Show("Please select item to add news source.")
                    Return
                Else
                    selCategory = DirectCast(Treeview1.SelectedItem, NewsSourceNavigation)
                End If
                Dim startext As String = DirectCast(sender, MenuItemExtended).Content
                ' Split(...)(1) requires a "|" in the tag, which tags built from a URL attribute
                ' always contain.
                Dim uri As String = value.Split("|"c)(1)

                Dim Gcategory As String = value.Split("|"c)(0)

                Dim add As New Abstracts.NewsSource
                ' The new node points to the new source through NewsSourceGUID = add.ItemGUID,
                ' which is how Context later finds the source with GetByGUID.
                Dim items As New NewsSourceNavigation
                items.NavigationType = items.NavigationType.Node
                items.NewsSourceGUID = add.ItemGUID
                items.Title = startext
                add.Title = startext
                add.URL = uri


                ' If a category is selected, the source goes into it. Otherwise the root's
                ' children are searched for a category whose Title equals the XML parent title,
                ' and one is created under the root if none matches. For example, picking an entry
                ' listed under "World" while a node is selected places it in the root's "World"
                ' category.
                Select Case selCategory.NavigationType
                    Case NewsSourceNavigation.EnumType.Category
                        selCategory.Items.Add(items)
                    Case NewsSourceNavigation.EnumType.Root, NewsSourceNavigation.EnumType.Node
                        selCategory = DirectCast(Treeview1.Items(0), NewsSourceNavigation)
                        Try
                            selCategory = CType(selCategory.Items.Where(Function(x) CType(x, NewsSourceNavigation).Title = Gcategory).FirstOrDefault, NewsSourceNavigation)


                        Catch

                        End Try

                        If selCategory Is Nothing Then
                            selCategory = DirectCast(Treeview1.Items(0), NewsSourceNavigation)
                            Dim category As New NewsSourceNavigation
                            category.NavigationType = NewsSourceNavigation.EnumType.Category
                            category.Title = Gcategory
                            category.Items.Add(items)
                            selCategory.Items.Add(category)
                        Else
                            selCategory.Items.Add(items)
                        End If

                End Select

                ' The source joins the store only after its tree node has been placed, whichever
                ' branch ran.
                MasterHolder.GetMaster.Applications.News.Items.Add(add)

        End Select

    End Sub

    Private Sub Treeview1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Treeview1.MouseDown

    End Sub


    Private Sub Treeview1_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Treeview1.MouseRightButtonDown


    End Sub

    ''' <summary>
    ''' Every selection change goes through Context, which ignores a Nothing selection.
    ''' </summary>
    Private Sub Treeview1_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles Treeview1.SelectedItemChanged
        Context(DirectCast(Treeview1.SelectedItem, NewsSourceNavigation))
    End Sub


#Region "TriggerMenu"


    ''' <summary>
    ''' Menu clicks are forwarded so that all menu handling lives in MenuItem_Clicked.
    ''' </summary>
    Private Sub TriggerMenu_OnItemClick(sender As Object, e As RoutedEventArgs) Handles TriggerMenu.OnItemClick
        MenuItem_Clicked(sender, e)
    End Sub
#End Region

#End Region


End Class
