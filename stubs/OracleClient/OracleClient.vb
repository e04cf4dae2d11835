' Stand-in for the Avaloq core-banking host behind Oracle's System.Data.OracleClient: only the
' members that AvaloqSender calls. A connection keeps a session between open_session and
' close_session; edoka#trigger_prc appends the call's input values as a line to the file named
' by Data Source and answers "OK", or refuses with "NOK" and a reason in o_err_desc.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports System.IO

''' <summary>
''' Only the four types used here; the OracleType of System.Data.OracleClient has many more.
''' </summary>
Public Enum OracleType
    [Char]
    Int32
    Number
    VarChar
End Enum

Public Class OracleConnection
    Private m_State As ConnectionState = ConnectionState.Closed
    Friend bSession As Boolean
    Public Property ConnectionString As String

    Public ReadOnly Property State As ConnectionState
        Get
            Return m_State
        End Get
    End Property

    ''' <summary>
    ''' The connections open on the host, as its session list would show them.
    ''' </summary>
    Public Shared iOffeneVerbindungen As Integer

    ''' <summary>
    ''' Opens nothing and ignores ConnectionString, where OracleConnection connects to the server
    ''' and throws if it can't.
    ''' </summary>
    Public Sub Open()
        If m_State = ConnectionState.Closed Then iOffeneVerbindungen += 1
        m_State = ConnectionState.Open
    End Sub

    Public Sub Close()
        If m_State = ConnectionState.Open Then iOffeneVerbindungen -= 1
        m_State = ConnectionState.Closed
        bSession = False
    End Sub

    Public Sub Dispose()
        Close()
    End Sub

    Public Function CreateCommand() As OracleCommand
        Return New OracleCommand(Me)
    End Function
End Class

Public Class OracleCommand
    Private m_Connection As OracleConnection
    Public Property CommandText As String
    Public Property CommandType As CommandType
    Public ReadOnly Property Parameters As New OracleParameterCollection

    Friend Sub New(ByVal Connection As OracleConnection)
        m_Connection = Connection
    End Sub

    Public Sub Dispose()
    End Sub

    ''' <summary>
    ''' Runs only the three procedure names below, matched by suffix, and ignores CommandType;
    ''' OracleCommand runs any statement the server accepts.
    ''' </summary>
    Public Function ExecuteReader() As OracleDataReader
        If m_Connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("Connection is not open")
        If CommandText.EndsWith("session#.open_session") Then
            m_Connection.bSession = True
        ElseIf CommandText.EndsWith("session#.close_session") Then
            m_Connection.bSession = False
        ElseIf CommandText.EndsWith("edoka#trigger_prc") Then
            Trigger()
        Else
            Throw New InvalidOperationException("Unknown procedure: " & CommandText)
        End If
        Return New OracleDataReader
    End Function

    Private Sub Trigger()
        Dim sWerte As New List(Of String)
        Dim sTrigObjId As String = ""
        For Each p As OracleParameter In Parameters
            If p.Direction = ParameterDirection.Input Then sWerte.Add(p.ParameterName & "=" & Convert.ToString(p.Value))
            If p.ParameterName = "i_trig_obj_id" Then sTrigObjId = Convert.ToString(p.Value)
        Next
        Dim sRetVal As String = "OK"
        Dim sErrDesc As String = ""
        If Not m_Connection.bSession Then
            sRetVal = "NOK"
            sErrDesc = "No open session"
        ElseIf sTrigObjId = "" Then
            sRetVal = "NOK"
            sErrDesc = "i_trig_obj_id is empty"
        Else
            Dim csbVerbindung As New DbConnectionStringBuilder
            csbVerbindung.ConnectionString = m_Connection.ConnectionString
            File.AppendAllText(CStr(csbVerbindung("Data Source")), String.Join("; ", sWerte) & Environment.NewLine)
        End If
        ' Only o_ret_val and o_err_desc receive values; any other output parameter keeps what the
        ' caller put in.
        For Each p As OracleParameter In Parameters
            If p.ParameterName = "o_ret_val" Then p.Value = sRetVal
            If p.ParameterName = "o_err_desc" Then p.Value = sErrDesc
            ' Oracle pads a fixed-length Char output with blanks to its size.
            If p.Direction = ParameterDirection.Output AndAlso p.OracleType = OracleType.Char Then p.Value = CStr(p.Value).PadRight(p.Size)
        Next
    End Sub
End Class

Public Class OracleParameter
    Public Property ParameterName As String
    Public Property OracleType As OracleType
    Public Property Size As Integer
    Public Property Value As Object
    Public Property Direction As ParameterDirection = ParameterDirection.Input

    Public Sub New(ByVal Name As String, ByVal Type As OracleType)
        ParameterName = Name
        OracleType = Type
    End Sub

    Public Sub New(ByVal Name As String, ByVal Type As OracleType, ByVal iSize As Integer)
        Me.New(Name, Type)
        Size = iSize
    End Sub
End Class

Public Class OracleParameterCollection
    Inherits Collection(Of OracleParameter)

    Public Shadows Function Add(ByVal value As OracleParameter) As OracleParameter
        MyBase.Add(value)
        Return value
    End Function
End Class

Public Class OracleDataReader
    Public Function Read() As Boolean
        Return False
    End Function

    Public Sub Close()
    End Sub

    Public Sub Dispose()
    End Sub
End Class
