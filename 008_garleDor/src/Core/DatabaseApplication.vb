' Maps objects derived from BaseAbstract onto tables and rows in database files kept under the
' application's database folder. Each database name becomes a file path whose extension depends on
' _DBType. Table and column definitions come from reflection over public properties, filtered by
' CanReadWrite and the hide/show attributes, with SQL types taken from
' SQLDataTypeDescriptionAttribute or inferred from the property's CLR type. Reads and ad-hoc SQL
' go through Execute, which configures a new DBConnection_SQL_CE_Class on every call. Row writes
' select by ItemGUID, or by '-1' to get an empty table that still carries the columns, let the
' object fill a DataRow, and then pass the table to the shared _Database with a SqlCeDataAdapter
' built from that same select.
Imports System.IO
Imports System.IO.Path
Imports System.Text
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes


Namespace Core

    <Serializable>
    Public NotInheritable Class DatabaseApplication
        Inherits BaseApplication

        ''' <summary>
        ''' Execute casts these values by number into
        ''' DBConnection_SQL_CE_Class.EnumDataProviderType, so the numeric codes here must match
        ''' that enum's codes; 5 is left unassigned.
        ''' </summary>
        Public Enum EnumDataProviderType

            EnumDataProviderType_Unknown = 0

            EnumDataProviderType_Access = 1

            EnumDataProviderType_ODBC = 2

            EnumDataProviderTypeSQL = 3

            EnumDataProviderType_ORACLE = 4
            EnumDataProviderType_SQL_CE = 6
            EnumDataProviderType_SQL_LITE = 7

        End Enum

        ''' <summary>
        ''' No code in this class assigns the field after initialisation, so every path, creation
        ''' and shrink branch below takes its SQL CE case.
        ''' </summary>
        Private _DBType As EnumDataProviderType = EnumDataProviderType.EnumDataProviderType_SQL_CE

        ''' <summary>
        ''' Shared helper used by Create, Update and Insert to push DataTable changes; Execute
        ''' builds its own instance per call instead of using this one.
        ''' </summary>
        Private _Database As DBConnection_SQL_CE_Class = New DBConnection_SQL_CE_Class

        Public Sub New(e As MasterApplication)
            MyBase.New(e)

        End Sub


        ''' <summary>
        ''' GetDatabaseFullPath appends names to this folder with no separator, so the folder string
        ''' needs its trailing separator for the file to land inside it.
        ''' </summary>
        Friend Function GetDatabaseRootFolder() As String
            Return Master.Applications.IO.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.AppDatabases)
        End Function

        ''' <summary>
        ''' GetDatabaseFullPath returns Nothing for provider types other than SQL CE and SQL, and
        ''' File.Exists gives False for Nothing, so for those types this reports False.
        ''' </summary>
        Friend Function Exist(Name As String) As Boolean
            Return File.Exists(GetDatabaseFullPath(Name))
        End Function

        ''' <summary>
        ''' Lazily filled cache of the database root folder, set on the first GetDatabaseFullPath
        ''' call and reused afterwards.
        ''' </summary>
        Dim _DB_Folder As String

        ''' <summary>
        ''' Concatenates folder, name and extension; for example, with _DB_Folder ending in a
        ''' separator and Name "Main", SQL CE yields that folder followed by "Main.sdf" and SQL
        ''' yields "Main.mdf". Any other provider type returns Nothing.
        ''' </summary>
        Public Function GetDatabaseFullPath(Name As String) As String
            If _DB_Folder = Nothing Then
                _DB_Folder = GetDatabaseRootFolder()
            End If

            Select Case Me._DBType
                Case EnumDataProviderType.EnumDataProviderType_SQL_CE
                    Return _DB_Folder & Name & ".sdf"
                Case EnumDataProviderType.EnumDataProviderTypeSQL
                    Return _DB_Folder & Name & ".mdf"
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' A missing file counts as success, so repeated deletes return True; False comes only when
        ''' File.Delete throws, for example when the file is locked or access is denied.
        ''' </summary>
        Friend Function DeleteDatabase(Name As String) As Boolean
            Debug.Print("DAtabase.DeleteDatabase{0}", Name)
            If Me.Exist(Name) = False Then Return True
            Try
                File.Delete(GetDatabaseFullPath(Name))
                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Always asks the connection for a DataTable result. The return is typed Object, and
        ''' callers such as Create, Exist and Update assign it straight to a DataTable variable,
        ''' which relies on implicit narrowing.
        ''' </summary>
        Public Function Execute(e As DatabaseArgument) As Object
            Dim s As DBConnection_SQL_CE_Class = New DBConnection_SQL_CE_Class()


            With s
                .DataReturnType = DBConnection_SQL_CE_Class.EnumDataReturnType.EnumDataReturnType_DataTable
                .DBType = CType(Me._DBType, DBConnection_SQL_CE_Class.EnumDataProviderType)
                .DBLocation = e.dblocation
                .DBPwd = e.password
                .SQL = e.sql

                Return s.ExecuteDB()

            End With


        End Function

        ''' <summary>
        ''' The table is named after the runtime type's short name, not its namespace-qualified
        ''' name.
        ''' </summary>
        Public Shared Function GetCreateTableStatement(o As BaseAbstract) As String
            Return GetCreateTableStatement(o.GetType.Name, o)
        End Function

        ''' <summary>
        ''' Builds one CREATE TABLE statement with one column per public property that passes both
        ''' CanReadWrite and CanReadWriteToDatabase. Each column fragment comes from
        ''' GetSQLDatatypeDescription and is separated by ", ".
        ''' </summary>
        Public Shared Function GetCreateTableStatement(tableName As String, o As BaseAbstract) As String
            Dim s As StringBuilder = New StringBuilder()
            With s
                .Append(String.Format("CREATE TABLE [{0}] (" & vbLf, tableName))
                ' Tracks whether any column was appended, so that the trailing ", " is trimmed
                ' only when one exists; a type with no eligible property produces "CREATE TABLE
                ' [name] (" followed by two line feeds and ")".
                Dim u As Boolean
                ' True means every property is stored unless it is marked HideDatabaseField. A
                ' class marked HideAllDatabaseFields flips to opt-in, where only properties marked
                ' ShowDatabaseField are stored.
                Dim c As Boolean = Not o.GetType.IsDefined(GetType(HideAllDatabaseFieldsAttribute), True)
                For Each p As Reflection.PropertyInfo In o.GetType.GetProperties
                    If SuperSubBaseAbstract.CanReadWrite(p) = False Then Continue For
                    Dim v = CanReadWriteToDatabase(c, p)
                    If v = False Then Continue For

                    .Append(GetSQLDatatypeDescription(p))
                    .Append(", ")
                    u = True
                Next

                If u Then
                    ' Removes the two characters of the last ", " separator.
                    .Length = .Length - 2
                End If

                .Append(vbLf & ")")
            End With
            Debug.Print(s.ToString)
            Return s.ToString

        End Function


        ''' <summary>
        ''' An explicit SQLDataTypeDescriptionAttribute replaces the defaults entirely. Without one,
        ''' an enum maps to Int, known types map by Type.Name, and any other type keeps the NVarChar
        ''' default. For example, an Integer? property has PropertyType.Name "Nullable`1", matches
        ''' no case, and becomes NVarChar.
        ''' </summary>
        Public Shared Function GetSQLDatatype(m As System.Reflection.PropertyInfo) As SQLDataTypeDescriptionAttribute
            Dim a As SQLDataTypeDescriptionAttribute = New SQLDataTypeDescriptionAttribute
            a.DataType = SqlDbType.NVarChar
            If System.Attribute.IsDefined(m, GetType(SQLDataTypeDescriptionAttribute), True) Then
                a = DirectCast(System.Attribute.GetCustomAttribute(m, GetType(SQLDataTypeDescriptionAttribute), True), SQLDataTypeDescriptionAttribute)
            Else
                If m.PropertyType.IsEnum Then
                    a.DataType = SqlDbType.Int
                Else
                    Select Case m.PropertyType.Name
                        Case NameOf([Int64])
                            a.DataType = SqlDbType.BigInt

                        Case NameOf([Int32]), NameOf([Integer])
                            a.DataType = SqlDbType.Int

                        Case NameOf([Boolean])
                            a.DataType = SqlDbType.Bit

                        Case NameOf([String])
                            a.DataType = SqlDbType.NVarChar

                        Case NameOf([DateTime])
                            a.DataType = SqlDbType.DateTime

                        Case NameOf([Double])
                            a.DataType = SqlDbType.Float

                        Case NameOf([Decimal])
                            a.DataType = SqlDbType.Decimal

                        Case NameOf([Single])
                            a.DataType = SqlDbType.Real

                        Case NameOf(Guid)
                            a.DataType = SqlDbType.UniqueIdentifier
                        Case Else

                    End Select
                End If
            End If
            Return a

        End Function

        ''' <summary>
        ''' Produces a column fragment in a fixed order: bracketed name, bracketed lowercase type,
        ''' optional "(size)", PRIMARY KEY, IDENTITY(1,1), then NULL or NOT NULL. For example, an
        ''' Int32 property Id whose attribute sets PrimaryKey and IsIDENTITY and is not nullable
        ''' gives "[Id] [int] PRIMARY KEY IDENTITY(1,1) NOT NULL".
        ''' </summary>
        Public Shared Function GetSQLDatatypeDescription(m As System.Reflection.PropertyInfo) As String
            Dim s As StringBuilder = New StringBuilder
            Dim sql As SQLDataTypeDescriptionAttribute = GetSQLDatatype(m)

            With s
                .Append("[" & m.Name & "]")
                .Append(" ")
                .Append("[" & sql.DataType.ToString.ToLower & "]")
                If sql.HasSize Then
                    .Append(" ")
                    ' The size text is lowercased as written in the attribute, so a value such as
                    ' "MAX" is emitted as "(max)".
                    .Append("(" & sql.Size.ToLower & ")")
                End If
                If sql.PrimaryKey Then
                    .Append(" ")
                    .Append("PRIMARY KEY")
                End If

                If sql.IsIDENTITY Then
                    .Append(" ")
                    .Append("IDENTITY(1,1)")
                End If

                If sql.IsNullAble Then
                    .Append(" ")
                    .Append("NULL")
                Else
                    .Append(" ")
                    .Append("NOT NULL")
                End If

            End With
            Return s.ToString

        End Function

        ''' <summary>
        ''' The flag selects the filtering mode. In opt-out mode a property is hidden only by
        ''' HideDatabaseFieldAttribute; in opt-in mode it is included only with
        ''' ShowDatabaseFieldAttribute. Both attribute lookups include inherited attributes.
        ''' </summary>
        Public Shared Function CanReadWriteToDatabase(Default_CanReadWrite_Behavior As Boolean, m As System.Reflection.PropertyInfo) As Boolean
            If Default_CanReadWrite_Behavior Then
                Return System.Attribute.IsDefined(m, GetType(HideDatabaseFieldAttribute), True) = False
            Else
                Return System.Attribute.IsDefined(m, GetType(ShowDatabaseFieldAttribute), True)
            End If

        End Function

        ''' <summary>
        ''' Targets rows by the object's ItemGUID in the table named by GetDatabaseTableName; Remove
        ''' runs this statement through Execute.
        ''' </summary>
        Private Shared Function GetDeleteStatement(o As BaseAbstract) As String
            Return String.Format("DELETE FROM {0} WHERE ItemGUID ='{1}'", o.GetDatabaseTableName, o.ItemGUID)
        End Function

        Public Function CreateNewDataBase(DatabaseName As String) As System.Exception
            Return CreateNewDataBase(DatabaseName, Nothing)
        End Function

        ''' <summary>
        ''' SQL CE creation is delegated, and that helper's Exception result is passed back to the
        ''' caller. For SQL files, Blank.mdf and Blank_log.ldf are copied from the application
        ''' folder into place, the log named by replacing ".mdf" with "_log.ldf"; an already
        ''' existing target file is left untouched.
        ''' </summary>
        Public Function CreateNewDataBase(DatabaseName As String, Password As String) As System.Exception
            Select Case Me._DBType
                Case EnumDataProviderType.EnumDataProviderType_SQL_CE
                    Return DBConnection_SQL_CE_Class.CreateNewDatabase(GetDatabaseFullPath(DatabaseName), Password)
                Case EnumDataProviderType.EnumDataProviderTypeSQL
                    Dim Filename As String = GetDatabaseFullPath(DatabaseName)
                    If File.Exists(Filename) Then
                    Else
                        Dim FoundTemplate As String = IOApplication.GetApplicationPathFolder & "Blank.mdf"
                        If File.Exists(FoundTemplate) Then
                            File.Copy(FoundTemplate, Filename)
                            FoundTemplate = IOApplication.GetApplicationPathFolder & "Blank_log.ldf"
                            File.Copy(FoundTemplate, Filename.Replace(".mdf", "_log.ldf"))
                        Else
                            Return Nothing
                        End If
                        Return Nothing
                    End If
            End Select
            Return Nothing

        End Function

        ''' <summary>
        ''' Both branches call the SQL CE table check, so every provider type is tested through that
        ''' helper.
        ''' </summary>
        Public Function TableExist(DatabaseName As String, o As BaseAbstract, Password As String) As Boolean
            Select Case Me._DBType
                Case EnumDataProviderType.EnumDataProviderType_SQL_CE
                    Return DBConnection_SQL_CE_Class.TableExists(GetDatabaseFullPath(DatabaseName), o.GetDatabaseTableName, Password)
                Case Else
                    Return DBConnection_SQL_CE_Class.TableExists(GetDatabaseFullPath(DatabaseName), o.GetDatabaseTableName, Password)
            End Select

        End Function

        Public Function CreateNewTable(DatabaseName As String, o As BaseAbstract) As Boolean
            Return CreateNewTable(DatabaseName, o, Nothing)
        End Function

        ''' <summary>
        ''' An existing table returns True without running any SQL. Otherwise the generated CREATE
        ''' TABLE is executed, and True is returned whatever Execute produced.
        ''' </summary>
        Public Function CreateNewTable(DatabaseName As String, o As BaseAbstract, Password As String) As Boolean
            If TableExist(DatabaseName, o, Password) Then Return True

            Dim d As DatabaseArgument = New DatabaseArgument(Nothing, Nothing, Nothing)
            With d
                .dblocation = GetDatabaseFullPath(DatabaseName)
                .sql = GetCreateTableStatement(o)
                .password = Password
            End With
            Execute(d)
            Return True

        End Function

        Public Sub Update(DatabaseName As String, o As BaseAbstract)
            Update(DatabaseName, o, Nothing, False)
        End Sub

        ''' <summary>
        ''' Selecting ItemGUID '-1' returns no rows but brings back the table's columns, so NewRow
        ''' gets the right schema. The object then fills the row, and the adapter built from the
        ''' same select lets _Database write the added row.
        ''' </summary>
        Public Sub Create(DatabaseName As String, e As BaseAbstract, Password As String)
            Dim d As DatabaseArgument = New DatabaseArgument(Nothing, Nothing, Nothing)
            With d
                .dblocation = GetDatabaseFullPath(DatabaseName)
                .sql = String.Format("Select * FROM {0} WHERE ItemGUID='-1'", e.GetDatabaseTableName, Guid.NewGuid.ToString)
                .password = Password
            End With

            Dim dt As DataTable
            dt = Execute(d)

            Dim dr As DataRow
            dr = dt.NewRow
            e.WriteToRow(dr)
            dt.Rows.Add(dr)
            _Database.Update(New SqlServerCe.SqlCeDataAdapter(d.sql, DBConnection_SQL_CE_Class.GetSQLConnectionString(d.dblocation, d.password)), dt)

        End Sub

        ''' <summary>
        ''' True when at least one row in the object's table has the object's ItemGUID.
        ''' </summary>
        Public Function Exist(DatabaseName As String, o As BaseAbstract, Password As String) As Boolean
            Dim d As DatabaseArgument = New DatabaseArgument(Nothing, Nothing, Nothing)
            With d
                .dblocation = GetDatabaseFullPath(DatabaseName)
                .sql = String.Format("Select * FROM {0} WHERE ItemGUID ='{1}'", o.GetDatabaseTableName, o.ItemGUID)
                .password = Password
            End With

            Dim dt As DataTable = Execute(d)
            Return dt.Rows.Count > 0
        End Function

        Public Function GetEmptyTable(DatabaseName As String, o As BaseAbstract, Password As String) As DataTable
            Return GetEmptyTable(DatabaseName, o.GetDatabaseTableName, Password)
        End Function

        ''' <summary>
        ''' Returns a column-bearing but row-free table by filtering on ItemGUID '-1'; callers can
        ''' add rows to it and pass it to Insert or Update.
        ''' </summary>
        Public Function GetEmptyTable(DatabaseName As String, t As String, Password As String) As DataTable
            Dim d As DatabaseArgument = New DatabaseArgument(Nothing, Nothing, Nothing)
            With d
                .dblocation = GetDatabaseFullPath(DatabaseName)
                .sql = String.Format("Select * FROM {0} WHERE ItemGUID ='{1}'", t, "-1")
                .password = Password
            End With
            Return Execute(d)
        End Function

        Public Sub Remove(DatabaseName As String, o As BaseAbstract, Password As String)
            Dim d As DatabaseArgument = New DatabaseArgument(Nothing, Nothing, Nothing)
            With d
                .dblocation = GetDatabaseFullPath(DatabaseName)
                .sql = GetDeleteStatement(o)
                .password = Password
            End With
            Execute(d)
        End Sub

        Public Sub Update(DatabaseName As String, o As BaseAbstract, Password As String)
            Update(DatabaseName, o, Password, False)
        End Sub

        ''' <summary>
        ''' With IgnoreExistLogic True the caller must already know the row exists, because
        ''' dt.Rows(0) throws on an empty result. With False, a missing row makes the method do
        ''' nothing rather than insert.
        ''' </summary>
        Public Sub Update(DatabaseName As String, o As BaseAbstract, Password As String, IgnoreExistLogic As Boolean)
            Dim d As Boolean = True

            If IgnoreExistLogic = False Then
                d = Exist(DatabaseName, o, Password)
            End If

            If d Then
                Dim s As DatabaseArgument = New DatabaseArgument(Nothing, Nothing, Nothing)
                With s
                    .dblocation = GetDatabaseFullPath(DatabaseName)
                    .sql = String.Format("Select * FROM {0} WHERE ItemGUID='{1}'", o.GetDatabaseTableName, o.ItemGUID)
                    .password = Password
                End With
                Dim dt As DataTable = Execute(s)


                Dim dr As DataRow = dt.Rows(0)
                o.WriteToRow(dr)
                ' Only the first matching row is rewritten by WriteToRow before the table is
                ' handed back through an adapter on the same ItemGUID select.
                _Database.Update(New SqlServerCe.SqlCeDataAdapter(s.sql, DBConnection_SQL_CE_Class.GetSQLConnectionString(s.dblocation, s.password)), dt)

                dr = Nothing
                dt = Nothing
                s = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The DataTable's TableName must match the database table's name, because it is used to
        ''' build the '-1' select that gives the adapter its command source.
        ''' </summary>
        Public Sub Update(DatabaseName As String, Password As String, t As DataTable)
            Dim s As DatabaseArgument = New DatabaseArgument(Nothing, Nothing, Nothing)
            With s
                .dblocation = GetDatabaseFullPath(DatabaseName)
                .sql = String.Format("Select * FROM {0} WHERE ItemGUID='{1}'", t.TableName, "-1")
                .password = Password
            End With
            _Database.Update(New SqlServerCe.SqlCeDataAdapter(s.sql, DBConnection_SQL_CE_Class.GetSQLConnectionString(s.dblocation, s.password)), t)
            s = Nothing
        End Sub

        ''' <summary>
        ''' Same setup as the DataTable Update, but hands the table to _Database.Insert; t.TableName
        ''' again selects the target table.
        ''' </summary>
        Public Sub Insert(DatabaseName As String, Password As String, t As DataTable)
            Dim d As DatabaseArgument = New DatabaseArgument(Nothing, Nothing, Nothing)
            With d
                .dblocation = GetDatabaseFullPath(DatabaseName)
                .sql = String.Format("Select * FROM {0} WHERE ItemGUID='{1}'", t.TableName, "-1")
                .password = Password
            End With
            _Database.Insert(New SqlServerCe.SqlCeDataAdapter(d.sql, DBConnection_SQL_CE_Class.GetSQLConnectionString(d.dblocation, d.password)), t)
            d = Nothing
        End Sub

        ''' <summary>
        ''' Inserts new objects and updates existing ones. Because Exist has just confirmed the row,
        ''' Update is told to skip its own check, which saves a second lookup.
        ''' </summary>
        Public Sub SaveObject(DatabaseName As String, o As BaseAbstract, Password As String)
            If Exist(DatabaseName, o, Password) Then
                Update(DatabaseName, o, Password, True)
            Else
                Create(DatabaseName, o, Password)
            End If
        End Sub

        ''' <summary>
        ''' Resolves the file path from the database name and forwards to the DatabaseArgument
        ''' overload, so the result is the same DataTable-typed Object.
        ''' </summary>
        Public Function Execute(DatabaseName As String, SQL As String, DBPassword As String) As Object
            Dim s As DatabaseArgument = New DatabaseArgument(Nothing, Nothing, Nothing)
            With s
                .dblocation = GetDatabaseFullPath(DatabaseName)
                .sql = SQL
                .password = DBPassword
            End With
            Return Execute(s)
        End Function

        ''' <summary>
        ''' Only the SQL CE provider has a shrink step; other provider types fall through with no
        ''' action.
        ''' </summary>
        Public Sub Shrink(DatabaseName As String, DBPassword As String)
            Select Case Me._DBType
                Case EnumDataProviderType.EnumDataProviderType_SQL_CE
                    DBConnection_SQL_CE_Class.Shrink(GetDatabaseFullPath(DatabaseName), DBPassword)

            End Select
        End Sub

        ''' <summary>
        ''' Produces "alter table &lt;tableName&gt; add " followed by the same column fragment
        ''' GetCreateTableStatement would emit for that property.
        ''' </summary>
        Public Shared Function GetCreateFieldStatement(tableName As String, o As BaseAbstract, p As Reflection.PropertyInfo) As String
            Dim s As StringBuilder = New StringBuilder()
            With s
                .Append(String.Format("alter table {0} add {1}", tableName, GetSQLDatatypeDescription(p)))
                Return s.ToString

            End With

        End Function

        ''' <summary>
        ''' Uses the same property filter as GetCreateTableStatement and sends one ALTER TABLE ADD
        ''' per eligible property, without first reading which columns the table already has. The
        ''' outcome for an existing column therefore depends on how Execute handles the resulting
        ''' statement.
        ''' </summary>
        Friend Sub EnsureFieldsExist(DatabaseName As String, o As BaseAbstract, Password As String)
            Dim c As Boolean = Not o.GetType.IsDefined(GetType(HideAllDatabaseFieldsAttribute), True)
            For Each p As Reflection.PropertyInfo In o.GetType.GetProperties
                If SuperSubBaseAbstract.CanReadWrite(p) = False Then Continue For
                Dim v As Boolean = CanReadWriteToDatabase(Default_CanReadWrite_Behavior:=c, m:=p)
                If v = False Then Continue For
                Dim s As String = GetCreateFieldStatement(o.GetDatabaseTableName, o, p)
                Me.Execute(DatabaseName, s, Password)
            Next

        End Sub

        ''' <summary>
        ''' Reads the first row of the VersionInfo table into a new VersionInfo. When the query
        ''' yields Nothing or no rows, the freshly constructed default is returned unchanged.
        ''' </summary>
        Public Function GetVersion(DatabaseName As String, Password As String) As VersionInfo
            Dim s As VersionInfo = New VersionInfo
            Dim sql As String = ("Select TOP 1 * from VersionInfo")
            Dim dt As DataTable = Me.Execute(DatabaseName, sql, Password)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    s.ReadFrom(dt.Rows(0))
                End If
            End If
            Return s
        End Function

    End Class

End Namespace
