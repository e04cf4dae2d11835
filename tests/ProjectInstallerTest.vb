Imports System.ServiceProcess

Public Class ProjectInstallerTest
    <Fact>
    Public Sub InstallationMeldetEDKB16wsUnterLocalSystemAn()
        ' installutil creates the RunInstaller class and runs its steps in this way.
        Dim oInstaller As New ProjectInstaller
        Dim htZustand As New Hashtable
        oInstaller.Install(htZustand)
        oInstaller.Commit(htZustand)

        Assert.Equal(ServiceAccount.LocalSystem, oInstaller.Installers.OfType(Of ServiceProcessInstaller)().Single().Account)
        Assert.Equal("EDKB16ws", oInstaller.Installers.OfType(Of ServiceInstaller)().Single().ServiceName)
    End Sub
End Class
