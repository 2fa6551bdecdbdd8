' Builds a menu of clickable tools from the Tools section of an embedded menu XML resource,
' turning each entry into an icon and label inside ToolsMenu. Each Loaded event clears ToolsMenu
' and rebuilds it through LoadTools. LoadTools filters entries through MenuBuilder.IsLicenced and
' IsValidTool, then calls AddSeparator or AddTool for each one. Each tool's enum value is carried
' in the Tag of its panel, and a click passes that value to the UI application's AddTool.
Imports garleDor.Core
Imports garleDor.Tools

Partial Public NotInheritable Class ToolsPanel : Inherits UserControl

#Region "    Construction       "

    ''' <summary>
    ''' Orientation can be set here or later through SetOrientation; the parameterless constructor
    ''' leaves ToolsMenu's orientation unchanged.
    ''' </summary>
    Public Sub New(e As Orientation)
        InitializeComponent()
        SetOrientation(e)
    End Sub
    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "    Api:   Main        "

    Friend Sub SetSize(e As Size)
        ToolsMenu.Width = e.Width
        ToolsMenu.Height = e.Height
    End Sub
    Friend Sub SetOrientation(e As Orientation)
        ToolsMenu.Orientation = e
    End Sub

#End Region

#Region "    Tool:  Tools       "

#Region "    Tool: toolbar      "

    Private Sub LoadTools()
        Dim d As XDocument = ToolSet.LoadXML(
                               ";component/Resources/Menus/MainMenus.xml")
        Dim ElementMenus As XElement = d.Element("Menus")
        Dim s As String
        ' b starts at Order_Entry only so that b.GetType() can give Enum.Parse the enum type; each
        ' tool replaces its value.
        Dim b As UIApplication.EnumTools = UIApplication.EnumTools.Order_Entry
        Dim c As String = Nothing
        For Each eMenus As XElement In ElementMenus.Elements
            ' Only Menus children with id "Tools" are read; other menus and elements without an id
            ' are skipped.
            If Not eMenus.Attribute("id") Is Nothing Then
                If eMenus.Attribute("id").Value = "Tools" Then
                    For Each eMenuTools As XElement In eMenus.Elements
                        If MenuBuilder.IsLicenced(eMenuTools) Then
                            s = eMenuTools.Attribute("Text").Value
                            ' A Text of "-" marks a separator, and any other text becomes the
                            ' tool's label.
                            If s = "-" Then
                                AddSeparator()
                            Else
                                ' The enum name is the part after the first dot of Command, so
                                ' "Tools.Order_Entry" gives "Order_Entry". A Command with no dot
                                ' throws IndexOutOfRangeException.
                                c = eMenuTools.Attribute("Command").Value.Split(CType(".",
                                                                                  Char))(1)
                                ' Parsing is case-sensitive and throws if the name is not a member
                                ' of EnumTools.
                                b = CType(System.[Enum].Parse(b.[GetType](),
                                                                c, False), UIApplication.EnumTools)
                                If IsValidTool(b) Then AddTool(b, s)
                            End If
                        End If
                    Next
                End If
            End If
        Next
        d = Nothing
        ElementMenus = Nothing
    End Sub
    Private Sub AddSeparator()
        Dim sp As New StackPanel With {
            .Height = 20
        }
        ToolsMenu.Children.Add(sp)
    End Sub
    Private Sub AddTool(ByVal tool As UIApplication.EnumTools, ByVal s As String)
        Dim sp As StackPanel = New StackPanel
        Dim img As Image = New Image
        Dim l As Label = New Label
        ' The tool's enum name fills {0}, so Order_Entry loads Order_Entry_32.png.
        Dim imgpath As String = "/;component/Resources/Graphics/{0}_32.png" '    INFO: 32x32   pixel image
        l.Content = s
        l.Padding = New Thickness(4, 0, 0, 0)
        sp.Orientation = System.Windows.Controls.Orientation.Horizontal
        img.Source = DirectCast(New ImageSourceConverter().ConvertFromString(String.Format(imgpath,
                                                                                           tool.ToString())), ImageSource)
        ' The Tag holds the tool as an Integer, and MenuItem_Clicked casts it back to EnumTools.
        l.Tag = CInt(tool)
        img.Tag = l.Tag
        sp.Tag = img.Tag
        sp.Margin = New Thickness(4,
                                  0,
                                  0,
                                  0)
        sp.Cursor = System.Windows.Input.Cursors.Hand
        ' Only the StackPanel gets the handler, so clicks on its image or label bubble up to it
        ' and sender in MenuItem_Clicked is the StackPanel.
        AddHandler sp.MouseLeftButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf MenuItem_Clicked)
        sp.Children.Add(img)
        sp.Children.Add(l)
        ToolsMenu.Children.Add(sp)
    End Sub
    ''' <summary>
    ''' This runs on every Loaded event, and LoadTools appends to ToolsMenu, so ToolsMenu is
    ''' cleared first.
    ''' </summary>
    Private Sub ToolsPanel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ToolsMenu.Children.Clear()
        LoadTools()
    End Sub
    Private Sub MenuItem_Clicked(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        A.MasterHolder.GetMaster.Applications.UI.AddTool(CType(sender.Tag, UIApplication.EnumTools))
    End Sub

    ''' <summary>
    ''' Sentiment_Builder reaches no Return, so the function yields the Boolean default False and
    ''' that tool is left out; every other tool returns True.
    ''' </summary>
    Private Function IsValidTool(ByVal t As UIApplication.EnumTools) As Boolean
        Select Case t
            Case UIApplication.EnumTools.Sentiment_Builder
            Case Else
                Return True
        End Select
    End Function
#End Region

#End Region

End Class
