' Part of the SQL Server stand-in (see Program.vb): writing TDS tokens and values, and reading the
' typed parameters of an RPC call.
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text

Public Class TdsWriter
    Private ReadOnly ms As New MemoryStream()

    Public Sub Byte1(b As Integer)
        ms.WriteByte(CByte(b))
    End Sub
    Public Sub Word(v As Integer)
        Raw(BitConverter.GetBytes(CUShort(v)))
    End Sub
    Public Sub Raw(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub
    Public Sub BVarChar(s As String)
        Byte1(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Byte1(&HE3) : Word(3 + 2 * (newValue.Length + oldValue.Length))
        Byte1(type) : BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    Public Sub ErrorToken(number As Integer, message As String, severity As Integer)
        Dim body As New TdsWriter()
        body.Raw(BitConverter.GetBytes(number)) : body.Byte1(1) : body.Byte1(severity)
        body.Word(message.Length) : body.Raw(Encoding.Unicode.GetBytes(message))
        body.BVarChar("127.0.0.1") : body.BVarChar("") : body.Raw(BitConverter.GetBytes(1))
        Dim b = body.ToArray()
        Byte1(&HAA) : Word(b.Length) : Raw(b)
    End Sub

    Private Sub Plp(b As Byte())
        Raw(BitConverter.GetBytes(CLng(b.Length)))
        If b.Length > 0 Then Raw(BitConverter.GetBytes(b.Length)) : Raw(b)
        Raw(BitConverter.GetBytes(0))
    End Sub

    ' One column value of a ROW token; a value that does not fit its column type is sent as NULL.
    Public Sub Value(kind As String, v As Object)
        Dim inv = CultureInfo.InvariantCulture
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Try
            Select Case kind
                Case "int" : If isNull Then Byte1(0) Else Dim x = Convert.ToInt32(v, inv) : Byte1(4) : Raw(BitConverter.GetBytes(x))
                Case "bigint" : If isNull Then Byte1(0) Else Dim x = Convert.ToInt64(v, inv) : Byte1(8) : Raw(BitConverter.GetBytes(x))
                Case "bit" : If isNull Then Byte1(0) Else Dim x = Convert.ToInt64(v, inv) <> 0 : Byte1(1) : Byte1(If(x, 1, 0))
                Case "float" : If isNull Then Byte1(0) Else Dim x = Convert.ToDouble(v, inv) : Byte1(8) : Raw(BitConverter.GetBytes(x))
                Case "datetime"
                    If isNull Then Byte1(0) : Return
                    Dim d = If(TypeOf v Is String, DateTime.Parse(CStr(v), inv), Convert.ToDateTime(v, inv))
                    Dim days = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                    Dim ticks = CUInt(Math.Round((d - d.Date).TotalMilliseconds * 0.3))
                    Byte1(8) : Raw(BitConverter.GetBytes(days)) : Raw(BitConverter.GetBytes(ticks))
                Case "decimal"
                    If isNull Then Byte1(0) : Return
                    ' Values are rounded to four decimal places whatever scale the column has,
                    ' unlike SQL Server, which keeps the column's scale.
                    Dim x = Decimal.Round(Convert.ToDecimal(v, inv), 4)
                    Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(x) * 10000D))
                    Byte1(17) : Byte1(If(x < 0, 0, 1))
                    Raw(BitConverter.GetBytes(bits(0))) : Raw(BitConverter.GetBytes(bits(1))) : Raw(BitConverter.GetBytes(bits(2))) : Raw(BitConverter.GetBytes(0))
                Case "varbinary"
                    If isNull Then Raw(BitConverter.GetBytes(-1L)) Else Plp(If(TryCast(v, Byte()), Encoding.UTF8.GetBytes(Convert.ToString(v, inv))))
                Case Else
                    If isNull Then Raw(BitConverter.GetBytes(-1L)) Else Plp(Encoding.Unicode.GetBytes(If(TypeOf v Is Byte(), Encoding.UTF8.GetString(DirectCast(v, Byte())), Convert.ToString(v, inv))))
            End Select
        Catch ex As FormatException
            Value(kind, Nothing)
        Catch ex As InvalidCastException
            Value(kind, Nothing)
        End Try
    End Sub
