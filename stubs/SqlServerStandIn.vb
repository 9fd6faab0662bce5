' A stand-in for Microsoft SQL Server, for machines that can't have it. It speaks enough of TDS 7.4
' on 127.0.0.1 for System.Data.SqlClient (login, SQL batches, sp_executesql with VarChar and
' NVarChar parameters) and hands each SQL text, unchanged, to SQLite, which does the real work.
' Usage: SqlServerStandIn PORT SCRIPT.sql DATABASE-FILE (the script is run into a new database file).
Module SqlServerStandIn
    Private ConnStr As String
    ' The collation sent at login: Chinese (Taiwan), LCID 0x0404, so VarChar values come in code page 950.
    Private ReadOnly Collation As Byte() = {4, 4, &HD0, 0, 0}
    Private Big5 As Encoding

    Sub Main(ByVal args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Big5 = Encoding.GetEncoding(950)
        File.Delete(args(2))
        ConnStr = "Data Source=" & args(2)
        Using conn As New SqliteConnection(ConnStr), cmd As SqliteCommand = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = File.ReadAllText(args(1))
            cmd.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using s As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte, msg As Byte() = ReadMessage(s, type)
                    Dim reply As New MemoryStream, w As New BinaryWriter(reply)
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION, and ENCRYPTION 2 (not supported)
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: any login is taken
                            w.Write(CByte(&HE3)) ' ENVCHANGE 7: the collation
                            w.Write(CShort(8))
                            w.Write(CByte(7))
                            BVarBytes(w, Collation)
                            w.Write(CByte(0))
                            Dim prog As Byte() = Encoding.Unicode.GetBytes("stand-in")
                            w.Write(CByte(&HAD)) ' LOGINACK: TDS 7.4
                            w.Write(CShort(10 + prog.Length))
                            w.Write(New Byte() {1, &H74, 0, 0, 4, prog.Length \ 2})
                            w.Write(prog)
                            w.Write(New Byte() {16, 0, 0, 0})
                            Done(w, 0, 0)
                        Case &H1 ' SQLBatch: ALL_HEADERS, then the text
                            Dim skip As Integer = BitConverter.ToInt32(msg, 0)
                            Execute(w, Encoding.Unicode.GetString(msg, skip, msg.Length - skip), New List(Of SqliteParameter))
                        Case &H3 ' RPC
                            Rpc(w, msg)
                        Case Else
                            Continue Do
                    End Select
                    Send(s, reply.ToArray)
                Loop
            Catch ex As EndOfStreamException
            End Try
        End Using
    End Sub

    Private Function ReadMessage(ByVal s As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream, head(7) As Byte
        Do
            s.ReadExactly(head)
            type = head(0)
            Dim part(head(2) * 256 + head(3) - 9) As Byte
            s.ReadExactly(part)
            body.Write(part, 0, part.Length)
        Loop Until (head(1) And 1) = 1
        Return body.ToArray
    End Function

    ''' <summary>Sends a reply (type 4) in packets of at most 4096 bytes, the last with status 1.</summary>
    Private Sub Send(ByVal s As Stream, ByVal data As Byte())
        Dim pos As Integer = 0, id As Byte = 1
        Do
            Dim n As Integer = Math.Min(4088, data.Length - pos)
            Dim last As Boolean = pos + n = data.Length
            s.Write(New Byte() {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id, 0})
            s.Write(data, pos, n)
            pos += n
            id = CByte((id + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>sp_executesql: the statement, its declarations, then the parameters bound by name.</summary>
    Private Sub Rpc(ByVal w As BinaryWriter, ByVal msg As Byte())
        Dim rd As New BinaryReader(New MemoryStream(msg))
        rd.ReadBytes(rd.ReadInt32() - 4) ' ALL_HEADERS
        rd.ReadBytes(6) ' 0xFFFF, procedure 10 (sp_executesql), option flags
        Dim sql As String = Nothing, params As New List(Of SqliteParameter)
        While rd.BaseStream.Position < msg.Length
            Dim name As String = Encoding.Unicode.GetString(rd.ReadBytes(rd.ReadByte() * 2))
            rd.ReadByte() ' status
            Dim type As Byte = rd.ReadByte() ' 0xE7 NVARCHAR or 0xA7 VARCHAR: max length, collation, value
            rd.ReadBytes(7)
            Dim len As UShort = rd.ReadUInt16()
            Dim value As Object = DBNull.Value
            If len <> &HFFFF Then value = If(type = &HE7, Encoding.Unicode, Big5).GetString(rd.ReadBytes(len))
            If sql Is Nothing Then
                sql = value
            ElseIf name <> "" Then
                params.Add(New SqliteParameter(name, value))
            End If
        End While
        Execute(w, sql, params)
    End Sub

    ''' <summary>Runs the SQL on SQLite and writes each result set, or the error.</summary>
    Private Sub Execute(ByVal w As BinaryWriter, ByVal sql As String, ByVal params As List(Of SqliteParameter))
        Try
            Using conn As New SqliteConnection(ConnStr), cmd As SqliteCommand = conn.CreateCommand()
                conn.Open()
                cmd.CommandText = sql
                cmd.Parameters.AddRange(params)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then WriteResult(w, r)
                    Loop While r.NextResult()
                    Done(w, &H10, Math.Max(r.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As SqliteException
            Dim text As Byte() = Encoding.Unicode.GetBytes(ex.Message)
            w.Write(CByte(&HAA)) ' ERROR: number, state, class, message, server, procedure, line
            w.Write(CShort(16 + text.Length))
            w.Write(50000)
            w.Write(New Byte() {1, 16})
            w.Write(CShort(text.Length \ 2))
            w.Write(text)
            w.Write(CShort(0))
            w.Write(1)
            Done(w, 2, 0)
        End Try
    End Sub

    ''' <summary>
    ''' COLMETADATA, then a ROW for each row and DONE. A column whose first value that isn't NULL is
    ''' an integer goes as INTN, a real as FLTN, all else as NVARCHAR.
    ''' </summary>
    Private Sub WriteResult(ByVal w As BinaryWriter, ByVal r As SqliteDataReader)
        Dim rows As New List(Of Object())
        While r.Read()
            Dim v(r.FieldCount - 1) As Object
            r.GetValues(v)
            rows.Add(v)
        End While
        Dim types(r.FieldCount - 1) As Type
        w.Write(CByte(&H81))
        w.Write(CShort(r.FieldCount))
        For i As Integer = 0 To r.FieldCount - 1
            Dim col As Integer = i
            types(i) = rows.Select(Function(v) v(col)).FirstOrDefault(Function(x) x IsNot DBNull.Value)?.GetType()
            w.Write(0) ' user type
            w.Write(CShort(1)) ' nullable
            If types(i) Is GetType(Long) Then
                w.Write(New Byte() {&H26, 8})
            ElseIf types(i) Is GetType(Double) Then
                w.Write(New Byte() {&H6D, 8})
            Else
                w.Write(New Byte() {&HE7, &H40, &H1F}) ' NVARCHAR(4000)
                w.Write(Collation)
            End If
            BVarBytes(w, Encoding.Unicode.GetBytes(r.GetName(i)), 2)
        Next
        For Each v As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To v.Length - 1
                If types(i) IsNot GetType(Long) AndAlso types(i) IsNot GetType(Double) Then
                    Dim text As Byte() = If(v(i) Is DBNull.Value, Nothing, Encoding.Unicode.GetBytes(v(i).ToString))
                    w.Write(If(text Is Nothing, UShort.MaxValue, CUShort(text.Length)))
                    If text IsNot Nothing Then w.Write(text)
                ElseIf v(i) Is DBNull.Value Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If types(i) Is GetType(Long) Then w.Write(CLng(v(i))) Else w.Write(CDbl(v(i)))
                End If
            Next
        Next
        Done(w, &H11, rows.Count)
    End Sub

    ''' <summary>Writes a length of one byte (in units of unitSize bytes), then the bytes.</summary>
    Private Sub BVarBytes(ByVal w As BinaryWriter, ByVal data As Byte(), Optional ByVal unitSize As Integer = 1)
        w.Write(CByte(data.Length \ unitSize))
        w.Write(data)
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal status As Short, ByVal count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CShort(&HC1))
        w.Write(count)
    End Sub
End Module
