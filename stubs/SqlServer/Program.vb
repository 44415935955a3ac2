' Stand-in for SQL Server, which cannot be had here: a small TDS server on 127.0.0.1 that speaks
' the protocol as the SqlClient of Mono speaks it (PRELOGIN without encryption, LOGIN7, SQL
' batches, RPC, transactions) and hands every statement to SQLite (Microsoft.Data.Sqlite), after
' translating the T-SQL forms that SolviRex uses (Sql.vb).
' Usage: SqlServer <port> <database file> <schema.sql>; a new database file gets the schema.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Friend Db As SqliteConnection
    Friend ReadOnly Gate As New Object

    Sub Main(ByVal args As String())
        Dim isNew = Not File.Exists(args(1))
        Db = New SqliteConnection("Data Source=" & args(1))
        Db.Open()
        Db.CreateFunction(Of Object, Object)("sqldatum", AddressOf Sql.NormalDate)
        If isNew Then Sql.LoadSchema(File.ReadAllText(args(2)))
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            ' Each connection gets its own thread, but every statement runs under Gate against the
            ' one shared SQLite connection. Sessions therefore never execute at the same time,
            ' unlike SQL Server, which runs them concurrently.
            Dim worker As New Thread(Sub() Call New Session(client).Run()) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub
End Module

