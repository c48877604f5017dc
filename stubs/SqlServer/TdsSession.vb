' Part of the SQL Server stand-in: one client connection speaking TDS 7.4 without encryption
' (PRELOGIN, LOGIN7, SQL batches and RPC requests; results as COLMETADATA, TABNAME, COLINFO, ROW,
' RETURNSTATUS, RETURNVALUE, ERROR and DONE tokens).
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Public Class TdsSession
    Private Const PacketResult As Byte = &H4
    Private Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10, DoneAttention As Integer = &H20

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _engine As SqlEngine
    Private ReadOnly _options As New SessionOptions
    Private _packetSize As Integer = 4096
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)

    Public Sub New(ByVal client As TcpClient, ByVal engine As SqlEngine)
        _client = client
        _stream = client.GetStream()
        _engine = engine
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim payload As Byte() = ReadMessage(type)
                If payload Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : SendPreLogin()
                    Case &H10 : SendLoginAck(payload)
                    Case &H1 : RunBatch(payload)
                    Case &H3 : RunRpc(payload)
                    ' Other message types get only an empty DONE here, including the transaction
                    ' manager requests (0x0E) that SqlClient sends for BeginTransaction, Commit
                    ' and Rollback, so no transaction is begun or ended; an attention (0x06) gets
                    ' DONE with the attention bit, as SQL Server answers a cancel.
                    Case Else : Send(DoneToken(&HFD, If(type = &H6, DoneAttention, 0), 0, 0))
                End Select
            Loop
        Catch ex As IOException
        Finally
            _client.Close()
        End Try
    End Sub

    ''' <summary>Reads the packets of one message; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            ' A pooled connection handed out again is reset (RESETCONNECTION, RESETCONNECTIONSKIPTRAN).
            If (header(1) And &H18) <> 0 Then
                _options.FmtOnly = False
                _options.Browse = False
            End If
            Dim body As Byte() = ReadExactly(header(2) * 256 + header(3) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read As Integer = 0
        While read < count
            Dim n As Integer = _stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends a tabular result in packets no larger than the negotiated size.</summary>
    Private Sub Send(ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(_packetSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size >= data.Length
            Dim header As Byte() = {PacketResult, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packetId, 0}
            _stream.Write(header, 0, 8)
            _stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    Private Sub SendPreLogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then the terminator.
        Dim lengths As Integer() = {6, 1, 1, 4, 1}
        Dim data As New MemoryStream
        Dim offset As Integer = lengths.Length * 5 + 1
        For index As Integer = 0 To lengths.Length - 1
            data.Write({CByte(index), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(lengths(index))}, 0, 5)
            offset += lengths(index)
        Next
        data.WriteByte(&HFF)
        ' The ENCRYPTION byte 2 (ENCRYPT_NOT_SUP) tells the client that encryption is unavailable,
        ' unlike SQL Server, which can encrypt; a client that requires encryption then fails to
        ' connect.
        data.Write({15, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0}, 0, 13)
        Send(data.ToArray())
    End Sub

    Private Sub SendLoginAck(ByVal login As Byte())
        ' The user name and password in the login are never read, so any login is accepted,
        ' whereas SQL Server checks them and refuses a wrong one.
        _packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(login, 8)))
        Dim database As String = Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, 68), BitConverter.ToUInt16(login, 70) * 2)
        Dim w As New TdsWriter
        w.Token(&HE3, Sub(t)
                          t.Byte(1) : t.BVarChar(database) : t.BVarChar("master")
                      End Sub)
        w.Token(&HE3, Sub(t)
                          t.Byte(7) : t.Byte(5) : t.Bytes(Collation) : t.Byte(0)
                      End Sub)
        w.Token(&HAD, Sub(t)
                          t.Byte(1) : t.Bytes({&H74, 0, 0, 4}) : t.BVarChar("Microsoft SQL Server") : t.Bytes({15, 0, 7, &HD0})
                      End Sub)
        w.Token(&HE3, Sub(t)
                          t.Byte(4) : t.BVarChar(_packetSize.ToString()) : t.BVarChar("4096")
                      End Sub)
        w.Bytes(DoneToken(&HFD, 0, 0, 0))
        Send(w.ToArray())
    End Sub

    Private Sub RunBatch(ByVal payload As Byte())
        Dim headers As Integer = BitConverter.ToInt32(payload, 0)
        Dim sql As String = Encoding.Unicode.GetString(payload, headers, payload.Length - headers)
        Dim w As New TdsWriter
        Try
            Dim results As List(Of StatementResult) = _engine.Execute(sql, New Dictionary(Of String, Object), _options)
            For i As Integer = 0 To results.Count - 1
                WriteResult(w, results(i), &HFD, i < results.Count - 1)
            Next
            If results.Count = 0 Then w.Bytes(DoneToken(&HFD, 0, 0, 0))
        Catch ex As Exception
            WriteError(w, ex.Message, &HFD)
        End Try
        Send(w.ToArray())
    End Sub

    Private Sub RunRpc(ByVal payload As Byte())
        Dim r As New BinaryReader(New MemoryStream(payload))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength As Integer = r.ReadUInt16()
        Dim procedure As String = If(nameLength = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        r.ReadUInt16()
        Dim values As New List(Of Object)
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim outputs As New List(Of Tuple(Of String, ResultColumn))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            Dim status As Byte = r.ReadByte()
            Dim column As New ResultColumn
            Dim value As Object = ReadValue(r, column)
            values.Add(value)
            If name <> "" Then parameters(name) = value
            If (status And 1) = 1 Then outputs.Add(Tuple.Create(name, column))
        End While
        Dim w As New TdsWriter
        ' SET options inside sp_executesql or a procedure last only to the end of that call.
        Dim scope As New SessionOptions With {.FmtOnly = _options.FmtOnly, .Browse = _options.Browse}
        Try
            Dim results As List(Of StatementResult)
            ' Only procedure ID 10 (sp_executesql) is run as a built-in procedure; other IDs, such
            ' as 11 (sp_prepare) or 12 (sp_execute), become a name like "#11" that no schema
            ' procedure has, so the call fails, where SQL Server runs them.
            If procedure = "#10" Then
                ' sp_executesql: the statement, its parameter declarations, then the values.
                results = _engine.Execute(CStr(values(0)), parameters, scope)
            Else
                results = _engine.ExecuteProcedure(procedure, parameters, scope)
            End If
            For Each result As StatementResult In results
                WriteResult(w, result, &HFF, True)
            Next
            ' The return status is always 0, while SQL Server sends the value of the procedure's
            ' RETURN statement.
            w.Byte(&H79) : w.Int(0)
            For i As Integer = 0 To outputs.Count - 1
                w.Byte(&HAC) : w.UInt16(i) : w.BVarChar(outputs(i).Item1) : w.Byte(1) : w.Int(0) : w.UInt16(1)
                w.TypeInfo(outputs(i).Item2)
                w.Value(outputs(i).Item2, parameters(outputs(i).Item1))
            Next
            w.Bytes(DoneToken(&HFE, 0, 0, 0))
        Catch ex As Exception
            WriteError(w, ex.Message, &HFE)
        End Try
        Send(w.ToArray())
    End Sub

    ''' <summary>Reads TYPE_INFO and the value of one RPC parameter.</summary>
    Private Shared Function ReadValue(ByVal r As BinaryReader, ByVal column As ResultColumn) As Object
        column.TdsType = r.ReadByte()
        Select Case column.TdsType
            Case SqlEngine.TdsInt, SqlEngine.TdsBit, SqlEngine.TdsFloat
                column.Length = r.ReadByte()
                Dim size As Integer = r.ReadByte()
                If size = 0 Then Return DBNull.Value
                Dim data As Byte() = r.ReadBytes(size)
                If column.TdsType = SqlEngine.TdsBit Then Return data(0) <> 0
                If column.TdsType = SqlEngine.TdsFloat Then Return If(size = 8, BitConverter.ToDouble(data, 0), BitConverter.ToSingle(data, 0))
                Return If(size = 8, BitConverter.ToInt64(data, 0), If(size = 4, BitConverter.ToInt32(data, 0), If(size = 2, BitConverter.ToInt16(data, 0), CLng(data(0)))))
            Case SqlEngine.TdsNVarChar, SqlEngine.TdsVarChar, &HEF, &HAF
                column.Length = r.ReadUInt16()
                r.ReadBytes(5)
                Dim data As Byte()
                If column.Length = &HFFFF Then
                    ' varchar(max) and nvarchar(max) come as PLP chunks.
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim chunks As New MemoryStream
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        chunks.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    data = chunks.ToArray()
                Else
                    Dim size As Integer = r.ReadUInt16()
                    If size = &HFFFF Then Return DBNull.Value
                    data = r.ReadBytes(size)
                End If
                Dim unicode As Boolean = column.TdsType = SqlEngine.TdsNVarChar Or column.TdsType = &HEF
                column.TdsType = If(unicode, SqlEngine.TdsNVarChar, SqlEngine.TdsVarChar)
                Return If(unicode, Encoding.Unicode, Ansi).GetString(data)
            Case Else
                ' Parameters of other TDS types, such as datetime, decimal or uniqueidentifier,
                ' are refused here, while SQL Server accepts them.
                Throw New NotSupportedException("TDS type " & column.TdsType & " is not supported by the SQL Server stand-in")
        End Select
    End Function

    Private Sub WriteResult(ByVal w As TdsWriter, ByVal result As StatementResult, ByVal tokenType As Byte, ByVal more As Boolean)
        If result.Columns IsNot Nothing Then
            w.Byte(&H81) : w.UInt16(result.Columns.Count)
            For Each column As ResultColumn In result.Columns
                w.Int(0)
                w.UInt16(&H9 Or If(column.IsKey, &H4000, 0))
                w.TypeInfo(column)
                w.BVarChar(column.Name)
            Next
            If result.TableName IsNot Nothing Then
                w.Token(&HA4, Sub(t)
                                  t.Byte(1) : t.UInt16(result.TableName.Length) : t.Bytes(Encoding.Unicode.GetBytes(result.TableName))
                              End Sub)
                w.Token(&HA5, Sub(t)
                                  For i As Integer = 0 To result.Columns.Count - 1
                                      Dim column As ResultColumn = result.Columns(i)
                                      t.Byte(i + 1) : t.Byte(If(column.IsBaseColumn, 1, 0)) : t.Byte(If(column.IsKey, &H8, 0) Or If(column.IsBaseColumn, 0, &H4))
                                  Next
                              End Sub)
            End If
            For Each row As Object() In result.Rows
                w.Byte(&HD1)
                For i As Integer = 0 To result.Columns.Count - 1
                    w.Value(result.Columns(i), row(i))
                Next
            Next
        End If
        Dim status As Integer = If(more, DoneMore, 0) Or If(result.Count >= 0, DoneCount, 0)
        w.Bytes(DoneToken(tokenType, status, result.Command, Math.Max(0, result.Count)))
    End Sub

    ''' <summary>An ERROR token carrying the message, so that the client throws SqlException.</summary>
    Private Shared Sub WriteError(ByVal w As TdsWriter, ByVal message As String, ByVal tokenType As Byte)
        Console.WriteLine("Error: " & message)
        w.Token(&HAA, Sub(t)
                          ' Every error goes out as number 50000, state 1 and class 16, whatever
                          ' its cause, where SQL Server sends the number and class of the actual
                          ' error.
                          t.Int(50000) : t.Byte(1) : t.Byte(16)
                          t.UInt16(message.Length) : t.Bytes(Encoding.Unicode.GetBytes(message))
                          t.BVarChar("SqlServer") : t.BVarChar("") : t.Int(1)
                      End Sub)
        w.Bytes(DoneToken(tokenType, DoneError, 0, 0))
    End Sub

    Private Shared Function DoneToken(ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long) As Byte()
        Dim w As New TdsWriter
        w.Byte(token) : w.UInt16(status) : w.UInt16(command) : w.Bytes(BitConverter.GetBytes(count))
        Return w.ToArray()
    End Function

    ''' <summary>Little-endian token writer.</summary>
    Private Class TdsWriter
        Private ReadOnly _data As New MemoryStream

        Public Sub [Byte](ByVal value As Integer)
            _data.WriteByte(CByte(value))
        End Sub
        Public Sub Bytes(ByVal value As Byte())
            _data.Write(value, 0, value.Length)
        End Sub
        Public Sub UInt16(ByVal value As Integer)
            Bytes(BitConverter.GetBytes(CUShort(value)))
        End Sub
        Public Sub Int(ByVal value As Integer)
            Bytes(BitConverter.GetBytes(value))
        End Sub
        Public Sub BVarChar(ByVal value As String)
            Me.Byte(value.Length) : Bytes(Encoding.Unicode.GetBytes(value))
        End Sub
        ''' <summary>A token with a USHORT length ahead of its body.</summary>
        Public Sub Token(ByVal type As Byte, ByVal body As Action(Of TdsWriter))
            Dim inner As New TdsWriter
            body(inner)
            Dim data As Byte() = inner.ToArray()
            Me.Byte(type) : UInt16(data.Length) : Bytes(data)
        End Sub
        Public Sub TypeInfo(ByVal column As ResultColumn)
            Me.Byte(column.TdsType)
            If column.TdsType = SqlEngine.TdsVarChar Or column.TdsType = SqlEngine.TdsNVarChar Then
                UInt16(column.Length) : Bytes(Collation)
            Else
                Me.Byte(column.Length)
            End If
        End Sub
        Public Sub Value(ByVal column As ResultColumn, ByVal v As Object)
            Dim isNull As Boolean = v Is Nothing OrElse IsDBNull(v)
            Select Case column.TdsType
                Case SqlEngine.TdsVarChar, SqlEngine.TdsNVarChar
                    If isNull Then
                        UInt16(&HFFFF)
                    Else
                        Dim text As Byte() = If(column.TdsType = SqlEngine.TdsNVarChar, Encoding.Unicode, Ansi).GetBytes(Convert.ToString(v))
                        UInt16(text.Length) : Bytes(text)
                    End If
                Case Else
                    If isNull Then
                        Me.Byte(0)
                    ElseIf column.TdsType = SqlEngine.TdsBit Then
                        Me.Byte(1) : Me.Byte(If(CBool(v), 1, 0))
                    ElseIf column.TdsType = SqlEngine.TdsFloat Then
                        Me.Byte(8) : Bytes(BitConverter.GetBytes(CDbl(v)))
                    ElseIf column.Length = 8 Then
                        Me.Byte(8) : Bytes(BitConverter.GetBytes(CLng(v)))
                    Else
                        Me.Byte(4) : Bytes(BitConverter.GetBytes(CInt(v)))
                    End If
            End Select
        End Sub
        Public Function ToArray() As Byte()
            Return _data.ToArray()
        End Function
    End Class
End Class
