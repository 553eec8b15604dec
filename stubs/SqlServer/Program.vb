' Stand-in for Microsoft SQL Server, which cannot be had here. It speaks the part of TDS 7.4 that
' Mono's System.Data.SqlClient uses (PRELOGIN without encryption, LOGIN7, SQL batches, RPC calls of
' sp_executesql with typed parameters) on 127.0.0.1, and hands the statements, translated by
' Translate.vb, to SQLite through Microsoft.Data.Sqlite. Each Initial Catalog is one SQLite file in
' a data folder that is made fresh at every start from schema.sql and the catalog's part of
' seed.sql. OPEN/CLOSE SYMMETRIC KEY, EncryptByKey and DecryptByKey really encrypt with AES, with a
' key kept per key name for the life of the process.
' Settings (environment): SQLSTUB_PORT (14330), SQLSTUB_DATA (folder, default ./run/sqldata).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Data.Sqlite

Module Program
    Private DataFolder As String
    Private SchemaSql As String
    Private ReadOnly Seeds As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Keys As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main()
        Dim here = AppContext.BaseDirectory
        Dim port = If(Environment.GetEnvironmentVariable("SQLSTUB_PORT"), "14330")
        DataFolder = If(Environment.GetEnvironmentVariable("SQLSTUB_DATA"), Path.Combine(Directory.GetCurrentDirectory(), "run", "sqldata"))
        If Directory.Exists(DataFolder) Then Directory.Delete(DataFolder, True)
        Directory.CreateDirectory(DataFolder)
        SchemaSql = File.ReadAllText(Path.Combine(here, "schema.sql"))
        Dim catalog As String = Nothing
        For Each line In File.ReadAllLines(Path.Combine(here, "seed.sql"))
            If line.StartsWith("-- catalog:") Then
                catalog = line.Substring(11).Trim()
                Seeds(catalog) = ""
            ElseIf catalog IsNot Nothing Then
                Seeds(catalog) &= line & vbLf
            End If
        Next
        For Each name In Seeds.Keys
            Using db = OpenCatalog(name, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                For Each stmt In Translate.SplitStatements(SchemaSql & ";" & Seeds(name))
                    Using cmd = db.CreateCommand()
                        cmd.CommandText = Translate.ToSqlite(stmt)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(port))
        listener.Start()
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1,{port}, data in {DataFolder}")
        While True
            Dim client = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Call New Session(client).Run())
            t.IsBackground = True
            t.Start()
        End While
    End Sub

    Friend Function OpenCatalog(name As String, openKeys As HashSet(Of String)) As SqliteConnection
        Dim db As New SqliteConnection("Data Source=" & Path.Combine(DataFolder, name.ToLowerInvariant() & ".db"))
        db.Open()
        db.CreateFunction("getdate", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        db.CreateFunction("tds_varchar", Function(v As Object) As String
                                             If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
                                             If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(DirectCast(v, Byte()))
                                             Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                                         End Function)
        db.CreateFunction("encryptbykey", Function(keyName As String, v As Object) EncryptByKey(openKeys, keyName, v))
        db.CreateFunction("decryptbykey", Function(v As Object) DecryptByKey(openKeys, v))
        Return db
    End Function

    ' Cipher text: key name length, key name, IV, AES-CBC of the value's bytes. NULL when the key
    ' is not open in the session, as SQL Server answers.
    Private Function EncryptByKey(openKeys As HashSet(Of String), keyName As String, v As Object) As Byte()
        If v Is Nothing OrElse TypeOf v Is DBNull OrElse Not openKeys.Contains(keyName) Then Return Nothing
        Dim plain = If(TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.UTF8.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
        Using aes = System.Security.Cryptography.Aes.Create()
            aes.Key = KeyFor(keyName)
            aes.GenerateIV()
            Dim name = Encoding.ASCII.GetBytes(keyName.ToUpperInvariant())
            Dim ms As New MemoryStream()
            ms.WriteByte(CByte(name.Length))
            ms.Write(name, 0, name.Length)
            ms.Write(aes.IV, 0, 16)
            Dim c = aes.EncryptCbc(plain, aes.IV)
            ms.Write(c, 0, c.Length)
            Return ms.ToArray()
        End Using
    End Function

    Private Function DecryptByKey(openKeys As HashSet(Of String), v As Object) As Byte()
        Dim data = TryCast(v, Byte())
        If data Is Nothing OrElse data.Length < 18 Then Return Nothing
        Dim keyName = Encoding.ASCII.GetString(data, 1, data(0))
        If Not openKeys.Contains(keyName) Then Return Nothing
        Using aes = System.Security.Cryptography.Aes.Create()
            aes.Key = KeyFor(keyName)
            Dim iv = data.Skip(1 + data(0)).Take(16).ToArray()
            Try
                Return aes.DecryptCbc(data.Skip(17 + data(0)).ToArray(), iv)
            Catch ex As CryptographicException
                Return Nothing
            End Try
        End Using
    End Function

    Private Function KeyFor(keyName As String) As Byte()
        SyncLock Keys
            If Not Keys.ContainsKey(keyName) Then Keys(keyName) = RandomNumberGenerator.GetBytes(32)
            Return Keys(keyName)
        End SyncLock
    End Function

    Friend Function HasCatalog(name As String) As Boolean
        Return Seeds.ContainsKey(name)
    End Function
End Module
