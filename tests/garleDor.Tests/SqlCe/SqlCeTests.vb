Imports System.Data
Imports System.Data.SqlServerCe
Imports Xunit

' The back-test and sentiment databases' path through SQL CE (run on SQLite), with the calls and
' SQL forms of DBConnection_SQL_CE_Class and DatabaseApplication.
Public Class SqlCeTests
    <Fact>
    Public Sub ADatabaseIsCreatedFilledAndUpdatedThroughTheCommandBuilder()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".sdf")
        Dim cnn = String.Format("Data Source='{0}'; LCID=1033; ", path)
        Try
            Dim engine As New SqlCeEngine With {.LocalConnectionString = cnn}
            engine.CreateDatabase()
            Assert.Throws(Of InvalidOperationException)(Sub() engine.CreateDatabase())

            Using con As New SqlCeConnection(cnn)
                con.Open()
                Call New SqlCeCommand("CREATE TABLE [Sentiment] (" & vbLf & "[ItemGUID] [nvarchar] (36) PRIMARY KEY NOT NULL, [Title] [nvarchar] NULL, [Score] [float] NULL, [Live] [bit] NULL" & vbLf & ")", con).ExecuteNonQuery()
                Dim insert As New SqlCeCommand("INSERT INTO [Sentiment] ([ItemGUID], [Title], [Score]) VALUES ('a', @title, 1.5)", con)
                insert.Parameters.AddWithValue("@title", "it's up")
                insert.ExecuteNonQuery()
                Assert.Equal(1, con.GetSchema("Tables", {Nothing, Nothing, "Sentiment", Nothing}).Rows.Count)
                Assert.Equal(0, con.GetSchema("Tables", {Nothing, Nothing, "Missing", Nothing}).Rows.Count)
            End Using

            Dim adapter As New SqlCeDataAdapter("Select TOP 1 * FROM Sentiment WHERE ItemGUID='a'", cnn)
            Dim table As New DataTable
            adapter.Fill(table)
            Assert.Equal("it's up", table.Rows(0)("Title"))
            Assert.Equal(GetType(Boolean), table.Columns("Live").DataType)

            Dim builder As New SqlCeCommandBuilder(adapter)
            adapter.InsertCommand = builder.GetInsertCommand
            adapter.UpdateCommand = builder.GetUpdateCommand
            adapter.DeleteCommand = builder.GetDeleteCommand
            table.Rows(0)("Score") = 2.5
            table.Rows.Add("b", "new", 3.0, True)
            adapter.Update(table)

            Dim all As New DataTable
            Call New SqlCeDataAdapter("Select * FROM Sentiment ORDER BY ItemGUID", cnn).Fill(all)
            Assert.Equal({2.5, 3.0}, all.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Score"))).ToArray())
            engine.Shrink()
        Finally
            IO.File.Delete(path)
        End Try
    End Sub
End Class
