' A stand-in for Microsoft SQL Server, not the real server: it splits a T-SQL batch into
' statements and runs each on the session's SQLite database, after the few rewrites that the T-SQL
' the library sends needs. It runs that T-SQL and no more.

Public Class TSqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

''' <summary>What one statement gives back: rows (when Names is not empty) and a row count.</summary>
Friend Class ResultSet
    Public ReadOnly Names As New List(Of String)
    Public ReadOnly Rows As New List(Of Object())
    Public Count As Long = -1
End Class

Friend Enum TK
    Word
    Ident
    Str
    Num
    Var
    Sym
End Enum

Friend Class Tok
    Public Kind As TK, Text As String, Pos As Integer, EndPos As Integer
    Public Function IsW(ParamArray words As String()) As Boolean
        Return Kind = TK.Word AndAlso words.Contains(Text, StringComparer.OrdinalIgnoreCase)
    End Function
    Public Function IsS(sym As String) As Boolean
        Return Kind = TK.Sym AndAlso Text = sym
    End Function
    Public Function U() As String
        Return If(Kind = TK.Word, Text.ToUpperInvariant(), "")
    End Function
End Class

''' <summary>A statement: its tokens (for IF, the condition), and the statements it holds.</summary>
Friend Class Stmt
    Public Head As String
    Public Toks As List(Of Tok)
    Public Body As New List(Of Stmt)
    Public ElseBody As Stmt
    Public Text As String
End Class

