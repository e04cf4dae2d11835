Option Explicit On
Option Strict On

Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Namespace edokadb
    ''' <summary>
    ''' One run of an application in the journal table. Its entries refer to iJournalnr.
    ''' </summary>
    Public Class clsJournal
        Inherits clsDBInteractionBase

        ''' <summary>
        ''' Stays Null until Insert reads back the number the procedure assigns; there is no setter.
        ''' </summary>
        Private m_iJournalnr As SqlInt32            'DB Field (int)             journalnr
        Private m_iApplikationnr As SqlInt32        'DB Field (int)             applikationnr
        Private m_daStart As SqlDateTime            'DB Field (datetime)        start
        Private m_bFehlerhaft As SqlBoolean         'DB Field (bit)             fehlerhaft
        Private m_sFehlerbeschreibung As SqlString  'DB Field (varchar[1024])   fehlerbeschreibung
#Region "Methods"
        ''' <summary>
        ''' Inserts the row. The procedure assigns the number, which is read back into iJournalnr.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Dim objCMD As New SqlCommand

            objCMD.CommandText = "dbo.[pr_Journal_Insert]"
            objCMD.CommandType = CommandType.StoredProcedure
            objCMD.Connection = m_scoMainConnection
            Try
                ' Marked nullable, and the setter has no Null check, so a Null application number
                ' goes out as NULL instead of being refused on the client as in clsApplikation.
                objCMD.Parameters.Add(New SqlParameter("@iapplikationnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iApplikationnr))
                objCMD.Parameters.Add(New SqlParameter("@dastart", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 23, 3, "", DataRowVersion.Proposed, m_daStart))
                objCMD.Parameters.Add(New SqlParameter("@bfehlerhaft", SqlDbType.Bit, 1, ParameterDirection.Input, True, 1, 0, "", DataRowVersion.Proposed, m_bFehlerhaft))
                ' SqlClient cuts an input value longer than Size, so a description of 1500
                ' characters is sent as its first 1024.
                objCMD.Parameters.Add(New SqlParameter("@sfehlerbeschreibung", SqlDbType.VarChar, 1024, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sFehlerbeschreibung))
                ' Output parameter for the number the procedure assigns; its input is the current
                ' m_iJournalnr, which is Null on a first Insert.
                objCMD.Parameters.Add(New SqlParameter("@ijournalnr", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iJournalnr))
                objCMD.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

                ' Connection rules as in clsApplikation: a local connection is opened here and
                ' closed in Finally, a provider's connection must already be open, and its pending
                ' transaction goes on the command.
                If m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                ElseIf m_cpMainConnectionProvider.bIsTransactionPending Then
                    objCMD.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If

                objCMD.ExecuteNonQuery()

                ' Read before the error check, so after a failed call iJournalnr still holds
                ' whatever the procedure returned for it.
                Me.m_iJournalnr = CType(objCMD.Parameters("@ijournalnr").Value, SqlInt32)
                Me.m_iErrorCode = CType(objCMD.Parameters("@iErrorCode").Value, SqlInt32)
                If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Journal_Insert' reported the ErrorCode: " + m_iErrorCode.ToString)
                Else
                    Return True
                End If
            Catch objException As Exception
                ' Every failure, the error-code exception included, is rethrown wrapped with its
                ' cause as InnerException.
                Throw New Exception("clsJournal::Insert::Error occured.", objException)
            Finally
                ' Runs after the Return as well; only a connection the object created itself is
                ' closed.
                If m_bMainConnectionIsCreatedLocal Then m_scoMainConnection.Close()
                objCMD.Dispose()
            End Try
        End Function
#End Region
        Public ReadOnly Property iJournalnr() As SqlInt32
            Get
                Return m_iJournalnr
            End Get
        End Property
        Public Property iApplikationnr() As SqlInt32
            Get
                Return m_iApplikationnr
            End Get
            Set(ByVal Value As SqlInt32)
                m_iApplikationnr = Value
            End Set
        End Property
        Public Property daStart() As SqlDateTime
            Get
                Return m_daStart
            End Get
            Set(ByVal Value As SqlDateTime)
                m_daStart = Value
            End Set
        End Property
        Public Property bFehlerhaft() As SqlBoolean
            Get
                Return m_bFehlerhaft
            End Get
            Set(ByVal Value As SqlBoolean)
                m_bFehlerhaft = Value
            End Set
        End Property
        Public Property sFehlerbeschreibung() As SqlString
            Get
                Return m_sFehlerbeschreibung
            End Get
            Set(ByVal Value As SqlString)
                m_sFehlerbeschreibung = Value
            End Set
        End Property
    End Class
End Namespace
