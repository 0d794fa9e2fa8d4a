' Grows or shrinks a polygon, polyline or rectangle by a distance and returns the result as a
' Polygon. When Tipo is 3, PoliExpand first offsets every vertex with ShapeParalela. It then hands
' that ring to a Tramifica instance in a fixed order (add, execute, build, then read polygons) and
' keeps only the pieces that lie near the input. Any other Tipo unions buffers built around each
' segment (and around each vertex when Tipo is 1) through UnePoligonos. For a negative distance on
' a polygon, that union is then subtracted from the input. FiltroRapido compacts flat coordinate
' arrays in place, dropping vertices that lie within a tolerance of the chord between kept
' vertices.
Imports CatObjects
Imports ValidaCU1.Tramificador

Partial Public Module GeomShapeLib
    ''' <summary>
    ''' A negative Buffer shrinks the shape. On any trapped error, or a failed step of the Tramifica
    ''' or union path, PoliExpand shows a message and returns Nothing.
    ''' </summary>
    Public Function PoliExpand(ByVal Tipo As Integer, ByVal Buffer As Double, ByVal TipoShape As Integer, ByVal Poligono As Object, Optional ByVal tolerancia As Double = 0.001, Optional precision As Double = 5.0E-05) As Polygon
        Dim aColl As Collection
        Dim t As Tramifica
        Dim Parcial As Polygon
        Dim aPartes As Points
        Dim aPunto As Point

        Dim NumPartes As Integer
        Dim NumPuntos As Integer
        Dim Partes() As Integer
        Dim X() As Double
        Dim Y() As Double

        Dim cx As Double
        Dim cy As Double

        Dim DimInicial As Integer
        Dim salida As Integer

        'La clase Tramifica deja como está el polígono de entrada (no lo transforma a poligono minimo como antes),
        'aunque haya errores de topología
        On Error GoTo ErrorHandler
        ' Tipo 3 builds the offset directly from displaced vertices, then lets Tramifica split any
        ' self-crossings into separate polygons.
        If Tipo = 3 Then
            Parcial = ShapeParalela(Poligono, Buffer)
            t = New Tramifica

            t.Precision = precision
            ' The rounded centre of the input extent is passed to Tramifica as its coordinate
            ' offset.
            t.XOffset = Math.Round(Poligono.Extent.center.X)
            t.YOffset = Math.Round(Poligono.Extent.center.Y)
            t.TolLineas = tolerancia
            t.TolPuntos = tolerancia
            t.TolRedondeo = 0.0
            ' The arrays start small and are only enlarged inside the read loop below when
            ' GetPoligono reports ERR_SIZEOVERFLOW.
            ReDim Partes(0 To 1)
            Partes(0) = 0
            DimInicial = 100
            ReDim X(0 To DimInicial)
            ReDim Y(0 To DimInicial)
            PoliCreate2(Parcial, NumPartes, NumPuntos, Partes, X, Y)
            ' Only the first element of each array is passed, so AddPoliLinea receives each array
            ' by its start.
            salida = t.AddPoliLinea(TramificadorTipos.POLIGONO, NumPartes, NumPuntos, Partes(0), X(0), Y(0))
            ' A result other than 1 from execution or construction aborts the whole expansion.
            salida = t.EjecutaTramificacion()
            If Not salida = 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede expandir polígono")
                GoTo ErrorHandler
            End If
            salida = t.ConstruyePoligonos(1)

            If Not salida = 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                GoTo ErrorHandler
            End If
            PoliExpand = New Polygon
            ' Each call returns one built polygon with result 1, and the loop ends on the first
            ' other result. NumPartes and NumPuntos go in as the current upper bounds of the
            ' arrays.
            While salida = 1
                NumPartes = UBound(Partes, 0)
                NumPuntos = UBound(X, 0)
                salida = t.GetPoligono(NumPartes, NumPuntos, Partes(0), X(0), Y(0))
                ' On overflow the arrays are resized from the counts the call left in NumPartes
                ' and NumPuntos, and the same polygon is requested once more. For example,
                ' NumPuntos = 250 against an upper bound of 100 makes X and Y 0 To 251. ReDim
                ' drops the old contents, which is harmless because they are fetched again.
                If salida = TramificadorErroles.ERR_SIZEOVERFLOW Then
                    If NumPartes > UBound(Partes, 0) Then ReDim Partes(0 To NumPartes + 1)
                    If NumPuntos > UBound(X, 0) Then
                        ReDim X(0 To (NumPuntos + 1))
                        ReDim Y(0 To (NumPuntos + 1))
                    End If
                    salida = t.GetPoligono(NumPartes, NumPuntos, Partes(0), X(0), Y(0))
                End If
                If salida = 1 Then ' el 1 de getpoligono es OK
                    ' cx and cy receive an approximate centre of the polygon just read, computed
                    ' with twice the distance as a parameter.
                    CentroideRapidoXY(NumPartes, NumPuntos, Partes, X, Y, cx, cy, Math.Abs(2 * Buffer)) 'el CentroideRapidoXY M6-204 ...chapuza usa el extent

                    Dim Centro As New Point
                    Dim PoliPart As Polygon

                    Centro.X = cx : Centro.Y = cy
                    If TypeOf Poligono Is Polygon Then
                        aPunto = get_CentroideRapido(CType(Poligono, Polygon), tolerancia)
                    Else
                        aPunto = Nothing
                    End If
                    PoliPart = CType(ShapeCreate2(23, NumPartes, NumPuntos, Partes, X, Y), Polygon)
                    ' para que funcione el alone / !!!!con el Centroide del mapshape hay q comprobar DistanceTo(Centro) < Buffer!!!
                    If Poligono.DistanceTo(Centro) < Math.Abs(Buffer) OrElse Not (aPunto Is Nothing) AndAlso PoliPart.IsPointIn(aPunto) Then
                        ' Pieces narrower or shorter than |Buffer| are discarded whole.
                        If (PoliPart.Extent.Width > Math.Abs(Buffer)) And (PoliPart.Extent.Height > Math.Abs(Buffer)) Then
                            Dim APart As Points
                            For Each APart In PoliPart.Parts
                                Dim abuff As Double
                                abuff = CalculaArea(APart)
                                If abuff < 0 Then
                                    abuff = -abuff 'debe ser positiva
                                End If
                                ' Slivers are dropped. With Buffer 2 and a part extent of 10 by 3,
                                ' the part's absolute area must exceed both 20 and 6.
                                If abuff > (Math.Abs(Buffer) * APart.Extent.Width) And abuff > Math.Abs(Buffer) * APart.Extent.Height Then
                                    ' Each kept part is closed by repeating its first point when
                                    ' its ends are more than 0.001 apart.
                                    If APart(APart.Count - 1).DistanceTo(APart(0)) > 0.001 Then
                                        APart.Add(APart(0), "")
                                    End If
                                    PoliExpand.Parts.Add(APart, "")
                                End If
                            Next
                        End If 'añadida la condición de ser mayor que el buffer: da oscilaciones para polígonos estrechos
                    End If
                End If
            End While
            ' If every piece was rejected, the raw offset ring from ShapeParalela is returned
            ' instead.
            If PoliExpand.Parts.Count = 0 Then PoliExpand = Parcial
            ' A positive distance that lost area, or a negative one that gained area, is redone
            ' with Tipo 0. That reruns the buffer-union path using segment buffers only.
            If (Buffer > 0 And PoliExpand.Area < Poligono.area) Or (Buffer < 0 And PoliExpand.Area > Poligono.area) Then
                Return PoliExpand(0, Buffer, TipoShape, Poligono, tolerancia, precision)
            Else
                Exit Function
            End If
        Else
            aColl = New Collection
        End If

        ' Polylines use the signed Buffer for every segment. With Tipo 1, disc buffers are also
        ' added at every vertex, including the last one.
        If TipoShape = ShapeType.POLYLINE Then
            For Each aPartes In Poligono.Parts
                For i = 0 To aPartes.Count - 2
                    aColl.Add(segment_buffer(Buffer, aPartes(i), aPartes(i + 1)), "", "")
                    If Tipo = 1 Then aColl.Add(point_buffer(Buffer, aPartes(i)), "", "")
                Next
                If Tipo = 1 Then
                    aColl.Add(point_buffer(Buffer, aPartes(aPartes.Count - 1)), "", "")
                End If
            Next
        ElseIf TipoShape = ShapeType.RECTANGLE Then 'convierte rectangulo en poligono
            'es complicado hacer un buffer de un rectangulo por tanto lo hace de su extension en forma de poligono
            Return PoliExpand(Tipo, Buffer, ShapeType.POLYGON, ExtentAsPolygon(Poligono))
        Else
            ' Polygon rings are buffered with the absolute distance, and the closing segment from
            ' the last point to the first is added explicitly.
            Dim bffr As Double
            bffr = Math.Abs(Buffer)
            For Each aPartes In Poligono.Parts
                For i = 0 To aPartes.Count - 2
                    aColl.Add(segment_buffer(bffr, aPartes(i), aPartes(i + 1)), "", "")
                    If Tipo = 1 Then aColl.Add(point_buffer(bffr, aPartes(i)), "", "")
                Next
                aColl.Add(segment_buffer(bffr, aPartes(aPartes.Count - 1), aPartes(0)), "", "")
                If Tipo = 1 Then aColl.Add(point_buffer(bffr, aPartes(aPartes.Count - 1)), "", "")
            Next
            ' A positive distance adds the polygon itself so that the union also covers the
            ' interior. A negative one keeps only the band, which is subtracted further down.
            If Buffer > 0 Then aColl.Add(Poligono, "", "")
        End If

        ' UnePoligonos returning Nothing is treated as a failure.
        aColl = UnePoligonos(aColl, tolerancia, precision)
        If aColl Is Nothing Then GoTo ErrorHandler
        ' The first merged polygon becomes the result, and the parts of every other merged polygon
        ' are appended to it.
        PoliExpand = aColl.Item(1)
        If aColl.Count > 1 Then
            For i = 2 To aColl.Count
                For Each aPartes In CType(aColl.Item(i), Polygon).Parts
                    PoliExpand.Parts.Add(aPartes, "")
                Next
            Next
        End If
        ' Shrinking a polygon takes the input minus the band around its edges. A polyline with a
        ' negative distance returns the union as it stands.
        If Buffer < 0 Then
            If TipoShape = ShapeType.POLYGON Then _
                Return PoliOper(ValidaCU1.PoliOperation.DIF, tolerancia, CType(Poligono, Polygon), PoliExpand)
        End If
        Exit Function
