''' <summary>
''' CatObjects used as a library, without ValidaCU1: geometry and overlays, a shapefile made,
''' opened, queried and read, a GML read through GDAL/OGR, an image with its world file, a map
''' with the image drawn into a PNG, a printed document, triangle transforms and JSON, and a GPS
''' log. Reads the files in Datos\ beside the program and writes its results to salida\.
''' </summary>
Module Ejemplo

    ''' <summary>
    ''' Both folders are resolved from the program's own directory rather than the working
    ''' directory, so the example finds Datos\ and writes salida\ wherever it is started from.
    ''' </summary>
    ReadOnly Datos As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Datos")
    ReadOnly Salida As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "salida")

    Sub Main()
        ' Salida en UTF-8 aunque el sistema no tenga la locale es_ES con la que se arranca
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        ' Every later step writes under Salida, so the folder is created first; CreateDirectory
        ' does nothing if it already exists.
        Directory.CreateDirectory(Salida)
        Geometria()
        ' The order matters: Dibujo needs the layer returned by Shapefile and the image returned
        ' by Raster, so both must run before it.
        Dim capa = Shapefile()
        VectorGDAL()
        Dim orto = Raster()
        Dibujo(capa, orto)
        Impresion()
        Transformaciones()
        GPS()
    End Sub

    Function Rectangulo(x0 As Double, y0 As Double, ancho As Double, alto As Double) As Polygon
        ' The ring is closed by repeating the first corner as the fifth vertex. It runs up, right,
        ' then down, which is clockwise with y upward, so callers take Math.Abs of Area.
        ' Rectangulo(0, 0, 100, 100) gives (0,0), (0,100), (100,100), (100,0), (0,0).
        Return New Polygon(1, 5, {0}, {x0, x0, x0 + ancho, x0 + ancho, x0}, {y0, y0 + alto, y0 + alto, y0, y0})
    End Function

    Function Punto(x As Double, y As Double) As Point
        Return New Point With {.X = x, .Y = y}
    End Function

    Sub Geometria()
        Console.WriteLine("== Geometría")
        ' A and B overlap in the square from 50,50 to 100,100. A should show area 10000, perimeter
        ' 400 and centroid (50, 50), and the intersection should show area 2500 with extent 50,50
        ' - 100,100.
        Dim a = Rectangulo(0, 0, 100, 100), b = Rectangulo(50, 50, 100, 100)
        Console.WriteLine("A: área {0}, perímetro {1}, centroide ({2}, {3}), (10,10) dentro: {4}",
                          Math.Abs(a.Area), a.Perimeter, a.Centroid.X, a.Centroid.Y, a.IsPointIn(Punto(10, 10)))
        Dim inter As Polygon = a.Intersect(b)
        Console.WriteLine("A ∩ B (tramificador): área {0}, extensión {1},{2} - {3},{4}", Math.Abs(inter.Area),
                          inter.Extent.Left, inter.Extent.Bottom, inter.Extent.Right, inter.Extent.Top)
        Console.WriteLine("InterseccionPoligonos: {0} trozo(s)", GeomShapeLib.InterseccionPoligonos(a, b, 0.001).Count)
        Dim h As New Helmert
        ' A scale of 2 multiplies areas by 4, so the moved 100 × 100 square has area 40000 and a
        ' 200 × 200 extent near 1000,2000; the rotation only decides which side of that point it
        ' lies on.
        h.SetTraslacionGiroEscala(Punto(1000, 2000), Math.PI / 2, 2)
        Dim movido = h.PoliMove(a)
        Console.WriteLine("Helmert (giro 90°, escala 2, traslación 1000,2000): área {0}, extensión {1},{2} - {3},{4}",
                          Math.Abs(movido.Area), movido.Extent.Left, movido.Extent.Bottom, movido.Extent.Right, movido.Extent.Top)
    End Sub

    Function Shapefile() As MapLayer
        Console.WriteLine("== Shapefile")
        Dim fichero = Path.Combine(Salida, "parcelas.shp")
        Dim desc As New TableDesc With {.FieldCount = 2}
        ' The values 14 and 12 match the longest strings written to each field: a REFCAT of 14
        ' characters and "Residencial" with 11.
        desc.FieldName(0) = "REFCAT" : desc.FieldType(0) = FieldTypeConstants.moString : desc(0) = 14
        desc.FieldName(1) = "USO" : desc.FieldType(1) = FieldTypeConstants.moString : desc(1) = 12
        Dim con As New DataConnection With {.Database = Salida}
        ' The empty shapefile with its two fields is created here, before ConectaShapefile opens
        ' it.
        con.AddGeoDataset(fichero, ShapeTypeConstants.moShapeTypePolygon, desc)

        Dim capa = Conexiones.ConectaShapefile(fichero, False)
        ' An empty expression gives a recordset over every record, used here only to append new
        ' ones.
        Dim rs = capa.SearchExpression("")
        Dim parcelas = {("0001001VK4740S", "Residencial", Rectangulo(440000, 4474000, 100, 100)),
                        ("0001002VK4740S", "Agrario", Rectangulo(440100, 4474000, 150, 100)),
                        ("0001003VK4740S", "Agrario", Rectangulo(440000, 4474100, 250, 60))}
        For Each p In parcelas
            ' Each parcel is added with AddNew, its fields and the SHAPE polygon are set, and
            ' Update commits it before the next one.
            rs.AddNew()
            rs.fields("REFCAT").Value = p.Item1
            rs.fields("USO").Value = p.Item2
            rs.fields("SHAPE").Value = p.Item3
            rs.Update()
        Next
        ' The layer is closed and opened again, so the count and extent below come from what was
        ' written.
        capa.Dispose()

        capa = Conexiones.ConectaShapefile(fichero, False)
        ' Three records are expected, with extent 440000,4474000 - 440250,4474160: the third
        ' parcel covers 250 m of width and rises 60 m above the first two.
        Console.WriteLine("{0}: {1} registros, extensión {2},{3} - {4},{5}", Path.GetFileName(fichero), capa.Records.Count,
                          capa.Extent.Left, capa.Extent.Bottom, capa.Extent.Right, capa.Extent.Top)
        ' The point 440120,4474050 lies inside the second parcel (x 440100 to 440250, y 4474000 to
        ' 4474100), so 0001002VK4740S should be printed.
        Dim enPunto = capa.SearchShape(Punto(440120, 4474050), SearchMethodConstants.moPointInPolygon, "")
        Console.WriteLine("SearchShape (440120,4474050): {0}", enPunto.fields("REFCAT").Value)
        ' Parcels two and three match; both have an area of 15000 m² (150 × 100 and 250 × 60).
        Dim tabla = capa.SearchExpression("USO = 'Agrario'").GetDataTable()
        Console.WriteLine("SearchExpression USO = 'Agrario' → GetDataTable: {0}",
                          String.Join(", ", tabla.Rows.Cast(Of DataRow).Select(Function(f) $"{f("FEATUREID")}:{f("REFCAT")} ({Math.Abs(CType(f("SHAPE"), Polygon).Area)} m²)")))
        Return capa
    End Function

    Sub VectorGDAL()
        Console.WriteLine("== GML por GDAL/OGR")
        Dim poligonos, lineas, puntos, textos As MapLayer
        ' The four layers are filled through the by-reference arguments. On failure the method
        ' returns before any of them is used.
        If Not modGDAL.conectaLayerGDAL(Path.Combine(Datos, "parcelas.gml"), poligonos, lineas, puntos, textos) Then
            Console.WriteLine("no se pudo leer el GML") : Return
        End If
        For Each capa In {poligonos, lineas, puntos, textos}
            Dim rs = capa.SearchExpression("")
            Dim n = 0
            ' The records are counted by walking the recordset to EOF, then it is rewound so the
            ' cursor is back at the start before the table is built.
            Do Until rs.EOF : n += 1 : rs.MoveNext() : Loop
            rs.MoveFirst()
            Dim tabla = rs.GetDataTable()
            ' These columns are left out of the listing. Other cells are printed only when they
            ' give non-empty text.
            Dim fijos = {"SHAPE", "FEATUREID", "STYLE", "LAYER_GML"}
            ' Only the part of the layer name up to and including the first "]" is kept. If there
            ' is no "]", IndexOf returns -1 and Substring(0, 0) prints an empty name.
            Console.WriteLine("{0}: {1} elemento(s) {2}", capa.Name.Substring(0, capa.Name.IndexOf("]") + 1), n,
                              String.Join("; ", tabla.Rows.Cast(Of DataRow).Select(Function(f) f("LAYER_GML") & " " & TypeName(f("SHAPE")) & " " &
                                  String.Join(" ", tabla.Columns.Cast(Of DataColumn).Where(Function(c) Not fijos.Contains(c.ColumnName) AndAlso f(c) & "" <> "").Select(Function(c) f(c))))))
        Next
        Console.WriteLine("extensión {0},{1} - {2},{3}", poligonos.Extent.Left, poligonos.Extent.Bottom, poligonos.Extent.Right, poligonos.Extent.Top)
    End Sub

    Function Raster() As ImageLayer
        Console.WriteLine("== Imagen con world file")
        Dim imagen = Path.Combine(Salida, "orto.png")
        ' A 50 × 20 pixel image at 5 m per pixel covers 250 × 100 m, which is 440000 to 440250 by
        ' 4474100 to 4474200.
        Using bmp As New Drawing.Bitmap(50, 20)
            Using g = Drawing.Graphics.FromImage(bmp)
                g.Clear(Drawing.Color.DarkGreen)
            End Using
            bmp.Save(imagen, Drawing.Imaging.ImageFormat.Png)
        End Using
        ' 5 m por píxel, esquina superior izquierda en 440000,4474200; la librería busca el world
        ' file con la extensión en mayúsculas y lee sus números en la cultura actual (española)
        File.WriteAllLines(Path.ChangeExtension(imagen, ".PGW"), {"5", "0", "0", "-5", "440002.5", "4474197.5"})
        Dim capa = Conexiones.ConectaImageFile(imagen, True)
        Console.WriteLine("{0}: válida {1}, extensión {2},{3} - {4},{5}", capa.Name, capa.Valid,
                          capa.Extent.Left, capa.Extent.Bottom, capa.Extent.Right, capa.Extent.Top)
        Dim h = capa.HelmertJPGW
        Console.WriteLine("píxel → terreno: X = {0}·col + {1}·fila + {2}, Y = {3}·col + {4}·fila + {5}", h.AX, h.BX, h.cx, h.AY, h.BY, h.cy)
        Return capa
    End Function

    Sub Dibujo(capa As MapLayer, orto As ImageLayer)
        Console.WriteLine("== Dibujo")
        ' Each parcel is filled by the colour assigned to its USO value; the two values here are
        ' the only ones the Shapefile step writes.
        Dim usos As New ValueMapRenderer With {.Field = "USO", .SymbolType = SymbolTypeConstants.moFillSymbol, .ValueCount = 2}
        usos.Value(0) = "Residencial" : usos.Symbol(0).Color = General.RGB(230, 120, 90)
        usos.Value(1) = "Agrario" : usos.Symbol(1).Color = General.RGB(140, 200, 90)
        Dim rotulos As New LabelRenderer With {.Field = "REFCAT"}
        rotulos.Symbol(0).Font = New Drawing.Font("Arial", 4)
        Dim grupo As New GroupRenderer
        grupo.Add(usos)
        grupo.Add(rotulos)
        capa.Renderer = grupo

        ' Las parcelas y, por encima, la imagen hasta su borde superior
        Dim extension As New Rectangle With {.Left = capa.Extent.Left, .Bottom = capa.Extent.Bottom, .Right = capa.Extent.Right, .Top = orto.Extent.Top}
        ' The extent spans 250 m (440000 to 440250) by 200 m (4474000 up to the image top at
        ' 4474200). At 2 pixels per metre this is exactly 500 × 400.
        Using bmp As New Drawing.Bitmap(500, 400)
            Dim prn As New ObjPrinter
            prn.Lienzo = Drawing.Graphics.FromImage(bmp)
            prn.Lienzo.Clear(Drawing.Color.White)
            ' Escala 5000: 10000 / 5000 = 2 unidades de lienzo (píxeles) por metro
            orto.DibujaImagen(prn, 0, 0, bmp.Width, bmp.Height, extension, 5000)
            ' The parcels are drawn after the image on the same canvas, so where the third parcel
            ' overlaps the image (y 4474100 to 4474160) the parcel is painted over it.
            capa.DibujaImagen(prn, 0, 0, bmp.Width, bmp.Height, extension, 5000)
            ' The Graphics is released before the bitmap is saved.
            prn.Lienzo.Dispose()
            bmp.Save(Path.Combine(Salida, "mapa.png"), Drawing.Imaging.ImageFormat.Png)
        End Using
        Console.WriteLine("mapa.png escrito")
    End Sub

    ''' <summary>
    ''' The preview form ObjPrinter.EndDoc shows: here it only lists the page files and closes.
    ''' </summary>
    Class VistaPrevia
        Inherits Windows.Forms.Form
        Public objPrinter As ObjPrinter, FEscala As Double, Ancho_Minimo As Integer
        Protected Overrides Sub OnShown(e As EventArgs)
            ' Each entry of ColPaginas is treated as a path to a page file already on disk, and
            ' its size is printed.
            For Each pagina As String In objPrinter.ColPaginas
                Console.WriteLine("página {0}: {1} bytes", Path.GetFileName(pagina), New FileInfo(pagina).Length)
            Next
            ' The form closes itself as soon as it is shown, so the run needs no user.
            Close()
        End Sub
    End Class

    Sub Impresion()
        Console.WriteLine("== Impresión")
        ' Basename is the path prefix for the page files that VistaPrevia later lists.
        Dim prn As New ObjPrinter With {.Basename = Path.Combine(Salida, "pagina")}
        prn.SetPrevisualizar(New VistaPrevia)
        Console.WriteLine("StartDoc: {0}", prn.StartDoc("Ejemplo", 2100, 2970))
        prn.SetFont("Arial", 0, 40, 0)
        prn.DrawTexto(200, 200, "CatObjects - página 1")
        prn.Caja("Referencia", "0001001VK4740S", 200, 400, 1200, "I")
        Console.WriteLine("NewPage: {0}", prn.NewPage(2100, 2970))
        ' The font is set again on the new page, with the same arguments as on page 1.
        prn.SetFont("Arial", 0, 40, 0)
        prn.DrawTexto(200, 200, "CatObjects - página 2")
        prn.Dibuja_Escala_Grafica(200, 600, 5000, False)
        prn.EndDoc()
    End Sub

    Sub Transformaciones()
        Console.WriteLine("== Triángulos y JSON")
        Dim gt As New Utils.GeneraTriangulos
        ' Each call pairs a source point with a target. Three corners of the 100 × 100 square move
        ' by 1 unit, and the corner 100,100 stays put.
        gt.AddPuntos(Punto(0, 0), Punto(1, 1))
        gt.AddPuntos(Punto(100, 0), Punto(101, 0))
        gt.AddPuntos(Punto(0, 100), Punto(0, 101))
        gt.AddPuntos(Punto(100, 100), Punto(100, 100))
        gt.AddPuntosFijos(100)
        Dim triangulos = gt.LayerTriangulos()
        Console.WriteLine("{0} triángulos", triangulos.Records.Count)
        Dim tt As New Utils.TransformaTriangulos(triangulos)
        Dim movido = tt.TransformarShape(Rectangulo(10, 10, 20, 20))
        Dim json = New TransformaGeom().PolygonsAsJson({movido})
        ' Line breaks are removed so the JSON prints on one console line.
        Console.WriteLine("rectángulo transformado: {0}", json.Replace(Environment.NewLine, ""))
        Dim leido = New TransformaGeom().JsonAsPolygons(json)
        ' leido(0) assumes the JSON produced at least one polygon; an empty list would throw here.
        Console.WriteLine("JSON leído: {0} polígono(s), área {1}", leido.Count, Math.Abs(leido(0).Area))
    End Sub

    Sub GPS()
        Console.WriteLine("== GPS")
        ' The 30 matches the UTM zone named in the printed output.
        Dim capa = Conexiones.ConectaFicheroGPS(Path.Combine(Datos, "ruta.nmea"), 30)
        Dim tabla = capa.SearchExpression("").GetDataTable()
        Console.WriteLine("{0}: {1} registros (un círculo por posición y la traza)", capa.Name, tabla.Rows.Count)
        For Each f As DataRow In tabla.Rows
            ' Every SHAPE is cast to Line, so a record holding any other shape type throws here.
            ' The centre of its extent is the point printed.
            Dim c = CType(f("SHAPE"), Line).Extent.center
            Console.WriteLine("{0:00}:{1:00}:{2:00.0} DOP {3} centro {4:0.0}, {5:0.0} (ETRS89 UTM 30)", f("HORAS"), f("MINUTOS"), f("SEGUNDOS"), f("DOP"), c.X, c.Y)
        Next
    End Sub
End Module
