' Geometry helpers over the CatObjects shape model (Point, Points, Line, Polygon, Rectangle). They
' snap a point to nearby vertices or edges, compute signed ring areas, find interior label points,
' thin outlines with Douglas-Peucker, intersect and split segments, drop duplicate vertices,
' compare shapes and grow polygons into shared ground. SnapPoint, SnapPointDistancia and
' DistanciaSegunLinea all test edges through PointInSegment. ArreglaPoligono rebuilds outlines
' with the Tramificador segmenter and picks among the results with GetCentroide, which draws on
' polyCentroid and PartArea; ExpandeMasas uses GetCentroide and QuitaAgujeros. The ring-area
' routines (CalculaArea, PartArea) sum trapezoids over implicitly closed rings, so a ring running
' clockwise in a y-up frame has positive area and the reverse negative. No state is shared between
' calls, but several routines edit the shapes passed to them in place.
Imports System.Math

Public Module GeomLib

    Private Const DGR As Double = 1.745329E-002
    Private Const ZERO As Integer = 0

    ''' <summary>
    ''' Snaps Point to the nearest vertex of shape within TolPoints, or failing that to the nearest
    ''' edge within TolLines. It returns True, with TipoSnap 1 for a vertex or 2 for an edge;
    ''' otherwise it returns False and leaves Point as it was. With ifMoveShape the shape is edited
    ''' instead of Point: the found vertex, and any vertex lying on it, is moved onto Point, or
    ''' Point is inserted into the found edge. ifInsertPoints inserts on an edge snap while still
    ''' moving Point onto the edge. ExcludePart and ExcludePoint name one vertex that takes no part
    ''' in the search, so a dragged vertex cannot snap to itself.
    ''' </summary>
    Public Function SnapPoint(ByVal ifMoveShape As Boolean,
                              ByVal ifInsertPoints As Boolean,
                              ByVal TolPoints As Double,
                              ByVal TolLines As Double,
                              ByRef Point As CatObjects.Point,
                              ByRef shape As Object,
                              ByVal ShapeType As Integer,
                              Optional ByVal ExcludePart As Integer = -1,
                              Optional ByVal ExcludePoint As Integer = -1,
                              Optional ByRef TipoSnap As Integer = 1) As Boolean

        Dim P As Points
        ' PuntoCercano and LineaCercana keep the coordinates of the best vertex and the best edge
        ' foot found so far; PuntoCorte receives each edge foot from PointInSegment.
        Dim PuntoCercano As New Point
        Dim LineaCercana As New Point
        Dim PuntoCorte As New Point
        Dim p1 As Point
        Dim p2 As Point
        Dim d As Double
        ' RmPunPart and RmPunPoint locate the best vertex, and RmLinPart and RmLinPoint the start
        ' vertex of the best edge; all four stay 0 until something is found.
        Dim RmLinPart As Integer
        Dim RmLinPoint As Integer
        Dim RmPunPart As Integer
        Dim RmPunPoint As Integer
        Dim zone As Double
        Dim MinComDist As Double
        Dim ValuesTotalP As Integer
        Dim MinLineDist As Double
        Dim ValuesTotal As Integer
        Dim BufferP As Rectangle
        Dim MinDistP As Double
        Dim ip1 As Integer
        Dim ip2 As Integer
        Dim ParteActual As Integer

        ' One search box as wide as the larger tolerance serves both the vertex and the edge
        ' tests. For example, TolPoints 2 and TolLines 1 give a 4 × 4 box centred on Point.
        zone = aMax(TolPoints, TolLines)
        BufferP = New Rectangle
        BufferP.Top = Point.y + zone
        BufferP.Bottom = Point.y - zone
        BufferP.Left = Point.x - zone
        BufferP.Right = Point.x + zone

        SnapPoint = False
        ' Best distances start at the tolerances themselves, so a candidate is recorded only when
        ' strictly nearer than its tolerance, and the final tests succeed only if something was
        ' recorded.
        MinComDist = TolPoints
        RmPunPart = 0
        RmPunPoint = 0
        MinLineDist = TolLines
        RmLinPart = 0
        RmLinPoint = 0

        'Ver si hay un punto cercano y si hay una arista cercana
        ParteActual = -1
        ' ParteActual numbers the parts in enumeration order, so the recorded part index can later
        ' be passed to shape.Parts(...).
        For Each P In CType(shape.parts, Parts)
            ParteActual = ParteActual + 1

            'm: numero de lados 
            If ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                ValuesTotal = P.Count
            Else
                ValuesTotal = P.Count - 1
            End If

            For ip1 = 0 To ValuesTotal - 1
                ' When p1 is the excluded vertex the whole iteration is skipped, which drops both
                ' its vertex test and the edge leaving it. The edge arriving at it is dropped by
                ' the check before PointInSegment, so neither edge touching the excluded vertex
                ' can be snapped to.
                If ParteActual <> ExcludePart Or ip1 <> ExcludePoint Then
                    p1 = P.Item(ip1)
                    ' On an open line the final vertex is never p1, so it gets its own vertex test
                    ' here, before the box test can skip the segment.
                    If ip1 = ValuesTotal - 1 Then
                        'Si es la última parte de la shape
                        If ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                            'cerramos el polígono
                            ip2 = 0
                            p2 = P.Item(ip2)
                        Else
                            'Nos cargamos tb anteriores
                            ip2 = ip1 + 1
                            p2 = P.Item(ip2)
                            d = Point.DistanceTo(p2)
                            If d < MinComDist Then
                                If ParteActual <> ExcludePart Or ip2 <> ExcludePoint Then

                                    PuntoCercano.x = p2.X
                                    PuntoCercano.y = p2.Y
                                    MinComDist = d
                                    RmPunPart = ParteActual
                                    ' ip1 + 1 is the index of the line's final vertex.
                                    RmPunPoint = ip1 + 1
                                End If
                            End If
                        End If
                    Else
                        ip2 = ip1 + 1
                        p2 = P.Item(ip2)
                    End If

                    'Watch de points in rectangle
                    If aMin(p1.X, p2.X) > BufferP.Right Then
                        GoTo SiguienteIp
                    End If

                    If aMax(p1.X, p2.X) < BufferP.Left Then
                        GoTo SiguienteIp
                    End If

                    If aMin(p1.Y, p2.Y) > BufferP.Top Then
                        GoTo SiguienteIp
                    End If

                    If aMax(p1.Y, p2.Y) < BufferP.Bottom Then
                        GoTo SiguienteIp
                    End If

                    'Comprobación punto inicial
                    d = Point.DistanceTo(p1)
                    If (d < MinComDist) Then
                        PuntoCercano.X = p1.X
                        PuntoCercano.Y = p1.Y
                        MinComDist = d
                        RmPunPart = ParteActual
                        RmPunPoint = ip1
                    End If
                    'Comprobación de la arista formada por el punto inicial y final
                    If ParteActual <> ExcludePart Or ip2 <> ExcludePoint Then
                        ' MinLineDist is passed as the tolerance, so PointInSegment succeeds only
                        ' for an edge nearer than the best so far, and each success narrows the
                        ' next test. RmLinPoint keeps the edge's start index, which is where a new
                        ' vertex is inserted after.
                        If PointInSegment(MinLineDist, Point, p1, p2, MinDistP, PuntoCorte) Then
                            MinLineDist = MinDistP
                            LineaCercana.x = PuntoCorte.X
                            LineaCercana.y = PuntoCorte.Y
                            RmLinPart = ParteActual
                            RmLinPoint = ip1
                        End If
                    End If
                End If
SiguienteIp:
            Next
        Next

        'Snap en vértice
        If MinComDist < TolPoints Then

            If ifMoveShape = True Then

                ' The recorded vertex is set to Point first. The sweep then moves every other
                ' vertex, in every part, that lies within 1e-6 of the old position, such as a
                ' repeated closing vertex or a vertex shared between parts. The excluded vertex is
                ' left where it is.
                P = shape.Parts(RmPunPart)
                P.Set(RmPunPoint, Point)

                For ValuesTotalP = 0 To shape.Parts.Count - 1
                    P = shape.Parts.Item(ValuesTotalP)
                    For ip1 = 0 To P.Count - 1
                        If ValuesTotalP <> ExcludePart Or ip1 <> ExcludePoint Then
                            p1 = P.Item(ip1)
                            If p1.DistanceTo(PuntoCercano) < 0.000001 Then
                                P.Set(ip1, Point)
                            End If
                        End If
                    Next

                Next
            Else
                ' Without ifMoveShape, Point itself takes the vertex's coordinates and the shape
                ' is untouched.
                Point.X = PuntoCercano.X
                Point.Y = PuntoCercano.Y


            End If
            ' TipoSnap is written only on success, so a failed snap leaves the caller's value
            ' unchanged.
            TipoSnap = 1
            SnapPoint = True
            Exit Function

        End If

        If MinLineDist < TolLines Then

            ' When the shape is being moved, Point is not projected onto the edge, so the vertex
            ' inserted below keeps the position Point already had.
            If ifMoveShape = True Then
            Else
                Point.X = LineaCercana.X
                Point.Y = LineaCercana.Y
            End If

            If ifMoveShape = True Or ifInsertPoints = True Then

                P = shape.Parts(RmLinPart)
                ' For a polygon the closing edge starts at the last index, and adding at the end
                ' places Point between the last vertex and vertex 0. Any other edge gets Point
                ' inserted right after its start vertex. For example, RmLinPoint 3 in a 4-vertex
                ' ring appends Point as index 4.
                If RmLinPoint = P.Count - 1 Then
                    P.Add(Point, "")
                Else
                    P.Insert(RmLinPoint + 1, Point)
                End If

            End If
            TipoSnap = 2
            SnapPoint = True
            Exit Function
        End If
    End Function

    Private Function aMax(ByVal a As Double, ByVal b As Double) As Double
        If a >= b Then
            aMax = a
        Else
            aMax = b
        End If
    End Function
    Private Function aMin(ByVal a As Double, ByVal b As Double) As Double
        If a <= b Then
            aMin = a
        Else
            aMin = b
        End If
    End Function

    ''' <summary>
    ''' Tests whether Point lies within TolLines of segment a-b, measured perpendicularly, with the
    ''' foot of the perpendicular falling between a and b. On success it writes the distance to
    ''' MinDistLine and the foot to newPoint. Worked case: a=(0,0), b=(10,0), Point=(4,1) and
    ''' TolLines 2 give h=1 and u=4, so MinDistLine=1 and newPoint=(4,0). Points beyond the ends and
    ''' zero-length segments return False with both outputs untouched.
    ''' </summary>
    Public Function PointInSegment(ByVal TolLines As Double, ByRef Point As Point, ByRef a As Point, ByRef b As Point, ByRef MinDistLine As Double, ByRef newPoint As Point) As Boolean

        Dim bb As declaresSDE.SE_POINT
        Dim VL As declaresSDE.SE_POINT
        Dim lenLinha As Double
        Dim u As Double
        Dim h As Double
        Dim zone As Double

        PointInSegment = False
        zone = TolLines

        ' Quick rejection: Point lies more than the tolerance beyond both endpoints on one side.
        If Point.X - zone > (a.X) And Point.X - zone > (b.X) Then GoTo Next1
        If Point.X + zone < (a.X) And Point.X + zone < (b.X) Then GoTo Next1
        If Point.Y - zone > (a.Y) And Point.Y - zone > (b.Y) Then GoTo Next1
        If Point.Y + zone < (a.Y) And Point.Y + zone < (b.Y) Then GoTo Next1

        bb.X = b.X - a.X
        bb.Y = b.Y - a.Y
        lenLinha = Sqrt(bb.X * bb.X + bb.Y * bb.Y)

        'Cas d'avoir un spghetti
        If lenLinha = 0 Then GoTo Next1


        VL.X = Point.X - a.X
        VL.Y = Point.Y - a.Y

        ' The cross product of the segment with the vector from a to Point, divided by the segment
        ' length, is the perpendicular distance to the infinite line through a and b.
        h = Abs(bb.X * VL.Y - bb.Y * VL.X) / lenLinha

        If h < TolLines Then

            ' The dot product divided by the length is how far the projection of Point lies from a
            ' along the segment. It must fall within 0..lenLinha for the foot to lie on the
            ' segment itself.
            u = VL.X * bb.X + VL.Y * bb.Y
            u = u / lenLinha

            If u >= 0 And u <= lenLinha Then
                MinDistLine = h
                newPoint.X = a.X + (u / lenLinha) * bb.X
                newPoint.Y = a.Y + (u / lenLinha) * bb.Y
                PointInSegment = True
            End If

        End If
