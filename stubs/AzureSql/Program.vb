' Stand-in for the Azure SQL database server (azure-db.example), for this machine only: not SQL Server.
' It listens on 127.0.0.1:1433, speaks the part of TDS that System.Data.SqlClient uses (PRELOGIN, the TLS
' handshake carried in PRELOGIN packets, LOGIN7, SQL batches, transaction manager requests) and hands the
' SQL to SQLite, with one SQLite connection for each client connection.
' Arguments: database file, schema run when that file is new, certificate (PEM), its key (PEM).
Module AzureSql
    Private sDbFile As String
    Private oCert As X509Certificate2
    Private lLastTransaction As Long

    Sub Main(args As String())
        Dim bNew As Boolean = Not File.Exists(args(0))
        sDbFile = args(0)
        If bNew Then
            Using db = OpenDb(), cmd = db.CreateCommand()
                cmd.CommandText = File.ReadAllText(args(1))
                cmd.ExecuteNonQuery()
            End Using
        End If
        oCert = X509Certificate2.CreateFromPemFile(args(2), args(3))

        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:1433, database " & sDbFile)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.Start()
        Loop
    End Sub

    Private Function OpenDb() As SqliteConnection
        Dim db As New SqliteConnection("Data Source=" & sDbFile & ";Pooling=False")
        db.Open()
        ' SQLite takes if() for iif(); T-SQL has no such function
        db.CreateFunction(Of Object, Object, Object, Object)("if", Function(a, b, c)
                                                                      Throw New InvalidOperationException("Incorrect syntax near the keyword 'IF'.")
                                                                  End Function)
        Return db
    End Function

    Private Sub Serve(client As TcpClient)
        Try
            Using net = client.GetStream(), db = OpenDb()
                Dim type As Byte, descriptor(7) As Byte
                Dim wrap As New PreloginStream(net)
                ReadMessage(net, type)
                ' PRELOGIN answer: VERSION 12.0, ENCRYPTION on
                Send(net, 4, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 12, 0, 0, 0, 0, 0, 1})
                Using tls As New SslStream(wrap)
                    tls.AuthenticateAsServer(oCert, False, SslProtocols.Tls12, False)
                    wrap.Wrapping = False
                    Do
                        Dim data = ReadMessage(tls, type)
                        Dim reply As New MemoryStream, w As New BinaryWriter(reply)
                        ' Other message types, such as the RPC requests SqlClient sends for
                        ' parameterized commands, get an empty reply, whereas SQL Server runs
                        ' them.
                        Select Case type
                            Case &H10
                                ' LOGIN7 is not read, so any user, password and database are
                                ' accepted, and no ENVCHANGE tokens follow the acknowledgement;
                                ' SQL Server checks the login and reports database, collation and
                                ' packet size.
                                LoginAck(w)
                            Case 1
                                Dim skip = BitConverter.ToInt32(data, 0)
                                Dim count = Execute(db, Encoding.Unicode.GetString(data, skip, data.Length - skip), w)
                                Done(w, If(count = -2, 2, If(count < 0, 0, &H10)), Math.Max(count, 0))
                            Case &HE
                                RunTransaction(db, data, descriptor, w)
                            Case 6
                                Done(w, &H20, 0)
                        End Select
                        Send(tls, 4, reply.ToArray())
                    Loop
                End Using
            End Using
        Catch ex As EndOfStreamException
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try
    End Sub

    ' One TDS message: the payloads of its packets, up to the one marked end of message.
    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream, head(7) As Byte
        Do
            s.ReadExactly(head, 0, 8)
            type = head(0)
            Dim body(head(2) * 256 + head(3) - 9) As Byte
            s.ReadExactly(body, 0, body.Length)
            message.Write(body, 0, body.Length)
        Loop Until (head(1) And 1) = 1
        Return message.ToArray()
    End Function

    ' A TDS message, in packets of at most 4096 bytes.
    Sub Send(s As Stream, type As Byte, data As Byte())
        Dim pos = 0
        Do
            Dim n = Math.Min(4088, data.Length - pos), size = n + 8
            s.Write(New Byte() {type, CByte(If(pos + n = data.Length, 1, 0)), CByte(size >> 8), CByte(size And 255), 0, 0, 1, 0}, 0, 8)
            s.Write(data, pos, n)
            pos += n
        Loop While pos < data.Length
        s.Flush()
    End Sub

    Private Sub LoginAck(w As BinaryWriter)
        Dim name = Encoding.Unicode.GetBytes("AzureSql")
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + name.Length))
        ' SQL interface, TDS 7.4, program name, program version 12.0
        w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)}) : w.Write(name) : w.Write(New Byte() {12, 0, 0, 0})
        Done(w, 0, 0)
    End Sub

    Private Sub Done(w As BinaryWriter, status As Integer, count As Long, Optional command As Integer = 0)
        w.Write(CByte(&HFD)) : w.Write(CUShort(status)) : w.Write(CUShort(command)) : w.Write(count)
    End Sub

    ' Runs SQL on SQLite and writes its result sets; gives the rows changed (-1 for none), or -2 after writing the error.
    Private Function Execute(db As SqliteConnection, sql As String, w As BinaryWriter) As Integer
        Try
            Using cmd = db.CreateCommand()
                cmd.CommandText = sql
                Using r = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then WriteResult(w, r)
                    Loop While r.NextResult()
                    Return r.RecordsAffected
                End Using
            End Using
        Catch ex As Exception
            w.BaseStream.SetLength(0)
            Dim text = Encoding.Unicode.GetBytes(ex.Message), server = Encoding.Unicode.GetBytes("azure-db.example")
            ' ERROR: number, state, class 16, message, server, procedure, line
            w.Write(CByte(&HAA)) : w.Write(CUShort(14 + text.Length + server.Length))
            ' Every failure goes out as error 50000, state 1, with SQLite's message, whereas SQL
            ' Server sends its own number and text, such as 208 for an invalid object name.
            w.Write(50000) : w.Write(New Byte() {1, 16}) : w.Write(CUShort(text.Length \ 2)) : w.Write(text)
            w.Write(CByte(server.Length \ 2)) : w.Write(server) : w.Write(CByte(0)) : w.Write(1)
            Return -2
        End Try
    End Function

    ' A result set: each column typed from its values (integer, real, else text), then the rows.
    Private Sub WriteResult(w As BinaryWriter, r As SqliteDataReader)
        Dim rows As New List(Of Object())
        While r.Read()
            Dim row(r.FieldCount - 1) As Object
            r.GetValues(row)
            rows.Add(row)
        End While
        Dim kinds(r.FieldCount - 1) As Byte
        w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
        For i = 0 To r.FieldCount - 1
            Dim column = i
            ' Column types come from the values read, not from a schema as in SQL Server: a column
            ' of only nulls or no rows goes out as NVARCHAR, and mixed integers and reals go out
            ' as FLTN.
            Dim values = rows.Select(Function(x) x(column)).Where(Function(v) v IsNot DBNull.Value).ToList()
            kinds(i) = &HE7 ' NVARCHAR
            If values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long) Then
                kinds(i) = &H26 ' INTN
            ElseIf values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                kinds(i) = &H6D ' FLTN
            End If
            ' user type, flags (nullable), type, then length 8, or 8000 bytes and a collation
            w.Write(0) : w.Write(CUShort(1)) : w.Write(kinds(i))
            If kinds(i) = &HE7 Then w.Write(New Byte() {&H40, &H1F, 9, 4, &HD0, 0, &H34}) Else w.Write(CByte(8))
            Dim name = Encoding.Unicode.GetBytes(r.GetName(i))
            w.Write(CByte(name.Length \ 2)) : w.Write(name)
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                If kinds(i) = &HE7 Then
                    If row(i) Is DBNull.Value Then
                        w.Write(UShort.MaxValue)
                    Else
                        Dim text = Encoding.Unicode.GetBytes(Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture))
                        w.Write(CUShort(text.Length)) : w.Write(text)
                    End If
                ElseIf row(i) Is DBNull.Value Then
                    w.Write(CByte(0))
                ElseIf kinds(i) = &H26 Then
                    w.Write(CByte(8)) : w.Write(CLng(row(i)))
                Else
                    w.Write(CByte(8)) : w.Write(CDbl(row(i)))
                End If
            Next
        Next
        Done(w, &H11, rows.Count, &HC1)
    End Sub

    ' A transaction manager request: 5 begins, 7 commits, 8 rolls back, each answered with its ENVCHANGE.
    Private Sub RunTransaction(db As SqliteConnection, data As Byte(), ByRef descriptor As Byte(), w As BinaryWriter)
        ' Any request but 5 and 7, such as a save point, rolls back, and a begin request's
        ' isolation level is ignored, unlike SQL Server.
        Dim request = BitConverter.ToUInt16(data, BitConverter.ToInt32(data, 0))
        If Execute(db, If(request = 5, "BEGIN", If(request = 7, "COMMIT", "ROLLBACK")), w) = -2 Then
            Done(w, 2, 0)
            Return
        End If
        w.Write(CByte(&HE3)) : w.Write(CUShort(11)) : w.Write(CByte(If(request = 5, 8, If(request = 7, 9, 10))))
        If request = 5 Then
            descriptor = BitConverter.GetBytes(Interlocked.Increment(lLastTransaction))
            w.Write(CByte(8)) : w.Write(descriptor) : w.Write(CByte(0))
        Else
            w.Write(CByte(0)) : w.Write(CByte(8)) : w.Write(descriptor)
        End If
        Done(w, 0, 0)
    End Sub
