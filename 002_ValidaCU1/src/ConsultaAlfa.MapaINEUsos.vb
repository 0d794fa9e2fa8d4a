' Looks up descriptive catalogue data by code: map names, the delegation and municipality of a
' map, the INE municipality code and its reverse, province and country names, and the table of use
' categories. Most lookups run SQL through one of the two ODBC connectors held by G_Paquete, with
' table names prefixed by its prefix strings. Map lookups fall back to G_Paquete.TablaMapa when
' the cartographic connector is neither SDE nor SDO, or is Nothing. Several functions keep a
' one-entry cache in module fields, the last key and its answer, so a repeated key skips the
' query. Failures become "", 0 or False, except in DelMunMapa.
Imports CatObjects

Partial Public Module ConsultaAlfa

	''' <summary>
	''' One-entry cache for NombreMapa: the last map code asked and the name found for it.
	''' </summary>
	Private G_retencionduraAlfa_codmapa As Integer
	Private G_retencionduraAlfa_NomMapa As String
	Public Function NombreMapa(ByVal CodigoMapa As Integer) As String
		' Static keeps the value between calls, but it is reset to "" before each query, so only
		' the cache fields carry state from one call to the next.
		Static sNombreMap As String
		' A failing query jumps to cuitame, which returns "" and leaves the cache as it was,
		' because the cache is only written after the lookup.
		On Error GoTo cuitame
    '	Devuelve el descriptor del mapa de Cartography.mdb
		If CodigoMapa = G_retencionduraAlfa_codmapa Then
			NombreMapa = G_retencionduraAlfa_NomMapa
			Exit Function
		End If

		sNombreMap = ""
		Dim sWhere As String
		' The package filter is ANDed to every map lookup: for map 12 the condition reads " mapa =
		' 12 and " followed by G_Paquete.Filtro.
		sWhere = " mapa = " & CodigoMapa & " and " & G_Paquete.Filtro

		' The connector type is compared here without regard to case, while DelMunMapa compares it
		' exactly as stored.
		If (UCase(G_Paquete.TipoCartoConnector) = "SDE" Or UCase(G_Paquete.TipoCartoConnector) = "SDO") And Not G_Paquete.ODBCCartoConnector Is Nothing Then
            Dim dtDescMun As New DataTable
            dtDescMun = CatObjects.ejecutaQuery("select descrip from " & G_Paquete.PrefijoODBCCartoConnector & "mapa where " & sWhere, G_Paquete.ODBCCartoConnector, 0)
            If dtDescMun.Rows.Count <> 0 Then
                ' Only the first matching row is read.
                sNombreMap = Trim$(dtDescMun.Rows(0).Item("Descrip"))
            End If
        Else
            With G_Paquete.TablaMapa.SearchExpression(sWhere)
                If .EOF = False Then
                    sNombreMap = Trim(nvl(.ValorCampo("Descrip")))
                End If
            End With
        End If

        ' A map with no row is cached too, with "", so asking again for a missing map does not
        ' query again.
        G_retencionduraAlfa_codmapa = CodigoMapa
        G_retencionduraAlfa_NomMapa = sNombreMap
        NombreMapa = sNombreMap
        Exit Function
    cuitame:
        NombreMapa = ""
    End Function

    Private G_retencionduraAlfa_delegacion As Integer, G_retencionduraAlfa_municipio As Integer, G_retencionduraAlfa_mapa As Integer
    ''' <summary>
    ''' Returns the map's delegation and municipality through the ByRef arguments, which stay
    ''' unchanged when the map has no row. With Try/Finally and no Catch, an exception from the
    ''' query reaches the caller.
    ''' </summary>
    Public Function DelMunMapa(ByVal mapa As Integer, ByRef CodigoDelegacion As Integer, ByRef CodigoMunicipio As Integer) As Boolean
        Try
            If mapa = G_retencionduraAlfa_mapa Then
                CodigoMunicipio = G_retencionduraAlfa_municipio
                CodigoDelegacion = G_retencionduraAlfa_delegacion
                Return True
            End If

            Dim dTemp As DataTable = New DataTable
            Dim sBus As String
            If (G_Paquete.TipoCartoConnector = "SDE" Or G_Paquete.TipoCartoConnector = "SDO") And Not G_Paquete.ODBCCartoConnector Is Nothing Then

                sBus = "select DELEGACIO, MUNICIPIO from " & G_Paquete.PrefijoODBCCartoConnector & "mapa " & _
                            "where MAPA = " & mapa & " and " & G_Paquete.Filtro
                dTemp = CatObjects.ejecutaQuery(sBus, G_Paquete.ODBCCartoConnector, 0)
                If dTemp.Rows.Count = 0 Then
                    Return False
                End If
                CodigoDelegacion = dTemp.Rows(0).Item("Delegacio")
                CodigoMunicipio = dTemp.Rows(0).Item("Municipio")
                Return True
            Else
                sBus = "MAPA = " & mapa & " and " & G_Paquete.Filtro
                With G_Paquete.TablaMapa.SearchExpression(sBus)
                    If .EOF = True Then
                        Return False
                    Else
                        CodigoDelegacion = .ValorCampo("Delegacio")
                        CodigoMunicipio = .ValorCampo("Municipio")
                        Return True
                    End If
                End With
            End If
        Finally
            ' The Finally runs on every exit, but only a map found (True) is cached: after Return
            ' False or an exception the next call for the same map asks again.
            If DelMunMapa Then
                G_retencionduraAlfa_delegacion = CodigoDelegacion
                G_retencionduraAlfa_municipio = CodigoMunicipio
                G_retencionduraAlfa_mapa = mapa
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds the SQL text without running it. It selects every column of the table named prefix
    ''' &amp; "via" &amp; Host, plus Host as NOMBREHOST. For delegation 5, municipality 20, street
    ''' 300 and Host "X" the text ends "viaX a where DELEGACION = 5 and MUNICIPIO = 20 and via =
    ''' 300".
    ''' </summary>
    Public Function QueryVia(ByVal Delegacion As Integer, ByVal Municipio As Integer, ByVal CodVia As Integer, Optional ByVal Host As String = "?") As String
		Try
			Dim sCodVia As String = ""
			' The value -99 drops the street condition, so the query covers every street of the
			' municipality.
			If CodVia <> -99 Then
				sCodVia = " and via = " & CodVia
			End If
			' The default "?" means the host is asked of NombreHost for this delegation and
			' municipality.
			If Host = "?" Then Host = NombreHost(Delegacion, Municipio)
			QueryVia = "select a.*, '" & Host & "' as NOMBREHOST" & " from " & G_Paquete.PrefijoODBCAlfaConnector & "via" & Host & " a " & _
						"where DELEGACION = " & Delegacion & " and MUNICIPIO = " & Municipio & sCodVia
		Catch ex As Exception
			QueryVia = ""
		End Try
	End Function


	''' <summary>
	''' One-entry cache for MunicipioINE: cm1 holds the municipality, cm2 the delegation, and
	''' CodMunINE the answer.
	''' </summary>
	Private G_retencionduraAlfa_CodMunINE As Integer, G_retencionduraAlfa_cm1 As Integer, G_retencionduraAlfa_cm2 As Integer

    Public Function MunicipioINE(ByVal CodigoDelegacion As Integer, ByVal CodigoMunicipio As Integer) As Integer
        Try
            If CodigoMunicipio = G_retencionduraAlfa_cm1 And CodigoDelegacion = G_retencionduraAlfa_cm2 Then
                Return G_retencionduraAlfa_CodMunINE
            End If

            Dim sBus As String = "Select MUNICIPIOINE FROM "
            sBus &= G_Paquete.PrefijoODBCAlfaConnector & "MUNICIPIO where DELEGACION = " & CodigoDelegacion

            sBus &= " and MUNICIPIO= " & CodigoMunicipio
            Dim dTemp As DataTable = New DataTable
            dTemp = CatObjects.ejecutaQuery(sBus, G_Paquete.ODBCAlfaConnector, 0)

            ' The key is stored and the value reset to 0 once the query has returned. A pair with
            ' no row therefore caches 0, and the function falls out of the Try returning its
            ' default, also 0.
            G_retencionduraAlfa_cm2 = CodigoDelegacion
            G_retencionduraAlfa_cm1 = CodigoMunicipio

            G_retencionduraAlfa_CodMunINE = 0

            If dTemp.Rows.Count <> 0 Then
                G_retencionduraAlfa_CodMunINE = nvl(dTemp.Rows(0).Item("MunicipioINE"), 0)
                Return G_retencionduraAlfa_CodMunINE
            End If
        Catch ex As Exception
            MunicipioINE = 0
        End Try
    End Function

    Private G_retencionduraAlfa_DelIne As Integer
    Private G_retencionduraAlfa_MunIne As Integer
    Private G_retencionduraAlfa_CodigoIne As String

    ''' <summary>
    ''' Reverse of MunicipioINE: finds the delegation and municipality whose INE province and
    ''' municipality match the code.
    ''' </summary>
    Public Function GetDelMunDeINE(ByVal CodigoIne As String, ByRef CodigoDelegacion As Integer, ByRef CodigoMunicipio As Integer) As Boolean
        Try
            If CodigoIne = G_retencionduraAlfa_CodigoIne Then
                CodigoDelegacion = G_retencionduraAlfa_DelIne
                CodigoMunicipio = G_retencionduraAlfa_MunIne
                Return True
            End If
            Dim sBus, sProvIne, sMunIne As String
            ' The code is split by position: "12345" gives province "12" and municipality "345". A
            ' shorter code overlaps, so "1234" gives "12" and "234".
            sProvIne = Left(CodigoIne, 2)
            sMunIne = Right(CodigoIne, 3)

            sBus = "Select DELEGACION, MUNICIPIO FROM "
            sBus &= G_Paquete.PrefijoODBCAlfaConnector & "MUNICIPIO"

            Dim dTemp As DataTable = New DataTable
            ' The two values are passed in the order of the placeholders :PROVINE and :MUNINE.
            dTemp = CatObjects.ejecutaQueryOptimizado(G_Paquete.ODBCAlfaConnector, sBus & " Where PROVINCIAINE=:PROVINE and MUNICIPIOINE=:MUNINE", New String() {sProvIne, sMunIne})
            If dTemp.Rows.Count <> 0 Then
                G_retencionduraAlfa_DelIne = nvl(dTemp.Rows(0).Item("DELEGACION"), 0)
                G_retencionduraAlfa_MunIne = nvl(dTemp.Rows(0).Item("MUNICIPIO"), 0)
                ' The cache is written only on a hit, so a code with no row is queried again on
                ' every call.
                G_retencionduraAlfa_CodigoIne = CodigoIne
                CodigoDelegacion = G_retencionduraAlfa_DelIne
                CodigoMunicipio = G_retencionduraAlfa_MunIne
                Return True
            End If
        Catch ex As Exception
            ' On an exception both outputs are set to 0 and the function returns False below. With
            ' no row they are left as the caller passed them.
            CodigoDelegacion = 0 : CodigoMunicipio = 0
        End Try
        Return False

    End Function


    ''' <summary>
    ''' The ODBC connection string of the tables of TablasSigeca.mdb (TablasSigeca.sql): the setting
    ''' TablasSigeca (Sigca, Settings), by default the PostgreSQL database tablassigeca on this machine.
    ''' </summary>
    Public Function ConexionTablasSigeca() As String
        Return General.GetSetting("Sigca", "Settings", "TablasSigeca", "Driver={PostgreSQL Unicode};Server=localhost;Port=5432;Database=tablassigeca;Uid=sigca;Pwd=sigca")
    End Function

    ''' <summary>
    ''' Fills G_rsUsos only while it is Nothing, and returns True when it is already set or has just
    ''' been loaded, False on an exception.
    ''' </summary>
    Public Function aseguraRsUsos() As Boolean
		Try

			If G_rsUsos Is Nothing Then
				' With no package or a "PAQUETE SEDE" package, categories come from the tables
				' of TablasSigeca (PostgreSQL, through ODBC: ConexionTablasSigeca). Otherwise
				' they come from the central DESTINO table.
				If G_Paquete Is Nothing OrElse G_Paquete.TipoObjeto.ToUpper() = "PAQUETE SEDE" Then
					' This branch opens its own ODBC connection to the TablasSigeca database
					' instead of using a connector of the package.
					Dim sCnString As String = ConexionTablasSigeca()
					Dim cn As Object = New System.Data.Odbc.OdbcConnection(sCnString)
					cn.ConnectionString = sCnString
					cn.Open()
					Dim dTemp As DataTable = CatObjects.ejecutaQuery("SELECT DESTINO, DENOMINACION FROM DESTINO", cn, 0)
					G_rsUsos = New DataTable
					With G_rsUsos
						' The rebuilt table has columns DESTINO, SIMBOL and DESC. A MaxLength of
						' -1 on DESC sets no limit.
						.Columns.Add("DESTINO", System.Type.GetType("System.String")).MaxLength = 3
						.Columns.Add("SIMBOL", System.Type.GetType("System.String")).MaxLength = 20
						.Columns.Add("DESC", System.Type.GetType("System.String")).MaxLength = -1
					End With
					For Each rs As DataRow In dTemp.Rows
						G_rsUsos.Rows.Add()
						Dim i As Integer = G_rsUsos.Rows.Count - 1
						' DataRow lookups by column name find "DESTINO" from "Destino" because the
						' DataTable matches column names regardless of case when no exact match
						' exists.
						G_rsUsos.Rows(i)("Destino") = rs.Item("Destino")
						' This source has no symbol column, so SIMBOL is filled with "" on every
						' row.
						G_rsUsos.Rows(i)("simbol") = ""
						G_rsUsos.Rows(i)("desc") = rs.Item("Denominacion")
					Next
					cn.dispose()
				Else
					Dim sSQLGrupos As String
					' Keeps the categories whose code starts with one of the listed letters, or
					' that equal one of the listed codes, ordered by DESTINO. Here the result
					' keeps the query's own column names DEN_SIMBOLO and DEN_ACTIVIDAD.
					sSQLGrupos = "select DESTINO, DEN_SIMBOLO, DEN_ACTIVIDAD from " & G_Paquete.PrefijoODBCAlfaConnector & "DESTINO " & _
								" where substr(DESTINO,1,1) IN ('A','C','E','G','I','K','M','O','P','R','T','V','Y') " & _
								" OR DESTINO IN ('BCR','BCT','BIG','JAM','JAS','JBD','JCH','JGR','JIN','YDG','YDL','YSL', 'YOU','ZBE','ZCT','ZDE','ZDG','ZDL','ZGV','ZMA','ZME','ZPC','ZSL','ZVR') " & _
								" ORDER BY DESTINO "
					Dim dTemp As DataTable = New DataTable
					dTemp = CatObjects.ejecutaQuery(sSQLGrupos, G_Paquete.ODBCAlfaConnector, 0)
					' The query result becomes G_rsUsos as it is, with no copy into the
					' three-column layout of the other branch.
					G_rsUsos = dTemp
					dTemp = Nothing
				End If
			End If
			aseguraRsUsos = True

		Catch ex As Exception
			aseguraRsUsos = False
		End Try
    End Function

    ''' <summary>
    ''' Has no cache: every call runs the query, and it returns "" when the province has no row or
    ''' the query fails.
    ''' </summary>
    Public Function NombreProvinciaAlfa(ByVal CodigoProvincia As Integer) As String
        Try
            Dim sSQL As String
            Dim dTemp As DataTable = New DataTable

            sSQL = "select DENOMINACION from " & G_Paquete.PrefijoODBCAlfaConnector & "provincia " & _
                    "where PROVINCIA = " & CodigoProvincia
            dTemp = CatObjects.ejecutaQuery(sSQL, G_Paquete.ODBCAlfaConnector, 0)

            If dTemp.Rows.Count > 0 Then
                NombreProvinciaAlfa = dTemp.Rows(0).Item("denominacion")
            Else
                NombreProvinciaAlfa = ""
            End If
        Catch ex As Exception
            NombreProvinciaAlfa = ""
        End Try
    End Function

    ''' <summary>
    ''' Works like NombreProvinciaAlfa against the pais table: one query per call, and "" on no row
    ''' or on failure.
    ''' </summary>
    Public Function NombrePaisAlfa(ByVal CodigoPais As Integer) As String
        Try
            Dim sSQL As String
            Dim dTemp As DataTable = New DataTable

            sSQL = "select DENOMINACION from " & G_Paquete.PrefijoODBCAlfaConnector & "pais " & _
                    "where PAIS = " & CodigoPais
            dTemp = CatObjects.ejecutaQuery(sSQL, G_Paquete.ODBCAlfaConnector, 0)

            If dTemp.Rows.Count > 0 Then
                NombrePaisAlfa = dTemp.Rows(0).Item("denominacion")
            Else
                NombrePaisAlfa = ""
            End If
        Catch ex As Exception
            NombrePaisAlfa = ""
        End Try
    End Function


End Module
