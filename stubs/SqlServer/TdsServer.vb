' Stand-in for SQL Server, which can't be had here: it listens on 127.0.0.1:PORT and speaks enough
' TDS 7.4 for Mono's SqlClient (PRELOGIN without encryption, LOGIN7, SQL batches), running each batch
' on the SQLite file DBFILE. Start: mono SqlServer.exe PORT DBFILE
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

''' <summary>
''' Unlike SQL Server, any login is accepted without checking the user or password, and each batch
''' runs as SQLite SQL, so T-SQL that SQLite lacks fails.
''' </summary>
Public Module TdsServer

    Public Sub Main(args As String())
        Serve(CInt(args(0)), args(1))
    End Sub

    ''' <summary>Answers each client on a thread of its own until the process ends.</summary>
    Public Sub Serve(port As Integer, dbFile As String)
        Dim db As New SqliteConnection("Data Source=" & dbFile)
        db.Open()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(
                Sub()
                    Try
                        Using stream = client.GetStream()
                            Converse(stream, db)
                        End Using
                    Catch ex As IOException ' the client went away
                    End Try
                    client.Close()
                End Sub) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Converse(stream As Stream, db As SqliteConnection)
        Do
            Dim type As Byte, data = Receive(stream, type)
            If data Is Nothing Then Return
            Select Case type
                Case &H12 ' PRELOGIN: version, encryption not supported, instance, thread id, MARS
                    Send(stream, {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                                  15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                Case &H10 ' LOGIN7: LOGINACK for TDS 7.4, then DONE
                    Dim w = NewToken()
                    Dim name = Encoding.Unicode.GetBytes("stub")
                    w.Write(CByte(&HAD)) : w.Write(CShort(10 + name.Length))
                    w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)}) : w.Write(name) : w.Write(15)
                    Done(w, 0, 0)
                    Send(stream, CType(w.BaseStream, MemoryStream).ToArray)
                Case &H1 ' SQL batch after its ALL_HEADERS
                    Dim skip = BitConverter.ToInt32(data, 0)
                    SyncLock db
                        Send(stream, Run(Encoding.Unicode.GetString(data, skip, data.Length - skip), db))
                    End SyncLock
                ' Any other request, such as an RPC call, gets only an empty DONE here, where SQL
                ' Server would carry it out.
                Case Else
                    Dim w = NewToken()
                    Done(w, 0, 0)
                    Send(stream, CType(w.BaseStream, MemoryStream).ToArray)
            End Select
        Loop
    End Sub

    ''' <summary>The batch's result set as COLMETADATA, ROW and DONE tokens, or its failure as an ERROR token.
    ''' A column is BIGINT when all its values are whole numbers, FLOAT when all are numbers, else NVARCHAR.</summary>
    Private Function Run(sql As String, db As SqliteConnection) As Byte()
        Dim w = NewToken()
        Try
            Using cmd As New SqliteCommand(sql, db), rdr = cmd.ExecuteReader()
                Dim rows As New List(Of Object())
                While rdr.Read
                    Dim row(rdr.FieldCount - 1) As Object
                    rdr.GetValues(row)
                    rows.Add(row)
                End While
                If rdr.FieldCount > 0 Then
                    Dim types(rdr.FieldCount - 1) As Byte
                    w.Write(CByte(&H81)) : w.Write(CShort(rdr.FieldCount))
                    For column = 0 To rdr.FieldCount - 1
                        Dim i = column
                        Dim values = rows.Select(Function(r) r(i)).Where(Function(v) Not IsDBNull(v))
                        ' Column types come from the values returned, not from declared column
                        ' types as SQL Server reports them; a column whose values are all null is
                        ' BIGINT, since All is true on an empty sequence.
                        types(i) = If(values.All(Function(v) TypeOf v Is Long), &H26,
                                      If(values.All(Function(v) TypeOf v IsNot String AndAlso IsNumeric(v)), &H6D, &HE7))
                        w.Write(0) : w.Write(CShort(1)) : w.Write(types(i))
                        If types(i) = &HE7 Then w.Write(CShort(8000)) : w.Write(New Byte() {9, 4, &HD0, 0, &H34}) Else w.Write(CByte(8))
                        BVarChar(w, rdr.GetName(i))
                    Next
                    For Each row In rows
                        w.Write(CByte(&HD1))
                        For i = 0 To row.Length - 1
                            If IsDBNull(row(i)) Then
                                If types(i) = &HE7 Then w.Write(CShort(-1)) Else w.Write(CByte(0))
                            ElseIf types(i) = &H26 Then
                                w.Write(CByte(8)) : w.Write(CLng(row(i)))
                            ElseIf types(i) = &H6D Then
                                w.Write(CByte(8)) : w.Write(CDbl(row(i)))
                            Else
                                Dim text = Encoding.Unicode.GetBytes(Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture))
                                w.Write(CShort(text.Length)) : w.Write(text)
                            End If
                        Next
                    Next
                End If
                Done(w, &H10, If(rdr.FieldCount > 0, rows.Count, rdr.RecordsAffected))
            End Using
        Catch ex As Exception
            w = NewToken()
            Dim message = Encoding.Unicode.GetBytes(ex.Message)
            w.Write(CByte(&HAA)) : w.Write(CShort(18 + message.Length))
            ' Every failure is sent with one fixed error number and severity and SQLite's message
            ' text, whereas SQL Server reports the number of the actual error.
            w.Write(50000) : w.Write(New Byte() {1, 16}) : w.Write(CShort(message.Length \ 2)) : w.Write(message)
            BVarChar(w, "stub") : BVarChar(w, "") : w.Write(1)
            Done(w, 2, 0)
        End Try
        Return CType(w.BaseStream, MemoryStream).ToArray
    End Function

    Private Function NewToken() As BinaryWriter
        Return New BinaryWriter(New MemoryStream)
    End Function

    Private Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub Done(w As BinaryWriter, status As Short, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CShort(&HC1)) : w.Write(count)
    End Sub

    ''' <summary>Sends a reply in packets of at most 4096 bytes.</summary>
    Private Sub Send(stream As Stream, payload As Byte())
        Dim offset = 0, id = 1
        Do
            Dim size = Math.Min(4088, payload.Length - offset)
            Dim last = offset + size = payload.Length
            stream.Write({4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, CByte(id And 255), 0}, 0, 8)
            stream.Write(payload, offset, size)
            offset += size : id += 1
            If last Then Return
        Loop
    End Sub

    ''' <summary>One message: the bodies of its packets up to the one marked last; Nothing when the client closed.</summary>
    Private Function Receive(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header = ReadFully(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body = ReadFully(stream, header(2) * 256 + header(3) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray
        Loop
    End Function

    Private Function ReadFully(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte, got = 0
        While got < count
            Dim n = stream.Read(buffer, got, count - got)
            If n = 0 Then Return Nothing
            got += n
        End While
        Return buffer
    End Function

End Module
