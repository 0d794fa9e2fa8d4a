' A set of stand-alone numerical helpers, all using 1-based arrays with index 0 left unused. SOLVE
' solves a linear system by Gaussian elimination, and AjustaFuncionSegundoGrado builds normal
' equations and passes them to it. CalcAfin fits one of several 2D transformations between paired
' point sets, then uses TransfCo to compute residuals and an RMS error. The module also holds
' three randomized in-place quicksorts over late-bound arrays, a hex-pair-to-byte conversion, a
' weighted straight-line fit, and a formatter that turns decimal degrees into
' degrees-minutes-seconds text. No state is shared between the routines.
Option Explicit On


Public Module MatLib
    Public Sub SOLVE(ByVal ConstA As Double(,), ByVal b As Double(), ByVal ConstC As Double(), _
               ByVal N As Integer)
        'Resuelve un sistema de ecuaciones que resulta de una compensación por mínimos cuadrados.
        On Error GoTo ErrorHandler
        Dim AA(1, 1) As Double
        ' The matrix is stored as AA(column, equation): the first index picks the unknown and the
        ' second picks the equation whose right-hand side is C(equation). Row and column 0 are
        ' allocated but never used.
        ReDim AA(N, N)
        Dim C() As Double
        ReDim C(N)
        Dim M As Double, m1 As Double, m2 As Double
        Dim i As Integer, j As Integer, k As Integer, L As Integer
        'transfericmos las constantes para no cambiar su valor
        For i = 1 To N
            C(i) = ConstC(i)
            For j = 1 To N
                ' ConstA is copied with the same (column, equation) orientation, so SOLVE works on
                ' a non-symmetric matrix only if the caller uses that layout as well.
                ' Normal-equation matrices are symmetric, so for them the orientation does not
                ' matter.
                AA(j, i) = ConstA(j, i)
            Next j
        Next i

        ' triangulariza
        For i = 1 To N
            ' When the pivot is zero, this looks below it for the first equation k with a nonzero
            ' entry in column i. It swaps that equation's right-hand side and its coefficients
            ' from column i onward. Earlier columns of both rows are already zero, so they are not
            ' touched.
            If AA(i, i) = 0 And i <> N Then
                For k = i + 1 To N
                    If AA(i, k) <> 0 Then
                        ' cambia
                        m1 = C(i)
                        C(i) = C(k)
                        C(k) = m1

                        For j = i To N
                            m1 = AA(j, i)
                            AA(j, i) = AA(j, k)
                            AA(j, k) = m1
                        Next j
                        ' The jump leaves the search after the first usable row is swapped in, so
                        ' only one exchange happens per pivot.
                        GoTo 23
                    End If
                Next k
            End If
23:         For k = i + 1 To N
                ' If no nonzero pivot was found, M is 0 and the lower equations stay unchanged.
                ' That unknown then falls to the zero-diagonal branch during back substitution.
                If AA(i, i) <> 0 Then
                    ' Worked example with N=2, equations 2x+y=5 and x+3y=10. M = 1/2 = 0.5,
                    ' AA(2,2) becomes 3-0.5 = 2.5 and C(2) becomes 10-2.5 = 7.5, so b(2) = 7.5/2.5
                    ' = 3 and b(1) = (5-3)/2 = 1.
                    M = AA(i, k) / AA(i, i)
                Else
                    M = 0
                End If
                For j = i To N
                    AA(j, k) = AA(j, k) - AA(j, i) * M
                Next j
                C(k) = C(k) - C(i) * M
            Next k
        Next i

        ' desacopla

        If AA(N, N) = 0 Then
            ' A zero on the diagonal yields 0 for that unknown instead of a division error. The
            ' system is therefore "solved" even when it is singular.
            b(N) = 0
        Else
            b(N) = C(N) / AA(N, N)
        End If

        ' Back substitution runs from the last unknown up. m2 sums the already known unknowns
        ' times their coefficients in equation k. Each result is written into b, so the caller's
        ' array receives the solution.
        For k = N - 1 To 1 Step -1
            m2 = 0
            For j = k + 1 To N
                m2 = m2 + b(j) * AA(j, k)
            Next j
            If AA(k, k) = 0 Then
                b(k) = 0
            Else
                b(k) = (C(k) - m2) / AA(k, k)
            End If
        Next k

        Exit Sub
