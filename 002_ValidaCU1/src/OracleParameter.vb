''' <summary>
''' Groups parameter settings as untyped public fields with no behaviour of their own.
''' </summary>
Public Class OracleParameter
    Public ParameterName
    Public OracleDbType
    Public Direction
    Public Value
    Public Size
    Public UdtTypeName
    Public DbType
End Class
