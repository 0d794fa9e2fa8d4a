' Reads two fixed-width record types from a text stream for a validator class spread over partial
' files: unidad constructiva records are skipped whole, while suelo records are parsed field by
' field into a new row of mvarSuelo. Each field is taken with LeeDato in file order, so every read
' length fixes where the next field starts. The suelo reads add up to 718 characters, the same
' length the unidad constructiva skip uses. A blank parcel half or a blank expediente is written
' to erroreshtml at once. Other field problems are queued in a local collection and are only
' written once the record is matched to a row of mvarFincas, which supplies the key they are filed
' under.
Option Strict Off
Option Explicit On

Imports CatObjects
Imports Proj4Net.Core
Imports Proj4Net


Partial Public Class validarFINN

#Region "SUELO"

    ''' <summary>
    ''' A unidad constructiva record (13, 23, 33) holds nothing that the later checks read, so its
    ''' 718 characters after the type are passed over and the next record starts in place; records
    ''' are 720 characters long, as the trailer's fields show.
    ''' </summary>
    Private Function getDatosUnidadConstructiva(ByRef sr As IO.StreamReader) As Boolean
        Dim dato As String
        ' The Boolean from LeeDato is passed back unchanged, so the caller learns whether the skip
        ' succeeded.
        Return LeeDato(sr, dato, 718)
    End Function

    ''' <summary>
    ''' Reads one suelo record; the stream must already sit just past the record type. Returns True
    ''' once the record is matched to a finca and its queued errors are written. Returns False when
    ''' no finca matches, because Return Nothing becomes False for a Boolean, or when the error
    ''' handler runs.
    ''' </summary>
    Private Function getDatosSuelo(ByRef sr As IO.StreamReader) As Boolean
        ' Any runtime error jumps to the errores label at the end. The local collection declared
        ' next shares that name but is a separate thing: it holds message texts until the finca
        ' key is known.
        On Error GoTo errores
        Dim errores As New CatObjects.Collection

        ' The row is added before any field is read and stays in mvarSuelo even when no finca is
        ' found later.
        mvarSuelo.Rows.Add()
        Dim index As Integer = mvarSuelo.Rows.Count - 1

        Dim dato As String
        LeeDato(sr, dato, 7)
        ' A blank parcel half is reported straight away at the most serious level rather than
        ' queued. The value is still stored, and the blank also keeps the finca lookup below from
        ' matching.
        If Trim(dato) = "" Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_MUY_GRAVE, "Un reg. de suelo viene con la PCatastral 1 vacia", "Errores MUY GRAVES")
        End If
        mvarSuelo.Rows.Item(index)("PCATASTRAL1") = dato
        LeeDato(sr, dato, 7)
        If Trim(dato) = "" Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_MUY_GRAVE, "Un reg. de suelo viene con la PCatastral 2 vacia", "Errores MUY GRAVES")
        End If
        mvarSuelo.Rows.Item(index)("PCATASTRAL2") = dato
        LeeDato(sr, dato, 4)
        If Not EsNumero(dato, True) Then
            errores.Add("Reg. de suelo:El campo: 'Número de orden del elemento de suelo (subparcela)' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("NUMORDEN") = dato
        ' These 38 characters are read and thrown away only to keep the later offsets right.
        LeeDato(sr, dato, 38)
        LeeDato(sr, dato, 5)
        If Not EsNumero(dato, True) Then
            errores.Add("Reg. de suelo: El campo: 'Longitud de la fachada (en centímetros)' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("LONGFACHADA") = dato

        LeeDato(sr, dato, 2)
        ' Allowed values are FA, FD, DR, IZ, SI or blank. The error needs every comparison to
        ' fail, and the match is case-sensitive, so "fa" is rejected.
        If dato <> "FA" And dato <> "FD" And dato <> "DR" And dato <> "IZ" And dato <> "SI" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Tipo de fachada' contiene un valor distinto de los permitidos:" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("TIPOFACHADA") = dato
        LeeDato(sr, dato, 7)
        If Not EsNumero(dato, True) Then
            errores.Add("Reg. de suelo: El campo: 'Superficie de elemento de suelo (en metros cuadrados).' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("SUPSUELO") = dato
        LeeDato(sr, dato, 3)
        If Not EsNumero(dato, True) Then
            errores.Add("Reg. de suelo: El campo: 'Fondo del elemento de suelo (en metros)' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("FONDOMETROS") = dato
        LeeDato(sr, dato, 5) 'Viene de la ponencia
        If Not EsNumero(dato, True) Then
            errores.Add("Reg. de suelo: El campo: 'Código de la vía pública de la Ponencia de Valores asignado por la DGC(La indicada en el registro de finca)' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("CODVIA") = dato
        LeeDato(sr, dato, 3)
        ' The tramo code is stored without any check.
        mvarSuelo.Rows.Item(index)("CODTRAMOPONENCIA") = dato
        LeeDato(sr, dato, 1)
        ' "3" is refused even though it is numeric. The empty-value message below is only reached
        ' when EsNumero has accepted the text, so which message a blank field produces depends on
        ' EsNumero.
        If Not EsNumero(dato, True) Or dato = "3" Then
            errores.Add("Reg. de suelo: El campo: 'Código del tipo de valor a aplicar (valores admitidos: 0, 1, 2, 4, 5, 6, 7, 8, 9)' no tiene un valor no permitido:" & ListaDeErrores.ER_021.ToString.PadLeft(3, "0"), "", "")
        Else
            If dato = "" Then
                errores.Add("Reg. de suelo: El campo: 'Código del tipo de valor a aplicar (valores admitidos: 0, 1, 2, 4, 5, 6, 7, 8, 9)' está vacio:" & ListaDeErrores.ER_149.ToString.PadLeft(3, "0"), "", "")
            End If
        End If
        mvarSuelo.Rows.Item(index)("TIPOVALOR") = dato
        LeeDato(sr, dato, 1)
        ' N, 2, 3 or blank pass. The message speaks of an empty value, but a blank value passes
        ' this test.
        If dato <> "N" And dato <> "2" And dato <> "3" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Número de fachadas (Valores admitidos: 'N', '2' ó '3')' está vacio o tiene un valor no permitido:" & ListaDeErrores.ER_022.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("NUMFACHADAS") = dato
        ' This and the next seven S/N indicators are each checked, with blank allowed, but none of
        ' them is stored in the row.
        LeeDato(sr, dato, 1)
        If dato <> "S" And dato <> "N" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Indicador de aplicación del coeficiente corrector por longitud de fachada (S/N)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_023.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "S" And dato <> "N" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Indicador de aplicación del coeficiente corrector por forma irregular (S/N)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_023.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "S" And dato <> "N" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Indicador de aplicación del coeficiente corrector por desmonte excesivo (S/N)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_023.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "S" And dato <> "N" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Indicador de aplicación del coeficiente corrector por profundidad del firme (S/N)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_023.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "S" And dato <> "N" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Indicador de aplicación de coeficiente corrector por fondo excesivo (S/N)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_023.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "S" And dato <> "N" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Indicador de aplicación de coeficiente corrector por superficie distinta a la mínima (S/N)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_023.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "S" And dato <> "N" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Indicador de aplicación de coeficiente corrector por inedificabilidad temporal (S/N)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_023.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "S" And dato <> "N" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Indicador de aplicación de coeficiente corrector por suelo reservado para la edificación de viviendas de protección pública (S/N)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_023.ToString.PadLeft(3, "0"), "", "")
        End If
        ' The three raw characters are stored as read; no decimal point is inserted, even though
        ' the message describes one integer digit and two decimals.
        LeeDato(sr, dato, 3)
        If Not EsNumero(dato, True) Then
            errores.Add("Reg. de suelo: El campo: 'Valor del coeficiente corrector por apreciación o depreciación económica (1 entero y 2 decimales)' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_050.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("COEFCORRECTOR") = dato
        LeeDato(sr, dato, 1)
        If dato <> "S" And dato <> "N" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Indicador de aplicación de coeficiente corrector por depreciación funcional (S/N)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_050.ToString.PadLeft(3, "0"), "", "")
        End If
        ' One character is read and dropped with no check.
        LeeDato(sr, dato, 1)
        LeeDato(sr, dato, 3)
        If Not EsNumero(dato, True) Then
            errores.Add("Reg. de suelo: El campo: 'Valor del coeficiente corrector por finca afectada por cargas singulares (1 entero y 2 decimales)' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_050.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("VALORCOEFCORR") = dato
        LeeDato(sr, dato, 1)
        If dato <> "S" And dato <> "N" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Indicador de aplicación del coeficiente corrector por situaciones especiales de carácter extrínseco (futuros viales, inconcreción urbanística, etc. S/N)' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_050.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "S" And dato <> "N" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Indicador de aplicación de coeficiente corrector por afectación a uso no lucrativo (S/N)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_050.ToString.PadLeft(3, "0"), "", "")
        End If

        ' Six service indicators, from agua to alcantarillado, each accept N, 0, 1 or blank, and
        ' none of them is stored.
        LeeDato(sr, dato, 1)
        If dato <> "N" And dato <> "0" And dato <> "1" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Agua( 'N','0', ó '1', según definición de ponencia)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "N" And dato <> "0" And dato <> "1" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Electricidad( 'N','0', ó '1', según definición de ponencia)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "N" And dato <> "0" And dato <> "1" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Alumbrado( 'N','0', ó '1', según definición de ponencia)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "N" And dato <> "0" And dato <> "1" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Desmonte( 'N','0', ó '1', según definición de ponencia)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "N" And dato <> "0" And dato <> "1" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Pavimentación( 'N','0', ó '1', según definición de ponencia)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 1)
        If dato <> "N" And dato <> "0" And dato <> "1" And Trim(dato) <> "" Then
            errores.Add("Reg. de suelo: El campo: 'Alcantarillado( 'N','0', ó '1', según definición de ponencia)' contiene un valor no válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        ' 425 characters are skipped to reach the movement fields.
        LeeDato(sr, dato, 425)

        ' Unlike the other flag fields, the movement type has no blank exemption: it must be
        ' exactly A, B or M.
        LeeDato(sr, dato, 1)
        If dato <> "A" And dato <> "B" And dato <> "M" Then
            errores.Add("Reg. de suelo: El campo: 'Tipo de mmovimiento (A/B/M)' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_096.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("TIPOMOV") = dato
        ' The year is checked but not stored.
        LeeDato(sr, dato, 4)
        If Not EsNumero(dato, True) Then
            errores.Add("Reg. de suelo: El campo: 'Año del Expediente administrativo catastral (de la G.T. o la E.C.) origen de la variación. Deberá coincidir con el especificado en el registro de finca.' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        LeeDato(sr, dato, 13)
        ' A blank expediente is reported at once, with both parcel halves in the text. It also
        ' means the record will not be flagged as unassociated below.
        If Trim(dato) = "" Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_SIN_EXPEDIENTE, "El expediente de la finca " & mvarSuelo.Rows.Item(index)("PCATASTRAL1") & " " & mvarSuelo.Rows.Item(index)("PCATASTRAL2") & " viene vacio", "Errores MUY GRAVES")
        End If
        mvarSuelo.Rows.Item(index)("EXPCATASTRAL") = dato
        LeeDato(sr, dato, 3)
        If Not EsNumero(dato, True) Then
            errores.Add("Reg. de suelo: El campo: 'Código de la entidad colaboradora origen del expediente, según codificación establecida por la GT. Figurará 999 si el movimiento corresponde a un expediente catastral generado por la Gerencia Territorial de la DGC.' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("CODENTIORIGEN") = dato
        LeeDato(sr, dato, 8)
        ' The eight characters must pass esUnaFecha as AAAAMMDD, and they are stored as read
        ' either way.
        If Not esUnaFecha(dato, False) Then
            errores.Add("Reg. de suelo: El campo: 'Fecha de la alteración catastral, utilizada en las alteraciones producidas con el expediente que se comunica en el registro de finca (formato AAAAMMDD)' no es válido. Valor: " & dato & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarSuelo.Rows.Item(index)("FECHA") = dato
        ' The last 157 characters are skipped. The total is
        ' 7+7+4+38+5+2+7+3+5+3+1+1+8+3+1+1+3+1+1+6+425+1+4+13+3+8+157 = 718.
        LeeDato(sr, dato, 157)

        Dim rows() As DataRow
        ' The finca is matched on both parcel halves as read and on the trimmed expediente. Any
        ' padding in the parcel values must therefore equal what mvarFincas holds.
        rows = mvarFincas.Select("PCATASTRAL1 = '" & mvarSuelo.Rows.Item(index)("PCATASTRAL1") & "' AND PCATASTRAL2 = '" & mvarSuelo.Rows.Item(index)("PCATASTRAL2") & "' AND EXPCATASTRAL = '" & Trim(mvarSuelo.Rows.Item(index)("EXPCATASTRAL")) & "'")
        ' With no match, the queued errors are dropped. The unassociated notice is only raised
        ' when all three key values are non-blank, because blank ones were already reported above.
        If rows.Length = 0 Then
            If Trim(mvarSuelo.Rows.Item(index)("EXPCATASTRAL")) <> "" And Trim(mvarSuelo.Rows.Item(index)("PCATASTRAL1")) <> "" And Trim(mvarSuelo.Rows.Item(index)("PCATASTRAL2")) <> "" Then
                erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_SIN_ASOCIACION, "Hay un registro de Suelo que no está asociado a ninguna finca", "Registros sin asociacion")
            End If
            Return Nothing
        End If

        ' The key is the trimmed expediente, a hyphen, then both parcel halves. For example,
        ' expediente "123" with parcels "1234567" and "AB12345" gives "123-1234567AB12345".
        Dim clave As String = Trim(rows(0).Item("EXPCATASTRAL")) & "-" & rows(0).Item("PCATASTRAL1") & rows(0).Item("PCATASTRAL2")

        For Each error_ As Object In errores
            ' Each entry ends in ":" plus the name of a ListaDeErrores member, so the text is cut at
            ' the last ":" and the name after it gives the number. For example, "...Valor:
            ' X:ER_021" gives the message "...Valor: X" and error ER_021 (25). Any new errores.Add
            ' must keep this ending, or the split breaks and the error handler takes over.
            Dim mensaje As String = Trim(Left(error_, InStrRev(error_, ":") - 1))
            Dim numerror As Integer = [Enum].Parse(GetType(ListaDeErrores), Mid(error_, InStrRev(error_, ":") + 1))
            erroreshtml.insertaLinea(numerror, mensaje, clave)
        Next
        errores = Nothing
        Return True

' The handler reports a generic failure under clave and returns False. The row added at the start
' is left in mvarSuelo.
errores:
        getDatosSuelo = False
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_LEVE, "Error FATAL no definido en getDatosSuelo", clave)
    End Function

#End Region

End Class
