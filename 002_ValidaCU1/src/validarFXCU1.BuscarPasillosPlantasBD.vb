' Walks a folder tree of DXF/ASC pairs and photos, validating each pair and checking photo names
' and EXIF data, and also offers a corridor check on a parcel polygon and a lookup that fetches a
' stored FXCC to read one value from its ASC. BUSCARfxcU1 recurses depth-first into subfolders
' before handling the current folder's own files. It shares contador, sw and recintoFXCU1 by
' reference across the recursion, so numbering, logging and collected outlines build up over the
' whole tree. Problems found in the walk are logged through GenLog rather than raised, and a False
' from any recursive call stops the rest of the walk. compruebaPlantasBD gets the ASC either from
' the Oracle document store when G_Paquete is set or from a zipped download otherwise, and clears
' its temporary UNZIP folder after reading.
Option Strict Off
Option Explicit On
Imports System.Math
Imports CatObjects
Imports System.Data
Imports ADOCAT
Imports System.IO
Imports System.IO.Compression
Partial Public Class validarFXCU1

    ''' <summary>
    ''' Returns True once this folder and all its subfolders are handled, and False (the default)
    ''' when an exception reaches the Catch or a subfolder call fails, so each caller up the
    ''' recursion stops too. LonDir is the number of leading characters stripped from
    ''' DirectorioInicio for the summary path, and leaving fechaINI as Nothing turns the date filter
    ''' off.
    ''' </summary>
    Private Function BUSCARfxcU1(ByRef DirectorioInicio As String, ByRef LonDir As Integer, ByRef sw As StreamWriter, ByRef DirTmp As String,
                                 ByRef EstrucDir As Boolean, ByRef ComprobarTopologia As Boolean, ByRef contador As Integer, ByRef soloEsenciales As Boolean,
                                 ByRef noValidarDXF As Boolean, ByRef SoloPlantaGeneral As Boolean, ByRef recintoFXCU1 As DataTable, ByRef generarKML As Boolean,
                                 ByRef generarASC As Boolean, ByRef restoDatos As CatObjects.Strings, ByRef procesarMasivo As Boolean, Optional ByRef fechaINI As Date = Nothing,
                                 Optional ByRef FechaFin As Date = Nothing, Optional ByVal comprobarPG As Boolean = False) As Boolean
        Try
            Dim Subdirectorios As String()
            Dim Archivos As String()
            Dim dir As String, dirSinruta As String, prefAsc As String
            Dim I As Integer
            Dim I2 As Integer
            Dim nArchivos As Integer
            Dim numDxf As Integer, numASC As Integer
            Dim t As Long
            Dim dirCompletoFich As String 'Guarda el directorio con el fichero en cada momonto

            'Llamada recursiva
            'Ordenamos la ruta con una '\'
            If Right(DirectorioInicio, 1) <> "\" Then DirectorioInicio = DirectorioInicio & "\"
            'miro si hay directorios o subdirectorios
            RecorreDirectorio(DirectorioInicio, Subdirectorios, Archivos, "*.*")
            ' Subdirectorios and Archivos are read from index 1, so UBound equals the number of
            ' entries and 0 means none.
            t = UBound(Subdirectorios)
            For I = 1 To t
                'Busca Recursivamente
                dir = Subdirectorios(I)
                ' dir keeps its case (a folder's name must be given as it is on a case-sensitive
                ' file system); HISTORIA folders are skipped whatever their case.
                If UCase(dir) <> "HISTORIA" Then
                    ' Every state parameter is passed on so the counter, the log and the table
                    ' keep building up, and the call gives its own path a trailing backslash.
                    If Not BUSCARfxcU1(DirectorioInicio & dir, LonDir, sw, DirTmp, EstrucDir, ComprobarTopologia, contador, soloEsenciales, noValidarDXF, SoloPlantaGeneral, recintoFXCU1, generarKML, generarASC, restoDatos, procesarMasivo, fechaINI, FechaFin, comprobarPG) Then
                        Exit Function
                    End If
                End If

            Next

            ' An empty folder is only logged; the walk carries on and returns True for it.
            If UBound(Subdirectorios) = 0 And UBound(Archivos) = 0 Then GenLog(sw, ListaDeErrores.ER_DirVacio, "El directorio '" & DirectorioInicio & "' viene vacío", "") 'hay directorio pero esta vacio

            t = UBound(Archivos)
            nArchivos = t
            'miro la estructura de hay varios ASC o varios DXF
            If EstrucDir Then
                ' With EstrucDir each folder is expected to hold at most one ASC and one DXF;
                ' extra files are logged, but every pair is still processed below.
                If t > 0 Then
                    numASC = 0 : numDxf = 0
                    For I = 1 To nArchivos
                        dirCompletoFich = Archivos(I)
                        If UCase(GetExtension(dirCompletoFich)) = "ASC" Then
                            numASC += 1
                        End If
                        If UCase(GetExtension(dirCompletoFich)) = "DXF" Then
                            numDxf += 1
                        End If
                    Next
                    If numASC > 1 Then GenLog(sw, ListaDeErrores.ER_MalaEstructuraDirectorio, "El directorio trae más de un ASC", DirectorioInicio)
                    If numDxf > 1 Then GenLog(sw, ListaDeErrores.ER_MalaEstructuraDirectorio, "El directorio trae más de un DXF", DirectorioInicio)
                End If
            End If

            For I = 1 To nArchivos
                dirCompletoFich = Archivos(I) 'guarda la ruta completa del archivo
                ' Each DXF is paired with an ASC of the same base name from the same listing,
                ' compared in upper case, so Obra.dxf pairs with obra.asc.
                If UCase(Right(dirCompletoFich, 3)) = "DXF" Then
                    Dim tieneASC As Boolean = False
                    ' generadoASC ends True when a matching ASC already exists or crearAsc
                    ' succeeds, and only then is the pair validated.
                    Dim generadoASC As Boolean = False
                    prefAsc = UCase(NoExten(dirCompletoFich))
                    For I2 = 1 To nArchivos
                        If prefAsc & ".ASC" = UCase(Archivos(I2)) Then
                            generadoASC = True
                            tieneASC = True
                            Exit For
                        End If
                    Next
                    If Not tieneASC Then
                        ' With generarASC a missing ASC is built from the DXF; otherwise the DXF
                        ' is reported as lacking its pair and is summarised without validation.
                        If generarASC Then
                            If crearAsc(dirCompletoFich, DirectorioInicio, restoDatos, sw) = False Then
                                GenLog(sw, ListaDeErrores.ER_CreacionASC, "No se ha podido crear el ASC asociado a " & dirCompletoFich, "")
                            Else
                                GenLog(sw, ListaDeErrores.ER_Informacion, "Se ha generado correctamente el ASC asociado a " & dirCompletoFich, "")
                                generadoASC = True
                            End If
                        Else
                            GenLog(sw, ListaDeErrores.ER_FaltaFichero, "Falta el fichero " & NoExten(dirCompletoFich) & ".dxf o su correspondiente .asc ", "")
                            GenResumenFichero(DirTmp, DirectorioInicio, NoExten(dirCompletoFich) & ".dxf")
                        End If
                    End If
                    If generadoASC Then
                        'aqui lanzar el validar ficheros.
                        Dim dentroPeriodo As Boolean = True
                        ' Comparing a Date with Nothing tests it against the default date, so the
                        ' filter applies only when a start date was passed. The range is
                        ' inclusive: a DXF dated exactly fechaINI or FechaFin is kept.
                        If fechaINI <> Nothing Then 'significa que se buscan fechas
                            Dim dummy As DateTime
                            Dim fechaDXF As DateTime
                            getFechasFichero(DirectorioInicio & prefAsc & ".DXF", dummy, dummy, fechaDXF)
                            If fechaDXF < fechaINI Or fechaDXF > FechaFin Then
                                dentroPeriodo = False
                            End If
                        End If
                        If dentroPeriodo Then
                            ' contador numbers the validated pairs across the whole tree, not per
                            ' folder.
                            contador = contador + 1
                            'inicializar array Errores
                            Dim q As Integer
                            ' The counters in listaErrores are reset so each pair's error counts
                            ' start from zero before Validar runs.
                            For q = 0 To UBound(listaErrores)
                                listaErrores(q).contador = 0
                            Next
                            frmPaciencia.lblArriba.Text = "Procesando los ficheros:"
                            frmPaciencia.lblAbajo.Text = prefAsc & ".asc y " & prefAsc & ".dxf"
                            frmPaciencia.Refresh()
                            ' The pair's ASC data is loaded before Validar is called with the same
                            ' folder and prefix.
                            getDatosASC(DirectorioInicio & prefAsc)
                            Dim fila As DataRow = recintoFXCU1.NewRow
                            Validar(contador, sw, prefAsc, DirectorioInicio, DirTmp, EstrucDir, ComprobarTopologia, soloEsenciales, noValidarDXF, SoloPlantaGeneral, fila, generarKML, procesarMasivo, comprobarPG, restoDatos)
                            ' RUTA is set after Validar has filled the row, which joins the table
                            ' (one row a geometry) when Validar found the outline.
                            fila("RUTA") = DirectorioInicio & prefAsc & ".DXF"
                            If Not IsDBNull(fila("SHAPE")) Then recintoFXCU1.Rows.Add(fila)
                            ' The bar advances by 5 per pair and wraps to Minimum instead of
                            ' overflowing; for example, with Maximum 100 and Value 97, 97+5
                            ' exceeds 100, so it resets.
                            If frmPaciencia.ProgressBar1.Value + 5 > frmPaciencia.ProgressBar1.Maximum Then
                                frmPaciencia.ProgressBar1.Value = frmPaciencia.ProgressBar1.Minimum
                            Else
                                frmPaciencia.ProgressBar1.Value = frmPaciencia.ProgressBar1.Value + 5
                            End If
                            ' Strips the first LonDir characters to record the folder relative to
                            ' the root; for example, LonDir 9 with DirectorioInicio "C:\datos\A\"
                            ' gives "A\".
                            GenResumenFichero(DirTmp, Right(DirectorioInicio, Len(DirectorioInicio) - LonDir), prefAsc & ".dxf")
                        End If
                    Else
                        ' Reached only when no ASC existed and none was generated.
                        GenLog(sw, ListaDeErrores.ER_noASC, "El DXF no trae ASC y no se procesa", DirectorioInicio & prefAsc)
                    End If
                ElseIf UCase(Right(dirCompletoFich, 4)) = "JPEG" Then
                    ' JPEG files are only reported; their names are not checked and their EXIF is
                    ' not read.
                    GenLog(sw, ListaDeErrores.ER_FotoNoConformeANorma, "La extensión de las fotografías debe ser JPG y no JPEG " & dirCompletoFich, DirectorioInicio & prefAsc)
                ElseIf UCase(Right(dirCompletoFich, 3)) = "JPG" Then
                    Dim foto As String = dirCompletoFich
                    Dim cabecera7, cabeceraSinFechas As String
                    Dim dummy1 As Object = DirectorioInicio
                    ' dameRefCatDir takes an Object ByRef, so the folder is passed through a
                    ' temporary and copied back, while dirSinruta receives the name that photo
                    ' names are checked against.
                    dameRefCatDir(dummy1, dirSinruta)
                    DirectorioInicio = dummy1
                    If dirSinruta = "" Then
                        GenLog(sw, ListaDeErrores.ER_FotoNoConformeANorma, "El directorio del FXCC no es correcto, y no se pueden validar las fotos", DirectorioInicio & prefAsc)
                    Else
                        ' The expected prefix pieces are the first seven and last seven characters
                        ' of that name; for example, "AAAAAAABBBBBBB" gives "AAAAAAA" and
                        ' "BBBBBBB".
                        cabecera7 = Left(dirSinruta, 7)
                        cabeceraSinFechas = Right(dirSinruta, 7)
                        Dim fea As Boolean = False
                        foto = UCase(foto)
                        Dim fotoSin As String = NoExten(foto)
                        ' Names longer than 14 characters without extension are judged by a coded
                        ' tag, and names of 14 or fewer must match one of three fixed forms.
                        If Len(fotoSin) > 14 Then  'porque cabe la posibilidad de que me metan un JPG con una desestimación
                            ' Names of 15 to 19 characters fall to the Else and are always
                            ' non-conforming.
                            If Len(fotoSin) > 19 Then 'es como Foto numerada por estacion
                                'si tiene todo el prefijo con
                                Dim desc As String = Mid(fotoSin, 15, 6)
                                ' desc is cut from the name itself, so this test really checks
                                ' that the first 14 characters equal the two seven-character
                                ' pieces; for example, AAAAAAABBBBBBB_FOTO_1.JPG passes it.
                                If Left(fotoSin, 20) <> cabecera7 & cabeceraSinFechas & desc Then fea = True
                                ' Only the listed six-character tags are accepted, and any other
                                ' tag marks the photo as non-conforming.
                                Select Case desc
                                    Case "_SCAN_", "_FOTO_", "_DHOR_", "_CTGC_", "_INFO_"
                                        'de momento no comento nada. Estos ocupan 14 caracteres tambien
                                    Case "_CFOB_"
                                    Case "_PLAN_"
                                    Case "_VALO_", "_EPRO_", "_SJUD_"
                                    Case Else
                                        fea = True
                                End Select
                            Else
                                'mete la cabecera porque es una foto real
                                fea = True
                            End If
                        Else  '14 CARACTERES...puede ser un escáner, Pendiente de Valoracion, desestimación, SGM, sgm-res, seg-plano, ....
                            ' The accepted short forms are the full 14-character prefix, only the
                            ' first seven characters, or only the last five characters of the
                            ' second piece, each followed by .JPG. Since foto was uppercased, a
                            ' lowercase .jpg still matches, and any other length fails.
                            Select Case Len(NoExten(foto))
                                Case 14
                                    '"1234567_123456"
                                    If foto <> cabecera7 & cabeceraSinFechas & ".JPG" Then fea = True
                                Case 7
                                    '"_SCAN_"
                                    If foto <> cabecera7 & ".JPG" Then fea = True
                                Case 5
                                    '"_SGM_" ó "_PROS_" ó "_COGC_"
                                    If foto <> Right(cabeceraSinFechas, 5) & ".JPG" Then fea = True
                                Case Else
                                    fea = True
                            End Select
                        End If
                        If fea Then
                            GenLog(sw, ListaDeErrores.ER_FotoNoConformeANorma, "El FXCC trae fotos no conformes a norma: " & foto, DirectorioInicio & dirSinruta)
                        Else
                            Dim directorioRaizRef As String = FileName(NoExten(foto)) 'cojo el directorio raiz
                            ' An exception while reading EXIF goes to the Catch, which ends the
                            ' walk.
                            Dim objExif As New ExifWorks(DirectorioInicio & foto)
                            Try
                                ' An empty GPSDatum counts as missing GPS data and is logged, but
                                ' the walk continues.
                                If objExif.GPSDatum = "" Then
                                    GenLog(sw, ListaDeErrores.ER_FotoSinExif, "El FXCC trae fotos sin cabecera EXIF, o con cabecera EXIT sin datos GPS: " & foto, DirectorioInicio & dirSinruta)
                                End If
                            Finally
                                objExif.Dispose()
                            End Try
                        End If
                    End If
                End If
            Next

            ' Reached only when every file in this folder was handled without an exception.
            BUSCARfxcU1 = True
            Exit Function
        Catch ex As Exception
            ' The function then returns False by default, and every recursive caller exits in
            ' turn.
            GenLog(sw, ListaDeErrores.ER_DePrograma, "BuscarFxCu1: " & ex.Message, "")
        End Try
    End Function
    ''' <summary>
    ''' Returns True when offsetting the parcel polygon by -0.2 splits it into more parts than it
    ''' had, which signals a narrow corridor or neck, and each neck is logged at its centroid. It
    ''' returns False for a Nothing polygon, when there is no split, or whenever an exception
    ''' occurs, even after the split was found.
    ''' </summary>
    Public Function HayPasillos(ByRef PoligonoParcelas As Polygon, ByRef sw As StreamWriter, ByRef nombreResumido As String) As Boolean
        Try
            'Expandiendo o contrayendo me doy cuenta. 
            HayPasillos = False
            If PoligonoParcelas Is Nothing = False Then
                Dim partesPol As Integer = PoligonoParcelas.Parts.Count
                ' Two offsets of the input are made: 0.1 for the comparison shape and -0.2 for the
                ' split test. The last two arguments are the same in all three PoliExpand calls.
                Dim polMasPeq = GeomShapeLib.PoliExpand(ClipType.ctIntersection, 0.1, ShapeTypeConstants.moShapeTypePolygon, PoligonoParcelas, 0.001, 0.00005)
                Dim polExpand = GeomShapeLib.PoliExpand(ClipType.ctIntersection, -0.2, ShapeTypeConstants.moShapeTypePolygon, PoligonoParcelas, 0.001, 0.00005)
                If polExpand.Parts.Count > partesPol Then
                    HayPasillos = True
                    ' Offsetting the split result by 0.3 gives a net 0.1 (-0.2 + 0.3), the same as
                    ' polMasPeq, so their difference keeps only the pieces lost while shrinking:
                    ' the necks.
                    Dim polExpand2 = GeomShapeLib.PoliExpand(ClipType.ctIntersection, 0.3, ShapeTypeConstants.moShapeTypePolygon, polExpand, 0.001, 0.00005) 'hay pasillos
                    Dim polDiferencia = GeomShapeLib.DiferenciaPoligonos(polMasPeq, polExpand2, 1)
                    ' A Nothing difference is turned into an exception so that the Catch returns
                    ' False.
                    If polDiferencia Is Nothing Then Throw New Exception("ERROR: polDiferencia es Nothing")
                    For Each pol As Polygon In polDiferencia
                        Dim cen = GeomShapeLib.CentroideRapido(pol, 0.01)
                        GenLog(sw, ListaDeErrores.ER_Pasillo, nombreResumido & "Se han encontrado Pasillos o Estrangulamientos en coordenadas X: " & cen.X & " - Y: " & cen.Y, "")
                    Next
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' No return type is declared, so the result is an Object. It is True or False for whether the
    ''' refCat ASC was found, or Nothing when the folder can't be made, a download or unzip fails,
    ''' or an exception occurs. tienePlantasS is set only when that ASC is found and read.
    ''' </summary>
    Private Function compruebaPlantasBD(ByRef sw As StreamWriter, ByVal refCat As String, ByVal elemento As String, ByRef tienePlantasS As Boolean, Optional restoDatos As CatObjects.Strings = Nothing)
        Dim fichCons As FileStream
        Try
            Dim rutaZip As String
            Dim rutaTrab As String
            Dim datos() As Byte

            ' Everything is staged under UNZIP in the temp folder, which is deleted again once
            ' read.
            rutaTrab = GetDirTemp() & "UNZIP\"
            System.IO.Directory.CreateDirectory(rutaTrab)

            '3-Descargar el FXCC desde la SEDE
            If Not System.IO.Directory.Exists(rutaTrab) Then
                GenLog(sw, ListaDeErrores.ER_DescargaFXCCSede, " No se ha podido descargar el FXCC de la SEDE, bien porque no hay conexión, o bien porque no existe en la SEDE", elemento)
            Else
                If G_Paquete IsNot Nothing Then
                    Dim dt As New DataTable
                    ' refCat needs at least 14 characters, since its first seven and next seven
                    ' are passed separately. This branch also needs restoDatos supplied, because
                    ' its last entry is passed. A failed call throws into the Catch.
                    If Not EjecutaProcedimientoOracleNetDT(G_Paquete.ODBCCartoConnector, "SIGCA2_FXCC.LISTADOCUMENTOS", 4, 1, dt, G_Paquete.Delegacion, restoDatos(restoDatos.Count - 1), refCat.Substring(0, 7), refCat.Substring(7, 7)) Then Throw New Exception

                    Dim dir As String = ""
                    dir = rutaTrab & refCat & "\"
                    If Not System.IO.Directory.Exists(dir) Then System.IO.Directory.CreateDirectory(dir)
                    For Each unFichero As DataRow In dt.Rows
                        ' Only DXF and ASC documents are written, each as Nombre.Extension in a
                        ' folder named after refCat, and each file's last-write time is set to its
                        ' FECHA_EDICION.
                        If unFichero("Extension") = "DXF" Or unFichero("Extension") = "ASC" Then
                            Dim cachos() As Byte
                            cachos = Accesorios.localGetBytesDocumento(unFichero("nombre"), unFichero("ninterno"))
                            fichCons = New FileStream(dir & unFichero("Nombre") & "." & unFichero("Extension"), FileMode.Create, FileAccess.Write)
                            Using fichCons ' No es necesario acabar con FileStream o con formatter: se cierran automáticamente
                                fichCons.Write(cachos, 0, cachos.Length)
                                fichCons.Close()
                                fichCons.Dispose()
                            End Using
                            System.IO.File.SetLastWriteTime(dir & unFichero("Nombre") & "." & unFichero("Extension"), CDate(unFichero("FECHA_EDICION")))
                        End If
                    Next
                Else
                    ' Without a package connection the FXCC is fetched over HTTP as a zip, with
                    ' the reference in the query string.
                    datos = DownloadDataBytes(modFXCC.DireccionSede() & "FXCC/DescargaFXCC.aspx?refcat=" & refCat & "&clave=CLAVE_SERVICIO_PLACEHOLDER", "GET")
                    If datos Is Nothing Then
                        GenLog(sw, ListaDeErrores.ER_DescargaFXCCSede, " No se ha podido descargar el FXCC de la SEDE, bien porque no hay conexión, o bien porque no existe en la SEDE", elemento)
                        Exit Function
                    End If
                    rutaZip = rutaTrab & "\borrar.zip"
                    If datos IsNot Nothing Then ' Y DECIR si está bien o no del todo.
                        ' Responses of 89 bytes or fewer are treated as a failed download, and
                        ' nothing is written.
                        If datos.Length <> 0 And datos.Length > 89 Then
                            fichCons = New FileStream(rutaZip, FileMode.Create, FileAccess.Write)
                            fichCons.Write(datos, 0, datos.Length)
                            fichCons.Close()
                            fichCons.Dispose()
                        Else
                            GenLog(sw, ListaDeErrores.ER_DescargaFXCCSede, " No se ha podido descargar el FXCC de la SEDE, bien porque no hay conexión, o bien porque no existe en la SEDE", elemento)
                            Exit Function
                        End If
                        Dim formatter As ZipUtilsNET : formatter = New ZipUtilsNET(rutaZip)
                        Try
                            ' The check below looks for a folder named after refCat under
                            ' rutaTrab, so the unzipped files must land there.
                            formatter.UnzipToDirectory(rutaTrab)
                            formatter.Dispose()
                        Catch ex As Exception
                            GenLog(sw, ListaDeErrores.ER_DescargaFXCCSede, " No se ha podido descargar el FXCC de la SEDE, bien porque no hay conexión, o bien porque no existe en la SEDE", elemento)
                            If formatter IsNot Nothing Then formatter.Dispose()
                            Exit Function ' Para que pasa a validar lo que tiene de FXCC anterior.
                        End Try
                    End If
                End If
                '4-Si hay plantas “S” quitar el flag
                Dim esta As Boolean = False
                ' Both sources should leave files in rutaTrab\refCat; if that folder is missing,
                ' the result is False.
                If System.IO.Directory.Exists(rutaTrab & "\" & refCat) Then
                    For Each fich In System.IO.Directory.GetFiles(rutaTrab & "\" & refCat)
                        ' The file name is uppercased but refCat is not, so refCat must be passed
                        ' in upper case to match.
                        If UCase(FileName(fich)) = refCat & ".ASC" Then
                            esta = True
                            Dim sR As New StreamReader(fich)
                            Try
                                Dim refe, cadena2 As String
                                ' The first 26 values read by LeeAsc are skipped as header. The
                                ' 27th decides tienePlantasS: Val above zero sets it True, and
                                ' zero or non-numeric text sets it False.
                                For I = 1 To 26 'me salto la cabecera.
                                    Dim x = 1
                                    LeeAsc(sR, x, refe)
                                Next
                                Dim x1 = 1
                                LeeAsc(sR, x1, cadena2)
                                tienePlantasS = (Val(cadena2) > 0) 'si hay 0 no pasa la ley
                            Finally
                                sR.Close()
                                sR.Dispose()
                            End Try
                            Exit For
                        End If
                    Next
                    ' Directory.Delete without recursion needs each folder empty, so its files are
                    ' deleted first, and a leftover subfolder throws into the Catch.
                    For Each fich In System.IO.Directory.GetFiles(rutaTrab)
                        File.Delete(fich)
                    Next
                    For Each fich In System.IO.Directory.GetFiles(rutaTrab & "\" & refCat)
                        File.Delete(fich)
                    Next
                    System.IO.Directory.Delete(rutaTrab & "\" & refCat)
                    System.IO.Directory.Delete(rutaTrab)
                Else
                    For Each fich In System.IO.Directory.GetFiles(rutaTrab)
                        File.Delete(fich)
                    Next
                    System.IO.Directory.Delete(rutaTrab)
                End If

                compruebaPlantasBD = esta
            End If
        Catch ex As Exception
            ShowError("compruebaPlantasBD", ex, False)
        Finally
            ' Releases the stream if an exception struck while a file was open; otherwise the
            ' stream is closed again here, which FileStream allows.
            If fichCons IsNot Nothing Then
                fichCons.Close()
                fichCons.Dispose()
            End If
        End Try

    End Function
End Class
