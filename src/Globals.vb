Imports System.IO
''' <summary>
''' Values shared by the job: the connection strings, the two connection providers, the mail text
''' collected during a run and the program folder.
''' </summary>
Public Module Globals
    Public sConnectionString_edoka As String
    Public sConnectionString_journale As String
    Public sConnectionstring_Avaloq As String
    Public conn_edoka As New clsConnectionProvider
    Public conn_journale As New clsConnectionProvider
    Public MailBody As String = ""
    Public appPath As String = New PathHelper().ApplicationPath()
    Public oread As StreamReader

    ''' <summary>
    ''' Debug output to the console.
    ''' </summary>
    Public Sub PrintOut(ByVal sText As String)
        Console.WriteLine(sText)
    End Sub
End Module
