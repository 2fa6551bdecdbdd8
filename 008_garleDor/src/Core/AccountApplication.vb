' Keeps the account groups, practice accounts and live accounts in the shared data pools, and
' persists groups and accounts as XML stores. Start fills the practice accounts from
' configuration, then loads the group and account stores into their pools, and only then attaches
' the collection-change handler, so loading does not trigger saving. After that, every add or
' remove in the group collection writes the group store again. A store whose load threw is
' recorded in mUnreadStores, and SaveData refuses to write it until a later load succeeds. The
' query methods combine the pools into lists, filtered by the licence level for the combined view.
Imports garleDor.Data.Services
Imports garleDor.Data.Services.Pool
Imports garleDor.Data.DataContainers
Imports garleDor.Data.Requests
Imports garleDor.Abstracts
Imports garleDor.Interfaces

Imports garleDor.Core.IOApplication
Imports System.Xml.Linq
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Namespace Core
<Serializable()> _
Public NotInheritable Class AccountApplication
    Inherits BaseApplication
    Implements IAddInAccountApplicationInterface
    ''' <summary>
    ''' Raised only through NotifyAccountGroupChange.
    ''' </summary>
    Public Event OnNotifyAccountGroupChange()

    Public Sub New(ByVal e As MasterApplication)
        MyBase.New(e)
    End Sub
    Public Property MarketValueMeter As List(Of MarketValueMeter) = New List(Of MarketValueMeter)()
    ''' <summary>
    ''' Stores whose last LoadAndStoreData threw. An entry blocks SaveData for that store, so a
    ''' failed read is not replaced by the contents of an empty or partly filled pool.
    ''' </summary>
    Private ReadOnly mUnreadStores As New HashSet(Of EnumDataStore)()

    ''' <summary>
    ''' Returns the shared pool collection itself, so adding to or removing from it changes the
    ''' group pool directly.
    ''' </summary>
    Public ReadOnly Property AccountGroups As ObservableCollection(Of BaseAbstract)
        Get
            Return Master.DataManager.AppPools.Item(DataPoolManager.EnumAppDataContainers.App_Account_Groups)
        End Get
    End Property
    Friend Sub NotifyAccountGroupChange()
        RaiseEvent OnNotifyAccountGroupChange()
    End Sub
    Friend Sub AddNewGroup()
        ' The new group goes into the watched collection, so OnColChange saves the group store
        ' right away.
        AccountGroups.Add(New AccountGroup())
    End Sub
    ''' <summary>
    ''' Removes every group whose ItemGUID matches g, including duplicates, and skips Nothing
    ''' entries.
    ''' </summary>
    Public Sub RemoveGroup(ByVal g As AccountGroup)
        Dim tmp = Master.DataManager.AppPools.Item(DataPoolManager.EnumAppDataContainers.App_Account_Groups)
        ' ToList takes a snapshot first, because removing items while enumerating the live
        ' collection would throw. Each removal raises CollectionChanged, so the store is saved
        ' once per removed group.
        tmp.Where(Function(x) x IsNot Nothing AndAlso x.ItemGUID = g.ItemGUID).ToList.ForEach(Sub(x) tmp.Remove(x))
        tmp = Nothing
    End Sub
    Friend Sub SaveAccountGroups()
        SaveData(EnumDataStore.Account_Groups)
    End Sub
    Friend Sub SaveAll()
        SaveAccountGroups()
        SaveData(EnumDataStore.Accounts)
    End Sub

    ''' <summary>
    ''' Groups are loaded before accounts. Each call clears its pool and refills it from its own
    ''' store.
    ''' </summary>
    Private Sub CombineAccounts()
        LoadAndStoreData(EnumDataStore.Account_Groups)
        LoadAndStoreData(EnumDataStore.Accounts)
    End Sub
    Public Function GetCombinedAccountsListPerLicenseAndAvailability() As List(Of AccountBase)
        Return GetCombinedAccountsList(True, True, True)
    End Function
    Friend Function GetCombinedAccountsList(ByVal iShowLiveAccounts As Boolean, ByVal iShowGroupedAccounts As Boolean) As List(Of AccountBase)
        Return GetCombinedAccountsList(iShowLiveAccounts, iShowGroupedAccounts, False)
    End Function
    Friend Function GetCombinedAccountsList(ByVal iShowLiveAccounts As Boolean, ByVal iShowGroupedAccounts As Boolean, ByVal ShowOnlyFilledGroups As Boolean) As List(Of AccountBase)
        ' A request is narrowed by the licence. For example, iShowLiveAccounts = True with
        ' IsAtLeastActiveTrader = False leaves out all live accounts.
        iShowLiveAccounts = iShowLiveAccounts AndAlso (Master.Applications.LIC.IsAtLeastActiveTrader)
        iShowGroupedAccounts = iShowGroupedAccounts AndAlso Master.Applications.LIC.IsAtLeastMax
        Dim advisorCount As Integer = Master.Applications.LIC.AdvisorAccounts
        ' The result is always practice accounts first, then live, then groups. The live filter
        ' does not depend on the account, so live accounts are either all included or all left
        ' out. When only filled groups are asked for, groups are included only when they hold accounts.
        Return Enumerable.Cast(Of AccountBase)(GetPracticeAccounts()) _
                        .Concat(Enumerable.Cast(Of AccountBase)(From x As Account In GetLiveAccounts() Where iShowLiveAccounts)) _
                        .Concat(Enumerable.Cast(Of AccountBase)(From gx As AccountGroup In GetGroupAccounts() _
                                                               Where iShowGroupedAccounts AndAlso (Not ShowOnlyFilledGroups OrElse gx.HasAccounts))).ToList
    End Function
    Friend Sub SaveData(ByVal u As EnumDataStore)

        ' Nothing is written while the account-list pool holds no items.
        If Master.DataManager.PoolOfAccountLists.Items.Count = 0 Then Return
        ' A store that could not be read is not overwritten.
        If mUnreadStores.Contains(u) Then Return

        Dim appData As DataPoolManager.EnumAppDataContainers
        Select Case u
            Case EnumDataStore.Account_Groups
                appData = DataPoolManager.EnumAppDataContainers.App_Account_Groups
            Case EnumDataStore.Accounts
                appData = DataPoolManager.EnumAppDataContainers.App_Live_Accounts
            Case Else
                ' Only the group and account stores map to a pool. Any other store value writes
                ' nothing.
                Return
        End Select
        Dim xml As New XDocument
        Dim config As XElement = SuperSubBaseAbstract.CreateNewXElement(Me)
        ' ToList iterates over a snapshot. Each item is written as one child of the root element
        ' and then marked clean.
        For Each a As BaseAbstract In Master.DataManager.AppPools.Item(appData).ToList
            config.Add(DirectCast(a, SuperSubBaseAbstract).Save)
            a.IsDirty = False
        Next

        xml.Add(config)
        ' The whole document replaces the store through the IO application.
        Master.Applications.IO.SaveStore(u, xml)
    End Sub
    Private Sub LoadAndStoreData(ByVal u As EnumDataStore)
        Try
            Dim doc As XDocument = Load(u)
            Dim appData As DataPoolManager.EnumAppDataContainers
            Select Case u
                Case EnumDataStore.Account_Groups
                    appData = DataPoolManager.EnumAppDataContainers.App_Account_Groups
                Case EnumDataStore.Accounts
                    appData = DataPoolManager.EnumAppDataContainers.App_Live_Accounts
            End Select

            ' The pool is cleared even when Load returns Nothing. In that case the pool stays
            ' empty and the store still counts as read.
            Master.DataManager.AppPools.Item(appData).Clear()
            If doc IsNot Nothing Then
                Dim stored = Master.DataManager.AppPools.Item(appData)
                Dim loadedItem As BaseAbstract = Nothing
                ' Each child of the root becomes one new AccountGroup or Account, filled by its
                ' own Load from that element.
                For Each a As XElement In doc.Root.Elements
                    Select Case appData
                        Case DataPoolManager.EnumAppDataContainers.App_Account_Groups
                            loadedItem = New AccountGroup()
                        Case DataPoolManager.EnumAppDataContainers.App_Live_Accounts
                            loadedItem = New Account()
                    End Select

                    DirectCast(loadedItem, SuperSubBaseAbstract).Load(a)
                    stored.Add(loadedItem)
                Next
            End If
            ' A successful load lifts any earlier save block for this store.
            mUnreadStores.Remove(u)
        Catch
            ' Any exception from loading or parsing marks the store as unread, so SaveData will
            ' not overwrite it.
            mUnreadStores.Add(u)
        End Try
    End Sub

    Private Sub OnNotifyStore_CollectionChange(ByVal b2 As Object, ByVal b As NotifyCollectionChangedEventArgs)
        SaveData(EnumDataStore.Account_Groups)
    End Sub
    ''' <summary>
    ''' Assigning this WithEvents field attaches OnColChange to the group collection.
    ''' </summary>
    Private WithEvents App_Account_Groups1 As System.Collections.ObjectModel.ObservableCollection(Of garleDor.Abstracts.BaseAbstract)
    Public Overrides Sub Start()
        MyBase.Start()
        ' Practice accounts come from configuration, not from a store.
        CreateAccountCol()
        CombineAccounts()
        ' Assigned after the groups are loaded, so the items added during loading cause no saves.
        App_Account_Groups1 = Master.DataManager.AppPools.Item(DataPoolManager.EnumAppDataContainers.App_Account_Groups)
    End Sub

    Friend ReadOnly Property Accounts As ObservableCollection(Of BaseAbstract)
        Get
            Return Master.DataManager.AppPools.Item(DataPoolManager.EnumAppDataContainers.App_Practice_Accounts)
        End Get
    End Property
    ''' <summary>
    ''' Saves the group store on every change to the group collection.
    ''' </summary>
    Private Sub OnColChange(ByVal b2 As Object, ByVal b As NotifyCollectionChangedEventArgs) Handles App_Account_Groups1.CollectionChanged
        SaveData(EnumDataStore.Account_Groups)
    End Sub

    ''' <summary>
    ''' Practice accounts come first, then live accounts, then groups, so GetAccount finds a
    ''' practice account ahead of a live account with the same ID.
    ''' </summary>
    Public Function GetAccounts() As List(Of Account)
        Return GetPracticeAccounts().Concat(GetLiveAccounts()).Concat(GetGroupAccounts()).ToList
    End Function

    Public Function GetAccount(ByVal AccountID As String) As Account
        ' Returns Nothing when no account matches.
        Return (From i In GetAccounts() Where i IsNot Nothing AndAlso i.accountID = AccountID).FirstOrDefault
    End Function
    Public Function GetPracticeAccounts() As List(Of Account)
        ' CType throws if a pool item is not an Account.
        Return (From i In Master.DataManager.AppPools.Item(DataPoolManager.EnumAppDataContainers.App_Practice_Accounts).ToList Select CType(i, Account)).ToList
    End Function
    Public Function GetLiveAccounts() As List(Of Account)
        ' Live accounts are read from the AccountList service pool, not from the App_Live_Accounts
        ' container that LoadAndStoreData fills.
        Return (From i In Master.DataManager.Pools.Item(DataPoolManager.EnumServicesSubTypes.AccountList).Items.ToList Select CType(i, Account)).ToList
    End Function
    Public Function GetGroupAccounts() As List(Of AccountGroup)
        Return (From i In Master.DataManager.AppPools.Item(DataPoolManager.EnumAppDataContainers.App_Account_Groups).ToList Select CType(i, AccountGroup)).ToList
    End Function
    Public Function GetAccountBalance(ByVal AccountID As String) As AccountBalance
        ' Returns the first non-Nothing balance in that account's balance pool, or Nothing if
        ' there is none.
        Return (From b As AccountBalance In Master.DataManager.PoolOfAccountBalance(AccountID).Items Where b IsNot Nothing).FirstOrDefault
    End Function
    Public Sub RequestAccountBalanceUpdate(ByVal o As OrderList)
        RequestAccountBalanceUpdate(o.accountID, o.BrokerID)
    End Sub
    Public Sub RequestAccountBalanceUpdate(ByVal AccountID As String, ByVal BrokerID As String)
        ' The request carries a new Account built only from the ID and broker. The balance arrives
        ' later through the data manager, not as a return value.
        GetMaster.DataManager.AddToRequest(New AccountBalanceRequest(New Account(AccountID, BrokerID)))
    End Sub
    Private Sub CreateAccountCol()
        ' Appends to the practice pool without clearing it first.
        For Each x In Master.Applications.Config.Practice_Account.GetAllPracticeAccounts
            Accounts.Add(x)
        Next
    End Sub
    Public Function GetIntradayDetail(ByVal AccountID As String) As IntradayDetails
        Return Master.Applications.Order.GetIntradayDetail(AccountID)
    End Function
End Class
End Namespace
