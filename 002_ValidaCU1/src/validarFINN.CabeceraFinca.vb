' Parses fixed-width records from a text stream into table rows and validates them field by field:
' a header record becomes a new row of mvarMunicipios and a property record becomes a new row of
' mvarFincas. Each field is pulled with LeeDato, which consumes exactly the requested number of
' characters. Every read must therefore happen in record order, and fields that are not kept are
' still read so the stream stays aligned. Problems go to erroreshtml, either at once or, for minor
' property-record problems, buffered and written only when the record has no serious error.
Partial Public Class validarFINN

    ''' <summary>
    ''' Adds a row to mvarMunicipios and fills it from the header fields in stream order. It returns
    ''' False if the municipality code fails its check or if a runtime error occurs, and in both
    ''' cases the added row stays in the table partly filled. Otherwise it returns True after
    ''' consuming the header.
    ''' </summary>
    Private Function leeCabecera(ByRef sr As System.IO.StreamReader) As Boolean
        Dim Valor As String
        On Error GoTo error_leeCabecera

        ''recarga la tabla de municipios
        mvarMunicipios.Rows.Add()
        Dim LineaMunicipio As Integer
        Dim MensajeMunicipio As String

        ' Index of the row just added. For example, a table that holds 3 rows after Rows.Add gives
        ' index 2.
        LineaMunicipio = mvarMunicipios.Rows.Count - 1
        '' La direccion Territorial
        LeeDato(sr, Valor, 2)
        ' A failed numeric check here only adds a warning, and the value is stored anyway. Because
        ' the municipality is not known yet, this warning is filed under the generic heading.
        If Not EsNumero(Valor, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El código de la Delegación MEH no es válido", "Errores no localizables")
        End If
        mvarMunicipios.Rows(LineaMunicipio).Item("DELEMEH") = Valor
        ''La Gerencia
        LeeDato(sr, Valor, 1)
        If Not EsNumero(Valor, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El código de la Gerencia no es válido", "Errores no localizables")
        End If
        mvarMunicipios.Rows(LineaMunicipio).Item("GERENCIA") = Valor
        ''El municipio
        LeeDato(sr, Valor, 3)
        ' Unlike the other numeric checks, this one passes False as the second argument, and
        ' failure stops header processing.
        If Not EsNumero(Valor, False) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_FATAL, "El código del municipio no es válido. NO se puede continuar el proceso", "Errores MUY GRAVES")
            ' Leaves the stream just past the municipality field, with MUNICIPIO and every later
            ' column unset.
            Return False
        End If
        mvarMunicipios.Rows(LineaMunicipio).Item("MUNICIPIO") = Valor
        ' Heading that groups all later header warnings by municipality code. For example, code
        ' "028" gives "Errores del municipio 028".
        MensajeMunicipio = "Errores del municipio " & Valor

        '     ''la provincia INE
        LeeDato(sr, Valor, 2)
        If Not EsNumero(Valor, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El código de la provincia INE no es válido", MensajeMunicipio)
        End If
        mvarMunicipios.Rows(LineaMunicipio).Item("PROVINCIAINE") = Valor
        ''el municipio INE
        LeeDato(sr, Valor, 3)
        If Not EsNumero(Valor, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El código del municipio INE no es válido", MensajeMunicipio)
        End If
        mvarMunicipios.Rows(LineaMunicipio).Item("MUNICIPIOINE") = Valor
        ''la fecha de la cabecera
        LeeDato(sr, Valor, 8)
        If Not esUnaFecha(Valor, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "La fecha de generación del fichero no es válida", MensajeMunicipio)
        End If
        mvarMunicipios.Rows(LineaMunicipio).Item("FECHA") = Valor
        ''la hora de la cabecera
        LeeDato(sr, Valor, 6)
        ' The time is stored without any validation.
        mvarMunicipios.Rows(LineaMunicipio).Item("HORA") = Valor
        ''la entidad generadora
        LeeDato(sr, Valor, 3)
        If Not EsNumero(Valor, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El código de la entidad generadora no es válido", MensajeMunicipio)
        End If
        mvarMunicipios.Rows(LineaMunicipio).Item("ENTIDADGEN") = Valor
        ''el SOURCEFILE PROCESO/ACTUALIZACION ANUAL
        LeeDato(sr, Valor, 30)
        ' The fields from here to CODENTIDAD are stored as read, untrimmed and unchecked.
        mvarMunicipios.Rows(LineaMunicipio).Item("SOURCEFILE") = Valor
        ''el DESCRIPTION
        LeeDato(sr, Valor, 36)
        mvarMunicipios.Rows(LineaMunicipio).Item("DESC") = Valor
        ''el NOM_FICHERO
        LeeDato(sr, Valor, 21)
        mvarMunicipios.Rows(LineaMunicipio).Item("NOMBREFILE") = Valor
        ''el codigo de la entidad colaboradora que genera el fichero
        LeeDato(sr, Valor, 3)
        mvarMunicipios.Rows(LineaMunicipio).Item("CODENTIDAD") = Valor
        ''el resto de la cabecera (600-Totalregistros)
        LeeDato(sr, Valor, 600)


        ' By this point the twelve stored fields have used 118 characters
        ' (2+1+3+2+3+8+6+3+30+36+21+3), and the next 600 characters have been read and discarded.
        Return True
error_leeCabecera:
        ' Any runtime error in the header ends here with False and no message written to
        ' erroreshtml.
        Return False
    End Function

    ''' <summary>
    ''' Reads the next nCarac characters into Valor and returns True. Callers depend on it advancing
    ''' the stream by exactly that width, because the next field starts wherever this read stops.
    ''' </summary>
    Public Function LeeDato(ByRef sr As System.IO.StreamReader, ByRef Valor As String, ByVal nCarac As Integer) As Boolean
        Dim i As Integer
        Dim registro() As Char
        On Error GoTo Error_LeeDato
        LeeDato = False

        ' At end of stream the function returns False after clearing Valor, so the caller's Valor
        ' is empty. No caller here checks the result, so a truncated file
        ' writes empty text into every remaining column.
        Valor = ""
        If sr.EndOfStream Then Exit Function

        ' Buffer sized to exactly nCarac characters, so nCarac = 5 gives indexes 0 to 4.
        ReDim registro(nCarac - 1)

        ' The count returned by Read is not used. If fewer characters remain, the unfilled slots
        ' keep the default character (U+0000), and Valor still ends up nCarac characters long.
        sr.Read(registro, 0, nCarac)
        ' Builds Valor one character at a time and keeps padding spaces. For example, a width of 5
        ' over "12   " yields "12   ", which is why callers Trim before checks.
        For i = 0 To registro.Length - 1
            Valor = Valor & registro(i).ToString
        Next
        LeeDato = True
        Exit Function
' On a runtime error the result stays False, as set at the start, and Valor holds whatever had
' been appended so far.
Error_LeeDato:

    End Function

    ''' <summary>
    ''' Adds a row to mvarFincas and fills it from the property record. An empty parcel half or an
    ''' empty expediente is reported immediately and marks the record as not correct. All other
    ''' problems are buffered in errores and written only if the record is otherwise correct.
    ''' Returns True only when all fields are read and the record is correct.
    ''' </summary>
    Private Function getDatosFinca(ByRef sr As System.IO.StreamReader) As Boolean
        On Error GoTo Error_getDatosFinca
        Dim Valor As String
        Dim lineamensaje As String
        Dim Mensaje As Object
        Dim errores As CatObjects.Collection
        Dim totCorrecto As Boolean
        Dim totlinea As Integer

        mvarFincas.Rows.Add()
        totlinea = mvarFincas.Rows.Count - 1

        ' Buffer for the minor messages. They are written only at the end, under a heading built
        ' from the expediente and the parcel halves.
        errores = New CatObjects.Collection
        ' Cleared by the empty-field checks on the parcel halves and the expediente. Once cleared,
        ' no buffered message is written and the function returns False.
        totCorrecto = True
        '1 PRIMERA PARTE DEL PARCIAL1

        LeeDato(sr, Valor, 7)
        If Trim(Valor) = "" Then
            ' Logged at once with an explicitly cast level rather than buffered, because this
            ' check is one of those that decide whether the record counts as correct.
            erroreshtml.insertaLinea(CType(20, LEVEL_ERROR), "La PCtastral 1 viene vacia", "Errores MUY GRAVES")
            totCorrecto = False
        End If

        mvarFincas.Rows(totlinea).Item("PCATASTRAL1") = Valor

        LeeDato(sr, Valor, 7)
        If Trim(Valor) = "" Then
            erroreshtml.insertaLinea(CType(20, LEVEL_ERROR), "La PCtastral 2 viene vacia", "Errores MUY GRAVES")
            totCorrecto = False
        End If

        mvarFincas.Rows(totlinea).Item("PCATASTRAL2") = Valor

        '''REFERENCIA BIEN INMUEBLE DE NATURALEZA RUSTICA
        LeeDato(sr, Valor, 40)

        ''El codigo de disctrito censal no es valdo
        LeeDato(sr, Valor, 2)
        ' The check uses the trimmed text, but the untrimmed value is what gets stored. This
        ' pattern repeats for the numeric fields that follow.
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El distrito censal municipal INE no es válido. Valor: " & Valor, "", "")

        End If

        mvarFincas.Rows(totlinea).Item("DISTCENSAL") = Valor
        'El codigo de entidad menor
        LeeDato(sr, Valor, 2)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El código de entidad menor no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("CODENTIDADMENOR") = Valor
        ''Codigo de via publica
        LeeDato(sr, Valor, 5)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El código de vía no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("CODVIA") = Valor
        ''Tipo de vía pública
        LeeDato(sr, Valor, 5)

        mvarFincas.Rows(totlinea).Item("TIPOVIA") = Valor
        ''Nombre de la vía publica
        LeeDato(sr, Valor, 25)

        mvarFincas.Rows(totlinea).Item("NOMVIA") = Valor
        ''El numero de inmueble de la finca
        LeeDato(sr, Valor, 4)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: EL primer número de la vía no es válido. Valor: " & Valor, "", "")
        End If
        mvarFincas.Rows(totlinea).Item("PRNUMEVIA") = Valor
        ''La letra de duplicidad del bien inmueble
        LeeDato(sr, Valor, 1)
        mvarFincas.Rows(totlinea).Item("PRLETRA") = Valor
        ''El numero de inmueble de la finca
        LeeDato(sr, Valor, 4)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El segundo número de la vía no es válido. Valor: " & Valor, "", "")
        End If

        mvarFincas.Rows(totlinea).Item("SENUMVIA") = Valor

        ''La letra de duplicidad del bien inmueble
        LeeDato(sr, Valor, 1)
        mvarFincas.Rows(totlinea).Item("SELETRA") = Valor
        LeeDato(sr, Valor, 5)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El Kilómetro no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("KM") = Valor
        LeeDato(sr, Valor, 4)

        mvarFincas.Rows(totlinea).Item("BLOQUE") = Valor
        'direccion simple 'descripcion textual del dato'''
        LeeDato(sr, Valor, 25)

        mvarFincas.Rows(totlinea).Item("TEXTODIRECCION") = Valor
        LeeDato(sr, Valor, 5)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El distrito censal municipal INE no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("CP") = Valor

        LeeDato(sr, Valor, 7)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Superficie del solar (en metros cuadrados)' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("SUPSOLAR") = Valor


        LeeDato(sr, Valor, 7)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Superficie construida total. Será igual a la suma de las superficies de los elementos constructivos de la finca (incluida la que corresponde imputar de sus porches y terrazas)' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("SUPCONSTRUTOTAL") = Valor


        LeeDato(sr, Valor, 7)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Superficie construida sobre rasante' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("SUPSOBRERA") = Valor


        LeeDato(sr, Valor, 7)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Superficie construida bajo rasante' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("SUPBAJORA") = Valor


        LeeDato(sr, Valor, 7)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Superficie cubierta' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("SUPCUEBIERTA") = Valor


        LeeDato(sr, Valor, 4)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Año de aprobación de la Ponencia de Valores a aplicar (formato AAAA)' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("ANOPONENCIA") = Valor

        LeeDato(sr, Valor, 2)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Código de la forma de Cálculo del Valor Catastral' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("CODIGOFORMA") = Valor


        '1,2,3,A,B,C,N, ,    (868)
        LeeDato(sr, Valor, 1)
        ' Accepts exactly one character from the set 1, 2, 3, A, B, C or N, or a blank, since
        ' Trim(" ") is "".
        If Not (Valor = "1" Or Valor = "2" Or Valor = "3" Or Valor = "A" Or Valor = "B" Or Valor = "C" Or Valor = "N" Or Trim(Valor) = "") Then
            errores.Add("Reg. de finca: El campo: 'Tipo de mmovimiento (1/2/3/A/B/C/N)' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("MODREPARTO") = Valor

        ' These 147 characters are read only to skip them.
        LeeDato(sr, Valor, 147)
        LeeDato(sr, Valor, 1)
        ' The single character just read is overwritten, so HAYFXCU1 is always "S" whatever the
        ' file contains.
        Valor = "S"
        mvarFincas.Rows(totlinea).Item("HAYFXCU1") = Valor

        ' Stored without checks, including its trailing padding.
        LeeDato(sr, Valor, 200)

        mvarFincas.Rows(totlinea).Item("DESCALTERACION") = Valor
        '43 CTIPMOV

        LeeDato(sr, Valor, 1)
        ' Same single-character pattern as above, with the allowed set A, B, M, I, R or blank.
        If Not (Valor = "A" Or Valor = "B" Or Valor = "M" Or Valor = "I" Or Valor = "R" Or Trim(Valor) = "") Then
            errores.Add("Reg. de finca: El campo: 'Tipo de mmovimiento (A/B/M/I/R)' no es válido. Valor: " & Valor, "", "")

        End If

        mvarFincas.Rows(totlinea).Item("TIPOMOV") = Valor
        LeeDato(sr, Valor, 4)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Año del Expediente administrativo catastral (de la G.T. o la E.C.) origen de la variación (formato AAAA)' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("ANOEXP") = Valor


        '50 EXPCATASTRAL
        LeeDato(sr, Valor, 13)
        If Trim(Valor) = "" Then
            ' The message names the parcel from the two halves already stored in this row, so
            ' those halves must be written before this point.
            erroreshtml.insertaLinea(CType(77, LEVEL_ERROR), "El expediente de la finca " & mvarFincas.Rows(totlinea).Item("PCATASTRAL1") & " " & mvarFincas.Rows(totlinea).Item("PCATASTRAL2") & " viene vacio", "Errores MUY GRAVES")
            totCorrecto = False

        End If
        ' This is the one field stored trimmed. The trimmed value is reused in the warning heading
        ' at the end.
        mvarFincas.Rows(totlinea).Item("EXPCATASTRAL") = Trim(Valor)
        LeeDato(sr, Valor, 3)

        If Not EsNumero(Trim(Valor), True) Then

            errores.Add("Reg. de finca: El campo: 'Código de la entidad colaboradora origen del expediente, según codificación establecida por la GT. Figurará 9** (donde ** es codigo de gerencia) si el movimiento corresponde a un expediente catastral generado por la Gerencia Territorial de la DGC.' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("CODENTIORIGEN") = Valor
        LeeDato(sr, Valor, 1)
        ' Allowed values are S, N, P or blank.
        If Not (Valor = "S" Or Valor = "N" Or Valor = "P" Or Trim(Valor) = "") Then


            errores.Add("Reg. de suelo: El campo: 'Existencia de declaración de alteración catastral' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("HAYALTERACION") = Valor

        LeeDato(sr, Valor, 4)

        mvarFincas.Rows(totlinea).Item("MOTIVOMOD") = Valor


        LeeDato(sr, Valor, 8)
        ' The date checks for the movement and the alteration pass False as the second argument,
        ' while the payment date below passes True.
        If Not esUnaFecha(Trim(Valor), False) Then
            errores.Add("Reg. de finca: El campo: 'Fecha del movimiento (formato AAAAMMDD)' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("FECHAMOV") = Valor

        ' Six characters between the two dates are skipped.
        LeeDato(sr, Valor, 6)
        LeeDato(sr, Valor, 8)

        If Not esUnaFecha(Trim(Valor), False) Then
            errores.Add("Reg. de finca: El campo: 'Fecha de la alteración catastral, utilizada en las alteraciones producidas con el expediente que se comunica (formato AAAAMMDD)' no es válido. Valor: " & Valor, "", "")

        End If

        mvarFincas.Rows(totlinea).Item("FECHAALTERACION") = Valor
        LeeDato(sr, Valor, 13)
        mvarFincas.Rows(totlinea).Item("NUMAUTOLIQ") = Valor


        LeeDato(sr, Valor, 7)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Importe ingresado' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("IMPORTE") = Valor


        LeeDato(sr, Valor, 8)
        ' A value that is not a date is still accepted if it is numeric and zero. For example,
        ' "00000000" gives no message, "12345678" gets one through the CLng branch, and "ABCDEFGH"
        ' gets one through the Else branch.
        If Not esUnaFecha(Trim(Valor), True) Then
            If EsNumero(Trim(Valor), True) Then
                If CLng(Valor) <> 0 Then
                    errores.Add("Reg. de finca: El campo: 'Fecha del ingreso (formato AAAAMMDD)' no es válido. Valor: " & Valor, "", "")

                End If
            Else
                errores.Add("Reg. de finca: El campo: 'Fecha del ingreso (formato AAAAMMDD)' no es válido. Valor: " & Valor, "", "")

            End If
        End If
        mvarFincas.Rows(totlinea).Item("FECHAINGRESO") = Valor

        LeeDato(sr, Valor, 4)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Código de la entidad bancaria en la que se efectúa el ingreso.' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("BANCOENTIDAD") = Valor


        LeeDato(sr, Valor, 4)
        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Código de sucursal en la que se efectúa el ingreso.' no es válido. Valor: " & Valor, "", "")

        End If
        mvarFincas.Rows(totlinea).Item("BANCOSUCURSAL") = Valor

        ' The holder fields from here to APELLNOMBRE are stored unchecked.
        LeeDato(sr, Valor, 8)
        mvarFincas.Rows(totlinea).Item("NIFTITULAR") = Valor
        '83 CCONTROLDIG

        LeeDato(sr, Valor, 1)
        mvarFincas.Rows(totlinea).Item("CARACCONTROL") = Valor
        '84 APELLNOMBRE
        LeeDato(sr, Valor, 60)

        mvarFincas.Rows(totlinea).Item("APELLNOMBRE") = Valor

        ' Six-character count of affected units, checked as numeric after trimming.
        LeeDato(sr, Valor, 6)

        If Not EsNumero(Trim(Valor), True) Then
            errores.Add("Reg. de finca: El campo: 'Número de unidades urbanas afectadas por el expediente' no es válido. Valor: " & Valor, "", "")

        End If

        mvarFincas.Rows(totlinea).Item("NUMUNIDADES") = Valor

        ' The last 27 characters of the record are read and discarded so the next record starts
        ' aligned.
        LeeDato(sr, Valor, 27)


        ''los errores
        If Not totCorrecto Then

            ' Leaves with the implicit result False. The row stays in mvarFincas, and the buffered
            ' minor messages are discarded without being written.
            Exit Function
        Else
            ' Heading built from the expediente and the parcel halves. For example, "123" with
            ' "1234567" and "ABCDEFG" gives "123-1234567ABCDEFG".
            lineamensaje = Trim(mvarFincas.Rows(totlinea).Item("EXPCATASTRAL")) & "-" & mvarFincas.Rows(totlinea).Item("PCATASTRAL1") & mvarFincas.Rows(totlinea).Item("PCATASTRAL2")
            For Each Mensaje In errores
                ' Every buffered message is written at the warning level under that heading.
                erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, Mensaje, lineamensaje)

            Next
            errores = Nothing
            getDatosFinca = True
        End If

        Exit Function
Error_getDatosFinca:
        ' A runtime error returns False. The log line uses lineamensaje, which is assigned only in
        ' the success branch, so errors raised earlier carry an unset heading.
        getDatosFinca = False
        erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_LEVE, "Error FATAL no definido en getDatosFinca", lineamensaje)


    End Function

End Class
