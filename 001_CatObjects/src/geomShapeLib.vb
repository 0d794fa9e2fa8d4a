Imports CatObjects.CatCadenas
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports CatObjects.Tramificador

Partial Public Module GeomShapeLib

    ''' <summary>
    ''' These are not the codes PuntoEnPoligono returns (-1 inside, 0 border, 1 outside); only
    ''' MI_FUERA shares its value.
    ''' </summary>
    Public Const MI_FUERA As Integer = 1
    Public Const MI_DENTRO As Integer = 2
    Public Const MI_APROX As Integer = 0

    Public Const MI_FETEN As Integer = 1
    Public Const MI_TIPOCAD As Integer = 2
    Public Const MI_RAPIDO As Integer = 3

    Public Const MI_UNION As Integer = 1
    Public Const MI_INTERSECCION As Integer = 2
    Public Const MI_DIFERENCIA As Integer = 3

#Region "DIFERENCIA DE POLIGONOS"


    '''-------------------------------------------------------------------------------------------
    ''' <summary>'PuntoEnPoligono usando método de la paridad: devuelve -1 si dentro, 0 si borde y 1 si fuera </summary>
    ''' 
    ''' <returns>Integer. -1, 0 o 1</returns>
    '''-------------------------------------------------------------------------------------------
    '''
    Public Function PuntoEnPoligono(ByVal numPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes() As Integer, ByVal X() As Double, ByVal y() As Double, ByVal XP As Double, ByVal YP As Double, Optional ByVal Tolerancia As Double = 0.00001) As Integer

        ' Parity test of (XP, YP) against a multi-part ring set given as flat arrays. It returns
        ' -1 inside and 1 outside. It returns 0 when the point is within Tolerancia of a vertex,
        ' or of an edge whose bounding box contains the point. X and y must hold NumPuntos points
        ' and Partes must hold numPartes start indices in ascending order. Any exception is logged
        ' and rethrown with the function name prefixed.
        Dim i, j, Posicion, Paridad As Integer
        Dim x0, y0, x1, y1, xmin, xmax, ymin, ymax As Double
        Dim m As Double
        'Pasamos revisando cada parte del polígono
        Try
            ' The tolerance is squared so distances are compared without square roots; the default
            ' 0.00001 gives 1e-10.
            Dim tol2 As Double = Tolerancia * Tolerancia
            Paridad = 1                                         'Fuera
            ' Partes holds the start index of each part; a part ends just before the next start,
            ' and the last one at NumPuntos - 1. Paridad is carried across all parts, so a ring
            ' inside another flips it back (even-odd rule) and ring orientation plays no part.
            For Posicion = 1 To numPartes
                i = Partes(Posicion - 1)
                If Posicion = numPartes Then
                    j = NumPuntos - 1
                Else
                    j = Partes(Posicion) - 1
                End If
                'Revisamos los bordes (tramos) de la parte
                Dim K As Integer
                ' A part whose last point repeats the first (as PoliCreate2 builds polygons) stops
                ' one vertex early, so the closing duplicate does not form a zero-length edge. An
                ' open part instead gets a wrap-around edge from its last point back to its first
                ' point (the i = j branch below).
                If X(i) <> X(j) Or y(i) <> y(j) Then
                    K = j
                Else
                    K = j - 1
                End If
                For i = Partes(Posicion - 1) To K
                    x0 = X(i)
                    y0 = y(i)
                    If i < j Then
                        x1 = X(i + 1)
                        y1 = y(i + 1)
                    Else
                        x1 = X(Partes(Posicion - 1))
                        y1 = y(Partes(Posicion - 1))
                    End If
                    If x0 < x1 Then
                        xmin = x0
                        xmax = x1
                    Else
                        xmin = x1
                        xmax = x0
                    End If
                    ' Only each edge's start vertex is compared, but every vertex starts some
                    ' edge, so all vertices are covered. A hit returns 0 at once without looking
                    ' at the remaining parts.
                    If (x0 - XP) * (x0 - XP) + (y0 - YP) * (y0 - YP) <= tol2 Then
                        Paridad = 0
                        GoTo salir
                    End If
                    If XP >= xmin And XP <= xmax Then              'En el tramo en X
                        If y0 < y1 Then
                            ymin = y0
                            ymax = y1
                        Else
                            ymin = y1
                            ymax = y0
                        End If


                        If xmin = xmax And XP = xmax Then               'Caso del vértice sobre la vertical del punto
                            If ymin <= YP And YP <= ymax Then               'Punto sobre vértice
                                Paridad = 0             'Es borde
                                GoTo salir
                            End If                      'La vertical del punto está fuera. No hay intersección
                        End If
                        ' Only edges with xmin < XP <= xmax are counted. This half-open span means
                        ' that where two edges meet at a vertex straight below the point, exactly
                        ' one of them counts, so the crossing is not counted twice. Vertical edges
                        ' never pass this test and only serve the border check above.
                        If XP > xmin Then      'xp no debe ser mayor que xmax porque se tratan los bordes aparte
                            If YP > ymax Then
                                ' The whole edge lies below the point, so the ray going down from
                                ' (XP, YP) crosses it.
                                Paridad = -Paridad      'Hay intersección. Ningún caso de borde
                            Else
                                If YP < ymin Then   'No hay intersección y no es borde
                                    Continue For
                                Else
                                    ' m is the cross product of the edge vector and the vector
                                    ' from (x0, y0) to the point, and |m| divided by the edge
                                    ' length is the point's distance from the edge's line.
                                    ' Squaring both sides avoids a square root. For edge
                                    ' (0,0)-(10,0), point (5, 0.000005) and tolerance 0.00001, m²
                                    ' = 2.5e-9 is less than 100 × 1e-10 = 1e-8, so the point is
                                    ' border.
                                    m = (YP - y0) * (x1 - x0) - (XP - x0) * (y1 - y0)
                                    If m * m < ((x1 - x0) * (x1 - x0) + (y1 - y0) * (y1 - y0)) * tol2 Then 'Punto sobre el borde
                                        Paridad = 0 'Es borde
                                        GoTo salir
                                    Else
                                        ' Once m is flipped for edges that run right to left, m >
                                        ' 0 means the point lies above the edge's line. The edge
                                        ' then passes below it and the downward ray crosses it; m
                                        ' < 0 means the edge passes above.
                                        If x0 > x1 Then m = -m  'Miramos el signo de m
                                        If m > 0 Then
                                            Paridad = -Paridad  'Hay intersección. Si m<0 no hay
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next i
            Next Posicion

        Catch ex As Exception
            modTrazas.ShowInfo("geomShapeLib.PuntoEnPoligono " & ex.Message)
            Throw New Exception("geomShapeLib.PuntoEnPoligono " & ex.Message)
        End Try
