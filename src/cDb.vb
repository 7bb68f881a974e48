Imports System.Data.Common
Imports MySqlConnector

Namespace Global.Ralvaria.Utilities

    ''' <summary>
    ''' Creates MariaDB connections, commands and parameters for one connection string, and runs
    ''' queries on a connection and transaction that the caller opened.
    ''' </summary>
    Public Class cDb
        ''' <summary>
        ''' Used whenever CreateDbConnection is given an empty connection string.
        ''' </summary>
        Private m_sConnectionString As String

        Public Sub New(sConnectionString As String)
            m_sConnectionString = sConnectionString
        End Sub

        ''' <summary>
        ''' An empty string means this object's own connection string.
        ''' </summary>
        Public Function CreateDbConnection(sConnectionString As String) As DbConnection
            ' VB string equality treats Nothing as equal to "", so a Nothing argument also falls
            ' back to the stored connection string.
            If (sConnectionString = "") Then
                sConnectionString = m_sConnectionString
            End If
            ' The connection comes back unopened; the caller opens it and disposes of it.
            Return New MySqlConnection(sConnectionString)
        End Function

        Public Function NewDbCommand(sSQL As String, conn As DbConnection) As DbCommand
            Return New MySqlCommand(sSQL, conn)
        End Function

        Public Function NewDbParameter(sName As String, type As DbType, value As Object) As DbParameter
            ' Setting DbType after construction replaces the type the parameter would otherwise
            ' infer from the value.
            Return New MySqlParameter(sName, value) With {.DbType = type}
        End Function

        ''' <summary>
        ''' The query runs on conn, which must already be open, and inside trans; exceptions from
        ''' the database reach the caller.
        ''' </summary>
        Public Function ExecuteScalarQuery(sSQL As String, sConnectionString As String, conn As DbConnection, trans As DbTransaction, sErrorSource As String) As Object
            Using cmd As DbCommand = NewDbCommand(sSQL, conn)
                cmd.Transaction = trans
                ' Returns the first column of the first row, Nothing when no row comes back, or
                ' DBNull for a SQL NULL.
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function GetDataRowsBySQL(sSQL As String, conn As DbConnection, trans As DbTransaction, sErrorSource As String) As DataRowCollection
            Dim dt As New DataTable
            Using cmd As DbCommand = NewDbCommand(sSQL, conn)
                cmd.Transaction = trans
                ' The DataTable keeps the rows in memory, so they stay usable after the reader and
                ' command are disposed.
                Using reader As DbDataReader = cmd.ExecuteReader()
                    dt.Load(reader)
                End Using
            End Using
            Return dt.Rows
        End Function

        Public Function SQL_LAST_INSERTED_IDENTITY() As String
            ' LAST_INSERT_ID is tracked per connection, so this query must run on the same
            ' connection as the insert.
            Return "SELECT LAST_INSERT_ID()"
        End Function

        Public Shared Function UtcNowForDBInsert() As DateTime
            ' Timestamps come from UTC rather than local time.
            Return DateTime.UtcNow
        End Function
    End Class

End Namespace
