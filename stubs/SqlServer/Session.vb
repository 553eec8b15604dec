' Part of the SQL Server stand-in (see Program.vb): one client connection, reading TDS requests
' and answering with TDS tokens.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Microsoft.Data.Sqlite

Public Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private db As SqliteConnection
    Private ReadOnly openKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private packetSize As Integer = 4096
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub New(c As TcpClient)
        client = c
        stream = c.GetStream()
    End Sub

    Public Sub Run()
        Try
            While True
                Dim type As Byte
                Dim payload = ReadMessage(type)
                If payload Is Nothing Then Exit While
                Select Case type
                    Case &H12 : Send(PreLoginReply())
                    Case &H10 : If Not Login(payload) Then Exit While
                    Case &H1 : Send(Batch(Encoding.Unicode.GetString(payload, HeadersLength(payload), payload.Length - HeadersLength(payload)), New Dictionary(Of String, Object), False))
                    Case &H3 : Send(Rpc(payload))
                    Case Else : Send(Done(&HFD, &H20, 0, 0))
                End Select
            End While
        Catch ex As IOException
        Finally
            db?.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream()
        Do
            Dim header = ReadExact(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length = header(2) * 256 + header(3)
            Dim body = ReadExact(length - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadExact(n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim r = stream.Read(buf, got, n - got)
            If r = 0 Then Return Nothing
            got += r
        End While
        Return buf
    End Function

    Private Sub Send(tokens As Byte())
        Dim max = packetSize - 8
        Dim offset = 0
        Dim id As Byte = 1
        Do
            Dim n = Math.Min(max, tokens.Length - offset)
            Dim last = offset + n >= tokens.Length
            Dim header As Byte() = {&H4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, id, 0}
            stream.Write(header, 0, 8)
            stream.Write(tokens, offset, n)
            offset += n
            id = CByte((id + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function HeadersLength(p As Byte()) As Integer
        Return BitConverter.ToInt32(p, 0)
    End Function

    ''' <summary>
    ''' The reply is the same for every client and ignores the client's PRELOGIN options: encryption
    ''' is always answered as not supported, whereas SQL Server negotiates encryption from what the
    ''' client asks for.
    ''' </summary>
    Private Function PreLoginReply() As Byte()
        Dim ms As New MemoryStream()
        Dim data As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim offset = data.Length * 5 + 1
        For i = 0 To data.Length - 1
            ms.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(data(i).Length)}, 0, 5)
            offset += data(i).Length
        Next
        ms.WriteByte(&HFF)
        For Each d In data
            ms.Write(d, 0, d.Length)
        Next
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' The user name and password in LOGIN7 are never read, so any login to a catalog that exists
    ''' succeeds here, unlike SQL Server, which authenticates the login. An empty database name
    ''' falls back to master, where SQL Server would use the login's default database.
    ''' </summary>
    Private Function Login(p As Byte()) As Boolean
        Dim size = BitConverter.ToInt32(p, 8)
        If size >= 512 AndAlso size <= 32767 Then packetSize = size
        Dim dbName = Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, 68), BitConverter.ToUInt16(p, 70) * 2)
        If dbName = "" Then dbName = "master"
        Dim w As New TdsWriter()
        If Not Program.HasCatalog(dbName) Then
            w.ErrorToken(4060, $"Cannot open database ""{dbName}"" requested by the login. The login failed.", 11)
            w.Raw(Done(&HFD, 2, 0, 0))
            Send(w.ToArray())
            Return False
        End If
        db = Program.OpenCatalog(dbName, openKeys)
        w.EnvChange(1, dbName, "master")
        w.EnvChange(4, packetSize.ToString(), "4096")
        Dim col As New MemoryStream()
        col.WriteByte(7) : col.WriteByte(5) : col.Write(Collation, 0, 5) : col.WriteByte(0)
        w.Byte1(&HE3) : w.Word(CInt(col.Length)) : w.Raw(col.ToArray())
        Dim name = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        w.Byte1(&HAD) : w.Word(1 + 4 + 1 + name.Length + 4)
        w.Byte1(1) : w.Raw({&H74, 0, 0, 4}) : w.Byte1(CByte(name.Length / 2)) : w.Raw(name) : w.Raw({15, 0, 7, &HD0})
        w.Raw(Done(&HFD, 0, 0, 0))
        Send(w.ToArray())
        Return True
    End Function

    Private Shared Function Done(token As Byte, status As Integer, curCmd As Integer, count As Long) As Byte()
        Dim w As New TdsWriter()
        w.Byte1(token) : w.Word(status) : w.Word(curCmd) : w.Raw(BitConverter.GetBytes(count))
        Return w.ToArray()
    End Function

    ' RPC: only sp_executesql (procedure 10): statement, declarations, then the named parameters.
    ' A parameter sent with the default-value flag (a .NET value of Nothing) is refused as not
    ' supplied, as SQL Server refuses it.
    Private Function Rpc(p As Byte()) As Byte()
        Dim r As New TdsReader(p, HeadersLength(p))
        Dim nameLen = r.Word()
        ' The procedure name or ID is read and dropped, so every RPC runs as sp_executesql in this
        ' stub, unlike SQL Server, which calls the procedure named.
        If nameLen = &HFFFF Then r.Word() Else r.Skip(nameLen * 2)
        r.Word()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        Dim notSupplied As String = Nothing
        While Not r.AtEnd
            Dim pname = r.BVarChar()
            If (r.Byte1() And 2) <> 0 AndAlso notSupplied Is Nothing Then notSupplied = pname
            values.Add(New KeyValuePair(Of String, Object)(pname, r.TypedValue()))
        End While
        If notSupplied IsNot Nothing Then
            Dim w As New TdsWriter()
            w.ErrorToken(8178, $"The parameterized query expects the parameter '{notSupplied}', which was not supplied.", 16)
            w.Raw(Done(&HFE, 2, 0, 0))
            Return w.ToArray()
        End If
        Dim parameters As New Dictionary(Of String, Object)
        ' The declarations in the second parameter are skipped, so parameter types come only from
        ' the TDS values and are never checked against the declared types as SQL Server checks
        ' them.
        For i = 2 To values.Count - 1
            parameters(values(i).Key) = values(i).Value
        Next
        Return Batch(CStr(values(0).Value), parameters, True)
    End Function

    Private Function Batch(sql As String, parameters As Dictionary(Of String, Object), isRpc As Boolean) As Byte()
        Dim w As New TdsWriter()
        Dim doneToken As Byte = If(isRpc, &HFF, &HFD)
        Try
            For Each stmt In Translate.SplitStatements(sql)
                w.Raw(Execute(stmt, parameters, doneToken))
            Next
        Catch ex As Exception
            ' Any failure stops the rest of the batch and is reported as error 50000 with SQLite's
            ' message, not with SQL Server's own error number.
            w.ErrorToken(50000, ex.Message, 16)
            w.Raw(Done(If(isRpc, &HFE, &HFD), 2, 0, 0))
            Return w.ToArray()
        End Try
        If isRpc Then
            ' The return status is always 0 and no output parameter values are sent back, unlike
            ' SQL Server.
            w.Byte1(&H79) : w.Raw(BitConverter.GetBytes(0))
            w.Raw(Done(&HFE, 0, &HE0, 0))
        Else
            w.Raw(Done(&HFD, 0, 0, 0))
        End If
        Return w.ToArray()
    End Function

    Private Function Execute(stmt As String, parameters As Dictionary(Of String, Object), doneToken As Byte) As Byte()
        Dim m = Translate.OpenKey.Match(stmt)
        If m.Success Then
            ' Opening a key checks no certificate or password here, whereas SQL Server's OPEN
            ' SYMMETRIC KEY only succeeds when its DECRYPTION BY clause does.
            openKeys.Add(m.Groups(1).Value)
            Return Done(doneToken, 1, 0, 0)
        End If
        m = Translate.CloseKey.Match(stmt)
        If m.Success Then
            openKeys.Remove(m.Groups(1).Value)
            Return Done(doneToken, 1, 0, 0)
        End If
        m = Translate.AddColumn.Match(stmt)
        If m.Success Then
            Using cmd = db.CreateCommand()
                cmd.CommandText = "select count(*) from pragma_table_info(@t) where name = @c collate nocase"
                cmd.Parameters.AddWithValue("@t", m.Groups(2).Value)
                cmd.Parameters.AddWithValue("@c", m.Groups(1).Value)
                If CLng(cmd.ExecuteScalar()) > 0 Then Return Done(doneToken, 1, 0, 0)
            End Using
            stmt = m.Groups(3).Value
        End If
        Using cmd = db.CreateCommand()
            cmd.CommandText = Translate.ToSqlite(stmt)
            For Each kv In parameters
                cmd.Parameters.AddWithValue(kv.Key, If(kv.Value, DBNull.Value))
            Next
            Using reader = cmd.ExecuteReader()
                If reader.FieldCount = 0 Then
                    Dim verb = stmt.TrimStart().Split(" "c)(0).ToLowerInvariant()
                    Dim curCmd = If(verb = "insert", &HC3, If(verb = "update", &HC5, If(verb = "delete", &HC4, 0)))
                    Return Done(doneToken, If(curCmd = 0, 1, &H11), curCmd, Math.Max(reader.RecordsAffected, 0))
                End If
                Return ResultSet(reader, doneToken)
            End Using
        End Using
    End Function

    Private Function ResultSet(reader As SqliteDataReader, doneToken As Byte) As Byte()
        Dim n = reader.FieldCount
        Dim decl(n - 1) As String
        For i = 0 To n - 1
            Try
                decl(i) = reader.GetDataTypeName(i).ToUpperInvariant()
            Catch ex As Exception
                decl(i) = ""
            End Try
        Next
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(n - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim kinds(n - 1) As String
        For i = 0 To n - 1
            kinds(i) = Kind(decl(i), rows.Select(Function(r) r(i)).Where(Function(v) Not TypeOf v Is DBNull).ToList())
        Next
        Dim w As New TdsWriter()
        w.Byte1(&H81) : w.Word(n)
        For i = 0 To n - 1
            ' Every column is described as nullable, whatever the table declares, where SQL Server
            ' reports each column's real nullability.
            w.Raw(BitConverter.GetBytes(0)) : w.Word(1)
            Select Case kinds(i)
                Case "int" : w.Raw({&H26, 4})
                Case "bigint" : w.Raw({&H26, 8})
                Case "bit" : w.Raw({&H68, 1})
                Case "float" : w.Raw({&H6D, 8})
                Case "datetime" : w.Raw({&H6F, 8})
                ' Every decimal column is described with precision 38 and scale 4, not with the
                ' column's declared precision and scale as SQL Server sends them.
                Case "decimal" : w.Raw({&H6A, 17, 38, 4})
                Case "varbinary" : w.Byte1(&HA5) : w.Word(&HFFFF)
                Case Else : w.Byte1(&HE7) : w.Word(&HFFFF) : w.Raw(Collation)
            End Select
            w.BVarChar(reader.GetName(i))
        Next
        For Each row In rows
            w.Byte1(&HD1)
            For i = 0 To n - 1
                w.Value(kinds(i), row(i))
            Next
        Next
        w.Raw(Done(doneToken, &H11, &HC1, rows.Count))
        Return w.ToArray()
    End Function

    ' The TDS type of a column: its declared type where SQLite has one, else what its values hold.
    Private Shared Function Kind(decl As String, values As List(Of Object)) As String
        If decl.Contains("BIGINT") Then Return "bigint"
        If decl.Contains("INT") Then Return "int"
        If decl.Contains("BIT") Then Return "bit"
        If decl.Contains("DATE") OrElse decl.Contains("TIME") Then Return "datetime"
        If decl.Contains("DEC") OrElse decl.Contains("MONEY") OrElse decl.Contains("NUMERIC") Then Return "decimal"
        If decl.Contains("FLOAT") OrElse decl.Contains("REAL") OrElse decl.Contains("DOUBLE") Then Return "float"
        If decl.Contains("BINARY") OrElse decl.Contains("BLOB") Then Return "varbinary"
        If decl.Contains("CHAR") OrElse decl.Contains("TEXT") OrElse values.Count = 0 Then Return "nvarchar"
        If values.All(Function(v) TypeOf v Is Long) Then
            Return If(values.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), "int", "bigint")
        End If
        If values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then Return "float"
        If values.All(Function(v) TypeOf v Is Byte()) Then Return "varbinary"
        Return "nvarchar"
    End Function
End Class
