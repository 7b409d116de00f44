' SqlServerStandIn: a small stand-in that plays SQL Server for this project's tests and example.
' It is not a real SQL Server: it listens on 127.0.0.1, speaks the part of TDS 7.4 that
' System.Data.SqlClient uses for this project, and hands every statement to SQLite (SqliteCatalog).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>Listens on a loopback port and serves each client connection on its own thread.</summary>
Public Class TdsServer
    Private ReadOnly mPort As Integer
    Private ReadOnly mFolder As String, mUser As String, mPassword As String
    Private mListener As TcpListener
    Private mBoundPort As Integer
    Private ReadOnly mClients As New List(Of TcpClient)
    Private mSpid As Integer = 50

    ''' <summary>port 0 picks a free loopback port; one SQLite file per catalog goes in dataFolder.</summary>
    Public Sub New(port As Integer, dataFolder As String, user As String, password As String)
        mPort = port : mFolder = Path.GetFullPath(dataFolder) : mUser = user : mPassword = password
    End Sub

    ''' <summary>The bound port after Start.</summary>
    Public ReadOnly Property Port As Integer
        Get
            Return If(mListener Is Nothing, mPort, mBoundPort)
        End Get
    End Property

    ''' <summary>Binds and serves in background threads; returns at once.</summary>
    Public Sub Start()
        Directory.CreateDirectory(mFolder)
        ' Only the loopback address is bound, so clients on other machines cannot connect, while
        ' SQL Server can listen on every configured address.
        mListener = New TcpListener(IPAddress.Loopback, mPort)
        mListener.Start()
        mBoundPort = CType(mListener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "TDS accept"}
        t.Start(mListener)
    End Sub

    Public Sub [Stop]()
        If mListener IsNot Nothing Then mListener.Stop()
        SyncLock mClients
            For Each c In mClients : c.Close() : Next
            mClients.Clear()
        End SyncLock
    End Sub

    Private Sub AcceptLoop(state As Object)
        Do
            Dim client As TcpClient
            Try
                client = CType(state, TcpListener).AcceptTcpClient()
            Catch
                Return
            End Try
            client.NoDelay = True
            SyncLock mClients : mClients.Add(client) : End SyncLock
            Dim t As New Thread(AddressOf ServeClient) With {.IsBackground = True, .Name = "TDS connection"}
            t.Start(client)
        Loop
    End Sub

    Private Sub ServeClient(state As Object)
        Dim client = CType(state, TcpClient)
        Try
            Call New TdsConnection(client.GetStream(), Interlocked.Increment(mSpid), mFolder, mUser, mPassword).Serve()
        Catch ex As Exception When Not TypeOf ex Is IOException AndAlso Not TypeOf ex Is ObjectDisposedException
            Console.Error.WriteLine("SQL Server stand-in: " & ex.ToString)
        Catch
        Finally
            client.Close()
            SyncLock mClients : mClients.Remove(client) : End SyncLock
        End Try
    End Sub
End Class

''' <summary>An error reported to the client as an ERROR token.</summary>
Friend Class TdsError
    Inherits Exception
    Public ReadOnly Number As Integer, Severity As Byte
    Public Sub New(number As Integer, severity As Byte, message As String)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

