' Writes the validation summary log and the HTML error lines, opens paired ASC and DXF files,
' checks a set of FXCU1 parcel shapes for overlaps and gaps, and passes ZIP or folder inputs to
' the directory validator. IniciaLog must run first: it creates valcu1.res and copies the level
' and description of entries 0 to 100 from listaErrores into ListaErroresTotales, which GenLog
' then counts into. validaSuperposicion reports every finding through GenLog, which updates both
' counters and forwards lines to erroreshtml. getDatosASC writes straight to erroreshtml, one line
' per ASC field, keyed by the file's full path.
Option Strict Off
Option Explicit On

Imports System.IO
Imports CatObjects

Partial Public Class validarFXCU1

    Private Sub IniciaLog(ByRef RutaArchivo As String, ByRef DirectorioInicio As String, ByRef Fecha As String)

        Dim sw As StreamWriter
        Dim i As Integer
        Dim Cadena As String

        Try

            ' Overwrites valcu1.res rather than appending, using code page 1252; RutaArchivo is
            ' joined directly to the file name, so it must already end with a path separator.
            sw = New StreamWriter(RutaArchivo & "valcu1.res", False, System.Text.Encoding.GetEncoding(1252))

            'Estableciendo los tipos de errores y sus descripciones

            sw.WriteLine("    **************************************************************")
            sw.WriteLine("      DIRECCION GENERAL       VALIDACIÓN DE FXCU-1            ")
            sw.WriteLine("        DEL  CATASTRO            RESUMEN FINAL                ")
            sw.WriteLine("    **************************************************************")
            sw.WriteLine("       Directorio seleccionado: " & DirectorioInicio)
            sw.WriteLine("       Fecha    : " & Fecha)
            sw.WriteLine("    **************************************************************")
            sw.WriteLine("")

            ' The Mid$ statement replaces only as many characters as the inserted text has, so the
            ' row keeps its 79 characters with "Ruta del fichero" starting at column 15 and "Nivel
            ' Error" at column 57.
            Cadena = StrDup(79, " ")
            Mid$(Cadena, 15, 33) = "Ruta del fichero"
            Mid$(Cadena, 57, 70) = "Nivel Error"

            sw.WriteLine(Cadena)
            Cadena = StrDup(79, "_")

            sw.WriteLine(Cadena)
            sw.WriteLine("")
            sw.Close()
            sw.Dispose()

            ' Copies 101 entries (indices 0 to 100), so both arrays need at least that size;
            ' contador is not copied, so the totals' counts are not reset here.
            For i = 0 To 100
                ListaErroresTotales(i).Nivel = listaErrores(i).Nivel
                ListaErroresTotales(i).Descripcion = listaErrores(i).Descripcion
            Next i

        Catch ex As System.Exception
            ShowError("IniciaLog", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Counts the error in both the per-run list and the totals, sends it to the HTML report when a
    ''' path is given, and writes it to sw only until that error type reaches NUM_MAX_ERRORES. With
    ''' a limit of 3, the first and second occurrences are written, the third writes the
    ''' "Interrumpida" notice, and later ones are counted but not written.
    ''' </summary>
    Private Sub GenLog(ByRef sw As StreamWriter, ByRef numERROR As ListaDeErrores, ByRef Cadena As String, Optional ByRef Ruta As String = "")

        Try

            ' Type 0 is never counted here, so its lines are only capped if its counter was
            ' already set elsewhere.
            If numERROR > 0 Then
                listaErrores(numERROR).contador = listaErrores(numERROR).contador + 1
                ListaErroresTotales(numERROR).contador = ListaErroresTotales(numERROR).contador + 1
            End If

            ' Level-0 types stay out of the HTML report even when a path is supplied.
            If Ruta <> "" And listaErrores(numERROR).Nivel <> 0 Then
                erroreshtml.insertaLinea(numERROR, Cadena, Ruta)
            End If

            If listaErrores(numERROR).contador <= NUM_MAX_ERRORES Then
                If listaErrores(numERROR).contador = NUM_MAX_ERRORES Then
                    sw.WriteLine(listaErrores(numERROR).Nivel & "Interrumpida la salida de errores del tipo: " & listaErrores(numERROR).Descripcion)
                Else
                    sw.WriteLine(listaErrores(numERROR).Nivel & Cadena)
                End If
            End If
        Catch ex As System.Exception
            ShowError("GetLog", ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Fills and shows the shared message form with Show, which does not wait, so the return value
    ''' is the form's G_Cancelar at the moment it appears; any runtime error jumps to L3L3 and
    ''' yields False.
    ''' </summary>
    Private Function VentanaMensajes(ByRef mensaje As String, Optional ByRef Imagen As String = "", Optional ByRef Botones As Integer = 0, Optional ByRef Titulo As String = "") As Boolean

        ' Con ventana de mensajes mostramos los mensajes de estado. y ocultamos el form principal para que el usuario no pueda acceder
        On Error GoTo L3L3

        Dim bCancel As Boolean = False

        FrmVentanaMensajes.LblMensajes.Text = mensaje
        FrmVentanaMensajes.ImagenResultado(Imagen)
        ' Titulo is ByRef, so a caller passing an empty variable gets it set to the product name.
        If Titulo = "" Then
            Titulo = Application.ProductName
        End If

        FrmVentanaMensajes.Text = Titulo

        ' The three listed images enable the accept button; any other image name leaves the button
        ' as the form last had it.
        Select Case Imagen
            Case "Happy"
                FrmVentanaMensajes.cmdAceptar.Enabled = True
                bCancel = True
            Case "Admiracion"
                FrmVentanaMensajes.cmdAceptar.Enabled = True
            Case "Sad"
                FrmVentanaMensajes.cmdAceptar.Enabled = True
        End Select

        FrmVentanaMensajes.Show()

        Return FrmVentanaMensajes.G_Cancelar

L3L3:
        Return False

    End Function

    ''' <summary>
    ''' Opens fileEn.dxf and fileEn.asc from Ruta into the caller's ByRef readers; Ruta must end
    ''' with a separator. Returns True only when both open; otherwise it reports through ShowError
    ''' and returns False.
    ''' </summary>
    Private Function AbrirFicheros(ByRef fileEn As String, ByRef srDXF As StreamReader, ByRef srASC As StreamReader, ByRef Ruta As String)

        'Abrimos el fichero ASC y el fichero DXF

        Dim sFichero1 As String, sFichero2 As String

        Try

            AbrirFicheros = False

            sFichero1 = fileEn & ".asc"
            sFichero2 = fileEn & ".dxf"

            srDXF = New StreamReader(Ruta & sFichero2)
            srASC = New StreamReader(Ruta & sFichero1)

            AbrirFicheros = True

        Catch ex As System.Exception

            ShowError("ERROR EN FICHERO", ex, False)
            AbrirFicheros = False

        End Try

    End Function

    ''' <summary>
    ''' Feeds every non-null SHAPE into the Tramifica engine as polylines, splits them into a
    ''' polygon network, and then tests each resulting polygon's centroid: two or more containing
    ''' shapes mean an overlap, none means a gap. Returns True after the last polygon, and the
    ''' Boolean default False when an open segment is found or an exception is caught.
    ''' </summary>
    Private Function validaSuperposicion(ByRef recintoFXCU1 As DataTable, ByRef sw As StreamWriter) As Boolean
        Dim nodes As Integer, Vertices As Integer
        Dim codigoError As Integer
        Dim xmed As Double, ymed As Double
        Dim orgX As Double, orgY As Double
        Dim idDangle As Integer
        Dim indices() As Integer
        Dim coorX() As Double, coorY() As Double
        Dim i As Integer
        Dim shape As Object
        Dim PoliFXCU1 As CatObjects.Polygon, punto As CatObjects.Point
        Dim objTramifica As Tramificador.Tramifica
        Dim regGIS As DataRow

        Try
            GenLog(sw, ListaDeErrores.ER_Informacion, "Comenzamos a validar la superposición de FXCU1...")

            ' The extent centre of the first non-null shape becomes the engine's coordinate
            ' offset; if every row is empty the offset stays 0, 0.
            For Each regGIS In recintoFXCU1.Rows
                shape = regGIS("SHAPE")
                If Not shape Is Nothing Then

                    orgX = shape.Extent.center.X 'obtiene el centro de la capa de coordenadas
                    orgY = shape.Extent.center.Y

                    Exit For
                End If
            Next

            ' Initial buffers hold 11 indices and 101 coordinates per axis; they grow only when
            ' the engine reports trBufferInsuficiente.
            ReDim indices(10)
            ReDim coorX(100), coorY(100)

            objTramifica = New Tramificador.Tramifica
            objTramifica.Precision = 0.001
            objTramifica.PrimeraLineaRigida = 0
            objTramifica.TolLineas = 0.01
            objTramifica.TolPuntos = 0.01
            objTramifica.TolRedondeo = 0
            objTramifica.XOffset = orgX
            objTramifica.YOffset = orgY

            For Each regGIS In recintoFXCU1.Rows
                shape = regGIS("SHAPE")
                If Not shape Is Nothing Then

                    ' PoliCreate2 fills the buffers and counts for this shape, and the first
                    ' element of each buffer is passed by reference to the engine; every shape
                    ' goes to layer 1, the layer built into polygons below.
                    GeomShapeLib.PoliCreate2(regGIS("SHAPE"),
                                             nodes, Vertices, indices, coorX, coorY)
                    objTramifica.AddPoliLinea(1, nodes, Vertices, indices(0), coorX(0), coorY(0))
                End If
            Next

            objTramifica.EjecutaTramificacion()
            objTramifica.ConstruyePoligonos(1)

            ' nodes and Vertices go in as the buffers' upper bounds; on trBufferInsuficiente they
            ' hold the sizes needed, so each too-small array is regrown to one past that size and
            ' the call is repeated once.
            nodes = UBound(indices) 'obtenemos el lim sup de las matríces
            Vertices = UBound(coorX) 'obtenemos el lim sup de las matríces

            codigoError = objTramifica.GetDangle(idDangle, nodes, Vertices, indices(0), coorX(0), coorY(0))
            'gets a list of those lines that are not connected (dangles) in order to check whether the dangle has a legal node at the end.
            If codigoError = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                If nodes > UBound(indices) Then ReDim indices(nodes + 1)
                If Vertices > UBound(coorX) Then
                    ReDim coorX(Vertices + 1)
                    ReDim coorY(Vertices + 1)
                End If
                codigoError = objTramifica.GetDangle(idDangle, nodes, Vertices, indices(0), coorX(0), coorY(0))
            End If

            ' A result of 1 means a dangle came back: its first and last vertices are logged as a
            ' topology error and the overlap check ends here, returning False.
            If codigoError = 1 Then
                GenLog(sw, ListaDeErrores.ER_Topologia, "Valida superposición de FXCU1: Tramo abierto DESDE X=" & coorX(0) & " Y=" & coorY(0) & " HASTA X=" & coorX(Vertices - 1) & " Y=" & coorY(Vertices - 1))
                'salimos si hay un error de topología
                Exit Function
            End If

            ' Primes the loop, which runs for as long as GetPoligono returns 1; any other code
            ' ends it.
            codigoError = 1
            punto = New CatObjects.Point()

            Do While codigoError = 1

                codigoError = objTramifica.GetPoligono(nodes, Vertices, indices(0), coorX(0), coorY(0))
                If codigoError = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If nodes > UBound(indices) Then ReDim indices(nodes + 1)
                    If Vertices > UBound(coorX) Then
                        ReDim coorX(Vertices + 1)
                        ReDim coorY(Vertices + 1)
                    End If
                    codigoError = objTramifica.GetPoligono(nodes, Vertices, indices(0), coorX(0), coorY(0))
                End If

                If codigoError = 1 Then
                    ' The centroid, computed with a 0.01 tolerance, stands for the whole polygon:
                    ' each source shape containing it adds one to i1 and has its trimmed Ruta
                    ' collected.
                    GeomShapeLib.CentroideRapidoXY(nodes, Vertices, indices, coorX, coorY, xmed, ymed, 0.01)

                    punto.X = xmed
                    punto.Y = ymed

                    Dim fichsSup As New CatObjects.Strings
                    Dim i1 As Integer = 0

                    For Each regGIS In recintoFXCU1.Rows
                        shape = regGIS("SHAPE")
                        If Not shape Is Nothing Then

                            If shape.IsPointIn(punto) Then
                                i1 += 1
                                If Not fichsSup.Add(Trim(CStr(regGIS("Ruta")))) Then

                                End If
                            End If
                        End If

                    Next

                    ' Example: a centroid inside the shapes of files A and B gives i1 = 2 and
                    ' texto "A, B" once the trailing ", " is cut. One overlap line is logged per
                    ' file with that file's path minus extension, so each file gets its own HTML
                    ' entry. Exactly one containing shape is the normal case and logs nothing.
                    If i1 >= 2 Then

                        Dim texto As String = ""
                        For i = 0 To fichsSup.Count - 1
                            texto &= fichsSup(i) & ", "
                        Next

                        texto = Left(texto, Len(texto) - 2)

                        For i = 0 To fichsSup.Count - 1
                            GenLog(sw, ListaDeErrores.ER_Superposicion, "Se superponen en el punto (" & punto.X & "," & punto.Y & ") los ficheros: " & texto, NoExten(fichsSup(i)))
                        Next

                    ElseIf i1 = 0 Then

                        GenLog(sw, ListaDeErrores.ER_LEVE, "Queda un hueco sin parcelas en el punto (" & punto.X & "," & punto.Y & "). Es posible que falte un FXCU1.")

                    End If

                End If

            Loop

            Return True
        Catch ex As System.Exception
            ' Exceptions are logged as program errors instead of being rethrown, and the function
            ' then returns False.
            GenLog(sw, ListaDeErrores.ER_DePrograma, "Error de programa: Módulo validaSuperposicion. " & vbCrLf & ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Unzips FullFile into the temp folder under ValidacionesFXCU1\ plus the ZIP name without
    ''' extension, so lote.zip extracts to ValidacionesFXCU1\lote, and validates that folder with
    ''' the caller's options. Nothing is extracted or validated when CreaDirectorio returns False.
    ''' </summary>
    Friend Sub validaFXCU1ZIP(ByRef FullFile As String, ByRef EstrucDir As Boolean, ByRef ComprobarTopologia As Boolean, ByRef soloEsenciales As Boolean, ByRef noValidarDXF As Boolean, ByRef SoloPlantaGeneral As Boolean, ByRef generarKML As Boolean, ByRef restoDatos As CatObjects.Strings, ByRef procesarMasivo As Boolean)
        Dim dirFitxer As String
        Try

            dirFitxer = modFileSystem.GetDirTemp

            dirFitxer &= "ValidacionesFXCU1\"
            dirFitxer &= modFileSystem.NoExten(FileName(FullFile))


            If CreaDirectorio(dirFitxer) Then
                'Aqui tenemos que descomprimir el fichero ZIP.
                Dim GestorZIP As New ZipUtilsNET(FullFile)
                GestorZIP.UnzipToDirectory(dirFitxer)


                ValidaDirectorioFXCU1(dirFitxer, EstrucDir, ComprobarTopologia, soloEsenciales, noValidarDXF, SoloPlantaGeneral, generarKML, False, restoDatos, procesarMasivo, True, "", Nothing, Date.MinValue, Date.MinValue, False)

            End If


        Catch ex As System.Exception

            ShowError("validaFXCU1ZIP", ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Validates an already extracted folder for import with the first two flags of
    ''' ValidaDirectorioFXCU1 set to True, then hides the message form.
    ''' </summary>
    Friend Function validaFXCU1paraImportacion(ByRef Ruta As String, ByRef SoloPlantaGeneral As Boolean, ByRef validacionesNoEsenciales As Boolean, ByRef validacionesDXF As Boolean, ByRef generarKML As Boolean, ByRef dirRechazados As String, ByRef procesarMasivo As Boolean)
        Try

            ' Ensures the folder ends in a backslash; Ruta is ByRef, so the caller's variable
            ' changes too.
            If Right(Ruta, 1) <> "\" Then Ruta = Ruta & "\"

            Call ValidaDirectorioFXCU1(Ruta, True, True, SoloPlantaGeneral, validacionesNoEsenciales, validacionesDXF, generarKML, False, Nothing, procesarMasivo, True, dirRechazados, Nothing, Date.MinValue, Date.MinValue, False)

            FrmVentanaMensajes.Visible = False

        Catch ex As System.Exception
            ShowError("validaFXCU1paraImportacion", ex, False)
        End Try


    End Function

    ''' <summary>
    ''' Reports the FOTO flag and a fixed sequence of ASC fields to the HTML report as level-zero
    ''' lines, each keyed by folder plus file name. rutaCompleta has no extension; ".ASC" is
    ''' appended to open the file.
    ''' </summary>
    Private Sub getDatosASC(ByRef rutaCompleta As String)

        Dim i As Integer
        Dim Cad As String

        Dim dirCOMPLETO As String

        dirCOMPLETO = dirName(rutaCompleta) & "\"
        ' FOTO is only decided when AseguraConexionRed confirms the folder can be reached.
        If AseguraConexionRed(dirCOMPLETO) Then
            ' FOTO is TRUE when the file's folder holds at least one .JPG.
            If Directory.Exists(dirCOMPLETO) AndAlso Directory.GetFiles(dirCOMPLETO, "*.JPG").Length > 0 Then
                Cad = "TRUE"
            Else
                Cad = "FALSE"
            End If
        End If

        dirCOMPLETO &= FileName(rutaCompleta)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "FOTO:" & Cad, dirCOMPLETO)

        i = 0

        ' The reader is opened before Try, so a missing ASC file raises to the caller, and the
        ' Finally runs only once the reader exists.
        Dim swASC As New StreamReader(rutaCompleta & ".ASC")
        Try

        Dim cadN As String

        ' Reads are strictly positional: each COMPRUEBAasc or LeeAsc call takes the next field,
        ' with i passed along to every call, so adding or removing a call shifts every label after
        ' it.
        COMPRUEBAasc(swASC, i, Cad, 3)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "CODGERENCIA:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 1)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "NOMGERENCIA:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 3)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "CODMUNICIPIO:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 1)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "NOMMUNICIPIO:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 3)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "CODVIA:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 1)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "SIGLAS:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 1)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "NOMVIA:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 3)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "NUMPOLICIA:" & Cad, dirCOMPLETO)

        ' This field is read but not reported.
        libFXCU1.LeeAsc(swASC, i, Cad)

        COMPRUEBAasc(swASC, i, Cad, 1)

        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "REFPARCELA:" & Cad, dirCOMPLETO)
        ' REFCATASTRAL is REFPARCELA followed directly by REFPLANO, with no separator.
        cadN = Cad

        COMPRUEBAasc(swASC, i, Cad, 1)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "REFPLANO:" & Cad, dirCOMPLETO)
        cadN &= Cad
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "REFCATASTRAL:" & cadN, dirCOMPLETO)

        ' These nine reads only move past fields that are not reported.
        COMPRUEBAasc(swASC, i, Cad, 1)
        COMPRUEBAasc(swASC, i, Cad, 1)
        COMPRUEBAasc(swASC, i, Cad, 1)
        COMPRUEBAasc(swASC, i, Cad, 1)

        COMPRUEBAasc(swASC, i, Cad, 3)
        COMPRUEBAasc(swASC, i, Cad, 1)

        COMPRUEBAasc(swASC, i, Cad, 1)

        COMPRUEBAasc(swASC, i, Cad, 3)
        COMPRUEBAasc(swASC, i, Cad, 1)

        ' ESCALA and FECHA are read with LeeAsc rather than COMPRUEBAasc.
        libFXCU1.LeeAsc(swASC, i, Cad)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "ESCALA:" & Cad, dirCOMPLETO)

        libFXCU1.LeeAsc(swASC, i, Cad)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "FECHA:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 3)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "SUPPARCELA:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 3)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "SUPSRASANTE:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 3)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "SUPBRASANTE:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 3)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "SUPTOTAL:" & Cad, dirCOMPLETO)

        COMPRUEBAasc(swASC, i, Cad, 3)
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_CERO, "PLANTAS:" & Cad, dirCOMPLETO)

        Finally
            swASC.Close()
            swASC.Dispose()
        End Try

    End Sub

End Class
