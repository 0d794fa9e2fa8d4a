' Polygon operations built on the Tramificador engine. PoliCreate2 flattens each shape into a
' part-start array and parallel X/Y arrays, which are fed to a Tramifica instance and split with
' EjecutaTramificacion. The pieces are read back and rebuilt into shapes with ShapeCreate2.
' UnePoligonos merges a collection of polygons in two passes: the first collects the complementary
' polygon and any uncovered pieces, and the second keeps only the pieces that lie in an input.
' PoliOper runs union, intersection or difference and folds the result into one polygon, while
' InterseccionLineaPoligono clips a line against a polygon in the same way. Each read from the
' engine grows its buffers and retries once when it gets trBufferInsuficiente.
Imports VB = Microsoft.VisualBasic


Partial Public Module GeomShapeLib

    ''' <summary>
    ''' Returns the merged polygons as a collection. It returns Nothing when an engine step fails or
    ''' an exception is raised, and an empty collection when the engine finds no complementary
    ''' polygon. Both engine instances get the same precision, tolerances and offset, so coordinates
    ''' read from one can be fed to the other.
    ''' </summary>
    Public Function UnePoligonos(ByVal ColSujetos As Collection, Optional ByVal tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Collection
        Try
            ' Fewer than two subjects need no processing: an empty input gives an empty
            ' collection, and a single subject is returned as is inside a new collection.
            If ColSujetos.Count < 2 Then
                UnePoligonos = New Collection
                If ColSujetos.Count = 1 Then
                    UnePoligonos.Add(ColSujetos.Item(1))
                End If
                Exit Function
            End If

            Dim nTramificador As New Tramificador.Tramifica
            nTramificador.Precision = precision
            ' Collection indices are 1-based, so this is the first subject. Rounding the offset
            ' means a subject centred at (1234.6, 87.2) gives offsets 1235 and 87.
            nTramificador.XOffset = Math.Round(ColSujetos(1).Extent.center.X)
            nTramificador.YOffset = Math.Round(ColSujetos(1).Extent.center.Y)
            nTramificador.TolLineas = tolerancia
            nTramificador.TolPuntos = tolerancia
            nTramificador.TolRedondeo = 0.0
            nTramificador.PrimeraLineaRigida = 0 'Inactivo
            Dim numVert As Integer
            Dim nPartes As Integer
            ' nPartesInc holds part starts and Xs/Ys hold vertex coordinates. They start small and
            ' are only ever enlarged by the ReDim branches below, never shrunk.
            Dim nPartesInc(1) As Integer
            nPartesInc(0) = 0
            Dim Xs(100) As Double
            Dim Ys(100) As Double

            Dim Segmento As Polygon
            For Each Segmento In ColSujetos
                ' PoliCreate2 refills the shared arrays and counts for this subject. Every subject
                ' is added with object code 1 before the engine runs.
                PoliCreate2(Segmento, numVert, nPartes, nPartesInc, Xs, Ys)
                Dim resultado As Integer = nTramificador.AddPoliLinea(1, numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
            Next

            ' EjecutaTramificacion must run before ConstruyePoligonos, and both must succeed
            ' before any polygon can be read. Each failure shows a message box and returns
            ' Nothing.
            Dim lError As Integer = nTramificador.EjecutaTramificacion
            If lError <> Tramificador.RetornosTramificador.trOK Then
                System.Windows.Forms.MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If
            lError = nTramificador.ConstruyePoligonos(1)
            If lError <> Tramificador.RetornosTramificador.trOK Then
                System.Windows.Forms.MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If

            ' nSalida is a second engine that receives only the complementary polygon and the
            ' pieces not covered by any subject. It is processed separately afterwards.
            Dim nSalida As New Tramificador.Tramifica
            nSalida.Precision = precision
            nSalida.XOffset = Math.Round(ColSujetos(1).Extent.center.X)
            nSalida.YOffset = Math.Round(ColSujetos(1).Extent.center.Y)
            nSalida.TolLineas = tolerancia
            nSalida.TolPuntos = tolerancia
            nSalida.TolRedondeo = 0.0
            nSalida.PrimeraLineaRigida = 0 'inactivo
            ' In these engine calls the first count pairs with the part-start array and the second
            ' with the coordinate arrays. Each goes in as that buffer's upper bound, and the code
            ' reads it back as the size needed or filled, whatever the variable names say.
            numVert = UBound(nPartesInc, 0)
            nPartes = UBound(Xs, 0)
            lError = nTramificador.GetPoligonoComplementario(numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
            ' When the buffers are too small, they are reallocated one past the reported size and
            ' the call is retried once. For example, if a polygon needs 250 vertices and Xs is
            ' sized 0..100, the call comes back with 250 and Xs and Ys become 0..251. ReDim drops
            ' the old contents, which the retry refills.
            If lError = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                If numVert > UBound(nPartesInc, 0) Then ReDim nPartesInc(numVert + 1)
                If nPartes > UBound(Xs, 0) Then
                    ReDim Xs(nPartes + 1)
                    ReDim Ys(nPartes + 1)
                End If
                lError = nTramificador.GetPoligonoComplementario(numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
            End If
            If lError <> Tramificador.RetornosTramificador.trOK Then
                System.Windows.Forms.MessageBox.Show("Error: recuperando polígono")
                Return Nothing
            End If

            If nPartes = 0 Then 'No hay complementario. El polígono ya es completo 
                Return New Collection
            End If

            ' lError from this add controls the loop below: if the complementary polygon cannot be
            ' added, no pieces are examined.
            lError = nSalida.AddPoliLinea(1, numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
            Dim PoligonoComplementario As Polygon = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numVert, nPartes, nPartesInc, Xs, Ys)

            ' Reads every polygon built by the first pass; the loop ends when GetPoligono returns
            ' anything but trOK.
            While lError = Tramificador.RetornosTramificador.trOK

                numVert = UBound(nPartesInc, 0)
                nPartes = UBound(Xs, 0)
                lError = nTramificador.GetPoligono(numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
                If lError = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If numVert > UBound(nPartesInc, 0) Then ReDim nPartesInc(numVert + 1)
                    If nPartes > UBound(Xs, 0) Then
                        ReDim Xs(nPartes + 1)
                        ReDim Ys(nPartes + 1)
                    End If
                    lError = nTramificador.GetPoligono(numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
                End If

                If lError = Tramificador.RetornosTramificador.trOK Then
                    Dim xc As Double
                    Dim yc As Double
                    'Calculamos un punto interior del polígono
                    Call CentroideRapidoXY(numVert, nPartes, nPartesInc, Xs, Ys, xc, yc, tolerancia * 3)
                    ' The interior point is computed with three times the tolerance. A piece whose
                    ' returned x is exactly 0 is skipped and never reaches nSalida.
                    If xc <> 0 Then
                        Dim escribir As Boolean = False
                        'Busco alguno de los sujetos (o alguna de las islas) que lo contenga
                        For Each Segmento In ColSujetos
                            With Segmento.Extent
                                ' The cheap extent test comes first, then the point-in-polygon
                                ' test. Here PuntoEnPoligono results of -1 and 0 both count as
                                ' covered by that subject, and the first hit ends the search.
                                If .Left <= xc And .Right >= xc Then
                                    If .Bottom <= yc And .Top >= yc Then
                                        Dim partes As Integer = Segmento.Parts.NumPartes
                                        Dim numVertices As Integer = Segmento.Parts.NumPuntos
                                        Dim Pti As Integer() = Segmento.Parts.Partes
                                        Dim PXi As Double() = Segmento.Parts.X
                                        Dim PYi As Double() = Segmento.Parts.Y

                                        Dim Inside1 As Integer = PuntoEnPoligono(partes, numVertices, Pti, PXi, PYi, xc, yc, tolerancia)
                                        If Inside1 = -1 Then
                                            escribir = True
                                            Exit For
                                        ElseIf Inside1 = 0 Then
                                            escribir = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            End With
                        Next

                        ' Only pieces whose point falls in no subject are passed to nSalida.
                        If Not escribir Then
                            Call nSalida.AddPoliLinea(1, numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
                        End If
                    End If
                End If
            End While

            ' The result collection is created before nSalida is processed. nSalida goes through
            ' the same two steps as the first engine, in the same order.
            UnePoligonos = New Collection
            lError = nSalida.EjecutaTramificacion
            If lError <> Tramificador.RetornosTramificador.trOK Then
                System.Windows.Forms.MessageBox.Show("ERROR de programa al tramificar. No se puede arreglar polígono")
                ' This failure returns Nothing, not the empty collection just created.
                Return Nothing
            End If
            lError = nSalida.ConstruyePoligonos(1)
            If lError <> Tramificador.RetornosTramificador.trOK Then
                System.Windows.Forms.MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If
            Dim PoligoValido As Polygon
            Dim nPoligonos As Integer = 0
            ' lError is trOK after ConstruyePoligonos, so this loop runs until GetPoligono reports
            ' anything else. nPoligonos counts every polygon read, whether it is kept or not.
            While lError = Tramificador.RetornosTramificador.trOK
                numVert = UBound(nPartesInc, 0)
                nPartes = UBound(Xs, 0)
                lError = nSalida.GetPoligono(numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
                If lError = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If numVert > UBound(nPartesInc, 0) Then ReDim nPartesInc(numVert + 1)
                    If nPartes > UBound(Xs, 0) Then
                        ReDim Xs(nPartes + 1)
                        ReDim Ys(nPartes + 1)
                    End If
                    lError = nSalida.GetPoligono(numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
                End If

                If lError = Tramificador.RetornosTramificador.trOK Then
                    nPoligonos = nPoligonos + 1
                    Dim xc As Double
                    Dim yc As Double
                    'Calculamos un punto interior del polígono
                    Call CentroideRapidoXY(numVert, nPartes, nPartesInc, Xs, Ys, xc, yc, tolerancia * 3)

                    Dim Centro As New Point
                    Centro.X = xc
                    Centro.Y = yc
                    Dim escribir As Boolean = False
                    ' numBailes counts the subjects that return 0 for the point while the piece is
                    ' wide enough. When no subject returns -1, the parity of this count decides
                    ' whether the piece is kept.
                    Dim numBailes = 0
                    Dim Sujeto As Object
                    'Busco alguno de los sujetos (o alguna de las islas) que lo contenga
                    For Each Sujeto In ColSujetos
                        If Sujeto.Extent.left <= xc And xc <= Sujeto.extent.right Then
                            If Sujeto.extent.bottom <= yc And yc <= Sujeto.extent.top Then
                                Dim partes As Integer = Sujeto.Parts.NumPartes
                                Dim numVertices As Integer = Sujeto.Parts.NumPuntos
                                Dim Pti As Integer() = Sujeto.Parts.Partes
                                Dim PXi As Double() = Sujeto.Parts.X
                                Dim PYi As Double() = Sujeto.Parts.Y

                                ' Half the tolerance is used here, which is stricter than in the
                                ' first pass. A result of -1 keeps the piece at once.
                                Dim Inside1 As Integer = PuntoEnPoligono(partes, numVertices, Pti, PXi, PYi, xc, yc, tolerancia / 2)
                                If Inside1 = -1 Then
                                    escribir = True
                                    Exit For
                                ElseIf Inside1 = 0 Then
                                    Dim poligonoQueda As Polygon = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numVert, nPartes, nPartesInc, Xs, Ys)
                                    ' Four times area over perimeter measures width: a 1 by 1
                                    ' square gives 1, while a 10 by 0.005 strip gives
                                    ' 4*0.05/20.01, about 0.01. That is below the default
                                    ' threshold of 0.0099*1.5 = 0.01485, so such a sliver adds no
                                    ' count. The value depends only on the piece, so it is the
                                    ' same for every subject tested.
                                    Dim AnchuraTramo As Double = (poligonoQueda.Area * 4) / poligonoQueda.Perimeter
                                    If AnchuraTramo > (tolerancia * 1.5) Then
                                        numBailes += 1
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If Not escribir And numBailes > 0 Then
                        ' An even count keeps the piece. An odd count repeats the check with a
                        ' second point taken from GeomLib.polyCentroid.
                        If numBailes Mod 2 = 0 Then
                            'hay un número par de bailes, está dentro
                            escribir = True
                        Else
                            'Hay un número impar de bailes y no pertenece a ningún sujeto (es el único polígono que debe notenecer)
                            'Para comprobarlo recalculamos el punto central del polígono
                            Dim poligono As Polygon = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numVert, nPartes, nPartesInc, Xs, Ys)
                            Centro = GeomLib.polyCentroid(poligono)
                            xc = Centro.X
                            yc = Centro.Y
                            ' The count restarts from zero for the recheck.
                            numBailes = 0
                            ' The centroid is first tested against the piece itself with the full
                            ' tolerance. The subjects are consulted again only if this returns -1;
                            ' otherwise numBailes stays 0 and the piece is not kept.
                            Dim punto As Integer = PuntoEnPoligono(numVert, nPartes, nPartesInc, Xs, Ys, Centro.X, Centro.Y, tolerancia) 'Más estricto, por si el punto central está muy cerca
                            If punto = -1 Then
                                For Each Sujeto In ColSujetos
                                    If Sujeto.Extent.left <= xc And xc <= Sujeto.extent.right Then
                                        If Sujeto.extent.bottom <= yc And yc <= Sujeto.extent.top Then
                                            Dim partes As Integer = Sujeto.Parts.NumPartes
                                            Dim numVertices As Integer = Sujeto.Parts.NumPuntos
                                            Dim Pti As Integer() = Sujeto.Parts.Partes
                                            Dim PXi As Double() = Sujeto.Parts.X
                                            Dim PYi As Double() = Sujeto.Parts.Y

                                            ' Same test as in the first check, now applied to the
                                            ' centroid.
                                            Dim Inside1 As Integer = PuntoEnPoligono(partes, numVertices, Pti, PXi, PYi, xc, yc, tolerancia / 2)
                                            If Inside1 = -1 Then
                                                escribir = True
                                                Exit For
                                            ElseIf Inside1 = 0 Then
                                                Dim AnchuraTramo As Double = (poligono.Area * 4) / poligono.Perimeter
                                                If AnchuraTramo > (tolerancia * 1.5) Then
                                                    numBailes += 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            ' A second odd count raises an exception, which the Catch below turns
                            ' into a Nothing result with a ShowInfo message.
                            If Not escribir And numBailes > 0 Then
                                If numBailes Mod 2 = 0 Then
                                    'hay un número par de bailes, está dentro
                                    escribir = True
                                Else
                                    Throw New Exception("ERROR de programa: detectado error topológico al unir polígonos.")
                                End If
                            End If
                        End If
                    End If
                    ' Kept pieces are rebuilt as Polygon shapes from the current buffers.
                    If escribir Then
                        Dim Poligono As Polygon = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numVert, nPartes, nPartesInc, Xs, Ys)
                        UnePoligonos.Add(Poligono)
                    Else
                        ' PoligoValido is stored only when the rejected piece is the first polygon
                        ' read.
                        If nPoligonos = 1 Then
                            PoligoValido = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numVert, nPartes, nPartesInc, Xs, Ys)
                        End If
                    End If
                End If
            End While
            ' If this pass produced exactly one polygon and it was rejected, it is returned
            ' anyway, so a lone result is never dropped.
            If nPoligonos = 1 Then
                If UnePoligonos.Count = 0 Then	'Sólo hay uno, pero no lo ha marcado por alguna razón
                    UnePoligonos.Add(PoligoValido)
                End If
            End If
        Catch ex As Exception
            ' Any exception, including the topological error raised above, makes the function
            ' return Nothing.
            UnePoligonos = Nothing
            ShowInfo("UnePoligonos " + ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Runs union (1), intersection (2) or difference (3) with the given tolerance, passing
    ''' precision 0.00005 where the callee takes one; any other code returns Nothing. The resulting
    ''' collection is folded into one polygon. Nothing stays Nothing, and an empty collection gives
    ''' a new empty Polygon. Otherwise the first polygon becomes the result and the parts of the
    ''' rest are appended to it.
    ''' </summary>
    Public Function PoliOper(ByVal Operacion As Integer, ByVal tolerancia As Double, ByVal Shape1 As Polygon, ByVal Shape2 As Polygon) As Polygon
        ' Runtime errors jump to ErrHandler, which returns Nothing and reports through ShowInfo.
        On Error GoTo ErrHandler
        Dim ColSalida As Collection
        Select Case Operacion

            Case 1 'Une

                Dim ColSujetos As New Collection
                ColSujetos.Add(Shape1)
                ColSujetos.Add(Shape2)
                ColSalida = UnePoligonos(ColSujetos, tolerancia, 0.00005)
            Case 2 'Interseccion
                ColSalida = InterseccionPoligonos(Shape1, Shape2, tolerancia, 0.00005)
            Case 3 'Diferencia
                ColSalida = DiferenciaPoligonos(Shape1, Shape2, tolerancia)

            Case Else
                Return Nothing

        End Select
        If ColSalida Is Nothing Then Return Nothing
        If ColSalida.Count = 0 Then Return New Polygon
        PoliOper = ColSalida(1)
        If ColSalida.Count > 1 Then
            Dim Segmento As Polygon
            Dim Parte As Points
            For k = 2 To ColSalida.Count
                Segmento = ColSalida(k)
                For Each Parte In Segmento.Parts

                    ' An appended part whose first and last points are more than 1e-6 apart is
                    ' closed by adding its first point again. The parts of the first polygon are
                    ' used unchanged.
                    If Parte.Item(0).DistanceTo(Parte.Item(Parte.Count - 1)) > 0.000001 Then
                        Parte.Add(Parte.Item(0))
                    End If
                    Call PoliOper.Parts.Add(Parte)
                Next
            Next
        End If
        ' Exit Function keeps the normal path from falling into ErrHandler.
        Exit Function
ErrHandler:
        PoliOper = Nothing
        ShowInfo("PoliOper")
    End Function

    ''' <summary>
    ''' Flattens both shapes into separate sets of buffers with PoliCreate2 and passes them to the
    ''' array-based ShapeHayCorte overload. Any exception gives False and a ShowInfo message.
    ''' </summary>
    Public Function ShapeHayCorte(ByVal Shape1 As Object, ByVal Shape2 As Object, ByVal Tolerancia As Double, ByVal Precision As Double) As Boolean
        Try
            Dim nPartes As Integer
            Dim nVertices As Integer
            Dim sPartes(5) As Integer
            Dim PX(100) As Double
            Dim PY(100) As Double

            Dim nPartes2 As Integer
            Dim nVertices2 As Integer
            Dim sPartes2(5) As Integer
            Dim X2(100) As Double
            Dim Y2(100) As Double

            Call PoliCreate2(Shape1, nVertices, nPartes, sPartes, PX, PY)
            Call PoliCreate2(Shape2, nVertices2, nPartes2, sPartes2, X2, Y2)
            Return ShapeHayCorte(nVertices, nPartes, sPartes, PX, PY, nVertices2, nPartes2, sPartes2, X2, Y2, Tolerancia, Precision)
        Catch ex As Exception
            ShapeHayCorte = False
            ShowInfo("geomShapeLib.ShapeHayCorte " + ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Approximates a circle with NumVertices points on it plus a closing point, going clockwise
    ''' from angle 0. With center (0,0), radius 1 and NumVertices 4, the points are (1,0), (0,-1),
    ''' (-1,0), (0,1), (1,0). With NumVertices 0 or 1 the loop does not run, and the single part is
    ''' just the start point twice.
    ''' </summary>
    Public Function CircleAsPolygon(ByVal Centro As Point, ByVal Radio As Double, Optional ByVal NumVertices As Integer = 24) As Polygon
        Dim Vertice As Point
        Dim Partes As New Points
        Vertice = New Point
        Vertice.X = Centro.X + Radio
        Vertice.Y = Centro.Y
        Call Partes.Add(Vertice)
        For K As Integer = NumVertices - 1 To 1 Step -1 'El último punto (k=0) será el primero
            ' 6.283185308 is 2π, so K/NumVertices is the fraction of a full turn. Because K steps
            ' downward, the angles decrease.
            Dim angulo As Double = 6.283185308 * K / NumVertices
            Vertice = New Point
            Vertice.X = Centro.X + Radio * Math.Cos(angulo)
            Vertice.Y = Centro.Y + Radio * Math.Sin(angulo)
            Call Partes.Add(Vertice)
        Next K
        ' Cerramos poligono
        Vertice = New Point
        Vertice.X = Centro.X + Radio
        Vertice.Y = Centro.Y
        Call Partes.Add(Vertice)
        CircleAsPolygon = New Polygon
        Call CircleAsPolygon.Parts.Add(Partes)
    End Function

    ''' <summary>
    ''' Copies a polygon part by part, making new Point objects with the same coordinates, so the
    ''' copy's points are separate objects from the source's. Any error returns Nothing.
    ''' </summary>
    Public Function PoliCopy(ByVal nShape As Polygon) As Polygon
        Dim Parte As Points
        Dim nParte As Points
        Dim Punto As Point
        Dim nPunto As Point

        On Error GoTo ErrHandler
        PoliCopy = New Polygon
        For Each Parte In nShape.Parts
            nParte = New Points

            For Each Punto In Parte

                nPunto = New Point
                nPunto.X = Punto.X
                nPunto.Y = Punto.Y
                nParte.Add(nPunto)
                nPunto = Nothing
            Next
            ' The first point is appended again only when the part is not already closed, so a
            ' closed part keeps a single closing point.
            If Parte.Item(0).X <> Parte.Item(Parte.Count - 1).X Or Parte.Item(0).Y <> Parte.Item(Parte.Count - 1).Y Then
                nPunto = New Point
                nPunto.X = Parte.Item(0).X
                nPunto.Y = Parte.Item(0).Y
                nParte.Add(nPunto)
                nPunto = Nothing
            End If

            PoliCopy.Parts.Add(nParte)
            nParte = Nothing
        Next

        Exit Function
ErrHandler:
        ShowInfo("ShapeLib.PoliCopy")
        PoliCopy = Nothing
    End Function

    ''' <summary>
    ''' Cuts a line against a polygon and returns the line pieces that lie inside it, plus the
    ''' pieces reported with code 3 when IncluirBorde is set. An engine failure or an exception
    ''' returns Nothing. The polygon is added with object code 2 and the line with code 1, and
    ''' GetTramo reports back the code each piece carries.
    ''' </summary>
    Public Function InterseccionLineaPoligono(ByVal Linea As Line, ByVal Poligono As Polygon, ByVal IncluirBorde As Boolean, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Collection
        Try
            Dim nTramificador As New Tramificador.Tramifica
            nTramificador.Precision = precision
            nTramificador.XOffset = Math.Round(Linea.Extent.center.X)
            nTramificador.YOffset = Math.Round(Linea.Extent.center.Y)
            ' The polygon is added while these fixed tolerances are set. The caller's Tolerancia
            ' and PrimeraLineaRigida = 1 are set only afterwards, before the line is added; the
            ' optional precision applies from the start.
            nTramificador.TolLineas = 0.009
            nTramificador.TolPuntos = 0.0099
            nTramificador.TolRedondeo = 0.0
            Dim numVert As Integer
            Dim nPartes As Integer
            Dim nPartesInc(1) As Integer
            nPartesInc(0) = 0
            Dim Xs(100) As Double
            Dim Ys(100) As Double

            Call PoliCreate2(Poligono, numVert, nPartes, nPartesInc, Xs, Ys)
            Dim resultado As Integer = nTramificador.AddPoliLinea(2, numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
            nTramificador.TolLineas = Tolerancia
            nTramificador.TolPuntos = Tolerancia
            nTramificador.PrimeraLineaRigida = 1
            ' PoliCreate2 reuses the same buffers and overwrites the polygon data, which has
            ' already been passed to the engine.
            Call PoliCreate2(Linea, numVert, nPartes, nPartesInc, Xs, Ys)
            resultado = nTramificador.AddPoliLinea(1, numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))


            resultado = nTramificador.EjecutaTramificacion
            If resultado <> Tramificador.RetornosTramificador.trOK Then
                System.Windows.Forms.MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If
            InterseccionLineaPoligono = New Collection
            Dim codObjeto As Integer

            ' Reads pieces until GetTramo stops returning trOK, with codObjeto set by each call.
            ' Unlike UnePoligonos, there is no ConstruyePoligonos step here.
            While resultado = Tramificador.RetornosTramificador.trOK

                numVert = UBound(nPartesInc, 0)
                nPartes = UBound(Xs, 0)
                resultado = nTramificador.GetTramo(codObjeto, numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
                If resultado = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If numVert > UBound(nPartesInc, 0) Then ReDim nPartesInc(numVert + 1)
                    If nPartes > UBound(Xs, 0) Then
                        ReDim Xs(nPartes + 1)
                        ReDim Ys(nPartes + 1)
                    End If
                    resultado = nTramificador.GetTramo(codObjeto, numVert, nPartes, nPartesInc(0), Xs(0), Ys(0))
                End If
                If resultado = Tramificador.RetornosTramificador.trOK Then 'Hay acciones pendientes

                    If codObjeto = 1 Or (IncluirBorde And codObjeto = 3) Then
                        Dim Escribir As Boolean
                        ' Code 3 pieces skip the point test.
                        If codObjeto = 3 Then
                            Escribir = True
                        Else
                            ' A piece with fewer than two vertices is dropped. Otherwise one test
                            ' point is taken: for two vertices it is their midpoint, so
                            ' (0,0)-(4,2) gives (2,1); for more, it is the second vertex, which is
                            ' not an endpoint. The piece is kept if Poligono.IsPointIn accepts
                            ' that point.
                            If nPartes < 2 Then
                                Escribir = False
                            Else
                                Dim nPunto As New Point
                                If nPartes = 2 Then
                                    nPunto.X = (Xs(0) + Xs(1)) * 0.5
                                    nPunto.Y = (Ys(0) + Ys(1)) * 0.5
                                Else
                                    nPunto.X = Xs(1)
                                    nPunto.Y = Ys(1)
                                End If
                                Escribir = Poligono.IsPointIn(nPunto)
                            End If
                        End If
                        If Escribir Then
                            Dim Linea1 As Line
                            ' ShapeCreate2 rebuilds the piece as a Line from the current buffers.
                            Linea1 = ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, numVert, nPartes, nPartesInc, Xs, Ys)
                            InterseccionLineaPoligono.Add(Linea1)
                        End If
                    End If
                End If
            End While
        Catch ex As Exception
            InterseccionLineaPoligono = Nothing
            ShowInfo("InterseccionLineaPoligono " + ex.Message)
            Exit Function
        End Try
    End Function


End Module
