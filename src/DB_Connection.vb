' A shared constructor loads three connection strings, each from the first line of a cfg file in
' appPath, and hands the EDOKA and journal strings to the global connection objects. Any failure,
' such as a missing file, is swallowed and leaves the later strings unset.
Imports System.IO
Public Class DB_Connection

    Shared Sub New()
        Try
            'Jobausführung
            'Oracle
            oread = File.OpenText(appPath & "edokaconn.cfg")
            sConnectionString_edoka = oread.ReadLine
            oread.Close()


            '//Jobausführung
            '//Oracle
            oread = File.OpenText(appPath & "journaleconn.cfg")
            sConnectionString_journale = oread.ReadLine
            oread.Close()

            '//Avaloq 
            oread = File.OpenText(appPath & "avqconn.cfg")
            sConnectionstring_Avaloq = oread.ReadLine
            oread.Close()

            Globals.conn_edoka.sConnectionString = Globals.sConnectionString_edoka
            Globals.conn_journale.sConnectionString = Globals.sConnectionString_journale

        Catch ex As Exception
        End Try
    End Sub
End Class
