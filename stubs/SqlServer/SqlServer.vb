' A plain stand-in for SQL Server: it speaks enough TDS 7.4 to Mono's SqlClient to run the stored
' procedures that the Procedures table of a DataSet (read from an XML file) defines.
' Start it as: SqlServer.exe PORT DATAFILE
Public Class SqlServer

    Private ReadOnly data As New DataSet
    Private ReadOnly listener As TcpListener

    Public Sub New(ByVal port As Integer, ByVal dataFile As String)
        data.ReadXml(dataFile)
        listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Call New SqlServer(CInt(args(0)), args(1)).Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Listens in the background, one thread a connection.
    Public Sub Start()
        listener.Start()
        Call New Thread(Sub()
                            Do
                                Dim client As TcpClient = listener.AcceptTcpClient()
                                Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
                            Loop
                        End Sub) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim s As Stream = client.GetStream()
            Dim type As Byte
            Dim msg() As Byte = ReadMessage(s, type)
            Do Until msg Is Nothing
                Dim w As New BinaryWriter(New MemoryStream)
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION, and ENCRYPTION not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    ' Login is acknowledged without looking at the user name or password, unlike
                    ' SQL Server, which rejects bad credentials.
                    Case &H10 ' LOGIN7
                        Dim ack As New BinaryWriter(New MemoryStream)
                        ack.Write(New Byte() {1, &H74, 0, 0, 4})
                        WriteName(ack, "SqlServer")
                        ack.Write(0)
                        WriteToken(w, &HAD, ack)
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
                        WriteDone(w, 0, 0)
                    Case 1 ' SQL batch
                        Dim start As Integer = BitConverter.ToInt32(msg, 0)
                        Execute(w, Encoding.Unicode.GetString(msg, start, msg.Length - start), New List(Of Object))
                    Case 3 ' RPC: sp_executesql with the statement, the declarations, then the values
                        Dim values As New List(Of Object)
                        Dim r As New BinaryReader(New MemoryStream(msg))
                        r.ReadBytes(BitConverter.ToInt32(msg, 0) + 6)
                        Do While r.BaseStream.Position < msg.Length
                            ' Parameter names are skipped, so values bind by position, whereas SQL
                            ' Server binds them by name.
                            r.ReadBytes(r.ReadByte() * 2 + 1)
                            values.Add(ReadValue(r))
                        Loop
                        Execute(w, values(0), values.GetRange(2, values.Count - 2))
                End Select
                Send(s, CType(w.BaseStream, MemoryStream).ToArray())
                msg = ReadMessage(s, type)
            Loop
        End Using
    End Sub

    ' Reads one message, all its packets; Nothing when the client has gone.
    Private Shared Function ReadMessage(ByVal s As Stream, ByRef type As Byte) As Byte()
        Dim payload As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(s, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(s, body) Then Return Nothing
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Private Shared Function ReadFull(ByVal s As Stream, ByVal buffer() As Byte) As Boolean
        Dim done As Integer = 0
        Do While done < buffer.Length
            Dim n As Integer = s.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        Loop
        Return True
    End Function

    Private Shared Sub Send(ByVal s As Stream, ByVal payload() As Byte)
        Dim offset As Integer = 0
        Do
            Dim n As Integer = Math.Min(4000, payload.Length - offset)
            Dim last As Byte = If(offset + n = payload.Length, 1, 0)
            s.Write(New Byte() {4, last, CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, 1, 0}, 0, 8)
            s.Write(payload, offset, n)
            offset += n
        Loop Until offset = payload.Length
    End Sub

    ' A parameter's TYPE_INFO and value: nvarchar, int or bit.
    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Select Case r.ReadByte()
            Case &HE7
                r.ReadBytes(7)
                Dim length As UShort = r.ReadUInt16()
                If length = &HFFFF Then Return Nothing
                Return Encoding.Unicode.GetString(r.ReadBytes(length))
            Case &H26
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return Nothing
                    Case 1 : Return r.ReadByte()
                    Case 2 : Return r.ReadInt16()
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H68
                r.ReadByte()
                If r.ReadByte() = 0 Then Return Nothing
                Return r.ReadByte() <> 0
        End Select
        ' Any type other than nvarchar, int and bit throws here, while SQL Server accepts all of
        ' its types.
        Throw New NotSupportedException("parameter type")
    End Function

    ' Runs "EXEC name @p0, @p1, ...": the rows of the procedure's table that its filter selects.
    Private Sub Execute(ByVal w As BinaryWriter, ByVal statement As String, ByVal values As List(Of Object))
        ' Only an EXEC statement is understood: the word after the first five characters is taken
        ' as the procedure name, and anything else in the batch is ignored, while SQL Server runs
        ' any T-SQL.
        Dim name As String = statement.Trim().Substring(5).Split(" "c)(0)
        Dim procs() As DataRow = data.Tables("Procedures").Select("Name = '" & name.Replace("'", "''") & "'")
        If procs.Length = 0 Then
            Dim e As New BinaryWriter(New MemoryStream)
            e.Write(2812)
            e.Write(New Byte() {1, 16})
            Dim text As String = "Could not find stored procedure '" & name & "'."
            e.Write(CShort(text.Length))
            e.Write(Encoding.Unicode.GetBytes(text))
            WriteName(e, "SqlServer")
            WriteName(e, "")
            e.Write(1)
            WriteToken(w, &HAA, e)
            WriteDone(w, 2, 0)
            Return
        End If
        Dim literals() As Object = values.Select(Function(v) Literal(v)).ToArray()
        Dim table As DataTable = data.Tables(procs(0)("TableName"))
        ' No procedure body runs; the result is the table's rows selected by the stored filter
        ' with the values filled in as literals, then sorted.
        Dim rows() As DataRow = table.Select(String.Format(procs(0)("Filter").ToString(), literals), procs(0)("Sort").ToString())
        w.Write(CByte(&H81))
        w.Write(CShort(table.Columns.Count))
        For Each c As DataColumn In table.Columns
            w.Write(0)
            w.Write(CShort(1))
            If c.DataType Is GetType(Integer) Then
                w.Write(New Byte() {&H26, 4})
            ElseIf c.DataType Is GetType(Boolean) Then
                w.Write(New Byte() {&H68, 1})
            Else
                w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End If
            WriteName(w, c.ColumnName)
        Next
        For Each row As DataRow In rows
            w.Write(CByte(&HD1))
            For Each c As DataColumn In table.Columns
                Dim v As Object = row(c)
                If c.DataType Is GetType(Integer) Then
                    If IsDBNull(v) Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(CInt(v))
                ElseIf c.DataType Is GetType(Boolean) Then
                    If IsDBNull(v) Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CBool(v))
                ElseIf IsDBNull(v) Then
                    w.Write(&HFFFFUS)
                Else
                    Dim bytes() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))
                    w.Write(CUShort(bytes.Length))
                    w.Write(bytes)
                End If
            Next
        Next
        WriteDone(w, &H10, rows.Length)
    End Sub

    ' A value as a DataTable.Select literal.
    Private Shared Function Literal(ByVal v As Object) As String
        If v Is Nothing Then Return "NULL"
        If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub WriteName(ByVal w As BinaryWriter, ByVal name As String)
        w.Write(CByte(name.Length))
        w.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Private Shared Sub WriteToken(ByVal w As BinaryWriter, ByVal token As Byte, ByVal body As BinaryWriter)
        Dim bytes() As Byte = CType(body.BaseStream, MemoryStream).ToArray()
        w.Write(token)
        w.Write(CShort(bytes.Length))
        w.Write(bytes)
    End Sub

    Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal status As Short, ByVal count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(&HC1S)
        w.Write(count)
    End Sub

End Class
