''' <summary>
''' Carries one untyped public field, PaqueteSigca, shaped like PaqueteDeteccion.
''' </summary>
Public Class PaqueteShapefile
    Public PaqueteSigca
End Class
