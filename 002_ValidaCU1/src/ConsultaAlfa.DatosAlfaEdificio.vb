' Builds SQL text for the notification, street-type and representative tables, reads the directory
' options for a delegation, and gathers building attributes from the alphanumeric tables. Every
' table name is prefixed with the matching connector prefix from G_Paquete. The private fields
' cache the last delegation's directory options, so a repeated call for the same delegation code
' skips the query. G_DatosAlfaEdificio runs three bind-variable queries in a fixed order
' (construction units, then properties, then parcel) and fills the caller's ByRef outputs as it
' goes. Both query builders return an empty string on failure, and the remaining functions signal
' failure through False, an empty string or outputs left unchanged.
Option Strict Off
Option Explicit On


Imports ValidaCU1.Oracle.DataAccess.Client
Imports ValidaCU1.Oracle.DataAccess.Types
Imports System.Data.OleDb
Imports System.Runtime.InteropServices

Partial Public Module ConsultaAlfa

    ''' <summary>
    ''' Cache for OpcionesSigcaOracle. These fields are written only after a successful query
    ''' returns all seven columns, and are read whenever the incoming delegation code equals
    ''' ultCodigoDelegacion.
    ''' </summary>
    Private ultCodigoDelegacion As Integer
    Private ultDirEscaneado As String
    Private ultDirMapas As String
    Private ultDirPonencias As String
    Private ultDirPorciones As String
    Private ultDirOrtos As String
    Private ultDirRedes As String
    Private ultDirRestringida As String

''' <summary>
''' QUERY para abrir la tabla de notificaciones
''' </summary>
''' <param name="Tabla">Tabla de Notificaciones H o I</param>
''' <returns>String con la query a ejecutar</returns>
    Public Function QueryNotRegH(ByVal Tabla As String, ByVal numEnvio As Long, ByVal numRegistro As Long, ByVal Ejercicio As Long) As String
        ' Any runtime error while building the string jumps to err_, so the caller gets an empty
        ' string instead of an exception.
        On Error GoTo err_

        ' Only the comparison uses the upper-cased name; the FROM clause uses Tabla exactly as it
        ' was passed.
        Select Case modCadenas.UCase(Tabla)
            Case "NOTREGH_F"
                ' The _F table returns the holder plus the full notification address, and the _I
                ' table below returns only the holder and right fields. For example, Tabla
                ' "notregh_f" with numEnvio 12, numRegistro 3 and Ejercicio 5 ends with "NOTREGH_F
                ' where Numero_envio = 12  and Numero_registro=3 and Ejercicio_envio=5" (note the
                ' double space).
                QueryNotRegH = "select DERECHO, PCT_DERECHO, NIF, APENOM, SUFIJO, AUSENCIA_NIF, PROVINCIA_NOT, NOMPROVINCIA_NOT, MUNICIPIO_INE_NOT, POBLACION_NOT, NOMENTIDAD_NOT, " & _
                                "SIGLA_NOT, DEN_VIA_NOT, NUMERO_NOT, NUMERO_DUP_NOT, NUMERO2_NOT, NUMERO2_DUP_NOT, BLOQUE_NOT, ESCALERA_NOT, PLANTA_NOT, PUERTA_NOT," & _
                                " RESTO_DIR_NOT, KM_NOT, DP_NOT, APARTADO_CORREOS, NIF_CONYUGE, NIF_CB, EJERCICIO_ENVIO, NUMERO_ENVIO, NUMERO_REGISTRO, CONTROL, ORD_DERECHO from "
                ' The three filters are Long values, so they are concatenated without quotes.
                QueryNotRegH = QueryNotRegH & G_Paquete.PrefijoODBCAlfaConnector & Tabla & ""
                QueryNotRegH = QueryNotRegH & " where Numero_envio = " & numEnvio & " "
                QueryNotRegH = QueryNotRegH & " and Numero_registro=" & numRegistro & ""
                QueryNotRegH = QueryNotRegH & " and Ejercicio_envio=" & Ejercicio & ""
            Case "NOTREGH_I"
                QueryNotRegH = "select Derecho, PCT_DERECHO, nif, Apenom, AUSENCIA_NIF, EJERCICIO_ENVIO, NUMERO_ENVIO , NUMERO_REGISTRO, Control, ORD_DERECHO " & _
                                "from "
                QueryNotRegH = QueryNotRegH & G_Paquete.PrefijoODBCAlfaConnector & Tabla & ""
                QueryNotRegH = QueryNotRegH & " where Numero_envio = " & numEnvio & " "
                QueryNotRegH = QueryNotRegH & " and Numero_registro=" & numRegistro & ""
                QueryNotRegH = QueryNotRegH & " and Ejercicio_envio=" & Ejercicio & ""
            ' Any other table name gets every column, with the same three-key filter.
            Case Else
                QueryNotRegH = "select * from "
                QueryNotRegH = QueryNotRegH & G_Paquete.PrefijoODBCAlfaConnector & Tabla & ""
                QueryNotRegH = QueryNotRegH & " where Numero_envio = " & numEnvio & " "
                QueryNotRegH = QueryNotRegH & " and Numero_registro=" & numRegistro & ""
                QueryNotRegH = QueryNotRegH & " and Ejercicio_envio=" & Ejercicio & ""
        End Select

        Exit Function
