' Validates a chosen directory tree and reports the outcome three ways: a text log (valcu1.log), a
' fixed-width summary file (valcu1.res) and an HTML report. ValidaDirectorioFXCU1 drives each run.
' It clears the previous outputs in the temporary directory, loads the error catalogue into
' erroreshtml and listaErrores, writes the log header and hands the search to BUSCARfxcU1. It then
' builds the HTML report and calls GenResumen for the overall tables. GenResumen reads
' ListaErroresTotales and GenResumenFichero reads listaErrores; both escalate to the worst level
' found and append to valcu1.res in code page 1252.
Imports CatObjects

Partial Public Class validarFXCU1
#Region "Declaraciones"
    Private Const NUM_MAX_ERRORES As Integer = 50
    ''' <summary>
    ''' Per-file error catalogue with 101 slots, indexed 0 to 100; slot positions follow the row
    ''' order of the error table loaded in ValidaDirectorioFXCU1, and GenResumenFichero reads each
    ''' slot's contador and Nivel.
    ''' </summary>
    Private listaErrores(100) As ArchivoLog
    ''' <summary>
    ''' Run-wide counterpart read by GenResumen, also indexed 0 to 100; an entry takes part in the
    ''' summary only when its contador is above zero.
    ''' </summary>
    Private ListaErroresTotales(100) As ArchivoLog
    ''' <summary>
    ''' Replaced with a new gestorErrores at the start of each ValidaDirectorioFXCU1 run, so each
    ''' run starts from a fresh instance.
    ''' </summary>
    Public erroreshtml As gestorErrores
    Public SistemaReferencia As String
    Public tolSuperficies As Double

#End Region
    ''' <summary>
    ''' Returns the icon name for the worst level present (Happy, Admiracion, Sad or Stop) and fills
    ''' ResumenText with the text for the message window; RutaArchivo must end with a path separator
    ''' because the file name is appended to it directly.
    ''' </summary>
    Private Function GenResumen(ByRef RutaArchivo As String, ByRef Fecha As String, ByRef ResumenText As String) As String
        Dim resultado As String
        Try

            Dim c As Integer

            Dim informes As Boolean

            Dim textoError As String

            resultado = ""
            ResumenText = ""

            Dim sTexto As String
            Dim LimiteErrores As String


            'Variables para recoger los cambios de nivel produciros en cada directorio.

            resultado = "Happy"

            Dim Info_No As Integer
            Dim Info_Si As Integer

            Dim Aviso_No As Integer
            Dim Aviso_Si As Integer

            Dim Leve_No As Integer
            Dim Leve_Si As Integer

            Dim Grave_No As Integer
            Dim Grave_Si As Integer

            Dim Fatal_No As Integer
            Dim Fatal_Si As Integer

            ' The _No counters count distinct error entries per level, while the _Si counters add
            ' up those entries' occurrences.
            Info_No = 0
            Info_Si = 0
            Aviso_No = 0
            Aviso_Si = 0
            Leve_No = 0
            Leve_Si = 0
            Grave_No = 0
            Grave_Si = 0
            Fatal_No = 0
            Fatal_Si = 0

            Dim gnTEDIR As Integer

            gnTEDIR = 0


            'No existe ningún error
            textoError = "Información"
            LimiteErrores = "Información"
            ' Each branch raises textoError and resultado only when no worse level has been seen,
            ' so the result does not depend on index order: a Grave entry at index 7 with contador
            ' 5 followed by an Aviso at index 9 with contador 2 leaves textoError at Grave and
            ' resultado at Sad, with Grave_No 1, Grave_Si 5, Aviso_No 1 and Aviso_Si 2.
            For c = 0 To 100
                If (Me.ListaErroresTotales(c).contador > 0) Then
                    Select Case Me.ListaErroresTotales(c).Nivel
                        Case LEVEL_ERROR.LEVEL_INFORMACION
                            If textoError <> "Aviso" And textoError <> "Leve" And textoError <> "Grave" And textoError <> "Fatal" Then
                                textoError = "Información"
                                resultado = "Happy" 'Color verde
                            End If
                            Info_No = Info_No + 1
                            Info_Si = Info_Si + Me.ListaErroresTotales(c).contador


                        Case LEVEL_ERROR.LEVEL_AVISO
                            If textoError <> "Leve" And textoError <> "Grave" And textoError <> "Fatal" Then
                                textoError = "Aviso"
                                resultado = "Admiracion" 'Color verde
                            End If

                            Aviso_No = Aviso_No + 1
                            Aviso_Si = Aviso_Si + Me.ListaErroresTotales(c).contador

                        Case LEVEL_ERROR.LEVEL_LEVE
                            If textoError <> "Grave" And textoError <> "Fatal" Then
                                textoError = "Leve"
                                resultado = "Admiracion" 'Color naranja
                            End If

                            Leve_No = Leve_No + 1
                            Leve_Si = Leve_Si + Me.ListaErroresTotales(c).contador

                        Case LEVEL_ERROR.LEVEL_GRAVE
                            If textoError <> "Fatal" Then
                                textoError = "Grave"
                                resultado = "Sad" 'Color rojo
                            End If
                            Grave_No = Grave_No + 1
                            Grave_Si = Grave_Si + Me.ListaErroresTotales(c).contador


                        ' Fatal has no guard and overrides whatever level came before it.
                        Case LEVEL_ERROR.LEVEL_FATAL
                            textoError = "Fatal"
                            resultado = "Stop"
                            Fatal_No = Fatal_No + 1
                            Fatal_Si = Fatal_Si + Me.ListaErroresTotales(c).contador

                    End Select
                End If
            Next c

            informes = True

            '/*** INFORMES ***/

            If (informes) Then
                Dim sw As System.IO.StreamWriter
                Dim aCadena, bCadena As String
                Dim i As Integer

                ' Opened in append mode, so these tables follow any lines already in valcu1.res;
                ' ValidaDirectorioFXCU1 deletes the file at the start of a run so runs do not pile
                ' up.
                sw = New System.IO.StreamWriter(RutaArchivo & "valcu1.res", True, System.Text.Encoding.GetEncoding(1252))

                LimiteErrores = textoError

                '1ª Línea del informe.
                sw.WriteLine(StrDup(57, "_"))
                sw.WriteLine("")
                sw.WriteLine("                    Nivel de error = " & LimiteErrores)

                sw.WriteLine(StrDup(57, "_"))
                sw.WriteLine("")
                sw.WriteLine("")

                'Impresión de tabla de errores
                'Impresión cabecera de la tabla
                aCadena = Space(80)
                ' The Mid statement overwrites in place and never changes the string's length; it
                ' writes the shorter of the given length and the text, so short labels leave the
                ' padding spaces around them intact.
                Mid(aCadena, 1, 8) = "NºError"
                Mid(aCadena, 12, 25) = "Nivel de error"
                Mid(aCadena, 29, 30) = "Descripcion"
                Mid(aCadena, 66, 15) = "Nº Ocurrencias"
                sw.WriteLine(aCadena)

                aCadena = StrDup(79, "_")

                sw.WriteLine(aCadena)
                sw.WriteLine("")
                For i = 0 To 100
                    If (Me.ListaErroresTotales(i).contador > 0) Then
                        ' Row layout: array index right-aligned in columns 1 to 5, level from
                        ' column 12, description from column 29 (cut to 40 characters by Mid) and
                        ' count right-aligned in columns 70 to 78; each level case first extends
                        ' the line to 154 characters.
                        aCadena = Space(80)
                        bCadena = Space(5)
                        ' RSet pads on the left to the given width and keeps only the leftmost
                        ' characters of a longer value, so index 7 becomes four spaces followed by
                        ' 7.
                        bCadena = Microsoft.VisualBasic.RSet(CStr(i), 5)
                        Mid(aCadena, 1, 5) = bCadena
                        Select Case Me.ListaErroresTotales(i).Nivel
                            Case LEVEL_ERROR.LEVEL_INFORMACION
                                aCadena = aCadena & Space(74)
                                Mid(aCadena, 12, 25) = "Información"
                            Case LEVEL_ERROR.LEVEL_AVISO
                                aCadena = aCadena & Space(74)
                                Mid(aCadena, 12, 25) = "Aviso"
                            Case LEVEL_ERROR.LEVEL_LEVE
                                aCadena = aCadena & Space(74)
                                Mid(aCadena, 12, 25) = "Leve"
                            Case LEVEL_ERROR.LEVEL_GRAVE
                                aCadena = aCadena & Space(74)
                                Mid(aCadena, 12, 25) = "Grave"

                            Case LEVEL_ERROR.LEVEL_FATAL
                                aCadena = aCadena & Space(74)
                                Mid(aCadena, 12, 25) = "Fatal"
                        End Select
                        Mid(aCadena, 29, 40) = Me.ListaErroresTotales(i).Descripcion
                        bCadena = Space(9)
                        bCadena = Microsoft.VisualBasic.RSet(CStr(Me.ListaErroresTotales(i).contador), 9)
                        Mid(aCadena, 70, 9) = bCadena
                        sw.WriteLine(aCadena)
                    End If
                Next i

                'Comentar para eliminar el resumen de errores del informe
                sw.WriteLine(StrDup(80, "_"))

                'Sección de resumen.
                sw.WriteLine("")
                sw.WriteLine("")
                aCadena = Space(80)
                sw.WriteLine("")

                ' ResumenText opens with an 80-space blank line; aCadena is then reused for the
                ' header by overwriting it in place.
                ResumenText = ResumenText & aCadena & vbCrLf

                'Escribimos la cabecera de la tabla resumen

                Mid(aCadena, 1, 14) = "Nivel error"
                ' Summary columns: level label in 1 to 14, distinct entries right-aligned from 16,
                ' total occurrences right-aligned from 41.
                Mid(aCadena, 16, 20) = "Errores Diferentes"
                Mid(aCadena, 41, 10) = "NºErrores"

                sw.WriteLine(aCadena)
                ResumenText = ResumenText & aCadena & vbCrLf

                sw.WriteLine(StrDup(57, "_"))
                sw.WriteLine("")

                Mid(aCadena, 1, 14) = "Nivel error  "

                ' sTexto has not been assigned yet; VB concatenates Nothing as an empty string, so
                ' this header line becomes its first line.
                sTexto = sTexto & aCadena & vbCrLf

                'Información
                aCadena = Space(80)

                ResumenText = ResumenText & aCadena & vbCrLf

                Mid(aCadena, 1, 14) = "Información"

                bCadena = Space(9)
                ' The integer goes through implicit conversion to text before padding; Info_No 3
                ' becomes eight spaces followed by 3.
                bCadena = Microsoft.VisualBasic.RSet(Info_No, 9)
                Mid(aCadena, 16, 9) = bCadena

                bCadena = Space(9)
                bCadena = Microsoft.VisualBasic.RSet(Info_Si, 9)
                Mid(aCadena, 41, 9) = bCadena

                sw.WriteLine(aCadena)
                ResumenText = ResumenText & aCadena & vbCrLf

                Mid(aCadena, 1, 14) = "Información  "

                sTexto = sTexto & aCadena & vbCrLf


                'Aviso
                aCadena = Space(80)
                Mid(aCadena, 1, 14) = "Aviso"

                bCadena = Space(9)
                bCadena = Microsoft.VisualBasic.RSet(Aviso_No, 9)
                Mid(aCadena, 16, 9) = bCadena

                bCadena = Space(9)
                bCadena = Microsoft.VisualBasic.RSet(Aviso_Si, 9)
                Mid(aCadena, 41, 9) = bCadena

                sw.WriteLine(aCadena)
                ResumenText = ResumenText & aCadena & vbCrLf

                Mid(aCadena, 1, 14) = "Aviso  "

                sTexto = sTexto & aCadena & vbCrLf

                'Leve
                aCadena = Space(80)
                Mid(aCadena, 1, 14) = "Leve"

                bCadena = Space(9)
                bCadena = Microsoft.VisualBasic.RSet(Leve_No, 9)
                Mid(aCadena, 16, 9) = bCadena

                bCadena = Space(9)
                bCadena = Microsoft.VisualBasic.RSet(Leve_Si, 9)
                Mid(aCadena, 41, 9) = bCadena

                sw.WriteLine(aCadena)
                ResumenText = ResumenText & aCadena & vbCrLf

                Mid(aCadena, 1, 14) = "Leve  "

                sTexto = sTexto & aCadena & vbCrLf


                aCadena = Space(80)
                Mid(aCadena, 1, 14) = "Grave"

                bCadena = Space(9)
                bCadena = RSet(Grave_No, 9)
                Mid(aCadena, 16, 9) = bCadena

                bCadena = Space(9)
                bCadena = RSet(Grave_Si, 9)
                Mid(aCadena, 41, 9) = bCadena

                sw.WriteLine(aCadena)
                ResumenText = ResumenText & aCadena & vbCrLf

                Mid(aCadena, 1, 14) = "Grave  "

                sTexto = sTexto & aCadena & vbCrLf

                aCadena = Space(80)
                Mid(aCadena, 1, 14) = "Fatal"

                bCadena = Space(9)
                bCadena = RSet(Fatal_No, 9)
                Mid(aCadena, 16, 9) = bCadena

                bCadena = Space(9)
                bCadena = RSet(Fatal_Si, 9)
                Mid(aCadena, 41, 9) = bCadena

                ' The Fatal line goes to the file and to sTexto, and reaches ResumenText only
                ' through the branch below.
                sw.WriteLine(aCadena)

                Mid(aCadena, 1, 14) = "Fatal  "

                sTexto = sTexto & aCadena & vbCrLf


                ' A worst level of Información or Aviso counts as a successful run, and the table
                ' text is replaced by a fixed message.
                If (LimiteErrores = "Información" Or LimiteErrores = "Aviso") Then
                    ResumenText = "Proceso realizado correctamente ..."
                Else
                    ResumenText = ResumenText & aCadena & vbCrLf
                End If

                ' Otherwise the caller receives the per-level lines gathered in sTexto, whose labels
                ' carry two trailing spaces.
                If Not (LimiteErrores = "Información" Or LimiteErrores = "Aviso") Then ResumenText = sTexto

                sw.Close()
                sw.Dispose()

            End If

        Catch ex As Exception
            ' On any failure the icon falls back to Sad, whatever had been computed before it.
            resultado = "Sad"
            ShowError("GenResumen", ex, False)
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Runs one full validation of FullFile. Because FullFile is ByRef, the caller's variable keeps
    ''' the trailing backslash added below. When rsListaErrores is supplied, its rows (Tipo, texto,
    ''' Nivel) become the error catalogue. dirRechazados, when not empty, replaces the default
    ''' temporary directory for every output.
    ''' </summary>
    Friend Sub ValidaDirectorioFXCU1(ByRef FullFile As String, ByRef EstrucDir As Boolean, ByRef ComprobarTopologia As Boolean, ByRef soloEsenciales As Boolean, ByRef noValidarDXF As Boolean, ByRef SoloPlantaGeneral As Boolean, ByRef generarKML As Boolean, ByRef generarASC As Boolean, ByRef restoDatos As CatObjects.Strings,
                                     ByRef procesarMasivo As Boolean, Optional ByRef conResultado As Boolean = True, Optional ByRef dirRechazados As String = "", Optional ByRef rsListaErrores As DataTable = Nothing, Optional ByRef fechaINI As Date = Nothing, Optional ByRef FechaFin As Date = Nothing, Optional ByRef comprobarPG As Boolean = False)
        Try
            Dim dirTmp As String
            Dim Subdirectorios As Integer
            Dim gnTEDIR As Integer
            Dim rsGeoFeatures As DataTable

            Dim ResultadoFinal As String
            Dim cP As Integer
            Dim resumenfichero As String

            Dim ficheroTemporal As String

            'Validamos el directorio a trabajar
            rsGeoFeatures = New DataTable()
            ' Path-and-shape table passed to BUSCARfxcU1 and, when it holds more than one row at
            ' the end, to validaSuperposicion.
            rsGeoFeatures.Columns.Add("RUTA", System.Type.GetType("System.String"))
            rsGeoFeatures.Columns("RUTA").MaxLength = 255
            rsGeoFeatures.Columns.Add("SHAPE", System.Type.GetType("System.Object"))

            ' A blank or whitespace-only path ends the run before any file is deleted or created.
            If Trim(FullFile) = "" Then Exit Sub

            'Determinamos el directorio temporal de validación
            If dirRechazados = "" Then
                ' The chosen directory is used as a prefix with file names appended directly, so
                ' it is expected to end with a separator.
                dirTmp = GetDirTemp()
            Else
                dirTmp = dirRechazados
            End If

            ' Si existe el log de validación lo borramos
            ficheroTemporal = dirTmp & "valcu1.log"
            ' Both outputs are removed first: valcu1.res is only appended to in this class, and
            ' valcu1.log is recreated below.
            If System.IO.File.Exists(ficheroTemporal) Then BorraFichero(ficheroTemporal, "")
            ficheroTemporal = dirTmp & "valcu1.res"
            If System.IO.File.Exists(ficheroTemporal) Then BorraFichero(ficheroTemporal, "")

            ' Must exist before the catalogue loop below, which feeds it.
            erroreshtml = New gestorErrores()

            AseguraConexionRed(dirTmp)

            If Not System.IO.Directory.Exists(dirTmp) Then
                MessageBox.Show("Directorio temporal no encontrado. No se puede continuar")
                Exit Sub
            End If


            Dim d As System.Data.DataRow

            'Modificado porque hacía 2 llamadas a oracle

            If rsListaErrores Is Nothing Then
                Call generaListaErrores()
            Else
                cP = 0

                ' Rows are copied by position, so row n becomes listaErrores(n); a table of more
                ' than 101 rows raises an index error, which the Catch at the end handles.
                For Each d In rsListaErrores.Rows

                    erroreshtml.setElemListaErrores(d.Item("Tipo"), d.Item("texto"), d.Item("Nivel"))

                    listaErrores(cP).Nivel = d.Item("Nivel")
                    listaErrores(cP).Descripcion = d.Item("texto")

                    cP = cP + 1

                Next
            End If

            IniciaLog(dirTmp, FullFile, FechaActual(Nothing))

            ' The source path gets the same network check as the temporary directory before its
            ' existence is tested.
            AseguraConexionRed(FullFile)

            If Not System.IO.Directory.Exists(FullFile) Then
                MessageBox.Show("Directorio de origen no encontrado. No se puede continuar")
                Exit Sub
            End If

            'Comprobación de tipo de aplicación

            If Right(FullFile, 1) <> "\" Then
                FullFile = FullFile + "\"
            End If

            ' The wait form is disposed both after a normal run and in the Catch.
            frmPaciencia.Show()
            frmPaciencia.Text = "Validación de FXCU-1"

            Dim longDir As Integer
            longDir = Len(FullFile)


            Dim str As String

            ' Here procesarMasivo only picks the tolerance label written to the log header and the
            ' HTML report title; the flag itself is also passed on to BUSCARfxcU1.
            If procesarMasivo Then
                str = "Tolerancias relajadas"
            Else
                str = "Tolerancias estrictas"
            End If

            Dim sw As System.IO.StreamWriter

            gnTEDIR = 0

            ' Append False truncates valcu1.log; code page 1252 matches the summary file.
            sw = New System.IO.StreamWriter(dirTmp & "valcu1.log", False, System.Text.Encoding.GetEncoding(1252))

            'Imprimimos el encabezado
            sw.WriteLine(CStr(0) + "    **************************************************************")
            sw.WriteLine(CStr(0) + "      OFICINA TÉCNICA         VALIDACIÓN DE FXCC")
            sw.WriteLine(CStr(0) + "        DE  REGISTROS                INFORME DE ERRORES")
            sw.WriteLine(CStr(0) + "    **************************************************************")
            sw.WriteLine(CStr(0) + "       Directorio seleccionado: " + FullFile)
            sw.WriteLine(CStr(0) + "       Fecha      : " + Date.Now.ToShortDateString)
            sw.WriteLine(CStr(0) + "       Hora       : " + Date.Now.ToShortTimeString)
            sw.WriteLine(CStr(0) + "       Tolerancia : " + str)
            sw.WriteLine(CStr(0) + "    **************************************************************")
            Subdirectorios = 0

            ' Comprobamos que es FXCC
            If UCase(FileName(FullFile)) = "HISTORIA" Then
                Call GenLog(sw, ListaDeErrores.ER_Informacion, "EL DIRECTORIO " & FullFile & "NO SE ANALIZA PORQUE ES HISTORIA.", "")
            Else
                ' Buscamos las superfiecies dentro de cada FXCC
                If Not BUSCARfxcU1(FullFile, longDir, sw, dirTmp, EstrucDir, ComprobarTopologia, Subdirectorios, soloEsenciales, noValidarDXF, SoloPlantaGeneral, rsGeoFeatures, generarKML, generarASC, restoDatos, procesarMasivo, fechaINI, FechaFin, comprobarPG) Then
                    MessageBox.Show("Error: de programa, validando directorios ")
                End If
            End If

            If Subdirectorios = 0 Then
                Call GenLog(sw, ListaDeErrores.ER_FaltaFichero, "No se ha encontrado ningún FXCU1 en " + FullFile + ".", "")
            Else
                ' The overlap check runs only when at least two rows were gathered, topology
                ' checking is requested and DXF validation is not switched off.
                If rsGeoFeatures.Rows.Count > 1 And ComprobarTopologia And Not noValidarDXF Then
                    validaSuperposicion(rsGeoFeatures, sw)
                End If
            End If


            ' /* Aqui es cuando llamamos a la función de generación de estadísticas*/
            erroreshtml.getRutaInforme = dirTmp + "validaFXCU1\"
            erroreshtml.generarInforme(FullFile, "Validación de FXCC (" & str & ")", Nothing)
            frmVentanaMensajes.cmdInformesHTML.Visible = True
            frmVentanaMensajes.cmdInformesHTML.Text = "Informe Validación"
            ' The message window first points at the HTML report; further down this is replaced by
            ' the text log path, and the HTML path moves to rutaInformeHTML.
            frmVentanaMensajes.G_Ficherolog = erroreshtml.getRutaInforme + erroreshtml.getNombreFichPrincipal()

            ' GenResumen appends its tables to valcu1.res and returns the icon name;
            ' resumenfichero receives the text shown in the result window.
            ResultadoFinal = GenResumen(dirTmp, FechaFin, resumenfichero)

            ' The closing block goes through GenLog while sw is still open, then the writer is
            ' closed.
            Call GenLog(sw, ListaDeErrores.ER_Informacion, "", "")
            Call GenLog(sw, ListaDeErrores.ER_Informacion, "    **************************************************************", "")
            Call GenLog(sw, ListaDeErrores.ER_Informacion, "       Fecha    : " + Date.Now.ToShortDateString, "")
            Call GenLog(sw, ListaDeErrores.ER_Informacion, "       Hora     : " + Date.Now.ToShortTimeString, "")
            Call GenLog(sw, ListaDeErrores.ER_Informacion, "    **************************************************************", "")
            sw.Close()
            sw.Dispose()

            frmPaciencia.Dispose()

            frmVentanaMensajes.G_Ficherolog = dirTmp & "valcu1.log"
            frmVentanaMensajes.G_FicheroResumen = dirTmp & "valcu1.res"
            frmVentanaMensajes.rutaInformeHTML = erroreshtml.getRutaInforme + erroreshtml.getNombreFichPrincipal()

            ' When conResultado is False, no result window is shown, but the message window's file
            ' paths are still set.
            If (conResultado) Then
                Call VentanaMensajes(resumenfichero, ResultadoFinal, 4, "Resultado final")
            End If

        Catch ex As Exception

            If Not frmPaciencia Is Nothing Then frmPaciencia.Dispose()
            ShowError("ValidaDirectorioFXCU1", ex, False)

        End Try
    End Sub
    ''' <summary>
    ''' Appends one line for a single file to valcu1.res and returns that file's worst level from
    ''' listaErrores, or ER_DirVacio on any error. Unlike GenResumen, it adds its own backslash
    ''' before the file name.
    ''' </summary>
    Private Function GenResumenFichero(ByRef DirTmp As String, ByRef Ruta As String, ByRef fileEn As String) As Integer
        ' Any failure, including one while opening the writer, jumps to L0, which is why mifichero
        ' is checked for Nothing there.
        On Error GoTo L0
        Dim nivelMax As Integer 'Variable para calcular el nivel máximpo de error de un fichero
        Dim c As Integer

        'Variables para escribir el log
        Dim rutaLog As String

        Dim textoError As String
        Dim descripError As String

        GenResumenFichero = ListaDeErrores.ER_Informacion

        descripError = ""
        'Abrimos el fichero..

        'Inicializamos
        rutaLog = DirTmp + "\valcu1.res"
        ' One line a file, appended in code page 1252 after IniciaLog's header, as GenResumen
        ' appends its tables.
        Dim mifichero As New System.IO.StreamWriter(rutaLog, True, System.Text.Encoding.GetEncoding(1252))

        nivelMax = LEVEL_ERROR.LEVEL_INFORMACION

        ' Raises nivelMax to the highest level with a nonzero counter. Grave and Fatal
        ' descriptions are recorded only when they raise nivelMax, so at most one of each is
        ' listed: with Grave at indices 4 and 9 and Fatal at 12, descripError holds the
        ' descriptions of 4 and 12, each followed by a bar.
        For c = 0 To 100
            If (Me.listaErrores(c).contador > 0) Then
                Select Case Me.listaErrores(c).Nivel
                    Case LEVEL_ERROR.LEVEL_INFORMACION
                        If nivelMax < LEVEL_ERROR.LEVEL_INFORMACION Then nivelMax = LEVEL_ERROR.LEVEL_INFORMACION
                    Case LEVEL_ERROR.LEVEL_AVISO
                        If nivelMax < LEVEL_ERROR.LEVEL_AVISO Then nivelMax = LEVEL_ERROR.LEVEL_AVISO
                    Case LEVEL_ERROR.LEVEL_LEVE
                        If nivelMax < LEVEL_ERROR.LEVEL_LEVE Then nivelMax = LEVEL_ERROR.LEVEL_LEVE
                    Case LEVEL_ERROR.LEVEL_GRAVE
                        If nivelMax < LEVEL_ERROR.LEVEL_GRAVE Then
                            nivelMax = LEVEL_ERROR.LEVEL_GRAVE
                            descripError = descripError & Me.listaErrores(c).Descripcion & "|"
                        End If
                    Case LEVEL_ERROR.LEVEL_FATAL
                        If nivelMax < LEVEL_ERROR.LEVEL_FATAL Then
                            nivelMax = LEVEL_ERROR.LEVEL_FATAL
                            descripError = descripError & Me.listaErrores(c).Descripcion & "|"
                        End If
                End Select
            End If
        Next c

        'En el caso de que el error haya sido leve comprobamos más exclusivamente
        'los neveles de error.
        GenResumenFichero = nivelMax
        ' The value 2 matches the Leve label in the mapping below; when Leve is the worst level, a
        ' second pass lists every Leve description rather than only the first.
        If nivelMax = 2 Then
            For c = 0 To 100
                If (Me.listaErrores(c).contador > 0) Then
                    Select Case Me.listaErrores(c).Nivel
                        Case LEVEL_ERROR.LEVEL_LEVE
                            descripError = descripError & Me.listaErrores(c).Descripcion & "|"
                    End Select
                End If
            Next c
        End If

        ' These numbers must line up with the LEVEL_ERROR values compared above, or the label
        ' written will not match the level returned.
        Select Case nivelMax
            Case 0
                textoError = "Sin error"
            Case 1
                textoError = "Aviso"
            Case 2
                textoError = "Leve"
            Case 3
                textoError = "Grave"
            Case 4
                textoError = "Fatal"
        End Select

        Dim aCadena As String

        ' The path plus file name is padded with 70 spaces and the label is written from column
        ' 58, so a path and name longer than 57 characters are partly overwritten by it; Mid
        ' writes only the label's own length.
        aCadena = Ruta + fileEn + Space(70)
        Mid(aCadena, 58, Len(textoError) + 2) = textoError

        ' Trailing padding is trimmed, then a tab separates the bar-joined descriptions.
        mifichero.WriteLine(RTrim(aCadena) & vbTab & descripError)

        'Cerramos el fichero.
        mifichero.Close()
        mifichero.Dispose()

        Exit Function
L0:
        ' The error value replaces any level already computed, so callers see ER_DirVacio whenever
        ' the line could not be written.
        GenResumenFichero = ListaDeErrores.ER_DirVacio
        ShowError("GenResumenFichero", Err.GetException(), False)
        If Not mifichero Is Nothing Then
            mifichero.Close()
            mifichero.Dispose()
        End If
    End Function




End Class
