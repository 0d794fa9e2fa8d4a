' Copies rows from source DataTables into the class's mvar tables (fincas, suelo, construction
' units, inmuebles, constructions, subparcels, municipalities), renaming columns and using nvl to
' put defaults in place of nulls. Where the column names differ, the movement-type and date
' columns are chosen by whether the table kind is ttTablaFIN2006. Each rellena function appends to
' its target table, so calling it twice duplicates rows. On an exception each function logs a
' fatal line to erroreshtml and returns False, except rellenaMunicipio, which returns False
' without adding a fatal line. valorTrabajo picks one of several values by exercise year and
' floor.
Option Strict Off
Option Explicit On

Imports System
Imports ValidaCU1.modCadenas
Imports LibCatastro

Partial Public Class validarFINN


    ''' <summary>
    ''' Builds mvarSubparcela from the source rows, merging consecutive rows that share subparcela
    ''' and parcel key by adding their superficie. The merge only compares against the last row
    ''' appended, so duplicates are combined only when the input is ordered with them adjacent. For
    ''' example, (A,B,"0001",10) followed by (A,B,"0001",5) gives one row with superficie 15.
    ''' </summary>
    Private Function rellenaSubparcelas(ByRef dtSubparcelas As DataTable) As Boolean
        Try
            Dim pCatastral1Aux As String
            Dim pCatastral2Aux As String
            For Each rwItem As DataRow In dtSubparcelas.Rows
                ' pCatastral1Aux holds the previous subparcela and pCatastral2Aux holds the
                ' concatenated pCatastral1 and pCatastral2 of the previous row. Both are updated
                ' only when a new row is appended.
                If pCatastral1Aux = rwItem.Item("subparcela") And pCatastral2Aux = rwItem.Item("pCatastral1") & rwItem.Item("pCatastral2") Then
                    Dim pos As Integer = mvarSubparcela.Rows.Count - 1
                    mvarSubparcela.Rows(pos).BeginEdit()
                    ' Accumulates into the most recently added row, which is the row that set the
                    ' remembered keys.
                    mvarSubparcela.Rows(pos).Item("SUPERFICIE") = mvarSubparcela.Rows(pos).Item("SUPERFICIE") + rwItem.Item("superficie")
                    mvarSubparcela.Rows(pos).EndEdit()
                Else
                    With mvarSubparcela
                        .Rows().Add()
                        Dim pos As Integer = .Rows.Count - 1
                        .Rows(pos).Item("PCATASTRAL1") = rwItem.Item("pCatastral1")
                        .Rows(pos).Item("PCATASTRAL2") = rwItem.Item("pCatastral2")
                        .Rows(pos).Item("SUBPARCELA") = rwItem.Item("subparcela")
                        .Rows(pos).Item("SUPERFICIE") = rwItem.Item("superficie")
                    End With
                    pCatastral1Aux = rwItem.Item("subparcela")
                    pCatastral2Aux = rwItem.Item("pCatastral1") & rwItem.Item("pCatastral2")
                End If
                ' The length check runs for every source row, merged or not, so a malformed
                ' subparcela is logged once per occurrence. It is logged as a minor error and does
                ' not stop the loop.
                Dim lSubparcela As Integer = modCadenas.RTrim(rwItem.Item("subparcela")).Length
                If lSubparcela <> 4 Then
                    erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_LEVE, rwItem.Item("pCatastral1") & rwItem.Item("pCatastral2") & ": Subparcela incorrecta no tiene 4 caracteres: '" & rwItem.Item("subparcela") & "'", rwItem.Item("pCatastral1") & rwItem.Item("pCatastral2"))
                End If
            Next
            Return True
        Catch ex As Exception
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_FATAL, "Error en la función 'rellenaSubparcelas': " & ex.Message, "Error de Datos")
        End Try
    End Function