err_:
        QueryNotRegH = ""


    End Function

    Public Function OpcionesSigcaOracle(ByVal CodigoDelegacion As Integer, ByRef DirEscaneado As String, ByRef DirMapas As String, _
                                         ByRef DirPonencias As String, ByRef DirPorciones As String, ByRef DirOrtos As String, ByRef DirRedes As String, _
                                         ByRef DirRestringida As String) As Boolean

        Dim Sql As String
        Try

            ' Without a package, or when the package has a non-empty FicheroPaq, the function
            ' exits with its default False and leaves all ByRef outputs untouched.
            If G_Paquete Is Nothing OrElse G_Paquete.FicheroPaq <> "" Then Exit Function
            ' Cache hit: copies the saved directories into the outputs and returns True without
            ' touching the database.
            If CodigoDelegacion = ultCodigoDelegacion Then
                CodigoDelegacion = ultCodigoDelegacion
                DirEscaneado = ultDirEscaneado
                DirMapas = ultDirMapas
                DirPonencias = ultDirPonencias
                DirPorciones = ultDirPorciones
                DirOrtos = ultDirOrtos
                DirRedes = ultDirRedes
                DirRestringida = ultDirRestringida
                OpcionesSigcaOracle = True
                Exit Function
            End If

            Dim tablaOpcionesSigca As New DataTable

            ' The options table is queried only through a SDE or SDO cartography connection that
            ' exists; any other setup returns False.
            If (G_Paquete.TipoCartoConnector = "SDE" Or G_Paquete.TipoCartoConnector = "SDO") And G_Paquete.ODBCCartoConnector IsNot Nothing Then
                Sql = "select ESCANEADO, MAPAS, PONENCIAS, PORCIONES, ORTOS, REDES, RESTRINGIDO from " & G_Paquete.PrefijoODBCCartoConnector & "OPCIONESSIGCA " & "where DELEGACIO = " & CodigoDelegacion

                tablaOpcionesSigca = modRutinasOracle.ejecutaQuery(Sql, G_Paquete.ODBCCartoConnector, 0, False)

                ' With no row for the delegation, the result is False and the cache keeps its
                ' previous contents.
                If tablaOpcionesSigca.Rows.Count = 0 Then
                    OpcionesSigcaOracle = False
                    Exit Function
                End If

                ' Only the first row is used. A null column cannot be converted to String, so it
                ' lands in the Catch and the result is False.
                DirEscaneado = tablaOpcionesSigca.Rows(0).Item("ESCANEADO")
                DirMapas = tablaOpcionesSigca.Rows(0).Item("MAPAS")
                DirPonencias = tablaOpcionesSigca.Rows(0).Item("PONENCIAS")
                DirPorciones = tablaOpcionesSigca.Rows(0).Item("PORCIONES")
                DirOrtos = tablaOpcionesSigca.Rows(0).Item("ORTOS")
                DirRedes = tablaOpcionesSigca.Rows(0).Item("REDES")
                DirRestringida = tablaOpcionesSigca.Rows(0).Item("RESTRINGIDO")
            Else
                OpcionesSigcaOracle = False
                Exit Function
            End If

            ' The cache is updated only here, after all seven values have been read, so a failed
            ' lookup never replaces a good cached entry.
            ultCodigoDelegacion = CodigoDelegacion
            ultDirEscaneado = DirEscaneado
            ultDirMapas = DirMapas
            ultDirPonencias = DirPonencias
            ultDirPorciones = DirPorciones
            ultDirOrtos = DirOrtos
            ultDirRedes = DirRedes
            ultDirRestringida = DirRestringida
            OpcionesSigcaOracle = True

        Catch ex As Exception
            ' Some ByRef outputs may already hold new values when an exception is caught here.
            OpcionesSigcaOracle = False
        End Try
    End Function

    Public Function MuestraNombreVia(ByVal Sigla As String) As String
        ' Esta Función devuelve la denominación de una vía a partir de 
        'su Sigla

        Try
            Dim sql As String
            Dim rsV As DataTable
            ' Doubling single quotes keeps the sigla inside the SQL literal, so C'A becomes
            ' 'C''A'.
            sql = "select denominacion from " & G_Paquete.PrefijoODBCAlfaConnector & "SIGLA where SIGLA='" & Replace(Sigla, "'", "''") & "'"

            rsV = New DataTable

            rsV = modRutinasOracle.ejecutaQuery(sql, G_Paquete.ODBCAlfaConnector, 0, False)
            ' With no matching row, the function returns Nothing rather than an empty string; the
            ' empty string comes only from the Catch.
            If rsV.Rows.Count > 0 Then
                MuestraNombreVia = rsV.Rows(0).Item("DENOMINACION")
            End If
        Catch ex As Exception
            MuestraNombreVia = ""
        End Try
    End Function

    ''' <summary>
    ''' UsoDominante and SupPor must accept indexes 1 to 20. SupPor is expected to start at zero,
    ''' because the ranking reads back entries it did not write. Each output is written only when
    ''' its query returns rows.
    ''' </summary>
    Public Function G_DatosAlfaEdificio(ByVal del As String, ByVal mun As String, ByVal Pcat1 As String, ByVal Pcat2 As String, ByRef CondicionCONST As String, _
                                        ByRef FechaCONSTbeginning As String, ByRef FechaCONSTend As String, ByRef UsoDominante() As String, ByRef SupPor() As Integer, _
                                        ByRef NCargos As Long, ByRef NViviendas As Long, ByRef SupCons As Long)
        Try
            Dim sql As String
            Dim rsC As DataTable
            Dim rsE As DataTable
            Dim rsP As DataTable

            ' The four bind variables are matched to the array values in order: del, mun, Pcat1,
            ' Pcat2.
            sql = "SELECT AA_CONSTRUCCION, COEF_CONSERVACION from " & G_Paquete.PrefijoODBCAlfaConnector & "UNIDAD_CONST WHERE Delegacion = :DEL And Municipio = :MUN" & _
                " And pcatastral1= :PCAT1 and pcatastral2 = :PCAT2 "

            rsC = modRutinasOracle.ejecutaQueryOptimizado(G_Paquete.ODBCAlfaConnector, sql, New String() {del, mun, Pcat1, Pcat2})

            Dim Conservacion As String
            Dim Condi As Long
            Dim CondDef As Long

            ' These placeholders stay as the result when the parcel has no construction units.
            FechaCONSTbeginning = "-"
            FechaCONSTend = "-"
            CondicionCONST = "-"
            ' Skips the year and condition aggregation and goes straight to the property query.
            If rsC Is Nothing OrElse rsC.Rows.Count = 0 Then
                GoTo rsE
            End If
            Dim mlMin As Long
            Dim mlMax As Long
            Dim mlCur As Long
            ' The sentinels make the first row's year replace both bounds. A null year reads as 0,
            ' so it becomes the minimum.
            mlMin = 9999
            mlMax = 0

            Dim rrsC As DataRow
            Dim i As Long

            For i = 0 To rsC.Rows.Count - 1

                rrsC = rsC.Rows(i)
                mlCur = modCadenas.nvl(rrsC("AA_CONSTRUCCION"), 0)
                Conservacion = modCadenas.nvl(rrsC("COEF_CONSERVACION"), "N")
                If mlCur < mlMin Then
                    mlMin = mlCur
                End If
                If mlCur > mlMax Then
                    mlMax = mlCur
                End If
                ' Condition codes are ranked O=0, M/D/R=1 and B/N=2, and a null code counts as N.
                ' An unknown code leaves Condi at the previous row's value. CondDef keeps the
                ' highest rank, so one unit rated B or N makes the whole building functional.
                If Conservacion = "O" Then
                    Condi = 0
                ElseIf Conservacion = "M" Or Conservacion = "D" Or Conservacion = "R" Then
                    Condi = 1
                ElseIf Conservacion = "B" Or Conservacion = "N" Then
                    Condi = 2
                End If
                If Condi > CondDef Then CondDef = Condi

            Next i
            FechaCONSTbeginning = mlMin.ToString
            FechaCONSTend = mlMax.ToString
            ' When every year is 0 or null, the maximum stays 0, so the end year is set to the
            ' beginning value.
            If FechaCONSTend = "0" Then FechaCONSTend = FechaCONSTbeginning
            If CondDef = 0 Then
                CondicionCONST = "ruin"
            ElseIf CondDef = 1 Then
                CondicionCONST = "declined"
            Else
                CondicionCONST = "functional"
            End If

rsE:
            ' Second query: the surface and use code of every property on the parcel.
            sql = "SELECT SUPERFICIE, CODUSO from " & G_Paquete.PrefijoODBCAlfaConnector & "INMUEBLE WHERE Delegacion = :DEL And Municipio = :MUN" &
                " And pcatastral1= :PCAT1 and pcatastral2 = :PCAT2 "
            rsE = modRutinasOracle.ejecutaQueryOptimizado(G_Paquete.ODBCAlfaConnector, sql, New String() {del, mun, Pcat1, Pcat2})

            Dim cad_uso As String
            Dim sup_uso As Long
            Dim UsoPredominante As Long
            Dim n As Long

            ' With no properties, NCargos, NViviendas, SupPor and UsoDominante keep whatever the
            ' caller passed in.
            If rsE Is Nothing OrElse rsE.Rows.Count = 0 Then
                GoTo rsP
            End If
            Dim rrsE As DataRow

            n = 0

            ' TotSCD(1..20) holds one surface total per use code, and index 0 is unused. A null
            ' use code counts as M (bucket 9). A code outside the list adds only to TotSupUso.
            Dim TotSCD(20) As Long
            Dim TotSupUso As Long

            For i = 0 To rsE.Rows.Count - 1
                rrsE = rsE.Rows(i)
                cad_uso = modCadenas.nvl(rrsE("CODUSO"), "M")
                sup_uso = modCadenas.nvl(rrsE("SUPERFICIE"), 0)

                If cad_uso = "V" Then n = n + 1
                ' SupPor se inicializa a cero, entonces habria que cubrir todos los
                ' casos posibles con el select.
                ' De otro modo, si no hubiese varias unidades constructivas del mismo
                ' uso, las siguientes no serian tenidas en cuenta.
                If cad_uso = "A" Then TotSCD(1) = TotSCD(1) + sup_uso
                If cad_uso = "B" Then TotSCD(2) = TotSCD(2) + sup_uso
                If cad_uso = "C" Then TotSCD(3) = TotSCD(3) + sup_uso
                If cad_uso = "E" Then TotSCD(4) = TotSCD(4) + sup_uso
                If cad_uso = "G" Then TotSCD(5) = TotSCD(5) + sup_uso
                If cad_uso = "I" Then TotSCD(6) = TotSCD(6) + sup_uso
                If cad_uso = "J" Then TotSCD(7) = TotSCD(7) + sup_uso
                If cad_uso = "K" Then TotSCD(8) = TotSCD(8) + sup_uso
                If cad_uso = "M" Then TotSCD(9) = TotSCD(9) + sup_uso
                If cad_uso = "O" Then TotSCD(10) = TotSCD(10) + sup_uso
                If cad_uso = "P" Then TotSCD(11) = TotSCD(11) + sup_uso
                If cad_uso = "R" Then TotSCD(12) = TotSCD(12) + sup_uso
                If cad_uso = "T" Then TotSCD(13) = TotSCD(13) + sup_uso
                If cad_uso = "V" Then TotSCD(14) = TotSCD(14) + sup_uso
                If cad_uso = "Y" Then TotSCD(15) = TotSCD(15) + sup_uso
                If cad_uso = "Z" Then TotSCD(16) = TotSCD(16) + sup_uso
                If cad_uso = "1" Then TotSCD(17) = TotSCD(17) + sup_uso
                If cad_uso = "2" Then TotSCD(18) = TotSCD(18) + sup_uso
                If cad_uso = "3" Then TotSCD(19) = TotSCD(19) + sup_uso
                If cad_uso = "4" Then TotSCD(20) = TotSCD(20) + sup_uso
                TotSupUso = TotSupUso + sup_uso

            Next i
            ' When the For loop ends, i equals the row count, so NCargos is the number of
            ' properties and NViviendas the number with use V.
            NCargos = i
            NViviendas = n

            Dim TopSCD(20) As Long
            Dim UsoTop As Long
            Dim MaxSup As Long
            ' Each outer pass picks the bucket with the largest total strictly below the previous
            ' pick. Zero totals are never picked. With C=300, V=300 and G=100, pass 1 takes C
            ' (lower index), pass 2 takes G, and V is never ranked because its total is not below
            ' 300. Once nothing qualifies, SupPor(i) stays zero, MaxSup becomes 0 and no later
            ' pass picks anything.
            MaxSup = 99999999 ' Nunca a llegar. Cubrimos los dos primeros usos con max superficie (Varios 0).
            Dim MaxCur As Long
            i = 1


            Do
                MaxCur = 1
                Do
                    If TotSCD(MaxCur) > UsoPredominante And TotSCD(MaxCur) < MaxSup Then
                        UsoPredominante = TotSCD(MaxCur)
                        UsoTop = MaxCur
                        TopSCD(i) = UsoTop
                        SupPor(i) = TotSCD(MaxCur)
                    End If
                    MaxCur = MaxCur + 1
                Loop Until MaxCur > 20
                ' The next pass is capped by this pick's surface, and the running maximum is
                ' reset.
                MaxSup = SupPor(i)
                UsoPredominante = 0
                i = i + 1
            Loop Until i > 20

            i = 1

            Do

                ' Converts each ranked surface into a percentage of TotSupUso. The result is
                ' rounded into the Integer array, so 300 of 700 gives 42.857 and is stored as 43.
                ' A zero total sets every entry to 0.
                If TotSupUso = 0 Then
                    SupPor(i) = 0
                Else
                    SupPor(i) = SupPor(i) * 100 / TotSupUso
                End If
                ' Ranks left unfilled have TopSCD 0, which matches no branch, so UsoDominante(i)
                ' keeps its previous value. Bucket 9 (use M) maps to "-".
                UsoTop = TopSCD(i)
                If UsoTop = 1 Then
                    UsoDominante(i) = "1_residential"
                End If
                If UsoTop = 2 Then
                    UsoDominante(i) = "2_agriculture"
                End If
                If UsoTop = 3 Then
                    UsoDominante(i) = "4_2_retail"
                End If
                If UsoTop = 4 Then
                    UsoDominante(i) = "4_3_publicServices"
                End If
                If UsoTop = 5 Then
                    UsoDominante(i) = "4_2_retail"
                End If
                If UsoTop = 6 Then
                    UsoDominante(i) = "3_industrial"
                End If
                If UsoTop = 7 Then
                    UsoDominante(i) = "3_industrial"
                End If
                If UsoTop = 8 Then
                    UsoDominante(i) = "4_3_publicServices"
                End If
                If UsoTop = 9 Then
                    UsoDominante(i) = "-"
                End If
                If UsoTop = 10 Then
                    UsoDominante(i) = "4_1_office"
                End If
                If UsoTop = 11 Then
                    UsoDominante(i) = "4_3_publicServices"
                End If
                If UsoTop = 12 Then
                    UsoDominante(i) = "4_3_publicServices"
                End If
                If UsoTop = 13 Then
                    UsoDominante(i) = "4_3_publicServices"
                End If
                If UsoTop = 14 Then
                    UsoDominante(i) = "1_residential"
                End If
                If UsoTop = 15 Then
                    UsoDominante(i) = "4_3_publicServices"
                End If
                If UsoTop = 16 Then
                    UsoDominante(i) = "2_agriculture"
                End If
                If UsoTop = 17 Then
                    UsoDominante(i) = "3_industrial"
                End If
                If UsoTop = 18 Then
                    UsoDominante(i) = "3_industrial"
                End If
                If UsoTop = 19 Then
                    UsoDominante(i) = "4_3_publicServices"
                End If
                If UsoTop = 20 Then
                    UsoDominante(i) = "4_3_publicServices"
                End If
                i = i + 1
            Loop Until i > 20

rsP:
            ' Third query: built surface from the parcel record. Only the first row is read, and a
            ' null value gives 0.
            sql = "SELECT SUP_CONSTRUIDA from " & G_Paquete.PrefijoODBCAlfaConnector & "FINCA WHERE Delegacion = :DEL And Municipio = :MUN" & _
                " And pcatastral1= :PCAT1 and pcatastral2 = :PCAT2 "
            rsP = modRutinasOracle.ejecutaQueryOptimizado(G_Paquete.ODBCAlfaConnector, sql, New String() {del, mun, Pcat1, Pcat2})

            ' With no parcel row, SupCons is left as the caller passed it.
            If rsP Is Nothing OrElse rsP.Rows.Count = 0 Then
                Exit Function
            End If
            Dim rrsP As DataRow

            rrsP = rsP.Rows(0)
            SupCons = modCadenas.nvl(rrsP("SUP_CONSTRUIDA"), 0)

            Exit Function

        Catch ex As Exception
            ' The method name and the exception go to modTrazas.ShowError. Outputs set before the
            ' failure keep their values.
            modTrazas.ShowError("G_DatosAlfaEdificio", ex, True)
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' QUERY para la busqueda del representante en la tabla AUXREPRE_F
    ''' </summary>
    ''' <param name="del">delegación de la búsqueda</param>
    ''' <param name="mun">municipio de la búsqueda</param>
    ''' <param name="pcat1">pcatastral1 de la búsqueda</param>
    ''' <param name="pcat2">pcatastral2 de la búsqueda</param>
    ''' <param name="Prefijo">tabla "CARTITU_" o tabla "AUXCAT_"</param>
    ''' <param name="cargo">cargo del representante en caso de querer buscarlo; -1 en caso contrario</param>
    ''' <returns>String con la query a ejecutar</returns>
    Public Function Query_Representante(del As String, mun As String, pcat1 As String, pcat2 As String, Prefijo As String, Optional cargo As Integer = -1) As String
        Dim query As String = ""

        Try
            ' AUXCAT_ reads every column of the dere_repre table. Any other prefix joins its
            ' representante table to persona on CIF. Long.Parse throws on a non-numeric del or
            ' mun, which sends control to the Catch and returns an empty string.
            If Prefijo = "AUXCAT_" Then

                query = "select /*SIGCA3 */ * FROM " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & "dere_repre a " & _
            "where a.DELEGACION = " & Long.Parse(del) & " and a.MUNICIPIO = " & Long.Parse(mun) & " and a.PCATASTRAL1 = '" & Replace(pcat1, "'", "''") & "'" & _
             " and a.PCATASTRAL2 = '" & Replace(pcat2, "'", "''") & "'"
            Else
                query = "Select  /*SIGCA3 */ b.cif, b.apenom, b.fonetico, b.clper, b.delegacion, b.provincia,b.municipio, b.entidad,b.poblacion,b.via,b.sigla,b.den_via,b.numero,b.numero_dup,b.bloque, b.escalera,b.planta,b.puerta,b.km,b.resto_dir,b.dp,b.apartado_correos,b.pais, b.ocif,b.numero2,b.numero2_dup,b.ind_ant,b.ape_pos,b.nom_pos,a.tipo_movto,a.motivo_movto,a.estado,a.modificacion,a.usuario,a.desde,b.cod_agencia,a.ejercicio_exp,a.numero_exp,a.control_exp,to_char(b.fec_fallecido) fec_fallecido ,a.pcatastral1, a.pcatastral2  from " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & "representante a, " & G_Paquete.PrefijoODBCAlfaConnector & "persona b " & _
                          "where a.DELEGACION = " & Long.Parse(del) & " and a.MUNICIPIO = " & Long.Parse(mun) & " and a.PCATASTRAL1 = '" & Replace(pcat1, "'", "''") & "'" & _
                           " and a.PCATASTRAL2 = '" & Replace(pcat2, "'", "''") & "'" & _
                           " and a.CIF = b.CIF"


            End If

            'añado la opción de buscar un cargo en concreto
            If cargo >= 0 Then
                ' Both branches alias the driving table as a, so the charge filter fits either
                ' query. With the default -1, every charge is returned.
                query &= " and a.CARGO = " & cargo
            End If

        Catch ex As Exception
            query = ""
        End Try

        Query_Representante = query
    End Function

End Module
