' Geometric operations for lines, polygons and circular arcs. The line–polygon intersection, the
' line overlay and the outer-polygon extraction all follow one path. PoliCreate2 flattens each
' shape into a part-index array and X/Y arrays. The arrays go to a Tramificador.Tramifica instance
' through AddPoliLinea, and EjecutaTramificacion splits them. The pieces are then read back with
' GetTramo or GetPoligono, and ShapeCreate2 turns them into shapes; whenever a read returns -3000,
' the arrays are regrown and the same read is repeated. The MakeArc overloads approximate a
' circular arc with a polyline by rotating a point about the centre in fixed angular steps, and
' the three-point overload gets that centre from GetCenter.
Imports CatObjects
Partial Public Module GeomShapeLib

    ''' <summary>
    ''' Returns the pieces of Linea after splitting it against the polygon. A piece reported as Tipo
    ''' 1 is kept only when a sample point of it is inside Poligono. A piece reported as Tipo 3 is
    ''' kept without any test, but only when IncluirBorde is set. The result is Nothing if
    ''' tramification fails or anything throws, and an empty collection when no piece qualifies.
    ''' </summary>
    Public Function InterseccionLineaPoligono(ByVal Linea As Line, ByVal Poligono As Polygon, ByVal IncluirBorde As Boolean, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Collection

        Dim i As Integer, iLinea As Integer, nPuntos As Integer, nPartes As Integer
        Dim listaPartes() As Integer
        Dim xarray() As Double, yarray() As Double
        Dim Tramifica As Tramificador.Tramifica
        Dim Col As Collection
        Dim Tipo As Integer

        Try
            Tramifica = New Tramificador.Tramifica
            ' Precision, offset and tolerances are all set before any geometry is added, because
            ' AddPoliLinea is called with whatever values are current.
            Tramifica.Precision = precision

            ' The offset is the rounded centre of the line's extent, so both shapes are passed
            ' relative to a whole-unit origin near the line.
            Tramifica.XOffset = Math.Round(Linea.Extent.center.X)
            Tramifica.YOffset = Math.Round(Linea.Extent.center.Y)

            ' The polygon goes in under these fixed tight tolerances, not under the caller's
            ' Tolerancia, which is only applied afterwards for the line.
            Tramifica.TolLineas = 0.009
            Tramifica.TolPuntos = 0.0099
            Tramifica.TolRedondeo = 0

            ' The starting capacity is 2 part entries and 101 coordinates; the retrieval loop
            ' grows the arrays when a piece needs more.
            ReDim listaPartes(1), xarray(100), yarray(100)
            listaPartes(0) = 0

            'Añade las intersecciones provenientes del propio poligono
            'que no son cruzamientos
            'Estas intersecciones son las únicas que se consideran en el tramificador
            PoliCreate2(Poligono, nPuntos, nPartes, listaPartes, xarray, yarray)
            ' The polygon is added with code 2 while the tight tolerances are still active; the
            ' line is added later with code 1.
            i = Tramifica.AddPoliLinea(2, nPuntos, nPartes, listaPartes(0), xarray(0), yarray(0))

            'Las tolerancias se aumentan lo máximo posible
            'con ello provocamos que sean las líneas rígidas las que 
            'determinan la creación de nodos
            'Y estos nodos no se pueden borrar
            Tramifica.TolLineas = Tolerancia
            Tramifica.TolPuntos = Tolerancia
            Tramifica.PrimeraLineaRigida = 1

            ' PoliCreate2 reuses the same arrays and overwrites the polygon's data with the
            ' line's.
            PoliCreate2(Linea, nPuntos, nPartes, listaPartes, xarray, yarray)
            i = Tramifica.AddPoliLinea(1, nPuntos, nPartes, listaPartes(0), xarray(0), yarray(0))

            i = Tramifica.EjecutaTramificacion()

            ' On failure the method returns Nothing rather than an empty collection, so callers
            ' must check for Nothing before iterating.
            If i <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If

            Col = New Collection

            ' One piece is read per pass; the loop ends as soon as GetTramo returns anything other
            ' than 1.
            While i = 1

                ' The current upper bounds are passed as capacities; the code then reads nPartes
                ' and iLinea back as the counts the piece actually needs.
                nPartes = UBound(listaPartes, 0)

                iLinea = UBound(xarray, 0)
                i = Tramifica.GetTramo(Tipo, nPartes, iLinea, listaPartes(0), xarray(0), yarray(0))

                ' A -3000 return means the piece did not fit, so the arrays are reallocated one
                ' slot past the reported counts and the same piece is requested again. Discarding
                ' the old contents is harmless here, because the retry refills the arrays.
                If i = -3000 Then
                    If nPartes > UBound(listaPartes, 0) Then
                        ReDim listaPartes(nPartes + 1)
                    End If
                    If iLinea > UBound(xarray, 0) Then
                        ReDim xarray(iLinea + 1)
                        ReDim yarray(iLinea + 1)
                    End If
                    i = Tramifica.GetTramo(Tipo, nPartes, iLinea, listaPartes(0), xarray(0), yarray(0))
                End If
                If i = 1 Then
                    ' Example: with IncluirBorde False, a Tipo 3 piece is dropped; with it True, a
                    ' Tipo 3 piece is kept without the inside test below.
                    If Tipo = 1 Or (IncluirBorde And Tipo = 3) Then

                        Dim lCrearIn As Boolean
                        If Tipo = 3 Then
                            lCrearIn = True
                        Else
                            ' A piece with fewer than two points cannot form a line, so it is not
                            ' kept.
                            If iLinea < 2 Then
                                lCrearIn = False
                            Else
                                Dim PT2 As New Point
                                ' The sample point avoids the piece's endpoints, which are split
                                ' nodes and can lie on the polygon border. A two-point piece uses
                                ' its midpoint, for example (0,0)-(4,2) gives (2,1); a longer
                                ' piece uses its second vertex.
                                If iLinea = 2 Then
                                    PT2.X = (xarray(0) + xarray(1)) * 0.5
                                    PT2.Y = (yarray(0) + yarray(1)) * 0.5
                                Else
                                    PT2.X = xarray(1)
                                    PT2.Y = yarray(1)
                                End If
                                lCrearIn = Poligono.IsPointIn((PT2))
                            End If
                        End If
                        If lCrearIn = True Then
                            Dim Shape22 As Line
                            ' The arrays, with the counts from GetTramo, are turned into a Line
                            ' and added to the result.
                            Shape22 = ShapeCreate2(GEOTYPE.albLineas, nPartes, iLinea, listaPartes, xarray, yarray)
                            Col.Add(Shape22)
                        End If
                    End If
                End If
            End While

        Catch ex As Exception
            ' Any exception discards the partly filled collection and reports the message through
            ' ShowInfo.
            Col = Nothing
            ShowInfo("InterseccionLineaPoligono " & ex.Message)
        End Try

        Return Col

    End Function

    ''' <summary>
    ''' Operacion 1 joins both shapes through LineasUnion. For Operacion 2 or 3, both lines are
    ''' tramified; 2 keeps the pieces reported as Tipo 3, and 3 keeps those reported as Tipo 1. Any
    ''' other Operacion value returns an empty collection. Any error returns Nothing.
    ''' </summary>
    Function LineOper(ByVal Operacion As Integer, ByVal Tolerancia As Double, ByVal Shape1 As Object, ByVal Shape2 As Object, Optional ByVal precision As Double = 0.00005) As Collection
        ' This handler covers the whole function, including the late-bound Extent access on Shape1
        ' and failures inside the Tramifica calls.
        On Error GoTo L1

        Dim i As Integer, iLinea As Integer, nPuntos As Integer, nPartes As Integer
        Dim listaPartes() As Integer
        Dim xarray() As Double, yarray() As Double
        Dim Shape As Line
        Dim Tramifica As Tramificador.Tramifica
        Dim Col As Collection
        Dim Tipo As Integer

        ' The union case returns before any Tramifica is created, so Tolerancia and precision go
        ' straight to LineasUnion.
        Select Case Operacion
            Case 1  ' unión de líneas
                Col = New Collection
                Col.Add(Shape1)
                Col.Add(Shape2)
                Return LineasUnion(Col, Tolerancia, precision)
        End Select

        ' The starting capacity is 21 part entries and 101 coordinates; these are grown on demand
        ' with Preserve below.
        ReDim listaPartes(20), xarray(100), yarray(100)
        Tramifica = New Tramificador.Tramifica

        ' Las coordenadas se centran en el Sujeto1
        Tramifica.XOffset = Math.Round(Shape1.Extent.center.X)
        Tramifica.YOffset = Math.Round(Shape1.Extent.center.Y)

        Tramifica.TolLineas = Tolerancia
        Tramifica.TolPuntos = Tolerancia
        Tramifica.PrimeraLineaRigida = 0 ' No hay línea rígida
        Tramifica.Precision = precision
        Tramifica.TolRedondeo = 0

        'Añade las dos líneas de entrada
        PoliCreate2(Shape1, nPuntos, nPartes, listaPartes, xarray, yarray)
        ' Shape1 is added with code 1 and Shape2 with code 2; the second PoliCreate2 call
        ' overwrites the arrays before the second add.
        i = Tramifica.AddPoliLinea(1, nPuntos, nPartes, listaPartes(0), xarray(0), yarray(0))

        PoliCreate2(Shape2, nPuntos, nPartes, listaPartes, xarray, yarray)
        i = Tramifica.AddPoliLinea(2, nPuntos, nPartes, listaPartes(0), xarray(0), yarray(0))

        i = Tramifica.EjecutaTramificacion()

        ' A failed tramification goes to the same exit as a runtime error and returns Nothing.
        If i <> 1 Then
            GoTo L1
        End If

        LineOper = New Collection

        ' Agrupa los tramos en la expresión final
        While i = 1
            nPartes = UBound(listaPartes, 0)

            iLinea = UBound(xarray, 0)
            i = Tramifica.GetTramo(Tipo, nPartes, iLinea, listaPartes(0), xarray(0), yarray(0))

            ' When a piece does not fit, the arrays are resized to exactly the reported counts and
            ' the same piece is requested again.
            If i = -3000 Then
                If nPartes > UBound(listaPartes, 0) Then
                    ReDim Preserve listaPartes(nPartes)
                End If
                If iLinea > UBound(xarray, 0) Then
                    ReDim Preserve xarray(iLinea)
                    ReDim Preserve yarray(iLinea)
                End If
                i = Tramifica.GetTramo(Tipo, nPartes, iLinea, listaPartes(0), xarray(0), yarray(0))
            End If
            If i = 1 Then
                ' Example: Operacion 2 with Tipo 3 is kept, Operacion 3 with Tipo 1 is kept, and
                ' Operacion 2 with Tipo 1 is skipped.
                If (Operacion = 2 And Tipo = 3) Or (Operacion = 3 And Tipo = 1) Then
                    'Crea la Polilinea con los puntos
                    Shape = ShapeCreate2(GEOTYPE.albLineas, nPartes, iLinea, listaPartes, xarray, yarray)
                    LineOper.Add(Shape)
                End If
            ElseIf i = 0 Then
                'fin
            Else
                ' Any return code other than 0 or 1 abandons the pieces already collected, and the
                ' function returns Nothing through L1.
                MessageBox.Show("Error: recuperando geometría")
                GoTo L1
            End If
        End While

        Return LineOper

' This point is reached only by a jump, because the success path returns before it.
L1:     'Error
        LineOper = Nothing
        ShowInfo("LineOper")

    End Function

    ''' <summary>
    ''' Builds a counter-clockwise arc as one polyline part, from the point at Angulo1 to the point
    ''' at Angulo2 (both in degrees) around Centro. Intermediate points are placed every Sweep
    ''' degrees. The first and last points are always the exact start and end points.
    ''' </summary>
    Function MakeArc(ByVal Centro As Point, ByVal Radio As Double, ByVal Angulo1 As Double, ByVal Angulo2 As Double, Optional ByVal Sweep As Double = 15.0) As Line

        ' Convierte los ángulos a valores entre 0 y 360
        If Angulo1 < 0 Then
            Angulo1 += 360
        End If
        If Angulo1 > 360 Then
            Angulo1 -= 360
        End If
        If Angulo2 < 0 Then
            Angulo2 += 360
        End If
        If Angulo2 > 360 Then
            Angulo2 -= 360
        End If

        'Si el segmento abarca más de 360 grados, entonces es más fácil definir un arco en la dirección antihoraria
        'Así la condición sobre el angulo final sólo se hace en un sentido 
        If Angulo2 < Angulo1 Then
            Angulo2 += 360
        End If

        Dim AngMedio As Double = Angulo1 + ((Angulo2 - Angulo1) / 2)

        Dim PT1 As New Point
        Dim PT2 As New Point
        Dim PT3 As New Point

        'Puntos del arco de inicio, final y punto medio
        PT1.X = Centro.X + Radio * Math.Cos(Angulo1 * Math.PI / 180)
        PT1.Y = Centro.Y + Radio * Math.Sin(Angulo1 * Math.PI / 180)
        PT2.X = Centro.X + Radio * Math.Cos(AngMedio * Math.PI / 180)
        PT2.Y = Centro.Y + Radio * Math.Sin(AngMedio * Math.PI / 180)
        PT3.X = Centro.X + Radio * Math.Cos(Angulo2 * Math.PI / 180)
        PT3.Y = Centro.Y + Radio * Math.Sin(Angulo2 * Math.PI / 180)

        Dim Ptsi As Point

        Dim Arc As New Line, Parte1 As New Points

        Parte1.Add(PT1)

        'Comprobaciones del comienzo y del final del arco
        'Puede que la distancia de los puntos seleccionados al centro no sea la misma 
        'que la del Radio debido a las tolerancias del propio usuario. Así que hay que entrar en
        'Laberintos para ver como determinar si el punto está a un RADIO distinto del del Centro

        Dim cos_theta As Double = Math.Cos(Sweep * Math.PI / 180)
        Dim sin_theta As Double = Math.Sin(Sweep * Math.PI / 180)

        'La distancia del RADIO puede ser distinta que la del CENTRO al punto, usamos ahora la diferencia
        'y la usamos como Radio1 de la prueba
        'La distancia del Diferencia al RADIO1 es L1
        'La distancia al DIFERENCIA es menor que el RADIO1
        'La distancia al Radio1 es la proyección del parámetro V = L1 * Sin(Sweep)
        ' Y la distancia al Radio es  L = L1 - L1* Cos(Sweep)
        Dim Radio1, L1, V, A As Double

        ' Radio1 works out to L1·√(2−2cos Sweep), which is the chord of one step. Example: for
        ' Radio 10 and Sweep 15, A ≈ 0.341, V ≈ 2.588 and Radio1 ≈ 2.61. Points closer than Radio1
        ' are treated as reached.
        L1 = Centro.DistanceTo(PT1)
        A = L1 - cos_theta * L1
        V = sin_theta * L1
        Radio1 = Math.Sqrt(Math.Pow(A, 2) + Math.Pow(V, 2))

        Dim D1, D2 As Double

        D2 = PT1.DistanceTo(PT2)

        D1 = PT1.DistanceTo(PT3)
        Dim S1, S2, S3 As Integer
        Dim BSigue2, BPunto2 As Boolean

        ' Each sign is the sign of the cross product of a vector from PT1 (to PT2, then to PT3)
        ' with the vector from PT1 to Centro, so it shows which side of that vector the centre
        ' lies on. Equal signs put the midpoint and the end on the same side.
        S1 = Math.Sign(((PT2.X - PT1.X) * (Centro.Y - PT1.Y)) - ((PT2.Y - PT1.Y) * (Centro.X - PT1.X)))
        S2 = Math.Sign(((PT3.X - PT1.X) * (Centro.Y - PT1.Y)) - ((PT3.Y - PT1.Y) * (Centro.X - PT1.X)))
        BSigue2 = False

        ' An arc shorter than one step, with the end within Radio1 of the start and the midpoint
        ' no farther than the end, gets only the midpoint between its endpoints.
        If S1 = S2 And D2 <= D1 And D1 <= Radio1 Then ' Las condiciones del Punto 2 son las finales
            Parte1.Add(PT2)
        Else
            ' In the rotation below, S3 = 1 turns counter-clockwise and -1 turns clockwise. When
            ' the midpoint is farther from the start than the end is, the walk turns opposite to
            ' S1, and a zero sign is forced to -1 so the point still moves.
            If S1 = S2 And D2 > D1 Then
                S3 = -S1
                If S3 = 0 Then S3 = -1
            Else
                ' Otherwise the walk turns toward S1's side, and a midpoint within one step of the
                ' start is added at once and marked as already passed.
                S3 = S1
                If D2 < Radio1 Then
                    Parte1.Add(PT2)
                    BSigue2 = True
                End If
            End If
            ' The walk starts from a new point at PT1's coordinates, so PT1 itself is not
            ' modified.
            Ptsi = New Point
            Ptsi.X = PT1.X
            Ptsi.Y = PT1.Y
            BPunto2 = False
            While Not BPunto2
                Dim DifX, DifY As Double

                DifX = Ptsi.X - Centro.X
                DifY = Ptsi.Y - Centro.Y
                ' This is the standard rotation of the offset (DifX, DifY) by S3·Sweep degrees
                ' about Centro.
                Ptsi.X = Centro.X + cos_theta * DifX - S3 * sin_theta * DifY
                Ptsi.Y = Centro.Y + cos_theta * DifY + S3 * sin_theta * DifX
                Parte1.Add(Ptsi)
                If Not BSigue2 Then
                    ' The walk must come near the midpoint before it may stop. Without this, a
                    ' long arc whose end lies near its start, such as 0 to 350, would stop after
                    ' the first step.
                    If Ptsi.DistanceTo(PT2) < Radio1 Then BSigue2 = True
                End If
                ' The walk stops once it is within one chord of PT3 and has already passed the
                ' midpoint.
                BPunto2 = Ptsi.DistanceTo(PT3) <= Radio1 And BSigue2
            End While
        End If

        ' The exact end point is appended, so the arc ends at PT3 even when the last step falls
        ' short of it or overshoots it.
        Parte1.Add(PT3)

        Arc.Parts.Add(Parte1)
        Return Arc

    End Function

    ''' <summary>
    ''' Builds an arc from a through B to C, using the circle through all three points. The result
    ''' is the plain polyline a, B, C when no centre exists or when the radius is outside 0.1–1000.
    ''' Unlike the other overload, B itself becomes a vertex when the walk reaches it.
    ''' </summary>
    Function MakeArc(ByVal a As Point, ByVal B As Point, ByVal C As Point, Optional ByVal Sweep As Double = 15.0) As Line

        Dim Radio, cos_theta, sin_theta As Double
        Dim Centro As Point
        Dim D1, D2 As Double

        'Define el centro de la circunferencia correspondiente
        Dim Arc As New Line, Parte1 As New Points

        Parte1.Add(a)

        ' GetCenter returns Nothing for collinear points and for some coincident points, and that
        ' case falls back to a straight polyline.
        Centro = GetCenter(a, B, C)

        If Centro Is Nothing Then
            Parte1.Add(B)
            Parte1.Add(C)
            Arc.Parts.Add(Parte1)
            Return Arc
        End If

        Dim Ptsi As Point


        cos_theta = Math.Cos(Sweep * Math.PI / 180)
        sin_theta = Math.Sin(Sweep * Math.PI / 180)

        Radio = Centro.DistanceTo(a)

        Dim MinRadio As Double = 0.1
        Dim MaxRadio As Double = 1000

        ' Example: a radius of 5000 or 0.05 gives the three input points joined directly, with no
        ' intermediate points.
        If Radio < MinRadio Or Radio > MaxRadio Then
            Parte1.Add(B)
            Parte1.Add(C)
            Arc.Parts.Add(Parte1)
            Return Arc
        End If

        'Parche para el caso extremo de que eligiera poner un sweep muy grande.

        If Radio * (1 - cos_theta) < MinRadio Then
            cos_theta = 1 - MinRadio / Radio
            sin_theta = Math.Sqrt(1 - cos_theta * cos_theta)
        End If

        ' This is the chord of one (possibly widened) step; points closer than this count as
        ' reached.
        Dim Radio1 As Double = Math.Sqrt((Math.Pow(Radio - cos_theta * Radio, 2) + Math.Pow(sin_theta * Radio, 2)))
        Dim S1, S2, S3 As Integer
        Dim BSigue2, BPunto2 As Boolean


        D2 = a.DistanceTo(B)
        S1 = Math.Sign(((B.X - a.X) * (Centro.Y - a.Y)) - ((B.Y - a.Y) * (Centro.X - a.X)))
        D1 = a.DistanceTo(C)
        S2 = Math.Sign(((C.X - a.X) * (Centro.Y - a.Y)) - ((C.Y - a.Y) * (Centro.X - a.X)))
        BSigue2 = False

        ' The same side and distance tests as in the other overload, using a, B and C in place of
        ' PT1, PT2 and PT3.
        If S1 = S2 And D2 <= D1 And D1 <= Radio1 Then ' Las condiciones del Punto 2 son las finales
            Parte1.Add(B)
        Else
            If S1 = S2 And D2 > D1 Then
                S3 = -S1
                If S3 = 0 Then S3 = -1
            Else
                S3 = S1
                If D2 < Radio1 Then
                    Parte1.Add(B)
                    BSigue2 = True
                End If
            End If
            Ptsi = New Point
            Ptsi.X = a.X
            Ptsi.Y = a.Y
            BPunto2 = False
            While Not BPunto2
                Dim DifX, DifY As Double

                DifX = Ptsi.X - Centro.X
                DifY = Ptsi.Y - Centro.Y
                Ptsi.X = Centro.X + cos_theta * DifX - S3 * sin_theta * DifY
                Ptsi.Y = Centro.Y + cos_theta * DifY + S3 * sin_theta * DifX

                Parte1.Add(Ptsi)

                If Not BSigue2 Then
                    If Ptsi.DistanceTo(B) < Radio1 Then
                        ' B is inserted as soon as the walk comes within one step of it, so the
                        ' arc passes exactly through the given middle point.
                        Parte1.Add(B)
                        BSigue2 = True
                    End If
                End If
                BPunto2 = Ptsi.DistanceTo(C) <= Radio1 And BSigue2
            End While
        End If

        Parte1.Add(C)

        Arc.Parts.Add(Parte1)
        Return Arc

    End Function

    ''' <summary>
    ''' Returns the centre of the circle through a, B and C, found where the perpendicular bisectors
    ''' of AB and BC cross. If C equals a, the midpoint of a and B is returned. The other coincident
    ''' cases, and three collinear points, return Nothing.
    ''' </summary>
    Function GetCenter(ByVal a As Point, ByVal B As Point, ByVal C As Point) As Point

        If (a.X = B.X And a.Y = B.Y) Or (B.X = C.X And B.Y = C.Y) Or (C.X = a.X And C.Y = a.Y) Then
            If C.X = a.X And C.Y = a.Y Then
                GetCenter = New Point
                GetCenter.X = (a.X + B.X) / 2
                GetCenter.Y = (a.Y + B.Y) / 2
                Console.WriteLine("Coinciden")
            End If
        Else
            ' A runtime error jumps past the assignment of the result, so the function then
            ' returns Nothing.
            On Error GoTo L0
            Dim mid_ab_x, mid_ab_y, slope_ab, b_ab As Double
            Dim mid_bc_x, mid_bc_y As Double
            Dim slope_bc As Double
            Dim b_bc As Double
            Dim x_b, y_b As Double
            Dim den_ab, num_ab, den_bc, num_bc As Double
            Dim Centro As New Point

            ' Find the midpoints of ab and bc.
            mid_ab_x = (a.X + B.X) / 2
            mid_ab_y = (a.Y + B.Y) / 2
            x_b = B.X
            y_b = B.Y
            mid_bc_x = (C.X + B.X) / 2
            mid_bc_y = (C.Y + B.Y) / 2

            ' Find the slopes perpendicular to ab and bc.
            den_ab = y_b - mid_ab_y
            num_ab = -(x_b - mid_ab_x)
            den_bc = y_b - mid_bc_y
            num_bc = -(x_b - mid_bc_x)

            ' See if the lines are parallel.
            If den_ab = 0 Then
                If den_bc = 0 Then
                    Return Nothing
                Else
                    Centro.X = mid_ab_x
                    slope_bc = num_bc / den_bc
                    b_bc = mid_bc_y - slope_bc * mid_bc_x
                    Centro.Y = slope_bc * Centro.X + b_bc
                End If
            Else
                If den_bc = 0 Then
                    Centro.X = mid_bc_x
                    slope_ab = num_ab / den_ab
                    b_ab = mid_ab_y - slope_ab * mid_ab_x
                    Centro.Y = slope_ab * Centro.X + b_ab
                Else
                    slope_ab = num_ab / den_ab
                    b_ab = mid_ab_y - slope_ab * mid_ab_x
                    slope_bc = num_bc / den_bc
                    b_bc = mid_bc_y - slope_bc * mid_bc_x
                    ' Equal bisector slopes mean the bisectors are parallel, which happens when
                    ' the points are collinear, so there is no centre.
                    If slope_ab = slope_bc Then
                        Return Nothing
                    End If
                    ' Example: for a = (0,0), B = (1,1) and C = (2,0), slope_ab = −1 with b_ab = 1
                    ' and slope_bc = 1 with b_bc = −1. That gives X = (−1−1)/(−1−1) = 1 and Y = 0,
                    ' so the centre is (1,0) with radius 1.
                    Centro.X = (b_bc - b_ab) / (slope_ab - slope_bc)
                    Centro.Y = slope_ab * Centro.X + b_ab
                End If

            End If

            GetCenter = Centro
L0:
        End If

        Return GetCenter

    End Function

    ''' <summary>
    ''' Tramifies all input polygons together and takes their complementary polygon. It then clears
    ''' the Tramifica, tramifies that complement alone and rebuilds polygons from it. Every polygon
    ''' built there is merged into one multi-part Polygon. The result is Nothing on any failure or
    ''' when no polygon is produced.
    ''' </summary>
    Function GetPoligonoExterno(ByVal ColSujetos As Collection(Of Polygon), Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Polygon

        Dim i As Integer, nPuntos As Integer, nPartes As Integer
        Dim listaPartes(1) As Integer
        Dim xarray(100) As Double, yarray(100) As Double
        Dim Poli As Polygon

        Dim Tramifica As Tramificador.Tramifica

        Try
            ' Para el borrado inicial usa la precisión más fina
            Tramifica = New Tramificador.Tramifica
            Tramifica.Precision = precision


            ' Las coordenadas se centran en el Sujeto1
            Tramifica.XOffset = Math.Round(ColSujetos.Item(1).Extent.center.X)
            Tramifica.YOffset = Math.Round(ColSujetos.Item(1).Extent.center.Y)

            Tramifica.TolLineas = Tolerancia
            Tramifica.TolPuntos = Tolerancia
            Tramifica.TolRedondeo = 0
            Tramifica.PrimeraLineaRigida = 0 ' No hay líneas rígidas


            listaPartes(0) = 0
            ' Every input polygon goes in with the same code 1 and the same tolerances.
            For Each Shape As Polygon In ColSujetos
                PoliCreate2(Shape, nPuntos, nPartes, listaPartes, xarray, yarray)
                i = Tramifica.AddPoliLinea(1, nPuntos, nPartes, listaPartes(0), xarray(0), yarray(0))
            Next

            i = Tramifica.EjecutaTramificacion()

            If i <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                GoTo L1
            End If

            ' Polygons must be built after tramification and before GetPoligonoComplementario or
            ' GetPoligono is called.
            i = Tramifica.ConstruyePoligonos(1)
            If i <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                GoTo L1
            End If

            ' The arrays' upper bounds are passed as capacities, and the counts are read back for
            ' the resize check.
            nPartes = UBound(listaPartes, 0)
            nPuntos = UBound(xarray, 0)

            i = Tramifica.GetPoligonoComplementario(nPartes, nPuntos, listaPartes(0), xarray(0), yarray(0))

            ' The arrays are grown to the reported counts, keeping their contents, and the
            ' complement is requested again.
            If i = -3000 Then
                ' Error de que hay que redimensionar
                If nPartes > UBound(listaPartes, 0) Then
                    ReDim Preserve listaPartes(nPartes)
                End If
                If nPuntos > UBound(xarray, 0) Then
                    ReDim Preserve xarray(nPuntos)
                    ReDim Preserve yarray(nPuntos)
                End If
                i = Tramifica.GetPoligonoComplementario(nPartes, nPuntos, listaPartes(0), xarray(0), yarray(0))
            End If

            If i <> 1 Then
                MessageBox.Show("Error: recuperando polígono")
                GoTo L1
            End If

            ' Tras esto ya sólo queda retirar el poligono complementario para tener
            ' aquellos trocillos extraños que han dejado

            'Borra el poligono
            Tramifica.Clear()

            'Retramificamos con el complementario
            i = Tramifica.AddPoliLinea(1, nPartes, nPuntos, listaPartes(0), xarray(0), yarray(0))

            'Tramificar
            i = Tramifica.EjecutaTramificacion()

            ' Checks the second tramification, which ran after Clear on the complementary polygon
            ' alone, so its pieces come only from that outline.
            If i <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede arreglar polígono")
                GoTo L1
            End If

            i = Tramifica.ConstruyePoligonos(1)

            If i <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                GoTo L1
            End If

            ' The result starts as Nothing; the first polygon read becomes the result and the
            ' parts of later polygons are appended to it. Example: polygons of 1, 2 and 1 parts
            ' give one polygon of 4 parts.
            GetPoligonoExterno = Nothing

            While i = 1
                nPartes = UBound(listaPartes, 0)
                nPuntos = UBound(xarray, 0)
                i = Tramifica.GetPoligono(nPartes, nPuntos, listaPartes(0), xarray(0), yarray(0))

                If i = -3000 Then
                    ' Error de que hay que redimensionar
                    If nPartes > UBound(listaPartes, 0) Then
                        ReDim Preserve listaPartes(nPartes)
                    End If
                    If nPuntos > UBound(xarray, 0) Then
                        ReDim Preserve xarray(nPuntos)
                        ReDim Preserve yarray(nPuntos)
                    End If
                    i = Tramifica.GetPoligono(nPartes, nPuntos, listaPartes(0), xarray(0), yarray(0))
                End If
                If i = 1 Then
                    'Crea el poligono con los puntos
                    Poli = ShapeCreate2(GEOTYPE.albPoligonos, nPartes, nPuntos, listaPartes, xarray, yarray)

                    If GetPoligonoExterno Is Nothing Then
                        GetPoligonoExterno = Poli
                    Else
                        For Each plgn As Points In Poli.Parts
                            GetPoligonoExterno.Parts.Add(plgn)
                        Next
                    End If
                ElseIf i = 0 Then
                    'no hay mas poligonos
                Else
                    ' An unexpected code shows a message and ends the loop, because i is no longer
                    ' 1, so the polygons gathered so far are still returned.
                    MessageBox.Show("ERROR: construyendo polígonos")
                End If
            End While

        Catch ex As Exception
            ' Exceptions return Nothing after reporting through ShowInfo; the failures that jump
            ' to L1 show only their own message box.
            GetPoligonoExterno = Nothing
            ShowInfo("GetPoligonoExterno " & ex.Message)
        End Try

        ' Exit Function keeps the normal path from falling into the L1 error exit.
        Exit Function

' Reached only by jumps from failed Tramifica steps.
L1:     'error
        GetPoligonoExterno = Nothing

    End Function

    ''' <summary>
    ''' Untyped version of the method above: the items are late-bound objects handed to PoliCreate2,
    ''' and the offset comes from the first item of the Visual Basic Collection, which is 1-based.
    ''' </summary>
    Function GetPoligonoExterno(ByVal ColSujetos As Collection, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Polygon

        Dim i As Integer, nPuntos As Integer, nPartes As Integer
        Dim listaPartes(1) As Integer
        Dim xarray(100) As Double, yarray(100) As Double
        Dim Poli As Polygon
        Dim Shape1 As Object

        Dim Tramifica As Tramificador.Tramifica

        Try
            ' Para el borrado inicial usa la precisión más fina
            Tramifica = New Tramificador.Tramifica
            Tramifica.Precision = precision


            ' Las coordenadas se centran en el Sujeto1
            Tramifica.XOffset = Math.Round(ColSujetos.Item(1).Extent.center.X)
            Tramifica.YOffset = Math.Round(ColSujetos.Item(1).Extent.center.Y)

            Tramifica.TolLineas = Tolerancia
            Tramifica.TolPuntos = Tolerancia
            Tramifica.TolRedondeo = 0
            Tramifica.PrimeraLineaRigida = 0 ' No hay líneas rígidas


            listaPartes(0) = 0
            ' Each item must be something PoliCreate2 accepts; anything else raises an exception
            ' and returns Nothing.
            For Each Shape1 In ColSujetos
                PoliCreate2(Shape1, nPuntos, nPartes, listaPartes, xarray, yarray)
                i = Tramifica.AddPoliLinea(1, nPuntos, nPartes, listaPartes(0), xarray(0), yarray(0))
            Next

            i = Tramifica.EjecutaTramificacion()

            If i <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                GoTo L1
            End If

            ' Polygons are built from the first tramification so that the complement can be read
            ' next.
            i = Tramifica.ConstruyePoligonos(1)
            If i <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                GoTo L1
            End If

            nPartes = UBound(listaPartes, 0)
            nPuntos = UBound(xarray, 0)

            ' The complement is read into the shared arrays, and its counts are reused when it is
            ' added back after Clear.
            i = Tramifica.GetPoligonoComplementario(nPartes, nPuntos, listaPartes(0), xarray(0), yarray(0))

            If i = -3000 Then
                ' Error de que hay que redimensionar
                If nPartes > UBound(listaPartes, 0) Then
                    ReDim Preserve listaPartes(nPartes)
                End If
                If nPuntos > UBound(xarray, 0) Then
                    ReDim Preserve xarray(nPuntos)
                    ReDim Preserve yarray(nPuntos)
                End If
                i = Tramifica.GetPoligonoComplementario(nPartes, nPuntos, listaPartes(0), xarray(0), yarray(0))
            End If

            If i <> 1 Then
                MessageBox.Show("Error: recuperando polígono")
                GoTo L1
            End If

            ' Tras esto ya sólo queda retirar el poligono complementario para tener
            ' aquellos trocillos extraños que han dejado

            'Borra el poligono
            Tramifica.Clear()

            'Retramificamos con el complementario
            i = Tramifica.AddPoliLinea(1, nPartes, nPuntos, listaPartes(0), xarray(0), yarray(0))

            'Tramificar
            i = Tramifica.EjecutaTramificacion()

            ' Checks the tramification of the complement alone; the input polygons were removed by
            ' Clear.
            If i <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede arreglar polígono")
                GoTo L1
            End If

            i = Tramifica.ConstruyePoligonos(1)

            If i <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                GoTo L1
            End If

            ' The parts of every polygon read are merged into a single Polygon, as in the typed
            ' version.
            GetPoligonoExterno = Nothing

            While i = 1
                nPartes = UBound(listaPartes, 0)
                nPuntos = UBound(xarray, 0)
                i = Tramifica.GetPoligono(nPartes, nPuntos, listaPartes(0), xarray(0), yarray(0))

                If i = -3000 Then
                    ' Error de que hay que redimensionar
                    If nPartes > UBound(listaPartes, 0) Then
                        ReDim Preserve listaPartes(nPartes)
                    End If
                    If nPuntos > UBound(xarray, 0) Then
                        ReDim Preserve xarray(nPuntos)
                        ReDim Preserve yarray(nPuntos)
                    End If
                    i = Tramifica.GetPoligono(nPartes, nPuntos, listaPartes(0), xarray(0), yarray(0))
                End If
                If i = 1 Then
                    'Crea el poligono con los puntos
                    Poli = ShapeCreate2(GEOTYPE.albPoligonos, nPartes, nPuntos, listaPartes, xarray, yarray)

                    If GetPoligonoExterno Is Nothing Then
                        GetPoligonoExterno = Poli
                    Else
                        For Each plgn As Points In Poli.Parts
                            GetPoligonoExterno.Parts.Add(plgn)
                        Next
                    End If
                ElseIf i = 0 Then
                    'no hay mas poligonos
                Else
                    ' The loop ends here and the polygons collected so far are returned.
                    MessageBox.Show("ERROR: construyendo polígonos")
                End If
            End While

        Catch ex As Exception
            GetPoligonoExterno = Nothing
            ShowInfo("GetPoligonoExterno " & ex.Message)
        End Try

        Exit Function

' Reached only by jumps from failed Tramifica steps, and returns Nothing.
L1:     'error
        GetPoligonoExterno = Nothing

    End Function

End Module
