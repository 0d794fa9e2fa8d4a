' Builds and splits line and polygon topology with the Tramificador.Tramifica component, plus a
' pure point-list routine that joins lines meeting at pseudonodes. Each component-based function
' sets precision, offsets and tolerances, turns every shape into arrays with PoliCreate2, feeds
' them to AddPoliLinea and runs EjecutaTramificacion. It then reads results one at a time with
' GetPoligono or GetTramo and rebuilds each with ShapeCreate2, using 23 for polygons and 22 for
' lines. These functions share one buffer protocol: Parte, X and Y start small, their upper bounds
' go in as capacities, and a -3000 reply triggers one ReDim and one retry. The On Error functions
' finish in GestErr, which calls ShowInfo and returns Nothing.
Option Strict Off
Option Explicit On

Imports CatObjects

Partial Public Module GeomShapeLib

    '========================================================================================================================
    Public Function GetColPoligonosExternos(ByVal ColSujetos As Collection, _
                                  Optional ByVal Tolerancia As Double = 0.0099, _
                                  Optional ByVal precision As Double = 0.00005 _
                                  ) As Collection
        '-----------------------------------------------------------------
        ' Recibe una coleccion de poligonos unidos parcialmente y devuelve
        ' una coleccion de poligonos externos
        '========================================================================================================================
        On Error GoTo GestErr

        ' This function uses one component instance for two passes: first over all input polygons,
        ' then over the outer boundary obtained from the first pass.
        Dim Tramif As New Tramificador.Tramifica
        Tramif.Precision = precision
        ' The offsets come only from the rounded centre of the first shape's extent. On an empty
        ' collection, Item(1) raises an error, so the function returns Nothing through GestErr.
        Tramif.XOffset = Math.Round(ColSujetos.Item(1).Extent.center.X)
        Tramif.YOffset = Math.Round(ColSujetos.Item(1).Extent.center.Y)
        Tramif.TolLineas = Tolerancia
        Tramif.TolPuntos = Tolerancia
        Tramif.TolRedondeo = 0
        Tramif.PrimeraLineaRigida = 0 ' Ninguna linea sera rigida

        Dim ValRet As Integer

        ' Le metemos el poligono a tramificar
        Dim NumPuntos As Integer
        Dim NumPartes As Integer

        ' Parte starts with two slots and X/Y with 101. These same arrays are refilled for every
        ' shape fed in and for every result read out, so their sizes carry over from one call to
        ' the next.
        Dim Parte(1) As Integer
        '------------------------------------
        Parte(0) = 0 ' El primer valor tiene que ser siempre cero (y es el num total de partes!!!)
        Dim X(100) As Double
        Dim Y(100) As Double

        Dim PoliDatos As Object
        For Each PoliDatos In ColSujetos
            ' Creando el poligono source
            PoliCreate2(PoliDatos, NumPuntos, NumPartes, Parte, X, Y)
            ' Every polygon goes in as type 1, and the AddPoliLinea return value is not checked.
            ' Passing the first element of each array hands the component the buffer from index 0.
            ValRet = Tramif.AddPoliLinea(1, NumPuntos, NumPartes, Parte(0), X(0), Y(0))
        Next

        ' Y tramificamos
        ValRet = Tramif.EjecutaTramificacion()
        If ValRet <> 1 Then
            MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
            GoTo GestErr
        End If
        ' Polygons are built only after the tramification succeeds. The complementary polygon and
        ' the individual polygons below are read from what this call produces.
        ValRet = Tramif.ConstruyePoligonos(1) ' 1 para dimensionar y obtener los sub poligonos
        If ValRet <> 1 Then
            MessageBox.Show("ERROR: construyendo polígonos ")
            GoTo GestErr
        End If

        ' 1.1. Obteniendo la primera subparte (0, 0) => la parte externa del polígono
        NumPuntos = UBound(Parte)
        ' Despite their names, NumPuntos carries the capacity of Parte and NumPartes the capacity
        ' of X and Y. After a -3000 reply the code reads them back as the sizes required and grows
        ' only the arrays that are too small.
        NumPartes = UBound(X)
        ValRet = Tramif.GetPoligonoComplementario(NumPuntos, NumPartes, Parte(0), X(0), Y(0))
        ' Repetimos si no hay sitio
        If ValRet = -3000 Then
            ' Redimensionamos
            If NumPuntos > UBound(Parte) Then ReDim Parte(NumPuntos + 1)
            If NumPartes > UBound(X) Then
                ReDim X(NumPartes + 1)
                ReDim Y(NumPartes + 1)
            End If
            ' Only one retry is made. If this second call still does not return 1, the function
            ' fails through GestErr.
            ValRet = Tramif.GetPoligonoComplementario(NumPuntos, NumPartes, Parte(0), X(0), Y(0))
        End If
        If ValRet <> 1 Then
            MessageBox.Show("Error: recuperando polígono")
            GoTo GestErr
        End If

        ' Pasamos el poligono exterior al tramificador para eliminar los agujeros
        '------------------------------------------------------------------------
        Tramif.Clear()
        ' After Clear, only the complementary polygon is fed back in. It is then tramified and
        ' built again, so the polygons read below come from that outer boundary alone.
        ValRet = Tramif.AddPoliLinea(1, NumPuntos, NumPartes, Parte(0), X(0), Y(0))
        ' y tramificamos
        ValRet = Tramif.EjecutaTramificacion()
        If ValRet <> 1 Then
            MessageBox.Show("ERROR de programa al tramificar. No se puede arreglar polígono")
            GoTo GestErr
        End If
        ValRet = Tramif.ConstruyePoligonos(1) ' 1 para dimensionar y obtener los sub poligonos
        If ValRet <> 1 Then
            MessageBox.Show("ERROR: construyendo polígonos ")
            GoTo GestErr
        End If

        ' Obtenemos los polígonos
        Dim Poligono As Polygon
        ' The result collection is created only after both passes have succeeded, so callers
        ' receive either Nothing or a collection, which may be empty.
        GetColPoligonosExternos = New Collection
        '------------------------------------------
        While ValRet = 1
            ' Los dimensionamos
            NumPuntos = UBound(Parte)
            NumPartes = UBound(X)
            ' ValRet is still 1 from ConstruyePoligonos on entry. Each call yields the next
            ' polygon, and any other reply ends the loop. A second -3000 also ends it quietly,
            ' without raising an error.
            ValRet = Tramif.GetPoligono(NumPuntos, NumPartes, Parte(0), X(0), Y(0))
            If ValRet = -3000 Then
                ' Redimensionamos
                If NumPuntos > UBound(Parte) Then ReDim Parte(NumPuntos + 1)
                If NumPartes > UBound(X) Then
                    ReDim X(NumPartes + 1)
                    ReDim Y(NumPartes + 1)
                End If
                ValRet = Tramif.GetPoligono(NumPuntos, NumPartes, Parte(0), X(0), Y(0))
            End If
            If ValRet = 1 Then
                ' Creando el polígono que se añadira a la salida
                '-----------------------------------------------
                Poligono = ShapeCreate2(23, NumPuntos, NumPartes, Parte, X, Y)
                GetColPoligonosExternos.Add(Poligono)
            End If
        End While

