' Part of the SQL Server stand-in (a plain stand-in for SQL Server for tests and the example), not SQL Server.
' The TDS protocol ([MS-TDS], TDS 7.4 without encryption): packets, tokens, data types and one client session.
Imports System.Net.Sockets
Imports System.Numerics

' Conversions between the values of SQLite, the client and TDS.
Friend Module Conv
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private ReadOnly DateFormats As String() = {DateFormat, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.fff"}

    ' A client or variable value as a SQLite parameter value.
    Public Function ToDb(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is DateTime Then Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
        ' Decimal values are stored as Double here, so digits beyond double precision are lost,
        ' unlike SQL Server's exact decimal.
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
        Return v
    End Function

    Public Function ToDate(v As Object) As DateTime
        If TypeOf v Is String Then Return DateTime.ParseExact(CStr(v), DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None)
        Return Convert.ToDateTime(v, CultureInfo.InvariantCulture)
    End Function

    Public Function ToText(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
        If TypeOf v Is DateTime Then Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Public Function ToBool(v As Object) As Boolean
        If TypeOf v Is String Then Return CStr(v) = "1" OrElse String.Equals(CStr(v), "true", StringComparison.OrdinalIgnoreCase)
        Return Convert.ToDouble(v) <> 0
    End Function
End Module

Friend Class TdsReader
    Private ReadOnly B As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte())
        B = data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= B.Length
        End Get
    End Property

    Public Function Bytes(n As Integer) As Byte()
        Dim r = B.AsSpan(Pos, n).ToArray()
        Pos += n
        Return r
    End Function

    Public Function U8() As Byte
        Pos += 1
        Return B(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(B, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(B, Pos - 4)
    End Function

    Public Function U32() As UInteger
        Pos += 4
        Return BitConverter.ToUInt32(B, Pos - 4)
    End Function

    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(B, Pos - 8)
    End Function

    Public Function Chars(n As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(n * 2))
    End Function

    Public Function BVarChar() As String
        Return Chars(U8())
    End Function
End Class

Friend Class TdsWriter
    Public ReadOnly Buf As New MemoryStream
    Private LastDone As Long = -1   ' position of the last DONE token written

    Public Sub Bytes(b As Byte())
        Buf.Write(b, 0, b.Length)
    End Sub

    Public Sub U8(v As Integer)
        Buf.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub U16(v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub BVarChar(s As String)
        U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub UsVarChar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token with a USHORT length: type, length, body.
    Public Sub Token(type As Integer, body As TdsWriter)
        U8(type) : U16(CInt(body.Buf.Length)) : Bytes(body.Buf.ToArray())
    End Sub

    ' DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF).
    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        LastDone = Buf.Length
        U8(token) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    ' Ends a batch response: the last DONE loses its MORE bit, or a final DONE is added.
    Public Sub FinishBatch()
        If LastDone >= 0 AndAlso LastDone + 13 = Buf.Length AndAlso Buf.GetBuffer()(CInt(LastDone)) = &HFD Then
            Buf.GetBuffer()(CInt(LastDone) + 1) = CByte(Buf.GetBuffer()(CInt(LastDone) + 1) And Not 1)
        Else
            Done(&HFD, 0, 0, 0)
        End If
    End Sub

    Public Sub ErrorToken(number As Integer, state As Integer, severity As Integer, message As String, proc As String)
        Dim b As New TdsWriter
        b.I32(number) : b.U8(state) : b.U8(severity) : b.UsVarChar(message) : b.BVarChar("STANDIN") : b.BVarChar(proc) : b.I32(1)
        Token(&HAA, b)
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim b As New TdsWriter
        b.U8(type) : b.BVarChar(newValue) : b.BVarChar(oldValue)
        Token(&HE3, b)
    End Sub
End Class

' A TDS TYPE_INFO and the reading and writing of its values.
Friend Class TdsType
    Public Code As Byte
    Public MaxLen, UserType As Integer
    Public Prec, Scale As Byte
    Public Collation As Byte()
    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' Latin1_General_CI_AS

    Private ReadOnly Property UShortLen As Boolean
        Get
            Return {&HA5, &HA7, &HAD, &HAF, &HE7, &HEF}.Contains(Code)
        End Get
    End Property

    Private ReadOnly Property IsPlp As Boolean
        Get
            Return UShortLen AndAlso MaxLen = &HFFFF
        End Get
    End Property

    ' Fixed-length types: INT1, BIT, INT2, INT4, INT8, FLT8.
    Private Shared Function FixedSize(code As Byte) As Integer
        Select Case code
            Case &H30, &H32 : Return 1
            Case &H34 : Return 2
            Case &H38 : Return 4
            Case &H7F, &H3E : Return 8
            Case Else : Return 0
        End Select
    End Function

    ' Type of a result column from its declared T-SQL type.
    Public Shared Function FromDecl(decl As String) As TdsType
        Dim m = RegularExpressions.Regex.Match(decl, "^\s*(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+))?\s*\))?")
        Dim base = m.Groups(1).Value, arg = m.Groups(2).Value, isMax = arg = "max" OrElse base = "text" OrElse base = "ntext" OrElse base = "image"
        Dim size = If(Integer.TryParse(arg, Nothing), CInt(arg), 0)
        Select Case base
            Case "tinyint" : Return New TdsType With {.Code = &H26, .MaxLen = 1}
            Case "smallint" : Return New TdsType With {.Code = &H26, .MaxLen = 2}
            Case "int" : Return New TdsType With {.Code = &H26, .MaxLen = 4}
            Case "bigint" : Return New TdsType With {.Code = &H26, .MaxLen = 8}
            Case "bit" : Return New TdsType With {.Code = &H68, .MaxLen = 1}
            ' money and smallmoney go out as decimal(19,4) and decimal(10,4), not as SQL Server's
            ' money types.
            Case "decimal", "numeric", "money", "smallmoney"
                Dim p = If(base = "money", 19, If(base = "smallmoney", 10, If(size > 0, size, 18)))
                Dim s = If(base.EndsWith("money"), 4, If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0))
                Return New TdsType With {.Code = &H6A, .Prec = CByte(p), .Scale = CByte(s), .MaxLen = If(p <= 9, 5, If(p <= 19, 9, If(p <= 28, 13, 17)))}
            Case "float" : Return New TdsType With {.Code = &H6D, .MaxLen = 8}
            Case "real" : Return New TdsType With {.Code = &H6D, .MaxLen = 4}
            ' date, smalldatetime and datetime2 all go to the client as datetime, so a date comes
            ' back with a time part and datetime2 loses precision below 1/300 s.
            Case "datetime", "date", "smalldatetime", "datetime2" : Return New TdsType With {.Code = &H6F, .MaxLen = 8}
            Case "rowversion", "timestamp" : Return New TdsType With {.Code = &HAD, .MaxLen = 8, .UserType = &H50}
            Case "varbinary", "binary", "image" : Return New TdsType With {.Code = &HA5, .MaxLen = If(isMax, &HFFFF, 8000)}
            ' Any other declared type, such as varchar or uniqueidentifier, goes out as nvarchar.
            ' nvarchar up to 4000 characters reports 8000 bytes rather than the declared size, as
            ' varbinary(n) also does.
            Case Else : Return New TdsType With {.Code = &HE7, .MaxLen = If(isMax OrElse size > 4000, &HFFFF, 8000), .Collation = DefaultCollation}
        End Select
    End Function

    Public Shared Function ReadInfo(r As TdsReader) As TdsType
        Dim t As New TdsType With {.Code = r.U8()}
        If FixedSize(t.Code) > 0 Then Return t
        Select Case t.Code
            Case &H26, &H68, &H6D, &H6E, &H6F : t.MaxLen = r.U8()
            Case &H6A, &H6C : t.MaxLen = r.U8() : t.Prec = r.U8() : t.Scale = r.U8()
            Case &H2A : t.Scale = r.U8()
            Case &H28
            Case Else
                ' Parameter types outside this set, such as uniqueidentifier, xml or table-valued
                ' parameters, which SQL Server accepts, raise NotSupportedException here.
                If Not t.UShortLen Then Throw New NotSupportedException($"TDS type 0x{t.Code:X2} is not supported.")
                t.MaxLen = r.U16()
                If t.Code = &HA7 OrElse t.Code = &HAF OrElse t.Code = &HE7 OrElse t.Code = &HEF Then t.Collation = r.Bytes(5)
        End Select
        Return t
    End Function

    Public Sub WriteInfo(w As TdsWriter)
        w.U8(Code)
        Select Case Code
            Case &H26, &H68, &H6D, &H6E, &H6F : w.U8(MaxLen)
            Case &H6A, &H6C : w.U8(MaxLen) : w.U8(Prec) : w.U8(Scale)
            Case &H2A : w.U8(Scale)
            Case Else
                If UShortLen Then w.U16(MaxLen)
                If Collation IsNot Nothing Then w.Bytes(Collation)
        End Select
    End Sub

    Private ReadOnly Property IsText As Boolean
        Get
            Return Code = &HA7 OrElse Code = &HAF OrElse Code = &HE7 OrElse Code = &HEF
        End Get
    End Property

    Private ReadOnly Property IsUnicode As Boolean
        Get
            Return Code = &HE7 OrElse Code = &HEF
        End Get
    End Property

    Public Function ReadValue(r As TdsReader) As Object
        If UShortLen Then
            Dim data As Byte()
            If IsPlp Then
                Dim total = r.I64()
                If total = -1 Then Return Nothing
                Dim ms As New MemoryStream
                Do
                    Dim n = r.I32()
                    If n = 0 Then Exit Do
                    ms.Write(r.Bytes(n), 0, n)
                Loop
                data = ms.ToArray()
            Else
                Dim n = r.U16()
                If n = &HFFFF Then Return Nothing
                data = r.Bytes(n)
            End If
            If Not IsText Then Return data
            ' varchar and text values are decoded as Latin-1 whatever their collation, where SQL
            ' Server uses the collation's code page.
            Return If(IsUnicode, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data))
        End If
        Dim len = FixedSize(Code)
        If len = 0 Then len = r.U8()
        If len = 0 Then Return Nothing
        Select Case Code
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case len
                    Case 1 : Return r.U8()
                    Case 2 : Return CShort(BitConverter.ToInt16(r.Bytes(2), 0))
                    Case 4 : Return r.I32()
                    Case Else : Return r.I64()
                End Select
            Case &H68, &H32 : Return r.U8() <> 0
            Case &H6D, &H3E : Return If(len = 4, CDbl(BitConverter.ToSingle(r.Bytes(4), 0)), BitConverter.ToDouble(r.Bytes(8), 0))
            Case &H6A, &H6C
                Dim positive = r.U8() = 1
                Dim d = CDec(New BigInteger(r.Bytes(len - 1), isUnsigned:=True)) / CDec(Math.Pow(10, Scale))
                Return If(positive, d, -d)
            Case &H6E
                If len = 4 Then Return r.I32() / 10000D
                Dim hi As Long = r.I32()
                Return ((hi << 32) Or r.U32()) / 10000D
            Case &H6F
                If len = 4 Then Return New DateTime(1900, 1, 1).AddDays(r.U16()).AddMinutes(r.U16())
                Dim days = r.I32()
                Return New DateTime(1900, 1, 1).AddDays(days).AddTicks(CLng(Math.Round(r.U32() * 10000000.0 / 300)))
            Case &H28 : Return DateFromBytes(r.Bytes(3))
            Case &H2A
                Dim tb = r.Bytes(len - 3), time As Long = 0
                For k = tb.Length - 1 To 0 Step -1 : time = (time << 8) Or tb(k) : Next
                Return DateFromBytes(r.Bytes(3)).AddTicks(time * CLng(Math.Pow(10, 7 - Scale)))
            Case Else : Throw New NotSupportedException($"TDS type 0x{Code:X2} is not supported.")
        End Select
    End Function

    Private Shared Function DateFromBytes(b As Byte()) As DateTime
        Return DateTime.MinValue.AddDays(b(0) Or (b(1) << 8) Or (b(2) << 16))
    End Function

    ' Writes a value (from SQLite, a variable or the client) as this type.
    Public Sub WriteValue(w As TdsWriter, v As Object)
        If UShortLen Then
            Dim data As Byte() = Nothing
            If v IsNot Nothing Then data = If(IsText, If(IsUnicode, Encoding.Unicode, Encoding.Latin1).GetBytes(ToText(v)), CType(v, Byte()))
            If IsPlp Then
                If data Is Nothing Then w.I64(-1) : Return
                w.I64(data.Length)
                If data.Length > 0 Then w.I32(data.Length) : w.Bytes(data)
                w.I32(0)
            ElseIf data Is Nothing Then
                w.U16(&HFFFF)
            Else
                w.U16(data.Length) : w.Bytes(data)
            End If
            Return
        End If
        Dim len = If(FixedSize(Code) > 0, FixedSize(Code), If(Code = &H28, 3, If(Code = &H2A, If(Scale <= 2, 3, If(Scale <= 4, 4, 5)) + 3, MaxLen)))
        If v Is Nothing Then w.U8(0) : Return
        If FixedSize(Code) = 0 Then w.U8(len)
        Select Case Code
            Case &H26, &H30, &H34, &H38, &H7F
                Dim n = Convert.ToInt64(v, CultureInfo.InvariantCulture)
                w.Bytes(BitConverter.GetBytes(n).Take(len).ToArray())
            Case &H68, &H32 : w.U8(If(ToBool(v), 1, 0))
            Case &H6D, &H3E
                Dim d = Convert.ToDouble(v, CultureInfo.InvariantCulture)
                w.Bytes(If(len = 4, BitConverter.GetBytes(CSng(d)), BitConverter.GetBytes(d)))
            Case &H6A, &H6C
                Dim d = Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), Scale, MidpointRounding.AwayFromZero)
                Dim mag = BigInteger.Abs(New BigInteger(d * CDec(Math.Pow(10, Scale)))).ToByteArray(isUnsigned:=True)
                w.U8(If(d < 0, 0, 1))
                Dim b(len - 2) As Byte
                Array.Copy(mag, b, Math.Min(mag.Length, b.Length))
                w.Bytes(b)
            Case &H6E
                Dim n = CLng(Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture) * 10000D))
                If len = 4 Then w.I32(CInt(n)) Else w.I32(CInt(n >> 32)) : w.Bytes(BitConverter.GetBytes(CUInt(n And &HFFFFFFFFL)))
            Case &H6F
                Dim d = ToDate(v), days = (d.Date - New DateTime(1900, 1, 1)).Days
                If len = 4 Then w.U16(days) : w.U16(CInt(d.TimeOfDay.TotalMinutes)) : Return
                Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / 10000000))
                If ticks >= 300L * 86400 Then days += 1 : ticks = 0
                w.I32(days) : w.I32(CInt(ticks))
            Case &H28, &H2A
                Dim d = ToDate(v)
                If Code = &H2A Then
                    Dim time = d.TimeOfDay.Ticks \ CLng(Math.Pow(10, 7 - Scale))
                    w.Bytes(BitConverter.GetBytes(time).Take(len - 3).ToArray())
                End If
                Dim dd = (d.Date - DateTime.MinValue).Days
                w.U8(dd) : w.U8(dd >> 8) : w.U8(dd >> 16)
        End Select
    End Sub
