Imports System.Data.SqlClient

''' <summary>
''' Runs the DataLayer's SQL text. Commands run on the transaction's connection, or on the connection
''' given; with no transaction and a connection string, the reader owns a new connection and closes it.
''' </summary>
Public NotInheritable Class SqlHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Uses the transaction's connection as it is and gives the command the transaction; the reader
    ''' opens with default behaviour, so closing it leaves the connection and the transaction to
    ''' their owner.
    ''' </summary>
    Public Shared Function ExecuteReader(ByVal transaction_ As SqlTransaction, ByVal commandType_ As CommandType, ByVal commandText_ As String) As SqlDataReader
        Return CreateCommand(transaction_.Connection, transaction_, commandType_, commandText_).ExecuteReader()
    End Function

    Public Shared Function ExecuteReader(ByVal connection_ As SqlConnection, ByVal commandType_ As CommandType, ByVal commandText_ As String) As SqlDataReader
        ' A closed connection is opened here and handed to the reader with CloseConnection, so
        ' closing the reader closes it again; an already open connection stays the caller's and
        ' remains open after the reader closes.
        If connection_.State = ConnectionState.Closed Then
            connection_.Open()
            Return CreateCommand(connection_, Nothing, commandType_, commandText_).ExecuteReader(CommandBehavior.CloseConnection)
        End If
        Return CreateCommand(connection_, Nothing, commandType_, commandText_).ExecuteReader()
    End Function

    Public Shared Function ExecuteReader(ByVal transaction_ As SqlTransaction, ByVal connectionString_ As String, ByVal commandType_ As CommandType, ByVal commandText_ As String) As SqlDataReader
        ' A transaction takes precedence, and the connection string is then ignored.
        If transaction_ IsNot Nothing Then Return ExecuteReader(transaction_, commandType_, commandText_)
        Dim connection As New SqlConnection(connectionString_)
        Try
            connection.Open()
            Return CreateCommand(connection, Nothing, commandType_, commandText_).ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            connection.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Needs a live transaction; returns the rows affected, and the command is disposed once the
    ''' count is read.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal transaction_ As SqlTransaction, ByVal commandType_ As CommandType, ByVal commandText_ As String) As Integer
        Using command As SqlCommand = CreateCommand(transaction_.Connection, transaction_, commandType_, commandText_)
            Return command.ExecuteNonQuery()
        End Using
    End Function

    Private Shared Function CreateCommand(ByVal connection_ As SqlConnection, ByVal transaction_ As SqlTransaction, ByVal commandType_ As CommandType, ByVal commandText_ As String) As SqlCommand
        ' The transaction may be Nothing; when it is set it must belong to connection_, or
        ' SqlClient rejects the command when it runs.
        Dim command As New SqlCommand(commandText_, connection_)
        command.CommandType = commandType_
        command.Transaction = transaction_
        Return command
    End Function

End Class
