''' <summary>
''' Exposes SQL Server column types as shared read-only properties, each returning one fixed
''' System.Data.SqlDbType member, so callers can write MSSQLDataType.TypeInt wherever a SqlDbType is
''' expected, such as the type of a command parameter. No state is kept and no instance is needed,
''' so the properties can be read in any order and always give the same value.
''' </summary>
Public Class MSSQLDataType

    Public Shared ReadOnly Property TypeInt As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property TypeVarchar As System.Data.SqlDbType
        Get
            ' VarChar is the non-Unicode string type; TypeNVarChar and TypeNChar are the Unicode
            ' ones, so the choice should match how the target column is declared.
            Return System.Data.SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property TypeBit As System.Data.SqlDbType
        Get
            ' Bit is SQL Server's single-bit type, which ADO.NET pairs with a .NET Boolean.
            Return System.Data.SqlDbType.Bit
        End Get
    End Property
    Public Shared ReadOnly Property TypeDateTime As System.Data.SqlDbType
        Get
            ' DateTime is the wider and finer of the two date types; TypeSmallDateTime has a
            ' narrower range and only minute precision.
            Return System.Data.SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property TypeDecimal As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.Decimal
        End Get
    End Property

    Public Shared ReadOnly Property TypeFloat As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.Float
        End Get
    End Property

    Public Shared ReadOnly Property TypeImage As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.Image
        End Get
    End Property

    Public Shared ReadOnly Property TypeMoney As System.Data.SqlDbType
        Get
            ' Money and SmallMoney are fixed-point currency types, so they are not interchangeable
            ' with TypeFloat or TypeReal, which are approximate.
            Return System.Data.SqlDbType.Money
        End Get
    End Property

    Public Shared ReadOnly Property TypeNText As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.NText
        End Get
    End Property

    Public Shared ReadOnly Property TypeNVarChar As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property TypeSmallDateTime As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.SmallDateTime
        End Get
    End Property

    Public Shared ReadOnly Property TypeSmallInt As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.SmallInt
        End Get
    End Property

    Public Shared ReadOnly Property TypeText As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.Text
        End Get
    End Property
    Public Shared ReadOnly Property TypeBigInt As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.BigInt
        End Get
    End Property
    Public Shared ReadOnly Property TypeBinary As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.Binary
        End Get
    End Property

    Public Shared ReadOnly Property TypeChar As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.Char
        End Get
    End Property
    Public Shared ReadOnly Property TypeNChar As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.NChar
        End Get
    End Property
    Public Shared ReadOnly Property TypeReal As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.Real
        End Get
    End Property
    Public Shared ReadOnly Property TypeSmallMoney As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.SmallMoney
        End Get
    End Property
    Public Shared ReadOnly Property TypeVariant As System.Data.SqlDbType
        Get
            ' Variant is sql_variant, a column type that can hold values of several different base
            ' types.
            Return System.Data.SqlDbType.Variant
        End Get
    End Property
    Public Shared ReadOnly Property TypeTimestamp As System.Data.SqlDbType
        Get
            ' In SqlDbType, Timestamp is the automatically generated row version binary value, not
            ' a date or time, so TypeDateTime is the one for date values.
            Return System.Data.SqlDbType.Timestamp
        End Get
    End Property
    Public Shared ReadOnly Property TypeTinyInt As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.TinyInt
        End Get
    End Property
    Public Shared ReadOnly Property TypeUniqueIdentifier As System.Data.SqlDbType
        Get
            ' UniqueIdentifier is the SQL Server GUID type and pairs with a .NET Guid.
            Return System.Data.SqlDbType.UniqueIdentifier
        End Get
    End Property
    Public Shared ReadOnly Property TypeVarBinary As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.VarBinary
        End Get
    End Property
    Public Shared ReadOnly Property TypeXml As System.Data.SqlDbType
        Get
            Return System.Data.SqlDbType.Xml
        End Get
    End Property
End Class
