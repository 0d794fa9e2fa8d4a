' Turns tabular and recordset data into output: a field-by-field comparison table, a signature
' bitmap written under the program-data folder, and three shapefile exporters. The exporters share
' one pattern. Each creates a ficheroShapes and FicheroDBASE pair and defines the DBF columns in
' FicheroDBASE.Fields. It deletes old .DBF/.SHP/.SHX/.SBN/.SBX files with the same base name and
' opens both writers. Then, for each record, it assigns values into that collection before calling
' WriteShape and WriteRecord together, so geometry and attribute rows stay aligned. Each exporter
' checks frmPaciencia.G_Cancelar between records and closes both writers through CerrarSinError
' when it cancels or fails.
Imports System.IO
Imports CatObjects

Partial Public Module Accesorios

    Private al As Integer

    ''' <summary>
    ''' Builds a CAMPO/VALOR/VALOR_ORIGEN table that compares each column of inDataRow with the
    ''' dtRowOrigen row whose "campo" equals that column's caption. VALOR comes from inDataRow and
    ''' VALOR_ORIGEN from the second column of dtRowOrigen. Rows are added only when dtRowOrigen is
    ''' not Nothing. On an error, ShowError runs and the function falls off its end, returning
    ''' Nothing instead of a table.
    ''' </summary>
    Public Function dtInvertidoDoble(ByVal inDataRow As DataRow, ByVal dtRowOrigen As DataTable) As DataTable
        On Error GoTo ErrorHandler

        Dim outdt As New DataTable
        Dim dtNewRow As DataRow
        Dim dc As DataColumn
        Dim existe As Boolean

        'Creamos las tres columnas

        outdt.Columns.Add("CAMPO", Type.GetType("System.String"))
        ' With a MaxLength set, assigning a longer string to CAMPO (50) or to VALOR/VALOR_ORIGEN
        ' (256) fails, which sends control to ErrorHandler.
        outdt.Columns("CAMPO").MaxLength = 50

        outdt.Columns.Add("VALOR", Type.GetType("System.String"))
        outdt.Columns("VALOR").MaxLength = 256

        outdt.Columns.Add("VALOR_ORIGEN", Type.GetType("System.String"))
        outdt.Columns("VALOR_ORIGEN").MaxLength = 256

        ' The test passes when at least one argument is non-null. The loop reads inDataRow.Table,
        ' so inDataRow must be set, while a null dtRowOrigen just yields an empty table.
        If (inDataRow Is Nothing And dtRowOrigen Is Nothing) = False Then 'Si existe alguna fila en la que esté el valor buscado

            'Bucle para pasar por los campos del registro a invertir
            For Each dc In inDataRow.Table.Columns
                'Si el valor no esta en la fila buscada
                If dtRowOrigen Is Nothing = False Then
                    'Comprobamos que no es un objeto, Lonmasa o Lonparcela o _ESTADO
                    Select Case UCase(dc.Caption)
                        ' Geometry, object and length columns, plus _ESTADO, are left out
                        ' entirely; the jump to seguir also skips the Rows.Add.
                        Case "SHAPE", "OBJETO", "LONMASA", "LONPARCELA", "_ESTADO"
                            GoTo seguir
                    End Select
                    existe = False
                    ' Linear search: the first origin row whose "campo" matches the caption wins,
                    ' and Exit For ignores any later duplicate with the same campo.
                    For Each dr As DataRow In dtRowOrigen.Rows
                        'Si el valor de Campo es el que buscamos
                        If dr("campo") = dc.Caption Then
                            existe = True
                            'Metemos esta fila
                            dtNewRow = outdt.NewRow
                            dtNewRow("Campo") = dc.Caption
                            'Valor
                            If DBNull.Value.Equals(inDataRow(dc.Caption)) Then
                                ' DBNull is shown as the literal "- Nulo -", so a present field
                                ' never leaves VALOR empty.
                                dtNewRow("Valor") = "- Nulo -"
                            Else
                                If TypeOf dc.Caption Is String Then
                                    dtNewRow("Valor") = inDataRow(dc.Caption)
                                Else
                                    dtNewRow("Valor") = CStr(inDataRow(dc.Caption))
                                End If
                            End If
                            'Valor_origen
                            If DBNull.Value.Equals(dr(dtRowOrigen.Columns(1))) Then
                                dtNewRow("VALOR_ORIGEN") = "- Nulo -"
                            Else
                                If dtRowOrigen.Columns(1).DataType Is Type.GetType("System.String") Then
                                    dtNewRow("VALOR_ORIGEN") = dr(dtRowOrigen.Columns(1))
                                Else
                                    dtNewRow("VALOR_ORIGEN") = CStr(dr(dtRowOrigen.Columns(1)))
                                End If
                            End If
                            Exit For
                        End If
                    Next
                    ' Columns with no matching origin row still appear, marked "- No Existe -".
                    ' Here the value is copied without the "- Nulo -" substitution used above.
                    If existe = False Then
                        dtNewRow = outdt.NewRow
                        'Rellenamos el registro
                        dtNewRow("Campo") = dc.Caption
                        dtNewRow("VALOR_ORIGEN") = "- No Existe -"
                        If TypeOf dc.Caption Is String Then
                            dtNewRow("Valor") = inDataRow(dc.Caption)
                        Else
                            dtNewRow("Valor") = CStr(inDataRow(dc.Caption))
                        End If
                    End If
                    'Metemos la fila en el datatable
                    outdt.Rows.Add(dtNewRow)
seguir:
                End If
            Next
        End If
        ' The normal path returns here, so ErrorHandler is reached only by a jump.
        Return outdt
ErrorHandler:
        ShowError("Error obteniendo registro invertido doble", Nothing, False)

    End Function

    ''' <summary>
    ''' Writes the signature stored for Codigo as Codigo.bmp under the "Datos de Programa" folder
    ''' and returns that path through rutaDP, which is set even when False is returned afterwards.
    ''' The first attempt reads the firma_bmp blob with one query. Any error there switches to a
    ''' chunked read through the SIGCA2.OBTENER_FIRMA procedure.
    ''' </summary>
    Public Function seleccionarFirma(ByVal Codigo As String, ByRef rutaDP As String) As Boolean
        On Error GoTo Error_Renamed
        Dim i As Integer
        Dim sphexbuffer As String
        Dim bytes As Byte
        Dim dt As DataTable
        Dim query As String
        Dim index As Integer
        Dim LleidoBlock As Integer
        dt = New DataTable

        rutaDP = getDirEspecialSO(0, "Datos de Programa") & "\Sigca2\Firmas"

        ' The Firmas folder must exist or be creatable before anything is written; if not, the
        ' user is warned and False is returned.
        If CreaDirectorio(rutaDP) = False Then
            MessageBox.Show("No es accesible la carpeta 'Datos de Programa'. Asegúrese de que tiene permisos de escritura en dicha carpeta", "Sigca 3", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        rutaDP = rutaDP & "\" & Codigo & ".bmp"

        dt = New DataTable

        ' Single quotes in Codigo are doubled so the code stays one SQL literal; for example, A'B
        ' is sent as 'A''B'.
        query = "select firma_bmp from firma where codfirma  = '" & Replace(Codigo, "'", "''") & "'"

        dt = ejecutaQuery(query, G_Paquete.ODBCAlfaConnector, 0, False)
        Dim num_registros As Integer
        num_registros = dt.Rows.Count
        Dim HayDatos As Boolean = False
        ' HayDatos is True only with at least one row, at least one column and a non-null first
        ' cell. Otherwise Exit Function returns the default False and no file is written.
        If num_registros <> 0 Then
            If dt.Columns.Count > 0 Then
                If DBNull.Value.Equals(dt.Rows(0).Item(0)) = False Then
                    HayDatos = True
                End If
            End If
        End If


        If HayDatos = False Then Exit Function

        ' The first cell must convert to a byte array; if it doesn't, the resulting error sends
        ' control to the chunked fallback.
        Dim firma_bmp As Byte() = CType(dt.Rows(0).Item(0), Byte())

        ' FileMode.Create truncates any existing file, so an older bitmap for the same code is
        ' replaced.
        Dim fs As New FileStream(rutaDP, FileMode.Create, FileAccess.Write)
        fs.Write(firma_bmp, 0, firma_bmp.Length)
        fs.Close()
        dt = Nothing
        Return True


' Fallback path. Errors from here jump to Error2 rather than back to this label, and the result is
' preset to False so every early exit reports failure.
Error_Renamed:
        On Error GoTo Error2
        seleccionarFirma = False

        Dim RetBuffer As String
        RetBuffer = Space(32000)

        ' Recreating the file with FileMode.Create discards anything the first attempt partly
        ' wrote.
        Dim FSStream As New FileStream(rutaDP, FileMode.Create, FileAccess.Write)

        index = 1
        LleidoBlock = 0
        ' The first output of the procedure (ObtenerFirma(0)) is both added to the read position
        ' and used as the loop guard. Starting index at 1 makes the first call read from position
        ' 1, and a returned 0 ends the loop. For example, if the first call returns 16000, the
        ' next call reads from position 16001.
        While index <> 0

            LleidoBlock = LleidoBlock + index
            Dim ObtenerFirma() As Object
            ' The requested amount is 32000 \ 2 = 16000, and twice that matches the
            ' 32000-character RetBuffer. On failure the message is shown, the stream is closed and
            ' False is returned.
            If EjecutaProcedimientoOracleNet(G_Paquete.ODBCAlfaConnector, "SIGCA2.OBTENER_FIRMA", 3, 2, ObtenerFirma, Codigo, LleidoBlock, 32000 \ 2, index, RetBuffer) = False Then

                MessageBox.Show("No es posible conectarse al PROC OBTENER_FIRMA", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                FSStream.Close()
                Exit Function
            End If
            index = ObtenerFirma(0)
            RetBuffer = ObtenerFirma(1)

            'Move the output message into a string.
            sphexbuffer = RetBuffer
            'We use only 8 bits to represent the pixel value.
            'Take a string made of bits (8 bits per group) and 
            'convert it to Byte type.
            For i = 1 To Len(sphexbuffer) Step 2
                ' Each two-character slice of the returned text is converted and written as one
                ' byte; the loop steps by 2 for that reason.
                bytes = MatLib.ConvertHexByteToDecimal(Mid(sphexbuffer, i, 2))
                FSStream.WriteByte(bytes)
            Next i
        End While
        FSStream.Close()
        Return True


' Any failure in the fallback closes the stream and returns False, which leaves whatever was
' written so far in the .bmp file.
Error2:
        If FSStream IsNot Nothing Then FSStream.Close()
        Exit Function
    End Function

    ''' <summary>
    ''' Exports only the records of Recset whose FECHABAJA is 99999999 to NombreFichero's
    ''' .SHP/.SHX/.DBF, with a DBF layout that CopiaEstructura builds for "MAPA". FECHAALTA is
    ''' stamped with today's date, and when PolyCond is given, every record gets that polygon
    ''' instead of its own shape. Returns False on cancel, on a structure failure or on any error,
    ''' with both writers closed.
    ''' </summary>
    Public Function SalvarMapaShapeFile(ByVal PolyCond As Polygon,
        ByRef Recset As RecordSet, ByVal NombreFichero As String) As Boolean

        On Error GoTo lError

        Dim ahora As Date
        Dim numberf As Integer
        Dim Comp As String
        Dim ftxt As String

        Dim F2 As ficheroShapes
        Dim Fdbase As FicheroDBASE
        Dim Cols As Collection

        Dim fld As Field
        Dim dbFld As Object
        Dim Geometria As Object

        ahora = FechaActual(Nothing)
        ' Packs the date as a YYYYMMDD number, year*10000 + month*100 + day, which is the same
        ' numeric form as the 99999999 FECHABAJA value tested below.
        numberf = Year(ahora) * 10000 + Month(ahora) * 100 + Day(ahora)

        ' All extensions are appended to the result of NoExten, so each output file is named from
        ' the same base.
        NombreFichero = NoExten(NombreFichero)

        'abrimos los ficheros: DBASE y Shapes
        F2 = New ficheroShapes
        Fdbase = New FicheroDBASE
        Cols = Fdbase.Fields

        'comprobar que las columnas de la tabla destino 
        'existan en el fichero DBF

        If CopiaEstructura("MAPA", Cols, False) = False Then
            SalvarMapaShapeFile = False
            Exit Function
        End If


        ' Old files are deleted with errors ignored, so a missing file doesn't abort the export;
        ' the .SBN/.SBX spatial index files go too because they would not match the new .SHP.
        On Error Resume Next

        'ficheros de salida
        Comp = NombreFichero & ".DBF" : ftxt = ""
        BorraFichero((Comp), ftxt)
        Comp = NombreFichero & ".SBN" : ftxt = ""
        BorraFichero((Comp), ftxt)
        Comp = NombreFichero & ".SBX" : ftxt = ""
        BorraFichero((Comp), ftxt)
        Comp = NombreFichero & ".SHP" : ftxt = ""
        BorraFichero((Comp), ftxt)
        Comp = NombreFichero & ".SHX" : ftxt = ""
        BorraFichero((Comp), ftxt)

        'incializamos
        On Error GoTo lError


        F2.NombreFicheroShapes = NombreFichero & ".SHP"
        F2.NombreFicheroIndex = NombreFichero & ".SHX"
        F2.AbrirFicheroEscritura()

        Fdbase.NombreFichero = NombreFichero & ".DBF"
        Fdbase.AbrirFicheroEscritura()

        ' Reading always starts from the first record, whatever the caller's cursor position.
        Recset.MoveFirst()

        While Recset.EOF = False
            ' DoEvents lets the progress form take a cancel request; a cancel closes both files
            ' and returns the default False, leaving partial output on disk.
            Application.DoEvents()
            'estado del registro
            If frmPaciencia.G_Cancelar Then
                CerrarSinError(F2, Fdbase)
                Exit Function
            End If

            'almacenamos el nuevo valor de los (posibles) atributos calculados
            For Each fld In Recset.fields
                ' SHAPE supplies the geometry. FEATUREID, NINTERNO and VPD are not copied, and
                ' every other field is copied into the DBF column of the same name.
                If UCase(fld.Name) <> "SHAPE" Then
                    If UCase(fld.Name) <> "FEATUREID" And
                        UCase(fld.Name) <> "NINTERNO" And
                        UCase(fld.Name) <> "VPD" Then
                        dbFld = Cols.Item(fld.Name)
                        dbFld.Value = fld.Value
                    End If
                Else

                    Geometria = fld.Value

                    ' A point geometry is replaced by its first element before writing; other
                    ' shape types are written unchanged.
                    If Geometria.ShapeType = ShapeTypeConstants.shpPoint Then

                        Geometria = Geometria.Item(0)
                    End If
                End If
            Next

            'cambio la fecha de alta al de ahora
            Fdbase.Fields("FECHAALTA").Value = numberf


            ' PolyCond, when given, overrides every record's own geometry, so all written records
            ' share that polygon.
            If PolyCond Is Nothing = False Then
                Geometria = PolyCond
            End If

            ' Only records with the 99999999 FECHABAJA value are written. Skipped records still
            ' leave their values, including the FECHAALTA stamp, in Cols until the next record
            ' overwrites them.
            If Fdbase.Fields("FECHABAJA").Value = 99999999 Then

                'salvamos el registro actual
                F2.WriteShape(Geometria)
                Fdbase.WriteRecord()

            End If

            Recset.MoveNext()

        End While

        ' Both writers are closed here only on success; every other exit goes through
        ' CerrarSinError.
        F2.CerrarFichero()
        Fdbase.CerrarFichero()

        On Error Resume Next


        Return True

