' Stand-in for Microsoft SQL Server, for the database jobs. It speaks the part of TDS 7.4 that Mono's
' managed SqlClient sends (PRELOGIN with encryption not supported, LOGIN7, SQL batch, RPC
' sp_executesql with string parameters) and hands the SQL to SQLite: one file DATAFOLDER/<catalog>.db
' per Initial Catalog. Results go back as NVARCHAR(MAX) columns.
' Usage: mono SqlServer.exe PORT USER PASSWORD DATAFOLDER   (listens on 127.0.0.1,PORT)
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' Accepts TCP clients on the loopback port forever and serves each one on its own background
''' thread. Each thread loops: ReadMessage joins packets into one message, a Select on the message
''' type writes the reply tokens into a memory buffer, and Send cuts that buffer into packets. Login
''' checks the credentials and opens one SQLite connection per client. That connection is kept in
''' Serve's local db and handed to every later batch and RPC, and a failed login closes the client
''' after its error reply. On any failure Run truncates the reply buffer back to where it started,
''' so the client gets only the error and its DONE token.
''' </summary>
Module SqlServer
    Dim User, Password, DataFolder As String
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS

    Sub Main(args As String())
        If args.Length <> 4 Then
            Console.Error.WriteLine("usage: SqlServer.exe PORT USER PASSWORD DATAFOLDER")
            Environment.Exit(2)
        End If
        User = args(1) : Password = args(2) : DataFolder = args(3)
        Directory.CreateDirectory(DataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SqlServer stand-in listening on 127.0.0.1," & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ' One client: read a message, answer it, until the client goes.
    Sub Serve(client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Try
            Dim s = client.GetStream()
            Do
                Dim type As Byte
                Dim m = ReadMessage(s, type)
                If m Is Nothing Then Exit Do
                Dim w As New BinaryWriter(New MemoryStream)
                Select Case type
                    Case &H12 ' PRELOGIN: version 16.0, encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    Case &H10 : db = Login(m, w)
                    Case &H1 ' SQL batch: ALL_HEADERS (their total length first), then the text
                        Run(db, Encoding.Unicode.GetString(m, BitConverter.ToInt32(m, 0), m.Length - BitConverter.ToInt32(m, 0)), New Dictionary(Of String, Object), w, &HFD)
                    Case &H3 : Rpc(db, m, w)
                    Case &H6 : Done(w, &HFD, &H20, 0, 0) ' attention
                End Select
                Send(s, CType(w.BaseStream, MemoryStream).ToArray())
                If type = &H10 AndAlso db Is Nothing Then Exit Do
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer: " & ex.Message)
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ' A message is one or more packets (8-byte header), the last with status bit 1 (end of message).
    Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim m As New MemoryStream
        Do
            Dim h = ReadBytes(s, 8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            Dim body = ReadBytes(s, h(2) * 256 + h(3) - 8)
            If body Is Nothing Then Return Nothing
            m.Write(body, 0, body.Length)
            If (h(1) And 1) = 1 Then Return m.ToArray()
        Loop
    End Function

    Function ReadBytes(s As Stream, n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = s.Read(b, got, n - got)
            If k = 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    ' The answer goes back as tabular-result packets of at most 4096 bytes (the packet size it announces).
    Sub Send(s As Stream, data As Byte())
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(4088, data.Length - pos)
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = If(pos + n = data.Length, 1, 0) : p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And 255) : p(6) = CByte(id And 255)
            Array.Copy(data, pos, p, 8, n)
            s.Write(p, 0, p.Length)
            pos += n : id += 1
        Loop Until pos = data.Length
    End Sub

    ' LOGIN7: fields are (offset, length in characters) pairs; the password is obfuscated (nibbles swapped, xor A5).
    Function Login(m As Byte(), w As BinaryWriter) As SqliteConnection
        Dim field = Function(at As Integer) Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, at), 2 * BitConverter.ToUInt16(m, at + 2))
        Dim p = BitConverter.ToUInt16(m, 44), pw(2 * BitConverter.ToUInt16(m, 46) - 1) As Byte
        For i = 0 To pw.Length - 1
            Dim b = m(p + i) Xor &HA5
            pw(i) = CByte(((b << 4) Or (b >> 4)) And 255)
        Next
        Dim name = field(40), catalog = field(68)
        If name <> User OrElse Encoding.Unicode.GetString(pw) <> Password Then
            SqlError(w, 18456, 14, "Login failed for user '" & name & "'.")
            Done(w, &HFD, 2, 0, 0)
            Return Nothing
        End If
        If catalog = "" Then catalog = "master"
        Dim db As New SqliteConnection("Data Source=" & Path.Combine(DataFolder, Path.GetFileName(catalog) & ".db"))
        Try
            db.Open()
        Catch ex As Exception
            SqlError(w, 4060, 11, "Cannot open database """ & catalog & """ requested by the login. " & ex.Message)
            Done(w, &HFD, 2, 0, 0)
            Return Nothing
        End Try
        EnvChange(w, 1, catalog, "master")
        Dim t = Body() : t.Write(CByte(7)) : t.Write(CByte(5)) : t.Write(Collation) : t.Write(CByte(0)) : Token(w, &HE3, t)
        EnvChange(w, 4, "4096", "4096")
        t = Body() : t.Write(CByte(1)) : t.Write(New Byte() {&H74, 0, 0, 4}) : BVarChar(t, "Microsoft SQL Server") : t.Write(New Byte() {16, 0, 0, 1}) : Token(w, &HAD, t)
        Done(w, &HFD, 0, 0, 0)
        Return db
    End Function

    ' RPC: after the headers, the procedure (by id, or by name), flags, then the parameters:
    ' sp_executesql's are the statement, the declarations, then the values by name.
    Sub Rpc(db As SqliteConnection, m As Byte(), w As BinaryWriter)
        Dim p = BitConverter.ToInt32(m, 0), n = CInt(BitConverter.ToUInt16(m, p))
        Dim proc = If(n = &HFFFF, CStr(BitConverter.ToUInt16(m, p + 2)), Encoding.Unicode.GetString(m, p + 2, 2 * n))
        p += If(n = &HFFFF, 4, 2 + 2 * n) + 2
        ' Any procedure other than sp_executesql (by id 10 or by name) is answered with error
        ' 2812, unlike SQL Server, which runs any stored procedure that exists.
        If proc <> "10" AndAlso Not proc.ToLower().EndsWith("sp_executesql") Then
            SqlError(w, 2812, 16, "Could not find stored procedure '" & proc & "'.")
            Done(w, &HFE, 2, 0, 0)
            Return
        End If
        Dim sql As String = Nothing, args As New Dictionary(Of String, Object)
        Try
            Dim i = 0
            While p < m.Length
                Dim name = Encoding.Unicode.GetString(m, p + 1, 2 * m(p))
                p += 2 + 2 * m(p) ' name and status flags
                Dim value = ReadValue(m, p)
                If i = 0 Then sql = CStr(value) Else If i > 1 Then args(name) = value
                i += 1
            End While
        Catch ex As Exception
            SqlError(w, 8016, 16, "Bad RPC parameters: " & ex.Message)
            Done(w, &HFE, 2, 0, 0)
            Return
        End Try
        Run(db, sql, args, w, &HFE)
    End Sub

    ' A parameter's TYPE_INFO and value: the string types only.
    Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim type = m(p), n As Integer
        Select Case type
            Case &HE7, &HA7 ' NVARCHAR, VARCHAR: max length, collation, value (PLP when the max length is FFFF)
                Dim max = BitConverter.ToUInt16(m, p + 1)
                p += 8
                If max = &HFFFF Then Return ReadPlp(m, p, type)
                n = BitConverter.ToUInt16(m, p) : p += 2
                If n = &HFFFF Then Return DBNull.Value
            Case &H63, &H23 ' NTEXT, TEXT: 4-byte max length, collation, 4-byte length, value
                n = BitConverter.ToInt32(m, p + 10) : p += 14
                If n = -1 Then Return DBNull.Value
            Case Else
                ' A parameter of any type other than these four string types fails the whole call
                ' here, whereas SQL Server also accepts numeric, date and binary parameters.
                Throw New NotSupportedException("parameter type 0x" & Hex(type) & " (only strings are supported)")
        End Select
        p += n
        Return Decode(m, p - n, n, type)
    End Function

    Function ReadPlp(m As Byte(), ByRef p As Integer, type As Byte) As Object
        Dim total = BitConverter.ToInt64(m, p), b As New MemoryStream
        p += 8
        If total = -1 Then Return DBNull.Value
        Do
            Dim n = BitConverter.ToInt32(m, p)
            p += 4
            If n = 0 Then Return Decode(b.ToArray(), 0, CInt(b.Length), type)
            b.Write(m, p, n) : p += n
        Loop
    End Function

    Function Decode(m As Byte(), at As Integer, n As Integer, type As Byte) As String
        Return If(type = &HE7 OrElse type = &H63, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(m, at, n)
    End Function

    ' Runs the SQL in SQLite: rows as COLMETADATA/ROW/DONE with NVARCHAR(MAX) columns, else DONE with the count.
    Sub Run(db As SqliteConnection, sql As String, args As Dictionary(Of String, Object), w As BinaryWriter, doneToken As Byte)
        Dim start = w.BaseStream.Position
        Try
            Using c As New SqliteCommand(sql, db)
                For Each a In args
                    c.Parameters.AddWithValue(a.Key, a.Value)
                Next
                Dim r = c.ExecuteReader(), rows = 0, query = r.FieldCount > 0
                If query Then
                    w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
                    For i = 0 To r.FieldCount - 1
                        w.Write(0) : w.Write(CUShort(1)) : w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Collation) ' user type, nullable, NVARCHAR(MAX)
                        BVarChar(w, r.GetName(i))
                    Next
                    While r.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To r.FieldCount - 1
                            WritePlp(w, If(r.IsDBNull(i), Nothing, Convert.ToString(r.GetValue(i), CultureInfo.InvariantCulture)))
                        Next
                        rows += 1
                    End While
                End If
                r.Close()
                Done(w, doneToken, &H10, If(query, &HC1, 0), If(query, rows, r.RecordsAffected))
            End Using
        Catch ex As Exception
            w.BaseStream.SetLength(start)
            ' Every SQLite failure is reported as error 50000 with SQLite's own message, unlike
            ' SQL Server, which gives each kind of error its own number.
            SqlError(w, 50000, 16, ex.Message)
            Done(w, doneToken, 2, 0, 0)
        End Try
    End Sub

    Sub WritePlp(w As BinaryWriter, s As String)
        If s Is Nothing Then w.Write(-1L) : Return
        Dim b = Encoding.Unicode.GetBytes(s)
        w.Write(CLng(b.Length))
        If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
        w.Write(0)
    End Sub

    Sub SqlError(w As BinaryWriter, number As Integer, severity As Byte, text As String)
        Console.Error.WriteLine("SqlServer: error " & number & ": " & text)
        Dim t = Body()
        t.Write(number) : t.Write(CByte(1)) : t.Write(severity)
        t.Write(CUShort(text.Length)) : t.Write(Encoding.Unicode.GetBytes(text))
        BVarChar(t, "SqlServer") : BVarChar(t, "") : t.Write(1)
        Token(w, &HAA, t)
    End Sub

    Sub Done(w As BinaryWriter, token As Byte, status As Integer, command As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(command)) : w.Write(count)
    End Sub

    Sub EnvChange(w As BinaryWriter, kind As Byte, newValue As String, oldValue As String)
        Dim t = Body() : t.Write(kind) : BVarChar(t, newValue) : BVarChar(t, oldValue) : Token(w, &HE3, t)
    End Sub

    Function Body() As BinaryWriter
        Return New BinaryWriter(New MemoryStream)
    End Function

    Sub Token(w As BinaryWriter, kind As Byte, t As BinaryWriter)
        Dim b = CType(t.BaseStream, MemoryStream).ToArray()
        w.Write(kind) : w.Write(CUShort(b.Length)) : w.Write(b)
    End Sub

    Sub BVarChar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
End Module
