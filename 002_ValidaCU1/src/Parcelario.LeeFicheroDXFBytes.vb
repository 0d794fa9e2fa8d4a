' Reads a DXF sketch held in memory and turns it into a parcel outline plus one child Parcelario
' per enclosed area, each labelled from PG-AA text entities. PG-LP lines go through a first
' Tramificador instance to build the parcel polygon (mvarShape). PG-LI and PG-LS lines are merged,
' snapped to that outline and fed with it to a second instance, whose polygons become the
' children. The bytes are read twice: once by conectaLayersDXF for the layers, then pair by pair
' for the TEXT labels. Every problem is appended to Motivo, and the function returns True only
' when Motivo ends empty.
Imports System.io
Imports CatObjects

Partial Public Class Parcelario


    ''' <summary>
    ''' Tolerancia is used three ways: open segments shorter than it are accepted, intermediate-line
    ''' endpoints closer than it to the outline are snapped, and the snap radius is Tolerancia +
    ''' 0.01. Referencia is only the last fallback for the reference handed to conectaLayersDXF.
    ''' Motivo is cleared on entry and accumulates every message.
    ''' </summary>
    Public Function LeeFicheroDXF(ByVal bytesDXF As Byte(), ByRef Motivo As String, _
                                  Optional ByVal Tolerancia As Double = 0.05, Optional ByVal Referencia As String = "") As Boolean
        ' ---------------------------------------------------
        ' LEE EL CROQUIS DXF Y CARGA PARCELAS Y CONSTRUCCIONES
        ' ENTRADA:
        ' bytesDXF.- Bytes del fichero DXF. Los FXCC a partir del 01/01/2009 llegan comprimidos a la RGP
        '            y la aplicación de la RGP hace la descompresión antes de pasar el FXCC.
        ' Tolerancia.- Tolerancia para ver si un Dangle (una construcción abierta) es un error o se snapea
        ' SALIDA:
        ' ---------------------------------------------------
        Dim stm As MemoryStream
        ' sr is created only for the second, text-reading pass, so the Catch checks it for Nothing
        ' before closing it.
        Dim sr As StreamReader
        Dim Correcto As Boolean
        Try

            ' This stream feeds conectaLayersDXF; a second stream over the same bytes is opened
            ' later so the text scan starts at the beginning.
            stm = New MemoryStream(bytesDXF)


            Correcto = False
            Motivo = ""
            Dim Urbano As Boolean
            ' Types "U" and "D" count as urban. The flag later decides whether a child outside the
            ' parcel is detected by its centroid (rural) or by bounding-box overlap (urban).
            If mvarTipoParcela = "U" Or mvarTipoParcela = "D" Then
                Urbano = True
            Else
                Urbano = False
            End If
            Dim LayersDXF As MapLayer = Nothing, LayerLP As MapLayer = Nothing, LayerLI As MapLayer = Nothing, LayerLS As MapLayer = Nothing
            Dim newREFCATI1 As String
            ' The reference is the original one if set, otherwise ReferenciaCatastral, otherwise
            ' the Referencia argument.
            If mvarRefCatOriginal = "" Then
                newREFCATI1 = ReferenciaCatastral
            Else
                newREFCATI1 = mvarRefCatOriginal
            End If
            If newREFCATI1 = "" OrElse newREFCATI1 Is Nothing Then newREFCATI1 = Referencia

            Dim a As Integer
            ' When conectaLayersDXF returns False nothing else runs, and the function returns
            ' False with Motivo still empty.
            If conectaLayersDXF(stm, LayersDXF, LayerLI, LayerLS, LayerLP, newREFCATI1) Then
                ' The perimeter lines are looked up in LayerLI by their LAYER field; an empty
                ' result stops with a message.
                Dim rsLP As RecordSet = LayerLI.SearchExpression("LAYER='PG-LP'")
                If rsLP.EOF Then
                    Motivo = "No existe línea perimetral de la parcela (PG-LP)"
                    Exit Try
                End If
                ' El FXCC ya llega calado a la Sede, con coordenadas de proyecto
                Dim LinLP As Line = rsLP.fields("SHAPE").Value
                ' The offsets come from the right and top of the first PG-LP line's extent. They
                ' are rounded and given to both Tramificador instances.
                Dim offsetX As Double = LinLP.Extent.Right
                Dim offsetY As Double = LinLP.Extent.Top
                ' A top below 3000000 is rejected as not georeferenced; for example a sketch whose
                ' Top is 250 stops here.
                If offsetY < 3000000 Then
                    Motivo = "El FXCC no está georreferenciado."
                    Exit Try
                End If

                LinLP = Nothing

                ' Nueva tramificación
                Dim Tmf As New Tramificador.Tramifica
                ' LineasAux below repeats these four settings, so both passes work with the same
                ' precision and tolerances; change them together.
                Tmf.Precision = 0.0005
                Tmf.TolPuntos = 0.0095
                Tmf.TolLineas = 0.009
                Tmf.TolRedondeo = 0
                ' The offsets are whole numbers: a right edge of 431234.6 gives XOffset 431235.
                Tmf.XOffset = Math.Round(offsetX)
                Tmf.YOffset = Math.Round(offsetY)


                Dim i As Integer
                Dim Dentro As Boolean


                Dim nPartes As Integer, nPuntos As Integer
                ' The buffers start with two slots (indexes 0 and 1). The Tramificador calls
                ' report a larger need through trBufferInsuficiente, and the code grows the
                ' buffers on demand.
                Dim Partes(1) As Integer
                Dim CoorX(1) As Double
                Dim CoorY(1) As Double
                Dim Linea As CatObjects.Line
                Dim TotalHijos As Integer, ArrayModif As Integer, Lin As Integer

                ' MoveFirst rewinds the record set after the EOF test above. Each PG-LP line is
                ' added with first argument 3, and any return other than 1 aborts with the code in
                ' Motivo.
                rsLP.MoveFirst()
                While Not rsLP.EOF
                    ' hay que repasar el huevo para asegurar que el croquis tiene una y una sola perimetral
                    ' Esto se tiene que mejorar porque si hay más de una, el programa falla.
                    Linea = rsLP.Fields("Shape").Value
                    ' PoliCreate2 unpacks the line into part starts and X/Y arrays and sets
                    ' nPartes and nPuntos; Tmf receives the first element of each array.
                    PoliCreate2(Linea, nPartes, nPuntos, Partes, CoorX, CoorY)
                    a = Tmf.AddPoliLinea(3, nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                    If a <> 1 Then
                        Motivo = "ERROR en ADD, código: " & a
                        Exit Try
                    End If
                    rsLP.MoveNext()
                End While
                a = Tmf.ConstruyePoligonos(2)
                If a <> 1 Then
                    Motivo = "ERROR al construir polígonos, código: " & a
                    Exit Try
                End If
                ' Before the call the counts are set to the buffers' upper bounds. On
                ' trBufferInsuficiente they come back holding the size needed, only the arrays
                ' that are too small are reallocated to need + 1, and the call is repeated once.
                ' For example, if nPuntos comes back as 57 while CoorX is 0..1, then CoorX and
                ' CoorY become 0..58.
                nPartes = UBound(Partes)
                nPuntos = UBound(CoorX)
                a = Tmf.GetPoligono(nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                If a = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If nPartes > UBound(Partes) Then ReDim Partes(nPartes + 1)
                    If nPuntos > UBound(CoorX) Then
                        ReDim CoorX(nPuntos + 1)
                        ReDim CoorY(nPuntos + 1)
                    End If
                    a = Tmf.GetPoligono(nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                End If
                ' A return of 1 delivers a polygon, 0 means none was built, and anything else is
                ' an error code. The first polygon becomes mvarShape, the outline that every later
                ' step measures against.
                If a = 1 Then
                    ' A usable polygon needs at least one part and three points; anything smaller
                    ' stops with the counts in Motivo.
                    If nPartes < 1 Or nPuntos < 3 Then
                        Motivo = "Numpartes = " & nPartes & ", NumPuntos = " & nPuntos
                        Exit Try
                    Else
                        mvarShape = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, nPartes, nPuntos, Partes, CoorX, CoorY)
                        If mvarShape Is Nothing Then
                            Motivo = "Error: PerimetroCU1 es Nothing"
                            Exit Try
                        End If
                    End If
                ElseIf a = 0 Then
                    Motivo = "ERROR: el FXCC no tiene línea perimetral cerrada. No se puede incorporar."
                    Exit Try
                Else
                    Motivo = "ERROR descargando polígonos, código= " & a
                    Exit Try
                End If
                ' The remaining polygons are drained until GetPoligono returns 0, reusing the
                ' buffers as grown so far.
                nPartes = UBound(Partes)
                nPuntos = UBound(CoorX)
                While a <> 0
                    a = Tmf.GetPoligono(nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                    If a = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                        If nPartes > UBound(Partes) Then ReDim Partes(nPartes + 1)
                        If nPuntos > UBound(CoorX) Then
                            ReDim CoorX(nPuntos + 1)
                            ReDim CoorY(nPuntos + 1)
                        End If
                        a = Tmf.GetPoligono(nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                    End If
                    If a = 1 Then
                        Dim PgPAux As Polygon
                        PgPAux = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, nPartes, nPuntos, Partes, CoorX, CoorY)
                        Dim PgP As Polygon = QuitaAgujeros(mvarShape)

                        '   los fxcc, ya llegan calados, con coordenadas proyectadas y comprobar la validez del fxcc NO es necesario
                        '   los FXCC se graban con las coordenadas proyectadas !
                        Dentro = mvarShape.IsPointIn(PgPAux.Parts(0)(0))
                        ' A polygon outside the outline is reported as a second enclosure. Each of
                        ' its rings is closed by appending its first point when the last point
                        ' differs, then added as a part of mvarShape, so later area and
                        ' containment tests include it.
                        If Dentro = False Then
                            Motivo = Motivo & "ERROR: el FXCC tiene más de un recinto. No se puede incorporar."
                            Dim Pp As Points
                            For Each Pp In PgPAux.Parts
                                If Pp(Pp.Count - 1).DistanceTo(Pp(0)) > 0 Then Pp.Add(Pp(0), "")
                                mvarShape.Parts.Add(Pp, "")
                            Next Pp
                        End If
                    End If
                End While
                ' Construcciones abiertas (dangle)
                a = 1
                Dim Lin1 As CatObjects.Line

                ' The dangle loop continues only while GetDangle returns 1. A non-zero error code
                ' is reported as an open segment and then ends the loop.
                While a = 1
                    ' Rescatamos todos los dangles hasta que ya no hay más
                    nPartes = UBound(Partes)
                    nPuntos = UBound(CoorX)
                    a = Tmf.GetDangle(ArrayModif, nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                    If a = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                        If nPartes > UBound(Partes) Then ReDim Partes(nPartes + 1)
                        If nPuntos > UBound(CoorX) Then
                            ReDim CoorX(nPuntos + 1)
                            ReDim CoorY(nPuntos + 1)
                        End If
                        a = Tmf.GetDangle(ArrayModif, nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                    End If
                    If a <> 0 Then
                        Dim TramoAceptado As Boolean = False
                        If a = 1 Then
                            Lin1 = ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, nPartes, nPuntos, Partes, CoorX, CoorY)
                            ' With Tolerancia 0.05, a dangle 0.03 long is accepted silently, while
                            ' one 0.2 long is reported with its first two vertices.
                            If Lin1.Length < Tolerancia Then TramoAceptado = True
                        End If
                        If TramoAceptado = False Then
                            Motivo = Motivo & "ERROR: Hay tramos abiertos: (" & CoorX(0) & ", " & CoorY(0) & ") (" & CoorX(1) & ", " & CoorY(1) & ") ..."
                        End If
                    End If
                End While

                ' A zero area here is reported but does not stop processing.
                If mvarShape.Area = 0 Then
                    Motivo = Motivo & "ERROR de programa: aparece el FXCC con superficie cero. Es un error que hay que investigar!"
                End If

                ' Creamos la linea del poligono
                Dim LineaPg As Line
                ' LineaPg is the parcel boundary as a line and is used only for the endpoint
                ' distance tests below.
                LineaPg = PoliAsLine(mvarShape)


                Dim LineasAux As New Tramificador.Tramifica
                LineasAux.Precision = 0.0005
                LineasAux.TolPuntos = 0.0095
                LineasAux.TolLineas = 0.009
                LineasAux.TolRedondeo = 0
                LineasAux.XOffset = Math.Round(offsetX)
                LineasAux.YOffset = Math.Round(offsetY)
                ' PrimeraLineaRigida is set before anything is added, and the outline added next
                ' is the first polyline this instance receives.
                LineasAux.PrimeraLineaRigida = 1


                ' mvarShape now includes any rings appended above, so they also enter the second
                ' pass.
                PoliCreate2(mvarShape, nPartes, nPuntos, Partes, CoorX, CoorY)
                LineasAux.AddPoliLinea(3, nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                ' Ahora vamos con las lineas intermedias
                Dim Union As Collection = New Collection
                ' The intermediate lines also come from LayerLI; both PG-LI and PG-LS are taken
                ' together.
                rsLP = LayerLI.SearchExpression("LAYER='PG-LI' OR LAYER='PG-LS'")
                While Not rsLP.EOF
                    Linea = rsLP.Fields("SHAPE").Value
                    Union.Add(Linea, "", "")
                    rsLP.MoveNext()
                End While
                ' LineasUnion merges the collected lines using the same 0.0095 and 0.0005 values
                ' set as TolPuntos and Precision.
                Union = LineasUnion(Union, 0.0095, 0.0005)
                Dim dis As Double
                For Each Linea In Union
                    PoliCreate2(Linea, nPartes, nPuntos, Partes, CoorX, CoorY)
                    Dim pt As New CatObjects.Point
                    pt.X = CoorX(0)
                    pt.Y = CoorY(0)
                    ' Only endpoints are snapped. With Tolerancia 0.05, a start point 0.03 from
                    ' the boundary is moved onto mvarShape using a search radius of 0.06, while
                    ' one 0.08 away stays where it is.
                    dis = LineaPg.DistanceTo(pt)
                    If dis < Tolerancia Then
                        GeomLib.SnapPoint(False, False, Tolerancia + 0.01, Tolerancia + 0.01, pt, mvarShape, ShapeTypeConstants.moShapeTypeLine, -1, -1, 1)
                        CoorX(0) = pt.X
                        CoorY(0) = pt.Y
                    End If
                    ' nPuntos is a point count, so the last vertex is at index nPuntos - 1.
                    pt.X = CoorX(nPuntos - 1)
                    pt.Y = CoorY(nPuntos - 1)
                    dis = LineaPg.DistanceTo(pt)
                    If dis < Tolerancia Then
                        GeomLib.SnapPoint(False, False, Tolerancia + 0.01, Tolerancia + 0.01, pt, mvarShape, ShapeTypeConstants.moShapeTypeLine, -1, -1, 1)
                        CoorX(nPuntos - 1) = pt.X
                        CoorY(nPuntos - 1) = pt.Y
                    End If
                    ' Intermediate lines are added with first argument 1, whereas the outline was
                    ' added with 3.
                    LineasAux.AddPoliLinea(1, nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                Next Linea
                Union = Nothing
                ' Tramificamos los polígonos y las líneas
                Dim a1 As Integer = LineasAux.EjecutaTramificacion
                If a1 <> 1 Then
                    Motivo = "Error tramificando"
                    Exit Try
                Else
                    Tmf = LineasAux
                    a = Tmf.ConstruyePoligonos(1)
                    If a <> 1 Then
                        Motivo = "Error construyendo polígonos"
                        Exit Try
                    Else
                        ' Recorremos el layer de centroides de construcciones para añadir los hijos de añadir obra nueva
                        Dim Construcciones As Integer = 0, longit As Integer = 19
                        ' The label arrays start as 0..19. Slot 0 is never used because the
                        ' counter is incremented before each store, so valid entries run from 1 to
                        ' Construcciones.
                        Dim coorX1(longit), coorY1(longit) As Double
                        Dim ref(longit) As String
                        Dim linea1 As Boolean

                        rsLP = Nothing
                        Dim texto As String, codigo As String
                        ' Lee2dxf returns one group-code/value pair per call; a False return ends
                        ' the whole scan.
                        stm = New MemoryStream(bytesDXF)
                        sr = New StreamReader(stm)
                        Dim sTexto As String
                        Dim refPar As String
                        Dim cX1 As Double, cY1 As Double
                        Dim Alt1 As Double, Alt2 As Double, Alt3 As Double
                        Dim Rot1 As Double
                        While Not sr.EndOfStream
                            If Not Lee2dxf(sr, codigo, texto) Then Exit While
                            ' Only a code-0 SECTION pair followed by a code-2 ENTITIES pair starts
                            ' entity processing; everything before it is skipped pair by pair.
                            If Val(Trim(codigo)) = 0 And texto = "SECTION" Then
                                If Not Lee2dxf(sr, codigo, texto) Then Exit While
                                If Val(Trim(codigo)) = 2 And texto = "ENTITIES" Then
                                    linea1 = False
                                    Do
                                        ' When TEXT parsing stops, it has already read the next
                                        ' entity's code-0 pair. Setting linea1 to True makes the
                                        ' next pass reuse that pair instead of reading past it.
                                        If Not linea1 Then
                                            If Not Lee2dxf(sr, codigo, texto) Then Exit While
                                        Else
                                            linea1 = False
                                        End If
                                        ' Pairs with codes other than 0 outside a TEXT entity are
                                        ' skipped. LINE, POINT and POLYLINE are recognised but not
                                        ' processed.
                                        Select Case Val(Trim(codigo))
                                            Case 0    'Principio de entidad, tipo entidad
                                                Select Case texto
                                                    Case "LINE"
                                                    Case "POINT"
                                                    Case "TEXT"
                                                        ' These locals have no initializer, so a TEXT entity
                                                        ' that lacks a group code keeps the value read for
                                                        ' the previous TEXT entity. Only iAlign72 and
                                                        ' iAlign73 are reset to 0 each time.
                                                        Dim x1 As Double, x2 As Double, y1 As Double, y2 As Double, nivel As Double
                                                        Dim iAlign72 As Integer = 0, iAlign73 As Integer = 0
                                                        Dim ref1 As String
                                                        Do
                                                            If Not Lee2dxf(sr, codigo, texto) Then Exit Do
                                                            Select Case Val(Trim(codigo))
                                                                Case 8 ' Effective name of layer.
                                                                    ref1 = texto
                                                                Case 10 ' X Location of text.
                                                                    x1 = MiVal(texto)
                                                                Case 20 ' Y Location of text.
                                                                    y1 = MiVal(texto)
                                                                Case 11 ' 2nd alignment point (if given) [X in OCS] [ acAlignmentLeft~acAlignmentAlign~acAlignmentFit if Val(Trim(codigo)) = 72,73,74 <> 0]
                                                                    x2 = MiVal(texto)
                                                                Case 21 ' 2nd alignment point (if given) [Y in OCS].
                                                                    y2 = MiVal(texto)
                                                                Case 40 ' Text height.
                                                                    nivel = MiVal(texto)
                                                                Case 1 ' Default value (the string itself).
                                                                    sTexto = texto
                                                                Case 50 ' Text rotation [In Radians].
                                                                    Rot1 = MiVal(texto)
                                                                Case 72 '  Horizontal text justification type.
                                                                    iAlign72 = CInt(MiVal(texto))
                                                                Case 73 '  Vertical text justification type.
                                                                    iAlign73 = CInt(MiVal(texto))
                                                                    '  88  Result of calling define after having applied variables to the raw default value string.  [Obsolete]
                                                                    '  255 Raw default value string.  [Obsolete]
                                                            End Select
                                                        Loop Until Val(Trim(codigo)) = 0
                                                        ' Text with no justification (72 and 73 both 0) is
                                                        ' placed at its 10/20 point. Any justification, for
                                                        ' example 72 = 1, uses the 11/21 alignment point
                                                        ' instead.
                                                        If iAlign72 = 0 And iAlign73 = 0 Then
                                                            cX1 = x1
                                                            cY1 = y1
                                                        Else
                                                            cX1 = x2
                                                            cY1 = y2
                                                        End If
                                                        ' Only texts on layer PG-AA are recorded; texts on
                                                        ' other layers are read and then discarded.
                                                        Select Case ref1
                                                            Case "PG-AA"
                                                                Construcciones = Construcciones + 1
                                                                ' The arrays grow in steps of 19. The 19th label
                                                                ' raises longit to 38 before it is stored, and
                                                                ' Preserve keeps the earlier labels.
                                                                If Construcciones >= longit Then
                                                                    longit = longit + 19
                                                                    ReDim Preserve coorX1(longit)
                                                                    ReDim Preserve coorY1(longit)
                                                                    ReDim Preserve ref(longit)
                                                                End If
                                                                coorX1(Construcciones) = cX1
                                                                coorY1(Construcciones) = cY1
                                                                ' Building codes are trimmed and upper-cased, " pto
                                                                ' " becomes "P" and an empty text becomes "?".
                                                                ' Subparcela codes are lower-cased.
                                                                If Not CodigoEsSubparcela(sTexto) Then
                                                                    sTexto = UCase(Trim(sTexto))
                                                                    If sTexto = "PTO" Then sTexto = "P"
                                                                    If sTexto = "" Then sTexto = "?"
                                                                Else
                                                                    sTexto = LCase(sTexto)
                                                                End If
                                                                ref(Construcciones) = sTexto
                                                        End Select
                                                        linea1 = True
                                                    Case "POLYLINE"
                                                    ' ENDSEC leaves the Do, and the Exit While after the
                                                    ' loop ends the scan, so only the first ENTITIES
                                                    ' section is read.
                                                    Case "ENDSEC"
                                                        ' salimos incondicionalmente
                                                        Exit Do
                                                End Select
                                        End Select ' Select Case Val(Trim(codigo))
                                    Loop
                                    Exit While
                                End If
                            End If
                        End While ' Not sr.EndOfStream
                        ' The streams are closed here on the normal path; the Catch closes them on
                        ' failure.
                        sr.Close()
                        stm.Close()
                        sr.Dispose()
                        stm.Dispose()

                        ' PgPSinAgujeros is the outline without holes. It later tells a point
                        ' inside a hole (outside mvarShape but inside this) from a point wholly
                        ' outside the parcel.
                        Dim PgPSinAgujeros As Polygon = QuitaAgujeros(mvarShape)
                        nPartes = UBound(Partes)
                        nPuntos = UBound(CoorX)
                        Dim PuntoPg As Point
                        Dim IndEtiqueta As Integer
                        a = 1
                        ' Each polygon from the second pass becomes one child, labelled by an
                        ' unused PG-AA point inside it if there is one.
                        While a <> 0
                            ' Rescatamos todos los polígonos resultantes y miramos si dentro contienen un centroide de patata
                            a = Tmf.GetPoligono(nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                            If a = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                                If nPartes > UBound(Partes) Then ReDim Partes(nPartes + 1)
                                If nPuntos > UBound(CoorX) Then
                                    ReDim CoorX(nPuntos + 1)
                                    ReDim CoorY(nPuntos + 1)
                                End If
                                a = Tmf.GetPoligono(nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                            End If
                            If a = 1 Then
                                Dim PgP As Polygon = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, nPartes, nPuntos, Partes, CoorX, CoorY)
                                PuntoPg = New CatObjects.Point ' punto patata
                                Dim CentroidePg As CatObjects.Point = Nothing ' centroide de la construcción del punto patata
                                Dim NumCentroides As Integer = 0

                                ' This counts the unused labels inside the polygon. IndEtiqueta
                                ' keeps the last one found, which is enough when there is exactly
                                ' one.
                                For i = 1 To Construcciones
                                    If ref(i) <> "" Then
                                        PuntoPg.X = coorX1(i)
                                        PuntoPg.Y = coorY1(i)
                                        If PgP.IsPointIn(PuntoPg) Then
                                            NumCentroides = NumCentroides + 1
                                            IndEtiqueta = i
                                        End If
                                    End If
                                Next i
                                ' distmin holds the largest distance found so far, so with labels
                                ' 0.4 and 1.2 from the edge, the one at 1.2 wins.
                                If NumCentroides > 1 Then
                                    'Si hay más de un centroide dentro del polígono nos quedamos con el más alejado del borde
                                    Dim LineaPgP As Line, distmin As Double = 0
                                    LineaPgP = PoliAsLine(PgP)
                                    For i = 1 To Construcciones
                                        If ref(i) <> "" Then
                                            PuntoPg.X = coorX1(i)
                                            PuntoPg.Y = coorY1(i)
                                            If PgP.IsPointIn(PuntoPg) Then
                                                dis = LineaPgP.DistanceTo(PuntoPg)
                                                If dis > distmin Then
                                                    distmin = dis
                                                    IndEtiqueta = i
                                                End If
                                            End If
                                        End If
                                    Next i
                                End If
                                ' With no label inside, the polygon's own centroid is used and the
                                ' placeholder "¿*?" is resolved in the pass below.
                                If NumCentroides = 0 Then
                                    CentroidePg = GeomLib.GetCentroide(PgP, 0)
                                    refPar = "¿*?"
                                Else
                                    PuntoPg.X = coorX1(IndEtiqueta)
                                    PuntoPg.Y = coorY1(IndEtiqueta)
                                    CentroidePg = PuntoPg
                                    refPar = ref(IndEtiqueta)
                                    ' Clearing the entry marks the label as used, so no other
                                    ' polygon can take it.
                                    ref(IndEtiqueta) = ""
                                End If
                                If Not CentroidePg Is Nothing Then
                                    ' The child is cloned from Me and then gets its own point,
                                    ' type, codes and shape. Subparcela codes are stored in both
                                    ' Subparcela and Constru.
                                    Dim Hijo As Parcelario = Me.Clonar
                                    Hijo.CoorX = CentroidePg.X
                                    Hijo.CoorY = CentroidePg.Y
                                    If CodigoEsSubparcela(refPar) = False Then
                                        Hijo.Tipo = declaresSDE.TiposObjetos.Edificio
                                        Hijo.Constru = refPar
                                    Else
                                        Hijo.Tipo = declaresSDE.TiposObjetos.Subparcela
                                        Hijo.Subparcela = refPar
                                        Hijo.Constru = refPar
                                    End If
                                    Hijo.shape = PgP
                                    Hijos.Add(Hijo, "", "")
                                End If
                            End If ' If a = 1 Then
                        End While ' Fin del while

                        ' The children are walked from last to first so that Remove(Lin) does not
                        ' shift items that have not been visited yet.
                        TotalHijos = mvarHijos.Count
                        ' Primero los que son de ¿*? :     ahora está en mvarHijos y esperemos que antes estuviera en Hijos.
                        For Lin = TotalHijos To 1 Step -1
                            Dim hijo1 As Parcelario = mvarHijos.Item(Lin)
                            If hijo1.Constru = "¿*?" Then
                                ' BUSCAMOS el centroide de construcción más cercano
                                Dim dist As Double
                                ' This looks for the nearest unused label strictly within 2 of the
                                ' child's boundary. Labels at 0.8 and 1.5 give 0.8, while a single
                                ' label at 2.3 gives none.
                                dist = 2
                                IndEtiqueta = 0
                                Lin1 = PoliAsLine(hijo1.shape)
                                For i = 1 To Construcciones
                                    If ref(i) <> "" Then
                                        PuntoPg.X = coorX1(i)
                                        PuntoPg.Y = coorY1(i)
                                        dis = Lin1.DistanceTo(PuntoPg)
                                        If dis < dist Then
                                            dist = dis
                                            IndEtiqueta = i
                                        End If
                                    End If
                                Next i
                                ' With no label found, urban children get "?" and rural ones
                                ' become subparcela "   0". A centroid inside the outline is then
                                ' reported. A centroid in a hole removes the child. A centroid
                                ' wholly outside falls through to the checks below.
                                If IndEtiqueta = 0 Then
                                    If mvarTipoParcela = "U" Or mvarTipoParcela = "D" Then
                                        hijo1.Constru = "?"
                                    Else
                                        hijo1.Tipo = declaresSDE.TiposObjetos.Subparcela
                                        hijo1.Subparcela = "   0"
                                        hijo1.Constru = "   0"
                                    End If
                                    PuntoPg = hijo1.Centroide
                                    Dentro = mvarShape.IsPointIn(PuntoPg)
                                    If Dentro = True Then
                                        Motivo = Motivo & " Hay recintos sin centroide: X= " & PuntoPg.X & " , Y= " & PuntoPg.Y
                                    Else
                                        Dentro = PgPSinAgujeros.IsPointIn(PuntoPg)
                                        If Dentro = True Then
                                            mvarHijos.Remove(Lin)
                                            hijo1 = Nothing
                                        End If
                                    End If
                                Else
                                    ' Urban children take the label only as Constru. Rural ones
                                    ' take it as both codes, and become Subparcela only if the
                                    ' label is a subparcela code.
                                    If mvarTipoParcela = "U" Or mvarTipoParcela = "D" Then
                                        hijo1.Constru = ref(IndEtiqueta)
                                    Else
                                        If CodigoEsSubparcela(ref(IndEtiqueta)) Then hijo1.Tipo = declaresSDE.TiposObjetos.Subparcela
                                        hijo1.Subparcela = ref(IndEtiqueta)
                                        hijo1.Constru = ref(IndEtiqueta)
                                    End If
                                    ref(IndEtiqueta) = ""
                                End If
                            End If
                            If Not hijo1 Is Nothing Then
                                ' Rural children whose centroid lies outside the outline are
                                ' reported and removed. Urban children are removed only when their
                                ' box does not overlap the parcel's box, with a margin argument of
                                ' 10.
                                If Urbano = False Then
                                    Dentro = mvarShape.IsPointIn(hijo1.Centroide)
                                    If Dentro = False Then
                                        Motivo = Motivo & vbCrLf & " Hay subparcelas fuera del contorno; Centroide: X= " & hijo1.Centroide.X & "  Y= " & hijo1.Centroide.Y
                                        mvarHijos.Remove(Lin)
                                    End If
                                Else
                                    ' Si el recinto está mucho más lejos que la parcela
                                    If Not GeomShapeLib.ShapeBoxOverlap(mvarShape, hijo1.shape, 10) Then
                                        Motivo = Motivo & vbCrLf & "Elemento de construcción muy lejos de la parcela, se ha eliminado."
                                        mvarHijos.Remove(Lin)
                                    End If
                                End If
                            End If ' If Not hijo1 Is Nothing Then
                        Next Lin
                        Dim Hijo2 As Parcelario
                        ' Luego los normales
                        For Each Hijo2 In mvarHijos
                            If Hijo2.Tipo = declaresSDE.TiposObjetos.Edificio Then
                                ' Si el campo se ha rellenado mal, arreglarlo antes de empezar
                                If Len(Hijo2.Constru) > 1 Then
                                    If Left(Hijo2.Constru, 1) = "+" Then
                                        Hijo2.Constru = Right(Hijo2.Constru, Len(Hijo2.Constru) - 1)
                                    End If
                                End If
                                ' The SOLAR-to-SUELO rename happens after AlturasCU1, so
                                ' validation still sees "SOLAR".
                                If AlturasCU1(Hijo2.Constru, Alt1, Alt2, Alt3, 0) = False Then
                                    Motivo = Motivo & " Código de construcción no conforme a norma: " & Hijo2.Constru
                                End If
                                If Hijo2.Constru = "SOLAR" Then Hijo2.Constru = "SUELO"
                            Else
                                If ValidaSubParcela(Hijo2.Subparcela) = False Then
                                    Motivo = Motivo & " Código de subparcela no conforme a norma: " & Hijo2.Subparcela
                                End If
                            End If ' If Hijo2.Tipo = TiposObjetos.Edificio Then

                        Next Hijo2
                        ' Revisar que todos los puntos patata se han utilizado  
                        For i = 1 To Construcciones
                            If ref(i) <> "" Then
                                PuntoPg = New CatObjects.Point
                                PuntoPg.X = coorX1(i)
                                PuntoPg.Y = coorY1(i)
                                Dentro = mvarShape.IsPointIn(PuntoPg)
                                If Dentro Then
                                    Motivo = Motivo & " Hay centroides sin recinto: " & ref(i)
                                End If
                            End If
                        Next i
                        ' Construcciones abiertas (dangle)
                        ' Ultima tramificación
                        a = 1
                        ' This final dangle pass reads the second Tramificador. Messages are
                        ' separated by line breaks and show the first and last vertex of each open
                        ' segment.
                        While a = 1
                            ' Rescatamos todos los dangles hasta que ya no hay más
                            nPartes = UBound(Partes)
                            nPuntos = UBound(CoorX)
                            a = Tmf.GetDangle(ArrayModif, nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                            If a = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                                If nPartes > UBound(Partes) Then ReDim Partes(nPartes + 1)
                                If nPuntos > UBound(CoorX) Then
                                    ReDim CoorX(nPuntos + 1)
                                    ReDim CoorY(nPuntos + 1)
                                End If
                                a = Tmf.GetDangle(ArrayModif, nPartes, nPuntos, Partes(0), CoorX(0), CoorY(0))
                            End If
                            If a <> 0 Then
                                Dim TramoAceptado As Boolean = False
                                If a = 1 Then
                                    Dim Lin1B1 As CatObjects.Line = ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, nPartes, nPuntos, Partes, CoorX, CoorY)
                                    If Lin1B1.Length < Tolerancia Then TramoAceptado = True
                                End If
                                If TramoAceptado = False Then
                                    If Motivo <> "" Then Motivo = Motivo & vbCrLf
                                    Motivo = Motivo & "Hay tramos abiertos de construcción: (" & CoorX(0) & ", " & CoorY(0) & ") (" & CoorX(nPuntos - 1) & ", " & CoorY(nPuntos - 1) & ") ..."
                                End If
                            End If
                        End While
                        Dim coor As Point
                        ' The parcel's own coordinates are set to the centroid of the final
                        ' outline.
                        coor = GetCentroide(mvarShape, 0)
                        mvarCoorX = coor.X
                        mvarCoorY = coor.Y
                        ' Any text in Motivo makes the result False, including notices such as a
                        ' removed far element.
                        If Motivo = "" Then
                            Correcto = True
                        End If

                    End If
                End If

            End If
        Catch ex As Exception
            ' Any exception replaces the accumulated Motivo with its message, and the streams are
            ' closed if they were opened.
            Motivo = "Error de programa en LeeFicheroDXF. " & ex.Message
            If Not sr Is Nothing Then
                sr.Close()
                sr.Dispose()
            End If

            If Not stm Is Nothing Then
                stm.Close()
                stm.Dispose()
            End If
            Correcto = False
        End Try
        LeeFicheroDXF = Correcto
    End Function
End Class
