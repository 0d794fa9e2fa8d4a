' Builds SQL SELECT text for one cadastral reference, keyed by DELEGACION, MUNICIPIO, PCATASTRAL1
' and PCATASTRAL2: its rights holders with their person data, its constructions, its land rows and
' its cargo rows. Each builder first passes the two reference strings through LiteralSql and puts
' the result inside quoted literals. Table names start with G_Paquete.PrefijoODBCAlfaConnector.
' Some builders take a yyyyMMdd FechaBusqueda, which switches to "c"-prefixed tables and keeps
' only row versions valid on that day. Builders return an empty string on any runtime error.
' dtOrdenadoPor supplies the ORDER BY column lists for the tables these queries read.
Imports CatObjects
Imports CatObjects.SIGCA_Objetos
Imports CatObjects.DGCObjetos

Partial Public Module ConsultaAlfa

    Private dp As Integer

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'X becomes
    ''' O''X. Nothing is returned as is, and later &amp; concatenation treats it as empty text.
    ''' </summary>
    Private Function LiteralSql(ByVal valor As String) As String
        If valor Is Nothing Then
            Return valor
        End If
        Return valor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the rights-holder query for a reference. The default cargo of -1 means no CARGO
    ''' filter, and then a.cargo is added as the first column.
    ''' </summary>
    Public Function QueryPersona_Cotitular(ByVal Delegacion As Integer,
                          ByVal Municipio As Integer,
                          ByVal pCatastral1 As String,
                          ByVal pCatastral2 As String,
                 Optional ByVal cargo As Integer = -1,
                 Optional ByVal host As String = "?",
                 Optional ByVal Prefijo As String = "",
                 Optional ByVal FechaBusqueda As String = ""
                          ) As String

        Dim _Query As String

        QueryPersona_Cotitular = ""

        Try

            pCatastral1 = LiteralSql(pCatastral1)
            pCatastral2 = LiteralSql(pCatastral2)

            ' "?" marks that no host was passed. The resolved host is written as the literal
            ' NOMBREHOST column and is also appended to the derecho and persona table names.
            If host = "?" Then
                host = NombreHost(Delegacion, Municipio)
            End If
            ' 99999999 is treated as no search date, so current tables and no temporal filter are
            ' used.
            If FechaBusqueda = "99999999" Then
                FechaBusqueda = ""
            End If
            ' A date forces the "c" prefix, so the AUXCAT_ branch below is only reached when no
            ' date is given.
            If FechaBusqueda <> "" Then
                Prefijo = "c"
            End If
            If Prefijo = "AUXCAT_" Then
                ' The AUXCAT_ branch reads all columns of the single dere_repre table, with no
                ' host suffix, no persona join and no temporal filter.
                _Query = " * " & _
                             "FROM " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & "dere_repre " & "a " & _
                             "where a.DELEGACION = " & Delegacion & " and a.MUNICIPIO = " & Municipio & _
                             " and a.PCATASTRAL1 = '" & pCatastral1 & "' and a.PCATASTRAL2 = '" & pCatastral2 & "'"

                ' This branch adds the CARGO condition only when a cargo is given.
                _Query = "select /*SIGCA3 */ " & _
                         _Query
                If cargo >= 0 Then
                    _Query = _Query & " and a.CARGO = " & cargo
                End If
            Else
                ' The normal branch lists derecho columns (alias a) and persona columns (alias b),
                ' formats fec_fallecido with to_char and carries the host as NOMBREHOST.
                _Query = " b.cif, b.apenom, a.derecho, a.pct_derecho, a.nif_conyuge, a.nif_cb, b.fonetico, b.clper, b.delegacion, b.provincia," & _
                          "b.municipio,b.entidad,b.poblacion,b.via,b.sigla,b.den_via,b.numero,b.numero_dup,b.bloque,b.escalera,b.planta,b.puerta,b.km,b.resto_dir,b.dp,b.apartado_correos,b.pais,b.ocif,b.numero2,b.numero2_dup,b.ind_ant,b.ape_pos,b.nom_pos,a.tipo_movto,a.motivo_movto,a.estado,a.modificacion,a.usuario,a.desde,b.cod_agencia,a.ejercicio_exp,a.numero_exp,a.control_exp,to_char(b.fec_fallecido) fec_fallecido " & _
                          ",a.pcatastral1, a.pcatastral2, " & _
                          "'" & host & "' as NOMBREHOST " & _
                                       " from " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & "derecho" & host & " a, " & _
                                                  G_Paquete.PrefijoODBCAlfaConnector & "persona" & host & " b " & _
                            "where a.DELEGACION = " & Delegacion & " and a.MUNICIPIO = " & Municipio & _
                            " and a.PCATASTRAL1 = '" & pCatastral1 & "' and a.PCATASTRAL2 = '" & pCatastral2 & "'"

                If FechaBusqueda <> "" Then
                    Dim MiFechaBusqueda As String = FechaBusqueda
                    ' A 7-character value has a one-digit month, which gets a leading zero so
                    ' that the fixed offsets below still cover 8 characters.
                    If MiFechaBusqueda.Length = 7 Then
                        MiFechaBusqueda = MiFechaBusqueda.Substring(0, 4) & "0" & MiFechaBusqueda.Substring(4)
                    End If
                    Dim dd As Integer
                    Dim MM As Integer
                    Dim Yyyy As Integer
                    ' Fixed offsets read year 0-3, month 4-5 and day 6-7. A non-numeric part or an
                    ' impossible date throws here, and the Catch then returns an empty string.
                    MM = MiFechaBusqueda.Substring(4, 2)
                    dd = MiFechaBusqueda.Substring(6, 2)
                    Yyyy = MiFechaBusqueda.Substring(0, 4)
                    Dim elegida As DateTime = New DateTime(Yyyy, MM, dd)
                    ' CStr formats the date with the current culture's date format, and the
                    ' database receives that text inside quotes.
                    FechaBusqueda = CStr(elegida)
                    ' Keeps the version in force on the day: it started on or before the date and
                    ' either ends after it or has no end.
                    _Query = _Query & " and a.desde <='" & FechaBusqueda & "' and (a.desdeh >'" & FechaBusqueda & "' or a.desdeh is null)"
                End If
                If cargo >= 0 Then
                    _Query = "select /*SIGCA3 */ " & _
                             _Query & _
                             " and a.CARGO = " & cargo
                Else
                    _Query = "select /*SIGCA3 */ a.cargo, " & _
                             _Query
                End If
                ' Appended last so the derecho-to-persona pairing follows every filter. In this
                ' branch it is the only condition linking the two tables.
                _Query = _Query & " and a.CIF = b.CIF"


            End If

            QueryPersona_Cotitular = _Query
        Catch ex As Exception
            ' Callers get an empty string rather than an exception, so they must test for it.
            _Query = String.Empty
            QueryPersona_Cotitular = _Query
        End Try
    End Function

    ''' <summary>
    ''' Returns the construction query. The default cargo is 0 and only values above 0 filter, so 0
    ''' or a negative cargo returns every cargo.
    ''' </summary>
    Public Function QueryConstruccion(ByVal Delegacion As Integer,
                          ByVal Municipio As Integer,
                          ByVal pCatastral1 As String,
                          ByVal pCatastral2 As String,
                 Optional ByVal cargo As Integer = 0,
                 Optional ByVal host As String = "?",
                 Optional ByVal Prefijo As String = ""
                          ) As String

        Dim _Query As String
        Dim NombreTabla As String

        Dim Campos_Basicos As String
        Dim Campos_Destino_DUP As String
        Dim sufijo_AUX As String

        QueryConstruccion = ""

        Try

            pCatastral1 = LiteralSql(pCatastral1)
            pCatastral2 = LiteralSql(pCatastral2)

            If host = "?" Then
                host = NombreHost(Delegacion, Municipio)
            End If

            ' The empty and AUXCAT_ prefixes read "construccion". Any other prefix reads "CONSTR".
            If Prefijo = "" Or Prefijo = "AUXCAT_" Then
                NombreTabla = "construccion"
            Else
                NombreTabla = "CONSTR"
            End If

            Campos_Basicos = "L.CARGO, L.ORDEN, L.UNIDAD_CONST, L.BLOQUE, L.ESCALERA, L.PLANTA, L.PUERTA, L.SUPERFICIE_TOTAL, L.* "
            Campos_Destino_DUP = "e.DESTINO as DESTINODUP, e.TIPOLOGIA as TIPOLOGIADUP, e.CATEG_PRED as CATEGORIADUP "
            sufijo_AUX = ""
            ' When CamposEspecificosDeshabilitados returns true for the municipality, the _AUX
            ' variant of VREF_CONSTRUCCION_AD is joined instead.
            If CamposEspecificosDeshabilitados(Delegacion, Municipio) Then
                sufijo_AUX = "_AUX"
            End If

            ' The (+) markers make e an outer-joined side on the four reference columns plus
            ' ORDEN. A construction with no matching e row is still returned, with DESTINODUP,
            ' TIPOLOGIADUP and CATEGORIADUP null. L.* after the named L columns returns those
            ' columns a second time.
            _Query = "select " & Campos_Basicos & ", '" & host & "' as NOMBREHOST, " & Campos_Destino_DUP & " from " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & NombreTabla & " L, " & _
                     "VREF_CONSTRUCCION_AD" & sufijo_AUX & " e " & _
                     " where L.DELEGACION = " & Delegacion & " and L.MUNICIPIO = " & Municipio & _
                     " and L.PCATASTRAL1 = '" & pCatastral1 & "' and L.PCATASTRAL2 = '" & pCatastral2 & "' " & _
                     " and L.DELEGACION = e.delegacion (+) and L.municipio=e.municipio (+) " & _
                     " and L.pcatastral1 = e.pcatastral1 (+) and L.pcatastral2 = e.pcatastral2 (+) " & _
                     " and L.orden = e.orden (+)"
            ' E.g. cargo = 2 appends " and L.CARGO = 2" after the join conditions.
            If cargo > 0 Then
                _Query = _Query & " and L.CARGO = " & cargo
            End If


            QueryConstruccion = _Query
        Catch ex As Exception
            _Query = String.Empty
            QueryConstruccion = _Query
        End Try
    End Function

    Public Function QuerySuelo(ByVal Delegacion As Integer,
                              ByVal Municipio As Integer,
                              ByVal pCatastral1 As String,
                              ByVal pCatastral2 As String,
                     Optional ByVal host As String = "?",
                     Optional ByVal Prefijo As String = "",
                     Optional ByVal FechaBusqueda As String = ""
                              ) As String

        Dim _Query As String
        ' Any runtime error, such as a bad date below, jumps to salir and the function returns "".
        On Error GoTo salir

        pCatastral1 = LiteralSql(pCatastral1)
        pCatastral2 = LiteralSql(pCatastral2)

        If host = "?" Then
            host = NombreHost(Delegacion, Municipio)
        End If
        If FechaBusqueda = "99999999" Then
            FechaBusqueda = ""
        End If
        If FechaBusqueda <> "" Then
            Prefijo = "c"
        End If


        Dim campos As String = "ORDEN, TIPO_FACHADA, SUPERFICIE, FONDO, VIAP, TRAMOP, ZONA_VALOR, S.*"
        ' With a date, the table read is the prefix followed by "cSUELO", because Prefijo was set
        ' to "c" above.
        _Query = "select " & campos & ", '" & host & "' as NOMBREHOST from " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & "SUELO" & " S " & _
                 "where " & _
                 "DELEGACION = " & Delegacion & " AND MUNICIPIO = " & Municipio & _
                 " and PCATASTRAL1 = '" & pCatastral1 & "' and PCATASTRAL2 = '" & pCatastral2 & "'"

        ' When a date is present, Prefijo is already "c" here, so the filter is added for every
        ' date that survived the 99999999 check.
        If FechaBusqueda <> "" And Prefijo <> "AUXCAT_" Then
            Dim MiFechaBusqueda As String = FechaBusqueda
            If MiFechaBusqueda.Length = 7 Then
                MiFechaBusqueda = MiFechaBusqueda.Substring(0, 4) & "0" & MiFechaBusqueda.Substring(4)
            End If
            Dim dd As Integer
            Dim MM As Integer
            Dim Yyyy As Integer
            MM = MiFechaBusqueda.Substring(4, 2)
            dd = MiFechaBusqueda.Substring(6, 2)
            Yyyy = MiFechaBusqueda.Substring(0, 4)
            Dim elegida As DateTime = New DateTime(Yyyy, MM, dd)
            FechaBusqueda = CStr(elegida)
            ' Same validity window as the rights query, applied to alias s.
            Return _Query & " and s.desde <='" & FechaBusqueda & "' and (s.desdeh >'" & FechaBusqueda & "' or s.desdeh is null)"
        Else
            Return _Query
        End If

