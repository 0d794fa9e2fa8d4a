Option Strict Off
Option Explicit On

Imports CatObjects
Imports System.Xml
Imports System.IO
Imports System.Windows.Forms

Module modKML
    ''' <summary>
    ''' Reads a KML file into the four entity tables and builds a layer renderer from its styles. It
    ''' works in two passes: MiraNodos first walks the XML into three string tables (features, style
    ''' maps, styles), and then this function turns those rows into shapes, table rows, symbols and
    ''' a running bounding box. It returns True when the whole pass finishes. On any exception it
    ''' shows a message box and returns False, and rows already added to the output tables stay
    ''' there.
    ''' </summary>
    Private Function LeeFicheroKML(ByVal FicheroKML As String,
                                   ByRef Motivo As String,
                                   ByRef mvarKMLArea As DataTable,
                                   ByRef mvarKMLLine As DataTable,
                                   ByRef mvarKMLText As DataTable,
                                   ByRef mvarKMLPoint As DataTable,
                                   ByRef extension As CatObjects.Rectangle,
                                   ByRef ValueMap As CatObjects.ValueMapRenderer,
                                   Optional ByVal Tolerancia As Double = 0.05) As Boolean
        Try
#Region "Variables"
            Dim XmlDocument As System.Xml.XmlDocument
            Dim DTtable As System.Data.DataTable
            Dim dtColumn1 As System.Data.DataColumn
            Dim DTStyleMap As System.Data.DataTable
            Dim DTStyle As System.Data.DataTable
            Dim FotoFicheroActual As String
            Dim NumEntidad As Long
            Dim dPtos As CatObjects.Points
            Dim pto As CatObjects.Point
            Dim dtFila As System.Data.DataRow
            Dim lin As CatObjects.Line
            Dim Area As CatObjects.Polygon
            Dim ImageLayer As CatObjects.ImageLayer
            Dim Rotacion As Double
            Dim Anchura As Double
            Dim Altura As Double
            Dim WorldFile As Double()
            Dim ProjFoto As CatObjects.Proyeccion
            Dim indice As Integer
            Dim DimensionElemento As Double
#End Region

            '
            XmlDocument = New XmlDocument()
            ' With no resolver, external DTDs or entities referenced by the file are not fetched
            ' while it loads.
            XmlDocument.XmlResolver = Nothing
            XmlDocument.Load(FicheroKML)
            '

