Imports System.Data
Imports CatObjects
Imports ValidaCU1.modCadenas

Partial Public Module ConsultaAlfa

#Region "Variables Globales utilizadas en la llamada al API de Consulta Alfanumerica"

    ' Variables para las funciones de Cartografia
    Private g01_CDLG As Integer
    Private g01_CMUN As Integer
    Private g01_CVIA As Integer
    Private g01_nombre As String
    Private g01_conBajas As Boolean
    Private g02_CDLG As Integer
    Private g02_CMUN As Integer
    Private g02_CENT As String
    Private g02_nombre As String
    Private g03_cdlg As Integer
    Private g03_cmun As Integer
    Private g03_nombre As String
    Private g11_cod_delegacion As Integer
    Private g11_nom_delegacion As String
    Private g06_CDLG As Integer
    Private g06_CMUN As Integer
    Private g06_CHOJA As String
    Private g06_nombre As String
    Private g07_CDLG As Integer
    Private g07_CMUN As Integer
    Private g07_CSEC As String
    Private g08_Mun_agregado As Integer
    Private g08_Zona As Integer
    Private g05_CDLG As Integer
    Private g05_CMUN As Integer
    Private G05_Codigo As String
    Private G05_Nombre As String
    Private g09_CDLG As Integer
    Private g09_CMUN As Integer
    Private g09_nombre As String
    Private g10_CDLG As Integer
    Private g10_CMUN As Integer
    Private g10_CSEC As String
    Private g10_nombre As String
    Private g12_CDLG As Integer
    Private g12_CMUN As Integer
    Private g12_CPOL As Integer
    Private g12_CPAR As String
    Private g12_nombre As String
    Private gd_cycve As Integer
    Private gd_municipio As String
    Private gd_activo As Boolean
    Private gd_version As Integer
    Private gd_referencia As String
    Private g_parcela_pol_par_cod_delegacion As Integer
    Private g_parcela_pol_par_cod_municipio As Integer
    Private g_parcela_pol_par_cod_pol As Integer
    Private g_parcela_pol_par_cod_par As Integer
    Private g_parcela_pol_par_cod_via As Integer
    Private g_parcela_pol_par_cod_nucleo As Integer
    Private g_parcela_pol_par_numero_policia As Integer
    Private g_parcela_pol_par_codigo_zona As Integer
    Private g_parcela_pol_par_nombre_via As String
    Private g_construccion_cod_delegacion As Integer
    Private g_construccion_cod_municipio As Integer
    Private g_construccion_cod_cons As Integer
    Private g_construccion_nombre As String
    Private g13_CDLG As Integer
    Private g13_CMUN As Integer
    Private g13_nombre As String
    Private g14_CDLG As Integer
    Private g14_CMUN As Integer
    Private g14_nombre As String
    Private g15_cod_delegacion As Integer
    Private g15_cod_municipio As Integer
    Private g15_nom_delegacion As String
    Private g15_nom_municipio As String
    Private g15_cod_via As Integer
    Private g15_mun_entidad As String
    Private g15_entidad As String
    Private g15_cod_entidad As String
    Private g15_numero_policia As Integer
    Private g15_calificador_numero As String
    Private g15_nombre_via As String
    Private g15_cla_nume As String
    Private g15_hoja As String
    Private g15_parcela As String
    Private g15_rc As String
    Private g15_nombre As String

