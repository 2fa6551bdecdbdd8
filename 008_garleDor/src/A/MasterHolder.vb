' Holds shared application-wide objects, and finds the main UI by casting the main window's
' content to a Grid and taking its first child as MainUI.
Imports garleDor
Imports System.Windows.Controls

Namespace Global.A
Friend Class MasterHolder

    Friend Shared GetMaster As New garleDor.Core.MasterApplication
    Friend Shared HTMLLink As New garleDor.HyperLankEx
    Public Shared Function GetMainUI() As garleDor.MainUI
        Return DirectCast(DirectCast(System.Windows.Application.Current.MainWindow.Content, Grid).Children(0), garleDor.MainUI)
    End Function

End Class
End Namespace
