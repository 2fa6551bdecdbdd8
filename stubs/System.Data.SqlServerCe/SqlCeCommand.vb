' Stand-in for System.Data.SqlServerCe.SqlCeCommand (SQL Server Compact, not served): a SQLite
' command. The SQL CE form "SELECT TOP n ..." that garleDor writes is run as "SELECT ... LIMIT n";
' the rest of its SQL (bracketed names, CREATE/ALTER TABLE ... ADD, DELETE) SQLite takes as it is.
Imports System.Text.RegularExpressions

Public Class SqlCeCommand
    Inherits SqliteCommand

    Private Shared ReadOnly TopClause As New Regex("^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase)

    Public Sub New()
    End Sub

    Public Sub New(commandText As String)
        Me.CommandText = commandText
    End Sub

    Public Sub New(commandText As String, connection As SqlCeConnection)
        Me.CommandText = commandText
        Me.Connection = connection
    End Sub

    Public Overrides Function CreateParameter() As SqliteParameter
        Return New SqlCeParameter
    End Function

    ''' <summary>Readers that the framework's adapters ask for give SQL CE's column types.</summary>
    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return New SqlCeDataReader(ExecuteReader(behavior))
    End Function

    Public Overrides Property CommandText As String
        Get
            Return MyBase.CommandText
        End Get
        Set(value As String)
            Dim top = If(value Is Nothing, Nothing, TopClause.Match(value))
            If top IsNot Nothing AndAlso top.Success Then
                value = "SELECT " & value.Substring(top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(1).Value
            End If
            MyBase.CommandText = value
        End Set
    End Property
End Class
