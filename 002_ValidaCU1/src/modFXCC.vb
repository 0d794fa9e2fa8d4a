' Moves cadastral FXCC parcel files between disk, a download service and the SIGCA2_FXCC database
' procedures. DXF drawings are rewritten pair by pair (group-code line, value line), with each
' planar coordinate passed through lHelmert. Files come in as a zip from the download service or
' as gzip blobs listed in a DataTable, and go out through GuardaDocumento, which all storing paths
' share. A folder upload checks an ASC/DXF pair against the parcel, builds a summary table,
' applies a rule for ASCs without floors, and inserts each row through insertarFicheroFXCCExp.
' Copies to disk first archive the previous file into a Historia subfolder, tagged with a yyyymmdd
' number.
Imports System.IO
Imports System.IO.Compression
Imports CatObjects

Public Module modFXCC

    ''' <summary>
    ''' Copies a DXF from EntradaFXCU1, or from bytes when given (the path is then not opened), into
    ''' salidaFXCU1, transforming every X/Y pair it recognises. The output folder is created if
    ''' needed and any existing output file is deleted first. Output uses code page 1252. Any
    ''' exception returns False.
    ''' </summary>
    Public Function georeferenciarDXF(EntradaFXCU1 As String, salidaFXCU1 As String, lHelmert As Helmert, Optional ByVal bytes As Byte() = Nothing) As Boolean
        Try

            ' Dir returns an empty string when the folder is missing, so the folder exists before
            ' the writer opens the output file.
            If Dir(dirName(salidaFXCU1), FileAttribute.Directory) = "" Then System.IO.Directory.CreateDirectory(dirName(salidaFXCU1))
            If My.Computer.FileSystem.FileExists(salidaFXCU1) Then My.Computer.FileSystem.DeleteFile(salidaFXCU1)
            Dim sr As System.IO.StreamReader
            If bytes Is Nothing Then
                sr = New System.IO.StreamReader(EntradaFXCU1)
            Else
                Dim outputStream As New System.IO.MemoryStream(bytes, False)
                sr = New System.IO.StreamReader(outputStream)
            End If
            Dim sw As New System.IO.StreamWriter(salidaFXCU1, False, System.Text.Encoding.GetEncoding(1252))

            ' Each point holds the last X read for codes 10 to 13. It is completed and transformed
            ' only when the matching Y code (20 to 23) arrives, so an X must come before its Y in
            ' the input.
            Dim originalPoint As New CatObjects.Point
            Dim originalPoint11 As New CatObjects.Point
            Dim originalPoint12 As New CatObjects.Point
            Dim originalPoint13 As New CatObjects.Point

            'vamos copiando líneas a donde toca y pasando coordenadas al sist oficial
            Dim a = ReadCodes(sr)
            ' First phase: copy everything before the ENTITIES section. The inner loop stops at a
            ' 0/SECTION pair or an EOF value. Codes go through Val, so "  0" and "0" both count as
            ' 0.
            Do
                Do While (Val(a(0)) <> 0 Or a(1) <> "SECTION") And a(1) <> "EOF"
                    sw.WriteLine(a(0))
                    sw.WriteLine(a(1))

                    ' a la búsqueda del MIN y MAX que hay en la cabecera
                    If a(0) = "  9" Then
                        ' $EXTMIN and $EXTMAX are transformed only when the next two pairs are
                        ' codes 10 and 20. Otherwise the four lines are copied unchanged. A
                        ' following 30 (Z) pair is copied untouched by the next loop pass.
                        If a(1) = "$EXTMIN" Or a(1) = "$EXTMAX" Then
                            Dim aux = ReadCodes(sr)
                            Dim aux2 = ReadCodes(sr)
                            ' These codes are matched as exact strings, right-aligned to three
                            ' characters, so a file that pads codes differently takes the copy
                            ' branch.
                            If aux(0) <> " 10" Or aux2(0) <> " 20" Then
                                sw.WriteLine(aux(0))
                                sw.WriteLine(aux(1))
                                sw.WriteLine(aux2(0))
                                sw.WriteLine(aux2(1))
                            Else
                                Dim ori As New CatObjects.Point
                                ori.X = Val(aux(1))
                                ori.Y = Val(aux2(1))
                                Dim dst As CatObjects.Point = lHelmert.Transform(ori)
                                sw.WriteLine(" 10")
                                ' Converting a Double to a String follows the current culture. The
                                ' Replace turns a decimal comma into the dot DXF needs, e.g.
                                ' 432100,25 becomes 432100.25.
                                sw.WriteLine(Replace(dst.X, ",", "."))
                                sw.WriteLine(" 20")
                                sw.WriteLine(Replace(dst.Y, ",", "."))
                            End If
                        End If

                    End If

                    a = ReadCodes(sr)
                Loop
                ' EOF inside the header ends both phases. The entity loop then does nothing, and
                ' the trailer is written at the end.
                If a(1) = "EOF" Then Exit Do

                ' Writes the 0/SECTION pair, then reads the pair that names the section.
                sw.WriteLine(a(0))
                sw.WriteLine(a(1))
                a = ReadCodes(sr)

                ' On EOF or on the 2/ENTITIES pair, the loop ends with that pair still unwritten.
                ' For ENTITIES, Case Else below writes it as its first step; EOF is written by the
                ' trailer.
                If a(1) = "EOF" Then Exit Do
                'es la línea posterior a la que marca el inicio de sección
                If Val(a(0)) = 2 And a(1) = "ENTITIES" Then Exit Do

                ' A section other than ENTITIES has its name pair copied, and scanning continues
                ' from the next pair.
                sw.WriteLine(a(0))
                sw.WriteLine(a(1))
                a = ReadCodes(sr)
            Loop


            ' pasamos las coordenadas de las entidades
            Do While a(1) <> "EOF"
                ' Second phase: codes 10 to 13 store an X, and codes 20 to 23 complete the point
                ' and write both transformed coordinates. Everything else, including Z codes 30 to
                ' 33 and any non-numeric code (Val gives 0), is copied as read.
                Select Case (Val(a(0)))
                    Case 10
                        originalPoint.X = Val(a(1))
                    Case 11
                        originalPoint11.X = Val(a(1))
                    Case 12
                        originalPoint12.X = Val(a(1))
                    Case 13
                        originalPoint13.X = Val(a(1))
                    Case 20
                        originalPoint.Y = Val(a(1))
                        ' Output codes are always written with the " 10"/" 20" style padding,
                        ' whatever padding the input used.
                        Dim ConvertPoint As CatObjects.Point = lHelmert.Transform(originalPoint)
                        sw.WriteLine(" 10")
                        sw.WriteLine(Replace(ConvertPoint.X, ",", "."))
                        sw.WriteLine(" 20")
                        sw.WriteLine(Replace(ConvertPoint.Y, ",", "."))
                    Case 21
                        originalPoint11.Y = Val(a(1))
                        Dim ConvertPoint11 As CatObjects.Point = lHelmert.Transform(originalPoint11)
                        sw.WriteLine(" 11")
                        sw.WriteLine(Replace(ConvertPoint11.X, ",", "."))
                        sw.WriteLine(" 21")
                        sw.WriteLine(Replace(ConvertPoint11.Y, ",", "."))
                    Case 22
                        originalPoint12.Y = Val(a(1))
                        Dim ConvertPoint12 As CatObjects.Point = lHelmert.Transform(originalPoint12)
                        sw.WriteLine(" 12")
                        sw.WriteLine(Replace(ConvertPoint12.X, ",", "."))
                        sw.WriteLine(" 22")
                        sw.WriteLine(Replace(ConvertPoint12.Y, ",", "."))
                    Case 23
                        originalPoint13.Y = Val(a(1))
                        Dim ConvertPoint13 As CatObjects.Point = lHelmert.Transform(originalPoint13)
                        sw.WriteLine(" 13")
                        sw.WriteLine(Replace(ConvertPoint13.X, ",", "."))
                        sw.WriteLine(" 23")
                        sw.WriteLine(Replace(ConvertPoint13.Y, ",", "."))
                    Case Else
                        sw.WriteLine(a(0))
                        sw.WriteLine(a(1))
                End Select
                a = ReadCodes(sr)
            Loop


            ' Both loops stop on the EOF pair without writing it, so the trailer is written here
            ' exactly once.
            sw.WriteLine("  0")
            sw.WriteLine("EOF")
            sr.Close()
            sw.Close()

            Return True

        Catch ex As Exception


            Return False

        End Try
    End Function

    ''' <summary>
    ''' Reads one group-code line and its value line. Callers treat element 0 as the code and
    ''' element 1 as the value. At end of stream, ReadLine gives Nothing for the missing lines.
    ''' </summary>
    Private Function ReadCodes(ByRef sr As System.IO.StreamReader) As Object
        Dim LeerLinea1 = sr.ReadLine

        Dim LeerLinea2 = sr.ReadLine

        Return {LeerLinea1, LeerLinea2}

    End Function

    ''' <summary>
    ''' Copies Fichero into Dirdestino\Historia as name-FechaNum.extension; e.g. plano.asc with
    ''' FechaNum N becomes plano-N.asc. It returns True, without copying, when there is no source in
    ''' Dirdestino (checked only when ComprobadoExisteOrigen is False), when Fichero already sits in
    ''' a HISTORIA folder, or when a copy with that FechaNum exists. It returns False, with Motivo
    ''' set, only on an exception.
    ''' </summary>
    Public Function MandarCu1AHistoria(ByVal Fichero As String, ByVal Dirdestino As String, ByVal FechaNum As Integer, ByVal ComprobadoExisteOrigen As Boolean, ByRef Motivo As String) As Boolean
        Dim Destino As String
        Try

            If Not ComprobadoExisteOrigen Then
                'comprobamos que efectivamente hay algo que copiar a la historia
                If Not System.IO.File.Exists(Dirdestino & "\" & FileName(Fichero)) Then Return True
            End If
            'Compruebo que no estemos ya en Historia
            If UCase(Right(dirName(Fichero), 9)) = "\HISTORIA" Then
                ' Only the last nine characters of the upper-cased folder are compared, so a
                ' folder ending in \Historia is caught in any letter case.
                Motivo = "No se manda a la historia el fichero " + Fichero + " porque su directorio se llama HISTORIA."
                Return True
            End If
            Dim aux As String = Dirdestino & "\Historia"
            If Not System.IO.Directory.Exists(aux) Then
                System.IO.Directory.CreateDirectory(aux)
            End If
            Destino = aux & "\" & NoExten(FileName(Fichero)) & "-" & Trim(FechaNum) & "." & GetExtension(Fichero)
            ' An existing archive copy for this FechaNum is kept, so at most one copy per day
            ' number is stored; File.Copy without overwrite would otherwise throw.
            If System.IO.File.Exists(Destino) Then Return True
            System.IO.File.Copy(Fichero, Destino)
            Motivo = "Se manda a la historia el fichero " + Destino
            Return True
        Catch ex As Exception
            Motivo = "Error al mandar a la historia el fichero " + Destino & " : " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The download service's address: the setting DireccionSede (Sigca, Settings), the Sede's by
    ''' default.
    ''' </summary>
    Public Function DireccionSede() As String
        Return General.GetSetting("Sigca", "Settings", "DireccionSede", "https://www.sedecatastro.gob.es/Cartografia/")
    End Function

    ''' <summary>
    ''' Downloads a zip for refCat from the address given by DireccionSede and unpacks it into
    ''' rutaDestino. conPlantas picks the FXCC download page; otherwise GeneraFXCU1.aspx is used.
    ''' With no declared return type it returns Object: True on success, False on a missing
    ''' reference folder or an exception, and Nothing after the two Exit Function branches, which
    ''' set motivoError.
    ''' </summary>
    Public Function descargaFXCCDeLaSede(ByVal refCat As String, ByVal rutaDestino As String, ByVal conPlantas As Boolean, ByRef motivoError As String)

        Try
            Dim bytes As Byte()

            If conPlantas Then
                bytes = DownloadDataBytes(DireccionSede() & "FXCC/DescargaFXCC.aspx?refcat=" & refCat & "&clave=CLAVE_SEDE_PLACEHOLDER", "GET")

            Else
                bytes = DownloadDataBytes(DireccionSede() & "GeneraFXCU1.aspx?refcat=" & refCat & "&clave=CLAVE_SEDE_PLACEHOLDER", "GET")
            End If


            ' A Nothing result and an empty array both mean nothing was downloaded, and both get
            ' the same message.
            If bytes Is Nothing Then
                motivoError = " No se ha podido descargar el FXCC de la SEDE, probablemente no haya conexión o el servicio de la SEDE esté caido"
                Exit Function
            End If
            ' The zip is staged as borrar.zip inside the target folder and deleted after
            ' extraction on both remaining exits.
            Dim rutaBorrar = rutaDestino & "\borrar.zip"
            If Not bytes.Length = 0 Then
                Dim downloadedFile As New FileStream(rutaBorrar, FileMode.Create, FileAccess.Write)
                downloadedFile.Write(bytes, 0, bytes.Length)
                downloadedFile.Close()
            Else
                motivoError = " No se ha podido descargar el FXCC de la SEDE, probablemente no haya conexión o el servicio de la SEDE esté caido"
                Exit Function

            End If

            ' ExtractToDirectory throws if an extracted file already exists, which ends in the
            ' catch and returns False.
            ZipFile.ExtractToDirectory(rutaBorrar, rutaDestino)
            ' The folder checked is rutaDestino followed directly by refCat, with no separator
            ' added here.
            If Not Directory.Exists(rutaDestino & refCat) Then
                motivoError = " No existe la REFCat en la SEDE"
                System.IO.File.Delete(rutaBorrar)
                Return False
            End If
            System.IO.File.Delete(rutaBorrar)
            Return True

        Catch ex As Exception
            Return False

        End Try


    End Function


    ''' <summary>
    ''' Writes each selected document in dtFicheros to disk. Each row needs the columns Ninterno,
    ''' extension, nombre and MODIFICACION. A Nothing or empty table leaves through Exit Try, and
    ''' the function then returns False by default. A failed fetch or decompression returns False at
    ''' once, and files already written stay on disk.
    ''' </summary>
    Public Function descargaFXCCaDisco(ByVal dtFicheros As DataTable, Optional ByVal SubDir As String = "", Optional ByVal Exten As String = "", _
                                       Optional ByVal NoJPG As Boolean = False, Optional ByVal rutaDestino As String = "") As Boolean
        Try
            'Código que descarga los ficheros de la tabla
            If dtFicheros Is Nothing Then Exit Try
            If dtFicheros.Rows.Count = 0 Then Exit Try

            'Descargamos de Oracle a Disco

            Dim directorio As String
            ' rutaDestino is used as given, and file names are appended to it directly, so it must
            ' already end with a separator. The temp branch adds one itself.
            If rutaDestino = "" Then
                directorio = GetDirTemp() & SubDir & "\"
            Else
                directorio = rutaDestino
            End If
            AseguraConexionRed(directorio)

            If Not (System.IO.Directory.Exists(directorio)) Then
                'si no existe, creo el directorio
                If Not CreaDirectorio(directorio) Then
                    MessageBox.Show("No se puede crear el directorio " & directorio, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            End If


            For i = 0 To dtFicheros.Rows.Count - 1

                Dim Ninterno = CStr(dtFicheros.Rows(i).Item("Ninterno"))
                Dim rutaZip As String


                ' Every row is selected when Exten is empty; otherwise only rows whose extension
                ' matches Exten in any letter case. JPG rows are then dropped when NoJPG is set,
                ' even if Exten is JPG.
                Dim GuardaASC As Boolean = False
                If Exten = "" Then
                    GuardaASC = True
                Else
                    If UCase(CStr(dtFicheros.Rows(i).Item("extension"))) = UCase(Exten) Then GuardaASC = True
                End If


                If UCase(CStr(dtFicheros.Rows(i).Item("extension"))) = "JPG" And NoJPG Then GuardaASC = False
                If GuardaASC Then
                    ' CAMPOSOBJETO(0) starts as a byte value and is read back after ABREDOCUMENTO
                    ' as the document's byte array.
                    Dim CAMPOSOBJETO2(0) As Byte
                    Dim CAMPOSOBJETO(1) As Object
                    CAMPOSOBJETO(0) = CAMPOSOBJETO2(0)
                    If EjecutaProcedimientoOracleNet(G_Paquete.ODBCCartoConnector, "SIGCA2_FXCC.ABREDOCUMENTO", 1, 1, CAMPOSOBJETO, Ninterno, CAMPOSOBJETO(0)) Then
                        If CAMPOSOBJETO.Length <> 0 And Not CAMPOSOBJETO Is Nothing Then
                            Dim bArray As Byte() = CType(CAMPOSOBJETO(0), Byte())
                            ' The fetched bytes go to nombre.zip in the target folder; an empty
                            ' array writes no file.
                            rutaZip = directorio & dtFicheros.Rows(i).Item("nombre") & ".zip"
                            If bArray.Length <> 0 Then
                                Dim My_FileStream As New FileStream(rutaZip, FileMode.Create, FileAccess.Write)
                                '  Write the file
                                My_FileStream.Write(bArray, 0, bArray.Length)
                                '  Close the stream
                                My_FileStream.Close()
                            End If
                        End If

                        Dim motivoError As String
                        ' Here the extension is compared as stored, so only upper-case ASC and DXF
                        ' rows are gunzipped. Other rows are written raw under their own
                        ' extension.
                        If dtFicheros.Rows(i).Item("extension") = "ASC" Or dtFicheros.Rows(i).Item("extension") = "DXF" Then
                            'como va comprimido, pierdo la fecha y la marca GZ
                            'Descomprimo el ZIP a ASC/DXF
                            Dim ficheroZIP As String
                            Dim ficheroExtraido As String
                            Dim ficheroRenombrado As String
                            'descomprimo
                            ficheroZIP = Left(rutaZip, Len(rutaZip) - 3) & dtFicheros.Rows(i).Item("EXTENSION")
                            ' Example: rutaZip C:\t\X.zip gives ficheroZIP C:\t\X.ASC. Any earlier
                            ' file with that name is deleted first so the rename below does not
                            ' collide.
                            motivoError = ""
                            BorraFichero(ficheroZIP, motivoError)
                            If Not GzipDescompresion(rutaZip) Then
                                Return False
                            End If
                            ' The decompressed file is taken to be rutaZip without ".zip"
                            ' (C:\t\X). It is renamed to X.ASC in the same folder and then given
                            ' MODIFICACION as its last-write time.
                            ficheroExtraido = Left(rutaZip, Len(rutaZip) - 4)
                            ficheroRenombrado = Left(FileName(rutaZip), Len(FileName(rutaZip)) - 3) & dtFicheros.Rows(i).Item("EXTENSION")
                            My.Computer.FileSystem.RenameFile(ficheroExtraido, ficheroRenombrado)
                            Dim fechaCreacion = CDate(dtFicheros.Rows(i).Item("MODIFICACION"))
                            File.SetLastWriteTime(Left(rutaZip, Len(rutaZip) - 3) & dtFicheros.Rows(i).Item("EXTENSION"), fechaCreacion)
                        Else
                            ' Formats that are not gunzipped are written straight from the fetched
                            ' bytes as nombre.extension, also dated with MODIFICACION.
                            Dim My_FileStream2 As New FileStream(Left(rutaZip, Len(rutaZip) - 3) & dtFicheros.Rows(i).Item("EXTENSION"), FileMode.Create, FileAccess.Write)
                            '  Write the file
                            My_FileStream2.Write(CType(CAMPOSOBJETO(0), Byte()), 0, CAMPOSOBJETO(0).Length)
                            '  Close the stream
                            My_FileStream2.Close()
                            'ponemos la fecha original
                            Dim fechaCreacion = CDate(dtFicheros.Rows(i).Item("MODIFICACION"))
                            File.SetLastWriteTime(Left(rutaZip, Len(rutaZip) - 3) & dtFicheros.Rows(i).Item("EXTENSION"), fechaCreacion)
                        End If

                        'borramos el zip
                        motivoError = ""
                        ' The .zip is removed in both branches once the final file exists.
                        BorraFichero(rutaZip, motivoError)

                    Else
                        Return False
                    End If
                End If

            Next


            Return True
        Catch ex As Exception
            ShowError("descargaFXCCaDisco", ex, False)
            Return False
        End Try

    End Function

    'carga directamente el zip sin comprimir con los tres puntos y la fecha original
    Public Function GuardaFXCCEnDisco(ByVal FicheroCu1 As String, objParcela As Parcelario, ByRef MotivoCopia As String) As Boolean
        ' Copies FicheroCu1, overwriting, into the parcel's folder under G_DirectorioCU1, after
        ' archiving the same-named file found there into Historia. It fails with MotivoCopia when
        ' no root folder is configured, when the municipality folder is not found, or on an
        ' exception. A failed archive step does not stop the copy.
        Try
            Dim Delegacion As String = objParcela.Delegacion.ToString
            Dim Municipio As String = objParcela.Municipio.ToString
            Dim Pcat1 = objParcela.pCatastral1
            Dim Pcat2 = objParcela.pCatastral2
            If G_DirectorioCU1 <> "" Then

                ' Codes are zero-padded for the folder lookup: delegation 8 becomes 08 and
                ' municipality 45 becomes 045. Longer values are left as they are.
                Delegacion = Delegacion.PadLeft(2, "0"c)
                Municipio = Municipio.PadLeft(3, "0"c)

                Dim direc2 As String = Accesorios.NombreDirectorioMunicipio(G_DirectorioCU1, Delegacion, Municipio)
                If direc2 = "" Then
                    MotivoCopia = "No se ha encontrado el directorio del FXCC"
                    Return False
                End If
                If Right(direc2, 1) <> "\" Then direc2 = direc2 & "\"

                ' Three folder layouts are tried in order: pCatastral2\pCatastral1; then the first
                ' nine and last five characters of the joined reference; otherwise a
                ' hoja\masa_parcela folder built from the parcel and created here.
                If System.IO.Directory.Exists(direc2 & Pcat2 & "\" & Pcat1) Then
                    direc2 = direc2 & Pcat2 & "\" & Pcat1
                ElseIf System.IO.Directory.Exists(direc2 & Left(Pcat1 & Pcat2, 9) & "\" & Right(Pcat1 & Pcat2, 5)) Then
                    direc2 = direc2 & Left(Pcat1 & Pcat2, 9) & "\" & Right(Pcat1 & Pcat2, 5)
                Else
                    Dim hoja As String
                    Dim masa_parcela As String
                    ' For types U and D, hoja is Hoja and the leaf is Masa plus Parcela. For other
                    ' types, a six-character Hoja gets Masa appended; any other Hoja is also
                    ' prefixed with the two-digit delegation and three-digit municipality. The
                    ' leaf is then Parcela alone.
                    If objParcela.tipoParcela = "U" Or objParcela.tipoParcela = "D" Then
                        hoja = objParcela.Hoja
                        masa_parcela = objParcela.Masa & objParcela.Parcela
                    Else
                        If Len(objParcela.Hoja) = 6 Then
                            hoja = objParcela.Hoja & objParcela.Masa
                        Else
                            hoja = objParcela.Delegacion.ToString("00") & objParcela.Municipio.ToString("000") & objParcela.Hoja & objParcela.Masa
                        End If
                        masa_parcela = objParcela.Parcela
                    End If

                    direc2 = direc2 & hoja & "\" & masa_parcela
                    Directory.CreateDirectory(direc2)
                End If
                'antes de copiar nada, mandamos la historia al directorio del municipio
                'miramos si el fichero existe en el municipio. 
                Dim FechaHoy As Date = FechaActual(Nothing)
                ' The date as an eight-digit number: year times 10000, plus month times 100, plus
                ' day. So month 3 and day 7 give 0307 as the last four digits.
                Dim FechaNum As Integer = Year(FechaHoy) * 10000 + Month(FechaHoy) * 100 + Day(FechaHoy)
                Dim motivoError As String = ""
                Dim motivo2 As String = ""
                Dim motivoError2 As String
                ' Passing False makes MandarCu1AHistoria first check that the file exists in
                ' direc2, so the first copy into a folder archives nothing.
                If Not MandarCu1AHistoria(direc2 & "\" & FileName(FicheroCu1), direc2, FechaNum, False, motivoError) Then
                    motivoError2 = motivoError & motivo2
                Else
                    motivoError2 = ""
                End If


                ' Overwrite is on because any previous copy has just been archived, or already had
                ' an archive copy for today.
                System.IO.File.Copy(FicheroCu1, direc2 & "\" & FileName(FicheroCu1), True)
                Return True
            Else
                MotivoCopia = "No tiene configurado un directorio para los FXCC"
                Return False

            End If


        Catch ex As Exception
            MotivoCopia = ex.Message
            Return False


        End Try
    End Function

    '27-02-2017 --> Función que inserta la carpeta con el archivo dxf o asc o jpg de los FXCC. Además hay hacer toda la comprobación de que sólo trae un archivo DXF o ASC que no debe traer plantas, en caso de jpg y escaneados
    Public Function insertarDirRefFXCCConExp(ByVal rutaDir As String, ByVal Del As Integer, ByVal Mun As Integer, ByVal aplicacionOrigen As String, ByRef motivoError As String, ByVal Proyec As String, ByVal simulacion As Boolean, ByVal Ejercicio As Integer, ByVal Numero As Integer, ByVal Control As Integer, ByVal queHacerPlantasSig As String, ByRef dtResumenProceso As DataTable) As Boolean
        Dim tieneExp As Boolean
        Dim msg As String
        Try
            Dim file As String
            Dim ficheros As String()
            Dim cadena As String
            Dim refcat As String
            ' The folder's own name must be exactly 14 characters long; it is the reference the
            ' ASC has to match.
            If FileName(rutaDir).Length = 14 Then
                cadena = FileName(rutaDir)
            Else
                motivoError = "El directorio no tiene una referencia válida"
                Exit Try

            End If
            Dim coll As New CatObjects.Collection

            Dim nAsc As Integer = 0
            Dim nDxf As Integer = 0

            ficheros = System.IO.Directory.GetFiles(rutaDir)
            'Admito estos tipos de ficheros: ASC, DXF, JPG, PDF, XLS, XLSX y ODS
            Dim refcatFichero As String = ""
            ' Files with other extensions are skipped silently. JPG, PDF and spreadsheets are
            ' queued without checks. Spreadsheets are later refused by validaFXCCExp, which
            ' accepts only ASC, DXF, JPG and PDF, so their rows end as NO.
            For Each file In ficheros
                Select Case UCase(GetExtension(file))
                    Case "ASC"
                        'Sólo se admite un fichero asc
                        If nAsc > 0 Then
                            motivoError = "EL directorio trae más de un FXCC, y por tanto no se procesa el directorio"
                            Exit Try
                        Else
                            nAsc += 1

                            'me traigo el refcat del ASC
                            Dim oPar As New Parcelario
                            ' The reference is taken, upper-cased, from pCatastral1 and
                            ' pCatastral2 of the parsed ASC. It must then equal both the file name
                            ' without extension and the folder name.
                            If oPar.LeeFicheroAsc(file, refcat) Then
                                refcatFichero = UCase(oPar.pCatastral1 & oPar.pCatastral2)
                            End If

                            If refcatFichero = "" Then
                                motivoError = "No se ha podido acceder a la ref. cat. del ASC, y por tanto no se procesa el directorio"
                                Exit Try
                            End If
                            oPar.Tag = file

                            'compruebo que el municipio o la delegacion son los mismos que pone en la pantalla
                            If Not oPar.Delegacion = Del Or Not oPar.Municipio = Mun Then
                                motivoError = "El municipio o la delegación del ASC es distinto al indicado"
                                Exit Try
                            End If

                            If Not refcatFichero = UCase(NoExten(FileName(file))) Then
                                motivoError = "La ref catastral dentro del ASC es distinta al nombre del fichero"
                                Exit Try

                            End If
                            If Not refcatFichero = cadena Then
                                motivoError = "La Ref. Catastral del ASC no coincide con la del directorio"
                                Exit Try
                            End If

                            'miramos si tiene expediente
                            Dim srP As New System.IO.StreamReader(file)
                            Dim bLFXCU1 As Integer
                            Dim Pren As String
                            'leemos las 26 líneas hasta llegar la que tiene plantas
                            For i As Integer = 1 To 26
                                bLFXCU1 = 1
                                libFXCU1.LeeAsc(srP, bLFXCU1, Pren)
                            Next
                            bLFXCU1 = 1
                            Dim sPlantas As String
                            libFXCU1.LeeAsc(srP, bLFXCU1, sPlantas)
                            tieneExp = Val(sPlantas) > 0

                            ' The expedient numbers from the ASC are used only when the caller
                            ' passed all three as 0.
                            If Ejercicio = 0 And Numero = 0 And Control = 0 Then
                                If Not oPar Is Nothing Then
                                    Ejercicio = oPar.Ejercicio_exp
                                    Numero = oPar.Numero_exp
                                    Control = oPar.Control_exp
                                End If
                            End If
                            srP.Close()
                            srP.Dispose()

                            coll.Add(file) ' sólo cargo el asc

                        End If
                    Case "DXF"

                        'Sólo se admite un fichero dxf
                        If nDxf > 0 Then
                            motivoError = "EL directorio trae más de un FXCC, y por tanto no se procesa el directorio"
                            Exit Try
                        Else
                            nDxf += 1
                            coll.Add(file) ' sólo cargo el dxf
                        End If

                    Case "JPG"
                        coll.Add(file) ' los fotos las admito siempre que haya un ASC o DXF
                    Case "PDF", "XLS", "XLSX", "ODS"
                        coll.Add(file)
                End Select
            Next

            'no puede haber sólo ASC o DXF de forma rara que no pase por el FXCCPRO
            If (nAsc = 1 And nDxf = 0) Or (nAsc = 0 And nDxf = 1) Then
                ' Accepted combinations are one ASC with one DXF, or neither (images and documents
                ' only). A lone ASC or a lone DXF is refused.
                motivoError = "No se pueden cargar ASC o DXF sueltos"
                Exit Try
            End If

            'crear DT de resumen del proceso
            dtResumenProceso = New DataTable
            ' DESCRIPCION doubles as a flag: an empty value means the row is still to be inserted.
            ' PARCELARIO holds a Parcelario whose Tag is the file's full path.
            dtResumenProceso.Columns.Add("FICHERO", Type.GetType("System.String"))
            dtResumenProceso.Columns.Add("CARGADO", Type.GetType("System.String"))
            dtResumenProceso.Columns.Add("DESCRIPCION", Type.GetType("System.String"))
            dtResumenProceso.Columns.Add("PARCELARIO", Type.GetType("System.Object"))

            ' With an ASC, the reference comes from it (already proven equal to the folder name);
            ' otherwise the folder name is used.
            Dim cadenaR As String = refcatFichero
            If refcatFichero = "" Then cadenaR = cadena
            ' añado los ficheros al dataTable
            For Each file In coll
                Dim dtResumenRow As DataRow = dtResumenProceso.NewRow
                Dim parcProceso As Parcelario = New Parcelario
                parcProceso = New Parcelario
                parcProceso.Delegacion = Del
                parcProceso.Municipio = Mun
                parcProceso.RefCat = cadenaR
                parcProceso.Tag = file

                ' SetExpediente takes the numbers in the order Ejercicio, Control, Numero.
                parcProceso.SetExpediente(Ejercicio, Control, Numero)

                dtResumenRow("FICHERO") = FileName(file)
                dtResumenRow("DESCRIPCION") = ""
                dtResumenRow("PARCELARIO") = parcProceso
                dtResumenProceso.Rows.Add(dtResumenRow)
            Next

            ' The no-floors rule applies only when an ASC was read and its floors field was 0 or
            ' not numeric.
            If Not tieneExp And nAsc = 1 Then

                ' Any value other than the three handled leaves every row to be inserted.
                Dim ordenOracle = UCase(queHacerPlantasSig)
                Select Case ordenOracle
                    Case "CARGAR"

                        'ORACLE comprueba si hay ASC ya cargado y trae plantas

                        Dim ASCOri As Boolean = False

                        '1 Recojo el ASC de ORACLE
                        Dim b() As Byte
                        Dim dt As New DataTable
                        ' Stored documents are listed by Del, Mun and the first and last seven
                        ' characters of the reference; e.g. ABCDEFGHIJKLMN gives ABCDEFG and
                        ' HIJKLMN. The first ASC in the list is fetched.
                        Dim sSec As String = Left(cadenaR, 7)
                        Dim sFin As String = Right(cadenaR, 7)
                        If EjecutaProcedimientoOracleNetDT(G_Paquete.ODBCCartoConnector, "SIGCA2_FXCC.LISTADOCUMENTOS", 4, 1, dt, Del, Mun, sSec, sFin) Then
                            If dt.Rows.Count > 0 Then
                                Dim dr As DataRow
                                For Each dr In dt.Rows
                                    'Miramos si existe el ASC
                                    If dr("EXTENSION") = "ASC" Then
                                        ASCOri = True
                                        b = GetBytesDocumento(dr("ninterno"))
                                        Exit For
                                    End If
                                Next dr
                            End If
                        End If

                        dt.Dispose()
                        dt = Nothing

                        Dim tieneExpOri As Boolean = False

                        '2 Miramos si tiene plantas significativas

                        If ASCOri Then
                            ' The stored ASC is read the same way, via its 27th field. In CARGAR
                            ' mode, a new file without floors is not loaded over a stored one that
                            ' has floors; the new ASC and DXF rows are marked NO instead.
                            Dim objStream As Stream = New MemoryStream(b)
                            Dim srP = New System.IO.StreamReader(objStream)
                            Dim bLFXCU1 As Integer
                            Dim Pren As String
                            'leemos las 26 líneas hasta llegar la que tiene plantas
                            For i As Integer = 1 To 26
                                bLFXCU1 = 1
                                libFXCU1.LeeAsc(srP, bLFXCU1, Pren)
                            Next
                            bLFXCU1 = 1
                            Dim sPlantas As String
                            libFXCU1.LeeAsc(srP, bLFXCU1, sPlantas)
                            tieneExpOri = Val(sPlantas) > 0
                            srP.Close()
                            srP.Dispose()
                            If tieneExpOri Then
                                'si el original tiene plantas, dejamos al nuevo la descripcion de que no tiene plantas,
                                'y no cargamos el fichero
                                For Each drt As DataRow In dtResumenProceso.Rows
                                    If UCase(GetExtension(CStr(drt("FICHERO")))) = "ASC" Or UCase(GetExtension(CStr(drt("FICHERO")))) = "DXF" Then
                                        drt("descripcion") = "FXCC nuevo no tiene plantas significativas, y el de ORA Si"
                                        drt("cargado") = "NO"
                                    End If
                                Next
                            End If
                        End If

                    Case "NOCARGAR"
                        'NO se cargan en ORACLE
                        'si no hay plantas significativas marcamos que no carge nada y la descripcion
                        For Each drt As DataRow In dtResumenProceso.Rows
                            If UCase(GetExtension(CStr(drt("FICHERO")))) = "ASC" Or UCase(GetExtension(CStr(drt("FICHERO")))) = "DXF" Then
                                drt("descripcion") = "FXCC nuevo no tiene plantas significativas"
                                drt("cargado") = "NO"
                            End If
                        Next
                    ' Yes keeps the rows to be inserted; No marks the ASC and DXF rows as NOCARGAR
                    ' does.
                    Case "PREGUNTAR"
                        'Preguntar si se cargan en ORACLE
                        If MessageBox.Show("El archivo " & rutaDir & " no tiene plantas significativas y no debería cargarse en ORACLE." & _
                                            vbCrLf & " ¿Desea cargarlo de todas formas?", "Copiar FXCC a ORACLE", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        Else
                            For Each drt As DataRow In dtResumenProceso.Rows
                                If UCase(GetExtension(CStr(drt("FICHERO")))) = "ASC" Or UCase(GetExtension(CStr(drt("FICHERO")))) = "DXF" Then
                                    drt("descripcion") = "FXCC nuevo no tiene plantas significativas"
                                    drt("cargado") = "NO"
                                End If
                            Next
                        End If
                End Select

            End If

            ' Rows marked above keep their DESCRIPCION and are skipped. The rest go through the
            ' path overload of insertarFicheroFXCCExp with validarFechas True, and its message
            ' fills the description.
            For Each drs As DataRow In dtResumenProceso.Rows
                If drs("descripcion") = "" Then
                    If Not insertarFicheroFXCCExp(drs.Item("parcelario").tag, aplicacionOrigen, msg, drs("Parcelario"), Proyec, simulacion, True) Then
                        drs("cargado") = "NO"
                    Else
                        drs("cargado") = "SI"
                    End If
                    drs("descripcion") = msg
                End If
            Next


            Return True
        Catch ex As Exception
            motivoError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a 14-character reference from the folders above dirActual, mirroring the layouts
    ''' GuardaFXCCEnDisco looks for. A 5-character parent under a 9-character grandparent gives
    ''' grandparent plus parent, e.g. ABCDEFGHI\JKLMN gives ABCDEFGHIJKLMN. A 7-character parent
    ''' under a 7-character grandparent gives parent plus grandparent, and a 14-character parent is
    ''' taken as is. Other shapes, or an exception, give an empty string. A 5 or 7 parent whose
    ''' grandparent has the wrong length returns Nothing.
    ''' </summary>
    Private Function dameRefCatDir(ByVal dirActual) As String
        Dim refCat As String
        Dim M As String
        Dim P As String
        Dim dirSup As String
        Try
            dirSup = dirName(dirActual)
            Select Case Len(FileName(dirSup))
                Case 5
                    M = FileName(dirSup)
                    dirSup = dirName(dirSup)
                    If Len(FileName(dirSup)) = 9 Then
                        P = FileName(dirSup)
                        refCat = P + M
                    End If
                Case 7
                    M = FileName(dirSup)
                    dirSup = dirName(dirSup)
                    If Len(FileName(dirSup)) = 7 Then
                        P = FileName(dirSup)
                        refCat = M & P
                    End If
                Case 14
                    refCat = FileName(dirSup)
                Case Else
                    refCat = ""
            End Select
        Catch ex As Exception
            refCat = ""
        End Try
        Return refCat

    End Function

    ''' <summary>
    ''' Reads the ASC header in order with LeeAsc, sharing bLFXCU1 across calls. The fields are:
    ''' delegation (cut to two characters), one skipped field, municipality, municipality name, six
    ''' fields of which the last is pCatastral1, pCatastral2, fifteen skipped fields, and the floor
    ''' count. A failed read makes the result False, but reading continues. A non-numeric floor
    ''' count throws on assignment and returns False.
    ''' </summary>
    Private Function getDatosASC(file As String, ByRef Pcat1 As String, ByRef Pcat2 As String, ByRef Del As String, _
                                 ByRef Mun As String, ByRef nPlantas As Integer, ByRef nomMunicipioASC As String) As Boolean

        Dim sr As StreamReader
        Try
            sr = New StreamReader(file)
            Dim bLFXCU1 As Integer
            Dim Pdc As String

            getDatosASC = True

            'Delegación
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Del) Then getDatosASC = False
            If Del.Length > 2 Then Del = Left(Del, 2)
            'cod_carto
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            'Municipio
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Mun) Then getDatosASC = False
            'Nombre Municipio
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, nomMunicipioASC) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            Pcat1 = Trim(Pdc)
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            Pcat2 = Trim(Pdc)
            'si hay des = 5 --> la cambiamos a los dos formatos del FXCC

            If Len(Pcat1) = 5 And Len(Pcat2) = 9 Then
                ' A 5-character pCatastral1 with a 9-character pCatastral2 is regrouped into two
                ' 7-character halves; e.g. ABCDEFGHI and JKLMN become ABCDEFG and HIJKLMN.
                Dim refCatastral As String = Pcat2 & Pcat1
                Pcat1 = Trim(Left(refCatastral, 7))
                Pcat2 = Trim(Right(refCatastral, 7))
            End If

            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            'Nº Plantas
            If Not libFXCU1.LeeAsc(sr, bLFXCU1, Pdc) Then getDatosASC = False
            nPlantas = Pdc

        Catch ex As Exception
            getDatosASC = False
        Finally
            ' sr stays Nothing when the file cannot be opened, hence the check before closing.
            If sr IsNot Nothing Then sr.Close()
        End Try

    End Function

    '27-02-2017 --> Función que inserta el archivo dxf o asc o jpg de los FXCC. Además hay hacer toda la comprobación de que las fechas que meto están en el rango 01/01/1900 y 01/01/3000
    '03-03-2017 -->Se cambia para que llame a la nueva función de validaFXCCExp 
    '27-09-2022 - Se mete la fecha desde
    Public Function insertarFicheroFXCCExp(sReader As Stream, aplicacionOrigen As String, ByVal objParcela As Parcelario, _
                                        ByVal NombreFile As String, ByVal Extension As String, ByVal FechaEdicion As String, _
                                        ByVal FechaDesde As String, ByVal insertarEnHistoria As Boolean, _
                                        ByRef motivoError As String, Optional ByVal Proyec As String = "", Optional ByVal simulacion As Boolean = False, _
                                        Optional validarFechas As Boolean = True) As Boolean
        ' Validates the file and, unless simulacion is set, stores it according to its name. A
        ' name of exactly 14 characters is an FXCC file and goes to GuardaFXCCEnOracleExp. Longer
        ' names carry a five-character type at positions 16 to 20 that picks the destination. When
        ' validation returns a replacement stream, that stream is stored instead and closed in
        ' Finally; sReader is left open for the caller.
        Dim sReaderRepix As Stream
        Try

            ' Rewinds so validation starts from the first byte, whatever the caller has already
            ' read.
            sReader.Position = 0

            If Not validaFXCCExp(sReader, motivoError, objParcela, NombreFile, Extension, sReaderRepix) Then Return False
            If simulacion Then Return True

            If NombreFile.Length = 14 Then
                If Not sReaderRepix Is Nothing Then
                    If Not GuardaFXCCEnOracleExp(sReaderRepix, NombreFile, Extension, FechaEdicion, FechaDesde, objParcela, Proyec, aplicacionOrigen, motivoError, validarFechas) Then Return False
                Else
                    If Not GuardaFXCCEnOracleExp(sReader, NombreFile, Extension, FechaEdicion, FechaDesde, objParcela, Proyec, aplicacionOrigen, motivoError, validarFechas) Then Return False
                End If
            Else
                'vemos a qué directorio va
                Dim nom = NombreFile
                Dim d1 = InStr(nom, "_")
                ' Example: XXXXXXXXXXXXXX_FOTO_1 has FOTO_ at positions 16 to 20, after the
                ' 14-character reference and one separator. Mid gives an empty string for a
                ' 15-character name.
                Dim tipoDocumento = Mid(nom, 16, 5)
                Select Case tipoDocumento
                    Case "FOTO_", "ESFE_"
                        If Not sReaderRepix Is Nothing Then
                            If Not GuardaFXCCEnOracleExp(sReaderRepix, NombreFile, Extension, FechaEdicion, FechaDesde, objParcela, Proyec, aplicacionOrigen, motivoError, validarFechas) Then Return False
                        Else
                            If Not GuardaFXCCEnOracleExp(sReader, NombreFile, Extension, FechaEdicion, FechaDesde, objParcela, Proyec, aplicacionOrigen, motivoError, validarFechas) Then Return False
                        End If

                    ' Scans and plans go to the scanned store under the full name with extension,
                    ' always from sReader.
                    Case "SCAN_", "PLAN_"
                        If Not CopiaAEscaneados(sReader, CStr(objParcela.Delegacion), CStr(objParcela.Municipio), _
                            objParcela.pCatastral1, objParcela.pCatastral2, NombreFile & "." & Extension, FechaEdicion, insertarEnHistoria, motivoError) Then Return False
                    ' These document types are refused here, with a message pointing to their
                    ' specific format.
                    Case "DHOR_", "CTGC_", "INFO_", "CFOB_", "VALO_", "EPRO_", "SJUD_"
                        motivoError = "Este tipo de documento hay que mandarlo con el formato específico de DIGITALIZA"
                        Return False
                    Case Else
                        If tipoDocumento = "" Then
                            motivoError = "Fichero: '" & FileName(nom) & "', tiene más de 14 posiciones"
                        Else
                            motivoError = "Fichero: '" & FileName(nom) & "', tipo de documento '" & tipoDocumento & "' no es valido"
                        End If

                        Return False
                End Select
            End If
            Return True

        Catch ex As Exception
            motivoError = ex.Message
            Return False
        Finally
            If Not sReaderRepix Is Nothing Then
                sReaderRepix.Close()
                sReaderRepix.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens ficheroCU1 and passes it to the stream overload with its last-write time as the
    ''' edition date and its creation time as the start date, both as dd/MM/yyyy HH:mm:ss. It also
    ''' passes the name without folder or extension, the upper-case extension, and a history flag
    ''' set when the file sits in a folder ending in HISTORIA. An exception returns False without
    ''' setting motivoError.
    ''' </summary>
    Public Function insertarFicheroFXCCExp(ficheroCU1 As String, aplicacionOrigen As String, ByRef motivoError As String, ByVal objParcela As Parcelario, _
                                        Optional ByVal Proyec As String = "", Optional ByVal simulacion As Boolean = False, Optional ByVal validarFechas As Boolean = True) As Boolean


        Dim sReader As Stream

        Try
            sReader = New FileStream(ficheroCU1, FileMode.Open, FileAccess.Read)

            Dim fechaEdicion As String = File.GetLastWriteTime(ficheroCU1).ToString("dd/MM/yyyy HH:mm:ss")
            Dim fechaDesde As String = File.GetCreationTime(ficheroCU1).ToString("dd/MM/yyyy HH:mm:ss")

            Dim historia As Boolean = False
            If UCase(Right(dirName(ficheroCU1), 9)) = "\HISTORIA" Then historia = True
            insertarFicheroFXCCExp = insertarFicheroFXCCExp(sReader, aplicacionOrigen, objParcela, FileName(NoExten(ficheroCU1)), UCase(GetExtension(ficheroCU1)), _
                                          fechaEdicion, fechaDesde, historia, motivoError, Proyec, simulacion, validarFechas)

            sReader.Close()
            sReader.Dispose()

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks in order: objParcela is set; the extension is ASC, DXF, JPG or PDF in any case; the
    ''' name has at least 14 characters; its first 14 equal pCatastral1 &amp; pCatastral2 ignoring
    ''' case; and the delegation and municipality are non-zero. The first failure sets motivoError
    ''' and returns False.
    ''' </summary>
    Private Function validaFXCCExp(ByRef sFile As Stream, ByRef motivoError As String, objParcela As Parcelario, Nombre As String, Extension As String, ByRef sFileRepix As Stream) As Boolean
        Dim tipoDocumento As String
        Try

            If objParcela Is Nothing Then
                motivoError = "El objParcela viene a NOTHING"
                Return False
            End If

            'comprobamos que los ficheros son de los tipos ASC, DXF, JPG, PDF
            If UCase(Extension) <> "ASC" And UCase(Extension) <> "DXF" And UCase(Extension) <> "JPG" And UCase(Extension) <> "PDF" Then
                motivoError = "Extensión no válida"
                Return False
            End If
            'comprobamos que los ficheros empiezan por 14 letras
            If FileName(Nombre).Length < 14 Then
                motivoError = "Nombre de fichero no tiene minimo de 14 posiciones"
                Return False
            End If

            'comprobamos que el RefCat del objeto parcelario corresponde con el nombre del fichero
            If Not UCase(objParcela.pCatastral1 & objParcela.pCatastral2) = UCase(Left(Nombre, 14)) Then
                motivoError = "No coincide la ref. cat del objeto parcelario con el nombre del fichero"
                Return False
            End If
            'la delegación y/o el municipio no pueden ser cero
            If objParcela.Delegacion = 0 Or objParcela.Municipio = 0 Then
                motivoError = "La delegacion y el municipio deben ser correctos"
                Return False
            End If

            'comprobamos el Nombre
            If Nombre.Length = 14 Then
            End If
            Return True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' The bytes of a document of the SIGCA2_FXCC store, by its NINTERNO (as listed by
    ''' SIGCA2_FXCC.LISTADOCUMENTOS), or Nothing when the store does not answer.
    ''' </summary>
    Public Function GetBytesDocumento(ByVal nInterno As Object) As Byte()
        Dim Salida() As Object
        ' nInterno is an Object so it can be passed straight from a DataRow field, as
        ' insertarDirRefFXCCConExp does.
        If EjecutaProcedimientoOracleNet(G_Paquete.ODBCCartoConnector, "SIGCA2_FXCC.RECUPERADOCUMENTO", 1, 1, Salida, nInterno, New Byte(0) {}) Then Return Salida(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores an FXCC file (ASC, DXF or image) of the parcel in the SIGCA2_FXCC store. With
    ''' validarFechas the edition and start dates must lie between 01/01/1900 and 01/01/3000.
    ''' </summary>
    Public Function GuardaFXCCEnOracleExp(ByVal sReader As Stream, ByVal NombreFile As String, ByVal Extension As String, ByVal FechaEdicion As String, ByVal FechaDesde As String, ByVal objParcela As Parcelario, ByVal Proyec As String, ByVal aplicacionOrigen As String, ByRef motivoError As String, ByVal validarFechas As Boolean) As Boolean
        If validarFechas Then
            For Each Fecha In {FechaEdicion, FechaDesde}
                ' Empty dates skip the check. Dates that do not parse, or lie outside the range,
                ' are refused; the two bounds themselves pass. IsDate and CDate use the current
                ' culture, so reading dd/MM/yyyy strings depends on it.
                If Fecha <> "" AndAlso (Not IsDate(Fecha) OrElse CDate(Fecha) < #1/1/1900# OrElse CDate(Fecha) > #1/1/3000#) Then
                    motivoError = "Fecha '" & Fecha & "' fuera del rango 01/01/1900 - 01/01/3000"
                    Return False
                End If
            Next
        End If
        ' The values go to INSERTADOCUMENTO in this order, and GuardaDocumento appends the file
        ' bytes as the last parameter.
        Return GuardaDocumento("SIGCA2_FXCC.INSERTADOCUMENTO", sReader, motivoError, objParcela.Delegacion, objParcela.Municipio, objParcela.pCatastral1, objParcela.pCatastral2, NombreFile, Extension, FechaEdicion, FechaDesde, Proyec, aplicacionOrigen)
    End Function

    ''' <summary>
    ''' Stores a scan or plan (SCAN_, PLAN_) of the parcel among its scanned documents.
    ''' </summary>
    Public Function CopiaAEscaneados(ByVal sReader As Stream, ByVal Delegacion As String, ByVal Municipio As String, ByVal pc1 As String, ByVal pc2 As String, ByVal NombreFichero As String, ByVal FechaEdicion As String, ByVal insertarEnHistoria As Boolean, ByRef motivoError As String) As Boolean
        ' insertarEnHistoria is passed as 1 or 0 right after FechaEdicion, and the bytes follow
        ' last.
        Return GuardaDocumento("SIGCA2_FXCC.INSERTAESCANEADO", sReader, motivoError, Delegacion, Municipio, pc1, pc2, NombreFichero, FechaEdicion, If(insertarEnHistoria, 1, 0))
    End Function

    ''' <summary>
    ''' Reads the whole stream from the start into a byte array, appends it after Datos, and runs
    ''' Procedimiento with all of them. An empty stream gives a zero-length array. A failed call or
    ''' an exception sets motivoError and returns False. A stream longer than Integer.MaxValue
    ''' overflows CInt and is reported through the exception message.
    ''' </summary>
    Private Function GuardaDocumento(ByVal Procedimiento As String, ByVal sReader As Stream, ByRef motivoError As String, ByVal ParamArray Datos() As Object) As Boolean
        Try
            Dim Bytes(CInt(sReader.Length) - 1) As Byte
            sReader.Position = 0
            sReader.Read(Bytes, 0, Bytes.Length)
            Dim Parametros As New List(Of Object)(Datos)
            Parametros.Add(Bytes)
            Dim Salida() As Object
            If EjecutaProcedimientoOracleNet(G_Paquete.ODBCCartoConnector, Procedimiento, Parametros.Count, 0, Salida, Parametros.ToArray()) Then Return True
            motivoError = "No se ha podido guardar " & Procedimiento
        Catch ex As Exception
            motivoError = ex.Message
        End Try
        Return False
    End Function
End Module
