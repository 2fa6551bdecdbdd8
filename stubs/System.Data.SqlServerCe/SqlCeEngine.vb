' Stand-in for System.Data.SqlServerCe.SqlCeEngine (SQL Server Compact, not served): makes and
' compacts the SQLite database file that LocalConnectionString names.
Public Class SqlCeEngine

    Public Property LocalConnectionString As String

    ''' <summary>Like SQL CE, an existing file is not overwritten: that fails.</summary>
    Public Sub CreateDatabase()
        Using con As New SqliteConnection(SqlCeConnection.ToSqlite(LocalConnectionString, SqliteOpenMode.ReadWriteCreate))
            If IO.File.Exists(con.DataSource) Then Throw New InvalidOperationException("The database file already exists: " & con.DataSource)
            con.Open()
            Using cmd As New SqliteCommand("PRAGMA user_version = 0", con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Reclaims the file's free pages.</summary>
    Public Sub Shrink()
        Using con As New SqlCeConnection(LocalConnectionString)
            con.Open()
            Using cmd As New SqliteCommand("VACUUM", con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
