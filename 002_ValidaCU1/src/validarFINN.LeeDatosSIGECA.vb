' Reads SIGECA alphanumeric cadastral data for one municipality over the alphanumeric ODBC
' connection and passes it to this validator's fill routines. leeDatosSIGECA first picks the
' source table family from the table type. It then builds one SELECT template for each entity
' (finca, suelo, unidad constructiva, inmueble, construcción, subparcela). Depending on the
' operation, it runs these templates for the whole municipality, or narrows them to the cadastral
' references of the FXCC records or of the exchange table, with 200 references per batch.
' ejecutaQuerys runs each batch in a fixed order, starting with fincas, and hands every result
' table to a rellena method. For FIN 2006 data the user first picks an expediente; its ejercicio,
' número and control are kept in class-level fields and become part of every filter.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports CatastroLibrary.General
Imports CatastroLibrary.clsValidaGrafico
Imports System.Runtime.InteropServices
Imports LibCatastro.CMModula23

Partial Public Class validarFINN

    ''' <summary>
    ''' Returns True once the requested queries have been built and dispatched. Returns False when
    ''' the municipality is missing or not numeric, when the FXCC or exchange-table source yields no
    ''' rows, or when anything throws; each failure is written to erroreshtml rather than raised.
    ''' operacion must be SOLOFXCC, TODAS or PORTAPARCELAS. rsFXCC is read only for SOLOFXCC, and
    ''' usuarioExterno only for the simulation table type.
    ''' </summary>
    Public Function leeDatosSIGECA(ByVal tipoTablaAlfa As LibCatastro.TipoTablas, ByVal operacion As String, ByVal rsFXCC As DataTable, ByVal Municipio As String, ByVal usuarioExterno As String) As Boolean
        Try
            Dim codDelFIN06 As Integer


            Dim tablaCatastroNorm As String
            Dim tablaSigecaNorm As String
            Dim indiceFinca As String
            Dim tablaSigeca As String
            Dim Delegacion As String
            Dim tabla As String
            Dim indice As String
            Dim laTablaFinca As String
            Dim laTablaSuelo As String
            Dim laTablaUniConstru As String
            Dim laTablaInmueble As String
            Dim laTablaConstru As String
            Dim laTablaSubparcela As String
            Dim whereDelMuPortapar As String

            ' The municipality is pasted unquoted into every WHERE clause below, so it has to be
            ' present and numeric before any SQL is built.
            If Municipio = "" Or Not EsNumero(Municipio, True) Then
                erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVE, "No se ha indicado un muicipio en la validación SIGECA", "Tablas FIN")
                Return False
            End If

            ' Only FIN 2006 data needs an expediente. The user picks one from those whose
            ' auxiliary fincas belong to this municipality, and its three keys go into class-level
            ' fields that later filter the auxiliary tables.
            If tipoTablaAlfa = LibCatastro.TipoTablas.ttTablaFIN2006 Then
                Dim whereVariableFIN06 As String
                ' With the expediente checkbox ticked, expedientes whose SITUACION is 'A' or 'C'
                ' are left out of the list offered to the user.
                If frmVALCU1.chkExpedientes.Checked Then
                    whereVariableFIN06 = " and a.SITUACION <> 'A' and a.SITUACION <> 'C'"
                Else
                    whereVariableFIN06 = ""
                End If

                ' The join matches each expediente to its auxiliary fincas by the three envío
                ' keys, and the GROUP BY makes each expediente appear once however many fincas it
                ' has.
                Dim sqlFIN06 As String = "select a.ejercicio, a.numero, a.control, a.fecha_generacion from expediente_fin a, auxcat_finca b Where a.Ejercicio = B.ejercicio_envio And a.Numero = B.numero_envio And a.Control = B.control_envio " & whereVariableFIN06 & " and b.MUNICIPIO = " & Municipio & " group by a.ejercicio, a.numero, a.control,a.fecha_generacion"
                Dim frm As New frmSeleccionarUno
                frm.Text = "Selección de un expediente FIN06"
                frm.Query = sqlFIN06
                frm.MultiSelect = False
                frm.CampoBusqueda = "NUMERO"

                frm.ODBCCon = G_Paquete.ODBCAlfaConnector
                frm.ShowDialog()

                ' The dialog allows a single selection, so row 0 of the returned table is the
                ' chosen expediente.
                If frm.RegistroSeleccionado IsNot Nothing Then
                    ejercicioFIN06 = frm.RegistroSeleccionado.Rows(0)("ejercicio")
                    numeroFIN06 = frm.RegistroSeleccionado.Rows(0)("numero")
                    controlFIN06 = frm.RegistroSeleccionado.Rows(0)("Control")

                Else
                    ' With nothing selected the user is told, and the exception thrown next is
                    ' caught at the end of this method, which logs it and returns False.
                    MessageBox.Show("No hay ningún expediente FIN 2006 seleccionado para este municipio", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Throw New Exception("No hay ningún expediente FIN 2006 seleccionado para este municipio")
                End If
            Else
                ' Other table types do not filter by expediente; resetting the class-level fields
                ' to 0 means they no longer hold the keys of an earlier FIN 2006 selection.
                ejercicioFIN06 = 0
                numeroFIN06 = 0
                controlFIN06 = 0
            End If

            ' DoEvents lets the progress form repaint the new message before the long queries
            ' start.
            frmPaciencia.lblAbajo.Text = "Consultando la SIGECA..."
            Application.DoEvents()

            Delegacion = G_Paquete.Delegacion
            ' Maps the table type to a one-letter code for EvaluaTipoTablas. Several types share a
            ' code: Provisional and FIN both give R, CatastroExterno and FINExterno give E, and
            ' Simulacion and FINSimulacion give S. A type not listed leaves the code empty.
            tablaCatastroNorm = ""
            If tipoTablaAlfa = LibCatastro.TipoTablas.ttTablaDefinitiva Then
                tablaCatastroNorm = "A"
            ElseIf tipoTablaAlfa = LibCatastro.TipoTablas.ttTablaProvisional Then
                tablaCatastroNorm = "R"
            ElseIf tipoTablaAlfa = LibCatastro.TipoTablas.ttTablaCatastroExterno Then
                tablaCatastroNorm = "E"
            ElseIf tipoTablaAlfa = LibCatastro.TipoTablas.ttTablaSimulacion Then
                tablaCatastroNorm = "S"
            ElseIf tipoTablaAlfa = LibCatastro.TipoTablas.ttTablaFIN Then
                tablaCatastroNorm = "R"
            ElseIf tipoTablaAlfa = LibCatastro.TipoTablas.ttTablaFINExterno Then
                tablaCatastroNorm = "E"
            ElseIf tipoTablaAlfa = LibCatastro.TipoTablas.ttTablaFINSimulacion Then
                tablaCatastroNorm = "S"
            ElseIf tipoTablaAlfa = LibCatastro.TipoTablas.ttTablaFIN2006 Then
                tablaCatastroNorm = "C"
            ElseIf tipoTablaAlfa = LibCatastro.TipoTablas.ttTablaSAUCE Then
                tablaCatastroNorm = "X"            '2017_02
            End If

            ' tablaSigecaNorm, codDelFIN06 and indiceFinca get no value in this method before this
            ' call. The SIGECA table family, the delegation code used in every filter and the
            ' finca index hint therefore all depend on it.
            EvaluaTipoTablas(Delegacion, tablaCatastroNorm, tablaSigecaNorm, codDelFIN06, tabla, indice, indiceFinca)

            ' The family name plus an underscore is taken before tablaSigecaNorm is rewritten
            ' below. The FROM clauses therefore use names such as AUXCAT_SUELO or SIM_FINCA,
            ' without the connector prefix.
            tablaSigeca = tablaSigecaNorm & "_"
            If tablaSigecaNorm = "DEF" Then
                tablaSigecaNorm = G_Paquete.PrefijoODBCAlfaConnector & "FINCA"
                indiceFinca = "/*+ INDEX(FINCA PK_FINCA) */"
            ElseIf tablaSigecaNorm = "AUXCAT" Then
                indiceFinca = "/*+ INDEX(AUXCAT_FINCA_1) */"
                tablaSigecaNorm = G_Paquete.PrefijoODBCAlfaConnector & tablaSigecaNorm & "_FINCA"
            Else
                indiceFinca = "/*+ INDEX(" & tablaSigecaNorm & " " & "PK_" & tablaSigecaNorm & ") */"
                tablaSigecaNorm = G_Paquete.PrefijoODBCAlfaConnector & tablaSigecaNorm & "_FINCA"
            End If

            ' The inmueble table does not follow the family prefix. Simulation reads USU_INMUEBLE,
            ' external catastro and SAUCE read SIM_INMUEBLE, FIN 2006 reads AUXCAT_INMUEBLE, and
            ' the others read INMUEBLE. A type not listed leaves the name empty.
            Select Case tipoTablaAlfa
                Case LibCatastro.TipoTablas.ttTablaDefinitiva
                    laTablaInmueble = "INMUEBLE"
                Case LibCatastro.TipoTablas.ttTablaCatastroExterno
                    laTablaInmueble = "SIM_INMUEBLE"
                Case LibCatastro.TipoTablas.ttTablaProvisional
                    laTablaInmueble = "INMUEBLE"
                Case LibCatastro.TipoTablas.ttTablaSimulacion
                    laTablaInmueble = "USU_INMUEBLE"
                Case LibCatastro.TipoTablas.ttTablaFIN
                    laTablaInmueble = "INMUEBLE"
                Case LibCatastro.TipoTablas.ttTablaFINExterno
                    laTablaInmueble = "INMUEBLE"
                Case LibCatastro.TipoTablas.ttTablaFINSimulacion
                    laTablaInmueble = "INMUEBLE"
                Case LibCatastro.TipoTablas.ttTablaFIN2006
                    laTablaInmueble = "AUXCAT_INMUEBLE"
                Case LibCatastro.TipoTablas.ttTablaSAUCE
                    laTablaInmueble = "SIM_INMUEBLE"
            End Select

            ' This is the common filter shared by most queries: municipality, delegation, and
            ' movement type other than 'B'. FIN 2006 tables name the movement column
            ' TIPO_MOVIMIENTO and also carry the chosen expediente's envío keys.
            If tipoTablaAlfa = LibCatastro.TipoTablas.ttTablaFIN2006 Then
                whereDelMuPortapar = " WHERE Municipio = " & Municipio & " AND Delegacion = " & codDelFIN06 & " and TIPO_MOVIMIENTO<>'B'" & " AND EJERCICIO_ENVIO=" & ejercicioFIN06 & " AND NUMERO_ENVIO=" & numeroFIN06 & " AND CONTROL_ENVIO=" & controlFIN06
            Else
                whereDelMuPortapar = " WHERE Municipio = " & Municipio & " AND Delegacion = " & codDelFIN06 & " and TIPO_MOVTO<>'B'"
            End If

            ' Default templates for suelo, unidad constructiva and inmueble. nvl turns null
            ' numbers into 0 and null codes into a blank. Each template ends inside its WHERE, so
            ' a reference filter can be appended with AND. The FIN 2006 branch below replaces all
            ' three templates.
            laTablaSuelo = " SELECT nvl(NUMERO_EXP,0) as numero_exp, Pcatastral1, Pcatastral2, orden, fachada, " _
                            & " nvl(tipo_fachada,' ') as tipo_fachada, nvl(superficie, 0) as superficie, nvl(viap, 0) as viap, " _
                            & " nvl(tramop, 0) tramop, nvl(tipo_valor, ' ') tipo_valor, tipo_movto" _
                            & " FROM " & tablaSigeca & "SUELO" & whereDelMuPortapar

            laTablaUniConstru = " SELECT nvl(NUMERO_EXP,0) as numero_exp, Pcatastral1, Pcatastral2, unidad_const, tipo_movto" _
                                & " FROM " & tablaSigeca & "UNIDAD_CONST" & whereDelMuPortapar

            laTablaInmueble = " SELECT nvl(NUMERO_EXP,0) as numero_exp, Pcatastral1, Pcatastral2, cargo, coef_propiedad, tipo_movto" _
                                & " FROM " & laTablaInmueble _
                                & whereDelMuPortapar

            ' The finca, construcción and subparcela templates depend on the table type. Every
            ' finca variant returns the same column order, though some variants select '' for
            ' vuelo or modificacion instead of reading a column.
            Select Case tipoTablaAlfa
                Case LibCatastro.TipoTablas.ttTablaSimulacion
                    ' Simulation rows belong to a user, so the finca query also matches USUARIO
                    ' against usuarioExterno, with quotes doubled. The construcción and subparcela
                    ' queries in this branch build their own WHERE on municipality, delegation and
                    ' movement type only.
                    laTablaFinca = " SELECT " & indiceFinca & " nvl(numero_exp,0) as numero_exp, Pcatastral1, Pcatastral2, nvl(Via, 0) Via, nvl(Numero, 0) Numero, " _
                                    & " resto_dir, nvl(Sup_solar, 0) Sup_solar, nvl(Sup_construida, 0) Sup_construida, " _
                                    & " nvl(Sup_sobre_rasante, 0) Sup_sobre_rasante, nvl(Sup_cubierta, 0) Sup_cubierta, " _
                                    & " nvl(aaponencia,0) aaponencia, nvl(calculo,0) as calculo, '' as vuelo, tipo_movto, '' as modificacion, desde, " _
                                    & " delegacion, municipio" _
                                    & " FROM USU_FINCA" & whereDelMuPortapar & " AND USUARIO = '" & Replace(usuarioExterno, "'", "''") & "'"

                    laTablaConstru = " SELECT nvl(numero_exp,0) as numero_exp, Pcatastral1, Pcatastral2, orden, cargo, tipo_movto, escalera," _
                                        & " planta, puerta, destino, superficie_total," _
                                        & " nvl(terraza,0) terraza, nvl(superficie_o_plant,0) superficie_o_plant," _
                                        & " nvl(reparto, ' ') reparto, nvl(ind_reforma, ' ') ind_reforma," _
                                        & " nvl(aa_reforma,0) aa_reforma, modificacion" _
                                        & " FROM USU_CONSTR WHERE Municipio = " & Municipio _
                                        & " AND Delegacion = " & codDelFIN06 _
                                        & " and TIPO_MOVTO<>'B'"

                    laTablaSubparcela = " Select subparcela, superficie, pcatastral1, pcatastral2" _
                                        & " FROM USU_RUSUBPARCELA" _
                                        & " WHERE Municipio = " & Municipio _
                                        & " AND Delegacion = " & codDelFIN06 _
                                        & " and TIPO_MOVTO <>'B'"

                ' The three FIN variants read finca, construcción and subparcela from the SIM_
                ' tables whatever family EvaluaTipoTablas returned. Suelo, unidad constructiva and
                ' inmueble keep the templates built above.
                Case LibCatastro.TipoTablas.ttTablaFIN, LibCatastro.TipoTablas.ttTablaFINExterno, LibCatastro.TipoTablas.ttTablaFINSimulacion
                    laTablaFinca = " SELECT " & indiceFinca & " nvl(numero_exp,0) as numero_exp, Pcatastral1, Pcatastral2, nvl(Via, 0) Via, nvl(Numero, 0) Numero, " _
                                    & " resto_dir, nvl(Sup_solar, 0) Sup_solar, nvl(Sup_construida, 0) Sup_construida, " _
                                    & " nvl(Sup_sobre_rasante, 0) Sup_sobre_rasante, nvl(Sup_cubierta, 0) Sup_cubierta, " _
                                    & " nvl(aaponencia,0) aaponencia, nvl(calculo,0) as calculo, '' as vuelo, tipo_movto, '' as modificacion, desde, " _
                                    & " delegacion, municipio" _
                                    & " FROM SIM_FINCA" & whereDelMuPortapar

                    laTablaConstru = " SELECT nvl(numero_exp,0) as numero_exp, Pcatastral1, Pcatastral2, orden, cargo, tipo_movto, escalera," _
                                        & " planta, puerta, destino, superficie_total," _
                                        & " nvl(terraza,0) terraza, nvl(superficie_o_plant,0) superficie_o_plant," _
                                        & " nvl(reparto, ' ') reparto, nvl(ind_reforma, ' ') ind_reforma," _
                                        & " nvl(aa_reforma,0) aa_reforma, modificacion" _
                                        & " FROM SIM_CONSTR WHERE Municipio = " & Municipio _
                                        & " AND Delegacion = " & codDelFIN06 _
                                        & " and TIPO_MOVTO<>'B'"

                    laTablaSubparcela = " Select subparcela, superficie, pcatastral1, pcatastral2" _
                                        & " FROM SIM_RUSUBPARCELA" _
                                        & " WHERE Municipio = " & Municipio _
                                        & " AND Delegacion = " & codDelFIN06 _
                                        & " and TIPO_MOVTO <>'B'"

                Case LibCatastro.TipoTablas.ttTablaFIN2006
                    ' FIN 2006 tables keep the expediente reference in REFCIA_EXP_ENT, which is
                    ' aliased to numero_exp, and vuelo comes from reparto_vuelo. The movement and
                    ' date columns keep the names tipo_movimiento and fecha_validacion, and
                    ' tipoTablaAlfa is passed along with these results to the fill methods.
                    laTablaFinca = " SELECT " & indiceFinca & " nvl(REFCIA_EXP_ENT,0) as numero_exp, Pcatastral1, Pcatastral2, nvl(Via, 0) Via, nvl(Numero, 0) Numero, " _
                                    & " nvl(resto_dir,' ') as resto_dir, nvl(Sup_solar, 0) Sup_solar, nvl(Sup_construida, 0) Sup_construida, " _
                                    & " nvl(Sup_sobre_rasante, 0) Sup_sobre_rasante, nvl(Sup_cubierta, 0) Sup_cubierta, " _
                                    & " nvl(aaponencia,0) aaponencia, nvl(calculo,0) as calculo, nvl(reparto_vuelo,' ') as vuelo, tipo_movimiento, '' as modificacion, fecha_validacion, " _
                                    & " delegacion, municipio" _
                                    & " FROM " & tablaSigeca & "FINCA" & whereDelMuPortapar

                    ' Suelo reads long_fachada here, where the default template reads fachada.
                    laTablaSuelo = " SELECT nvl(REFCIA_EXP_ENT,0) as numero_exp, Pcatastral1, Pcatastral2, orden, long_fachada, " _
                                    & " nvl(tipo_fachada,' ') as tipo_fachada, nvl(superficie, 0) as superficie, nvl(viap, 0) as viap, " _
                                    & " nvl(tramop, 0) tramop, nvl(tipo_valor, ' ') tipo_valor, tipo_movimiento" _
                                    & " FROM " & tablaSigeca & "SUELO" & whereDelMuPortapar

                    laTablaUniConstru = " SELECT nvl(REFCIA_EXP_ENT,0) as numero_exp, Pcatastral1, Pcatastral2, unidad_const, tipo_movimiento" _
                                        & " FROM " & tablaSigeca & "UNIDAD_CONST" & whereDelMuPortapar

                    laTablaInmueble = " SELECT nvl(REFCIA_EXP_ENT,0) as numero_exp, Pcatastral1, Pcatastral2, cargo, coef_propiedad, tipo_movimiento" _
                                        & " FROM AUXCAT_INMUEBLE" _
                                        & whereDelMuPortapar

                    laTablaConstru = " SELECT nvl(REFCIA_EXP_ENT,0) as numero_exp, Pcatastral1, Pcatastral2, orden, cargo, tipo_movimiento, escalera," _
                                        & " planta, puerta, destino, superficie_total," _
                                        & " nvl(superficie_terraza,0) terraza, nvl(superficie_o_plant,0) superficie_o_plant," _
                                        & " nvl(reparto, ' ') reparto, nvl(ind_reforma, ' ') ind_reforma," _
                                        & " nvl(aa_reforma,0) aa_reforma, '' as modificacion " _
                                        & " FROM " & tablaSigeca & "CONSTRUCCION" & whereDelMuPortapar

                    ' In this branch subparcelas come from the family's CULTIVO table.
                    laTablaSubparcela = " Select subparcela, superficie, pcatastral1, pcatastral2" _
                                        & " FROM " & tablaSigeca & "CULTIVO" & whereDelMuPortapar

                ' Definitiva, Provisional, CatastroExterno, SAUCE and any unlisted type land here,
                ' and they read finca, construcción and subparcela from the family prefix.
                Case Else
                    laTablaFinca = " SELECT " & indiceFinca & " nvl(NUMERO_EXP,0) as numero_exp, Pcatastral1, Pcatastral2, nvl(Via, 0) Via, nvl(Numero, 0) Numero, " _
                                    & " nvl(resto_dir,' ') as resto_dir, nvl(Sup_solar, 0) Sup_solar, nvl(Sup_construida, 0) Sup_construida, " _
                                    & " nvl(Sup_sobre_rasante, 0) Sup_sobre_rasante, nvl(Sup_cubierta, 0) Sup_cubierta, " _
                                    & " nvl(aaponencia,0) aaponencia, nvl(calculo,0) as calculo, nvl(vuelo,' ') as vuelo, tipo_movto, modificacion, desde, " _
                                    & " delegacion, municipio" _
                                    & " FROM " & tablaSigeca & "FINCA" & whereDelMuPortapar

                    laTablaConstru = " SELECT nvl(NUMERO_EXP,0) as numero_exp, Pcatastral1, Pcatastral2, orden, cargo, tipo_movto, escalera," _
                                        & " planta, puerta, destino, superficie_total," _
                                        & " nvl(terraza,0) terraza, nvl(superficie_o_plant,0) superficie_o_plant," _
                                        & " nvl(reparto, ' ') reparto, nvl(ind_reforma, ' ') ind_reforma," _
                                        & " nvl(aa_reforma,0) aa_reforma, modificacion "
                    ' The construcción table is named CONSTR in the SIM family and CONSTRUCCION in
                    ' every other family.
                    If tablaSigeca = "SIM_" Then
                        laTablaConstru = laTablaConstru _
                                            & " FROM " & tablaSigeca & "CONSTR" & whereDelMuPortapar
                    Else
                        laTablaConstru = laTablaConstru _
                                            & " FROM " & tablaSigeca & "CONSTRUCCION" & whereDelMuPortapar
                    End If


                    laTablaSubparcela = " Select subparcela, superficie, pcatastral1, pcatastral2" _
                                        & " FROM " & tablaSigeca & "RUSUBPARCELA" _
                                        & whereDelMuPortapar
            End Select

            Dim cadenaWhereFXCC As String
            Dim sentenciaSQLFields As String
            Dim sentenciaSQLSuelos As String
            Dim sentenciaSQLUniConstru As String
            Dim sentenciaSQLInmuebles As String
            Dim sentenciaSQLConstru As String
            Dim sentenciaSQLSubparcelas As String


            ' Each operation builds six statements, one per entity, and hands them to
            ' ejecutaQuerys. TODAS uses the templates as they are; the other two repeat them once
            ' per cadastral reference and join the copies with UNION.
            Select Case operacion
                Case "SOLOFXCC"
                    ' SOLOFXCC needs the FXCC table. When it is Nothing, or when it has no rows
                    ' (checked below), a serious error is logged and the method returns False.
                    If rsFXCC Is Nothing Then
                        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVE, "No se han encontrado nungún FXCC, por lo que no se puede cruzar contra SIGECA", "Tablas FIN")
                        Return False
                    End If

                    Dim ref1 As String
                    Dim ref2 As String
                    Dim i As Integer = 0

                    Dim datarows() As DataRow
                    Dim j As Integer
                    ' With Option Strict Off the row count converts to Boolean, so any non-zero
                    ' count enters the branch.
                    If rsFXCC.Rows.Count Then



                        ' The DataTable.Select wildcard keeps only FXCC lines whose TEXTO begins
                        ' with REFCATASTRAL:. If rows exist but none match, no statement is built,
                        ' nothing is queried and the method still returns True.
                        datarows = rsFXCC.Select("TEXTO like 'REFCATASTRAL:*'")
                        For j = 0 To datarows.Length - 1
                            ' REFCATASTRAL: is 13 characters long, so the two halves of the
                            ' reference are the 7 characters starting at position 14 and the 7
                            ' starting at 21. Quotes are doubled because the values go inside SQL
                            ' string literals.
                            ref1 = Replace(Mid(datarows(j)!texto, 14, 7), "'", "''")
                            ref2 = Replace(Mid(datarows(j)!texto, 21, 7), "'", "''")


                            ' Each reference appends one copy of every template with its
                            ' pcatastral filter, followed by UNION. UNION also removes duplicate
                            ' rows, and the trailing UNION is trimmed before execution.
                            sentenciaSQLFields = sentenciaSQLFields & laTablaFinca _
                                            & " and pcatastral1 = '" & ref1 _
                                            & "' AND pcatastral2 = '" & ref2 _
                                            & "' UNION "


                            sentenciaSQLSuelos = sentenciaSQLSuelos & laTablaSuelo _
                                            & " and pcatastral1 = '" & ref1 _
                                            & "' AND pcatastral2 = '" & ref2 _
                                            & "' UNION "


                            sentenciaSQLUniConstru = sentenciaSQLUniConstru & laTablaUniConstru _
                                            & " and pcatastral1 = '" & ref1 _
                                            & "' AND pcatastral2 = '" & ref2 _
                                            & "' UNION "

                            sentenciaSQLInmuebles = sentenciaSQLInmuebles & laTablaInmueble _
                                           & " and pcatastral1 = '" & ref1 _
                                           & "' AND pcatastral2 = '" & ref2 _
                                           & "' UNION "

                            sentenciaSQLConstru = sentenciaSQLConstru & laTablaConstru _
                                            & " and pcatastral1 = '" & ref1 _
                                            & "' AND pcatastral2 = '" & ref2 _
                                             & "' UNION "


                            ' Here subparcelas are joined with UNION ALL, which keeps identical
                            ' rows from different branches. The trailing text to trim is therefore
                            ' 10 characters instead of 6.
                            sentenciaSQLSubparcelas = sentenciaSQLSubparcelas & laTablaSubparcela _
                                & " and pcatastral1 = '" & ref1 _
                                & "' AND pcatastral2 = '" & ref2 _
                                & "' UNION ALL "

                            i = i + 1
                            ' Statements are sent every 200 references to keep each SQL text
                            ' bounded. For example, 450 references run as batches of 200 and 200,
                            ' plus a final 50 after the loop.
                            If i Mod 200 = 0 Then
                                ' Left with length minus 6 drops the trailing "UNION " and leaves
                                ' the space before it. For subparcelas, minus 10 drops "UNION ALL
                                ' ".
                                sentenciaSQLFields = Left(sentenciaSQLFields, Len(sentenciaSQLFields) - 6)
                                sentenciaSQLSuelos = Left(sentenciaSQLSuelos, Len(sentenciaSQLSuelos) - 6)
                                sentenciaSQLUniConstru = Left(sentenciaSQLUniConstru, Len(sentenciaSQLUniConstru) - 6)
                                sentenciaSQLInmuebles = Left(sentenciaSQLInmuebles, Len(sentenciaSQLInmuebles) - 6)
                                sentenciaSQLConstru = Left(sentenciaSQLConstru, Len(sentenciaSQLConstru) - 6)
                                sentenciaSQLSubparcelas = Left(sentenciaSQLSubparcelas, Len(sentenciaSQLSubparcelas) - 10)
                                ejecutaQuerys(sentenciaSQLFields, sentenciaSQLSuelos, sentenciaSQLUniConstru, sentenciaSQLInmuebles, sentenciaSQLConstru, sentenciaSQLSubparcelas, tipoTablaAlfa)
                                ' The buffers are cleared after each batch, so the next batch
                                ' starts from empty strings.
                                sentenciaSQLFields = ""
                                sentenciaSQLSuelos = ""
                                sentenciaSQLUniConstru = ""
                                sentenciaSQLInmuebles = ""
                                sentenciaSQLConstru = ""
                                sentenciaSQLSubparcelas = ""
                            End If

                        Next

                        ' Runs the remainder after the last full batch of 200. When the count is
                        ' an exact multiple of 200, the buffers are already empty and this step is
                        ' skipped.
                        If sentenciaSQLFields <> "" Then
                        sentenciaSQLFields = Left(sentenciaSQLFields, Len(sentenciaSQLFields) - 6)
                        sentenciaSQLSuelos = Left(sentenciaSQLSuelos, Len(sentenciaSQLSuelos) - 6)
                        sentenciaSQLUniConstru = Left(sentenciaSQLUniConstru, Len(sentenciaSQLUniConstru) - 6)
                        sentenciaSQLInmuebles = Left(sentenciaSQLInmuebles, Len(sentenciaSQLInmuebles) - 6)
                        sentenciaSQLConstru = Left(sentenciaSQLConstru, Len(sentenciaSQLConstru) - 6)
                        sentenciaSQLSubparcelas = Left(sentenciaSQLSubparcelas, Len(sentenciaSQLSubparcelas) - 10)
                        ' An ORDER BY placed after the whole union sorts the combined subparcela
                        ' rows.
                        sentenciaSQLSubparcelas = sentenciaSQLSubparcelas & " order by subparcela"


                        ejecutaQuerys(sentenciaSQLFields, sentenciaSQLSuelos, sentenciaSQLUniConstru, sentenciaSQLInmuebles, sentenciaSQLConstru, sentenciaSQLSubparcelas, tipoTablaAlfa)
                        sentenciaSQLFields = ""
                        sentenciaSQLSuelos = ""
                        sentenciaSQLUniConstru = ""
                        sentenciaSQLInmuebles = ""
                        sentenciaSQLConstru = ""
                        sentenciaSQLSubparcelas = ""
                        End If

                    Else
                        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVE, "No se han encontrado nungún FXCC, por lo que no se puede cruzar contra SIGECA", "Tablas FIN")
                        Return False
                    End If

                ' TODAS runs each template once, with no reference filter, so every matching row
                ' of the municipality is read in a single pass.
                Case "TODAS"


                    sentenciaSQLFields = laTablaFinca
                    sentenciaSQLSuelos = laTablaSuelo
                    sentenciaSQLUniConstru = laTablaUniConstru
                    sentenciaSQLInmuebles = laTablaInmueble
                    sentenciaSQLConstru = laTablaConstru
                    sentenciaSQLSubparcelas = laTablaSubparcela & " order by subparcela"

                    ejecutaQuerys(sentenciaSQLFields, sentenciaSQLSuelos, sentenciaSQLUniConstru, sentenciaSQLInmuebles, sentenciaSQLConstru, sentenciaSQLSubparcelas, tipoTablaAlfa)


                Case "PORTAPARCELAS"


                    ' PORTAPARCELAS takes its references from the exchange table returned by
                    ' BuscarEnIntercambiador; its rows must have a RefCatastral column.
                    Dim rsPortaparcelas As DataTable = BuscarEnIntercambiador()

                    Dim i As Integer = 0
                    If rsPortaparcelas.Rows.Count Then

                        For Each row As DataRow In rsPortaparcelas.Rows

                            ' pcatastral1 and pcatastral2 are the first seven and the last seven
                            ' characters of RefCatastral, with quotes doubled for the SQL
                            ' literals.
                            Dim ref1 As String = Replace(Left(row!RefCatastral, 7), "'", "''")
                            Dim ref2 As String = Replace(Right(row!RefCatastral, 7), "'", "''")


                            sentenciaSQLFields = sentenciaSQLFields & laTablaFinca _
                                            & " and pcatastral1 = '" & ref1 _
                                            & "' AND pcatastral2 = '" & ref2 _
                                            & "' UNION "


                            sentenciaSQLSuelos = sentenciaSQLSuelos & laTablaSuelo _
                                            & " and pcatastral1 = '" & ref1 _
                                            & "' AND pcatastral2 = '" & ref2 _
                                            & "' UNION "


                            sentenciaSQLUniConstru = sentenciaSQLUniConstru & laTablaUniConstru _
                                            & " and pcatastral1 = '" & ref1 _
                                            & "' AND pcatastral2 = '" & ref2 _
                                            & "' UNION "


                            sentenciaSQLInmuebles = sentenciaSQLInmuebles & laTablaInmueble _
                                            & " and pcatastral1 = '" & ref1 _
                                            & "' AND pcatastral2 = '" & ref2 _
                                            & "' UNION "


                            sentenciaSQLConstru = sentenciaSQLConstru & laTablaConstru _
                                            & " and pcatastral1 = '" & ref1 _
                                            & "' AND pcatastral2 = '" & ref2 _
                                             & "' UNION "


                            ' In this mode subparcelas are joined with plain UNION, so both trims
                            ' below remove 6 characters.
                            sentenciaSQLSubparcelas = sentenciaSQLSubparcelas & laTablaSubparcela _
                                & " and pcatastral1 = '" & ref1 _
                                & "' AND pcatastral2 = '" & ref2 _
                                & "' UNION "
                            i = i + 1
                            If i Mod 200 = 0 Then
                                sentenciaSQLFields = Left(sentenciaSQLFields, Len(sentenciaSQLFields) - 6)
                                sentenciaSQLSuelos = Left(sentenciaSQLSuelos, Len(sentenciaSQLSuelos) - 6)
                                sentenciaSQLUniConstru = Left(sentenciaSQLUniConstru, Len(sentenciaSQLUniConstru) - 6)
                                sentenciaSQLInmuebles = Left(sentenciaSQLInmuebles, Len(sentenciaSQLInmuebles) - 6)
                                sentenciaSQLConstru = Left(sentenciaSQLConstru, Len(sentenciaSQLConstru) - 6)
                                sentenciaSQLSubparcelas = Left(sentenciaSQLSubparcelas, Len(sentenciaSQLSubparcelas) - 6)
                                ' In this mode each full batch of 200 gets the subparcela ORDER BY
                                ' appended before it runs.
                                sentenciaSQLSubparcelas = sentenciaSQLSubparcelas & " order by subparcela"
                                ejecutaQuerys(sentenciaSQLFields, sentenciaSQLSuelos, sentenciaSQLUniConstru, sentenciaSQLInmuebles, sentenciaSQLConstru, sentenciaSQLSubparcelas, tipoTablaAlfa)
                                sentenciaSQLFields = ""
                                sentenciaSQLSuelos = ""
                                sentenciaSQLUniConstru = ""
                                sentenciaSQLInmuebles = ""
                                sentenciaSQLConstru = ""
                                sentenciaSQLSubparcelas = ""
                            End If

                        Next


                        ' This final partial batch runs only when references remain after the last
                        ' full batch.
                        If sentenciaSQLFields <> "" Then
                        sentenciaSQLFields = Left(sentenciaSQLFields, Len(sentenciaSQLFields) - 6)
                        sentenciaSQLSuelos = Left(sentenciaSQLSuelos, Len(sentenciaSQLSuelos) - 6)
                        sentenciaSQLUniConstru = Left(sentenciaSQLUniConstru, Len(sentenciaSQLUniConstru) - 6)
                        sentenciaSQLInmuebles = Left(sentenciaSQLInmuebles, Len(sentenciaSQLInmuebles) - 6)
                        sentenciaSQLConstru = Left(sentenciaSQLConstru, Len(sentenciaSQLConstru) - 6)
                        sentenciaSQLSubparcelas = Left(sentenciaSQLSubparcelas, Len(sentenciaSQLSubparcelas) - 6)

                        ejecutaQuerys(sentenciaSQLFields, sentenciaSQLSuelos, sentenciaSQLUniConstru, sentenciaSQLInmuebles, sentenciaSQLConstru, sentenciaSQLSubparcelas, tipoTablaAlfa)
                        sentenciaSQLFields = ""
                        sentenciaSQLSuelos = ""
                        sentenciaSQLUniConstru = ""
                        sentenciaSQLInmuebles = ""
                        sentenciaSQLConstru = ""
                        sentenciaSQLSubparcelas = ""
                        End If

                    Else
                        ' An empty exchange table is logged with the same message as the FXCC
                        ' case, and the method returns False.
                        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVE, "No se han encontrado nungún FXCC, por lo que no se puede cruzar contra SIGECA", "Tablas FIN")
                        Return False
                    End If


                ' Any other operacion throws, and the Catch turns that into a logged error and a
                ' False result.
                Case Else
                    Throw New Exception("leeDatosSIGECA. No se ha seleccionado Operación")

            End Select

            ' Reached only after the chosen operation has dispatched its queries. Errors inside
            ' ejecutaQuerys are logged there and do not change this result.
            leeDatosSIGECA = True



        Catch ex As Exception
            ' Every exception raised above ends here with False and a serious entry in
            ' erroreshtml, including a cancelled expediente choice and an unknown operation.
            leeDatosSIGECA = False
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVE, "Error en la función 'leeDatosSIGECA': " & ex.Message, "Municipio")
        End Try

    End Function

    ''' <summary>
    ''' Runs one batch of six SQL statements on the alphanumeric ODBC connection and passes each
    ''' result to its fill method. The order is fincas, suelos, unidades constructivas, inmuebles,
    ''' construcciones, subparcelas, followed by ValidaUsoDestinoTipolog. Exceptions are logged to
    ''' erroreshtml and not rethrown, so the caller goes on with its next batch.
    ''' </summary>
    Private Function ejecutaQuerys(ByVal sentenciaSQLFincas As String, ByVal sentenciaSQLSuelos As String, ByVal sentenciaSQLUniConstru As String, ByVal sentenciaSQLInmuebles As String, ByVal sentenciaSQLConstru As String, ByVal sentenciaSQLSubparcelas As String, ByVal tipoTablaAlfa As LibCatastro.TipoTablas) As Boolean


        Try

            Dim rsOracleFincas As DataTable
            Dim rsOracleSuelos As DataTable
            Dim rsOracleUniConstru As DataTable
            Dim rsOracleInmuebles As DataTable
            Dim rsOracleConstru As DataTable
            Dim rsOracleSubparcelas As DataTable


            rsOracleFincas = ejecutaQuery(sentenciaSQLFincas, G_Paquete.ODBCAlfaConnector, 0, False)


            ' Everything after the finca query depends on finding fincas. When that query returns
            ' no rows, the other five queries are not run and only a minor warning is logged.
            If rsOracleFincas.Rows.Count Then

                ' A False result from the municipality or finca fill aborts the batch through the
                ' Catch. The fills after these two are called without checking their result.
                If Not rellenaMunicipio(rsOracleFincas) Then Throw New Exception("Error en rellenaMunicipio")
                If Not rellenaFinca(rsOracleFincas, tipoTablaAlfa) Then Throw New Exception("Error en rellenaFinca")
                ' Each result table is released and DoEvents is called before the next query, so
                ' the progress form stays responsive during the run.
                rsOracleFincas = Nothing
                Application.DoEvents()

                rsOracleSuelos = ejecutaQuery(sentenciaSQLSuelos, G_Paquete.ODBCAlfaConnector, 0, False)
                rellenaSuelo(rsOracleSuelos, tipoTablaAlfa)
                rsOracleSuelos = Nothing
                Application.DoEvents()

                rsOracleUniConstru = ejecutaQuery(sentenciaSQLUniConstru, G_Paquete.ODBCAlfaConnector, 0, False)
                rellenaUniConstru(rsOracleUniConstru, tipoTablaAlfa)
                rsOracleUniConstru = Nothing
                Application.DoEvents()

                rsOracleInmuebles = ejecutaQuery(sentenciaSQLInmuebles, G_Paquete.ODBCAlfaConnector, 0, False)
                rellenaInmueble(rsOracleInmuebles, tipoTablaAlfa)
                rsOracleInmuebles = Nothing
                Application.DoEvents()

                rsOracleConstru = ejecutaQuery(sentenciaSQLConstru, G_Paquete.ODBCAlfaConnector, 0, False)
                rellenaConstru(rsOracleConstru, tipoTablaAlfa)
                rsOracleConstru = Nothing
                Application.DoEvents()

                rsOracleSubparcelas = ejecutaQuery(sentenciaSQLSubparcelas, G_Paquete.ODBCAlfaConnector, 0, False)
                rellenaSubparcelas(rsOracleSubparcelas)
                rsOracleSubparcelas.Dispose()
                Application.DoEvents()

                ' The label changes only once subparcelas are loaded, just before the cross-checks
                ' start.
                frmPaciencia.lblAbajo.Text = "Realizando el resto de validaciones..."

                If Not ValidaUsoDestinoTipolog() Then

                End If

            Else
                ' This entry uses LEVEL_LEVE, not LEVEL_GRAVE: a batch with no matching fincas is
                ' reported but not treated as a failure.
                erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_LEVE, "No se han encontrado FINCAS en SIGECA que correspondan a los FXCCs analizados", "Tablas FIN")
            End If


        Catch ex As Exception
            ' Any failure in a query or a fill lands here and is logged under Municipio. The
            ' remaining steps of this batch are skipped.
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVE, "Error en la función 'ejecutaQuerys': " & ex.Message, "Municipio")
        End Try

    End Function

End Class
