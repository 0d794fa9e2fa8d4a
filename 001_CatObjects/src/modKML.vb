Option Strict Off
Option Explicit On

Imports System.Drawing

''' <summary>
''' Loads a KML file into four DataTables (areas, lines, texts and points), a map extent and a
''' ValueMapRenderer keyed on style ids. conectaFicheroKML first has CreaEstructura build empty
''' tables that share one column layout, then LeeFicheroKML parses the XML. MiraNodos walks the tree
''' recursively and, through the Carga helpers, fills three scratch tables: placemarks and overlays,
''' style maps, and styles. Only after the whole tree is read does each style become a renderer
''' symbol, and each collected row get a resolved style id, a shape built by coordinates_as_part,
''' and a place in the matching output table while the extent grows around it. Most helpers catch
''' their own errors, so a bad element is reported and skipped and the load goes on.
''' </summary>
Module modKML
    ''' <summary>
    ''' Returns True only when both the table build and the read succeed; every other path,
    ''' including an exception, leaves the default False. The ByRef tables, extent and renderer are
    ''' replaced with new objects, so whatever the caller passed in is discarded.
    ''' </summary>
    Function conectaFicheroKML(ByVal pathKML As String, ByRef dtArea As DataTable, ByRef dtLineas As DataTable, ByRef dtTextos As DataTable, ByRef dtPuntos As DataTable, ByRef extension As Rectangle, ByRef ValueMap As ValueMapRenderer) As Boolean

        Try
            Dim Motivo As String = ""
            Dim pathExtra As String = pathKML

            ' CreaEstructura must run first, because LeeFicheroKML writes rows into these tables
            ' by column name and never creates them itself.
            If CreaEstructura(dtArea, dtLineas, dtTextos, dtPuntos) = False Then Exit Function
            'leemos el archivo y cargamos los datos
            If LeeFicheroKML(pathExtra, Motivo, dtArea, dtLineas, dtTextos, dtPuntos, extension, ValueMap) = False Then
                Exit Function
            End If
            conectaFicheroKML = True
        Catch ex As Exception
            conectaFicheroKML = False
        End Try

    End Function
    ''' <summary>
    ''' Creates four fresh tables whose first thirteen columns are identical and in the same order,
    ''' so rows of every kind carry the same fields. Only the line table adds PLANTA, which line
    ''' rows fill with an empty string. SHAPE holds the geometry object itself, which is why its
    ''' type is Object.
    ''' </summary>
    Friend Function CreaEstructura(ByRef mvarKMLArea As DataTable, ByRef mvarKMLLine As DataTable, ByRef mvarKMLText As DataTable, ByRef mvarKMLPoint As DataTable) As Boolean

        Try

            mvarKMLLine = New DataTable()
            mvarKMLArea = New DataTable()
            mvarKMLText = New DataTable()
            mvarKMLPoint = New DataTable()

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
            ' On failure the function returns False, and conectaFicheroKML then stops before
            ' reading the file.
            ShowError("RecsetDXF.CreaEstructura. " & ex.Message & ")", Nothing, False)
            CreaEstructura = False
        End Try
    End Function
    ''' <summary>
    ''' Works in two passes: first the whole XML tree is scanned into scratch tables, then those
    ''' tables are turned into symbols and output rows. This order lets a placemark refer to a style
    ''' defined later in the file. Any exception not caught inside a helper shows a warning box and
    ''' returns False.
    ''' </summary>
    Private Function LeeFicheroKML(ByVal FicheroKML As String, ByRef Motivo As String, ByRef mvarKMLArea As DataTable, ByRef mvarKMLLine As DataTable, ByRef mvarKMLText As DataTable, ByRef mvarKMLPoint As DataTable, ByRef extension As Rectangle, ByRef ValueMap As ValueMapRenderer, Optional ByVal Tolerancia As Double = 0.05) As Boolean
        Dim xDoc As Xml.XmlDocument
        Dim DtComplete As DataTable
        Dim column As DataColumn
        Dim DTStyleMap As DataTable
        Dim DTStyle As DataTable
        Dim Layer As String
        Dim Contador As Long
        Dim puntos As Points
        Try
            xDoc = New Xml.XmlDocument()
            ' Load throws on a missing file or malformed XML; the exception reaches the outer
            ' Catch and the whole read fails.
            xDoc.Load(FicheroKML)

            ' Holds one row per placemark or ground overlay, with every value kept as text until
            ' the second pass; TipoShape selects the branch that handles the row.
            DtComplete = New DataTable()
            column = New DataColumn("Nombre", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("RutaFoto", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("LimiteEscala", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("Norte", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("Sur", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("Este", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("Oeste", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("Rotation", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("Descripcion", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("TipoShape", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("Coordenadas", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("CoordenadasOut", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)
            column = New DataColumn("Estilo", Type.GetType("System.String"))
            DtComplete.Columns.Add(column)

            ' Each StyleMap yields one row per child pair, so an Id can repeat; StyleUrl is stored
            ' with its '#' already removed.
            DTStyleMap = New DataTable()

            column = New DataColumn("Id", Type.GetType("System.String"))
            DTStyleMap.Columns.Add(column)
            column = New DataColumn("Key", Type.GetType("System.String"))
            DTStyleMap.Columns.Add(column)
            column = New DataColumn("StyleUrl", Type.GetType("System.String"))
            DTStyleMap.Columns.Add(column)

            ' Holds one row per Style element. A color column left DBNull means the style had no
            ' such sub-style, and that decides the symbol type below.
            DTStyle = New DataTable()

            column = New DataColumn("Id", Type.GetType("System.String"))
            DTStyle.Columns.Add(column)
            column = New DataColumn("IconStyleColor", Type.GetType("System.String"))
            DTStyle.Columns.Add(column)
            column = New DataColumn("IconStylescale", Type.GetType("System.String"))
            DTStyle.Columns.Add(column)
            column = New DataColumn("IconStyleIconhref", Type.GetType("System.String"))
            DTStyle.Columns.Add(column)
            column = New DataColumn("IconStylehotSpot", Type.GetType("System.String"))
            DTStyle.Columns.Add(column)
            column = New DataColumn("LineStylecolor", Type.GetType("System.String"))
            DTStyle.Columns.Add(column)
            column = New DataColumn("PolyStylecolor", Type.GetType("System.String"))
            DTStyle.Columns.Add(column)

            ' Fills the three scratch tables; nothing reaches the output tables until this
            ' returns.
            MiraNodos(xDoc.ChildNodes(), DtComplete, DTStyleMap, DTStyle)
            extension = New Rectangle()
            ' Left and Bottom start very large and Right and Top very small, so the first shape's
            ' bounds replace all four. If no shape is added, the extent stays inverted like this.
            extension.Left = 99999999999999.0#
            extension.Right = -99999999999999.0#
            extension.Bottom = 99999999999999.0#
            extension.Top = -99999999999999.0#
            'Recorrido de todos los shapes
            Contador = 1
            Dim simbol As Symbol
            Dim fuente As System.Drawing.Font
            ' Creates one renderer value per style row. Values are matched against the LAYER
            ' column of each output row, which later receives the resolved style id.
            ValueMap = New ValueMapRenderer
            ValueMap.Field = "Layer"
            ' ValueCount is set before the loop because Value(ind) and Symbol(ind) are indexed
            ' from 0 to count-1.
            ValueMap.ValueCount = DTStyle.Rows.Count
            For ind = 0 To DTStyle.Rows.Count - 1
                ValueMap.Value(ind) = DTStyle.Rows(ind)("id")
                simbol = ValueMap.Symbol(ind)
                fuente = New Drawing.Font("Arial", 5.0F)
                simbol.Font = fuente
                simbol.Style = FontStyle.Regular
                simbol.Outline = True
                simbol.Size = 3
                ' The three color checks run in a fixed order and each one overwrites Color and
                ' SymbolType. A polygon color therefore makes a fill symbol; failing that, a line
                ' color makes a line symbol; failing that, an icon color makes a point symbol. A
                ' style with none of these keeps whatever type the symbol already had.
                If Not DBNull.Value.Equals(DTStyle.Rows(ind)("iconstylecolor")) Then
                    simbol.Color = DameColorKML(DTStyle.Rows(ind)("iconstylecolor"))
                    simbol.SymbolType = SymbolTypeConstants.moPointSymbol
                End If
                ' The icon is fetched at load time. If the download or the bitmap decoding fails,
                ' Custom is set to Nothing and the symbol still gets its color and type.
                If Not DBNull.Value.Equals(DTStyle.Rows(ind)("IconStyleIconhref")) Then
                    Dim Descargar As New System.Net.WebClient
                    Dim RemotePath As String = DTStyle.Rows(ind)("IconStyleIconhref")
                    Dim imagenIcono As Bitmap
                    Dim B() As Byte
                    Dim ImageBytes As System.IO.MemoryStream
                    Try
                        B = DownloadDataBytes(RemotePath, "GET")
                        ImageBytes = New System.IO.MemoryStream(B)
                        imagenIcono = New Bitmap(ImageBytes)

                    Catch ex As Exception
                        imagenIcono = Nothing
                    End Try
                    simbol.Custom = imagenIcono
                End If
                If Not DBNull.Value.Equals(DTStyle.Rows(ind)("linestylecolor")) Then
                    simbol.Color = DameColorKML(DTStyle.Rows(ind)("linestylecolor"))
                    simbol.SymbolType = SymbolTypeConstants.moLineSymbol
                End If
                If Not DBNull.Value.Equals(DTStyle.Rows(ind)("PolyStylecolor")) Then
                    If Not DBNull.Value.Equals(DTStyle.Rows(ind)("linestylecolor")) Then
                        ' For a fill, the line color, when present, becomes the outline, while the
                        ' polygon color takes Color.
                        simbol.OutlineColor = DameColorKML(DTStyle.Rows(ind)("linestylecolor"))
                    End If
                    simbol.Color = DameColorKML(DTStyle.Rows(ind)("PolyStylecolor"))
                    simbol.SymbolType = SymbolTypeConstants.moFillSymbol
                End If

            Next


            If DtComplete.Rows.Count > 0 Then


                For Each row As DataRow In DtComplete.Rows
                    Dim Style As String

                    ' Rows from ground overlays never set Estilo, so they reach the fallback empty
                    ' string here and skip style resolution.
                    Style = modCadenas.nvl(row("estilo"), "")

                    If Not Style = "" Then

                        ' Style references look like '#id', so the '#' is stripped to match ids
                        ' stored without it. A StyleMap id is tried first; if it is found, its
                        ' StyleUrl is looked up among the styles. Otherwise the reference is
                        ' looked up directly as a style id. Example: '#m' matching a map row whose
                        ' StyleUrl is 's' resolves to the Style 's'.
                        DTStyleMap.DefaultView.Sort = "id"
                        ' Find depends on the Sort set just above. When several map rows share one
                        ' id it returns one of them, so the pair used depends on that index.
                        Dim index As Integer = DTStyleMap.DefaultView.Find(Style.Replace("#", ""))
                        If index > -1 Then
                            DTStyle.DefaultView.Sort = "id"
                            index = DTStyle.DefaultView.Find(DTStyleMap.DefaultView(index)("StyleUrl"))
                        Else
                            DTStyle.DefaultView.Sort = "id"
                            index = DTStyle.DefaultView.Find(Style.Replace("#", ""))
                        End If
                        ' When no style matches, Style keeps the raw reference with its '#', and
                        ' the row gets a LAYER value that no renderer entry has.
                        If index > -1 Then
                            Style = DTStyle.DefaultView.Item(index)("id")
                        End If


                    End If

                    ' Rows with an empty TipoShape, such as placemarks with no Polygon, LineString
                    ' or Point child, match no branch and produce no output row.
                    If row("TipoShape") = "Imagen" Then
                        Dim ImageName As String
                        ImageName = row("RutaFoto")

                        Dim ImageFile As ImageLayer = ConectaImageFile(ImageName, False)
                        If Not ImageFile Is Nothing Then
                            ImageFile.Tag = "IMAGEN"
                            Dim extentImagen As New Rectangle
                            ImageFile.Transparent = True
                            ' Pure white pixels of the overlay image are drawn as transparent.
                            ImageFile.TransparentColor = General.RGB(255, 255, 255)
                            Dim Rotation As Double = modCadenas.Val(row("Rotation"))
                            ' The rotation in degrees is negated and converted to radians; for
                            ' example, 30 becomes about -0.5236.
                            Dim RotationRad As Double = (-(Rotation) * Math.PI / 180)

                            ' Both scales are degrees per pixel. West -4 and east -3 across 1000
                            ' pixels gives 0.001. The Y scale uses south minus north, so it is
                            ' negative: north 41 and south 40 over 500 pixels gives -0.002,
                            ' because image rows run downward from the north edge.
                            Dim WorldFileScaleX As Double = (modCadenas.Val(row("Este")) - modCadenas.Val(row("Oeste"))) / ImageFile.Width
                            Dim WorldFileScaleY As Double = (modCadenas.Val(row("Sur")) - modCadenas.Val(row("Norte"))) / ImageFile.Height

                            ' Laid out like a world file: the top-left corner in slots 0 and 3,
                            ' the pixel sizes in slots 1 and 5, and no shear in slots 2 and 4. The
                            ' array has seven slots and the last one stays zero.
                            Dim WorldFile() As Double = New Double(6) {}
                            WorldFile(0) = modCadenas.Val(row("Oeste"))
                            WorldFile(1) = WorldFileScaleX
                            WorldFile(2) = 0.0R
                            WorldFile(3) = modCadenas.Val(row("Norte"))
                            WorldFile(4) = 0.0R
                            WorldFile(5) = WorldFileScaleY
                            ' 4326 is the EPSG code for WGS 84 longitude/latitude, the coordinate
                            ' system KML uses.
                            ImageFile.SetParametrosProyeccion(4326, RotationRad, WorldFile)
                            Dim newProyeccion As Proyeccion = ProjLib.DameObjetoProyeccion(-2, True)
                            ImageFile.Proyeccion = newProyeccion

                        End If

                    ElseIf row("TipoShape") = "Polygon" Then

                        ' The inner boundary is read in reverse order and the outer one as
                        ' written. If either fails to parse, Continue For skips the whole
                        ' placemark, so no row is added and no counter value is used.
                        Dim poly As New Polygon()
                        If Not DBNull.Value.Equals(row("Coordenadas")) Then
                            puntos = coordinates_as_part(row("Coordenadas"), True)
                            If puntos Is Nothing Then Continue For
                            poly.Parts.Add(puntos, "")
                        End If
                        If Not DBNull.Value.Equals(row("CoordenadasOut")) Then

                            puntos = coordinates_as_part(row("CoordenadasOut"), False)
                            If puntos Is Nothing Then Continue For
                            poly.Parts.Add(puntos, "")
                        End If

                        ' Rows.Add() with no arguments appends an empty row; its index is the last
                        ' one, and every column is then filled by name.
                        mvarKMLArea.Rows.Add()
                        Dim numRow As Integer = mvarKMLArea.Rows.Count - 1
                        mvarKMLArea.Rows(numRow)("LINETYPE") = ""
                        mvarKMLArea.Rows(numRow)("LINEWIDTH") = 0
                        mvarKMLArea.Rows(numRow)("ENTITY") = "Polyline"
                        mvarKMLArea.Rows(numRow)("ELEVATION") = 0
                        mvarKMLArea.Rows(numRow)("HEIGHTTEXT") = 0
                        mvarKMLArea.Rows(numRow)("LAYER") = Style
                        mvarKMLArea.Rows(numRow)("HANDLE") = ""
                        mvarKMLArea.Rows(numRow)("STYLE") = ""
                        mvarKMLArea.Rows(numRow)("COLOR") = 0
                        mvarKMLArea.Rows(numRow)("THICKNESS") = 0
                        ' TEXT joins name and description; for example, name 'A' and description
                        ' 'b' give 'A(b)'.
                        mvarKMLArea.Rows(numRow)("TEXT") = row("Nombre") & "(" & row("Descripcion") & ")"
                        mvarKMLArea.Rows(numRow)("SHAPE") = poly
                        ' Contador is one running number shared by all output tables, so NINTERNO
                        ' values are unique across them; it advances only after a row is actually
                        ' added.
                        mvarKMLArea.Rows(numRow)("NINTERNO") = Contador

                        'tambien extesion del mapa
                        If poly.Extent.Left < extension.Left Then extension.Left = poly.Extent.Left
                        ' Each bound is widened on its own to include the shape's extent, so the
                        ' final box covers every area, line and point added.
                        If poly.Extent.Right > extension.Right Then extension.Right = poly.Extent.Right
                        If poly.Extent.Bottom < extension.Bottom Then extension.Bottom = poly.Extent.Bottom
                        If poly.Extent.Top > extension.Top Then extension.Top = poly.Extent.Top
                        Contador = Contador + 1

                    ElseIf row("TipoShape") = "LineString" Then
                        Dim linea As New Line()
                        ' There is no DBNull check here because CargaPlacemark always sets
                        ' Coordenadas for a LineString row, or throws and adds no row at all.
                        puntos = coordinates_as_part(row("Coordenadas"), False)
                        If puntos Is Nothing Then Continue For
                        linea.Parts.Add(puntos, "")

                        mvarKMLLine.Rows.Add()
                        Dim numRow As Integer = mvarKMLLine.Rows.Count - 1
                        mvarKMLLine.Rows(numRow)("LINETYPE") = ""
                        mvarKMLLine.Rows(numRow)("LINEWIDTH") = 0
                        mvarKMLLine.Rows(numRow)("ENTITY") = "Line"
                        mvarKMLLine.Rows(numRow)("ELEVATION") = 0
                        mvarKMLLine.Rows(numRow)("HEIGHTTEXT") = 0
                        mvarKMLLine.Rows(numRow)("LAYER") = Style
                        mvarKMLLine.Rows(numRow)("HANDLE") = ""
                        mvarKMLLine.Rows(numRow)("STYLE") = ""
                        mvarKMLLine.Rows(numRow)("COLOR") = 0
                        mvarKMLLine.Rows(numRow)("THICKNESS") = 0
                        mvarKMLLine.Rows(numRow)("TEXT") = row("Nombre") & "(" & row("Descripcion") & ")"
                        mvarKMLLine.Rows(numRow)("SHAPE") = linea
                        mvarKMLLine.Rows(numRow)("NINTERNO") = Contador
                        mvarKMLLine.Rows(numRow)("PLANTA") = ""

                        'tambien extesion del mapa
                        If linea.Extent.Left < extension.Left Then extension.Left = linea.Extent.Left
                        If linea.Extent.Right > extension.Right Then extension.Right = linea.Extent.Right
                        If linea.Extent.Bottom < extension.Bottom Then extension.Bottom = linea.Extent.Bottom
                        If linea.Extent.Top > extension.Top Then extension.Top = linea.Extent.Top
                        Contador = Contador + 1
                    ElseIf row("TipoShape") = "Point" Then
                        Dim punto As New Point
                        'VALORES X E Y
                        puntos = coordinates_as_part(row("Coordenadas"), False)
                        If puntos Is Nothing Then Continue For

                        ' Only the first coordinate tuple is used; any further tuples are ignored.
                        punto.X = puntos(0).X
                        punto.Y = puntos(0).Y
                        mvarKMLPoint.Rows.Add()
                        Dim numRow As Integer = mvarKMLPoint.Rows.Count - 1
                        mvarKMLPoint.Rows(numRow)("LINETYPE") = ""
                        mvarKMLPoint.Rows(numRow)("LINEWIDTH") = 0
                        mvarKMLPoint.Rows(numRow)("ENTITY") = "POINT"
                        mvarKMLPoint.Rows(numRow)("ELEVATION") = 0
                        mvarKMLPoint.Rows(numRow)("HEIGHTTEXT") = 0
                        mvarKMLPoint.Rows(numRow)("LAYER") = Style
                        mvarKMLPoint.Rows(numRow)("HANDLE") = ""
                        mvarKMLPoint.Rows(numRow)("STYLE") = ""
                        mvarKMLPoint.Rows(numRow)("COLOR") = 0
                        mvarKMLPoint.Rows(numRow)("THICKNESS") = 0

                        mvarKMLPoint.Rows(numRow)("TEXT") = row("Nombre") & "(" & row("Descripcion") & ")"
                        mvarKMLPoint.Rows(numRow)("SHAPE") = punto
                        mvarKMLPoint.Rows(numRow)("NINTERNO") = Contador

                        'tambien extesion del mapa
                        If punto.X < extension.Left Then extension.Left = punto.X - 1.0 / 1000
                        ' A point outside the current extent pushes that bound 0.001 units past
                        ' it, so even a single point gives a box with size. For example, X 2.5 to
                        ' the right of Right sets Right to 2.501.
                        If punto.X > extension.Right Then extension.Right = punto.X + 1.0 / 1000
                        If punto.Y < extension.Bottom Then extension.Bottom = punto.Y - 1.0 / 1000
                        If punto.Y > extension.Top Then extension.Top = punto.Y + 1.0 / 1000
                        Contador = Contador + 1
                        Dim linea As New Line()
                        ' numRow, taken from the point table, also addresses this new text row.
                        ' That works because text rows are added only here, one per point, so both
                        ' tables grow in step.
                        mvarKMLText.Rows.Add()
                        mvarKMLText.Rows(numRow)("LINETYPE") = ""
                        mvarKMLText.Rows(numRow)("LINEWIDTH") = 0
                        mvarKMLText.Rows(numRow)("ENTITY") = "TEXT"
                        mvarKMLText.Rows(numRow)("ELEVATION") = 0
                        mvarKMLText.Rows(numRow)("HEIGHTTEXT") = 0
                        mvarKMLText.Rows(numRow)("LAYER") = Style
                        mvarKMLText.Rows(numRow)("HANDLE") = ""
                        mvarKMLText.Rows(numRow)("STYLE") = ""
                        mvarKMLText.Rows(numRow)("COLOR") = 0
                        mvarKMLText.Rows(numRow)("THICKNESS") = 0
                        ' The label row holds only the name, shares the point object with the
                        ' point row, and takes the next counter value, so each point uses two
                        ' numbers.
                        mvarKMLText.Rows(numRow)("TEXT") = row("Nombre")
                        mvarKMLText.Rows(numRow)("SHAPE") = punto
                        mvarKMLText.Rows(numRow)("NINTERNO") = Contador
                        Contador = Contador + 1
                    ElseIf row("TipoShape") = "Textos" Then

                    End If


                Next
            End If
            LeeFicheroKML = True
        Catch ex As Exception


            ' Unhandled errors appear as a modal warning, and the False return also makes
            ' conectaFicheroKML return False.
            MessageBox.Show("Error en la función LeeFicheroKML: " & Environment.NewLine & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            LeeFicheroKML = False
        End Try
    End Function

    ''' <summary>
    ''' Takes the last six characters as three two-digit hex pairs, read from the right, and passes
    ''' them to General.RGB in that order. For example, 'ff0000ff' yields 'ff', '00', '00', so
    ''' RGB(255, 0, 0). A string shorter than six characters, or with a non-hex pair, throws; the
    ''' error is shown and the function returns 0.
    ''' </summary>
    Private Function DameColorKML(ByVal ColorKML As String) As Integer
        Try
            Dim alphaKML As String = ColorKML.Substring(ColorKML.Length - 2, 2)
            Dim blueKML As String = ColorKML.Substring(ColorKML.Length - 4, 2)
            Dim greenKML As String = ColorKML.Substring(ColorKML.Length - 6, 2)
            DameColorKML = General.RGB(CInt("&h" + alphaKML), CInt("&h" + blueKML), CInt("&h" + greenKML))
        Catch ex As Exception
            ShowError("DameColorKML", ex, True)
        End Try
    End Function
    ''' <summary>
    ''' Recursive descent: kml, Document and Folder only hold other elements, so their children are
    ''' walked in turn. Overlays, placemarks, style maps and styles go to their loaders, and any
    ''' other node, including the XML declaration, is ignored. Names must match exactly, case
    ''' included. An exception is caught at the level where it happens and ends only that level's
    ''' loop, and only then is False returned.
    ''' </summary>
    Private Function MiraNodos(ByVal NodeList As Xml.XmlNodeList, ByRef DTtable As DataTable, ByRef DTStyleMap As DataTable, ByRef DTStyle As DataTable) As Boolean
        Try
            MiraNodos = False
            For Each nodo As Xml.XmlNode In NodeList
                Select Case nodo.Name
                    Case "kml", "Document", "Folder"
                        MiraNodos(nodo.ChildNodes(), DTtable, DTStyleMap, DTStyle)
                    Case "GroundOverlay"
                        CargaGroundOverlay(nodo.ChildNodes(), DTtable)
                    Case "Placemark"
                        CargaPlacemark(nodo.ChildNodes(), DTtable)
                    Case "StyleMap"
                        ' The element's first attribute is taken as its id, so id must be the
                        ' first attribute of StyleMap and Style elements.
                        CargaTablaStyleMap(nodo.ChildNodes(), nodo.Attributes(0).InnerText, DTStyleMap)
                    Case "Style"
                        CargaTablaStyle(nodo.ChildNodes(), nodo.Attributes(0).InnerText, DTStyle)
                End Select

            Next
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Treats each child of the StyleMap as a pair whose first child is the key and whose second
    ''' child is the style reference, with '#' dropped for matching against Style ids. A child with
    ''' fewer than two children throws; the error is shown and rows already added stay in place.
    ''' </summary>
    Private Function CargaTablaStyleMap(ByVal NodeList As Xml.XmlNodeList, ByVal Id As String, ByRef DTStyleMap As DataTable) As Boolean
        Dim row As DataRow
        Try
            For Each nodo As Xml.XmlNode In NodeList

                row = DTStyleMap.NewRow()
                row("id") = Id
                row("key") = nodo.ChildNodes(0).InnerText
                row("styleUrl") = nodo.ChildNodes(1).InnerText.Replace("#", "")
                DTStyleMap.Rows.Add(row)
            Next
        Catch ex As Exception
            ShowError("CargaTablaStyleMap", ex, True)
        End Try
    End Function
    ''' <summary>
    ''' Builds a single row for the Style and adds it only after all children are read, so an
    ''' exception drops the whole style.
    ''' </summary>
    Private Function CargaTablaStyle(ByVal NodeList As Xml.XmlNodeList, ByVal Id As String, ByRef DTStyle As DataTable) As Boolean
        Dim row As DataRow
        Try
            Dim Scale As String
            Dim Color As String
            Dim iconHref As String
            Dim hotSpot As String
            Dim lineColor As String
            Dim PolyColor As String

            row = DTStyle.NewRow()
            row("id") = Id
            For i = 0 To NodeList.Count - 1
                If NodeList(i).Name = "IconStyle" Then
                    ' Only IconStyle is read child by child. For Icon the inner text is taken,
                    ' which is the text of its href child.
                    For Each NodoEstilo As Xml.XmlElement In NodeList(i).ChildNodes()
                        Select Case NodoEstilo.Name
                            Case "color"
                                row("IconStyleColor") = NodoEstilo.InnerText
                            Case "scale"
                                row("IconStylescale") = NodoEstilo.InnerText
                            Case "Icon"
                                row("Iconstyleiconhref") = NodoEstilo.InnerText
                            Case "hotSpot"
                                ' hotSpot is stored as its markup text with the element name
                                ' removed, not as parsed values.
                                row("IconstylehotSpot") = NodoEstilo.OuterXml.Replace("hotSpot ", "")

                        End Select
                    Next
                ElseIf NodeList(i).Name = "LineStyle" Then
                    ' For LineStyle and PolyStyle only the first child's text is stored, so the
                    ' color element must be the first child.
                    row("LineStyleColor") = NodeList(i).ChildNodes(0).InnerText
                ElseIf NodeList(i).Name = "PolyStyle" Then
                    row("PolyStyleColor") = NodeList(i).ChildNodes(0).InnerText

                End If

            Next


            DTStyle.Rows.Add(row)

        Catch ex As Exception
            ShowError("CargaTablaStyle", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Receives the overlay's children and steps back to the overlay itself through the first
    ''' child's parent, so an overlay with no children throws. The name, Icon/href and the four
    ''' LatLonBox edges are required: if one is missing, the access throws and the overlay is
    ''' reported and skipped. Only rotation is optional and becomes an empty string. Estilo is left
    ''' unset.
    ''' </summary>
    Private Function CargaGroundOverlay(ByVal NodeList As Xml.XmlNodeList, ByRef DTtable As DataTable) As Boolean
        Try
            Dim row As DataRow
            row = DTtable.NewRow()
            Dim Overlay As Xml.XmlNode = NodeList.Item(0).ParentNode
            Dim Caja As Xml.XmlNode = Overlay("LatLonBox")
            row("Nombre") = Overlay("name").InnerText
            row("RutaFoto") = Overlay("Icon")("href").InnerText
            row("Norte") = Caja("north").InnerText
            row("Sur") = Caja("south").InnerText
            row("Este") = Caja("east").InnerText
            row("Oeste") = Caja("west").InnerText
            row("Rotation") = If(Caja("rotation") Is Nothing, "", Caja("rotation").InnerText)
            row("Descripcion") = ""
            row("TipoShape") = "Imagen"
            row("Coordenadas") = ""
            DTtable.Rows.Add(row)

        Catch ex As Exception
            ShowError("CargaGroundOverlay", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Reads name, description and styleUrl in any order, then chooses the geometry. When several
    ''' Polygon, LineString or Point children exist the last one wins; a placemark with none gets an
    ''' empty TipoShape.
    ''' </summary>
    Private Function CargaPlacemark(ByVal NodeList As Xml.XmlNodeList, ByRef DTtable As DataTable) As Boolean
        Dim row As DataRow
        Try
            row = DTtable.NewRow()
            Dim nombre As String = ""
            Dim description As String = ""
            Dim styleUrl As String = ""

            For Each element As Xml.XmlElement In NodeList
                Select Case element.Name
                    Case "name"
                        nombre = element.InnerText
                    Case "description"
                        description = element.InnerText
                    Case "styleUrl"
                        styleUrl = element.InnerText
                End Select
            Next

            row("Nombre") = nombre
            row("RutaFoto") = ""
            row("LimiteEscala") = ""
            row("Norte") = ""
            row("Sur") = ""
            row("Este") = ""
            row("Oeste") = ""
            row("Rotation") = ""
            row("Estilo") = ""
            row("Descripcion") = description
            row("Estilo") = styleUrl
            Dim TipoShape As String = ""
            Dim pos As Integer = 0
            For i = 0 To NodeList.Count - 1
                If NodeList(i).Name = "Polygon" Or NodeList(i).Name = "LineString" Or NodeList(i).Name = "Point" Then
                    TipoShape = NodeList(i).Name
                    pos = i
                End If
            Next
            If TipoShape = "Polygon" Then
                ' innerBoundaryIs goes to Coordenadas and outerBoundaryIs goes to CoordenadasOut.
                ' InnerText gathers the text under the ring, and with several inner boundaries
                ' only the last one is kept. A column that is never set stays DBNull, which
                ' LeeFicheroKML checks for.
                For Each element As Xml.XmlElement In NodeList(pos)
                    If element.Name = "innerBoundaryIs" Then
                        row("Coordenadas") = modCadenas.Trim(element.InnerText)
                    ElseIf element.Name = "outerBoundaryIs" Then
                        row("CoordenadasOut") = modCadenas.Trim(element.InnerText)

                    End If
                Next
                row("TipoShape") = TipoShape
            ElseIf TipoShape = "LineString" Then
                ' A LineString must have a child named coordinates, or this throws and the
                ' placemark is skipped.
                row("Coordenadas") = modCadenas.Trim(NodeList(pos)("coordinates").InnerText) ' te devolvera un valor inicial tipo retorno de carro
            ElseIf TipoShape = "Point" Then
                ' Spaces are removed, so 'x, y' still parses. The text comes from the first child,
                ' so that child must be the coordinates element.
                row("Coordenadas") = modCadenas.Trim(NodeList(pos).ChildNodes(0).InnerText).Replace(" ", "") ' te devolvera un valor inicial tipo retorno de carro
            End If
            row("TipoShape") = TipoShape


            DTtable.Rows.Add(row)
        Catch ex As Exception
            ShowError("CargaPlacemark", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Parses whitespace-separated 'x,y' or 'x,y,z' tuples into a Points collection, setting a
    ''' missing Z to 0; Reverse walks the tuples from last to first. For example, '1,2 3,4,5' gives
    ''' (1,2,0),(3,4,5), or with Reverse (3,4,5),(1,2,0). A tuple with any other number of fields
    ''' throws; the error is shown and Nothing is returned, which callers use to skip the placemark.
    ''' </summary>
    Private Function coordinates_as_part(ByVal ListaCoordenadas As String, ByVal Reverse As Boolean) As Points
        Dim punto As Point
        Dim coleccionPoints As Points
        Dim point1 As Point
        Try
            punto = New Point()
            Dim proyOrigen As Proyeccion
            Dim proyDestino As Proyeccion
            proyOrigen = ProjLib.DameObjetoProyeccion(-2, True)
            proyDestino = ProjLib.DameObjetoProyeccion(-2, True)
            ' When the text starts with a line break, tuples are expected one per line: spaces are
            ' stripped and each CRLF becomes a single space separator.
            If ListaCoordenadas.StartsWith(Convert.ToChar(13) & Convert.ToChar(10)) Then
                ListaCoordenadas = ListaCoordenadas.Replace(" ", "")
                ListaCoordenadas = modCadenas.Trim(ListaCoordenadas.Replace(Convert.ToChar(13) & Convert.ToChar(10), " "))
            End If
            Dim ArrayCoor() As String
            ' RemoveEmptyEntries keeps runs of separators from producing empty tokens, which would
            ' otherwise fail the field-count check.
            ArrayCoor = ListaCoordenadas.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim arraypoint() As String
            Dim i As Integer
            Dim listPoints As Points
            listPoints = New Points()


            Dim indInicio As Integer = 0
            Dim indFinal As Integer = ArrayCoor.Length - 1
            Dim indSalto As Integer = 1
            If Reverse Then
                indInicio = indFinal
                indFinal = 0
                indSalto = -1
            End If
            ' For empty input indFinal is -1, so in either direction the loop bounds are already
            ' crossed; the body never runs and an empty collection is returned rather than
            ' Nothing.
            For i = indInicio To indFinal Step indSalto
                arraypoint = ArrayCoor(i).Split(",")
                If arraypoint.Length = 2 Or arraypoint.Length = 3 Then
                    punto.X = modCadenas.Val(arraypoint(0))
                    punto.Y = modCadenas.Val(arraypoint(1))
                    If arraypoint.Length = 3 Then
                        punto.Z = modCadenas.Val(arraypoint(2))
                    Else
                        punto.Z = 0
                    End If
                    point1 = punto


                Else
                    Throw New System.Exception
                End If
                listPoints.Add(point1, "")
            Next
            coleccionPoints = listPoints
            coordinates_as_part = coleccionPoints
        Catch ex As Exception
            ShowError("coordinates_as_part", ex, True)
            coordinates_as_part = Nothing
        End Try
    End Function


End Module
