' Buffers and joins polylines and polygons by passing them through a CatObjects Tramifica object.
' Each of the three Tramifica-based routines sets it up the same way: its X/Y offsets are the
' rounded centre of the first input's extent, and line and point tolerances are set to the
' caller's tolerance. PoliCreate2 then fills the Rigidez/PartIn/YpIn arrays, AddPoliLinea loads
' them, and EjecutaTramificacion runs. Results are read back with GetTramo or GetPoligono, growing
' the arrays whenever the tramificador answers trBufferInsuficiente. ShapeCopy makes
' vertex-by-vertex copies. Failures show a message or trace and return Nothing.
Imports System.Windows.Forms
Imports System.Math

Partial Public Module GeomShapeLib

    ''' <summary>
    ''' Joins polylines end to end before handing them to the tramificador. Each part is flattened
    ''' into its own Points list, and each list from the last down to the second merges into the
    ''' earlier list whose endpoint is nearest, if within Tolerancia. Lists that are not merged, and
    ''' finally list 1, go in as type 1. Every tramo returned becomes a Line in the result.
    ''' </summary>
    Public Function LineasUnion(ColSujetos As Collection, Optional Tolerancia As Double = 0.0099, Optional precision As Double = 0.00005) As Collection
        ' Une las polilíneaS: es una función muy especializada: often Error: NOT FOR GENERAL USE 
        ' devuelve la coleccion de secciones

        Dim lineas As Collection
        Dim NumVtesIn As Integer, NumParIn As Integer, i As Integer, j As Integer, k As Integer, NumSubTra As Integer
        Dim PartIn() As Double, YpIn() As Double, Rigidez() As Integer
        Dim part As Points, PartIt As Points
        Dim tramificador As CatObjects.Tramificador.Tramifica
        Dim vt As Point, vp As Point, vt1 As Point, vt2 As Point
        Dim pa1 As Points, pa2 As Points
        Dim Linea As Line
        Dim Vt0 As Point
        Dim d As Double, index As Integer, invertir1 As Boolean, invertir2 As Boolean
        Dim tipotramo As Integer

        On Error GoTo error_handler

        If ColSujetos.Count < 1 Then
            LineasUnion = New Collection
            If ColSujetos.Count = 1 Then LineasUnion.Add(ColSujetos.Item(1))
            Exit Function
        End If

        ' The new Points containers mean the Reverse and Add calls below change these lists, not
        ' the input parts; the Point objects themselves are added as they are.
        lineas = New Collection
        'Poligonizamos cada uma de las lineas
        For Each Linea In ColSujetos
            For Each part In Linea.Parts
                PartIt = New Points
                For Each vt In part
                    PartIt.Add(vt)
                Next
                lineas.Add(PartIt)
            Next
        Next


        ' ColSujetos must have at least one item with an Extent, because the offsets come from the
        ' first one.
        tramificador = New CatObjects.Tramificador.Tramifica
        tramificador.Precision = precision
        'Pasaminetos generales de tramificacion
        tramificador.XOffset = System.Math.Round(ColSujetos.Item(1).Extent.center.X)
        tramificador.YOffset = System.Math.Round(ColSujetos.Item(1).Extent.center.Y)
        tramificador.TolLineas = Tolerancia
        tramificador.TolPuntos = Tolerancia
        tramificador.TolRedondeo = 0
        ' Unlike LineasDiferencia, no input is marked rigid here.
        tramificador.PrimeraLineaRigida = 0

        ' These are the output buffers shared by PoliCreate2 and GetTramo; they start at 2 and 101
        ' elements and only grow later, on trBufferInsuficiente.
        ReDim Rigidez(1)
        Rigidez(0) = 0
        ReDim PartIn(100), YpIn(100)

        ' vt2/vt1 are the start/end of list i, and vt/vp the start/end of candidate j. Only lists
        ' with a lower index are searched, so each list is either merged into an earlier one or
        ' sent on its own once.
        k = lineas.Count
        For i = k To 2 Step -1
            pa1 = lineas(i)
            vt2 = pa1.Item(0)
            vt1 = pa1.Item(pa1.Count - 1)
            d = 1.0E+30
            For j = i - 1 To 1 Step -1
                pa2 = lineas(j)
                vt = pa2.Item(0)
                vp = pa2.Item(pa2.Count - 1)
                ' The X difference is a cheap prefilter, since the true distance can't be below d
                ' when |dx| already isn't. Each flag pair reverses the lists so that j ends where
                ' i starts: start(i)-end(j) needs no reversal, end(i)-end(j) reverses i,
                ' start(i)-start(j) reverses j, and end(i)-start(j) reverses both.
                If Abs(vt2.X - vp.X) < d Then
                    Dim d1 As Double
                    d1 = vt2.DistanceTo(vp)
                    If d1 < d Then
                        d = d1
                        index = j
                        invertir1 = False
                        invertir2 = False
                    End If
                End If
                If Abs(vt1.X - vp.X) < d Then
                    Dim d1 As Double
                    d1 = vt1.DistanceTo(vp)
                    If d1 < d Then
                        d = d1
                        index = j
                        invertir1 = False
                        invertir2 = True
                    End If
                End If
                If Abs(vt2.X - vt.X) < d Then
                    Dim d1 As Double
                    d1 = vt2.DistanceTo(vt)
                    If d1 < d Then
                        d = d1
                        index = j
                        invertir1 = True
                        invertir2 = False
                    End If
                End If
                If Abs(vt1.X - vt.X) < d Then
                    Dim d1 As Double
                    d1 = vt1.DistanceTo(vt)
                    If d1 < d Then
                        d = d1
                        index = j
                        invertir1 = True
                        invertir2 = True
                    End If
                End If
                ' An exact touch stops the search. Because only a strictly smaller distance
                ' replaces d, ties keep the first hit, which is the highest j, checked in the
                ' order of the four cases.
                If d = 0 Then Exit For
            Next
            'Si los extremos están a distancia menor que la tolerancia los unimos
            If d <= Tolerancia Then
                pa2 = lineas.Item(index)
                If invertir1 Then pa2.Reverse()
                If invertir2 Then pa1.Reverse()

                Dim vtn As Point
                Dim vti As Point
                vti = pa2.Item(pa2.Count - 1)
                vtn = pa1.Item(0)
                ' The joint vertex of pa1 is kept only if it is 0.01 or more from pa2's end. With
                ' the default Tolerancia of 0.0099 every merge passes this test as false, so pa1's
                ' first vertex is always dropped.
                If vtn.DistanceTo(vti) >= 0.01 Then
                    pa2.Add(vtn)
                    vti = vtn
                End If
                For m As Integer = 1 To pa1.Count - 1
                    vtn = pa1.Item(m)
                    pa2.Add(vtn)
                    vti = vtn
                Next m
                ' When pa1 contributed no vertex from the loop, pa2's last vertex is removed and
                ' pa1's vertex is put in its place.
                If vti Is vtn Then
                Else
                    pa2.Remove(pa2.Count - 1)
                    pa2.Add(vtn)
                End If
            ElseIf True Then
                ' An unmatched list is sent alone, reversed when CalculaArea is negative so all
                ' inputs reach the tramificador with the same area sign.
                Linea = New Line
                If CalculaArea(pa1) < 0 Then pa1.Reverse()
                Linea.Parts.Add(pa1)
                PoliCreate2(Linea, NumVtesIn, NumParIn, Rigidez, PartIn, YpIn)
                tramificador.AddPoliLinea(1, NumVtesIn, NumParIn, Rigidez(0), PartIn(0), YpIn(0))
            End If
        Next

        ' List 1 is never the i of the loop, so it always ends here, carrying every list merged
        ' into it.
        Linea = New Line
        part = lineas.Item(1)
        If CalculaArea(part) < 0 Then part.Reverse()
        Linea.Parts.Add(part)
        PoliCreate2(Linea, NumVtesIn, NumParIn, Rigidez, PartIn, YpIn)
        tramificador.AddPoliLinea(1, NumVtesIn, NumParIn, Rigidez(0), PartIn(0), YpIn(0))

        ' EjecutaTramificacion must come after all AddPoliLinea calls and before
        ' ConstruyePoligonos and GetTramo. Any result other than 1 ends in error_handler, so the
        ' function returns Nothing.
        NumSubTra = tramificador.EjecutaTramificacion()
        If NumSubTra <> 1 Then
            MessageBox.Show("ERROR de programa al tramificar. No se puede unir líneas")
            GoTo error_handler
        End If

        NumSubTra = tramificador.ConstruyePoligonos(1)   'de salida da lineas

        If NumSubTra <> 1 Then
            MessageBox.Show("ERROR: construyendo polígonos para unir líneas")
            GoTo error_handler
        End If

        LineasUnion = New Collection

        ' Capacities passed in are the current upper bounds. On trBufferInsuficiente the call
        ' reports the needed counts, the arrays are reallocated to need+2 elements, and the same
        ' tramo is asked for again. For example, 250 vertices with Rigidez bounded at 1 gives
        ' ReDim 0..251. The loop stops at the first result other than 1.
        While NumSubTra = 1
            NumVtesIn = UBound(Rigidez)
            NumParIn = UBound(PartIn)
            NumSubTra = tramificador.GetTramo(tipotramo, NumVtesIn, NumParIn, Rigidez(0), PartIn(0), YpIn(0))
            If NumSubTra = CatObjects.Tramificador.RetornosTramificador.trBufferInsuficiente Then
                If NumVtesIn > UBound(Rigidez) Then ReDim Rigidez(0 To NumVtesIn + 1)
                If NumParIn > UBound(PartIn) Then
                    ReDim PartIn(0 To NumParIn + 1)
                    ReDim YpIn(0 To NumParIn + 1)
                End If
                NumSubTra = tramificador.GetTramo(tipotramo, NumVtesIn, NumParIn, Rigidez(0), PartIn(0), YpIn(0))
            End If
            If NumSubTra = 1 Then
                    Dim shape As Line = ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, NumVtesIn, NumParIn, Rigidez, PartIn, YpIn)
                    LineasUnion.Add(shape)
            End If
        End While

        Exit Function
