Imports Xunit

' A back-test database made before the trades table kept each trade's orderType: at version 25, its
' BackTestOrderList without that column.
Public Class BackTestDatabaseUpgradeTests
    <Fact>
    Public Sub AnOlderDatabaseGainsTheOrderTypeColumnSoItsTradesReadBackWithTheirType()
        Using day As New BackTestRunTests
            Dim db = day.bt.Master.Applications.Database
            db.Execute("garleDor_BackTest", "ALTER TABLE [BackTestOrderList] DROP COLUMN [orderType]", Nothing)
            db.Execute("garleDor_BackTest", "UPDATE [VersionInfo] SET [Version] = '25'", Nothing)
            day.RunPrivate("InitializeDatabase")
            day.ADaysTradesAreStoredAndReadBackByTheRunsSummaries()
        End Using
    End Sub
End Class
