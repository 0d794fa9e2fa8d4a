' Declares RendTematico with three untyped public fields and no methods.
Imports CatObjects
Public Class RendTematico
    Public TablaDibujo, CampoValorTipo, CampoValorLongitud
End Class
