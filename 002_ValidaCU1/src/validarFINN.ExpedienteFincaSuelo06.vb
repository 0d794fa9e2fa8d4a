Option Strict Off
Option Explicit On

Imports System.IO
Imports CatObjects
Imports GeoAPI.Geometries
Imports Proj4Net
Imports Proj4Net.Datum
Imports ValidaCU1.General

Partial Public Class validarFINN

    ''' <summary>
    ''' Reads one header record field by field and writes each invalid field as a warning under
    ''' "Expedientes erroneneos". Invalid content never makes it return False; only a runtime error
    ''' does, such as a failed read. In that case the remaining reads are skipped and the stream is
    ''' left partway through the record.
    ''' </summary>
    Private Function getDatosExpAdministrativo(ByRef sr As StreamReader) As Boolean
        Dim d As String
        On Error GoTo error_Renamed

        ' A.1 Año del expediente administrativo catastral, de la entidad colaboradora origen.
        LeeDato(sr, d, 4)
        ' Every LeeDato call, including those whose value is thrown away, must stay in this order
        ' and at this width. Dropping or resizing one shifts every later field onto the wrong
        ' characters.
        If Not (esUnaFecha(Trim(d), False)) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Año del expediente administrativo catastral, de la entidad colaboradora origen de la variación (formato AAAA). En caso de empresas, se consignará el ejercicio del expediente de la Gerencia.' no es válido/a", "Expedientes erroneneos")
        End If

        ' A.2 Referencia del expediente administrativo origen de la variación.
        LeeDato(sr, d, 13)
        If Trim(d) = "" Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Referencia del expediente administrativo origen de la variación. En caso de empresas, se consignará el expediente de la Gerencia.' no es válido/a", "Expedientes erroneneos")
        End If

        ' A.3 Código de la entidad colaboradora origen del expediente.
        LeeDato(sr, d, 3)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Código de la entidad colaboradora origen del expediente según codificación establecida por la DGC. En caso de empresas, se consignará 999 como código de la Gerencia.' no es válido/a", "Expedientes erroneneos")
        End If

        ' A.4 Tipo de Intercambio.
        LeeDato(sr, d, 1)
        ' The comparisons are case sensitive, so a lower-case "f" is reported as invalid.
        If d <> "F" And d <> "V" And d <> "R" Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Tipo de Intercambio: F: Intercambio basado en estados finales, V: Intercambio de variaciones, R: Sólo información de registro.' no es válido/a", "Expedientes erroneneos")
        End If

        ' A.5 Tipo de expediente.
        LeeDato(sr, d, 4)
        If Not (expValido(d)) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Tipo de expediente.' no es válido/a", "Expedientes erroneneos")
        End If

        ' A.6 Caso de existir, año del expediente administrativo de la Gerencia origen de la variación.
        LeeDato(sr, d, 4)
        If Not (EsNumero(d, True)) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Caso de existir, año del expediente administrativo de la Gerencia origen de la variación (formato AAAA)' no es válido/a", "Expedientes erroneneos")
        End If

        ' This field is read only to keep the position in step with the layout; it is not checked.
        LeeDato(sr, d, 8)

        ' A.7 Fecha de la alteración catastral.
        LeeDato(sr, d, 8)
        If Not (esUnaFecha(Trim(d), False)) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Fecha de la alteración catastral (formato AAAAMMDD). A partir de ella y el tipo de movimiento se calcularán los efectos catastro.' no es válido/a", "Expedientes erroneneos")
        End If

        ' A.8 Fecha en que se ha producido la alteración física de una parcela o finca mediante el intercambio de registros.
        LeeDato(sr, d, 8)
        If Not (esUnaFecha(Trim(d), False)) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Fecha física del movimiento (formato AAAAMMDD)' no es válido/a", "Expedientes erroneneos")
        End If

        ' A.9 Hora física en que se ha producido el movimiento.
        LeeDato(sr, d, 6)
        If Not (EsNumero(d, True)) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Hora física del movimiento (formato HHMMSS)' no es válido/a", "Expedientes erroneneos")
        End If

        ' A.10 Existencia de declaración de alteración catastral (Mod. 901).
        LeeDato(sr, d, 1)
        If d <> "S" And d <> "N" And d <> "P" Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Existencia de declaración de alteración catastral (Mod. 901) S/N/P (P presentada vía PADECA)' no es válido/a", "Expedientes erroneneos")
        End If

        ' A.11 Si existe declaración alteración catastral, documento origen de la alteración.
        Dim declaracion As String = d
        LeeDato(sr, d, 1)
        If declaracion <> "N" And d <> "P" And d <> "R" Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Documento origen de la alteración (Público P, Privado R)' no es válido/a", "Expedientes erroneneos")
        End If

        ' A.12 Notas marginales.
        LeeDato(sr, d, NUM_MAX_ERRORES)
        LeeDato(sr, d, 19)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Número de protocolo notarial incluyendo código de notaría (Notaría:   código provincia 2 dígitos, código población 4 dígitos, código Notaria 3 dígitos; Protocolo: año 4 dígitos, protocolo 6 dígitos).' no es válido/a", "Expedientes erroneneos")
        End If

        LeeDato(sr, d, 2)

        ' W.2 Identificación del presentador del expediente.
        LeeDato(sr, d, 9)
        If Trim(d) = "" Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'NIF del presentador del expediente' no es válido/a", "Expedientes erroneneos")
        End If

        ' W.3 Primer apellido, segundo apellido, y nombre o razón social del presentador del expediente.
        LeeDato(sr, d, 60)
        If Trim(d) = "" Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Primer apellido, segundo apellido, y nombre, o razón social' no es válido/a", "Expedientes erroneneos")
        End If

        LeeDato(sr, d, 2)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Código de Provincia (INE)' no es válido/a", "Expedientes erroneneos")
        End If

        LeeDato(sr, d, 25)

        LeeDato(sr, d, 3)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Código del Municipio (DGC)' no es válido/a", "Expedientes erroneneos")
        End If

        LeeDato(sr, d, 3)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Código de Municipio (INE). Excluido el último dígito de control' no es válido/a", "Expedientes erroneneos")
        End If

        LeeDato(sr, d, 40)
        LeeDato(sr, d, 30)

        ' W.14 Código de vía pública (según DGC).
        LeeDato(sr, d, 5)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Código de vía pública (DGC)' no es válido/a", "Expedientes erroneneos")
        End If

        LeeDato(sr, d, 5)
        LeeDato(sr, d, 25)

        LeeDato(sr, d, 4)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Primer número de policía ' no es válido/a", "Expedientes erroneneos")
        End If

        LeeDato(sr, d, 1)
        LeeDato(sr, d, 4)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Segundo número de policía' no es válido/a", "Expedientes erroneneos")
        End If

        LeeDato(sr, d, 1)
        LeeDato(sr, d, 5)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Kilómetro (expresado con tres enteros y dos decimales)' no es válido/a", "Expedientes erroneneos")
        End If

        LeeDato(sr, d, 4)
        LeeDato(sr, d, 2)
        LeeDato(sr, d, 3)
        LeeDato(sr, d, 3)
        LeeDato(sr, d, 25)
        LeeDato(sr, d, 5)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Código Postal' no es válido/a", "Expedientes erroneneos")
        End If

        LeeDato(sr, d, 5)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Apartado de Correos' no es válido/a", "Expedientes erroneneos")
        End If


        LeeDato(sr, d, 8)
        If Not (esUnaFecha(Trim(d), False)) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Fecha de registro del expediente' no es válido/a", "Expedientes erroneneos")
        End If

        ' These two unchecked reads consume the rest of the record, so the next read starts at the
        ' following record.
        LeeDato(sr, d, 200)
        LeeDato(sr, d, 389)

        On Error GoTo 0
        Return True

