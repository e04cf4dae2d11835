''' <summary>
''' Runs EdokaJobService through TestDienst against a fresh database file from StandinStarten and
''' checks what it leaves there and in its debug log. The checks cover the journal, the mail table,
''' document statuses and the lines written to the .avq file. Each test calls StandinStarten first
''' so the settings point at its own file. A test that starts the timer ends with Anhalten, so no
''' later tick writes into another test's file.
''' </summary>
Public Class EdokaJobServiceTest
    <Fact>
    Public Sub StartSchreibtDebugzeilenUndOeffnetDasJournal()
        Dim sDatei As String = StandinStarten()

        Call New TestDienst().Starten()

        Dim sLog As String = File.ReadAllText(sDatei & ".log")
        Assert.Contains("Start EDKB16WS", sLog)
        Assert.Contains("Open Journal", sLog)
        Assert.Contains("EDOKA-Connection: ", sLog)
        ' The connection setting holds Password=edoka, so any casing of the key in the log makes
        ' this fail.
        Assert.DoesNotContain("password", sLog.ToLowerInvariant())
        Dim dtEintraege As DataTable = Sql(sDatei, "SELECT j.applikationnr, e.eintrag FROM journal j JOIN journaleintrag e ON e.journalnr = j.journalnr")
        Assert.Equal(1, dtEintraege.Rows.Count)
        ' SQLite hands back integers as Int64. Application 16 is the row StandinStarten inserts.
        Assert.Equal(16L, dtEintraege.Rows(0)("applikationnr"))
        Assert.Equal("Start EDKB16", dtEintraege.Rows(0)("eintrag"))
    End Sub

    <Fact>
    Public Sub StopSetztLastrun()
        Dim sDatei As String = StandinStarten()
        Dim oDienst As New TestDienst
        oDienst.Starten()

        oDienst.Stop()

        ' The applikation row is inserted without lastrun, so a Date here means Stop wrote it.
        Assert.IsType(Of Date)(Sql(sDatei, "SELECT lastrun FROM applikation WHERE applikationnr = 16").Rows(0)(0))
        Dim sLog As String = File.ReadAllText(sDatei & ".log")
        Assert.Contains("Stop EDKB16WS", sLog)
        Assert.Contains("Ende", sLog)
    End Sub

    <Fact>
    Public Sub VerarbeitungSendetDieGutenDokumenteUndMeldetDieFehler()
        Dim sDatei As String = StandinStarten()
        ' The default from StandinStarten is 600000 ms; 2000 ms lets the second run come within
        ' the wait below.
        Global.EdokaAvaloqBridge.My.MySettings.Default("Check_Timerintervall") = 2000
        ' 1 and 2 are good, Avaloq refuses 3 for its empty trig_obj_id, 4 has no Avaloq data.
        Sql(sDatei, "INSERT INTO dokument_docm (dokument_docmnr, dokumentid) VALUES (1, 'DOK-1'), (2, 'DOK-2'), (3, 'DOK-3'), (4, 'DOK-4');" &
            "INSERT INTO avaloq_docm VALUES (1, 4711, 10, 'TRIG-1', 3, 1688, 5, 'Anweisung 1'), (2, 4712, 10, 'TRIG-2', 3, 1688, 5, 'Anweisung 2')," &
            " (3, 4713, 10, '', 3, 1688, 5, 'Anweisung 3')")
        ' This is the open-connection count before the service starts, compared again once both
        ' runs are over.
        Dim iOffen As Integer = Data.OracleClient.OracleConnection.iOffeneVerbindungen
        Dim oDienst As New TestDienst
        oDienst.Starten()

        ' Two timer ticks: the second finds nothing pending.
        Dim dtMails As DataTable = Sql(sDatei, "SELECT betreff, meldung FROM mail ORDER BY mailnr")
        ' Each run writes one mail row, so this polls up to 60 × 500 ms = 30 s for the second run.
        For i As Integer = 1 To 60
            If dtMails.Rows.Count >= 2 Then Exit For
            Threading.Thread.Sleep(500)
            dtMails = Sql(sDatei, "SELECT betreff, meldung FROM mail ORDER BY mailnr")
        Next
        ' The timer is stopped before the checks, so the rows read below are final.
        oDienst.Anhalten()

        ' Each send closed its Avaloq session and connection.
        Assert.Equal(iOffen, Data.OracleClient.OracleConnection.iOffeneVerbindungen)
        Dim dtStatus As DataTable = Sql(sDatei, "SELECT status FROM dokument_docm ORDER BY dokument_docmnr")
        ' Documents 1 and 2 were sent and reach 2; document 3 was refused and document 4 had no
        ' Avaloq row, so both stay at 1.
        Assert.Equal({2L, 2L, 1L, 1L}, dtStatus.Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        ' Each line takes avaloq_docm's columns in another order: for the row (1, 4711, 10,
        ' 'TRIG-1', 3, 1688, 5, …), i_dok_typ_id=1688 comes before i_dok_status_id=3. Document 3
        ' got no line.
        Assert.Equal({"i_obj_nr=4711; i_obj_type_id=10; i_trig_obj_id=TRIG-1; i_dok_typ_id=1688; i_dok_status_id=3; i_script_id=5; i_instructions=Anweisung 1",
                      "i_obj_nr=4712; i_obj_type_id=10; i_trig_obj_id=TRIG-2; i_dok_typ_id=1688; i_dok_status_id=3; i_script_id=5; i_instructions=Anweisung 2"},
                     File.ReadAllLines(sDatei & ".avq"))
        Dim dtEintraege As DataTable = Sql(sDatei, "SELECT eintrag FROM journaleintrag WHERE eintrag LIKE '%Send_Data%' ORDER BY journaleintragnr")
        Assert.Equal(3, dtEintraege.Rows.Count)
        ' Rows are in journaleintragnr order, so row 1 is the second document's send.
        Assert.StartsWith("Send_Data OK", CStr(dtEintraege.Rows(1)(0)))
        ' Row 2 belongs to document 3, whose empty trig_obj_id Avaloq refuses.
        Assert.Contains("AVQ-Error: i_trig_obj_id is empty", CStr(dtEintraege.Rows(2)(0)))

        Assert.StartsWith("EDKB16 - Return 16: Fehler", CStr(dtMails.Rows(0)("betreff")))
        Dim sMeldung As String = CStr(dtMails.Rows(0)("meldung"))
        Assert.Contains("Anzahl korrekt verarbeitet: 2", sMeldung)
        ' For the row (3, 4713, 10, '', 3, 1688, 5, 'Anweisung 3') the mail lists obj_nr, type,
        ' trig_obj_id, status, script and instructions, without 1688. The empty trig_obj_id gives
        ' "/ /".
        Assert.Contains("4713 / 10 / / 3 / 5 / Anweisung 3 AVQ-Error: i_trig_obj_id is empty", sMeldung)
        ' Document 4 has no avaloq_docm row, so it is reported by its dokument_docm key and id.
        Assert.Contains("Dokument_docmnr: 4 Dokumentid:DOK-4 Fehler:", sMeldung)
        ' The second run sent nothing and reports no error, nor keeps the old error lines.
        Assert.Equal("", dtMails.Rows(1)("betreff"))
        Assert.Equal("", dtMails.Rows(1)("meldung"))
        Assert.Equal("", MailBody)
    End Sub

    <Fact>
    Public Sub EinLaufDerWirftHaeltDenJobNichtAn()
        Dim sDatei As String = StandinStarten()
        ' The short interval lets the run after the failing one come while the loop below waits.
        Global.EdokaAvaloqBridge.My.MySettings.Default("Check_Timerintervall") = 2000
        ' Document 0's Avaloq data has no obj_nr, so the first run throws there before it reaches 1.
        Sql(sDatei, "INSERT INTO dokument_docm (dokument_docmnr, dokumentid) VALUES (0, 'DOK-0'), (1, 'DOK-1');" &
            "INSERT INTO avaloq_docm VALUES (0, NULL, 10, 'TRIG-0', 3, 1688, 5, 'Anweisung 0'), (1, 4711, 10, 'TRIG-1', 3, 1688, 5, 'Anweisung 1')")
        Dim oDienst As New TestDienst
        oDienst.Starten()

        ' The next run sends document 1.
        Dim dtStatus As DataTable = Sql(sDatei, "SELECT status FROM dokument_docm ORDER BY dokument_docmnr")
        ' Row 1 is document 1; this polls up to 30 × 500 ms = 15 s for it to reach status 2.
        For i As Integer = 1 To 30
            If CLng(dtStatus.Rows(1)(0)) = 2 Then Exit For
            Threading.Thread.Sleep(500)
            dtStatus = Sql(sDatei, "SELECT status FROM dokument_docm ORDER BY dokument_docmnr")
        Next
        oDienst.Anhalten()

        ' Document 0 keeps status 1. Document 1 was sent by a later run, so the exception did not
        ' stop the timer.
        Assert.Equal({1L, 2L}, dtStatus.Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Sub
End Class