lError:
        CerrarSinError(F2, Fdbase)
        Return False
    End Function

    ''' <summary>
    ''' Closes both writers with every error ignored, so it works even when a writer was never
    ''' opened or is Nothing.
    ''' </summary>
    Private Sub CerrarSinError(ByVal F2 As ficheroShapes, ByVal Fdbase As FicheroDBASE)
        On Error Resume Next
        F2.CerrarFichero()
        Fdbase.CerrarFichero()
    End Sub


    ''' <summary>
    ''' Exports a DataTable's rows to a shapefile. The DBF layout comes from CopiaEstructura when
    ''' NombreTabla is non-empty, or is derived from dt's columns otherwise. lTipoShape sets the
    ''' shape type written to the .SHP. When nMapa is non-zero, only rows whose MAPA equals it are
    ''' written. Returns True only after both files close normally.
    ''' </summary>
    Public Function SalvarDtComoShapefile(ByVal NombreTabla As String, ByVal dt As DataTable,
    ByVal NombreFichero As String, Optional conFeautureID As Boolean = False, Optional lTipoShape As Integer = 0, Optional nMapa As Integer = 0) As Boolean

        Dim F2 As ficheroShapes = Nothing
        Dim Fdbase As FicheroDBASE = Nothing
        Try

            Dim Cols As CatObjects.Collection
            Dim dc As DataColumn
            Dim dr As DataRow
            Dim value As Object

            Dim contador As Integer
            Dim contadorTotal As Integer

            NombreFichero = NoExten(NombreFichero)

            'abrimos los ficheros: DBASE y Shapes
            F2 = New ficheroShapes
            Fdbase = New FicheroDBASE
            Cols = Fdbase.Fields

            'comprobar que las columnas de la tabla destino 
            'existan en el fichero DBF
            If NombreTabla <> "" Then
                ' A failed structure copy returns False before any existing file is deleted.
                If Not CopiaEstructura(NombreTabla, Cols, False) Then
                    SalvarDtComoShapefile = False
                    Exit Function
                End If

            Else
                Dim nf As Integer
                Dim db As dBASEField
                For nf = 0 To dt.Columns.Count - 1
                    db = New dBASEField
                    db.FieldName = dt.Columns(nf).ColumnName
                    ' Int64 and Double map to N, String to C, Boolean to L and DateTime to D. Any
                    ' other type, Int32 included, is written as C.
                    If dt.Columns(nf).DataType Is Type.GetType("System.Int64") Then
                        db.FieldType = "N"
                    ElseIf dt.Columns(nf).DataType Is Type.GetType("System.Double") Then
                        db.FieldType = "N"
                    ElseIf dt.Columns(nf).DataType Is Type.GetType("System.String") Then
                        db.FieldType = "C"
                    ElseIf dt.Columns(nf).DataType Is Type.GetType("System.Boolean") Then
                        db.FieldType = "L"
                    ElseIf dt.Columns(nf).DataType Is Type.GetType("System.DateTime") Then
                        db.FieldType = "D"
                    Else
                        db.FieldType = "C"
                    End If
                    db.Fieldlen = dt.Columns(nf).MaxLength
                    ' MaxLength -1 is the DataTable default for "no limit" and becomes width 50.
                    ' For example, a Double column "area" left at the default becomes N, width 50,
                    ' 2 decimals.
                    If db.Fieldlen = -1 Then
                        db.Fieldlen = 50
                    End If

                    If dt.Columns(nf).DataType Is Type.GetType("System.Double") Then
                        Select Case UCase(Trim(db.FieldName))
                            ' Only Double columns named COORX, COORY or AREA (trimmed, any case)
                            ' get two decimals; all others get none.
                            Case "COORX", "COORY", "AREA"
                                db.FieldDec = 2
                            Case Else
                                db.FieldDec = 0
                        End Select
                    Else
                        db.FieldDec = 0
                    End If
                    ' Fields are keyed by column name, so the per-row loop can find each DBF field
                    ' with Cols(dc.ColumnName).
                    Cols.Add(db, dt.Columns(nf).ColumnName, "")
                Next

            End If

            'ficheros de salida
            Try
                Dim Comp As String = NombreFichero & ".DBF" : Dim Ftxt As String = ""
                BorraFichero((Comp), Ftxt)
                Comp = NombreFichero & ".SHP" : Ftxt = ""
                BorraFichero((Comp), Ftxt)
                Comp = NombreFichero & ".SBN" : Ftxt = ""
                BorraFichero((Comp), Ftxt)
                Comp = NombreFichero & ".SBX" : Ftxt = ""
                BorraFichero((Comp), Ftxt)
                Comp = NombreFichero & ".SHX" : Ftxt = ""
                BorraFichero((Comp), Ftxt)

            Catch Err As Exception
                ' Deletion failures are reported to the user, but the export continues.
                ShowError("SalvarDtComoShapeFile_BorraFichero", Err, True)
            End Try

            'incializamos

            F2.NombreFicheroShapes = NombreFichero & ".SHP"
            F2.NombreFicheroIndex = NombreFichero & ".SHX"
            F2.TipoShape = lTipoShape
            F2.AbrirFicheroEscritura()

            Fdbase.NombreFichero = NombreFichero & ".DBF"
            Fdbase.AbrirFicheroEscritura()

            contador = 0
            contadorTotal = 0
            Dim geometria As Object

            For Each dr In dt.Rows
                'estado del registro
                If frmPaciencia.G_Cancelar Then
                    CerrarSinError(F2, Fdbase)
                    Exit Function
                End If
                ' geometria is reset for each row, so a row without SHAPE, or a row from another
                ' map, is skipped at the write below instead of reusing the previous row's shape.
                geometria = Nothing
                'almacenamos el nuevo valor de los (posibles) atributos calculados
                For Each dc In dt.Columns
                    ' With nMapa = 0 every row is processed; otherwise a MAPA column is required
                    ' and only matching rows set geometry and attributes.
                    If nMapa = 0 Then
                        If UCase(dc.ColumnName) = "SHAPE" Then
                            geometria = dr(dc.ColumnName)
                            ' Here it is polygons, not points, that are reduced to their first
                            ' element before writing.
                            If geometria.ShapeType = ShapeTypeConstants.shpPolygon Then
                                geometria = geometria.Item(0)
                            End If
                        Else
                            If UCase(dc.ColumnName) <> "FEATUREID" Then
                                ' A column with no DBF field of that name returns Nothing and is
                                ' skipped, which matters when the layout came from
                                ' CopiaEstructura.
                                value = Cols(dc.ColumnName)
                                If Not value Is Nothing Then
                                    value.Value = dr(dc.ColumnName)
                                End If
                            End If
                        End If
                    Else
                        If (dr("MAPA") = nMapa) Then
                            If UCase(dc.ColumnName) = "SHAPE" Then
                                geometria = dr(dc.ColumnName)
                                If geometria.ShapeType = ShapeTypeConstants.shpPolygon Then
                                    geometria = geometria.Item(0)
                                End If
                            Else
                                If UCase(dc.ColumnName) <> "FEATUREID" Then
                                    value = Cols(dc.ColumnName)
                                    If Not value Is Nothing Then
                                        value.Value = dr(dc.ColumnName)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                If Not (geometria Is Nothing) Then
                    'salvamos el registro actual
                    F2.WriteShape(geometria)
                    Fdbase.WriteRecord()
                End If
            Next

            F2.CerrarFichero()
            Fdbase.CerrarFichero()

            SalvarDtComoShapefile = True
        Catch ex As Exception
            ' Any exception closes both writers and returns False without showing a message.
            CerrarSinError(F2, Fdbase)
            SalvarDtComoShapefile = False
        End Try
    End Function


    ''' <summary>
    ''' Exports Recset from its current position to a shapefile whose DBF uses NombreTabla's layout
    ''' plus a 14-character REFCAT column. REFCAT is filled for each record from a Parcelario read
    ''' from the same record. When conFeautureID is True, NINTERNO is copied and the export stops at
    ''' the first record whose NINTERNO equals the previous one. When SinCamposExpedientes is True,
    ''' EJERCICIO, NUM_EXP and CONTROL are left out.
    ''' </summary>
    Public Function SalvarComoShapeFileCartoOficial(ByVal NombreTabla As String, ByVal Recset As CatObjects.RecordSet, ByVal NombreFichero As String, Optional ByVal conFeautureID As Boolean = False, Optional ByVal lTipoShape As Integer = 0, Optional ByVal SinCamposExpedientes As Boolean = False) As Boolean
        Dim F2 As ficheroShapes = Nothing
        Dim Fdbase As FicheroDBASE = Nothing
        Try

            Dim Cols As CatObjects.Collection

            Dim dbFld As dBASEField
            Dim NInterno As Long
            Dim fld As Field
            Dim NinternoAnterior As Long
            Dim value As Object
            Dim Geometria As Object
            Dim Parc As Parcelario

            NombreFichero = NoExten(NombreFichero)
            'abrimos los ficheros: DBASE y Shapes
            F2 = New ficheroShapes
            Fdbase = New FicheroDBASE
            Cols = Fdbase.Fields

            'comprobar que las columnas de la tabla destino 
            'existan en el fichero DBF
            If Not CopiaEstructura(NombreTabla, Cols, conFeautureID) Then
                SalvarComoShapeFileCartoOficial = False
                Exit Function
            End If

            '1- Que me añada a la consulta el campo de la Ref.Cat.
            dbFld = New dBASEField
            dbFld.FieldName = "REFCAT"
            dbFld.FieldType = "C"
            dbFld.Fieldlen = 14
            Cols.Add(dbFld, dbFld.FieldName, "")

            'ficheros de salida
            Dim Comp As String = NombreFichero & ".DBF" : Dim ftxt As String = ""
            BorraFichero((Comp), ftxt)
            Comp = NombreFichero & ".SBN" : ftxt = ""
            BorraFichero((Comp), ftxt)
            Comp = NombreFichero & ".SBX" : ftxt = ""
            BorraFichero((Comp), ftxt)
            Comp = NombreFichero & ".SHP" : ftxt = ""
            BorraFichero((Comp), ftxt)
            Comp = NombreFichero & ".SHX" : ftxt = ""
            BorraFichero((Comp), ftxt)

            'incializamos

            F2.NombreFicheroShapes = NombreFichero & ".SHP"
            F2.NombreFicheroIndex = NombreFichero & ".SHX"
            F2.TipoShape = lTipoShape
            F2.AbrirFicheroEscritura()

            Fdbase.NombreFichero = NombreFichero & ".DBF"
            Fdbase.AbrirFicheroEscritura()

            'el campo interno |ni no lo tomamos del shape
            NinternoAnterior = 0

            ' There is no MoveFirst, so records before the recordset's current position are not
            ' exported.
            While Not Recset.EOF
                Application.DoEvents()
                'estado del registro
                If frmPaciencia.G_Cancelar Then
                    CerrarSinError(F2, Fdbase)
                    Exit Function
                End If

                'almacenamos el nuevo valor de los (posibles) atributos calculados

                For Each fld In Recset.fields
                    If UCase(fld.Name) <> "SHAPE" Then
                        If UCase(fld.Name) <> "FEATUREID" And
                            UCase(fld.Name) <> "NINTERNO" Then
                            ' The empty Then branch is the skip: with SinCamposExpedientes set,
                            ' these three fields keep whatever Cols already holds.
                            If SinCamposExpedientes = True AndAlso
                               (UCase(fld.Name) = "EJERCICIO" Or
                               UCase(fld.Name) = "NUM_EXP" Or
                               UCase(fld.Name) = "CONTROL") Then
                            Else
                                If UCase(fld.Name) <> "VPD" Then
                                    value = Cols(fld.Name)
                                    If UCase(fld.Name) = "FECHABAJA" Then
                                        value.Value = fld.Value
                                        ' This is a string comparison, so any value ordering after
                                        ' "29999999" becomes "99999999". For example, "30000000"
                                        ' and even "3" are replaced, while "25000000" is kept.
                                        If UCase(value.Value) > "29999999" Then
                                            value.Value = "99999999"
                                        End If
                                    Else
                                        value.Value = fld.Value
                                    End If
                                End If
                            End If
                        Else
                            ' Without conFeautureID, NINTERNO is not copied at all; FEATUREID is
                            ' never copied.
                            If conFeautureID = True Then
                                If UCase(fld.Name) = "NINTERNO" Then
                                    value = Cols.Item("NINTERNO")
                                    NInterno = fld.Value
                                    ' Equal consecutive NINTERNO values close the files and return
                                    ' False, keeping records already written. Because
                                    ' NinternoAnterior starts at 0, a first record with NINTERNO 0
                                    ' also stops the export. For example, the sequence 5, 7, 7
                                    ' writes two records.
                                    If NinternoAnterior = NInterno Then
                                        CerrarSinError(F2, Fdbase)
                                        Exit Function
                                    Else
                                        value.Value = NInterno
                                        NinternoAnterior = NInterno
                                    End If
                                End If
                            End If
                        End If

                    Else

                        Geometria = fld.Value

                        If Geometria.ShapeType = ShapeTypeConstants.shpPolygon Then
                            Geometria = Geometria.Item(0)
                        End If

                    End If

                Next

                'Registramos la Ref.Cat.
                Parc = New Parcelario
                ' Parcelario reads the recordset's current record, so this must happen before
                ' MoveNext to match the geometry and attributes written alongside it.
                Parc.LeeDeRecordset(NombreTabla, Recset)
                dbFld.Value = Parc.ReferenciaCatastral

                'salvamos el registro actual
                F2.WriteShape(Geometria)
                Fdbase.WriteRecord()

                Recset.MoveNext()

            End While

            F2.CerrarFichero()
            Fdbase.CerrarFichero()

            SalvarComoShapeFileCartoOficial = True

            Exit Function

        Catch Err As Exception

            ' Errors are shown under the name "LocalSalvarComoShapeFile", then both writers are
            ' closed and the default False is returned.
            ShowError("LocalSalvarComoShapeFile", Err, False)
            CerrarSinError(F2, Fdbase)
            Exit Function
        End Try


    End Function

End Module
