' Sends one document trigger to a remote Oracle system. The caller first sets the trigger values
' through the properties, then calls SendData. SendData uses one connection and one command for
' three stored-procedure calls in order: open a session, run the trigger procedure with the
' property values, then close the session. Each parameter set is cleared before the next call.
' Afterwards the caller reads hasErrors and, when the UseORetvalue setting is on,
' Error_Description. These are the only results, since SendData returns nothing and no property is
' refreshed from the database.
Option Explicit On
Option Strict On

Imports EdokaAvaloqBridge.Globals

Namespace Avaloq
    Public Class AvaloqSender
        ''' <summary>
        ''' Names of the stored procedures SendData calls: the trigger procedure, plus the open- and
        ''' close-session procedures that wrap it on the same connection.
        ''' </summary>
        Private Const queryString As String = "k.quavarel$out_dsp_in#.edoka#trigger_prc"
        Private Const queryStringGetValues As String = "k.quavarel$out_dsp_in#.edoka_get_values"
        Private Const queryStringOpenSession As String = "k.session#.open_session"
        Private Const queryStringCloseSession As String = "k.session#.close_session"
        ''' <summary>
        ''' Fixed arguments for the open-session procedure; every call of SendData passes these same
        ''' three values.
        ''' </summary>
        Private Const avqOracleUser As String = "QUAVAREL$I_EDOKA"
        Private Const avqSecUserId As Integer = 34
        Private Const avqBuId As Integer = 1
        Private Const edkFaDokTyp As String = "1688"
        ''' <summary>
        ''' Read once in the constructor, so changing the global connection string later does not
        ''' affect an existing instance.
        ''' </summary>
        Private connStrg As String

        ''' <summary>
        ''' SendData sets this True before any work and clears it only when the trigger procedure
        ''' returns OK, so any exception leaves it True.
        ''' </summary>
        Private _hasErrors As Boolean
        Private _dlvEDK As Boolean
        Private _dlvAVQ As Boolean
        Private _edkDokNr As String
        Private _edkDokTypOvr As Boolean
        Private _edkDokBezeichnung As String
        Private _qrcode As String
        Private _bpnr As String
        ''' <summary>
        ''' Stored as a string; obj_nr converts it with CStr on set and CLng on get, so 42 is kept
        ''' as "42" and read back as 42.
        ''' </summary>
        Private m_Obj_nr As String
        Private m_Obj_Type_id As Integer
        Private m_Trig_Obj_id As String
        ''' <summary>
        ''' Also kept as text; DocumentTypeId converts it with CStr on set and CInt on get.
        ''' </summary>
        Private m_Dok_Typ_id As String
        Private m_Dok_Status_ID As Integer
        Private m_Script_ID As Integer
        Private m_Instructions As String
        Private m_err_desc As String
        Private clslog As New clsLog
        Public Sub New()
            connStrg = Globals.sConnectionstring_Avaloq
        End Sub

        Public ReadOnly Property hasErrors() As Boolean
            Get
                Return _hasErrors
            End Get
        End Property

        Public Property obj_nr() As Long
            Get
                Return CLng(m_Obj_nr)
            End Get
            Set(ByVal value As Long)
                m_Obj_nr = CStr(value)
            End Set
        End Property
        Public Property Obj_Type_ID() As Integer
            Get
                Return m_Obj_Type_id
            End Get
            Set(ByVal value As Integer)
                m_Obj_Type_id = value
            End Set
        End Property

        Public Property Trig_Obj_ID() As String
            Get
                Return m_Trig_Obj_id
            End Get
            Set(ByVal value As String)
                m_Trig_Obj_id = value
            End Set
        End Property
        Public Property DocumentTypeId() As Integer
            Get
                Return CInt(m_Dok_Typ_id)
            End Get
            Set(ByVal value As Integer)
                m_Dok_Typ_id = CStr(value)
            End Set
        End Property

        ''' <summary>
        ''' Declared as Object but backed by an Integer. The setter runs CInt, so 3.0 or "3" are
        ''' stored as 3, and a non-numeric value throws InvalidCastException.
        ''' </summary>
        Public Property Dok_Status_ID() As Object

            Get
                Return m_Dok_Status_ID
            End Get

            Set(ByVal value As Object)
                m_Dok_Status_ID = CInt(value)
            End Set

        End Property
        Public Property Script_ID() As Integer
            Get
                Return m_Script_ID
            End Get
            Set(ByVal value As Integer)
                m_Script_ID = value
            End Set
        End Property

        Public Property Instructions() As String
            Get
                Return m_Instructions
            End Get
            Set(ByVal value As String)
                m_Instructions = value
            End Set
        End Property
        Public Property Error_Description() As String
            Get
                Return m_err_desc
            End Get
            Set(ByVal value As String)
                m_err_desc = value
            End Set
        End Property

        Public Sub SendData()
            Error_Description = ""       'leeren wegen Doppeleinträge im Log

            Dim objConn As OracleClient.OracleConnection
            Dim objCmd As OracleClient.OracleCommand
            Dim objReader As OracleClient.OracleDataReader

            _hasErrors = True 'Vorbelegen, dass ein Fehler ausgeloest wird (spaeter durch Loeschen korregiert)!!
            clslog.Writelog("Avaloq-Aufruf OpenSession: ", 0)
            clslog.Writelog("-  avqSecUserID" & avqSecUserId.ToString, 0)
            clslog.Writelog("-  avqOracleUserQUAVAREL$I_EDOKA", 0)
            clslog.Writelog("-  avqBUID" & avqBuId.ToString, 0)
            ' A new connection and command are built on every call and reused for all three
            ' procedures, so the session opened below belongs to this connection.
            objConn = New OracleClient.OracleConnection
            objConn.ConnectionString = connStrg

            objCmd = objConn.CreateCommand

            objCmd.Parameters.Clear()
            objCmd.CommandText = queryStringOpenSession
            objCmd.CommandType = CommandType.StoredProcedure

            objCmd.Parameters.Add(New OracleClient.OracleParameter("i_sec_user_id", OracleClient.OracleType.Int32)).Value = avqSecUserId
            objCmd.Parameters.Add(New OracleClient.OracleParameter("i_oracle_user", OracleClient.OracleType.VarChar)).Value = avqOracleUser
            objCmd.Parameters.Add(New OracleClient.OracleParameter("i_bu_id", OracleClient.OracleType.Int32)).Value = avqBuId
            ' If opening or executing fails and the connection is still closed, both are tried
            ' once more outside any Try. A second failure then propagates to the caller with
            ' _hasErrors still True.
            Try
                objConn.Open()
                objCmd.ExecuteReader().Close()
            Catch ex As Exception
                clslog.Writelog("- OpenSession Failed: " & ex.Message, 1)
                If objConn.State = ConnectionState.Closed Then
                    objConn.Open()
                    objCmd.ExecuteReader().Close()
                End If
            End Try

            clslog.Writelog("Avaloq edoka#trigger_prc ", 0)
            ' Clears the open-session parameters so they are not sent along with the trigger call.
            objCmd.Parameters.Clear()
            objCmd.CommandText = queryString
            objCmd.CommandType = CommandType.StoredProcedure

            ' The order of these Add calls fixes the indexes used later. Indexes 0–6 are the
            ' inputs, 7 is o_ret_val and 8 is o_err_desc, which the logging and the result check
            ' read by position.
            objCmd.Parameters.Add(New OracleClient.OracleParameter("i_obj_nr", OracleClient.OracleType.Number)).Value = obj_nr
            objCmd.Parameters.Add(New OracleClient.OracleParameter("i_obj_type_id", OracleClient.OracleType.Number)).Value = Obj_Type_ID
            objCmd.Parameters.Add(New OracleClient.OracleParameter("i_trig_obj_id", OracleClient.OracleType.VarChar, 22)).Value = Trig_Obj_ID
            objCmd.Parameters.Add(New OracleClient.OracleParameter("i_dok_typ_id", OracleClient.OracleType.Number)).Value = DocumentTypeId
            objCmd.Parameters.Add(New OracleClient.OracleParameter("i_dok_status_id", OracleClient.OracleType.Number)).Value = Dok_Status_ID
            objCmd.Parameters.Add(New OracleClient.OracleParameter("i_script_id", OracleClient.OracleType.Number)).Value = Script_ID
            objCmd.Parameters.Add(New OracleClient.OracleParameter("i_instructions", OracleClient.OracleType.VarChar)).Value = Instructions
            objCmd.Parameters.Add(New OracleClient.OracleParameter("o_ret_val", OracleClient.OracleType.Char, 4000)).Direction = ParameterDirection.Output
            ' o_err_desc is added only when the setting is exactly the string "True". The same
            ' test later guards the read of Parameters(8), which exists only in that case.
            If My.Settings.UseORetvalue = "True" Then

                objCmd.Parameters.Add(New OracleClient.OracleParameter("o_err_desc", OracleClient.OracleType.VarChar, 1024)).Direction = ParameterDirection.Output
            End If
            ' Value.ToString is called on every input, so Trig_Obj_ID and Instructions must be set
            ' before SendData.
            clslog.Writelog("- " & objCmd.Parameters(0).ParameterName & ": " & objCmd.Parameters(0).Value.ToString, 0)
            clslog.Writelog("- " & objCmd.Parameters(1).ParameterName & ": " & objCmd.Parameters(1).Value.ToString, 0)
            clslog.Writelog("- " & objCmd.Parameters(2).ParameterName & ": " & objCmd.Parameters(2).Value.ToString, 0)
            clslog.Writelog("- " & objCmd.Parameters(3).ParameterName & ": " & objCmd.Parameters(3).Value.ToString, 0)

            clslog.Writelog("- " & objCmd.Parameters(4).ParameterName & ": " & objCmd.Parameters(4).Value.ToString, 0)
            clslog.Writelog("- " & objCmd.Parameters(5).ParameterName & ": " & objCmd.Parameters(5).Value.ToString, 0)
            clslog.Writelog("- " & objCmd.Parameters(6).ParameterName & ": " & objCmd.Parameters(6).Value.ToString, 0)
            ' Only the name of o_ret_val is logged here because it has no value before execution.
            clslog.Writelog("- " & objCmd.Parameters(7).ParameterName & ": ", 0)
            clslog.Writelog("-", 0)
            clslog.Writelog("- Open", 0)
            Try ' Re-connect Avaloq
                ' The connection normally stays open from the session step and is reopened only if
                ' it was closed.
                If objConn.State = ConnectionState.Open Then
                    ' Do nothing
                Else
                    objConn.Open()
                End If

                clslog.Writelog("Execute Reader", 0)
                objReader = objCmd.ExecuteReader

                ' The outcome comes from the output parameter, not from a row; Read advances the
                ' reader once before the value is logged and checked.
                objReader.Read()
                clslog.Writelog("Execute Reader - Result: " & Trim(objCmd.Parameters(7).Value.ToString), 0)
                ' Example: a return of "OK" with surrounding blanks trims to "OK" and clears
                ' _hasErrors. Any other text keeps it True and, with UseORetvalue on, copies
                ' o_err_desc into Error_Description.
                Select Case Trim(CStr(objCmd.Parameters(7).Value))
                    Case "OK"
                        _hasErrors = False
                    Case Else
                        _hasErrors = True
                        If My.Settings.UseORetvalue = "True" Then
                            Error_Description = CStr(objCmd.Parameters(8).Value)
                        End If
                End Select

                ' The session ends with the call, and the connection is released.
                objReader.Close()
                ' The close-session call runs on the same connection after the reader is closed.
                ' CommandType is still StoredProcedure from the trigger call.
                objCmd.Parameters.Clear()
                objCmd.CommandText = queryStringCloseSession
                objCmd.ExecuteReader().Close()
                objCmd.Dispose()
                objConn.Close()
                objConn.Dispose()
                objConn = Nothing


                objReader = Nothing
                objCmd = Nothing
            Catch ex As Exception
                ' On failure in the trigger or close steps, _hasErrors stays True. The error is
                ' logged and written to the console. If the connection is still open,
                ' close-session is attempted, errors from that attempt are ignored, and the
                ' command and connection are disposed.
                clslog.Writelog("avq Send_data failed: " & ex.Message, 1)
                Console.WriteLine(ex.Message)
                If objConn.State = ConnectionState.Open Then
                    objCmd.Parameters.Clear()
                    objCmd.CommandText = queryStringCloseSession
                    objCmd.CommandType = CommandType.StoredProcedure
                    Try
                        objReader = objCmd.ExecuteReader
                        clslog.Writelog("Close Avaloq-Connections usw. ", 0)
                        objReader.Close()
                        objReader.Dispose()
                        objConn.Close()
                        objConn.Dispose()
                        objReader.Read()
                        objReader.Close()
                        objReader.Dispose()
                    Catch ex1 As Exception
                        'nichts
                    End Try
                    objCmd.Dispose()
                    objConn.Close()
                    objConn.Dispose()
                    Console.WriteLine(objConn.State)
                End If
            End Try
        End Sub

    End Class
End Namespace
