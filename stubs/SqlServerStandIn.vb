' Stand-in for Microsoft SQL Server, which holds the shipping database and cannot be had here.
' A small TDS 7.4 server on localhost:1433 that speaks as much of the protocol as Mono's own
' System.Data.SqlClient needs: PRELOGIN (no encryption), LOGIN7, SQL batches and RPC requests
' (sp_executesql and stored procedures called by name, with output parameters). The SQL itself is
' handed on to SQLite through Database.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class SqlServerStandIn
    Private Const SP_EXECUTESQL As Integer = 10
    Private ReadOnly db As Database
    Private listener As TcpListener

    Public Sub New(ByVal database As Database)
        db = database
    End Sub

    Public Sub Start(ByVal port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        RunInBackground(AddressOf AcceptLoop)
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            RunInBackground(Sub() Serve(client))
        Loop
    End Sub

    ''' <summary>
    ''' Answers one client's messages in turn until it closes the connection.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim payload As Byte() = ReadMessage(stream, type)
                    If payload Is Nothing Then Exit Do
                    Dim reply As New Tokens()
                    Select Case type
                        Case &H12 : PreLogin(reply)
                        Case &H10 : LoginAck(reply)
                        Case &H1 : SqlBatch(payload, reply)
                        Case &H3 : Rpc(payload, reply)
                        Case &H6 : reply.Done(&HFD, &H20, 0, 0)
                        Case Else : Exit Do
                    End Select
                    WriteMessage(stream, reply.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads the packets of one message and returns their joined payload, or Nothing at the end of
    ''' the stream.
    ''' </summary>
    Private Shared Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header, 8) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, body, body.Length) Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Function ReadFully(ByVal stream As Stream, ByVal buffer As Byte(), ByVal count As Integer) As Boolean
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a reply as tabular-result packets of at most 4096 bytes, the size every client
    ''' accepts before and after login.
    ''' </summary>
    Private Shared Sub WriteMessage(ByVal stream As Stream, ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Buffer.BlockCopy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' PRELOGIN answer: version, encryption not supported (the login then comes in clear), no
    ''' named instance, no MARS.
    ''' </summary>
    Private Shared Sub PreLogin(ByVal reply As Tokens)
        Dim options As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            Dim optionToken As Byte = CByte(If(i = 3, 4, i))
            reply.Raw(optionToken, CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length))
            offset += options(i).Length
        Next
        reply.Raw(&HFF)
        For Each value As Byte() In options
            reply.Raw(value)
        Next
    End Sub

    ''' <summary>
    ''' LOGIN7 answer: database and collation changes, LOGINACK for TDS 7.4, DONE. Any login is
    ''' accepted.
    ''' </summary>
    Private Shared Sub LoginAck(ByVal reply As Tokens)
        Dim database As New Tokens()
        database.Raw(1)
        database.BVarChar("xCarrier")
        database.BVarChar("master")
        reply.Raw(&HE3)
        reply.Word(database.Length)
        reply.Raw(database.ToArray())
        reply.Raw(&HE3)
        reply.Word(8)
        reply.Raw(7, 5, &H9, &H4, &HD0, 0, 0, 0)
        Dim ack As New Tokens()
        ack.Raw(1, &H74, 0, 0, 4)
        ack.BVarChar("SQL Server stand-in")
        ack.Raw(15, 0, 7, &HD0)
        reply.Raw(&HAD)
        reply.Word(ack.Length)
        reply.Raw(ack.ToArray())
        reply.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub SqlBatch(ByVal payload As Byte(), ByVal reply As Tokens)
        Dim headers As Integer = BitConverter.ToInt32(payload, 0)
        Dim sql As String = Encoding.Unicode.GetString(payload, headers, payload.Length - headers)
        Try
            For Each result As ResultSet In db.Execute(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
                reply.Result(result, &HFD, 0)
            Next
            reply.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            reply.SqlError(ex.Message)
            reply.Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' An RPC request: sp_executesql runs its statement with the parameters that follow it; any
    ''' other name is one of the Database's stored procedures. Output parameters come back as
    ''' RETURNVALUE tokens.
    ''' </summary>
    Private Sub Rpc(ByVal payload As Byte(), ByVal reply As Tokens)
        Dim r As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLength As Integer = r.ReadUInt16()
        Dim procedure As String
        If nameLength = &HFFFF Then
            procedure = If(r.ReadUInt16() = SP_EXECUTESQL, "sp_executesql", "")
        Else
            procedure = New String(r.ReadChars(nameLength))
        End If
        r.ReadUInt16()
        Dim names As New List(Of String)
        Dim types As New List(Of Byte)
        Dim outputs As New List(Of Integer)
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = New String(r.ReadChars(r.ReadByte()))
            If (r.ReadByte() And 1) = 1 Then outputs.Add(names.Count)
            Dim type As Byte
            Dim value As Object = TdsValue.Read(r, type)
            If name.Length = 0 Then name = "#" & names.Count
            names.Add(name)
            types.Add(type)
            values(name) = value
        End While
        Try
            Dim results As List(Of ResultSet)
            If procedure = "sp_executesql" Then
                results = db.Execute(CStr(values(names(0))), values)
            Else
                results = db.CallProcedure(procedure, values)
            End If
            For Each result As ResultSet In results
                reply.Result(result, &HFF, 1)
            Next
            reply.Raw(&H79)
            reply.Int(0)
            For Each ordinal As Integer In outputs
                reply.ReturnValue(ordinal, names(ordinal), types(ordinal), values(names(ordinal)))
            Next
            reply.Done(&HFE, 0, &HE0, 0)
        Catch ex As Exception
            reply.SqlError(ex.Message)
            reply.Done(&HFE, 2, &HE0, 0)
        End Try
    End Sub
End Class

''' <summary>
''' Builds the tokens of one reply (little-endian, as TDS writes its numbers).
''' </summary>
Public Class Tokens
    Private ReadOnly buffer As New MemoryStream()
    Private ReadOnly w As New BinaryWriter(buffer, Encoding.Unicode)

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(buffer.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return buffer.ToArray()
    End Function

    Public Sub Raw(ByVal ParamArray bytes As Byte())
        w.Write(bytes)
    End Sub

    Public Sub Word(ByVal value As Integer)
        w.Write(CUShort(value))
    End Sub

    Public Sub Int(ByVal value As Integer)
        w.Write(value)
    End Sub

    Public Sub BVarChar(ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub Done(ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    ''' <summary>
    ''' A result set (COLMETADATA and ROW tokens, then a DONE with its row count), or for a
    ''' statement without columns only the DONE with the rows it changed.
    ''' </summary>
    Public Sub Result(ByVal result As ResultSet, ByVal doneToken As Byte, ByVal more As Integer)
        If result.Columns Is Nothing Then
            Done(doneToken, &H10 Or more, 0, result.RecordsAffected)
            Return
        End If
        Dim kinds(result.Columns.Length - 1) As TdsKind
        w.Write(CByte(&H81))
        w.Write(CUShort(kinds.Length))
        For c As Integer = 0 To kinds.Length - 1
            kinds(c) = TdsValue.KindOf(result, c)
            w.Write(0)
            w.Write(CUShort(1))
            TdsValue.WriteType(w, kinds(c))
            BVarChar(result.Columns(c))
        Next
        For Each row As Object() In result.Rows
            w.Write(CByte(&HD1))
            For c As Integer = 0 To kinds.Length - 1
                TdsValue.WriteValue(w, kinds(c), row(c))
            Next
        Next
        Done(doneToken, &H10 Or more, &HC1, result.Rows.Count)
    End Sub

    Public Sub ReturnValue(ByVal ordinal As Integer, ByVal name As String, ByVal declaredType As Byte, ByVal value As Object)
        Dim kind As TdsKind = TdsValue.KindOf(declaredType, value)
        w.Write(CByte(&HAC))
        w.Write(CUShort(ordinal))
        BVarChar(name)
        w.Write(CByte(1))
        w.Write(0)
        w.Write(CUShort(0))
        TdsValue.WriteType(w, kind)
        TdsValue.WriteValue(w, kind, value)
    End Sub

    Public Sub SqlError(ByVal message As String)
        Dim e As New Tokens()
        e.Int(50000)
        e.Raw(1, 16)
        e.Word(message.Length)
        e.w.Write(Encoding.Unicode.GetBytes(message))
        e.BVarChar("localhost")
        e.BVarChar("")
        e.Int(1)
        w.Write(CByte(&HAA))
        w.Write(CUShort(e.Length))
        w.Write(e.ToArray())
    End Sub
End Class
