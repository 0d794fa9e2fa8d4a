' Geometry helpers for polygons, polylines and rectangles: bounding-box overlap tests, conversions
' between Polygon, Line and Rectangle objects, and conversion between shape objects and flat
' part-offset/point arrays. ShapeCreate and PoliCreate work as inverses over one array layout, in
' which PartOffsets(i) is the first point index of part i and each part ends where the next one
' starts. ShapeHayCorte and DiferenciaPoligonos drive a Tramificador.Tramifica engine in the same
' order. They set precision, tolerances and a rounded coordinate offset, add shapes with
' AddPoliLinea, run EjecutaTramificacion, and then read results in a loop that retries with larger
' arrays when a fetch returns -3000. CalculaArea supplies the signed area that ShapeCreate uses to
' place positive rings ahead of the others.
Imports CatObjects

Partial Public Module GeomShapeLib
#Region "__OK__"
    ''' <summary>
    ''' Two boxes are reported disjoint only when one lies wholly beyond the other on Y or X by more
    ''' than Tolerancia; any other case, including touching edges, returns True. Example:
    ''' rect1.Bottom 10.5, rect2.Top 10 and Tolerancia 1 give 10.5 &gt; 11, which is false, so this
    ''' test does not separate them.
    ''' </summary>
    Public Function ShapeBoxOverlap(Shape1 As Rectangle, Shape2 As Rectangle, Optional Tolerancia as Double=0) As Object
        Dim rect1 As Rectangle
        Dim rect2 As Rectangle

        Try
            ShapeBoxOverlap = True
            ' A Nothing argument gives False, while an exception later on gives True.
            If Shape1 Is Nothing Or Shape2 Is Nothing Then
                ShapeBoxOverlap = False
                Exit Function
            End If

            rect1 = DirectCast(Shape1, Rectangle)
            rect2 = DirectCast(Shape2, Rectangle)


            With rect1
                ' rect1.Bottom lying past rect2.Top by more than the tolerance separates the boxes
                ' on Y; the next block checks the mirrored case.
                If .Bottom > (rect2.top+Tolerancia) Then
                    ShapeBoxOverlap = false
                    Exit Function
                End If
            End With 
            With rect2
                If .Bottom > (rect1.top+Tolerancia)  Then
                    ShapeBoxOverlap = false
                    Exit Function
                End If
            End With 
            With rect1
                ' The same separation test on X: one box's Left lies past the other's Right plus
                ' the tolerance.
                If .Left > (rect2.Right+Tolerancia)  Then
                    ShapeBoxOverlap = false
                    Exit Function
                End If
            End With 
            With rect2
                If .Left > (rect1.Right+Tolerancia)   Then
                    ShapeBoxOverlap = false
                    Exit Function
                End If
            End With 

            ShapeBoxOverlap = True

        Catch ex As Exception
            ' Any exception falls back to True, so a failure in the test never rules a pair out.
            ShapeBoxOverlap = True
        End Try
    End Function
    ''' <summary>
    ''' Determina si las cajas que envuelven dos Shapes se solapan.
    ''' </summary>
    ''' <param name="Shape1">Shape que puede ser, un Rectangle, un Point, un Polygon o una Line</param>
    ''' <param name="Shape2">Shape que puede ser, un Rectangle, un Point, un Polygon o una Line</param>
    ''' <param name="Tolerancia">Distancia mínima para que se consideren disjuntos y false será 
    ''' la respuesta. Si las cajas estan más cerca que esta tolerancia se devuelve True </param>
    ''' <returns> Devuelve True si se solapan las cajas,o si están más cerca que la Tolerancia
    '''           dada.</returns>
    ''' <remarks>Nota: Un punto que esté justo en uno de los bordes de la caja, será 
    ''' considerado contenido y devolverá true.</remarks>
    Public Function ShapeBoxOverlap(Shape1 As Object, Shape2 As Object, Optional Tolerancia as Double=0) As Object
        Dim Limites1 As Rectangle
        Dim Limites2 As Rectangle
        Try
            ShapeBoxOverlap = True
            If Shape1 Is Nothing Or Shape2 Is Nothing Then
                ShapeBoxOverlap = False
                Exit Function
            End If

            ' A Point becomes a zero-size box with all four edges at its coordinates, so a point
            ' lying on a box edge counts as overlapping.
            If TypeOf Shape1 Is Point Then
                Limites1 = New Rectangle()
                Limites1.Right = Shape1.X
                Limites1.Left = Shape1.X
                Limites1.Top = Shape1.Y
                Limites1.Bottom = Shape1.Y
            ElseIf TypeOf Shape1 Is Rectangle Then
                Limites1 =  DirectCast(shape1,rectangle)
            Else
                ' Other shapes are read through their Extent member by late binding; an object
                ' without one throws, and the catch returns True.
                Limites1 = shape1.Extent
            End If
            If TypeOf Shape2 Is Point Then
                Limites2 = New Rectangle()
                Limites2.Right = Shape2.X
                Limites2.Left = Shape2.X
                Limites2.Top = Shape2.Y
                Limites2.Bottom = Shape2.Y
            ElseIf TypeOf Shape2 Is Rectangle Then
                Limites2 = DirectCast(Shape2,Rectangle)
            Else
                Limites2 = Shape2.Extent
            End If


            ' The same four separation tests as the Rectangle overload, applied to the derived
            ' boxes.
            With Limites1
                If .bottom > (Limites2.top + Tolerancia) Then
                    ShapeBoxOverlap = false
                    Exit Function
                End If
            End With 
            With Limites2
                If .bottom > (Limites1.top + Tolerancia) Then
                    ShapeBoxOverlap = false
                    Exit Function
                End If
            End With 
            With Limites1
                If .left > (Limites2.right + Tolerancia) Then
                    ShapeBoxOverlap = false
                    Exit Function
                End If
            End With 
            With Limites2
                If .left > (Limites1.right + Tolerancia) then
                    ShapeBoxOverlap = false
                    Exit Function
                End If
            End With 
            ShapeBoxOverlap = True
            Exit Function

        Catch ex As Exception
            ShapeBoxOverlap = True
        End Try
    End Function
    ''' <summary>
    ''' Convierte un polígono en una Polilinea.
    ''' Los polígonos llevan repetido el primer punto al final, para cerrar.
    ''' </summary>
    ''' <param name="Poly">polígono</param>
    ''' <returns>Polilinea</returns>
    ''' <remarks>El resultado de la congversión tiene el primer punto repetido al final.</remarks>
    Public Function PoliAsLine(ByVal Poly As Polygon) As Line
        Dim lLine As Line
        Dim lParte As Points
        Dim lPunto As Point
        Dim Cont As Integer
        ' Nothing in gives Nothing out.
        If Poly Is Nothing Then Return Nothing
        lLine = New Line
        For cont = 0 To Poly.Parts.Count - 1
            lParte = New Points()
            ' Each ring's points go into a new Points collection, so the line's parts are not the
            ' polygon's own part collections.
            For Each lPunto In Poly.Parts(cont)
                lParte.Add(lPunto)
            Next
            ' The first point is appended only when the ring's ends are more than 1e-7 apart, so a
            ' ring that is already closed is not doubled; an open ring of 4 points yields 5.
            If lParte(0).DistanceTo(lParte(lParte.Count - 1)) > (0.0000001) Then
                lPunto = lParte(0)
                lParte.Add(lPunto)

            End If
            lLine.Parts.Add(lParte)
        Next
        Return lLine
    End Function
    ''' <summary>
    ''' Each line part becomes a polygon ring, closed with its first point when the ends differ.
    ''' Unlike PoliAsLine, the ends are compared for exact equality, so ends 1e-9 apart still get a
    ''' closing point.
    ''' </summary>
    Public Function LineAsPoli(ByVal Line As Line) As Polygon
        Dim lParte As Points
        Dim lPoli As Polygon
        Dim cont As Integer
        Dim Punto1 As Point
        Dim Punto2 As Point
        If Line Is Nothing Then Return Nothing
        lPoli = New Polygon
        For cont = 0 To Line.Parts.Count - 1
            lParte = New Points(Line.Parts(cont))
            Punto1 = lParte(0)
            Punto2 = lParte(lParte.Count - 1)
            If Not Punto1.X = Punto2.X Or Not Punto1.Y = Punto2.Y Then
                lParte.Add(Punto1)
            End If
            lPoli.Parts.Add(lParte)
        Next

        Return lPoli
    End Function
    ''' <summary>
    ''' Determina si dos polilíneas comparten algún tramo o algún extremo de tramo.
    ''' </summary>
    ''' <returns>True si hay corte entre ambas</returns>
    Public Function ShapeHayCorte(NumPartes1 As Integer, NumPuntos1 As Integer, Partes1() As Integer, X1() As Double, Y1() As Double, NumPartes2 As Integer, NumPuntos2 As Integer, Partes2() As Integer, X2() As Double, Y2() As Double, Tolerancia As Double, Precision As Double) As Boolean
        Dim TipoTramo As Integer
        Dim lTramificador As Tramificador.Tramifica = Nothing
        Try
            lTramificador = New Tramificador.Tramifica
            lTramificador.Precision = Precision
            lTramificador.TolPuntos = Tolerancia
            lTramificador.TolLineas = Tolerancia
            lTramificador.TolRedondeo = 0#
            ' The offset is the first point of polyline 1, rounded to whole units, and it serves
            ' both inputs.
            lTramificador.XOffset = Math.Round(X1(0))
            lTramificador.YOffset = Math.Round(Y1(0))

            Dim result As Integer
            ' Arrays are passed by their first element. An empty X1 already throws at the offset
            ' step, and the catch returns False.
            result = lTramificador.AddPoliLinea(1, NumPartes1, NumPuntos1, Partes1(0), X1(0), Y1(0))
            result = lTramificador.AddPoliLinea(2, NumPartes2, NumPuntos2, Partes2(0), X2(0), Y2(0))
            result = lTramificador.EjecutaTramificacion()

            ' The endpoint table is 1-based, with index 0 unused. NumExtremos counts the stored
            ' entries, and each entry keeps the type of the first segment that reached it.
            Dim ExtremosX(10) As Double
            Dim ExtremosY(10) As Double
            Dim ExtremosTipo(10) As Integer
            Dim NumExtremos As Integer = 0
            Dim partsOffsets(5) As Integer
            Dim pointsX(100) As Double
            Dim pointsY(100) As Double

            ' result starts as EjecutaTramificacion's return, so no segment is read unless that
            ' call returned 1.
            While result = 1
                ' The capacities passed are the arrays' upper bounds; the engine writes back the
                ' sizes it needed.
                Dim NumPartes As Integer = UBound(partsOffsets)
                Dim NumPuntos As Integer = UBound(pointsX)
                result = lTramificador.GetTramo(TipoTramo, NumPartes, NumPuntos, partsOffsets(0), pointsX(0), pointsY(0))
                ' On -3000, NumPartes and NumPuntos hold the required sizes. The arrays are
                ' reallocated without keeping their data, and the same segment is requested once
                ' more.
                If result = -3000 Then
                    If NumPartes > UBound(partsOffsets) Then ReDim partsOffsets(NumPartes + 1)
                    If NumPuntos > UBound(pointsX) Then
                        ReDim pointsX(NumPuntos + 1)
                        ReDim pointsY(NumPuntos + 1)
                    End If
                    result = lTramificador.GetTramo(TipoTramo, NumPartes, NumPuntos, partsOffsets(0), pointsX(0), pointsY(0))
                End If
                If result = 1 Then
                    If TipoTramo = 3 Then
                        ShapeHayCorte = True
                        lTramificador.Clear()
                        lTramificador = Nothing
                        Exit Function
                    End If

                    Dim k As Integer
                    Dim Encontrado As Boolean = False
                    Dim Ultimo As Integer

                    'Extremo inicial del tramo
                    For k = 1 To NumExtremos
                        ' Endpoints match only on exactly equal coordinates.
                        If pointsX(0) = ExtremosX(k) And pointsY(0) = ExtremosY(k) Then
                            ' With the source types 1 and 2, a sum of 3 means an endpoint already
                            ' seen on one polyline's segment now appears on the other's. Example:
                            ' a stored type 1 meeting a type-2 segment.
                            If ExtremosTipo(k) + TipoTramo = 3 Then
                                ShapeHayCorte = True
                                lTramificador.Clear()
                                lTramificador = Nothing
                                Exit Function
                            End If
                            ' An endpoint met again from the same source is marked as found and is
                            ' not stored twice.
                            Encontrado = True
                        End If
                    Next
                    If Not Encontrado Then
                        NumExtremos += 1
                        If NumExtremos > UBound(ExtremosX) Then
                            ' The table grows with five spare slots and keeps its entries.
                            ' Example: storing entry 11 when UBound is 10 resizes it to 16.
                            ReDim Preserve ExtremosX(NumExtremos + 5)
                            ReDim Preserve ExtremosY(NumExtremos + 5)
                            ReDim Preserve ExtremosTipo(NumExtremos + 5)
                        End If
                        ExtremosX(NumExtremos) = pointsX(0)
                        ExtremosY(NumExtremos) = pointsY(0)
                        ExtremosTipo(NumExtremos) = TipoTramo
                    End If

                    'Extremo final del tramo
                    Encontrado = False
                    ' The segment's last point is at NumPuntos - 1, because the point arrays are
                    ' 0-based.
                    Ultimo = NumPuntos - 1
                    For k = 1 To NumExtremos
                        If pointsX(Ultimo) = ExtremosX(k) And pointsY(Ultimo) = ExtremosY(k) Then
                            If ExtremosTipo(k) + TipoTramo = 3 Then
                                ShapeHayCorte = True
                                lTramificador.Clear()
                                lTramificador = Nothing
                                Exit Function
                            End If
                            Encontrado = True
                        End If
                    Next
                    If Not Encontrado Then
                        NumExtremos += 1
                        If NumExtremos > UBound(ExtremosX) Then
                            ReDim Preserve ExtremosX(NumExtremos + 5)
                            ReDim Preserve ExtremosY(NumExtremos + 5)
                            ReDim Preserve ExtremosTipo(NumExtremos + 5)
                        End If
                        ExtremosX(NumExtremos) = pointsX(Ultimo)
                        ExtremosY(NumExtremos) = pointsY(Ultimo)
                        ExtremosTipo(NumExtremos) = TipoTramo
                    End If
                End If
            End While

            ' The loop ended without finding a type-3 segment or a shared endpoint.
            ShapeHayCorte = False
            lTramificador.Clear()
            lTramificador = Nothing
        Catch ex As Exception
            If lTramificador IsNot Nothing Then lTramificador = Nothing
            ShapeHayCorte = False
            ' Exceptions are logged through ShowInfo and reported as no cut.
            ShowInfo("geomShapeLib.ShapeHayCorte " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Centroide aproximado de un polígono dado por sus vectores de partes y puntos.
    ''' </summary>
    Public ReadOnly Property CentroideRapido(Numpartes As Integer, Numpuntos As Integer, Partes() As Integer, X() As Double, Y() As Double, Tolerancia As Double) As Point
        Get
            Dim CentroX As Double
            Dim CentroY As Double
            Try
                ' CentroideRapidoXY returns the coordinates through CentroX and CentroY; any
                ' exception yields Nothing instead of a point.
                CentroideRapidoXY(Numpartes, Numpuntos, Partes, X, Y, CentroX, CentroY, Tolerancia)
                Dim lPunto As Point = New Point
                lPunto.X = CentroX
                lPunto.Y = CentroY
                Return lPunto
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Centroide aproximado de un polígono.
    ''' </summary>
    Public ReadOnly Property CentroideRapido(tmppol As Polygon, Tolerancia As Double) As Point
        Get
            Dim NumPartes As Integer
            Dim NumPuntos As Integer
            Dim Partes() As Integer
            Dim X() As Double
            Dim Y() As Double
            Dim CentroX As Double
            Dim CentroY As Double
            Try
                ' The flat arrays come from the polygon's Parts collection. A Nothing polygon
                ' throws here, and the property returns Nothing.
                NumPartes = tmppol.Parts.NumPartes
                NumPuntos = tmppol.Parts.NumPuntos
                Partes = tmppol.Parts.Partes
                X = tmppol.Parts.X
                Y = tmppol.Parts.Y
                CentroideRapidoXY(NumPartes, NumPuntos, Partes, X, Y, CentroX, CentroY, Tolerancia)
                Dim lPunto As Point = New Point
                lPunto.X = CentroX
                lPunto.Y = CentroY
                Return lPunto
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Transforma un Rectangle en un Polígono con 4 vértices, un punto repetido al final 
    ''' para cerrarlo.
    ''' </summary>
    ''' <param name="lExtent">Rectángulo a transformar</param>
    ''' <returns>Pologono de un anillo</returns>
    Public Function ExtentAsPolygon(ByVal lExtent As Rectangle) As Polygon
        Dim lPoli As Polygon
        Dim lRing As Points
        Dim lPoint As Point

        lPoli = New Polygon()
        lRing = New Points()
        lPoint = New Point()
        ' The coordinates set before each Add go Left-Bottom, Left-Top, Right-Top, Right-Bottom
        ' and back to Left-Bottom. CalculaArea scores this order as positive area, for example 1
        ' for a unit box at the origin.
        lPoint.X = lExtent.Left
        lPoint.Y = lExtent.Bottom
        lRing.Add(lPoint)
        lPoint.Y = lExtent.Top
        lRing.Add(lPoint)
        lPoint.X = lExtent.Right
        lRing.Add(lPoint)
        lPoint.Y = lExtent.Bottom
        lRing.Add(lPoint)
        lPoint.X = lExtent.Left
        lRing.Add(lPoint)
        lPoli.Parts.Add(lRing)
        Return lPoli
    End Function
    ''' <summary>
    ''' Crea objetos Polígono o Polilinea a partir de la información de puntos y partes
    ''' </summary>
    ''' <param name="TipoShape">Tipo de objeto a crear.
    ''' </param>
    ''' <param name="numPoints">Número de puntos de la entidad.
    ''' </param>
    ''' <param name="numParts">Número de partes de la entidad.
    ''' </param>
    ''' <param name="PartOffsets">Vector de Partes.
    ''' </param>
    ''' <param name="points">Vector de puntos.
    ''' </param>
    ''' <returns>Objeto Shape
    ''' </returns>
    ''' <remarks>
    ''' Con separaciones inferiores a 10^[-20] los puntos se consideran
    ''' iguales para este reconstructor.
    ''' </remarks>
    Public Function ShapeCreate(TipoShape As ShapeTypeConstants, numPoints As Integer, numParts As Integer, PartOffsets() As Integer, points() As Point) As Object
        ' Any runtime error jumps to err_ShapeCreate, which shows a message and returns Nothing,
        ' the function's default value.
        On Error GoTo err_ShapeCreate
        Dim i As Integer
        Dim j As Integer
        Dim nPoints As Integer
        Dim Newpart As Points
        Dim lPunto As Point
        Dim auxColl As Collection
        Dim Regla As String
        Dim Punto4 As Point

        lPunto = New Point
        auxColl = New Collection
        Dim lPart As Object
        Dim numRings As Integer
        ' Polygons get ring handling: closing, area ordering and a minimum of three points. Any
        ' other type is built as a Line, whose parts need two points.
        If TipoShape = ShapeTypeConstants.moShapeTypePolygon Then
            numRings = 1
            lPart = New Polygon
        Else
            numRings = 0
            lPart = New Line
        End If
        ' Reading points(0) sends an empty points array straight to the error handler.
        Regla = points(0).X
        Regla = CStr(points(0).Y)
        For i = 0 To numParts - 1
            Newpart = New Points
            ' Part i ends one point before the next part's offset, and the last part ends at
            ' numPoints - 1. Example: offsets {0,4} with numPoints 9 give points 0..3 and 4..8.
            If i < numParts - 1 Then
                nPoints = PartOffsets(i + 1) - 1
            Else
                nPoints = numPoints - 1
            End If
            ' The end index must be strictly below UBound(points), so the array needs a spare slot
            ' past the last used point, as PoliCreate reserves. Otherwise a message is shown and
            ' the part stays empty.
            If nPoints < UBound(points) Then
                For j = PartOffsets(i) To nPoints
                    lPunto.X = points(j).X
                    lPunto.Y = points(j).Y
                    Newpart.Add(lPunto)
                Next
            Else
                MessageBox.Show("ERROR: de programa: " + Environment.NewLine + _
                                 "No se han dimensionado suficientes puntos para operación geomética" + Environment.NewLine + _
                                 "numPoints = " & CStr(numPoints) & ",   Dimension = " & UBound(points), "ShapeLib.ShapeCreate", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If
            If numRings = 1 Then
                If Newpart.Count > 0 Then
                    Punto4 = Newpart(0)
                    ' The closing point is added when the ends are more than 1e-20 apart, which in
                    ' practice means whenever they differ at all.
                    If Punto4.DistanceTo(Newpart(Newpart.Count - 1)) > (0.00000000000000000001) Then
                        Newpart.Add(Punto4)
                    End If
                End If
                ' After closing, rings with fewer than three points are dropped. Rings with
                ' positive area go in at once; zero or negative ones wait in auxColl.
                If Newpart.Count > 2 Then
                    If CalculaArea(Newpart) > 0 Then
                        lPart.Parts.Add(Newpart)
                    Else
                        auxColl.Add(Newpart)
                    End If
                End If
            Else
                ''Incluimos la última y única parte del nuevo objeto. 
                ''Multipart en el mismo objeto.

                If Newpart.Count > 1 Then
                    lPart.Parts.Add(Newpart)
                End If
            End If
        Next 'Siguiente Part

        ' The held rings are appended after all the positive ones, in input order.
        If numRings = 1 Then
            If auxColl.Count > 0 Then
                For Each Newpart In auxColl
                    lPart.Parts.Add(Newpart)
                Next
            End If
        End If
        ShapeCreate = lPart
        Exit Function

err_ShapeCreate:
        MessageBox.Show("Error en ShapeCreate")
    End Function
    ''' <summary>
    ''' Devuelve el n#mero de puntos de un pol#gono.
    ''' Devuelve la suma de puntos de todas sus partes.
    ''' </summary>
    ''' <param name="Shape">Shape</param>
    ''' <returns>N#mero de puntos de todas sus partes</returns>
    ''' <remarks>N#mero de puntos de un pol#gono.</remarks>
    Public Function GetNumPuntos(ByVal Shape) As Integer
        Dim lParts As Parts
        Dim Parte As points
        Dim cont As Integer = 0

        lParts = Shape.parts
        For Each Parte In lParts
            cont += Parte.Count
        Next
        GetNumPuntos = cont
    End Function
    ''' <summary>
    ''' Crea los vectores NumPartes, Partes y Puntos de un objeto Polígono o Polilinea.
    ''' Incluye en el proceso un cierre de las partes abiertas.
    ''' </summary>
    ''' <param name="Shape">Polígono o Polilinea a transformar.
    ''' Siempre devuelve el polígono con las partes cerradas.
    ''' </param> 
    ''' <param name="numPoints">Número de puntos de la entidad.
    ''' </param>
    ''' <param name="numParts">Número de partes de la entidad.
    ''' </param>
    ''' <param name="PartOffsets">Vector de Partes.
    ''' </param>
    ''' <param name="points">Vector de puntos.
    ''' </param>
    ''' <returns>Device error code.</returns>
    Public Function PoliCreate(ByVal Shape As Object, ByRef numPoints As Integer, ByRef numParts As Integer, ByRef PartOffsets() As Integer, ByRef points() As Point) As Object
        ' Errors jump to err_ShapeCres, which shows a message and returns -2998; success returns
        ' 0.
        On Error GoTo err_ShapeCres
        Dim i As Integer 'puntero de partes
        Dim j As Integer 'puntero de puntos

        Dim Parts As Parts
        Dim Part As points

        Dim Punto4 As Point

        Dim numRings As Integer
        ' For a polygon, numRings 1 reserves one extra slot per part for a closing point.
        If TypeOf Shape Is Polygon Then
            numRings = 1
        Else
            numRings = 0
        End If

        Parts = Shape.Parts
        numParts = Parts.Count

        ' A negative Count falls back to counting the parts by enumeration.
        If numParts < 0 Then
            numParts = 0
            For Each Part In Parts
                numParts += 1
            Next
        End If

        numPoints = 0
        For Each Part In Parts
            ' This preliminary total is an upper bound. Example: one open ring of 4 points gives 5
            ' here.
            numPoints = numPoints + Part.Count + numRings
        Next

        ' The +1 leaves spare slots past the last used index, which keeps ShapeCreate's UBound
        ' check passing when these arrays are passed back to it.
        ReDim PartOffsets(numParts + 1)
        ReDim points(numPoints + 1)

        j = 0   'Puntero a punto de salida
        i = 0   'Puntero a partes
        For Each Part In Parts
            ' PartOffsets(i) records the output index where part i starts.
            PartOffsets(i) = j

            For Each Punto4 In Part
                points(j) = New Point
                points(j).X = Punto4.X
                points(j).Y = Punto4.Y
                j += 1
            Next

            If numRings = 1 Then
                ' cerramos el polígono
                Punto4 = Part(0)
                ' The comparison is exact: the closing point is written only if the last written
                ' point differs from the part's first point.
                If Not Punto4.X = points(j - 1).X Or Not Punto4.Y = points(j - 1).Y Then
                    points(j) = New Point
                    points(j).X = Punto4.X
                    points(j).Y = Punto4.Y
                    j += 1
                End If

            End If
            i += 1
        Next
        ' numPoints is replaced by the number of points actually written. A 4-point open ring
        ' gives 5; an already-closed 5-point ring also gives 5, although 6 slots were reserved.
        numPoints = j 'Actualizamos el total de puntos
        PoliCreate = 0
        Exit Function
err_ShapeCres:

        MessageBox.Show("Error en PoliCreate")
        PoliCreate = -2998
    End Function

    ''' <summary>
    ''' Signed area by the trapezoid rule, summed over every edge including the wrap from the last
    ''' point to the first. Twice the first point's Y is subtracted from each pair of Y values to
    ''' keep the products small. Because the X differences add up to zero around the loop, this
    ''' leaves the sum unchanged. An empty part gives 0.
    ''' </summary>
    Private Function CalculaArea(Part As Points) As Double
        CalculaArea = 0
        If Part.Count < 1 Then Exit Function

        Dim Area As Double
        Dim Punto As Point
        Dim Punto0 As Point
        Dim i As Integer
        Dim yOffset As Double
        yOffset = (Part(0).Y) * 2
        For i = 0 To Part.Count - 1
            Punto = Part.Item(i)
            If i = Part.Count - 1 Then
                Punto0 = Part.Item(0)
            Else
                Punto0 = Part.Item(i + 1)
            End If

            Dim aux As Double
            ' Example for the unit square ordered Left-Bottom, Left-Top, Right-Top, Right-Bottom:
            ' only the top edge contributes, (1+1-0)*1/2 = 1. This order is therefore positive,
            ' and the reverse order is negative.
            aux = (Punto0.Y + Punto.Y - yOffset) * (Punto0.X - Punto.X)
            Area = Area + (aux / 2)
        Next
        CalculaArea = Area
    End Function
#End Region

    ''' <summary>
    ''' The Tramifica engine splits Sujeto and ClipPol into pieces, and each piece is rebuilt as a
    ''' polygon. A piece is kept when its PuntoEnPoligono tests against the subject arrays and the
    ''' ClipPol arrays pass. The result is the collection of kept polygons, or Nothing on an engine
    ''' failure or exception.
    ''' </summary>
    Public Function DiferenciaPoligonos(Sujeto As Polygon, ClipPol As Polygon, Tolerancia As Double) As Collection
        Dim lTramificador As Tramificador.Tramifica
        Try
            lTramificador = New Tramificador.Tramifica
            lTramificador.Precision = 5e-05#
            ' The coordinate offset is the rounded centre of Sujeto's extent.
            lTramificador.XOffset = Math.Round(Sujeto.Extent.Center.X)
            lTramificador.YOffset = Math.Round(Sujeto.Extent.Center.Y)
            ' Sujeto's tolerances are capped. Example: 0.05 becomes 0.009 for lines and 0.0099 for
            ' points, while 0.005 is kept for both.
            If Tolerancia > 0.01 Then
                lTramificador.TolLineas = 0.009
                lTramificador.TolPuntos = 0.0099
            Else
                lTramificador.TolLineas = Tolerancia
                lTramificador.TolPuntos = Tolerancia
            End If
            lTramificador.TolRedondeo = 0#

            Dim NumPartes As Integer
            Dim NumPuntos As Integer
            Dim NumPartes4 As Integer
            Dim NumPuntos4 As Integer
            Dim TipoPolilinea As Integer

            'Reservamos memoria para los array
            Dim partsOffsets4(1) As Integer
            partsOffsets4(0) = 0
            Dim points4X(100) As Double
            Dim points4Y(100) As Double

            PoliCreate2(Sujeto, NumPartes4, NumPuntos4, partsOffsets4, points4X, points4Y)
            'Insertamos en el motor
            Dim result As Integer
            ' Sujeto is added as source 3 while the capped tolerances are in effect.
            result = lTramificador.AddPoliLinea(3, NumPartes4, NumPuntos4, partsOffsets4(0), points4X(0), points4Y(0))


            ' ClipPol is added as source 1 with the uncapped tolerance.
            lTramificador.TolLineas = Tolerancia
            lTramificador.TolPuntos = Tolerancia
            PoliCreate2(ClipPol, NumPartes4, NumPuntos4, partsOffsets4, points4X, points4Y)
            result = lTramificador.AddPoliLinea(1, NumPartes4, NumPuntos4, partsOffsets4(0), points4X(0), points4Y(0))

            result = lTramificador.EjecutaTramificacion()
            If Not result = 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                DiferenciaPoligonos = Nothing
                GoTo Final
            End If


            ' One polyline is read back, with the same -3000 grow-and-retry handling as GetTramo.
            NumPartes = UBound(partsOffsets4)
            NumPuntos = UBound(points4X)
            result = lTramificador.GetPolilinea(TipoPolilinea, NumPartes, NumPuntos, partsOffsets4(0), points4X(0), points4Y(0))
            If result = -3000 Then
                If NumPartes > UBound(partsOffsets4) Then ReDim partsOffsets4(NumPartes + 1)
                If NumPuntos > UBound(points4X) Then
                    ReDim points4X(NumPuntos + 1)
                    ReDim points4Y(NumPuntos + 1)
                End If
                result = lTramificador.GetPolilinea(TipoPolilinea, NumPartes, NumPuntos, partsOffsets4(0), points4X(0), points4Y(0))
            End If

            Dim tmpPol As Polygon
            If result = 1 Then
                ' The rebuilt polygon (type 23) replaces Sujeto for the later tests only when the
                ' returned polyline has the same number of parts; otherwise Sujeto itself is used.
                If NumPartes = Sujeto.parts.count Then
                    tmpPol = DirectCast(ShapeCreate2(23, NumPartes, NumPuntos, partsOffsets4, points4X, points4Y), Polygon)
                Else
                    tmpPol = Sujeto
                End If
            Else
                tmpPol = Sujeto
            End If
            Dim NumPartes2 As Integer
            Dim NumPuntos2 As Integer
            Dim partsOffsets2(1) As Integer
            partsOffsets2(0) = 0
            Dim points2X(100) As Double
            Dim points2Y(100) As Double

            ' tmpPol and ClipPol are flattened into array sets 2 and 3, which stay fixed for the
            ' point tests in the loop; set 4 is reused as the fetch buffer.
            PoliCreate2(tmpPol, NumPartes2, NumPuntos2, partsOffsets2, points2X, points2Y)

            Dim NumPartes3 As Integer
            Dim NumPuntos3 As Integer
            Dim partsOffsets3(1) As Integer
            partsOffsets3(0) = 0
            Dim points3X(100) As Double
            Dim points3Y(100) As Double

            PoliCreate2(ClipPol, NumPartes3, NumPuntos3, partsOffsets3, points3X, points3Y)
            ' Pieces can be read only if ConstruyePoligonos returns 1; any other value sets the
            ' result to Nothing and leaves.
            result = lTramificador.ConstruyePoligonos(1)
            If Not result = 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                DiferenciaPoligonos = Nothing
                GoTo Final
            End If

            Dim tmparea As Double
            Dim auxArea As Double
            Dim tmpPunto As Point
            Dim Encontrado As Integer
            Dim EncontradoClip As Integer

            DiferenciaPoligonos = New Collection
            ' Pieces are fetched until GetPoligono returns something other than 1, again growing
            ' the buffers on -3000.
            While result = 1
                NumPartes = UBound(partsOffsets4)
                NumPuntos = UBound(points4X)
                result = lTramificador.GetPoligono(NumPartes, NumPuntos, partsOffsets4(0), points4X(0), points4Y(0))
                If result = -3000 Then
                    If NumPartes > UBound(partsOffsets4) Then ReDim partsOffsets4(NumPartes + 1)
                    If NumPuntos > UBound(points4X) Then
                        ReDim points4X(NumPuntos + 1)
                        ReDim points4Y(NumPuntos + 1)
                    End If
                    result = lTramificador.GetPoligono(NumPartes, NumPuntos, partsOffsets4(0), points4X(0), points4Y(0))
                End If
                If result = 1 Then
                    ' The centroid coordinates land in auxArea (X) and tmparea (Y), computed with
                    ' twice the tolerance.
                    CentroideRapidoXY(NumPartes, NumPuntos, partsOffsets4, points4X, points4Y, auxArea, tmparea, Tolerancia * 2)
                    tmpPunto = New Point
                    tmpPunto.X = auxArea
                    tmpPunto.Y = tmparea
                    Dim Tolerancia2 As Double 'La tolerancia, como máximo 0.009
                    ' Tolerancia2 is capped at 0.009. Example: 0.02 gives 0.009, while 0.004 is
                    ' kept.
                    If Tolerancia > 0.009 Then
                        Tolerancia2 = 0.009
                    Else
                        Tolerancia2 = Tolerancia
                    End If
                    Encontrado = PuntoEnPoligono(NumPartes2, NumPuntos2, partsOffsets2, points2X, points2Y, auxArea, tmparea, Tolerancia2)
                    ' A piece whose centroid gives 1 against the subject arrays is skipped without
                    ' testing ClipPol.
                    If Encontrado = 1 Then
                        GoTo nosumar
                    Else
                        EncontradoClip = PuntoEnPoligono(NumPartes3, NumPuntos3, partsOffsets3, points3X, points3Y, auxArea, tmparea, Tolerancia2)
                    End If

                    ' A clip result of -1 drops the piece. A subject result of -1 together with a
                    ' clip result of 1 accepts it directly; other combinations go through the
                    ' sliver and vertex checks.
                    If Not EncontradoClip = -1 Then
                        If Encontrado = -1 And EncontradoClip = 1 Then
                            Dim aux As Polygon
                            aux = ShapeCreate2(23, NumPartes, NumPuntos, partsOffsets4, points4X, points4Y)
                            DiferenciaPoligonos.Add(aux)

                        Else
                            Dim poli As Polygon
                            poli = ShapeCreate2(23, NumPartes, NumPuntos, partsOffsets4, points4X, points4Y)
                            ' 4*Area/Perimeter approximates a piece's width; a square of side s
                            ' gives s. With Tolerancia2 0.009 the threshold is 0.0135. A 10 by
                            ' 0.01 strip gives 0.4/20.02, about 0.02, and is kept; a 10 by 0.005
                            ' strip gives about 0.01 and is dropped.
                            Dim relacionPerimAreaSlivers As Double = (4 * poli.Area) / poli.Perimeter
                            If relacionPerimAreaSlivers > (Tolerancia2 * 1.5) Then
                                Dim IncluirPoligono As Boolean = True
                                ' Every vertex must not give 1 against the subject arrays and must
                                ' give 1 against the clip arrays. Exit For leaves only the inner
                                ' loop, but the flag stays False, so the piece remains excluded.
                                For Each p As Points In poli.Parts
                                    For Each lPoint As Point In p
                                        If PuntoEnPoligono(NumPartes2, NumPuntos2, partsOffsets2, points2X, points2Y, lPoint.X, lPoint.Y, Tolerancia2) = 1 Then
                                            IncluirPoligono = False
                                            Exit For
                                        End If
                                        If Not PuntoEnPoligono(NumPartes3, NumPuntos3, partsOffsets3, points3X, points3Y, lPoint.X, lPoint.Y, Tolerancia2) = 1 Then
                                            IncluirPoligono = False
                                            Exit For
                                        End If
                                    Next
                                Next
                                If IncluirPoligono = True Then
                                    DiferenciaPoligonos.Add(poli)
                                End If
                            End If


                        End If

                    End If

                End If
' Skipped pieces jump here and continue with the next fetch.
nosumar:
            End While

        Catch ex As Exception
            DiferenciaPoligonos = Nothing
            ShowInfo("DiferenciaPoligonos " & ex.Message)
        Finally
            ' The engine reference is released on every path, including the GoTo Final exits,
            ' which leave the Try through Finally.
            If lTramificador IsNot Nothing Then lTramificador = Nothing
        End Try
' The early failure exits land here with the result already set to Nothing.
Final:
    End Function

End Module
