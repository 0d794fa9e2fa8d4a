' Drawing and printing share GDI+ state under Mono, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Geometry through CatObjects' own classes: a polygon's area and perimeter, point in polygon, and
''' the JSON round trip of Shape.
''' </summary>
Public Class GeometryTests

    Friend Shared Function Cuadrado(x0 As Double, y0 As Double, lado As Double) As Polygon
        Dim X() As Double = {x0, x0, x0 + lado, x0 + lado, x0}
        Dim Y() As Double = {y0, y0 + lado, y0 + lado, y0, y0}
        Return New Polygon(1, 5, {0}, X, Y)
    End Function

    <Fact>
    Public Sub PolygonAreaPerimeterAndPointIn()
        Dim p = Cuadrado(0, 0, 10)
        Assert.Equal(100, Math.Abs(p.Area), 6)
        Assert.Equal(40, p.Perimeter, 6)
        Dim dentro As New Point With {.X = 5, .Y = 5}
        Dim fuera As New Point With {.X = 15, .Y = 5}
        Assert.True(p.IsPointIn(dentro))
        Assert.False(p.IsPointIn(fuera))
    End Sub

    <Fact>
    Public Sub ShapeJsonRoundTrip()
        Dim p = Cuadrado(2, 3, 4)
        Dim copia = Shape.FromJsonString(p.toJsonString())
        Assert.IsType(Of Polygon)(copia)
        Assert.Equal(p.Area, DirectCast(copia, Polygon).Area, 6)
        Assert.Equal(p.Extent.Left, copia.Extent.Left, 6)
    End Sub

    ''' <summary>
    ''' With the default zero tolerance a point lying on a line touches it, and a multipoint
    ''' touches a polygon that holds any of its points, not only the first.
    ''' </summary>
    <Fact>
    Public Sub ShapeOverlapAtZeroTolerance()
        Dim linea As New Line(1, 2, {0}, {0.0, 10}, {0.0, 0})
        Assert.True(CBool(GeomShapeLib.ShapeOverlap(New Point With {.X = 5, .Y = 0}, linea)))
        Dim puntos As New Points
        puntos.Add(New Point With {.X = 50, .Y = 50})
        puntos.Add(New Point With {.X = 5, .Y = 5})
        Assert.True(CBool(GeomShapeLib.ShapeOverlap(puntos, Cuadrado(0, 0, 10))))
    End Sub

    ''' <summary>
    ''' A multipolygon as the search shape is tested polygon by polygon (it recursed without end).
    ''' </summary>
    <Fact>
    Public Sub ShapeOverlapOptimizadoWithAMultipolygon()
        Dim busqueda As New Multipolygon
        busqueda.Polygons.Add(Cuadrado(0, 0, 10))
        Assert.True(GeomShapeLib.ShapeOverlapOptimizado(Nothing, busqueda, Cuadrado(5, 5, 10), 0))
    End Sub

    ''' <summary>
    ''' A ring whose first point is not repeated at its end had its closing edge counted twice, so
    ''' an inside point tested outside; an open polyline got an edge joining its ends.
    ''' </summary>
    <Fact>
    Public Sub PolIntersecClosesRingsOnceAndLeavesLinesOpen()
        Dim anillo As New PolIntersec
        anillo.SetPoligono(declaresSDE.TiposObjetos.miPoligono, 1, 4, {0}, {0.0, 0, 10, 10}, {0.0, 10, 10, 0})
        Assert.True(anillo.PtoEnPoli(5, 5, 0))
        Dim linea As New PolIntersec
        linea.SetPoligono(declaresSDE.TiposObjetos.miLinea, 1, 3, {0}, {0.0, 0, 10}, {0.0, 10, 10})
        Assert.False(linea.HayCortesConSegmento(2, 5, 8, 5, 0))
    End Sub

    ''' <summary>
    ''' KML coordinates on tab-indented lines were one token (only spaces split them), so the
    ''' line was not read.
    ''' </summary>
    <Fact>
    Public Sub KmlCoordinatesOnSeveralLines()
        Dim kml = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".kml")
        File.WriteAllText(kml, "<kml><Document><Placemark><LineString><coordinates>" & vbLf & vbTab & "-3,40,0" & vbLf & vbTab & "-2,41,0" & vbLf &
            "</coordinates></LineString></Placemark></Document></kml>")
        Dim areas, lineas, textos, puntos As MapLayer
        Dim leido = Conexiones.conectaLayersKML(kml, areas, lineas, textos, puntos)
        File.Delete(kml)
        Assert.True(leido)
        Assert.Equal(41, CType(lineas.SearchExpression("").fields("SHAPE").Value, Line).Extent.Top, 6)
    End Sub

    ''' <summary>
    ''' PHI4, the polyconic inverse, gave back neither latitude, C nor code (all by value, the
    ''' latitude an Integer). Here on the unit sphere, from the point at latitude 0.7, longitude 0.1.
    ''' </summary>
    <Fact>
    Public Sub Phi4GivesBackLatitudeAndC()
        Dim E = 0.1 * Math.Sin(0.7), x = Math.Sin(E) / Math.Tan(0.7), y = 0.7 + (1 - Math.Cos(E)) / Math.Tan(0.7)
        Dim C, lat As Double, codigo = 5
        ProjLib.PHI4(0, 1, 0, 0, 0, y, y * y + x * x, C, codigo, lat)
        Assert.Equal(0.7, lat, 9)
        Assert.Equal(Math.Tan(0.7), C, 9)
        Assert.Equal(0, codigo)
    End Sub
End Class
