' Moves query results out to files: it turns a catalog recordset into a DataTable, writes
' DataTable rows as paired shape and dBASE records, and exports tables as delimited text or as a
' SpreadsheetML workbook. localGetADORecordSet builds the table, adding SHAPE and REFCAT columns
' after the source fields. SalvarRegistro and SalvarRegistroXY then read one row N each, copy
' same-named columns into the dBASE fields and write one geometry followed by one record, so shape
' and record indexes stay in step. The progress form frmPaciencia is shared state: its lower label
' shows progress and its cancel flag stops SalvarRegistro after it closes both output files.
Imports CatObjects
Partial Public Module Accesorios

#Region "escribir shape"

    ''' <summary>
    ''' Writes row N as either the polygon or its centroid point, plus its attribute record; returns
    ''' True only when both writes happen, and False on cancel or on any exception, since both paths
    ''' fall through to End Function.
    ''' </summary>
    Private Function SalvarRegistro(ByVal shape As Polygon, ByVal masaSDE As String, _
        ByVal rsClipBoard As DataTable, ByVal fishapes As ficheroShapes, _
        ByVal FiDbase As FicheroDBASE, ByVal ProyeDestino As Proyeccion, _
        ByVal ProyeUrbana As Proyeccion, ByVal ProyeRustica As Proyeccion, ByVal HayRefCat As Boolean, _
        ByVal N As Integer, ByVal nombrePcat1 As String, ByVal nombrePcat2 As String, ByVal GenerarShapePuntos As Boolean) As Boolean

        Try

            ' The progress label shows the RefCat column, or when there is none, the two given
            ' parcel columns trimmed and joined.
            If HayRefCat Then
                frmPaciencia.lblAbajo.Text = rsClipBoard.Rows(N).Item("RefCat")
            Else
                frmPaciencia.lblAbajo.Text = modCadenas.Trim(rsClipBoard.Rows(N).Item(nombrePcat1)) & modCadenas.Trim(rsClipBoard.Rows(N).Item(nombrePcat2))
            End If

            frmPaciencia.Refresh()

            ' On cancel both files are closed here and False is returned, so the caller must not
            ' call again with the same file objects.
            If frmPaciencia.G_Cancelar Then
                frmPaciencia.Hide()
                fishapes.CerrarFichero()
                FiDbase.CerrarFichero()
                Exit Try
            End If

            Dim ProyeParcela As Proyeccion

            ' The masa code length picks the source projection: 3 or 4 characters selects
            ' ProyeRustica, anything else (e.g. 5 characters or empty) selects ProyeUrbana.
            If modCadenas.Len(masaSDE) = 3 Or modCadenas.Len(masaSDE) = 4 Then
                ProyeParcela = ProyeRustica
            Else
                ProyeParcela = ProyeUrbana
            End If

            If ProyeParcela IsNot Nothing Then
                ' Is compares object identity, so conversion is skipped only when the parcel
                ' projection is the very same instance as the destination; both steps use the
                ' parcel ellipsoid, first to geographic, then to destination cartesian.
                If Not (ProyeParcela Is ProyeDestino) Then
                    'SALSADA DE PATATAS PARA AJUSTAR A LA FORMA QUE TIENE LA FUNCION "ConvierteCoordenadas"
                    shape = ProyeParcela.ShapeGeograficas(shape, ProyeParcela.Elipsoide)
                    shape = ProyeDestino.ShapeCartesianas(shape, ProyeParcela.Elipsoide)

                End If
            End If

            Dim Cols As Collection = FiDbase.Fields

            Dim f As Integer

            ' A non-SHAPE column with no dBASE field of its name (an Object or unsupported type)
            ' is skipped.
            For f = 0 To rsClipBoard.Columns.Count - 1

                ' SHAPE holds the geometry object, which goes to the shape file, not to a dBASE
                ' field.
                If modCadenas.UCase(rsClipBoard.Columns(f).ColumnName) = "SHAPE" Then Continue For

                Dim CampoDbf As dBASEField = Cols(rsClipBoard.Columns(f).ColumnName)

                ' Only the value is set here; nothing reaches disk until WriteRecord below, after
                ' the geometry.
                If CampoDbf IsNot Nothing Then CampoDbf.Value = rsClipBoard.Rows(N).Item(f)

            Next

            Dim Pu As Point


            ' Point mode stores the centroid in COORX/COORY and the projection identifier in HUSO,
            ' so the dBASE file must have those fields; polygon mode needs an AREA field instead,
            ' filled with the area of the already reprojected shape.
            If GenerarShapePuntos Then
                Pu = GeomLib.GetCentroide(shape, 0)

                Cols("COORX").value = Pu.X
                Cols("COORY").value = Pu.Y
                If ProyeParcela IsNot Nothing Then Cols("HUSO").value = ProyeParcela.Identif

            Else
                Pu = Nothing
                Cols("AREA").Value = shape.Area
            End If

            ' The geometry is written before the record so each shape index matches its dBASE
            ' record index.
            If GenerarShapePuntos Then
                fishapes.WriteShape(Pu)
            Else
                fishapes.WriteShape(shape)
            End If

            FiDbase.WriteRecord()

            Return True

        Catch ex As Exception
            ' The error is reported without rethrowing and the function returns False.
            modTrazas.ShowError("SalvarRegistro", ex, False)
        End Try

    End Function

    ''' <summary>
    ''' Builds geometry from two coordinate columns of row N. When the columns are XKM and YKM, the
    ''' values are kilometres and a 1000-unit square is made with its lower-left corner at the value
    ''' times 1000: XKM 450 and YKM 4480 give Left 450000, Bottom 4480000, Right 451000, Top
    ''' 4481000. Otherwise a point is built from the MiVal-converted values. There is no Try, so
    ''' exceptions reach the caller; every path that ends returns True, even when nothing is
    ''' written.
    ''' </summary>
    Private Function SalvarRegistroXY(ByVal CampoX As String, ByVal CampoY As String, ByRef rsClipBoard As DataTable, ByRef fishapes As ficheroShapes, ByRef FiDbase As FicheroDBASE, ByVal N As Integer) As Boolean
        Dim nGeom As Object
        ' Genera un shape como punto
        If CampoX = "XKM" And CampoY = "YKM" Then
            Dim ext As New Rectangle
            ext.Left = rsClipBoard.Rows(N).Item(CampoX) * (1000)
            ext.Bottom = rsClipBoard.Rows(N).Item(CampoY) * 1000
            ext.Right = ext.Left + 1000
            ext.Top = ext.Bottom + 1000
            nGeom = GeomShapeLib.ExtentAsPolygon(ext)
        Else
            nGeom = New Point
            nGeom.X = MiVal(rsClipBoard.Rows(N).Item(CampoX))
            nGeom.Y = MiVal(rsClipBoard.Rows(N).Item(CampoY))
            ' A Y value of zero drops the row: no shape and no record are written, keeping the two
            ' files paired.
            If nGeom.Y = 0 Then nGeom = Nothing
        End If

        If Not nGeom Is Nothing Then
            Dim Cols As Collection = FiDbase.Fields
            Dim f As Integer

            ' Same column-to-field copy as in SalvarRegistro, skipping the geometry column.
            For f = 0 To rsClipBoard.Columns.Count - 1

                If modCadenas.UCase(rsClipBoard.Columns(f).ColumnName) = "SHAPE" Then Continue For

                Dim CampoDbf As dBASEField = Cols(rsClipBoard.Columns(f).ColumnName)

                If CampoDbf IsNot Nothing Then CampoDbf.Value = rsClipBoard.Rows(N).Item(f)

            Next

            fishapes.WriteShape(nGeom)

            FiDbase.WriteRecord()

        End If

        Return True
    End Function

#End Region

#Region "extraer datos de consulta"

    ''' <summary>
    ''' Copies every record of nRecSet into a new DataTable whose schema comes from the recordset's
    ''' TableDesc plus SHAPE and REFCAT. Returns Nothing when nRecSet is Nothing; on an exception
    ''' the error is shown and whatever table was built so far is returned.
    ''' </summary>
    Private Function localGetADORecordSet(ByVal nRecSet As RecordSet) As DataTable
        Dim dtDatos As DataTable = Nothing
        Try
            ' The original label text is kept so each progress update replaces the counter instead
            ' of appending to it.
            Dim strLblAbajo As String = frmPaciencia.lblAbajo.Text

            If Not nRecSet Is Nothing Then
                Dim nTableDesc As TableDesc

                nTableDesc = nRecSet.TableDesc

                Dim nColl As New Collection
                Dim nFld As Object
                Dim i As Integer

                For i = 0 To nTableDesc.FieldCount - 1
                    nColl.Add(Trim(nTableDesc.FieldName(i)), "", "")
                Next

                ' SHAPE and REFCAT are appended after the source fields, so they are the last
                ' columns of the table.
                nColl.Add("SHAPE", "", "")
                nColl.Add("REFCAT", "", "")

                dtDatos = New DataTable

                Dim indiceColumnas As Short
                For Each nFld In nColl
                    Dim Col As DataColumn

                    ' Column types: FEATUREID and NINTERNO are Int32, SHAPE and EXTENT hold
                    ' objects, REFCAT is a string of at most 14 characters; other names are typed
                    ' from the matching source field below.
                    Select Case UCase(Trim(nFld))

                        Case "FEATUREID"

                            Col = dtDatos.Columns.Add("FEATUREID", Type.GetType("System.Int32"))

                        Case "NINTERNO"
                            Col = dtDatos.Columns.Add("NINTERNO", Type.GetType("System.Int32"))

                        Case "SHAPE", "EXTENT"

                            Col = dtDatos.Columns.Add(UCase(Trim(nFld)), Type.GetType("System.Object"))

                        Case "REFCAT"

                            Col = dtDatos.Columns.Add(UCase(Trim(nFld)), Type.GetType("System.String"))
                            Col.MaxLength = 14

                        Case Else

                            Dim encontrado As Boolean = False
                            ' The source field is found by a case- and space-insensitive name
                            ' match; only the first match is used.
                            For indiceColumnas = 0 To nTableDesc.FieldCount - 1

                                If UCase(Trim(nTableDesc.FieldName(indiceColumnas))) = UCase(Trim(nFld)) Then
                                    encontrado = True

                                    ' Only integer, real and varchar source fields get a column; a
                                    ' field of any other type is left out of the table.
                                    Select Case nTableDesc.FieldType(indiceColumnas)
                                        Case FieldTypeConstants.adInteger
                                            Col = dtDatos.Columns.Add(nTableDesc.FieldName(indiceColumnas), Type.GetType("System.Int32"))
                                        Case FieldTypeConstants.adReal
                                            ' A real field shorter than 7 becomes Single, longer
                                            ' becomes Double; e.g. length 6 gives Single and
                                            ' length 8 gives Double.
                                            If nTableDesc.FieldLength(indiceColumnas) < 7 Then
                                                Col = dtDatos.Columns.Add(nTableDesc.FieldName(indiceColumnas), Type.GetType("System.Single"))
                                            Else
                                                Col = dtDatos.Columns.Add(nTableDesc.FieldName(indiceColumnas), Type.GetType("System.Double"))
                                            End If
                                        Case FieldTypeConstants.adVarChar
                                            Col = dtDatos.Columns.Add(nTableDesc.FieldName(indiceColumnas), Type.GetType("System.String"))
                                            ' The string column inherits the source length, so
                                            ' longer values would be rejected by the DataTable.
                                            Col.MaxLength = nTableDesc.FieldLength(indiceColumnas)
                                    End Select
                                    Exit For
                                End If
                            Next

                    End Select

                Next

                Dim refcat As String
                Dim refant As Integer = -1

                ' Ya tenemos la estructura del dataTable
                Dim i1 As Integer = 0
                Dim i2 As Integer = 0
                Dim i3 As Integer = 0

                ' i3 counts rows added; because rows are only appended, i3 is always the index of
                ' the row just added.
                Do Until (nRecSet.EOF)
                    frmPaciencia.lblAbajo.Text = strLblAbajo & " Registros tratados: " & i3
                    frmPaciencia.Refresh()
                    Application.DoEvents()
                    Dim Anadir As Boolean = True

                    If Anadir Then
                        dtDatos.Rows.Add()

                        Dim j As Short

                        For j = 0 To dtDatos.Columns.Count - 1

                            Select Case (UCase(dtDatos.Columns.Item(j).ColumnName))

                                Case "FEATUREID"
                                    dtDatos.Rows(i3).Item(j) = nRecSet.fields.Item("FeatureID").Value
                                Case "SHAPE"
                                    dtDatos.Rows(i3).Item(j) = nRecSet.fields.Item("SHAPE").Value
                                Case "REFCAT"
                                    ' For Tipo R or X the reference is the sector name from
                                    ' NombreRuSector (with "?" as its last argument) followed by
                                    ' Masa and Parcela; otherwise it is Masa, Parcela and Hoja.
                                    ' Either way it is cut to 14 characters to fit the column.
                                    If nRecSet.ValorCampo("Tipo") = "R" Or nRecSet.ValorCampo("Tipo") = "X" Then
                                        Dim Deleg As Integer = nRecSet.ValorCampo("Delegacio")
                                        Dim Muni As Integer = nRecSet.ValorCampo("Municipio")
                                        dtDatos.Rows(i3).Item(j) = modCadenas.Left(ConsultaAlfa.NombreRuSector(nRecSet.ValorCampo("Delegacio"), nRecSet.ValorCampo("Municipio"), nRecSet.ValorCampo("Hoja"), "?") & nRecSet.ValorCampo("Masa") & nRecSet.ValorCampo("Parcela"), 14)
                                    Else
                                        dtDatos.Rows(i3).Item(j) = modCadenas.Left(nRecSet.ValorCampo("Masa") & nRecSet.ValorCampo("Parcela") & nRecSet.ValorCampo("Hoja"), 14)
                                    End If
                                Case Else

                                    ' DBNull source values are not assigned, so the cell keeps its
                                    ' default.
                                    If Not System.DBNull.Value.Equals(nRecSet.fields.Item(dtDatos.Columns(j).ColumnName).Value) Then
                                        dtDatos.Rows(i3).Item(j) = nRecSet.fields.Item(dtDatos.Columns(j).ColumnName).Value
                                    End If

                            End Select

                        Next

                        i3 += 1
                    End If
                    Dim prevfeature As Integer
                    ' The FeatureID is remembered before moving so that a MoveNext that lands on
                    ' the same feature again can be reported to the user.
                    prevfeature = nRecSet.ValorCampo("FeatureID")
                    nRecSet.MoveNext()
                    If Not nRecSet.EOF Then
                        If nRecSet.ValorCampo("FeatureID") = prevfeature Then
                            MessageBox.Show("Error: programa embuclado.")
                        End If
                    End If
                Loop

            End If

        Catch
            ' The exception object is not passed, so the report carries only the routine name.
            ShowError("localGetAdoRecordset", Nothing, False)
        End Try

        Return dtDatos
    End Function
