' Stand-in for System.Data.OleDb and its MySQLProv provider, which Mono does not have (OLE DB is Windows only).
' Only what Form1 calls; the work is handed on to MySqlConnector. Compiled into the program only off Windows.
Imports System.Data.Common
Imports MySqlConnector

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As MySqlConnection

        Public Sub New(ByVal connectionString As String)
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            builder.Remove("Provider")
            Connection = New MySqlConnection(builder.ConnectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly Command As MySqlCommand
        Public ReadOnly Parameters As OleDbParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Command = New MySqlCommand(commandText, connection.Connection)
            Parameters = New OleDbParameterCollection(Command.Parameters)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly Parameters As MySqlParameterCollection

        Friend Sub New(ByVal parameters As MySqlParameterCollection)
            Me.Parameters = parameters
        End Sub

        ' As in OLE DB, parameters bind to the ? placeholders by their order; the name is not handed on.
        Public Function Add(ByVal parameterName As String, ByVal value As Object) As MySqlParameter
            Return Parameters.AddWithValue("", value)
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public UpdateCommand As OleDbCommand
    End Class

End Namespace
