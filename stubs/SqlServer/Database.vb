' Part of the stand-in for Microsoft SQL Server (see Program.vb): the T-SQL that the site sends is
' rewritten into SQLite's dialect and run by SQLite, which does the real work.

''' <summary>One column of a result: its name and the SQL Server type it is sent as.</summary>
Public Class ResultColumn
    Public Name As String
    ''' <summary>nvarchar, decimal, int, bigint, bit, float, date or varbinary.</summary>
    Public Kind As String
    Public Precision As Byte = 18
    Public Scale As Byte
End Class

''' <summary>The outcome of one statement: a result set, or only a count of changed rows.</summary>
Public Class StatementResult
    Public Columns As New List(Of ResultColumn)
    Public Rows As New List(Of Object())
    Public RowCount As Long
End Class

Public Class Database
    Private ReadOnly connection As SqliteConnection
    Private ReadOnly likeCache As New Dictionary(Of String, Regex)

    Public Sub New(path As String)
        connection = New SqliteConnection("Data Source=" & path)
        ' The TSQL collation below compares ordinally after folding case, so text sorts by code
        ' point. SQL Server's default collation sorts by dictionary rules, so orderings involving
        ' punctuation or accented letters can differ.
        connection.Open()
        ' SQL Server's default collation: case-insensitive, trailing spaces ignored.
        connection.CreateCollation("TSQL", Function(x As String, y As String) String.Compare(x.TrimEnd(" "c), y.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
        ' Overrides SQLite's LIKE operator; SQLite passes the pattern first.
        connection.CreateFunction("like", Function(pattern As String, value As String) As Object
                                              If pattern Is Nothing OrElse value Is Nothing Then Return Nothing
                                              Return LikeRegex(pattern).IsMatch(value)
                                          End Function)
        connection.CreateFunction("isnumeric", Function(value As Object) If(IsNumericText(value), 1, 0))
        connection.CreateFunction("tsql_date", Function(value As Object) ToDate(value))
    End Sub

    ''' <summary>Runs a script of several statements, such as a schema or data file.</summary>
    Public Sub RunScript(script As String)
        script = Regex.Replace(script, "^\s*GO\s*$", "", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        SyncLock connection
            Using command = connection.CreateCommand()
                command.CommandText = Translate(script, Nothing)
                command.ExecuteNonQuery()
            End Using
        End SyncLock
    End Sub

    ''' <summary>Runs one T-SQL batch with its parameters and returns each statement's result.</summary>
    Public Function Execute(sql As String, parameters As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        SyncLock connection
            Using command = connection.CreateCommand()
                command.CommandText = Translate(sql, parameters)
                If parameters IsNot Nothing Then
                    For Each p In parameters
                        command.Parameters.AddWithValue(p.Key, ToSqlite(p.Value))
                    Next
                End If
                Using reader = command.ExecuteReader()
                    Do
                        Dim result As New StatementResult
                        If reader.FieldCount > 0 Then
                            While reader.Read()
                                Dim row(reader.FieldCount - 1) As Object
                                reader.GetValues(row)
                                result.Rows.Add(row)
                            End While
                            For i = 0 To reader.FieldCount - 1
                                result.Columns.Add(ColumnFor(reader.GetName(i), reader.GetDataTypeName(i), result.Rows, i))
                            Next
                            result.RowCount = result.Rows.Count
                        Else
                            result.RowCount = Math.Max(reader.RecordsAffected, 0)
                        End If
                        results.Add(result)
                    Loop While reader.NextResult()
                End Using
            End Using
        End SyncLock
        Return results
    End Function

    ''' <summary>
    ''' Table columns keep the type the schema declares; computed columns (the declared name is
    ''' then SQLite's own upper-case storage class) are typed from their values.
    ''' </summary>
    Private Shared Function ColumnFor(name As String, declared As String, rows As List(Of Object()), index As Integer) As ResultColumn
        Dim column As New ResultColumn With {.Name = name}
        Dim d = If(declared, "")
        Dim m = Regex.Match(d, "^(numeric|decimal)\s*(\(\s*(\d+)\s*(,\s*(\d+)\s*)?\))?", RegexOptions.IgnoreCase)
        If d.StartsWith("nvarchar") OrElse d.StartsWith("nchar") OrElse d.StartsWith("varchar") Then
            column.Kind = "nvarchar"
        ElseIf d.StartsWith("bit") Then
            column.Kind = "bit"
        ElseIf d.StartsWith("varbinary") Then
            column.Kind = "varbinary"
        ElseIf m.Success Then
            column.Kind = "decimal"
            If m.Groups(3).Success Then column.Precision = CByte(m.Groups(3).Value)
            If m.Groups(5).Success Then column.Scale = CByte(m.Groups(5).Value)
        Else
            ' SQL Server types a computed column from its expression. Here the type comes from the
            ' values returned, so one query can report int on one call and bigint on another, and
            ' a column with no non-null values is always nvarchar.
            Dim values = rows.Select(Function(r) r(index)).Where(Function(v) Not IsDBNull(v)).ToList()
            If values.Count = 0 Then
                column.Kind = "nvarchar"
            ElseIf TypeOf values(0) Is Long Then
                column.Kind = If(values.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), "int", "bigint")
            ElseIf TypeOf values(0) Is Double Then
                column.Kind = "float"
            ElseIf TypeOf values(0) Is Byte() Then
                column.Kind = "varbinary"
            ElseIf values.All(Function(v) Regex.IsMatch(CStr(v), "^\d{4}-\d{2}-\d{2}$")) Then
                column.Kind = "date"
            Else
                column.Kind = "nvarchar"
            End If
        End If
        Return column
    End Function

    Private Shared Function ToSqlite(value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
        If TypeOf value Is Decimal Then
            Dim d = CDec(value)
            If d = Decimal.Truncate(d) AndAlso Math.Abs(d) < Long.MaxValue Then Return CLng(d)
            ' A fractional Decimal parameter is passed as a Double here, so it loses SQL Server's
            ' exact decimal value; for example, 0.1 reaches SQLite as the nearest binary fraction.
            Return CDbl(d)
        End If
        Return value
    End Function

    ' ---- T-SQL to SQLite ----

    Private Shared ReadOnly TokenPattern As New Regex(
        "\G(?:(?<ws>\s+|--[^\n]*|/\*.*?\*/)|(?<str>[Nn]?'(?:[^']|'')*')|(?<hex>0[xX][0-9a-fA-F]*)|(?<num>\d+(?:\.\d+)?)|" &
        "(?<br>\[[^\]]*\])|(?<par>@@?\w+)|(?<id>[\w$#]+)|(?<op>.))", RegexOptions.Singleline)

    Private Class Token
        Public Kind As String
        Public Text As String
    End Class

    Private Shared Function Tokenize(sql As String) As List(Of Token)
        Dim tokens As New List(Of Token)
        Dim m = TokenPattern.Match(sql)
        While m.Success AndAlso m.Length > 0
            For Each kind In {"ws", "str", "hex", "num", "br", "par", "id", "op"}
                If m.Groups(kind).Success Then
                    tokens.Add(New Token With {.Kind = kind, .Text = m.Value})
                    Exit For
                End If
            Next
            m = m.NextMatch()
        End While
        Return tokens
    End Function

    ''' <summary>
    ''' N'..' becomes '..', 0x.. becomes X'..', CAST(x AS date) becomes tsql_date(x), + beside a
    ''' string joins strings, and in CREATE TABLE the text types get the TSQL collation and (max)
    ''' is dropped.
    ''' </summary>
    Public Shared Function Translate(sql As String, parameters As Dictionary(Of String, Object)) As String
        Dim all = Tokenize(sql)
        Dim tokens = all.Where(Function(t) t.Kind <> "ws").ToList()
        Dim isText = Function(i As Integer) As Boolean
                         If i < 0 OrElse i >= tokens.Count Then Return False
                         If tokens(i).Kind = "str" Then Return True
                         If tokens(i).Kind = "par" AndAlso parameters IsNot Nothing Then
                             Dim v As Object = Nothing
                             Return parameters.TryGetValue(tokens(i).Text, v) AndAlso TypeOf v Is String
                         End If
                         Return False
                     End Function
        Dim inCreate = False
        For i = 0 To tokens.Count - 1
            Dim t = tokens(i)
            Dim word = t.Text.ToLowerInvariant()
            Select Case t.Kind
                Case "str"
                    If t.Text.StartsWith("N") OrElse t.Text.StartsWith("n") Then t.Text = t.Text.Substring(1)
                Case "hex"
                    t.Text = "X'" & t.Text.Substring(2) & "'"
                Case "op"
                    If t.Text = "+" AndAlso (isText(i - 1) OrElse isText(i + 1)) Then t.Text = "||"
                    If t.Text = ";" Then inCreate = False
                Case "id"
                    If word = "table" AndAlso i > 0 AndAlso tokens(i - 1).Text.ToLowerInvariant() = "create" Then inCreate = True
                    If word = "cast" AndAlso i + 1 < tokens.Count AndAlso tokens(i + 1).Text = "(" Then
                        Dim depth = 0
                        For j = i + 1 To tokens.Count - 1
                            If tokens(j).Text = "(" Then depth += 1
                            If tokens(j).Text = ")" Then depth -= 1
                            If depth = 0 Then
                                If j >= 3 AndAlso tokens(j - 1).Text.ToLowerInvariant() = "date" AndAlso tokens(j - 2).Text.ToLowerInvariant() = "as" Then
                                    t.Text = "tsql_date"
                                    tokens(j - 1).Text = ""
                                    tokens(j - 2).Text = ""
                                End If
                                Exit For
                            End If
                        Next
                    End If
                    If inCreate AndAlso (word = "nvarchar" OrElse word = "nchar" OrElse word = "varchar" OrElse word = "varbinary") Then
                        Dim last = i
                        If i + 3 < tokens.Count AndAlso tokens(i + 1).Text = "(" AndAlso tokens(i + 3).Text = ")" Then
                            If tokens(i + 2).Text.ToLowerInvariant() = "max" Then
                                tokens(i + 1).Text = "" : tokens(i + 2).Text = "" : tokens(i + 3).Text = ""
                            End If
                            last = i + 3
                        End If
                        If word <> "varbinary" Then tokens(last).Text &= " COLLATE TSQL"
                    End If
            End Select
        Next
        Return String.Concat(all.Select(Function(t) t.Text))
    End Function

    ' ---- SQL Server's rules for the functions and operators that SQLite lacks ----

    ''' <summary>LIKE with %, _, [abc], [a-c] and [^abc], case-insensitive (called under the connection's lock).</summary>
    Private Function LikeRegex(pattern As String) As Regex
        Dim found As Regex = Nothing
        If likeCache.TryGetValue(pattern, found) Then Return found
        Dim sb As New StringBuilder("^")
        Dim i = 0
        While i < pattern.Length
            Dim c = pattern(i)
            If c = "%"c Then
                sb.Append(".*")
            ElseIf c = "_"c Then
                sb.Append(".")
            ElseIf c = "["c AndAlso pattern.IndexOf("]"c, i + 1) > i Then
                Dim close = pattern.IndexOf("]"c, i + 1)
                Dim body = pattern.Substring(i + 1, close - i - 1)
                Dim negate = body.StartsWith("^")
                If negate Then body = body.Substring(1)
                sb.Append("[").Append(If(negate, "^", ""))
                For Each ch In body
                    sb.Append(If(ch = "-"c, "-", Regex.Escape(ch.ToString()).Replace("]", "\]")))
                Next
                sb.Append("]")
                i = close
            Else
                sb.Append(Regex.Escape(c.ToString()))
            End If
            i += 1
        End While
        sb.Append("$")
        found = New Regex(sb.ToString(), RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant Or RegexOptions.Singleline)
        likeCache(pattern) = found
        Return found
    End Function

    Private Shared Function IsNumericText(value As Object) As Boolean
        If value Is Nothing OrElse IsDBNull(value) Then Return False
        If TypeOf value Is Long OrElse TypeOf value Is Double Then Return True
        Dim text = CStr(value).Trim()
        If text = "" Then Return False
        If text = "+" OrElse text = "-" OrElse text = "." OrElse text = "$" Then Return True
        Dim number As Double
        ' Under InvariantCulture the accepted currency sign is ¤, not $, so text such as '$5'
        ' gives 0 here, while SQL Server's ISNUMERIC gives 1; only a lone $ is matched by the line
        ' above.
        Return Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands Or NumberStyles.AllowCurrencySymbol, CultureInfo.InvariantCulture, number)
    End Function

    ''' <summary>CAST(x AS date): '' gives 1900-01-01; text that is no date fails as on SQL Server.</summary>
    Private Shared Function ToDate(value As Object) As Object
        If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
        Dim text = CStr(value).Trim()
        If text = "" Then Return "1900-01-01"
        Dim parsed As Date
        Dim formats = {"yyyy-MM-dd", "yyyyMMdd", "dd.MM.yyyy", "d.M.yyyy", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "dd.MM.yyyy H:mm:ss", "dd.MM.yyyy HH:mm"}
        ' Only these exact layouts convert here. Other text that SQL Server's CAST accepts under
        ' its default language, such as slash-separated or month-name forms, throws in this stub.
        If Date.TryParseExact(text, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then Return parsed.ToString("yyyy-MM-dd")
        Throw New FormatException("Conversion failed when converting date and/or time from character string.")
    End Function
End Class
