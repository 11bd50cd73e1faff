' Stand-in for SMO's ServerConnection: one System.Data.SqlClient connection whose transaction is
' T-SQL text. It does not pool, reconnect, auto-disconnect or nest transactions.
Namespace Microsoft.SqlServer.Management.Common

    Public Enum AutoDisconnectMode
        NoAutoDisconnect = 1
    End Enum

    Public Class ServerConnection

        Private m_connection As SqlConnection

        Public Property ConnectionString As String
        Public Property AutoDisconnectMode As AutoDisconnectMode

        ''' <summary>
        ''' Nothing until Connect is called, unlike SMO, whose SqlConnectionObject exists before
        ''' connecting; so Server.Databases throws here on a server that was never connected.
        ''' </summary>
        Public ReadOnly Property SqlConnectionObject As SqlConnection
            Get
                Return m_connection
            End Get
        End Property

        Public Sub Connect()
            m_connection = New SqlConnection(ConnectionString)
            m_connection.Open()
        End Sub

        Public Sub Disconnect()
            If m_connection IsNot Nothing Then m_connection.Close()
        End Sub

        Public Sub BeginTransaction()
            Run("BEGIN TRANSACTION")
        End Sub

        Public Sub CommitTransaction()
            Run("COMMIT TRANSACTION")
        End Sub

        Public Sub RollBackTransaction()
            Run("ROLLBACK TRANSACTION")
        End Sub

        Friend Sub Run(sql_ As String)
            Using l_cmd As New SqlCommand(sql_, m_connection)
                l_cmd.ExecuteNonQuery()
            End Using
        End Sub

        Friend Function Rows(sql_ As String) As List(Of Object())
            Dim l_rows As New List(Of Object())
            Using l_cmd As New SqlCommand(sql_, m_connection)
                Using l_reader As SqlDataReader = l_cmd.ExecuteReader()
                    While l_reader.Read()
                        Dim l_values(l_reader.FieldCount - 1) As Object
                        l_reader.GetValues(l_values)
                        l_rows.Add(l_values)
                    End While
                End Using
            End Using
            Return l_rows
        End Function

    End Class

End Namespace