salir:
        PuntoEnPoligono = Paridad


    End Function

    ''' <summary>
    ''' matodo que busca si un punto pertenece a un polígono. Si está en el interior del shape
    ''' devuelve true, si está fuera, false. Si cae en el borde lanza una excepción
    ''' </summary>
    ''' <param name="shape">polígono buscado</param>
    ''' <param name="punto">punto a buscar</param>
    ''' <param name="Tolerancia">Tolerancia de búsqueda</param>
    ''' <returns>indica si un punto cae dentro o false si está fuera</returns>
    ''' <remarks></remarks>
    Public Function PuntoEnPoligono(ByVal shape As Polygon, ByVal punto As Point, Optional ByVal Tolerancia As Double = 0.00001) As Boolean
        ' Wrapper for a Polygon: inside gives True and outside gives False. A point within
        ' Tolerancia of the border raises an exception, which the Catch below logs and rethrows
        ' with a prefix. Use the array overload when the border case must be handled.
        Dim resultado As Integer
        Try
            Dim numpartes As Integer = shape.Parts.NumPartes
            Dim NumPuntos As Integer = shape.Parts.NumPuntos
            Dim Partes() As Integer = shape.Parts.Partes
            Dim x() As Double = shape.Parts.X
            Dim y() As Double = shape.Parts.Y

            resultado = PuntoEnPoligono(numpartes, NumPuntos, Partes, x, y, punto.X, punto.Y, Tolerancia)
            Select Case resultado
                Case -1
                    Return True
                Case 1
                    Return False
                Case Else
                    'En la tolerancia. 
                    Throw New Exception("ERROR de programa: Un punto cae en el borde del polígono")
            End Select
        Catch ex As Exception
            modTrazas.ShowInfo("PuntoenPoligono " & ex.Message)
            Throw New Exception("Puntoenpoligono " & ex.Message)
        End Try
    End Function

    '''----------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Función que divide un polígono sujeto (Poligono1) con el polígono ColClip según
    ''' el modo que se indique en el parámetro:
    ''' Diferencia (Sujeto - ColClip). Sólo illas grandes y alejadas de los bordes del sujeto.
    ''' Los poligonos ColClip batiro interiores buscan un hueco encerrado en Sujeto.
    ''' La Función Busca polígonos en ColClip que estén cerrados (vecinos del mismo ID o dentro de
    ''' la elipse de tolerancia. Los vértices de estos polígonos pueden estar demasiado próximos al sujeto 
    ''' y tener puntos exteriores al sujeto que no se detectan después de tramificar. 
    ''' El algoritmo para detectar los puntos dentro (o borde) del sujeto o "Mordiscos" en el sujeto
    ''' tiene serios problemas con los bordes de polígonos sujeto que están dentro de polígonos Clip.
    ''' La coparación de algunos vértices
    ''' de clip sobre el borde DEL SUJETO puede dar error (Son pequeños incrementos en X, Y) salvo que la
    ''' construcción del polígono Sujeto sea exacta. Las rotaciones y translaciones de área llevan a errores.
    ''' Nosotros no comparamos puntos del clip con puntos del Sujeto. Los tramificamos todos juntos.
    ''' Buscamos vértices del sujeto dentro de polígonos del clip mayores que la tolerancia.
    ''' Los vértices del clip sobre el sujeto dan error. Si el polígono es una isla grande y alejada del sujeto
    ''' sólo puede tener puntos del sujeto sobre él por lo que todo es buscar los mordiscos al sujeto
    ''' La ultima prueba para ver si un punto del sujeto cae dentro del clip es ver si los puntos del polígono
    ''' están dentro del sujeto=exterio = 1. Los puntos sobre el borde pueden estar dentro o fuera debido a
    ''' bordes que pasan muy próximos a los límites del sujeto. 
    ''' Las pruebas se hacen con área > precision y con Tolerancia (para detectar permetro <= precision.)
    ''' </summary>
    ''' 
    ''' <param name="Sujeto">Polígono grande del que se van a restar los illas.</param>
    ''' <param name="ColClip">Colección de polígonos de los que se van restar a Sujeto</param>
    ''' <param name="Tolerancia">La distancia Mínima a la que hay que restar los polígonos de ColClip.
    ''' Si hay islas alejadas Sujeto se respeta en su área total y es menor no en las distancia de los vértices
    ''' de Sujeto a las islas y viceversa</param>
    ''' <param name="precision">área mínima de los polígonos a generar. Si el área es menor aunque el perímetro
    ''' sea mayor que la tolerancia no se guarda. Valores muy pequeños generan muchos líneas y puntos de error
    ''' en Sujeto al tramificar en islas dentro o expuestas al borde de la tramificación. Se recomienda 
    ''' Tolerancia = precision.</param>
    ''' 
    ''' <returns>Una colección de polígonos</returns>
    ''' 
    ''' <remarks></remarks>
    '''----------------------------------------------------------------------------------------------------------
    Public Function DiferenciaMultiple(ByVal Sujeto As Polygon,
                                      ByVal ColClip As Collection(Of Polygon),
                                       ByVal Tolerancia As Double, Optional ByVal precision As Double = 0.00005) As Collection(Of Polygon)

        ' Subtracts every piece of ColClip from Sujeto by splitting them all together in a
        ' Tramifica and keeping the faces that fall inside Sujeto and outside every clip. An empty
        ' ColClip gives a collection holding only Sujeto. The result is Nothing when splitting or
        ' face building fails (after a message box), or when any exception is thrown (logged, not
        ' rethrown).
        Dim Tram As Tramifica
        Dim Res As Integer
        Dim NumP1, NumP2 As Integer
        Dim NumPart1, NumPart2 As Integer
        Dim Partes1() As Integer
        Dim X1(), Y1() As Double
        Dim PartesClip() As Integer
        Dim XClip(), YClip() As Double
        Dim shape1, shape2 As Polygon
        Dim Partes2() As Integer
        Dim X2(), Y2() As Double
        Dim cx, cy As Double
        Dim tol As Double
        Dim shClip As Object
        Try


            If ColClip.Count = 0 Then 'sin huecos
                DiferenciaMultiple = New Collection(Of Polygon)
                DiferenciaMultiple.Add(Sujeto)
                Exit Function
            End If

            Tram = New Tramifica
            Tram.Precision = precision
            ' The rounded centre of Sujeto's extent is passed to Tramifica as its origin offset.
            Tram.XOffset = Math.Round(Sujeto.Extent.Center.X)
            Tram.YOffset = Math.Round(Sujeto.Extent.Center.Y)
            ' Sujeto goes in with capped tolerances. A Tolerancia above 0.01 becomes 0.009 for
            ' lines and 0.0099 for points, so with 0.05 the clip pieces are added at 0.05 but
            ' Sujeto at under 0.01. Values of 0.01 and below are used as given. The full
            ' Tolerancia is set again right after Sujeto is added.
            If Tolerancia > 0.01 Then
                Tram.TolLineas = 0.009
                Tram.TolPuntos = 0.0099
            Else
                Tram.TolLineas = Tolerancia
                Tram.TolPuntos = Tolerancia
            End If
            Tram.TolRedondeo = 0.0
            'Espacio para el 1ª Sujeto
            ReDim Partes1(1)
            Partes1(0) = 0
            ReDim X1(100)
            ReDim Y1(100)
            'Leemos el Polígono sujeto sólo los datos de las partes y los puntos del polígono
            Call PoliCreate2(Sujeto, NumPart1, NumP1, Partes1, X1, Y1)
            'Add Polilínea es sólo para guardar los puntos de Sujeto.
            'Puntos iguales en el sujeto los hace una sola
            Res = Tram.AddPoliLinea(TipoLinea.plTramificar, NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
            Tram.TolLineas = Tolerancia
            Tram.TolPuntos = Tolerancia

            'Metemos el resto de polígonos. Puntos iguales los hace entre sí. Con el sujeto menos, si son vértice 
            For Each shClip In ColClip
                ' Elements that are neither Line nor Polygon are read through a late-bound shape
                ' member.
                If TypeOf shClip Is Line Or TypeOf shClip Is Polygon Then
                    PoliCreate2(shClip, NumPart1, NumP1, Partes1, X1, Y1)
                Else
                    PoliCreate2(shClip.shape, NumPart1, NumP1, Partes1, X1, Y1)
                End If
                Res = Tram.AddPoliLinea(TipoLinea.plCorta, NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
            Next

            'tramificamos
            Res = Tram.EjecutaTramificacion()
            If Res <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If
            'sacamos los poligonos sujeto
            'recuperamos los poligonos sujeto. Probamos a buscar sólo los del sujeto. Si no caben todos fallará
            NumPart1 = UBound(Partes1, 0)
            NumP1 = UBound(X1, 0)
            Res = Tram.GetPolilinea(TipoLinea.plTramificada, NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
            If Res = RetornosTramificador.trBufferInsuficiente Then  'Tramificada en + de Numpart + y NumP +
                If NumPart1 > UBound(Partes1, 0) Then
                    ReDim Partes1(NumPart1 + 1)

                End If
                If NumP1 > UBound(X1, 0) Then
                    ReDim X1(NumP1 + 1)
                    ReDim Y1(NumP1 + 1)
                End If
                Res = Tram.GetPolilinea(TipoLinea.plTramificada, NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
            End If
            ' The split subject becomes the reference only if it came back with as many parts as
            ' Sujeto; otherwise, or if reading failed, Sujeto itself is used. Partes2, X2 and Y2
            ' hold this reference for every inside test below.
            If Res = 1 Then
                If NumPart1 = Sujeto.Parts.Count Then
                    shape1 = ShapeCreate2(esriGeometryType.esriGeometryPolygon, NumPart1, NumP1, Partes1, X1, Y1)
                Else
                    shape1 = Sujeto
                End If
            Else
                shape1 = Sujeto
            End If
            ' These buffers are kept apart from Partes1, X1 and Y1 because those are overwritten
            ' by each face read in the loop.
            Partes2 = New Integer(1) {}
            Partes2(0) = 0
            X2 = New Double(100) {}
            Y2 = New Double(100) {}
            'Leemos el Polígono sujeto sólo los datos de las partes y los puntos del polígono
            Call PoliCreate2(shape1, NumPart2, NumP2, Partes2, X2, Y2)


            'construimos los poligonos
            Res = Tram.ConstruyePoligonos(1)
            If Res <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If


            DiferenciaMultiple = New Collection(Of Polygon)
            'Miramos polígono a polígono:RESULTADO
            'Sólo nos interesan los polígonos que quedan fuera de ColClip. Los otros los quitamos
            'ya que la interacción real entre los polígonos se hace en el punto anterior
            'aquí buscamos los vértices internos muy próximos a los poligonos sujeto y clip
            While Res = 1
                NumPart1 = UBound(Partes1, 0)
                NumP1 = UBound(X1, 0)
                Res = Tram.GetPoligono(NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
                If Res = RetornosTramificador.trBufferInsuficiente Then  'Tramificada en + de Numpart + y NumP +
                    If NumPart1 > UBound(Partes1, 0) Then
                        ReDim Partes1(NumPart1 + 1)
                    End If
                    If NumP1 > UBound(X1, 0) Then
                        ReDim X1(NumP1 + 1)
                        ReDim Y1(NumP1 + 1)
                    End If
                    Res = Tram.GetPoligono(NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
                End If
                If Res = 1 Then
                    'Miramos si el centroide está en tolerancia de sujeto
                    CentroideRapidoXY(NumPart1, NumP1, Partes1, X1, Y1, cx, cy, Tolerancia * 2)
                    Dim punto As New Point
                    punto.X = cx
                    punto.Y = cy
                    ' Every inside test below uses at most 0.009, whatever Tolerancia is, while
                    ' CentroideRapidoXY above gets twice the uncapped Tolerancia.
                    If Tolerancia > 0.009 Then
                        tol = 0.009
                    Else
                        tol = Tolerancia
                    End If
                    Dim ResTmp As Integer = PuntoEnPoligono(NumPart2, NumP2, Partes2, X2, Y2, cx, cy, tol)
                    ' A face whose centroid is outside the reference (1) is dropped; inside (-1)
                    ' and border (0) go on to the clip tests.
                    If ResTmp <> 1 Then
                        'Si está dentro de sujeto buscamos si sobrepasa alguno de los huecos responsables
                        'Definir si el resultado dentro de ColClip o no. Miramos en cada poligono de
                        'ColClip si pertenece.
                        Dim dentro As Integer = 1
                        If ResTmp = 0 Then
                            Dim tmp As Polygon = ShapeCreate2(esriGeometryType.esriGeometryPolygon, NumPart1, NumP1, Partes1, X1, Y1)
                            ' 4·Area/Perimeter is a width-like measure: a square of side s gives
                            ' s, and a long strip of width w gives about 2w. With tol 0.009 the
                            ' threshold is 0.0135, and a 10 × 0.005 strip gives 4 × 0.05 / 20.01 ≈
                            ' 0.01. So a face that thin whose centroid sits on the reference
                            ' border is dropped as a sliver.
                            Dim pMuyPeq As Double = 4 * tmp.Area / tmp.Perimeter
                            If pMuyPeq < tol * 1.5 Then
                                dentro = -1
                            End If
                        End If
                        ' Each clip overwrites dentro, and the face is added only if dentro is 1
                        ' when this loop ends. A centroid inside any clip (-1) stops the loop and
                        ' drops the face. A border result (0) that passes the vertex check sets
                        ' dentro back to 1, so only the remaining clips decide.
                        If dentro = 1 Then
                            For Each shClip In ColClip
                                If TypeOf shClip Is Line Or TypeOf shClip Is Polygon Then
                                    shape2 = shClip
                                Else
                                    shape2 = shClip.shape
                                End If
                                Dim j As Integer
                                Dim i As Integer
                                ReDim PartesClip(1)
                                PartesClip(0) = 0
                                ReDim XClip(100)
                                ReDim YClip(100)
                                PoliCreate2(shape2, j, i, PartesClip, XClip, YClip)
                                dentro = PuntoEnPoligono(j, i, PartesClip, XClip, YClip, cx, cy, tol)
                                If dentro = -1 Then 'El centroide está dentro de la ISLA: No quedará hueco
                                    Exit For
                                ElseIf dentro = 0 Then 'cae en el borde de un poligono del clip
                                    'comprobamos si es muy grande
                                    Dim tmp As Polygon = ShapeCreate2(esriGeometryType.esriGeometryPolygon, NumPart1, NumP1, Partes1, X1, Y1)
                                    ' A face on a clip's border that is not thicker than 1.5 × tol
                                    ' is dropped at once. A thicker one stays in play only if
                                    ' every vertex lies inside or on the reference subject and
                                    ' strictly outside this clip.
                                    Dim pMuyPeq As Double = 4 * tmp.Area / tmp.Perimeter
                                    If pMuyPeq > tol * 1.5 Then
                                        Dim exter = True
                                        dentro = 1
                                        For Each parte As Points In tmp.Parts
                                            ' This Exit For leaves only the point loop, so the
                                            ' remaining parts are still walked, but exter never
                                            ' turns back to True.
                                            For Each punt As Point In parte
                                                'Punto fuera del sujeto
                                                If PuntoEnPoligono(NumPart2, NumP2, Partes2, X2, Y2, punt.X, punt.Y, tol) = 1 Then
                                                    exter = False
                                                    Exit For
                                                End If
                                                'Punto no exterior al polígono del clip
                                                If Not PuntoEnPoligono(j, i, PartesClip, XClip, YClip, punt.X, punt.Y, tol) = 1 Then
                                                    exter = False
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                        If Not exter Then
                                            dentro = -1
                                            Exit For    'for Each shClip
                                        End If 'error punto sobre borde
                                    Else ' pMuyPeq <= tol bucle halls
                                        dentro = -1
                                        Exit For
                                    End If '  pMuyPeq > tol bucle halls
                                End If
                            Next
                        End If 'Dentro
                        ' The face is rebuilt from the buffers now because the next GetPoligono
                        ' overwrites them.
                        If dentro = 1 Then
                            shape2 = ShapeCreate2(esriGeometryType.esriGeometryPolygon, NumPart1, NumP1, Partes1, X1, Y1)
                            DiferenciaMultiple.Add(shape2)

                        End If
                    End If
                End If
            End While


        Catch ex As Exception
            ' Errors end here: they are logged and Nothing is returned without rethrowing.
            DiferenciaMultiple = Nothing
            modTrazas.ShowInfo("DiferenciaPoligonos " & ex.Message)
        Finally
            If Not Tram Is Nothing Then
                Tram = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same algorithm as the overload above, for an untyped Collection whose elements are Line,
    ''' Polygon, or any object with a shape member read late-bound. The two bodies are alike line
    ''' for line, so a change to one needs mirroring in the other.
    ''' </summary>
    Public Function DiferenciaMultiple(ByVal Sujeto As Polygon,
                                      ByVal ColClip As Collection,
                                       ByVal Tolerancia As Double, Optional ByVal precision As Double = 0.00005) As Collection

        Dim Tram As Tramifica
        Dim Res As Integer
        Dim NumP1, NumP2 As Integer
        Dim NumPart1, NumPart2 As Integer
        Dim Partes1() As Integer
        Dim X1(), Y1() As Double
        Dim PartesClip() As Integer
        Dim XClip(), YClip() As Double
        Dim shape1, shape2 As Polygon
        Dim Partes2() As Integer
        Dim X2(), Y2() As Double
        Dim cx, cy As Double
        Dim tol As Double
        Dim shClip As Object
        Try


            If ColClip.Count = 0 Then 'sin huecos
                DiferenciaMultiple = New Collection()
                DiferenciaMultiple.Add(Sujeto)
                Exit Function
            End If

            Tram = New Tramifica
            Tram.Precision = precision
            Tram.XOffset = Math.Round(Sujeto.Extent.Center.X)
            Tram.YOffset = Math.Round(Sujeto.Extent.Center.Y)
            If Tolerancia > 0.01 Then
                Tram.TolLineas = 0.009
                Tram.TolPuntos = 0.0099
            Else
                Tram.TolLineas = Tolerancia
                Tram.TolPuntos = Tolerancia
            End If
            Tram.TolRedondeo = 0.0
            'Espacio para el 1ª Sujeto
            ReDim Partes1(1)
            Partes1(0) = 0
            ReDim X1(100)
            ReDim Y1(100)
            'Leemos el Polígono sujeto sólo los datos de las partes y los puntos del polígono
            Call PoliCreate2(Sujeto, NumPart1, NumP1, Partes1, X1, Y1)
            'Add Polilínea es sólo para guardar los puntos de Sujeto.
            'Puntos iguales en el sujeto los hace una sola
            Res = Tram.AddPoliLinea(TipoLinea.plTramificar, NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
            Tram.TolLineas = Tolerancia
            Tram.TolPuntos = Tolerancia

            'Metemos el resto de polígonos. Puntos iguales los hace entre sí. Con el sujeto menos, si son vértice 
            For Each shClip In ColClip
                If TypeOf shClip Is Line Or TypeOf shClip Is Polygon Then
                    PoliCreate2(shClip, NumPart1, NumP1, Partes1, X1, Y1)
                Else
                    PoliCreate2(shClip.shape, NumPart1, NumP1, Partes1, X1, Y1)
                End If
                Res = Tram.AddPoliLinea(TipoLinea.plCorta, NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
            Next

            'tramificamos
            Res = Tram.EjecutaTramificacion()
            If Res <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If
            'sacamos los poligonos sujeto
            'recuperamos los poligonos sujeto. Probamos a buscar sólo los del sujeto. Si no caben todos fallará
            NumPart1 = UBound(Partes1, 0)
            NumP1 = UBound(X1, 0)
            Res = Tram.GetPolilinea(TipoLinea.plTramificada, NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
            If Res = RetornosTramificador.trBufferInsuficiente Then  'Tramificada en + de Numpart + y NumP +
                If NumPart1 > UBound(Partes1, 0) Then
                    ReDim Partes1(NumPart1 + 1)

                End If
                If NumP1 > UBound(X1, 0) Then
                    ReDim X1(NumP1 + 1)
                    ReDim Y1(NumP1 + 1)
                End If
                Res = Tram.GetPolilinea(TipoLinea.plTramificada, NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
            End If
            If Res = 1 Then
                If NumPart1 = Sujeto.Parts.Count Then
                    shape1 = ShapeCreate2(esriGeometryType.esriGeometryPolygon, NumPart1, NumP1, Partes1, X1, Y1)
                Else
                    shape1 = Sujeto
                End If
            Else
                shape1 = Sujeto
            End If
            Partes2 = New Integer(1) {}
            Partes2(0) = 0
            X2 = New Double(100) {}
            Y2 = New Double(100) {}
            'Leemos el Polígono sujeto sólo los datos de las partes y los puntos del polígono
            Call PoliCreate2(shape1, NumPart2, NumP2, Partes2, X2, Y2)

            'construimos los poligonos
            Res = Tram.ConstruyePoligonos(1)
            If Res <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If


            DiferenciaMultiple = New Collection()
            'Miramos polígono a polígono:RESULTADO
            'Sólo nos interesan los polígonos que quedan fuera de ColClip. Los otros los quitamos
            'ya que la interacción real entre los polígonos se hace en el punto anterior
            'aquí buscamos los vértices internos muy próximos a los poligonos sujeto y clip
            While Res = 1
                NumPart1 = UBound(Partes1, 0)
                NumP1 = UBound(X1, 0)
                Res = Tram.GetPoligono(NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
                If Res = RetornosTramificador.trBufferInsuficiente Then  'Tramificada en + de Numpart + y NumP +
                    If NumPart1 > UBound(Partes1, 0) Then
                        ReDim Partes1(NumPart1 + 1)
                    End If
                    If NumP1 > UBound(X1, 0) Then
                        ReDim X1(NumP1 + 1)
                        ReDim Y1(NumP1 + 1)
                    End If
                    Res = Tram.GetPoligono(NumPart1, NumP1, Partes1(0), X1(0), Y1(0))
                End If
                If Res = 1 Then
                    'Miramos si el centroide está en tolerancia de sujeto
                    CentroideRapidoXY(NumPart1, NumP1, Partes1, X1, Y1, cx, cy, Tolerancia * 2)
                    Dim punto As New Point
                    punto.X = cx
                    punto.Y = cy
                    If Tolerancia > 0.009 Then
                        tol = 0.009
                    Else
                        tol = Tolerancia
                    End If
                    Dim ResTmp As Integer = PuntoEnPoligono(NumPart2, NumP2, Partes2, X2, Y2, cx, cy, tol)
                    If ResTmp <> 1 Then
                        'Si está dentro de sujeto buscamos si sobrepasa alguno de los huecos responsables
                        'Definir si el resultado dentro de ColClip o no. Miramos en cada poligono de
                        'ColClip si pertenece.
                        Dim dentro As Integer = 1
                        If ResTmp = 0 Then
                            Dim tmp As Polygon = ShapeCreate2(esriGeometryType.esriGeometryPolygon, NumPart1, NumP1, Partes1, X1, Y1)
                            Dim pMuyPeq As Double = 4 * tmp.Area / tmp.Perimeter
                            If pMuyPeq < tol * 1.5 Then
                                dentro = -1
                            End If
                        End If
                        If dentro = 1 Then
                            For Each shClip In ColClip
                                If TypeOf shClip Is Line Or TypeOf shClip Is Polygon Then
                                    shape2 = shClip
                                Else
                                    shape2 = shClip.shape
                                End If
                                Dim j As Integer
                                Dim i As Integer
                                ReDim PartesClip(1)
                                PartesClip(0) = 0
                                ReDim XClip(100)
                                ReDim YClip(100)
                                PoliCreate2(shape2, j, i, PartesClip, XClip, YClip)
                                dentro = PuntoEnPoligono(j, i, PartesClip, XClip, YClip, cx, cy, tol)
                                If dentro = -1 Then 'El centroide está dentro de la ISLA: No quedará hueco
                                    Exit For
                                ElseIf dentro = 0 Then 'cae en el borde de un poligono del clip
                                    'comprobamos si es muy grande
                                    Dim tmp As Polygon = ShapeCreate2(esriGeometryType.esriGeometryPolygon, NumPart1, NumP1, Partes1, X1, Y1)
                                    Dim pMuyPeq As Double = 4 * tmp.Area / tmp.Perimeter
                                    If pMuyPeq > tol * 1.5 Then
                                        Dim exter = True
                                        dentro = 1
                                        For Each parte As Points In tmp.Parts
                                            For Each punt As Point In parte
                                                'Punto fuera del sujeto
                                                If PuntoEnPoligono(NumPart2, NumP2, Partes2, X2, Y2, punt.X, punt.Y, tol) = 1 Then
                                                    exter = False
                                                    Exit For
                                                End If
                                                'Punto no exterior al polígono del clip
                                                If Not PuntoEnPoligono(j, i, PartesClip, XClip, YClip, punt.X, punt.Y, tol) = 1 Then
                                                    exter = False
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                        If Not exter Then
                                            dentro = -1
                                            Exit For    'for Each shClip
                                        End If 'error punto sobre borde
                                    Else ' pMuyPeq <= tol bucle halls
                                        dentro = -1
                                        Exit For
                                    End If '  pMuyPeq > tol bucle halls
                                End If
                            Next
                        End If 'Dentro
                        If dentro = 1 Then
                            shape2 = ShapeCreate2(esriGeometryType.esriGeometryPolygon, NumPart1, NumP1, Partes1, X1, Y1)
                            DiferenciaMultiple.Add(shape2)

                        End If
                    End If
                End If
            End While


        Catch ex As Exception
            DiferenciaMultiple = Nothing
            modTrazas.ShowInfo("DiferenciaPoligonos " & ex.Message)
        Finally
            If Not Tram Is Nothing Then
                Tram = Nothing
            End If
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Función que une las partes de una colección de shapes, en un shape único
    ''' </summary>
    ''' <param name="ColPol">Colección de shapes</param>
    ''' <returns>Polygon con todas las partes de la colección</returns>
    ''' <remarks></remarks>
    Public Function UnePartesPoligonos(ByVal ColPol As Collection) As Polygon
        ' Parts are concatenated and no union is computed, so overlapping or touching parts stay
        ' separate rings. An element that is not a Polygon, or any other exception, makes the
        ' function return Nothing.
        Dim PolUnido As Polygon
        Dim Pol As Polygon
        Dim parte As Points
        Try
            PolUnido = New Polygon
            For Each Pol In ColPol
                For Each parte In Pol.Parts
                    PolUnido.Parts.Add(parte)
                Next

            Next
            UnePartesPoligonos = PolUnido
        Catch ex As Exception
            UnePartesPoligonos = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Función que devuelve un shape con los puntos de todas las partes de shape
    ''' separados por NoData en el caso de los polígonos comprueba que la primera y última
    '''coordenada sean iguales y de lo contrario las añade para cerrar el poligono
    ''' </summary>
    ''' <param name="Shape">Poligono o polilinea</param>
    ''' <param name="NumPartes">Numero de partes devuelto</param>
    ''' <param name="NumPuntos">Número de Puntos devuelto</param>
    ''' <param name="Partes">Array con las partes de 0 a NumPartes -1 devuelto</param>
    ''' <param name="X">array con los valores de X en la posicion fija les la parte</param>
    ''' <param name="Y">array con los valores de Y en la posicion fija les la parte</param>
    ''' <returns>Variant, 0 si ha ido bien cualquier valor inferior error</returns>
    ''' <remarks></remarks>
    Public Function PoliCreate2(ByVal Shape As [Object], ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double)
        ' Flattens Shape into the layout PuntoEnPoligono and Tramifica take: Partes(k) is the
        ' first index of part k in X and Y. Parts with fewer than 2 points are skipped and not
        ' counted. For polygons the first point of each part is appended again at its end, whether
        ' or not the part is already closed. For example, parts of 4 and 5 points give NumPuntos =
        ' 11 and Partes = {0, 5}. The result is 0, or -2998 after a message box on any exception.
        Try
            'Partes: Lista acumulada en primer candidato de inicios de las partes. Numero de inicialiaciones = numPartes:partes iniciales parta uso y liberar como objeto
            Dim Parte As Points
            Dim tipoShape As Integer
            Dim numPtosParte As Integer
            Dim punto As Point
            tipoShape = Shape.ShapeType
            numPtosParte = 2
            NumPartes = Shape.Parts.Count
            NumPuntos = 0
            Dim partesShape As Parts = Shape.parts
            For Each Parte In partesShape
                If Parte.Count >= numPtosParte Then
                    NumPuntos = NumPuntos + Parte.Count
                Else
                    NumPartes = NumPartes - 1
                End If
            Next
            If tipoShape = esriGeometryType.esriGeometryPolygon Then NumPuntos = NumPuntos + NumPartes
            'Polígonos repetimos el primero

            If NumPartes > UBound(Partes, 0) Then ReDim Partes(NumPartes + 1)
            If NumPuntos > UBound(X, 0) Then
                ReDim X(NumPuntos + 1)
                ReDim Y(NumPuntos + 1)
            End If
            NumPuntos = 0
            NumPartes = 0
            ' This pass must skip exactly the same short parts as the counting pass so that the
            ' sizes match.
            For Each Parte In partesShape
                If Parte.Count >= numPtosParte Then
                    Partes(NumPartes) = NumPuntos
                    NumPartes = NumPartes + 1
                    For Each punto In Parte
                        X(NumPuntos) = punto.X
                        Y(NumPuntos) = punto.Y
                        NumPuntos = NumPuntos + 1
                    Next
                    If tipoShape = esriGeometryType.esriGeometryPolygon Then
                        punto = Parte(0)
                        X(NumPuntos) = punto.X
                        Y(NumPuntos) = punto.Y
                        NumPuntos = NumPuntos + 1
                    End If
                End If
            Next
            Return 0
        Catch ex As Exception
            MessageBox.Show("Error en PoliCreate2 " & ex.Message)
            Return -2998

        End Try

    End Function


End Module
