' Builds the application's ribbon-style header. Start reads ToolbarMenu.xml into tabs of button
' groups and adds the layout Open split button, a market and custom tools drop-down, and a button
' for each analysis add-in. It also shows up to three quote tiles from the toolbar configuration.
' Command buttons carry a command string in Tag, and click handlers split it at the first dot into
' a group or route plus a command for the MasterApplication services. A three-state display mode
' tracks Expander1, resizes the quote tiles and is raised as an event. Start must run before any
' handler, because they all go through the Master field it sets.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports SylaTro.UI
Imports garleDor.Core
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Settings
Imports garleDor.Tools
Imports garleDor.Core.MasterApplication
Imports SylaTro.UI.RibMeat
Imports SylaTro.UI.RibMeat.Abstracts
Imports SylaTro.UI.RibMeat.Tools
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls.Layout.Toolkit
Imports System.Windows.Controls.Primitives
Imports System.Xml.Linq
Imports Xceed.Wpf.Toolkit
Imports Xceed.Wpf.Toolkit.Primitives
Imports Toolbar = SylaTro.UI.RibMeat.Abstracts.Toolbar


Partial Public NotInheritable Class Header
    Inherits UserControl
    Implements IChangeAfterConfiguration, IDisposable


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Shared by both the market tools and custom tools menus, so a click in either drop-down
    ''' arrives at MenuBuilder1_OnMenuItem_Clicked.
    ''' </summary>
    Private WithEvents MenuBuilder1 As MenuBuilder = New MenuBuilder
    ''' <summary>
    ''' One-shot timer that clears LabelStatus one second after an empty status is reported; the
    ''' Tick handler stops it again.
    ''' </summary>
    Private WithEvents TimerDataProc As New DispatcherTimer
    ''' <summary>
    ''' Hosts the ribbon tabs; its mouse enter and leave events drive the collapsed open and closed
    ''' modes, and its selection change activates a workspace window.
    ''' </summary>
    Private WithEvents ToolbarGroupView As ToolbarGroupView = New ToolbarGroupView
    ''' <summary>
    ''' Single split button for the tools drop-down, closed by the CloseAllPopups UI command.
    ''' </summary>
    Private ToolsSplitButton As New SplitButton
    Private ExtraSplitButton As New SplitButton
    ''' <summary>
    ''' Expanded shows the full header; Collasped_Closed is collapsed with the pointer outside the
    ''' toolbar; Collasped_Open is collapsed while the pointer is over the toolbar.
    ''' </summary>
    Public Enum ENumHeaderDisplayMode
        Expanded = 1
        Collasped_Closed = 2
        Collasped_Open = 3
    End Enum

    ''' <summary>
    ''' Raised from ChangeAppearance on every mode assignment, including one that repeats the
    ''' current mode.
    ''' </summary>
    Public Event OnHeaderDisplayModeChanged(value As ENumHeaderDisplayMode)

    ''' <summary>
    ''' The ToolbarGroup inside ToolbarGroupView; InsertToolsMenu adds each tab through this
    ''' property.
    ''' </summary>
    Public ReadOnly Property Toolbar As ToolbarGroup
        Get
            Return ToolbarGroupView.ToolbarGroup
        End Get
    End Property


    ''' <summary>
    ''' Resolves a file name against the pack URI of Resources/Graphics in the application assembly;
    ''' a missing resource makes the conversion throw, which callers catch.
    ''' </summary>
    Private Function ImageFromResources(fileName As String) As ImageSource
        Return New ImageSourceConverter().ConvertFromString(String.Format("pack://application:,,,/Resources/Graphics/{0}", fileName))
    End Function


    ''' <summary>
    ''' Turns one ToolbarGroup XML element into a button group titled from its Title attribute,
    ''' handling the special insert elements and ToolbarButton children in document order.
    ''' </summary>
    Private Function ProcessToolbarGroupds(m As XElement) As ToolbarButtonGroup

        Dim RetGroup As New ToolbarButtonGroup(m.Attribute("Title").Value)

        Dim UseGridD As Boolean = m.Attribute("UseGrid") IsNot Nothing
        Dim UseRowSpanD As Boolean = m.Attribute("RowSpan") IsNot Nothing
        Dim UseColSpanD As Boolean = m.Attribute("ColSpan") IsNot Nothing
        Dim Rows = 0, Cols As Integer = 0

        ' The UseGrid attribute must hold a Boolean string; only a value that converts to True
        ' lays buttons out on a grid, so its mere presence is not enough.
        If UseGridD Then UseGridD = m.Attribute("UseGrid").Value
        Dim GridContent As Grid = Nothing
        If UseGridD Then GridContent = New Grid
        ' m is reused as the loop variable: m.Elements is read once from the group element before
        ' the loop starts, so inside the loop m is each child element.
        For Each m In m.Elements
            Select Case m.Name.LocalName
                Case "ToolbarInsertExistingLayouts"
                    InsertExistingLayouts(RetGroup)
                Case "ToolbarInsertTools"
                    ' With no toolbar passed, the tools split button is added to this group only,
                    ' not to a tab.
                    InsertToolsMenu(Nothing, RetGroup)
                Case "ToolbarInsertCustomTools"

                Case "InsertCustomReportingAnalysisToolbar"
                    InsertAnalysisPanel(RetGroup)
                Case "ToolbarButton"
                    Dim ToolbarButton As New ToolbarButton
                    Dim StackPanel1 As New StackPanel
                    Dim ImageToolbarButton As New Image
                    Dim Label1 As New Label
                    Dim ImageFilePath As String
                    ' Without an Image attribute the file name comes from the command, e.g.
                    ' Command "Tools.Settings" gives "Tools.Settings.png".
                    If m.Attribute("Image") Is Nothing Then
                        ImageFilePath = m.Attribute("Command").Value + ".png"
                    Else
                        ImageFilePath = m.Attribute("Image").Value
                    End If

                    ' A missing or unreadable image is ignored and the button keeps its label with
                    ' an empty image.
                    Try
                        With ImageToolbarButton
                            .Source = ImageFromResources(ImageFilePath)
                        End With
                    Catch

                    End Try


                    SetImageDefaultAttributes(ImageToolbarButton)
                    With Label1
                        .Content = m.Attribute("Title").Value
                    End With
                    SetLabelDefaultAttributes(Label1)
                    With StackPanel1
                        .HorizontalAlignment = Windows.HorizontalAlignment.Center
                        .Orientation = Orientation.Vertical
                        .Children.Add(ImageToolbarButton)
                        .Children.Add(Label1)
                    End With
                    SetStackPanelDefaultAttributes(StackPanel1)
                    With ToolbarButton
                        .Content = StackPanel1
                        ' The command string is stored in Tag and read back by ComandButtonHandler
                        ' on click.
                        .Tag = m.Attribute("Command").Value
                    End With
                    SetButtonDefaultAttributes(ToolbarButton)
                    AddHandler ToolbarButton.MouseLeftButtonDown, AddressOf ComandButtonHandler
                    If UseGridD Then

                        ' The grid is wrapped in one container button the first time a grid button
                        ' appears; after it becomes the container's content its Parent is set, so
                        ' later grid buttons reuse it.
                        If GridContent.Parent Is Nothing Then
                            Dim ToolbarButtonContainer As New ToolbarButton
                            ToolbarButtonContainer.Content = GridContent
                            RetGroup.Add(ToolbarButtonContainer)
                        End If
                        ' Grows the grid until the requested index exists; the attribute string is
                        ' converted to a number for the comparison, e.g. Column "2" on an empty
                        ' grid adds three columns, 0 to 2.
                        While Not GridContent.ColumnDefinitions.Count > m.Attribute("Column").Value
                            GridContent.ColumnDefinitions.Add(New ColumnDefinition)
                        End While
                        ' Rows grow the same way, each new row getting a fixed height of 36.
                        While Not GridContent.RowDefinitions.Count > m.Attribute("Row").Value
                            GridContent.RowDefinitions.Add(New RowDefinition)
                            With GridContent.RowDefinitions(GridContent.RowDefinitions.Count - 1)
                                .Height = New GridLength(36.0)
                            End With
                        End While

                        Grid.SetColumn(ToolbarButton, m.Attribute("Column").Value)
                        Grid.SetRow(ToolbarButton, m.Attribute("Row").Value)

                        If m.Attribute("ColSpan") IsNot Nothing Then Grid.SetColumnSpan(ToolbarButton, m.Attribute("ColSpan").Value)
                        If m.Attribute("RowSpan") IsNot Nothing Then Grid.SetRowSpan(ToolbarButton, m.Attribute("RowSpan").Value)
                        GridContent.Children.Add(ToolbarButton)

                    Else
                        RetGroup.Add(ToolbarButton)
                    End If
            End Select
        Next

        Return RetGroup
    End Function

    ''' <summary>
    ''' Handles buttons whose Tag is "Route.Command", e.g. "Analysis.&lt;guid&gt;" from
    ''' InsertAnalysisPanel, where Analysis is parsed case-insensitively as a CommandRoute and the
    ''' rest is the command.
    ''' </summary>
    Private Sub RoutedComandButtonHandler(sender As Object, e As MouseButtonEventArgs)
        Dim Cmd As String = sender.tag
        Dim ModuleSetter As CommandRoute = CommandRoute.Home
        Try

            If (Cmd <> Nothing) Then
                ' Without a dot the route stays Home and the whole tag is the command; only the
                ' first dot splits, so later dots remain in the command.
                If Cmd.Contains(".") Then
                    ModuleSetter = [Enum].Parse(CommandRoute.Home.GetType, Cmd.Split(".")(0), True)
                    Cmd = Cmd.Substring(Cmd.IndexOf(".") + 1)
                End If
            End If

            ' A prefix that is not a CommandRoute name makes Enum.Parse throw, so no routed
            ' command is sent for that click.
            Master.DoRoutedCommand(ModuleSetter, Cmd)
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Dispatches toolbar button clicks by splitting Tag at its first dot into a group and a
    ''' command, e.g. "Tools.Settings" gives group Tools and command Settings.
    ''' </summary>
    Private Sub ComandButtonHandler(sender As Object, e As MouseButtonEventArgs)

        Dim Cmd As String = "NONESET"
        Dim Group As String = "NONESET"
        Try
            Cmd = sender.tag
        Catch
        End Try
        ' A tag without a dot leaves Group as NONESET, so it falls through to Case Else with the
        ' whole tag.
        If Cmd IsNot Nothing Then
            If Cmd.Contains(".") Then
                Group = Cmd.Split(".")(0)
                Cmd = Cmd.Substring(Group.Length + 1)
            End If
        End If
        Select Case Group
            Case "INET"
                ' INET opens the remainder, which must be an absolute URI, in the internal
                ' browser; INETOPEN passes the text unchanged to Navigate.
                Master.Applications.UI.NavigateInternalBrowser(New Uri(Cmd))
            Case "INETOPEN"
                Master.Applications.UI.Navigate(Cmd)
            Case "Help"
                Select Case Cmd
                    Case "About"
                        Master.Applications.UI.ShowAbout()
                End Select
            Case "Tools"
                Select Case Cmd
                    Case "Settings"
                        Master.Applications.Config.ShowSettings()
                    Case "ResetPracticeOrders"
                        Master.Applications.Order.ClearPracticeOrdersByUI(Me)
                End Select
            Case "View"
            Case "Export"
                MessagePlusBox.Show(Cmd)
            Case "AddTool"
                ' The command must be an EnumTools member name, matched case-insensitively, e.g.
                ' "AddTool.Order_Entry".
                Dim X As UIApplication.EnumTools = [Enum].Parse(UIApplication.EnumTools.Order_Entry.GetType, Cmd, True)
                Master.Applications.UI.AddTool(X)
            Case Else

                ' Passes the untouched Tag, so unlisted groups and plain names reach the general
                ' command parser.
                RoutedGeneralCommandHandler(sender.Tag)

        End Select
    End Sub


    ''' <summary>
    ''' Builds every ribbon tab from ToolbarMenu.xml: each child of Toolbars becomes a tab titled by
    ''' Title, with an optional id that the selection handler later parses as a workspace window.
    ''' </summary>
    Private Sub InsertToolsMenu()
        ' The tab styles are applied before the tabs are added.
        ToolbarGroupView.TabControlStyle = CType(Application.Current.Resources("RibbonTabControlStyle"), Style)
        ToolbarGroupView.TabItemStyle = CType(Application.Current.Resources("RibbonTabItemStyle"), Style)
        Dim Toolbars As XDocument = Tools.ToolSet.LoadXML("/;component/Resources/Toolbar/ToolbarMenu.xml")
        Dim Toolbars_Element As XElement = Toolbars.Element("Toolbars")
        Dim Toolbars_Enum As IEnumerator(Of XElement) = Toolbars_Element.Elements.GetEnumerator()
        While Toolbars_Enum.MoveNext
            Dim Toolbar_Element As XElement = Toolbars_Enum.Current
            If ValidateForSecurityPath(Toolbar_Element) Then
                ' This local Toolbar hides the Toolbar property, which is why the finished tab is
                ' added through Me.Toolbar.
                Dim Toolbar As New Toolbar(Toolbar_Element.Attribute("Title").Value)
                If Toolbar_Element.Attribute("id") IsNot Nothing Then Toolbar.ID = Toolbar_Element.Attribute("id").Value
                Dim Toolbar_Element_Enum As IEnumerator(Of XElement) = Toolbar_Element.Elements.GetEnumerator
                While Toolbar_Element_Enum.MoveNext
                    Dim Group_Element As XElement = Toolbar_Element_Enum.Current
                    If ValidateForSecurityPath(Group_Element) Then
                        Select Case Group_Element.Name.LocalName
                            Case "ToolbarGroup"
                                Toolbar.Add(ProcessToolbarGroupds(Group_Element))
                            Case "ToolbarInsertExistingLayouts"
                                InsertExistingLayouts(Toolbar)
                            Case "ToolbarInsertTools"
                                InsertToolsMenu(Toolbar, CType(Nothing, ToolbarButtonGroup))
                            Case "ToolbarInsertCustomTools"

                            Case "ToolbarGroupSeparator"
                                Toolbar.Add(New ToolbarGroupSeparator)
                        End Select
                    End If
                End While
                Me.Toolbar.Add(Toolbar)
            End If
        End While
        ' The single ToolbarGroupView field is attached to ToolbarRoot here, so the method runs
        ' once per header, from Start.
        ToolbarRoot.Children.Add(ToolbarGroupView)
    End Sub

    Private Function ValidateForSecurityPath(m As XElement) As Boolean
        Dim RetVal As Boolean = True

        Dim UseGrid As Boolean = True


        Return RetVal
    End Function

    Private Sub InstertToolsForGroup(g As Toolbar, toolgroup As String)
        InstertToolsForGroup(g, toolgroup, True)
    End Sub

    Private Sub InstertToolsForGroup(g As Toolbar, toolgroup As String, includeseprator As Boolean)
        For Each T As Type In (From c In Me.GetType.Assembly.GetTypes
                               Where c.IsClass And c.Name.StartsWith(toolgroup)).ToList
            Dim G1 As New ToolbarButtonGroup(T.Name.Replace(toolgroup, ""))
            Dim B1 As New ToolbarButton With {
                .Content = New StackPanel
            }
            With CType(B1.Content, StackPanel)
                .Orientation = Orientation.Horizontal
                .Height = 70
            End With
            With CType(B1.Content, StackPanel)
                .Children.Add(System.Reflection.Assembly.GetExecutingAssembly.CreateInstance(T.FullName))
                If includeseprator Then
                    .Children.Add(New ToolbarGroupSeparator)
                End If
            End With
            With CObj(CType(B1.Content, StackPanel).Children(0))
                .Master = Master
                .NotifyMasterSet()
            End With
            G1.Add(B1)
            g.Add(G1)
        Next

    End Sub

    ''' <summary>
    ''' Opens the collapsed header while the pointer is over the toolbar; an expanded header is left
    ''' as it is.
    ''' </summary>
    Private Sub ToolbarGroupView_MouseEnter(sender As Object, e As MouseEventArgs) Handles ToolbarGroupView.MouseEnter
        Select Case HeaderDisplayMode
            Case ENumHeaderDisplayMode.Collasped_Closed
                HeaderDisplayMode = ENumHeaderDisplayMode.Collasped_Open
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Returns an open collapsed header to closed when the pointer leaves; Expanded is unaffected.
    ''' </summary>
    Private Sub ToolbarGroupView_MouseLeave(sender As Object, e As MouseEventArgs) Handles ToolbarGroupView.MouseLeave
        Select Case HeaderDisplayMode
            Case ENumHeaderDisplayMode.Collasped_Open
                HeaderDisplayMode = ENumHeaderDisplayMode.Collasped_Closed
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Switching tabs activates the workspace window named by the tab's Toolbar ID, matched
    ''' case-insensitively against EnumWorkspaceWindow; a tab with no matching id throws inside the
    ''' Try and nothing changes.
    ''' </summary>
    Private Sub ToolbarGroupView_OnSelectionChanged(sender As Object, e As SelectionChangedEventArgs, selectedindex As Integer) Handles ToolbarGroupView.OnSelectionChanged
        Try
            If e.AddedItems.Count > 0 Then
                Dim o = e.AddedItems(0)
                If e IsNot Nothing Then
                    If TypeOf o Is TabItem Then
                        Dim toolbar_ As Toolbar = CType(CType(o, TabItem).Tag, Toolbar)
                        Master.SetActiveWorkspaceWindow([Enum].Parse(WorkSpace.EnumWorkspaceWindow.StartPage.GetType, toolbar_.ID, True))

                    End If
                End If
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Parses the whole command as a ToolbarCommand.Commands name, case-insensitively, and runs it;
    ''' any name that does not parse is dropped without a message.
    ''' </summary>
    Private Sub RoutedGeneralCommandHandler(m As String)
        Try
            Dim command As ToolbarCommand.Commands = [Enum].Parse(ToolbarCommand.Commands.StartPage.GetType, m, True)
            Master.Commands.DoCommand(command)
            Select Case command
                Case ToolbarCommand.Commands.OpenLayOut
                Case Else
            End Select
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Single split button shared by every Open layout button: its Click opens a layout from the
    ''' file system and its Opened event refreshes the file list.
    ''' </summary>
    Private WithEvents LayoutOpenButton As New SplitButton


    ''' <summary>
    ''' Wraps the layout Open button in its own unnamed group and puts a separator after it on the
    ''' tab.
    ''' </summary>
    Private Sub InsertExistingLayouts(g As Toolbar)
        Dim ButtonGroup As New ToolbarButtonGroup("")
        InsertExistingLayouts(ButtonGroup)
        If ButtonGroup IsNot Nothing Then
            g.Add(ButtonGroup)
            g.Add(New ToolbarGroupSeparator)

        End If
    End Sub
    ''' <summary>
    ''' Drop-down list of saved layouts; a clicked entry's Tag is taken as the layout file path.
    ''' </summary>
    Private WithEvents Fileslist1 As FilesList = New FilesList

    Private Sub InsertExistingLayouts(m As ToolbarButtonGroup)

        SetSplitButtonDefaultAttributes(LayoutOpenButton)
        Dim LayoutImage1 As Image = New Image
        With LayoutImage1
            .Source = ImageFromResources("File_Open.png")
        End With
        SetImageDefaultAttributes(LayoutImage1)
        ' Runs after the default sizing, so the Open image ends at 40 by 40 rather than 48.
        SetImageDefaultAttributesLarge(LayoutImage1)

        With Fileslist1
            .Width = 500
            .Height = 300
        End With
        With LayoutOpenButton
            .Content = LayoutImage1
            .DropDownContent = Fileslist1
        End With

        Dim ToolbarButton1 As New ToolbarButton
        SetButtonDefaultAttributes(ToolbarButton1)

        With ToolbarButton1
            .Content = ButtonContent("Open", LayoutOpenButton)
        End With
        m.Add(ToolbarButton1)

    End Sub

    Private Function CreateNewMenuItem() As XElement
        Return SuperSubBaseAbstract.CreateNewByName("MenuItem")
    End Function
    ''' <summary>
    ''' Describes one custom tool as a MenuItem element, defaulting an empty title to "Untitled
    ''' Tool" and an empty group to "Other Tools"; its command "AddCustomTool.&lt;guid&gt;" is split
    ''' again in MenuBuilder1_OnMenuItem_Clicked.
    ''' </summary>
    Private Function MakeAddCustomToolItem(addinclassinfo As AddinClassInfo) As XElement
        Dim RetElement As XElement = CreateNewMenuItem()
        With RetElement
            .SetAttributeValue("Text", If(addinclassinfo.Title = Nothing, "Untitled Tool", addinclassinfo.Title))
            .SetAttributeValue("Command", "AddCustomTool." + addinclassinfo.UniqueGUID)
            .SetAttributeValue("Image", "Orders_Basic_32.png")
            .SetAttributeValue("Category", If(addinclassinfo.ToolbarGroupTitle = Nothing, "Other Tools", addinclassinfo.ToolbarGroupTitle))
        End With
        Return RetElement
    End Function

    ''' <summary>
    ''' A menu item whose Text is "-", inserted where the custom tool category changes.
    ''' </summary>
    Private Function CreateSeperator() As XElement
        Dim RetElement As XElement = CreateNewMenuItem()
        With RetElement
            .SetAttributeValue("Text", "-")
        End With
        Return RetElement
    End Function

    ''' <summary>
    ''' Builds an in-memory Menus document with one Custom Tools menu from the strategy's custom
    ''' windows, loads it through MenuBuilder1, and appends a white separator and the result to the
    ''' given panel.
    ''' </summary>
    Private Sub InsertToolsMenu(m As Toolbar, StackPanel1 As StackPanel)

        Dim rw As XDocument = CommonShared.CreateNewXDocument()

        Dim m0 As XElement = SuperSubBaseAbstract.CreateNewByName("Menus")
        Dim m1 As XElement = SuperSubBaseAbstract.CreateNewByName("Menu")
        With m1
            .SetAttributeValue("Text", "Custom Tools")
            .SetAttributeValue("Visible", "true")
            .SetAttributeValue("id", "Tools")
        End With
        Dim LastCategoryNameKnown As String = Nothing
        For Each addinclassinfo As AddinClassInfo In Master.Applications.Strategy.StrategyCustomWindows
            ' A separator goes only between consecutive items whose category differs and follows a
            ' non-empty category: titles A, A, B give A, A, separator, B, and the first item never
            ' gets one.
            If addinclassinfo.ToolbarGroupTitle <> LastCategoryNameKnown And LastCategoryNameKnown <> Nothing Then
                m1.Add(CreateSeperator())
            End If
            m1.Add(MakeAddCustomToolItem(addinclassinfo))
            LastCategoryNameKnown = addinclassinfo.ToolbarGroupTitle
        Next
        m0.Add(m1)
        rw.Add(m0)
        Dim stackpanel0 As New StackPanel
        For Each m2 As XElement In rw.Element("Menus").Elements
            If MenuBuilder.IsVisible(m2) Then
                Try
                    ' A menu that fails to load is skipped, leaving that part of the panel empty.
                    MenuBuilder1.LoadMenusTools(m2, stackpanel0)
                Catch

                End Try
            End If
        Next
        Dim Seperator As New Separator
        With Seperator
            .HorizontalAlignment = HorizontalAlignment.Stretch
            .Margin = New Thickness(10.0)
            .Background = New SolidColorBrush(Colors.White)
            .BorderBrush = New SolidColorBrush(Colors.White)
            .BorderThickness = New Thickness(0.0)
        End With
        StackPanel1.Children.Add(Seperator)
        StackPanel1.Children.Add(stackpanel0)
    End Sub

    ''' <summary>
    ''' Fills one shared panel in order: first the market tools from MarketToolsMenu.xml, then the
    ''' custom tools below a separator, so both appear in the same drop-down of ToolsSplitButton.
    ''' </summary>
    Private Sub InsertToolsMenu(m As Toolbar, g As ToolbarButtonGroup)

        Dim StackPanel1 As New StackPanel
        InsertToolsMenu(ToolsSplitButton, m, Tools.ToolSet.LoadXML("/;component/Resources/Menus/MarketToolsMenu.xml"), "ToolsIcon.png", "Tools", "Trading & Investing", False, g, StackPanel1)
        InsertToolsMenu(m, StackPanel1)


    End Sub

    ''' <summary>
    ''' Looks for the first visible menu with id "Tools", puts the image on the split button, and
    ''' loads that menu into a new panel; visible menus without an id attribute are skipped.
    ''' </summary>
    Private Sub InsertToolsMenu(sp As SplitButton, m As Toolbar, menu As XDocument, ImageFilePath As String, Txt As String, TabGroup As String, UseGrid As Boolean, g As ToolbarButtonGroup, st As StackPanel)
        Dim rw As XElement = menu.Element("Menus")
        Dim stackpanel0 As StackPanel = Nothing
        Dim LocalMenuBuilder As New MenuBuilder

        Dim ImageToolbarButton As New Image
        For Each m0 As XElement In rw.Elements
            If MenuBuilder.IsVisible(m0) Then
                stackpanel0 = New StackPanel

                Try
                    If m0.Attribute("id").Value = "Tools" Then
                        ImageToolbarButton = New Image
                        With ImageToolbarButton
                            .Source = ImageFromResources(ImageFilePath)
                        End With
                        SetImageDefaultAttributes(ImageToolbarButton)
                        SetImageDefaultAttributesLarge(ImageToolbarButton)

                        sp.Content = ImageToolbarButton
                        MenuBuilder1.LoadMenusTools(m0, stackpanel0)

                        Exit For
                    End If
                Catch

                End Try

            End If
        Next
        menu = Nothing


        ' The loaded panel goes first into st, so anything added later, such as the custom tools,
        ' appears beneath it.
        st.Children.Add(stackpanel0)
        SetSplitButtonDefaultAttributes(sp)

        With sp
            .DropDownContent = st
        End With

        ' When no group is given, a new group titled by Txt is created, and it is added to the tab
        ' only if a tab was passed; with a caller's group the button is added there instead.
        If g Is Nothing Then g = New ToolbarButtonGroup(Txt)
        Dim ToolbarButton1 As New ToolbarButton
        SetButtonDefaultAttributes(ToolbarButton1)


        With ToolbarButton1
            ' The button shows the split button above a label with the TabGroup text.
            .Content = ButtonContent(TabGroup, sp)
        End With
        g.Add(ToolbarButton1)


        If m IsNot Nothing Then
            If g IsNot Nothing Then
                m.Add(g)

            End If
        End If

        rw = Nothing
        stackpanel0 = Nothing
        LocalMenuBuilder = Nothing

    End Sub
    ''' <summary>
    ''' Stacks the split button above a centred label with the given text.
    ''' </summary>
    Private Function ButtonContent(txt As String, SP As SplitButton) As StackPanel
        Dim LabelStack As New Label
        Dim RetVal As New StackPanel
        With LabelStack
            .Content = txt
        End With
        SetLabelDefaultAttributes(LabelStack)

        With RetVal
            .HorizontalAlignment = HorizontalAlignment.Center
            .Orientation = Orientation.Vertical
            .Children.Add(SP)
            .Children.Add(LabelStack)
        End With

        SetStackPanelDefaultAttributes(RetVal)

        Return RetVal
    End Function
    ''' <summary>
    ''' The border brush has zero alpha, so the one-pixel border takes space but is invisible.
    ''' </summary>
    Private Sub SetSplitButtonDefaultAttributes(m As SplitButton)
        With m
            .Cursor = Cursors.Hand
            .Margin = New Thickness(0.0)
            .HorizontalAlignment = HorizontalAlignment.Center
            .BorderThickness = New Thickness(1.0)
            .BorderBrush = New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))
            .Padding = New Thickness(4.0)
        End With
    End Sub
    Private Sub SetStackPanelDefaultAttributes(m As StackPanel)
        With m
            .Cursor = Cursors.Hand
            .HorizontalAlignment = HorizontalAlignment.Center
            .VerticalAlignment = VerticalAlignment.Top

        End With
    End Sub
    Private Sub SetButtonDefaultAttributes(m As ToolbarButton)
        With m
            .FontSize = 12.0
            .Margin = New Thickness(4.0)
            .HorizontalAlignment = HorizontalAlignment.Center
            .VerticalAlignment = VerticalAlignment.Top
        End With
    End Sub

    Private Sub SetLabelDefaultAttributes(m As Label)
        With m
            .FontSize = 12.0
            .HorizontalAlignment = HorizontalAlignment.Center
            .Margin = New Thickness(2.0, 0.0, 2.0, 0)
        End With
    End Sub


    ''' <summary>
    ''' Default 48 by 48 image size; SetImageDefaultAttributesLarge called after it shrinks an image
    ''' to 40 by 40.
    ''' </summary>
    Private Sub SetImageDefaultAttributes(m As Image)
        With m
            .HorizontalAlignment = HorizontalAlignment.Center
            .Width = 48
            .Height = 48
        End With
    End Sub

    Private Sub SetImageDefaultAttributesLarge(m As Image)
        With m
            .HorizontalAlignment = HorizontalAlignment.Center
            .Width = 40
            .Height = 40
        End With
    End Sub


    Private Sub InsertButtonHandler(sender As Object, e As RoutedEventArgs)

    End Sub


    ''' <summary>
    ''' Stops itself on the first tick, so each empty status clears the label exactly once.
    ''' </summary>
    Private Sub TimerDataProc_Tick(sender As Object, e As EventArgs) Handles TimerDataProc.Tick
        TimerDataProc.Stop()
        LabelStatus.Content = ""
    End Sub


    Private WithEvents Master As MasterApplication
    Private WithEvents _UI As UIApplication
    ''' <summary>
    ''' Must be called before any handler runs: it assigns Master and _UI, which also hooks the
    ''' WithEvents handlers, then builds the toolbar and the quote tiles.
    ''' </summary>
    Friend Sub Start(m As MasterApplication)

        Master = m
        _UI = m.Applications.UI
        ' Subscribes before asking for a state update, so a state event raised by that update
        ' reaches RobotEnabled.
        AddHandler Master.Applications.Config.Robot.OnRobotEnabledStateChanged, AddressOf RobotEnabled
        Master.Applications.Config.Robot.UpdateRobotTradingState()
        ' The robot switch background is shown only when the license reports special access for
        ' the Practice type.
        Robot_OnOff_BK.Visibility = UIHelper.ToVisibilityCollasped(Master.Applications.LIC.HasAccessSpecialConditions(LicApplication.EnumLicenseTypes.Practice))
        LabelStatus.Content = ""
        InsertToolsMenu()
        ConfigurationChanged()
    End Sub

    ''' <summary>
    ''' Adds one quote tile for a symbol; a symbol that is Nothing or empty adds nothing.
    ''' </summary>
    Private Sub InsertQuotes(m As String)
        If m = Nothing Then Exit Sub
        Dim s As New QuoteView
        With s
            .DisplayMode = QuoteView.EnumDisplayMode.Medium_View
            .MinWidth = 110
            .Height = 60
            .Bind(New Quote(m))
            .Margin = New Thickness(0.0, 0, 15, 0)
        End With
        QuotesView.Children.Add(s)
    End Sub
    ''' <summary>
    ''' Collasped_Closed gives the minimal tile view, 24 high and at least 170 wide; Expanded and
    ''' Collasped_Open use the medium view, 60 high and 110 wide.
    ''' </summary>
    Private Sub SetQuoteDisplayModeForMode(value As ENumHeaderDisplayMode)
        Dim DisplayMode As QuoteView.EnumDisplayMode = QuoteView.EnumDisplayMode.Medium_View
        Dim Height As Single = 60
        Dim MINWIDTH As Single = 110
        Select Case value

            Case ENumHeaderDisplayMode.Collasped_Closed
                DisplayMode = QuoteView.EnumDisplayMode.Minimum_View
                Height = 24
                MINWIDTH = 170
            Case Else

        End Select
        ' Only QuoteView children change; the leading separator is skipped by the type test.
        For Each s As Object In QuotesView.Children
            If TypeOf s Is QuoteView Then
                With CType(s, QuoteView)
                    .DisplayMode = DisplayMode
                    .Height = Height
                    .MinWidth = MINWIDTH
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the quote strip from the toolbar settings: a separator, then up to three tiles for
    ''' Quote1 to Quote3. New tiles start in the medium view whatever the current display mode is.
    ''' </summary>
    Friend Sub UpdateView()
        With Master.Applications.Config.Toolbar
            QuotesView.Visibility = UIHelper.ToVisibilityCollasped(.ShowQuoteHeader)
            If .ShowQuoteHeader Then
                QuotesView.Children.Clear()
                QuotesView.Children.Add(New ToolbarGroupSeparator)
                InsertQuotes(.Quote1)
                InsertQuotes(.Quote2)
                InsertQuotes(.Quote3)

            Else
                QuotesView.Children.Clear()

            End If

        End With

    End Sub
    ''' <summary>
    ''' Keeps DockPanel1 as wide as the whole header.
    ''' </summary>
    Private Sub Header_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try

            DockPanel1.Width = e.NewSize.Width

        Catch ex As Exception

        End Try
    End Sub

    Public Sub ConfigurationChanged() Implements IChangeAfterConfiguration.ConfigurationChanged
        UpdateView()
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable


    Protected Sub Dispose(ByVal disposing As Boolean)
        ' The guard makes repeat calls do nothing; disposedValue is set even when disposing is
        ' False.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    TimerDataProc.Stop()
                    ' Needs Master, so it runs before Master is cleared below; any exception ends
                    ' the cleanup at the step where it happened.
                    RemoveHandler Master.Applications.Config.Robot.OnRobotEnabledStateChanged, AddressOf RobotEnabled

                    For Each m In QuotesView.Children
                        Tools.ToolSet.Dispose(m)
                    Next
                    ' An open collapsed header is saved as Collasped_Closed, so only Expanded (1)
                    ' or Collasped_Closed (2) is ever stored under HeaderDisplayMode.
                    Select Case HeaderDisplayMode
                        Case ENumHeaderDisplayMode.Expanded
                            Master.Applications.IO("HeaderDisplayMode") = CInt(HeaderDisplayMode)
                        Case ENumHeaderDisplayMode.Collasped_Closed, ENumHeaderDisplayMode.Collasped_Open
                            Master.Applications.IO("HeaderDisplayMode") = CInt(ENumHeaderDisplayMode.Collasped_Closed)
                    End Select
                    QuotesView.Children.Clear()
                    MenuBuilder1.Dispose()
                    _UI = Nothing
                    TimerDataProc = Nothing
                    Master = Nothing
                Catch ex As Exception
                End Try
            End If

        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Private Sub SaveLayout_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles SaveLayout.MouseLeftButtonDown
        Master.Applications.IO.SaveLayout()
    End Sub

    ''' <summary>
    ''' Asks for confirmation only when turning robot trading on; turning it off toggles straight
    ''' away.
    ''' </summary>
    Private Sub Robot_OnOff_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Robot_OnOff.MouseLeftButtonDown
        Dim r As Boolean = True
        If Not Master.Applications.Config.Robot.RobotTradingIsEnabled Then
            r = MessagePlusBox.Show("Enable Robotic Trading systems?", "Robot", MessageBoxButton.OKCancel) = MessageBoxResult.OK
        End If
        If r Then Master.Applications.Config.Robot.ToggleRobotTrading()
    End Sub

    ''' <summary>
    ''' On shows a fully opaque green background behind the switch and Off a transparent one, and
    ''' the tooltip text states the current state.
    ''' </summary>
    Private Sub RobotEnabled(value As Boolean)

        Robot_OnOff_BK.Background = New SolidColorBrush(If(value, Color.FromArgb(255, 0, 255, 0), Colors.Transparent))
        Robot_OnOffTip.Content = String.Format("Enable / Disable Robotic Trading : Currently {0}", If(value, "On", "Off"))
    End Sub

    Private Sub LayoutOpenButton_Click(sender As Object, e As RoutedEventArgs) Handles LayoutOpenButton.Click
        Master.Applications.IO.OpenLayoutFromFileSystem()
    End Sub

    ''' <summary>
    ''' Refreshes the saved layout list each time the drop-down opens, so it reflects files created
    ''' since the last opening.
    ''' </summary>
    Private Sub LayoutOpenButton_Opened(sender As Object, e As RoutedEventArgs) Handles LayoutOpenButton.Opened
        CType(LayoutOpenButton.DropDownContent, FilesList).ListLayouts()
    End Sub

    ''' <summary>
    ''' Handles clicks from both tools menus: popups close first, then the tag splits at its first
    ''' dot, e.g. "AddTool.Order_Entry" adds a built-in tool and "AddCustomTool.&lt;guid&gt;" adds a
    ''' custom tool by its id.
    ''' </summary>
    Private Sub MenuBuilder1_OnMenuItem_Clicked(sender As Object, e As MouseButtonEventArgs) Handles MenuBuilder1.OnMenuItem_Clicked
        Master.Applications.UI.CloseAllPopUps()
        Dim Cmd As String = "NONESET"
        Dim Group As String = "NONESET"
        Try
            Cmd = sender.tag
        Catch
        End Try
        If Cmd <> Nothing Then
            Group = Cmd.Split(".")(0)
            Cmd = Cmd.Substring(Group.Length + 1)
        End If
        Select Case Group
            Case "AddTool"
                Dim X As UIApplication.EnumTools = [Enum].Parse(UIApplication.EnumTools.Order_Entry.GetType, Cmd, True)
                Master.Applications.UI.AddTool(X)
            Case "AddCustomTool"
                Master.Applications.UI.AddCustomTool(Cmd)
        End Select
    End Sub

    ''' <summary>
    ''' An empty status starts the one-second clear timer; any other text is posted through the
    ''' Dispatcher so reports from other threads reach the label on the UI thread.
    ''' </summary>
    Private Sub ReportStatus(ByVal status As String) Handles Master.OnReportStatus
        If status = Nothing Then
            TimerDataProc.Interval = TimeSpan.FromSeconds(1)
            TimerDataProc.Start()
        Else
            Try
                Me.Dispatcher.BeginInvoke(Sub()
                                              LabelStatus.Content = status
                                          End Sub)
            Catch

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Closes all three split button drop-downs when the UI service asks for every popup to close.
    ''' </summary>
    Private Sub UICommand(CMD As UIApplication.EnumUICommand) Handles _UI.OnUICommand
        Select Case CMD
            Case UIApplication.EnumUICommand.CloseAllPopups
                LayoutOpenButton.IsOpen = False
                ToolsSplitButton.IsOpen = False
                ExtraSplitButton.IsOpen = False

        End Select
    End Sub

    Private Sub Fileslist1_OnMenuItem_Clicked(sender As Object, e As MouseButtonEventArgs) Handles Fileslist1.OnMenuItem_Clicked
        Master.Applications.UI.CloseAllPopUps()
        Master.Applications.IO.OpenLayout(New FileInfo(CType(e.Source, MenuItemEx).Tag))
    End Sub

    ''' <summary>
    ''' Manual expand or collapse of Expander1 sets the mode, which runs ChangeAppearance; there
    ''' IsExpanded already matches, so the expander is not set again.
    ''' </summary>
    Private Sub Expander1_Collapsed(sender As Object, e As RoutedEventArgs) Handles Expander1.Collapsed
        HeaderDisplayMode = ENumHeaderDisplayMode.Collasped_Closed

    End Sub

    Private Sub Expander1_Expanded(sender As Object, e As RoutedEventArgs) Handles Expander1.Expanded
        HeaderDisplayMode = ENumHeaderDisplayMode.Expanded
    End Sub
    ''' <summary>
    ''' Backing field for HeaderDisplayMode, starting as Expanded.
    ''' </summary>
    Private CurrentHeaderDisplayMode As ENumHeaderDisplayMode = ENumHeaderDisplayMode.Expanded

    ''' <summary>
    ''' Every assignment runs ChangeAppearance, even when the value is unchanged.
    ''' </summary>
    Friend Property HeaderDisplayMode As ENumHeaderDisplayMode
        Get
            Return CurrentHeaderDisplayMode
        End Get
        Set(value As ENumHeaderDisplayMode)
            CurrentHeaderDisplayMode = value
            ChangeAppearance(value)

        End Set
    End Property
    ''' <summary>
    ''' The last mode applied by ChangeAppearance, except during the help panel, when it holds the
    ''' mode to return to.
    ''' </summary>
    Private OldHeaderDisplayMode As ENumHeaderDisplayMode = ENumHeaderDisplayMode.Expanded
    Private Sub ChangeAppearance(value As ENumHeaderDisplayMode)

        Select Case value

            Case ENumHeaderDisplayMode.Expanded
                ' IsExpanded is only set when it differs; that guard stops the Expanded and
                ' Collapsed handlers from re-entering this method without end.
                If Not Expander1.IsExpanded Then Expander1.IsExpanded = True
            Case Else
                If Expander1.IsExpanded Then Expander1.IsExpanded = False
        End Select
        OldHeaderDisplayMode = value
        RaiseEvent OnHeaderDisplayModeChanged(value)
        SetQuoteDisplayModeForMode(value)
    End Sub

    Private Sub UI_OnUIEvent(value As UIApplication.EnumUIEvent) Handles _UI.OnUIEvent
        Select Case value
            ' Saves the mode, expands, then restores OldHeaderDisplayMode, because the Expanded
            ' handler runs during the assignment and overwrites it. For example, a collapsed
            ' closed header shows help expanded with Old set to Collasped_Closed, and the
            ' workspace event below collapses it again.
            Case UIApplication.EnumUIEvent.On_Show_Help_Panel
                Dim OldHeaderDisplayModeF = HeaderDisplayMode
                Expander1.IsExpanded = True
                OldHeaderDisplayMode = OldHeaderDisplayModeF

            Case UIApplication.EnumUIEvent.On_Show_Worskpace_OrOther_Panel
                HeaderDisplayMode = OldHeaderDisplayMode

        End Select
    End Sub

    ''' <summary>
    ''' Adds one button per analysis add-in. Each add-in is loaded only to read its icon and is then
    ''' disposed. The button's Tag "Analysis.&lt;guid&gt;" is sent through RoutedComandButtonHandler
    ''' to the Analysis route.
    ''' </summary>
    Private Sub InsertAnalysisPanel(g As ToolbarButtonGroup)
        Dim ToolbarButton1 As New ToolbarButton
        Dim StackPanel1 As New StackPanel
        Dim ImageToolbarButton As New Image
        Dim Label1 As New Label
        For Each A As AddinClassInfo In Master.Applications.Strategy.Addins(AddinClassInfo.EnumAddinType.Analysis)
            Dim am As AddInAnalysisWindow = CType(Master.Applications.Strategy.LoadAddin(A), AddInAnalysisWindow)
            ToolbarButton1 = New ToolbarButton
            StackPanel1 = New StackPanel
            ImageToolbarButton = New Image
            Label1 = New Label

            ' An add-in whose icon cannot be read still gets a button with its title and an empty
            ' image.
            Try
                With ImageToolbarButton
                    .Source = am.Icon
                End With
            Catch

            End Try
            am.Dispose()
            am = Nothing

            SetImageDefaultAttributes(ImageToolbarButton)
            With Label1
                .Content = A.Title
            End With
            SetLabelDefaultAttributes(Label1)
            With StackPanel1
                .HorizontalAlignment = Windows.HorizontalAlignment.Center
                .Orientation = Orientation.Vertical
                .Children.Add(ImageToolbarButton)
                .Children.Add(Label1)
            End With
            SetStackPanelDefaultAttributes(StackPanel1)
            With ToolbarButton1
                .Content = StackPanel1
                .Tag = CommandRoute.Analysis.ToString + "." + A.UniqueGUID
            End With
            SetButtonDefaultAttributes(ToolbarButton1)
            AddHandler ToolbarButton1.MouseLeftButtonDown, AddressOf RoutedComandButtonHandler
            g.Add(ToolbarButton1)


        Next

    End Sub
#End Region

End Class
