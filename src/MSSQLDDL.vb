Imports MyWinTools.BaseComTools
''' <summary>
''' Microsoft SQL Server DDL
''' </summary>
''' <remarks></remarks>
Public Class MSSQLDDL

    ''' <summary>
    ''' 返回 MSSQL 建表 DDL 語法
    ''' </summary>
    ''' <param name="parDT"></param>
    ''' <param name="parTableName"></param>
    ''' <param name="parExecFlag">結尾符號，默認為：分號</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateTableSQL(ByVal parDT As DataTable, ByVal parTableName As String, Optional ByVal parExecFlag As String = ";") As String
        Dim TMPSql, 建表SQL, 主鍵欄位 As String
        Dim LineColCount As Integer

        建表SQL = " Create Table [dbo].[" & parTableName & "] (" & vbCrLf
        TMPSql = "" : 主鍵欄位 = "" : LineColCount = 0

        For I As Integer = 0 To parDT.Rows.Count - 1
            ' The separator goes before every column but the first, so the list never starts or
            ' ends with a comma.
            If TMPSql <> "" Then TMPSql += ", "

            'column name
            'data type -- ***********要特別處理(i.e.如果是char-->要給他給長度)
            'collate
            'null or not null
            'primary key
            LineColCount = 1 : TMPSql += GetColSqlDDLTxt(parDT.Rows(I))
            If LineColCount = 3 Then TMPSql += vbCrLf : LineColCount = 0 '換行
            ' Rows whose PKFlag is "1" join the key in the order they appear in parDT, so row
            ' order sets the key column order.
            If parDT.Rows(I).Item("PKFlag") = "1" Then
                If 主鍵欄位 <> "" Then 主鍵欄位 += ", "
                主鍵欄位 += "[" & parDT.Rows(I).Item("ColName") & "]" & vbCrLf
            End If
        Next

        建表SQL += TMPSql & vbCrLf & " ) ON [PRIMARY] " & vbCrLf & _
                    "        " & parExecFlag & vbCrLf & vbCrLf

        ' When no row is flagged, only the CREATE TABLE is returned and no primary key constraint
        ' is added.
        If 主鍵欄位 <> "" Then
            建表SQL += " ALTER TABLE [dbo].[" & parTableName & "] WITH NOCHECK ADD " & vbCrLf & _
                        "             CONSTRAINT [PK_" & parTableName & "] PRIMARY KEY  CLUSTERED " & vbCrLf & _
                        " (" & vbCrLf & 主鍵欄位 & vbCrLf & _
                        ")  ON [PRIMARY]  " & vbCrLf & _
                        "    " & parExecFlag & vbCrLf
        End If

        Return 建表SQL

    End Function

    ''' <summary>
    ''' ALTER COLUMN 時，①型態、長度、NULL/NOT NULL不能一起改 ②DEFAULT VALUE 不能直接調整(因為已有DEFAULT NAME，要先DROP..再ADD...)
    ''' Alter Column 的SQL語法
    ''' </summary>
    ''' <param name="parRow"></param>
    ''' <param name="parTableName"></param>
    ''' <param name="parAlterType">1:Add 2:Alter 3:Drop</param>
    ''' <param name="parExecFlag">結尾符號，默認為：分號</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AlterColSqlTxt(ByVal parRow As DataRow, ByVal parTableName As String, _
                                             Optional ByVal parAlterType As AlterColType = AlterColType.Add, _
                                             Optional ByVal parExecFlag As String = ";") As String

        Dim AlterSql As String = ""

        Select Case parAlterType
            Case AlterColType.Add : AlterSql = " Add " & GetColSqlDDLTxt(parRow)
            Case AlterColType.Alter : AlterSql = " Alter Column " & GetColSqlDDLTxt(parRow)
            ' Drop reads only ColName; the other column fields are not used.
            Case AlterColType.Drop : AlterSql = " Drop Column " & parRow.Item("ColName")
        End Select

        ' The table name is written without brackets.
        AlterColSqlTxt = " ALTER TABLE " & parTableName & AlterSql & parExecFlag

        'ALTER TABLE Area ADD
        '    AreaName Varchar(20),
        '    AreaEngName Varchar(30) 

    End Function

    ''' <summary>
    ''' *欄位語法
    ''' </summary>
    ''' <param name="parRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetColSqlDDLTxt(ByVal parRow As DataRow) As String

        Dim ColSqlTxt As String = ""
        ' The type is matched case-insensitively but written as given, so "VarChar" still gets its
        ' length and collation.
        Select Case LCase(parRow("DataType"))
            Case "decimal", "numeric"
                ' A DataLength holding precision and scale, such as "18,2", is written after the
                ' type; any other DataLength leaves the server's default precision. Appending ""
                ' turns a DBNull IsIdentityFlag into an empty string, so a missing flag gives no
                ' IDENTITY. IsNullFlag "1" gives NULL; any other value gives NOT NULL.
                ColSqlTxt += "[" & parRow("ColName") & "] [" & parRow("DataType") & "] " & IIf(InStr(parRow("DataLength") & "", ",") > 0, "(" & parRow("DataLength") & ") ", "") & IIf(parRow("IsIdentityFlag") & "" = "1", "IDENTITY(1,1)", "") & IIf(parRow("IsNullFlag") = "1", " ", " Not ") & " Null "
            Case "text", "ntext"
                ColSqlTxt += "[" & parRow("ColName") & "] [" & parRow("DataType") & "] COLLATE Chinese_Taiwan_Stroke_CI_AS " & IIf(parRow("IsNullFlag") = "1", " ", " Not ") & " Null "
            Case "varchar", "nvarchar", "char", "nchar"
                ' Only these string types and varbinary take a length, read from DataLength; text
                ' and ntext get the collation without one.
                ColSqlTxt += "[" & parRow("ColName") & "] [" & parRow("DataType") & "] (" & parRow("DataLength") & ") COLLATE Chinese_Taiwan_Stroke_CI_AS " & IIf(parRow("IsNullFlag") = "1", " ", " Not ") & " Null "
            Case "varbinary"
                ColSqlTxt += "[" & parRow("ColName") & "] [" & parRow("DataType") & "] (" & parRow("DataLength") & ") " & IIf(parRow("IsNullFlag") = "1", " ", " Not ") & " Null "
            Case Else
                ColSqlTxt += "[" & parRow("ColName") & "] [" & parRow("DataType") & "] " & IIf(parRow("IsIdentityFlag") & "" = "1", "IDENTITY(1,1)", "") & IIf(parRow("IsNullFlag") = "1", " ", " Not ") & " Null "
        End Select
        Return ColSqlTxt

    End Function

    ''' <summary>
    ''' 建資料庫語法
    ''' </summary>
    ''' <param name="parDBName"></param>
    ''' <param name="parDBPath"></param>
    ''' <param name="parExecFlag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCreateDBSql(ByVal parDBName As String, ByVal parDBPath As String, Optional ByVal parExecFlag As String = ";") As String

        ' The database name is appended directly to what ChkPathFormat returns. With "D:\DB\" and
        ' "Sales", the files are D:\DB\Sales_Data.mdf and D:\DB\Sales_Log.ldf.
        Dim MDBPath As String = ChkPathFormat(parDBPath) & parDBName
        Dim CreateDBSql As String
        'D:\DB\AdventureWorks2014_data
        CreateDBSql = " Create DataBase " & parDBName & vbCrLf & _
                        " ON " & vbCrLf & _
                            " ( NAME = " & parDBName & "_Data," & vbCrLf & _
                            "   FILENAME = '" & MDBPath & "_Data.mdf' " & vbCrLf & _
                            "   , SIZE = 10  " & vbCrLf & _
                            "   , MAXSIZE = 50" & vbCrLf & _
                            "   , FILEGROWTH = 5 " & vbCrLf & _
                            "   )" & vbCrLf & _
                        " LOG ON " & vbCrLf & _
                            " ( NAME = " & parDBName & "_Log, " & vbCrLf & _
                            "   FILENAME ='" & MDBPath & "_Log.ldf' " & vbCrLf & _
                            "   , SIZE = 5MB " & vbCrLf & _
                            "   , MAXSIZE = 25MB " & vbCrLf & _
                            "   , FILEGROWTH = 5MB  " & vbCrLf & _
                            "   ) " & vbCrLf & _
                        parExecFlag

        Return CreateDBSql
    End Function

    ''' <summary>
    ''' Restore Database from Disk SQL 語法
    ''' </summary>
    ''' <param name="parDBName"></param>
    ''' <param name="parDBBKFilePath"></param>
    ''' <param name="parDBPath">D:\DB</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRestoreDBSql(ByVal parDBName As String, ByVal parDBBKFilePath As String, _
                                               ByVal parDBPath As String, _
                                               ByVal parLogicalDataName As String, ByVal parLogicalLogName As String) As String

        Dim MDBPath As String = ChkPathFormat(parDBPath) & parDBName
        ' The leading ";" ends any statement placed before this one. REPLACE overwrites an
        ' existing database of the same name. Each MOVE name must match a logical file name stored
        ' in the backup.
        Dim RestoreDBSql As String = "; Restore DataBase " & parDBName & " From Disk='" & parDBBKFilePath & "'" & vbCrLf & _
                                    "  WITH Replace " & vbCrLf & _
                                    "  , Move '" & parLogicalDataName & "' TO '" & MDBPath & "_Data.mdf'" & vbCrLf & _
                                    "  , Move '" & parLogicalLogName & "' TO '" & MDBPath & "_Log.ldf'" & vbCrLf

        Return RestoreDBSql
    End Function

    Public Enum AlterColType
        Add = 1
        Alter = 2
        Drop = 3
    End Enum

End Class
