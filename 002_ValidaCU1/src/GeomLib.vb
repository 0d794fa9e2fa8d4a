''' <summary>
''' Several routines take Object and use late binding. A shape lacking a member that is used fails
''' at run time.
''' </summary>
Public Module GeomLib

    Const DGR = 0.01745329
    Const ZERO = 0
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Interesctor
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    ''' <param name="ifMoveShape">
    ''' TRUE - Mueve forma a snap
    ''' FALSE - Cambia las coordenadas del punto a snap
    ''' </param>
    ''' <param name="ifInsertPoints">TRUE - Inserta vértices de la forma en el punto de snap </param>
    ''' <param name="TolPoints">Tolerancia en prioridad a puntos </param>
    ''' <param name="TolLines"> Tolerancia en líneas</param>
    ''' <param name="Point">Punto a hacer snap </param>
    ''' <param name="shape">Figura con la que se hace snap </param>
    ''' <param name="ShapeType">Tipo de la figura </param>
    ''' <param name="ExcludePart">Número de la parte que se excluye en el acoplamiento </param>
    ''' <param name="ExcludePoint">Vértice que se excluye en el acoplamiento </param>
    ''' <param name="TipoSnap"> 1 si es vértice; 2 si es segmento </param>
    Public Function SnapPoint(ifMoveShape As Boolean, ifInsertPoints As Boolean, TolPoints As Double, TolLines As Double,
                              ByRef Point As CatObjects.Point, ByRef shape As Object, ShapeType As Integer,
                              Optional ExcludePart As Integer = -1, Optional ExcludePoint As Integer = -1, Optional ByRef TipoSnap As Integer = 1) As Boolean

        ' Snaps Point to the nearest vertex of shape within TolPoints. Failing that, it snaps to
        ' the nearest segment within TolLines. A vertex hit always takes priority over a segment
        ' hit, even when the segment is closer. ShapeType 23 is handled as a polygon and anything
        ' else as a line. The result is True when a snap happened, and TipoSnap is set to 1
        ' (vertex) or 2 (segment).
        Const PREC = 0.0000001
        Dim II As Integer
        Dim PP As Integer
        Dim JJ As Integer, QQ As Integer

        Dim Partes As CatObjects.Parts
        Dim Points As CatObjects.Points
        Dim Point1 As CatObjects.Point
        Dim Point2 As CatObjects.Point
        Dim PointTemp As New CatObjects.Point
        Dim PointIn As New CatObjects.Point
        Dim PointTemp2 As New CatObjects.Point
        Dim Dist As Double
        Dim gl As Double
        Dim Toleranciapunto As Double, DistPoint As Double, Tmp As Double
        Dim SnapPart As Integer, SnapLine As Integer
        Dim InsertPart As Integer, InsertLine As Integer
        Dim TLEnvelope As CatObjects.Rectangle

        Dim Tolerancia1 As Double
        Dim PuntoSinRejilla As CatObjects.Point


        ' The search box must cover the larger tolerance, or the quick box test could drop a
        ' vertex or segment that is inside its own tolerance. Example: TolPoints 0.5 and TolLines
        ' 0.2 give a box half-side of 0.5.
        Tolerancia1 = aMax(TolPoints, TolLines)

        ' Crea rectángulo máximo de búsqueda 
        TLEnvelope = New CatObjects.Rectangle()

        TLEnvelope.Top = Point.Y + Tolerancia1
        TLEnvelope.Bottom = Point.Y - Tolerancia1
        TLEnvelope.Left = Point.X - Tolerancia1
        TLEnvelope.Right = Point.X + Tolerancia1

        SnapPoint = False
        ' Both limits shrink as better candidates are found, so each later candidate must be
        ' strictly nearer than the best so far. DistPoint is passed to PointInSegment as its
        ' tolerance.
        Toleranciapunto = TolPoints
        SnapPart = 0
        SnapLine = 0
        DistPoint = TolLines
        InsertPart = 0
        InsertLine = 0
        Partes = shape.parts
        ' Starts at −1 so the first part is index 0, matching ExcludePart and
        ' shape.Parts(SnapPart).
        II = -1

        ' Recorre todas las partes
        For Each Points In Partes
            II = II + 1
            ' A polygon visits Count edges, including the closing edge from last to first. A line
            ' visits Count−1 segments, and its final vertex is tested separately below because it
            ' is never Point1.
            If ShapeType = 23 Then       ' poligono 
                PP = Points.Count
            Else                       ' línea 
                PP = Points.Count - 1
            End If

            ' Recorre todos los vértices de la parte 
            For JJ = 0 To PP - 1
                ' Only the vertex where both part and index match is skipped. With the defaults of
                ' −1 nothing is skipped.
                If (II <> ExcludePart) Or (JJ <> ExcludePoint) Then

                    Point1 = Points.Item(JJ)
                    ' Si es el último punto comprueba último-primero de un polígono 
                    If JJ = PP - 1 Then
                        If ShapeType = 23 Then
                            QQ = 0
                            Point2 = Points.Item(QQ)
                        Else
                            QQ = JJ + 1
                            Point2 = Points.Item(QQ)
                            Dist = Point.DistanceTo(Point2)
                            If Dist < Toleranciapunto Then       ' Si es menor, se acopla 
                                If (II <> ExcludePart) Or (QQ <> ExcludePoint) Then
                                    PointTemp.X = Point2.X
                                    PointTemp.Y = Point2.Y
                                    Toleranciapunto = Dist
                                    SnapPart = II
                                    SnapLine = JJ + 1
                                End If
                            End If
                        End If
                    Else
                        QQ = JJ + 1
                        Point2 = Points.Item(QQ)
                    End If

                    ' Filtro rapido para contorno del shape 
                    If aMin(Point1.X, Point2.X) > TLEnvelope.Right Then
                        Continue For
                    End If
                    If aMax(Point1.X, Point2.X) < TLEnvelope.Left Then
                        Continue For
                    End If
                    If aMin(Point1.Y, Point2.Y) > TLEnvelope.Top Then
                        Continue For
                    End If
                    If aMax(Point1.Y, Point2.Y) < TLEnvelope.Bottom Then
                        Continue For
                    End If

                    Dist = Point.DistanceTo(Point1)
                    If Dist < Toleranciapunto Then     '  Si es menor, lo acoplamos 
                        PointTemp.X = Point1.X
                        PointTemp.Y = Point1.Y
                        Toleranciapunto = Dist
                        SnapPart = II
                        SnapLine = JJ
                    End If

                    ' Compara con los segmentos 
                    If (II <> ExcludePart) Or (QQ <> ExcludePoint) Then
                        If PointInSegment(DistPoint, Point, Point1, Point2, gl, PointTemp2) Then
                            DistPoint = gl
                            PointIn.X = PointTemp2.X
                            PointIn.Y = PointTemp2.Y
                            InsertPart = II
                            InsertLine = JJ
                        End If
                    End If
                End If
            Next JJ
        Next Points

        If Toleranciapunto < TolPoints Then
            If ifMoveShape Then
                Points = shape.Parts(SnapPart)
                Points.Set(SnapLine, Point)
                ' Every vertex within 0.000001 of the old snapped position in PointTemp moves too.
                ' Coincident vertices, such as a closing vertex repeating the first, stay
                ' together.
                For II = 0 To shape.Parts.Count - 1
                    Points = shape.Parts.Item(II)
                    For JJ = 0 To Points.Count - 1
                        If (II <> ExcludePart) Or (JJ <> ExcludePoint) Then
                            Point1 = Points.Item(JJ)
                            If Point1.DistanceTo(PointTemp) < 0.000001 Then
                                Points.Set(JJ, Point)
                            End If
                        End If
                    Next JJ
                Next II
            Else
                Point.X = PointTemp.X
                Point.Y = PointTemp.Y
            End If


            TipoSnap = 1
            Return True
        ElseIf DistPoint < TolLines Then    '  ¡Vale la distancia con segmento!
            ' When the shape moves, Point keeps its coordinates and is inserted as a new vertex.
            ' Otherwise Point moves to the foot of the perpendicular.
            If ifMoveShape = False Then
                Point.X = PointIn.X
                Point.Y = PointIn.Y
            End If

            If ifMoveShape Or ifInsertPoints Then
                Points = shape.Parts(InsertPart)
                ' A hit on a polygon's closing edge starts at the last vertex, so the new vertex
                ' is appended after it.
                If InsertLine = Points.Count - 1 Then
                    ' Inserta el vértice en la pasada al último : punto duplicado 
                    Points.Add(Point)
                Else
                    Points.Insert(InsertLine + 1, Point)
                End If
            End If

            TipoSnap = 2
            Return True
        Else

            Return False
        End If

    End Function


#Region "HERRMIENTAS :  Matematica Clasica (MinMax)"

    Private Function aMax(ByVal a As Double, ByVal B As Double) As Double
        If (a >= B) Then
            Return a
        Else
            Return B
        End If
    End Function
    Private Function aMin(ByVal a As Double, ByVal B As Double) As Double
        If (a <= B) Then
            Return a
        Else
            Return B
        End If
    End Function

#End Region

#Region "Punto-Segmento"

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' PointInSegment
    ' Determines if a point lies on a line segment.
    '
    ' If TolPoint = 0, the function returns True when the point
    ' exactly intersects with the line, else when it lies within the
    ' distance of 'TolLine'.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    '  Determina si un punto está en un segmento 
    '  Devuelve True si TolPoint=0 el punto coincide exactamente con la linea,
    '  Si no está en la distancia'TolLine'.
    ''' </summary>
    Public Function PointInSegment(TolLines As Double, ByRef Point As CatObjects.Point, ByRef a As CatObjects.Point, ByRef B As CatObjects.Point, _
                                   ByRef MinDistLine As Double, ByRef newPoint As CatObjects.Point) As Boolean

        ' True only when the foot of the perpendicular falls within the segment, ends included,
        ' and the distance is strictly below TolLines. A TolLines of 0 therefore never gives True.
        ' MinDistLine and newPoint are written only on True, and newPoint must already exist.
        Dim TMP As Double
        Dim LinePoint As declaresSDE.SE_POINT
        Dim xp_yp As declaresSDE.SE_POINT
        Dim t As Double, TH As Double, Proy As Double
        PointInSegment = False
        '  Descarta todos los puntos muy alejados del segmento
        TMP = Point.X - TolLines
        ' Rejects segments lying wholly left, right, below or above the point's tolerance box
        ' before any square root is taken.
        If (TMP > a.X) And (TMP > B.X) Then Exit Function
        TMP = Point.X + TolLines
        If (TMP < a.X) And (TMP < B.X) Then Exit Function
        TMP = Point.Y - TolLines
        If (TMP > a.Y) And (TMP > B.Y) Then Exit Function
        TMP = Point.Y + TolLines
        If (TMP < a.Y) And (TMP < B.Y) Then Exit Function

        '  Primera aproximación : compara la distancia del punto a la linea infinita 
        LinePoint.X = B.X - a.X
        LinePoint.Y = B.Y - a.Y
        TH = Math.Sqrt(LinePoint.X * LinePoint.X + LinePoint.Y * LinePoint.Y)
        ' A zero-length segment returns False, which avoids dividing by zero.
        If TH = 0 Then Exit Function
        xp_yp.X = Point.X - a.X
        xp_yp.Y = Point.Y - a.Y
        ' Cross product over length gives the distance to the infinite line. Example: a (0,0), B
        ' (4,0), Point (1,3) gives 12/4 = 3.
        Proy = Math.Abs(LinePoint.X * xp_yp.Y - LinePoint.Y * xp_yp.X) / TH    ' Distancia de p a linea infinita 
        If Proy < TolLines Then
            ' El punto está en la línea obtiene distancia del punto (Xp,Yp) al extremo inicial de la línea 
            t = (xp_yp.X * LinePoint.X + xp_yp.Y * LinePoint.Y) / TH
            If t >= 0 And t <= TH Then
                '  Proyección dentro del segmento ...el punto está dentro de la línea 
                MinDistLine = Proy
                newPoint.X = a.X + t / TH * LinePoint.X
                newPoint.Y = a.Y + t / TH * LinePoint.Y
                Return True
            End If
        End If

    End Function

#End Region

#Region "Elimina Agujeros"
    ''' <summary>
    ''' Returns a new one-part polygon holding a copy of the part with the largest CalculaArea,
    ''' which drops every other part. If no part has a value above 0, the result is Nothing.
    ''' </summary>
    Public Function QuitaAgujeros(ByRef Pol As CatObjects.Polygon) As CatObjects.Polygon
        Dim Part, BigPart As CatObjects.Points, BigArea As Double
        Dim POL2 As CatObjects.Polygon, Point, Point2 As CatObjects.Point

        BigPart = Nothing
        BigArea = 0.0R
        For Each Part In Pol.Parts
            If CalculaArea(Part) > BigArea Then
                BigArea = CalculaArea(Part)
                BigPart = Part
            End If
        Next Part
        If BigPart Is Nothing Then
            Return Nothing
        Else
            POL2 = New CatObjects.Polygon
            Dim Partes = New CatObjects.Points
            For Each Point In BigPart
                Point2 = New CatObjects.Point
                Point2.X = Point.X
                Point2.Y = Point.Y
                Partes.Add(Point2)
            Next Point

            Dim tol = 0.0000001
            ' The copy is closed only when the ends differ by more than 0.0000001 on either axis.
            If Not PuntosIguales(tol, BigPart(0), BigPart(BigPart.Count - 1)) Then
                Partes.Add(Partes(0))
            End If

            POL2.Parts.Add(Partes)
            Return POL2
        End If
    End Function
