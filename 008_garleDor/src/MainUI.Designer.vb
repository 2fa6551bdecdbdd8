Imports System.Windows.Controls

Partial NotInheritable Class MainUI
    Inherits System.Windows.Controls.UserControl

    Private Const UserControlHeight As Integer = 126
    Private _Grid_Container As New System.Windows.Controls.Grid
    Private _Grid_HeaderNotify As New Grid
    Private _Grid_HeaderUI As New Grid
    Private _Grid_WorkspaceUI As New Grid
    Private _Grid_UserAlertUI As New Grid
    Private _Grid_UI As New Grid
    Private _Grid_SectionUI As New Grid
    Private _Grid_Tooltip As New Grid

End Class