Partial Friend Class TSqlEngine
    Implements IDisposable

    Private Shared ReadOnly Starters As New HashSet(Of String)(
        {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "DECLARE", "SET", "IF", "ELSE",
         "BEGIN", "END", "EXEC", "EXECUTE", "USE", "BACKUP", "DBCC", "PRINT"})
    Private Shared ReadOnly Comparisons As String() = {"=", "<>", "!=", "<", ">", "<=", ">="}
    Private ReadOnly server As StandInServer
    Private cn As SqliteConnection
    Private ReadOnly vars As New Dictionary(Of String, Object)
    Private ReadOnly attached As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public Database As String
    Public Results As New List(Of ResultSet)

    Public Sub New(server As StandInServer, db As String)
        Me.server = server
        Open(db)
    End Sub

    ''' <summary>Makes db the current database; its file is made on first use.</summary>
    Public Sub Open(db As String)
        cn?.Dispose()
        attached.Clear()
        Database = db
        cn = New SqliteConnection("Data Source=" & DbFile(db) & ";Pooling=False")
        cn.Open()
        Run("CREATE TABLE IF NOT EXISTS __standin (name TEXT COLLATE NOCASE, xtype TEXT, parent TEXT COLLATE NOCASE, text TEXT)")
        RegisterFunctions()
    End Sub

    Private Function DbFile(db As String) As String
        Dim found As String = IO.Directory.GetFiles(server.DataFolder, "*.db").FirstOrDefault(
            Function(f) IO.Path.GetFileNameWithoutExtension(f).Equals(db, StringComparison.OrdinalIgnoreCase))
        Return If(found, IO.Path.Combine(server.DataFolder, db & ".db"))
    End Function

    ''' <summary>Raises error 911 when db has no file.</summary>
    Private Sub RequireDb(db As String)
        If Not IO.File.Exists(DbFile(db)) Then Throw New TSqlError(911, "Database '" & db & "' does not exist. Make sure that the name is entered correctly.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cn?.Dispose()
    End Sub

    ''' <summary>Runs a batch; params are sp_executesql's values, which the batch sees as variables.</summary>
    Public Sub RunBatch(sql As String, params As Dictionary(Of String, Object))
        Results = New List(Of ResultSet)
        vars.Clear()
        If params IsNot Nothing Then
            For Each kv In params
                vars(kv.Key.ToLowerInvariant()) = kv.Value
            Next
        End If
        Dim toks As List(Of Tok) = Tokenize(sql)
        Dim i As Integer = 0
        For Each s In ParseList(toks, i, False, sql)
            Exec(s)
        Next
    End Sub

#Region "Tokens and statements"

    Private Shared Function Tokenize(s As String) As List(Of Tok)
        Dim list As New List(Of Tok)
        Dim i As Integer = 0, n As Integer = s.Length
        While i < n
            Dim c As Char = s(i), st As Integer = i
            Dim nx As Char = If(i + 1 < n, s(i + 1), ChrW(0))
            Dim kind As TK, text As String
            If Char.IsWhiteSpace(c) Then
                i += 1
                Continue While
            ElseIf c = "-"c AndAlso nx = "-"c Then
                i = s.IndexOf(vbLf, i)
                If i < 0 Then i = n
                Continue While
            ElseIf c = "/"c AndAlso nx = "*"c Then
                ' Nested block comments end at the first closing pair of characters here. SQL
                ' Server nests them, so an inner opening pair needs its own closing pair there.
                i = s.IndexOf("*/", i + 2)
                i = If(i < 0, n, i + 2)
                Continue While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                If c <> "'"c Then i += 1
                kind = TK.Str : text = ReadQuoted(s, i, "'"c)
            ElseIf c = "["c OrElse c = """"c Then
                ' A double-quoted run is always read as an identifier here, whatever the session's
                ' QUOTED_IDENTIFIER setting is. SQL Server reads it as a string when that option
                ' is OFF.
                kind = TK.Ident : text = ReadQuoted(s, i, If(c = "["c, "]"c, """"c))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                While i < n AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c)
                    i += 1
                End While
                kind = TK.Num : text = s.Substring(st, i - st)
            ElseIf Char.IsLetter(c) OrElse "_@#".Contains(c) Then
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(s(i)) OrElse "_@#$".Contains(s(i)))
                    i += 1
                End While
                text = s.Substring(st, i - st) : kind = If(c = "@"c, TK.Var, TK.Word)
            Else
                Dim two As String = c & nx
                text = If(Comparisons.Contains(two), two, c.ToString())
                i += text.Length : kind = TK.Sym
            End If
            list.Add(New Tok With {.Kind = kind, .Text = text, .Pos = st, .EndPos = i})
        End While
        Return list
    End Function

    ''' <summary>Reads '…', […] or "…" from the opening character at i; a doubled closing character stands for one.</summary>
    Private Shared Function ReadQuoted(s As String, ByRef i As Integer, close As Char) As String
        Dim sb As New StringBuilder
        i += 1
        Do
            Dim j As Integer = s.IndexOf(close, i)
            If j < 0 Then Throw New TSqlError(105, "Unclosed quotation mark after the character string '" & s.Substring(i) & "'.")
            sb.Append(s, i, j - i)
            i = j + 1
            If i < s.Length AndAlso s(i) = close Then
                sb.Append(close)
                i += 1
            Else
                Return sb.ToString()
            End If
        Loop
    End Function

    Private Shared Function ParseList(t As List(Of Tok), ByRef i As Integer, inBlock As Boolean, sql As String) As List(Of Stmt)
        Dim list As New List(Of Stmt)
        While i < t.Count
            If t(i).IsS(";") Then
                i += 1
            ElseIf inBlock AndAlso t(i).IsW("END") Then
                i += 1
                Return list
            Else
                list.Add(ParseOne(t, i, sql))
            End If
        End While
        If inBlock Then Throw New TSqlError(102, "Incorrect syntax near the end of the batch: END is missing.")
        Return list
    End Function

    Private Shared Function ParseOne(t As List(Of Tok), ByRef i As Integer, sql As String) As Stmt
        Dim s As New Stmt With {.Head = t(i).U()}
        Dim start As Integer = i
        Select Case s.Head
            Case "IF"
                Dim e As Integer = StmtEnd(t, i + 1, "IF")
                s.Toks = t.GetRange(i + 1, e - i - 1)
                i = e
                If i >= t.Count Then Throw New TSqlError(102, "Incorrect syntax near the end of the IF.")
                s.Body.Add(ParseOne(t, i, sql))
                While i < t.Count AndAlso t(i).IsS(";")
                    i += 1
                End While
                If i < t.Count AndAlso t(i).IsW("ELSE") Then
                    i += 1
                    s.ElseBody = ParseOne(t, i, sql)
                End If
            Case "BEGIN"
                i += 1
                s.Body = ParseList(t, i, True, sql)
            Case Else
                Dim e As Integer = StmtEnd(t, i + 1, s.Head)
                s.Toks = t.GetRange(i, e - i)
                i = e
        End Select
        s.Text = sql.Substring(t(start).Pos, t(i - 1).EndPos - t(start).Pos)
        Return s
    End Function

    ''' <summary>
    ''' Where the statement that begins with head ends: at a ";" or at the keyword that begins the
    ''' next statement, outside brackets and CASE … END.
    ''' </summary>
    Private Shared Function StmtEnd(t As List(Of Tok), j As Integer, head As String) As Integer
        Dim depth As Integer = 0, cases As Integer = 0, seenSelect As Boolean = False
        While j < t.Count
            Dim k As Tok = t(j)
            If k.IsS("(") Then depth += 1
            If k.IsS(")") Then depth -= 1
            If depth = 0 AndAlso k.IsS(";") Then Exit While
            Dim u As String = k.U()
            If depth = 0 AndAlso u <> "" Then
                If u = "CASE" Then
                    cases += 1
                ElseIf u = "END" AndAlso cases > 0 Then
                    cases -= 1
                ElseIf cases = 0 AndAlso Starters.Contains(u) Then
                    Dim prev As String = If(j > 0, t(j - 1).U(), "")
                    Dim goesOn As Boolean
                    Select Case u
                        Case "SELECT" : goesOn = {"UNION", "ALL", "AS", "EXCEPT", "INTERSECT"}.Contains(prev) OrElse (head = "INSERT" AndAlso Not seenSelect)
                        Case "SET" : goesOn = head = "UPDATE" OrElse head = "ALTER"
                        Case "ALTER", "DROP" : goesOn = head = "ALTER"
                    End Select
                    If Not goesOn Then Exit While
                End If
                If u = "SELECT" OrElse u = "VALUES" Then seenSelect = True
            End If
            j += 1
        End While
        Return j
    End Function

    ''' <summary>The index of the ")" that closes the "(" at i.</summary>
    Private Shared Function Match(t As List(Of Tok), i As Integer) As Integer
        Dim depth As Integer = 0
        For j As Integer = i To t.Count - 1
            If t(j).IsS("(") Then depth += 1
            If t(j).IsS(")") Then depth -= 1
            If depth = 0 Then Return j
        Next
        Throw New TSqlError(102, "Incorrect syntax: a ')' is missing.")
    End Function

    ''' <summary>The ranges between the commas of t(a … b-1) that lie outside brackets.</summary>
    Private Shared Function SplitCommas(t As List(Of Tok), a As Integer, b As Integer) As List(Of (Integer, Integer))
        Dim list As New List(Of (Integer, Integer))
        Dim depth As Integer = 0, st As Integer = a
        For j As Integer = a To b - 1
            If t(j).IsS("(") Then depth += 1
            If t(j).IsS(")") Then depth -= 1
            If depth = 0 AndAlso t(j).IsS(",") Then
                list.Add((st, j))
                st = j + 1
            End If
        Next
        If st < b Then list.Add((st, b))
        Return list
    End Function

    ''' <summary>Reads a dotted name such as [db].dbo.T or db..T from t(i) on and returns its parts.</summary>
    Private Shared Function NameAt(t As List(Of Tok), ByRef i As Integer) As List(Of String)
        Dim parts As New List(Of String) From {t(i).Text}
        i += 1
        While i + 1 < t.Count AndAlso t(i).IsS(".")
            If t(i + 1).IsS(".") Then
                parts.Add("")
                i += 1
            ElseIf t(i + 1).Kind = TK.Word OrElse t(i + 1).Kind = TK.Ident Then
                parts.Add(t(i + 1).Text)
                i += 2
            Else
                Exit While
            End If
        End While
        Return parts
    End Function

    Private Shared Function Q(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

#End Region

#Region "T-SQL to SQLite"

    ''' <summary>
    ''' Writes t(a … b-1) as SQLite: [names] quoted, dbo. dropped, catalog views read from tables
    ''' built for the statement, other databases attached, N'…' as '…', IsNull as ifnull, CONVERT as
    ''' CAST, + as || where it joins text, [Alias]= expr as expr AS "Alias", Top 100 Percent
    ''' dropped, (MAX) dropped, and a quoted number beside a comparison written as a number, as
    ''' T-SQL converts it.
    ''' </summary>
    Private Function Tr(t As List(Of Tok), a As Integer, b As Integer) As String
        Dim sb As New StringBuilder
        Dim i As Integer = a
        While i < b
            Dim k As Tok = t(i)
            Select Case k.Kind
                Case TK.Str
                    Dim besideComparison As Boolean = (i > a AndAlso t(i - 1).Kind = TK.Sym AndAlso Comparisons.Contains(t(i - 1).Text)) OrElse
                                                      (i + 1 < b AndAlso t(i + 1).Kind = TK.Sym AndAlso Comparisons.Contains(t(i + 1).Text))
                    sb.Append(If(besideComparison AndAlso Regex.IsMatch(k.Text, "^-?\d+$"), k.Text, "'" & k.Text.Replace("'", "''") & "'"))
                Case TK.Var
                    sb.Append(VarName(k.Text))
                Case TK.Num
                    sb.Append(k.Text)
                Case TK.Sym
                    If k.Text = "+" Then
                        sb.Append(If(JoinsText(t, i, a, b), "||", "+"))
                    ElseIf k.Text = "(" AndAlso i + 2 < b AndAlso t(i + 1).IsW("MAX") AndAlso t(i + 2).IsS(")") Then
                        i += 2
                    Else
                        sb.Append(k.Text)
                    End If
                Case Else
                    If k.IsW("SELECT") Then
                        i = TrSelect(t, i, b, sb)
                        Continue While
                    ElseIf k.IsW("ISNULL") AndAlso i + 1 < b AndAlso t(i + 1).IsS("(") Then
                        sb.Append("ifnull")
                    ElseIf k.IsW("CONVERT") AndAlso i + 1 < b AndAlso t(i + 1).IsS("(") Then
                        ' CONVERT(type, expr [, style]) is CAST(expr AS type).
                        Dim args As List(Of (Integer, Integer)) = SplitCommas(t, i + 2, Match(t, i + 1))
                        sb.Append("CAST(" & Tr(t, args(1).Item1, args(1).Item2) & " AS " & t(args(0).Item1).Text & ")")
                        i = Match(t, i + 1)
                    Else
                        sb.Append(TrName(t, i)).Append(" ")
                        Continue While
                    End If
            End Select
            sb.Append(" ")
            i += 1
        End While
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Whether the + at i joins text rather than adding numbers: it does when a quoted string, or a
    ''' variable that holds text, stands in the same run of operands, outside brackets and CASE … END.
    ''' </summary>
    Private Function JoinsText(t As List(Of Tok), i As Integer, a As Integer, b As Integer) As Boolean
        Dim ends As String() = Comparisons.Concat({",", ";"}).ToArray()
        Dim stops As String() = {"AND", "OR", "NOT", "WHEN", "THEN", "ELSE", "FROM", "WHERE", "AS", "SELECT", "ON", "IS", "IN", "LIKE", "BETWEEN", "BY", "SET", "VALUES"}
        For Each dir As Integer In {-1, 1}
            Dim depth As Integer = 0
            Dim j As Integer = i + dir
            While j >= a AndAlso j < b
                Dim k As Tok = t(j)
                If k.IsS("(") OrElse k.IsW("CASE") Then depth += dir
                If k.IsS(")") OrElse k.IsW("END") Then depth -= dir
                If depth < 0 Then Exit While
                If depth = 0 Then
                    If k.Kind = TK.Str OrElse (k.Kind = TK.Var AndAlso TypeOf vars.GetValueOrDefault(k.Text.Substring(1).ToLowerInvariant()) Is String) Then Return True
                    If (k.Kind = TK.Sym AndAlso ends.Contains(k.Text)) OrElse stops.Contains(k.U()) Then Exit While
                End If
                j += dir
            End While
        Next
        Return False
    End Function

    Private Function VarName(name As String) As String
        Dim key As String = name.Substring(1).ToLowerInvariant()
        If Not vars.ContainsKey(key) Then Throw New TSqlError(137, "Must declare the scalar variable """ & name & """.")
        Return "@" & key
    End Function

    ''' <summary>The select list from the SELECT at i; returns where the list ends.</summary>
    Private Function TrSelect(t As List(Of Tok), i As Integer, b As Integer, sb As StringBuilder) As Integer
        sb.Append("SELECT ")
        Dim j As Integer = SelectListStart(t, i, sb)
        Dim e As Integer = SelectListEnd(t, j, b)
        Dim items As New List(Of String)
        For Each r In SplitCommas(t, j, e)
            If r.Item2 - r.Item1 >= 3 AndAlso (t(r.Item1).Kind = TK.Word OrElse t(r.Item1).Kind = TK.Ident) AndAlso t(r.Item1 + 1).IsS("=") Then
                items.Add(Tr(t, r.Item1 + 2, r.Item2) & " AS " & Q(t(r.Item1).Text))
            Else
                items.Add(Tr(t, r.Item1, r.Item2))
            End If
        Next
        sb.Append(String.Join(", ", items)).Append(" ")
        Return e
    End Function

    ''' <summary>Skips DISTINCT and TOP n PERCENT after the SELECT at i.</summary>
    Private Shared Function SelectListStart(t As List(Of Tok), i As Integer, Optional sb As StringBuilder = Nothing) As Integer
        Dim j As Integer = i + 1
        If j < t.Count AndAlso t(j).IsW("DISTINCT") Then
            sb?.Append("DISTINCT ")
            j += 1
        End If
        ' TOP with any n followed by PERCENT is dropped, so every row comes back. SQL Server
        ' returns only that share of the rows. TOP without PERCENT is left for SQLite to read.
        If j + 2 < t.Count AndAlso t(j).IsW("TOP") AndAlso t(j + 2).IsW("PERCENT") Then j += 3
        Return j
    End Function

    Private Shared Function SelectListEnd(t As List(Of Tok), j As Integer, b As Integer) As Integer
        Dim depth As Integer = 0
        While j < b
            If t(j).IsS("(") Then depth += 1
            If t(j).IsS(")") Then
                If depth = 0 Then Exit While
                depth -= 1
            End If
            If depth = 0 AndAlso t(j).IsW("FROM", "INTO", "WHERE", "GROUP", "ORDER", "UNION", "HAVING", "EXCEPT", "INTERSECT") Then Exit While
            j += 1
        End While
        Return j
    End Function

    ''' <summary>
    ''' A name from t(i) on, written for SQLite; i moves past it. A catalog view is read from the
    ''' table built for it in this statement, and a name in another database from that database,
    ''' attached.
    ''' </summary>
    Private Function TrName(t As List(Of Tok), ByRef i As Integer) As String
        Dim first As Tok = t(i)
        Dim p As List(Of String) = NameAt(t, i)
        Dim name As String = p.Last()
        Dim schema As String = If(p.Count >= 2, p(p.Count - 2).ToLowerInvariant(), "")
        Dim db As String = If(p.Count >= 3 AndAlso p(p.Count - 3) <> "", p(p.Count - 3), Database)
        Dim system As Boolean = schema = "sys" OrElse schema = "information_schema"
        If p.Count = 2 AndAlso schema <> "dbo" AndAlso Not system Then Return Q(p(0)) & "." & Q(name)
        Dim other As Boolean = Not db.Equals(Database, StringComparison.OrdinalIgnoreCase)
        If other Then Attach(db)
        Dim view As String = If(system, schema & ".", "") & name.ToLowerInvariant()
        If CatalogViews.Contains(view) Then
            ' SQL Server 2005 and later have no sysproperties.
            If view = "sysproperties" AndAlso Val(server.Version) >= 9 Then Throw New TSqlError(208, "Invalid object name 'sysproperties'.")
            needs.Add((db, view))
            If i < t.Count AndAlso t(i).IsS("(") Then i = Match(t, i) + 1
            Return Q(db & "$" & view)
        End If
        If other Then Return Q(db) & "." & Q(name)
        Return If(p.Count = 1 AndAlso first.Kind = TK.Word, name, Q(name))
    End Function

    Private Sub Attach(db As String)
        If attached.Contains(db) Then Return
        RequireDb(db)
        Run("ATTACH DATABASE $p0 AS " & Q(db), DbFile(db))
        attached.Add(db)
    End Sub

#End Region

#Region "Running SQL"

    ''' <summary>
    ''' Runs SQLite text with the batch's variables and the values $p0, $p1 … bound, after building
    ''' the catalog tables it reads.
    ''' </summary>
    Private Function Run(sql As String, ParamArray args As Object()) As ResultSet
        BuildCatalogs(sql)
        Using cmd As SqliteCommand = cn.CreateCommand()
            cmd.CommandText = sql
            For Each kv In vars
                cmd.Parameters.AddWithValue("@" & kv.Key, If(kv.Value, DBNull.Value))
            Next
            For n As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("$p" & n, If(args(n), DBNull.Value))
            Next
            Try
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    Dim rs As New ResultSet
                    For c As Integer = 0 To rd.FieldCount - 1
                        ' An expression with no alias has no name, as in SQL Server; an alias keeps its name, whatever it holds.
                        Dim name As String = rd.GetName(c)
                        rs.Names.Add(If(Regex.IsMatch(name, "^[\p{L}_#][\p{L}\p{N}_#$@]*$") OrElse sql.Contains("AS " & Q(name), StringComparison.OrdinalIgnoreCase), name, ""))
                    Next
                    While rd.Read()
                        Dim row(rd.FieldCount - 1) As Object
                        rd.GetValues(row)
                        rs.Rows.Add(row)
                    End While
                    rs.Count = If(rd.FieldCount > 0, rs.Rows.Count, rd.RecordsAffected)
                    Return rs
                End Using
            Catch ex As SqliteException
                Throw SqlError(ex)
            End Try
        End Using
    End Function

    Private Function Scalar(sql As String, ParamArray args As Object()) As Object
        Dim rs As ResultSet = Run(sql, args)
        If rs.Rows.Count = 0 OrElse IsDBNull(rs.Rows(0)(0)) Then Return Nothing
        Return rs.Rows(0)(0)
    End Function

    Private Shared ReadOnly ErrorForms As (String, Integer, String)() = {
        ("^no such table: (?:\w+\.)?(.+)$", 208, "Invalid object name '{0}'."),
        ("^no such column: (.+)$", 207, "Invalid column name '{0}'."),
        ("^\w+ (.+) already exists$", 2714, "There is already an object named '{0}' in the database."),
        ("^NOT NULL constraint failed: (.+)$", 515, "Cannot insert the value NULL into column '{0}'; column does not allow nulls."),
        ("^UNIQUE constraint failed: (.+)$", 2627, "Violation of UNIQUE KEY constraint. Cannot insert duplicate key in '{0}'."),
        ("^near ""(.+)"": syntax error$", 102, "Incorrect syntax near '{0}'.")}

    ''' <summary>The SQL Server error that stands for an SQLite error.</summary>
    Private Shared Function SqlError(ex As SqliteException) As TSqlError
        Dim text As String = Regex.Match(ex.Message, "^SQLite Error \d+: '(.*)'\.$", RegexOptions.Singleline).Groups(1).Value
        If text = "" Then text = ex.Message
        For Each f In ErrorForms
            Dim m As Match = Regex.Match(text, f.Item1)
            If m.Success Then Return New TSqlError(f.Item2, String.Format(f.Item3, m.Groups(1).Value))
        Next
        ' Any other SQLite error gets number 50000 with SQLite's own text. SQL Server would raise
        ' its own specific number and message for the same fault.
        Return New TSqlError(50000, text)
    End Function

#End Region

#Region "Statements"

    Private Sub Exec(s As Stmt)
        Dim t As List(Of Tok) = s.Toks
        Select Case s.Head
            Case "IF"
                If CLng(Scalar("SELECT CASE WHEN " & Tr(t, 0, t.Count) & " THEN 1 ELSE 0 END")) = 1 Then
                    Exec(s.Body(0))
                ElseIf s.ElseBody IsNot Nothing Then
                    Exec(s.ElseBody)
                End If
            Case "BEGIN"
                For Each x In s.Body
                    Exec(x)
                Next
            Case "DECLARE"
                For Each r In SplitCommas(t, 1, t.Count)
                    Dim j As Integer = r.Item1 + 1
                    While j < r.Item2 AndAlso Not t(j).IsS("=")
                        j += 1
                    End While
                    ' The declared type is skipped. The variable holds whatever SQLite gives for
                    ' the initial value, or Nothing, and later assignments are not converted to
                    ' the declared type as SQL Server converts them.
                    vars(t(r.Item1).Text.Substring(1).ToLowerInvariant()) = If(j < r.Item2, Scalar("SELECT " & Tr(t, j + 1, r.Item2)), Nothing)
                Next
            Case "SET"
                ' SET @v = expr; a SET of a session option is taken and does nothing here.
                If t.Count > 3 AndAlso t(1).Kind = TK.Var AndAlso t(2).IsS("=") Then
                    vars(VarName(t(1).Text).Substring(1)) = Scalar("SELECT " & Tr(t, 3, t.Count))
                End If
            Case "SELECT" : DoSelect(t)
            Case "INSERT", "UPDATE", "DELETE" : Results.Add(Run(Tr(t, 0, t.Count)))
            Case "CREATE" : DoCreate(t, s.Text)
            Case "ALTER" : DoAlter(t)
            Case "DROP" : DoDrop(t)
            Case "EXEC", "EXECUTE" : DoExec(t, 1)
            Case "USE"
                Dim db As String = t(1).Text
                RequireDb(db)
                Open(db)
            Case "BACKUP"
                ' SQLite keeps no transaction log, so there is nothing to back up or truncate; the database must be there.
                RequireDb(t(2).Text)
            ' PRINT is parsed and does nothing. SQL Server sends its text to the client as an
            ' informational message.
            Case "PRINT"
            Case "DBCC"
                ' SHRINKFILE and SHRINKDATABASE give back free space: VACUUM.
                If t.Count > 3 AndAlso t(1).IsW("SHRINKDATABASE") AndAlso Not t(3).Text.Equals(Database, StringComparison.OrdinalIgnoreCase) Then
                    Attach(t(3).Text)
                    Run("VACUUM " & Q(t(3).Text))
                ElseIf t.Count > 1 AndAlso t(1).IsW("SHRINKFILE", "SHRINKDATABASE") Then
                    Run("VACUUM")
                End If
            Case Else
                ' A batch may begin with a procedure's name alone.
                If t(0).Kind = TK.Word OrElse t(0).Kind = TK.Ident Then DoExec(t, 0) Else Throw New TSqlError(102, "Incorrect syntax near '" & t(0).Text & "'.")
        End Select
    End Sub

    Private Sub DoSelect(t As List(Of Tok))
        Dim j As Integer = SelectListStart(t, 0)
        If j + 1 < t.Count AndAlso t(j).Kind = TK.Var AndAlso t(j + 1).IsS("=") Then
            AssignSelect(t, j)
            Return
        End If
        Dim into As Integer = SelectListEnd(t, j, t.Count)
        If into < t.Count AndAlso t(into).IsW("INTO") Then
            ' SELECT … INTO T FROM …: a new table of the rows.
            Dim k As Integer = into + 1
            Dim target As String = TrName(t, k)
            Dim rest As List(Of Tok) = t.Take(into).Concat(t.Skip(k)).ToList()
            Results.Add(Run("CREATE TABLE " & target & " AS " & Tr(rest, 0, rest.Count)))
            Return
        End If
        Results.Add(Run(Tr(t, 0, t.Count)))
    End Sub

    ''' <summary>
    ''' SELECT @v = expr … FROM …: assigns row by row in the query's order, each row seeing the
    ''' value the row before left, by reading one row at a time with the variables as they stand.
    ''' </summary>
    Private Sub AssignSelect(t As List(Of Tok), j As Integer)
        Dim e As Integer = SelectListEnd(t, j, t.Count)
        Dim items As List(Of (Integer, Integer)) = SplitCommas(t, j, e)
        Dim exprs As String = String.Join(", ", items.Select(Function(r) Tr(t, r.Item1 + 2, r.Item2)))
        Dim rest As String = Tr(t, e, t.Count)
        Dim rowCount As Long = If(rest.Trim() = "", 1, CLng(Scalar("SELECT count(*) FROM (SELECT " & exprs & " " & rest & ")")))
        For n As Long = 0 To rowCount - 1
            Dim row As Object() = Run("SELECT " & exprs & " " & rest & If(rest.Trim() = "", "", " LIMIT 1 OFFSET " & n)).Rows(0)
            For c As Integer = 0 To items.Count - 1
                Dim name As String = VarName(t(items(c).Item1).Text).Substring(1)
                vars(name) = If(IsDBNull(row(c)), Nothing, row(c))
            Next
        Next
    End Sub

    Private Sub DoExec(t As List(Of Tok), i As Integer)
        Dim proc As String = NameAt(t, i).Last().ToLowerInvariant()
        Dim named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim byPlace As New List(Of Object)
        For Each r In SplitCommas(t, i, t.Count)
            If t(r.Item1).Kind = TK.Var AndAlso r.Item2 - r.Item1 > 2 AndAlso t(r.Item1 + 1).IsS("=") Then
                named(t(r.Item1).Text) = Scalar("SELECT " & Tr(t, r.Item1 + 2, r.Item2))
            Else
                byPlace.Add(Scalar("SELECT " & Tr(t, r.Item1, r.Item2)))
            End If
        Next
        Dim arg = Function(name As String, place As Integer) As String
                      If named.ContainsKey(name) Then Return named(name)
                      Return If(place < byPlace.Count, byPlace(place), Nothing)
                  End Function
        Dim linked As Dictionary(Of String, String) = server.LinkedServers
        Dim srv As String = arg(If(proc = "sp_addlinkedsrvlogin", "@rmtsrvname", "@server"), 0)
        SyncLock server
            Select Case proc
                Case "sp_databases"
                    Dim rs As New ResultSet
                    rs.Names.AddRange({"DATABASE_NAME", "DATABASE_SIZE", "REMARKS"})
                    For Each f In IO.Directory.GetFiles(server.DataFolder, "*.db").OrderBy(Function(x) x)
                        rs.Rows.Add({IO.Path.GetFileNameWithoutExtension(f), CLng(New IO.FileInfo(f).Length \ 1024), DBNull.Value})
                    Next
                    rs.Count = rs.Rows.Count
                    Results.Add(rs)
                Case "sp_addlinkedserver"
                    If linked.ContainsKey(srv) Then Throw New TSqlError(15028, "The server '" & srv & "' already exists.")
                    ' Only the name is recorded. The provider, data source and other arguments are
                    ' ignored and no connection is ever made, whereas SQL Server stores them and
                    ' uses them to reach the remote server.
                    linked(srv) = Nothing
                Case "sp_addlinkedsrvlogin", "sp_dropserver"
                    If Not linked.ContainsKey(srv) Then Throw New TSqlError(15015, "The server '" & srv & "' does not exist. Use sp_helpserver to show available servers.")
                    If proc = "sp_addlinkedsrvlogin" Then
                        ' Only the remote user name is kept. @useself, @locallogin and
                        ' @rmtpassword are ignored here, while SQL Server stores the whole login
                        ' mapping.
                        linked(srv) = arg("@rmtuser", 3)
                    ElseIf linked(srv) IsNot Nothing AndAlso Not "droplogins".Equals(arg("@droplogins", 1), StringComparison.OrdinalIgnoreCase) Then
                        Throw New TSqlError(15190, "There are still remote logins or linked logins for the server '" & srv & "'.")
                    Else
                        linked.Remove(srv)
                    End If
                Case Else
                    ' Only sp_databases, sp_addlinkedserver, sp_addlinkedsrvlogin and
                    ' sp_dropserver are known. Any other procedure, system procedures such as
                    ' sp_helpserver included, raises 2812 here, where SQL Server would run it.
                    Throw New TSqlError(2812, "Could not find stored procedure '" & proc & "'.")
            End Select
        End SyncLock
    End Sub

#End Region

End Class
