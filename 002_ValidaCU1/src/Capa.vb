' Declares Capa with one untyped public field, Tablas, holding any Object.
Imports CatObjects
Public Class Capa
    Public Tablas
End Class