salir:
        Return ""

    End Function

    ''' <summary>
    ''' Returns the cargo query. Situacion picks the table and may replace Delegacion, and an empty
    ''' FechaBusqueda means no temporal filter.
    ''' </summary>
    Public Function QueryCargo(ByVal Delegacion As Integer,
                               ByVal Municipio As Integer,
                               ByVal pCatastral1 As String,
                               ByVal pCatastral2 As String,
                               ByVal Situacion As String,
                               ByVal FechaBusqueda As String
                               ) As String


        On Error GoTo salir


        pCatastral1 = LiteralSql(pCatastral1)
        pCatastral2 = LiteralSql(pCatastral2)

        Dim _QueryBase As String
        Dim NombreTablaInmueble As String
        NombreTablaInmueble = "INMUEBLE_BL"
        ' PONENCIAS reads REV_INMUEBLE_BL. SIMULACION and EXTERNO read SIM_INMUEBLE_BL with
        ' Delegacion forced to 99 and 95. E.g. SIMULACION with Delegacion 28 still queries
        ' DELEGACION = 99.
        If Situacion = "PONENCIAS" Then
            NombreTablaInmueble = "REV_INMUEBLE_BL"
        Else
            If Situacion = "SIMULACION" Then
                NombreTablaInmueble = "SIM_INMUEBLE_BL"
                Delegacion = 99
            Else
                If Situacion = "EXTERNO" Then
                    NombreTablaInmueble = "SIM_INMUEBLE_BL"
                    Delegacion = 95
                End If
            End If
        End If

        Dim filtroTemporal As String = ""
        ' The date is parsed and formatted the same way as in the other builders, and then it
        ' overrides the table with CINMUEBLE_BL whatever Situacion chose.
        If FechaBusqueda <> "" Then
            Dim MiFechaBusqueda As String = FechaBusqueda
            If MiFechaBusqueda.Length = 7 Then
                MiFechaBusqueda = MiFechaBusqueda.Substring(0, 4) & "0" & MiFechaBusqueda.Substring(4)
            End If
            Dim dd As Integer
            Dim MM As Integer
            Dim Yyyy As Integer
            MM = MiFechaBusqueda.Substring(4, 2)
            dd = MiFechaBusqueda.Substring(6, 2)
            Yyyy = MiFechaBusqueda.Substring(0, 4)
            Dim elegida As DateTime = New DateTime(Yyyy, MM, dd)
            FechaBusqueda = CStr(elegida)

            filtroTemporal = " and a.desde <='" & FechaBusqueda & "' and (a.desdeh >'" & FechaBusqueda & "' or a.desdeh is null)"

            NombreTablaInmueble = "CINMUEBLE_BL"

        End If


        ' Only situations other than SIMULACION, EXTERNO and PONENCIAS get the via join and the
        ' built DIRECCION column.
        If Situacion <> "SIMULACION" And Situacion <> "EXTERNO" And Situacion <> "PONENCIAS" Then
            ' UPPER selects the dialect that uses || concatenation and (+) outer-join markers. Any
            ' other value uses & concatenation and an explicit LEFT JOIN.
            If G_Paquete.UpperODBCAlfaConnector = "UPPER" Then
                ' DIRECCION is sigla, a space, denominacion, a comma and space, numero, a space,
                ' then numero_dup. The outer join keeps rows whose VIA has no via record.
                _QueryBase = "select /*SIGCA3 */ b.sigla || ' ' || b.denominacion ||', ' || a.numero || ' ' || a.numero_dup as DIRECCION, "
                Return _QueryBase & " a.* from " & G_Paquete.PrefijoODBCAlfaConnector & "via b, " & G_Paquete.PrefijoODBCAlfaConnector & NombreTablaInmueble & " a  " & _
                "where " & _
                "a.DELEGACION = " & Delegacion & " and a.MUNICIPIO = " & Municipio & _
                " and a.PCATASTRAL1 = '" & pCatastral1 & "'" & _
                " and a.PCATASTRAL2 = '" & pCatastral2 & "'" & _
                " and b.DELEGACION (+) = a.DELEGACION" & _
                " and b.MUNICIPIO (+) = a.MUNICIPIO" & _
                " and b.VIA (+) = a.VIA " & _
                filtroTemporal
            Else
                _QueryBase = "select b.sigla & ' ' & b.denominacion & ', ' & a.numero & ' ' & a.numero_dup as DIRECCION, "
                Return _QueryBase & " a.* from " & G_Paquete.PrefijoODBCAlfaConnector & NombreTablaInmueble & " a LEFT JOIN " & G_Paquete.PrefijoODBCAlfaConnector & "via b ON (b.DELEGACION = a.DELEGACION) AND (b.MUNICIPIO = a.MUNICIPIO) AND (b.VIA = a.VIA)  " & _
                "where " & _
                "a.DELEGACION = " & Delegacion & " and a.MUNICIPIO = " & Municipio & _
                " and a.PCATASTRAL1 = '" & pCatastral1 & "'" & _
                " and a.PCATASTRAL2 = '" & pCatastral2 & "'" & _
                filtroTemporal
            End If
        End If


        ' Reached by the three special situations: all columns of the chosen table, with no via
        ' join and no DIRECCION.
        Return "select /*SIGCA3 */ * from " & G_Paquete.PrefijoODBCAlfaConnector & NombreTablaInmueble & " " & _
                              "where " & _
                              "DELEGACION = " & Delegacion & " and MUNICIPIO = " & Municipio & _
                              " and PCATASTRAL1 = '" & pCatastral1 & "'" & _
                              " and PCATASTRAL2 = '" & pCatastral2 & "'" & _
                              filtroTemporal


