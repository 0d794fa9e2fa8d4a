' Cuts polylines against each other through a `Tramificador.Tramifica` engine and turns the
' resulting pieces (tramos) back into `Line` shapes. `DivideLinea`, `LineasSuperposicion` and
' `LineasInterseccion` all follow the same order of calls: set the offset, precision and
' tolerances, load shapes with `PoliCreate2` and `AddPoliLinea`, run `EjecutaTramificacion`, then
' drain tramos with `GetTramo` into shared coordinate buffers that grow on demand. They differ in
' which shapes go on the rigid or cut layer and which returned tramos they keep.
' `EliminaPseudonodos` works on finished lines and joins lines whose shared endpoint touches
' exactly two line ends. `TramoEnPoligono` tests whether a tramo lies inside a polygon by checking
' one sample point.
Partial Public Module GeomShapeLib

    ''' <summary>
    ''' Splits `Linea`, loaded as the single rigid polyline, by `ShapeCorte`, loaded on the cut
    ''' layer, and returns the kept tramos as new `Line` shapes. It returns Nothing after showing
    ''' info if the engine fails or an error is raised.
    ''' </summary>
    Public Function DivideLinea(ByVal Linea As Line, ByVal ShapeCorte As Object, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Collection
        'Divide una linea con otra
        'El corte es una linea (otra) o un polígono
        Const proc As String = "DivideLinea"
        On Error GoTo errTag

        Dim tramif As New Tramificador.Tramifica
        tramif.Precision = precision

        ' The engine offset is the extent centre rounded to whole units, e.g. a centre of
        ' (1234.56, 789.4) gives offsets 1235 and 789.
        tramif.XOffset = System.Math.Round(Linea.Extent.Center.X)
        tramif.YOffset = System.Math.Round(Linea.Extent.Center.Y)
        ' These fixed tolerances are set before the rigid line is added; they are replaced by
        ' `Tolerancia` before the cut shape is added and before execution, so the two assignments
        ' must stay in this order.
        tramif.TolLineas = 0.009 'La separacion minima de una LineaCorte con una LineaRigida
        tramif.TolPuntos = 0.0099  'El punto de interseccion debe estar a menos de esta distancia de los vertices de la LineaRigida
        tramif.TolRedondeo = 0
        tramif.PrimeraLineaRigida = 1

        Dim numPuntos As Integer
        Dim idr As Integer
        ' Coordinate buffers start small (`PuntosX` 2 slots, Y and Z 101) and are only enlarged
        ' when `GetTramo` reports they are too small.
        Dim PuntosX(0) As Integer
        Dim PuntosY() As Double
        Dim PuntosZ() As Double
        ReDim PuntosX(1)
        ReDim PuntosY(100)
        ReDim PuntosZ(100)

        ' `PoliCreate2` fills `idr`, `numPuntos` and the buffers from the shape; the first element
        ' of each buffer is passed to `AddPoliLinea`.
        PoliCreate2(Linea, idr, numPuntos, PuntosX, PuntosY, PuntosZ)
        Dim res As Integer = tramif.AddPoliLinea(Tramificador.CapaTramif.ICAPA_RIGIDA, idr, numPuntos, PuntosX(0), PuntosY(0), PuntosZ(0))
        Dim nshape As Shape

        tramif.TolLineas = Tolerancia  'La separacion minima de una LineaCorte con una LineaRigida
        tramif.TolPuntos = Tolerancia  'El punto de interseccion debe estar a menos de esta distancia de los vertices de la LineaRigida

        PoliCreate2(ShapeCorte, idr, numPuntos, PuntosX, PuntosY, PuntosZ)
        res = tramif.AddPoliLinea(Tramificador.CapaTramif.ICAPA_CORTE, idr, numPuntos, PuntosX(0), PuntosY(0), PuntosZ(0))

        ' Any result other than 1 is treated as failure and goes to the shared exit that returns
        ' Nothing.
        res = tramif.EjecutaTramificacion()
        If res <> 1 Then
            System.Windows.Forms.MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
            GoTo salirError
        End If

        Dim col As New Collection
        Dim idpoli As Integer
        ' `GetTramo` returns 1 for each tramo delivered; any other value ends the loop, including
        ' a second failure after the buffers were enlarged.
        While res = 1
            ' Before each call the current upper bounds are passed as capacities, and the engine
            ' writes back the counts it used or needs.
            numPuntos = UBound(PuntosX)
            idr = UBound(PuntosY)
            res = tramif.GetTramo(idpoli, numPuntos, idr, PuntosX(0), PuntosY(0), PuntosZ(0))
            ' When the tramo does not fit, the returned counts are read as the required sizes;
            ' only the arrays that are too small are reallocated with one spare slot, then the
            ' same tramo is requested again.
            If res = Tramificador.Estado.ESTADO_ERR_NOENTRA Then
                'no caben los puntos. agrandar espacio
                If numPuntos > UBound(PuntosX) Then
                    ReDim PuntosX(numPuntos + 1)
                End If
                If idr > UBound(PuntosY) Then
                    ReDim PuntosY(idr + 1)
                    ReDim PuntosZ(idr + 1)
                End If
                'volver a escribir
                res = tramif.GetTramo(idpoli, numPuntos, idr, PuntosX(0), PuntosY(0), PuntosZ(0))
            End If
            If res = 1 And idpoli = Tramificador.Estado.ESTADO_OK Then
                ' Es un tramo de salida
                nshape = ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, numPuntos, idr, PuntosX, PuntosY, PuntosZ)
                col.Add(nshape, "", "")
            End If
        End While
        Return col

' Both labels share one exit, so engine failures and runtime errors return Nothing and report
' `proc`; the success path returns before reaching them.
salirError:
errTag:
        DivideLinea = Nothing
        ShowInfo(proc)
    End Function

    ''' <summary>
    ''' Returns True when a sample point of the tramo lies inside `Poligono`, and False for fewer
    ''' than two points.
    ''' </summary>
    Public Function TramoEnPoligono(ByVal Poligono As Polygon, ByVal NumPuntos As Integer, ByVal X() As Double, ByVal y() As Double) As Boolean
        Try
            Dim punto As New Point
            TramoEnPoligono = False
            If NumPuntos < 2 Then Exit Function
            ' A two-point tramo is sampled at its midpoint, e.g. (0,0)-(4,2) gives (2,1); longer
            ' tramos use the second vertex, so no endpoint is ever tested.
            If NumPuntos = 2 Then
                punto.X = (X(0) + X(1)) * 0.5
                punto.Y = (y(0) + y(1)) * 0.5
            Else
                punto.X = X(1)
                punto.Y = y(1)
            End If
            If Poligono.IsPointIn(punto) Then TramoEnPoligono = True Else TramoEnPoligono = False
        Catch ex As Exception
            ShowInfo("TramoEnPoligono " & ex.Message)
            TramoEnPoligono = True
            Throw New Exception("TramoEnPoligono " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads every line of `ColSujetos` on the cut layer with no rigid line, cuts them against each
    ''' other, and returns every resulting tramo.
    ''' </summary>
    Public Function LineasSuperposicion(ByVal ColSujetos As Collection, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Collection
        'Corta las líneas entre sí. Devuelve en la colección todos los tramos resultantes
        Const proc As String = "LineasSuperposicion"
        On Error GoTo errTag

        ' An empty input collection returns an empty collection without creating an engine.
        If ColSujetos.Count < 1 Then
            Dim cl As New Collection
            If ColSujetos.Count = 1 Then
                cl.Add(ColSujetos.Item(1), "", "")
            End If
            Return cl
        End If

        Dim tramif As New Tramificador.Tramifica
        tramif.Precision = precision

        ' The offset comes from the extent centre of the first shape in the collection.
        tramif.XOffset = Math.Round(CType(ColSujetos.Item(1), Shape).Extent.Center.X)
        tramif.YOffset = Math.Round(CType(ColSujetos.Item(1), Shape).Extent.Center.Y)

        tramif.TolLineas = Tolerancia
        tramif.TolPuntos = Tolerancia
        tramif.TolRedondeo = 0
        ' `PrimeraLineaRigida` is 0 here because no shape is loaded on the rigid layer.
        tramif.PrimeraLineaRigida = 0

        Dim numPuntos, idr As Integer
        Dim PuntosX(0) As Integer
        Dim PuntosY() As Double
        Dim PuntosZ() As Double
        ReDim PuntosX(1)
        ReDim PuntosY(100)
        ReDim PuntosZ(100)

        Dim shape As Line
        Dim res As Integer
        ' The loop variable is typed `Line`, so each member of `ColSujetos` is converted to
        ' `Line`; a member that cannot be converted raises an error and leads to the error exit.
        For Each shape In ColSujetos
            PoliCreate2(shape, idr, numPuntos, PuntosX, PuntosY, PuntosZ)
            res = tramif.AddPoliLinea(Tramificador.CapaTramif.ICAPA_CORTE, idr, numPuntos, PuntosX(0), PuntosY(0), PuntosZ(0))
        Next shape

        res = tramif.EjecutaTramificacion()
        If res <> 1 Then
            System.Windows.Forms.MessageBox.Show("ERROR de programa al tramificar. No se puede unir líneas")
            GoTo salirError
        End If

        Dim col As New Collection
        Dim idpoli As Integer
        While res = 1
            numPuntos = UBound(PuntosX)
            idr = UBound(PuntosY)
            res = tramif.GetTramo(idpoli, numPuntos, idr, PuntosX(0), PuntosY(0), PuntosZ(0))
            If res = Tramificador.Estado.ESTADO_ERR_NOENTRA Then
                'no caben los puntos. agrandar espacio
                If numPuntos > UBound(PuntosX) Then
                    ReDim PuntosX(numPuntos + 1)
                End If
                If idr > UBound(PuntosY) Then
                    ReDim PuntosY(idr + 1)
                    ReDim PuntosZ(idr + 1)
                End If
                'volver a escribir
                res = tramif.GetTramo(idpoli, numPuntos, idr, PuntosX(0), PuntosY(0), PuntosZ(0))
            End If
            ' Unlike the other two cutting methods, no tramo is filtered out by `idpoli`.
            If res = 1 Then
                shape = ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, numPuntos, idr, PuntosX, PuntosY, PuntosZ)
                col.Add(shape, "", "")
            End If
        End While
        Return col

salirError:
errTag:
        LineasSuperposicion = Nothing
        ShowInfo(proc)
    End Function

    ''' <summary>
    ''' Joins pairs of lines whose shared endpoint is touched by exactly two line ends. Endpoints
    ''' are matched by their exact text coordinates, and it returns the lines that needed no
    ''' joining.
    ''' </summary>
    Public Function EliminaPseudonodos(ByVal ColLineas As Collection) As Collection
        Try
            Dim strarray As New Strings
            Dim shape As Line
            Dim points As Points
            Dim pto As Point
            For Each shape In ColLineas
                points = shape.Parts(0)
                pto = points(0)
                ' Each endpoint becomes a key such as "10;5" built from `X` and `Y` text, so
                ' endpoints count as equal only when they print identically.
                strarray.Add(Trim(pto.X.ToString) & ";" & Trim(pto.Y.ToString))
                pto = points(points.Count - 1)
                strarray.Add(Trim(pto.X.ToString) & ";" & Trim(pto.Y.ToString))
            Next
            'Buscar apariciones
            Dim arrayapar() As Integer
            ' `arrayapar` is parallel to `strarray`; a slot counts the line ends whose key first
            ' occurs at that index.
            If strarray.Count > 0 Then ReDim arrayapar(strarray.Count - 1)
            Dim ipunto, itramo As Integer
            For ipunto = 0 To strarray.Count - 1
                arrayapar(ipunto) = 0
            Next
            For Each shape In ColLineas
                points = shape.Parts(0)
                pto = points(0)
                ' `Find` returns the first matching index, so all ends at the same coordinate add
                ' to one slot. For example, two lines meeting at "10;5" give that slot a count of
                ' 2.
                ipunto = strarray.Find(Trim(pto.X.ToString) & ";" & Trim(pto.Y.ToString), 0)
                arrayapar(ipunto) = arrayapar(ipunto) + 1
                pto = points(points.Count - 1)
                ipunto = strarray.Find(Trim(pto.X.ToString) & ";" & Trim(pto.Y.ToString), 0)
                arrayapar(ipunto) = arrayapar(ipunto) + 1
            Next

            Dim resultado As New Collection
            Dim colseudo As New Collection
            ' Lines are visited from last to first, and each one only searches lines with a lower
            ' index for a partner, so a pair is looked at from its later member.
            For itramo = ColLineas.Count To 1 Step -1
                shape = ColLineas.Item(itramo)
                points = shape.Parts(0)
                Dim ndumno, nduminic, nduminicip, ipunto2 As Integer
                Dim ptoini As Point = points(0)
                ipunto = strarray.Find(Trim(ptoini.X.ToString) & ";" & Trim(ptoini.Y.ToString), 0)
                nduminic = arrayapar(ipunto)
                Dim ptofin As Point = points(points.Count - 1)
                ipunto2 = strarray.Find(Trim(ptofin.X.ToString) & ";" & Trim(ptofin.Y.ToString), 0)
                nduminicip = arrayapar(ipunto2)
                ' A count of 2 marks a pseudonode. A line with neither end at a pseudonode is kept
                ' unchanged, and so is one whose two ends are the same point, which forms a closed
                ' loop.
                If nduminic <> 2 And nduminicip <> 2 Then
                    'no hay pseudonodo. copiar a resultado
                    resultado.Add(shape, "", "")
                ElseIf nduminic = 2 And nduminicip = 2 And ipunto = ipunto2 Then
                    'Bucle autoenlazado en un punto. copiar a resultado
                    resultado.Add(shape, "", "")
                Else
                    Dim pc1, pc2 As Point
                    pc1 = ptoini
                    pc2 = ptofin
                    ' `ndist` is the matching radius for endpoints; it shrinks to each accepted
                    ' distance, but every match leaves the search at once.
                    Dim ndist As Double = 0.0001
                    Dim icol As Integer
                    Dim ipos, ivert2 As Boolean
                    Dim shape2 As Line
                    Dim pcol1, pcol2 As Point
                    For icol = itramo - 1 To 1 Step -1
                        shape2 = ColLineas.Item(icol)
                        points = shape2.Parts(0)
                        pcol1 = points(0)
                        pcol2 = points(points.Count - 1)
                        ndumno = 0
                        Dim dist As Double
                        If nduminic = 2 Then
                            ' The cheap X difference filters candidates before `DistanceTo` is
                            ' computed.
                            If Math.Abs(pc1.X - pcol2.X) < ndist Then
                                'posible pseudonodo. Es el último punto, ver qué se encadena con el primer punto de la traza
                                dist = pc1.DistanceTo(pcol2)
                                If dist < ndist Then
                                    'Pseudonodo
                                    ndist = dist
                                    ndumno = icol
                                    ' `ipos` marks that the neighbour's first point matched, so
                                    ' the neighbour must be reversed; `ivert2` marks that this
                                    ' line's end point matched, so this line must be reversed.
                                    ipos = False
                                    ivert2 = False
                                    Exit For
                                End If
                            End If
                            If Math.Abs(pc1.X - pcol1.X) < ndist Then
                                'posible pseudonodo
                                dist = pc1.DistanceTo(pcol1)
                                If dist < ndist Then
                                    'Pseudonodo
                                    ndist = dist
                                    ndumno = icol
                                    ipos = True
                                    ivert2 = False
                                    Exit For
                                End If
                            End If
                        End If
                        If nduminicip = 2 Then
                            If Math.Abs(pc2.X - pcol2.X) < ndist Then
                                'posible pseudonodo
                                dist = pc2.DistanceTo(pcol2)
                                If dist < ndist Then
                                    'Pseudonodo
                                    ndist = dist
                                    ndumno = icol
                                    ipos = False
                                    ivert2 = True
                                    Exit For
                                End If
                            End If
                            If Math.Abs(pc2.X - pcol1.X) < ndist Then
                                'posible pseudonodo
                                dist = pc2.DistanceTo(pcol1)
                                If dist < ndist Then
                                    'Pseudonodo
                                    ndist = dist
                                    ndumno = icol
                                    ipos = True
                                    ivert2 = True
                                    Exit For
                                End If
                            End If
                        End If
                        If ndumno <> 0 Then Exit For
                    Next 'icol
                    ' When a partner was found, this line's points are appended after the
                    ' partner's points. After the reversals, the partner's last point meets this
                    ' line's first point.
                    If ndumno <> 0 Then
                        Dim pt1, pt2 As Points
                        pt1 = shape2.Parts(0) 'coleccion de puntos de colindante
                        pt2 = shape.Parts(0)
                        If ipos Then pt1.Reverse()
                        If ivert2 Then pt2.Reverse()
                        Dim i As Integer
                        Dim ptult, ptprim As Point
                        ptult = pt1.Item(pt1.Count - 1)
                        ptprim = pt2.Item(0)
                        ' This line's first point is appended only if it is at least 0.01 from the
                        ' partner's last point; otherwise the shared vertex would appear twice.
                        If ptprim.DistanceTo(ptult) >= 0.01 Then
                            pt1.Add(ptprim, "")
                            ptult = ptprim
                        End If
                        For i = 1 To pt2.Count - 1
                            ptprim = pt2.Item(i)
                            pt1.Add(ptprim, "")
                            ptult = ptprim
                        Next
                        If Not ptult Is ptprim Then
                            pt1.Remove(pt1.Count - 1)
                            pt1.Add(ptprim, "")
                        End If
                    End If 'ndumno<>0
                End If 'Hay pseudonodo
            Next 'itramo
            Return resultado
        Catch exc As Exception
            ' On any error the input collection is returned as it was, after showing the message.
            EliminaPseudonodos = ColLineas
            MessageBox.Show("Error eliminando pseudonodos: " & exc.Message)
            GoTo salirError
        End Try