End Class

Public Class TdsReader
    Private ReadOnly p As Byte()
    Private pos As Integer

    Public Sub New(data As Byte(), start As Integer)
        p = data
        pos = start
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return pos >= p.Length
        End Get
    End Property
    Public Function Byte1() As Integer
        pos += 1
        Return p(pos - 1)
    End Function
    Public Function Word() As Integer
        pos += 2
        Return BitConverter.ToUInt16(p, pos - 2)
    End Function
    Public Sub Skip(n As Integer)
        pos += n
    End Sub
    Public Function Bytes(n As Integer) As Byte()
        pos += n
        Return p.Skip(pos - n).Take(n).ToArray()
    End Function
    Public Function BVarChar() As String
        Dim n = Byte1()
        Return Encoding.Unicode.GetString(Bytes(n * 2))
    End Function

    ' TYPE_INFO then value, for the types SqlClient sends; the value as SQLite will store it.
    Public Function TypedValue() As Object
        Dim type = Byte1()
        Select Case type
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24
                Byte1()
                Dim len = Byte1()
                If len = 0 Then Return Nothing
                Dim b = Bytes(len)
                Select Case type
                    Case &H26 : Return If(len = 1, CLng(b(0)), If(len = 2, CLng(BitConverter.ToInt16(b, 0)), If(len = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return CLng(If(b(0) <> 0, 1, 0))
                    Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6E : Return If(len = 4, BitConverter.ToInt32(b, 0) / 10000.0, (CLng(BitConverter.ToInt32(b, 0)) << 32 Or BitConverter.ToUInt32(b, 4)) / 10000.0)
                    Case &H24 : Return New Guid(b).ToString()
                    Case Else
                        Dim d = If(len = 4, New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)),
                                   New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3)))
                        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                End Select
            Case &H6A, &H6C
                Byte1() : Byte1()
                Dim scale = Byte1()
                Dim len = Byte1()
                If len = 0 Then Return Nothing
                Dim sign = Byte1()
                Dim mag As New BigInteger(Bytes(len - 1).Concat({CByte(0)}).ToArray())
                ' The value becomes a Double, so digits beyond about fifteen significant ones are
                ' lost, where SQL Server keeps decimal parameters exact.
                Dim v = CDbl(mag) / Math.Pow(10, scale)
                Return If(sign = 0, -v, v)
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                Dim maxLen = Word()
                If type <> &HA5 AndAlso type <> &HAD Then Skip(5)
                Dim b As Byte()
                If maxLen = &HFFFF Then
                    Dim total = BitConverter.ToInt64(Bytes(8), 0)
                    If total = -1 Then Return Nothing
                    Dim ms As New IO.MemoryStream()
                    Do
                        Dim chunk = BitConverter.ToInt32(Bytes(4), 0)
                        If chunk = 0 Then Exit Do
                        ms.Write(Bytes(chunk), 0, chunk)
                    Loop
                    b = ms.ToArray()
                Else
                    Dim len = Word()
                    If len = &HFFFF Then Return Nothing
                    b = Bytes(len)
                End If
                If type = &HA5 OrElse type = &HAD Then Return b
                ' Non-Unicode strings are decoded as Latin-1 whatever collation the parameter
                ' carries, where SQL Server decodes them by the collation's code page.
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
            ' Types such as date, time, datetime2 and datetimeoffset end here with an exception,
            ' though SQL Server accepts them as RPC parameters.
            Case Else
                Throw New NotSupportedException("parameter type 0x" & type.ToString("X2"))
        End Select
    End Function
End Class
