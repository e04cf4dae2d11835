''' <summary>
''' Records the job's runs in the journal database through the edokadb classes and writes text lines
''' to the debug file. Startlog reads the application row, inserts a journal and keeps its number in
''' m_journalid. InsertJournale files entries under that number, so Startlog must run first. StopLog
''' stamps the application's last run time.
''' </summary>
Public Class clsLog
    Private m_journalid As Long
    Private m_applikationid As Long
    Private clsapplikation As New edokadb.clsApplikation
    Private clsjournal As New edokadb.clsJournal
    Private clsjournaleintrag As New edokadb.clsJournaleintrag

    Public Sub Startlog(ByVal ApplicationID As Integer)

        clsapplikation.iApplikationnr = ApplicationID
        clsapplikation.cpMainConnectionProvider = Globals.conn_journale
        clsapplikation.SelectOne()
        m_applikationid = clsapplikation.iApplikationnr.Value

        clsjournal.daStart = Now
        clsjournal.iApplikationnr = CInt(m_applikationid)
        clsjournal.bFehlerhaft = False
        clsjournal.sFehlerbeschreibung = ""
        clsjournal.cpMainConnectionProvider = Globals.conn_journale
        Globals.conn_journale.OpenConnection()
        clsjournal.Insert()
        ' Kept for InsertJournale; before Startlog runs it is still 0.
        m_journalid = clsjournal.iJournalnr.Value
        Globals.conn_journale.CloseConnection(True)

    End Sub

    Public Sub InsertJournale(ByVal Message As String)

        clsjournaleintrag.iJournalnr = CInt(m_journalid)
        clsjournaleintrag.daDatumzeit = Now
        clsjournaleintrag.sEintrag = Message
        clsjournaleintrag.cpMainConnectionProvider = Globals.conn_journale
        ' Each entry is printed to the console before it is stored.
        System.Console.WriteLine(Message)
        Globals.conn_journale.OpenConnection()
        ' The Finally closes the journal connection even when the insert throws; the exception
        ' still reaches the caller.
        Try
            clsjournaleintrag.Insert()
        Finally
            Globals.conn_journale.CloseConnection(True)
        End Try

    End Sub

    Public Sub StopLog(ByVal applicationid As Integer)
        clsapplikation.iApplikationnr = applicationid
        clsapplikation.cpMainConnectionProvider = Globals.conn_journale
        clsapplikation.SelectOne()
        clsapplikation.daLastrun = Now
        Globals.conn_journale.OpenConnection()
        clsapplikation.Update()
        Globals.conn_journale.CloseConnection(True)
    End Sub


    Sub Writelog(ByVal Inhalt As String, Optional ByVal level As Integer = 0)
        ' With DebugMode exactly "True" every message is written; otherwise only levels 1 and 2
        ' are, so calls that keep the default level 0 appear only in debug mode.
        If My.Settings.DebugMode = "True" Then
            ' File number 99 is opened, written and closed for each message, so nothing stays open
            ' between calls.
            FileOpen(99, My.Settings.DebugFile, OpenMode.Append)
            WriteLine(99, Now.ToString & ControlChars.Tab & Inhalt)
            FileClose(99)
        End If
        If My.Settings.DebugMode <> "True" Then
            Select Case level
                Case 1
                    FileOpen(99, My.Settings.DebugFile, OpenMode.Append)
                    WriteLine(99, Now.ToString & ControlChars.Tab & Inhalt)
                    FileClose(99)
                Case 2
                    FileOpen(99, My.Settings.DebugFile, OpenMode.Append)
                    WriteLine(99, Now.ToString & ControlChars.Tab & Inhalt)
                    FileClose(99)
            End Select
        End If
    End Sub

End Class
