' Builds Oracle SQL text for the cadastral alphanumeric database and runs lookups through
' ejecutaQuery on G_Paquete.ODBCAlfaConnector. Table names are made by joining
' PrefijoODBCAlfaConnector, an optional prefix, a base name and a host suffix, and string keys
' have single quotes doubled. QueryBICECargo executes the text from QueryBICE_Finca to decide
' which query to return. Several lookups keep the last inputs and result in Static locals, so a
' repeated call with the same keys skips the database; each such cache holds one entry shared by
' every caller. Most failures become an empty string or a fallback value instead of an exception.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports CatObjects

Partial Public Module ConsultaAlfa


    '*****************************************************************************
    'Funcion   : consulta de los titulares y cargos de un CIF (bajo SIGECA)
    'Fecha     : 04/03/2009
    'Parametros: CIF : CIF del bien
    'Devuelve  : Instruccion
    '*****************************************************************************
    Function QueryCargos_titular(ByVal CIF As String, Optional ByVal host As String = " ") As String

        ' Any runtime error, such as G_Paquete being Nothing, jumps to tratar_error and returns an
        ' empty string instead of raising.
        On Error GoTo tratar_error

        'Crear la instruccion
        If G_Paquete.UpperODBCAlfaConnector = "UPPER" Then
            ' The (+) markers are Oracle outer joins, so each derecho row for the CIF is returned
            ' even when no INMUEBLE, via or municipio row matches, with nulls in those columns;
            ' the host goes into every table name and is also returned as the literal column
            ' NOMBREHOST.
            QueryCargos_titular = " select /*SIGCA3 */ b.* ,c.via, c.SIGLA || ' ' || c.denominacion || ', ' || a.numero as direccion, " & _
                                "d.DENOMINACION as NOMBREMUNICIPIO,a.superficie,a.sup_comun, a.coef_propiedad, " & _
                                "a.tipo_propiedad, a.v_suelo, a.v_construccion, a.v_catastral,a.origen_valor_base,a.valor_base, " & _
                                "a.aarev,a.aa_efectos, a.aa_catastral,a.aa_constr,a.cargo_dc1, a.cargo_dc2, a.numero, a.numero_dup, " & _
                                "a.escalera, a.planta, a.puerta, a.bloque, a.km, a.numero2, a.numero2_dup, a.clase, " & _
                                "'" & host & "' as NOMBREHOST " & _
                                "from " & G_Paquete.PrefijoODBCAlfaConnector & "INMUEBLE" & host & "  a, " & G_Paquete.PrefijoODBCAlfaConnector & "derecho" & host & "  b, " & G_Paquete.PrefijoODBCAlfaConnector & "via" & host & "  c, " & G_Paquete.PrefijoODBCAlfaConnector & "municipio" & host & " d " & _
                                "where b.CIF = '" & If(CIF, "").Replace("'", "''") & "' and a.CARGO (+) = b.CARGO and a.DELEGACION (+) = b.DELEGACION " & _
                                " and a.MUNICIPIO (+) = b.MUNICIPIO and a.PCATASTRAL1 (+) = b.PCATASTRAL1 " & _
                                " and a.PCATASTRAL2 (+) = b.PCATASTRAL2 " & _
                                " and c.DELEGACION (+) = a.DELEGACION" & _
                                " and c.MUNICIPIO (+) = a.MUNICIPIO " & _
                                " and c.VIA (+) = a.VIA " & _
                                " and d.MUNICIPIO (+) = b.MUNICIPIO" & _
                                " and d.DELEGACION (+) = b.DELEGACION"
        Else
            ' This branch uses plain inner joins, so a derecho row appears only when matching
            ' INMUEBLE and municipio rows exist, and it returns INMUEBLE columns rather than
            ' derecho columns.
            QueryCargos_titular = " select d.DENOMINACION as NOMBREMUNICIPIO,a.* , " & _
                                "'" & host & "' as NOMBREHOST " & _
                                " from " & G_Paquete.PrefijoODBCAlfaConnector & "INMUEBLE" & host & " a, " & G_Paquete.PrefijoODBCAlfaConnector & "derecho" & host & " b, " & G_Paquete.PrefijoODBCAlfaConnector & "municipio" & host & " d " & _
                                "where b.CIF = '" & If(CIF, "").Replace("'", "''") & "' and b.CARGO = a.CARGO and b.DELEGACION = a.DELEGACION " & _
                                " and b.MUNICIPIO = a.MUNICIPIO and b.PCATASTRAL1 = a.PCATASTRAL1 " & _
                                " and b.PCATASTRAL2 = a.PCATASTRAL2" & _
                                " and d.MUNICIPIO = a.MUNICIPIO and d.DELEGACION = a.DELEGACION"
        End If
        Exit Function
