' Merges a collection of polygons into their union and offers helpers that build, copy and combine
' polygon shapes. UnePoligonos feeds every subject into a Tramifica engine, takes back the faces
' it builds, and keeps the faces not covered by any subject in a second engine. It then rebuilds
' the faces from that second engine and keeps only those that a point-in-polygon test places
' inside the subjects. PoliOper routes union, intersection and difference to their functions and
' folds a multi-polygon result into one polygon. ShapeHayCorte, CircleAsPolygon and PoliCopy
' convert shapes to arrays or build new Polygon objects.
Imports CatObjects
Imports System.Math

Partial Public Module GeomShapeLib


    ''' <summary>
    ''' Returns Nothing and reports through MessageBox or ShowInfo when the engine fails, a step
    ''' returns other than 1, or the topological check throws. The default tolerance feeds both
    ''' engine tolerances and the point tests, and precision goes to the engines.
    ''' </summary>
    Public Function UnePoligonos(ByVal ColSujetos As Collection, Optional ByVal tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Collection


        Try


            ' With zero or one subject no engine is built: an empty collection, or one holding the
            ' single subject itself (not a copy), is returned.
            If ColSujetos.Count < 2 Then
                UnePoligonos = New Collection
                If ColSujetos.Count = 1 Then
                    UnePoligonos.Add(ColSujetos.Item(1))
                End If
                Exit Function
            End If

            Dim Tramificador As New Tramificador.Tramifica
            Tramificador.Precision = precision
            ' The offsets are the first subject's extent centre rounded to one decimal, so both
            ' engines share the same origin; the second engine repeats these settings so its
            ' coordinates line up with the first.
            Tramificador.XOffset = Round(ColSujetos.Item(1).Extent.center.X, 1)
            Tramificador.YOffset = Round(ColSujetos.Item(1).Extent.center.Y, 1)

            Tramificador.TolLineas = tolerancia
            Tramificador.TolPuntos = tolerancia
            Tramificador.TolRedondeo = 0
            Tramificador.PrimeraLineaRigida = 0

            Dim numero_puntos As Integer
            Dim numero_partes As Integer
            Dim Counter As Integer
            Dim Counter2 As Integer
            Dim Partes(0 To 1) As Integer
            Partes(0) = 0
            Dim X(0 To 100) As Double
            Dim Y(0 To 100) As Double
            Dim PoligonoOriginal As Polygon
            Dim RetVal As Integer


            For Each Poligono As Polygon In ColSujetos


                PoligonoOriginal = Poligono
                ' PoliCreate2 fills the shared Partes, X and Y buffers and their counts for each
                ' subject in turn, and each is added to the first engine as a polyline with flag
                ' 1.
                PoliCreate2(PoligonoOriginal, numero_partes, numero_puntos, Partes, X, Y)

                RetVal = Tramificador.AddPoliLinea(1, numero_partes, numero_puntos, Partes(0), X(0), Y(0))


            Next


            ' Splitting all added lines must finish before ConstruyePoligonos, and both must
            ' return 1 before any polygon can be read back.
            RetVal = Tramificador.EjecutaTramificacion()
            If RetVal <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If


            RetVal = Tramificador.ConstruyePoligonos(1)
            If RetVal <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If

            Dim TramificadorDiferencia As New Tramificador.Tramifica
            TramificadorDiferencia.Precision = precision
            TramificadorDiferencia.XOffset = Round(ColSujetos.Item(1).Extent.center.X, 1)
            TramificadorDiferencia.YOffset = Round(ColSujetos.Item(1).Extent.center.Y, 1)
            TramificadorDiferencia.TolLineas = tolerancia
            TramificadorDiferencia.TolPuntos = tolerancia
            TramificadorDiferencia.TolRedondeo = 0
            TramificadorDiferencia.PrimeraLineaRigida = 0

            'Tramificamos lineas y devolvemos el polígono creado con ellas

            numero_partes = UBound(Partes, 0)
            ' Counts go in as the buffer capacities (UBound, so 1 part slot and 100 points at
            ' first); a -3000 reply means the buffers were too small, and the counts then hold the
            ' sizes needed, so the arrays are regrown to those plus one and the call is repeated
            ' once.
            numero_puntos = UBound(X, 0)
            RetVal = Tramificador.GetPoligonoComplementario(numero_partes, numero_puntos, Partes(0), X(0), Y(0))
            If RetVal = -3000 Then
                'redimensionaos y volvemos a intentar recuperar

                If numero_partes > UBound(Partes, 0) Then ReDim Partes(0 To numero_partes + 1)
                If numero_puntos > UBound(X, 0) Then
                    ReDim X(0 To numero_puntos + 1)
                    ReDim Y(0 To numero_puntos + 1)
                End If

                RetVal = Tramificador.GetPoligonoComplementario(numero_partes, numero_puntos, Partes(0), X(0), Y(0))

            End If


            If RetVal <> 1 Then
                MessageBox.Show("Error: recuperando polígono")
                Return Nothing
            End If

            ' A complementary polygon with no points leaves nothing to rebuild, so an empty
            ' collection is returned.
            If numero_puntos = 0 Then
                UnePoligonos = New Collection
                Exit Function
            End If


            ' The complementary polygon seeds the second engine; its return value also starts the
            ' face loop below, which runs only while the last call returned 1.
            RetVal = TramificadorDiferencia.AddPoliLinea(1, numero_partes, numero_puntos, Partes(0), X(0), Y(0))

            Dim PoliRestoIni As Polygon
            PoliRestoIni = ShapeCreate2(23, numero_partes, numero_puntos, Partes, X, Y)


            'Nuevo: ahora hay que componer el resto  Descartando los que han sido Absorvidos
            Dim Centrox As Double
            Dim CentroY As Double
            Dim Cond As Boolean
            Dim ShapeLast As Polygon

            'Hay que ver si el algún polígono absorbido por el nuevo


            While RetVal = 1


                numero_partes = UBound(Partes, 0)
                numero_puntos = UBound(X, 0)
                ' Each GetPoligono call hands back the next face built by the first engine, with
                ' the same -3000 regrow-and-retry rule as above.
                RetVal = Tramificador.GetPoligono(numero_partes, numero_puntos, Partes(0), X(0), Y(0))

                If RetVal = -3000 Then
                    'redimensionaos y volvemos a intentar recuperar

                    If numero_partes > UBound(Partes, 0) Then ReDim Partes(0 To numero_partes + 1)
                    If numero_puntos > UBound(X, 0) Then
                        ReDim X(0 To numero_puntos + 1)
                        ReDim Y(0 To numero_puntos + 1)
                    End If

                    RetVal = Tramificador.GetPoligono(numero_partes, numero_puntos, Partes(0), X(0), Y(0))

                End If


                If RetVal = 1 Then

                    ' The quick centroid uses three times the tolerance; a face whose centroid X
                    ' comes back as exactly 0 is skipped.
                    CentroideRapidoXY(numero_partes, numero_puntos, Partes, X, Y, Centrox, CentroY, tolerancia * 3)
                    If Centrox <> 0 Then
                        Cond = False


                        For Each Poligono As Polygon In ColSujetos

                            Dim MiExtensionI As Rectangle
                            MiExtensionI = Poligono.Extent
                            ' Only subjects whose extent contains the centroid get the full
                            ' PuntoEnPoligono test, which is the costly step.
                            If MiExtensionI.Left <= Centrox And MiExtensionI.Right >= Centrox Then


                                If MiExtensionI.Bottom <= CentroY And MiExtensionI.Top >= CentroY Then


                                    Dim NumPartesI As Integer
                                    NumPartesI = Poligono.Parts.NumPartes

                                    Dim NumPuntosI As Integer
                                    NumPuntosI = Poligono.Parts.NumPuntos
                                    Dim PartesI() As Integer
                                    PartesI = Poligono.Parts.Partes
                                    Dim XI() As Double
                                    XI = Poligono.Parts.X
                                    Dim YI() As Double
                                    YI = Poligono.Parts.Y

                                    Dim hay_punto As Integer
                                    hay_punto = PuntoEnPoligono(NumPartesI, NumPuntosI, PartesI, XI, YI, Centrox, CentroY, tolerancia)

                                    ' A result of -1 or 0 from any subject marks the face as
                                    ' covered; only faces that no subject covers are added to the
                                    ' second engine.
                                    If hay_punto = -1 Then
                                        Cond = True
                                        Exit For
                                    ElseIf hay_punto = 0 Then
                                        Cond = True
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        If Cond = False Then

                            TramificadorDiferencia.AddPoliLinea(1, numero_partes, numero_puntos, Partes(0), X(0), Y(0))

                        End If

                    End If


                End If


            End While

            Dim colFinal As New Collection


            ' A failure here returns Nothing, like the other engine failures.
            RetVal = TramificadorDiferencia.EjecutaTramificacion()
            If RetVal <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede arreglar polígono")
                Return Nothing
            End If

            ' The second engine now holds the complementary polygon plus every uncovered face; its
            ' faces are read back with the same regrow-and-retry rule.
            RetVal = TramificadorDiferencia.ConstruyePoligonos(1)
            If RetVal <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If

            Dim Contador As Integer
            Contador = 0

            While RetVal = 1
                numero_partes = UBound(Partes, 0)
                numero_puntos = UBound(X, 0)
                RetVal = TramificadorDiferencia.GetPoligono(numero_partes, numero_puntos, Partes(0), X(0), Y(0))

                If RetVal = -3000 Then
                    'redimensionaos y volvemos a intentar recuperar

                    If numero_partes > UBound(Partes, 0) Then ReDim Partes(0 To numero_partes + 1)
                    If numero_puntos > UBound(X, 0) Then
                        ReDim X(0 To numero_puntos + 1)
                        ReDim Y(0 To numero_puntos + 1)
                    End If

                    RetVal = TramificadorDiferencia.GetPoligono(numero_partes, numero_puntos, Partes(0), X(0), Y(0))

                End If

                If RetVal = 1 Then
                    ' Contador counts the faces read; it decides below whether the first face is
                    ' kept as a fallback.
                    Contador += 1
                    CentroideRapidoXY(numero_partes, numero_puntos, Partes, X, Y, Centrox, CentroY, tolerancia * 3)

                    Dim PuntoI As New Point

                    PuntoI.X = Centrox
                    PuntoI.Y = CentroY

                    Cond = False

                    'Contamos los polígonos que contienen al punto Sin Estar todos

                    Dim NumIntersecciones As Integer
                    NumIntersecciones = 0

                    ' A -1 from a subject keeps the face at once; a 0 is counted only when the
                    ' face is wider than 1.5 times the tolerance.
                    For Each Poligono As Object In ColSujetos


                        If Poligono.Extent.left <= Centrox And Centrox <= Poligono.extent.right Then
                            If Poligono.extent.bottom <= CentroY And CentroY <= Poligono.extent.top Then


                                Dim NumPartesI As Integer
                                NumPartesI = Poligono.Parts.NumPartes

                                Dim NumPuntosI As Integer
                                NumPuntosI = Poligono.Parts.NumPuntos
                                Dim PartesI() As Integer
                                PartesI = Poligono.Parts.Partes
                                Dim XI() As Double
                                XI = Poligono.Parts.X
                                Dim YI() As Double
                                YI = Poligono.Parts.Y

                                Dim hay_punto As Integer
                                hay_punto = PuntoEnPoligono(NumPartesI, NumPuntosI, PartesI, XI, YI, Centrox, CentroY, tolerancia / 2)

                                If hay_punto = -1 Then
                                    Cond = True
                                    Exit For
                                ElseIf hay_punto = 0 Then
                                    Dim PoliMargen As Polygon
                                    PoliMargen = ShapeCreate2(23, numero_partes, numero_puntos, Partes, X, Y)
                                    Dim Area As Double
                                    ' 4 * Area / Perimeter gives a rough width: for a square of
                                    ' side s it is 4s²/4s = s. A 0.02 square with tolerance 0.0099
                                    ' gives 0.02 > 0.01485 and is counted; a thin sliver is not.
                                    Area = 4 * PoliMargen.Area / PoliMargen.Perimeter
                                    If Area > tolerancia * 1.5 Then
                                        NumIntersecciones += 1
                                    End If

                                End If
                            End If
                        End If

                    Next


                    If Cond = False And NumIntersecciones > 0 Then
                        'Para considerar el caso en que el punto está dentramente del polígono y otro de sus vértices toca dicho centroide
                        'sin entrar ni salir.
                        ' IMPORTANTE ESTO. SUELE TENERSE QUE CUMPLIR
                        If NumIntersecciones Mod 2 = 0 Then
                            Cond = True

                        Else


                            'Cambiamos centroide:
                            Dim Poligono As Polygon
                            Poligono = ShapeCreate2(23, numero_partes, numero_puntos, Partes, X, Y)

                            ' polyCentroid supplies the new test point, which must fall inside the
                            ' face itself (-1) before the subjects are counted again; otherwise
                            ' the count stays 0 and the face is not kept.
                            PuntoI = polyCentroid(Poligono)

                            Centrox = PuntoI.X
                            CentroY = PuntoI.Y
                            NumIntersecciones = 0


                            Dim hay_punto As Integer
                            hay_punto = PuntoEnPoligono(numero_partes, numero_puntos, Partes, X, Y, PuntoI.X, PuntoI.Y, tolerancia)
                            If hay_punto = -1 Then


                                For Each PoligonoSujeto As Object In ColSujetos

                                    If PoligonoSujeto.Extent.left <= Centrox And Centrox <= PoligonoSujeto.extent.right Then
                                        If PoligonoSujeto.extent.bottom <= CentroY And CentroY <= PoligonoSujeto.extent.top Then

                                            Dim NumPartesI As Integer
                                            NumPartesI = PoligonoSujeto.Parts.NumPartes

                                            Dim NumPuntosI As Integer
                                            NumPuntosI = PoligonoSujeto.Parts.NumPuntos
                                            Dim PartesI() As Integer
                                            PartesI = PoligonoSujeto.Parts.Partes
                                            Dim XI() As Double
                                            XI = PoligonoSujeto.Parts.X
                                            Dim YI() As Double
                                            YI = PoligonoSujeto.Parts.Y


                                            hay_punto = PuntoEnPoligono(NumPartesI, NumPuntosI, PartesI, XI, YI, Centrox, CentroY, tolerancia / 2)


                                            If hay_punto = -1 Then
                                                Cond = True
                                                Exit For
                                            ElseIf hay_punto = 0 Then
                                                Dim Area As Double
                                                Area = 4 * Poligono.Area / Poligono.Perimeter
                                                If Area > tolerancia * 1.5 Then
                                                    NumIntersecciones += 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            If Cond = False And NumIntersecciones > 0 Then
                                If NumIntersecciones Mod 2 = 0 Then
                                    Cond = True

                                Else
                                    ' A second odd count raises this exception, which the Catch
                                    ' turns into a Nothing result and a ShowInfo message.
                                    Throw New Exception("ERROR de programa: detectado error topológico al unir polígonos.")

                                End If
                            End If

                        End If
                    End If

                    ' Kept faces are rebuilt as shapes of type 23 and collected; an unkept first
                    ' face is saved in ShapeLast.
                    If Cond = True Then
                        Dim PoliI As Polygon
                        PoliI = ShapeCreate2(23, numero_partes, numero_puntos, Partes, X, Y)
                        colFinal.Add(PoliI)

                    ElseIf Contador = 1 Then
                        ShapeLast = ShapeCreate2(23, numero_partes, numero_puntos, Partes, X, Y)
                    End If


                End If
            End While


            ' When the engine built only one face and it was not kept, that face is returned
            ' alone, so a single-face result is never empty.
            If Contador = 1 Then
                If colFinal.Count = 0 Then

                    colFinal.Add(ShapeLast)
                End If
            End If

            Return colFinal


        Catch ex As Exception
            UnePoligonos = Nothing
            ShowInfo("UnePoligonos " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Operacion 1 is union, 2 intersection and 3 difference; any other value returns Nothing.
    ''' Errors return Nothing and call ShowInfo.
    ''' </summary>
    Public Function PoliOper(ByVal Operacion As Integer, ByVal tolerancia As Double, ByVal Shape1 As Polygon, ByVal Shape2 As Polygon) As Polygon
        On Error GoTo Err_Handler


        Dim Resultado As Collection

        Select Case Operacion
            Case 1
                'UNION
                Dim coleccion As New Collection

                coleccion.Add(Shape1)
                coleccion.Add(Shape2)

                ' The union call passes no precision, so UnePoligonos uses its default of 0.00005.
                Resultado = UnePoligonos(coleccion, tolerancia)


            Case 2
                'INTERSECCION
                Resultado = InterseccionPoligonos(Shape1, Shape2, tolerancia, 0.00005)

            Case 3
                'DIFERENCIA

                Resultado = DiferenciaPoligonos(Shape1, Shape2, tolerancia)

            Case Else

                Return Nothing

        End Select

        ' A Nothing or empty result gives a new empty Polygon rather than Nothing.
        If Resultado Is Nothing OrElse Resultado.Count = 0 Then Return New Polygon

        ' The first result polygon is the return value; every part of the later polygons is
        ' appended to it, so a multi-polygon result comes back as one multi-part polygon.
        PoliOper = Resultado.Item(1)

        If Resultado.Count > 1 Then


            Dim i As Integer
            Dim MiPoliAux As Polygon
            For i = 2 To Resultado.Count

                MiPoliAux = Resultado.Item(i)
                Dim miPart As Points
                For Each miPart In MiPoliAux.Parts

                    ' A part whose last point lies more than 0.000001 from its first gets its
                    ' first point appended, closing the ring. This changes the part taken from the
                    ' result collection.
                    If miPart.Item(0).DistanceTo(miPart.Item(miPart.Count - 1)) > 0.000001 Then miPart.Add(miPart(0))

                    PoliOper.parts.add(miPart)

                Next

            Next i
        End If

        Exit Function
Err_Handler:
        PoliOper = Nothing
        ShowInfo("PoliOper")

    End Function


    Public Function ShapeHayCorte(ByVal Shape1 As Object, ByVal Shape2 As Object, ByVal Tolerancia As Double, ByVal Precision As Double) As Boolean

        Try


            Dim nPartes1 As Integer
            Dim nPuntos1 As Integer
            Dim Partes1(0 To 5) As Integer
            Dim X1(0 To 100) As Double
            Dim Y1(0 To 100) As Double

            Dim nPartes2 As Integer
            Dim nPuntos2 As Integer
            Dim Partes2(0 To 5) As Integer
            Dim X2(0 To 100) As Double
            Dim Y2(0 To 100) As Double


            ' Both shapes go through PoliCreate2 into their own part and point arrays, and the
            ' array overload of ShapeHayCorte decides whether they cut.
            PoliCreate2(Shape1, nPartes1, nPuntos1, Partes1, X1, Y1)

            PoliCreate2(Shape2, nPartes2, nPuntos2, Partes2, X2, Y2)

            Return ShapeHayCorte(nPartes1, nPuntos1, Partes1, X1, Y1, nPartes2, nPuntos2, Partes2, X2, Y2, Tolerancia, Precision)

        Catch ex As Exception
            ShowInfo("geomShapeLib.ShapeHayCorte " & ex.Message)
            ' Any exception reports through ShowInfo and answers False, the same as no cut.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a single closed ring: the start point at angle 0, then the vertices from NumVertices
    ''' - 1 down to 1, then the start point again.
    ''' </summary>
    Public Function CircleAsPolygon(ByVal Centro As Point, ByVal Radio As Double, Optional ByVal NumVertices As Integer = 24) As Polygon
        Dim Vertice As Integer

        Dim part As Points = New Points
        Dim p As Point = New Point
        p.X = Centro.X + Radio
        p.Y = Centro.Y
        part.Add(p)

        ' Angles fall from one step below a full turn down to one step, so the ring runs
        ' clockwise; with the default 24 the points are 0°, 345°, 330° … 15°, then 0°, 25 points
        ' in all. With NumVertices of 1 or less the loop does not run and the ring is two equal
        ' points.
        For Vertice = NumVertices - 1 To 1 Step -1
            Dim Angle As Double = 6.283185308 * Vertice / NumVertices
            p = New Point()

            p.X = Centro.X + Radio * Cos(Angle)
            p.Y = Centro.Y + Radio * Sin(Angle)

            part.Add(p)
        Next
        p = New Point
        p.X = Centro.X + Radio
        p.Y = Centro.Y
        part.Add(p)


        CircleAsPolygon = New Polygon
        CircleAsPolygon.Parts.Add(part)


    End Function

    ''' <summary>
    ''' Builds new Point objects for every vertex so the copy shares no points with nShape, part for
    ''' part in the same order. Any error returns Nothing after ShowInfo.
    ''' </summary>
    Public Function PoliCopy(ByVal nShape As Polygon) As Polygon
        On Error GoTo Err_Handler

        PoliCopy = New Polygon

        Dim miPart As Points
        Dim nPart As Points
        Dim Vertice As Point
        Dim IniVertice As Point

        For Each miPart In nShape.Parts

            nPart = New Points

            For Each Vertice In miPart
                IniVertice = New Point
                IniVertice.X = Vertice.X
                IniVertice.Y = Vertice.Y
                nPart.Add(IniVertice)
                IniVertice = Nothing
            Next

            ' The first point is added again only where the part is not closed yet.
            If miPart(0).X <> miPart(miPart.Count - 1).X Or miPart(0).Y <> miPart(miPart.Count - 1).Y Then
                IniVertice = New Point
                IniVertice.X = miPart(0).X
                IniVertice.Y = miPart(0).Y
                nPart.Add(IniVertice)
                IniVertice = Nothing
            End If


            PoliCopy.Parts.Add(nPart)
            nPart = Nothing

        Next

        Exit Function
Err_Handler:
        ShowInfo("ShapeLib.PoliCopy")
        Return Nothing
    End Function


End Module
