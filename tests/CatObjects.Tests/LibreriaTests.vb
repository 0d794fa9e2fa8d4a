''' <summary>
''' CatObjects' purposes as a library, one test each through its own code: an overlay through the
''' tramificador replacement, Helmert, a shapefile made, opened, queried and read, a GML through
''' GDAL/OGR, an image with its world file, drawing with renderers and labels, printed pages,
''' triangle transforms, TransformaGeom's JSON and a GPS log. Reads the hand-made files in Datos\
''' and writes into a temporary folder of its own.
''' </summary>
Public Class LibreriaTests
    Implements IDisposable

    Private Shared ReadOnly Datos As String = Path.Combine(Path.GetDirectoryName(GetType(LibreriaTests).Assembly.Location), "Datos")
    Private ReadOnly Carpeta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "CatObjectsTests_" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Carpeta, True)
    End Sub

    Private Shared Function P(x As Double, y As Double) As Point
        Return New Point With {.X = x, .Y = y}
    End Function

    <Fact>
    Public Sub IntersectAndDifferenceThroughTramificador()
        Dim inter As Polygon = GeometryTests.Cuadrado(0, 0, 100).Intersect(GeometryTests.Cuadrado(50, 50, 100))
        Assert.Equal(2500, Math.Abs(inter.Area), 3)
        Assert.Equal(50, inter.Extent.Left, 3)
        Assert.Equal(100, inter.Extent.Top, 3)
        Dim resto As Polygon = GeometryTests.Cuadrado(0, 0, 100).Difference(GeometryTests.Cuadrado(50, 50, 100))
        Assert.Equal(7500, Math.Abs(resto.Area), 3)
    End Sub

    <Fact>
    Public Sub HelmertTurnsScalesAndMovesAPolygon()
        Dim h As New Helmert
        h.SetTraslacionGiroEscala(P(1000, 2000), Math.PI / 2, 2)
        Dim movido = h.PoliMove(GeometryTests.Cuadrado(0, 0, 100))
        Assert.Equal(40000, Math.Abs(movido.Area), 3)
        Assert.Equal(1000, movido.Extent.Left, 6)
        Assert.Equal(1800, movido.Extent.Bottom, 6)
        Assert.Equal(1200, movido.Extent.Right, 6)
        Assert.Equal(2000, movido.Extent.Top, 6)
    End Sub

    ''' <summary>
    ''' Counts the shapes drawn and, at the first, has the layer draw its bitmap, as a repaint
    ''' during the draw's DoEvents does.
    ''' </summary>
    Friend Class Interrumpida
        Inherits ObjPrinter
        Public Capa As MapLayer, Trazos As Integer
        Public Overrides Sub DrawShapeXY(TipoShape As Integer, NumPartes As Integer, NumPuntos As Integer, Partes() As Integer, XP() As Double, YP() As Double, Symbol As Symbol)
            Trazos += 1
            If Trazos = 1 Then Capa.DibujaBMP(20, 10, Capa.Extent, 5000, True)
        End Sub
    End Class

    ''' <summary>
    ''' Also catches AddGeoDataset writing its fields with no length (the values were lost), the
    ''' path functions that took only a backslash (a "/" path did not open), the containing
    ''' search that gave every shape the search shape overlapped, a draw that a bitmap
    ''' draw of the layer broke into (it stopped at that shape) and a layer filter with an OR,
    ''' whose last term alone was joined to the expression.
    ''' </summary>
    <Fact>
    Public Sub ShapefileCreatedOpenedQueriedAndRead()
        Dim fichero = Path.Combine(Carpeta, "parcelas.shp")
        Dim desc As New TableDesc With {.FieldCount = 1}
        desc.FieldName(0) = "USO" : desc.FieldType(0) = FieldTypeConstants.moString : desc(0) = 12
        Assert.NotNull(New DataConnection().AddGeoDataset(fichero, ShapeTypeConstants.moShapeTypePolygon, desc))
        Dim capa = Conexiones.ConectaShapefile(fichero, False)
        Dim rs = capa.SearchExpression("")
        For Each uso In {"Residencial", "Agrario"}
            rs.AddNew()
            rs.fields("USO").Value = uso
            rs.fields("SHAPE").Value = GeometryTests.Cuadrado(If(uso = "Agrario", 100, 0), 0, 100)
            rs.Update()
        Next
        capa.Dispose()

        capa = Conexiones.ConectaShapefile(fichero, False)
        Assert.Equal(2, capa.Records.Count)
        Assert.Equal("Agrario", capa.SearchShape(P(150, 50), SearchMethodConstants.moPointInPolygon, "").fields("USO").Value)
        Dim dentro = capa.SearchShape(GeometryTests.Cuadrado(-10, -10, 150), SearchMethodConstants.moContaining, "").GetDataTable()
        Assert.Equal(1, dentro.Rows.Count)
        Assert.Equal("Residencial", dentro.Rows(0)("USO"))
        Dim tabla = capa.SearchExpression("USO = 'Residencial'").GetDataTable()
        Assert.Equal(1, tabla.Rows.Count)
        Assert.Equal(0, CType(tabla.Rows(0)("SHAPE"), Polygon).Extent.Left, 6)
        Dim prn As New Interrumpida With {.Capa = capa, .Lienzo = Drawing.Graphics.FromImage(New Drawing.Bitmap(200, 100))}
        capa.DibujaImagen(prn, 0, 0, 200, 100, capa.Extent, 5000)
        Assert.Equal(2, prn.Trazos)
        capa.FilterExpression = "USO = 'Residencial' OR USO = 'Agrario'"
        Assert.Equal(1, capa.SearchExpression("USO = 'Agrario'").GetDataTable().Rows.Count)
        capa.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the layer to its end and back through MoveFirst, which was empty for GDAL layers.
    ''' </summary>
    <Fact>
    Public Sub GmlLayersThroughGdal()
        Dim poligonos, lineas, puntos, textos As MapLayer
        Assert.True(modGDAL.conectaLayerGDAL(Path.Combine(Datos, "parcelas.gml"), poligonos, lineas, puntos, textos))
        Dim rs = poligonos.SearchExpression("")
        Do Until rs.EOF : rs.MoveNext() : Loop
        rs.MoveFirst()
        Dim tabla = rs.GetDataTable()
        Assert.Equal({"0001001VK4740S", "0001002VK4740S"}, tabla.Rows.Cast(Of DataRow).Select(Function(f) CStr(f("REFCAT"))))
        Assert.Equal(15000, Math.Abs(CType(tabla.Rows(1)("SHAPE"), Polygon).Area), 3)
        Assert.Equal("Manzana 1", textos.SearchExpression("").fields("TEXT").Value)
    End Sub

    ''' <summary>
    ''' A line whose LineString holds only its coordinates, as longitude,latitude with no altitude
    ''' and two spaces between tuples: the placemark was dropped and the load aborted.
    ''' </summary>
    <Fact>
    Public Sub KmlLineWithoutAltitude()
        Dim kml = Path.Combine(Carpeta, "camino.kml")
        File.WriteAllText(kml, "<kml><Document><Placemark><name>Camino</name><LineString><coordinates>-3.5,40.1  -3.4,40.2</coordinates></LineString></Placemark></Document></kml>")
        Dim areas, lineas, textos, puntos As MapLayer
        Assert.True(Conexiones.conectaLayersKML(kml, areas, lineas, textos, puntos))
        Assert.Equal(40.2, CType(lineas.SearchExpression("").fields("SHAPE").Value, Line).Extent.Top, 6)
    End Sub

    ''' <summary>
    ''' Reads a DXF layer to its end and back through MoveFirst, which was empty for DXF layers.
    ''' </summary>
    <Fact>
    Public Sub DxfLinesReadAgainAfterMoveFirst()
        Dim areas, lineas, textos, puntos As MapLayer
        Assert.True(Conexiones.conectaLayersDXF(Path.Combine(Datos, "caminos.dxf"), areas, lineas, textos, puntos, False))
        Dim rs = lineas.SearchExpression("")
        Do Until rs.EOF : rs.MoveNext() : Loop
        rs.MoveFirst()
        Dim tabla = rs.GetDataTable()
        Assert.Equal(2, tabla.Rows.Count)
        Assert.Equal(50, CType(tabla.Rows(1)("SHAPE"), Line).Extent.Top, 6)
    End Sub

    ''' <summary>
    ''' A search by extent on a DXF layer returns only the lines whose extent meets the box; it
    ''' returned every line.
    ''' </summary>
    <Fact>
    Public Sub DxfLinesFoundByTheirExtent()
        Dim areas, lineas, textos, puntos As MapLayer
        Assert.True(Conexiones.conectaLayersDXF(Path.Combine(Datos, "caminos.dxf"), areas, lineas, textos, puntos, False))
        Dim caja As New Rectangle With {.Left = 10, .Right = 20, .Bottom = -1, .Top = 1}
        Dim tabla = lineas.SearchShape(caja, SearchMethodConstants.moExtentOverlap, "").GetDataTable()
        Assert.Equal(1, tabla.Rows.Count)
        Assert.Equal(0, CType(tabla.Rows(0)("SHAPE"), Line).Extent.Top, 6)
    End Sub

    ''' <summary>
    ''' A TIF, red on the left and blue on the right, placed and drawn by its world file, which
    ''' GDAL ignored with a space in GDAL_GEOREF_SOURCES (the extent came in pixels).
    ''' </summary>
    <Fact>
    Public Sub ImageLayerPlacedByItsWorldFile()
        Dim imagen = Path.Combine(Carpeta, "orto.tif")
        Using bmp As New Drawing.Bitmap(40, 20)
            Using g = Drawing.Graphics.FromImage(bmp)
                g.Clear(Drawing.Color.Red)
                g.FillRectangle(Drawing.Brushes.Blue, 20, 0, 20, 20)
            End Using
            bmp.Save(imagen, Drawing.Imaging.ImageFormat.Tiff)
        End Using
        File.WriteAllLines(Path.Combine(Carpeta, "orto.TFW"), {"10", "0", "0", "-10", "440005", "4474195"})
        Dim capa = Conexiones.ConectaImageFile(imagen, True)
        Assert.True(capa.Valid)
        Assert.Equal(440000, capa.Extent.Left, 3)
        Assert.Equal(4474000, capa.Extent.Bottom, 3)
        Assert.Equal(440400, capa.Extent.Right, 3)
        Assert.Equal(4474200, capa.Extent.Top, 3)
        Using bmp As New Drawing.Bitmap(200, 100)
            Dim prn As New ObjPrinter With {.Lienzo = Drawing.Graphics.FromImage(bmp)}
            capa.DibujaImagen(prn, 0, 0, 200, 100, capa.Extent, 5000)
            prn.Lienzo.Dispose()
            Assert.Equal(Drawing.Color.Red.ToArgb(), bmp.GetPixel(50, 50).ToArgb())
            Assert.Equal(Drawing.Color.Blue.ToArgb(), bmp.GetPixel(150, 50).ToArgb())
        End Using
    End Sub

    ''' <summary>
    ''' World-file values with decimal points, which the conversion through the culture read as
    ''' thousands (0.5 became 5) where the culture uses a point for decimals, so the image was
    ''' drawn far from its place.
    ''' </summary>
    <Fact>
    Public Sub WorldFileDecimalsPlaceTheImage()
        Dim imagen = Path.Combine(Carpeta, "orto.tif")
        Using bmp As New Drawing.Bitmap(40, 20)
            Drawing.Graphics.FromImage(bmp).Clear(Drawing.Color.Red)
            bmp.Save(imagen, Drawing.Imaging.ImageFormat.Tiff)
        End Using
        File.WriteAllLines(Path.Combine(Carpeta, "orto.TFW"), {"0.5", "0", "0", "-0.5", "440000.25", "4474009.75"})
        Dim capa = Conexiones.ConectaImageFile(imagen, True)
        Using bmp As New Drawing.Bitmap(200, 100)
            Dim prn As New ObjPrinter With {.Lienzo = Drawing.Graphics.FromImage(bmp)}
            capa.DibujaImagen(prn, 0, 0, 200, 100, capa.Extent, 500)
            prn.Lienzo.Dispose()
            Assert.Equal(Drawing.Color.Red.ToArgb(), bmp.GetPixel(100, 50).ToArgb())
        End Using
    End Sub

    ''' <summary>
    ''' Also catches the labels that were never drawn under Mono (Font.FromLogFont).
    ''' </summary>
    <Fact>
    Public Sub DrawingFillsByValueAndLabels()
        Dim dt As New DataTable
        dt.Columns.Add("USO", GetType(String))
        dt.Columns.Add("SHAPE", GetType(Object))
        dt.Rows.Add("Agrario", GeometryTests.Cuadrado(0, 0, 100))
        Dim capa As New MemoryLayer("parcelas", dt, Nothing)
        Dim usos As New ValueMapRenderer With {.Field = "USO", .SymbolType = SymbolTypeConstants.moFillSymbol, .ValueCount = 1}
        usos.Value(0) = "Agrario"
        usos.Symbol(0).Color = Drawing.ColorTranslator.ToOle(Drawing.Color.Lime)
        Dim rotulos As New LabelRenderer With {.Field = "USO"}
        rotulos.Symbol(0).Font = New Drawing.Font("Arial", 4)
        Dim grupo As New GroupRenderer
        grupo.Add(usos)
        grupo.Add(rotulos)
        capa.Renderer = grupo

        Using bmp As New Drawing.Bitmap(200, 200)
            Dim prn As New ObjPrinter With {.Lienzo = Drawing.Graphics.FromImage(bmp)}
            prn.Lienzo.Clear(Drawing.Color.White)
            capa.DibujaImagen(prn, 0, 0, 200, 200, capa.Extent, 5000)
            prn.Lienzo.Dispose()
            Dim relleno = bmp.GetPixel(30, 30)
            Assert.True(relleno.G = 255 And relleno.R < 128 And relleno.B < 128, "fill: " & relleno.ToString())
            Dim letras = 0
            For x = 60 To 140
                For y = 90 To 110
                    If bmp.GetPixel(x, y).G < 128 Then letras += 1
                Next
            Next
            Assert.True(letras > 20, "label pixels: " & letras)
        End Using
    End Sub

    ''' <summary>
    ''' A north arrow drawn inside the map, whose pen moves overwrote the map origin, so the shapes
    ''' drawn after it fell off the page.
    ''' </summary>
    <Fact>
    Public Sub NorthArrowLeavesTheMapOriginAlone()
        Using bmp As New Drawing.Bitmap(200, 200)
            Dim prn As New ObjPrinter With {.Lienzo = Drawing.Graphics.FromImage(bmp)}
            prn.Lienzo.Clear(Drawing.Color.White)
            prn.ComienzoDibujoMapa(0, 0, 200, 200, 0, 100, 5000)
            prn.Dibuja_Norte(180, 30)
            prn.DrawShape(GeometryTests.Cuadrado(10, 10, 30), New Symbol)
            prn.Lienzo.Dispose()
            Assert.NotEqual(Drawing.Color.White.ToArgb(), bmp.GetPixel(50, 150).ToArgb())
        End Using
    End Sub

    ''' <summary>
    ''' A point of a layer in memory that Update moves to the left is found at its new place; it
    ''' went back to its old place in the layer's list, ordered by X, and was missed there. Also
    ''' catches a layer filter with an OR, whose last term alone was joined to the expression.
    ''' </summary>
    <Fact>
    Public Sub MemoryLayerFindsAPointWhereUpdateMovedIt()
        Dim dt As New DataTable
        dt.Columns.Add("N", GetType(Integer))
        dt.Columns.Add("SHAPE", GetType(Object))
        For n = 0 To 2 : dt.Rows.Add(n, P(10 * n, 0)) : Next
        Dim capa As New MemoryLayer("puntos", dt, Nothing)
        Dim rs = capa.SearchShape(P(10, 0), SearchMethodConstants.moExtentOverlap, "")
        rs.Edit()
        rs.fields("SHAPE").Value = P(-5, 0)
        rs.Update()
        Dim hallado = capa.SearchShape(P(-5, 0), SearchMethodConstants.moExtentOverlap, "")
        Assert.False(hallado.EOF)
        Assert.Equal(1, hallado.fields("N").Value)
        capa.FilterExpression = "N = 0 OR N = 1"
        Assert.Equal(0, capa.SearchExpression("N = 2").GetDataTable().Rows.Count)
    End Sub

    Friend Class VistaPrevia
        Inherits Windows.Forms.Form
        Public objPrinter As ObjPrinter, FEscala As Double, Ancho_Minimo As Integer
        Protected Overrides Sub OnShown(e As EventArgs)
            Close()
        End Sub
    End Class

    ''' <summary>
    ''' Also catches the pages that Mono could not record as metafiles (StartDoc gave 0).
    ''' </summary>
    <Fact>
    Public Sub PrintingWritesOnePageFilePerPage()
        Dim prn As New ObjPrinter With {.Basename = Path.Combine(Carpeta, "pagina")}
        prn.SetPrevisualizar(New VistaPrevia)
        Assert.Equal(1, prn.StartDoc("prueba", 2100, 2970))
        prn.DrawTexto(200, 200, "página 1")
        Assert.Equal(1, prn.NewPage(2970, 2100))
        prn.EndDoc()
        Dim paginas = prn.ColPaginas.Cast(Of String).ToList()
        Assert.Equal(2, paginas.Count)
        Using pagina = Drawing.Image.FromFile(paginas(1))
            Assert.Equal(2970, pagina.Width)
        End Using
    End Sub

    <Fact>
    Public Sub TrianglesMoveShapesByTheirVectors()
        Dim gt As New Utils.GeneraTriangulos
        gt.AddPuntos(P(0, 0), P(1, 1))
        gt.AddPuntos(P(100, 0), P(101, 0))
        gt.AddPuntos(P(0, 100), P(0, 101))
        Dim movido = New Utils.TransformaTriangulos(gt.LayerTriangulos()).TransformarShape(GeometryTests.Cuadrado(10, 10, 20))
        Dim esquina As Point = movido.Parts(0)(2)
        Assert.Equal(30.7, esquina.X, 6)
        Assert.Equal(30.7, esquina.Y, 6)
    End Sub

    ''' <summary>
    ''' Catches the readers that started one character before the first bracket, so the JSON the
    ''' class writes itself was read as nothing.
    ''' </summary>
    <Fact>
    Public Sub TransformaGeomReadsTheJsonItWrites()
        Dim tg As New TransformaGeom
        Dim leidos = tg.JsonAsPolygons(tg.PolygonsAsJson({GeometryTests.Cuadrado(2, 3, 4)}))
        Assert.Equal(1, leidos.Count)
        Assert.Equal(16, Math.Abs(leidos(0).Area), 6)
        Assert.Equal(2, leidos(0).Extent.Left, 6)
    End Sub

    ''' <summary>
    ''' Also catches the checksum compared in lower case, which dropped the $GPGSA line ("*3D") and
    ''' with it the DOP, and the checksum below 0x10 given with one digit, which dropped the last
    ''' fix ("*0F"), and NSATELI holding the GSA fix type (3) instead of the satellite count.
    ''' </summary>
    <Fact>
    Public Sub GpsLogBecomesALayer()
        Dim capa = Conexiones.ConectaFicheroGPS(Path.Combine(Datos, "ruta.nmea"), 30)
        Dim tabla = capa.SearchExpression("").GetDataTable()
        Assert.Equal(6, tabla.Rows.Count)
        Assert.Equal(0.9, CDbl(tabla.Rows(0)("DOP")), 6)
        Assert.Equal(4, CInt(tabla.Rows(0)("NSATELI")))
        Dim centro = CType(tabla.Rows(0)("SHAPE"), Line).Extent.center
        Assert.Equal(440612.73, centro.X, 1)
        Assert.Equal(4474240.02, centro.Y, 1)
    End Sub

    ''' <summary>
    ''' Collection and Collection(Of T): removing by index while an equal item stands earlier, then
    ''' adding before keyed items, leaves each key on its own item.
    ''' </summary>
    <Fact>
    Public Sub CollectionKeysStayWithTheirItems()
        Dim c As New CatObjects.Collection, g As New CatObjects.Collection(Of String)
        For Each k In {"A", "B", "C"}
            c.Add(If(k = "B", "y", "x"), k) : g.Add(If(k = "B", "y", "x"), k)
        Next
        c.Remove(3) : g.Remove(3)
        c.Add("z", , "1") : g.Add("z", , "1")
        Assert.Equal("xy", c("A") & c("B"))
        Assert.Equal("xy", g("A") & g("B"))
    End Sub

    ''' <summary>
    ''' A table written record by record ends with a one-byte end marker; it was written as four bytes.
    ''' </summary>
    <Fact>
    Public Sub DbfEndsWithOneEndMarker()
        Dim dbf As New FicheroDBASE With {.NombreFichero = Path.Combine(Carpeta, "t.dbf")}
        dbf.Fields.Add(New dBASEField With {.FieldName = "N", .FieldType = "N", .Fieldlen = 5, .FieldDec = 1}, "N", "")
        dbf.AbrirFicheroEscritura()
        dbf.Fields("N").Value = 1.5
        dbf.WriteRecord()
        dbf.CerrarFichero()
        Dim bytes = File.ReadAllBytes(dbf.NombreFichero)
        Assert.Equal(65 + 6 + 1, bytes.Length)
        Assert.Equal(&H1A, CInt(bytes.Last))
    End Sub

    ''' <summary>
    ''' The parts of a line as text are parted by commas; they were run together.
    ''' </summary>
    <Fact>
    Public Sub LineOfTwoPartsAsText()
        Dim linea As New Line(2, 4, {0, 2}, {0.0, 1, 5, 6}, {0.0, 0, 0, 0})
        Assert.Equal("MULTILINESTRING ((0 0 , 1 0) , (5 0 , 6 0))", linea.ToText)
    End Sub

    ''' <summary>
    ''' Strings sorted in descending order; the order was ignored and the list came ascending.
    ''' </summary>
    <Fact>
    Public Sub StringsSortedDescending()
        Dim s As New CatObjects.Strings
        For Each t In {"b", "a", "c"} : s.Add(t) : Next
        s.Sort(StringsOrderConstants.moLexicalOrderDescending)
        Assert.Equal({"c", "b", "a"}, s.Cast(Of String))
        Assert.Equal(0, s.Find("C"))
    End Sub

    ''' <summary>
    ''' A default symbol read back from its text keeps its font; it came back in points and not bold.
    ''' </summary>
    <Fact>
    Public Sub SymbolFontThroughItsText()
        Dim s As New Symbol
        Assert.Equal(s.Font, New Symbol(s.GetAEPString()).Font)
    End Sub
End Class
