' Builds map layers from several geographic sources: database geometry tables, CAD and KML files,
' shapefiles, coverages, images and raw GPS logs. Each connector creates or receives a
' DataConnection, looks up a GeoDataSet by a name built from the path or table, wraps it in a
' MapLayer and gives it default symbols. Failures end in Nothing, often after a message box whose
' text for connection codes comes from ConnectErrorMsg. The DXF and KML helpers open four layers
' (area, line, text, point) from one file through ConectaCAD or ConectaKML, then fill them with
' tables from conectaFicheroDXF, conectaStreamDXF or conectaFicheroKML. ConectaFicheroGPS turns
' NMEA sentences, checked with IsValid and GetChecksum, into a temporary shapefile, which it then
' reopens through ConectaShapefile.
Imports CatObjects
Imports System.IO

''' <summary>
''' Members are module functions and enums, called without an instance.
''' </summary>
Public Module Conexiones

    ''' <summary>
    ''' Función de conexión a la BD por variables en forma de cadena
    ''' </summary>
    ''' <param name="Tipo">Tipo de conexión: SDEAPI, SDE, SDO, OLEDB, NONE. Si se pone SDEAPI o SDE, se comprueba ODBCCARTO para elegir entre origen SDE u Oracle directo (geometrías de Geodatabases)</param>
    ''' <param name="dCon">Datos de conexión (Clase clsDataConnection)</param>
    ''' <param name="PrefijoODBCCarto">Prefijo para la base de datos. P.ej. "SDE." para acceso a SDE para dar el nombre completo de la tabla. La por defecto es "SDE."</param>
    ''' <returns>Objeto MapLayer (capa)</returns>
    Public Function ConectaLayer(ByVal Tipo As String, ByVal dCon As DataConnection, _
                        ByVal Tabla As String, ByVal TipoShapes As FieldTypeConstants, Optional ByVal PrefijoODBCCarto As String = "SDE.") As MapLayer
        ' The geometry name depends on both the shape type and the connection type. Any exception
        ' inside is turned into Nothing, so callers cannot tell a bad type from a missing table.
        Try
            Dim AccesorioGeom As String

            ' Point and multipoint both map to the MULTIPOINTS suffix. Any other field type
            ' returns Nothing before the connection is touched.
            Select Case TipoShapes
                Case FieldTypeConstants.FieldTypeMULTIPOINT, FieldTypeConstants.FieldTypePOINT
                    AccesorioGeom = "MULTIPOINTS"
                Case FieldTypeConstants.FieldTypePOLYLINE
                    AccesorioGeom = "LINES"
                Case FieldTypeConstants.FieldTypePOLYGON
                    AccesorioGeom = "POLYGONS"
                Case Else
                    Return Nothing
            End Select


            ' SDEAPI and SDE are folded into one of two cases by the first three letters of the
            ' prefix, compared without regard to case: "SDE." keeps SDE, and anything else, such
            ' as "GIS.", becomes SDO. This test compares Tipo exactly, while the next Select
            ' upper-cases and trims it.
            If Tipo = "SDEAPI" Or Tipo = "SDE" Then
                If UCase(Left(PrefijoODBCCarto, 3)) = "SDE" Then
                    Tipo = "SDE"
                Else
                    Tipo = "SDO"
                End If
            End If

            Dim NombreGeom As String

            ' Example: Tabla "PARCELAS" as a polygon type with prefix "SDE." gives
            ' "SDE.PARCELAS.NINTERNO.POLYGONS", and with prefix "GIS." it gives
            ' "GIS.PARCELAS.GEOM.POLYGONS". For OLEDB, NONE or any other type, the bare table name
            ' is looked up.
            Select Case UCase(Trim(Tipo))
                Case "SDE"
                    NombreGeom = PrefijoODBCCarto & Tabla & ".NINTERNO." & AccesorioGeom
                Case "SDO"
                    NombreGeom = PrefijoODBCCarto & Tabla & ".GEOM." & AccesorioGeom
                Case Else
                    NombreGeom = Tabla
            End Select


            ' The lookup runs on the caller's connection, since this function never calls Connect.
            ' A name that is not found gives Nothing.
            Dim gd As GeoDataSet = dCon.FindGeoDataSet(NombreGeom)
            If gd Is Nothing Then Return Nothing

            Dim lay As New MapLayer

            'Conectamos
            lay.GeoDataSet = gd
            lay.Name = Tabla

            ' ShapeType is read only after the GeoDataSet has been attached. Polygons get fill
            ' style 8 and an outline, and all other shapes only a size of 1.
            If lay.ShapeType = ShapeTypeConstants.RgSHAPEPOLYGON Then
                lay.Symbol.Style = 8
                lay.Symbol.Outline = True
                lay.Symbol.OutlineColor = &HFFFF

            Else
                lay.Symbol.Size = 1

            End If
            lay.Visible = EstadosVisibilidad.Visible

            Return lay

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Selects which of the four geometry views of a CAD file ConectaCAD opens. A value outside
    ''' these four falls back to lines in ConectaCAD's Select.
    ''' </summary>
    Public Enum TiposCAD
        CADArea = 0
        CADLine = 1
        CADPoint = 2
        CADText = 3
    End Enum

    ''' <summary>
    ''' The same file can be opened once per TiposCAD value, and the results differ in the bracketed
    ''' subtype placed before the database name and the layer name. esGDAL picks the "G"-prefixed
    ''' subtypes instead of the plain ones.
    ''' </summary>
    Public Function ConectaCAD(ByVal FullFile As String, ByVal Tipo As TiposCAD, _
                            Optional ByVal esGDAL As Boolean = False) As MapLayer
        ' Declared outside the Try so that the Catch message can still include it.
        Dim Subtype As String
        Try
            If esGDAL Then
                Select Case Tipo
                    Case TiposCAD.CADArea
                        Subtype = "[GCADArea]"
                    Case TiposCAD.CADLine
                        Subtype = "[GCADLine]"
                    Case TiposCAD.CADPoint
                        Subtype = "[GCADPoint]"
                    Case TiposCAD.CADText
                        Subtype = "[GCADText]"
                    Case Else
                        Subtype = "[GCADLine]"
                End Select
            Else
                Select Case Tipo
                    Case TiposCAD.CADArea
                        Subtype = "[CADArea]"
                    Case TiposCAD.CADLine
                        Subtype = "[CADLine]"
                    Case TiposCAD.CADPoint
                        Subtype = "[CADPoint]"
                    Case TiposCAD.CADText
                        Subtype = "[CADText]"
                    Case Else
                        Subtype = "[CADLine]"
                End Select
            End If

            Dim D As New DataConnection()

            ' A path that already begins with "[" is taken as carrying its own subtype prefix, so
            ' its directory is used as is. Otherwise the subtype is prepended, for example
            ' "[CADLine]" followed by dirName of the path.
            If Left(FullFile, 1) = "[" Then
                D.Database = dirName(FullFile)
            Else
                D.Database = Subtype & dirName(FullFile)
            End If

            ' Opens the directory read-only, then looks up the file name alone inside it as the
            ' GeoDataSet.
            If D.Connect(ConnectAccess.dbREADONLY, True) Then
                Dim nombreFichero As String = FileName(FullFile)
                Dim GDS As GeoDataSet = D.FindGeoDataSet(nombreFichero)
                If GDS Is Nothing Then
                    MessageBox.Show("Error abriendo fichero CAD " & nombreFichero)
                    Return Nothing
                End If
                Dim Lay As New MapLayer()
                Lay.GeoDataSet = GDS
                ' The subtype prefix keeps the names of the area, line, text and point layers of
                ' one file distinct.
                Lay.Name = Subtype & FullFile
                ' Both the plain and the GDAL area subtypes get the filled, outlined symbol, and
                ' every other subtype gets a size-1 symbol.
                If Subtype = "[CADArea]" Or Subtype = "[GCADArea]" Then
                    Lay.Symbol.Style = 1
                    Lay.Symbol.Outline = True
                    Lay.Symbol.Size = 1
                    Lay.Symbol.Color = &HFFFF
                    Lay.Symbol.OutlineColor = &H808080
                Else
                    Lay.Symbol.Size = 1
                    Lay.Symbol.Color = &H808080
                End If

                Return Lay
            Else
                ' A failed connection is reported with the text that ConnectErrorMsg maps from the
                ' connection's error code.
                MessageBox.Show(ConnectErrorMsg(D.ConnectError), "Connection error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                Return Nothing
            End If
        Catch ex As Exception
            MessageBox.Show("Error conectando a fichero CAD: " & Subtype & FullFile & Environment.NewLine & "Descripción  = " & _
                                        ex.Message, "Stop", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Mirrors TiposCAD, and ConectaKML maps each value onto the plain CAD subtypes.
    ''' </summary>
    Public Enum TiposKML
        KMLArea = 0
        KMLLine = 1
        KMLPoint = 2
        KMLText = 3
    End Enum
    ''' <summary>
    ''' Conexión a fichero en formato KML.
    ''' </summary>
    ''' <param name="FullFile">Fichero completo (ruta mas nombre y extensión)</param>
    ''' <param name="Tipo">Tipo de geometría a conectar: Area, punto, línea o texto</param>
    Public Function ConectaKML(ByVal FullFile As String, ByVal Tipo As TiposKML) As MapLayer
        Dim Subtype As String
        Try
            Select Case Tipo
                Case TiposKML.KMLArea
                    Subtype = "[CADArea]"
                Case TiposKML.KMLLine
                    Subtype = "[CADLine]"
                Case TiposKML.KMLPoint
                    Subtype = "[CADPoint]"
                Case TiposKML.KMLText
                    Subtype = "[CADText]"
                Case Else
                    Subtype = "[CADLine]"
            End Select
            Dim D As New DataConnection()

            ' Same rule as in ConectaCAD: a leading "[" means the path already carries its
            ' subtype.
            If Left(FullFile, 1) = "[" Then
                D.Database = dirName(FullFile)
            Else
                D.Database = Subtype & dirName(FullFile)
            End If
            If D.Connect(ConnectAccess.dbREADONLY, True) Then
                Dim NombreFichero As String = FileName(FullFile)
                Dim GDS As GeoDataSet = D.FindGeoDataSet(NombreFichero)
                If GDS Is Nothing Then
                    MessageBox.Show("Error abriendo fichero KML " & NombreFichero)
                    Return Nothing
                End If
                Dim Lay As New MapLayer()
                Lay.GeoDataSet = GDS
                Lay.Name = Subtype & FullFile
                ' Only the area subtype gets the filled symbol with an outline.
                If Subtype = "[CADArea]" Then
                    Lay.Symbol.Style = 1
                    Lay.Symbol.Outline = True
                    Lay.Symbol.Size = 1
                    Lay.Symbol.Color = &HFFFF
                    Lay.Symbol.OutlineColor = &H808080
                Else
                    Lay.Symbol.Size = 1
                    Lay.Symbol.Color = &H808080
                End If
                Return Lay
            Else
                MessageBox.Show(ConnectErrorMsg(D.ConnectError), "Connection error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return Nothing
            End If
        Catch ex As Exception
            MessageBox.Show("Error conectando a fichero KML: " & Subtype & FullFile & Environment.NewLine & "Descripción  = " & _
            ex.Message, "Stop", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Devuelve el mensaje de error de la conexión
    ''' </summary>
    ''' <param name="errNum">Número devuelto por clsDataConnection.conError</param>
    ''' <returns>Más información sobre el error</returns>
    ''' <remarks>Conecta los códigos de error de Oracle con las propias variables de error de la conexión</remarks>
    Public Function ConnectErrorMsg(ByVal errNum As ConnectionErrorConstants) As String
        ' Every branch before L1 returns, so L1 is reached only through a runtime error, which is
        ' reported through ShowError and answered with a fixed text.
        On Error GoTo L1

        Select Case errNum
            ' updateTableRights is accepted with either sign, so it is found whether the code
            ' arrives positive or negated.
            Case ConnectionErrorConstants.updateTableRights, -ConnectionErrorConstants.updateTableRights
                Return "La primera vez que se conecta un usuario tiene que tener rol RESOURCE para crear unas tablas temporales."
            Case ConnectionErrorConstants.NoError
                Return "No Error"
            Case ConnectionErrorConstants.UnknownError
                Return "Error Desconocido"
            Case ConnectionErrorConstants.AccessDenied
                Return "Acceso Denegado"
            Case ConnectionErrorConstants.infocarinvalidUser
                Return "Usuario no válido"
            Case ConnectionErrorConstants.NETWORK_TIMEOUT_OCCURRED
                Return "Network Timeout (timeout en la red)"
            Case ConnectionErrorConstants.INVALID_DATABASE
                Return "Database no válida"
            Case ConnectionErrorConstants.TOO_MANY_TASKS
                Return "Excedido el máximo de tareas"
            Case ConnectionErrorConstants.INVALID_FILENAME
                Return "Fichero no encontrado"
            Case ConnectionErrorConstants.INVALID_DIRECTORY
                Return "Directorio no válido"
            Case ConnectionErrorConstants.UNKNOWN_HOST
                Return "Host Desconocido"
            ' Unmatched codes fall through to the lookup below.
            Case Else
        End Select

        'Buscamos en los de Catastro
        Dim sdeErrMsg As String
        ' Only negative codes are looked up in the SDE table. A positive code not listed above
        ' skips the lookup and gets the generic text.
        If errNum < 0 Then
            sdeErrMsg = declaresSDE.SdeERROR(errNum)
        Else
            sdeErrMsg = ""
        End If
        If sdeErrMsg = "" Then
            Return "Código de error no reconocido. Posiblemente el servidor no está en servicio"
        Else
            Return sdeErrMsg
        End If
L1:
        ShowError("ConnectErrorMsg", Nothing, False)
        Return "ERROR de programa mostrando el mensaje de error producido en la conexión"
    End Function

    ''' <summary>
    ''' Conexión a un fichero de GIS.
    ''' </summary>
    ''' <param name="FullFile">Ruta y nombre del fichero</param>
    ''' <remarks>Reconoce los ficheros según la extensión</remarks>
    Public Function ConectaFichero(ByVal FullFile As String)
        On Error GoTo L1

        Select Case LCase(GetExtension(FullFile))
            Case "shp"
                Return ConectaShapefile(FullFile)
            ' All four coverage part extensions go to ConectaCobertura, which derives the table
            ' name from the part file.
            Case "adf", "pat", "rat", "tat"
                Return ConectaCobertura(FullFile)
            Case "t"
                MessageBox.Show("Conexión a FICC eliminada")
        End Select
