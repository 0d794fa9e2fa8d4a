' Cross-checks the premises (locales) of cadastral properties between two sources, CU1/FXCC
' records whose premises are read from .ASC files and FIN construction rows, in the direction
' given by Tipo. realizaCruce walks each seed property and finds its counterpart rows. It loads
' both premises lists, through leeLocalesFIN for FIN and through libFXCU1.LeeLocalesAsc followed
' by tratarRSLocalesFXCC for CU1. For each floor from getPlantas it uses escaleraIgual and
' puertaIgual to choose how cruzaLocal compares them. Findings go to cruceFXCU1FINN as leveled
' lines, mismatches build a DataTable written by generaExcel plus a tab-separated text file, and
' failed properties are flagged in Estad.
Imports CatObjects
Imports ValidaCU1.Accesorios
Imports ValidaCU1.General
Imports System.Text
Imports ValidaCU1.modCadenas

Partial Public Class frmVALCU1
    Inherits Form



#Region "Funciones de Cruce"

    ''' <summary>
    ''' funcion que realiza el cruce de locales entre los RS de origen y los RS de destino
    ''' </summary>
    ''' <param name="rsSemilla">los RS de origen, digase cu1 o FIN</param>
    ''' <param name="rsDestino">los RS de destino, digase FIN o cu1</param>
    ''' <param name="Tipo">el tipo de cruce del que se trata, 'CU1vFIN' o el cruce inverso</param>
    ''' <param name="Estad">el array de estadisticas que hay que cargar</param>
    Private Function realizaCruce(ByRef rsSemilla() As DataRow, ByRef rsDestino As DataTable, ByRef validacionFINN As validarFINN, _
                                          ByRef Tipo As String, ByRef Estad() As estadistica, ByRef rutaTemp As String) As Boolean
        Dim esBaja As Boolean
        Dim cadenaPcat As String
        Dim Cat1 As String
        Dim Cat2 As String
        Dim rsAsociado() As DataRow
        Dim FicheroError As String
        Dim cruzaRaiz As Boolean
        Dim ifich As Integer


        Dim objFSO1 As System.IO.StreamWriter
        ' The premises of this pass, one line each, for the report's CruceLocalesCU1vsFIN.txt or
        ' CruceLocalesFINvsCU1.txt link.
        Dim swTXT As System.IO.StreamWriter

        Dim rutaInform As String
        Dim rutaInformRefundido As String
        Dim rsLocales As DataTable
        Dim rsLocalesFIN As DataTable
        Dim rsNoCruzados As DataTable
        Dim RsRefundido As DataTable
        ' Any exception inside this block closes both writers and returns False without logging
        ' anything, so callers only see the Boolean.
        Try
            ' rsNoCruzados is passed to every cruzaLocal call and RsRefundido to every
            ' cruceRefundido call; both share the same ten text columns and are written by
            ' generaExcel after the loop.
            rsNoCruzados = New DataTable
            RsRefundido = New DataTable

            rsNoCruzados.Columns.Add("PCAT1")
            rsNoCruzados.Columns.Add("PCAT2")
            rsNoCruzados.Columns.Add("ESC")
            rsNoCruzados.Columns.Add("PLANTA")
            rsNoCruzados.Columns.Add("PUERTA")
            rsNoCruzados.Columns.Add("DESTINO")
            rsNoCruzados.Columns.Add("SUPERFICIE")
            rsNoCruzados.Columns.Add("CRUCE")
            rsNoCruzados.Columns.Add("TIPO")
            rsNoCruzados.Columns.Add("FECHA")

            RsRefundido.Columns.Add("PCAT1")
            RsRefundido.Columns.Add("PCAT2")
            RsRefundido.Columns.Add("ESC")
            RsRefundido.Columns.Add("PLANTA")
            RsRefundido.Columns.Add("PUERTA")
            RsRefundido.Columns.Add("DESTINO")
            RsRefundido.Columns.Add("SUPERFICIE")
            RsRefundido.Columns.Add("CRUCE")
            RsRefundido.Columns.Add("TIPO")
            RsRefundido.Columns.Add("FECHA")

            ' Only the CU1vFIN pass sets rutaInformRefundido and opens objFSO1; in the inverse
            ' pass both stay Nothing, which the closing code and the second generaExcel call check
            ' for.
            If Tipo = "CU1vFIN" Then
                rutaInform = rutaTemp + "CruceLocalesCU1vsFIN.xml"
                rutaInformRefundido = rutaTemp + "CruceLocalesRefundido.xml"

                ' Overwrites any previous file and writes Windows-1252 text, like swTXT; the
                ' header fixes eight tab-separated column titles.
                objFSO1 = New System.IO.StreamWriter(rutaTemp + "CruceLocalesRefundido.txt", False, System.Text.Encoding.GetEncoding(1252))

                objFSO1.WriteLine("RefCat" + vbTab + "Esc" + vbTab + "Planta" + vbTab + "Puerta" + vbTab + "Destino" + vbTab + "Superficie" + vbTab + "Cruce" + vbTab + "Tipo")
            Else
                rutaInform = rutaTemp + "CruceLocalesFINvsCU1.xml"
            End If
            ' ChangeExtension swaps .xml for .txt, so the text report shares the workbook's base
            ' name, which is the link target written in the warning lines further down.
            swTXT = New System.IO.StreamWriter(IO.Path.ChangeExtension(rutaInform, ".txt"), False, System.Text.Encoding.GetEncoding(1252))

            For ifich = 0 To rsSemilla.Length - 1
                ' Reset for each property, so a failure marks only its own entry in Estad and a
                ' read error skips only its own comparison.
                cruzaRaiz = True
                esBaja = False
                FicheroError = ""
                If Tipo = "CU1vFIN" Then
                    ' CU1 seeds carry the reference at the end of TEXTO, the same column the
                    ' inverse pass matches against REFCATASTRAL: plus the reference; the last 14
                    ' characters are taken.
                    cadenaPcat = modCadenas.Right(rsSemilla(ifich).Item("TEXTO"), 14)

                Else
                    ' FIN seeds hold the reference split over two columns; joining them gives the
                    ' same 14-character form.
                    cadenaPcat = rsSemilla(ifich).Item("pCatastral1") & rsSemilla(ifich).Item("pCatastral2")

                    ' A seed or matched row with TipoMov B sets esBaja, and the whole
                    ' comparison is skipped for that property.
                    If rsSemilla(ifich).Item("TipoMov") = "B" Then
                        esBaja = True
                    End If
                End If
                ' Splits the reference into the halves used as PCATASTRAL1/PCATASTRAL2 filters and
                ' as the Estad key, e.g. 1234567AB1234C gives 1234567 and AB1234C.
                Cat1 = modCadenas.Left(cadenaPcat, 7)
                Cat2 = modCadenas.Right(cadenaPcat, 7)

                rsLocalesFIN = Nothing
                rsLocalesFIN = Nothing

                If Tipo = "CU1vFIN" Then
                    'es el caso de que sea un cu1 que no cruza con el FIN
                    rsAsociado = rsDestino.Select("PCATASTRAL1 = '" & Cat1 & "' AND PCATASTRAL2 = '" & Cat2 & "'")
                    If rsAsociado.Length <> 0 Then
                        If rsAsociado(0).Item("TipoMov") = "B" Then
                            esBaja = True
                        End If
                    End If
                Else
                    'hay que ver cual en cada parte tiene el expediente
                    rsAsociado = rsDestino.Select("TEXTO = 'REFCATASTRAL:" & cadenaPcat & "'")

                End If


                ' Withdrawn properties get no comparison, but in the CU1vFIN pass they still
                ' receive the refundido link line and the cruceRefundido call below.
                If Not esBaja Then
                    If rsAsociado.Length = 0 Then
                        'está en el CU1 y NO está en el FIN
                        If Tipo = "CU1vFIN" Then
                            ' Only the CU1vFIN direction reports a missing counterpart; a FIN
                            ' property with no CU1 row produces no line.
                            cruceFXCU1FINN.insertaLinea(LEVEL_ERROR.LEVEL_ERROR_FXCU1, "Se ha encontrado un CU1 que no tiene correspondencia en FIN. Ref. Cat de dicho CU1: " & cadenaPcat, cadenaPcat)
                        End If
                    Else 'Está en el FIN

                        'primero leemos los locales del CU1 o del FIN
                        If Tipo = "CU1vFIN" Then
                            ' The ASC file name is the Nombre column plus ".ASC", as the FXCC validation opens it.
                            rsLocales = libFXCU1.LeeLocalesAsc(rsSemilla(ifich).Item("Nombre") & ".ASC", FicheroError, True, False, Nothing)
                            ' Pads numeric doors in place so they compare with the FIN doors
                            ' padded by leeLocalesFIN; the Boolean result is not checked, and a
                            ' Nothing table is handled by the Nothing check in the loop.
                            tratarRSLocalesFXCC(rsLocales)
                        Else
                            ' The seed's own FIN premises for this reference, with B movements
                            ' already excluded.
                            rsLocalesFIN = leeLocalesFIN(validacionFINN.Construcciones, Cat1, Cat2, rsSemilla(ifich).Item("EXPCATASTRAL"))
                        End If
                        
                        
                        ' A non-empty FicheroError after the seed read skips every counterpart of
                        ' this property and leaves cruzaRaiz True, so no mismatch warning follows
                        ' for it.
                        If FicheroError <> "" Then
                            cruceFXCU1FINN.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "No ha sido posible leer los locales del FXCU1 asociado, por tanto NO se realiza el cruce de escalera, planta, puerta, superficie, destino", cadenaPcat)
                        Else
                            'se leen los locales de cada registro asociado
                            For i As Integer = 0 To rsAsociado.Length - 1
                                'leemos los locales del FIN o del CU1 asociado
                                If Tipo = "CU1vFIN" Then
                                    ' Each matched FIN row triggers a new read filtered by the
                                    ' same Cat1/Cat2, and its premises are compared with the
                                    ' seed's ASC premises.
                                    rsLocalesFIN = leeLocalesFIN(validacionFINN.Construcciones, Cat1, Cat2, rsAsociado(i).Item("EXPCATASTRAL"))
                                Else
                                    ' In the inverse pass each matched CU1 row's ASC file is read
                                    ' and its doors padded before comparison.
                                    rsLocales = libFXCU1.LeeLocalesAsc(rsAsociado(i).Item("Nombre") & ".ASC", FicheroError, True, True, Nothing)
                                    tratarRSLocalesFXCC(rsLocales)
                                End If
                                ' Premises that could not be read (Nothing) leave this record uncrossed.
                                If rsLocales Is Nothing Or rsLocalesFIN Is Nothing Then Continue For
                                If rsLocales.Rows.Count = 0 And rsLocalesFIN.Rows.Count = 0 Then
                                    'como no hay ningun local no se toca el resultado del cruce
                                End If

                                'se guardan los errores, dependiendo de si no hay locales en el FIN o en el CU1
                                If rsLocales.Rows.Count = 0 And rsLocalesFIN.Rows.Count <> 0 Then
                                    If Tipo = "CU1vFIN" Then
                                        cruceFXCU1FINN.insertaLinea(LEVEL_ERROR.LEVEL_WARNING, "No hay locales en el CU1 y sin embargo en el FIN hay " & rsLocalesFIN.Rows.Count & " locales", cadenaPcat)
                                    End If
                                End If
                                If rsLocales.Rows.Count <> 0 And rsLocalesFIN.Rows.Count = 0 Then
                                    If Tipo <> "CU1vFIN" Then
                                        cruceFXCU1FINN.insertaLinea(LEVEL_ERROR.LEVEL_WARNING, "No hay locales en el FIN y sin embargo en el CU1 hay " & rsLocales.Rows.Count & " locales", cadenaPcat)
                                    End If
                                End If

                                If rsLocales.Rows.Count <> 0 And rsLocalesFIN.Rows.Count <> 0 Then
                                    ' Floors come from the seed's premises only, so a floor
                                    ' present only on the other side is never compared.
                                    Dim plantas As Strings
                                    If Tipo = "CU1vFIN" Then
                                        plantas = getPlantas(rsLocales)
                                    Else
                                        plantas = getPlantas(rsLocalesFIN)
                                    End If


                                    For Each item As String In plantas
                                        ' And does not short-circuit, so escaleraIgual runs on
                                        ' both tables; each call replaces the caller's variable
                                        ' with the table sorted by DESTINO, which puertaIgual and
                                        ' cruzaLocal then receive.
                                        If escaleraIgual(rsLocales, item) And escaleraIgual(rsLocalesFIN, item) Then
                                            If puertaIgual(rsLocales, item) And puertaIgual(rsLocalesFIN, item) Then

                                                If Tipo = "CU1vFIN" Then
                                                    ' The seed table always goes first. Flags are
                                                    ' (False, False) when both tables have a uniform
                                                    ' staircase and door on this floor, (False, True)
                                                    ' when staircases pass but either table has mixed
                                                    ' doors, (True, True) when either staircase check
                                                    ' fails. And keeps cruzaRaiz False after a failure
                                                    ' while still calling cruzaLocal for later floors.
                                                    cruzaRaiz = cruzaRaiz And cruzaLocal(rsLocales, rsLocalesFIN, False, False, item, cadenaPcat, rsNoCruzados, Cat1, Cat2, "", swTXT)
                                                Else

                                                    cruzaRaiz = cruzaRaiz And cruzaLocal(rsLocalesFIN, rsLocales, False, False, item, cadenaPcat, rsNoCruzados, Cat1, Cat2, "", swTXT)
                                                End If

                                            Else
                                                If Tipo = "CU1vFIN" Then
                                                    cruzaRaiz = cruzaRaiz And cruzaLocal(rsLocales, rsLocalesFIN, False, True, item, cadenaPcat, rsNoCruzados, Cat1, Cat2, "", swTXT)
                                                Else

                                                    cruzaRaiz = cruzaRaiz And cruzaLocal(rsLocalesFIN, rsLocales, False, True, item, cadenaPcat, rsNoCruzados, Cat1, Cat2, "", swTXT)
                                                End If

                                            End If
                                        Else
                                            If Tipo = "CU1vFIN" Then

                                                cruzaRaiz = cruzaRaiz And cruzaLocal(rsLocales, rsLocalesFIN, True, True, item, cadenaPcat, rsNoCruzados, Cat1, Cat2, "", swTXT)

                                            Else
                                                cruzaRaiz = cruzaRaiz And cruzaLocal(rsLocalesFIN, rsLocales, True, True, item, cadenaPcat, rsNoCruzados, Cat1, Cat2, "", swTXT)

                                            End If
                                        End If

                                    Next

                                    ' The common-area check runs only in CU1vFIN, once per matched
                                    ' FIN row, after its floor loop.
                                    If Tipo = "CU1vFIN" Then
                                        'introduzco la validacion de las superficies de los locales comunes...
                                        Dim supFINCOM As Double
                                        Dim supCU1COM As Double
                                        supFINCOM = 0
                                        supCU1COM = 0
                                        ' esComun picks its rule by the table's sixth column, so
                                        ' FIN rows, whose sixth column is MODREPARTO, count as
                                        ' common when modreparto is non-blank.
                                        For Each rs As DataRow In rsLocalesFIN.Rows
                                            If esComun(rs) Then
                                                supFINCOM = supFINCOM + rs("Superficie")
                                            End If
                                        Next
                                        For Each rs As DataRow In rsLocales.Rows
                                            If esComun(rs) Then
                                                supCU1COM = supCU1COM + rs("Superficie")
                                            End If
                                        Next

                                        ' Warns when FIN common area falls outside half to one and
                                        ' a half times the CU1 figure: CU1 100 accepts 50 through
                                        ' 150, so FIN 160 or 40 warns; CU1 0 with any positive FIN
                                        ' warns, both 0 does not.
                                        If supFINCOM > (supCU1COM * 1.5) Or supFINCOM < (supCU1COM * 0.5) Then
                                            cruceFXCU1FINN.insertaLinea(LEVEL_ERROR.LEVEL_WARNING_FIN, "La diferencia entre la suma de superficies de los locales comunes es superior al 50%. Sup FIN: " & supFINCOM & ". Sup FXCC: " & supCU1COM, cadenaPcat)

                                        End If
                                    End If


                                End If
                            Next i
                        End If
                    End If
                End If

                ' Added for every CU1vFIN seed, whether or not it was compared.
                If Tipo = "CU1vFIN" Then
                    'tenemos que meter tambien el aviso del informe refundido
                    cruceFXCU1FINN.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "<a href=""../../CruceLocalesRefundido.txt"">" & "Informe refundido de locales" & "</a>", cadenaPcat)
                End If

                ' cruzaRaiz only becomes False through cruzaLocal, so skipped, withdrawn or unread
                ' properties never reach this warning.
                If Not cruzaRaiz Then
                    If Tipo = "CU1vFIN" Then
                        cruceFXCU1FINN.insertaLinea(LEVEL_ERROR.LEVEL_WARNING_FXCU1, "<a href=""../../CruceLocalesCU1vsFIN.txt"">" & "Hay locales del CU1 que no cruzan con los FIN" & "</a>", cadenaPcat)
                    Else
                        cruceFXCU1FINN.insertaLinea(LEVEL_ERROR.LEVEL_WARNING_FXCU1, "<a href=""../../CruceLocalesFINvsCU1.txt"">" & "Hay locales del FIN que no cruzan con los CU1", cadenaPcat)
                    End If
                    For i As Integer = 1 To UBound(Estad, 0)
                        ' Matching ignores case and compares finca with the joined 14-character
                        ' reference.
                        If UCase(Estad(i).finca) = UCase(Cat1 & Cat2) Then
                            Estad(i).cruza = False
                        End If
                    Next
                Else

                End If


                'cruce refundido
                If Tipo = "CU1vFIN" Then
                    ' Runs for every CU1vFIN seed with the premises tables held at this point; its
                    ' Boolean result is not used.
                    If Not cruceRefundido(rsLocales, rsLocalesFIN, RsRefundido, Cat1, Cat2, objFSO1) Then
                    End If
                End If


            Next ifich


            ' Workbooks are written only after all seeds, so an exception inside the loop leaves
            ' neither written.
            generaExcel(rutaInform, rsNoCruzados, False, False)
            ' rutaInformRefundido stays Nothing in the inverse pass, and VB compares a Nothing
            ' string equal to "", so only CU1vFIN writes the merged workbook.
            If rutaInformRefundido <> "" Then generaExcel(rutaInformRefundido, RsRefundido, False, False)


            If Not objFSO1 Is Nothing Then
                objFSO1.Close()
                objFSO1.Dispose()
            End If
            swTXT.Close()
            realizaCruce = True

        Catch ex As Exception
            realizaCruce = False
            If swTXT IsNot Nothing Then swTXT.Close()
            If Not objFSO1 Is Nothing Then
                objFSO1.Close()
                objFSO1.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Registers each row of rsErroresTipoCruce with cruceFXCU1FINN, passing its Tipo, texto and
    ''' Nivel, one call per row in table order.
    ''' </summary>
    Private Sub creaListaErrores()
        For Each rs As DataRow In rsErroresTipoCruce.Rows
            cruceFXCU1FINN.setElemListaErrores(rs("Tipo"), rs("texto"), rs("Nivel"))
        Next
    End Sub

    ''' <summary>
    ''' funcion que trata los RS de locales de los FXCC, rellenando con 0 delante las puertas numericas
    ''' </summary>
    Private Function tratarRSLocalesFXCC(ByVal rsLocalesCU1 As DataTable) As Boolean
        Dim puertaNum As String
        Try
            If rsLocalesCU1.Rows.Count > 0 Then
                For Each rs As DataRow In rsLocalesCU1.Rows
                    ' Numeric doors get leading zeros up to two characters, so 5 becomes 05 while
                    ' 12, 123 and a door such as A are kept; leeLocalesFIN applies the same rule,
                    ' so both sides compare equal.
                    If IsNumeric(rs("puerta")) Then
                        rs("puerta") = rs("puerta").ToString.PadLeft(2, "0")
                    Else
                        rs("puerta") = rs("puerta")
                    End If
                Next
            End If
            tratarRSLocalesFXCC = True
        Catch ex As Exception
            ' A Nothing table or a failed assignment is reported through ShowError and returns
            ' False; rows already padded stay changed.
            ShowError("tratarRSLocalesFXCC", ex, False)
            tratarRSLocalesFXCC = False
        End Try
    End Function

    ''' <summary>
    ''' funcion que, dado un RS de construcciones, devuelve solo los que se correspondan con un pCAt1 y Pcat2 dado
    ''' </summary>
    Private Function leeLocalesFIN(ByRef Construcciones As DataTable, ByRef pCatastral1 As String, ByRef pCatastral2 As String, ByRef Expediente As String) As DataTable
        Dim rsLocalesFIN() As DataRow
        Dim i As Integer
        Dim j As Integer
        Dim rsLocales As DataTable
        Dim puertaNum As String


        Try
            ' Zero matching construction rows yield an empty table, not Nothing, so realizaCruce
            ' treats that side as having no premises.
            rsLocalesFIN = Construcciones.Select("PCATASTRAL1 = '" & pCatastral1 & "' AND PCATASTRAL2 = '" & pCatastral2 & "'")
            rsLocales = New DataTable
            ' MaxLength makes an over-long value throw on assignment, which the Catch turns into a
            ' Nothing result that realizaCruce skips with Continue For.
            rsLocales.Columns.Add("Escalera", Type.GetType("System.String")).MaxLength = 2
            rsLocales.Columns.Add("Planta", Type.GetType("System.String")).MaxLength = 4
            rsLocales.Columns.Add("Puerta", Type.GetType("System.String")).MaxLength = 3
            rsLocales.Columns.Add("Destino", Type.GetType("System.String")).MaxLength = 15
            rsLocales.Columns.Add("SUPERFICIE", Type.GetType("System.Double"))
            ' Putting MODREPARTO at index 5 is what makes esComun apply its modreparto rule to
            ' this table.
            rsLocales.Columns.Add("MODREPARTO", Type.GetType("System.String")).MaxLength = 3
            rsLocales.Columns.Add("FECHA", Type.GetType("System.String")).MaxLength = 20

            For i = 0 To rsLocalesFIN.Length - 1


                ' Rows with a B movement, in either letter case, are left out.
                If UCase(rsLocalesFIN(i).Item("TipoMov")) <> "B" Then
                    rsLocales.Rows.Add()
                    j = rsLocales.Rows.Count - 1
                    ' DataTable column lookup by name ignores case here, so escalera and puerta
                    ' address the Escalera and Puerta columns declared above.
                    rsLocales.Rows(j).Item("escalera") = rsLocalesFIN(i).Item("escalera")
                    rsLocales.Rows(j).Item("Planta") = Trim(rsLocalesFIN(i).Item("Planta"))
                    If IsNumeric(rsLocalesFIN(i).Item("puerta")) Then
                        rsLocales.Rows(j).Item("puerta") = rsLocalesFIN(i).Item("puerta").ToString.PadLeft(2, "0")
                    Else
                        rsLocales.Rows(j).Item("puerta") = rsLocalesFIN(i).Item("puerta")
                    End If
                    rsLocales.Rows(j).Item("Destino") = rsLocalesFIN(i).Item("Destino")
                    ' Suptotal becomes SUPERFICIE, the value summed in the common-area check.
                    rsLocales.Rows(j).Item("Superficie") = rsLocalesFIN(i).Item("Suptotal")
                    rsLocales.Rows(j).Item("modreparto") = rsLocalesFIN(i).Item("MODALIDADREPARTO")
                    rsLocales.Rows(j).Item("Fecha") = rsLocalesFIN(i).Item("FECHA")


                End If

            Next
            leeLocalesFIN = rsLocales


        Catch ex As Exception
            ShowError("leeLocalesFIN", ex, False)
            leeLocalesFIN = Nothing
        End Try
    End Function


    Private Function getPlantas(ByVal rsLocales As DataTable) As Strings
        Dim Planta As String

        Try
            getPlantas = New Strings
            For Each rsLocal As DataRow In rsLocales.Rows
                ' Only adjacent repeats collapse, so the list follows row order: floors 01, 01,
                ' 02, 01 give 01, 02, 01, and a floor that reappears later is checked again.
                If rsLocal("Planta") <> Planta Then

                    Planta = rsLocal("Planta")
                    getPlantas.Add(Planta)
                End If
            Next

        Catch ex As Exception
            ' A Nothing result makes the For Each in realizaCruce throw, which its Catch turns
            ' into False.
            getPlantas = Nothing
        End Try
    End Function

    Private Function escaleraIgual(ByRef rsLocales As DataTable, ByVal Planta As String) As Boolean
        Dim escalera As String
        Dim DestinoAnyadido As String
        Try
            escaleraIgual = True
            'Ordenamos el datatable (en la misma tabla) de manera que los que no son comunes o auxiliares vayan primero
            rsLocales = OrdenaDataTable(rsLocales, "DESTINO")
            ' An empty selection for the floor leaves the result True.
            Dim rsLocalesPlanta() As DataRow = rsLocales.Select("PLANTA = '" & Planta & "'")
            If rsLocalesPlanta.Length <> 0 Then
                ' The first row after sorting fixes the reference Destino, which never changes,
                ' and the starting staircase.
                DestinoAnyadido = rsLocalesPlanta(0).Item("Destino")
                escalera = rsLocalesPlanta(0).Item("escalera")

                ' The bound is evaluated once, while escaleraIgual is True (-1 as an integer), so
                ' (Length - 1) And -1 stays Length - 1 and every row on the floor is visited.
                For i As Integer = 0 To rsLocalesPlanta.Length - 1 And escaleraIgual
                    ' A row with another Destino moves the reference staircase to its own; a row
                    ' with the first Destino fails when its staircase differs from the reference,
                    ' unless it is common or the reference is blank. Example: V/1, V/1 stays True;
                    ' V/1, V/2 (not common) gives False.
                    If rsLocalesPlanta(i).Item("Destino") <> DestinoAnyadido Then
                        escalera = rsLocalesPlanta(i).Item("escalera")
                    Else
                        If rsLocalesPlanta(i).Item("escalera") <> escalera And Not esComun(rsLocalesPlanta(i)) And escalera <> "" Then
                            escaleraIgual = False
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            escaleraIgual = False
        End Try
    End Function

    Private Function esComun(ByRef rs As DataRow) As Boolean
        Try

            ' The sixth column's name selects the rule: tables whose column 5 is OrdenPlanta use
            ' the fixed staircase/floor pairs C-OM, A-CC and E-SC, and all others use a non-blank
            ' modreparto.
            If rs.Table.Columns(5).ColumnName = "OrdenPlanta" Then
                'es el caso del rsActLocales NO EXCEL
                If (Trim(rs.Item("escalera")) = "C" And Trim(rs.Item("Planta")) = "OM") Or _
                            (Trim(rs.Item("escalera")) = "A" And Trim(rs.Item("Planta")) = "CC") Or _
                            (Trim(rs.Item("escalera")) = "E" And Trim(rs.Item("Planta")) = "SC") Then
                    esComun = True
                Else
                    esComun = False
                End If
            Else
                'Es el caso del rsDestino, que esta leido de RXXXX.xls
                If Trim(rs.Item("modreparto")) = "" Then
                    esComun = False
                Else
                    esComun = True
                End If

            End If
        Catch ex As Exception
            ' After ShowError the function returns its default, False, so the row counts as not
            ' common.
            ShowError("esComun", ex, True)

        End Try
    End Function

    Private Function puertaIgual(ByVal rsLocales As DataTable, ByVal Planta As String) As Boolean
        Dim puerta As String
        Try
            puertaIgual = True
            ' Unlike escaleraIgual, the table is taken ByVal and is not sorted.
            Dim rsLocalesPlanta() As DataRow = rsLocales.Select("PLANTA = '" & Planta & "'")
            If rsLocalesPlanta.Length <> 0 Then
                ' Every row on the floor must share the first row's door; the loop bound works as
                ' in escaleraIgual and covers all rows.
                puerta = rsLocalesPlanta(0).Item("puerta")
                For i As Integer = 0 To rsLocalesPlanta.Length - 1 And puertaIgual
                    If rsLocalesPlanta(i).Item("PUERTA") <> puerta Then
                        puertaIgual = False
                    End If
                Next
            End If
        Catch ex As Exception
            puertaIgual = False
        End Try
    End Function

#End Region


End Class
