Imports garleDor.Abstracts
Imports garleDor.Core
Imports Xunit

' At logout the desk saves its practice stores (Order.SaveAllData -> SavePracticeList_ReRoute);
' the next start loads them back (Order.Start -> LoadAllData). The stores are written beside the
' program (IOApplication.GetApplicationPathFolder, no other folder can be set), so the test removes
' them when it ends. A store that can't be written goes to the event log.
Public Class PracticeSaveLoadTests

    <Fact>
    Public Sub AFilledPracticeOrderAndItsPositionComeBackAfterANewStart()
        Dim m = NewMaster()
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        PracticeFillTests.QueueBuy(m, acct, 9.9D, 10D)
        Try
            m.Applications.Order.SaveAllData()

            Dim n = NewMaster()
            n.Applications.Order.Start()
            Dim row = CType(Assert.Single(n.DataManager.PoolOfOrderList(acct).Items), OrderList)
            Assert.Equal(100D, row.filledQuantity)
            Assert.Equal(10D, row.executedPrice, 4)
            Assert.Equal(100D, CType(Assert.Single(n.DataManager.PoolOfAccountPositions(acct).Items), AccountPosition).qty)
        Finally
            For Each s In {IOApplication.EnumDataStore.Prepared_ORders, IOApplication.EnumDataStore.PracticeAccount_OrderList, IOApplication.EnumDataStore.OrderQue, IOApplication.EnumDataStore.PracticeAccount_Positions}
                m.Applications.IO.DeleteStore(m.Applications.IO.GetStoreFileName(s), Addin.AddInSystemInfoApplication.EnumSubDirectory.Common_Setting)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub AStoreThatCannotBeWrittenIsReportedInTheEventLog()
        ' A file stands where the store's folder would go.
        Dim m = NewMaster()
        Dim blocker = m.Applications.IO.GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Common_Setting) & "Blocked"
        IO.File.WriteAllText(blocker, "")
        Try
            m.Applications.IO.SaveStore("Blocked\Store.xml", Addin.AddInSystemInfoApplication.EnumSubDirectory.Common_Setting, "<Store />")
            Assert.EndsWith("Store.xml", Assert.Single(m.Applications.Monitor.LogItems.Values).Source)
        Finally
            IO.File.Delete(blocker)
        End Try
    End Sub
End Class
