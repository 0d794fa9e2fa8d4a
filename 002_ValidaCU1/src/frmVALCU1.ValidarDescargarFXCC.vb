' Runs the validation of cadastral FXCC exchange files and FIN files from the form, and unpacks
' FXCC files and photos embedded in an XML FIN. The click handler checks the form inputs and can
' back up an earlier run. It then calls validarFINN and validarFXCU1 in an order that depends on
' the chosen mode, and may cross their results and write a summary page. The three validator
' instances live in form-level fields that are created lazily and set to Nothing at the end, so
' each run starts from fresh objects. Extraction from an XML FIN validates the document against a
' schema through ValidationEventHandler and checks every written path with RutaDentroDe.
Imports ValidaCU1.modCadenas
Imports ValidaCU1.modVariables
Imports ValidaCU1.modTrazas
Imports LibCartografia.Proyecciones
Imports ValidaCU1.modFileSystem
Imports ValidaCU1.modCatastro
Imports ValidaCU1.modTablasRefCat
Imports LibCatastro.Documentacion
Imports LibCartografia.Elementos.Puntos
Imports LibCartografia.Elementos
Imports LibCartografia.Elementos.Lineas
Imports LibCartografia.Grafico.Dibujo
Imports LibCartografia.Geometria
Imports LibCartografia.Topologia
Imports LibCartografia.Elementos.Poligonos
Imports ValidaCU1.modConstantesTiposError
Imports ValidaCU1.CompruebaDNI
Imports ValidaCU1.modSesion
Imports ValidaCU1.modDesarrolloFrame
Imports CatObjects
Imports ValidaCU1.modFirma
Imports ValidaCU1.modi_Geom
Imports ValidaCU1.ModMenusPopUp
Imports ValidaCU1.modoConsolidacion
Imports ValidaCU1.modCargaFigura
Imports ValidaCU1.modFuncionalidadFinn
Imports Proyecciones
Imports LibCatastro
Imports LibPostgres
Imports System.IO
Imports System.Text
Imports System.Xml

