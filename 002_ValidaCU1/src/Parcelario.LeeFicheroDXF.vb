' Loads a parcel's cadastral DXF into this Parcelario. A first Tramifica joins the PG-LP lines
' into the parcel outline. A second Tramifica then takes that outline as a rigid line together
' with the PG-LI/PG-LS lines, whose ends are first snapped onto it, and yields the recintos. A
' separate text scan of the same file collects PG-AA labels, which are matched to recintos by
' containment and then by proximity to build the child objects. All calls share the same
' coordinate buffers, which grow on demand, and a label table in which an emptied code marks a
' used label. Tramification must run before polygon building and labels must be read before
' matching; most problems are appended to Motivo and do not stop the run.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Collections.Generic
Partial Public Class Parcelario
	
	
	''' <summary>
	''' Reads one parcel's DXF, builds its outline from PG-LP and its child recintos from
	''' PG-LI/PG-LS, and matches them to PG-AA labels. Any Exit Function returns False, with the
	''' reason in Motivo when one was set. Motivo gathers every problem found, separated by spaces
	''' or line breaks, and the function returns True only when Motivo ends empty.
	''' </summary>
	Public Function LeeFicheroDXF(ByVal FicheroCU1 As String, ByRef Motivo As String, Optional ByVal Tolerancia As Double = 0.05) As Boolean
		
		' Etapas de la funcion:
		' 		- Crea tramificador con lo que hay en Layer "PG-LP"
		
		' Reglas:
		'   1.- El tamaño de la tolerancia debe ser menor que la mitad de aquello que se quiera detectar
		'   2.- Todas las coordenadas que se lean deben corresponder a sistema "MAP", es decir, hay que partir
		'       como centro de referencia de la Coordenada "Y" encontrada en el Layer PG-LP en la primera entidad
		'       y de la "X" del mismo en la primera entidad
		
		Dim Canv As StreamReader = New StreamReader(FicheroCU1) 'The name for your drawing file object
		
		Dim Valor As String
		Dim Code As String
		Dim CoorX As Double 'IN
		Dim CoorY As Double 'IN
		Dim MAXETIQ As Integer
		Dim NumPartes As Integer
		' EnBloque is set after a TEXT entity, whose reader stops only after it has consumed the
		' next entity's code-0 pair. The flag tells the entity loop to reuse that pair instead of
		' reading a new one, so the entity that follows a TEXT is not skipped.
		Dim EnBloque As Boolean
		
		Dim VectorX() As Double
		Dim VectorY() As Double
		' Label table filled from PG-AA texts and indexed together with VectorX and VectorY. An
		' empty code marks a label already given to a recinto, which is why blank label texts are
		' stored as "?" instead.
		Dim VectorCodigo() As String
		
		Dim NumEtiquetas As Integer
		
		Dim ContornoSinHuecos As CatObjects.Polygon
		Dim SHPParcela As CatObjects.Polygon
		Dim PerimetroCU1 As CatObjects.Polygon
		Dim SHPParcelaAsLine As CatObjects.Line
		
		Dim IndEtiqueta As Integer
		
		Dim NumPartesH As Integer
		Dim NumPtosH As Integer
		
		Dim UnCentroide As CatObjects.Point 'No hay que liberar memoria de objetos que se devuelven como resultado
		
		Dim InfoTramos As CatObjects.Tramificador.Tramifica
		
		' Shared working buffers passed to every PoliCreate2, AddPoliLinea, GetPoligono and
		' GetDangle call. The library receives the first element of each, and the capacity is
		' passed as the UBound.
		Dim PListaCoordenadasX() As Double
		Dim PListaCoordenadasY() As Double
		Dim PListaNodos() As Integer
		
		Dim ExitCode As Integer
		
		Dim Dentro As Boolean 'OUT
		
		Dim OtroRecinto As CatObjects.Polygon, Distancia As Double
		
		' Variables del Tramificador
		Dim InfoTramos2 As CatObjects.Tramificador.Tramifica
		Dim LineaPerimetroCU1 As CatObjects.Line
		Dim LineaRecinto As CatObjects.Line
		Dim POBJH As Parcelario
		
		Dim ValorK As Double
		Dim ValorA As Double
		Dim ValorT As Double
		Dim EsSubparcela As Boolean
		
		Dim IndC As Integer
		Dim Parte As CatObjects.Points
		
		Dim IndP As Integer
		
		Dim Ht As Integer
		Dim POBJ2 As Parcelario
		
		Dim ExitCode_Renamed As Boolean
		
		Try
			
			ExitCode_Renamed = False
			Motivo = "" 'Inicializa cadena con el motivo de rechazo
			
			' Si es una UNIDAD son números reales, si es rústica no...
			If mvarTipoParcela = "U" Or mvarTipoParcela = "D" Then
				' EsSubparcela is true for every type other than U and D. Near the end it chooses
				' between the centroid-inside check for subparcels and the box-overlap check for
				' buildings.
				EsSubparcela = False
			Else
				EsSubparcela = True
			End If
			
			Dim SCGLayerP As CatObjects.MapLayer = Nothing, SCGLayerL As CatObjects.MapLayer = Nothing
			Dim SCGLayerT As CatObjects.MapLayer = Nothing, SCGLayerC As CatObjects.MapLayer = Nothing
			' Only the line layer is queried below; when the connection fails the function leaves
			' with Motivo still empty.
			If Not Conexiones.conectaLayersDXF(FicheroCU1, SCGLayerP, SCGLayerL, SCGLayerT, SCGLayerC, True) Then Exit Function

            Dim rsLineas As CatObjects.RecordSet
            rsLineas = SCGLayerL.SearchExpression("LAYER='PG-LP'")
            If rsLineas.EOF Then
                Motivo = "No existe línea perimetral de la parcela (PG-LP)"
                Exit Function
            End If
            ' Only the first PG-LP record is read here. The right and top edges of its extent
            ' become the origin offsets for both Tramifica instances, and a top edge below 3000000
            ' stops the read.
            LineaPerimetroCU1 = rsLineas.fields("SHAPE").Value
            CoorX = LineaPerimetroCU1.Extent.Right
            CoorY = LineaPerimetroCU1.Extent.Top
            If CoorY < 3000000 Then
                Motivo = "El FXCC no está georreferenciado."
                Exit Function
            End If
            LineaPerimetroCU1 = Nothing

            InfoTramos = New CatObjects.Tramificador.Tramifica
			
            ' These tolerances are fixed and do not follow the Tolerancia parameter, which is used
            ' only for snapping endpoints and for ignoring short open segments.
            InfoTramos.Precision = 0.0005
            InfoTramos.TolPuntos = 0.0095
            InfoTramos.TolLineas = 0.009
            InfoTramos.TolRedondeo = 0
            ' Example: a first perimeter with right edge 456789.37 and top edge 4321098.62 gives
            ' XOffset 456789 and YOffset 4321099. The second Tramifica uses the same offsets, so
            ' both networks share one frame.
            InfoTramos.XOffset = Math.Round(CoorX)
            InfoTramos.YOffset = Math.Round(CoorY)

            ' The buffers start with two elements each; when a call needs more it says so, and the
            ' retry blocks below enlarge them.
            ReDim PListaNodos(1), PListaCoordenadasX(1), PListaCoordenadasY(1)

			
            ' Rewinds the cursor so that every PG-LP line is added to the network, including the
            ' first one, which was already read for the offsets; any add code other than 1 aborts.
            rsLineas.MoveFirst()
            Dim Linea As CatObjects.Line
            While Not rsLineas.EOF
                Linea = rsLineas.fields("Shape").Value
                GeomShapeLib.PoliCreate2(Linea, NumPartesH, NumPtosH, PListaNodos, PListaCoordenadasX, PListaCoordenadasY)

                ExitCode = InfoTramos.AddPoliLinea(3, NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))
                If ExitCode <> 1 Then
                    Motivo = "ERROR en ADD, código: " & CStr(ExitCode)
                    Exit Function
                End If
                rsLineas.MoveNext()
            End While

            ExitCode = InfoTramos.ConstruyePoligonos(2)
            If ExitCode <> 1 Then
                Motivo = "ERROR al construir polígonos, código: " & CStr(ExitCode)
                Exit Function
            End If
			
            ' Before each GetPoligono the capacities are passed in NumPartesH and NumPtosH, and
            ' they come back as the counts of the polygon. On trBufferInsuficiente the code reads
            ' them as the sizes needed, regrows only the short arrays to that size plus one and
            ' retries once. For example, with buffers of bound 1 and a polygon of 12 points,
            ' NumPtosH returns 12 and both coordinate arrays become bound 13. ReDim drops the old
            ' contents, which does no harm because the retry refills them.
            NumPartesH = UBound(PListaNodos, 0)
            NumPtosH = UBound(PListaCoordenadasX, 0)

            ExitCode = InfoTramos.GetPoligono(NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))
            If ExitCode = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                If NumPartesH > UBound(PListaNodos, 0) Then ReDim PListaNodos(NumPartesH + 1)
                If NumPtosH > UBound(PListaCoordenadasX, 0) Then
                    ReDim PListaCoordenadasX(NumPtosH + 1)
                    ReDim PListaCoordenadasY(NumPtosH + 1)
                End If
                ExitCode = InfoTramos.GetPoligono(NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))
            End If
			
            ' The first polygon delivered is taken as the parcel outline; it needs at least one
            ' part and three points.
            If ExitCode = 1 Then
                If NumPartesH < 1 Or NumPtosH < 3 Then
                    Motivo = "Numpartes = " & CStr(NumPartesH) & ", NumPuntos = " & CStr(NumPtosH)
                    Exit Function
                End If

                SHPParcela = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartesH, NumPtosH, PListaNodos, PListaCoordenadasX, PListaCoordenadasY)
                ' mvarShape is assigned before the Nothing test.
                mvarShape = SHPParcela
                If SHPParcela Is Nothing Then
                    Motivo = "Error: PerimetroCU1 es Nothing"
                    Exit Function
                End If

            ElseIf ExitCode <> 0 Then
                ' Any code other than 1 and 0 is reported with its value; 0, handled next, means
                ' the PG-LP lines closed no polygon at all.
                Motivo = "ERROR descargando polígonos, código= " & CStr(ExitCode)
                Exit Function
            Else
                Motivo = "ERROR: el FXCC no tiene línea perimetral cerrada. No se puede incorporar."
                Exit Function
            End If


            ' Drains the remaining polygons of the PG-LP network until GetPoligono returns 0;
            ' ExitCode is still 1 from the outline, so the loop is entered.
            NumPartesH = UBound(PListaNodos, 0)
            NumPtosH = UBound(PListaCoordenadasX, 0)
            Do While ExitCode <> 0
                ExitCode = InfoTramos.GetPoligono(NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))

                If ExitCode = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If NumPartesH > UBound(PListaNodos, 0) Then ReDim PListaNodos(NumPartesH + 1)
                    If NumPtosH > UBound(PListaCoordenadasX, 0) Then
                        ReDim PListaCoordenadasX(NumPtosH + 1)
                        ReDim PListaCoordenadasY(NumPtosH + 1)
                    End If
                    ExitCode = InfoTramos.GetPoligono(NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))
                End If

                If ExitCode = 1 Then
                    OtroRecinto = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartesH, NumPtosH, PListaNodos, PListaCoordenadasX, PListaCoordenadasY)
                    ContornoSinHuecos = GeomLib.QuitaAgujeros(SHPParcela) 'Consigue contorno sin huecos
                    ' Only the first vertex of each further polygon is tested, and a polygon
                    ' starting inside the outline is ignored. One starting outside is a separate
                    ' piece: the error is appended once per such piece and its rings are added to
                    ' SHPParcela, so the later checks and the stored shape cover every piece.
                    Dentro = SHPParcela.IsPointIn(OtroRecinto.Parts(0)(0))
                    If Not Dentro Then
                        Motivo = Motivo & "ERROR: el FXCC tiene más de un recinto. No se puede incorporar."
                        For Each Parte In OtroRecinto.Parts
                            ' Each ring is closed before it is added: when its last point differs
                            ' from its first, the first point is appended again.
                            If Parte(Parte.Count - 1).DistanceTo(Parte(0)) > 0 Then
                                Parte.Add(Parte(0), "")
                            End If
                            SHPParcela.Parts.Add(Parte, "")
                        Next
                    End If
                Else
                    'Ninguna otra condición obliga a parar.
                End If
            Loop


            ' Reads the open ends left in the PG-LP network, one dangle per call, while GetDangle
            ' returns 1, with the same buffer retry as above. A dangle shorter than Tolerancia is
            ' ignored: with the default 0.05, a 0.03 stub passes and a 0.2 one is reported. Any
            ' other non-zero return also appends the message, taken from whatever the buffers
            ' hold, and then ends the loop.
            Dim numDangle As Integer
            numDangle = 1
            While numDangle = 1
                NumPartesH = UBound(PListaNodos, 0)
                NumPtosH = UBound(PListaCoordenadasX, 0)
                numDangle = InfoTramos.GetDangle(NumPartes, NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))
                If numDangle = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If NumPartesH > UBound(PListaNodos, 0) Then ReDim PListaNodos(NumPartesH + 1)
                    If NumPtosH > UBound(PListaCoordenadasX, 0) Then
                        ReDim PListaCoordenadasX(NumPtosH + 1)
                        ReDim PListaCoordenadasY(NumPtosH + 1)
                    End If
                    numDangle = InfoTramos.GetDangle(NumPartes, NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))
                End If
                If numDangle <> 0 Then
                    Dim esSobre = False
                    If numDangle = 1 Then
                        Dim Lsobre As CatObjects.Line = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, NumPartesH, NumPtosH, PListaNodos, PListaCoordenadasX, PListaCoordenadasY)
                        If Lsobre.Length < Tolerancia Then esSobre = True
                    End If
                    ' This message quotes the first two vertices of the dangle and has no
                    ' separator before it.
                    If Not esSobre Then Motivo = Motivo & "ERROR: Hay tramos abiertos: (" & CStr(PListaCoordenadasX(0)) & ", " & CStr(PListaCoordenadasY(0)) & ") (" & CStr(PListaCoordenadasX(1)) & ", " & CStr(PListaCoordenadasY(1)) & ") ..."
                End If
            End While

            ' Checked after the extra pieces were appended, so the area is that of the whole
            ' shape.
            If SHPParcela.Area = 0 Then
                Motivo = Motivo & "ERROR de programa: aparece el FXCC con superficie cero. Es un error que hay que investigar!"
            End If

            ' The outline as a line is used only to measure how far PG-LI and PG-LS endpoints lie
            ' from the parcel boundary.
            SHPParcelaAsLine = GeomShapeLib.PoliAsLine(SHPParcela)
            'Detecta lo que se aporta
            InfoTramos2 = New CatObjects.Tramificador.Tramifica
            ' The second network repeats the first one's tolerances and offsets, so the
            ' coordinates of both match.
            InfoTramos2.Precision = 0.0005
            InfoTramos2.TolPuntos = 0.0095
            InfoTramos2.TolLineas = 0.009
            InfoTramos2.TolRedondeo = 0
            InfoTramos2.XOffset = Math.Round(CoorX)
            InfoTramos2.YOffset = Math.Round(CoorY)
			'PrimeraLineaRigida=1 Porque se indica que la primera línea que va a meter es la Rígida (Parcela existente)
			'y que el resto, no puede modificarla en ningún caso, solamente
			': para otros elementos superpuestos, para generar nodo en ella
            InfoTramos2.PrimeraLineaRigida = 1
			
            ' The parcel outline, extra pieces included, is the first line added and the only one
            ' flagged rigid; it goes in before any internal line.
            GeomShapeLib.PoliCreate2(SHPParcela, NumPartesH, NumPtosH, PListaNodos, PListaCoordenadasX, PListaCoordenadasY)
			
            InfoTramos2.AddPoliLinea(3, NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))

            Dim LineasAIncorporar As CatObjects.Collection = New CatObjects.Collection


            ' Internal division lines come from layers PG-LI and PG-LS; the recordset variable is
            ' reused from the perimeter query.
            rsLineas = SCGLayerL.SearchExpression("LAYER='PG-LI' OR LAYER='PG-LS'")
            While Not rsLineas.EOF
                Linea = rsLineas.fields("SHAPE").Value
                LineasAIncorporar.Add(Linea, "", "")
                rsLineas.MoveNext()
            End While

            ' The collection is replaced by what LineasUnion returns, called with the same point
            ' tolerance and precision that are set on the networks.
            LineasAIncorporar = GeomShapeLib.LineasUnion(LineasAIncorporar, 0.0095, 0.0005)

            For Each Linea In LineasAIncorporar
                GeomShapeLib.PoliCreate2(Linea, NumPartesH, NumPtosH, PListaNodos, PListaCoordenadasX, PListaCoordenadasY)

                Dim PuntoExtremo As New CatObjects.Point
                PuntoExtremo.X = PListaCoordenadasX(0)
                PuntoExtremo.Y = PListaCoordenadasY(0)

                ' Only the first point of the first part and the last point of the last part are
                ' tested. An endpoint nearer than Tolerancia to the outline is moved by SnapPoint
                ' onto SHPParcela, with a search radius of Tolerancia plus 0.01, and written back
                ' into the buffer. With the default 0.05, an end 0.03 short of the boundary is
                ' moved onto it, while one 0.08 away is left as it is.
                Dim distanciaC As Double = SHPParcelaAsLine.DistanceTo(PuntoExtremo)
                If distanciaC < Tolerancia Then
                    GeomLib.SnapPoint(False, False, Tolerancia + 0.01, Tolerancia + 0.01, PuntoExtremo, SHPParcela, ShapeTypeConstants.moShapeTypeLine, -1, -1, 1)
                    PListaCoordenadasX(0) = PuntoExtremo.X
                    PListaCoordenadasY(0) = PuntoExtremo.Y
                End If

                ' NumPtosH, set by PoliCreate2 for this line, places the last point at index
                ' NumPtosH - 1.
                PuntoExtremo.X = PListaCoordenadasX(NumPtosH - 1)
                PuntoExtremo.Y = PListaCoordenadasY(NumPtosH - 1)
                distanciaC = SHPParcelaAsLine.DistanceTo(PuntoExtremo)

                If distanciaC < Tolerancia Then
                    GeomLib.SnapPoint(False, False, Tolerancia + 0.01, Tolerancia + 0.01, PuntoExtremo, SHPParcela, ShapeTypeConstants.moShapeTypeLine, -1, -1, 1)
                    PListaCoordenadasX(NumPtosH - 1) = PuntoExtremo.X
                    PListaCoordenadasY(NumPtosH - 1) = PuntoExtremo.Y
                End If

                ' Internal lines go in with code 1, while the outline went in with 3.
                InfoTramos2.AddPoliLinea(1, NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))
            Next

            LineasAIncorporar = Nothing

            ' Tramification must run before the polygons are built. On either failure Motivo is
            ' replaced, so the messages gathered so far are dropped.
            If InfoTramos2.EjecutaTramificacion() <> 1 Then
                Motivo = "Error tramificando"
                Exit Function
            End If

            ' From here on InfoTramos refers to the second network, so the polygon and dangle
            ' loops below read the recintos and not the PG-LP pieces.
            InfoTramos = InfoTramos2
            '
            If InfoTramos.ConstruyePoligonos(1) <> 1 Then
                Motivo = "Error construyendo polígonos"
                Exit Function
            End If

            ' Labels are stored from index 1, and index 0 is never used. When NumEtiquetas reaches
            ' MAXETIQ the arrays grow by 19, e.g. the 19th label raises MAXETIQ to 38, so the
            ' index never exceeds the bound.
            NumEtiquetas = 0
            MAXETIQ = 19
            ReDim VectorX(MAXETIQ) : ReDim VectorY(MAXETIQ)
            ReDim VectorCodigo(MAXETIQ)
            rsLineas = Nothing

            ' Second pass over the file: Canv has not been read until now, so this scan starts at
            ' the top of the file. Lee2dxf yields one group code and value per call, and a False
            ' result ends the scan.
            Do While Not Canv.EndOfStream

                If Not Lee2dxf(Canv, Code, Valor) Then Exit Do
                ' Detecta principio de bloque
                If Val(Trim(Code)) = 0 And Valor = "SECTION" Then
                    If Not Lee2dxf(Canv, Code, Valor) Then Exit Do
                    If Val(Trim(Code)) = 2 And Valor = "ENTITIES" Then
                        EnBloque = False

                        Do
                            If EnBloque = True Then
                                EnBloque = False
                            Else
                                ' Detecta principio de bloque
                                If Not Lee2dxf(Canv, Code, Valor) Then Exit Do
                            End If
                            If Val(Trim(Code)) = 0 Then

                                ' Only TEXT and ENDSEC act. LINE, POINT and POLYLINE entities are
                                ' passed over, and the loop reads and drops their remaining pairs
                                ' until the next code 0.
                                Select Case Valor
                                    Case "LINE"
                                    Case "POINT" ' Lee 10,20
                                    Case "TEXT" ' Lee 8,10,11,20,21,40,1,50
                                        Dim param8bis As String
                                        Dim EtiquetaX As Double
                                        Dim EtiquetaY As Double
                                        Dim param10bis As Double
                                        Dim param20bis As Double
                                        Dim param11bis As Double
                                        Dim param21bis As Double
                                        Dim paramaltbis As Double
                                        Dim paramalgbis As Double
                                        Dim CodigoEtiqueta As String

                                        Dim iAlign72 As Integer
                                        Dim iAlign73 As Integer

                                        ' Pasa por la Cola
                                        iAlign72 = 0
                                        iAlign73 = 0
                                        ' Reads the TEXT's pairs until the next code 0, which
                                        ' belongs to the following entity and is kept for it
                                        ' through EnBloque.
                                        Do
                                            If Not Lee2dxf(Canv, Code, Valor) Then Exit Do
                                            If Val(Trim(Code)) = 8 Then param8bis = Valor
                                            If Val(Trim(Code)) = 10 Then param10bis = MiVal(Valor)
                                            If Val(Trim(Code)) = 20 Then param20bis = MiVal(Valor)
                                            If Val(Trim(Code)) = 11 Then param11bis = MiVal(Valor)
                                            If Val(Trim(Code)) = 21 Then param21bis = MiVal(Valor)
                                            If Val(Trim(Code)) = 40 Then paramaltbis = MiVal(Valor)
                                            If Val(Trim(Code)) = 1 Then CodigoEtiqueta = Valor
                                            If Val(Trim(Code)) = 50 Then paramalgbis = MiVal(Valor)
                                            If Val(Trim(Code)) = 72 Then iAlign72 = MiVal(Valor)
                                            If Val(Trim(Code)) = 73 Then iAlign73 = MiVal(Valor)
                                        Loop Until Val(Trim(Code)) = 0

                                        ' By the DXF rule, when alignment groups 72 and 73 are
                                        ' both 0 the text sits on its first point (10, 20). Any
                                        ' other alignment places it on the second point (11, 21),
                                        ' which is then taken as the label's position.
                                        If iAlign72 = 0 And iAlign73 = 0 Then
                                            EtiquetaX = param10bis
                                            EtiquetaY = param20bis
                                        Else
                                            EtiquetaX = param11bis
                                            EtiquetaY = param21bis
                                        End If

                                        ' Only texts on layer PG-AA become labels; texts on any
                                        ' other layer are read and dropped.
                                        If param8bis = "PG-AA" Then 'Puntos de Acotación
                                            ' Almacena la Acotación y sus coordenadas de Pegado, sino será la última la buena...
                                            NumEtiquetas = NumEtiquetas + 1
                                            If NumEtiquetas >= MAXETIQ Then
                                                MAXETIQ = MAXETIQ + 19
                                                ReDim Preserve VectorX(MAXETIQ)
                                                ReDim Preserve VectorY(MAXETIQ)
                                                ReDim Preserve VectorCodigo(MAXETIQ)
                                            End If
                                            VectorX(NumEtiquetas) = EtiquetaX
                                            VectorY(NumEtiquetas) = EtiquetaY
                                            Dim ESC As Boolean
                                            ' Subparcel codes are stored in lower case. Any other
                                            ' code is trimmed and upper-cased, with "PTO"
                                            ' shortened to "P" and an empty text stored as "?", so
                                            ' no stored label is empty before it is consumed.
                                            ESC = LibCatastro.CodigoEsSubparcela(CodigoEtiqueta)
                                            If Not ESC Then
                                                CodigoEtiqueta = UCase(Trim(CodigoEtiqueta))
                                                If CodigoEtiqueta = "PTO" Then CodigoEtiqueta = "P"
                                                If CodigoEtiqueta = "" Then CodigoEtiqueta = "?"
                                            Else
                                                CodigoEtiqueta = LCase(CodigoEtiqueta)
                                            End If
                                            VectorCodigo(NumEtiquetas) = CodigoEtiqueta

                                        Else
                                            ' Acotaciones de otras capas que no sean PG-AA
                                        End If
                                        EnBloque = True

                                    Case "POLYLINE" ' Busca un POINT
                                    Case "ENDSEC"
                                        Exit Do
                                End Select
                            End If
                        Loop
                        Exit Do
                    End If
                End If
            Loop

            Canv.Close()

            ' PerimetroCU1 is the outline with its holes filled; below, it tells a recinto lying
            ' in a hole of the parcel from one lying outside it.
            PerimetroCU1 = GeomLib.QuitaAgujeros(SHPParcela)

            ' Walks the recintos of the second network with the same buffer retry as before;
            ' ExitCode is set to 1 only so the loop is entered.
            NumPartesH = UBound(PListaNodos, 0)
            NumPtosH = UBound(PListaCoordenadasX, 0)
            ExitCode = 1

            Do While ExitCode <> 0

                ExitCode = InfoTramos.GetPoligono(NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))

                If ExitCode = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If NumPartesH > UBound(PListaNodos, 0) Then ReDim PListaNodos(NumPartesH + 1)
                    If NumPtosH > UBound(PListaCoordenadasX, 0) Then
                        ReDim PListaCoordenadasX(NumPtosH + 1)
                        ReDim PListaCoordenadasY(NumPtosH + 1)
                    End If
                    ExitCode = InfoTramos.GetPoligono(NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))
                End If

                If ExitCode = 1 Then
                    Dim SHPRecinto As CatObjects.Polygon
                    SHPRecinto = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartesH, NumPtosH, PListaNodos, PListaCoordenadasX, PListaCoordenadasY)
                    UnCentroide = New CatObjects.Point
                    Dim PosCentroide As CatObjects.Point = Nothing
                    Dim NumCentroides As Integer = 0

                    ' Counts the unused labels whose point falls inside the recinto, leaving
                    ' IndEtiqueta on the last such label.
                    For k As Integer = 1 To NumEtiquetas
                        If VectorCodigo(k) <> "" Then
                            UnCentroide.X = VectorX(k)
                            UnCentroide.Y = VectorY(k)
                            If SHPRecinto.IsPointIn(UnCentroide) Then
                                NumCentroides = NumCentroides + 1
                                IndEtiqueta = k
                            End If
                        End If
                    Next
                    ' With several labels inside, the one farthest from the recinto's edge wins:
                    ' labels 0.5 and 3.0 from the edge give the second. The others stay free for
                    ' the proximity pass or the leftover report. Because MayorDistancia starts at
                    ' 0, the first loop's choice stands if every inside label lies exactly on the
                    ' edge.
                    If NumCentroides > 1 Then
                        LineaRecinto = GeomShapeLib.PoliAsLine(SHPRecinto)
                        Dim MayorDistancia As Double = 0
                        Dim DistanciaAlBorde As Double
                        For k As Integer = 1 To NumEtiquetas
                            If VectorCodigo(k) = "" Then Continue For
                            UnCentroide.X = VectorX(k)
                            UnCentroide.Y = VectorY(k)
                            If SHPRecinto.IsPointIn(UnCentroide) Then
                                DistanciaAlBorde = LineaRecinto.DistanceTo(UnCentroide)
                                If DistanciaAlBorde > MayorDistancia Then
                                    MayorDistancia = DistanciaAlBorde
                                    IndEtiqueta = k
                                End If
                            End If
                        Next
                    End If

                    Dim CodigoCentroide As String
                    ' A recinto without a label gets its geometric centroid and the marker "¿*?",
                    ' which the pass after this loop looks for.
                    If NumCentroides = 0 Then
                        PosCentroide = GeomLib.GetCentroide(SHPRecinto, 0)
                        CodigoCentroide = "¿*?"
                    Else
                        UnCentroide.X = VectorX(IndEtiqueta)
                        UnCentroide.Y = VectorY(IndEtiqueta)
                        PosCentroide = UnCentroide
                        CodigoCentroide = VectorCodigo(IndEtiqueta)
                        ' Blanking the code consumes the label, so no later recinto, in this loop
                        ' or in the proximity pass, can take it.
                        VectorCodigo(IndEtiqueta) = ""
                    End If
                    If PosCentroide IsNot Nothing Then
                        ' Each child starts as Clonar() of this parcel and then gets its own
                        ' point, type, codes and shape; a subparcel code is stored both as
                        ' Subparcela and as Constru.
                        POBJH = Clonar()
                        POBJH.CoorX = PosCentroide.X
                        POBJH.CoorY = PosCentroide.Y
                        If Not LibCatastro.CodigoEsSubparcela(CodigoCentroide) Then
                            POBJH.Tipo = CatObjects.declaresSDE.TiposObjetos.edificacion
                            POBJH.Constru = CodigoCentroide
                        Else
                            POBJH.Tipo = CatObjects.declaresSDE.TiposObjetos.subparcela
                            POBJH.Subparcela = CodigoCentroide
                            POBJH.Constru = CodigoCentroide
                        End If
                        POBJH.shape = SHPRecinto
                        Hijos.Add(POBJH, "", "")
                    End If
                Else
                    'Ninguna otra condición obliga a parar.
                End If
            Loop

            ' Si no tiene centroide, se le buscará el más cercano entre los que quedan libres

            For Ht = mvarHijos.Count To 1 Step -1
                ' Walks the children from last to first, so removing item Ht, a 1-based index,
                ' does not shift the ones still to visit.
                POBJ2 = mvarHijos.Item(Ht)
                If POBJ2.Constru = "¿*?" Then
                    ' - Buscará por proximidad entre todos los centroides
                    ' - el más próximo será el que se elija

                    Dim mindistanciaPCoor As Double
                    ' A marked recinto takes the free label nearest to its outline. Distance is
                    ' measured to the edge, not the interior, so a label just outside can be
                    ' chosen, and only labels nearer than 2 count. Example: free labels at 0.4 and
                    ' 1.5 give the 0.4 one, and a single label at 2.5 gives none.
                    mindistanciaPCoor = 2
                    IndEtiqueta = 0
                    LineaRecinto = GeomShapeLib.PoliAsLine(POBJ2.shape)
                    For IndC = 1 To NumEtiquetas
                        If VectorCodigo(IndC) <> "" Then
                            UnCentroide.X = VectorX(IndC)
                            UnCentroide.Y = VectorY(IndC)
                            Distancia = LineaRecinto.DistanceTo(UnCentroide)
                            If Distancia < mindistanciaPCoor Then
                                mindistanciaPCoor = Distancia
                                IndEtiqueta = IndC
                            End If
                        End If
                    Next

                    ' When no label is near, U and D parcels get code "?" and other types become
                    ' subparcel "   0". A centroid inside the parcel is reported. One inside only
                    ' the hole-filled outline marks a recinto that fills a hole, and that recinto
                    ' is dropped. One outside both is kept and checked below.
                    If IndEtiqueta = 0 Then
                        If mvarTipoParcela = "U" Or mvarTipoParcela = "D" Then
                            POBJ2.Constru = "?"
                        Else
                            POBJ2.Tipo = CatObjects.declaresSDE.TiposObjetos.subparcela
                            POBJ2.Subparcela = "   0"
                            POBJ2.Constru = "   0"
                        End If
                        UnCentroide = POBJ2.Centroide
                        If SHPParcela.IsPointIn(UnCentroide) Then
                            Motivo = Motivo & " Hay recintos sin centroide: X= " & CStr(UnCentroide.X) & " , Y= " & CStr(UnCentroide.Y)
                        ElseIf PerimetroCU1.IsPointIn(UnCentroide) Then
                            mvarHijos.Remove(Ht)
                            POBJ2 = Nothing
                        End If
                    Else
                        If mvarTipoParcela = "U" Or mvarTipoParcela = "D" Then
                            POBJ2.Constru = VectorCodigo(IndEtiqueta)
                        Else
                            ' For types other than U and D the type changes to subparcel only when
                            ' the code is a subparcel code; Subparcela and Constru both take the
                            ' code.
                            If LibCatastro.CodigoEsSubparcela(VectorCodigo(IndEtiqueta)) Then POBJ2.Tipo = CatObjects.declaresSDE.TiposObjetos.subparcela
                            POBJ2.Subparcela = VectorCodigo(IndEtiqueta)
                            POBJ2.Constru = VectorCodigo(IndEtiqueta)
                        End If
                        VectorCodigo(IndEtiqueta) = ""
                    End If
                End If
                ' Children removed just above are skipped.
                If (POBJ2 Is Nothing) Then Continue For
                ' For other types a child is removed when its centroid is outside the parcel. For
                ' U and D a building is removed only when its box fails the overlap test against
                ' the parcel's box, so a building reaching past the outline stays.
                If EsSubparcela Then
                    If Not SHPParcela.IsPointIn(POBJ2.Centroide) Then
                        Motivo = Motivo & vbCrLf & " Hay subparcelas fuera del contorno; Centroide: X= " & CStr(POBJ2.Centroide.X) & "  Y= " & CStr(POBJ2.Centroide.Y)
                        mvarHijos.Remove(Ht)
                    End If
                Else
                    If Not GeomShapeLib.ShapeBoxOverlap(SHPParcela, POBJ2.shape, 10) Then 'tolerancia a 10m
                        Motivo = Motivo & vbCrLf & "Elemento de construcción muy lejos de la parcela, se ha eliminado."
                        mvarHijos.Remove(Ht)
                    End If
                End If

            Next Ht 'Revisión del elemento.'

            ' Comprueba códigos de construcciones autorizados
            For Each POBJH In mvarHijos
                ' A leading "+" is stripped from building codes longer than one character, so "+3"
                ' becomes "3" while "+" alone is kept. AlturasCU1 only validates here, and its
                ' height outputs are discarded. "SOLAR" is renamed "SUELO" after the check, so the
                ' check sees "SOLAR".
                If POBJH.Tipo = CatObjects.declaresSDE.TiposObjetos.edificacion Then
                    If Len(POBJH.Constru) > 1 Then
                        If Left(POBJH.Constru, 1) = "+" Then POBJH.Constru = Right(POBJH.Constru, Len(POBJH.Constru) - 1)
                    End If

                    Dim CodigoConstru As String
                    Dim TotalAlturasSobre As Double
                    CodigoConstru = POBJH.Constru
                    TotalAlturasSobre = 0
                    If Not LibCatastro.AlturasCU1(CodigoConstru, ValorK, ValorA, ValorT, TotalAlturasSobre) Then Motivo = Motivo & " Código de construcción no conforme a norma: " & POBJH.Constru
                    If POBJH.Constru = "SOLAR" Then POBJH.Constru = "SUELO"
                Else
                    ' Every child not typed as a building, the "   0" fillers included, is checked
                    ' with ValidaSubParcela.
                    If Not LibCatastro.ValidaSubParcela(POBJH.Subparcela) Then Motivo = Motivo & " Código de subparcela no conforme a norma: " & POBJH.Subparcela
                End If
            Next POBJH

            ' Genera los puntos que no ha encontrado hueco.
            For IndP = 1 To NumEtiquetas
                ' Labels still unused are reported only when they lie inside the parcel; those
                ' outside are ignored.
                If VectorCodigo(IndP) <> "" Then
                    UnCentroide = New CatObjects.Point ' Almacena el centroides que va buscando
                    UnCentroide.X = VectorX(IndP)
                    UnCentroide.Y = VectorY(IndP)
                    If SHPParcela.IsPointIn(UnCentroide) Then Motivo = Motivo & " Hay centroides sin recinto: " & VectorCodigo(IndP)
                End If
            Next IndP

            ' Comprobar si hay segmentos abiertos e informar sobre ellos
            numDangle = 1
            ' Open ends are now read from the second network, recintos included. Unlike the first
            ' pass, each message starts on a new line and quotes the first and last vertices.
            While numDangle = 1
                NumPartesH = UBound(PListaNodos, 0)
                NumPtosH = UBound(PListaCoordenadasX, 0)
                numDangle = InfoTramos.GetDangle(NumPartes, NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))
                If numDangle = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If NumPartesH > UBound(PListaNodos, 0) Then ReDim PListaNodos(NumPartesH + 1)
                    If NumPtosH > UBound(PListaCoordenadasX, 0) Then
                        ReDim PListaCoordenadasX(NumPtosH + 1)
                        ReDim PListaCoordenadasY(NumPtosH + 1)
                    End If
                    numDangle = InfoTramos.GetDangle(NumPartes, NumPartesH, NumPtosH, PListaNodos(0), PListaCoordenadasX(0), PListaCoordenadasY(0))
                End If
                If numDangle <> 0 Then
                    Dim esSobre = False
                    If numDangle = 1 Then
                        Dim Lsobre As CatObjects.Line = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, NumPartesH, NumPtosH, PListaNodos, PListaCoordenadasX, PListaCoordenadasY)
                        If Lsobre.Length < Tolerancia Then esSobre = True
                    End If
                    If Not esSobre Then
                        If Motivo <> "" Then Motivo = Motivo & vbCrLf
                        Motivo = Motivo & "Hay tramos abiertos de construcción: (" & CStr(PListaCoordenadasX(0)) & ", " & CStr(PListaCoordenadasY(0)) & ") (" & CStr(PListaCoordenadasX(NumPtosH - 1)) & ", " & CStr(PListaCoordenadasY(NumPtosH - 1)) & ") ..."
                    End If
                End If
            End While

            ' The parcel shape and its centroid are stored last, once all children are in place.
            mvarShape = SHPParcela

            UnCentroide = GeomLib.GetCentroide(SHPParcela, 0)
            mvarCoorX = UnCentroide.X
            mvarCoorY = UnCentroide.Y

            If Motivo = "" Then ExitCode_Renamed = True


        Catch excep As Exception
            ' An exception replaces everything gathered in Motivo with its message.
            Motivo = "Error de programa en LeeFicheroDXF: " & excep.Message
            ExitCode_Renamed = False
        Finally
            ' The reader is closed on every exit, an exception's too.
            If Canv IsNot Nothing Then Canv.Close()
        End Try

        Return ExitCode_Renamed

    End Function


End Class