tratar_error:
        QueryCargos_titular = ""
    End Function

    Function QueryBICECargo(ByVal Delegacion As Integer, ByVal Municipio As Integer, ByVal pCatastral1 As String, ByVal pCatastral2 As String, Optional ByVal host As String = "?", Optional ByVal Prefijo As String = "") As String
        On Error GoTo tratar_error
        Dim qy As String
        Dim dt As New DataTable

        ' The "?" sentinel makes the host come from NombreHost; resolving it here means the
        ' BICE_finca query and the fallback query both use the same host.
        If host = "?" Then
            host = NombreHost(Delegacion, Municipio)
        End If


        qy = QueryBICE_Finca(Delegacion, Municipio, pCatastral1, pCatastral2, host, Prefijo)
        ' This builder queries the database itself, so it needs a working connector even though it
        ' only returns SQL text.
        dt = ejecutaQuery(qy, G_Paquete.ODBCAlfaConnector, 0, False)
        ' When the parcel has no BICE_finca row, the query text comes from QueryCargo with the
        ' same arguments.
        If dt.Rows.Count = 0 Then
            QueryBICECargo = QueryCargo(Delegacion, Municipio, pCatastral1, pCatastral2, host, Prefijo)
        Else
            ' Delegacion and municipio are taken from the first BICE_finca row rather than from
            ' the arguments, so the returned query follows the codes stored for the finca; they
            ' are numeric and are concatenated without quotes.
            QueryBICECargo = "SELECT /*+ FIRST_ROWS */ A.* from " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & "INMUEBLE" & host & " a " & _
                "where " & _
                "     a.delegacion  =  " & dt.Rows(0).Item("Delegacion") & _
                " and a.municipio   =  " & dt.Rows(0).Item("Municipio") & _
                " and a.PCATASTRAL1 = '" & If(pCatastral1, "").Replace("'", "''") & "'" & _
                " and a.PCATASTRAL2 = '" & If(pCatastral2, "").Replace("'", "''") & "'"
        End If
        Exit Function
tratar_error:
        QueryBICECargo = String.Empty
    End Function

    Function QueryBICE_Finca(ByVal Delegacion As Integer, ByVal Municipio As Integer, ByVal pCatastral1 As String, ByVal pCatastral2 As String, Optional ByVal host As String = "?", Optional ByVal Prefijo As String = "") As String
        On Error GoTo tratar_error
        If host = "?" Then
            host = NombreHost(Delegacion, Municipio)
        End If


        ' Only the two parcel references filter the rows; delegacion and municipio are used only
        ' to choose the host.
        QueryBICE_Finca = "select /*+ FIRST_ROWS*/ a.* , '" & host & "' as NOMBREHOST from " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & "BICE_finca" & host & " a " & _
                        "where a.pcatastral1 = '" & If(pCatastral1, "").Replace("'", "''") & "'" & _
                        " and a.pcatastral2 = '" & If(pCatastral2, "").Replace("'", "''") & "'"

        Exit Function