End Class

' One client connection: reads requests, runs them on the engine, writes the responses.
Friend Class TdsSession
    Private ReadOnly Client As TcpClient, Stream As NetworkStream, Eng As Engine, Spid As Integer
    Private PacketSize As Integer = 4096

    Public Sub New(client As TcpClient, eng As Engine, spid As Integer)
        Me.Client = client : Stream = client.GetStream() : Me.Eng = eng : Me.Spid = spid
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Integer
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Try
                    Select Case type
                        Case &H12 : Send(PreLogin())
                        Case &H10 : Login(msg)
                        Case 1 : Send(Batch(msg))
                        Case 3 : Send(Rpc(msg))
                        ' An attention gets an immediate DONE with the attention bit. Each request
                        ' is answered before the next message is read, so nothing is left running
                        ' to cancel, unlike SQL Server.
                        Case 6
                            Dim w As New TdsWriter
                            w.Done(&HFD, &H20, 0, 0)
                            Send(w)
                        ' Other request types that SQL Server handles, such as bulk load or
                        ' transaction manager requests, get error 50000 here.
                        Case Else : Throw New NotSupportedException($"Request type {type} is not supported.")
                    End Select
                Catch ex As Exception When Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException)
                    Dim w As New TdsWriter
                    w.ErrorToken(50000, 1, 16, ex.Message, "")
                    w.Done(&HFD, 2, 0, 0)
                    Send(w)
                End Try
            Loop
        Catch ex As Exception
            ' the client has gone or the server stops
        Finally
            Client.Close()
        End Try
    End Sub

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = Stream.Read(b, got, n - got)
            If k = 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    ' One whole message (several packets up to the EOM status bit); Nothing when the client has gone.
    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim ms As New MemoryStream
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            Dim body = ReadExact(((CInt(h(2)) << 8) Or h(3)) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    ' Writes a response as tabular-result packets of the negotiated size.
    Private Sub Send(w As TdsWriter)
        Dim data = w.Buf.ToArray(), off = 0, id = 1
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - off), last = off + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = If(last, 1, 0) : p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And &HFF)
            p(4) = CByte(Spid >> 8) : p(5) = CByte(Spid And &HFF) : p(6) = CByte(id And &HFF)
            Array.Copy(data, off, p, 8, n)
            Stream.Write(p, 0, p.Length)
            off += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Function PreLogin() As TdsWriter
        ' Encryption is always answered with 2 (not supported), so clients that require encryption
        ' cannot connect, unlike SQL Server.
        Dim opts = {(0, New Byte() {16, 0, 0, 0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {0, 0, 0, 0}), (4, New Byte() {0})}
        Dim w As New TdsWriter, off = opts.Length * 5 + 1
        For Each o In opts
            w.U8(o.Item1) : w.U8(off >> 8) : w.U8(off) : w.U8(0) : w.U8(o.Item2.Length)
            off += o.Item2.Length
        Next
        w.U8(&HFF)
        For Each o In opts : w.Bytes(o.Item2) : Next
        Return w
    End Function

    Private Sub Login(msg As Byte())
        ' No credentials are checked: any login is accepted, and the requested database name is
        ' echoed back without checking that it exists, whereas SQL Server rejects a bad login or
        ' an unknown database.
        Dim requested = BitConverter.ToInt32(msg, 8), ext = (msg(27) And &H10) <> 0
        Dim r As New TdsReader(msg) With {.Pos = BitConverter.ToUInt16(msg, 68)}
        Dim db = r.Chars(BitConverter.ToUInt16(msg, 70))
        If db = "" Then db = "master"
        Dim w As New TdsWriter, ack As New TdsWriter, coll As New TdsWriter
        w.EnvChange(1, db, "master")
        coll.U8(7) : coll.U8(5) : coll.Bytes(TdsType.DefaultCollation) : coll.U8(0)
        w.Token(&HE3, coll)
        ack.U8(1) : ack.Bytes({&H74, 0, 0, 4}) : ack.BVarChar("Microsoft SQL Server") : ack.Bytes({16, 0, 0, 0})
        w.Token(&HAD, ack)
        Dim size = If(requested >= 512 AndAlso requested <= 32767, requested, 4096)
        w.EnvChange(4, size.ToString(CultureInfo.InvariantCulture), "4096")
        ' The feature extension acknowledgement lists no features, only its terminator, unlike SQL
        ' Server, which acknowledges the features it supports.
        If ext Then w.U8(&HAE) : w.U8(&HFF)
        w.Done(&HFD, 0, 0, 0)
        Send(w)
        PacketSize = size
    End Sub

    Private Function Batch(msg As Byte()) As TdsWriter
        Dim skip = BitConverter.ToInt32(msg, 0)
        Dim text = Encoding.Unicode.GetString(msg, skip, msg.Length - skip)
        Dim ctx As New Ctx, w As New TdsWriter
        Dim err = Execute(Sub() Eng.RunBatch(text, ctx))
        WriteOut(w, ctx.Out, &HFD)
        If err Is Nothing Then
            w.FinishBatch()
        Else
            WriteError(w, err, "")
            w.Done(&HFD, 2, 0, 0)
        End If
        Return w
    End Function

    Private Function Rpc(msg As Byte()) As TdsWriter
        Dim r As New TdsReader(msg) With {.Pos = BitConverter.ToInt32(msg, 0)}
        Dim nameLen = r.U16(), name As String
        If nameLen = &HFFFF Then
            Dim id = r.U16()
            ' Only procedure id 10 (sp_executesql) is known. Other ids SQL Server handles, such as
            ' those of sp_prepare and sp_execute, become '#' plus the id.
            name = If(id = 10, "sp_executesql", "#" & id)
        Else
            name = r.Chars(nameLen)
        End If
        r.U16() ' option flags
        Dim ps As New List(Of (Name As String, Output As Boolean, Type As TdsType, Value As Object))
        ' All bytes left in the message are read as parameters of this one call, so several RPCs
        ' batched in one message are not split as SQL Server splits them.
        While Not r.AtEnd
            Dim pname = r.BVarChar(), status = r.U8(), ti = TdsType.ReadInfo(r)
            ps.Add((pname, (status And 1) <> 0, ti, ti.ReadValue(r)))
        End While
        Dim ctx As New Ctx, w As New TdsWriter
        Dim execSql = name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse name.EndsWith(".sp_executesql", StringComparison.OrdinalIgnoreCase)
        For k = If(execSql, 2, 0) To ps.Count - 1
            ctx.Vars(ps(k).Name) = ps(k).Value
        Next
        Dim err = Execute(Sub()
                              If execSql Then Eng.RunBatch(CStr(ps(0).Value), ctx) Else Eng.RunProc(name, ctx)
                          End Sub)
        WriteOut(w, ctx.Out, &HFF)
        If err IsNot Nothing Then
            WriteError(w, err, If(execSql, "", name))
            w.Done(&HFE, 2, 0, 0)
            Return w
        End If
        w.U8(&H79) : w.I32(ctx.Status)
        For k = 0 To ps.Count - 1
            If Not ps(k).Output Then Continue For
            w.U8(&HAC) : w.U16(k) : w.BVarChar(ps(k).Name) : w.U8(1) : w.I32(0) : w.U16(1)
            ps(k).Type.WriteInfo(w)
            ps(k).Type.WriteValue(w, ctx.Vars(ps(k).Name))
        Next
        w.Done(&HFE, 0, 0, 0)
        Return w
    End Function

    ' Runs a request under the database lock; returns the exception that ended it, if any.
    Private Function Execute(run As Action) As Exception
        SyncLock Eng.Gate
            Try
                run()
                Return Nothing
            Catch ex As Exception
                Return ex
            End Try
        End SyncLock
    End Function

    Private Shared Sub WriteError(w As TdsWriter, ex As Exception, proc As String)
        Dim t = TryCast(ex, TSqlException)
        If t IsNot Nothing Then w.ErrorToken(t.Number, t.State, t.Severity, t.Message, proc) Else w.ErrorToken(50000, 1, 16, ex.Message, proc)
    End Sub

    ' Result sets (COLMETADATA, ROWs, DONE) and row counts of DML statements.
    Private Shared Sub WriteOut(w As TdsWriter, out As List(Of Object), doneToken As Integer)
        For Each o In out
            Dim rs = TryCast(o, ResultSet)
            If rs Is Nothing Then w.Done(doneToken, &H11, &HC3, CLng(o)) : Continue For
            Dim types = rs.Types.Select(Function(d) TdsType.FromDecl(d)).ToList()
            w.U8(&H81) : w.U16(types.Count)
            For i = 0 To types.Count - 1
                ' Every column is flagged nullable, whereas SQL Server reports each column's real
                ' nullability and identity flags.
                w.I32(types(i).UserType) : w.U16(1)
                types(i).WriteInfo(w)
                w.BVarChar(rs.Names(i))
            Next
            For Each row In rs.Rows
                w.U8(&HD1)
                For i = 0 To types.Count - 1 : types(i).WriteValue(w, row(i)) : Next
            Next
            w.Done(doneToken, &H11, &HC1, rs.Rows.Count)
        Next
    End Sub
End Class
