' Reads the bodies of reparto, locales and trailer records from a fixed-width StreamReader. Each
' field is consumed in order through LeeDato and checked, and the reparto and locales data is
' stored in a new row of the shared mvarReparto or mvarLocales table. Some errors go straight to
' erroreshtml. The others are queued as "message:NNN" strings in a Collection and written out only
' once the record is matched to a row in mvarFincas, under that finca's identifier. Reparto
' lookups also read mvarCargos, so fincas and cargos must already be loaded or every match fails.
' esUnaFecha and EsNumero are the shared field checks.
Option Strict Off
Option Explicit On

Imports CatObjects
Imports System.IO
Imports Proj4Net

Partial Public Class validarFINN

    ''' <summary>
    ''' Consumes one fixed-width reparto body of 718 characters (7+7+4+4+34+45×10+26+1+4+13+3+8+157)
    ''' and returns True only when it is matched to a finca and its queued errors are written; an
    ''' unmatched record or a runtime error returns False.
    ''' </summary>
    Private Function getDatosRepartos(ByRef sr As StreamReader) As Boolean
        On Error GoTo Error_Renamed

        Dim c As Collection
        Dim a As String
        Dim lcCoeficiente As Double
        Dim lcError As Object

        Dim i As Integer, j As Integer

        c = New Collection

        ' The row is added before any field is read and is never removed, so it stays in
        ' mvarReparto even when the finca match fails or a runtime error cuts the read short.
        mvarReparto.Rows.Add()
        i = mvarReparto.Rows.Count - 1

        '1. PCatastral1(7), PCatastral2(7)
        LeeDato(sr, a, 7)
        ' Blank parcel references are reported at once rather than queued, because a record with
        ' blank keys cannot match a finca and its queued errors would be dropped.
        If Trim(a) = "" Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVISIMO, "Un reg. de repartos viene con la PCtastral 1 vacia", "Errores MUY GRAVES")
        mvarReparto.Rows(i).Item("PCATASTRAL1") = a

        LeeDato(sr, a, 7)
        If Trim(a) = "" Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVISIMO, "Un reg. de repartos viene con la PCtastral 2 vacia", "Errores MUY GRAVES")
        mvarReparto.Rows(i).Item("PCATASTRAL2") = a

        LeeDato(sr, a, 4)
        ' NUMORDEN is stored even when it is not numeric.
        If EsNumero(a) = False Then c.Add("El campo: 'Número de orden del registro o segmento de repartos. Valor igual a 1 salvo el caso en que sean precisos más de un registro (si hay más de 45 repartos para un mismo elemento común y tipo de movimiento)' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")
        mvarReparto.Rows(i).Item("NUMORDEN") = a

        LeeDato(sr, a, 4)
        If EsNumero(a) = False Then c.Add("El campo: 'Número de orden del elemento de construcción cuyo valor se reparte (elemento común)' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")
        mvarReparto.Rows(i).Item("NUMORDENCONSTRU") = a

        ' Buscamos en mvarCargos un registro con ese valor de "NUMCARGO"
        LeeDato(sr, a, 34)
        ' The 45 slots that follow take ten characters each, a four-digit cargo number and a
        ' six-digit percentage, 450 characters in all.
        lcCoeficiente = 0
        For j = 1 To 45
            LeeDato(sr, a, 4)
            If EsNumero(a) = False Then
                c.Add("El campo: 'Número del cargo o Unidad Fiscal de la finca al que se reparte el elemento común' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")
            ElseIf Val(a) <> 0 Then
                ' Que exista el cargo
                If mvarCargos.Rows.Count = 0 Then
                    ' This message has no ":" before the code, so when the queue is flushed the
                    ' last four characters removed are the final period and "076".
                    c.Add("Un reg de reparto entre cargos hace referencia a un cargo inexistente para esta finca." & ListaDeErrores.ER_076.ToString().PadLeft(3, "0"), "", "")
                Else

                    ' The filter compares the raw four-character text, so a cargo is found only if
                    ' mvarCargos holds NUMORDEN in the same padded form, for example "0003" and
                    ' not "3".
                    Dim resultados() As DataRow
                    ' The lookup keys are this record's two parcel references and the cargo number just read,
                    ' which mvarCargos keeps as NUMORDEN. A blank or zero slot is unused and not looked up.
                    resultados = mvarCargos.Select("PCATASTRAL1 = '" & mvarReparto.Rows(i).Item("PCATASTRAL1") &
                                                   "' AND " &
                                                   "PCATASTRAL2 = '" & mvarReparto.Rows(i).Item("PCATASTRAL2") &
                                                   "' AND " &
                                                   "NUMORDEN = '" & a & "'")
                    If resultados.Length = 0 Then
                        c.Add("Un reg de reparto entre cargos hace referencia a un cargo inexistente para esta finca." & ListaDeErrores.ER_076.ToString().PadLeft(3, "0"), "", "")
                    End If


                End If

            End If

            LeeDato(sr, a, 6)
            If EsNumero(a) = False Then c.Add("El campo: 'Porcentaje de reparto en caso de ser necesario(tres enteros y tres decimales)' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")
            ' The six digits are split three and three and joined with a comma, so "050250"
            ' becomes "050,250", which CDbl reads as 50.25 under a comma-decimal culture. Blank
            ' slots fail EsNumero with permitirVacio False and add nothing.
            If EsNumero(a, False) Then lcCoeficiente = lcCoeficiente + CDbl(Left(a, 3) & "," & Right(a, 3))
        Next
        ' Only sums above 100.2 are queued. For example, slots of 60.000 and 45.000 give 105 and
        ' are reported, while a total of 99 or 100.1 passes.
        If lcCoeficiente > 100.2 And lcCoeficiente <> 0 Then c.Add("La suma de coeficientes de un reg. de repartos entre cargos no es 100. Valor: " & lcCoeficiente & ":" & ListaDeErrores.ER_053.ToString().PadLeft(3, "0"), "", "")

        ' Twenty-six characters are skipped unread to keep the reader aligned with the next field.
        LeeDato(sr, a, 26)

        '******** TipoMov(1) 
        LeeDato(sr, a, 1)
        ' The movement type must be exactly one of A, B or M. The value is stored even when it
        ' fails.
        If a <> "A" And a <> "B" And a <> "M" Then c.Add("Reg. Cargos: El campo: 'Tipo de mmovimiento (A/B/M)' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_096.ToString().PadLeft(3, "0"), "", "")
        mvarReparto.Rows(i).Item("TIPOMOV") = a

        Dim fincas() As DataRow

        ' The file year is checked but not stored anywhere.
        LeeDato(sr, a, 4)
        If EsNumero(a) = False Then c.Add("El campo: 'Año del Expediente administrativo catastral (de la G.T. o la E.C.) origen de la variación. Deberá coincidir con el especificado en el registro de finca.' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")

        LeeDato(sr, a, 13)
        ' An empty expediente is logged immediately as LEVEL_GRAVE because the finca lookup below
        ' keys on it and would fail silently.
        If Trim(a) = "" Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVE, "El expediente de la finca " & mvarReparto.Rows(i).Item("PCATASTRAL1") & " " & mvarReparto.Rows(i).Item("PCATASTRAL2") & " viene vacio", "Errores MUY GRAVES")
        mvarReparto.Rows(i).Item("EXPCATASTRAL") = a

        LeeDato(sr, a, 3)
        If EsNumero(a) = False Then c.Add("El campo: 'Código de la entidad colaboradora origen del expediente, según codificación establecida por la GT. Figurará 999 si el movimiento corresponde a un expediente catastral generado por la Gerencia Territorial de la DGC.' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")
        mvarReparto.Rows(i).Item("CODENTIORIGEN") = a

        LeeDato(sr, a, 8)
        If esUnaFecha(a) = False Then c.Add("El campo: 'Fecha de la alteración catastral, utilizada en las alteraciones producidas con el expediente que se comunica en el registro de finca (formato AAAAMMDD)' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")
        mvarReparto.Rows(i).Item("FECHA") = a

        ' The trailing 157 characters are consumed unread so the next record starts at the right
        ' position.
        LeeDato(sr, a, 157)

        ' Only EXPCATASTRAL is trimmed for the lookup. The parcel references are compared as read,
        ' padding included.
        fincas = mvarFincas.Select("PCATASTRAL1 = '" & mvarReparto.Rows(i).Item("PCATASTRAL1") &
                             "' AND " &
                             "PCATASTRAL2 = '" & mvarReparto.Rows(i).Item("PCATASTRAL2") &
                             "' AND " &
                             "EXPCATASTRAL = '" & Trim(mvarReparto.Rows(i).Item("EXPCATASTRAL")) & "'")

        ' An early exit here discards every queued error in c and leaves the function returning
        ' False.
        If fincas.Length = 0 Then
            ' The "no association" notice is given only when all three keys are non-blank, since
            ' blank keys were already reported above.
            If Trim(mvarReparto.Rows(i).Item("EXPCATASTRAL")) <> "" And Trim(mvarReparto.Rows(i).Item("PCATASTRAL1")) <> "" And Trim(mvarReparto.Rows(i).Item("PCATASTRAL2")) <> "" Then
                erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_NOIMPORTANTE, "Hay un registro de Reparto que no está asociado a ninguna finca", "Registros sin asociacion")
            End If
            Exit Function
        End If

        ' Section identifier for the queued errors, built as trimmed expediente, "-", then both
        ' parcel references. For example, "EXP1", "1234567" and "AB1234C" give
        ' "EXP1-1234567AB1234C".
        Dim lcID As String = Trim(fincas(0).Item("EXPCATASTRAL")) & "-" & fincas(0).Item("PCATASTRAL1") & fincas(0).Item("PCATASTRAL2")

        For Each lcError In c
            ' Each queued entry ends in ":NNN". For "…Valor: x:053", dropping the last four
            ' characters leaves the message, and the last three give 53, which is cast to
            ' LEVEL_ERROR as the severity.
            Dim lcMensaje As String = Trim(Left(CStr(lcError), Len(CStr(lcError)) - 4))
            Dim nivel As Integer = CLng(Right(CStr(lcError), 3))
            erroreshtml.insertaLinea(CType(nivel, General.LEVEL_ERROR), lcMensaje, lcID)
        Next

        c = Nothing
        getDatosRepartos = True

        Exit Function
' Any runtime error, including one raised inside esUnaFecha, lands here and leaves the function
' returning False. If it happens before lcID is assigned, the line has no finca identifier.
Error_Renamed:
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_LEVE, "Error FATAL no definido en getDatosReparto: ", lcID)
        Exit Function

    End Function
    ''' <summary>
    ''' Same 718-character layout and checks as getDatosRepartos, but fills mvarLocales and does not
    ''' check the cargo numbers against mvarCargos.
    ''' </summary>
    Private Function getDatosLocales(ByRef sr As StreamReader) As Boolean
        On Error GoTo Error_Renamed

        Dim c As Collection
        Dim a As String
        Dim lcCoeficiente As Double
        Dim lcError As Object

        Dim i As Integer, j As Integer

        c = New Collection

        mvarLocales.Rows.Add()
        i = mvarLocales.Rows.Count - 1

        '1. PCatastral1(7), PCatastral2(7)
        LeeDato(sr, a, 7)
        If Trim(a) = "" Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVISIMO, "Un reg. de Locales viene con la PCtastral 1 vacia", "Errores MUY GRAVES")
        mvarLocales.Rows(i).Item("PCATASTRAL1") = a

        LeeDato(sr, a, 7)
        If Trim(a) = "" Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVISIMO, "Un reg. de suelo viene con la PCtastral 1 vacia", "Errores MUY GRAVES")
        mvarLocales.Rows(i).Item("PCATASTRAL2") = a

        '****** numorden(4) numorden constr(4)
        LeeDato(sr, a, 4)
        If EsNumero(a) = False Then c.Add("El campo: 'Número de orden del registro o segmento de repartos. Valor igual a 1 salvo el caso en que sean precisos más de un registro (si hay más de 45 repartos para un mismo elemento común y tipo de movimiento)' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")
        mvarLocales.Rows(i).Item("NUMORDEN") = a

        LeeDato(sr, a, 4)
        If EsNumero(a) = False Then c.Add("El campo: 'Número de orden del elemento de construcción cuyo valor se reparte (elemento común)' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")
        mvarLocales.Rows(i).Item("NUMORDENCONSTRU") = a

        LeeDato(sr, a, 34)
        lcCoeficiente = 0
        ' The cargo numbers here are checked only as digits and are not looked up.
        For j = 1 To 45
            LeeDato(sr, a, 4)
            If EsNumero(a) = False Then c.Add("El campo: 'Número del cargo o Unidad Fiscal de la finca al que se reparte el elemento común' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")

            LeeDato(sr, a, 6)
            If EsNumero(a) = False Then c.Add("El campo: 'Porcentaje de reparto en caso de ser necesario(tres enteros y tres decimales)' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")
            If EsNumero(a, False) Then lcCoeficiente = lcCoeficiente + CDbl(Left(a, 3) & "," & Right(a, 3))
        Next
        ' Uses the same 100.2 threshold and three-plus-three percentage parsing as the reparto
        ' loop.
        If lcCoeficiente > 100.2 And lcCoeficiente <> 0 Then c.Add("La suma de coeficientes de un reg. de repartos entre locale no es 100. Valor: " & lcCoeficiente & ":" & ListaDeErrores.ER_053.ToString().PadLeft(3, "0"), "", "")

        LeeDato(sr, a, 26)

        LeeDato(sr, a, 1)
        If a <> "A" And a <> "B" And a <> "M" Then c.Add("Reg. Cargos: El campo: 'Tipo de mmovimiento (A/B/M)' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_096.ToString().PadLeft(3, "0"), "", "")
        mvarLocales.Rows(i).Item("TIPOMOV") = a

        LeeDato(sr, a, 4)
        If EsNumero(a) = False Then c.Add("El campo: 'Año del Expediente administrativo catastral (de la G.T. o la E.C.) origen de la variación. Deberá coincidir con el especificado en el registro de finca.' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")

        LeeDato(sr, a, 13)
        If Trim(a) = "" Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVE, "El expediente de la finca " & mvarLocales.Rows(i).Item("PCATASTRAL1") & " " & mvarLocales.Rows(i).Item("PCATASTRAL2") & " viene vacio", "Errores MUY GRAVES")
        mvarLocales.Rows(i).Item("EXPCATASTRAL") = a

        LeeDato(sr, a, 3)
        If EsNumero(a) = False Then c.Add("El campo: 'Código de la entidad colaboradora origen del expediente, según codificación establecida por la GT. Figurará 999 si el movimiento corresponde a un expediente catastral generado por la Gerencia Territorial de la DGC.' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")
        mvarLocales.Rows(i).Item("CODENTIORIGEN") = a

        LeeDato(sr, a, 8)
        If esUnaFecha(a) = False Then c.Add("El campo: 'Fecha de la alteración catastral, utilizada en las alteraciones producidas con el expediente que se comunica en el registro de finca (formato AAAAMMDD)' no es válido. Valor: " & a & ":" & ListaDeErrores.ER_Sintaxis.ToString().PadLeft(3, "0"), "", "")
        mvarLocales.Rows(i).Item("FECHA") = a

        LeeDato(sr, a, 157)

        Dim fincas() As DataRow = mvarFincas.Select("PCATASTRAL1 = '" & mvarLocales.Rows(i).Item("PCATASTRAL1") &
                             "' AND " &
                             "PCATASTRAL2 = '" & mvarLocales.Rows(i).Item("PCATASTRAL2") &
                             "' AND " &
                             "EXPCATASTRAL = '" & Trim(mvarLocales.Rows(i).Item("EXPCATASTRAL")) & "'")

        ' As in the reparto reader, an unmatched record drops its queued errors and returns False.
        If fincas.Length = 0 Then
            If Trim(mvarLocales.Rows(i).Item("EXPCATASTRAL")) <> "" And Trim(mvarLocales.Rows(i).Item("PCATASTRAL1")) <> "" And Trim(mvarLocales.Rows(i).Item("PCATASTRAL2")) <> "" Then
                erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_NOIMPORTANTE, "Hay un registro de Locales que no está asociado a ninguna finca", "Registros sin asociacion")
            End If
            Exit Function
        End If

        Dim lcID As String = Trim(fincas(0).Item("EXPCATASTRAL")) & "-" & fincas(0).Item("PCATASTRAL1") & fincas(0).Item("PCATASTRAL2")

        For Each lcError In c
            Dim lcMensaje As String = Trim(Left(CStr(lcError), Len(CStr(lcError)) - 4))
            Dim nivel As Integer = CLng(Right(CStr(lcError), 3))
            erroreshtml.insertaLinea(CType(nivel, General.LEVEL_ERROR), lcMensaje, lcID)
        Next

        c = Nothing
        getDatosLocales = True

        Exit Function
Error_Renamed:
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_LEVE, "Error FATAL no definido en getDatosLocales: ", lcID)
        Exit Function

    End Function

    ''' <summary>
    ''' Reads the trailer body: seven 7-digit record counts (49 characters) plus 669 unread
    ''' characters, again 718 in total. Each bad count is reported at once as LEVEL_AVISO under
    ''' "Municipio".
    ''' </summary>
    Private Function getDatosCola(ByRef sr As StreamReader) As Boolean
        On Error GoTo Error_Renamed

        Dim a As String

        LeeDato(sr, a, 7)
        ' The counts are only checked as blank-or-digits and are not compared with how many
        ' records were actually read.
        If EsNumero(a) = False Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Número total de registros de tipo igual a 11, 21 ó 31 (Finca)' no es válido. Valor: " & a, "Municipio")
        LeeDato(sr, a, 7)
        If EsNumero(a) = False Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Número total de registros de tipo igual a 12, 22 ó 32 (Suelo)' no es válido. Valor: " & a, "Municipio")
        LeeDato(sr, a, 7)
        If EsNumero(a) = False Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Número total de registros de tipo igual a 13, 23 ó 33 (Unidad Constructiva)' no es válido. Valor: " & a, "Municipio")
        LeeDato(sr, a, 7)
        If EsNumero(a) = False Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Número total de registros de tipo igual a 14, 23 ó 34 (Construcción)' no es válido. Valor: " & a, "Municipio")
        LeeDato(sr, a, 7)
        If EsNumero(a) = False Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Número total de registros de tipo igual a 15, 25 ó 35 (Unidad Fiscal)' no es válido. Valor: " & a, "Municipio")
        LeeDato(sr, a, 7)
        If EsNumero(a) = False Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Número total de registros de tipo igual a 16, 26 ó 36 (Reparto de construcción a cargos)' no es válido. Valor: " & a, "Municipio")
        LeeDato(sr, a, 7)
        If EsNumero(a) = False Then erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Número total de registros de tipo igual a 17, 27 ó 37 (Reparto de construcción a elementos normales)' no es válido. Valor: " & a, "Municipio")

        ' Consumes the remainder of the trailer so the reader ends aligned.
        LeeDato(sr, a, 669)
        getDatosCola = True

        Exit Function
