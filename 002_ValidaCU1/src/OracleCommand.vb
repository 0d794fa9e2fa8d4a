''' <summary>
''' Offers command-shaped members that do no work: both constructors, Prepare and ExecuteNonQuery do
''' nothing, and ExecuteReader returns Nothing.
''' </summary>
Public Class OracleCommand
    Public Connection, CommandType, CreateParameter, Parameters, CommandText

    Public Sub New()

    End Sub

    Public Sub New(a, b)

    End Sub

    Public Function ExecuteReader()
        Return Nothing
    End Function

    Public Sub Prepare()

    End Sub

    Public Sub ExecuteNonQuery()

    End Sub

End Class
