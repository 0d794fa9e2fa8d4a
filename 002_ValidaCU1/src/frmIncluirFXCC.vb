' Builds a "FIN06" XML from a user-chosen FIN file by attaching the FXCC data found under a chosen
' folder, then reports the outcome. cmdValidar drives the run: iniciarProceso loads and
' schema-validates the FIN, collects every ASC path through the recursive BUSCARfxcU1, and hands
' each path to EscribeCu1FIN. EscribeCu1FIN matches the ASC's reference and expediente against the
' FIN units and calls creaNodo, which reads files through ReadData, to append fxcc, limg and img
' nodes. A single gestorErrores instance is passed through every step, collecting log lines;
' afterwards it produces the report and feeds the counts to dameCara.
Imports CatObjects
Imports System.Xml
Imports System.Xml.Schema
Imports System.IO


Public Class frmIncluirFXCC

    Private Sub cmdCancelar_Click(sender As Object, e As EventArgs) Handles cmdCancelar.Click
        Me.Close()
    End Sub

    Private Sub cmdExaminarFINN_Click(sender As Object, e As EventArgs) Handles cmdExaminarFINN.Click

        ' If the dialog is cancelled, FileName stays empty on this new dialog, so the text box
        ' keeps whatever path it already had.
        Dim dlg As New OpenFileDialog
        Dim rutaFIN As String = ""
        Try

            With dlg
                .Title = "Seleccione un fichero FIN"
                .Filter = "Todos los ficheros|*.*"
                .CheckFileExists = True
                .Multiselect = False
                .ShowDialog()
                rutaFIN = .FileName
            End With
            If rutaFIN <> "" Then txtFicheroFINN.Text = rutaFIN
        Catch ex As Exception
            ShowError("cmdExaminarFINN_Click", ex, False)
        End Try
    End Sub

    Private Sub CmdExaminarFXCC_Click(sender As Object, e As EventArgs) Handles CmdExaminarFXCC.Click

        Try

            ' An empty result leaves the previous folder in the text box.
            Dim Directorio As String = SeleccionaDirectorio(0, False)
            If Directorio <> "" Then
                txtDirFXCC.Text = Directorio
            End If

        Catch ex As Exception
            ShowError("cmdexaminarFXCC_Click", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the whole generation: logs are collected while processing, the report is written from
    ''' them, and only then is the summary window filled and shown.
    ''' </summary>
    Private Sub cmdValidar_Click(sender As Object, e As EventArgs) Handles cmdValidar.Click


        Try
            Dim erroreshtml As gestorErrores = New gestorErrores()
            erroreshtml.setGestorAsASimple()
            ' The lines below carry their level as their code, so each level is registered as itself.
            For nivel As Integer = 1 To 4 : erroreshtml.setElemListaErrores(nivel, "", nivel) : Next
            ' Labels on the progress form are set before the work starts, so it shows the current
            ' step while iniciarProceso runs.
            frmPaciencia.lblArriba.Text = "Crear FIN06"
            frmPaciencia.lblAbajo.Text = "Realizando validaciones sintácticas..."

            ' The working folder comes from frmVALCU1; both resultadoFIN06.xml and the report are
            ' written under it.
            Dim directorioDeTrabajo As String = frmVALCU1.txtDirTrabajo.Text
            ' iniciarProceso records its own failures in erroreshtml instead of throwing, so the
            ' report below is still generated when processing fails.
            iniciarProceso(erroreshtml, directorioDeTrabajo)

            ' The report path must be assigned before generarInforme is called, under a GenerarFIN
            ' subfolder of the working folder.
            erroreshtml.getRutaInforme = directorioDeTrabajo & "\GenerarFIN"
            erroreshtml.generarInforme(directorioDeTrabajo, "Generacion de FIN", Nothing)


            Dim titulo, cuerpo, Cara As String
            ' dameCara fills cuerpo and Cara from the counts now held in erroreshtml; the window
            ' title is set separately on the next lines.
            Call dameCara(titulo, cuerpo, Cara, erroreshtml)
            FrmVentanaMensajes.LblMensajes.Text = cuerpo
            FrmVentanaMensajes.ImagenResultado(Cara)
            FrmVentanaMensajes.Text = "Resultado de la generacion del FIN 06"

            Me.Cursor = Cursors.Default
            Me.Enabled = True
            ' The progress form is disposed and this one closed before the result window is shown.
            ' FrmVentanaMensajes is a separate form, so Show still works.
            frmPaciencia.Dispose()
            Me.Close()

            FrmVentanaMensajes.Show()

        Catch ex As Exception
            ' On an unexpected error the form is re-enabled and the progress form released before
            ' the error is shown; no result window appears.
            Me.Enabled = True
            If Not frmPaciencia Is Nothing Then frmPaciencia.Dispose()
            ShowError("cmdValidar", ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Builds the summary text from the LEVE, GRAVE and FATAL counts and picks the result image by
    ''' worst level. For example, 0 fatal, 0 grave and 3 leve gives "Admiracion"; any fatal or grave
    ''' gives "Sad"; all zero gives "Happy".
    ''' </summary>
    Private Sub dameCara(ByRef Titulo As String, ByRef mensaje As String, ByRef NombreDeLaImagen As String, ByRef erroreshtml As gestorErrores)
        mensaje = "Errores LEVES:  " & erroreshtml.getNumErrores(LEVEL_ERROR.LEVEL_LEVE) & vbCrLf &
                    "Errores GRAVES: " & erroreshtml.getNumErrores(LEVEL_ERROR.LEVEL_GRAVE) & vbCrLf &
                     "Errores FATALES: " & erroreshtml.getNumErrores(LEVEL_ERROR.LEVEL_FATAL)
        Titulo = "Validación de FIN"
        If erroreshtml.getNumErrores(LEVEL_ERROR.LEVEL_FATAL) > 0 Or erroreshtml.getNumErrores(LEVEL_ERROR.LEVEL_GRAVE) > 0 Then
            NombreDeLaImagen = "Sad"
        Else
            If erroreshtml.getNumErrores(LEVEL_ERROR.LEVEL_LEVE) > 0 Then
                NombreDeLaImagen = "Admiracion"
            Else
                NombreDeLaImagen = "Happy"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates the FIN, collects the ASC files, merges each into the document and saves it. Any
    ''' exception, including a schema error raised by the validation handler, is logged as GRAVE and
    ''' skips the save.
    ''' </summary>
    Private Sub iniciarProceso(ByVal erroreshtml As gestorErrores, ByVal rutaDestino As String)

        Try

            'validacion sintactica
            If txtFicheroFINN.Text = "" Then
                ' Without a FIN file nothing is loaded or saved; the GRAVE entry is the only
                ' result.
                Call erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE, "No se ha indicado un fichero FIN", "Errores")
                Exit Sub
            End If

            Dim xmlDoc As New XmlDocument
            ' With no resolver, external resources referenced by the FIN are not fetched while it
            ' is loaded.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(txtFicheroFINN.Text)

            'Schema especiales
            Dim settings As New XmlSchemaSet
            ' The schema is loaded from the relative name finentrada.xsd and registered for the
            ' catastro namespace that the created nodes also use.
            settings.Add("http://www.catastro.meh.es/", "finentrada.xsd")
            xmlDoc.Schemas = settings
            Dim eventHandler As ValidationEventHandler = New ValidationEventHandler(AddressOf ValidationEventHandler)
            ' The handler throws on the first error-level event, so an invalid FIN stops here and
            ' reaches the Catch below.
            xmlDoc.Validate(eventHandler)

            'Inicio de fin06
            Dim nodo As XmlNode = xmlDoc.DocumentElement.ChildNodes(1)


            'Reccorremos el directorio para buscar ascs
            Dim listaRutas As New CatObjects.Strings
            ' A failed search is logged, but the loop below still processes whatever paths were
            ' added before the failure.
            If Not BUSCARfxcU1(txtDirFXCC.Text, listaRutas) Then _
            Call erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE, "La función de búsqueda de FXCC 'BUSCARfxcU1' ha retornado errores", "Errores")


            For Each ruta As String In listaRutas
                ' The return value is not used; EscribeCu1FIN logs its own problems, so one bad
                ' ASC does not stop the others.
                If EscribeCu1FIN(ruta, nodo, xmlDoc, erroreshtml) = False Then
                End If
            Next

            ' The merged document is written only after every ASC has been handled.
            xmlDoc.Save(rutaDestino & "\resultadoFIN06.xml")

        Catch ex As Exception
            Call erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE, "Error fatal en la funcion 'iniciarProceso'. Descripcion: " & ex.Message, "Errores")

        End Try


    End Sub

    ''' <summary>
    ''' Error-level events become an XmlException; warnings are ignored. The exception thrown inside
    ''' the Try is caught by its own Catch and rethrown, so the message that escapes has no line
    ''' break after the prefix.
    ''' </summary>
    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)
        Try
            Select Case e.Severity
                Case XmlSeverityType.Error
                    Throw New XmlException("Document Parse Error:" & vbCrLf & e.Message)
                Case XmlSeverityType.Warning
            End Select
        Catch ex As Exception
            Throw New XmlException("Document Parse Error:" & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Recursively adds to listaRutas every file ending in ASC under DirectorioInicio, skipping
    ''' folders named HISTORIA. Returns False on any exception or failed sub-search, leaving
    ''' already-found paths in the list.
    ''' </summary>
    Private Function BUSCARfxcU1(ByRef DirectorioInicio As String, ByRef listaRutas As CatObjects.Strings) As Boolean
        ' Buscamos a partir del fichero especificado por parámetro los .FICHERO clave y sus componentes
        ' Retorna FALSE si ha habido errores

        Dim Fichero As String
        Dim Directorios() As String
        Dim Directorio As String
        Dim Apunta As Long
        Dim Bloques As Long

        Try

            ' Because the parameter is ByRef, the trailing backslash also reaches the caller's
            ' argument; when the argument is a property such as txtDirFXCC.Text, VB writes it
            ' back.
            If modCadenas.Right(DirectorioInicio, 1) <> "\" Then
                DirectorioInicio = DirectorioInicio & "\"
            End If

            ' Subfolders named HISTORIA are skipped before recursing, so this check returns False
            ' only when the starting folder itself has that name.
            Dim cCarpeta As String = UCase(FileName(modCadenas.Left(DirectorioInicio, Len(DirectorioInicio) - 1)))
            If cCarpeta = "HISTORIA" Then
                Return False
            End If

            ' First pass: files only. The ReadOnly flag makes Dir return read-only files as well
            ' as normal ones.
            Fichero = Dir(DirectorioInicio & "*.*", FileAttribute.ReadOnly)
            While Len(Fichero) <> 0

                ' The check uses the last three characters, case-insensitively, so "PARC01.asc"
                ' gives "ASC" and is kept.
                Dim extension = UCase(modCadenas.Right(Fichero, 3))
                If extension = "ASC" Then
                    If Not (GetAttr(DirectorioInicio & Fichero) And FileAttribute.Directory) Then
                        listaRutas.Add(DirectorioInicio & Fichero)
                    End If

                End If
                Fichero = Dir()
            End While

            'Segunda pasada para buscar subdirectorios
            Directorio = Dir(DirectorioInicio, FileAttribute.Directory)
            Apunta = 1
            Bloques = 20
            ' Slots start at index 1. When Apunta reaches 20 after the 19th folder is stored, the
            ' array grows to 40, so the next write always has room.
            ReDim Directorios(Bloques)
            While Len(Directorio) > 0
                If Directorio <> "." And Directorio <> ".." Then
                    If (GetAttr(DirectorioInicio & Directorio) And Microsoft.VisualBasic.FileAttribute.Directory) <> 0 Then
                        Directorios(Apunta) = Directorio
                        Apunta = Apunta + 1


                        '-- Ajustamos el tamaño del array
                        If Apunta >= Bloques Then
                            Bloques = Bloques + 20
                            ReDim Preserve Directorios(Bloques)
                        End If
                    End If
                End If
                Directorio = Dir()
            End While
            ' Apunta always points one past the last stored folder, so subtracting one gives the
            ' number of folders found.
            Apunta = Apunta - 1

            Dim contador As Integer
            For contador = 1 To Apunta
                If UCase(Directorios(contador)) <> "HISTORIA" Then
                    ' The first failing subfolder stops the search and its False propagates up to
                    ' the caller.
                    If Not BUSCARfxcU1(DirectorioInicio & Directorios(contador), listaRutas) Then Return False
                End If

            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the reference and expediente from one ASC and, when a FIN unit in Nodo has the same
    ''' expediente and parcel reference, adds its fxcc, limg and image nodes. Returns True once the
    ''' units have been scanned; returns False, with a log entry, when the ASC has no expediente or
    ''' an exception occurs.
    ''' </summary>
    Private Function EscribeCu1FIN(ByRef FicheroCU1 As String,
                                   ByRef Nodo As XmlNode,
                                   ByVal xmlDoc As XmlDocument,
                                   ByVal erroreshtml As gestorErrores) As Boolean

        Try
            Dim validarFINN As New validarFINN

            Dim escrito As Boolean = False
            Dim ReferenciaFXCC As String
            Dim referenciaFIN As String

            Dim unidadAleatoria As String
            Dim fichero As String
            Dim sr As StreamReader
            'Obtenemos la referencia del fichero
            sr = New StreamReader(FicheroCU1)
            ' The first nine lines are skipped; the inline comments name some of them.
            fichero = sr.ReadLine
            fichero = sr.ReadLine 'enc
            fichero = sr.ReadLine 'escd
            fichero = sr.ReadLine 'edi
            fichero = sr.ReadLine 'direc
            fichero = sr.ReadLine
            fichero = sr.ReadLine
            fichero = sr.ReadLine
            fichero = sr.ReadLine
            referenciaFIN = sr.ReadLine
            fichero = sr.ReadLine
            referenciaFIN = referenciaFIN & fichero

            Dim expedienteDeUnArc As String = ""
            ' After each line that is exactly "EXPEDIENTE", the next line is skipped and the one
            ' after it is taken. A later marker overwrites an earlier one.
            While sr.EndOfStream = False
                fichero = sr.ReadLine
                If fichero = "EXPEDIENTE" And sr.EndOfStream = False Then
                    fichero = sr.ReadLine
                    If sr.EndOfStream = False Then
                        expedienteDeUnArc = sr.ReadLine
                    End If

                End If
            End While
            sr.Close()
            sr.Dispose()

            ' Without an expediente nothing can be matched, so the file is logged as LEVE and left
            ' out; the function returns False.
            If expedienteDeUnArc = "" Then
                erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_LEVE,
                                         "El ASC del FXCC de referencia " & referenciaFIN & " no trae expediente. No se trata",
                                         "Errores")
                Exit Function
            End If


            'buscamos en el nodo que nos pasan la referenciaFXCCC y la expedienteDeUnArc
            For Each nod As XmlNode In Nodo.ChildNodes
                If nod.Name = "uden" Then
                    If nod.ChildNodes(0).Name = "exp" Then
                        Dim expUden As String
                        ' The unit's expediente is read from its first child, and the comparison
                        ' ignores case.
                        expUden = validarFINN.getDato("rexpec", nod.ChildNodes(0), "", "")
                        If UCase(expUden) = UCase(expedienteDeUnArc) Then
                            'Encontrado el expediente. Ahora buscamos la unidad
                            If nod.ChildNodes(1).Name = "lelem" Then
                                For Each unidad As XmlNode In nod.ChildNodes(1).ChildNodes
                                    ' Each element type sets the letter that suffixes the names
                                    ' searched inside it: elemv → V, so FINCACEV, FXCCV and LIMGV.
                                    Select Case LCase(unidad.Name)
                                        Case "elemv"
                                            unidadAleatoria = "V"
                                        Case "elemf"
                                            unidadAleatoria = "F"
                                        Case "elemr"
                                            unidadAleatoria = "R"
                                    End Select
                                    ' Rutinas específicas por tipo de unidad aleatoria
                                    Dim hayCoincidencia As Boolean = False
                                    Dim hayNodoFXCC As Boolean = False
                                    Dim hayNodoLIMG As Boolean = False


                                    For Each nodoInterno As XmlNode In unidad.ChildNodes

                                        ' Only the FINCACE child of this unit type carries the
                                        ' parcel halves.
                                        If UCase(nodoInterno.Name) = "FINCACE" & unidadAleatoria Then

                                            Dim NParcela1 As String = validarFINN.getDato("pc1", nodoInterno, "", "")
                                            Dim NParcela2 As String = validarFINN.getDato("pc2", nodoInterno, "", "")

                                            ' Exit For leaves only the loop over nodoInterno, so
                                            ' the rest of this unit's children, including any FXCC
                                            ' or LIMG flags, are not examined.
                                            If NParcela1 = "" Or NParcela2 = "" Then
                                                'No pueden tener nada sólo los viales. Por lo tanto, salimos.
                                                Exit For
                                            End If
                                            ReferenciaFXCC = NParcela1 & NParcela2
                                            If UCase(ReferenciaFXCC) = UCase(referenciaFIN) Then
                                                erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION,
                                                                         "Encontrada asociación entre el FXCC y el FIN",
                                                                         expUden & " - " & ReferenciaFXCC)
                                                hayCoincidencia = True
                                            End If


                                        End If
                                        'buscamos el fxcc y/o limg

                                        If UCase(nodoInterno.Name) = "FXCC" & unidadAleatoria Then

                                            hayNodoFXCC = True
                                        End If
                                        If UCase(nodoInterno.Name) = "LIMG" & unidadAleatoria Then

                                            hayNodoLIMG = True
                                        End If
                                    Next
                                    ' Files are added only to a unit whose parcel reference
                                    ' matched this ASC.
                                    If hayCoincidencia Then
                                        If hayNodoFXCC = False Then
                                            'Sacamos el fxcc (asc y dxf)
                                            fichero = Dir(dirName(FicheroCU1) & "\", FileAttribute.Normal)
                                            While fichero <> ""
                                                Dim tipoUnidad As String = UCase(modCadenas.Right(fichero, 3))
                                                If tipoUnidad = "DXF" Then
                                                    If UCase(NoExten(fichero)) = UCase(NoExten(FileName(FicheroCU1))) Then
                                                        Dim FicheroDxf = dirName(FicheroCU1) & "\" & fichero
                                                        If creaNodo("dxf", FicheroDxf, unidad, xmlDoc) Then
                                                            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "Insertados ficheros ASC y DXF",
                                                                                     expUden & " - " & ReferenciaFXCC)
                                                        Else
                                                            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE,
                                                                                     "No se ha podido crear el nodo ASC y DXF ",
                                                                                     expUden & " - " & ReferenciaFXCC)
                                                        End If

                                                    End If
                                                End If

                                                fichero = Dir()
                                            End While

                                        End If

                                        'Comprobamos la existencia del dxf para incluir informacion grafica
                                        ' parra ello buscamos cualquier fichero que sea diferente de un dxf.
                                        Dim existeDXF As Boolean = False
                                        ' existeDXF becomes True as soon as the folder holds any
                                        ' file whose last three characters are neither DXF nor
                                        ' ASC; those files go into limg.
                                        fichero = Dir(dirName(FicheroCU1) & "\", FileAttribute.Normal)
                                        While fichero <> "" And Not existeDXF

                                            Dim tipoUnidad As String = UCase(modCadenas.Right(fichero, 3))

                                            If tipoUnidad <> "DXF" And tipoUnidad <> "ASC" Then
                                                existeDXF = True
                                            End If

                                            fichero = Dir()
                                        End While
                                        If existeDXF Then
                                            If Not hayNodoLIMG Then
                                                ' The limg container is created first, because the
                                                ' loop below looks it up through unidad("limg") and
                                                ' appends to it.
                                                If creaNodo("limg", "", unidad, xmlDoc) Then
                                                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "Insertada lista de imágenes 'LIMG'",
                                                                         expUden & " - " & ReferenciaFXCC)
                                                Else
                                                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE, "No se ha podido crear el nodo LIMG",
                                                                         expUden & " - " & ReferenciaFXCC)
                                                End If
                                            End If
                                            fichero = Dir(dirName(FicheroCU1) & "\", FileAttribute.Normal)
                                            Dim yaesta As Boolean
                                            While fichero <> ""

                                                Dim tipoUnidad As String = UCase(modCadenas.Right(fichero, 3))

                                                If tipoUnidad <> "DXF" And tipoUnidad <> "ASC" Then
                                                    Dim FicheroImg = dirName(FicheroCU1) & "\" & fichero
                                                    Dim imagen As XmlNode = unidad("limg")

                                                    For Each x As XmlNode In imagen.ChildNodes
                                                        ' A file whose name already appears in a nom child
                                                        ' of limg is not added again.
                                                        If x("nom").InnerText = fichero Then yaesta = True
                                                    Next
                                                    If Not yaesta Then
                                                        ' The uppercase extension can never equal "dxf" or
                                                        ' "limg", so creaNodo always takes its image branch
                                                        ' here.
                                                        If creaNodo(UCase(modCadenas.Right(fichero, 3)), FicheroImg, imagen, xmlDoc) Then
                                                            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "Insertado fichero " & FileName(FicheroImg),
                                                                                 expUden & " - " & ReferenciaFXCC)
                                                        Else
                                                            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE, "No se ha podido crear el nodo " & UCase(modCadenas.Right(fichero, 3)),
                                                                                 expUden & " - " & ReferenciaFXCC)
                                                        End If
                                                    End If


                                                End If
                                                fichero = Dir()

                                            End While
                                        End If
                                    End If

                                Next

                            End If
                        End If

                    End If
                End If
            Next


            escrito = True
            ' True means the units were scanned, even if none matched.
            Return True

        Catch ex As Exception
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE, "Error FATAL en la función 'EscribeCu1FIN'. Descipcion: " & ex.Message, "Errores")
        End Try


    End Function

    ''' <summary>
    ''' Appends to Nodo one of three shapes, chosen by nodoACrear: "dxf" gives fxcc with asc and dxf
    ''' text in CDATA, "limg" gives an empty list, and anything else gives an img entry for Fichero.
    ''' Returns True when the node was appended.
    ''' </summary>
    Private Function creaNodo(ByRef nodoACrear As String, Fichero As String, ByRef Nodo As XmlNode, ByRef xmlDoc As XmlDocument) As Boolean

        ' Any runtime error jumps to ErrFunc and the function returns its default False, which the
        ' callers log as GRAVE.
        On Error GoTo ErrFunc

        Dim tipoFichero As String = LCase(GetExtension(Fichero))
        Select Case nodoACrear
            Case "dxf"
                Dim Elementfxcc As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "fxcc", "http://www.catastro.meh.es/")
                Dim ElementDxf As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "asc", "http://www.catastro.meh.es/")
                ' The ASC is found by replacing the DXF's extension with ".asc", so both files
                ' must share a base name and folder.
                Dim ElementDatoAsc As XmlNode = xmlDoc.CreateCDataSection(ReadData(NoExten(Fichero) & ".asc", "texto"))
                ElementDxf.AppendChild(ElementDatoAsc)
                Elementfxcc.AppendChild(ElementDxf)
                ElementDxf = xmlDoc.CreateNode(XmlNodeType.Element, "dxf", "http://www.catastro.meh.es/")
                ElementDatoAsc = xmlDoc.CreateCDataSection(ReadData(Fichero, "texto"))
                ElementDxf.AppendChild(ElementDatoAsc)
                Elementfxcc.AppendChild(ElementDxf)
                Nodo.AppendChild(Elementfxcc)

            Case "limg"
                Dim Elementfxcc As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "limg", "http://www.catastro.meh.es/")
                Nodo.AppendChild(Elementfxcc)
            Case Else

                ' The root is looked up by the name finentrada; a differently named root makes
                ' root Nothing, and the error path returns False.
                Dim root As XmlElement = xmlDoc("finentrada")
                Dim atributoEncontrado As Boolean = False

                Dim i As Long
                For i = 0 To root.Attributes.Count - 1
                    If root.Attributes.Item(i).Name = "xmlns:dt" Then
                        atributoEncontrado = True
                    End If
                Next

                ' Add xmlns:dt attribute if not found
                If (atributoEncontrado = False) Then
                    ' The dt namespace declaration is added to the root once; later images find it
                    ' and skip this step.
                    root.SetAttribute("xmlns:dt", "urn:schemas-microsoft-com:datatypes")
                    xmlDoc.CreateElement(root.Name)
                End If

                Dim ElementDXFcc As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "img", "http://www.catastro.meh.es/")
                Dim ElementDXFname As XmlElement = CType(xmlDoc.CreateNode(XmlNodeType.Element, "nom", "http://www.catastro.meh.es/"), XmlElement)
                Dim ElementDXFsize As XmlElement = CType(xmlDoc.CreateNode(XmlNodeType.Element, "frmt", "http://www.catastro.meh.es/"), XmlElement)
                Dim ElementDXFfecha As XmlElement = CType(xmlDoc.CreateNode(XmlNodeType.Element, "tdo", "http://www.catastro.meh.es/"), XmlElement)
                Dim ElementDatoFoto As XmlElement = CType(xmlDoc.CreateNode(XmlNodeType.Element, "foto", "http://www.catastro.meh.es/"), XmlElement)
                ElementDXFname.InnerText = FileName(Fichero)
                ElementDXFcc.AppendChild(ElementDXFname)
                ElementDXFsize.InnerText = tipoFichero
                ElementDXFcc.AppendChild(ElementDXFsize)
                ' En tipoDocumento deben venir lo Siguientes posibles valores:
                ' Value="Imagen de fachada"
                ' Value="Imagen de interior inmueble"
                ' Value="Hoja de valoracion"
                ' Value="Imagen zona común"
                ' Value="Otros documentos"

                Dim tipoDocumento As String
                ' The lowercase extension decides the tdo text: "pdf" gives "Hoja de valoracion",
                ' "jpg" gives "Imagen de fachada", and "txt" gives "Otros documentos".
                Select Case tipoFichero
                    Case "jpg", "bmp", "dwg"
                        tipoDocumento = "Imagen de fachada"
                    Case "pdf"
                        tipoDocumento = "Hoja de valoracion"
                    Case Else
                        tipoDocumento = "Otros documentos"
                End Select
                ElementDXFfecha.InnerText = tipoDocumento
                ElementDXFcc.AppendChild(ElementDXFfecha)
                ' The raw bytes are stored as Base64 text so that binary files fit in an XML
                ' element.
                ElementDatoFoto.InnerText = Convert.ToBase64String(ReadData(Fichero, "bin"))
                ElementDXFcc.AppendChild(ElementDatoFoto)
                Nodo.AppendChild(ElementDXFcc)

        End Select
        ' Reached only when no error occurred; the error label falls through to End Function and
        ' returns False.
        Return True
ErrFunc:
    End Function
    ''' <summary>
    ''' Returns a Byte array for Tipo "bin", or otherwise the file's text as a String.
    ''' </summary>
    Private Function ReadData(ByVal strFileName As String, ByVal Tipo As String)
        Dim strData As Object

        If Tipo = "bin" Then
            Dim sr As New FileStream(strFileName, FileMode.Open, FileAccess.Read)
            Dim lngFileLength As Integer = FileLen(strFileName)
            ' The array length is the file size, so a zero-length file gives an empty array.
            Dim BinaryData(0 To lngFileLength - 1) As Byte
            sr.Read(BinaryData, 0, lngFileLength)
            strData = BinaryData
            sr.Close()
            sr.Dispose()
        Else
            Dim sr As StreamReader = New StreamReader(strFileName)
            Dim linea As String
            While sr.EndOfStream = False
                linea = sr.ReadLine()
                ' Each line is followed by vbCrLf, so line endings become CRLF and the last line
                ' gets one too; an empty file leaves strData as Nothing.
                strData = strData & linea & vbCrLf
            End While

            sr.Close()
            sr.Dispose()
        End If

        Return strData
    End Function

End Class
