' Stand-in for SQL Server: the tables of EDOKA and EDOKA_Journale in one SQLite file, and the
' stored procedures that the project calls, each run as SQL on that file.
Imports Mono.Data.Sqlite

Public Class Prozeduren
    Public Class Parameter
        Public sName As String
        Public bAusgabe As Boolean
        Public abTypInfo As Byte()
        Public oWert As Object
    End Class

    ''' <summary>
    ''' SQLite keeps declared types only as affinities and does not enforce VARCHAR lengths, so a
    ''' value longer than the 22 characters of trig_obj_id, for example, is stored whole, unlike in
    ''' a SQL Server column.
    ''' </summary>
    Private Const m_sSchema As String =
        "CREATE TABLE IF NOT EXISTS dokument_docm (dokument_docmnr INTEGER PRIMARY KEY, dokumentid VARCHAR(255), status INTEGER NOT NULL DEFAULT 0);" &
        "CREATE TABLE IF NOT EXISTS avaloq_docm (dokument_docmnr INTEGER PRIMARY KEY REFERENCES dokument_docm, obj_nr INTEGER, obj_type_id INTEGER, trig_obj_id VARCHAR(22), dok_status_id INTEGER, dok_typ_id INTEGER, script_id INTEGER, instructions VARCHAR(4000));" &
        "CREATE TABLE IF NOT EXISTS mail (mailnr INTEGER PRIMARY KEY, email VARCHAR(255), betreff VARCHAR(255), meldung VARCHAR(1024));" &
        "CREATE TABLE IF NOT EXISTS applikation (applikationnr INTEGER PRIMARY KEY, lastrun DATETIME);" &
        "CREATE TABLE IF NOT EXISTS journal (journalnr INTEGER PRIMARY KEY, applikationnr INTEGER NOT NULL REFERENCES applikation, start DATETIME, fehlerhaft BIT, fehlerbeschreibung VARCHAR(1024));" &
        "CREATE TABLE IF NOT EXISTS journaleintrag (journaleintragnr INTEGER PRIMARY KEY, journalnr INTEGER NOT NULL REFERENCES journal, eintrag VARCHAR(2048), datumzeit DATETIME);"

    ''' <summary>
    ''' A result whose columns are all output parameters of the call sets those parameters; any
    ''' other result goes to the client as rows.
    ''' </summary>
    Private ReadOnly m_Prozeduren As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"sp_avaloq_document_docm", "UPDATE dokument_docm SET status = @status WHERE @fnkt = 2 AND dokument_docmnr = @dokument_docmnr;" &
            "SELECT dokument_docmnr, dokumentid FROM dokument_docm WHERE @fnkt = 1 AND status = @status ORDER BY dokument_docmnr"},
        {"sp_avaloq_docm", "SELECT obj_nr AS [@i_obj_nr], obj_type_id AS [@i_obj_type_id], trig_obj_id AS [@i_trig_obj_id], dok_status_id AS [@i_dok_status_id]," &
            " dok_typ_id AS [@i_dok_typ_id], script_id AS [@i_script_id], instructions AS [@i_instructions] FROM avaloq_docm WHERE dokument_docmnr = @dokument_docmnr;" &
            "SELECT CASE WHEN EXISTS (SELECT 1 FROM avaloq_docm WHERE dokument_docmnr = @dokument_docmnr) THEN NULL" &
            " ELSE 'Keine Avaloq-Daten zum Dokument ' || @dokument_docmnr END AS [@oreturn]"},
        {"SP_SendMail", "INSERT INTO mail (email, betreff, meldung) VALUES (@email, @betreff, @meldung)"},
        {"pr_Applikation_SelectOne", "SELECT * FROM applikation WHERE applikationnr = @iapplikationnr"},
        {"pr_Applikation_Update", "UPDATE applikation SET lastrun = @dalastrun WHERE applikationnr = @iapplikationnr"},
        {"pr_Journal_Insert", "INSERT INTO journal (applikationnr, start, fehlerhaft, fehlerbeschreibung) VALUES (@iapplikationnr, @dastart, @bfehlerhaft, @sfehlerbeschreibung);" &
            "SELECT last_insert_rowid() AS [@ijournalnr]"},
        {"pr_Journaleintrag_Insert", "INSERT INTO journaleintrag (journalnr, eintrag, datumzeit) VALUES (@ijournalnr, @seintrag, @dadatumzeit);" &
            "SELECT last_insert_rowid() AS [@ijournaleintragnr]"},
        {"pr_Journaleintrag_Update", "UPDATE journaleintrag SET journalnr = @ijournalnr, eintrag = @seintrag, datumzeit = @dadatumzeit WHERE journaleintragnr = @ijournaleintragnr"},
        {"pr_Journaleintrag_Delete", "DELETE FROM journaleintrag WHERE journaleintragnr = @ijournaleintragnr"},
        {"pr_Journaleintrag_SelectOne", "SELECT * FROM journaleintrag WHERE journaleintragnr = @ijournaleintragnr"},
        {"pr_Journaleintrag_SelectAll", "SELECT * FROM journaleintrag ORDER BY journaleintragnr"}}

    Private ReadOnly m_Verbindung As SqliteConnection

    Public Sub New(ByVal sDatei As String)
        m_Verbindung = New SqliteConnection("Data Source=" & sDatei & ";Default Timeout=10")
        m_Verbindung.Open()
        Using cmd As New SqliteCommand("PRAGMA foreign_keys = ON;" & m_sSchema, m_Verbindung)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs a procedure, hands each result set to Ergebnis and sets the output parameters. A
    ''' failing statement sets @iErrorCode to SQLite's error code where the call has it. Returns
    ''' the error text for the client, or Nothing.
    ''' </summary>
    Public Function Ausfuehren(ByVal sProzedur As String, ByVal lstParameter As List(Of Parameter),
                               ByVal Ergebnis As Action(Of String(), Type(), List(Of Object()))) As String
        Dim sSql As String = Nothing
        ' Strips dbo. and the brackets and ignores case, so dbo.[pr_Journal_Insert] and
        ' PR_JOURNAL_INSERT find the same entry; no other schema name is removed.
        If Not m_Prozeduren.TryGetValue(sProzedur.Replace("dbo.", "").Trim("["c, "]"c), sSql) Then
            Return "Could not find stored procedure '" & sProzedur & "'."
        End If
        Dim pErrorCode As Parameter = lstParameter.Find(Function(p) p.bAusgabe AndAlso p.sName = "@iErrorCode")
        ' All client sessions share this one SQLite connection and run one call at a time, unlike
        ' SQL Server, which serves each session on its own.
        SyncLock m_Verbindung
            Try
                Using cmd As New SqliteCommand(sSql, m_Verbindung)
                    For Each p As Parameter In lstParameter
                        cmd.Parameters.AddWithValue(p.sName, p.oWert)
                    Next
                    Using rd As SqliteDataReader = cmd.ExecuteReader()
                        Do
                            If rd.FieldCount > 0 Then ErgebnisLesen(rd, lstParameter, Ergebnis)
                        Loop While rd.NextResult()
                    End Using
                End Using
                If pErrorCode IsNot Nothing Then pErrorCode.oWert = 0
            Catch ex As SqliteException
                If pErrorCode Is Nothing Then Return ex.Message
                pErrorCode.oWert = CInt(ex.ErrorCode)
            End Try
        End SyncLock
        Return Nothing
    End Function

    Private Sub ErgebnisLesen(ByVal rd As SqliteDataReader, ByVal lstParameter As List(Of Parameter),
                              ByVal Ergebnis As Action(Of String(), Type(), List(Of Object())))
        Dim sSpalten(rd.FieldCount - 1) As String
        Dim tTypen(rd.FieldCount - 1) As Type
        Dim lstAusgaben As New List(Of Parameter)
        For i As Integer = 0 To rd.FieldCount - 1
            sSpalten(i) = rd.GetName(i)
            tTypen(i) = rd.GetFieldType(i)
            Dim sSpalte As String = sSpalten(i)
            lstAusgaben.Add(lstParameter.Find(Function(p) p.bAusgabe AndAlso p.sName = sSpalte))
        Next
        Dim lstZeilen As New List(Of Object())
        Do While rd.Read()
            Dim aoZeile(rd.FieldCount - 1) As Object
            rd.GetValues(aoZeile)
            lstZeilen.Add(aoZeile)
        Loop
        If lstAusgaben.Contains(Nothing) Then
            Ergebnis(sSpalten, tTypen, lstZeilen)
        ElseIf lstZeilen.Count > 0 Then
            For i As Integer = 0 To sSpalten.Length - 1
                lstAusgaben(i).oWert = lstZeilen(0)(i)
            Next
        End If
    End Sub
End Class
