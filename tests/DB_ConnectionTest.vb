''' <summary>
''' Checks that creating a DB_Connection fills the shared connection strings from the first line of
''' each .cfg file in appPath, ignoring any later line. The journal connection provider must get the
''' same string. appPath is set first because the files are looked up under that folder.
''' </summary>
Public Class DB_ConnectionTest
    <Fact>
    Public Sub LiestDieErsteZeileJederCfgDateiNebenDemProgramm()
        Dim sOrdner As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sOrdner)
        ' The program folder ends with a backslash, as PathHelper gives it.
        appPath = sOrdner & "\"
        ' The second line in edokaconn.cfg must not appear in sConnectionString_edoka.
        File.WriteAllLines(Path.Combine(sOrdner, "edokaconn.cfg"), {"Data Source=edoka;Initial Catalog=EDOKA", "zweite Zeile"})
        File.WriteAllLines(Path.Combine(sOrdner, "journaleconn.cfg"), {"Data Source=journale;Initial Catalog=EDOKA_Journale"})
        File.WriteAllLines(Path.Combine(sOrdner, "avqconn.cfg"), {"Data Source=avaloq.txt"})

        Dim oConnection As New DB_Connection

        Assert.Equal("Data Source=edoka;Initial Catalog=EDOKA", sConnectionString_edoka)
        Assert.Equal("Data Source=journale;Initial Catalog=EDOKA_Journale", sConnectionString_journale)
        Assert.Equal("Data Source=avaloq.txt", sConnectionstring_Avaloq)
        Assert.Equal(sConnectionString_journale, conn_journale.sConnectionString)
    End Sub
End Class