Next1:
    End Function
    ''' <summary>
    ''' Returns a new single-part polygon holding a copy of the part with the largest positive area
    ''' from CalculaArea, dropping every other part. Parts with zero or negative area never qualify,
    ''' so a polygon whose parts all have area ≤ 0 yields Nothing. The vertices are copied into new
    ''' Point objects.
    ''' </summary>
    Public Function QuitaAgujeros(ByRef Pol As Polygon) As Polygon

        Dim Part As Points
        Dim NewPart As Points
        Dim area As Double
        Dim vertex As Point
        Dim LargestArea As Double
        Dim LargestPart As Points

        LargestArea = 0
        LargestPart = Nothing
        For Each Part In Pol.Parts
            area = CalculaArea(Part)
            If area > LargestArea Then
                LargestArea = area
                LargestPart = Part
            End If
        Next

        If LargestPart Is Nothing Then
            QuitaAgujeros = Nothing
            Exit Function
        End If

        QuitaAgujeros = New Polygon
        NewPart = New Points
        'Renumeramos y Quitamos los repetidos
        For Each vertex In LargestPart
            Dim vertex2 As New Point
            vertex2.X = vertex.X
            vertex2.Y = vertex.Y
            NewPart.Add(vertex2, "")
        Next

        ' The copy is closed by appending its first vertex when the source's first and last
        ' vertices differ by more than 1e-7 on either axis.
        If Not PuntosIguales(0.0000001, LargestPart.Item(0), LargestPart.Item(LargestPart.Count - 1)) Then
            NewPart.Add(NewPart.Item(0), "")
        End If

        QuitaAgujeros.Parts.Add(NewPart, "")

    End Function

    ''' <summary>
    ''' Signed area of one ring, summing the trapezoids between each edge and a horizontal base,
    ''' with the last vertex joined back to the first. Subtracting yMin shifts each term by a
    ''' constant times that edge's dx. Those dx sum to zero around a ring, so the result is
    ''' unchanged while the terms stay small. The square (0,0),(0,1),(1,1),(1,0) gives +1, and the
    ''' same square listed the other way gives -1. An empty part returns 0.
    ''' </summary>
    Public Function CalculaArea(ByRef Part As Points) As Double

        If Part.Count < 1 Then Exit Function

        Dim position As Integer
        Dim pa0 As Point
        Dim pa1 As Point
        Dim yMin As Double

        CalculaArea = 0
        yMin = Part.Item(0).Y

        For position = 0 To Part.Count - 1
            pa0 = Part.Item(position)
            If position = Part.Count - 1 Then
                pa1 = Part.Item(0)
            Else
                pa1 = Part.Item(position + 1)
            End If
            CalculaArea += ((pa1.Y + pa0.Y - yMin) * (pa1.X - pa0.X)) / 2
        Next position


    End Function

    ''' <summary>
    ''' Same trapezoid sum for a multi-part shape stored flat. Partes holds the start index of each
    ''' part within X and Y, and the last part runs up to NumPuntos-1; Partes = {0, 4} with
    ''' NumPuntos 9 covers indices 0..3 and 4..8. Each part closes back to its own start vertex and
    ''' the signed part areas are added, so rings of opposite orientation subtract. An exception is
    ''' reported through ShowError and the sum reached so far is returned.
    ''' </summary>
    Public Function CalculaArea(ByVal NumPartes As Integer, _
                        ByVal NumPuntos As Integer, _
                        ByRef Partes() As Integer, _
                        ByRef X() As Double, _
                        ByRef Y() As Double) As Double
        Dim ipoin As Integer
        Dim ipart As Integer
        Dim pa0x As Double
        Dim pa0y As Double
        Dim pa1x As Double
        Dim pa1y As Double
        Dim yMin2 As Double
        Dim PosFin As Integer
        Dim area As Double

        Try

            CalculaArea = 0

            ' Any constant base cancels around a closed ring, so basing the sum on twice the first
            ' Y changes no result.
            yMin2 = 2 * Y(0)

            For ipoin = 0 To NumPartes - 1
                area = 0
                If ipoin = NumPartes - 1 Then
                    PosFin = NumPuntos - 1
                Else
                    PosFin = Partes(ipoin + 1) - 1
                End If

                For ipart = Partes(ipoin) To PosFin
                    pa0x = X(ipart)
                    pa0y = Y(ipart)
                    If ipart = PosFin Then
                        pa1x = X(Partes(ipoin))
                        pa1y = Y(Partes(ipoin))
                    Else
                        pa1x = X(ipart + 1)
                        pa1y = Y(ipart + 1)
                    End If
                    area += ((pa1y + pa0y - yMin2) * (pa1x - pa0x)) / 2
                Next ipart
                CalculaArea += area
            Next ipoin
        Catch ex As Exception
            ShowError("General.CalculaArea", Nothing, False)
        End Try

    End Function

    ''' <summary>
    ''' Compares per axis rather than by Euclidean distance, so the tolerance is a square. At 0.001,
    ''' differences of 0.0009 in both X and Y count as equal although the points are about 0.00127
    ''' apart.
    ''' </summary>
    Public Function PuntosIguales(ByVal Tolerancia As Double, ByRef p1 As Point, ByRef p2 As Point) As Boolean
        PuntosIguales = False
        If Abs(p1.X - p2.X) > Tolerancia Then Exit Function
        If Abs(p1.Y - p2.Y) > Tolerancia Then Exit Function
        PuntosIguales = True
    End Function

    ''' <summary>
    ''' Seeks a point inside Pol, trying cheaper candidates first. The area centroid and then the
    ''' extent centre are accepted when inside and more than 1 unit from the boundary. Next come
    ''' midpoints of a chord cut across the polygon, accepted at more than 0.2. Last is a point
    ''' inside the largest corner triangle of the largest part. A Nothing or partless polygon gives
    ''' (0,0). If the earlier tries fail, zero area, no positive-area part or any exception gives
    ''' Nothing. Yoffset shifts only the first three kinds of candidate.
    ''' </summary>
    Public Function GetCentroide(ByRef Pol As Polygon, Optional ByVal Yoffset As Double = 0) As Point
        'Devuelve un punto que seguro que está dentro del polígono
        Dim PartPol As Points
        Dim partPoint1 As Point
        Dim Line As Line
        Dim MaxX As Point
        Dim MinX As Point
        Dim MaxY As Point
        Dim MinY As Point
        Dim i As Integer
        Dim d As Double
        Dim IndexParteMasGrande As Integer
        Dim PuntoMasLejano As Points
        Dim PuntoCorte As Point
        Dim d1 As Double
        Dim dpoint As Double
        Dim MaxPartArea As Double
        Dim P01 As Point
        Dim P02 As Point
        Dim MiddlePoint As Point
        Dim Direccion As Point
        Dim Normal As Point
        Dim PolMasGrandeIN As Polygon
        Dim Collinea As Collection
        Dim LineaInicial As Line
        Dim dist As Double
        Dim PuntoMenor As Point
        Dim partMenor As Integer
        Dim SuperPart As Points
        Dim AreaSuperPart As Double
        Dim areaPart As Double
        Dim Part As Points

        Try

            If Pol Is Nothing Then
                GetCentroide = New Point
                GetCentroide.X = 0
                GetCentroide.Y = 0
                Exit Function
            End If

            If Pol.Parts.Count = 0 Then
                GetCentroide = New Point
                GetCentroide.X = 0
                GetCentroide.Y = 0
                Exit Function
            End If


            'Primera comprobación del calculo por la media (muchas veces el centro esta fuera
            'porque el polígono es muy irregular)
            LineaInicial = PoliAsLine(Pol)

            ' polyCentroid returns Nothing for degenerate input, and this candidate is then
            ' skipped.
            GetCentroide = polyCentroid(Pol)
            If Not GetCentroide Is Nothing Then
                GetCentroide.Y = GetCentroide.Y + Yoffset
                If Pol.IsPointIn(GetCentroide) Then
                    If GetCentroide.DistanceTo(LineaInicial) > 1 Then
                        Exit Function
                    End If
                End If

            End If

            GetCentroide = Pol.Extent.Center
            GetCentroide.Y = GetCentroide.Y + Yoffset
            If Pol.IsPointIn(GetCentroide) Then
                If GetCentroide.DistanceTo(LineaInicial) > 1 Then
                    Exit Function
                End If
            End If

            'Lo intentamos con dos puntos extremos del polígono
            'Primer cálculo 
            MinX = Pol.Parts.Item(0).Item(0)
            MaxX = MinX
            MaxY = MinX
            MinY = MinX

            For Each PartPol In Pol.Parts
                For Each partPoint1 In PartPol
                    If partPoint1.X < MinX.X Then
                        MinX = partPoint1
                    End If
                    If partPoint1.X > MaxX.X Then
                        MaxX = partPoint1
                    End If
                    If partPoint1.Y < MinY.Y Then
                        MinY = partPoint1
                    End If
                    If partPoint1.Y > MaxY.Y Then
                        MaxY = partPoint1
                    End If
                Next
            Next

            P01 = MinX
            P02 = MaxX
            d = P01.DistanceTo(P02)
            d1 = MaxY.DistanceTo(MinY)
            ' The longer of the two extreme spans becomes the axis. For example, X extremes 10
            ' apart and Y extremes 4 apart keep the X pair.
            If d1 > d Then
                P01 = MaxY
                P02 = MinY
                d = P01.DistanceTo(P02)
            End If

            ' A chord of length 2d is built through the axis midpoint, perpendicular to the axis,
            ' so it reaches beyond the polygon on both sides. Normal is Direccion turned 90°
            ' counterclockwise.
            If d > 0 Then
                MiddlePoint = PuntoMedio(P01, P02)

                Direccion = New Point
                Direccion.X = (P02.X - P01.X) / d
                Direccion.Y = (P02.Y - P01.Y) / d
                Normal = New Point
                Normal.Y = Direccion.X
                Normal.X = -Direccion.Y

                P01 = New Point
                P01.X = MiddlePoint.X - (Normal.X * d)
                P01.Y = MiddlePoint.Y - (Normal.Y * d)
                P02 = New Point
                P02.X = MiddlePoint.X + (Normal.X * d)
                P02.Y = MiddlePoint.Y + (Normal.Y * d)
                Line = New Line
                PartPol = New Points
                PartPol.Add(P01, "")
                PartPol.Add(P02, "")
                Line.Parts.Add(PartPol, "")
                Collinea = New Collection
                Collinea.Add(LineaInicial, "", "")
                ' LineasDiferencia receives the chord and the boundary with tolerances 0.1 and
                ' 0.0005. The midpoint of the first two vertices in the first part of each
                ' returned line is tried in turn.
                Collinea = LineasDiferencia(Line, Collinea, 0.1, 0.0005)
                For Each Line In Collinea
                    PartPol = Line.Parts.Item(0)
                    P01 = PartPol.Item(0)
                    P02 = PartPol.Item(1)
                    GetCentroide = PuntoMedio(P01, P02)
                    GetCentroide.Y = GetCentroide.Y + Yoffset
                    If Pol.IsPointIn(GetCentroide) Then
                        If GetCentroide.DistanceTo(LineaInicial) > 0.2 Then
                            Exit Function
                        End If
                    End If
                Next

            End If

            ' The corner search needs a non-zero area. Throwing sends control to the Catch, which
            ' returns Nothing.
            If Pol.Area = 0 Then
                Throw New Exception
            End If

            'Miramos si hay varias superficices
            If Pol.Parts.Count > 1 Then

                'Buscamos la más grande
                SuperPart = Nothing
                AreaSuperPart = 0
                partMenor = 0
                For i = 0 To Pol.Parts.Count - 1
                    Part = Pol.Parts.Item(i)
                    areaPart = PartArea(Part)
                    If areaPart > AreaSuperPart Then
                        AreaSuperPart = areaPart
                        SuperPart = Part
                        partMenor = i
                    End If
                Next

                ' Every part has area ≤ 0, so there is no outer ring to search.
                If AreaSuperPart = 0 Then
                    GetCentroide = Nothing
                    Exit Function
                End If

                'recojemos los anillos que forman los agujeros de la más grande
                LineaInicial = New Line

                ' Each other ring is copied, closed and gathered into LineaInicial, so a corner
                ' lying on a hole can be skipped in the search below.
                For i = 0 To Pol.Parts.Count - 1
                    If i <> partMenor Then
                        ' A copy of the ring is closed, so Pol itself is left as it was.
                        Part = New Points(Pol.Parts.Item(i))
                        Part.Add(Part.Item(0), "")
                        LineaInicial.Parts.Add(Part, "")
                    End If
                Next

            Else

                SuperPart = Pol.Parts.Item(0)
                LineaInicial = New Line

            End If

            d = 0

            PuntoMasLejano = Nothing
            PuntoCorte = Nothing

            ' Each triangle of three consecutive vertices i-1, i and i+1, closed back to i-1, is
            ' scored by PartArea. The largest positive one wins unless its apex i lies within 0.01
            ' of a hole ring. Only indices 1..Count-2 serve as apex, so the corner at vertex 0 is
            ' never tried.
            For i = 1 To SuperPart.Count - 2

                Part = New Points
                Part.Add(SuperPart.Item(i - 1), "")
                Part.Add(SuperPart.Item(i), "")
                Part.Add(SuperPart.Item(i + 1), "")
                Part.Add(SuperPart.Item(i - 1), "")
                MaxPartArea = PartArea(Part)
                If MaxPartArea > d Then
                    If LineaInicial.Parts.Count = 0 OrElse LineaInicial.DistanceTo(SuperPart.Item(i)) > 0.01 Then
                        d = MaxPartArea
                        IndexParteMasGrande = i
                        PuntoCorte = SuperPart.Item(i)
                        PuntoMasLejano = Part
                    End If
                End If
            Next

            ' No qualifying triangle was found, for example when every corner has non-positive
            ' area.
            If d = 0 Then Throw New Exception


            ' The winning triangle serves both as a polygon for the inside test and as a line for
            ' the on-edge test.
            PolMasGrandeIN = New Polygon
            PolMasGrandeIN.Parts.Add(PuntoMasLejano, "")
            Line = New Line
            Line.Parts.Add(PuntoMasLejano, "")


            PuntoMenor = Nothing
            dist = 10 ^ 20

            'Buscamos el punto más alejado
            For Each PartPol In Pol.Parts
                For Each partPoint1 In PartPol
                    If PolMasGrandeIN.IsPointIn(partPoint1) Then
                        'On vérifie qu'il n'est pas collée au bord.
                        If Line.DistanceTo(partPoint1) > 0 Then
                            dpoint = PuntoCorte.DistanceTo(partPoint1)
                            If dpoint > 0 Then

                                If dpoint < dist Then
                                    PuntoMenor = partPoint1
                                    dist = dpoint
                                End If
                            End If
                        End If
                    End If
                Next
            Next


            ' If no vertex intrudes, the midpoint of the side opposite the apex, between vertices
            ' i-1 and i+1, is used instead.
            If PuntoMenor Is Nothing Then
                P02 = PuntoMasLejano.Item(0)
                P01 = PuntoMasLejano.Item(2)
                PuntoMenor = PuntoMedio(P02, P01)
            End If

            ' The answer is halfway between the apex and that point, and it is returned in either
            ' branch of the inside test below.
            GetCentroide = PuntoMedio(PuntoCorte, PuntoMenor)

            If Pol.IsPointIn(GetCentroide) Then
                Exit Function
            End If


        Catch ex As Exception

            GetCentroide = Nothing
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Area centroid of all parts by the cross-product sum, with coordinates taken relative to the
    ''' extent centre to keep products small. area accumulates twice the signed area, so dividing by
    ''' 3*area is the usual division by 6A. For the square (0,0),(2,0),(2,2),(0,2), each edge gives
    ''' cross 2, area totals 8 and both sums are 0, so the result is (1,1). Rings close implicitly,
    ''' and a repeated closing vertex adds a zero-length edge that contributes nothing.
    ''' </summary>
    Public Function polyCentroid(ByRef Poligono As Polygon) As Point
        'msdn
        On Error GoTo L0
        Dim orgx As Double
        Dim orgy As Double
        Dim area As Double
        Dim cross As Double
        Dim xcentroid As Double
        Dim ycentroid As Double
        Dim vertexcount As Integer
        Dim v1index As Integer
        Dim v2index As Integer
        Dim onepart As Points
        Dim v1 As Point
        Dim v2 As Point

        orgx = Poligono.Extent.Center.X
        orgy = Poligono.Extent.Center.Y
        area = 0.0
        xcentroid = 0.0
        ycentroid = 0.0
        vertexcount = 0

        For Each onepart In Poligono.Parts
            For v1index = 0 To onepart.Count - 1
                If v1index = onepart.Count - 1 Then
                    v2index = 0
                Else
                    v2index = v1index + 1
                End If
                vertexcount = vertexcount + 1
                v1 = onepart.Item(v1index)
                v2 = onepart.Item(v2index)
                cross = (v1.X - orgx) * (v2.Y - orgy) - (v2.X - orgx) * (v1.Y - orgy)
                area = area + cross
                xcentroid = xcentroid + (v2.X - orgx + v1.X - orgx) * cross
                ycentroid = ycentroid + (v2.Y - orgy + v1.Y - orgy) * cross
            Next
        Next

        ' Fewer than 3 vertices in all, zero area or any error returns Nothing.
        If vertexcount < 3 Then Exit Function
        If area = 0 Then Exit Function

        polyCentroid = New Point
        polyCentroid.X = orgx + (xcentroid / (3 * area))
        polyCentroid.Y = orgy + (ycentroid / (3 * area))
        Exit Function

