Option Strict Off
Option Explicit On

Imports CatObjects
Imports System.IO


Partial Public Class validarFINN


#Region "Carga de registros (fincas y cargos)"

    ''' <summary>
    ''' Reads one charge record from sr field by field, fills a new row of mvarCargos, and files the
    ''' field errors under the case file of the matching property. The fields are read in sequence
    ''' from the fixed-width record. Every read, including those whose value is thrown away, must
    ''' keep its width so the following fields line up.
    ''' </summary>
    Private Function getDatosCargo(ByRef sr As StreamReader) As Boolean
        On Error GoTo ErrorHandler
        Dim strXXX As String
        Dim lcError As Object
        Dim col As New CatObjects.Collection
        Dim fila As Integer

        ' The row is added before any field is read and stays in mvarCargos even when no property
        ' matches or the error handler is reached.
        mvarCargos.Rows.Add()
        fila = mvarCargos.Rows.Count - 1

        Call LeeDato(sr, strXXX, 7)

        ' Empty parcel parts go straight to erroreshtml rather than into col. Messages in col are
        ' only written once a matching property is found, and an empty key prevents that match.
        If modCadenas.Trim(strXXX) = "" Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.ER_188, "Un reg. de cargos viene con la PCtastral 1 vacia", "Errores MUY GRAVES")
        End If
        ' The value is stored even when blank, so the key check further down sees the same text
        ' that was reported.
        mvarCargos.Rows(fila)("PCATASTRAL1") = strXXX

        Call LeeDato(sr, strXXX, 7)
        If modCadenas.Trim(strXXX) = "" Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.ER_188, "Un reg. de cargos viene con la PCtastral 2 vacia", "Errores MUY GRAVES")
        End If
        mvarCargos.Rows(fila)("PCATASTRAL2") = strXXX

        '7.21 Número secuencial del bien inmueble fiscal (Número de Cargo) dentro de la parcela catastral -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            ' Queued messages end in ":" plus the error code padded to three digits, and the loop
            ' at the end splits on those fixed positions. A code above 999 would give more than
            ' three digits, and only its last three would be read back.
            col.Add("Reg. Cargos: El campo: 'Número secuencial del bien inmueble fiscal (Número de Cargo) dentro de la parcela catastral' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarCargos.Rows(fila)("NUMORDEN") = strXXX

        '7.22 Subnumerador del cargo (utilizado sólo en Cargos provisionales) -1-
        Call LeeDato(sr, strXXX, 1)

        '7.23 Fracción de la propiedad fiscal (en caso de recibo separado; valores posibles 1 a 4, según lo información que figure en el título) -1-
        Call LeeDato(sr, strXXX, 1)

        '7.24 Número Fijo del Bien Inmueble (asignado por la Gerencia Territorial) -8-
        Call LeeDato(sr, strXXX, 8)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Número Fijo del Bien Inmueble (asignado por la Gerencia Territorial)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarCargos.Rows(fila)("NUMEROFIJO") = strXXX

        '7.25 Dígito de Control del Número Fijo del Bien Inmueble  (asignado por la Gerencia Territorial) -1-
        Call LeeDato(sr, strXXX, 1)
        '7.26 Coeficiente de participación (en caso de recibo separado, expresado con tres enteros y dos decimales) -5-
        Call LeeDato(sr, strXXX, 5)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Coeficiente de participación (en caso de recibo separado, expresado con tres enteros y dos decimales)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.27 Clave del Tributo -20-
        Call LeeDato(sr, strXXX, 20)

        '7.28 Distrito censal municipal (INE), en caso de existir -2-
        Call LeeDato(sr, strXXX, 2)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Distrito censal municipal (INE), en caso de existir' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.29  Sección censal (INE), en caso de existir -2-
        Call LeeDato(sr, strXXX, 2)

        '7.30  Indicador de dirección no estructurada -1-
        Call LeeDato(sr, strXXX, 5)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Código de vía pública asignado por la DGC' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarCargos.Rows(fila)("CODVIA") = strXXX
        '7.31  Calificador de la vía -5-
        Call LeeDato(sr, strXXX, 5)

        '7.32 Nombre de la vía -25-
        Call LeeDato(sr, strXXX, 25)
        mvarCargos.Rows(fila)("NOMBREVIA") = strXXX
        '7.33 Primer número de la vía  -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Primer número de la vía' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.34 Primera letra del segundo número de la vía -1-
        Call LeeDato(sr, strXXX, 1)
        '7.35 Segundo número en la vía -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Segundo número en la vía' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.36 Primera letra del kilómetro del bien inmueble -1-
        Call LeeDato(sr, strXXX, 1)
        '7.37 Kilómetro (expresado con tres enteros y dos decimales) -5-
        Call LeeDato(sr, strXXX, 5)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Kilómetro (expresado con tres enteros y dos decimales)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.38 Bloque -4-
        Call LeeDato(sr, strXXX, 4)
        '7.39 Esacalera -25-
        Call LeeDato(sr, strXXX, 25)
        '7.40 Planta -5-
        Call LeeDato(sr, strXXX, 5)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Código postal' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.41 Puerta  -3-
        Call LeeDato(sr, strXXX, 2)
        '7.42 Coordenada X (en metros) -3-
        Call LeeDato(sr, strXXX, 3)
        '7.43 Coordenada Y (en metros) -8-
        Call LeeDato(sr, strXXX, 3)
        '7.44 Indicador del tipo de Referencia Catastral (urbano/rústico) -8-
        Call LeeDato(sr, strXXX, 8)
        '7.45 Carácter de control de la referencia catastral -1-
        Call LeeDato(sr, strXXX, 1)
        '7.46 -Personalidad (F/J/E)-:
        '   F. Física
        '   J. Jurídica
        '   E. Entidad
        Call LeeDato(sr, strXXX, 1)
        ' Personalidad must be exactly F, J or E, and a blank fails. The S/N indicator and the
        ' property-type indicator further down do accept a blank.
        If strXXX <> "F" And strXXX <> "J" And strXXX <> "E" Then
            col.Add("Reg. Cargos: El campo: 'Personalidad (F/J/E)' contiene un valor no válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.47 Primer apellido, segundo apellido y nombre, o razón social 60 
        Call LeeDato(sr, strXXX, 60)
        ' A blank name is reported with ER_058 rather than the generic syntax code.
        If modCadenas.Trim(strXXX) = "" Then
            col.Add("Reg. Cargos: El campo: 'Primer apellido, segundo apellido y nombre, o razón social' contiene un valor no válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_058.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.48 Número de componentes, en caso de comunidad de bienes de hecho -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Número de componentes, en caso de comunidad de bienes de hecho' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.49 Código interno de carga en la Gerencia Territorial (asignado por la Gerencia Territorial) -20-
        Call LeeDato(sr, strXXX, 20)
        '7.50 Código de la Delegación del MEH -2-
        Call LeeDato(sr, strXXX, 2)
        ' gerenciaValida is only called with the CLng value once the numeric check has passed.
        ' Both kinds of failure report ER_059.
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Código de la Delegación del MEH' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_059.ToString.PadLeft(3, "0"), "", "")
        Else
            If Not gerenciaValida(CLng(strXXX)) Then
                col.Add("Reg. Cargos: El campo: 'Código de la Delegación del MEH' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_059.ToString.PadLeft(3, "0"), "", "")
            End If
        End If
        '7.51 Código del Municipio (DGC) -3-
        '7.52 Código de la Provincia (INE) -2-
        '7.53 Código del Municipio (INE) -3-
        Call LeeDato(sr, strXXX, 3)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Código del Municipio (DGC)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        ' The municipality code is stored whether or not it passed the numeric check.
        mvarCargos.Rows(fila)("MUNFISCAL") = strXXX
        Call LeeDato(sr, strXXX, 2)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Código de la Provincia (INE)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        Call LeeDato(sr, strXXX, 3)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Código del Municipio (INE)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '
        ' 7.54 Código de vía pública asignado por la DGC -5-
        Call LeeDato(sr, strXXX, 5)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Código de vía pública asignado por la DGC' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If

        '7.55 Calificador de la vía -5-
        Call LeeDato(sr, strXXX, 5)
        '7.56 Nombre de la vía -25-
        Call LeeDato(sr, strXXX, 25)
        '7.57 Primer número de la vía -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Primer número en la vía' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.58 Primera letra del segundo número de la vía -1-
        Call LeeDato(sr, strXXX, 1)
        '7.59 Segundo número de la vía -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Segundo número en la vía' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.60 Primera letra del kilómetro -1-
        Call LeeDato(sr, strXXX, 1)
        '7.61 Kilómetro -5-
        Call LeeDato(sr, strXXX, 5)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Kilómetro (expresado con tres enteros y dos decimales)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.62 Bloque -4-
        Call LeeDato(sr, strXXX, 4)
        '7.63 Escalera -25-
        Call LeeDato(sr, strXXX, 25)
        '7.64 Planta -2-
        Call LeeDato(sr, strXXX, 2)
        '7.65 Puerta -3-
        Call LeeDato(sr, strXXX, 3)
        '7.66 Complemento de dirección -3-
        Call LeeDato(sr, strXXX, 3)
        '7.67 Código postal -5-
        Call LeeDato(sr, strXXX, 5)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Código Postal' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.68 Apartado de correos -5-
        Call LeeDato(sr, strXXX, 5)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Apartado de Correos' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.69 Estado temporal de domiciliación (reservado para su uso por la Gerencia Territorial) -25-
        Call LeeDato(sr, strXXX, 25)
        '7.70 Provincia (obligatorio si no existe el núcleo de población) -25-
        Call LeeDato(sr, strXXX, 25)
        '7.71 provincia(obligatorio si no existe el núcleo de población) -25-
        Call LeeDato(sr, strXXX, 25)
        mvarCargos.Rows(fila)("NOMBREMUN") = strXXX
        '7.72 Año del Valor Catastral y la Base Liquidable   -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Año del Valor Catastral y la Base Liquidable' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.73 Valor Catastral expresado en céntimos de euro   -12-
        Call LeeDato(sr, strXXX, 12)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Valor Catastral expresado en céntimos de euro' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.74 Valor Catastral del Suelo expresado en céntimos de euro   -12-
        Call LeeDato(sr, strXXX, 12)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Valor Catastral del Suelo expresado en céntimos de euro' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.75 Valor Catastral de la Construcción expresado en céntimos de euro   -12-
        Call LeeDato(sr, strXXX, 12)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Valor Catastral de la Construcción expresado en céntimos de euro' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.76 Base Liquidable expresada en céntimos de euro    -12-
        Call LeeDato(sr, strXXX, 12)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Base Liquidable expresada en céntimos de euro' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.77 Información causal -1-
        Call LeeDato(sr, strXXX, 1)
        '7.78 Año de la última revisión o modificación de valores   -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Año de la última revisión o modificación de valores' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.79 Año de la última notificación de nuevo valor   -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Año de la última notificación de nuevo valor' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.80 Número de la última notificación de nuevo valor   -6-
        Call LeeDato(sr, strXXX, 6)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Número de la última notificación de nuevo valor' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.81 Superficie del elemento o elementos constructivos asociados al cargo, en el caso de procedimientos de valoración basados en la superficie de dichos elementos (en metros cuadrados)   -7-
        Call LeeDato(sr, strXXX, 7)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Superficie del elemento o elementos constructivos asociados al cargo, en el caso de procedimientos de valoración basados en la superficie de dichos elementos (en metros cuadrados)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.82 Superficie del elemento o elementos de suelo asociados al cargo, en el caso de procedimientos de valoración de solares (en metros cuadrados) -7-
        Call LeeDato(sr, strXXX, 7)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Superficie del elemento o elementos de suelo asociados al cargo, en el caso de procedimientos de valoración de solares (en metros cuadrados)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.83 Coeficiente de propiedad respecto a la finca (expresado con tres enteros y cuatro decimales)  -7-
        Call LeeDato(sr, strXXX, 7)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Coeficiente de propiedad respecto a la finca (expresado con tres enteros y cuatro decimales)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        Else
            ' PARTICIPACION is the only column written only when its check passes. An invalid
            ' value leaves the column at its default, while the other stored columns take the raw
            ' text even when it fails validation.
            mvarCargos.Rows(fila)("PARTICIPACION") = strXXX
        End If
        '7.84 Indicador de aplicación de valoración según precio máximo de fijación administrativa (S/N). Cuando es “S”, el valor catastral se hace coincidir con dicho precio, y no procede informar desglose de valores de suelo y construcción (Artº. 3 de la Orden HAP/364/2015, de 11 de marzo)
        Call LeeDato(sr, strXXX, 1)
        ' A blank passes this check; any other value besides S or N is queued as a syntax error.
        If strXXX <> "S" And strXXX <> "N" And modCadenas.Trim(strXXX) <> "" Then
            col.Add("Reg. Cargos: El campo: 'Indicador de aplicación de valoración según precio máximo de fijación administrativa (S/N). Cuando es 'S', el valor catastral se hace coincidir con dicho precio, y no procede informar desglose de valores de suelo y construcción' contiene un valor no válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarCargos.Rows(fila)("VALORACIONPM") = strXXX

        '7.85 Año de finalización de la valoración según precio máximo de fijación administrativa (formato AAAA) -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Año de finalización de la valoración según precio máximo de fijación administrativa (formato AAAA)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarCargos.Rows(fila)("ANNOPM") = strXXX

        '7.86 Indicador del tipo de propiedad de la unidad fiscal (T/S/C/V/I/N):
        'Este campo se informará tanto para fincas urbanas como para fincas rústicas,
        '      indicándose un valor de acuerdo con lo siguiente:
        '	 T: El objeto del gravamen es el suelo y construcciones.
        '	 S: El objeto del gravamen es sólo el suelo.
        '	 C: El objeto del gravamen es sólo la construcción en vuelo o subsuelo.
        '	 V: Vuelo sin construcción (artículo 77.3 del TRLRHL).
        '	 I: El objeto del gravamen es instalaciones de aprovechamientos eléctricos
        '     (capítulo XII del Tftulo I, Sección Primera, de la Ley 39/1988), o instalaciones de ferrocarril
        '     (apartado cuatro del artículo 62 de la Ley 39/1988).
        '	 N: Cargos de cuota cero (cuotas de cálculo cero o cuyo importe en euros es
        '     inferior a seis) recargo de apremio, y sanción, recibos de contribuyente sin
        '     domiciliación y con cuota superior a 6,00 euros, y recibos separados de
        '     menos del 0%.
        '7.86 Indicador del tipo de propiedad de la unidad fiscal (T/S/C/V/I/N) -1-
        Call LeeDato(sr, strXXX, 1)
        ' A blank passes here as well, and wrong values are reported with ER_072 instead of the
        ' generic syntax code.
        If strXXX <> "T" And strXXX <> "S" And strXXX <> "C" And strXXX <> "V" And strXXX <> "I" And strXXX <> "N" And modCadenas.Trim(strXXX) <> "" Then
            col.Add("Reg. Cargos: El campo: 'Indicador del tipo de propiedad de la unidad fiscal (T/S/C/V/I/N)' contiene un valor no válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_072.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.87 Coeficiente de derechos expresado con once enteros y dos decimales -12-
        Call LeeDato(sr, strXXX, 12)
        '7.88 Tipo de movimiento (A/B/M):
        'Los valores posibles son: A Alta.
        '       B Baja
        '       M Modificación            -1-
        Call LeeDato(sr, strXXX, 1)
        ' The movement type has no blank allowance and is reported with ER_096.
        If strXXX <> "A" And strXXX <> "B" And strXXX <> "M" Then
            col.Add("Reg. Cargos: El campo: 'Tipo de mmovimiento (A/B/M)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_096.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarCargos.Rows(fila)("TIPOMOV") = strXXX
        '7.89 Año del Expediente administrativo catastral (de la G.T. o la E.C.)
        'origen de la variación. Deberá coincidir con el especificado en el registro
        'de finca.  -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Año del Expediente administrativo catastral (de la G.T. o la E.C.) origen de la variación. Deberá coincidir con el especificado en el registro de finca.' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If

        '7.90 Número del Expediente Administrativo Catastral (de la G.T. o la E.C.) origen de la variación. Deberá coincidir con el indicado en el registro de finca -13-
        Call LeeDato(sr, strXXX, 13)
        ' An empty case number is reported straight away, like the empty parcel parts, because it
        ' makes the property lookup below fail and the queued errors would never be shown.
        If modCadenas.Trim(strXXX) = "" Then
            ' The message takes the parcel parts from the row, which were stored at the start of
            ' the record.
            erroreshtml.insertaLinea(General.LEVEL_ERROR.ER_077, "El expediente de la finca " & mvarCargos.Rows(fila)("PCATASTRAL1") & " " & mvarCargos.Rows(fila)("PCATASTRAL2") & " viene vacio", "Errores MUY GRAVES")
        End If
        mvarCargos.Rows(fila)("EXPCATASTRAL") = strXXX
        '7.91 Ejercicio de entrada en padrón del movimiento -4-
        Call LeeDato(sr, strXXX, 4)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Ejercicio de entrada en padrón del movimiento' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.92 Código de la entidad colaboradora origen del expediente, según codificación establecida por la GT. Figurará 999 si el movimiento corresponde a un expediente catastral generado por la Gerencia Territorial de la DGC. -3-
        'Valores posibles: 001 399
        '   999 001: Cuartel General de la Dirección General del Catastro
        '    (CGC)000: Actuaciones oficiosas de la Gerencia Territorial: 400 no válido 999 Gerencia Territorial
        ' Movimiento origen en el fichero: 0 Extracto de registro fiscal: 1Alteraciones por documentación
        ' remitida por la entidad colaboradora: 2
        ' Alteraciones catastrales:
        '       3A
        Call LeeDato(sr, strXXX, 3)
        If Not EsNumero(strXXX, True) Then
            col.Add("Reg. Cargos: El campo: 'Código de la entidad colaboradora origen del expediente, según codificación establecida por la GT. Figurará 999 si el movimiento corresponde a un expediente catastral generado por la Gerencia Territorial de la DGC.' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If

        '7.93 Fecha de la alteración catastral físico/económica, utilizada en las
        'alteraciones producidas con el expediente que se comunica en el registro de
        'finca (formato AAAAMMDD) -8-
        Call LeeDato(sr, strXXX, 8)
        If Not esUnaFecha(strXXX, False) Then
            col.Add("Reg. Cargos: El campo: 'Fecha de la alteración catastral físico/económica, utilizada en las alteraciones producidas con el expediente que se comunica en el registro de finca (formato AAAAMMDD)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        mvarCargos.Rows(fila)("FECHA") = strXXX
        '7.94 Fecha de la alteración catastral jurídica, utilizada en las alteraciones producidas con el expediente que se comunica en el registro de finca (formato AAAAMMDD) -8-
        Call LeeDato(sr, strXXX, 8)
        If Not esUnaFecha(strXXX, False) Then
            col.Add("Reg. Cargos: El campo: 'Fecha de la alteración catastral jurídica, utilizada en las alteraciones producidas con el expediente que se comunica en el registro de finca (formato AAAAMMDD)' no es válido." & " Valor: " & strXXX & ":" & ListaDeErrores.ER_Sintaxis.ToString.PadLeft(3, "0"), "", "")
        End If
        '7.95 Datos declaratorios DEL307 codificados mediante columnas y valores según documento adjunto 1 de las especificaciones T 146
        Call LeeDato(sr, strXXX, 145)
        Dim filas() As DataRow
        ' The filter is built as text, so single quotes in the keys are doubled to keep the
        ' expression valid. Only the case number is trimmed here, so mvarFincas must hold the
        ' parcel parts exactly as read and the case number trimmed, or no row will match.
        filas = mvarFincas.Select("PCATASTRAL1 = '" & CStr(mvarCargos.Rows(fila)("PCATASTRAL1") & "").Replace("'", "''") & "' AND PCATASTRAL2 = '" & CStr(mvarCargos.Rows(fila)("PCATASTRAL2") & "").Replace("'", "''") & "' AND EXPCATASTRAL = '" & (modCadenas.Trim(mvarCargos.Rows(fila)("EXPCATASTRAL")) & "").Replace("'", "''") & "'")
        ' Without a matching property, the queued field errors in col are dropped, because there
        ' is no case file to file them under. ER_078 is raised only when all three keys are
        ' non-empty, so a blank key already reported above is not reported twice.
        If filas.Length = 0 Then
            If modCadenas.Trim(mvarCargos.Rows(fila)("EXPCATASTRAL")) <> "" And modCadenas.Trim(mvarCargos.Rows(fila)("PCATASTRAL1")) <> "" And modCadenas.Trim(mvarCargos.Rows(fila)("PCATASTRAL2")) <> "" Then
                erroreshtml.insertaLinea(General.LEVEL_ERROR.ER_078, "Hay un registro de Cargo que no está asociado a ninguna finca", "Registros sin asociacion")
            End If
            Exit Function
        End If


        Dim nombreFichero As String
        ' The case-file name is the trimmed case number, a dash and both parcel parts joined. For
        ' example "E1", "1111111" and "2222222" give "E1-11111112222222".
        nombreFichero = modCadenas.Trim(filas(0)("EXPCATASTRAL")) & "-" & filas(0)("PCATASTRAL1") & filas(0)("PCATASTRAL2")
        For Each lcError In col
            Dim mensaje As String
            Dim cod As Integer
            ' Each col entry has the form "message:ER_xxx", so the text is cut at the last colon to
            ' leave the message, and the ListaDeErrores member named after it gives the code. For
            ' example "... Valor: 12A:ER_Sintaxis" gives message "... Valor: 12A" and code 1.
            mensaje = modCadenas.Trim(modCadenas.Left(lcError, InStrRev(lcError, ":") - 1))
            cod = [Enum].Parse(GetType(ListaDeErrores), modCadenas.Mid(lcError, InStrRev(lcError, ":") + 1))
            erroreshtml.insertaLinea(cod, mensaje, nombreFichero)
        Next
        col = Nothing
        getDatosCargo = True
        ' Leaving here keeps the normal path from running into the error handler below.
        Exit Function
' Any runtime error in the record, such as a missing column in either table, ends up here as one
' LEVEL_LEVE line. If the error comes before the property is matched, nombreFichero is still
' empty.
ErrorHandler:
        erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_LEVE, "Error FATAL no definido en getDatosCargo: ", nombreFichero)
    End Function

#End Region


End Class