L1:
    End Function

    ''' <summary>
    ''' Conecta un shapefile
    ''' </summary>
    ''' <param name="FullFile">Ruta y nombre del fichero</param>
    ''' <param name="mostrarMensajes">Sí se enviarán mensajes en caso de error de conexión</param>
    ''' <returns>Objeto MapLayer (capa). Nothing si la conexión no ha podido realizarse</returns>
    Public Function ConectaShapefile(ByVal FullFile As String, Optional ByVal mostrarMensajes As Boolean = True) As MapLayer
        On Error GoTo L1

        Dim D As New DataConnection()
        Dim TablaInterna As String
        Dim Layer As MapLayer
        Dim GDS As GeoDataSet

        D.Database = dirName(FullFile)
        D.tipoConexion = ConectionType.dbShapeFiles

        If D.Connect(ConnectAccess.dbREADONLY, mostrarMensajes) Then
            TablaInterna = Basename(FileName(FullFile))
            GDS = D.FindGeoDataSet(TablaInterna)
            If GDS Is Nothing Then
                MessageBox.Show("Error abriendo shapefile " & FullFile)
                Return Nothing
            End If
            Layer = New MapLayer()
            Layer.GeoDataSet = GDS
            Layer.Name = FullFile
            ' The "SHAPEFILE" tag marks layers opened through this function, and Valid is set to
            ' True below.
            Layer.Tag = "SHAPEFILE"
            If Layer.ShapeType = ShapeTypeConstants.RgSHAPEPOLYGON Then
                Layer.Symbol.Style = 8
                Layer.Symbol.Outline = True
                Layer.Symbol.Size = 1
                Layer.Symbol.Color = &HFFFF
                Layer.Symbol.OutlineColor = &H808080
            Else
                Layer.Symbol.Size = 1
                Layer.Symbol.Color = &H808080

            End If
            Layer.Visible = EstadosVisibilidad.Visible
            Layer.Valid = True

            ' The projection file is found by replacing the last four characters of the path, so
            ' "rios.shp" looks for "rios.PRJ". The name is built twice, in this test and in
            ' rutaFicheroPRJ, with the same result.
            If File.Exists(Left(FullFile, FullFile.Length - 4) & ".PRJ") Then
                Dim fPRJ As StreamReader
                Dim rutaFicheroPRJ As String = FullFile.Remove(FullFile.Length - 4) & ".PRJ"
                fPRJ = New StreamReader(rutaFicheroPRJ)
                ' Only the first line of the .PRJ file is read, and an empty file leaves the layer
                ' without a projection.
                If Not fPRJ.EndOfStream Then
                    Dim strPRJ As String = fPRJ.ReadLine()
                    'Buscamos el codigo de la proyección
                    Dim cpg As Integer = ProjLib.DameCodigoProyePRJ(strPRJ)
                    ' A code of 0 means the text was not recognised; it is reported through
                    ' ShowError and no projection is set. A nonzero code that DameObjetoProyeccion
                    ' does not turn into an object is dropped without a message here.
                    If cpg <> 0 Then
                        Dim Proy As CatObjects.Proyeccion = ProjLib.DameObjetoProyeccion(cpg, mostrarMensajes)
                        If Not Proy Is Nothing Then
                            Layer.Proyeccion = Proy
                        End If
                    Else
                        ShowError("Conexiones.ConectaShapefile. El archivo " & rutaFicheroPRJ & "Tiene una proyección no soportada: " & strPRJ, Nothing, False)
                    End If
                End If
                fPRJ.Close()
            End If

        Else
            ' This is the only branch that honours mostrarMensajes.
            If mostrarMensajes Then
                MessageBox.Show("Error conectando a:" & Environment.NewLine & FullFile & Environment.NewLine & _
                        ConnectErrorMsg(D.ConnectError), "Connection error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return Nothing
        End If

        Return Layer
L1:
    End Function


    ''' <summary>
    ''' Conecta una cobertura
    ''' </summary>
    ''' <param name="FullFile">Fichero completo (directorio, nombre del fichero y parte de la cobertura)</param>
    Public Function ConectaCobertura(ByVal FullFile As String) As MapLayer
        On Error GoTo L1
        Dim D As New DataConnection()
        Dim GDS As GeoDataSet
        Dim ruta As String = dirName(FullFile)
        ' dirName is applied twice: once for the coverage directory and once more for the
        ' workspace that holds it.
        Dim dirBase As String = "[arc]" & dirName(ruta)


        Dim nombreCobertura As String = FileName(ruta)
        Dim parteCobertura As String = FileName(FullFile)

        ' The last three characters of the part name choose the table form. Example: in coverage
        ' "rios", part "arc.adf" gives "rios." followed by Basename("arc.adf"), while part "x.pat"
        ' gives "rios.pat" followed by Basename("x.pat").
        Dim parteFicheroCobertura As String = Right(parteCobertura, 3)
        Dim TablaInterna As String
        If parteFicheroCobertura = "adf" Then
            TablaInterna = nombreCobertura & "." & Basename(parteCobertura)
        Else
            TablaInterna = nombreCobertura & "." & parteFicheroCobertura & Basename(parteCobertura)
        End If


        ' Both the table name and the database string are lower-cased before connecting, the
        ' "[arc]" prefix included.
        TablaInterna = LCase(TablaInterna)
        dirBase = LCase(dirBase)
        D.Database = dirBase
        If D.Connect(ConnectAccess.dbREADONLY, True) Then
            GDS = D.FindGeoDataSet(TablaInterna)
            If GDS Is Nothing Then
                MessageBox.Show("Error abriendo fichero de cobertura " & TablaInterna)
                Return Nothing
            End If
            Dim Layer As New MapLayer()
            Layer.GeoDataSet = GDS
            Layer.Name = FullFile
            ' Polygons get fill style 1 and an outline in the given colour, and other shapes get
            ' that colour on the symbol itself at size 1. Visibility is not set here, unlike in
            ' ConectaShapefile.
            If Layer.ShapeType = ShapeTypeConstants.RgSHAPEPOLYGON Then
                Layer.Symbol.Style = 1
                Layer.Symbol.Size = 1
                Layer.Symbol.Outline = True
                Layer.Symbol.OutlineColor = &HFF00
            Else
                Layer.Symbol.Color = &HFF00
                Layer.Symbol.Size = 1

            End If
            Return Layer
        Else
            MessageBox.Show(ConnectErrorMsg(D.ConnectError), "Connection error", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If
L1:
    End Function

    ''' <summary>
    ''' Conecta un archivo de imagen
    ''' </summary>
    ''' <param name="imageFile">Ruta completa y nombre del fichero de imagen</param>
    ''' <param name="modoSilencioso">True: no salta ningún mensaje</param>
    ''' <returns>Objeto ImageLayer (capa). Nothing en caso de error</returns>
    Public Function ConectaImageFile(ByVal imageFile As String, Optional ByVal modoSilencioso As Boolean = False) As ImageLayer
        ' The image is checked by assigning File and then reading Valid. On failure the result is
        ' Nothing, and layerStrError is stored in g_UltimoError whether or not a message is shown.
        ' An exception likewise stores its message there.
        Try
            Dim ImageLay As New ImageLayer
            ImageLay.File = imageFile

            If ImageLay.Valid Then
                ImageLay.Name = FileName(imageFile)
                ' The result is set before the projection step, but an exception in that step,
                ' such as a Huso text that CInt cannot convert, reaches the Catch and resets the
                ' result to Nothing.
                ConectaImageFile = ImageLay

                ' A non-empty Huso is passed as an integer projection code to
                ' DameObjetoProyeccion, with messages on.
                If ImageLay.Huso <> "" Then
                    Dim huso As Integer = CInt(ImageLay.Huso)
                    ImageLay.Proyeccion = ProjLib.DameObjetoProyeccion(huso, True)
                End If
            Else
                If Not modoSilencioso Then
                    Dim mensaje = "El fichero " & imageFile & " no se carga." & vbCrLf & _
                        "Motivo: " & ImageLay.layerStrError

                    MessageBox.Show(mensaje, "Aviso", MessageBoxButtons.OK, _
                                   MessageBoxIcon.Warning)
                End If
                ConectaImageFile = Nothing
                g_UltimoError = ImageLay.layerStrError
            End If
        Catch ex As Exception
            ConectaImageFile = Nothing
            g_UltimoError = ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Obtiene las capas para crear un gds
    ''' </summary>
    ''' <param name="pathDXF">Lugar donde se encuentra el archivo DXF</param>
    ''' <param name="layerArea">Capa de área que se devuelve</param>
    ''' <param name="layerLineas">Capa de Lineas que se devuelve</param>
    ''' <param name="layerTextos">Capa de textos que se devuelve</param>
    ''' <param name="layerPuntos">Capas de puntos que se devuelve</param>
    ''' <param name="mostrarMensajes">Sí se quieren enviar mensajes cuando ocurre algún error</param>
    Public Function conectaLayersDXF(ByVal pathDXF As String, _
                           ByRef layerArea As MapLayer, _
                           ByRef layerLineas As MapLayer, _
                           ByRef layerTextos As MapLayer, _
                           ByRef layerPuntos As MapLayer, _
                           Optional ByVal mostrarMensajes As Boolean = True) As Boolean

        ' Opens the four CAD views of the file with ConectaCAD, then fills them with the tables
        ' and the shared extent from conectaFicheroDXF. The result is True only when every step
        ' succeeds. On False, every ByRef layer is Nothing, so the caller never gets a partial
        ' set.
        Try
            layerArea = New MapLayer
            layerLineas = New MapLayer
            layerTextos = New MapLayer
            layerPuntos = New MapLayer

            ' If any of these calls returns Nothing, its setDatos call below raises an exception,
            ' which the Catch turns into False with all four layers cleared.
            layerArea = ConectaCAD(pathDXF, TiposCAD.CADArea, False)
            layerLineas = ConectaCAD(pathDXF, TiposCAD.CADLine, False)
            layerTextos = ConectaCAD(pathDXF, TiposCAD.CADText, False)
            layerPuntos = ConectaCAD(pathDXF, TiposCAD.CADPoint, False)

            Dim dtArea As DataTable
            Dim dtLinea As DataTable
            Dim dtTexto As DataTable
            Dim dtPuntos As DataTable
            Dim extensionFichero As CatObjects.Rectangle

            ' The four tables and the extent start unassigned and are handed to conectaFicheroDXF
            ' to fill. mostrarMensajes reaches only this call, while ConectaCAD above shows its
            ' own messages regardless.
            If Not conectaFicheroDXF(pathDXF, dtArea, dtLinea, dtTexto, dtPuntos, extensionFichero, mostrarMensajes) Then
                conectaLayersDXF = False
                layerArea = Nothing
                layerLineas = Nothing
                layerTextos = Nothing
                layerPuntos = Nothing
                Exit Function
            End If


            ' All four layers receive the same extent, and the third argument is Nothing in every
            ' call.
            layerArea.setDatos(dtArea, extensionFichero, Nothing)
            layerLineas.setDatos(dtLinea, extensionFichero, Nothing)
            layerTextos.setDatos(dtTexto, extensionFichero, Nothing)
            layerPuntos.setDatos(dtPuntos, extensionFichero, Nothing)

            conectaLayersDXF = True
        Catch ex As Exception
            conectaLayersDXF = False
            layerArea = Nothing
            layerLineas = Nothing
            layerTextos = Nothing
            layerPuntos = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Obtiene las capas para crear un gds.
    ''' </summary>
    ''' <param name="streamDXF">Stream con el DXF en cuestión</param>
    ''' <param name="nombreLayer">Nombre que tomarán los layers que se devuelvan</param>
    Public Function conectaLayersDXF(ByVal streamDXF As Stream, _
                               ByRef layerArea As MapLayer, _
                               ByRef layerLineas As MapLayer, _
                               ByRef layerTextos As MapLayer, _
                               ByRef layerPuntos As MapLayer, _
                               ByVal nombreLayer As String) As Boolean

        ' Same flow as the path overload, but the geometry data comes from the stream through
        ' conectaStreamDXF. nombreLayer is handed to ConectaCAD as if it were a file path, so it
        ' supplies both the directory connected to and the layer names.
        Try
            layerArea = New MapLayer
            layerLineas = New MapLayer
            layerTextos = New MapLayer
            layerPuntos = New MapLayer

            layerArea = ConectaCAD(nombreLayer, TiposCAD.CADArea, False)
            layerLineas = ConectaCAD(nombreLayer, TiposCAD.CADLine, False)
            layerTextos = ConectaCAD(nombreLayer, TiposCAD.CADText, False)
            layerPuntos = ConectaCAD(nombreLayer, TiposCAD.CADPoint, False)

            Dim dtArea As DataTable
            Dim dtLinea As DataTable
            Dim dtTexto As DataTable
            Dim dtPuntos As DataTable
            Dim extensionFichero As CatObjects.Rectangle

            ' conectaStreamDXF takes no message flag, unlike the path overload's
            ' conectaFicheroDXF.
            If Not conectaStreamDXF(streamDXF, dtArea, dtLinea, dtTexto, dtPuntos, extensionFichero) Then
                conectaLayersDXF = False
                layerArea = Nothing
                layerLineas = Nothing
                layerTextos = Nothing
                layerPuntos = Nothing
                Exit Function
            End If

            layerArea.setDatos(dtArea, extensionFichero, Nothing)
            layerLineas.setDatos(dtLinea, extensionFichero, Nothing)
            layerTextos.setDatos(dtTexto, extensionFichero, Nothing)
            layerPuntos.setDatos(dtPuntos, extensionFichero, Nothing)

            conectaLayersDXF = True
        Catch ex As Exception
            conectaLayersDXF = False
            layerArea = Nothing
            layerLineas = Nothing
            layerTextos = Nothing
            layerPuntos = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Función que devuelve los layers para crear un GDS de un archivo KML
    ''' </summary>
    ''' <param name="pathKML">Path donde se encuentra el kml en cuestión</param>
    ''' <param name="layerArea">Capa de áreas que se devuelve</param>
    ''' <param name="layerLineas">Capa de Lineas que se devuelve</param>
    ''' <param name="layerTextos">Capa de textos que se devuelve</param>
    ''' <param name="layerPuntos">Capas de puntos que se devuelve</param>
    Public Function conectaLayersKML(ByVal pathKML As String, _
                           ByRef layerArea As MapLayer, _
                           ByRef layerLineas As MapLayer, _
                           ByRef layerTextos As MapLayer, _
                           ByRef layerPuntos As MapLayer) As Boolean

        ' Same flow as conectaLayersDXF with ConectaKML and conectaFicheroKML, which also returns
        ' a renderer. After filling, it sets renderers and one projection on the layers. Any
        ' failure, including a Nothing layer reaching setDatos, gives False with all four layers
        ' Nothing.
        Try
            layerArea = New MapLayer
            layerLineas = New MapLayer
            layerTextos = New MapLayer
            layerPuntos = New MapLayer

            layerArea = ConectaKML(pathKML, TiposKML.KMLArea)
            layerLineas = ConectaKML(pathKML, TiposKML.KMLLine)
            layerTextos = ConectaKML(pathKML, TiposKML.KMLText)
            layerPuntos = ConectaKML(pathKML, TiposKML.KMLPoint)


            Dim dtArea As DataTable
            Dim dtLinea As DataTable
            Dim dtTexto As DataTable
            Dim dtPuntos As DataTable
            Dim extensionFichero As CatObjects.Rectangle
            Dim renderer As ValueMapRenderer

            If Not conectaFicheroKML(pathKML, dtArea, dtLinea, dtTexto, dtPuntos, extensionFichero, renderer) Then
                conectaLayersKML = False
                layerArea = Nothing
                layerLineas = Nothing
                layerTextos = Nothing
                layerPuntos = Nothing
                Exit Function
            End If


            layerArea.setDatos(dtArea, extensionFichero, Nothing)
            layerLineas.setDatos(dtLinea, extensionFichero, Nothing)
            layerTextos.setDatos(dtTexto, extensionFichero, Nothing)
            layerPuntos.setDatos(dtPuntos, extensionFichero, Nothing)

            ' The single renderer from conectaFicheroKML is shared by the area, line and point
            ' layers, and the text layer gets none.
            layerArea.Renderer = renderer
            layerLineas.Renderer = renderer
            layerPuntos.Renderer = renderer
            layerTextos.Renderer = Nothing

            'Proyección de KML: geográficas WGS84
            Dim proyeccionKML As CatObjects.Proyeccion = ProjLib.DameObjetoProyeccion(-2, True)
            layerArea.Proyeccion = proyeccionKML
            layerLineas.Proyeccion = proyeccionKML
            layerTextos.Proyeccion = proyeccionKML
            layerPuntos.Proyeccion = proyeccionKML

            conectaLayersKML = True
        Catch ex As Exception
            conectaLayersKML = False
            layerArea = Nothing
            layerLineas = Nothing
            layerTextos = Nothing
            layerPuntos = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads an NMEA text log line by line. It writes one precision circle per accepted fix, plus a
    ''' final track line, into a shapefile in the temporary directory, then returns that shapefile
    ''' as a layer with a class-breaks renderer on DOP. iProye selects the output projection, and
    ''' when the log cannot be opened the output files are closed and the result is Nothing.
    ''' </summary>
    Public Function ConectaFicheroGPS(ByVal NombreFichero As String, ByVal iProye As Integer) As MapLayer
        ' The output is "GPS_" plus the log's file name in the temporary directory. NoExten below
        ' drops the extension before .shp, .shx and .dbf are appended, so two runs on the same log
        ' target the same files.
        Dim NombreDirFinal As String = GetDirTemp() & "GPS_" & FileName(NombreFichero)
        Dim Proyeccion1 As New Proyeccion
        ' Proyeccion1 is the output projection chosen by iProye, and ProyeccionGoogle uses code
        ' -2, the same one given to KML layers, for the fixes as they are read.
        Proyeccion1.PreDefinidas(iProye, True)
        Dim ProyeccionGoogle As New Proyeccion
        ProyeccionGoogle.PreDefinidas(-2, True)
        Dim FichShapes As New ficheroShapes
        Dim FichDBase As New FicheroDBASE
        ' NewFields is FichDBase's own field collection, so setting a field's Value below fills
        ' the record that WriteRecord writes.
        Dim NewFields As CatObjects.Collection = FichDBase.Fields
        Dim NewField As New dBASEField
        ' Seven numeric fields form each record: hour, minute, seconds with two decimals,
        ' satellite count, DOP, course and speed. NSATELI sets no decimals.
        NewField.FieldName = "HORAS"
        NewField.FieldType = "N"
        NewField.Fieldlen = 2
        NewField.FieldDec = 0
        NewFields.Add(NewField, NewField.FieldName, "")
        NewField = New dBASEField
        NewField.FieldName = "MINUTOS"
        NewField.FieldType = "N"
        NewField.Fieldlen = 2
        NewField.FieldDec = 0
        NewFields.Add(NewField, NewField.FieldName, "")
        NewField = New dBASEField
        NewField.FieldName = "SEGUNDOS"
        NewField.FieldType = "N"
        NewField.Fieldlen = 6
        NewField.FieldDec = 2
        NewFields.Add(NewField, NewField.FieldName, "")
        NewField = New dBASEField
        NewField.FieldName = "NSATELI"
        NewField.FieldType = "N"
        NewField.Fieldlen = 2
        NewFields.Add(NewField, NewField.FieldName, "")
        NewField = New dBASEField
        NewField.FieldName = "DOP"
        NewField.FieldType = "N"
        NewField.Fieldlen = 6
        NewField.FieldDec = 2
        NewFields.Add(NewField, NewField.FieldName, "")
        NewField = New dBASEField
        NewField.FieldName = "RUMBO"
        NewField.FieldType = "N"
        NewField.Fieldlen = 6
        NewField.FieldDec = 2
        NewFields.Add(NewField, NewField.FieldName, "")
        NewField = New dBASEField
        NewField.FieldName = "NUDOS"
        NewField.FieldType = "N"
        NewField.Fieldlen = 6
        NewField.FieldDec = 2
        NewFields.Add(NewField, NewField.FieldName, "")
        ' Collects every accepted projected point for the final track line.
        Dim procPuntosLinea As New Points

        NombreDirFinal = NoExten(NombreDirFinal)
        FichShapes.NombreFicheroShapes = NombreDirFinal & ".shp"
        FichShapes.NombreFicheroIndex = NombreDirFinal & ".shx"
        FichDBase.NombreFichero = NombreDirFinal & ".dbf"

        ' Both output files are opened before the log, and both are closed on every path that
        ' follows.
        FichShapes.AbrirFicheroEscritura()
        FichDBase.AbrirFicheroEscritura()
        ' These hold the values of the most recent GSA frame and persist across lines until the
        ' next GSA frame replaces them.
        Dim Sats As Integer = 0
        Dim pdop As Double = 0
        Dim dop As Double = 0
        Dim vdop As Double = 0

        Dim f As StreamReader = Nothing
        ' An error opening the log jumps to salida2, which closes the outputs and returns Nothing.
        ' Once the log is open, errors while reading jump to salida instead, so the points read so
        ' far are still written.
        On Error GoTo salida2
        f = New StreamReader(NombreFichero)
        On Error GoTo salida
        While f.EndOfStream = False
            Dim FrameTrans As String = f.ReadLine
            If Trim(FrameTrans) <> "" Then
                Dim CabTrama As String
                Dim TiempoTrama As Double
                Dim latNS, estado As String
                Dim LatTrans, LonTrans As Double
                Dim longEW As String
                Dim Rumbo1, Velo1 As Double
                Dim Aux, FechaTrans, Aux4Trans, Aux5Trans As String
                ' A line whose checksum fails is skipped by blanking CabTrama, so no point is
                ' written for it.
                If IsValid(FrameTrans) Then
                    ' Each GetFirstWord call with True yields the next comma-separated field, so
                    ' the reads below must stay in sentence order.
                    CabTrama = GetFirstWord(FrameTrans, ",", True)
                    If CabTrama = "$GPRMC" Then
                        ' RMC fields in order: time, status, latitude, N/S, longitude, E/W, speed,
                        ' course, date, then two more fields.
                        TiempoTrama = Val(GetFirstWord(FrameTrans, ",", True))
                        estado = GetFirstWord(FrameTrans, ",", True)   'Aviso
                        LatTrans = Val(GetFirstWord(FrameTrans, ",", True))
                        latNS = GetFirstWord(FrameTrans, ",", True) 'Hemisferio
                        LonTrans = Val(GetFirstWord(FrameTrans, ",", True))
                        longEW = GetFirstWord(FrameTrans, ",", True) 'Orientacion
                        Dim Aux2Trans As String = GetFirstWord(FrameTrans, ",", True) 'Velocidad
                        ' Empty speed or course fields become 0 instead of reaching CDbl.
                        If Aux2Trans = "" Then
                            Velo1 = 0
                        Else
                            Velo1 = CDbl(Aux2Trans)
                        End If
                        Dim Aux3Trans As String = GetFirstWord(FrameTrans, ",", True) 'Rumbo
                        If Aux3Trans = "" Then
                            Rumbo1 = 0
                        Else
                            Rumbo1 = CDbl(Aux3Trans)
                        End If

                        FechaTrans = GetFirstWord(FrameTrans, ",", True) 'fecha
                        Aux4Trans = GetFirstWord(FrameTrans, ",", True)
                        Aux5Trans = GetFirstWord(FrameTrans, ",", True)

                    ElseIf CabTrama = "$GPGSA" Then
                        ' In a GSA frame this overwrites estado with the fix mode. The write test
                        ' below also requires an RMC header, so only the RMC status decides.
                        estado = GetFirstWord(FrameTrans, ",", True)  'Modo fijo
                        Aux = GetFirstWord(FrameTrans, ",", True) ' Modo tracking
                        ' Example: satellite IDs 05, 12 and 24 followed by nine empty fields give
                        ' Sats = 3.
                        Sats = 0
                        ' Counts the non-empty fields among the twelve satellite IDs of the GSA sentence.
                        For XT As Integer = 1 To 12
                            Aux = GetFirstWord(FrameTrans, ",", True)
                            If Trim(Aux) <> "" Then Sats = Sats + 1
                        Next
                        ' GSA gives PDOP, HDOP, VDOP, read into pdop, dop and vdop as in CatObjects' copy:
                        ' the filter and the ring use PDOP and the DOP field gets HDOP.
                        pdop = Val(GetFirstWord(FrameTrans, ",", True))
                        dop = Val(GetFirstWord(FrameTrans, ",", True))
                        vdop = Val(GetFirstWord(FrameTrans, ",", True))
                    End If
                Else
                    CabTrama = ""
                End If
                ' A point is written only for an RMC frame with status "A" and a PDOP below 6.
                ' PDOP comes from the most recent GSA frame and starts at 0, so RMC frames read
                ' before any GSA frame pass this test.
                If CabTrama = "$GPRMC" And estado = "A" And pdop < 6 Then
                    ' Latitude arrives as ddmm.mmmm and becomes decimal degrees in latitud. For
                    ' example, 4024.5000 gives 40 + 24.5 / 60 = 40.408333. Here latNS holds the
                    ' hemisphere letter, and "S" makes the value negative.
                    Dim latitud As Double = Math.Truncate(LatTrans / 100)
                    LatTrans = LatTrans - latitud * 100
                    latitud = latitud + LatTrans / 60
                    If latNS = "S" Then
                        latitud = -latitud
                    End If
                    ' Longitude arrives as dddmm.mmmm and ends up in decimal degrees in longitud.
                    ' For example, 00342.0000 gives 3 + 42 / 60 = 3.7. "W" makes it negative.
                    Dim longitud As Double = Math.Truncate(LonTrans / 100)
                    LonTrans = LonTrans - longitud * 100
                    longitud = longitud + LonTrans / 60
                    If longEW = "W" Then
                        longitud = -longitud
                    End If
                    Dim Punto1 As New CatObjects.Point
                    Punto1.X = longitud
                    Punto1.Y = latitud
                    ' The fix goes through ProyeccionGoogle.Geograficas and then
                    ' Proyeccion1.Cartesianas, both with ProyeccionGoogle's ellipsoid. Punto3, in
                    ' the output projection, is used for both the circle and the track.
                    Dim Punto2 As CatObjects.Point = ProyeccionGoogle.Geograficas(Punto1, ProyeccionGoogle.Elipsoide)
                    Dim Punto3 As CatObjects.Point = Proyeccion1.Cartesianas(Punto2, ProyeccionGoogle.Elipsoide)
                    Dim Poly1 As New CatObjects.Line
                    ' The precision circle has 24 vertices and a radius equal to the PDOP value,
                    ' in the units of the target projection. It is written as a line shape, not as
                    ' a polygon.
                    Poly1 = PoliAsLine(CircleAsPolygon(Punto3, pdop, 24))
                    ' Each accepted fix writes one shape and, once its fields are set, one record,
                    ' so shapes and records stay paired one to one.
                    FichShapes.WriteShape(Poly1)
                    ' Time arrives as hhmmss.ss. Example: 123519.50 gives XHoras 12 and leaves
                    ' 3519 in VHoras, then XMinutos 35, and TiempoTrama = 123519.5 - 120000 - 3500
                    ' = 19.5 seconds.
                    Dim VHoras As Double = Math.Truncate(TiempoTrama)
                    Dim XHoras As Integer = Math.Truncate(VHoras / 10000)
                    VHoras = VHoras - XHoras * 10000
                    Dim XMinutos As Integer = Math.Truncate(VHoras / 100)
                    TiempoTrama = TiempoTrama - XHoras * 10000 - XMinutos * 100
                    NewFields("HORAS").Value = XHoras
                    NewFields("MINUTOS").Value = XMinutos
                    NewFields("SEGUNDOS").Value = TiempoTrama
                    NewFields("NSATELI").Value = Sats
                    NewFields("DOP").Value = dop
                    NewFields("RUMBO").Value = Rumbo1
                    NewFields("NUDOS").Value = Velo1
                    FichDBase.WriteRecord()
                    ' The point is added with an empty key.
                    procPuntosLinea.Add(Punto3, "")
                End If

            End If
        End While
' Reached after the last line or after a reading error. The track line is written only when at
' least two fixes were accepted, and its record has every field set to 0.
salida:
        f.Close()
        ' Once the log is closed, errors jump to salida2, which closes the output files.
        On Error GoTo salida2
        If procPuntosLinea.Count > 1 Then
            Dim PolyFinal As New CatObjects.Line
            PolyFinal.Parts.Add(procPuntosLinea, "")
            FichShapes.WriteShape(PolyFinal)
            NewFields("HORAS").Value = 0
            NewFields("MINUTOS").Value = 0
            NewFields("SEGUNDOS").Value = 0
            NewFields("NSATELI").Value = 0
            NewFields("DOP").Value = 0
            NewFields("RUMBO").Value = 0
            NewFields("NUDOS").Value = 0
            FichDBase.WriteRecord()
        End If
        FichShapes.CerrarFichero()
        FichDBase.CerrarFichero()
        ' The finished shapefile is reopened with messages on, and the renderer below is attached
        ' to that layer.
        ConectaFicheroGPS = ConectaShapefile(FichShapes.NombreFicheroShapes)
        Dim Breaks As New CatObjects.ClassBreaksRenderer
        ' Two classes on DOP with a single break at 0.5; symbol 0 has size 5 and symbol 1 has size
        ' 0.
        Breaks.BreakCount = 2
        Breaks.Field = "DOP"
        Breaks.SymbolType = SymbolTypeConstants.VARIABLESYM
        Breaks.Symbol(0).Color = &H2000080
        Breaks.Symbol(0).Size = 5
        Breaks.Break(0) = 0.5
        Breaks.Symbol(1).Color = &H808080
        Breaks.Symbol(1).Size = 0
        ConectaFicheroGPS.Renderer = Breaks
        Exit Function
salida2:
        ' The log is closed only if it was opened. The result is not assigned here, so a failure
        ' before ConectaShapefile returns Nothing.
        If f IsNot Nothing Then f.Close()
        FichShapes.CerrarFichero()
        FichDBase.CerrarFichero()

    End Function


    Public Function IsValid(ByVal sentence As String) As Boolean
        ' Compares the text after the first "*" with GetChecksum padded to two digits. Example:
        ' for "$AB*03", "A" (0x41) xor "B" (0x42) is 3, Hex gives "3" and padding gives "03",
        ' which matches. With no "*", InStr gives 0 and the whole sentence is compared. Hex yields
        ' upper-case digits, so checksum letters must be upper case to match.
        IsValid = Right(sentence, Len(sentence) - InStr(1, sentence, "*", CompareMethod.Binary)) = GetChecksum(sentence).PadLeft(2, "0"c)
    End Function
    Public Function GetChecksum(ByVal sentence As String) As String
        ' XORs the character codes of every character before the first "*", skipping each "$", and
        ' returns the result in hexadecimal without padding. The first-time branch gives the same
        ' value as an XOR with 0.
        Dim ChkSum As Byte, MyAsc As String, i As Integer
        For i = 1 To Len(sentence)
            MyAsc = Mid(sentence, i, 1)
            If MyAsc = "$" Then
                'ignore
            ElseIf MyAsc = "*" Then    'asterisk is last char
                ' Characters after "*", the transmitted checksum included, are left out of the
                ' sum.
                Exit For
            Else

                If ChkSum = 0 Then 'first time
                    ChkSum = Asc(MyAsc)
                Else
                    ChkSum = ChkSum Xor Asc(MyAsc)
                End If
            End If
        Next
        GetChecksum = Hex(ChkSum)
    End Function
End Module