#Region "Creación de las tablas en las que se van a guardar los datos leidos del archivo"
            '
            '   Tabla en la que se guardaran los datos leidos del archivo
            DTtable = New System.Data.DataTable()
            ' Staging table filled by CargaGroundOverlay and CargaPlacemark, with one row per
            ' GroundOverlay or Placemark. Every column is a string and the numbers are parsed
            ' later with Val. TipoShape ("Imagen", "Polygon", "LineString", "Point" or empty)
            ' picks the branch in the entity loop below.
            dtColumn1 = New System.Data.DataColumn("Nombre", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("RutaFoto", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("LimiteEscala", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("Norte", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("Sur", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("Este", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("Oeste", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("Rotation", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("Descripcion", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("TipoShape", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("Coordenadas", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("CoordenadasOut", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("Estilo", Type.GetType("System.String"))
            DTtable.Columns.Add(dtColumn1)
            '------------------------------------------------------------------------------
            '   Tabla en la que se guardara la informacion asociada a las etiquetas de
            '   tipo Style que son las que almacenan los colores de las distintas capas, tipos
            '   de línea, etc.
            '
            DTStyleMap = New System.Data.DataTable()
            ' One row per Pair child of a StyleMap, so a StyleMap with two pairs gives two rows
            ' sharing the same Id. StyleUrl is stored without the leading '#' so it can be matched
            ' directly against DTStyle.Id.
            dtColumn1 = New System.Data.DataColumn("Id", Type.GetType("System.String"))
            DTStyleMap.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("Key", Type.GetType("System.String")) '"none" o "normal" tipo punto de cara
            DTStyleMap.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("StyleUrl", Type.GetType("System.String"))
            DTStyleMap.Columns.Add(dtColumn1)
            '
            DTStyle = New System.Data.DataTable()
            ' One row per Style element, keyed by its first attribute. The colour columns hold raw
            ' KML colour text, which is converted later by DameColorKML.
            dtColumn1 = New System.Data.DataColumn("Id", Type.GetType("System.String"))
            DTStyle.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("IconStyleColor", Type.GetType("System.String"))
            DTStyle.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("IconStylescale", Type.GetType("System.String"))
            DTStyle.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("IconStyleIconhref", Type.GetType("System.String"))
            DTStyle.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("IconStylehotSpot", Type.GetType("System.String"))
            DTStyle.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("LineStylecolor", Type.GetType("System.String"))
            DTStyle.Columns.Add(dtColumn1)
            dtColumn1 = New System.Data.DataColumn("PolyStylecolor", Type.GetType("System.String"))
            DTStyle.Columns.Add(dtColumn1)
#End Region
            '------------------------------------------------------------------------------
            MiraNodos(XmlDocument.ChildNodes, DTtable, DTStyleMap, DTStyle)
            '------------------------------------------------------------------------------
            extension = New CatObjects.Rectangle
            ' Sentinel values that any real coordinate beats, so the first shape sets every edge.
            ' If the file has no usable shapes, the rectangle stays inverted, with Left greater
            ' than Right and Bottom greater than Top.
            With extension
                .Left = 99999999999999
                .Right = -99999999999999
                .Bottom = 99999999999999
                .Top = -99999999999999
            End With
            ' Running entity number written to NINTERNO. It starts at 1 and goes up by one for
            ' every row written to any output table.
            NumEntidad = 1

            '   Generamos las Capas
            ValueMap = New CatObjects.ValueMapRenderer
            ' The renderer classifies on the "Layer" field, and each entity row's LAYER column is
            ' filled with a Style id further down. That shared id is what ties an entity to the
            ' symbol built here.
            ValueMap.Field = "Layer"
            ValueMap.ValueCount = DTStyle.Rows.Count
            ' Builds one renderer value per Style row, in DTStyle order. Each style's symbol gets
            ' a fixed font, size 3 and an outline before the colour checks.
            For ind = 0 To DTStyle.Rows.Count - 1
                ValueMap.Value(ind) = DTStyle.Rows(ind)("id")
                Dim symbol As CatObjects.Symbol = ValueMap.Symbol(ind)
                Dim myFont As System.Drawing.Font = New System.Drawing.Font("Arial", 5)
                symbol.Font = myFont
                symbol.Style = 0 'Fuente Normal
                symbol.Outline = True
                symbol.Size = 3
                ' The three colour checks run in order, and each one that applies overwrites the
                ' colour and SymbolType set by the one before. A style with IconStyle, LineStyle
                ' and PolyStyle colours therefore ends as a fill symbol, with the line colour as
                ' its outline.
                If DBNull.Value.Equals(DTStyle.Rows(ind)("IconStyleColor")) = False Then
                    symbol.Color = DameColorKML(DTStyle.Rows(ind)("IconStyleColor"))
                    symbol.SymbolType = CatObjects.SymbolTypeConstants.moPointSymbol
                End If
                If DBNull.Value.Equals(DTStyle.Rows(ind)("IconStyleIconhref")) = False Then
                    Dim wclR As System.Net.WebClient = New System.Net.WebClient()
                    Dim Ruta = DTStyle.Rows(ind)("IconStyleIconhref")
                    Dim obtenerImagen As Byte()
                    Dim imagenIcono As Bitmap
                    Try
                        ' Downloads the icon image named by the style's href. Any failure, whether
                        ' the download or decoding the bytes as a bitmap, leaves the symbol's
                        ' custom image as Nothing instead of aborting the load.
                        obtenerImagen = DownloadDataBytes(Ruta, "GET")
                        Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream(obtenerImagen)
                        imagenIcono = New Bitmap(ms)
                    Catch ex As Exception
                        imagenIcono = Nothing
                    End Try

                    symbol.Custom = imagenIcono
                End If

                If DBNull.Value.Equals(DTStyle.Rows(ind)("linestylecolor")) = False Then
                    symbol.Color = DameColorKML(DTStyle.Rows(ind)("linestylecolor"))
                    symbol.SymbolType = CatObjects.SymbolTypeConstants.moLineSymbol
                End If

                ' For polygons, the LineStyle colour becomes the outline and the PolyStyle colour
                ' becomes the fill.
                If DBNull.Value.Equals(DTStyle.Rows(ind)("PolyStylecolor")) = False Then
                    If DBNull.Value.Equals(DTStyle.Rows(ind)("linestylecolor")) = False Then symbol.OutlineColor = DameColorKML(DTStyle.Rows(ind)("linestylecolor"))
                    symbol.Color = DameColorKML(DTStyle.Rows(ind)("PolyStylecolor"))
                    symbol.SymbolType = CatObjects.SymbolTypeConstants.moFillSymbol
                End If
            Next


            '   GENERAMOS LAS ENTIDADES
            If DTtable.Rows.Count > 0 Then
                ' Each staged row becomes at most one shape. Rows whose coordinates fail to parse
                ' are skipped with Continue For, so NumEntidad numbers only the rows actually
                ' written.
                For Each dr As DataRow In DTtable.Rows
                    ' Placemark styleUrl text, for example "#myStyle". GroundOverlay rows never
                    ' set Estilo, so the lookup is skipped for them.
                    FotoFicheroActual = nvl(dr("estilo"), "")
                    If FotoFicheroActual <> "" Then
                        '   Devolvemos el icono asociado a la capa punto
                        DTStyleMap.DefaultView.Sort = "id"
                        indice = DTStyleMap.DefaultView.Find(FotoFicheroActual.Replace("#", ""))
                        If indice > -1 Then
                            DTStyle.DefaultView.Sort = "id"
                            ' A StyleMap hit is resolved one step further to the Style it points
                            ' to. For example "#sm1" matches StyleMap row sm1, whose StyleUrl is
                            ' "s1", and that is then looked up in DTStyle.
                            indice = DTStyle.DefaultView.Find(DTStyleMap.DefaultView(indice)("StyleUrl"))
                        Else
                            DTStyle.DefaultView.Sort = "id"
                            ' With no StyleMap of that id, the styleUrl is treated as a direct
                            ' Style id.
                            indice = DTStyle.DefaultView.Find(FotoFicheroActual.Replace("#", ""))
                        End If
                        '
                        If indice > -1 Then
                            ' When the lookup succeeds, LAYER gets the bare Style id, which
                            ' matches a renderer value. When it fails, the raw styleUrl text,
                            ' including any '#', is kept as the layer name.
                            FotoFicheroActual = DTStyle.DefaultView(indice)("id")
                        End If
                    End If
                    '
                    '
                    If dr("TipoShape") = "Imagen" Then
                        Dim ruta = dr("RutaFoto")
                        ' GroundOverlay branch: opens the overlay image named by the href text
                        ' and, if it opens, georeferences it from its LatLonBox.
                        ImageLayer = Conexiones.ConectaImageFile(ruta, False)
                        If Not ImageLayer Is Nothing Then
                            ImageLayer.Tag = "IMAGEN"
                            ImageLayer.Transparent = True
                            ImageLayer.TransparentColor = General.RGB(255, 255, 255)
                            ' KML rotation is in degrees and is negated and turned into radians,
                            ' so 30 becomes -0.5236. A missing rotation was stored as "", which
                            ' Val reads as 0.
                            Rotacion = Val(dr("Rotation"))
                            Rotacion = (-Rotacion * Math.PI / 180)
                            ' Ground size of one pixel, from the box span divided by the image
                            ' size in pixels. With west -4, east -3 and a width of 1000 px,
                            ' Anchura is 0.001. Altura is south minus north, so it comes out
                            ' negative and y decreases down the rows.
                            Anchura = Val(dr("Este")) - Val(dr("Oeste"))
                            Anchura = Anchura / ImageLayer.Width
                            Altura = Val(dr("Sur")) - Val(dr("Norte"))
                            Altura = Altura / ImageLayer.Height
                            ' ReDim(6) gives seven slots and only 0 to 5 are filled, in this
                            ' order: origin X (west), pixel width, 0, origin Y (north), 0, pixel
                            ' height. The zeros mean no skew terms, since rotation is passed
                            ' separately.
                            ReDim WorldFile(6)
                            WorldFile(0) = Val(dr("Oeste"))
                            WorldFile(1) = Anchura
                            WorldFile(2) = 0
                            WorldFile(3) = Val(dr("Norte"))
                            WorldFile(4) = 0
                            WorldFile(5) = Altura
                            ImageLayer.SetParametrosProyeccion(4326, Rotacion, WorldFile)
                            ProjFoto = ProjLib.DameObjetoProyeccion(-2, True) 'EPSG de ETRS89
                            ImageLayer.Proyeccion = ProjFoto
                        End If
                    ElseIf dr("TipoShape") = "Polygon" Then
                        '   AREA
                        '----------------------------------------------------------------
                        Area = New CatObjects.Polygon
                        ' The Coordenadas column holds innerBoundaryIs text and is read in reverse
                        ' point order. CoordenadasOut holds outerBoundaryIs text and is read in
                        ' file order. Each present column adds one part to the polygon.
                        If Not DBNull.Value.Equals(dr("Coordenadas")) Then
                            dPtos = coordinates_as_part(dr("Coordenadas"), True)
                            ' A parse failure in either boundary drops the whole placemark, even
                            ' if the other boundary parsed.
                            If dPtos Is Nothing Then Continue For
                            Area.Parts.Add(dPtos, "")
                        End If
                        If Not DBNull.Value.Equals(dr("CoordenadasOut")) Then
                            dPtos = coordinates_as_part(dr("CoordenadasOut"), False)
                            If dPtos Is Nothing Then Continue For
                            Area.Parts.Add(dPtos, "")
                        End If
                        ' Adds an empty row and fills the last row. This relies on Rows.Add
                        ' putting the new row at the end.
                        mvarKMLArea.Rows.Add()
                        With mvarKMLArea.Rows(mvarKMLArea.Rows.Count - 1)
                            .Item("LINETYPE") = ""
                            .Item("LINEWIDTH") = 0
                            .Item("ENTITY") = "Polyline"
                            .Item("ELEVATION") = 0
                            .Item("HEIGHTTEXT") = 0
                            .Item("LAYER") = FotoFicheroActual
                            .Item("HANDLE") = ""
                            .Item("STYLE") = ""
                            .Item("COLOR") = 0
                            .Item("THICKNESS") = 0
                            ' The label text combines the name and description, for example "Plot
                            ' 3(north field)".
                            .Item("TEXT") = dr("Nombre") & "(" & dr("Descripcion") & ")"
                            .Item("SHAPE") = Area
                            .Item("NINTERNO") = NumEntidad
                        End With
                        ' Widens the overall extent by the polygon's own extent, one edge at a
                        ' time.
                        If Area.Extent.Left < extension.Left Then extension.Left = Area.Extent.Left
                        If Area.Extent.Right > extension.Right Then extension.Right = Area.Extent.Right
                        If Area.Extent.Bottom < extension.Bottom Then extension.Bottom = Area.Extent.Bottom
                        If Area.Extent.Top > extension.Top Then extension.Top = Area.Extent.Top
                        NumEntidad = NumEntidad + 1

                    ElseIf dr("TipoShape") = "LineString" Then
                        '   LINEA
                        '--------------------------------------------------------
                        lin = New CatObjects.Line
                        ' A LineString becomes a single-part line in file order.
                        dPtos = coordinates_as_part(dr("Coordenadas"), False)
                        If dPtos Is Nothing Then Continue For
                        lin.Parts.Add(dPtos, "")

                        mvarKMLLine.Rows.Add()
                        With mvarKMLLine.Rows(mvarKMLLine.Rows.Count - 1)
                            .Item("LINETYPE") = ""
                            .Item("LINEWIDTH") = 0
                            .Item("ENTITY") = "Line"
                            .Item("ELEVATION") = 0
                            .Item("HEIGHTTEXT") = 0
                            .Item("LAYER") = FotoFicheroActual
                            .Item("HANDLE") = ""
                            .Item("STYLE") = ""
                            .Item("COLOR") = 0
                            .Item("THICKNESS") = 0
                            .Item("TEXT") = dr("Nombre") & "(" & dr("Descripcion") & ")"
                            .Item("SHAPE") = lin
                            .Item("NINTERNO") = NumEntidad
                            ' Only the line table has a PLANTA column, as built by CreaEstructura.
                            ' Setting it on the other tables would throw.
                            .Item("PLANTA") = ""
                        End With
                        If lin.Extent.Left < extension.Left Then extension.Left = lin.Extent.Left
                        If lin.Extent.Right > extension.Right Then extension.Right = lin.Extent.Right
                        If lin.Extent.Bottom < extension.Bottom Then extension.Bottom = lin.Extent.Bottom
                        If lin.Extent.Top > extension.Top Then extension.Top = lin.Extent.Top
                        NumEntidad = NumEntidad + 1
                    ElseIf dr("TipoShape") = "Point" Then
                        '   PUNTO
                        '-----------------------------------------------------------------
                        pto = New CatObjects.Point
                        ' Only the first parsed coordinate is used for a point. Any further
                        ' coordinates in the list are ignored.
                        dPtos = coordinates_as_part(dr("Coordenadas"), False)
                        If dPtos Is Nothing Then Continue For
                        pto.X = dPtos.Item(0).X
                        pto.Y = dPtos.Item(0).Y

                        mvarKMLPoint.Rows.Add()
                        With mvarKMLPoint.Rows(mvarKMLPoint.Rows.Count - 1)
                            .Item("LINETYPE") = ""
                            .Item("LINEWIDTH") = 0
                            .Item("ENTITY") = "POINT"
                            .Item("ELEVATION") = 0
                            .Item("HEIGHTTEXT") = 0
                            .Item("LAYER") = FotoFicheroActual
                            .Item("HANDLE") = ""
                            .Item("STYLE") = ""
                            .Item("COLOR") = 0
                            .Item("THICKNESS") = 0
                            .Item("TEXT") = dr("Nombre") & "(" & dr("Descripcion") & ")"
                            .Item("SHAPE") = pto
                            .Item("NINTERNO") = NumEntidad
                        End With
                        ' Each edge a point pushes out gets a 0.001 margin, so an extent made of a
                        ' single point still has width and height of 0.002.
                        If pto.X < extension.Left Then extension.Left = pto.X - 0.001
                        If pto.X > extension.Right Then extension.Right = pto.X + 0.001
                        If pto.Y < extension.Bottom Then extension.Bottom = pto.Y - 0.001
                        If pto.Y > extension.Top Then extension.Top = pto.Y + 0.001
                        NumEntidad = NumEntidad + 1
                        lin = New CatObjects.Line

                        ' Each point also produces a text entity, labelled with the name only, at
                        ' the same location and on the same layer. The text gets the next entity
                        ' number, so a point and its label differ by 1 in NINTERNO.
                        mvarKMLText.Rows.Add()
                        With mvarKMLText.Rows(mvarKMLPoint.Rows.Count - 1)
                            .Item("LINETYPE") = ""
                            .Item("LINEWIDTH") = 0
                            .Item("ENTITY") = "TEXT"
                            .Item("ELEVATION") = 0
                            .Item("HEIGHTTEXT") = 0
                            .Item("LAYER") = FotoFicheroActual
                            .Item("HANDLE") = ""
                            .Item("STYLE") = ""
                            .Item("COLOR") = 0
                            .Item("THICKNESS") = 0
                            .Item("TEXT") = dr("Nombre")
                            .Item("SHAPE") = pto
                            .Item("NINTERNO") = NumEntidad
                        End With

                        NumEntidad = NumEntidad + 1
                    ElseIf dr("TipoShape") = "Textos" Then
                    End If
                Next

            End If


            ' Reached only when every row has been processed without an exception.
            LeeFicheroKML = True
        Catch ex As Exception

            ' The error is reported here rather than passed to the caller, and the caller sees
            ' only False.
            MessageBox.Show("Error en la función LeeFicheroKML: " & Environment.NewLine & ex.Message, "",
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            LeeFicheroKML = False
        End Try
    End Function
    ''' <summary>
    ''' Dado un color KML, devuelve el RGB equivalente o 0 si se produce algún error
    ''' </summary>
    Private Function DameColorKML(ByVal ColorKML As String) As Integer

        Try
            ' KML colours are hex in alpha, blue, green, red order, so red is the last two
            ' characters, green the two before and blue the two before those. For "ff0000ff", red
            ' is "ff", green "00" and blue "00", giving RGB(255, 0, 0). Alpha is ignored.
            Dim hexred = ColorKML.Substring(ColorKML.Length - 2, 2)
            Dim hexgreen = ColorKML.Substring(ColorKML.Length - 4, 2)
            Dim hexblue = ColorKML.Substring(ColorKML.Length - 6, 2)
            DameColorKML = General.RGB(CInt("&h" & hexred), CInt("&h" & hexgreen), CInt("&h" & hexblue))

        Catch ex As Exception
            ' A string shorter than six characters, or one that is not hex, makes Substring or
            ' CInt throw. The error is shown and the result is 0.
            ShowError("DameColorKML", ex, True)
            Return 0
        End Try

    End Function

    Public Function conectaFicheroKML(ByVal pathKML As String,
                                      ByRef dtArea As DataTable,
                                      ByRef dtLineas As DataTable,
                                      ByRef dtTextos As DataTable,
                                      ByRef dtPuntos As DataTable,
                                      ByRef extension As CatObjects.Rectangle,
                                      ByRef ValueMap As CatObjects.ValueMapRenderer) As Boolean
        Try

            Dim Motivo = ""
            Dim fichero As String
            Dim FicheroKML As String
            FicheroKML = pathKML

            ' The four tables are recreated through ByRef, so any tables the caller passed in are
            ' replaced. The previous content is not kept.
            If CreaEstructura(dtArea, dtLineas, dtTextos, dtPuntos) = False Then
                Return False
            End If
            '------------------------------------------
            fichero = FicheroKML

            ' LeeFicheroKML fills the fresh tables and sets extension and ValueMap through ByRef.
            ' A False from it means it has already shown its own message.
            If LeeFicheroKML(fichero, Motivo, dtArea, dtLineas, dtTextos, dtPuntos, extension, ValueMap) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function CreaEstructura(ByRef mvarKMLArea As DataTable,
                                    ByRef mvarKMLLine As DataTable,
                                    ByRef mvarKMLText As DataTable,
                                    ByRef mvarKMLPoint As DataTable) As Boolean

        Try
            ' Builds empty tables with the column layout LeeFicheroKML writes to. All four share
            ' the same columns, except that only the line table has PLANTA. SHAPE is typed Object
            ' so it can hold any CatObjects geometry.
            mvarKMLLine = New DataTable
            mvarKMLArea = New DataTable
            mvarKMLText = New DataTable()
            mvarKMLPoint = New DataTable
            '   Linea
            mvarKMLLine.Columns.Add("LINETYPE", Type.GetType("System.String"))
            mvarKMLLine.Columns.Add("LINEWIDTH", Type.GetType("System.Int32"))
            mvarKMLLine.Columns.Add("ENTITY", Type.GetType("System.String"))
            mvarKMLLine.Columns.Add("ELEVATION", Type.GetType("System.Int32"))
            mvarKMLLine.Columns.Add("HEIGHTTEXT", Type.GetType("System.Int32"))
            mvarKMLLine.Columns.Add("LAYER", Type.GetType("System.String"))
            mvarKMLLine.Columns.Add("HANDLE", Type.GetType("System.String"))
            mvarKMLLine.Columns.Add("STYLE", Type.GetType("System.String"))
            mvarKMLLine.Columns.Add("COLOR", Type.GetType("System.Int32"))
            mvarKMLLine.Columns.Add("THICKNESS", Type.GetType("System.Int32"))
            mvarKMLLine.Columns.Add("TEXT", Type.GetType("System.String"))
            mvarKMLLine.Columns.Add("SHAPE", Type.GetType("System.Object"))
            mvarKMLLine.Columns.Add("NINTERNO", Type.GetType("System.Int32"))
            mvarKMLLine.Columns.Add("PLANTA", Type.GetType("System.String"))
            '-----------------------------------------------------------------------
            '   Area
            mvarKMLArea.Columns.Add("LINETYPE", Type.GetType("System.String"))
            mvarKMLArea.Columns.Add("LINEWIDTH", Type.GetType("System.Int32"))
            mvarKMLArea.Columns.Add("ENTITY", Type.GetType("System.String"))
            mvarKMLArea.Columns.Add("ELEVATION", Type.GetType("System.Int32"))
            mvarKMLArea.Columns.Add("HEIGHTTEXT", Type.GetType("System.Int32"))
            mvarKMLArea.Columns.Add("LAYER", Type.GetType("System.String"))
            mvarKMLArea.Columns.Add("HANDLE", Type.GetType("System.String"))
            mvarKMLArea.Columns.Add("STYLE", Type.GetType("System.String"))
            mvarKMLArea.Columns.Add("COLOR", Type.GetType("System.Int32"))
            mvarKMLArea.Columns.Add("THICKNESS", Type.GetType("System.Int32"))
            mvarKMLArea.Columns.Add("TEXT", Type.GetType("System.String"))
            mvarKMLArea.Columns.Add("SHAPE", Type.GetType("System.Object"))
            mvarKMLArea.Columns.Add("NINTERNO", Type.GetType("System.Int32"))
            '--------------------------------------------------------------------------
            mvarKMLPoint.Columns.Add("LINETYPE", Type.GetType("System.String"))
            mvarKMLPoint.Columns.Add("LINEWIDTH", Type.GetType("System.Int32"))
            mvarKMLPoint.Columns.Add("ENTITY", Type.GetType("System.String"))
            mvarKMLPoint.Columns.Add("ELEVATION", Type.GetType("System.Int32"))
            mvarKMLPoint.Columns.Add("HEIGHTTEXT", Type.GetType("System.Int32"))
            mvarKMLPoint.Columns.Add("LAYER", Type.GetType("System.String"))
            mvarKMLPoint.Columns.Add("HANDLE", Type.GetType("System.String"))
            mvarKMLPoint.Columns.Add("STYLE", Type.GetType("System.String"))
            mvarKMLPoint.Columns.Add("COLOR", Type.GetType("System.Int32"))
            mvarKMLPoint.Columns.Add("THICKNESS", Type.GetType("System.Int32"))
            mvarKMLPoint.Columns.Add("TEXT", Type.GetType("System.String"))
            mvarKMLPoint.Columns.Add("SHAPE", Type.GetType("System.Object"))
            mvarKMLPoint.Columns.Add("NINTERNO", Type.GetType("System.Int32"))
            '----------------------------------------------------------------------
            mvarKMLText.Columns.Add("LINETYPE", Type.GetType("System.String"))
            mvarKMLText.Columns.Add("LINEWIDTH", Type.GetType("System.Int32"))
            mvarKMLText.Columns.Add("ENTITY", Type.GetType("System.String"))
            mvarKMLText.Columns.Add("ELEVATION", Type.GetType("System.Int32"))
            mvarKMLText.Columns.Add("HEIGHTTEXT", Type.GetType("System.Int32"))
            mvarKMLText.Columns.Add("LAYER", Type.GetType("System.String"))
            mvarKMLText.Columns.Add("HANDLE", Type.GetType("System.String"))
            mvarKMLText.Columns.Add("STYLE", Type.GetType("System.String"))
            mvarKMLText.Columns.Add("COLOR", Type.GetType("System.Int32"))
            mvarKMLText.Columns.Add("THICKNESS", Type.GetType("System.Int32"))
            mvarKMLText.Columns.Add("TEXT", Type.GetType("System.String"))
            mvarKMLText.Columns.Add("SHAPE", Type.GetType("System.Object"))
            mvarKMLText.Columns.Add("NINTERNO", Type.GetType("System.Int32"))

            CreaEstructura = True
        Catch ex As Exception
            ShowError("RecsetDXF.CreaEstructura. " & ex.Message & ")", Nothing, False)
            CreaEstructura = False

        End Try
    End Function

    Private Function MiraNodos(ByVal NodeList As XmlNodeList, ByRef DTtable As DataTable, ByRef DTStyleMap As DataTable, ByRef DTStyle As DataTable) As Boolean
        Dim Recorre As XmlNode
        Dim dr As DataRow

        Try
            ' Stays False if an exception stops the loop. Sibling nodes after the failing one in
            ' this list are not visited, while the caller's level carries on.
            MiraNodos = False

            For Each Recorre In NodeList
                Select Case Recorre.Name
                    ' Container elements are walked recursively, so placemarks and styles nested
                    ' in any depth of Folders are found. Any other element name is skipped without
                    ' reading its children.
                    Case "kml", "Document", "Folder"
                        MiraNodos(Recorre.ChildNodes, DTtable, DTStyleMap, DTStyle)
                    Case "GroundOverlay"
                        CargaGroundOverlay(Recorre.ChildNodes, DTtable)
                    Case "Placemark"
                        CargaPlacemark(Recorre.ChildNodes, DTtable)
                    Case "StyleMap"
                        ' The id is taken from the first attribute of the element. An element
                        ' without attributes throws and ends this level's loop.
                        CargaTablaStyleMap(Recorre.ChildNodes, Recorre.Attributes(0).InnerText, DTStyleMap)
                    Case "Style"
                        CargaTablaStyle(Recorre.ChildNodes, Recorre.Attributes(0).InnerText, DTStyle)
                End Select
            Next
            MiraNodos = True
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Devuelve en la tabla
    ''' </summary>
    Private Function CargaTablaStyleMap(ByVal NodeList As XmlNodeList, ByVal Id As String, ByRef DTStyleMap As DataTable) As Boolean
        Dim dr As DataRow
        Dim indice As Integer
        Try
            ' Each child is expected to be a Pair whose first child is the key and whose second is
            ' the styleUrl. Nodes are read by position, not by name.
            For Each Elemento As XmlNode In NodeList
                dr = DTStyleMap.NewRow()
                dr("id") = Id
                dr("key") = Elemento.ChildNodes(0).InnerText
                ' The '#' is removed so the value compares equal to a Style id stored without it.
                dr("styleUrl") = Elemento.ChildNodes(1).InnerText.Replace("#", "")
                DTStyleMap.Rows.Add(dr)
            Next
        Catch ex As Exception
            ShowError("CargaTablaStyleMap", ex, True)
        End Try
    End Function

    Private Function CargaTablaStyle(ByVal NodeList As XmlNodeList, ByVal Id As String, ByRef DTStyle As DataTable) As Boolean
        Try
            Dim dr As DataRow
            ' A single row collects every substyle of one Style. Columns left unset stay DBNull,
            ' which is what the DBNull checks in LeeFicheroKML test for.
            dr = DTStyle.NewRow()
            dr("id") = Id
            For contador = 0 To NodeList.Count - 1

                If NodeList(contador).Name = "IconStyle" Then
                    ' DataTable column lookup by name ignores case when no two columns differ only
                    ' by case, so "Iconstyleiconhref" reaches the IconStyleIconhref column.
                    For Each item As XmlElement In NodeList(contador).ChildNodes
                        Select Case item.Name
                            Case "color"
                                dr("IconStyleColor") = item.InnerText
                            Case "scale"
                                dr("IconStylescale") = item.InnerText
                            Case "Icon"
                                dr("Iconstyleiconhref") = item.InnerText
                            Case "hotSpot"
                                ' Stores the element's markup with "hotSpot " removed. For
                                ' example, <hotSpot x="20" y="2"/> becomes <x="20" y="2"/>.
                                dr("IconstylehotSpot") = item.OuterXml.Replace("hotSpot ", "")
                        End Select
                    Next
                ElseIf NodeList(contador).Name = "LineStyle" Then
                    ' Takes the first child of LineStyle or PolyStyle as its colour, by position.
                    dr("LineStyleColor") = NodeList(contador).ChildNodes(0).InnerText
                ElseIf NodeList(contador).Name = "PolyStyle" Then
                    dr("PolyStyleColor") = NodeList(contador).ChildNodes(0).InnerText
                End If
            Next
            DTStyle.Rows.Add(dr)
        Catch ex As Exception
            ShowError("CargaTablaStyle", ex, True)
        End Try
    End Function

    Private Function CargaGroundOverlay(ByVal NodeList As XmlNodeList, ByRef DTtable As DataTable) As Boolean
        Dim dr As DataRow
        Try
            dr = DTtable.NewRow()
            ' Goes back up to the GroundOverlay element itself so its children can be read by
            ' name. An overlay with no child nodes makes NodeList(0) throw, and no row is added.
            Dim Overlay As XmlNode = NodeList(0).ParentNode
            Dim Caja As XmlNode = Overlay("LatLonBox")
            dr("Nombre") = Overlay("name").InnerText
            dr("RutaFoto") = Overlay("Icon")("href").InnerText
            dr("Norte") = Caja("north").InnerText
            dr("Sur") = Caja("south").InnerText
            dr("Este") = Caja("east").InnerText
            dr("Oeste") = Caja("west").InnerText
            ' Rotation is optional and stored as "", which Val later reads as 0. The other
            ' LatLonBox edges, name and Icon/href are required, because a missing one throws and
            ' no row is added.
            dr("Rotation") = If(Caja("rotation") Is Nothing, "", Caja("rotation").InnerText)
            dr("Descripcion") = ""
            dr("TipoShape") = "Imagen"
            dr("Coordenadas") = ""
            '------------------------------------
            DTtable.Rows.Add(dr)
        Catch ex As Exception
            ShowError("CargaGroundOverlay", ex, True)
        End Try
    End Function

    Private Function CargaPlacemark(ByVal NodeList As XmlNodeList, ByRef DTtable As DataTable) As Boolean
        Dim dr As DataRow

        Try
            ' One row per Placemark. Any exception leaves the row unadded, so that placemark is
            ' dropped.
            dr = DTtable.NewRow()

            Dim Nombre As String = ""
            Dim Descripcion As String = ""
            Dim EstiloForma As String = ""
            Dim XmlElement As XmlElement
            ' Name, description and styleUrl are picked out by element name. When an element
            ' repeats, the last one wins.
            For Each XmlElement In NodeList
                Select Case XmlElement.Name
                    Case "name"
                        Nombre = XmlElement.InnerText
                    Case "description"
                        Descripcion = XmlElement.InnerText
                    Case "styleUrl"
                        EstiloForma = XmlElement.InnerText
                End Select
            Next
            '------------------------------------
            dr("Nombre") = Nombre
            dr("RutaFoto") = ""
            dr("LimiteEscala") = ""
            dr("Norte") = ""
            dr("Sur") = ""
            dr("Este") = ""
            dr("Oeste") = ""
            dr("Rotation") = ""
            dr("Estilo") = ""
            dr("Descripcion") = Descripcion  'Descripcion de la entidad (se buscará por esta descripción para generar la entidad
            dr("Estilo") = EstiloForma

            '------------------------------------------
            Dim tipoForma As String = ""
            Dim IndiceForma As Integer = 0
            Dim indice As Integer
            ' Scans the direct children for a geometry element. When there are several, the last
            ' one wins. A placemark with none keeps TipoShape as "" and is ignored by the entity
            ' loop.
            For indice = 0 To NodeList.Count - 1
                Select Case NodeList(indice).Name
                    Case "Polygon", "LineString", "Point"
                        tipoForma = NodeList(indice).Name
                        IndiceForma = indice
                End Select
            Next
            Select Case tipoForma
                Case "Polygon"
                    '   En el caso del poligono puede tener hasta dos elementos de tipo coordenadas una con las del poligono
                    '   y la otra con las del posible hueco que hubiese.
                    For Each XmlElement In NodeList(IndiceForma)
                        ' Each boundary's InnerText holds the text of its coordinates. If there
                        ' are several inner boundaries, only the last one is kept.
                        If XmlElement.Name = "innerBoundaryIs" Then
                            dr("Coordenadas") = Trim(XmlElement.InnerText)
                        ElseIf XmlElement.Name = "outerBoundaryIs" Then
                            dr("CoordenadasOut") = Trim(XmlElement.InnerText)
                        End If
                    Next
                    dr("TipoShape") = tipoForma
                Case "LineString"
                    ' LineString coordinates are found by the child element name "coordinates".
                    dr("Coordenadas") = Trim(NodeList(IndiceForma)("coordinates").InnerText)
                Case "Point"
                    ' Point coordinates come from the first child of Point, with all spaces
                    ' removed, so "x, y" becomes "x,y".
                    dr("Coordenadas") = Trim(NodeList(IndiceForma).ChildNodes(0).InnerText).Replace(" ", "")
            End Select

            ' TipoShape is set for every case, including "" when no geometry was found.
            dr("TipoShape") = tipoForma
            DTtable.Rows.Add(dr)
        Catch ex As Exception
            ShowError("CargaPlacemark", ex, True)
        End Try
    End Function
    ''' <summary>
    ''' Dada una lista de coordenadas las convierte a objeto Point
    ''' </summary>
    Private Function coordinates_as_part(ByVal ListaCoordenadas As String, ByVal Reverse As Boolean) As CatObjects.Points
        Try

            Dim i As Integer
            Dim itemCoords As Integer
            Dim Ptos As CatObjects.Points
            Dim Pto As CatObjects.Point
            Dim Pto1 As CatObjects.Point
            Dim proyeccion1 As CatObjects.Proyeccion
            Dim proyeccion4 As CatObjects.Proyeccion

            Pto = New CatObjects.Point


            proyeccion1 = ProjLib.DameObjetoProyeccion(-2, True)   'ETRS89
            proyeccion4 = ProjLib.DameObjetoProyeccion(-2, True)

            ' Coordinate text that starts with a line break has all its spaces removed and its
            ' CRLFs turned into spaces, so each tuple ends up as one space-separated token.
            If ListaCoordenadas.StartsWith(Convert.ToChar(13) & Convert.ToChar(10)) Then
                ListaCoordenadas = ListaCoordenadas.Replace(" ", "")
                ListaCoordenadas = Trim(ListaCoordenadas.Replace(Convert.ToChar(13) & Convert.ToChar(10), " "))
            End If
            ' Splits into "x,y[,z]" tuples. Runs of whitespace and empty entries are dropped, so
            ' "-3.7,40.4,0  -3.6,40.5,0" gives two tokens.
            Dim coords = ListaCoordenadas.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Ptos = New CatObjects.Points
            Dim valoresCoords() As String
            Dim itemStop As Integer = coords.Length - 1
            Dim itemStart As Integer = 0
            Dim itemStep As Integer = 1
            ' Reverse walks the tokens from last to first. LeeFicheroKML uses this only for the
            ' innerBoundaryIs ring.
            If Reverse Then
                itemStart = coords.Length - 1
                itemStop = 0
                itemstep = -1
            End If
            For itemCoords = itemStart To itemStop Step itemstep
                valoresCoords = coords(itemCoords).Split(",")
                ' Val parses with '.' as the decimal separator whatever the locale, and reads text
                ' it cannot parse as 0. Altitude defaults to 0 when a tuple has only two parts.
                If valoresCoords.Length = 2 Or valoresCoords.Length = 3 Then
                    Pto.X = Val(valoresCoords(0))
                    Pto.Y = Val(valoresCoords(1))
                    If valoresCoords.Length = 3 Then
                        Pto.Z = Val(valoresCoords(2))
                    Else
                        Pto.Z = 0
                    End If
                    Pto1 = Pto
                Else
                    ' A token with one part, or more than three, aborts the whole list. The catch
                    ' below then returns Nothing, and the caller skips the placemark.
                    Throw New Exception()
                End If

                Ptos.Add(Pto1, "")

            Next
            coordinates_as_part = Ptos
        Catch ex As Exception
            ShowError("coordinates_as_part", ex, True)
            ' Nothing is the failure signal that LeeFicheroKML tests before using the points.
            Return Nothing
        End Try
    End Function

End Module