Sale:
        Exit Function

GestErr:
        ' Runtime errors and the explicit failure branches both end here. On success, Sale exits
        ' before this point, so the filled collection is kept.
        GetColPoligonosExternos = Nothing
        ShowInfo("GetColPoligonosExternos ")
        GoTo Sale
    End Function
    '========================================================================================================================
    Public Function DivideLinea(ByVal Linea As Line, _
                                  ByVal ShapeCorte As Object, _
                                  Optional ByVal Tolerancia As Double = 0.0099, _
                                  Optional ByVal precision As Double = 0.00005 _
                                  ) As Collection
        '-----------------------------------------------------------------
        ' Recibe una linea y un shape de corte y DEVUELVE la coleccion
        ' de tramos en que queda dividida la linea
        '========================================================================================================================
        On Error GoTo GestErr

        ' GetTramo fills ResPoinW for every piece, and its value decides below whether that piece
        ' is returned.
        Dim ResPoinW As Integer
        Dim Tramif As New Tramificador.Tramifica
        Tramif.Precision = precision
        ' The offsets come from the line being divided, not from the cutting shape.
        Tramif.XOffset = Math.Round(Linea.Extent.center.X)
        Tramif.YOffset = Math.Round(Linea.Extent.center.Y)
        Tramif.TolLineas = 0.009
        Tramif.TolPuntos = 0.0099
        Tramif.TolRedondeo = 0
        ' With PrimeraLineaRigida set to 1, the rigid line is the first shape added, so Linea must
        ' remain the first AddPoliLinea call.
        Tramif.PrimeraLineaRigida = 1 ' Primera linea rigida

        Dim ValRet As Integer
        Dim TipPoli As Integer ' Tipo de shape: 1-line/poligono, 2-linea rigida


        ' Le metemos el poligono (linea rigida) a tramificar
        Dim NumPuntos As Integer

        Dim NumPartes As Integer
        Dim Parte(1) As Integer
        '------------------------------------
        Parte(0) = 0 ' El primer valor tiene que ser siempre cero (y es el num total de partes!!!)
        Dim X(100) As Double
        Dim Y(100) As Double

        PoliCreate2(Linea, NumPuntos, NumPartes, Parte, X, Y)
        ' Linea is added while the fixed tolerances 0.009 and 0.0099 are set. The Tolerancia
        ' argument is assigned only after this, before the cutting shape goes in; keep that order
        ' if the component reads tolerances when a shape is added.
        ValRet = Tramif.AddPoliLinea(1, NumPuntos, NumPartes, Parte(0), X(0), Y(0))

        Tramif.TolLineas = Tolerancia
        Tramif.TolPuntos = Tolerancia
        ' Le metemos el poligono a tramificar
        PoliCreate2(ShapeCorte, NumPuntos, NumPartes, Parte, X, Y)
        ' The cutting shape is added second, after PoliCreate2 has refilled the same arrays.
        ' Neither AddPoliLinea return value is checked.
        ValRet = Tramif.AddPoliLinea(TipPoli, NumPuntos, NumPartes, Parte(0), X(0), Y(0))

        ' Y tramificamos
        ValRet = Tramif.EjecutaTramificacion()
        If ValRet <> 1 Then
            MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
            GoTo GestErr
        End If

        ' Obtenemos los tramos
        Dim LineaCreada As Line
        ' Unlike the polygon functions, this one makes no ConstruyePoligonos call. Pieces are read
        ' straight from the tramification with GetTramo.
        DivideLinea = New Collection
        '------------------------------------------
        While ValRet = 1
            ' Los dimensionamos
            NumPuntos = UBound(Parte)
            NumPartes = UBound(X)
            ' This uses the same capacity protocol as above: Parte's bound goes in NumPuntos and
            ' the X/Y bound in NumPartes, with one resize and retry on -3000.
            ValRet = Tramif.GetTramo(ResPoinW, NumPuntos, NumPartes, Parte(0), X(0), Y(0))
            If ValRet = -3000 Then
                ' Redimensionamos
                If NumPuntos > UBound(Parte) Then ReDim Parte(NumPuntos + 1)
                If NumPartes > UBound(X) Then
                    ReDim X(NumPartes + 1)
                    ReDim Y(NumPartes + 1)
                End If
                ValRet = Tramif.GetTramo(ResPoinW, NumPuntos, NumPartes, Parte(0), X(0), Y(0))
            End If
            ' Only pieces where ResPoinW is 1 become lines. All other pieces are read and dropped,
            ' while the loop still walks to the end of the list.
            If ValRet = 1 And ResPoinW = 1 Then
                ' Creando la linea que se añadira a la salida
                '-----------------------------------------------
                LineaCreada = ShapeCreate2(22, NumPuntos, NumPartes, Parte, X, Y)
                DivideLinea.Add(LineaCreada)
            End If
        End While

