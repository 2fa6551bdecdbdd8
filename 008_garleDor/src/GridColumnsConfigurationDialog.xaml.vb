' Modal column manager for a DataGrid. Show copies the grid's frozen column count and columns,
' together with the member and display data of the given abstract, into an ItemInOrOutManager that
' shows Hidden and Shown lists. It then shows the window modally, and only an OK close makes it
' ask the manager to save. The manager's commit event is passed on to the IColumnConfigure given
' to Show, so that object applies the result. Escape and Cancel close the window without saving.
Imports System.Windows
Imports System.Windows.Controls
Imports garleDor.Abstracts
Imports System.Windows.Input
Partial Public NotInheritable Class GridColumnsConfigurationDialog : Inherits Window : Implements IDisposable

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' The stack panel is attached to the layout once, here; Show later places the manager
        ' inside it.
        LayoutRoot.Children.Add(sp)
    End Sub

    Private WithEvents columnConfigure As IColumnConfigure
    Private WithEvents c As New ItemInOrOutManager
    Private sp As New StackPanel

#Region "Events"

    Private Sub Dialog_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Escape Then : Me.Close()

        End If
    End Sub

#End Region

    Friend Overloads Sub Show(ByVal g As DataGrid, ByVal q As BaseAbstract, ByVal icc As IColumnConfigure)
        columnConfigure = icc

        Me.Title = "Column Manager"
        Me.Width = 400
        Me.Height = 300
        Me.Topmost = True
        sp.Width = 400
        sp.Height = 300

        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize
        With c
            .FrozenColumnCount = g.FrozenColumnCount
            .List1Label.Content = "Hidden"
            .List2Label.Content = "Shown"
            .Margin = New Thickness(0, 10, 0, 20)
            ' CType throws an InvalidCastException if q is not a SuperSubBaseAbstract, and the
            ' dialog is never shown.
            .LoadColumns(CType(q, SuperSubBaseAbstract).GetMembersAndDisplay, g.Columns)
        End With

        sp.Children.Add(c)

        ' ShowDialog returns a nullable Boolean, and only btnOK sets it to True; Escape or Cancel
        ' leave it False, so nothing is saved.
        If Me.ShowDialog() Then
            c.SaveCommitChanges()
        End If

    End Sub

    ''' <summary>
    ''' columnConfigure is set in Show before any commit can be raised.
    ''' </summary>
    Private Sub c_OnSourceChangeCommit(ByVal manager As ItemInOrOutManager) Handles c.OnSourceChangeCommit
        columnConfigure.OnColumnConfigureCommit(manager)

    End Sub

    Protected Sub Dispose(disposing As Boolean)

        If Not Me.IsDisposed Then
            If disposing Then
                ' Code to dispose the managed resource of the class

            End If
            ' Code to dispose the un-managed resource of the class

        End If
        Me.IsDisposed = True
    End Sub

    Private IsDisposed As Boolean
    ' Public implementation of Dispose pattern callable by consumers.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOK.Click
        ' True here is what makes Show call SaveCommitChanges after ShowDialog returns.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub


End Class
