' A dialog that lists accounts as check boxes, all ticked at first, and on OK trims the supplied
' list down to the ticked ones. Setting SelectedAccounts builds one check box per account, tagged
' with its ItemGUID. Toggle inverts every box. OK removes each account whose box is unticked from
' that same list, while Cancel leaves the list as it was. Because the list is changed in place, a
' caller holding the same list object sees the result.
Imports System.Windows
Imports System.Windows.Controls

Partial Public NotInheritable Class PracticeOrderAccountSelection


    Public Sub New()
        InitializeComponent()
    End Sub

    Private Property _SelectedAccounts() As List(Of abstracts.Account)
    Public Property SelectedAccounts() As List(Of abstracts.Account)
        Get
            Return _SelectedAccounts
        End Get
        Set(ByVal value As List(Of abstracts.Account))
            _SelectedAccounts = value
            LoadAccounts()
        End Set
    End Property

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOK.Click
        CloseWithResult(sender)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        CloseWithResult(sender)
    End Sub


    Private Sub CloseWithResult(ByVal sender As Object)
        ' DialogResult is True only when the OK button sent the click, and setting it ends
        ' ShowDialog with that value.
        DialogResult = (sender Is btnOK)
        If DialogResult Then
            RemoveUncheckedAccounts()
        End If
        Close()
    End Sub

    Private Sub RemoveUncheckedAccounts()
        Dim chk As CheckBox
        For Each i In Controls.Children
            If TypeOf i Is CheckBox Then
                chk = CType(i, CheckBox)
                If Not chk.IsChecked Then
                    ' Removes every account whose ItemGUID equals the unticked box's tag, so
                    ' duplicate entries for one account all go.
                    _SelectedAccounts.RemoveAll(Function(aa) aa.ItemGUID = chk.Tag)
                End If
            End If
        Next
    End Sub

    Private Sub LoadAccounts()
        Dim ctrl As CheckBox
        Controls.Orientation = Orientation.Vertical
        Controls.HorizontalAlignment = Windows.HorizontalAlignment.Center
        For Each acc In _SelectedAccounts
            ctrl = New CheckBox
            ctrl.Tag = acc.ItemGUID
            ctrl.Content = acc.DisplayName
            ctrl.IsChecked = True
            Controls.Children.Add(ctrl)
        Next
    End Sub

    Private Sub btnToggle_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnToggle.Click
        For Each chk In Controls.Children
            If TypeOf chk Is CheckBox Then
                With CType(chk, CheckBox)
                    .IsChecked = Not .IsChecked
                End With
            End If
        Next
    End Sub
End Class
