' Stand-in for the SQL Server at db.example:1433 (database SmsGateway). It speaks enough TDS 7.4 for
' Mono's SqlClient (prelogin, login, SQL batches, sp_executesql calls, result sets and errors) and hands
' each statement with its parameters on to SQLite, creating the tables from src/App_Data/SmsGateway.sql.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Public Class SqlServerStub
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly Connection As String

    Public Sub New(database As String, schema As String)
        Dim create = Not File.Exists(database)
        Connection = "Data Source=" & database
        If create Then
            Using db As New SqliteConnection(Connection), command = db.CreateCommand()
                db.Open()
                command.CommandText = File.ReadAllText(schema)
                command.ExecuteNonQuery()
            End Using
        End If
    End Sub

    Public Async Function Run() As Task
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client = Await listener.AcceptTcpClientAsync()
            Dim session = Task.Run(Sub() Serve(client))
        Loop
    End Function

    ' One connection: each request message gets one reply message.
    Private Sub Serve(client As TcpClient)
        Using stream = client.GetStream(), db As New SqliteConnection(Connection)
            db.Open()
            Try
                Do
                    Dim type As Byte, message = Receive(stream, type)
                    Dim reply As New MemoryStream(), w As New BinaryWriter(reply)
                    Select Case type
                        Case &H12 : w.Write(New Byte() {1, 0, 6, 0, 1, &HFF, 2}) ' PRELOGIN: encryption not supported
                        Case &H10 : Login(w)
                        Case 1, 3 : Execute(db, type, message, w)
                        ' Other packet types, such as an attention (cancel) request, get no reply
                        ' at all, whereas SQL Server answers an attention with a DONE token.
                        Case Else : Continue Do
                    End Select
                    Send(stream, reply.ToArray())
                Loop
            Catch ex As IOException ' the client closed the connection
            End Try
        End Using
    End Sub

    Private Shared Function Receive(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream(), header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Sub Send(stream As Stream, data As Byte())
        Dim id = 1
        For offset = 0 To data.Length - 1 Step 4088
            Dim size = Math.Min(4088, data.Length - offset)
            stream.Write(New Byte() {4, If(offset + size = data.Length, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, id And 255, 0})
            stream.Write(data, offset, size)
            id += 1
        Next
    End Sub

    Private Shared Sub Login(w As BinaryWriter)
        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0)) ' ENVCHANGE: SQL collation
        Dim name = Encoding.Unicode.GetBytes("SmsGateway")
        w.Write(CByte(&HAD)) : w.Write(CShort(10 + name.Length))
        w.Write(New Byte() {1, &H74, 0, 0, 4, name.Length \ 2}) : w.Write(name) : w.Write(New Byte() {1, 0, 0, 0})
        Done(w, 0, 0)
    End Sub

    Private Shared Sub Done(w As BinaryWriter, status As Short, rows As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(0S) : w.Write(rows)
    End Sub

    ' A SQL batch (1) or an sp_executesql call (3): statement, declaration, then the named parameters.
    Private Shared Sub Execute(db As SqliteConnection, type As Byte, message As Byte(), w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(message)), command = db.CreateCommand()
        r.BaseStream.Position = r.ReadInt32() ' ALL_HEADERS
        If type = 1 Then
            command.CommandText = Encoding.Unicode.GetString(r.ReadBytes(message.Length))
        Else
            r.ReadBytes(6)
            Dim index = 0
            While r.BaseStream.Position < message.Length
                Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadBytes(2) ' status, NVARCHAR
                Dim value = ReadString(r)
                If index = 0 Then command.CommandText = value
                If index > 1 Then command.Parameters.AddWithValue(name, If(value, CObj(DBNull.Value)))
                index += 1
            End While
        End If
        Try
            ' The statement runs as SQLite SQL, so T-SQL that SQLite does not accept ends in the
            ' error reply below instead of running as it would on SQL Server.
            Using reader = command.ExecuteReader()
                Dim rows = 0L
                If reader.FieldCount > 0 Then
                    w.Write(CByte(&H81)) : w.Write(CShort(reader.FieldCount))
                    For i = 0 To reader.FieldCount - 1
                        ' Every column is described as NVARCHAR with an 8000-byte maximum, and
                        ' every value is sent as its text, whereas SQL Server sends each column's
                        ' own type.
                        w.Write(0) : w.Write(1S) : w.Write(CByte(&HE7)) : w.Write(8000S) : w.Write(Collation)
                        w.Write(CByte(reader.GetName(i).Length)) : w.Write(Encoding.Unicode.GetBytes(reader.GetName(i)))
                    Next
                    While reader.Read()
                        w.Write(CByte(&HD1)) : rows += 1
                        For i = 0 To reader.FieldCount - 1
                            If reader.IsDBNull(i) Then w.Write(-1S) : Continue For
                            Dim bytes = Encoding.Unicode.GetBytes(reader.GetValue(i).ToString())
                            w.Write(CShort(bytes.Length)) : w.Write(bytes)
                        Next
                    End While
                Else
                    rows = reader.RecordsAffected
                End If
                Done(w, &H10, rows)
            End Using
        Catch ex As Exception
            Dim text = Encoding.Unicode.GetBytes(ex.Message), server = Encoding.Unicode.GetBytes("db.example")
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + text.Length + server.Length))
            ' Every failure becomes error 50000, state 1, class 16, carrying SQLite's message,
            ' whereas SQL Server gives each error its own number.
            w.Write(50000) : w.Write(New Byte() {1, 16}) : w.Write(CShort(text.Length \ 2)) : w.Write(text)
            w.Write(CByte(server.Length \ 2)) : w.Write(server) : w.Write(CByte(0)) : w.Write(1)
            Done(w, 2, 0)
        End Try
    End Sub

    Private Shared Function ReadString(r As BinaryReader) As String
        Dim max = r.ReadUInt16()
        r.ReadBytes(5) ' collation
        If max <> &HFFFF Then
            Dim size = r.ReadUInt16()
            Return If(size = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(size)))
        End If
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim text As New MemoryStream()
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Return Encoding.Unicode.GetString(text.ToArray())
            text.Write(r.ReadBytes(chunk))
        Loop
    End Function
End Class
