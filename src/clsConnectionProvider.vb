Imports System.Data.SqlClient
''' <summary>
''' Holds one SqlConnection that several edokadb objects share. The connection string goes straight
''' to that connection, so callers may hand scoDBConnection on before it is opened.
''' </summary>
Public Class clsConnectionProvider
    Private m_scoDBConnection As New SqlConnection
    Private m_stCurrentTransaction As SqlTransaction

    Public Property sConnectionString() As String
        Get
            Return m_scoDBConnection.ConnectionString
        End Get
        Set(ByVal Value As String)
            m_scoDBConnection.ConnectionString = Value
        End Set
    End Property

    Public ReadOnly Property scoDBConnection() As SqlConnection
        Get
            Return m_scoDBConnection
        End Get
    End Property

    Public ReadOnly Property bIsTransactionPending() As Boolean
        Get
            Return Not m_stCurrentTransaction Is Nothing
        End Get
    End Property

    Public ReadOnly Property stCurrentTransaction() As SqlTransaction
        Get
            Return m_stCurrentTransaction
        End Get
    End Property

    ''' <summary>
    ''' Opens the connection unless it is already open.
    ''' </summary>
    Public Function OpenConnection() As Boolean
        If m_scoDBConnection.State <> ConnectionState.Open Then m_scoDBConnection.Open()
        Return True
    End Function

    ''' <summary>
    ''' Commits or rolls back a pending transaction, then closes the connection.
    ''' </summary>
    Public Function CloseConnection(ByVal bCommitPendingTransaction As Boolean) As Boolean
        If bIsTransactionPending Then
            If bCommitPendingTransaction Then
                m_stCurrentTransaction.Commit()
            Else
                m_stCurrentTransaction.Rollback()
            End If
            m_stCurrentTransaction = Nothing
        End If
        m_scoDBConnection.Close()
        Return True
    End Function
End Class
