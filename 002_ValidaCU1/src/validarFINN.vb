' Validates a cadastral FIN load file and reports the result. validaFINN clears the previous run's
' output, writes a Windows-1252 log header and creates a new gestorErrores collector. It then
' picks a reader by mvarTipo: FIN06, FIN98 or SIGECA. If mvarTipo matches none of these, no reader
' runs. Readers add their findings to erroreshtml, which then writes an HTML report under
' rutaTemp\ValidaFIN\, and dameCara turns the error counts into the summary window's text and
' image. leeFicheroFINN reads two-character record codes and dispatches each to a record reader,
' skipping the separator characters whose count determinarSaltosDeLinea finds in a first pass over
' the header.
Imports ValidaCU1.LibCatastro
Imports ValidaCU1.modCadenas
Imports ValidaCU1.modTrazas
Imports ValidaCU1.ModuloComunValidaciones
Imports System.IO
Imports ValidaCU1.modFileSystem

Partial Public Class validarFINN


    Private ValidaXML As Boolean
    Private Const NUM_MAX_ERRORES As Integer = 50
    Public mvarFincas As DataTable
    Public erroreshtml As gestorErrores
    Private mvarMunicipios As DataTable
    Private mvarSuelo As DataTable
    Private mvarUniConstru As DataTable
    Private mvarConstru As DataTable
    Private mvarCargos As DataTable
    Private mvarReparto As DataTable
    Private mvarLocales As DataTable
    Private mvarSubparcela As DataTable
    Public mvarTipo As String
    Private mvarExpedientes As DataTable
    Private mvarBienesInmuebles As DataTable

    ''' <summary>
    ''' Win32 constants with their Windows API values, for the kernel32 declarations below;
    ''' GENERIC_READ's &amp;H80000000 stored in an Integer keeps the bit pattern but reads as
    ''' -2147483648.
    ''' </summary>
    Private Const MOVEFILE_REPLACE_EXISTING As Integer = 1
    Private Const FILE_ATTRIBUTE_TEMPORARY As Integer = 256
    Private Const FILE_BEGIN As Integer = 0
    Private Const FILE_SHARE_READ As Integer = 1
    Private Const FILE_SHARE_WRITE As Integer = 2
    Private Const CREATE_NEW As Integer = 1
    Private Const OPEN_EXISTING As Integer = 3
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OFS_MAXPATHNAME As Integer = 128
    Private Const OF_CREATE As Integer = 4096
    Private Const OF_READ As Integer = 0
    Private Const OF_WRITE As Integer = 1

    Public ejercicioFIN06 As String
    Public numeroFIN06 As String
    Public controlFIN06 As String

    ''' <summary>
    ''' kernel32 entry points; the aliases ending in A are the ANSI variants, so string arguments
    ''' are marshalled as ANSI text.
    ''' </summary>
    Private Declare Function SetVolumeLabel Lib "kernel32" Alias "SetVolumeLabelA" (ByVal lpRootPathName As String, ByVal lpVolumeName As String) As Integer
    Private Declare Function WriteFile Lib "kernel32" Alias "WriteFile" (ByVal hFile As Integer, ByVal lpBuffer As Object, ByVal nNumberOfBytesToWrite As Integer, ByVal lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Object) As Integer
    Private Declare Function ReadFile Lib "kernel32" Alias "ReadFile" (ByVal hFile As Integer, ByVal lpBuffer As Object, ByVal nNumberOfBytesToRead As Integer, ByVal lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Object) As Integer
    Private Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Object, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" Alias "CloseHandle" (ByVal hObject As Integer) As Integer
    Private Declare Function SetFilePointer Lib "kernel32" Alias "SetFilePointer" (ByVal hFile As Integer, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer
    Private Declare Function SetFileAttributes Lib "kernel32" Alias "SetFileAttributesA" (ByVal lpFileName As String, ByVal dwFileAttributes As Integer) As Integer
    Private Declare Function GetFileSize Lib "kernel32" Alias "GetFileSize" (ByVal hFile As Integer, ByVal lpFileSizeHigh As Integer) As Integer
    Private Declare Function GetTempFileName Lib "kernel32" Alias "GetTempFileNameA" (ByVal lpszPath As String, ByVal lpPrefixString As String, ByVal wUnique As Integer, ByVal lpTempFileName As String) As Integer
    Private Declare Function OpenFile Lib "kernel32" Alias "OpenFile" (ByVal lpFileName As String, ByVal lpReOpenBuff As validarFINN.OFSTRUCT, ByVal wStyle As Integer) As Integer



    ''' <summary>
    ''' Construcciones, Unidad_Const and SubParcelas pass the backing DataTables straight through in
    ''' both directions, so callers can read or replace them; Expedientes can only be read.
    ''' </summary>
    Public Property Construcciones() As DataTable
        Get
            Construcciones = mvarConstru
        End Get
        Set(ByVal value As DataTable)
            mvarConstru = value
        End Set
    End Property

    Public Property Unidad_Const() As DataTable
        Get
            Unidad_Const = mvarUniConstru
        End Get
        Set(ByVal value As DataTable)
            mvarUniConstru = value
        End Set
    End Property

    Public ReadOnly Property Expedientes() As DataTable
        Get
            Expedientes = mvarExpedientes
        End Get
    End Property

    Public Property SubParcelas() As DataTable
        Get
            SubParcelas = mvarSubparcela
        End Get
        Set(ByVal value As DataTable)
            mvarSubparcela = value
        End Set
    End Property

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '    Funcion: Tiene 3 partes
    '       1- La primera comprueba que exista el archivo Fin pasado como parámetro.
    '           En caso afirmativo:
    '       2 .Letree el archivo vamos realizando validaciones segun se han
    '           leido los datos
    '       3 .Una vez leidos todos los datos se procede a realizar
    '          validaciones entre campos que se han leido ya
    '
    '    Parámetros:
    '               FullFile -> Path completo del archivo
    '
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Function validaFINN(ByVal FullFile As String,
                               ByVal rutaTemp As String,
                               Optional ByVal conResultado As Boolean = True,
                               Optional ByVal tablas As TipoTablas = TipoTablas.ttTablaProvisional,
                               Optional ByVal operacion As String = "",
                               Optional ByVal rsFXCC As DataTable = Nothing,
                               Optional ByVal Municipio As String = "",
                               Optional ByVal ValidarRestoErrores As Boolean = True,
                               Optional ByVal usuarioExterno As String = "") As Boolean

        Dim swLog As System.IO.StreamWriter
        Dim codigoImagen As String
        Dim mensaje As String
        Dim titulo As String


        ' Any exception disposes the waiting form, closes the log if it was opened and reports
        ' through ShowError with False as its last argument.
        Try
            ' An empty rutaTemp falls back to GetDirTemp, and a trailing backslash is added so the
            ' names concatenated below form paths, e.g. "C:\tmp" becomes "C:\tmp\valFinn.log".
            If rutaTemp = "" Then rutaTemp = GetDirTemp()
            If Not rutaTemp.EndsWith("\") Then rutaTemp = rutaTemp & "\"
            Dim Fichero As String = rutaTemp & "valFinn.log"

            ' Log and result files from an earlier run are deleted first, so the message window
            ' never points at old output.
            If System.IO.File.Exists(Fichero) Then BorraFichero(Fichero)
            Dim FicheroRes As String = rutaTemp & "valFinn.res"

            If System.IO.File.Exists(FicheroRes) Then BorraFichero(FicheroRes)

            Dim lonFichero As Integer

            'comprobar que no se está accediendo a un archivo de red desconectado
            AseguraConexionRed(FullFile)

            ' SIGECA data comes from tables and parameters rather than from FullFile, so only the
            ' other types require the file to exist; exiting here returns False.
            If Not System.IO.File.Exists(FullFile) And mvarTipo <> "SIGECA" Then
                MessageBox.Show("Fichero de carga FIN no encontrado. No se puede continuar")
                Exit Function
            End If

            frmPaciencia.Show()
            frmPaciencia.Text = "Validación de FIN"
            lonFichero = Len(FullFile)
            ' The log is opened for overwrite (append False) with code page 1252; every header
            ' line begins with the character 0.
            swLog = New System.IO.StreamWriter(rutaTemp & "ValFinn.log", False, System.Text.Encoding.GetEncoding(1252))

            swLog.WriteLine("0" & "    **************************************************************")
            swLog.WriteLine("0" & "      DIRECCION GENERAL       " & "VALIDACIÓN DE FIN")
            swLog.WriteLine("0" & "        DEL  CATASTRO                INFORME DE ERRORES")
            swLog.WriteLine("0" & "    **************************************************************")
            swLog.WriteLine("0" & "       Directorio seleccionado: " & FullFile)
            swLog.WriteLine("0" & "       Fecha    : " & Date.Now.ToShortDateString)
            swLog.WriteLine("0" & "       Hora     : " & Date.Now.ToShortTimeString)
            swLog.WriteLine("0" & "    **************************************************************")
            ' A new collector for each run, so the counts dameCara reads cover only this
            ' validation.
            erroreshtml = New gestorErrores
            IniciaLog()

            frmPaciencia.lblArriba.Text = "Validación de FIN"
            frmPaciencia.lblAbajo.Text = "Realizando validaciones sintácticas..."
            ' The readers' Boolean results are ignored: whatever they return, the flow goes on to
            ' build the report and show the result.
            Select Case mvarTipo
                Case "FIN06"
                    If Not leeFicheroFINN06(FullFile, ValidarRestoErrores) Then
                    End If
                Case "FIN98"
                    If Not leeFicheroFINN(FullFile) Then
                    End If
                Case "SIGECA"
                    If Not leeDatosSIGECA(tablas, operacion, rsFXCC, Municipio, usuarioExterno) Then
                    End If
            End Select

            frmPaciencia.lblAbajo.Text = "Realizando validaciones oficiales..."

            ' The report goes into a ValidaFIN subfolder of rutaTemp, and the window's HTML button
            ' is pointed at the collector's main file there.
            erroreshtml.getRutaInforme = rutaTemp & "ValidaFIN\"
            erroreshtml.generarInforme(FullFile, "Validación de FIN", Nothing)
            FrmVentanaMensajes.cmdInformesHTML.Visible = True
            FrmVentanaMensajes.rutaInformeHTML = erroreshtml.getRutaInforme & erroreshtml.getNombreFichPrincipal()

            ' The log is closed before its path is handed to the message window, so the window
            ' opens a complete, unlocked file.
            swLog.Close()
            swLog.Dispose()
            frmPaciencia.Dispose()
            ' The log written above, named as written ("Ver Informe" shows it).
            FrmVentanaMensajes.G_Ficherolog = rutaTemp & "ValFinn.log"
            FrmVentanaMensajes.G_FicheroResumen = rutaTemp & "valfinn.res"
            ' With conResultado False, the window's file paths are still set, but the counts and
            ' image are not filled and the window is not shown.
            If conResultado Then
                FrmVentanaMensajes.cmdVerInforme.Visible = True
                dameCara(titulo, mensaje, codigoImagen)
                FrmVentanaMensajes.LblMensajes.Text = mensaje
                FrmVentanaMensajes.ImagenResultado(codigoImagen)
                FrmVentanaMensajes.Text = titulo
                FrmVentanaMensajes.Show()
            End If
        Catch e As Exception
            frmPaciencia.Dispose()
            If Not swLog Is Nothing Then
                swLog.Close()
                swLog.Dispose()
            End If
            ShowError("validaFINN", e, False)
        End Try

    End Function


    ''' <summary>
    ''' Fills the three ByRef strings from the collector's counts. Any fatal or grave error gives
    ''' "Sad", only minor errors give "Admiracion", and none gives "Happy"; e.g. 0 fatal, 0 grave
    ''' and 3 minor produce "Admiracion". The message lists the three counts on separate lines
    ''' joined with vbCrLf.
    ''' </summary>
    Private Sub dameCara(ByRef Titulo As String, ByRef mensaje As String, ByRef NombreDeLaImagen As String)
        mensaje = "Errores LEVES:  " & CInt(erroreshtml.getNumErrores(General.LEVEL_ERROR.LEVEL_LEVE)) & General.vbCrLf &
                              "Errores GRAVES: " & CInt(erroreshtml.getNumErrores(General.LEVEL_ERROR.LEVEL_GRAVE)) & General.vbCrLf &
                              "Errores FATALES: " & CInt(erroreshtml.getNumErrores(General.LEVEL_ERROR.LEVEL_FATAL))
        Titulo = "Validación de FIN"
        If CInt(erroreshtml.getNumErrores(General.LEVEL_ERROR.LEVEL_FATAL)) > 0 Or CInt(erroreshtml.getNumErrores(General.LEVEL_ERROR.LEVEL_GRAVE)) > 0 Then
            NombreDeLaImagen = "Sad"
        ElseIf CInt(erroreshtml.getNumErrores(General.LEVEL_ERROR.LEVEL_LEVE)) > 0 Then
            NombreDeLaImagen = "Admiracion"
        Else
            NombreDeLaImagen = "Happy"
        End If

    End Sub

    Private Function leeFicheroFINN(ByVal FullFile As String) As Boolean

        ' Any run-time error below jumps to salir2, which logs a minor error about the header
        ' record type, closes the reader and returns False.
        On Error GoTo salir2
        Dim TipoRegistro As String
        Dim esFIN06 As Boolean
        Dim saltosDeLinea As Integer

        ' The format and the separator count are settled before the main reader opens;
        ' determinarSaltosDeLinea uses its own reader, so this pass starts again at the beginning
        ' of the file.
        esFIN06 = determinaTipoFIN(FullFile)
        saltosDeLinea = determinarSaltosDeLinea(FullFile, esFIN06)

        Dim lectFIN As New StreamReader(FullFile, System.Text.Encoding.GetEncoding(1252))


        ' Only non-FIN06 plain-text files are parsed here; a FIN06 text file is refused with a
        ' message and False is returned.
        If Not esFIN06 Then
            Do Until lectFIN.EndOfStream = True

                ' Each record starts with a two-character type code; if it cannot be read, a fatal
                ' error is logged and the read stops with False.
                If Not LeeDato(lectFIN, TipoRegistro, 2) Then
                    erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_FATAL, "Error al leer el fichero. Es posible que haya llegado a final de fichero cuando esperaba algún dato", "Municipio")
                    lectFIN.Close()
                    lectFIN.Dispose()
                    Exit Function
                End If

                frmPaciencia.lblArriba.Text = "Validación de FIN 98"
                frmPaciencia.lblAbajo.Text = "Realizando validaciones sintácticas..."

                ' Lets the waiting form repaint during long files.
                Application.DoEvents()

                'evaluar el tipo de registro para ver las validaciones a continuación

                Select Case TipoRegistro
                    Case "01" 'cambio de 97 a 98
                        ' A header that fails to read aborts the whole file, so validaRestoErrores
                        ' is not run and False is returned.
                        If Not leeCabecera(lectFIN) Then
                            Exit Function
                        End If
                    Case "11", "21", "31" 'Cambio de 97 a 98
                        If Not getDatosFinca(lectFIN) Then

                        End If
                    Case "12", "22", "32"
                        If Not getDatosSuelo(lectFIN) Then

                        End If
                    Case "13", "23", "33"
                        If Not getDatosUnidadConstructiva(lectFIN) Then

                        End If
                    Case "14", "24", "34"
                        If Not getDatosConstruccion(lectFIN) Then

                        End If
                    Case "15", "25", "35"
                        If Not getDatosCargo(lectFIN) Then

                        End If
                    Case "16", "26", "36"
                        If Not getDatosRepartos(lectFIN) Then

                        End If
                    Case "17", "27", "37" 'cambio de 97 a 98
                        If Not getDatosLocales(lectFIN) Then

                        End If
                    Case "90"
                        If Not getDatosCola(lectFIN) Then
                        End If
                    ' An unknown code means the record layout can no longer be followed, so it is
                    ' logged as fatal and reading stops.
                    Case Else
                        'Añadir al informe de errores
                        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_FATAL, "Error de formato en los códigos de registro. Tipo de registro desconocido. Valor: " & TipoRegistro, "Municipio")
                        lectFIN.Close()
                        lectFIN.Dispose()
                        Exit Function
                End Select

                'Si hay dato de separacion se lo comemos
                If saltosDeLinea Then
                    If Not LeeDato(lectFIN, TipoRegistro, saltosDeLinea) Then
                        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_FATAL, "Error al leer el fichero. Es posible que haya llegado a final de fichero cuando esperaba algún dato", "Municipio")
                        lectFIN.Close()
                        lectFIN.Dispose()
                        Exit Function
                    End If
                End If
            Loop
        Else
            MessageBox.Show("El FIN seleccionado es FIN 06 en formato texto plano o no es un formato válido. El programa solo valida FIN 06 en formato XML", "Validacion FINN", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Function
        End If

        frmPaciencia.lblAbajo.Text = "Realizando el resto de validaciones..."

        ' Checks across records run only after every record has been read; their result is ignored
        ' and the function still returns True.
        If Not validaRestoErrores() Then

        End If

        leeFicheroFINN = True
        lectFIN.Close()
        lectFIN.Dispose()
        Exit Function

salir2:
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_LEVE, "El tipo de registro de la cabecera no es válido", "Municipio")
        lectFIN.Close()
        lectFIN.Dispose()
        Exit Function

    End Function


    ''' <summary>
    ''' Skips the two-character code, reads the header with the reader for that format, then looks
    ''' at the characters after it. A digit means the next record code follows at once (0);
    ''' otherwise a digit after one non-digit means 1, else 2. For example "\r\n12…" reads '\r' then
    ''' '\n', both non-digits, giving 2. This relies on the file starting with a header followed by
    ''' a record whose code begins with a digit.
    ''' </summary>
    Private Function determinarSaltosDeLinea(ByVal FullFile As String,
                                               ByVal esFIN06 As Boolean) As Integer
        Dim lectFIN As New StreamReader(FullFile, System.Text.Encoding.GetEncoding(1252))
        Dim dato As String

        LeeDato(lectFIN, dato, 2)

        If esFIN06 Then
            leeCabecera06(lectFIN)
        Else
            leeCabecera(lectFIN)
        End If

        LeeDato(lectFIN, dato, 1)

        If EsNumero(dato, False) Then
            '' Longitudes estrictas
            determinarSaltosDeLinea = 0
        Else
            LeeDato(lectFIN, dato, 1)
            If EsNumero(dato, False) Then
                ' Un salto de linea
                determinarSaltosDeLinea = 1
            Else
                ' Dos saltos de linea
                determinarSaltosDeLinea = 2
            End If
        End If
        ' The reader is closed so leeFicheroFINN can open the file again from the start.
        lectFIN.Close()
        lectFIN.Dispose()
        lectFIN = Nothing
    End Function


End Class
