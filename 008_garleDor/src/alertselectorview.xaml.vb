''' <summary>
''' Combo box for choosing an alert target. The chosen index is saved with the layout and mapped
''' back to a target by the entry's Tag.
''' </summary>
Public NotInheritable Class AlertSelectorView : Implements Interfaces.ILayout, IDisposable

    ''' <summary>
    ''' Raised for every change of the combo's selection, including the one caused by LoadLayout
    ''' setting the index.
    ''' </summary>
    Public Event SelectionChanged()

    Private disposed As Boolean

    Public Sub New()
        InitializeComponent()
        ' The list is filled here, before any LoadLayout, so a restored index points into this
        ' same list.
        Load()
    End Sub

    Friend ReadOnly Property AlertTarget As Abstracts.AlertItemArgument
        Get

            Dim tmp = New Abstracts.AlertItemArgument
            ' With nothing selected, the returned argument keeps its default AlertTarget.
            If AlertSelector.SelectedItem Is Nothing Then Return tmp
            ' Each entry's Tag holds the number of its target (UIHelper.GetListItemByEnum).
            tmp.AlertTarget = CType(CInt(CType(AlertSelector.SelectedItem, System.Windows.Controls.ComboBoxItem).Tag), Abstracts.AlertItem.EnumAlertTarget)
            Return tmp


        End Get
    End Property

    Private Sub Load()

        AlertSelector.Items.Clear()
        AlertSelector.Items.Clear()
        Dim tmp1 As Abstracts.AlertItem.EnumAlertTarget
        ' The public static fields of an enum type are its members, and each is parsed back to a
        ' value by its name.
        For Each tmp3 In UIHelper.GetEnumerator(Abstracts.AlertItem.EnumAlertTarget.InApp.GetType)

            tmp1 = [Enum].Parse(tmp1.GetType, tmp3.Name, False)
            ' Sound is left out, so positions in the list do not equal the enum values, which is
            ' why the Tag, not the index, gives the target.
            If tmp1 <> Abstracts.AlertItem.EnumAlertTarget.Sound Then
                AlertSelector.Items.Add(UIHelper.GetListItemByEnum(tmp1))
            End If

        Next

    End Sub

    Public Sub LoadLayout(e As XElement) Implements Interfaces.ILayout.LoadLayout
        ' The saved index defaults to "0" when the attribute is absent. It names the same target
        ' only while the enum's members and the Sound exclusion stay unchanged.
        AlertSelector.SelectedIndex = Abstracts.SuperSubBaseAbstract.LoadAttributeShared(e, "SelectedAlertViewIndex", "0")
    End Sub

    Public Sub SaveLayout(e As XElement) Implements Interfaces.ILayout.SaveLayout
        Abstracts.SuperSubBaseAbstract.SaveAttributeShared(e, "SelectedAlertViewIndex", AlertSelector.SelectedIndex)
    End Sub

    Protected Overloads Sub Dispose(disposing As Boolean)

        If Not (disposed) Then

            If (disposing) Then
                'dispose managed resources
                AlertSelector.Items.Clear()
                Me.Content = Nothing

            End If
        End If
        disposed = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub AlertSelector_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles AlertSelector.SelectionChanged
        RaiseEvent SelectionChanged()
    End Sub
End Class
