''' <summary>
''' Types shared by the database helpers.
''' </summary>
Public Class DBBaseTool

    ''' <summary>
    ''' The parameters a caller hands to DBSQLTool with its SQL; each one goes onto the command.
    ''' </summary>
    Public Class ParameterCollection
        Inherits List(Of SqlParameter)
    End Class

End Class
