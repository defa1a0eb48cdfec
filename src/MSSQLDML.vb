Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool


''' <summary>
''' Shared helpers that compose Transact-SQL text for SQL Server. Several of them first run
''' preparatory queries through MyDBTools.DBSQLTool, either to read a table's columns or to let the
''' server assemble the final statement. The unpivot path (column names into rows) and the pivot
''' path (row values into columns) both need a real table whose columns can be listed. That is why
''' the query-based entry points first copy the caller's query into a new table, work on it by name
''' and drop it afterwards. The log, index and concatenation methods only return script text and run
''' nothing.
''' </summary>
Public Class MSSQLDML

#Region "Section I SelectIntoTable"

    ''' <summary>
    ''' With SQL Query String And Get A New Table
    ''' </summary>
    ''' <param name="parSqlTxt"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 2007-9-2
    ''' 2010-12-20 Version=1.00.02
    ''' </remarks>
    Private Shared Function GetSelectIntoTableName(ByVal parSqlTxt As String _
                                                   , Optional ByVal parParams As ParameterCollection = Nothing _
                                                   , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                   , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                                   ) As String

        ' Copies the rows of an arbitrary query into a newly named table so that later steps can
        ' look up its columns by table name. The caller owns the returned table and must drop it,
        ' as both query-based entry points do in their Finally blocks.
        Dim SqlStr As String = ""
        'Get Insert table Name
        Dim TempTName As String = MyDBTools.DBCreateTempDT.GetTempTableNameByDateTime("ZTemp")
        'Insert Data To table 
        SqlStr = " Select * Into " & TempTName & vbCrLf _
                & " From (" & vbCrLf _
                & parSqlTxt & vbCrLf _
                & " ) DS "
        'Execute SQL
        MyDBTools.DBSQLTool.GetDBExec(SqlStr, parParams, parSqlCn, parSqlTrans)
        ' Returns the name, not the rows; the copied data stays on the server.
        Return TempTName
    End Function
#End Region

#Region "Section II ColName To RowData"
    ''' <summary>
    ''' Convert Col Title to Row Data
    ''' </summary>
    ''' <param name="parSqlTxt">the original sql Or SP</param>
    ''' <param name="parParams">params array</param>
    ''' <param name="parNewColHeaderName">The New Col name that from called SqlTxt Or sp col title turn to row data</param>
    ''' <param name="parNewValHeaderName">The New col name that from called SqlTxt Or sp col value turn to row data </param>
    ''' <param name="parConvertColToRowData"></param>
    ''' <param name="parSaveToTempTable"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <returns>the data that already convert Col Title to Row Data</returns>
    ''' <remarks>
    ''' Create 2010-12-16 
    ''' </remarks>
    Public Shared Function GetColNameToRowDataDTBySQLQuery(ByVal parSqlTxt As String _
                                                           , ByVal parNewColHeaderName As String _
                                                           , ByVal parNewValHeaderName As String _
                                                           , ByVal parConvertColToRowData() As String _
                                                           , Optional ByVal parSaveToTempTable As Boolean = False _
                                                           , Optional ByVal parSelectTxt As String = Nothing _
                                                           , Optional ByVal parWhereTxt As String = Nothing _
                                                           , Optional ByVal parOrderTxt As String = Nothing _
                                                           , Optional ByVal parParams As ParameterCollection = Nothing _
                                                           , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                           , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        ' Unpivot for an arbitrary query: the query result is copied into a work table,
        ' GetColNameToRowDataDT unpivots that table, and the work table is dropped in the Finally.
        Dim TempSQLTName As String

        '使用过程进行查询的表名称 
        TempSQLTName = GetSelectIntoTableName(parSqlTxt, parParams, parSqlCn, parSqlTrans)
        ' parParams are not passed on, because their values were already applied when the work
        ' table was filled; the unpivot text only names the work table.
        Try
            '获取转换的数据
            Return GetColNameToRowDataDT(TempSQLTName _
                                         , parNewColHeaderName _
                                         , parNewValHeaderName _
                                         , parConvertColToRowData _
                                         , parSaveToTempTable _
                                         , parSelectTxt _
                                         , parWhereTxt _
                                         , parOrderTxt _
                                         , parSqlCn _
                                         , parSqlTrans)
        Catch ex As Exception
            ' The Finally below still runs after this rethrow, so the work table is dropped on
            ' failure as well as on success.
            Throw ex
        Finally
            '执行完毕后删除临时表
            MyDBTools.DBCreateTempDT.DropSqlTempTable(TempSQLTName, parSqlCn, parSqlTrans)
        End Try
    End Function

    'Convert Col Title to Row Data With Row Data to Col Name
    ''' <summary>
    ''' Convert Col Title to Row Data With Row Data to Col Name
    ''' </summary>
    ''' <param name="parSqlTxt">the original sql Or SP</param>
    ''' <param name="parParams">params array</param>
    ''' <param name="parNewColHeaderName">The New Col name that from called SqlTxt Or sp col title turn to row data</param>
    ''' <param name="parNewValHeaderName">The New col name that from called SqlTxt Or sp col value turn to row data </param>
    ''' <param name="parWhereTxt"></param>
    ''' <returns>the data that already convert Col Title to Row Data</returns>
    ''' <remarks>
    ''' Create 2010-12-16 
    ''' </remarks>
    Public Shared Function GetRowDataToColNameDTBySQLQuery(ByVal parSqlTxt As String _
                                                           , ByVal parNewColHeaderName As String _
                                                           , ByVal parNewValHeaderName As String _
                                                           , Optional ByVal parSelectTxt As String = Nothing _
                                                           , Optional ByVal parWhereTxt As String = Nothing _
                                                           , Optional ByVal parOrderTxt As String = Nothing _
                                                           , Optional ByVal parParams As ParameterCollection = Nothing _
                                                           , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                           , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        ' Pivot counterpart of GetColNameToRowDataDTBySQLQuery: copy the query into a work table,
        ' let GetRowDataToColNameDT turn the distinct values of parNewColHeaderName into columns,
        ' then drop the work table.
        Dim TempSQLTName As String

        '使用过程进行查询的表名称 
        TempSQLTName = GetSelectIntoTableName(parSqlTxt, parParams, parSqlCn, parSqlTrans)
        Try
            '获取转换的数据
            Return GetRowDataToColNameDT(TempSQLTName _
                                         , parNewColHeaderName _
                                         , parNewValHeaderName _
                                         , parSelectTxt _
                                         , parWhereTxt _
                                         , parOrderTxt _
                                         , parSqlCn _
                                         , parSqlTrans)
        Catch ex As Exception
            ' The Finally below drops the work table after this rethrow too.
            Throw ex
        Finally
            '执行完毕后删除临时表
            MyDBTools.DBCreateTempDT.DropSqlTempTable(TempSQLTName, parSqlCn, parSqlTrans)
        End Try
    End Function

    ''' <summary>
    ''' Returns the unpivot statement for parTableName. It picks the builder by server version and,
    ''' when asked, keeps the rows in another table and returns a query over that table instead.
    ''' </summary>
    Public Shared Function GetColNameToRowDataSqlTxt(ByVal parTableName As String _
                                              , ByVal parNewColHeaderName As String _
                                              , ByVal parNewValHeaderName As String _
                                                    , ByVal parConvertColToRowData() As String _
                                                    , Optional ByVal parSaveToTempTable As Boolean = False _
                                                    , Optional ByVal parSelectTxt As String = Nothing _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                                    ) As String

        Dim SqlStr As String = ""
        ' True selects the client-side Union All builder; False selects the server-side builder,
        ' which relies on nvarchar(max).
        Dim IsSql2000 As Boolean

        ' The version is queried without the caller's connection or transaction. Anything that is
        ' neither SQL2000 nor UnKnown uses the newer builder, so an unrecognised server falls back
        ' to the SQL2000 path.
        If MSSQLFun.GetMSSQLVersion(Nothing, Nothing) <> MSSQLFun.MSSqlVersion.SQL2000 _
            AndAlso MSSQLFun.GetMSSQLVersion(Nothing, Nothing) <> MSSQLFun.MSSqlVersion.UnKnown Then
            IsSql2000 = False
        Else
            IsSql2000 = True
        End If

        ' When the rows are to be saved, the builders get no order text; the order is added
        ' afterwards to the query that reads the saved table.
        If IsSql2000 Then
            ' Builds one Select per unpivoted column on the client and joins them with Union All.
            SqlStr = GetColNameToRowDataSqlTxt2000(parTableName _
                                                   , parNewColHeaderName _
                                                     , parNewValHeaderName _
                                                     , parConvertColToRowData _
                                                     , parSelectTxt, parWhereTxt, IIf(parSaveToTempTable, Nothing, parOrderTxt), parSqlCn, parSqlTrans)
        Else
            ' Lets the server concatenate the per-column Selects into a single nvarchar(max)
            ' value.
            SqlStr = GetColNameToRowDataSqlTxt2005(parTableName _
                                                   , parNewColHeaderName _
                                                     , parNewValHeaderName _
                                                     , parConvertColToRowData _
                                                     , parSelectTxt, parWhereTxt, IIf(parSaveToTempTable, Nothing, parOrderTxt), parSqlCn, parSqlTrans)
        End If

        Dim Result As String = ""
        If parSaveToTempTable Then
            ' The rows are kept in a new table, and the text returned reads them from it; an ORDER BY
            ' is not allowed in the query that fills the table, so the order is given here.
            Result = " Select * From " & MyDBTools.DBCreateTempDT.GetSqlTempDTName(SqlStr, parSqlCn:=parSqlCn, parSqlTrans:=parSqlTrans) & IIf(parOrderTxt <> Nothing, " Order By " & parOrderTxt, "")
        Else
            ' The builder's text is returned unchanged; it already ends with Order By when
            ' parOrderTxt was given.
            Result = SqlStr
        End If
        ' Callers receive statement text only; GetColNameToRowDataDT is the method that executes
        ' it.
        Return Result
    End Function

    ''' <summary>
    ''' Convert Col Title to Row Data
    ''' </summary>
    ''' <param name="parTableName">the original sql Or SP</param>
    ''' <param name="parParams">params array</param>
    ''' <param name="parNewColHeaderName">The New Col name that from called SqlTxt Or sp col title turn to row data</param>
    ''' <param name="parNewValHeaderName">The New col name that from called SqlTxt Or sp col value turn to row data </param>
    ''' <param name="parWhereTxt"></param>
    ''' <returns>the data that already convert Col Title to Row Data</returns>
    ''' <remarks>
    ''' Create 2010-12-15 
    ''' </remarks>
    Public Shared Function GetColNameToRowDataDT(ByVal parTableName As String _
                                                 , ByVal parNewColHeaderName As String _
                                                 , ByVal parNewValHeaderName As String _
                                                 , ByVal parConvertColToRowData() As String _
                                                 , Optional ByVal parSaveToTempTable As Boolean = False _
                                                 , Optional ByVal parSelectTxt As String = Nothing _
                                                 , Optional ByVal parWhereTxt As String = Nothing _
                                                 , Optional ByVal parOrderTxt As String = Nothing _
                                                 , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                 , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                                 ) As DataTable

        ' Executed with no parameters: the text references only parTableName and literal names,
        ' and any caller values were applied when that table was filled.
        Dim ColNameTurnToRowDataSql As String = GetColNameToRowDataSqlTxt(parTableName, parNewColHeaderName, parNewValHeaderName, parConvertColToRowData _
                                                  , parSaveToTempTable, parSelectTxt, parWhereTxt, parOrderTxt, parSqlCn, parSqlTrans)
        '获取转换后的数据
        Return MyDBTools.DBSQLTool.GetDBTable(ColNameTurnToRowDataSql, Nothing, parSqlCn, parSqlTrans)
    End Function


    ''' <summary>
    ''' Row Data Turn To Col Name
    ''' </summary>
    ''' <param name="parTableName"></param>
    ''' <param name="parNewColHeaderName"></param>
    ''' <param name="parNewValHeaderName"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRowDataToColNameSqlTxt(ByVal parTableName As String _
                                              , ByVal parNewColHeaderName As String _
                                              , ByVal parNewValHeaderName As String _
                                                    , Optional ByVal parSelectTxt As String = Nothing _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                                    ) As String
        ' Builds the pivot statement in two stages. The script assembled below runs on the server,
        ' reads the distinct values of parNewColHeaderName and returns, as a single value, the
        ' text of the final grouped Select. GetRowDataToColNameDT then executes that text.
        Dim SqlStrBlr As New System.Text.StringBuilder
        '获取原始数据的字段
        '用来拼接原数据不会变化的列
        Dim TColHDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(MSSQLFun.GetAllColFrmSQL(parTableName, Nothing, Nothing, Nothing, Nothing, Nothing), Nothing, parSqlCn, parSqlTrans)
        Dim Result As String
        '新的列
        Dim NewSelCol As String = ""
        '排除字段
        Dim NoLookUpCol As String = ""

        ' Brackets are stripped because the script wraps both names in brackets itself. Stripping
        ' also lets "[Item]" match the plain name "Item" that GetAllColFrmSQL reports in ColName.
        parNewColHeaderName = parNewColHeaderName.Replace("[", "").Replace("]", "")
        parNewValHeaderName = parNewValHeaderName.Replace("[", "").Replace("]", "")
        'Get All New Col Name
        If TColHDT.Rows.Count > 0 Then
            For Each TRow As DataRow In TColHDT.Rows
                ' The name column and the value column are skipped. Every other column is kept and
                ' becomes both a select item and a Group By key.
                If TRow("ColName") = parNewColHeaderName _
                       OrElse TRow("ColName") = parNewValHeaderName Then
                    Continue For
                Else
                    ' VB treats an empty string as equal to Nothing, so the first kept column gets
                    ' no leading comma. For kept columns Id and Region, both lists end up as "Id,
                    ' Region".
                    If NewSelCol <> Nothing Then NewSelCol += ", "
                    NewSelCol &= TRow("ColName")
                    If NoLookUpCol <> Nothing Then NoLookUpCol += ", "
                    NoLookUpCol &= TRow("ColName")
                End If
            Next
            ' Kept columns are inserted without brackets, so their names must be valid bare
            ' identifiers.
            NewSelCol = " Select " + NewSelCol
            Dim NSelTxt As String = ""
            ' A parSelectTxt that starts with a comma is appended to the kept columns: ",
            ' Sum(Total) As S" gives " Select Id, Region, Sum(Total) As S". Any other text
            ' replaces the whole select list and must then carry its own Select keyword.
            If parSelectTxt <> Nothing Then
                If Left(Trim(parSelectTxt), 1) = "," Then
                    NSelTxt = NewSelCol & parSelectTxt
                Else
                    NSelTxt = parSelectTxt
                End If
            Else
                NSelTxt = NewSelCol
            End If

            With SqlStrBlr
                ' The pivot column list is gathered in this variable, so its length is capped at
                ' 4000 characters.
                .Append("Declare @SqlTxt nvarchar(4000)" & vbCrLf)
                '拼接Sql子查询脚本
                .Append(" Set @SqlTxt='' " & vbCrLf)
                ' An assignment of the form Select @var = @var + ... over a grouped result appends
                ' one fragment per group. That gives one fragment for each distinct value of the
                ' name column, each fragment starting with ", ".
                .Append("Select @SqlTxt=  @SqlTxt + ', '" & " ")
                .Append(" +  quotename([" & parNewColHeaderName & "]) + '= ")
                ' quotename with no second argument brackets the value to form the new column
                ' name. With '''' it quotes the value as a string literal, doubling any embedded
                ' quotes. For the value A the fragment is ", [A]= Max(Case When [Item]= 'A' Then
                ' [Qty] Else 0 End)".
                .Append(" Max(Case When [" & parNewColHeaderName & "]= ' +  quotename([" & parNewColHeaderName & "], '''') ")
                .Append("+ ' Then [" & parNewValHeaderName & "] ")
                ' Else 0 fills combinations that are absent from the data with 0. The value column
                ' must therefore convert to a number, since Case returns the higher-precedence
                ' type of its branches.
                .Append(" Else 0 End)'" & vbCrLf)
                ' parWhereTxt follows "Where 1=1", so it must start with And or be empty. Here it
                ' is executed directly, so its quotes stay as written.
                .Append("             From " & parTableName & " Where 1=1 " & parWhereTxt & vbCrLf)
                ' Grouping collapses repeated values, so each distinct value yields exactly one
                ' column.
                .Append("           Group By " & parNewColHeaderName & vbCrLf)
                '拼接原始行数据列
                .Append(" Select  '" & NSelTxt & "' +  @SqlTxt + 'From " & parTableName & " Where 1=1 " & Replace(parWhereTxt, "'", "''") & vbCrLf)
                '拼接分组列
                .Append(" Group By " & NoLookUpCol & IIf(parOrderTxt <> Nothing, " Order By " & Replace(parOrderTxt, "'", "''"), "") & vbCrLf)
                ' This closes the literal opened by the final Select. That literal holds NSelTxt,
                ' the collected fragments, From and Where (quotes doubled, since they sit inside a
                ' literal), and Group By on the kept columns. For Id, Item, Qty with items A and B
                ' the result is " Select Id, [A]= Max(...), [B]= Max(...)From T Where 1=1 Group By
                ' Id". NSelTxt goes into the literal without doubling, so it may not contain a
                ' single quote.
                .Append("'" & vbCrLf)
            End With

        End If
        ' GetDBVal returns the text of that final Select. If the table reported no columns, the
        ' builder is empty and the empty script is what gets sent.
        Result = MyDBTools.DBSQLTool.GetDBVal(SqlStrBlr.ToString, Nothing, parSqlCn, parSqlTrans)

        Return Result
    End Function

    ''' <summary>
    ''' Convert RowData To Col Name
    ''' </summary>
    ''' <param name="parTableName">the original sql Or SP</param>
    ''' <param name="parParams">params array</param>
    ''' <param name="parNewColHeaderName">The New Col name that from called SqlTxt Or sp Row Data turn to col name</param>
    ''' <param name="parNewValHeaderName">The New col name that from called SqlTxt Or sp Row Data Val turn to Col Val </param>
    ''' <param name="parWhereTxt"></param>
    ''' <returns>the data that already convert Col Title to Row Data</returns>
    ''' <remarks>
    ''' Create 2010-12-16 
    ''' </remarks>
    Public Shared Function GetRowDataToColNameDT(ByVal parTableName As String _
                                                 , ByVal parNewColHeaderName As String _
                                                 , ByVal parNewValHeaderName As String _
                                                 , Optional ByVal parSelectTxt As String = Nothing _
                                                 , Optional ByVal parWhereTxt As String = Nothing _
                                                 , Optional ByVal parOrderTxt As String = Nothing _
                                                 , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                 , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                                 ) As DataTable

        ' The first call produces the pivot text on the server; this second call runs it with the
        ' caller's connection and transaction.
        Dim RowDataTurnToColNameSql As String = GetRowDataToColNameSqlTxt(parTableName, parNewColHeaderName, parNewValHeaderName _
                                                  , parSelectTxt, parWhereTxt, parOrderTxt, parSqlCn, parSqlTrans)
        '获取转换后的数据
        Return MyDBTools.DBSQLTool.GetDBTable(RowDataTurnToColNameSql, Nothing, parSqlCn, parSqlTrans)
    End Function


    '2015-03-18 23:18:16
    ''' <summary>
    ''' Row Data Turn To Col Name ,With square bracket
    ''' </summary>
    ''' <param name="parTableName">Table Name</param>
    ''' <param name="parNewColHeaderName">New Col Title</param>
    ''' <param name="parNewValHeaderName">New Col Data</param>
    ''' <param name="parSelectTxt">Select Sql Txt</param>
    ''' <param name="parWhereTxt">Where Sql Txt</param>
    ''' <param name="parOrderTxt">Order by Sql Txt</param>
    ''' <returns>String that</returns>
    ''' <remarks></remarks>
    Public Shared Function GetColNameToRowDataSqlTxt2000(ByVal parTableName As String _
                                                    , ByVal parNewColHeaderName As String _
                                                    , ByVal parNewValHeaderName As String _
                                                    , ByVal parConvertColToRowData() As String _
                                                    , Optional ByVal parSelectTxt As String = Nothing _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                                    ) As String
        ' Unpivot for servers treated as SQL2000. The server lists the columns to turn into rows
        ' from syscolumns and returns one complete Select per column; this method then joins those
        ' Selects with Union All.
        Dim SqlStrBlr As New System.Text.StringBuilder
        ' Concatenating "" turns Nothing into an empty string, so both missing and empty names
        ' fall back to DataName and DataVal.
        If parNewColHeaderName & "" = "" Then parNewColHeaderName = "DataName"
        If parNewValHeaderName & "" = "" Then parNewValHeaderName = "DataVal"
        '获取原始数据的字段
        '用来拼接原数据不会变化的列
        Dim ColTmpDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(MSSQLFun.GetAllColFrmSQL(parTableName, Nothing, Nothing, Nothing, Nothing, Nothing), Nothing, parSqlCn, parSqlTrans)
        '新的列
        Dim NewSelCol As String = ""
        '排除字段
        Dim NoLookUpCol As String = ""

        ' A column is kept, and repeated on every output row, unless some entry of
        ' parConvertColToRowData contains its name. Contains matches substrings and is
        ' case-sensitive, so with the entry "Qty" a column named "Q" also counts as converted.
        If ColTmpDT.Rows.Count > 0 Then
            Dim IsKeptCol As Boolean = False
            For Each TRow As DataRow In ColTmpDT.Rows

                IsKeptCol = True
                ' UBound of an empty array is -1, so no column is converted. The array itself must
                ' not be Nothing, because UBound then raises an exception.
                For i As Integer = 0 To UBound(parConvertColToRowData)
                    If parConvertColToRowData(i).Contains(CStr(TRow("ColName"))) Then
                        IsKeptCol = False
                        Exit For
                    End If
                Next
                If IsKeptCol Then
                    If NewSelCol <> Nothing Then NewSelCol += ", "
                    NewSelCol &= TRow("ColName")
                    If NoLookUpCol <> Nothing Then NoLookUpCol += ", "
                    ' Names are quoted here because this list feeds "Name Not In(...)" against
                    ' syscolumns, while NewSelCol keeps them as bare identifiers. At least one
                    ' column must be kept, or that In list is empty.
                    NoLookUpCol &= "'" & TRow("ColName") & "'"
                End If
            Next
            NewSelCol = " Select " & NewSelCol
            Dim NSelTxt As String = ""
            If parSelectTxt <> Nothing Then
                ' The comma rule matches the pivot builder: text starting with a comma extends the
                ' kept columns, and any other text replaces the select list.
                If Trim(parSelectTxt).IndexOf(",") = 0 Then
                    NSelTxt = NewSelCol & parSelectTxt
                Else
                    NSelTxt = parSelectTxt
                End If
            Else
                NSelTxt = NewSelCol
            End If

            ' The script returns one row per remaining column of parTableName, in colid order.
            ' With kept column Id and converted column Qty, the row is "  Select Id ,
            ' [DataName]='Qty', [DataVal]=[Qty] From T Where 1=1 " followed by Char(13).
            With SqlStrBlr
                .Append("Declare @SqlTxt nvarchar(4000)" & vbCrLf)
                '拼接Sql子查询脚本
                .Append("       Select " & vbCrLf)
                .Append("               ' " & NSelTxt & " '" & vbCrLf)
                .Append("               + ', " & "[" & parNewColHeaderName & "]='" & " + quotename(name, '''') " & vbCrLf)
                ' quotename(name) with its default brackets turns the column into a reference.
                ' DataVal therefore reads that column's value, while DataName holds the column's
                ' name as text.
                .Append("               + ', " & "[" & parNewValHeaderName & "]='" & " + quotename(name) " & vbCrLf)
                '拼接原始行数据列
                .Append("               + ' From " & parTableName & " Where 1=1 " & Replace(parWhereTxt, "'", "''") & " ' + Char(13) As SqlTxt " & vbCrLf)
                ' object_id resolves parTableName in the connection's current database. Not In
                ' removes the kept columns, leaving only the columns to convert.
                .Append("       From syscolumns Where ID=object_id('" & parTableName & "')" & vbCrLf)
                .Append("           And Name Not In( " & NoLookUpCol & ")" & vbCrLf)
                .Append("           Order By colid" & vbCrLf)
            End With

        End If

        ' Union All needs every branch to have the same column count and compatible types. The
        ' kept columns match by construction, but each DataVal branch draws from a different
        ' source column, so those columns must be compatible with one another.
        Dim OSqlDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(SqlStrBlr.ToString, Nothing, parSqlCn, parSqlTrans)
        Dim Result As String = ""
        ' The first branch gets no prefix because Result is still empty; each later branch is
        ' preceded by Union All on its own line.
        For i As Integer = 0 To OSqlDT.Rows.Count - 1
            If Result <> Nothing Then
                Result += vbCrLf + " Union All " + vbCrLf
            End If
            Result &= OSqlDT.Rows(i)("SqlTxt") & ""
        Next
        ' An Order By after the last branch sorts the whole union, so it can name the kept columns
        ' or the new name and value columns.
        If parOrderTxt <> Nothing Then Result &= vbCrLf & " Order By " & parOrderTxt
        Return Result
    End Function
    '2015-03-18 23:18:16
    ''' <summary>
    ''' Row Data Turn To Col Name ,With square bracket
    ''' </summary>
    ''' <param name="parTableName">Table Name</param>
    ''' <param name="parNewColHeaderName">New Col Title</param>
    ''' <param name="parNewValHeaderName">New Col Data</param>
    ''' <param name="parSelectTxt">Select Sql Txt</param>
    ''' <param name="parWhereTxt">Where Sql Txt</param>
    ''' <param name="parOrderTxt">Order by Sql Txt</param>
    ''' <returns>String that</returns>
    ''' <remarks></remarks>
    Public Shared Function GetColNameToRowDataSqlTxt2005(ByVal parTableName As String _
                                                    , ByVal parNewColHeaderName As String _
                                                    , ByVal parNewValHeaderName As String _
                                                    , ByVal parConvertColToRowData() As String _
                                                    , Optional ByVal parSelectTxt As String = Nothing _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                                    ) As String
        ' Same unpivot as the SQL2000 builder, but the server joins the branches itself in an
        ' nvarchar(max) variable and returns them as one value.
        Dim SqlStrBlr As New System.Text.StringBuilder
        If parNewColHeaderName & "" = "" Then parNewColHeaderName = "DataName"
        If parNewValHeaderName & "" = "" Then parNewValHeaderName = "DataVal"
        '获取原始数据的字段
        '用来拼接原数据不会变化的列
        Dim ColTmpDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(MSSQLFun.GetAllColFrmSQL(parTableName, Nothing, Nothing, Nothing, Nothing, Nothing), Nothing, parSqlCn, parSqlTrans)
        '新的列
        Dim NewSelCol As String = ""
        '排除字段
        Dim NoLookUpCol As String = ""

        ' Column selection matches the SQL2000 builder: a column is kept only when no entry of
        ' parConvertColToRowData contains its name.
        If ColTmpDT.Rows.Count > 0 Then
            Dim IsKeptCol As Boolean = False
            For Each TRow As DataRow In ColTmpDT.Rows

                IsKeptCol = True
                For i As Integer = 0 To UBound(parConvertColToRowData)
                    If parConvertColToRowData(i).Contains(CStr(TRow("ColName"))) Then
                        IsKeptCol = False
                        Exit For
                    End If
                Next
                If IsKeptCol Then
                    If NewSelCol <> Nothing Then NewSelCol += ", "
                    NewSelCol &= TRow("ColName")
                    If NoLookUpCol <> Nothing Then NoLookUpCol += ", "
                    NoLookUpCol &= "'" & TRow("ColName") & "'"
                End If
            Next
            NewSelCol = " Select " & NewSelCol
            Dim NSelTxt As String = ""
            If parSelectTxt <> Nothing Then
                If Trim(parSelectTxt).IndexOf(",") = 0 Then
                    NSelTxt = NewSelCol & parSelectTxt
                Else
                    NSelTxt = parSelectTxt
                End If
            Else
                NSelTxt = NewSelCol
            End If

            With SqlStrBlr
                .Append("Declare @SqlTxt nvarchar(max)" & vbCrLf)
                '拼接Sql子查询脚本
                .Append(" Select @SqlTxt= IsNull(@SqlTxt + 'Union All ', '')" & " " & vbCrLf)
                .Append("               + ' " & NSelTxt & " '" & vbCrLf)
                .Append("               + ', " & "[" & parNewColHeaderName & "]='" & " + quotename(name, '''') " & vbCrLf)
                .Append("               + ', " & "[" & parNewValHeaderName & "]='" & " + quotename(name) " & vbCrLf)
                '拼接原始行数据列
                .Append("               + ' From " & parTableName & " Where 1=1 " & Replace(parWhereTxt, "'", "''") & " ' + Char(13) " & vbCrLf)
                .Append("       From syscolumns Where ID=object_id('" & parTableName & "')" & vbCrLf)
                .Append("           And Name Not In( " & NoLookUpCol & ")" & vbCrLf)
                .Append("           Order By colid" & vbCrLf)
                ' The last statement returns the assembled text as the single value that GetDBVal
                ' reads.
                .Append(" Select @SqlTxt " & vbCrLf)
            End With

        End If
        Dim Result As String = MyDBTools.DBSQLTool.GetDBVal(SqlStrBlr.ToString, Nothing, parSqlCn, parSqlTrans)
        ' The order clause follows the last branch, so it sorts the whole union.
        If parOrderTxt <> Nothing Then Result &= " Order By " & parOrderTxt
        Return Result
    End Function

    '2015-03-18 23:29:25
    ''' <summary>
    ''' Row Data Turn To Col Name ,No square bracket
    ''' </summary>
    ''' <param name="parTableName">the original sql Or SP</param>
    ''' <param name="parParams">params array</param>
    ''' <param name="parNewColHeaderName">The New Col name that from called SqlTxt Or sp Row Data turn to col name</param>
    ''' <param name="parNewValHeaderName">The New col name that from called SqlTxt Or sp Row Data Val turn to Col Val </param>
    ''' <param name="parWhereTxt"></param>
    ''' <returns>the data that already convert Col Title to Row Data</returns>
    ''' <remarks>
    ''' Create 2010-12-16 
    ''' </remarks>
    Public Shared Function GetRowDataToColNameSqlTxt2000(ByVal parTableName As String _
                                              , ByVal parNewColHeaderName As String _
                                              , ByVal parNewValHeaderName As String _
                                                    , Optional ByVal parSelectTxt As String = Nothing _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    ) As String
        ' Builds the same pivot script as GetRowDataToColNameSqlTxt, but in a varchar(8000)
        ' variable. It passes only the SQL text to GetDBTable and GetDBVal, leaving the connection
        ' and transaction to their defaults.
        Dim SqlStrBlr As New System.Text.StringBuilder
        '获取原始数据的字段
        '用来拼接原数据不会变化的列
        Dim TColHDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(MSSQLFun.GetAllColFrmSQL(parTableName, Nothing, Nothing, Nothing, Nothing, Nothing))

        '新的列
        Dim NewSelCol As String = ""
        '排除字段
        Dim NoLookUpCol As String = ""

        parNewColHeaderName = parNewColHeaderName.Replace("[", "").Replace("]", "")
        parNewValHeaderName = parNewValHeaderName.Replace("[", "").Replace("]", "")
        'Get All New Col Name
        If TColHDT.Rows.Count > 0 Then
            For Each TRow As DataRow In TColHDT.Rows
                If TRow("ColName") = parNewColHeaderName _
                       OrElse TRow("ColName") = parNewValHeaderName Then
                    Continue For
                Else
                    If NewSelCol <> Nothing Then NewSelCol += ", "
                    NewSelCol &= TRow("ColName")
                    If NoLookUpCol <> Nothing Then NoLookUpCol += ", "
                    NoLookUpCol &= TRow("ColName")
                End If
            Next
            NewSelCol = " Select " + NewSelCol
            Dim NSelTxt As String = ""
            If parSelectTxt <> Nothing Then
                ' IndexOf(",") = 0 is true only when the trimmed text starts with a comma, the
                ' same test as Left(..., 1) = ",".
                If Trim(parSelectTxt).IndexOf(",") = 0 Then
                    NSelTxt = NewSelCol & parSelectTxt
                Else
                    NSelTxt = parSelectTxt
                End If
            Else
                NSelTxt = NewSelCol
            End If

            With SqlStrBlr
                .Append("Declare @SqlTxt varchar(8000)" & vbCrLf)
                '拼接Sql子查询脚本
                .Append(" Set @SqlTxt='' " & vbCrLf)
                .Append("Select @SqlTxt=  @SqlTxt + ', '" & " " & vbCrLf)
                ' These pieces carry line breaks inside the literal, so each generated fragment
                ' spans several lines; T-SQL treats those breaks as whitespace.
                .Append(" +  quotename([" & parNewColHeaderName & "]) + '= " & vbCrLf)
                .Append(" Max(Case When [" & parNewColHeaderName & "]= ' +  quotename([" & parNewColHeaderName & "], '''') " & vbCrLf)
                .Append("+ ' Then [" & parNewValHeaderName & "] " & vbCrLf)
                .Append(" Else 0 End)'" & vbCrLf)
                .Append("             From " & parTableName & " Where 1=1 " & parWhereTxt & vbCrLf)
                ' The final Select literal that follows puts Where, Group By on the kept columns
                ' and the order text (quotes doubled) on one line, and closes without a trailing
                ' line break.
                .Append("           Group By " & parNewColHeaderName & vbCrLf)
                '拼接原始行数据列
                .Append(" Select  '" & NSelTxt & "' +  @SqlTxt + 'From " & parTableName & " Where 1=1 " & Replace(parWhereTxt, "'", "''") & " Group By " & NoLookUpCol & IIf(parOrderTxt <> Nothing, " Order By " & Replace(parOrderTxt, "'", "''"), "") & "'" & vbCrLf)
            End With

        End If

        ' Returns the pivot statement text, not data; nothing in this method executes it.
        Dim Result As String = MyDBTools.DBSQLTool.GetDBVal(SqlStrBlr.ToString)
        Return Result
    End Function

    '2015-03-18 23:18:16
    ''' <summary>
    ''' Row Data Turn To Col Name ,No square bracket
    ''' </summary>
    ''' <param name="parTableName">the original sql Or SP</param>
    ''' <param name="parParams">params array</param>
    ''' <param name="parNewColHeaderName">The New Col name that from called SqlTxt Or sp Row Data turn to col name</param>
    ''' <param name="parNewValHeaderName">The New col name that from called SqlTxt Or sp Row Data Val turn to Col Val </param>
    ''' <param name="parWhereTxt"></param>
    ''' <returns>the data that already convert Col Title to Row Data</returns>
    ''' <remarks>
    ''' Create 2010-12-16 
    ''' </remarks>
    Public Shared Function GetRowDataToColNameSqlTxt2005(ByVal parTableName As String _
                                              , ByVal parNewColHeaderName As String _
                                              , ByVal parNewValHeaderName As String _
                                                    , Optional ByVal parSelectTxt As String = Nothing _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    ) As String
        ' Same pivot builder as GetRowDataToColNameSqlTxt2000, except that the fragment pieces are
        ' joined on one line. It also relies on the default connection of GetDBTable and GetDBVal.
        Dim SqlStrBlr As New System.Text.StringBuilder
        '获取原始数据的字段
        '用来拼接原数据不会变化的列
        Dim TColHDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(MSSQLFun.GetAllColFrmSQL(parTableName, Nothing, Nothing, Nothing, Nothing, Nothing))

        '新的列
        Dim NewSelCol As String = ""
        '排除字段
        Dim NoLookUpCol As String = ""

        parNewColHeaderName = parNewColHeaderName.Replace("[", "").Replace("]", "")
        parNewValHeaderName = parNewValHeaderName.Replace("[", "").Replace("]", "")
        'Get All New Col Name
        If TColHDT.Rows.Count > 0 Then
            For Each TRow As DataRow In TColHDT.Rows
                If TRow("ColName") = parNewColHeaderName _
                       OrElse TRow("ColName") = parNewValHeaderName Then
                    Continue For
                Else
                    If NewSelCol <> Nothing Then NewSelCol += ", "
                    NewSelCol &= TRow("ColName")
                    If NoLookUpCol <> Nothing Then NoLookUpCol += ", "
                    NoLookUpCol &= TRow("ColName")
                End If
            Next
            NewSelCol = " Select " + NewSelCol
            Dim NSelTxt As String = ""
            If parSelectTxt <> Nothing Then
                If Trim(parSelectTxt).IndexOf(",") = 0 Then
                    NSelTxt = NewSelCol & parSelectTxt
                Else
                    NSelTxt = parSelectTxt
                End If
            Else
                NSelTxt = NewSelCol
            End If

            With SqlStrBlr
                .Append("Declare @SqlTxt varchar(8000)" & vbCrLf)
                '拼接Sql子查询脚本
                .Append(" Set @SqlTxt='' " & vbCrLf)
                ' With no vbCrLf between these pieces, the fragment for each value comes out on a
                ' single line.
                .Append("Select @SqlTxt=  @SqlTxt + ', '" & " ")
                .Append(" +  quotename([" & parNewColHeaderName & "]) + '= ")
                .Append(" Max(Case When [" & parNewColHeaderName & "]= ' +  quotename([" & parNewColHeaderName & "], '''') ")
                .Append("+ ' Then [" & parNewValHeaderName & "] ")
                .Append(" Else 0 End)'" & vbCrLf)
                ' parWhereTxt must begin with And or be empty. Here it limits which values become
                ' columns, and in the final Select it limits which rows are pivoted, so both
                ' stages use the same condition.
                .Append("             From " & parTableName & " Where 1=1 " & parWhereTxt & vbCrLf)
                .Append("           Group By " & parNewColHeaderName & vbCrLf)
                '拼接原始行数据列
                .Append(" Select  '" & NSelTxt & "' +  @SqlTxt + 'From " & parTableName & " Where 1=1 " & Replace(parWhereTxt, "'", "''") & " Group By " & NoLookUpCol & IIf(parOrderTxt <> Nothing, " Order By " & Replace(parOrderTxt, "'", "''"), "") & "'" & vbCrLf)
            End With

        End If

        ' The value returned is the final grouped Select that the server assembled.
        Dim Result As String = MyDBTools.DBSQLTool.GetDBVal(SqlStrBlr.ToString)
        Return Result
    End Function
    '2015-03-18 23:18:16
    ''' <summary>
    ''' Row Data Turn To Col Name ,No square bracket
    ''' </summary>
    ''' <param name="parTableName">the original sql Or SP</param>
    ''' <param name="parParams">params array</param>
    ''' <param name="parNewColHeaderName">The New Col name that from called SqlTxt Or sp Row Data turn to col name</param>
    ''' <param name="parNewValHeaderName">The New col name that from called SqlTxt Or sp Row Data Val turn to Col Val </param>
    ''' <param name="parWhereTxt"></param>
    ''' <returns>the data that already convert Col Title to Row Data</returns>
    ''' <remarks>
    ''' Create 2010-12-16 
    ''' </remarks>
    Public Shared Function GetRowDataToColNameSqlTxt2005V1(ByVal parTableName As String _
                                              , ByVal parNewColHeaderName As String _
                                              , ByVal parNewValHeaderName As String _
                                                    , Optional ByVal parSelectTxt As String = Nothing _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    ) As String
        ' Produces exactly the same script as GetRowDataToColNameSqlTxt2005 for the same
        ' arguments.
        Dim SqlStrBlr As New System.Text.StringBuilder
        '获取原始数据的字段
        '用来拼接原数据不会变化的列
        Dim TColHDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(MSSQLFun.GetAllColFrmSQL(parTableName, Nothing, Nothing, Nothing, Nothing, Nothing))

        '新的列
        Dim NewSelCol As String = ""
        '排除字段
        Dim NoLookUpCol As String = ""

        parNewColHeaderName = parNewColHeaderName.Replace("[", "").Replace("]", "")
        parNewValHeaderName = parNewValHeaderName.Replace("[", "").Replace("]", "")
        'Get All New Col Name
        If TColHDT.Rows.Count > 0 Then
            For Each TRow As DataRow In TColHDT.Rows
                If TRow("ColName") = parNewColHeaderName _
                       OrElse TRow("ColName") = parNewValHeaderName Then
                    Continue For
                Else
                    If NewSelCol <> Nothing Then NewSelCol += ", "
                    NewSelCol &= TRow("ColName")
                    If NoLookUpCol <> Nothing Then NoLookUpCol += ", "
                    NoLookUpCol &= TRow("ColName")
                End If
            Next
            NewSelCol = " Select " + NewSelCol
            Dim NSelTxt As String = ""
            If parSelectTxt <> Nothing Then
                If Trim(parSelectTxt).IndexOf(",") = 0 Then
                    NSelTxt = NewSelCol & parSelectTxt
                Else
                    NSelTxt = parSelectTxt
                End If
            Else
                NSelTxt = NewSelCol
            End If

            With SqlStrBlr
                ' The collected column list is capped at 8000 characters.
                .Append("Declare @SqlTxt varchar(8000)" & vbCrLf)
                '拼接Sql子查询脚本
                .Append(" Set @SqlTxt='' " & vbCrLf)
                .Append("Select @SqlTxt=  @SqlTxt + ', '" & " ")
                .Append(" +  quotename([" & parNewColHeaderName & "]) + '= ")
                .Append(" Max(Case When [" & parNewColHeaderName & "]= ' +  quotename([" & parNewColHeaderName & "], '''') ")
                .Append("+ ' Then [" & parNewValHeaderName & "] ")
                .Append(" Else 0 End)'" & vbCrLf)
                .Append("             From " & parTableName & " Where 1=1 " & parWhereTxt & vbCrLf)
                ' The name column appears unbracketed in this Group By, so it must be a valid bare
                ' identifier.
                .Append("           Group By " & parNewColHeaderName & vbCrLf)
                '拼接原始行数据列
                .Append(" Select  '" & NSelTxt & "' +  @SqlTxt + 'From " & parTableName & " Where 1=1 " & Replace(parWhereTxt, "'", "''") & " Group By " & NoLookUpCol & IIf(parOrderTxt <> Nothing, " Order By " & Replace(parOrderTxt, "'", "''"), "") & "'" & vbCrLf)
            End With

        End If

        Dim Result As String = MyDBTools.DBSQLTool.GetDBVal(SqlStrBlr.ToString)
        Return Result
    End Function
