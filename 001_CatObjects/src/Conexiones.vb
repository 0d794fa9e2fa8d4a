' Builds MapLayer and ImageLayer objects from several spatial sources: tables reached through an
' existing DataConnection, CAD and KML files, shapefiles, Arc/Info coverages, images and NMEA GPS
' logs. Most functions follow the same steps. They create a DataConnection whose Database string
' holds a bracketed source tag or a directory, connect it, and look up one GeoDataSet by name.
' They then wrap it in a MapLayer and give it a default symbol by shape type; on failure they
' return Nothing, often after a message box. The DXF and KML helpers call ConectaCAD or ConectaKML
' once per geometry kind and then fill those four layers from parsed DataTables. ConectaFicheroGPS
' writes the usable fixes of a GPS log to a temporary shapefile and reopens it through
' ConectaShapefile, using IsValid and GetChecksum to drop corrupt sentences.
Imports System.IO

Public Module Conexiones

    '=======================================================================================
    ' Conexiones a datos CAD y PC-Arc/Info, ShapeFile, SDE
    '=======================================================================================
    Public Enum TiposCAD
        ''' <summary>
        ''' Geometry kind requested from a CAD file; ConectaCAD turns each value into the bracketed
        ''' tag that prefixes both the connection's Database string and the layer name.
        ''' </summary>
        CADArea
        CADLine
        CADPoint
        CADText
    End Enum

    ''' <summary>
    ''' Geometry kind requested from a KML file; ConectaKML maps each value to the same bracketed
    ''' tags as TiposCAD, not to tags of its own.
    ''' </summary>
    Public Enum TiposKML
        KMLArea
        KMLLine
        KMLPoint
        KMLText
    End Enum
    ''' <summary>
    ''' Looks up a table in a DataConnection that the caller has already connected, since no Connect
    ''' call is made here. It wraps the table in a visible MapLayer named with the bare Tabla. The
    ''' dataset name is built from the prefix, the table, a geometry column and a suffix chosen by
    ''' TipoShapes. A name the connection does not find, or any exception, yields Nothing without a
    ''' message.
    ''' </summary>
    Public Function ConectaLayer(ByVal Tipo As String, ByVal dCon As DataConnection, ByVal Tabla As String, ByVal TipoShapes As FieldTypeConstants, Optional ByVal PrefijoODBCCarto As String = "SDE.") As MapLayer     ' SDE., o SDE.CARTOGRAFIA
        Dim nombreTabla As String
        Dim sdeLayer As String
        Dim newLayer As MapLayer
        Dim geoSetSDO As GeoDataSet

        Try
            ' Only point, multipoint, line and polygon types have a suffix, and moPoint and
            ' moPoints both map to MULTIPOINTS; any other type returns Nothing before the
            ' connection is used.
            Select Case TipoShapes
                Case FieldTypeConstants.moPoint, FieldTypeConstants.moPoints
                    sdeLayer = "MULTIPOINTS"
                Case FieldTypeConstants.moLine
                    sdeLayer = "LINES"
                Case FieldTypeConstants.moPolygon
                    sdeLayer = "POLYGONS"
                Case Else
                    Return Nothing
            End Select
            ' SDEAPI and SDE are told apart by the prefix, not by Tipo: a prefix starting with SDE
            ' in any case selects SDE naming, anything else selects SDO. This test is
            ' case-sensitive, so a lowercase sdeapi skips it and, as SDEAPI is neither SDE nor SDO
            ' after UCase, ends up with the bare table name.
            If Tipo = "SDEAPI" Or Tipo = "SDE" Then             ' SDEAPI -> Orcl Spatial, SDE -> SDE
                If UCase(Left(PrefijoODBCCarto, 3)) = "SDE" Then
                    Tipo = "SDE"
                Else
                    Tipo = "SDO"
                End If
            End If
            ' Example: prefix SDE., Tabla CALLES and moLine give SDE.CALLES.NINTERNO.LINES, while
            ' prefix CARTO. with Tipo SDEAPI gives CARTO.CALLES.GEOM.LINES. Any other Tipo looks
            ' up Tabla unchanged.
            Select Case UCase(Trim(Tipo))
                Case "SDE"                               ' SDEAPI -> Orcl Spatial, SDE -> SDE
                    ' OJO Cuidado esto viene del Open
                    nombreTabla = PrefijoODBCCarto & Tabla & ".NINTERNO." & sdeLayer
                Case "SDO"                               ' SDEAPI -> Orcl Spatial, SDE -> SDE
                    nombreTabla = PrefijoODBCCarto & Tabla & ".GEOM." & sdeLayer
                Case Else
                    nombreTabla = Tabla
            End Select
            geoSetSDO = dCon.FindGeoDataSet(nombreTabla)
            If Not geoSetSDO Is Nothing Then
                newLayer = New MapLayer
                newLayer.GeoDataSet = geoSetSDO
                newLayer.Name = Tabla
                ' ShapeType comes from the GeoDataSet assigned just above, so the symbol has to be
                ' set after that assignment. Polygons get style 8 with a yellow outline, and the
                ' other types only get size 1.
                If newLayer.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                    newLayer.Symbol.Style = 8
                    newLayer.Symbol.Outline = True
                    newLayer.Symbol.OutlineColor = RGB(255, 255, 0)   'Amarillo
                Else
                    newLayer.Symbol.Size = 1
                End If
                ' Visible is set only here and in ConectaShapefile; the CAD, KML and coverage
                ' layers keep whatever MapLayer starts with.
                newLayer.Visible = EstadosVisibilidad.Visible
                ConectaLayer = newLayer
            Else
                ConectaLayer = Nothing
            End If
        Catch ex As Exception
            ConectaLayer = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens one geometry kind of a CAD file as a MapLayer, with esGDAL selecting the G-prefixed
    ''' tags instead of the plain ones. A failed connection, a missing dataset or an exception each
    ''' shows a message box and returns Nothing, so callers only need to test for Nothing.
    ''' </summary>
    Public Function ConectaCAD(ByVal FullFile As String, ByVal Tipo As TiposCAD, Optional ByVal esGDAL As Boolean = False) As MapLayer
        Dim nomTipo As String
        Dim dCon As DataConnection
        Dim Fichero As String
        Dim geoSet As GeoDataSet
        Dim newLayer As MapLayer

        Try
            If esGDAL Then
                ' An out-of-range Tipo falls back to the line tag in both branches.
                Select Case Tipo
                    Case TiposCAD.CADArea
                        nomTipo = "[GCADArea]"
                    Case TiposCAD.CADLine
                        nomTipo = "[GCADLine]"
                    Case TiposCAD.CADPoint
                        nomTipo = "[GCADPoint]"
                    Case TiposCAD.CADText
                        nomTipo = "[GCADText]"
                    Case Else
                        nomTipo = "[GCADLine]"
                End Select
            Else
                Select Case Tipo
                    Case TiposCAD.CADArea
                        nomTipo = "[CADArea]"
                    Case TiposCAD.CADLine
                        nomTipo = "[CADLine]"
                    Case TiposCAD.CADPoint
                        nomTipo = "[CADPoint]"
                    Case TiposCAD.CADText
                        nomTipo = "[CADText]"
                    Case Else
                        nomTipo = "[CADLine]"
                End Select
            End If

            dCon = New DataConnection
            ' When FullFile already starts with a bracketed tag, dirName of it is used as the
            ' Database as is and nomTipo is not added. Otherwise the tag is prepended: for CADLine
            ' the Database becomes [CADLine] followed by dirName(FullFile). The dataset is then
            ' found by FileName(FullFile).
            If Left(FullFile, 1) = "[" Then  ' Identifica si viene con [TipoCad]fichero.dwg
                dCon.Database = dirName(FullFile)
            Else
                dCon.Database = nomTipo & dirName(FullFile)
            End If
            If dCon.Connect Then
                Fichero = FileName(FullFile)
                geoSet = dCon.FindGeoDataSet(Fichero)
                If Not geoSet Is Nothing Then
                    newLayer = New MapLayer
                    newLayer.GeoDataSet = geoSet
                    ' The layer name is the tag followed by the full path, so the four layers of
                    ' one file get distinct names, such as [CADArea] plus the path and [CADLine]
                    ' plus the path.
                    newLayer.Name = nomTipo & FullFile
                    ' Both the plain and the G-prefixed area tags get style 1, a yellow colour and
                    ' a grey outline; lines, points and texts only get a grey size-1 symbol.
                    If nomTipo = "[CADArea]" Or nomTipo = "[GCADArea]" Then
                        newLayer.Symbol.Style = 1                        ' Transparente
                        newLayer.Symbol.Outline = True
                        newLayer.Symbol.Size = 1
                        newLayer.Symbol.Color = RGB(255, 255, 0)            'Amarillo
                        newLayer.Symbol.OutlineColor = RGB(128, 128, 128)   'Gris
                    Else
                        newLayer.Symbol.Size = 1
                        newLayer.Symbol.Color = RGB(128, 128, 128) 'Gris
                    End If
                Else
                    MessageBox.Show("Error abriendo fichero CAD " & Fichero)
                    newLayer = Nothing
                End If
                ConectaCAD = newLayer
            Else
                MessageBox.Show(ConnectErrorMsg(dCon.ConnectError), "Connection error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ConectaCAD = Nothing
            End If
        Catch ex As Exception
            MessageBox.Show("Error conectando a fichero CAD: " & nomTipo & FullFile & Environment.NewLine &
                            "Descripción  = " & ex.Message, "Stop", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes the same steps as ConectaCAD but has no GDAL option. Each TiposKML value maps to a CAD
    ''' tag, so a KML layer's Database string and name begin with [CADArea], [CADLine], [CADPoint]
    ''' or [CADText]. Failures show a message box and return Nothing.
    ''' </summary>
    Public Function ConectaKML(ByVal FullFile As String, ByVal Tipo As TiposKML) As MapLayer
        Dim nomTipo As String
        Dim dCon As DataConnection
        Dim Fichero As String
        Dim geoSet As GeoDataSet
        Dim newLayer As MapLayer

        Try
            Select Case Tipo
                Case TiposKML.KMLArea
                    nomTipo = "[CADArea]"
                Case TiposKML.KMLLine
                    nomTipo = "[CADLine]"
                Case TiposKML.KMLPoint
                    nomTipo = "[CADPoint]"
                Case TiposKML.KMLText
                    nomTipo = "[CADText]"
                Case Else
                    nomTipo = "[CADLine]"
            End Select
            dCon = New DataConnection
            ' As in ConectaCAD, a path that already begins with a bracket brings its own tag, and
            ' nomTipo is not prepended.
            If Left(FullFile, 1) = "[" Then  ' Identifica si viene con [TipoCad]fichero.dwg
                dCon.Database = dirName(FullFile)
            Else
                dCon.Database = nomTipo & dirName(FullFile)
            End If
            If dCon.Connect Then
                Fichero = FileName(FullFile)
                geoSet = dCon.FindGeoDataSet(Fichero)
                If Not geoSet Is Nothing Then
                    newLayer = New MapLayer
                    newLayer.GeoDataSet = geoSet
                    newLayer.Name = nomTipo & FullFile
                    If nomTipo = "[CADArea]" Then
                        newLayer.Symbol.Style = 1                        ' Transparente
                        newLayer.Symbol.Outline = True
                        newLayer.Symbol.Size = 1
                        newLayer.Symbol.Color = RGB(255, 255, 0)            'Amarillo
                        newLayer.Symbol.OutlineColor = RGB(128, 128, 128)   'Gris
                    Else
                        newLayer.Symbol.Size = 1
                        newLayer.Symbol.Color = RGB(128, 128, 128) 'Gris
                    End If
                Else
                    MessageBox.Show("Error abriendo fichero KML " & Fichero)
                    newLayer = Nothing
                End If
                ConectaKML = newLayer
            Else
                MessageBox.Show(ConnectErrorMsg(dCon.ConnectError), "Connection error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ConectaKML = Nothing
            End If
        Catch ex As Exception
            MessageBox.Show("Error conectando a fichero KML: " & nomTipo & FullFile & Environment.NewLine &
                            "Descripción  = " & ex.Message, "Stop", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a connection error code into a Spanish message for the user. Named codes get fixed
    ''' texts, and codes 281 and -281 explain the RESOURCE role needed on a user's first connection.
    ''' A runtime error inside is reported through ShowError, and a fixed fallback text is returned
    ''' instead.
    ''' </summary>
    Public Function ConnectErrorMsg(ByVal errNum As ConnectionErrorConstants) As String
        Dim Texto As String
        On Error GoTo hayerror
        Select Case errNum
            Case ConnectionErrorConstants.moNoError
                ConnectErrorMsg = "No Error"
            Case ConnectionErrorConstants.moUnknownError
                ConnectErrorMsg = "Error Desconocido"
            Case ConnectionErrorConstants.moAccessDenied
                ConnectErrorMsg = "Acceso Denegado"
            Case ConnectionErrorConstants.moInvalidUser
                ConnectErrorMsg = "Usuario no válido"
            Case ConnectionErrorConstants.moNetworkTimeout
                ConnectErrorMsg = "Network Timeout (timeout en la red)"
            Case ConnectionErrorConstants.moInvalidDatabase
                ConnectErrorMsg = "Database no válida"
            Case ConnectionErrorConstants.moTasksExceeded
                ConnectErrorMsg = "Excedido el máximo de tareas"
            Case ConnectionErrorConstants.moFileNotFound
                ConnectErrorMsg = "Fichero no encontrado"
            Case ConnectionErrorConstants.moInvalidDirectory
                ConnectErrorMsg = "Directorio no válido"
            Case ConnectionErrorConstants.moHostUnknown
                ConnectErrorMsg = "Host Desconocido"
            Case -281, 281
                ConnectErrorMsg = "La primera vez que se conecta un usuario tiene que tener rol RESOURCE para crear unas tablas temporales."

            Case Else
                ' Only negative codes are looked up in SdeERROR. An unlisted positive code, or a
                ' negative one for which SdeERROR gives a blank text, ends in the generic
                ' unrecognised-code message.
                If errNum < 0 Then
                    Texto = SdeERROR(errNum)
                Else
                    Texto = ""
                End If
                If Texto = "" Then
                    ConnectErrorMsg = "Código de error no reconocido. Posiblemente el servidor no está en servicio"
                Else
                    ConnectErrorMsg = Texto
                End If
        End Select
        ' Exit Function keeps the normal path from running into the error handler below.
        Exit Function
hayerror:
        ShowError("ConnectErrorMsg")
        ConnectErrorMsg = "ERROR de programa mostrando el mensaje de error producido en la conexión"
    End Function

    ''' <summary>
    ''' Dispatches on the lower-cased extension, so SHP and shp behave alike: shapefiles go to
    ''' ConectaShapefile and the coverage extensions go to ConectaCobertura. The result is typed
    ''' Object, so callers must cast it. For extension t only a message is shown, and for that or
    ''' any unlisted extension the function returns Nothing.
    ''' </summary>
    Public Function ConectaFichero(ByVal FullFile As String) As Object
        On Error GoTo hayerror
        Dim Ext As String
        Ext = LCase(GetExtension(FullFile))
        Select Case Ext
            Case "shp"
                ConectaFichero = ConectaShapefile(FullFile)
            Case "adf", "pat", "rat", "tat"
                ConectaFichero = ConectaCobertura(FullFile)
            Case "t"
                MessageBox.Show("Conexión a FICC eliminada")
        End Select
        Exit Function
hayerror:
        ConectaFichero = Nothing

    End Function

    ''' <summary>
    ''' Opens a shapefile through a DataConnection on its directory and returns a visible, valid
    ''' layer tagged SHAPEFILE and named with the full path. mostrarMensajes is passed to Connect
    ''' and controls the connection-error box, but the box for a missing dataset is shown either
    ''' way. A projection is read from a sibling .PRJ file when one exists, and runtime errors jump
    ''' to hayerror and return Nothing.
    ''' </summary>
    Public Function ConectaShapefile(ByVal FullFile As String, Optional ByVal mostrarMensajes As Boolean = True) As MapLayer
        On Error GoTo hayerror
        Dim dbShp As DataConnection
        Dim Fichero As String
        Dim geoSet As GeoDataSet
        Dim newLayer As MapLayer
        Dim lector As StreamReader
        Dim p As Proyeccion
        Dim strDBF As String
        Dim nomProy As String

        dbShp = New DataConnection
        dbShp.Database = dirName(FullFile)
        dbShp.tipoConexion = ConectionType.CatShapefile

        If dbShp.Connect(0, mostrarMensajes) Then
            ' The dataset is looked up by Basename of the file name, not by the full path.
            Fichero = Basename(FileName(FullFile))
            geoSet = dbShp.FindGeoDataSet(Fichero)
            If geoSet Is Nothing Then
                MessageBox.Show("Error abriendo shapefile " & FullFile)
                Return Nothing
            End If
            newLayer = New MapLayer
            newLayer.GeoDataSet = geoSet
            newLayer.Name = FullFile
            newLayer.Tag = "SHAPEFILE"
            If newLayer.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                newLayer.Symbol.Style = 8
                newLayer.Symbol.Outline = True
                newLayer.Symbol.Size = 1
                newLayer.Symbol.Color = RGB(255, 255, 0)            'Amarillo
                newLayer.Symbol.OutlineColor = RGB(128, 128, 128)   'Gris
            Else
                newLayer.Symbol.Size = 1
                newLayer.Symbol.Color = RGB(128, 128, 128) 'Gris
            End If

            newLayer.Visible = EstadosVisibilidad.Visible
            newLayer.Valid = True
            ' Lee la proyección
            If File.Exists(Left(FullFile, FullFile.Length - 4) & ".PRJ") Then
                strDBF = FullFile.Remove(FullFile.Length - 4) & ".PRJ"
                lector = New StreamReader(strDBF)
                ' Only the first line of the .PRJ is matched. A code of 0 from DameCodigoProyePRJ
                ' means the projection is not supported; this is reported through ShowError, and
                ' the layer is still returned, without a projection. An empty .PRJ leaves the
                ' layer without a projection and shows no message.
                If lector.EndOfStream = False Then
                    nomProy = lector.ReadLine
                    Dim cod As Integer
                    cod = DameCodigoProyePRJ(nomProy)
                    If cod = 0 Then
                        ShowError("Conexiones.ConectaShapefile. El archivo " & strDBF & "Tiene una proyección no soportada: " & nomProy)
                    Else
                        ' If DameObjetoProyeccion returns Nothing, the layer's projection is left
                        ' as it was.
                        p = DameObjetoProyeccion(cod, mostrarMensajes)
                        If Not p Is Nothing Then
                            newLayer.Proyeccion = p
                        End If
                    End If
                End If
                lector.Close()
            End If
        Else
            If mostrarMensajes Then
                MessageBox.Show("Error conectando a:" & Environment.NewLine & FullFile & Environment.NewLine & ConnectErrorMsg(dbShp.ConnectError), "Connection error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return Nothing
        End If

        Return newLayer

hayerror:
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens one feature class of an Arc/Info coverage, starting from the path of a file inside the
    ''' coverage directory. The database is [arc] plus the directory that holds the coverage. The
    ''' dataset name joins the coverage directory name to the file name, and both strings are
    ''' lower-cased before use. Polygons get a green outline and other types a green size-1 symbol.
    ''' A failed connection or a missing dataset shows a message box; a runtime error returns
    ''' Nothing silently.
    ''' </summary>
    Public Function ConectaCobertura(ByVal FullFile As String) As MapLayer
        On Error GoTo hayerror
        Dim dbArcInfo As DataConnection
        Dim Fichero As String
        Dim geoSet As GeoDataSet
        Dim newLayer As MapLayer
        Dim nombre As String
        Dim dirArcInfo As String
        Dim baseArcInfo As String
        Dim FileCob As String
        Dim FileTipo As String

        ' dirArcInfo is the coverage directory itself, so dirName of it gives the workspace
        ' holding the coverage, and FileName of it gives the coverage name.
        dirArcInfo = dirName(FullFile)

        dbArcInfo = New DataConnection
        baseArcInfo = "[arc]" & dirName(dirArcInfo)

        FileCob = FileName(dirArcInfo)    ' Nombre_COB
        FileTipo = FileName(FullFile)       '  shp
        ' For an .adf file the name is the coverage name, a dot and Basename of the file. For pat,
        ' rat or tat, the three-letter extension comes right after the dot: coverage rios with
        ' file x.pat gives rios.pat followed by Basename(x.pat).
        nombre = Right(FileTipo, 3)
        If nombre = "adf" Then
            Fichero = FileCob & "." & Basename(FileTipo)
        Else
            Fichero = FileCob & "." & nombre & Basename(FileTipo)
        End If
        Fichero = LCase(Fichero)
        baseArcInfo = LCase(baseArcInfo)

        dbArcInfo.Database = baseArcInfo
        If dbArcInfo.Connect Then
            geoSet = dbArcInfo.FindGeoDataSet(Fichero)
            If geoSet Is Nothing Then
                MessageBox.Show("Error abriendo fichero de cobertura " & Fichero)
                Return Nothing
            End If
            newLayer = New MapLayer
            newLayer.GeoDataSet = geoSet
            newLayer.Name = FullFile
            If newLayer.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                newLayer.Symbol.Style = 1
                newLayer.Symbol.Size = 1
                newLayer.Symbol.Outline = True
                newLayer.Symbol.OutlineColor = RGB(0, 255, 0) 'Verde
            Else
                newLayer.Symbol.Color = RGB(0, 255, 0) 'Verde
                newLayer.Symbol.Size = 1
            End If
            Return newLayer

        Else
            MessageBox.Show(ConnectErrorMsg(dbArcInfo.ConnectError), "Connection error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If
        Exit Function
hayerror:
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads an image as an ImageLayer. Setting File comes first because Valid, Huso and
    ''' layerStrError are read from the layer afterwards. The failure reason goes to g_UltimoError
    ''' in both silent and normal mode, and modoSilencioso only suppresses the message box.
    ''' </summary>
    Public Function ConectaImageFile(ByVal imageFile As String, Optional ByVal modoSilencioso As Boolean = False) As ImageLayer
        Try
            Dim newLayer As New ImageLayer
            newLayer.File = imageFile

            If newLayer.Valid Then
                newLayer.Name = FileName(imageFile)
                ConectaImageFile = newLayer
                ' A non-empty Huso is converted with CInt into a projection code. A non-numeric
                ' value throws, and the Catch then returns Nothing even though the image itself
                ' was valid.
                If newLayer.Huso <> "" Then
                    Dim p As Proyeccion
                    Dim cod As Integer
                    cod = CInt(newLayer.Huso)
                    p = DameObjetoProyeccion(cod)
                    newLayer.Proyeccion = p
                End If

            Else
                If Not modoSilencioso Then
                    Dim msg As String = "El fichero " & imageFile & " no se carga." & vbCrLf & "Motivo: " & newLayer.layerStrError
                    MessageBox.Show(msg, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                ConectaImageFile = Nothing
                g_UltimoError = newLayer.layerStrError
            End If

        Catch ex As Exception
            ConectaImageFile = Nothing
            g_UltimoError = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Produces four layers for one DXF file (area, line, text and point) on an all-or-nothing
    ''' basis. ConectaCAD opens each layer under its CAD tag. conectaFicheroDXF then parses the file
    ''' into four DataTables and one Rectangle, and setDatos hands them to the layers. If parsing
    ''' fails, or a ConectaCAD call returned Nothing so that setDatos throws, all four ByRef layers
    ''' are set to Nothing and False is returned.
    ''' </summary>
    Public Function conectaLayersDXF(ByVal pathDXF As String, ByRef layerArea As MapLayer, ByRef layerLineas As MapLayer, ByRef layerTextos As MapLayer, ByRef layerPuntos As MapLayer, Optional ByVal mostrarMensajes As Boolean = True) As Boolean

        Try
            Dim dtArea As DataTable
            Dim dtLineas As DataTable
            Dim dtTextos As DataTable
            Dim dtPuntos As DataTable
            Dim rect As Rectangle

            layerArea = New MapLayer
            layerLineas = New MapLayer
            layerTextos = New MapLayer
            layerPuntos = New MapLayer

            layerArea = ConectaCAD(pathDXF, Conexiones.TiposCAD.CADArea)
            layerLineas = ConectaCAD(pathDXF, Conexiones.TiposCAD.CADLine)
            layerTextos = ConectaCAD(pathDXF, Conexiones.TiposCAD.CADText)
            layerPuntos = ConectaCAD(pathDXF, Conexiones.TiposCAD.CADPoint)

            ' Parsing runs only after the four ConectaCAD calls, each of which may already have
            ' shown its own message box.
            If Not conectaFicheroDXF(pathDXF, dtArea, dtLineas, dtTextos, dtPuntos, rect, mostrarMensajes) Then
                layerArea = Nothing
                layerLineas = Nothing
                layerTextos = Nothing
                layerPuntos = Nothing
                Return False

            End If
            ' All four layers receive the same rect along with their own table.
            layerArea.setDatos(dtArea, rect)
            layerLineas.setDatos(dtLineas, rect)
            layerTextos.setDatos(dtTextos, rect)
            layerPuntos.setDatos(dtPuntos, rect)

            Return True

        Catch ex As Exception
            layerArea = Nothing
            layerLineas = Nothing
            layerTextos = Nothing
            layerPuntos = Nothing
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Stream version of the DXF loader. nombreLayer is passed to ConectaCAD as the file path, so
    ''' the Database strings and layer names are built from it, while the geometry is parsed from
    ''' streamDXF by conectaStreamDXF. The all-or-nothing rule and the shared rect work as in the
    ''' path overload.
    ''' </summary>
    Public Function conectaLayersDXF(ByVal streamDXF As System.IO.Stream, ByRef layerArea As MapLayer, ByRef layerLineas As MapLayer, ByRef layerTextos As MapLayer, ByRef layerPuntos As MapLayer, ByVal nombreLayer As String) As Boolean
        Try
            Dim dtArea As DataTable
            Dim dtLineas As DataTable
            Dim dtTextos As DataTable
            Dim dtPuntos As DataTable
            Dim rect As Rectangle

            layerArea = New MapLayer
            layerLineas = New MapLayer
            layerTextos = New MapLayer
            layerPuntos = New MapLayer

            ' esGDAL is passed as False, so the plain CAD tags are used here too.
            layerArea = ConectaCAD(nombreLayer, Conexiones.TiposCAD.CADArea, False)
            layerLineas = ConectaCAD(nombreLayer, Conexiones.TiposCAD.CADLine, False)
            layerTextos = ConectaCAD(nombreLayer, Conexiones.TiposCAD.CADText, False)
            layerPuntos = ConectaCAD(nombreLayer, Conexiones.TiposCAD.CADPoint, False)


            If Not conectaStreamDXF(streamDXF, dtArea, dtLineas, dtTextos, dtPuntos, rect) Then
                layerArea = Nothing
                layerLineas = Nothing
                layerTextos = Nothing
                layerPuntos = Nothing
                Return False

            End If
            layerArea.setDatos(dtArea, rect)
            layerLineas.setDatos(dtLineas, rect)
            layerTextos.setDatos(dtTextos, rect)
            layerPuntos.setDatos(dtPuntos, rect)

            Return True

        Catch ex As Exception
            layerArea = Nothing
            layerLineas = Nothing
            layerTextos = Nothing
            layerPuntos = Nothing
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Produces four KML layers on the same all-or-nothing basis as conectaLayersDXF, but
    ''' conectaFicheroKML also returns a ValueMapRenderer. That renderer goes to the area, line and
    ''' point layers, and the text layer gets none.
    ''' </summary>
    Public Function conectaLayersKML(ByVal pathKML As String, ByRef layerArea As MapLayer, ByRef layerLineas As MapLayer, ByRef layerTextos As MapLayer, ByRef layerPuntos As MapLayer) As Boolean

        Try
            Dim dtArea As DataTable
            Dim dtLineas As DataTable
            Dim dtTextos As DataTable
            Dim dtPuntos As DataTable
            Dim rect As Rectangle
            Dim renderer As ValueMapRenderer

            layerArea = New MapLayer
            layerLineas = New MapLayer
            layerTextos = New MapLayer
            layerPuntos = New MapLayer

            layerArea = ConectaKML(pathKML, Conexiones.TiposKML.KMLArea)
            layerLineas = ConectaKML(pathKML, Conexiones.TiposKML.KMLLine)
            layerTextos = ConectaKML(pathKML, Conexiones.TiposKML.KMLText)
            layerPuntos = ConectaKML(pathKML, Conexiones.TiposKML.KMLPoint)


            If Not conectaFicheroKML(pathKML, dtArea, dtLineas, dtTextos, dtPuntos, rect, renderer) Then
                layerArea = Nothing
                layerLineas = Nothing
                layerTextos = Nothing
                layerPuntos = Nothing
                Return False

            End If
            layerArea.setDatos(dtArea, rect)
            layerLineas.setDatos(dtLineas, rect)
            layerTextos.setDatos(dtTextos, rect)
            layerPuntos.setDatos(dtPuntos, rect)
            layerArea.Renderer = renderer
            layerLineas.Renderer = renderer
            layerPuntos.Renderer = renderer
            layerTextos.Renderer = Nothing
            Dim p As Proyeccion
            ' All four layers get the projection for preset -2, with messages enabled; this is the
            ' same preset number that ConectaFicheroGPS loads into proyeccionWGS1984.
            p = DameObjetoProyeccion(-2, True)
            layerArea.Proyeccion = p
            layerLineas.Proyeccion = p
            layerTextos.Proyeccion = p
            layerPuntos.Proyeccion = p


            Return True

        Catch ex As Exception
            layerArea = Nothing
            layerLineas = Nothing
            layerTextos = Nothing
            layerPuntos = Nothing
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Turns an NMEA GPS log into a temporary shapefile and returns it as a layer. A $GPRMC fix is
    ''' kept when it passes the checksum, has status A and the latest $GPGSA gave a PDOP under 6.
    ''' Each kept fix becomes one line shape plus one dBASE record. When more than one fix is kept,
    ''' a final line through all of them is added with an all-zero record. Points are projected into
    ''' preset iProye, and the layer is drawn with a two-class renderer on DOP.
    ''' </summary>
    Public Function ConectaFicheroGPS(ByVal NombreFichero As String, ByVal iProye As Integer) As MapLayer

        ' Pasa el fichero GPS a una tabla temporal, shape de dos dimensiones.
        Dim shpXY As ficheroShapes
        Dim dBfXY As FicheroDBASE
        Dim stcCampos As Collection
        Dim newCampo As dBASEField
        Dim p As Point
        Dim ScrPoint As Point
        Dim procPuntosLinea As Points
        Dim l As Line
        Dim TiempoTrama As Double
        Dim latDegMin As Double
        Dim longDegMin As Double
        Dim latitud As Double
        Dim longitud As Double
        Dim latNS As String
        Dim longEW As String
        Dim speedKn As Double
        Dim bearingTrueNorth As Double
        Dim numsat As Integer
        Dim pdop, dop, vdop As Double
        Dim N As Integer
        Dim NE As String
        Dim campoCodigo As String
        Dim campoMes As String
        Dim campoDia As String
        Dim fichtemp As String
        Dim newLayer As MapLayer
        Dim Breaks As ClassBreaksRenderer
        ' Estados: A GPS funcionando
        '          v Dead reckoning navigation mode, GPS data MAY NOT be valid)
        '          D DIfFerential, GPS en modo differencial
        Dim estado As String
        Dim pathTemp As String
        Dim VHoras As Double
        Dim horas As Integer
        Dim minutos As Integer
        Dim proyeccionmia As Proyeccion
        Dim proyeccionWGS1984 As Proyeccion
        pathTemp = GetDirTemp()

        ' The output name is GPS_ plus the log's file name, placed in the temp directory; NoExten
        ' is applied below before the .shp, .shx and .dbf extensions are added.
        fichtemp = pathTemp & "GPS_" & FileName(NombreFichero)
        proyeccionmia = New Proyeccion
        ' proyeccionmia is the target projection for the output points; proyeccionWGS1984 below
        ' describes the incoming latitude and longitude.
        proyeccionmia.PreDefinidas(iProye)

        proyeccionWGS1984 = New Proyeccion
        proyeccionWGS1984.PreDefinidas(-2)

        shpXY = New ficheroShapes
        dBfXY = New FicheroDBASE
        ' Crea dbase
        stcCampos = dBfXY.Fields
        newCampo = New dBASEField
        newCampo.FieldName = "HORAS"
        newCampo.FieldType = "N"
        newCampo.Fieldlen = 2
        newCampo.FieldDec = 0
        stcCampos.Add(newCampo, newCampo.FieldName)

        newCampo = New dBASEField
        newCampo.FieldName = "MINUTOS"
        newCampo.FieldType = "N"
        newCampo.Fieldlen = 2
        newCampo.FieldDec = 0
        stcCampos.Add(newCampo, newCampo.FieldName)

        newCampo = New dBASEField
        newCampo.FieldName = "SEGUNDOS"
        newCampo.FieldType = "N"
        newCampo.Fieldlen = 6
        newCampo.FieldDec = 2
        stcCampos.Add(newCampo, newCampo.FieldName)

        newCampo = New dBASEField
        newCampo.FieldName = "NSATELI"
        newCampo.FieldType = "N"
        newCampo.Fieldlen = 2
        stcCampos.Add(newCampo, newCampo.FieldName)
        ' Campo DOP
        newCampo = New dBASEField
        newCampo.FieldName = "DOP"
        newCampo.FieldType = "N"
        newCampo.Fieldlen = 6
        newCampo.FieldDec = 2
        stcCampos.Add(newCampo, newCampo.FieldName)
        ' Campos Rumbo
        newCampo = New dBASEField
        newCampo.FieldName = "RUMBO"
        newCampo.FieldType = "N"
        newCampo.Fieldlen = 6
        newCampo.FieldDec = 2
        stcCampos.Add(newCampo, newCampo.FieldName)
        ' CAmpo velocidad
        newCampo = New dBASEField
        newCampo.FieldName = "NUDOS"
        newCampo.FieldType = "N"
        newCampo.Fieldlen = 6
        newCampo.FieldDec = 2
        stcCampos.Add(newCampo, newCampo.FieldName)

        procPuntosLinea = New Points


        fichtemp = NoExten(fichtemp)

        shpXY.NombreFicheroShapes = fichtemp & ".shp"
        shpXY.NombreFicheroIndex = fichtemp & ".shx"
        dBfXY.NombreFichero = fichtemp & ".dbf"
        ' Both output files are open before the log is read, so every error handler below has to
        ' close them.
        shpXY.AbrirFicheroEscritura()
        dBfXY.AbrirFicheroEscritura()
        ' The satellite count and DOP values start at 0. RMC fixes that come before any $GPGSA
        ' therefore pass the PDOP test and are written with zero satellites and zero DOP.
        numsat = 0
        pdop = 0
        dop = 0
        vdop = 0

        Dim file As StreamReader = Nothing
        ' An error opening the log goes to rellenar1, which closes the files and returns Nothing.
        ' Once the log is open, an error while reading goes to rellenar2, which keeps the fixes
        ' already written and goes on to finish and open the shapefile.
        On Error GoTo rellenar1
        file = New StreamReader(NombreFichero)
        On Error GoTo rellenar2
        Dim linea As String
        Dim splitNMEA As String

        Do While file.EndOfStream = False
            linea = file.ReadLine()
            If Trim(linea) <> "" Then
                ' A line that fails the checksum gets an empty sentence type, so the Select
                ' ignores it and the write test below fails.
                If IsValid(linea) Then
                    ' The successive GetFirstWord calls on linea read consecutive comma-separated
                    ' fields, so the order of the reads below must follow the field order of each
                    ' sentence type.
                    splitNMEA = modCadenas.GetFirstWord(linea, ",", True)
                Else
                    splitNMEA = ""
                End If
                Select Case splitNMEA
                    Case "$GPRMC"
                        ' $GPRMC fields are read in sentence order: time, status, latitude and
                        ' hemisphere, longitude and hemisphere, speed in knots and course. An
                        ' empty speed or course field becomes 0.
                        TiempoTrama = modCadenas.Val(modCadenas.GetFirstWord(linea, ",", True))      '  hora
                        estado = modCadenas.GetFirstWord(linea, ",", True)             ' Estado
                        latDegMin = modCadenas.Val(modCadenas.GetFirstWord(linea, ",", True))            ' latitud
                        latNS = modCadenas.GetFirstWord(linea, ",", True)            ' N / S
                        longDegMin = modCadenas.Val(modCadenas.GetFirstWord(linea, ",", True))            ' longitud
                        longEW = modCadenas.GetFirstWord(linea, ",", True)            ' E / W
                        NE = modCadenas.GetFirstWord(linea, ",", True)              ' Velocidad nudos
                        If NE = "" Then
                            speedKn = 0
                        Else
                            speedKn = NE
                        End If
                        NE = modCadenas.GetFirstWord(linea, ",", True)              ' Rumbo
                        If NE = "" Then
                            bearingTrueNorth = 0
                        Else
                            bearingTrueNorth = NE
                        End If
                        campoDia = modCadenas.GetFirstWord(linea, ",", True)
                        campoMes = modCadenas.GetFirstWord(linea, ",", True)
                        campoCodigo = modCadenas.GetFirstWord(linea, ",", True)
                    ' $GPGSA sets numsat, pdop, dop and vdop. These values persist and are
                    ' attached to every following RMC fix until the next GSA line.
                    Case "$GPGSA"
                        estado = modCadenas.GetFirstWord(linea, ",", True)    ' Estado
                        campoCodigo = modCadenas.GetFirstWord(linea, ",", True)    ' tipo de fix (1 a 3)
                        numsat = 0
                        ' Counts the filled ones of the twelve satellite-ID slots, so the next three
                        ' reads land on PDOP, HDOP and VDOP.
                        For N = 1 To 12
                            campoCodigo = modCadenas.GetFirstWord(linea, ",", True)      ' codigo del satelite
                            If Trim(campoCodigo) <> "" Then numsat = numsat + 1
                        Next
                        pdop = modCadenas.Val(modCadenas.GetFirstWord(linea, ",", True))    ' PDOP
                        dop = modCadenas.Val(modCadenas.GetFirstWord(linea, ",", True))    ' HDOP
                        vdop = modCadenas.Val(modCadenas.GetFirstWord(linea, ",", True))    ' VDOP
                End Select


                ' The estado tested here is always the RMC status, because the GSA branch cannot
                ' run on the same line, and pdop is the one left by the most recent GSA.
                If splitNMEA = "$GPRMC" And estado = "A" And pdop < 6 Then

                    ' NMEA gives degrees and minutes as ddmm.mmmm: 4023.5 gives 40 degrees plus
                    ' 23.5/60, that is 40.391667. Longitude follows the same steps with
                    ' dddmm.mmmm, and W or S makes the value negative.
                    latitud = Math.Truncate(latDegMin / 100)
                    latDegMin = latDegMin - (latitud * 100)
                    latitud = latitud + (latDegMin / 60)
                    longitud = Math.Truncate(longDegMin / 100)
                    longDegMin = longDegMin - (longitud * 100)
                    longitud = longitud + (longDegMin / 60)
                    If longEW = "W" Then
                        longitud = -longitud
                    End If
                    If latNS = "S" Then
                        latitud = -latitud
                    End If

                    p = New Point
                    p.X = longitud
                    p.Y = latitud
                    ' The point goes through Geograficas of the WGS84 preset and then Cartesianas
                    ' of the target preset, both with the WGS84 ellipsoid, to give X and Y in the
                    ' iProye projection.
                    ScrPoint = proyeccionWGS1984.Geograficas(p, proyeccionWGS1984.Elipsoide)
                    p = proyeccionmia.Cartesianas(ScrPoint, proyeccionWGS1984.Elipsoide)

                    l = New Line
                    ' Each fix is stored as a line made by PoliAsLine from CircleAsPolygon(p,
                    ' pdop, 24), and its record is written right after it, so shapes and records
                    ' stay paired by order.
                    l = PoliAsLine(CircleAsPolygon(p, pdop, 24))
                    shpXY.WriteShape(l)

                    ' (hh * 10000) + (mm * 100) + ss
                    VHoras = Math.Truncate(TiempoTrama)
                    ' Example: 123456.78 gives horas 12 and minutos 34, and leaves 56.78 in
                    ' TiempoTrama for SEGUNDOS.
                    horas = Math.Truncate(VHoras / 10000)
                    VHoras = VHoras - (horas * 10000)
                    minutos = Math.Truncate(VHoras / 100)
                    TiempoTrama = TiempoTrama - (horas * 10000) - (minutos * 100)

                    ' The DOP field stores the HDOP value read from GSA, not the PDOP used in the
                    ' filter.
                    stcCampos("HORAS").Value = horas
                    stcCampos("MINUTOS").Value = minutos
                    stcCampos("SEGUNDOS").Value = TiempoTrama
                    stcCampos("NSATELI").Value = numsat
                    stcCampos("DOP").Value = dop
                    stcCampos("RUMBO").Value = bearingTrueNorth
                    stcCampos("NUDOS").Value = speedKn

                    dBfXY.WriteRecord()
                    ' procPuntosLinea collects every accepted point, in log order, for the final
                    ' track line.
                    procPuntosLinea.Add(p, "")

                End If
            End If
        Loop
rellenar2:
        file.Close()

        On Error GoTo rellenar1
        ' With zero or one accepted fix no track is written. The zero record keeps the record
        ' count equal to the shape count, and its DOP of 0 puts the track in the renderer's first
        ' class.
        If procPuntosLinea.Count > 1 Then
            l = New Line()
            l.Parts.Add(procPuntosLinea)
            shpXY.WriteShape(l)
            ' Inserto un registro vacío
            stcCampos("HORAS").Value = 0
            stcCampos("MINUTOS").Value = 0
            stcCampos("SEGUNDOS").Value = 0
            stcCampos("NSATELI").Value = 0
            stcCampos("DOP").Value = 0
            stcCampos("RUMBO").Value = 0
            stcCampos("NUDOS").Value = 0

            dBfXY.WriteRecord()

        End If

        ' Both writers are closed before the files are reopened as a layer.
        shpXY.CerrarFichero()
        dBfXY.CerrarFichero()
        ' y ahora conecto con la tabla
        newLayer = ConectaShapefile(shpXY.NombreFicheroShapes, True)
        ConectaFicheroGPS = newLayer
        ' Two classes on DOP with one break at 0.5. The track's DOP of 0 falls in the first class
        ' and uses Symbol(0) at size 5, while fixes with larger DOP use the grey Symbol(1) at size
        ' 0.
        Breaks = New ClassBreaksRenderer()
        Breaks.BreakCount = 2
        Breaks.Field = "DOP"
        Breaks.SymbolType = SymbolTypeConstants.moLineSymbol
        Breaks.Symbol(0).Color = &H2000080
        Breaks.Symbol(0).Size = 5
        Breaks.Break(0) = 0.5
        Breaks.Symbol(1).Color = RGB(128, 128, 128) 'Gris
        Breaks.Symbol(1).Size = 0
        newLayer.Renderer = Breaks
        Exit Function
' Reached when the log can't be opened or on errors after it is read. The files are closed and
' the function returns Nothing.
rellenar1:
        ' file is still Nothing here when the log could not be opened.
        If file IsNot Nothing Then file.Close()
        shpXY.CerrarFichero()
        dBfXY.CerrarFichero()

    End Function

    ''' <summary>
    ''' Compares the text after the first asterisk with the computed checksum, so a sentence ending
    ''' in *4F is valid only when GetChecksum returns 4F. Characters after the checksum, such as
    ''' trailing spaces, make the comparison fail. A sentence with no asterisk compares its whole
    ''' text with the two-character checksum.
    ''' </summary>
    Public Function IsValid(ByVal sentence As String) As Boolean
        Return Right(sentence, Len(sentence) - InStr(1, sentence, "*")) = GetChecksum(sentence)
    End Function
    ''' <summary>
    ''' XORs the character codes of the sentence up to the first asterisk, skipping every $, and
    ''' returns the result as two hex digits. The Nothing test on a Byte is a test for zero, and
    ''' since XOR with zero changes nothing, both branches give the same running value. Example:
    ''' $AB*xx gives 0x41 XOR 0x42 = 0x03, returned as 03.
    ''' </summary>
    Public Function GetChecksum(ByVal sentence As String) As String
        Dim myChecksum As Byte = Nothing

        Dim curChar As String
        Dim If1 As Integer

        For If1 = 1 To Len(sentence)
            curChar = Mid(sentence, If1, 1)
            Select Case curChar
                Case "$"

                Case "*"
                    Exit For
                Case Else

                    If myChecksum = Nothing Then
                        myChecksum = CByte(Asc(curChar))
                    Else
                        myChecksum = myChecksum Xor CByte(Asc(curChar))
                    End If
            End Select
        Next
        ' NMEA writes the checksum as two hex digits in upper case; modCadenas.Hex would give lower case.
        Return Microsoft.VisualBasic.Conversion.Hex(myChecksum).PadLeft(2, "0"c)
    End Function
End Module
