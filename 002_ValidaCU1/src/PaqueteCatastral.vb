''' <summary>
''' Carries two untyped public fields, getMapaVPD and Mapas, and no methods.
''' </summary>
Public Class PaqueteCatastral
    Public getMapaVPD, Mapas
End Class
