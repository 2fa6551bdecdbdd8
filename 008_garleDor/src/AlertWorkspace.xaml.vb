' Hosts an alert editor that shows an instruction panel while no alert item is set, and otherwise
' a scrolling accordion holding an advanced condition form and a settings panel. SetDataContext
' switches the edited item, loads its conditions into the form and hands the item to the settings
' panel. Whenever the form saves or changes, its root condition is copied back into the current
' item as a ShowAlert condition. Any property change on the item is re-raised as
' OnItemSettingChange. Size handlers tie the panels' widths to the layout root.
Imports System.Reactive.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports garleDor.Abstracts
Imports garleDor.Core


Public NotInheritable Class AlertWorkspace
    Inherits UserControl
    Implements IDisposable

    Private WithEvents MarketConditionForm As ConditionForm_Advanced

    ''' <summary>
    ''' Starts as an empty item so the flush done by SetDataContext(Nothing) during setup has a
    ''' target; because it is WithEvents, reassigning it moves the PropertyChanged handler to the
    ''' new item.
    ''' </summary>
    Private WithEvents _AlertItem As AlertItem = New AlertItem
    Private WithEvents AlertSettings1 As AlertSettings = New AlertSettings

    Public Event OnItemSettingChange()


    Public Sub New()
        InitializeComponent()
        Me.SetupComponents()
    End Sub


    Private Sub _AlertItem_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _AlertItem.PropertyChanged
        RaiseEvent OnItemSettingChange()
    End Sub


    Private Sub _ConditionForm_BaseActionEvent() Handles MarketConditionForm.OnSave, MarketConditionForm.OnConditionChanged
        Try
            ' Any exception while copying is swallowed, so a failed copy never escapes the save or
            ' change event.
            Me._AlertItem.MarketConditions.CopyFrom(Me.MarketConditionForm.RootCondition)
            Me._AlertItem.MarketConditions.ActionType = MarketCondition.EnumActionTypes.ShowAlert
        Catch : End Try
    End Sub


    Private Sub SetupComponents()

        Me.MarketConditionForm = New ConditionForm_Advanced
        Me.MarketConditionForm.SupportsConditionFromOrderQuote = False
        Me.MarketConditionForm.MinHeight = 400

        Me.StackMarketConditions.Children.Add(Me.MarketConditionForm)
        Me.StackSettings.Children.Add(Me.AlertSettings1)

        Me.Accordion1.MinWidth = 400
        ' Passing Nothing shows the instruction panel and hides the editor until an item is
        ' supplied.
        Me.SetDataContext(Nothing)
        Me.AccSettings.IsSelected = True
        Me.AccMarketConditions.IsSelected = True

    End Sub

    Private Sub AccMarketConditions_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles AccMarketConditions.SizeChanged
        ' Example: an accordion width of 500 with a left margin of 10 gives 500 - (10 + 32) = 458.
        Me.MarketConditionForm.Width = Me.AccMarketConditions.ActualWidth - (Me.MarketConditionForm.Margin.Left + 32)
    End Sub

    Private Sub RobotWorkspaceConfigurationView_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles MyBase.SizeChanged
        Try
            Me.ScrollViewer1.Width = Me.LayoutRoot.ActualWidth
            ' Abs keeps the width non-negative when the root is narrower than 34, so a width of 20
            ' gives 14.
            Me.Accordion1.Width = Math.Abs(Me.LayoutRoot.ActualWidth - 34)
            Me.StackPanelInstruction.Width = Me.LayoutRoot.ActualWidth
            Me.StackPanelInstruction.Height = Me.LayoutRoot.ActualHeight
            ' Pushes the instruction label down by half the panel height.
            Me.InstructionLabel.Margin = New Thickness(0, Me.StackPanelInstruction.Height / 2, 0, 0)
        Catch : End Try
    End Sub


    Private Sub BindEvents(ByVal mc As MarketCondition)
        Me._ConditionForm_BaseActionEvent()
    End Sub

    Friend Sub SetDataContext(ByVal e As AlertItem)

        Me.StackPanelInstruction.Visibility = UIHelper.ToVisibilityCollasped(e Is Nothing)
        Me.ScrollViewer1.Visibility = UIHelper.ToVisibilityCollasped(e IsNot Nothing)
        ' Flushes the form's condition into the outgoing item before the switch, so its edits are
        ' kept even when e is Nothing.
        Me._ConditionForm_BaseActionEvent()

        If e Is Nothing Then Return
        ' Selecting the item that is already being edited does nothing, so the form is not
        ' reloaded over it.
        If Me._AlertItem IsNot Nothing AndAlso e.ItemGUID = Me._AlertItem.ItemGUID Then Return
        Me.DataContext = e
        Me.MarketConditionForm.LoadConditionAsRoot(e.MarketConditions)
        Me.AlertSettings1.SetDataContext(e)
        Me._AlertItem = e
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.MarketConditionForm.Dispose()
                Me.MarketConditionForm = Nothing
                Me.DataContext = Nothing
                Me._AlertItem = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic added this code to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
