' Validates, for one municipality, each parcel's pair of stored documents: a text .ASC that
' declares surfaces, floors and uses, and a .DXF drawing. Every finding goes to a log, a summary
' file and an HTML report. For each parcel the method loads both documents into memory streams and
' reads the ASC field by field in a fixed order. It then scans the DXF group-code pairs and
' reloads the same DXF bytes as map layers. Per floor, two Tramifica instances rebuild closed
' areas that are compared with the ASC figures, and findings flow through GenLog into one shared
' StreamWriter and into erroreshtml.
Imports System.IO
Imports ValidaCU1.Tramificador
Imports ValidaCU1.validarFXCU1.ListaDeErrores
Imports GeomShapeLib

Partial Public Class validarFXCU1

    ''' <summary>
    ''' The flags arrive ByRef but the method only reads them. procesarMasivo doubles the percentage
    ''' tolerances for local areas; noValidarDXF stops after the ASC part; SoloPlantaGeneral leaves
    ''' the floor loop after floor 0; ComprobarTopologia enables the polygon building and every
    ''' check that depends on it. soloEsenciales suppresses the access-line, local-number and
    ''' door-letter checks. FechaFin goes to GenResumen, conResultado decides whether the final
    ''' message window opens, an empty DirResultados means the temporary directory, and DesdeSauce
    ''' picks the table type passed to ObtieneFincasFXCC.
    ''' </summary>
    Public Sub validaFXCU1Oracle(ByRef ComprobarTopologia As Boolean,
                            ByRef soloEsenciales As Boolean,
                            ByRef noValidarDXF As Boolean,
                            ByRef SoloPlantaGeneral As Boolean,
                            ByRef generarKML As Boolean,
                            ByRef procesarMasivo As Boolean,
                            ByVal Municipio As String,
                            Optional ByRef fechaINI As Date = Nothing,
                            Optional ByRef FechaFin As Date = Nothing,
                            Optional ByRef conResultado As Boolean = True,
                            Optional ByVal DirResultados As String = "",
                            Optional ByVal DesdeSauce As Boolean = False)
        ' The log writer and both readers are declared before the Try block so that the Catch and
        ' Finally parts can still close them after a failure in any parcel; the reader variables
        ' are reused for every parcel.
        Dim MyStreamWriterLog As StreamWriter
        Dim sr1 As StreamReader
        Dim sr2 As StreamReader
        Dim tramo As String
        ' dt receives the parcel list and dt2 the document rows of the municipality from
        ' ObtieneFincasFXCC; each parcel in dt is matched against dt2 by its two reference halves.
        Dim dt As DataTable, dtFXCC As DataTable, drFila As DataRow
        Dim dt2 As DataTable
        Dim CatAyuda As String
        Dim Cadena As String
        Dim BytesDXF() As Byte
        Dim BytesASC() As Byte
        ' AreaTotal2 holds the built surface of floor 0: the sum, over each height-coded centroid,
        ' of its surface times its above-ground and below-ground heights. It is set during floor 0
        ' of each parcel and compared with the ASC total after the floor loop.
        Dim AreaTotal2 As Double
        ' The four layers are filled by conectaLayersDXF from the in-memory DXF; only the records
        ' of dLayerArea are read here.
        Dim dLayerGeneral As CatObjects.MapLayer, dLayerArea As CatObjects.MapLayer
        Dim dLayerTextos As CatObjects.MapLayer, dLayerText As CatObjects.MapLayer
        '*********************************
        '   MODULO VALIDA FXCU-1
        '*********************************
        ' Comprueba la validez de los FXCC (ficheros .ASC y .DXF)
        ' que hay en Oracle para un municipio.
        ' (No usa ninguna herramienta gis y ArcGis).

        Try
            'Organizando el datatable
            dtFXCC = New DataTable
            ' drFila is a row with dtFXCC's layout; its SHAPE cell receives the floor-0 outline of
            ' each parcel in turn, so each parcel overwrites the value left by the previous one.
            dtFXCC.Columns.Add("RUTA", Type.GetType("System.String"))
            dtFXCC.Columns("RUTA").MaxLength = 255
            dtFXCC.Columns.Add("SHAPE", Type.GetType("System.Object"))
            drFila = dtFXCC.NewRow

            ' File names are appended to CatAyuda with no separator, so both the temporary
            ' directory and DirResultados must end with a path separator for valcu1.log,
            ' valcu1.res and the report folder to land inside it.
            If DirResultados = "" Then
                CatAyuda = modFileSystem.GetDirTemp
            Else
                CatAyuda = DirResultados
            End If

            Dim nomFichero As String
            nomFichero = CatAyuda & "valcu1.log"
            ' The log and summary of an earlier run are deleted first, so nothing from a previous
            ' municipality is left in the files this run writes.
            If System.IO.File.Exists(nomFichero) Then BorraFichero(nomFichero, "")
            nomFichero = CatAyuda & "valcu1.res"
            If System.IO.File.Exists(nomFichero) Then BorraFichero(nomFichero, "")

            ' A fresh gestorErrores per run collects the report lines added during the loop; the
            ' HTML report is produced from it only after all parcels are done.
            erroreshtml = New gestorErrores
            ' The connection step runs before the existence test, so a result directory on a
            ' network path gets a chance to become reachable. If it is still missing, the method
            ' returns before any log is opened, and Finally then finds no writer to close.
            AseguraConexionRed(CatAyuda)
            If Not System.IO.Directory.Exists(CatAyuda) Then
                MessageBox.Show("Directorio temporal no encontrado. No se puede continuar")
                Exit Sub
            End If

            'Generamos la tabla con los tipos de errores que vamos a tener
            generaListaErrores()

            ' IniciaLog receives the same folder for both directory arguments and today's date
            ' from FechaActual; it runs before the StreamWriter below opens valcu1.log.
            IniciaLog(CatAyuda, CatAyuda, FechaActual(Nothing))

            ' The progress form stays open for the whole run; its labels and bar are updated once
            ' per parcel, and it is disposed both on success and in Finally.
            frmPaciencia.Show()
            frmPaciencia.Text = "Validación de FXCU-1"

            'Dependiendo de si procesamos masivamente o no ponemos tolerancias diferentes para subparcelas
            Dim textoTolerancia As String
            ' procesarMasivo is read twice: here for the label written in the log header and the
            ' report title, and again per parcel to set factorTol, which doubles the percentage
            ' tolerances of the local-area comparison.
            If procesarMasivo Then
                textoTolerancia = "Tolerancias relajadas"
            Else
                textoTolerancia = "Tolerancias estrictas"
            End If
            Dim intContador As Integer = 0 ' Para los mensajes de actividad
            ' Code page 1252 (Windows Western European) is used so the accented Spanish messages
            ' are stored one byte per character; passing False for append truncates any valcu1.log
            ' that survived the deletion above.
            MyStreamWriterLog = New StreamWriter(CatAyuda & "valcu1.log", False, System.Text.Encoding.GetEncoding(1252))
            ' inicializamos líneas en el fichero de log
            MyStreamWriterLog.WriteLine(0 & "    **************************************************************")
            MyStreamWriterLog.WriteLine(0 & "      DIRECCION GENERAL       VALIDACIÓN DE FXCC")
            MyStreamWriterLog.WriteLine(0 & "        DEL  CATASTRO                INFORME DE ERRORES")
            MyStreamWriterLog.WriteLine(0 & "    **************************************************************")
            MyStreamWriterLog.WriteLine(0 & "       FXCC de Oracle                                             ")
            ' Date and time use the current culture's short formats, and the same pair is written
            ' again at the end of the run, so the two headers bracket the whole validation.
            MyStreamWriterLog.WriteLine(0 & "       Fecha      : " & System.DateTime.Now.ToShortDateString())
            MyStreamWriterLog.WriteLine(0 & "       Hora       : " & System.DateTime.Now.ToShortTimeString())
            MyStreamWriterLog.WriteLine(0 & "       Tolerancia : " & textoTolerancia)
            MyStreamWriterLog.WriteLine(0 & "    **************************************************************")

            ' The table kind selects where ObtieneFincasFXCC reads the parcels from; when that
            ' call returns False the method exits, and Finally still closes the log and the
            ' progress form.
            Dim tipoTabla As TipoTablas
            If DesdeSauce Then
                tipoTabla = TipoTablas.ttTablaSAUCE
            Else
                tipoTabla = TipoTablas.ttTablaCatastroExterno
            End If

            'Obtenemos las fincas del municipio
            If ObtieneFincasFXCC(dt, dt2, Municipio, tipoTabla, MyStreamWriterLog) = False Then Exit Sub

            'BUCLE PRINCIPAL -----------------------------------------------------------------------------
            For Each dr As DataRow In dt.Rows

                'Actualizamos la información en pantalla de lo que estamos haciendo.
                frmPaciencia.lblArriba.Text = "Validando FXCC contra Oracle"
                ' The label shows the two reference halves joined without a separator, the same
                ' string later used as expediente. DoEvents lets the form repaint and respond
                ' between parcels, since the loop runs on the interface thread.
                frmPaciencia.lblAbajo.Text = "Referencia: " & dr("PCATASTRAL1") & dr("PCATASTRAL2")
                frmPaciencia.AumentaBarraProceso()
                Application.DoEvents()

                Dim tieneFoto As Boolean = False
                ' BytesDXF and BytesASC are declared outside the loop, so they are cleared here to
                ' keep a parcel from reusing the previous parcel's documents when its own are
                ' missing.
                BytesDXF = Nothing
                BytesASC = Nothing
                ' The filter matches the municipality and both halves of the reference and drops
                ' rows of TIPO INCI. When no row matches, the parcel is skipped without any log
                ' entry, because the whole block below sits inside this test.
                Dim drFXCC() As DataRow = dt2.Select("MUNICIPIO='" & Municipio & "' AND PCATASTRAL1='" & dr("PCATASTRAL1") & "' AND PCATASTRAL2='" & dr("PCATASTRAL2") & "' AND TIPO<>'INCI'")
                If drFXCC.Length <> 0 Then
                    For i As Integer = 0 To drFXCC.Length - 1
                        ' Only DXF, ASC and JPG are used. tieneFoto is set when any row is a
                        ' JPG.
                        If drFXCC(i)("EXTENSION") = "DXF" Then
                            ' When several rows share an extension, each assignment overwrites the
                            ' previous one, so the last DXF or ASC row in dt2's order is the one
                            ' validated.
                            BytesDXF = modFXCC.GetBytesDocumento(drFXCC(i)("NINTERNO"))
                        ElseIf drFXCC(i)("EXTENSION") = "ASC" Then
                            BytesASC = modFXCC.GetBytesDocumento(drFXCC(i)("NINTERNO"))
                        ElseIf drFXCC(i)("EXTENSION") = "JPG" Then
                            tieneFoto = True
                        End If
                    Next i

                    ' Both documents are required; a parcel with only one of them, or only a
                    ' photo, is logged under ER_AperturaFichero, and the loop moves to the next
                    ' parcel without writing a summary line for it.
                    If BytesDXF Is Nothing Or BytesASC Is Nothing Then
                        Call GenLog(MyStreamWriterLog, ER_AperturaFichero, dr("PCATASTRAL1") & dr("PCATASTRAL2") & " Falta el fichero DXF o el ASC de la parcela", dr("PCATASTRAL1") & dr("PCATASTRAL2"))
                        Continue For
                    End If

                    ' streamDXF is consumed by sr1 during the manual pair scan, while streamDXF2
                    ' wraps the same bytes untouched at position zero for conectaLayersDXF, so the
                    ' layer load needs no rewinding of the first stream.
                    Dim streamDXF As New IO.MemoryStream(BytesDXF)
                    Dim streamASC As New IO.MemoryStream(BytesASC)
                    Dim streamDXF2 As New IO.MemoryStream(BytesDXF)

                    sr1 = New StreamReader(streamDXF)
                    sr2 = New StreamReader(streamASC)

                    'Cogemos el nombre del fichero de la referencia catastral
                    Dim expediente As String
                    ' expediente is the reference as stored in the database; it names the parcel
                    ' in every log line, is compared with the reference inside the ASC, and names
                    ' the summary and KML outputs.
                    expediente = dr("PCATASTRAL1") & dr("PCATASTRAL2")

                    Call GenLog(MyStreamWriterLog, ER_Informacion, "Comenzamos a procesar los FXCC " & expediente & ".DXF y " & expediente & ".ASC", "")
                    ' tramo prefixes every finding of this parcel and is also what the Catch block
                    ' reports, so an exception is attributed to the parcel being read when it
                    ' happened.
                    tramo = expediente & " "

                    'Iniciando  ------------------------------------------------
                    ' inicializaciones a 0 de contadores
                    Dim numLinea As Integer = 0
                    Dim tipreg1 As Integer = 0
                    ' definición de límites del fxcu1 / límites Xmin,Ymin,Xmax y Ymax
                    Dim xMin As Double = 99999999999999.0#
                    Dim yMin As Double = 99999999999999.0#
                    Dim xMax As Double = -99999999999999.0#
                    Dim yMax As Double = -99999999999999.0#

                    ' These arrays are indexed by significant floor, from 1 to the declared count,
                    ' with index 0 left for the parcel itself (SupPla(0) takes the parcel
                    ' surface). Their upper bound of 50 is the real limit: a declared count above
                    ' 50 indexes past the end, and the exception ends the whole run through the
                    ' Catch, although only counts above 30 are logged as strange.
                    Dim Plant(50) As String
                    Dim aNombrePlanta(50) As String
                    Dim aElementosPlanta(50) As String
                    Dim nusos(50) As CatObjects.Strings
                    Dim coduso2(50) As String
                    Dim SupPla(50) As Double

                    ' Holds one row per local recinto found around a centroid: its floor name and
                    ' number, declared surface, use code split into first word and full text, and
                    ' polygon. It is filled during the topology step.
                    Dim tablaDatosPlantas As DataTable
                    tablaDatosPlantas = New DataTable
                    With tablaDatosPlantas
                        .Columns.Add("PLANTASIG", Type.GetType("System.String"))
                        .Columns.Add("PLANTAREAL", Type.GetType("System.Int32"))
                        .Columns.Add("SUPERFICIE", Type.GetType("System.Double"))
                        .Columns.Add("ATRIBUTOIZDA", Type.GetType("System.String"))
                        .Columns.Add("ATRIBUTODCHA", Type.GetType("System.String"))
                        .Columns.Add("NUMLOCAL", Type.GetType("System.String"))
                        .Columns.Add("SHAPE", Type.GetType("System.Object"))
                    End With

                    ' factorTol multiplies every percentage tolerance in the local-area bands: 2
                    ' for massive runs and 1 otherwise, so a local over 40 is allowed a gap of 10%
                    ' or 5%.
                    Dim factorTol As Integer
                    Dim ASCColeccionUsos As CatObjects.Collection

                    If procesarMasivo Then
                        factorTol = 2
                    Else
                        factorTol = 1
                    End If

                    ASCColeccionUsos = New CatObjects.Collection
                    ASCColeccionUsos.Add(1, "", "")

                    'Leemos el fichero .ASC
                    Call GenLog(MyStreamWriterLog, ER_Informacion, "Comenzamos a procesar el fichero .ASC", "")
                    ' These are the two message endings appended to a field description. Calls to
                    ' COMPRUEBAasc that pass 3 report with ULTIMOCAR, and calls that pass 1 report
                    ' with VACIO.
                    Dim ULTIMOCAR = " no es numérico, contiene caracteres"
                    Dim VACIO = " es una cadena vacia"

                    'gerencia / municipio
                    Dim cabe1 As String
                    Dim cabe21 As String
                    Dim cabe22 As String
                    Dim cabe4 As String
                    Dim cabe51 As String
                    Dim sufijo As String
                    Dim cabe52 As String
                    Dim tipReg As String
                    Dim cabe53 As String

                    'referencia catastral
                    Dim fxcu3 As String
                    Dim fxcu31 As String

                    'linderos
                    Dim fxcu6 As String
                    Dim fxcu61 As String
                    Dim fxcu81 As String
                    Dim fxcu41 As String
                    Dim cabe6 As String
                    Dim cabe7 As String
                    Dim cabe8 As String
                    Dim cabe10 As String
                    Dim cabe101 As String
                    Dim cabe102 As String
                    Dim cabe103 As String

                    ' Superficies
                    Dim superBajoRas As String
                    Dim superBajoRas2 As String
                    Dim superSobreRas As String
                    Dim superTotConst As String
                    Dim plantasSignif As String

                    ' The ASC is read positionally: each call takes the next value from sr2 in the
                    ' fixed order below. A missing or extra line therefore shifts every later
                    ' field, and the errors cascade from that point.
                    If Not COMPRUEBAasc(sr2, numLinea, cabe1, 3) Then
                        Call GenLog(MyStreamWriterLog, ER_RefCatEnFicheroAsc, tramo & "El código de gerencia" & ULTIMOCAR, expediente)
                    End If

                    ' Calls with an empty body must stay: they advance sr2 past a field that is
                    ' read but not checked, and removing one would misalign every later field.
                    If Not COMPRUEBAasc(sr2, numLinea, cabe21, 1) Then
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, cabe22, 3) Then
                        Call GenLog(MyStreamWriterLog, ER_RefCatEnFicheroAsc, tramo & "El código de municipio" & ULTIMOCAR, expediente)
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, cabe4, 1) Then
                        Call GenLog(MyStreamWriterLog, ER_AlfaNumEnFicheroAsc, tramo & "El nombre del municipio" & VACIO, expediente)
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, cabe51, 3) Then
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, sufijo, 1) Then
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, cabe52, 1) Then
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, tipReg, 3) Then
                    End If

                    ' LeeAsc is used where the value is read without any check; its result is
                    ' ignored.
                    If LeeAsc(sr2, numLinea, cabe53) Then
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, fxcu3, 1) Then
                        Call GenLog(MyStreamWriterLog, ER_RefCatEnFicheroAsc, tramo & "La referencia de parcela" & VACIO, expediente)
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, fxcu31, 1) Then
                        Call GenLog(MyStreamWriterLog, ER_RefCatEnFicheroAsc, tramo & "La referencia del plano" & VACIO, expediente)
                    End If

                    'Si lo que hay es urbano rústico, debemos completar la referencia catastral.
                    If Len(fxcu3) = 5 And Len(fxcu31) = 9 Then
                        ' A five-character fxcu3 with a nine-character fxcu31 is rearranged into
                        ' two seven-character halves: the nine come first, then the five, and the
                        ' 14 characters are split in the middle. For example, fxcu31 "123456789"
                        ' and fxcu3 "ABCDE" give "123456789ABCDE", so fxcu3 becomes "1234567" and
                        ' fxcu31 "89ABCDE".
                        Dim ref12 As String
                        ref12 = fxcu31 & fxcu3
                        fxcu3 = Left(ref12, 7)
                        fxcu31 = Right(ref12, 7)
                    End If

                    ' Chequeo de la referencia catastral -----------------------------------------------
                    If UCase(fxcu3 & fxcu31) <> fxcu3 & fxcu31 Then
                        ' The test compares the joined reference with its own upper-case form, so
                        ' any lower-case letter in either half is reported once for the pair.
                        Call GenLog(MyStreamWriterLog, ER_RefCatEnFicheroAsc, tramo & "La referencia catastral debe venir en mayúsculas", expediente)
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, fxcu6, 1) Then
                        Call GenLog(MyStreamWriterLog, ER_AlfaNumEnFicheroAsc, tramo & "El literal DR del lindero derecho" & VACIO, expediente)
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, fxcu61, 1) Then
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, fxcu81, 1) Then
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, fxcu41, 1) Then
                        Call GenLog(MyStreamWriterLog, ER_AlfaNumEnFicheroAsc, tramo & "El literal IZ del lindero izquierdo" & VACIO, expediente)
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, cabe6, 3) Then
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, cabe7, 1) Then
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, cabe8, 1) Then
                        Call GenLog(MyStreamWriterLog, ER_AlfaNumEnFicheroAsc, tramo & "El literal FD del lindero de fondo" & VACIO, expediente)
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, cabe10, 3) Then
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, cabe101, 1) Then
                    End If

                    If LeeAsc(sr2, numLinea, cabe102) Then
                    End If
                    If LeeAsc(sr2, numLinea, cabe103) Then
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, superBajoRas, 3) Then
                        Call GenLog(MyStreamWriterLog, ER_NumericoEnFicheroAsc, tramo & "La superficie de parcela" & ULTIMOCAR, expediente)
                    End If
                    ' SupPla(0) keeps the parcel surface from the ASC. The floor loop compares
                    ' SupPla only for floors 1 and up, while superBajoRas itself is compared
                    ' separately with the computed outline area of floor 0.
                    SupPla(0) = MiVal(superBajoRas)

                    If Not COMPRUEBAasc(sr2, numLinea, superBajoRas2, 3) Then
                        Call GenLog(MyStreamWriterLog, ER_NumericoEnFicheroAsc, tramo & "La superficie bajo rasante" & ULTIMOCAR, expediente)
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, superSobreRas, 3) Then
                        Call GenLog(MyStreamWriterLog, ER_NumericoEnFicheroAsc, tramo & "La superficie sobre rasante" & ULTIMOCAR, expediente)
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, superTotConst, 3) Then
                        Call GenLog(MyStreamWriterLog, ER_NumericoEnFicheroAsc, tramo & "La superficie total construida" & ULTIMOCAR, expediente)
                    End If

                    If Not COMPRUEBAasc(sr2, numLinea, plantasSignif, 3) Then
                        Call GenLog(MyStreamWriterLog, ER_NumericoEnFicheroAsc, tramo & "El número de plantas significativas" & ULTIMOCAR, expediente)
                    End If

                    Dim plantrealasc As Integer
                    ' An empty count means no floor block follows; a non-numeric count is logged,
                    ' and plantrealasc gets no new value from this field.
                    If plantasSignif = "" Then
                        plantrealasc = 0
                    Else
                        If EsNumero(plantasSignif) Then
                            plantrealasc = Val(plantasSignif)
                        Else
                            Call GenLog(MyStreamWriterLog, ER_NumericoEnFicheroAsc, tramo & "El número de plantas no es numérico = " & plantasSignif, expediente)
                        End If
                    End If

                    ' Values outside 0 to 30 are only logged; the floor loop below still runs with
                    ' the same count.
                    If (plantrealasc < 0) Or (plantrealasc > 30) Then
                        Call GenLog(MyStreamWriterLog, ER_NumericoEnFicheroAsc, tramo & "El número de plantas significativas es extraño = " & CStr(plantrealasc), expediente)
                    End If

                    ' A positive total built surface makes the JPG mandatory; tieneFoto was set
                    ' while scanning the parcel's document rows.
                    If MiVal(superTotConst) > 0 Then
                        If Not tieneFoto Then
                            Call GenLog(MyStreamWriterLog, ER_FaltaFoto, tramo & "El FXCC tiene superficies construidas pero no trae foto.", expediente)
                        End If
                    End If

                    ' Marcamos el FXCC como entregado en Oracle
                    If Not modValCU1.frmHerramientasAdmin Is Nothing Then
                        ' The parcel is marked as delivered only when the admin tools form exists.
                        ' The office code is the numeric value of the first two characters of
                        ' cabe1, and the municipality code is that of cabe22; Val gives 0 for
                        ' empty or non-numeric text. A non-empty return from FXCU1BuenoParcela is
                        ' the failure text and is logged.
                        Dim gerencia As Integer = Val(Left(cabe1, 2))
                        Dim Municipio2 As Integer = Val(cabe22)
                        Dim CatastralAntigua As String = modValCU1.FXCU1BuenoParcela(gerencia, Municipio2, fxcu3, fxcu31)
                        If CatastralAntigua <> "" Then Call GenLog(MyStreamWriterLog, ER_MarcarFXCCEnSIGECA, "No se ha podido marcar como entregado el FXCC en Oracle. Causa del error: " & CatastralAntigua, expediente)
                    End If

                    'Controlamos que la referencia catastral venga definida correctamente
                    Dim esRefUrbana As Boolean
                    Dim ref0Parc As String, ref1Parc As String
                    ' Urban references are recognised by shape: five digits, a non-digit sixth
                    ' character, a final digit and an all-numeric fxcu31. For example, fxcu3
                    ' "12345A6" with fxcu31 "1234567" passes all four tests. Any other shape
                    ' counts as urban when the sixth character of fxcu3 is non-numeric and as
                    ' rural when it is numeric.
                    If EsNumero(Left(fxcu3, 5)) And Not EsNumero(Mid(fxcu3, 6, 1)) And EsNumero(Right(fxcu3, 1)) And EsNumero(fxcu31) Then
                        esRefUrbana = True 'Es urbana
                        ref0Parc = Right(fxcu31, 5)
                        ref1Parc = fxcu3 & Left(fxcu31, 2)
                    Else
                        ref0Parc = fxcu3
                        ref1Parc = fxcu31
                        If IsNumeric(Mid(fxcu3, 6, 1)) Then
                            esRefUrbana = False 'Es rústica
                        Else
                            esRefUrbana = True 'Es urbana
                        End If
                    End If

                    '¿El nombre del fichero es correcto?.En urbana viene el suf y en rústica no, por tanto debemos hacer doble comprobación
                    If UCase(expediente) = fxcu3 & fxcu31 Then
                        'Correcto
                    ElseIf (esRefUrbana And UCase(expediente) = Right(fxcu3, 1) & fxcu31) Or (Not esRefUrbana And UCase(expediente) = fxcu3) Then
                        ' The file name counts as old-style when it equals the last character of
                        ' fxcu3 plus fxcu31 for urban references, or fxcu3 alone for rural ones;
                        ' any other mismatch gets the message naming the expected file.
                        Call GenLog(MyStreamWriterLog, ER_MalaEstructuraDirectorio, tramo & "El nombre del fichero sigue el sistema antiguo. Ahora hay que poner la referencia catastral completa (14 posiciones)", expediente)
                    Else
                        Call GenLog(MyStreamWriterLog, ER_MalaEstructuraDirectorio, tramo & "El nombre del fichero no es correcto. Debería ser " & fxcu3 & fxcu31 & ".dxf", expediente)
                    End If

                    'Mete en un array las plantas y la superficie que ocupa.
                    Dim numpla As Integer = 0
                    Dim SupUsos As Double = 0
                    Dim np2 As Integer = 0
                    Dim pl As Integer
                    Dim j As Integer
                    Dim m As Integer
                    Dim nomPla As String
                    Dim CodUsoLimpio As String
                    Dim cod11 As String
                    Dim cod8 As String

                    'leemos las plantas del bloque iterativo
                    For pl = 1 To plantrealasc
                        ' Each significant floor is a block of three values (real-floor count,
                        ' floor name and number of uses), followed by that many pairs of use code
                        ' and surface. The reads stay in this order even when a value fails, so
                        ' one bad block throws the next ones off.
                        If Not COMPRUEBAasc(sr2, numLinea, Plant(pl), 3) Then
                            Call GenLog(MyStreamWriterLog, ER_AlfaNumEnFicheroAsc, tramo & "El número de plantas reales en la planta significativa " & CStr(pl) & "," & ULTIMOCAR, expediente)
                        Else
                            ' numpla adds the real floors only when the count parsed; for example,
                            ' blocks with 3 and 1 give numpla 4, later compared with the heights
                            ' coded on the general floor.
                            numpla = numpla + Val(Plant(pl)) ' numero total de plantas
                        End If

                        ASCColeccionUsos.Add(Plant(pl), "", "")

                        If Not COMPRUEBAasc(sr2, numLinea, aNombrePlanta(pl), 1) Then
                            Call GenLog(MyStreamWriterLog, ER_AlfaNumEnFicheroAsc, tramo & "El nombre de la planta en la planta significativa " & CStr(pl) & "," & VACIO, expediente)
                        End If
                        nomPla = " en la " & NombrePlanta(pl, aNombrePlanta)

                        If Not COMPRUEBAasc(sr2, numLinea, aElementosPlanta(pl), 3) Then
                            Call GenLog(MyStreamWriterLog, ER_NumericoEnFicheroAsc, tramo & "El número de usos registrados  en la planta significativa " & CStr(pl) & "," & ULTIMOCAR, expediente)
                        End If
                        ' A new list per floor collects the uses kept for comparison with the DXF;
                        ' it stays empty when the floor declares no uses.
                        nusos(pl) = New CatObjects.Strings
                        m = Val(aElementosPlanta(pl))

                        'Se leen todos los usos de la planta
                        For j = 1 To m
                            ' coduso2(pl) is overwritten for each use, so only the floor's last
                            ' code remains in the array; a code is checked with UsoValido only
                            ' when LeeAsc returns True.
                            If LeeAsc(sr2, numLinea, coduso2(pl)) Then
                                If Not UsoValido(coduso2(pl)) Then
                                    Call GenLog(MyStreamWriterLog, ER_AlfaNumEnFicheroAsc, tramo & "Código de uso no válido encontrado" & nomPla & ". Código: " & coduso2(pl), expediente)
                                End If
                            End If

                            CodUsoLimpio = UCase(Trim(coduso2(pl)))
                            ' cod11 is what GetFirstWord returns for the "." separator on the
                            ' cleaned code, and it is the value compared with the excluded
                            ' prefixes.
                            cod11 = GetFirstWord(CodUsoLimpio, ".", True)

                            'Si es puerta, acceso a portal y acceso a piso, los evitamos
                            If Left(cod11, 3) <> "PTO" And cod11 <> "HUE" And Left(cod11, 3) <> "TZA" And Left(cod11, 3) <> "POR" And Left(cod11, 3) <> "SOP" And Left(cod11, 3) <> "YSP" Then
                                ' Door, access and increased-surface codes (PTO, HUE, TZA, POR,
                                ' SOP, YSP) are left out of the floor's list. The same exclusions
                                ' apply when ListaUsosDXF is built, so the two counts compare the
                                ' same kinds of uses.
                                nusos(pl).Add(cod11)
                            End If
                            ' Here the whole cleaned code is compared, not its first word.
                            If CodUsoLimpio = "COMUN" Or CodUsoLimpio = "ACCES" Or CodUsoLimpio = "ESC" Then
                                Call GenLog(MyStreamWriterLog, ER_IDPuerta, tramo & "Identificador de puerta de vivienda incorrecto: " & cod11 & "." & CodUsoLimpio, expediente)
                            End If

                            ' Running out of lines ends the uses of this floor only; the outer
                            ' loop still moves on to the next block, and np2 still counts this
                            ' floor.
                            If sr2.EndOfStream Then
                                Call GenLog(MyStreamWriterLog, ER_FinFichero, tramo & "Fin de fichero prematuro leyendo usos en la planta significativa " & CStr(pl), expediente)
                                Exit For
                            End If

                            If Not COMPRUEBAasc(sr2, numLinea, cod8, 3) Then
                                Call GenLog(MyStreamWriterLog, ER_NumericoEnFicheroAsc, tramo & "La superficie dedicada a uso " & coduso2(pl) & " en la planta significativa " & CStr(pl) & "," & ULTIMOCAR, expediente)
                            Else
                                ' PTO and HUE uses are reported as not belonging in the ASC and
                                ' add nothing to either surface total.
                                If Left(cod11, 3) = "PTO" Or cod11 = "HUE" Then
                                    Call GenLog(MyStreamWriterLog, ER_NumUsosNoConcuerda, tramo & "No se debe incluir en el fichero ASC el uso " & coduso2(pl) & " en la planta significativa " & CStr(pl), expediente)
                                Else
                                    ' The surface is multiplied by the floor's real-floor count,
                                    ' so a use of 80 on a block with 3 real floors adds 240 to
                                    ' SupUsos, while SupPla of that block gets 80.
                                    SupUsos = SupUsos + MiVal(cod8) * MiVal(Plant(pl))
                                    ' SupUsos has already taken the full value. For the per-floor
                                    ' sum only, a value longer than seven characters without a
                                    ' point gets one after its seventh character, so "000012345"
                                    ' counts as 123.45.
                                    If InStr(cod8, ".", General.CompareMethod.Binary) = 0 And Len(cod8) > 7 Then cod8 = Left(cod8, 7) & "." & Right(cod8, Len(cod8) - 7)
                                    ' SupPla holds the per-block sum for one floor only; after the
                                    ' DXF is read, it is compared with the declared surfaces of
                                    ' that floor's centroids.
                                    SupPla(pl) = SupPla(pl) + Val(cod8)
                                End If
                            End If
                        Next j
                        ' Since the loop runs once per declared floor, np2 ends equal to
                        ' plantrealasc whenever the count is zero or more, and stays 0 for a
                        ' negative count.
                        np2 = np2 + 1 ' numero de vueltas del bucle
                    Next pl

                    ' Chequeo de la información del expediente   +++++++++++++++++++++++++++++++++++++
                    Dim xxx As String = ""
                    Dim ifxcu8 As String
                    Dim ifxcu81 As String
                    Dim ifxcu82 As String

                    If Not (sr2.EndOfStream) Then
                        xxx = sr2.ReadLine
                        numLinea = numLinea + 1

                        xxx = Trim(xxx)

                        ' When the line after the floors is the last in the file, only a non-empty
                        ' value not starting with EXPE is reported. When more lines follow, the
                        ' next three are read as year, number and issuing entity.
                        If Not (sr2.EndOfStream) Then
                            'Hay que comprobar que lo que hay es un expediente y, realmente, el final del fichero
                            If UCase(Left(xxx, 4)) <> "EXPE" Then
                                Call GenLog(MyStreamWriterLog, ER_NoExpediente, tramo & "Se encuentra " & "[" & xxx & "]" & " en lugar del literal [EXPEDIENTE]", expediente)
                            End If

                            If Not (LeeAsc(sr2, numLinea, ifxcu8)) Then
                                Call GenLog(MyStreamWriterLog, ER_NoExpediente, tramo & "El año del expediente no es correcto.", expediente)
                            End If

                            If Not (LeeAsc(sr2, numLinea, ifxcu81)) Then
                                Call GenLog(MyStreamWriterLog, ER_NoExpediente, tramo & "El número del expediente no es correcto.", expediente)
                            End If

                            If Not (LeeAsc(sr2, numLinea, ifxcu82)) Then
                                Call GenLog(MyStreamWriterLog, ER_NoExpediente, tramo & "El código de entidad generadora del expediente no es correcto.", expediente)
                            End If

                            'Alfanuméricos condicionales. Expedientes que no son expedientes de gerencia.
                            If ifxcu81 <> "" And ifxcu82 <> "" Then
                                ' An alphanumeric number is accepted except when the issuing
                                ' entity is 999; the test runs only when both values were read as
                                ' non-empty.
                                If Not (IsNumeric(ifxcu81)) And ifxcu82 = "999" Then
                                    Call GenLog(MyStreamWriterLog, ER_NumeroEXPErroneo, tramo & "El número de expediente es alfanumérico, y la entidad generadora es Gerencia (999).", expediente)
                                End If
                            End If

                            'Comprobaciones esencialmente númericas.
                            If Val(ifxcu8) < 1990 And Not (Val(ifxcu8) = 0) Then
                                ' Val gives 0 for an empty year, so a missing year is not flagged
                                ' here; "1989" is flagged, and "1990" or later is not.
                                Call GenLog(MyStreamWriterLog, ER_NoExpediente, tramo & "El año del expediente no es correcto:" & ifxcu8, expediente)
                            End If

                            If (Val(ifxcu81) = 0 And Val(ifxcu82) = 999) Then
                                ' A number that reads as 0 is flagged only for entity 999.
                                Call GenLog(MyStreamWriterLog, ER_NoExpediente, tramo & "El número del expediente no es correcto:" & ifxcu81, expediente)
                            End If

                            ' Val of an empty entity code is 0, so a missing code is flagged, as
                            ' is anything above 999.
                            If Val(ifxcu82) = 0 Or Val(ifxcu82) > 999 Then
                                Call GenLog(MyStreamWriterLog, ER_NoExpediente, tramo & "La entidad generadora del expediente no es correcta:" & ifxcu82, expediente)
                            End If

                            ' Above 900 the number must be numeric and no longer than eight
                            ' characters: "123456789" with entity 950 is flagged, "12345678" is
                            ' not.
                            If Val(ifxcu82) > 900 Then
                                If EsNumero(ifxcu81) Then
                                    If Val(ifxcu82) > 900 And Len(ifxcu81) > 8 Then
                                        Call GenLog(MyStreamWriterLog, ER_NoExpediente, tramo & "Expediente incorrecto: la entidad generadora es >900 y el expdiente es más largo de 8 posiciones", expediente)
                                    End If
                                Else
                                    Call GenLog(MyStreamWriterLog, ER_NoExpediente, tramo & "Expediente incorrecto: la entidad generadora es >900 y el expediente no es numerico", expediente)
                                End If

                            End If

                        Else
                            'Aquí entramos cuando los dos últimos registros son líneas vacias.
                            If xxx <> "" And UCase(Left(xxx, 4)) <> "EXPE" Then Call GenLog(MyStreamWriterLog, ER_NoExpediente, tramo & "Se encuentra " & "[" & xxx & "]" & " en lugar del literal [EXPEDIENTE]", expediente)
                        End If
                    End If

                    'Si el expediente es vacío probablemente es migrado.
                    If xxx = "" Then
                        ' An empty xxx covers both a file that ends right after the floor blocks
                        ' and a blank line there; otherwise EXPEDIENTE with the number is added to
                        ' the report at level zero.
                        Call GenLog(MyStreamWriterLog, ER_NoExpediente, tramo & "No existen datos del expediente.", expediente)
                    Else
                        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "EXPEDIENTE:" & ifxcu81, expediente)
                    End If

                    'Coincide número de plantas
                    If plantrealasc = np2 Then
                    Else
                        ' Given how np2 is counted, this branch is reached only when the declared
                        ' count is negative.
                        Call GenLog(MyStreamWriterLog, ER_NumPlantasError, tramo & "No coincide el número de plantas declarado= " & CStr(plantrealasc) & " con las reales del fichero .ASC= " & CStr(np2), expediente)
                    End If

                    ' Coincide la superficie sobre y bajo rasante con la suma de los usos ++++++++++++++++++++++++++++++++++++++++++
                    CompruebaSuperficiesASC(superBajoRas, superBajoRas2, superSobreRas, superTotConst, CLng(SupUsos))

                    ' Only an excess of the use surfaces over the declared total is checked here,
                    ' with a margin of 10: SupUsos 250 against 238 is logged (12), but against 260
                    ' it is not (-10).
                    If MiVal(CStr(SupUsos)) - MiVal(superTotConst) > 10 Then
                        Call GenLog(MyStreamWriterLog, ER_SuperConstruNOconcuerda, tramo & "La superfice por usos= " & CStr(SupUsos) & " no concuerda con la declarada Total Construida= " & CStr(MiVal(superTotConst)), expediente)
                    End If

                    ' The declared total must equal below-ground plus above-ground within 10
                    ' either way: 200 against 40 + 150 differs by exactly 10 and passes.
                    If Math.Abs(MiVal(superTotConst) - (MiVal(superBajoRas2) + MiVal(superSobreRas))) > 10 Then
                        Call GenLog(MyStreamWriterLog, ER_SuperConstruNOconcuerda, tramo & "La superficie total construida no es igual a sobre rasante + bajo rasante.", expediente)
                    End If

                    'Cerramos el fichero .ASC
                    sr2.Close()
                    ' The ASC reader is released before the DXF is read, so only sr1 remains open
                    ' during the pair scan.
                    sr2.Dispose()

                    'Si sólo queremos comprobar si el ASC se puede leer ahora salimos
                    If noValidarDXF Then
                        sr1.Close()
                        sr1.Dispose()
                        Exit Sub
                    End If

                    ' Line numbering restarts for the DXF readers.
                    numLinea = 0

                    'Definimos 3 DataTables virtuales en los que almacenaremos lo que obtengamos del DXF.
                    Dim dtDXF As DataTable
                    Dim dtTXTDXF As DataTable
                    Dim dtText As DataTable
                    dtDXF = New DataTable
                    dtTXTDXF = New DataTable
                    dtText = New DataTable

                    'Definimos las columnas del datatable DXF
                    dtDXF.Columns.Add("PLANTA", Type.GetType("System.Int32"))
                    dtDXF.Columns.Add("TIPO", Type.GetType("System.String"))
                    dtDXF.Columns.Add("SHAPE", Type.GetType("System.Object"))
                    dtDXF.Columns.Add("LAYER", Type.GetType("System.String"))

                    'Definimos las columnas del datatable de textos
                    dtTXTDXF.Columns.Add("PLANTA", Type.GetType("System.Int32"))
                    dtTXTDXF.Columns.Add("TIPO", Type.GetType("System.String"))
                    dtTXTDXF.Columns.Add("X", Type.GetType("System.Double"))
                    dtTXTDXF.Columns.Add("Y", Type.GetType("System.Double"))
                    dtTXTDXF.Columns.Add("TEXTO", Type.GetType("System.String"))
                    dtTXTDXF.Columns.Add("LAYER", Type.GetType("System.String"))

                    'Definimos las columnas del datatable centroides
                    dtText.Columns.Add("PLANTA", Type.GetType("System.Int32"))
                    dtText.Columns.Add("X", Type.GetType("System.Double"))
                    dtText.Columns.Add("Y", Type.GetType("System.Double"))
                    dtText.Columns.Add("USO", Type.GetType("System.String"))
                    dtText.Columns.Add("SUPERFICIE", Type.GetType("System.Double"))
                    dtText.Columns.Add("LAYER", Type.GetType("System.String"))


                    'SEGUNDA PARTE: DXF
                    '-----------------------------------------------------------------------------------
                    Call GenLog(MyStreamWriterLog, ER_Informacion, "Comenzamos a procesar el fichero .DXF", "")

                    'Vamos a comprobar la estructura del DXF
                    Dim SubTiposDXF As New CatObjects.Strings
                    ' The list starts with VERTEX and SEQEND so these two take positions 0 and 1;
                    ' every other entity name the scan does not recognise is appended and reported
                    ' afterwards from position 2 on.
                    SubTiposDXF.Add("VERTEX") 'El VERTEX (punto de la polilinea) y el SEQEND (fin de la polilinea) tienen que estar
                    SubTiposDXF.Add("SEQEND")
                    Dim extraSecciones As Boolean = False

                    Dim CodigoLinea As String = ""
                    Dim codigodxf As String
                    Dim contenidodxf As String
                    ' A DXF is a sequence of pairs: a group-code line followed by a value line. At
                    ' this outer level only a "0 SECTION" pair followed by "2 ENTITIES" is parsed;
                    ' any other pair read here marks extra sections, as does a section named
                    ' anything other than TABLES. The scan stops for good when the ENTITIES
                    ' section ends, so nothing after it is examined.
                    While Not (sr1.EndOfStream)
                        'Leemos el par de códigos
                        If Not Lee2dxf(sr1, numLinea, codigodxf, contenidodxf) Then Exit While

                        If Val(Trim(codigodxf)) = 0 And contenidodxf = "SECTION" Then
                            If Not Lee2dxf(sr1, numLinea, codigodxf, contenidodxf) Then Exit While
                            If Val(Trim(codigodxf)) = 2 And contenidodxf = "ENTITIES" Then
                                tipreg1 = 0

                                While True

                                    ' After TEXT and LWPOLYLINE, the next entity's opening pair is
                                    ' already in codigodxf and contenidodxf. tipreg1 is then 1, so
                                    ' this branch skips one read and clears the flag instead.
                                    If tipreg1 = 0 Then
                                        'Salimos si no hay más líneas
                                        If Not Lee2dxf(sr1, numLinea, codigodxf, contenidodxf) Then Exit While
                                    Else
                                        tipreg1 = 0
                                    End If

                                    ' Only pairs with group code 0 open an entity; any other pair
                                    ' left over is skipped until the next 0.
                                    If Val(Trim(codigodxf)) = 0 Then
                                        Select Case contenidodxf
                                            Case "LINE", "LWLINE" 'Entidad LINE
                                                Call Linea(dtDXF, sr1, numLinea, codigodxf, contenidodxf, xMin, yMin, xMax, yMax)

                                            Case "POINT" 'Centroide
                                                Call modDXF.Punto(sr1, numLinea, codigodxf, contenidodxf, xMin, yMin, xMax, yMax)

                                            Case "TEXT" 'textos
                                                If Not modDXF.texto(dtTXTDXF, sr1, numLinea, codigodxf, contenidodxf, xMin, yMin, xMax, yMax) Then
                                                    ' The message quotes the last row in dtTXTDXF, hence
                                                    ' its wording about a text at or just after those
                                                    ' coordinates.
                                                    Call GenLog(MyStreamWriterLog, ER_Topologia, tramo & "Texto erróneo en (o justo a continuación de) coordenadas " & dtTXTDXF.Rows(dtTXTDXF.Rows.Count - 1)("X") & ", " & dtTXTDXF.Rows(dtTXTDXF.Rows.Count - 1)("Y") & " " & dtTXTDXF.Rows(dtTXTDXF.Rows.Count - 1)("texto"), expediente)
                                                End If

                                                tipreg1 = 1 ' ya se ha leído el siguiente par de códigos

                                            Case "POLYLINE" 'polilíneas (un conjunto de líneas)
                                                ' Polilinea leaves the polyline's line code in
                                                ' CodigoLinea; an empty code and a code without "-"
                                                ' are logged separately.
                                                Call Polilinea(dtDXF, sr1, numLinea, codigodxf, contenidodxf, xMin, yMin, xMax, yMax, CodigoLinea)
                                                If CodigoLinea = "" Then
                                                    Call GenLog(MyStreamWriterLog, ER_CodigoLinea, tramo & "Algún valor en el código de línea '" & CodigoLinea & "' no es válido", expediente)
                                                Else
                                                    If InStr(1, CodigoLinea, "-", General.CompareMethod.Binary) = 0 Then Call GenLog(MyStreamWriterLog, ER_CodigoLinea, tramo & "El código de línea '" & CodigoLinea & "' no es válido", expediente)
                                                End If

                                            Case "LWPOLYLINE" 'lwpolilíneas
                                                Call LwPolilinea(dtDXF, sr1, numLinea, codigodxf, contenidodxf, xMin, yMin, xMax, yMax)
                                                tipreg1 = 1 ' ya se ha leído el siguiente par de códigos

                                            Case "ENDSEC"
                                                ' ENDSEC ends the entity section; the Exit While
                                                ' after this inner loop then leaves the outer scan
                                                ' too.
                                                Exit While

                                            Case Else
                                                ' Unknown entity names are collected here for a
                                                ' single report once the scan ends.
                                                SubTiposDXF.Add(contenidodxf)

                                        End Select

                                    End If

                                End While

                                Exit While
                            End If

                            ' TABLES is the only section tolerated besides ENTITIES.
                            If Val(Trim(codigodxf)) = 2 And contenidodxf <> "TABLES" Then extraSecciones = True

                        Else
                            extraSecciones = True
                        End If
                    End While

                    'Cerramos el stream del dxf
                    sr1.Close()
                    ' streamDXF2 stays open for the layer load below.
                    sr1.Dispose()

                    'Si hay extra de secciones, damos un error.
                    If extraSecciones Then
                        Call GenLog(MyStreamWriterLog, ER_PrimitivaNoReconocida, tramo & "El fichero DXF solo debe contener la SECTION = ENTITIES", expediente)
                    End If

                    'Cualquier entidad distinta de VERTEX y SEQEND no es válida
                    If SubTiposDXF.Count > 2 Then
                        ' The loop counts from 3 to Count but reads Item(iii - 1), so with Count 4
                        ' the names at positions 2 and 3, the ones not seeded, are reported.
                        For iii As Integer = 3 To SubTiposDXF.Count
                            Call GenLog(MyStreamWriterLog, ER_PrimitivaNoReconocida, tramo & "Entidad de primitiva = " & SubTiposDXF.Item(iii - 1) & " no válida", expediente)
                        Next
                    End If

                    'Conectamos el DXF en memoria a las capas
                    If Not Conexiones.conectaLayersDXF(streamDXF2, dLayerGeneral, dLayerArea, dLayerTextos, dLayerText, "Memoria") Then
                        ' A DXF that cannot be loaded as layers ends this parcel's checks, and no
                        ' summary line is written for it.
                        Call GenLog(MyStreamWriterLog, ER_AperturaFichero, tramo & "No se ha podido abrir el fichero DXF. Posiblemente está corrupto", expediente)
                        Continue For 'Pasamos a la siguiente parcela. Está corrupto el DXF
                    End If

                    Dim rs As CatObjects.RecordSet = dLayerArea.Records

                    ' Controlamos que las líneas del DXF tengan una capa definida -------------------------------------------------------------
                    Dim s1 As String = ""
                    Dim colt As Boolean = False

                    ' Every record of the area layer is classified by its layer name. The floor is
                    ' the text before the first "-", trimmed, from its third character on, and the
                    ' kind is the last two characters: "XX3 - LP" gives floor 3 and kind LP. Only
                    ' LP, LI, LS and LF are kept; other kinds with a "-" are dropped silently, and
                    ' names without "-" are logged.
                    rs.MoveFirst()
                    dtDXF.Rows.Clear()
                    While rs.EOF = False

                        s1 = rs.ValorCampo("Layer")
                        If InStr(1, s1, "-", General.CompareMethod.Binary) <> 0 Then
                            Dim codpla As String
                            codpla = Left(s1, (InStr(1, s1, "-", General.CompareMethod.Binary) - 1))
                            codpla = Trim(codpla)
                            codpla = Mid(codpla, 3)

                            If Right(s1, 2) = "LP" Or Right(s1, 2) = "LI" Or Right(s1, 2) = "LS" Or Right(s1, 2) = "LF" Then
                                ' A record whose SHAPE is null is logged and not added, so it
                                ' takes no part in the topology.
                                If IsNull(rs.fields("SHAPE").Value) Then
                                    Call GenLog(MyStreamWriterLog, ER_CodigoLinea, tramo & "El código de línea '" & s1 & "' contiene datos de geometría no válidos", expediente)
                                Else
                                    dtDXF.Rows.Add()
                                    Dim nf As Integer = dtDXF.Rows.Count - 1
                                    dtDXF.Rows(nf)("PLANTA") = MiVal(codpla)
                                    dtDXF.Rows(nf)("TIPO") = Right(s1, 2)
                                    dtDXF.Rows(nf)("SHAPE") = rs.fields("SHAPE").Value
                                End If

                            End If

                        Else
                            Call GenLog(MyStreamWriterLog, ER_CodigoLinea, tramo & "El código de línea '" & s1 & "' no es válido", expediente)
                        End If
                        rs.MoveNext()
                    End While

                    'Fin del chequeo de las layers --------------------------------------------

                    'Extraemos los centroides de los textos de uso
                    Dim planta As Integer
                    Dim textocoduso As String
                    Dim textosuperficie As String
                    Dim xtexto As Double
                    Dim ytexto As Double
                    Dim cuadrado As Integer = 0
                    ' Texts of kind AA and AU become centroids, with their text as the use;
                    ' SUPERFICIE stays empty until the matching loop below, which assigns it for
                    ' every row.
                    For Each dr1 As DataRow In dtTXTDXF.Rows
                        planta = dr1("PLANTA")
                        textocoduso = dr1("TIPO")
                        textosuperficie = dr1("TEXTO")
                        xtexto = dr1("X")
                        ytexto = dr1("Y")
                        If textocoduso = "AA" Or textocoduso = "AU" Then
                            dtText.Rows.Add()
                            Dim filaCent As Integer = dtText.Rows.Count - 1
                            dtText.Rows(filaCent)("PLANTA") = planta
                            dtText.Rows(filaCent)("X") = xtexto
                            dtText.Rows(filaCent)("Y") = ytexto
                            dtText.Rows(filaCent)("USO") = textosuperficie
                        End If
                    Next dr1
                    ' The centroid count is reported for each parcel at level zero.
                    erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "NUM_CENTROIDES:" & CStr(dtText.Rows.Count), expediente)

                    ' Los textos se ordenan por X creciente para buscar la superficie asociada a cada centroide
                    dtTXTDXF = OrdenaDataTable(dtTXTDXF, "X")
                    Dim indc As Integer
                    Dim rowText As DataRow
                    Dim Mayor As Boolean
                    Dim SuperTextoCentroide As String
                    Dim PosYtxt3 As Double
                    Dim xtext1 As Double
                    Dim ytext1 As Double

                    '--- dtText   Datatable con X,Y,PLanta y Uso
                    ' dtTXTDXF  Tabla con las coordenadas de los textos y anotaciones
                    For Each rowText In dtText.Rows
                        Mayor = False
                        xtext1 = rowText("x")
                        ytext1 = rowText("y")
                        planta = rowText("PLANTA")
                        ' The starting text "-1E-06" is numeric but negative, so a centroid with
                        ' no nearby surface text ends with SUPERFICIE -0.000001 and is reported as
                        ' missing its text.
                        SuperTextoCentroide = CStr(-0.000001)

                        'Partimos ordenados desde el primer texto empezando por la 'X' hasta que encontramos el que
                        'está dentro del rango del centroide (+/- 5cm.).
                        For indc = 0 To dtTXTDXF.Rows.Count - 1
                            If dtTXTDXF.Rows(indc)("X") >= xtext1 - 0.05 Then Exit For
                        Next
                        Dim indiniText As Integer = indc

                        For indc = indiniText To dtTXTDXF.Rows.Count - 1
                            If dtTXTDXF.Rows(indc)("X") > xtext1 + 0.05 Then Exit For 'Si ya lo hemos pasado vamos fuera del bucle
                            textocoduso = dtTXTDXF.Rows(indc)("TIPO")
                            'Si es un texto de superficie y la planta que tiene es la misma que la nuestra...
                            If textocoduso = "AS" And dtTXTDXF.Rows(indc)("PLANTA") = planta Then
                                ' A surface text on the same floor at exactly the centroid's
                                ' height is taken at once; the comparison is exact, with no
                                ' tolerance.
                                If dtTXTDXF.Rows(indc)("Y") = ytext1 Then
                                    textosuperficie = dtTXTDXF.Rows(indc)("TEXTO")
                                    If IsNumeric(textosuperficie) Then
                                        rowText("SUPERFICIE") = Val(textosuperficie)
                                    Else
                                        Call GenLog(MyStreamWriterLog, ER_SuperficieRecinto, tramo & "La superficie no es un valor numérico, vale: '" & textosuperficie & "'", expediente)
                                        rowText("SUPERFICIE") = 0.0
                                    End If
                                    Mayor = True
                                    Exit For
                                    'Si no está a la misma altura buscamos el que hay justo encima hasta 80cm.
                                ElseIf (dtTXTDXF.Rows(indc)("Y") <= ytext1 + 0.8 And dtTXTDXF.Rows(indc)("Y") >= ytext1 - 0.05) Then
                                    SuperTextoCentroide = dtTXTDXF.Rows(indc)("TEXTO")
                                    PosYtxt3 = dtTXTDXF.Rows(indc)("Y")
                                End If
                            End If
                        Next

                        If Not Mayor Then
                            ' When only an offset text was found, the centroid's Y is moved to
                            ' that text's Y. A non-numeric text is logged and taken as 0.
                            If Not IsNumeric(SuperTextoCentroide) Then
                                Call GenLog(MyStreamWriterLog, ER_SuperficieRecinto, tramo & "La superficie no es un valor numérico, vale: '" & SuperTextoCentroide & "'", expediente)
                                SuperTextoCentroide = "0"
                            End If
                            ' With no candidate, the text still holds the negative starting value
                            ' and the missing-text branch runs; a non-numeric candidate, already
                            ' set to 0, still moves the centroid.
                            If Val(SuperTextoCentroide) >= 0 Then
                                rowText("SUPERFICIE") = Val(SuperTextoCentroide)
                                rowText("Y") = PosYtxt3
                                Mayor = True
                            Else
                                rowText("SUPERFICIE") = -0.000001
                                Call GenLog(MyStreamWriterLog, ER_CentroideSuperficie, tramo & "Falta texto de superficie para uso= " & rowText("USO") & " en " & NombrePlanta(planta, aNombrePlanta) & " X=" & rowText("X") & "; Y=" & rowText("Y"), expediente)
                            End If
                        End If
                    Next


                    ' DESARROLLO DE LA TOPOLOGIA --------------------------------------------------------------------------------
                    Dim ComponentesPoligono(10) As Integer
                    Dim VectorX(100) As Double
                    Dim VectorY(100) As Double
                    Dim TramLineas2 As New Tramifica
                    Dim TramLineas1 As New Tramifica

                    'TramLineas1: Tramificación de construidos.
                    TramLineas1.Precision = 0.01 'tolerancias a 1 centímetro
                    TramLineas1.PrimeraLineaRigida = 0
                    TramLineas1.TolLineas = 0.01
                    TramLineas1.TolPuntos = 0.01
                    TramLineas1.TolRedondeo = 0.0
                    TramLineas1.XOffset = (xMax + xMin) / 2
                    TramLineas1.YOffset = (yMax + yMin) / 2

                    'TramLineas2: Tramificación del contorno de la LP.
                    TramLineas2.Precision = 0.0005
                    TramLineas2.TolPuntos = 0.0095
                    TramLineas2.TolLineas = 0.009
                    TramLineas2.TolRedondeo = 0.0
                    TramLineas2.XOffset = (xMax + xMin) / 2
                    TramLineas2.YOffset = (yMax + yMin) / 2

                    'Comprobamos que había elementos lineales en el DXF
                    If dtDXF.Rows.Count = 0 Then
                        Call GenLog(MyStreamWriterLog, ER_CodigoLinea, tramo & "No se encuentran elementos lineales en ninguna de las plantas", expediente)
                    End If

                    ' For rural references a missing LF line is reported unless only essential
                    ' checks run; urban references skip this check.
                    If Not esRefUrbana Then
                        Dim drv() As DataRow = dtDXF.Select("TIPO='LF'")
                        If drv.Length = 0 Then
                            If Not soloEsenciales Then
                                Call GenLog(MyStreamWriterLog, ER_FlechaViviendaNoExiste, tramo & "No se ha encontrado línea de acceso a vivienda en Planta General", expediente)
                            End If
                        End If
                    End If

                    'Iniciamos una serie de colecciones y objetos.
                    Dim ColPlantaGen As New CatObjects.Collection 'Contendrá la planta general y todas las subparcelas de planta general
                    Dim ListaAlturasSobre As New CatObjects.Strings
                    Dim ListaAlturasBajo As New CatObjects.Strings
                    Dim PlantaGeneral As CatObjects.Polygon = Nothing
                    Dim PoliLocal As CatObjects.Polygon
                    Dim numPartes As Integer
                    Dim numPuntos As Integer
                    Dim idDangle As Integer
                    Dim altSobre As Double, altBajo As Double, altSobreMax As Double
                    Dim Mas As String
                    Dim pl2 As Integer

                    'Hacemos un bucle para leer los recintos de cada planta del DXF
                    '--------------------------------------------------------------------
                    For pl2 = 0 To np2

                        Dim ColPol As New CatObjects.Collection
                        Dim AreaSubparc As Double = 0
                        Dim hayLP As Boolean = False

                        'Limpiamos las tramificaciones para empezar a acumular las de esta planta
                        TramLineas1.Clear()
                        TramLineas2.Clear()

                        nomPla = " en la " & NombrePlanta(pl2, aNombrePlanta)

                        'Contamos los centroides y los textos de superficie de la planta
                        Dim ContCentroides As Integer = 0
                        Dim ContTextosSup As Integer = 0
                        Dim resTram As Integer
                        Dim ListaUsosDXF As CatObjects.Strings
                        Dim maxAltSobre As Double, maxAltBajo As Double, maxAltSobreMax As Double, supSobre As Double, supBajo As Double
                        Dim ListaTextosAU As CatObjects.Strings
                        Dim tsc As Integer

                        ' ContTextosSup counts the floor's AS texts plus the centroids left with a
                        ' negative surface, so a centroid lacking its text adds one to each side
                        ' and does not look like a missing centroid. With 5 AS texts and 4 matched
                        ' centroids, one missing centroid is reported.
                        For Each rowCent As DataRow In dtText.Rows
                            If rowCent("Planta") = pl2 Then
                                ContCentroides = ContCentroides + 1
                                If rowCent("Superficie") < 0 Then ContTextosSup = ContTextosSup + 1
                            End If
                        Next

                        For Each rowTx As DataRow In dtTXTDXF.Rows
                            textocoduso = rowTx("TIPO")
                            If textocoduso = "AS" And rowTx("PLANTA") = pl2 Then ContTextosSup = ContTextosSup + 1
                        Next

                        If ContTextosSup > ContCentroides Then
                            If ContTextosSup - ContCentroides = 1 Then
                                Call GenLog(MyStreamWriterLog, ER_CentroideUso, tramo & "Falta un centroide de uso " & nomPla & " (hay " & CStr(ContTextosSup) & " textos de superficie y " & CStr(ContCentroides) & " de uso)", expediente)
                            Else
                                Call GenLog(MyStreamWriterLog, ER_CentroideUso, tramo & "Faltan " & CStr(ContTextosSup - ContCentroides) & " centroides de uso " & nomPla & " (hay " & CStr(ContTextosSup) & " textos de superficie y " & CStr(ContCentroides) & " de uso)", expediente)
                            End If
                        End If

                        'Cargamos las líneas de la planta en las tramificaciones
                        For Each rowLin As DataRow In dtDXF.Rows
                            If rowLin("PLANTA") = pl2 Then
                                If rowLin("TIPO") = "LP" Then hayLP = True
                                If ComprobarTopologia And rowLin("TIPO") <> "LF" Then
                                    PoliCreate2(rowLin("SHAPE"), numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                                    TramLineas1.AddPoliLinea(1, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                    If rowLin("TIPO") = "LP" Then TramLineas2.AddPoliLinea(1, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                End If
                            End If
                        Next

                        If Not hayLP Then
                            Call GenLog(MyStreamWriterLog, ER_LpNoExiste, tramo & "No se ha encontrado linea perimetral" & nomPla, expediente)
                        End If

                        If ComprobarTopologia Then

                            'Chequeo de la LP. Generamos el recinto de la planta
                            '-------------------------------------------------------------
                            TramLineas2.EjecutaTramificacion()
                            TramLineas2.ConstruyePoligonos(1)
                            numPartes = modCadenas.UBound(ComponentesPoligono, 0)
                            numPuntos = modCadenas.UBound(VectorX, 0)
                            resTram = TramLineas2.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))

                            ' Only the array that is too small is enlarged, to one element beyond
                            ' the size returned, before the fetch is repeated.
                            If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                                'No había memoria suficiente para contener los datos de salida
                                If numPartes > modCadenas.UBound(ComponentesPoligono, 0) Then ReDim ComponentesPoligono(numPartes + 1)
                                If numPuntos > modCadenas.UBound(VectorX, 0) Then
                                    ReDim VectorX(numPuntos + 1)
                                    ReDim VectorY(numPuntos + 1)
                                End If
                                resTram = TramLineas2.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                            End If

                            If Not (resTram = 1) Then
                                If hayLP Then
                                    Call GenLog(MyStreamWriterLog, ER_Topologia, tramo & "La línea perimetral " & nomPla & " no está cerrada", expediente)
                                Else
                                    'No hay perímetro, error
                                    Call GenLog(MyStreamWriterLog, ER_Topologia, tramo & "No existe la línea perimetral " & nomPla, expediente)
                                End If

                            Else
                                Dim nvecesencontrada As Integer = 1
                                Dim PoliDestiza1 As CatObjects.Polygon
                                Dim PoliDestiza2 As CatObjects.Polygon
                                Dim PoliNueva As CatObjects.Polygon

                                ' PlantaGeneral is built apart from the polygon placed in ColPol,
                                ' because parts of later separate outlines are appended to
                                ' PlantaGeneral while ColPol keeps each outline as its own
                                ' polygon.
                                PlantaGeneral = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                                PoliDestiza1 = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                                ColPol.Add(PoliDestiza1, "", "")

                                ' Further polygons are fetched until the result is no longer 1.
                                ' One that does not overlap the outline gathered so far is a
                                ' separate plot: it is counted, stored in ColPol and merged into
                                ' PlantaGeneral, while overlapping ones are ignored.
                                While resTram = 1
                                    resTram = TramLineas2.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                    If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                                        If numPartes > modCadenas.UBound(ComponentesPoligono, 0) Then ReDim ComponentesPoligono(numPartes + 1)
                                        If numPuntos > modCadenas.UBound(VectorX, 0) Then
                                            ReDim VectorX(numPuntos + 1)
                                            ReDim VectorY(numPuntos + 1)
                                        End If
                                        resTram = TramLineas2.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                    End If
                                    If resTram = 1 Then
                                        'Si el nuevo polígono no se solapa con el recinto, es un recinto separado y se añade
                                        PoliDestiza2 = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                                        If Not ShapeOverlap(PoliDestiza2, PlantaGeneral, 0, True) Then
                                            nvecesencontrada = nvecesencontrada + 1
                                            PoliNueva = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                                            ColPol.Add(PoliNueva, "", "")
                                            For Each parte As CatObjects.Points In PoliNueva.Parts
                                                PlantaGeneral.Parts.Add(parte, "")
                                            Next
                                        End If
                                    End If
                                End While

                                If pl2 = 0 Then
                                    If nvecesencontrada > 1 Then Call GenLog(MyStreamWriterLog, ER_VariosRecintos, tramo & "La parcela tiene varios recintos separados (" & CStr(nvecesencontrada) & ").", expediente)

                                    ' The floor-0 area must match the ASC parcel surface within
                                    ' 10, or within 10% of the mean of the two. Computed 500
                                    ' against declared 520 differs by 20, but 40 is below 102, so
                                    ' it passes. 100 against 125 differs by 25, and 50 exceeds
                                    ' 22.5, so it is logged.
                                    If Math.Abs(PlantaGeneral.Area - MiVal(superBajoRas)) > 10 Then
                                        'Si no cuadra el error contempla además si la diferencia supera el 10%
                                        If 2 * Math.Abs(PlantaGeneral.Area - MiVal(superBajoRas)) > 0.1 * (PlantaGeneral.Area + MiVal(superBajoRas)) Then
                                            Call GenLog(MyStreamWriterLog, ER_SuperConstruNOconcuerda, tramo & "No coincide la superficie del solar, calculada= " & CStr(PlantaGeneral.Area) & " con la declarada= " & CStr(MiVal(superBajoRas)) & " en el .ASC", expediente)
                                        End If
                                    End If
                                    ' The assignment makes ColPlantaGen refer to the same
                                    ' collection as ColPol, so locals later added to ColPlantaGen
                                    ' on floor 0 also go into this floor's ColPol. When the
                                    ' floor-0 outline does not close, ColPlantaGen stays as
                                    ' created for the parcel, empty until floor-0 locals are
                                    ' added.
                                    ColPlantaGen = ColPol
                                End If
                            End If

                            'Buscamos tramos abiertos en la línea perimetral
                            numPartes = modCadenas.UBound(ComponentesPoligono, 0)
                            numPuntos = modCadenas.UBound(VectorX, 0)
                            Dim ColDangles As CatObjects.Collection
                            ColDangles = New CatObjects.Collection
                            resTram = 1
                            While resTram = 1
                                numPartes = modCadenas.UBound(ComponentesPoligono, 0)
                                numPuntos = modCadenas.UBound(VectorX, 0)
                                resTram = TramLineas2.GetDangle(idDangle, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                                    If numPartes > modCadenas.UBound(ComponentesPoligono, 0) Then ReDim ComponentesPoligono(numPartes + 1)
                                    If numPuntos > modCadenas.UBound(VectorX, 0) Then
                                        ReDim VectorX(numPuntos + 1)
                                        ReDim VectorY(numPuntos + 1)
                                    End If
                                    resTram = TramLineas2.GetDangle(idDangle, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                End If
                                If resTram = 1 Then ColDangles.Add(ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY), "", "")
                            End While

                            If ColDangles.Count > 0 Then
                                ColDangles = LineasUnion(ColDangles, TramLineas2.TolPuntos, 0.01)
                                If ColDangles.Count > 0 Then
                                    Dim lineaAbierta As CatObjects.Line
                                    Dim extremo1 As CatObjects.Point
                                    Dim extremo2 As CatObjects.Point
                                    lineaAbierta = CType(ColDangles(1), CatObjects.Line)
                                    numPuntos = lineaAbierta.Parts(0).Count
                                    extremo1 = lineaAbierta.Parts(0)(0)
                                    extremo2 = lineaAbierta.Parts(0)(numPuntos - 1)
                                    Call GenLog(MyStreamWriterLog, ER_Topologia, tramo & "Existen tramos abiertos en la línea perimetral " & nomPla & ". Extremo1 x= " & CStr(extremo1.X) & ", Y= " & CStr(extremo1.Y) & ". Extremo2 x= " & CStr(extremo2.X) & ", Y= " & CStr(extremo2.Y), expediente)
                                End If
                            End If

                            If pl2 = 0 Then drFila("SHAPE") = PlantaGeneral

                            'Generamos los recintos de los locales y los comparamos con los centroides
                            TramLineas1.EjecutaTramificacion()
                            TramLineas1.ConstruyePoligonos(1)

                            Dim supDeclarada As Double
                            Dim supCalculada As Double
                            Dim difPorc As Double
                            Dim codlocal As String
                            Dim filaPlanta As Integer
                            Dim usoDcha As String
                            Dim usoIzda As String
                            Dim centroLocal As CatObjects.Point
                            Dim ColDif As CatObjects.Collection
                            Dim PoliFuera As CatObjects.Polygon
                            Dim centroFuera As CatObjects.Point

                            For Each rowCent As DataRow In dtText.Rows
                                If rowCent("PLANTA") = pl2 Then
                                    numPartes = modCadenas.UBound(ComponentesPoligono, 0)
                                    numPuntos = modCadenas.UBound(VectorX, 0)
                                    resTram = TramLineas1.GetPoligonoCentroide(CDbl(rowCent("X")), CDbl(rowCent("Y")), numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                    If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                                        If numPartes > modCadenas.UBound(ComponentesPoligono, 0) Then ReDim ComponentesPoligono(numPartes + 1)
                                        If numPuntos > modCadenas.UBound(VectorX, 0) Then
                                            ReDim VectorX(numPuntos + 1)
                                            ReDim VectorY(numPuntos + 1)
                                        End If
                                        resTram = TramLineas1.GetPoligonoCentroide(CDbl(rowCent("X")), CDbl(rowCent("Y")), numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                    End If

                                    If resTram = 1 Then
                                        supDeclarada = CDbl(rowCent("SUPERFICIE"))
                                        PoliLocal = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                                        ' A centroid with a negative surface skips the comparison
                                        ' and the floor sum, but it still gets a row and the
                                        ' containment checks below.
                                        If supDeclarada >= 0 Then
                                            supCalculada = PoliLocal.Area
                                            codlocal = UCase(Trim(CStr(rowCent("USO"))))
                                            codlocal = GetFirstWord(codlocal, ".", True)
                                            ' PTO and HUE locals are not compared. On upper floors
                                            ' the computed area of TZA, SOP, POR and YSP is halved
                                            ' first, while the declared value added to the floor
                                            ' sum stays whole.
                                            If Left(codlocal, 3) <> "PTO" And codlocal <> "HUE" Then
                                                'Superficies incrementadas: cuentan la mitad fuera de planta general
                                                If pl2 <> 0 Then
                                                    If Left(codlocal, 3) = "TZA" Or codlocal = "SOP" Or Left(codlocal, 3) = "POR" Or Left(codlocal, 3) = "YSP" Then supCalculada = supCalculada / 2
                                                End If
                                                ' difPorc is the gap relative to the mean of both
                                                ' areas: 48 against 50 gives 2·2/98·100 ≈ 4.1%. The
                                                ' band is picked by the smaller of the two values,
                                                ' since either value at or under a limit selects it,
                                                ' so 4 against 12 uses the 5 m band. Two zero areas
                                                ' give NaN, which exceeds no threshold, so nothing
                                                ' is logged.
                                                difPorc = 2 * Math.Abs(supCalculada - supDeclarada) / (supCalculada + supDeclarada) * 100
                                                If supCalculada <= 2 Or supDeclarada <= 2 Then
                                                    If difPorc > 200 * factorTol Then
                                                        Call GenLog(MyStreamWriterLog, ER_SuperficieLocales, tramo & "No coincide la superficie calculada= " & CStr(CInt(supCalculada)) & " con la declarada= " & CStr(CInt(supDeclarada)) & ": USO= " & rowCent("USO") & nomPla & ". Local de menos de 2 m con tolerancia del " & 200 * factorTol & "%", expediente)
                                                    End If
                                                ElseIf supCalculada <= 5 Or supDeclarada <= 5 Then
                                                    If difPorc > NUM_MAX_ERRORES * factorTol Then
                                                        Call GenLog(MyStreamWriterLog, ER_SuperficieLocales, tramo & "No coincide la superficie calculada= " & CStr(CInt(supCalculada)) & " con la declarada= " & CStr(CInt(supDeclarada)) & ": USO= " & rowCent("USO") & nomPla & ". Local de menos de 5 m con tolerancia del " & NUM_MAX_ERRORES * factorTol & "%", expediente)
                                                    End If
                                                ElseIf supCalculada <= 9 Or supDeclarada <= 9 Then
                                                    If difPorc > 25 * factorTol Then
                                                        Call GenLog(MyStreamWriterLog, ER_SuperficieLocales, tramo & "No coincide la superficie calculada= " & CStr(CInt(supCalculada)) & " con la declarada= " & CStr(CInt(supDeclarada)) & ": USO= " & rowCent("USO") & nomPla & ". Local entre 5 y 9 m con tolerancia del " & 25 * factorTol & "%", expediente)
                                                    End If
                                                ElseIf supCalculada <= 20 Or supDeclarada <= 20 Then
                                                    If difPorc > 15 * factorTol Then
                                                        Call GenLog(MyStreamWriterLog, ER_SuperficieLocales, tramo & "No coincide la superficie calculada= " & CStr(CInt(supCalculada)) & " con la declarada= " & CStr(CInt(supDeclarada)) & ": USO= " & rowCent("USO") & nomPla & ". Local entre 9 y 20 m con tolerancia del " & 15 * factorTol & "%", expediente)
                                                    End If
                                                ElseIf supCalculada <= 40 Or supDeclarada <= 40 Then
                                                    If difPorc > 10 * factorTol Then
                                                        Call GenLog(MyStreamWriterLog, ER_SuperficieLocales, tramo & "No coincide la superficie calculada= " & CStr(CInt(supCalculada)) & " con la declarada= " & CStr(CInt(supDeclarada)) & ": USO= " & rowCent("USO") & nomPla & ". Local entre 20 y 40 m con tolerancia del " & 10 * factorTol & "%", expediente)
                                                    End If
                                                Else
                                                    If difPorc > 5 * factorTol Then
                                                        Call GenLog(MyStreamWriterLog, ER_SuperficieLocales, tramo & "No coincide la superficie calculada= " & CStr(CLng(supCalculada)) & " con la declarada= " & CStr(CLng(supDeclarada)) & ": USO= " & rowCent("USO") & nomPla & ". Local de mas de 40 m con tolerancia del " & 5 * factorTol & "%", expediente)
                                                    End If
                                                End If
                                                AreaSubparc = AreaSubparc + supDeclarada
                                            End If
                                        End If

                                        'Guardamos los datos del local
                                        tablaDatosPlantas.Rows.Add()
                                        filaPlanta = tablaDatosPlantas.Rows.Count - 1
                                        tablaDatosPlantas.Rows(filaPlanta)("plantasig") = NombrePlanta(pl2, aNombrePlanta)
                                        tablaDatosPlantas.Rows(filaPlanta)("plantareal") = pl2
                                        usoDcha = UCase(Trim(CStr(rowCent("USO"))))
                                        If Len(usoDcha) > 25 Then usoDcha = Left(usoDcha, 25)
                                        usoIzda = GetFirstWord(usoDcha, ".", True)
                                        If Len(usoIzda) > 25 Then usoIzda = Left(usoIzda, 25)
                                        tablaDatosPlantas.Rows(filaPlanta)("atributoizda") = usoIzda
                                        tablaDatosPlantas.Rows(filaPlanta)("atributodcha") = usoDcha
                                        tablaDatosPlantas.Rows(filaPlanta)("Superficie") = rowCent("SUPERFICIE")
                                        tablaDatosPlantas.Rows(filaPlanta)("SHAPE") = PoliLocal

                                        ' On floor 0, urban locals whose centre lies outside the
                                        ' outline are reported, and every local joins
                                        ' ColPlantaGen, enlarging the area that later floors are
                                        ' checked against.
                                        If pl2 = 0 Then
                                            If Not PlantaGeneral Is Nothing And esRefUrbana Then
                                                centroLocal = GeomLib.GetCentroide(PoliLocal, 0)
                                                If Not centroLocal Is Nothing Then
                                                    If Not PlantaGeneral.IsPointIn(centroLocal) Then
                                                        Call GenLog(MyStreamWriterLog, ER_SuperficieRecinto, tramo & "Hay subparcelas fuera del contorno; Centroide: X= " & CStr(centroLocal.X) & "  Y= " & CStr(centroLocal.Y), expediente)
                                                    End If
                                                End If
                                            End If
                                            ColPlantaGen.Add(PoliLocal, "", "")
                                        Else
                                            'Comprobamos que la planta no se sale de la planta general
                                            If Left(CStr(rowCent("USO")), 1) <> "." And PoliLocal.Area > 2 Then
                                                ColDif = DiferenciaMultiple(PoliLocal, ColPlantaGen, 0.01, 0.0001)
                                                If ColDif Is Nothing Then Throw New Exception("ERROR: ColDif es Nothing")
                                                If ColDif.Count > 0 Then
                                                    ColDif = DiferenciaMultiple(PoliLocal, ColPlantaGen, 0.05, 0.0001)
                                                    If ColDif Is Nothing Then Throw New Exception("ERROR: ColDif es Nothing")
                                                End If
                                                If ColDif.Count > 0 Then
                                                    If ColDif(1).area > ColDif(1).Perimeter * 0.05 Then
                                                        PoliFuera = CType(ColDif(1), CatObjects.Polygon)
                                                        centroFuera = GeomLib.GetCentroide(PoliFuera, 0)
                                                        Call GenLog(MyStreamWriterLog, ER_SubpaFueraParcela, tramo & "La geometría de la planta se sale de la planta general en X=" & CStr(centroFuera.X) & " Y=" & CStr(centroFuera.Y) & " " & nomPla, expediente)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        supDeclarada = CDbl(rowCent("SUPERFICIE"))
                                        Call GenLog(MyStreamWriterLog, ER_CentroideSinRecinto, tramo & "Centroide sin recinto: Superficie declarada = " & CStr(supDeclarada) & " USO = " & rowCent("USO") & nomPla & " X=" & rowCent("X") & " Y=" & rowCent("Y"), expediente)
                                    End If
                                End If
                            Next

                            'La superficie de la planta del ASC debe cuadrar con la de los centroides
                            If pl2 <> 0 Then
                                ' The floor's ASC surface and the sum of its declared centroid
                                ' surfaces may differ by at most 10% of their sum, which is 20% of
                                ' their mean: 90 against 100 passes (10 ≤ 19), while 80 against
                                ' 100 is logged (20 > 18).
                                If Math.Abs(AreaSubparc - SupPla(pl2)) > 0.1 * (AreaSubparc + SupPla(pl2)) Then
                                    Call GenLog(MyStreamWriterLog, ER_SuperficieRecinto, tramo & "La superficie total construida de la planta = " & CStr(SupPla(pl2)) & " no concuerda con la suma de los centroides correctos del DXF= " & CStr(AreaSubparc) & nomPla, expediente)
                                End If
                            End If

                            'Recintos sin centroide
                            Dim numRecintosSinCentroide As Integer
                            Dim PoliRecinto As CatObjects.Polygon
                            Dim centroRecinto As CatObjects.Point
                            resTram = 1
                            numRecintosSinCentroide = 0
                            While resTram = 1
                                numPartes = modCadenas.UBound(ComponentesPoligono, 0)
                                numPuntos = modCadenas.UBound(VectorX, 0)
                                resTram = TramLineas1.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                                    If numPartes > modCadenas.UBound(ComponentesPoligono, 0) Then ReDim ComponentesPoligono(numPartes + 1)
                                    If numPuntos > modCadenas.UBound(VectorX, 0) Then
                                        ReDim VectorX(numPuntos + 1)
                                        ReDim VectorY(numPuntos + 1)
                                    End If
                                    resTram = TramLineas1.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                End If
                                If resTram = 1 Then
                                    PoliRecinto = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                                    centroRecinto = GeomLib.GetCentroide(PoliRecinto, 0)
                                    If centroRecinto Is Nothing Then
                                        Call GenLog(MyStreamWriterLog, ER_RecintoSinCentroide, tramo & "No se ha podido obtener el centroide del polígono", expediente)
                                    Else
                                        If Not PlantaGeneral Is Nothing AndAlso PlantaGeneral.IsPointIn(centroRecinto) Then
                                            numRecintosSinCentroide = numRecintosSinCentroide + 1
                                            Call GenLog(MyStreamWriterLog, ER_RecintoSinCentroide, tramo & "Recinto sin centroide" & nomPla & " X=" & CStr(centroRecinto.X) & " Y=" & CStr(centroRecinto.Y), expediente)
                                        End If
                                    End If
                                End If
                            End While

                            'Tramos abiertos
                            Dim numTramosAbiertos As Integer
                            ' Each open piece of the floor's lines is logged with the first and
                            ' last point left in the buffers.
                            resTram = 1
                            numTramosAbiertos = 0
                            While resTram = 1
                                numPartes = modCadenas.UBound(ComponentesPoligono, 0)
                                numPuntos = modCadenas.UBound(VectorX, 0)
                                resTram = TramLineas1.GetDangle(idDangle, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                                    If numPartes > modCadenas.UBound(ComponentesPoligono, 0) Then ReDim ComponentesPoligono(numPartes + 1)
                                    If numPuntos > modCadenas.UBound(VectorX, 0) Then
                                        ReDim VectorX(numPuntos + 1)
                                        ReDim VectorY(numPuntos + 1)
                                    End If
                                    resTram = TramLineas1.GetDangle(idDangle, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                                End If
                                If resTram = 1 Then
                                    Call GenLog(MyStreamWriterLog, ER_Topologia, tramo & "Tramo abierto" & nomPla & " DESDE X=" & CStr(VectorX(0)) & " Y=" & CStr(VectorY(0)) & " HASTA X=" & CStr(VectorX(numPuntos - 1)) & " Y=" & CStr(VectorY(numPuntos - 1)), expediente)
                                    numTramosAbiertos = numTramosAbiertos + 1
                                End If
                            End While
                        End If

                        If pl2 = 0 Then
                            ' HayPasillos runs on the floor-0 outline; its result changes nothing
                            ' here.
                            If HayPasillos(PlantaGeneral, MyStreamWriterLog, tramo) Then
                            End If
                        End If

                        ' This test repeats on every floor, so a drawing without centroids is
                        ' reported once per floor.
                        If dtText.Rows.Count = 0 Then
                            Call GenLog(MyStreamWriterLog, ER_CentroideNoExiste, tramo & "No hay ningun centroide", expediente)
                        End If

                        'Recorremos los centroides de la planta: usos y alturas
                        ListaUsosDXF = New CatObjects.Strings
                        ListaUsosDXF.Clear()
                        maxAltSobre = 0
                        maxAltBajo = 0
                        maxAltSobreMax = 0
                        supSobre = 0
                        supBajo = 0
                        dtText = OrdenaDataTable(dtText, "PLANTA")

                        Dim esDePlanta As Boolean
                        Dim usoCentroide As String
                        Dim codAlturas As String
                        Dim sufijoRef As String
                        For Each rowUso As DataRow In dtText.Rows
                            esDePlanta = False
                            If rowUso("PLANTA") = pl2 Then
                                esDePlanta = True
                                usoCentroide = UCase(Trim(CStr(rowUso("USO"))))
                                usoCentroide = GetFirstWord(usoCentroide, ".", True)
                                If Left(usoCentroide, 3) <> "PTO" And usoCentroide <> "HUE" And Left(usoCentroide, 3) <> "TZA" And Left(usoCentroide, 3) <> "POR" And Left(usoCentroide, 3) <> "SOP" And Left(usoCentroide, 3) <> "YSP" Then ListaUsosDXF.Add(usoCentroide)
                                ' On floor 0, codes that are not subparcels are height codes. A
                                ' code starting with "." is completed with a suffix taken from the
                                ' reference. The suffix is the last five characters of fxcu31 when
                                ' LibCatastro.esUrbana is False, the last three of fxcu3 when
                                ' fxcu31 starts with "00" but is not all zeros, and otherwise the
                                ' last two. An empty result from AlturasCU1Maclada keeps the
                                ' original code.
                                If pl2 = 0 And Not LibCatastro.CodigoEsSubparcela(CStr(rowUso("USO"))) Then
                                    codAlturas = CStr(rowUso("USO"))
                                    If Left(codAlturas, 1) = "." Then
                                        If Not LibCatastro.esUrbana(fxcu3, fxcu31) Then
                                            sufijoRef = Right(fxcu31, 5)
                                        Else
                                            If Left(fxcu31, 2) = "00" And fxcu31 <> "0000000" Then
                                                sufijoRef = Right(fxcu3, 3)
                                            Else
                                                sufijoRef = Right(fxcu3, 2)
                                            End If
                                        End If
                                        codAlturas = LibCatastro.AlturasCU1Maclada(codAlturas, sufijoRef)
                                        If codAlturas = "" Then codAlturas = CStr(rowUso("Uso"))
                                    End If
                                    ' Each valid height code adds its surface times the
                                    ' above-ground and below-ground heights: a centroid of 100
                                    ' with heights 3 and 1 adds 300 and 100, so AreaTotal2 grows
                                    ' by 400. Maximum heights are tracked for the floor-count
                                    ' check, and invalid codes are logged unless the use is "?".
                                    If LibCatastro.AlturasCU1(codAlturas, altSobre, altBajo, 0, altSobreMax) Then
                                        If altSobreMax > maxAltSobreMax Then maxAltSobreMax = altSobreMax
                                        If altSobre > maxAltSobre Then maxAltSobre = altSobre
                                        If altBajo > maxAltBajo Then maxAltBajo = altBajo
                                        supSobre = supSobre + altSobre * MiVal(CStr(rowUso("Superficie")))
                                        supBajo = supBajo + altBajo * MiVal(CStr(rowUso("Superficie")))
                                    Else
                                        If rowUso("Uso") <> "?" Then
                                            Call GenLog(MyStreamWriterLog, ER_AlturasCU1, tramo & "Código de alturas incorrecto: " & rowUso("Uso"), expediente)
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        If pl2 = 0 Then AreaTotal2 = supSobre + supBajo

                        'Los números de local tienen que ser numéricos
                        If Not soloEsenciales Then
                            ' AL texts on this floor must be numeric; the check is skipped when
                            ' only essential checks run.
                            For Each rowLocal As DataRow In dtTXTDXF.Rows
                                If rowLocal("PLANTA") = pl2 Then
                                    If rowLocal("TIPO") = "AL" Then
                                        If Not IsNumeric(CStr(rowLocal("TEXTO"))) Then
                                            Call GenLog(MyStreamWriterLog, ER_CodigoLocalesNoNumerico, tramo & "Número de local no es numérico: " & rowLocal("TEXTO") & nomPla, expediente)
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        'Comparamos los usos del ASC con los del DXF
                        If pl2 <> 0 And Not esRefUrbana Then
                            ' The use counts are compared only for rural references on upper
                            ' floors; on a mismatch, both lists are written out side by side.
                            If Not (nusos(pl2).Count = ListaUsosDXF.Count) Then
                                If nusos(pl2).Count = 1 Then
                                    Call GenLog(MyStreamWriterLog, ER_UsoIncorrecto, tramo & "Hay un uso declarado en el .ASC, frente a " & CStr(ListaUsosDXF.Count) & " contados en el DXF," & nomPla, expediente)
                                Else
                                    Call GenLog(MyStreamWriterLog, ER_UsoIncorrecto, tramo & "Hay " & CStr(nusos(pl2).Count) & " usos declarados en el .ASC, frente a " & CStr(ListaUsosDXF.Count) & " contados en el DXF," & nomPla, expediente)
                                End If
                                Dim listaUsos As String = ""
                                Dim k As Integer
                                For k = 0 To nusos(pl2).Count - 1
                                    If listaUsos <> "" Then listaUsos = listaUsos & ", "
                                    listaUsos = listaUsos & nusos(pl2)(k)
                                Next
                                Call GenLog(MyStreamWriterLog, ER_Informacion, tramo & "Lista de usos en ASC =" & listaUsos, expediente)
                                listaUsos = ""
                                For k = 0 To ListaUsosDXF.Count - 1
                                    If listaUsos <> "" Then listaUsos = listaUsos & ", "
                                    listaUsos = listaUsos & ListaUsosDXF(k)
                                Next
                                Call GenLog(MyStreamWriterLog, ER_Informacion, tramo & "Lista de usos en DXF =" & listaUsos, expediente)
                            End If
                        End If

                        ' The real floors declared in the ASC must match the highest above-ground
                        ' plus below-ground heights on floor 0 within one: 4 against 3 + 0 passes,
                        ' while 4 against 2 + 0 is logged.
                        If Math.Abs(numpla - maxAltSobreMax - maxAltBajo) > 1 And pl2 = 0 Then
                            If Not SoloPlantaGeneral Then
                                Call GenLog(MyStreamWriterLog, ER_NumPlantasError, tramo & "No hay coincidencia de alturas: Se encontraron " & CStr(maxAltSobreMax + maxAltBajo) & " alturas en Planta General del .Dxf y " & CStr(numpla) & " , por contra, en el .Asc", expediente)
                            End If
                        End If

                        'Comprobamos que el ASC declara todas las plantas que indica la planta general
                        If ComprobarTopologia Then
                            ' Height codes of floor-0 centroids lying inside the outline with a
                            ' surface over 10 are collected as whole numbers. The 0.0001 added
                            ' before CLng makes an exact half such as 2.5 round up to 3 instead of
                            ' to the even 2.
                            If pl2 = 0 Then
                                If PlantaGeneral Is Nothing Then
                                    Call GenLog(MyStreamWriterLog, ER_Topologia, tramo & "Error de Topología: La Planta General no existe o no está cerrada", expediente)
                                End If

                                For Each rowAlt As DataRow In dtText.Rows
                                    If Left(Trim(CStr(rowAlt("USO"))), 1) <> "?" And Not LibCatastro.CodigoEsSubparcela(CStr(rowAlt("USO"))) Then
                                        Dim puntoCent As New CatObjects.Point
                                        puntoCent.X = CDbl(rowAlt("X"))
                                        puntoCent.Y = CDbl(rowAlt("Y"))
                                        If Not PlantaGeneral Is Nothing Then
                                            If PlantaGeneral.IsPointIn(puntoCent) Then
                                                If LibCatastro.AlturasCU1(CStr(rowAlt("USO")), altSobre, altBajo, 0, altSobreMax) And rowAlt("Planta") = 0 Then
                                                    If rowAlt("SUPERFICIE") > 10 Then
                                                        If Not (altSobreMax = 0) Then ListaAlturasSobre.Add(CStr(CLng(altSobreMax + 0.0001)))
                                                        If Not (altBajo = 0) Then ListaAlturasBajo.Add(CStr(CLng(altBajo + 0.0001)))
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                                If Not SoloPlantaGeneral Then
                                    ' More collected heights than ASC floors means floors are
                                    ' missing. The arrays are filled from index 1, so
                                    ' QuickSortArray sorts positions 1 to Count.
                                    If ListaAlturasSobre.Count + ListaAlturasBajo.Count > np2 Then
                                        Dim alturasSobre(ListaAlturasSobre.Count) As Integer
                                        Dim alturasBajo(ListaAlturasBajo.Count) As Integer
                                        Dim ia As Integer
                                        Dim textoSobre As String
                                        Dim siguiente As Integer
                                        Dim textoBajo As String
                                        Dim textoAlturas As String
                                        For ia = 0 To ListaAlturasSobre.Count - 1
                                            alturasSobre(ia + 1) = CLng(ListaAlturasSobre(ia))
                                        Next
                                        For ia = 0 To ListaAlturasBajo.Count - 1
                                            alturasBajo(ia + 1) = CLng(ListaAlturasBajo(ia))
                                        Next
                                        MatLib.QuickSortArray(alturasSobre, 1, ListaAlturasSobre.Count)
                                        MatLib.QuickSortArray(alturasBajo, 1, ListaAlturasBajo.Count)

                                        'Plantas sobre rasante que faltan
                                        textoSobre = ""
                                        ' Above ground, a height h names floor h - 1, and any gap
                                        ' since the previous height becomes a range: sorted
                                        ' heights 1 and 3 give "0, " and then "1 a 2, ".
                                        siguiente = 1
                                        For ia = 1 To ListaAlturasSobre.Count
                                            Dim alturaS As Integer = alturasSobre(ia)
                                            If alturaS = siguiente Then
                                                textoSobre = textoSobre & CStr(alturaS - 1) & ", "
                                            Else
                                                textoSobre = textoSobre & CStr(siguiente - 1) & " a " & CStr(alturaS - 1) & ", "
                                            End If
                                            siguiente = alturaS + 1
                                        Next

                                        'Plantas bajo rasante que faltan
                                        textoBajo = ""
                                        ' Below ground, heights become negative and each entry is
                                        ' put in front, so heights 1 and 3 give "-2 a -3, -1, ".
                                        ' Joined with the above-ground part and trimmed of the
                                        ' last ", ", the message reads "-2 a -3, -1, 0, 1 a 2".
                                        siguiente = -1
                                        For ia = 1 To ListaAlturasBajo.Count
                                            Dim alturaB As Integer = -alturasBajo(ia)
                                            If alturaB = siguiente Then
                                                textoBajo = CStr(alturaB) & ", " & textoBajo
                                            Else
                                                textoBajo = CStr(siguiente) & " a " & CStr(alturaB) & ", " & textoBajo
                                            End If
                                            siguiente = alturaB - 1
                                        Next

                                        textoAlturas = textoBajo & textoSobre
                                        If Len(textoAlturas) > 2 Then textoAlturas = Left(textoAlturas, Len(textoAlturas) - 2)
                                        Call GenLog(MyStreamWriterLog, ER_AlturasCU1, tramo & "Faltan plantas significativas. Hay " & CStr(np2) & " y según la planta general debe haber " & textoAlturas & ".", expediente)
                                    End If
                                End If
                            End If
                        End If

                        'Letras de puerta de los usos
                        ListaTextosAU = New CatObjects.Strings
                        tsc = 0
                        For Each rowAU As DataRow In dtTXTDXF.Rows
                            If rowAU("PLANTA") = pl2 Then
                                If rowAU("TIPO") = "TO" Or rowAU("TIPO") = "TL" Then Exit For
                                If rowAU("TIPO") = "AU" Then
                                    If InStr(1, CStr(rowAU("TEXTO")), ".", General.CompareMethod.Binary) <> 0 Then Exit For
                                    If Not ListaTextosAU.Add(CStr(rowAU("TEXTO"))) Then 'El primer uso de cada planta es el que nos vale.
                                        If rowAU("TEXTO") <> "TZA" And rowAU("TEXTO") <> "POR" And rowAU("TEXTO") <> "PTO" Then
                                            tsc = tsc + 1
                                            Mas = Mas & rowAU("TEXTO") & ", "
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        If tsc > 4 Then
                            If Not soloEsenciales Then Call GenLog(MyStreamWriterLog, ER_TextoLibreNoExiste, tramo & "Falta letra de puerta para usos: " & Mas & nomPla, expediente)
                        End If

                        'Si sólo se valida la planta general, fuera del bucle.
                        If SoloPlantaGeneral Then Exit For

                    Next pl2 'fin del bucle  ==========================================================================

                    ' Coincide superficie construida dxf y fichero asc
                    ' compara la superficie total construida del asc con la obtenida de las alturas del dxf
                    Dim AreaTot As Integer = Math.Abs(Val(superTotConst) - AreaTotal2)

                    ' AreaTot is the rounded absolute gap between the ASC total and AreaTotal2.
                    ' When it is above 10 and at least tolSuperficies times the larger of the two,
                    ' an asymmetric window applies. The ASC may exceed the DXF by the tolerance
                    ' plus half the floor-0 TZA, POR and SOP surfaces, but may fall below it only
                    ' by the tolerance. A 60 TZA terrace on floor 0 widens the upper side by 30.
                    If AreaTot > 10 Then

                        Dim maxsup As Double
                        If Val(superTotConst) > AreaTotal2 Then
                            maxsup = Val(superTotConst)
                        Else
                            maxsup = AreaTotal2
                        End If

                        If AreaTot >= maxsup * tolSuperficies Then
                            Dim tamTXyTZ As Double = 0
                            For Each rowInc As DataRow In dtText.Rows
                                If rowInc("PLANTA") = 0 Then
                                    'Superficies incrementadas
                                    Dim codInc As String
                                    codInc = UCase(Trim(CStr(rowInc("USO"))))
                                    codInc = GetFirstWord(codInc, ".", True)

                                    If Left(codInc, 3) = "TZA" Or Left(codInc, 3) = "POR" Or Left(codInc, 3) = "SOP" Then
                                        tamTXyTZ = tamTXyTZ + rowInc("SUPERFICIE") / 2.0
                                    End If
                                End If
                            Next

                            'Vemos por arriba y por abajo el tamaño de la diferencia
                            If Val(superTotConst) < AreaTotal2 - maxsup * tolSuperficies Or Val(superTotConst) > AreaTotal2 + tamTXyTZ + maxsup * tolSuperficies Then
                                Call GenLog(MyStreamWriterLog, ER_SuperConstruNOconcuerda, tramo & "La superficie construida del ASC: " & superTotConst & " no es igual a la superficie del DXF: " & CStr(AreaTotal2) & ". La diferencia supera la tolerancia del " & CStr(tolSuperficies * 100) & "%", expediente)
                            End If
                        End If
                    End If

                    ' KML generation depends only on generarKML and uses the expediente name.
                    If generarKML Then libFXCU1.generarKML(expediente, True, "KML")

                    'Chequeo de coordenadas del plano.
                    '--------------------------------------------------------

                    If yMin < 3000000 Then Call GenLog(MyStreamWriterLog, ER_GEOrreferencia, tramo & "FXCU1 sin georreferenciar. Y mínima = " & yMin, expediente)

                    'Coordenadas de 'X'
                    If xMin < -1000 Then Call GenLog(MyStreamWriterLog, ER_Coordenadas, tramo & "Coordenada de 'X' extraña = " & xMin, expediente)
                    ' With no coordinates read, the bounds keep their starting values and none of
                    ' these checks fire.
                    If xMax > 900000 Then Call GenLog(MyStreamWriterLog, ER_Coordenadas, tramo & "Coordenada de 'X' extraña = " & xMax, expediente)

                    'Coordenadas de 'Y'
                    If yMin < -1000 Then Call GenLog(MyStreamWriterLog, ER_Coordenadas, tramo & "Coordenada de 'Y' extraña = " & yMin, expediente)
                    If yMax > 4900000 Then Call GenLog(MyStreamWriterLog, ER_Coordenadas, tramo & "Coordenada de 'Y' extraña = " & yMax, expediente)

                    'Comprobamos que no es enorme
                    If yMax - yMin > 10000 Then Call GenLog(MyStreamWriterLog, ER_Coordenadas, tramo & "Diferencia en coordenadas 'Y' demasiado grande = " & yMax - yMin, expediente)
                    If xMax - xMin > 10000 Then Call GenLog(MyStreamWriterLog, ER_Coordenadas, tramo & "Diferencia en coordenadas 'X' demasiado grande = " & xMax - xMin, expediente)

                    'Escribimos en el fichero de resumen los datos de este fichero
                    Call GenResumenFichero(CatAyuda, CatAyuda, expediente & ".dxf")

                End If
            Next
            'FIN DEL BUCLE PRINCIPAL ------------------------------------


            ' Generamos el informe HTML
            erroreshtml.getRutaInforme = CatAyuda & "validaFXCU1\"
            ' The report is written once all parcels are done, into a validaFXCU1 folder under the
            ' result directory, titled with the tolerance label.
            erroreshtml.generarInforme(CatAyuda, "Validación de FXCC (" & textoTolerancia & ")", Nothing)
            FrmVentanaMensajes.cmdInformesHTML.Visible = True
            FrmVentanaMensajes.cmdInformesHTML.Text = "Informe Validación"
            FrmVentanaMensajes.G_Ficherolog = erroreshtml.getRutaInforme & erroreshtml.getNombreFichPrincipal()

            'Resumen de la batida
            Dim ResultadoFinal As String
            ' GenResumen receives FechaFin and Cadena; Cadena is later shown with the returned
            ' text in the result window.
            ResultadoFinal = GenResumen(CatAyuda, FechaFin, Cadena)

            'Cerramos el fichero log
            Call GenLog(MyStreamWriterLog, ER_Informacion, "", "")
            Call GenLog(MyStreamWriterLog, ER_Informacion, "    **************************************************************", "")
            Call GenLog(MyStreamWriterLog, ER_Informacion, "       Fecha    : " & System.DateTime.Now.ToShortDateString(), "")
            Call GenLog(MyStreamWriterLog, ER_Informacion, "       Hora     : " & System.DateTime.Now.ToShortTimeString(), "")
            Call GenLog(MyStreamWriterLog, ER_Informacion, "    **************************************************************", "")
            ' Closing here and again in Finally causes no problem, since closing or disposing a
            ' StreamWriter a second time has no further effect.
            MyStreamWriterLog.Close()
            MyStreamWriterLog.Dispose()

            'Cerramos ventanas
            frmPaciencia.Dispose()
            ' The message window receives the paths of the log, the summary and the HTML report.
            FrmVentanaMensajes.G_Ficherolog = CatAyuda & "valcu1.log"
            FrmVentanaMensajes.G_FicheroResumen = CatAyuda & "valcu1.res"
            FrmVentanaMensajes.rutaInformeHTML = erroreshtml.getRutaInforme & erroreshtml.getNombreFichPrincipal()

            If conResultado Then Call VentanaMensajes(Cadena, ResultadoFinal, 4, "Resultado final")

        Catch ex As Exception
            ' One exception ends the whole run, not just the parcel: it is logged with the current
            ' parcel's prefix and the readers are closed. No report, summary or result window
            ' follows.
            Call GenLog(MyStreamWriterLog, ER_DePrograma, tramo & "Error de programa: Módulo ValidarFXCU1 " & ex.Message, "")
            If Not sr1 Is Nothing Then
                sr1.Close()
                sr1.Dispose()
            End If
            If Not sr2 Is Nothing Then
                sr2.Close()
                sr2.Dispose()
            End If
        Finally
            ' Finally also runs after each early Exit Sub, so the progress form and the log are
            ' released however the method leaves.
            If Not mvarFrmPaciencia Is Nothing Then frmPaciencia.Dispose()
            If Not MyStreamWriterLog Is Nothing Then
                MyStreamWriterLog.Close()
                MyStreamWriterLog.Dispose()
            End If
        End Try

    End Sub

End Class
