Public Class EdokaJobServiceTest
    <Fact>
    Public Sub StartSchreibtDebugzeilenUndOeffnetDasJournal()
        Dim sDatei As String = StandinStarten()

        Call New TestDienst().Starten()

        Dim sLog As String = File.ReadAllText(sDatei & ".log")
        Assert.Contains("Start EDKB16WS", sLog)
        Assert.Contains("Open Journal", sLog)
        Dim dtEintraege As DataTable = Sql(sDatei, "SELECT j.applikationnr, e.eintrag FROM journal j JOIN journaleintrag e ON e.journalnr = j.journalnr")
        Assert.Equal(1, dtEintraege.Rows.Count)
        Assert.Equal(16L, dtEintraege.Rows(0)("applikationnr"))
        Assert.Equal("Start EDKB16", dtEintraege.Rows(0)("eintrag"))
    End Sub

    <Fact>
    Public Sub StopSetztLastrun()
        Dim sDatei As String = StandinStarten()
        Dim oDienst As New TestDienst
        oDienst.Starten()

        oDienst.Stop()

        Assert.IsType(Of Date)(Sql(sDatei, "SELECT lastrun FROM applikation WHERE applikationnr = 16").Rows(0)(0))
        Dim sLog As String = File.ReadAllText(sDatei & ".log")
        Assert.Contains("Stop EDKB16WS", sLog)
        Assert.Contains("Ende", sLog)
    End Sub
End Class
