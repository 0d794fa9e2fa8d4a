' Checks the in-memory tables loaded from a FIN file and writes each problem as a line in
' erroreshtml, under the finca's expediente-parcel key or under a fixed header label. Construction
' rows are matched per finca against a lookup table of admitted use, destination and typology
' combinations, and their value type is then checked. The finca and related tables are scanned for
' repeated composite keys, and a fixed-width header is read and checked field by field from an
' open reader. A helper reads the start of a file's first record to tell urban from non-urban
' fincas. None of the checks stops at a bad record; mvarFincas and the related tables must already
' be filled.
Imports System.IO
Imports CatObjects
Imports CatObjects.Strings
Imports System.Text
Imports ValidaCU1.General
Imports ValidaCU1.modCadenas
Imports ValidaCU1.modFileSystem
Imports ValidaCU1.modMensajes
Imports ValidaCU1.modRegistro
Imports ValidaCU1.modRutinasOracle
Imports ValidaCU1.modTrazas

Partial Public Class validarFINN


    ''' <summary>
    ''' Returns True once every finca has been checked, however many warnings were logged, and False
    ''' only when a runtime error jumps to vacias. Each construction produces at most one line,
    ''' either a bad value type or an unadmitted combination.
    ''' </summary>
    Public Function ValidaUsoDestinoTipolog() As Boolean

        On Error GoTo vacias
        Dim objCmd As Object
        Dim esAlfa As Boolean
        Dim Uso As String, destino As String, Tipologia As String, Anio As String, Planta As String, Valor As String
        Dim valortrab As String
        Dim resto As String, baja As String, Br As String, baja2005 As String, resto2005 As String, br2005 As String
        Dim Sql As String

        ' The connection decides the SQL dialect. With the admin tools form open, the package's
        ' connector is used and esAlfa selects the substr/length/|| query on Tipologia_Urbana.
        ' Otherwise a new ODBC connection is opened and the mid/len/& query on
        ' Destinos_tipologias_permitidos is used.
        If Not (frmHerramientasAdmin Is Nothing) Then
            objCmd = New DataConnection
            objCmd = G_Paquete.ODBCAlfaConnector
            esAlfa = True
        Else


            Dim oleconnectionstring As String

            ' The tables' database (PostgreSQL, through ODBC), as the setting TablasSigeca says.
            oleconnectionstring = ConexionTablasSigeca()

            objCmd = New Odbc.OdbcConnection(oleconnectionstring)

            objCmd.ConnectionString = oleconnectionstring
            objCmd.Open()
            esAlfa = False
        End If


        ' Constructions are matched by parcel only, so each finca row with a given parcel pair
        ' checks all constructions of that pair, and Anio always comes from the finca row.
        For Each fila As DataRow In mvarFincas.Rows

            ' For example, expediente 'E1' with parcels 'AB' and 'CD' gives the key 'E1-ABCD',
            ' which every message for this finca is logged under.
            Dim clave1 As String = Trim(fila("EXPCATASTRAL")) & "-" & fila("PCATASTRAL1") & fila("PCATASTRAL2")

            ' vemos la finca a la que pertenece la construccion
            Dim construccion() = mvarConstru.Select("PCATASTRAL1 = '" & fila("PCATASTRAL1") & "' AND PCATASTRAL2 = '" & fila("PCATASTRAL2") & "'")
            Dim y As Integer
            For y = 0 To construccion.Length - 1

                'PRIMERO. Lo primero sería ver si la tipología que me han puesto corresponde con la combinación USO Y DESTINO que traigo. Para ello, en los graves revisaba si por ejemplo se intentaba meter una tipología
                'lucernario, bajo edificación o aparcamiento al aire libre en un uso que no le corresponde (por ejemplo intentando meter una bajo edificación en el uso residencial)

                Uso = Trim(nvl(construccion(y)("USO"), ""))
                destino = Trim(nvl(construccion(y)("DESTINO"), ""))

                Tipologia = Trim(nvl(construccion(y)("TIPOLOGIA"), ""))
                Anio = Trim(nvl(fila("ANOPONENCIA"), ""))
                Planta = Trim(nvl(construccion(y)("PLANTA"), ""))
                Valor = Trim(nvl(construccion(y)("VALOR"), ""))

                ' Quotes are doubled because these values are pasted into SQL literals, so a
                ' destination O'K becomes O''K.
                Dim usoSql As String = If(Uso, "").Replace("'", "''")
                Dim destinoSql As String = If(destino, "").Replace("'", "''")
                Dim tipologiaSql As String = If(Tipologia, "").Replace("'", "''")

                If esAlfa = True Then
                    ' Table rows act as wildcards: '.' in CodUso or Destino matches any value, and
                    ' a code ending in '.' matches as a prefix. For destino 'ABC' the accepted
                    ' Destino values are '.', 'ABC', 'ABC.', 'AB.', 'A.' and the empty prefix plus
                    ' '.'. Typology is tried the same way, dropping up to four trailing
                    ' characters, but it has no separate '.' term.
                    Sql = "SELECT TU.resto, TU.baja, TU.br, TU.baja2005, TU.resto2005, TU.br2005 FROM Tipologia_Urbana TU WHERE (   TU.CodUso    = '.' OR Tu.CodUso = '" & usoSql & "') AND (   TU.Destino   = '.'  OR TU.Destino   = '" & destinoSql & "' OR TU.Destino   = '" & destinoSql & "'||'.' OR TU.Destino   = substr('" & destinoSql & "',1,length('" & destinoSql & "')-1)||'.' OR TU.Destino   = substr('" & destinoSql & "',1,length('" & destinoSql & "')-2)||'.' OR TU.Destino   = substr('" & destinoSql & "',1,length('" & destinoSql & "')-3)||'.') AND (  TU.tipologia = '" & tipologiaSql & "' OR TU.tipologia = '" & tipologiaSql & "'||'.' OR TU.tipologia = substr('" & tipologiaSql & "',1,length('" & tipologiaSql & "')-1)||'.' OR TU.tipologia = substr('" & tipologiaSql & "',1,length('" & tipologiaSql & "')-2)||'.' OR TU.tipologia = substr('" & tipologiaSql & "',1,length('" & tipologiaSql & "')-3)||'.' OR TU.tipologia = substr('" & tipologiaSql & "',1,length('" & tipologiaSql & "')-4)||'.')"
                Else
                    ' Same matching written with mid, len and &. Abs keeps mid's length from going
                    ' negative when the code is shorter than the characters removed, so for
                    ' destination 'AB' the last destination term is mid('AB',1,1)&'.' = 'A.'.
                    Sql = "SELECT TU.resto, TU.baja, TU.br, TU.baja2005, TU.resto2005, TU.br2005 FROM Destinos_tipologias_permitidos TU WHERE (   TU.Uso = '.' OR Tu.Uso = '" & usoSql & "') AND (   TU.Destino   = '.'  OR TU.Destino   = '" & destinoSql & "' OR TU.Destino   = '" & destinoSql & "'&'.' OR TU.Destino   = mid('" & destinoSql & "',1,Abs(len('" & destinoSql & "')-1))&'.' OR TU.Destino   = mid('" & destinoSql & "',1,Abs(len('" & destinoSql & "')-2))&'.' OR TU.Destino   = mid('" & destinoSql & "',1,Abs(len('" & destinoSql & "')-3))&'.') AND (  TU.tipolconst = '" & tipologiaSql & "' OR TU.tipolconst = '" & tipologiaSql & "'&'.' OR TU.tipolconst = mid('" & tipologiaSql & "',1,Abs(len('" & tipologiaSql & "')-1))&'.' OR TU.tipolconst = mid('" & tipologiaSql & "',1,Abs(len('" & tipologiaSql & "')-2))&'.' OR TU.tipolconst = mid('" & tipologiaSql & "',1,Abs(len('" & tipologiaSql & "')-3))&'.' OR TU.tipolconst = mid('" & tipologiaSql & "',1,Abs(len('" & tipologiaSql & "')-4))&'.')"
                End If


                ' 0 means accepted, 1 means the combination exists but the value type is not
                ' allowed, 2 means no admitted combination or a required field is empty.
                Dim TipoError As Integer = 0
                Dim isSueloValido As String = False

                Dim miError As String = ""

                ' Use, destination, typology and the finca's ANOPONENCIA must all be non-empty
                ' before the query runs; if any is missing, the construction is reported as an
                ' unadmitted combination without touching the database.
                If Uso <> "" And destino <> "" And Tipologia <> "" And Anio <> "" Then

                    Dim mibuscor As New DataTable

                    mibuscor = modRutinasOracle.EjecutaQuery(Sql, objCmd, 0, False)

                    ' Only the first returned row is read, even when several wildcard rows match.
                    If mibuscor.Rows.Count <> 0 Then

                        resto = nvl(mibuscor.Rows(0)("Resto"), "")
                        baja = nvl(mibuscor.Rows(0)("baja"), "")
                        Br = nvl(mibuscor.Rows(0)("br"), "")
                        baja2005 = nvl(mibuscor.Rows(0)("baja2005"), "")
                        resto2005 = nvl(mibuscor.Rows(0)("resto2005"), "")
                        br2005 = nvl(mibuscor.Rows(0)("br2005"), "")

                        ' A missing value type, value type '3' or a missing floor skips the value
                        ' check and accepts the construction.
                        If Valor = "" Or Valor = "3" Or Planta = "" Then
                            TipoError = 0
                        Else

                            ' The string valorTrabajo builds from the year, the floor and the six
                            ' columns is taken as the accepted value types. Valor passes if it
                            ' appears inside that string (case-sensitive binary compare) or if the
                            ' string is a single '.'. For example, with '12' returned, a Valor of
                            ' '2' passes and '4' gives TipoError 1.
                            miError = valorTrabajo(Anio, Planta, resto, baja, Br, baja2005, resto2005, br2005)

                            If InStr(miError, Valor, General.CompareMethod.Binary) > 0 Or miError = "." Then
                                TipoError = 0
                            Else
                                TipoError = 1
                            End If
                        End If

                    Else
                        TipoError = 2
                    End If

                Else
                    TipoError = 2
                End If

                Select Case TipoError
                    Case 0
                        'Nada.Control OK

                    Case 1
                        ' Both outcomes are reported as warnings only, under the finca's key
                        ' (expediente-parcel).
                        erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "La combinación de Tipología (" & Tipologia & "), Uso (" & Uso & ") y Destino (" & destino & ") es correcta, pero el tipo de valor (" & Valor & ") no es válido. CONTRUCCION con NUMERO DE ORDEN: " & construccion(y)("NUMORDEN") & ", ESCALERA: " & construccion(y)("ESCALERA") & ", PLANTA: " & construccion(y)("PLANTA") & ", PUERTA: " & construccion(y)("PUERTA"), clave1)

                    Case 2
                        erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "La combinación de Tipología (" & Tipologia & "), Uso (" & Uso & ") y Destino (" & destino & ") no está admitida. CONTRUCCION con NUMERO DE ORDEN: " & construccion(y)("NUMORDEN") & ", ESCALERA: " & construccion(y)("ESCALERA") & ", PLANTA: " & construccion(y)("PLANTA") & ", PUERTA: " & construccion(y)("PUERTA"), clave1)

                End Select
            Next y

        Next fila
        ' Disposal is limited to OdbcConnection objects, which covers the connection opened in the
        ' Else branch.
        If TypeOf objCmd Is Odbc.OdbcConnection Then objCmd.Dispose()
        ValidaUsoDestinoTipolog = True
        Exit Function
' A runtime error skips the remaining fincas, shows the message and leaves the function's default
' False as the result.
vacias:
        Call ShowError("Error en función 'ValidaUsoDestinoTipolog'. Desc: ", Nothing, False)
        If TypeOf objCmd Is Odbc.OdbcConnection Then objCmd.Dispose()
    End Function

    ''' <summary>
    ''' Each table gets its own Strings set, and a row whose composite key was already added (Add
    ''' returns False) is logged as a grave level-8 error under expediente-parcel. Fincas key on
    ''' parcel plus FECHAMOV and FECHAALTERACION, most child tables on parcel plus numorden and
    ''' Fecha. The reparto and locales tables also prefix the expediente and append NUMORDENCONSTRU.
    ''' The first row with a key passes, so three identical rows give two lines.
    ''' </summary>
    Private Function comprobarRedundancias() As Boolean
        On Error GoTo fallo
        Dim mStr As Strings
        Dim mcWrk As String

        If mvarFincas.Rows.Count > 0 Then
            ' A new set per table means equal keys in different tables are never counted as
            ' repeats.
            mStr = New Strings

            For Each fila As DataRow In mvarFincas.Rows

                If mStr.Add(fila("pCatastral1") & fila("pCatastral2") & fila("FECHAMOV") & fila("FECHAALTERACION")) = False Then
                    mcWrk = Trim(fila("EXPCATASTRAL")) & "-" & Trim(fila("pCatastral1")) & Trim(fila("pCatastral2"))
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE_8, "La finca trae mas de un registro igual (misma fecha de captura). Valor = " & fila("FECHAMOV"), mcWrk)
                End If
            Next
            mStr = Nothing
        End If

        If mvarSuelo.Rows.Count > 0 Then
            mStr = New Strings

            For Each fila As DataRow In mvarSuelo.Rows

                If mStr.Add(fila("pCatastral1") & fila("pCatastral2") & fila("numorden") & fila("Fecha")) = False Then
                    mcWrk = Trim(fila("EXPCATASTRAL")) & "-" & Trim(fila("pCatastral1")) & Trim(fila("pCatastral2"))
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE_8, "La finca trae mas de un registro igual de SUELO (misma fecha de captura). Valor = " & fila("Fecha"), mcWrk)
                End If
            Next
            mStr = Nothing
        End If

        If mvarUniConstru.Rows.Count > 0 Then
            mStr = New Strings

            For Each fila As DataRow In mvarUniConstru.Rows

                If mStr.Add(fila("pCatastral1") & fila("pCatastral2") & fila("numorden") & fila("Fecha")) = False Then
                    mcWrk = Trim(fila("EXPCATASTRAL")) & "-" & Trim(fila("pCatastral1")) & Trim(fila("pCatastral2"))
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE_8, "La finca trae mas de un registro igual de UNIDAD CONSTRUCTIVA (misma fecha de captura). Valor = " & fila("Fecha"), mcWrk)
                End If
            Next
            mStr = Nothing
        End If


        If mvarConstru.Rows.Count > 0 Then
            mStr = New Strings

            For Each fila As DataRow In mvarConstru.Rows

                If mStr.Add(fila("pCatastral1") & fila("pCatastral2") & fila("numorden") & fila("Fecha")) = False Then
                    mcWrk = Trim(fila("EXPCATASTRAL")) & "-" & Trim(fila("pCatastral1")) & Trim(fila("pCatastral2"))
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE_8, "La finca trae mas de un registro igual de CONSTRUCCION (misma fecha de captura). Num orden = " & fila("numorden"), mcWrk)
                End If
            Next
            mStr = Nothing
        End If


        If mvarCargos.Rows.Count > 0 Then
            mStr = New Strings

            For Each fila As DataRow In mvarCargos.Rows

                If mStr.Add(fila("pCatastral1") & fila("pCatastral2") & fila("numorden") & fila("Fecha")) = False Then
                    mcWrk = Trim(fila("EXPCATASTRAL")) & "-" & Trim(fila("pCatastral1")) & Trim(fila("pCatastral2"))
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE_8, "La finca trae mas de un registro igual de CARGO (misma fecha de captura). Num Orden = " & fila("numorden"), mcWrk)
                End If
            Next

            mStr = Nothing
        End If

        If mvarReparto.Rows.Count > 0 Then
            mStr = New Strings

            For Each fila As DataRow In mvarReparto.Rows

                ' Because NUMORDENCONSTRU is part of this key, the same order number and date may
                ' repeat for different constructions without being reported.
                If mStr.Add(fila("EXPCATASTRAL") & "-" & fila("pCatastral1") & fila("pCatastral2") & fila("numorden") & fila("Fecha") & fila("NUMORDENCONSTRU")) = False Then
                    mcWrk = Trim(fila("EXPCATASTRAL")) & "-" & Trim(fila("pCatastral1")) & Trim(fila("pCatastral2"))
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE_8, "La finca trae mas de un registro igual de REPARTOS entre cargos (misma fecha de captura). Num orden = " & fila("numorden") & ". Fecha = " & fila("Fecha"), mcWrk)
                End If
            Next

            mStr = Nothing
        End If

        If mvarLocales.Rows.Count > 0 Then
            mStr = New Strings

            For Each fila As DataRow In mvarLocales.Rows

                If mStr.Add(fila("EXPCATASTRAL") & "-" & fila("pCatastral1") & fila("pCatastral2") & fila("numorden") & fila("Fecha") & fila("NUMORDENCONSTRU")) = False Then
                    mcWrk = Trim(fila("EXPCATASTRAL")) & "-" & Trim(fila("pCatastral1")) & Trim(fila("pCatastral2"))
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE_8, "La finca trae mas de un registro igual de REPARTOS entre locales (misma fecha de captura). Valor = " & fila("Fecha"), mcWrk)
                End If
            Next

            mStr = Nothing
        End If

        comprobarRedundancias = True
        Exit Function
