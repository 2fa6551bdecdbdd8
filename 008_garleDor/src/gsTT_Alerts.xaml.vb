Imports garleDor.Abstracts
Imports garleDor.Interfaces

''' <summary>
''' Tool host of AlertWorkspace (UIApplication.EnumTools.Alerts): MarketToolsWorkspace creates it by
''' name and puts it into a gsWindow. The list holds the program's alerts; the chosen one is edited
''' in the workspace, and the alerts are stored again after each change.
''' </summary>
Partial Public NotInheritable Class gsTT_Alerts
    Inherits UserControl
    Implements IWindowsSetup, ISubscribe, IDisposable

    Public Property ItemGUID As String = Guid.NewGuid.ToString Implements ISubscribe.ItemGUID

    Public Sub New()
        InitializeComponent()
        ListAlerts.ItemsSource = MasterHolder.GetMaster.Applications.Alerts.Items
    End Sub

    Public ReadOnly Property WindowSetup As Abstracts.WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            Return New Abstracts.WindowsSetup With {.Width = 500, .Height = 400, .MinWidth = 200, .MinHeight = 150, .CanResize = True, .SavesToLayout = True, .Title = "Alerts"}
        End Get
    End Property

    ''' <summary>The workspace first writes its conditions back to the alert it leaves, so the store is written after it.</summary>
    Private Sub ListAlerts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListAlerts.SelectionChanged
        AlertWorkspace1.SetDataContext(TryCast(ListAlerts.SelectedItem, AlertItem))
        MasterHolder.GetMaster.Applications.Alerts.SaveItems()
    End Sub

    Private Sub btnAddAlert_Click(sender As Object, e As RoutedEventArgs) Handles btnAddAlert.Click
        Dim a As New AlertItem With {.Title = "New Alert"}
        MasterHolder.GetMaster.Applications.Alerts.Items.Add(a)
        ListAlerts.SelectedItem = a
    End Sub

    Private Sub btnRemoveAlert_Click(sender As Object, e As RoutedEventArgs) Handles btnRemoveAlert.Click
        Dim a = TryCast(ListAlerts.SelectedItem, AlertItem)
        If a Is Nothing Then Exit Sub
        ListAlerts.SelectedItem = Nothing
        MasterHolder.GetMaster.Applications.Alerts.RemoveAlert(a)
        MasterHolder.GetMaster.Applications.Alerts.SaveItems()
    End Sub

    Private Sub AlertWorkspace1_OnItemSettingChange() Handles AlertWorkspace1.OnItemSettingChange
        MasterHolder.GetMaster.Applications.Alerts.SaveItems()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AlertWorkspace1.SetDataContext(Nothing)
        MasterHolder.GetMaster.Applications.Alerts.SaveItems()
        AlertWorkspace1.Dispose()
    End Sub
End Class
