' Cross-checks each parcel row of a FIN validation against the text rows that the FXCU1 validation
' produced, and writes a report of the mismatches. realizarCruceFXCU1FINN links a FIN finca to its
' FXCU1 through a REFCATASTRAL text row. It then uses that row's NOMBRE to fetch the EXPEDIENTE,
' SUPPARCELA, SUPTOTAL, CODVIA and NUMPOLICIA rows, and to open the DXF of the same name for the
' subparcel comparison. Findings go into the form field cruceFXCU1FINN, which is recreated on
' every call. Per-finca pass flags in estados feed the two realizaCruce calls and the numCruzan
' count, and DiferenciaSuperficiesDentroTolerancia judges subparcel areas.
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Web
Imports ValidaCU1.BD
Imports CatObjects
Imports CatObjects.declaresSDE

Partial Public Class frmVALCU1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True once the report has been generated, including when the FIN has no fincas; any
    ''' exception is shown through ShowError and the function returns its default False. numCruzan
    ''' is incremented, not reset, so the caller's starting value is included in the total. rutaTemp
    ''' must end with a path separator because "CRUCE\" is appended to it directly.
    ''' </summary>
    Function realizarCruceFXCU1FINN(ByRef validacionFXCU1 As validarFXCU1, ByRef validacionFINN As validarFINN, ByRef rutaTemp As String, ByRef numCruzan As Integer) As Boolean
        Try
            Dim rowIncorrectas As DataRow()
            Dim rowFincas As DataRow
            Dim rowFXCU1 As DataRow()
            Dim rowsOrdenadoFXCU, rowsOrdenadoFINNs As DataRow()

            Dim seguirBuscando As Boolean
            Dim nombreBuscar As String
            Dim captionFinca, captionFINN As String
            Dim indice As Integer
            Dim estados() As estadistica

            ' The error collector is a form-level field, so each call discards the findings of the
            ' previous cross before any line is inserted.
            cruceFXCU1FINN = New gestorErrores
            creaListaErrores()
            Dim textoErrFXCU1 As DataTable
            Dim auxFincas As DataTable
            Dim cruzado As Boolean
            frmPaciencia.lblArriba.Text = "Cruce FIN / FXCC"
            frmPaciencia.lblAbajo.Text = "Realizando cruce..."
            ' DoEvents lets the progress form repaint its new labels before the long loop blocks
            ' the UI thread.
            Application.DoEvents()
            cruzado = True
            ' Each row of this table pairs a NOMBRE (the FXCU1 name) with a TEXTO of the form
            ' "KEY:value"; every lookup below filters it by key prefix.
            textoErrFXCU1 = validacionFXCU1.erroreshtml.getErrores

            auxFincas = validacionFINN.mvarFincas

            ' With no fincas the loop, both realizaCruce calls and the numCruzan count are
            ' skipped, but the report is still generated and the function returns True.
            If auxFincas.Rows.Count = 0 Then
                cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "No hay datos bien en FXCC o en las FIN", captionFinca)
                cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_INFORMACION, "Cruce: FALLO", "")
            Else
                indice = 1
                ' ReDim gives Count + 1 slots, indexed 0 to Count; indice starts at 1, so slot 0
                ' stays empty and each finca fills the slot matching its position in the loop.
                ReDim estados(auxFincas.Rows.Count)
                For Each rowFincas In auxFincas.Rows
                    ' cruzado is reset per finca and only the header and field checks clear it;
                    ' subparcel mismatches are logged but leave it as it is.
                    cruzado = True

                    captionFinca = rowFincas.Item("PCATASTRAL1") & rowFincas.Item("PCATASTRAL2")
                    ' Only an exact TEXTO match links the finca, e.g. PCATASTRAL1 "1234567" and
                    ' PCATASTRAL2 "AB1234C" look for "REFCATASTRAL:1234567AB1234C".
                    rowsOrdenadoFXCU = textoErrFXCU1.Select("TEXTO = 'REFCATASTRAL:" & captionFinca & "'")
                    If rowsOrdenadoFXCU.Length = 0 Then
                        'No se ha incluido el FXCU1
                        If rowFincas.Item("HAYFXCU1") = "S" Then
                            ' A BAJA with no FXCU1 counts as crossed even though HAYFXCU1 is "S".
                            If rowFincas.Item("TIPOMOV") = "B" Then
                                cruzado = True
                            Else
                                cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_FXCC_AUSENTE, "El FIN dice que debería haber FXCC, pero este no se haya en directorio especificado, siendo el movimiento un ALTA/MODI", captionFinca)
                                cruzado = False
                            End If
                        Else
                            ' Without an FXCU1 and with HAYFXCU1 other than "S", an ALTA or a
                            ' MODIFICACION fails the cross; any other movement type only gets an
                            ' information line.
                            If rowFincas.Item("TIPOMOV") = "A" Then
                                cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_FXCC_AUSENTE, "La parcela viene como un ALTA, pero no viene su FXCC", captionFinca)
                                cruzado = False
                            ElseIf rowFincas.Item("TIPOMOV") = "M" Then
                                cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_FXCC_AUSENTE, "La parcela viene como una MODIFICACION, pero no viene su FXCC", captionFinca)
                                cruzado = False
                            Else
                                cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_INFORMACION, "La finca no trae FXCC", captionFinca)
                            End If

                        End If
                    Else
                        ' Only the first matching row is used; its NOMBRE ties all later key
                        ' lookups and the DXF file name to this FXCU1.
                        nombreBuscar = rowsOrdenadoFXCU(0).Item("NOMBRE")
                        seguirBuscando = True
                        If rowFincas.Item("HAYFXCU1") = "N" Then
                            'La finca ha sido incluida en el lote y no era necesario
                            cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_FXCC_SOBRANTE,
                            "El FIN dice que NO debería haber FXCU1, pero este ha sido incluido en el lote", captionFinca)
                            ' An unexpected FXCU1 fails the finca and skips the field comparisons,
                            ' but the subparcel cross further down still runs because it sits
                            ' outside this branch.
                            cruzado = False
                        Else
                            If rowFincas.Item("TIPOMOV") = "B" Then
                                'No vale la pena hacer cruce de expediente porque la parcela es una baja y no debería traer FXCU1
                                cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_FXCC_SOBRANTE, "La finca es una BAJA y sin embargo trae FXCU1", captionFinca)
                                ' For a BAJA that brings an FXCU1 the error is logged and the
                                ' field comparisons are skipped, but cruzado is not cleared.
                                seguirBuscando = False
                            End If
                            If seguirBuscando Then
                                '               -------------------------------------
                                '               -----------CRUCE EXPEDIENTE----------
                                '               -------------------------------------
                                captionFINN = rowFincas.Item("EXPCATASTRAL").Trim
                                ' The like pattern ends in *, so any value after "EXPEDIENTE:"
                                ' matches.
                                rowsOrdenadoFXCU = textoErrFXCU1.Select("NOMBRE = '" & nombreBuscar & "' AND TEXTO like '" & "EXPEDIENTE:*" & "'")
                                If rowsOrdenadoFXCU.Length = 0 Then
                                    cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_EXPEDIENTE, "Se ha encontrado el FXCU1 de la finca, pero esta viene sin expediente", captionFinca)
                                    cruzado = False
                                Else
                                    Dim auxCaption As String = rowsOrdenadoFXCU(0).Item("TEXTO")
                                    ' "EXPEDIENTE:" is 11 characters, so Right keeps only the
                                    ' value, e.g. "EXPEDIENTE: 0001234" becomes "0001234" after
                                    ' Trim.
                                    Dim captionFXCU1Positivo = modCadenas.Right(auxCaption, Len(auxCaption) - 11).Trim
                                    Dim auxStr As String
                                    auxStr = rowFincas.Item("CODENTIORIGEN")
                                    If auxStr <> "" Then
                                        ' When CODENTIORIGEN is 900 or more, leading zeros are
                                        ' dropped before comparing, so "0001234" matches a FIN
                                        ' value of "1234". A non-numeric CODENTIORIGEN makes CDbl
                                        ' throw, which ends the whole cross through the Catch.
                                        If CDbl(auxStr) >= 900 Then
                                            captionFXCU1Positivo = captionFXCU1Positivo.TrimStart("0"c)
                                        End If
                                    End If

                                    ' The comparison is an exact string match, so a blank FIN
                                    ' expediente fails against any non-blank FXCU1 value.
                                    If captionFXCU1Positivo <> captionFINN Then
                                        cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_EXPEDIENTE, "Se ha encontrado el FXCU1 de la finca, pero los expedientes no coinciden, o el expediente está vacío. " &
                                        "Exp CC:" & captionFXCU1Positivo & ". Exp FIN:" & captionFINN, captionFinca)
                                        cruzado = False
                                    Else

                                    End If
                                End If

                                rowsOrdenadoFXCU = textoErrFXCU1.Select("NOMBRE = '" & nombreBuscar & "' AND TEXTO like '" & "SUPPARCELA:*" & "'")
                                Dim captionFXCU1_INT As Integer, captionFINN_INT As Integer
                                Dim difSup As Integer
                                If rowsOrdenadoFXCU.Length <> 0 Then
                                    ' "SUPPARCELA:" is 11 characters; the remaining text is
                                    ' converted implicitly to Integer and throws if it is not
                                    ' numeric.
                                    captionFXCU1_INT = modCadenas.Right(rowsOrdenadoFXCU(0).Item("TEXTO"), Len(rowsOrdenadoFXCU(0).Item("TEXTO")) - 11)
                                    captionFINN_INT = rowFincas.Item("SUPSOLAR")
                                    ' Any nonzero difference is reported, e.g. FXCU1 250 against
                                    ' SUPSOLAR 248 gives "diferentes en 2 m2" and fails the finca.
                                    difSup = Math.Abs(captionFINN_INT - captionFXCU1_INT)
                                    If difSup <> 0 Then
                                        cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_WARNING, "Las superficies de parcela del FIN y el FXCC son diferentes en " & difSup & " m2", captionFinca)
                                        cruzado = False
                                    End If
                                Else
                                    cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_WARNING, "El FXCC no tiene superficie de parcela.", captionFinca)
                                    cruzado = False
                                End If

                                rowsOrdenadoFXCU = textoErrFXCU1.Select("NOMBRE = '" & nombreBuscar & "' AND TEXTO like '" & "SUPTOTAL:*" & "'")
                                If rowsOrdenadoFXCU.Length <> 0 Then
                                    ' "SUPTOTAL:" is 9 characters; after removing it, only the
                                    ' first 7 characters are taken as the built area, so a value
                                    ' such as "0001234..." is read as 1234.
                                    captionFXCU1_INT = modCadenas.Left(modCadenas.Right(rowsOrdenadoFXCU(0).Item("TEXTO"), Len(rowsOrdenadoFXCU(0).Item("TEXTO")) - 9), 7)
                                    captionFINN_INT = CLng(rowFincas.Item("SUPCONSTRUTOTAL"))
                                    difSup = Math.Abs(captionFINN_INT - captionFXCU1_INT)
                                    If difSup <> 0 Then
                                        cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_WARNING, "Las superficies construidas del FIN y el FXCC son diferentes en " & difSup & " m2", captionFinca)
                                        cruzado = False
                                    End If
                                Else
                                    cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_WARNING, "El FXCC no tiene superficie construida total.", captionFinca)
                                    cruzado = False
                                End If

                                rowsOrdenadoFXCU = textoErrFXCU1.Select("NOMBRE = '" & nombreBuscar & "' AND TEXTO like '" & "CODVIA:*" & "'")
                                Dim codvia As String
                                If rowsOrdenadoFXCU.Length <> 0 Then
                                    codvia = Trim(modCadenas.Right(rowsOrdenadoFXCU(0).Item("TEXTO"), Len(rowsOrdenadoFXCU(0).Item("TEXTO")) - 7))
                                    ' Both codes are left-padded with zeros to 5 characters, so
                                    ' "123" and "00123" are treated as equal.
                                    If rowFincas.Item("CODVIA").ToString.PadLeft(5, "0"c) <> codvia.PadLeft(5, "0"c) Then
                                        cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_CODVIA, "La finca tiene un Código de Vía distinto que su FXCU1. Valor = " & codvia, captionFinca)
                                        cruzado = False
                                    End If
                                Else
                                    ' In this branch codvia has not been assigned, so nothing is
                                    ' appended after the message text.
                                    cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_CODVIA, "El FXCC no tiene código de vía." & codvia, captionFinca)
                                    cruzado = False
                                End If

                                rowsOrdenadoFXCU = textoErrFXCU1.Select("NOMBRE = '" & nombreBuscar & "' AND TEXTO like '" & "NUMPOLICIA:*" & "'")
                                Dim numPo As Integer
                                If rowsOrdenadoFXCU.Length <> 0 Then
                                    Dim ristra As String
                                    ' "NUMPOLICIA:" is 11 characters; the rest is the street
                                    ' number as text.
                                    ristra = modCadenas.Right(rowsOrdenadoFXCU(0).Item("TEXTO"), Len(rowsOrdenadoFXCU(0).Item("TEXTO")) - 11)
                                    ' The And operator evaluates both conditions; a value that
                                    ' fails either test is reported as non-numeric but does not
                                    ' clear cruzado.
                                    If EsNumero(ristra) And ristra <> "" Then
                                        numPo = CLng(ristra)
                                        ' An empty street number in the FIN is checked before CLng
                                        ' so that the conversion is never attempted on "".
                                        If rowFincas.Item("PRNUMEVIA") = "" Then
                                            cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_NUMPOLICIA, "La finca en alfanumérico viene su número de policía vacío y no se puede cruzar", captionFinca)
                                            cruzado = False
                                        ElseIf CLng(rowFincas.Item("PRNUMEVIA")) <> numPo Then
                                            cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_NUMPOLICIA, "La finca tiene un Número de policia distinto que su FXCU1. Valor = " & numPo, captionFinca)
                                            cruzado = False
                                        End If
                                    Else
                                        cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_NUMPOLICIA, "El FXCC tiene un número de pólicia que no es numérico. Valor = " & ristra, captionFinca)
                                    End If
                                Else
                                    cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_NUMPOLICIA, "El FXCC no tiene número de policía." & numPo, captionFinca)
                                    cruzado = False
                                End If
                            End If
                        End If

                        '               -------------------------------------
                        '               ------CRUCE DE SUBPARCELAS-----------
                        '               -------------------------------------

                        'Ordeno (ya si eso) en ValidaDatosSegFINN
                        rowsOrdenadoFINNs = validacionFINN.SubParcelas.Select("PCATASTRAL1='" & rowFincas.Item("PCATASTRAL1") & "' AND PCATASTRAL2='" & rowFincas.Item("PCATASTRAL2") & "'")

                        ' The status stays "F" unless the FIN06 query below finds a row. Only
                        ' status "F" lets subparcels present in the FXCC but missing from the FIN
                        ' be reported.
                        Dim estadoExpedientes As String = "F" 'A: BAJA, M: ALTA ó MODI, F:sinasignar
                        ' The query runs only when FIN validation is checked, the second tab is
                        ' selected and the FIN06 option is on.
                        If chkValidaFINN.Checked And Me.TabControl2.SelectedIndex = 1 And optFIN06.Checked Then
                            'el criterio es: si alguna parcela de la misma parcela catastral es baja, todas lo son.
                            Dim ssql As String = "select COD_ALTERACION From AUXCAT_EXPEDIENTE Where EJERCICIO_ENVIO=" & validacionFINN.ejercicioFIN06 & " AND NUMERO_ENVIO=" & validacionFINN.numeroFIN06 & " AND CONTROL_ENVIO=" & validacionFINN.controlFIN06
                            ' The SQL string is built beforehand, but it is executed only when the
                            ' year, number and control values are all numeric.
                            If IsNumeric(validacionFINN.ejercicioFIN06) And IsNumeric(validacionFINN.numeroFIN06) And IsNumeric(validacionFINN.controlFIN06) Then
                                Dim dt As DataTable = ejecutaQuery(ssql, G_Paquete.ODBCAlfaConnector, 0, False)

                                If dt.Rows.Count = 0 Then
                                    estadoExpedientes = "F"
                                Else
                                    ' Only the first returned row is read; a null COD_ALTERACION
                                    ' becomes "", which is not "F", so the FXCC-only subparcel
                                    ' messages are then suppressed.
                                    estadoExpedientes = UCase(nvl(dt.Rows(0).Item("COD_ALTERACION"), ""))
                                End If
                            End If
                        End If
                        '#Enviado desde aqui
                        Dim geometrias As New Parcelario
                        geometrias.setPcatastral(rowFincas.Item("PCATASTRAL1") & rowFincas.Item("PCATASTRAL2"))
                        Dim msgerr As String
                        ' The DXF is located by the FXCU1 NOMBRE plus ".DXF". Any message returned
                        ' in msgerr turns the subparcel cross into a single warning for this
                        ' finca.
                        geometrias.LeeFicheroDXF(nombreBuscar & ".DXF", msgerr, 0.05)
                        If msgerr <> "" Then
                            cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "No se ha podido leer el DXF para cruzar las subparcelas. Motivo:" & msgerr, captionFinca)
                        Else
                            Dim i As Integer, j As Integer
                            i = 0 'Index para el FIN
                            j = 0 'Index para el FXCC0.DXF
                            Dim listaFXCC As New Strings
                            ' Only subparcel polygons are kept, each stored as "code-area" so that
                            ' one sort orders the entries by subparcel code.
                            For Each p As Parcelario In geometrias.Hijos
                                If p.Tipo = TiposObjetos.POligonoSubparcela Then
                                    listaFXCC.Add(p.Subparcela & "-" & p.area)
                                End If
                            Next
                            ' The sort is textual, so codes order as strings. The two-index walk
                            ' below needs the FIN rows to be in the same ascending order as this
                            ' list.
                            listaFXCC.Sort(StringsOrderConstants.ORDER_ASC)
                            Dim CompParcela As Integer, strSP1 As String, strSP2 As String
                            ' Merge walk over the two ordered lists: the smaller code is reported
                            ' as missing on the other side and only its own index advances, while
                            ' equal codes advance both indexes.
                            While i < rowsOrdenadoFINNs.Length And j < listaFXCC.Count
                                'hago comparaciones
                                'Obtengo subparcelas y las comparo
                                strSP1 = Trim(rowsOrdenadoFINNs(i).Item("subparcela"))
                                strSP2 = listaFXCC(j)
                                ' Only the code before the first "-" is compared with the FIN
                                ' subparcel.
                                strSP2 = Trim(GetFirstWord(strSP2, "-", True))
                                ' The text comparison ignores case, and StrComp returns -1, 0 or
                                ' 1, which are the only values handled below.
                                CompParcela = StrComp(strSP1, strSP2, StringComparison.CurrentCultureIgnoreCase)

                                Select Case CompParcela
                                    ' The FIN code sorts first, so the FXCC has no such subparcel;
                                    ' only the FIN index moves.
                                    Case -1
                                        'Falta la parcela
                                        cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_SUBPARCELA, "Subparcela '" & rowsOrdenadoFINNs(i).Item("subparcela") & "' viene en el FIN pero no viene en el FXCC", captionFinca)
                                        i += 1
                                    Case 0
                                        'son iguales... Miro superficie
                                        Dim supFIN As Double, supFXCC As Double, porcentajeMaximo As Double, diferenciaMinima As Double
                                        Dim strsuperficie As String
                                        supFIN = rowsOrdenadoFINNs(i).Item("superficie")
                                        strsuperficie = listaFXCC(j)
                                        GetFirstWord(strsuperficie, "-", True)
                                        ' The word returned by GetFirstWord is discarded, and
                                        ' strsuperficie is then parsed with CDbl as the FXCC area.
                                        supFXCC = CDbl(strsuperficie)
                                        ' A non-numeric tolerance text makes CDbl throw, which
                                        ' aborts the whole cross through the Catch.
                                        porcentajeMaximo = CDbl(txtTolerancia.Text)
                                        diferenciaMinima = 10
                                        ' A difference outside tolerance is only logged; i and j
                                        ' still advance and cruzado is untouched.
                                        If DiferenciaSuperficiesDentroTolerancia(supFIN, supFXCC, porcentajeMaximo, diferenciaMinima) = False Then
                                            cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_SUBPARCELA, "Diferencia (" & Math.Abs(supFIN - supFXCC) & "m) de superficies de la Subparcela '" & rowsOrdenadoFINNs(i).Item("subparcela") &
                                            "' superior a tolerancia del " & txtTolerancia.Text & "%", captionFinca)

                                        End If
                                        i += 1
                                        j += 1
                                    Case 1
                                        'Esos expedientes del FXCC son de los expedientes Bajas
                                        'Pues bien, los expedientes de las parcelas catastrales que tienen parcelas sobrantes
                                        'si tienen alguna baja respecto del FIN, hemos decidido en reunión del 19 de Febr de
                                        'sacarlos.
                                        If estadoExpedientes = "F" Then
                                            ' strSP2 already holds just the code here, so r is
                                            ' that code.
                                            Dim r As String = GetFirstWord(strSP2, "-", True)
                                            cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_SUBPARCELA, "Subparcela '" & r & "' viene en el FXCC pero no viene en el FIN", captionFinca)
                                        End If
                                        ' The FXCC code sorts first, so only the FXCC index moves,
                                        ' whether or not it was reported.
                                        j = j + 1
                                End Select
                            End While
                            ' FIN subparcels left over once the FXCC list is exhausted are all
                            ' missing from the FXCC.
                            While i < rowsOrdenadoFINNs.Length
                                Dim r As String
                                r = rowsOrdenadoFINNs(i).Item("subparcela")
                                cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_SUBPARCELA, "Subparcela '" & r & "' viene en el FIN pero no viene en el FXCC", captionFinca)
                                i = i + 1
                            End While
                            ' FXCC subparcels left over are reported only under status "F",
                            ' matching the rule in the merge loop.
                            While j < listaFXCC.Count
                                If estadoExpedientes = "F" Then
                                    strSP2 = listaFXCC(j)
                                    Dim strfin As String = GetFirstWord(strSP2, "-", True)
                                    cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_ERROR_SUBPARCELA, "Subparcela '" & strfin & "' viene en el FXCC pero no viene en el FIN", captionFinca)
                                End If
                                ' j advances even when nothing is reported, so the loop always
                                ' ends.
                                j = j + 1
                            End While
                        End If
                    End If
                    '#Hasta aqui
                    If rowFincas.Item("MOTIVOMOD") = "ALTU" Or rowFincas.Item("MOTIVOMOD") = "ALOM" Then
                        ' This information line is added for every finca with either motive,
                        ' whatever the outcome of the cross.
                        cruceFXCU1FINN.insertaLinea(General.LEVEL_ERROR.LEVEL_INFORMACION, "El expediente es de tipo ALTU o ALOM", captionFinca)
                    End If
                    ' The slot for each finca is filled whether or not an FXCU1 was found, so
                    ' estados lines up with the FIN rows in loop order.
                    estados(indice).finca = captionFinca
                    estados(indice).cruza = cruzado
                    If cruzado = True Then
                        'Los estados del 1 al 4
                    Else
                        'Los estados del 5 al 8
                    End If
                    indice = indice + 1
                Next
                ' The FXCU1 table is re-sorted by TEXTO before its REFCATASTRAL rows are taken, so
                ' those rows reach realizaCruce in reference order.
                textoErrFXCU1 = Accesorios.OrdenaDataTable(textoErrFXCU1, "TEXTO")
                'Seleccionamos los nombres de los DXF que no hay marcado ... como el nombre de una finca del FIN
                rowIncorrectas = textoErrFXCU1.Select("TEXTO like 'REFCATASTRAL:*'")
                Dim resultadoCruce As Boolean
                ' First pass: the FXCU1 references are checked against the FIN fincas, labelled
                ' "CU1vFIN".
                resultadoCruce = realizaCruce(rowIncorrectas, auxFincas, validacionFINN, "CU1vFIN", estados, rutaTemp)
                ' The FIN rows are sorted by PCATASTRAL1 before the reverse pass, labelled
                ' "FINvCU1", checks them against the FXCU1 table.
                auxFincas = Accesorios.OrdenaDataTable(auxFincas, "PCATASTRAL1")
                rowFXCU1 = auxFincas.Select

                resultadoCruce = realizaCruce(rowFXCU1, textoErrFXCU1, validacionFINN, "FINvCU1", estados, rutaTemp)
                Dim z As Integer
                Dim num As Integer
                num = modCadenas.UBound(estados, 0)
                z = 1
                ' Counting starts at 1 because slot 0 of estados is never filled.
                While z <= num
                    If estados(z).cruza Then numCruzan += 1
                    z = z + 1
                End While
            End If

            cruceFXCU1FINN.getRutaInforme = rutaTemp & "CRUCE\"
            ' The report is written in the CRUCE subfolder, named after the FIN file shown in
            ' txtFicheroFINN.
            cruceFXCU1FINN.generarInforme(txtFicheroFINN.Text, "Cruce FXCU1/FIN", Nothing)
            realizarCruceFXCU1FINN = True
        Catch ex As Exception
            ShowError("realizarCruceFXCU1FINN", ex, False)
        Finally
            ' The progress form is disposed on success and on failure alike.
            frmPaciencia.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the areas differ by at most 1 or by at most PorcentajeMaximo percent of
    ''' the larger area. For example, 200 against 190 differs by 10, which is 5%, so it passes with
    ''' a tolerance of 5 and fails with 3. Any runtime error jumps to L0 and returns False.
    ''' </summary>
    Private Function DiferenciaSuperficiesDentroTolerancia(ByRef Sup1 As Double, ByRef Sup2 As Double, ByRef PorcentajeMaximo As Double, ByRef DiferenciaMinima As Double) As Boolean
        On Error GoTo L0
        Dim Diferencia As Double, Porc As Double
        Diferencia = Math.Abs(Sup1 - Sup2)
        ' Differences of 1 or less always pass, so small areas are not judged by percentage.
        If Diferencia > (1) Then
            ' Dividing by the larger area gives the smaller percentage, e.g. 10 over 200 rather
            ' than 10 over 190.
            If Sup1 > Sup2 Then
                Porc = 100 * Diferencia / Sup1
            Else
                Porc = 100 * Diferencia / Sup2
            End If
            If Porc > PorcentajeMaximo Then
                Return False
            End If
        End If
        Return True
' Reached only through On Error, since both normal paths return before this label.
L0:
        Return False
    End Function


End Class
