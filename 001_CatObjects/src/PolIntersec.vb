' Answers point-in-polygon and segment-crossing queries against one polygon or polyline by
' sweeping along X. SetPoligono must run first: it splits the shape into left-to-right segments,
' turns them into endpoints ordered by X and resets the sweep cursor. Every query then calls
' PosicionaSweepLine, which moves the cursor from where the previous query left it and, through
' ProcesaEndPoint, keeps ArraySweepLine holding the non-vertical segments whose X range spans the
' query X. Queries test only those segments, plus vertical edges at that X and segments gathered
' in ArrayAcumulado during the move, so queries close in X to the previous one do the least work.
Imports System.Windows.Forms

Public Class PolIntersec
    ''' <summary>
    ''' One end of a segment: Medida is its X and the value that orders ArrayEndPoints, Posicion the
    ''' index of its segment in ArraySegmentos, and Direccion whether it is the left end, the right
    ''' end or the single end kept for a vertical segment.
    ''' </summary>
    Private Structure EndPoint
        Dim Medida As Double
        Dim Y1 As Double
        Dim Direccion As TipoNodo
        Dim Posicion As Int32
    End Structure
    ''' <summary>
    ''' A polygon edge stored with its left end first, so Medida, the left X, is never greater than
    ''' X2 once SetPoligono has built it; HayOverlapConSegmento also reuses it as a point holder
    ''' with a sort key.
    ''' </summary>
    Private Structure Segmento
        Dim Medida As Double
        Dim Y1 As Double
        Dim X2 As Double
        Dim Y2 As Double
    End Structure
    ''' <summary>
    ''' Role of an endpoint, and also the direction of travel passed to ProcesaEndPoint: Derecho
    ''' when the cursor moves right, Izquierdo when it moves left.
    ''' </summary>
    Private Enum TipoNodo
        Izquierdo = -1
        Vertical = 0
        Derecho = 1
    End Enum
    ''' <summary>
    ''' Holds nSegmento valid edges; a capacity of numPuntos + 1 suffices because each part yields
    ''' at most as many segments as it has points.
    ''' </summary>
    Private ArraySegmentos() As Segmento
    Private nSegmento As Int32
    ''' <summary>
    ''' Endpoints ordered by X; maxEndPoint counts the valid ones, two per non-vertical segment and
    ''' one per vertical segment.
    ''' </summary>
    Private ArrayEndPoints() As EndPoint
    Private maxEndPoint As Int32
    ''' <summary>
    ''' Indices into ArraySegmentos of the non-vertical segments the sweep currently crosses, in no
    ''' particular order, grown in steps of 10.
    ''' </summary>
    Private ArraySweepLine() As Int32
    Private numArraySweepLine As Int32
    Private maxArraySweepLine As Int32
    ''' <summary>
    ''' Sweep cursor into ArrayEndPoints, kept from one query to the next.
    ''' </summary>
    Private nEndPoint As Int32
    Private xSweepLine As Double
    ''' <summary>
    ''' Last endpoint and direction handed to ProcesaEndPoint, so the endpoint the cursor rests on
    ''' is not applied twice when the next move goes the same way.
    ''' </summary>
    Private SalvaEndPoint As Int32
    Private SalvaDireccion As TipoNodo
    ''' <summary>
    ''' Segments entered during the latest PosicionaSweepLine call plus every vertical segment
    ''' passed; reset at the start of each such call.
    ''' </summary>
    Private ArrayAcumulado() As Int32
    Private numArrayAcumulado As Int32
    Private maxArrayAcumulado As Int32


    ''' <summary>
    ''' Copies the part and coordinate arrays out of a Polygon and builds the sweep structures from
    ''' them; errors are reported through modTrazas.ShowError rather than raised.
    ''' </summary>
    Public Function SetPoligono(ByRef NuevoPol As Polygon)
        Try

            Dim numPartes As Int32 = NuevoPol.Parts.NumPartes
            Dim numPuntos As Int32 = NuevoPol.Parts.NumPuntos
            Dim Partes As Int32() = NuevoPol.Parts.Partes
            Dim X() As Double = NuevoPol.Parts.X
            Dim Y() As Double = NuevoPol.Parts.Y
            Dim ShapeType As CatObjects.declaresSDE.TiposObjetos = NuevoPol.ShapeType

            SetPoligono(ShapeType, numPartes, numPuntos, Partes, X, Y)

        Catch ex As Exception
            modTrazas.ShowError("SetPoligono", ex, True)

        End Try
    End Function
    ''' <summary>
    ''' Same as the Polygon overload but for a Line; the closing edge is added only when the shape
    ''' type is miPoligono.
    ''' </summary>
    Public Function SetPoligono(ByRef NuevoPol As Line)
        Try

            Dim numPartes As Int32 = NuevoPol.Parts.NumPartes
            Dim numPuntos As Int32 = NuevoPol.Parts.NumPuntos
            Dim Partes As Int32() = NuevoPol.Parts.Partes
            Dim X() As Double = NuevoPol.Parts.X
            Dim Y() As Double = NuevoPol.Parts.Y
            Dim ShapeType As CatObjects.declaresSDE.TiposObjetos = NuevoPol.ShapeType

            SetPoligono(ShapeType, numPartes, numPuntos, Partes, X, Y)

        Catch ex As Exception
            modTrazas.ShowError("SetPoligono", ex, True)

        End Try
    End Function
    ''' <summary>
    ''' Builds the segment list, the ordered endpoints and an empty sweep. Partes holds the first
    ''' point index of each part, so part i runs from Partes(i) to the point before Partes(i + 1),
    ''' or to numPuntos - 1 for the last part; with Partes = {0, 4} and numPuntos = 7 the parts are
    ''' points 0-3 and 4-6.
    ''' </summary>
    Public Function SetPoligono(ByRef ShapeType As CatObjects.declaresSDE.TiposObjetos, ByRef numPartes As Int32, ByRef numPuntos As Int32, ByRef Partes As Int32(), ByRef X As Double(), ByRef Y As Double())
        Try

            Dim ip, i, j As Int32
            Dim nPI, nPF As Int32
            ArraySegmentos = New Segmento(numPuntos) {}
            nSegmento = 0
            i = 0
            While i <= numPartes - 1
                nPI = Partes(i)
                If i = numPartes - 1 Then
                    nPF = numPuntos - 1
                Else
                    nPF = Partes(i + 1) - 1
                End If
                ' Each consecutive pair of points gives one segment; pairs with identical
                ' coordinates are dropped, so nSegmento only counts segments of non-zero length.
                For ip = nPI To nPF - 1
                    ArraySegmentos(nSegmento).Medida = X(ip)
                    ArraySegmentos(nSegmento).Y1 = Y(ip)
                    ' The loop stops before the last point of a part; polygon parts are closed
                    ' after the loop.
                    If ip = nPF Then
                        ArraySegmentos(nSegmento).X2 = X(nPI)
                        ArraySegmentos(nSegmento).Y2 = Y(nPI)
                    Else
                        ArraySegmentos(nSegmento).X2 = X(ip + 1)
                        ArraySegmentos(nSegmento).Y2 = Y(ip + 1)
                    End If

                    If (ArraySegmentos(nSegmento).Medida <> ArraySegmentos(nSegmento).X2) Or (ArraySegmentos(nSegmento).Y1 <> ArraySegmentos(nSegmento).Y2) Then
                        Dim cambio As Double
                        ' Swap the ends so the segment runs left to right; a vertical segment
                        ' keeps its given order.
                        If ArraySegmentos(nSegmento).X2 < ArraySegmentos(nSegmento).Medida Then
                            cambio = ArraySegmentos(nSegmento).Medida
                            ArraySegmentos(nSegmento).Medida = ArraySegmentos(nSegmento).X2
                            ArraySegmentos(nSegmento).X2 = cambio

                            cambio = ArraySegmentos(nSegmento).Y1
                            ArraySegmentos(nSegmento).Y1 = ArraySegmentos(nSegmento).Y2
                            ArraySegmentos(nSegmento).Y2 = cambio
                        End If
                        nSegmento += 1
                    End If
                Next
                ' Polygon parts get an extra edge from the last point back to the first; when the
                ' ring already repeats its first point at the end, this edge has zero length and
                ' the test below drops it.
                If ShapeType = declaresSDE.TiposObjetos.miPoligono Then
                    '--- los tres siguientes puntos son los finales por los que se cierra el pol
                    ' The left end goes first, as in the loop above.
                    If X(nPI) < X(nPF) Then
                        ArraySegmentos(nSegmento).Medida = X(nPI)
                        ArraySegmentos(nSegmento).Y1 = Y(nPI)
                        ArraySegmentos(nSegmento).X2 = X(nPF)
                        ArraySegmentos(nSegmento).Y2 = Y(nPF)
                    Else
                        ArraySegmentos(nSegmento).Medida = X(nPF)
                        ArraySegmentos(nSegmento).Y1 = Y(nPF)
                        ArraySegmentos(nSegmento).X2 = X(nPI)
                        ArraySegmentos(nSegmento).Y2 = Y(nPI)
                    End If
                    If (ArraySegmentos(nSegmento).Medida <> ArraySegmentos(nSegmento).X2) Or (ArraySegmentos(nSegmento).Y1 <> ArraySegmentos(nSegmento).Y2) Then
                        nSegmento += 1
                    End If
                End If
                i += 1
            End While

            maxEndPoint = 0
            ' Room for two endpoints per segment; vertical segments add only one, so maxEndPoint
            ' may stay below the capacity. With no segments at all the array is empty, the read of
            ' ArrayEndPoints(0) below throws and the Catch reports it.
            ArrayEndPoints = New EndPoint((nSegmento * 2) - 1) {}
            i = 0
            While i <= nSegmento - 1
                Dim esVertical As Boolean
                Dim ep1 As EndPoint
                ep1.Medida = ArraySegmentos(i).Medida
                ep1.Y1 = ArraySegmentos(i).Y1
                ep1.Posicion = i
                Dim ep2 As EndPoint
                ep2.Medida = ArraySegmentos(i).X2
                ep2.Y1 = ArraySegmentos(i).Y2
                ep2.Posicion = i

                '-------------------------------------------------------------
                '--- estudio del primer punto
                '-------------------------------------------------------------
                esVertical = False
                ' A vertical segment gets a single endpoint marked Vertical, so it never enters
                ' ArraySweepLine and is seen only through ArrayAcumulado and the equality scan in
                ' PosicionaSweepLine.
                If ep1.Medida < ep2.Medida Then
                    ep1.Direccion = TipoNodo.Izquierdo
                    ep2.Direccion = TipoNodo.Derecho
                ElseIf ep1.Medida > ep2.Medida Then
                    ep1.Direccion = TipoNodo.Derecho
                    ep2.Direccion = TipoNodo.Izquierdo
                Else
                    ep1.Direccion = TipoNodo.Vertical
                    esVertical = True
                End If


                ArrayEndPoints(maxEndPoint) = ep1
                maxEndPoint += 1

                '-------------------------------------------------------------
                '--- determinado el punto, inserto en el sort de los puntos
                '-------------------------------------------------------------
                If Not esVertical Then
                    ArrayEndPoints(maxEndPoint) = ep2
                    maxEndPoint += 1
                End If
                i += 1
            End While
            ' PosicionaSweepLine walks this array assuming it is ordered by Medida; only the first
            ' maxEndPoint entries are sorted.
            MatLib.QuickSortObjetos(ArrayEndPoints, 0, maxEndPoint - 1)
            maxArraySweepLine = 10
            ArraySweepLine = New Int32(maxArraySweepLine) {}
            numArraySweepLine = 0
            xSweepLine = ArrayEndPoints(0).Medida - 1
            ' The cursor starts on the first endpoint with nothing applied; the saved values make
            ' it look as if endpoint 0 had been processed leftwards, so a first query left of
            ' every endpoint does not try to undo an endpoint that was never applied.
            nEndPoint = 0
            SalvaEndPoint = 0
            SalvaDireccion = TipoNodo.Izquierdo

            maxArrayAcumulado = 10
            ArrayAcumulado = New Int32(maxArrayAcumulado) {}

        Catch ex As Exception
            modTrazas.ShowError("SetPoligono", ex, True)

        End Try
    End Function
    ''' <summary>
    ''' Even-odd test that counts sweep segments lying below the point; a point on any edge, within
    ''' tolerance, counts as inside. The tolerance is raised to at least 0.00001.
    ''' </summary>
    Public Function PtoEnPoli(ByRef XP As Double, ByRef YP As Double, ByRef ToleranciaEntrada As Double) As Boolean
        Try

            Dim Tolerancia As Double
            If ToleranciaEntrada < 0.00001 Then
                Tolerancia = 0.00001
            Else
                Tolerancia = ToleranciaEntrada
            End If
            PtoEnPoli = False
            ' A point on a vertical edge at exactly XP is on the boundary.
            If PosicionaSweepLine(XP, YP) Then
                PtoEnPoli = True
                Exit Function
            End If

            Dim i As Int32
            For i = 0 To numArraySweepLine - 1
                Dim numSegmento As Int32 = ArraySweepLine(i)
                Dim X1, Y1, X2, Y2 As Double
                X1 = ArraySegmentos(numSegmento).Medida
                Y1 = ArraySegmentos(numSegmento).Y1
                X2 = ArraySegmentos(numSegmento).X2
                Y2 = ArraySegmentos(numSegmento).Y2
                Dim YS, Yi As Double
                If Y1 > Y2 Then
                    YS = Y1
                    Yi = Y2
                Else
                    YS = Y2
                    Yi = Y1
                End If
                ' Segment wholly below the point, so a downward ray from the point crosses it.
                If YP > YS Then
                    PtoEnPoli = Not PtoEnPoli
                ElseIf YP < Yi Then
                Else
                    Dim calculo, prec As Double
                    ' Cross product of the segment direction and the vector to the point; with X2
                    ' > X1 it is positive when the point lies above the line. Example: segment
                    ' (0,0)-(10,10), point (5,6): calculo = 6*10 - 5*10 = 10, above prec = 0.0001,
                    ' so the edge counts as below the point.
                    calculo = (YP - Y1) * (X2 - X1) - (XP - X1) * (Y2 - Y1)
                    ' Scaling by the larger of |dx| and |dy| turns the band into roughly a
                    ' distance from the line rather than a raw cross-product size.
                    prec = Tolerancia * System.Math.Max(System.Math.Abs(X2 - X1), System.Math.Abs(Y2 - Y1))
                    If calculo > prec Then
                        PtoEnPoli = Not PtoEnPoli
                    ElseIf calculo < -prec Then
                    Else
                        ' Inside the band the point is taken as lying on the edge.
                        PtoEnPoli = True
                        Exit Function
                    End If
                End If
            Next

        Catch ex As Exception
            modTrazas.ShowError("PtoEnPoli", ex, True)

        End Try
    End Function
    ''' <summary>
    ''' Collects the points where the query segment meets the polygon's edges: its own ends when
    ''' they lie on a vertical edge, both ends when an edge coincides with it exactly in either
    ''' direction, and GetCorte's crossing point otherwise. Points may repeat, for instance where
    ''' the query passes through a vertex shared by two edges.
    ''' </summary>
    Public Function CortesConSegmento(ByRef X1Segmento As Double, ByRef Y1Segmento As Double, ByRef X2Segmento As Double, ByRef Y2Segmento As Double, ByRef ToleranciaEntrada As Double) As Collection
        Try

            CortesConSegmento = New Collection
            Dim punto As Point
            If PosicionaSweepLine(X1Segmento, Y1Segmento) Then
                punto = New Point
                punto.X = X1Segmento
                punto.Y = Y1Segmento
                CortesConSegmento.Add(punto)
            End If

            Dim i As Int32
            ' Edges spanning X1Segmento must be tested here, before the second positioning changes
            ' the sweep.
            For i = 0 To numArraySweepLine - 1
                Dim numSegmento As Int32 = ArraySweepLine(i)
                With ArraySegmentos(numSegmento)
                    If ((X1Segmento = .Medida) And (Y1Segmento = .Y1) And (X2Segmento = .X2) And (Y2Segmento = .Y2)) Or _
                       ((X2Segmento = .Medida) And (Y2Segmento = .Y1) And (X1Segmento = .X2) And (Y1Segmento = .Y2)) Then
                        punto = New Point
                        punto.X = X1Segmento
                        punto.Y = Y1Segmento
                        CortesConSegmento.Add(punto)
                        punto = New Point
                        punto.X = X2Segmento
                        punto.Y = Y2Segmento
                        CortesConSegmento.Add(punto)
                    Else
                        punto = New Point
                        If GetCorte(X1Segmento, Y1Segmento, X2Segmento, Y2Segmento, .Medida, .Y1, .X2, .Y2, punto) Then
                            CortesConSegmento.Add(punto)
                        End If
                    End If
                End With
            Next

            ' Moving the cursor to the far end refills ArrayAcumulado with the edges entered along
            ' the way and the vertical edges passed, which the first loop did not see.
            If PosicionaSweepLine(X2Segmento, Y2Segmento) Then
                punto = New Point
                punto.X = X2Segmento
                punto.Y = Y2Segmento
                CortesConSegmento.Add(punto)
            End If

            For i = 0 To numArrayAcumulado - 1
                Dim numSegmento As Int32 = ArrayAcumulado(i)
                With ArraySegmentos(numSegmento)
                    If ((X1Segmento = .Medida) And (Y1Segmento = .Y1) And (X2Segmento = .X2) And (Y2Segmento = .Y2)) Or _
                       ((X2Segmento = .Medida) And (Y2Segmento = .Y1) And (X1Segmento = .X2) And (Y1Segmento = .Y2)) Then
                        punto = New Point
                        punto.X = X1Segmento
                        punto.Y = Y1Segmento
                        CortesConSegmento.Add(punto)
                        punto = New Point
                        punto.X = X2Segmento
                        punto.Y = Y2Segmento
                        CortesConSegmento.Add(punto)
                    Else
                        punto = New Point
                        If GetCorte(X1Segmento, Y1Segmento, X2Segmento, Y2Segmento, .Medida, .Y1, .X2, .Y2, punto) Then
                            CortesConSegmento.Add(punto)
                        End If
                    End If
                End With
            Next
        Catch ex As Exception
            modTrazas.ShowError("CortesConSegmento", ex, True)

        End Try
    End Function
    ''' <summary>
    ''' Boolean form of CortesConSegmento that stops at the first contact. It has no identical-edge
    ''' test: parallel or coincident edges give t = 0 in GetCorte and so do not count here.
    ''' </summary>
    Public Function HayCortesConSegmento(ByRef X1Segmento As Double, ByRef Y1Segmento As Double, ByRef X2Segmento As Double, ByRef Y2Segmento As Double, ByRef ToleranciaEntrada As Double) As Boolean
        Try

            HayCortesConSegmento = False
            If PosicionaSweepLine(X1Segmento, Y1Segmento) Then
                HayCortesConSegmento = True
                Exit Function
            End If

            Dim i As Int32
            For i = 0 To numArraySweepLine - 1
                Dim numSegmento As Int32 = ArraySweepLine(i)
                Dim punto As Point
                With ArraySegmentos(numSegmento)
                    punto = New Point
                    If GetCorte(X1Segmento, Y1Segmento, X2Segmento, Y2Segmento, .Medida, .Y1, .X2, .Y2, punto) Then
                        HayCortesConSegmento = True
                        Exit Function
                    End If
                End With
            Next

            If PosicionaSweepLine(X2Segmento, Y2Segmento) Then
                HayCortesConSegmento = True
                Exit Function
            End If

            For i = 0 To numArrayAcumulado - 1
                Dim numSegmento As Int32 = ArrayAcumulado(i)
                Dim punto As Point
                With ArraySegmentos(numSegmento)
                    punto = New Point
                    If GetCorte(X1Segmento, Y1Segmento, X2Segmento, Y2Segmento, .Medida, .Y1, .X2, .Y2, punto) Then
                        HayCortesConSegmento = True
                        Exit Function
                    End If
                End With
            Next
        Catch ex As Exception
            modTrazas.ShowError("HayCortesConSegmento", ex, True)

        End Try
    End Function
    ''' <summary>
    ''' PtoDentro treats boundary points as outside, so a segment lying only along edges or outside
    ''' the polygon gives False. Any exception gives True.
    ''' </summary>
    Public Function HayOverlapConSegmento(ByRef X1Segmento As Double, ByRef Y1Segmento As Double, ByRef X2Segmento As Double, ByRef Y2Segmento As Double, ByRef ToleranciaEntrada As Double) As Boolean
        '-------------------------------------------------------------
        '--- Calcula los cortes con el segmento
        '--- los ordena
        '--- pasa el punto medio de cada tramo resultante a PtoDentro
        '--- Si alguno da cierto entonces es cierto lo otro es falso
        '-------------------------------------------------------------

        Try
            Dim cColCortes As Collection = Me.CortesConSegmento(X1Segmento, Y1Segmento, X2Segmento, Y2Segmento, ToleranciaEntrada)
            If cColCortes.Count = 0 Then
                Return PtoDentro((X1Segmento + X2Segmento) / 2, (Y1Segmento + Y2Segmento) / 2, ToleranciaEntrada)
            End If
            Dim maxIndex As Int32
            Dim total As Int32 = 10
            Dim i As Int32 = 0
            Dim punto As Point
            ' Segmento used as a point: X2 and Y2 hold the coordinates and Medida the sort key;
            ' entries 0 and 1 are the segment ends and cut points follow from 2, with the array
            ' grown by 10 before the index would pass its bound.
            Dim ArrayXY(total) As Segmento
            ArrayXY(i).X2 = X1Segmento
            ArrayXY(i).Y2 = Y1Segmento
            i = i + 1
            ArrayXY(i).X2 = X2Segmento
            ArrayXY(i).Y2 = Y2Segmento
            For Each punto In cColCortes
                i = i + 1
                If i >= total Then
                    total = total + 10
                    ReDim Preserve ArrayXY(total)
                End If
                ArrayXY(i).X2 = punto.X
                ArrayXY(i).Y2 = punto.Y
            Next
            maxIndex = i
            '                  se clasifica el vector
            If X2Segmento <> X1Segmento Then
                For i = 0 To maxIndex
                    ArrayXY(i).Medida = ArrayXY(i).X2
                Next
            Else
                For i = 0 To maxIndex
                    ArrayXY(i).Medida = ArrayXY(i).Y2
                Next
            End If

            MatLib.QuickSortObjetos(ArrayXY, 0, maxIndex)
            For i = 1 To maxIndex
                Dim X1, Y1, X2, Y2 As Double
                X1 = ArrayXY(i - 1).X2
                Y1 = ArrayXY(i - 1).Y2
                X2 = ArrayXY(i).X2
                Y2 = ArrayXY(i).Y2

                ' Repeated cut points give zero-length pieces, which are skipped.
                If X1 <> X2 Or Y1 <> Y2 Then
                    Dim XM, YM As Double
                    XM = (X1 + X2) / 2
                    YM = (Y1 + Y2) / 2
                    ' Each PtoDentro call repositions the shared sweep cursor.
                    If PtoDentro(XM, YM, ToleranciaEntrada) Then
                        Return True
                    End If
                End If
            Next
            Return False

        Catch
            Return True
        End Try

    End Function
    ''' <summary>
    ''' Same even-odd count as PtoEnPoli, but a point on an edge counts as outside, so the result
    ''' means strictly inside. The tolerance is the input plus 0.00001: an input of 0.5 gives
    ''' 0.50001 here, where PtoEnPoli would use 0.5.
    ''' </summary>
    Public Function PtoDentro(ByRef XP As Double, ByRef YP As Double, ByRef ToleranciaEntrada As Double) As Boolean
        Try

            Dim Tolerancia As Double = ToleranciaEntrada + 0.00001
            PtoDentro = False
            ' On a vertical edge means on the boundary, hence not inside.
            If PosicionaSweepLine(XP, YP) Then
                PtoDentro = False
                Exit Function
            End If

            Dim i As Int32
            For i = 0 To numArraySweepLine - 1
                Dim numSegmento As Int32 = ArraySweepLine(i)
                Dim X1, Y1, X2, Y2 As Double
                X1 = ArraySegmentos(numSegmento).Medida
                Y1 = ArraySegmentos(numSegmento).Y1
                X2 = ArraySegmentos(numSegmento).X2
                Y2 = ArraySegmentos(numSegmento).Y2
                Dim YS, Yi As Double
                If Y1 > Y2 Then
                    YS = Y1
                    Yi = Y2
                Else
                    YS = Y2
                    Yi = Y1
                End If

                If YP > YS Then
                    PtoDentro = Not PtoDentro
                ElseIf YP < Yi Then
                Else
                    Dim calculo, dist, prec As Double
                    calculo = (YP - Y1) * (X2 - X1) - (XP - X1) * (Y2 - Y1)
                    dist = System.Math.Max(System.Math.Abs(X2 - X1), System.Math.Abs(Y2 - Y1))
                    prec = Tolerancia * dist
                    If calculo > prec Then
                        PtoDentro = Not PtoDentro
                    ElseIf calculo < -prec Then
                    Else
                        ' Within the band of a non-vertical edge: on the boundary, hence not
                        ' inside.
                        PtoDentro = False
                        Exit Function
                    End If
                End If
            Next

        Catch ex As Exception
            modTrazas.ShowError("PtoDentro", ex, True)

        End Try
    End Function
    ''' <summary>
    ''' Moves the cursor to XP, brings ArraySweepLine up to date, then reports whether (XP, YP) lies
    ''' on a vertical edge at exactly that X. Moving right applies endpoints with X below XP and
    ''' moving left undoes those with X above XP, so after a rightward move the sweep holds edges
    ''' with left X &lt; XP &lt;= right X, and after a leftward move edges with left X &lt;= XP &lt;
    ''' right X.
    ''' </summary>
    Public Function PosicionaSweepLine(ByRef XP As Double, ByRef YP As Double) As Boolean
        Try

            numArrayAcumulado = 0
            PosicionaSweepLine = False
            Dim comp1 As Double = ArrayEndPoints(nEndPoint).Medida
            If comp1 < XP Then
                While ArrayEndPoints(nEndPoint).Medida < XP
                    ProcesaEndPoint(nEndPoint, TipoNodo.Derecho)
                    nEndPoint += 1
                    If nEndPoint >= maxEndPoint Then
                        Exit While
                    End If
                End While
                ' Step back to the last endpoint applied, which becomes the cursor;
                ' ProcesaEndPoint's repeat guard skips it if the next move is also rightward.
                nEndPoint -= 1
            ElseIf comp1 > XP Then
                While ArrayEndPoints(nEndPoint).Medida > XP
                    ProcesaEndPoint(nEndPoint, TipoNodo.Izquierdo)
                    nEndPoint -= 1
                    If nEndPoint < 0 Then
                        Exit While
                    End If
                End While
                ' The cursor ends on the first endpoint right of XP, the last one undone.
                nEndPoint += 1
            End If

            ' The cursor may sit just before a run of endpoints at XP. The following endpoint is
            ' only looked at when it exists.
            If ArrayEndPoints(nEndPoint).Medida = XP OrElse (nEndPoint < maxEndPoint - 1 AndAlso ArrayEndPoints(nEndPoint + 1).Medida = XP) Then
                Dim ii As Int32
                If ArrayEndPoints(nEndPoint).Medida = XP Then
                    ii = nEndPoint
                Else
                    ii = nEndPoint + 1
                End If
                ' Back up to the first endpoint of the run at XP, then scan the run for vertical
                ' edges whose Y span holds YP; both Y ends count as on the edge.
                While ArrayEndPoints(ii).Medida >= XP
                    ii -= 1
                    If ii < 0 Then
                        Exit While
                    End If
                End While
                ii += 1
                While ArrayEndPoints(ii).Medida = XP
                    If ii >= maxEndPoint Then
                        Exit While
                    End If
                    With ArraySegmentos(ArrayEndPoints(ii).Posicion)
                        If .Medida = .X2 Then
                            Dim YS As Double
                            Dim Yi As Double
                            If .Y1 < .Y2 Then
                                Yi = .Y1
                                YS = .Y2
                            Else
                                Yi = .Y2
                                YS = .Y1
                            End If
                            If YS >= YP And YP >= Yi Then
                                Return True
                            End If
                        End If
                    End With
                    ii += 1
                    If ii >= maxEndPoint Then
                        Exit While
                    End If
                End While
            End If

        Catch ex As Exception
            modTrazas.ShowError("PosicionaSweepLine", ex, True)

        End Try
    End Function
    ''' <summary>
    ''' Applies one endpoint to the sweep for the given direction of travel: passing a segment's far
    ''' end for that direction (right end moving right, left end moving left) removes it, passing
    ''' its near end inserts it and also records it in ArrayAcumulado. The nEndPoint parameter
    ''' shadows the cursor field, which stays unchanged here.
    ''' </summary>
    Private Function ProcesaEndPoint(ByVal nEndPoint As Int32, ByVal Direccion As TipoNodo) As Boolean
        Try

            ' Skip a repeat of the previous call so an endpoint is not applied twice.
            If nEndPoint = SalvaEndPoint And Direccion = SalvaDireccion Then
                Return True
            End If
            SalvaEndPoint = nEndPoint
            SalvaDireccion = Direccion

            Dim encontrado As Boolean = False
            Dim EP As EndPoint = ArrayEndPoints(nEndPoint)
            Dim quitar As Boolean
            Dim meter As Boolean
            If Direccion = TipoNodo.Izquierdo And EP.Direccion = TipoNodo.Izquierdo Or _
               Direccion = TipoNodo.Derecho And EP.Direccion = TipoNodo.Derecho Then
                quitar = True
                meter = False
            Else
                quitar = False
                meter = True
            End If

            ' A Vertical endpoint never matches Izquierdo or Derecho, so meter is always set for
            ' it and it goes to ArrayAcumulado only.
            If EP.Direccion = TipoNodo.Vertical Then
                If meter Then
                    numArrayAcumulado += 1
                    If numArrayAcumulado >= maxArrayAcumulado Then
                        maxArrayAcumulado += 10
                        ReDim Preserve ArrayAcumulado(maxArrayAcumulado)
                    End If
                    ArrayAcumulado(numArrayAcumulado - 1) = EP.Posicion
                End If
                Return True
            End If

            If quitar Then
                Dim i As Int32
                ' Removal moves the last entry into the freed slot, so ArraySweepLine keeps no
                ' order; the message boxes flag a segment listed twice or not found.
                For i = 0 To numArraySweepLine - 1
                    If ArraySweepLine(i) = EP.Posicion Then
                        If encontrado Then
                            MessageBox.Show("ERROR de programa: encontrado 2 veces")
                        End If
                        encontrado = True
                        ArraySweepLine(i) = ArraySweepLine(numArraySweepLine - 1)
                        ArraySweepLine(numArraySweepLine - 1) = -1
                        numArraySweepLine -= 1
                    End If
                Next
                If encontrado = False Then
                    MessageBox.Show("ERROR de programa: encontrado = false")
                End If
            End If
            If meter Then
                Dim i As Int32
                For i = 0 To numArraySweepLine - 1
                    If ArraySweepLine(i) = EP.Posicion Then
                        MessageBox.Show("ERROR de programa: ya estaba metido")
                    End If
                Next
                numArraySweepLine += 1
                ' Growth happens before the write, so the slot at numArraySweepLine - 1 exists
                ' once the ReDim has run.
                If numArraySweepLine >= maxArraySweepLine Then
                    maxArraySweepLine += 10
                    ReDim Preserve ArraySweepLine(maxArraySweepLine)
                End If
                ArraySweepLine(numArraySweepLine - 1) = EP.Posicion
                numArrayAcumulado += 1
                If numArrayAcumulado >= maxArrayAcumulado Then
                    maxArrayAcumulado += 10
                    ReDim Preserve ArrayAcumulado(maxArrayAcumulado)
                End If
                ArrayAcumulado(numArrayAcumulado - 1) = EP.Posicion
            End If

        Catch ex As Exception
            modTrazas.ShowError("ProcesaEndPoint", ex, True)

        End Try
    End Function
    ''' <summary>
    ''' Intersects segment AB with segment CD by the formulas above: u places the point along AB and
    ''' v along CD, with inclusive bounds so touching ends count, and no tolerance. Example: A(0,0),
    ''' B(2,2), C(0,2), D(2,0) gives t = -8, r = -4, s = -4, so u = v = 0.5 and PuntoCorte = (1,1).
    ''' </summary>
    Private Function GetCorte(ByRef Ax As Double, ByRef Ay As Double, ByRef Bx As Double, ByRef By As Double, ByRef Cx As Double, ByRef Cy As Double, ByRef Dx As Double, ByRef Dy As Double, ByRef PuntoCorte As Point) As Boolean
        '-------------------------------------------------------------
        '--- La función que permite calcular si existe corte entre dos segmentos es la que sigue:
        '--- Siendo A y B los extremos del primer segmento y C y D los del segundo, calculamos:
        '--- r=(Dx-Cx)(Ay-Cy)-(Dy-Cy)(Ax-Cx)
        '--- s=(Ax-Cx)(Ay-By)-(Ay-Cy)(Ax-Bx)
        '--- t=(Dx-Cx)(Ay-By)-(Ax-Bx)(Dy-Cy)
        '--- Dividimos entre la t y obtenemos: u=r/t, v=s/t
        '--- Si 0 <= u <= 1 y 0 <= v <= 1 existe corte . El calculo de la interseccion sera:
        '--- Px = Ax + u(Bx-Ax)     ;  Py = Ay + u(By-Ay)
        '-------------------------------------------------------------

        GetCorte = False
        Dim t, r, s, u, v As Double
        t = (Dx - Cx) * (Ay - By) - (Ax - Bx) * (Dy - Cy)
        ' t = 0 means parallel or collinear segments, reported as no cut.
        If t = 0 Then
            Exit Function
        End If

        r = (Dx - Cx) * (Ay - Cy) - (Dy - Cy) * (Ax - Cx)
        u = r / t
        If u < 0 Or u > 1 Then
            Exit Function
        End If

        s = (Ax - Cx) * (Ay - By) - (Ay - Cy) * (Ax - Bx)
        v = s / t
        If v < 0 Or v > 1 Then
            Exit Function
        End If

        GetCorte = True
        PuntoCorte = New Point
        PuntoCorte.X = Ax + u * (Bx - Ax)
        PuntoCorte.Y = Ay + u * (By - Ay)
    End Function
End Class
