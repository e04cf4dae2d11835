' Wraps the stored procedures the EDKB16 job runs against the EDOKA database. One reads the
' document list, one fetches the Avaloq call data for a single document, one writes a status back,
' and one sends the result mail. Get_Edoka_data and Get_AVQ_Data fill the public tables EDOKA_Data
' and AVQ_Data, which callers read after each call, so each call replaces the previous rows.
' Get_AVQ_Data adds error lines to the shared MailBody text, which Sendmail puts into the mail, so
' Sendmail comes after the documents are processed. Errors are logged and rethrown with the
' procedure name, except in Sendmail, which returns False.
Option Strict On

Public Class AvaloqDatabase
    Public EDOKA_Data As New DataTable
    Public AVQ_Data As New DataTable
    Private clslog As New clsLog

    Public Sub Get_Edoka_data()
        ' Rows are cleared before the fill so the table holds only this call's result; the columns
        ' from the first fill are reused.
        EDOKA_Data.Rows.Clear()
        Dim selectCommand As New SqlClient.SqlCommand
        Dim cnnEdoka As New SqlClient.SqlConnection(Globals.sConnectionString_edoka)
        Dim daEdoka As New SqlClient.SqlDataAdapter(selectCommand)
        selectCommand.CommandText = "sp_avaloq_document_docm"
        selectCommand.CommandType = CommandType.StoredProcedure
        selectCommand.Connection = cnnEdoka
        Try
            ' The list is read with @fnkt 1 and zero for document number and status; Set_Status
            ' calls the same procedure with @fnkt 2.
            selectCommand.Parameters.Add(New SqlClient.SqlParameter("@fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 1))
            selectCommand.Parameters.Add(New SqlClient.SqlParameter("@dokument_docmnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 0))
            selectCommand.Parameters.Add(New SqlClient.SqlParameter("@status", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 0))
            ' Fill opens the closed connection itself and closes it again, so no explicit Open is
            ' needed here, unlike in Set_Status.
            daEdoka.Fill(EDOKA_Data)
        Catch ex As Exception
            clslog.Writelog("SP_Avaloq_Dokument_Docm 1: " & ex.Message, 1)
            ' The original exception stays as InnerException, so callers see both the wrapped
            ' message and the SQL error.
            Throw New Exception("sp_avaloq_dokument_docm::" + selectCommand.CommandText + "::Error occured." + ex.Message, ex)
        Finally
            selectCommand.Dispose()
            daEdoka.Dispose()
        End Try
    End Sub

    Public Function Get_AVQ_Data(ByVal dokument_docmnr As Integer, ByVal Dokumentid As String) As Boolean
        AVQ_Data.Rows.Clear()
        Dim selectCommand As New SqlClient.SqlCommand
        Dim daEdoka As New SqlClient.SqlDataAdapter(selectCommand)
        Dim cnnEdoka As New SqlClient.SqlConnection(sConnectionString_edoka)
        selectCommand.CommandText = "sp_avaloq_docm"
        selectCommand.CommandType = CommandType.StoredProcedure
        selectCommand.Connection = cnnEdoka
        Try
            selectCommand.Parameters.Add(New SqlClient.SqlParameter("@dokument_docmnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dokument_docmnr))
            selectCommand.Parameters.Add(New SqlClient.SqlParameter("@dokumentid", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Dokumentid))
            selectCommand.Parameters.Add(New SqlClient.SqlParameter("@oreturn", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))
            daEdoka.Fill(AVQ_Data)
            ' A NULL output arrives as DBNull, whose ToString is empty, so NULL counts as success
            ' just like an empty string. With @oreturn "X" for document 5, the line
            ' "Dokument_docmnr: 5 Dokumentid:... Fehler:X" is appended to MailBody and False is
            ' returned.
            If selectCommand.Parameters("@oreturn").Value.ToString <> "" Then
                MailBody &= ControlChars.NewLine & "Dokument_docmnr: " & dokument_docmnr.ToString & " Dokumentid:" & Dokumentid & " Fehler:" & selectCommand.Parameters("@oreturn").Value.ToString
                clslog.Writelog("SP_Avaloq_Docm: Dokument_docmnr: " & dokument_docmnr.ToString & " Dokumentid:" & Dokumentid & " Fehler:" & selectCommand.Parameters("@oreturn").Value.ToString, 1)
                Return False
            End If
            Return True
        Catch ex As Exception
            clslog.Writelog("sp_avaloq_docm: " & ex.Message, 1)
            Throw New Exception("Get_AVQ_Data::" + selectCommand.CommandText + "::Error occured." + ex.Message, ex)
        Finally
            selectCommand.Dispose()
        End Try
    End Function

    Public Sub Set_Status(ByVal dokument_docmnr As Integer, ByVal Status As Integer)
        ' AVQ_Data is emptied here as well, so rows from Get_AVQ_Data must be used before the next
        ' status is set; the caller sets 1 before fetching a document's data and 2 after a
        ' successful send.
        AVQ_Data.Rows.Clear()
        Dim selectCommand As New SqlClient.SqlCommand
        Dim cnnEdoka As New SqlClient.SqlConnection(sConnectionString_edoka)
        selectCommand.CommandText = "sp_avaloq_document_docm"
        selectCommand.CommandType = CommandType.StoredProcedure
        selectCommand.Connection = cnnEdoka
        Try
            selectCommand.Parameters.Add(New SqlClient.SqlParameter("@fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 2))
            selectCommand.Parameters.Add(New SqlClient.SqlParameter("@dokument_docmnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dokument_docmnr))
            selectCommand.Parameters.Add(New SqlClient.SqlParameter("@status", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Status))
            ' ExecuteNonQuery needs an open connection, unlike Fill; the Finally disposes it also
            ' when the call throws.
            cnnEdoka.Open()
            selectCommand.ExecuteNonQuery()
            cnnEdoka.Close()
        Catch ex As Exception
            clslog.Writelog("sp_avaloq_docm 2: " & ex.Message, 1)
            Throw New Exception("sp_avaloq_dokument_docm::" + selectCommand.CommandText + "::Error occured." + ex.Message, ex)
        Finally
            selectCommand.Dispose()
            cnnEdoka.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Sends a mail through dbo.SP_SendMail on the shared Globals.conn_edoka connection and returns
    ''' True only when the procedure runs without an exception. Only msg 1 fills subject and text;
    ''' with any other value, such as JobReturn 0 after an error-free run, both stay empty strings
    ''' and the procedure is still called with them.
    ''' </summary>
    Public Function Sendmail(ByVal email As String, ByVal msg As Integer, ByVal counter As Integer) As Boolean
        Dim meldung As String = ""
        Dim betreff As String = ""
        Select Case msg
            Case 1 '//Errors
                betreff = "EDKB16 - Return 16: Fehler bei der Verarbeitung EDKB16 / " & Format(Now(), "yyyyMMddHHmmss")
                ' The text holds the count of correctly processed documents, followed by the
                ' collected MailBody error lines.
                meldung = "Die Verarbeitung EDKB16 wurde nicht ordnungsgemäss durchgeführt:" & ControlChars.NewLine & ControlChars.NewLine & _
                "Anzahl korrekt verarbeitet: " & counter.ToString & ControlChars.NewLine & ControlChars.NewLine & Globals.MailBody & ControlChars.NewLine & ControlChars.NewLine & _
                "Dieses Mail wurde durch den Job EDKB16 ausgelöst" & ControlChars.NewLine & "------------------------------------------------"
        End Select

        Dim cmdCommand As New SqlClient.SqlCommand
        cmdCommand.CommandText = "dbo.SP_SendMail"
        cmdCommand.CommandType = CommandType.StoredProcedure
        Dim ReturnCode As Boolean
        cmdCommand.Parameters.Add(New SqlClient.SqlParameter("@email", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, email))
        cmdCommand.Parameters.Add(New SqlClient.SqlParameter("@betreff", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, betreff))
        ' The parameter size of 1024 cuts longer text to its first 1024 characters when the
        ' command is sent.
        cmdCommand.Parameters.Add(New SqlClient.SqlParameter("@meldung", SqlDbType.VarChar, 1024, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, meldung))

        cmdCommand.Connection = Globals.conn_edoka.scoDBConnection
        ' Errors while opening are swallowed; if the connection is then not open, ExecuteNonQuery
        ' throws and the function returns False.
        Try
            Globals.conn_edoka.OpenConnection()
        Catch
        End Try
        ReturnCode = True
        Try
            cmdCommand.ExecuteNonQuery()
        Catch ex As Exception
            ReturnCode = False
        Finally
            cmdCommand.Dispose()
            Globals.conn_edoka.CloseConnection(True)
        End Try
        Return ReturnCode
    End Function
End Class
