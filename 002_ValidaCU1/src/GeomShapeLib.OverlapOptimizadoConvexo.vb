' Tests whether a search shape overlaps another shape, and also builds bounding boxes, convex
' hulls and shapes from SdoGeometry values. The first ShapeOverlapOptimizado overload splits a
' multipolygon search into its member polygons, keeping only those whose extent can touch the
' other shape. It then flattens the other shape into part and coordinate arrays. The second
' overload runs the actual tests on those arrays, using a PolIntersec helper built once per
' polygon and reused across calls. Point and rectangle search shapes skip that helper and go to
' ShapeOverlap. GetPoligonoConvexo gathers every vertex of a polygon collection and hands them to
' MakeConvexHull, which orders them by the AngleValue pseudoangle.
Imports CatObjects
Imports declaresSDE.srvGeometry
Imports modCatObjects.modGeometria
Imports modCatObjects
Imports System.Data.OleDb

Partial Public Module GeomShapeLib

    ''' <summary>
    ''' Returns True at the first overlap found. PolInterSec is ByRef, so a helper created further
    ''' down is handed back to the caller for reuse. For multipolygon searches, the helpers for each
    ''' member are kept in the multipolygon's own PolIntersec list instead. Unhandled shape types
    ''' show a message and return False.
    ''' </summary>
    Function ShapeOverlapOptimizado(ByRef PolInterSec As PolIntersec, ByVal ShapeBusqueda As Object, ByVal Shape As Object, ByVal Tolerancia As Double) As Boolean
        Dim _NumPartes As Integer, _NumPuntos As Integer, _Partes() As Integer, _X() As Double
        Dim _Y() As Double
        Try
            ' Point and rectangle search shapes bypass the PolIntersec helper entirely.
            If ShapeBusqueda.shapetype = TiposObjetos.miPunto Or ShapeBusqueda.shapetype = TiposObjetos.miRectangulo Then
                ShapeOverlapOptimizado = ShapeOverlap(ShapeBusqueda, Shape, Tolerancia, False)
                Exit Function
            End If
            If ShapeBusqueda.shapetype = ShapeTypeConstants.moShapetypeMultiPolygon Then
                ' ExtentBusca is the bounding box of the other shape, used to skip member polygons
                ' whose extent cannot touch it; a point becomes a zero-size box.
                Dim ExtentBusca As Rectangle
                Select Case Shape.Shapetype
                    Case ShapeTypeConstants.moShapetypePolygon, ShapeTypeConstants.moShapetypeArc
                        ExtentBusca = Shape.extent
                    Case ShapeTypeConstants.moShapetypePoint
                        ExtentBusca = New Rectangle
                        With ExtentBusca
                            .Right = Shape.X
                            .Left = Shape.X
                            .Top = Shape.Y
                            .Bottom = Shape.Y
                        End With
                    Case ShapeTypeConstants.moShapetypeMultiPoint
                        ExtentBusca = Shape.extent
                    Case ShapeTypeConstants.moShapetypeMultiPolygon
                        ExtentBusca = Shape.extent
                    Case Else
                        MessageBox.Show("Tipo no programado")
                        Exit Function
                End Select

                Dim coletmp As Multipolygon = ShapeBusqueda
                Dim _Poli As CatObjects.Polygon
                Dim _extent As Rectangle
                Dim _Num As Integer = coletmp.Polygons.Count
                Dim _pint As PolIntersec
                ' Members are 1-based. Each helper is created the first time its member passes the
                ' extent test and is stored back at the same index, so later calls against the
                ' same multipolygon reuse it.
                For index As Integer = 1 To _Num
                    _Poli = coletmp.Polygons(index)
                    _extent = _Poli.Extent
                    If modCatObjects.BoxOverlap(_extent, ExtentBusca, 0) Then
                        _pint = coletmp.PolIntersec(index)
                        If _pint Is Nothing Then
                            _pint = New PolIntersec
                            _pint.SetPoligono(_Poli)
                            coletmp.PolIntersec(index) = _pint
                        End If
                        ' Recursing on a single member polygon reaches the array-based path below,
                        ' since a polygon search matches none of the branches above.
                        If ShapeOverlapOptimizado(_pint, _Poli, Shape, Tolerancia) Then
                            ShapeOverlapOptimizado = True
                            Exit Function
                        End If
                    End If
                Next
                ShapeOverlapOptimizado = False
                Exit Function
            End If

            ' Flattens the other shape into NumPartes, NumPuntos, Partes, X and Y, where Partes
            ' holds the 0-based start index of each part.
            Dim _Tipo As TiposObjetos
            _Tipo = Shape.shapetype
            Select Case _Tipo
                Case TiposObjetos.miLinea, TiposObjetos.miPoligono
                    _NumPartes = Shape.Parts.NumPartes
                    _NumPuntos = Shape.Parts.NumPuntos
                    _Partes = Shape.Parts.Partes
                    _X = Shape.Parts.X
                    _Y = Shape.Parts.Y
                Case TiposObjetos.miPunto
                    _NumPartes = 1
                    _NumPuntos = 1
                    ReDim _Partes(0)
                    _Partes(0) = 0
                    ReDim _X(0)
                    ReDim _Y(0)

                    _X(0) = Shape.x
                    _Y(0) = Shape.y
                Case TiposObjetos.miRectangulo
                    ' The rectangle becomes one closed ring of five vertices: left-top, right-top,
                    ' right-bottom, left-bottom and back to left-top.
                    _NumPartes = 1
                    _NumPuntos = 5
                    ReDim _Partes(0)
                    _Partes(0) = 0
                    ReDim _X(4)
                    ReDim _Y(4)

                    _X(0) = Shape.left
                    _Y(0) = Shape.top

                    _X(1) = Shape.right
                    _Y(1) = Shape.top

                    _X(2) = Shape.right
                    _Y(2) = Shape.bottom

                    _X(3) = Shape.left
                    _Y(3) = Shape.bottom
                    _X(4) = Shape.left
                    _Y(4) = Shape.top
                Case TiposObjetos.miMultipunto
                    ' Each member point is tested alone by overwriting the single slot of the
                    ' arrays. The type passed on stays miMultipunto, so the second overload gets
                    ' no segments from a one-point part. For a polygon or multipolygon search,
                    ' only its first-vertex test can then return True.
                    _NumPartes = 1
                    _NumPuntos = 1
                    ReDim _Partes(0)
                    _Partes(0) = 0
                    ReDim _X(0)
                    ReDim _Y(0)
                    Dim _Punto As Point
                    For Each _Punto In Shape
                        _X(0) = _Punto.X
                        _Y(0) = _Punto.Y
                        If ShapeOverlapOptimizado(PolInterSec, ShapeBusqueda, _NumPartes, _NumPuntos, _Partes, _X, _Y, _Tipo, Tolerancia) Then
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
            ShapeOverlapOptimizado = ShapeOverlapOptimizado(PolInterSec, ShapeBusqueda, _NumPartes, _NumPuntos, _Partes, _X, _Y, _Tipo, Tolerancia)
        Catch ex As Exception
            ' Errors are reported and then rethrown with the method name prefixed, so callers
            ' still see the failure.
            ShowInfo("ShapeOverlapOptimizado " & ex.Message)
            Throw New System.Exception("ShapeOverlapOptimizado " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Works on a shape already flattened into part arrays. The checks run in this order: the first
    ''' vertex inside the search polygon, then every edge against the search polygon, then, for
    ''' polygon targets, whether the search shape lies within the target. A point target stops after
    ''' the first check.
    ''' </summary>
    Function ShapeOverlapOptimizado(ByRef PolIntersec As PolIntersec, ByVal ShapeBusqueda As Object, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double, ByVal TipoShape As TiposObjetos, ByVal Tolerancia As Double) As Boolean
        Try
            ShapeOverlapOptimizado = False
            If ShapeBusqueda.shapetype = TiposObjetos.miPunto Or ShapeBusqueda.shapetype = TiposObjetos.miRectangulo Then
                Dim Shape = ShapeCreate2(TipoShape, NumPartes, NumPuntos, Partes, X, Y)
                ShapeOverlapOptimizado = ShapeOverlap(ShapeBusqueda, Shape, Tolerancia, False)
                Exit Function
            End If

            ' Builds the helper for the search shape on first use; because the parameter is ByRef,
            ' the caller keeps it for the next call.
            If PolIntersec Is Nothing Then
                PolIntersec = New PolIntersec
                PolIntersec.SetPoligono(ShapeBusqueda)
            End If
            If ShapeBusqueda.shapetype = ShapeTypeConstants.moShapetypeMultiPolygon Then
                ' Only the first vertex, X(0) and Y(0), is tested here; a True ends the search
                ' before any segment work.
                If PolIntersec.PtoEnPoli(X(0), Y(0), Tolerancia) Then
                    ShapeOverlapOptimizado = True
                    Exit Function
                End If
            End If
            If ShapeBusqueda.shapetype = TiposObjetos.miPoligono Then
                If PolIntersec.PtoEnPoli(X(0), Y(0), Tolerancia) Then
                    ShapeOverlapOptimizado = True
                    Exit Function
                End If
            End If

            If TipoShape = TiposObjetos.miPunto Then
                ShapeOverlapOptimizado = False
                Exit Function
            End If
            Dim _ParteAct As Integer
            Dim _Desde As Integer
            Dim _Hasta As Integer
            Dim _i As Integer

            ' With Partes = {0, 5}, NumPuntos = 9 and NumPartes = 2, part 1 covers indexes 0 to 4
            ' and part 2 covers 5 to 8. The inner loop tests each consecutive pair, giving 4 and 3
            ' segments.
            For _ParteAct = 1 To NumPartes
                _Desde = Partes(_ParteAct - 1)
                If _ParteAct = NumPartes Then
                    _Hasta = NumPuntos - 1
                Else
                    _Hasta = Partes(_ParteAct) - 1
                End If
                For _i = _Desde To _Hasta - 1
                    If PolIntersec.HayOverlapConSegmento(X(_i), Y(_i), X(_i + 1), Y(_i + 1), 0) Then
                        ShapeOverlapOptimizado = True
                        Exit Function
                    End If
                Next
                If TipoShape = TiposObjetos.miPoligono Then
                    ' A polygon ring whose last vertex differs from its first also gets its
                    ' closing edge tested; rings that repeat the first vertex already covered it.
                    If Not X(_Desde) = X(_Hasta) Or Not Y(_Desde) = Y(_Hasta) Then
                        If PolIntersec.HayOverlapConSegmento(X(_Desde), Y(_Desde), X(_Hasta), Y(_Hasta), 0) Then
                            ShapeOverlapOptimizado = True
                            Exit Function
                        End If
                    End If
                End If
            Next
            ' When the target is a polygon, this checks whether the search shape lies inside it;
            ' line targets skip the block and return the False set at entry. A PuntoEnPoligono
            ' result of 1 clears the containment flag and skips the rest of that part, -1 returns
            ' True at once, and 0 leaves the flag unchanged.
            Dim _Points As CatObjects.Points
            Dim _PtoEnPoli As Integer
            Dim _Pto As Point
            If TipoShape = TiposObjetos.miPoligono Then
                ' For a multipolygon search, one member with no vertex reporting 1 is enough to
                ' return True; a member with no vertices also counts.
                If ShapeBusqueda.shapetype = ShapeTypeConstants.moShapetypeMultiPolygon Then
                    For Each _Poli As CatObjects.Polygon In CType(ShapeBusqueda, CatObjects.Multipolygon).Polygons
                        Dim _DentroP As Boolean = True
                        For Each _Points In _Poli.Parts
                            For Each _Pto In _Points
                                _PtoEnPoli = PuntoEnPoligono(NumPartes, NumPuntos, Partes, X, Y, _Pto.X, _Pto.Y, Tolerancia)
                                Select Case _PtoEnPoli
                                    Case 1
                                        _DentroP = False
                                        Exit For
                                    Case -1
                                        ShapeOverlapOptimizado = True
                                        Exit Function
                                    Case 0
                                End Select
                            Next
                        Next
                        If _DentroP Then
                            ShapeOverlapOptimizado = _DentroP
                            Exit Function
                        End If
                    Next
                    ShapeOverlapOptimizado = False
                    Exit Function
                Else
                    Dim _Dentro As Boolean = True
                    For Each _Points In ShapeBusqueda.parts
                        For Each _Pto In _Points
                            _PtoEnPoli = PuntoEnPoligono(NumPartes, NumPuntos, Partes, X, Y, _Pto.X, _Pto.Y, Tolerancia)
                            Select Case _PtoEnPoli
                                Case 1
                                    _Dentro = False
                                    Exit For
                                Case -1
                                    ShapeOverlapOptimizado = True
                                    Exit Function
                                Case 0
                            End Select
                        Next
                    Next
                    ShapeOverlapOptimizado = _Dentro
                    Exit Function
                End If
            End If
        Catch ex As Exception
            ' The error is shown but not rethrown; the result is then False, because True is only
            ' assigned right before leaving the function.
            ShowError("ShapeOverLapOptimizado", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Unions the boxes of all items. Points count as zero-size boxes, rectangles as themselves,
    ''' and anything else through its extent property. Top keeps the larger Y and Bottom the
    ''' smaller. An empty collection returns Nothing, as does any failure.
    ''' </summary>
    Function GetExtentCollection(ByVal ColSujetos As Collection) As Rectangle
        Dim _RetExtent As Rectangle
        Dim _Lista As Object
        Dim _Extent As Rectangle
        Try
            For Each _Lista In ColSujetos
                If TypeOf _Lista Is Point Then
                    _Extent = New Rectangle
                    _Extent.Left = _Lista.x
                    _Extent.Right = _Lista.x
                    _Extent.Top = _Lista.y
                    _Extent.Bottom = _Lista.y
                ElseIf TypeOf _Lista Is Rectangle Then
                    _Extent = _Lista
                Else
                    _Extent = _Lista.extent
                End If
                If _RetExtent Is Nothing Then
                    ' The first box is copied into a new Rectangle, so later widening never alters
                    ' an item of the collection.
                    _RetExtent = New Rectangle
                    _RetExtent.Left = _Extent.Left
                    _RetExtent.Right = _Extent.Right
                    _RetExtent.Top = _Extent.Top
                    _RetExtent.Bottom = _Extent.Bottom
                Else
                    If _Extent.Left < _RetExtent.Left Then _RetExtent.Left = _Extent.Left
                    If _Extent.Right > _RetExtent.Right Then _RetExtent.Right = _Extent.Right
                    If _Extent.Top > _RetExtent.Top Then _RetExtent.Top = _Extent.Top
                    If _Extent.Bottom < _RetExtent.Bottom Then _RetExtent.Bottom = _Extent.Bottom
                End If
            Next
            GetExtentCollection = _RetExtent
        Catch ex As Exception
            ShowInfo("GetExtentCollection " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects every vertex of every polygon in ColSujetos and returns their convex hull as a
    ''' one-part Polygon, or Nothing on failure.
    ''' </summary>
    Function GetPoligonoConvexo(ByVal ColSujetos As Collection, Optional ByVal Tolerancia As Double = 0.0099, _
                                Optional ByVal precision As Double = 0.00005) As CatObjects.Polygon
        Try
            Dim coleccion As New Collection
            For Each poli1 As CatObjects.Polygon In ColSujetos
                Dim MaxNumPartes As Integer
                Dim MaxNumPuntos As Integer
                Dim MaxPartes() As Integer
                Dim MaxSourceX() As Double
                Dim MaxSourceY() As Double
                MaxNumPartes = poli1.Parts.NumPartes
                MaxNumPuntos = poli1.Parts.NumPuntos
                ' Each array is given one slot more than the count the polygon reports before
                ' PoliCreate2 fills them; only the first MaxNumPuntos points are then copied out.
                ReDim MaxSourceX(MaxNumPuntos)
                ReDim MaxSourceY(MaxNumPuntos)
                ReDim MaxPartes(MaxNumPartes)
                PoliCreate2(poli1, MaxNumPartes, MaxNumPuntos, MaxPartes, MaxSourceX, MaxSourceY)
                For ii As Integer = 0 To MaxNumPuntos - 1
                    Dim PtoTemp As New Point
                    PtoTemp.X = MaxSourceX(ii)
                    PtoTemp.Y = MaxSourceY(ii)
                    coleccion.Add(PtoTemp, "", "")
                Next
            Next

            ' The array is filled from index 1 to match the 1-based indexing of MakeConvexHull;
            ' slot 0 stays empty.
            Dim ptos(coleccion.Count) As CatObjects.Point
            Dim num As Integer = coleccion.Count
            For ii As Integer = 1 To num
                ptos(ii) = coleccion(ii)
            Next

            Dim numpuntos As Integer
            Dim poligonoTmp As Polygon

            ' MakeConvexHull reorders ptos in place and sets numpuntos, so the hull is the first
            ' numpuntos entries from index 1.
            MakeConvexHull(ptos, numpuntos)

            Dim PtosRetorno As New CatObjects.Points
            For ii As Integer = 1 To numpuntos
                PtosRetorno.Add(ptos(ii), "")
            Next
            poligonoTmp = New Polygon
            poligonoTmp.Parts.Add(PtosRetorno, "")
            Return poligonoTmp
        Catch ex As Exception
            ShowInfo("GetPoligonoConvexo " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gift-wrapping hull over m_Points, from index 1 to the bound given by modCadenas.UBound. Hull
    ''' points are swapped to the front in order and m_NumHullPoints receives their count. The
    ''' return value counts the AngleValue calls made.
    ''' </summary>
    Function MakeConvexHull(ByRef m_Points() As CatObjects.Point, ByRef m_NumHullPoints As Integer) As Integer
        Dim i As Integer
        Dim m_BasePoint As CatObjects.Point
        Dim m_MaxPoints As Integer = modCadenas.UBound(m_Points, 0)
        Dim m_NumPoints As Integer = m_MaxPoints
        Dim idx As Integer
        Dim best_idx As Double
        Dim best_angle As Double
        Dim test_angle As Double
        Dim min_angle As Double
        Dim total As Integer
        Dim dx1 As Double
        Dim dy1 As Double

        ' Find the lowest point (smallest Y, then smallest X).
        best_idx = 1
        For i = 2 To m_NumPoints
            If (m_Points(i).Y < m_Points(best_idx).Y) _
                        Or ((m_Points(i).Y = m_Points(best_idx).Y) _
                        And (m_Points(i).X < m_Points(best_idx).X)) _
                    Then best_idx = i
        Next i
        ' Swap it to the start of the list.
        m_NumHullPoints = 1
        m_BasePoint = m_Points(m_NumHullPoints)
        m_Points(m_NumHullPoints) = m_Points(best_idx)
        m_Points(best_idx) = m_BasePoint

        ' min_angle only grows, so starting from the lowest point each new hull edge turns
        ' counter-clockwise from the previous one.
        min_angle = 0
        Do
            ' Set idx = current number of points on the hull.
            idx = m_NumHullPoints
            ' Find the point with the smallest angle in the x-direction
            ' with respect to the last point in the list.
            dx1 = m_Points(idx).X : dy1 = m_Points(idx).Y
            best_idx = 0
            best_angle = 360
            ' Only points not yet on the hull are candidates. A point that coincides with the
            ' current one gets 3600 from AngleValue, so it never beats the starting best_angle of
            ' 360.
            For i = m_NumHullPoints + 1 To m_NumPoints
                test_angle = AngleValue(dx1, dy1, m_Points(i).X, m_Points(i).Y)
                total = total + 1
                If (test_angle >= min_angle) And (best_angle > test_angle) Then
                    best_angle = test_angle
                    best_idx = i
                End If
            Next i
            ' We're finished if we're about to repeat the first
            ' point on the convex hull.
            test_angle = AngleValue(dx1, dy1, m_Points(1).X, m_Points(1).Y)
            total = total + 1
            ' Ties favour closing the hull, so a candidate at the same angle as point 1 is not
            ' added before the loop ends.
            If (test_angle >= min_angle) And (best_angle >= test_angle) Then Exit Do
            ' Add the new point to the convex hull.
            m_NumHullPoints = m_NumHullPoints + 1
            m_BasePoint = m_Points(m_NumHullPoints)
            m_Points(m_NumHullPoints) = m_Points(best_idx)
            m_Points(best_idx) = m_BasePoint
            min_angle = best_angle
        Loop
        Return total
    End Function

    ''' <summary>
    ''' Returns a pseudoangle in degrees that grows with the direction of (x2, y2) seen from (x1,
    ''' y1), with no trigonometric call. Examples: a step of (1, 1) gives 0.5 × 90 = 45; (-1, 1)
    ''' gives (2 - 0.5) × 90 = 135; (-1, -1) gives (2 + 0.5) × 90 = 225; (1, -1) gives (4 - 0.5) ×
    ''' 90 = 315. Coincident points return 40 × 90 = 3600, above any real direction.
    ''' </summary>
    Private Function AngleValue(ByVal x1 As Double, ByVal y1 As Double, _
    ByVal x2 As Double, ByVal y2 As Double) As Single
        Dim dx, dy, ax, ay, t As Double

        ' Find the distance components.
        dx = x2 - x1
        dy = y2 - y1

        ' Return the pseudoangle.
        ax = Math.Abs(dx)
        ay = Math.Abs(dy)
        If ax + ay = 0 Then
            t = 40
        Else
            ' En lugar de Math.Atan2 se usa dy / (|dx| + |dy|) como pseudoángulo;
            ' con dy=0 y dx>0 vale 0.
            t = (dy / (ax + ay))
        End If
        If dx < 0 Then
            t = 2 - t
        ElseIf dy < 0 Then
            t = 4 + t
        End If
        Return t * 90.0
    End Function

    ''' <summary>
    ''' Converts an SdoGeometry into a shape. LeePuntosSDO fills the part offsets and the X and Y
    ''' arrays. A 2D point becomes a Point built from the first coordinate pair; 2D and 3D lines and
    ''' polygons go through ShapeCreate2 as arc or polygon, receiving only the two coordinate
    ''' arrays. Other geometry types throw, and that error, like any other, is caught and returned
    ''' as Nothing.
    ''' </summary>
    Function SDOGeomToShape(ByVal SdoGeom As SdoGeometry)
        Try
            Dim Shape As Object
            Dim _Parts As Integer
            Dim _NumPuntos As Integer
            Dim _Puntos() As Double
            ReDim _Puntos(0)
            Dim _Puntos1() As Double
            ReDim _Puntos1(0)
            Dim _ParteLista() As Integer
            ReDim _ParteLista(0)
            Dim _TipoShape As Integer

            LeePuntosSDO(SdoGeom, _NumPuntos, _Parts, _ParteLista, _Puntos, _Puntos1)
            Select Case SdoGeom._gtype
                Case SDOGeometryType.GTPOINT2D
                    Shape = New CatObjects.Point
                    Shape.x = _Puntos(0)
                    Shape.y = _Puntos1(0)
                    Return Shape
                Case SDOGeometryType.GTLINE2D, SDOGeometryType.GTLINE3D
                    _TipoShape = ShapeTypeConstants.moShapetypeArc
                Case SDOGeometryType.GTPOLIGON2D, SDOGeometryType.GTPOLIGON3D
                    _TipoShape = ShapeTypeConstants.moShapetypePolygon
                Case Else
                    Throw New System.Exception("Entity tipo " & SdoGeom._gtype & " no programada")
            End Select
            Shape = ShapeCreate2(_TipoShape, _Parts, _NumPuntos, _ParteLista, _Puntos, _Puntos1)
            Return Shape
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