ErrorHandler:
        ShowInfo("Error de programa en PoliExpand")
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a new Polygon or Line whose parts are the input parts with each vertex displaced
    ''' sideways by Distancia, and Nothing for any other type or on error.
    ''' </summary>
    Public Function ShapeParalela(ByVal nShape As Object, ByVal Distancia As Double) As Object
        On Error GoTo ErrorHandler
        Dim pTolerance = 0.0001
        Dim nPart As Points
        Dim nPuntos As Points
        Dim aFirstPart As Point
        Dim Paralela As Points
        Dim nParts As Parts
        Dim p0 As Point
        Dim p1 As Point
        Dim p2 As Point
        Dim t1 As Point
        Dim t2 As Point
        Dim t As Point
        Dim n As Double
        Dim nx As Point
        Dim ny As Point
        Dim newPoint As Point

        If TypeOf nShape Is Polygon Then
            ShapeParalela = New Polygon
        ElseIf TypeOf nShape Is Line Then
            ShapeParalela = New Line
        Else
            Return Nothing
        End If
        nParts = nShape.Parts
        For Each nPuntos In nParts
            ' Each part is first filtered with a tolerance of 0.0001 before offsetting.
            nPart = FiltroRapido(nPuntos, pTolerance) 'hay que dejar un único punto y quitar duplicados
            Paralela = New Points
            Dim NumPuntos As Int32 = nPart.Count - 1
            For i = 0 To NumPuntos
                p1 = nPart.Item(i)
                newPoint = New Point
                ' For the first vertex, the previous neighbour is the last point, or the
                ' second-to-last when the ring repeats its first point. An open line uses the
                ' vertex itself, giving a zero direction so that only the outgoing edge counts.
                If (i = 0) Then
                    p0 = nPart.Item(NumPuntos)
                    If p0.DistanceTo(p1) < 0.0000001 Then
                        p0 = nPart.Item(NumPuntos - 1)
                    Else
                        If TypeOf nShape Is Polygon Then 'the first and last points of line lets are the same 
                            p0 = nPart.Item(NumPuntos)
                        Else
                            p0 = p1
                        End If
                    End If
                Else
                    p0 = nPart.Item(i - 1)
                End If
                ' The last vertex mirrors the first: its next neighbour wraps to the start of a
                ' polygon ring, and on an open line it uses the vertex itself.
                If (i = NumPuntos) Then
                    p2 = nPart.Item(0)
                    If p2.DistanceTo(p1) < 0.0000001 Then
                        p2 = nPart.Item(1)
                    Else
                        If TypeOf nShape Is Polygon Then
                            p2 = nPart.Item(0)
                        Else
                            p2 = p1
                        End If
                    End If
                Else
                    p2 = nPart.Item(i + 1)
                End If
                t1 = New Point
                t1.X = p0.X - p1.X
                t1.Y = p0.Y - p1.Y
                n = Math.Sqrt(t1.X * t1.X + t1.Y * t1.Y)
                If n > 0.0000000001 Then
                    t1.X = t1.X / n
                    t1.Y = t1.Y / n
                Else
                    t1.X = 0
                    t1.Y = 0
                End If
                t2 = New Point
                t2.X = p2.X - p1.X
                t2.Y = p2.Y - p1.Y
                n = Math.Sqrt(t2.X * t2.X + t2.Y * t2.Y)
                If n > 0.0000000001 Then
                    t2.X = t2.X / n
                    t2.Y = t2.Y / n
                Else
                    t2.X = 0
                    t2.Y = 0
                End If
                ' nx and ny are the unit normals, on the same side, of the incoming and outgoing
                ' edges. t is their normalised sum, the bisector direction.
                nx = New Point
                ny = New Point
                nx.X = -t1.Y
                nx.Y = t1.X
                ny.X = t2.Y
                ny.Y = -t2.X
                t = New Point
                t.X = nx.X + ny.X
                t.Y = nx.Y + ny.Y
                n = Math.Sqrt(t.X * t.X + t.Y * t.Y)
                ' Dividing t by its cosine with an edge normal keeps both offset edges exactly
                ' Distancia away. At a right angle the cosine is about 0.707, so the vertex moves
                ' 1.414 times Distancia. The 0.1 floor caps the move at ten times Distancia for
                ' near-reversals. If the normals cancel, t is left unscaled and the vertex barely
                ' moves.
                If n >= 0.0000000001 Then
                    t.X = t.X / n
                    t.Y = t.Y / n
                    If (nx.X <> 0) Or (nx.Y <> 0) Then
                        n = t.X * nx.X + t.Y * nx.Y
                    Else
                        n = t.X * ny.X + t.Y * ny.Y
                    End If
                    If n < 0 Then
                        Console.WriteLine("pepe")
                    End If
                    If (n < 0.1) Then
                        n = 0.1 'Por si es 180 grados o casi.
                    End If
                    t.X = t.X / n
                    t.Y = t.Y / n
                End If

                newPoint = New Point
                ' The point is moved against the normals, so which side grows depends on the
                ' winding of the part.
                newPoint.X = p1.X - Distancia * t.X
                newPoint.Y = p1.Y - Distancia * t.Y
                Paralela.Add(newPoint, "")
                newPoint = Nothing
            Next i
            ' Polygon parts are closed if the first and last offset points differ by more than
            ' 0.000001.
            If TypeOf nShape Is Polygon Then 'close the line 
                aFirstPart = Paralela.Item(0)
                If aFirstPart.DistanceTo(Paralela.Item(Paralela.Count - 1)) > 0.000001 Then 'deberia coincidir en el primero y ultimo punto

                    newPoint = New Point
                    newPoint.X = aFirstPart.X
                    newPoint.Y = aFirstPart.Y
                    Paralela.Add(newPoint, "")
                    newPoint = Nothing
                End If
            End If
            ShapeParalela.Parts.Add(Paralela)
            Paralela = Nothing
        Next nPuntos

        Exit Function