#End Region

#Region "Clear DB Log"
    ''' <summary>
    ''' Returns, without running it, a script that discards the log of parDBName without backing it
    ''' up and then shrinks file id 2 toward 20 MB.
    ''' </summary>
    Public Shared Function ClearDBLogBySql2000(ByVal parDBName As String) As String


        ' BACKUP TRANSACTION is the older spelling of BACKUP LOG. DBCC SHRINKFILE acts on the
        ' current database, so this script must run while connected to parDBName. File id 2 is the
        ' log file only in a database with the default file layout, and the target size is in
        ' megabytes.
        Dim SqlTxt As String = " BACKUP TRANSACTION " & parDBName & " WITH TRUNCATE_ONLY " & vbCrLf _
                & " DBCC SHRINKFILE(2,20) "

        Return SqlTxt
    End Function

    Public Shared Function ClearDBLogBySql2005(ByVal parDBName As String) As String

        ' Same two steps as the SQL2000 text, with NO_LOG as the truncate option. The database
        ' name is inserted unbracketed and must be a valid bare identifier.
        Dim SqlTxt As String = " BACKUP LOG " & parDBName & " WITH NO_LOG " & vbCrLf _
                & " DBCC SHRINKFILE(2, 20)" & vbCrLf

        Return SqlTxt
    End Function

    ''' <summary>
    ''' Switches parDBName to SIMPLE recovery so the log can be truncated, shrinks every file of the
    ''' database, then sets FULL recovery regardless of the model the database had before.
    ''' </summary>
    Public Shared Function ClearDBLogBySql2008(ByVal parDBName As String) As String
        Dim SqlBuildStr As New System.Text.StringBuilder
        With SqlBuildStr
            ' USE also leaves the session in parDBName after the script has run.
            .Append(" USE " & parDBName & "; " & vbCrLf)
            .Append("--必須先將復原模式改為「簡單」才能清除，完成之後再將模式改回「完整」。" & vbCrLf)
            ' WITH NO_WAIT makes the Alter fail at once, rather than wait, if it cannot complete
            ' immediately.
            .Append(" ALTER DATABASE " & parDBName & " SET RECOVERY SIMPLE with no_wait ; " & vbCrLf)
            ' shrinkdatabase with no target percent shrinks all data and log files as far as it
            ' can.
            .Append(" dbcc shrinkdatabase(" & parDBName & ") ;" + vbCrLf)
            ' After the return to FULL, a new full or differential backup is needed before log
            ' backups can resume, because the switch to SIMPLE broke the log chain.
            .Append(" ALTER DATABASE " & parDBName & " SET RECOVERY FULL with no_wait ;" + vbCrLf)
        End With
        Return SqlBuildStr.ToString
    End Function

    ''' <summary>
    ''' SQL2008R2 uses the same script as 2008.
    ''' </summary>
    Public Shared Function ClearDBLogBySql2008R2(ByVal parDBName As String) As String

        Dim SqlTxt As String = ClearDBLogBySql2008(parDBName)

        Return SqlTxt
    End Function
#End Region

#Region "Index Fragmentation"

    ''' <summary>
    ''' 获取碎片索引
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create By 2013-11-28 22:20:38
    ''' </remarks>
    Public Shared Function GetIndexFragmentationSql() As String

        ' Returns a query, not statements, over the current database. It yields one row per index
        ' partition with more than 10% fragmentation, giving a ready ALTER INDEX command and the
        ' fragmentation value.
        Dim SqlBuilder As New System.Text.StringBuilder
        ' dm_db_index_physical_stats with DB_ID() and four NULLs covers every table, index and
        ' partition of the current database. The filter on ix.name drops heaps, which have no
        ' index name.
        With SqlBuilder
            ' Names are bracketed, so index IX_A on dbo.T at 20% fragmentation in one partition
            ' yields "ALTER INDEX [IX_A] ON [dbo].[T] REBUILD". At 12% the command ends in
            ' REORGANIZE instead, since 15 is the rebuild threshold and 10 is the floor set in the
            ' Where clause.
            .Append("    SELECT 'ALTER INDEX [' + ix.name + '] ON [' + s.name + '].[' + t.name + '] ' + " & vbCrLf)
            .Append("       CASE" & vbCrLf)
            ' The PARTITION clause is added only when the index spans more than one partition; in
            ' that case each partition gets its own row and its own command.
            .Append("              WHEN ps.avg_fragmentation_in_percent > 15" _
            & "              THEN 'REBUILD'" & vbCrLf _
            & "              ELSE 'REORGANIZE'" & vbCrLf _
            & "       END +" & vbCrLf _
            & "       CASE" & vbCrLf _
            & "              WHEN pc.partition_count > 1" & vbCrLf _
            & "              THEN ' PARTITION = ' + CAST(ps.partition_number AS nvarchar(MAX))" & vbCrLf _
            & "              ELSE ''" & vbCrLf _
            & "       END," & vbCrLf _
            & "       avg_fragmentation_in_percent" & vbCrLf _
            & "FROM   sys.indexes AS ix" & vbCrLf _
            & "       INNER JOIN sys.tables t" & vbCrLf _
            & "       ON     t.object_id = ix.object_id" & vbCrLf _
            & "       INNER JOIN sys.schemas s" & vbCrLf _
            & "       ON     t.schema_id = s.schema_id" & vbCrLf _
            & "       INNER JOIN" & vbCrLf _
            & "              (SELECT object_id                   ," & vbCrLf _
            & "                      index_id                    ," & vbCrLf _
            & "                      avg_fragmentation_in_percent," & vbCrLf _
            & "                      partition_number" & vbCrLf _
            & "              FROM    sys.dm_db_index_physical_stats (DB_ID(), NULL, NULL, NULL, NULL)" & vbCrLf _
            & "              ) ps" & vbCrLf _
            & "       ON     t.object_id = ps.object_id" & vbCrLf _
            & "          AND ix.index_id = ps.index_id" & vbCrLf _
            & "       INNER JOIN" & vbCrLf _
            & "              (SELECT  object_id," & vbCrLf _
            & "                       index_id ," & vbCrLf _
            & "                       COUNT(DISTINCT partition_number) AS partition_count" & vbCrLf _
            & "              FROM     sys.partitions" & vbCrLf _
            & "              GROUP BY object_id," & vbCrLf _
            & "                       index_id" & vbCrLf _
            & "              ) pc" & vbCrLf _
            & "       ON     t.object_id              = pc.object_id" & vbCrLf _
            & "          AND ix.index_id              = pc.index_id" & vbCrLf _
            & "WHERE  ps.avg_fragmentation_in_percent > 10" & vbCrLf _
            & "   AND ix.name IS NOT NULL" & vbCrLf _
           )

        End With
        ' The command column has no alias, so it comes back unnamed, followed by
        ' avg_fragmentation_in_percent.
        Return SqlBuilder.ToString
    End Function