L0:
        Exit Function

    End Function

    Private Function PuntoMedio(ByRef p1 As Point, ByRef p2 As Point) As Point

        PuntoMedio = New Point
        PuntoMedio.X = (p1.X + p2.X) / 2
        PuntoMedio.Y = (p1.Y + p2.Y) / 2

    End Function

    ''' <summary>
    ''' Same trapezoid ring area as CalculaArea(Points), but with a base of twice the first Y. The
    ''' base cancels, so both give the same signed value, and a ring passed already closed only adds
    ''' a zero-width last edge.
    ''' </summary>
    Public Function PartArea(ByRef Part As Points) As Double

        If Part.Count < 1 Then Exit Function

        Dim i As Integer

        Dim p As Point
        Dim p1 As Point
        Dim yfirst2 As Double

        PartArea = 0
        yfirst2 = Part.Item(0).Y * 2
        For i = 0 To Part.Count - 1
            p = Part.Item(i)
            If i = Part.Count - 1 Then
                p1 = Part.Item(0)
            Else
                p1 = Part.Item(i + 1)
            End If
            PartArea += ((p1.Y + p.Y - yfirst2) * (p1.X - p.X)) / 2
        Next i


    End Function

    ''' <summary>
    ''' Decides whether two shapes coincide within Tolerancia. The types must pair up: Point with
    ''' Point, Rectangle with Rectangle, Polygon with Polygon, and anything else with Line. Extents
    ''' are compared side by side first, which settles points and rectangles. Polygons must also
    ''' have areas within 2 × Tolerancia × Shape2's extent diagonal. Both outlines then go through
    ''' the Tramificador, and every piece it returns must carry code 3. Any runtime error returns
    ''' False.
    ''' </summary>
    Public Function ShapesIguales(ByRef Shape1 As Object, ByRef Shape2 As Object, Optional ByVal Tolerancia As Double = 0.001, Optional ByVal precision As Double = 0.00005) As Boolean
        Dim Rect1 As Rectangle
        Dim Rect2 As Rectangle
        Dim tramifica1 As Tramificador.Tramifica
        Dim ValuesLine As Integer
        Dim ValuesTotal As Integer
        Dim CodTramo As Integer
        Dim Rcode As Integer
        Dim LineArray() As Integer
        Dim YS As Double()
        Dim XS As Double()
        Dim a1 As Double
        Dim a2 As Double

        On Error GoTo L0

        ShapesIguales = True

        If Shape1 Is Nothing Or Shape2 Is Nothing Then
            Return False
        End If
        If TypeOf Shape1 Is Point Then
            If Not TypeOf Shape2 Is Point Then
                Return False
            End If
            Rect1 = New Rectangle
            Rect1.Right = Shape1.X
            Rect1.Left = Shape1.X
            Rect1.Top = Shape1.Y
            Rect1.Bottom = Shape1.Y
        Else
            If TypeOf Shape1 Is Rectangle Then
                If Not TypeOf Shape2 Is Rectangle Then
                    Return False
                End If
                Rect1 = Shape1
            Else
                If TypeOf Shape1 Is Polygon Then
                    If Not TypeOf Shape2 Is Polygon Then Return False
                Else
                    If Not TypeOf Shape2 Is Line Then Return False
                End If
                Rect1 = Shape1.Extent

            End If
        End If

        If TypeOf Shape2 Is Point Then
            Rect2 = New Rectangle
            Rect2.Right = Shape2.X
            Rect2.Left = Shape2.X
            Rect2.Top = Shape2.Y
            Rect2.Bottom = Shape2.Y
        Else
            If TypeOf Shape2 Is Rectangle Then
                Rect2 = Shape2
            Else
                Rect2 = Shape2.Extent
            End If

        End If

        ' Each side of the two extents must agree within Tolerancia. At 0.001, bottoms of 10.0000
        ' and 10.0008 pass but 10.0000 and 10.002 fail.
        If Rect1.Bottom > Rect2.Bottom + Tolerancia Or Rect1.Bottom < Rect2.Bottom - Tolerancia Then Return False
        If Rect1.Top > Rect2.Top + Tolerancia Or Rect1.Top < Rect2.Top - Tolerancia Then Return False
        If Rect1.Left > Rect2.Left + Tolerancia Or Rect1.Left < Rect2.Left - Tolerancia Then Return False
        If Rect1.Right > Rect2.Right + Tolerancia Or Rect1.Right < Rect2.Right - Tolerancia Then Return False

        If TypeOf Shape1 Is Point Or TypeOf Shape1 Is Rectangle Then Return True

        'Si alguna de las dos shapes es un polígono 
        'mediremos la diferencia de áreas 
        'pq se dice q como mucho el area  puede variar Tolerancia*2*perimetrocuadrado


        If TypeOf Shape1 Is Polygon Then
            If TypeOf Shape2 Is Polygon Then
                a1 = Shape1.area
                a2 = Shape2.area
                ' Shape2's extent of 30 × 40 has diagonal 50, so at Tolerancia 0.001 the areas may
                ' differ by at most 0.1.
                If Abs(a1 - a2) > Sqrt(Shape2.extent.width * Shape2.extent.width + Shape2.extent.height * Shape2.extent.height) * 2 * Tolerancia Then Return False
            End If
        Else
            If TypeOf Shape1 Is Line Then
            End If
        End If


        ' The segmenter's origin is the rounded centre of Shape1's extent, and tolerances below
        ' precision are raised to it.
        tramifica1 = New Tramificador.Tramifica

        tramifica1.Precision = precision
        tramifica1.XOffset = Math.Round(Shape1.Extent.center.X)
        tramifica1.YOffset = Math.Round(Shape1.Extent.center.Y)
        If Tolerancia < tramifica1.Precision Then
            Tolerancia = tramifica1.Precision
        End If
        tramifica1.TolLineas = Tolerancia
        tramifica1.TolPuntos = Tolerancia
        tramifica1.TolRedondeo = 0
        ' Buffers start small, with 2 part entries and 101 coordinates each, and grow only when a
        ' read reports them too small.
        ReDim LineArray(1)
        ReDim XS(100)
        ReDim YS(100)
        LineArray(0) = 0

        'Cargamos 1º shape
        GeomShapeLib.PoliCreate2(Shape1, ValuesLine, ValuesTotal, LineArray, XS, YS)
        ' Shape1 is loaded under number 1 and Shape2 under number 2 before segmentation runs.
        Rcode = tramifica1.AddPoliLinea(1, ValuesLine, ValuesTotal, LineArray(0), XS(0), YS(0))


        'Cargamos la 2º shape
        GeomShapeLib.PoliCreate2(Shape2, ValuesLine, ValuesTotal, LineArray, XS, YS)
        Rcode = tramifica1.AddPoliLinea(2, ValuesLine, ValuesTotal, LineArray(0), XS(0), YS(0))

        'Ahora creamos polilíneas
        Rcode = tramifica1.EjecutaTramificacion()

        ' Pieces are read one at a time. Rcode 1 delivers a piece, trBufferInsuficiente reports in
        ' ValuesLine and ValuesTotal the sizes needed, and any other code ends the loop.
        Rcode = tramifica1.GetTramo(CodTramo, ValuesLine, ValuesTotal, LineArray(0), XS(0), YS(0))

        Do While Rcode = 1 Or Rcode = Tramificador.RetornosTramificador.trBufferInsuficiente

            If Rcode = Tramificador.RetornosTramificador.trBufferInsuficiente Then

                ' An array is enlarged only when the reported count exceeds its current upper
                ' bound, and then the same piece is requested again.
                If ValuesLine > UBound(LineArray, 0) Then ReDim LineArray(ValuesLine + 1)
                If ValuesTotal > UBound(XS, 0) Then ReDim XS(ValuesTotal + 1), YS(ValuesTotal + 1)
                Rcode = tramifica1.GetTramo(CodTramo, ValuesLine, ValuesTotal, LineArray(0), XS(0), YS(0))

            End If

            ' A single piece with a code other than 3 ends the test with False. If the loop ends
            ' without one, the True set at the start stands, including when no piece is returned.
            If CodTramo = 3 Then
                ShapesIguales = True
            Else
                ShapesIguales = False
                Exit Function
            End If

            Rcode = tramifica1.GetTramo(CodTramo, ValuesLine, ValuesTotal, LineArray(0), XS(0), YS(0))
        Loop

        Exit Function

L0:
        ShapesIguales = False
    End Function

    ''' <summary>
    ''' Runs the point-list DPFilt on each part with the same tolerance and collects the results in
    ''' a new polygon; any exception returns Nothing.
    ''' </summary>
    Public Function DPFilt(Pol As Polygon, Tol As Double) As Polygon
        'Algoritmo de reducción de puntos de Douglas-Peucker
        'Basado en el codigo encontrado en
        ' "computer graphics, a programming approach, steven harrington"
        'La comprobación del valor de la Tolerancia es correspondiente a "distancia al cuadrado", por tanto
        'si pasamos una tolerancia de 0.5 considerará 0.25 para la eliminación de puntos. ( SQRT )
        Dim Part As Points
        Dim Linea2 As Points
        Dim PolOut As Polygon


        Try
            PolOut = New Polygon

            For Each Part In Pol.Parts
                Linea2 = DPFilt(Part, Tol)
                PolOut.Parts.Add(Linea2, "")
            Next

            Return PolOut
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Douglas-Peucker thinning of one part: it keeps only vertices farther than Tolerancia from
    ''' the chord between kept neighbours. A closed part, whose first vertex equals its last
    ''' exactly, is first rotated to start at one end of its longest chord. The recursion runs on an
    ''' explicit index stack over 1-based copies of the coordinates. Kept points come back as new
    ''' Point objects in their original order.
    ''' </summary>
    Public Function DPFilt(ByRef Parte As Points, ByRef Tolerancia As Double) As Points

        Dim StackIn() As Integer
        Dim StackOut() As Integer
        Dim stkTop As Integer
        Dim Ancho As Integer
        Dim Largo As Integer
        Dim ValuesTotalOUT As Integer
        Dim XIN() As Double
        Dim ValuesTotal As Integer
        Dim YIN() As Double
        Dim A As Double = Tolerancia * Tolerancia
        Dim ConvexPart As Points
        Dim ValuesTotalPUNTO As Integer
        Dim p As Point
        Dim const1 As Integer
        Dim DSTANCIA As Double
        Dim CodTramo As String
        Dim index As Integer
        Dim ID1 As Integer
        Dim ID2 As Integer
        Dim MAXDISTANCIA As Integer
        Dim DP As Points


        If Parte.Item(0).DistanceTo(Parte.Item(Parte.Count - 1)) = 0 Then

            Dim longone As New Point
            Dim P1 As Point
            Dim P2 As Point
            Dim longseg As Double
            Dim MAXTRAMA As Double = 0
            Dim DX As Double
            Dim DY As Double
            Dim k1 As Integer
            Dim k2 As Integer

            'Buscamos la trama más larga de la poli cerrada
            For k1 = 0 To Parte.Count - 2
                P1 = Parte.Item(k1)
                For k2 = k1 + 1 To Parte.Count - 1
                    P2 = Parte.Item(k2)
                    DX = P2.X - P1.X
                    DY = P2.Y - P1.Y
                    longseg = DX * DX + DY * DY
                    If longseg > MAXTRAMA Then
                        MAXTRAMA = longseg
                        ID1 = k1
                        ID2 = k2
                    End If
                Next
            Next

            If ID2 < ID1 Then ID1 = ID2

            'Nos creamos un array a partir del ID1
            'Y lo cerramos 
            'No dzjemos el elemento repetido
            If ID1 = 0 Then
                ConvexPart = Parte
            Else

                ConvexPart = New Points
                For k1 = ID1 To Parte.Count - 1
                    longone = Parte.Item(k1)
                    ConvexPart.Add(longone, "")
                Next

                For k1 = 1 To ID1
                    longone = Parte.Item(k1)
                    ConvexPart.Add(longone, "")
                Next
            End If
        Else
            ConvexPart = Parte
        End If

        'Ahora estamos listo para ejecutar el algoritmo DP

        REM ****************************************************************************
        REM PARAMETROS  
        REM     XIN: ARRAY DE CORDENADAS X 
        REM     YIN: ARRAY DE CORDENADAS Y
        REM     NPTS: NUMERO DE PUNTOS EN EL POLIGONO DEFINIDOS POR XIN Y YIN
        REM     NPTS DEBE SER AL MENOS 3 PUNTOS 
        REM     TOL: TOLERADCIA EN METROS
        REM 
        REM CONSTANTES SIMBOLICAS 
        REM NPTS1: NUMERO DE PUNTOS SEPARADOS POR DOUGLAS PEUCKER 
        REM LINETOL: TOLERANCIA EN UNIDADES DEL MUNDO  
        REM IX(I),IX(I): ARRAY DE INDICES DE LOS PUNTOS SEPARADOS POR DOUGLAS-PEUCKER
        REM PN(I): ARRAY DE INDICES 
        REM     PN(1) EL INDICE DEL EXTREMO INICIAL DEL SEGMENTO.
        REM     PN(2) EL INDICE DEL EXTREMO FIN DEL SEGMENTO
        REM     PN(3) EL INDICE DEL PUNTO QUE DEBE SER COMPARADO CON EL SEGMENOT DE LINEA
        REM          FORMADO POR  SX(1) SY(1) Y SX(2) SY(2) 
        REM *************************************************************
        REM 
        REM COMENTARIOS TIENE QUE SER PERPENDICULAR A UN SEGMENTO DE LINEAS HECHOS
        REM CON LOS PUNTOS ENTRE LOS INDICES ANCHOR Y FLOATR LUEGO LOS INDICES
        REM QUE DEVFINEN EL SEGMENTO DE LINEAS ES CONSIDERADO IGUAL A ANCHOR Y ESOS
        REM INDICES LLAMAD PN(1) Y PN(2) TAMBIEN EL PUNTO EN PARAMETRO 2 ES COMPARADO
        REM CON EL SEGMENTO DE LINEAS DEFINIDO POR LOS PUNTOS
        REM  (XIN(PN(1)),YIN(PN(1))) y (XIN(PN(2)),YIN(PN(2)))

        ValuesTotal = ConvexPart.Count
        ' With fewer than 3 points nothing lies between the ends to drop, so the part is returned
        ' as given.
        If ValuesTotal < 3 Then
            Return ConvexPart
        End If
        ' The stacks hold 1-based vertex indices with room for 2n+1 entries. XIN and YIN are
        ' filled from index 1, so index 0 is unused.
        ReDim StackIn(2 * ValuesTotal + 1)
        ReDim StackOut(2 * ValuesTotal + 1)
        ReDim XIN(ValuesTotal)
        ReDim YIN(ValuesTotal)

        For ValuesTotalPUNTO = 1 To ValuesTotal
            p = ConvexPart.Item(ValuesTotalPUNTO - 1)
            XIN(ValuesTotalPUNTO) = p.X
            YIN(ValuesTotalPUNTO) = p.Y
        Next

        ' const1 counts kept vertices in StackOut, which starts with vertex 1. Ancho is the anchor
        ' (the last kept index) and Largo the floater (the end of the span under test).
        const1 = 1
        Ancho = 1
        Largo = ValuesTotal
        DSTANCIA = 0
        MAXDISTANCIA = ValuesTotal
        StackOut(const1) = 1
        Call STKINT(StackIn, stkTop)
        ' The last vertex is pushed as the first floater.
        Call PUSH(StackIn, stkTop, Largo)
        'llamada para evitar el caso en que el problema se cierre 
        If XIN(1) = XIN(ValuesTotal) And _
        YIN(1) = YIN(ValuesTotal) Then
            ' For a closed ring the span from vertex 1 to the last vertex is degenerate. The
            ' vertex farthest from vertex 1 is therefore pushed as a nearer floater, and the ring
            ' is split there first.
            Call MAXDST(XIN, YIN, ValuesTotal, MAXDISTANCIA)
            Largo = MAXDISTANCIA
            Call PUSH(StackIn, stkTop, Largo)
        End If