Sale:
        Exit Function

GestErr:
        ' Runtime errors and failed tramification both return Nothing after ShowInfo.
        DivideLinea = Nothing
        ShowInfo("DivideLinea")
        GoTo Sale
    End Function
    '========================================================================================================================
    Public Function TramoEnPoligono(ByVal Poligono As Polygon, _
                                    ByVal NumPuntos As Integer, _
                                  ByVal X() As Double, _
                                  ByVal y() As Double _
                                  ) As Boolean
        '-----------------------------------------------------------------
        ' Recibe un tramo completo y decide si está contenido o no 
        '   dentro de un polígono
        '========================================================================================================================
        Try
            ' Containment is decided from a single sample point, so the whole tramo is classified
            ' by that point alone.
            Dim pto As New Point
            TramoEnPoligono = False
            ' Fewer than two points does not form a tramo, so the function returns False without
            ' testing.
            If NumPuntos < 2 Then Exit Function
            If NumPuntos = 2 Then
                ' Vemos si el punto intermedio del segmento está en el polígono
                pto.X = (X(0) + X(1)) * 0.5
                pto.Y = (y(0) + y(1)) * 0.5
            Else
                ' With three or more points, X(1),y(1) is an interior vertex rather than an
                ' endpoint, so an end touching the boundary does not decide the result. With two
                ' points the midpoint is used instead: for example, X = {0, 10} and y = {0, 4}
                ' give the sample (5, 2).
                pto.X = X(1)
                pto.Y = y(1)
            End If

            If (Poligono.IsPointIn(pto)) Then
                TramoEnPoligono = True
            Else
                TramoEnPoligono = False
            End If
        Catch ex As Exception
            ShowInfo("TramoEnPoligono " & ex.Message)
            TramoEnPoligono = True
            ' After logging with ShowInfo, the error is rethrown with the function name prefixed,
            ' so the caller must handle it.
            Throw New Exception("TramoEnPoligono " & ex.Message)
        End Try

    End Function
    '========================================================================================================================
    Public Function LineasSuperposicion(ByVal ColSujetos As Collection, _
                                 Optional ByVal Tolerancia As Double = 0.0099, _
                                 Optional ByVal precision As Double = 0.00005 _
                                 ) As Collection
        '-----------------------------------------------------------------
        ' Recibe una colección de líneas y hace uniones y splits
        '========================================================================================================================
        On Error GoTo GestErr

        ' An empty collection returns an empty result without creating the component.
        If ColSujetos.Count < 1 Then
            LineasSuperposicion = New Collection
            If ColSujetos.Count = 1 Then
                LineasSuperposicion.Add(ColSujetos(1))
            End If
            GoTo Sale
        End If

        Dim Tramif As New Tramificador.Tramifica
        Tramif.Precision = precision
        ' The offsets come from the first line's extent only.
        Tramif.XOffset = Math.Round(ColSujetos.Item(1).Extent.center.X)
        Tramif.YOffset = Math.Round(ColSujetos.Item(1).Extent.center.Y)
        Tramif.TolLineas = Tolerancia
        Tramif.TolPuntos = Tolerancia
        Tramif.TolRedondeo = 0
        Tramif.PrimeraLineaRigida = 0 ' Ninguna linea sera rigida

        Dim ValRet As Integer

        ' Le metemos el poligono a tramificar
        Dim NumPuntos As Integer
        Dim NumPartes As Integer

        Dim Parte(1) As Integer
        '------------------------------------
        Parte(0) = 0 ' El primer valor tiene que ser siempre cero (y es el num total de partes!!!)
        Dim X(100) As Double
        Dim Y(100) As Double

        Dim linea As CatObjects.Line

        ' For Each converts each item to CatObjects.Line. An item that is not a line raises an
        ' error, and the function returns Nothing.
        For Each linea In ColSujetos
            ' Creando el poligono source
            PoliCreate2(linea, NumPuntos, NumPartes, Parte, X, Y)
            ' All lines go in as type 1 with no rigid line. The AddPoliLinea return value is not
            ' checked.
            Tramif.AddPoliLinea(1, NumPuntos, NumPartes, Parte(0), X(0), Y(0))
        Next

        ' Y tramificamos
        ValRet = Tramif.EjecutaTramificacion()
        If ValRet <> 1 Then
            MessageBox.Show("ERROR de programa al tramificar. No se puede unir líneas")
            GoTo GestErr
        End If

        ' Obtenemos los tramos
        Dim LineaCreada As Line
        ' Every piece GetTramo returns with ValRet 1 is output whatever its Inters value. Unlike
        ' DivideLinea and LineasInterseccion, nothing is filtered here.
        LineasSuperposicion = New Collection
        Dim Inters As Integer
        '------------------------------------------
        While ValRet = 1
            ' Los dimensionamos
            NumPuntos = UBound(Parte)
            NumPartes = UBound(X)
            ' This uses the same capacity protocol and single retry as the other GetTramo loops.
            ' The loop ends at the first reply other than 1.
            ValRet = Tramif.GetTramo(Inters, NumPuntos, NumPartes, Parte(0), X(0), Y(0))
            If ValRet = -3000 Then
                ' Redimensionamos
                If NumPuntos > UBound(Parte) Then ReDim Parte(NumPuntos + 1)
                If NumPartes > UBound(X) Then
                    ReDim X(NumPartes + 1)
                    ReDim Y(NumPartes + 1)
                End If
                ValRet = Tramif.GetTramo(Inters, NumPuntos, NumPartes, Parte(0), X(0), Y(0))
            End If
            If ValRet = 1 Then
                ' Creando la linea que se añadira a la salida
                '-----------------------------------------------
                LineaCreada = ShapeCreate2(22, NumPuntos, NumPartes, Parte, X, Y)
                LineasSuperposicion.Add(LineaCreada)
            End If
        End While

