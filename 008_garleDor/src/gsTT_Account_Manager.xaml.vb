' Builds a tabbed account manager that only fills its tabs when the license check passes, creating
' one tab per EnumGrids member with a child control as its content. TabView and ControlsStack are
' resized to the layout root's actual size whenever the control resizes or the selected tab
' changes. Layout load and save store the selected tab index under attribute "T" and then pass the
' same element on to every tab's content. Dispose disposes every tab's content. The constructor
' must call InitializeComponent before Initialize so that TabView exists.
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports System.Xml.Linq
Imports System.Windows.Controls
Imports A.MasterHolder

Partial Public NotInheritable Class gsTT_Account_Manager
    Inherits UserControl
    Implements ILayout, IWindowsSetup, IDisposable


#Region "IWindowsSetup Members"


    Dim _accountBase As AccountBase
#End Region

    Dim _disposed As Boolean '                                       Dispose has been called

#Region "Constructor"
    Public Sub New()

        ' required to initialize variables
        InitializeComponent()

        Initialize()

    End Sub
#End Region

#Region "Initialize"

    ''' <summary>
    ''' Each member becomes one tab, and its name, with underscores replaced by spaces, becomes the
    ''' tab header.
    ''' </summary>
    Friend Enum EnumGrids
        Account_Groups
        Account_Group_Assignement
    End Enum

    ''' <summary>
    ''' Returns only the public static fields, which are the enum's named constants, so the instance
    ''' field that holds an enum's value is excluded.
    ''' </summary>
    Friend Function GetGridEnumerator() As Reflection.FieldInfo()
        Return GetType(EnumGrids).GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public)
    End Function

    ''' <summary>
    ''' Returns the underlying integer, for example 0 for Account_Groups and 1 for
    ''' Account_Group_Assignement.
    ''' </summary>
    Private Function GetGridValue(AG As EnumGrids) As Integer
        Return AG
    End Function

    Private Function GetPrettyName(AG As EnumGrids) As String
        Return AG.tostring.Replace("_", " ")
    End Function


    Private Sub Initialize()

        ' Returns before clearing TabView, so without the license no tabs are built here.
        If (Not A.MasterHolder.GetMaster.Applications.LIC.IsAtLeastMax) Then Exit Sub

        Me.TabView.Items.Clear()

        Dim eg As EnumGrids
        Dim tbi As TabItem

        Dim gi As Integer

        For Each fld In Me.GetGridEnumerator

            ' Calling eg.GetType works before eg is assigned because an enum variable starts as
            ' its zero value; the case-sensitive parse matches the field name exactly.
            eg = CType([Enum].Parse(eg.GetType, fld.Name, False), EnumGrids)
            gi = GetGridValue(eg)
            tbi = New TabItem

            tbi.Header = GetPrettyName(eg)

            ' Every enum member needs a case here, because the layout and dispose methods cast
            ' each tab's content and call it.
            Select Case eg

                Case EnumGrids.Account_Group_Assignement
                    tbi.Content = New garleDor.AccountGroupRelation()

                Case EnumGrids.Account_Groups
                    tbi.Content = New garleDor.AccountWorkGroupList()
            End Select

            Me.TabView.Items.Add(tbi)

        Next

    End Sub

#End Region

#Region "SizeChanged"

    Private Sub TabView_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabView.SelectionChanged
        SizeHandler()
    End Sub

    Private Sub SizeHandler()

        Try
            ' ActualWidth and ActualHeight are 0 until the first layout pass; any exception in
            ' this method is swallowed.
            Dim w As Single = CSng(LayoutRoot.ActualWidth)
            Dim h As Single = CSng(LayoutRoot.ActualHeight)

            ' resize tabcontrol when maximized / resized
            ControlsStack.Width = w
            ControlsStack.Height = h
            Me.TabView.Width = w
            Me.TabView.Height = h

        Catch ex As Exception

        End Try


    End Sub
#End Region

#Region "Load / SaveLayout Interface"

    Public Sub LoadLayout(ByVal e As XElement) Implements ILayout.LoadLayout

        Try
            ' restore the tabindex
            Me.TabView.SelectedIndex = SuperSubBaseAbstract.LoadAttributeShared(e, "T", 0)
        Catch

        End Try

        ' load layout for all tabitems
        For Each tbi As TabItem In Me.TabView.Items
            ' Every tab receives the same element, so the child controls share one XElement for
            ' their layout.
            CType(tbi.Content, ILayout).LoadLayout(e)
        Next

    End Sub

    Public Sub SaveLayout(ByVal e As XElement) Implements ILayout.SaveLayout

        Try
            ' save the index of the selected tabitem
            SuperSubBaseAbstract.SaveAttributeShared(e, "T", Me.TabView.SelectedIndex)

        Catch ex As Exception

        End Try

        ' save layout for all tabitems
        For Each tbi As TabItem In Me.TabView.Items
            CType(tbi.Content, ILayout).SaveLayout(e)
        Next

    End Sub

#End Region

#Region "IWindowsSetup"

    Public ReadOnly Property WindowSetup As WindowsSetup Implements IWindowsSetup.WindowSetup
        Get

            ' A new settings object is built on each read.
            Return New WindowsSetup With {.Width = 500, _
                                          .Height = 500, _
                                          .MinHeight = 300, _
                                          .MinWidth = 400, _
                                          .CanResize = True, _
                                          .SavesToLayout = True}
        End Get
    End Property

#End Region

#Region "Dispose"
    ''' <summary>
    ''' The _disposed guard makes repeated calls do nothing after the first.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)

        ' if this component has already been disposed, dont do it again..
        If _disposed Then Exit Sub

        ' dispose all inner items too
        For Each ti As TabItem In Me.TabView.Items
            DirectCast(ti.Content, IDisposable).Dispose()
        Next

        Me.TabView.Items.Clear()

        ' flag this component as being disposed
        _disposed = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Resizing the control itself also refits the tab control.
    ''' </summary>
    Private Sub gsTT_Account_Manager_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventargs) Handles Me.SizeChanged
        SizeHandler()
    End Sub
End Class
