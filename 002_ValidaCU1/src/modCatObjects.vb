' Geometry helpers for shapes held as parallel arrays: part start indices, X and Y. They turn an
' envelope into a closed rectangle ring, measure an extent, offset a shape by a distance, and find
' point-to-shape and shape-to-shape distances. They also find crossing points and test boxes for
' overlap. DistanceTo and GetCrossings both call getToleranciaGenerica to scale a tolerance from
' the coordinates, then pass it to GetCortes, which splits both shapes with a Tramifica object.
' The distance routines use BoxOverlap to skip segment pairs that are too far apart. Errors are
' reported through modTrazas.ShowError, and the member returns a default value instead of
' throwing.
Imports CatObjects
Imports System

Module modCatObjects
    Friend G_Paquete As Object
    Public G_DirectorioTemporal As String

    ''' <summary>
    ''' Fills the caller's arrays with a closed five-point ring of one part. It runs from the
    ''' lower-left corner to the upper-left, upper-right and lower-right corners, then back to the
    ''' start. For example, MinX=0, MinY=0, MaxX=2, MaxY=1 gives (0,0),(0,1),(2,1),(2,0),(0,0).
    ''' Partes needs at least one slot and X and Y at least five. If they are smaller, the index
    ''' error is caught and reported, and the arrays are left partly written.
    ''' </summary>
    Public Sub RectanguloAsPolygon(ByRef Extent As declaresSDE.SE_ENVELOPE, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double)
        Try
            ' The single part begins at point index 0.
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
            ' The fifth point repeats the first, so the ring is explicitly closed.
            X(4) = Extent.MinX
            Y(4) = Extent.MinY
        Catch ex As System.Exception
            Call modTrazas.ShowError("SDE_General.RectanguloAsPolygon", , False)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the same closed five-point ring as the Sub overload, but as a CatObjects.Polygon with
    ''' one Points part. It returns Nothing if anything fails.
    ''' </summary>
    Public Function RectanguloAsPolygon(ByRef Extent As declaresSDE.SE_ENVELOPE) As CatObjects.Polygon
        Try
            Dim ShapePrincipal As New CatObjects.Polygon
            Dim Parte As New CatObjects.Points
            Dim Punto As CatObjects.Point

            Punto = New CatObjects.Point
            Punto.X = Extent.MinX
            Punto.Y = Extent.MinY
            Call Parte.Add(Punto, "")

            Punto = New CatObjects.Point
            Punto.X = Extent.MinX
            Punto.Y = Extent.MaxY
            Call Parte.Add(Punto, "")

            Punto = New CatObjects.Point
            Punto.X = Extent.MaxX
            Punto.Y = Extent.MaxY
            Call Parte.Add(Punto, "")

            Punto = New CatObjects.Point
            Punto.X = Extent.MaxX
            Punto.Y = Extent.MinY
            Call Parte.Add(Punto, "")

            Punto = New CatObjects.Point
            Punto.X = Extent.MinX
            Punto.Y = Extent.MinY
            Call Parte.Add(Punto, "")

            ' Every corner is placed in one part, so the polygon has exactly one ring.
            Call ShapePrincipal.Parts.Add(Parte, "")

            RectanguloAsPolygon = ShapePrincipal
        Catch ex As System.Exception
            Call modTrazas.ShowError("SDE_General.RectanguloAsPolygon", , False)
            RectanguloAsPolygon = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the bounding envelope of the first NumPuntos points. NumPartes and Partes are not
    ''' read, so parts make no difference. For example, X={3,1,4} and Y={2,5,0} give MinX=1, MaxX=4,
    ''' MinY=0, MaxY=5.
    ''' </summary>
    Public Function PolygonAsExtent(ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double) As declaresSDE.SE_ENVELOPE
        Try

            ' All four bounds start from point 0, so there must be at least one point. With empty
            ' arrays the index error is reported, and the envelope keeps whatever fields were
            ' already set.
            PolygonAsExtent.MinX = X(0)
            PolygonAsExtent.MaxX = X(0)
            PolygonAsExtent.MinY = Y(0)
            PolygonAsExtent.MaxY = Y(0)

            Dim I As Integer
            For I = 1 To NumPuntos - 1
                If PolygonAsExtent.MinX > X(I) Then
                    PolygonAsExtent.MinX = X(I)
                End If
                If PolygonAsExtent.MaxX < X(I) Then
                    PolygonAsExtent.MaxX = X(I)
                End If
                If PolygonAsExtent.MinY > Y(I) Then
                    PolygonAsExtent.MinY = Y(I)
                End If
                If PolygonAsExtent.MaxY < Y(I) Then
                    PolygonAsExtent.MaxY = Y(I)
                End If
            Next I
        Catch ex As System.Exception
            Call modTrazas.ShowError("SDE_General.PolygonAsExtent", , False)
        End Try
    End Function
    ''' <summary>
    ''' Moves every vertex along its corner bisector, so that each edge ends up about Distancia away
    ''' from its original position. The results are written back over X and Y. Each part is treated
    ''' on its own, and a vertex's neighbours wrap around inside its part. TipoShape only matters at
    ''' the first and last vertex of a part whose ends do not coincide.
    ''' </summary>
    Public Sub ShapeParalela(ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double, ByVal TipoShape As CatObjects.declaresSDE.TiposObjetos, ByVal Distancia As Double)
        Try
            Dim N, P, Pi, Pa, Ps As Integer
            Dim aperturaAngulo As Double


            Dim bisectrizAnterior As declaresSDE.SE_POINT
            Dim bisectrizPosterior As declaresSDE.SE_POINT
            Dim vectorAnterior As declaresSDE.SE_POINT
            Dim vectorPosterior As declaresSDE.SE_POINT
            Dim vectorBisectriz As declaresSDE.SE_POINT
            Dim Puntoanterior As declaresSDE.SE_POINT
            Dim PuntoPosterior As declaresSDE.SE_POINT
            Dim puntoCentral As declaresSDE.SE_POINT
            Dim puntoParalelo As declaresSDE.SE_POINT


            ' New positions are gathered here and copied back only at the end. That way every
            ' neighbour read in the loop is still an original coordinate, not one that has already
            ' been moved.
            Dim XNuevo(NumPuntos - 1) As Double
            Dim YNuevo(NumPuntos - 1) As Double

            Call GeomShapeLib.FiltroRapido(NumPartes, NumPuntos, Partes, X, Y, 0.001)

            ' Pi is the first index of the part and Ps its last. The last part ends at
            ' NumPuntos-1; any other part ends just before the next part's start.
            For Pa = 1 To NumPartes

                Pi = Partes(Pa - 1)

                If Pa = NumPartes Then
                    Ps = NumPuntos - 1
                Else
                    Ps = Partes(Pa) - 1
                End If

                For P = Pi To Ps

                    puntoCentral.X = X(P)
                    puntoCentral.Y = Y(P)

                    ' At the first vertex, the previous neighbour is the part's last point. If
                    ' that point coincides with the first (a closed ring, within 1e-7), the point
                    ' before it is used instead. Otherwise a polyline keeps the last point, and
                    ' any other type uses the vertex itself, which gives a zero previous
                    ' direction.
                    If (P = Pi) Then


                        Puntoanterior.X = X(Ps)
                        Puntoanterior.Y = Y(Ps)

                        If DistanciaPuntos(Puntoanterior, puntoCentral) < 0.0000001 Then
                            Puntoanterior.X = X(Ps - 1)
                            Puntoanterior.Y = Y(Ps - 1)

                        Else
                            If TipoShape = CatObjects.declaresSDE.TiposObjetos.shpPolyline Then
                                Puntoanterior.X = X(Ps)
                                Puntoanterior.Y = Y(Ps)
                            Else

                                Puntoanterior.X = puntoCentral.X
                                Puntoanterior.Y = puntoCentral.Y
                            End If
                        End If


                    Else
                        Puntoanterior.X = X(P - 1)
                        Puntoanterior.Y = Y(P - 1)
                    End If

                    ' This mirrors the first-vertex rule. The next neighbour of the last vertex is
                    ' the part's first point, or the second point if the ring is closed. For a
                    ' non-polyline open part it is the vertex itself.
                    If P = Ps Then

                        PuntoPosterior.X = X(Pi)
                        PuntoPosterior.Y = Y(Pi)

                        If DistanciaPuntos(PuntoPosterior, puntoCentral) < 0.0000001 Then
                            PuntoPosterior.X = X(Pi + 1)
                            PuntoPosterior.Y = Y(Pi + 1)
                        Else

                            If TipoShape = CatObjects.declaresSDE.TiposObjetos.shpPolyline Then
                                PuntoPosterior.X = X(Pi)
                                PuntoPosterior.Y = Y(Pi)
                            Else

                                PuntoPosterior.X = puntoCentral.X
                                PuntoPosterior.Y = puntoCentral.Y
                            End If

                        End If

                    Else
                        PuntoPosterior.X = X(P + 1)
                        PuntoPosterior.Y = Y(P + 1)
                    End If

                    ' Unit vectors point from the vertex toward each neighbour. A neighbour closer
                    ' than 1e-10 gives a zero vector, so only the other edge decides the
                    ' direction.
                    vectorAnterior.X = Puntoanterior.X - puntoCentral.X
                    vectorAnterior.Y = Puntoanterior.Y - puntoCentral.Y
                    aperturaAngulo = System.Math.Sqrt(vectorAnterior.X * vectorAnterior.X + vectorAnterior.Y * vectorAnterior.Y)
                    If aperturaAngulo > 0.0000000001 Then
                        vectorAnterior.X = vectorAnterior.X / aperturaAngulo
                        vectorAnterior.Y = vectorAnterior.Y / aperturaAngulo
                    Else
                        vectorAnterior.X = 0
                        vectorAnterior.Y = 0
                    End If


                    vectorPosterior.X = PuntoPosterior.X - puntoCentral.X
                    vectorPosterior.Y = PuntoPosterior.Y - puntoCentral.Y
                    aperturaAngulo = System.Math.Sqrt(vectorPosterior.X * vectorPosterior.X + vectorPosterior.Y * vectorPosterior.Y)
                    If aperturaAngulo > 0.0000000001 Then
                        vectorPosterior.X = vectorPosterior.X / aperturaAngulo
                        vectorPosterior.Y = vectorPosterior.Y / aperturaAngulo
                    Else
                        vectorPosterior.X = 0
                        vectorPosterior.Y = 0
                    End If

                    ' The previous direction is turned +90 degrees and the next direction -90
                    ' degrees. Both then give the normal on the same side of the path.
                    bisectrizAnterior.X = -vectorAnterior.Y
                    bisectrizAnterior.Y = vectorAnterior.X

                    bisectrizPosterior.X = vectorPosterior.Y
                    bisectrizPosterior.Y = -vectorPosterior.X

                    vectorBisectriz.X = bisectrizAnterior.X + bisectrizPosterior.X
                    vectorBisectriz.Y = bisectrizAnterior.Y + bisectrizPosterior.Y


                    aperturaAngulo = System.Math.Sqrt(CDbl(vectorBisectriz.X * vectorBisectriz.X + vectorBisectriz.Y * vectorBisectriz.Y))

                    ' The summed normals cancel when the path doubles straight back, or when both
                    ' directions are zero. The vertex is then left where it is.
                    If aperturaAngulo < 0.0000000001 Then
                        XNuevo(P) = X(P)
                        YNuevo(P) = Y(P)
                    Else
                        vectorBisectriz.X = vectorBisectriz.X / aperturaAngulo
                        vectorBisectriz.Y = vectorBisectriz.Y / aperturaAngulo
                        ' The dot product of the unit bisector with an edge normal is the cosine
                        ' of half the corner. Dividing by it stretches the bisector, so the new
                        ' point sits Distancia from both edges and not only along the bisector.
                        ' The previous normal is used unless it is zero.
                        If (bisectrizAnterior.X <> 0 Or bisectrizAnterior.Y <> 0) Then

                            aperturaAngulo = (vectorBisectriz.X * bisectrizAnterior.X) + (vectorBisectriz.Y * bisectrizAnterior.Y)
                        Else
                            aperturaAngulo = (vectorBisectriz.X * bisectrizPosterior.X) + (vectorBisectriz.Y * bisectrizPosterior.Y)
                        End If


                        ' The cosine is clamped at 0.1, so a very sharp spike moves at most ten
                        ' times Distancia.
                        If aperturaAngulo < 0.1 Then
                            aperturaAngulo = 0.1
                        End If

                        vectorBisectriz.X = vectorBisectriz.X / aperturaAngulo
                        vectorBisectriz.Y = vectorBisectriz.Y / aperturaAngulo
                    End If

                    ' Subtracting moves the point to the left of the direction of travel when
                    ' Distancia is positive. For a corner (-1,0)->(0,0)->(0,1), the summed normal
                    ' is (1,-1), the cosine is 0.7071, and the stretched bisector is (1,-1). The
                    ' new point is therefore (-D, D), which is D from both edges.
                    puntoParalelo.X = puntoCentral.X - Distancia * vectorBisectriz.X
                    puntoParalelo.Y = puntoCentral.Y - Distancia * vectorBisectriz.Y

                    XNuevo(P) = puntoParalelo.X
                    YNuevo(P) = puntoParalelo.Y
                Next P
            Next Pa
            ' Only the first NumPuntos entries are copied back, replacing the originals.
            For N = 0 To NumPuntos - 1
                X(N) = XNuevo(N)
                Y(N) = YNuevo(N)
            Next N

        Catch ex As System.Exception
            Call modTrazas.ShowError("SDE_General.ShapeParalela", , False)
        End Try
    End Sub
    ''' <summary>
    ''' Euclidean distance between two points; for example, (0,0) and (3,4) give 5.
    ''' </summary>
    Public Function DistanciaPuntos(ByRef P1 As declaresSDE.SE_POINT, ByRef P2 As declaresSDE.SE_POINT) As Double
        Try
            Dim Dx As Double
            Dim Dy As Double
            Dx = P2.X - P1.X
            Dy = P2.Y - P1.Y
            DistanciaPuntos = System.Math.Sqrt(Dx * Dx + Dy * Dy)
        Catch ex As System.Exception
            Call modTrazas.ShowError("SDE_General.DistanciaPuntos", , False)
        End Try
    End Function

    Friend Function getRecordset(ByVal Tipoconexion As ConectionType) As RecordSet

    End Function

    ''' <summary>
    ''' Minimum distance from (XP,YP) to the segments of a shape. If nothing lies closer, the result
    ''' is maxDist*1.001. If an error is reported, the result is 0.
    ''' </summary>
    Friend Function DistanceToPoint(ByVal XP As Double, ByVal YP As Double, ByVal maxDist As Double, ByVal EsPoligono As Boolean, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes() As Integer, ByVal X() As Double, ByVal Y() As Double) As Double
        Try
            'Cálculo de la mínima distancia entre un punto y un objeto
            Dim PenW As declaresSDE.SE_ENVELOPE
            Dim P1 As Int32
            Dim inipart As Int32, finpart As Int32
            Dim Vx As Double, Vy As Double, perpx As Double, perpy As Double
            Dim Xa As Double, Ya As Double, Xb As Double, Yb As Double
            Dim dist2 As Double, Dp2 As Double

            ' The point is treated as a zero-size box, so BoxOverlap can reject segments whose box
            ' is farther away than the current best distance.
            PenW.MinX = XP : PenW.MaxX = XP
            PenW.MinY = YP : PenW.MaxY = YP
            ' dist2 holds the best distance found so far, as a plain distance, and Dp2 holds its
            ' square. Starting just above maxDist means any hit within maxDist replaces it.
            dist2 = maxDist * 1.001
            Dp2 = dist2 * dist2

            For P1 = 0 To NumPartes - 1
                If P1 = NumPartes - 1 Then
                    finpart = NumPuntos - 1
                Else
                    finpart = Partes(P1 + 1) - 1
                End If

                For inipart = Partes(P1) To finpart
                    Xa = X(inipart) : Ya = Y(inipart)
                    ' The last vertex of a polygon part joins back to the part's first vertex. For
                    ' a polyline it becomes a zero-length segment, so only its endpoint test runs
                    ' and that vertex is still checked.
                    If inipart = finpart Then
                        If EsPoligono Then
                            Xb = X(Partes(P1)) : Yb = Y(Partes(P1))
                        Else
                            Xb = Xa : Yb = Ya
                        End If
                    Else
                        Xb = X(inipart + 1) : Yb = Y(inipart + 1)
                    End If
                    Dim Pen2 As declaresSDE.SE_ENVELOPE
                    If Xa < Xb Then
                        Pen2.MinX = Xa : Pen2.MaxX = Xb
                    Else
                        Pen2.MinX = Xb : Pen2.MaxX = Xa
                    End If
                    If Ya < Yb Then
                        Pen2.MinY = Ya : Pen2.MaxY = Yb
                    Else
                        Pen2.MinY = Yb : Pen2.MaxY = Ya
                    End If
                    ' The box tolerance is the current best distance. It shrinks as closer hits
                    ' are found, so later segments are filtered more tightly.
                    If BoxOverlap(Pen2, PenW, dist2) Then
                        'test p1 endpoint
                        Dim DpExtremo As Double = (Xa - XP) * (Xa - XP) + (Ya - YP) * (Ya - YP)
                        ' Only the start vertex of each segment is tested as an endpoint. The end
                        ' vertex is tested as the start of the following segment.
                        If DpExtremo < Dp2 Then
                            Dp2 = DpExtremo
                            dist2 = System.Math.Sqrt(Dp2)
                        End If
                        ' Find the vector from v to w. Calculate the squared distance and
                        ' the projection term.
                        Dim V1, V2, P As declaresSDE.SE_POINT
                        V1.X = Xa : V1.Y = Ya
                        V2.X = Xb : V2.Y = Yb
                        P.X = XP : P.Y = YP
                        Vx = V2.X - V1.X
                        Vy = V2.Y - V1.Y
                        Dim len2 As Double = Vx * Vx + Vy * Vy
                        If len2 > 0 Then
                            ' Find the perpendicular vector from v to w. 
                            perpx = P.X - V1.X
                            perpy = P.Y - V1.Y
                            ' The cross product of the segment vector with the vector to the
                            ' point, squared and divided by the squared length, gives the squared
                            ' distance to the infinite line.
                            Dim perpdot As Double = ((Vx * perpy) - (Vy * perpx))
                            Dim DD As Double = perpdot * perpdot
                            Dim d2 As Double = DD / len2
                            If d2 < Dp2 Then
                                'Calculamos el sentido del vector
                                Dim argx As Double = perpx * Vx + perpy * Vy
                                Dim lenV As Double = System.Math.Sqrt(len2)
                                Dim cc As Double = argx / lenV
                                ' The line distance counts only if the foot of the perpendicular
                                ' falls on the segment. cc is the projection length along the
                                ' segment. For segment (0,0)-(4,0) and point (1,3): perpdot=12,
                                ' d2=9, cc=1, which lies within [0,4], so the distance becomes 3.
                                If cc >= 0 And cc <= lenV Then
                                    Dp2 = d2
                                    dist2 = System.Math.Abs(perpdot) / lenV
                                End If
                            End If
                        End If
                    End If
                Next inipart
            Next P1

            DistanceToPoint = dist2
        Catch ex As System.Exception
            Call modTrazas.ShowError("shape.DistanceTo", , False)
        End Try
    End Function

    ''' <summary>
    ''' Minimum distance between two shapes, capped at MaxDist * 1.001 when nothing is closer. It is
    ''' 0 when GetCortes finds any point. On failure the error is reported and 0 is returned, the
    ''' same as touching.
    ''' </summary>
    Friend Function DistanceTo(ByVal MaxDist As Double, ByVal Espoligono1 As Boolean, ByVal NumPartes1 As Integer, ByVal NumPuntos1 As Integer, ByVal Partes1() As Integer, ByVal X1() As Double, ByVal Y1() As Double, ByVal Espoligono2 As Boolean, ByVal NumPartes2 As Integer, ByVal NumPuntos2 As Integer, ByVal Partes2() As Integer, ByVal X2() As Double, ByVal Y2() As Double) As Double
        Try
            'Ver si las dos líneas se cruzan o no
            Dim Tolerancia As Double
            ' The tolerance is scaled from the largest coordinate of the two shapes, so GetCortes
            ' uses a tolerance relative to the data's magnitude.
            Tolerancia = getToleranciaGenerica(NumPartes1, NumPuntos1, Partes1, X1, Y1, NumPartes2, NumPuntos2, Partes2, X2, Y2)
            Dim Puntos As CatObjects.Points
            Puntos = GetCortes(NumPartes1, NumPuntos1, Partes1, X1, Y1, NumPartes2, NumPuntos2, Partes2, X2, Y2, Tolerancia, Tolerancia)
            ' If GetCortes returns no points, or returns Nothing on error, the code goes on to the
            ' segment-by-segment search.
            If Puntos IsNot Nothing AndAlso Puntos.Count > 0 Then
                DistanceTo = 0
                Exit Function
            End If
            'Cálculo de la mínima distancia entre dos objetos
            Dim P1 As Int32, P2 As Int32
            Dim inipart1 As Int32, finpart1 As Int32, Inipart2 As Int32, Finpart2 As Int32
            Dim Xa As Double, Ya As Double, Xb As Double, Yb As Double
            Dim dist2 As Double, Dp2 As Double

            ' As in DistanceToPoint, dist2 is the best distance so far and Dp2 its square. Both
            ' start just above MaxDist.
            dist2 = MaxDist * 1.001
            Dp2 = dist2 * dist2

            For P1 = 0 To NumPartes1 - 1
                If P1 = NumPartes1 - 1 Then
                    finpart1 = NumPuntos1 - 1
                Else
                    finpart1 = Partes1(P1 + 1) - 1
                End If

                For inipart1 = Partes1(P1) To finpart1
                    Xa = X1(inipart1) : Ya = Y1(inipart1)

                    ' A polygon part closes back to its first vertex. For a polyline, the last
                    ' vertex forms a zero-length segment, so it is still tested.
                    If inipart1 = finpart1 Then
                        If Espoligono1 Then
                            Xb = X1(Partes1(P1)) : Yb = Y1(Partes1(P1))
                        Else
                            Xb = Xa : Yb = Ya
                        End If
                    Else
                        Xb = X1(inipart1 + 1) : Yb = Y1(inipart1 + 1)
                    End If
                    ' The box of the first shape's segment is built once here and reused against
                    ' every segment of the second shape.
                    Dim PenW As declaresSDE.SE_ENVELOPE
                    PenW.MinX = Math.Min(Xa, Xb) : PenW.MaxX = Math.Max(Xa, Xb)
                    PenW.MinY = Math.Min(Ya, Yb) : PenW.MaxY = Math.Max(Ya, Yb)

                    For P2 = 0 To NumPartes2 - 1
                        If P2 = NumPartes2 - 1 Then
                            Finpart2 = NumPuntos2 - 1
                        Else
                            Finpart2 = Partes2(P2 + 1) - 1
                        End If

                        For Inipart2 = Partes2(P2) To Finpart2
                            Dim X3 As Double = X2(Inipart2), Y3 As Double = Y2(Inipart2)
                            Dim X4 As Double, Y4 As Double
                            If Inipart2 = Finpart2 Then
                                If Espoligono2 Then
                                    X4 = X2(Partes2(P2)) : Y4 = Y2(Partes2(P2))
                                Else
                                    X4 = X3 : Y4 = Y3
                                End If
                            Else
                                X4 = X2(Inipart2 + 1) : Y4 = Y2(Inipart2 + 1)
                            End If
                            Dim Pen2 As declaresSDE.SE_ENVELOPE
                            If X3 < X4 Then
                                Pen2.MinX = X3 : Pen2.MaxX = X4
                            Else
                                Pen2.MinX = X4 : Pen2.MaxX = X3
                            End If
                            If Y3 < Y4 Then
                                Pen2.MinY = Y3 : Pen2.MaxY = Y4
                            Else
                                Pen2.MinY = Y4 : Pen2.MaxY = Y3
                            End If

                            ' Pairs whose boxes are farther apart than the current best distance
                            ' are skipped.
                            If BoxOverlap(Pen2, PenW, dist2) Then
                                'test p1 endpoint
                                Dim DpExtremo As Double = (X3 - Xa) * (X3 - Xa) + (Y3 - Ya) * (Y3 - Ya)
                                If DpExtremo < Dp2 Then
                                    Dp2 = DpExtremo
                                    dist2 = System.Math.Sqrt(Dp2)
                                End If

                                ' Find the vector from v to w. Calculate the squared distance and
                                ' the projection term.
                                Dim V1 As New CatObjects.Point
                                Dim V2 As New CatObjects.Point
                                Dim P As New CatObjects.Point
                                ' First pass: distance from the first segment's start vertex
                                ' (Xa,Ya) to the second segment, counted only when the
                                ' perpendicular foot lies on that segment.
                                V1.X = X3 : V1.Y = Y3
                                V2.X = X4 : V2.Y = Y4
                                P.X = Xa : P.Y = Ya
                                Dim Vector As New CatObjects.Point
                                Vector.X = V2.X - V1.X : Vector.Y = V2.Y - V1.Y
                                Dim len2 As Double = Vector.X * Vector.X + Vector.Y * Vector.Y
                                If len2 > 0 Then
                                    ' Find the perpendicular vector from v to w. 
                                    Dim PerPVector As New CatObjects.Point
                                    PerPVector.X = P.X - V1.X : PerPVector.Y = P.Y - V1.Y
                                    Dim perpdot As Double = ((Vector.X * PerPVector.Y) - (Vector.Y * PerPVector.X))
                                    Dim DD As Double = perpdot * perpdot
                                    Dim d2 As Double = DD / len2
                                    If d2 < Dp2 Then
                                        'Calculamos el sentido del vector
                                        Dim argx As Double = PerPVector.X * Vector.X + PerPVector.Y * Vector.Y
                                        Dim lenV As Double = System.Math.Sqrt(len2)
                                        Dim cc As Double = argx / lenV
                                        If cc >= 0 And cc <= lenV Then
                                            Dp2 = d2
                                            dist2 = System.Math.Abs(perpdot) / lenV
                                        End If
                                    End If
                                End If
                                ' Second pass, with roles swapped: distance from the second
                                ' segment's start vertex to the first segment. When segments do
                                ' not cross, the closest approach involves an endpoint of one of
                                ' them, so testing both directions covers it.
                                V1.X = Xa : V1.Y = Ya
                                V2.X = Xb : V2.Y = Yb
                                P.X = X3 : P.Y = Y3
                                Vector.X = V2.X - V1.X : Vector.Y = V2.Y - V1.Y
                                len2 = Vector.X * Vector.X + Vector.Y * Vector.Y
                                If len2 > 0 Then
                                    ' Find the perpendicular vector from v to w. 
                                    Dim PerPVector As New CatObjects.Point
                                    PerPVector.X = P.X - V1.X : PerPVector.Y = P.Y - V1.Y
                                    Dim perpdot As Double = ((Vector.X * PerPVector.Y) - (Vector.Y * PerPVector.X))
                                    Dim DD As Double = perpdot * perpdot
                                    Dim d2 As Double = DD / len2
                                    If d2 < Dp2 Then
                                        'Calculamos el sentido del vector
                                        Dim argx As Double = PerPVector.X * Vector.X + PerPVector.Y * Vector.Y
                                        Dim lenV As Double = System.Math.Sqrt(len2)
                                        Dim cc As Double = argx / lenV
                                        If cc >= 0 And cc <= lenV Then
                                            Dp2 = d2
                                            dist2 = System.Math.Abs(perpdot) / lenV
                                        End If
                                    End If
                                End If

                            End If

                        Next Inipart2
                    Next P2
                Next inipart1
            Next P1

            DistanceTo = dist2
        Catch ex As System.Exception
            Call modTrazas.ShowError("shape.DistanceTo", , False)
        End Try
    End Function


    ''' <summary>
    ''' Finds the points where two shapes meet. A Tramifica object splits both shapes into pieces,
    ''' and the code collects each piece's first and last point. It reports the points shared by
    ''' pieces with different codes. It returns Nothing after reporting an error.
    ''' </summary>
    Friend Function GetCortes(ByVal NumPartes1 As Integer, ByVal NumPuntos1 As Integer, ByVal Partes1() As Integer, ByVal X1() As Double, ByVal Y1() As Double, ByVal NumPartes2 As Integer, ByVal NumPuntos2 As Integer, ByVal Partes2() As Integer, ByVal X2() As Double, ByVal Y2() As Double, ByVal Tolerancia As Double, ByVal Precision As Double) As Points

        Dim Tramificador As Global.ValidaCU1.Tramificador.Tramifica = Nothing
        Try
            Tramificador = New Global.ValidaCU1.Tramificador.Tramifica
            Tramificador.Precision = Precision
            Tramificador.TolPuntos = Tolerancia
            Tramificador.TolLineas = Tolerancia
            Tramificador.TolRedondeo = 0
            ' The offsets are the first vertex of shape 1 rounded to the nearest whole number.
            Tramificador.XOffset = System.Math.Round(X1(0))
            Tramificador.YOffset = System.Math.Round(Y1(0))

            ' Shape 1 is added with id 1 and shape 2 with id 2. The first element of each array is
            ' what gets passed.
            Dim Respuesta As Integer = Tramificador.AddPoliLinea(1, NumPartes1, NumPuntos1, Partes1(0), X1(0), Y1(0))
            Respuesta = Tramificador.AddPoliLinea(2, NumPartes2, NumPuntos2, Partes2(0), X2(0), Y2(0))
            Respuesta = Tramificador.EjecutaTramificacion()
            Dim Tramo As Integer
            Dim XT(10) As Double
            Dim YT(10) As Double
            Dim NoUsado1(10) As Boolean
            Dim NoUsado2(10) As Boolean
            Dim Compartido(10) As Boolean
            Dim NumLTramos As Integer
            Dim Partes(5) As Integer
            Dim X(100) As Double
            Dim Y(100) As Double

            ' Pieces are read while the last call returned 1. If EjecutaTramificacion does not
            ' return 1, no piece is read and an empty Points is returned.
            While Respuesta = 1
                Dim NumParT As Integer = modCadenas.UBound(Partes, 0)
                Dim NumPunT As Integer = modCadenas.UBound(X, 0)
                Respuesta = Tramificador.GetTramo(Tramo, NumParT, NumPunT, Partes(0), X(0), Y(0))

                ' A result of -3000 is followed by a check of NumParT and NumPunT against the
                ' buffer sizes. The buffers are enlarged, without keeping contents, and the same
                ' piece is requested again.
                If Respuesta = -3000 Then
                    If NumParT > modCadenas.UBound(Partes, 0) Then
                        ReDim Partes(NumParT + 1)
                    End If
                    If NumPunT > modCadenas.UBound(X, 0) Then
                        ReDim X(NumPunT + 1)
                        ReDim Y(NumPunT + 1)
                    End If
                    Respuesta = Tramificador.GetTramo(Tramo, NumParT, NumPunT, Partes(0), X(0), Y(0))
                End If
                ' XT and YT hold distinct piece endpoints from index 1, and index 0 is unused.
                ' Points are merged only when both coordinates are exactly equal.
                If Respuesta = 1 Then
                    Dim I As Integer
                    Dim Esta As Boolean = False
                    For I = 1 To NumLTramos
                        If XT(I) = X(0) And YT(I) = Y(0) Then
                            Esta = True
                            Exit For
                        End If
                    Next I
                    If Not Esta Then
                        NumLTramos += 1
                        ' Once the arrays are full, all five arrays grow together and keep five
                        ' spare slots, so indices stay aligned.
                        If NumLTramos > modCadenas.UBound(XT, 0) Then
                            ReDim Preserve XT(NumLTramos + 5)
                            ReDim Preserve YT(NumLTramos + 5)
                            ReDim Preserve NoUsado1(NumLTramos + 5)
                            ReDim Preserve NoUsado2(NumLTramos + 5)
                            ReDim Preserve Compartido(NumLTramos + 5)
                        End If
                        I = NumLTramos
                        XT(I) = X(0)
                        YT(I) = Y(0)
                    End If
                    ' The piece's code (1, 2 or 3) is recorded as a flag on its start endpoint. An
                    ' endpoint can gather several flags from different pieces.
                    If Tramo = 1 Then
                        NoUsado1(I) = True
                    ElseIf Tramo = 2 Then
                        NoUsado2(I) = True
                    ElseIf Tramo = 3 Then
                        Compartido(I) = True
                    End If
                    Esta = False
                    For I = 1 To NumLTramos
                        ' The piece's last point is handled the same way as its first.
                        If XT(I) = X(NumPunT - 1) And YT(I) = Y(NumPunT - 1) Then
                            Esta = True
                            Exit For
                        End If
                    Next I
                    If Not Esta Then
                        NumLTramos += 1
                        If NumLTramos > modCadenas.UBound(XT, 0) Then
                            ReDim Preserve XT(NumLTramos + 5)
                            ReDim Preserve YT(NumLTramos + 5)
                            ReDim Preserve NoUsado1(NumLTramos + 5)
                            ReDim Preserve NoUsado2(NumLTramos + 5)
                            ReDim Preserve Compartido(NumLTramos + 5)
                        End If
                        I = NumLTramos
                        XT(I) = X(NumPunT - 1)
                        YT(I) = Y(NumPunT - 1)
                    End If
                    If Tramo = 1 Then
                        NoUsado1(I) = True
                    ElseIf Tramo = 2 Then
                        NoUsado2(I) = True
                    ElseIf Tramo = 3 Then
                        Compartido(I) = True
                    End If
                End If

            End While
            Dim P As Points

            P = New Points
            ' An endpoint is kept when pieces of at least two different codes end there. For
            ' example, an endpoint reached by a code-1 piece and a code-2 piece is reported, but
            ' one reached only by code-1 pieces is not.
            For Indice As Integer = 1 To NumLTramos
                If (NoUsado1(Indice) And NoUsado2(Indice)) Or (NoUsado1(Indice) And Compartido(Indice)) Or (NoUsado2(Indice) And Compartido(Indice)) Then
                    Dim PT As New CatObjects.Point
                    PT.X = XT(Indice)
                    PT.Y = YT(Indice)
                    Call P.Add(PT, "")
                End If
            Next Indice

            ' If no endpoint passes that rule, only the first endpoint flagged with code 3 is
            ' returned, if there is one.
            If P.Count = 0 Then
                For Indice As Integer = 1 To NumLTramos
                    If Compartido(Indice) Then
                        Dim PT As New CatObjects.Point
                        PT.X = XT(Indice)
                        PT.Y = YT(Indice)
                        Call P.Add(PT, "")
                        Exit For
                    End If
                Next Indice
            End If

            ' The Tramifica object is cleared only on the normal path.
            Call Tramificador.Clear()
            Tramificador = Nothing
            GetCortes = P

        Catch ex As Exception
            ' On the error path the reference is dropped without calling Clear.
            If Not Tramificador Is Nothing Then
                Tramificador = Nothing
            End If
            GetCortes = Nothing
            Call modTrazas.ShowError("geomShapeLib.GetCortes", , False)
        End Try

    End Function

    ''' <summary>
    ''' Tests whether two envelopes overlap after each is widened by Tolerancia. Edges that touch
    ''' count as overlapping, because every test is a strict greater-than. For example, Box1.MinX=5
    ''' and Box2.MaxX=4 are separate with tolerance 0.5 (5&gt;4.5), but overlap with tolerance 1
    ''' (5&gt;5 is false).
    ''' </summary>
    Friend Function BoxOverlap(ByRef Box1 As declaresSDE.SE_ENVELOPE, ByRef Box2 As declaresSDE.SE_ENVELOPE, Optional ByVal Tolerancia As Double = 0) As Boolean
        Try
            BoxOverlap = True
            If Box1.MinY > Box2.MaxY + Tolerancia Then
                BoxOverlap = False
                Exit Function
            End If
            If Box2.MinY > Box1.MaxY + Tolerancia Then
                BoxOverlap = False
                Exit Function
            End If
            If Box1.MinX > Box2.MaxX + Tolerancia Then
                BoxOverlap = False
                Exit Function
            End If
            If Box2.MinX > Box1.MaxX + Tolerancia Then
                BoxOverlap = False
                Exit Function
            End If
            BoxOverlap = True
        Catch ex As Exception
            ' On an error the result is True, so callers do not skip a pair they cannot test.
            BoxOverlap = True
            Call modTrazas.ShowError("geomShapeLib.BoxOverlap", , False)
        End Try
    End Function

    ''' <summary>
    ''' The same separation test for CatObjects.Rectangle. Top is compared as the larger Y and
    ''' Bottom as the smaller, and errors also give True.
    ''' </summary>
    Friend Function BoxOverlap(ByRef Box1 As CatObjects.Rectangle, ByRef Box2 As CatObjects.Rectangle, Optional ByVal Tolerancia As Double = 0) As Boolean
        Try
            BoxOverlap = True
            If Box1.Bottom > Box2.Top + Tolerancia Then
                BoxOverlap = False
                Exit Function
            End If
            If Box2.Bottom > Box1.Top + Tolerancia Then
                BoxOverlap = False
                Exit Function
            End If
            If Box1.Left > Box2.Right + Tolerancia Then
                BoxOverlap = False
                Exit Function
            End If
            If Box2.Left > Box1.Right + Tolerancia Then
                BoxOverlap = False
                Exit Function
            End If
            BoxOverlap = True
        Catch ex As Exception
            BoxOverlap = True
            Call modTrazas.ShowError("geomShapeLib.BoxOverlap", , False)
        End Try
    End Function
    ''' <summary>
    ''' Crossing points of two shapes. Rectangles are first turned into polygons. The coordinate
    ''' arrays are then read from each shape's Parts and passed to GetCortes with a tolerance from
    ''' getToleranciaGenerica. Any error gives Nothing without reporting.
    ''' </summary>
    Friend Function GetCrossings(ByVal shape1 As Object, ByVal shape2 As Object) As CatObjects.Points
        Try
            If TypeOf shape1 Is CatObjects.Rectangle Then
                shape1 = GeomShapeLib.ExtentAsPolygon(shape1)
            End If

            If TypeOf shape2 Is CatObjects.Rectangle Then
                shape2 = GeomShapeLib.ExtentAsPolygon(shape2)
            End If
            ' The empty collection is set before the box check. Shapes whose boxes do not overlap
            ' therefore return an empty Points, not Nothing.
            GetCrossings = New CatObjects.Points

            If Not GeomShapeLib.ShapeBoxOverlap(shape1, shape2, 0) Then Exit Function
            Dim NumPartes1 As Integer, NumPuntos1 As Integer, Partes1(5) As Integer
            Dim X1(100) As Double, Y1(100) As Double
            Dim NumPartes2 As Integer, NumPuntos2 As Integer, Partes2(5) As Integer
            Dim X2(100) As Double, Y2(100) As Double

            ' shape1 and shape2 are typed Object, so Parts and its members are resolved at run
            ' time. The fixed array sizes above are replaced by these assignments.
            NumPartes1 = shape1.Parts.NumPartes
            NumPuntos1 = shape1.Parts.NumPuntos

            Partes1 = shape1.Parts.Partes

            X1 = (shape1.parts.X)
            Y1 = (shape1.parts.Y)
            NumPartes2 = shape2.Parts.NumPartes
            NumPuntos2 = shape2.Parts.NumPuntos

            Partes2 = shape2.Parts.Partes

            X2 = (shape2.parts.X)
            Y2 = (shape2.parts.Y)
            Dim Tolerancia As Double = getToleranciaGenerica(NumPartes1, NumPuntos1, Partes1, X1, Y1, NumPartes2, NumPuntos2, Partes2, X2, Y2)
            GetCrossings = GetCortes(NumPartes1, NumPuntos1, Partes1, X1, Y1, NumPartes2, NumPuntos2, Partes2, X2, Y2, Tolerancia, Tolerancia)

        Catch ex As Exception
            GetCrossings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Derives a tolerance from the two shapes. It takes the largest X or Y value, divides it by
    ''' 1e10, and keeps the digits only up to the first nonzero decimal. Only the point counts and
    ''' coordinates are read. Any error returns -1.
    ''' </summary>
    Private Function getToleranciaGenerica(ByVal NumPartes1 As Integer, ByVal NumPuntos1 As Integer, ByVal Partes1() As Integer, ByVal X1() As Double, ByVal Y1() As Double, ByVal NumPartes2 As Integer, ByVal NumPuntos2 As Integer, ByVal Partes2() As Integer, ByVal X2() As Double, ByVal Y2() As Double) As Double
        Try
            Dim Puntos As Integer
            Dim Tolerancia As Double

            ' The maximum starts at 0, so negative coordinates never raise it. Shapes whose
            ' coordinates are all negative give 0.
            For Puntos = 0 To NumPuntos1 - 1
                If Tolerancia < X1(Puntos) Then
                    Tolerancia = X1(Puntos)
                End If
                If Tolerancia < Y1(Puntos) Then
                    Tolerancia = Y1(Puntos)
                End If
            Next Puntos

            For Puntos = 0 To NumPuntos2 - 1
                If Tolerancia < X2(Puntos) Then
                    Tolerancia = X2(Puntos)
                End If
                If Tolerancia < Y2(Puntos) Then
                    Tolerancia = Y2(Puntos)
                End If
            Next Puntos
            ' For example, a largest coordinate of 4,500,000 gives 0.00045. Under a "." separator
            ' the text is 0.00045000000000000000, the scan stops at the 4 (index 5), and Left
            ' keeps "0.0004".
            Tolerancia = Tolerancia / 10000000000.0#

            Dim txt As String = Tolerancia.ToString("0.00000000000000000000")

            ' The search for the separator and the conversion of txt back to Double both follow
            ' the current culture.
            Dim Punto As String = modcadenas.InStr(txt, System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, General.CompareMethod.Binary)

            ' InStr gives a 1-based position, but ToCharArray takes a 0-based index, so the scan
            ' starts at the first decimal digit. If every decimal is zero, txt is kept whole and
            ' gives 0.
            For Puntos = Punto To txt.Length - 1
                If New String(txt.ToCharArray(Puntos, 1)) <> "0" Then
                    txt = modcadenas.Left(txt, Puntos + 1)
                    Exit For
                End If
            Next Puntos

            ' The trimmed text is converted back to Double implicitly, using the current culture.
            Tolerancia = txt
            getToleranciaGenerica = Tolerancia

        Catch ex As Exception
            getToleranciaGenerica = -1

        End Try
    End Function

    ''' <summary>
    ''' Strips leading "0" and space characters, but always keeps at least the last character. For
    ''' example, "00120" gives "120", "000" gives "0", and text of length 0 or 1 is returned
    ''' unchanged.
    ''' </summary>
    Public Function NoCeros(ByVal texto As String) As String
        Dim Pos As Integer
        Dim Long1 As Integer

        Long1 = Len(texto)
        If Long1 <= 1 Then Return texto

        Long1 = Long1 - 1
        Dim Letra As String

        ' Only the first Long1 characters, which is the length minus one, are checked. This is why
        ' an all-zero text still keeps its final character.
        For Pos = 1 To Long1
            Letra = Mid(texto, Pos, 1)
            If Letra <> "0" And Letra <> " " Then
                ' Right keeps everything from Pos onward: its length is the full length minus Pos
                ' plus one, written as Long1-Pos+2 because Long1 is one less than the length.
                Return Right(texto, Long1 - Pos + 2)
            End If
        Next Pos

        ' Every checked character was a zero or a space, so only the last character is returned.
        Return Right(texto, 1)

    End Function

End Module
