''' <summary>
''' Declares adapter, builder, reader, connection and string types whose methods accept arguments
''' and do nothing, with every other member an untyped field.
''' </summary>
Public Class OracleDataAdapter
    Public Sub New(a)

    End Sub
    Public Sub New(a, b)

    End Sub
    Public Sub Fill(a)
    End Sub
    Public Sub Fill(a, b, c, d)
    End Sub
    Public TableMappings
    Public Sub Dispose()

    End Sub
End Class
Public Class OracleCommandBuilder
    Public DataAdapter
    Public GetUpdateCommand
End Class
Namespace Oracle.DataAccess.Client
Public Class OracleDataReader
    Public GetSchemaTable
    Public Read
    Public Item
    End Class
Public Class OracleConnection
    Public ConnectionString
End Class
End Namespace
Namespace Oracle.DataAccess.Types
Public Class OracleString
    Public Shared ReadOnly Null
End Class
End Namespace
