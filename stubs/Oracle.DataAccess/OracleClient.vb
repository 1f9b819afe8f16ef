' Stand-in for Oracle's Oracle.DataAccess.Client: no Oracle server runs here. It holds only the
' members that the site calls and hands them on to PostgreSQL through Npgsql. As with Oracle, the
' :name placeholders are taken as written, the database converts a text value to its column's type,
' and an empty string is stored as NULL.
Imports Npgsql
Imports NpgsqlTypes

Public Class OracleConnection
    Friend ReadOnly Connection As NpgsqlConnection

    Public Sub New(ByVal connectionString As String)
        Connection = New NpgsqlConnection(connectionString)
    End Sub

    Public Sub Open()
        Connection.Open()
    End Sub

    Public Sub Close()
        Connection.Close()
    End Sub
End Class

Public Class OracleParameter
    Inherits NpgsqlParameter

    Public Sub New(ByVal name As String, ByVal value As Object)
        MyBase.New(name, NpgsqlDbType.Unknown)
        Me.Value = If("".Equals(value), DBNull.Value, value)
    End Sub
End Class

Public Class OracleCommand
    Friend ReadOnly Command As NpgsqlCommand

    Public Sub New(ByVal sql As String, ByVal connection As OracleConnection)
        Command = New NpgsqlCommand(sql, connection.Connection)
    End Sub

    Public ReadOnly Property Parameters As NpgsqlParameterCollection
        Get
            Return Command.Parameters
        End Get
    End Property

    Public Function ExecuteScalar() As Object
        Return Command.ExecuteScalar()
    End Function

    Public Function ExecuteNonQuery() As Integer
        Return Command.ExecuteNonQuery()
    End Function
End Class

Public Class OracleDataAdapter
    Public ReadOnly SelectCommand As OracleCommand

    Public Sub New(ByVal sql As String, ByVal connection As OracleConnection)
        SelectCommand = New OracleCommand(sql, connection)
    End Sub

    Public Function Fill(ByVal table As DataTable) As Integer
        Return New NpgsqlDataAdapter(SelectCommand.Command).Fill(table)
    End Function
End Class
