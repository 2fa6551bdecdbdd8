' Stand-in for System.Data.SqlServerCe.SqlCeCommandBuilder (SQL Server Compact, not served): the
' framework's DbCommandBuilder, deriving INSERT, UPDATE and DELETE from the adapter's SELECT and the
' key columns that SQLite reports.
Public Class SqlCeCommandBuilder
    Inherits DbCommandBuilder

    Public Sub New()
        QuotePrefix = "["
        QuoteSuffix = "]"
    End Sub

    Public Sub New(adapter As SqlCeDataAdapter)
        Me.New()
        DataAdapter = adapter
    End Sub

    Public Shadows Function GetInsertCommand() As SqlCeCommand
        Return DirectCast(MyBase.GetInsertCommand(), SqlCeCommand)
    End Function

    Public Shadows Function GetUpdateCommand() As SqlCeCommand
        Return DirectCast(MyBase.GetUpdateCommand(), SqlCeCommand)
    End Function

    Public Shadows Function GetDeleteCommand() As SqlCeCommand
        Return DirectCast(MyBase.GetDeleteCommand(), SqlCeCommand)
    End Function

    ''' <summary>SQLite types each parameter from the value it binds, so no type is copied from the schema.</summary>
    Protected Overrides Sub ApplyParameterInfo(parameter As DbParameter, datarow As DataRow, statementType As StatementType, whereClause As Boolean)
    End Sub

    Protected Overrides Function GetParameterName(parameterOrdinal As Integer) As String
        Return "@p" & parameterOrdinal
    End Function

    Protected Overrides Function GetParameterName(parameterName As String) As String
        Return "@" & parameterName
    End Function

    Protected Overrides Function GetParameterPlaceholder(parameterOrdinal As Integer) As String
        Return GetParameterName(parameterOrdinal)
    End Function

    ''' <summary>Called with the old adapter (to let go of it) and then with the new one.</summary>
    Protected Overrides Sub SetRowUpdatingHandler(adapter As DbDataAdapter)
        Dim ce = DirectCast(adapter, SqlCeDataAdapter)
        If adapter Is DataAdapter Then
            RemoveHandler ce.RowUpdating, AddressOf OnRowUpdating
        Else
            AddHandler ce.RowUpdating, AddressOf OnRowUpdating
        End If
    End Sub

    Private Sub OnRowUpdating(sender As Object, e As RowUpdatingEventArgs)
        RowUpdatingHandler(e)
    End Sub
End Class
