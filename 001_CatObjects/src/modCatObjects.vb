' Planar geometry helpers for shapes held either as flat arrays (part start indices into shared X
' and Y arrays, plus part and point counts) or as Polygon/Points/Point objects. Envelopes are
' turned into closed five-vertex rectangles and back, and a shape can be offset by a distance
' along the bisectors at its vertices. Distances from a point or from another shape are found by
' scanning segments behind a BoxOverlap envelope pre-filter. Crossing points come from GetCortes,
' which feeds two shapes to a Tramificador.Tramifica engine; GetCrossings and DistanceTo first
' size its tolerance with getToleranciaGenerica, and DistanceTo returns zero as soon as a crossing
' exists. Most routines catch exceptions and return a fallback value, and most of those also
' report through ShowError; getRecordset maps a connection type to a RecordSet implementation.
Imports CatObjects.declaresSDE
Public Module modCatObjects
    Public G_Paquete As Object
    Public G_DirectorioTemporal As String

    ''' <summary>
    ''' Writes the envelope into the caller's arrays as one part with five vertices: (MinX,MinY),
    ''' (MinX,MaxY), (MaxX,MaxY), (MaxX,MinY) and the start again. For MinX=0, MinY=0, MaxX=10,
    ''' MaxY=5 this gives (0,0),(0,5),(10,5),(10,0),(0,0). The arrays are not resized, so Partes
    ''' needs at least one slot and X and Y at least five.
    ''' </summary>
    Public Sub RectanguloAsPolygon(ByRef Extent As SE_ENVELOPE, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double)
        Try
            ' Partes(0) is set before the counts, so an empty Partes fails before NumPartes and
            ' NumPuntos change. Arrays of X or Y that are too short fail after the counts are
            ' already 1 and 5, leaving only part of the coordinates written; the exception is
            ' caught and reported.
            Partes(0) = 0
            NumPartes = 1
            NumPuntos = 5
            X(0) = Extent.MinX
            Y(0) = Extent.MinY
            X(1) = Extent.MinX
            Y(1) = Extent.MaxY
            X(2) = Extent.MaxX
            Y(2) = Extent.MaxY
            X(3) = Extent.MaxX
            Y(3) = Extent.MinY
            ' The fifth vertex repeats the first so the ring is explicitly closed, as the
            ' neighbour logic in ShapeParalela and the zero-length checks in the distance routines
            ' expect.
            X(4) = Extent.MinX
            Y(4) = Extent.MinY
        Catch ex As Exception
            ShowError("SDE_General.RectanguloAsPolygon", Nothing, False)
        End Try
    End Sub

    ''' <summary>
    ''' Object form of the same rectangle: one Points part with the same five vertices in the same
    ''' order, wrapped in a new Polygon. Returns Nothing if anything throws.
    ''' </summary>
    Public Function RectanguloAsPolygon(ByRef Extent As SE_ENVELOPE) As Polygon
        Try
            Dim oPoligono As New Polygon
            Dim oPartes As New Points
            Dim PtoPol As Point

            ' Each vertex gets its own Point instance, so the result does not depend on whether
            ' Add copies or keeps the instance it is given.
            PtoPol = New Point
            PtoPol.X = Extent.MinX
            PtoPol.Y = Extent.MinY
            oPartes.Add(PtoPol, "")

            PtoPol = New Point
            PtoPol.X = Extent.MinX
            PtoPol.Y = Extent.MaxY
            oPartes.Add(PtoPol, "")

            PtoPol = New Point
            PtoPol.X = Extent.MaxX
            PtoPol.Y = Extent.MaxY
            oPartes.Add(PtoPol, "")

            PtoPol = New Point
            PtoPol.X = Extent.MaxX
            PtoPol.Y = Extent.MinY
            oPartes.Add(PtoPol, "")

            PtoPol = New Point
            PtoPol.X = Extent.MinX
            PtoPol.Y = Extent.MinY
            oPartes.Add(PtoPol, "")

            ' The whole ring goes in as a single part; no hole or second ring is ever produced.
            oPoligono.Parts.Add(oPartes, "")

            RectanguloAsPolygon = oPoligono
        Catch ex As Exception
            ShowError("SDE_General.RectanguloAsPolygon", Nothing, False)
            RectanguloAsPolygon = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Bounding box of the first NumPuntos vertices, taken across all parts together; NumPartes and
    ''' Partes are not read. For X={2,5,1} and Y={3,0,4} the result is MinX=1, MaxX=5, MinY=0,
    ''' MaxY=4.
    ''' </summary>
    Public Function PolygonAsExtent(ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double) As SE_ENVELOPE
        Try
            Dim P As Integer

            ' Seeding from vertex 0 avoids needing sentinel values, but it means X and Y must hold
            ' at least one element. With NumPuntos=1 the loop below does not run and the envelope
            ' collapses to that single point.
            PolygonAsExtent.MinX = X(0)
            PolygonAsExtent.MaxX = X(0)
            PolygonAsExtent.MinY = Y(0)
            PolygonAsExtent.MaxY = Y(0)
            ' On an exception the error is reported and the function returns whatever fields were
            ' assigned before the failure.
            For P = 1 To NumPuntos - 1
                If PolygonAsExtent.MinX > X(P) Then PolygonAsExtent.MinX = X(P)
                If PolygonAsExtent.MaxX < X(P) Then PolygonAsExtent.MaxX = X(P)
                If PolygonAsExtent.MinY > Y(P) Then PolygonAsExtent.MinY = Y(P)
                If PolygonAsExtent.MaxY < Y(P) Then PolygonAsExtent.MaxY = Y(P)
            Next
        Catch ex As Exception
            ShowError("SDE_General.PolygonAsExtent", Nothing, False)
        End Try
    End Function

    ''' <summary>
    ''' Shifts every vertex by Distancia, in place, along the bisector of the normals of its two
    ''' adjoining segments, giving a mitred parallel copy of the shape. For a segment travelling in
    ''' +X, a positive Distancia moves it toward +Y, which is the left of the travel direction. The
    ''' input is filtered first, so NumPartes, NumPuntos, Partes, X and Y may all change before the
    ''' offset is applied. TipoShape only matters at part ends, where it decides whether the part
    ''' wraps around.
    ''' </summary>
    Public Sub ShapeParalela(ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double, ByVal TipoShape As TiposObjetos, ByVal Distancia As Double)
        Try
            Dim PSegmentoAnt As SE_POINT
            Dim PSegmentoSig As SE_POINT
            Dim VectorSegAnt As SE_POINT
            Dim VectorSegSig As SE_POINT
            Dim VectorNoEscA As SE_POINT
            Dim VectorNoEscS As SE_POINT
            Dim VectorNoEscD As SE_POINT
            Dim FactorEsc As Double
            Dim PVertice As Integer
            Dim Inicio As Integer, fin As Integer, P As Integer
            Dim X2(), Y2() As Double

            ' Results are collected in separate buffers so that every vertex is offset using its
            ' original neighbours, not neighbours that have already been moved. The buffers are
            ' sized from NumPuntos as it stands before filtering.
            ReDim X2(NumPuntos - 1)
            ReDim Y2(NumPuntos - 1)

            'Eliminamos puntos que se repitan o vértices
            'consecutivos que se corten (en forma de pico)
            'sino al calcular la vertiente el resultado
            'puede ser indefinido (división con cero)
            GeomShapeLib.FiltroRapido(NumPartes, NumPuntos, Partes, X, Y, 0.001)

            'Se calcula el Desplazamiento en el sentido de la vertiente
            For P = 1 To NumPartes

                ' A part runs from its start index up to the vertex before the next part's start.
                ' The last part runs to NumPuntos-1, so Partes must be in ascending order.
                Inicio = Partes(P - 1)
                If P = NumPartes Then
                    fin = NumPuntos - 1
                Else
                    fin = Partes(P) - 1
                End If

                For PVertice = Inicio To fin

                    PSegmentoAnt.X = X(PVertice)
                    PSegmentoAnt.Y = Y(PVertice)

                    ' For the first vertex of a part, the previous neighbour is taken from the end
                    ' of the same part. This requires the part to have at least two vertices,
                    ' because fin-1 may be read.
                    If PVertice = Inicio Then
                        VectorNoEscA.X = X(fin)
                        VectorNoEscA.Y = Y(fin)
                        ' If the last vertex coincides with the first to within 1e-7, the ring
                        ' repeats its start point. The previous neighbour is then the vertex
                        ' before that repeat, so stored closed rings wrap correctly whether or not
                        ' TipoShape says polygon.
                        If DistanciaPuntos(VectorNoEscA, PSegmentoAnt) < 0.0000001 Then
                            VectorNoEscA.X = X(fin - 1)
                            VectorNoEscA.Y = Y(fin - 1)
                        Else
                            If TipoShape = TiposObjetos.miPoligono Then
                                VectorNoEscA.X = X(fin)
                                VectorNoEscA.Y = Y(fin)
                            Else
                                ' For an open line the neighbour is the vertex itself. The
                                ' resulting segment vector has zero length, so its normal becomes
                                ' (0,0) and only the following segment decides the offset.
                                VectorNoEscA.X = PSegmentoAnt.X
                                VectorNoEscA.Y = PSegmentoAnt.Y
                            End If
                        End If
                    Else
                        VectorNoEscA.X = X(PVertice - 1)
                        VectorNoEscA.Y = Y(PVertice - 1)
                    End If

                    ' Mirror of the first-vertex case: for the last vertex, the next neighbour
                    ' wraps to the start of the part, or to Inicio+1 when the start is a repeat.
                    ' For an open line the vertex itself is used, which gives a zero vector.
                    If PVertice = fin Then
                        VectorNoEscS.X = X(Inicio)
                        VectorNoEscS.Y = Y(Inicio)
                        If DistanciaPuntos(VectorNoEscS, PSegmentoAnt) < 0.0000001 Then
                            VectorNoEscS.X = X(Inicio + 1)
                            VectorNoEscS.Y = Y(Inicio + 1)
                        Else
                            If TipoShape = TiposObjetos.miPoligono Then
                                VectorNoEscS.X = X(Inicio)
                                VectorNoEscS.Y = Y(Inicio)
                            Else
                                VectorNoEscS.X = PSegmentoAnt.X
                                VectorNoEscS.Y = PSegmentoAnt.Y
                            End If
                        End If
                    Else
                        VectorNoEscS.X = X(PVertice + 1)
                        VectorNoEscS.Y = Y(PVertice + 1)
                    End If

                    'Se calculan los vectores unitarios del
                    'los segmentos anterior y posterior al punto central
                    VectorSegAnt.X = VectorNoEscA.X - PSegmentoAnt.X
                    VectorSegAnt.Y = VectorNoEscA.Y - PSegmentoAnt.Y
                    ' Unit vector toward the previous neighbour. A length under 1e-10 is set to
                    ' (0,0) instead of being divided, which keeps the maths free of division by
                    ' zero for the open-line ends described above.
                    FactorEsc = Math.Sqrt(VectorSegAnt.X * VectorSegAnt.X + VectorSegAnt.Y * VectorSegAnt.Y)
                    If FactorEsc > 0.0000000001 Then
                        VectorSegAnt.X = VectorSegAnt.X / FactorEsc
                        VectorSegAnt.Y = VectorSegAnt.Y / FactorEsc
                    Else
                        VectorSegAnt.X = 0
                        VectorSegAnt.Y = 0
                    End If
                    VectorSegSig.X = VectorNoEscS.X - PSegmentoAnt.X
                    VectorSegSig.Y = VectorNoEscS.Y - PSegmentoAnt.Y
                    FactorEsc = Math.Sqrt(VectorSegSig.X * VectorSegSig.X + VectorSegSig.Y * VectorSegSig.Y)
                    ' Unit vector toward the next neighbour, with the same zero-length guard as
                    ' the previous one.
                    If FactorEsc > 0.0000000001 Then
                        VectorSegSig.X = VectorSegSig.X / FactorEsc
                        VectorSegSig.Y = VectorSegSig.Y / FactorEsc
                    Else
                        VectorSegSig.X = 0
                        VectorSegSig.Y = 0
                    End If

                    'Se calcula el vector normal a AB
                    VectorNoEscA.X = -VectorSegAnt.Y
                    VectorNoEscA.Y = VectorSegAnt.X    'normal a A

                    'Se calcula el vector normal a BC
                    VectorNoEscS.X = VectorSegSig.Y
                    ' The normals are built with opposite rotations because the two vectors point
                    ' away from the vertex in opposite directions. On a straight run, both normals
                    ' come out identical; for travel in +X each one is (0,-1).
                    VectorNoEscS.Y = -VectorSegSig.X   'Normal a B

                    'Se calcula el vector director de la bisectriz
                    VectorNoEscD.X = VectorNoEscA.X + VectorNoEscS.X
                    VectorNoEscD.Y = VectorNoEscA.Y + VectorNoEscS.Y

                    'Se calcula el factor de escala (modulo) para
                    'el vector VectorNoEscD
                    FactorEsc = Math.Sqrt(VectorNoEscD.X * VectorNoEscD.X + VectorNoEscD.Y * VectorNoEscD.Y)
                    ' If the two normals cancel, as at a segment that doubles straight back, the
                    ' bisector has no direction. It is left unnormalised and near zero, so the
                    ' displacement computed below is negligible and the vertex stays essentially
                    ' where it was.
                    If FactorEsc < 0.0000000001 Then
                        X2(PVertice) = X(PVertice)
                        Y2(PVertice) = Y(PVertice)
                    Else
                        'SE verifica el ángulo que forman las normales
                        'para determinar la cantidad de desplazamiento
                        'que hay que hacer
                        VectorNoEscD.X = VectorNoEscD.X / FactorEsc
                        VectorNoEscD.Y = VectorNoEscD.Y / FactorEsc
                        ' The cosine between the unit bisector and one segment normal sets the
                        ' miter length. The previous segment's normal is used unless it is zero,
                        ' as at the start of an open line; then the next segment's normal is used
                        ' instead.
                        If VectorNoEscA.X <> 0.0 Or VectorNoEscA.Y <> 0 Then
                            FactorEsc = VectorNoEscD.X * VectorNoEscA.X + VectorNoEscD.Y * VectorNoEscA.Y
                        Else
                            FactorEsc = VectorNoEscD.X * VectorNoEscS.X + VectorNoEscD.Y * VectorNoEscS.Y
                        End If
                        ' Dividing by the cosine stretches the bisector so that both offset
                        ' segments end up exactly Distancia from their originals. Clamping the
                        ' cosine at 0.1 caps the stretch at ten times Distancia for very sharp
                        ' angles. At a right angle the cosine is about 0.7071, so the bisector
                        ' grows to length about 1.414.
                        If FactorEsc < 0.1 Then FactorEsc = 0.1
                        VectorNoEscD.X = VectorNoEscD.X / FactorEsc
                        VectorNoEscD.Y = VectorNoEscD.Y / FactorEsc
                    End If

                    'Se calcula el punto de desplazamiento
                    PSegmentoSig.X = PSegmentoAnt.X - Distancia * VectorNoEscD.X
                    ' Worked corner: take (0,0),(10,0),(10,10) with Distancia=2. At (10,0) the
                    ' normals are (0,-1) and (1,0), and the stretched bisector is (1,-1). The
                    ' vertex moves to (10,0)-2*(1,-1) = (8,2), where the offset lines y=2 and x=8
                    ' meet.
                    PSegmentoSig.Y = PSegmentoAnt.Y - Distancia * VectorNoEscD.Y
                    X2(PVertice) = PSegmentoSig.X
                    Y2(PVertice) = PSegmentoSig.Y
                Next
            Next

            'Actualizar las coordenadas de la vertiente a las coords
            'de la shape original
            For PVertice = 0 To NumPuntos - 1
                ' Copies the offset coordinates back over the caller's arrays, overwriting the
                ' filtered input.
                X(PVertice) = X2(PVertice)
                Y(PVertice) = Y2(PVertice)
            Next

        Catch ex As Exception
            ShowError("SDE_General.ShapeParalela", Nothing, False)
        End Try
    End Sub

    ''' <summary>
    ''' Euclidean distance between two points; for (0,0) and (3,4) it is 5.
    ''' </summary>
    Public Function DistanciaPuntos(ByRef P1 As SE_POINT, ByRef P2 As SE_POINT) As Double
        Try
            Dim dX As Double
            Dim dY As Double

            dX = P2.X - P1.X
            dY = P2.Y - P1.Y
            DistanciaPuntos = Math.Sqrt(dX * dX + dY * dY)
        Catch ex As Exception
            ShowError("SDE_General.DistanciaPuntos", Nothing, False)
        End Try
    End Function
    ''' <summary>
    ''' Returns a new RecordSet of the implementation that matches the connection type; the Oracle
    ''' direct and SDO types share RecSetDirect. This function has no Try, so an exception thrown by
    ''' a constructor reaches the caller.
    ''' </summary>
    Friend Function getRecordset(ByVal Tipoconexion As ConectionType) As RecordSet

        Select Case Tipoconexion
            Case ConectionType.catOracleDirect, ConectionType.CatSDO
                Return New RecSetDirect
            Case ConectionType.catSDE
                Return New RecSetSDEAPI
            Case ConectionType.CatShapefile
                Return New RecSetShapefile
            Case ConectionType.CatDXF
                Return New RecSetDXF
            Case ConectionType.catGDAL
                Return New RecSetGDAL
            ' For any other type, a message box shows the numeric enum value and the function
            ' returns Nothing, so callers must check for Nothing.
            Case Else
                getRecordset = Nothing
                MessageBox.Show("Tipo de Conexion no soportada " & CInt(Tipoconexion))
        End Select

    End Function

    ''' <summary>
    ''' Smallest distance from (XP,YP) to the shape's edges, capped at maxDist*1.001. If nothing
    ''' lies closer than that cap, the cap itself is returned, so callers compare the result with
    ''' maxDist to tell "found" from "not found". On an exception the best value found so far is
    ''' returned after reporting.
    ''' </summary>
    Friend Function DistanceToPoint(ByVal XP As Double, ByVal YP As Double, ByVal maxDist As Double, ByVal EsPoligono As Boolean, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes() As Integer, ByVal X() As Double, ByVal Y() As Double) As Double
        Try
            Dim shapeBox As SE_ENVELOPE
            shapeBox = New SE_ENVELOPE
            shapeBox.MinX = XP
            shapeBox.MaxX = XP
            shapeBox.MinY = YP
            shapeBox.MaxY = YP

            ' Grow the search envelope very slightly to make sure we get
            ' things on the boundary.
            DistanceToPoint = maxDist * 1.001
            ' Squared distances are compared throughout so that square roots are only taken when a
            ' new minimum is found.
            Dim maxDist2 As Double = DistanceToPoint * DistanceToPoint
            Dim part As Integer
            Dim i1, i2 As Integer
            Dim x21, y21 As Double
            Dim x22, y22 As Double
            Dim lineBox As SE_ENVELOPE
            For part = 0 To NumPartes - 1
                ' The last part ends at NumPuntos-1; every other part ends just before the next
                ' part's start.
                If (part = NumPartes - 1) Then
                    i2 = NumPuntos - 1
                Else
                    i2 = Partes(part + 1) - 1
                End If
                For i1 = Partes(part) To i2
                    x21 = X(i1)
                    y21 = Y(i1)

                    ' For the last vertex of a part, a polygon closes back to the part's first
                    ' vertex. An open line gets a zero-length segment whose only contribution is
                    ' the distance to that vertex, which is how the end vertex of a line is
                    ' measured.
                    If (i1 = i2) Then
                        If (EsPoligono) Then
                            x22 = X(Partes(part))
                            y22 = Y(Partes(part))
                        Else
                            x22 = x21
                            y22 = y21
                        End If
                    Else
                        x22 = X(i1 + 1)
                        y22 = Y(i1 + 1)
                    End If
                    ' Use a "box of uncertainty" around the current line segment
                    ' for quick pre-filtering.
                    If x21 < x22 Then
                        lineBox.MinX = x21
                        lineBox.MaxX = x22
                    Else
                        lineBox.MinX = x22
                        lineBox.MaxX = x21
                    End If
                    If y21 < y22 Then
                        lineBox.MinY = y21
                        lineBox.MaxY = y22
                    Else
                        lineBox.MinY = y22
                        lineBox.MaxY = y21
                    End If

                    ' The segment's box is grown by the current best distance before testing.
                    ' Since that distance only shrinks, the filter tightens as the scan goes on
                    ' and skips segments that cannot improve the minimum.
                    If BoxOverlap(lineBox, shapeBox, DistanceToPoint) Then
                        ' Initial part of distance formula.
                        Dim thisDist2 As Double = (x21 - XP) * (x21 - XP) + (y21 - YP) * (y21 - YP)
                        ' If this line-segment start vertex is closer to the point
                        ' than any previous edge, remember that fact.
                        If (thisDist2 < maxDist2) Then
                            ' Only the start vertex of each segment is measured here. End vertices
                            ' are covered as the start of the next segment or by the zero-length
                            ' closing segment.
                            maxDist2 = thisDist2
                            DistanceToPoint = Math.Sqrt(maxDist2)
                        End If

                        ' Compute distance from point to line segment.
                        Dim p1 As SE_POINT
                        p1.X = x21
                        p1.Y = y21
                        Dim p2 As SE_POINT
                        p2.X = x22
                        p2.Y = y22
                        Dim t As SE_POINT
                        t.X = XP
                        t.Y = YP
                        Dim line As SE_POINT
                        line.X = p2.X - p1.X
                        line.Y = p2.Y - p1.Y
                        Dim lineLen2 As Double = line.X * line.X + line.Y * line.Y
                        ' The zero-length case covers a repeated closing vertex and the open-line
                        ' end segment; the start-vertex check above has already handled both.
                        If (lineLen2 <= 0.0) Then
                            ' This case applies when we have repeated the last point
                            ' of a closed polygon; we want to ignore this line segment
                            ' because it results in a distance of zero which isn't
                            ' necessarily what we want.
                        Else
                            Dim v As SE_POINT
                            v.X = t.X - p1.X
                            v.Y = t.Y - p1.Y
                            ' z is the 2-D cross product of the segment and the vector to the
                            ' point, so |z|/len is the perpendicular distance. For segment
                            ' (0,0)-(10,0) and point (4,3): z=30, lineLen2=100, perpDist2=9, dp=4,
                            ' which lies within 0..10, so the distance is 3.
                            Dim z As Double = line.X * v.Y - line.Y * v.X
                            Dim zsq As Double = z * z
                            ' We now know the distance we have to move perpendicular to the line
                            ' to intersect the point. If the "foot" of that perpendicular is within
                            ' the bounds of the line segment, we have a special case; distance is the
                            ' perpendicular distance from the point to the line.
                            Dim perpDist2 As Double = zsq / lineLen2
                            If (perpDist2 < maxDist2) Then
                                ' Determine if point is within the "bounds" of the line segment
                                ' by dotting two vectors along the line direction.
                                Dim len As Double = System.Math.Sqrt(lineLen2)
                                ' dp is the projection of the point onto the segment direction.
                                ' Only a foot of the perpendicular between 0 and len lies on the
                                ' segment; outside that range the nearest point is an endpoint,
                                ' which the vertex checks already cover.
                                Dim dp As Double = (v.X * line.X + v.Y * line.Y) / len
                                If dp >= 0.0 And dp <= len Then
                                    ' In current bounds, and a new minimum distance.
                                    maxDist2 = perpDist2
                                    DistanceToPoint = System.Math.Abs(z) / len
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ShowError("shape.DistanceTo", Nothing, False)
        End Try
    End Function

    ''' <summary>
    ''' Smallest distance between the edges of two shapes, capped at MaxDist*1.001. The result is
    ''' zero when any crossing is found. Each vertex of one shape is measured against each segment
    ''' of the other, in both directions, which is sufficient because two segments that do not cross
    ''' are closest at an endpoint of one of them. The cost grows with the product of the two point
    ''' counts.
    ''' </summary>
    Friend Function DistanceTo(ByVal MaxDist As Double, ByVal Espoligono1 As Boolean, ByVal NumPartes1 As Integer, ByVal NumPuntos1 As Integer, ByVal Partes1() As Integer, ByVal X1() As Double, ByVal Y1() As Double, ByVal Espoligono2 As Boolean, ByVal NumPartes2 As Integer, ByVal NumPuntos2 As Integer, ByVal Partes2() As Integer, ByVal X2() As Double, ByVal Y2() As Double) As Double
        Try
            ' Crossing segments would otherwise be measured only at their vertices and could
            ' report a positive distance, so crossings are tested first. The tolerance is derived
            ' from the largest coordinate of the two shapes.
            Dim tolerancia As Double = getToleranciaGenerica(NumPartes1, NumPuntos1, Partes1, X1, Y1, NumPartes2, NumPuntos2, Partes2, X2, Y2)
            Dim cutting As Points = GetCortes(NumPartes1, NumPuntos1, Partes1, X1, Y1, NumPartes2, NumPuntos2, Partes2, X2, Y2, tolerancia, tolerancia)
            ' A Nothing result from GetCortes, which it returns after an internal failure, does
            ' not stop the routine; the edge scan simply runs.
            If cutting IsNot Nothing AndAlso cutting.Count > 0 Then
                DistanceTo = 0
                Exit Function
            End If

            ' Grow the search envelope very slightly to make sure we get
            ' things on the boundary.
            DistanceTo = MaxDist * 1.001
            Dim maxDist2 As Double = DistanceTo * DistanceTo
            Dim part1 As Integer
            Dim i11, i21 As Integer
            Dim x11, y11 As Double
            Dim x12, y12 As Double
            Dim lineBox As SE_ENVELOPE
            Dim part2 As Integer
            Dim i12, i22 As Integer
            Dim x21, y21 As Double
            Dim x22, y22 As Double
            Dim lineBox2 As SE_ENVELOPE
            ' Segments of shape 1 are built with the same closing rules as in DistanceToPoint: a
            ' polygon wraps to the part's first vertex, and an open line ends in a zero-length
            ' segment.
            For part1 = 0 To NumPartes1 - 1
                If (part1 = NumPartes1 - 1) Then
                    i21 = NumPuntos1 - 1
                Else
                    i21 = Partes1(part1 + 1) - 1
                End If
                For i11 = Partes1(part1) To i21
                    x11 = X1(i11)
                    y11 = Y1(i11)

                    If (i11 = i21) Then
                        If (Espoligono1) Then
                            x12 = X1(Partes1(part1))
                            y12 = Y1(Partes1(part1))
                        Else
                            x12 = x11
                            y12 = y11
                        End If
                    Else
                        x12 = X1(i11 + 1)
                        y12 = Y1(i11 + 1)
                    End If
                    ' Use a "box of uncertainty" around the current line segment
                    ' for quick pre-filtering.
                    lineBox = New SE_ENVELOPE
                    lineBox.MinX = Math.Min(x11, x12)
                    lineBox.MaxX = Math.Max(x11, x12)
                    lineBox.MinY = Math.Min(y11, y12)
                    lineBox.MaxY = Math.Max(y11, y12)

                    ' Each shape-1 segment is paired with every shape-2 segment, using the same
                    ' per-part ranges and closing rules.
                    For part2 = 0 To NumPartes2 - 1
                        If (part2 = NumPartes2 - 1) Then
                            i22 = NumPuntos2 - 1
                        Else
                            i22 = Partes2(part2 + 1) - 1
                        End If
                        For i12 = Partes2(part2) To i22
                            x21 = X2(i12)
                            y21 = Y2(i12)

                            If (i12 = i22) Then
                                If (Espoligono2) Then
                                    x22 = X2(Partes2(part2))
                                    y22 = Y2(Partes2(part2))
                                Else
                                    x22 = x21
                                    y22 = y21
                                End If
                            Else
                                x22 = X2(i12 + 1)
                                y22 = Y2(i12 + 1)
                            End If

                            ' Use a "box of uncertainty" around the current line segment
                            ' for quick pre-filtering.
                            If x21 < x22 Then
                                lineBox2.MinX = x21
                                lineBox2.MaxX = x22
                            Else
                                lineBox2.MinX = x22
                                lineBox2.MaxX = x21
                            End If
                            If y21 < y22 Then
                                lineBox2.MinY = y21
                                lineBox2.MaxY = y22
                            Else
                                lineBox2.MinY = y22
                                lineBox2.MaxY = y21
                            End If

                            ' Pairs whose boxes are farther apart than the current best distance
                            ' in X or Y are skipped without measuring.
                            If BoxOverlap(lineBox2, lineBox, DistanceTo) Then
                                ' Initial part of distance formula.
                                Dim thisDist2 As Double = (x21 - x11) * (x21 - x11) + (y21 - y11) * (y21 - y11)
                                ' If this line-segment start vertex is closer to the point
                                ' than any previous edge, remember that fact.
                                If (thisDist2 < maxDist2) Then
                                    ' Vertex-to-vertex distance between the two segments' start
                                    ' points.
                                    maxDist2 = thisDist2
                                    DistanceTo = System.Math.Sqrt(maxDist2)
                                End If

                                ' Compute distance from point to line segment.
                                Dim p1, p2, t As New Point

                                ' Start vertex of the shape-1 segment against the shape-2 segment.
                                p1.X = x21
                                p1.Y = y21
                                p2.X = x22
                                p2.Y = y22
                                t.X = x11
                                t.Y = y11
                                Dim line As New Point
                                line.X = p2.X - p1.X
                                line.Y = p2.Y - p1.Y
                                Dim lineLen2 As Double = line.X * line.X + line.Y * line.Y
                                If (lineLen2 <= 0.0) Then
                                    ' This case applies when we have repeated the last point
                                    ' of a closed polygon; we want to ignore this line segment
                                    ' because it results in a distance of zero which isn't
                                    ' necessarily what we want.
                                Else
                                    Dim v As New Point
                                    v.X = t.X - p1.X
                                    v.Y = t.Y - p1.Y
                                    Dim z As Double = line.X * v.Y - line.Y * v.X
                                    Dim zsq As Double = z * z
                                    ' We now know the distance we have to move perpendicular to the line
                                    ' to intersect the point. If the "foot" of that perpendicular is within
                                    ' the bounds of the line segment, we have a special case; distance is the
                                    ' perpendicular distance from the point to the line.
                                    Dim perpDist2 As Double = zsq / lineLen2
                                    If (perpDist2 < maxDist2) Then
                                        ' Determine if point is within the "bounds" of the line segment
                                        ' by dotting two vectors along the line direction.
                                        Dim len As Double = System.Math.Sqrt(lineLen2)
                                        Dim dp As Double = (v.X * line.X + v.Y * line.Y) / len
                                        If dp >= 0.0 And dp <= len Then
                                            ' In current bounds, and a new minimum distance.
                                            maxDist2 = perpDist2
                                            DistanceTo = System.Math.Abs(z) / len
                                        End If
                                    End If
                                End If

                                ' Compute distance from point to line segment.
                                p1.X = x11
                                ' The reverse test: start vertex of the shape-2 segment against
                                ' the shape-1 segment. Together with the pass above, every vertex
                                ' of each shape is measured against every segment of the other.
                                p1.Y = y11
                                p2.X = x12
                                p2.Y = y12
                                t.X = x21
                                t.Y = y21
                                line.X = p2.X - p1.X
                                line.Y = p2.Y - p1.Y
                                lineLen2 = line.X * line.X + line.Y * line.Y
                                If (lineLen2 <= 0.0) Then
                                    ' This case applies when we have repeated the last point
                                    ' of a closed polygon; we want to ignore this line segment
                                    ' because it results in a distance of zero which isn't
                                    ' necessarily what we want.
                                Else
                                    Dim v As New Point

                                    v.X = t.X - p1.X
                                    v.Y = t.Y - p1.Y
                                    Dim z As Double = line.X * v.Y - line.Y * v.X
                                    Dim zsq As Double = z * z
                                    ' We now know the distance we have to move perpendicular to the line
                                    ' to intersect the point. If the "foot" of that perpendicular is within
                                    ' the bounds of the line segment, we have a special case; distance is the
                                    ' perpendicular distance from the point to the line.
                                    Dim perpDist2 As Double = zsq / lineLen2
                                    If (perpDist2 < maxDist2) Then
                                        ' Determine if point is within the "bounds" of the line segment
                                        ' by dotting two vectors along the line direction.
                                        Dim len As Double = System.Math.Sqrt(lineLen2)
                                        Dim dp As Double = (v.X * line.X + v.Y * line.Y) / len
                                        If dp >= 0.0 And dp <= len Then
                                            ' In current bounds, and a new minimum distance.
                                            maxDist2 = perpDist2
                                            DistanceTo = System.Math.Abs(z) / len
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next

                Next
            Next
        Catch ex As Exception
            ShowError("shape.DistanceTo", Nothing, False)
        End Try
    End Function

    ''' <summary>
    ''' Finds crossing points of two shapes using a Tramificador.Tramifica engine. Each returned
    ''' piece has its first and last points recorded once, by exact coordinate equality, together
    ''' with flags for the piece types 1, 2 and 3 reported by GetTramo. A point is returned when it
    ''' carries at least two different types. Returns Nothing on failure, after reporting it.
    ''' </summary>
    Friend Function GetCortes(ByVal NumPartes1 As Integer, ByVal NumPuntos1 As Integer, ByVal Partes1() As Integer, ByVal X1 As Double(), ByVal Y1 As Double(), ByVal NumPartes2 As Integer, ByVal NumPuntos2 As Integer, ByVal Partes2() As Integer, ByVal X2 As Double(), ByVal Y2 As Double(), ByVal Tolerancia As Double, ByVal Precision As Double) As Points

        Dim es As Tramificador.Tramifica
        Dim tipoTramo As Integer
        Try
            es = New Tramificador.Tramifica
            es.Precision = Precision
            es.TolPuntos = Tolerancia
            es.TolLineas = Tolerancia
            es.TolRedondeo = 0
            ' Both shapes share an offset equal to the rounded first coordinate of shape 1.
            es.XOffset = Math.Round(X1(0))
            es.YOffset = Math.Round(Y1(0))

            ' The shapes are added under ids 1 and 2, passing the first element of each array.
            ' Both shapes need at least one part and one point, or reading element 0 throws.
            Dim afid As Integer = es.AddPoliLinea(1, NumPartes1, NumPuntos1, Partes1(0), X1(0), Y1(0))
            afid = es.AddPoliLinea(2, NumPartes2, NumPuntos2, Partes2(0), X2(0), Y2(0))
            ' The result code from executing the engine drives the loop below, which keeps reading
            ' pieces while the code says a piece is available.
            afid = es.EjecutaTramificacion()
            Dim x(10), y(10) As Double
            Dim d1(10), d2(10), i(10) As Boolean
            Dim npin As Integer = 0
            Dim ipin, Partes(5), Longitud As Integer
            Dim xpts(100), ypts(100) As Double
            Dim XCorte, YCorte As Double
            Dim condicion As Boolean, tx As Integer

            ' tx and Longitud go in as the current capacities and come back as the sizes the piece
            ' actually needs.
            While afid = Tramificador.Tramifica.Resultados.Tramo
                tx = modCadenas.UBound(Partes, 0)
                Longitud = modCadenas.UBound(xpts, 0)
                afid = es.GetTramo(tipoTramo, tx, Longitud, Partes(0), xpts(0), ypts(0))
                ' When the buffers are too small, they are enlarged to the reported sizes plus one
                ' and the same piece is requested once more.
                If afid = Tramificador.Tramifica.Resultados.MemoriaInsuficiente Then
                    If tx > modCadenas.UBound(Partes, 0) Then
                        ReDim Partes(tx + 1)
                    End If
                    If Longitud > modCadenas.UBound(xpts, 0) Then
                        ReDim xpts(Longitud + 1)
                        ReDim ypts(Longitud + 1)
                    End If
                    afid = es.GetTramo(tipoTramo, tx, Longitud, Partes(0), xpts(0), ypts(0))
                End If
                If afid = Tramificador.Tramifica.Resultados.Tramo Then
                    ' he encontrado un punto de intersección
                    XCorte = xpts(0)
                    YCorte = ypts(0)
                    ' Duplicate points are detected by exact equality, so points that differ only
                    ' by rounding are kept as separate entries. Index 0 of x and y is never used;
                    ' entries start at 1.
                    condicion = False
                    ' Exit For leaves ipin on the matching entry, so the flags set below land on
                    ' the existing point rather than on a new one.
                    For ipin = 1 To npin
                        If x(ipin) = XCorte And y(ipin) = YCorte Then
                            condicion = True
                            Exit For
                        End If
                    Next
                    If Not condicion Then
                        npin += 1
                        ' The point arrays start with 11 slots and grow to npin+5 whenever they
                        ' fill up, keeping the values already stored.
                        If npin > modCadenas.UBound(x, 0) Then
                            ReDim Preserve x(npin + 5)
                            ReDim Preserve y(npin + 5)
                            ReDim Preserve d1(npin + 5)
                            ReDim Preserve d2(npin + 5)
                            ReDim Preserve i(npin + 5)
                        End If
                        ipin = npin
                        x(ipin) = XCorte
                        y(ipin) = YCorte
                    End If

                    ' The same piece type is flagged on both its first and last point, so a point
                    ' shared by pieces of different types collects more than one flag.
                    If tipoTramo = 1 Then 'es punto de inicio o final de tramo
                        d1(ipin) = True
                    ElseIf tipoTramo = 2 Then
                        d2(ipin) = True
                    ElseIf tipoTramo = 3 Then
                        i(ipin) = True
                    End If

                    ' Ahora verificamos el punto final del Tramo.
                    condicion = False
                    ' The last point of the piece is xpts(Longitud-1), recorded with the same
                    ' de-duplication and growth as the first point.
                    For ipin = 1 To npin
                        If x(ipin) = xpts(Longitud - 1) And y(ipin) = ypts(Longitud - 1) Then
                            condicion = True
                            Exit For
                        End If
                    Next
                    If Not condicion Then
                        npin += 1
                        If npin > modCadenas.UBound(x, 0) Then
                            ReDim Preserve x(npin + 5)
                            ReDim Preserve y(npin + 5)
                            ReDim Preserve d1(npin + 5)
                            ReDim Preserve d2(npin + 5)
                            ReDim Preserve i(npin + 5)
                        End If
                        ipin = npin
                        x(ipin) = xpts(Longitud - 1)
                        y(ipin) = ypts(Longitud - 1)
                    End If
                    If tipoTramo = 1 Then 'es punto de inicio o final de tramo
                        d1(ipin) = True
                    ElseIf tipoTramo = 2 Then
                        d2(ipin) = True
                    ElseIf tipoTramo = 3 Then
                        i(ipin) = True
                    End If
                End If
            End While

            ' Example: a point that ends a type-1 piece and starts a type-2 piece has d1 and d2
            ' set, so it is returned. A point seen only on type-3 pieces is not returned here.
            GetCortes = New Points
            For If1 As Integer = 1 To npin
                If d1(If1) And d2(If1) Or d1(If1) And i(If1) Or d2(If1) And i(If1) Then
                    Dim nCortes As New Point
                    nCortes.X = x(If1)
                    nCortes.Y = y(If1)
                    GetCortes.Add(nCortes, "")
                End If
            Next
            ' si el resultado es una solución vacía
            ' añadimos el punto de cruce obtenido
            If GetCortes.Count = 0 Then
                ' When no point qualifies, the first point flagged with type 3 is returned on its
                ' own, so a single crossing still shows up.
                For If1 As Integer = 1 To npin
                    If i(If1) Then
                        Dim nCortes As New Point
                        nCortes.X = x(If1)
                        nCortes.Y = y(If1)
                        GetCortes.Add(nCortes, "")
                        Exit For
                    End If
                Next

            End If
            ' The engine's data is cleared before the reference is dropped.
            es.Clear()
            es = Nothing
        Catch ex As Exception
            ' On failure, Nothing is returned instead of an empty collection, so callers must
            ' handle both results.
            If Not es Is Nothing Then es = Nothing
            GetCortes = Nothing
            ShowError("geomShapeLib.GetCortes", Nothing, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns True unless the two envelopes are separated by more than Tolerancia along either
    ''' axis. Touching boxes count as overlapping because each test is strict. For X ranges 0..2 and
    ''' 3..5, the result is False with tolerance 0 and True with tolerance 1.5, since 3 &gt; 3.5 is
    ''' false. If an error occurs, True is returned so that callers keep the candidate instead of
    ''' skipping it.
    ''' </summary>
    Friend Function BoxOverlap(ByRef Box1 As SE_ENVELOPE, ByRef Box2 As SE_ENVELOPE, Optional ByVal Tolerancia As Double = 0) As Boolean
        Try
            BoxOverlap = True
            If (Box1.MinY > Box2.MaxY + Tolerancia) Then
                BoxOverlap = False
                Exit Function
            End If
            If (Box2.MinY > Box1.MaxY + Tolerancia) Then
                BoxOverlap = False
                Exit Function
            End If
            If (Box1.MinX > Box2.MaxX + Tolerancia) Then
                BoxOverlap = False
                Exit Function
            End If
            If (Box2.MinX > Box1.MaxX + Tolerancia) Then
                BoxOverlap = False
                Exit Function
            End If
            BoxOverlap = True
        Catch ex As Exception
            BoxOverlap = True
            ShowError("geomShapeLib.BoxOverlap", Nothing, False)
        End Try
    End Function

    ''' <summary>
    ''' Same test for Rectangle: Bottom and Top play the roles of MinY and MaxY, and Left and Right
    ''' those of MinX and MaxX, with the same strict comparisons and True on error.
    ''' </summary>
    Friend Function BoxOverlap(ByRef Box1 As Rectangle, ByRef Box2 As Rectangle, Optional ByVal Tolerancia As Double = 0) As Boolean
        Try
            BoxOverlap = True
            If (Box1.Bottom > Box2.Top + Tolerancia) Then
                BoxOverlap = False
                Exit Function
            End If
            If (Box2.Bottom > Box1.Top + Tolerancia) Then
                BoxOverlap = False
                Exit Function
            End If
            If (Box1.Left > Box2.Right + Tolerancia) Then
                BoxOverlap = False
                Exit Function
            End If
            If (Box2.Left > Box1.Right + Tolerancia) Then
                BoxOverlap = False
                Exit Function
            End If
            BoxOverlap = True
        Catch ex As Exception
            BoxOverlap = True
            ShowError("geomShapeLib.BoxOverlap", Nothing, False)
        End Try
    End Function

    ''' <summary>
    ''' Crossing points of two shapes passed as Object and read through late binding from their
    ''' Parts member; Rectangle arguments are first converted to polygons. Returns an empty
    ''' collection when the envelopes do not overlap, the GetCortes result otherwise, and Nothing on
    ''' any exception, without calling ShowError.
    ''' </summary>
    Friend Function GetCrossings(ByVal shape1 As Object, ByVal shape2 As Object) As Points
        Try
            If (TypeOf shape1 Is Rectangle) Then shape1 = GeomShapeLib.ExtentAsPolygon(CType(shape1, Rectangle))
            If (TypeOf shape2 Is Rectangle) Then shape2 = GeomShapeLib.ExtentAsPolygon(CType(shape2, Rectangle))

            GetCrossings = New Points
            ' The empty collection is created before the envelope test, so shapes that are far
            ' apart yield an empty result rather than Nothing.
            If Not GeomShapeLib.ShapeBoxOverlap(shape1, shape2, 0) Then Exit Function

            Dim NumPartes1, NumPuntos1 As Integer
            Dim Partes1(5) As Integer
            Dim X1(100), Y1(100) As Double
            Dim NumPartes2, NumPuntos2 As Integer
            Dim Partes2(5) As Integer
            Dim X2(100), Y2(100) As Double
            ' The arrays declared above are replaced by the ones read from the shapes, so their
            ' initial sizes do not limit the input.
            NumPartes1 = shape1.Parts.NumPartes
            NumPuntos1 = shape1.Parts.NumPuntos
            Partes1 = shape1.Parts.Partes
            X1 = shape1.parts.X
            Y1 = shape1.parts.Y
            NumPartes2 = shape2.Parts.NumPartes
            NumPuntos2 = shape2.Parts.NumPuntos
            Partes2 = shape2.Parts.Partes
            X2 = shape2.parts.X
            Y2 = shape2.parts.Y

            ' The same derived value is used for both tolerance and precision, as DistanceTo does.
            Dim Tolerancia As Double = getToleranciaGenerica(NumPartes1, NumPuntos1, Partes1, X1, Y1, NumPartes2, NumPuntos2, Partes2, X2, Y2)
            GetCrossings = GetCortes(NumPartes1, NumPuntos1, Partes1, X1, Y1, NumPartes2, NumPuntos2, Partes2, X2, Y2, Tolerancia, Tolerancia)
        Catch ex As Exception
            GetCrossings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Derives a tolerance from the largest coordinate value of both shapes: the maximum is divided
    ''' by 1e10 and cut after its first non-zero decimal digit. For a maximum of 500000 the result
    ''' is 0.00005; for 1234567 it is 0.0001. Returns -1 on failure.
    ''' </summary>
    Private Function getToleranciaGenerica(ByVal NumPartes1 As Integer, ByVal NumPuntos1 As Integer, ByVal Partes1() As Integer, ByVal X1 As Double(), ByVal Y1 As Double(), ByVal NumPartes2 As Integer, ByVal NumPuntos2 As Integer, ByVal Partes2() As Integer, ByVal X2 As Double(), ByVal Y2 As Double()) As Double
        Try
            Dim LongMayor As Double
            Dim I As Integer
            ' The maximum starts at 0, so negative coordinates never raise it, and if every
            ' coordinate is zero or below the tolerance is 0.
            For I = 0 To NumPuntos1 - 1
                If LongMayor < X1(I) Then LongMayor = X1(I)
                If LongMayor < Y1(I) Then LongMayor = Y1(I)
            Next
            For I = 0 To NumPuntos2 - 1
                If LongMayor < X2(I) Then LongMayor = X2(I)
                If LongMayor < Y2(I) Then LongMayor = Y2(I)
            Next

            ' Twenty fixed decimals are enough to show the first significant digit for any maximum
            ' of about 1 or more.
            LongMayor = LongMayor / 10000000000
            Dim Texto0 As String = LongMayor.ToString("0.00000000000000000000")
            ' InStr is 1-based, so this position, read as a 0-based index, points at the first
            ' digit after the separator. The separator comes from the current culture so that the
            ' search matches the formatted text.
            Dim PuntoEnPos As String = InStr(Texto0, System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, General.CompareMethod.Binary)
            For I = PuntoEnPos To Texto0.Length - 1
                If New String(Texto0.ToCharArray(I, 1)) <> "0" Then
                    Texto0 = Left(Texto0, I + 1)
                    Exit For
                End If
            Next
            ' The truncated text is converted back to Double by implicit conversion, which also
            ' uses the current culture.
            getToleranciaGenerica = Texto0
        Catch ex As Exception
            getToleranciaGenerica = -1
        End Try
    End Function
    ''' <summary>
    ''' Removes leading '0' and space characters but always keeps at least the last character, so
    ''' "00120" gives "120" and "000" gives "0".
    ''' </summary>
    Public Function NoCeros(ByVal texto As String) As String
        Dim pasada As Integer
        Dim longitud As Integer
        Dim car As String

        longitud = Len(texto)
        ' Strings of one character or less are returned unchanged.
        If longitud <= 1 Then
            NoCeros = texto
        Else
            longitud = longitud - 1
            ' The scan stops one character before the end, which guarantees that the final
            ' character is never stripped.
            For pasada = 1 To longitud
                car = Mid(texto, pasada, 1)
                If car <> "0" And car <> " " Then
                    ' Keeps everything from the first character that is neither zero nor space.
                    ' For "00120", pasada=3 and Right(texto, 4-3+2) returns "120".
                    NoCeros = Right(texto, longitud - pasada + 2)
                    Exit Function
                End If
            Next pasada
            NoCeros = Right(texto, 1)
        End If
    End Function
End Module