Error_Renamed:
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_LEVE, "Error FATAL no definido en getDatosCola: ", "Datos de Cola")
        Exit Function

    End Function
    ''' <summary>
    ''' Accepts a blank value, or a date that General.isDate accepts either as written or after
    ''' reordering from AAAAMMDD, provided it is not later than the current moment.
    ''' </summary>
    Private Function esUnaFecha(Fecha As String, Optional permitirVacio As Boolean = True) As Boolean
        Dim d As DateTime
        Dim lcFecha As String

        If Trim(Fecha) <> "" Then
            lcFecha = Fecha
            esUnaFecha = General.isDate(Fecha)
            If esUnaFecha = False Then
                ' Llegados a este punto intentamos la del selector (dd/mm/yyyy)
                lcFecha = Right(Fecha, 2) & "/" & Right(Left(Fecha, 6), 2) & "/" & Left(Fecha, 4)
                esUnaFecha = General.isDate(lcFecha)
            End If
            If esUnaFecha = True Then
                ' ParseExact needs lcFecha in exactly dd/MM/yyyy form. A failure throws, and
                ' because this function has no handler the exception reaches the caller's On Error
                ' label.
                d = Date.ParseExact(lcFecha, "dd/MM/yyyy", New Globalization.CultureInfo("es-ES"))
                ' Future dates fail. A date of tomorrow returns False even though it is well
                ' formed.
                If d > Date.Now Then
                    esUnaFecha = False
                End If
            End If
        Else
            ' Blank input is always accepted here.
            esUnaFecha = True
        End If


    End Function
    ''' <summary>
    ''' After trimming, every character must be an ASCII digit, so "-1", "1.5" and "1 2" all fail.
    ''' Blank input returns permitirVacio, which is True unless the caller passes False.
    ''' </summary>
    Public Function EsNumero(Cadena As String, Optional permitirVacio As Boolean = True) As Boolean
        Cadena = Trim(Cadena)
        If Trim(Cadena) <> "" Then
            EsNumero = False
            Dim i As Integer, b As Integer
            For i = 1 To Len(Cadena)
                b = Asc(Mid(Cadena, i, 1))
                ' Leaving here returns the False set before the loop.
                If b < 48 Or b > 57 Then Exit Function
            Next
            EsNumero = True
        Else
            EsNumero = permitirVacio
        End If
    End Function

End Class