ErrorHandler:
        ' After a runtime error the error is only reported, and any entries of b not yet computed
        ' keep their previous contents.
        ShowError("MatLib.Solve", Nothing, False)
    End Sub

    'Algoritmo recursivo modificado que ordena de menor a mayor la matiz
    Public Sub QuickSortArray(ByRef Values As Object, ByVal min As Integer, ByVal max As Integer)
        ' Sorts Values(min..max), bounds inclusive, ascending and in place. Values is indexed and
        ' compared through late binding, so any indexable collection whose elements support < and
        ' >= works.
        Dim med_value As Object
        Dim hi As Integer
        Dim lo As Integer
        Dim i As Integer
        Dim rnd As New Random

        ' If min >= max, the list is sorted.
        If min >= max Then Exit Sub

        ' Pick a dividing item randomly.
        i = min + Math.Truncate(rnd.Next(max - min + 1))
        rnd = Nothing
        ' rnd.Next(n) returns 0..n-1, so the pivot index always lies in min..max. The pivot value
        ' is held aside, and slot min becomes the hole that the partition fills.
        med_value = Values(i)

        ' Swap the dividing item to the front of the list.
        Values(i) = Values(min)

        ' Separate the list into sublists.
        lo = min
        hi = max
        ' The hole alternates sides. A value below the pivot found from the top moves into the low
        ' hole, and a value not below it found from the bottom moves into the high hole. When the
        ' scans meet, the pivot drops into the remaining hole, with smaller values to its left and
        ' larger-or-equal values to its right.
        Do
            ' Look down from hi for a value < med_value.
            Do While Values(hi) >= med_value
                hi = hi - 1
                If hi <= lo Then Exit Do
            Loop
            If hi <= lo Then
                Values(lo) = med_value
                Exit Do
            End If

            ' Swap the lo and hi values.
            Values(lo) = Values(hi)

            ' Look up from lo for a value >= med_value.
            lo = lo + 1
            Do While Values(lo) < med_value
                lo = lo + 1
                If lo >= hi Then Exit Do
            Loop
            If lo >= hi Then
                lo = hi
                Values(hi) = med_value
                Exit Do
            End If

            ' Swap the lo and hi values.
            Values(hi) = Values(lo)
        Loop

        ' Sort the two sublists
        For i = lo - 1 To min + 1 Step -1
            ' The left part holds only values smaller than the pivot, and if this loop runs to
            ' completion, i ends at min. On the right, a leading run equal to the pivot is already
            ' in final position and is skipped. Example: 1,3,3,3,7 in slots 1..5 with pivot 3 at
            ' slot 2 leaves only slots 1..1 and 5..5 to recurse on.
            If Values(i) <> med_value Then Exit For
        Next i
        QuickSortArray(Values, min, i)

        For i = lo + 1 To max - 1
            If Values(i) <> med_value Then Exit For
        Next i
        QuickSortArray(Values, i, max)
    End Sub

    ''' <summary>
    ''' Same partition scheme as QuickSortArray, but the elements are ordered by their Medida
    ''' member, read through late binding. Whole objects are moved, not just their keys.
    ''' </summary>
    Public Sub QuickSortObjetos(ByRef Values As Object, ByVal min As Integer, ByVal max As Integer)
        Dim med_value As Object
        Dim hi As Integer
        Dim lo As Integer
        Dim i As Integer
        Dim rnd As New Random

        ' If min >= max, the list is sorted.
        If min >= max Then Exit Sub

        ' Pick a dividing item randomly.
        i = min + Math.Truncate(rnd.Next(max - min + 1))
        rnd = Nothing
        med_value = Values(i)

        ' Swap the dividing item to the front of the list.
        Values(i) = Values(min)

        ' Separate the list into sublists.
        lo = min
        hi = max
        Do
            ' Look down from hi for a value < med_value.
            Do While Values(hi).Medida >= med_value.Medida
                hi = hi - 1
                If hi <= lo Then Exit Do
            Loop
            If hi <= lo Then
                Values(lo) = med_value
                Exit Do
            End If

            ' Swap the lo and hi values.
            Values(lo) = Values(hi)

            ' Look up from lo for a value >= med_value.
            lo = lo + 1
            Do While Values(lo).Medida < med_value.Medida
                lo = lo + 1
                If lo >= hi Then Exit Do
            Loop
            If lo >= hi Then
                lo = hi
                Values(hi) = med_value
                Exit Do
            End If

            ' Swap the lo and hi values.
            Values(hi) = Values(lo)
        Loop

        ' Sort the two sublists
        For i = lo - 1 To min + 1 Step -1
            ' Duplicates of the pivot's Medida next to its final slot are skipped before
            ' recursing, as in QuickSortArray.
            If Values(i).medida <> med_value.medida Then Exit For
        Next i
        QuickSortObjetos(Values, min, i)

        For i = lo + 1 To max - 1
            If Values(i).medida <> med_value.medida Then Exit For
        Next i
        QuickSortObjetos(Values, i, max)
    End Sub
    ''' <summary>
    ''' Same partition scheme, with elements ordered by StrComp against the pivot. StrComp returns
    ''' -1, 0 or 1. Unlike the other two sorts, this one recurses on both sides without skipping
    ''' elements equal to the pivot.
    ''' </summary>
    Public Sub QuickSortString(ByRef Values As Object, ByVal min As Integer, ByVal max As Integer)
        Dim med_value As Object
        Dim hi As Integer
        Dim lo As Integer
        Dim i As Integer
        Dim rnd As New Random

        ' If min >= max, the list is sorted.
        If min >= max Then Exit Sub

        ' Pick a dividing item randomly.
        i = min + Math.Truncate(rnd.Next(max - min + 1))
        rnd = Nothing
        med_value = Values(i)

        ' Swap the dividing item to the front of the list.
        Values(i) = Values(min)

        ' Separate the list into sublists.
        lo = min
        hi = max
        Do
            ' Look down from hi for a value < med_value.
            Do While StrComp(Values(hi), med_value, StringComparison.CurrentCultureIgnoreCase) >= 0
                hi = hi - 1
                If hi <= lo Then Exit Do
            Loop
            If hi <= lo Then
                Values(lo) = med_value
                Exit Do
            End If

            ' Swap the lo and hi values.
            Values(lo) = Values(hi)

            ' Look up from lo for a value >= med_value.
            lo = lo + 1
            Do While StrComp(Values(lo), med_value, StringComparison.CurrentCultureIgnoreCase) = -1
                lo = lo + 1
                If lo >= hi Then Exit Do
            Loop
            If lo >= hi Then
                lo = hi
                Values(hi) = med_value
                Exit Do
            End If

            ' Swap the lo and hi values.
            Values(hi) = Values(lo)
        Loop

        ' Sort the two sublists
        QuickSortString(Values, min, lo - 1)
        QuickSortString(Values, lo + 1, max)
    End Sub

    ''' <summary>
    ''' pHomolog(i,1..2) are the source x,y and pHomolog(i,3..4) the target x,y for point i. MTransf
    ''' must allow indices 1..6: (1),(2),(5) give target X and (3),(4),(6) give target Y, as applied
    ''' by TransfCo. Tipo picks the model, and any error or rejected geometry returns False.
    ''' </summary>
    Public Function CalcAfin(ByRef pHomolog(,) As Double, ByRef NumpH As Integer, _
                             ByRef MTransf() As Double, ByRef ECMedio As Double, _
                             ByRef Mresi(,) As Double, Optional ByVal Tipo As Integer = 1) As Boolean
        Dim X_X1_2 As Double, Y_Y1_2 As Double, X1X1_2 As Double
        Dim Y1Y1_2 As Double, X_X1_Y_Y1 As Double, X_X1_X1X1_ As Double
        Dim Y_Y1_Y1Y1 As Double, X_X1_Y1Y1 As Double, Y_Y1_X1Y1 As Double
        Dim Y_Y1_X1X1 As Double, X_X1_X1Y1 As Double, RI As Double
        Dim SumX_X1 As Double, SumY_Y1 As Double
        Dim SumX1 As Double, SumY1 As Double
        Dim PMedX_X1 As Double, PMedY_Y1 As Double
        Dim PMedX1 As Double, PMedY1 As Double
        Dim i As Integer, u As Double, x1(,,) As Double
        Dim v() As Double, x2() As Double, x3() As Double, x4() As Double
        Dim xa As Double, ya As Double, xaT As Double, YaT As Double
        Dim xt As Double, yt As Double, Modulo As Double
        Dim Norma As Double, N1 As Double, N2 As Double
        On Error GoTo ErrorHandler
        ' Mresi is resized before validation, so it is cleared even when the function fails.
        ReDim Mresi(NumpH, 2)
        CalcAfin = True
        If NumpH < 1 Then GoTo SalirIncorrecto

        ReDim x1(NumpH, 3, 2)
        For i = 1 To NumpH
            SumX_X1 = SumX_X1 + pHomolog(i, 1)
            SumY_Y1 = SumY_Y1 + pHomolog(i, 2)
            SumX1 = SumX1 + pHomolog(i, 3)
            SumY1 = SumY1 + pHomolog(i, 4)
        Next i
        ' Centroids of both point sets. Working with centred coordinates lets the linear part be
        ' solved without the translation, and the translation is recovered from the means
        ' afterwards.
        PMedX_X1 = SumX_X1 / NumpH
        PMedY_Y1 = SumY_Y1 / NumpH
        PMedX1 = SumX1 / NumpH
        PMedY1 = SumY1 / NumpH

        For i = 1 To NumpH
            ' trasladamos al baricentro
            x1(i, 1, 1) = pHomolog(i, 1) - PMedX_X1
            x1(i, 1, 2) = pHomolog(i, 2) - PMedY_Y1
            x1(i, 2, 1) = pHomolog(i, 3) - PMedX1
            x1(i, 2, 2) = pHomolog(i, 4) - PMedY1
            ' The sums are, in order: Σxs², Σys², Σxs·ys, Σxs·xt, Σys·xt, Σxs·yt and Σys·yt, all
            ' over centred coordinates, where s is source and t is target.
            X_X1_2 = X_X1_2 + x1(i, 1, 1) * x1(i, 1, 1) 'calculo de productos acumulados
            Y_Y1_2 = Y_Y1_2 + x1(i, 1, 2) * x1(i, 1, 2)
            X_X1_Y_Y1 = X_X1_Y_Y1 + x1(i, 1, 1) * x1(i, 1, 2)
            X_X1_X1X1_ = X_X1_X1X1_ + x1(i, 1, 1) * x1(i, 2, 1)
            Y_Y1_Y1Y1 = Y_Y1_Y1Y1 + x1(i, 1, 2) * x1(i, 2, 1)
            X_X1_Y1Y1 = X_X1_Y1Y1 + x1(i, 1, 1) * x1(i, 2, 2)
            Y_Y1_X1Y1 = Y_Y1_X1Y1 + x1(i, 1, 2) * x1(i, 2, 2)
        Next i

        ' aquí se prepara el sistema de ecuaciones según la transformación pedida (tipo)
        N1 = X_X1_2 * Y_Y1_2 - X_X1_Y_Y1 * X_X1_Y_Y1
        ' N1 is the determinant of the 2x2 source normal matrix, and N1/N2 lies between 0 and 1,
        ' approaching 0 as the source points become collinear. Example: Σxs²=4, Σys²=1, Σxs·ys=1.9
        ' gives N1=0.39 and N2=7.61. The ratio is about 0.05, so Tipo 4 or 5 is rejected.
        N2 = X_X1_2 * Y_Y1_2 + X_X1_Y_Y1 * X_X1_Y_Y1
        If Tipo = -3 Or Tipo = 3 Or Tipo = 4 Or Tipo = 5 Then
            If N2 = 0 Then GoTo ErrorHandler
            If Tipo <> 3 And Tipo <> -3 And N1 / N2 < 0.1 Then GoTo ErrorHandler
        End If
        Select Case Tipo
            ' Single scale a with the Y axis reversed: X = a·x + t1 and Y = -a·y + t2. Each
            ' translation makes the centroids map onto each other.
            Case -6 'Tipo POE PAD
                MTransf(1) = (X_X1_X1X1_ - Y_Y1_X1Y1) / (X_X1_2 + Y_Y1_2)
                MTransf(2) = 0.0#
                MTransf(5) = PMedX1 - MTransf(1) * PMedX_X1
                MTransf(3) = 0.0#
                MTransf(4) = -MTransf(1)
                MTransf(6) = PMedY1 - MTransf(4) * PMedY_Y1
            ' Full six-parameter affine fit. X and Y are each solved by Cramer's rule on the 2x2
            ' normal system, whose determinant is N1.
            Case 4, 5
                MTransf(1) = (X_X1_X1X1_ * Y_Y1_2 - Y_Y1_Y1Y1 * X_X1_Y_Y1) / N1
                MTransf(2) = (Y_Y1_Y1Y1 * X_X1_2 - X_X1_X1X1_ * X_X1_Y_Y1) / N1
                MTransf(3) = (X_X1_Y1Y1 * Y_Y1_2 - Y_Y1_X1Y1 * X_X1_Y_Y1) / N1
                MTransf(4) = (Y_Y1_X1Y1 * X_X1_2 - X_X1_Y1Y1 * X_X1_Y_Y1) / N1
                MTransf(5) = PMedX1 - MTransf(1) * PMedX_X1 - MTransf(2) * PMedY_Y1
                MTransf(6) = PMedY1 - MTransf(3) * PMedX_X1 - MTransf(4) * PMedY_Y1
            ' Similarity with reflection, using the matrix [a b; b -a] with a = Norma/N2 and b =
            ' u/N2. The translation works out to mean target minus the matrix times mean source.
            Case -3
                ' calcular la traslacion
                Norma = X_X1_X1X1_ - Y_Y1_X1Y1
                u = X_X1_Y1Y1 + Y_Y1_Y1Y1
                N2 = X_X1_2 + Y_Y1_2
                RI = SumY1 * N2 + Norma * SumY_Y1 - u * SumX_X1
                xt = SumX1 * N2 - Norma * SumX_X1 - u * SumY_Y1
                xa = N2 * NumpH
                MTransf(1) = Norma / N2
                MTransf(2) = u / N2
                MTransf(5) = xt / xa
                MTransf(3) = u / N2
                MTransf(4) = -Norma / N2
                MTransf(6) = RI / xa
            ' Similarity (rotation plus uniform scale), using the matrix [a -b; b a]. Here a =
            ' Σ(xs·xt+ys·yt)/Σ(xs²+ys²) and b = Σ(xs·yt-ys·xt) over the same denominator.
            Case 3
                Norma = X_X1_X1X1_ + Y_Y1_X1Y1
                u = X_X1_Y1Y1 - Y_Y1_Y1Y1
                N2 = X_X1_2 + Y_Y1_2
                RI = SumY1 * N2 - Norma * SumY_Y1 - u * SumX_X1
                xt = SumX1 * N2 - Norma * SumX_X1 + u * SumY_Y1
                xa = N2 * NumpH
                MTransf(1) = Norma / N2
                MTransf(2) = -u / N2
                MTransf(5) = xt / xa
                MTransf(3) = u / N2
                MTransf(4) = Norma / N2
                MTransf(6) = RI / xa
            Case 2
                Norma = X_X1_X1X1_ + Y_Y1_X1Y1
                u = X_X1_Y1Y1 - Y_Y1_Y1Y1
                N2 = X_X1_2 + Y_Y1_2
                'calcular el coseno y seno del giro
                Modulo = Math.Sqrt((Norma / N2) * (Norma / N2) + (u / N2) * (u / N2))
                Norma = Norma / Modulo
                u = u / Modulo

                'calculo la traslacion
                RI = SumY1 * N2 - Norma * SumY_Y1 - u * SumX_X1
                xt = SumX1 * N2 - Norma * SumX_X1 + u * SumY_Y1
                xa = N2 * NumpH

                MTransf(1) = Norma / N2
                MTransf(2) = -u / N2
                MTransf(5) = xt / xa
                MTransf(3) = u / N2
                MTransf(4) = Norma / N2
                MTransf(6) = RI / xa
            ' Translation only, equal to the difference of the two centroids. Any Tipo not listed
            ' here leaves MTransf as the caller passed it.
            Case 1
                MTransf(1) = 1
                MTransf(2) = 0
                MTransf(5) = (SumX1 - SumX_X1) / NumpH
                MTransf(3) = 0
                MTransf(4) = 1
                MTransf(6) = (SumY1 - SumY_Y1) / NumpH
        End Select
        ' ahora calculamos primero los homonimos del grupo 2 y hallamos los residuos
        For i = 1 To NumpH
            ' Centred source points are transformed, and the added translation is subtracted
            ' again. The residual is therefore the linear part applied to the centred source,
            ' minus the centred target, stored as predicted minus observed.
            xa = x1(i, 1, 1)
            ya = x1(i, 1, 2)
            TransfCo(MTransf, xa, ya, xaT, YaT)
            x1(i, 3, 1) = xaT - MTransf(5) - x1(i, 2, 1)
            x1(i, 3, 2) = YaT - MTransf(6) - x1(i, 2, 2)
        Next i
        ' Calculamos la ECM y diferenciamos si es iso-similaridad
        ECMedio = 0
        For i = 1 To NumpH
            Mresi(i, 1) = x1(i, 3, 1)
            Mresi(i, 2) = x1(i, 3, 2)
            ECMedio = ECMedio + (x1(i, 3, 1) * x1(i, 3, 1)) + (x1(i, 3, 2) * x1(i, 3, 2))

        Next i
        ' The RMS error divides the squared residual sum by 2n minus the number of parameters: 2
        ' for Tipo 1, 3 for 2, 4 for ±3 and 6 otherwise. Example: Tipo 3 with 4 points and a sum
        ' of 0.08 gives √(0.08/4) ≈ 0.141. With too few points it is reported as 0.
        Select Case Tipo
            Case 1
                If NumpH > 1 Then
                    ECMedio = Math.Sqrt(ECMedio / (2 * NumpH - 2))
                Else
                    ECMedio = 0
                End If
            Case 2
                If NumpH > 2 Then
                    ECMedio = Math.Sqrt(ECMedio / (2 * NumpH - 3))
                Else
                    ECMedio = 0
                End If
            Case 3, -3
                If NumpH > 2 Then
                    ECMedio = Math.Sqrt(ECMedio / (2 * NumpH - 4))
                Else
                    ECMedio = 0
                End If
            Case Else
                If NumpH > 3 Then
                    ECMedio = Math.Sqrt(ECMedio / (2 * NumpH - 6))
                Else
                    ECMedio = 0
                End If
        End Select

        Exit Function

