' Wraps database access, mostly for SQL Server Compact files. Callers set DBType, DBLocation,
' DBPwd and SQL, then call ExecuteDB. For the compact provider, ExecuteDB opens a connection, runs
' the statement, and keeps the filled DataSet and its adapter in two private fields. The Update
' overloads reuse that stored adapter: they build insert, update and delete commands from its
' SELECT to write changed rows back, so ExecuteDB has to run before them. Every caught error goes
' through FallDB, which records it and throws only when ShowErrorInBrowser is set. Shared helpers
' create, shrink and inspect compact files, and ToString and FromString round-trip the connection
' settings as pipe-separated text.
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports System.Data.Odbc
Imports System.Data.Common

Public NotInheritable Class DBConnection_SQL_CE_Class
    Implements IDisposable
    ''' <summary>
    ''' DataSet from the last ExecuteDB call; Update(AllTables), the DataSet property and Dispose
    ''' all read it.
    ''' </summary>
    Private m_DBDataSet As DataSet
    ''' <summary>
    ''' Adapter from the last ExecuteDB call; Update(oDataTable) builds its write commands from this
    ''' adapter's SELECT.
    ''' </summary>
    Private m_DBDataAdapter As SqlCeDataAdapter
    ''' <summary>
    ''' ToString and FromString save and restore these numeric values, so renumbering a member
    ''' changes how saved strings are read back.
    ''' </summary>
    Public Enum EnumDataProviderType
        EnumDataProviderType_Unknown = 0
        EnumDataProviderType_Access = 1
        EnumDataProviderType_ODBC = 2
        EnumDataProviderTypeSQL = 3
        EnumDataProviderType_ORACLE = 4
        EnumDataProviderType_SQL_CE = 6
    End Enum
    ''' <summary>
    ''' Any value outside these three makes ExecuteDB return Nothing without touching the database.
    ''' </summary>
    Public Enum EnumDataReturnType
        EnumDataReturnType_DataSet = &H2
        EnumDataReturnType_DataAdapter = &H3
        EnumDataReturnType_DataTable = &H4
    End Enum
    Private Enum tes_DBConnection As Integer
        tes_ArgumentException = 0
        Invalidtablename = 1
        InvalidaCommandState = 2
        tes_TableExist = 10
        tes_TableNOTExist = 11
    End Enum
    Public Property Pooling As Boolean
    ''' <summary>
    ''' When True, FallDB throws a new Exception carrying the description; when False, errors are
    ''' only stored in ErrorNumber and ErrorDescription and the calling method carries on.
    ''' </summary>
    Public Property ShowErrorInBrowser As Boolean

    ''' <summary>
    ''' Gives the literal used for a Boolean false in SQL text: "False" for Access and "0" for every
    ''' other provider, SQL CE included.
    ''' </summary>
    Public Function FalseText() As String
        Select Case Me.DBType
            Case DBConnection_SQL_CE_Class.EnumDataProviderType.EnumDataProviderType_Access
                Return "False"
            Case Else
                Return "0"
        End Select
    End Function
    Public Function TrueText() As String
        Select Case Me.DBType
            Case DBConnection_SQL_CE_Class.EnumDataProviderType.EnumDataProviderType_Access
                Return "True"
            Case Else
                Return "1"
        End Select
    End Function

    ''' <summary>
    ''' Both sides are upper-cased, so the match ignores case; for example "oracle" gives ORACLE. No
    ''' text maps to SQL_CE, and anything unmatched gives Unknown.
    ''' </summary>
    Public Function GetDBTypeFromString(ByVal SqlAccessOracleODBCNameString As String) As EnumDataProviderType
        Select Case SqlAccessOracleODBCNameString.ToUpper
            Case "SQL".ToUpper()
                Return EnumDataProviderType.EnumDataProviderTypeSQL
            Case "Access".ToUpper()
                Return EnumDataProviderType.EnumDataProviderType_Access
            Case "Oracle".ToUpper()
                Return EnumDataProviderType.EnumDataProviderType_ORACLE
            Case "ODBC".ToUpper()
                Return EnumDataProviderType.EnumDataProviderType_ODBC
            Case Else
                Return EnumDataProviderType.EnumDataProviderType_Unknown
        End Select
    End Function
    ''' <summary>
    ''' Set only by FallDB; the exception overloads always store 1.
    ''' </summary>
    Public Property ErrorNumber As Integer
    Public Property ErrorDescription As String
    Public Property DataReturnType As EnumDataReturnType
    Public Property DBPwd As String
    ''' <summary>
    ''' Builds the string for the current DBType, stores it in ConnectionString and also returns it.
    ''' For Access, ODBC and unknown types, a DBUid of Nothing is replaced by a default and DBPwd is
    ''' cleared, so this call changes those properties too.
    ''' </summary>
    Public Function GetConnectionString() As String
        Dim ODBC_Dataname As String = Nothing
        Select Case Me.DBType
            Case EnumDataProviderType.EnumDataProviderType_SQL_CE
                ConnectionString = GetSQLConnectionString(Me.DBLocation, Me.DBPwd)
            Case EnumDataProviderType.EnumDataProviderType_Access
                If IsNothing(DBUid) Then 'Provides default value for Access DB
                    DBUid = "Admin"
                    DBPwd = Nothing
                End If
                ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Me.DBLocation
            Case EnumDataProviderType.EnumDataProviderType_ODBC
                If IsNothing(DBUid) Then
                    DBUid = "sa"
                    DBPwd = Nothing
                End If
                'DSN=DataBasename;UID=;PWD=
                ConnectionString = ODBC_Dataname
            Case EnumDataProviderType.EnumDataProviderTypeSQL
                ConnectionString = "provider=SQLOLEDB.1;" & "Data Source=" & Me.DBServer
                ConnectionString &= ";initial catalog=" & Me.DBLocation
                ConnectionString &= ";uid=" & Me.DBUid & ";Pwd=" & Me.DBPwd

            Case EnumDataProviderType.EnumDataProviderType_ORACLE
                ConnectionString = "driver={Microsoft ODBC for Oracle};server=" & Me.DBServer
                ConnectionString &= ";database=" & Me.DBLocation
                ConnectionString &= ";uid=" & Me.DBUid & ";Pwd=" & Me.DBPwd

            ' For an unrecognised type, DBLocation is used as the whole connection string.
            Case Else
                If IsNothing(DBUid) Then
                    DBUid = "sa"
                    DBPwd = Nothing
                End If
                ConnectionString = Me.DBLocation

        End Select
        Return ConnectionString
    End Function
    ''' <summary>
    ''' Uses the DataReturnType property as the requested result kind.
    ''' </summary>
    Public Function ExecuteDB() As Object
        ExecuteDB = ExecuteDB(Me.DataReturnType)
    End Function
    ''' <summary>
    ''' Example: Location "data.sdf" and PWD "x" give "Data Source='data.sdf'; LCID=1033;
    ''' Password='x';". With PWD Nothing the password part is left out, and the string ends after
    ''' "LCID=1033; ".
    ''' </summary>
    Public Shared Function GetSQLConnectionString(ByVal Location As String, PWD As String) As String
        Dim LocalPwd As String
        If PWD = Nothing Then
            LocalPwd = Nothing
        Else
            LocalPwd = String.Format("Password='{0}';", PWD)
        End If
        Dim connectionStr As String = String.Format("Data Source='{0}'; LCID=1033; {1}", Location, LocalPwd)
        Return connectionStr
    End Function

    ''' <summary>
    ''' Any failure, such as a missing file or a wrong password, returns False instead of throwing.
    ''' False therefore means either that the table was not found or that the check could not run.
    ''' </summary>
    Public Shared Function TableExists(Path As String, tableName As String, Pwd As String) As Boolean
        Try
            Return TableExists(tableName, GetSQLConnectionString(Path, Pwd))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the overload above, this one lets connection and schema errors reach the caller.
    ''' </summary>
    Public Shared Function TableExists(tblName As String, cnnStr As String) As Boolean

        Dim ConSQL15 As New SqlCeConnection(cnnStr)
        ConSQL15.Open()
        ' Dim restrictions(3) makes four slots, 0 to 3. Slots left as Nothing apply no filter, so
        ' only the table name narrows the schema query.
        Dim restrictions(3) As String
        'index 3 is the table type; we don't want to pass in restrictions for it
        restrictions(2) = tblName 'assign the tablename to index 2
        Dim dt As DataTable = ConSQL15.GetSchema("Tables", restrictions) 'get the tables

        'The 'Tables' collection has the table name and if it's visible.
        'If the number of rows equals one, then we've found our table name
        Dim tableFound As Boolean
        ' One or more schema rows counts as found.
        If dt.Rows.Count = 0 Then
            tableFound = False
        Else
            tableFound = True

        End If
        dt.Dispose()
        ConSQL15.Close()
        ConSQL15.Dispose()
        Return tableFound

    End Function

    ''' <summary>
    ''' Reads at most one row with SELECT TOP 1 *. Fill still creates the table's columns when there
    ''' are no rows, so the check also works on an empty table. Connection errors and a bad table
    ''' name are not caught here.
    ''' </summary>
    Public Shared Function FieldExist(tblName As String, fldName As String, cnnStr As String) As Boolean

        Using ConSQL15 As New SqlCeConnection(cnnStr)
        ConSQL15.Open()

        Dim dbTable As New DataTable
        Dim strSQL As String = "Select TOP 1 * from " & tblName
        Using dbAdapter As New SqlCeDataAdapter(strSQL, ConSQL15)
        dbAdapter.Fill(dbTable)
        End Using

        ' IndexOf gives -1 when no column of that name is present.
        Dim i As Integer = dbTable.Columns.IndexOf(fldName)

        Dim fieldFound As Boolean
        If i = -1 Then
            fieldFound = False
        Else
            fieldFound = True

        End If
        dbTable.Dispose()
        ConSQL15.Close()
        ConSQL15.Dispose()
        Return fieldFound
        End Using

    End Function

    ''' <summary>
    ''' For SQL CE, a SELECT is filled into a DataSet right away and both it and its adapter are
    ''' cached. DataSet mode returns that set and DataTable mode returns its first table.
    ''' DataAdapter mode replaces the cached adapter with a new one built from SQL and
    ''' GetConnectionString, then drops below the Try. For other providers only an adapter is
    ''' created here, and the lower Select fills it. When FallDB records an error without throwing,
    ''' flow continues below with whatever adapter the field already holds.
    ''' </summary>
    Public Function ExecuteDB(ByVal DataReturnType As EnumDataReturnType) As Object
        Select Case DataReturnType
            Case EnumDataReturnType.EnumDataReturnType_DataAdapter, _
            EnumDataReturnType.EnumDataReturnType_DataSet, _
            EnumDataReturnType.EnumDataReturnType_DataTable

                Try
                    Select Case Me.DBType
                        ' The compact path builds its own connection string from DBLocation and
                        ' DBPwd and ignores the ConnectionString property.
                        Case EnumDataProviderType.EnumDataProviderType_SQL_CE
                            'Create a Normal connection and command
                            Dim con As New SqlCeConnection(GetSQLConnectionString(Me.DBLocation, Me.DBPwd))
                            Dim cmd As New SqlCeCommand(Me.SQL, con)
                            Try
                            con.Open()

                            'If data is expected to be returned then retrieve the data using datasets, data tables or data adapters
                            If Not Me.SQL.StartsWith("SELECT", StringComparison.InvariantCultureIgnoreCase) Then
                                ' The SQL setter trims leading whitespace, so any statement not
                                ' beginning with SELECT, in any case, runs here as a non-query. It
                                ' returns Nothing whatever DataReturnType asked for.
                                cmd.ExecuteNonQuery()
                                cmd = Nothing
                                con.Close()
                                con = Nothing
                                Return Nothing
                            End If
                            Dim sqlAdp As New SqlCeDataAdapter(cmd)
                            Dim dt As New DataSet
                            sqlAdp.Fill(dt)
                            Me.m_DBDataSet = dt
                            Me.m_DBDataAdapter = sqlAdp
                            ' The adapter, command and connection are released before Finally
                            ' runs, so Finally does not dispose them. This leaves the cached
                            ' adapter's SelectCommand usable for later Update calls.
                            sqlAdp = Nothing
                            cmd = Nothing
                            con.Close()
                            con = Nothing

                            ' DataAdapter mode has no Return here, so control leaves the Try and
                            ' reaches the shared code below.
                            Select Case DataReturnType
                                Case EnumDataReturnType.EnumDataReturnType_DataAdapter
                                    Me.m_DBDataAdapter = New SqlCeDataAdapter(Me.SQL, Me.GetConnectionString)
                                Case EnumDataReturnType.EnumDataReturnType_DataSet
                                    ' This path returns the DataSet it filled, which the DataSet
                                    ' property also holds.
                                    Return dt
                                Case EnumDataReturnType.EnumDataReturnType_DataTable
                                    If dt IsNot Nothing Then
                                        Return dt.Tables(0)
                                    Else
                                        Return Nothing
                                    End If
                            End Select
                            Finally
                                ' Only objects still referenced are disposed, which happens when
                                ' an exception is thrown before they were cleared above.
                                If cmd IsNot Nothing Then cmd.Dispose()
                                If con IsNot Nothing Then con.Dispose()
                            End Try

                        ' Only an adapter is built from SQL and the provider's connection string;
                        ' the Select below fills it.
                        Case Else
                            Me.m_DBDataAdapter = New SqlCeDataAdapter(Me.SQL, Me.GetConnectionString)
                    End Select
                Catch ex As Exception
                    ' The origin text appended to the message helps trace which step failed.
                    FallDB(ex, "ExecuteDB - DBDataAdapter = New OleDb.OleDbDataAdapter(SQL, GetConnectionString())")
                End Try
                ' Reached by SQL CE in DataAdapter mode, by every other provider, and after an
                ' error that FallDB did not throw.
                If Me.m_DBDataAdapter Is Nothing Then Return Nothing

                ' A fresh DataSet holds only this call's results. In DataAdapter mode the DataSet
                ' property is left empty afterwards.
                Me.m_DBDataSet = New DataSet

                Select Case DataReturnType
                    Case EnumDataReturnType.EnumDataReturnType_DataAdapter
                        Return Me.m_DBDataAdapter
                    Case EnumDataReturnType.EnumDataReturnType_DataSet
                        Try
                            Me.m_DBDataAdapter.Fill(Me.m_DBDataSet)
                        Catch ex As Exception
                            FallDB(ex, "Select Case _DBDataAdapter.Fill(_DBDataSet) -EnumDataReturnType.EnumDataReturnType_DataSet")
                        End Try
                        Return Me.m_DBDataSet
                    ' An empty set, or any error reading it, gives a new empty DataTable instead
                    ' of Nothing, so callers always get a table object.
                    Case EnumDataReturnType.EnumDataReturnType_DataTable
                        Try
                            Me.m_DBDataAdapter.Fill(Me.m_DBDataSet)
                        Catch ex As Exception
                            FallDB(ex, "Select Case _DBDataAdapter.Fill(_DBDataSet) -EnumDataReturnType.EnumDataReturnType_DataTable")
                        End Try
                        Try
                            If Me.m_DBDataSet.Tables.Count > 0 Then
                                Return Me.m_DBDataSet.Tables(0)
                            Else
                                Return New DataTable
                            End If
                        Catch ex As Exception
                            Return New DataTable
                        End Try

                    Case Else
                        Return New DataTable
                End Select

            ' Unknown return types skip the database and return Nothing.
            Case Else
                Return Nothing

        End Select
    End Function
    ''' <summary>
    ''' Returns the exception instead of throwing it. Nothing means the database was created or the
    ''' file already existed.
    ''' </summary>
    Friend Shared Function CreateNewDatabase(Path As String) As Exception
        Return CreateNewDatabase(Path, Nothing)
    End Function
    Friend Shared Function CreateNewDatabase(Path As String, Password As String) As Exception
        ' An existing file is left untouched and counts as success, even if it was made with
        ' another password.
        If IO.File.Exists(Path) Then Return Nothing
        Try
            Dim SCE As New SqlCeEngine
            SCE.LocalConnectionString = GetSQLConnectionString(Path, Password)
            SCE.CreateDatabase()
            SCE = Nothing
            Return Nothing
        Catch ex As Exception
            Return ex
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the file is missing or the engine fails; the engine's exception is
    ''' discarded.
    ''' </summary>
    Friend Shared Function Shrink(Path As String, Password As String) As Boolean
        If Not IO.File.Exists(Path) Then Return False
        Try
            Dim SCE As New SqlCeEngine
            SCE.LocalConnectionString = GetSQLConnectionString(Path, Password)
            SCE.Shrink()
            SCE = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overwritten by every GetConnectionString call.
    ''' </summary>
    Public Property ConnectionString As String
    Public Property DBLocation As String
    Public Property DBServer As String
    ''' <summary>
    ''' Defaults to SQL_CE, so a new instance with DBLocation set goes straight to the compact path.
    ''' </summary>
    Public Property DBType As EnumDataProviderType = EnumDataProviderType.EnumDataProviderType_SQL_CE
    Public Property DBUid As String
    Private m_SQL As String
    ''' <summary>
    ''' Trimming on set is what lets ExecuteDB's SELECT check ignore leading spaces; Nothing is
    ''' stored as Nothing.
    ''' </summary>
    Public Property SQL As String
        Get
            Return m_SQL
        End Get
        Set(value As String)
            If value <> Nothing Then value = value.Trim
            m_SQL = value
        End Set
    End Property
    ''' <summary>
    ''' Copies the connection settings, SQL and return type only. Pooling, ShowErrorInBrowser, the
    ''' error fields and the cached DataSet and adapter are not copied. o must not be Nothing.
    ''' </summary>
    Public Sub CopyFrom(o As DBConnection_SQL_CE_Class)
        Me.DBServer = o.DBServer
        Me.DBType = o.DBType
        Me.DBLocation = o.DBLocation
        Me.DBUid = o.DBUid
        Me.DBPwd = o.DBPwd
        Me.SQL = o.SQL
        Me.ConnectionString = o.ConnectionString
        Me.DataReturnType = o.DataReturnType
    End Sub
    Public Sub CopyTo(ByRef o As DBConnection_SQL_CE_Class)
        o.DBServer = Me.DBServer
        o.DBType = Me.DBType
        o.DBLocation = Me.DBLocation
        o.DBUid = Me.DBUid
        o.DBPwd = Me.DBPwd
        o.SQL = Me.SQL
        o.ConnectionString = Me.ConnectionString
        o.DataReturnType = Me.DataReturnType
    End Sub
    ''' <summary>
    ''' After a compact-provider ExecuteDB in DataSet or DataTable mode this is the filled set;
    ''' after DataAdapter mode it is empty.
    ''' </summary>
    Public ReadOnly Property DataSet As DataSet
        Get
            Return Me.m_DBDataSet
        End Get
    End Property
    Public ReadOnly Property DataAdapter As SqlCeDataAdapter
        Get
            Return Me.m_DBDataAdapter
        End Get
    End Property
    ''' <summary>
    ''' SqlCeCommandBuilder derives the INSERT from the adapter's SelectCommand, so the adapter
    ''' needs one. If building the command fails and FallDB does not throw, Update is still
    ''' attempted.
    ''' </summary>
    Public Sub Insert(oDataAdapter As SqlCeDataAdapter, oDataTable As DataTable)
        Dim oDBCommand As New SqlCeCommandBuilder(oDataAdapter)
        Try
            oDataAdapter.InsertCommand = oDBCommand.GetInsertCommand
        Catch ex As Exception
            FallDB(ex, "Insert(ByRef oDataAdapter As OleDb.OleDbDataAdapter, ByRef oDataTable As DataTable) - InsertCommand - Commands ")
        End Try
        Try
            oDataAdapter.Update(oDataTable)
       Catch ex As Exception
            ' The insert command text is appended, when present, so the failing statement shows in
            ' ErrorDescription.
            FallDB(ex, "Insert(ByRef oDataAdapter As OleDb.OleDbDataAdapter, ByRef oDataTable As DataTable) - oDataAdapter.Update(oDataTable) " & If(oDataAdapter.InsertCommand Is Nothing, "", oDataAdapter.InsertCommand.CommandText))
        End Try


    End Sub
    ''' <summary>
    ''' Each command is built in its own Try. A failure to build one, for example update and delete
    ''' commands on a SELECT without key columns, is recorded without stopping the others or the
    ''' final Update.
    ''' </summary>
    Public Sub Update(oDataAdapter As SqlCeDataAdapter, oDataTable As DataTable)
        Dim oDBCommand As New SqlCeCommandBuilder(oDataAdapter)
        Try
            oDataAdapter.InsertCommand = oDBCommand.GetInsertCommand
        Catch ex As Exception
            FallDB(ex, "Update(ByRef oDataAdapter As OleDb.OleDbDataAdapter, ByRef oDataTable As DataTable) - InsertCommand - Commands ")
        End Try
        Try
            oDataAdapter.UpdateCommand = oDBCommand.GetUpdateCommand
        Catch ex As Exception
            FallDB(ex, "Update(ByRef oDataAdapter As OleDb.OleDbDataAdapter, ByRef oDataTable As DataTable) - UpdateCommand - Commands ")
        End Try
        Try
            oDataAdapter.DeleteCommand = oDBCommand.GetDeleteCommand
        Catch ex As Exception
            FallDB(ex, "Update(ByRef oDataAdapter As OleDb.OleDbDataAdapter, ByRef oDataTable As DataTable) - DeleteCommand - Commands ")
        End Try
        Try
            oDataAdapter.Update(oDataTable)
        Catch ex As Exception
            FallDB(ex, "Update(ByRef oDataAdapter As OleDb.OleDbDataAdapter, ByRef oDataTable As DataTable) - oDataAdapter.Update(oDataTable) " & If(oDataAdapter.InsertCommand Is Nothing, "", oDataAdapter.InsertCommand.CommandText))
        End Try
    End Sub

    ''' <summary>
    ''' Central error sink. The thrown exception carries only the stored description, not the
    ''' original exception.
    ''' </summary>
    Private Sub FallDB(vErrorNumber As Integer, vErrorDescription As String)
        ErrorNumber = vErrorNumber
        ErrorDescription = vErrorDescription
        If Me.ShowErrorInBrowser Then
            Throw New Exception(Me.ErrorDescription)
        End If
    End Sub
    Private Sub FallDB(ex As Exception)
        FallDB(1, ex.Message)
    End Sub
    ''' <summary>
    ''' The origin is appended after " : Origin =" so the message names the step that failed.
    ''' </summary>
    Private Sub FallDB(ex As Exception, Origem As String)
        FallDB(1, ex.Message & " : Origin =" & Origem)
    End Sub

    ''' <summary>
    ''' Uses the adapter cached by the last ExecuteDB, so ExecuteDB must run first. Any exception,
    ''' including one from a missing adapter, goes to FallDB.
    ''' </summary>
    Public Sub Update(oDataTable As DataTable)
        Try
            Select Case Me.DBType
                Case Else
                    Update(Me.m_DBDataAdapter, oDataTable)
            End Select
        Catch ex As Exception
            FallDB(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Defaults to the first table of the cached DataSet only, while the DataSet overload below
    ''' defaults to all tables.
    ''' </summary>
    Public Sub Update(Optional AllTables As Boolean = False)
        Update(Me.m_DBDataSet, AllTables)
    End Sub
    ''' <summary>
    ''' Every table goes through the same cached adapter, whose commands come from a single SELECT.
    ''' With AllTables False, a DataSet holding no tables, such as the one left by DataAdapter mode,
    ''' makes Tables(0) throw.
    ''' </summary>
    Public Sub Update(ByVal oDataSet As DataSet, Optional AllTables As Boolean = True)
        If AllTables Then
            Dim oDataTable As DataTable
            For Each oDataTable In oDataSet.Tables
                Update(oDataTable)
            Next oDataTable
        Else
            Update(oDataSet.Tables(0))
        End If
    End Sub
    ''' <summary>
    ''' Declared Overloads, not Overrides, so a call through an Object reference runs
    ''' Object.ToString instead. Example: return type DataSet (2), DBLocation "a.sdf", DBPwd "p",
    ''' DBUid and DBServer Nothing, DBType SQL_CE (6) give "2|a.sdf|p|||6". SQL and ConnectionString
    ''' are not included.
    ''' </summary>
    Public Overloads Function ToString() As String
        Dim Stringita As String = Nothing
        Dim separador As String = "|"
        Stringita = Stringita & CInt(Me.DataReturnType).ToString
        Stringita = Stringita & separador & Me.DBLocation
        Stringita = Stringita & separador & Me.DBPwd
        Stringita = Stringita & separador & Me.DBUid
        Stringita = Stringita & separador & Me.DBServer
        Stringita = Stringita & separador & CInt(Me.DBType).ToString
        Return Stringita
    End Function
    ''' <summary>
    ''' Reads the six fields in ToString's order. Fields saved as Nothing come back as empty
    ''' strings, so the Nothing test in GetConnectionString no longer fills in a default user. Fewer
    ''' than six parts throws, a non-numeric first or last part throws from CInt, and a value
    ''' containing "|" shifts every later field.
    ''' </summary>
    Public Sub FromString(PreviousToString As String)
        Dim dSeparador As String = "|"
        Dim dStrings As String()
        dStrings = PreviousToString.Split(dSeparador)
        Me.DataReturnType = CType(CInt(dStrings(0)), EnumDataReturnType)
        Me.DBLocation = dStrings(1)
        Me.DBPwd = dStrings(2)
        Me.DBUid = dStrings(3)
        Me.DBServer = dStrings(4)
        Me.DBType = CType(CInt(dStrings(5)), EnumDataProviderType)
    End Sub
    ''' <summary>
    ''' Releases the cached DataSet and adapter. The methods above close their connections
    ''' themselves, so no connection is closed here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Me.m_DBDataSet IsNot Nothing Then Me.m_DBDataSet.Dispose()
        If Me.m_DBDataAdapter IsNot Nothing Then Me.m_DBDataAdapter.Dispose()
        GC.SuppressFinalize(Me)
    End Sub
End Class
