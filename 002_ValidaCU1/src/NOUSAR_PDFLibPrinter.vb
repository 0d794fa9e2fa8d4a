Imports CatObjects
Imports iTextSharp.text
Imports iTextSharp.text.pdf
''' <summary>
''' The listing printer behind FormFichero's Imprimir (through Accesorios.ImprimeListado): it writes
''' the lines it is given to the PDF file named by BaseName, handing on to NuGet's
''' iTextSharp.LGPLv2.Core. Positions and font sizes come in the units of the page passed to
''' StartDoc and NewPage (1960 x 2700), measured from the top left corner, and are scaled onto an
''' A4 page.
''' </summary>
Public Class NOUSAR_PDFLibPrinter
    ''' <summary>Set by the caller, which asks itself whether to open the PDF afterwards.</summary>
    Public Previsualizar
    Public BaseName
    Private doc As Document
    Private cb As PdfContentByte
    Private escala As Single, fuente As BaseFont, altoFuente As Single
    Private colorTexto As New BaseColor(0, 0, 0), alineacion As Integer = Element.ALIGN_LEFT
    ''' <summary>
    ''' Opens the PDF at BaseName. Returns 0 when no document was started.
    ''' </summary>
    Public Function StartDoc(nombre, anchoPagina, altoPagina, Optional d = Nothing, Optional e = Nothing)
        doc = New Document(PageSize.A4, 0, 0, 0, 0)
        Dim escritor = PdfWriter.GetInstance(doc, New IO.FileStream(BaseName, IO.FileMode.Create))
        doc.AddTitle(nombre)
        doc.Open()
        cb = escritor.DirectContent
        escala = Math.Min(PageSize.A4.Width / anchoPagina, PageSize.A4.Height / altoPagina)
        Return If(doc.IsOpen(), 1, 0)
    End Function
    ''' <summary>Text in a PDF has no background, so both modes print alike.</summary>
    Public Sub SetBkMode(a As Boolean)
    End Sub
    ''' <summary>A Windows colour value, &amp;HBBGGRR.</summary>
    Public Sub SetTextColor(a)
        Dim c As Integer = a
        colorTexto = New BaseColor(c And &HFF, (c >> 8) And &HFF, (c >> 16) And &HFF)
    End Sub
    ''' <summary>"L", "C" or "R".</summary>
    Public Sub SetTextAlign(a)
        alineacion = If(a = "R", Element.ALIGN_RIGHT, If(a = "C", Element.ALIGN_CENTER, Element.ALIGN_LEFT))
    End Sub
    ''' <summary>
    ''' Takes eight untyped arguments in a fixed order: the font name and its height (the third) are
    ''' used.
    ''' </summary>
    Public Sub SetFont(a, b, c, d, e, f, g, h)
        fuente = FontFactory.GetFont(a, BaseFont.CP1252, c * escala).BaseFont
        altoFuente = c
    End Sub
    ''' <summary>
    ''' NewPage and DrawTexto have no Return and give Nothing.
    ''' </summary>
    Public Function NewPage(a, b)
        doc.NewPage()
    End Function
    ''' <summary>Writes the text with its top at (a, b).</summary>
    Public Function DrawTexto(a, b, c)
        cb.BeginText()
        cb.SetFontAndSize(fuente, altoFuente * escala)
        cb.SetColorFill(colorTexto)
        cb.ShowTextAligned(alineacion, c, a * escala, PageSize.A4.Height - (b + altoFuente) * escala, 0)
        cb.EndText()
    End Function
    Public Sub EndDoc()
        doc.Close()
    End Sub
End Class