SalirIncorrecto:
' Validation failures jump here as well as runtime errors. The result is False, and MTransf may
' already be partly written.
ErrorHandler:
        CalcAfin = False
    End Function
    Private Sub TransfCo(ByVal MTransf() As Double, ByVal X As Double, ByVal Y As Double, _
                ByRef XT As Double, ByRef YT As Double)
        ' Applies the six-coefficient affine stored in MTransf to one point.
        XT = MTransf(1) * X + MTransf(2) * Y + MTransf(5)
        YT = MTransf(3) * X + MTransf(4) * Y + MTransf(6)
    End Sub

    ''' <summary>
    ''' Fits X = b1·x + b2·y + b3·xy + b4 + b5·x² + b6·y², taking x,y from columns 3,4 and the
    ''' observed values from column 1 (into BX) or column 2 (into BY). The coefficients are written
    ''' into the caller's BX and BY, which must allow indices 1..6.
    ''' </summary>
    Public Function AjustaFuncionSegundoGrado(ByVal Mat_Puntos(,) As Double, ByVal Num_PuntosHomologos As Integer, ByVal BX() As Double, ByVal BY() As Double) As Boolean
        Dim Mat_XY(0 To 6, 0 To 6) As Double
        Dim Mat_TerIndep_X(0 To 6) As Double
        Dim Mat_TerIndep_Y(0 To 6) As Double
        Dim x, Y As Double, i, j As Integer
        Dim Cod_Res As Boolean
        ' BX and BY are zeroed first, so with fewer than four points the caller receives all-zero
        ' coefficients.
        For i = 1 To 6
            For j = 1 To 6
                Mat_XY(i, j) = 0
            Next
            BX(i) = 0
            Mat_TerIndep_X(i) = 0
            BY(i) = 0
            Mat_TerIndep_Y(i) = 0
        Next

        For i = 1 To Num_PuntosHomologos
            x = Mat_Puntos(i, 3)
            Y = Mat_Puntos(i, 4)
            ' Mat_XY(k, r) accumulates Σ term_r·term_k, where the terms are ordered x, y, xy, 1,
            ' x², y². Mat_TerIndep(r) accumulates Σ term_r·observed, so each r is one normal
            ' equation in the (column, equation) layout SOLVE expects.
            Mat_XY(1, 1) = Mat_XY(1, 1) + x * x
            Mat_XY(2, 1) = Mat_XY(2, 1) + (x * Y)
            Mat_XY(3, 1) = Mat_XY(3, 1) + (x * x * Y)
            Mat_XY(4, 1) = Mat_XY(4, 1) + (x)
            Mat_XY(5, 1) = Mat_XY(5, 1) + (x * x * x)
            Mat_XY(6, 1) = Mat_XY(6, 1) + (x * Y * Y)

            Mat_TerIndep_X(1) = Mat_TerIndep_X(1) + x * Mat_Puntos(i, 1)
            Mat_TerIndep_Y(1) = Mat_TerIndep_Y(1) + x * Mat_Puntos(i, 2)
            Mat_XY(1, 2) = Mat_XY(1, 2) + (Y * x)
            Mat_XY(2, 2) = Mat_XY(2, 2) + (Y * Y)
            Mat_XY(3, 2) = Mat_XY(3, 2) + (Y * x * Y)
            Mat_XY(4, 2) = Mat_XY(4, 2) + (Y)
            Mat_XY(5, 2) = Mat_XY(5, 2) + (Y * x * x)
            Mat_XY(6, 2) = Mat_XY(6, 2) + (Y * Y * Y)

            Mat_TerIndep_X(2) = Mat_TerIndep_X(2) + Y * Mat_Puntos(i, 1)
            Mat_TerIndep_Y(2) = Mat_TerIndep_Y(2) + Y * Mat_Puntos(i, 2)
            Mat_XY(1, 3) = Mat_XY(1, 3) + (x * Y * x)
            Mat_XY(2, 3) = Mat_XY(2, 3) + (x * Y * Y)
            Mat_XY(3, 3) = Mat_XY(3, 3) + (x * Y * x * Y)
            Mat_XY(4, 3) = Mat_XY(4, 3) + (x * Y)
            Mat_XY(5, 3) = Mat_XY(5, 3) + (x * Y * x * x)
            Mat_XY(6, 3) = Mat_XY(6, 3) + (x * Y * Y * Y)

            Mat_TerIndep_X(3) = Mat_TerIndep_X(3) + x * Y * Mat_Puntos(i, 1)
            Mat_TerIndep_Y(3) = Mat_TerIndep_Y(3) + x * Y * Mat_Puntos(i, 2)
            Mat_XY(1, 4) = Mat_XY(1, 4) + (x)
            Mat_XY(2, 4) = Mat_XY(2, 4) + (Y)
            Mat_XY(3, 4) = Mat_XY(3, 4) + (x * Y)
            Mat_XY(4, 4) = Mat_XY(4, 4) + 1
            Mat_XY(5, 4) = Mat_XY(5, 4) + (x * x)
            Mat_XY(6, 4) = Mat_XY(6, 4) + (Y * Y)

            Mat_TerIndep_X(4) = Mat_TerIndep_X(4) + Mat_Puntos(i, 1)
            Mat_TerIndep_Y(4) = Mat_TerIndep_Y(4) + Mat_Puntos(i, 2)
            Mat_XY(1, 5) = Mat_XY(1, 5) + (x * x * x)
            Mat_XY(2, 5) = Mat_XY(2, 5) + (x * x * Y)
            Mat_XY(3, 5) = Mat_XY(3, 5) + (x * x * x * Y)
            Mat_XY(4, 5) = Mat_XY(4, 5) + (x * x)
            Mat_XY(5, 5) = Mat_XY(5, 5) + (x * x * x * x)
            Mat_XY(6, 5) = Mat_XY(6, 5) + (x * x * Y * Y)

            Mat_TerIndep_X(5) = Mat_TerIndep_X(5) + x * x * Mat_Puntos(i, 1)
            Mat_TerIndep_Y(5) = Mat_TerIndep_Y(5) + x * x * Mat_Puntos(i, 2)
            Mat_XY(1, 6) = Mat_XY(1, 6) + (Y * Y * x)
            Mat_XY(2, 6) = Mat_XY(2, 6) + (Y * Y * Y)
            Mat_XY(3, 6) = Mat_XY(3, 6) + (Y * Y * x * Y)
            Mat_XY(4, 6) = Mat_XY(4, 6) + (Y * Y)
            Mat_XY(5, 6) = Mat_XY(5, 6) + (Y * Y * x * x)
            Mat_XY(6, 6) = Mat_XY(6, 6) + (Y * Y * Y * Y)

            Mat_TerIndep_X(6) = Mat_TerIndep_X(6) + Y * Y * Mat_Puntos(i, 1)
            Mat_TerIndep_Y(6) = Mat_TerIndep_Y(6) + Y * Y * Mat_Puntos(i, 2)
        Next i

        ' The number of terms depends on the point count: 8 or more points fit all six terms, 6 or
        ' 7 fit five, and 4 or 5 fit four (x, y, xy, constant).
        If Num_PuntosHomologos >= 8 Then
            SOLVE(Mat_XY, BX, Mat_TerIndep_X, 6)
            SOLVE(Mat_XY, BY, Mat_TerIndep_Y, 6)
        ElseIf Num_PuntosHomologos >= 6 Then
            SOLVE(Mat_XY, BX, Mat_TerIndep_X, 5)
            BX(6) = 0
            BY(6) = 0
            ' For Y, the y² equation and column are moved into slot 5, so the five-term system
            ' drops x² rather than y². Mat_XY is only changed here, after the X solve has already
            ' used it.
            Mat_TerIndep_Y(5) = Mat_TerIndep_Y(6)
            For i = 1 To 5
                Mat_XY(i, 5) = Mat_XY(i, 6)
                Mat_XY(5, i) = Mat_XY(6, i)
            Next
            Mat_XY(5, 5) = Mat_XY(6, 6)
            SOLVE(Mat_XY, BY, Mat_TerIndep_Y, 5)
            ' Moves the solved y² coefficient back to its own slot and clears the x² coefficient.
            BY(6) = BY(5)
            BY(5) = 0
        ElseIf Num_PuntosHomologos >= 4 Then
            SOLVE(Mat_XY, BX, Mat_TerIndep_X, 4)
            SOLVE(Mat_XY, BY, Mat_TerIndep_Y, 4)
            BX(6) = 0
            BY(6) = 0
            BX(5) = 0
            BY(5) = 0
        Else
            MessageBox.Show("Falta: programar que hacer cuando hay menos de 4 puntos")
        End If
        ' Returns True exactly when there were enough points for one of the fits above.
        AjustaFuncionSegundoGrado = (Num_PuntosHomologos >= 4)


    End Function

    ''' <summary>
    ''' Reads the first two characters as high and low nibbles. Example: "3F" gives 3·16+15 = 63.
    ''' </summary>
    Public Function ConvertHexByteToDecimal(hexValue As String) As Byte
        Return ConvertHexCharToDecimal(Mid(hexValue, 1, 1)) * 16 + ConvertHexCharToDecimal(Mid(hexValue, 2, 1))
    End Function

    Public Function ConvertHexCharToDecimal(hexValue As String) As Byte
        ' Only the digits and uppercase A–F are matched. Any other input, lowercase letters
        ' included, matches no case and returns the Byte default, 0.
        Select Case hexValue
            Case "0"
                ConvertHexCharToDecimal = 0
            Case "1"
                ConvertHexCharToDecimal = 1
            Case "2"
                ConvertHexCharToDecimal = 2
            Case "3"
                ConvertHexCharToDecimal = 3
            Case "4"
                ConvertHexCharToDecimal = 4
            Case "5"
                ConvertHexCharToDecimal = 5
            Case "6"
                ConvertHexCharToDecimal = 6
            Case "7"
                ConvertHexCharToDecimal = 7
            Case "8"
                ConvertHexCharToDecimal = 8
            Case "9"
                ConvertHexCharToDecimal = 9
            Case "A"
                ConvertHexCharToDecimal = 10
            Case "B"
                ConvertHexCharToDecimal = 11
            Case "C"
                ConvertHexCharToDecimal = 12
            Case "D"
                ConvertHexCharToDecimal = 13
            Case "E"
                ConvertHexCharToDecimal = 14
            Case "F"
                ConvertHexCharToDecimal = 15
        End Select
    End Function

    ''' <summary>
    ''' Weighted least squares for Y = a·X + B over indices 1..n, always returning True. If the
    ''' weighted X values do not vary, the denominator of a is 0, and Double division then gives
    ''' infinity or NaN rather than an error.
    ''' </summary>
    Public Function AjustaFuncionLinealConPesos(ByVal X() As Double, ByVal Y() As Double, ByVal Peso() As Double, ByVal n As Long, ByRef a As Double, ByRef B As Double) As Boolean

        ' calculo el ajuste por minimos cuadrados de la función Y=aX+B con pesos
        Dim sumaX As Double, sumaY As Double, sumaX2 As Double
        Dim sumaXY As Double, suma_Pesos As Double, sumaP_X_Y As Double
        Dim i As Long
        sumaX = 0
        sumaY = 0
        sumaX2 = 0
        sumaXY = 0
        suma_Pesos = 0
        For i = 1 To n
            sumaX = sumaX + X(i) * Peso(i)
            sumaX2 = sumaX2 + X(i) * X(i) * Peso(i)
            sumaY = sumaY + Y(i) * Peso(i)
            sumaP_X_Y = sumaP_X_Y + Y(i) * Y(i) * Peso(i)
            sumaXY = sumaXY + X(i) * Y(i) * Peso(i)
            suma_Pesos = suma_Pesos + Peso(i)
        Next i
        ' Example: points (0,1), (1,3), (2,5) with unit weights. The sums are 3, 3, 5, 9 and 13,
        ' so a = (39-27)/(15-9) = 2 and B = (9-6)/3 = 1.
        a = (suma_Pesos * sumaXY - sumaY * sumaX) / (suma_Pesos * sumaX2 - sumaX * sumaX)
        B = (sumaY - a * sumaX) / suma_Pesos
        AjustaFuncionLinealConPesos = True

    End Function

    ''' <summary>
    ''' Formats decimal degrees as degrees, minutes and seconds with a hemisphere letter. Valor is
    ''' ByVal, so changing its sign here does not affect the caller. On any exception the error is
    ''' reported and an empty string is returned.
    ''' </summary>
    Public Function CalculaGradosMinutos(Valor As Double, tipo As String) As String
        Dim Resultado As String = ""
        Try
            Dim ValorAux As Double = Valor
            Dim Direccion As String
            Dim Grados As Double, Minutos As Double, Segundos As Double
            Dim SegundosEntero As Double, SegundosDecimal As Double, Segundos_resultado As String
            ' Any tipo other than "LONGITUD" is treated as latitude, and a latitude of exactly 0
            ' is labelled S.
            If tipo = "LONGITUD" Then
                If Valor < 0 Then
                    Direccion = "O"
                    Valor = -Valor
                Else
                    Direccion = "E"
                End If
            Else
                If Valor > 0 Then
                    Direccion = "N"
                Else
                    Direccion = "S"
                    Valor = -Valor
                End If
            End If
            ' Degrees and minutes are truncated, and the fractional remainder is carried on at
            ' ×60. Example: longitude -3.5 gives O, 3°, 60·0.5 = 30' and 0 seconds, so the result
            ' is "3° 30' 0.00'' O".
            Grados = Math.Floor(Valor)
            Valor = 60 * (Valor - Grados)
            Minutos = Math.Floor(Valor)
            Valor = 60 * (Valor - Minutos)
            SegundosDecimal = Valor
            If SegundosDecimal > 0 Then
                Segundos_resultado = CType(SegundosDecimal, String)

                ' Longer seconds text is cut to its first five characters, not rounded. For
                ' example, "12.3456" becomes "12.34", while a six-character text such as "12.345"
                ' is kept.
                If Segundos_resultado.Length > 6 Then
                    Segundos_resultado = SegundosDecimal.ToString().Substring(0, 5)
                End If
                ' Number-to-text conversion follows the current culture, so a decimal comma is
                ' changed to a point to keep the output uniform.
                Segundos_resultado = Segundos_resultado.Replace(",", ".")
            Else
                ' This branch is reached only when the seconds are exactly 0, since the value has
                ' already been made non-negative.
                Segundos_resultado = CType(SegundosDecimal, String) + ".00"
            End If
            Resultado = CType(Grados, String) + "° " + CType(Minutos, String) + "' " + Segundos_resultado + "''" + " " + Direccion
        Catch ex As Exception
            ShowError("CalculaGradosMinutos", ex, False)
            Resultado = ""
        End Try

        Return Resultado

    End Function

End Module
