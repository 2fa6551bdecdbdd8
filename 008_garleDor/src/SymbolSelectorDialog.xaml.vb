' A dialog for choosing a symbol-selector addin, editing that addin's input, and setting a final
' filter type and symbol-avoidance options. Init fills the addin combo and builds _SettingList,
' which holds one setting per combo item in the same order. The filter combo is filled after that.
' Each addin selection first saves the edits for the previously shown index. It then shows either
' the addin's own user control or a generic DataForm bound to that setting's input. Edits from
' either control, and filter changes, pass through StoreCurrentValues and then
' RefreshOKButtonState. _IsLoading stops values from being stored while the combos are being
' filled.
Imports System.Linq.Expressions
Imports System.Windows.Controls.Primitives
Imports System.Reflection

Public NotInheritable Class SymbolSelectorDialog
    Implements IDisposable

    Public Sub New()
        InitializeComponent()
        Me.Topmost = True
    End Sub

#Region "Factory self management of disposed state"
    ''' <summary>
    ''' Set once the controls have been disposed; ClearControls only runs on the first call with
    ''' disposing True.
    ''' </summary>
    Private _disposed As Boolean
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                ClearControls()
            End If
        End If
        _disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


    ''' <summary>
    ''' True while a combo is being repopulated, so StoreCurrentValues ignores the SelectionChanged
    ''' events raised by Clear and Add.
    ''' </summary>
    Private _IsLoading As Boolean

    Private Sub ConditionDialog_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then Me.Close()
    End Sub

    ''' <summary>
    ''' Returns the _SettingList entry at the combo's selected index. This needs a selection: with
    ''' none the index is -1 and the list indexer throws.
    ''' </summary>
    Public ReadOnly Property SymbolSelectorSetting As Abstracts.SymbolSelectorSetting
        Get
            Return _SettingList(_AddinList.SelectedIndex)
        End Get
    End Property

    ''' <summary>
    ''' Kept parallel to _AddinList.Items: entry i holds the setting edited for addin item i.
    ''' </summary>
    Private _SettingList As New List(Of Abstracts.SymbolSelectorSetting)


#Region "addin support"

    ''' <summary>
    ''' For each available selector, adds a combo item and a matching setting. Only the addin whose
    ''' UniqueGUID equals B.Addin's gets a copy of B; every other addin starts with a blank setting.
    ''' </summary>
    Private Sub LoadAddins(B As Abstracts.SymbolSelectorSetting)
        'This section links conditions to addins

        Me._IsLoading = True
        Me._AddinList.Items.Clear()
        Dim SelectorName = GetMaster.Applications.Strategy.StrategySymbolSelector
        ' Stays 0 when no GUID matches, so the first addin ends up selected.
        Dim I As Integer
        If SelectorName IsNot Nothing Then
            For Each Condition In SelectorName
                Me._AddinList.Items.Add(UIHelper.GetListItem(Condition.Title, Condition.Copy))
                If B.Addin IsNot Nothing Then
                    If B.Addin.UniqueGUID = Condition.UniqueGUID Then
                        'clucky but it works
                        'just in case 
                        I = SelectorName.IndexOf(Condition)
                        _SettingList.Add(B.Copy)
                    Else
                        _SettingList.Add(New Abstracts.SymbolSelectorSetting())
                    End If
                Else
                    _SettingList.Add(New Abstracts.SymbolSelectorSetting())
                End If
            Next
            ' Cleared before selecting, so the assignment below raises SelectionChanged in full
            ' and builds the input control for the chosen addin.
            _IsLoading = False

            ' An empty list makes Items(I) throw; the exception is swallowed and the combo is left
            ' with no selection.
            Try
                Me._AddinList.SelectedItem = CType(Me._AddinList.Items(I), ComboBoxItem)
            Catch


            End Try

        End If


    End Sub


    ''' <summary>
    ''' Lists the filter enum names in the filter combo, with underscores shown as spaces; for
    ''' example No_Filter appears as "No Filter". Each item's Tag holds the numeric enum value.
    ''' </summary>
    Private Sub LoadFilterStype(B As Abstracts.SymbolSelectorSetting)
        Dim Text As String


        Me._IsLoading = True
        Me._FinalFilterType.Items.Clear()

        [Enum].GetNames(GetType(Addin.SymbolSelectorInput.EnumFinalSymbolSelectionFilterType)).ToList().ForEach(Sub(et)
                                                                                                                  Dim M As New ComboBoxItem
                                                                                                                  Text = et
                                                                                                                  If Text <> Nothing Then
                                                                                                                      Text = Text.Replace("_", " ")
                                                                                                                  End If
                                                                                                                  M.Content = Text
                                                                                                                  Try
                                                                                                                      M.Tag = CInt([Enum].Parse(GetType(Addin.SymbolSelectorInput.EnumFinalSymbolSelectionFilterType), et, True))
                                                                                                                  Catch ex As Exception

                                                                                                                  End Try

                                                                                                                  Me._FinalFilterType.Items.Add(M)
                                                                                                              End Sub)


        Try
            If B.Input IsNot Nothing Then

                If TypeOf B.Input Is Addin.SymbolSelectorInput Then

                    ' The stored Filter value is used directly as an item position here, and
                    ' StoreCurrentValues converts the position back the same way. Item order must
                    ' therefore match the enum values.
                    Me._FinalFilterType.SelectedIndex = CType(B.Input, Addin.SymbolSelectorInput).Filter
                End If
            End If
        Catch

        End Try
        ' Falls back to the first item when the input is missing, is not a SymbolSelectorInput, or
        ' setting the index failed.
        If Me._FinalFilterType.SelectedIndex < 0 Then Me._FinalFilterType.SelectedIndex = 0

        Me._IsLoading = False



    End Sub
#End Region
    ''' <summary>
    ''' Marks the current setting as enabled and not directly applied. It copies the control values
    ''' into it before closing with DialogResult True.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Me.SymbolSelectorSetting.Enabled = True
        Me.SymbolSelectorSetting.ApplySymbolDirectly = False
        StoreCurrentValues()
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Leaves DialogResult unset and stores no edits, so the caller sees the dialog as cancelled.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.SymbolSelectorSetting.Enabled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The addin's own input control. When the addin supplies none this stays Nothing and _DataForm
    ''' is used instead.
    ''' </summary>
    Private WithEvents _InterfaceUs As Addin.SymbolSelectorUserControl

    Private WithEvents _DataForm As DataForm

    ''' <summary>
    ''' Index whose values are currently shown in the controls; -1 until the first addin is shown.
    ''' Used to save that addin's edits before switching away.
    ''' </summary>
    Private _SelectedIndex As Int32 = -1

    ''' <summary>
    ''' Copies the input from whichever control is active. Any exception, including both controls
    ''' being Nothing, returns Nothing.
    ''' </summary>
    Private Function GetInputCopy() As Addin.InputBase
        Try
            If _InterfaceUs Is Nothing Then
                Return _DataForm.DataFormItem.Copy
            Else
                Return _InterfaceUs.InputState.Copy
            End If
        Catch ex As Exception

        End Try

        'by default we return nothing
        Return Nothing
    End Function


    ''' <summary>
    ''' The previous index is saved before _SelectedIndex moves. Otherwise the edits would be
    ''' written into the newly selected entry.
    ''' </summary>
    Private Sub _AddinList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles _AddinList.SelectionChanged
        'we have to load the input
        If Me._IsLoading = False Then
            If _SelectedIndex > -1 Then
                Me.StoreCurrentValues(_SelectedIndex)
            End If
            Me._SelectedIndex = Me._AddinList.SelectedIndex
            Dim Info As Addin.AddinClassInfo = Me._AddinList.SelectedItem.tag
            If Info IsNot Nothing Then
                If Me.SymbolSelectorSetting.Input Is Nothing Then
                    Me.SymbolSelectorSetting.Input = GetMaster.Applications.Strategy.GetAddinInputObject(Info)
                Else
                    Dim tmp = GetMaster.Applications.Strategy.GetAddinInputObject(Info)
                    ' An existing input is kept only if its mapped type name matches the one this
                    ' addin produces. This keeps earlier edits when the same addin is reselected.
                    If tmp.MappedAssemblyReferenceTypeName <> Me.SymbolSelectorSetting.Input.MappedAssemblyReferenceTypeName Then
                        'We got a new Input
                        Me.SymbolSelectorSetting.Input = GetMaster.Applications.Strategy.GetAddinInputObject(Info)
                    End If

                End If


                If Me.SymbolSelectorSetting.Input IsNot Nothing Then Me.SymbolSelectorSetting.Input.garleDor = GetMaster.Applications.Strategy.garleDorAddInConnection
                Me.SymbolSelectorSetting.Addin = Info.Copy

                ' Disposes and removes the old input control before the new one is added, so only
                ' one child exists in INputControl.
                ClearControls()

                Dim AddinTmp As Addin.SymbolSelectorBase = GetMaster.Applications.Strategy.LoadAddin(Info)

                _InterfaceUs = AddinTmp.GetSymbolSelectorUserControl

                ' Hidden rather than Collapsed keeps the panels' space in the layout when an addin
                ' lacks the feature.
                Me.PanelSymbolFilter.Visibility = If(AddinTmp.SupportsFinalFilter, Visibility.Visible, Visibility.Hidden)
                Me.PanelSymbolAvoidance.Visibility = If(AddinTmp.SupportsSymbolAvoidance, Visibility.Visible, Visibility.Hidden)

                ' Without a custom control, a DataForm built from the input's public properties is
                ' used; _DataForm_OnBeforeAdd filters which properties appear.
                If _InterfaceUs Is Nothing Then

                    _DataForm = New DataForm
                    _DataForm.MinWidth = 400
                    _DataForm.AutoCommit = True
                    _DataForm.ValidatePropertyBeforeAdding = True
                    _DataForm.LoadAnyPublicProperty = True
                    Me.INputControl.Children.Add(_DataForm)
                    _DataForm.DataFormItem = Me.SymbolSelectorSetting.Input

                Else
                    Me.INputControl.Children.Add(_InterfaceUs)

                    _InterfaceUs.InputState = Me.SymbolSelectorSetting.Input


                End If


                'flags to show the final filter and the avoidance settings and the command
                'to modifly the final selector
                'we could have more filters

                Me.RefreshFinalFilterState()

                Me.RefreshOKButtonState()

            End If

        End If

    End Sub


    ''' <summary>
    ''' LoadAddins must run first, because its selection builds the input control. The avoidance
    ''' checkboxes are then set from the passed setting e, not from the per-addin entry.
    ''' </summary>
    Public Sub Init(e As Abstracts.SymbolSelectorSetting)
        'we need to load the SymbolSelectorSetting and the addin
        LoadAddins(e)
        LoadFilterStype(e)
        Me.AvoidOrderPendingWithSameSymbol.IsChecked = e.AvoidOrderPendingWithSameSymbol
        Me.AvoidOrderPositionsWithSameSymbol.IsChecked = e.AvoidOrderPositionsWithSameSymbol
        Me.AvoidOrdersInQueueWithSameSymbol.IsChecked = e.AvoidOrdersInQueueWithSameSymbol
        Me.RefreshOKButtonState()

    End Sub

    Private Sub Dialog_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then Me.Close()
    End Sub


    ''' <summary>
    ''' Disposes the first child of INputControl and then the two control fields if they are
    ''' disposable, before removing all children.
    ''' </summary>
    Private Sub ClearControls()

        'we have to dispose controls
        If INputControl.Children.Count > 0 AndAlso TypeOf INputControl.Children(0) Is IDisposable Then

            CType(INputControl.Children(0), IDisposable).Dispose()


        End If

        If _InterfaceUs IsNot Nothing AndAlso TypeOf _InterfaceUs Is IDisposable Then
            CType(_InterfaceUs, IDisposable).Dispose()
            _InterfaceUs = Nothing
        End If

        If _DataForm IsNot Nothing AndAlso TypeOf _DataForm Is IDisposable Then

            CType(_DataForm, IDisposable).Dispose()
            _DataForm = Nothing

        End If


        Me.INputControl.Children.Clear()

    End Sub


    ''' <summary>
    ''' Closes as accepted but marks the current setting disabled; no control values are stored.
    ''' </summary>
    Private Sub btnDontUse_Click(sender As Object, e As RoutedEventArgs) Handles btnDontUse.Click
        Me.SymbolSelectorSetting.Enabled = False
        Me.DialogResult = True
        Me.Close()
    End Sub


    Private Sub StoreCurrentValues()
        Me.StoreCurrentValues(Me._AddinList.SelectedIndex)
    End Sub
    ''' <summary>
    ''' Overwrites the entry at Index with a copy of the control's input and the checkbox states.
    ''' The filter is then written into that copied input, so the filter choice lives inside the
    ''' stored Input.
    ''' </summary>
    Private Sub StoreCurrentValues(Index As Integer)
        If _IsLoading Then Return
        Me._SettingList(Index).Input = Me.GetInputCopy

        Me._SettingList(Index).AvoidOrderPendingWithSameSymbol = Me.AvoidOrderPendingWithSameSymbol.IsChecked
        Me._SettingList(Index).AvoidOrderPositionsWithSameSymbol = Me.AvoidOrderPositionsWithSameSymbol.IsChecked
        Me._SettingList(Index).AvoidOrdersInQueueWithSameSymbol = Me.AvoidOrdersInQueueWithSameSymbol.IsChecked
        CType(Me._SettingList(Index).Input, Addin.SymbolSelectorInput).Filter = CType(Me._FinalFilterType.SelectedIndex, Addin.SymbolSelectorInput.EnumFinalSymbolSelectionFilterType)

    End Sub

    ''' <summary>
    ''' Filter changes are saved immediately, then the checkbox visibility and OK state are
    ''' recalculated.
    ''' </summary>
    Private Sub _FinalFilterType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles _FinalFilterType.SelectionChanged
        Me.StoreCurrentValues()
        Me.RefreshFinalFilterState()
        Me.RefreshOKButtonState()
    End Sub

    ''' <summary>
    ''' When No_Filter is selected, the three avoidance checkboxes are collapsed. The direct-set
    ''' button appears only when an addin is selected and its loaded instance implements
    ''' ICanSetSymbolSelectorDirectly.
    ''' </summary>
    Private Sub RefreshFinalFilterState()

        Dim Visiblity = If(CType(_FinalFilterType.SelectedIndex, Addin.SymbolSelectorInput.EnumFinalSymbolSelectionFilterType) = Addin.SymbolSelectorInput.EnumFinalSymbolSelectionFilterType.No_Filter, Visibility.Collapsed, Visibility.Visible)

        Me.AvoidOrderPendingWithSameSymbol.Visibility = Visiblity
        Me.AvoidOrderPositionsWithSameSymbol.Visibility = Visiblity
        Me.AvoidOrdersInQueueWithSameSymbol.Visibility = Visiblity
        If Me._AddinList.SelectedIndex < 0 Then
            Me.btnOKSetDirectly.Visibility = Visibility.Collapsed
            Return
        End If
        ' Loads the addin from the stored entry's Addin info, which the selection handler sets to
        ' a copy of the combo item's info.
        Dim AddinTmp As Addin.SymbolSelectorBase = GetMaster.Applications.Strategy.LoadAddin(_SettingList(Me._AddinList.SelectedIndex).Addin)

        Try
            ' we should load without param
            If TypeOf AddinTmp Is Interfaces.ICanSetSymbolSelectorDirectly Then
                Me.btnOKSetDirectly.Visibility = Visibility.Visible
            Else
                Me.btnOKSetDirectly.Visibility = Visibility.Collapsed
            End If
        Catch
            Me.btnOKSetDirectly.Visibility = Visibility.Collapsed
        End Try

    End Sub

    ''' <summary>
    ''' OK is enabled only when the selected entry has an Input whose IsValid is true. Otherwise
    ''' lblErrors shows the first error's Problem, or the default prompt.
    ''' </summary>
    Private Sub RefreshOKButtonState()

        Try
            Me.lblErrors.Content = "Check form and complete form."
            If _AddinList.SelectedIndex > -1 Then
                If Me._SettingList(Me._AddinList.SelectedIndex).Input IsNot Nothing Then
                    If Me._SettingList(Me._AddinList.SelectedIndex).Input.IsValid Then
                        Me.btnOK.IsEnabled = True
                    Else
                        Me.lblErrors.Content = Me._SettingList(Me._AddinList.SelectedIndex).Input.Errors.First.Problem
                        Me.btnOK.IsEnabled = False
                    End If
                Else
                    Me.btnOK.IsEnabled = False


                End If
            Else
                Me.btnOK.IsEnabled = False

            End If
        Catch ex As Exception
            Me.btnOK.IsEnabled = False
            Me.stackErrors.Visibility = Visibility.Visible
        End Try
        ' Runs after the Try as well, so the error panel is visible exactly when OK is disabled,
        ' whatever the Catch set.
        Me.stackErrors.Visibility = If(Me.btnOK.IsEnabled = False, Visibility.Visible, Visibility.Hidden)
    End Sub

    ''' <summary>
    ''' Custom-control edits are copied into the stored setting and revalidated on each change.
    ''' </summary>
    Private Sub _InterfaceUs_OnFormChange() Handles _InterfaceUs.OnFormChange
        'alter setting value
        Me.StoreCurrentValues()

        Me.RefreshOKButtonState()
    End Sub

    ''' <summary>
    ''' The DataForm path does the same as the custom control: it stores and then revalidates.
    ''' </summary>
    Private Sub _DataForm_DataChanged(sender As Object) Handles _DataForm.DataChanged
        Me.StoreCurrentValues()
        Me.RefreshOKButtonState()

    End Sub

    ''' <summary>
    ''' Runs the addin's GetData on the current input at once; tmp is declared Object, so the call
    ''' is late bound. There are three outcomes. No errors and no data keeps the dialog open. An
    ''' error shows the first Problem and clears ApplySymbolDirectly. Otherwise the first data item
    ''' becomes DirectQuote.
    ''' </summary>
    Private Sub btnOKSetDirectly_Click(sender As Object, e As RoutedEventArgs) Handles btnOKSetDirectly.Click
        Dim tmp As Object = CType(GetMaster.Applications.Strategy.LoadAddin(_SettingList(Me._AddinList.SelectedIndex).Addin), Addin.SymbolSelectorBase)

        GetMaster.Applications.Strategy.LoadGarleDorAddinConnection(Me.SymbolSelectorSetting.Input, Nothing)
        Dim Result = tmp.GetData(Me.SymbolSelectorSetting.Input)


        Dim Output As Addin.SymbolSelectorOutput = Result
        If Not Output.Errors.HasErrors AndAlso Output.Data.Count = 0 Then
            MessageBox.Show("No symbol was set...please try again.")
            Return
        Else
            If Output.Errors.HasErrors Then
                MessageBox.Show(Output.Errors(0).Problem & " : Please try again.")
                Me.SymbolSelectorSetting.ApplySymbolDirectly = False
                Return
            Else
                Me.SymbolSelectorSetting.DirectQuote = New Abstracts.Quote(Output.Data(0))
                Me.SymbolSelectorSetting.ApplySymbolDirectly = True
                Me.SymbolSelectorSetting.Enabled = True

                ' Options are shown by their description, and other quotes by their symbol.
                Dim t = If(Me.SymbolSelectorSetting.DirectQuote.IsOption(), Me.SymbolSelectorSetting.DirectQuote.symbolDesc, Me.SymbolSelectorSetting.DirectQuote.symbol)
                'send OK message
                Dim R = MessageBox.Show("Symbol Set!!!. " & t, "", MessageBoxButton.OKCancel)
                ' Cancel keeps the dialog open, but DirectQuote, ApplySymbolDirectly and Enabled
                ' have already been set on the current setting.
                If R = MessageBoxResult.Cancel Then Return
                StoreCurrentValues()
                Me.DialogResult = True
                Me.Close()

            End If

        End If

    End Sub

    ''' <summary>
    ''' A property is left out of the DataForm if it carries any of the three attributes (inherited
    ''' ones included) or if its type is named Color or Pen. Each later check only runs while canAdd
    ''' is still true.
    ''' </summary>
    Private Sub _DataForm_OnBeforeAdd(ByVal sender As Object, ByVal pi As System.Reflection.PropertyInfo, ByRef canAdd As Boolean) Handles _DataForm.OnBeforeAdd
        'we can hide this property in form
        canAdd = True
        canAdd = Attribute.IsDefined(pi, GetType(Attributes.HidesAtChartConfigurationAttribute), True) = False
        canAdd = If(canAdd = True, Attribute.IsDefined(pi, GetType(Attributes.ReservedHiddenUntilShownAttribute), True) = False, False)

        If pi.PropertyType.Name = "Color" OrElse pi.PropertyType.Name = "Pen" Then
            canAdd = False
        End If
        canAdd = If(canAdd = True, Attribute.IsDefined(pi, GetType(Attributes.StrategyWeightingPropertyAttribute), True) = False, False)
    End Sub
End Class
