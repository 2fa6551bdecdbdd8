' Stand-in for System.Data.SqlServerCe.SqlCeDataReader (SQL Server Compact, not served): the rows
' of a SQLite reader, each column typed as SQL CE types its declared type (bit as Boolean, int as
' Integer, datetime as Date, uniqueidentifier as Guid ...), so a filled DataTable has SQL CE's
' column types. Columns with no declared type keep SQLite's.
Imports System.Collections
Imports System.Globalization

Public Class SqlCeDataReader
    Inherits DbDataReader

    Private ReadOnly _reader As SqliteDataReader
    Private _types As Type()

    Friend Sub New(reader As SqliteDataReader)
        _reader = reader
        ReadTypes()
    End Sub

    Private Sub ReadTypes()
        _types = Enumerable.Range(0, _reader.FieldCount).Select(Function(i) If(SqlCeType(_reader.GetDataTypeName(i)), _reader.GetFieldType(i))).ToArray()
    End Sub

    ''' <summary>The type SQL CE gives a declared type such as "[nvarchar] (36)"; Nothing for an unknown one.</summary>
    Private Shared Function SqlCeType(declared As String) As Type
        Dim name = declared.Replace("[", " ").Replace("]", " ").Replace("(", " ").Trim().Split(" "c)(0).ToLowerInvariant()
        Select Case name
            Case "bit" : Return GetType(Boolean)
            Case "tinyint" : Return GetType(Byte)
            Case "smallint" : Return GetType(Short)
            Case "int" : Return GetType(Integer)
            Case "bigint" : Return GetType(Long)
            Case "real" : Return GetType(Single)
            Case "float" : Return GetType(Double)
            Case "decimal", "numeric", "money" : Return GetType(Decimal)
            Case "datetime" : Return GetType(Date)
            Case "uniqueidentifier" : Return GetType(Guid)
            Case "nvarchar", "nchar", "ntext" : Return GetType(String)
            Case "varbinary", "binary", "image" : Return GetType(Byte())
            Case Else : Return Nothing
        End Select
    End Function

    Public Overrides Function GetValue(ordinal As Integer) As Object
        If _reader.IsDBNull(ordinal) Then Return DBNull.Value
        Dim type = _types(ordinal)
        If type Is GetType(Guid) Then Return _reader.GetGuid(ordinal)
        If type Is GetType(Date) Then Return _reader.GetDateTime(ordinal)
        If type Is GetType(Decimal) Then Return _reader.GetDecimal(ordinal)
        If type Is GetType(Byte()) Then Return _reader.GetValue(ordinal)
        Return Convert.ChangeType(_reader.GetValue(ordinal), type, CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetValues(values() As Object) As Integer
        Dim count = Math.Min(values.Length, FieldCount)
        For i = 0 To count - 1
            values(i) = GetValue(i)
        Next
        Return count
    End Function

    Public Overrides Function GetFieldType(ordinal As Integer) As Type
        Return _types(ordinal)
    End Function

    Public Overrides Function NextResult() As Boolean
        Dim more = _reader.NextResult()
        ReadTypes()
        Return more
    End Function

    Public Overrides Function Read() As Boolean
        Return _reader.Read()
    End Function

    Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
        Return _reader.IsDBNull(ordinal)
    End Function

    Public Overrides Function GetName(ordinal As Integer) As String
        Return _reader.GetName(ordinal)
    End Function

    Public Overrides Function GetOrdinal(name As String) As Integer
        Return _reader.GetOrdinal(name)
    End Function

    ''' <summary>
    ''' The declared type comes back as SQLite holds it, with brackets and length included, as in
    ''' "[nvarchar] (36)". SQL CE gives only the bare type name, such as "nvarchar".
    ''' </summary>
    Public Overrides Function GetDataTypeName(ordinal As Integer) As String
        Return _reader.GetDataTypeName(ordinal)
    End Function

    ''' <summary>
    ''' This is SQLite's own schema table. Its DataType column shows SQLite's types, so it can
    ''' differ from the SQL CE types that GetFieldType and GetValue give for the same column.
    ''' </summary>
    Public Overrides Function GetSchemaTable() As DataTable
        Return _reader.GetSchemaTable()
    End Function

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return _reader.FieldCount
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return _reader.HasRows
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return _reader.IsClosed
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return _reader.RecordsAffected
        End Get
    End Property

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return _reader.Depth
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return GetValue(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(name As String) As Object
        Get
            Return GetValue(GetOrdinal(name))
        End Get
    End Property

    Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
        Return Convert.ToBoolean(GetValue(ordinal))
    End Function

    Public Overrides Function GetByte(ordinal As Integer) As Byte
        Return Convert.ToByte(GetValue(ordinal))
    End Function

    Public Overrides Function GetChar(ordinal As Integer) As Char
        Return Convert.ToChar(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt16(ordinal As Integer) As Short
        Return Convert.ToInt16(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt32(ordinal As Integer) As Integer
        Return Convert.ToInt32(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt64(ordinal As Integer) As Long
        Return Convert.ToInt64(GetValue(ordinal))
    End Function

    Public Overrides Function GetFloat(ordinal As Integer) As Single
        Return Convert.ToSingle(GetValue(ordinal))
    End Function

    Public Overrides Function GetDouble(ordinal As Integer) As Double
        Return Convert.ToDouble(GetValue(ordinal))
    End Function

    Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
        Return _reader.GetDecimal(ordinal)
    End Function

    Public Overrides Function GetDateTime(ordinal As Integer) As Date
        Return _reader.GetDateTime(ordinal)
    End Function

    Public Overrides Function GetGuid(ordinal As Integer) As Guid
        Return _reader.GetGuid(ordinal)
    End Function

    Public Overrides Function GetString(ordinal As Integer) As String
        Return _reader.GetString(ordinal)
    End Function

    Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
        Return _reader.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
        Return _reader.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return New DbEnumerator(Me)
    End Function

    Public Overrides Sub Close()
        _reader.Close()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _reader.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
