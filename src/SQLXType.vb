' Exposes the one- and two-letter object type codes found in the type column of SQL Server's
' sys.objects catalog view as named, read-only shared properties. Callers can then filter or
' compare on a readable name instead of a bare literal. Each getter returns a fixed string and
' holds no state.
Imports MyDBTools, System.Data.SqlClient

Public Class SQLXType
    ''' <summary>
    ''' The type column is char(2), so one-letter codes such as C come back padded with a space. A
    ''' .NET string comparison against these values needs the column value trimmed first.
    ''' </summary>
    Public Shared ReadOnly Property Aggregate_function() As String
        Get
            Return "AF"
        End Get
    End Property
    Public Shared ReadOnly Property Check_Constraint() As String
        Get
            Return "C"
        End Get
    End Property
    Public Shared ReadOnly Property Default_Or_Default_Constraint() As String
        Get
            Return "D"
        End Get
    End Property
    Public Shared ReadOnly Property Foreign_Key_Constraint() As String
        Get
            Return "F"
        End Get
    End Property
    Public Shared ReadOnly Property Log() As String
        Get
            Return "L"
        End Get
    End Property
    ''' <summary>
    ''' FN is a T-SQL scalar function, while FS and FT below are the CLR assembly counterparts.
    ''' </summary>
    Public Shared ReadOnly Property Scalar_Function() As String
        Get
            Return "FN"
        End Get
    End Property
    Public Shared ReadOnly Property Assembly_Scalar_Function() As String
        Get
            Return "FS"
        End Get
    End Property
    Public Shared ReadOnly Property Assembly_Table_Valued_Function() As String
        Get
            Return "FT"
        End Get
    End Property
    Public Shared ReadOnly Property Internal_Table() As String
        Get
            Return "IT"
        End Get
    End Property
    ''' <summary>
    ''' P and PC separate T-SQL and CLR stored procedures, and X marks the extended procedure kind.
    ''' </summary>
    Public Shared ReadOnly Property Stored_Procedure() As String
        Get
            Return "P"
        End Get
    End Property
    Public Shared ReadOnly Property Assembly_Stored_Procedure() As String
        Get
            Return "PC"
        End Get
    End Property
    Public Shared ReadOnly Property Primary_Key_Constraint() As String
        Get
            Return "PK"
        End Get
    End Property
    Public Shared ReadOnly Property Replication_Filter_Stored_Procedure() As String
        Get
            Return "RF"
        End Get
    End Property
    Public Shared ReadOnly Property System_Table() As String
        Get
            Return "S"
        End Get
    End Property
    Public Shared ReadOnly Property Synonym() As String
        Get
            Return "SN"
        End Get
    End Property
    Public Shared ReadOnly Property Service_Queue() As String
        Get
            Return "SQ"
        End Get
    End Property
    ''' <summary>
    ''' TA and TR separate CLR and T-SQL DML triggers.
    ''' </summary>
    Public Shared ReadOnly Property Assembly_DML_Trigger() As String
        Get
            Return "TA"
        End Get
    End Property
    Public Shared ReadOnly Property SQL_Table_Valued_Function() As String
        Get
            Return "TF"
        End Get
    End Property
    Public Shared ReadOnly Property SQL_DML_Trigger() As String
        Get
            Return "TR"
        End Get
    End Property
    Public Shared ReadOnly Property Table_Type() As String
        Get
            Return "TT"
        End Get
    End Property
    ''' <summary>
    ''' U marks user tables, as opposed to S for system tables, so filtering sys.objects on it lists
    ''' the database's own tables.
    ''' </summary>
    Public Shared ReadOnly Property Table_User_Defined() As String
        Get
            Return "U"
        End Get
    End Property
    Public Shared ReadOnly Property Unique_Constraint() As String
        Get
            Return "UQ"
        End Get
    End Property
    Public Shared ReadOnly Property View() As String
        Get
            Return "V"
        End Get
    End Property
    Public Shared ReadOnly Property Extended_Stored_Procedure() As String
        Get
            Return "X"
        End Get
    End Property
End Class