#End Region

    ''' <summary>
    ''' Devuelve la Denominación de una Vía
    ''' </summary>
    ''' <param name="CodigoDelegacion">Codigo de la Delegación</param>
    ''' <param name="CodigoMunicipio">Codigo del Municipio</param>
    ''' <param name="CodigoVia">Codigo de la Vía</param>
    ''' <param name="ConexionCarto">Objeto de Conexión con la base de Datos de Cartografía</param>
    ''' <param name="Host">Servidor de la Base de Datos a utilizar</param>
    ''' <returns>Denominacion de la Vía
    ''' Si hay error en la Busqueda o la Via No existe, devuelve una Cadena Vacía</returns>
    ''' <remarks></remarks>
    Public Function NombreViaAlfa(ByVal CodigoDelegacion As Integer, ByVal CodigoMunicipio As Integer, ByVal CodigoVia As Integer, ByVal ConexionCarto As Object, ByVal Host As String, ByVal conBajas As Boolean) As String
        Dim Cad, CadenaQuery As String
        Dim objTabla As DataTable
        Try
            ' A zero code returns an empty string without touching the cache.
            If CodigoVia = 0 Or CodigoMunicipio = 0 Or CodigoDelegacion = 0 Then
                NombreViaAlfa = "" : Exit Function
            End If
            If Host = "?" Then Host = ""
            ' Mira si la vía es la última consultada
            If CodigoDelegacion = g01_CDLG And CodigoMunicipio = g01_CMUN And CodigoVia = g01_CVIA And conBajas = g01_conBajas Then
                ' Devuelve su Nombre
                Return g01_nombre
            End If
            ' Busca en la Via
            CadenaQuery = "select SIGLA, DENOMINACION, ENTIDAD, FECHA_BAJA" & _
                          " from via" & _
                          " where DELEGACION =" & CodigoDelegacion & " and MUNICIPIO = " & CodigoMunicipio & _
                          " and VIA = " & CodigoVia
            ' Realiza la Consulta de la Vía
            objTabla = modRutinasOracle.ejecutaQuery(CadenaQuery, ConexionCarto, 0, False)
            ' If the query returns no table, Cad is never assigned and that unset value is what
            ' gets cached and returned.
            If Not objTabla Is Nothing Then
                If objTabla.Rows.Count = 0 Then
                    Cad = ""
                Else
                    ' When requested, a filled FECHA_BAJA prefixes the name, giving e.g. "VIA DADA
                    ' DE BAJA - CL MAYOR (entity name)".
                    If conBajas And Not DBNull.Value.Equals(objTabla.Rows(0)("FECHA_BAJA")) Then Cad = "VIA DADA DE BAJA - " Else Cad = ""
                    Cad = Cad & objTabla.Rows(0).Item("sigla") & " " & _
                                objTabla.Rows(0).Item("denominacion")
                    Dim vEntidad As String
                    ' A null ENTIDAD is passed as "-", which NombreEntidad treats as no entity and
                    ' answers with "", so no brackets are added.
                    vEntidad = NombreEntidad(CodigoDelegacion, CodigoMunicipio, General.IIf(DBNull.Value.Equals(objTabla.Rows(0)("Entidad")), "-", objTabla.Rows(0)("Entidad")))
                    If vEntidad <> "" Then
                        Cad = Cad & " (" & vEntidad & ")"
                    End If
                End If
            End If
            ' Copia el código de la vía consultada
            g01_CDLG = CodigoDelegacion
            g01_CMUN = CodigoMunicipio
            g01_CVIA = CodigoVia
            g01_nombre = Cad
            g01_conBajas = conBajas
            Return Cad
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function NombreEntidad(ByVal CodigoDelegacion As Integer, _
                         ByVal CodigoMunicipio As Integer, _
                         ByVal CodigoEntidad As String, _
                         Optional ByVal Host As String = "?") As String
        Dim Cad, CadenaQuery As String
        Dim objTabla As DataTable

        Try
            ' "-" marks a street with no entity. Like a zero code, it returns "" without touching
            ' the cache.
            If CodigoEntidad = "-" Or CodigoMunicipio = 0 Or CodigoDelegacion = 0 Then
                Return ""
            End If
            If Host = "?" Then Host = ""
            ' Mira si la entidad es la última consultada
            If CodigoDelegacion = g02_CDLG And CodigoMunicipio = g02_CMUN And _
               CodigoEntidad = g02_CENT Then
                Return g02_nombre
            End If
            ' Without the cartography connector the result is "" and nothing is cached, so a later
            ' call retries.
            If G_Paquete.ODBCCartoConnector Is Nothing Then
                Return ""
            End If
            CadenaQuery = "select DENOMINACION from entidad where DELEGACION = " & CodigoDelegacion & _
                          " and MUNICIPIO = " & CodigoMunicipio & _
                          " and ENTIDAD = '" & Replace(CodigoEntidad, "'", "''") & "'"
            objTabla = modRutinasOracle.ejecutaQuery(CadenaQuery, G_Paquete.ODBCCartoConnector, 0, False)
            If objTabla.Rows.Count = 0 Then
                Cad = ""
            Else
                Cad = General.IIf(DBNull.Value.Equals(objTabla.Rows(0)("denominacion").ToString), "", _
                              objTabla.Rows(0).Item("denominacion").ToString)
            End If
            ' Copia el código de la entidad consultada
            g02_CDLG = CodigoDelegacion
            g02_CMUN = CodigoMunicipio
            g02_CENT = CodigoEntidad
            ' Devuelve su Nombre
            g02_nombre = Cad
            Return Cad
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Comprueba si un usuario determinado tiene permiso para realizar una operación
    ''' </summary>
    ''' <param name="Usuario"></param>
    ''' <param name="ConexionODBC">Objeto de conexion a la base de datos</param>
    ''' <param name="Operacion">Descripción de la operación a realizar</param>
    ''' <param name="clave">Clave de la aplicación</param>
    ''' <param name="Permisos">Permiso de escritura en tablas</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ComprobarPermisos(ByVal Usuario As String, ByVal ConexionODBC As Object, _
                                          ByVal Operacion As String, ByVal clave As String, ByVal ParamArray Permisos() As String) As Boolean
        Try
            Dim Permiso As Object
            Dim ListadoPermisos As String = ""
            Dim Cad As String = ""
            Dim cadenaMsg As String

            Dim roles As String = G_Paquete.RolMenu
            ' The warning appears only when the user has no roles at all. When roles exist but
            ' none match, the loops end and the function returns False without any message.
            If roles <> "" Then
                Dim rolesParteados() As Object = roles.Split(",")
                For Each Permiso In Permisos
                    For Each r As String In rolesParteados
                        ' Matching ignores case and accepts the permission either as it is or with
                        ' the "MNU_" prefix. Role entries are not trimmed, so a space after a
                        ' comma in RolMenu stops that entry from matching.
                        If UCase(r) = "MNU_" & UCase(Permiso) Or UCase(r) = UCase(Permiso) Then
                            Return True
                        End If
                    Next
                Next
            Else
                For Each Permiso In Permisos
                    If Cad <> "" Then Cad = Cad & ","
                    Cad = Cad & Permiso
                Next
                cadenaMsg = Cad
                ' Keeps the message short, e.g. "EDITAR_PARCELAS,BORRAR_PARCELAS" is cut to its
                ' first 25 characters followed by "...".
                If Len(Cad) > 25 Then
                    cadenaMsg = Left(Cad, 25) & "..."
                End If
                MessageBox.Show("Su usuario no tiene ROLES de " & Environment.NewLine & cadenaMsg & "," & _
                                     Environment.NewLine & "por lo que no debe realizar la operación de" & _
                                     Environment.NewLine & Operacion, "No tiene autorización para " & Operacion, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If
        Catch ex As Exception
            ShowError("ComprobarPermisos", Nothing, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Encuentra el nombre de un municipio a partir de su código en cartografía 
    ''' (SHP, SICC...con tablas gis o en ORACLE con tablas GIS) o de consulta alfanumerica
    ''' </summary>
    ''' <param name="CodigoDelegacion">Código de la Delegación</param>
    ''' <param name="CodigoMunicipio">Código del Municipio</param>
    ''' <returns>Regoge el Nombre del Municipio, en caso de no encontrarlo, devuelve un codigo vacio</returns>
    ''' <remarks></remarks>
    Public Function NombreMunicipio(ByVal CodigoDelegacion As Integer, ByVal CodigoMunicipio As Integer)
        Dim strCon As String, objTabla As DataTable
        Dim objConsulta As CatObjects.RecordSet

        ' Busca en la Tabla de Municipios
        On Error GoTo errores
        ' Mira si el municipio es el último consultado
        If CodigoDelegacion = g03_cdlg And CodigoMunicipio = g03_cmun Then
            Return g03_nombre
        End If

        ' Source order is the alpha connector, then the cartography connector, then the in-memory
        ' map table. Only the first one available is queried.
        If G_Paquete.ODBCAlfaConnector IsNot Nothing Then
            strCon = "select DENOMINACION from " & G_Paquete.PrefijoODBCAlfaConnector & "municipio " & _
                "where DELEGACION = " & CodigoDelegacion & " and MUNICIPIO = " & CodigoMunicipio

            objTabla = modRutinasOracle.ejecutaQuery(strCon, G_Paquete.ODBCAlfaConnector, 0, False)

            ' Busca la denominación del municipio
            If objTabla.Rows.Count = 0 Then
                ' A municipality that is not found returns "" without being cached.
                Return ""
            End If
            ' La Denominación del municipio existe
            NombreMunicipio = Trim(objTabla.Rows(0).Item("DENOMINACION"))
        ElseIf G_Paquete.ODBCCartoConnector IsNot Nothing Then
            ' Construye la Sentencia de búsqueda
            strCon = "select DESCRIP from " & G_Paquete.PrefijoODBCCartoConnector & _
                "mapa " & "where delegacio = " & CodigoDelegacion & " and MUNICIPIO = " & _
                CodigoMunicipio & " and " & G_Paquete.Filtro

            objTabla = modRutinasOracle.ejecutaQuery(strCon, G_Paquete.ODBCCartoConnector, 0, False)

            ' Busca la denominación del municipio
            If objTabla.Rows.Count = 0 Then
                Return ""
            End If
            ' La Denominación del municipio existe
            NombreMunicipio = Trim(objTabla.Rows(0).Item("DESCRIP"))
        Else
            strCon = "delegacio = " & CodigoDelegacion & " and MUNICIPIO = " & _
                CodigoMunicipio & " and " & G_Paquete.Filtro

            objConsulta = G_Paquete.TablaMapa.SearchExpression(strCon)

            If objConsulta Is Nothing Then Return ""
            If objConsulta.EOF Then Return ""

            NombreMunicipio = Trim(objConsulta.ValorCampo("Descrip"))

        End If

        g03_cdlg = CodigoDelegacion
        g03_cmun = CodigoMunicipio
        g03_nombre = NombreMunicipio
        Exit Function
errores:
        NombreMunicipio = ""
        ' Resetting the delegation code empties the cache key, so a failed lookup is never served
        ' from the cache.
        g03_cdlg = 0
    End Function

    ''' <summary>
    ''' Devuelve la DESCRIPCION DE UNA DELEGACION
    ''' </summary>
    ''' <param name="CodigoDelegacion">CODIGO DE LA DELEGACION</param>
    ''' <returns>NOMBRE DE LA DELEGACION
    ''' SI HAY ERROR EN LA BUSQUEDA O LA DELEGACION NO EXISTE, DEVUELVE UNA CADENA VACIA</returns>
    ''' <remarks></remarks>
    Public Function NombreDelegacion(ByVal CodigoDelegacion As Integer)
        On Error GoTo errores
        Dim CadenaQuery As String
        Dim objTabla As DataTable

        ' Mira si la Delegacion es la última consultada
        If CodigoDelegacion = g11_cod_delegacion Then
            ' Devuelve su Nombre
            Return g11_nom_delegacion
        End If
        ' Busca en la Delegacion
        If Not G_Paquete Is Nothing Then
            If Not G_Paquete.ODBCAlfaConnector Is Nothing Then
                ' Construye la Sentencia de búsqueda
                CadenaQuery = "select DENOMINACION from " & G_Paquete.PrefijoODBCAlfaConnector & _
                              "delegacion " & _
                              "where DELEGACION = " & CodigoDelegacion
                ' Realiza la Consulta de la Delegacion
                objTabla = modRutinasOracle.ejecutaQuery(CadenaQuery, G_Paquete.ODBCAlfaConnector, 0, False)
                ' Busca la denominación de la Delegacion
                If objTabla.Rows.Count = 0 Then
                    ' A delegation that is not found is cached as "" like any found name.
                    NombreDelegacion = ""
                Else
                    ' La Denominación de la Delegacion existe
                    NombreDelegacion = objTabla.Rows(0).Item("denominacion")
                End If
                ' Copia el código de la Delegacion consultada
                g11_cod_delegacion = CodigoDelegacion
                g11_nom_delegacion = NombreDelegacion
                Exit Function
            End If
        End If
        ' Without the alpha connector, codes up to 50 take the province name and 51 to 56 take the
        ' fixed names below. Any other code leaves the result unset, and that is cached as well.
        If CodigoDelegacion <= 50 Then
            NombreDelegacion = LibCatastro.NombreProvincia(CodigoDelegacion)
        End If
        Select Case CodigoDelegacion
            Case 51
                NombreDelegacion = "Cartagena"
            Case 52
                NombreDelegacion = "Gijón"
            Case 53
                NombreDelegacion = "Jerez Frontera"
            Case 54
                NombreDelegacion = "Vigo"
            Case 55
                NombreDelegacion = "Ceuta"
            Case 56
                NombreDelegacion = "Melilla"
        End Select
        g11_cod_delegacion = CodigoDelegacion
        g11_nom_delegacion = NombreDelegacion
        Exit Function
