' Part of the SQL Server stand-in (see Program.vb): turns the T-SQL forms that src/ sends into
' SQLite, statement by statement. Only the forms the files use are handled.
Imports System.Text
Imports System.Text.RegularExpressions

Public Module Translate
    ' Splits a batch on ";" outside quotes.
    Public Function SplitStatements(sql As String) As List(Of String)
        Dim result As New List(Of String)
        Dim sb As New StringBuilder()
        Dim inQuote = False
        For Each c In sql
            If c = "'"c Then inQuote = Not inQuote
            If c = ";"c AndAlso Not inQuote Then
                If sb.ToString().Trim() <> "" Then result.Add(sb.ToString().Trim())
                sb.Clear()
            Else
                sb.Append(c)
            End If
        Next
        If sb.ToString().Trim() <> "" Then result.Add(sb.ToString().Trim())
        Return result
    End Function

    Private Function Rx(pattern As String) As Regex
        Return New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    Public ReadOnly OpenKey As Regex = Rx("^open\s+symmetric\s+key\s+(\w+)")
    Public ReadOnly CloseKey As Regex = Rx("^close\s+symmetric\s+key\s+(\w+)")
    Public ReadOnly AddColumn As Regex = Rx("^if\s+not\s+exists\s*\(\s*select\s+\*\s+from\s+sys\.columns\s+where\s+name\s*=\s*N?'(\w+)'\s+and\s+object_id\s*=\s*object_id\s*\(\s*N?'(\w+)'\s*\)\s*\)\s*begin\s+(alter\s+table\s+.*?)\s+end$")

    ' One statement of T-SQL to SQLite.
    Public Function ToSqlite(sql As String) As String
        sql = Rx("\bN'").Replace(sql, "'")
        sql = Rx("\bisnull\s*\(").Replace(sql, "ifnull(")
        sql = Rx("\bdbo\.getDBDate\s*\(\s*\)").Replace(sql, "getdate()")
        sql = Rx("\bsubstring\s*\(").Replace(sql, "substr(")
        sql = Rx("\bconvert\s*\(\s*n?varchar\s*\(\s*\d+\s*\)\s*,").Replace(sql, "tds_varchar(")
        sql = Rx("encryptbykey\s*\(\s*key_guid\s*\(\s*('\w+')\s*\)\s*,").Replace(sql, "encryptbykey($1,")
        ' String concatenation: a "+" beside a string literal.
        sql = Rx("\s*\+\s*(?='[^']*')").Replace(sql, " || ")
        sql = Rx("(?<='[^']*')\s*\+\s*").Replace(sql, " || ")
        Return MoveTop(sql)
    End Function

    ' "select top N ..." becomes "select ... limit N", the limit placed at the end of that select
    ' (its closing parenthesis when it is a subquery).
    Private Function MoveTop(sql As String) As String
        Dim top = Rx("\bselect(\s+distinct)?\s+top\s+(\d+)\s").Match(sql)
        While top.Success
            Dim depth = 0
            Dim endPos = sql.Length
            Dim inQuote = False
            For i = top.Index + top.Length To sql.Length - 1
                Dim c = sql(i)
                If c = "'"c Then inQuote = Not inQuote
                If inQuote Then Continue For
                If c = "("c Then depth += 1
                If c = ")"c Then
                    If depth = 0 Then endPos = i : Exit For
                    depth -= 1
                End If
            Next
            Dim head = "select" & top.Groups(1).Value & " "
            sql = sql.Substring(0, top.Index) & head & sql.Substring(top.Index + top.Length, endPos - top.Index - top.Length) & " limit " & top.Groups(2).Value & sql.Substring(endPos)
            top = Rx("\bselect(\s+distinct)?\s+top\s+(\d+)\s").Match(sql)
        End While
        Return sql
    End Function
End Module
