' Stand-in for System.Data.SqlServerCe.SqlCeParameter (SQL Server Compact, not served): a SQLite
' parameter that keeps the row version it reads, so the WHERE clause that SqlCeCommandBuilder writes
' compares a changed row's original values.
Public Class SqlCeParameter
    Inherits SqliteParameter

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
