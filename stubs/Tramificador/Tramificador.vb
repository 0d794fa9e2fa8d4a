' Stand-in for the native Windows library "tramificador", which CatObjects' Tramificador/Tramifica.vb
' bound through 23 Declare statements. Written in VB from what Tramifica and its callers need, it does
' the work itself and hands the noding, the polygonizing and the search for dangles on to NuGet's
' NetTopologySuite. Exportaciones holds the functions under the names and signatures Tramifica
' declared them with (mvarX for the export X, BorraObjetoTramificador for BorraObjeto); a handle is
' the key of a Motor in a table.
'  - AddPoliLinea keeps a polyline with its TTGGSS code, its parts (Partes holds each part's first
'    index in X and Y) and the TolPuntos and TolLineas then in force. Coordinates are kept relative
'    to the offsets in force at the first polyline, rounded to TolRedondeo when that is not 0.
'  - EjecutaTramificacion fits each polyline, in the order added, to those before it: a vertex
'    within its TolPuntos of an earlier vertex (or of one of its own) takes that vertex, else one
'    within TolLineas of an earlier segment moves onto it, and earlier vertices within TolLineas of
'    its segments become vertices of it. The first polyline stays as it is when PrimeraLineaRigida
'    is set. NTS's SnappingNoder (tolerance Precision) then nodes them all. Equal pieces make one
'    tramo whose code is the Or of their polylines' codes, and pieces are joined through nodes
'    where just two pieces of one code meet.
'  - ConstruyePoligonos(Mascara) builds, with NTS's Polygonizer, the closed polygons (with holes,
'    of area not below Precision, largest first) and the dangles of the tramos whose code shares a
'    bit with Mascara (0: every tramo), after a tramificación if none has been run.
'  - The Get functions give one result a call: 1, then 0 when there are no more. When the caller's
'    buffers (their room comes in NumPartes and NumPuntos) are too small they answer -3000 with the
'    sizes needed. Rings are closed, outer rings clockwise and holes anticlockwise.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports NetTopologySuite.Algorithm
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Index.Quadtree
Imports NetTopologySuite.Noding
Imports NetTopologySuite.Noding.Snap
Imports NetTopologySuite.Operation.Polygonize

Namespace LibTramificador

    Public Module Exportaciones

        ''' <summary>The library's return codes.</summary>
        Public Enum Retorno
            BufferInsuficiente = -3000
            Fallo = -1
            Fin = 0
            OK = 1
        End Enum

        Private ReadOnly Objetos As New Dictionary(Of Integer, Motor)
        Private Ultimo As Integer

        Private Function Obj(objeto As IntPtr) As Motor
            Dim m As Motor = Nothing
            SyncLock Objetos
                Objetos.TryGetValue(objeto.ToInt32(), m)
            End SyncLock
            Return m
        End Function

        Private Function Fija(objeto As IntPtr, accion As Action(Of Motor)) As Integer
            Dim m = Obj(objeto)
            If m Is Nothing Then Return Retorno.Fallo
            accion(m)
            Return Retorno.OK
        End Function

        Public Function mvarCreaObjetoVacio() As IntPtr
            SyncLock Objetos
                Ultimo += 1
                Objetos.Add(Ultimo, New Motor)
                Return New IntPtr(Ultimo)
            End SyncLock
        End Function

        Public Function mvarCreaObjeto(Precision As Double, TolPuntos As Double, TolLineas As Double, TolRedondeo As Double, XOffset As Double, YOffset As Double, PrimeraLineaRigida As Integer) As IntPtr
            Dim h = mvarCreaObjetoVacio()
            With Obj(h)
                .Precision = Precision : .TolPuntos = TolPuntos : .TolLineas = TolLineas : .TolRedondeo = TolRedondeo
                .XOffset = XOffset : .YOffset = YOffset : .Rigida = PrimeraLineaRigida <> 0
            End With
            Return h
        End Function

        Public Function BorraObjetoTramificador(objeto As IntPtr) As Integer
            SyncLock Objetos
                Return If(Objetos.Remove(objeto.ToInt32()), Retorno.OK, Retorno.Fallo)
            End SyncLock
        End Function

        Public Function mvarClear(objeto As IntPtr) As Integer
            Return Fija(objeto, Sub(m) m.Clear())
        End Function
        Public Function mvarSetPrecision(objeto As IntPtr, Precision As Double) As Integer
            Return Fija(objeto, Sub(m) m.Precision = Precision)
        End Function
        Public Function mvarSetTolPuntos(objeto As IntPtr, TolPuntos As Double) As Integer
            Return Fija(objeto, Sub(m) m.TolPuntos = TolPuntos)
        End Function
        Public Function mvarSetTolLineas(objeto As IntPtr, TolLineas As Double) As Integer
            Return Fija(objeto, Sub(m) m.TolLineas = TolLineas)
        End Function
        Public Function mvarSetTolRedondeo(objeto As IntPtr, TolRedondeo As Double) As Integer
            Return Fija(objeto, Sub(m) m.TolRedondeo = TolRedondeo)
        End Function
        Public Function mvarSetXOffset(objeto As IntPtr, XOffset As Double) As Integer
            Return Fija(objeto, Sub(m) m.XOffset = XOffset)
        End Function
        Public Function mvarSetYOffset(objeto As IntPtr, YOffset As Double) As Integer
            Return Fija(objeto, Sub(m) m.YOffset = YOffset)
        End Function
        Public Function mvarSetPrimeraLineaRigida(objeto As IntPtr, PrimeraLineaRigida As Integer) As Integer
            Return Fija(objeto, Sub(m) m.Rigida = PrimeraLineaRigida <> 0)
        End Function

        Public Function mvarAddPoliLinea(objeto As IntPtr, TTGGSS As Integer, NumPartes As Integer, NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            Dim m = Obj(objeto)
            Return If(m Is Nothing, Retorno.Fallo, m.AddPoliLinea(TTGGSS, NumPartes, NumPuntos, Partes, X, Y))
        End Function
        Public Function mvarEjecutaTramificacion(objeto As IntPtr) As Integer
            Dim m = Obj(objeto)
            Return If(m Is Nothing, Retorno.Fallo, m.EjecutaTramificacion())
        End Function
        Public Function mvarConstruyePoligonos(objeto As IntPtr, Mascara As Integer) As Integer
            Dim m = Obj(objeto)
            Return If(m Is Nothing, Retorno.Fallo, m.ConstruyePoligonos(Mascara))
        End Function
        Public Function mvarPlancharVertices(objeto As IntPtr) As Integer
            Dim m = Obj(objeto)
            Return If(m Is Nothing, Retorno.Fallo, m.PlancharVertices())
        End Function
        Public Function mvarPlanchaPunto(objeto As IntPtr, ByRef X As Double, ByRef Y As Double, Tolerancia As Double) As Integer
            Dim m = Obj(objeto)
            Return If(m Is Nothing, Retorno.Fallo, m.PlanchaPunto(X, Y, Tolerancia))
        End Function
        Public Function mvarGetTramo(objeto As IntPtr, ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            Dim m = Obj(objeto)
            Return If(m Is Nothing, Retorno.Fallo, m.Siguiente(m.Tramos, m.iTramo, TTGGSS, NumPartes, NumPuntos, Partes, X, Y))
        End Function
        Public Function mvarGetPoliLinea(objeto As IntPtr, ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            Dim m = Obj(objeto)
            Return If(m Is Nothing, Retorno.Fallo, m.Siguiente(m.Polilineas, m.iPoliLinea, TTGGSS, NumPartes, NumPuntos, Partes, X, Y))
        End Function
        Public Function mvarGetDangle(objeto As IntPtr, ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            Dim m = Obj(objeto)
            Return If(m Is Nothing, Retorno.Fallo, m.Siguiente(m.Dangles, m.iDangle, TTGGSS, NumPartes, NumPuntos, Partes, X, Y))
        End Function
        Public Function mvarGetPoligono(objeto As IntPtr, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            Dim m = Obj(objeto)
            Return If(m Is Nothing, Retorno.Fallo, m.Siguiente(m.Poligonos, m.iPoligono, 0, NumPartes, NumPuntos, Partes, X, Y))
        End Function
        Public Function mvarGetPoligonoCentroide(objeto As IntPtr, CentroX As Double, CentroY As Double, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            Dim m = Obj(objeto)
            Return If(m Is Nothing, Retorno.Fallo, m.GetPoligonoCentroide(CentroX, CentroY, NumPartes, NumPuntos, Partes, X, Y))
        End Function
        Public Function mvarGetPoligonoComplementario(objeto As IntPtr, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            Dim m = Obj(objeto)
            Return If(m Is Nothing, Retorno.Fallo, m.GetPoligonoComplementario(NumPartes, NumPuntos, Partes, X, Y))
        End Function

    End Module

    ''' <summary>One tramificador object: its settings, its polylines and what was built from them.</summary>
    Friend Class Motor

        Friend Class Linea
            Public Codigo As Integer
            Public TolP, TolL As Double
            Public Partes As New List(Of Coordinate())
        End Class

        Public Precision, TolPuntos, TolLineas, TolRedondeo, XOffset, YOffset As Double
        Public Rigida As Boolean
        Private Lineas As New List(Of Linea)
        Private Ox, Oy As Double
        Private Tramificado As Boolean
        ' Results and the reading position in each.
        Public Tramos As New List(Of LineString), Dangles As New List(Of LineString)
        Public Polilineas As New List(Of Linea), Poligonos As New List(Of Polygon)
        Public iTramo, iPoliLinea, iDangle, iPoligono As Integer
        Private Shared ReadOnly Fabrica As New GeometryFactory()

        Public Sub Clear()
            Lineas.Clear()
            Tramificado = False
            Tramos.Clear() : Dangles.Clear() : Polilineas.Clear() : Poligonos.Clear()
        End Sub

        Public Function AddPoliLinea(TTGGSS As Integer, NumPartes As Integer, NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            If Lineas.Count = 0 Then Ox = XOffset : Oy = YOffset
            Dim l As New Linea With {.Codigo = TTGGSS, .TolP = TolPuntos, .TolL = TolLineas}
            For k = 0 To NumPartes - 1
                Dim fin = If(k < NumPartes - 1, Unsafe.Add(Partes, k + 1), NumPuntos)
                Dim c As New List(Of Coordinate)
                For i = Unsafe.Add(Partes, k) To fin - 1
                    c.Add(New Coordinate(Redondea(Unsafe.Add(X, i) - Ox), Redondea(Unsafe.Add(Y, i) - Oy)))
                Next
                l.Partes.Add(c.ToArray())
            Next
            Lineas.Add(l)
            Tramificado = False
            Return Retorno.OK
        End Function

        Private Function Redondea(v As Double) As Double
            Return If(TolRedondeo > 0, Math.Round(v / TolRedondeo) * TolRedondeo, v)
        End Function

        ''' <summary>Fits each polyline, in the order added, to the ones before it (see the top of the file).</summary>
        Private Function Encaja() As List(Of Linea)
            Dim nodos As New Quadtree(Of Coordinate), segmentos As New Quadtree(Of LineSegment)
            Dim res As New List(Of Linea)
            For i = 0 To Lineas.Count - 1
                Dim l = Lineas(i), fija = Rigida AndAlso i = 0
                Dim tp = Math.Max(l.TolP, Precision), tl = Math.Max(l.TolL, Precision)
                Dim propios As New Quadtree(Of Coordinate)
                Dim n As New Linea With {.Codigo = l.Codigo, .TolP = l.TolP, .TolL = l.TolL}
                For Each parte In l.Partes
                    Dim pts As New CoordinateList()
                    For Each c In parte
                        If Not fija Then c = Encaja(c, nodos, propios, segmentos, tp, tl)
                        pts.Add(c, False)
                        propios.Insert(New Envelope(c), c)
                    Next
                    Dim sal As New CoordinateList()
                    For k = 0 To pts.Count - 1
                        sal.Add(pts(k), False)
                        If fija OrElse k = pts.Count - 1 Then Continue For
                        Dim s As New LineSegment(pts(k), pts(k + 1))
                        Dim env As New Envelope(s.P0, s.P1)
                        env.ExpandBy(tl)
                        For Each c In nodos.Query(env).Where(Function(v) s.Distance(v) <= tl).OrderBy(Function(v) s.ProjectionFactor(v))
                            If s.ProjectionFactor(c) > 0 AndAlso s.ProjectionFactor(c) < 1 Then sal.Add(c, False)
                        Next
                    Next
                    If sal.Count > 1 Then n.Partes.Add(sal.ToCoordinateArray())
                Next
                For Each parte In n.Partes
                    For k = 0 To parte.Length - 1
                        nodos.Insert(New Envelope(parte(k)), parte(k))
                        If k > 0 Then segmentos.Insert(New Envelope(parte(k - 1), parte(k)), New LineSegment(parte(k - 1), parte(k)))
                    Next
                Next
                res.Add(n)
            Next
            Return res
        End Function

        Private Shared Function Encaja(c As Coordinate, nodos As Quadtree(Of Coordinate), propios As Quadtree(Of Coordinate), segmentos As Quadtree(Of LineSegment), tp As Double, tl As Double) As Coordinate
            Dim mejor As Coordinate = Nothing, d = tp
            Dim env As New Envelope(c)
            env.ExpandBy(tp)
            For Each v In nodos.Query(env).Concat(propios.Query(env))
                If c.Distance(v) <= d Then mejor = v : d = c.Distance(v)
            Next
            If mejor IsNot Nothing Then Return mejor
            env = New Envelope(c)
            env.ExpandBy(tl)
            d = tl
            For Each s In segmentos.Query(env)
                If s.Distance(c) <= d Then mejor = s.ClosestPoint(c) : d = s.Distance(c)
            Next
            Return If(mejor, c)
        End Function

        Public Function EjecutaTramificacion() As Integer
            Try
                Dim ajustadas = Encaja()
                Dim cadenas As New List(Of ISegmentString)
                Dim trozos As New List(Of List(Of CoordinateList))
                For i = 0 To ajustadas.Count - 1
                    trozos.Add(New List(Of CoordinateList))
                    For p = 0 To ajustadas(i).Partes.Count - 1
                        cadenas.Add(New NodedSegmentString(ajustadas(i).Partes(p), New Integer() {i, p}))
                        trozos(i).Add(New CoordinateList())
                    Next
                Next
                Dim nodificador As New SnappingNoder(Math.Max(Precision, 0.000000001))
                nodificador.ComputeNodes(cadenas)
                ' Equal pieces, whichever way they run, become one edge with the Or of their codes.
                Dim claves As New Dictionary(Of String, Integer)
                Dim aristas As New List(Of Coordinate()), codigos As New List(Of Integer)
                For Each s In nodificador.GetNodedSubstrings()
                    Dim ctx = DirectCast(s.Context, Integer())
                    Dim c = CoordinateArrays.RemoveRepeatedPoints(s.Coordinates)
                    If c.Length < 2 Then Continue For
                    trozos(ctx(0))(ctx(1)).Add(c, False)
                    Dim n = c.Length - 1
                    If c(0).CompareTo(c(n)) > 0 OrElse (c(0).Equals2D(c(n)) AndAlso c(1).CompareTo(c(n - 1)) > 0) Then c = Invierte(c)
                    Dim clave = String.Join(";", c.Select(Function(p) p.X.ToString("R") & " " & p.Y.ToString("R")))
                    Dim k As Integer
                    If claves.TryGetValue(clave, k) Then
                        codigos(k) = codigos(k) Or ajustadas(ctx(0)).Codigo
                    Else
                        claves.Add(clave, aristas.Count)
                        aristas.Add(c)
                        codigos.Add(ajustadas(ctx(0)).Codigo)
                    End If
                Next
                Polilineas = New List(Of Linea)
                For i = 0 To ajustadas.Count - 1
                    Dim l As New Linea With {.Codigo = ajustadas(i).Codigo}
                    l.Partes.AddRange(trozos(i).Where(Function(t) t.Count > 1).Select(Function(t) t.ToCoordinateArray()))
                    Polilineas.Add(l)
                Next
                ' Each end of an edge is 2 * edge (its start) or 2 * edge + 1 (its end).
                Dim extremos As New Dictionary(Of Coordinate, List(Of Integer))
                For e = 0 To aristas.Count - 1
                    For Each k In {2 * e, 2 * e + 1}
                        Dim p = If(k = 2 * e, aristas(e)(0), aristas(e)(aristas(e).Length - 1))
                        If Not extremos.ContainsKey(p) Then extremos(p) = New List(Of Integer)
                        extremos(p).Add(k)
                    Next
                Next
                Dim sigue = Function(l As List(Of Integer)) l.Count = 2 AndAlso codigos(l(0) \ 2) = codigos(l(1) \ 2)
                Dim usada(aristas.Count - 1) As Boolean
                Tramos = New List(Of LineString)
                ' First the chains that start at a true node, then the closed ones.
                For pasada = 0 To 1
                    For k = 0 To 2 * aristas.Count - 1
                        If usada(k \ 2) OrElse (pasada = 0 AndAlso sigue(extremos(Extremo(aristas, k)))) Then Continue For
                        Dim cadena As New CoordinateList(), j = k
                        Do
                            usada(j \ 2) = True
                            cadena.Add(If(j Mod 2 = 0, aristas(j \ 2), Invierte(aristas(j \ 2))), False)
                            Dim llegada = j Xor 1, fin = extremos(Extremo(aristas, llegada))
                            If Not sigue(fin) Then Exit Do
                            j = If(fin(0) = llegada, fin(1), fin(0))
                        Loop Until usada(j \ 2)
                        Dim tramo = Fabrica.CreateLineString(cadena.ToCoordinateArray())
                        tramo.UserData = codigos(k \ 2)
                        Tramos.Add(tramo)
                    Next
                Next
                Tramificado = True
                iTramo = 0 : iPoliLinea = 0
                Dangles.Clear() : Poligonos.Clear()
                Return Retorno.OK
            Catch
                Return Retorno.Fallo
            End Try
        End Function

        Private Shared Function Extremo(aristas As List(Of Coordinate()), k As Integer) As Coordinate
            Dim a = aristas(k \ 2)
            Return If(k Mod 2 = 0, a(0), a(a.Length - 1))
        End Function

        Private Shared Function Invierte(c As Coordinate()) As Coordinate()
            c = c.ToArray()
            Array.Reverse(c)
            Return c
        End Function

        Public Function ConstruyePoligonos(Mascara As Integer) As Integer
            If Not Tramificado AndAlso EjecutaTramificacion() <> Retorno.OK Then Return Retorno.Fallo
            Try
                Dim p As New Polygonizer()
                For Each t In Tramos
                    If Mascara = 0 OrElse (CInt(t.UserData) And Mascara) <> 0 Then p.Add(CType(t, Geometry))
                Next
                Poligonos = p.GetPolygons().Cast(Of Polygon)().Where(Function(g) g.Area >= Precision).OrderByDescending(Function(g) g.Area).ToList()
                Dangles = p.GetDangles().Distinct().ToList()
                iPoligono = 0 : iDangle = 0
                Return Retorno.OK
            Catch
                Return Retorno.Fallo
            End Try
        End Function

        ''' <summary>Writes the next item of lista (a tramo, a polyline or a polygon) into the caller's buffers.</summary>
        Public Function Siguiente(lista As System.Collections.IList, ByRef i As Integer, ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            If i >= lista.Count Then Return Retorno.Fin
            Dim anillos As IList(Of Coordinate()), codigo As Integer
            If TypeOf lista(i) Is LineString Then
                anillos = {DirectCast(lista(i), LineString).Coordinates}
                codigo = CInt(DirectCast(lista(i), LineString).UserData)
            ElseIf TypeOf lista(i) Is Linea Then
                anillos = DirectCast(lista(i), Linea).Partes
                codigo = DirectCast(lista(i), Linea).Codigo
            Else
                anillos = AnillosDe(DirectCast(lista(i), Polygon))
            End If
            Dim r = Escribe(anillos, NumPartes, NumPuntos, Partes, X, Y)
            If r = Retorno.OK Then TTGGSS = codigo : i += 1
            Return r
        End Function

        Public Function GetPoligonoCentroide(CentroX As Double, CentroY As Double, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            Dim punto = Fabrica.CreatePoint(New Coordinate(CentroX - Ox, CentroY - Oy))
            Dim p = Poligonos.FirstOrDefault(Function(g) g.Covers(punto))
            If p Is Nothing Then Return Retorno.Fin
            ' The polygon found is taken out of those GetPoligono has still to give (the callers
            ' report what GetPoligono gives afterwards as polygons without a centroid).
            Dim k = Poligonos.IndexOf(p)
            If k >= iPoligono Then Poligonos(k) = Poligonos(iPoligono) : Poligonos(iPoligono) = p : iPoligono += 1
            Return Escribe(AnillosDe(p), NumPartes, NumPuntos, Partes, X, Y)
        End Function

        ''' <summary>The outer rings of the built polygons taken together, as one polygon (no parts when there are none).</summary>
        Public Function GetPoligonoComplementario(ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            Dim anillos As New List(Of Coordinate())
            If Poligonos.Count > 0 Then
                Dim union = Fabrica.BuildGeometry(Poligonos).Union()
                For k = 0 To union.NumGeometries - 1
                    Dim g = TryCast(union.GetGeometryN(k), Polygon)
                    If g IsNot Nothing Then anillos.Add(Orienta(g.Shell.Coordinates, False))
                Next
            End If
            Return Escribe(anillos, NumPartes, NumPuntos, Partes, X, Y)
        End Function

        ''' <summary>Moves X, Y to the nearest vertex within Tolerancia, else to the nearest point of a line; 0 if none is that near.</summary>
        Public Function PlanchaPunto(ByRef X As Double, ByRef Y As Double, Tolerancia As Double) As Integer
            Dim c As New Coordinate(X - Ox, Y - Oy), mejor As Coordinate = Nothing, d = Tolerancia
            Dim trazos = If(Tramificado, Tramos.Select(Function(t) t.Coordinates), Lineas.SelectMany(Function(l) l.Partes)).ToList()
            For Each v In trazos.SelectMany(Function(l) l)
                If c.Distance(v) <= d Then mejor = v : d = c.Distance(v)
            Next
            If mejor Is Nothing Then
                For Each l In trazos
                    For k = 1 To l.Length - 1
                        Dim s As New LineSegment(l(k - 1), l(k))
                        If s.Distance(c) <= d Then mejor = s.ClosestPoint(c) : d = s.Distance(c)
                    Next
                Next
            End If
            If mejor Is Nothing Then Return Retorno.Fin
            X = mejor.X + Ox : Y = mejor.Y + Oy
            Return Retorno.OK
        End Function

        ''' <summary>Replaces the polylines by their fitted vertices (the first step of a tramificación).</summary>
        Public Function PlancharVertices() As Integer
            Lineas = Encaja()
            Tramificado = False
            Return Retorno.OK
        End Function

        Private Shared Function AnillosDe(p As Polygon) As List(Of Coordinate())
            Dim r As New List(Of Coordinate()) From {Orienta(p.Shell.Coordinates, False)}
            r.AddRange(p.Holes.Select(Function(h) Orienta(h.Coordinates, True)))
            Return r
        End Function

        Private Shared Function Orienta(c As Coordinate(), antihorario As Boolean) As Coordinate()
            Return If(Orientation.IsCCW(c) = antihorario, c, Invierte(c))
        End Function

        Private Function Escribe(anillos As IList(Of Coordinate()), ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            Dim n = anillos.Sum(Function(a) a.Length)
            Dim cabe = anillos.Count <= NumPartes AndAlso n <= NumPuntos
            NumPartes = anillos.Count
            NumPuntos = n
            If Not cabe Then Return Retorno.BufferInsuficiente
            Dim i = 0
            For k = 0 To anillos.Count - 1
                Pon(Unsafe.Add(Partes, k), i)
                For Each c In anillos(k)
                    Pon(Unsafe.Add(X, i), c.X + Ox)
                    Pon(Unsafe.Add(Y, i), c.Y + Oy)
                    i += 1
                Next
            Next
            Return Retorno.OK
        End Function

        Private Shared Sub Pon(Of T)(ByRef destino As T, valor As T)
            destino = valor
        End Sub

    End Class

End Namespace
