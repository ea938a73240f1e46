' Stand-in for SQL Server: a TDS server on 127.0.0.1 that answers what System.Data.SqlClient under
' Mono sends (pre-login without encryption, login, SQL batch, RPC sp_executesql) and hands each
' statement to SQLite, one database file per database name, made from seed/NAME.sql. master holds
' the server's own properties. Only the T-SQL forms that Miridor Check sends are mapped.
' Usage: SqlServer PORT SEED_FOLDER DATA_FOLDER
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Main seeds the databases and reads master's ProductVersion into serverVersion before it starts
''' listening, because PreLogin and Login both send that version. Serve then keeps one SQLite
''' connection per client, from Login until the client closes.
''' </summary>
Module Program
    Private dataFolder As String
    ' The master database's ProductVersion as TDS sends it: major, minor, build (2 bytes).
    Private serverVersion As Byte()

    Sub Main(args As String())
        dataFolder = args(2)
        Directory.CreateDirectory(dataFolder)
        For Each seed As String In Directory.GetFiles(args(1), "*.sql")
            Dim filename As String = Path.Combine(dataFolder, Path.GetFileNameWithoutExtension(seed) & ".db")
            ' Each start deletes and rebuilds every seeded database, so rows written during one
            ' run are gone in the next, unlike SQL Server, which keeps its databases.
            File.Delete(filename)
            Using connection As New SqliteConnection("Data Source=" & filename & ";Pooling=False"),
                  command As New SqliteCommand(File.ReadAllText(seed), connection)
                connection.Open()
                command.ExecuteNonQuery()
            End Using
        Next
        Using master As New SqliteConnection("Data Source=" & Path.Combine(dataFolder, "master.db")),
              command As New SqliteCommand("select value from ServerProperty where name = 'ProductVersion'", master)
            master.Open()
            Dim version As New Version(CStr(command.ExecuteScalar()))
            serverVersion = {CByte(version.Major), CByte(version.Minor), CByte(version.Build >> 8), CByte(version.Build And &HFF)}
        End Using
        Listen(CInt(args(0)), "SQL Server stand-in", AddressOf Serve)
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Try
            Using stream As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Dim tokens As New Tokens()
                    Select Case type
                        Case &H12 : PreLogin(tokens)
                        Case &H10 : db = Login(message, tokens)
                        Case &H1 : Execute(db, Encoding.Unicode.GetString(message, HeadersLength(message), message.Length - HeadersLength(message)), tokens, False)
                        Case &H3 : Execute(db, RpcStatement(message), tokens, True)
                        ' Other message types, an attention among them, get no reply at all,
                        ' whereas SQL Server acknowledges an attention with a DONE token.
                        Case Else : Continue Do
                    End Select
                    Send(stream, tokens.ToArray())
                Loop
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            If db IsNot Nothing Then db.Dispose()
        End Try
    End Sub

    ' A TDS message: packets of an 8-byte header and data, the last one marked end of message.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim data As New MemoryStream()
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            data.Write(ReadExactly(stream, (CInt(header(2)) << 8 Or header(3)) - 8))
            If (header(1) And 1) = 1 Then Return data.ToArray()
        Loop
    End Function

    Private Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim read As Integer = stream.Read(buffer, done, count - done)
            If read = 0 Then Return Nothing
            done += read
        End While
        Return buffer
    End Function

    Private Sub Send(stream As Stream, data As Byte())
        Const size As Integer = 4096 - 8
        Dim offset As Integer = 0
        Dim packet As Byte = 1
        Do
            Dim count As Integer = Math.Min(size, data.Length - offset)
            Dim last As Boolean = offset + count = data.Length
            stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((count + 8) >> 8), CByte((count + 8) And &HFF), 0, 0, packet, 0})
            stream.Write(data, offset, count)
            offset += count
            packet = CByte((packet + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    Private Function HeadersLength(message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    ' Pre-login answer: the server's version, no encryption, the instance accepted, no MARS.
    Private Sub PreLogin(tokens As Tokens)
        Dim options As Byte()() = {
            serverVersion.Concat({0, 0}).ToArray(),
            New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            Dim optionToken As Integer = If(i = 3, 4, i)
            tokens.Bytes(CByte(optionToken), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length))
            offset += options(i).Length
        Next
        tokens.Bytes(&HFF)
        For Each value As Byte() In options
            tokens.Bytes(value)
        Next
    End Sub

    ' LOGIN7: the login's database picks the database file; an unknown one is refused.
    Private Function Login(message As Byte(), tokens As Tokens) As SqliteConnection
        Dim user As String = LoginString(message, 40)
        Dim name As String = LoginString(message, 68)
        If name = String.Empty Then name = "master"
        Dim filename As String = Directory.GetFiles(dataFolder, "*.db").FirstOrDefault(
            Function(f) String.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase))
        ' The password in LOGIN7 is never read, and the user name appears only in the error text.
        ' A login succeeds whenever the named database file exists, whereas SQL Server
        ' authenticates the login first.
        If filename Is Nothing Then
            tokens.Error(4060, 11, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", name))
            tokens.Error(18456, 14, String.Format("Login failed for user '{0}'.", user))
            tokens.Done(&HFD, 2, 0)
            Return Nothing
        End If
        Dim db As New SqliteConnection("Data Source=" & filename & ";Pooling=False")
        db.Open()
        Using attach As New SqliteCommand("attach database $file as master", db)
            attach.Parameters.AddWithValue("$file", Path.Combine(dataFolder, "master.db"))
            attach.ExecuteNonQuery()
        End Using
        Dim dbName As String = Path.GetFileNameWithoutExtension(filename)
        tokens.Token(&HE3, Sub(t) t.Bytes(1).BString(dbName).BString("master"))
        tokens.Token(&HE3, Sub(t) t.Bytes(7, 5).Bytes(Tokens.Collation).Bytes(0))
        tokens.Token(&HAD, Sub(t) t.Bytes(1, &H74, 0, 0, 4).BString("").Bytes(serverVersion))
        tokens.Done(&HFD, 0, 0)
        Return db
    End Function

    Private Function LoginString(message As Byte(), position As Integer) As String
        Return Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, position), BitConverter.ToUInt16(message, position + 2) * 2)
    End Function

    ' RPC sp_executesql: the statement is the first parameter, NVARCHAR or NTEXT.
    Private Function RpcStatement(message As Byte()) As String
        Dim p As Integer = HeadersLength(message)
        Dim nameLength As Integer = BitConverter.ToUInt16(message, p)
        p += If(nameLength = &HFFFF, 4, 2 + nameLength * 2) + 2
        p += 1 + message(p) * 2 + 1
        Dim type As Byte = message(p)
        If type = &HE7 Then
            p += 1 + 2 + 5
            Return Encoding.Unicode.GetString(message, p + 2, BitConverter.ToUInt16(message, p))
        End If
        p += 1 + 4 + 5
        Return Encoding.Unicode.GetString(message, p + 4, BitConverter.ToInt32(message, p))
    End Function

    ' The T-SQL forms that Miridor Check sends, in SQLite's words.
    Private Function Translate(sql As String) As String
        sql = Regex.Replace(sql, "@@version", "SERVERPROPERTY('@@version')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "SERVERPROPERTY\s*\(\s*'([^']*)'\s*\)", "(select value from master.ServerProperty where name = '$1')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\b(\w+)\.(\w+)\s*\(\s*\)", "(select * from ""$1.$2"")")
        Dim top As Match = Regex.Match(sql, "^\s*select\s+top\s*\(\s*(\d+)\s*\)(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If top.Success Then sql = String.Format("select {0} limit {1}", top.Groups(2).Value.Trim().TrimEnd(";"c), top.Groups(1).Value)
        Return sql
    End Function

    Private Sub Execute(db As SqliteConnection, sql As String, tokens As Tokens, rpc As Boolean)
        Dim doneToken As Byte = If(rpc, &HFF, &HFD)
        Try
            Using command As New SqliteCommand(Translate(sql), db), reader As SqliteDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        Dim rows As New List(Of Object())
                        While reader.Read()
                            Dim values(reader.FieldCount - 1) As Object
                            reader.GetValues(values)
                            rows.Add(values)
                        End While
                        tokens.Rows(Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToArray(), rows)
                        tokens.Done(doneToken, &H11, rows.Count, &HC1)
                    End If
                Loop While reader.NextResult()
                If rpc Then
                    If reader.RecordsAffected >= 0 Then tokens.Done(&HFF, &H11, reader.RecordsAffected)
                    tokens.Bytes(&H79).Int(0)
                    tokens.Done(&HFE, 0, 0)
                Else
                    tokens.Done(&HFD, If(reader.RecordsAffected >= 0, &H10, 0), Math.Max(reader.RecordsAffected, 0))
                End If
            End Using
        Catch ex As SqliteException
            ' Every SQLite failure comes back as error 50000 at severity 16 with SQLite's own
            ' message, not as the error number SQL Server would raise for the same fault.
            tokens.Error(50000, 16, ex.Message)
            tokens.Done(If(rpc, &HFE, &HFD), 2, 0)
        End Try
    End Sub
End Module

' The token stream of one answer.
Public Class Tokens
    ' Latin1_General_CI_AS, the server's collation.
    Public Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private ReadOnly data As New MemoryStream()

    Public Function ToArray() As Byte()
        Return data.ToArray()
    End Function

    Public Function Bytes(ParamArray values As Byte()) As Tokens
        data.Write(values, 0, values.Length)
        Return Me
    End Function

    Public Function Int(value As Integer) As Tokens
        Return Bytes(BitConverter.GetBytes(value))
    End Function

    Public Function Word(value As Integer) As Tokens
        Return Bytes(BitConverter.GetBytes(CUShort(value)))
    End Function

    Public Function BString(value As String) As Tokens
        Return Bytes(CByte(value.Length)).Bytes(Encoding.Unicode.GetBytes(value))
    End Function

    Public Function UsString(value As String) As Tokens
        Return Word(value.Length).Bytes(Encoding.Unicode.GetBytes(value))
    End Function

    ' A token with a 2-byte length before its body.
    Public Sub Token(type As Byte, body As Action(Of Tokens))
        Dim inner As New Tokens()
        body(inner)
        Bytes(type).Word(inner.data.Length).Bytes(inner.ToArray())
    End Sub

    Public Sub Done(type As Byte, status As Integer, count As Long, Optional command As Integer = 0)
        Bytes(type).Word(status).Word(command).Bytes(BitConverter.GetBytes(count))
    End Sub

    Public Sub [Error](number As Integer, severity As Byte, message As String)
        Token(&HAA, Sub(t) t.Int(number).Bytes(1, severity).UsString(message).BString("").BString("").Int(1))
    End Sub

    ' COLMETADATA and ROW tokens: a column of whole numbers is BIGINT, of reals FLOAT, else
    ' NVARCHAR(MAX).
    Public Sub Rows(names As String(), rows As List(Of Object()))
        Dim types(names.Length - 1) As Byte
        Bytes(&H81).Word(names.Length)
        For i As Integer = 0 To names.Length - 1
            Dim values As Object() = rows.Select(Function(r) r(i)).Where(Function(v) Not TypeOf v Is DBNull).ToArray()
            ' Column types come from the values rather than from declared types. A column with no
            ' rows, only NULLs, or a mix of integers and reals goes out as NVARCHAR(MAX), whereas
            ' SQL Server reports each column's declared type.
            types(i) = If(values.Length > 0 AndAlso values.All(Function(v) TypeOf v Is Long), &H26,
                       If(values.Length > 0 AndAlso values.All(Function(v) TypeOf v Is Double), &H6D, &HE7))
            Int(0).Word(1).Bytes(types(i))
            If types(i) = &HE7 Then Word(&HFFFF).Bytes(Collation) Else Bytes(8)
            BString(Left(names(i), 128))
        Next
        For Each row As Object() In rows
            Bytes(&HD1)
            For i As Integer = 0 To names.Length - 1
                If TypeOf row(i) Is DBNull Then
                    If types(i) = &HE7 Then Bytes(BitConverter.GetBytes(ULong.MaxValue)) Else Bytes(0)
                ElseIf types(i) = &HE7 Then
                    Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture))
                    Bytes(BitConverter.GetBytes(CLng(text.Length))).Int(text.Length).Bytes(text)
                    If text.Length > 0 Then Int(0)
                Else
                    Bytes(8).Bytes(If(types(i) = &H26, BitConverter.GetBytes(CLng(row(i))), BitConverter.GetBytes(CDbl(row(i)))))
                End If
            Next
        Next
    End Sub
End Class
