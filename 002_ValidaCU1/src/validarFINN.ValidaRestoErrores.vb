' Validates a catastral delivery package already loaded into the class's shared DataTables
' (fincas, expedientes, suelo, constru, unidades constructivas, cargos, repartos, locales,
' municipios) and writes one line per finding into erroreshtml. Each finding is keyed by a string
' built as trimmed EXPCATASTRAL, a dash, then PCATASTRAL1 and PCATASTRAL2. The method first checks
' each finca against its child rows, then checks every child table row by row. Next it runs
' comprobarRedundancias and ValidaUsoDestinoTipolog. Last, it reads back the accumulated error
' table so that it can mark fincas with no findings as OK.
Imports System.Windows.Forms
Imports ValidaCU1.modCadenas
Imports CatObjects


Partial Public Class validarFINN

    Private Function validaRestoErrores() As Boolean


        ' Any runtime error in the body jumps to the Errores label. The function then returns its
        ' default value of False instead of True.
        On Error GoTo Errores

        ' Key under which every line for the current row is logged. The error handler also reuses
        ' it, so a failure is attributed to the last row whose key was built.
        Dim VSecuencia As String
        Dim myPCATASTRAL1 As String
        Dim myPCATASTRAL2 As String
        Dim tipoExpediente As String
        Dim myEXPCATASTRAL As String
        Dim tipoEntidadOrigen = ""
        Dim myMotivoMod = ""
        
        ' The duplicate check relies on Add returning False for a string that is already in the
        ' collection.
        Dim objCadenas1 As New CatObjects.Strings 'Objeto que contendrán Strings que me buscará si se ha añadido 2 fincas con la 
        'misma ref catastral y expediente
        Dim vSeparador As String = "-"

        ' The sorted table replaces the field itself, so the final "Validación OK" pass also walks
        ' the fincas in this order.
        mvarFincas = Accesorios.OrdenaDataTable(mvarFincas, "PCATASTRAL1, PCATASTRAL2")

        For i As Integer = 0 To mvarFincas.rows.count - 1

            ' Example: EXPCATASTRAL " 12 ", PCATASTRAL1 "AAA", PCATASTRAL2 "BBB" gives
            ' "12-AAAAAABBB". Only the expediente is trimmed.
            VSecuencia = Trim(mvarFincas.rows(i).item("EXPCATASTRAL")) & vSeparador & _
                        mvarFincas.rows(i).item("PCATASTRAL1") & mvarFincas.rows(i).item("PCATASTRAL2")
            myPCATASTRAL1 = mvarFincas.rows(i).item("PCATASTRAL1")
            myPCATASTRAL2 = mvarFincas.rows(i).item("PCATASTRAL2")
            myEXPCATASTRAL = mvarFincas.rows(i).item("EXPCATASTRAL")

            ' Reset on each iteration so that an expediente type found for the previous finca does
            ' not carry over. It stays Nothing when there is no expediente table or no matching
            ' row.
            tipoExpediente = Nothing
            If mvarExpedientes IsNot Nothing Then
                Dim drExp = mvarExpedientes.Select("EXPCATASTRAL='" & myEXPCATASTRAL & "'")
                If drExp.Length <> 0 Then
                    tipoExpediente = drExp(0).Item("TIPOINTER")
                End If
            End If

            ' Sum of SUPTOTAL over construction rows of this finca, skipping rows marked for
            ' deletion ("B"). A null TipoMov counts as not deleted. It is used by the checks for
            ' error codes 12 and 154.
            Dim supConstruTotal3 As Integer = 0
            Dim drConstru = mvarConstru.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "'")
            For j As Integer = 0 To drConstru.Length - 1
                If nvl(drConstru(j).Item("TipoMov"), "") <> "B" Then
                    supConstruTotal3 += MiVal(drConstru(j).Item("SUPTOTAL"))
                End If
            Next

            ' Sum of SUPSUELO over the finca's soil rows that are not "B". It is compared with
            ' SUPSOLAR for solar fincas in the check for code 154.
            Dim supSuelo As Integer = 0
            Dim drSuelo = mvarSuelo.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "'")
            For k As Integer = 0 To drSuelo.Length - 1
                If nvl(drSuelo(k).Item("TipoMov"), "") <> "B" Then
                    supSuelo += MiVal(drSuelo(k).Item("SUPSUELO"))
                End If
            Next

            '------------ 230516 Es un ALTA, pero llega con referencia  Diseminado  , debería llegar con una referencia genereica--------------
            If nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") = "A" Then
                ' A reference whose two parts both start with "00" is treated as Diseminado. This
                ' is only an error when the finca arrives as an ALTA.
                If Left(myPCATASTRAL1, 2) = "00" And Left(myPCATASTRAL2, 2) = "00" Then
                    erroreshtml.insertaLinea(181, "La finca viene con tipo de movimiento ALTA y tiene referencia tipo Diseminado.", VSecuencia)
                End If
            End If

            ' Rows with TIPOMOV "I" skip the year check. A null year becomes "0", so it is
            ' reported as error 8 by one branch or the other.
            If nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "I" Then
                If Not EsNumero(nvl(mvarFincas.Rows(i).Item("ANOPONENCIA"), "0"), False) Then '---
                    erroreshtml.insertaLinea(8, "El ejercicio de ponencia no es correcto.", VSecuencia)
                Else
                    ' Numeric years earlier than 1980 are rejected. For example, 1979 is reported
                    ' and 1980 passes.
                    If MiVal(nvl(mvarFincas.Rows(i).Item("ANOPONENCIA"), 0)) < 1980 Then '--
                        erroreshtml.insertaLinea(8, "El ejercicio de ponencia no es correcto.", VSecuencia)
                    End If
                End If
            End If

            ' The street code is required for every finca, whatever its TIPOMOV. Whitespace alone
            ' counts as empty.
            If Trim(nvl(mvarFincas.Rows(i).Item("CODVIA"), "")) = "" Then
                erroreshtml.insertaLinea(9, "El código de vía viene vacio.", VSecuencia)
            End If

            ' This check and the following surface checks apply only when TIPOMOV is neither "I"
            ' nor "B". A null TIPOMOV counts as "" and is checked.
            If nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "I" And nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "B" Then
                If Trim(nvl(mvarFincas.Rows(i).Item("CODIGOFORMA"), "")) = "" Then
                    erroreshtml.insertaLinea(10, "La fórmula de cálculo viene vacia.", VSecuencia)
                End If
            End If

            If nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "I" And nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "B" Then
                ' A null SUPSOLAR becomes 0, so a missing solar surface is reported the same way
                ' as an explicit zero.
                If MiVal(Trim(nvl(mvarFincas.Rows(i).Item("SUPSOLAR"), 0))) = 0 Then
                    erroreshtml.insertaLinea(11, "La superficie del solar es 0.", VSecuencia)
                End If
            End If

            If nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "I" And nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "B" Then
                ' Form "11" marks the finca as a solar, so any non-deleted built surface
                ' (supConstruTotal3) contradicts it.
                If nvl(mvarFincas.Rows(i).Item("CODIGOFORMA"), "") = "11" Then
                    If supConstruTotal3 <> 0 Then
                        erroreshtml.insertaLinea(12, "La finca dice ser un SOLAR, sin embargo tiene superficie construida. Valor = " & supConstruTotal3, VSecuencia)
                    End If
                End If
            End If

            If nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "I" And nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "B" Then
                ' Example: total 150 with 100 above grade and 40 below gives 150 <> 140, so error
                ' 13 is logged with all three values.
                If MiVal(Trim(mvarFincas.Rows(i).Item("SUPCONSTRUTOTAL"))) <> (MiVal(Trim(mvarFincas.Rows(i).Item("SUPSOBRERA"))) + MiVal(Trim(mvarFincas.Rows(i).Item("SUPBAJORA")))) Then
                    erroreshtml.insertaLinea(13, "La superficie construida TOTAL es diferente a la suma de las superficies bajo y sobre rasante. Sup Total:" & MiVal(Trim(mvarFincas.Rows(i).Item("SUPCONSTRUTOTAL"))) &
                              ", Sup sobre: " & MiVal(Trim(mvarFincas.Rows(i).Item("SUPSOBRERA"))) &
                              ", Sup bajo: " & MiVal(Trim(mvarFincas.Rows(i).Item("SUPBAJORA"))), VSecuencia)
                End If
            End If

            '--- Comprobaciones entre superficies.
            If nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "I" And nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "B" Then
                Dim supCubre As Integer = MiVal(Trim(mvarFincas.Rows(i).Item("SUPCUEBIERTA")))
                Dim supSola As Integer = MiVal(Trim(mvarFincas.Rows(i).Item("SUPSOLAR")))
                ' Guarding on a positive covered surface avoids dividing by zero. With no covered
                ' surface the check is skipped.
                If supCubre > 0 Then

                    ' The expression exceeds 20 when the solar is less than 80% of the covered
                    ' surface. Example: solar 70 with covered 100 gives 100 - 70 = 30, so an
                    ' error. Solar 90 gives 10, so no error.
                    If 100 - Math.Abs((supSola * 100) / supCubre) > 20 Then
                        erroreshtml.insertaLinea(14, "La superficie cubierta de la finca no puede ser mayor que la  superficie del solar + 20%. Sup Parcela:" & MiVal(Trim(mvarFincas.Rows(i).Item("SUPSOLAR"))) &
                              ", Sup cubierta: " & MiVal(Trim(mvarFincas.Rows(i).Item("SUPCUEBIERTA"))), VSecuencia)
                    End If
                End If
            End If
            '----------------------------------------------------------------------------------------------------------------------------


            If nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "I" And nvl(mvarFincas.Rows(i).Item("TIPOMOV"), "") <> "B" Then

                ' Comparing Nothing with "" is True in VB, so fincas without a matching expediente
                ' are checked as well as those of type "F".
                If tipoExpediente = "" Or tipoExpediente = "F" Then
                    If nvl(mvarFincas.Rows(i).Item("CODIGOFORMA"), "") = "11" Then
                        ' For a solar, the declared solar area must equal the soil sum. For any
                        ' other form, SUPCONSTRUTOTAL must equal the construction sum. Both cases
                        ' use code 154.
                        If mvarFincas.Rows(i).Item("SUPSOLAR") <> supSuelo Then
                            erroreshtml.insertaLinea(154, "La superficie del solar es diferente a la suma de superficie de los regs. de suelo. Valor = " & supSuelo, VSecuencia)

                        End If
                    Else

                        If mvarFincas.Rows(i).Item("SUPCONSTRUTOTAL") <> supConstruTotal3 Then
                            ' Only the message changes for motives ALTU and ALOM. The error is
                            ' logged either way.
                            If nvl(mvarFincas.Rows(i).Item("MOTIVOMOD"), "") = "ALTU" Or nvl(mvarFincas.Rows(i).Item("MOTIVOMOD"), "") = "ALOM" Then
                                erroreshtml.insertaLinea(154, "La superficie construida es diferente a la suma de superficie de los regs. de construcción. Valor = " & supConstruTotal3 & " NOTA: El tipo de exp. es ALTU o ALOM", VSecuencia)
                            Else
                                erroreshtml.insertaLinea(154, "La superficie construida es diferente a la suma de superficie de los regs. de construcción. Valor = " & supConstruTotal3, VSecuencia)
                            End If
                        End If
                    End If
                End If
            End If

            ' Unlike the summing loop above, this query also excludes "I" rows, so only rows that
            ' are neither deleted nor of type "I" count as construction elements.
            drConstru = mvarConstru.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "' AND TIPOMOV<>'B' AND TIPOMOV<>'I'")
            ' Non-solar fincas need at least one such element unless the finca itself is being
            ' deleted (81). Solar fincas must have none (121).
            If nvl(mvarFincas.Rows(i).Item("CODIGOFORMA"), "") <> "11" Then
                If drConstru.Length = 0 And nvl(mvarFincas.Rows(i).Item("TipoMov"), "") <> "B" Then
                    erroreshtml.insertaLinea(81, "No se ha encontrado ningún registro de construcción para esta finca", VSecuencia)
                End If
            Else
                If drConstru.Length <> 0 Then
                    erroreshtml.insertaLinea(121, "Esta finca dice ser un solar, sin embargo tiene elemtos de construcción", VSecuencia)
                End If
            End If


            ' The cargo lookup excludes deleted cargos. When the finca is "B" and has no cargos,
            ' the Else branch runs, but its inner Length check skips the sum.
            Dim drCargo = mvarCargos.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "' AND TIPOMOV<>'B'")
            If drCargo.Length = 0 And nvl(mvarFincas.Rows(i).Item("TipoMov"), "") <> "B" Then
                erroreshtml.insertaLinea(82, "No se ha encontrado ningún registro de cargo para esta finca", VSecuencia)
            Else
                Dim participacion As Double = 0
                If drCargo.Length > 0 Then
                    ' Blank or null participations are skipped rather than counted as zero. Only a
                    ' total of exactly 0 across the remaining cargos is reported.
                    For j As Integer = 0 To drCargo.Length - 1
                        If nvl(drCargo(j).Item("PARTICIPACION"), "") <> "" Then
                            participacion += MiVal(drCargo(j).Item("PARTICIPACION"))
                        End If
                    Next
                    If participacion = 0 Then
                        erroreshtml.insertaLinea(85, "La suma de los coeficientes de propiedad de los cargos es 0", VSecuencia)
                    End If
                End If
            End If

            ' The key combines expediente and both reference parts, so a second finca row with the
            ' same three values is reported as a duplicate.
            If objCadenas1.Add(VSecuencia) = False Then
                erroreshtml.insertaLinea(114, "Esta finca trae 2 registros de FINCA coen el mismo expediente", VSecuencia)
            End If

            tipoEntidadOrigen = nvl(mvarFincas.Rows(i).Item("codentiorigen"), "")
            myMotivoMod = nvl(mvarFincas.Rows(i).Item("MOTIVOMOD"), "")

            ' An origin-entity code starting with "9" is the Gerencia case named in the messages.
            ' Those fincas need a numeric expediente and must not carry motives COFM, COCM or
            ' REUM. Other entities must not carry CDUM, ALTM or ALOM. All of these cases use code
            ' 131.
            If Left(tipoEntidadOrigen, 1) = "9" Then
                If Not EsNumero(Trim(mvarFincas.Rows(i).Item("EXPCATASTRAL")), False) Then
                    erroreshtml.insertaLinea(131, "La entidad es de procedencia Gerencia y el expediente no es numérico", VSecuencia)
                End If
                If Trim(myMotivoMod) = "COFM" Or Trim(myMotivoMod) = "COCM" Or Trim(myMotivoMod) = "REUM" Then
                    erroreshtml.insertaLinea(131, "La entidad es de procedencia Gerencia y el expediente es " & mvarFincas.Rows(i).Item("EXPCATASTRAL"), VSecuencia)
                End If
            Else
                If Trim(myMotivoMod) = "CDUM" Or Trim(myMotivoMod) = "ALTM" Or Trim(myMotivoMod) = "ALOM" Then
                    erroreshtml.insertaLinea(131, "La entidad es una sin convenio y el expediente es " & mvarFincas.Rows(i).Item("EXPCATASTRAL"), VSecuencia)
                End If
            End If

            '------------------------------------230516 Comproamos si la referencia catastral que viene en el paq de envío tiene titular de la finca
            'en caso de no haber elemento de suelo 
            Dim hayFachada As Boolean = False
            ' All soil rows are considered here, including deleted ones. The loop stops at the
            ' first row whose TipoFachada is "FA".
            drSuelo = mvarSuelo.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "'")
            Dim cont As Integer = 0
            While cont <> drSuelo.Length And Not hayFachada
                hayFachada = (drSuelo(cont).Item("TipoFachada") = "FA")
                cont += 1
            End While
            ' A finca with no soil rows at all is not reported. Only a non-empty set lacking an
            ' "FA" row triggers error 138.
            If Not hayFachada And drSuelo.Length > 0 Then '------------230516 Si no hay regs de fachada, se muestra el error 138
                erroreshtml.insertaLinea(138, "No hay al menos un elemento de suelo de fachada (FA) para esta finca", VSecuencia)
            End If

            'VALIDACIÓN 153  
            If mvarMunicipios.Rows.Item(0).Item("delemeh") = "28" And mvarMunicipios.Rows.Item(0).Item("Municipio") = "900" And Trim(nvl(mvarFincas.Rows(i).Item("distcensal"), "")) = "" Then
                erroreshtml.insertaLinea(153, "El distrito censal municipal para Madrid viene vacio", VSecuencia)
            End If

            ' For solar fincas, any constructive unit that is not "B" or "I" is an error (155).
            If nvl(mvarFincas.Rows(i).Item("CODIGOFORMA"), "") = "11" Then
                Dim drUniConstru = mvarUniConstru.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "' AND TIPOMOV<>'B' AND TIPOMOV<>'I'")
                If drUniConstru.Length <> 0 Then
                    erroreshtml.insertaLinea(155, "Se han detectado unidades constructivas, cuando la finca dice ser un solar", VSecuencia)
                End If
            End If

            ' For forms "11", "21" and any form starting with "3", a non-deleted construction row
            ' with a distribution mode filled in is treated as a common element, which these
            ' fincas must not have.
            If nvl(mvarFincas.Rows(i).Item("CODIGOFORMA"), "") = "11" Or nvl(mvarFincas.Rows(i).Item("CODIGOFORMA"), "") = "21" _
                Or Left(nvl(mvarFincas.Rows(i).Item("CODIGOFORMA"), ""), 1) = "3" Then
                drConstru = mvarConstru.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "'")
                For j As Integer = 0 To drConstru.Length - 1
                    If drConstru(j).Item("TipoMov") <> "B" Then
                        If Trim(drConstru(j).Item("MODALIDADREPARTO")) <> "" Then
                            erroreshtml.insertaLinea(109, "Hay un reg. de constru definido como elemento común, cuando la finca es elemento normal", VSecuencia)
                        End If
                    End If
                Next
            End If

            '--- Informamos un regs
            drSuelo = mvarSuelo.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "'")
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_CERO, "REGS DE SUELO:" & drSuelo.Length, VSecuencia)
            drCargo = mvarCargos.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "'")
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_CERO, "REGS DE CARGO:" & drCargo.Length, VSecuencia)
            Dim drUniConstru2 = mvarUniConstru.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "'")
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_CERO, "REGS DE UNID CONSTRU:" & drUniConstru2.Length, VSecuencia)
            drConstru = mvarConstru.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "'")
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_CERO, "REGS DE CONSTRU:" & drConstru.Length, VSecuencia)
            Dim drReparto = mvarReparto.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "'")
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_CERO, "REGS DE REPARTOS CARGO:" & drReparto.Length, VSecuencia)
            Dim drLocales = mvarLocales.Select("PCATASTRAL1 = '" & myPCATASTRAL1 & "' AND PCATASTRAL2 = '" & myPCATASTRAL2 & "' AND EXPCATASTRAL = '" & myEXPCATASTRAL & "'")
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_CERO, "REGS DE REPARTOS LOCALES:" & drLocales.Length, VSecuencia)
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_CERO, "TIPO DE MOVIMIENTO:" & mvarFincas.Rows(i).Item("TipoMov"), VSecuencia)
        Next


        ' Second phase: each child table is checked row by row, independently of the finca loop.
        ' Rows whose key matches no finca are still reported under their own key.
        If mvarSuelo.Rows.Count > 0 Then
            For Each row As DataRow In mvarSuelo.Rows
                VSecuencia = Trim(row("EXPCATASTRAL")) & vSeparador & row("PCATASTRAL1") & row("PCATASTRAL2")
                If nvl(row("TIPOMOV"), "") <> "B" Then
                    ' A soil row whose facade type starts with "S" (any case) must have tipovalor
                    ' "2". The code 12 is shared with the solar check above.
                    If UCase(Left(row("TipoFachada"), 1)) = "S" And row("tipovalor") <> "2" Then
                        erroreshtml.insertaLinea(12, "En un reg de suelo se ha encontrado un tipo de valor incompatible con el tipo de fachada. Valor = " & row("tipovalor"), VSecuencia)
                    End If
                End If

                If Left(nvl(row("codentiorigen"), ""), 1) = "9" Then
                    If Not EsNumero(Trim(row("EXPCATASTRAL")), False) Then
                        erroreshtml.insertaLinea(131, "La entidad es de procedencia Gerencia y el expediente no es numérico", VSecuencia)
                    End If
                Else

                End If
            Next
        End If
        If mvarUniConstru.Rows.Count > 0 Then
            For Each row As DataRow In mvarUniConstru.Rows
                VSecuencia = Trim(row("EXPCATASTRAL")) & vSeparador & row("PCATASTRAL1") & row("PCATASTRAL2")
                If Left(nvl(row("codentiorigen"), ""), 1) = "9" Then
                    If Not EsNumero(Trim(row("EXPCATASTRAL")), False) Then
                        erroreshtml.insertaLinea(131, "La entidad es de procedencia Gerencia y el expediente no es numérico", VSecuencia)
                    End If
                Else

                End If
            Next
        End If
        '----------------------------------------------------------------------------------------------------------
        If mvarConstru.Rows.Count > 0 Then
            For Each row As DataRow In mvarConstru.Rows
                VSecuencia = Trim(row("EXPCATASTRAL")) & vSeparador & row("PCATASTRAL1") & row("PCATASTRAL2")
                ' A reform year that is present and accepted by esUnaFecha requires a reform type
                ' of R, O, E or I. A year that fails the date test skips this check.
                If Trim(nvl(row("anoreforma"), "")) <> "" And esUnaFecha(nvl(row("anoreforma"), ""), True) Then
                    If row("tiporeforma") <> "R" And row("tiporeforma") <> "O" And row("tiporeforma") <> "E" And row("tiporeforma") <> "I" Then
                        erroreshtml.insertaLinea(41, "En un reg de constru se ha especificado año de reformas, pero no el tipo de reforma. Valor = " & row("tiporeforma"), VSecuencia)
                    End If
                End If

                If Trim(nvl(row("tiporeforma"), "")) <> "" Then
                    ' Unlike the year test above, a year of only spaces is not treated as blank
                    ' here.
                    If nvl(row("anoreforma"), "") = "" Then
                        erroreshtml.insertaLinea(42, "En un reg de constru se ha especificado tipo de reforma, pero no año de reformas. Valor = " & row("anoreforma"), VSecuencia)
                    End If
                End If

                ' Only the stair and floor pairs C/OM, A/CC and E/SC identify a common local. A
                ' distribution mode on any other local gives error 102.
                If Trim(nvl(row("MODALIDADREPARTO"), "")) <> "" Then
                    If Not ((Trim(nvl(row("escalera"), "")) = "C" And Trim(nvl(row("Planta"), "")) = "OM") Or (Trim(nvl(row("escalera"), "")) = "A" And Trim(nvl(row("Planta"), "")) = "CC") Or (Trim(nvl(row("escalera"), "")) = "E" And Trim(nvl(row("Planta"), "")) = "SC")) Then
                        erroreshtml.insertaLinea(102, "Hay registros de reparto cuando el local figura como normal. Construccion: " & row("numorden"), VSecuencia)
                    End If
                End If


                If Trim(nvl(row("MODALIDADREPARTO"), "")) = "" Then
                    ' And binds tighter than Or in VB, so this matches the same three pairs as the
                    ' check above. Here it catches the reverse case: a common local with no
                    ' distribution mode (89).
                    If (Trim(nvl(row("escalera"), "")) = "C" And Trim(nvl(row("Planta"), "")) = "OM" Or Trim(nvl(row("escalera"), "")) = "A" And Trim(nvl(row("Planta"), "")) = "CC" Or Trim(nvl(row("escalera"), "")) = "E" And Trim(nvl(row("Planta"), "")) = "SC") Then
                        erroreshtml.insertaLinea(89, "El local figura como común pero no tiene código de reparto. Construccion: " & row("numorden"), VSecuencia)
                    End If
                End If

                If Left(nvl(row("codentiorigen"), ""), 1) = "9" Then
                    If Not EsNumero(Trim(row("EXPCATASTRAL")), False) Then
                        erroreshtml.insertaLinea(131, "La entidad es de procedencia Gerencia y el expediente no es numérico", VSecuencia)
                    End If
                Else

                End If
                '----------------------------------------------------------------------------------------------------------
                If Trim(nvl(row("MODALIDADREPARTO"), "")) <> "" And Trim(nvl(row("NUMORDENBIEN"), "")) <> "" And Trim(nvl(row("NUMORDENBIEN"), "")) <> "0000" Then
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "En un reg de constru se ha especificado Modalidad de reparto y cargo al mismo tiempo. Valor = " & row("MODALIDADREPARTO") & " - " & row("NUMORDENBIEN"), VSecuencia)
                End If

                If Trim(nvl(row("MODALIDADREPARTO"), "")) = "" And (Trim(nvl(row("NUMORDENBIEN"), "")) = "" Or Trim(nvl(row("NUMORDENBIEN"), "")) = "0000") Then
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "En un reg de constru no se ha especificado ni Modalidad de reparto ni cargo. Tendría que estar uno de los dos relleno", VSecuencia)
                End If
            Next
        End If

        If mvarCargos.Rows.Count > 0 Then
            For Each row As DataRow In mvarCargos.Rows
                VSecuencia = Trim(row("EXPCATASTRAL")) & vSeparador & row("PCATASTRAL1") & row("PCATASTRAL2")

                ' The fixed-number check runs only when EsNumero accepts the value. A cargo being
                ' added ("A") must then have a fixed number of 0.
                If EsNumero(row("numerofijo"), True) Then
                    If row("TipoMov") = "A" And Val(row("numerofijo")) <> 0 Then
                        erroreshtml.insertaLinea(59, "En un reg de cargo con tipo de movimiento 'A', se ha especificado número fijo improcedente. Valor = " & row("numerofijo"), VSecuencia)
                    End If
                End If
                ' The literal "000" together with a blank name means the fiscal municipality was
                ' not supplied. The street check below follows the same pattern.
                If row("munfiscal") = "000" And Trim(row("NombreMun")) = "" Then
                    erroreshtml.insertaLinea(65, "En un reg de cargo no se ha especificado el municipio del domicilio fiscal", VSecuencia)
                End If
                If row("CodVia") = "000" And Trim(row("NombreVia")) = "" Then
                    erroreshtml.insertaLinea(67, "En un reg de cargo no se ha cumplimentado correctamente las vías", VSecuencia)
                End If

                ' When the valuation flag is "S" in any case, the year annopm is required.
                If UCase(row("valoracionpm")) = "S" And Trim(row("annopm")) = "" Then
                    erroreshtml.insertaLinea(74, "En un reg de cargo está marcado con S la aplicación de valoración, pero no se ha indicado el año de la misma", VSecuencia)
                End If


                If Left(row("codentiorigen"), 1) = "9" Then
                    If Not EsNumero(Trim(row("EXPCATASTRAL")), False) Then
                        erroreshtml.insertaLinea(131, "La entidad es de procedencia Gerencia y el expediente no es numérico", VSecuencia)
                    End If
                Else

                End If
            Next
        End If

        If mvarReparto.Rows.Count > 0 Then
            For Each row As DataRow In mvarReparto.Rows
                VSecuencia = Trim(row("EXPCATASTRAL")) & vSeparador & row("PCATASTRAL1") & row("PCATASTRAL2")
                If Left(row("codentiorigen"), 1) = "9" Then
                    If Not EsNumero(Trim(row("EXPCATASTRAL")), False) Then
                        erroreshtml.insertaLinea(131, "La entidad es de procedencia Gerencia y el expediente no es numérico", VSecuencia)
                    End If
                Else

                End If
            Next
        End If

        If mvarLocales.Rows.Count > 0 Then
            For Each row As DataRow In mvarLocales.Rows
                VSecuencia = Trim(row("EXPCATASTRAL")) & vSeparador & row("PCATASTRAL1") & row("PCATASTRAL2")
                If Left(row("codentiorigen"), 1) = "9" Then
                    If Not EsNumero(Trim(row("EXPCATASTRAL")), False) Then
                        erroreshtml.insertaLinea(131, "La entidad es de procedencia Gerencia y el expediente no es numérico", VSecuencia)
                    End If
                Else

                End If
            Next
        End If

        ' The Boolean results are ignored. These validators run here so that their logged lines
        ' exist before the "Validación OK" pass below reads the error table.
        If Not comprobarRedundancias() Then
        End If

        If Not ValidaUsoDestinoTipolog() Then
        End If

        For Each row As DataRow In mvarFincas.Rows
            VSecuencia = Trim(row("EXPCATASTRAL")) & vSeparador & row("PCATASTRAL1") & row("PCATASTRAL2")
            ' Selects every line logged for this finca's key with NIVEL above 0. This includes
            ' lines from the child-table passes and both validators, because they use the same key
            ' format.
            Dim drArray As DataRow() = erroreshtml.getErrores().Select("NOMBRE = '" & VSecuencia & "'" & " AND NIVEL > " & 0)

            ' Only fincas with no such lines receive the informational "Validación OK" entry.
            If drArray.Length = 0 Then
                erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "Validación OK", VSecuencia)
            End If
        Next

        ' Exit Function keeps successful runs from falling into the Errores block.
        validaRestoErrores = True
        Exit Function
Errores:
        ' Err.Description is logged as a LEVEL_LEVE line. If the failure happens before any key is
        ' built, VSecuencia is still Nothing.
        erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_LEVE, "Error en la función 'validaRestoErrores'. Desc: " & Err.Description, VSecuencia)
    End Function

End Class
