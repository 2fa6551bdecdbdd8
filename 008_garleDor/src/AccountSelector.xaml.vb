' Drop-down control that lists accounts and restores a selected row from a saved layout. The
' constructor sets the filter flags, then LoadSubComponentsNew subscribes to account and group
' changes according to those flags. Each change starts a one-tick timer on the dispatcher, and the
' tick calls LoadAccountsList. LoadAccountsList merges new accounts into a private observable
' collection, binds it once through a CollectionViewSource, and then selects either the single
' item or the row remembered by LoadLayout. Dispose detaches the handlers and drops the
' collection, after which LoadAccountsList returns at once.
Imports System.Windows
Imports garleDor.Data
Imports garleDor.Data.DataContainers
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Core

Public NotInheritable Class AccountSelector
    Inherits System.Windows.Controls.UserControl
    Implements garleDor.Interfaces.ILayout, IDisposable

#Region "Private Fields"
    ''' <summary>
    ''' View source over _accountdata; its View becomes the ItemsSource of AccountList on the first
    ''' load.
    ''' </summary>
    Private avs As New Windows.Data.CollectionViewSource
    ''' <summary>
    ''' Holds the three show flags that the properties below read and write; the constructor sets
    ''' them before LoadSubComponentsNew reads them to choose subscriptions.
    ''' </summary>
    Private avt As New Abstracts.AccountListFilter
    ''' <summary>
    ''' Weak references to AccountList and avs, added in LoadSubComponentsNew and cleared in
    ''' Dispose; they do not keep either object alive.
    ''' </summary>
    Public Weaks As New System.Collections.Generic.List(Of System.WeakReference)

    Private ReadOnly Property Master As garleDor.Core.MasterApplication
        Get
            Return Global.A.MasterHolder.GetMaster
        End Get
    End Property

    Friend Property ShowPracticeAccounts As Boolean
        Get
            Return avt.ShowPracticeAccounts
        End Get
        Set(value As Boolean)
            avt.ShowPracticeAccounts = value
        End Set
    End Property


    Friend Property ShowLiveAccounts As Boolean
        Get
            Return avt.ShowLiveAccounts
        End Get
        Set(value As Boolean)
            avt.ShowLiveAccounts = value
        End Set
    End Property


    Friend Property ShowGroupAccounts As Boolean
        Get
            Return avt.ShowGroupAccounts
        End Get
        Set(value As Boolean)
            avt.ShowGroupAccounts = value
        End Set
    End Property
    ''' <summary>
    ''' Reloads only when live accounts are shown and the list looks short. The expected count is
    ''' the practice total plus one: with 2 practice accounts it is 3, so a list of 2 items resets
    ''' the pool's last request timestamp and reloads. If the pool is empty but the list already
    ''' holds 3 or more, only a debug line is written.
    ''' </summary>
    Friend Sub RequestUpdateIfNeed()
        Dim lAccountCount = Master.Applications.Config.Practice_Account.GetTotalAccounts + 1
        If avt.ShowLiveAccounts AndAlso (Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.AccountList).Items.Count = 0 OrElse AccountList.Items.Count < lAccountCount) Then
            If AccountList.Items.Count < lAccountCount Then
                Master.DataManager.ResetLastTimeStampRequest(DataPoolManager.EnumServicesSubTypes.AccountList)
                LoadAccountsList()
            Else
                Debug.WriteLine("AccountSelector:RequestUpdateIfNeed:RequestBootstrapUpdate|AlreadyRequestedOrRecived")
            End If
        End If

    End Sub
    ''' <summary>
    ''' Load Events and prepare datacontainer. this function is now called when we create account selecotr
    ''' so it need to be faster
    ''' </summary>
    Public Sub LoadSubComponentsNew()
        ' The flags are read once here, so changing a flag later neither adds nor removes these
        ' subscriptions.
        Weaks.Add(New System.WeakReference(AccountList))
        Weaks.Add(New System.WeakReference(avs))

        If Me.ShowLiveAccounts Then
            ' Live and group collection changes share one handler, which only schedules a reload
            ' through the timer.
            AddHandler Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.AccountList).Items.CollectionChangedEndUpdate, AddressOf Acct_A_CollectionChanged
        End If
        If Me.ShowGroupAccounts Then
            AddHandler Master.DataManager.AppPools(DataPoolManager.EnumAppDataContainers.App_Account_Groups).CollectionChanged, AddressOf Acct_A_CollectionChanged
            ' Group change notifications call LoadAccountsList directly instead of going through
            ' the timer.
            AddHandler Master.Applications.Account.OnNotifyAccountGroupChange, AddressOf LoadAccountsList
        End If
    End Sub


