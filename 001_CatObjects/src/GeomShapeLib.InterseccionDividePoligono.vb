Imports CatObjects.Tramificador

Partial Public Module GeomShapeLib

    ''' <summary>
    ''' Devuelve la colección de polígonos resultado de la intersección del 
    ''' polígono sujeto con el polígono clip. Devuelve nothing si error o
    ''' nada mas un poligono.
    ''' </summary>
    ''' <param name="sujeto">Polígono al que se recorta</param>
    ''' <param name="clippol">Polígono recortador</param>
    ''' <returns>Colección de poligonos resultantes</returns>
    Public Function InterseccionPoligonos(ByVal sujeto As Polygon, _
    ByVal clippol As Polygon, ByVal Tolerancia As Double, _
    Optional ByVal Precision As Double = 0.00005) As Collection

        ' Returns Nothing when the line-splitting engine fails or an exception is caught.
        ' Otherwise it returns a collection, possibly empty, of the pieces kept by the inside
        ' tests below.
        Dim Objetos As Collection
        Dim t As Integer
        Dim Tram As Tramificador.Tramifica
        Dim NumPartes As Integer
        Dim NumPuntos As Integer
        Dim NumPartes2 As Integer
        Dim NumPuntos2 As Integer
        Dim NumPartesB2 As Integer
        Dim NumPuntosB2 As Integer
        Dim Partes() As Integer
        Dim x2() As Double
        Dim y2() As Double
        Dim Partes2() As Integer
        Dim x3() As Double
        Dim y3() As Double
        Dim PartesB2() As Integer
        Dim xB2() As Double
        Dim yB2() As Double
        Dim Polilineas As Polygon
        Dim CentroX As Double
        Dim CentroY As Double
        Dim P As Point
        Dim Trapeco As Double
        Dim Resp As Integer
        Dim Poligono1 As Polygon

        Try
            'CARGA DE LA POLIlINEA A TRAMIFICAR
            Tram = New Tramificador.Tramifica
            Tram.Precision = Precision
            ' The engine offset is the subject's extent centre rounded to whole units. The clip
            ' polyline added later shares the same offset.
            Tram.XOffset = Math.Round(sujeto.Extent.center.X)
            Tram.YOffset = Math.Round(sujeto.Extent.center.Y)

            'IDENTIFICANDO TOLERANCIA PARA PUNTOS Y LINEAS
            If Tolerancia > 0.01 Then
                ' Tolerances above 0.01 are capped for the subject polyline only. For example,
                ' 0.05 gives 0.009 for lines and 0.0099 for points. Exactly 0.01 is not above the
                ' limit, so it passes through unchanged.
                Tram.TolLineas = 0.009
                Tram.TolPuntos = 0.0099
            Else
                Tram.TolLineas = Tolerancia
                Tram.TolPuntos = Tolerancia
            End If

            Tram.TolRedondeo = 0

            'CREANDO LA POLILINEA DEL POLIGONO SUJETO
            ReDim Partes(1)
            ' The first part starts at index 0.
            Partes(0) = 0
            ' The starting capacity of 100 points is only a first guess. Fetches that need more
            ' are grown on the -3000 reply below.
            ReDim x2(100)
            ReDim y2(100)
            PoliCreate2(sujeto, NumPartes, NumPuntos, Partes, x2, y2)

            'AÑADIENDO EL JUEGO DE POLILINEAS AL TRAMIFICADOR
            Resp = Tram.AddPoliLinea(3, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

            'NUEVA TOLERANCIA PARA GEOMETRIA BASE
            Tram.TolLineas = Tolerancia
            ' From here on the caller's unclamped tolerance applies, so the clip polyline is added
            ' with it. This must stay after the subject's AddPoliLinea, or the subject loses its
            ' cap.
            Tram.TolPuntos = Tolerancia

            'CREANDO LA POLILINEA DEL POLIGONO CLIP - recortador
            PoliCreate2(clippol, NumPartes, NumPuntos, Partes, x2, y2)

            'AÑADIENDO LA POLILINEA DEL CLIP AL TRAMIFICADOR
            Resp = Tram.AddPoliLinea(1, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

            'TRAMIFICANDO
            Resp = Tram.EjecutaTramificacion
            ' Engine failure returns Nothing rather than an empty collection, so callers can tell
            ' failure from "no pieces".
            If Resp <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If

            'RECUPERANDO PARTICION COMO POLILINEAS
            NumPartes = UBound(Partes, 0)
            ' On input the counts carry the buffer capacity. On a -3000 reply they come back
            ' holding the sizes the engine needs.
            NumPuntos = UBound(x2, 0)
            ' t is never assigned, so this always asks for polyline 0 of the partition.
            Resp = Tram.GetPolilinea(t, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))
            ' -3000 means a buffer is too small. Each buffer is regrown to the returned size plus
            ' one and the fetch is retried exactly once. ReDim without Preserve is enough because
            ' the data is fetched again.
            If Resp = RetornosTramificador.trBufferInsuficiente Then
                If NumPartes > UBound(Partes, 0) Then
                    ReDim Partes(NumPartes + 1)
                End If
                If NumPuntos > UBound(x2, 0) Then
                    ReDim x2(NumPuntos + 1)
                    ReDim y2(NumPuntos + 1)
                End If
                Resp = Tram.GetPolilinea(t, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))
            End If

            If Resp = 1 Then
                ' The re-split outline replaces the subject only when it has the same number of
                ' parts. Otherwise the original subject is used as the reference zone.
                If NumPartes = sujeto.Parts.Count Then
                    Polilineas = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, x2, y2)
                Else
                    Polilineas = sujeto
                End If
            Else
                Polilineas = sujeto
            End If

            'CREANDO EL POLIGONO DE LA ZONA SUJETO = Polilineas
            ReDim PartesB2(1)
            PartesB2(0) = 0
            ReDim xB2(100)
            ReDim yB2(100)
            ' The subject zone gets its own arrays because x2 and y2 are overwritten by every
            ' polygon fetched in the loop.
            PoliCreate2(Polilineas, NumPartesB2, NumPuntosB2, PartesB2, xB2, yB2)

            'CREANDO EL POLIGONO DE LA ZONA CLIP
            ReDim Partes2(1)
            Partes2(0) = 0
            ReDim x3(100)
            ReDim y3(100)
            ' The clip zone likewise needs its own arrays for the same reason.
            PoliCreate2(clippol, NumPartes2, NumPuntos2, Partes2, x3, y3)

            'CONSTRUYENDO POLIGONOS - de las lineas de la particion que han formado
            ' arco y constituyen los bordes de los polígonos
            Resp = Tram.ConstruyePoligonos(1)
            If Resp <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If

            'RECUPERANDO Y CREANDO LOS POLIGONOS ENCONTRADOS
            Objetos = New Collection
            ' Resp is 1 after ConstruyePoligonos succeeds. The loop keeps fetching until
            ' GetPoligono returns anything other than 1, including a second -3000.
            While Resp = 1       'MAS POLIGONOS

                'RECUPERANDO POLIGONO
                NumPartes = UBound(Partes, 0)
                NumPuntos = UBound(x2, 0)
                Resp = Tram.GetPoligono(NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

                If Resp = RetornosTramificador.trBufferInsuficiente Then        'AUMENTANDO LA ENTIDAD DE MEMORIA
                    If NumPartes > UBound(Partes, 0) Then
                        ReDim Partes(NumPartes + 1)
                    End If
                    If NumPuntos > UBound(x2, 0) Then
                        ReDim x2(NumPuntos + 1)
                        ReDim y2(NumPuntos + 1)
                    End If
                    Resp = Tram.GetPoligono(NumPartes, NumPuntos, Partes(0), x2(0), y2(0))
                End If

                If Resp = 1 Then
                    'CALCULANDO EL CENTROIDE PARA BUSCAR EN CUAL DE LOS POLIGONOS ORIGINALES QUEDA CONTENIDO
                    CentroideRapidoXY(NumPartes, NumPuntos, Partes, x2, y2, CentroX, CentroY, Tolerancia * 2)
                    P = New Point
                    P.X = CentroX
                    P.Y = CentroY

                    'DESIGNANDO PRECISION DEL PUNTO EN EL POLIGONO
                    Dim Precis As Double
                    ' The point-in-polygon precision is capped at 0.009. For example, a tolerance
                    ' of 0.05 gives 0.009, while 0.005 stays 0.005.
                    If Tolerancia > 0.009 Then
                        Precis = 0.009
                    Else : Precis = Tolerancia
                    End If

                    'IDENTIFICANDO SI QUEDA DENTRO DEL PRIMER POLIGONO
                    Dim k1 = PuntoEnPoligono(NumPartesB2, NumPuntosB2, PartesB2, xB2, yB2, CentroX, CentroY, Precis)
                    ' PuntoEnPoligono returns 1 for outside and -1 for inside. A piece whose
                    ' centre is outside either polygon is dropped.
                    If k1 <> 1 Then
                        'SI NO QUEDA FUERA DEL PRIMER POLIGONO SE COMPRUEBA EL POLIGONO DEL CLIP
                        Dim k2 = PuntoEnPoligono(NumPartes2, NumPuntos2, Partes2, x3, y3, CentroX, CentroY, Precis)
                        If k2 <> 1 Then
                            ' A centre inside both polygons keeps the piece with no further
                            ' checks. If either result is borderline, the piece goes through the
                            ' shape and vertex checks below.
                            If k1 = -1 And k2 = -1 Then
                                Poligono1 = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, x2, y2)
                                Objetos.Add(Poligono1)
                            Else
                                Poligono1 = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, x2, y2)

                                'COMPROBACION ADICIONAL: FORMA NO RAZONABLE
                                Trapeco = 4 * Poligono1.Area / Poligono1.Perimeter
                                ' 4·Area/Perimeter equals the side length for a square and about
                                ' twice the width for a thin strip. With Precis 0.009 the limit is
                                ' 0.0135. A 10 × 0.005 strip gives 4·0.05/20.01 ≈ 0.010 and is
                                ' discarded as a sliver.
                                If Trapeco > (Precis * 1.5) Then
                                    ' A borderline piece is kept only if none of its vertices lies
                                    ' outside either polygon.
                                    Dim NoQuedaFuera As Boolean = True
                                    For Each Particion As Points In Poligono1.Parts
                                        For Each Punto As Point In Particion
                                            'SI EXISTE ALGUN PUNTO DE SU BORDE FUERA DE ALGUNO DE LOS POLIGONOS
                                            Dim kVertice = PuntoEnPoligono(NumPartesB2, NumPuntosB2, PartesB2, xB2, yB2, Punto.X, Punto.Y, Precis)
                                            If kVertice = 1 Then
                                                NoQuedaFuera = False
                                                ' Exit For leaves only the inner loop. The flag is
                                                ' already False, so the piece is still dropped.
                                                Exit For
                                            End If
                                            kVertice = PuntoEnPoligono(NumPartes2, NumPuntos2, Partes2, x3, y3, Punto.X, Punto.Y, Precis)
                                            If kVertice = 1 Then
                                                NoQuedaFuera = False
                                                Exit For
                                            End If
                                        Next
                                    Next
                                    If NoQuedaFuera Then
                                        Objetos.Add(Poligono1)
                                    End If
                                End If

                            End If
                        End If

                    End If

                End If

            End While

            Return Objetos

        Catch ex As Exception
            ' On exception the caller receives Nothing and the message goes through ShowInfo.
            InterseccionPoligonos = Nothing
            ShowInfo("geomShapeLib.InterseccionPoligonos " & ex.Message)
        Finally
            If Not Tram Is Nothing Then
                Tram = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Devuelve un rectángulo resultante de la intersección de dos rectángulos.
    ''' Si no hay ninguna intersección la función devuelve Nothing
    ''' </summary>
    ''' <param name="Sujeto">Rectangulo sujeto</param>
    ''' <param name="clipPol">Rectangulo clip</param>
    ''' <returns>Rectángulo resultante o nothing</returns>
    Public Function InterseccionRectangulos( _
    ByVal Sujeto As Rectangle, ByVal ClipPol As Rectangle) As Rectangle

        ' Any runtime error jumps to Errores, which reports through ShowInfo and leaves the
        ' default return value.
        On Error GoTo Errores

        Dim BT As New Rectangle

        'DETERMINA SI APARECEN RECTANGULOS AJENOS EN LA FOTO
        If Sujeto.Right < ClipPol.Right Then
            ' The result takes the smaller Right, the larger Left, the smaller Top and the larger
            ' Bottom. For example, subject L0 R10 B0 T10 and clip L5 R15 B5 T15 give L5 R10 B5
            ' T10.
            BT.Right = Sujeto.Right
        Else
            BT.Right = ClipPol.Right
        End If

        If Sujeto.Left > ClipPol.Left Then
            BT.Left = Sujeto.Left
        Else
            BT.Left = ClipPol.Left
        End If

        If Sujeto.Top < ClipPol.Top Then
            BT.Top = Sujeto.Top
        Else
            BT.Top = ClipPol.Top
        End If

        If Sujeto.Bottom > ClipPol.Bottom Then
            BT.Bottom = Sujeto.Bottom
        Else
            BT.Bottom = ClipPol.Bottom
        End If

        ' This test assumes Top is greater than Bottom. Rectangles that only touch along an edge
        ' pass it and come back with zero width or height.
        If BT.Left > BT.Right Or BT.Bottom > BT.Top Then
            Return Nothing
        Else
            Return BT
        End If

        Exit Function
Errores:
        BT = Nothing
        ShowInfo("InterseccionRectangulos")

    End Function

    ''' <summary>
    ''' Divide un polígono en base a una colección de ShapeCorte y
    ''' retorna los trozos del polígono en una colección de Polígonos
    ''' </summary>
    ''' <param name="Poligono">Polígono al que se recorta</param>
    ''' <param name="ShapeCorte">Collection de ShapeLines o ShapePolygon</param>
    ''' <param name="Tolerancia">Tolerancia</param>
    ''' <param name="Precision">Precisión, toma el valor de 0.00005 por defecto</param>
    ''' <returns>Colección de trozos del polígono</returns>
    Friend Function DividePoligono( _
    ByVal Poligono As Polygon, ByVal ShapeCorte As Collection(Of Polygon), _
    Optional ByVal Tolerancia As Double = 0.0099, _
    Optional ByVal Precision As Double = 0.00005) As Collection(Of Polygon)

        ' Returns the pieces of Poligono whose centre lies inside it. Returns Nothing on engine
        ' failure, or when a non-sliver piece has a borderline centre.
        Dim NumPartes As Integer
        Dim NumPuntos As Integer
        Dim NumPartesB2 As Integer
        Dim NumPuntosB2 As Integer
        Dim Tram As New Tramificador.Tramifica
        Dim Partes() As Integer
        Dim x2() As Double
        Dim y2() As Double
        Dim PartesB2() As Integer
        Dim x3() As Double
        Dim y3() As Double
        Dim Polilineas As Polygon
        Dim j As Integer
        Dim CentroX As Double
        Dim CentroY As Double
        Dim Trapeco As Double
        Dim Patir As Integer
        Dim Resp As Integer
        Dim Poligono1 As Polygon

        Try

            If TypeOf (ShapeCorte) Is Collection(Of Polygon) Then
                ' With no cutters, the polygon is returned unchanged as the only piece.
                If ShapeCorte.Count = 0 Then
                    Return New Collection(Of Polygon) From {Poligono}
                End If
            End If

            'CARGA DE LA POLIlINEA A TRAMIFICAR
            Tram.Precision = Precision
            ' The offset is taken from the polygon being divided. Every cutter added later shares
            ' it.
            Tram.XOffset = Math.Round(Poligono.Extent.center.X)
            Tram.YOffset = Math.Round(Poligono.Extent.center.Y)

            'IDENTIFICANDO TOLERANCIA PARA PUNTOS Y LINEAS
            If Tolerancia > 0.01 Then
                ' The same cap applies here: above 0.01, lines use 0.009 and points use 0.0099,
                ' and only the subject polyline is affected.
                Tram.TolLineas = 0.009
                Tram.TolPuntos = 0.0099
            Else
                Tram.TolLineas = Tolerancia
                Tram.TolPuntos = Tolerancia
            End If

            Tram.TolRedondeo = 0

            'CREANDO LA POLILINEA DEL POLIGONO SUJETO
            ReDim Partes(1)
            Partes(0) = 0
            ReDim x2(100)
            ReDim y2(100)
            PoliCreate2(Poligono, NumPartes, NumPuntos, Partes, x2, y2)

            'AÑADIENDO EL JUEGO DE POLILINEAS AL TRAMIFICADOR
            j = Tram.AddPoliLinea(3, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

            'CREANDO EL CONJUNTO DE TODAS LAS POLILINEAS PARA AISLAR PARTICIONES
            'NUEVA TOLERANCIA PARA GEOMETRIA BASE
            Tram.TolLineas = Tolerancia
            ' Cutters are added with the caller's unclamped tolerance. This must come after the
            ' subject's AddPoliLinea.
            Tram.TolPuntos = Tolerancia

            If TypeOf (ShapeCorte) Is Collection(Of Polygon) Then

                For Each DatoCorte As Object In ShapeCorte
                    ' Elements that are neither Line nor Polygon are read through a late-bound
                    ' shape member.
                    If TypeOf (DatoCorte) Is Line Or TypeOf (DatoCorte) Is Polygon Then
                        PoliCreate2(DatoCorte, NumPartes, NumPuntos, Partes, x2, y2)
                    Else    'ES UNA CAPA
                        PoliCreate2(DatoCorte.shape, NumPartes, NumPuntos, Partes, x2, y2)
                    End If
                    j = Tram.AddPoliLinea(1, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))
                Next

            Else
                'CREANDO LA POLILINEA DEL POLIGONO CLIP - recortador
                PoliCreate2(ShapeCorte, NumPartes, NumPuntos, Partes, x2, y2)

                'AÑADIENDO EL JUEGO DE TODAS LAS POLILINEAS BASE AL TRAMIFICADOR
                j = Tram.AddPoliLinea(1, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

            End If

            'TRAMIFICANDO
            j = Tram.EjecutaTramificacion
            ' Engine failure returns Nothing, not an empty collection.
            If j <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If

            'RECUPERANDO PARTICION COMO POLILINEAS
            NumPartes = UBound(Partes, 0)
            NumPuntos = UBound(x2, 0)
            ' Patir is never assigned, so polyline 0 is requested.
            Resp = Tram.GetPolilinea(Patir, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

            ' Buffers too small: grow to the returned sizes plus one and retry once.
            If Resp = RetornosTramificador.trBufferInsuficiente Then
                If NumPartes > UBound(Partes, 0) Then
                    ReDim Partes(NumPartes + 1)
                End If

                If NumPuntos > UBound(x2, 0) Then
                    ReDim x2(NumPuntos + 1)
                    ReDim y2(NumPuntos + 1)
                End If

                Resp = Tram.GetPolilinea(Patir, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

            End If

            If Resp = 1 Then
                ' The re-split outline is used as the reference zone only when its part count
                ' matches the input polygon.
                If NumPartes = Poligono.Parts.Count Then
                    Polilineas = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, x2, y2)
                Else
                    Polilineas = Poligono
                End If
            Else
                Polilineas = Poligono
            End If

            'CREANDO EL POLIGONO DE LA ZONA SUJETO = Polilineas
            ReDim PartesB2(1)
            PartesB2(0) = 0
            ReDim x3(100)
            ReDim y3(100)
            ' In this method x3 and y3 hold the subject zone, and x2 and y2 are reused for every
            ' fetched piece.
            PoliCreate2(Polilineas, NumPartesB2, NumPuntosB2, PartesB2, x3, y3)

            'CONSTRUYENDO POLIGONOS - de las lineas de la particion que han formado
            ' arco y constituyen los bordes de los polígonos
            Resp = Tram.ConstruyePoligonos(1)
            If Resp <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If

            'RECUPERANDO Y CREANDO LOS POLIGONOS ENCONTRADOS
            Dim Objetos As New Collection(Of Polygon)

            ' Pieces are fetched until GetPoligono stops returning 1.
            While Resp = 1       'MAS POLIGONOS

                'RECUPERANDO POLIGONO
                NumPartes = UBound(Partes, 0)
                NumPuntos = UBound(x2, 0)
                Resp = Tram.GetPoligono(NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

                If Resp = RetornosTramificador.trBufferInsuficiente Then        'AUMENTANDO LA ENTIDAD DE MEMORIA
                    If NumPartes > UBound(Partes, 0) Then
                        ReDim Partes(NumPartes + 1)
                    End If

                    If NumPuntos > UBound(x2, 0) Then
                        ReDim x2(NumPuntos + 1)
                        ReDim y2(NumPuntos + 1)
                    End If
                    Resp = Tram.GetPoligono(NumPartes, NumPuntos, Partes(0), x2(0), y2(0))
                End If

                If Resp = 1 Then

                    'CALCULANDO EL CENTROIDE PARA BUSCAR EN CUAL DE LOS POLIGONOS ORIGINALES QUEDA CONTENIDO
                    CentroideRapidoXY(NumPartes, NumPuntos, Partes, x2, y2, CentroX, CentroY, Tolerancia)

                    'Si el punto medio/centro de los polígonos nuevo coincide con un polígono a recortar se elimina
                    Dim Res As Integer = PuntoEnPoligono(NumPartesB2, NumPuntosB2, PartesB2, x3, y3, CentroX, CentroY, Tolerancia / 2)

                    ' -1 (inside) keeps the piece. A result of 1 drops it, which removes faces
                    ' made by cutters outside the polygon. The point test uses half the tolerance.
                    If Res = -1 Then
                        Poligono1 = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, x2, y2)
                        Objetos.Add(Poligono1)
                    ElseIf Res = 0 Then

                        Poligono1 = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, x2, y2)
                        ' For a square this value is the side length, and for a strip it is about
                        ' twice the width. With the default tolerance of 0.0099 the limit is
                        ' 0.01485.
                        Trapeco = 4 * Poligono1.Area / Poligono1.Perimeter
                        ' A borderline centre on a piece wider than a sliver throws. The Catch
                        ' below then makes the whole division return Nothing, not a partial
                        ' result.
                        If Trapeco > (Tolerancia * 1.5) Then
                            Throw New Exception("ERROR de programa: detectado error topológico al dividir el polígono.")
                        End If
                    End If
                End If
            End While

            Return Objetos

        Catch ex As Exception
            ShowInfo("geomShapeLib.DividePoligono " & ex.Message)
            Return Nothing
        Finally
            If Not Tram Is Nothing Then
                Tram = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Comprueba si los polígonos se superponen
    ''' </summary>
    Friend Function ComprobarSuperposiciones(ByVal Poligonos As Collection(Of Polygon), _
    Optional ByVal Tolerancia As Double = 0.0099, _
    Optional ByVal Precision As Double = 0.00005) As Collection(Of Polygon)

        ' Returns the faces covered by more than one input polygon. The result is empty when there
        ' are fewer than two polygons or no overlaps, and Nothing on engine failure or exception.
        Dim NumPartes As Integer
        Dim NumPuntos As Integer
        Dim Tram As Tramificador.Tramifica
        Dim Partes() As Integer
        Dim x2() As Double
        Dim y2() As Double
        Dim j As Integer
        Dim CentroX As Double
        Dim CentroY As Double
        Dim P As Point
        Dim Resp As Integer
        Dim DatoCorte As Object

        Try
            'VERIFICAR QUE HAY MAS DE UN POLIGONO
            If Poligonos.Count <= 1 Then
                ' An empty collection, not Nothing, is returned when there is nothing to compare.
                Return New Collection(Of Polygon)
            End If

            'CARGA DE LA POLIlINEA A TRAMIFICAR
            Tram = New Tramificador.Tramifica

            Tram.Precision = Precision
            ' A count of at least two guarantees that index 1 exists, whether the collection is
            ' indexed from 0 or from 1.
            Tram.XOffset = Math.Round(Poligonos(1).Extent.center.X)
            Tram.YOffset = Math.Round(Poligonos(1).Extent.center.Y)
            ' No tolerance cap is applied here, unlike the dividing methods.
            Tram.TolLineas = Tolerancia
            Tram.TolPuntos = Tolerancia
            Tram.TolRedondeo = 0

            'CREANDO EL CONJUNTO DE TODAS LAS POLILINEAS PARA AISLAR PARTICIONES
            ReDim Partes(1)
            Partes(0) = 0
            ReDim x2(100)
            ReDim y2(100)

            For Each DatoCorte In Poligonos
                ' Elements that are neither Line nor Polygon are read through a late-bound shape
                ' member.
                If TypeOf (DatoCorte) Is Line Or TypeOf (DatoCorte) Is Polygon Then
                    PoliCreate2(DatoCorte, NumPartes, NumPuntos, Partes, x2, y2)
                Else    'ES UNA CAPA
                    PoliCreate2(DatoCorte.shape, NumPartes, NumPuntos, Partes, x2, y2)
                End If
                ' Every polygon is added with the same code 1, so none is treated as the subject.
                j = Tram.AddPoliLinea(1, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))
            Next

            'TRAMIFICANDO
            j = Tram.EjecutaTramificacion
            If j <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If

            NumPartes = UBound(Partes, 0)
            NumPuntos = UBound(x2, 0)

            'CONSTRUYENDO POLIGONOS - de las lineas de la particion que han formado
            ' arco y constituyen los bordes de los polígonos
            Resp = Tram.ConstruyePoligonos(1)
            If Resp <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If

            'RECUPERANDO Y CREANDO LOS POLIGONOS ENCONTRADOS
            Dim Objetos As New Collection(Of Polygon)
            While Resp = 1       'MAS POLIGONOS

                'RECUPERANDO POLIGONO
                NumPartes = UBound(Partes, 0)
                NumPuntos = UBound(x2, 0)
                Resp = Tram.GetPoligono(NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

                If Resp = RetornosTramificador.trBufferInsuficiente Then        'AUMENTANDO LA ENTIDAD DE MEMORIA
                    If NumPartes > UBound(Partes, 0) Then
                        ReDim Partes(NumPartes + 1)
                    End If

                    If NumPuntos > UBound(x2, 0) Then
                        ReDim x2(NumPuntos + 1)
                        ReDim y2(NumPuntos + 1)
                    End If
                    Resp = Tram.GetPoligono(NumPartes, NumPuntos, Partes(0), x2(0), y2(0))
                End If

                If Resp = 1 Then

                    'CALCULANDO EL CENTROIDE PARA BUSCAR EN CUAL DE LOS POLIGONOS ORIGINALES QUEDA CONTENIDO
                    CentroideRapidoXY(NumPartes, NumPuntos, Partes, x2, y2, CentroX, CentroY, Tolerancia)
                    P = New Point
                    P.X = CentroX
                    P.Y = CentroY

                    'SE CUENTAN LOS POLIGONOS ORIGINALES QUE CONTIENEN EL CENTRO DEL NUEVO POLIGONO
                    Dim ENCONTRADO As Integer = 0

                    For Each poligono As Polygon In Poligonos
                        ' The cheap box test runs first, so IsPointIn is called only on polygons
                        ' whose box contains the point.
                        If ShapeBoxOverlap(poligono, P, 0) Then
                            If poligono.IsPointIn(P) Then ENCONTRADO += 1
                        End If
                    Next

                    ' A centre found in two or more originals marks the face as an overlap. Faces
                    ' covered once are ignored.
                    If ENCONTRADO > 1 Then
                        Dim Poligono1 As Polygon = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, x2, y2)
                        Objetos.Add(Poligono1)
                    End If
                End If
            End While
            Return Objetos

        Catch ex As Exception
            ShowInfo("geomShapeLib.DividePoligono " & ex.Message)
            Return Nothing
        Finally
            If Not Tram Is Nothing Then
                Tram = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Divide un polígono en base a una colección de ShapeCorte y
    ''' retorna los trozos del polígono en una colección de Polígonos
    ''' </summary>
    ''' <param name="Poligono">Polígono al que se recorta</param>
    ''' <param name="ShapeCorte">Collection de ShapeLines o ShapePolygon</param>
    ''' <param name="Tolerancia">Tolerancia</param>
    ''' <param name="Precision">Precisión, toma el valor de 0.00005 por defecto</param>
    ''' <returns>Colección de trozos del polígono</returns>
    Public Function DividePoligono( _
    ByVal Poligono As Polygon, ByVal ShapeCorte As Object, _
    Optional ByVal Tolerancia As Double = 0.0099, _
    Optional ByVal Precision As Double = 0.00005) As Collection

        ' ShapeCorte may be a Collection of cutters or a single shape. Returns Nothing on engine
        ' failure, or when a non-sliver piece has a borderline centre.
        Dim NumPartes As Integer
        Dim NumPuntos As Integer
        Dim NumPartesB2 As Integer
        Dim NumPuntosB2 As Integer
        Dim Tram As Tramificador.Tramifica
        Dim Partes() As Integer
        Dim x2() As Double
        Dim y2() As Double
        Dim PartesB2() As Integer
        Dim x3() As Double
        Dim y3() As Double
        Dim Polilineas As Polygon
        Dim CentroX As Double
        Dim CentroY As Double
        Dim P As Point
        Dim Trapeco As Double
        Dim Patir As Integer
        Dim Resp As Integer
        Dim Poligono1 As Polygon

        Try
            If TypeOf (ShapeCorte) Is Collection Then
                ' An empty cutter collection returns the polygon as the only piece.
                If ShapeCorte.Count = 0 Then
                    Return New Collection From {Poligono}
                End If
            End If

            'CARGA DE LA POLIlINEA A TRAMIFICAR
            Tram = New Tramificador.Tramifica
            Tram.Precision = Precision
            Tram.XOffset = Math.Round(Poligono.Extent.center.X)
            Tram.YOffset = Math.Round(Poligono.Extent.center.Y)

            'IDENTIFICANDO TOLERANCIA PARA PUNTOS Y LINEAS
            If Tolerancia > 0.01 Then
                ' Above 0.01, lines use 0.009 and points use 0.0099 for the subject only. Exactly
                ' 0.01 passes through unchanged.
                Tram.TolLineas = 0.009
                Tram.TolPuntos = 0.0099
            Else
                Tram.TolLineas = Tolerancia
                Tram.TolPuntos = Tolerancia
            End If

            Tram.TolRedondeo = 0

            'CREANDO LA POLILINEA DEL POLIGONO SUJETO
            ReDim Partes(1)
            Partes(0) = 0
            ReDim x2(100)
            ReDim y2(100)
            PoliCreate2(Poligono, NumPartes, NumPuntos, Partes, x2, y2)

            'AÑADIENDO EL JUEGO DE POLILINEAS AL TRAMIFICADOR
            Resp = Tram.AddPoliLinea(3, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

            'CREANDO EL CONJUNTO DE TODAS LAS POLILINEAS PARA AISLAR PARTICIONES
            'NUEVA TOLERANCIA PARA GEOMETRIA BASE
            Tram.TolLineas = Tolerancia
            ' Cutters use the unclamped tolerance. This must come after the subject is added.
            Tram.TolPuntos = Tolerancia

            If TypeOf (ShapeCorte) Is Collection Then

                For Each DatoCorte As Object In ShapeCorte
                    If TypeOf (DatoCorte) Is Line Or TypeOf (DatoCorte) Is Polygon Then
                        PoliCreate2(DatoCorte, NumPartes, NumPuntos, Partes, x2, y2)
                    Else    'ES UNA CAPA
                        PoliCreate2(DatoCorte.shape, NumPartes, NumPuntos, Partes, x2, y2)
                    End If
                    Resp = Tram.AddPoliLinea(1, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))
                Next

            Else
                'CREANDO LA POLILINEA DEL POLIGONO CLIP - recortador
                PoliCreate2(ShapeCorte, NumPartes, NumPuntos, Partes, x2, y2)

                'AÑADIENDO EL JUEGO DE TODAS LAS POLILINEAS BASE AL TRAMIFICADOR
                Resp = Tram.AddPoliLinea(1, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

            End If

            'TRAMIFICANDO
            Resp = Tram.EjecutaTramificacion
            If Resp <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If

            'RECUPERANDO PARTICION COMO POLILINEAS
            NumPartes = UBound(Partes, 0)
            NumPuntos = UBound(x2, 0)
            ' Patir is never assigned, so polyline 0 is requested.
            Resp = Tram.GetPolilinea(Patir, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))
            If Resp = RetornosTramificador.trBufferInsuficiente Then
                If NumPartes > UBound(Partes, 0) Then
                    ReDim Partes(NumPartes + 1)
                End If

                If NumPuntos > UBound(x2, 0) Then
                    ReDim x2(NumPuntos + 1)
                    ReDim y2(NumPuntos + 1)
                End If
                Resp = Tram.GetPolilinea(Patir, NumPartes, NumPuntos, Partes(0), x2(0), y2(0))
            End If

            If Resp = 1 Then
                If NumPartes = Poligono.Parts.Count Then
                    Polilineas = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, x2, y2)
                Else
                    Polilineas = Poligono
                End If
            Else
                Polilineas = Poligono
            End If

            'CREANDO EL POLIGONO DE LA ZONA SUJETO = Polilineas
            ReDim PartesB2(1)
            PartesB2(0) = 0
            ReDim x3(100)
            ReDim y3(100)
            PoliCreate2(Polilineas, NumPartesB2, NumPuntosB2, PartesB2, x3, y3)

            'CONSTRUYENDO POLIGONOS - de las lineas de la particion que han formado
            ' arco y constituyen los bordes de los polígonos
            Resp = Tram.ConstruyePoligonos(1)
            If Resp <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If

            'RECUPERANDO Y CREANDO LOS POLIGONOS ENCONTRADOS
            Dim Objetos As New Collection

            While Resp = 1       'MAS POLIGONOS

                'RECUPERANDO POLIGONO
                NumPartes = UBound(Partes, 0)
                NumPuntos = UBound(x2, 0)
                Resp = Tram.GetPoligono(NumPartes, NumPuntos, Partes(0), x2(0), y2(0))

                If Resp = RetornosTramificador.trBufferInsuficiente Then        'AUMENTANDO LA ENTIDAD DE MEMORIA
                    If NumPartes > UBound(Partes, 0) Then
                        ReDim Partes(NumPartes + 1)
                    End If

                    If NumPuntos > UBound(x2, 0) Then
                        ReDim x2(NumPuntos + 1)
                        ReDim y2(NumPuntos + 1)
                    End If
                    Resp = Tram.GetPoligono(NumPartes, NumPuntos, Partes(0), x2(0), y2(0))
                End If

                If Resp = 1 Then

                    'CALCULANDO EL CENTROIDE PARA BUSCAR EN CUAL DE LOS POLIGONOS ORIGINALES QUEDA CONTENIDO
                    CentroideRapidoXY(NumPartes, NumPuntos, Partes, x2, y2, CentroX, CentroY, Tolerancia)
                    P = New Point
                    P.X = CentroX
                    P.Y = CentroY

                    'DESIGNANDO PRECISION DEL PUNTO EN EL POLIGONO
                    Dim Precis As Double
                    ' Precis is capped at 0.009. With the default tolerance of 0.0099 it becomes
                    ' 0.009, so the point test below uses 0.0045.
                    If Tolerancia > 0.009 Then
                        Precis = 0.009
                    Else : Precis = Tolerancia
                    End If

                    'Si el punto medio/centro de los polígonos nuevo coincide con un polígono a recortar se elimina
                    Dim Res As Integer = PuntoEnPoligono(NumPartesB2, NumPuntosB2, PartesB2, x3, y3, CentroX, CentroY, Precis / 2)

                    ' -1 keeps the piece, and 1 (outside the polygon) drops it.
                    If Res = -1 Then
                        Poligono1 = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, x2, y2)
                        Objetos.Add(Poligono1)
                    ElseIf Res = 0 Then

                        Poligono1 = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, x2, y2)
                        Trapeco = 4 * Poligono1.Area / Poligono1.Perimeter
                        ' This overload allows 1.7 × Precis, which is 0.0153 with the defaults. A
                        ' wider piece with a borderline centre throws, and the Catch turns that
                        ' into Nothing.
                        If Trapeco > (Precis * 1.7) Then
                            Throw New Exception("ERROR de programa: detectado error topológico al dividir el polígono.")
                        End If

                    End If
                End If
            End While

            Return Objetos

        Catch ex As Exception
            ShowInfo("geomShapeLib.DividePoligono " & ex.Message)
            Return Nothing
        Finally
            If Not Tram Is Nothing Then
                Tram = Nothing
            End If
        End Try

    End Function

    ''' <summary> 
    ''' Halla un punto interior de una geometría mediante técnicas rápidas que no usan el triángulo de Delauney
    ''' 
    ''' Si la geometría es un triángulo o un cuadrilátero cerrado se toma el centroide; en otro caso
    ''' se busca un punto interior desplazándose desde los vértices hacia el interior, y si no se encuentra
    ''' se prueba el centroide
    ''' 
    ''' Esta versión mejora en rapidez a CentroideRapido porque
    '''   trabaja no con objetos polígono sino con arrays
    ''' 
    ''' </summary>
    ''' <param name="NumPartes">Número de partes de la geometría</param>
    ''' <param name="NumPuntos">Número de puntos</param>
    ''' <param name="Partes">Matriz de las partes</param>
    ''' <param name="X">Matriz de coordenadas X</param>
    ''' <param name="Y">Matriz de coordenadas Y</param>
    ''' <param name="CoorX">Coordenada X de salida</param>
    ''' <param name="CoorY">Coordenada Y de salida</param>
    Public Sub CentroideRapidoXY(ByVal NumPartes As Integer, ByVal NumPuntos As Integer, _
    ByVal Partes() As Integer, ByVal X() As Double, ByVal Y() As Double, _
    ByRef CoorX As Double, ByRef CoorY As Double, _
    Optional ByVal Tolerancia As Double = 0.01)

        ' Always writes a point to CoorX and CoorY. The order of attempts is: triangle centroid, a
        ' step inward from a vertex, the centroid of the polygon, the midpoint of the shorter
        ' diagonal, and finally the first vertex. Errors are rethrown to the caller.
        Dim Centrecillo As Point
        Dim PoliBueno As Polygon
        Dim Parte As Integer
        Dim PuntoN As Integer
        Dim PuntoA As Integer
        Dim PuntoB As Integer
        Dim PuntoC As Integer
        Dim xA As Double
        Dim xN As Double
        Dim xC As Double
        Dim yA As Double
        Dim yN As Double
        Dim yC As Double
        Dim jA As Double
        Dim jC As Double
        Dim jB As Double
        Dim jD As Double
        Dim tA As Double
        Dim tC As Double
        Dim Unitario2 As Double
        Dim ToleranciaPunto As Double
        Dim CampoX As Double
        Dim CampoY As Double
        Dim iA As Double
        Dim iC As Double
        Dim iB As Double
        Dim Acumulador As Double
        Dim FactorAcumulador As Double

        Try

            ' =========================================================================
            ' Si la fea tiene micro terrazas con muchos vértices, es mejor el centroide.
            '  ya que hallar la esquina convexa puede llevar mas tiempo
            ' =========================================================================
            If NumPartes = 1 Then
                ' A single three-point ring is a triangle, and a triangle's centroid is always
                ' inside it.
                If NumPuntos = 3 Then   'SI ES UN TRIANGULO, TOTAL, NI TE LO PIENSES
                    PoliBueno = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, X, Y)
                    Centrecillo = GeomLib.polyCentroid(PoliBueno)
                    CoorX = Centrecillo.X
                    CoorY = Centrecillo.Y
                    Exit Sub
                ElseIf NumPuntos = 4 Then
                    ' Four points with the first equal to the last close a three-vertex ring, so
                    ' its centroid is also inside.
                    If X(0) = X(NumPuntos - 1) And Y(0) = Y(NumPuntos - 1) Then     'SI ES UN CUADRADO TAMBIEN ME QUEDO CON EL CENTROIDE
                        PoliBueno = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, X, Y)
                        Centrecillo = GeomLib.polyCentroid(PoliBueno)
                        CoorX = Centrecillo.X
                        CoorY = Centrecillo.Y
                        Exit Sub
                    End If
                End If
            End If

            ' =========================================================================
            '   SIEMPRE QUE NO SEA UN TRIANGULO (NUMPUNTOS=3)
            '   se busca un vértice desde el que desplazarse hacia el interior
            ' =========================================================================

            ToleranciaPunto = 0.00000001 * Tolerancia     'PARA EVITAR MICRO TRIANGULOS DE PROCESO

            ' ToleranciaPunto is 1e-8 of the tolerance, so 0.01 gives 1e-10. Edges shorter than
            ' that count as zero length.
            For Parte = 0 To NumPartes - 1

                If Parte = NumPartes - 1 Then
                    PuntoN = NumPuntos - 1
                Else
                    PuntoN = Partes(Parte + 1)
                End If

                ' A runs over inner indices so that A-1 and A+1 stay inside the arrays.
                For PuntoA = 1 To PuntoN - 1
                    PuntoC = PuntoA - 1
                    PuntoB = PuntoA + 1

                    xA = X(PuntoA)
                    yA = Y(PuntoA)
                    xC = X(PuntoC)
                    yC = Y(PuntoC)
                    xN = X(PuntoB)
                    yN = Y(PuntoB)

                    jA = xC - xA
                    jC = yC - yA
                    tA = Math.Sqrt(jA * jA + jC * jC)
                    ' Unit vector from A to the previous vertex. A zero-length edge yields (0,0),
                    ' which makes the vertex be skipped below.
                    If tA > ToleranciaPunto Then
                        jA = jA / tA
                        jC = jC / tA
                    Else
                        jA = 0
                        jC = 0
                    End If

                    jB = xN - xA
                    jD = yN - yA
                    tC = Math.Sqrt(jB * jB + jD * jD)
                    If tC > ToleranciaPunto Then
                        jB = jB / tC
                        jD = jD / tC
                    Else
                        jB = 0
                        jD = 0
                    End If

                    'LA NORMAL DEL VECTOR [U'C']=[jA,jC] es [U'C']N=[jC,-jA] y su opuesto [-jC,jA] 
                    'SI EL VECTOR [U'N']=[jB,jD] da 0 con [-jC,jA], es que tienen la misma direccion
                    If jA = 0 And jC = 0 Or jB = 0 And jD = 0 Then
                        ' tA = 0 forces the Continue For below.
                        tA = 0
                    Else
                        iA = -jC
                        iC = jA
                        iB = jD
                        Unitario2 = -jB
                        ' The sum rot90(u) − rot90(n) points along the angle bisector at A, and
                        ' its length is 2·sin(θ/2). For a right angle, u=(1,0) and n=(0,1) give
                        ' (1,1) and tA≈1.414. For a spike with u = n the result is 0 and the
                        ' vertex is skipped.
                        CampoX = iA + iB
                        CampoY = iC + Unitario2
                        tA = Math.Sqrt(CampoX * CampoX + CampoY * CampoY)
                    End If
                    'SI tA>toleranciapunto, buena àcia el interior, sino es una esquina de 180 o de 360, y hay que banderear
                    If tA < ToleranciaPunto Then
                        Continue For
                    End If

                    CampoX = CampoX / tA
                    CampoY = CampoY / tA
                    ' The step is 2.5/tA tolerances. For example, a right angle gives about 1.77 ×
                    ' 0.01 ≈ 0.0177, and a straight vertex (tA = 2) gives 1.25. Since tA never
                    ' exceeds 2, the step is never below 1.25.
                    Acumulador = 2.5 / tA

                    If Acumulador < 1.1 Then
                        Acumulador = 1.1
                    End If

                    ' A step of 10 or more means tA ≤ 0.25, an angle under about 14°. Such
                    ' vertices are skipped.
                    If Acumulador < 10 Then
                        FactorAcumulador = Acumulador * Tolerancia
                        CoorX = xA + FactorAcumulador * CampoX
                        CoorY = yA + FactorAcumulador * CampoY

                        ' The bisector may point to either side depending on ring orientation.
                        ' Only a point reported inside (-1) is accepted, so a step to the outside
                        ' side is discarded.
                        If PuntoEnPoligono(NumPartes, NumPuntos, Partes, X, Y, CoorX, CoorY, Tolerancia) = -1 Then
                            'ESIGNACION DE SEGURIDAD
                            Exit Sub
                        End If
                    End If
                Next
            Next

            ' =========================================================================
            ' SI NO ENCONTRE UN VERTICE VALIDO
            '   TRATARE DE BUSCAR EL CENTROIDE Y ME LO QUEDO SI NO QUEDA FUERA
            ' =========================================================================

            PoliBueno = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, Partes, X, Y)
            ' Reached only when no vertex step landed inside.
            Centrecillo = GeomLib.polyCentroid(PoliBueno)
            CoorX = Centrecillo.X        'TENTATIVA 
            CoorY = Centrecillo.Y

            ' The centroid is kept unless it lies outside. A borderline result is accepted.
            If PuntoEnPoligono(NumPartes, NumPuntos, Partes, X, Y, CoorX, CoorY, ToleranciaPunto) <> 1 Then
                Exit Sub
            End If

            '==========================================================================================
            'SI LO VIENE A BUSCAR AL MEDIO NO LO ENCUENTRA ES PORQUE ALGO RARO HAY EN LA GEOMETRIA.
            'EN ESE CASO PUNTUAL SE COMPLICA LA VIDA TRATANDO DE LOCALIZAR UN PUNTO INTERIOR
            '============================================================================================

            If NumPartes = 1 Then       'SI SOLO UNA PARTE (NO SALEROS), PERO EL ALGORITMO DE CENTROIDE SE LIA
                If NumPuntos = 4 Or (NumPuntos = 5 AndAlso X(0) = X(4)) And Y(0) = Y(4) Then
                    'SE TOMA EL PUNTO MEDIO DE LA DIAGONAL MAS CORTA
                    Dim DistanciaX As Double
                    Dim DistanciaY As Double
                    Dim DistAB As Double
                    Dim DistCD As Double

                    ' Squared lengths are compared, so no square root is needed. For
                    ' (0,0),(4,0),(5,2),(0,1) the squared diagonals are 29 and 17, giving the
                    ' midpoint (2, 0.5) of the second diagonal.
                    DistanciaX = X(0) - X(2)
                    DistanciaY = Y(0) - Y(2)
                    DistAB = DistanciaX * DistanciaX + DistanciaY * DistanciaY

                    DistanciaX = X(1) - X(3)
                    DistanciaY = Y(1) - Y(3)
                    DistCD = DistanciaX * DistanciaX + DistanciaY * DistanciaY

                    If DistAB < DistCD Then
                        CoorX = (X(0) + X(2)) / 2
                        CoorY = (Y(0) + Y(2)) / 2
                    Else
                        CoorX = (X(1) + X(3)) / 2
                        CoorY = (Y(1) + Y(3)) / 2
                    End If
                    Exit Sub
                End If
            End If

            ' The last resort is the first vertex, which lies on the boundary rather than inside
            ' it.
            CoorX = X(0)       'TENTATIVA 
            CoorY = Y(0)

        Catch ex As Exception
            ShowError("geomShapelib.CentroideRapidoXY", ex, True)
            ' The error is reported and then rethrown, so callers' own Catch blocks decide the
            ' outcome.
            Throw New Exception("geomCentroide.CentroideRapidoXY" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Encapsulamiento para que el array tenga una apertura justa al tamaño gordo
    ''' de la shape. Ademas evita tener que hacer los pooncepointers.
    ''' </summary>
    ''' <returns>Objeto polygon</returns>
    Public Function ShapeCreate2(ByVal TipoShape As Integer, _
     ByVal NumPartes As Integer, ByVal NumPuntos As Integer, _
    ByVal Partes() As Integer, ByVal X() As Double, ByVal Y() As Double) As Object

        Dim Forma As Object

        Try
            ' 23 builds a Polygon and 22 builds a Line. Any other code returns Nothing.
            If TipoShape <> ShapeTypeConstants.moShapeTypeLine And TipoShape <> ShapeTypeConstants.moShapeTypePolygon Then
                Return Nothing
            End If

            If TipoShape = ShapeTypeConstants.moShapeTypePolygon Then
                Forma = New Polygon(NumPartes, NumPuntos, Partes, X, Y)
            Else
                Forma = New Line(NumPartes, NumPuntos, Partes, X, Y)
            End If

            ' A shape without parts is returned as Nothing. Callers that read Area or Perimeter on
            ' the result then fall into their Catch.
            If Forma.Parts.Count = 0 Then
                Forma = Nothing
            End If

            Return Forma

        Catch ex As Exception
            ShowInfo("Error en ShapeCreate2 " & ex.Message)
            ' Construction errors are reported and return Nothing rather than propagating.
            Return Nothing
        End Try

    End Function


End Module
