' SQL Server stand-in for the project's tests and runs (a stand-in, not the real server): TDS 7.4 as Mono's SqlClient speaks it.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>A response being built: TDS tokens, little-endian, sent as packets of type 4.</summary>
Public Class Tokens
    Public Const PacketSize As Integer = 4096
    ' SQL_Latin1_General_CP1_CI_AS; the client copies it into every string parameter it sends.
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly Buf As New MemoryStream()
    Private ReadOnly W As New BinaryWriter(Buf)

    Public Function U8(v As Integer) As Tokens
        W.Write(CByte(v))
        Return Me
    End Function

    Public Function U16(v As Integer) As Tokens
        W.Write(CUShort(v))
        Return Me
    End Function

    Public Function I32(v As Integer) As Tokens
        W.Write(v)
        Return Me
    End Function

    Public Function I64(v As Long) As Tokens
        W.Write(v)
        Return Me
    End Function

    Public Function Bytes(v As Byte()) As Tokens
        W.Write(v)
        Return Me
    End Function

    ' B_VARCHAR: a count of characters in one byte, then UTF-16.
    Public Function BVar(s As String) As Tokens
        Return U8(s.Length).Bytes(Encoding.Unicode.GetBytes(s))
    End Function

    ''' <summary>A token whose body starts with its length (ENVCHANGE, LOGINACK, ERROR).</summary>
    Public Function Add(token As Integer, body As Tokens) As Tokens
        Dim b = body.Buf.ToArray()
        Return U8(token).U16(b.Length).Bytes(b)
    End Function

    ''' <summary>DONE, DONEPROC or DONEINPROC: status (1 more, 2 error, &amp;H10 count valid, &amp;H20 attention), command, row count.</summary>
    Public Function Done(token As Integer, status As Integer, Optional count As Long = 0, Optional command As Integer = 0) As Tokens
        Return U8(token).U16(status).U16(command).I64(count)
    End Function

    Public Function SqlError(ex As Exception) As Tokens
        Dim number = If(TypeOf ex Is SqlError, CType(ex, SqlError).Number, 50000)
        Dim message = ex.Message.Substring(0, Math.Min(ex.Message.Length, 4000))
        ' Number, state, class 16 (an error the user can correct), message, server, procedure, line.
        Return Add(&HAA, New Tokens().I32(number).U8(1).U8(16).U16(message.Length).Bytes(Encoding.Unicode.GetBytes(message)).BVar("stand-in").BVar("").I32(1))
    End Function

    ' PLP (partially length-prefixed): total length, one chunk, then a zero-length chunk; all ones is NULL.
    ' nvarchar(max) and varbinary(max) sent this way carry any length in TDS 7.2 and later.
    Private Sub Plp(data As Byte())
        If data Is Nothing Then
            I64(-1)
        Else
            I64(data.Length)
            If data.Length > 0 Then I32(data.Length).Bytes(data)
            I32(0)
        End If
    End Sub

    Private Shared Function AsText(v As Object) As String
        If TypeOf v Is Date Then Return CDate(v).ToString(Session.DateFormat, CultureInfo.InvariantCulture)
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>COLMETADATA, the ROWs, then the statement's DONE (or DONEINPROC inside an RPC).</summary>
    Public Sub Result(rs As ResultSet, doneToken As Integer, more As Boolean)
        If rs.Names IsNot Nothing Then
            U8(&H81).U16(rs.Names.Length)
            For i = 0 To rs.Names.Length - 1
                U16(0).U16(0).U16(1) ' user type (4 bytes), flags: nullable
                Select Case rs.Types(i)
                    Case ColType.Int : U8(&H26).U8(4)
                    Case ColType.BigInt : U8(&H26).U8(8)
                    Case ColType.Bit : U8(&H68).U8(1)
                    Case ColType.Float : U8(&H6D).U8(8)
                    Case ColType.DateTime : U8(&H6F).U8(8)
                    Case ColType.NVarChar : U8(&HE7).U16(&HFFFF).Bytes(Collation)
                    Case ColType.VarBinary : U8(&HA5).U16(&HFFFF)
                End Select
                BVar(If(rs.Names(i).Length > 255, rs.Names(i).Substring(0, 255), rs.Names(i)))
            Next
            For Each row In rs.Rows
                U8(&HD1)
                For i = 0 To row.Length - 1
                    Value(rs.Types(i), row(i))
                Next
            Next
        End If
        Dim status = If(more, 1, 0) Or If(rs.Count >= 0, &H10, 0)
        Done(doneToken, status, Math.Max(rs.Count, 0), If(rs.Names Is Nothing, 0, &HC1))
    End Sub

    ' Nullable fixed types send their length (0 for NULL) before the value.
    Private Sub Value(type As ColType, v As Object)
        If v Is Nothing OrElse IsDBNull(v) Then
            If type = ColType.NVarChar OrElse type = ColType.VarBinary Then Plp(Nothing) Else U8(0)
            Return
        End If
        Select Case type
            Case ColType.Int : U8(4).I32(Convert.ToInt32(v))
            Case ColType.BigInt : U8(8).I64(Convert.ToInt64(v))
            Case ColType.Bit : U8(1).U8(If(Convert.ToBoolean(v), 1, 0))
            Case ColType.Float : U8(8).Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case ColType.DateTime
                Dim d = If(TypeOf v Is Date, CDate(v), Date.Parse(CStr(v), CultureInfo.InvariantCulture))
                ' datetime: days since 1900-01-01, then 1/300 seconds since midnight.
                Dim days = (d.Date - #1/1/1900#).Days
                Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))
                If ticks >= 25920000 Then
                    days += 1
                    ticks = 0
                End If
                U8(8).I32(days).I32(CInt(ticks))
            Case ColType.NVarChar : Plp(Encoding.Unicode.GetBytes(AsText(v)))
            Case ColType.VarBinary : Plp(If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.UTF8.GetBytes(AsText(v))))
        End Select
    End Sub

    Public Sub Send(net As Stream)
        Dim data = Buf.ToArray()
        Dim pos = 0
        Dim packetNumber = 1
        Dim last = False
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - pos)
            last = pos + n >= data.Length
            ' Header: type 4 (reply), status 1 on the last packet, length (big-endian), SPID, packet number, window.
            Dim p(n + 7) As Byte
            p(0) = 4
            p(1) = If(last, 1, 0)
            p(2) = (n + 8) >> 8
            p(3) = (n + 8) And 255
            p(5) = 51
            p(6) = packetNumber And 255
            Array.Copy(data, pos, p, 8, n)
            net.Write(p, 0, p.Length)
            pos += n
            packetNumber += 1
        Loop Until last
        Buf.SetLength(0)
    End Sub