End Module

' Carries the TLS handshake inside PRELOGIN packets, as SqlClient does; once Wrapping is off, TLS runs bare.
Class PreloginStream
    Inherits Stream
    Private ReadOnly oInner As Stream
    Private iLeft As Integer
    Public Wrapping As Boolean = True

    Public Sub New(inner As Stream)
        oInner = inner
    End Sub

    Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
        If Not Wrapping Then Return oInner.Read(buffer, offset, count)
        If iLeft = 0 Then
            Dim head(7) As Byte
            oInner.ReadExactly(head, 0, 8)
            iLeft = head(2) * 256 + head(3) - 8
        End If
        Dim n = oInner.Read(buffer, offset, Math.Min(count, iLeft))
        iLeft -= n
        Return n
    End Function

    Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
        If Wrapping Then
            AzureSql.Send(oInner, &H12, buffer.Skip(offset).Take(count).ToArray())
        Else
            oInner.Write(buffer, offset, count)
        End If
    End Sub

    Public Overrides Sub Flush()
        oInner.Flush()
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean = True
    Public Overrides ReadOnly Property CanWrite As Boolean = True
    Public Overrides ReadOnly Property CanSeek As Boolean = False

    Public Overrides ReadOnly Property Length As Long
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Throw New NotSupportedException()
        End Get
        Set(value As Long)
            Throw New NotSupportedException()
        End Set
    End Property

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException()
    End Sub
End Class