#End Region

#Region "Calcula Area"

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Calculos en geométria
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Calculate the area of a polygon.
    ' The function returns a negative area if the given points
    ' are oriented clockwise.
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Points
    '
    Public Function CalculaArea(ByRef Part As CatObjects.Points) As Double

        ' Esta funcion está equivocada 
        Dim PtI, PtJ As CatObjects.Point
        Dim I As Integer, AREA As Double
        CalculaArea = 0
        If (Part.Count < 1) Then Exit Function
        Dim ORIG_Y As Double = Part.Item(0).Y
        For I = 0 To Part.Count - 1
            PtI = Part.Item(I)
            If (I = Part.Count - 1) Then
                PtJ = Part.Item(0)
            Else
                PtJ = Part.Item(I + 1)
            End If
            CalculaArea = CalculaArea + (PtJ.Y + PtI.Y - ORIG_Y) * (PtJ.X - PtI.X) / 2.0
        Next I

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Arrays
    '
    Public Function CalculaArea(ByVal NumPartes As Integer, ByVal NumPuntos As Integer, _
                         ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double) As Double

        ' The parts share the X/Y arrays. Part J runs from Partes(J) to Partes(J+1)−1, and the
        ' last part runs to NumPuntos−1. Example: Partes {0,5} with NumPuntos 9 gives points 0..4
        ' and 5..8. Part sums keep their sign. On an exception the sum reached so far is returned.
        Try
            Dim PtX, Ptx1, PtY, Pty1 As Double
            Dim I, J, o, P As Integer
            Dim ORIG_Y As Double, SUMA_D As Double

            CalculaArea = 0.0
            ' As in PartArea, the offset cancels over each closed ring and only reduces rounding.
            ORIG_Y = Y(0) * 2.0
            For J = 0 To NumPartes - 1
                SUMA_D = 0.0
                If (J = NumPartes - 1) Then P = NumPuntos - 1 Else P = Partes(J + 1) - 1
                For I = Partes(J) To P
                    PtX = X(I) : PtY = Y(I)
                    If (I = P) Then
                        Ptx1 = X(Partes(J)) : Pty1 = Y(Partes(J))
                    Else
                        Ptx1 = X(I + 1) : Pty1 = Y(I + 1)
                    End If
                    SUMA_D = SUMA_D + (Pty1 + PtY - ORIG_Y) * (Ptx1 - PtX) / 2.0
                Next I
                CalculaArea = CalculaArea + SUMA_D
            Next J

        Catch ex As Exception
            ShowError("General.CalculaArea", Nothing, False)
        End Try

    End Function


    ''' <summary>
    ''' Indica si dos puntos son iguales dentro de una Tolerancia (ya lo inventaré)
    ''' </summary>
    Public Function PuntosIguales(ByVal Tolerancia As Double, ByRef p1 As CatObjects.Point, ByRef p2 As CatObjects.Point) As Boolean

        ' This is a per-axis box test, and the limit is inclusive. Example: with tolerance 0.01,
        ' (0,0) and (0.01,0.01) count as equal although they are 0.0141 apart.
        PuntosIguales = False
        If Math.Abs(p1.X - p2.X) > Tolerancia Then Exit Function
        If Math.Abs(p1.Y - p2.Y) > Tolerancia Then Exit Function
        PuntosIguales = True

    End Function


#End Region

#Region "OBTIENE        ->      Centroide           "
    ''' <summary>
    ''' Obtiene un punto en el interior del polígono
    ''' </summary>
    Public Function GetCentroide(ByRef Pol As CatObjects.Polygon, Optional ByVal Yoffset As Double = 0) As CatObjects.Point

        ' Returns a point inside the polygon, trying in order: the area centroid, the extent
        ' centre, midpoints of chords across the longest extreme span, and a triangle-based
        ' fallback. Each of the first three is accepted only when inside and clear of the
        ' boundary. Nothing or a polygon without parts gives (0,0). Degenerate input or any
        ' exception gives Nothing.
        Try

            If Pol Is Nothing Then
                GetCentroide = New CatObjects.Point
                GetCentroide.X = 0.0
                GetCentroide.Y = 0.0
                Exit Function
            End If
            If Pol.Parts.Count = 0 Then
                GetCentroide = New CatObjects.Point
                GetCentroide.X = 0.0
                GetCentroide.Y = 0.0
                Exit Function
            End If

            ' Transforma el polígono en línea 
            Dim LIN = GeomShapeLib.PoliAsLine(Pol)

            ' Tomaremos el centro si existiera y está en el polígono
            GetCentroide = polyCentroid(Pol)
            If GetCentroide Is Nothing = False Then
                ' Correción de Yoffset    Esto ya no hace falta pero lo dejo estar 
                GetCentroide.Y = GetCentroide.Y + Yoffset
                If Pol.IsPointIn(GetCentroide) Then
                    ' ...pero comprueba que no es un centroide "absurdo"
                    Dim dist = GetCentroide.DistanceTo(LIN)
                    ' An inside point within 1.0 of the boundary is not accepted, and the next
                    ' method is tried.
                    If dist > 1.0 Then Exit Function
                End If
            End If

            ' Mira si el centro de la extensión está dentro
            GetCentroide = Pol.Extent.center
            ' Correción de Yoffset 
            GetCentroide.Y = GetCentroide.Y + Yoffset
            If Pol.IsPointIn(GetCentroide) Then
                ' ...pero comprueba que no es un centroide "absurdo"
                Dim dist = GetCentroide.DistanceTo(LIN)
                If dist > 1.0 Then Exit Function
            End If

            '  Divide el polígono en dos con rotación de ejes 
            '  --------------------------------------------------
            Dim P1 As New CatObjects.Point
            Dim P2 As New CatObjects.Point
            Dim longi As Double
            Dim Part As CatObjects.Points
            Dim PointMenorX, PointMayorX As New CatObjects.Point
            Dim PointMenorY, PointMayorY As New CatObjects.Point

            ' The extreme points start from the first vertex of part 0 and scan every part, holes
            ' included.
            PointMenorX = Pol.Parts.Item(0).Item(0)
            PointMayorX = PointMenorX
            PointMenorY = PointMenorX
            PointMayorY = PointMenorX
            For Each Part In Pol.Parts
                For Each P1 In Part
                    If P1.X < PointMenorX.X Then
                        PointMenorX = P1
                    End If
                    If P1.X > PointMayorX.X Then
                        PointMayorX = P1
                    End If
                    If P1.Y < PointMenorY.Y Then
                        PointMenorY = P1
                    End If
                    If P1.Y > PointMayorY.Y Then
                        PointMayorY = P1
                    End If
                Next P1
            Next Part
            ' The longer of the X-extreme and Y-extreme pairs is used. Example: (0,0)–(10,2) is
            ' about 10.2 and (3,−1)–(4,6) about 7.07, so the X pair wins.
            P1 = PointMenorX
            P2 = PointMayorX
            longi = P1.DistanceTo(P2)
            If PointMayorY.DistanceTo(PointMenorY) > longi Then
                P1 = PointMayorY
                P2 = PointMenorY
                longi = P1.DistanceTo(P2)
            End If

            ' Intenta buscar punto interior al polígono por rotación de ejes 
            ' -------------------------------------------------------------------------------
            If longi > 0 Then
                Dim CENTRO As CatObjects.Point    ' Centro de la longitud mayor
                Dim Base As CatObjects.Point        ' Base Rotada 
                Dim UV As CatObjects.Point
                Dim LIN2 As CatObjects.Line


                CENTRO = PuntoMedio(P1, P2)
                UV = New CatObjects.Point
                UV.X = (P2.X - P1.X) / longi
                UV.Y = (P2.Y - P1.Y) / longi
                Base = New CatObjects.Point
                ' Base is the unit vector UV turned 90° anticlockwise. Example: UV (1,0) gives
                ' Base (0,1).
                Base.Y = UV.X
                Base.X = -UV.Y

                P1 = New CatObjects.Point
                ' The test line crosses the midpoint of the span, extending longi on each side,
                ' perpendicular to the span.
                P1.X = CENTRO.X - Base.X * longi
                P1.Y = CENTRO.Y - Base.Y * longi
                P2 = New CatObjects.Point
                P2.X = CENTRO.X + Base.X * longi
                P2.Y = CENTRO.Y + Base.Y * longi

                LIN2 = New CatObjects.Line
                Part = New CatObjects.Points
                Part.Add(P1)
                Part.Add(P2)
                LIN2.Parts.Add(Part)

                Dim ColLines As New CatObjects.Collection
                ColLines.Add(LIN)
                ColLines = GeomShapeLib.LineasDiferencia(LIN2, ColLines, 0.1, 0.0005)

                Dim Li3, Lin28 As CatObjects.Line
                For Each Li3 In ColLines
                    ' Only the first two points of part 0 of each returned piece are read.
                    Part = Li3.Parts(0)
                    P1 = Part(0)
                    P2 = Part(1)

                    GetCentroide = PuntoMedio(P1, P2)
                    ' Correción de Yoffset 
                    GetCentroide.Y = GetCentroide.Y + Yoffset
                    ' Comprueba que es un punto interior al polígono 
                    If Pol.IsPointIn(GetCentroide) Then
                        Dim dist = GetCentroide.DistanceTo(LIN)
                        ' The margin here is 0.2, lower than the 1.0 used for the first two
                        ' methods.
                        If dist > 0.2 Then Exit Function
                    End If
                Next Li3
            End If

            '  Filtra con CORTES DEL POLÍGONO 
            '  ********************************

            If Pol.Area = 0.0 Then
                Throw New Exception
            End If

            Dim Part2, P22 As CatObjects.Points, area1, area2 As Double
            Dim Li As CatObjects.Line
            ' With several parts, the part with the largest positive PartArea is searched. If no
            ' part has positive area, the result is Nothing.
            If Pol.Parts.Count > 1 Then
                '  FILTRO 1 : TOMA EL TROZO MAYOR
                '  ------------------------------
                P22 = Nothing
                area2 = 0.0
                Dim Ind1 As Integer = 0
                For II = 0 To Pol.Parts.Count - 1
                    Part2 = Pol.Parts(II)
                    area1 = PartArea(Part2)
                    If area1 > area2 Then
                        area2 = area1
                        P22 = Part2
                        Ind1 = II
                    End If
                Next II
                If area2 = 0 Then
                    GetCentroide = Nothing
                    Exit Function
                End If

                Li = New CatObjects.Line

                ' CREA LA LINEA CON LAS PARTES EXCEPTO LA GRANDE 
                For II = 0 To Pol.Parts.Count - 1
                    If II <> Ind1 Then
                        Part2 = New CatObjects.Points
                        For Each P1 In Pol.Parts(II)
                            Part2.Add(P1)
                        Next P1
                        Part2.Add(Part2(0))
                        Li.Parts.Add(Part2)
                    End If
                Next II
            Else
                P22 = Pol.Parts.Item(0)
                Li = New CatObjects.Line()
            End If

            '  FILTRO 2 : TOMA EL TROZO DE TRES PUNTOS DE MAYOR AREA
            '  -----------------------------------------------------
            area2 = 0.0
            Dim P11 As CatObjects.Points = Nothing
            Dim psupport1 As CatObjects.Point = Nothing
            Dim indexPoint As Integer
            For I = 1 To P22.Count - 2
                Part = New CatObjects.Points
                Part.Add(P22(I - 1))
                Part.Add(P22(I))
                Part.Add(P22(I + 1))
                Part.Add(P22(I - 1))
                area1 = PartArea(Part)
                If area1 > area2 Then        ' Si es menor no merece la pena mirar 
                    Dim continuar = False
                    If Li.Parts.Count = 0 Then
                        continuar = True
                    Else
                        If Li.DistanceTo(P22(I)) > 0.01 Then continuar = True
                    End If
                    If continuar Then
                        area2 = area1
                        indexPoint = I
                        psupport1 = P22(I)
                        P11 = Part
                    End If
                End If
            Next I
            If area2 = 0 Then Throw New Exception

            Dim Pol2 = New CatObjects.Polygon
            Pol2.Parts.Add(P11)
            Dim Lin3 = New CatObjects.Line
            Lin3.Parts.Add(P11)
            '  FILTRO 3 : Busca en la PERPENDICULAR  
            '  -------------------------------------
            Dim psupport2 As CatObjects.Point = Nothing
            Dim dist1 As Double, newdist As Double
            dist1 = 1000000000.0

            For Each Part2 In Pol.Parts
                For Each P12 As CatObjects.Point In Part2
                    If Pol2.IsPointIn(P12) Then
                        If Lin3.DistanceTo(P12) > 0.0 Then
                            newdist = psupport1.DistanceTo(P12)
                            If newdist > 0 Then
                                If newdist < dist1 Then
                                    psupport2 = P12
                                    dist1 = newdist
                                End If
                            End If
                        End If
                    End If
                Next P12
            Next Part2
            ' With no such vertex, the midpoint of the triangle's base is used. Example: apex
            ' (2,4) and base (0,0)–(4,0) give (2,0), then the result (2,2).
            If psupport2 Is Nothing Then
                P1 = P11(0)
                P2 = P11(2)
                psupport2 = PuntoMedio(P1, P2)
            End If

            GetCentroide = PuntoMedio(psupport1, psupport2)

            ' Como último aviso se mira a ver si ha metido fuera 
            If Pol.IsPointIn(GetCentroide) = False Then

            End If
            Exit Function

        Catch ex As Exception

            GetCentroide = Nothing

        End Try

    End Function


