' Reads one construction record from a fixed-width text stream into a new row of the mvarConstru
' table, field by field through LeeDato, and checks the format of most fields as it goes. Blank
' parcel references and a blank expedient are written to erroreshtml at once. Other field errors
' are queued in a local collection as text ending in ":" plus a ListaDeErrores member name. Once
' the record is read, its parcel pair and expedient are looked up in mvarFincas, and the queued
' errors are written out only when a matching finca exists, grouped under a key built from that
' finca. The function returns True for an associated record, and False for an unassociated one or
' after any runtime error.
Option Explicit On
Imports CatObjects
Imports Proj4Net.Core
Imports System.IO
Imports ValidaCU1.General


Partial Public Class validarFINN
    ''' <summary>
    ''' Each LeeDato call is given the width of one field, in record order, including fields that
    ''' are only skipped. Changing one width or dropping one read would misalign every field read
    ''' after it.
    ''' </summary>
    Private Function getDatosConstruccion(ByRef sr As StreamReader) As Boolean
        ' Any runtime error jumps to the handler at the end, including a failed table lookup or an
        ' Enum.Parse of a bad error name. The row is then left partly filled.
        On Error GoTo err
        Dim colErrores As New Collection
        mvarConstru.Rows.Add()
        ' The row is added before any field is read and is never removed. It stays in mvarConstru
        ' even when the function later returns False or fails.
        Dim registroActual As Integer = mvarConstru.Rows.Count - 1
        Dim texto As String

        LeeDato(sr, texto, 7)
        If Trim(texto) = "" Then
            ' This is logged directly instead of being queued, so it is reported even if the
            ' record later matches no finca.
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_MUY_GRAVE, "Un reg. de Construccion viene con la PCtastral 1 vacia", "Errores MUY GRAVES")

        End If
        mvarConstru.Rows(registroActual).Item("PCATASTRAL1") = texto

        LeeDato(sr, texto, 7)
        If Trim(texto) = "" Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_MUY_GRAVE, "Un reg. de Construcción viene con la PCtastral 2 vacia", "Errores MUY GRAVES")

        End If
        mvarConstru.Rows(registroActual).Item("PCATASTRAL2") = texto

        LeeDato(sr, texto, 4)
        If Not (EsNumero(texto, True)) Then
            ' PadLeft(3, "0") never changes these enum names, because each name is at least three
            ' characters long. The suffix after the last ":" stays a plain member name.
            colErrores.Add("Reg. Constru: El campo: '" & "Número de orden del elemento de construcción" & "' no es válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")

        End If
        mvarConstru.Rows(registroActual).Item("NUMORDEN") = texto

        LeeDato(sr, texto, 4)
        If Not (EsNumero(texto, True)) Then
            colErrores.Add("Reg. Constru: El campo: '" & "Número de orden del bien inmueble fiscal (Número del Cargo al que se imputa el valor de la construcción dentro de la parcela catastral). Toma el valor ""0"" cuando el elemento de construcción es un elemento común" & "' no es válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")

        End If
        mvarConstru.Rows(registroActual).Item("NUMORDENBIEN") = texto

        ' These three reads only skip the coefficient, element type and description. Each one
        ' overwrites texto and nothing is stored.
        LeeDato(sr, texto, 4)                                                                 'Valor del coeficiente de propiedad
        LeeDato(sr, texto, 30)                                                                 'Tipo de elemento
        LeeDato(sr, texto, 4)                                                                 'Descripción del tipo de elemento
        LeeDato(sr, texto, 2)                                   'Dirección de la construcción: Escalera
        mvarConstru.Rows(registroActual).Item("ESCALERA") = texto
        LeeDato(sr, texto, 3)                                   'Dirección de la construcción: Planta
        mvarConstru.Rows(registroActual).Item("PLANTA") = texto
        LeeDato(sr, texto, 3)                                   'Dirección de la construcción: Puerta
        mvarConstru.Rows(registroActual).Item("PUERTA") = texto
        LeeDato(sr, texto, 3)               'Destino
        mvarConstru.Rows(registroActual).Item("DESTINO") = texto
        LeeDato(sr, texto, 1)               'Tipo de reforma o rehabilitación
        If texto <> "R" And texto <> "O" And texto <> "E" And texto <> "I" And Not (Trim(texto) = "") Then
            colErrores.Add("Reg. Constru: El campo: '" & "Indicador de tipo de reforma o rehabilitación, en caso de existir, a efectos de calculo del coeficiente corrector por antigüedad (R/O/E/I/Blanco)" & "' contiene un valor no válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")

        End If
        mvarConstru.Rows(registroActual).Item("TIPOREFORMA") = texto
        LeeDato(sr, texto, 4)               'Año de la reforma
        If Not (EsNumero(texto, True)) Then
            colErrores.Add("Reg. Constru: El campo: '" & "Año de reforma en caso de existir (formato AAAA)" & "' no es válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")

        End If
        mvarConstru.Rows(registroActual).Item("ANOREFORMA") = texto
        LeeDato(sr, texto, 1)               'Local interior
        ' The local interior flag is checked but never stored in the row.
        If texto <> "S" And texto <> "N" And Not (Trim(texto) = "") Then
            colErrores.Add("Reg. Constru: El campo: '" & "Indicador de local interior (S/N)" & "' contiene un valor no válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_039.ToString.PadLeft(3, "0"), "", "")

        End If
        LeeDato(sr, texto, 7)               'Superficie total local
        If Not (EsNumero(texto, True)) Then
            colErrores.Add("Reg. Constru: El campo: '" & "Superficie total del local, incluida la que corresponda imputar de porches y terrazas (en metros cuadrados)" & "' no es válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")

        End If
        mvarConstru.Rows(registroActual).Item("SUPTOTAL") = texto
        LeeDato(sr, texto, 7)               'Superficie de porches y terrazas
        If Not (EsNumero(texto, True)) Then
            colErrores.Add("Reg. Constru: El campo: '" & "Superficie de porches y terrazas del local (en metros cuadrados)" & "' no es válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")

        End If
        mvarConstru.Rows(registroActual).Item("SUPPORCHES") = texto
        LeeDato(sr, texto, 7)               'Superficie imputable a otras plantas
        If Not (EsNumero(texto, True)) Then
            colErrores.Add("Reg. Constru: El campo: '" & "Superficie imputable al local situada en otras plantas (en metros cuadrados)" & "' no es válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")

        End If
        mvarConstru.Rows(registroActual).Item("SUPCONSTRU") = texto
        LeeDato(sr, texto, 5)               'Tipo de construcción
        mvarConstru.Rows(registroActual).Item("TIPOLOGIA") = texto
        LeeDato(sr, texto, 1)               'Uso principal de la construcción
        mvarConstru.Rows(registroActual).Item("USO") = texto
        ' One unlabelled character is read and discarded before the distribution code.
        LeeDato(sr, texto, 1)
        LeeDato(sr, texto, 3)               'Modalidad de reparto

        ' A blank code skips every check. Because of the ElseIf chain, only the first failing rule
        ' is queued. For example, "XL1" gets only ER_044, "AX2" gets ER_045, "TC9" gets ER_046,
        ' and "TC4" passes the first three rules and gets ER_047.
        If Trim(texto) <> "" Then
            If Left(texto, 1) <> "T" And Left(texto, 1) <> "A" And Trim(texto) <> "" Then
                colErrores.Add("Reg. Constru: El campo: '" & "Código de modalidad de reparto" & "' contiene un valor no válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_044.ToString.PadLeft(3, "0"), "", "")
            ElseIf Right(Left(texto, 2), 1) <> "L" And Right(Left(texto, 2), 1) <> "C" Then
                colErrores.Add("Reg. Constru: El campo: '" & "Código de modalidad de reparto" & "' contiene un valor no válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_045.ToString.PadLeft(3, "0"), "", "")
            ElseIf Right(texto, 1) <> "1" And Right(texto, 1) <> "2" And Right(texto, 1) <> "3" And Right(texto, 1) <> "4" Then
                colErrores.Add("Reg. Constru: El campo: '" & "Código de modalidad de reparto" & "' contiene un valor no válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_046.ToString.PadLeft(3, "0"), "", "")
            ElseIf Left(texto, 1) = "T" And Right(texto, 1) = "4" Then
                colErrores.Add("Reg. Constru: El campo: '" & "Código de modalidad de reparto" & "' contiene un valor no válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_047.ToString.PadLeft(3, "0"), "", "")

            End If
            ' "AL3" passes every rule above (A, then L, then 3), so this separate check is the
            ' only one that queues a warning for it.
            If Trim(texto) = "AL3" Then
                colErrores.Add("Reg. Constru: El campo: '" & "Código de modalidad de reparto" & "' trae un código AL3. Esto no es del todo correcto, debería ser AC3" & ":" & validarFINN.ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")

            End If

        End If
        mvarConstru.Rows(registroActual).Item("MODALIDADREPARTO") = texto
        LeeDato(sr, texto, 1)               'Tipo de valor
        If Not (EsNumero(texto, True)) And texto <> "T" And texto <> "N" And Trim(texto) <> "" Then

        End If
        mvarConstru.Rows(registroActual).Item("VALOR") = texto
        ' The correction coefficient and the next flag are checked but not stored, and both report
        ' under ER_050.
        LeeDato(sr, texto, 3)               'Coeficiente corrector por apreciación o depreciación
        If Not (EsNumero(texto, True)) Then
            colErrores.Add("Reg. Constru: El campo: '" & "Valor del coeficiente corrector por apreciación o depreciación económica (1 enteros y 2 decimales)" & "' no es válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_050.ToString.PadLeft(3, "0"), "", "")

        End If
        LeeDato(sr, texto, 1)               'Aplicación de coeficiente corrector
        If texto <> "S" And texto <> "N" And Not (Trim(texto) = "") Then
            colErrores.Add("Reg. Constru: El campo: '" & "Indicador de aplicación del coeficiente corrector por vivienda o local interior (S/N)" & "' contiene un valor no válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_050.ToString.PadLeft(3, "0"), "", "")

        End If
        ' 419 characters are skipped as one block.
        LeeDato(sr, texto, 419)             'Residuales relleno y model
        LeeDato(sr, texto, 1)               'Tipo de movimiento
        ' Unlike the other one-letter fields, a blank value fails here, because only A, B or M
        ' passes.
        If texto <> "A" And texto <> "B" And texto <> "M" Then
            colErrores.Add("Reg. Constru: El campo: '" & "Tipo de mmovimiento (A/B/M)" & "' no es válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_096.ToString.PadLeft(3, "0"), "", "")

        End If
        mvarConstru.Rows(registroActual).Item("TIPOMOV") = texto
        LeeDato(sr, texto, 4)               'Año del Expediente administrativo catastral
        If Not (EsNumero(texto, True)) Then
            colErrores.Add("Reg. Constru: El campo: '" & "Año del Expediente administrativo catastral (de la G.T. o la E.C.) origen de la variación. Deberá coincidir con el especificado en el registro de finca." & "' no es válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")

        End If
        LeeDato(sr, texto, 13)               'Identificación del Expediente administrativo catastral
        If Trim(texto) = "" Then
            ' The expedient is reported at once under LEVEL_SIN_EXPEDIENTE, with the row's two
            ' parcel values in the message.
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_SIN_EXPEDIENTE, "El expediente de la finca " & mvarConstru.Rows(registroActual).Item("PCATASTRAL1") & " " & mvarConstru.Rows(registroActual).Item("PCATASTRAL2") & " viene vacio", "Errores MUY GRAVES")

        End If
        ' The expedient is stored trimmed. The lookup below compares it with the EXPCATASTRAL
        ' values as they are stored in mvarFincas, so a finca whose expedient still has padding
        ' would not match.
        mvarConstru.Rows(registroActual).Item("EXPCATASTRAL") = Trim(texto)
        LeeDato(sr, texto, 3)               'Código de la Entidad Colaboradora origen del expediente
        If Not (EsNumero(texto, True)) Then
            colErrores.Add("Reg. Constru: El campo: '" & "Código de la entidad colaboradora origen del expediente, según codificación establecida por la GT. Figurará 999 si el movimiento corresponde a un expediente catastral generado por la Gerencia Territorial de la DGC." & "' no es válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")

        End If
        LeeDato(sr, texto, 8)               'Fecha de la Alteración Catastral
        If Not (esUnaFecha(texto, False)) Then
            colErrores.Add("Reg. Constru: El campo: '" & "Fecha de la alteración catastral, utilizada en las alteraciones producidas con el expediente que se comunica en el registro de finca (formato AAAAMMDD)" & "' no es válido. Valor: " & texto & ":" & validarFINN.ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")

        End If
        mvarConstru.Rows(registroActual).Item("FECHA") = texto
        LeeDato(sr, texto, 157)             'Juzgado, fecha y algo que no sé

        'Ver si la construccion esta asociada a una finca
        Dim b As String
        ' Single quotes are doubled so that a value containing one, such as O'B, stays inside its
        ' quoted literal in the DataTable.Select filter.
        Dim filas() As DataRow = mvarFincas.Select("PCATASTRAL1 = '" & Convert.ToString(mvarConstru.Rows(registroActual).Item("PCATASTRAL1")).Replace("'", "''") & "' AND PCATASTRAL2 = '" & Convert.ToString(mvarConstru.Rows(registroActual).Item("PCATASTRAL2")).Replace("'", "''") & "' AND EXPCATASTRAL = '" & Convert.ToString(Trim(mvarConstru.Rows(registroActual).Item("EXPCATASTRAL"))).Replace("'", "''") & "'")
        If filas.Length = 0 Then
            ' Blank fields were already reported above, so the missing-finca message is added only
            ' when all three fields are present. Returning here drops every queued field error.
            If Not Trim(mvarConstru.Rows(registroActual).Item("EXPCATASTRAL")) = "" And Not Trim(mvarConstru.Rows(registroActual).Item("PCATASTRAL1")) = "" And Not Trim(mvarConstru.Rows(registroActual).Item("PCATASTRAL2")) = "" Then
                erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_SIN_ASOCIACION, "Hay un registro de Constru que no está asociado a ninguna finca", "Registros sin asociacion")
            End If
            Return False
        Else
            ' When several fincas match, the first one names the group. For example, expedient
            ' "EXP01 " with parcels "1234567" and "AB12345" gives "EXP01-1234567AB12345".
            b = Trim(filas(0).Item("EXPCATASTRAL")) & "-" & filas(0).Item("PCATASTRAL1") & filas(0).Item("PCATASTRAL2")
        End If


        'bueno con esto sacamos los errores que tuviera
        For Each incidencia As Object In colErrores
            ' Each queued message ends in ":" plus the name of a ListaDeErrores member. The text
            ' is cut at the last ":" and the name read as that member, so "...Valor: X:ER_039"
            ' reports "...Valor: X" under ER_039 (43).
            Dim cadenaDatos As String = Trim(Left(incidencia, InStrRev(incidencia, ":") - 1))
            ' A suffix that is not a ListaDeErrores member makes Enum.Parse throw, which jumps to
            ' the handler.
            Dim nError As Integer = [Enum].Parse(GetType(ListaDeErrores), Mid(incidencia, InStrRev(incidencia, ":") + 1))
            erroreshtml.insertaLinea(nError, cadenaDatos, b)
        Next
        colErrores = Nothing

        ' True is returned only after the record has matched a finca and all of its queued errors
        ' have been written.
        Return True
err:
        ' b is still Nothing if the failure happened before the finca lookup. Execution then falls
        ' through to End Function, so the function returns its default value, False.
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_LEVE, "Error FATAL no definido en getDatosConstruccion: ", b)


    End Function

End Class