Partial Public Class frmVALCU1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Validation options are read from the form controls, and every early exit re-enables the form
    ''' before returning. Exits taken before the SIGECA branch leave the validator instances alive,
    ''' so the next click reuses them.
    ''' </summary>
    Private Sub cmdValidar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdValidar.Click
        Try
            ' The form stays disabled while the validation runs, which blocks a second click.
            Me.Enabled = False
            Dim dirTrabajo As String = Nothing
            Dim tipoHTML As String = Nothing
            Dim rutaSalvaguarda As String
            Dim numFincas As Integer
            Dim numRefCat As Integer
            Dim i As Integer
            Dim fincasError() As DataRow

            ' Each instance is created only when missing, so an instance kept from an aborted
            ' click is reused.
            If validacionFXCU1 Is Nothing Then
                validacionFXCU1 = New validarFXCU1
            End If
            ' The reference system is copied from the combo box only when the admin tools form is
            ' not loaded.
            If frmHerramientasAdmin Is Nothing Then
                validacionFXCU1.SistemaReferencia = icboSistemaReferencia.SelectedText
            End If

            '*tolerancia para el cruce espacial de superficies FXCC*
            If txtTolerancia.Text = "" Then
                ' The general-plan tolerance is required, and it must pass IsNumeric before it is
                ' converted with CDbl.
                MessageBox.Show("Es obligatorio indicar la tolerancia de la planta general", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Enabled = True
                Exit Sub
            End If
            If Not (IsNumeric(txtTolerancia.Text)) Then
                MessageBox.Show("La tolerancia de la planta general es erronea", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Enabled = True
                Exit Sub
            End If

            ' The tolerance is typed as a percentage and stored as a fraction, so "5" becomes
            ' 0.05.
            validacionFXCU1.tolSuperficies = CDbl(txtTolerancia.Text) / 100
            ' SaveSetting persists the typed text, not the fraction, so the same percentage can be
            ' shown again later.
            SaveSetting("Sigca", "Settings", "toleranciaPG", txtTolerancia.Text)

            If validacionFINN Is Nothing Then
                validacionFINN = New validarFINN
            End If

            If cruceFXCU1FINN Is Nothing Then
                cruceFXCU1FINN = New gestorErrores
            End If

            ' dirTrabajo is still Nothing here, and in VB Nothing compares equal to "", so this
            ' block always runs and takes the working directory from the text box.
            If dirTrabajo = "" Then
                If txtDirTrabajo.Text = "" Then
                    MessageBox.Show("Se debe indicar un directorio de trabajo válido", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Me.Enabled = True
                    Exit Sub
                Else
                    If Not Directory.Exists(txtDirTrabajo.Text) Then
                        MessageBox.Show("El directorio de trabajo no existe, y el programa no puede continuar", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Me.Enabled = True
                        Exit Sub
                    Else
                        dirTrabajo = txtDirTrabajo.Text
                    End If
                End If
            End If
            ' A trailing backslash is added because every later path is built by plain
            ' concatenation onto dirTrabajo.
            If modCadenas.Right(dirTrabajo, 1) <> "\" Then
                dirTrabajo = dirTrabajo + "\"
            End If

            ' At least one of the two validations (FIN or FXCC) must be selected.
            If (Not chkValidaFINN.Checked) And (Not chkValidarFXCU1.Checked) Then
                MessageBox.Show("Debe seleccionar ficheros FIN o FXCC", "Validación FXCU1/FIN", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Enabled = True
                Exit Sub
            End If

            ' A directory source for FXCC needs a path; the ZIP and Oracle sources are not checked
            ' here.
            If (optDirectorio.Checked = True And chkValidarFXCU1.Checked = True And txtDirectorio.Text = "") Then
                MessageBox.Show("Debe indicar una ruta válida para los FXCC", "Validación FXCU1/FIN", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Enabled = True
                Exit Sub
            End If
            'No se realiza la validación si algún FXCU o el FIN contiene en su ruta alguna apóstrofe
            If InStr(txtDirectorio.Text, "'") <> 0 Then

                MessageBox.Show("El directorio contiene en el nombre una apóstrofe ('). Para continuar la validación se debe cambiar el nombre al directorio, quitando dicha apóstrofe ", "Validación FXCU1/FIN", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Enabled = True
                Exit Sub

            End If
            ' At most one of these options sets tipoHTML; if none is checked, it stays Nothing
            ' when it is passed to validaFINN.
            If (optSoloFXCC.Checked = True) Then
                tipoHTML = "SOLOFXCC"
            End If
            If (optPortaparcelas.Checked = True) Then
                tipoHTML = "PORTAPARCELAS"
            End If
            If (optTodasFincas.Checked = True) Then
                tipoHTML = "TODAS"
            End If
            ' An earlier run is assumed only when both the summary page and the CRUCE folder
            ' exist. Answering Yes copies nothing, and the old summary files are overwritten
            ' later.
            If File.Exists(dirTrabajo + "Validaciones.htm") And Directory.Exists(dirTrabajo + "CRUCE") Then
                Dim respuesta As Windows.Forms.DialogResult
                respuesta = MessageBox.Show("Ya existe una validación anterior en el directorio de trabajo seleccionado." + vbCrLf + "Si elije 'SI', se sustituirán los ficheros de resumen de la validación anterior." + vbCrLf + "Si elije 'NO', se creará un directorio con la salvaguarda de la validación anterior", "Aviso de sustitución de resumen", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk)
                ' Answering No copies the previous results into a new folder whose name is built
                ' from the current day, month, year, hour and minute.
                If respuesta = Windows.Forms.DialogResult.No Then
                    'Crear un directorio con la fecha y hora actuales
                    rutaSalvaguarda = dirTrabajo & "valFXCCyFIN " & DateTime.Now.Day & "-" & DateTime.Now.Month & "-" & DateTime.Now.Year & "-" & DateTime.Now.Hour & DateTime.Now.Minute
                    ' If the backup folder cannot be created, the run stops before anything is
                    ' overwritten.
                    If CreaDirectorio(rutaSalvaguarda) = False Then
                        MessageBox.Show("No se puede crear la estructura ficheros de resumen. " + vbCrLf + "Probablemente la ruta indicada no existe o no tiene premisos de escritura")
                        Me.Enabled = True
                        Exit Sub
                    End If

                    'Copiar los ficheros del resumen en el nuevo directorio
                    If File.Exists(dirTrabajo + "valcu1.log") Then CopiaFichero(dirTrabajo + "valcu1.log", rutaSalvaguarda + "\valcu1.log", False, False, "")
                    If File.Exists(dirTrabajo + "valcu1.res") Then CopiaFichero(dirTrabajo + "valcu1.res", rutaSalvaguarda + "\valcu1.res", False, False, "")
                    If File.Exists(dirTrabajo + "ValFinn.log") Then CopiaFichero(dirTrabajo + "ValFinn.log", rutaSalvaguarda + "\valfinn.log", False, False, "")
                    ' Validaciones.htm is copied without an existence check, because the condition
                    ' above already required it.
                    CopiaFichero(dirTrabajo + "Validaciones.htm", rutaSalvaguarda + "\validaciones.htm", False, False, "")
                    'Copiar el directorio del cruce
                    CreaDirectorio(rutaSalvaguarda + "\CRUCE")
                    ' The CRUCE folder is created first, and its contents are then copied into it.
                    CopiaDirectorio(dirTrabajo + "CRUCE", rutaSalvaguarda + "\CRUCE", "", False, False)
                    'Duplicidad de ficheros FXCC - Si existen los directorios de validación, se copian también, si no no se hace nada

                    If Directory.Exists(dirTrabajo + "ValidaFIN") Then
                        ' The per-type validation folders are backed up only if they exist.
                        CreaDirectorio(rutaSalvaguarda + "\ValidaFIN")
                        CopiaDirectorio(dirTrabajo + "ValidaFIN", rutaSalvaguarda + "\ValidaFIN", "", False, False)

                    End If
                    If Directory.Exists(dirTrabajo + "validaFXCU1") Then
                        CreaDirectorio(rutaSalvaguarda + "\validaFXCU1")
                        CopiaDirectorio(dirTrabajo + "validaFXCU1", rutaSalvaguarda + "\validaFXCU1", "", False, False)
                    End If

                End If

            End If
            ' Set to True when the SIGECA branch has already validated the FXCC files, so the
            ' FXCC-only block further down does not run them a second time.
            Dim validaErrorFXCU1 As Boolean = False
            If chkValidaFINN.Checked = True Then
                ' Tab index 1 selects a cross against SIGECA tables by municipality; any other tab
                ' validates a FIN file from disk.
                If TabControl2.SelectedIndex = 1 Then
                    ' Processing all parcels of the definitive or provisional tables asks for
                    ' confirmation. A No answer drops the three instances so the next run starts
                    ' clean.
                    If optTodasFincas.Checked And (optDefinitivas.Checked Or optProvisional.Checked) Then
                        If MessageBox.Show("Ha seleccionado TODAS LAS FINCAS en las tablas DEFINITIVAS o de PONENCIA." + vbCrLf + "El proceso puede ser muy lento por la cantidad de información a tratar. ¿Continuar?", "Aviso", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then
                            Me.Enabled = True
                            validacionFXCU1 = Nothing
                            validacionFINN = Nothing
                            cruceFXCU1FINN = Nothing
                            Exit Sub
                        End If
                    End If
                    ' The SIGECA cross needs a municipality; without one, the instances are
                    ' dropped and the run stops.
                    If txtMunicipio.Text = "" Then
                        MessageBox.Show("Para hacer el cruce contra SIGECA es necesario indicar el municipio", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Me.Enabled = True
                        validacionFXCU1 = Nothing
                        validacionFINN = Nothing
                        cruceFXCU1FINN = Nothing
                        Exit Sub
                    End If
                    Dim tt As LibCatastro.TipoTablas
                    Dim DNI As String
                    ' This maps the table option to a TipoTablas value. DNI is set only for the
                    ' simulation option and is otherwise passed unassigned.
                    If optDefinitivas.Checked Then : tt = TipoTablas.ttTablaDefinitiva
                    ElseIf optProvisional.Checked Then : tt = TipoTablas.ttTablaProvisional
                    ElseIf optSimulacion.Checked Then : tt = TipoTablas.ttTablaSimulacion : DNI = Trim(txtbxDNI.Text).ToUpper
                    ElseIf optFIN98.Checked Then : tt = TipoTablas.ttTablaSimulacion
                    ElseIf optFIN06.Checked Then : tt = TipoTablas.ttTablaFIN2006
                    ElseIf optExterno.Checked Then : tt = TipoTablas.ttTablaFINExterno
                    ElseIf optFIN98Ext.Checked Then : tt = TipoTablas.ttTablaFIN2006
                    End If
                    ' The FXCC-only report mode makes no sense without FXCC files, so the run
                    ' stops before any validation.
                    If optSoloFXCC.Checked And chkValidarFXCU1.Checked = False Then
                        MessageBox.Show("Debe seleccionar ficheros FXCU1 para realizar la validación", "Validación FXCU1/FIN", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Me.Enabled = True
                        Exit Sub
                    End If
                    ' mvarTipo tells validarFINN which source it is reading; it is later passed to
                    ' fichHTMLApertura for the summary.
                    validacionFINN.mvarTipo = "SIGECA"
                    ' Without FXCC-only mode, validaFINN runs at once and receives Nothing as the
                    ' FXCC error table.
                    If optSoloFXCC.Checked = False Then
                        If Not validacionFINN.validaFINN(txtFicheroFINN.Text, dirTrabajo, Not chkValidarFXCU1.Checked, tt, tipoHTML, Nothing, txtMunicipio.Text, True, DNI) Then
                            'Error al validar el FINN
                        End If
                    Else
                        Dim tablaDatosMunicipio As Strings
                        ' The municipality data has four entries here: delegation, municipality
                        ' code, name and the SIGECA municipality. It is built only for ASC output
                        ' or when G_Paquete is set, and is otherwise Nothing.
                        If chkGenerarASC.Checked Or G_Paquete IsNot Nothing Then
                            tablaDatosMunicipio = New Strings
                            tablaDatosMunicipio.Add(txtDel.Text)
                            tablaDatosMunicipio.Add(txtMun.Text)
                            tablaDatosMunicipio.Add(txtNombreMun.Text)
                            tablaDatosMunicipio.Add(txtMunicipio.Text)

                        End If
                        ' In FXCC-only mode the FXCC files are validated first, so their error
                        ' table can be handed to the FIN validation below.
                        If optDirectorio.Checked = True Or optFXCCEnFIN.Checked = True Then
                            If txtDirectorio.Text = "" Then
                                MessageBox.Show("Debe seleccionar un fichero FXCU1 para realizar la validación", "Validación FXCU1/FIN", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Me.Enabled = True
                                Exit Sub
                            End If
                            ' An unassigned DateTime holds DateTime.MinValue, which is what is
                            ' passed when the date filter is off.
                            Dim fechaBajasDesde As DateTime
                            Dim fechaBajasHasta As DateTime
                            If chkFiltroFecha.Checked Then
                                fechaBajasDesde = DTPicker1.Value
                                fechaBajasHasta = DTPicker2.Value
                            End If

                            ' Nothing is passed in place of rsErroresTipoFXCC in this call, unlike
                            ' the FXCC-only call further down.
                            validacionFXCU1.ValidaDirectorioFXCU1(txtDirectorio.Text, ChkEstrucDir.Checked, chkTopologia.Checked, chkSoloEsenciales.Checked, chkNoValidarDXF.Checked, chkSoloPlantaGeneral.Checked, chkKML.Checked, chkGenerarASC.Checked, tablaDatosMunicipio, optMasivo.Checked, Not chkValidaFINN.Checked, dirTrabajo, Nothing, fechaBajasDesde, fechaBajasHasta, chkPG.Checked)

                        ElseIf OptZIP.Checked Then
                            ' The ZIP source does not take the working directory or the date
                            ' filter.
                            validacionFXCU1.validaFXCU1ZIP(txtDirectorio.Text, ChkEstrucDir.Checked, chkTopologia.Checked, chkSoloEsenciales.Checked, chkNoValidarDXF.Checked, chkSoloPlantaGeneral.Checked, chkKML.Checked, tablaDatosMunicipio, optMasivo.Checked)
                        ElseIf optFXCCOracle.Checked Then
                            Dim fechaBajasDesde As DateTime
                            Dim fechaBajasHasta As DateTime
                            If chkFiltroFecha.Checked Then
                                fechaBajasDesde = DTPicker1.Value
                                fechaBajasHasta = DTPicker2.Value
                            End If
                            ' The Oracle source reads by the municipality typed in
                            ' txtMunicipioOra, not by a path.
                            validacionFXCU1.validaFXCU1Oracle(chkTopologia.Checked, chkSoloEsenciales.Checked, chkNoValidarDXF.Checked, chkSoloPlantaGeneral.Checked, chkKML.Checked, optMasivo.Checked, txtMunicipioOra.Text, fechaBajasDesde, fechaBajasHasta, True, "", False)
                        End If

                        ' The FXCC error table from erroreshtml is passed in, so the FIN
                        ' validation can relate its parcels to FXCC errors.
                        If Not validacionFINN.validaFINN(txtFicheroFINN.Text, dirTrabajo, Not chkValidarFXCU1.Checked, tt, tipoHTML, validacionFXCU1.erroreshtml.getErrores, txtMunicipio.Text, True, DNI) Then
                            'Error al validar el FINN
                        End If
                        ' Marks the FXCC validation as done so the later block skips it.
                        validaErrorFXCU1 = True
                    End If
                Else
                    If txtFicheroFINN.Text = "" Then
                        MessageBox.Show("Debe seleccionar un fichero FIN 98 o XML FIN 2006 para realizar la validación", "Validación FXCU1/FIN", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Me.Enabled = True
                        Exit Sub
                    Else
                        ' The file extension picks the format: .XML (any case) is treated as FIN
                        ' 2006, and anything else as FIN 98.
                        If UCase(modCadenas.Right(txtFicheroFINN.Text, 4)) = ".XML" Then
                            If optFXCCEnFIN.Checked Then
                                ' FXCC files embedded in the XML are unpacked under
                                ' dirTrabajo\FXCCs\. Finding none only shows a notice; validation
                                ' continues.
                                If Not descargarFXCCDentroFIN(txtFicheroFINN.Text, dirTrabajo + "FXCCs\", validacionFINN) Then
                                    MessageBox.Show("No se han encontrado ficheros FXCC dentro del FIN " + txtFicheroFINN.Text, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                                ' txtDirectorio is pointed at the extraction folder, so the FXCC
                                ' block below validates the unpacked files.
                                txtDirectorio.Text = dirTrabajo & "FXCCs\"
                            End If
                            ' File-based FIN validation always uses the provisional table type,
                            ' with an empty report type, municipality and DNI.
                            validacionFINN.mvarTipo = "FIN06"
                            If Not validacionFINN.validaFINN(txtFicheroFINN.Text, dirTrabajo, Not chkValidarFXCU1.Checked, TipoTablas.ttTablaProvisional, "", Nothing, "", True, "") Then
                                'Error al validar el FINN
                            End If
                        Else
                            ' FIN 98 files go through the same validaFINN call, and only mvarTipo
                            ' differs.
                            validacionFINN.mvarTipo = "FIN98"
                            If Not validacionFINN.validaFINN(txtFicheroFINN.Text, dirTrabajo, Not chkValidarFXCU1.Checked, TipoTablas.ttTablaProvisional, "", Nothing, "", True, "") Then
                                'Error al validar el FINN
                            End If
                        End If
                    End If
                End If
            End If

            ' This runs the FXCC validation on its own, or after a file-based FIN validation,
            ' unless the SIGECA branch already did it.
            If (chkValidarFXCU1.Checked = True) And (validaErrorFXCU1 = False) Then
                Dim tablaDatosMunicipio As Strings
                ' Here the municipality data has only three entries and is built only for ASC
                ' output; the SIGECA branch adds a fourth.
                If chkGenerarASC.Checked Then
                    tablaDatosMunicipio = New Strings
                    tablaDatosMunicipio.Add(txtDel.Text)
                    tablaDatosMunicipio.Add(txtMun.Text)
                    tablaDatosMunicipio.Add(txtNombreMun.Text)
                End If
                ' The FXCC-inside-FIN option reads the folder that the extraction above filled.
                If (optDirectorio.Checked = True Or optFXCCEnFIN.Checked = True) Then
                    If txtDirectorio.Text = "" Then
                        MessageBox.Show("Debe seleccionar un fichero FXCU1 para realizar la validación", "Validación FXCU1/FIN", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Me.Enabled = True
                        Exit Sub
                    End If
                    Dim fechaBajasDesde As DateTime
                    Dim fechaBajasHasta As DateTime
                    If chkFiltroFecha.Checked Then
                        fechaBajasDesde = DTPicker1.Value
                        fechaBajasHasta = DTPicker2.Value
                    End If
                    ' Unlike the SIGECA branch, this call passes rsErroresTipoFXCC.
                    validacionFXCU1.ValidaDirectorioFXCU1(txtDirectorio.Text, ChkEstrucDir.Checked, chkTopologia.Checked, chkSoloEsenciales.Checked, chkNoValidarDXF.Checked, chkSoloPlantaGeneral.Checked, chkKML.Checked, chkGenerarASC.Checked, tablaDatosMunicipio, optMasivo.Checked, Not chkValidaFINN.Checked, dirTrabajo, rsErroresTipoFXCC, fechaBajasDesde, fechaBajasHasta, chkPG.Checked)
                ElseIf optFXCCOracle.Checked Then
                    Dim fechaBajasDesde As DateTime
                    Dim fechaBajasHasta As DateTime
                    If chkFiltroFecha.Checked Then
                        fechaBajasDesde = DTPicker1.Value
                        fechaBajasHasta = DTPicker2.Value
                    End If
                    validacionFXCU1.validaFXCU1Oracle(chkTopologia.Checked, chkSoloEsenciales.Checked, chkNoValidarDXF.Checked, chkSoloPlantaGeneral.Checked, chkKML.Checked, optMasivo.Checked, txtMunicipioOra.Text, fechaBajasDesde, fechaBajasHasta, True, "", False)
                Else
                    ' When neither the directory nor the Oracle option is checked, the source is
                    ' treated as a ZIP.
                    validacionFXCU1.validaFXCU1ZIP(txtDirectorio.Text, ChkEstrucDir.Checked, chkTopologia.Checked, chkSoloEsenciales.Checked, chkNoValidarDXF.Checked, chkSoloPlantaGeneral.Checked, chkKML.Checked, tablaDatosMunicipio, optMasivo.Checked)

                End If
            End If

            'Generar el cruce entre la validación de ficheros FXCU1 y el FINN si la validación del FINN incluye también la validación de ficheros FXCC
            If (chkValidaFINN.Checked = True) And (chkValidarFXCU1.Checked = True) Then
                ' The cross runs whenever both validations were selected, whatever source or tab
                ' was used.
                realizarCruceFXCU1FINN(validacionFXCU1, validacionFINN, dirTrabajo, numRefCat)
            End If

            'Generar informe resumen sumario
            If chkValidaFINN.Checked And chkValidarFXCU1.Checked And chkCruce.Checked Then
                Dim tipo1() As Integer
                Dim tipo2() As Integer
                Dim tipo3() As Integer

                ' ReDim(4) gives indices 0 to 4. Only 1 to 4 are filled with counts per error
                ' type, and index 0 stays 0.
                ReDim tipo1(4)
                ReDim tipo2(4)
                ReDim tipo3(4)

                Dim error_ As Integer

                ' Counts for error types 1 to 4 come from the FXCC validation, the FIN validation
                ' and the cross, in that order.
                For error_ = 1 To 4
                    tipo1(error_) = validacionFXCU1.erroreshtml.getNumErrores(error_)
                    tipo2(error_) = validacionFINN.erroreshtml.getNumErrores(error_)
                    tipo3(error_) = cruceFXCU1FINN.getNumErrores(error_)

                Next

                Dim pathValida As String = dirTrabajo & "Validaciones.htm"
                Dim strCabeceraHTML As String
                Dim strArchivoResultado As StreamWriter

                ' Validaciones.htm is overwritten (append is False) and written in Windows-1252.
                strArchivoResultado = New StreamWriter(pathValida, False, System.Text.Encoding.GetEncoding(1252))

                numFincas = validacionFINN.mvarFincas.Rows.Count
                ' DataTable.Select with LIKE 'REFCATASTRAL:*' keeps error rows whose TEXTO starts
                ' with that prefix. Their count is passed to the summary as the number of parcels
                ' with errors.
                fincasError = validacionFXCU1.erroreshtml.getErrores.Select("TEXTO like 'REFCATASTRAL:*'")
                i = fincasError.Length

                ' Only the file names of the three reports are kept, so the summary links to them
                ' relative to its own folder.
                Dim nombreInformeFXCU As String = FileName(validacionFXCU1.erroreshtml.getRutaInforme)
                Dim nombreInformeFINN As String = FileName(validacionFINN.erroreshtml.getRutaInforme)
                Dim nombreCruce As String = FileName(cruceFXCU1FINN.getRutaInforme)
                ' numRefCat is whatever realizarCruceFXCU1FINN left in it, or 0 if the cross did
                ' not assign it.
                strCabeceraHTML = fichHTMLApertura(tipo1, tipo2, tipo3, nombreInformeFXCU, nombreInformeFINN, nombreCruce, validacionFINN.mvarTipo, i, numFincas, numRefCat)
                strArchivoResultado.WriteLine(strCabeceraHTML)
                strArchivoResultado.Close()
                ' Opens the summary in the program associated with .htm files (xdg-open under Mono).
                AbrirConProgramaAsociado(pathValida)
            End If


            ' On normal completion the instances are dropped, so the next click builds new
            ' validators.
            Me.Enabled = True

            validacionFXCU1 = Nothing
            validacionFINN = Nothing
            cruceFXCU1FINN = Nothing

        Catch ex As Exception
            ' Any exception re-enables the form and drops the instances before ShowError reports
            ' it, so a failed run leaves no partial state for the next click.
            Me.Enabled = True

            validacionFXCU1 = Nothing
            validacionFINN = Nothing
            cruceFXCU1FINN = Nothing

            ShowError("cmdValidar_Click", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the FXCC files and photos of each parcel in a FIN 2006 XML into
    ''' dirTemp\&lt;pc1pc2&gt;\. It returns True once at least one FXCC or image node has been
    ''' written. It returns False if none was found or an exception occurred before the first one;
    ''' an exception after that keeps True.
    ''' </summary>
    Private Function descargarFXCCDentroFIN(ByRef rutaFIN As String, ByRef dirTemp As String, ByRef instanciaValidaFIN As validarFINN) As Boolean
        Dim docXML As Xml.XmlDocument
        Dim esquemas As Xml.Schema.XmlSchemaSet
        Dim ventEsquema As Xml.Schema.ValidationEventHandler
        Dim uDen As Xml.XmlNode
        Dim child As Xml.XmlNode
        Dim tipofinca As String
        Dim dirFXCC As String
        Dim fincaXML As Xml.XmlNode
        Dim pc1 As String
        Dim pc2 As String
        Dim refFinca As String
        Dim dirFinca As String
        Dim p As Integer
        Dim fxccTexto As String
        Dim nodoFXCC As Xml.XmlNode
        Dim lineaEscribir As String
        Dim archivoResultado As StreamWriter
        '**********************************
        Dim fotoepb As Xml.XmlElement
        Dim nodoNombre As Xml.XmlElement
        Dim nodoFoto As Xml.XmlElement
        Dim toByte() As Byte
        Dim fileStream As Stream

        ' Both catches only report the error; the return value is whatever had been set before the
        ' failure.
        Try
            docXML = New XmlDocument
            ' With no resolver, Load does not fetch external DTDs or entities.
            docXML.XmlResolver = Nothing
            docXML.Load(rutaFIN)
            esquemas = New Xml.Schema.XmlSchemaSet()
            ' The schema is added by a relative file name with the catastro target namespace.
            esquemas.Add("http://www.catastro.meh.es/", "finentrada.xsd")
            docXML.Schemas = esquemas
            ' Validate calls ValidationEventHandler, which throws on schema errors. That exception
            ' leaves Validate and is caught below, so nothing is extracted from an invalid
            ' document.
            ventEsquema = New System.Xml.Schema.ValidationEventHandler(AddressOf ValidationEventHandler)
            docXML.Validate(ventEsquema)
            ' The root's child 1 is taken by position, so a comment or other extra node before it
            ' shifts which elements are read.
            uDen = docXML.DocumentElement.ChildNodes.Item(1)
            ' Only children named "uden" are processed; other siblings are skipped.
            For Each child In uDen.ChildNodes
                ' Inside uden, the element list is also taken by position (child 1, checked to be
                ' named "lelem"), and its first child decides the parcel kind.
                If child.Name = "uden" Then
                    If child.ChildNodes(1).Name = "lelem" Then
                        ' The letter chosen below completes the expected parcel node name, for
                        ' example elemv gives "FINCACEV".
                        tipofinca = child.ChildNodes.Item(1).ChildNodes.Item(0).Name
                        Select Case tipofinca
                            Case "elemv"
                                dirFXCC = "V"
                            Case "elemf"
                                dirFXCC = "F"
                            Case "elemr"
                                dirFXCC = "R"
                            Case Else
                                'Se controla el caso de que venga otro elemento ajeno al esquema finentrada.xsd
                        End Select

                        ' Node order inside the element matters. A FINCACE node sets refFinca and
                        ' dirFinca, and the FXCC and LIMG nodes that follow write into that
                        ' parcel's folder.
                        For Each fincaXML In child.ChildNodes.Item(1).ChildNodes.Item(0).ChildNodes
                            If UCase(fincaXML.Name) = "FINCACE" & dirFXCC Then
                                ' getDato is given a category and message, which it uses when the
                                ' parcel code node is missing.
                                pc1 = instanciaValidaFIN.getDato("pc1", fincaXML, "Errores de formato", "No se ha encontrado la PCAT1 en el XML")
                                pc2 = instanciaValidaFIN.getDato("pc2", fincaXML, "Errores de formato", "No se ha encontrado la PCAT2 en el XML")
                                ' A missing parcel code part stops processing the rest of this
                                ' element list, not just this parcel.
                                If pc1 = "" Or pc2 = "" Then Exit For
                                refFinca = pc1 & pc2
                                ' The parcel code becomes a folder name, so it must resolve inside
                                ' dirTemp; otherwise the rest of the list is skipped.
                                If Not RutaDentroDe(dirTemp, refFinca) Then Exit For

                                ' For example, pc1 "1234567" and pc2 "AB1234" give dirTemp &
                                ' "1234567AB1234\".
                                dirFinca = dirTemp & refFinca & "\"
                                CreaDirectorio(dirFinca)
                            End If

                            ' Exactly the first two children of the FXCC node are written, each to
                            ' a file named <refFinca>.<CHILD NAME IN UPPER CASE>.
                            If UCase(fincaXML.Name) = "FXCC" Then

                                'De momento para el directorio de salida se asume que solo habrá 1 FXCC (PCAT1-1) y otro (PCAT1-F)
                                For p = 0 To 1
                                    nodoFXCC = fincaXML.ChildNodes(p)
                                    ' Windows-1252 is used for the extracted text files, the same
                                    ' encoding as the summary page.
                                    archivoResultado = New StreamWriter(dirFinca & refFinca & "." & UCase(nodoFXCC.Name), False, System.Text.Encoding.GetEncoding(1252))
                                    fxccTexto = nodoFXCC.ChildNodes(0).Value
                                    ' The embedded text is written line by line, split on line
                                    ' feed (Chr(10)). The loop ends only once GetFirstWord has
                                    ' reduced fxccTexto to empty.
                                    lineaEscribir = modCadenas.GetFirstWord(fxccTexto, Chr(10), False)
                                    While fxccTexto <> ""

                                        archivoResultado.WriteLine(lineaEscribir)
                                        lineaEscribir = modCadenas.GetFirstWord(fxccTexto, Chr(10), False)
                                    End While
                                    ' The last piece taken before fxccTexto became empty is
                                    ' written after the loop, so it is not lost.
                                    archivoResultado.WriteLine(lineaEscribir)
                                    archivoResultado.Close()
                                    archivoResultado.Dispose()
                                Next
                                ' Finding an FXCC node counts as a successful extraction even if a
                                ' later node fails.
                                descargarFXCCDentroFIN = True
                            End If

                            'Se incluye la descarga de imágenes.
                            If UCase(fincaXML.Name) = "LIMG" Then
                                ' Each child of LIMG is read as an element with a "nom" child
                                ' (file name) and a "foto" child (Base64 content).
                                For Each fotoepb In fincaXML.ChildNodes
                                    nodoNombre = fotoepb("nom")
                                    nodoFoto = fotoepb("foto")
                                    ' Invalid Base64 throws a FormatException, which ends the
                                    ' whole extraction through the general catch.
                                    toByte = Convert.FromBase64String(nodoFoto.InnerText)
                                    ' An image whose name would resolve outside the parcel folder
                                    ' is skipped, and the next one is processed.
                                    If Not RutaDentroDe(dirFinca, nodoNombre.InnerText) Then Continue For
                                    fileStream = New FileStream(dirFinca & nodoNombre.InnerText, FileMode.Create, FileAccess.Write)
                                    fileStream.Write(toByte, 0, toByte.Length)
                                    fileStream.Close()
                                    fileStream.Dispose()
                                Next
                                ' Images also count as a successful extraction for the return
                                ' value.
                                descargarFXCCDentroFIN = True
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As XmlException
            ' A schema error raised by ValidationEventHandler arrives here as an XmlException.
            ShowError("descargarFXCCDentroFIN", ex, False)
        Catch ex As Exception
            ShowError("descargarFXCCDentroFIN", ex, False)
        End Try
    End Function

    ' Indica si la ruta formada por el directorio base y el nombre queda dentro del directorio base.
    Private Function RutaDentroDe(ByVal baseDir As String, ByVal nombre As String) As Boolean
        ' Returns True when baseDir combined with nombre resolves inside baseDir or to baseDir
        ' itself. An empty base is read as the current directory, and a Nothing name as "".
        Dim baseUsada As String = If(String.IsNullOrEmpty(baseDir), ".", baseDir)
        ' GetFullPath resolves ".." segments, so the check compares real locations and not raw
        ' text.
        Dim baseCompleta As String = Path.GetFullPath(baseUsada)
        ' The base gets a trailing separator so that a sibling such as "C:\w\FXCCs2" does not
        ' count as inside "C:\w\FXCCs".
        If Not baseCompleta.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseCompleta &= Path.DirectorySeparatorChar
        ' If nombre is a rooted path, Path.Combine returns nombre alone, and that path must still
        ' fall under the base to pass.
        Dim completa As String = Path.GetFullPath(Path.Combine(baseUsada, If(nombre, "")))
        ' This catches a name that resolves to the base itself, such as "" or ".". With base
        ' "C:\w", "." gives "C:\w", which equals the base once the separator is added.
        If Not completa.EndsWith(Path.DirectorySeparatorChar.ToString()) AndAlso String.Equals(completa & Path.DirectorySeparatorChar, baseCompleta, StringComparison.OrdinalIgnoreCase) Then Return True
        ' The comparison ignores case. For example, with base "C:\w\FXCCs\", "..\x" resolves to
        ' "C:\w\x" and fails, while "1234567AB1234" passes.
        Return completa.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase)
    End Function

    ' Handle the ValidationEventHandler event.
    ' Throw an XmlException if the event is an Error.
    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As Xml.Schema.ValidationEventArgs)
        ' Any failure while building the exception is also turned into an XmlException, so the
        ' caller only sees that type from Validate.
        Try
            ' Only Error severity stops the load; warnings fall through and validation continues.
            Select Case e.Severity
                Case Xml.Schema.XmlSeverityType.Error
                    Throw New XmlException("Document Parse Error:" & vbCrLf & e.Message)
                ' Warnings are ignored.
                Case Xml.Schema.XmlSeverityType.Warning
            End Select
        Catch ex As Exception
            ' This message omits the line break used in the Error case.
            Throw New XmlException("Document Parse Error:" & e.Message)
        End Try
    End Sub
End Class