D120:
        ' DSTCHK tests the span Ancho..Largo. MAXDISTANCIA receives the index of the intermediate
        ' vertex farthest from the chord and DSTANCIA its squared distance.
        Call DSTCHK(XIN, YIN, ValuesTotal, Ancho, _
            Largo, MAXDISTANCIA, DSTANCIA)
        ' A vertex at or beyond the squared tolerance splits the span: it becomes the new floater
        ' and is pushed. Control returns to D120 while at least one vertex lies between anchor and
        ' floater.
        If DSTANCIA >= A Then
            Largo = MAXDISTANCIA
            Call PUSH(StackIn, stkTop, Largo)

D125:
            If (Largo - Ancho) > 1 Then
                GoTo D120
            End If

            ' An adjacent pair needs no test, so the floater is popped, kept and made the anchor.
            ' An empty stack means the part is finished; otherwise the next stacked index becomes
            ' the floater.
            Call POP(StackIn, stkTop, Ancho)
            const1 = const1 + 1
            StackOut(const1) = Ancho
            CodTramo = ""
            Call SEMPTY(StackIn, stkTop, CodTramo)
            If CodTramo = "Y" Then
                GoTo D140
            End If
            Call Top(StackIn, stkTop, Largo)
            GoTo D125
        End If

        ' All intermediate vertices lie within tolerance and are dropped; the floater is popped,
        ' kept and made the anchor. For example, (0,0),(1,0.1),(2,0) at Tolerancia 0.5 has vertex
        ' 2 at squared distance 0.01, below 0.25, so only vertices 1 and 3 survive.
        Call POP(StackIn, stkTop, Ancho)
        const1 = const1 + 1
        StackOut(const1) = Ancho
        CodTramo = ""
        Call SEMPTY(StackIn, stkTop, CodTramo)
        If CodTramo = "Y" Then
            GoTo D140
        End If
        Call Top(StackIn, stkTop, Largo)
        GoTo D120

