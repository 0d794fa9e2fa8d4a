''' <summary>
''' Declares Punto with no members, usable only as a type name.
''' </summary>
Public Class Punto
End Class
