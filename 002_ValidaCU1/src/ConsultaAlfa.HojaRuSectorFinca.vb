' Looks up rustic sheet, sector, parcel, region and user data with SQL text built by string
' concatenation and run through ejecutaQuery on the connectors held in G_Paquete. Most functions
' keep the last arguments and result in Static locals, shared by every caller, so a repeat call
' with the same arguments returns without querying; a result is cached only when the function
' reaches the end of its lookup. NombreHojaRuSector first asks LongitudHojaRustica whether the
' municipality's rustic sheet codes are 1 or 6 characters long, then converts between short and
' long sector forms or between a sector and a five-digit aggregated-municipality-plus-zone code.
' QueryFinca only returns SQL text and runs nothing, and failures are swallowed as "", 0 or False.
Partial Public Module ConsultaAlfa

    Public Function NombreHojaRuSector(ByVal CodigoDelegacion As Integer, ByVal CodigoMunicipio As Integer, ByVal CodigoSector As String, Optional ByVal Host As String = "?") As String
        '
        On Error GoTo ControlError
        '
        'Devuelve el codigo de hoja rustica para un codigo de sector.
        Static sDeleg As Integer
        Static sMun As Integer
        Static sCodigo As String
        Static sHoja As String

        If CodigoDelegacion = sDeleg And CodigoMunicipio = sMun And CodigoSector = sCodigo Then
            Return sHoja
        End If
        ' Holds the length of the first active rustic sheet code for the municipality, 1 or 6 in
        ' the branches below, or 0 when no sheet was found.
        Dim LongHoja As String = LongitudHojaRustica(CodigoDelegacion, CodigoMunicipio, G_Paquete.PrefijoODBCCartoConnector, G_Paquete.ODBCCartoConnector, Host)
        'PRIMERO COMPRUEBA QUE NO TRABAJAMOS EN MODO NORMAL
        If modCadenas.Len(CodigoSector) = LongHoja Then
            NombreHojaRuSector = CodigoSector
            Exit Function

        ElseIf modCadenas.Len(CodigoSector) = 1 And LongHoja = 6 Then
            NombreHojaRuSector = CodigoDelegacion.ToString("00") & CodigoMunicipio.ToString("000") & CodigoSector
            Exit Function

        ElseIf modCadenas.Len(CodigoSector) = 6 And LongHoja = 1 Then
            ' Long to short requires the first five characters to be the two-digit delegation plus
            ' three-digit municipality; otherwise a message box is shown and "" returned.
            If modCadenas.Left(CodigoSector, 5) <> CodigoDelegacion.ToString("00") & CodigoMunicipio.ToString("000") Then
                MessageBox.Show("ERROR: HOJA rústica no comienza por DDMMMM. No se puede reducir a 1 carácter.")
                Return ""
            End If
            Return modCadenas.Right(CodigoSector, 1)
        End If

        '
        If Host = "?" Then Host = NombreHost(CodigoDelegacion, CodigoMunicipio)
        Dim sSql As String
        Dim Rs As New DataTable
        ' Without the alphanumeric connector the result is "" and nothing is cached.
        If G_Paquete.ODBCAlfaConnector Is Nothing Then
            Return ""
        End If

        ' A five-character code is read as three digits of aggregated municipality plus two of
        ' zone; any other length is treated as a sector code.
        If Len(CodigoSector) <> 5 Then
            Dim Sector1 As String
            'Contempla modo normal y modificado.
            If Len(CodigoSector) = 1 Then
                ' The alternate form lets the query match whether RUSECTOR stores the short or
                ' long sector: "A" also tries "08019A", while a long code also tries its last
                ' character.
                Sector1 = CodigoDelegacion.ToString("00") & CodigoMunicipio.ToString("000") & CodigoSector
            Else
                Sector1 = modCadenas.Right(CodigoSector, 1)
            End If
            sSql = "select MUN_AGREGADO, ZONA from " & G_Paquete.PrefijoODBCAlfaConnector & "RUSECTOR " & Host & " where DELEGACION = " & CodigoDelegacion & " and MUNICIPIO = " & CodigoMunicipio & " and (SECTOR = '" & Replace(CodigoSector, "'", "''") & "' OR SECTOR='" & Replace(Sector1, "'", "''") & "')"
            Rs = ejecutaQuery(sSql, G_Paquete.ODBCAlfaConnector, 0, False)
            If Rs.Rows.Count = 0 Then
                NombreHojaRuSector = ""
            Else
                Dim MunAux As Integer
                Dim Zona As Integer
                MunAux = Rs.Rows(0)("Mun_Agregado")
                Zona = Rs.Rows(0)("zona")
                ' Aggregated municipality 12 and zone 3 give "01203".
                NombreHojaRuSector = MunAux.ToString("000") & Zona.ToString("00")
            End If

        Else
            ' "01203" parses to 12 and 3; non-digit text throws, which the error handler turns
            ' into "".
            Dim MunAgregado As Integer = Integer.Parse(modCadenas.Left(CodigoSector, 3), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
            Dim ZonaSector As Integer = Integer.Parse(modCadenas.Right(CodigoSector, 2), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
            sSql = "select SECTOR from " & G_Paquete.PrefijoODBCAlfaConnector & "RUSECTOR " & Host & " where DELEGACION = " & CodigoDelegacion & " and MUNICIPIO = " & CodigoMunicipio & " and MUN_AGREGADO = " & MunAgregado.ToString(Globalization.CultureInfo.InvariantCulture) & " AND ZONA = " & ZonaSector.ToString(Globalization.CultureInfo.InvariantCulture)
            Rs = ejecutaQuery(sSql, G_Paquete.ODBCAlfaConnector, 0, False)
            If Rs.Rows.Count = 0 Then
                NombreHojaRuSector = ""
            Else
                NombreHojaRuSector = Rs.Rows(0)("Sector")
            End If

            'Contempla modo normal y modificado.
            If Len(NombreHojaRuSector) = 6 And LongHoja = 1 Then
                NombreHojaRuSector = modCadenas.Right(NombreHojaRuSector, 1)
            End If
            If Len(NombreHojaRuSector) = 1 And LongHoja = 6 Then
                NombreHojaRuSector = CodigoDelegacion.ToString("00") & CodigoMunicipio.ToString("000") & NombreHojaRuSector
            End If

        End If
        '
        sDeleg = CodigoDelegacion
        sMun = CodigoMunicipio
        sCodigo = CodigoSector
        sHoja = NombreHojaRuSector '
        '
        Exit Function
        '
ControlError:
        ' Any runtime error returns "" and leaves the cache as it was.
        Return ""
        '
    End Function

    ''' <summary>
    ''' Returns the length of the first non-empty HOJA among active rustic rows (TIPO 'R', FECHABAJA
    ''' 99999999) in MASA, so 0 when none exists, and caches the sheet per delegation and
    ''' municipality.
    ''' </summary>
    Public Function LongitudHojaRustica(ByVal Delegacion As Integer, ByVal Municipio As Integer, ByVal Prefijo As String, ByVal ConexionCarto As Object, Optional ByVal Host As String = "?") As Integer
        'Longitud por defecto: 1
        Dim Rshoja As New DataTable
        Dim Rs As New DataTable
        Dim sSql As String
        '
        On Error GoTo ControlError
        ' Only the error handler returns this default, because every other exit returns the cached
        ' sheet's length.
        LongitudHojaRustica = 1
        '
        Static sDeleg As Integer
        Static SMun As Integer
        Static SHoja As String
        '
        If Delegacion = sDeleg And Municipio = SMun Then
            ' The cache key ignores Host, prefix and connection, so a change of connection for the
            ' same municipality reuses the old sheet.
            Return modCadenas.Len(SHoja)
        End If
        '
        If Host = "?" Then Host = NombreHost(Delegacion, Municipio)

        '**********
        'HOJA CARTOGRAFICA ES: 6 N3
        '**********

        If modCadenas.InStr(modCadenas.LCase(ConexionCarto.ToString), "dbase", General.CompareMethod.Binary) > 0 Then
            sSql = "SELECT HOJA FROM MASA  WHERE DELEGACIO = " & Delegacion & " AND MUNICIPIO = " & Municipio & " AND TIPO ='R' AND FECHABAJA = 99999999"
        Else
            sSql = "SELECT /*FIRST_ROWS*/ HOJA AS HOJA FROM " & Prefijo & "MASA " & Host & " WHERE DELEGACIO = " & Delegacion & " AND MUNICIPIO = " & Municipio & " AND TIPO ='R' AND FECHABAJA = 99999999"
        End If
        Rshoja = ejecutaQuery(sSql, ConexionCarto, 0, False)
        Dim Hoja As String = ""
        ' Rows are scanned until a non-empty HOJA appears; null values go through nvl with an
        ' empty default.
        For n As Integer = 0 To Rshoja.Rows.Count - 1
            Hoja = nvl(Rshoja.Rows(n)("Hoja"), "")
            If Hoja <> "" Then Exit For
        Next
        Rshoja.Dispose()
        sDeleg = Delegacion
        SMun = Municipio
        SHoja = Hoja

        ' With no sheet found this is 0, so neither the 1- nor the 6-character branch of
        ' NombreHojaRuSector applies.
        Return modCadenas.Len(SHoja)
        '
ControlError:
        Return LongitudHojaRustica
        '
    End Function

    ''' <summary>
    ''' Returns a date as Year*10000+Month*100+Day (month 7, day 9 end in 0709): today when the
    ''' parcel's ESTADO is "E", otherwise the date of the file named by its EJERCICIO_EXP,
    ''' NUMERO_EXP and CONTROL_EXP, falling back to today when that file is missing, and 0 when the
    ''' parcel is missing.
    ''' </summary>
    Public Function CompruebaFechaEstable(ByVal Delegacion As Integer, ByVal Municipio As Integer, ByVal pCatastral1 As String, ByVal pCatastral2 As String) As Integer
        Static sDeleg As Integer
        Static SMun As Integer
        Static sPcat1 As String
        Static sPcat2 As String
        Static Fecha As Integer
        Dim sql As String
        '
        On Error GoTo Label
        '
        If Delegacion = sDeleg And Municipio = SMun And sPcat1 = pCatastral1 And sPcat2 = pCatastral2 Then
            Return Fecha
        End If
        '
        Dim DT As New DataTable
        ' With no connector the result stays 0, but the arguments are still cached with that 0.
        If G_Paquete.ODBCAlfaConnector IsNot Nothing Then
            sql = "select ESTADO, EJERCICIO_EXP, NUMERO_EXP, CONTROL_EXP from "
            sql = sql & G_Paquete.PrefijoODBCAlfaConnector & "FINCA "
            sql = sql & "where DELEGACION = " & Delegacion
            sql = sql & " and MUNICIPIO = " & Municipio
            sql = sql & " and PCATASTRAL1 = '" & Replace(pCatastral1, "'", "''") & "'"
            sql = sql & " and PCATASTRAL2 = '" & Replace(pCatastral2, "'", "''") & "'"
            DT = ejecutaQuery(sql, G_Paquete.ODBCAlfaConnector, 0, False)
            If DT.Rows.Count = 0 Then
                CompruebaFechaEstable = 0
            Else
                If Trim(DT.Rows(0)("Estado")) = "E" Then
                    Dim Feca As Date
                    Feca = FechaActual(Nothing)
                    CompruebaFechaEstable = Year(Feca) * 10000 + Month(Feca) * 100 + General.Day(Feca)
                Else
                    Dim Feca As Date
                    Feca = FechaActual(Nothing)
                    Dim Ejer As Integer = DT.Rows(0)("Ejercicio_exp")
                    Dim Num As Integer = DT.Rows(0)("Numero_exp")
                    Dim Cont As Integer = DT.Rows(0)("Control_exp")
                    DT.Dispose()
                    ' The file lookup uses the EXPEDIENTE table without the connector prefix,
                    ' keyed by year, number and control.
                    DT = ejecutaQuery("select fecha, abierto from expediente e where ejercicio = " & Ejer & " And numero=" & Num & " AND CONTROL= " & Cont, G_Paquete.ODBCAlfaConnector, 0, False)
                    If DT.Rows.Count > 0 Then
                        Feca = DT.Rows(0)("Fecha")
                    End If
                    CompruebaFechaEstable = Year(Feca) * 10000 + Month(Feca) * 100 + General.Day(Feca)
                End If
            End If
        End If

        sDeleg = Delegacion
        SMun = Municipio
        sPcat1 = pCatastral1
        sPcat2 = pCatastral2
        '
        Fecha = CompruebaFechaEstable
        Exit Function
Label:
        ' Errors return 0 without updating the cache.
        Return 0
    End Function


    ''' <summary>
    ''' The Static locals start at 0, so province 0 returns 0 without a query; the value read as
    ''' text is converted implicitly to Integer.
    ''' </summary>
    Public Function GetAutonomia(ByVal CodigoProvincia As Integer) As Integer

        On Error GoTo ControlError
        Static sProv As Integer
        Static sRes As Integer
        If CodigoProvincia = sProv Then Return sRes
        ' These early exits and the no-row exit return 0 and do not cache.
        If G_Paquete Is Nothing Then Exit Function
        If G_Paquete.ODBCAlfaConnector Is Nothing Then Exit Function

        Dim sql As String
        sql = "select AUTONOMIA from " & G_Paquete.PrefijoODBCAlfaConnector & "provincia "
        sql = sql & "where PROVINCIA = " & CodigoProvincia
        ' The query runs on the cartographic connector even though the table prefix comes from the
        ' alphanumeric one.
        Dim DT As DataTable = ejecutaQuery(sql, G_Paquete.ODBCCartoConnector, 0, False)
        If DT.Rows.Count = 0 Then
            Exit Function
        Else
            GetAutonomia = DT.Rows(0)("autonomia").ToString
        End If
        sProv = CodigoProvincia
        sRes = GetAutonomia
        Exit Function
ControlError:
        Return 0
    End Function

    ''' <summary>
    ''' Searches USUARIOS by COD_USU, then by ALIAS if nothing matched, and caches only a found
    ''' name.
    ''' </summary>
    Public Function GetNombreUsuario(ByVal CodUsu As String) As String
        Try
            Static UltCodUsu As String
            Static UltNombreUsu As String

            ' Because VB treats "" as equal to Nothing, an empty code on the first call returns
            ' the uninitialised cached name without querying.
            If CodUsu = UltCodUsu Then Return UltNombreUsu

            GetNombreUsuario = ""
            If G_Paquete Is Nothing Then Exit Function
            If G_Paquete.ODBCAlfaConnector IsNot Nothing Then
                Dim sql As String
                sql = "select NOM_USU from " & G_Paquete.PrefijoODBCAlfaConnector & "USUARIOS "
                sql = sql & "where COD_USU = '" & Replace(CodUsu, "'", "''") & "'"
                Dim DT As DataTable = ejecutaQuery(sql, G_Paquete.ODBCCartoConnector, 0, False)
                If DT.Rows.Count = 0 Then
                    sql = "select NOM_USU from " & G_Paquete.PrefijoODBCAlfaConnector & "USUARIOS "
                    sql = sql & "where ALIAS = '" & Replace(CodUsu, "'", "''") & "'"
                    DT = ejecutaQuery(sql, G_Paquete.ODBCCartoConnector, 0, False)
                End If
                If DT.Rows.Count = 0 Then Exit Function
                GetNombreUsuario = DT.Rows(0)("NOM_USU").ToString
                UltCodUsu = CodUsu
                UltNombreUsu = GetNombreUsuario
            End If

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Builds and returns the parcel SELECT without running it; "" on any failure.
    ''' </summary>
    Public Function QueryFinca(ByVal Delegacion As Integer, ByVal Municipio As Integer, ByVal pCatastral1 As String, ByVal pCatastral2 As String, Optional ByVal Host As String = "?", _
                               Optional ByVal Prefijo As String = "", Optional ByVal FechaBusqueda As String = "") As String
        Try


            If Host = "?" Then Host = NombreHost(Delegacion, Municipio)

            Dim USUARIO As String = ""
            ' The "USU_" prefix limits rows to those modified by the current database user.
            If Prefijo = "USU_" Then
                USUARIO = " AND USUARIO_MOD ='" & G_Paquete.UsuarioBDAlfa & "'"
            End If

            Dim BIC As String = " OR a.tipo_finca='BIC'"
            ' Dropping the BIC alternative affects only the UPPER branch, because the other branch
            ' always includes it.
            If Prefijo = "AUXCAT_" Then
                BIC = ""
            End If

            If FechaBusqueda = "99999999" Then FechaBusqueda = ""

            ' A search date switches to the "c" table variant, replacing any prefix the caller
            ' passed.
            If FechaBusqueda <> "" Then Prefijo = "c"


            If G_Paquete.UpperODBCAlfaConnector = "UPPER" Then
                ' Joins the street table with Oracle-style outer joins (+) to build an address
                ' column; the host is appended directly to each table name.
                QueryFinca = "select b.SIGLA || ' ' || b.denominacion || ', ' ||  a.numero || ' ' || a.numero_dup as direccion, a.* , '" & Host & "' as NOMBREHOST, b.fecha_baja from " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & "finca" & Host & " a, " & G_Paquete.PrefijoODBCAlfaConnector & "via" & Host & " b " & "where " & " ((a.delegacion = " & Delegacion & " and a.municipio = " & Municipio & ") " & BIC & ")" & " and a.pcatastral1 = '" & Replace(pCatastral1, "'", "''") & "'" & " and a.pcatastral2 = '" & Replace(pCatastral2, "'", "''") & "'" & " and b.via (+) = a.via" & " and b.delegacion (+) = a.delegacion" & " and b.municipio (+) = a.municipio" & USUARIO
            Else
                QueryFinca = "select a.* , '" & Host & "' as NOMBREHOST  from " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & "finca" & Host & " a " & "where " & " ((a.delegacion = " & Delegacion & " and a.municipio = " & Municipio & ") OR a.tipo_finca='BIC')" & " and pcatastral1 = '" & Replace(pCatastral1, "'", "''") & "'" & " and pcatastral2 = '" & Replace(pCatastral2, "'", "''") & "'" & USUARIO
            End If

            If FechaBusqueda <> "" Then
                Dim Fecha_ As String = FechaBusqueda
                ' A seven-character value is read as yyyymdd and becomes yyyy0mdd; other lengths
                ' are sliced as yyyymmdd.
                If Fecha_.Length = 7 Then Fecha_ = Fecha_.Substring(0, 4) & "0" & Fecha_.Substring(4) ' SI LA MES SOLO TIENE UN CARACTER.
                Dim mes As Integer = Fecha_.Substring(4, 2)
                Dim dia As Integer = Fecha_.Substring(6, 2)
                Dim año As Integer = Fecha_.Substring(0, 4)
                ' The Date is converted back to text by implicit conversion, so the literal
                ' follows the current culture; an invalid month or day throws and the catch
                ' returns "".
                FechaBusqueda = New Date(año, mes, dia)
                QueryFinca = QueryFinca & " and a.desde <='" & FechaBusqueda & "' and (a.desdeh >'" & FechaBusqueda & "' or a.desdeh is null)"
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True when the fixed view has a row whose VPD and DELEGACION both equal Del and whose
    ''' MUNICIPIO equals Mun; the result is cached per pair.
    ''' </summary>
    Public Function CamposEspecificosDeshabilitados(ByVal Del As Integer, ByVal Mun As Integer) As Boolean
        Try

            Static DelAnt As Integer
            ' The previous municipality is kept as String and compared to the Integer argument
            ' through implicit conversion.
            Static MunAnt As String
            Static CampoEsp As Boolean
            If Del = DelAnt And Mun = MunAnt Then Return CampoEsp

            Dim sql As String = "SELECT MUNICIPIO FROM SIC.VREF_ADVR_AUX WHERE VPD =" & Del & " AND DELEGACION =" & Del & " AND MUNICIPIO =" & Mun

            Dim Rs As DataTable = ejecutaQuery(sql, G_Paquete.ODBCAlfaConnector, 0, False)

            Dim RESULT As Boolean = False
            If Rs.Rows.Count > 0 Then RESULT = True

            Rs.Dispose()
            Rs = Nothing

            DelAnt = Del
            MunAnt = Mun
            CampoEsp = RESULT

            Return RESULT

        Catch ex As Exception
            ' After an error is reported, the function falls through to return False, and the
            ' cache is not updated.
            ShowError("CamposEspecificosDeshabilitados", ex, False)
        End Try

        Return False

    End Function
End Module