D140:
        'interpretation of result
        ' interpretacion del resultado
        ' iniciamos arreglavector
        DP = New Points
        ' StackOut holds kept indices in increasing order, so the output follows the input order.
        For index = 1 To const1
            p = New Point
            p.X = XIN(StackOut(index))
            p.Y = YIN(StackOut(index))
            DP.Add(p, "")
        Next
        'devolvemos los resultados
        ValuesTotalOUT = const1
        StackIn = Nothing
        StackOut = Nothing
        Return DP


    End Function

    ''' <summary>
    ''' Empties the stack by setting its top to 0 and clearing entries 1..UBound; entry 0 is never
    ''' used.
    ''' </summary>
    Private Sub STKINT(ByRef STAK() As Integer, ByRef STKTOP As Integer)
        Dim ACC As Integer

        STKTOP = 0
        For ACC = 1 To UBound(STAK, 0)
            STAK(ACC) = 0
        Next ACC
    End Sub
    ''' <summary>
    ''' Returns in Index the vertex among 2..NPTS-1 farthest, by squared distance, from vertex 1,
    ''' taking the first maximum on ties. If no vertex lies farther than 0, Index keeps its incoming
    ''' value.
    ''' </summary>
    Private Sub MAXDST(ByRef X() As Double, ByRef Y() As Double, ByRef NPTS As Integer, ByRef Index As Integer)
        Dim ACC As Integer
        Dim d As Double
        Dim MAXDIST As Double

        MAXDIST = 0
        For ACC = 2 To NPTS - 1
            'distancia al cuadrado
            d = (X(1) - X(ACC)) ^ 2 + (Y(1) - Y(ACC)) ^ 2
            If d > MAXDIST Then
                MAXDIST = d
                Index = ACC
            End If
        Next ACC

    End Sub

    ''' <summary>
    ''' Reads the top entry without removing it. On an empty stack it prints a message and leaves
    ''' ELEM unchanged.
    ''' </summary>
    Private Sub Top(ByRef STAK() As Integer, ByRef STKTOP As Integer, ByRef ELEM As Integer)

        If STKTOP < 1 Then
            Console.WriteLine(" **** ERROR INTERNO - PILA UNDERFLOW")
            Exit Sub
        End If

        ELEM = STAK(STKTOP)
    End Sub

    ''' <summary>
    ''' Places ELEM above the top. When the top is already at UBound it prints a message and the
    ''' element is not stored.
    ''' </summary>
    Private Sub PUSH(ByRef STAK() As Integer, ByRef STKTOP As Integer, ByRef ELEM As Integer)
        'aNADA UN ELEMENTO EN LA PILA 

        If STKTOP >= UBound(STAK, 0) Then
            Console.WriteLine("******OVERFLOW POR PROBLEMAS INTERNOS ")
            Exit Sub
        End If


        STKTOP = STKTOP + 1
        STAK(STKTOP) = ELEM
    End Sub
    ''' <summary>
    ''' Scans the vertices strictly between ANCHOR and FLOATR for the greatest squared distance to
    ''' the line through those two; Index receives its position and SQDIST the value. Ties pick the
    ''' later vertex because of &gt;=. Adjacent indices give SQDIST 0 and leave Index unchanged.
    ''' </summary>
    Private Sub DSTCHK(ByVal X() As Double, ByVal y() As Double,
 ByVal NPTS As Integer, ByVal ANCHOR As Integer,
   ByVal FLOATR As Integer, ByRef Index As Integer,
   ByRef SQDIST As Double)
        Dim ACC As Double
        Dim PN(3) As Integer
        Dim MAXDIST As Double

        If FLOATR - ANCHOR <= 1 Then
            SQDIST = 0
            Exit Sub
        End If

        MAXDIST = 0
        PN(2) = ANCHOR
        PN(3) = FLOATR

        For ACC = ANCHOR + 1 To FLOATR - 1
            PN(1) = ACC
            SQDIST = DISTSQ(X, y, NPTS, PN)

            If SQDIST >= MAXDIST Then
                MAXDIST = SQDIST
                Index = ACC
            End If
        Next

        SQDIST = MAXDIST
    End Sub

    ''' <summary>
    ''' Squared distance from vertex PN(1) to the infinite line through PN(2) and PN(3), or to PN(2)
    ''' itself when those two coincide. Horizontal and vertical lines take shortcuts; otherwise the
    ''' line is written CY·x + CX·y = MP and the squared residual is divided by CY²+CX². For line
    ''' (0,0)-(2,2) and point (2,0): CY=-2, CX=2, MP=0, NM=16, DN=8, result 2.
    ''' </summary>
    Private Function DISTSQ(ByVal X() As Double, ByVal y() As Double,
 ByVal NPTS As Integer, ByVal PN() As Integer) As Double

        Dim X1 As Double
        Dim Y1 As Double
        Dim X2 As Double
        Dim Y2 As Double
        Dim X21 As Double
        Dim Y21 As Double
        Dim CX As Double
        Dim CY As Double
        Dim MP As Double
        Dim DN As Double
        Dim NM As Double


        X1 = X(PN(1))
        Y1 = y(PN(1))
        X2 = X(PN(2))
        Y2 = y(PN(2))
        X21 = X(PN(3))
        Y21 = y(PN(3))

        If X2 = X21 And Y2 = Y21 Then
            DISTSQ = (X1 - X2) ^ 2 + (Y1 - Y2) ^ 2
            Exit Function
        End If
        'HORIZONTAL LINE

        If Y2 = Y21 Then
            MP = (Y1 - Y2) ^ 2
            Return MP

        End If

        'VERTICAL LINE

        If X2 = X21 Then
            MP = (X1 - X2) ^ 2
            Return MP
        End If

        CY = Y2 - Y21
        CX = X21 - X2
        MP = X21 * Y2 - X2 * Y21
        NM = (CY * X1 + CX * Y1 - MP) ^ 2
        DN = CY ^ 2 + CX ^ 2
        Return NM / DN

    End Function

    ''' <summary>
    ''' Removes and returns the top entry. On an empty stack it prints a message and leaves both
    ''' ELEM and the top unchanged.
    ''' </summary>
    Private Sub POP(ByRef STAK() As Integer, ByRef STKTOP As Integer, _
    ByRef ELEM As Integer)
        If STKTOP < 1 Then
            Console.WriteLine(" **** PROBLEMAS INTERNOS  - LA PILA SE HA DESBLOQUEADO ")
            Exit Sub
        End If

        ELEM = STAK(STKTOP)
        STKTOP = STKTOP - 1
    End Sub
    ''' <summary>
    ''' Sets EMP to "Y" when the stack holds nothing and to "N" otherwise.
    ''' </summary>
    Private Sub SEMPTY(ByRef STAK() As Integer, ByRef STKTOP As Integer, _
     ByRef EMP As String)

        EMP = "N"
        If STKTOP > 0 Then
            Exit Sub
        End If

        EMP = "Y"
    End Sub

    ''' <summary>
    ''' Rebuilds a polygon, or the polygon traced by a line, through the Tramificador segmenter and
    ''' returns one of the polygons it builds. For a polygon input, only candidates whose interior
    ''' point lies inside the input count, and the largest area wins if several do. The input itself
    ''' is returned when it is too large for the precision, when no candidate qualifies, or on an
    ''' exception. A segmentation or polygon-building error returns Nothing, shown in a message box
    ''' even when Silent is set.
    ''' </summary>
    Public Function ArreglaPoligono(ByVal Poligono As Object, _
                                    Optional ByVal Tolerancia As Double = 0.0099, _
                                    Optional ByVal precision As Double = 0.00005, Optional Silent As Boolean = False) As Polygon

        Dim factor As Integer
        Dim Minimo As Double
        Dim tramifica1 As Tramificador.Tramifica

        Dim ValuesLine As Integer
        Dim ValuesTotal As Integer
        Dim Rcode As Integer
        Dim LineArray() As Integer
        Dim YS As Double()
        Dim XS As Double()
        Dim popshape As Polygon
        Dim centro As Point

        Try

            tramifica1 = New Tramificador.Tramifica

            tramifica1.Precision = precision
            tramifica1.XOffset = Math.Round(Poligono.Extent.Center.X)
            tramifica1.YOffset = Math.Round(Poligono.Extent.Center.Y)

            ' The extent limit is 2 × precision × factor. With the default precision 0.00005 it is
            ' 200000, so a height or width above that returns the input unchanged.
            factor = 2000000000
            Minimo = 2 * precision * factor

            If Poligono.extent.height > Minimo Or Poligono.extent.width > Minimo Then
                If Not Silent Then MessageBox.Show("El tamaño del polígono es demasiado grande para la precisión indicada")
                Return Poligono
            End If


            tramifica1.TolLineas = Tolerancia
            tramifica1.TolPuntos = Tolerancia

            tramifica1.TolRedondeo = 0
            tramifica1.PrimeraLineaRigida = 0 'no discrimina ningún punto.


            ReDim LineArray(1)
            ReDim XS(100)
            ReDim YS(100)
            LineArray(0) = 0
            popshape = Nothing

            'Ahora creamos polilíneas

            GeomShapeLib.PoliCreate2(Poligono, ValuesLine, ValuesTotal, LineArray, XS, YS)
            Rcode = tramifica1.AddPoliLinea(1, ValuesLine, ValuesTotal, LineArray(0), XS(0), YS(0))
            Rcode = tramifica1.EjecutaTramificacion()

            ' Returning here leaves the function's value at Nothing rather than the input.
            If Rcode <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede arreglar polígono")
                Exit Function
            End If

            'CODIGO = 10 construye polígonos a partir de todas las tramas capadas 
            'CODIGO = 11 ... agregando todas las aristas tramificadas 
            'CODIGO = 12 ... seleccionando la trama capada de Mayor area 
            'CODIGO = 13 ... eliminando los nudos duplicados de las tramas capadas

            Rcode = tramifica1.ConstruyePoligonos(1)
            If Rcode <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Exit Function
            End If

            ' Each GetPoligono call is given the current buffer capacities through ValuesLine and
            ' ValuesTotal. On trBufferInsuficiente the arrays grow to the reported sizes and the
            ' same polygon is requested again. The loop stops on the first code other than 1.
            Do While Rcode = 1
                ValuesLine = UBound(LineArray, 0)
                ValuesTotal = UBound(XS, 0)
                Rcode = tramifica1.GetPoligono(ValuesLine, ValuesTotal, LineArray(0), XS(0), YS(0))
                If Rcode = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If ValuesLine > UBound(LineArray, 0) Then ReDim LineArray(ValuesLine + 1)
                    If ValuesTotal > UBound(XS, 0) Then ReDim XS(ValuesTotal + 1), YS(ValuesTotal + 1)
                    Rcode = tramifica1.GetPoligono(ValuesLine, ValuesTotal, LineArray(0), XS(0), YS(0))
                End If
                If Rcode = 1 Then

                    Dim psha As Polygon = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, ValuesLine, ValuesTotal, LineArray, XS, YS)

                    ' Reversing every part flips the sign of the area, so each candidate is made
                    ' to have positive Area.
                    If psha.Area < 0 Then
                        For Each P As Points In psha.Parts
                            P.Reverse()
                        Next
                    End If


                    ' A line input has no inside to test against, so the first polygon built is
                    ' returned.
                    If TypeOf (Poligono) Is Line Then
                        Return psha
                    End If

                    ' GetCentroide gives a point inside the candidate, and testing it against the
                    ' input keeps only candidates lying within the original outline.
                    centro = GetCentroide(psha, 0)
                    If Poligono.IsPointIn(centro) Then
                        If popshape Is Nothing Then
                            popshape = psha
                        Else
                            If Not Silent Then MessageBox.Show("ERROR: al arreglar un polígono salen dos!!. No obstante se continúa...")

                            If popshape.Area < psha.Area Then
                                popshape = psha
                            End If
                        End If
                    End If

                End If
            Loop

            ' No candidate qualified, so the input is returned as it came.
            If popshape Is Nothing Then
                If Not Silent Then MessageBox.Show("ArreglaPoligono es nothing")
                popshape = Poligono
            End If


        Catch ex As Exception
            popshape = Poligono
        End Try
        Return popshape

    End Function

    ''' <summary>
    ''' Each part is split at the first place one of its segments crosses a-b. The crossing is
    ''' ignored when it lies within Tolerancia of the part's first vertex on the first segment, or
    ''' of its last vertex on the last segment, so touching an end makes no empty piece. The For
    ''' bound is evaluated once, so parts appended here are not scanned. Together with the Exit For,
    ''' this means each original part is cut at most once per call.
    ''' </summary>
    Public Function TroceaLineaConSegmento(ByVal a As Point, ByVal b As Point, ByRef shape As Line, Optional ByVal Tolerancia As Double = 0.00001) As Boolean
        'Trocea las shapes con un segmento creado por dos puntos
        'devuelve true si ha habido corte
        On Error GoTo L0

        Dim Points As Points
        Dim Partes As Points
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim Cant As Integer
        Dim Corte As Point

        TroceaLineaConSegmento = False

        If a Is Nothing Or b Is Nothing Then Exit Function


        For i = 0 To shape.Parts.Count - 1
            Points = shape.Parts.Item(i)
            For j = 0 To Points.Count - 2
                ' A fresh Point is passed each time so that GetCorte has an object to write the
                ' crossing into.
                Corte = New Point
                If GetCorte(a, b, Points.Item(j), Points.Item(j + 1), Corte) Then
                    Dim PUNTO As New Point
                    Console.WriteLine("Hay corte en punto " & Corte.X & "," & Corte.Y)

                    'El corte debe errar suficiente de los extremos
                    If (j = 0 And Corte.DistanceTo(Points.Item(0)) < Tolerancia) Or _
                        (j = Points.Count - 2 And Corte.DistanceTo(Points.Item(j + 1)) < Tolerancia) Then GoTo Seguir

                    TroceaLineaConSegmento = True

                    ' For example, part (0,0),(10,0),(20,0) cut at (5,0) on segment j=0 gives a
                    ' new part (5,0),(10,0),(20,0), and the original becomes (0,0),(5,0).
                    Partes = New Points
                    Partes.Add(Corte, "")

                    For k = j + 1 To Points.Count - 1
                        Partes.Add(Points.Item(k), "")
                    Next

                    'Segundo parte desde j+1 hasta el cierre
                    shape.Parts.Add(Partes, "")

                    ' Vertex j+1 becomes the crossing, and the loop calls Remove at index j+2 once
                    ' for each vertex after it, Count-j-2 times in all.
                    Points.Set(j + 1, Corte)
                    Cant = Points.Count - 1
                    For k = j + 2 To Cant
                        Points.Remove(j + 2)
                    Next
                    Exit For
                End If
Seguir:
            Next
        Next
        Exit Function
