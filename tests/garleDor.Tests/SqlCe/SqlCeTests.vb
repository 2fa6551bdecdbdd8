Imports System.Data
Imports System.Data.SqlServerCe
Imports Xunit

' The back-test and sentiment databases' path: 008's DBConnection_SQL_CE_Class over SQL CE (run on SQLite).
Public Class SqlCeTests
    <Fact>
    Public Sub ADatabaseIsCreatedFilledAndReadThroughTheProgramsConnectionClass()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".sdf")
        Try
            Dim engine As New SqlCeEngine With {.LocalConnectionString = DBConnection_SQL_CE_Class.GetSQLConnectionString(path, Nothing)}
            engine.CreateDatabase()
            Dim db As New DBConnection_SQL_CE_Class With {.DBLocation = path}
            db.SQL = "CREATE TABLE [Sentiment] (" & vbLf & "[ItemGUID] [nvarchar] (36) PRIMARY KEY NOT NULL, [Title] [nvarchar] NULL, [Live] [bit] NULL" & vbLf & ")"
            Assert.Null(db.ExecuteDB(DBConnection_SQL_CE_Class.EnumDataReturnType.EnumDataReturnType_DataTable))
            db.SQL = "INSERT INTO [Sentiment] ([ItemGUID], [Title], [Live]) VALUES ('a', 'up', 1)"
            db.ExecuteDB(DBConnection_SQL_CE_Class.EnumDataReturnType.EnumDataReturnType_DataTable)

            Assert.True(DBConnection_SQL_CE_Class.TableExists(path, "Sentiment", Nothing))
            Assert.False(DBConnection_SQL_CE_Class.TableExists(path, "Missing", Nothing))
            Assert.True(DBConnection_SQL_CE_Class.FieldExist("Sentiment", "Live", db.GetConnectionString))
            db.SQL = "SELECT TOP 1 * FROM Sentiment WHERE ItemGUID='a'"
            Dim table As DataTable = db.ExecuteDB(DBConnection_SQL_CE_Class.EnumDataReturnType.EnumDataReturnType_DataTable)
            Assert.Equal("up", table.Rows(0)("Title"))
            Assert.Equal(True, table.Rows(0)("Live"))
            Assert.Equal(0, db.ErrorNumber)
        Finally
            IO.File.Delete(path)
        End Try
    End Sub
End Class
