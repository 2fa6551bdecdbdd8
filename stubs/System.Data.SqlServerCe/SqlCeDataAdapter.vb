' Stand-in for System.Data.SqlServerCe.SqlCeDataAdapter (SQL Server Compact, not served): the
' framework's DbDataAdapter over SqlCeCommand (SQLite) commands.
Public Class SqlCeDataAdapter
    Inherits DbDataAdapter

    ''' <summary>Raised before each row is sent; SqlCeCommandBuilder builds the row's command here.</summary>
    Public Event RowUpdating As EventHandler(Of RowUpdatingEventArgs)

    Public Sub New()
    End Sub

    Public Sub New(selectCommand As SqlCeCommand)
        Me.SelectCommand = selectCommand
    End Sub

    Public Sub New(selectCommandText As String, selectConnection As SqlCeConnection)
        Me.New(New SqlCeCommand(selectCommandText, selectConnection))
    End Sub

    Public Sub New(selectCommandText As String, selectConnectionString As String)
        Me.New(selectCommandText, New SqlCeConnection(selectConnectionString))
    End Sub

    Public Shadows Property SelectCommand As SqlCeCommand
        Get
            Return DirectCast(DirectCast(Me, IDbDataAdapter).SelectCommand, SqlCeCommand)
        End Get
        Set(value As SqlCeCommand)
            DirectCast(Me, IDbDataAdapter).SelectCommand = value
        End Set
    End Property

    Public Shadows Property InsertCommand As SqlCeCommand
        Get
            Return DirectCast(DirectCast(Me, IDbDataAdapter).InsertCommand, SqlCeCommand)
        End Get
        Set(value As SqlCeCommand)
            DirectCast(Me, IDbDataAdapter).InsertCommand = value
        End Set
    End Property

    Public Shadows Property UpdateCommand As SqlCeCommand
        Get
            Return DirectCast(DirectCast(Me, IDbDataAdapter).UpdateCommand, SqlCeCommand)
        End Get
        Set(value As SqlCeCommand)
            DirectCast(Me, IDbDataAdapter).UpdateCommand = value
        End Set
    End Property

    Public Shadows Property DeleteCommand As SqlCeCommand
        Get
            Return DirectCast(DirectCast(Me, IDbDataAdapter).DeleteCommand, SqlCeCommand)
        End Get
        Set(value As SqlCeCommand)
            DirectCast(Me, IDbDataAdapter).DeleteCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Only RowUpdating is raised here. The SQL CE adapter also raises RowUpdated after each row is
    ''' sent, but this stub never does.
    ''' </summary>
    Protected Overrides Sub OnRowUpdating(value As RowUpdatingEventArgs)
        RaiseEvent RowUpdating(Me, value)
    End Sub
End Class