salirError:
    End Function

    ''' <summary>
    ''' Cuts `Linea`, loaded as the rigid polyline, by every shape in `ColSujetos`, loaded on the
    ''' cut layer. It returns the tramos tagged `ICAPA_NOEXISTE`, or a copy of `Linea` when there
    ''' are no cutting shapes.
    ''' </summary>
    Public Function LineasInterseccion(ByVal Linea As Line, ByVal ColSujetos As Collection, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Collection
        'Corta las líneas entre sí. Devuelve en la colección todos los tramos resultantes
        'El Shape Rigido (el primero) y los shapes cortes deben ser Lineas
        Const proc As String = "LineasInterseccion"
        On Error GoTo errTag

        If ColSujetos.Count = 0 Then
            Dim cl As New Collection
            cl.Add(ShapeCopy(Linea), "", "")
            Return cl
        End If

        Dim tramif As New Tramificador.Tramifica
        tramif.Precision = precision

        ' The offset is taken from the first cutting shape, not from `Linea`.
        tramif.XOffset = Math.Round(CType(ColSujetos.Item(1), Shape).Extent.Center.X)
        tramif.YOffset = Math.Round(CType(ColSujetos.Item(1), Shape).Extent.Center.Y)

        tramif.TolLineas = Tolerancia
        tramif.TolPuntos = Tolerancia
        tramif.TolRedondeo = 0
        tramif.PrimeraLineaRigida = 1

        Dim numPuntos, idr As Integer
        Dim PuntosX(0) As Integer
        Dim PuntosY() As Double
        Dim PuntosZ() As Double
        ReDim PuntosX(1)
        ReDim PuntosY(100)
        ReDim PuntosZ(100)

        Dim shape As Object
        PoliCreate2(Linea, idr, numPuntos, PuntosX, PuntosY, PuntosZ)
        Dim res As Integer = tramif.AddPoliLinea(Tramificador.CapaTramif.ICAPA_RIGIDA, idr, numPuntos, PuntosX(0), PuntosY(0), PuntosZ(0))
        For Each shape In ColSujetos
            PoliCreate2(shape, idr, numPuntos, PuntosX, PuntosY, PuntosZ)
            res = tramif.AddPoliLinea(Tramificador.CapaTramif.ICAPA_CORTE, idr, numPuntos, PuntosX(0), PuntosY(0), PuntosZ(0))
        Next

        res = tramif.EjecutaTramificacion()
        If res <> 1 Then
            System.Windows.Forms.MessageBox.Show("ERROR de programa al tramificar. No se puede unir líneas")
            GoTo salirError
        End If

        Dim col As New Collection
        Dim idpoli As Integer

        While res = 1
            numPuntos = UBound(PuntosX)
            idr = UBound(PuntosY)
            res = tramif.GetTramo(idpoli, numPuntos, idr, PuntosX(0), PuntosY(0), PuntosZ(0))
            If res = Tramificador.Estado.ESTADO_ERR_NOENTRA Then
                'no caben los puntos. agrandar espacio
                If numPuntos > UBound(PuntosX) Then
                    ReDim PuntosX(numPuntos + 1)
                End If
                If idr > UBound(PuntosY) Then
                    ReDim PuntosY(idr + 1)
                    ReDim PuntosZ(idr + 1)
                End If
                'volver a escribir
                res = tramif.GetTramo(idpoli, numPuntos, idr, PuntosX(0), PuntosY(0), PuntosZ(0))
            End If
            If res = 1 Then
                ' Only tramos whose `idpoli` equals `ICAPA_NOEXISTE` become output lines; all
                ' others are read from the engine and discarded.
                If idpoli = Tramificador.CapaTramif.ICAPA_NOEXISTE Then
                    shape = ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, numPuntos, idr, PuntosX, PuntosY, PuntosZ)
                    col.Add(shape, "", "")
                End If
            End If
        End While
        Return col

salirError:
' Both engine failure and runtime errors land here, returning Nothing and reporting `proc`.
errTag:
        LineasInterseccion = Nothing
        ShowInfo(proc)
    End Function

End Module