salir:
        Return String.Empty
    End Function

    ''' <summary>
    ''' Devuelve el criterio por el que ha de ser ordenada una tabla
    ''' </summary>
    Public Function dtOrdenadoPor(ByVal NombreTabla As String, Optional ByVal situacion As String = "") As String
        ' NombreTabla is upper-cased so its match ignores case, but situacion is compared exactly.
        ' The result is a comma-separated column list, or "" for an unknown table or an error.
        Try
            Dim _NombreTabla As String = UCase(NombreTabla)
            Select Case _NombreTabla
                Case "CARGO"
                    ' Outside SIMULACION and PONENCIAS, rows sort first by COEF_PROPIEDAD and then
                    ' by the cargo columns.
                    If situacion = "SIMULACION" Or situacion = "PONENCIAS" Then
                        Return "CARGO,CARGO_DC1,CARGO_DC2"
                    Else
                        Return "COEF_PROPIEDAD,CARGO,CARGO_DC1,CARGO_DC2"
                    End If
                Case "CONSTRUCCION"
                    Return "ORDEN"
                Case "PERSONA"
                    ' Here situacion is compared with the AUXCAT_ prefix value, which sorts by NIF
                    ' instead of CIF.
                    If situacion = "AUXCAT_" Then
                        Return "DERECHO, NIF"
                    Else
                        Return "DERECHO,CIF"
                    End If
                Case "REPARTO"
                    Return "CONSTRUCCION,SUBPARCELA,CC,CONSTRUCCIOND,CARGO"
                Case "RUPARCELA"
                    Return "DELEGACION,MUNICIPIO,MUN_AGREGADO,ZONA,POLIGONO,PARCELA"
                Case "RUSUBPARCELA"
                    ' ESTABLE sorts subparcels by COD_CULTIVO. Every other situacion sorts by CC.
                    If situacion = "ESTABLE" Then
                        Return "SUBPARCELA,COD_CULTIVO"
                    Else
                        Return "SUBPARCELA,CC"
                    End If
                Case "RUUNIDAD_CONS"
                    Return "SUBPARCELA,ORDEN"
                Case "SUELO"
                    Return "ORDEN"
                Case "UNIDAD_CONST"
                    Return "VIA"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try

    End Function


End Module
