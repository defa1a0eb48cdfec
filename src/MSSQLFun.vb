' Builds T-SQL text that reads SQL Server metadata and runs it through GetDBTable or GetDBExec.
' The metadata covers databases, user tables, columns with descriptions and key, identity, null
' and default details, object source text and server properties. The class also performs a few
' column DDL and maintenance actions. Most entry points first call GetMSSQLVersion, which reads
' SERVERPROPERTY('ProductVersion') on the caller's connection. The result picks a SQL 2000 text
' built on sysproperties or a later text built on sys.extended_properties. The column query from
' GetAllColFrmSQL2000/2005 is shared by GetAllTableColsDT and by the inline function that
' CreateSQLFnTableSchemaDT creates, and the class keeps no state between calls.
Imports MyDBTools.DBSQLTool
Imports System.Data.SqlClient
Imports System.Text
Public Class MSSQLFun
    'Table
    Public Shared Function GetTableSql(ByVal parTableName As String, Optional ByRef parSqlCn As SqlConnection = Nothing) As String
        ' Descriptions are cut to 100 characters. They come from sysproperties on 2000 and when
        ' the version is unknown, as in GetAllColFrmSQL, and from sys.extended_properties, class 1,
        ' on later versions. The table name must match exactly, with quotes doubled, and
        ' TABLE_SCHEMA is not filtered, so same-named tables in other schemas all appear.
        Dim strSQL As String
        ' The comparison relies on the enum's integer values: SQL2000 is 8 and UnKnown is 0, so
        ' both pass, while every later version, including SQL2008R2 at 105, fails.
        Dim is2000 As Boolean = GetMSSQLVersion(parSqlCn) <= MSSqlVersion.SQL2000
        ' Descriptions are matched by OBJECT_ID of schema.table and by ordinal position against
        ' the property's column id. PKFlag is 1 when the column name appears among the key columns
        ' of a PRIMARY KEY constraint on a table of that name, otherwise 0. IsMsShipped=0 drops
        ' system objects. The text is only returned; the caller runs it.
        strSQL = " SELECT    [TableName] = i_s.TABLE_NAME " & vbCrLf & _
