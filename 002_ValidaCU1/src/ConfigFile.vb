''' <summary>
''' Holds a file name; GetString takes no input and returns Nothing.
''' </summary>
Public Class ConfigFile
    Public NombreFichero As String
    Public Function GetString()

    End Function
End Class
