''' <summary>
''' Names integer codes for Oracle data types, such as VarChar2, Blob and RefCursor.
''' </summary>
Public Enum OracleDbType
    VarChar2 = 126
    Clob = 105
    Int16 = 111
    Int32 = 112
    Int64 = 113
    [Long] = 109
    Char2 = 104
    Blob = 102
    RefCursor = 121
    Objeto = 129
    [Single] = 122
    [Double] = 108
    [Date] = 106
    [Decimal] = 107
End Enum