L0:
        ShowError("TroceaLineaConSegmento ()", Nothing, False)

    End Function

    ''' <summary>
    ''' Tests whether segments a-b and C-d intersect, ends included, and writes the point into
    ''' PuntoCorte when one is supplied. Bounding boxes reject distant pairs, and a zero denominator
    ''' (parallel or collinear segments) gives False. u and V are the crossing's fractions along a-b
    ''' and C-d, and both must lie in 0..1. For a=(0,0), b=(2,2), C=(0,2), d=(2,0): Denominador is
    ''' -8, u = V = 0.5, and the point is (1,1).
    ''' </summary>
    Public Function GetCorte(ByVal a As Point, ByVal b As Point, ByVal C As Point, ByVal d As Point, Optional ByRef PuntoCorte As Point = Nothing) As Boolean

        Dim u As Double
        Dim V As Double
        Dim Denominador As Double

        GetCorte = False

        If aMin(a.X, b.X) > aMax(C.X, d.X) Then Exit Function
        If aMax(a.X, b.X) < aMin(C.X, d.X) Then Exit Function
        If aMin(a.Y, b.Y) > aMax(C.Y, d.Y) Then Exit Function
        If aMax(a.Y, b.Y) < aMin(C.Y, d.Y) Then Exit Function

        Denominador = (d.X - C.X) * (a.Y - b.Y) - (a.X - b.X) * (d.Y - C.Y)
        If Denominador = 0 Then Exit Function

        u = (d.X - C.X) * (a.Y - C.Y) - (d.Y - C.Y) * (a.X - C.X)
        u = u / Denominador
        If u < 0 Or u > 1 Then Exit Function

        V = (a.X - C.X) * (a.Y - b.Y) - (a.Y - C.Y) * (a.X - b.X)
        V = V / Denominador
        If V < 0 Or V > 1 Then Exit Function

        GetCorte = True

        If Not PuntoCorte Is Nothing Then
            PuntoCorte.X = a.X + u * (b.X - a.X)
            PuntoCorte.Y = a.Y + u * (b.Y - a.Y)
        End If

    End Function

    ''' <summary>
    ''' Drops runs of vertices lying within Tolerancia, per axis, of the last kept vertex, handling
    ''' polygons, lines and point lists. Polygon parts are closed if needed and dropped when fewer
    ''' than 3 points remain; line parts are kept whatever their size. Any other type returns
    ''' Nothing, and an error returns whatever had been built.
    ''' </summary>
    Public Function EliminaPuntosDuplicados(ByVal Parte As Object, ByVal Tolerancia As Double) As Object

        Dim Part As Points
        Dim Part2 As Points


        On Error GoTo L0

        If TypeOf Parte Is Polygon Then

            EliminaPuntosDuplicados = New Polygon

            For Each Part In Parte.Parts
                ' A part whose ends lie more than 1e-6 apart is closed by appending its first
                ' vertex before cleaning.
                If Part.Item(Part.Count - 1).DistanceTo(Part.Item(0)) > 0.000001 Then Part.Add(Part.Item(0), "")
                Part2 = EliminaPuntosDuplicados(Part, Tolerancia)
                ' A part whose cleaning yields Nothing is kept as it was.
                If Part2 Is Nothing Then Part2 = Part
                If Part2.Count < 3 Then GoTo Seguir
                EliminaPuntosDuplicados.Parts.Add(Part2)
Seguir:
            Next
            Exit Function

        End If

        If TypeOf Parte Is Line Then

            EliminaPuntosDuplicados = New Line

            For Each Part In Parte.Parts
                Part2 = EliminaPuntosDuplicados(Part, Tolerancia)
                If Part2 Is Nothing Then Part2 = Part
                EliminaPuntosDuplicados.Parts.Add(Part2)
            Next
            Exit Function
        End If
        If TypeOf Parte Is Points Then

            EliminaPuntosDuplicados = New Points
            Dim a As Integer
            Dim p As Integer
            Dim Ultimo As Integer
            Dim Separado As Boolean

            ' a is the last kept vertex. The inner loop advances p until vertex p-1 differs from
            ' vertex a by more than Tolerancia on either axis, and that vertex becomes the next a.
            ' The first and last vertices are always kept, and a list of one vertex or none comes
            ' back empty. At tolerance 0.01, (0,0),(0.001,0),(5,0),(10,0) gives
            ' (0,0),(5,0),(10,0).
            a = 0
            Ultimo = Parte.Count - 1
            Do While a < Ultimo
                EliminaPuntosDuplicados.Add(Parte.Item(a))
                p = a + 1
                Separado = False
                Do While p < Ultimo
                    p = p + 1
                    If Math.Abs(Parte.Item(p - 1).X - Parte.Item(a).X) > Tolerancia Or _
                       Math.Abs(Parte.Item(p - 1).Y - Parte.Item(a).Y) > Tolerancia Then
                        Separado = True
                        Exit Do
                    End If
                Loop

                ' Once p reaches the last index the walk ends. The vertex before it is added only
                ' if it stood apart from a, and the last vertex is always added.
                If p = Ultimo Then
                    If Separado Then
                        EliminaPuntosDuplicados.Add(Parte.Item(p - 1))
                    End If
                    EliminaPuntosDuplicados.Add(Parte.Item(p))
                    Exit Function
                End If

                a = p - 1
            Loop

        End If
L0:
    End Function
    ''' <summary>
    ''' Fills Factores(1..3) with shape factors of a single-part polygon with at least 3 vertices,
    ''' or zeros otherwise. The factors are: (1) the total width across the longest vertex-to-vertex
    ''' chord over that chord's length; (2) chord length over perimeter; (3) 12.566370616 × area /
    ''' perimeter². Factores is written in place, since a ByVal array still shares its elements with
    ''' the caller. For the unit square, chord √2 and width √2 give (1)=1, (2)≈0.354 and (3)≈0.785.
    ''' </summary>
    Public Sub CalculaFactoresForma(ByVal shape As Object, ByVal Factores() As Double)
        'factores de forma 

        On Error GoTo L0

        Dim P1 As Point
        Dim P2 As Point
        Dim onepoint As Point
        Dim i As Integer
        Dim j As Integer
        Dim a As Double
        Dim b As Double
        Dim distmaxQ As Double
        Dim distmax As Double
        Dim SWD As Double
        Dim A1 As Double
        Dim A2 As Double
        Dim area2 As Double
        Dim ALADOIZQ As Double
        Dim ALADODER As Double
        Dim cf4d As Double
        Dim Part As Points
        Dim TotalPoints As Integer
        Dim cf2d As Double
        Dim cf3i As Double
        Dim perimetro As Double


        Factores(1) = 0
        Factores(2) = 0
        Factores(3) = 0

        If shape Is Nothing Then Exit Sub
        If Not TypeOf shape Is Polygon Then Exit Sub
        If shape.Parts.Count <> 1 Then Exit Sub
        Part = shape.Parts(0)
        TotalPoints = Part.Count
        If TotalPoints < 3 Then Exit Sub

        distmaxQ = 0
        '1.- factor de alargamiento
        For i = 0 To TotalPoints - 2
            a = Part.Item(i).X
            b = Part.Item(i).Y
            For j = i + 1 To TotalPoints - 1
                A1 = Part.Item(j).X - a
                A2 = Part.Item(j).Y - b
                SWD = A1 * A1 + A2 * A2
                If SWD > distmaxQ Then distmaxQ = SWD : P1 = Part.Item(i) : P2 = Part.Item(j)
            Next j
        Next

        distmax = Math.Sqrt(distmaxQ)

        A1 = P2.X - P1.X
        A2 = P2.Y - P1.Y


        ALADOIZQ = 0
        ALADODER = 0

        For Each onepoint In Part

            ' area2 is the cross product of the chord with the vector to the vertex, that is, the
            ' perpendicular distance times the chord length. Dividing the side maxima by distmax
            ' below turns them into distances. Negative values go to ALADOIZQ and the rest to
            ' ALADODER.
            area2 = (A1 * (onepoint.Y - P1.Y)) - (A2 * (onepoint.X - P1.X))

            If area2 < 0 Then

                area2 = -area2
                If area2 > ALADOIZQ Then ALADOIZQ = area2
            Else

                If area2 > ALADODER Then ALADODER = area2

            End If

        Next

        ALADOIZQ = ALADOIZQ / distmax
        ALADODER = ALADODER / distmax

        cf3i = (ALADOIZQ + ALADODER) / distmax

        ' Errors anywhere, including a zero chord or perimeter, are reported through ShowError and
        ' leave the zeros set at entry.
        perimetro = shape.Perimeter

        '2.- factor de rugosidad
        cf2d = distmax / perimetro

        '3.-factor de compacidad
        cf4d = (12.566370616 * shape.area) / (perimetro * perimetro)

        Factores(1) = cf3i
        Factores(2) = cf2d
        Factores(3) = cf4d

        Exit Sub
L0:
        ShowError("Error calculando factores de forma", Nothing, False)
    End Sub


    ''' <summary>
    ''' Approximates the Euclidean length of (dX, dY) without a square root, as |dX|+|dY| minus
    ''' 0.6666666 times the smaller of the two. For (3,4) this gives 7-2 = 5, exactly right; for
    ''' (1,1) it gives about 1.333 against √2 ≈ 1.414.
    ''' </summary>
    Public Function DistanciaRapida(ByVal dX As Double, ByVal dY As Double) As Double
        'Distance using aproximation http://www.itl.nist.gov/div897/sqg/dads/HTML/octileDistance.html

        Dim st As Double

        dX = Math.Abs(dX)
        dY = Math.Abs(dY)
        If dX < dY Then
            st = dX
        Else
            st = dY
        End If
        DistanciaRapida = dX + dY - 0.6666666 * st

    End Function

    ''' <summary>
    ''' True when both lines have the same number of parts and each part of Linea1 equals some part
    ''' of Linea2 by PartesIguales, in any part order. One part of Linea2 may serve as the match for
    ''' more than one part of Linea1. The Boolean is returned boxed as an Object.
    ''' </summary>
    Public Function LineasIguales(ByVal Tolerancia As Double, ByVal Linea1 As Line, ByVal Linea2 As Line) As Object
        'devuelve true si las dos lineas tienen el mismo orden de puntos 
        'No chequea sentido
        'Ojo por cada parte....en cualquier posición

        LineasIguales = False
        Dim P1 As Points
        Dim P2 As Points

        If Linea1.Parts.Count <> Linea2.Parts.Count Then Exit Function
        Dim EncontradoP As Boolean
        For Each P1 In Linea1.Parts
            EncontradoP = False
            'buscamos la parte misma parte
            For Each P2 In Linea2.Parts
                If PartesIguales(Tolerancia, P1, P2) = True Then
                    EncontradoP = True
                    Exit For
                End If
            Next
            If EncontradoP = False Then Exit Function
        Next
        LineasIguales = True

    End Function
    ''' <summary>
    ''' Matching reads Parte2 forwards when the first vertices agree, or backwards when Parte1's
    ''' first vertex matches Parte2's last. If the first vertices agree, only the forward reading is
    ''' tried. For example, (0,0),(1,0),(2,0) equals (2,0),(1,0),(0,0) through the backward reading.
    ''' </summary>
    Public Function PartesIguales(ByVal Tolerancia As Double, ByVal Parte1 As Points, ByVal Parte2 As Points) As Boolean
        'devuelve true si las dos lineas tienen el mismo orden de puntos y en el mismo sentido

        PartesIguales = False

        If Parte1.Count <> Parte2.Count Then Exit Function

        Dim B As Boolean
        Dim Desde As Integer
        Dim ValuesTotal As Integer
        Dim j As Integer
        Dim i As Integer
        Dim Z1 As Integer

        If PuntosIguales(Tolerancia, Parte1.Item(0), Parte2.Item(0)) Then
            B = True
        Else
            If PuntosIguales(Tolerancia, Parte1.Item(0), Parte2.Item(Parte2.Count - 1)) Then
                B = False
            Else
                Exit Function
            End If

        End If

        'Vemos en sentido directo
        If B = True Then

            Desde = 0
            ValuesTotal = Parte2.Count - 1
            Z1 = 1

        Else

            Desde = Parte2.Count - 1
            ValuesTotal = 0
            Z1 = -1

        End If

        j = 0
        For i = Desde To ValuesTotal Step Z1

            If Not PuntosIguales(Tolerancia, Parte1.Item(j), Parte2.Item(i)) Then Exit Function
            j = j + 1

        Next

        PartesIguales = True

    End Function

    ''' <summary>
    ''' Distance measured along shape from its first vertex to where Point meets it. That place is a
    ''' vertex within Tolerancia, or else the foot on an edge within Tolerancia, with vertex hits
    ''' taking precedence. Lengths run on across parts in order as one total. If nothing is near,
    ''' the total length plus the gap from Point up to the extent's top is returned. For line
    ''' (0,0),(10,0),(10,10), point (10,4) and Tolerancia 0.5, the result is 10 + 4 = 14.
    ''' </summary>
    Public Function DistanciaSegunLinea(ByVal shape As Line, ByVal Point As Object, ByVal Tolerancia As Double) As Double

        Dim u As Double
        Dim Part As Points
        Dim minDist As Double
        Dim PuntoUnico As Point = New Point
        Dim PuntoMenor As Point = New Point
        Dim PuntoMenor2 As Point = New Point
        Dim PE As Point
        Dim PS As Point
        Dim newPoint As Point
        Dim MinDistLine As Double
        Dim Sumat As Double
        Dim MinDistLine1 As Double
        Dim MiraSuma As Double
        Dim MiraSuma2 As Double
        Dim ValuesTotal As Integer
        Dim Cant As Integer
        Dim i As Integer

        On Error GoTo L0

        ' For a non-point shape the smallest value over all its vertices is returned. -1 marks
        ' that no vertex has been measured yet, and it is what comes back when there are none.
        If Not TypeOf Point Is Point Then
            DistanciaSegunLinea = -1

            Dim PartePunto As Points

            For Each PartePunto In Point.Parts
                For Each PuntoUnico In PartePunto
                    u = DistanciaSegunLinea(shape, PuntoUnico, Tolerancia)
                    If DistanciaSegunLinea < 0 Then
                        DistanciaSegunLinea = u
                    Else
                        If u < DistanciaSegunLinea Then DistanciaSegunLinea = u
                    End If
                Next
            Next

            Exit Function

        End If

        newPoint = New Point

        Dim limites As Rectangle

        limites = New Rectangle

        limites.Top = Point.Y + Tolerancia
        limites.Bottom = Point.Y - Tolerancia
        limites.Left = Point.X - Tolerancia
        limites.Right = Point.X + Tolerancia

        minDist = Tolerancia
        MinDistLine1 = Tolerancia

        Sumat = 0

        For Each Part In shape.Parts
            ValuesTotal = Part.Count - 2
            For i = 0 To ValuesTotal

                PE = Part.Item(i)
                ' A part's final vertex never becomes PE, so it is tested here, before the box
                ' test, and its position along the line is the end of this segment.
                If i = ValuesTotal Then
                    Cant = i + 1
                    PS = Part.Item(Cant)
                    u = Point.DistanceTo(PS)
                    If u < minDist Then
                        PuntoMenor.X = PS.X
                        PuntoMenor.Y = PS.Y
                        minDist = u
                        MiraSuma = Sumat + PE.DistanceTo(PS)
                    End If
                Else
                    Cant = i + 1
                    PS = Part.Item(Cant)
                End If

                'Watch de points in rectangle
                If aMin(PE.X, PS.X) > limites.Right Then GoTo EndOfAll
                If aMax(PE.X, PS.X) < limites.Left Then GoTo EndOfAll
                If aMin(PE.Y, PS.Y) > limites.Top Then GoTo EndOfAll
                If aMax(PE.Y, PS.Y) < limites.Bottom Then GoTo EndOfAll


                u = Point.DistanceTo(PE)
                If u < minDist Then
                    PuntoMenor.X = PE.X
                    PuntoMenor.Y = PE.Y
                    minDist = u
                    MiraSuma = Sumat
                End If

                'Chequeo de línea
                If PointInSegment(MinDistLine1, Point, PE, PS, MinDistLine, newPoint) Then
                    MinDistLine1 = MinDistLine
                    PuntoMenor2.X = newPoint.X
                    PuntoMenor2.Y = newPoint.Y
                    MiraSuma2 = Sumat + PE.DistanceTo(newPoint)
                End If