tratar_error:
        QueryBICE_Finca = String.Empty
    End Function

    ''' <summary>
    ''' Splits Cadena into a Collection of tokens: spaces and characters accepted by EsNumero
    ''' accumulate, and any other character acts as a separator that is dropped and flushes the
    ''' buffer. If EsNumero accepts digits, "12 34A5" gives "12" and "34" at the A, then "5" at the
    ''' end. An empty string returns an empty collection.
    ''' </summary>
    Public Function SacarLosCampos2(ByVal Cadena As String) As Collection
        Dim Campos As New Collection
        Dim i, ub, UbiEspacio, valor As Integer
        Dim Vstring As String = ""
        Dim Letra As String
        'recorremos toda la cadena

        valor = Len(Cadena)
        For i = 1 To valor
            'Sacamos de la cadena, letra por letra
            Letra = Mid(Cadena, i, 1)
            'Si la letra es diferente al espacio en blanco significa que es un
            'caracter que forma parte de la cadena que buscamos
            If Letra <> " " And Not (EsNumero(Letra)) Or (i = Len(Cadena)) Then
                ' On the last character a numeric one is appended before the flush; a last space
                ' or separator is not kept.
                If (i = Len(Cadena)) Then
                    If (EsNumero(Letra)) Then
                        Vstring = Vstring & Letra
                    End If
                End If
                Vstring = Trim(Vstring)
                'Encuentra la posicion del primer espacio
                UbiEspacio = InStr(1, Vstring, " ")

                ' Trim after each cut means runs of spaces produce no empty tokens inside the
                ' buffer.
                Do While UbiEspacio <> 0
                    'sacamos del principio hasta el primer espacio y lo metemos en el vector
                    Campos.Add(Mid(Vstring, 1, UbiEspacio - 1), "", "")
                    'Del resto de la cadena volvemos a buscar la posicion del primer espacio
                    Vstring = Trim(Mid(Vstring, UbiEspacio + 1, Len(Vstring) - UbiEspacio))
                    UbiEspacio = InStr(1, Vstring, " ")
                Loop
                ' The remainder is always added, so a separator with an empty buffer, as in two
                ' separators in a row, adds an empty string.
                Campos.Add(Vstring, "", "")

                'Ponemos Vstring a blancos para crear otra nueva cadena
                Vstring = ""
            Else
                Vstring = Vstring & Letra
            End If
        Next i

        SacarLosCampos2 = Campos

    End Function

    ''' <summary>
    ''' Resolves the name in two steps: municipio gives the gerencia code, then gerencia with
    ''' delegacion gives its DENOMINACION; the last successful pair and name are cached in Statics.
    ''' </summary>
    Public Function NombreGerencia(ByVal CodigoDelegacion As Integer, ByVal CodigoMunicipio As Integer) As String
        'devuelve el nombre de la gerenica a partir de la delegacion y municipio
        On Error GoTo tratar_error
        Dim qy As String
        Dim dt As New DataTable, Gerencia As Integer
        Static ultDelegacion As Integer
        Static ultMunicipio As Integer
        Static ultgerencia As String

        'Si es la misma entrada no mandar el query
        If CodigoDelegacion = ultDelegacion And CodigoMunicipio = ultMunicipio Then
            NombreGerencia = ultgerencia
            Exit Function
        End If

        ' Without a package or connector the name falls back to NombreDelegacion.
        If G_Paquete Is Nothing Then
            GoTo tratar_error
        End If
        If G_Paquete.ODBCAlfaConnector Is Nothing Then
            GoTo tratar_error
        End If



        qy = "select GERENCIA from " & G_Paquete.PrefijoODBCAlfaConnector & "municipio " & _
                "where DELEGACION = " & CodigoDelegacion & " and MUNICIPIO = " & CodigoMunicipio

        dt = ejecutaQuery(qy, G_Paquete.ODBCAlfaConnector, 0, False)

        ' A municipality with no row also falls back to the delegation name, and that fallback is
        ' not cached.
        If dt.Rows.Count = 0 Then
            GoTo tratar_error
        Else
            Gerencia = dt.Rows(0).Item("Gerencia")
        End If


        qy = "select DENOMINACION from " & G_Paquete.PrefijoODBCAlfaConnector & "gerencia " & _
                "where DELEGACION = " & CodigoDelegacion & " and GERENCIA = " & Gerencia

        dt = ejecutaQuery(qy, G_Paquete.ODBCAlfaConnector, 0, False)

        Dim NomGerencia As String

        ' A missing gerencia row yields an empty name, and that empty name is cached for this
        ' pair.
        If dt.Rows.Count = 0 Then
            NomGerencia = ""
        Else
            NomGerencia = dt.Rows(0).Item("denominacion")
        End If

        ultDelegacion = CodigoDelegacion
        ultMunicipio = CodigoMunicipio
        ultgerencia = NomGerencia
        NombreGerencia = NomGerencia

        Exit Function

