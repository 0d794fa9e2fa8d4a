''' <summary>
''' Declares a reader whose Read and Dispose do nothing; its other members are untyped fields.
''' </summary>
Public Class OracleDataReader
    Public GetSchemaTable
    Sub Read()

    End Sub
    Public Sub Dispose()

    End Sub
    Public HasRows
    Public GetString
    Public Item
End Class
