' Fills a WPF combo box with option strategies from the order application each time it loads,
' keeping each configuration in its item's Tag and showing its title. A suspension flag, set while
' reloading or disposing, stops selection changes from raising OnItemSelected. At other times,
' each selection change raises it with the selected item's Tag.
Imports System.Windows.Controls
Imports garleDor.Abstracts

Partial Public NotInheritable Class OptionStrategySelector
    Implements IDisposable

    Public Event OnLoadBegin()
    Public Event OnLoadComplete()
    Public Event OnItemSelected(ByVal e As garleDor.Abstracts.OptionConfiguration)

    Private bEventsSuspended As Boolean = False

    Private bDisposed As Boolean = False

    Private Sub Combo1_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Combo1.Loaded
        LoadStratgies()
    End Sub

    Friend Sub LoadStratgies()
        ' Suspend first so that clearing and re-adding items, which can move the selection, raise
        ' no OnItemSelected.
        bEventsSuspended = True
        RaiseEvent OnLoadBegin()
        Try
            Dim items As List(Of Abstracts.OptionConfiguration) = garleDor.Core.OrderApplication.GetOptionsStrategyList

            Combo1.Items.Clear()
            For Each con In items
                Dim citem = New System.Windows.Controls.ComboBoxItem
                SetOptionConfiguration(citem, con)
                Combo1.Items.Add(citem)
            Next
        Catch
        End Try
        ' Errors from fetching or filling are swallowed above, so events resume and OnLoadComplete
        ' is raised even with a partial list.
        bEventsSuspended = False
        RaiseEvent OnLoadComplete()
    End Sub
    Private Sub Combo1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo1.SelectionChanged
        If bEventsSuspended Then Exit Sub

        RaiseEvent OnItemSelected(Combo1.SelectedItem.tag)
    End Sub

    Protected Sub Dispose(disposing As Boolean)
        If Not bDisposed Then
            If disposing Then
                bEventsSuspended = True
                Combo1.Items.Clear()
            End If
        End If
        ' bDisposed is set whatever disposing is, so later calls clear nothing.
        bDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me) 'No need ever for Finalizer
    End Sub

    Public Sub SelectFirstItem()
        If (Combo1.Items.Count > 0) Then
            ' This raises SelectionChanged, so OnItemSelected fires unless events are suspended.
            Combo1.SelectedIndex = 0
        End If
    End Sub

    Public Sub SetOptionConfiguration(e As ComboBoxItem, t As garleDor.Abstracts.OptionConfiguration)
        e.Tag = DirectCast(t, garleDor.Abstracts.SuperSubBaseAbstract).Copy
        e.Content = t.GetAutoTitleOrTitle
    End Sub

    Public Sub ReplaceOptionConfiguration(t As garleDor.Abstracts.OptionConfiguration)
        For Each e As ComboBoxItem In Combo1.Items
            Dim ef As garleDor.Abstracts.OptionConfiguration = e.Tag
            ' Only the first item with the same ItemGUID is replaced; no match changes nothing.
            If (ef.ItemGUID = t.ItemGUID) Then
                SetOptionConfiguration(e, t)
                Exit For
            End If
        Next
    End Sub
End Class