#End Region

#Region "Generar excel"


    ''' <summary>
    ''' Writes dtDatos as text with a header line of column names and one line per row, using
    ''' semicolons for a .csv path and tabs for any other. The old file is deleted first and the
    ''' text is encoded as Windows-1252. Returns True on success; on an exception the writer is
    ''' closed and False is returned.
    ''' </summary>
    Public Function generaExcelViejo(ByVal ruta As String, ByRef dtDatos As DataTable) As Boolean
        Dim tsw As System.IO.StreamWriter
        Try

            Dim separador As Char
            If GetExtension(ruta).ToUpper = "CSV" Then
                separador = ";"
            Else
                separador = ControlChars.Tab
            End If

            BorraFichero(ruta, "")
            tsw = New System.IO.StreamWriter(ruta, False, System.Text.Encoding.GetEncoding(1252))
            Dim strFila As String = ""

            Dim k As Integer
            For k = 0 To dtDatos.Columns.Count - 1
                strFila = strFila & dtDatos.Columns.Item(k).ColumnName & separador
            Next

            ' Drops the trailing separator; with no columns the string is empty, Remove throws and
            ' the function returns False.
            strFila = strFila.Remove(strFila.Length - 1, 1)

            tsw.WriteLine(strFila)
            strFila = ""

            'Escribimos los datos

            Dim j As Integer
            For j = 0 To dtDatos.Rows.Count - 1
                For k = 0 To dtDatos.Columns.Count - 1
                    With dtDatos.Rows(j)

                        ' A value containing the separator has each separator replaced by "#" so
                        ' the columns do not shift; e.g. "A;B" in a CSV becomes "A#B".
                        If Not IsNull(.Item(k)) AndAlso InStr(.Item(k), separador, General.CompareMethod.Binary) > 0 Then
                            strFila = strFila & Replace(.Item(k), separador, "#", 1, -1, 0) & separador
                        Else
                            strFila = strFila & .Item(k) & separador
                        End If

                    End With
                Next

                strFila = strFila.Remove(strFila.Length - 1, 1)
                strFila = modCadenas.Trim(strFila)
                tsw.WriteLine(strFila)

                strFila = ""
            Next
            tsw.Close()
            Return True
        Catch ex As Exception
            If tsw IsNot Nothing Then tsw.Close()
        End Try


    End Function

    ''' <summary>
    ''' Writes the grid as an XML spreadsheet: fixed header styles, one Interior style per collected
    ''' background colour, then a header row of column names and one row per grid row. Any path not
    ''' ending in XML is changed to .xml and the user is told. Returns True on success, False after
    ''' closing the writer on an exception.
    ''' </summary>
    Public Function generaXLSDataGrid(ByVal ruta As String, ByRef dtGridView As DataGridView) As Boolean
        Dim tsw As System.IO.StreamWriter

        Try

            If UCase(Right(ruta, 3)) <> "XML" Then
                ruta = System.IO.Path.ChangeExtension(ruta, "xml")
                MessageBox.Show("Solo se pueden generar XML", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            BorraFichero(ruta, "")

            tsw = New System.IO.StreamWriter(ruta, False, System.Text.Encoding.GetEncoding(1252))

            tsw.WriteLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
            tsw.WriteLine("<?mso-application progid=""Excel.Sheet""?>")

            tsw.WriteLine("<Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet""")
            tsw.WriteLine(" xmlns:o=""urn:schemas-microsoft-com:office:office""")
            tsw.WriteLine(" xmlns:x=""urn:schemas-microsoft-com:office:excel""")
            tsw.WriteLine(" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""")
            tsw.WriteLine(" xmlns:c=""urn:schemas-microsoft-com:office:component:spreadsheet""")
            tsw.WriteLine(" xmlns:html=""http://www.w3.org/TR/REC-html40""")
            tsw.WriteLine(" xmlns:x2=""http://schemas.microsoft.com/office/excel/2003/xml""")
            tsw.WriteLine(" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")
            tsw.WriteLine(" <DocumentProperties xmlns=""urn:schemas-microsoft-com:office:office"">")
            tsw.WriteLine("  <Version>11.9999</Version>")
            tsw.WriteLine(" </DocumentProperties>")
            tsw.WriteLine(" <OfficeDocumentSettings xmlns=""urn:schemas-microsoft-com:office:office"">")
            tsw.WriteLine("  <Colors>")
            tsw.WriteLine("   <Color>")
            tsw.WriteLine("    <Index>3</Index>")
            tsw.WriteLine("    <RGB>#C0C0C0</RGB>")
            tsw.WriteLine("   </Color>")
            tsw.WriteLine("   <Color>")
            tsw.WriteLine("    <Index>4</Index>")
            tsw.WriteLine("    <RGB>#FF0000</RGB>")
            tsw.WriteLine("   </Color>")
            tsw.WriteLine("  </Colors>")
            tsw.WriteLine(" </OfficeDocumentSettings>")
            tsw.WriteLine(" <Styles>")
            tsw.WriteLine("  <Style ss:ID=""Default"" ss:Name=""Normal"">")
            tsw.WriteLine("   <Alignment ss:Vertical=""Bottom""/>")
            tsw.WriteLine("   <Borders/>")
            tsw.WriteLine("   <Font/>")
            tsw.WriteLine("   <Interior/>")
            tsw.WriteLine("   <NumberFormat/>")
            tsw.WriteLine("   <Protection/>")
            tsw.WriteLine("  </Style>")
            tsw.WriteLine("  <Style ss:ID=""s21"" ss:Name=""Default"">")
            tsw.WriteLine("  </Style>")
            tsw.WriteLine("  <Style ss:ID=""s26"" ss:Name=""Excel Built-in Normal"">")
            tsw.WriteLine("   <Font ss:FontName=""Arial1""/>")
            tsw.WriteLine("   <NumberFormat ss:Format=""Fixed""/>")
            tsw.WriteLine("  </Style>")
            tsw.WriteLine("  <Style ss:ID=""s32"" ss:Parent=""s26"">")
            tsw.WriteLine("   <Borders>")
            tsw.WriteLine("    <Border ss:Position=""Bottom"" ss:LineStyle=""Continuous"" ss:Weight=""1""/>")
            tsw.WriteLine("    <Border ss:Position=""Left"" ss:LineStyle=""Continuous"" ss:Weight=""1""/>")
            tsw.WriteLine("    <Border ss:Position=""Right"" ss:LineStyle=""Continuous"" ss:Weight=""1""/>")
            tsw.WriteLine("    <Border ss:Position=""Top"" ss:LineStyle=""Continuous"" ss:Weight=""1""/>")
            tsw.WriteLine("   </Borders>")
            tsw.WriteLine("   <Font ss:FontName=""Arial1""/>")
            tsw.WriteLine("   <Interior ss:Color=""#E0E0E0"" ss:Pattern=""Solid""/>")
            tsw.WriteLine("   <NumberFormat ss:Format=""Fixed""/>")
            tsw.WriteLine("  </Style>")

            ' En lugar de pintar sin parar y con filtro generamos unos estilos y luego pintamos referenciando el estilo

            Dim Strs As New Strings
            Dim vRow As DataGridViewRow
            ' Each cell's background is reduced to an uppercase RRGGBB string, e.g. R 255, G 8, B
            ' 0 gives "FF0800"; a colour named "0" (no colour set) falls back to the grid's
            ' default background.
            For Each vRow In dtGridView.Rows
                Dim indiceColumnas As Integer
                Dim ColorFondo As String
                For indiceColumnas = 0 To vRow.Cells.Count - 1
                    If vRow.Cells(indiceColumnas).Style.BackColor.Name <> "0" Then
                        ColorFondo = (Hex(vRow.Cells(indiceColumnas).Style.BackColor.R).PadLeft(2, "0") & Hex(vRow.Cells(indiceColumnas).Style.BackColor.G).PadLeft(2, "0") & Hex(vRow.Cells(indiceColumnas).Style.BackColor.B).PadLeft(2, "0")).ToUpper
                    Else
                        ColorFondo = (Hex(dtGridView.DefaultCellStyle.BackColor.R).PadLeft(2, "0") & Hex(dtGridView.DefaultCellStyle.BackColor.G).PadLeft(2, "0") & Hex(dtGridView.DefaultCellStyle.BackColor.B).PadLeft(2, "0")).ToUpper
                    End If
                    Strs.Add(ColorFondo)
                Next
            Next

            Dim p As Integer
            Dim Cols As New Collection
            For p = 0 To Strs.Count - 1
                tsw.WriteLine("  <Style ss:ID=""c" & p & """ ss:Name=""Color" & p & """>")
                tsw.WriteLine("   <Interior ss:Color=""#" & Strs(p) & """ ss:Pattern=""Solid""/>")
                tsw.WriteLine("  </Style>")
                ' Cols maps each colour string to its style ID c0, c1 and so on, so the data rows
                ' below can refer to a style by colour.
                Cols.Add("c" & p, Strs(p), "")
            Next


            tsw.WriteLine(" </Styles>")
            tsw.WriteLine(" <Worksheet ss:Name=""Hoja1"">")

            ' The expanded counts are limits declared to the spreadsheet and must cover the header
            ' row plus every data row and every column.
            Dim rowCount As Integer = dtGridView.RowCount + 2
            Dim columnCount As Integer = dtGridView.ColumnCount + 1


            tsw.WriteLine("  <Table ss:ExpandedColumnCount=""" & columnCount & """ ss:ExpandedRowCount=""" & rowCount & """ x:FullColumns=""1""")
            tsw.WriteLine("   x:FullRows=""1"" ss:StyleID=""s21"" ss:DefaultColumnWidth=""60"">")
            tsw.WriteLine("   <Column ss:StyleID=""s21"" ss:Width=""59.25""/>")
            tsw.WriteLine("   <Row ss:AutoFitHeight=""0"">")
            ' Escribimos las cabeceras de columna
            Dim Cel As DataGridViewColumn
            For Each Cel In dtGridView.Columns
                ' Headers use the column Name, not its header text, with the grey, bordered s32
                ' style.
                tsw.WriteLine("    <Cell ss:StyleID=""s32""><Data ss:Type=""String"">" & Cel.Name & "</Data></Cell>")
            Next
            tsw.WriteLine("   </Row>")

            Dim vRow3 As DataGridViewRow

            ' Escribimos las filas de datos
            For Each vRow3 In dtGridView.Rows
                Dim nstyle As String = ""
                tsw.WriteLine("   <Row ss:AutoFitHeight=""0"">")

                For Each col3 As DataGridViewColumn In dtGridView.Columns
                    Dim xml2 As String
                    Dim Color2 As String
                    Color2 = (Hex(vRow3.Cells(col3.Name).Style.BackColor.R).PadLeft(2, "0") & Hex(vRow3.Cells(col3.Name).Style.BackColor.G).PadLeft(2, "0") & Hex(vRow3.Cells(col3.Name).Style.BackColor.B).PadLeft(2, "0"))
                    ' The same colour rule as in the style pass is applied, so the lookup key
                    ' matches a key stored in Cols.
                    If vRow3.Cells(col3.Name).Style.BackColor.Name = "0" Then
                        Color2 = (Hex(dtGridView.DefaultCellStyle.BackColor.R).PadLeft(2, "0") & Hex(dtGridView.DefaultCellStyle.BackColor.G).PadLeft(2, "0") & Hex(dtGridView.DefaultCellStyle.BackColor.B).PadLeft(2, "0")).ToUpper
                    End If
                    If Cols.Item(Color2) <> "" Then
                        nstyle = " ss:" & "StyleID=""" & Cols.Item(Color2) & """"
                    End If

                    ' Only these type names are written as Number, with null or Nothing becoming
                    ' "0"; every other type, including Single and Decimal, is written as String.
                    Select Case col3.ValueType.FullName
                        Case "System.Int16", "System.Int32", "System.Integer", "System.Double", "System.Int64"
                            xml2 = "Number"

                            Dim valor3 As String
                            If IsDBNull(vRow3.Cells(col3.Name).Value) Then
                                valor3 = "0"
                            Else
                                If vRow3.Cells(col3.Name).Value Is Nothing Then
                                    valor3 = "0"
                                Else
                                    valor3 = MiStr(vRow3.Cells(col3.Name).Value).Trim
                                End If
                            End If

                            tsw.WriteLine("    <Cell" & nstyle & "><Data ss:Type=""" & xml2 & """>" & valor3 & "</Data></Cell>")
                        Case Else
                            Dim valor4 As String

                            If IsDBNull(vRow3.Cells(col3.Name).Value) Then
                                valor4 = ""
                            Else
                                If vRow3.Cells(col3.Name).Value Is Nothing Then
                                    valor4 = ""
                                Else
                                    If vRow3.Cells(col3.Name).Value.ToString.Trim = "" Then
                                        valor4 = ""
                                    Else
                                        valor4 = Trim(vRow3.Cells(col3.Name).Value)
                                    End If
                                End If
                            End If

                            ' Ampersands are escaped while angle brackets are removed, not
                            ' escaped; e.g. "a<b & c" becomes "ab &amp; c".
                            valor4 = valor4.Replace("&", "&amp;")
                            valor4 = valor4.Replace("<", "")
                            valor4 = valor4.Replace(">", "")

                            xml2 = "String"
                            tsw.WriteLine("    <Cell" & nstyle & "><Data ss:Type=""" & xml2 & """>" & valor4 & "</Data></Cell>")

                    End Select

                Next

                tsw.WriteLine("   </Row>")

            Next

            tsw.WriteLine("  </Table>")
            tsw.WriteLine(" </Worksheet>")

            tsw.WriteLine("</Workbook>")

            ' The closing tags must all be written before Close, or the workbook is not
            ' well-formed XML.
            tsw.Close()
            Return True
        Catch ex As Exception
            If tsw IsNot Nothing Then tsw.Close()
        End Try


    End Function

#End Region


End Module
