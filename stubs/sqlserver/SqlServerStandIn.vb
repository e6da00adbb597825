' The plain stand-in for SQL Server, for machines where none runs. It listens on 127.0.0.1 and
' speaks the part of TDS that SqlClient uses with the module: PRELOGIN without encryption, LOGIN7,
' SQL batches and attention. Each batch runs on MariaDB (MySql.Data), in the database named at
' login and as the login's user; the only T-SQL it rewrites is "select top N" and
' "convert(varchar(8),X,112)".
' Start: mono SqlServerStandIn.exe [port, default 14330] [MariaDB server, default "server=127.0.0.1;port=3306"]
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

Module SqlServerStandIn
    Public MariaServer As String = "server=127.0.0.1;port=3306"

    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 14330)
        If args.Length > 1 Then MariaServer = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & port & ", running on " & MariaServer)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client)
            Dim worker As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>The T-SQL forms that the module's queries use, in MariaDB's words.</summary>
    Function Rewrite(ByVal sql As String) As String
        sql = Regex.Replace(sql, "convert\s*\(\s*varchar\s*\(\s*8\s*\)\s*,\s*([^,()]+?)\s*,\s*112\s*\)", "date_format($1,'%Y%m%d')", RegexOptions.IgnoreCase)
        Dim top As Match = Regex.Match(sql, "^\s*select\s+top\s+(\d+)\s+(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If top.Success Then sql = "select " & top.Groups(2).Value & " limit " & top.Groups(1).Value
        Return sql
    End Function
End Module

Class TdsSession
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private db As MySqlConnection
    Private tdsVersion As UInteger

    Sub New(ByVal c As TcpClient)
        client = c : stream = c.GetStream()
    End Sub

    Sub Run()
        Try
            Dim type As Byte
            Dim msg As Byte() = ReadMessage(type)
            If msg Is Nothing OrElse type <> &H12 Then Return
            Send(PreloginResponse())
            msg = ReadMessage(type)
            If msg Is Nothing OrElse type <> &H10 OrElse Not Login(msg) Then Return
            Do
                msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Dim w As New TokenWriter
                If type = &H1 Then
                    RunBatch(Encoding.Unicode.GetString(msg, CInt(BitConverter.ToUInt32(msg, 0)), msg.Length - CInt(BitConverter.ToUInt32(msg, 0))), w)
                ElseIf type = &H6 Then
                    w.Done(&H20, 0)
                Else
                    ' SQL Server also serves RPC requests (type 3), which SqlClient sends for
                    ' stored procedures and for commands with parameters; here those and any other
                    ' message type get error 40000 with DONE_ERROR, and the session keeps reading.
                    w.ErrorToken(40000, "Only SQL batches are served here.") : w.Done(&H2, 0)
                End If
                Send(w.ToArray())
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ''' <summary>VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS.</summary>
    Private Function PreloginResponse() As Byte()
        Dim data As Byte()() = {New Byte() {15, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim out As New List(Of Byte), body As New List(Of Byte)
        Dim offset As Integer = data.Length * 5 + 1
        For i As Integer = 0 To data.Length - 1
            out.AddRange({CByte(i), CByte(offset >> 8), CByte(offset And 255), 0, CByte(data(i).Length)})
            body.AddRange(data(i)) : offset += data(i).Length
        Next
        out.Add(&HFF) : out.AddRange(body)
        Return out.ToArray()
    End Function

    Private Function Login(ByVal msg As Byte()) As Boolean
        tdsVersion = BitConverter.ToUInt32(msg, 4)
        Dim user As String = LoginText(msg, 40), database As String = LoginText(msg, 68)
        Dim pwd As Byte() = New Byte(BitConverter.ToUInt16(msg, 46) * 2 - 1) {}
        For i As Integer = 0 To pwd.Length - 1
            Dim b As Integer = msg(BitConverter.ToUInt16(msg, 44) + i) Xor &HA5
            pwd(i) = CByte(((b << 4) Or (b >> 4)) And 255)
        Next
        Dim w As New TokenWriter
        Try
            Dim cs As New MySqlConnectionStringBuilder(MariaServer) With {.UserID = user, .Password = Encoding.Unicode.GetString(pwd), .Database = database, .SslMode = MySqlSslMode.Disabled}
            db = New MySqlConnection(cs.ConnectionString)
            db.Open()
        Catch ex As Exception
            w.ErrorToken(18456, "Login failed for user '" & user & "'. " & ex.Message, 14) : w.Done(&H2, 0)
            Send(w.ToArray())
            Return False
        End Try
        w.EnvChange(1, Encoding.Unicode.GetBytes(database), True)
        w.EnvChange(7, {9, 4, &HD0, 0, &H34}, False)
        Dim prog As Byte() = Encoding.Unicode.GetBytes("SQL Server stand-in")
        w.Byte1(&HAD) : w.UShort2(CUShort(10 + prog.Length)) : w.Byte1(1)
        w.Bytes({CByte(tdsVersion >> 24), CByte((tdsVersion >> 16) And 255), CByte((tdsVersion >> 8) And 255), CByte(tdsVersion And 255)})
        w.Byte1(CByte(prog.Length \ 2)) : w.Bytes(prog) : w.Bytes({15, 0, 0, 0})
        w.Done(0, 0)
        Send(w.ToArray())
        Return True
    End Function

    Private Shared Function LoginText(ByVal msg As Byte(), ByVal pos As Integer) As String
        Return Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, pos), BitConverter.ToUInt16(msg, pos + 2) * 2)
    End Function

    ''' <summary>Each result set as COLMETADATA, ROWs and DONE with its count; a failure as ERROR.</summary>
    Private Sub RunBatch(ByVal sql As String, ByVal w As TokenWriter)
        Try
            Using cmd As New MySqlCommand(Rewrite(sql), db), r As MySqlDataReader = cmd.ExecuteReader()
                Dim more As Boolean
                Do
                    Dim rows As Long = r.RecordsAffected
                    If r.FieldCount > 0 Then
                        Dim cols As List(Of TdsColumn) = TdsColumn.Describe(r)
                        w.Byte1(&H81) : w.UShort2(CUShort(cols.Count))
                        For Each c As TdsColumn In cols
                            c.WriteMetadata(w)
                        Next
                        rows = 0
                        While r.Read()
                            w.Byte1(&HD1)
                            For i As Integer = 0 To cols.Count - 1
                                cols(i).WriteValue(w, r.GetValue(i))
                            Next
                            rows += 1
                        End While
                    End If
                    more = r.NextResult()
                    w.Done(CUShort(&H10 Or If(more, 1, 0)), Math.Max(rows, 0))
                Loop While more
            End Using
        Catch ex As MySqlException
            ' SQL Server still returns the result sets a batch made before its failing statement,
            ' but here Clear drops every token already written, so the client sees only the error;
            ' the number and text are MariaDB's, not SQL Server's.
            w.Clear() : w.ErrorToken(ex.Number, ex.Message) : w.Done(&H2, 0)
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim msg As New MemoryStream, head(7) As Byte
        Do
            If Not ReadFully(head, 8) Then Return Nothing
            type = head(0)
            Dim body(((CInt(head(2)) << 8) Or head(3)) - 9) As Byte
            If Not ReadFully(body, body.Length) Then Return Nothing
            msg.Write(body, 0, body.Length)
        Loop Until (head(1) And 1) = 1
        Return msg.ToArray()
    End Function

    Private Function ReadFully(ByVal buf As Byte(), ByVal count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = stream.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends a tabular result in packets of at most 4096 bytes.</summary>
    Private Sub Send(ByVal payload As Byte())
        Dim pos As Integer = 0, id As Byte = 1
        Do
            Dim n As Integer = Math.Min(4088, payload.Length - pos)
            Dim last As Boolean = pos + n >= payload.Length
            stream.Write({4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, id, 0}, 0, 8)
            stream.Write(payload, pos, n)
            pos += n : id = CByte((id + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub
End Class

''' <summary>A result column: its TDS type chosen from the CLR type MariaDB gives.</summary>
Class TdsColumn
    Public Name As String, Kind As Type, Scale As Integer

    Shared Function Describe(ByVal r As MySqlDataReader) As List(Of TdsColumn)
        Dim schema As DataTable = r.GetSchemaTable()
        Dim cols As New List(Of TdsColumn)
        For i As Integer = 0 To r.FieldCount - 1
            Dim scale As Object = schema.Rows(i)("NumericScale")
            cols.Add(New TdsColumn With {.Name = r.GetName(i), .Kind = r.GetFieldType(i), .Scale = If(IsDBNull(scale), 0, Math.Min(CInt(scale), 38))})
        Next
        Return cols
    End Function

    Private ReadOnly Property Width As Integer
        Get
            Select Case Type.GetTypeCode(Kind)
                Case TypeCode.Int64, TypeCode.UInt64, TypeCode.UInt32 : Return 8
                ' SQL Server would send smallint and tinyint as 2- and 1-byte integers, but every
                ' 8-, 16- and 32-bit integer goes out here as a 4-byte int, so SqlClient reads
                ' such columns as Int32.
                Case TypeCode.Int32, TypeCode.Int16, TypeCode.UInt16, TypeCode.Byte, TypeCode.SByte : Return 4
                Case Else : Return 0
            End Select
        End Get
    End Property

    Sub WriteMetadata(ByVal w As TokenWriter)
        w.Bytes({0, 0, 0, 0, 1, 0})
        If Width > 0 Then
            w.Bytes({&H26, CByte(Width)})
        ElseIf Kind Is GetType(Decimal) Then
            ' Every decimal is declared with precision 38 and the column's own scale (capped at
            ' 38), where SQL Server declares the column's real precision.
            w.Bytes({&H6A, 17, 38, CByte(Scale)})
        ElseIf Kind Is GetType(Double) OrElse Kind Is GetType(Single) Then
            w.Bytes({&H6D, 8})
        ElseIf Kind Is GetType(DateTime) Then
            w.Bytes({&H6F, 8})
        ElseIf Kind Is GetType(TimeSpan) Then
            w.Bytes({&H29, 7})
        ElseIf Kind Is GetType(Boolean) Then
            w.Bytes({&H68, 1})
        Else
            w.Bytes({&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
        End If
        w.Byte1(CByte(Name.Length)) : w.Bytes(Encoding.Unicode.GetBytes(Name))
    End Sub

    Sub WriteValue(ByVal w As TokenWriter, ByVal value As Object)
        Dim isNull As Boolean = IsDBNull(value)
        If Width > 0 Then
            If isNull Then w.Byte1(0) : Return
            w.Byte1(CByte(Width))
            If Width = 8 Then w.Bytes(BitConverter.GetBytes(Convert.ToInt64(value))) Else w.Bytes(BitConverter.GetBytes(Convert.ToInt32(value)))
        ElseIf Kind Is GetType(Decimal) Then
            If isNull Then w.Byte1(0) : Return
            Dim units As BigInteger = New BigInteger(Math.Round(CDec(value), Scale) * CDec(BigInteger.Pow(10, Scale)))
            Dim bytes(15) As Byte
            Dim magnitude As Byte() = BigInteger.Abs(units).ToByteArray()
            Array.Copy(magnitude, bytes, Math.Min(16, magnitude.Length))
            w.Byte1(17) : w.Byte1(CByte(If(units.Sign < 0, 0, 1))) : w.Bytes(bytes)
        ElseIf Kind Is GetType(Double) OrElse Kind Is GetType(Single) Then
            If isNull Then w.Byte1(0) : Return
            w.Byte1(8) : w.Bytes(BitConverter.GetBytes(Convert.ToDouble(value)))
        ElseIf Kind Is GetType(DateTime) Then
            If isNull Then w.Byte1(0) : Return
            Dim d As DateTime = CDate(value)
            w.Byte1(8) : w.Bytes(BitConverter.GetBytes(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)))
            w.Bytes(BitConverter.GetBytes(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))))
        ElseIf Kind Is GetType(TimeSpan) Then
            If isNull Then w.Byte1(0) : Return
            w.Byte1(5) : w.Bytes(BitConverter.GetBytes(CType(value, TimeSpan).Ticks).Take(5).ToArray())
        ElseIf Kind Is GetType(Boolean) Then
            If isNull Then w.Byte1(0) : Return
            w.Byte1(1) : w.Byte1(CByte(If(CBool(value), 1, 0)))
        Else
            If isNull Then w.UShort2(&HFFFF) : Return
            Dim text As String = Convert.ToString(value)
            ' SQL Server returns long text whole, but here every other type is declared
            ' nvarchar(4000), so any value longer than 4000 characters is cut to its first 4000.
            If text.Length > 4000 Then text = text.Substring(0, 4000)
            w.UShort2(CUShort(text.Length * 2)) : w.Bytes(Encoding.Unicode.GetBytes(text))
        End If
    End Sub
End Class

''' <summary>The tokens of a tabular result, little-endian.</summary>
Class TokenWriter
    Private buf As New MemoryStream

    Sub Byte1(ByVal b As Byte)
        buf.WriteByte(b)
    End Sub
    Sub UShort2(ByVal v As UShort)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Sub Bytes(ByVal b As Byte())
        buf.Write(b, 0, b.Length)
    End Sub
    Sub Clear()
        buf.SetLength(0)
    End Sub
    Function ToArray() As Byte()
        Return buf.ToArray()
    End Function

    Sub Done(ByVal status As UShort, ByVal rows As Long)
        Byte1(&HFD) : UShort2(status) : UShort2(&HC1) : Bytes(BitConverter.GetBytes(rows))
    End Sub

    ''' <summary>A new value against an empty old one: text (B_VARCHAR) or bytes (B_VARBYTE).</summary>
    Sub EnvChange(ByVal type As Byte, ByVal value As Byte(), ByVal isText As Boolean)
        Byte1(&HE3) : UShort2(CUShort(value.Length + 3)) : Byte1(type)
        Byte1(CByte(If(isText, value.Length \ 2, value.Length))) : Bytes(value) : Byte1(0)
    End Sub

    Sub ErrorToken(ByVal number As Integer, ByVal message As String, Optional ByVal severity As Byte = 16)
        Dim text As Byte() = Encoding.Unicode.GetBytes(message), server As Byte() = Encoding.Unicode.GetBytes("standin")
        Byte1(&HAA) : UShort2(CUShort(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4))
        Bytes(BitConverter.GetBytes(number)) : Byte1(1) : Byte1(severity)
        UShort2(CUShort(message.Length)) : Bytes(text)
        Byte1(CByte(server.Length \ 2)) : Bytes(server) : Byte1(0) : Bytes(BitConverter.GetBytes(1))
    End Sub
End Class
