' Data access for one journal-entry row in SQL Server. Private SqlTypes fields mirror the columns,
' and the Insert, Update, Delete, SelectOne and SelectAll overrides each call the matching stored
' procedure with them. The connection comes from the base class. When
' m_bMainConnectionIsCreatedLocal is set, each method opens and closes the connection itself;
' otherwise it joins a pending transaction of the shared provider. Every procedure returns a
' status in @iErrorCode, and a nonzero status becomes an exception wrapped with the method name.
' Typical use: set the properties and call Insert, which stores the new key; or set
' iJournaleintragnr, then call SelectOne, Update or Delete.
Option Explicit On
Option Strict On

Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Imports EdokaAvaloqBridge.clsDBInteractionBase
Imports EdokaAvaloqBridge.Globals

Namespace edokadb
    Public Class clsJournaleintrag
        Inherits clsDBInteractionBase

        ''' <summary>
        ''' Fields use SqlTypes so that a database NULL can be held and sent back as SqlXxx.Null.
        ''' </summary>
        Private m_daDatumzeit As SqlDateTime        'DB Field (datetime)        datumzeit
        Private m_iJournalnr As SqlInt32            'DB Field (int)             journalnr
        ''' <summary>
        ''' Row key. Insert fills it from an output parameter, and SelectOne, Update and Delete send
        ''' it as their lookup input.
        ''' </summary>
        Private m_iJournaleintragnr As SqlInt32     'DB Field (int)             journaleintragnr
        Private m_sEintrag As SqlString             'DB Field (varchar[2048])   eintrag
#Region "Methods"
        ''' <summary>
        ''' Initialisation
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Sends journal number, text and timestamp, and gets the new key and the status code back
        ''' as output parameters. On status 0 it stores the key and returns True. Every other
        ''' outcome throws, so it never returns False.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Dim objCMD As New SqlCommand

            objCMD.CommandText = "dbo.[pr_Journaleintrag_Insert]"
            objCMD.CommandType = CommandType.StoredProcedure
            objCMD.Connection = m_scoMainConnection
            Try
                'Define Parameters for objCMD
                objCMD.Parameters.Add(New SqlParameter("@ijournalnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iJournalnr))
                objCMD.Parameters.Add(New SqlParameter("@seintrag", SqlDbType.VarChar, 2048, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sEintrag))
                objCMD.Parameters.Add(New SqlParameter("@dadatumzeit", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 23, 3, "", DataRowVersion.Proposed, m_daDatumzeit))

                ' The field value passed here only seeds an output parameter; the generated key is
                ' read back after ExecuteNonQuery.
                objCMD.Parameters.Add(New SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))

                objCMD.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

                ' Connection rule shared by all five methods. A locally created connection is
                ' opened here and closed in Finally. A provider connection is not opened here, so
                ' it must already be open, and its pending transaction is attached so the command
                ' runs inside it.
                If m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                    '----
                    'GOTO EXECUTION....
                    '----
                Else
                    If m_cpMainConnectionProvider.bIsTransactionPending Then
                        objCMD.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                        '------
                        'GOTO EXECUTION....
                        '------
                    Else
                        '----
                        'GOTO EXECUTION....
                        '----
                    End If
                End If

                objCMD.ExecuteNonQuery()

                ' Reads the new key from the output parameter into the field; the
                ' iJournaleintragnr property then returns it.
                Me.m_iJournaleintragnr = CType(objCMD.Parameters("@ijournaleintragnr").Value, SqlInt32)
                Me.m_iErrorCode = CType(objCMD.Parameters("@iErrorCode").Value, SqlInt32)
                ' Any nonzero status, for example 1, throws here. The Catch below wraps it again,
                ' so callers find the procedure's message in InnerException.
                If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Journaleintrag_Insert' reported the ErrorCode: " + m_iErrorCode.ToString)
                Else
                    Return True
                End If
            Catch objException As Exception
                ' Every failure reaches the caller as this wrapper, including connection errors
                ' and a nonzero status. The original exception is kept as InnerException.
                Throw New Exception("clsJournaleintrag::Insert::Error occured.", objException)
            Finally
                ' Only a connection this object created is closed, so a shared connection and its
                ' open transaction stay usable for later calls.
                If m_bMainConnectionIsCreatedLocal Then m_scoMainConnection.Close()
                objCMD.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Writes all four columns for the row named by m_iJournaleintragnr and returns True on
        ''' status 0. The key is the only parameter declared non-nullable.
        ''' </summary>
        Public Overrides Function Update() As Boolean
            Dim objCMD As New SqlCommand

            objCMD.CommandText = "dbo.[pr_Journaleintrag_Update]"
            objCMD.CommandType = CommandType.StoredProcedure
            objCMD.Connection = m_scoMainConnection
            Try
                'Define Parameters for objCMD
                objCMD.Parameters.Add(New SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))
                objCMD.Parameters.Add(New SqlParameter("@ijournalnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iJournalnr))
                objCMD.Parameters.Add(New SqlParameter("@seintrag", SqlDbType.VarChar, 2048, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sEintrag))
                objCMD.Parameters.Add(New SqlParameter("@dadatumzeit", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 23, 3, "", DataRowVersion.Proposed, m_daDatumzeit))


                objCMD.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

                If m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                    '----
                    'GOTO EXECUTION....
                    '----
                Else
                    If m_cpMainConnectionProvider.bIsTransactionPending Then
                        objCMD.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                        '------
                        'GOTO EXECUTION....
                        '------
                    Else
                        '----
                        'GOTO EXECUTION....
                        '----
                    End If
                End If

                objCMD.ExecuteNonQuery()

                ' Only the status is read back; the fields are not refreshed from the database
                ' after the update.
                Me.m_iErrorCode = CType(objCMD.Parameters("@iErrorCode").Value, SqlInt32)
                If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Journaleintrag_Update' reported the ErrorCode: " + m_iErrorCode.ToString)
                Else
                    Return True
                End If
            Catch objException As Exception
                Throw New Exception("clsJournaleintrag::Update::Error occured.", objException)
            Finally
                If m_bMainConnectionIsCreatedLocal Then m_scoMainConnection.Close()
                objCMD.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Removes the row whose key is in m_iJournaleintragnr. The fields are not cleared, so the
        ''' object still holds the deleted row's values.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            Dim objCMD As New SqlCommand

            objCMD.CommandText = "dbo.[pr_Journaleintrag_Delete]"
            objCMD.CommandType = CommandType.StoredProcedure
            objCMD.Connection = m_scoMainConnection
            Try
                'Define Parameters for objCMD
                objCMD.Parameters.Add(New SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))

                objCMD.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

                If m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                    '----
                    'GOTO EXECUTION....
                    '----
                Else
                    If m_cpMainConnectionProvider.bIsTransactionPending Then
                        objCMD.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                        '------
                        'GOTO EXECUTION....
                        '------
                    Else
                        '----
                        'GOTO EXECUTION....
                        '----
                    End If
                End If

                objCMD.ExecuteNonQuery()

                Me.m_iErrorCode = CType(objCMD.Parameters("@iErrorCode").Value, SqlInt32)
                If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Journaleintrag_Delete' reported the ErrorCode: " + m_iErrorCode.ToString)
                Else
                    Return True
                End If
            Catch objException As Exception
                Throw New Exception("clsJournaleintrag::Delete::Error occured.", objException)
            Finally
                If m_bMainConnectionIsCreatedLocal Then m_scoMainConnection.Close()
                objCMD.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' A SqlDataAdapter fills a table named Journaleintrag from the procedure. The code then
        ''' checks the status, copies the first row, if there is one, into the fields and returns
        ''' the table.
        ''' </summary>
        Public Overrides Function SelectOne() As DataTable
            Dim objCMD As New SqlCommand
            'Initialize DataTable
            Dim objDTBResult As New DataTable("Journaleintrag")
            'Initialise a SqlDataAdapter
            Dim objDAPInteraction As New SqlDataAdapter(objCMD)

            objCMD.CommandText = "dbo.[pr_Journaleintrag_SelectOne]"
            objCMD.CommandType = CommandType.StoredProcedure
            objCMD.Connection = m_scoMainConnection
            Try
                'Define Parameters for objCMD
                objCMD.Parameters.Add(New SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))

                objCMD.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

                If m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                    '----
                    'GOTO EXECUTION....
                    '----
                Else
                    If m_cpMainConnectionProvider.bIsTransactionPending Then
                        objCMD.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                        '------
                        'GOTO EXECUTION....
                        '------
                    Else
                        '----
                        'GOTO EXECUTION....
                        '----
                    End If
                End If

                'Fill DataTable
                objDAPInteraction.Fill(objDTBResult)

                ' Output parameters are populated only after the result reader is closed, which
                ' Fill has done by now, so the status is read after Fill.
                Me.m_iErrorCode = CType(objCMD.Parameters("@iErrorCode").Value, SqlInt32)
                If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Journaleintrag_SelectOne' reported the ErrorCode: " + m_iErrorCode.ToString)
                Else
                    ' With no rows the fields keep their previous values and an empty table is
                    ' returned. Callers must check Rows.Count to tell a missing key from a found
                    ' one.
                    If objDTBResult.Rows.Count > 0 Then
                        m_iJournaleintragnr = CType(objDTBResult.Rows(0).Item("journaleintragnr"), Integer)
                        ' Each nullable column maps DBNull to the matching Null. Otherwise the
                        ' value is cast to Integer, String or Date and widened to the Sql type.
                        ' The key column at the line above has no DBNull check.
                        If objDTBResult.Rows(0).Item("journalnr") Is DBNull.Value Then
                            m_iJournalnr = SqlInt32.Null
                        Else
                            m_iJournalnr = CType(objDTBResult.Rows(0).Item("journalnr"), Integer)
                        End If
                        If objDTBResult.Rows(0).Item("eintrag") Is DBNull.Value Then
                            m_sEintrag = SqlString.Null
                        Else
                            m_sEintrag = CType(objDTBResult.Rows(0).Item("eintrag"), String)
                        End If
                        If objDTBResult.Rows(0).Item("datumzeit") Is DBNull.Value Then
                            m_daDatumzeit = SqlDateTime.Null
                        Else
                            m_daDatumzeit = CType(objDTBResult.Rows(0).Item("datumzeit"), Date)
                        End If
                    End If
                    Return objDTBResult
                End If
            Catch objException As Exception
                Throw New Exception("clsJournaleintrag::SelectOne::Error occured.", objException)
            Finally
                If m_bMainConnectionIsCreatedLocal Then m_scoMainConnection.Close()
                objCMD.Dispose()
                objDAPInteraction.Dispose()
            End Try
        End Function
        Public Overrides Function SelectAll() As DataTable
            Dim objCMD As New SqlCommand
            'Initialize DataTable
            Dim objDTBResult As New DataTable("Journaleintrag")
            'Initialise a SqlDataAdapter
            Dim objDAPInteraction As New SqlDataAdapter(objCMD)

            objCMD.CommandText = "dbo.[pr_Journaleintrag_SelectAll]"
            objCMD.CommandType = CommandType.StoredProcedure
            objCMD.Connection = m_scoMainConnection
            Try

                objCMD.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

                If m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                    '----
                    'GOTO EXECUTION....
                    '----
                Else
                    If m_cpMainConnectionProvider.bIsTransactionPending Then
                        objCMD.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                        '------
                        'GOTO EXECUTION....
                        '------
                    Else
                        '----
                        'GOTO EXECUTION....
                        '----
                    End If
                End If

                'Fill DataTable
                objDAPInteraction.Fill(objDTBResult)

                ' A nonzero status discards the filled table and throws instead of returning a
                ' partial result.
                Me.m_iErrorCode = CType(objCMD.Parameters("@iErrorCode").Value, SqlInt32)
                If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Journaleintrag_SelectAll' reported the ErrorCode: " + m_iErrorCode.ToString)
                Else
                    Return objDTBResult
                End If
            Catch objException As Exception
                Throw New Exception("clsJournaleintrag::SelectAll::Error occured.", objException)
            Finally
                If m_bMainConnectionIsCreatedLocal Then m_scoMainConnection.Close()
                objCMD.Dispose()
                objDAPInteraction.Dispose()
            End Try
        End Function
#End Region
        ''' <remarks>Not Null Column (int)</remarks>
        Public Property iJournaleintragnr() As SqlInt32
            Get
                Return m_iJournaleintragnr
            End Get
            Set(ByVal Value As SqlInt32)
                ' Null is refused because Update, Delete and SelectOne send the key as a
                ' non-nullable input, so a caller cannot store SqlInt32.Null through this
                ' property. SelectOne and Insert write the field directly and bypass this check.
                If Value.IsNull Then
                    Throw New ArgumentOutOfRangeException("iJournaleintragnr", "iJournaleintragnr can't be NULL")
                End If
                m_iJournaleintragnr = Value
            End Set
        End Property
        ''' <summary>
        ''' Unlike the key, journal number, text and timestamp accept Null and reach the procedures
        ''' as nullable inputs.
        ''' </summary>
        Public Property iJournalnr() As SqlInt32
            Get
                Return m_iJournalnr
            End Get
            Set(ByVal Value As SqlInt32)
                m_iJournalnr = Value
            End Set
        End Property
        Public Property sEintrag() As SqlString
            Get
                Return m_sEintrag
            End Get
            Set(ByVal Value As SqlString)
                m_sEintrag = Value
            End Set
        End Property
        Public Property daDatumzeit() As SqlDateTime
            Get
                Return m_daDatumzeit
            End Get
            Set(ByVal Value As SqlDateTime)
                m_daDatumzeit = Value
            End Set
        End Property
    End Class
End Namespace