EndOfAll:
                Sumat = Sumat + PE.DistanceTo(PS)
            Next

        Next

        ' When Point lies below the extent's top, the fallback value exceeds the whole line
        ' length.
        If minDist < Tolerancia Then
            DistanciaSegunLinea = MiraSuma
        ElseIf MinDistLine1 < Tolerancia Then

            DistanciaSegunLinea = MiraSuma2
        Else

            DistanciaSegunLinea = Sumat + shape.Extent.Top - Point.Y
        End If

        Exit Function

L0:

        ShowError("DistanciaSegunLinea", Nothing, False)
    End Function

    ''' <summary>
    ''' Variant of SnapPoint for a shape that also carries a target position, DistanciaLinea,
    ''' measured along it. A vertex or edge foot is accepted only if its own position, from
    ''' DistanciaSegunLinea with tolerance 0.01, lies within ToleranciaDistancia of the target.
    ''' Differences over half of shape.Length are measured the other way round, as on a loop: with
    ''' length 100, target 2 and candidate 97, the difference 95 becomes 5. Edge points are always
    ''' inserted, never appended.
    ''' </summary>
    Public Function SnapPointDistancia(ByVal DistanciaLinea As Double,
                                       ByVal ToleranciaDistancia As Double,
                                       ByVal ifMoveShape As Boolean,
                                       ByVal ifInsertPoints As Boolean,
                                       ByVal TolPoints As Double,
                                       ByVal TolLines As Double,
                                       ByRef Point As CatObjects.Point,
                                       ByVal shape As Object,
                                       ByVal ShapeType As Integer,
                                       Optional ByVal ExcludePart As Integer = -1,
                                       Optional ByVal ExcludePoint As Integer = -1,
                                       Optional ByRef TipoSnap As Integer = -1) As Boolean


        Dim P As Points
        Dim PuntoCercano As New Point
        Dim LineaCercana As New Point
        Dim PuntoCorte As New Point
        Dim p1 As Point
        Dim p2 As Point
        Dim d As Double
        Dim RmLinPart As Integer
        Dim RmLinPoint As Integer
        Dim RmPunPart As Integer
        Dim RmPunPoint As Integer
        Dim zone As Double
        Dim MinComDist As Double
        Dim ValuesTotalP As Integer
        Dim MinLineDist As Double
        Dim ValuesTotal As Integer
        Dim BufferP As Rectangle
        Dim MinDistP As Double
        Dim ip1 As Integer
        Dim ip2 As Integer
        Dim ParteActual As Integer
        Dim DistLinea As Double
        Dim DifDist As Double

        zone = aMax(TolPoints, TolLines)
        BufferP = New Rectangle
        BufferP.Top = Point.Y + zone
        BufferP.Bottom = Point.Y - zone
        BufferP.Left = Point.X - zone
        BufferP.Right = Point.X + zone

        SnapPointDistancia = False
        MinComDist = TolPoints
        RmPunPart = 0
        RmPunPoint = 0
        MinLineDist = TolLines
        RmLinPart = 0
        RmLinPoint = 0

        'Ver si hay un punto cercano y si hay una arista cercana
        ParteActual = -1
        For Each P In shape.parts
            ParteActual = ParteActual + 1

            'm: numero de lados 
            If ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                ValuesTotal = P.Count
            Else
                ValuesTotal = P.Count - 1
            End If

            For ip1 = 0 To ValuesTotal - 1
                If ParteActual <> ExcludePart Or ip1 <> ExcludePoint Then
                    p1 = P.Item(ip1)
                    If ip1 = ValuesTotal - 1 Then
                        'Si es la última parte de la shape
                        If ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                            'cerramos el polígono
                            ip2 = 0
                            p2 = P.Item(ip2)
                        Else
                            'Nos cargamos tb anteriores
                            ip2 = ip1 + 1
                            p2 = P.Item(ip2)
                            d = Point.DistanceTo(p2)
                            If d < MinComDist Then

                                'Vertex snaps only if distanc ein z is tolerance z/2 

                                DistLinea = DistanciaSegunLinea(shape, p2, 0.01)
                                DifDist = Math.Abs(DistanciaLinea - DistLinea)
                                If DifDist > shape.Length / 2 Then
                                    DifDist = shape.Length - DifDist
                                End If

                                If DifDist < ToleranciaDistancia Then

                                    If ParteActual <> ExcludePart Or ip2 <> ExcludePoint Then
                                        PuntoCercano.x = p2.X
                                        PuntoCercano.y = p2.Y
                                        MinComDist = d
                                        RmPunPart = ParteActual
                                        RmPunPoint = ip1 + 1
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ip2 = ip1 + 1
                        p2 = P.Item(ip2)
                    End If

                    'Watch de points in rectangle
                    If aMin(p1.X, p2.X) > BufferP.Right Then
                        GoTo SiguienteIp
                    End If

                    If aMax(p1.X, p2.X) < BufferP.Left Then
                        GoTo SiguienteIp
                    End If

                    If aMin(p1.Y, p2.Y) > BufferP.Top Then
                        GoTo SiguienteIp
                    End If

                    If aMax(p1.Y, p2.Y) < BufferP.Bottom Then
                        GoTo SiguienteIp
                    End If

                    'Comprobación punto inicial
                    d = Point.DistanceTo(p1)
                    If (d < MinComDist) Then

                        DistLinea = DistanciaSegunLinea(shape, p1, 0.01)
                        DifDist = Math.Abs(DistanciaLinea - DistLinea)
                        If DifDist > shape.Length / 2 Then
                            DifDist = shape.Length - DifDist
                        End If

                        If DifDist < ToleranciaDistancia Then

                            PuntoCercano.X = p1.X
                            PuntoCercano.Y = p1.Y
                            MinComDist = d
                            RmPunPart = ParteActual
                            RmPunPoint = ip1
                        End If

                    End If
                    'Comprobación de la arista formada por el punto inicial y final

                    If ParteActual <> ExcludePart Or ip2 <> ExcludePoint Then
                        If PointInSegment(MinLineDist, Point, p1, p2, MinDistP, PuntoCorte) Then

                            DistLinea = DistanciaSegunLinea(shape, PuntoCorte, 0.01)
                            DifDist = Math.Abs(DistanciaLinea - DistLinea)

                            If DifDist > shape.Length / 2 Then
                                DifDist = shape.Length - DifDist
                            End If

                            If DifDist < ToleranciaDistancia Then
                                MinLineDist = MinDistP
                                LineaCercana.x = PuntoCorte.X
                                LineaCercana.y = PuntoCorte.Y
                                RmLinPart = ParteActual
                                RmLinPoint = ip1
                            End If
                        End If
                    End If
                End If
