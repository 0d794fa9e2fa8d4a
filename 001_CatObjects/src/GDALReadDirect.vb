''' <summary>
''' Clase para leer datos directamente desde un Raster
''' </summary>
Public Class GDALReadDirect
    ''' <summary>
    ''' The class holds no state, and the constructor does nothing.
    ''' </summary>
    Sub New()

    End Sub

End Class