' A runtime error shows the message and returns False, so tables after the failing one are not
' checked.
fallo:
        ShowError("comprobarRedundancias", Nothing, False)

    End Function

    ''' <summary>
    ''' Opens the file as Windows-1252, reads past the two-character record type and tests the next
    ''' character. When EsNumero accepts it, the finca is urban and the result is False; otherwise
    ''' the result is True. The reader is closed before returning.
    ''' </summary>
    Private Function determinaTipoFIN(FullFile As String) As Boolean
        Dim sr As StreamReader

        Dim Fila As String

        sr = New StreamReader(FullFile, Encoding.GetEncoding(1252))

        LeeDato(sr, Fila, 2) 'tipo de registro

        LeeDato(sr, Fila, 1) 'validacion del registro

        If EsNumero(Fila, False) Then  'finca urbana
            determinaTipoFIN = False
        Else
            determinaTipoFIN = True    'no finca urbana
        End If
        sr.Close()
        sr.Dispose()
    End Function

    ''' <summary>
    ''' Adds a new row to mvarMunicipios, then reads thirteen fixed-width fields of 1, 1, 9, 27, 8,
    ''' 6, 4, 39, 21, 3, 8, 8 and 863 characters (998 positions in all) from the reader's current
    ''' position. Changing any width shifts every later field. Bad fields are only warnings and
    ''' reading goes on, so the result is still True; a runtime error exits with False.
    ''' </summary>
    Private Function leeCabecera06(ByRef sr As StreamReader) As Boolean
        Dim Fila As String
        On Error GoTo salir
        mvarMunicipios.Rows.Add()


        LeeDato(sr, Fila, 1) 'L001  Tipo de registro

        LeeDato(sr, Fila, 1) 'L002  Tipo de entidad generadora (A ayuntamientos, C entidades con convenio, E empresas)
        ' Only the uppercase letters A, C and E pass; a blank or any other character is logged.
        If Fila <> "A" And Fila <> "C" And Fila <> "E" Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Tipo de entidad generadora (A ayuntamientos, C entidades con convenio, E empresas)' no es válido/a", "Errores en la cabecera")
        End If

        LeeDato(sr, Fila, 9) 'L003  Código de la entidad generadora del fichero: 
        'Entidad generadora: Código de la entidad generadora (Delegación MEH 2 dígitos, entidad colaboradora 3 dígitos, cuatro blancos)
        'Gerencia del Catastro: Código de la Delegación MEH 2 dígitos, siete blancos)
        If Not EsNumero(Fila, True) Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Código de la entidad generadora del fichero: Entidad generadora: Código de la entidad generadora (Delegación MEH 2 dígitos, entidad colaboradora 3 dígitos, cuatro blancos), Gerencia del Catastro: Código de la Delegación MEH 2 dígitos, siete blancos)' no es válido/a", "Errores en la cabecera")
        End If

        LeeDato(sr, Fila, 27) 'L004    Blancos


        LeeDato(sr, Fila, 8) 'L005 Fecha de generación del fichero (formato (AAAAMMDD)
        ' The date is trimmed before the check, so padding blanks alone do not make it fail.
        If Not esUnaFecha(Trim(Fila), False) Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Fecha de generación del fichero (formato (AAAAMMDD)' no es válido/a", "Errores en la cabecera")
        End If

        LeeDato(sr, Fila, 6) 'L006 Hora de generación del fichero (formato HHMMSS)
        If Not EsNumero(Fila, True) Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Hora de generación del fichero (formato HHMMSS)' no es válido/a", "Errores en la cabecera")
        End If

        LeeDato(sr, Fila, 4) 'L007 Tipo de fichero: CFIE Fin de entrada, CFIS Fin de salida / retorno
        '                                           CCOM Comunidades autónomas (FINCA)
        '                                           CCAT  Descripción de bienes
        If Fila <> "CFIE" And Fila <> "CFIS" And Fila <> "CCOM" And Fila <> "CCAT" Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Tipo de fichero: CFIE Fin de entrada, CFIS Fin de salida / retorno, CCOM Comunidades autónomas (FINCA), CCAT  Descripción de bienes' no es válido/a", "Errores en la cabecera")
        End If

        LeeDato(sr, Fila, 39) 'L008   Blancos

        ' The period identifier is read past with no check.
        LeeDato(sr, Fila, 21) 'L009   Identificador del periodo

        LeeDato(sr, Fila, 3) 'L010    Código de la entidad destinataria (Cumplimentado por la DGC)
        If Not EsNumero(Fila, True) Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Código de la entidad destinataria (Cumplimentado por la DGC)' no es válido/a", "Errores en la cabecera")
        End If

        LeeDato(sr, Fila, 8) 'L011 Fecha de inicio del periodo (AAAAMMDD)
        If Not esUnaFecha(Trim(Fila), False) Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Fecha de inicio del periodo (AAAAMMDD)' no es válido/a", "Errores en la cabecera")
        End If

        LeeDato(sr, Fila, 8) 'L012 Fecha de finalización del periodo (AAAAMMDD) 
        If Not esUnaFecha(Trim(Fila), False) Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Fecha de finalización del periodo (AAAAMMDD) ' no es válido/a", "Errores en la cabecera")
        End If

        ' The trailing blanks are consumed but not checked, which leaves the reader just after the
        ' header.
        LeeDato(sr, Fila, 863) 'L013  Blancos


        leeCabecera06 = True
        Exit Function
salir:
    End Function
End Class