' Both the explicit failures above and runtime errors land here.
error_handler:
        LineasUnion = Nothing
        modTrazas.ShowInfo("LineasUnion")
    End Function

    ''' <summary>
    ''' Linea is loaded as type 2, with the first line rigid, and every subject as type 1. Only
    ''' tramos reported back with tipo 2 are kept, so the result holds pieces attributed to Linea
    ''' after splitting against the subjects. With no subjects it returns a single copy of Linea.
    ''' </summary>
    Public Function LineasDiferencia(Linea As Line, ColSujetos As Collection, Optional Tolerancia As Double = 0.0099, Optional precision As Double = 0.00005) As Collection
        ' devuelve la coleccion de secciones
        Dim NumVtesIn As Integer, NumParIn As Integer, NumSubTra As Integer
        Dim PartIn() As Double, YpIn() As Double, Rigidez() As Integer
        Dim tramificador As CatObjects.Tramificador.Tramifica
        Dim TipoTramo As Integer
        Dim Sujeto

        On Error GoTo error_handler

        If ColSujetos.Count = 0 Then
            LineasDiferencia = New Collection
            ' The copy is returned so the caller never receives the input Line itself.
            LineasDiferencia.Add(ShapeCopy(Linea))
            Exit Function
        End If

        tramificador = New CatObjects.Tramificador.Tramifica
        tramificador.Precision = precision
        'Pasaminetos generales de tramificacion
        tramificador.XOffset = System.Math.Round(ColSujetos.Item(1).Extent.center.X)
        tramificador.YOffset = System.Math.Round(ColSujetos.Item(1).Extent.center.Y)
        tramificador.TolLineas = Tolerancia
        tramificador.TolPuntos = Tolerancia
        tramificador.TolRedondeo = 0
        tramificador.PrimeraLineaRigida = 1

        ReDim Rigidez(1)
        Rigidez(0) = 0
        ReDim PartIn(100), YpIn(100)

        'Procesamos la linea primera
        PoliCreate2(Linea, NumVtesIn, NumParIn, Rigidez, PartIn, YpIn)
        tramificador.AddPoliLinea(2, NumVtesIn, NumParIn, Rigidez(0), PartIn(0), YpIn(0))

        For Each Sujeto In ColSujetos

            ' Sujeto is late bound, so each item is passed to PoliCreate2 as it is.
            PoliCreate2(Sujeto, NumVtesIn, NumParIn, Rigidez, PartIn, YpIn)
            tramificador.AddPoliLinea(1, NumVtesIn, NumParIn, Rigidez(0), PartIn(0), YpIn(0))

        Next

        ' No ConstruyePoligonos call here: tramos are read straight after EjecutaTramificacion.
        NumSubTra = tramificador.EjecutaTramificacion()
        If NumSubTra <> 1 Then
            MessageBox.Show("ERROR de programa al tramificar. No se puede unir líneas")
            GoTo error_handler
        End If


        LineasDiferencia = New Collection


        While NumSubTra = 1

            NumVtesIn = UBound(Rigidez)
            NumParIn = UBound(PartIn)

            NumSubTra = tramificador.GetTramo(TipoTramo, NumVtesIn, NumParIn, Rigidez(0), PartIn(0), YpIn(0))

            If NumSubTra = CatObjects.Tramificador.RetornosTramificador.trBufferInsuficiente Then

                If NumVtesIn > UBound(Rigidez) Then ReDim Rigidez(0 To NumVtesIn + 1)
                If NumParIn > UBound(PartIn) Then

                    ReDim PartIn(0 To NumParIn + 1)
                    ReDim YpIn(0 To NumParIn + 1)

                End If

                NumSubTra = tramificador.GetTramo(TipoTramo, NumVtesIn, NumParIn, Rigidez(0), PartIn(0), YpIn(0))

            End If

            If NumSubTra = 1 Then

                If TipoTramo = 2 Then   'Si no es de contorno exterior

                    Dim shape As Line = ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, NumVtesIn, NumParIn, Rigidez, _
                        PartIn, YpIn)
                    LineasDiferencia.Add(shape)
                End If
            End If
        End While

        Exit Function
error_handler:
        LineasDiferencia = Nothing
        modTrazas.ShowInfo("LineasDiferencia")

    End Function
    ''' <summary>
    ''' Builds an object of the same class with a new Point for every vertex. Point and Points are
    ''' returned directly, while Polygon and Line are rebuilt part by part. A Polygon part also gets
    ''' its first vertex appended again, so a 3-vertex triangle part copies as 4 vertices; a Line
    ''' part keeps its count.
    ''' </summary>
    Public Function ShapeCopy(nShape)

        ' Hace una copia exacta del objeto pasado como parametro
        Dim NewShape
        Dim pa1 As Points, pa2, part As Points
        Dim vt As Point, vtn As Point

        On Error GoTo error_handler

        If TypeOf nShape Is Polygon Then
            NewShape = New Polygon
        ElseIf TypeOf nShape Is Line Then
            NewShape = New Line
        ElseIf TypeOf nShape Is Point Then
            NewShape = New Point
            NewShape.X = nShape.X
            NewShape.Y = nShape.Y
            Return NewShape
        ElseIf TypeOf nShape Is Points Then
            NewShape = New Points
            For Each vt In nShape
                vtn = New Point
                vtn.X = vt.X
                vtn.Y = vt.Y
                NewShape.Add(vtn)
                vtn = Nothing
            Next vt
            Return NewShape
        Else
            MessageBox.Show("ERROR: tipo de shape no soportada en Shapelib.ShapeCopy")
            NewShape = Nothing
        End If
        For Each part In nShape.Parts
            pa2 = New Points
            For Each vt In part
                vtn = New Point
                vtn.X = vt.X
                vtn.Y = vt.Y
                pa2.Add(vtn)
                vtn = Nothing
            Next vt
            If TypeOf nShape Is Polygon Then
                vtn = New Point
                vtn.X = part.Item(0).X
                vtn.Y = part.Item(0).Y
                pa2.Add(vtn)
                vtn = Nothing
            End If
            NewShape.Parts.Add(pa2)
            pa2 = Nothing
        Next part

        Return NewShape
' Any runtime error is traced and the caller gets Nothing.
error_handler:
        modTrazas.ShowInfo("ShapeLib.ShapeCopy")
        Return Nothing
    End Function

    ''' <summary>
    ''' PoliExpand's Tipo as the callers name it: ctIntersection is 3, the offset of the outline,
    ''' which grows or, with a negative Buffer, shrinks the polygon (HayPasillos needs both).
    ''' </summary>
    Public Enum ClipType
        ctIntersection = 3
    End Enum

    ''' <summary>
    ''' Tipo 3 offsets the outline with ShapeParalela and rebuilds it into polygons through the
    ''' tramificador. Any other Tipo unions buffers around each segment, plus each vertex when Tipo
    ''' is 1, with UnePoligonos. TipoShape selects line, rectangle or polygon handling.
    ''' </summary>
    Public Function PoliExpand(Tipo As Integer, Buffer As Double, TipoShape As Integer, Poligono As Object, Optional tolerancia As Double = 0.001, Optional precision As Double = 0.00005) As Polygon
        'Genera el poligono expandido
        Dim NumVtes As Integer, i As Integer, j As Integer, NumParts As Integer
        Dim PartIn() As Double, YpIn() As Double, Rigidez() As Integer
        Dim tramificador As CatObjects.Tramificador.Tramifica
        Dim Scx As Double, Scy As Double
        Dim PolyAux As Polygon, SalidaPoli As Polygon
        Dim lista As Collection
        Dim part As Points, PartIt As Points
        Dim lista2 As Collection

        On Error GoTo error_handler

        ' This branch always returns, either its own result or a Tipo 0 retry.
        If Tipo = 3 Then

            'Expande el poligono hacia fuera
            PolyAux = ShapeParalela(Poligono, Buffer)

            tramificador = New CatObjects.Tramificador.Tramifica
            tramificador.Precision = precision
            'Pasaminetos generales de tramificacion
            tramificador.XOffset = System.Math.Round(Poligono.Extent.center.X)
            tramificador.YOffset = System.Math.Round(Poligono.Extent.center.Y)
            tramificador.TolLineas = tolerancia
            tramificador.TolPuntos = tolerancia
            tramificador.TolRedondeo = 0

            ReDim Rigidez(1)
            Rigidez(0) = 0
            ReDim PartIn(100), YpIn(100)

            ' Only the offset outline PolyAux is loaded; the original shape takes no part in the
            ' tramificación.
            PoliCreate2(PolyAux, NumVtes, NumParts, Rigidez, PartIn, YpIn)

            i = tramificador.AddPoliLinea(1, NumVtes, NumParts, Rigidez(0), PartIn(0), YpIn(0))

            i = tramificador.EjecutaTramificacion()
            If i <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede expandir polígono")
                GoTo error_handler
            End If

            i = tramificador.ConstruyePoligonos(1)

            If i <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                GoTo error_handler
            End If

            SalidaPoli = New Polygon

            ' Same grow-and-retry pattern as GetTramo, reading one polygon per call until the
            ' result isn't 1.
            While i = 1
                NumVtes = UBound(Rigidez)
                NumParts = UBound(PartIn)

                i = tramificador.GetPoligono(NumVtes, NumParts, Rigidez(0), PartIn(0), YpIn(0))
                If i = CatObjects.Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If NumVtes > UBound(Rigidez) Then ReDim Rigidez(0 To NumVtes + 1)
                    If NumParts > UBound(PartIn) Then
                        ReDim PartIn(0 To NumParts + 1)
                        ReDim YpIn(0 To NumParts + 1)
                    End If

                    i = tramificador.GetPoligono(NumVtes, NumParts, Rigidez(0), PartIn(0), YpIn(0))
                End If
                If i = 1 Then
                    Dim Newpoly As Polygon, Cxy1 As Point, Cxy2 As Point
                    ' Scx/Scy receive the centroid of the polygon held in the buffers;
                    ' Abs(2*Buffer) is passed through as its last argument.
                    CentroideRapidoXY(NumVtes, NumParts, Rigidez, PartIn, YpIn, Scx, Scy, Abs(2 * Buffer))

                    'Coordenadas del centroide del polígono en cuestión
                    Cxy1 = New Point
                    Cxy1.X = Scx
                    Cxy1.Y = Scy

                    'Coordenadas del centroide del poligono inicial
                    Dim cxy As Point
                    If TypeOf (Poligono) Is Polygon Then
                        cxy = CentroideRapido(Poligono, tolerancia)
                    Else
                        cxy = Nothing
                    End If

                    Newpoly = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumVtes, NumParts, _
                        Rigidez, PartIn, YpIn)

                    ' A polygon is kept when its centroid lies closer to the original than
                    ' |Buffer|, or else when it contains the original's centroid, which is only
                    ' computed for Polygon input. Example: with Buffer -2 and a centroid 1.5 away,
                    ' it is kept.
                    Dim Dentro As Boolean = Poligono.DistanceTo(Cxy1) < Abs(Buffer)
                    If Not Dentro And Not cxy Is Nothing Then Dentro = Newpoly.IsPointIn(cxy)
                    If Dentro Then
                        'Añadimos solo los huecos mayores del buffer
                        If Newpoly.Extent.Width > Abs(Buffer) And Newpoly.Extent.Height > Abs(Buffer) Then
                            Dim Hueco As Points
                            For Each Hueco In Newpoly.Parts
                                Dim AreaHueco As Double
                                AreaHueco = CalculaArea(Hueco)
                                If AreaHueco < 0 Then AreaHueco = -AreaHueco
                                If AreaHueco > Abs(Buffer) * Hueco.Extent.Width And AreaHueco > Abs(Buffer) * Hueco.Extent.Height Then
                                    ' Parts are closed explicitly by repeating the first vertex
                                    ' when the ends are more than 0.001 apart.
                                    If Hueco.Item(Hueco.Count - 1).DistanceTo(Hueco.Item(0)) > 0.001 Then
                                        Hueco.Add(Hueco.Item(0))
                                    End If
                                    SalidaPoli.Parts.Add(Hueco)
                                End If
                            Next
                        End If
                    End If
                End If
            End While

            ' If every polygon was filtered out, the raw offset outline is used instead.
            If SalidaPoli.Parts.Count = 0 Then SalidaPoli = PolyAux


            ' And binds tighter than Or. Growing must not lose area and shrinking must not gain
            ' it; otherwise the result is rebuilt with Tipo 0, which uses segment buffers only.
            If Buffer > 0 And SalidaPoli.Area < Poligono.area Or Buffer < 0 And SalidaPoli.Area > Poligono.area Then

                Return PoliExpand(0, Buffer, TipoShape, Poligono, tolerancia, precision)
            End If

            Return SalidaPoli

        End If

        'Primero generamos una linea cerrada y tramificamos
        lista = New Collection
        'Creamos un punto cada arco
        If TipoShape = ShapeTypeConstants.moShapeTypeLine Then
            For Each part In Poligono.Parts
                For i = 0 To part.Count - 2
                    lista.Add(segment_buffer(Buffer, part.Item(i), part.Item(i + 1)), "", "")
                    If Tipo = 1 Then
                        lista.Add(point_buffer(Buffer, part.Item(i)), "", "")
                    End If
                Next
                If Tipo = 1 Then
                    lista.Add(point_buffer(Buffer, part.Item(part.Count - 1)), "", "")
                End If
            Next
        ElseIf TipoShape = ShapeTypeConstants.moShapeTypeRectangle Then
            'Cambiamos el rectangulo por su envolvente
            Return PoliExpand(Tipo, Buffer, ShapeTypeConstants.moShapeTypePolygon, ExtentAsPolygon(Poligono))
        Else
            Dim absBuffer As Double
            ' For polygons the buffer size is absolute; the sign only decides below whether the
            ' original is added to or combined with the union.
            absBuffer = Abs(Buffer)
            For Each part In Poligono.Parts
                For i = 0 To part.Count - 2
                    lista.Add(segment_buffer(absBuffer, part.Item(i), part.Item(i + 1)), "", "")
                    If Tipo = 1 Then
                        lista.Add(point_buffer(absBuffer, part.Item(i)), "", "")
                    End If
                Next
                ' This adds the closing segment from the last vertex back to the first.
                lista.Add(segment_buffer(absBuffer, part.Item(part.Count - 1), part.Item(0)), "", "")
                If Tipo = 1 Then
                    lista.Add(point_buffer(absBuffer, part.Item(part.Count - 1)), "", "")
                End If
            Next

            ' Adding the polygon itself fills its interior, which the ring of segment buffers
            ' alone leaves open.
            If Buffer > 0 Then
                'Añadimos el polígono
                lista.Add(Poligono, "", "")
            End If
        End If

        ' UnePoligonos returning Nothing counts as failure. Otherwise the first polygon receives
        ' the parts of all the others, so a single Polygon is returned.
        lista2 = UnePoligonos(lista, tolerancia, precision)
        If lista2 Is Nothing Then GoTo error_handler
        PoliExpand = lista2(1)
        If lista2.Count > 1 Then
            For j = 2 To lista2.Count
                Dim Pol As Polygon = lista2(j)
                For Each part In Pol.Parts
                    PoliExpand.Parts.Add(part)
                Next
            Next
        End If
        ' For a negative buffer on a polygon, the union of edge buffers is combined with the
        ' original through PoliOper operation 3.
        If Buffer < 0 Then
            If TipoShape = ShapeTypeConstants.moShapeTypePolygon Then
                PoliExpand = PoliOper(3, tolerancia, Poligono, PoliExpand)
            End If
        End If
        Exit Function

error_handler:
        ShowInfo("Error de programa en PoliExpand")
        Return Nothing

    End Function

End Module
