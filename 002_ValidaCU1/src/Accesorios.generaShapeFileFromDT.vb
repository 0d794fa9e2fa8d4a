' Writes the rows of a DataTable to a shapefile set (SHP, SHX, DBF and PRJ). Geometry comes either
' from coordinate columns already in the table, through SalvarRegistroXY, or, by default, from the
' parcel found in the PARCELA layer for each row's cadastral reference, through SalvarRegistro.
' The column names first decide the mode and the key fields. In lookup mode, urban and rustic
' references are then counted per delegation and municipality, and those counts decide whether a
' municipality's parcels are loaded once into a sorted buffer or queried one reference at a time.
' Projections are reread from the MAPA table each time the delegation or municipality changes, and
' rows whose reference finds no parcel are copied into dtErroneos.
Option Explicit On

Imports System
Imports System.IO
Imports System.IO.Compression

Imports CatObjects
Imports Proj4Net


Partial Public Module Accesorios


    ''' <summary>
    ''' Returns True only after every row has been processed and the PRJ written. Every Exit
    ''' Function and every caught exception leaves the default False. dtErroneos is always replaced
    ''' by an empty copy of dtDatos' schema. HusoDestino is passed by value and is used as a working
    ''' variable, so 0 means "take the zone from the first municipality's MAPA rows".
    ''' </summary>
    Public Function generaShapeFileFromDT(rutaShape As String, ByRef dtDatos As DataTable, ByRef dtErroneos As DataTable, HusoDestino As Integer,
                                          GenerarShapePuntos As Boolean) As Boolean
        Dim shpAbierto As ficheroShapes = Nothing
        Dim dbfAbierto As FicheroDBASE = Nothing
        Try
            Dim campoPcat1 As String
            Dim CampoPcat2 As String
            ' Row-count threshold for asking for a municipality code when the table has no
            ' municipality column. The test below compares Rows.Count - 1, so a table of 10001
            ' rows passes without a prompt and one of 10002 rows triggers it.
            Dim MAXNUMREG As Object = 10000
            If rutaShape = "" Then
                MessageBox.Show("Debe indicar el nombre del shapefile de salida")
                Exit Function
            End If

            ' dT starts as the caller's table and is later reassigned to the sorted table returned
            ' by OrdenaDataTable. The dtDatos reference itself is never reassigned.
            Dim dT As System.Data.DataTable = dtDatos
            'copia la estructura del datatable para los erroneos
            dtErroneos = dtDatos.Clone

            Dim i As Integer
            Dim existeXkm As Boolean
            Dim existeYkm As Boolean


            Dim campoXkm As String = ""
            Dim campoYkm As String = ""
            Dim municipio As String = ""
            ' Looks for coordinate columns named X, COORX or XKM and Y, COORY or YKM, comparing
            ' names case-insensitively. The chosen name is stored upper-cased.
            For i = 0 To dT.Columns.Count - 1
                Select Case UCase(dT.Columns(i).ColumnName)
                    Case "X", "COORX", "XKM"
                        existeXkm = True

                        ' An XKM column is taken only when no field was chosen earlier, while X or
                        ' COORX always replaces the earlier choice. A later XKM column still sets
                        ' existeXkm to True without checking its own values.
                        If UCase(dT.Columns(i).ColumnName) <> "XKM" Or campoXkm = "" Then
                            campoXkm = UCase(dT.Columns(i).ColumnName)
                            ' A coordinate column counts as usable only if MiVal reads its first
                            ' row as non-zero, so a table whose first row has a zero X disables
                            ' coordinate mode. An empty table skips this check.
                            If dT.Rows.Count > 0 AndAlso MiVal(CStr(nvl(dT.Rows(0)(i), ""))) = 0 Then
                                existeXkm = False
                            End If
                        End If
                    Case "Y", "COORY", "YKM"
                        existeYkm = True

                        If UCase(dT.Columns(i).ColumnName) <> "YKM" Or campoYkm = "" Then
                            campoYkm = UCase(dT.Columns(i).ColumnName)
                            If dT.Rows.Count > 0 AndAlso MiVal(CStr(nvl(dT.Rows(0)(i), ""))) = 0 Then
                                existeYkm = False
                            End If
                        End If
                    Case Else
                End Select
            Next

            Dim resp As DialogResult
            ' Yes draws geometry from the coordinate columns, No goes to the cartography lookup,
            ' and Cancel leaves with False before any file is touched.
            If existeXkm And existeYkm Then
                resp = MessageBox.Show("Existen los campos " & campoXkm & " y " & campoYkm & Environment.NewLine & "¿Desea generar el shapefile con dichos campos en lugar de buscar las referencias en cartografía?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
                If resp = DialogResult.Cancel Then Exit Function
            Else
                ' Without both coordinate columns, the cartography lookup is the only mode.
                resp = DialogResult.No
            End If

            Dim existeDeleg As Boolean
            Dim CampoDeleg As String = ""

            Dim campoMun As String = ""

            Dim existeMuni As Boolean
            Dim existeRefCat As Boolean
            Dim existePcat1y2 As Boolean

            campoPcat1 = ""
            CampoPcat2 = ""
            Dim Deleg As String
            Dim MUN As String

            ' Per-municipality counts of urban (Contador) and rustic (ContadorRUST) references,
            ' indexed by delegation code and then municipality code.
            Dim Contador(,) As Integer
            Dim ContadorRUST(,) As Integer
            ' ReDim gives indices 0..65 and 0..910. A delegation or municipality code outside
            ' those ranges throws IndexOutOfRangeException, which the Catch turns into a False
            ' result.
            ReDim Contador(65, 910)
            ReDim ContadorRUST(65, 910)

            Dim LayerParcela As CatObjects.MapLayer = Nothing

            'Miramos si tiene el DELEGACIO y MUNICIPIO
            If resp = DialogResult.No Then
                ' The connection is made sure of before the PARCELARIO layer's PARCELA table is
                ' taken. Every parcel search below goes through LayerParcela.
                G_Paquete.AseguraConexion()
                Dim mcapa As Capa = G_Paquete.Capas("PARCELARIO")
                LayerParcela = mcapa.Tablas("PARCELA")

                existeDeleg = False
                existeMuni = False
                existeRefCat = False
                existePcat1y2 = False


                ' Finds the delegation, municipality and reference columns. If several names
                ' match, the last column wins. existePcat1y2 becomes True as soon as either half
                ' of the split reference is found.
                For i = 0 To dT.Columns.Count - 1
                    If UCase(dT.Columns(i).ColumnName) = "DELEGACIO" Or UCase(dT.Columns(i).ColumnName) = "DELEGACION" Then
                        existeDeleg = True
                        CampoDeleg = dT.Columns(i).ColumnName
                    End If
                    If UCase(dT.Columns(i).ColumnName) = "MUNICIPIO" Or UCase(dT.Columns(i).ColumnName) = "MUNICIPI" Then
                        existeMuni = True
                        campoMun = dT.Columns(i).ColumnName
                    End If
                    If UCase(dT.Columns(i).ColumnName) = "REFCAT" Then
                        existeRefCat = True
                    End If
                    If UCase(dT.Columns(i).ColumnName) = "PCAT1" Or
                        UCase(dT.Columns(i).ColumnName) = "PCATAST1" Or UCase(dT.Columns(i).ColumnName) = "PCATASTRAL1" Then
                        existePcat1y2 = True
                        campoPcat1 = dT.Columns(i).ColumnName
                    End If
                    If UCase(dT.Columns(i).ColumnName) = "PCAT2" Or
                        UCase(dT.Columns(i).ColumnName) = "PCATAST2" Or UCase(dT.Columns(i).ColumnName) = "PCATASTRAL2" Then
                        existePcat1y2 = True
                        CampoPcat2 = dT.Columns(i).ColumnName
                    End If

                Next

                ' At least one kind of cadastral reference column is required. Otherwise the
                ' function leaves before the progress form or any output file is created.
                If existeRefCat = False And existePcat1y2 = False Then
                    MessageBox.Show("El DBF proporcionado no esta conforme a norma.")
                    Exit Function
                End If

                Dim mMunicipios As New CatObjects.Strings
                If existeMuni Then
                    ' Counting pass over all rows. The counts later decide whether a municipality
                    ' is buffered whole (more than 1000 of either kind) and which parcel types to
                    ' load.
                    For i = 0 To dT.Rows.Count - 1
                        If existeDeleg Then
                            Deleg = dT.Rows(i)(CampoDeleg).ToString()
                        End If
                        ' With no delegation column, Deleg is never overwritten, so the default
                        ' delegation set on the first row is kept for all rows. An empty value in
                        ' an existing column also falls back to the default.
                        If Deleg = "" Then Deleg = CStr(G_Paquete.Delegacion)
                        MUN = dT.Rows(i)(campoMun).ToString()
                        ' Inside this branch existeMuni is True, so only rows whose municipality
                        ' value is positive are counted. Rows with zero or non-numeric codes are
                        ' left out.
                        If Val(MUN) > 0 Or Not existeMuni Then
                            mMunicipios.Add(MUN)
                            If existeRefCat Then
                                ' Only a RefCat of exactly 14 characters after trimming is
                                ' counted. Its first 7 and last 7 characters are passed to
                                ' EsRustica as the two halves.
                                If Len(Trim(CStr(dT.Rows(i)("RefCat")))) = 14 Then
                                    If EsRustica(Left(CStr(dT.Rows(i)("RefCat")), 7), Right(CStr(dT.Rows(i)("RefCat")), 7)) Then
                                        ContadorRUST(CInt(Deleg), CInt(MUN)) += 1
                                    Else
                                        Contador(CInt(Deleg), CInt(MUN)) += 1
                                    End If
                                End If
                            Else
                                If existePcat1y2 Then
                                    Dim pcat1 As String = RTrim(CStr(dT.Rows(i)(campoPcat1)))
                                    Dim pcat2 As String = RTrim(CStr(dT.Rows(i)(CampoPcat2)))
                                    If EsRustica(pcat1, pcat2) Then
                                        ContadorRUST(CInt(Deleg), CInt(MUN)) += 1
                                    Else
                                        Contador(CInt(Deleg), CInt(MUN)) += 1
                                    End If
                                End If

                            End If

                        End If
                    Next
                Else

                    'Si no existe el campo Municipio
                    If dT.Rows.Count - 1 > MAXNUMREG Then
                        ' Reached only for more than 10001 rows without a municipality column. Any
                        ' answer that Val reads as 0, including an empty or cancelled input, stops
                        ' the export.
                        municipio = InputBox("Hay demasiados registros y no existe el campo municipio." & Environment.NewLine & "Introduzca el código de municipio para continuar", "Falta código de municipio", "0")
                        If Val(municipio) = 0 Then
                            MessageBox.Show("No se ha especificado municipio")
                            Exit Function
                        End If
                        ' Entering -999 skips the counting and leaves municipio empty. munAPintar
                        ' then evaluates to 0 later, so every row is looked up individually.
                        If Val(municipio) = -999 Then
                            municipio = ""
                        Else
                            mMunicipios.Add(municipio)
                            For i = 0 To dT.Rows.Count - 1
                                If existeRefCat Then
                                    If Len(Trim(CStr(dT.Rows(i)("RefCat")))) = 14 Then
                                        If EsRustica(Left(CStr(dT.Rows(i)("RefCat")), 7), Right(CStr(dT.Rows(i)("RefCat")), 7)) Then
                                            ' With no municipality column, every count is charged
                                            ' to the default delegation and the typed municipality
                                            ' code.
                                            ContadorRUST(G_Paquete.Delegacion, CInt(Val(municipio))) += 1
                                        Else
                                            Contador(G_Paquete.Delegacion, CInt(Val(municipio))) += 1
                                        End If
                                    End If
                                Else
                                    If existePcat1y2 Then

                                        If EsRustica(CStr(dT.Rows(i)(campoPcat1)), CStr(dT.Rows(i)(CampoPcat2))) Then
                                            ContadorRUST(G_Paquete.Delegacion, CInt(Val(municipio))) += 1
                                        Else
                                            Contador(G_Paquete.Delegacion, CInt(Val(municipio))) += 1
                                        End If

                                    End If

                                End If
                            Next

                        End If
                    Else
                        'Existen pocos registros

                    End If
                End If

            End If


            ' The progress form is shown only from here on. Earlier exits never need to hide it.
            frmPaciencia.Show()
            frmPaciencia.btnCancelar.Visible = True
            frmPaciencia.lblArriba.Text = "Salvando a shapefile"
            frmPaciencia.lblAbajo.Text = "Escribiendo..."



            Dim nombreShape As String = NoExten(rutaShape)
            Dim shp As New ficheroShapes
            Dim dbf As New FicheroDBASE

            Dim campos As CatObjects.Collection = dbf.Fields

            Dim campo As dBASEField


            ' Maps each column's .NET type to a dBASE field. Floating types become N(10,2),
            ' integer types N(10,0), DateTime C(25) and String C. Object columns and any other
            ' type are left out of the DBF.
            For i = 0 To dT.Columns.Count - 1
                campo = New dBASEField
                campo.FieldName = dT.Columns(i).ColumnName
                Select Case UCase(dT.Columns(i).DataType.Name)
                    Case "DOUBLE", "SINGLE", "DECIMAL"
                        campo.FieldType = "N"
                        campo.Fieldlen = 10
                        campo.FieldDec = 2
                    Case "INT32", "INT16", "INT64"
                        campo.FieldType = "N"
                        campo.Fieldlen = 10
                        campo.FieldDec = 0
                    Case "STRING"
                        campo.FieldType = "C"
                        campo.Fieldlen = dT.Columns(i).MaxLength
                        ' When MaxLength gives no width (0 or -1), the width becomes the longest
                        ' value in the column, with a minimum of 1. For example, values "AB" and
                        ' "ABCDE" give width 5, and a column of only empty values gives width 1.
                        If campo.Fieldlen <= 0 Then
                            Dim maxL As Integer = campo.Fieldlen
                            If maxL < 1 Then
                                maxL = 1
                            End If
                            For Each row As DataRow In dT.Rows
                                If Len(CStr(nvl(row(i), ""))) > maxL Then
                                    maxL = Len(CStr(row(i)))
                                End If
                            Next
                            campo.Fieldlen = maxL
                        End If
                        campo.FieldDec = 0
                    Case "DATETIME"
                        campo.FieldType = "C"
                        campo.Fieldlen = 25
                        campo.FieldDec = 0
                    Case "OBJECT"
                        campo = Nothing
                    Case Else
                        MessageBox.Show("Hay un campo que no se transforma, por tipo extraño: " & dT.Columns(i).ColumnName & " Tipo=" & dT.Columns(i).DataType.Name)

                        campo = Nothing
                End Select
                If campo IsNot Nothing Then
                    If GenerarShapePuntos Then
                        ' In point mode, the source COORX, COORY and HUSO columns are dropped
                        ' because fixed-width fields with those names are appended after the loop.
                        If UCase(dT.Columns(i).ColumnName) <> "COORX" And UCase(dT.Columns(i).ColumnName) <> "COORY" And UCase(dT.Columns(i).ColumnName) <> "HUSO" Then
                            campos.Add(campo, dT.Columns(i).ColumnName, "")
                        End If
                    Else
                        ' In polygon mode, AREA and SHAPE are dropped. AREA is appended afterwards
                        ' as N(10,0).
                        If UCase(dT.Columns(i).ColumnName) <> "AREA" And UCase(dT.Columns(i).ColumnName) <> "SHAPE" Then
                            campos.Add(campo, dT.Columns(i).ColumnName, "")
                        End If
                    End If
                End If
            Next
            If GenerarShapePuntos Then
                campo = New dBASEField
                campo.FieldName = "COORX"
                campo.FieldType = "N"
                campo.Fieldlen = 8
                campo.FieldDec = 0
                campos.Add(campo, campo.FieldName, "")
                campo = New dBASEField
                campo.FieldName = "COORY"
                campo.FieldType = "N"
                campo.Fieldlen = 9
                campo.FieldDec = 0
                campos.Add(campo, campo.FieldName, "")
                campo = New dBASEField
                campo.FieldName = "HUSO"
                campo.FieldType = "N"
                campo.Fieldlen = 5
                campo.FieldDec = 0
                campos.Add(campo, campo.FieldName, "")
            Else
                campo = New dBASEField
                campo.FieldName = "AREA"
                campo.FieldType = "N"
                campo.Fieldlen = 10
                campo.FieldDec = 0
                campos.Add(campo, campo.FieldName, "")

            End If

            ' DELEGACIO and MUNICIPIO are appended when the input lacks them and are filled from
            ' the matched parcel record before each save. existeDeleg and existeMuni are only set
            ' in lookup mode, so in coordinate mode both fields are always appended.
            If existeDeleg = False Then
                campo = New dBASEField
                campo.FieldName = "DELEGACIO"
                campo.FieldType = "N"
                campo.Fieldlen = 2
                campo.FieldDec = 0
                campos.Add(campo, campo.FieldName, "")
            End If

            If existeMuni = False Then
                campo = New dBASEField
                campo.FieldName = "MUNICIPIO"
                campo.FieldType = "N"
                campo.Fieldlen = 3
                campo.FieldDec = 0
                campos.Add(campo, campo.FieldName, "")
            End If

            ' Clears any previous output with the same base name, including the SBN/SBX index
            ' files. File.Delete raises no error when a file does not exist.
            File.Delete(nombreShape & ".DBF")
            File.Delete(nombreShape & ".SBN")
            File.Delete(nombreShape & ".SBX")
            File.Delete(nombreShape & ".SHP")
            File.Delete(nombreShape & ".SHX")
            File.Delete(nombreShape & ".PRJ")


            shp.NombreFicheroShapes = nombreShape & ".SHP"
            shp.NombreFicheroIndex = nombreShape & ".SHX"
            ' The shape type is set to polygon whatever GenerarShapePuntos says.
            shp.TipoShape = ShapeTypeConstants.moShapeTypePolygon
            shp.AbrirFicheroEscritura()
            ' The open writers are recorded immediately so that the Finally block can close them
            ' if anything below throws.
            shpAbierto = shp
            dbf.NombreFichero = nombreShape & ".DBF"
            dbf.AbrirFicheroEscritura()
            dbfAbierto = dbf

            ' Sorting by municipality keeps each municipality's rows together, so the cached
            ' projections and parcel buffer are reloaded once per municipality instead of on every
            ' change. In coordinate mode none of these flags is set and the table keeps its order.
            If existeMuni And existeRefCat Then
                dT = OrdenaDataTable(dT, campoMun & ", REFCAT")
            ElseIf existeMuni And existePcat1y2 Then
                dT = OrdenaDataTable(dT, campoMun & "," & campoPcat1 & "," & CampoPcat2)
            ElseIf existeRefCat And Not existeMuni Then
                dT = OrdenaDataTable(dT, "REFCAT")
            ElseIf existePcat1y2 And Not existeMuni Then
                dT = OrdenaDataTable(dT, campoPcat1 & "," & CampoPcat2)
            End If


            ' Cache keys for the last delegation and municipality whose projections were loaded.
            ' They start at 0, so the first real municipality always triggers a load.
            Dim nomBufDelMun, nomBufMun As Integer
            Dim dtBuf As DataTable = Nothing

            Dim proyeccionHuso As CatObjects.Proyeccion = Nothing
            Dim proyeccionHusoRef As CatObjects.Proyeccion = Nothing
            Dim proyeccionHusoUrba As CatObjects.Proyeccion = Nothing
            Dim proyeccionHusoRust As CatObjects.Proyeccion = Nothing

            frmPaciencia.ProgressBar1.Maximum = Math.Max(0, dT.Rows.Count - 1)

            For i = 0 To dT.Rows.Count - 1

                frmPaciencia.AumentaBarraProceso()

                frmPaciencia.lblArriba.Text = "Finca " & CStr(i) & " de " & CStr(dT.Rows.Count - 1) & " fincas"
                frmPaciencia.Refresh()
                ' DoEvents lets the Cancel button on the progress form register. G_Cancelar is
                ' read only in the coordinate branch.
                System.Windows.Forms.Application.DoEvents()
                If resp = DialogResult.No Then
                    Dim refca As String = ""
                    If existeRefCat Then
                        refca = Trim(CStr(dT.Rows(i)("RefCat")))
                        If Len(refca) > 14 Then
                            refca = Left(refca, 14)
                        End If
                    ElseIf existePcat1y2 Then
                        ' The split reference is rebuilt as PCAT1 followed by PCAT2, each trimmed,
                        ' giving 14 characters when the halves are 7 each.
                        refca = Trim(CStr(dT.Rows(i)(campoPcat1))) & Trim(CStr(dT.Rows(i)(CampoPcat2)))
                    End If

                    Deleg = ""
                    If existeDeleg Then
                        Deleg = dT.Rows(i)(CampoDeleg).ToString()
                    End If
                    If Deleg = "" Then
                        Deleg = G_Paquete.Delegacion
                    End If
                    MUN = ""
                    If existeMuni Then MUN = dT.Rows(i)(campoMun).ToString()
                    ' Rows whose key is not 14 characters, or whose municipality column holds a
                    ' non-positive code, are passed over: nothing is written and they are not
                    ' added to dtErroneos.
                    If Len(refca) = 14 And (Val(MUN) > 0 Or Not existeMuni) Then
                        Dim TieneMasUrbana As Boolean = False


                        Dim munAPintar As Integer
                        If existeMuni Then
                            munAPintar = CInt(MUN)
                        Else
                            munAPintar = CInt(Val(municipio))
                        End If
                        ' munAPintar is 0 when there is no municipality column and none was typed.
                        ' The counters and projection load are then skipped here, and the direct
                        ' query below loads projections from the found record's codes.
                        If munAPintar <> 0 Then
                            ' More than 1000 references of either kind in one municipality
                            ' switches to loading all its parcels at once instead of one query per
                            ' row.
                            If Contador(CInt(Deleg), munAPintar) > 1000 Or ContadorRUST(CInt(Deleg), munAPintar) > 1000 Then
                                TieneMasUrbana = True
                            End If
                            ' A new delegation or municipality drops the parcel buffer and rereads
                            ' the projections.
                            If munAPintar <> nomBufMun Or Deleg <> nomBufDelMun Then
                                'Ni codigo de municipio ni delegacion son iguales al buffer
                                dtBuf = Nothing

                                nomBufDelMun = CInt(Deleg)
                                nomBufMun = munAPintar

                                'CODIGO PARA RECUPERAR PROYECCIONES
                                'LEO PROYE
                                Dim tablaProyecciones As DataTable = ejecutaQuery("SELECT PROYE,TIPO, MAPA FROM " & G_Paquete.PrefijoODBCCartoConnector & "MAPA" & " WHERE DELEGACIO=" & CStr(CInt(Deleg)) & " AND MUNICIPIO=" & CStr(munAPintar) & " AND FECHABAJA=99999999", G_Paquete.ODBCCartoConnector, 0, False)
                                Dim proyUrba As Integer
                                Dim proyRust As Integer
                                ' Each active MAPA row (FECHABAJA=99999999) with TIPO "U" sets the
                                ' urban projection, and any other TIPO sets the rustic one. When
                                ' several rows share a type, the last one wins.
                                For k As Integer = 0 To tablaProyecciones.Rows.Count - 1
                                    If tablaProyecciones.Rows(k)("Tipo") = "U" Then
                                        proyUrba = CInt(tablaProyecciones.Rows(k)("Proye"))
                                    Else
                                        proyRust = CInt(tablaProyecciones.Rows(k)("Proye"))
                                    End If
                                Next
                                tablaProyecciones.Dispose()
                                tablaProyecciones = Nothing


                                ' HusoDestino is filled only while it is still 0, urban before
                                ' rustic. For example, with HusoDestino 0, urban 30 and rustic 29,
                                ' the output zone becomes 30 and stays 30 for all later
                                ' municipalities and for the PRJ.
                                If HusoDestino = 0 Then

                                    HusoDestino = proyUrba
                                End If

                                If HusoDestino = 0 Then
                                    HusoDestino = proyRust
                                End If

                                proyeccionHusoRef = New CatObjects.Proyeccion
                                proyeccionHusoRef.PreDefinidas(HusoDestino, True)

                                ' An urban or rustic projection is created only when it differs
                                ' from the output zone and is non-zero. Otherwise it shares the
                                ' reference Proyeccion object.
                                If proyUrba <> HusoDestino And proyUrba <> 0 Then

                                    proyeccionHusoUrba = New CatObjects.Proyeccion
                                    proyeccionHusoUrba.PreDefinidas(proyUrba, True)
                                Else
                                    proyeccionHusoUrba = proyeccionHusoRef
                                End If
                                If proyRust <> HusoDestino And proyRust <> 0 Then
                                    proyeccionHusoRust = New CatObjects.Proyeccion
                                    proyeccionHusoRust.PreDefinidas(proyRust, True)
                                Else
                                    proyeccionHusoRust = proyeccionHusoRef
                                End If
                            End If
                        End If
                        ' The buffer is loaded once per municipality, since dtBuf is reset only
                        ' when the municipality or delegation changes.
                        If TieneMasUrbana And dtBuf Is Nothing Then
                            'SELECCIONAR TODAS LAS FINCAS DEL MUNICIPIO
                            Dim wCondicion As String = "DELEGACIO = " & CStr(CInt(Deleg)) & " AND MUNICIPIO=" & CStr(munAPintar)
                            ' With no urban references counted, only rustic types R and X are
                            ' loaded. With no rustic ones, only U and D are loaded. For example, 0
                            ' urban and 1500 rustic gives "(DELEGACIO = d AND MUNICIPIO=m AND
                            ' (TIPO='R' OR TIPO='X') )".
                            If Contador(CInt(Deleg), munAPintar) = 0 Then
                                wCondicion = "(" & wCondicion & " AND (TIPO='R' OR TIPO='X') )"
                            End If
                            If ContadorRUST(CInt(Deleg), munAPintar) = 0 Then
                                wCondicion = "(" & wCondicion & " AND (TIPO='U' OR TIPO='D') )"
                            End If
                            frmPaciencia.lblAbajo.Text = "Leyendo municipio completo " & CStr(munAPintar) & " "
                            frmPaciencia.Refresh()


                            Dim wExpression As String = wCondicion & " AND FECHABAJA=99999999"

                            'Codigo para buscar registros
                            If LayerParcela.Records.EOF Then
                                ' An EOF on the layer's own records is treated as a lost
                                ' connection, and the reconnect runs before the search below.
                                MessageBox.Show("Se ha detectado desconexión con el equipo servidor. El programa intentará reconectar", "Parada por si apagaron base de datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                G_Paquete.AseguraConexion()
                            End If
                            Dim mRecordSet As CatObjects.RecordSet = Nothing

                            mRecordSet = LayerParcela.SearchExpression(wExpression)

                            ' An empty result aborts the whole export by throwing. The Catch
                            ' reports it and returns False, and Finally closes the files.
                            If mRecordSet.EOF Then
                                MessageBox.Show("ERROR: buscando datos con la condición: " & Environment.NewLine & wExpression)
                                Throw New Exception("-1")

                            End If

                            dtBuf = Nothing
                            ' The record set is copied into a DataTable and then released, so the
                            ' buffer no longer depends on the open record set.
                            Dim d As System.Data.DataTable = localGetADORecordSet(mRecordSet)
                            mRecordSet.Dispose()
                            mRecordSet = Nothing

                            If existeMuni Then
                                ' Sorting the buffer by REFCAT lets the scan below stop at the
                                ' first key that is not smaller than the row's key.
                                dtBuf = OrdenaDataTable(d, campoMun & ",REFCAT")
                            Else
                                dtBuf = OrdenaDataTable(d, "REFCAT")
                            End If
                        End If

                        If TieneMasUrbana Then

                            Dim J As Integer
                            ' The scan restarts at row 0 for every input row. When every buffered
                            ' key is smaller, the loop ends with J equal to Rows.Count.
                            For J = 0 To dtBuf.Rows.Count - 1
                                If existeRefCat Then
                                    If dtBuf.Rows(J)("RefCat") >= dT.Rows(i)("RefCat") Then
                                        Exit For
                                    End If
                                ElseIf existePcat1y2 Then
                                    If dtBuf.Rows(J)("RefCat") >= Trim(CStr(dT.Rows(i)(campoPcat1))) & Trim(CStr(dT.Rows(i)(CampoPcat2))) Then
                                        Exit For
                                    End If
                                End If
                            Next
                            ' An equal key saves the parcel. A greater key sends the input row to
                            ' dtErroneos. J = Rows.Count writes nothing and records nothing.
                            If J < dtBuf.Rows.Count Then
                                If existeRefCat Then
                                    If dtBuf.Rows(J)("RefCat") = dT.Rows(i)("RefCat") Then
                                        If existeDeleg = False Then
                                            ' The missing location fields are taken from the
                                            ' buffered parcel before SalvarRegistro writes the
                                            ' record.
                                            dbf.Fields("DELEGACIO").value = dtBuf.Rows(J)("DELEGACIO")
                                        End If
                                        If existeMuni = False Then
                                            dbf.Fields("MUNICIPIO").value = dtBuf.Rows(J)("MUNICIPIO")
                                        End If
                                        ' A save failure in buffer mode ends the whole export with
                                        ' False. In the direct-query path, the same failure only
                                        ' moves the row to dtErroneos.
                                        If Not SalvarRegistro(CType(dtBuf.Rows(J)("shape"), CatObjects.Polygon), CType(dtBuf.Rows(J)("masa"), String), dT, shp, dbf, proyeccionHusoRef, proyeccionHusoUrba, proyeccionHusoRust, existeRefCat, i, campoPcat1, CampoPcat2, GenerarShapePuntos) Then
                                            frmPaciencia.Dispose()
                                            MessageBox.Show("Error salvando")
                                            Exit Function
                                        End If
                                    Else
                                        dtErroneos.ImportRow(dT.Rows(i))
                                    End If
                                ElseIf existePcat1y2 Then
                                    If dtBuf.Rows(J)("RefCat") = Trim(CStr(dT.Rows(i)(campoPcat1))) & Trim(CStr(dT.Rows(i)(CampoPcat2))) Then
                                        If existeDeleg = False Then
                                            dbf.Fields("DELEGACIO").value = dtBuf.Rows(J)("DELEGACIO")
                                        End If
                                        If existeMuni = False Then
                                            dbf.Fields("MUNICIPIO").value = dtBuf.Rows(J)("MUNICIPIO")
                                        End If
                                        If Not SalvarRegistro(CType(dtBuf.Rows(J)("shape"), CatObjects.Polygon), CType(dtBuf.Rows(J)("masa"), String), dT, shp, dbf, proyeccionHusoRef, proyeccionHusoUrba, proyeccionHusoRust, existeRefCat, i, campoPcat1, CampoPcat2, GenerarShapePuntos) Then
                                            frmPaciencia.Dispose()
                                            MessageBox.Show("Error salvando")
                                            Exit Function
                                        End If
                                    Else
                                        dtErroneos.ImportRow(dT.Rows(i))
                                    End If
                                End If
                            End If
                        Else
                            'Buscar directamente el registro
                            Dim wCondicion As String
                            Dim rf As String
                            If existeRefCat Then
                                rf = Trim(CStr(dT.Rows(i)("RefCat")))
                                If Len(rf) > 14 Then
                                    rf = Left(rf, 14)
                                End If
                            Else
                                ' Here the two halves are concatenated without trimming, unlike
                                ' the key built for the length test above.
                                rf = CStr(dT.Rows(i)(campoPcat1) & dT.Rows(i)(CampoPcat2))
                            End If
                            ' The first 7 characters are matched against PCAT1 and the last 7
                            ' against PCAT2, with single quotes doubled so that a quote in the
                            ' data stays inside the SQL literal. Only active parcels
                            ' (FECHABAJA=99999999) are matched.
                            wCondicion = "PCAT1='" & Replace(Left(rf, 7), "'", "''") & "' AND PCAT2='" & Replace(Right(rf, 7), "'", "''") & "' AND FECHABAJA=99999999"
                            ' The delegation and municipality filter is added only when a
                            ' municipality column exists. Without it, the reference alone is
                            ' searched across the whole layer.
                            If existeMuni Then
                                wCondicion = "MUNICIPIO=" & CStr(CInt(MUN)) & " AND " & wCondicion
                                wCondicion = "DELEGACIO = " & CStr(CInt(Deleg)) & " AND " & wCondicion
                            End If
                            Dim mRecordSet As CatObjects.RecordSet = LayerParcela.SearchExpression(wCondicion)
                            If mRecordSet.EOF = False Then

                                ' The found parcel's own delegation and municipality drive the
                                ' projection cache, which is how rows without a municipality
                                ' column still get the right projection.
                                Deleg = CStr(mRecordSet.ValorCampo("DELEGACIO"))
                                munAPintar = CInt(mRecordSet.ValorCampo("MUNICIPIO"))


                                If munAPintar <> nomBufMun Or Deleg <> nomBufDelMun Then
                                    nomBufDelMun = CInt(Deleg)
                                    nomBufMun = munAPintar


                                    'CODIGO PARA RECUPERAR PROYECCIONES
                                    'LEO PROYE
                                    Dim tablaProyecciones As DataTable = ejecutaQuery("SELECT PROYE,TIPO, MAPA FROM " & G_Paquete.PrefijoODBCCartoConnector & "MAPA" & " WHERE DELEGACIO=" & CStr(CInt(Deleg)) & " AND MUNICIPIO=" & CStr(munAPintar) & " AND FECHABAJA=99999999", G_Paquete.ODBCCartoConnector, 0, False)
                                    Dim proyUrba As Integer
                                    Dim proyRust As Integer
                                    For k As Integer = 0 To tablaProyecciones.Rows.Count - 1
                                        If tablaProyecciones.Rows(k)("Tipo") = "U" Then
                                            proyUrba = CInt(tablaProyecciones.Rows(k)("Proye"))
                                        Else
                                            proyRust = CInt(tablaProyecciones.Rows(k)("Proye"))
                                        End If
                                    Next
                                    tablaProyecciones.Dispose()
                                    tablaProyecciones = Nothing


                                    If HusoDestino = 0 Then

                                        HusoDestino = proyUrba
                                    End If

                                    If HusoDestino = 0 Then
                                        HusoDestino = proyRust
                                    End If


                                    proyeccionHusoRef = New CatObjects.Proyeccion
                                    proyeccionHusoRef.PreDefinidas(HusoDestino, True)

                                    If proyUrba <> HusoDestino And proyUrba <> 0 Then

                                        proyeccionHusoUrba = New CatObjects.Proyeccion
                                        proyeccionHusoUrba.PreDefinidas(proyUrba, True)
                                    Else
                                        proyeccionHusoUrba = proyeccionHusoRef
                                    End If
                                    If proyRust <> HusoDestino And proyRust <> 0 Then
                                        proyeccionHusoRust = New CatObjects.Proyeccion
                                        proyeccionHusoRust.PreDefinidas(proyRust, True)
                                    Else
                                        proyeccionHusoRust = proyeccionHusoRef
                                    End If
                                End If
                                If existeDeleg = False Then
                                    dbf.Fields("DELEGACIO").value = mRecordSet.fields("DELEGACIO").Value
                                End If
                                If existeMuni = False Then
                                    dbf.Fields("MUNICIPIO").value = mRecordSet.fields("MUNICIPIO").Value
                                End If

                                ' In direct-query mode, a failed save puts the row into
                                ' dtErroneos, tells the user, restores the progress form and
                                ' carries on with the next row.
                                If Not SalvarRegistro(CType(mRecordSet.fields("shape").Value, CatObjects.Polygon), CType(mRecordSet.fields("masa").Value, String), dT, shp, dbf, proyeccionHusoRef, proyeccionHusoUrba, proyeccionHusoRust, existeRefCat, i, campoPcat1, CampoPcat2, GenerarShapePuntos) Then
                                    dtErroneos.ImportRow(dT.Rows(i))
                                    frmPaciencia.Hide()
                                    MessageBox.Show("Ha habido un error salvando un registro")
                                    frmPaciencia.Show()
                                    frmPaciencia.btnCancelar.Visible = True
                                End If

                                mRecordSet.Dispose()
                            Else
                                ' No active parcel with that reference: the row goes to
                                ' dtErroneos.
                                mRecordSet.Dispose()
                                dtErroneos.ImportRow(dT.Rows(i))
                            End If

                        End If
                    End If
                Else
                    If existeRefCat Then
                        frmPaciencia.lblAbajo.Text = CStr(dT.Rows(i)("RefCat"))
                    Else
                        frmPaciencia.lblAbajo.Text = CStr(dT.Rows(i)(campoXkm) & " - " & dT.Rows(i)(campoYkm))
                    End If
                    frmPaciencia.Refresh()
                    ' Cancelling hides the progress form (rather than disposing it), closes both
                    ' writers and returns False. No PRJ is written in that case.
                    If frmPaciencia.G_Cancelar Then

                        frmPaciencia.Hide()
                        shp.CerrarFichero()
                        dbf.CerrarFichero()

                        Exit Function
                    End If

                    ' Coordinate mode builds the record from the chosen X and Y columns. A failure
                    ' stops the export with False.
                    If SalvarRegistroXY(campoXkm, campoYkm, dT, shp, dbf, i) = False Then
                        frmPaciencia.Dispose()
                        MessageBox.Show("Error salvando")
                        Exit Function
                    End If



                End If
            Next


            shp.CerrarFichero()
            dbf.CerrarFichero()

            ' The PRJ uses HusoDestino as it stands now: the caller's value in coordinate mode, or
            ' the zone taken from the first loaded MAPA rows when the caller passed 0.
            generaPRJ(HusoDestino, nombreShape & ".PRJ", Nothing)


            frmPaciencia.Dispose()


            Return True
        Catch ex As Exception
            ' The error is reported and execution falls out of the function, which then returns
            ' its default False.
            ShowError("generaShapeFileFromDT", ex, False)
        Finally
            ' Closing files that are already closed does nothing.
            CerrarSinError(shpAbierto, dbfAbierto)
        End Try

    End Function

End Module
