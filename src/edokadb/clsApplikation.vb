Option Explicit On
Option Strict On

Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Namespace edokadb
    ''' <summary>
    ''' One row of the applikation table: the application number and its last run.
    ''' </summary>
    Public Class clsApplikation
        Inherits clsDBInteractionBase

        Private m_daLastrun As SqlDateTime          'DB Field (datetime)        lastrun
        ''' <summary>
        ''' Both fields start as the SqlTypes default, which is Null; the iApplikationnr setter
        ''' refuses Null, so the number is Null only until it is first set or loaded.
        ''' </summary>
        Private m_iApplikationnr As SqlInt32        'DB Field (int)             applikationnr
#Region "Methods"
        ''' <summary>
        ''' Writes daLastrun to the row of iApplikationnr.
        ''' </summary>
        Public Overrides Function Update() As Boolean
            Dim objCMD As New SqlCommand

            objCMD.CommandText = "dbo.[pr_Applikation_Update]"
            objCMD.CommandType = CommandType.StoredProcedure
            objCMD.Connection = m_scoMainConnection
            Try
                ' The long constructor passes size, nullability, precision and scale along with
                ' the value; SqlClient sends a SqlInt32 or SqlDateTime that IsNull as a database
                ' NULL.
                objCMD.Parameters.Add(New SqlParameter("@iapplikationnr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iApplikationnr))
                objCMD.Parameters.Add(New SqlParameter("@dalastrun", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 23, 3, "", DataRowVersion.Proposed, m_daLastrun))
                ' Output parameter, sent with the last error code as its input; the code it
                ' returns after the call decides between success and failure.
                objCMD.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

                ' A local connection is opened here and closed in Finally. A provider's connection
                ' must already be open, or ExecuteNonQuery throws; a pending transaction has to be
                ' put on the command, since SqlClient refuses commands on a connection that has
                ' one without it.
                If m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                ElseIf m_cpMainConnectionProvider.bIsTransactionPending Then
                    objCMD.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If

                objCMD.ExecuteNonQuery()

                Me.m_iErrorCode = CType(objCMD.Parameters("@iErrorCode").Value, SqlInt32)
                ' SqlInt32.Equals is False when either side is Null, so a Null code fails just as
                ' a nonzero one does.
                If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Applikation_Update' reported the ErrorCode: " + m_iErrorCode.ToString)
                Else
                    Return True
                End If
            Catch objException As Exception
                ' Wraps every failure, including the error-code exception thrown above, so the
                ' cause is in InnerException.
                Throw New Exception("clsApplikation::Update::Error occured.", objException)
            Finally
                ' Runs after the Return as well; a provider's connection stays open for its
                ' caller.
                If m_bMainConnectionIsCreatedLocal Then m_scoMainConnection.Close()
                objCMD.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Loads the row of iApplikationnr into the fields and also returns the table.
        ''' </summary>
        Public Overrides Function SelectOne() As DataTable
            Dim objCMD As New SqlCommand
            Dim objDTBResult As New DataTable("Applikation")
            Dim objDAPInteraction As New SqlDataAdapter(objCMD)

            objCMD.CommandText = "dbo.[pr_Applikation_SelectOne]"
            objCMD.CommandType = CommandType.StoredProcedure
            objCMD.Connection = m_scoMainConnection
            Try
                objCMD.Parameters.Add(New SqlParameter("@iapplikationnr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iApplikationnr))
                objCMD.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

                If m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                ElseIf m_cpMainConnectionProvider.bIsTransactionPending Then
                    objCMD.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If

                ' Fill opens and closes a closed connection by itself, so unlike Update this also
                ' runs on a provider whose connection is still closed.
                objDAPInteraction.Fill(objDTBResult)

                ' SqlClient fills output parameters only after all result rows are read, which
                ' Fill has done by now.
                Me.m_iErrorCode = CType(objCMD.Parameters("@iErrorCode").Value, SqlInt32)
                If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Applikation_SelectOne' reported the ErrorCode: " + m_iErrorCode.ToString)
                Else
                    ' With no matching row the fields keep their earlier values and the empty
                    ' table is returned without an error; for example, iApplikationnr 7 with no
                    ' row leaves daLastrun as it was.
                    If objDTBResult.Rows.Count > 0 Then
                        m_iApplikationnr = CType(objDTBResult.Rows(0).Item("applikationnr"), Integer)
                        ' CType to Date would throw on DBNull, so a missing lastrun is mapped to
                        ' SqlDateTime.Null first.
                        If objDTBResult.Rows(0).Item("lastrun") Is DBNull.Value Then
                            m_daLastrun = SqlDateTime.Null
                        Else
                            m_daLastrun = CType(objDTBResult.Rows(0).Item("lastrun"), Date)
                        End If
                    End If
                    Return objDTBResult
                End If
            Catch objException As Exception
                Throw New Exception("clsApplikation::SelectOne::Error occured.", objException)
            Finally
                If m_bMainConnectionIsCreatedLocal Then m_scoMainConnection.Close()
                objCMD.Dispose()
                objDAPInteraction.Dispose()
            End Try
        End Function
#End Region
        ''' <remarks>Not Null Column (int)</remarks>
        Public Property iApplikationnr() As SqlInt32
            Get
                Return m_iApplikationnr
            End Get
            Set(ByVal Value As SqlInt32)
                If Value.IsNull Then
                    Throw New ArgumentOutOfRangeException("iApplikationnr", "iApplikationnr can't be NULL")
                End If
                m_iApplikationnr = Value
            End Set
        End Property
        Public Property daLastrun() As SqlDateTime
            Get
                Return m_daLastrun
            End Get
            Set(ByVal Value As SqlDateTime)
                m_daLastrun = Value
            End Set
        End Property
    End Class
End Namespace