#Region "PROCESO DE BUSCAR CENTROIDE EN EL INTERIOR DEL POLIGONO"
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Encuentra el centroide de un polígono
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function polyCentroid(ByRef Poligono As CatObjects.Polygon) As CatObjects.Point
        ' Area centroid of all parts together, computed relative to the extent centre to keep the
        ' products small. Rings of opposite orientation subtract. Example: square (0,0)–(2,2)
        ' gives ao = 8 (twice the area) and x2 = y2 = 0, so the result is (1,1). Fewer than 3
        ' vertices in total, zero signed area, or any error gives Nothing.
        On Error GoTo p_salir

        Dim Pto1 As CatObjects.Point, Pto2 As CatObjects.Point, Region As CatObjects.Points
        Dim Px, Py, area As Double, N As Integer, Ih As Integer, ir As Integer

        Dim CentroidX As Double = Poligono.Extent.center.X
        Dim CentroidY As Double = Poligono.Extent.center.Y
        Dim x2, y2 As Double, a2 As Double
        Dim ao = 0.0,
            o = 0.0,
            ro = 0.0
        x2 = 0.0 : y2 = 0.0 : a2 = 0.0
        N = 0
        For Each Region In Poligono.Parts
            For ir = 0 To Region.Count - 1
                If ir = Region.Count - 1 Then
                    Ih = 0
                Else
                    Ih = ir + 1
                End If

                N = N + 1
                Pto1 = Region.Item(ir)
                Pto2 = Region.Item(Ih)
                ' Cross product of the edge ends about the centre. A repeated closing vertex adds
                ' a zero term.
                Px = (Pto1.X - CentroidX) * (Pto2.Y - CentroidY) - (Pto2.X - CentroidX) * (Pto1.Y - CentroidY)
                ao = ao + Px
                x2 = x2 + (Pto2.X - CentroidX + Pto1.X - CentroidX) * Px
                y2 = y2 + (Pto2.Y - CentroidY + Pto1.Y - CentroidY) * Px
            Next ir
        Next

        If N < 3 Then
            Return Nothing
        End If

        If ao <> 0.0 Then
            polyCentroid = New CatObjects.Point
            polyCentroid.X = CentroidX + x2 / (3 * ao)
            polyCentroid.Y = CentroidY + y2 / (3 * ao)
            Exit Function
        End If
        Return Nothing

p_salir:
        Return Nothing

    End Function

    Private Function PuntoMedio(ByRef p1 As CatObjects.Point, ByRef p2 As CatObjects.Point) As CatObjects.Point

        PuntoMedio = New CatObjects.Point
        PuntoMedio.X = (p1.X + p2.X) / 2.0
        PuntoMedio.Y = (p1.Y + p2.Y) / 2.0

    End Function

#End Region

    ''' <summary>
    ''' PartArea
    ''' Calcula el área de una parte
    ''' </summary>
    Public Function PartArea(ByRef Part As CatObjects.Points) As Double

        ' Signed area of one ring. The ring may be open or closed, since the loop wraps from the
        ' last point to the first and a repeated point adds nothing. Example:
        ' (0,0),(0,1),(1,1),(1,0) gives +1, and the reverse order gives −1.
        Dim PtI, PtJ As CatObjects.Point
        Dim I As Integer, AREA As Double
        PartArea = 0

        If (Part.Count < 1) Then Exit Function
        ' Subtracting a constant on every edge adds that constant times the sum of dx, which is
        ' zero around a closed ring. The result is unchanged, but the factors stay small for large
        ' coordinates.
        Dim ORIG_Y As Double = Part.Item(0).Y * 2.0
        For I = 0 To Part.Count - 1
            PtI = Part.Item(I)
            If (I = Part.Count - 1) Then
                PtJ = Part.Item(0)
            Else
                PtJ = Part.Item(I + 1)
            End If
            PartArea = PartArea + (PtJ.Y + PtI.Y - ORIG_Y) * (PtJ.X - PtI.X) / 2.0
        Next I

    End Function

#End Region

#Region "Determina si son iguales 2 Shape"

    ''' <summary>
    ''' ShapesIguales 
    ''' Determina si son iguales 2 shapes (sólo poligonos)
    ''' </summary>
    Public Function ShapesIguales(ByRef Shape1 As Object, ByRef Shape2 As Object, _
                        Optional Tolerancia As Double = 0.001, Optional precision As Double = 0.00005) As Boolean
        ' Compares the shapes' extents side by side within Tolerancia. Points and rectangles are
        ' decided on that alone. Polygons must also match in area, and then every piece
        ' Tramificador lists must be of type 3. Different shape kinds or any error give False.
        On Error GoTo p_salir
        ShapesIguales = True

        If Shape1 Is Nothing Or Shape2 Is Nothing Then Return False
        '  Compara en primer lugar los extents 
        Dim Ext1 As CatObjects.Rectangle
        Dim Ext2 As CatObjects.Rectangle

        If TypeOf Shape1 Is CatObjects.Point Then
            If TypeOf Shape2 Is CatObjects.Point = False Then Return False
            Ext1 = New CatObjects.Rectangle
            Ext1.Right = Shape1.X
            Ext1.Left = Shape1.X
            Ext1.Top = Shape1.Y
            Ext1.Bottom = Shape1.Y
        ElseIf TypeOf Shape1 Is CatObjects.Rectangle Then
            If TypeOf Shape2 Is CatObjects.Rectangle = False Then Return False
            Ext1 = Shape1
        ElseIf TypeOf Shape1 Is CatObjects.Polygon Then
            If TypeOf Shape2 Is CatObjects.Polygon = False Then Return False
            Ext1 = Shape1.Extent
        Else    ' Es línea
            If TypeOf Shape2 Is CatObjects.Line = False Then Return False
            Ext1 = Shape1.Extent
        End If

        If TypeOf Shape2 Is CatObjects.Point Then
            Ext2 = New CatObjects.Rectangle
            Ext2.Right = Shape2.X
            Ext2.Left = Shape2.X
            Ext2.Top = Shape2.Y
            Ext2.Bottom = Shape2.Y
        ElseIf TypeOf Shape2 Is CatObjects.Rectangle Then
            Ext2 = Shape2
        Else
            Ext2 = Shape2.Extent
        End If
        If Ext1.Bottom > Ext2.Bottom + Tolerancia Or Ext1.Bottom < Ext2.Bottom - Tolerancia Then Return False
        If Ext1.Top > Ext2.Top + Tolerancia Or Ext1.Top < Ext2.Top - Tolerancia Then Return False
        If Ext1.Left > Ext2.Left + Tolerancia Or Ext1.Left < Ext2.Left - Tolerancia Then Return False
        If Ext1.Right > Ext2.Right + Tolerancia Or Ext1.Right < Ext2.Right - Tolerancia Then Return False
        If TypeOf Shape1 Is CatObjects.Point Or TypeOf Shape1 Is CatObjects.Rectangle Then Return True

        Dim area1, area2 As Double
        If TypeOf Shape1 Is CatObjects.Polygon Then
            If TypeOf Shape2 Is CatObjects.Polygon Then
                area1 = Shape1.area
                area2 = Shape2.area
                ' The area limit is 2·Tolerancia times the diagonal of Shape2's extent. Example:
                ' 30×40 (diagonal 50) with 0.001 allows an area difference of 0.1.
                If Math.Abs(area1 - area2) > Math.Sqrt(Shape2.extent.width * Shape2.extent.width + _
                                                       Shape2.extent.height * Shape2.extent.height) * 2 * Tolerancia Then
                    Return False
                End If
            End If
        ElseIf TypeOf Shape1 Is CatObjects.Line Then

        End If

        Dim TR As New Tramificador.Tramifica
        TR.Precision = precision
        TR.XOffset = Math.Round(Shape1.Extent.center.X)
        TR.YOffset = Math.Round(Shape1.Extent.center.Y)
        ' Tolerances are raised to at least the precision.
        If Tolerancia < TR.Precision Then Tolerancia = TR.Precision
        TR.TolLineas = Tolerancia
        TR.TolPuntos = Tolerancia
        TR.TolRedondeo = 0.0

        Dim Lista(1) As Integer, NumObjetos As Integer, NumTrozos As Integer
        Dim NumPartes As Integer, NumPuntos As Integer
        Dim X() As Double, Y() As Double
        Dim valor, valor1 As Double
        Dim TipoListado As Integer


        Lista(0) = 0
        ReDim X(100), Y(100)
        GeomShapeLib.PoliCreate2(Shape1, NumPuntos, NumPartes, Lista, X, Y)
        NumObjetos = TR.AddPoliLinea(1, NumPuntos, NumPartes, Lista(0), X(0), Y(0))
        GeomShapeLib.PoliCreate2(Shape2, NumPuntos, NumPartes, Lista, X, Y)
        NumObjetos = TR.AddPoliLinea(2, NumPuntos, NumPartes, Lista(0), X(0), Y(0))

        ' RUN : TRAMIFICA 
        ' ------------------------------------------------------------------------
        NumObjetos = TR.EjecutaTramificacion()


        NumObjetos = TR.GetTramo(TipoListado, NumPuntos, NumPartes, Lista(0), X(0), Y(0))
        While NumObjetos = 1 Or NumObjetos = -3000
            If NumObjetos = -3000 Then
                If NumPuntos > UBound(Lista, 0) Then ReDim Lista(NumPuntos + 1)
                If NumPartes > UBound(X, 0) Then ReDim X(NumPartes + 1), Y(NumPartes + 1)
                NumObjetos = TR.GetTramo(TipoListado, NumPuntos, NumPartes, Lista(0), X(0), Y(0))
            End If

            ' The first piece of any other type gives False. If no pieces are returned, the result
            ' stays True.
            If TipoListado = 3 Then             ' Tramos Linea de Segmento
                ShapesIguales = True
            Else
                Return False
            End If
            NumObjetos = TR.GetTramo(TipoListado, NumPuntos, NumPartes, Lista(0), X(0), Y(0))
        End While

        Exit Function
p_salir:
        Return False

    End Function

#End Region