SiguienteIp:
            Next
        Next

        'Snap en vértice
        If MinComDist < TolPoints And MinComDist < MinLineDist * 1.2 Then

            If ifMoveShape = True Then

                P = shape.Parts(RmPunPart)
                P.Set(RmPunPoint, Point)

                For ValuesTotalP = 0 To shape.Parts.Count - 1
                    P = shape.Parts.Item(ValuesTotalP)
                    For ip1 = 0 To P.Count - 1
                        If ValuesTotalP <> ExcludePart Or ip1 <> ExcludePoint Then
                            p1 = P.Item(ip1)
                            If p1.DistanceTo(PuntoCercano) < 0.000001 Then
                                P.Set(ip1, Point)
                            End If
                        End If
                    Next
                Next

            Else
                Point.X = PuntoCercano.X
                Point.Y = PuntoCercano.Y


            End If

            TipoSnap = 1
            SnapPointDistancia = True
            Exit Function

        End If

        If MinLineDist < TolLines Then

            ' When the shape is being edited, Point keeps its place, and that position is inserted
            ' after the edge's start vertex.
            If ifMoveShape = False Then
                Point.X = LineaCercana.X
                Point.Y = LineaCercana.Y
            End If

            If ifMoveShape = True Or ifInsertPoints = True Then

                P = shape.Parts(RmLinPart)
                P.Insert(RmLinPoint + 1, Point)

            End If
            TipoSnap = 2
            SnapPointDistancia = True
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Shares the ground PolSUNAU among the polygons in ColMasa by growing each one, in rounds,
    ''' into ground not yet claimed, and returns the grown polygons. With one polygon or none,
    ''' PolSUNAU alone is returned. More than 20 polygons, outside a recursive call, are handled by
    ''' cutting PolSUNAU into grid cells, solving each cell recursively, then regrouping the results
    ''' around each input polygon. Any exception is reported through ShowError and gives Nothing.
    ''' </summary>
    Public Function ExpandeMasas(ByVal PolSUNAU As Polygon, ByVal ColMasa As Collection, ByVal Recursivo As Boolean) As Collection

        'Funcion que expande a las áreas de suelo colindantes o cercanas a las masas
        'de interés para poder obtener la máxima superficioe posible en el EWAL


        Dim ColMasaIntersect As Collection
        Dim Pol As Polygon
        Dim ColTrozos As Collection
        Dim ColTrozos2 As Collection
        Dim Unido As Boolean

        Dim PolMasQueExp As Polygon()
        Dim PolExp As Polygon()
        Dim a As Double()
        Dim mat As Point()
        Dim ColRepartir As Collection
        Dim DistPasoBasico As Double
        Dim PolIntermed As Polygon
        Dim ColTrozosSuelo As Collection
        Dim DistMin As Double
        Dim DistPartes As Double
        Dim PolMasGeom As Collection
        Dim NTotal As Integer
        Dim Contador As Integer
        Dim Rectan As Rectangle
        Dim PolAnyaDest As Polygon
        Dim Aux As Double
        Dim AuxMenor As Double
        Dim Auxp As Point
        Dim PasAreaExp As Boolean
        Dim PasAreaTem As Double
        Dim Line As Line
        Dim PointArray As Points
        Dim PointConstruct As Point
        Dim Pos As Integer
        Dim Pos1 As Integer
        Dim Pos2 As Integer


        'PASO 1: Recortamos las areas de suelo que cubren a masas 
        '        colindantes con las masas de interés

        Try

            If ColMasa.Count <= 1 Then
                ExpandeMasas = New Collection
                ExpandeMasas.Add(PolSUNAU, "", "")
                Exit Function
            End If

            If ColMasa.Count > 20 And Not Recursivo Then
                ' The grid covers the union of the polygons' extents. NTotal grows with the square
                ' root of count/10 times the aspect ratio: 40 polygons over 1000 × 250 give
                ' √(4·4)+1 = 5 lines each way, spaced 200 apart along both axes.
                Rectan = ColMasa.Item(1).Extent
                For Each PolAnyaDest In ColMasa
                    If PolAnyaDest.Extent.Left < Rectan.Left Then Rectan.Left = PolAnyaDest.Extent.Left
                    If PolAnyaDest.Extent.Right > Rectan.Right Then Rectan.Right = PolAnyaDest.Extent.Right
                    If PolAnyaDest.Extent.Bottom < Rectan.Bottom Then Rectan.Bottom = PolAnyaDest.Extent.Bottom
                    If PolAnyaDest.Extent.Top > Rectan.Top Then Rectan.Top = PolAnyaDest.Extent.Top
                Next
                If Rectan.Width > Rectan.Height Then
                    Aux = Rectan.Width
                    AuxMenor = Rectan.Height
                Else
                    Aux = Rectan.Height
                    AuxMenor = Rectan.Width
                End If
                NTotal = CInt(Math.Sqrt(ColMasa.Count / 10 * (Aux / AuxMenor)) + 1)
                DistPasoBasico = Aux / NTotal
                ColRepartir = New Collection
                For Contador = 1 To NTotal
                    Line = New Line
                    PointArray = New Points
                    PointConstruct = New Point
                    PointConstruct.x = Rectan.Left + Contador * DistPasoBasico
                    PointConstruct.y = Rectan.Bottom
                    PointArray.Add(PointConstruct, "")
                    PointConstruct = New Point
                    PointConstruct.x = Rectan.Left + Contador * DistPasoBasico
                    PointConstruct.y = Rectan.Top
                    PointArray.Add(PointConstruct, "")
                    Line.Parts.Add(PointArray, "")
                    ColRepartir.Add(Line, "", "")

                    Line = New Line
                    PointArray = New Points
                    PointConstruct = New Point
                    PointConstruct.x = Rectan.Left
                    PointConstruct.y = Rectan.Bottom + Contador * DistPasoBasico
                    PointArray.Add(PointConstruct, "")
                    PointConstruct = New Point
                    PointConstruct.x = Rectan.Right
                    PointConstruct.y = Rectan.Bottom + Contador * DistPasoBasico
                    PointArray.Add(PointConstruct, "")
                    Line.Parts.Add(PointArray, "")
                    ColRepartir.Add(Line, "", "")
                Next

                ' Each cell is intersected with every input polygon and solved with those pieces
                ' by a recursive call, which skips this grid branch.
                ColTrozos = DividePoligono(PolSUNAU, ColRepartir, 0.01, 0.0005)
                If ColTrozos Is Nothing Then Throw New Exception("ERROR: Coltrozos es Nothing")
                ColTrozos2 = New Collection
                For Each PolIntermed In ColTrozos
                    ColMasaIntersect = New Collection
                    For Each PolAnyaDest In ColMasa
                        ColTrozosSuelo = InterseccionPoligonos(PolIntermed, PolAnyaDest, 0.001, 0.0005)
                        If ColTrozosSuelo Is Nothing Then Throw New Exception("ERROR: ColMasaIntersect es Nothing")
                        For Each Pol In ColTrozosSuelo
                            ColMasaIntersect.Add(Pol, "", "")
                        Next
                    Next
                    PolMasGeom = ExpandeMasas(PolIntermed, ColMasaIntersect, True)
                    For Each PolAnyaDest In PolMasGeom
                        ColTrozos2.Add(PolAnyaDest, "", "")
                    Next
                Next
                ExpandeMasas = New Collection

                ' Each input polygon absorbs every cell result that intersects it and is united
                ' with them. Results are scanned from the end so that removing one leaves the
                ' unvisited indices unchanged.
                For Each PolAnyaDest In ColMasa
                    ColMasaIntersect = New Collection
                    ColMasaIntersect.Add(PolAnyaDest, "", "")
                    For Contador = ColTrozos2.Count To 1 Step -1
                        Pol = ColTrozos2.Item(Contador)
                        ColTrozosSuelo = InterseccionPoligonos(Pol, PolAnyaDest, 0.01, 0.00005)
                        If ColTrozosSuelo Is Nothing Then Throw New Exception("ERROR: ColIntersec es Nothing")
                        If ColTrozosSuelo.Count > 0 Then
                            ColMasaIntersect.Add(Pol, "", "")
                            ColTrozos2.Remove(Contador)
                        End If
                    Next
                    ColTrozosSuelo = UnePoligonos(ColMasaIntersect, 0.01, 0.00005)
                    If Not ColTrozosSuelo Is Nothing Then
                        If ColTrozosSuelo.Count <> 1 Then MessageBox.Show("Error de programa: al expandir masas con más de 20 trozos")
                        For Each Pol In ColTrozosSuelo
                            ExpandeMasas.Add(Pol, "", "")
                        Next
                    End If
                Next
                ' Leftover cell results are merged into the first result they overlap, scanning
                ' from the end, when the union yields a single polygon; otherwise they are added
                ' on their own.
                If ColTrozos2.Count <> 0 Then
                    For Each Pol In ColTrozos2
                        Unido = False
                        For Contador = ExpandeMasas.Count To 1 Step -1
                            PolAnyaDest = ExpandeMasas.Item(Contador)
                            If ShapeOverlap(Pol, PolAnyaDest, 0, False) Then
                                ColMasaIntersect = New Collection
                                ColMasaIntersect.Add(PolAnyaDest, "", "")
                                ColMasaIntersect.Add(Pol, "", "")
                                ColMasaIntersect = UnePoligonos(ColMasaIntersect, 0.01, 0.00005)
                                If Not ColMasaIntersect Is Nothing Then
                                    If ColMasaIntersect.Count = 1 Then
                                        ExpandeMasas.Remove(Contador)
                                        ExpandeMasas.Add(ColMasaIntersect.Item(1), "", "")
                                        Unido = True
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        If Unido = False Then ExpandeMasas.Add(Pol, "", "")
                    Next
                End If
                Exit Function
            End If

            ' The arrays are indexed from 1, like the Collection. PolMasQueExp holds each growing
            ' polygon, a(Pos) the distance grown so far, and mat(Pos) an interior point of the
            ' original polygon, used to pick the right piece after each union.
            ReDim PolMasQueExp(ColMasa.Count), PolExp(ColMasa.Count), a(ColMasa.Count), mat(ColMasa.Count)

            For Pos = 1 To ColMasa.Count
                PolMasQueExp(Pos) = GeomShapeLib.ShapeCopy(ColMasa.Item(Pos))
                PolExp(Pos) = GeomShapeLib.ShapeCopy(ColMasa.Item(Pos))
                mat(Pos) = GetCentroide(CType(ColMasa.Item(Pos), Polygon), 0)
            Next

            ' ColRepartir holds the ground not yet claimed: PolSUNAU minus all input polygons.
            ColRepartir = GeomShapeLib.DiferenciaMultiple(PolSUNAU, ColMasa, 0.01, 0.001)
            If ColRepartir Is Nothing Then Throw New Exception("ERROR: ColRepartir es Nothing")

            'PASO 2:   Expandimos las masas

            Contador = 0
            ' Rounds stop when no ground is left or after 50 rounds. The step targets are 2, 5, 10
            ' and 20, then doubling: 40, 80 and so on.
            Do While ColRepartir.Count > 0 And Contador < 50
                Contador = Contador + 1
                If Contador = 1 Then DistPasoBasico = 2
                If Contador = 2 Then DistPasoBasico = 5
                If Contador = 3 Then DistPasoBasico = 10
                If Contador = 4 Then DistPasoBasico = 20
                If Contador > 4 Then DistPasoBasico = DistPasoBasico * 2

                For Pos = 1 To ColMasa.Count

                    ' In the first round each polygon's target is its distance to the nearest
                    ' other polygon, or 0.5 when they touch. Because the buffer below is half the
                    ' amount, two neighbours each grow by about half their gap.
                    If Contador = 1 Then
                        DistMin = 4000000
                        For Pos2 = 1 To ColMasa.Count
                            If Pos2 <> Pos Then
                                DistPartes = PolMasQueExp(Pos).DistanceTo(PolMasQueExp(Pos2))
                                If DistPartes < DistMin Then DistMin = DistPartes
                            End If
                        Next
                        If DistMin = 0 Then DistMin = 0.5
                        a(Pos) = 0
                        PasAreaExp = True          ' Paso 0
                    Else
                        ' In later rounds a polygon grows only if its total is more than 0.5 below
                        ' the step, and then by the amount still missing.
                        If a(Pos) < DistPasoBasico - 0.5 Then
                            DistMin = DistPasoBasico
                            PasAreaExp = True
                        Else
                            PasAreaExp = False
                        End If
                    End If

                    If PasAreaExp = True Then
                        ' The polygon grows by half the missing amount. Its outline is first
                        ' simplified with a tolerance of a tenth of that amount, then buffered by
                        ' PoliExpand. If simplification left nothing, it is replaced by a 24-sided
                        ' circle of that radius around its first vertex. Holes are dropped by
                        ' QuitaAgujeros.
                        PasAreaTem = DistMin - a(Pos)
                        a(Pos) = DistMin
                        PolIntermed = GeomShapeLib.FiltroRapido(PolMasQueExp(Pos), PasAreaTem / 10)
                        If PolIntermed.Parts.Count = 0 Then
                            PolIntermed = GeomShapeLib.CircleAsPolygon(PolMasQueExp(Pos).Parts(0)(0), PasAreaTem / 2, 24)
                        Else
                            PolIntermed = GeomShapeLib.PoliExpand(3, PasAreaTem / 2, ShapeTypeConstants.moShapeTypePolygon, PolIntermed, 0.01, 0.001)
                        End If
                        If PolIntermed.Parts.Count > 1 Then PolIntermed = QuitaAgujeros(PolIntermed)
                        ColTrozosSuelo = New Collection
                        For Each PolAnyaDest In ColRepartir
                            ColTrozos = InterseccionPoligonos(PolIntermed, PolAnyaDest, 0.01, 0.001)
                            If ColTrozos Is Nothing Then Throw New Exception("ERROR: ColTrozos es Nothing")
                            For Each Pol In ColTrozos
                                ColTrozosSuelo.Add(Pol, "", "")
                            Next
                        Next
                        ' No unclaimed ground was within reach, so a is set to 400000. The polygon
                        ' then sits out every round until the step passes 400000.5, which first
                        ' happens in round 19.
                        If ColTrozosSuelo.Count = 0 Then
                            a(Pos) = 400000
                        Else
                            ' The reachable pieces are united with the polygon, and the union part
                            ' containing mat replaces it. The new polygon is then cut out of the
                            ' unclaimed ground, so a polygon handled earlier in a round claims
                            ' contested ground first.
                            ColTrozosSuelo.Add(PolMasQueExp(Pos), "", "")
                            ColTrozosSuelo = UnePoligonos(ColTrozosSuelo, 0.01, 0.001)
                            If Not ColTrozosSuelo Is Nothing Then
                                For Each PolIntermed In ColTrozosSuelo
                                    If PolIntermed.IsPointIn(mat(Pos)) Then
                                        PolMasQueExp(Pos) = PolIntermed
                                        Exit For
                                    End If
                                Next
                                'PASO 3: Actualizamos PolSurepartir
                                ColTrozos2 = New Collection
                                For Each PolAnyaDest In ColRepartir
                                    ColTrozos = DiferenciaPoligonos(PolAnyaDest, PolMasQueExp(Pos), 0.01)
                                    If ColTrozos Is Nothing Then Throw New Exception("ERROR: ColTrozos es Nothing")
                                    For Each Pol In ColTrozos
                                        ColTrozos2.Add(Pol, "", "")
                                    Next
                                Next
                                ColRepartir = ColTrozos2
                            End If
                        End If
                    End If
                Next

                ' After the first round the polygons are reordered by growth so far, smallest
                ' first, with all parallel arrays swapped together. Later rounds follow this
                ' order, and so does the returned collection, rather than ColMasa's order.
                If Contador = 1 Then
                    For Pos1 = 1 To ColMasa.Count - 1
                        For Pos2 = Pos1 + 1 To ColMasa.Count
                            If a(Pos2) < a(Pos1) Then
                                Aux = a(Pos1)
                                a(Pos1) = a(Pos2)
                                a(Pos2) = Aux

                                PolIntermed = PolExp(Pos1)
                                PolExp(Pos1) = PolExp(Pos2)
                                PolExp(Pos2) = PolIntermed

                                PolIntermed = PolMasQueExp(Pos1)
                                PolMasQueExp(Pos1) = PolMasQueExp(Pos2)
                                PolMasQueExp(Pos2) = PolIntermed

                                Auxp = mat(Pos1)
                                mat(Pos1) = mat(Pos2)
                                mat(Pos2) = Auxp
                            End If
                        Next
                    Next
                End If
            Loop
            ExpandeMasas = New Collection
            For Pos = 1 To ColMasa.Count
                ExpandeMasas.Add(PolMasQueExp(Pos), "", "")
            Next
        Catch ex As Exception
            ShowError("ExpandeMasas", ex, True)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the vertex, from either shape, lying farthest from the other shape's outline, with
    ''' polygons compared through their boundaries. Only vertices are examined. A vertex is kept
    ''' only at a distance above 0, so if every vertex lies on the other shape the result is
    ''' Nothing. Errors return whatever was found so far.
    ''' </summary>
    Public Function PuntoMasAlejado(Shape1 As Object, Shape2 As Object) As Point
        'Busca el punto más alejado de Shape1 a Shape2.
        On Error GoTo L0
        Dim Pa1 As Line
        Dim Pa2 As Line
        Dim parts As Points
        Dim p As Point
        Dim MaxDist As Double

        If (TypeOf Shape1 Is Polygon) Then Pa1 = GeomShapeLib.PoliAsLine(Shape1) Else Pa1 = Shape1
        If (TypeOf Shape2 Is Polygon) Then Pa2 = GeomShapeLib.PoliAsLine(Shape2) Else Pa2 = Shape2
        MaxDist = 0

        For Each parts In Pa1.Parts
            For Each p In parts
                Dim d As Double
                d = Pa2.DistanceTo(p)
                If d > MaxDist Then
                    PuntoMasAlejado = p
                    MaxDist = d
                End If
            Next
        Next

        For Each parts In Pa2.Parts
            For Each p In parts
                Dim d As Double
                d = Pa1.DistanceTo(p)
                If d > MaxDist Then
                    PuntoMasAlejado = p
                    MaxDist = d
                End If
            Next
        Next
        Exit Function
L0:
    End Function

End Module
