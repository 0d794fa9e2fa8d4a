''' <summary>
''' Holds three untyped public fields, proye, ExtentPantalla and Precision, and no methods.
''' </summary>
Public Class pMapa
    Public proye, ExtentPantalla, Precision
    
End Class