errores:
        ' Clears the cache key so the next call queries again.
        g11_cod_delegacion = 0
        Return ""
    End Function

    ''' <summary>
    ''' Devuelve el nombre del sector de RU
    ''' </summary>
    ''' <param name="CodigoDelegacion">Código de la Delegación</param>
    ''' <param name="CodigoMunicipio">Código del Municipio</param>
    ''' <param name="CodigoHoja">Código de la Hoja</param>
    ''' <returns>Nombre del Sector de RU</returns>
    ''' <remarks></remarks>
    Public Function NombreRuSector(ByVal CodigoDelegacion As Integer, _
                                   ByVal CodigoMunicipio As Integer, _
                                   ByVal CodigoHoja As String, _
                                   Optional ByVal Host As String = "?") As String
        On Error GoTo errores
        ' The trimmed length of CodigoHoja decides the path: 6 is returned as it stands, 1 is a
        ' bare sector letter, 0 gives an empty string, and any other length is treated as an
        ' agregado+zona code and looked up.
        If Len(Trim(CodigoHoja)) = 6 Then 'el sector contiene mas de una letra
            Return Trim(CodigoHoja)
        Else
            If Len(Trim(CodigoHoja)) = 1 Then 'el sector contiene solo una letra
                ' Builds the full sector code from a two-digit delegation, a three-digit
                ' municipality and the letter, e.g. 8, 19, "B" gives "08019B".
                Return CodigoDelegacion.ToString("00") & CodigoMunicipio.ToString("000") & Trim(CodigoHoja)
            Else
                If Len(Trim(CodigoHoja)) = 0 Then
                    Return ""
                End If
            End If
        End If

        ' The cache key holds CodigoHoja untrimmed, so the same code with different padding is
        ' looked up again.
        If CodigoDelegacion = g06_CDLG And CodigoMunicipio = g06_CMUN And CodigoHoja = g06_CHOJA Then
            Return g06_nombre
        End If
        If G_Paquete Is Nothing Then
            ' With no package or alpha connector the default sector "A" is returned with the full
            ' prefix, e.g. "08019A", and nothing is cached.
            Return CodigoDelegacion.ToString("00") & CodigoMunicipio.ToString("000") & "A"
        End If
        If G_Paquete.ODBCAlfaConnector Is Nothing Then
            Return CodigoDelegacion.ToString("00") & CodigoMunicipio.ToString("000") & "A"
        End If
        If Host = "?" Then
            Host = NombreHost(CodigoDelegacion, CodigoMunicipio)
        End If
        Dim Cad, CadenaQuery As String
        Dim objTabla As New DataTable
        CadenaQuery = "select SECTOR from " & G_Paquete.PrefijoODBCAlfaConnector & "RUSECTOR " & Host & _
                      " where DELEGACION = " & CodigoDelegacion & _
                      " and MUNICIPIO = " & CodigoMunicipio & _
                      " and MUN_AGREGADO = " & CInt(Left(CodigoHoja, 3)) & _
                      " and ZONA = " & CInt(Right(CodigoHoja, 2))
        objTabla = modRutinasOracle.ejecutaQuery(CadenaQuery, G_Paquete.ODBCAlfaConnector, 0, False)

        If objTabla.Rows.Count = 0 Then
            ' A sector missing from RUSECTOR falls back to the default letter "A", which is then
            ' prefixed below like any one-letter sector.
            Cad = "A"
        Else
            Cad = objTabla.Rows(0).Item("Sector")
        End If

        If Len(Cad) = 1 Then
            Cad = CodigoDelegacion.ToString("00") & CodigoMunicipio.ToString("000") & Cad
        End If

        g06_CDLG = CodigoDelegacion
        g06_CMUN = CodigoMunicipio
        g06_CHOJA = CodigoHoja
        g06_nombre = Cad
        Return Cad