" , [ColName] = i_s.COLUMN_NAME " & vbCrLf & _
" , [Description] = IsNull(Convert(varchar(100), s.value),'') " & vbCrLf & _
" , [PKFlag]=(Case When K.column_Name  Is Null Then 0 Else 1 End ) " & vbCrLf & _
" , [DataType]=i_s.Data_Type " & vbCrLf & _
" , [DataLength]=character_maximum_length  " & vbCrLf & _
" From " & vbCrLf & _
" ( " & vbCrLf & _
" INFORMATION_SCHEMA.COLUMNS i_s " & vbCrLf & _
" LEFT OUTER JOIN " & IIf(is2000, "sysproperties s On s.id", "sys.extended_properties s On s.class = 1 AND s.major_id") & " = OBJECT_ID(i_s.TABLE_SCHEMA+'.'+i_s.TABLE_NAME) " & vbCrLf & _
" AND s." & IIf(is2000, "smallid", "minor_id") & " = i_s.ORDINAL_POSITION AND s.name = 'MS_Description' " & vbCrLf & _
" ) " & vbCrLf & _
" Left Join " & vbCrLf & _
" ( " & vbCrLf & _
" INFORMATION_SCHEMA.TABLE_CONSTRAINTS T " & vbCrLf & _
" INNER JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE K ON " & vbCrLf & _
" T.CONSTRAINT_NAME = K.CONSTRAINT_NAME And T.CONSTRAINT_TYPE = 'PRIMARY KEY'  " & vbCrLf & _
"  ) " & vbCrLf & _
" On T.Table_Name=i_s.Table_Name And i_s.Column_Name=K.column_Name " & vbCrLf & _
" WHERE  OBJECTPROPERTY(OBJECT_ID(i_s.TABLE_SCHEMA+'.'+i_s.TABLE_NAME), 'IsMsShipped')=0 " & vbCrLf & _
" AND i_s.TABLE_NAME ='" & Replace(parTableName, "'", "''") & "' " & vbCrLf & _
" Order By   i_s.TABLE_NAME, i_s.ORDINAL_POSITION"
        Return strSQL

    End Function

    ''' <summary>
    ''' sp_databases returns one row per database the login can see, and the table is handed back
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetAllDBDT(ByRef parCn As SqlConnection) As DataTable
        Dim dt As DataTable
        dt = GetDBTable("sp_databases", Nothing, parCn)
        Return dt
    End Function
    Public Shared Function GetAllTablesDT(ByRef parCn As SqlConnection) As DataTable
        Dim dt As DataTable

        ' Type 'U' selects user tables sorted by name. The IsNull to '0' means a table whose
        ' OBJECTPROPERTY result is NULL still counts as not shipped and is kept.
        Dim strSQL As String = " SELECT  [name] FROM  sysobjects WHERE type = 'U' " & vbCrLf & _
           "           And IsNull(OBJECTPROPERTY(id, 'IsMsShipped'),'0') = '0' Order by [name] "
        dt = GetDBTable(strSQL, Nothing, parCn)
        Return dt
    End Function
    ''' <summary>
    ''' SQL2000 and UnKnown get the 2000 text and every later version gets the 2005 text. This
    ''' method takes parOrderTxt before parWhereTxt, while the builders take where before order, so
    ''' the calls below swap them back into place.
    ''' </summary>
    Public Shared Function GetAllColFrmSQL(ByVal parTableName As String, Optional ByVal parDBName As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As String
        Dim msvers As MSSqlVersion = GetMSSQLVersion(parSqlCn)
        Select Case msvers
            Case MSSqlVersion.SQL2000, MSSqlVersion.UnKnown
                Return GetAllColFrmSQL2000(parTableName, parDBName, parSelectTxt, parWhereTxt, parOrderTxt)
            Case Else
                Return GetAllColFrmSQL2005(parTableName, parDBName, parSelectTxt, parWhereTxt, parOrderTxt)
        End Select
    End Function

    Public Shared Function GetAllColFrmSQL2000(ByVal parTableName As String, Optional ByVal parDBName As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        Dim strSQL As String
        Dim dbDot As String = ""
        ' In VB, comparing a string to Nothing also treats "" as Nothing, so both null and empty
        ' names leave dbDot empty. Otherwise each system table is qualified as [db].dbo., with "]"
        ' doubled, so "a]b" becomes "[a]]b].dbo.".
        If parDBName <> Nothing Then dbDot = "[" & Replace(parDBName, "]", "]]") & "].dbo."
        ' Top 100 Percent lets this text carry its ORDER BY when embedded in the inline function
        ' built by GetFnTableSchemaDTSql. DataLength takes the smaller of the stored byte length
        ' and PRECISION, so nvarchar(50) with length 100 and precision 50 yields 50. The Rpt
        ' columns turn the flags into display marks: 'V' for key or identity, 'X' for not
        ' nullable.
        strSQL = " Select Top 100 Percent " & vbCrLf & _
         "         [TableName]= d.name " & vbCrLf & _
         "       , [ColName]=a.name " & vbCrLf & _
         "       , [Description]=IsNull(g.[value],'')   " & vbCrLf & _
         "       , [PKFlag]= IsNull((SELECT 1 FROM " & dbDot & "sysobjects where xtype='PK' And parent_obj=a.id " & vbCrLf & _
         "                           And name in ( SELECT name FROM " & dbDot & "sysindexes " & vbCrLf & _
         "                                       WHERE indid in( SELECT indid FROM " & dbDot & "sysindexkeys WHERE id = a.id AND colid=a.colid ))) , 0)  " & vbCrLf & _
         "       , [DataType]=b.name  " & vbCrLf & _
         "       , [DataLength]=(case when a.length<  COLUMNPROPERTY(a.id,a.name,'PRECISION') then a.length else  COLUMNPROPERTY(a.id,a.name,'PRECISION')  end )  " & vbCrLf & _
         "       , [IsIdentityFlag]=  COLUMNPROPERTY( a.id,a.name,'IsIdentity') " & vbCrLf & _
         "       , [Character_Max_Length]=a.length  " & vbCrLf & _
         "       , [Char_Max_Length]=COLUMNPROPERTY(a.id,a.name,'PRECISION')  " & vbCrLf & _
         "       , [DecimalLength]=IsNull(COLUMNPROPERTY(a.id,a.name,'Scale'),0)  " & vbCrLf & _
         "       , [IsNullFlag]=  a.isnullable  " & vbCrLf & _
         "       , [DefaultValue]=IsNull(e.text,'')  " & vbCrLf & _
         "       , [RptPKFlag]= ( Case When IsNull((SELECT 1 FROM " & dbDot & "sysobjects where xtype='PK' And parent_obj=a.id " & vbCrLf & _
         "                           And name in ( SELECT name FROM " & dbDot & "sysindexes " & vbCrLf & _
         "                                       WHERE indid in( SELECT indid FROM " & dbDot & "sysindexkeys WHERE id = a.id AND colid=a.colid ))) , 0)='1' Then 'V' Else ''End )  " & vbCrLf & _
         "       , [RptIsIdentityFlag]=  (Case When COLUMNPROPERTY( a.id,a.name,'IsIdentity')=1 Then 'V' Else ''End ) " & vbCrLf & _
         "       , [RptIsNullFlag]=  (Case When a.isnullable=0 Then 'X' Else '' End )  " & vbCrLf & _
         "   FROM " & dbDot & "syscolumns a  " & vbCrLf & _
         "            Join " & dbDot & "sysobjects d on a.id=d.id  " & vbCrLf & _
         "           Left Join " & dbDot & "systypes b on a.xusertype=b.xusertype " & vbCrLf & _
         "           left join " & dbDot & "syscomments e on a.cdefault=e.id " & vbCrLf & _
         "           left join " & dbDot & "sysproperties g on a.id=g.id and a.colid=g.smallid  " & vbCrLf & _
         "           --left join sysproperties f on d.id=f.id and f.smallid=0  " & vbCrLf & _
         "   Where 1=1 " & vbCrLf
        ' The name is placed in a literal with quotes doubled, so O'Brien becomes 'O''Brien'.
        If parTableName <> Nothing Then strSQL &= " And d.name='" & Replace(parTableName, "'", "''") & "'" & vbCrLf
        ' The "Where 1=1" line lets each optional filter begin with And. parWhereTxt is appended
        ' verbatim with no line break, so it must start with And or Or and be a complete
        ' condition.
        If parWhereTxt <> Nothing Then strSQL &= parWhereTxt
        strSQL &= " Order By "
        ' "Order By" is always emitted, so a non-empty parOrderTxt must be a full sort list;
        ' without one, rows follow colorder, the column definition order.
        If parOrderTxt <> Nothing Then strSQL &= parOrderTxt Else strSQL &= " a.colorder  " & vbCrLf
        Return strSQL
    End Function
    ''' <summary>
    ''' Same column list, filters and ordering as the 2000 text. Only the description join differs:
    ''' sys.extended_properties with class 1, major_id as the object id and minor_id as the column
    ''' id.
    ''' </summary>
    Public Shared Function GetAllColFrmSQL2005(ByVal parTableName As String, Optional ByVal parDBName As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSQL As String
        Dim dbDot As String = ""
        If parDBName <> Nothing Then dbDot = "[" & Replace(parDBName, "]", "]]") & "].dbo."
        ' When a database name is given, sys.extended_properties is qualified as [db].sys. rather
        ' than with dbDot, because it lives in the sys schema, not dbo.
        strSQL = " Select Top 100 Percent" & vbCrLf & _
         "         [TableName]= d.name " & vbCrLf & _
         "       , [ColName]=a.name " & vbCrLf & _
         "       , [Description]=IsNull(g.[value],'')   " & vbCrLf & _
         "       , [PKFlag]= IsNull((SELECT 1 FROM " & dbDot & "sysobjects where xtype='PK' And parent_obj=a.id " & vbCrLf & _
         "                           And name in ( SELECT name FROM " & dbDot & "sysindexes " & vbCrLf & _
         "                                       WHERE indid in( SELECT indid FROM " & dbDot & "sysindexkeys WHERE id = a.id AND colid=a.colid ))) , 0)  " & vbCrLf & _
         "       , [DataType]=b.name  " & vbCrLf & _
         "       , [DataLength]=(case when a.length<  COLUMNPROPERTY(a.id,a.name,'PRECISION') then a.length else  COLUMNPROPERTY(a.id,a.name,'PRECISION')  end )  " & vbCrLf & _
         "       , [IsIdentityFlag]=  COLUMNPROPERTY( a.id,a.name,'IsIdentity') " & vbCrLf & _
         "       , [Character_Max_Length]=a.length  " & vbCrLf & _
         "       , [Char_Max_Length]=COLUMNPROPERTY(a.id,a.name,'PRECISION')  " & vbCrLf & _
         "       , [DecimalLength]=IsNull(COLUMNPROPERTY(a.id,a.name,'Scale'),0)  " & vbCrLf & _
         "       , [IsNullFlag]=  a.isnullable  " & vbCrLf & _
         "       , [DefaultValue]=IsNull(e.text,'')  " & vbCrLf & _
         "       , [RptPKFlag]= ( Case When IsNull((SELECT 1 FROM " & dbDot & "sysobjects where xtype='PK' And parent_obj=a.id " & vbCrLf & _
         "                           And name in ( SELECT name FROM " & dbDot & "sysindexes " & vbCrLf & _
         "                                       WHERE indid in( SELECT indid FROM " & dbDot & "sysindexkeys WHERE id = a.id AND colid=a.colid ))) , 0)='1' Then 'V' Else ''End )  " & vbCrLf & _
         "       , [RptIsIdentityFlag]=  (Case When COLUMNPROPERTY( a.id,a.name,'IsIdentity')=1 Then 'V' Else ''End ) " & vbCrLf & _
         "       , [RptIsNullFlag]=  (Case When a.isnullable=0 Then 'X' Else '' End )  " & vbCrLf & _
         "   FROM " & dbDot & "syscolumns a  " & vbCrLf & _
         "            Join " & dbDot & "sysobjects d on a.id=d.id  " & vbCrLf & _
         "           Left Join " & dbDot & "systypes b on a.xusertype=b.xusertype " & vbCrLf & _
         "           left join " & dbDot & "syscomments e on a.cdefault=e.id " & vbCrLf & _
         "           left join " & IIf(parDBName <> Nothing, "[" & Replace(parDBName, "]", "]]") & "].", "") & "sys.extended_properties g on a.id=g.major_id and a.colid=g.minor_id and g.class=1 " & vbCrLf & _
         "           --left join sys.extended_properties f on d.id=f.major_id and f.minor_id=0 " & vbCrLf & _
         "   Where 1=1 " & vbCrLf
        If parTableName <> Nothing Then strSQL &= " And d.name='" & Replace(parTableName, "'", "''") & "'" & vbCrLf
        If parWhereTxt <> Nothing Then strSQL &= parWhereTxt
        strSQL &= " Order By "
        If parOrderTxt <> Nothing Then strSQL &= parOrderTxt Else strSQL &= " a.colorder  " & vbCrLf
        Return strSQL
    End Function

    ''' <summary>
    ''' Unlike GetAllColFrmSQL, an UnKnown version falls to the 2005 text here. Both the version
    ''' query and the column query run on the same connection and transaction.
    ''' </summary>
    Public Shared Function GetAllTableColsDT(ByVal parTableName As String, Optional ByVal parDBName As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim dt As DataTable
        Dim strSQL As String
        ' The transaction is passed through because SqlClient requires a command on a connection
        ' with an open transaction to be enlisted in it.
        Dim ver As MSSqlVersion = GetMSSQLVersion(parSqlCn, parSqlTrans)
        Select Case ver
            Case MSSqlVersion.SQL2000 'SQL Server 2000
                strSQL = GetAllColFrmSQL2000(parTableName, parDBName, parSelectTxt, parWhereTxt, parOrderTxt)
            Case Else
                strSQL = GetAllColFrmSQL2005(parTableName, parDBName, parSelectTxt, parWhereTxt, parOrderTxt)
        End Select
        dt = GetDBTable(strSQL, Nothing, parSqlCn, parSqlTrans)

        Return dt
    End Function

    ''' <summary>
    ''' parObjType is a sysobjects type code, such as 'P' or 'V', placed in a literal with quotes
    ''' doubled. With no IsNull around OBJECTPROPERTY, rows where it yields NULL are excluded,
    ''' unlike in GetAllTablesDT.
    ''' </summary>
    Public Shared Function GetAllSQLObject(ByRef parSqlCn As SqlConnection, ByVal parObjType As String) As DataTable
        Dim dt As DataTable
        Dim strSQL As String = " SELECT  [name] FROM  sysobjects WHERE type = '" & Replace(parObjType, "'", "''") & "' " & vbCrLf & _
           "           And OBJECTPROPERTY(id, 'IsMsShipped') = 0 Order by [name] "
        dt = GetDBTable(strSQL, Nothing, parSqlCn)
        Return dt
    End Function
#Region " GET SQL Server Property"
    ''' <summary>
    ''' Values are major version numbers, with R2 written as 105 so it still sorts above SQL2008.
    ''' The "&lt;= SQL2000" checks depend on this ordering.
    ''' </summary>
    Public Enum MSSqlVersion As Integer
        SQL2008R2 = 105
        SQL2008 = 10
        SQL2005 = 9
        SQL2000 = 8
        UnKnown = 0
    End Enum

    ''' <summary>
    ''' Only the first row's ProductVersion is read. Val parses the leading number up to the second
    ''' dot, so "10.50.1600.1" gives 10.5 (SQL2008R2) and "9.00.5000.00" gives 9 (SQL2005). Any
    ''' version of 10.5 or more, such as 11, also maps to SQL2008R2.
    ''' </summary>
    Public Shared Function GetMSSQLVersion(Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As MSSqlVersion
        Dim dtVer As DataTable
        Dim ver As Double = 0
        dtVer = GetSQLServerInforDT(Nothing, 0, parSqlCn, parSqlTrans)
        ' Appending "" turns a DBNull value into an empty string, which Val reads as 0. That
        ' result, like an empty table, ends as UnKnown.
        If dtVer.Rows.Count > 0 Then ver = Val(dtVer.Rows(0)("ProductVersion") & "")
        If ver >= 10.5 Then
            Return MSSqlVersion.SQL2008R2
        ElseIf ver >= 10 Then
            Return MSSqlVersion.SQL2008
        ElseIf ver >= 9 Then
            Return MSSqlVersion.SQL2005
        ElseIf ver >= 8 Then
            Return MSSqlVersion.SQL2000
        Else
            Return MSSqlVersion.UnKnown
        End If
    End Function

    ''' <summary>
    ''' Runs the SELECT from GetSQLServerInforSQL, which has no FROM and so returns a single row.
    ''' </summary>
    Public Shared Function GetSQLServerInforDT(Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parSelectFlag As Integer = 0, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim strSQL As String = GetSQLServerInforSQL(parSelectTxt, parSelectFlag)
        Return GetDBTable(strSQL, Nothing, parSqlCn, parSqlTrans)
    End Function

    ''' <summary>
    ''' parSelectTxt, when given, replaces the whole column list after "Select". Otherwise the four
    ''' basic properties are selected. SERVERPROPERTY returns NULL for a property the server does
    ''' not know, so the extended list still runs on older servers.
    ''' </summary>
    Private Shared Function GetSQLServerInforSQL(Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parSelectFlag As Integer = 0) As String
        Dim strSQL As String = "Select " & vbCrLf
        If parSelectTxt <> Nothing Then
            strSQL &= parSelectTxt
        Else
            strSQL &= "       SERVERPROPERTY('ProductVersion') As ProductVersion" & vbCrLf & _
                "       , SERVERPROPERTY('ProductLevel') As ProductLevel" & vbCrLf & _
                "       , SERVERPROPERTY('Edition') As Edition" & vbCrLf & _
                "       , SERVERPROPERTY('InstanceName') As InstanceName" & vbCrLf

            ' Only flag values of 3 or more add the extended columns; 0, 1 and 2 give the same
            ' four columns.
            If parSelectFlag > 2 Then
                strSQL &= "       , SERVERPROPERTY('BuildClrVersion') As BuildClrVersion " & vbCrLf & _
                "       , SERVERPROPERTY('Collation') As Collation" & vbCrLf & _
                "       , SERVERPROPERTY('CollationID') As CollationID" & vbCrLf & _
                "       , SERVERPROPERTY('ComparisonStyle') As ComparisonStyle" & vbCrLf & _
                "       , SERVERPROPERTY('ComputerNamePhysicalNetBIOS') As ComputerNamePhysicalNetBIOS" & vbCrLf & _
                "       , SERVERPROPERTY('EditionID') As EditionID" & vbCrLf & _
                "       , SERVERPROPERTY('EngineEdition') As EngineEdition" & vbCrLf & _
                "       , SERVERPROPERTY('IsClustered') As IsClustered" & vbCrLf & _
                "       , SERVERPROPERTY('IsFullTextInstalled') As IsFullTextInstalled" & vbCrLf & _
                "       , SERVERPROPERTY('IsIntegratedSecurityOnly') As IsIntegratedSecurityOnly" & vbCrLf & _
                "       , SERVERPROPERTY('IsSingleUser') As IsSingleUser" & vbCrLf & _
                "       , SERVERPROPERTY('IsSyncWithBackup') As IsSyncWithBackup" & vbCrLf & _
                "       , SERVERPROPERTY('LCID') As LCID" & vbCrLf & _
                "       , SERVERPROPERTY('LicenseType') As LicenseType" & vbCrLf & _
                "       , SERVERPROPERTY('MachineName') As MachineName" & vbCrLf & _
                "       , SERVERPROPERTY('NumLicenses') As NumLicenses" & vbCrLf & _
                "       , SERVERPROPERTY('ProcessID') As ProcessID" & vbCrLf & _
                "       , SERVERPROPERTY('ResourceLastUpdateDateTime') As ResourceLastUpdateDateTime" & vbCrLf & _
                "       , SERVERPROPERTY('ResourceVersion') As ResourceVersion" & vbCrLf & _
                "       , SERVERPROPERTY('ServerName') As ServerName" & vbCrLf & _
                "       , SERVERPROPERTY('SqlCharSet') As SqlCharSet" & vbCrLf & _
                "       , SERVERPROPERTY('SqlCharSetName') As SqlCharSetName" & vbCrLf & _
                "       , SERVERPROPERTY('SqlSortOrder') As SqlSortOrder" & vbCrLf & _
                "       , SERVERPROPERTY('SqlSortOrderName') As SqlSortOrderName" & vbCrLf & _
                "       , SERVERPROPERTY('FilestreamShareName') As FilestreamShareName" & vbCrLf & _
                "       , SERVERPROPERTY('FilestreamConfiguredLevel') As FilestreamConfiguredLevel" & vbCrLf & _
                "       , SERVERPROPERTY('FilestreamEffectiveLevel') As FilestreamEffectiveLevel" & vbCrLf

            End If
        End If

        Return strSQL
    End Function

#End Region

    ''' <summary>
    ''' Each object is joined to its syscomments rows. A long definition spans several rows, so
    ''' concatenating text in colid order rebuilds the source. The left join to the parent gives
    ''' NULL ParentObjName for objects without one.
    ''' </summary>
    Public Shared Function GetObjectContentSQL(ByVal parObjectType As String, Optional ByVal parTableName As String = Nothing) As String
        Dim strSQL As String = ""
        strSQL = "Select " & vbCrLf & _
            "       PO.name As ParentObjName, O.name, C.colid, C.text " & vbCrLf & _
            "   FROM  sysobjects O " & vbCrLf & _
            "       Join syscomments C On O.id=C.id " & vbCrLf & _
            "       Left Join sysobjects PO On O.parent_Obj=PO.id " & vbCrLf & _
            "   WHERE O.type = '" & Replace(parObjectType, "'", "''") & "'" & vbCrLf & _
            "       And OBJECTPROPERTY(O.id, 'IsMsShipped') = 0 " & vbCrLf
        ' IsNull makes objects without a parent compare as '', so a table filter keeps only
        ' objects attached to that table.
        If parTableName <> Nothing Then strSQL &= " And IsNull(PO.name,'')='" & Replace(parTableName, "'", "''") & "'"
        strSQL &= "   Order By O.[name], c.colid"
        Return strSQL
    End Function

    Public Shared Function GetObjectContentDT(ByVal parObjectType As String, Optional ByRef parSqlCn As SqlConnection = Nothing) As DataTable
        ' Passing Nothing as the table name returns every non-shipped object of the type, across
        ' all parents.
        Return GetDBTable(GetObjectContentSQL(parObjectType, Nothing), Nothing, parSqlCn)
    End Function

    ''' <summary>
    ''' The type comes from the SqlDbType enum name, so VarChar with length 50 on table T column C
    ''' gives "Alter Table [T] Add [C]VarChar(50)". On SqlException number 1001 the statement is run
    ''' once more without the length suffix; any other error is rethrown.
    ''' </summary>
    Public Shared Sub AddTableColumn(ByVal parTableName As String, ByVal parColName As String, ByVal parColDataType As System.Data.SqlDbType, Optional ByVal parDataLength As Integer = 0, Optional ByVal parSqlCn As SqlConnection = Nothing)
        Dim strLen As String, strSQL As String
        strSQL = " Alter Table [" & Replace(parTableName, "]", "]]") & "] Add [" & Replace(parColName, "]", "]]") & "]" & parColDataType.ToString()
        ' A length of zero or less adds no suffix, leaving the server's default size for that
        ' type.
        strLen = IIf(parDataLength > 0, "(" & parDataLength & ")", "")
        Try
            GetDBExec(strSQL & strLen, Nothing, parSqlCn)
        Catch sqlEx As SqlException
            If sqlEx.Number = 1001 Then GetDBExec(strSQL, Nothing, parSqlCn) Else Throw sqlEx
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same statement shape and number-1001 retry as AddTableColumn, but with Alter Column,
    ''' changing the type of an existing column.
    ''' </summary>
    Public Shared Sub AlterTableColumn(ByVal parTableName As String, ByVal parColName As String, ByVal parColDataType As System.Data.SqlDbType, Optional ByVal parDataLength As Integer = 0, Optional ByVal parSqlCn As SqlConnection = Nothing)
        Dim strLen As String, strSQL As String
        strSQL = " Alter Table [" & Replace(parTableName, "]", "]]") & "] Alter Column [" & Replace(parColName, "]", "]]") & "]" & parColDataType.ToString()
        strLen = IIf(parDataLength > 0, "(" & parDataLength & ")", "")
        Try
            GetDBExec(strSQL & strLen, Nothing, parSqlCn)
        Catch sqlEx As SqlException
            If sqlEx.Number = 1001 Then GetDBExec(strSQL, Nothing, parSqlCn) Else Throw sqlEx
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Names are bracketed with "]" doubled; the statement runs once with no retry.
    ''' </summary>
    Public Shared Sub DropTableColumn(ByVal parTableName As String, ByVal parColName As String, Optional ByVal parSqlCn As SqlConnection = Nothing)
        Dim strSQL As String
        strSQL = " Alter Table [" & Replace(parTableName, "]", "]]") & "] Drop Column [" & Replace(parColName, "]", "]]") & "]"
        GetDBExec(strSQL, Nothing, parSqlCn)
    End Sub

    ''' <summary>
    ''' The function is created in whatever database the connection points at. A plain CREATE
    ''' FUNCTION fails if fn_GetTableSchemaDT already exists there.
    ''' </summary>
    Public Shared Sub CreateSQLFnTableSchemaDT(Optional ByRef parSqlCn As SqlConnection = Nothing)
        Dim ver As MSSqlVersion
        Dim strSQL As String
        ver = GetMSSQLVersion(parSqlCn)
        strSQL = GetFnTableSchemaDTSql(ver)
        GetDBExec(strSQL, Nothing, parSqlCn)
    End Sub

    Private Shared Function GetFnTableSchemaDTSql(ByVal parMSSqlVer As MSSqlVersion) As String
        Dim sb As StringBuilder
        ' The filter reaches the column query as parWhereTxt after "Where 1=1". IsNull(@p, column)
        ' makes a NULL argument match every row, so fn_GetTableSchemaDT('Orders', NULL) returns
        ' all columns of Orders.
        Dim strWhere As String = "      And d.name=IsNull(@parTableName, d.name) And a.name =IsNull(@parColName, a.name)"
        sb = New StringBuilder()
        sb.Append("CREATE FUNCTION fn_GetTableSchemaDT" & vbCrLf)
        sb.Append("(" & vbCrLf)
        sb.Append("  -- Add the parameters for the function here" & vbCrLf)
        sb.Append("  @parTableName varchar(100)," & vbCrLf)
        sb.Append("  @parColName varchar(100) " & vbCrLf)
        sb.Append(")" & vbCrLf)
        sb.Append("RETURNS TABLE" & vbCrLf)
        sb.Append("AS" & vbCrLf)
        sb.Append("Return" & vbCrLf)
        sb.Append("(" & vbCrLf)
        sb.Append("  -- Add the SELECT statement with parameter references here" & vbCrLf)
        ' UnKnown uses the 2000 text here, as in GetAllColFrmSQL. No table name or database is
        ' passed, so the filtering comes only from the function parameters.
        Select Case parMSSqlVer
            Case MSSqlVersion.SQL2000, MSSqlVersion.UnKnown
                sb.Append(GetAllColFrmSQL2000(Nothing, Nothing, Nothing, strWhere, Nothing) & vbCrLf)
            Case Else
                sb.Append(GetAllColFrmSQL2005(Nothing, Nothing, Nothing, strWhere, Nothing) & vbCrLf)
        End Select
        sb.Append("      )" & vbCrLf)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' GetMSSQLVersion returns only these five values, so one branch always runs. Versions newer
    ''' than 10.5 take the R2 path.
    ''' </summary>
    Public Shared Sub ClearDBLog(ByVal parDBName As String, Optional ByRef parSqlCn As SqlConnection = Nothing)
        Dim ver As MSSqlVersion
        ver = GetMSSQLVersion(parSqlCn)
        Select Case ver
            Case MSSqlVersion.SQL2000, MSSqlVersion.UnKnown
                ClearDBLogBySql2000(parDBName, parSqlCn)
            Case MSSqlVersion.SQL2005
                ClearDBLogBySql2005(parDBName, parSqlCn)
            Case MSSqlVersion.SQL2008
                ClearDBLogBySql2008(parDBName, parSqlCn)
            Case MSSqlVersion.SQL2008R2
                ClearDBLogBySql2008R2(parDBName, parSqlCn)
        End Select
    End Sub

    ''' <summary>
    ''' The statement text comes from MSSQLDML for the given database and runs on the given
    ''' connection. The 2005, 2008 and R2 subs below differ only in which builder they call.
    ''' </summary>
    Public Shared Sub ClearDBLogBySql2000(ByVal parDBName As String, Optional ByRef parSqlCn As SqlConnection = Nothing)
        GetDBExec(MSSQLDML.ClearDBLogBySql2000(parDBName), Nothing, parSqlCn)
    End Sub

    Public Shared Sub ClearDBLogBySql2005(ByVal parDBName As String, Optional ByRef parSqlCn As SqlConnection = Nothing)
        GetDBExec(MSSQLDML.ClearDBLogBySql2005(parDBName), Nothing, parSqlCn)
    End Sub

    Public Shared Sub ClearDBLogBySql2008(ByVal parDBName As String, Optional ByRef parSqlCn As SqlConnection = Nothing)
        GetDBExec(MSSQLDML.ClearDBLogBySql2008(parDBName), Nothing, parSqlCn)
    End Sub

    Public Shared Sub ClearDBLogBySql2008R2(ByVal parDBName As String, Optional ByRef parSqlCn As SqlConnection = Nothing)
        GetDBExec(MSSQLDML.ClearDBLogBySql2008R2(parDBName), Nothing, parSqlCn)
    End Sub

    ''' <summary>
    ''' Both the query and each statement use GetDBTable and GetDBExec without a connection
    ''' argument. Rows run in the order returned, so an exception stops the loop after earlier
    ''' statements have already been applied.
    ''' </summary>
    Public Shared Sub ReBuildIndexFragmentation()
        ' Each row holds one ALTER INDEX statement, REBUILD or REORGANIZE, which is run in turn.
        For Each dr As DataRow In GetDBTable(MSSQLDML.GetIndexFragmentationSql()).Rows
            GetDBExec(dr(0))
        Next
    End Sub
End Class