#Region "DPFILT  -  Filtro de Douglas-Peucker "

    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   RUTINAS DE CALCULO DE GEOMETRIA
    '   5.1-  Interpolación
    '   ----------------------------------------------------------
    '   CALCS    (TPP <-  Lin subconjunto de un linea )
    '   GeoPol   (Area de un poligono recursivo)
    '   FILTRO   ( Filtrado Douglas-Peucker)
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  FILTRADO DE LINEAS MEDIANTE EL ALGORITMO DE DOUGLAS-PEUCKER
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Esta rutina filtra una linea mediante el criterio
    '  Douglas-Peucker para filtrint de lineas. El algoritmo recursivo
    '  localiza aquellos vértices mas alejados de un segmento
    '  constituido por el primer y el última vértice de la
    '  linea;  el vertice mas alejado se selecciona como punto
    '  de giro de dos segmentos y se eligen los dos vertices
    '  mas alejados de cada uno de ellos respecto al subsegmento
    '  correspondiente.  El proceso termina cuando, siguiendo
    '  el recorrido del segmento de partida, todos los vértices
    '  quedan a una distancia de su subsegmento correspondiente
    '  (o la linea recta que contenga este).  Para el último
    '  caso se toma como distancia del punto a la linea
    '  la recta que contiene al segmento generador. se permite
    '  un radio de actuación(LINTOL) dentro del cual se
    '  comprueba el alineamiento de los vértices.
    '-----------------------------------------------------------------
    '   Entradas:
    '       NUMPTS   (I)  número de puntos
    '       X()      (I)  array de coordenadas X de puntos
    '       Y()      (I)  array de coordenadas Y de puntos
    '       LINTOL   (I)  Distancia maxima de cada punto a la
    '                     Linea resultante.
    '  Salida:
    '       NULPTS   (O)  Número de puntos resultantes
    '----------------------------------------------------------------------
    '
    '      REQUIERE  :  MAXDST   Busca vertice max distancia
    '                   POP,PUSH,EMPTY,STKINT,TOP PILA, STACK
    '                   DISTSQ   (COMPARADA CON ORIGINAL)
    '                   DSTCHK   (DISTANCIA CHECK)
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Function DPFilt(Pol As CatObjects.Polygon, Tol As Double) As CatObjects.Polygon

        ' Filters each part separately. Any exception returns Nothing.
        Try

            DPFilt = New CatObjects.Polygon
            Dim PartIN As CatObjects.Points, PartOUT As CatObjects.Points

            For Each PartIN In Pol.Parts
                PartOUT = DPFilt(PartIN, Tol)
                DPFilt.Parts.Add(PartOUT)
            Next PartIN
            Return DPFilt
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Douglas-Peucker on one part, done with an explicit stack instead of recursion. Coordinates
    ''' are copied into 1-based arrays X(1..NumPts), and squared distances are compared with
    ''' Tolerancia squared, so no square roots are needed. The first point is always kept, and kept
    ''' points come out in increasing index order. Example: for five points where only point 3 is
    ''' farther than Tolerancia from the chord 1–5, the output is 1, 3, 5.
    ''' </summary>
    Public Function DPFilt(ByRef Parte As CatObjects.Points, ByRef Tolerancia As Double) As CatObjects.Points


        Dim stackk As Integer, anchor As Integer, floater As Integer, INDEXX As Integer
        Dim NumPts As Integer
        Dim Lista1(), INDICE() As Integer
        Dim I As Integer, ISTKM1 As Integer, J As Integer
        Dim X(), Y() As Double
        Dim Punto As CatObjects.Point
        Dim sqdist, lintolsq As Double
        Dim Cierre As Boolean
        Dim ParteCerrada As CatObjects.Points
        Dim PilaVacia As String

        lintolsq = Tolerancia * Tolerancia

        ' Comprueba si el poligono es cerrado y queda abierto 
        If Parte.Item(0).DistanceTo(Parte.Item(Parte.Count - 1)) = 0 Then
            Dim DistMax = 0.0
            Dim dist As Double
            Dim OrigenIND, FinalIND As Integer
            Dim p1, p2 As CatObjects.Point
            For OrigenIND = 0 To Parte.Count - 2
                p1 = Parte.Item(OrigenIND)
                For FinalIND = OrigenIND + 1 To Parte.Count - 1
                    p2 = Parte.Item(FinalIND)
                    dist = (p2.X - p1.X) * (p2.X - p1.X) + (p2.Y - p1.Y) * (p2.Y - p1.Y)
                    If dist > DistMax Then
                        DistMax = dist
                        anchor = OrigenIND
                        floater = FinalIND
                    End If
                Next FinalIND
            Next OrigenIND
            If floater < anchor Then anchor = floater

            If anchor = 0 Then
                ' No hace nada 
                ParteCerrada = Parte
            Else
                ParteCerrada = New CatObjects.Points
                ' The rotated ring runs from anchor to the end, then from 1 to anchor again,
                ' skipping index 0 because the old last point repeats it. Example: A,B,C,D,A with
                ' anchor 2 becomes C,D,A,B,C.
                For FinalIND = anchor To Parte.Count - 1
                    p1 = Parte.Item(FinalIND)
                    ParteCerrada.Add(p1)
                Next FinalIND
                For FinalIND = 1 To anchor
                    p1 = Parte.Item(FinalIND)
                    ParteCerrada.Add(p1)
                Next FinalIND
            End If
        Else
            ParteCerrada = Parte
        End If

        ' Chapuza si el número de puntos es muy pequeñito 
        NumPts = ParteCerrada.Count
        ' Fewer than 3 points are returned unfiltered; the result may be the input object itself.
        If NumPts < 3 Then Return ParteCerrada

        ' The stack and output index tables hold up to 2·NumPts+1 entries. Index 0 of every array
        ' is unused.
        ReDim Lista1(2 * NumPts + 1), INDICE(2 * NumPts + 1), X(NumPts), Y(NumPts)

        '   Transfiere el numero de puntos y el array de coordenadas
        '   a las nuevas variables RXY y los predispoen para su filtrado
        For I = 1 To NumPts
            Punto = ParteCerrada.Item(I - 1)
            X(I) = Punto.X
            Y(I) = Punto.Y
        Next I

        '   Inicializa componentes para el proceso y
        '   pasa los dos primeros indicadores por el proceso
        '   para iniciar el proceso
        stackk = 1
        anchor = 1
        floater = NumPts
        sqdist = 0.0
        INDEXX = NumPts
        INDICE(stackk) = 1
        STKINT(Lista1, ISTKM1)
        PUSH(Lista1, ISTKM1, floater)

        ' When both ends are the same point, the chord 1→NumPts has zero length. The vertex
        ' farthest from point 1 is pushed as a first floater, so the ring is split into two real
        ' chords before any tolerance test.
        If (X(1) = X(NumPts)) And (Y(1) = Y(NumPts)) Then    ' {POL CERRADO} 
            '  Determina el punto más lejano y lo incluye 
            MAXDST(X, Y, NumPts, INDEXX)
            floater = INDEXX
            PUSH(Lista1, ISTKM1, floater)
        End If

        '   Inicio Bucle de Proceso.   Ciclar hasta que todos los
        '   ciclos se ajustan al criterio de resolución (RESDIT)
        '   o  no hay mas puntos en una linea (FLOATR=ANCHOR+1)
        Do
            '   Determina el punto más contribuibles a la linea
            '   y pone el indicador de mismo (INDEXX-get) y la
            '   distanciacuadrada en la separación del segmento (SQDIST)
            DSTCHK(X, Y, NumPts, anchor, floater, INDEXX, sqdist)

            '   Si el punto más contribuyente es compatible corta
            '   el ciclo de proceso denegando e campo del flotador
            '   indicado por el punto más contribuyente, sino
            '   fuerza el salto por el proceso para iniciar un
            '   nuevo sub-segmento
            If sqdist >= lintolsq Then
                floater = INDEXX
                PUSH(Lista1, ISTKM1, floater)

                '   si el ciclo ha atrapado puntos más de uno
                '   (DANG=FLOATR-ANCHOR<=1 entonces ha terminado con
                '   el sub-segmento actual. Para iniciar el nuevo
                '   se extrae el punto anchor actual del pila y se
                '   inserta directamente en el STACK de la tabla
                '   Index (INDICE).
                '   Si la pila está vacía se termina el proceso
                '   principal
                Do While (floater - anchor) <= 1
                    '  Extrae de la pila el ultimo elemento
                    POP(Lista1, ISTKM1, anchor)
                    stackk = stackk + 1
                    INDICE(stackk) = anchor
                    PilaVacia = ""
                    SEMPTY(Lista1, ISTKM1, PilaVacia)
                    If PilaVacia = "Y" Then GoTo Fin_proceso       '  Final de proceso 
                    TOP(Lista1, ISTKM1, floater)
                Loop
            Else
                ' Every vertex between anchor and floater is within tolerance. They are dropped,
                ' and the floater is kept and becomes the next anchor.
                POP(Lista1, ISTKM1, anchor)
                stackk = stackk + 1
                INDICE(stackk) = anchor
                PilaVacia = ""
                SEMPTY(Lista1, ISTKM1, PilaVacia)
                If PilaVacia = "Y" Then Exit Do
                TOP(Lista1, ISTKM1, floater)
            End If
        Loop

Fin_proceso:

        DPFilt = New CatObjects.Points
        ' INDICE(1..stackk) lists the kept input indices in order.
        For J = 1 To stackk
            Punto = New CatObjects.Point
            Punto.X = X(INDICE(J))
            Punto.Y = Y(INDICE(J))
            DPFilt.Add(Punto)
        Next J

        ' Vacía resto de parámetros 
        NumPts = stackk
        Lista1 = Nothing
        INDICE = Nothing

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  INICIADOR DE LA PILA
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Poner cero al indicador del pila
    '-------------------------------------------------------
    '  Salida:
    '
    '       STKTOP  (I-O) indicador del pila
    '-------------------------------------------------------
    Private Sub STKINT(ByRef STAK() As Integer, ByRef STKTOP As Integer)

        ' Top 0 means empty, and index 0 is never used.
        Dim I As Integer

        STKTOP = 0
        For I = 1 To UBound(STAK, 0)
            STAK(I) = 0
        Next I

    End Sub


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  DETERMINACIÓN DEL PUNTO MAS DISTANTE
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Determina el punto mas distante en X(1),Y(1) desde
    '  el final del almacen de entrada X() e Y(), donde
    '  los valores NPTS son el número de puntos.
    '--------------------------------------------------------
    '  Entradas:
    '       N   : indicador del número de puntos
    '       X() : array del coodenada X
    '       Y() : array del coodenada Y
    '
    ' Salida:
    '       Index: array indicador que I es el punto más
    '                   distante
    '
    '--------------------------------------------------------
    Private Sub MAXDST(ByRef X() As Double, ByRef Y() As Double, ByRef NPTS As Integer, ByRef Index As Integer)

        ' Only points 2..NPTS−1 are candidates. Index is left unchanged if none is farther than 0
        ' from point 1.
        Dim SQDIST2 As Double, MaxDISTC As Double
        Dim I As Integer

        MaxDISTC = 0.0
        For I = 2 To NPTS - 1
            SQDIST2 = (X(1) - X(I)) ^ 2 + (Y(1) - Y(I)) ^ 2
            If SQDIST2 > MaxDISTC Then
                MaxDISTC = SQDIST2
                Index = I
            End If
        Next I

    End Sub


    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   OBTIENE TOP DE LA PILA
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Obtine a ultima entrada de la pila sin reducir
    '  esta.
    ' ...........................................................
    '  Entradas:
    '       STAK() :   Pila
    '       STKTOP :   Indicador del TOP del pila
    '  Salida:
    '       ELEM  :    último elemento entrado en la pila
    '
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub Top(ByRef STAK() As Integer, ByRef STKTOP As Integer, ByRef ELEM As Integer)

        ' Underflow only writes to the console and leaves ELEM unchanged.
        If STKTOP < 1 Then
            Console.WriteLine(" **** ERROR INTERNO - PILA UNDERFLOW")
            Exit Sub
        Else
            ELEM = STAK(STKTOP)
        End If

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' MEMORIZAR EN LA PILA
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Entrada de datos en la pila
    ' ..................................................
    '  ENTRADAS:
    '       ELEM : Elemento a entrar en le pila(datos INT)
    '       STACK : Array que guarda la pila
    '       STKTOP : Indicador de top de datos en la pila
    '  SALIDA:
    '       STKTOP : Indicador actualizado top de la pila
    '       STACK : PILA
    '
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub PUSH(ByRef STAK() As Integer, ByRef STKTOP As Integer, ByRef ELEM As Integer)

        ' On overflow the element is dropped after a console message; no exception is raised.
        If STKTOP >= UBound(STAK, 0) Then
            Console.WriteLine("******OVERFLOW POR PROBLEMAS INTERNOS ")
            Exit Sub
        End If

        STKTOP = STKTOP + 1
        STAK(STKTOP) = ELEM

    End Sub


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  BUSQUEDA DE PUNTO MÁS LEJANO AL SEGMENTO DEFINIDO
    '   POR anchor-floater
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Determina el punto mas distante en X(alguno de
    '  anchor a floater y retorna el indicador e dicho
    '  punto en 'index';  con distancia cuadrada en
    '  SQDIST.
    '  Si no se encuentra ningún punto entre anchor y
    '  floater, queda cero la distancia (sqdist).
    ' -----------------------------------------------------
    '  Entradas:
    '
    '       X(),
    '       Y()  : Array de coodenadas x e y
    '       NPTS : Número total de puntos
    '       ANCHOR : Indicador d elos puntos origen
    '       FLOATR : Indicador de los puntos destino
    '       Example:
    '           ANCHOR=2, FLOATR=6,   X(3),Y(3) = punto mas
    '                                 contribuibles
    '       Salida:
    '            Index : macena el index del punto más alejado (X(Y))
    '            sqdist: distancia cuadrada (mayor) entre anchor y floatr
    '------------------------------------------------------
    Private Sub DSTCHK(ByVal X() As Double, ByVal y() As Double, ByVal NPTS As Integer, _
                       ByVal ANCHOR As Integer, ByVal FLOATR As Integer, ByRef Index As Integer, ByRef SQDIST As Double)

        Dim INDEXC, PN(3) As Integer    '  [max.array=2 para DISTSQ call]
        Dim SQD, ITMP As Double, MaxDIST As Double, I As Double

        ' Adjacent indices leave nothing to test: SQDIST is 0 and Index is unchanged. Because of
        ' >=, the later index wins a tie.
        If (FLOATR - ANCHOR <= 1) Then
            SQDIST = 0.0
            Exit Sub
        Else
            MaxDIST = 0.0
            PN(2) = ANCHOR

            PN(3) = FLOATR
            For I = ANCHOR + 1 To FLOATR - 1
                PN(1) = I
                SQDIST = DISTSQ(X, y, NPTS, PN)
                If SQDIST >= MaxDIST Then
                    MaxDIST = SQDIST
                    Index = I
                End If
            Next I

            SQDIST = MaxDIST
        End If

    End Sub

    ''' <summary>
    ''' Squared distance from point PN(1) to the infinite line through PN(2) and PN(3). Coincident
    ''' ends fall back to point distance. Example: ends (0,0),(4,4) and point (0,4) give 256/32 = 8,
    ''' a distance of 2.83.
    ''' </summary>
    Private Function DISTSQ(ByVal X() As Double, ByVal y() As Double, ByVal NPTS As Integer, ByVal PN() As Integer) As Double

        'Takes 3 points and determines the distance squared between them
        ' and from point 1 to the line formed by points 2 and 3.
        '
        ' inputs:
        '      X :   array storing the X coordinate
        '      y :   array storing the y coordinate
        '      pn (In,Out) That is a subscript array sothat
        '      where
        '      pn(1)=point where to calculate the distance
        '      pn(2)=start point of the line
        '      pn(3)=end point of the line
        ' outputs:
        '       D = distance between points

        Dim SQDIST As Double
        Dim X1, X2, X3, Y1, Y2, Y3 As Double

        X1 = X(PN(1))       ' <-  X1 = X[pn[1]] 
        Y1 = y(PN(1))       ' <-  y1 = y[pn[1]]
        X2 = X(PN(2))
        Y2 = y(PN(2))
        X3 = X(PN(3))
        Y3 = y(PN(3))

        If (X2 = X3) And (Y2 = Y3) Then
            SQDIST = (X1 - X2) ^ 2 + (Y1 - Y2) ^ 2
            Return SQDIST
            '   If pn(2)=pn3, simple calculation
        ElseIf Y2 = Y3 Then  'Linea vertical u horizontal  
            '   Mismo valor en Y  
            SQDIST = (Y1 - Y2) ^ 2
            Return SQDIST
        ElseIf (X2 = X3) Then '   Mismo valor de X
            SQDIST = (X1 - X2) ^ 2
            Return SQDIST
        Else        '  Caso de punto no repetido: usa la ecuacion de la linea'
            Dim A, B, C, num, den As Double
            A = Y2 - Y3
            B = X3 - X2
            C = X3 * Y2 - X2 * Y3
            num = (A * X1 + B * Y1 - C) ^ 2
            den = A ^ 2 + B ^ 2
            Return num / den
        End If

    End Function

    Private Sub POP(ByRef STAK() As Integer, ByRef STKTOP As Integer, ByRef ELEM As Integer)

        ' Underflow only writes to the console and leaves ELEM unchanged.
        If STKTOP < 1 Then
            Console.WriteLine(" **** PROBLEMAS INTERNOS  - LA PILA SE HA DESBLOQUEADO ")
            Exit Sub
        End If

        ELEM = STAK(STKTOP)
        STKTOP = STKTOP - 1

    End Sub


    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  DETERMINACION DEL PILA VACIA
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Proceso que determina si el pila está vacio
    '   y retorna esto en pilaempty.
    '
    '  Entradas:
    '       STAK() : el pila
    '       STKTOP : indicador vacio
    '
    '  Salida:
    ' -------------------------------------------------
    '       EMP IF TRUE    :  "YES"
    '              else      "NO"
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub SEMPTY(ByRef STAK() As Integer, ByRef STKTOP As Integer, ByRef EMP As String)

        ' Returns "Y" or "N". DPFilt compares with "Y".
        EMP = "N"
        If STKTOP <= 0 Then EMP = "Y"

    End Sub