errores:
        ' Devuelve un nombre de Hoja
        Return CodigoHoja
    End Function

    Public Function NombreHost(ByVal CodigoDelegacion As Integer, _
                               ByVal CodigoMunicipio As Integer) As String
        ' The result is concatenated between the table name and the where clause of the RUSECTOR
        ' query, so it must keep a separating space.
        Return " "
    End Function

    ''' <summary>
    ''' Recoge el agregado y la zona de una sector de RU
    ''' </summary>
    ''' <param name="CodigoDelegacion">Código de la Delegación</param>
    ''' <param name="CodigoMunicipio">Código del Municipio</param>
    ''' <param name="CodigoSector">Código del Sector</param>
    ''' <param name="Mun_agregado">Recoge el Valor del agregado por Referencia</param>
    ''' <param name="Zona">Recoge el valor de la Zona por Referencia</param>
    ''' <returns>Retorna un Valor Booleano indicando si se ha realizado la carga de los 
    ''' valores o no. Los datos del agregado y la zona se devuelven por referencia en 
    ''' Mun_agregado y Zona</returns>
    ''' <remarks></remarks>
    Public Function GetAgregadoZona(ByVal CodigoDelegacion As Integer, ByVal CodigoMunicipio As Integer, _
                                    ByVal CodigoSector As String, ByRef Mun_agregado As Integer, ByRef Zona As Integer) As Boolean
        On Error GoTo errores
        If CodigoDelegacion = g07_CDLG And CodigoMunicipio = g07_CMUN And _
           CodigoSector = g07_CSEC Then
            ' A cache hit fills both ByRef outputs and reports success without a query.
            Mun_agregado = g08_Mun_agregado
            Zona = g08_Zona
            Return True
        End If

        Dim CadenaQuery As String
        Dim objTabla As New DataTable
        ' A missing G_Paquete raises an error here, and the handler returns False.
        If G_Paquete.ODBCAlfaConnector Is Nothing Then
            Return False
        End If

        ' Construye la Sentencia de búsqueda
        CadenaQuery = "select MUN_AGREGADO, ZONA from " & G_Paquete.PrefijoODBCAlfaConnector & "RUSECTOR " & _
                      " where DELEGACION = " & CodigoDelegacion & _
                      " and MUNICIPIO = " & CodigoMunicipio & _
                      " and SECTOR = '" & Replace(CodigoSector, "'", "''") & "'"
        ' Realiza la Consulta del Sector
        objTabla = modRutinasOracle.ejecutaQuery(CadenaQuery, G_Paquete.ODBCAlfaConnector, 0, False)
        ' Busca el agregado y la zona del Sector
        If objTabla.Rows.Count = 0 Then
            ' When the sector is not found, Mun_agregado and Zona keep the values the caller
            ' passed in.
            Return False
        End If
        ' El Sector existe
        Mun_agregado = objTabla.Rows(0).Item("Mun_Agregado")
        Zona = objTabla.Rows(0).Item("zona")
        ' Copia el código del Sector consultado
        g07_CDLG = CodigoDelegacion
        g07_CMUN = CodigoMunicipio
        g07_CSEC = CodigoSector
        g08_Mun_agregado = Mun_agregado
        g08_Zona = Zona
        Return True
errores:
        Return False
    End Function

End Module