Sale:
        Exit Function

GestErr:
        LineasSuperposicion = Nothing
        ShowInfo("LineasSuperposicion")
        GoTo Sale
    End Function
    '========================================================================================================================
    Public Function EliminaPseudonodos(ByVal ColLineas As Collection) As Collection
        '========================================================================================================================
        ' Se asume que las lineas llegan sin superposicion
        ' Devuelve una coleccion de lineas sin pseudonodo
        Try
            ' x holds the collection index of the matching earlier line, with 0 meaning none was
            ' found. It is reset for each candidate line.
            Dim x As Integer
            Dim LineaTamb As Line
            ' ParEncontradas means the match was the other line's start point, so that line is
            ' reversed before joining. InvertirUnion means the match was this line's end point, so
            ' this line is reversed instead.
            Dim ParEncontradas As Boolean
            Dim InvertirUnion As Boolean

            ' Creamos una coleccion parcial de lineas de pares de coordenadas.
            Dim ColCoordsIni As New Strings
            Dim linea As Line
            Dim Parts As Points
            Dim Pto As Point
            ' Endpoints are keyed as trimmed "X;Y" text, so two ends count as the same node only
            ' when their printed coordinates match exactly. Only the first part of each line is
            ' used.
            For Each linea In ColLineas
                Parts = linea.Parts(0)
                Pto = Parts.Item(0)
                ' Insertamos el punto inicial  
                ColCoordsIni.Add(modCadenas.Trim(Pto.X.ToString) & ";" & modCadenas.Trim(Pto.Y.ToString))
                Pto = Parts.Item(Parts.Count - 1)
                ' Insertamos el punto final  
                ColCoordsIni.Add(modCadenas.Trim(Pto.X.ToString) & ";" & modCadenas.Trim(Pto.Y.ToString))
            Next

            Dim K As Integer
            Dim vector() As Integer
            If ColCoordsIni.Count > 0 Then
                ' vector gets one counter per stored key. With an empty ColLineas it stays
                ' unallocated, none of the loops run, and an empty collection is returned.
                ReDim vector(ColCoordsIni.Count - 1)
            End If
            For K = 0 To ColCoordsIni.Count - 1
                vector(K) = 0
            Next

            Dim IndPto As Integer
            Dim IContador As Integer
            For Each linea In ColLineas
                Parts = linea.Parts(0)
                Pto = Parts.Item(0)
                ' Incrementamos el punto inicial  
                IndPto = ColCoordsIni.Find(modCadenas.Trim(Pto.X.ToString) & ";" & modCadenas.Trim(Pto.Y.ToString))
                vector(IndPto) = vector(IndPto) + 1
                Pto = Parts.Item(Parts.Count - 1)
                ' Incrementamos el punto final  
                IndPto = ColCoordsIni.Find(modCadenas.Trim(Pto.X.ToString) & ";" & modCadenas.Trim(Pto.Y.ToString))
                vector(IndPto) = vector(IndPto) + 1
            Next
            Dim NumIniFin As Integer
            Dim Cont As Integer
            '
            ' Verificando si el nodo inicial pertenece a otra seccion.
            Dim ColLineas1 As New Collection
            Dim ColPseudoLin As New Collection

            ' Lines are visited from last to first, and each is compared only with lines of lower
            ' index. A line is therefore joined onto an earlier one before that earlier line is
            ' itself examined.
            For IContador = ColLineas.Count To 1 Step -1
                linea = ColLineas.Item(IContador)
                Parts = linea.Parts(0)
                Pto = Parts.Item(0)
                IndPto = ColCoordsIni.Find(modCadenas.Trim(Pto.X.ToString) & ";" & modCadenas.Trim(Pto.Y.ToString))
                Cont = vector(IndPto)
                Pto = Parts.Item(Parts.Count - 1)
                NumIniFin = ColCoordsIni.Find(modCadenas.Trim(Pto.X.ToString) & ";" & modCadenas.Trim(Pto.Y.ToString))
                K = vector(NumIniFin)
                ' Neither end is a pseudonode, so the line is kept as it is.
                If Cont <> 2 And K <> 2 Then
                    ColLineas1.Add(linea)
                ElseIf Cont = 2 And K = 2 And IndPto = NumIniFin Then
                    ' A closed line whose start and end share one key reaches a count of 2 from
                    ' itself alone. It is kept rather than treated as a pseudonode.
                    ColLineas1.Add(linea)
                Else
                    ' No tenemos dos tramos que se superponen, pero queremos ver si 
                    '  uno de nuestros extremos toca con el final de otra linea
                    Dim Pinic As Point
                    ' At least one end lies on a pseudonode. The search below looks for an earlier
                    ' line with an endpoint within 0.0001 of that end, and this line itself is not
                    ' added to ColLineas1.
                    Pinic = Parts.Item(0)
                    Dim Pfin As Point
                    Pfin = Parts.Item(Parts.Count - 1)
                    x = 0
                    Dim IContador2 As Integer
                    Dim distanciaTemp As Double
                    ' A Dim with an initialiser runs on every pass, so the 0.0001 search radius is
                    ' reset for each line.
                    Dim distanciaPc As Double = 0.0001
                    ' The search stops at the first candidate within the radius. The X-difference
                    ' test screens each endpoint before DistanceTo is computed.
                    For IContador2 = IContador - 1 To 1 Step -1
                        LineaTamb = ColLineas.Item(IContador2)
                        Dim Parts2 As Points
                        Parts2 = LineaTamb.Parts(0)
                        Dim P1 As Point
                        P1 = Parts2.Item(0)
                        Dim P2 As Point
                        P2 = Parts2.Item(Parts2.Count - 1)
                        x = 0
                        ' A start on a pseudonode is tried against the candidate's end first, then
                        ' its start. A match on the candidate's start sets ParEncontradas, so the
                        ' candidate is reversed to end at the shared node.
                        If Cont = 2 Then
                            If (Math.Abs(Pinic.X - P2.X) < distanciaPc) Then
                                distanciaTemp = Pinic.DistanceTo(P2)
                                If (distanciaTemp < distanciaPc) Then
                                    distanciaPc = distanciaTemp
                                    x = IContador2
                                    ParEncontradas = False
                                    InvertirUnion = False
                                    Exit For
                                End If
                            End If
                            '
                            If (Math.Abs(Pinic.X - P1.X) < distanciaPc) Then
                                distanciaTemp = Pinic.DistanceTo(P1)
                                If (distanciaTemp < distanciaPc) Then
                                    distanciaPc = distanciaTemp
                                    x = IContador2
                                    ParEncontradas = True
                                    InvertirUnion = False
                                    Exit For
                                End If
                            End If
                        End If
                        ' An end on a pseudonode sets InvertirUnion in both cases, so this line is
                        ' reversed to start at the shared node.
                        If K = 2 Then
                            If (Math.Abs(Pfin.X - P2.X) < distanciaPc) Then
                                distanciaTemp = Pfin.DistanceTo(P2)
                                If (distanciaTemp < distanciaPc) Then
                                    distanciaPc = distanciaTemp
                                    x = IContador2
                                    ParEncontradas = False
                                    InvertirUnion = True
                                    Exit For
                                End If
                            End If
                            If (Math.Abs(Pfin.X - P1.X) < distanciaPc) Then
                                distanciaTemp = Pfin.DistanceTo(P1)
                                If (distanciaTemp < distanciaPc) Then
                                    distanciaPc = distanciaTemp
                                    x = IContador2
                                    ParEncontradas = True
                                    InvertirUnion = True
                                    Exit For
                                End If
                            End If
                        End If
                        If (x <> 0) Then Exit For
                    Next IContador2

                    If (x <> 0) Then
                        ' Hay que hacer la union de los tramos ColLineas(IContador2) y ColLineas(IContador)
                        Dim Prt1 As Points
                        Dim Prt2 As Points
                        ' LineaTamb still holds the matched line, because every match leaves the
                        ' search right after it is assigned.
                        Prt1 = LineaTamb.Parts(0)
                        If ParEncontradas = True Then Prt1.Reverse()
                        Prt2 = linea.Parts(0)
                        If InvertirUnion = True Then Prt2.Reverse()

                        ' Compactamos la linea
                        Dim PtoFinAnt As Point ' Punto final
                        Dim PtoIniAct As Point ' Punto inicial del valor actual
                        ' After any reversal, Prt1 ends and Prt2 starts at the shared node. For
                        ' example, with A (0,0)-(5,0) matched by B (5,0)-(9,0), neither is
                        ' reversed, and A's points become (0,0),(5,0),(9,0).
                        PtoFinAnt = Prt1.Item(Prt1.Count - 1)
                        PtoIniAct = Prt2.Item(0)
                        ' Miramos si encaja
                        If PtoIniAct.DistanceTo(PtoFinAnt) >= 0.01 Then
                            ' The first point of this line is added only when it lies at least
                            ' 0.01 from the current last point, which avoids a duplicate vertex at
                            ' the shared node.
                            Prt1.Add(PtoIniAct)
                            PtoFinAnt = PtoIniAct
                        End If

                        Dim IPto As Integer
                        ' The remaining points of this line are appended in order to the point
                        ' list taken from the earlier line, which the backward loop examines
                        ' later.
                        For IPto = 1 To Prt2.Count - 1
                            ' Insertamos los puntos
                            PtoIniAct = Prt2.Item(IPto)
                            Prt1.Add(PtoIniAct)
                            PtoFinAnt = PtoIniAct
                        Next IPto
                        If Not PtoFinAnt Is PtoIniAct Then
                            Prt1.Remove(Prt1.Count - 1)
                            Prt1.Add(PtoIniAct)
                        End If

                    End If
                End If
            Next

            ' Only the lines collected in ColLineas1 are returned.
            EliminaPseudonodos = ColLineas1
        Catch ex As Exception
            ' On any exception, the input collection is returned after a message is shown.
            EliminaPseudonodos = ColLineas
            MessageBox.Show("Error eliminando pseudonodos: " & ex.Message)
        End Try
        '===================================================================================================

    End Function
    '========================================================================================================================
    Public Function LineasInterseccion(ByVal Linea As Line, _
                           ByVal ColSujetos As Collection, _
                                 Optional ByVal Tolerancia As Double = 0.0099, _
                                 Optional ByVal precision As Double = 0.00005 _
                                 ) As Collection
        '-----------------------------------------------------------------
        ' Compara una linea con una coleccion y devuelve las partes de la linea que quedan dentro
        ' de la coleccion. Las líneas de la coleccion deben estar construidas de modo que NO se superpongan
        ' en ningún caso. Es decir, que un mismo tramo de carretera sólo se refleja una vez en la base de datos
        '========================================================================================================================
        On Error GoTo GestErr

        ' With no subjects to compare against, the result is a single copy of the whole line made
        ' with ShapeCopy.
        If ColSujetos.Count = 0 Then
            LineasInterseccion = New Collection
            LineasInterseccion.Add(ShapeCopy(Linea))
            GoTo Sale
        End If

        Dim Tramif As New Tramificador.Tramifica
        Tramif.Precision = precision
        ' The offsets come from the first subject, not from Linea.
        Tramif.XOffset = Math.Round(ColSujetos.Item(1).Extent.center.X)
        Tramif.YOffset = Math.Round(ColSujetos.Item(1).Extent.center.Y)
        Tramif.TolLineas = Tolerancia
        Tramif.TolPuntos = Tolerancia
        Tramif.TolRedondeo = 0
        Tramif.PrimeraLineaRigida = 1 ' La primera linea (rigida)

        Dim ValRet As Integer

        ' Le metemos el poligono a tramificar
        Dim NumPuntos As Integer
        Dim NumPartes As Integer

        Dim Parte(1) As Integer
        '------------------------------------
        Parte(0) = 0 ' El primer valor tiene que ser siempre cero (y es el num total de partes!!!)
        Dim X(100) As Double
        Dim Y(100) As Double

        ' PoliDatos is declared Object, so subjects can be any shape PoliCreate2 accepts.
        Dim PoliDatos As Object
        ' Creando el poligono source (LINEA A DIVIDIR)
        PoliCreate2(Linea, NumPuntos, NumPartes, Parte, X, Y)
        ' Linea goes in first, as type 2, making it the rigid line selected by PrimeraLineaRigida.
        ' The subjects follow as type 1.
        Tramif.AddPoliLinea(2, NumPuntos, NumPartes, Parte(0), X(0), Y(0))

        ' Le metemos los poligonos a tramificar
        For Each PoliDatos In ColSujetos
            ' Creando el poligono source
            PoliCreate2(PoliDatos, NumPuntos, NumPartes, Parte, X, Y)
            Tramif.AddPoliLinea(1, NumPuntos, NumPartes, Parte(0), X(0), Y(0))
        Next

        ' Y tramificamos
        ValRet = Tramif.EjecutaTramificacion()
        If ValRet <> 1 Then
            MessageBox.Show("ERROR de programa al tramificar. No se puede unir líneas")
            GoTo GestErr
        End If

        ' Obtenemos los tramos
        Dim LineaCreada As Line
        LineasInterseccion = New Collection
        ' GetTramo sets Inters for each piece, and only the value 3 is kept below.
        Dim Inters As Integer
        '------------------------------------------
        While ValRet = 1
            ' Los dimensionamos
            NumPuntos = UBound(Parte)
            NumPartes = UBound(X)
            ValRet = Tramif.GetTramo(Inters, NumPuntos, NumPartes, Parte(0), X(0), Y(0))
            If ValRet = -3000 Then
                ' Redimensionamos
                If NumPuntos > UBound(Parte) Then ReDim Parte(NumPuntos + 1)
                If NumPartes > UBound(X) Then
                    ReDim X(NumPartes + 1)
                    ReDim Y(NumPartes + 1)
                End If
                ValRet = Tramif.GetTramo(Inters, NumPuntos, NumPartes, Parte(0), X(0), Y(0))
            End If
            ' Pieces with any other Inters value are read and discarded, so the loop still walks
            ' every piece before stopping at the first reply other than 1.
            If ValRet = 1 Then
                If Inters = 3 Then ' Si la intersección se produce en parte buena de la linea original
                    ' Hay que sacar toda la linea
                    LineaCreada = ShapeCreate2(22, NumPuntos, NumPartes, Parte, X, Y)
                    LineasInterseccion.Add(LineaCreada)
                End If
            End If
        End While

Sale:
        Exit Function

GestErr:
        ' Runtime errors and failed tramification both return Nothing after ShowInfo.
        LineasInterseccion = Nothing
        ShowInfo("LineasInterseccion")
        GoTo Sale
    End Function
End Module
