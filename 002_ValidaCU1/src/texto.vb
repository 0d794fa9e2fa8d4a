''' <summary>
''' Declares texto with no members, usable only as a type name.
''' </summary>
Public Class texto

    
End Class