tratar_error:
        ' Error results are not stored, so the next call with the same codes queries again.
        NombreGerencia = NombreDelegacion(CodigoDelegacion)
    End Function

    ''' <summary>
    ''' Obtener el tipo de gerencia (linea1_gerencia)
    ''' </summary>
    Public Function GetTipoGerencia(ByVal Delegacion As Integer, ByVal Municipio As Integer) As String

        Dim qy As String
        Dim dt As DataTable

        ' One-entry cache keyed on delegacion and municipio; it is updated only when the lookup
        ' finishes without an exception.
        Static ult_Delegacion As Integer
        Static ult_Municipio As Integer
        Static ult_Resultado As String

        Try
            GetTipoGerencia = ""

            If Delegacion = ult_Delegacion And Municipio = ult_Municipio Then
                GetTipoGerencia = ult_Resultado
                Exit Function
            End If

            ' This pair gets a fixed text with no query.
            If Delegacion = 50 And Municipio = 900 Then
                GetTipoGerencia = "GERENCIA REGIONAL"
            Else
                dt = New DataTable

                ' The filter uses only delegacion and activa='S', so the municipio does not affect
                ' the result beyond the cache key; the first returned row wins.
                qy = "SELECT  linea1_gerencia, linea2_gerencia, denominacion from " & G_Paquete.PrefijoODBCAlfaConnector & _
                     "gerencia where delegacion=" & Delegacion & " and activa='S'"

                dt = ejecutaQuery(qy, G_Paquete.ODBCAlfaConnector, 0, False)

                ' With no rows, Rows(0) throws, the Catch reports it, and the function returns the
                ' empty string set at the start without updating the cache.
                GetTipoGerencia = dt.Rows(0).Item("linea1_gerencia")
            End If

            ult_Delegacion = Delegacion
            ult_Municipio = Municipio
            ult_Resultado = GetTipoGerencia
        Catch ex As Exception
            ShowError("GettipoGerencia", ex, True)
        End Try

    End Function

    ''' <summary>
    ''' Obtener tipo de inmueble
    ''' </summary>
    Public Function TipoBienInmueble(ByVal CodigoDelegacion As Integer, ByVal CodigoMunicipio As Integer, _
                                     ByVal pCat1 As String, ByVal pCat2 As String, ByVal cargo As Integer, _
                                     Optional ByVal host As String = "?") As String
        'encuentra la clase del inmueble
        On Error GoTo tratar_error
        Dim qy As String
        Dim dt As New DataTable

        Static ult_CodigoDelegacion As Integer
        Static ult_CodigoMunicipio As Integer
        Static ult_pCat1 As String
        Static ult_pCat2 As String
        Static ult_cargo As Integer
        Static ult_Resultado As String

        ' The host is resolved before the cache check, so NombreHost runs even when the cached
        ' result is returned; the host is not part of the cache key.
        If host = "?" Then
            host = NombreHost(CodigoDelegacion, CodigoMunicipio)
        End If

        TipoBienInmueble = ""

        ' The cache key is the five identifying values; a hit returns the last class without
        ' touching the database.
        If CodigoDelegacion = ult_CodigoDelegacion And CodigoMunicipio = ult_CodigoMunicipio And pCat1 = ult_pCat1 And pCat2 = ult_pCat2 And cargo = ult_cargo Then
            TipoBienInmueble = ult_Resultado
            Exit Function
        End If


        qy = "select CLASE from " & G_Paquete.PrefijoODBCAlfaConnector & "INMUEBLE" & host & " " & _
                "where DELEGACION = " & CodigoDelegacion & " and MUNICIPIO = " & CodigoMunicipio & " and PCATASTRAL1 = '" & If(pCat1, "").Replace("'", "''") & "'" & _
                " and PCATASTRAL2 = '" & If(pCat2, "").Replace("'", "''") & "'" & _
                " and cargo = " & cargo

        dt = ejecutaQuery(qy, G_Paquete.ODBCAlfaConnector, 0, False)

        If dt.Rows.Count = 0 Then
            TipoBienInmueble = ""
        Else
            ' nvl turns a database null CLASE into an empty string; no row also gives an empty
            ' string, and both are cached.
            TipoBienInmueble = nvl(dt.Rows(0).Item("Clase"), "")
        End If

        'Guardar cargo del ultimo pCat1 y pcat2
        ult_CodigoDelegacion = CodigoDelegacion
        ult_CodigoMunicipio = CodigoMunicipio
        ult_pCat1 = pCat1
        ult_pCat2 = pCat2
        ult_cargo = cargo
        ult_Resultado = TipoBienInmueble

        Exit Function

