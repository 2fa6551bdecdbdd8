' Presents an editing window for one OptimizationSetting and builds its input rows at run time
' from the type of the property that PropertyMemberInfo describes. Callers set Setting,
' SettingTitle and PropertyMemberInfo, then call InitialForm, which fills in the enabled box and
' the title and then hands off to UpdateForm. UpdateForm rebuilds the Form1 grid with check boxes
' for enum or Boolean properties, or with ten text boxes for other types. It attaches handlers
' that write the user's choices straight back into Setting.SelectedValues. ClearGrid detaches
' those handlers and discards the children before each rebuild and on Dispose.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports garleDor.Abstracts
Imports garleDor.Tools


Public NotInheritable Class OptimizeDialog
    Inherits Window
    Implements IComponentConnector, IDisposable
    ''' <summary>
    ''' A fresh OptimizationSetting exists before the XAML loads, so the CheckBox1 handlers have a
    ''' target even if a caller never assigns Setting.
    ''' </summary>
    Public Sub New()
        Setting = New OptimizationSetting
        InitializeComponent()
    End Sub
    Public Event DataChanged(sender As Object)
    Public Event OnIsDirty(sender As Object, p2 As Object, value As Object)
    Public Property Setting As Abstracts.OptimizationSetting
    Public Property PropertyMemberInfo As PropertyInfo
    Public Property SettingTitle As String
    ''' <summary>
    ''' Ensures the visible.
    ''' </summary>
    Public Sub EnsureVisible()
        ' Keeps the window inside a rectangle whose top-left is 0,0 and whose right and bottom
        ' edges come from the last screen in Screen.AllScreens. For example, with Width 400 and a
        ' last screen ending at x 1920, Left is limited to 1520. The right and bottom limits are
        ' applied last, so they win when the window is larger than that area.
        If Me.Top < 0 Then
            Me.Top = 0
        End If
        If Me.Left < 0 Then
            Me.Left = 0
        End If
        If Me.Left > System.Windows.Forms.Screen.AllScreens.Last.Bounds.Right - Me.Width Then
            Me.Left = System.Windows.Forms.Screen.AllScreens.Last.Bounds.Right - Me.Width
        End If
        If Me.Top > System.Windows.Forms.Screen.AllScreens.Last.Bounds.Bottom - Me.Height Then
            Me.Top = System.Windows.Forms.Screen.AllScreens.Last.Bounds.Bottom - Me.Height
        End If
        Me.Topmost = True
    End Sub
    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Releases unmanaged and - optionally - managed resources.
    ''' </summary>
    '''<param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
    Protected Sub Dispose(disposing As Boolean)
        ' Only the first call with disposing set does any work, and ClearForm detaches the control
        ' handlers before the references are dropped.
        If Not Me.disposedValue Then
            If disposing Then
                ClearForm()
                PropertyMemberInfo = Nothing
                Setting = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    ''' <summary>
    ''' Releases all resources used by the <see cref="T:System.ComponentModel.Component" />.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Setting, SettingTitle and PropertyMemberInfo must already be assigned, because Setting and
    ''' SettingTitle are read directly here.
    ''' </summary>
    Public Sub InitialForm()
        CheckBox1.IsChecked = Setting.Enabled
        SettingLabel.Text = SettingTitle + " - Settings"
        UpdateForm()
    End Sub
    Public Sub UpdateForm()
        'First clear the form.
        ClearForm()
        ' With no property described, the grid is simply left empty.
        If PropertyMemberInfo Is Nothing Then Exit Sub
        Dim n As Integer
        Dim r As Integer
        Dim vc As CheckBox
        Dim vt As TextBox
        Dim vl As Label
        ' Each branch records in Setting.SourceType which kind of input it built, so the meaning
        ' of the numbers in SelectedValues follows the property type.
        If PropertyMemberInfo.PropertyType.IsEnum Then 'Enum - OptimizeVariable.
            Dim CB As CheckBox
            Setting.SourceType = OptimizationSetting.EnumSourceType.[Enum]
            [Enum].GetNames(PropertyMemberInfo.PropertyType).ToList().ForEach(
                        Sub(et)
                            CB = New CheckBox
                            With CB
                                .Content = et
                                Try
                                    ' Tag holds the member's integer value, or -1 when parsing
                                    ' fails. It is compared as a Decimal against SelectedValues,
                                    ' so an entry of 2 checks the member whose value is 2.
                                    .Tag = CInt([Enum].Parse(PropertyMemberInfo.PropertyType, et, True))
                                Catch
                                    .Tag = -1
                                End Try
                                .IsChecked = Setting.SelectedValues.Contains(CDec(.Tag))
                                ' n counts across the whole loop, giving the names c_0, c_1 and so
                                ' on in the order of the enum's names.
                                .Name = "c_" & CStr(n)
                            End With
                            AddRemoveCheckBoxHandlers(CB, True)
                            ' Each control gets a new auto-height row appended at the end of the
                            ' grid, so r is always the index of the row just added.
                            Form1.RowDefinitions.Add(New RowDefinition)
                            r = Form1.RowDefinitions.Count - 1
                            Grid.SetRow(CB, r)
                            With Form1.RowDefinitions(r)
                                .Height = New GridLength(1, GridUnitType.Auto)
                            End With
                            Grid.SetColumn(CB, 1)
                            Form1.Children.Add(CB)
                            n += 1
                        End Sub
                    )
        ElseIf PropertyMemberInfo.PropertyType.ToString.Contains("Boolean") Then 'Boolean - OptimizeVariable.
            Setting.SourceType = OptimizationSetting.EnumSourceType.[Boolean]
            For i = 0 To 1
                vc = New CheckBox
                With vc
                    ' When i is 0 the box shows "False" with Tag 0, and when i is 1 it shows
                    ' "True" with Tag 1; these are the numbers that SelectedValues stores.
                    .Content = (i <> 0).ToString
                    .Tag = i
                    .IsChecked = Setting.SelectedValues.Contains(CDec(.Tag))
                    .Name = "c_" + CStr(i)
                End With
                AddRemoveCheckBoxHandlers(vc, True)
                Form1.RowDefinitions.Add(New RowDefinition)
                r = Form1.RowDefinitions.Count - 1
                Grid.SetRow(vc, r)
                With Form1.RowDefinitions(r)
                    .Height = New GridLength(1, GridUnitType.Auto)
                End With
                Grid.SetColumn(vc, 1)
                Form1.Children.Add(vc)
            Next
        Else 'Integer, Decimal.
            Setting.SourceType = OptimizationSetting.EnumSourceType.Numeric
            ' There are ten fixed slots, and slot i shows SelectedValues(i) when the list has that
            ' many entries, otherwise it is blank. The names c_0 to c_9 are what c_ValueChanging
            ' looks up.
            For i = 0 To 9
                vt = New TextBox
                vl = New Label
                With vl
                    .Content = CStr(i) + "."
                End With
                With vt
                    .Tag = i
                    .Text = CStr(If(Setting.SelectedValues.Count > i, Setting.SelectedValues(i), ""))
                    .Name = "c_" + CStr(i)
                    .Width = 50
                End With
                AddRemoveTextHandlers(vt, True)
                Form1.RowDefinitions.Add(New RowDefinition)
                r = Form1.RowDefinitions.Count - 1
                Grid.SetRow(vt, r)
                Grid.SetRow(vl, r)
                With Form1.RowDefinitions(r)
                    .Height = New GridLength(1, GridUnitType.Auto)
                End With
                Grid.SetColumn(vl, 0)
                Grid.SetColumn(vt, 1)
                Form1.Children.Add(vt)
                Form1.Children.Add(vl)
            Next
        End If

    End Sub
    Private Sub ClearForm()
        ClearGrid(Form1)
    End Sub
    Private Sub ClearGrid(grid As Grid)
        RemoveGridHandlers(grid)
        ' The children are copied to a list first, so each one can be cleaned before the
        ' collection is cleared in one step.
        Dim elements As List(Of FrameworkElement) = grid.Children.Cast(Of FrameworkElement)().ToList()
        elements.ForEach(
            Sub(c)
                If TypeOf c Is Control Then CType(c, Control).Tag = Nothing
                If TypeOf c Is ComboBox Then CType(c, ComboBox).Items.Clear()
                ToolSet.Dispose(c)
            End Sub)
        grid.Children.Clear()
    End Sub
    Private Sub ButtonOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ButtonOK.Click
        ' DialogResult lets a ShowDialog caller tell OK from Cancel, but the handlers have already
        ' changed Setting either way.
        Me.DialogResult = True
        Close()
    End Sub
    Private Sub ButtonCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ButtonCancel.Click
        Me.DialogResult = False
        Close()
    End Sub

    ''' <summary>
    ''' A control's handlers must be removed by calling this again with IsAdding False before the
    ''' control is discarded; RemoveElementHandlers does this for every grid child.
    ''' </summary>
    Public Sub AddRemoveTextHandlers(c As TextBox, IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.LostFocus, AddressOf c_ValueChanging
            AddHandler c.TextChanged, AddressOf TextWindow_TextChanged
        Else
            RemoveHandler c.LostFocus, AddressOf c_ValueChanging
            RemoveHandler c.TextChanged, AddressOf TextWindow_TextChanged
        End If
    End Sub
    ''' <summary>
    ''' Runs when any numeric box loses focus and rebuilds SelectedValues from all ten boxes in slot
    ''' order, skipping blank or non-numeric text. For example, boxes holding "5", "", "x" and "7"
    ''' give 5 and 7, so later values move up to fill the gaps.
    ''' </summary>
    Private Sub c_ValueChanging(A, B)
        Dim i As Integer = A.name.split("_")(1)
        Setting.SelectedValues.Clear()
        For n = 0 To 9
            Dim combo As TextBox = LogicalTreeHelper.FindLogicalNode(Form1, "c_" + CStr(n))
            If combo.Text <> Nothing Then
                If IsNumeric(combo.Text) Then
                    Setting.SelectedValues.Add(CDec(combo.Text))
                End If
            End If
            combo = Nothing
        Next
    End Sub
    Public Sub AddRemoveCheckBoxHandlers(c As CheckBox, IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.Checked, AddressOf CheckedChanged
            AddHandler c.Unchecked, AddressOf CheckedChanged
        Else
            RemoveHandler c.Checked, AddressOf CheckedChanged
            RemoveHandler c.Unchecked, AddressOf CheckedChanged
        End If
    End Sub
    ''' <summary>
    ''' Colours a box light pink while its text is not numeric, or when the check throws, and white
    ''' otherwise; it does not touch Setting.
    ''' </summary>
    Private Sub TextWindow_TextChanged(sender As Object, e As Object)
        Dim mValueValid As Boolean
        Try
            If IsNumeric(CType(sender, TextBox).Text) Then
                If CType(sender, TextBox).Text = Nothing Then
                    mValueValid = True
                End If
            Else
                mValueValid = True

            End If
        Catch
            mValueValid = True
        End Try

        If mValueValid Then
            CType(sender, TextBox).Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.LightPink)

        Else
            CType(sender, TextBox).Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)
        End If
    End Sub
    Private Sub CheckedChanged(sender As Object, e As RoutedEventArgs)
        ' The value is removed first and added back only when the box is checked, so repeated
        ' Checked events do not add a second copy, and unchecking drops it.
        Dim v = CDec(CType(sender, CheckBox).Tag)
        If Setting.SelectedValues.Contains(v) Then
            Setting.SelectedValues.Remove(v)
        End If
        If CType(sender, CheckBox).IsChecked.GetValueOrDefault Then
            Setting.SelectedValues.Add(v)
        End If
    End Sub
    Private Sub RemoveGridHandlers(grid As Grid)
        ' The children are copied to a list before the loop, so each element's handlers can be
        ' detached while the grid is walked.
        grid.Children.Cast(Of FrameworkElement)().ToList().ForEach(AddressOf RemoveElementHandlers)
    End Sub
    Private Sub RemoveElementHandlers(element As FrameworkElement)
        If TypeOf element Is TextBox Then AddRemoveTextHandlers(CType(element, TextBox), False)
        If TypeOf element Is CheckBox Then AddRemoveCheckBoxHandlers(CType(element, CheckBox), False)
        If element.Tag IsNot Nothing Then element.Tag = Nothing
    End Sub


    ''' <summary>
    ''' Both handlers copy the box state, so Setting.Enabled follows every toggle.
    ''' </summary>
    Private Sub CheckBox1_Checked(sender As Object, e As RoutedEventArgs) Handles CheckBox1.Checked
        Setting.Enabled = CheckBox1.IsChecked.Value
    End Sub

    Private Sub CheckBox1_Unchecked(sender As Object, e As RoutedEventArgs) Handles CheckBox1.Unchecked
        Setting.Enabled = CheckBox1.IsChecked.Value
    End Sub
End Class
