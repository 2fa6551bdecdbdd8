Imports System.Data
Imports System.Data.SqlServerCe
Imports Xunit

' The back-test and sentiment databases' path: 008's DBConnection_SQL_CE_Class over SQL CE (run on SQLite).
Public Class SqlCeTests
    ' A new database file at path and the program's connection class on it.
    Private Shared Function CreateDatabase(path As String) As DBConnection_SQL_CE_Class
        ' The engine's connection string comes from the class's own GetSQLConnectionString, so the
        ' file is created the way the class later opens it. The database must exist before any
        ' ExecuteDB call, because the class is only given the path.
        Dim engine As New SqlCeEngine With {.LocalConnectionString = DBConnection_SQL_CE_Class.GetSQLConnectionString(path, Nothing)}
        engine.CreateDatabase()
        ' Only DBLocation is set, so every later query connects through this path.
        Return New DBConnection_SQL_CE_Class With {.DBLocation = path}
    End Function

    <Fact>
    Public Sub ADatabaseIsCreatedFilledAndReadThroughTheProgramsConnectionClass()
        ' A GUID-named file under the temp folder keeps repeated or parallel runs from sharing a
        ' database. The Finally deletes it even when an assertion fails.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".sdf")
        Try
            Dim db = CreateDatabase(path)
            db.SQL = "CREATE TABLE [Sentiment] (" & vbLf & "[ItemGUID] [nvarchar] (36) PRIMARY KEY NOT NULL, [Title] [nvarchar] NULL, [Live] [bit] NULL" & vbLf & ")"
            ' A CREATE TABLE yields no rows, and ExecuteDB is expected to return Nothing for it
            ' even though a DataTable is asked for.
            Assert.Null(db.ExecuteDB(DBConnection_SQL_CE_Class.EnumDataReturnType.EnumDataReturnType_DataTable))
            db.SQL = "INSERT INTO [Sentiment] ([ItemGUID], [Title], [Live]) VALUES ('a', 'up', 1)"
            db.ExecuteDB(DBConnection_SQL_CE_Class.EnumDataReturnType.EnumDataReturnType_DataTable)

            ' TableExists and FieldExist are Shared and take a path or a connection string rather
            ' than the instance, so they check what the instance's statements left in the file.
            Assert.True(DBConnection_SQL_CE_Class.TableExists(path, "Sentiment", Nothing))
            Assert.False(DBConnection_SQL_CE_Class.TableExists(path, "Missing", Nothing))
            Assert.True(DBConnection_SQL_CE_Class.FieldExist("Sentiment", "Live", db.GetConnectionString))
            db.SQL = "SELECT TOP 1 * FROM Sentiment WHERE ItemGUID='a'"
            Dim table As DataTable = db.ExecuteDB(DBConnection_SQL_CE_Class.EnumDataReturnType.EnumDataReturnType_DataTable)
            Assert.Equal("up", table.Rows(0)("Title"))
            ' The bit column comes back as the Boolean True, not as the number 1.
            Assert.Equal(True, table.Rows(0)("Live"))
            ' ErrorNumber stays 0 when none of the calls above failed.
            Assert.Equal(0, db.ErrorNumber)
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub RowsReadThroughExecuteDBAreSavedByUpdate()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".sdf")
        Try
            Dim db = CreateDatabase(path)
            db.SQL = "CREATE TABLE [Sentiment] ([ItemGUID] [nvarchar] (36) PRIMARY KEY NOT NULL, [Title] [nvarchar] NULL)"
            db.ExecuteDB(DBConnection_SQL_CE_Class.EnumDataReturnType.EnumDataReturnType_DataTable)
            db.SQL = "INSERT INTO [Sentiment] ([ItemGUID], [Title]) VALUES ('a', 'up')"
            db.ExecuteDB(DBConnection_SQL_CE_Class.EnumDataReturnType.EnumDataReturnType_DataTable)

            db.SQL = "SELECT * FROM Sentiment"
            ' The DataTable returned here is the one that Update later writes back.
            Dim table As DataTable = db.ExecuteDB(DBConnection_SQL_CE_Class.EnumDataReturnType.EnumDataReturnType_DataTable)
            ' Only the in-memory row changes here; the file is untouched until Update runs.
            table.Rows(0)("Title") = "down"
            ' Update takes no arguments, so it works from what the preceding ExecuteDB left in the
            ' instance. The edited table must therefore be the one that call returned.
            db.Update()

            ' db.SQL still holds the SELECT, so this call rereads the row from the file.
            Dim reread As DataTable = db.ExecuteDB(DBConnection_SQL_CE_Class.EnumDataReturnType.EnumDataReturnType_DataTable)
            Assert.Equal("down", reread.Rows(0)("Title"))
            Assert.Equal(0, db.ErrorNumber)
        Finally
            IO.File.Delete(path)
        End Try
    End Sub
End Class
