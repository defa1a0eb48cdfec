' A stand-in for Microsoft SQL Server, not the real server: the old catalog views (sysobjects,
' syscolumns, …) and the sys and INFORMATION_SCHEMA views the library reads, built from the SQLite schema of a database
' for each statement that reads them, and the catalog functions (OBJECT_ID, OBJECTPROPERTY,
' COLUMNPROPERTY) and the others the library calls (SERVERPROPERTY, QUOTENAME, DB_ID).

Partial Friend Class TSqlEngine

    Private Shared ReadOnly CatalogViews As New HashSet(Of String)(
        {"sysobjects", "syscolumns", "systypes", "syscomments", "sysindexes", "sysindexkeys", "sysproperties",
         "sys.servers", "sys.indexes", "sys.tables", "sys.schemas", "sys.partitions", "sys.dm_db_index_physical_stats", "sys.extended_properties",
         "information_schema.columns", "information_schema.table_constraints", "information_schema.key_column_usage"})

    ''' <summary>Name, xusertype, length, precision and scale ("-" for NULL) as SQL Server reports them.</summary>
    Private Shared ReadOnly TypeRows As String()() = New String() {
        "int 56 4 10 0", "bigint 127 8 19 0", "smallint 52 2 5 0", "tinyint 48 1 3 0", "bit 104 1 1 0",
        "datetime 61 8 23 3", "smalldatetime 58 4 16 0", "date 40 3 10 0", "money 60 8 19 4", "smallmoney 122 4 10 4",
        "float 62 8 53 -", "real 59 4 24 -", "decimal 106", "numeric 108", "char 175", "varchar 167", "binary 173",
        "varbinary 165", "nchar 239", "nvarchar 231", "text 35 16 2147483647 -", "ntext 99 16 1073741823 -",
        "image 34 16 2147483647 -", "uniqueidentifier 36 16 - -", "sql_variant 98 8016 - -", "xml 241 -1 - -", "timestamp 189 8 - -"}.Select(Function(r) r.Split(" "c)).ToArray()

    Private Class CatObject
        Public Id As Long, Name As String, XType As String, Parent As Long, Text As String
    End Class

    Private Class CatColumn
        Public ObjId As Long, Name As String, ColId As Integer, Type As String, XUserType As Object, Length As Object, Prec As Object, Scale As Object
        Public Nullable As Integer, Identity As Integer, DefaultId As Long
    End Class

    Private Class CatIndex
        Public ObjId As Long, IndId As Integer, Name As String, ColIds As List(Of Integer)
    End Class

    Private Class Catalog
        Public ReadOnly Objects As New List(Of CatObject), Columns As New List(Of CatColumn), Indexes As New List(Of CatIndex)
    End Class

    ''' <summary>The (database, view) pairs the statement being written reads.</summary>
    Private ReadOnly needs As New HashSet(Of (String, String))
    Private ReadOnly catalogs As New Dictionary(Of String, Catalog)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>An object's id: a hash of its name, the same in every session.</summary>
    Private Shared Function ObjectId(name As String) As Long
        ' SQL Server assigns an id when an object is made, but here the id depends only on the
        ' name, so a table dropped and made again keeps its id.
        Dim h As ULong = 2166136261UL
        For Each ch As Char In name.ToLowerInvariant()
            h = ((h Xor CULng(AscW(ch))) * 16777619UL) And &HFFFFFFFFUL
        Next
        Return Math.Max(1L, CLng(h And &H7FFFFFFFUL))
    End Function

    Private Sub BuildCatalogs(sql As String)
        If Regex.IsMatch(sql, "\b(OBJECT_ID|OBJECTPROPERTY|COLUMNPROPERTY)\s*\(", RegexOptions.IgnoreCase) Then needs.Add((Database, ""))
        If needs.Count = 0 Then Return
        Dim list As List(Of (String, String)) = needs.ToList()
        needs.Clear()
        catalogs.Clear()
        For Each n In list
            If Not catalogs.ContainsKey(n.Item1) Then catalogs(n.Item1) = LoadCatalog(n.Item1)
            If n.Item2 <> "" Then FillCatalog(n.Item1, n.Item2, catalogs(n.Item1))
        Next
    End Sub

    Private Function LoadCatalog(db As String) As Catalog
        Dim sch As String = If(db.Equals(Database, StringComparison.OrdinalIgnoreCase), "main", db)
        Dim c As New Catalog
        Dim noted As List(Of Object()) = Run("SELECT name, xtype, parent, text FROM " & Q(sch) & ".__standin").Rows
        Dim textOf = Function(name As String) noted.Where(Function(r) name.Equals(CStr(r(0)), StringComparison.OrdinalIgnoreCase) AndAlso Not IsDBNull(r(3))).Select(Function(r) CStr(r(3))).FirstOrDefault()
        For Each m In Run("SELECT type, name FROM " & Q(sch) & ".sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%' AND name NOT LIKE '\_\_%' ESCAPE '\' ORDER BY rowid").Rows
            Dim table As String = CStr(m(1)), id As Long = ObjectId(table)
            c.Objects.Add(New CatObject With {.Id = id, .Name = table, .XType = If(CStr(m(0)) = "view", "V", "U"), .Text = textOf(table)})
            For Each col In Run("SELECT cid, name, type, ""notnull"", dflt_value FROM pragma_table_xinfo($p0, $p1)", table, sch).Rows
                Dim ti = TypeInfo(CStr(col(2)))
                Dim cc As New CatColumn With {.ObjId = id, .Name = CStr(col(1)), .ColId = CInt(col(0)) + 1, .Type = ti.Name, .XUserType = ti.XType, .Length = ti.Length,
                                              .Prec = ti.Prec, .Scale = ti.Scale, .Identity = If(ti.Identity, 1, 0), .Nullable = If(ti.Identity OrElse CLng(col(3)) = 1, 0, 1)}
                If Not IsDBNull(col(4)) Then
                    ' SQL Server gives an unnamed default a generated name with a unique suffix;
                    ' here the name is always DF_, the table and the column, and a constraint name
                    ' given in the DDL is not kept.
                    Dim d As New CatObject With {.Name = "DF_" & table & "_" & cc.Name, .XType = "D", .Parent = id, .Text = "(" & CStr(col(4)) & ")"}
                    d.Id = ObjectId(d.Name)
                    cc.DefaultId = d.Id
                    c.Objects.Add(d)
                End If
                c.Columns.Add(cc)
            Next
            ' A primary key's index is named after its constraint and has indid 1; the others follow from 2.
            Dim indid As Integer = 2
            For Each ix In Run("SELECT name FROM pragma_index_list($p0, $p1) WHERE name NOT LIKE 'sqlite%' ORDER BY seq DESC", table, sch).Rows
                Dim name As String = CStr(ix(0))
                Dim isKey As Boolean = noted.Any(Function(r) name.Equals(CStr(r(0)), StringComparison.OrdinalIgnoreCase) AndAlso CStr(r(1)) = "PK")
                ' Unlike SQL Server, a table without a clustered key gets no index 0 row for its
                ' heap, and a primary key takes indid 1 even when declared NONCLUSTERED.
                c.Indexes.Add(New CatIndex With {.ObjId = id, .Name = name, .IndId = If(isKey, 1, indid),
                              .ColIds = Run("SELECT cid + 1 FROM pragma_index_info($p0, $p1) ORDER BY seqno", name, sch).Rows.Select(Function(r) CInt(r(0))).ToList()})
                If isKey Then c.Objects.Add(New CatObject With {.Id = ObjectId(name), .Name = name, .XType = "PK", .Parent = id}) Else indid += 1
            Next
        Next
        For Each r In noted.Where(Function(x) {"IF", "TF", "FN", "P"}.Contains(CStr(x(1))))
            c.Objects.Add(New CatObject With {.Id = ObjectId(CStr(r(0))), .Name = CStr(r(0)), .XType = CStr(r(1)), .Text = CStr(r(3))})
        Next
        Return c
    End Function

    ''' <summary>Builds the temporary table "db$view" the statement reads for the view.</summary>
    Private Sub FillCatalog(db As String, view As String, c As Catalog)
        Dim cols As String
        Dim rows As IEnumerable(Of Object())
        Dim ix As List(Of CatIndex) = c.Indexes
        Select Case view
            Case "sysobjects"
                cols = "id, name COLLATE NOCASE, xtype, type, parent_obj"
                rows = c.Objects.Select(Function(o) New Object() {o.Id, o.Name, o.XType, o.XType, o.Parent})
            Case "syscolumns"
                cols = "id, name COLLATE NOCASE, colid, colorder, xusertype, length, isnullable, cdefault"
                rows = c.Columns.Select(Function(x) New Object() {x.ObjId, x.Name, x.ColId, x.ColId, x.XUserType, x.Length, x.Nullable, x.DefaultId})
            Case "systypes"
                cols = "xusertype, name COLLATE NOCASE"
                rows = TypeRows.Select(Function(r) New Object() {CLng(r(1)), r(0)})
            Case "syscomments"
                cols = "id, colid, text"
                ' SQL Server splits a definition longer than 4000 characters over several rows
                ' with rising colid; here the whole text is one row with colid 1.
                rows = c.Objects.Where(Function(o) o.Text IsNot Nothing).Select(Function(o) New Object() {o.Id, 1, o.Text})
            Case "sysindexes", "sys.indexes"
                cols = If(view = "sysindexes", "id, indid, name COLLATE NOCASE", "object_id, index_id, name COLLATE NOCASE")
                rows = ix.Select(Function(x) New Object() {x.ObjId, x.IndId, x.Name})
            Case "sysindexkeys"
                cols = "id, indid, colid, keyno"
                rows = ix.SelectMany(Function(x) x.ColIds.Select(Function(colid, n) New Object() {x.ObjId, x.IndId, colid, n + 1}))
            Case "sys.tables"
                cols = "object_id, name COLLATE NOCASE, schema_id"
                rows = c.Objects.Where(Function(o) o.XType = "U").Select(Function(o) New Object() {o.Id, o.Name, 1})
            Case "sys.schemas"
                cols = "schema_id, name COLLATE NOCASE"
                rows = {New Object() {1, "dbo"}}
            Case "sys.partitions"
                cols = "object_id, index_id, partition_number"
                rows = ix.Select(Function(x) New Object() {x.ObjId, x.IndId, 1})
            Case "sys.dm_db_index_physical_stats"
                cols = "object_id, index_id, partition_number, avg_fragmentation_in_percent"
                SyncLock server
                    ' SQL Server measures fragmentation; here each index reports the
                    ' --fragmentation setting until ALTER INDEX has rebuilt it, and 0 after that.
                    rows = ix.Select(Function(x) New Object() {x.ObjId, x.IndId, 1, If(server.Rebuilt.Contains(db & "." & x.Name), 0.0, server.Fragmentation)}).ToList()
                End SyncLock
            Case "sys.servers"
                ' server_id 0 is the stand-in itself.
                cols = "server_id, name COLLATE NOCASE"
                SyncLock server
                    rows = {New Object() {0, Environment.MachineName}}.Concat(server.LinkedServers.Keys.Select(Function(k, n) New Object() {n + 1, k})).ToList()
                End SyncLock
            Case "information_schema.columns"
                cols = "TABLE_SCHEMA, TABLE_NAME COLLATE NOCASE, COLUMN_NAME COLLATE NOCASE, ORDINAL_POSITION, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH"
                rows = c.Columns.Select(Function(x) New Object() {"dbo", c.Objects.First(Function(o) o.Id = x.ObjId).Name, x.Name, x.ColId, x.Type,
                                        If(Regex.IsMatch(x.Type & "", "char|binary|text|image"), x.Prec, Nothing)})
            Case "information_schema.table_constraints"
                cols = "CONSTRAINT_NAME COLLATE NOCASE, TABLE_NAME COLLATE NOCASE, CONSTRAINT_TYPE"
                rows = c.Objects.Where(Function(o) o.XType = "PK").Select(Function(o) New Object() {o.Name, c.Objects.First(Function(x) x.Id = o.Parent).Name, "PRIMARY KEY"})
            Case "information_schema.key_column_usage"
                cols = "CONSTRAINT_NAME COLLATE NOCASE, TABLE_NAME COLLATE NOCASE, COLUMN_NAME COLLATE NOCASE"
                rows = ix.Where(Function(x) x.IndId = 1).SelectMany(Function(x) x.ColIds.Select(
                    Function(colid) New Object() {x.Name, c.Objects.First(Function(o) o.Id = x.ObjId).Name, c.Columns.First(Function(y) y.ObjId = x.ObjId AndAlso y.ColId = colid).Name}))
            Case "sysproperties"
                ' Nothing here sets a description.
                cols = "id, smallid, name, value"
                rows = {}
            Case Else
                cols = "major_id, minor_id, class, name, value"
                rows = {}
        End Select
        Dim table As String = "temp." & Q(db & "$" & view)
        Run("DROP TABLE IF EXISTS " & table)
        Run("CREATE TABLE " & table & " (" & cols & ")")
        Dim marks As String = String.Join(", ", cols.Split(","c).Select(Function(x, n) "$p" & n))
        For Each row In rows.ToList()
            Run("INSERT INTO " & table & " VALUES (" & marks & ")", row)
        Next
    End Sub

    ''' <summary>The SQL Server type of a column's declared SQLite type, with its length, precision and scale.</summary>
    Private Shared Function TypeInfo(declared As String) As (Name As String, XType As Object, Length As Object, Prec As Object, Scale As Object, Identity As Boolean)
        Dim d As String = declared.ToLowerInvariant().Trim()
        Dim identity As Boolean = d.StartsWith("identity ")
        If identity Then d = d.Substring(9)
        Dim m As Match = Regex.Match(d, "^([^(]*?)\s*(?:\((-?\d+)(?:,\s*(\d+))?\))?$")
        ' A table made by SELECT … INTO has the types SQLite gives: TEXT, INT, REAL, NUM or none.
        Dim name As String = m.Groups(1).Value
        name = If(name = "num", "numeric", If(name = "", "sql_variant", If(name = "integer", "int", name)))
        Dim row As String() = TypeRows.FirstOrDefault(Function(r) r(0) = name)
        If row Is Nothing Then Return (name, Nothing, Nothing, Nothing, Nothing, identity)
        Dim xtype As Long = CLng(row(1))
        Dim n As Long = If(m.Groups(2).Success, CLng(m.Groups(2).Value), If(name = "decimal" OrElse name = "numeric", 18, 1))
        Select Case name
            Case "decimal", "numeric"
                Return (name, xtype, If(n <= 9, 5L, If(n <= 19, 9L, If(n <= 28, 13L, 17L))), n, If(m.Groups(3).Success, CLng(m.Groups(3).Value), 0L), identity)
            Case "nchar", "nvarchar"
                Return (name, xtype, If(n < 0, -1, 2 * n), n, Nothing, identity)
            Case "char", "varchar", "binary", "varbinary"
                Return (name, xtype, n, n, Nothing, identity)
            Case Else
                Dim f = Function(s As String) If(s = "-", Nothing, CObj(CLng(s)))
                Return (name, xtype, f(row(2)), f(row(3)), f(row(4)), identity)
        End Select
    End Function

    Private Sub RegisterFunctions()
        Dim isNull = Function(v As Object) v Is Nothing OrElse IsDBNull(v)
        Dim current = Function() catalogs.OrderBy(Function(kv) If(kv.Key.Equals(Database, StringComparison.OrdinalIgnoreCase), 0, 1)).Select(Function(kv) kv.Value)
        cn.CreateFunction(Of Object, Object)("SERVERPROPERTY", Function(n) If(isNull(n), Nothing, server.ServerProperty(CStr(n))))
        cn.CreateFunction(Of Object, Object)("QUOTENAME", Function(s) QuoteName(s, "["))
        cn.CreateFunction(Of Object, Object, Object)("QUOTENAME", Function(s, q) QuoteName(s, q))
        ' SQL Server's DB_ID also takes a database name and gives small numbers, 1 for master;
        ' here only the call without an argument exists, and its value is a hash of the name.
        cn.CreateFunction(Of Object)("DB_ID", Function() ObjectId(Database))
        cn.CreateFunction(Of Object, Object)("OBJECT_ID",
            Function(n)
                If isNull(n) OrElse Not catalogs.ContainsKey(Database) Then Return Nothing
                ' The database and schema parts are dropped, so unlike SQL Server a name such as
                ' Other.dbo.T is looked up in the current database, and the type argument is not
                ' accepted.
                Dim name As String = CStr(n).Split("."c).Last().Trim("["c, "]"c)
                Return catalogs(Database).Objects.Where(Function(o) o.Name.Equals(name, StringComparison.OrdinalIgnoreCase)).Select(Function(o) CObj(o.Id)).FirstOrDefault()
            End Function)
        cn.CreateFunction(Of Object, Object, Object)("OBJECTPROPERTY",
            Function(id, prop)
                ' Only IsMsShipped is answered; SQL Server's other properties, such as
                ' IsUserTable, give NULL here.
                If isNull(id) OrElse isNull(prop) OrElse Not CStr(prop).Equals("IsMsShipped", StringComparison.OrdinalIgnoreCase) Then Return Nothing
                ' Every object here is the database's own.
                Return If(current().Any(Function(c) c.Objects.Any(Function(o) o.Id = CLng(id))), CObj(0), Nothing)
            End Function)
        cn.CreateFunction(Of Object, Object, Object, Object)("COLUMNPROPERTY",
            Function(id, col, prop)
                If isNull(id) OrElse isNull(col) OrElse isNull(prop) Then Return Nothing
                Dim c As CatColumn = current().SelectMany(Function(x) x.Columns).FirstOrDefault(Function(x) x.ObjId = CLng(id) AndAlso x.Name.Equals(CStr(col), StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Return Nothing
                Select Case CStr(prop).ToUpperInvariant()
                    Case "PRECISION" : Return c.Prec
                    Case "SCALE" : Return c.Scale
                    Case "ISIDENTITY" : Return c.Identity
                    Case "ALLOWSNULL" : Return c.Nullable
                    Case Else : Return Nothing
                End Select
            End Function)
    End Sub

    ''' <summary>QUOTENAME(s [, q]): s between [ ] (the default), ' ' or " ", the closing character doubled.</summary>
    Private Shared Function QuoteName(s As Object, q As Object) As Object
        If s Is Nothing OrElse IsDBNull(s) OrElse q Is Nothing OrElse IsDBNull(q) Then Return Nothing
        Dim open As String = CStr(q)
        Dim close As String
        Select Case open
            Case "[", "]" : open = "[" : close = "]"
            Case "'", """" : close = open
            ' SQL Server also accepts ( ) < > { } and ` and gives NULL for input over 128
            ' characters; here those characters give NULL and the length is not checked.
            Case Else : Return Nothing
        End Select
        Return open & CStr(s).Replace(close, close & close) & close
    End Function

End Class