ErrorHandler:
        ShowInfo("ShapeLib.ShapeParalela")
        Return Nothing
    End Function

    ''' <summary>
    ''' Works in place: surviving points are shifted down in X and Y, each Partes entry is rewritten
    ''' to its part's new start, and NumPuntos becomes the compacted total. NumPartes is unchanged.
    ''' </summary>
    Public Sub FiltroRapido(ByRef NumPartes As Integer, ByRef NumPuntos As Integer, _
             ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double, ByVal Tolerancia As Double)
        'Sólo debe utilizarse en tratamiento de líneas

        'Rellena los xbuffer y Ybuffer, punto a punto desechando los que están por debajo de 10 milimetros (configurable TolPunto)
        Dim i As Integer, v As Integer, c As Integer, next_v As Integer, end_v As Integer
        Dim max_dev_sqr As Boolean
        Dim bdx As Double, bdy As Double, tol_sqr_v As Double
        Dim k As Integer
        Dim SumProd As Double

        Try
            v = 0
            For i = 1 To NumPartes
                ' The part's old start is read before its entry is overwritten. The write index v
                ' never exceeds the read index c, so nothing is overwritten before it is read.
                c = Partes(i - 1)
                If i = NumPartes Then
                    end_v = NumPuntos - 1
                Else
                    end_v = Partes(i) - 1
                End If
                Partes(i - 1) = v
                While c < end_v
                    X(v) = X(c)
                    Y(v) = Y(c)
                    v = v + 1
                    next_v = c + 1
                    max_dev_sqr = False
                    ' The chord from anchor c is stretched one vertex at a time. SumProd is the
                    ' cross product, so comparing its square with Tolerancia squared times the
                    ' chord length squared tests whether a point's perpendicular distance exceeds
                    ' Tolerancia.
                    While next_v < end_v
                        next_v = next_v + 1
                        bdx = X(next_v) - X(c)
                        bdy = Y(next_v) - Y(c)
                        tol_sqr_v = Tolerancia * Tolerancia * (bdx * bdx + bdy * bdy)
                        For k = c + 1 To next_v - 1
                            SumProd = ((X(k) - X(c)) * bdy) - ((Y(k) - Y(c)) * bdx)
                            If (SumProd * SumProd > tol_sqr_v) Then
                                max_dev_sqr = True
                                GoTo next_vertice
                            End If
                        Next
                    End While
next_vertice:
                    ' Reaching the part's end writes the end point, plus the vertex just before it
                    ' if that last stretch failed. Otherwise the last vertex that still fitted
                    ' becomes the new anchor. For example, (0,0),(1,0.0001),(2,0) with tolerance
                    ' 0.001 keeps only the two ends.
                    If (next_v = end_v) Then
                        If max_dev_sqr Then
                            X(v) = X(next_v - 1)
                            Y(v) = Y(next_v - 1)
                            v = v + 1
                        End If
                        X(v) = X(next_v)
                        Y(v) = Y(next_v)
                        v = v + 1
                        c = end_v
                    Else
                        c = next_v - 1
                    End If
                End While
            Next
            NumPuntos = v
        Catch ex As Exception
            ShowInfo("geomShapelib.FiltroRapido " & ex.Message)
            Throw New Exception("geomShapelib.FiltroRapido " & ex.Message)
        End Try
    End Sub

End Module
