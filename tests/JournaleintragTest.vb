Imports EdokaAvaloqBridge.edokadb

Public Class JournaleintragTest
    <Fact>
    Public Sub EintragDurchAlleOperationen()
        Dim sDatei As String = StandinStarten()
        ' The entry below is filed under this journal number 7.
        Sql(sDatei, "INSERT INTO journal (journalnr, applikationnr) VALUES (7, 16)")
        Dim cpJournale As New clsConnectionProvider
        cpJournale.sConnectionString = Global.EdokaAvaloqBridge.My.MySettings.Default.ConnectionString_EDOKAJournale
        ' clsJournaleintrag runs its statements over this provider's open connection.
        cpJournale.OpenConnection()
        Dim oEintrag As New clsJournaleintrag
        oEintrag.cpMainConnectionProvider = cpJournale
        oEintrag.iJournalnr = 7
        oEintrag.sEintrag = "Erster Eintrag"
        oEintrag.daDatumzeit = New Date(2026, 12, 16, 8, 30, 0)

        ' Insert fills iJournaleintragnr, which the read-back below relies on.
        Assert.True(oEintrag.Insert())
        oEintrag.sEintrag = "Geänderter Eintrag"
        Assert.True(oEintrag.Update())

        Dim oGelesen As New clsJournaleintrag
        oGelesen.cpMainConnectionProvider = cpJournale
        ' Only the key is copied, so the fields checked next must come from SelectOne reading the
        ' row.
        oGelesen.iJournaleintragnr = oEintrag.iJournaleintragnr
        oGelesen.SelectOne()
        ' The changed text shows Update reached the stored row.
        Assert.Equal("Geänderter Eintrag", oGelesen.sEintrag.Value)
        Assert.Equal(7, oGelesen.iJournalnr.Value)
        Assert.Equal(New Date(2026, 12, 16, 8, 30, 0), oGelesen.daDatumzeit.Value)
        ' The database file is new from StandinStarten, so this entry is the table's only row.
        Assert.Equal(1, oGelesen.SelectAll().Rows.Count)

        Assert.True(oGelesen.Delete())
        ' After Delete, SelectAll returns no rows.
        Assert.Equal(0, oGelesen.SelectAll().Rows.Count)
        cpJournale.CloseConnection(True)
    End Sub

    <Fact>
    Public Sub FehlercodeDerProzedurGibtDieAusnahmeDerKlasse()
        StandinStarten()
        Dim cpJournale As New clsConnectionProvider
        cpJournale.sConnectionString = Global.EdokaAvaloqBridge.My.MySettings.Default.ConnectionString_EDOKAJournale
        cpJournale.OpenConnection()
        Dim oEintrag As New clsJournaleintrag
        oEintrag.cpMainConnectionProvider = cpJournale
        ' journalnr is NOT NULL in the table, so the insert fails there.
        oEintrag.sEintrag = "Ohne Journal"

        ' A failing procedure makes Insert throw rather than return False.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() oEintrag.Insert())

        Assert.Equal("clsJournaleintrag::Insert::Error occured.", ex.Message)
        ' The outer message names only class and method; the procedure's error code is in the
        ' inner exception.
        Assert.Contains("reported the ErrorCode", ex.InnerException.Message)
        cpJournale.CloseConnection(True)
    End Sub
End Class
