' Stand-in for SQL Server (the EDOKA and EDOKA_Journale databases): speaks just enough TDS on
' 127.0.0.1 for System.Data.SqlClient to log in and call stored procedures. The tables live in one
' SQLite file; the procedures that the project calls are run there (see Prozeduren.vb).
' Start: mono SqlServer.exe PORT FILE
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class TdsServer
    Private ReadOnly m_Listener As TcpListener
    Private ReadOnly m_Datenbank As Prozeduren
    Private Shared ReadOnly m_Cp1252 As Encoding = Encoding.GetEncoding(1252)
    Private Shared ReadOnly m_Kollation As Byte() = {9, 4, &HD0, 0, &H34}

    Shared Sub Main(ByVal args() As String)
        Dim oServer As New TdsServer(CInt(args(0)), args(1))
        oServer.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & oServer.Port & ", tables in " & args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub New(ByVal iPort As Integer, ByVal sDatei As String)
        m_Listener = New TcpListener(IPAddress.Loopback, iPort)
        m_Datenbank = New Prozeduren(sDatei)
    End Sub

    Public ReadOnly Property Port() As Integer
        Get
            Return CType(m_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Listens on the port and serves each client on a thread of its own.
    ''' </summary>
    Public Sub Start()
        m_Listener.Start()
        Dim thAnnehmen As New Thread(Sub()
                                         Do
                                             Dim tcpClient As TcpClient = m_Listener.AcceptTcpClient()
                                             Dim thClient As New Thread(Sub() Bedienen(tcpClient))
                                             thClient.IsBackground = True
                                             thClient.Start()
                                         Loop
                                     End Sub)
        thAnnehmen.IsBackground = True
        thAnnehmen.Start()
    End Sub

    Private Sub Bedienen(ByVal tcpClient As TcpClient)
        Try
            Using stream As NetworkStream = tcpClient.GetStream()
                Dim bTyp As Byte
                Dim abNachricht As Byte() = NachrichtLesen(stream, bTyp)
                Do Until abNachricht Is Nothing
                    Select Case bTyp
                        Case &H12 ' PRELOGIN: no encryption, no MARS
                            Senden(stream, New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7: any login is accepted
                            Senden(stream, LoginAntwort())
                        Case &H3 ' RPC
                            Senden(stream, RpcAusfuehren(abNachricht))
                        ' SQL batches, transaction requests and any other message type get this
                        ' error, where SQL Server would carry them out.
                        Case Else
                            Dim w As New BinaryWriter(New MemoryStream, Encoding.Unicode)
                            Fehler(w, "Only stored procedure calls are supported.")
                            Senden(stream, CType(w.BaseStream, MemoryStream).ToArray())
                    End Select
                    abNachricht = NachrichtLesen(stream, bTyp)
                Loop
            End Using
        Catch ex As IOException
            ' The client closed the connection.
        Finally
            tcpClient.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the packets of one message, up to the one with the end-of-message bit; Nothing at the
    ''' end of the stream.
    ''' </summary>
    Private Function NachrichtLesen(ByVal stream As Stream, ByRef bTyp As Byte) As Byte()
        Dim msNachricht As New MemoryStream
        Dim abKopf(7) As Byte
        Do
            If Not Lesen(stream, abKopf) Then Return Nothing
            bTyp = abKopf(0)
            Dim abDaten(abKopf(2) * 256 + abKopf(3) - 9) As Byte
            If Not Lesen(stream, abDaten) Then Return Nothing
            msNachricht.Write(abDaten, 0, abDaten.Length)
        Loop Until (abKopf(1) And 1) = 1
        Return msNachricht.ToArray()
    End Function

    Private Function Lesen(ByVal stream As Stream, ByVal abPuffer As Byte()) As Boolean
        Dim iGelesen As Integer = 0
        Do While iGelesen < abPuffer.Length
            Dim iAnzahl As Integer = stream.Read(abPuffer, iGelesen, abPuffer.Length - iGelesen)
            If iAnzahl = 0 Then Return False
            iGelesen += iAnzahl
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Sends an answer as tabular-result packets of at most 4096 bytes.
    ''' </summary>
    Private Sub Senden(ByVal stream As Stream, ByVal abAntwort As Byte())
        Dim iPos As Integer = 0
        Do
            ' Packets are never more than 4096 bytes, header included; the size the client asks
            ' for in LOGIN7 is ignored, where SQL Server would grant one and report it by
            ' ENVCHANGE.
            Dim iLaenge As Integer = Math.Min(4088, abAntwort.Length - iPos)
            Dim bStatus As Byte = If(iPos + iLaenge = abAntwort.Length, CByte(1), CByte(0))
            stream.Write(New Byte() {4, bStatus, CByte((iLaenge + 8) >> 8), CByte((iLaenge + 8) And 255), 0, 0, 1, 0}, 0, 8)
            stream.Write(abAntwort, iPos, iLaenge)
            iPos += iLaenge
        Loop While iPos < abAntwort.Length
    End Sub

    ''' <summary>
    ''' LOGIN7 is not even read: the database it names is ignored, and unlike SQL Server no
    ''' database, language or packet-size change is reported, only the collation.
    ''' </summary>
    Private Function LoginAntwort() As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms, Encoding.Unicode)
        Dim wAck As New BinaryWriter(New MemoryStream, Encoding.Unicode)
        wAck.Write(CByte(1))
        wAck.Write(New Byte() {&H74, 0, 0, 4})
        BVarChar(wAck, "SqlServer stand-in")
        wAck.Write(New Byte() {16, 0, 0, 0})
        Token(w, &HAD, wAck)
        ' ENVCHANGE 7: the collation, which the client needs to send VarChar values.
        Dim wEnv As New BinaryWriter(New MemoryStream)
        wEnv.Write(New Byte() {7, 5})
        wEnv.Write(m_Kollation)
        wEnv.Write(CByte(0))
        Token(w, &HE3, wEnv)
        Done(w, &HFD, 0, 0)
        Return ms.ToArray()
    End Function

    Private Function RpcAusfuehren(ByVal abNachricht As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(abNachricht), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim sProzedur As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16() * 2))
        r.ReadUInt16() ' option flags
        Dim lstParameter As New List(Of Prozeduren.Parameter)
        Do While r.BaseStream.Position < r.BaseStream.Length
            Dim p As New Prozeduren.Parameter
            p.sName = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            p.bAusgabe = (r.ReadByte() And 1) = 1
            Dim bTyp As Byte = r.ReadByte()
            ' Only these six parameter types are read; any other throws, where SQL Server accepts
            ' every TDS type.
            Select Case bTyp
                Case &H26, &H68, &H6F, &H6D ' IntN, BitN, DateTimeN, FloatN
                    p.abTypInfo = New Byte() {bTyp, r.ReadByte()}
                    Dim abWert As Byte() = r.ReadBytes(r.ReadByte())
                    p.oWert = WertLesen(bTyp, abWert)
                Case &HA7, &HE7 ' VarChar, NVarChar: max. length and collation
                    p.abTypInfo = New Byte() {bTyp}.Concat(r.ReadBytes(7)).ToArray()
                    Dim iLaenge As Integer = r.ReadUInt16()
                    If iLaenge = &HFFFF Then
                        p.oWert = DBNull.Value
                    Else
                        ' VarChar text is decoded as code page 1252 whatever collation the client
                        ' sent, where SQL Server goes by that collation.
                        p.oWert = If(bTyp = &HA7, m_Cp1252, Encoding.Unicode).GetString(r.ReadBytes(iLaenge))
                    End If
                Case Else
                    Throw New NotSupportedException("TDS type " & bTyp)
            End Select
            lstParameter.Add(p)
        Loop

        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms, Encoding.Unicode)
        Dim sFehler As String = m_Datenbank.Ausfuehren(sProzedur, lstParameter,
            Sub(sSpalten As String(), tTypen As Type(), lstZeilen As List(Of Object()))
                ' COLMETADATA; the nullable flag on every column
                w.Write(CByte(&H81))
                w.Write(CUShort(sSpalten.Length))
                For i As Integer = 0 To sSpalten.Length - 1
                    w.Write(0UI)
                    w.Write(CUShort(1))
                    w.Write(TypInfo(tTypen(i)))
                    BVarChar(w, sSpalten(i))
                Next
                For Each aoZeile As Object() In lstZeilen
                    w.Write(CByte(&HD1))
                    For i As Integer = 0 To sSpalten.Length - 1
                        WertSchreiben(w, TypInfo(tTypen(i)), aoZeile(i))
                    Next
                Next
                Done(w, &HFF, &H10, lstZeilen.Count)
            End Sub)
        If sFehler IsNot Nothing Then
            Fehler(w, sFehler)
            Return ms.ToArray()
        End If
        ' SQL Server would send the procedure's RETURNSTATUS token before these output values;
        ' none is sent here.
        Dim iOrdinal As Integer = 0
        For Each p As Prozeduren.Parameter In lstParameter
            If p.bAusgabe Then
                ' RETURNVALUE: the client matches it by the name as it sent it
                w.Write(CByte(&HAC))
                w.Write(CUShort(iOrdinal))
                BVarChar(w, p.sName)
                w.Write(CByte(1))
                w.Write(0UI)
                w.Write(CUShort(0))
                w.Write(p.abTypInfo)
                WertSchreiben(w, p.abTypInfo, p.oWert)
            End If
            iOrdinal += 1
        Next
        Done(w, &HFE, 0, 0)
        Return ms.ToArray()
    End Function

    Private Shared Function WertLesen(ByVal bTyp As Byte, ByVal abWert As Byte()) As Object
        If abWert.Length = 0 Then Return DBNull.Value
        Select Case bTyp
            Case &H26
                Return If(abWert.Length = 8, BitConverter.ToInt64(abWert, 0), CObj(BitConverter.ToInt32(abWert, 0)))
            Case &H68
                Return abWert(0) <> 0
            Case &H6F ' days since 1900, then 1/300 seconds
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(abWert, 0)).AddMilliseconds(BitConverter.ToInt32(abWert, 4) * 10.0 / 3)
            Case Else
                Return BitConverter.ToDouble(abWert, 0)
        End Select
    End Function

    Private Shared Sub WertSchreiben(ByVal w As BinaryWriter, ByVal abTypInfo As Byte(), ByVal oWert As Object)
        Dim bTyp As Byte = abTypInfo(0)
        If bTyp = &HA7 OrElse bTyp = &HE7 Then
            If oWert Is Nothing OrElse oWert Is DBNull.Value Then
                w.Write(UShort.MaxValue)
            Else
                Dim abText As Byte() = If(bTyp = &HA7, m_Cp1252, Encoding.Unicode).GetBytes(Convert.ToString(oWert))
                w.Write(CUShort(abText.Length))
                w.Write(abText)
            End If
        ElseIf oWert Is Nothing OrElse oWert Is DBNull.Value Then
            w.Write(CByte(0))
        Else
            Dim iLaenge As Byte = abTypInfo(1)
            w.Write(iLaenge)
            Select Case bTyp
                Case &H26
                    w.Write(BitConverter.GetBytes(Convert.ToInt64(oWert)), 0, iLaenge)
                Case &H68
                    w.Write(CByte(If(Convert.ToBoolean(oWert), 1, 0)))
                Case &H6F
                    Dim daWert As Date = Convert.ToDateTime(oWert)
                    w.Write(CInt((daWert.Date - New Date(1900, 1, 1)).TotalDays))
                    w.Write(CInt(daWert.TimeOfDay.TotalMilliseconds * 3 / 10))
                Case Else
                    w.Write(BitConverter.GetBytes(Convert.ToDouble(oWert)), 0, iLaenge)
            End Select
        End If
    End Sub

    Private Shared Function TypInfo(ByVal tTyp As Type) As Byte()
        ' Types come from what SQLite reports, not from the table definitions: every integer
        ' column is sent as an 8-byte IntN and any type not listed here as NVarChar.
        If tTyp Is GetType(Long) OrElse tTyp Is GetType(Integer) Then Return New Byte() {&H26, 8}
        If tTyp Is GetType(Boolean) Then Return New Byte() {&H68, 1}
        If tTyp Is GetType(Date) Then Return New Byte() {&H6F, 8}
        If tTyp Is GetType(Double) Then Return New Byte() {&H6D, 8}
        Return New Byte() {&HE7, &H40, &H1F}.Concat(m_Kollation).ToArray()
    End Function

    ''' <summary>
    ''' ERROR token of class 16, which the client raises as SqlException, and DONE with the error bit.
    ''' </summary>
    Private Shared Sub Fehler(ByVal w As BinaryWriter, ByVal sMeldung As String)
        Dim wFehler As New BinaryWriter(New MemoryStream, Encoding.Unicode)
        ' Every error goes out as number 50000, state 1, class 16, where SQL Server gives each
        ' error its own number, such as 2812 for a missing procedure.
        wFehler.Write(50000)
        wFehler.Write(New Byte() {1, 16})
        wFehler.Write(CUShort(sMeldung.Length))
        wFehler.Write(Encoding.Unicode.GetBytes(sMeldung))
        BVarChar(wFehler, "")
        BVarChar(wFehler, "")
        wFehler.Write(0)
        Token(w, &HAA, wFehler)
        Done(w, &HFD, 2, 0)
    End Sub

    Private Shared Sub Token(ByVal w As BinaryWriter, ByVal bToken As Byte, ByVal wInhalt As BinaryWriter)
        Dim abInhalt As Byte() = CType(wInhalt.BaseStream, MemoryStream).ToArray()
        w.Write(bToken)
        w.Write(CUShort(abInhalt.Length))
        w.Write(abInhalt)
    End Sub

    Private Shared Sub Done(ByVal w As BinaryWriter, ByVal bToken As Byte, ByVal iStatus As UShort, ByVal lAnzahl As Long)
        w.Write(bToken)
        w.Write(iStatus)
        w.Write(CUShort(0))
        w.Write(lAnzahl)
    End Sub

    Private Shared Sub BVarChar(ByVal w As BinaryWriter, ByVal sText As String)
        w.Write(CByte(sText.Length))
        w.Write(Encoding.Unicode.GetBytes(sText))
    End Sub
End Class