#End Region


#Region "Filter Dele"

    Public Shared Function GetMultipleRowsToStringSql(ByVal parFiledName As String _
                                                      , ByVal parTableName As String _
                                                      , ByVal parWhereTxt As String) As String
        Dim SqlBuildStr As New System.Text.StringBuilder
        With SqlBuildStr
            ' The list is capped at 3000 characters.
            .Append("DECLARE @result varchar(3000)" & vbCrLf)
            ' coalesce makes the first value start without a separator, because @result is NULL
            ' until it is first assigned. NULL values appear as [N/A], so the values A, NULL and B
            ' give "[A], [N/A], [B]" in whatever order the rows arrive. The field must be a
            ' character type, since it is concatenated with '[' and IsNull falls back to a string.
            .Append("SELECT    @result = coalesce(@result + ', ', '') +  '['+ IsNull([" & parFiledName & "], 'N/A') +']' " & vbCrLf)
            .Append("   From ( " & vbCrLf)
            ' Distinct collapses repeats, so each value, and NULL, appears at most once.
            .Append("           Select Distinct [" & parFiledName & "]" & vbCrLf)
            .Append("               From " & parTableName & vbCrLf)
            ' parWhereTxt follows "Where 1=1", so it must start with And or be empty.
            .Append("               Where 1=1 " & parWhereTxt & vbCrLf)
            .Append("         ) DS " & vbCrLf)
        End With
        Return SqlBuildStr.ToString
    End Function

#End Region
End Class