#End Region

#Region "Arregla Polígonos Autointersecados"
    ''' <summary>
    ''' Rebuilds a self-intersecting polygon through Tramificador and returns one rebuilt polygon
    ''' whose interior point lies inside the input. When several qualify, the largest by Area is
    ''' returned. An oversize input, no result, or an exception returns the input unchanged. The two
    ''' program-error paths below exit with Nothing.
    ''' </summary>
    Public Function ArreglaPoligono(Poligono As Object, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005, Optional ByVal Silent As Boolean = False) As CatObjects.Polygon

        Try
            Dim Tram As New Tramificador.Tramifica
            Tram.Precision = precision
            Tram.XOffset = Math.Round(Poligono.Extent.center.X)
            Tram.YOffset = Math.Round(Poligono.Extent.center.Y)
            ' Size limit is 2·precision·2000000000. Example: the default precision of 0.00005
            ' allows an extent up to 200,000 units on either side.
            Dim umbraldist = 2000000000
            Dim umbral = 2.0 * precision * umbraldist
            If Poligono.extent.height > umbral Or Poligono.extent.width > umbral Then
                If Not Silent Then
                    MessageBox.Show("El tamaño del polígono es demasiado grande para la precisión indicada")
                End If
                Return Poligono
            End If
            Tram.TolLineas = Tolerancia
            Tram.TolPuntos = Tolerancia
            Tram.TolRedondeo = 0.0
            Tram.PrimeraLineaRigida = 0


            Const Nparts = 1
            Const NptsMax = 100
            Dim Lista(Nparts), NumObjetos As Integer, NumTrozos As Integer
            Dim NumPartes As Integer, NumPuntos As Integer
            Dim X() As Double, Y() As Double
            Dim pol As CatObjects.Polygon, Pol2 As CatObjects.Polygon
            Dim III As CatObjects.Collection, JJJ As CatObjects.Collection, KKK As CatObjects.Collection
            Dim POLS() As CatObjects.Polygon, Pols2() As CatObjects.Polygon      ' Copia del poligono obtenido a medida que repuebla Trozos
            Dim centroides() As CatObjects.Point, Name As String
            Dim ColRepartir As CatObjects.Collection
            Dim P1 As CatObjects.Point, ptCentroideRepartir As CatObjects.Point


            Lista(0) = 0
            ReDim X(NptsMax), Y(NptsMax)
            pol = Nothing
            GeomShapeLib.PoliCreate2(Poligono, NumPartes, NumPuntos, Lista, X, Y)
            NumObjetos = Tram.AddPoliLinea(1, NumPartes, NumPuntos, Lista(0), X(0), Y(0))

            ' RUN : TRAMIFICA 
            ' ------------------------------------------------------------------------
            NumObjetos = Tram.EjecutaTramificacion()

            ' These message boxes show even when Silent is True.
            If NumObjetos <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede arreglar polígono")
                Exit Function
            End If

            ' RUN: Paso 2 Construcción de polígonos 
            ' ------------------------------------------------------
            NumObjetos = Tram.ConstruyePoligonos(1)
            If NumObjetos <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Exit Function
            End If
            ' Bucle de lectura de polÍgonos construidos
            ' ------------------------------------------
            Do
                ' Toma algunas dimensiones para el buffer de memoria 
                NumPartes = UBound(Lista, 0)
                NumPuntos = UBound(X, 0)
                NumObjetos = Tram.GetPoligono(NumPartes, NumPuntos, Lista(0), X(0), Y(0))

                ' Si el buffer de memoria es pequeño obtin dimnesiones y lo solicita)
                If NumObjetos = -3000 Then
                    If NumPartes > UBound(Lista, 0) Then ReDim Lista(NumPartes + 1)
                    If NumPuntos > UBound(X, 0) Then ReDim X(NumPuntos + 1), Y(NumPuntos + 1)

                    ' Vuelve a solicitar la toma de datos de polígonos 
                    NumObjetos = Tram.GetPoligono(NumPartes, NumPuntos, Lista(0), X(0), Y(0))

                End If

                Select Case NumObjetos
                    Case 1 'objeto forma polígono, promociona las partes como trozos
                        Pol2 = GeomShapeLib.ShapeCreate2(23, _
                        NumPartes, NumPuntos, Lista, X, Y)
                        ' Parts are reversed so every rebuilt polygon has non-negative Area.
                        If Pol2.Area < 0 Then
                            For Each PARTi As CatObjects.Points In Pol2.Parts
                                PARTi.Reverse()
                            Next
                        End If

                        ' A Line input returns the first rebuilt polygon with no inside test.
                        If TypeOf (Poligono) Is CatObjects.Line Then
                            pol = Pol2
                            Exit Do
                        Else
                            Dim PointX = GetCentroide(Pol2)
                            If Poligono.IsPointIn(PointX) Then
                                If pol Is Nothing Then
                                    pol = Pol2
                                Else
                                    If Not Silent Then
                                        MessageBox.Show("ERROR: al arreglar un polígono salen dos!!. No obstante se continúa...")
                                    End If
                                    If pol.Area < Pol2.Area Then
                                        pol = Pol2
                                    End If
                                End If
                            End If
                        End If

                End Select

            Loop While NumObjetos = 1


            If pol Is Nothing Then
                If Not Silent Then
                    MessageBox.Show("ArreglaPoligono es nothing")
                End If
                Return Poligono
            End If


            Return pol


        Catch ex As Exception
            Return Poligono
        End Try


    End Function


#End Region

    ''' <summary>
    ''' Cuts each part of shape at its first crossing with segment a–B. The shape is changed in
    ''' place, and the piece after the cut is appended as a new part. The For bound is read once, so
    ''' parts appended during the call are not revisited. If either end point is Nothing, the result
    ''' is False. On an error the result is whether any cut was made so far.
    ''' </summary>
    Public Function TroceaLineaConSegmento(ByVal a As CatObjects.Point, ByVal B As CatObjects.Point, ByRef shape As CatObjects.Line, Optional ByVal Tolerancia As Double = 0.00001) As Boolean
        On Error GoTo p_salir
        '  Busca intersección de linea con segmento de línea infinita 
        ' ***************************************************************
        Dim HayCorte As Boolean, NuevaParte As CatObjects.Points
        Dim II As Integer, PP As Integer, Pto1 As CatObjects.Point
        Dim JJ As Integer, QQ As Integer, PP2 As CatObjects.Point

        HayCorte = False
        TroceaLineaConSegmento = False

        If (a Is Nothing) Or (B Is Nothing) Then Exit Function

        ' Busca interesctos del segmento con las partes del map shape 

        ' Recorre todas las partes
        For II = 0 To shape.Parts.Count - 1

            Dim Partes = shape.Parts(II)
            Dim Point2, Pto2 As CatObjects.Point

            ' Recorre todos los vértices de la parte 
            For JJ = 0 To Partes.Count - 2
                Pto2 = New CatObjects.Point
                If GetCorte(a, B, Partes.Item(JJ), Partes.Item(JJ + 1), Pto2) Then
                    Dim PuntoInters = New CatObjects.Point
                    Console.WriteLine("Hay corte en punto " & Pto2.X & "," & Pto2.Y)

                    ' A crossing within Tolerancia of the part's first point on its first segment,
                    ' or of its last point on its last segment, is ignored. This avoids a
                    ' zero-length piece at either end.
                    If (JJ <> 0 Or Pto2.DistanceTo(Partes.Item(0)) >= Tolerancia) And _
                  (JJ <> Partes.Count - 2 Or Pto2.DistanceTo(Partes.Item(JJ + 1)) >= Tolerancia) Then
                        HayCorte = True
                        ' Parte el tramo en dos 
                        ' --------------------------------------------------------------
                        NuevaParte = New CatObjects.Points
                        NuevaParte.Add(Pto2)
                        For QQ = JJ + 1 To Partes.Count - 1
                            NuevaParte.Add(Partes.Item(QQ))
                        Next
                        shape.Parts.Add(NuevaParte)
                        ' Example: part P0,P1,P2,P3 crossed on P1–P2 at X becomes P0,P1,X, and the
                        ' new part is X,P2,P3.
                        Partes.Set((JJ + 1), Pto2)
                        For QQ = Partes.Count - 1 To JJ + 2 Step -1
                            Partes.Remove(JJ + 2)
                        Next
                        Exit For
                    End If
                End If
            Next
        Next

        Return HayCorte

