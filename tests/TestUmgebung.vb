Imports Mono.Data.Sqlite

''' <summary>
''' Starts the SQL Server stand-in in this process, on a free port with a fresh SQLite file, and
''' points the program's settings at it.
''' </summary>
Friend Module TestUmgebung
    Friend Function StandinStarten() As String
        Dim sDatei As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim oServer As New SqlServer.TdsServer(0, sDatei)
        oServer.Start()
        Dim oSettings As Global.EdokaAvaloqBridge.My.MySettings = Global.EdokaAvaloqBridge.My.MySettings.Default
        oSettings("ConnectionString_EDOKA") = "Data Source=127.0.0.1," & oServer.Port & ";Initial Catalog=EDOKA;User ID=edoka;Password=edoka"
        oSettings("ConnectionString_EDOKAJournale") = "Data Source=127.0.0.1," & oServer.Port & ";Initial Catalog=EDOKA_Journale;User ID=edoka;Password=edoka"
        oSettings("ConnectionString_AVQ") = "Data Source=" & sDatei & ".avq"
        oSettings("Check_Timerintervall") = 600000
        oSettings("DebugMode") = "False"
        oSettings("DebugFile") = sDatei & ".log"
        oSettings("MailEmpfaenger") = "edoka@localhost"
        oSettings("UseORetvalue") = "True"
        Sql(sDatei, "INSERT INTO applikation (applikationnr) VALUES (16)")
        Return sDatei
    End Function

    Friend Function Sql(ByVal sDatei As String, ByVal sSql As String) As DataTable
        Dim dtResult As New DataTable
        Using con As New SqliteConnection("Data Source=" & sDatei & ";Default Timeout=10")
            Call New SqliteDataAdapter(sSql, con).Fill(dtResult)
        End Using
        Return dtResult
    End Function

    ''' <summary>
    ''' Starts the service as Sub Main does.
    ''' </summary>
    Friend Class TestDienst
        Inherits EdokaJobService

        Friend Sub Starten()
            OnStart(New String() {""})
        End Sub

        ''' <summary>
        ''' Stops the private timer, so that no later run reaches the next test's stand-in. A run
        ''' under way restarts the timer when it ends, so that end is awaited first.
        ''' </summary>
        Friend Sub Anhalten()
            Dim tmrCheck As Timers.Timer = CType(GetType(EdokaJobService).GetField("_CheckTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me), Timers.Timer)
            For i As Integer = 1 To 60
                If tmrCheck.Enabled Then Exit For
                Threading.Thread.Sleep(250)
            Next
            tmrCheck.Stop()
        End Sub
    End Class
End Module