tratar_error:
        ' Errors return an empty string and leave the cache unchanged.
        TipoBienInmueble = ""
    End Function

    ''' <summary>
    ''' Returns the gerencia code of a municipality, or 2 when the package or connector is missing,
    ''' no row matches, or any error occurs.
    ''' </summary>
    Public Function GerenciaMunicipio(ByVal Delegacion As Integer, ByVal Municipio As Integer) As Integer
        On Error GoTo tratar_error
        Dim qy As String
        Dim dt As New DataTable


        If G_Paquete Is Nothing Then
            GoTo tratar_error
        End If
        If G_Paquete.ODBCAlfaConnector Is Nothing Then
            GoTo tratar_error
        End If

        qy = "select GERENCIA from " & G_Paquete.PrefijoODBCAlfaConnector & "MUNICIPIO" & _
        " where delegacion = " & Delegacion & _
        " and municipio =" & Municipio

        dt = ejecutaQuery(qy, G_Paquete.ODBCAlfaConnector, 0, False)

        If dt.Rows.Count = 0 Then
            Return 2
        Else
            ' With Option Strict Off the column value is converted implicitly to Integer.
            Return dt.Rows(0).Item("Gerencia")
        End If

tratar_error:
        Return 2
    End Function

    Public Function GetFechaNum(Optional ByVal dataConnection As Object = Nothing) As Integer

        Try
            ' The yyyyMMdd string is converted implicitly to Integer, so the result reads as a
            ' date-shaped number.
            Return FechaActual(dataConnection).ToString("yyyyMMdd")
        Catch ex As Exception
            ' If the connection-based call or conversion fails, the date is read again with
            ' Nothing and the same number is built arithmetically.
            Dim FechaServidor As DateTime = FechaActual(Nothing)
            Return Year(FechaServidor) * 10000 + Month(FechaServidor) * 100 + Day(FechaServidor)
        End Try
    End Function

    Public Function AliasUsuarioSIGECA(ByVal usuario As String, ByVal Conexion As Object) As String
        Dim q As String
        Dim dt As DataTable
        Static ultimoUsuario As String
        Static ultimoAlias As String

        AliasUsuarioSIGECA = ""
        ' The cache check runs before the empty-user check, so a repeated user returns the stored
        ' alias without a query.
        If usuario = ultimoUsuario Then
            AliasUsuarioSIGECA = ultimoAlias
            Exit Function
        End If

        If usuario = "" Then
            Exit Function
        End If

        dt = New DataTable
        If Conexion Is Nothing Then
            Exit Function
        End If
        ' Calls the database function alias from dual; if it returns null, the call is repeated
        ' with the user name upper-cased.
        q = "select alias ('" & usuario.Replace("'", "''") & "') from dual"
        dt = ejecutaQuery(q, Conexion, 0, False)
        ' Rows(0) is read directly, so an empty result raises to the caller, as this function has
        ' no error handler.
        If (DBNull.Value.Equals(dt.Rows(0).Item(0))) Then
            q = "select alias ('" & UCase(usuario.Replace("'", "''")) & "') from dual"
            dt = ejecutaQuery(q, Conexion, 0, False)
        End If
        AliasUsuarioSIGECA = nvl(dt.Rows(0).Item(0), "")
        ultimoUsuario = usuario
        ultimoAlias = AliasUsuarioSIGECA


    End Function
    Public Function QueryBICE(ByVal pCatastral1 As String, ByVal pCatastral2 As String) As String
        On Error GoTo tratar_error


        ' Unlike the other builders, the BICE table name gets no prefix or host suffix, and the
        ' parcel columns are pc1 and pc2.
        QueryBICE = "select a.* " & _
                    " from BICE a" & _
                    " where a.pc1 = '" & If(pCatastral1, "").Replace("'", "''") & "' and " & _
                    "a.pc2 = '" & If(pCatastral2, "").Replace("'", "''") & "'"


        Exit Function
tratar_error:
        QueryBICE = ""
    End Function


End Module
