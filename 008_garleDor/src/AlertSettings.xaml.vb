' Shows one AlertItem at a time in DataForm1 by keeping a single-element collection bound as the
' form's items source. SetDataContext cancels any pending edit, replaces the collection's content
' with the given item and moves the form to index 0. A binding validation error also cancels the
' edit. Dispose clears the collection and the bindings.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports garleDor.Abstracts
Imports garleDor.Core.ionWeb
Imports System.Windows.Media.Animation

Public NotInheritable Class AlertSettings
    Implements IDisposable
    Private WithEvents _AlertItem As New AlertItem
    Dim Items As New ObservableCollection(Of AlertItem)
    Dim disposedValue As Boolean
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataForm1.ItemsSource = Items

    End Sub

    ''' <summary>
    ''' Any edit on the previous item is cancelled rather than committed before the swap, so its
    ''' unsaved changes are discarded; afterwards Items holds exactly one element.
    ''' </summary>
    Friend Sub SetDataContext(g As AlertItem)
        If Items.Count > 0 Then
            EndEdit(DataForm1)
        End If
        Items.Clear()
        _AlertItem = g
        Items.Add(_AlertItem)
        DataForm1.DataFormItem = Items(0)
        DataForm1.Visibility = UIHelper.ToVisibilityCollasped(True)
        ' Exceptions from setting the index are swallowed so the swap still completes.
        Try
            DataForm1.CurrentIndex = 0
        Catch
        End Try

    End Sub
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Items.Clear()
                DataForm1.ItemsSource = Nothing
                _AlertItem = Nothing
                DataContext = Nothing
                Items = Nothing
            End If

        End If
        ' Set even when disposing is False, so later calls do nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' An invalid bound value cancels the whole current edit.
    ''' </summary>
    Private Sub DataForm1_BindingValidationError(sender As Object, e As ValidationErrorEventArgs) Handles DataForm1.BindingValidationError
        EndEdit(sender)
    End Sub

    Private Sub EndEdit(A As DataForm)
        A.CancelEdit()
    End Sub

    Private Sub ButtonDefaultSettings_Click(sender As Object, e As RoutedEventArgs) Handles ButtonDefaultSettings.Click
    End Sub

End Class