p_salir:
        ShowError("TroceaLineaConSegmento ()", Nothing, False)
        Return HayCorte

    End Function

    ''' <summary>
    ''' Segment–segment intersection with both ends included. Parallel or collinear segments give
    ''' False, even when they overlap. PuntoCorte is filled only if the caller passes an existing
    ''' point. Example: (0,0)–(2,2) against (0,2)–(2,0) gives UA = UB = 0.5 and the point (1,1).
    ''' </summary>
    Public Function GetCorte(ByVal a As CatObjects.Point, ByVal B As CatObjects.Point, ByVal C As CatObjects.Point, ByVal d As CatObjects.Point, Optional ByRef PuntoCorte As CatObjects.Point = Nothing) As Boolean

        ' Determina si hay corte en proyección
        ' *************************************
        Dim HayCorte As Boolean
        Dim denominador, numerador As Double, UA, UB As Double

        GetCorte = False
        If aMin(a.X, B.X) > aMax(C.X, d.X) Then Exit Function
        If aMax(a.X, B.X) < aMin(C.X, d.X) Then Exit Function
        If aMin(a.Y, B.Y) > aMax(C.Y, d.Y) Then Exit Function
        If aMax(a.Y, B.Y) < aMin(C.Y, d.Y) Then Exit Function

        denominador = (d.X - C.X) * (a.Y - B.Y) - (a.X - B.X) * (d.Y - C.Y)
        If denominador = 0 Then Exit Function

        numerador = (d.X - C.X) * (a.Y - C.Y) - (d.Y - C.Y) * (a.X - C.X)
        UA = numerador / denominador
        ' UA is the position along a–B and UB the position along C–d. Both must lie in 0..1.
        If UA < 0 Or UA > 1 Then Exit Function

        numerador = (a.X - C.X) * (a.Y - B.Y) - (a.Y - C.Y) * (a.X - B.X)
        UB = numerador / denominador
        If UB < 0 Or UB > 1 Then Exit Function

        GetCorte = True
        If PuntoCorte IsNot Nothing Then
            PuntoCorte.X = a.X + UA * (B.X - a.X)
            PuntoCorte.Y = a.Y + UA * (B.Y - a.Y)
        End If

    End Function

#Region "ELIMINA       ->      PUNTOS DUPLICADOS"
    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' ELIMINA  PUNTOS DUPLICADOS                        '
    ' ------------------------------------------------- '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' Elimina puntos duplicados las partes de una linea o polígono puntos
    ''' </summary>
    Public Function EliminaPuntosDuplicados(ByVal Parte As Object, ByVal Tolerancia As Double)

        ' Polygon and Line inputs are rebuilt part by part, and any other type returns Nothing.
        On Error GoTo p_salir
        Dim Parts As CatObjects.Points, Parts2 As CatObjects.Points

        If TypeOf Parte Is CatObjects.Polygon Then
            EliminaPuntosDuplicados = New CatObjects.Polygon
            ' Poligono 
            For Each Parts In Parte.Parts
                If Parts.Item(Parts.Count - 1).DistanceTo(Parts.Item(0)) > 0.000001 Then
                    ' Lo convierte en poligono si es necesario 
                    Parts.Add(Parts.Item(0))
                End If
                Parts2 = EliminaPuntosDuplicados(Parts, Tolerancia)
                ' If the part result is Nothing, the original part is kept.
                If Parts2 Is Nothing Then Parts2 = Parts
                ' Rings left with fewer than 3 points are dropped.
                If Parts2.Count >= 3 Then
                    EliminaPuntosDuplicados.Parts.Add(Parts2)
                End If
            Next
        ElseIf TypeOf Parte Is CatObjects.Line Then
            EliminaPuntosDuplicados = New CatObjects.Line
            '   línea 
            For Each Parts In Parte.Parts
                Parts2 = EliminaPuntosDuplicados(Parts, Tolerancia)
                If Parts2 Is Nothing Then Parts2 = Parts
                EliminaPuntosDuplicados.Parts.Add(Parts2)
            Next
        ElseIf TypeOf Parte Is CatObjects.Points Then
            EliminaPuntosDuplicados = New CatObjects.Points
            Dim II As Integer, JJ As Integer, Break1 As Boolean, Ultimo As Integer
            II = 0
            Ultimo = Parte.Count - 1
            Do While II < Ultimo
                EliminaPuntosDuplicados.Add(Parte.Item(II))
                JJ = II + 1
                Break1 = False
                Do While JJ < Ultimo
                    JJ = JJ + 1
                    If Math.Abs(Parte.Item(JJ - 1).X - Parte.Item(II).X) > Tolerancia Or Math.Abs(Parte.Item(JJ - 1).Y - Parte.Item(II).Y) > Tolerancia Then
                        Break1 = True
                        Exit Do
                    End If
                Loop
                If JJ = Ultimo Then
                    '   -    Añadimos el ultimo duplicado 
                    If Break1 Then
                        EliminaPuntosDuplicados.Add(Parte.Item(JJ - 1))
                    End If
                    EliminaPuntosDuplicados.Add(Parte.Item(JJ))
                    Exit Function
                End If
                II = JJ - 1
            Loop
        End If

p_salir:

    End Function
#End Region

#Region "Otros"

    ''' <summary>
    ''' Factores must allow indices 1..3; index 0 is never touched. All three are 0 for Nothing, a
    ''' non-polygon, a multipart polygon, or fewer than 3 points. Example for the unit square:
    ''' factor 1 = 1, factor 2 = √2/4 ≈ 0.354, factor 3 = 4π/16 ≈ 0.785, and a circle gives 1 for
    ''' factor 3.
    ''' </summary>
    Public Sub CalculaFactoresForma(ByVal shape As Object, Factores() As Double)
        ' Los factores de forma en cada situación son :
        ' 1.-  Elongatedness 
        ' 2.-  Compactness Coefficient
        ' 3.-  Perimeter --> Shape Complexity Penalty
        '
        ' Inputs:   SHAPE  (I)     forma  tipo polígono de la que se quiere calcular los factores 
        ' Output:   Factores (O)     matriz que acumula los factores de forma 

        On Error GoTo p_salir

        Const Factor1 As Integer = 1, Factor2 As Integer = 2, Factor3 As Integer = 3
        Dim PEce As Double

        Factores(Factor1) = 0.0
        Factores(Factor2) = 0.0
        Factores(Factor3) = 0.0

        ' Se calculan los factores para los polígonos 
        ' ***********************************************
        If shape Is Nothing Then Exit Sub
        If TypeOf shape Is CatObjects.Polygon = False Then Exit Sub
        If shape.Parts.Count <> 1 Then Exit Sub     ' Sólo computa los polígonos de una parte
        Dim Part0 As CatObjects.Points = shape.Parts(0)

        ' El polígono debe tener como mínimo tres puntos
        ' ***************************************************
        If Part0.Count < 3 Then Exit Sub

        Dim ELONG As Double, DIST2 As Double, DELTAX As Double, DELTAY As Double
        Dim CMAX As Double, CMIN As Double, TERM As Double
        Dim PointI, PointJ As CatObjects.Point
        Dim I As Integer, K As Integer, MaxPoint1, MaxPoint2 As CatObjects.Point

        ' FACTOR 1       Elongatedness    'Axialidad'
        ' ********************************************
        ELONG = 0.0
        For I = 0 To Part0.Count - 2
            PointI = Part0.Item(I)
            For K = I + 1 To Part0.Count - 1
                Dim l1 As CatObjects.Point = Part0.Item(K)
                DELTAX = l1.X - PointI.X
                DELTAY = l1.Y - PointI.Y
                DIST2 = DELTAX * DELTAX + DELTAY * DELTAY
                If DIST2 > ELONG Then
                    ELONG = DIST2
                    MaxPoint1 = PointI
                    MaxPoint2 = l1
                End If
            Next K
        Next I

        ' If every vertex coincides, MaxPoint1 is never set. The next line raises an error, the
        ' handler reports it, and the factors remain 0.
        Dim LongMax = Math.Sqrt(ELONG)
        DELTAX = MaxPoint2.X - MaxPoint1.X
        DELTAY = MaxPoint2.Y - MaxPoint1.Y
        Dim TotalSumCMAX = 0.0, TotalSumCMIN = 0.0
        For Each PointJ In Part0
            ' The cross product is the signed distance from the major axis times LongMax. The
            ' largest value on each side is kept, then divided by LongMax.
            TERM = DELTAX * (PointJ.Y - MaxPoint1.Y) - DELTAY * (PointJ.X - MaxPoint1.X)
            If TERM < 0 Then
                TERM = -TERM
                If TERM > TotalSumCMAX Then
                    TotalSumCMAX = TERM
                End If
            Else
                If TERM > TotalSumCMIN Then
                    TotalSumCMIN = TERM
                End If
            End If
        Next PointJ

        TotalSumCMAX = TotalSumCMAX / LongMax
        TotalSumCMIN = TotalSumCMIN / LongMax

        ' FACTOR 2    Compactness Coefficient  'Ratio campusidad' 
        ' *************************************************
        '   Perimeter geométrico 
        Dim Perimetro = shape.Perimeter
        Factores(Factor1) = (TotalSumCMAX + TotalSumCMIN) / LongMax
        Factores(Factor2) = LongMax / Perimetro

        ' FACTOR 3   Shape Complexity Penalty
        ' **************************************
        Factores(Factor3) = (12.566370616 * shape.area) / (Perimetro * Perimetro)

        Exit Sub

p_salir:
        ShowError("Error calculando factores de forma", Nothing, False)
    End Sub

    ''' <summary>
    ''' Distancia rapida  Manhantan
    ''' </summary>
    Public Function DistanciaRapida(ByVal dX As Double, ByVal dY As Double) As Double

        ' Cálculo de distancia rápida Manhantan 
        ' ***************************************
        dX = Math.Abs(dX)
        ' The result is the sum minus two thirds of the smaller component, as an approximation of
        ' the Euclidean length. Example: (3,4) gives 5 exactly, and (1,1) gives 1.333 against
        ' 1.414.
        dY = Math.Abs(dY)
        Dim MINIMO As Double
        If (dX < dY) Then
            MINIMO = dX
        Else
            MINIMO = dY
        End If
        Return dX + dY - 0.6666666 * MINIMO


    End Function

    ''' <summary>
    ''' Determina si son iguales dos líneas
    ''' </summary>
    Public Function LineasIguales(ByVal Tolerancia As Double, ByVal Linea1 As CatObjects.Line, ByVal Linea2 As CatObjects.Line)

        '   DETERMINA SI DOS LÍNEAS SON IGUALES 
        '   *************************************
        LineasIguales = False
        ' Parts may match in any order and direction. Pairing is not one-to-one, so {A,A} equals
        ' {A,B}.
        If Linea1.Parts.Count <> Linea2.Parts.Count Then Exit Function
        Dim Part1, Part2 As CatObjects.Points, BOOL As Boolean
        For Each Part1 In Linea1.Parts
            BOOL = False
            For Each Part2 In Linea2.Parts
                If PartesIguales(Tolerancia, Part1, Part2) Then
                    BOOL = True
                    Exit For
                End If
            Next
            If BOOL = False Then Exit Function
        Next
        LineasIguales = True

    End Function

    ''' <summary>
    ''' Determina si son iguales dos partes
    ''' </summary>
    Public Function PartesIguales(ByVal Tolerancia As Double, ByVal Parte1 As CatObjects.Points, ByVal Parte2 As CatObjects.Points) As Boolean


        PartesIguales = False
        '   DETERMINA SI DOS PARTES SON IGUALES 
        '   Sin tener en cuenta en la dirección de entrada
        '   *************************************
        Dim Directo As Boolean
        ' Forward order is chosen whenever the first points match, with no retry in reverse. Rings
        ' starting at different vertices are not equal.
        If Parte1.Count <> Parte2.Count Then Exit Function
        If PuntosIguales(Tolerancia, Parte1.Item(0), Parte2.Item(0)) Then
            Directo = True
        ElseIf PuntosIguales(Tolerancia, Parte1.Item(0), Parte2.Item(Parte2.Count - 1)) Then
            Directo = False
        Else
            Exit Function
        End If
        Dim INI_PARTE2, FIN_PARTE2, incremento As Integer
        Dim Ipunto1, Jpunto2 As Integer
        If Directo = True Then
            INI_PARTE2 = 0
            FIN_PARTE2 = (Parte2.Count) - 1
            incremento = 1
        Else
            INI_PARTE2 = (Parte2.Count) - 1
            FIN_PARTE2 = 0
            incremento = -1
        End If
        Ipunto1 = 0
        For Jpunto2 = INI_PARTE2 To FIN_PARTE2 Step incremento
            If Not PuntosIguales(Tolerancia, Parte1.Item(Ipunto1), Parte2.Item(Jpunto2)) Then
                Exit Function
            End If
            Ipunto1 = Ipunto1 + 1

        Next Jpunto2

        PartesIguales = True

    End Function

    ''' <summary>
    ''' DETERMINA LA DISTANCIA DE UN PUNTO A UNA LÍNEA, PRIMERO VE SI ESTA SEGUN LA
    ''' NORMAL DEL ELEMENTO Y SINO SIGUE MIRANDO CORTES EN LAS PRÓXIMAS NORMALES 
    ''' </summary>    
    ''' <remarks> Controlar el error </remarks>
    Public Function DistanciaSegunLinea(ByVal shape As CatObjects.Line, ByVal Point As Object, ByVal Tolerancia As Double) As Double

        ' Returns the distance along the line to where Point snaps, preferring a vertex within
        ' Tolerancia over a perpendicular foot. Example: line (0,0),(10,0),(10,10) with point
        ' (10.001,5) and tolerance 0.01 gives 15. A non-point input returns the smallest value
        ' over its vertices, or −1 if it has none.
        On Error GoTo p_salir
        Dim Part1 As CatObjects.Points, Part2, Part3 As CatObjects.Point
        Dim PointMin1 As New CatObjects.Point, PointMin2 As New CatObjects.Point
        Dim PointTemp1, PointTemp2 As CatObjects.Point
        Dim Point1 As New CatObjects.Point
        Dim Dist2 As Double, DistMin1 As Double, DistMin2 As Double, gl As Double
        Dim I As Integer, J As Integer
        Dim TLEnvelope As CatObjects.Rectangle
        Dim Extent As Double, ExtentPunto As Double, ExtentSegmento As Double

        ' El punto es un array de puntos  
        If TypeOf (Point) Is CatObjects.Point = False Then
            DistanciaSegunLinea = -1.0
            For Each Part1 In Point.Parts
                For Each Part2 In Part1
                    Dist2 = DistanciaSegunLinea(shape, Part2, Tolerancia)
                    If DistanciaSegunLinea < 0 Then
                        DistanciaSegunLinea = Dist2
                    Else
                        If Dist2 < DistanciaSegunLinea Then
                            DistanciaSegunLinea = Dist2
                        End If
                    End If
                Next
            Next Part1
            Exit Function
        End If

        ' Crea rectángulo máximo de búsqueda 

        TLEnvelope = New CatObjects.Rectangle()
        TLEnvelope.Top = Point.Y + Tolerancia
        TLEnvelope.Bottom = Point.Y - Tolerancia
        TLEnvelope.Left = Point.X - Tolerancia
        TLEnvelope.Right = Point.X + Tolerancia

        DistMin1 = Tolerancia
        DistMin2 = Tolerancia
        Extent = 0.0

        For Each Part1 In shape.Parts
            For I = 0 To Part1.Count - 2
                Part2 = Part1.Item(I)
                If I = Part1.Count - 2 Then
                    J = I + 1
                    Part3 = Part1.Item(J)
                    Dist2 = Point.DistanceTo(Part3)
                    If Dist2 < DistMin1 Then
                        PointMin1.X = Part3.X
                        PointMin1.Y = Part3.Y
                        DistMin1 = Dist2
                        ExtentPunto = Extent + Part2.DistanceTo(Part3)
                    End If
                Else
                    J = I + 1
                    Part3 = Part1.Item(J)
                End If
                '   Filtro rápido para contorno de cada segmento 
                If Not (aMin(Part2.X, Part3.X) > TLEnvelope.Right OrElse aMax(Part2.X, Part3.X) < TLEnvelope.Left OrElse _
                        aMin(Part2.Y, Part3.Y) > TLEnvelope.Top OrElse aMax(Part2.Y, Part3.Y) < TLEnvelope.Bottom) Then

                    Dist2 = Point.DistanceTo(Part2)
                    If Dist2 < DistMin1 Then     '  Si es menor, lo acoplamos 
                        PointMin1.X = Part2.X
                        PointMin1.Y = Part2.Y
                        DistMin1 = Dist2
                        ExtentPunto = Extent
                    End If

                    ' Compara con los segmentos 
                    '  -----------------------
                    If PointInSegment(DistMin2, Point, Part2, Part3, gl, Point1) Then
                        DistMin2 = gl
                        PointMin2.X = Point1.X
                        PointMin2.Y = Point1.Y
                        ExtentSegmento = Extent + Part2.DistanceTo(Point1)
                    End If
                End If
                ' Acumula la longitud recorrida 
                Extent = Extent + Part2.DistanceTo(Part3)
            Next I
        Next Part1

        ' Devuelve la distancia acumulada hasta el punto de encaje 
        If DistMin1 < Tolerancia Then
            Return ExtentPunto
        End If

        If DistMin2 < Tolerancia Then
            Return ExtentSegmento
        End If

        ' With no snap, the result is the total length plus shape.Extent.Top − Point.Y, so it is
        ' at least the total length for points at or below the extent's top.
        Return Extent + shape.Extent.Top - Point.Y

