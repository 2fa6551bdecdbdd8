' Stand-in for System.Data.SqlServerCe.SqlCeConnection (SQL Server Compact, not served): a SQLite
' connection to the database file that the SQL CE connection string names. A SQL CE password
' encrypts the file; plain SQLite has no encryption, so the password is not used. On opening it
' registers SQL CE's CONVERT for the forms garleDor sends (SqlCeCommand passes the type as text).
Imports System.Globalization

Public Class SqlCeConnection
    Inherits SqliteConnection

    Public Sub New()
    End Sub

    Public Sub New(connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    ''' <summary>Takes a SQL CE string ("Data Source='a.sdf'; LCID=1033; Password='x';").</summary>
    Public Overrides Property ConnectionString As String
        Get
            Return MyBase.ConnectionString
        End Get
        Set(value As String)
            MyBase.ConnectionString = ToSqlite(value, SqliteOpenMode.ReadWrite)
        End Set
    End Property

    ''' <summary>
    ''' Like SQL CE, opening a file that does not exist fails (SqlCeEngine.CreateDatabase makes
    ''' it), and nothing is pooled, so Close releases the file.
    ''' </summary>
    Friend Shared Function ToSqlite(sqlCeConnectionString As String, mode As SqliteOpenMode) As String
        Dim ce As New DbConnectionStringBuilder With {.ConnectionString = sqlCeConnectionString}
        Dim lite As New SqliteConnectionStringBuilder With {.Mode = mode, .Pooling = False}
        If ce.ContainsKey("Data Source") Then lite.DataSource = CStr(ce("Data Source"))
        Return lite.ConnectionString
    End Function

    Public Overrides Sub Open()
        MyBase.Open()
        CreateFunction(Of String, String, String)("CONVERT", Function(type, value) Convert(type, value, 0))
        CreateFunction(Of String, String, Integer, String)("CONVERT", AddressOf Convert)
    End Sub

    ''' <summary>
    ''' CONVERT(DATETIME, text) gives the date, read as the program writes it (ToShortDateString, the
    ''' current culture), in the form SQLite keeps dates in; CONVERT(nvarchar(n),
    ''' date, 101) gives it as mm/dd/yyyy; other text conversions give the value as text.
    ''' </summary>
    Private Shared Function Convert(type As String, value As String, style As Integer) As String
        If value Is Nothing Then Return Nothing
        If type.StartsWith("datetime", StringComparison.OrdinalIgnoreCase) Then Return Date.Parse(value).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture)
        If style = 101 Then Return Date.Parse(value, CultureInfo.InvariantCulture).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
        Return value
    End Function

    Public Overrides Function CreateCommand() As SqliteCommand
        Return New SqlCeCommand With {.Connection = Me}
    End Function

    ''' <summary>
    ''' The "Tables" collection as SQL CE gives it (TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME,
    ''' TABLE_TYPE); restriction 2 is the table name, 3 the table type.
    ''' </summary>
    Public Overrides Function GetSchema(collectionName As String, restrictionValues As String()) As DataTable
        If Not String.Equals(collectionName, "Tables", StringComparison.OrdinalIgnoreCase) Then
            Return MyBase.GetSchema(collectionName, restrictionValues)
        End If
        Dim tables As New DataTable("Tables")
        For Each column In {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE"}
            tables.Columns.Add(column, GetType(String))
        Next
        Dim name As String = If(restrictionValues IsNot Nothing AndAlso restrictionValues.Length > 2, restrictionValues(2), Nothing)
        Dim type As String = If(restrictionValues IsNot Nothing AndAlso restrictionValues.Length > 3, restrictionValues(3), Nothing)
        Using cmd As New SqliteCommand("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%' AND (@name IS NULL OR name = @name COLLATE NOCASE)", Me)
            cmd.Parameters.AddWithValue("@name", If(CObj(name), DBNull.Value))
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    If type Is Nothing OrElse type = "TABLE" Then tables.Rows.Add(Nothing, Nothing, reader.GetString(0), "TABLE")
                End While
            End Using
        End Using
        Return tables
    End Function
End Class
