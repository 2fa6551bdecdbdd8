' User control with two buttons that raise parameterless events: Cancel raises OnClose and OK
' raises OnSave, so the host window decides what closing or saving means.
Imports System.Windows
Imports System.Windows.Controls

Partial Public NotInheritable Class DialogButtons : Inherits UserControl

    Public Delegate Sub OnCloseEventHandler()
    Public Event OnClose As OnCloseEventHandler

    Public Delegate Sub OnSaveEventHandler()
    Public Event OnSave As OnSaveEventHandler

    Public Sub New()

        InitializeComponent()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        RaiseEvent OnClose()

    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOK.Click
        RaiseEvent OnSave()

    End Sub

End Class