''' <summary>One client connection: reads TDS messages and answers them.</summary>
Class Session
    Private Const PacketSize As Integer = 4096
    Private ReadOnly Client As TcpClient
    Private ReadOnly Stream As NetworkStream
    Private ReadOnly Output As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Output)

    Sub New(ByVal client As TcpClient)
        Me.Client = client
        Stream = client.GetStream()
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message = Receive(type)
                Select Case type
                    Case &H12 ' PRELOGIN: version 11.0, encryption not supported, no instance, no MARS
                        W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                            11, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10 ' LOGIN7: every login is accepted
                        Sql.Token(W, &HE3, {1}, BVarChar("SolviRex"), BVarChar("master"))
                        Sql.Token(W, &HE3, {7, 5}, Sql.Collation, {0})
                        ' The packet size is always 4096, whatever the client asked for in LOGIN7.
                        ' SQL Server grants the size the client requests, within its limits.
                        Sql.Token(W, &HE3, {4}, BVarChar(PacketSize.ToString()), BVarChar(PacketSize.ToString()))
                        Sql.Token(W, &HAD, {1, &H74, 0, 0, 4}, BVarChar("SQL Server stand-in"), {11, 0, 0, 0})
                        Sql.Done(W, &HFD, 0, 0, 0)
                    Case 1 ' SQL batch, after ALL_HEADERS
                        Dim start = BitConverter.ToInt32(message, 0)
                        Sql.Run(W, Encoding.Unicode.GetString(message, start, message.Length - start), Nothing, Nothing)
                    Case 3
                        Rpc(New TdsReader(message))
                    Case 14 ' transaction manager request, after ALL_HEADERS
                        Sql.Transaction(W, BitConverter.ToUInt16(message, BitConverter.ToInt32(message, 0)))
                    Case 6 ' attention
                        ' Nothing is cancelled here, because a request runs to its end before the
                        ' next message is read. This DONE with the attention flag only
                        ' acknowledges the attention.
                        Sql.Done(W, &HFD, &H20, 0, 0)
                End Select
                Send()
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
        Finally
            Sql.EndTransaction("ROLLBACK")
            Client.Close()
        End Try
    End Sub

    ''' <summary>An RPC: sp_executesql (statement, declarations, parameters) or a stored procedure by name.</summary>
    Private Sub Rpc(ByVal r As TdsReader)
        Dim nameLength = r.Word()
        Dim name = If(nameLength = &HFFFF, If(r.Word() = 10, "sp_executesql", "?"), r.Chars(nameLength))
        r.Word() ' option flags
        Dim values As New List(Of Object)
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Do While r.Position < r.Data.Length AndAlso r.Data(r.Position) < &H80
            Dim paramName = r.Chars(r.Byte())
            r.Byte() ' status
            values.Add(r.Value())
            If paramName <> "" Then params(paramName) = values(values.Count - 1)
        Loop
        Sql.Run(W, If(name = "sp_executesql", CStr(values(0)), Nothing), params, name)
    End Sub

    Private Function Receive(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            Stream.ReadExactly(header)
            type = header(0)
            ' Only the open transaction is rolled back. SQL Server's connection reset also clears
            ' the rest of the session state, such as temporary tables and SET options.
            If (header(1) And 8) <> 0 Then Sql.EndTransaction("ROLLBACK") ' a pooled connection is reset
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            Stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub Send()
        Dim data = Output.ToArray()
        Output.SetLength(0)
        Dim offset = 0
        Dim id = 1
        Do
            Dim size = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + size = data.Length
            Stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, CByte(id And 255), 0})
            Stream.Write(data, offset, size)
            offset += size
            id += 1
            If last Then Exit Do
        Loop
    End Sub

    Friend Shared Function BVarChar(ByVal text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function
End Class

''' <summary>Reads the parts of a TDS message: numbers, names and typed parameter values.</summary>
Class TdsReader
    Public ReadOnly Data As Byte()
    Public Position As Integer

    Sub New(ByVal data As Byte())
        Me.Data = data
        Position = BitConverter.ToInt32(data, 0) ' after ALL_HEADERS
    End Sub

    Function [Byte]() As Integer
        Position += 1
        Return Data(Position - 1)
    End Function

    Function Word() As Integer
        Position += 2
        Return BitConverter.ToUInt16(Data, Position - 2)
    End Function

    Function Chars(ByVal count As Integer) As String
        Position += count * 2
        Return Encoding.Unicode.GetString(Data, Position - count * 2, count * 2)
    End Function

    Private Function Take(ByVal count As Long) As Byte()
        Position += CInt(count)
        Return New ArraySegment(Of Byte)(Data, Position - CInt(count), CInt(count)).ToArray()
    End Function

    ''' <summary>A parameter's TYPE_INFO and value, as a value that SQLite takes.</summary>
    Function Value() As Object
        Dim type = [Byte]()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMEN
                [Byte]()
                Dim bytes = Take([Byte]())
                If bytes.Length = 0 Then Return DBNull.Value
                If type = &H6D Then Return If(bytes.Length = 4, BitConverter.ToSingle(bytes, 0), BitConverter.ToDouble(bytes, 0))
                If type = &H6F Then
                    Dim days = If(bytes.Length = 4, BitConverter.ToUInt16(bytes, 0), BitConverter.ToInt32(bytes, 0))
                    Dim time = If(bytes.Length = 4, BitConverter.ToUInt16(bytes, 2) * 60000.0, BitConverter.ToUInt32(bytes, 4) / 0.3)
                    Return Sql.NormalDate(New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(time))
                End If
                Select Case bytes.Length
                    Case 1 : Return CLng(bytes(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(bytes, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(bytes, 0))
                    Case Else : Return BitConverter.ToInt64(bytes, 0)
                End Select
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim max = Word()
                If type <> &HA5 AndAlso type <> &HAD Then Position += 5 ' collation
                Dim bytes As Byte() = Nothing
                If max = &HFFFF Then ' PLP: total length, then chunks up to a zero length
                    Dim total = BitConverter.ToUInt64(Data, Position)
                    Position += 8
                    If total <> ULong.MaxValue Then
                        Dim parts As New List(Of Byte)
                        Dim chunk = BitConverter.ToInt32(Data, Position)
                        Do While chunk > 0
                            Position += 4
                            parts.AddRange(Take(chunk))
                            chunk = BitConverter.ToInt32(Data, Position)
                        Loop
                        Position += 4
                        bytes = parts.ToArray()
                    End If
                Else
                    Dim length = Word()
                    If length <> &HFFFF Then bytes = Take(length)
                End If
                If bytes Is Nothing Then Return DBNull.Value
                If type = &HE7 OrElse type = &HEF Then Return Encoding.Unicode.GetString(bytes)
                If type = &HA7 OrElse type = &HAF Then Return Encoding.Latin1.GetString(bytes)
                Return bytes
        End Select
        ' Parameter types not listed above fail here with NotSupportedException, which ends the
        ' session and closes the connection. These include DECIMAL, UNIQUEIDENTIFIER and
        ' DATETIME2, all of which SQL Server accepts.
        Throw New NotSupportedException("TDS type " & type)
    End Function
End Class
