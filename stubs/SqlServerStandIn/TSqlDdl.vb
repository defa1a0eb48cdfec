' A stand-in for Microsoft SQL Server, not the real server: the DDL the library sends (CREATE,
' ALTER, DROP), run on SQLite. SQLite cannot alter or drop a column in place as T-SQL does, so the
' table is built again; an IDENTITY column is filled by a trigger; a primary key constraint is a
' unique index noted in the __standin table with CREATE FUNCTION's text and CREATE VIEW's.

Partial Friend Class TSqlEngine

    ''' <summary>Types that take no length: Int(4) raises error 1001.</summary>
    Private Shared ReadOnly NoLength As New HashSet(Of String)(
        {"int", "bigint", "smallint", "tinyint", "bit", "datetime", "smalldatetime", "date", "money", "smallmoney",
         "real", "text", "ntext", "image", "uniqueidentifier", "xml", "timestamp", "sql_variant"})

    Private Sub DoCreate(t As List(Of Tok), text As String)
        Dim i As Integer = 2
        Select Case t(1).U()
            Case "TABLE"
                Dim table As String = NameAt(t, i).Last()
                Dim close As Integer = Match(t, i)
                Dim cols As New List(Of (Name As String, Def As String))
                Dim constraints As New List(Of (Integer, Integer))
                For Each r In SplitCommas(t, i + 1, close)
                    If t(r.Item1).IsW("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then constraints.Add(r) Else cols.Add(ColumnDef(t, r.Item1, r.Item2))
                Next
                Run("CREATE TABLE " & Q(table) & " (" & String.Join(", ", cols.Select(Function(c) c.Def)) & ")")
                IdentityTrigger(table)
                For Each r In constraints
                    AddConstraint(table, t, r.Item1, r.Item2)
                Next
            Case "VIEW"
                Dim name As String = NameAt(t, i).Last()
                While Not t(i).IsW("AS")
                    i += 1
                End While
                Run("CREATE VIEW " & Q(name) & " AS " & Tr(t, i + 1, t.Count))
                Run("INSERT INTO __standin (name, xtype, text) VALUES ($p0, 'V', $p1)", name, text)
            Case "FUNCTION", "PROCEDURE", "PROC"
                ' Kept with its text; calling it is not needed.
                Dim name As String = NameAt(t, i).Last()
                If CLng(Scalar("SELECT (SELECT count(*) FROM sqlite_master WHERE name = $p0 COLLATE NOCASE) + (SELECT count(*) FROM __standin WHERE name = $p0)", name)) > 0 Then
                    Throw New TSqlError(2714, "There is already an object named '" & name & "' in the database.")
                End If
                Dim r As Integer = t.FindIndex(Function(k) k.IsW("RETURNS"))
                Dim xtype As String = If(t(1).IsW("FUNCTION"), If(t(r + 1).IsW("TABLE"), "IF", If(t(r + 2).IsW("TABLE"), "TF", "FN")), "P")
                Run("INSERT INTO __standin (name, xtype, text) VALUES ($p0, $p1, $p2)", name, xtype, text)
            Case Else
                ' CREATE [UNIQUE] [CLUSTERED | NONCLUSTERED] INDEX i ON T (C)
                Dim kept As List(Of Tok) = t.Where(Function(k) Not k.IsW("CLUSTERED", "NONCLUSTERED")).ToList()
                Run(Tr(kept, 0, kept.Count))
        End Select
    End Sub

    ''' <summary>
    ''' A column definition, name [type] [(n[, s]) | (MAX)] [IDENTITY[(1,1)]] [COLLATE x] [NOT NULL]
    ''' [DEFAULT v], as SQLite text. An IDENTITY column's declared type begins "identity " and the
    ''' column is left nullable for its trigger to fill; MAX is kept as the length -1.
    ''' </summary>
    Private Function ColumnDef(t As List(Of Tok), x As Integer, y As Integer) As (Name As String, Def As String)
        Dim name As String = t(x).Text
        Dim type As String = t(x + 1).Text.ToLowerInvariant()
        Dim k As Integer = x + 2
        If k < y AndAlso t(k).IsS("(") Then
            Dim close As Integer = Match(t, k)
            Dim args As String = String.Join(",", t.Skip(k + 1).Take(close - k - 1).Where(Function(a) Not a.IsS(",")).Select(Function(a) If(a.IsW("MAX"), "-1", a.Text)))
            If NoLength.Contains(type) Then Throw New TSqlError(1001, "Line 1: Length or precision specification " & args & " is invalid.")
            type &= "(" & args & ")"
            k = close + 1
        End If
        Dim identity As Boolean = False, notNull As Boolean = False, dflt As String = ""
        While k < y
            If t(k).IsW("IDENTITY") Then
                identity = True
                If k + 1 < y AndAlso t(k + 1).IsS("(") Then k = Match(t, k + 1)
            ElseIf t(k).IsW("NOT") AndAlso k + 1 < y AndAlso t(k + 1).IsW("NULL") Then
                notNull = True
                k += 1
            ElseIf t(k).IsW("COLLATE", "CONSTRAINT") Then
                k += 1
            ElseIf t(k).IsW("DEFAULT") Then
                Dim e As Integer = If(t(k + 1).IsS("("), Match(t, k + 1), k + 1)
                dflt = " DEFAULT (" & Tr(t, k + 1, e + 1) & ")"
                k = e
            End If
            k += 1
        End While
        Return (name, Q(name) & " " & If(identity, "identity ", "") & type & If(notNull AndAlso Not identity, " NOT NULL", "") & dflt)
    End Function

    Private Sub IdentityTrigger(table As String)
        For Each r In Run("SELECT name FROM pragma_table_xinfo($p0) WHERE type LIKE 'identity %'", table).Rows
            Dim c As String = Q(CStr(r(0)))
            Run("CREATE TRIGGER " & Q(table & "$identity") & " AFTER INSERT ON " & Q(table) & " WHEN NEW." & c & " IS NULL BEGIN UPDATE " & Q(table) &
                " SET " & c & " = (SELECT ifnull(max(" & c & "), 0) + 1 FROM " & Q(table) & ") WHERE rowid = NEW.rowid; END")
        Next
    End Sub

    ''' <summary>[CONSTRAINT name] PRIMARY KEY [CLUSTERED] (C, …): a unique index noted as the key.</summary>
    Private Sub AddConstraint(table As String, t As List(Of Tok), x As Integer, y As Integer)
        Dim name As String = "PK_" & table
        If t(x).IsW("CONSTRAINT") Then
            name = t(x + 1).Text
            x += 2
        End If
        If Not t(x).IsW("PRIMARY") Then Throw New TSqlError(50000, "The stand-in keeps only PRIMARY KEY constraints.")
        Dim open As Integer = t.FindIndex(x, Function(k) k.IsS("("))
        Dim cols As IEnumerable(Of String) = SplitCommas(t, open + 1, Match(t, open)).Select(Function(r) Q(t(r.Item1).Text))
        Run("CREATE UNIQUE INDEX " & Q(name) & " ON " & Q(table) & " (" & String.Join(", ", cols) & ")")
        Run("INSERT INTO __standin (name, xtype, parent) VALUES ($p0, 'PK', $p1)", name, table)
    End Sub

    Private Function TableColumns(table As String) As List(Of (Name As String, Def As String))
        Return Run("SELECT name, type, ""notnull"", dflt_value FROM pragma_table_xinfo($p0)", table).Rows.Select(
            Function(r) (CStr(r(0)), Q(CStr(r(0))) & " " & CStr(r(1)) & If(CLng(r(2)) = 1, " NOT NULL", "") & If(IsDBNull(r(3)), "", " DEFAULT " & CStr(r(3))))).ToList()
    End Function

    ''' <summary>ALTER TABLE T [WITH NOCHECK] ADD …, ALTER COLUMN …, DROP COLUMN ….</summary>
    Private Sub AlterTable(t As List(Of Tok))
        Dim i As Integer = 2
        Dim given As String = NameAt(t, i).Last()
        Dim table As String = CStr(Scalar("SELECT name FROM sqlite_master WHERE type = 'table' AND name = $p0 COLLATE NOCASE", given))
        If table Is Nothing Then Throw New TSqlError(4902, "Cannot find the object """ & given & """ because it does not exist or you do not have permissions.")
        If t(i).IsW("WITH") Then i += 2
        Dim action As String = t(i).U()
        i += 1
        If action = "ADD" AndAlso t(i).IsW("CONSTRAINT", "PRIMARY") Then
            AddConstraint(table, t, i, t.Count)
            Return
        End If
        If t(i).IsW("COLUMN") Then i += 1
        Dim cols As List(Of (Name As String, Def As String)) = TableColumns(table)
        Dim find = Function(name As String) As Integer
                       Dim at As Integer = cols.FindIndex(Function(c) c.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                       If at < 0 Then Throw New TSqlError(4924, "ALTER TABLE " & action & " COLUMN failed because column '" & name & "' does not exist in table '" & table & "'.")
                       Return at
                   End Function
        Select Case action
            Case "ADD"
                For Each r In SplitCommas(t, i, t.Count)
                    cols.Add(ColumnDef(t, r.Item1, r.Item2))
                Next
            Case "ALTER"
                Dim c = ColumnDef(t, i, t.Count)
                cols(find(c.Name)) = c
            Case "DROP"
                For Each r In SplitCommas(t, i, t.Count)
                    cols.RemoveAt(find(t(r.Item1).Text))
                Next
            Case Else
                Throw New TSqlError(102, "Incorrect syntax near '" & t(i - 1).Text & "'.")
        End Select
        Rebuild(table, cols)
    End Sub

    ''' <summary>Builds the table again with the given columns, keeping its rows, indexes and identity.</summary>
    Private Sub Rebuild(table As String, cols As List(Of (Name As String, Def As String)))
        Dim old As List(Of String) = TableColumns(table).Select(Function(c) c.Name).ToList()
        Dim kept As String = String.Join(", ", cols.Where(Function(c) old.Contains(c.Name, StringComparer.OrdinalIgnoreCase)).Select(Function(c) Q(c.Name)))
        Dim indexes As List(Of Object()) = Run("SELECT sql FROM sqlite_master WHERE type = 'index' AND tbl_name = $p0 AND sql IS NOT NULL", table).Rows
        ' The views that read the table are left to find it under its name again, as in SQL Server.
        Run("PRAGMA legacy_alter_table = ON")
        Run("BEGIN")
        Try
            Run("CREATE TABLE __standin_new (" & String.Join(", ", cols.Select(Function(c) c.Def)) & ")")
            If kept <> "" Then Run("INSERT INTO __standin_new (" & kept & ") SELECT " & kept & " FROM " & Q(table))
            Run("DROP TABLE " & Q(table))
            Run("ALTER TABLE __standin_new RENAME TO " & Q(table))
            For Each ix In indexes
                Try
                    Run(CStr(ix(0)))
                Catch ex As TSqlError
                    ' An index on a dropped column goes with it.
                End Try
            Next
            IdentityTrigger(table)
            Run("COMMIT")
        Catch
            Run("ROLLBACK")
            Throw
        End Try
    End Sub

    Private Sub DoAlter(t As List(Of Tok))
        Select Case t(1).U()
            Case "TABLE"
                AlterTable(t)
            Case "INDEX"
                ' ALTER INDEX [i] ON [dbo].[T] REBUILD | REORGANIZE [PARTITION = n]: it then reports no fragmentation.
                Dim name As String = t(2).Text
                If CLng(Scalar("SELECT count(*) FROM sqlite_master WHERE type = 'index' AND name = $p0 COLLATE NOCASE", name)) = 0 Then
                    Throw New TSqlError(1088, "Cannot find the object """ & name & """ because it does not exist or you do not have permissions.")
                End If
                Run("REINDEX " & Q(name))
                SyncLock server
                    server.Rebuilt.Add(Database & "." & name)
                End SyncLock
            Case "DATABASE"
                ' ALTER DATABASE db SET RECOVERY SIMPLE | FULL [WITH NO_WAIT]: kept as the database's recovery model.
                RequireDb(t(2).Text)
                Dim k As Integer = t.FindIndex(Function(x) x.IsW("RECOVERY"))
                If k > 0 Then
                    SyncLock server
                        server.RecoveryModels(t(2).Text) = t(k + 1).U()
                    End SyncLock
                End If
            Case Else
                Throw New TSqlError(102, "Incorrect syntax near '" & t(1).Text & "'.")
        End Select
    End Sub

    ''' <summary>DROP TABLE | VIEW | INDEX (T.i) | FUNCTION | PROCEDURE name, ….</summary>
    Private Sub DoDrop(t As List(Of Tok))
        Dim kind As String = t(1).U()
        For Each r In SplitCommas(t, 2, t.Count)
            Dim k As Integer = r.Item1
            Dim name As String = NameAt(t, k).Last()
            Select Case kind
                Case "TABLE", "VIEW", "INDEX"
                    Run("DROP " & kind & " " & Q(name))
                    Run("DELETE FROM __standin WHERE name = $p0 OR parent = $p0", name)
                Case "FUNCTION", "PROCEDURE", "PROC"
                    If Run("DELETE FROM __standin WHERE name = $p0 AND xtype IN ('IF', 'TF', 'FN', 'P')", name).Count = 0 Then
                        Throw New TSqlError(3701, "Cannot drop the " & kind.ToLowerInvariant() & " '" & name & "', because it does not exist or you do not have permission.")
                    End If
                Case Else
                    Throw New TSqlError(102, "Incorrect syntax near '" & t(1).Text & "'.")
            End Select
        Next
    End Sub

End Class