p_salir:
        ShowError("DistanciaSegunLinea", Nothing, False)

    End Function

    ''' <summary>
    ''' Acopla un punto a una línea teniendo en cuenta la distancia recorrida sobre ella
    ''' </summary>
    Public Function SnapPointDistancia(DistanciaLinea As Double, ToleranciaDistancia As Double, ifMoveShape As Boolean, ifInsertPoints As Boolean,
                                       TolPoints As Double, TolLines As Double, ByRef Point As CatObjects.Point, shape As Object, ShapeType As Integer,
                                       Optional ExcludePart As Integer = -1, Optional ExcludePoint As Integer = -1, Optional ByRef TipoSnap As Integer = -1) As Boolean

        ' Works like SnapPoint, but a candidate counts only if its distance along the line is
        ' within ToleranciaDistancia of DistanciaLinea.
        Dim II As Integer, PP As Integer
        Dim JJ As Integer, QQ As Integer
        Dim Points As CatObjects.Points
        Dim Point1 As CatObjects.Point, Point2 As CatObjects.Point
        Dim PointTemp As New CatObjects.Point
        Dim PointIn As New CatObjects.Point
        Dim PointTemp2 As New CatObjects.Point
        Dim Dist As Double, gl As Double
        Dim Toleranciapunto As Double, DistPoint As Double
        Dim SnapPart As Integer, SnapLine As Integer
        Dim InsertPart As Integer, InsertLine As Integer
        Dim DistLinea As Double, DifDist As Double
        Dim Tolerancia1 As Double
        Dim TLEnvelope As CatObjects.Rectangle

        Tolerancia1 = aMax(TolPoints, TolLines)

        ' Crea rectángulo máximo de búsqueda 
        TLEnvelope = New CatObjects.Rectangle()
        TLEnvelope.Top = Point.Y + Tolerancia1
        TLEnvelope.Bottom = Point.Y - Tolerancia1
        TLEnvelope.Left = Point.X - Tolerancia1
        TLEnvelope.Right = Point.X + Tolerancia1

        SnapPointDistancia = False
        Toleranciapunto = TolPoints
        SnapPart = 0
        SnapLine = 0
        DistPoint = TolLines
        InsertPart = 0
        InsertLine = 0
        II = -1

        ' Recorre todas las partes
        For Each Points In shape.Parts
            II = II + 1
            If ShapeType = 23 Then       ' poligono 
                PP = Points.Count
            Else                       ' línea 
                PP = Points.Count - 1
            End If

            ' Recorre todos los vértices de la parte 
            For JJ = 0 To PP - 1
                If (II <> ExcludePart) Or (JJ <> ExcludePoint) Then

                    Point1 = Points.Item(JJ)
                    ' Si es el último punto comprueba último-primero de un polígono 
                    If JJ = PP - 1 Then
                        If ShapeType = 23 Then
                            QQ = 0
                            Point2 = Points.Item(QQ)
                        Else
                            QQ = JJ + 1
                            Point2 = Points.Item(QQ)
                            Dist = Point.DistanceTo(Point2)
                            If Dist < Toleranciapunto Then
                                DistLinea = DistanciaSegunLinea(shape, Point2, 0.01)
                                DifDist = Math.Abs(DistanciaLinea - DistLinea)
                                ' Differences are measured around the ring. Example: length 100,
                                ' target 2 and candidate 97 give 95, which folds to 5.
                                If DifDist > shape.Length / 2 Then DifDist = shape.Length - DifDist
                                If DifDist < ToleranciaDistancia Then
                                    If (II <> ExcludePart) Or (QQ <> ExcludePoint) Then
                                        PointTemp.X = Point2.X
                                        PointTemp.Y = Point2.Y
                                        Toleranciapunto = Dist
                                        SnapPart = II
                                        SnapLine = JJ + 1
                                    End If
                                End If
                            End If
                        End If
                    Else
                        QQ = JJ + 1
                        Point2 = Points.Item(QQ)
                    End If

                    ' Filtro rapido para contorno del shape 
                    If aMin(Point1.X, Point2.X) > TLEnvelope.Right Then
                        Continue For
                    End If
                    If aMax(Point1.X, Point2.X) < TLEnvelope.Left Then
                        Continue For
                    End If
                    If aMin(Point1.Y, Point2.Y) > TLEnvelope.Top Then
                        Continue For
                    End If
                    If aMax(Point1.Y, Point2.Y) < TLEnvelope.Bottom Then
                        Continue For
                    End If

                    Dist = Point.DistanceTo(Point1)
                    If Dist < Toleranciapunto Then
                        DistLinea = DistanciaSegunLinea(shape, Point1, 0.01)
                        DifDist = Math.Abs(DistanciaLinea - DistLinea)
                        If DifDist > shape.Length / 2 Then DifDist = shape.Length - DifDist
                        If DifDist < ToleranciaDistancia Then
                            PointTemp.X = Point1.X
                            PointTemp.Y = Point1.Y
                            Toleranciapunto = Dist
                            SnapPart = II
                            SnapLine = JJ
                        End If
                    End If

                    ' Compara con los segmentos 
                    If (II <> ExcludePart) Or (QQ <> ExcludePoint) Then
                        If PointInSegment(DistPoint, Point, Point1, Point2, gl, PointTemp2) Then
                            DistLinea = DistanciaSegunLinea(shape, PointTemp2, 0.01)
                            DifDist = Math.Abs(DistanciaLinea - DistLinea)
                            If DifDist > shape.Length / 2 Then DifDist = shape.Length - DifDist
                            If DifDist < ToleranciaDistancia Then
                                DistPoint = gl
                                PointIn.X = PointTemp2.X
                                PointIn.Y = PointTemp2.Y
                                InsertPart = II
                                InsertLine = JJ
                            End If
                        End If
                    End If
                End If
            Next JJ
        Next Points

        ' The vertex wins only if it is also below 1.2 times the best segment distance. Example:
        ' with a segment hit at 0.10, a vertex must be nearer than 0.12.
        If Toleranciapunto < TolPoints And Toleranciapunto < DistPoint * 1.2 Then
            If ifMoveShape Then
                Points = shape.Parts(SnapPart)
                Points.Set(SnapLine, Point)
                For II = 0 To shape.Parts.Count - 1
                    Points = shape.Parts.Item(II)
                    For JJ = 0 To Points.Count - 1
                        If (II <> ExcludePart) Or (JJ <> ExcludePoint) Then
                            Point1 = Points.Item(JJ)
                            If Point1.DistanceTo(PointTemp) < 0.000001 Then
                                Points.Set(JJ, Point)
                            End If
                        End If
                    Next JJ
                Next II
            Else
                Point.X = PointTemp.X
                Point.Y = PointTemp.Y
            End If

            TipoSnap = 1
            Return True
        ElseIf DistPoint < TolLines Then
            If ifMoveShape = False Then
                Point.X = PointIn.X
                Point.Y = PointIn.Y
            End If

            If ifMoveShape Or ifInsertPoints Then
                Points = shape.Parts(InsertPart)
                Points.Insert(InsertLine + 1, Point)
            End If

            TipoSnap = 2
            Return True
        Else

            Return False
        End If

    End Function

    ''' <summary>
    ''' Expande las masas dentro del polígono hasta repartir todo su espacio libre
    ''' </summary>
    Public Function ExpandeMasas(PolSUNAU As CatObjects.Polygon, ColMasa As CatObjects.Collection, Recursivo As Boolean) As CatObjects.Collection

        ' Grows every mass (ColMasa) inside the parcel PolSUNAU until the parcel's free space is
        ' used up or 50 rounds pass. Masses only take free space and never each other's area. With
        ' 0 or 1 masses the parcel itself is returned as the only result. Any exception shows an
        ' error and returns Nothing.
        Dim DistAvance As Double, DistExp As Double
        Dim ColSalida As CatObjects.Collection

        Try
            If ColMasa.Count <= 1 Then
                ColSalida = New CatObjects.Collection
                ColSalida.Add(PolSUNAU)
                Return ColSalida
            End If

            Dim ColIntersec As CatObjects.Collection
            Dim PolTrozo As CatObjects.Polygon
            Dim ColTrozos As CatObjects.Collection, ColExpandidas As CatObjects.Collection, ColResultado As CatObjects.Collection
            Dim Trozo As CatObjects.Polygon
            Dim I As Integer, J As Integer
            Dim PolsOrig() As CatObjects.Polygon, PolsExp() As CatObjects.Polygon
            Dim Centroides() As CatObjects.Point
            Dim Distancias() As Double
            Dim ColRepartir As CatObjects.Collection
            Dim Iteracion As Integer
            Dim Ext As CatObjects.Rectangle
            Dim Masa As CatObjects.Polygon
            Dim LadoMayor As Double, LadoMenor As Double
            Dim NumCortes As Integer
            Dim Paso As Double
            Dim ColLineas As CatObjects.Collection
            Dim Linea As CatObjects.Line
            Dim Parte As CatObjects.Points
            Dim Pto As CatObjects.Point
            Dim ColMasaTrozo As CatObjects.Collection
            Dim ColInter As CatObjects.Collection
            Dim Unido As Boolean

            ' With more than 20 masses the parcel is cut by a grid and each cell is expanded on
            ' its own. Recursivo is True for those calls, which keeps a cell from being tiled
            ' again.
            If ColMasa.Count > 20 And Not Recursivo Then
                ' Divide el polígono en una rejilla y expande cada trozo por separado 
                Ext = ColMasa(1).Extent
                For Each Masa In ColMasa
                    If Masa.Extent.Left < Ext.Left Then Ext.Left = Masa.Extent.Left
                    If Masa.Extent.Right > Ext.Right Then Ext.Right = Masa.Extent.Right
                    If Masa.Extent.Bottom < Ext.Bottom Then Ext.Bottom = Masa.Extent.Bottom
                    If Masa.Extent.Top > Ext.Top Then Ext.Top = Masa.Extent.Top
                Next
                If Ext.Width > Ext.Height Then
                    LadoMayor = Ext.Width
                    LadoMenor = Ext.Height
                Else
                    LadoMayor = Ext.Height
                    LadoMenor = Ext.Width
                End If
                ' CInt rounds to nearest. Example: 40 masses on a 200×100 extent give Sqrt(4·2)+1
                ' = 3.83, so 4 cuts with Paso = 50. Both directions use the step taken from the
                ' longer side, and the last vertical cut lies on the right edge.
                NumCortes = CInt(Math.Sqrt(ColMasa.Count / 10 * (LadoMayor / LadoMenor)) + 1)
                Paso = LadoMayor / NumCortes
                ColLineas = New CatObjects.Collection
                For I = 1 To NumCortes
                    Linea = New CatObjects.Line
                    Parte = New CatObjects.Points
                    Pto = New CatObjects.Point
                    Pto.X = Ext.Left + I * Paso
                    Pto.Y = Ext.Bottom
                    Parte.Add(Pto)
                    Pto = New CatObjects.Point
                    Pto.X = Ext.Left + I * Paso
                    Pto.Y = Ext.Top
                    Parte.Add(Pto)
                    Linea.Parts.Add(Parte)
                    ColLineas.Add(Linea)
                    Linea = New CatObjects.Line
                    Parte = New CatObjects.Points
                    Pto = New CatObjects.Point
                    Pto.X = Ext.Left
                    Pto.Y = Ext.Bottom + I * Paso
                    Parte.Add(Pto)
                    Pto = New CatObjects.Point
                    Pto.X = Ext.Right
                    Pto.Y = Ext.Bottom + I * Paso
                    Parte.Add(Pto)
                    Linea.Parts.Add(Parte)
                    ColLineas.Add(Linea)
                Next I
                ColTrozos = GeomShapeLib.DividePoligono(PolSUNAU, ColLineas, 0.01, 0.0005)
                If ColTrozos Is Nothing Then Throw New Exception("ERROR: Coltrozos es Nothing")
                ColExpandidas = New CatObjects.Collection
                For Each Trozo In ColTrozos
                    ColMasaTrozo = New CatObjects.Collection
                    For Each Masa In ColMasa
                        ColIntersec = GeomShapeLib.InterseccionPoligonos(Trozo, Masa, 0.001, 0.0005)
                        If ColIntersec Is Nothing Then Throw New Exception("ERROR: ColMasaIntersect es Nothing")
                        For Each PolTrozo In ColIntersec
                            ColMasaTrozo.Add(PolTrozo)
                        Next
                    Next
                    ColResultado = ExpandeMasas(Trozo, ColMasaTrozo, True)
                    For Each Masa In ColResultado
                        ColExpandidas.Add(Masa)
                    Next
                Next

                ' Une los trozos expandidos con la masa que tocan 
                ColSalida = New CatObjects.Collection
                For Each Masa In ColMasa
                    ColIntersec = New CatObjects.Collection
                    ColIntersec.Add(Masa)
                    ' Runs backwards because Remove(I) shifts the later items.
                    For I = ColExpandidas.Count To 1 Step -1
                        PolTrozo = ColExpandidas(I)
                        ColInter = GeomShapeLib.InterseccionPoligonos(PolTrozo, Masa, 0.01, 0.00005)
                        If ColInter Is Nothing Then Throw New Exception("ERROR: ColIntersec es Nothing")
                        If ColInter.Count > 0 Then
                            ColIntersec.Add(PolTrozo)
                            ColExpandidas.Remove(I)
                        End If
                    Next I
                    ColResultado = GeomShapeLib.UnePoligonos(ColIntersec, 0.01, 0.00005)
                    If ColResultado IsNot Nothing Then
                        ' Each mass plus the expanded pieces that touch it is expected to merge
                        ' into one polygon. If not, a message is shown and every returned polygon
                        ' is still added.
                        If ColResultado.Count <> 1 Then MessageBox.Show("Error de programa: al expandir masas con más de 20 trozos")
                        For Each PolTrozo In ColResultado
                            ColSalida.Add(PolTrozo)
                        Next
                    End If
                Next

                ' Los trozos sobrantes se unen a la masa con la que se solapan 
                If ColExpandidas.Count <> 0 Then
                    For Each PolTrozo In ColExpandidas
                        Unido = False
                        For I = ColSalida.Count To 1 Step -1
                            Masa = ColSalida(I)
                            If GeomShapeLib.ShapeOverlap(PolTrozo, Masa, 0, False) Then
                                ColIntersec = New CatObjects.Collection
                                ColIntersec.Add(Masa)
                                ColIntersec.Add(PolTrozo)
                                ColIntersec = GeomShapeLib.UnePoligonos(ColIntersec, 0.01, 0.00005)
                                If ColIntersec IsNot Nothing Then
                                    If ColIntersec.Count = 1 Then
                                        ColSalida.Remove(I)
                                        ColSalida.Add(ColIntersec(1))
                                        Unido = True
                                        Exit For
                                    End If
                                End If
                            End If
                        Next I
                        If Not Unido Then ColSalida.Add(PolTrozo)
                    Next
                End If
                Return ColSalida
            End If

            ' Arrays are 1-based to match the collections; index 0 is unused.
            ReDim PolsOrig(ColMasa.Count), PolsExp(ColMasa.Count), Centroides(ColMasa.Count), Distancias(ColMasa.Count)
            For I = 1 To ColMasa.Count
                PolsOrig(I) = GeomShapeLib.ShapeCopy(ColMasa(I))
                PolsExp(I) = GeomShapeLib.ShapeCopy(ColMasa(I))
                Centroides(I) = GetCentroide(ColMasa(I))
            Next I

            ' ColRepartir is the free space: the parcel minus every mass. The loop ends when it is
            ' empty.
            ColRepartir = GeomShapeLib.DiferenciaMultiple(PolSUNAU, ColMasa, 0.01, 0.001)
            If ColRepartir Is Nothing Then Throw New Exception("ERROR: ColRepartir es Nothing")

            Dim Expandir As Boolean
            Dim DistMasa As Double, Incremento As Double
            Dim PolExp As CatObjects.Polygon
            Dim ColNuevos As CatObjects.Collection
            Dim PolRep As CatObjects.Polygon
            Dim ColRestante As CatObjects.Collection
            Dim TmpDist As Double
            Dim TmpPol As CatObjects.Polygon
            Dim TmpPto As CatObjects.Point

            Iteracion = 0
            Do While ColRepartir.Count > 0 And Iteracion < 50
                Iteracion = Iteracion + 1
                ' The growth step runs 2, 5, 10, 20 and then doubles: 40 in round 5, 80 in round
                ' 6.
                If Iteracion = 1 Then
                    DistAvance = 2.0
                ElseIf Iteracion = 2 Then
                    DistAvance = 5.0
                ElseIf Iteracion = 3 Then
                    DistAvance = 10.0
                ElseIf Iteracion = 4 Then
                    DistAvance = 20.0
                Else
                    DistAvance = DistAvance * 2.0
                End If

                For I = 1 To ColMasa.Count
                    ' In round 1 each mass grows by the gap to its nearest other mass. Touching
                    ' masses (gap 0) use 0.5.
                    If Iteracion = 1 Then
                        ' Primera pasada: distancia a la masa más cercana 
                        DistExp = 4000000.0
                        For J = 1 To ColMasa.Count
                            If J <> I Then
                                DistMasa = PolsExp(I).DistanceTo(PolsExp(J))
                                If DistMasa < DistExp Then DistExp = DistMasa
                            End If
                        Next J
                        If DistExp = 0 Then DistExp = 0.5
                        Distancias(I) = 0.0
                        Expandir = True
                    Else
                        ' In later rounds a mass grows only while the distance it has reached is
                        ' at least 0.5 below the current step.
                        If Distancias(I) < DistAvance - 0.5 Then
                            DistExp = DistAvance
                            Expandir = True
                        Else
                            Expandir = False
                        End If
                    End If

                    If Expandir Then
                        ' Only the part not yet grown is applied. Expansion uses half of it and
                        ' the simplification before it uses a tenth. Example: reached 5, step 10
                        ' gives Incremento 5, an expansion of 2.5 and a filter of 0.5.
                        Incremento = DistExp - Distancias(I)
                        Distancias(I) = DistExp
                        PolExp = GeomShapeLib.FiltroRapido(PolsExp(I), Incremento / 10)
                        ' If simplification leaves no parts, a 24-sided circle of radius
                        ' Incremento/2 around the mass's first vertex stands in for the grown
                        ' shape.
                        If PolExp.Parts.Count = 0 Then
                            PolExp = GeomShapeLib.CircleAsPolygon(PolsExp(I).Parts(0).Item(0), Incremento / 2, 24)
                        Else
                            PolExp = GeomShapeLib.PoliExpand(3, Incremento / 2, 23, PolExp, 0.01, 0.001)
                        End If
                        ' A grown shape with several parts keeps only its largest positive-area
                        ' part.
                        If PolExp.Parts.Count > 1 Then PolExp = QuitaAgujeros(PolExp)

                        ColNuevos = New CatObjects.Collection
                        ' The grown shape is clipped to the free space and united with the current
                        ' mass. Space already held by another mass is never claimed.
                        For Each PolRep In ColRepartir
                            ColTrozos = GeomShapeLib.InterseccionPoligonos(PolExp, PolRep, 0.01, 0.001)
                            If ColTrozos Is Nothing Then Throw New Exception("ERROR: ColTrozos es Nothing")
                            For Each Trozo In ColTrozos
                                ColNuevos.Add(Trozo)
                            Next
                        Next

                        ' A mass that finds no free space is parked at 400000. It is skipped until
                        ' the step passes 400000.5, which first happens in round 19 (655,360).
                        If ColNuevos.Count = 0 Then
                            Distancias(I) = 400000.0
                        Else
                            ColNuevos.Add(PolsExp(I))
                            ColNuevos = GeomShapeLib.UnePoligonos(ColNuevos, 0.01, 0.001)
                            If ColNuevos IsNot Nothing Then
                                For Each PolExp In ColNuevos
                                    ' Of the united pieces, only the one containing the mass's
                                    ' original centroid is kept. If none contains it, the mass
                                    ' stays as it was.
                                    If PolExp.IsPointIn(Centroides(I)) Then
                                        PolsExp(I) = PolExp
                                        Exit For
                                    End If
                                Next
                                ColRestante = New CatObjects.Collection
                                For Each PolRep In ColRepartir
                                    ' Free space is reduced right away, so later masses in the
                                    ' same round see less of it.
                                    ColTrozos = GeomShapeLib.DiferenciaPoligonos(PolRep, PolsExp(I), 0.01)
                                    If ColTrozos Is Nothing Then Throw New Exception("ERROR: ColTrozos es Nothing")
                                    For Each Trozo In ColTrozos
                                        ColRestante.Add(Trozo)
                                    Next
                                Next
                                ColRepartir = ColRestante
                            End If
                        End If
                    End If
                Next I

                ' After round 1 the masses are sorted by the distance they grew, carrying
                ' originals, grown shapes and centroids along. Later rounds serve the nearest
                ' masses first, and the output follows this sorted order, not the order of
                ' ColMasa.
                If Iteracion = 1 Then
                    ' Ordena las masas de menor a mayor distancia 
                    For I = 1 To ColMasa.Count - 1
                        For J = I + 1 To ColMasa.Count
                            If Distancias(J) < Distancias(I) Then
                                TmpDist = Distancias(I)
                                Distancias(I) = Distancias(J)
                                Distancias(J) = TmpDist
                                TmpPol = PolsOrig(I)
                                PolsOrig(I) = PolsOrig(J)
                                PolsOrig(J) = TmpPol
                                TmpPol = PolsExp(I)
                                PolsExp(I) = PolsExp(J)
                                PolsExp(J) = TmpPol
                                TmpPto = Centroides(I)
                                Centroides(I) = Centroides(J)
                                Centroides(J) = TmpPto
                            End If
                        Next J
                    Next I
                End If
            Loop

            ColSalida = New CatObjects.Collection
            For I = 1 To ColMasa.Count
                ColSalida.Add(PolsExp(I))
            Next I

        Catch ex As Exception
            ShowError("ExpandeMasas", ex, True)
            ColSalida = Nothing
        End Try

        Return ColSalida

    End Function

    ''' <summary>
    ''' Obtiene el vértice de una de las dos formas más alejado de la otra
    ''' </summary>
    Public Function PuntoMasAlejado(Shape1 As Object, Shape2 As Object) As CatObjects.Point

        ' Returns the vertex of either shape that lies farthest from the other's outline, with
        ' polygons taken as their boundaries. On ties the first found is kept, so Shape1's
        ' vertices win. If every vertex lies on the other shape, or an error occurs, the result is
        ' Nothing.
        On Error GoTo p_salir
        Dim Linea1 As CatObjects.Line, Linea2 As CatObjects.Line
        If TypeOf Shape1 Is CatObjects.Polygon Then
            Linea1 = GeomShapeLib.PoliAsLine(Shape1)
        Else
            Linea1 = Shape1
        End If
        If TypeOf Shape2 Is CatObjects.Polygon Then
            Linea2 = GeomShapeLib.PoliAsLine(Shape2)
        Else
            Linea2 = Shape2
        End If

        Dim Parte As CatObjects.Points
        Dim Punto As CatObjects.Point
        Dim DistMax As Double = 0.0
        Dim Dist As Double

        For Each Parte In Linea1.Parts
            For Each Punto In Parte
                Dist = Linea2.DistanceTo(Punto)
                If Dist > DistMax Then
                    PuntoMasAlejado = Punto
                    DistMax = Dist
                End If
            Next
        Next

        For Each Parte In Linea2.Parts
            For Each Punto In Parte
                Dim Dist2 As Double = Linea1.DistanceTo(Punto)
                If Dist2 > DistMax Then
                    PuntoMasAlejado = Punto
                    DistMax = Dist2
                End If
            Next
        Next

p_salir:

    End Function

#End Region

End Module
