' Stand-in for System.Data.SqlServerCe.SqlCeParameter (SQL Server Compact, not served): a SQLite
' parameter that keeps the row version it reads, so the WHERE clause that SqlCeCommandBuilder writes
' compares a changed row's original values.
Public Class SqlCeParameter
    Inherits SqliteParameter

    ''' <summary>A Guid is sent as its text, as garleDor writes GUIDs into its own SQL.</summary>
    Public Overrides Property Value As Object
        Get
            Return MyBase.Value
        End Get
        Set(value As Object)
            MyBase.Value = If(TypeOf value Is Guid, value.ToString(), value)
        End Set
    End Property

    Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current

    ''' <summary>As in ADO.NET, 0 sends the whole value (SQLite's parameter would cut text to 0 characters).</summary>
    Public Overrides Property Size As Integer
        Get
            Return MyBase.Size
        End Get
        Set(value As Integer)
            MyBase.Size = If(value = 0, -1, value)
        End Set
    End Property
End Class