''' <summary>One client connection: packets, PRELOGIN, LOGIN7, SQL batches, RPC and ATTENTION.</summary>
Friend Class TdsConnection
    Private Const ServerName As String = "SqlServerStandIn"
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' 1033, case-insensitive, sort 52
    Private ReadOnly mStream As Stream, mSpid As Integer, mFolder As String, mUser As String, mPassword As String
    Private mPacketSize As Integer = 4096
    Private mDb As SqliteCatalog

    Public Sub New(stream As Stream, spid As Integer, folder As String, user As String, password As String)
        mStream = stream : mSpid = spid : mFolder = folder : mUser = user : mPassword = password
    End Sub

    Public Sub Serve()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Return
                If (status And 2) <> 0 Then Continue Do ' the client abandoned this message
                Dim w As New BinaryWriter(New MemoryStream)
                Select Case type
                    Case 18 ' PRELOGIN: version 15.0.2000, encryption not supported, no instance, no MARS
                        ' The reply says encryption is not supported, so a client that demands
                        ' encryption cannot connect, unlike SQL Server, which offers TLS.
                        Send(4, New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                        Continue Do
                    Case 16
                        If Not Login(msg, w) Then Return
                        Continue Do
                    ' SQL Server cancels the running request on ATTENTION; here each request runs
                    ' to completion before the next message is read.
                    Case 6 ' ATTENTION: everything before it was answered in full, so only the acknowledgement is due
                        Done(w, &HFD, &H20, 0, 0)
                    Case 1, 3
                        If mDb Is Nothing Then Return
                        ' A reset-connection request is only acknowledged, whereas SQL Server
                        ' really clears the session state, such as temporary tables and SET
                        ' options.
                        If (status And &H18) <> 0 Then EnvChange(w, 18, New Byte() {}) ' reset connection: no session state to reset
                        Try
                            If type = 1 Then
                                Dim p = BitConverter.ToInt32(msg, 0) ' skip ALL_HEADERS
                                Execute(Encoding.Unicode.GetString(msg, p, msg.Length - p), New Dictionary(Of String, Object), False, w)
                            Else
                                Rpc(msg, w)
                            End If
                        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is IndexOutOfRangeException
                            w = New BinaryWriter(New MemoryStream)
                            Fail(w, New TdsError(50000, 16, "SQL Server stand-in: malformed request (" & ex.Message & ")."))
                        End Try
                    Case Else
                        Fail(w, New TdsError(50000, 16, "SQL Server stand-in: unsupported TDS message type " & type & "."))
                End Select
                Send(4, Bytes(w))
            Loop
        Finally
            If mDb IsNot Nothing Then mDb.Dispose()
        End Try
    End Sub

    ' ---- packets ----

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim r = mStream.Read(b, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    ''' <summary>Reads packets up to the one with the end-of-message status bit and joins their data.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream, first = True
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            Dim len = h(2) * 256 + h(3)
            Dim body = If(len > 8, ReadExact(len - 8), New Byte() {})
            If body Is Nothing Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray
        Loop
    End Function

    ''' <summary>Sends a message split into packets of at most the negotiated packet size.</summary>
    Private Sub Send(type As Byte, data As Byte())
        Dim max = mPacketSize - 8, off = 0, id = 1
        Do
            Dim n = Math.Min(max, data.Length - off)
            Dim last = off + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = type : p(1) = If(last, 1, 0) : p(2) = (n + 8) >> 8 : p(3) = (n + 8) And 255
            p(4) = (mSpid >> 8) And 255 : p(5) = mSpid And 255 : p(6) = id And 255
            Buffer.BlockCopy(data, off, p, 8, n)
            mStream.Write(p, 0, p.Length)
            off += n : id += 1
            If last Then Exit Do
        Loop
        mStream.Flush()
    End Sub

    ' ---- login ----

    Private Function Login(d As Byte(), w As BinaryWriter) As Boolean
        Dim text = Function(o As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, o), BitConverter.ToUInt16(d, o + 2) * 2)
        Dim user = text(40), db = If(text(68) = "", "master", text(68))
        Dim pOff = BitConverter.ToUInt16(d, 44), pw(BitConverter.ToUInt16(d, 46) * 2 - 1) As Byte
        For i = 0 To pw.Length - 1 ' MS-TDS password obfuscation: nibbles swapped, then XOR 0xA5
            Dim b As Integer = d(pOff + i) Xor &HA5
            pw(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Dim err As TdsError = Nothing
        If Not String.Equals(user, mUser, StringComparison.OrdinalIgnoreCase) OrElse Encoding.Unicode.GetString(pw) <> mPassword Then
            err = New TdsError(18456, 14, "Login failed for user '" & user & "'.")
        Else
            Try
                mDb = New SqliteCatalog(mFolder, db)
            Catch ex As Exception
                ' SQLite normally creates a missing database file, so a catalog name that does not
                ' exist is likely to open, while SQL Server refuses it with error 4060.
                err = New TdsError(4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed.")
            End Try
        End If
        If err IsNot Nothing Then Fail(w, err) : Send(4, Bytes(w)) : Return False
        Dim size = BitConverter.ToInt32(d, 8)
        If size < 512 OrElse size > 32767 Then size = 4096
        EnvChange(w, 1, Encoding.Unicode.GetBytes(db), db.Length, Encoding.Unicode.GetBytes("master"), 6)
        EnvChange(w, 7, Collation)
        Dim prog = Encoding.Unicode.GetBytes(ServerName)
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + prog.Length)) ' LOGINACK
        w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4}) ' SQL interface, TDS 7.4
        w.Write(CByte(ServerName.Length)) : w.Write(prog) : w.Write(New Byte() {15, 0, 7, &HD0})
        Dim s = size.ToString(CultureInfo.InvariantCulture)
        EnvChange(w, 4, Encoding.Unicode.GetBytes(s), s.Length, Encoding.Unicode.GetBytes("4096"), 4)
        Done(w, &HFD, 0, 0, 0)
        Send(4, Bytes(w))
        mPacketSize = size
        Return True
    End Function

    ' ---- requests ----

    ''' <summary>An RPC request: only sp_executesql (procedure id 10 or by name).</summary>
    Private Sub Rpc(d As Byte(), w As BinaryWriter)
        Dim p = BitConverter.ToInt32(d, 0) ' skip ALL_HEADERS
        Dim nl = BitConverter.ToUInt16(d, p), proc As String
        p += 2
        If nl = &HFFFF Then
            proc = "#" & BitConverter.ToUInt16(d, p) : p += 2
        Else
            proc = Encoding.Unicode.GetString(d, p, nl * 2) : p += nl * 2
        End If
        p += 2 ' option flags
        Dim args As New List(Of KeyValuePair(Of String, Object))
        Try
            ' Reading stops at a batch flag, so only the first RPC of a message runs, unlike SQL
            ' Server, which runs each one.
            While p < d.Length AndAlso d(p) <> &H80 AndAlso d(p) <> &HFF ' a batch flag would start another RPC
                Dim n = d(p)
                Dim name = Encoding.Unicode.GetString(d, p + 1, n * 2)
                p += 2 + n * 2 ' name and status flags
                args.Add(New KeyValuePair(Of String, Object)(name, ReadValue(d, p)))
            End While
            If Not (proc = "#10" OrElse proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase)) Then
                Throw New TdsError(2812, 16, "Could not find stored procedure '" & proc & "'.")
            End If
            If args.Count = 0 OrElse Not TypeOf args(0).Value Is String Then Throw New TdsError(214, 16, "Procedure expects parameter '@statement' of type 'ntext/nchar/nvarchar'.")
        Catch ex As TdsError
            Fail(w, ex, &HFE)
            Return
        End Try
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' The @params declarations and each parameter's status flags are ignored, so values keep
        ' their wire types and output parameters are never sent back, unlike SQL Server's
        ' sp_executesql.
        For i = 2 To args.Count - 1 ' after @statement and @params
            values(args(i).Key) = args(i).Value
        Next
        Execute(CStr(args(0).Value), values, True, w)
    End Sub

    ''' <summary>Reads one RPC parameter's TYPE_INFO and value: integers, bit, float, nvarchar (PLP when max), ntext.</summary>
    Private Shared Function ReadValue(d As Byte(), ByRef p As Integer) As Object
        Dim t = d(p), len As Integer
        p += 1
        Select Case t
            Case &H30, &H32 : len = 1 ' tinyint, bit
            Case &H34 : len = 2
            Case &H38, &H3B : len = 4
            Case &H7F, &H3E : len = 8
            Case &H26, &H68, &H6D ' INTN, BITN, FLTN
                len = d(p + 1) : p += 2
            Case &HE7, &HEF, &H63 ' nvarchar, nchar (max length, collation), ntext (4-byte length, collation)
                Dim max = If(t = &H63, 0, BitConverter.ToUInt16(d, p))
                p += If(t = &H63, 9, 7)
                If max = &HFFFF Then ' PLP: total length (all ones = NULL), chunks each with its length, ending with 0
                    Dim total = BitConverter.ToUInt64(d, p), ms As New MemoryStream
                    p += 8
                    If total = UInt64.MaxValue Then Return DBNull.Value
                    Do
                        len = BitConverter.ToInt32(d, p) : p += 4 + len
                        ms.Write(d, p - len, len)
                    Loop While len > 0
                    Return Encoding.Unicode.GetString(ms.ToArray)
                End If
                len = If(t = &H63, BitConverter.ToInt32(d, p), BitConverter.ToUInt16(d, p))
                p += If(t = &H63, 4, 2) + If(len = -1 OrElse len = &HFFFF, 0, len)
                Return If(len = -1 OrElse len = &HFFFF, DBNull.Value, CObj(Encoding.Unicode.GetString(d, p - len, len)))
            Case Else
                ' Any other parameter type, such as datetime, decimal, uniqueidentifier or
                ' varbinary, is rejected here, though SQL Server accepts all of them.
                Throw New TdsError(8016, 16, String.Format("SQL Server stand-in: parameter type 0x{0:X2} is not supported.", t))
        End Select
        If len = 0 Then Return DBNull.Value
        p += len
        Select Case t
            Case &H32, &H68 : Return If(d(p - 1) <> 0, 1, 0)
            Case &H3B, &H3E, &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(d, p - 4)), BitConverter.ToDouble(d, p - 8))
        End Select
        Select Case len
            Case 1 : Return CInt(d(p - 1))
            Case 2 : Return CInt(BitConverter.ToInt16(d, p - 2))
            Case 4 : Return BitConverter.ToInt32(d, p - 4)
            Case Else : Return BitConverter.ToInt64(d, p - 8)
        End Select
    End Function

    ''' <summary>Runs a batch or an sp_executesql statement and writes its results, DONE tokens and any error.</summary>
    Private Sub Execute(sql As String, values As Dictionary(Of String, Object), inProc As Boolean, w As BinaryWriter)
        Dim failed = False
        Try
            mDb.Run(sql, values, Sub(r)
                                     If r.Columns IsNot Nothing Then WriteResult(w, r)
                                     Done(w, If(inProc, &HFF, &HFD), If(r.Affected >= 0, &H11, &H1), r.Command, Math.Max(r.Affected, 0))
                                 End Sub)
        Catch ex As TdsError
            ErrorToken(w, ex)
            failed = True
        End Try
        If Not inProc Then
            Done(w, &HFD, If(failed, 2, 0), 0, 0)
        Else
            If Not failed Then w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS 0
            Done(w, &HFE, If(failed, 2, 0), 0, 0)
        End If
    End Sub

    ' ---- tokens ----

    Private Const NVarChar = 0, NVarCharMax = 1, Int4 = 2, Int8 = 3, Float8 = 4

    ''' <summary>COLMETADATA and ROW tokens; each column's TDS type is chosen from its values and declared type.</summary>
    Private Shared Sub WriteResult(w As BinaryWriter, r As StatementResult)
        Dim n = r.Columns.Count, kinds(n - 1) As Integer
        For i = 0 To n - 1
            Dim decl = r.Declared(i).ToLowerInvariant, size = Regex.Match(decl, "\((\d+)\)")
            Dim isLong = decl.Contains("text") OrElse (size.Success AndAlso Val(size.Groups(1).Value) > 4000)
            Dim k = i, vals = r.Rows.Select(Function(row) row(k)).Where(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v)).ToList
            If vals.Count = 0 Then ' only NULLs: the declared type decides
                kinds(i) = If(decl.Contains("bigint"), Int8, If(decl.Contains("int"), Int4, If(Regex.IsMatch(decl, "real|floa|doub"), Float8, If(isLong, NVarCharMax, NVarChar))))
            ElseIf vals.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Boolean) Then
                kinds(i) = If(decl.Contains("bigint") OrElse vals.Any(Function(v) Convert.ToInt64(v) > Integer.MaxValue OrElse Convert.ToInt64(v) < Integer.MinValue), Int8, Int4)
            ElseIf vals.All(Function(v) TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal OrElse TypeOf v Is Long OrElse TypeOf v Is Integer) Then
                kinds(i) = Float8
            Else
                kinds(i) = If(isLong OrElse vals.Any(Function(v) Convert.ToString(v, CultureInfo.InvariantCulture).Length > 4000), NVarCharMax, NVarChar)
            End If
        Next
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For i = 0 To n - 1
            w.Write(0UI) : w.Write(CUShort(1)) ' user type, flags: nullable
            Select Case kinds(i)
                ' Every result column goes out as nvarchar, int, bigint or float, so bit comes
                ' back as int and dates as text, unlike SQL Server, which sends each column's own
                ' type.
                Case NVarChar, NVarCharMax : w.Write(CByte(&HE7)) : w.Write(CUShort(If(kinds(i) = NVarChar, 8000, &HFFFF))) : w.Write(Collation)
                Case Float8 : w.Write(New Byte() {&H6D, 8})
                Case Else : w.Write(New Byte() {&H26, If(kinds(i) = Int4, 4, 8)})
            End Select
            Dim name = r.Columns(i)
            If name.Length > 128 Then name = name.Substring(0, 128)
            w.Write(CByte(name.Length)) : w.Write(Encoding.Unicode.GetBytes(name))
        Next
        For Each row In r.Rows
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim v = row(i), isNull = v Is Nothing OrElse IsDBNull(v)
                If kinds(i) >= Int4 Then ' INTN / FLTN: length byte (0 = NULL), value
                    w.Write(If(isNull, CByte(0), CByte(If(kinds(i) = Int4, 4, 8))))
                    If isNull Then Continue For
                    If kinds(i) = Int4 Then w.Write(Convert.ToInt32(v)) Else If kinds(i) = Int8 Then w.Write(Convert.ToInt64(v)) Else w.Write(Convert.ToDouble(v))
                    Continue For
                End If
                Dim b = If(isNull, Nothing, Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)))
                If kinds(i) = NVarChar Then
                    w.Write(If(isNull, CUShort(&HFFFF), CUShort(b.Length)))
                    If Not isNull Then w.Write(b)
                ElseIf isNull Then
                    w.Write(UInt64.MaxValue) ' PLP NULL
                Else ' PLP: total length, one chunk, terminator
                    w.Write(CULng(b.Length))
                    If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                    w.Write(0)
                End If
            Next
        Next
    End Sub

    Private Shared Function Bytes(w As BinaryWriter) As Byte()
        Return CType(w.BaseStream, MemoryStream).ToArray
    End Function

    Private Shared Sub Fail(w As BinaryWriter, e As TdsError, Optional token As Byte = &HFD)
        ErrorToken(w, e) : Done(w, token, 2, 0, 0)
    End Sub

    Private Shared Sub Done(w As BinaryWriter, token As Byte, status As Integer, command As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(command)) : w.Write(count)
    End Sub

    Private Shared Sub ErrorToken(w As BinaryWriter, e As TdsError)
        Dim msg = e.Message
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        w.Write(CByte(&HAA)) : w.Write(CUShort(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + ServerName.Length * 2 + 1 + 4))
        w.Write(e.Number) : w.Write(CByte(1)) : w.Write(e.Severity)
        w.Write(CUShort(msg.Length)) : w.Write(Encoding.Unicode.GetBytes(msg))
        w.Write(CByte(ServerName.Length)) : w.Write(Encoding.Unicode.GetBytes(ServerName))
        ' The line number is always 1 here, where SQL Server reports the line that failed.
        w.Write(CByte(0)) : w.Write(1) ' no procedure name, line 1
    End Sub

    ''' <summary>ENVCHANGE; newLength/oldLength count characters for text values and bytes otherwise.</summary>
    Private Shared Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), Optional newLength As Integer = -1, Optional oldValue As Byte() = Nothing, Optional oldLength As Integer = 0)
        If oldValue Is Nothing Then oldValue = New Byte() {}
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + newValue.Length + oldValue.Length)) : w.Write(type)
        w.Write(CByte(If(newLength < 0, newValue.Length, newLength))) : w.Write(newValue)
        w.Write(CByte(oldLength)) : w.Write(oldValue)
    End Sub
End Class
