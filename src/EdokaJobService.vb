''' <summary>
''' Installs the service as EDKB16ws under the LocalSystem account.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.Description = "EDKB16ws"
        Me.ServiceInstaller1.DisplayName = "EDKB16ws"
        Me.ServiceInstaller1.ServiceName = "EDKB16ws"
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class EdokaJobService
    Inherits System.ServiceProcess.ServiceBase
    Private clslog As New clsLog
    Private db As New AvaloqDatabase
    Private JobReturn As Integer = 0
    Private Counter_Correct As Integer = 0
    Private WithEvents CheckTimer As New System.Timers.Timer
    Private WithEvents CheckTimerIntervall As New System.Timers.Timer
    Private timerstopped As Boolean = False
    Private IsDebug As Boolean

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Insert any initialization after the InitializeComponent() call.

    End Sub

    ' The main entry point for the process
    Shared Sub Main()
        ' Started by the service control manager, the service runtime takes over. Otherwise the job
        ' runs as a console process: OnStart is called directly and the loop only keeps the process
        ' alive while timer threads do the work; OnStop never runs on this path. Mono reports every
        ' process as not interactive and starts services through mono-service, not through Main.
        Dim MyServices As New EdokaJobService()
        If Not Environment.UserInteractive AndAlso Type.GetType("Mono.Runtime") Is Nothing Then
            System.ServiceProcess.ServiceBase.Run(MyServices)
            Return
        End If
        MyServices.OnStart(New String() {""})
        Do
            System.Threading.Thread.Sleep(2000)
        Loop
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'EdokaJobService
        '
        Me.ServiceName = "EDKB16ws"
    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        sConnectionstring_Avaloq = My.Settings.ConnectionString_AVQ
        sConnectionString_edoka = My.Settings.ConnectionString_EDOKA
        sConnectionString_journale = My.Settings.ConnectionString_EDOKAJournale
        ' The interval is in milliseconds, so 60000 means a run one minute after the previous run
        ' finished.
        CheckTimer.Interval = My.Settings.Check_Timerintervall
        Globals.conn_journale.sConnectionString = Globals.sConnectionString_journale
        Globals.conn_edoka.sConnectionString = Globals.sConnectionString_edoka

        clslog.Writelog("Start EDKB16WS", 1)
        clslog.Writelog("EDOKA-Connection: " & OhnePasswort(sConnectionString_edoka), 1)
        clslog.Writelog("Journale-Connection: " & OhnePasswort(sConnectionString_journale), 1)
        clslog.Writelog("Avaloq-Connection:" & OhnePasswort(sConnectionstring_Avaloq), 1)
        clslog.Writelog("Intervall in MS:" & CheckTimer.Interval.ToString, 1)
        clslog.Writelog("Debug:" & My.Settings.DebugMode, 1)
        clslog.Writelog("----", 1)

        CheckTimer.Start()

        ' This compare is case-insensitive, unlike the one in Writelog.
        IsDebug = UCase(My.Settings.DebugMode) = "TRUE"
        clslog.Writelog("Open Journal", 1)
        ' The application number 16 must match the one passed to StopLog.
        clslog.Startlog(16)
        clslog.InsertJournale("Start EDKB16")
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        clslog.Writelog("Stop EDKB16WS", 1)
        clslog.StopLog(16)
        clslog.Writelog("Ende", 1)
    End Sub

    Private Sub CheckTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckTimer.Elapsed
        If IsDebug = True Then PrintOut("Verarbeitung")

        Verarbeiten()

    End Sub

    Private Sub Verarbeiten(Optional ByVal ExpressUser As String = "")
        ' Stopping the timer keeps Elapsed from starting a second run while this one is busy. It
        ' restarts when the run ends, also when the run throws.
        CheckTimer.Stop()
        timerstopped = True

        Counter_Correct = 0
        JobReturn = 0
        MailBody = ""

        Try
            clslog.Writelog("Get Pendenten Dokument_Docm")

            Get_Open_Datarows()
            clslog.Writelog("Mail Versand")
            ' JobReturn 1 selects the error report. The counter holds the number of records that
            ' reached status 2.
            db.Sendmail(My.Settings.MailEmpfaenger, JobReturn, Counter_Correct)
        Finally
            CheckTimer.Start()
        End Try
    End Sub

    ''' <summary>
    ''' The connection string as the log shows it, without its password.
    ''' </summary>
    Private Function OhnePasswort(ByVal sConnectionString As String) As String
        Dim csbVerbindung As New System.Data.Common.DbConnectionStringBuilder
        csbVerbindung.ConnectionString = sConnectionString
        csbVerbindung.Remove("Password")
        csbVerbindung.Remove("Pwd")
        Return csbVerbindung.ConnectionString
    End Function


    ''' <summary>
    ''' Each pending record gets status 1 before sending and status 2 only after a successful send.
    ''' A record that fails keeps status 1.
    ''' </summary>
    Public Sub Get_Open_Datarows()
        clslog.Writelog("Get_EDOKA_Data")

        db.Get_Edoka_data()

        For Each r As DataRow In db.EDOKA_Data.Rows
            clslog.Writelog("Status 1 setzen: " & r("dokument_docmnr").ToString & " / " & r("dokumentid").ToString)
            ' This reads column 0 as dokument_docmnr, so the procedure's result must keep that
            ' column first.
            db.Set_Status(CInt(r(0)), 1)

            clslog.Writelog("EDOKA-Daten für AVQ-SST auselesen")
            If db.Get_AVQ_Data(CInt(r("dokument_docmnr")), CStr(r("dokumentid"))) Then
                clslog.Writelog("Anzahl Datensätze: " & db.AVQ_Data.Rows.Count.ToString)
                clslog.Writelog("----")
                ' Only the first row is sent. If Get_AVQ_Data returns True with no rows, Rows(0)
                ' throws.
                If Generate_Docm(db.AVQ_Data.Rows(0)) = True Then
                    db.Set_Status(CInt(r(0)), 2)
                    Counter_Correct += 1
                End If
            End If


        Next


    End Sub

    Public Function Generate_Docm(ByVal r As DataRow) As Boolean
        clslog.Writelog("Avaloq-SST befüllen")
        Dim oSST As New AvaloqSender
        ' CLng, CInt and CStr throw on DBNull, so these columns must not be null. @i_dok_status_id
        ' is assigned without conversion.
        oSST.obj_nr = CLng(r("@i_obj_nr"))
        oSST.Obj_Type_ID = CInt(r("@i_obj_type_id"))
        oSST.Trig_Obj_ID = CStr(r("@i_trig_obj_id"))
        oSST.Dok_Status_ID = r("@i_dok_status_id")
        oSST.DocumentTypeId = CInt(r("@i_dok_typ_id"))
        oSST.Script_ID = CInt(r("@i_script_id"))
        oSST.Instructions = CStr(r("@i_instructions"))
        oSST.SendData()

        Dim CallParams As String
        CallParams = r("@i_obj_nr").ToString + " / " + r("@i_obj_type_id").ToString + " / " + r("@i_trig_obj_id")
        CallParams &= "/ " & r("@i_dok_status_id").ToString & " / " & r("@i_script_id").ToString & " / " & r("@i_instructions").ToString

        If oSST.hasErrors = True Then
            clslog.InsertJournale("Errror AVQ Send_Data: + Call_Params: " & CallParams & " AVQ-Error: " & oSST.Error_Description)
            JobReturn = 1
            clslog.Writelog("Errror AVQ Send_Data: Call_Params: " & CallParams & " AVQ-Error: " & oSST.Error_Description, 1)
            MailBody &= ControlChars.NewLine & "-Errror AVQ Send_Data: + Call_Params: " & CallParams & " AVQ-Error: " & oSST.Error_Description
            Return False
        Else
            clslog.InsertJournale("Send_Data OK: Call_Params: " & CallParams)
            clslog.Writelog("Send_Data OK: Call_Params: " & CallParams, 1)
            Return True
        End If
    End Function

End Class
