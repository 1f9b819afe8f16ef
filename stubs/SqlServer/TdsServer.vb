' Stand-in for a SQL Server, which no registry serves here. It listens on 127.0.0.1 at the port that
' SqlServerConString names in the Web.config given as its argument, and speaks just the TDS 7.4 that
' Mono's SqlClient sends for MovieSqlServer and DirectorSqlServer: the pre-login (answering that
' encryption is not supported), the login, SQL batches and sp_executesql calls with string
' parameters. It runs each statement on the PostgreSQL database of OracleConString through Npgsql
' and sends back the columns (integers and strings), the rows and the row counts.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Npgsql
Imports NpgsqlTypes

Module TdsServer

    Private pgConString As String

    Sub Main(ByVal args() As String)
        Dim config As New XmlDocument()
        config.Load(args(0))
        pgConString = config.SelectSingleNode("//appSettings/add[@key='OracleConString']/@value").Value
        Dim dataSource As String = New SqlConnectionStringBuilder(config.SelectSingleNode("//appSettings/add[@key='SqlServerConString']/@value").Value).DataSource

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(dataSource.Split(","c)(1)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ' One PostgreSQL connection for each client connection, opened at the login.
    Private Sub Serve(ByVal client As TcpClient)
        Using stream As NetworkStream = client.GetStream(), db As New NpgsqlConnection(pgConString)
            Dim packetType As Byte
            Dim message As Byte() = Nothing
            Do While ReadMessage(stream, packetType, message)
                Select Case packetType
                    Case &H12 ' PRELOGIN: version 15.0.2000, encryption not supported
                        Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    Case &H10 ' LOGIN7: any login is taken
                        db.Open()
                        Send(stream, LoginAnswer())
                    Case &H1, &H3 ' SQL batch, RPC
                        Send(stream, Execute(db, packetType, message))
                End Select
            Loop
        End Using
    End Sub

    ' A message is one packet or more, the last one with the end-of-message bit in its status.
    Private Function ReadMessage(ByVal stream As Stream, ByRef packetType As Byte, ByRef message As Byte()) As Boolean
        Dim buffer As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return False
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, body) Then Return False
            buffer.Write(body, 0, body.Length)
            packetType = header(0)
        Loop Until (header(1) And 1) = 1
        message = buffer.ToArray()
        Return True
    End Function

    Private Function ReadFully(ByVal stream As Stream, ByVal data As Byte()) As Boolean
        Dim done As Integer = 0
        Do While done < data.Length
            Dim count As Integer = stream.Read(data, done, data.Length - done)
            If count = 0 Then Return False
            done += count
        Loop
        Return True
    End Function

    ' Sends a message as tabular-result packets of at most the 4096 bytes set at the login.
    Private Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, CByte(packetId And 255), 0}, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            packetId += 1
            If last Then Exit Sub
        Loop
    End Sub

    Private Function LoginAnswer() As Byte()
        Dim tokens As New MemoryStream()
        Dim w As New BinaryWriter(tokens)
        Dim program As String = "stand-in"
        ' LOGINACK: T-SQL, TDS 7.4, program name and version
        w.Write(CByte(&HAD))
        w.Write(CShort(10 + program.Length * 2))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarchar(w, program)
        w.Write(New Byte() {15, 0, 0, 0})
        ' ENVCHANGE: packet size 4096
        w.Write(CByte(&HE3))
        w.Write(CShort(19))
        w.Write(CByte(4))
        WriteBVarchar(w, "4096")
        WriteBVarchar(w, "4096")
        ' ENVCHANGE: the collation that the client puts on its string parameters
        w.Write(CByte(&HE3))
        w.Write(CShort(8))
        w.Write(New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0})
        WriteDone(w, &HFD, 0, 0)
        Return tokens.ToArray()
    End Function

    ' A batch holds the SQL text; an RPC holds sp_executesql's statement, its declarations and the
    ' values, each after its name and status. Both begin with ALL_HEADERS, which is skipped.
    Private Function Execute(ByVal db As NpgsqlConnection, ByVal packetType As Byte, ByVal message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim command As New NpgsqlCommand("", db)
        Dim done As Byte = &HFD
        If packetType = &H1 Then
            command.CommandText = Encoding.Unicode.GetString(r.ReadBytes(message.Length))
        Else
            done = &HFF
            Dim procedureNameLength As Integer = r.ReadUInt16()
            r.ReadBytes(If(procedureNameLength = &HFFFF, 2, procedureNameLength * 2) + 2)
            Dim index As Integer = 0
            Do While r.BaseStream.Position < message.Length
                Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                Dim value As Object = ReadString(r)
                If index = 0 Then
                    command.CommandText = CStr(value)
                ElseIf index > 1 Then
                    command.Parameters.Add(New NpgsqlParameter(name, NpgsqlDbType.Unknown) With {.Value = value})
                End If
                index += 1
            Loop
        End If

        Dim tokens As New MemoryStream()
        Dim w As New BinaryWriter(tokens)
        Try
            WriteResult(w, command, done)
        Catch ex As Exception
            tokens = New MemoryStream()
            w = New BinaryWriter(tokens)
            ' ERROR: number 50000, state 1, class 16, the message, no server or procedure name
            w.Write(CByte(&HAA))
            w.Write(CShort(14 + ex.Message.Length * 2))
            w.Write(50000)
            w.Write(New Byte() {1, 16})
            w.Write(CShort(ex.Message.Length))
            w.Write(Encoding.Unicode.GetBytes(ex.Message))
            w.Write(New Byte() {0, 0})
            w.Write(0)
            WriteDone(w, done, 2, 0)
        End Try
        If packetType = &H3 Then WriteDone(w, &HFE, 0, 0)
        Return tokens.ToArray()
    End Function

    ' NVARCHAR or NCHAR: the maximum length, the collation, then the length and the UCS-2 text, or
    ' a length of FFFF for NULL.
    Private Function ReadString(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        If type <> &HE7 AndAlso type <> &HEF Then Throw New NotSupportedException("parameter type " & type)
        r.ReadBytes(7)
        Dim length As Integer = r.ReadUInt16()
        If length = &HFFFF Then Return DBNull.Value
        Return Encoding.Unicode.GetString(r.ReadBytes(length))
    End Function

    ' COLMETADATA and ROW tokens where the statement gives columns, then DONE with the row count.
    Private Sub WriteResult(ByVal w As BinaryWriter, ByVal command As NpgsqlCommand, ByVal done As Byte)
        Using reader As NpgsqlDataReader = command.ExecuteReader()
            Dim count As Long = 0
            If reader.FieldCount > 0 Then
                ' integers go as INTN of 4 or 8 bytes, everything else as NVARCHAR(4000)
                Dim sizes(reader.FieldCount - 1) As Integer
                w.Write(CByte(&H81))
                w.Write(CShort(reader.FieldCount))
                For i As Integer = 0 To reader.FieldCount - 1
                    Dim fieldType As Type = reader.GetFieldType(i)
                    sizes(i) = If(fieldType Is GetType(Long), 8, If(fieldType Is GetType(Integer) OrElse fieldType Is GetType(Short), 4, 0))
                    w.Write(0)
                    w.Write(CShort(1))
                    If sizes(i) > 0 Then
                        w.Write(New Byte() {&H26, CByte(sizes(i))})
                    Else
                        w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                    End If
                    WriteBVarchar(w, reader.GetName(i))
                Next
                Do While reader.Read()
                    w.Write(CByte(&HD1))
                    For i As Integer = 0 To reader.FieldCount - 1
                        If reader.IsDBNull(i) Then
                            If sizes(i) > 0 Then w.Write(CByte(0)) Else w.Write(CUShort(&HFFFF))
                        ElseIf sizes(i) = 8 Then
                            w.Write(CByte(8))
                            w.Write(Convert.ToInt64(reader.GetValue(i)))
                        ElseIf sizes(i) = 4 Then
                            w.Write(CByte(4))
                            w.Write(Convert.ToInt32(reader.GetValue(i)))
                        Else
                            Dim text As Byte() = Encoding.Unicode.GetBytes(reader.GetValue(i).ToString())
                            w.Write(CUShort(text.Length))
                            w.Write(text)
                        End If
                    Next
                    count += 1
                Loop
            Else
                reader.Close()
                count = reader.RecordsAffected
            End If
            WriteDone(w, done, &H10, count)
        End Using
    End Sub

    ' DONE, DONEPROC or DONEINPROC: the status, the current command and the row count.
    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Short, ByVal count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CShort(0))
        w.Write(count)
    End Sub

    Private Sub WriteBVarchar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

End Module
