''' <summary>
''' Shows a set of named condition settings as tabs and edits the selected one in the embedded
''' advanced condition form. Each tab's Tag holds its key in Conditions. Selecting a tab loads that
''' entry's Strategy into the form. Every form data change stores the result of the form's
''' RootCondition.Copy back under that key and refreshes the tab header. Callers fill Conditions,
''' then call ConditionsLoaded to build the tabs. OK closes with DialogResult True only when the
''' form reports no errors. Layout saving and loading are passed to the form.
''' </summary>
Public NotInheritable Class ConditionDialog
    Implements IDisposable
    Implements Interfaces.iLayout
    Property Conditions As New Dictionary(Of String, garleDor.Abstracts.MarketConditionSettingReference)
    Friend Master As Core.MasterApplication
    Public Sub New()
        InitializeComponent()
        ResizeMode = Windows.ResizeMode.CanResize
        WindowStyle = Windows.WindowStyle.ToolWindow
        Topmost = True
    End Sub


    ''' <summary>
    ''' Passes straight through to the embedded form, so the dialog keeps no copy of this value.
    ''' </summary>
    Public Property AppendOptimizationControls() As Boolean
        Get
            Return ConditionForm_Advanced1.AppendOptimizationControls
        End Get
        Set(value As Boolean)
            ConditionForm_Advanced1.AppendOptimizationControls = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the numeric part of the row's GridLength whatever its unit, while the
    ''' setter always writes an absolute pixel length.
    ''' </summary>
    Public Property SplitterHeight() As Double
        Get
            Return ConditionForm_Advanced1.RowTree.Height.Value
        End Get
        Set(value As Double)
            ConditionForm_Advanced1.RowTree.Height = New GridLength(value)
        End Set
    End Property

    Private Sub ButtonOK_Click(sender As Object, e As RoutedEventArgs) Handles ButtonOK.Click
        ' The current tab's edits are stored before validation, so they stay in Conditions even
        ' when errors keep the dialog open.
        StoreFormData()
        Me.ConditionForm_Advanced1.ProcessPreDialogCloseEvents()
        Dim errors As Abstracts.Errors = Me.ConditionForm_Advanced1.IsValid()

        ' Only the first problem is shown, and the caption gives the total, so three errors give
        ' "3 Errors!!!".
        If (errors.Any()) Then
            System.Windows.MessageBox.Show(errors.First().Problem, [String].Format("{0} Errors!!!", errors.Count()))
            Return
        End If


        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

#Region "DataControl Support"


#Region "  IDisposable Support  "
    Private disposedValue As Boolean

    ''' <summary>
    ''' disposedValue is set even when disposing is False, so a later Dispose(True) then releases
    ''' nothing.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                Me.Clear()
                Me.Conditions.Clear()
                ' From here on Conditions is Nothing, so ConditionsLoaded, StoreFormData and tab
                ' selection must not run on a disposed dialog.
                Me.Conditions = Nothing
                Me.Master = Nothing
                Me.ConditionForm_Advanced1.Dispose()

            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Call Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    Public Sub Clear()
        For Each o As TabItem In TabControl1.Items
            o.Tag = Nothing
        Next

        TabControl1.Items.Clear()
    End Sub
    ''' <summary>
    ''' Builds one tab per entry, in the dictionary's enumeration order. Setting index 0 raises
    ''' SelectionChanged, which loads the first entry's Strategy into the form. An empty Conditions
    ''' leaves no tabs and loads nothing.
    ''' </summary>
    Public Sub ConditionsLoaded()
        Dim t As TabItem
        Me.Clear()

        For Each item In Conditions
            t = New TabItem
            With t
                .Header = item.Value.Title
                .Tag = item.Key
            End With
            UpdateTitle(t, item.Key)
            TabControl1.Items.Add(t)
        Next
        Try
            If TabControl1.Items.Count > 0 Then TabControl1.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TabControl1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabControl1.SelectionChanged
        If TabControl1.SelectedItem IsNot Nothing Then
            Dim key As String = CStr(CType(TabControl1.SelectedItem, TabItem).Tag)

            ConditionForm_Advanced1.LoadConditionAsRoot(Conditions(key).Strategy)
        End If
    End Sub

    Sub UpdateTitle(t As TabItem, key As String)
        Dim a = Conditions(key)
        Dim Title As String
        ' Entries with no Strategy keep their current header. IsValid runs before HasErrors is
        ' read, so the suffix reflects the current strategy. For example, a title "Trend" with
        ' errors becomes "Trend Errors!".
        If a IsNot Nothing AndAlso a.Strategy IsNot Nothing Then
            Title  = a.Title
            If a.Strategy.HasRealConditions Then Title = a.Title
            a.Strategy.IsValid()
            If CType(a.Strategy, Abstracts.SuperBaseAbstract).Errors.HasErrors Then Title &= " Errors!"

            t.Header = Title
        End If

    End Sub

    ''' <summary>
    ''' Also runs from the form's AfterAnyFormDataChange event, so each edit is saved at once. A key
    ''' that is missing or mapped to Nothing gets a fresh reference before the strategy is stored.
    ''' </summary>
    Private Sub StoreFormData() Handles ConditionForm_Advanced1.AfterAnyFormDataChange
        If TabControl1.SelectedItem Is Nothing Then Return
        Dim key As String = CStr(CType(TabControl1.SelectedItem, TabItem).Tag)

        If Not (Conditions.ContainsKey(key)) Then
            Conditions.Add(key, New Abstracts.MarketConditionSettingReference)
        End If
        If Conditions(key) Is Nothing Then
            Conditions(key) = New Abstracts.MarketConditionSettingReference

        End If
        Conditions(key).Strategy = ConditionForm_Advanced1.RootCondition.Copy
        UpdateTitle(CType(TabControl1.SelectedItem, TabItem), key)
    End Sub
    Public Sub EnsureVisible()
        If (Me.Top < 0) Then
            Me.Top = 0
        End If
        If (Me.Left < 0) Then
            Me.Left = 0
        End If
        ' Clamps against the right and bottom edges of the last screen in AllScreens. For example,
        ' a right edge of 1920 and a width of 400 cap Left at 1520.
        If (Me.Left > (System.Windows.Forms.Screen.AllScreens().Last().Bounds.Right - Me.Width)) Then
            Me.Left = (System.Windows.Forms.Screen.AllScreens().Last().Bounds.Right - Me.Width)
        End If

        If (Me.Top > (System.Windows.Forms.Screen.AllScreens().Last().Bounds.Bottom - Me.Height)) Then
            Me.Top = (System.Windows.Forms.Screen.AllScreens().Last().Bounds.Bottom - Me.Height)
        End If
    End Sub
#End Region
    Private Sub ConditionDialog_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown

        ' Escape closes without storing form data or setting DialogResult.
        If (e.Key = System.Windows.Input.Key.Escape) Then
            Close()
        End If
    End Sub

    Sub SaveLayout(e As System.Xml.Linq.XElement) Implements Interfaces.iLayout.SaveLayout

        ConditionForm_Advanced1.SaveLayout(e)

    End Sub

    Public Sub LoadLayout(e As System.Xml.Linq.XElement) Implements Interfaces.iLayout.LoadLayout

        ConditionForm_Advanced1.LoadLayout(e)
    End Sub
End Class