error_Renamed:
        Return False
    End Function

    Private Function expValido(ByVal Expediente As String) As Boolean

    End Function

    ''' <summary>
    ''' Reads one property record. Unlike the header, the identifying fields at the start are
    ''' reported at once under "Errores MUY GRAVES". The address, plot and surface fields are only
    ''' collected in ListaAvisos. They are written out only if the parcel reference is accepted.
    ''' </summary>
    Private Function getDatosFinca06(ByRef sr As StreamReader) As Boolean

        On Error GoTo error_Renamed
        Dim d As String
        'Variable para datos no válidos pero que no deben provocar 
        'la exclusión del registro
        Dim ListaAvisos As CatObjects.Collection
        ' Despite its name, True means the record is accepted. Only the parcel reference check
        ' sets it to False.
        Dim ErrorCrit As Boolean

        ListaAvisos = New CatObjects.Collection
        ErrorCrit = True

        ' W.1 Año del expediente administrativo origen de la variación. (formato AAAA)
        LeeDato(sr, d, 4)
        ' These first fields are written to the report straight away, so they appear even when the
        ' record is later rejected.
        If Not (EsNumero(d, True)) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Año del expediente administrativo origen de la variación. (formato AAAA). En FIN de entrada se considerará el expediente de la entidad colaboradora. En caso de empresas el expediente de la Gerencia.' no es válido/a", "Errores MUY GRAVES")
        End If


        ' W.2 Referencia del expediente administrativo origen de la variación. 
        LeeDato(sr, d, 13)
        If Trim(d) = "" Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Referencia del expediente administrativo origen de la variación. En caso de empresas, se consignará el expediente de la Gerencia.' no es válido/a", "Errores MUY GRAVES")
        End If

        ' W.3 Código de la entidad colaboradora origen del expediente.
        LeeDato(sr, d, 3)
        If Not EsNumero(d, True) Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Código de la entidad colaboradora origen del expediente según codificación establecida por la DGC. En caso de empresas, se consignará 999 como código de la Gerencia.' no es válido/a", "Errores MUY GRAVES")
        End If

        ' W.4 Tipo de movimiento.
        LeeDato(sr, d, 1)
        If d <> "A" And d <> "B" And d <> "M" And d <> "F" And d <> "R" Then
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Tipo de movimiento A/B/M/F/R (Alta, Baja, Modificación, Situación final o Registro de expedientes)' no es válido/a", "Errores MUY GRAVES")
        End If

        ' W.5 Código de Delegación del MEH.
        LeeDato(sr, d, 2)
        If Not EsNumero(d, True) Then 'validación débil, no sabemos cuales son exactamente lo datos posibles
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Código de Delegación del MEH' no es válido/a", "Errores MUY GRAVES")
        End If

        ' W.6 Código del Municipio (casilla 03). 
        LeeDato(sr, d, 3)
        If Not EsNumero(d, True) Then 'validación débil, no sabemos cuales son exactamente lo datos posibles
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "El campo: 'Código del Municipio (según DGC)' no es válido/a", "Errores MUY GRAVES")
        End If

        ' W.7 Relleno con ceros a la derecha. 
        LeeDato(sr, d, 2)

        'W.8 Parcela catastral/finca 
        LeeDato(sr, d, 14)
        ' The trimmed reference must fill all 14 characters. For example, a 13-character reference
        ' padded with a space trims to length 13 and rejects the record.
        If Len(Trim(d)) <> 14 Then
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_MUY_GRAVE, "La PCtastral viene vacia", "Errores MUY GRAVES")
            ' Reading continues after a rejection so that the stream still ends at the close of
            ' this record.
            ErrorCrit = False
        End If

        LeeDato(sr, d, 6)

        '*********************** Añadimos un nuevo regitro de finca **********************
        mvarFincas.Rows.Add()


        'W.9 Código de Provincia (INE) 
        LeeDato(sr, d, 2)
        ' From here on, problems go into ListaAvisos instead of the report. Whether they are
        ' written depends on ErrorCrit at the end of the record.
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: Código de Provincia (INE) no es válido. Valor: " + d, "", "")
        End If

        LeeDato(sr, d, 25)

        LeeDato(sr, d, 3)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: Código del Municipio (DGC) no es válido. Valor: " + d, "", "")
        End If

        ' W.11 Código del Municipio en que se ubica el bien inmueble (código oficial del INE). Excluido el último dígito de control.
        LeeDato(sr, d, 3)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: Código de Municipio (INE). Excluido el último dígito de control no es válido. Valor: " + d, "", "")
        End If

        ' W.12 Denominación de la entidad singular  
        LeeDato(sr, d, 40)

        ' W.13 Denominación de la vía pública (expresada literalmente).
        LeeDato(sr, d, 30)

        LeeDato(sr, d, 5)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: Código de vía pública  (DGC) no es válido. Valor: " + d, "", "")
        End If

        LeeDato(sr, d, 5)
        LeeDato(sr, d, 25)

        ' W.16 Primer número de policía.
        LeeDato(sr, d, 4)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: Primer número de policía no es válido. Valor: " + d, "", "")
        End If

        ' W.17 Primer calificador del primer número de policía 
        LeeDato(sr, d, 1)

        LeeDato(sr, d, 4)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: Segundo número de policía no es válido. Valor: " + d, "", "")
        End If

        LeeDato(sr, d, 1)

        ' W.19 Kilómetro (expresado con tres enteros y dos decimales).
        LeeDato(sr, d, 5)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: Kilómetro (expresado con tres enteros y dos decimales) no es válido. Valor: " + d, "", "")
        End If

        ' W.20 Bloque
        LeeDato(sr, d, 4)

        LeeDato(sr, d, 8)

        ' W.24 Complemento de dirección: sin especificar o no estructurado
        LeeDato(sr, d, 25)

        ' W.25 Código Postal
        LeeDato(sr, d, 5)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: Código postal no es válido. Valor: " + d, "", "")
        End If

        LeeDato(sr, d, 2)

        ' W.27 Código del municipio en caso de agregación. 
        LeeDato(sr, d, 3)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Código del municipio origen en caso de agregación (DGC) no es válido. Valor: " + d, "", "")
        End If

        ' W.28 Código de la Zona de Concentración. 
        LeeDato(sr, d, 2)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: Código de la zona de concentración no es válido. Valor: " + d, "", "")
        End If

        ' W.29 Código del polígono. 
        LeeDato(sr, d, 3)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: Código de polígono no es válido. Valor: " + d, "", "")
        End If

        ' W.30 Código de la parcela. 
        LeeDato(sr, d, 5)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Código de parcela' no es válido. Valor: " + d, "", "")
        End If

        ' W.31 Relleno de ceros a la derecha. 
        LeeDato(sr, d, 5)


        ' W.32 Nombre del paraje. 
        LeeDato(sr, d, 30)

        ' W.33 Superficie del solar (en metros cuadrados).
        LeeDato(sr, d, 7)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Superficie del solar (en metros cuadrados) no es válido. Valor: " + d, "", "")
        End If

        '  W.34 Superficie construida total 
        LeeDato(sr, d, 7)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Superficie construida total. Será igual a la suma de las superficies de los elementos constructivos de la finca (incluida la que corresponde imputar de sus porches y terrazas)' no es válido. Valor: " + d, "", "")
        End If

        ' W.35 Superficie construida sobre rasante 
        LeeDato(sr, d, 7)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Superficie construida sobre rasante' no es válido. Valor: " + d, "", "")
        End If

        ' W.36 Superficie construida bajo rasante 
        LeeDato(sr, d, 7)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Superficie construida bajo rasante' no es válido. Valor: " + d, "", "")
        End If

        ' W.37 Superficie cubierta 
        LeeDato(sr, d, 7)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Superficie cubierta' no es válido. Valor: " + d, "", "")
        End If

        ' W.38 Año aprobación Ponencia de Valores 
        LeeDato(sr, d, 4)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Año de aprobación de la Ponencia de Valores a aplicar (formato AAAA)' no es válido. Valor: " + d, "", "")
        End If

        ' W.39 Forma de Cálculo del Valor Catastral 
        LeeDato(sr, d, 2)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Código de la forma de Cálculo del Valor Catastral' no es válido. Valor: " + d, "", "")
        End If


        LeeDato(sr, d, 4)

        ' Fecha de la alteración catastral del elemento concreto (formato AAAAMMDD)
        LeeDato(sr, d, 8)
        If Not (EsNumero(d, True)) Then
            ListaAvisos.Add("Reg. de finca: 'Fecha de la alteración catastral del elemento concreto (formato AAAAMMDD)' no es válido. Valor: " + d, "", "")
        End If


        LeeDato(sr, d, 4)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Ejercicio del expediente de la DGC origen de la alteración' no es válido. Valor: " + d, "", "")
        End If

        ' Referencia del expediente de la DGC origen de la alteración
        LeeDato(sr, d, 13)

        LeeDato(sr, d, 4)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Ejercicio del expediente origen en entidad colaboradora caso de existir' no es válido. Valor: " + d, "", "")
        End If

        LeeDato(sr, d, 13)


        LeeDato(sr, d, 3)
        If Not EsNumero(d, True) Then
            ListaAvisos.Add("Reg. de finca: 'Código de la entidad colaboradora origen del expediente según codificación establecida por la DGC' no es válido. Valor: " + d, "", "")
        End If

        ' The widths read in this function add up to 967 characters, and this final read consumes
        ' the rest. If any earlier width changes, this tail has to change by the same amount or
        ' the next record starts misaligned.
        LeeDato(sr, d, 584)

        ' For a rejected record, the collected warnings are discarded and only the parcel
        ' reference message written earlier remains in the report.
        If ErrorCrit Then
            Dim msg As String
            ' All warnings for the record are grouped under a label built from the first row of
            ' mvarFincas. The label is the trimmed EXPCATASTRAL, a hyphen, then PCATASTRAL1 and
            ' PCATASTRAL2 joined together. For example, "E1" with "AB" and "CD" gives "E1-ABCD".
            msg = Trim(mvarFincas.Rows(0).Item("EXPCATASTRAL")) & "-" & mvarFincas.Rows(0).Item("PCATASTRAL1") & mvarFincas.Rows(0).Item("PCATASTRAL2")
            ' This loop reuses d, which held the last field read. That field is not needed after
            ' this point.
            For Each d In ListaAvisos
                erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, d, msg)
            Next
            ListaAvisos = Nothing

            Return True
        Else
            Return False
        End If

' A runtime error anywhere after the handler is set ends up here. Collected warnings are then
' lost, and any row already added stays in mvarFincas.
error_Renamed:
        Return False
    End Function

    Private Function getDatosSuelo06(ByRef sr As StreamReader) As Boolean

        On Error GoTo error_Renamed

        On Error GoTo 0
        Return True

error_Renamed:
        Return False
    End Function

    ''' <summary>
    ''' Accepts 2 to 56 except for 20, 31 and 48. For example, 19 and 21 return True, while 1, 20,
    ''' 31, 48 and 57 return False.
    ''' </summary>
    Private Function gerenciaValida(ByVal numGerencia As Integer) As Boolean
        ' The result starts as True, so every value listed in the Case below keeps it without
        ' needing its own assignment.
        gerenciaValida = True

        Select Case numGerencia
            Case 2 To 19, 21 To 30, 32 To 47, 49 To 56
            Case Else
                gerenciaValida = False
        End Select
    End Function

End Class
