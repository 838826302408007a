' Part of the SQL Server stand-in (not SQL Server): one client connection, speaking the TDS 7.4
' messages that System.Data.SqlClient sends (MS-TDS): pre-login, login, SQL batches, RPC calls of
' sp_executesql and transaction manager requests. Encryption is refused, so the client must
' connect with Encrypt=false.
Imports System.Net.Sockets

Public Class TdsSession

    Private Const PacketSize As Integer = 4096
    Private Const DoneMore As UShort = &H1, DoneError As UShort = &H2, DoneCount As UShort = &H10
    Private Const DoneToken As Byte = &HFD, DoneProcToken As Byte = &HFE, DoneInProcToken As Byte = &HFF

    ' SQL_Latin1_General_CP1_CI_AS: LCID 0x409 with IgnoreCase, IgnoreKana and IgnoreWidth, sort 52.
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly CodePage As Encoding = Encoding.GetEncoding(1252)

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly db As SqliteBackend
    Private transactionId As Long
    Private packetId As Byte

    Public Sub New(client As TcpClient, db As SqliteBackend)
        Me.client = client
        Me.stream = client.GetStream()
        Me.db = db
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Dim response As New MemoryStream()
                Dim w As New BinaryWriter(response, Encoding.Unicode)
                ' One lock on the shared database runs all sessions one request at a time. Every
                ' session uses the same SQLite connection, so a transaction begun by one session
                ' also covers statements sent by any other, unlike SQL Server, where each
                ' connection's transaction is its own.
                SyncLock db.Lock
                    Select Case type
                        Case &H12 : WritePreLogin(w)
                        ' The login message is never read, so any user name and password are
                        ' accepted and database master is always reported. SQL Server checks the
                        ' credentials and the requested database.
                        Case &H10 : WriteLogin(w)
                        Case &H1 : RunBatch(w, Encoding.Unicode.GetString(message, AllHeadersLength(message), message.Length - AllHeadersLength(message)))
                        Case &H3 : RunRpc(w, message)
                        Case &HE : RunTransactionRequest(w, message)
                        ' An attention request only gets its acknowledgement and nothing is
                        ' cancelled, whereas SQL Server stops the running request.
                        Case &H6 : WriteDone(w, DoneToken, &H20, 0)
                        Case Else : WriteError(w, "TDS message type " & type & " is not supported.", DoneToken)
                    End Select
                End SyncLock
                Send(response.ToArray())
            Loop
        Catch ex As IOException
        Finally
            SyncLock db.Lock
                If transactionId <> 0 Then db.EndTransaction(False)
            End SyncLock
            client.Close()
        End Try
    End Sub

    ''' <summary>Reads packets up to the end of a message; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length As Integer = header(2) * 256 + header(3)
            Dim body As Byte() = ReadExactly(length - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read As Integer = 0
        While read < count
            Dim n As Integer = stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends a tabular result message in packets of PacketSize bytes.</summary>
    Private Sub Send(payload As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            packetId = CByte((packetId + 1) Mod 256)
            Dim header As Byte() = {&H4, CByte(If(last, 1, 0)), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, &H33, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function AllHeadersLength(message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    Private Shared Sub WritePreLogin(w As BinaryWriter)
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT (0: the instance matches), MARS (0: off).
        Dim options As Byte()() = {New Byte() {15, 0, &H7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim tokens As Byte() = {0, 1, 2, 4}
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            w.Write(tokens(i))
            w.Write(New Byte() {CByte(offset \ 256), CByte(offset Mod 256), 0, CByte(options(i).Length)})
            offset += options(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each value As Byte() In options
            w.Write(value)
        Next
    End Sub

    Private Shared Sub WriteLogin(w As BinaryWriter)
        WriteEnvChange(w, 1, BVarChar("master"), BVarChar("master"))
        WriteEnvChange(w, 7, BVarByte(Collation), BVarByte({}))
        ' The packet size is fixed at 4096 whatever the client asked for, whereas SQL Server
        ' agrees a size with the client.
        WriteEnvChange(w, 4, BVarChar(PacketSize.ToString()), BVarChar(PacketSize.ToString()))
        Dim ack As New MemoryStream()
        ack.WriteByte(1)
        ack.Write(New Byte() {&H74, 0, 0, &H4}, 0, 4)
        Dim name As Byte() = BVarChar("SqlServerStandIn")
        ack.Write(name, 0, name.Length)
        ack.Write(New Byte() {15, 0, &H7, &HD0}, 0, 4)
        WriteToken(w, &HAD, ack.ToArray())
        WriteDone(w, DoneToken, 0, 0)
    End Sub

    Private Sub RunBatch(w As BinaryWriter, sql As String)
        Try
            ' When one statement fails, only the error is sent and no result of the batch, whereas
            ' SQL Server also returns the results of the statements before the failing one.
            WriteResults(w, db.Execute(sql, New Dictionary(Of String, Object)), DoneToken)
        Catch ex As Exception
            WriteError(w, ex.Message, DoneToken)
        End Try
    End Sub

    ''' <summary>
    ''' Runs sp_executesql: its first parameter is the statement, its second the parameters'
    ''' declarations, and the rest their values by name.
    ''' </summary>
    Private Sub RunRpc(w As BinaryWriter, message As Byte())
        Try
            Dim pos As Integer = AllHeadersLength(message)
            Dim procedure As String
            Dim nameLength As Integer = BitConverter.ToUInt16(message, pos)
            If nameLength = &HFFFF Then
                procedure = If(BitConverter.ToUInt16(message, pos + 2) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(message, pos + 2))
                pos += 4
            Else
                procedure = Encoding.Unicode.GetString(message, pos + 2, nameLength * 2)
                pos += 2 + nameLength * 2
            End If
            pos += 2
            Dim values As New List(Of KeyValuePair(Of String, Object))
            While pos < message.Length AndAlso message(pos) <> &H80 AndAlso message(pos) <> &HFF
                Dim paramName As String = Encoding.Unicode.GetString(message, pos + 1, message(pos) * 2)
                pos += 1 + message(pos) * 2 + 1
                values.Add(New KeyValuePair(Of String, Object)(paramName, ReadValue(message, pos)))
            End While
            ' Any procedure other than sp_executesql fails with an error, unlike SQL Server, which
            ' runs stored procedures and its other system procedures.
            If Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Only sp_executesql is supported, not " & procedure & ".")
            End If
            Dim parameters As New Dictionary(Of String, Object)
            For Each p As KeyValuePair(Of String, Object) In values.Skip(2)
                parameters(p.Key) = p.Value
            Next
            WriteResults(w, db.Execute(CStr(values(0).Value), parameters), DoneInProcToken)
            WriteToken(w, &H79, BitConverter.GetBytes(0), withLength:=False)
            WriteDone(w, DoneProcToken, 0, 0)
        Catch ex As Exception
            WriteError(w, ex.Message, DoneProcToken)
        End Try
    End Sub

    ''' <summary>Begin (5), commit (7) and rollback (8) of SqlTransaction.</summary>
    Private Sub RunTransactionRequest(w As BinaryWriter, message As Byte())
        Dim request As Integer = BitConverter.ToUInt16(message, AllHeadersLength(message))
        Try
            Select Case request
                Case 5
                    db.BeginTransaction()
                    transactionId = DateTime.Now.Ticks
                    WriteEnvChange(w, 8, BVarByte(BitConverter.GetBytes(transactionId)), BVarByte({}))
                Case 7, 8
                    db.EndTransaction(request = 7)
                    WriteEnvChange(w, CByte(If(request = 7, 9, 10)), BVarByte({}), BVarByte(BitConverter.GetBytes(transactionId)))
                    transactionId = 0
                Case Else
                    Throw New NotSupportedException("Transaction manager request " & request & " is not supported.")
            End Select
            WriteDone(w, DoneToken, 0, 0)
        Catch ex As Exception
            WriteError(w, ex.Message, DoneToken)
        End Try
    End Sub

    ''' <summary>Reads one parameter's TYPE_INFO and value (MS-TDS 2.2.5.4 and 2.2.5.5).</summary>
    Private Shared Function ReadValue(m As Byte(), ByRef pos As Integer) As Object
        Dim type As Byte = m(pos)
        pos += 1
        Select Case type
            Case &H26, &H68, &H6F ' INTN, BITN, DATETIMN: max length, then length and value
                pos += 1
                Dim length As Integer = m(pos)
                pos += 1 + length
                If length = 0 Then Return DBNull.Value
                Dim at As Integer = pos - length
                If type = &H68 Then Return m(at) <> 0
                If type = &H6F Then
                    Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(BitConverter.ToUInt32(m, at + 4) * 10.0 / 3.0)
                End If
                Select Case length
                    Case 1 : Return CInt(m(at))
                    Case 2 : Return CInt(BitConverter.ToInt16(m, at))
                    Case 4 : Return BitConverter.ToInt32(m, at)
                    Case Else : Return BitConverter.ToInt64(m, at)
                End Select
            Case &H28 ' DATEN: length, then days since 0001-01-01 in three bytes
                Dim length As Integer = m(pos)
                pos += 1 + length
                If length = 0 Then Return DBNull.Value
                Return New DateTime(1, 1, 1).AddDays(m(pos - 3) + m(pos - 2) * 256 + m(pos - 1) * 65536)
            Case &HA7, &HAF, &HE7, &HEF ' varchar, char, nvarchar, nchar: max length and collation
                Dim maxLength As Integer = BitConverter.ToUInt16(m, pos)
                pos += 7
                Dim bytes As Byte() = ReadBytes(m, pos, maxLength = &HFFFF)
                If bytes Is Nothing Then Return DBNull.Value
                Return If(type >= &HE7, Encoding.Unicode, CodePage).GetString(bytes)
            Case Else
                Throw New NotSupportedException("TDS parameter type 0x" & type.ToString("X2") & " is not supported.")
        End Select
    End Function

    ''' <summary>A USHORT-length value, or a PLP value (max types) in chunks; Nothing for NULL.</summary>
    Private Shared Function ReadBytes(m As Byte(), ByRef pos As Integer, plp As Boolean) As Byte()
        Dim result As New MemoryStream()
        If Not plp Then
            Dim length As Integer = BitConverter.ToUInt16(m, pos)
            pos += 2
            If length = &HFFFF Then Return Nothing
            result.Write(m, pos, length)
            pos += length
            Return result.ToArray()
        End If
        Dim total As ULong = BitConverter.ToUInt64(m, pos)
        pos += 8
        If total = ULong.MaxValue Then Return Nothing
        Do
            Dim chunk As Integer = BitConverter.ToInt32(m, pos)
            pos += 4
            If chunk = 0 Then Return result.ToArray()
            result.Write(m, pos, chunk)
            pos += chunk
        Loop
    End Function

    ''' <summary>
    ''' Each statement's rows (COLMETADATA and ROW tokens) and its DONE token with its row count.
    ''' </summary>
    Private Shared Sub WriteResults(w As BinaryWriter, results As List(Of StatementResult), done As Byte)
        For i As Integer = 0 To results.Count - 1
            Dim result As StatementResult = results(i)
            If result.Columns IsNot Nothing Then WriteRows(w, result)
            Dim status As UShort = If(i < results.Count - 1 OrElse done <> DoneToken, DoneMore, 0US)
            If result.RowCount >= 0 Then status = status Or DoneCount
            WriteDone(w, done, status, Math.Max(result.RowCount, 0))
        Next
        If results.Count = 0 AndAlso done = DoneToken Then WriteDone(w, done, 0, 0)
    End Sub

    ' Column kinds, each sent as one TDS type: INTN 4, INTN 8, BITN, FLTN 8, DATETIMN 8, NVARCHAR.
    Private Enum Kind
        Int
        BigInt
        Bit
        Float
        DateTime
        Text
    End Enum

    Private Shared Function KindOf(value As Object) As Kind
        If TypeOf value Is Boolean Then Return Kind.Bit
        If TypeOf value Is DateTime Then Return Kind.DateTime
        If TypeOf value Is Long OrElse TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Byte Then
            Return If(CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue, Kind.Int, Kind.BigInt)
        End If
        If TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then Return Kind.Float
        Return Kind.Text
    End Function

    Private Shared Sub WriteRows(w As BinaryWriter, result As StatementResult)
        Dim kinds(result.Columns.Length - 1) As Kind
        For c As Integer = 0 To kinds.Length - 1
            Dim column As Integer = c
            ' Column types come from the values in the rows, not from the table's schema. A column
            ' with no non-null value is sent as nvarchar, and one mixing kinds falls back to text,
            ' whereas SQL Server sends each column's declared type.
            Dim found As List(Of Kind) = result.Rows.Where(Function(r) Not IsDBNull(r(column)) AndAlso r(column) IsNot Nothing).Select(Function(r) KindOf(r(column))).Distinct().ToList()
            If found.Count = 0 Then
                kinds(c) = Kind.Text
            ElseIf found.All(Function(k) k = Kind.Int OrElse k = Kind.BigInt) Then
                kinds(c) = found.Max()
            Else
                kinds(c) = If(found.Count = 1, found(0), Kind.Text)
            End If
        Next

        w.Write(CByte(&H81))
        w.Write(CUShort(kinds.Length))
        For c As Integer = 0 To kinds.Length - 1
            w.Write(0UI)
            w.Write(CUShort(1))
            Select Case kinds(c)
                Case Kind.Int : w.Write(New Byte() {&H26, 4})
                Case Kind.BigInt : w.Write(New Byte() {&H26, 8})
                Case Kind.Bit : w.Write(New Byte() {&H68, 1})
                Case Kind.Float : w.Write(New Byte() {&H6D, 8})
                Case Kind.DateTime : w.Write(New Byte() {&H6F, 8})
                Case Kind.Text
                    ' Every text column goes out as nvarchar(max), whatever its declared length
                    ' and whether it was declared char or varchar.
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(&HFFFF))
                    w.Write(Collation)
            End Select
            w.Write(BVarChar(result.Columns(c)))
        Next

        For Each row As Object() In result.Rows
            w.Write(CByte(&HD1))
            For c As Integer = 0 To kinds.Length - 1
                Dim value As Object = row(c)
                Dim isNull As Boolean = value Is Nothing OrElse IsDBNull(value)
                If kinds(c) = Kind.Text Then
                    If isNull Then
                        w.Write(ULong.MaxValue)
                    Else
                        Dim bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                        w.Write(CULng(bytes.Length))
                        If bytes.Length > 0 Then
                            w.Write(bytes.Length)
                            w.Write(bytes)
                        End If
                        w.Write(0)
                    End If
                ElseIf isNull Then
                    w.Write(CByte(0))
                Else
                    Select Case kinds(c)
                        Case Kind.Int : w.Write(CByte(4)) : w.Write(CInt(value))
                        Case Kind.BigInt : w.Write(CByte(8)) : w.Write(CLng(value))
                        Case Kind.Bit : w.Write(CByte(1)) : w.Write(CBool(value))
                        Case Kind.Float : w.Write(CByte(8)) : w.Write(CDbl(value))
                        Case Kind.DateTime
                            Dim d As DateTime = CDate(value)
                            w.Write(CByte(8))
                            w.Write(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays))
                            w.Write(CUInt(Math.Min(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3), 25919999)))
                    End Select
                End If
            Next
        Next
    End Sub

    Private Shared Sub WriteDone(w As BinaryWriter, token As Byte, status As UShort, rowCount As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(rowCount)
    End Sub

    ''' <summary>An ERROR token of class 16, which the client raises as SqlException.</summary>
    Private Shared Sub WriteError(w As BinaryWriter, text As String, done As Byte)
        Dim body As New MemoryStream()
        Dim b As New BinaryWriter(body, Encoding.Unicode)
        ' Every error carries number 50000 and class 16 whatever failed, and its message is
        ' SQLite's text rather than SQL Server's.
        b.Write(50000)
        b.Write(New Byte() {1, 16})
        b.Write(CUShort(text.Length))
        b.Write(Encoding.Unicode.GetBytes(text))
        b.Write(BVarChar("SqlServerStandIn"))
        b.Write(CByte(0))
        b.Write(1)
        WriteToken(w, &HAA, body.ToArray())
        WriteDone(w, done, DoneError, 0)
    End Sub

    Private Shared Sub WriteEnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        WriteToken(w, &HE3, {type}.Concat(newValue).Concat(oldValue).ToArray())
    End Sub

    Private Shared Sub WriteToken(w As BinaryWriter, token As Byte, body As Byte(), Optional withLength As Boolean = True)
        w.Write(token)
        If withLength Then w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Private Shared Function BVarChar(text As String) As Byte()
        Return {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    Private Shared Function BVarByte(bytes As Byte()) As Byte()
        Return {CByte(bytes.Length)}.Concat(bytes).ToArray()
    End Function

End Class
