#Region "Imports"

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Math
Imports System.Drawing.Imaging

#End Region

Module DrawLib

#Region "Api de dibujo"

#Region "Declaraciones"

    Public Declare Sub ReleaseCapture Lib "User32" ()
    Public Declare Function SetCapture Lib "User32" (ByVal hWnd As Integer) As Integer

    Public Declare Function SetROP2 Lib "gdi32" (ByVal hdc As Integer, ByVal nDrawMode As Integer) As Integer
    Public Declare Function SelectObject Lib "gdi32" (ByVal hdc As Integer, ByVal hObject As Integer) As Integer
    Declare Function DeleteObject Lib "gdi32" (ByVal hObject As Long) As Integer

#End Region

    ''' <summary>
    ''' funcion que realiza la fusion o el mezclado de la imagen RGB del objeto y el dibujo ARGB con los válculos de las geometrias
    ''' </summary>
    ''' <param name="x">Desplazamiento horizontal en pixeles de la imagen del mapBase</param>
    ''' <param name="y">Desplazamiento vertical en pixeles de la imagen del mapBase</param>
    ''' <param name="Width">Ancho en pixeles del mapBase</param>
    ''' <param name="Height">Alto en pixeles del mapBase</param>
    ''' <param name="gra">mapBase en formato grafico VB.NET</param>
    ''' <param name="BMPDibujo">Dibujo ARGB del calculo de las geometrias</param>
    ''' <param name="valorTransparencia">valor de transparencia que se le aplica adicionalmente a la capa a dibujar </param>
    ''' <param name="Rotation">giro que se le va a aplicar al dibujo</param>
    ''' <returns>Valor booleano. False en caso de error</returns>
    Public Function realizarMezclado(ByVal x As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByRef gra As Graphics, BMPDibujo As Bitmap, valorTransparencia As Integer, Rotation As RotateFlipType) As Boolean

        ' With no drawing, the function exits and returns False. The drawing is cloned so that
        ' the flip and transparency below leave the caller's bitmap unchanged.
        Dim imm1 As Bitmap = Nothing
        Dim ia As ImageAttributes = Nothing
        Try
            If BMPDibujo Is Nothing Then Exit Function

            imm1 = BMPDibujo.Clone()

            ' Bitmaps without an alpha channel get white as their transparent colour, so their
            ' blank background does not cover the map.
            If imm1.PixelFormat <> PixelFormat.Format32bppArgb Then
                Call imm1.MakeTransparent(Color.White)
            End If

            ' The image is rotated before drawing but is still stretched into the Width by
            ' Height rectangle. A 90° turn of a non-square image therefore changes its
            ' proportions.
            imm1.RotateFlip(Rotation)

            ia = New ImageAttributes()
            Dim rc As New System.Drawing.Rectangle(x, y, Width, Height)

            ' Only alpha is scaled, by valorTransparencia / 255, which is floating division in
            ' VB. A value of 255 keeps the layer's own alpha, and 128 multiplies it by about
            ' 0.5.
            Dim colorMatrixElements As Single()() = {
                                New Single() {1, 0, 0, 0, 0},
                                New Single() {0, 1, 0, 0, 0},
                                New Single() {0, 0, 1, 0, 0},
                                New Single() {0, 0, 0, valorTransparencia / 255, 0},
                                New Single() {0, 0, 0, 0, 0}
                                }
            Dim Matrix1 As New ColorMatrix(colorMatrixElements)
            ia.SetColorMatrix(Matrix1)
            gra.DrawImage(imm1, rc, 0, 0, imm1.Width, imm1.Height, GraphicsUnit.Pixel, ia)
            imm1.Dispose()
            imm1 = Nothing
            Return True
        Catch ex As Exception
            ShowDebug("realizarMezclado: Error " & ex.Message)
        Finally
            If ia IsNot Nothing Then ia.Dispose()
            If imm1 IsNot Nothing Then imm1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Draws a point as a one-point line through MiDrawShape, using fill mode 10 and fill
    ''' colour 0.
    ''' </summary>
    Sub MiDrawPoint(Point As Point, ByRef nHDC As Graphics, Helmert As Helmert, Color As Integer, cWidth As Integer)
        Try

            Dim Line As New Line, P As New Point, Points As New Points
            P.X = Point.X - 0.001 ' -0.001 para que cambie con AntiAliasing porque VB no lo ha entendido
            P.Y = Point.Y
            Points.Add(P, "")
            Line.Parts.Add(Points, "")
            MiDrawShape(Line, nHDC, Helmert, Color, cWidth, 10, 0)

        Catch ex As Exception
            ShowDebug("MiDrawPoint: Error " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Errors are logged with ShowDebug and not rethrown, so a failing shape draws nothing. The
    ''' overload below takes an integer device context handle instead of a Graphics.
    ''' </summary>
    Sub MiDrawShape(shape As Object, ByRef nHDC As Graphics, Helmert As Helmert, cBorde As Integer, cWidth As Integer, Optional cfillmode As Integer = 10, Optional cRelleno As Integer = 0)

        Try

            Dim Geom As New iShape
            Geom.Create(shape, Helmert, cBorde, 0, cWidth, cfillmode, cRelleno)
            Geom.Draw(nHDC)

        Catch ex As Exception
            ShowDebug("MiDrawShape: Error " & ex.Message)
        End Try

    End Sub

    Sub MiDrawShape(shape As Object, ByRef nHDC As Integer, Helmert As Helmert, cBorde As Integer, cWidth As Integer, Optional cfillmode As Integer = 10, Optional cRelleno As Integer = 0)

        Try

            Dim Geom As New iShape
            Geom.Create(shape, Helmert, cBorde, 0, cWidth, cfillmode, cRelleno)
            Geom.Draw(nHDC)

        Catch ex As Exception
            ShowDebug("MiDrawShape: Error " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Renders a symbol preview on an Ancho by Alto bitmap. There is no error handler here, so
    ''' failures reach the caller. P1 and P2 sit at 5% and 92% of each side; for example, 200 by
    ''' 100 gives (10, 5) and (184, 92).
    ''' </summary>
    Function SymbolAPicture(Alto As Integer, Ancho As Integer, Simbolo As Symbol) As Bitmap

        Dim Printer As New ObjPrinter, BMP As cDIBSection

        BMP = Printer.CreaBMP(Ancho, Alto, 1)

        Call Printer.SetBkMode(True)
        Call Printer.ComienzoDibujoMapa(0, 0, Ancho, Alto, 0, 1 * Alto, 10000, 0)

        Dim P1 As New Point, P2 As New Point

        P1.X = 5 * Ancho / 100
        P1.Y = 5 * Alto / 100
        P2.X = 92 * Ancho / 100
        P2.Y = 92 * Alto / 100

        Select Case Simbolo.SymbolType

            Case SymbolTypeConstants.moFillSymbol

                Dim Poly As New Polygon, Points As Points, P As Point

                ' Rectangle between P1 and P2, closed by repeating P1 as the fifth point.
                Points = New Points
                P = New Point
                P.X = P1.X
                P.Y = P1.Y
                Points.Add(P, "")
                P.X = P1.X
                P.Y = P2.Y
                Points.Add(P, "")
                P.X = P2.X
                P.Y = P2.Y
                Points.Add(P, "")
                P.X = P2.X
                P.Y = P1.Y
                Points.Add(P, "")
                P.X = P1.X
                P.Y = P1.Y
                Points.Add(P, "")
                Poly.Parts.Add(Points, "")
                Call Printer.DrawShapeXY(Poly.ShapeType, Poly.Parts.NumPartes, Poly.Parts.NumPuntos, Poly.Parts.Partes, Poly.Parts.X, Poly.Parts.Y, Simbolo)

            Case SymbolTypeConstants.moLineSymbol

                Dim Line As New Line, Points As Points, P As Point, P3 As Point
                Points = New Points
                P = New Point
                P3 = New Point
                ' Zigzag through four points. For a 200 by 100 preview, the middle points are
                ' (100, 75) and (120, 35).
                P.X = P1.X + Ancho * 0.45
                P.Y = P1.Y + Alto * 0.7
                P3.X = P1.X + Ancho * 0.55
                P3.Y = P1.Y + Alto * 0.3
                Points.Add(P1, "")
                Points.Add(P, "")
                Points.Add(P3, "")
                Points.Add(P2, "")
                Line.Parts.Add(Points, "")
                Call Printer.DrawShapeXY(Line.ShapeType, Line.Parts.NumPartes, Line.Parts.NumPuntos, Line.Parts.Partes, Line.Parts.X, Line.Parts.Y, Simbolo)

            Case SymbolTypeConstants.moPointSymbol

                Dim Partes(1) As Integer, X(1) As Double, Y(1) As Double, P As Point
                Partes(0) = 1
                P = New Point
                ' Centred horizontally, at Y 0.
                P.X = (P1.X + P2.X) / 2
                P.Y = 0
                X(0) = P.X
                Y(0) = P.Y

                Call Printer.DrawShapeXY(P.ShapeType, Partes(0), 1, Partes, X, Y, Simbolo)

        End Select

        ' Drawing must be finished before the bitmap is returned.
        Call Printer.FinDibujoMapa()

        Return BMP.Bitmap

    End Function

    Function salvaBitmap(ByRef tmpBitmap As Bitmap, file As String) As Boolean

        Try

            ' Only the last three characters are compared, so "PEG" matches .jpeg and "IFF"
            ' matches .tiff. Any other extension returns False without writing, and a failed
            ' save is logged and also returns False.
            Select Case UCase(Right(file, 3))

                Case "GIF"
                    tmpBitmap.Save(file, ImageFormat.Gif)

                Case "JPG", "PEG"
                    tmpBitmap.Save(file, ImageFormat.Jpeg)        'Mejor que Exif

                Case "PNG"
                    tmpBitmap.Save(file, ImageFormat.Png)

                Case "BMP"
                    tmpBitmap.Save(file, ImageFormat.Bmp)

                Case "TIF", "IFF"
                    tmpBitmap.Save(file, ImageFormat.Tiff)

                Case Else
                    Exit Function

            End Select

            Return True

        Catch ex As Exception
            ShowDebug("salvaBitmap: Error " & ex.Message)
        End Try
    End Function

#End Region

    Function GetMetafile_as_Bitmap(emf As Metafile, Optional Resolucion As Double = 1) As Bitmap

        Try

            Dim recF As RectangleF
            recF = emf.GetBounds(GraphicsUnit.Millimeter)

            'http://www.csharp411.com/create-bitmap-from-metafile/
            ' Set width and height of the bitmap

            Dim bitmapWidth As Integer = emf.PhysicalDimension.Width / 10 / 254 * 200 * Resolucion
            ' Both sizes treat PhysicalDimension as hundredths of a millimetre (2540 per inch)
            ' at 200 pixels per inch times Resolucion. Example: 21000 across gives 1654 pixels
            ' at Resolucion 1.
            Dim bitmapHeight As Integer = emf.PhysicalDimension.Height / 10 / 254 * 200 * Resolucion

            ' Check if the width times the height is greater than 50 megapixels
            If (CLng(bitmapWidth) * bitmapHeight) > 50000000 Then

                ' Lower dimensions so the size is within 50 megapixels
                Dim multiplicationFactor As Double = Math.Sqrt(50000000 / bitmapWidth / bitmapHeight)
                ' The factor keeps the aspect ratio. For example, 10000 by 10000 gives a
                ' factor of about 0.7071 and a size of 7071 by 7071, just under 50 million
                ' pixels. The area check multiplies as Long, so large areas are scaled down
                ' rather than overflowing.
                bitmapWidth = Round(bitmapWidth * multiplicationFactor)
                bitmapHeight = Round(bitmapHeight * multiplicationFactor)

            End If


            ' Using the pixel bounds as the source rectangle maps the whole metafile onto the
            ' bitmap.
            recF = emf.GetBounds(GraphicsUnit.Pixel)

            Dim bitmap As New Bitmap(bitmapWidth, bitmapHeight)
            Dim grafico As Graphics = System.Drawing.Graphics.FromImage(bitmap)
            ' White background, because the metafile may leave areas unpainted.
            grafico.Clear(System.Drawing.Color.White)
            grafico.DrawImage(emf, New System.Drawing.Rectangle(0, 0, bitmapWidth, bitmapHeight), recF, GraphicsUnit.Pixel)
            grafico.Dispose()

            Return bitmap

        Catch ex As Exception

            ' Any failure, including a zero size, returns Nothing without logging.
            Return Nothing

        End Try

    End Function

End Module
