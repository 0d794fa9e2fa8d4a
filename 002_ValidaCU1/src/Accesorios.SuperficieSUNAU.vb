' Computes the count and total area of the enclosures bounded by SUNAU lines on one map and writes
' them to shapefiles in the temp folder. The same module also picks value-zone codes, sizes grid
' columns and loads semicolon-separated files. SuperficieSUNAU works in a fixed order: it feeds
' the map's active boundary lines into one Tramifica instance, builds polygons, and writes any
' dangling arcs and their end points to shapefiles. It then matches each centroid point to its
' polygon and finally walks every polygon, writing the ones no centroid claimed. CalculaZonaValor
' and CalculaZonaUnitario fill the module-level zone tables on first use and reuse them on every
' later call.
Imports CatObjects
Imports GeoAPI
Imports System.IO
Imports System.Text
Imports ValidaCU1.Tramificador
Imports GeomShapeLib
Imports GeomLib
Partial Public Module Accesorios
    Dim zv_comerc As Integer
    ''' <summary>
    ''' Cache of zona_valor_aa rows whose zone starts with R. It is filled on the first
    ''' CalculaZonaValor call and then kept, so later calls never requery, even when they pass a
    ''' different connection.
    ''' </summary>
    Dim zv_reper As DataTable
    ''' <summary>
    ''' Cache of zona_valor_aa rows whose zone starts with U, with IMPORTE truncated to 10 decimals.
    ''' It is filled once by CalculaZonaUnitario, like zv_reper.
    ''' </summary>
    Dim zv_unit As DataTable
    ''' <summary>
    ''' Returns True only when every step ran and Motivo stayed empty. Only then are NumeroRecintos
    ''' and SuperficieRecintos increased, so a caller can add up several maps across calls. On any
    ''' failure Motivo holds the reason and the ByRef totals are left as they were. ponerEnShapeUoR
    ''' is inserted into the name of the output surface shapefile.
    ''' </summary>
    Public Function SuperficieSUNAU(PrefijoCarto As String, Conexion As DataConnection, nMapa As Integer, ByRef NumeroRecintos As Integer, ByRef SuperficieRecintos As Double, ByRef Motivo As String, Optional ByVal ponerEnShapeUoR As String = "") As Boolean
        ' Defaulting to False makes every early Exit Function and the Catch branch report failure.
        SuperficieSUNAU = False
        Try
            Dim recinto As Polygon
            Motivo = ""
            'Localizo las líneas de SUNAU
            'Copiado de GBD_Emplazamiento
            'Calculo sobre la capa de ELEMPUN los centroides. En esos puntos está el Atributo que corresponde al recinto en ELEMLIN
            'se pueden encontrar dangles.
            Dim Superficie As Double
            Dim NumRecinto As Integer

            Superficie = 0
            NumRecinto = 0
            Dim Desdoble As Boolean = True
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'PASO 2: BUSCAR LOS ELEMENTOS DE DIFERENTE TOPOLOGIA PARA ENLAZARLOS
            'PRIMERO GUARDO LOS DANGLES EN UN FICHERO SHAPE POR SI ACASO
            '           EL DANGLE ES UN ERROR QUE NO ME DEBERIA OCURRIR NUNCA
            Dim sFichero As String = GetDirTemp() & "dangles" & Trim(nMapa.ToString)
            ' Earlier outputs for this map are deleted first. This keeps a stale dangles or
            ' extremos file from a previous run from being taken as the result of this one.
            BorraFichero(sFichero & ".*")
            sFichero = GetDirTemp() & "extremos" & Trim(nMapa.ToString)
            BorraFichero(sFichero & ".*")
            sFichero = GetDirTemp() & "SUNAU" & ponerEnShapeUoR & Trim(nMapa.ToString)
            BorraFichero(sFichero & ".*")

            'Paso 1: Sobre la capa ELEMLIN selecciono la geometria de los limites
            'y construyo los poligonos con los pasos habituales
            Dim CAPASUNAU As New MapLayer
            Dim CapaPUNSUNAU As New MapLayer
            Dim GDSSUNAU As GeoDataSet
            ' An empty Server uses the bare dataset names. A server connection uses the prefixed
            ' names instead: the NINTERNO variant when the prefix starts with SDE in any letter
            ' case, and the GEOM variant otherwise.
            If Conexion.Server = "" Then
                GDSSUNAU = Conexion.FindGeoDataSet("LIMITES")
            Else
                'SDE Mantenimiento
                If UCase(Left(PrefijoCarto, 3)) = "SDE" Then
                    GDSSUNAU = Conexion.FindGeoDataSet(PrefijoCarto & "LIMITES.NINTERNO.LINES")
                Else
                    GDSSUNAU = Conexion.FindGeoDataSet(PrefijoCarto & "LIMITES.GEOM.LINES")
                End If
            End If
            CAPASUNAU.GeoDataSet = GDSSUNAU
            If Conexion.Server = "" Then
                GDSSUNAU = Conexion.FindGeoDataSet("ELEMPUN")
            Else
                'SDE Mantenimiento
                If UCase(Left(PrefijoCarto, 3)) = "SDE" Then
                    GDSSUNAU = Conexion.FindGeoDataSet(PrefijoCarto & "ELEMPUN.NINTERNO.MULTIPOINTS")
                Else
                    GDSSUNAU = Conexion.FindGeoDataSet(PrefijoCarto & "ELEMPUN.GEOM.MULTIPOINTS")
                End If
            End If
            CapaPUNSUNAU.GeoDataSet = GDSSUNAU


            ' These buffers start with two slots and are grown on demand whenever a Tramifica call
            ' reports a buffer that is too small. PoliCreate2 and ShapeCreate2 read and write the
            ' same three arrays.
            Dim puntosSUNAU() As Integer = New Integer(1) {}
            Dim XYSUNAU() As Double = New Double(1) {}
            Dim CSUNAU() As Double = New Double(1) {}
            Dim numparSUNAU As Integer
            Dim NumPartes As Integer
            Dim NumPuntos As Integer

            ' Only lines of this map whose FECHABAJA equals 99999999 are taken. If there are none,
            ' the function stops with a reason.
            Dim RsSUNAU As RecordSet = CAPASUNAU.SearchExpression("MAPA=" & nMapa & " AND FECHABAJA=99999999")

            If RsSUNAU.EOF Then
                Motivo = "No hay líneas de SUNAU"
                Exit Function
            End If

            Dim NewTramifi As Tramificador.Tramifica = New Tramificador.Tramifica
            NewTramifi.Precision = 0.01
            NewTramifi.TolPuntos = 0.05
            NewTramifi.TolLineas = 0.01
            NewTramifi.TolRedondeo = 0
            NewTramifi.XOffset = CAPASUNAU.Extent.center.X
            NewTramifi.YOffset = CAPASUNAU.Extent.center.Y

            Dim tolerancia As Double

            ' Twice the point tolerance, 2 × 0.05 = 0.1. A line whose first or last segment is
            ' shorter than this is set aside and merged before it is added to the builder.
            tolerancia = 2 * NewTramifi.TolPuntos

            Dim error_ As Integer

            Dim hay_el As Boolean = False

            Dim col As Collection, lin As Line

            Dim colLimites As Collection
            col = New Collection()
            colLimites = New Collection()
            ' Each line goes into one of two streams by TTGGSS. SUNAU lines (111101) are added
            ' with code 3 and all other boundary lines with code 1. Lines with a short end segment
            ' are held back in col or colLimites instead of being added right away. Example: a
            ' SUNAU line whose first segment is 0.08 long goes into col, while one with segments
            ' of 0.5 and 0.3 at its ends is added at once.
            While Not RsSUNAU.EOF
                lin = RsSUNAU.Fields("Shape").Value
                'ver tipo de SUNAU
                If RsSUNAU.Fields("TTGGSS").Value = "111101" Then
                    hay_el = True
                    Dim pp As Points = lin.Parts(0)
                    ' Reading pp(1) and pp(Count - 2) needs the first part to have at least two
                    ' vertices.
                    If pp(0).DistanceTo(pp(1)) < tolerancia Or pp(pp.Count - 1).DistanceTo(pp(pp.Count - 2)) < tolerancia Then
                        'dangle y seleccionar entre cuáles hay que buscar el desdoble
                        col.Add(lin)
                    Else
                        PoliCreate2(lin, NumPartes, NumPuntos, puntosSUNAU, XYSUNAU, CSUNAU)
                        numparSUNAU = 3
                        error_ = NewTramifi.AddPoliLinea(numparSUNAU, NumPartes, NumPuntos, puntosSUNAU(0), XYSUNAU(0), CSUNAU(0))
                    End If
                Else
                    Dim pp As Points = lin.Parts(0)
                    If pp(0).DistanceTo(pp(1)) < tolerancia Or pp(pp.Count - 1).DistanceTo(pp(pp.Count - 2)) < tolerancia Then
                        colLimites.Add(lin)
                    Else
                        PoliCreate2(lin, NumPartes, NumPuntos, puntosSUNAU, XYSUNAU, CSUNAU)
                        numparSUNAU = 1
                        error_ = NewTramifi.AddPoliLinea(numparSUNAU, NumPartes, NumPuntos, puntosSUNAU(0), XYSUNAU(0), CSUNAU(0))
                    End If
                End If

                RsSUNAU.MoveNext()
                ' Keeps the user interface responsive while a large map is read.
                Application.DoEvents()
            End While
            ' Boundary lines with no SUNAU line among them still count as having no SUNAU lines.
            If Not hay_el Then
                Motivo = "No hay líneas de SUNAU"
                Exit Function
            End If

            ' The held-back short-ended lines are joined first, then added with the same code as
            ' their stream, so they reach the builder as longer lines.
            col = LineasUnion(col, 0.01, 0.001)
            colLimites = LineasUnion(colLimites, 0.01, 0.001)

            For Each lin In col
                PoliCreate2(lin, NumPartes, NumPuntos, puntosSUNAU, XYSUNAU, CSUNAU)
                numparSUNAU = 3
                error_ = NewTramifi.AddPoliLinea(numparSUNAU, NumPartes, NumPuntos, puntosSUNAU(0), XYSUNAU(0), CSUNAU(0))
            Next

            For Each lin In colLimites
                PoliCreate2(lin, NumPartes, NumPuntos, puntosSUNAU, XYSUNAU, CSUNAU)
                numparSUNAU = 1
                error_ = NewTramifi.AddPoliLinea(numparSUNAU, NumPartes, NumPuntos, puntosSUNAU(0), XYSUNAU(0), CSUNAU(0))
            Next
            ' ConstruyePoligonos(2) builds the polygons once. The single GetDangle call after it
            ' serves only as a yes/no test for open ends, so its buffers are not grown here.
            error_ = NewTramifi.ConstruyePoligonos(2)
            If error_ <> Tramificador.RetornosTramificador.trOK Then
                Motivo = "ERROR al construir polígonos, código: " & error_
                Exit Function
            End If

            NumPartes = UBound(puntosSUNAU, 0)
            NumPuntos = UBound(XYSUNAU, 0)
            'Scan coverage for nodes without connected arcs.
            error_ = NewTramifi.GetDangle(numparSUNAU, NumPartes, NumPuntos, puntosSUNAU(0), XYSUNAU(0), CSUNAU(0))

            'lo primero que hay que hacer es localizar los centroides de cada poligono 
            'y compararlo con los listados de arcos y comprobar cual falta. Los que no se asignen 
            'a ningun centroide se puede justificar con el numero de atributos
            If error_ Then ' Hay un dangle. Genero todos los tramos para comprobar cada uno
                'Grabo los poligonos para detallar el listado de tramos
                Desdoble = False
                error_ = NewTramifi.ConstruyePoligonos(0)
                If error_ <> Tramificador.RetornosTramificador.trOK Then
                    Motivo = "ERROR al construir polígonos, código: " & error_
                    Exit Function
                End If


                Dim arcos As Collection
                Dim dangles As Collection
                arcos = New Collection()
                dangles = New Collection()

                ' GetDangle is called until it stops returning trOK, and each call yields one
                ' dangling line. numparSUNAU is read back after the call: code 3 puts the line in
                ' arcos, and any other code puts it in dangles. On a buffer shortfall the arrays
                ' are grown and the same call is repeated once.
                Do While error_ = Tramificador.RetornosTramificador.trOK 'Hay polígono
                    NumPartes = UBound(puntosSUNAU, 0)
                    NumPuntos = UBound(XYSUNAU, 0)
                    'Scan coverage for nodes without connected arcs.
                    error_ = NewTramifi.GetDangle(numparSUNAU, NumPartes, NumPuntos, puntosSUNAU(0), XYSUNAU(0), CSUNAU(0))
                    If error_ = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                        If NumPartes > UBound(puntosSUNAU, 0) Then ReDim puntosSUNAU(NumPartes + 1)
                        If NumPuntos > UBound(XYSUNAU, 0) Then
                            ReDim XYSUNAU(NumPuntos + 1)
                            ReDim CSUNAU(NumPuntos + 1)
                        End If

                        error_ = NewTramifi.GetDangle(numparSUNAU, NumPartes, NumPuntos, puntosSUNAU(0), XYSUNAU(0), CSUNAU(0))
                    End If
                    If error_ = Tramificador.RetornosTramificador.trOK Then 'OK
                        If numparSUNAU = 3 Then ' Hay dangle
                            'Tengo que hacer cada uno de los tramos para ver cual provoca
                            arcos.Add(ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, NumPartes, NumPuntos, puntosSUNAU, XYSUNAU, CSUNAU))
                        Else
                            dangles.Add(ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, NumPartes, NumPuntos, puntosSUNAU, XYSUNAU, CSUNAU))
                        End If
                    End If
                Loop 'Get Polygons

                ' Ya he guardado todos los objetos con dangle, los tengo que verificar contra los objetos con tema
                If arcos.Count > 0 Then
                    arcos = LineasUnion(arcos, NewTramifi.TolPuntos, 0.01)
                    dangles = LineasUnion(dangles, NewTramifi.TolPuntos, 0.01)

                    'Genero un shape
                    Dim BD As ficheroShapes
                    Dim dbf As FicheroDBASE
                    Dim objField As dBASEField
                    Dim sNombreFicheroShpEncontrado As String
                    BD = New ficheroShapes
                    dbf = New FicheroDBASE
                    ' TIPO is a 6-character field, enough for SUNAU and LIMITE. objField stays
                    ' bound to the added field, so setting its Value before each WriteRecord fills
                    ' that record.
                    With dbf.Fields
                        objField = New dBASEField
                        objField.FieldName = "TIPO"
                        objField.FieldType = "C"
                        objField.Fieldlen = 6
                        objField.FieldDec = 0
                        .Add(objField, objField.FieldName)
                    End With
                    sNombreFicheroShpEncontrado = GetDirTemp() & "dangles" & Trim(nMapa.ToString)
                    BD.NombreFicheroShapes = sNombreFicheroShpEncontrado & ".SHP"
                    BD.NombreFicheroIndex = sNombreFicheroShpEncontrado & ".SHX"
                    dbf.NombreFichero = sNombreFicheroShpEncontrado & ".DBF"
                    BD.TipoShape = ShapeTypeConstants.moShapeTypeLine
                    BD.AbrirFicheroEscritura()
                    dbf.AbrirFicheroEscritura()

                    For Each lin In arcos
                        objField.Value = "SUNAU"
                        BD.WriteShape(lin)
                        dbf.WriteRecord()
                    Next
                    For Each lin In dangles
                        objField.Value = "LIMITE"
                        BD.WriteShape(lin)
                        dbf.WriteRecord()
                    Next
                    BD.CerrarFichero()
                    dbf.CerrarFichero()
                    ' A non-empty Motivo here makes the function return False at the end. The
                    ' surface shapefile is still produced first.
                    Motivo = "Hay tramos abiertos de SUNAU. Ver fichero " & sNombreFicheroShpEncontrado & ".SHP. En el fichero extremos" & Trim(nMapa.ToString) & ".shp están como puntos los extremos de los dangles."

                    'Genero un shape
                    BD = New ficheroShapes
                    dbf = New FicheroDBASE
                    With dbf.Fields
                        objField = New dBASEField
                        objField.FieldName = "TIPO"
                        objField.FieldType = "C"
                        objField.Fieldlen = 6
                        objField.FieldDec = 0
                        .Add(objField, objField.FieldName)
                    End With
                    sNombreFicheroShpEncontrado = GetDirTemp() & "extremos" & Trim(nMapa.ToString)
                    BD.NombreFicheroShapes = sNombreFicheroShpEncontrado & ".SHP"
                    BD.NombreFicheroIndex = sNombreFicheroShpEncontrado & ".SHX"
                    dbf.NombreFichero = sNombreFicheroShpEncontrado & ".DBF"
                    BD.TipoShape = ShapeTypeConstants.moShapeTypeLine
                    BD.AbrirFicheroEscritura()
                    dbf.AbrirFicheroEscritura()

                    ' Each dangling line contributes two records, its first vertex and its last
                    ' vertex, with the same TIPO tag as the line.
                    For Each lin In arcos
                        objField.Value = "SUNAU"
                        BD.WriteShape(lin.Parts(0)(0))
                        dbf.WriteRecord()
                        BD.WriteShape(lin.Parts(0)(lin.Parts(0).Count - 1))
                        dbf.WriteRecord()
                    Next
                    For Each lin In dangles
                        objField.Value = "LIMITE"
                        BD.WriteShape(lin.Parts(0)(0))
                        dbf.WriteRecord()
                        BD.WriteShape(lin.Parts(0)(lin.Parts(0).Count - 1))
                        dbf.WriteRecord()
                    Next
                    BD.CerrarFichero()
                    dbf.CerrarFichero()
                End If

            End If
        
            'Grabo los centroides que no se han podido calcular
            Dim BDC As ficheroShapes
            Dim dbfC As FicheroDBASE
            Dim objFieldC As dBASEField
            Dim sNombreFicheroShpEncontradoC As String
            BDC = New ficheroShapes
            dbfC = New FicheroDBASE
            ' One record is written per polygon. ATRIBUTO holds the centroid's attribute, or SIN
            ' CENTROI for polygons that no centroid found. AREA, COORX and COORY are numeric with
            ' no decimals.
            With dbfC.Fields
                objFieldC = New dBASEField
                objFieldC.FieldName = "ATRIBUTO"
                objFieldC.FieldType = "C"
                objFieldC.Fieldlen = 11
                objFieldC.FieldDec = 0
                .Add(objFieldC, objFieldC.FieldName)


                objFieldC = New dBASEField
                objFieldC.FieldName = "AREA"
                objFieldC.FieldType = "N"
                objFieldC.Fieldlen = 11
                objFieldC.FieldDec = 0
                .Add(objFieldC, objFieldC.FieldName)

                objFieldC = New dBASEField
                objFieldC.FieldName = "COORX"
                objFieldC.FieldType = "N"
                objFieldC.Fieldlen = 11
                objFieldC.FieldDec = 0
                .Add(objFieldC, objFieldC.FieldName)

                objFieldC = New dBASEField
                objFieldC.FieldName = "COORY"
                objFieldC.FieldType = "N"
                objFieldC.Fieldlen = 11
                objFieldC.FieldDec = 0
                .Add(objFieldC, objFieldC.FieldName)
            End With

            sNombreFicheroShpEncontradoC = GetDirTemp() & "SUNAU" & ponerEnShapeUoR & Trim(nMapa.ToString)
            BDC.NombreFicheroShapes = sNombreFicheroShpEncontradoC & ".SHP"
            BDC.NombreFicheroIndex = sNombreFicheroShpEncontradoC & ".SHX"
            dbfC.NombreFichero = sNombreFicheroShpEncontradoC & ".DBF"
            BDC.TipoShape = ShapeTypeConstants.moShapeTypePolygon
            BDC.AbrirFicheroEscritura()
            dbfC.AbrirFicheroEscritura()

            ' Recorro los centroides y miro si posiciona en algún polígono.
            ' tengo que comprobar que, además, no ha posicionado en un polígono antes
            Dim PolyCollection As Collection
            Dim PrimerPoligono As Boolean

            'Calculo el centroide del recinto de la BBDD. EN ese punto calculo el nombre del atributo y el centroide del propio atributo
            PolyCollection = New Collection
            PrimerPoligono = False

            'PASO 2: BUSCAR LOS ELEMENTOS DE DIFERENTE TOPOLOGIA PARA ENLAZARLOS
            'Selecciono todos los centroides
            RsSUNAU = CapaPUNSUNAU.SearchExpression("TTGGSS='115101' AND MAPA=" & nMapa & " AND FECHABAJA=99999999")
            'Recorro los shapes comprobando si está dentro de alguno de los polígonos.
            'Si está dentro de uno: entonces el dangle es el hueco
            'Si no está dentro guardo el listado de los dangles que no están dentro de nada para evaluar si están en el interior
            Dim centroideAtributo As Point
            Dim shap As Object

            While Not RsSUNAU.EOF
                shap = RsSUNAU.Fields("SHAPE").Value

                ' A centroid may be stored as a single point or as a multipoint. In the second
                ' case only its first point is used.
                If shap.ShapeType = ShapeTypeConstants.moShapeTypePoint Then
                    centroideAtributo = shap
                Else
                    centroideAtributo = shap.Item(0)
                End If
                Dim coordX As Double = centroideAtributo.X
                Dim coordY As Double = centroideAtributo.Y

                ' The arrays are passed through their first element, so NumPartes and NumPuntos must
                ' be reset to the current upper bounds before every Tramifica call. They carry the
                ' capacity in and the sizes out.
                NumPartes = UBound(puntosSUNAU, 0)
                NumPuntos = UBound(XYSUNAU, 0)

                ' Identificar polígono
                error_ = NewTramifi.GetPoligonoCentroide(coordX, coordY, NumPartes, NumPuntos, puntosSUNAU(0), XYSUNAU(0), CSUNAU(0))
                ' A -3000 result means the buffers were too small. The arrays are grown to the
                ' sizes the call left in NumPartes and NumPuntos, plus one spare slot, and the call is
                ' retried once. ReDim drops the contents, which does no harm because the retry
                ' refills them.
                If error_ = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If NumPartes > UBound(puntosSUNAU, 0) Then ReDim puntosSUNAU(NumPartes + 1)
                    If NumPuntos > UBound(XYSUNAU, 0) Then
                        ReDim XYSUNAU(NumPuntos + 1)
                        ReDim CSUNAU(NumPuntos + 1)
                    End If

                    error_ = NewTramifi.GetPoligonoCentroide(coordX, coordY, NumPartes, NumPuntos, puntosSUNAU(0), XYSUNAU(0), CSUNAU(0))
                End If

                ' Each polygon found is kept in PolyCollection so that the later full walk can
                ' tell which polygons are already written. Its area goes into the totals.
                If error_ = Tramificador.RetornosTramificador.trOK Then 'OK
                    PrimerPoligono = True
                    recinto = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, puntosSUNAU, XYSUNAU, CSUNAU)
                    PolyCollection.Add(recinto)
                    NumRecinto = NumRecinto + 1
                    Superficie = Superficie + recinto.Area

                    dbfC.Fields("AREA").Value = recinto.Area
                    ' A null Atributo is written as an empty string.
                    dbfC.Fields("ATRIBUTO").Value = IIf(IsNull(RsSUNAU.ValorCampo("Atributo")), "", RsSUNAU.ValorCampo("Atributo"))
                    dbfC.Fields("COORX").Value = coordX
                    dbfC.Fields("COORY").Value = coordY
                    BDC.WritePoly(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, puntosSUNAU, XYSUNAU, CSUNAU)
                    dbfC.WriteRecord()
                ElseIf error_ <> 0 Then
                    Motivo = "ERROR descargando polígonos, código= " & error_
                    BDC.CerrarFichero()
                    dbfC.CerrarFichero()
                    Exit Function
                Else
                    ' The centroid has no enclosing polygon. The message is appended without a
                    ' separator and the loop goes on, so every unmatched centroid is reported. The
                    ' non-empty Motivo makes the function return False.
                    Motivo = Motivo & "ERROR: Centroide de SUNAU sin recinto. COORX=" & coordX & " , COORY=" & coordY
                End If

                RsSUNAU.MoveNext()
            End While

            NumPartes = UBound(puntosSUNAU, 0)
            NumPuntos = UBound(XYSUNAU, 0)
            'Scan coverage for nodes without connected arcs.
            error_ = 1
            Dim PoliXYOK As Boolean

            Do While error_ 'Hay polígono
                error_ = NewTramifi.GetPoligono(NumPartes, NumPuntos, puntosSUNAU(0), XYSUNAU(0), CSUNAU(0))
                If error_ = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If NumPartes > UBound(puntosSUNAU, 0) Then ReDim puntosSUNAU(NumPartes + 1)
                    If NumPuntos > UBound(XYSUNAU, 0) Then
                        ReDim XYSUNAU(NumPuntos + 1)
                        ReDim CSUNAU(NumPuntos + 1)
                    End If

                    error_ = NewTramifi.GetPoligono(NumPartes, NumPuntos, puntosSUNAU(0), XYSUNAU(0), CSUNAU(0))
                End If
                If error_ = Tramificador.RetornosTramificador.trOK Then 'OK
                    recinto = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, puntosSUNAU, XYSUNAU, CSUNAU)
                    ' Once any centroid has found a polygon, each polygon at distance 0 from one
                    ' found by a centroid counts as already written and is left out of the file. It
                    ' is still added to the count and area totals below.
                    If PrimerPoligono Then
                        PoliXYOK = True
                        For Each poli As Polygon In PolyCollection
                            If poli.DistanceTo(recinto) = 0 Then
                                PoliXYOK = False
                                Exit For
                            End If
                        Next
                    Else
                        'No hay poligonos con coordenadas X e Y
                        PoliXYOK = True
                    End If
                    NumRecinto = NumRecinto + 1
                    Superficie = Superficie + recinto.Area
                ElseIf error_ Then
                    Motivo = "ERROR descargando polígonos, código= " & error_
                    BDC.CerrarFichero()
                    dbfC.CerrarFichero()
                    Exit Function
                End If
                ' A polygon that no centroid claimed is written with the label SIN CENTROI. Its
                ' coordinates come from GetCentroide, not from a stored point.
                If error_ = Tramificador.RetornosTramificador.trOK And PoliXYOK Then
                    'Grabar polígono sin coordenada y que no tiene coordenadas X ni Y (en PolyCollection hay los polígonos que sí las tienen)

                    dbfC.Fields("AREA").Value = recinto.Area
                    dbfC.Fields("ATRIBUTO").Value = "SIN CENTROI"
                    centroideAtributo = GetCentroide(recinto, 0)
                    dbfC.Fields("COORX").Value = centroideAtributo.X
                    dbfC.Fields("COORY").Value = centroideAtributo.Y
                    BDC.WritePoly(ShapeTypeConstants.moShapeTypePolygon, NumPartes, NumPuntos, puntosSUNAU, XYSUNAU, CSUNAU)
                    dbfC.WriteRecord()
                End If
            Loop 'Get Polygons
            BDC.CerrarFichero()
            dbfC.CerrarFichero()

            If Motivo = "" Then
                'Guardo el total de recintos y el total de superficie
                NumeroRecintos = NumeroRecintos + NumRecinto
                SuperficieRecintos = SuperficieRecintos + Superficie

                SuperficieSUNAU = True
            End If

        Catch e As Exception
            Motivo = e.Message
        End Try
    End Function
    
    ''' <summary>
    ''' Returns the R zone whose IMPORTE for year AAEfectos is nearest to MaxReperc, followed by a
    ''' commercial suffix. It returns Nothing when that year has no rows or when an exception is
    ''' caught and shown. Without a connection it uses G_Paquete.ODBCAlfaConnector.
    ''' </summary>
    Public Function CalculaZonaValor(AAEfectos As Integer, MaxReperc As Double, MaxComercio As Double, Optional Conexion As Object = Nothing) As String
        Try
            Dim ConexionL As Object
            If IsNothing(Conexion) Then
                ConexionL = G_Paquete.ODBCAlfaConnector
            Else
                ConexionL = Conexion
            End If
            If zv_reper Is Nothing Then
                zv_reper = New DataTable
                zv_reper = ejecutaQuery("Select * from zona_valor_aa where zona_valor like 'R%'", ConexionL, 0, False)
            End If
            Dim vDatareper As DataTable
            vDatareper = CreaFiltroDataTable(zv_reper, "EJERCICIO=" & AAEfectos, "IMPORTE")
            If vDatareper.Rows.Count = 0 Then
                Exit Function
            End If

            Dim zona As String = "R60"
            'Obtener la zona valor que le pueda corresponder
            Dim diferencia As Double = 1E+30
            ' The nearest IMPORTE wins. The strict less-than keeps the first row on a tie, and
            ' null amounts are skipped. Example: amounts 80 (R5) and 120 (R6) with MaxReperc 95
            ' give differences 15 and 25, so R5 is chosen. If every amount is null the zone stays
            ' R60.
            For k = 0 To vDatareper.Rows.Count - 1
                If Not DBNull.Value.Equals(vDatareper.Rows(k).Item("importe")) Then
                    Dim vAux As Double
                    vAux = Math.Abs(vDatareper.Rows(k).Item("importe") - MaxReperc)
                    If vAux < diferencia Then
                        diferencia = vAux
                        zona = vDatareper.Rows(k).Item("Zona_Valor")
                    End If
                End If
            Next
            'ver la comercial
            If MaxComercio <= MaxReperc * 1.1 Then
                zona = zona
            ElseIf MaxComercio < MaxReperc * 2 Then
                zona = zona & "C"
            ElseIf MaxComercio < MaxReperc * 3 Then
                zona = zona & "C2"
            ElseIf MaxComercio < MaxReperc * 4 Then
                zona = zona & "C3"
            ElseIf MaxComercio < MaxReperc * 5 Then
                zona = zona & "C4"
            ElseIf MaxComercio < MaxReperc * 6 Then
                zona = zona & "C5"
            ElseIf MaxComercio < MaxReperc * 7 Then
                zona = zona & "C6"
            ElseIf MaxComercio < MaxReperc * 8 Then
                zona = zona & "C7"
            ElseIf MaxComercio < MaxReperc * 9 Then
                zona = zona & "C8"
            Else
                zona = zona & "C9"
            End If
            CalculaZonaValor = zona

        Catch ex As Exception
            ShowError("CalculaZonaValor", ex, True)
        End Try

    End Function
        ''' <summary>
        ''' Returns the U zone of the highest IMPORTE for year AAEfectos that does not exceed
        ''' MaxUnit. It returns Nothing when that year has no rows. There is no Try block here, so
        ''' query errors reach the caller.
        ''' </summary>
        Public Function CalculaZonaUnitario(AAEfectos As Integer, MaxUnit As Double, Optional Conexion As Object = Nothing) As String

            Dim ConexionL As Object
            If IsNothing(Conexion) Then
                ConexionL = G_Paquete.ODBCAlfaConnector
            Else
                ConexionL = Conexion
            End If
            If zv_unit Is Nothing Then
                zv_unit = New DataTable
                zv_unit = ejecutaQuery("Select EJERCICIO,ZONA_VALOR, TRUNC(IMPORTE,10) AS IMPORTE, MBR_INICIO, MBR_FIN from zona_valor_aa where zona_valor like 'U%'", ConexionL, 0, False)
            End If
            Dim vDatareper As DataTable
            vDatareper = CreaFiltroDataTable(zv_unit, "EJERCICIO=" & AAEfectos, "IMPORTE")
            If vDatareper.Rows.Count = 0 Then
                Exit Function
            End If

            Dim zona As String = "U60"

            ' The walk keeps the last zone whose amount is at or below MaxUnit and stops at the
            ' first larger one, so it depends on the rows coming in ascending IMPORTE order.
            ' Example: U1 at 10, U2 at 20 and U3 at 30 with MaxUnit 25 give U2. A MaxUnit below
            ' every amount leaves U60.
            For Each fila As DataRow In vDatareper.Rows
                If Not IsNull(fila("importe")) Then
                    If fila("importe") <= MaxUnit Then
                        zona = fila("Zona_Valor")
                    Else
                        Exit For
                    End If
                End If
            Next
            CalculaZonaUnitario = zona


        End Function
    ''' <summary>
    ''' Columns become read-only unless Edicion is True. Each column is sized to fit its cells and
    ''' then fixed at that width.
    ''' </summary>
    Public Sub AjustaColumnasGrid(ByVal dg As DataGridView, Optional Edicion As Boolean = False)
        Try
            For Each columna In dg.Columns
                If Not Edicion Then
                    columna.readonly = True
                End If
                ' AllCells sets the width to fit the current content. Switching back to None and
                ' restoring that width keeps the size but stops automatic resizing, so the user
                ' can still drag the column and later data does not resize it.
                columna.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                Dim ancho As Integer = columna.width
                columna.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                columna.Width = ancho
            Next
        Catch ex As Exception
            ShowError("AjustaColumnasGrid", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the file as Windows-1252 text. The first line containing a semicolon becomes the
    ''' header, and every later line with a semicolon becomes a row through AddCamposTablaCSV. Lines
    ''' without a semicolon are skipped, so a file with none returns Nothing. Every column is typed
    ''' as String.
    ''' </summary>
    Public Function GetCSVAsDatatable(Fichero As String) As DataTable
        Dim datosF As StreamReader = New StreamReader(Fichero, System.Text.Encoding.GetEncoding(1252))
        Dim cad As String
        Dim tabla As DataTable

        Dim primera As Boolean = False
     
        Do While Not datosF.EndOfStream
            cad = datosF.ReadLine
            If InStr(1, cad, ";", CompareMethod.Binary) Then
                If Not primera Then 'Crea la tabla
                    tabla = New DataTable
                    Dim pos As Integer
                    Dim lin As Integer
                    Dim NombreCampo As String
                    lin = 1
                    pos = InStr(lin, cad, ";", CompareMethod.Binary)
                    Do While pos
                        ' Header names are trimmed and uppercased. An empty name is replaced by
                        ' CAMPO followed by a value built from the position. Two headers with the
                        ' same name make Columns.Add throw.
                        NombreCampo = UCase(Trim(Mid(cad, lin, pos - lin)))
                        If NombreCampo = "" Then NombreCampo = "CAMPO" & Trim(MiStr(pos))
                        tabla.Columns.Add(NombreCampo, Type.GetType("System.String"))
                        lin = pos + 1
                        pos = InStr(lin, cad, ";", CompareMethod.Binary)
                    Loop

                    ' The text after the last semicolon is the final column, so a header with n
                    ' semicolons gives n + 1 columns.
                    NombreCampo = UCase(Trim(Mid(cad, lin, Len(cad) - lin + 1)))
                    If NombreCampo = "" Then NombreCampo = "CAMPO" & Trim(MiStr(lin))
                    tabla.Columns.Add(NombreCampo, Type.GetType("System.String"))

                    primera = True
                Else
                    AddCamposTablaCSV(tabla, cad)
                End If
            End If

        Loop

        ' The reader is closed only on this path. An exception while reading leaves it open.
        datosF.Close()
        datosF.Dispose()

        GetCSVAsDatatable = tabla

    End Function

End Module
