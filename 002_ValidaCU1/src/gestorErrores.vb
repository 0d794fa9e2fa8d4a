' Collects validation messages as rows of NIVEL, NOMBRE and TEXTO in a DataTable, keeps the
' highest level passed to insertaError, and writes the rows out as a tab-separated or Excel log or
' as a set of linked HTML pages. New calls setGestorAsASimple to build the table; rows then arrive
' through insertaError or insertaLinea, and setElemListaErrores fills a 186-slot table of code
' descriptions and levels. generarInforme reads each row's NIVEL as an index into that table,
' writes its pages into mvarRutaLOG, and fills mvarRecFicheros and erroresTotales, which
' recFicheros and getNumErrores expose afterwards. Rows whose NIVEL is -1 are not counted as
' errors and appear only in the per-file detail pages.
Option Strict Off
Option Explicit On 

Imports CatObjects
Imports CatObjects.General
Imports System.IO


Public Class gestorErrores
    ''' <summary>
    ''' Message rows in column order NIVEL (Int32), NOMBRE and TEXTO. generarInforme reassigns this
    ''' field several times with what OrdenaDataTable returns.
    ''' </summary>
    Private mvarErrores As DataTable
    ''' <summary>
    ''' Starts at LEVEL_INFORMACION and only moves up, and only insertaError changes it; rows added
    ''' through insertaLinea leave it unchanged.
    ''' </summary>
    Private mvarMaxError As General.LEVEL_ERROR
    ''' <summary>
    ''' Output folder, set through getRutaInforme or by a generaLOG call that gets past the
    ''' directory check. generarInforme writes its pages here and its detail pages in an HTML
    ''' subfolder.
    ''' </summary>
    Private mvarRutaLOG As String

    ''' <summary>
    ''' One entry per error code in listaErrores. Descripcion is the text shown in VistaErroresTipo,
    ''' and Nivel picks both the label in VistaParcelas and the VistaResumen counter that the code
    ''' adds to.
    ''' </summary>
    Private Structure ErroresLog
        Dim Descripcion As String 'Descripcion del error
        Dim Nivel As General.LEVEL_ERROR 'Nivel del error
    End Structure

    ''' <summary>
    ''' Cached results filled on first read. Later inserts do not reset them, so once they are
    ''' non-zero they keep their first value.
    ''' </summary>
    Private mvarElemsConErrores As Integer
    Private mvarElemsTotales As Integer
    ''' <summary>
    ''' Slots 1 to 4 are zeroed and then summed in each generarInforme run, and the Totales row
    ''' shows them. Slot 0 is never written, so getNumErrores returns 0 for it.
    ''' </summary>
    Private erroresTotales(4) As Integer
    ''' <summary>
    ''' One row per file group from the summary pass: NOMBRE at position 0 and that group's four
    ''' counters in columns 1 to 4. Each generarInforme run appends rows, and nothing in this class
    ''' clears them.
    ''' </summary>
    Private mvarRecFicheros As DataTable
    Private Const NUM_MAX_LINEAS As Integer = 40
    ''' <summary>
    ''' Upper bound of listaErrores. ReDim to 185 gives slots 0 to 185, so error codes passed to
    ''' setElemListaErrores and stored in NIVEL must fall in that range.
    ''' </summary>
    Private Const NUM_TIPOS_ERRORES As Integer = 185
    ''' <summary>
    ''' Assigned nowhere in this class, so it keeps its default 0 (giVISTA_PARCELA), and
    ''' getNombreFichPrincipal returns VistaParcelas.htm.
    ''' </summary>
    Private mvarnombreFichPrincipal As TIPOS_INFORMES

    ''' <summary>
    ''' The message table has to exist before any insert, so it is built first. The per-file summary
    ''' table and the error-code store are also sized here.
    ''' </summary>
    Public Sub New()
        setGestorAsASimple()
        mvarMaxError = General.LEVEL_ERROR.LEVEL_INFORMACION

        mvarRecFicheros = New DataTable
        With mvarRecFicheros
            .Columns.Add("NOMBRE", Type.GetType("System.String"))
            ' With Option Strict Off, the integer i becomes the column names "1" to "4". Because
            ' NOMBRE sits at position 0, generarInforme can later address these columns by integer
            ' position j from 1 to 4.
            For i As Integer = 1 To 4
                .Columns.Add(i, Type.GetType("System.Int32"))
            Next
        End With
        'Dimensionamos almacen
        ReDim listaErrores(NUM_TIPOS_ERRORES)
    End Sub
    ''' <summary>
    ''' Names the main report pages. getNombreFichPrincipal maps each value to its file name.
    ''' </summary>
    Enum TIPOS_INFORMES As Integer
        giVISTA_PARCELA = 0
        giVISTA_RESUMEN = 1
        giVISTA_DETALLES = 2
        giVISTA_ERRORESTIPO = 3
    End Enum

    ''' <summary>
    ''' Returns the live per-file table rather than a copy, so callers see the rows that later
    ''' generarInforme runs append.
    ''' </summary>
    Public Function recFicheros() As DataTable
        Try
            recFicheros = mvarRecFicheros
        Catch ex As Exception
            ShowDebug("recFicheros. Error: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the object the field holds at the time of the call. generarInforme reassigns the
    ''' field, so call this again after a report run instead of keeping an earlier result.
    ''' </summary>
    Public Function getErrores() As DataTable
        Try
            getErrores = mvarErrores
        Catch ex As Exception
            ShowDebug("getErrores. Error: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts rows whose NIVEL is at least LEVEL_GRAVE and caches the result. While the count is 0
    ''' the rows are scanned again on every call; once it is non-zero, later inserts are not
    ''' reflected. It returns -1 if the scan throws.
    ''' </summary>
    Public Function getElementosConErrores() As Integer
        Try


            If mvarElemsConErrores = 0 Then

                For Each Fila As DataRow In mvarErrores.Rows

                    If Fila("NIVEL") >= General.LEVEL_ERROR.LEVEL_GRAVE Then
                        getElementosConErrores = getElementosConErrores + 1
                    End If

                Next
                mvarElemsConErrores = getElementosConErrores
            End If
            getElementosConErrores = mvarElemsConErrores


        Catch ex As Exception
            getElementosConErrores = -1
        End Try
    End Function


    ''' <summary>
    ''' Counts only rows whose NIVEL is exactly LEVEL_AVISO or exactly LEVEL_GRAVE. Nothing is
    ''' cached, and it returns -1 if the scan throws.
    ''' </summary>
    Public Function getElementosProcesados() As Integer
        Try

            Dim val As Integer = 0
            For Each Fila As DataRow In mvarErrores.Rows

                If Fila("NIVEL") = General.LEVEL_ERROR.LEVEL_AVISO Or Fila("NIVEL") = General.LEVEL_ERROR.LEVEL_GRAVE Then
                    val = val + 1
                End If

            Next

            getElementosProcesados = val



        Catch ex As Exception
            getElementosProcesados = -1
        End Try
    End Function

    ''' <summary>
    ''' Caches the row count on the first call that finds rows. An empty table is counted again each
    ''' time, and rows added after caching are not included.
    ''' </summary>
    Public Function getElementosTotales() As Integer
        Try
            If mvarElemsTotales = 0 Then
                mvarElemsTotales = mvarErrores.Rows.Count
            End If
            getElementosTotales = mvarElemsTotales
        Catch ex As Exception
            getElementosTotales = -1
        End Try
    End Function

    Public Property getRutaInforme() As String
        Get
            getRutaInforme = mvarRutaLOG
        End Get
        Set(ByVal Value As String)
            mvarRutaLOG = Value
        End Set
    End Property

    ''' <summary>
    ''' Always returns True and writes no output.
    ''' </summary>
    Public Function mostrarResultados() As Boolean
        Try
            mostrarResultados = True
        Catch ex As Exception
            mostrarResultados = False
            mostrarResultados = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The highest level passed to insertaError so far, or LEVEL_INFORMACION if it has not been
    ''' called.
    ''' </summary>
    Public Function getMaxError() As LEVEL_ERROR
        getMaxError = mvarMaxError
    End Function

    ''' <summary>
    ''' Returns True once the file is written. If ruta does not exist, it sets motivoError and
    ''' returns the default False. On an exception it returns False and puts the message in
    ''' motivoError. On success motivoError is left as passed in.
    ''' </summary>
    Public Function generaLOG(ByVal ruta As String, ByRef motivoError As String, Optional ByVal tipoLog As String = "XLSX") As Boolean

        Try

            If Not Directory.Exists(ruta) Then
                motivoError = "No existe el directorio destino donde guardar el LOG"
            Else

                ' "XLSX" and "XML" both go through generaExcel and differ only in file extension.
                ' Any other tipoLog becomes the extension of a tab-separated text file; for
                ' example "TXT" gives informeErrores.TXT.
                If tipoLog = "XLSX" Then
                    Dim nombre As String = ruta & "\informeErrores.xlsx"
                    generaExcel(nombre, mvarErrores, False, False)

                ElseIf tipoLog = "XML" Then
                    Dim nombre As String = ruta & "\informeErrores.xml"
                    generaExcel(nombre, mvarErrores, False, False)
                Else
                    'Solo texto separado por tabuladores
                    Dim aFic As New StreamWriter(ruta & "\informeErrores." & tipoLog, False, System.Text.Encoding.GetEncoding(1252))
                    ' Header line and one line per row in NIVEL, NOMBRE, TEXTO order, separated by
                    ' character 9 (tab), written in code page 1252.
                    aFic.WriteLine("Nivel" & Convert.ToChar(9) & "Nombre" & Convert.ToChar(9) & "Texto")
                    For Each DRow As DataRow In mvarErrores.Rows
                        aFic.WriteLine(DRow("NIVEL") & Convert.ToChar(9) & DRow("NOMBRE") & Convert.ToChar(9) & DRow("TEXTO"))
                    Next
                    aFic.Close()
                End If

                ' Recording the folder here lets a later generarInforme write its HTML pages
                ' beside this log.
                mvarRutaLOG = ruta

                generaLOG = True
            End If


        Catch ex As Exception
            generaLOG = False
            motivoError = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns False, without adding a row, if the table rejects it. The maximum level may already
    ''' have been raised by then.
    ''' </summary>
    Public Function insertaError(ByVal nivel As LEVEL_ERROR, ByVal desc As String, ByVal elemento As String) As Boolean
        Try
            'Mantener maximo nivel error.
            If nivel > mvarMaxError Then mvarMaxError = nivel

            ' Val turns the level into a number for the Int32 NIVEL column. Arguments go in column
            ' order, so elemento lands in NOMBRE and desc in TEXTO, although the parameters list
            ' desc first.
            mvarErrores.Rows.Add(Val(nivel), elemento, desc)
            insertaError = True
        Catch ex As Exception
            insertaError = False
        End Try
    End Function


    ''' <summary>
    ''' Replaces the message table with a new empty one, discarding any earlier rows. mvarMaxError
    ''' and the cached counts are not reset.
    ''' </summary>
    Public Function setGestorAsASimple() As Boolean
        Try

            mvarErrores = New DataTable
            'La primera columna ha de ser el nivel para poder imprimir catalogado por nivel.
            mvarErrores.Columns.Add("NIVEL", Type.GetType("System.Int32"))
            mvarErrores.Columns.Add("NOMBRE", Type.GetType("System.String"))
            mvarErrores.Columns.Add("TEXTO", Type.GetType("System.String"))

            setGestorAsASimple = True
        Catch ex As Exception
            setGestorAsASimple = False
        End Try
    End Function


    'Inserta una descripcion de un código de error en la posicion Index del Array de Errores.
    Private listaErrores() As ErroresLog

    ''' <summary>
    ''' Index must be 0 to NUM_TIPOS_ERRORES, otherwise the array access throws. Slots never set
    ''' keep a Nothing description and level 0, and generarInforme uses those values for any row
    ''' carrying that code.
    ''' </summary>
    Public Function setElemListaErrores(ByVal Index As Integer, ByVal Descripcion As String, ByVal Nivel As LEVEL_ERROR)
        listaErrores(Index).Descripcion = Descripcion
        listaErrores(Index).Nivel = Nivel
    End Function

    ''' <summary>
    ''' Writes, in order, VistaParcelas.htm, VistaResumen.htm, VistaErroresTipo.htm, one detail page
    ''' per file in the HTML subfolder, and InformeExcel.xml. Each page is built in its own pass
    ''' over the rows. When listaErroresMostrar is given, only rows whose NIVEL code Find locates
    ''' are shown or counted. It returns False if a folder cannot be created, or after an exception,
    ''' in which case open writers are closed and ShowError reports it. Setting G_Cancelar only
    ''' changes a label; every pass still runs.
    ''' </summary>
    Public Function generarInforme(ByVal rutaOrigen As String, ByVal textoCabecera As String, Optional ByVal listaErroresMostrar As CatObjects.Strings = Nothing) As Boolean

        Dim texto As String
        Dim aFicInformeDetallado As StreamWriter
        Dim aFicErroresTotal As StreamWriter
        Dim aFicParcelas As StreamWriter
        Dim aFicErrores As StreamWriter

        Try

            ' If CreaDirectorio returns False, Exit Function leaves the default False and no file
            ' is written.
            If Not CreaDirectorio(mvarRutaLOG) Then Exit Function


            Dim directorioInforme As String
            ' Detail pages live here. VistaParcelas links to them with the relative path
            ' HTML\name.htm, so they must stay beside the main pages.
            directorioInforme = mvarRutaLOG & "\" & "HTML\"

            If Not CreaDirectorio(directorioInforme) Then Exit Function

            'Borramos todos los informes de validacion de mas de 30 dias
            If Directory.Exists(directorioInforme) Then
                ' Abs makes the age test ignore direction. For example, a file created 31 days ago
                ' (31 > 30) is deleted, while one created 30 days ago is kept.
                For Each fichero$ In Directory.GetFiles(directorioInforme)

                    If System.Math.Abs(DateDiff(DateInterval.Day, File.GetCreationTime(fichero), Date.Now)) > 30 Then
                        BorraFichero(fichero, "")
                    End If

                Next
            End If

            frmPaciencia.lblArriba.Text = ""
            frmPaciencia.lblAbajo.Text = "Procesando Informes..."

            ' Per-file counters indexed by the level that listaErrores holds for a row's code. The
            ' summary shows slots 1 to 4 as Avisos, Leves, Graves and Fatales.
            Dim tiposError(4) As Integer
            ' Chooses the row background. It is declared once and toggled across the summary,
            ' error-type and detail passes, so the colour each pass starts with depends on the one
            ' before.
            Dim seguirLinea As Boolean
            Dim contError As Integer

            'Creamos una copia vacía (solo las columnas) de la tabla temporal interna
            Dim tmpErrores As New DataTable
            tmpErrores.Columns.Add("NIVEL")
            tmpErrores.Columns.Add("NOMBRE")
            tmpErrores.Columns.Add("TEXTO")

            ' Clone copies mvarErrores' schema without its rows, so tmpErrores ends up with the
            ' same typed columns. It gathers the rows exported to InformeExcel.xml.
            tmpErrores = mvarErrores.Clone


            aFicParcelas = New System.IO.StreamWriter(mvarRutaLOG & "\VistaParcelas.htm", False, System.Text.Encoding.GetEncoding(1252))


            'Mostramos cabecera.
            setCabecera(texto, rutaOrigen, textoCabecera & " - Vista Parcela")
            aFicParcelas.WriteLine(texto)

            'Mostramos cabecera de la tabla.
            setCabeceraParcela(texto)
            aFicParcelas.WriteLine(texto)

            Dim ficheroActual As String = ""

            ' Grouping below treats only consecutive rows with the same NOMBRE as one file, so
            ' this pass depends on the order of the table OrdenaDataTable returns.
            mvarErrores = OrdenaDataTable(mvarErrores, "NOMBRE")
            ficheroActual = ""
            'Procesamos la tabla de errores.

            For Each fila As DataRow In mvarErrores.Rows

                ' DoEvents lets the form repaint and register a cancel click during long passes.
                Application.DoEvents()
                If frmPaciencia.G_Cancelar Then
                    frmPaciencia.lblAbajo.Text = "Cancelando...(espere)"
                End If


                ' A change of NOMBRE starts a new group with a heading row carrying the anchor and
                ' the detail-page link. texto is cleared afterwards so the next write does not
                ' repeat it.
                If ficheroActual <> nvl(fila("NOMBRE"), "") Then
                    ficheroActual = fila("NOMBRE")

                    'Insertamos una linea en la Vistaerrores de parcelas
                    setLineaVistaParcela(texto, ficheroActual)
                    aFicParcelas.WriteLine(texto)
                    texto = ""

                End If


                ' Rows with NIVEL -1 are detail data lines and are left out of this page.
                If fila("NIVEL") <> -1 Then

                    'Insertamos el error en la vista de parcelas
                    If fila("NIVEL") > LEVEL_ERROR.LEVEL_INFORMACION Then
                        If listaErroresMostrar Is Nothing Then
                            tmpErrores.Rows.Add(fila("NIVEL"), fila("NOMBRE"), fila("TEXTO"))
                        Else
                            If listaErroresMostrar.Find(fila("NIVEL"), 0) <> -1 Then
                                tmpErrores.Rows.Add(fila("NIVEL"), fila("NOMBRE"), fila("TEXTO"))
                            End If
                        End If

                    End If

                    'Insertamos una linea en la Vistaerrores de parcelas.
                    If listaErroresMostrar Is Nothing Then
                        insertaErrorEnVistaParcela(texto, fila)
                        aFicParcelas.WriteLine(texto)
                    Else
                        If listaErroresMostrar.Find(fila("NIVEL"), 0) <> -1 Then
                            insertaErrorEnVistaParcela(texto, fila)
                            aFicParcelas.WriteLine(texto)
                        End If
                    End If

                End If

            Next

            'Mostramos pie
            setPieVistaParcela(texto)
            aFicParcelas.WriteLine(texto)
            aFicParcelas.Close()
            aFicParcelas.Dispose()

            ' Both counter sets are reset before the summary pass. Slot 0 is skipped because no
            ' summary column shows it.
            For i As Integer = 1 To 4
                tiposError(i) = 0
                erroresTotales(i) = 0
            Next


            aFicErrores = New System.IO.StreamWriter(mvarRutaLOG & "\VistaResumen.htm", False, System.Text.Encoding.GetEncoding(1252))

            'Mostramos cabecera.
            setCabecera(texto, rutaOrigen, textoCabecera & " - Vista Resumen")
            aFicErrores.WriteLine(texto)

            'Mostramos cabecera de la tabla.
            setCabeceraResumen(texto)
            aFicErrores.WriteLine(texto)

            mvarErrores = OrdenaDataTable(mvarErrores, "NOMBRE")
            ficheroActual = ""


            'Procesamos la tabla de errores.
            For Each fila As DataRow In mvarErrores.Rows

                Application.DoEvents()
                If frmPaciencia.G_Cancelar Then
                    frmPaciencia.lblAbajo.Text = "Cancelando...(espere)"
                End If

                ' When the name changes, the finished group is flushed: its summary row is
                ' written, its counts are stored in mvarRecFicheros and added to erroresTotales,
                ' and the counters are zeroed. The first group has no predecessor, so
                ' ficheroActual "" is not flushed.
                If ficheroActual <> nvl(fila("NOMBRE"), "") Then


                    If ficheroActual <> "" Then

                        insertarEnVistaResumen(texto, tiposError, ficheroActual, seguirLinea)
                        aFicErrores.WriteLine(texto)

                        seguirLinea = Not (seguirLinea)

                        ' Example: if file A has codes 5 and 7, where listaErrores(5).Nivel is 2
                        ' and listaErrores(7).Nivel is 3, then at B's first row A's row gets 0, 1,
                        ' 1, 0 in columns 1 to 4. B is then counted from zero.
                        mvarRecFicheros.Rows.Add()
                        Dim ultima As Integer
                        ultima = mvarRecFicheros.Rows.Count - 1
                        mvarRecFicheros.Rows(ultima)("NOMBRE") = ficheroActual
                        For j As Integer = 1 To 4
                            mvarRecFicheros.Rows(ultima)(j) = tiposError(j)
                        Next

                        For k As Integer = 1 To 4
                            erroresTotales(k) = erroresTotales(k) + tiposError(k)
                            tiposError(k) = 0
                        Next

                    End If
                    ficheroActual = fila("NOMBRE")
                End If


                If fila("NIVEL") <> -1 Then

                    If listaErroresMostrar Is Nothing Then
                        ' The code's stored level selects the counter. A code whose slot was never
                        ' set has level 0, so it only raises counter 0, which no column shows.
                        contError = tiposError(listaErrores(fila("NIVEL")).Nivel)
                        tiposError(listaErrores(fila("NIVEL")).Nivel) = contError + 1
                    Else
                        If listaErroresMostrar.Find(fila("NIVEL"), 0) <> -1 Then
                            contError = tiposError(listaErrores(fila("NIVEL")).Nivel)
                            tiposError(listaErrores(fila("NIVEL")).Nivel) = contError + 1
                        End If
                    End If

                End If

            Next

            'Insertar el ultimo fichero.
            If mvarErrores.Rows.Count <> 0 Then

                For k As Integer = 1 To 4
                    erroresTotales(k) = erroresTotales(k) + tiposError(k)
                Next

                insertarEnVistaResumen(texto, tiposError, ficheroActual, seguirLinea)

                aFicErrores.WriteLine(texto)

                mvarRecFicheros.Rows.Add()
                Dim ultima As Integer
                ultima = mvarRecFicheros.Rows.Count - 1
                mvarRecFicheros.Rows(ultima)("NOMBRE") = ficheroActual
                For j As Integer = 1 To 4
                    mvarRecFicheros.Rows(ultima)(j) = tiposError(j)
                Next

                ' The totals row carries the summed erroresTotales plus links to VistaErroresTipo
                ' and VistaParcelas, and it closes the page.
                setPieVistaResumen(texto, erroresTotales)
                aFicErrores.WriteLine(texto)
            End If

            aFicErrores.Close()
            aFicErrores.Dispose()


            aFicErroresTotal = New System.IO.StreamWriter(mvarRutaLOG & "\VistaErroresTipo.htm", False, System.Text.Encoding.GetEncoding(1252))
            setCabecera(texto, rutaOrigen, textoCabecera & " - Vista Errores")
            aFicErroresTotal.WriteLine(texto)

            setCabeceraErroresTipo(texto)
            aFicErroresTotal.WriteLine(texto)

            Dim arrayParcelas As New CatObjects.Strings

            Dim actError As Long
            Dim parcelaECA As String

            ' This pass groups by NIVEL, meaning by error code, so each row of this page describes
            ' one code and the files where it occurs.
            mvarErrores = OrdenaDataTable(mvarErrores, "NIVEL")
            actError = 0
            'Procesamos la tabla de errores.
            For Each fila As DataRow In mvarErrores.Rows
                Application.DoEvents()
                If frmPaciencia.G_Cancelar Then
                    frmPaciencia.lblAbajo.Text = "Cancelando...(espere)"
                End If

                ' On a code change, the previous code's row is written and the name list is
                ' restarted, but only when that previous code is above 0. actError starts at 0, so
                ' the first group never triggers a write.
                If actError <> fila("NIVEL") Then

                    'Nueva parcela
                    If actError > 0 Then

                        insertarEnVistaErroresTipo(texto, arrayParcelas, actError, seguirLinea)
                        aFicErroresTotal.WriteLine(texto)

                        seguirLinea = Not (seguirLinea)
                        arrayParcelas = Nothing
                        arrayParcelas = New CatObjects.Strings
                    End If
                    actError = fila("NIVEL")
                End If


                If fila("NIVEL") <> -1 Then
                    ' Adds one name per row, so a file that has the same code twice appears twice
                    ' in that code's list.
                    arrayParcelas.Add(nvl(fila("NOMBRE"), ""))
                End If

            Next

            'INSERTAR EL ULTIMO FICHERO.
            If actError <> -1 Then
                insertarEnVistaErroresTipo(texto, arrayParcelas, actError, seguirLinea)
            End If

            aFicErroresTotal.WriteLine(texto)

            'Mostramos pie
            setPieVistaErroresTipo(texto)
            aFicErroresTotal.WriteLine(texto)
            aFicErroresTotal.Close()
            aFicErroresTotal.Dispose()


            'Por ultimo se genera el informe Detallado.
            mvarErrores = OrdenaDataTable(mvarErrores, "NOMBRE")
            ficheroActual = ""
            Dim cuentaLinea As Integer

            For Each fila As DataRow In mvarErrores.Rows

                Application.DoEvents()
                If frmPaciencia.G_Cancelar Then
                    frmPaciencia.lblAbajo.Text = "Cancelando...(espere)"
                End If


                If ficheroActual <> nvl(fila("NOMBRE"), "") Then
                    'Paramos el informe del anterior elemento.
                    If ficheroActual <> "" Then
                        ' Names ending in "\" get no detail page. A page is closed only if the
                        ' finished group had one opened.
                        If Right(ficheroActual, 1) <> "\" Then
                            insertaPieDetalles(texto)
                            aFicInformeDetallado.WriteLine(texto)
                            aFicInformeDetallado.Close()
                            aFicInformeDetallado.Dispose()
                        End If
                    End If

                    'Comprobaremos que habrá dos casos en tipos y otro en eca.
                    ficheroActual = fila("NOMBRE")

                    'tenemos el nombre del fichero acabado en "\"
                    If Right(ficheroActual, 1) <> "\" Then

                        'Cabecera de elemento
                        aFicInformeDetallado = New System.IO.StreamWriter(directorioInforme & "\" & QuitaCaracteresRaros(NoExten(FileName(ficheroActual))) & ".htm", False, System.Text.Encoding.GetEncoding(1252))

                        If InStr(1, textoCabecera, "Cruce") > 0 Then
                            Console.WriteLine("")
                        End If

                        setCabecera(texto, rutaOrigen, textoCabecera & " - Vista Detalles")
                        aFicInformeDetallado.WriteLine(texto)
                        setCabeceraDetalles(QuitaCaracteresRaros(ficheroActual), texto)
                        aFicInformeDetallado.WriteLine(texto)
                        texto = ""


                    End If
                    ' Restarts the line count so each file's first colour band has a full four
                    ' lines.
                    cuentaLinea = 0
                End If


                If fila("NIVEL") = -1 Then
                    If cuentaLinea > 3 Then
                        seguirLinea = Not (seguirLinea)
                        cuentaLinea = 0
                    End If
                    insertaDatoEnDetalles(fila("TEXTO"), texto, seguirLinea)
                    aFicInformeDetallado.WriteLine(texto)
                    cuentaLinea = cuentaLinea + 1
                End If

            Next

            'Exportamos a Excel.
            Dim nombre As String = mvarRutaLOG & "\InformeExcel.xml"
            ' The export holds only the rows gathered in tmpErrores during the first pass.
            generaExcel(nombre, tmpErrores, False, False)

            ' Closes the last detail page.
            If Not aFicInformeDetallado Is Nothing Then
                aFicInformeDetallado.Close()
                aFicInformeDetallado.Dispose()
            End If

            generarInforme = True

        Catch ex As Exception
            generarInforme = False
            ' Each writer is closed if it was opened, so the folder is not left with locked files
            ' after a failure.
            If Not aFicInformeDetallado Is Nothing Then
                aFicInformeDetallado.Close()
                aFicInformeDetallado.Dispose()
            End If

            If Not aFicErrores Is Nothing Then
                aFicErrores.Close()
                aFicErrores.Dispose()
            End If

            If Not aFicParcelas Is Nothing Then
                aFicParcelas.Close()
                aFicParcelas.Dispose()
            End If


            If Not aFicErroresTotal Is Nothing Then
                aFicErroresTotal.Close()
                aFicErroresTotal.Dispose()
            End If
            ShowError("generarInforme", ex, False)

        End Try

    End Function
    ''' <summary>
    ''' The names as the files are written (VistaParcelas.htm and so on). Values outside the enum
    ''' return Nothing.
    ''' </summary>
    Public Function getNombreFichPrincipal() As String

        Select Case mvarnombreFichPrincipal
            Case TIPOS_INFORMES.giVISTA_PARCELA
                getNombreFichPrincipal = "VistaParcelas.htm"
            Case TIPOS_INFORMES.giVISTA_RESUMEN
                getNombreFichPrincipal = "VistaResumen.htm"
            Case TIPOS_INFORMES.giVISTA_DETALLES
                getNombreFichPrincipal = "VistaDetalles.htm"
            Case TIPOS_INFORMES.giVISTA_ERRORESTIPO
                getNombreFichPrincipal = "VistaErroresTipo.htm"
        End Select

    End Function

    ''' <summary>
    ''' Opens a page: title, source directory, current date and time, and a centred div. The footer
    ''' of each view later closes that div and the page.
    ''' </summary>
    Private Sub setCabecera(ByRef cuerpo As String, ByVal Ruta As Object, ByVal textoCabecera As String)
        cuerpo = "<html><style><!-- a:hover{text-decoration:none;}a{text-decoration:none; color='#3366CC'}--></style>" & _
                    "<body marginwidth='0' marginheight='0' leftmargin='0' topmargin='10' bgcolor='FFFFFF'> " & _
                     "<table width='80%' border='0' cellspacing='0' align='center'>" & _
                        "<tr>" & _
                            "<td width='65%' align='left' bgcolor='#3366CC'>" & _
                            "<font color='FFFFFF' face='Verdana'><b><font size='4'>" & textoCabecera & "</font></b> <br>" & _
                             "<font size='2'>Directorio: " & Ruta & "<br>" & _
                            "Fecha:&nbsp;&nbsp;&nbsp;&nbsp; " & System.DateTime.Now.ToShortDateString & "&nbsp;" & System.DateTime.Now.ToShortTimeString & "</font></font></td>" & _
                            "<td width='34%' align='left' bgcolor='#3366CC' valign='top'>" & _
                            "<font color='#FFFFFF' face='Verdana' size='2'>Oficina Técnica de Ejemplo</font></td>" & _
                         "</tr>" & _
                         "<tr>" & _
                            "<td colspan='2'>&nbsp; </td>  " & _
                        "</tr>" & _
                    "</table>" & _
                    "<div align='center'>"

    End Sub

    ''' <summary>
    ''' Opens the three-column table of VistaParcelas: file name, error level and description.
    ''' </summary>
    Private Sub setCabeceraParcela(ByRef cuerpo As String)
        cuerpo = "<table width='80%' border='1' cellspacing='0' cellpadding='3' bordercolorlight='#FFFFFF' bordercolordark='#FFFFFF'>" & _
                 "<tr>" & _
                 "<td width='30%' align='left' bgcolor='#3366CC'>" & _
                 "<font color='FFFFFF' face='Verdana' size='2'><b>Nombre Fichero</b></font></td>" & _
                 "<td width='15%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Nivel Error</b></font></td>" & _
                 "<td width='55%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Descripcion</b></font></td></tr>"
    End Sub

    ''' <summary>
    ''' The anchor name is the cleaned file name. VistaResumen and VistaErroresTipo link to it as
    ''' VistaParcelas.htm#name, so both sides must use the same QuitaCaracteresRaros(FileName(...))
    ''' expression.
    ''' </summary>
    Private Sub setLineaVistaParcela(ByRef cuerpo As String, ByVal ficheroActual As Object)
        'Borramos caracteres no validos dentro de un propiedad HTM.
        cuerpo = "<tr>" & _
                  "<td width='30%' align='left'>" & _
                  "<font face='Verdana' size='2'><a name='" & QuitaCaracteresRaros(FileName(ficheroActual)) & "'><b>" & FileName(ficheroActual) & "</b></a></font></td>" & _
                  "<td width='20%' align='left' bgcolor='DEEBF5'><font color='FFFFFF' face='Verdana' size='2'>&nbsp;</td>" & _
                  "<td width='50%' align='left' bgcolor='DEEBF5'><font color='FFFFFF' face='Verdana' size='2'>" & _
                  "<a href='HTML\" & QuitaCaracteresRaros(NoExten(FileName(ficheroActual))) & ".htm'>Ver datos del fichero</a></font></td>" & _
                  "</tr>"
    End Sub

    ''' <summary>
    ''' Six columns, with the four count columns in the same order as tiposError slots 1 to 4.
    ''' </summary>
    Private Sub setCabeceraResumen(ByRef cuerpo As String)
        cuerpo = "<table width='80%' border='1' cellspacing='0' cellpadding='2' bordercolorlight='#FFFFFF' bordercolordark='#FFFFFF'><tr>" & _
                 "<td width='50%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Nombre Fichero</b></font></td>" & _
                 "<td width='5%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Avisos</b></font></td>" & _
                 "<td width='5%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Leves</b></font></td>" & _
                 "<td width='5%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Graves</b></font></td>" & _
                 "<td width='5%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Fatales</b></font></td>" & _
                 "<td width='30%' align='left' bgcolor='#3366CC'>&nbsp;</td></tr>"
    End Sub

    ''' <summary>
    ''' Closing row for VistaErroresTipo.
    ''' </summary>
    Private Sub setPieVistaErroresTipo(ByRef cuerpo As String)
        cuerpo = "<tr>" & _
                 "<td width='50%' align='left'>&nbsp;</td>" & _
                 "<td width='10%' align='left'>&nbsp;</td>" & _
                 "<td width='10%' align='left'> &nbsp;</td>" & _
                 "<td width='30%' align='right'><font face='Verdana' size='2'>Fin del Informe</font></td>" & _
                 "</tr>"
    End Sub

    ''' <summary>
    ''' Opens a detail page's table with a heading row naming the element. Data lines from
    ''' insertaDatoEnDetalles follow it.
    ''' </summary>
    Private Sub setCabeceraDetalles(ByRef elemento As Object, ByRef cuerpo As String)

        cuerpo = "<table width='80%' border='1' cellspacing='0' cellpadding='0' bordercolorlight='#FFFFFF' bordercolordark='#FFFFFF'>" & _
                    "<tr>" & _
                    "<td width='33%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>&nbsp;Nombre Elemento:  </b></font></td>" & _
                    "<td width='67%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'>&nbsp;" & elemento & "</font></td>" & _
                    "</tr>"
    End Sub

    ''' <summary>
    ''' The label comes from the level that listaErrores stores for this row's code, not from NIVEL
    ''' itself. A level matching no case leaves the cell empty, and Grave and FATAL are shown in
    ''' bold red.
    ''' </summary>
    Private Sub insertaErrorEnVistaParcela(ByRef cuerpo As String, ByVal dRow As DataRow)

        cuerpo = "<tr><td width='30%' align='left'>&nbsp;</td><td width='20%' align='left'><font face='Verdana' size='2'>"

        Select Case listaErrores(dRow("NIVEL")).Nivel
            Case LEVEL_ERROR.LEVEL_INFORMACION
                cuerpo = cuerpo & "Informacion"
            Case LEVEL_ERROR.LEVEL_AVISO
                cuerpo = cuerpo & "Aviso"
            Case LEVEL_ERROR.LEVEL_LEVE
                cuerpo = cuerpo & "Leve"
            Case LEVEL_ERROR.LEVEL_GRAVE
                cuerpo = cuerpo & "<font color='FF0000'><b>Grave</b></font>"
            Case LEVEL_ERROR.LEVEL_FATAL
                cuerpo = cuerpo & "<font color='FF0000'><b>FATAL</b></font>"
        End Select

        cuerpo = cuerpo & "</td></font><td width='50%' align='left'><font face='Verdana' size='2'>" & dRow("TEXTO") & "</font></td></tr>"

    End Sub
    ''' <summary>
    ''' Adds spacer and "Fin del Informe" rows, then closes the table, div and page opened by
    ''' setCabecera and setCabeceraParcela.
    ''' </summary>
    Private Sub setPieVistaParcela(ByRef cuerpo As String)
        cuerpo = "<tr>" & _
                 "<td width='30%' align='left'>&nbsp;</td></tr><tr>" & _
                 "<td width='30%' align='left'>&nbsp;</td><td width='20%' align='left'>" & _
                 "&nbsp;</td><td width='50%' align='right'><font face='Verdana' size='2'>Fin del Informe</font></td>" & _
                 "</tr>" & _
                 "</table></div></table></body></html>"
    End Sub

    ''' <summary>
    ''' Builds one summary row. lineaColoreada picks the background, and the file name is shown in
    ''' red when any of counters 1 to 4 is above zero. The link points to the file's anchor in
    ''' VistaParcelas.
    ''' </summary>
    Private Sub insertarEnVistaResumen(ByRef cuerpo As String, ByVal tiposError() As Integer, ByVal ficheroActual As String, ByVal lineaColoreada As Boolean)

        Dim texto As String
        Dim Color As String

        'Formateamos el color del fondo de las lineas.
        If lineaColoreada Then
            texto = "#DEEBF5"
        Else
            texto = "#FFFFFF"
        End If

        'Formateamos el color del texto en la primera columna.
        If tiposError(1) > 0 Or tiposError(2) > 0 Or tiposError(3) > 0 Or tiposError(4) > 0 Then
            Color = "#FF0000"
        Else
            Color = ""
        End If

        cuerpo = "<tr>" & _
                 "<td width='50%' align='left' bgcolor='" & texto & "'><b><font color='" & Color & "' face='Verdana' size='2'>" & FileName(ficheroActual) & "</font></b></td>" & _
                 "<td width='5%' align='left' bgcolor='" & texto & "'><font face='Verdana' size='2'>" & tiposError(1) & "</font></td>" & _
                 "<td width='5%' align='left' bgcolor='" & texto & "'><font face='Verdana' size='2'>" & tiposError(2) & "</font></td>" & _
                 "<td width='5%' align='left' bgcolor='" & texto & "'><font face='Verdana' size='2'>" & tiposError(3) & "</font></td>" & _
                 "<td width='5%' align='left' bgcolor='" & texto & "'><font face='Verdana' size='2'>" & tiposError(4) & "</font></td>" & _
                 "<td width='30%' align='center' bgcolor='" & texto & "'><font face='Verdana' size='2'>" & _
                 "<a href='VistaParcelas.htm#" & QuitaCaracteresRaros(FileName(ficheroActual)) & "'>Detalle de errores</a></font></td>" & _
                 "</tr>"
    End Sub

    ''' <summary>
    ''' The first row is a spacer. The Totales row shows erroresTotales slots 1 to 4, and the link
    ''' rows and the closing tags end the summary page.
    ''' </summary>
    Private Sub setPieVistaResumen(ByRef cuerpo As String, ByVal erroresTotales() As Integer)
        cuerpo = "<tr>" & _
                 "<td width='50%' align='left'>&nbsp;</td>" & _
                 "<td width='5%' align='left'>&nbsp;</td>" & _
                 "<td width='5%' align='left'>&nbsp;</td>" & _
                 "<td width='5%' align='left'>&nbsp;</td>" & _
                 "<td width='5%' align='left'>&nbsp;</td>" & _
                 "<td width='30%' align='left'>&nbsp;</td></tr><tr>" & _
                 "<td width='50%' align='right' bgcolor='#3366CC'><b><font color='#FFFFFF' face='Verdana' size='2'>Totales</font></b></td>" & _
                 "<td width='5%' align='left'><b><font face='Verdana' size='2'>" & erroresTotales(1) & "</font></b></td>" & _
                 "<td width='5%' align='left'><b><font face='Verdana' size='2'>" & erroresTotales(2) & "</font></b></td>" & _
                 "<td width='5%' align='left'><b><font face='Verdana' size='2'>" & erroresTotales(3) & "</font></b></td>" & _
                 "<td width='5%' align='left'><b><font face='Verdana' size='2'>" & erroresTotales(4) & "</font></b></td>" & _
                 "<td width='30%' align='right'>&nbsp;</td></tr><tr>" & _
                 "<td width='50%' align='left'><font face='Verdana' size=2'><b><a href='VistaErroresTipo.htm'>Ver Resumen de errores en estadística</a></b></font></td>" & _
                 "<td width='5%' align='left'>&nbsp;</td><td width='5%' align='left'> &nbsp;</td> " & _
                 "<td width='5%' align='left'>&nbsp;</td><td width='5%' align='left'>&nbsp;</td>" & _
                 "<td width='30%' align='right'>&nbsp;</td></tr><tr><td width='50%' align='left'>" & _
                 "<font face='Verdana' size='2'><b><a href='VistaParcelas.htm'>Ver resumen de LOG</a></b></font></td><td width='5%' align='left'>&nbsp;</td><td width='5%' align='left'> &nbsp;</td> <td width='5%' align='left'>&nbsp;</td><td width='5%' align='left'>&nbsp;</td><td width='30%' align='right'>&nbsp;</td></tr><tr><td width='50%' align='left'>&nbsp;</td><td width='5%' align='left'>&nbsp;</td><td width='5%' align='left'> &nbsp;</td> <td width='5%' align='left'>&nbsp;</td><td width='5%' align='left'>&nbsp;</td><td width='30%' align='right'><font face='Verdana' size='2'>Fin del Informe</font></td>           </tr></table></div></table></body></html>"

    End Sub

    ''' <summary>
    ''' The script toggles the element that follows a clicked foldheader item, which opens or
    ''' collapses each code's file list. It runs only where document.all exists.
    ''' </summary>
    Private Sub setCabeceraErroresTipo(ByRef cuerpo As String)
        cuerpo = "<script language='JavaScript1.2'><!-- " + vbCrLf
        cuerpo = cuerpo + "function change(){if(!document.all) return;if (event.srcElement.id=='foldheader'){var srcIndex = event.srcElement.sourceIndex;var nested = document.all[srcIndex+1];if (nested.style.display=='none') {nested.style.display='';}else {nested.style.display='none';}}}document.onclick=change //--></script></table><div align='center'><table width='80%' border='1' cellspacing='0' cellpadding='2' bordercolorlight='#FFFFFF' bordercolordark='#FFFFFF'><tr><td width='50%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Descripción de Error</b></font></td><td width='10%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Nivel</b></font></td><td width='10%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Ocurrencias</b></font></td><td width='30%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Ficheros donde aparece</b></font></td></tr>"
    End Sub

    ''' <summary>
    ''' Builds one row for an error code: description and level from listaErrores, the number of
    ''' collected names, and a collapsible list linking each name to its VistaParcelas anchor.
    ''' </summary>
    Private Sub insertarEnVistaErroresTipo(ByRef cuerpo As String, ByVal parcelas As CatObjects.Strings, ByVal errorActual As Long, ByVal lineaColoreada As Boolean)
        Dim parcelaeca As Object
        Dim texto As String

        'Formateamos el color del fondo de las lineas.
        If lineaColoreada Then
            texto = "#DEEBF5"
        Else
            texto = "#FFFFFF"
        End If


        cuerpo = "<tr>" & _
                "<td width='50%' align='left' bgcolor=" & texto & " valign='top'><b><font face='Verdana' size='2'>" & listaErrores(errorActual).Descripcion & "</font></b></td>" & _
                "<td width='10%' align='left' bgcolor=" & texto & " valign='top'><font face='Verdana' size='2'>" & listaErrores(errorActual).Nivel & "</font></td>" & _
                "<td width='10%' align='left' bgcolor=" & texto & " valign='top'><font face='Verdana' size='2'>" & parcelas.Count & "</font></td>" & _
                "<td width='30%' align='left' bgcolor=" & texto & "><font face='Verdana' size='2'><ul><li id='foldheader'>Ver los ficheros</li><ul id='foldinglist' style='display:none' style=&{head};>"
        For Each parcelaeca In parcelas
            cuerpo = cuerpo & "<li><a href='VistaParcelas.htm#" & QuitaCaracteresRaros(FileName(parcelaeca)) & "'>" & QuitaCaracteresRaros(FileName(parcelaeca)) & "</a></li>"
        Next
        cuerpo = cuerpo & "</ul></font></td></tr>"

    End Sub


    ''' <summary>
    ''' Closes a detail page opened with setCabecera and setCabeceraDetalles.
    ''' </summary>
    Private Sub insertaPieDetalles(ByRef cuerpo As String)
        cuerpo = "</font></td></tr></table></div></table></body></html>"
    End Sub

    ''' <summary>
    ''' Splits dato at its first colon. For example, "Area: 12.5" gives col1 "Area:" and col2 "
    ''' 12.5". With no colon InStr returns 0, so col1 is empty and col2 is the whole text.
    ''' </summary>
    Private Sub insertaDatoEnDetalles(ByVal dato As String, ByRef cuerpo As String, ByVal coloreada As Boolean)
        Dim col1 As String
        Dim col2 As String
        Dim texto As String

        'Formateamos el color del fondo de las lineas.
        If coloreada Then
            texto = "#DEEBF5"
        Else
            texto = "FFFFFF"
        End If


        col1 = Left(dato, InStr(1, dato, ":"))
        col2 = Right(dato, Len(dato) - InStr(1, dato, ":"))

        cuerpo = "<tr><td width='33%' align='left' bgcolor='" & texto & "'><font color='#000000' face='Verdana' size='2'>&nbsp;&nbsp;&nbsp;" & col1 & "</td>" & _
                 "<td width='67%' align='left' bgcolor='" & texto & "'><font color='#000000' face='Verdana' size='2'>" & col2 & "</td></tr>"

    End Sub
    ''' <summary>
    ''' Adds a row by column name, so argument order does not matter. Unlike insertaError it leaves
    ''' mvarMaxError unchanged and does not catch exceptions. It is the way to add NIVEL -1 data
    ''' lines.
    ''' </summary>
    Public Sub insertaLinea(ByVal numERROR As LEVEL_ERROR, ByVal texto As String, ByVal Ruta As String)
        mvarErrores.Rows.Add()
        Dim ultima As Integer
        ultima = mvarErrores.Rows.Count - 1
        mvarErrores.Rows(ultima)("NOMBRE") = Ruta
        mvarErrores.Rows(ultima)("NIVEL") = numERROR
        mvarErrores.Rows(ultima)("TEXTO") = texto

    End Sub

    ''' <summary>
    ''' Returns a total from the last generarInforme run. Tipo must be 0 to 4, and slots 1 to 4 hold
    ''' the summary totals.
    ''' </summary>
    Public Function getNumErrores(ByVal Tipo As LEVEL_ERROR) As LEVEL_ERROR
        getNumErrores = erroresTotales(Tipo)
    End Function
End Class
