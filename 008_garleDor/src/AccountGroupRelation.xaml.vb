' A WPF user control for picking an account group in a combo box and moving accounts between two
' lists: accounts in the group and accounts not in it. The combo is refilled from the
' account-group data pool whenever that pool changes. Index 0 holds a placeholder, and every
' handler treats it as no selection. Choosing a group rebuilds both lists. The move buttons edit
' the group's Accounts collection, then notify, save and rebuild the lists. Dispose must be called
' to detach the pool handler that the constructor subscribes.
Imports garleDor.Abstracts
Imports garleDor.Interfaces

Partial Public NotInheritable Class AccountGroupRelation : Inherits System.Windows.Controls.UserControl : Implements ILayout : Implements IDisposable


#Region "Constructor + destructor"

    ''' <summary>
    ''' Set at the end of Dispose, so later calls skip all cleanup.
    ''' </summary>
    Private isDisposed As Boolean
    ''' <summary>
    ''' Weak references to the combo and both lists, created in the constructor and cleared on
    ''' dispose.
    ''' </summary>
    Private wrSICmb, wrLayoutsListIn, wrLayoutsListOut As WeakReference

    Public Sub New()

        InitializeComponent()

        Me.wrSICmb = New WeakReference(Me.ComboBox1)
        Me.wrLayoutsListIn = New WeakReference(Me.LayoutsListIn)
        Me.wrLayoutsListOut = New WeakReference(Me.LayoutsListOut)

        ' This subscription keeps the control reachable from the pool until Dispose removes it.
        AddHandler Me.Master.DataManager.AppPools(Data.DataContainers.DataPoolManager.EnumAppDataContainers.App_Account_Groups).CollectionChanged, AddressOf CollectionChanged

        FillCombo()

        Dim maxA As Integer = Me.Master.Applications.LIC.AdvisorAccounts
        ' The label's own content is used as the format string, so a content such as "Max {0}"
        ' with a licence count of 5 becomes "Max 5".
        LabelMaxAccounts.Content = String.Format(LabelMaxAccounts.Content, maxA)

    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)

        If Not isDisposed Then

            ' Handler removal and unbinding run only on an explicit Dispose; the flag is set in
            ' either case.
            If disposing Then


                RemoveHandler Me.Master.DataManager.AppPools(Data.DataContainers.DataPoolManager.EnumAppDataContainers.App_Account_Groups).CollectionChanged, AddressOf CollectionChanged

                Me.ComboBox1.ItemsSource = Nothing
                Me.LayoutsListIn.ItemsSource = Nothing
                Me.LayoutsListOut.ItemsSource = Nothing

                Me.wrSICmb = Nothing
                Me.wrLayoutsListIn = Nothing
                Me.wrLayoutsListOut = Nothing
                ' Clearing the cache makes a later use of Master fetch it again from MasterHolder.
                cachedMaster = Nothing

            End If

        End If
        Me.isDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


#Region "Properites"

    Private Sub CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        Me.FillCombo()

    End Sub

    Private Sub FillCombo()

        Dim base As New Data.DataContainers.GSObservableCollection
        ' The placeholder sits at index 0, ahead of the groups sorted by Title.
        base.Add(New AccountGroup("--- Select Account Group ---"))


        Me.ComboBox1.ItemsSource = Nothing


        Me.ComboBox1.ItemsSource = (base.Concat(Me.Master.DataManager.AppPools(Data.DataContainers.DataPoolManager.EnumAppDataContainers.App_Account_Groups).OrderBy(Function(x) CType(x, AccountGroup).Title)))

        ' Selecting the placeholder raises SelectionChanged, so SetAccountsToLists empties both
        ' lists.
        Me.ComboBox1.SelectedIndex = 0

    End Sub

#End Region

#Region "Handles"
    Private cachedMaster As Core.MasterApplication
    Private ReadOnly Property Master As Core.MasterApplication
        Get
            ' Fetched once on first use and reused until Dispose clears it.
            If cachedMaster Is Nothing Then Me.cachedMaster = A.MasterHolder.GetMaster
            Return Me.cachedMaster
        End Get
    End Property
#End Region


#Region "ILayout"
    ''' <summary>
    ''' Both ILayout members are empty, so this control writes nothing to layout XML and reads
    ''' nothing from it.
    ''' </summary>
    Public Sub LoadLayout(ByVal e As Xml.Linq.XElement) Implements ILayout.LoadLayout

    End Sub

    Public Sub SaveLayout(ByVal e As Xml.Linq.XElement) Implements ILayout.SaveLayout
    End Sub


#End Region


    Private Sub ComboBox1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBox1.SelectionChanged
        Me.SetAccountsToLists()

    End Sub

    Private Sub SetAccountsToLists()

        Me.LayoutsListIn.ItemsSource = Nothing
        Me.LayoutsListOut.ItemsSource = Nothing

        If Me.ComboBox1.SelectedItem IsNot Nothing And Me.ComboBox1.SelectedIndex <> 0 Then

            Dim guid As String = Me.ComboBox1.SelectedValue


            Dim maxA As Integer = 0

            ' maxA stays 0 unless IsAtLeastMax holds, and then no live accounts are offered.
            If Me.Master.Applications.LIC.IsAtLeastMax Then maxA = Me.Master.Applications.LIC.AdvisorAccounts


            Dim z As List(Of Account) = Me.Master.Applications.Account.GetLiveAccounts()
            Dim c As List(Of Account) = Me.Master.Applications.Account.GetPracticeAccounts()

            ' For example, 3 practice accounts, 10 live accounts and maxA 4 give the 3 practice
            ' accounts plus the first 4 live ones, 7 in all.
            Dim base As List(Of Account) = (c.Concat(z.Take(Math.Min(z.Count, maxA)))).ToList
            Dim gr As List(Of AccountGroup) = Me.Master.Applications.Account.GetGroupAccounts()


            ' A new Account serves as the equality comparer. First throws if no group has the
            ' selected GUID. The out list is the candidates minus the in list.
            Me.LayoutsListIn.ItemsSource = base.Intersect(gr.First(Function(x) x.ItemGUID = guid).Accounts, New Account)
            Me.LayoutsListOut.ItemsSource = base.Except(Me.LayoutsListIn.ItemsSource, New Account)

            z = Nothing
            c = Nothing
            base = Nothing
            gr = Nothing


        End If

    End Sub

    Private Function GetCurrentAccountGroup() As AccountGroup

        If Me.ComboBox1.SelectedItem IsNot Nothing And Me.ComboBox1.SelectedIndex <> 0 Then
            ' SelectedValue is matched against ItemGUID in the pool, and First throws when nothing
            ' matches.
            Return Me.Master.DataManager.AppPools(Data.DataContainers.DataPoolManager.EnumAppDataContainers.App_Account_Groups).First(Function(x As AccountGroup) x.ItemGUID = Me.ComboBox1.SelectedValue)
        Else
            Return Nothing
        End If

    End Function


    Private Sub btnMove_In_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMove_In.Click

        Dim maxA As Integer = 0

        If Me.Master.Applications.LIC.IsAtLeastMax Then maxA = Me.Master.Applications.LIC.AdvisorAccounts

        If Me.ComboBox1.SelectedItem IsNot Nothing And Me.LayoutsListOut.SelectedItems.Count > 0 And Me.ComboBox1.SelectedIndex <> 0 Then


            Dim i As AccountGroup = Me.GetCurrentAccountGroup

            For Each acc As Account In Me.LayoutsListOut.SelectedItems
                ' Once the group holds maxA accounts, further selections are skipped without
                ' notice. With maxA 0, nothing is added. Copies are stored, not the listed
                ' instances.
                If i.Accounts.Count < maxA Then
                    i.Accounts.Add(CType(acc.Copy, Account))
                End If
            Next

            i.Title = i.Title
            i.NotifyGlobalChange()
            i = Nothing
            ' The order is notify, then save, then rebuild the lists from the updated groups.
            Me.Master.Applications.Account.NotifyAccountGroupChange()
            Me.Master.Applications.Account.SaveAccountGroups()
            Me.SetAccountsToLists()

        End If
    End Sub

    Private Sub AdjustLayout()
        Try

            Dim leftWidth As New Single
            Dim rightWidth As New Single
            Dim middle As New Single
            Dim bottom As New Single

            Dim w As Single = Me.LayoutRoot.ActualWidth
            Dim h As Single = Me.LayoutRoot.ActualHeight


            ' The list height is the root height minus the top panel and label. For example, a
            ' width of 600 with a 100-wide button stack gives each list a width of 250.
            bottom = h - (Me.StackPanel3.ActualHeight + Me.List1Label.ActualHeight)
            middle = (w - Me.ButtonsStack.ActualWidth) / 2

            Me.LayoutsListIn.Width = middle
            Me.LayoutsListOut.Width = middle

            Me.LayoutsListIn.Height = bottom
            Me.LayoutsListOut.Height = bottom


        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnMove_Out_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMove_Out.Click
        If Me.ComboBox1.SelectedItem IsNot Nothing And Me.LayoutsListIn.SelectedItems.Count > 0 And Me.ComboBox1.SelectedIndex <> 0 Then

            Dim i As AccountGroup = Me.GetCurrentAccountGroup

            For Each acc As Account In Me.LayoutsListIn.SelectedItems
                ' ToList collects the IsTheSame matches first, so removal never changes the
                ' collection while it is being enumerated.
                i.Accounts.Where(Function(x) x.IsTheSame(acc)).ToList.ForEach(Sub(g) i.Accounts.Remove(g))
            Next

            i.NotifyGlobalChange()
            Me.Master.Applications.Account.NotifyAccountGroupChange()
            Me.Master.Applications.Account.SaveAccountGroups()
            Me.SetAccountsToLists()

        End If

        Me.SetAccountsToLists()
    End Sub

    Private Sub AccountGroupRelation_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' The lists are resized on every size change of the control.
        Me.AdjustLayout()
    End Sub


End Class