#Region "rellena tablas"
    ''' <summary>
    ''' Appends one mvarFincas row per source row.
    ''' </summary>
    Private Function rellenaFinca(ByVal rsFinca As DataTable, ByVal tabla As LibCatastro.TipoTablas) As Boolean
        Try

            For Each rwItem As DataRow In rsFinca.Rows
                With mvarFincas
                    .Rows().Add()
                    Dim pos As Integer = .Rows.Count - 1
                    .Rows(pos).Item("EXPCATASTRAL") = rwItem.Item("Numero_exp")
                    .Rows(pos).Item("PCATASTRAL1") = rwItem.Item("pCatastral1")
                    .Rows(pos).Item("PCATASTRAL2") = rwItem.Item("pCatastral2")
                    .Rows(pos).Item("CODVIA") = rwItem.Item("Via")
                    ' NOMVIA and TEXTODIRECCION both come from resto_dir and stay unset when the
                    ' source has no RESTO_DIR column.
                    If rwItem.Table.Columns.Contains("RESTO_DIR") Then .Rows(pos).Item("NOMVIA") = nvl(rwItem.Item("resto_dir"), "")
                    .Rows(pos).Item("PRNUMEVIA") = rwItem.Item("numero")
                    If rwItem.Table.Columns.Contains("RESTO_DIR") Then .Rows(pos).Item("TEXTODIRECCION") = nvl(rwItem.Item("resto_dir"), "")
                    .Rows(pos).Item("SUPSOLAR") = rwItem.Item("sup_solar")

                    .Rows(pos).Item("SUPCONSTRUTOTAL") = rwItem.Item("Sup_Construida")
                    .Rows(pos).Item("SUPSOBRERA") = rwItem.Item("Sup_sobre_rasante")
                    ' The below-ground area is derived as total built minus above-ground; for
                    ' example, 250 - 200 gives SUPBAJORA 50. A null in either source value would
                    ' raise here and abort the whole fill.
                    .Rows(pos).Item("SUPBAJORA") = .Rows(pos).Item("SUPCONSTRUTOTAL") - .Rows(pos).Item("SUPSOBRERA")
                    .Rows(pos).Item("SUPCUEBIERTA") = rwItem.Item("Sup_cubierta")
                    .Rows(pos).Item("ANOPONENCIA") = rwItem.Item("aaPonencia")
                    .Rows(pos).Item("CODIGOFORMA") = rwItem.Item("Calculo")
                    .Rows(pos).Item("MODREPARTO") = nvl(rwItem.Item("vuelo"), "")
                    If tabla = TipoTablas.ttTablaFIN2006 Then
                        .Rows(pos).Item("TIPOMOV") = nvl(rwItem.Item("TIPO_MOVIMIENTO"), "")
                    Else
                        .Rows(pos).Item("TIPOMOV") = nvl(rwItem.Item("tipo_movto"), "")
                    End If
                    Dim fechaFinn As String
                    If tabla = TipoTablas.ttTablaFIN2006 Then
                        fechaFinn = nvl(rwItem.Item("fecha_validacion"), "")
                    Else
                        fechaFinn = nvl(rwItem.Item("Desde"), "")
                    End If

                    ' Normalises the movement date. Blank stays blank, a parseable date is kept,
                    ' and otherwise the text is read as yyyymmdd. An unparseable result becomes an
                    ' empty string.
                    If Trim(fechaFinn) <> "" Then
                        If isDate(fechaFinn) = False Then
                            ' Reorders yyyymmdd into dd/mm/yyyy: the last two characters become
                            ' the day, characters 5-6 become the month and the first four become
                            ' the year. For example, "20060315" becomes "15/03/2006".
                            fechaFinn = Right(fechaFinn, 2) & "/" & Right(Left(fechaFinn, 6), 2) & "/" & Left(fechaFinn, 4)
                            If isDate(fechaFinn) = False Then
                                fechaFinn = ""
                            Else
                                'ok leido con formato ddmmaaaa
                            End If
                        Else
                            'ok leido en formato dd/mm/aaaa
                            If Len(fechaFinn) > 10 Then
                                ' A parseable value longer than ten characters, such as one
                                ' carrying a time, is cut down to the short date string of the
                                ' current culture.
                                fechaFinn = CDate(fechaFinn).ToShortDateString
                            End If
                        End If
                    End If
                    .Rows(pos).Item("FECHAMOV") = fechaFinn

                    ' HAYFXCU1 always starts empty.
                    .Rows(pos).Item("HAYFXCU1") = ("")
                End With
            Next
            Return True
        Catch ex As Exception
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_FATAL, "Error en la función 'rellenaFinca': " & ex.Message, "Error de Datos")
        End Try
    End Function
    ''' <summary>
    ''' Appends one mvarSuelo row per source row. The frontage column name and its conversion depend
    ''' on the table kind.
    ''' </summary>
    Private Function rellenaSuelo(ByVal rsSuelo As DataTable, ByVal tabla As LibCatastro.TipoTablas) As Boolean
        Try
            For Each rwItem As DataRow In rsSuelo.Rows
                With mvarSuelo
                    .Rows().Add()
                    Dim pos As Integer = .Rows.Count - 1
                    .Rows(pos).Item("EXPCATASTRAL") = rwItem.Item("Numero_exp")
                    .Rows(pos).Item("PCATASTRAL1") = rwItem.Item("pCatastral1")
                    .Rows(pos).Item("PCATASTRAL2") = rwItem.Item("pCatastral2")
                    .Rows(pos).Item("NUMORDEN") = rwItem.Item("Orden")
                    If tabla = TipoTablas.ttTablaFIN2006 Then
                        ' For FIN2006 the frontage is forced to Long after nvl defaults null to 0.
                        ' Other kinds copy the value with only the null default applied.
                        .Rows(pos).Item("LONGFACHADA") = CLng(nvl(rwItem.Item("long_Fachada"), 0))
                        .Rows(pos).Item("TIPOMOV") = rwItem.Item("TIPO_MOVIMIENTO")
                    Else
                        .Rows(pos).Item("LONGFACHADA") = nvl(rwItem.Item("Fachada"), 0)
                        .Rows(pos).Item("TIPOMOV") = rwItem.Item("tipo_movto")
                    End If
                    .Rows(pos).Item("TIPOFACHADA") = rwItem.Item("Tipo_Fachada")
                    .Rows(pos).Item("SUPSUELO") = rwItem.Item("Superficie")
                    .Rows(pos).Item("CODVIA") = rwItem.Item("viap")
                    .Rows(pos).Item("CODTRAMOPONENCIA") = rwItem.Item("tramop")
                    .Rows(pos).Item("TIPOVALOR") = rwItem.Item("tipo_valor")
                End With
            Next
            Return True
        Catch ex As Exception
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_FATAL, "Error en la función 'rellenaSuelo': " & ex.Message, "Error de Datos")
        End Try
    End Function
    ''' <summary>
    ''' Appends one mvarUniConstru row per source row, copying only the key, the order number and
    ''' the movement type.
    ''' </summary>
    Private Function rellenaUniConstru(ByVal rsUniConstru As DataTable, ByVal tabla As LibCatastro.TipoTablas) As Boolean
        Try

            For Each rwItem As DataRow In rsUniConstru.Rows
                With mvarUniConstru
                    .Rows().Add()
                    Dim pos As Integer = .Rows.Count - 1
                    .Rows(pos).Item("EXPCATASTRAL") = rwItem.Item("Numero_exp")
                    .Rows(pos).Item("PCATASTRAL1") = rwItem.Item("pCatastral1")
                    .Rows(pos).Item("PCATASTRAL2") = rwItem.Item("pCatastral2")
                    .Rows(pos).Item("NUMORDEN") = rwItem.Item("unidad_const")
                    If tabla = TipoTablas.ttTablaFIN2006 Then
                        .Rows(pos).Item("TIPOMOV") = rwItem.Item("TIPO_MOVIMIENTO")
                    Else
                        .Rows(pos).Item("TIPOMOV") = rwItem.Item("tipo_movto")
                    End If
                End With
            Next
            Return True
        Catch ex As Exception
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_FATAL, "Error en la función 'rellenaUniConstru': " & ex.Message, "Error de Datos")
        End Try
    End Function
    ''' <summary>
    ''' Appends one mvarBienesInmuebles row per source row and formats the ownership coefficient as
    ''' a padded text value.
    ''' </summary>
    Private Function rellenaInmueble(ByVal rsInmueble As DataTable, ByVal tabla As LibCatastro.TipoTablas) As Boolean
        Try
            For Each rwItem As DataRow In rsInmueble.Rows
                With mvarBienesInmuebles
                    .Rows().Add()
                    Dim pos As Integer = .Rows.Count - 1
                    .Rows(pos).Item("EXPCATASTRAL") = rwItem.Item("Numero_exp")
                    .Rows(pos).Item("PCATASTRAL1") = rwItem.Item("pCatastral1")
                    .Rows(pos).Item("PCATASTRAL2") = rwItem.Item("pCatastral2")
                    .Rows(pos).Item("NUMORDEN") = rwItem.Item("Cargo")
                    Dim pentera As String
                    Dim pdecimales As String
                    ' A null coefficient becomes 0. GetFirstWord splits the text at the comma; the
                    ' code then treats pdecimales as the fractional part and pentera as the
                    ' integer part.
                    pdecimales = nvl(rwItem.Item("coef_propiedad"), 0)
                    pentera = GetFirstWord(pdecimales, ",", True)
                    If pdecimales = "" Then
                        pdecimales = "0"
                    End If
                    ' Pads the integer part to three digits and the decimals to two; for example,
                    ' "5" and "3" give "005,03". Longer parts are not truncated.
                    .Rows(pos).Item("PARTICIPACION") = pentera.PadLeft(3, "0") & "," & pdecimales.PadLeft(2, "0")
                    If tabla = TipoTablas.ttTablaFIN2006 Then
                        .Rows(pos).Item("TIPOMOV") = rwItem.Item("TIPO_MOVIMIENTO")
                    Else
                        .Rows(pos).Item("TIPOMOV") = rwItem.Item("tipo_movto")
                    End If
                End With
            Next
            ' DataTable is a reference type, so mvarCargos and mvarBienesInmuebles now point to
            ' the same table. This is set on both the success and failure paths so mvarCargos is
            ' never left unassigned after this call.
            mvarCargos = mvarBienesInmuebles
            Return True
        Catch ex As Exception
            mvarCargos = mvarBienesInmuebles
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_FATAL, "Error en la función 'rellenaInmueble': " & ex.Message, "Error de Datos")
        End Try
    End Function
    ''' <summary>
    ''' Appends one mvarConstru row per source row. A null Cargo becomes bien number 0, and null
    ''' escalera, planta, puerta and destino become empty strings.
    ''' </summary>
    Private Function rellenaConstru(ByVal rsConstru As DataTable, ByVal tabla As LibCatastro.TipoTablas) As Boolean
        Try

            For Each rwItem As DataRow In rsConstru.Rows
                With mvarConstru
                    .Rows().Add()
                    Dim pos As Integer = .Rows.Count - 1
                    .Rows(pos).Item("EXPCATASTRAL") = rwItem.Item("Numero_exp")
                    .Rows(pos).Item("PCATASTRAL1") = rwItem.Item("pCatastral1")
                    .Rows(pos).Item("PCATASTRAL2") = rwItem.Item("pCatastral2")
                    .Rows(pos).Item("NUMORDEN") = rwItem.Item("Orden")
                    .Rows(pos).Item("NUMORDENBIEN") = nvl(rwItem.Item("Cargo"), 0)
                    If tabla = TipoTablas.ttTablaFIN2006 Then
                        .Rows(pos).Item("TIPOMOV") = rwItem.Item("TIPO_MOVIMIENTO")
                    Else
                        .Rows(pos).Item("TIPOMOV") = rwItem.Item("tipo_movto")
                    End If
                    .Rows(pos).Item("ESCALERA") = nvl(rwItem.Item("escalera"), "")
                    .Rows(pos).Item("PLANTA") = nvl(rwItem.Item("Planta"), "")
                    .Rows(pos).Item("PUERTA") = nvl(rwItem.Item("puerta"), "")
                    .Rows(pos).Item("DESTINO") = nvl(rwItem.Item("Destino"), "")
                    .Rows(pos).Item("SUPTOTAL") = nvl(rwItem.Item("superficie_total"), 0)
                    .Rows(pos).Item("SUPPORCHES") = rwItem.Item("terraza")
                    .Rows(pos).Item("SUPCONSTRU") = rwItem.Item("superficie_o_plant")
                    .Rows(pos).Item("MODALIDADREPARTO") = rwItem.Item("reparto")
                    .Rows(pos).Item("TIPOREFORMA") = rwItem.Item("ind_reforma")
                    .Rows(pos).Item("ANOREFORMA") = rwItem.Item("aa_reforma")
                    .Rows(pos).Item("FECHA") = rwItem.Item("modificacion")
                End With
            Next
            Return True
        Catch ex As Exception
            erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_FATAL, "Error en la función 'rellenaConstru': ", "Error de Datos")
        End Try
    End Function
    ''' <summary>
    ''' Adds one mvarMunicipios row per finca row with no deduplication. An empty input logs a grave
    ''' error and then throws so the Catch returns False.
    ''' </summary>
    Private Function rellenaMunicipio(ByVal rsFincas As DataTable) As Boolean
        Try
            If rsFincas.Rows.Count = 0 Then
                erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_GRAVE, "No existen fincas correspondientes a los FXCC", "Municipio")
                Throw New Exception
            Else
                For Each rwItem As DataRow In rsFincas.Rows
                    With mvarMunicipios
                        .Rows().Add()
                        Dim pos As Integer = .Rows.Count - 1
                        .Rows(pos).Item("DELEMEH") = rwItem.Item("Delegacion")
                        .Rows(pos).Item("MUNICIPIO") = rwItem.Item("Municipio")
                    End With
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Returns one of six values depending on whether the exercise is 2006 or later and whether the
    ''' floor is below ground, ground level or another floor.
    ''' </summary>
    Private Function valorTrabajo(ByVal p_ejercicio As String, ByVal p_planta As String, ByVal v_resto As String, ByVal v_baja As String, ByVal v_br As String, ByVal v_baja2005 As String, ByVal v_resto2005 As String, ByVal v_br2005 As String) As String
        Try
            ' With Option Strict Off the string exercise is converted to a number for this
            ' comparison. Non-numeric text throws and falls into the Catch, which returns an empty
            ' string.
            If p_ejercicio >= 2006 Then
                ' A leading minus marks a below-ground floor. For example, exercise "2007" with
                ' floor "-1" returns v_br, while "2005" with "-2" returns v_br2005.
                If Left(p_planta, 1) = "-" Then
                    valorTrabajo = v_br
                ElseIf p_planta = "0" Or p_planta = "01" Or p_planta = "1" Then
                    valorTrabajo = v_baja
                Else
                    valorTrabajo = v_resto
                End If
            Else
                If Left(p_planta, 1) = "-" Then
                    valorTrabajo = v_br2005
                ElseIf p_planta = "0" Or p_planta = "01" Or p_planta = "1" Then
                    valorTrabajo = v_baja2005
                Else
                    valorTrabajo = v_resto2005
                End If
            End If
        Catch ex As Exception
            valorTrabajo = ""
        End Try
    End Function
End Class
