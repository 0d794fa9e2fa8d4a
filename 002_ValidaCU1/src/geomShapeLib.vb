' Polygon geometry helpers built on CatObjects shapes and the Tramifica engine. PoliCreate2
' flattens a shape into ByRef buffers: a part count, a point count, the start index of each part,
' and parallel X/Y arrays. PuntoEnPoligono reads that layout and classifies a point as inside
' (-1), outside (MI_FUERA) or within a tolerance band of the border (MI_APROX). DiferenciaMultiple
' passes the subject and clip shapes through these buffers into Tramifica, which must be loaded,
' run with EjecutaTramificacion and then asked for ConstruyePoligonos before pieces are read with
' GetPoligono; each piece is kept or dropped by point tests. The buffers are grown on demand and
' reused between calls, so the counts, not the array lengths, tell how much of each array is
' valid.
Partial Public Module GeomShapeLib


    ''' <summary>
    ''' Location codes used with PuntoEnPoligono: MI_FUERA (1) marks outside and MI_APROX (0) marks
    ''' within tolerance of an edge, while inside comes out as -1 by flipping the sign of MI_FUERA
    ''' rather than through MI_DENTRO.
    ''' </summary>
    Public Const MI_FUERA = 1
    Public Const MI_DENTRO = 2
    Public Const MI_APROX = 0
    Public Const MI_FETEN = 1
    Public Const MI_TIPOCAD = 2
    Public Const MI_RAPIDO = 3

    Public Const MI_UNION As Integer = 1
    Public Const MI_INTERSECCION As Integer = 2
    Public Const MI_DIFERENCIA = 3


    '-----------------------------------------------------------------
    '- PuntoEnPoligono: PUNTO EN POLIGONO                            -
    '-----------------------------------------------------------------
    ' Inputs:
    'Punto (XP,YP) y poligono definido por NumPartes, NumPuntos, Partes(),
    'X() e y()
    'Tolerancia es opcional y por defecto vale 0.00001
    '
    'Outputs:
    '    numero entero
    '   -1 => Dentro del poligono
    '    0 => Punto situado a menos de Tolerancia del borde del poligono
    '    1 => Fuera del poligono

    Public Function PuntoEnPoligono(ByVal numPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes() As Integer, ByVal X() As Double, ByVal y() As Double, ByVal XP As Double, ByVal YP As Double, Optional ByVal Tolerancia As Double = 0.00001) As Integer
        ' Works by counting crossings of a vertical ray cast downward from the point. Every edge
        ' that lies below the point within its x-span flips the sign of the result, so an odd
        ' count ends at -1 (inside) and an even count at 1. Partes holds the 0-based start index
        ' of each part in X/y, the layout PoliCreate2 fills.
        Try
            Dim a2, xmin, xmax As Double
            Dim ymin, ymax As Double
            Dim xa, xb, ya, yb, xi, yi, discr As Double
            Dim ultimo, i, n, npts, next1 As Integer

            'Tolerancia² en unidades de longitud
            a2 = Tolerancia * Tolerancia

            '1) suponemos de partida un punto totalmente exterior
            PuntoEnPoligono = MI_FUERA

            '2) Para cada parte del poligono
            For n = 1 To numPartes
                '2.1) determinamos el primer punto de la n-ésima parte
                i = Partes(n - 1)

                '2.2) determinamos el último punto de la n-ésima parte
                If n = numPartes Then
                    ' The last part runs to the end of the points, and every other part ends just
                    ' before the next part's start. Example: Partes={0,4} and NumPuntos=9 give
                    ' part 1 as 0..3 and part 2 as 4..8.
                    ultimo = NumPuntos - 1
                Else
                    ultimo = Partes(n) - 1
                End If

                '2.3) si el primero = último entonces tomamos como último penúltimo
                If (X(i) = X(ultimo)) And (y(i) = y(ultimo)) Then
                    ' A part already closed by repeating its first point, as PoliCreate2 stores
                    ' polygons, stops one short so the repeated point never starts an edge; the
                    ' edge from ultimo-1 still ends at ultimo.
                    npts = ultimo - 1
                Else
                    ' Open part: the loop also visits ultimo, whose edge wraps back to X(i) to
                    ' close the ring.
                    npts = ultimo
                End If

                '3) para cada par de puntos del poligono
                For next1 = i To npts
                    xa = X(next1)
                    ya = y(next1)

                    '3.1) el segmento termina en el punto posterior, salvo en los polígonos  abiertos
                    If next1 < ultimo Then
                        ' Normal edge to the following vertex; the wrap to X(i) below is reached
                        ' only when next1 equals ultimo, which happens only for parts not stored
                        ' closed.
                        xb = X(next1 + 1)
                        yb = y(next1 + 1)
                    Else
                        xb = X(i)
                        yb = y(i)
                    End If

                    ' The x-span of the edge, used for the half-open crossing test below.
                    If (xa < xb) Then
                        xmin = xa
                        xmax = xb
                    Else
                        xmin = xb
                        xmax = xa
                    End If

                    '3.2) Si el punto coincide con un punto del poligono, estoy en el borde
                    If ((xa - XP) * (xa - XP) + (ya - YP) * (ya - YP) <= a2) Then
                        ' Only the edge start is checked, but every vertex starts some edge, so
                        ' each vertex is covered. The distance is compared squared against a2 to
                        ' avoid a square root; the default tolerance 0.00001 gives a2 = 1e-10.
                        PuntoEnPoligono = MI_APROX
                        Exit Function
                    End If

                    '3.3) Comparamos las coordenadas X
                    If (XP >= xmin) And (XP <= xmax) Then
                        If (ya < yb) Then
                            ymin = ya
                            ymax = yb
                        Else
                            ymin = yb
                            ymax = ya
                        End If

                        '3.3.1) Dos puntos entre los que caen todos los puntos
                        If ((xmin = xmax) And (XP = xmax)) Then
                            ' Reached only for a vertical edge lying exactly at XP. The point is
                            ' on the border if its Y lies within the edge's y-range; otherwise the
                            ' edge cannot cross the ray and is ignored.
                            If (ymin <= YP) And (YP <= ymax) Then
                                PuntoEnPoligono = MI_APROX
                                Exit Function
                            End If
                        Else
                            '3.3.2) Punto a la derecha del segmento
                            If (XP > xmin) Then
                                ' Edges count only when XP > xmin, a half-open span, so a ray
                                ' through a vertex shared by two edges counts them once, not
                                ' twice. An edge wholly below the point (YP > ymax) is crossed by
                                ' the downward ray and flips the sign.
                                If (YP > ymax) Then
                                    PuntoEnPoligono = -PuntoEnPoligono
                                Else
                                    If (YP < ymin) Then
                                        ' The edge lies wholly above the point, so the downward
                                        ' ray cannot meet it.
                                        Continue For
                                    End If

                                    ' xi is the cross product of the edge vector and the vector
                                    ' from a to the point, and discr is the squared edge length,
                                    ' so xi²/discr is the squared distance to the edge's line.
                                    ' Example: edge (0,0)-(10,0) and point (5,0.000005) give xi =
                                    ' 0.00005, xi² = 2.5e-9 and discr*a2 = 1e-8, so the point is
                                    ' on the border.
                                    xi = (YP - ya) * (xb - xa) - (XP - xa) * (yb - ya)
                                    discr = (xb - xa) * (xb - xa) + (yb - ya) * (yb - ya)
                                    '3.3.2.1) Punto dentro del radio => Aproximadamente sobre el segmento
                                    If ((xi * xi) < (discr * a2)) Then
                                        PuntoEnPoligono = MI_APROX
                                        Exit Function

                                    Else
                                        '3.3.2.2) Se mide el spin del vector
                                        If (xa > xb) Then xi = -xi
                                        ' With the edge oriented left to right, a positive cross
                                        ' product puts the point above the edge's line, so the
                                        ' edge is below the point and crosses the ray. Example:
                                        ' square (0,0),(10,0),(10,10),(0,10) with point (5,5):
                                        ' only the bottom edge flips, giving -1.
                                        If (xi > 0) Then
                                            PuntoEnPoligono = -PuntoEnPoligono
                                        Else
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                Next next1
            Next n

            '--------------------------------------------------------------------
        Catch ex As Exception
            ' Any failure, such as an index beyond X or Partes, is shown through ShowInfo and
            ' rethrown as a new Exception whose message carries the method name.
            ShowInfo("geomShapeLib.PuntoEnPoligono " & ex.Message)
            Throw New Exception("geomShapeLib.PuntoEnPoligono " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Boolean wrapper over the array version. It reads the flat arrays straight from shape.parts
    ''' and maps -1 to True and 1 to False. A point within Tolerancia of the border is not an
    ''' allowed answer here and raises an exception, which, like any other failure, is rethrown with
    ''' this method's prefix added to the message.
    ''' </summary>
    Public Function PuntoEnPoligono(ByVal shape As CatObjects.Polygon, ByVal punto As CatObjects.Point, Optional ByVal Tolerancia As Double = 0.00001) As Boolean
        'Inputs:
        ' shape.Parts(0).points(0).x = 54
        'Punto x,y=54,12
        '
        'Outputs:
        '   True  => Punto dentro del poligono
        '   False => Punto fuera del poligono
        '   Excepcion si el punto cae en el borde del poligono

        Try
            Dim numPartes As Integer = shape.parts.NumPartes
            Dim NumPuntos As Integer = shape.parts.NumPuntos
            Dim Partes() As Integer = shape.parts.Partes
            Dim X() As Double = shape.parts.X
            Dim y() As Double = shape.parts.Y
            Dim valor As Integer = PuntoEnPoligono(numPartes, NumPuntos, Partes, X, y, punto.X, punto.Y, Tolerancia)

            If valor = -1 Then
                Return True  'punto en el poligono
            ElseIf valor = 1 Then
                Return False 'punto fuera del poligono
            Else
                Throw New Exception("ERROR de programa: Un punto cae en el borde del polígono")
            End If
        Catch ex As Exception
            ShowInfo("PuntoenPoligono " & ex.Message)
            Throw New Exception("Puntoenpoligono " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the pieces of Sujeto that lie outside every clip. Tramifica is loaded with the
    ''' subject and all clips, run, and asked to build polygons, and each resulting piece is kept or
    ''' dropped by testing one interior point against the subject and the clips. It returns Nothing
    ''' when the engine reports failure or an exception occurs.
    ''' </summary>
    Public Function DiferenciaMultiple(ByVal Sujeto As CatObjects.Polygon, ByVal ColClip As CatObjects.Collection(Of CatObjects.Polygon), ByVal Tolerancia As Double, Optional ByVal precision As Double = 0.00005) As CatObjects.Collection(Of CatObjects.Polygon)
        Dim TramificadorDif As ValidaCU1.Tramificador.Tramifica

        Try
            '------------------------------------------------------------
            If ColClip.Count = 0 Then
                ' With no clips there is nothing to subtract, so a one-element collection holding
                ' the Sujeto object itself is returned and the engine is never created.
                Dim NuevaCol As New CatObjects.Collection(Of CatObjects.Polygon)
                NuevaCol.Add(Sujeto, "", "")
                Return NuevaCol
            End If

            TramificadorDif = New ValidaCU1.Tramificador.Tramifica
            TramificadorDif.Precision = precision
            ' The engine receives the centre of the subject's extent, rounded to whole units, as
            ' its X/Y offsets.
            TramificadorDif.XOffset = Math.Round(Sujeto.Extent.center.X)
            TramificadorDif.YOffset = Math.Round(Sujeto.Extent.center.Y)
            ' Subject tolerances are capped: any Tolerancia above 0.01 becomes 0.009 for lines and
            ' 0.0099 for points while the subject is added, and the clips below use Tolerancia
            ' unchanged.
            If Tolerancia > 0.01 Then
                TramificadorDif.TolLineas = 0.009
                TramificadorDif.TolPuntos = 0.0099
            Else
                TramificadorDif.TolLineas = Tolerancia
                TramificadorDif.TolPuntos = Tolerancia
            End If
            TramificadorDif.TolRedondeo = 0

            Dim Resultado As Integer
            Dim NumPartes, NumPuntos As Integer
            ' Starting buffers hold 2 part slots and 101 points. PoliCreate2 replaces them ByRef
            ' when a shape needs more, and it reads their UBound, so they must be allocated before
            ' the first call.
            Dim Partes(1) As Integer
            Dim PuntoX(100) As Double
            Dim PuntoY(100) As Double

            PoliCreate2(Sujeto, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
            ' The subject is added with code 3. Each array is handed over through its first
            ' element, with NumPartes and NumPuntos giving the counts PoliCreate2 filled in.
            Resultado = TramificadorDif.AddPoliLinea(3, NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))

            ' Tolerances go back to the caller's value before the clips are added.
            TramificadorDif.TolLineas = Tolerancia
            TramificadorDif.TolPuntos = Tolerancia
            '------------------------------------------------
            For Each pol As Object In ColClip
                ' Clip items that are neither Line nor Polygon are read through a late-bound shape
                ' property that holds the geometry.
                If TypeOf pol Is CatObjects.Line Or TypeOf pol Is CatObjects.Polygon Then
                    PoliCreate2(pol, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                Else
                    PoliCreate2(pol.shape, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                End If
                ' Each clip is added with code 1, reusing the same buffers the subject used.
                Resultado = TramificadorDif.AddPoliLinea(1, NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))
            Next
            '--------------------------------------------------
            Resultado = TramificadorDif.EjecutaTramificacion
            ' Only 1 counts as success; any other code shows a message box and returns Nothing.
            If Resultado <> 1 Then
                System.Windows.Forms.MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If

            Dim ContTramos As Integer
            ' The arrays' upper bounds go in as capacities. A result of -3000 means the buffers
            ' were too small: the counts then hold the sizes needed, the arrays are reallocated
            ' with one spare slot (contents dropped, since the call is repeated), and the read is
            ' retried once.
            NumPartes = UBound(Partes, 0)
            NumPuntos = UBound(PuntoX, 0)
            Resultado = TramificadorDif.GetPolilinea(ContTramos, NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))
            If Resultado = -3000 Then
                If NumPartes > UBound(Partes, 0) Then
                    ReDim Partes(NumPartes + 1)
                End If
                If NumPuntos > UBound(PuntoX, 0) Then
                    ReDim PuntoX(NumPuntos + 1)
                    ReDim PuntoY(NumPuntos + 1)
                End If
                Resultado = TramificadorDif.GetPolilinea(ContTramos, NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))
            End If

            Dim Retorno As CatObjects.Polygon
            If Resultado = 1 Then
                ' The polyline read back replaces Sujeto as the reference outline only when it has
                ' as many parts as Sujeto; otherwise, or if the read failed, Sujeto itself is
                ' used.
                If NumPartes = Sujeto.Parts.Count Then
                    Retorno = ShapeCreate2(CatObjects.eShapeType.SHPT_POLYGON, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                Else
                    Retorno = Sujeto
                End If
            Else
                Retorno = Sujeto
            End If

            '-----------------------------------------------
            Dim NumPartesO As Integer
            Dim NumPuntosO As Integer
            Dim PartesO(1) As Integer
            Dim PuntoXO(100) As Double
            Dim PuntoYO(100) As Double
            ' The reference outline is flattened into its own O arrays. These stay fixed for every
            ' subject test in the loop below, while Partes and PuntoX are reused for each piece.
            PoliCreate2(Retorno, NumPartesO, NumPuntosO, PartesO, PuntoXO, PuntoYO)

            ' ConstruyePoligonos must run before GetPoligono; any result other than 1 aborts with
            ' a message box and Nothing.
            Resultado = TramificadorDif.ConstruyePoligonos(1)
            If Resultado <> 1 Then
                System.Windows.Forms.MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If

            Dim PosClip As Integer
            Dim PosSujeto As Integer
            Dim Interseccion As New CatObjects.Collection(Of CatObjects.Polygon)
            Dim polig As CatObjects.Polygon
            Dim optimizar As Boolean
            '-------------------------------------------------
            Dim ListaPol(), NumPartesP, NumPuntosP As Integer
            Dim PuntoXP, PuntoYP As Double
            Dim PuntoXL(), PuntoYL() As Double
            Dim PuntoPrueba As CatObjects.Point
            Dim toleranciaMinima As Double

            ' Pieces are read one at a time until GetPoligono returns something other than 1, with
            ' the same -3000 grow-and-retry step for each read.
            While Resultado = 1
                NumPartes = UBound(Partes, 0)
                NumPuntos = UBound(PuntoX, 0)
                Resultado = TramificadorDif.GetPoligono(NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))
                If Resultado = -3000 Then
                    If NumPartes > UBound(Partes, 0) Then
                        ReDim Partes(NumPartes + 1)
                    End If
                    If NumPuntos > UBound(PuntoX, 0) Then
                        ReDim PuntoX(NumPuntos + 1)
                        ReDim PuntoY(NumPuntos + 1)
                    End If
                    Resultado = TramificadorDif.GetPoligono(NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))
                End If
                If Resultado = 1 Then
                    'hay que resolver un problema visual: uniones por puntos...
                    'cogemos un punto distinto para cada parte del multipoligono
                    Call CentroideRapidoXY(NumPartes, NumPuntos, Partes, PuntoX, PuntoY, PuntoXP, PuntoYP, Tolerancia * 2)
                    ' CentroideRapidoXY, called with twice the tolerance, gives the test point for
                    ' the piece, and the whole piece is classified by this one point.
                    PuntoPrueba = New CatObjects.Point
                    PuntoPrueba.X = PuntoXP
                    PuntoPrueba.Y = PuntoYP
                    '-------------------------------------------------------------
                    If Tolerancia > 0.009 Then
                        ' Point tests use a tolerance capped at 0.009, so a larger Tolerancia does
                        ' not widen the border band beyond that.
                        toleranciaMinima = 0.009
                    Else
                        toleranciaMinima = Tolerancia
                    End If
                    '-------------------------------------------------------------
                    PosSujeto = PuntoEnPoligono(NumPartesO, NumPuntosO, PartesO, PuntoXO, PuntoYO, PuntoXP, PuntoYP, toleranciaMinima)
                    ' Pieces whose test point lies outside the reference outline are dropped;
                    ' points inside it or on its border go on to the clip tests.
                    If PosSujeto <> MI_FUERA Then
                        'comprobamos si el punto es interior alguno de los Clip
                        PosClip = MI_FUERA
                        If PosSujeto = MI_APROX Then
                            'si no he situado el punto a una distancia mayor de Tolerancia*1,5
                            polig = ShapeCreate2(CatObjects.eShapeType.SHPT_POLYGON, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                            Dim mult As Double
                            ' 4·Area/Perimeter measures how wide the piece is: a square of side s
                            ' gives s, and a long strip of width w gives about 2w. Example with
                            ' toleranciaMinima 0.009: the threshold is 0.0135, and a 1 by 0.005
                            ' strip gives 0.02/2.01 ≈ 0.00995, so it counts as a sliver and is
                            ' dropped.
                            mult = (4 * polig.Area / polig.Perimeter)
                            ' -----------------
                            If mult < toleranciaMinima * 1.5 Then
                                PosClip = -1
                            End If
                        End If
                        ' Clips are tried in order, and the loop stops at the first clip that
                        ' claims the piece (PosClip = -1). The piece survives only if every clip
                        ' leaves PosClip at MI_FUERA.
                        If PosClip = MI_FUERA Then
                            For Each pol1 As Object In ColClip
                                If TypeOf pol1 Is CatObjects.Line Or TypeOf pol1 Is CatObjects.Polygon Then
                                    polig = CType(pol1, CatObjects.Polygon)
                                Else
                                    polig = CType(pol1.shape, CatObjects.Polygon)
                                End If
                                ' The per-clip buffers are reset to their starting sizes before
                                ' PoliCreate2 fills them for each clip.
                                ReDim ListaPol(1)
                                ReDim PuntoXL(100)
                                ReDim PuntoYL(100)
                                PoliCreate2(polig, NumPartesP, NumPuntosP, ListaPol, PuntoXL, PuntoYL)
                                'COMPROBAMOS EL PUNTO
                                PosClip = PuntoEnPoligono(NumPartesP, NumPuntosP, ListaPol, PuntoXL, PuntoYL, PuntoXP, PuntoYP, toleranciaMinima)
                                If PosClip = -1 Then
                                    'EL PUNTO ESTA DENTRO DEL CLIP
                                    Exit For
                                ElseIf PosClip = MI_APROX Then
                                    ' The test point is on this clip's border. A wide piece stays
                                    ' clear of this clip only if every vertex is not outside the
                                    ' reference outline and is outside this clip. A narrow piece,
                                    ' with a width measure of 1.5 × toleranciaMinima or less, is
                                    ' dropped.
                                    polig = ShapeCreate2(CatObjects.eShapeType.SHPT_POLYGON, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                                    ' !!!!!!!!!!!!!ojo aqui codigo repetido
                                    Dim mult As Double
                                    mult = (4 * polig.Area / polig.Perimeter)
                                    If mult > toleranciaMinima * 1.5 Then
                                        'situamos el punto  fuera de la interseccion, esta muy lejos de la linea
                                        Dim bEncontrado As Boolean = True
                                        PosClip = MI_FUERA
                                        ' Exit For leaves only the inner vertex loop, so the
                                        ' remaining parts are still scanned; bEncontrado never
                                        ' returns to True once cleared, so the outcome is the
                                        ' same.
                                        For Each Parte As CatObjects.Points In polig.Parts
                                            For Each PuntoINS As CatObjects.Point In Parte
                                                If PuntoEnPoligono(NumPartesO, NumPuntosO, PartesO, PuntoXO, PuntoYO, PuntoINS.X, PuntoINS.Y, toleranciaMinima) = MI_FUERA Then
                                                    bEncontrado = False
                                                    Exit For
                                                End If
                                                If PuntoEnPoligono(NumPartesP, NumPuntosP, ListaPol, PuntoXL, PuntoYL, PuntoINS.X, PuntoINS.Y, toleranciaMinima) <> MI_FUERA Then
                                                    bEncontrado = False
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                        If Not bEncontrado Then
                                            PosClip = -1
                                            Exit For
                                        End If
                                    Else
                                        'el fallo era muy pequeño
                                        PosClip = -1
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        ' Fuera de los Clip, lo añadimos
                        If PosClip = MI_FUERA Then
                            ' The surviving piece is rebuilt as a new polygon from the current
                            ' buffers before the next GetPoligono overwrites them.
                            polig = ShapeCreate2(CatObjects.eShapeType.SHPT_POLYGON, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                            Interseccion.Add(polig, "", "")
                        End If
                    End If
                End If
            End While
            Return Interseccion
        Catch ex As Exception
            ' Any exception yields Nothing after ShowInfo; the Finally only clears the local
            ' reference to the engine.
            DiferenciaMultiple = Nothing
            ShowInfo("DiferenciaPoligonos " & ex.Message)
        Finally
            If TramificadorDif IsNot Nothing Then TramificadorDif = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same steps and return rules as the overload above, for a non-generic CatObjects.Collection;
    ''' keep the two in step so both give the same pieces.
    ''' </summary>
    Public Function DiferenciaMultiple(ByVal Sujeto As CatObjects.Polygon, ByVal ColClip As CatObjects.Collection, ByVal Tolerancia As Double, Optional ByVal precision As Double = 0.00005) As CatObjects.Collection
        Dim TramificadorDif As ValidaCU1.Tramificador.Tramifica

        Try
            '------------------------------------------------------------
            If ColClip.Count = 0 Then
                ' With no clips, the subject object itself is the only element returned.
                Dim NuevaCol As New CatObjects.Collection
                NuevaCol.Add(Sujeto, "", "")
                Return NuevaCol
            End If

            TramificadorDif = New ValidaCU1.Tramificador.Tramifica
            TramificadorDif.Precision = precision
            TramificadorDif.XOffset = Math.Round(Sujeto.Extent.center.X)
            TramificadorDif.YOffset = Math.Round(Sujeto.Extent.center.Y)
            ' The same capping applies: above 0.01 the subject is added with 0.009 and 0.0099
            ' tolerances, and the clips use Tolerancia.
            If Tolerancia > 0.01 Then
                TramificadorDif.TolLineas = 0.009
                TramificadorDif.TolPuntos = 0.0099
            Else
                TramificadorDif.TolLineas = Tolerancia
                TramificadorDif.TolPuntos = Tolerancia
            End If
            TramificadorDif.TolRedondeo = 0

            Dim Resultado As Integer
            Dim NumPartes, NumPuntos As Integer
            Dim Partes(1) As Integer
            Dim PuntoX(100) As Double
            Dim PuntoY(100) As Double

            PoliCreate2(Sujeto, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
            ' The subject goes in with code 3 and each clip below with code 1.
            Resultado = TramificadorDif.AddPoliLinea(3, NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))

            TramificadorDif.TolLineas = Tolerancia
            TramificadorDif.TolPuntos = Tolerancia
            '------------------------------------------------
            For Each pol As Object In ColClip
                If TypeOf pol Is CatObjects.Line Or TypeOf pol Is CatObjects.Polygon Then
                    PoliCreate2(pol, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                Else
                    PoliCreate2(pol.shape, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                End If
                Resultado = TramificadorDif.AddPoliLinea(1, NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))
            Next
            '--------------------------------------------------
            Resultado = TramificadorDif.EjecutaTramificacion
            If Resultado <> 1 Then
                System.Windows.Forms.MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If

            Dim ContTramos As Integer
            NumPartes = UBound(Partes, 0)
            NumPuntos = UBound(PuntoX, 0)
            ' Upper bounds go in as capacities; on -3000 the buffers are grown to the reported
            ' counts and the read is retried once.
            Resultado = TramificadorDif.GetPolilinea(ContTramos, NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))
            If Resultado = -3000 Then
                If NumPartes > UBound(Partes, 0) Then
                    ReDim Partes(NumPartes + 1)
                End If
                If NumPuntos > UBound(PuntoX, 0) Then
                    ReDim PuntoX(NumPuntos + 1)
                    ReDim PuntoY(NumPuntos + 1)
                End If
                Resultado = TramificadorDif.GetPolilinea(ContTramos, NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))
            End If

            Dim Retorno As CatObjects.Polygon
            If Resultado = 1 Then
                ' The read-back outline is used only when its part count matches Sujeto; otherwise
                ' Sujeto is the reference.
                If NumPartes = Sujeto.Parts.Count Then
                    Retorno = ShapeCreate2(CatObjects.eShapeType.SHPT_POLYGON, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                Else
                    Retorno = Sujeto
                End If
            Else
                Retorno = Sujeto
            End If

            '-----------------------------------------------
            Dim NumPartesO As Integer
            Dim NumPuntosO As Integer
            Dim PartesO(1) As Integer
            Dim PuntoXO(100) As Double
            Dim PuntoYO(100) As Double
            PoliCreate2(Retorno, NumPartesO, NumPuntosO, PartesO, PuntoXO, PuntoYO)

            ' ConstruyePoligonos must succeed before pieces can be read.
            Resultado = TramificadorDif.ConstruyePoligonos(1)
            If Resultado <> 1 Then
                System.Windows.Forms.MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If

            Dim PosClip As Integer
            Dim PosSujeto As Integer
            Dim Interseccion As New CatObjects.Collection
            Dim polig As CatObjects.Polygon
            Dim optimizar As Boolean
            '-------------------------------------------------
            Dim ListaPol(), NumPartesP, NumPuntosP As Integer
            Dim PuntoXP, PuntoYP As Double
            Dim PuntoXL(), PuntoYL() As Double
            Dim PuntoPrueba As CatObjects.Point
            Dim toleranciaMinima As Double

            While Resultado = 1
                NumPartes = UBound(Partes, 0)
                NumPuntos = UBound(PuntoX, 0)
                ' Each piece read gets the same -3000 grow-and-retry step.
                Resultado = TramificadorDif.GetPoligono(NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))
                If Resultado = -3000 Then
                    If NumPartes > UBound(Partes, 0) Then
                        ReDim Partes(NumPartes + 1)
                    End If
                    If NumPuntos > UBound(PuntoX, 0) Then
                        ReDim PuntoX(NumPuntos + 1)
                        ReDim PuntoY(NumPuntos + 1)
                    End If
                    Resultado = TramificadorDif.GetPoligono(NumPartes, NumPuntos, Partes(0), PuntoX(0), PuntoY(0))
                End If
                If Resultado = 1 Then
                    'hay que resolver un problema visual: uniones por puntos...
                    'cogemos un punto distinto para cada parte del multipoligono
                    Call CentroideRapidoXY(NumPartes, NumPuntos, Partes, PuntoX, PuntoY, PuntoXP, PuntoYP, Tolerancia * 2)
                    ' Each piece is judged by a single test point from CentroideRapidoXY.
                    PuntoPrueba = New CatObjects.Point
                    PuntoPrueba.X = PuntoXP
                    PuntoPrueba.Y = PuntoYP
                    '-------------------------------------------------------------
                    If Tolerancia > 0.009 Then
                        toleranciaMinima = 0.009
                    Else
                        toleranciaMinima = Tolerancia
                    End If
                    '-------------------------------------------------------------
                    PosSujeto = PuntoEnPoligono(NumPartesO, NumPuntosO, PartesO, PuntoXO, PuntoYO, PuntoXP, PuntoYP, toleranciaMinima)
                    If PosSujeto <> MI_FUERA Then
                        'comprobamos si el punto es interior alguno de los Clip
                        PosClip = MI_FUERA
                        If PosSujeto = MI_APROX Then
                            'si no he situado el punto a una distancia mayor de Tolerancia*1,5
                            polig = ShapeCreate2(CatObjects.eShapeType.SHPT_POLYGON, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                            Dim mult As Double
                            ' Width measure 4·Area/Perimeter; a piece narrower than 1.5 ×
                            ' toleranciaMinima near the subject border is dropped.
                            mult = (4 * polig.Area / polig.Perimeter)
                            ' -----------------
                            If mult < toleranciaMinima * 1.5 Then
                                PosClip = -1
                            End If
                        End If
                        If PosClip = MI_FUERA Then
                            For Each pol1 As Object In ColClip
                                If TypeOf pol1 Is CatObjects.Line Or TypeOf pol1 Is CatObjects.Polygon Then
                                    polig = CType(pol1, CatObjects.Polygon)
                                Else
                                    polig = CType(pol1.shape, CatObjects.Polygon)
                                End If
                                ReDim ListaPol(1)
                                ReDim PuntoXL(100)
                                ReDim PuntoYL(100)
                                PoliCreate2(polig, NumPartesP, NumPuntosP, ListaPol, PuntoXL, PuntoYL)
                                'COMPROBAMOS EL PUNTO
                                PosClip = PuntoEnPoligono(NumPartesP, NumPuntosP, ListaPol, PuntoXL, PuntoYL, PuntoXP, PuntoYP, toleranciaMinima)
                                If PosClip = -1 Then
                                    'EL PUNTO ESTA DENTRO DEL CLIP
                                    Exit For
                                ElseIf PosClip = MI_APROX Then
                                    polig = ShapeCreate2(CatObjects.eShapeType.SHPT_POLYGON, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                                    ' !!!!!!!!!!!!!ojo aqui codigo repetido
                                    Dim mult As Double
                                    mult = (4 * polig.Area / polig.Perimeter)
                                    ' A wide piece on a clip's border is kept for that clip only
                                    ' if all its vertices are not outside the reference outline
                                    ' and are outside the clip.
                                    If mult > toleranciaMinima * 1.5 Then
                                        'situamos el punto  fuera de la interseccion, esta muy lejos de la linea
                                        Dim bEncontrado As Boolean = True
                                        PosClip = MI_FUERA
                                        For Each Parte As CatObjects.Points In polig.Parts
                                            For Each PuntoINS As CatObjects.Point In Parte
                                                If PuntoEnPoligono(NumPartesO, NumPuntosO, PartesO, PuntoXO, PuntoYO, PuntoINS.X, PuntoINS.Y, toleranciaMinima) = MI_FUERA Then
                                                    bEncontrado = False
                                                    Exit For
                                                End If
                                                If PuntoEnPoligono(NumPartesP, NumPuntosP, ListaPol, PuntoXL, PuntoYL, PuntoINS.X, PuntoINS.Y, toleranciaMinima) <> MI_FUERA Then
                                                    bEncontrado = False
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                        If Not bEncontrado Then
                                            PosClip = -1
                                            Exit For
                                        End If
                                    Else
                                        'el fallo era muy pequeño
                                        PosClip = -1
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        ' Fuera de los Clip, lo añadimos
                        If PosClip = MI_FUERA Then
                            ' Pieces outside every clip are copied into new polygons before the
                            ' buffers are reused.
                            polig = ShapeCreate2(CatObjects.eShapeType.SHPT_POLYGON, NumPartes, NumPuntos, Partes, PuntoX, PuntoY)
                            Interseccion.Add(polig, "", "")
                        End If
                    End If
                End If
            End While
            Return Interseccion
        Catch ex As Exception
            ' On any exception the result is Nothing after ShowInfo.
            DiferenciaMultiple = Nothing
            ShowInfo("DiferenciaPoligonos " & ex.Message)
        Finally
            If TramificadorDif IsNot Nothing Then TramificadorDif = Nothing
        End Try

    End Function
    '-----------------------------------------------------------------
    '- UnePartesPoligonos:                                              -
    '-----------------------------------------------------------------

    Public Function UnePartesPoligonos(ByVal ColPol As CatObjects.Collection) As CatObjects.Polygon
        ' Builds one polygon holding every part of every polygon in ColPol, in collection order.
        ' No union is computed, so overlapping parts stay overlapping. An empty collection gives a
        ' polygon with no parts, and any exception, such as an element that cannot be read as a
        ' Polygon, gives Nothing.
        Dim Retorno As CatObjects.Polygon
        Dim polig As CatObjects.Polygon
        Dim result As New CatObjects.Polygon
        Try
            For Each polig In ColPol
                For Each parte As CatObjects.Points In polig.Parts
                    result.Parts.Add(parte)
                Next
            Next
            Retorno = result
        Catch ex As Exception
            Retorno = Nothing
        End Try
        Return Retorno
    End Function

    ''' <summary>
    ''' Flattens any late-bound shape that has ShapeType and Parts into the part-start/X/Y layout
    ''' read by PuntoEnPoligono and Tramifica. Example: a polygon with parts of 3 and 4 points gives
    ''' NumPartes 2, NumPuntos 9 and Partes {0,4}, each part ending with a copy of its first point.
    ''' Returns 0 on success and -2998 on failure; the return value is untyped.
    ''' </summary>
    Public Function PoliCreate2(ByVal Shape As Object, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double)
        'Crea los vectores propios de cada poligono a partir de los caracteŕísticos de ShapeLib
        'Coloca en NumPuntos el numero total de puntos en el poligono, teniendo en cuenta que
        'en los poligonos se repite al final de cada Parte su primer punto para cerrarla
        'SÓLO SE COGEN LAS PARTES DEL POLÍGONO QUE CONTIENEN DOS O MÁS PUNTOS

        Try

            Dim tipoShape, MinPuntosParte As Integer
            Dim Punto As CatObjects.Point
            Dim Pts As CatObjects.Points
            Dim PtsI As CatObjects.Parts

            tipoShape = (Shape.ShapeType)
            MinPuntosParte = 2

            ' The first pass only counts: parts with fewer than 2 points are taken off NumPartes
            ' and add no points.
            NumPartes = Shape.Parts.Count
            NumPuntos = 0
            PtsI = Shape.parts
            'primera pasada, determinamos el numero de puntos de la Shape
            'rompemos los vectores existentes proporcionados por ShapeLib por partes, descartando las que no tengan dos
            'o más puntos
            For Each Pts In PtsI
                If Pts.Count >= MinPuntosParte Then
                    NumPuntos = NumPuntos + Pts.Count
                Else
                    NumPartes = NumPartes - 1
                End If
            Next

            If tipoShape = CatObjects.eShapeType.SHPT_POLYGON Then NumPuntos = NumPuntos + NumPartes 'Para tener en cuenta los cierres de partes

            ' Arrays are reallocated only when too small, with one spare slot; ReDim drops the old
            ' contents, which the second pass rewrites. Larger arrays are kept as they are, so
            ' callers must go by NumPartes and NumPuntos, not the array length.
            If NumPartes > UBound(Partes, 0) Then ReDim Partes(NumPartes + 1)
            If NumPuntos > UBound(X, 0) Then ReDim X(NumPuntos + 1) : ReDim Y(NumPuntos + 1)

            'Segunda pasada, copiamos los puntos en los arrays destino
            NumPuntos = 0
            ' The counters restart as running write positions and end equal to the first-pass
            ' totals.
            NumPartes = 0

            For Each Pts In PtsI

                If Pts.Count >= MinPuntosParte Then
                    ' Each part's start index is recorded before its points are written.
                    Partes(NumPartes) = NumPuntos
                    NumPartes = NumPartes + 1

                    For Each Punto In Pts
                        X(NumPuntos) = Punto.X
                        Y(NumPuntos) = Punto.Y
                        NumPuntos = NumPuntos + 1
                    Next

                    'si el shape es un poligono hay que colocar como último punto el primero
                    If tipoShape = CatObjects.eShapeType.SHPT_POLYGON Then
                        ' Pts(0) is appended after each polygon part's points, so a part that
                        ' already repeats its first point ends with that point twice.
                        Punto = Pts(0)
                        X(NumPuntos) = Punto.X
                        Y(NumPuntos) = Punto.Y
                        NumPuntos = NumPuntos + 1
                    End If
                End If
            Next

            ' 0 marks success.
            PoliCreate2 = 0
        Catch ex As Exception
            ' Failure is reported by a message box and -2998; the ByRef outputs may then be partly
            ' written.
            MessageBox.Show("Error en PoliCreate2 " & ex.Message)
            PoliCreate2 = -2998
            Exit Function
        End Try
    End Function

End Module
