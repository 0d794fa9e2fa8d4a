' Declares shared properties Varchar2, an Int32 starting at 0, and object, untyped and starting as
' Nothing.
Namespace Client
Public Class OracleDbType
    Public Shared Property Varchar2 As Int32
    Public Shared Property [object] As Object
End Class

End Namespace
