Imports System.Data
Imports System.Data.SqlServerCe
Imports garleDor.Abstracts
Imports garleDor.Core
Imports Xunit

' A back-test's runs in its database: 008's DatabaseApplication over SQL CE (run on SQLite).
Public Class BackTestRunDatabaseTests
    <Fact>
    Public Sub ASecondSaveUpdatesTheRunAndKeepTopNKeepsTheBestRuns()
        ' A temp folder ending in a separator holds the database files and is removed in Finally.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString()) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(folder)
        Try
            ' The database folder comes from the running program (MasterApplication holds WPF types).
            Dim db As New DatabaseApplication(Nothing)
            ' The constructor is given Nothing, so the private database folder is set by
            ' reflection.
            GetType(DatabaseApplication).GetField("_DB_Folder", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(db, folder)
            db.CreateNewDataBase("BT")
            db.CreateNewTable("BT", New BackTestRun, Nothing)

            Dim run As New BackTestRun With {.BackTestGUID = "bt"}
            ' Saving the same run twice leaves a single row, updated to profit 12.5 and 3 wins.
            db.SaveObject("BT", run, Nothing)
            run.Profit = 12.5D
            run.Wins = 3
            db.SaveObject("BT", run, Nothing)
            Dim rows As DataTable = db.Execute("BT", "SELECT * FROM BackTestRun", Nothing)
            Assert.Equal(1, rows.Rows.Count)
            Assert.Equal(12.5D, CDec(rows.Rows(0)("Profit")))
            Assert.Equal(3D, CDec(rows.Rows(0)("Wins")))

            ' Three new runs add profits of −4, 30 and 7 beside 12.5. The delete keeps the two
            ' rows with the highest profit, leaving 30 and 12.5.
            For Each p In {-4D, 30D, 7D}
                db.SaveObject("BT", New BackTestRun With {.BackTestGUID = "bt", .Profit = p}, Nothing)
            Next
            ' BackTestApplication's "keep the top 2 runs".
            db.Execute("BT", " DELETE FROM BackTestRun  WHERE  (NOT  (  ItemGUID IN  (SELECT  TOP (2)     ItemGUID  FROM          BackTestRun  ORDER BY Profit DESC  )  )  ) ", Nothing)
            rows = db.Execute("BT", "SELECT Profit FROM BackTestRun ORDER BY Profit DESC", Nothing)
            Assert.Equal({30D, 12.5D}, rows.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Profit"))).ToArray())
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Sub
End Class
