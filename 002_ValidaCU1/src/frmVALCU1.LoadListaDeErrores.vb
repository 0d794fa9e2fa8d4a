' Sets up the validation form. On load it restores the working directory and tolerance from the
' per-user settings, adapts the tabs and options to whether the admin tool form exists, and loads
' the land-use table once. It then builds the two error-type tables, crossing and FXCC, that the
' error grid displays. The crossing table comes from a stored setting string or from built-in
' defaults added through rellenaListaErrores. The FXCC table comes from a stored string or is
' generated by validarFXCU1 the first time its option is chosen, and the other handlers switch the
' grid between these tables, toggle the source inputs, open help and run the Oracle validation
' from the command line.
Option Strict Off
Option Explicit On

Imports ValidaCU1.General
Imports ValidaCU1.ModuloFXCU1
Imports ValidaCU1.modTrazas
Imports ValidaCU1.modFileSystem
Imports ValidaCU1.modRutinasOracle
Imports CatastroSIGCA.COBRA
Partial Public Class frmVALCU1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pairs an error description with its LEVEL_ERROR severity.
    ''' </summary>
    Private Structure ErroresLog
        Public Descripcion As String
        Public Nivel As LEVEL_ERROR
    End Structure

    Private Structure estadistica
        Public finca As String
        Public cruza As Boolean
    End Structure

    '-------------TIPOS DE LISTA DE ERRORES
    Enum ListaDeErrores As Integer

        ''' <summary>
        ''' Each member's number is the TIPO value stored when the default crossing list is built,
        ''' so renumbering a member changes the rows shown in the grid.
        ''' </summary>
        ER_Informacion = 0
        ER_Sintaxis = 1
        ER_DePrograma = 2
        ER_UsuarioCancelo = 3
        ER_NoHayDatos = 4
        ER_NoHayFXCU1 = 5
        ER_NoHayCU1Alta = 6
        ER_NoHayCU1Modi = 7
        ER_SupParcela = 8
        ER_SupParcela5 = 9
        ER_NoExpediente = 10
        ER_SupConstru = 11
        ER_FXCU1Sueltos = 12
        ER_CodVia = 13
        ER_NumPolicia = 14
        ER_NombreVia = 15
        ER_Locales = 16
        ER_EscPlantaPuerta = 17
        ER_SuperficiesComunes = 18
    End Enum


    Private Sub frmVALCU1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim erroresFXCC As String
            Dim erroresCruce As String
            Dim sCadena As String


            ' GetSetting reads the per-user Visual Basic settings store under application "Sigca",
            ' section "Settings"; an empty result means nothing was saved, and the system
            ' temporary directory from GetDirTemp is used instead.
            txtDirTrabajo.Text = GetSetting("Sigca", "Settings", "DirectorioTemporal", "")
            If txtDirTrabajo.Text = "" Then txtDirTrabajo.Text = GetDirTemp()

            txtTolerancia.Text = GetSetting("Sigca", "Settings", "toleranciaPG", "")
            ' With Option Strict Off the integer 10 is converted implicitly to the text "10".
            If txtTolerancia.Text = "" Then txtTolerancia.Text = 10

            txtbxDNI.Enabled = False

            ' Without the admin tool form the screen acts as the standalone validator: admin-only
            ' tab pages are disposed, the portal-parcels and Oracle options are hidden, tolerance
            ' is locked, and the reference-system combo is offered instead.
            If frmHerramientasAdmin Is Nothing Then
                TabControl1.TabPages(2).Dispose()
                TabControl2.TabPages(1).Dispose()
                TabControl3.TabPages(1).Dispose()
                optFXCCPortaParcelas.Visible = False

                icboSistemaReferencia.Items.Add("ED50")
                icboSistemaReferencia.Items.Add("WGS84")
                ' Index 1 is the second item added, so WGS84 is the default choice.
                icboSistemaReferencia.SelectedItem = icboSistemaReferencia.Items.Item(1)

                txtTolerancia.Enabled = False

                optFXCCOracle.Visible = False
            Else
                icboSistemaReferencia.Visible = False
                lblSistemaReferencia.Visible = False
            End If


            'para no hacerlo más de una vez, la asignación del vector de usos
            If Not frmHerramientasAdmin Is Nothing Then
                ' G_rsUsos is shared state; building it only when it is Nothing lets a later load
                ' of the form reuse the table instead of querying DESTINO again.
                If G_rsUsos Is Nothing Then
                    Dim RsDestinos As DataTable
                    RsDestinos = modRutinasOracle.ejecutaQuery("SELECT DESTINO, DEN_SIMBOLO, DENOMINACION FROM DESTINO", G_Paquete.ODBCAlfaConnector(), 0, False)
                    G_rsUsos = New DataTable
                    With G_rsUsos
                        ' MaxLength is enforced on assignment. DESC has no length limit, so a
                        ' DENOMINACION of any length is loaded whole.
                        .Columns.Add("DESTINO", Type.GetType("System.String")).MaxLength = 3
                        .Columns.Add("SIMBOL", Type.GetType("System.String")).MaxLength = 20
                        .Columns.Add("DESC", Type.GetType("System.String")).MaxLength = -1
                    End With
                    ' Each DESTINO row is copied into a new row; lowercase names such as "simbol"
                    ' and "desc" still reach the uppercase columns because DataTable column lookup
                    ' falls back to a case-insensitive match.
                    For Each rss As DataRow In RsDestinos.Rows
                        G_rsUsos.Rows.Add()
                        Dim Index As Integer = G_rsUsos.Rows.Count - 1
                        G_rsUsos.Rows(Index)("Destino") = rss("Destino")
                        G_rsUsos.Rows(Index)("simbol") = rss("Den_simbolo")
                        G_rsUsos.Rows(Index)("desc") = rss("Denominacion")
                    Next

                End If
            Else
                ' In standalone mode the uses table is prepared by ConsultaAlfa.aseguraRsUsos
                ' rather than by the direct query above.
                ConsultaAlfa.aseguraRsUsos()
            End If


            'Obtenemos los tipos de errores esperados en el FXCC cuando se está en la herramienta
            'de mantenimiento o los FXCC a validar cuando se está en el programa de validación
            'creamos un datatable para ver los errores
            erroresCruce = GetSetting("Sigca", "Settings", "ErroresCruceFXCC", "")
            erroresFXCC = GetSetting("Sigca", "Settings", "ErroresFXCC", "")

            ' An empty ErroresCruceFXCC setting means no general list is stored, so the defaults
            ' are added one by one; each call appends a row, so the grid shows them in call order,
            ' not enum order (Informacion 0, DePrograma 2, UsuarioCancelo 3, then Sintaxis 1).
            If erroresCruce = "" Then
                'si el registro general no está hecho
                rellenaListaErrores(ListaDeErrores.ER_Informacion, "Información", 0)
                rellenaListaErrores(ListaDeErrores.ER_DePrograma, "Error de programa", 4)
                rellenaListaErrores(ListaDeErrores.ER_UsuarioCancelo, "El usuario canceló", 4)
                rellenaListaErrores(ListaDeErrores.ER_Sintaxis, "Error de sintaxis", 2)
                rellenaListaErrores(ListaDeErrores.ER_NoHayFXCU1, "El FIN dice que debería haber FXCU1, pero este no ha sido mandado", 2)
                rellenaListaErrores(ListaDeErrores.ER_NoHayCU1Alta, "El FIN hace referencia a un ALTA de una finca, pero no hay FXCC", 3)
                rellenaListaErrores(ListaDeErrores.ER_NoHayCU1Modi, "El FIN hace referencia a una MODIFICACION de una finca, pero no hay FXCU1", 3)
                rellenaListaErrores(ListaDeErrores.ER_NoHayDatos, "No hay datos FIN", 3)
                rellenaListaErrores(ListaDeErrores.ER_SupParcela, "La superficie de la parcela es diferente en mas de 5 m2", 3)
                rellenaListaErrores(ListaDeErrores.ER_SupParcela5, "Hay diferencias de superficies de parcelas", 3)
                rellenaListaErrores(ListaDeErrores.ER_NoExpediente, "El FXCC no tiene expediente", 3)
                rellenaListaErrores(ListaDeErrores.ER_SupConstru, "Diferencias de superficies de construcciones entre FXCC y FIN", 3)
                rellenaListaErrores(ListaDeErrores.ER_FXCU1Sueltos, "FXCC sin asociación con parcelas FIN", 3)
                rellenaListaErrores(ListaDeErrores.ER_CodVia, "Códigos de vias distintos", 3)
                rellenaListaErrores(ListaDeErrores.ER_NumPolicia, "Números de policia distintos", 3)
                rellenaListaErrores(ListaDeErrores.ER_NombreVia, "Nombre de la vía distintos", 3)
                rellenaListaErrores(ListaDeErrores.ER_Locales, "Discrepancias en número de locales", 3)
                rellenaListaErrores(ListaDeErrores.ER_EscPlantaPuerta, "No hay coincidencia entre escalera,planta,puerta,superficie,destino", 3)
                rellenaListaErrores(ListaDeErrores.ER_SuperficiesComunes, "La diferencia entre la suma de superficies de los locales comunes es superior al 50%", 3)
            Else
                'se usan los errores del registro general
                rsErroresTipoCruce = New DataTable
                With rsErroresTipoCruce
                    .Columns.Add("TIPO", Type.GetType("System.Int32"))
                    .Columns.Add("TEXTO", Type.GetType("System.String")).MaxLength = 150
                    .Columns.Add("NIVEL", Type.GetType("System.Int32"))
                End With
                ' The setting holds entries separated by "#", each with three ";"-separated fields
                ' in the order type, text, level, so "1;Error de sintaxis;2#2;Error de programa;4"
                ' yields two rows. The loop ends only once erroresCruce is empty, so it depends on
                ' GetFirstWord removing each extracted token from the string it is given; sCadena
                ' is consumed field by field the same way.
                While erroresCruce <> ""
                    sCadena = modCadenas.GetFirstWord(erroresCruce, "#", True)
                    rsErroresTipoCruce.Rows.Add()
                    Dim Index As Integer = rsErroresTipoCruce.Rows.Count - 1
                    ' The text fields are stored into the Int32 TIPO and NIVEL columns and
                    ' converted by the DataRow; a non-numeric field raises an exception that jumps
                    ' to the Catch below, so the settings after it are not read.
                    rsErroresTipoCruce.Rows(Index)("Tipo") = modCadenas.GetFirstWord(sCadena, ";", True)
                    rsErroresTipoCruce.Rows(Index)("texto") = modCadenas.GetFirstWord(sCadena, ";", True)
                    rsErroresTipoCruce.Rows(Index)("Nivel") = modCadenas.GetFirstWord(sCadena, ";", True)
                End While
            End If

            ' The FXCC list is built here only when it is stored; otherwise rsErroresTipoFXCC is
            ' left untouched and optFXCC_Click generates it on demand.
            If erroresFXCC <> "" Then
                rsErroresTipoFXCC = New DataTable
                With rsErroresTipoFXCC
                    .Columns.Add("TIPO", Type.GetType("System.Int32"))
                    .Columns.Add("TEXTO", Type.GetType("System.String")).MaxLength = 150
                    .Columns.Add("NIVEL", Type.GetType("System.Int32"))
                End With
                While erroresFXCC <> ""
                    sCadena = modCadenas.GetFirstWord(erroresFXCC, "#", True)
                    rsErroresTipoFXCC.Rows.Add()
                    Dim Index As Integer = rsErroresTipoFXCC.Rows.Count - 1
                    rsErroresTipoFXCC.Rows(Index)("Tipo") = modCadenas.GetFirstWord(sCadena, ";", True)
                    rsErroresTipoFXCC.Rows(Index)("texto") = modCadenas.GetFirstWord(sCadena, ";", True)
                    rsErroresTipoFXCC.Rows(Index)("Nivel") = modCadenas.GetFirstWord(sCadena, ";", True)
                End While
            End If
        Catch ex As Exception
            ' A failure is reported through ShowError, and the form still opens with whatever was
            ' set up before the exception.
            ShowError("frmVALCU1_Load", ex, False)
        End Try
    End Sub


    ' Se utiliza tanto en frmVALFXCU1 como en HerramientasAdmin
    Public Sub rellenaListaErrores(ByVal Tipo As Integer, ByVal texto As String, ByVal Nivel As Integer)
        ' Appends one error-type row to rsErroresTipoCruce, creating the table first with the same
        ' three columns as the registry path when it is Nothing. There is no duplicate check, so
        ' two calls with the same Tipo give two rows, and a text longer than 150 characters is
        ' rejected by MaxLength and reported through ShowError.
        Try
            Dim Index As Integer
            If rsErroresTipoCruce Is Nothing Then
                rsErroresTipoCruce = New DataTable
                With rsErroresTipoCruce
                    .Columns.Add("TIPO", Type.GetType("System.Int32"))
                    .Columns.Add("TEXTO", Type.GetType("System.String")).MaxLength = 150
                    .Columns.Add("NIVEL", Type.GetType("System.Int32"))
                End With
            End If
            rsErroresTipoCruce.Rows.Add()
            Index = rsErroresTipoCruce.Rows.Count - 1
            rsErroresTipoCruce.Rows(Index)("Tipo") = Tipo
            rsErroresTipoCruce.Rows(Index)("texto") = texto
            rsErroresTipoCruce.Rows(Index)("Nivel") = Nivel
        Catch ex As Exception
            ShowError("rellenaListaErrores", ex, False)
        End Try

    End Sub

    Private Sub cmdExaminarDirTrabajo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExaminarDirTrabajo.Click
        Try
            Dim directorio As String
            ' An empty string from SeleccionaDirectorio is treated as a cancelled dialog and
            ' leaves the current working directory unchanged.
            directorio = SeleccionaDirectorio(0, False)
            If directorio <> "" Then
                txtDirTrabajo.Text = directorio
            End If
        Catch ex As Exception
            ShowError("cmdExaminarDirTrabajo_Click", ex, False)
        End Try
    End Sub

    Private Sub optCruce_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optCruce.Click
        Try
            ' Column 1 is TEXTO in the tables built in this file, so widening it makes the long
            ' descriptions readable.
            dgErrores.DataSource = rsErroresTipoCruce
            dgErrores.Columns(1).Width = 7000
            dgErrores.Refresh()
        Catch ex As Exception
            ShowError("optCruce_Click", ex, False)
        End Try
    End Sub

    Private Sub optDirectorio_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDirectorio.Click
        ' Choosing a directory source clears any previous path and enables typing and browsing
        ' again.
        txtDirectorio.Text = ""
        txtDirectorio.Enabled = True
        Dim bgColor As Drawing.Color
        bgColor = Drawing.Color.FromArgb(&H80000005)
        cmdExaminar.Enabled = True
    End Sub

    Private Sub optFXCC_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optFXCC.Click
        Try
            'si no nos han pasado una lista de errores externa, la calculamos, ya que solo entonces validamos el fxcc
            If rsErroresTipoFXCC Is Nothing Then
                validacionFXCU1 = New validarFXCU1
                validacionFXCU1.erroreshtml = New gestorErrores
                validacionFXCU1.generaListaErrores()
                rsErroresTipoFXCC = validacionFXCU1.erroreshtml.getErrores
            End If
            dgErrores.DataSource = rsErroresTipoFXCC
            dgErrores.Columns(1).Width = 7000
            dgErrores.Refresh()
        Catch ex As Exception
            ShowError("optFXCC_Click", ex, False)
        End Try
    End Sub
    Private Sub optFXCCEnFIN_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optFXCCEnFIN.Click
        ' The FIN-embedded source takes no path, so the directory box and the browse button are
        ' disabled.
        txtDirectorio.Text = ""
        txtDirectorio.Enabled = False
        Dim bgColor As Drawing.Color
        bgColor = Drawing.Color.FromArgb(&H8000000F)
        cmdExaminar.Enabled = False
    End Sub

    Private Sub OptZIP_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OptZIP.Click
        ' A ZIP source needs a path, so the directory input is reset and enabled as for a plain
        ' directory.
        txtDirectorio.Text = ""
        txtDirectorio.Enabled = True
        Dim bgColor As Drawing.Color
        bgColor = Drawing.Color.FromArgb(&H80000005)
        cmdExaminar.Enabled = True
    End Sub

    Private Sub TabControl2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TabControl2.Click
        Try
            ' Clicking TabControl2 always resets the grid to the crossing list, whichever list was
            ' showing before.
            dgErrores.DataSource = rsErroresTipoCruce
            dgErrores.Columns(1).Width = 7000
            dgErrores.Refresh()
        Catch ex As Exception
            ShowError("SSTab2_Click", ex, False)
        End Try

    End Sub

    Private Sub cmdCancelar_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancelar.Click
        Me.Dispose()
    End Sub

    Private Sub optFXCCOracle_CheckedChanged(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles optFXCCOracle.CheckedChanged
        ' Oracle validation is selected by municipality rather than by files. Checking the option
        ' shows the scope message, disables the path controls and reveals the municipality field;
        ' unchecking hides that field and restores the path controls.
        If optFXCCOracle.Checked Then
            MessageBox.Show(Me, "Esta opción sólo valida los FXCC de Oracle que se encuentran en Catastro Externo", "Validar FXCC", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDirectorio.Text = ""
            txtDirectorio.Enabled = False
            Dim bgColor As Drawing.Color
            bgColor = Drawing.Color.FromArgb(&H8000000F)
            cmdExaminar.Enabled = False

            lblMunOra.Visible = True
            txtMunicipioOra.Visible = True
        Else
            txtMunicipioOra.Visible = False
            lblMunOra.Visible = False
            txtDirectorio.Enabled = True
            cmdExaminar.Enabled = True
            txtDirectorio.BackColor = Drawing.Color.White
        End If

    End Sub

    Public Sub ProcesaLineaComandos(ByVal Municipio As String, Optional ByVal RutaResultados As String = "")

        Try
            ' The results folder is created only when a path is given and does not exist; an empty
            ' RutaResultados skips this and is passed on unchanged.
            If RutaResultados <> "" Then
                If Not System.IO.Directory.Exists(RutaResultados) Then
                    CreaDirectorio(RutaResultados)
                End If
            End If
            ' The municipality comes from the caller, and Date.MinValue is passed for both date
            ' arguments.
            validacionFXCU1.validaFXCU1Oracle(True, False, False, False, False, True, Municipio, Date.MinValue, Date.MinValue, False, RutaResultados, True)
        Catch ex As Exception
            ' Unlike the interactive handlers, this path calls ShowError with its last argument
            ' set to True.
            ShowError("ProcesaLineaComandos", ex, True)
        End Try

    End Sub


    Private Sub optSimulacion_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optSimulacion.CheckedChanged
        Try
            ' The DNI box can be edited only while simulation is selected.
            If optSimulacion.Checked Then
                txtbxDNI.Enabled = True
            Else
                txtbxDNI.Enabled = False
            End If
        Catch ex As Exception
            ShowError("optCruceSimulación_CheckedChanged", ex, False)
        End Try
    End Sub

    Private Sub cmdAyuda_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAyuda.Click
        Try
            ' Opens the validator topic anchor inside the help file configured on the admin form's
            ' HelpProvider1.
            Help.ShowHelp(modValCU1.frmHerramientasAdmin, frmHerramientasAdmin.HelpProvider1.HelpNamespace, "ValidaFXCU1/frmvalcu1.htm#validafxcu1")
        Catch ex As Exception
            ShowError("cmdAyuda_Click", ex, False)
        End Try
    End Sub

End Class
