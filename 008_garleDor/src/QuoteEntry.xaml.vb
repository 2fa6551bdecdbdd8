' A WPF user control for entering a ticker symbol and raising events with the result. Typed text
' is sent when Enter is pressed in the box or Button1 is clicked. SendInput then wraps the text in
' a Quote marked pending approval and raises OnSymbolChange. Two visibility flags drive
' ConfigureControlSelector, which decides which lookup button and menu items appear. Those lookup
' controls open modal dialogs whose results come back through the Quote property or the
' selector-setting events. On Loaded, the options lookup flag can be set automatically from the
' primary provider.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Interop

Partial Public NotInheritable Class QuoteEntry
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

    Public Event OnSymbolChange(ByVal q As garleDor.Abstracts.Quote)
    Public Event OnRemoveButtonClicked()
    Public Event AfterShowSymbolLookUpAutoSet()
    Public Event OnSymbolSelectorSettingChanged(ByVal e As garleDor.Abstracts.SymbolSelectorSetting)
    ''' <summary>
    ''' Raised with a freshly created setting before the dialog is initialised, so handlers can fill
    ''' it in first.
    ''' </summary>
    Public Event OnBeforeSymbolSelectorSettingConfigure(ByVal e As garleDor.Abstracts.SymbolSelectorSetting)


    Private _Quote As garleDor.Abstracts.Quote
    ''' <summary>
    ''' Both flags start Collapsed, so both lookup paths stay off until a setter or the Loaded
    ''' handler turns them on.
    ''' </summary>
    Private _ShowMulitpleSymbolSelector As Visibility = Visibility.Collapsed
    Private _ShowOptionsSymbolLookUp As Visibility = Visibility.Collapsed
    Property Quote() As garleDor.Abstracts.Quote
        Get
            Return _Quote
        End Get
        Set(ByVal value As garleDor.Abstracts.Quote)
            _Quote = value
            ' Raised on every assignment, even if the value is the same or Nothing.
            RaiseEvent OnSymbolChange(_Quote)
        End Set
    End Property

    Property ShowMulitpleSymbolSelector() As Visibility
        Get
            Return _ShowMulitpleSymbolSelector
        End Get
        Set(ByVal value As Visibility)
            _ShowMulitpleSymbolSelector = value
            ' Every assignment recomputes the whole lookup-control layout from both flags
            ' together.
            ConfigureControlSelector()
        End Set
    End Property
    Property ShowOptionsSymbolLookUp() As Visibility
        Get
            Return _ShowOptionsSymbolLookUp
        End Get
        Set(ByVal value As Visibility)
            _ShowOptionsSymbolLookUp = value
            ConfigureControlSelector()
        End Set
    End Property

    Public Property InputBoxWidth() As Double
        Get
            Return Me.TextBox1.Width
        End Get
        Set(ByVal value As Double)
            Me.TextBox1.Width = value
        End Set
    End Property
    Public Property InputEnabled() As Boolean
        Get
            Return Me.TextBox1.IsEnabled
        End Get
        Set(ByVal value As Boolean)
            Me.TextBox1.IsEnabled = value
        End Set
    End Property
    Public Property ShowInputBox() As Visibility
        Get
            Return Me.TextBox1.Visibility
        End Get
        Set(ByVal value As Visibility)
            Me.TextBox1.Visibility = value
        End Set
    End Property
    Public Property ShowRemoveButton() As Visibility
        Get
            Return Me.btnRemove.Visibility
        End Get
        Set(ByVal value As Visibility)
            Me.btnRemove.Visibility = value
        End Set
    End Property
    ''' <summary>
    ''' When True, the text box is emptied after each submitted quote.
    ''' </summary>
    Public Property ClearSymbolEntryOnKeyEnter As Boolean = True
    Public Property AddButton() As Visibility

        Get
            Return Me.Button1.Visibility
        End Get


        Set(ByVal value As Visibility)
            Me.Button1.Visibility = value
        End Set
    End Property

    Public Property LabelText() As String
        Get
            Return CStr(Me.Label1.Content)
        End Get


        Set(ByVal value As String)
            Me.Label1.Content = value
        End Set
    End Property


    Public Property ShowLabel() As Visibility
        Get
            Return Me.Label1.Visibility
        End Get


        Set(ByVal value As Visibility)
            Me.Label1.Visibility = value
        End Set
    End Property

    Public Property SymbolInputVisibility() As Visibility
        Get
            Return Me.SymbolGroup.Visibility
        End Get


        Set(ByVal value As Visibility)
            Me.SymbolGroup.Visibility = value
        End Set
    End Property



    ''' <summary>
    ''' Queued through Dispatcher.BeginInvoke, so the text is read when the queued call runs rather
    ''' than when Enter or the click happened. For example, typing "ABC" gives Quote("ABC") with
    ''' PendingApproval True, raises OnSymbolChange, then clears the box. Empty text still produces
    ''' a Quote, because the text is not checked first.
    ''' </summary>
    Private Sub SendInput()
        Me.Dispatcher.BeginInvoke(Sub()
                                      _Quote = New garleDor.Abstracts.Quote(TextBox1.Text)
                                      _Quote.PendingApproval = True
                                      RaiseEvent OnSymbolChange(_Quote)
                                      If ClearSymbolEntryOnKeyEnter Then
                                          TextBox1.Text = ""
                                      End If
                                  End Sub)
    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        SendInput()
    End Sub

    Private Sub btnProductLookUp_Click(sender As Object, e As RoutedEventArgs) Handles btnProductLookUp.Click

        ' With the multiple selector enabled, the button opens its context menu anchored to
        ' itself, and the menu items are refreshed first. Otherwise, for example when only options
        ' lookup is Visible, it goes straight to the options dialog.
        If ShowMulitpleSymbolSelector = Visibility.Visible Then
            mnuShowMulitpleSymobolSelector.Visibility = ShowMulitpleSymbolSelector
            mnuShowMulitpleSymobolSelector.IsEnabled = mnuShowMulitpleSymobolSelector.Visibility = Visibility.Visible
            ' Hidden rather than Collapsed keeps the menu item's space in the menu layout.
            mnuShowOptionsSelector.Visibility = If(_ShowOptionsSymbolLookUp = Visibility.Visible, Visibility.Visible, Visibility.Hidden)


            ' The context menu comes from the markup. If none is attached, the click does nothing
            ' on this path.
            If btnProductLookUp.ContextMenu IsNot Nothing Then
                btnProductLookUp.ContextMenu.PlacementTarget = btnProductLookUp
                btnProductLookUp.ContextMenu.IsOpen = True
            End If
        Else
            ShowOptionsSelectorDialog()
        End If

    End Sub

    Private disposed As Boolean = False

    Protected Sub Dispose(ByVal disposing As Boolean)
        ' Check to see If Dispose has already been called.
        If Not Me.disposed Then
            If disposing Then
            End If
        End If
        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Prevent Finalize from being called.
        System.GC.SuppressFinalize(Me)
    End Sub

    Public Property AutoSetupSymbolLookUp As Boolean = True


    ''' <summary>
    ''' WPF can raise Loaded more than once, for instance after the control is re-parented, so the
    ''' automatic setup may run again.
    ''' </summary>
    Private Sub QuoteEntry_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Skips in the designer, where MasterHolder.GetMaster is not reached.
        If DesignerProperties.GetIsInDesignMode(Me) Then
            Return
        End If

        If AutoSetupSymbolLookUp Then

            ' Assigning through the property reruns ConfigureControlSelector with the
            ' provider-derived value.
            ShowOptionsSymbolLookUp = MasterHolder.GetMaster.PrimaryProvider.SupportsEquityOptions.ToVisibilityCollasped


            ' Raised after the controls have been reconfigured, so a handler that changes the
            ' visibility properties overrides the automatic value.
            RaiseEvent AfterShowSymbolLookUpAutoSet()
        End If
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnRemove.Click
        RaiseEvent OnRemoveButtonClicked()
    End Sub

    ''' <summary>
    ''' PreviewKeyDown tunnels before the TextBox handles the key. e.Handled is not set, so Enter
    ''' still reaches the box after SendInput is queued.
    ''' </summary>
    Private Sub TextBox1_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles TextBox1.PreviewKeyDown
        If Not TextBox1.IsFocused Then
            Exit Sub
        End If
        Select Case e.Key
            Case Key.Enter
                SendInput()
        End Select
    End Sub

    ''' <summary>
    ''' Callers who change this button's visibility directly are overruled the next time either
    ''' visibility flag is assigned.
    ''' </summary>
    Public Function ProductLookUpButton() As Button
        Return btnProductLookUp
    End Function

    Public Function ShowSymbolSelectorButton() As Button
        Return btnShowOptionsSymbolSelector
    End Function


    ' display the wpf based symbol selector
    Private Sub ShowMulitpleSymbolSelectorDialog()

        Dim SymbolSelectorDialog As New garleDor.SymbolSelectorDialog
        Dim _SymbolSelectorSetting As New Abstracts.SymbolSelectorSetting
        With SymbolSelectorDialog
            .Width = 600
            .MinWidth = 600
            .MinHeight = 400
            .Height = 400
            .Title = "Multiple Symbol Selector"
            .ResizeMode = Windows.ResizeMode.CanResizeWithGrip
            .WindowStyle = Windows.WindowStyle.ToolWindow
            .WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        End With
        ' Handlers receive the same setting instance that is then passed to Init.
        RaiseEvent OnBeforeSymbolSelectorSettingConfigure(_SymbolSelectorSetting)
        SymbolSelectorDialog.Init(_SymbolSelectorSetting)
        ' ShowDialog returns a nullable Boolean; Nothing or False skips the event, and only True
        ' (OK) raises it.
        If SymbolSelectorDialog.ShowDialog Then
            ' Raises the dialog's own SymbolSelectorSetting property rather than the local
            ' instance passed to Init.
            RaiseEvent OnSymbolSelectorSettingChanged(SymbolSelectorDialog.SymbolSelectorSetting)


        End If


        ' The dialog is disposed whether or not the user confirmed.
        SymbolSelectorDialog.Dispose()
        SymbolSelectorDialog = Nothing
    End Sub

    Private Sub btnShowOptionsSymbolSelector_Click(sender As Object, e As RoutedEventArgs) Handles btnShowOptionsSymbolSelector.Click

        ShowOptionsSelectorDialog()

    End Sub

    Private Sub mnuShowOptions_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowOptionsSelector.Click
        ShowOptionsSelectorDialog()
    End Sub

    Private Sub ShowOptionsSelectorDialog()
        Dim ProductLookUp_Dialog As New ProductLookUp_Dialog
        With ProductLookUp_Dialog
            .Width = 400
            .Height = 400
            .Title = "Options"
            .ResizeMode = Windows.ResizeMode.NoResize
            .WindowStyle = Windows.WindowStyle.ToolWindow
            .WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        End With

        If ProductLookUp_Dialog.ShowDialog() Then
            ' Assigning through the property rather than the field means OnSymbolChange fires with
            ' the copied quote. Unlike typed input, PendingApproval is not set here.
            Quote = ProductLookUp_Dialog.Quote.Copy
        End If

        ProductLookUp_Dialog.Dispose()
        ProductLookUp_Dialog = Nothing
    End Sub


    ''' <summary>
    ''' Worked cases: with options Visible and multiple Collapsed, the options menu item is Visible,
    ''' the multiple item is Hidden, btnProductLookUp is Visible and the options button is Hidden.
    ''' With both Collapsed, both buttons end up hidden. Either flag being Visible routes everything
    ''' through btnProductLookUp and its menu.
    ''' </summary>
    Private Sub ConfigureControlSelector()
        mnuShowMulitpleSymobolSelector.Visibility = If(ShowMulitpleSymbolSelector = Visibility.Visible, Visibility.Visible, Visibility.Hidden)
        mnuShowOptionsSelector.Visibility = If(_ShowOptionsSymbolLookUp = Visibility.Visible, Visibility.Visible, Visibility.Hidden)
        If _ShowOptionsSymbolLookUp = Visibility.Visible OrElse _ShowMulitpleSymbolSelector = Visibility.Visible Then
            btnProductLookUp.Visibility = Visibility.Visible
            btnShowOptionsSymbolSelector.Visibility = Visibility.Hidden
        Else
            btnProductLookUp.Visibility = Visibility.Hidden
            ' In this branch the options flag is not Visible, so the options button takes Hidden
            ' or Collapsed from it.
            btnShowOptionsSymbolSelector.Visibility = _ShowOptionsSymbolLookUp
        End If
        ' Enabled state is derived after the visibility, so a hidden menu item can never be
        ' clicked.
        mnuShowOptionsSelector.IsEnabled = mnuShowOptionsSelector.Visibility = Visibility.Visible
        mnuShowMulitpleSymobolSelector.IsEnabled = mnuShowMulitpleSymobolSelector.Visibility = Visibility.Visible
    End Sub

    Private Sub mnuShowMulitpleSymobolSelector_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowMulitpleSymobolSelector.Click


        ShowMulitpleSymbolSelectorDialog()
    End Sub

    ''' <summary>
    ''' Only updates the displayed text. It neither changes _Quote nor raises OnSymbolChange, and a
    ''' Nothing argument leaves the box unchanged.
    ''' </summary>
    Public Sub SetSymbol(ByVal q As Abstracts.Quote)
        Try
            If q IsNot Nothing Then
                Me.TextBox1.Text = q.Symbol
            End If
        Catch
        End Try

    End Sub
End Class
