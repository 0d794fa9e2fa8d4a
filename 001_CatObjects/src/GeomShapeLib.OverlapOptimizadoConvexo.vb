' Tests whether a search geometry and another shape overlap, and also builds bounding boxes,
' convex hulls and shapes read from SDO geometries. The first ShapeOverlapOptimizado overload
' splits a multipolygon search shape into its member polygons and flattens the other shape into
' part and coordinate arrays. The array overload then runs the actual tests. A PolIntersec built
' for a search polygon is passed ByRef, or stored in the multipolygon, so later searches against
' the same geometry can reuse it. GetPoligonoConvexo pools polygon vertices into a 1-based array
' and calls MakeConvexHull, which ranks candidate points with AngleValue.
Option Strict Off
Option Explicit On

Imports System.Math
Imports OSGeo.OGR
Imports System.Runtime.InteropServices
Imports OSGeo.OSR
Imports OSGeo.GDAL
Imports OSGeo.GDAL.Gdal

Partial Public Module GeomShapeLib
    ''' <summary>
    ''' Entry point for shape objects. PolInterSec is passed on ByRef, so a PolIntersec created
    ''' further down ends up in the caller's variable for reuse.
    ''' </summary>
    Public Function ShapeOverlapOptimizado(ByRef PolInterSec As PolIntersec, ByVal ShapeBusqueda As Object, ByVal Shape As Object, ByVal Tolerancia As Double) As Boolean
        Try
            ' Point and rectangle search shapes skip the PolIntersec work entirely and use the
            ' general ShapeOverlap test.
            If ShapeBusqueda.shapetype = TiposObjetos.miPunto Or ShapeBusqueda.shapetype = TiposObjetos.miRectangulo Then
                ShapeOverlapOptimizado = ShapeOverlap(ShapeBusqueda, Shape, Tolerancia, False)
                Exit Function
            End If

            Dim NumPartes As Integer
            Dim NumPuntos As Integer
            Dim Partes() As Integer
            Dim X() As Double
            Dim Y() As Double
            Dim Shp As TiposObjetos
            ' Each member polygon is tested on its own. The shape's bounding box is computed first
            ' so that polygons whose extent cannot touch it are skipped without any segment tests.
            If ShapeBusqueda.shapetype = ShapeTypeConstants.moShapetypeMultiPolygon Then
                'Gestionado en multipoligono
                Dim Extent As Rectangle
                Dim MultiPol As Multipolygon
                With Shape
                    Select Case .shapetype
                        Case ShapeTypeConstants.moShapeTypePolygon, ShapeTypeConstants.moShapeTypeLine
                            Extent = .Extent
                        Case ShapeTypeConstants.moShapeTypePoint
                            ' A point becomes a zero-size box; for example, (3,7) gives
                            ' Left=Right=3 and Top=Bottom=7.
                            Extent = New Rectangle
                            With Extent
                                .Right = Shape.X
                                .Left = Shape.X
                                .Top = Shape.Y
                                .Bottom = Shape.Y
                            End With
                        Case ShapeTypeConstants.moShapeTypeRectangle
                            Extent = Shape
                        Case ShapeTypeConstants.moShapeTypeMultipoint
                            Extent = .Extent
                        ' Unsupported types show a message and return False, which is the
                        ' function's default value.
                        Case Else
                            MessageBox.Show("Tipo no programado")
                            Exit Function
                    End Select
                End With
                MultiPol = ShapeBusqueda
                With MultiPol
                    Dim I As Integer
                    Dim Pol As Polygon
                    Dim PolInt As PolIntersec
                    For I = 1 To .Polygons.Count
                        Pol = .Polygons(I)
                        If BoxOverlap(Pol.Extent, Extent, 0) Then
                            PolInt = .PolIntersec(I)
                            If PolInt Is Nothing Then
                                PolInt = New PolIntersec
                                PolInt.SetPoligono(Pol)
                                .PolIntersec(I) = PolInt
                            End If
                            ' The recursive call has a single polygon as the search shape, so it
                            ' takes the non-multipolygon path below.
                            If ShapeOverlapOptimizado(PolInt, Pol, Shape, Tolerancia) Then
                                ShapeOverlapOptimizado = True
                                Exit Function
                            End If
                        End If
                    Next
                    ShapeOverlapOptimizado = False
                    Exit Function
                End With

            End If
            ' The search shape is now a single geometry. Shape is flattened into NumPartes,
            ' NumPuntos, Partes (the 0-based start index of each part) and X/Y, which is the form
            ' the array overload walks.
            Shp = Shape.shapetype
            Select Case Shp
                Case TiposObjetos.miLinea, TiposObjetos.miPoligono
                    NumPartes = Shape.Parts.NumPartes
                    NumPuntos = Shape.Parts.NumPuntos
                    Partes = Shape.Parts.Partes
                    X = Shape.Parts.X
                    Y = Shape.Parts.Y
                Case TiposObjetos.miPunto
                    NumPartes = 1
                    NumPuntos = 1
                    ReDim Partes(0)
                    Partes(0) = 0
                    ReDim X(0)
                    ReDim Y(0)
                    X(0) = Shape.x
                    Y(0) = Shape.y
                Case TiposObjetos.miRectangulo
                    NumPartes = 1
                    ' A rectangle becomes one ring of five vertices, with the fifth repeating the
                    ' first, so its four sides are tested as ordinary segments.
                    NumPuntos = 5
                    ReDim Partes(0)
                    Partes(0) = 0
                    ReDim X(4)
                    ReDim Y(4)
                    X(0) = Shape.left
                    Y(0) = Shape.top
                    X(1) = Shape.right
                    Y(1) = Shape.top
                    X(2) = Shape.right
                    Y(2) = Shape.bottom
                    X(3) = Shape.left
                    Y(3) = Shape.bottom
                    X(4) = Shape.left
                    Y(4) = Shape.top
                ' Each point of a multipoint is tested alone through the same one-element arrays,
                ' which are reused on every pass. The type passed on stays multipoint, so in the
                ' array overload the edge loop finds no segments. Only the first-vertex inside
                ' test can then succeed.
                Case TiposObjetos.miMultipunto
                    NumPartes = 1
                    NumPuntos = 1
                    ReDim Partes(0)
                    Partes(0) = 0
                    ReDim X(0)
                    ReDim Y(0)
                    Dim P As Point
                    For Each P In Shape
                        X(0) = P.X
                        Y(0) = P.Y
                        If ShapeOverlapOptimizado(PolInterSec, ShapeBusqueda, NumPartes, NumPuntos, Partes, X, Y, Shp, Tolerancia) Then
                            ShapeOverlapOptimizado = True
                            Exit Function
                        End If
                    Next
                    ShapeOverlapOptimizado = False
                    Exit Function
                Case Else
                    MessageBox.Show("Tipo no programado")
                    Exit Function
            End Select
            ShapeOverlapOptimizado = ShapeOverlapOptimizado(PolInterSec, ShapeBusqueda, NumPartes, NumPuntos, Partes, X, Y, Shp, Tolerancia)
        Catch ex As Exception
            ' Errors are reported and then rethrown with the function name prefixed, so callers
            ' see a failure rather than False.
            ShowInfo("ShapeOverlapOptimizado " & ex.Message)
            Throw New Exception("ShapeOverlapOptimizado " & ex.Message)
        End Try

    End Function
    ' Devuelve si un Shape recibido como parámetro tiene al menos un
    ' punto interior o borde en comun con la geometria del polintersec
    ' Si hay overlap no hace ninguna comprobación acerca de si es borde o
    ' punto interior
    ' Las comprobaciones se realizan segun el tipo de objeto al que corresponde la geometria del conjunto de puntos que conforman
    ' el ShapeBusqueda
    Public Function ShapeOverlapOptimizado(ByRef PolIntersec As PolIntersec, _
                 ByVal ShapeBusqueda As Object, _
                 ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double, _
                 ByVal TipoShape As declaresSDE.TiposObjetos, ByVal Tolerancia As Double) As Boolean
        Try
            ' The checks run from cheapest to most expensive: first vertex inside the search
            ' polygon, then every segment against its border, then, for polygon shapes, the search
            ' polygon lying inside the shape. Setting False first means every path that falls
            ' through reports no overlap.
            ShapeOverlapOptimizado = False
            Dim Shape As Object
            If ShapeBusqueda.shapetype = TiposObjetos.miPunto Or ShapeBusqueda.shapetype = TiposObjetos.miRectangulo Then
                ' The arrays are rebuilt into a shape object only on this path, because
                ' ShapeOverlap takes shape objects.
                Shape = ShapeCreate2(TipoShape, NumPartes, NumPuntos, Partes, X, Y)
                ShapeOverlapOptimizado = ShapeOverlap(ShapeBusqueda, Shape, Tolerancia, False)
                Exit Function
            End If
            Dim Pol As Polygon
            ' An existing PolIntersec is used as it is, without checking which geometry it was
            ' built from. A new one is handed back through the ByRef parameter.
            If PolIntersec Is Nothing Then
                PolIntersec = New PolIntersec
                PolIntersec.SetPoligono(ShapeBusqueda)
            End If
            ' Verificar puntos dentro de poligono
            If ShapeBusqueda.shapetype = ShapeTypeConstants.moShapetypeMultiPolygon Then
                'verificar que el primer punto del objeto no esté dentro del poligono
                If PolIntersec.PtoEnPoli(X(0), Y(0), Tolerancia) Then
                    ShapeOverlapOptimizado = True
                    Exit Function
                End If
            End If
            ' For both polygon and multipolygon search shapes, one vertex inside within Tolerancia
            ' is enough to prove overlap.
            If ShapeBusqueda.shapetype = TiposObjetos.miPoligono Then
                'verificar que el primer punto del objeto no esté dentro del poligono
                If PolIntersec.PtoEnPoli(X(0), Y(0), Tolerancia) Then
                    ShapeOverlapOptimizado = True
                    Exit Function
                End If
            End If
            ' Los puntos es caso especial cuando llega a esta linea ya no estan
            ' dentro del poligono
            If TipoShape = TiposObjetos.miPunto Then
                Return False
            End If
            ' Verificar bordes
            '   Encuentra si 2 segmentos se intersectan
            '   Y si la geometria de busqueda es un poligono
            '   Verifica si el punto 1 del segmento está dentro del poligono
            Dim IJ0 As Integer
            Dim IJ1 As Integer
            Dim I As Integer
            Dim Pto As Points
            For I = 1 To NumPartes
                IJ0 = Partes(I - 1)
                If I = NumPartes Then
                    IJ1 = NumPuntos - 1
                Else
                    IJ1 = Partes(I) - 1
                End If
                ' Todos los puntos
                For IJ As Integer = IJ0 To IJ1 - 1
                    ' Los bordes
                    If PolIntersec.HayOverlapConSegmento(X(IJ), Y(IJ), X(IJ + 1), Y(IJ + 1), 0) Then
                        ShapeOverlapOptimizado = True
                        Exit Function
                    End If
                Next IJ
                ' A polygon ring whose last vertex differs from its first still has a closing side
                ' from IJ1 back to IJ0, so that side is tested too. A ring that is already closed
                ' got this side in the loop above.
                If TipoShape = TiposObjetos.miPoligono Then
                    ' Tramo de polygono cerrado
                    If X(IJ0) <> X(IJ1) Or Y(IJ0) <> Y(IJ1) Then
                        If PolIntersec.HayOverlapConSegmento(X(IJ0), Y(IJ0), X(IJ1), Y(IJ1), 0) Then
                            ShapeOverlapOptimizado = True
                            Exit Function
                        End If
                    End If
                End If
            Next I
            ' Comprueba si los punto del poligono están en el poligono de la geometria de busqueda
            If TipoShape = TiposObjetos.miPoligono Then
                ' Verificar puntos dentro de poligono
                If ShapeBusqueda.shapetype = ShapeTypeConstants.moShapetypeMultiPolygon Then
                    ' At this point no shape vertex is inside and no edges cross, so the only
                    ' overlap left is the search geometry lying inside the shape polygon. For each
                    ' search polygon, a PuntoEnPoligono result of -1 returns True at once. A
                    ' result of 1 clears the flag and leaves the current point list, and 0 keeps
                    ' the flag. A polygon with no vertex giving 1 returns True.
                    Dim SalirEncontrado As Boolean
                    Dim Punto As Point
                    For Each Pol In CType(ShapeBusqueda, Multipolygon).Polygons ' esto es un polygon
                        SalirEncontrado = True
                        For Each Pto In Pol.Parts
                            For Each Punto In Pto
                                Select Case PuntoEnPoligono(NumPartes, NumPuntos, Partes, X, Y, Punto.X, Punto.Y, Tolerancia)
                                    Case 1
                                        SalirEncontrado = False
                                        ' Exit For leaves only the current part's point loop. The
                                        ' remaining parts are still scanned, so a later -1 can
                                        ' still return True.
                                        Exit For
                                    Case -1
                                        ShapeOverlapOptimizado = True
                                        Exit Function
                                    Case 0
                                End Select
                            Next
                        Next
                        If SalirEncontrado Then
                            ShapeOverlapOptimizado = SalirEncontrado
                            Exit Function
                        End If
                    Next
                    ShapeOverlapOptimizado = False
                Else
                    ' The same rule applies to a single search polygon: the flag starts True and
                    ' stays True only if no vertex of any part gave 1.
                    Dim SalirEncontrado As Boolean = True
                    Dim Punto As Point
                    For Each Pto In ShapeBusqueda.parts
                        For Each Punto In Pto
                            Select Case PuntoEnPoligono(NumPartes, NumPuntos, Partes, X, Y, Punto.X, Punto.Y, Tolerancia)
                                Case 1
                                    SalirEncontrado = False
                                    Exit For
                                Case -1
                                    ShapeOverlapOptimizado = True
                                    Exit Function
                                Case 0
                            End Select
                        Next
                    Next
                    ShapeOverlapOptimizado = SalirEncontrado
                End If
            End If
        Catch ex As Exception
            ' This Catch does not rethrow; what the caller sees beyond the returned value depends
            ' on ShowError.
            ShowError("ShapeOverLapOptimizado", ex, True)
        End Try
    End Function
    ''' <summary>
    ''' Unions the boxes of all objects, keeping Top as the largest Y and Bottom as the smallest. An
    ''' empty collection returns Nothing because Rect is never created, and any error also yields
    ''' Nothing.
    ''' </summary>
    Public Function GetExtentCollection(ByVal ColSujetos As Collection) As Rectangle
        Try
            Dim Rect As Rectangle
            Dim Obj As Object
            Dim Extent As Rectangle
            For Each Obj In ColSujetos
                If TypeOf Obj Is Point Then
                    Extent = New Rectangle
                    Extent.Left = Obj.x
                    Extent.Right = Obj.x
                    Extent.Top = Obj.Y
                    Extent.Bottom = Obj.Y
                ElseIf TypeOf Obj Is Rectangle Then
                    Extent = DirectCast(Obj, Rectangle)
                Else
                    Extent = Obj.Extent
                End If

                If Rect Is Nothing Then
                    ' The first extent is copied into a new Rectangle instead of being kept.
                    ' Widening Rect later therefore never alters that object's own extent, or the
                    ' Rectangle item itself.
                    Rect = New Rectangle
                    With Rect
                        .Left = Extent.Left
                        .Right = Extent.Right
                        .Top = Extent.Top
                        .Bottom = Extent.Bottom
                    End With
                Else
                    With Rect
                        ' For example, boxes L0 R2 T5 B1 and L1 R4 T3 B-2 give L0 R4 T5 B-2.
                        If Extent.Left < .Left Then .Left = Extent.Left
                        If Extent.Right > .Right Then .Right = Extent.Right
                        If Extent.Top > .Top Then .Top = Extent.Top
                        If Extent.Bottom < .Bottom Then .Bottom = Extent.Bottom
                    End With
                End If
            Next
            GetExtentCollection = Rect
        Catch ex As Exception
            ShowInfo("GetExtentCollection " & ex.Message)
            Return Nothing
        End Try
    End Function
    ' Lee una colección de objetos tipo shape y devuelve el poli convexo de todos ellos
    ' agrupados
    Public Function GetPoligonoConvexo(ByVal ColSujetos As Collection, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Polygon
        ' The loop variable is typed Polygon, so every item must be a polygon. Its vertices are
        ' pooled and then wrapped by MakeConvexHull, and any failure is reported and returns
        ' Nothing.
        Try
            Dim ColPuntos As New Collection
            Dim Pol As Polygon
            Dim X_Pol() As Double
            Dim Y_Pol() As Double
            Dim NumPartes As Integer
            Dim Partes() As Integer
            Dim NumPuntos As Integer
            Dim I_Punto As Integer
            Dim Puntos() As Point
            Dim Punto As Point
            Dim Nump As Integer
            For Each Pol In ColSujetos
                NumPartes = Pol.Parts.NumPartes
                NumPuntos = Pol.Parts.NumPuntos
                ' The arrays are sized one above the counts and filled through PoliCreate2. Only
                ' indices 0 to NumPuntos-1 are read back.
                ReDim X_Pol(NumPuntos)
                ReDim Y_Pol(NumPuntos)
                ReDim Partes(NumPartes)
                PoliCreate2(Pol, NumPartes, NumPuntos, Partes, X_Pol, Y_Pol)
                For I_Punto = 0 To NumPuntos - 1
                    Punto = New Point
                    Punto.X = X_Pol(I_Punto)
                    Punto.Y = Y_Pol(I_Punto)
                    ColPuntos.Add(Punto)
                Next I_Punto
            Next Pol
            ' Puntos is filled from index 1 to match both the 1-based Collection and
            ' MakeConvexHull, which never reads slot 0.
            ReDim Puntos(ColPuntos.Count)
            For I_Punto = 1 To ColPuntos.Count
                Puntos(I_Punto) = ColPuntos(I_Punto)
            Next
            MakeConvexHull(Puntos, Nump)
            Dim Ptos As Points = New Points
            ' The first Nump entries from index 1 are the hull vertices in wrap order. The ring is
            ' added without repeating its first point.
            For I_Punto = 1 To Nump
                Ptos.Add(Puntos(I_Punto))
            Next
            GetPoligonoConvexo = New Polygon
            GetPoligonoConvexo.Parts.Add(Ptos)
        Catch ex As Exception
            ShowInfo("GetPoligonoConvexo " & ex.Message)
            Return Nothing
        End Try
    End Function
    '================================================================
    ' Objetivo : Calcula el polígono convexo de una serie de puntos
    '            Los puntos deben estar ordenados contráriamente a
    '            las agujas del reloj
    ' Parámetros Entrada : Puntos = Serie de puntos
    ' Parámetros Salida : m_NumHullPoints= Número de puntos del polígono
    '                                      convexo dentro de Puntos
    '                     Puntos(1..m_NumHullPoints)= Puntos del polígono convexo
    ' Parámetros Devueltos: Número de comparaciones
    '================================================================
    Public Function MakeConvexHull(ByRef m_Points() As Point, ByRef m_NumHullPoints As Integer) As Integer
        ' Gift wrapping. Starting from the point with the smallest Y (ties go to the smallest X),
        ' each step picks, among points not yet on the hull, the one with the smallest
        ' pseudo-angle not below the previous step's angle. That point is swapped into the next
        ' slot, so hull points gather at the front of the array. Because the angles only grow, the
        ' wrap turns counterclockwise with Y up.
        Dim Min_Y As Double
        Dim Max_Puntos As Integer
        Dim Num_Puntos As Integer
        Dim J As Integer
        Dim Piv_X As Double
        Dim Piv_Y As Double
        Dim Max_Angle As Double
        Dim Angle As Double
        Dim Ang As Double
        Dim Nx_X As Double
        Dim Nx_Y As Double
        Dim WrkPoint As Point
        Dim NumComparaciones As Integer
        Max_Puntos = UBound(m_Points, 0)
        Num_Puntos = Max_Puntos

        ' Busca el punto más a la izquerda hacia arriba y lo mueve al primer punto de la matriz
        Min_Y = 1
        ' Min_Y holds an index here, not a coordinate, and it starts at 1 because slot 0 is not
        ' used.
        For J = 2 To Num_Puntos
            If m_Points(J).Y < m_Points(Min_Y).Y Or _
                    (m_Points(J).Y = m_Points(Min_Y).Y And m_Points(J).X < m_Points(Min_Y).X) Then
                Min_Y = J
            End If
        Next J
        m_NumHullPoints = 1
        WrkPoint = m_Points(m_NumHullPoints)
        m_Points(m_NumHullPoints) = m_Points(Min_Y)
        m_Points(Min_Y) = WrkPoint
        Angle = 0
        Do
            Piv_X = m_Points(m_NumHullPoints).X
            Piv_Y = m_Points(m_NumHullPoints).Y
            ' Max_Angle starts at 360, above any real pseudo-angle, and Min_Y=0 means no candidate
            ' has been chosen yet. A point equal to the pivot scores 3600 in AngleValue and is
            ' never chosen.
            Min_Y = 0
            Max_Angle = 360
            For J = m_NumHullPoints + 1 To Num_Puntos
                Nx_X = m_Points(J).X
                Nx_Y = m_Points(J).Y
                Ang = AngleValue(Piv_X, Piv_Y, Nx_X, Nx_Y)
                NumComparaciones = NumComparaciones + 1
                If (Ang >= Angle And Max_Angle > Ang) Then
                    Max_Angle = Ang
                    Min_Y = J
                End If
            Next J
            ' Calcula el ángulo para el primer punto
            Ang = AngleValue(Piv_X, Piv_Y, m_Points(1).X, m_Points(1).Y)
            NumComparaciones = NumComparaciones + 1
            ' The wrap closes when turning back to the start point is allowed (the angle is not
            ' below Angle) and is no worse than the best candidate. On the first pass the pivot is
            ' the start point itself, which scores 3600, so at least one more hull point is always
            ' added before the loop can stop.
            If (Ang >= Angle And Max_Angle >= Ang) Then Exit Do
            ' The displaced point stays among the candidates, and the chosen angle becomes the new
            ' lower bound.
            m_NumHullPoints = m_NumHullPoints + 1
            WrkPoint = m_Points(m_NumHullPoints)
            m_Points(m_NumHullPoints) = m_Points(Min_Y)
            m_Points(Min_Y) = WrkPoint
            Angle = Max_Angle
        Loop
        ' Returns the count of AngleValue comparisons; the hull size comes back through
        ' m_NumHullPoints.
        MakeConvexHull = NumComparaciones
        Exit Function
    End Function

    '================================================================
    ' Objetivo : Calcula el ángulo de un punto y el eje
    ' Parámetros Entrada :
    '    x1 , y1 = Coordenadas del punto inicial
    '    x2 , y2 = Coordenadas del punto final
    ' Parámetros Salida :
    ' Parámetros Devueltos: Ángulo con el eje
    '================================================================
    Private Function AngleValue(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Single
        Dim idx As Double
        Dim idy As Double
        Dim aix As Double
        Dim aiy As Double
        Dim Value As Double


        ' Computes a pseudo-angle without trigonometry. dy/(|dx|+|dy|) lies in -1..1, is shifted
        ' by quadrant into 0..4 and scaled by 90, so it grows with the true angle over 0..360.
        ' From the origin, (1,1) gives 0.5, i.e. 45; (-1,1) gives 2-0.5=1.5, i.e. 135; (-1,-1)
        ' gives 2+0.5=2.5, i.e. 225; and (1,-1) gives 4-0.5=3.5, i.e. 315.
        idx = x2 - x1
        aix = Abs(idx)
        idy = y2 - y1
        aiy = Abs(idy)

        If (aix + aiy = 0) Then
            ' Coincident points get 40, which becomes 3600 after scaling, far above any real
            ' angle.
            Value = 40
        Else
            Value = idy / (aix + aiy)
        End If

        If (idx < 0) Then
            Value = 2 - Value
        ElseIf (idy < 0) Then
            Value = 4 + Value
        End If

        AngleValue = Value * 90
        Exit Function
    End Function
    Public Function SDOGeomToShape(ByVal SdoGeom As SdoGeometry) As Object
        Try
            Dim NumPuntos As Integer
            Dim NumPartes As Integer
            Dim Partes(0) As Integer
            Dim X(0) As Double
            Dim Y(0) As Double
            ' The counts and the X/Y arrays are read back after LeePuntosSDO, so the one-element
            ' declarations only give it arrays to work on.
            modSDO.LeePuntosSDO(SdoGeom, NumPartes, NumPuntos, Partes, X, Y)
            Dim shp As Object
            Dim Tipo As Integer
            ' 2001 builds a Point from the first coordinate. 2002 and 2006 map to a line, and 2003
            ' and 2007 to a polygon.
            Select Case SdoGeom._gtype
                Case 2001
                    shp = New Point
                    shp.x = X(0)
                    shp.y = Y(0)
                    Return shp
                Case 2002, 2006
                    Tipo = ShapeTypeConstants.moShapeTypeLine
                Case 2003, 2007
                    Tipo = ShapeTypeConstants.moShapeTypePolygon
                Case Else
                    ' This exception is caught just below, so an unsupported code returns Nothing,
                    ' the same as any other error.
                    Throw New Exception("Entity tipo " & SdoGeom._gtype & " no programada")
            End Select
            shp = ShapeCreate2(Tipo, NumPuntos, NumPartes, Partes, X, Y)
            Return shp
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Module
