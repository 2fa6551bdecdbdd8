' Stand-in for System.Data.SqlServerCe.SqlCeCommand (SQL Server Compact, not served): a SQLite
' command. The SQL CE form "SELECT TOP n ..." that garleDor writes, also in a sub-query, is run as
' "SELECT ... LIMIT n" at the end of that query; in "CONVERT(type, value[, style])" the type is
' passed as text to the CONVERT function the connection registers; the rest of its SQL (bracketed
' names, CREATE/ALTER TABLE ... ADD, DELETE) SQLite takes as it is.
Imports System.Text.RegularExpressions

Public Class SqlCeCommand
    Inherits SqliteCommand

    Private Shared ReadOnly TopClause As New Regex("\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase)
    Private Shared ReadOnly ConvertType As New Regex("\bCONVERT\s*\(\s*(\w+\s*(\(\s*\d+\s*\))?)\s*,", RegexOptions.IgnoreCase)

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
            If value IsNot Nothing Then
                For Each top As Match In TopClause.Matches(value).Cast(Of Match)().Reverse()
                    Dim body = top.Index + top.Length, [end] = QueryEnd(value, body)
                    value = value.Substring(0, top.Index) & "SELECT " & value.Substring(body, [end] - body).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(1).Value & value.Substring([end])
                Next
                value = ConvertType.Replace(value, "CONVERT('$1',")
            End If
            MyBase.CommandText = value
        End Set
    End Property

    ''' <summary>Where the query that starts at index ends: at the bracket that closes its sub-query, or at the end.</summary>
    Private Shared Function QueryEnd(sql As String, index As Integer) As Integer
        Dim depth = 0, quoted = False
        For i = index To sql.Length - 1
            Select Case sql(i)
                Case "'"c : quoted = Not quoted
                Case "("c : If Not quoted Then depth += 1
                Case ")"c
                    If Not quoted Then
                        If depth = 0 Then Return i
                        depth -= 1
                    End If
            End Select
        Next
        Return sql.Length
    End Function
End Class
