''' <summary>
''' Common helpers.
''' </summary>
Public Class BaseComTools

    ''' <summary>
    ''' The folder path with one closing backslash: "D:\DB" and "D:\DB\" both give "D:\DB\".
    ''' </summary>
    Public Shared Function ChkPathFormat(ByVal parPath As String) As String
        Return parPath.TrimEnd("\"c) & "\"
    End Function

End Class