End Class

''' <summary>One client connection, served on its own thread until the client goes away.</summary>
Public Class TdsConnection
    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As Stream
    Private ReadOnly Folder As String
    Private Session As Session

    Public Sub New(client As TcpClient, folder As String)
        Me.Client = client
        Net = client.GetStream()
        Me.Folder = folder
    End Sub

    Public Sub Run()
        Try
            Dim type As Integer
            Dim payload As Byte() = Nothing
            While ReadMessage(type, payload)
                Dim r As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
                Dim t As New Tokens()
                Try
                    Select Case type
                        Case 18 ' PRELOGIN: VERSION, ENCRYPTION, INSTOPT, MARS options, then their data.
                            ' ENCRYPTION 2 (not supported) keeps the login and all else in clear text.
                            t.Bytes({0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 8, 52, 0, 0, 2, 0, 0})
                        Case 16 ' LOGIN7
                            If Not Login(payload, t) Then
                                t.Send(Net)
                                Exit While
                            End If
                        Case 1 ' SQL batch
                            SkipHeaders(r)
                            Dim start = CInt(r.BaseStream.Position)
                            Respond(t, Encoding.Unicode.GetString(payload, start, payload.Length - start), Nothing, False)
                        Case 3 ' RPC
                            SkipHeaders(r)
                            Rpc(r, t)
                        Case 6 ' attention: the reply has always been sent already, so only acknowledge it
                            t.Done(&HFD, &H20)
                        Case Else
                            Exit While
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    ' A request the stand-in cannot read gets an error; the connection stays usable.
                    t = New Tokens()
                    t.SqlError(ex).Done(&HFD, 2)
                End Try
                t.Send(Net)
            End While
        Catch ex As IOException
            ' The client went away.
        Finally
            Session?.Dispose()
            Client.Close()
        End Try
    End Sub

    ' A message is one or more packets; the last has status bit 1.
    Private Function ReadMessage(ByRef type As Integer, ByRef payload As Byte()) As Boolean
        Dim ms As New MemoryStream()
        Dim header As Byte()
        Do
            header = ReadExact(8)
            If header Is Nothing Then Return False
            If ms.Length = 0 Then type = header(0)
            Dim body = ReadExact(header(2) * 256 + header(3) - 8)
            If body Is Nothing Then Return False
            ms.Write(body, 0, body.Length)
        Loop While (header(1) And 1) = 0
        payload = ms.ToArray()
        Return True
    End Function

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim k = Net.Read(b, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    ' Requests start with ALL_HEADERS (transaction descriptor and the like), whose first field is its own total length.
    Private Shared Sub SkipHeaders(r As BinaryReader)
        r.BaseStream.Position = r.ReadUInt32()
    End Sub

    ' Any user name and password is accepted; the login's database picks the file.
    Private Function Login(payload As Byte(), t As Tokens) As Boolean
        Dim database = Encoding.Unicode.GetString(payload, BitConverter.ToUInt16(payload, 68), BitConverter.ToUInt16(payload, 70) * 2)
        Try
            Session = New Session(Folder, database, False)
        Catch ex As Exception
            t.SqlError(New SqlError(4060, $"Cannot open database ""{database}"" requested by the login. The login failed.")).Done(&HFD, 2)
            Return False
        End Try
        t.Add(&HE3, New Tokens().U8(1).BVar(Session.Database).BVar("master"))
        t.Add(&HE3, New Tokens().U8(7).U8(5).Bytes(Tokens.Collation).U8(0))
        ' LOGINACK: interface T-SQL, TDS 7.4 (big-endian), program name, version 11.0.2100.
        t.Add(&HAD, New Tokens().U8(1).Bytes({&H74, 0, 0, 4}).BVar("SQL Server stand-in").Bytes({11, 0, 8, 52}))
        t.Add(&HE3, New Tokens().U8(4).BVar(Tokens.PacketSize.ToString()).BVar(Tokens.PacketSize.ToString()))
        t.Done(&HFD, 0)
        Return True
    End Function

    ' Each statement's result, then the error that stopped the batch, if any. A batch ends on its last DONE;
    ' an RPC sends DONEINPROC for each statement, then its return status and DONEPROC.
    Private Sub Respond(t As Tokens, sql As String, params As Dictionary(Of String, Object), isRpc As Boolean)
        Dim results As New List(Of ResultSet)
        Dim failure As Exception = Nothing
        Try
            Session.Execute(sql, params, results)
        Catch ex As Exception
            failure = ex
        End Try
        For i = 0 To results.Count - 1
            t.Result(results(i), If(isRpc, &HFF, &HFD), isRpc OrElse failure IsNot Nothing OrElse i < results.Count - 1)
        Next
        If failure IsNot Nothing Then t.SqlError(failure)
        If isRpc Then
            t.U8(&H79).I32(0).Done(&HFE, If(failure Is Nothing, 0, 2))
        ElseIf failure IsNot Nothing OrElse results.Count = 0 Then
            t.Done(&HFD, If(failure Is Nothing, 0, 2))
        End If
    End Sub

    ' RPC: procedure name (or a well-known id), option flags, then the parameters (name, status, type info, value).
    ' Mono's SqlCommand sends a command with parameters as sp_executesql (id 10): statement, declarations, values.
    Private Sub Rpc(r As BinaryReader, t As Tokens)
        Dim length = r.ReadUInt16()
        Dim name = If(length = &HFFFF, "#" & r.ReadUInt16(), New String(r.ReadChars(length)))
        r.ReadUInt16()
        Dim values As New List(Of Object)
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim paramName = New String(r.ReadChars(r.ReadByte()))
            r.ReadByte() ' status; output parameters are not sent back
            Dim v = ReadValue(r)
            values.Add(v)
            If values.Count > 2 AndAlso paramName <> "" Then params(paramName) = v
        End While
        Select Case name.ToLowerInvariant()
            Case "#10", "sp_executesql"
                Respond(t, CStr(values(0)), params, True)
            Case "sp_reset_connection"
                ' A session holds nothing to reset: no transactions, and no USE to change its database.
                t.U8(&H79).I32(0).Done(&HFE, 0)
            Case Else
                t.SqlError(New SqlError(2812, $"Could not find stored procedure '{name}'.")).Done(&HFE, 2)
        End Select
    End Sub

    ' A parameter value after its TYPE_INFO. Nullable fixed types carry their length; strings and binaries a
    ' 2-byte length, or PLP when declared (max); ntext/text/image (long statements) a 4-byte length.
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Dim data As Byte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' int, bit, float, datetime
                r.ReadByte()
                Dim n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(n)
                Select Case type
                    Case &H26 : Return If(n = 1, CLng(b(0)), If(n = 2, BitConverter.ToInt16(b, 0), If(n = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case Else : Return #1/1/1900#.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
                End Select
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' nvarchar, nchar, varchar, char, varbinary, binary
                Dim max = r.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then r.ReadBytes(5)
                If max = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim n = r.ReadUInt16()
                    data = If(n = &HFFFF, Nothing, r.ReadBytes(n))
                End If
            Case &H63, &H23, &H22 ' ntext, text, image
                r.ReadInt32()
                If type <> &H22 Then r.ReadBytes(5)
                Dim n = r.ReadInt32()
                data = If(n = -1, Nothing, r.ReadBytes(n))
            Case Else
                Throw New SqlError(8009, $"Parameter type 0x{type:X2} is not supported by the stand-in.")
        End Select
        If data Is Nothing Then Return DBNull.Value
        Select Case type
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(data)
            Case &HA7, &HAF, &H23 : Return Encoding.GetEncoding(1252).GetString(data)
            Case Else : Return data
        End Select
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = r.ReadInt32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(r.ReadBytes(n), 0, n)
        Loop
    End Function
End Class
