Imports CatObjects
Public Class NOUSAR_PDFLibPrinter
    Public Previsualizar
    Public BaseName
    Public StartDoc
    Public Sub SetBkMode(a As Boolean)
    End Sub
    Public Sub SetTextColor(a)
    End Sub
    Public Sub SetTextAlign(a)
    End Sub
    ''' <summary>
    ''' Takes eight untyped arguments in a fixed order.
    ''' </summary>
    Public Sub SetFont(a, b, c, d, e, f, g, h)
    End Sub
    ''' <summary>
    ''' NewPage and DrawTexto have no Return and give Nothing.
    ''' </summary>
    Public Function NewPage(a, b)

    End Function
    Public Function DrawTexto(a, b, c)

    End Function
    Public Sub EndDoc()

    End Sub
End Class