#End Region


    Friend Property SelectFirstIfOneItemExist As Boolean = True
    Friend Property SelectFirstAccountOnLoad As Boolean = True
    Friend Property ShowAllAccountsOption As Boolean


    ''' <summary>
    ''' Returns the display name of an Account or AccountGroup selection, and an empty string when
    ''' nothing is selected or the item is of another type.
    ''' </summary>
    Friend Function GetSelectedTitle() As String
        If TypeOf AccountList.SelectedItem Is Abstracts.Account Then
            Return DirectCast(AccountList.SelectedItem, Abstracts.Account).DisplayName
        ElseIf TypeOf AccountList.SelectedItem Is Abstracts.AccountGroup Then
            Return DirectCast(AccountList.SelectedItem, Abstracts.AccountGroup).DisplayName
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Return the selected account
    ''' </summary>
    Friend Function GetSelectedAccount() As AccountBase
        ' Gives Nothing once Dispose has cleared AccountList; otherwise it gives the selected item
        ' as AccountBase.
        Return CType(If(AccountList Is Nothing,
         Nothing,
         AccountList.SelectedItem), AccountBase)
    End Function

    ''' <summary>
    ''' Runs LoadAccountsList on the dispatcher after a collection change; each tick stops the
    ''' timer, so one start gives one reload.
    ''' </summary>
    Dim WithEvents LoadAccountsList_Timer As New System.Windows.Threading.DispatcherTimer
    Private Sub LoadAccountsList_Timer_Tick(sender As Object, e As EventArgs) Handles LoadAccountsList_Timer.Tick
        LoadAccountsList_Timer.Stop()
        LoadAccountsList()
    End Sub
    Public Sub New(IndividualAccounts As Boolean, GroupedAccounts As Boolean)
        MyBase.New()
        Me.InitializeComponent()
        Me.Width = 150
        ' TimeSpan(1) is a single 100-nanosecond tick.
        LoadAccountsList_Timer.Interval = New TimeSpan(1) 'as soon as possible
        avt.ShowPracticeAccounts = True
        ' Live and group accounts need both the constructor argument and the check on
        ' Master.Applications.LIC; practice accounts are always shown.
        avt.ShowLiveAccounts = IndividualAccounts AndAlso Me.Master.Applications.LIC.IsAtLeastActiveTrader()
        avt.ShowGroupAccounts = GroupedAccounts AndAlso Me.Master.Applications.LIC.IsAtLeastMax
        ' Must follow the flag assignments above, because it reads them.
        LoadSubComponentsNew()
    End Sub
    Private Sub RequestLoadListTimer()
        LoadAccountsList_Timer.Start()
    End Sub

    Friend Sub LoadAccountsList()
        ' Dispose sets the collection to Nothing, so calls that arrive after disposal do nothing.
        If _accountdata Is Nothing Then Exit Sub
        Dim accs = Master.Applications.Account.GetCombinedAccountsList(ShowLiveAccounts, ShowGroupAccounts, True)

        For Each acc In accs
            ' Adds only accounts whose accountID is not already in the collection. Entries are
            ' never removed or replaced here, so repeated loads can only grow the list.
            If Not Global.A.SafeEnumerableExtensions.Any(_accountdata, Function(m) m IsNot Nothing AndAlso acc IsNot Nothing AndAlso m.accountID = acc.accountID) Then
                _accountdata.Add(acc)
            End If
        Next
        ' Binding happens only on the first load; later loads add to the already-bound collection,
        ' and the view picks up those additions.
        If AccountList.ItemsSource Is Nothing Then
            With avs
                .Source = _accountdata
            End With
            With AccountList
                .Height = 20
                .ItemsSource = avs.View
                .FontSize = 10
                .SelectedIndex = 0
            End With
            AccountList.UpdateLayout()
        End If

        ' A single item is selected outright. Otherwise the row remembered from the layout is
        ' tried, and the selection stays as it is if there is none.
        If SelectFirstIfOneItemExist And AccountList.Items.Count = 1 Then
            AccountList.SelectedIndex = 0
        Else
            SelectByRowID(_nearestrowID)
        End If
    End Sub

    Dim _nearestrowID As String
    ''' <summary>
    ''' Backing collection for avs; Dispose sets it to Nothing.
    ''' </summary>
    Private _accountdata As System.Collections.ObjectModel.ObservableCollection(Of Abstracts.Account) = New System.Collections.ObjectModel.ObservableCollection(Of Abstracts.Account)
    ''' <summary>
    ''' Get The Selected Account
    ''' </summary>
    Friend ReadOnly Property SelectedItem As AccountBase
        Get
            ' A failed cast, such as an item that is not an AccountBase, yields Nothing instead of
            ' an exception.
            Try
                If AccountList Is Nothing Then Return Nothing
                Return DirectCast(AccountList.SelectedItem, AccountBase)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Handles Selecting a different account in the dropdown, this is mostly to verify the allocation info
    ''' </summary>
    Friend Event SelectionChanged(ByVal sender As Object, ByVal e As Controls.SelectionChangedEventArgs)

    Private Sub AccountList_SelectionChanged(ByVal sender As Object, ByVal e As Controls.SelectionChangedEventArgs) Handles AccountList.SelectionChanged
        ' Re-raised with this control as sender, so callers need not reach AccountList.
        RaiseEvent SelectionChanged(Me, e)
    End Sub



    Private Sub Acct_A_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Starts the timer on the control's dispatcher thread, whichever thread raised the change.
        Me.Dispatcher.Invoke(Sub() RequestLoadListTimer())
    End Sub

    Private Sub Selectby_no(no As Integer)
        AccountList.SelectedIndex = no
        AccountList.SelectedItem = AccountList.Items(no)
    End Sub

    ''' <summary>
    ''' Find the nearest account with given accountid and select it
    ''' </summary>
    Friend Sub SelectByNearestAccountID(accountID As String)
        ' In Visual Basic a string compared with Nothing is compared as an empty string, so both
        ' Nothing and an empty string skip the search. The first item with a matching accountID is
        ' selected; if none matches, the selection is unchanged.
        If accountID <> Nothing Then
            For i = 0 To AccountList.Items.Count - 1
                If DirectCast(AccountList.Items(i), AccountBase).accountID = accountID Then
                    Selectby_no(i)
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' When no row matches, _nearestrowID keeps its value, and the next LoadAccountsList tries
    ''' again.
    ''' </summary>
    Friend Sub SelectByRowID(rowID As String)
        If rowID <> Nothing Then
            For i = 0 To AccountList.Items.Count - 1
                If DirectCast(AccountList.Items(i), AccountBase).RowID = rowID Then
                    ' Once selected, the layout's row is not forced again on later list loads.
                    _nearestrowID = Nothing
                    Selectby_no(i)
                    Exit For
                End If
            Next
        End If
    End Sub

#Region "ILayout"
    Public Sub LoadLayout(ByVal e As System.Xml.Linq.XElement) Implements ILayout.LoadLayout
        ' A missing attribute gives Nothing and leaves the selection as it is. If the list is not
        ' loaded yet, the row is selected when the list loads.
        _nearestrowID = SuperSubBaseAbstract.LoadAttributeShared(e, "SelectedAccountID", Nothing)
        SelectByRowID(_nearestrowID)
    End Sub

    Public Sub SaveLayout(ByVal e As System.Xml.Linq.XElement) Implements ILayout.SaveLayout
        ' Stores the RowID, which LoadLayout reads back into _nearestrowID; with no selection, no
        ' attribute is written.
        If GetSelectedAccount() IsNot Nothing Then
            SuperSubBaseAbstract.SaveAttributeShared(e, "SelectedAccountID", GetSelectedAccount().RowID)
        End If
    End Sub
#End Region

    Dim disposed As Boolean
    Protected Sub Dispose(ByVal disposing As Boolean)
        ' Second and later calls return at once.
        If disposed Then Exit Sub
        If disposing Then
            ' Dispose of other managed resources.
            With LoadAccountsList_Timer
                .Stop()
            End With
            LoadAccountsList_Timer = Nothing
            ' Each removal has its own Try, so one failure does not skip the others.
            Try
                RemoveHandler Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.AccountList).Items.CollectionChangedEndUpdate, AddressOf Acct_A_CollectionChanged
            Catch
            End Try

            Try
                RemoveHandler Master.DataManager.AppPools(DataPoolManager.EnumAppDataContainers.App_Account_Groups).CollectionChanged, AddressOf Acct_A_CollectionChanged
            Catch
            End Try
            Try
                RemoveHandler Master.Applications.Account.OnNotifyAccountGroupChange, AddressOf LoadAccountsList
            Catch
            End Try

            ' Unbinding before the references are dropped empties the view and the list.
            With avs
                .Source = Nothing
            End With
            With AccountList
                .ItemsSource = Nothing
            End With
            avs = Nothing
            AccountList = Nothing
            Me.Content = Nothing

            ' From here on, LoadAccountsList returns at once.
            _accountdata = Nothing
            Weaks.Clear()
            Weaks = Nothing
        End If
        ' Release unmanaged resources.
        disposed = True

        ' Explicitly set root references to Nothing
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Private Sub AccountSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Fills the list first, then checks whether a pool reset and reload are needed.
        LoadAccountsList()
        RequestUpdateIfNeed()
    End Sub
End Class
