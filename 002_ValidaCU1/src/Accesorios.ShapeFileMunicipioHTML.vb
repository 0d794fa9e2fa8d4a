' Exports the rows of a DataTable as a polygon shapefile, and renders a DataTable as an HTML table
' with optional lookup links. Each row's polygon is taken from a reference municipality layer,
' picked by the row's delegation and municipality codes. generaShapeFileFromDTmunicipio builds the
' DBF schema from the column types, recreates the output files, and then handles each row in turn.
' It opens each zone's reference layer once and caches it, finds the matching outline, reprojects
' it when the row's zone differs from the target zone, and writes the shape and record together.
' Rows with no match, or whose write fails, are copied to dtErroneos; CierraExportacionMunicipio
' is the shared cleanup for the early-exit and error paths. GeneraHTMLFromDT scans the column
' names first, because those flags decide which extra link and coordinate cells each row gets.
Imports CatObjects
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Net

Partial Public Module Accesorios

    ''' <summary>
    ''' Generamos un shapefile a partir de una DataTable
    ''' </summary>
    ''' <param name="rutaShape"></param>
    ''' <param name="dtDatos"></param>
    ''' <param name="dtErroneos"></param>
    ''' <param name="HusoDestino"></param>
    ''' <returns></returns>
    Public Function generaShapeFileFromDTmunicipio(ByVal rutaShape As String, ByRef dtDatos As DataTable, ByRef dtErroneos As DataTable, ByVal HusoDestino As Integer) As Boolean
        Dim TextoMunicipio As String
        Dim oTabla As DataTable, i As Integer, ExisteDelegacio As Boolean, ExisteMunicipio As Boolean, CampoDelegacio As String, CampoMunicipio As String
        Dim oShape As ficheroShapes
        Dim oDBF As CatObjects.FicheroDBASE
        Dim oCamposDBF As CatObjects.Collection
        Dim oCampoDBF As CatObjects.dBASEField
        Dim LayersDeMunicipios() As MapLayer
        Dim ProyeccionActual As Proyeccion
        Dim HusoPredeterminado As Integer
        Dim ProyeccionNueva As Proyeccion
        Dim TextoDelegacionBase As String
        Dim LayerActual As MapLayer
        Dim TextoHoja As String
        Dim Key As String
        Dim oCursor As RecordSet
        Dim Txt As String, Path As String, PathMapas As String
        Dim oPoligono As Polygon
        Dim MunicipioAINE As Integer
        Dim filaActual As DataRow
        Dim MinSize As Integer

        Try

            ' An empty path returns before any file or the progress form is touched, and the
            ' result stays False because it is only set True at the very end.
            If rutaShape = "" Then
                MessageBox.Show("Debe indicar el nombre del shapefile de salida")
                Exit Function
            End If

            oTabla = dtDatos
            ' Clone copies only the schema, so dtErroneos starts empty with the same columns and
            ' ImportRow can later copy rejected rows into it unchanged.
            dtErroneos = dtDatos.Clone()

            TextoDelegacionBase = ""
            CampoDelegacio = ""
            CampoMunicipio = ""
            ExisteDelegacio = False
            ExisteMunicipio = False

            ' Names are matched case-insensitively; if two columns match the same role, the later
            ' one's real name is kept for lookups.
            For i = 0 To oTabla.Columns.Count - 1
                If UCase(oTabla.Columns(i).ColumnName) = "DELEGACIO" Or _
                    UCase(oTabla.Columns(i).ColumnName) = "DELEGACION" Then
                    ExisteDelegacio = True
                    CampoDelegacio = oTabla.Columns(i).ColumnName
                End If
                If UCase(oTabla.Columns(i).ColumnName) = "MUNICIPIO" Or _
                    UCase(oTabla.Columns(i).ColumnName) = "MUNICIPI" Then
                    ExisteMunicipio = True
                    CampoMunicipio = oTabla.Columns(i).ColumnName
                End If

            Next
            ' A municipality column is required because every row's outline lookup is keyed by it,
            ' whereas a missing delegation falls back to the package delegation row by row.
            If Not ExisteMunicipio Then
                MessageBox.Show("El DBF proporcionado no esta conforme a norma.")
                Exit Function
            End If

            frmPaciencia.Show()
            frmPaciencia.btnCancelar.Visible = True

            frmPaciencia.lblArriba.Text = "Salvando a shapefile"
            frmPaciencia.lblAbajo.Text = "Escribiendo..."


            'Creamos el shape y el registro
            Path = NoExten(rutaShape)
            oShape = New ficheroShapes
            'Creamos el registro
            oDBF = New CatObjects.FicheroDBASE
            oCamposDBF = oDBF.Fields

            ' Añadimos los campos

            For i = 0 To oTabla.Columns.Count - 1
                ' Each DataTable column becomes at most one dBASE field, chosen by the .NET type
                ' name of the column.
                oCampoDBF = New dBASEField

                oCampoDBF.FieldName = oTabla.Columns(i).ColumnName

                ' Floating types become numeric 10.2 and integer types numeric 10.0, so larger
                ' values must fit in ten characters; DateTime is stored as 25-character text.
                Select Case UCase(oTabla.Columns(i).DataType.Name)
                    Case "DOUBLE", "SINGLE", "DECIMAL"
                        oCampoDBF.FieldType = "N"
                        oCampoDBF.Fieldlen = 10
                        oCampoDBF.FieldDec = 2
                    Case "INT32", "INT16", "INT64"
                        oCampoDBF.FieldType = "N"
                        oCampoDBF.Fieldlen = 10
                        oCampoDBF.FieldDec = 0
                    Case "STRING"
                        oCampoDBF.FieldType = "C"
                        oCampoDBF.Fieldlen = oTabla.Columns(i).MaxLength
                        ' A string column without a set MaxLength (DataColumn uses -1 for
                        ' unlimited) gets the length of its longest value, at least 1. For
                        ' example, values "ab" and "abcde" give a width of 5.
                        If oCampoDBF.Fieldlen <= 0 Then
                            MinSize = oCampoDBF.Fieldlen
                            If MinSize < 1 Then MinSize = 1
                            For Each filaActual In oTabla.Rows
                                If Len(nvl(filaActual(i), "")) > MinSize Then MinSize = Len(filaActual(i))
                            Next
                            oCampoDBF.Fieldlen = MinSize
                        End If
                        oCampoDBF.FieldDec = 0
                    Case "DATETIME"
                        oCampoDBF.FieldType = "C"
                        oCampoDBF.Fieldlen = 25
                        oCampoDBF.FieldDec = 0
                    ' Object columns, and columns of any unlisted type after a warning, get no
                    ' field; the write loop skips the same types so every field lookup by name
                    ' finds a field.
                    Case "OBJECT"
                        oCampoDBF = Nothing
                    Case Else
                        MessageBox.Show("Hay un campo que no se transforma, por tipo extraño: " & oTabla.Columns(i).ColumnName & " Tipo=" & oTabla.Columns(i).DataType.Name)
                        oCampoDBF = Nothing
                End Select

                If Not oCampoDBF Is Nothing Then
                    ' A column named SHAPE in any case is not stored as an attribute, because the
                    ' geometry comes from the reference layer.
                    If UCase(oTabla.Columns(i).ColumnName) = "SHAPE" Then
                        'Cuando el tipo de campo es shape, no se almacena un campo de ese tipo
                    Else
                        oCamposDBF.Add(oCampoDBF, oTabla.Columns(i).ColumnName, "")

                    End If

                End If
            Next


            ' Without a delegation column, a two-digit DELEGACIO field is added and filled for
            ' each record with the package delegation.
            If Not ExisteDelegacio Then
                oCampoDBF = New dBASEField
                oCampoDBF.FieldName = "DELEGACIO"
                oCampoDBF.FieldType = "N"
                oCampoDBF.Fieldlen = 2
                oCampoDBF.FieldDec = 0
                oCamposDBF.Add(oCampoDBF, oCampoDBF.FieldName, "")
            End If
            If Not ExisteMunicipio Then
                oCampoDBF = New dBASEField
                oCampoDBF.FieldName = "MUNICIPIO"
                oCampoDBF.FieldType = "N"
                oCampoDBF.Fieldlen = 3
                oCampoDBF.FieldDec = 0
                oCamposDBF.Add(oCampoDBF, oCampoDBF.FieldName, "")
            End If


            'Borramos los ficheros destino
            File.Delete(Path & ".DBF")
            ' Any previous output, including the spatial index files, is removed so nothing stale
            ' is left beside the new geometry; File.Delete does not fail on a missing file.
            File.Delete(Path & ".SBN")
            File.Delete(Path & ".SBX")
            File.Delete(Path & ".SHP")
            File.Delete(Path & ".SHX")
            File.Delete(Path & ".PRJ")

            'Abrimos los ficheros
            oShape.NombreFicheroShapes = Path & ".SHP"
            oShape.NombreFicheroIndex = Path & ".SHX"
            ' Every written outline is declared as a polygon shape.
            oShape.TipoShape = ShapeTypeConstants.moShapeTypePolygon

            oShape.AbrirFicheroEscritura()

            oDBF.NombreFichero = Path & ".DBF"
            ' Shape and DBF files are written in lockstep, one WriteShape and one WriteRecord per
            ' matched row, so the n-th record describes the n-th shape.
            oDBF.AbrirFicheroEscritura()

            ' The layer cache is indexed directly by zone number, with slots 0 to 31; the final
            ' cleanup disposes slots 28 to 31.
            ReDim LayersDeMunicipios(31)
            ' A target zone of 0 means the default zone of the package's province; the resolved
            ' value is also used for the .PRJ file.
            If HusoDestino = 0 Then
                HusoDestino = HusoPorDefecto(GetProvincia(G_Paquete.Delegacion))
            End If
            ' The target projection is built once; each row decides whether it needs a source
            ' projection as well.
            ProyeccionNueva = DameObjetoProyeccion(HusoDestino, True)
            ProyeccionActual = Nothing

            ' Math.Max keeps the maximum non-negative for an empty table, and the loop sets values
            ' 0 to Count-1.
            frmPaciencia.ProgressBar1.Maximum = Math.Max(0, oTabla.Rows.Count - 1)
            For i = 0 To oTabla.Rows.Count - 1
                frmPaciencia.ProgressBar1.Value = i
                frmPaciencia.lblArriba.Text = "Municipio " & i & " de " & oTabla.Rows.Count - 1 & " municipios"
                frmPaciencia.Refresh()
                ' DoEvents lets the progress form repaint and handle input during a long export.
                Application.DoEvents()

                TextoDelegacionBase = ""
                If ExisteDelegacio Then
                    TextoDelegacionBase = oTabla.Rows(i)(CampoDelegacio).ToString()

                End If
                ' A blank delegation cell falls back to the package delegation, just as a missing
                ' column does.
                If TextoDelegacionBase = "" Then TextoDelegacionBase = G_Paquete.Delegacion
                TextoMunicipio = ""
                If ExisteMunicipio = True Then
                    TextoMunicipio = oTabla.Rows(i)(CampoMunicipio).ToString()
                End If

                ' The row's default zone, taken from its delegation's province, selects the
                ' reference layer and decides whether to reproject.
                HusoPredeterminado = HusoPorDefecto(LibCatastro.GetProvincia(TextoDelegacionBase))
                'Vemos si el layer actual ya está abierto, y si no, lo abrimos.
                If HusoDestino <> HusoPredeterminado Then
                    ' A differing zone gets a source projection; equal zones leave
                    ' ProyeccionActual as Nothing, which skips the conversion step further down.
                    ProyeccionActual = DameObjetoProyeccion(HusoPredeterminado, True)
                Else

                    ProyeccionActual = Nothing
                End If
                ' Each zone's reference layer is opened on first use and reused for later rows in
                ' that zone.
                If LayersDeMunicipios(HusoPredeterminado) Is Nothing Then
                    'Abrimos un shape de cada uno de los municipios. Este se cerrará solo al terminar el programa
                    Select Case HusoPredeterminado
                        ' Several numeric forms of one zone map to the same sheet folder and key,
                        ' and unknown values fall back to zone 30; for example, 25829 gives folder
                        ' Huso29 and file H29.SHP.
                        Case 28, 32628
                            TextoHoja = "Huso28"
                            Key = "H28"
                        Case 29, -29, 23029, 25829, 32629
                            TextoHoja = "Huso29"
                            Key = "H29"
                        Case 30, -30, 23030, 25830, 32630
                            TextoHoja = "Huso30"
                            Key = "H30"
                        Case 31, -31, 23031, 25831, 32631
                            TextoHoja = "Huso31"
                            Key = "H31"
                        Case Else
                            TextoHoja = "Huso30"
                            Key = "H30"
                    End Select
                    ' The program's own Mapas folder is preferred, and the Program Files copy is
                    ' used only when it is missing.
                    If Directory.Exists(G_DirectorioPrograma & "\Mapas\" & TextoHoja & "\") Then
                        PathMapas = G_DirectorioPrograma & "\Mapas\" & TextoHoja & "\"
                    Else
                        PathMapas = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Sigca2\Mapas\" & TextoHoja & "\"
                    End If
                    LayersDeMunicipios(HusoPredeterminado) = ConectaShapefile(PathMapas & "\" & Key & ".SHP", True)
                    ' If the reference layer cannot be connected, the partial outputs and cached
                    ' layers are closed and the function returns False.
                    If LayersDeMunicipios(HusoPredeterminado) Is Nothing Then
                        MessageBox.Show("Error conectando shapefile " & PathMapas & "\" & Key & ".SHP")
                        CierraExportacionMunicipio(oShape, oDBF, LayersDeMunicipios)
                        Exit Function
                    End If
                End If
                'Ahora el que corresopnde a la delegacio
                LayerActual = LayersDeMunicipios(HusoPredeterminado)
                'Buscamos todos los municipios que conectan con la delegacio
                MunicipioAINE = MunicipioINE(TextoDelegacionBase, TextoMunicipio)
                ' The filter combines the province with the INE municipality code; if GetProvincia
                ' returns 28 and MunicipioINE returns 5, it reads "C_PROV=28 AND C_MUN=5".
                Txt = "C_PROV=" & GetProvincia(TextoDelegacionBase) & " AND C_MUN=" & MunicipioAINE

                oCursor = LayerActual.SearchExpression(Txt)

                ' Only the cursor's current (first) match is written; no match sends the row
                ' straight to dtErroneos without writing anything.
                If Not oCursor.EOF Then

                    Try
                        If Not ExisteDelegacio Then oDBF.Fields("DELEGACIO").value = G_Paquete.Delegacion

                        oCamposDBF = oDBF.Fields
                        Dim D1 As Integer
                        ' Values are copied into the DBF fields by column name, skipping SHAPE and
                        ' the same types that were left out of the schema.
                        For D1 = 0 To oTabla.Columns.Count - 1
                            If UCase(oTabla.Columns(D1).ColumnName) = "SHAPE" Then
                                Continue For
                            End If
                            Select Case UCase(oTabla.Columns(D1).DataType.Name)
                                Case "DOUBLE", "SINGLE", "DECIMAL", "INT32", "INT16", "INT64", "STRING", "DATETIME"
                                Case Else
                                    Continue For
                            End Select
                            CType(oCamposDBF(oTabla.Columns(D1).ColumnName), dBASEField).Value = oTabla.Rows(i)(D1)
                        Next

                        ' The outline is read from the SHAPE field of the matched reference
                        ' record.
                        oPoligono = oCursor.Fields("SHAPE").Value
                        If Not ProyeccionActual Is Nothing Then
                            ' This compares object references, not zones; the conversion runs
                            ' whenever a separate source projection was built for the row.
                            If ProyeccionActual IsNot ProyeccionNueva Then
                                'COnversion de Coordenadas
                                ' The outline and the COORX/COORY point both pass through
                                ' geographic coordinates in the source zone and then into the
                                ' target zone's cartesian system. The source ellipsoid is
                                ' passed to both steps.
                                oPoligono = ProyeccionActual.ShapeGeograficas(oPoligono, ProyeccionActual.Elipsoide)
                                oPoligono = ProyeccionNueva.ShapeCartesianas(oPoligono, ProyeccionActual.Elipsoide)
                                ' COORY must exist whenever COORX does, because the point is read
                                ' and written back as a pair after the same two-step conversion as
                                ' the outline.
                                If oCamposDBF("COORX") IsNot Nothing Then

                                    Dim P1 As CatObjects.Point = Nothing

                                    P1 = New CatObjects.Point
                                    P1.X = oCamposDBF("COORX").Value
                                    P1.Y = oCamposDBF("COORY").Value

                                    Dim P2 As CatObjects.Point = ProyeccionActual.Geograficas(P1, ProyeccionActual.Elipsoide)
                                    P1 = ProyeccionNueva.Cartesianas(P2, ProyeccionActual.Elipsoide)
                                    oCamposDBF("COORX").Value = P1.X
                                    oCamposDBF("COORY").Value = P1.Y
                                End If
                            End If
                        End If
                        ' The record is written with whatever values the fields were last given,
                        ' so each copied column overwrites the previous row's value.
                        oShape.WriteShape(oPoligono)
                        oDBF.WriteRecord()
                    Catch ex As Exception
                        ' A failing row is copied to dtErroneos and the export continues with the
                        ' next row; the progress form is hidden so the message box is not hidden
                        ' behind it.
                        dtErroneos.ImportRow(oTabla.Rows(i))
                        frmPaciencia.Hide()
                        MessageBox.Show("Ha habido un error salvando un registro")
                        frmPaciencia.Show()
                    End Try

                    ' The search cursor is disposed on both the match and no-match branches before
                    ' the next row.
                    oCursor.Dispose()
                Else
                    oCursor.Dispose()
                    dtErroneos.ImportRow(oTabla.Rows(i))
                End If

            Next


            ' The outputs are closed before the .PRJ is written, and before the layers are
            ' disposed.
            oShape.CerrarFichero()
            oDBF.CerrarFichero()

            ' This disposes the cached layers for zones 28 to 31.
            For i = 28 To 31
                If Not LayersDeMunicipios(i) Is Nothing Then LayersDeMunicipios(i).Dispose()
            Next
            ' The projection file describes the target zone, which is where every outline ended
            ' up, whether converted or already in that zone.
            Call LibCatastro.generaPRJ(HusoDestino, Path & ".PRJ", Nothing)

            frmPaciencia.Dispose()


            ' The result is True only when every row has been processed and all outputs closed.
            generaShapeFileFromDTmunicipio = True
        Catch ex As Exception
            ' Any unexpected error goes through the same cleanup as the connection failure before
            ' it is reported.
            CierraExportacionMunicipio(oShape, oDBF, LayersDeMunicipios)
            ShowError("generaShapeFileFromDTmunicipio", ex, False)
        End Try

    End Function

    ''' <summary>
    ''' Closes the outputs through CerrarSinError and disposes each cached layer, swallowing errors
    ''' per layer so one failure does not stop the rest; it then disposes the progress form.
    ''' </summary>
    Private Sub CierraExportacionMunicipio(ByVal oShape As ficheroShapes, ByVal oDBF As CatObjects.FicheroDBASE, ByVal LayersDeMunicipios() As MapLayer)
        CerrarSinError(oShape, oDBF)
        If LayersDeMunicipios IsNot Nothing Then
            For Each oLayer As MapLayer In LayersDeMunicipios
                Try
                    If oLayer IsNot Nothing Then oLayer.Dispose()
                Catch
                End Try
            Next
        End If
        frmPaciencia.Dispose()
    End Sub

    ''' <summary>
    ''' When huso is non-zero and both COORX and COORY exist, each row gets two extra cells with
    ''' coordinates converted to WGS84 geographic values.
    ''' </summary>
    Public Function GeneraHTMLFromDT(ByVal Titulo As String, ByVal NombreFichero As String, ByVal dTable As DataTable, Optional ByVal huso As Integer = 0) As Boolean
        Dim HayCoordenadasRC As Boolean
        Dim HayRC As Boolean
        Dim HayDelegacion As Boolean
        Dim HayMunicipio As Boolean
        Dim HayCargo As Boolean
        Dim SpotX As Boolean
        Dim SpotY As Boolean
        Dim CampoTotal As String
        Dim CampoPTotal As String
        Dim CampoPTotal2 As String
        Dim CampoDelegacion As String
        Dim CampoMunicipio As String
        Dim CampoCargo As String
        Dim oColumna As DataColumn
        Dim TextoColumna As String
        Dim FS As FileStream
        Dim SW As TextWriter
        Try
            ' The first pass only records which known columns exist; REFCAT takes precedence over
            ' PCAT1/PCAT2 when the link is built.
            For Each oColumna In dTable.Columns
                TextoColumna = UCase(oColumna.ColumnName)
                Select Case TextoColumna
                    Case "REFCAT"
                        HayCoordenadasRC = True
                        CampoTotal = oColumna.ColumnName
                    Case "PCAT1", "PCATASTRAL1"
                        HayRC = True
                        CampoPTotal = oColumna.ColumnName
                    Case "PCAT2", "PCATASTRAL2"
                        CampoPTotal2 = oColumna.ColumnName
                    Case "CARGO"
                        HayCargo = True
                        CampoCargo = oColumna.ColumnName
                    Case "DEL", "DELEGACIO", "DELEGACION"
                        HayDelegacion = True
                        CampoDelegacion = oColumna.ColumnName
                    Case "MUN", "MUNICIPIO"
                        HayMunicipio = True
                        CampoMunicipio = oColumna.ColumnName
                    Case "COORX"
                        SpotX = True
                    Case "COORY"
                        SpotY = True
                End Select
            Next

            ' Any existing file is removed first and then created fresh.
            BorraFichero(NombreFichero, "")
            FS = New FileStream(NombreFichero, FileMode.Create)
            ' Output uses code page 1252, and every data value is HTML-encoded before it is
            ' written.
            SW = New StreamWriter(FS, System.Text.Encoding.GetEncoding(1252))

            SW.WriteLine("<html>")
            SW.WriteLine("<head>")
            SW.WriteLine("<title>" & WebUtility.HtmlEncode(Titulo) & "</title>")
            SW.WriteLine("</head>")
            SW.WriteLine("<body>")
            SW.WriteLine("<H2><FONT FACE=VERDANA>" & WebUtility.HtmlEncode(Titulo) & "</FONT></H2>")
            SW.WriteLine("<font face=Verdana color=#000000>")
            SW.WriteLine("<table border=1 style=""FONT-SIZE: 10px;"">")
            SW.WriteLine("<tr bgColor=#FFC65A>")
            ' The extra leading header appears under the same condition that adds a leading cell
            ' to each row, so the columns stay aligned.
            If HayCoordenadasRC Or HayRC Then
                SW.WriteLine("<th>SEDE Catastro</th>")
            End If
            For Each oColumna In dTable.Columns
                SW.WriteLine("<th>" & WebUtility.HtmlEncode(oColumna.ColumnName) & "</th>")
            Next
            SW.WriteLine("</tr>")
            Dim oFila As DataRow
            Dim RC As String
            Dim PRC1 As String
            Dim PRC2 As String
            Dim MiColumna As DataColumn
            Dim MiX As Double
            Dim MiY As Double
            Dim Conv As Proyeccion

            For Each oFila In dTable.Rows
                If HayCoordenadasRC Or HayRC Then
                    If HayCoordenadasRC Then
                        ' A full reference is split into its first seven and next seven
                        ' characters; for example, "1234567AB1234C" gives "1234567" and "AB1234C".
                        RC = oFila(CampoTotal).ToString()
                        PRC1 = Mid(RC, 1, 7)
                        PRC2 = Mid(RC, 8, 7)
                    Else
                        ' With separate parts, the reference is their concatenation and is used
                        ' for the link text and the blank check.
                        PRC1 = oFila(CampoPTotal).ToString()
                        PRC2 = oFila(CampoPTotal2).ToString()
                        RC = PRC1 & PRC2
                    End If
                    Dim MiDel As String
                    Dim MiMun As String
                    Dim PADRC As String
                    If HayDelegacion = True Then MiDel = "&del=" & Uri.EscapeDataString(oFila(CampoDelegacion).ToString()) Else MiDel = ""
                    If HayMunicipio = True Then MiMun = "&mun=" & Uri.EscapeDataString(oFila(CampoMunicipio).ToString()) Else MiMun = ""
                    ' The charge value is padded on the left with zeros to four characters, so
                    ' "12" becomes "0012".
                    If HayCargo = True Then PADRC = "&rc3=" & Uri.EscapeDataString(oFila(CampoCargo).ToString().PadLeft(4, "0"c)) Else PADRC = ""
                    SW.WriteLine("<tr>")
                    ' A blank reference falls back to a street-view link when both coordinate
                    ' columns exist, and otherwise to an empty cell.
                    If Trim(RC) <> "" Then
                        Dim Enlace As String = "https://www1.sedecatastro.gob.es/CYCBienInmueble/OVCListaBienes.aspx?rc1=" & Uri.EscapeDataString(PRC1) & "&rc2=" & Uri.EscapeDataString(PRC2) & PADRC & MiDel & MiMun
                        ' The whole URL is HTML-encoded, so its "&" separators become "&amp;"
                        ' inside the attribute.
                        SW.WriteLine("<td NOWRAP><a href=""" & WebUtility.HtmlEncode(Enlace) & """ target=_blank>" & WebUtility.HtmlEncode(RC) & "</a></td>")
                    ElseIf SpotX And SpotY Then
                        SW.WriteLine("<td NOWRAP><a href=http://www.catastro.meh.es/esp/cartografia/vistasdecalle.html?X=" & Trim(MiStr(CDbl(oFila("COORX")))) & "&Y=" & Trim(MiStr(CDbl(oFila("COORY")))) & " target=_blank>Vinculo</a></td>")
                    Else
                        SW.WriteLine("<td NOWRAP></td>")
                    End If
                End If
                For Each MiColumna In dTable.Columns
                    ' Every column is written in table order; a DBNull value prints as an empty
                    ' cell because its ToString is empty.
                    SW.WriteLine("<td NOWRAP>" & WebUtility.HtmlEncode(oFila(MiColumna.Ordinal).ToString()) & "</td>")
                Next
                ' The geographic cells are added only when a zone was given and both coordinate
                ' columns exist.
                If huso <> 0 And SpotX And SpotY Then
                    Const MiProyeccionGoogle As String = "WGS84"
                    'Si tenemos coordenadas añadimos las geográficas
                    Conv = New Proyeccion
                    Dim MiPoint As CatObjects.Point
                    Dim MiPoint2 As CatObjects.Point
                    MiPoint = New CatObjects.Point
                    MiPoint.X = oFila("COORX")
                    MiPoint.Y = oFila("COORY")
                    ' A new converter is set up for the given zone for each row; Geograficas then
                    ' turns the projected point into WGS84 longitude and latitude values.
                    Conv.PreDefinidas(huso, True)
                    MiPoint2 = Conv.Geograficas(MiPoint, MiProyeccionGoogle)
                    MiX = MiPoint2.X
                    MiY = MiPoint2.Y
                    SW.WriteLine("<td NOWRAP>" & MiX.ToString() & "</td>")
                    SW.WriteLine("<td NOWRAP>" & MiY.ToString() & "</td>")
                End If
                SW.WriteLine("</tr>")

            Next
            SW.WriteLine("</table>")
            SW.WriteLine("</body>")
            SW.WriteLine("</html>")
            ' Closing the writer flushes its buffered text into the stream before the stream
            ' itself is closed.
            SW.Close()
            FS.Close()
            SW.Dispose()

            FS.Dispose()
            GeneraHTMLFromDT = True
        Catch ex As Exception
            ' On error, the partially written writer and stream are released, and the function
            ' returns False after reporting.
            If SW IsNot Nothing Then SW.Dispose()
            If FS IsNot Nothing Then FS.Dispose()
            ShowError("GeneraHTMLFromDT", ex, False)
        End Try
    End Function

End Module
