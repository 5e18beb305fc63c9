' SQL Server stand-in: the TDS 7.4 side. One TdsConnection a client: PRELOGIN (no encryption), LOGIN7 with
' SQL authentication, SQL batches, RPC sp_executesql, transaction manager requests (begin, commit, rollback),
' attention and the pool's reset flag; each batch goes to
' the engine (Engine.vb) and its outcomes come back as TDS tokens.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text

Public Class TdsSettings
    Public Port As Integer = 1433
    Public User As String = "sa"
    Public Password As String = ""
End Class

' Builds a token stream (little-endian unless said otherwise).
Public Class TokenWriter
    Private ReadOnly ms As New MemoryStream()

    Public Sub [Byte](b As Integer)
        ms.WriteByte(CByte(b And &HFF))
    End Sub

    Public Sub U16(v As Integer)
        [Byte](v) : [Byte](v >> 8)
    End Sub

    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub Bytes(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub

    ' B_VARCHAR: a length byte in characters, then UCS-2.
    Public Sub BVarChar(s As String)
        If s Is Nothing Then s = ""
        If s.Length > 255 Then s = s.Substring(0, 255)
        [Byte](s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' US_VARCHAR: a two-byte length in characters, then UCS-2.
    Public Sub USVarChar(s As String)
        If s Is Nothing Then s = ""
        If s.Length > 32000 Then s = s.Substring(0, 32000)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function
End Class

' Reads the payload of a request.
Public Class PayloadReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte(), pos As Integer)
        Me.Data = data : Me.Pos = pos
    End Sub

    Public Function [Byte]() As Integer
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function

    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(Data, Pos - 8)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Buffer.BlockCopy(Data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    Public Function Unicode(chars As Integer) As String
        Pos += chars * 2
        Return Encoding.Unicode.GetString(Data, Pos - chars * 2, chars * 2)
    End Function

    ' PLP value: total length (8 bytes, all ones for NULL), then chunks, each with a 4-byte length, ending with 0.
    Public Function Plp() As Byte()
        Dim total = I64()
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(Data, Pos, n)
            Pos += n
        Loop
        Return ms.ToArray()
    End Function
End Class

Public Class TdsConnection
    Private Const PacketSize As Integer = 4096
    Private Const DoneMore As Integer = &H1
    Private Const DoneError As Integer = &H2
    Private Const DoneCount As Integer = &H10
    Private Const DoneAttn As Integer = &H20
    Private Const CmdSelect As Integer = &HC1
    Private Const CmdOther As Integer = &HC3

    ' Turkish_CI_AS: LCID 0x041F, ignore case, kana and width; sort id 0.
    Private Shared ReadOnly Collation As Byte() = {&H1F, &H4, &HD0, &H0, &H0}
    Private Shared ReadOnly ServerName As String = Environment.MachineName
    ''' <summary>
    ''' Session ids begin at 51 and only ever grow, one for each accepted connection; SQL Server
    ''' reuses the ids of closed sessions.
    ''' </summary>
    Private Shared nextSpid As Integer = 50

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly settings As TdsSettings
    Private ReadOnly spid As Integer
    Private session As EngineSession

    Public Sub New(client As TcpClient, settings As TdsSettings)
        Me.client = client
        Me.settings = settings
        stream = client.GetStream()
        spid = Threading.Interlocked.Increment(nextSpid)
    End Sub

    Public Sub Run()
        Try
            Dim type As Byte, status As Byte
            Dim msg = ReadMessage(type, status)
            If msg Is Nothing Then Return
            If type = &H12 Then
                SendPrelogin()
                msg = ReadMessage(type, status)
                If msg Is Nothing Then Return
            End If
            If type <> &H10 OrElse Not Login(msg) Then Return
            Do
                msg = ReadMessage(type, status)
                If msg Is Nothing Then Return
                If (status And &H18) <> 0 AndAlso type <> 6 Then session.Reset()
                Select Case type
                    Case 1 : Batch(msg)
                    Case 3 : Rpc(msg)
                    Case 14 : TransactionManager(msg)
                    ' Requests are handled one at a time on this thread, so an attention is read
                    ' only after the batch it targets has finished, and the stub merely
                    ' acknowledges it; SQL Server stops the running request.
                    Case 6
                        Dim w As New TokenWriter()
                        WriteDone(w, &HFD, DoneAttn, 0, 0)
                        SendMessage(w.ToArray())
                    Case Else
                        Dim w As New TokenWriter()
                        WriteError(w, 50000, 16, "The SQL Server stand-in does not handle TDS request type " & type & ".")
                        WriteDone(w, &HFD, DoneError, 0, 0)
                        SendMessage(w.ToArray())
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("sqlserver: connection " & spid & ": " & ex.ToString())
        Finally
            Try
                If session IsNot Nothing Then session.Close()
            Catch
            End Try
            client.Close()
        End Try
    End Sub

    ' ---- packets ----

    Private Function ReadExact(buf As Byte(), count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = stream.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' One message: its packets up to the one with the end-of-message bit; type and status of the first.
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream()
        Dim header(7) As Byte
        Dim first = True
        Do
            If Not ReadExact(header, 8) Then Return Nothing
            Dim len = (CInt(header(2)) << 8) Or header(3)
            If first Then
                type = header(0) : status = header(1) : first = False
            End If
            If len > 8 Then
                Dim body(len - 9) As Byte
                If Not ReadExact(body, len - 8) Then Return Nothing
                ms.Write(body, 0, len - 8)
            End If
            If (header(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    ' A reply (packet type 4, tabular result) split into packets.
    Private Sub SendMessage(data As Byte())
        Dim offset = 0, packetId = 1
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + n >= data.Length
            Dim buf(n + 7) As Byte
            buf(0) = 4
            buf(1) = If(last, 1, 0)
            buf(2) = CByte((n + 8) >> 8) : buf(3) = CByte((n + 8) And &HFF)
            buf(4) = CByte((spid >> 8) And &HFF) : buf(5) = CByte(spid And &HFF)
            buf(6) = CByte(packetId And &HFF)
            Buffer.BlockCopy(data, offset, buf, 8, n)
            stream.Write(buf, 0, buf.Length)
            offset += n : packetId += 1
        Loop While offset < data.Length
    End Sub

    ' ---- PRELOGIN and LOGIN7 ----

    Private Sub SendPrelogin()
        ' options: VERSION (6 bytes), ENCRYPTION (NOT_SUP), INSTOPT (0), THREADID (empty), MARS (off)
        Dim opts As Byte() = {0, 1, 2, 3, 4}
        ' This stub never offers TLS or MARS, both of which SQL Server supports.
        Dim lens As Integer() = {6, 1, 1, 0, 1}
        Dim w As New TokenWriter()
        Dim offset = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            w.Byte(opts(i))
            w.Byte(offset >> 8) : w.Byte(offset)
            w.Byte(lens(i) >> 8) : w.Byte(lens(i))
            offset += lens(i)
        Next
        w.Byte(&HFF)
        w.Bytes(New Byte() {15, 0, &H7, &HD0, 0, 0})
        w.Byte(2)
        w.Byte(0)
        w.Byte(0)
        SendMessage(w.ToArray())
    End Sub

    Private Shared Function LoginString(p As Byte(), at As Integer) As String
        Dim off = BitConverter.ToUInt16(p, at), len = BitConverter.ToUInt16(p, at + 2)
        If len = 0 OrElse off + len * 2 > p.Length Then Return ""
        Return Encoding.Unicode.GetString(p, off, len * 2)
    End Function

    Private Shared Function LoginPassword(p As Byte(), at As Integer) As String
        Dim off = BitConverter.ToUInt16(p, at), len = BitConverter.ToUInt16(p, at + 2)
        If len = 0 OrElse off + len * 2 > p.Length Then Return ""
        Dim b(len * 2 - 1) As Byte
        For i = 0 To b.Length - 1
            Dim x = p(off + i) Xor &HA5
            b(i) = CByte(((x << 4) Or (x >> 4)) And &HFF)
        Next
        Return Encoding.Unicode.GetString(b)
    End Function

    Private Function Login(p As Byte()) As Boolean
        Dim user = LoginString(p, 40)
        Dim password = LoginPassword(p, 44)
        Dim database = LoginString(p, 68)
        Dim w As New TokenWriter()
        ' Only the single login from the settings is accepted. Its name is compared without regard
        ' to case and its password exactly, and Windows authentication is never read from LOGIN7.
        ' SQL Server checks its own logins and supports integrated authentication.
        If Not String.Equals(user, settings.User, StringComparison.OrdinalIgnoreCase) OrElse password <> settings.Password Then
            WriteError(w, 18456, 14, "Login failed for user '" & user & "'.")
            WriteDone(w, &HFD, DoneError, 0, 0)
            SendMessage(w.ToArray())
            Return False
        End If
        Try
            session = EngineSession.Open(database)
        Catch ex As EngineException
            WriteError(w, ex.Number, 11, ex.Message)
            WriteDone(w, &HFD, DoneError, 0, 0)
            SendMessage(w.ToArray())
            Return False
        Catch ex As Exception
            WriteError(w, 18456, 14, "Login failed for user '" & user & "'. " & ex.Message)
            WriteDone(w, &HFD, DoneError, 0, 0)
            SendMessage(w.ToArray())
            Return False
        End Try
        ' Every login reports the same collation whatever the database, and every nvarchar column
        ' below carries it too. SQL Server sends each database's and each column's own collation.
        WriteEnvChange(w, 1, session.Database, "master")
        ' collation: new value 5 bytes, old value empty
        w.Byte(&HE3) : w.U16(1 + 1 + 5 + 1) : w.Byte(7) : w.Byte(5) : w.Bytes(Collation) : w.Byte(0)
        ' LOGINACK: interface, TDS 7.4 (high byte first), program name, version 15.0.2000
        Dim prog = "Microsoft SQL Server"
        w.Byte(&HAD) : w.U16(1 + 4 + 1 + prog.Length * 2 + 4)
        w.Byte(1) : w.Bytes(New Byte() {&H74, 0, 0, 4})
        w.BVarChar(prog)
        w.Bytes(New Byte() {15, 0, &H7, &HD0})
        ' The packet size requested in LOGIN7 is ignored and 4096 is always confirmed; SQL Server
        ' grants the client's requested size within its limits.
        WriteEnvChange(w, 4, PacketSize.ToString(), PacketSize.ToString())
        WriteDone(w, &HFD, 0, 0, 0)
        SendMessage(w.ToArray())
        Return True
    End Function

    ' ---- requests ----

    ' ALL_HEADERS (TDS 7.2 and later): a total length that counts itself.
    Private Shared Function SkipAllHeaders(p As Byte()) As Integer
        If p.Length < 4 Then Return 0
        Dim total = BitConverter.ToInt32(p, 0)
        If total < 4 OrElse total > p.Length Then Return 0
        Return total
    End Function

    Private Sub Batch(p As Byte())
        Dim pos = SkipAllHeaders(p)
        Dim sql = Encoding.Unicode.GetString(p, pos, p.Length - pos)
        Dim w As New TokenWriter()
        WriteOutcomes(w, sql, Nothing, False)
        SendMessage(w.ToArray())
    End Sub

    ' SqlTransaction's begin (5), commit (7) and rollback (8), run as the T-SQL statements; the reply names the
    ' transaction by this connection's id in an ENVCHANGE (8 begun, 9 committed, 10 rolled back).
    Private Sub TransactionManager(p As Byte())
        Dim request = BitConverter.ToUInt16(p, SkipAllHeaders(p))
        Dim sql = If(request = 5, "BEGIN TRANSACTION", If(request = 7, "COMMIT TRANSACTION", If(request = 8, "ROLLBACK TRANSACTION", Nothing)))
        Dim w As New TokenWriter()
        Dim hata As Outcome = Nothing
        If sql Is Nothing Then hata = New Outcome With {.ErrorNumber = 50000, .ErrorMessage = "The SQL Server stand-in does not handle transaction manager request " & request & "."}
        Try
            If sql IsNot Nothing Then hata = session.Execute(sql, New List(Of SqlParam), False).FirstOrDefault(Function(o) o.ErrorMessage IsNot Nothing)
        Catch ex As EngineException
            hata = New Outcome With {.ErrorNumber = ex.Number, .ErrorMessage = ex.Message}
        End Try
        If hata IsNot Nothing Then
            WriteError(w, hata.ErrorNumber, 16, hata.ErrorMessage)
            WriteDone(w, &HFD, DoneError, 0, 0)
        Else
            Dim id = BitConverter.GetBytes(CLng(spid))
            ' The transaction descriptor is the session id, so every transaction on one connection
            ' gets the same descriptor. SQL Server hands out a distinct one for each transaction.
            w.Byte(&HE3) : w.U16(1 + 1 + 1 + 8) : w.Byte(If(request = 5, 8, request + 2))
            If request = 5 Then
                w.Byte(8) : w.Bytes(id) : w.Byte(0)
            Else
                w.Byte(0) : w.Byte(8) : w.Bytes(id)
            End If
            WriteDone(w, &HFD, 0, 0, 0)
        End If
        SendMessage(w.ToArray())
    End Sub

    Private Sub Rpc(p As Byte())
        Dim w As New TokenWriter()
        Dim r As New PayloadReader(p, SkipAllHeaders(p))
        Dim procName As String
        Dim nameLen = r.U16()
        If nameLen = &HFFFF Then
            Dim id = r.U16()
            procName = If(id = 10, "sp_executesql", "procedure id " & id)
        Else
            procName = r.Unicode(nameLen)
        End If
        r.U16()
        Dim prms As New List(Of SqlParam)
        Dim notSupplied As String = Nothing   ' a parameter sent as "default" (SqlClient's Value Nothing)
        Try
            While r.Pos < p.Length
                Dim b = p(r.Pos)
                ' Only the first RPC of a request is run. Reaching a batch separator (0x80 or
                ' 0xFF) stops reading, and any further RPCs in the same message get no reply,
                ' while SQL Server runs each in turn.
                If b = &HFF OrElse b = &H80 Then Exit While
                Dim name = r.Unicode(r.Byte())
                ' Of the status flags only the default-value bit is looked at. An output parameter
                ' is read as an input, and no RETURNVALUE token comes back for it as SQL Server
                ' would send.
                Dim flags = r.Byte()
                prms.Add(ReadParam(r, name))
                If (flags And 2) <> 0 AndAlso prms.Count > 2 AndAlso notSupplied Is Nothing Then notSupplied = name
            End While
        Catch ex As NotSupportedException
            WriteError(w, 50000, 16, ex.Message)
            WriteDone(w, &HFE, DoneError, 0, 0)
            SendMessage(w.ToArray())
            Return
        End Try
        ' Any procedure other than sp_executesql is reported missing with error 2812, even one SQL
        ' Server would run.
        If Not String.Equals(procName, "sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse prms.Count = 0 Then
            WriteError(w, 2812, 16, "Could not find stored procedure '" & procName & "'.")
            WriteDone(w, &HFE, DoneError, 0, 0)
            SendMessage(w.ToArray())
            Return
        End If
        If notSupplied IsNot Nothing Then
            Dim decl = Convert.ToString(If(prms.Count > 1, prms(1).Value, ""))
            WriteError(w, 8178, 16, "The parameterized query '" & If(decl.Length > 100, decl.Substring(0, 100), decl) &
                       "' expects the parameter '" & notSupplied & "', which was not supplied.")
            WriteDone(w, &HFE, DoneError, 0, 0)
            SendMessage(w.ToArray())
            Return
        End If
        Dim sql = Convert.ToString(prms(0).Value)
        Dim args As New List(Of SqlParam)
        For i = 2 To prms.Count - 1
            args.Add(prms(i))
        Next
        WriteOutcomes(w, sql, args, True)
        w.Byte(&H79) : w.I32(0)
        WriteDone(w, &HFE, 0, 0, 0)
        SendMessage(w.ToArray())
    End Sub

    ' One parameter's TYPE_INFO and value, as SqlClient writes them.
    Private Shared Function ReadParam(r As PayloadReader, name As String) As SqlParam
        Dim prm As New SqlParam With {.Name = name}
        Dim t = r.Byte()
        Select Case t
            Case &H26 ' INTN
                Dim max = r.Byte(), len = r.Byte()
                prm.Type = If(max = 1, ColType.TinyInt, If(max = 2, ColType.SmallInt, If(max = 8, ColType.BigInt, ColType.Int)))
                Select Case len
                    Case 1 : prm.Value = CByte(r.Byte())
                    Case 2 : prm.Value = CShort(BitConverter.ToInt16(r.Bytes(2), 0))
                    Case 4 : prm.Value = r.I32()
                    Case 8 : prm.Value = r.I64()
                End Select
            Case &H68 ' BITN
                r.Byte()
                prm.Type = ColType.Bit
                If r.Byte() = 1 Then prm.Value = r.Byte() <> 0
            Case &H6D ' FLTN
                Dim max = r.Byte(), len = r.Byte()
                prm.Type = If(max = 4, ColType.Real, ColType.Float)
                If len = 4 Then prm.Value = BitConverter.ToSingle(r.Bytes(4), 0)
                If len = 8 Then prm.Value = BitConverter.ToDouble(r.Bytes(8), 0)
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.Byte()
                r.Byte()
                Dim scale = r.Byte(), len = r.Byte()
                prm.Type = ColType.Decimal
                If len > 0 Then
                    Dim positive = r.Byte() = 1
                    Dim mag = r.Bytes(len - 1)
                    Dim lo = 0, mid = 0, hi = 0
                    If mag.Length >= 4 Then lo = BitConverter.ToInt32(mag, 0)
                    If mag.Length >= 8 Then mid = BitConverter.ToInt32(mag, 4)
                    If mag.Length >= 12 Then hi = BitConverter.ToInt32(mag, 8)
                    prm.Value = New Decimal(lo, mid, hi, Not positive, CByte(scale))
                End If
            Case &H6E ' MONEYN
                r.Byte()
                Dim len = r.Byte()
                prm.Type = ColType.Money
                If len = 4 Then prm.Value = CDec(r.I32()) / 10000D
                If len = 8 Then
                    Dim hiPart = CLng(r.I32()), loPart = CLng(r.I32()) And &HFFFFFFFFL
                    prm.Value = CDec((hiPart << 32) Or loPart) / 10000D
                End If
            Case &H6F ' DATETIMN
                r.Byte()
                Dim len = r.Byte()
                prm.Type = ColType.DateTime
                If len = 4 Then
                    Dim days = r.U16(), minutes = r.U16()
                    prm.Value = New DateTime(1900, 1, 1).AddDays(days).AddMinutes(minutes)
                ElseIf len = 8 Then
                    Dim days = r.I32(), ticks = CLng(r.I32()) And &HFFFFFFFFL
                    prm.Value = New DateTime(1900, 1, 1).AddDays(days).AddTicks(CLng(Math.Round(ticks * 10000000.0R / 300.0R)))
                End If
            Case &HE7, &HEF ' NVARCHAR, NCHAR
                Dim max = r.U16()
                r.Bytes(5)
                prm.Type = ColType.NVarChar
                If max = &HFFFF Then
                    Dim b = r.Plp()
                    If b IsNot Nothing Then prm.Value = Encoding.Unicode.GetString(b)
                Else
                    Dim len = r.U16()
                    If len <> &HFFFF Then prm.Value = Encoding.Unicode.GetString(r.Bytes(len))
                End If
            Case &H63 ' NTEXT
                r.I32()
                r.Bytes(5)
                prm.Type = ColType.NVarChar
                Dim len = r.I32()
                If len <> -1 Then prm.Value = Encoding.Unicode.GetString(r.Bytes(len))
            Case &HA5, &HAD ' BIGVARBINARY, BIGBINARY
                Dim max = r.U16()
                prm.Type = ColType.VarBinary
                If max = &HFFFF Then
                    prm.Value = r.Plp()
                Else
                    Dim len = r.U16()
                    If len <> &HFFFF Then prm.Value = r.Bytes(len)
                End If
            Case &H22 ' IMAGE
                r.I32()
                prm.Type = ColType.VarBinary
                Dim len = r.I32()
                If len <> -1 Then prm.Value = r.Bytes(len)
            Case Else
                ' Types outside this list, such as date, datetime2, time, uniqueidentifier,
                ' varchar and table-valued parameters, are refused here; SQL Server accepts them.
                Throw New NotSupportedException("The SQL Server stand-in does not handle parameter " & name & " of TDS type 0x" & t.ToString("X2") & ".")
        End Select
        Return prm
    End Function

    ' Runs a batch on the engine and writes one DONE (DONEINPROC inside an RPC) a statement.
    Private Sub WriteOutcomes(w As TokenWriter, sql As String, args As List(Of SqlParam), isRpc As Boolean)
        Dim before = session.Database
        Dim outcomes As List(Of Outcome)
        Try
            outcomes = session.Execute(sql, If(args, New List(Of SqlParam)), isRpc)
        Catch ex As EngineException
            outcomes = New List(Of Outcome) From {New Outcome With {.ErrorNumber = ex.Number, .ErrorMessage = ex.Message}}
        Catch ex As Exception
            outcomes = New List(Of Outcome) From {New Outcome With {.ErrorNumber = 50000, .ErrorMessage = ex.Message}}
        End Try
        If Not String.Equals(before, session.Database, StringComparison.Ordinal) Then
            WriteEnvChange(w, 1, session.Database, before)
        End If
        Dim token = If(isRpc, &HFF, &HFD)
        If outcomes.Count = 0 AndAlso Not isRpc Then WriteDone(w, token, 0, 0, 0)
        For i = 0 To outcomes.Count - 1
            Dim o = outcomes(i)
            Dim more = If(isRpc OrElse i < outcomes.Count - 1, DoneMore, 0)
            If (o.ErrorMessage IsNot Nothing OrElse o.ErrorNumber <> 0) AndAlso o.ErrorSeverity <= 10 Then
                WriteError(w, o.ErrorNumber, o.ErrorSeverity, o.ErrorMessage, &HAB)
                WriteDone(w, token, more, CmdOther, 0)
            ElseIf o.ErrorMessage IsNot Nothing OrElse o.ErrorNumber <> 0 Then
                WriteError(w, o.ErrorNumber, o.ErrorSeverity, o.ErrorMessage)
                WriteDone(w, token, more Or DoneError, CmdOther, 0)
            ElseIf o.Columns IsNot Nothing Then
                WriteResultSet(w, o)
                WriteDone(w, token, more Or DoneCount, CmdSelect, o.Rows.Count)
            ElseIf o.RowCount >= 0 Then
                WriteDone(w, token, more Or DoneCount, CmdOther, o.RowCount)
            Else
                WriteDone(w, token, more, CmdOther, 0)
            End If
        Next
    End Sub

    ' ---- tokens ----

    Private Shared Sub WriteDone(w As TokenWriter, token As Integer, status As Integer, curCmd As Integer, count As Long)
        w.Byte(token) : w.U16(status) : w.U16(curCmd) : w.I64(count)
    End Sub

    Private Shared Sub WriteEnvChange(w As TokenWriter, type As Integer, newValue As String, oldValue As String)
        If newValue Is Nothing Then newValue = ""
        If oldValue Is Nothing Then oldValue = ""
        w.Byte(&HE3) : w.U16(1 + 1 + newValue.Length * 2 + 1 + oldValue.Length * 2)
        w.Byte(type) : w.BVarChar(newValue) : w.BVarChar(oldValue)
    End Sub

    ' ERROR token (INFO, 0xAB, for severity 10 and below, which SqlClient reports as a message, not an exception).
    Private Shared Sub WriteError(w As TokenWriter, number As Integer, severity As Integer, message As String, Optional token As Integer = &HAA)
        If message Is Nothing Then message = ""
        If message.Length > 32000 Then message = message.Substring(0, 32000)
        Dim server = If(ServerName.Length > 255, ServerName.Substring(0, 255), ServerName)
        w.Byte(token)
        w.U16(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        ' State and line number are always 1 and the procedure name is empty. SQL Server reports
        ' the real state and the line of the failing statement.
        w.I32(number) : w.Byte(1) : w.Byte(severity)
        w.USVarChar(message) : w.BVarChar(server) : w.BVarChar("") : w.I32(1)
    End Sub

    Private Shared Sub WriteResultSet(w As TokenWriter, o As Outcome)
        Dim cols = o.Columns
        ' text and binary columns whose values pass the plain limit go as nvarchar(max) / varbinary(max);
        ' a decimal column keeps its scale unless its values would then pass the 28 digits SqlClient reads back
        Dim isMax(cols.Count - 1) As Boolean
        Dim scales(cols.Count - 1) As Integer
        ' Column metadata is worked out from the rows returned. The same query can therefore
        ' report nvarchar(4000) on one call and nvarchar(max) on another, or a smaller decimal
        ' scale, where SQL Server reports the declared types.
        For c = 0 To cols.Count - 1
            Dim col = cols(c)
            If col.Type = ColType.Decimal Then scales(c) = Math.Min(CInt(col.Scale), 28)
            For Each row In o.Rows
                Dim v = row(c)
                If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
                Select Case col.Type
                    Case ColType.NVarChar
                        If TextOf(v).Length > 4000 Then isMax(c) = True
                    Case ColType.VarBinary
                        If CType(v, Byte()).Length > 8000 Then isMax(c) = True
                    Case ColType.Decimal
                        Dim whole = Decimal.Truncate(Math.Abs(Convert.ToDecimal(v)))
                        Dim digits = If(whole = 0D, 1, whole.ToString(CultureInfo.InvariantCulture).Length)
                        scales(c) = Math.Max(0, Math.Min(scales(c), 28 - digits))
                End Select
            Next
        Next
        w.Byte(&H81) : w.U16(cols.Count)
        For c = 0 To cols.Count - 1
            Dim col = cols(c)
            w.I32(0)
            w.U16(If(col.Nullable, 1, 0) Or &H8)
            Select Case col.Type
                Case ColType.TinyInt : w.Byte(&H26) : w.Byte(1)
                Case ColType.SmallInt : w.Byte(&H26) : w.Byte(2)
                Case ColType.Int : w.Byte(&H26) : w.Byte(4)
                Case ColType.BigInt : w.Byte(&H26) : w.Byte(8)
                Case ColType.Real : w.Byte(&H6D) : w.Byte(4)
                Case ColType.Float : w.Byte(&H6D) : w.Byte(8)
                Case ColType.Decimal
                    Dim prec = Math.Max(scales(c), Math.Max(1, Math.Min(38, CInt(col.Precision))))
                    w.Byte(&H6A) : w.Byte(17) : w.Byte(prec) : w.Byte(scales(c))
                Case ColType.Money : w.Byte(&H6E) : w.Byte(8)
                Case ColType.DateTime : w.Byte(&H6F) : w.Byte(8)
                Case ColType.Bit : w.Byte(&H68) : w.Byte(1)
                Case ColType.NVarChar
                    w.Byte(&HE7) : w.U16(If(isMax(c), &HFFFF, 8000)) : w.Bytes(Collation)
                Case ColType.VarBinary
                    w.Byte(&HA5) : w.U16(If(isMax(c), &HFFFF, 8000))
            End Select
            w.BVarChar(col.Name)
        Next
        For Each row In o.Rows
            w.Byte(&HD1)
            For c = 0 To cols.Count - 1
                WriteValue(w, cols(c).Type, isMax(c), scales(c), row(c))
            Next
        Next
    End Sub

    Private Shared Function TextOf(v As Object) As String
        If TypeOf v Is String Then Return CStr(v)
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub WriteValue(w As TokenWriter, type As ColType, isMax As Boolean, scale As Integer, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case type
            Case ColType.TinyInt, ColType.SmallInt, ColType.Int, ColType.BigInt, ColType.Real, ColType.Float,
                 ColType.Money, ColType.DateTime, ColType.Bit, ColType.Decimal
                If isNull Then w.Byte(0) : Return
        End Select
        Select Case type
            Case ColType.TinyInt : w.Byte(1) : w.Byte(Convert.ToByte(v))
            Case ColType.SmallInt : w.Byte(2) : w.U16(Convert.ToInt16(v))
            Case ColType.Int : w.Byte(4) : w.I32(Convert.ToInt32(v))
            Case ColType.BigInt : w.Byte(8) : w.I64(Convert.ToInt64(v))
            Case ColType.Real : w.Byte(4) : w.Bytes(BitConverter.GetBytes(Convert.ToSingle(v)))
            Case ColType.Float : w.Byte(8) : w.Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case ColType.Bit : w.Byte(1) : w.Byte(If(Convert.ToBoolean(v), 1, 0))
            Case ColType.Money
                Dim units = CLng(Math.Round(Convert.ToDecimal(v) * 10000D, MidpointRounding.AwayFromZero))
                w.Byte(8) : w.I32(CInt(units >> 32)) : w.Bytes(BitConverter.GetBytes(CUInt(units And &HFFFFFFFFL)))
            Case ColType.DateTime
                Dim d = Convert.ToDateTime(v)
                Dim days = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0R / 10000000.0R))
                If ticks >= 300L * 86400 Then days += 1 : ticks = 0
                w.Byte(8) : w.I32(days) : w.I32(CInt(ticks))
            Case ColType.Decimal
                Dim d = Convert.ToDecimal(v)
                Dim bits = Decimal.GetBits(d)
                Dim mag = New BigInteger(CUInt(bits(0) And &HFFFFFFFFL)) +
                          (New BigInteger(CUInt(bits(1) And &HFFFFFFFFL)) << 32) +
                          (New BigInteger(CUInt(bits(2) And &HFFFFFFFFL)) << 64)
                Dim vScale = (bits(3) >> 16) And &HFF
                If scale > vScale Then
                    mag *= BigInteger.Pow(10, scale - vScale)
                ElseIf scale < vScale Then
                    Dim div = BigInteger.Pow(10, vScale - scale)
                    Dim remainder As BigInteger
                    mag = BigInteger.DivRem(mag, div, remainder)
                    If remainder * 2 >= div Then mag += 1
                End If
                Dim raw = mag.ToByteArray()
                Dim buf(15) As Byte
                Array.Copy(raw, buf, Math.Min(16, raw.Length))
                w.Byte(17) : w.Byte(If(d < 0 AndAlso Not mag.IsZero, 0, 1)) : w.Bytes(buf)
            Case ColType.NVarChar
                If isMax Then
                    If isNull Then w.I64(-1) : Return
                    Dim b = Encoding.Unicode.GetBytes(TextOf(v))
                    WritePlp(w, b)
                Else
                    If isNull Then w.U16(&HFFFF) : Return
                    Dim b = Encoding.Unicode.GetBytes(TextOf(v))
                    w.U16(b.Length) : w.Bytes(b)
                End If
            Case ColType.VarBinary
                If isMax Then
                    If isNull Then w.I64(-1) : Return
                    WritePlp(w, CType(v, Byte()))
                Else
                    If isNull Then w.U16(&HFFFF) : Return
                    Dim b = CType(v, Byte())
                    w.U16(b.Length) : w.Bytes(b)
                End If
        End Select
    End Sub

    Private Shared Sub WritePlp(w As TokenWriter, b As Byte())
        w.I64(b.Length)
        If b.Length > 0 Then w.I32(b.Length) : w.Bytes(b)
        w.I32(0)
    End Sub
End Class
