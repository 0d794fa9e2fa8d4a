' Declares Accesorio with untyped fields and a LeeDeRecordset that does nothing.
Imports CatObjects
Public Class Accesorio

    Public tipo, shape, Proye
    Public NombreTablaFondo As String
    Public lShape As String

    Public Sub LeeDeRecordset(ByVal rs, Proye)

    End Sub
End Class
