''' <summary>
''' A parameter of ComandoOracle: what createParameter sets and what the Oracle command built from
''' it reads back (ComandoOracle.ejecuta*, RecSetDirect). The Collection keys it by ParameterName.
''' </summary>
Public Class ParametroOracle
    Public ParameterName As String
    Public OracleDBType As Integer
    Public Direction As Integer
    Public Size As Integer
    Public Value As Object
    Public UdtTypeName As String
End Class
