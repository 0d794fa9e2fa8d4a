' Merges construction enclosures that are too thin to stand alone into a neighbouring enclosure,
' and offers two small DataTable helpers for field lookup and record display.
' EliminaRecintosMinusculos sorts the input objects by whether they are tiny and whether they lie
' in the optional parcel polygon. It then absorbs the tiny ones in two passes, first those outside
' the parcel and then those inside, preferring the neighbour that shares the longest border with
' each one. Neighbours are changed in place through their shape property, so the original shapes
' are saved first and put back if any error reaches the handler. ExisteCampo and dtInvertido only
' read the columns they are given and share no state with the merge.
Imports CatObjects
Imports ValidaCU1.modCadenas
Imports CatObjects.CsGeneral
Imports CatObjects.CsMapInfo2
Imports ValidaCU1.modTrazas
Imports ValidaCU1.VBGeneral
Partial Public Module Accesorios


    ''' <summary>
    ''' Returns the input objects with tiny enclosures folded into neighbours; a merged tiny object
    ''' is dropped, and a merge that splits into several pieces adds clones of the tiny object for
    ''' the extra pieces. ToleranciaMinuscula drives both the thinness test and the minimum shared
    ''' border, while ToleranciaPuntos is the snapping tolerance passed to the geometry calls. Each
    ''' object is reached late-bound and must expose a Polygon shape property and a Clonar method.
    ''' </summary>
    Public Function EliminaRecintosMinusculos(ColConstru As Collection, ToleranciaMinuscula As Double, ToleranciaPuntos As Double, Optional ShapeParcela As Polygon = Nothing) As Collection
        ' Every runtime error goes to Salida instead of the caller, including the exceptions
        ' thrown below when a union returns Nothing.
        On Error GoTo Salida

        Dim ColSinMinusculas As New Collection
        Dim ColUsoMinusculo As New Collection
        Dim ColMinusculas As New Collection

        '15/07/2021
        Dim ColMinusculasError As New Collection
        ' Shapes in input order, captured before any merge so the handler can restore each object
        ' by position.
        Dim ColFormasOrig As New Collection

        ' With zero or one object there is nothing to merge into, so a new collection holding the
        ' same members is returned.
        If ColConstru.Count = 0 Then
            EliminaRecintosMinusculos = New Collection
            Exit Function
        End If

        If ColConstru.Count = 1 Then
            EliminaRecintosMinusculos = New Collection
            EliminaRecintosMinusculos.Add(ColConstru.Item(1), "", "")
            Exit Function
        End If

        ' A non-positive tolerance turns the process off; the objects are returned unchanged in a
        ' new collection.
        If ToleranciaMinuscula <= 0 Then
            EliminaRecintosMinusculos = New Collection
            For Each c As Object In ColConstru
                EliminaRecintosMinusculos.Add(c, "", "")
            Next
            Exit Function
        End If

        Dim i As Integer
        Dim bOk1, bOK2 As Boolean
        For Each c As Object In ColConstru
            ColFormasOrig.Add(c.shape)
        Next
        For Each c As Object In ColConstru
            bOk1 = False
            bOK2 = True

            Dim shp As Polygon
            shp = c.shape

            Dim dLongMaxPer As Double
            ' Area divided by the bounding-box diagonal approximates the enclosure's width: a 10 x
            ' 0.2 rectangle has area 2 and a diagonal of about 10.002, giving about 0.2, while a
            ' 10 x 10 square gives about 7.07.
            dLongMaxPer = Math.Sqrt(shp.Extent.Width * shp.Extent.Width + shp.Extent.Height * shp.Extent.Height)
            dLongMaxPer = shp.Area / dLongMaxPer

            ' A low ratio alone is not enough. The shape is also passed to PoliExpand at minus
            ' half the tolerance (-0.25 for a tolerance of 0.5), and it counts as tiny only if
            ' less than 0.01 of area remains.
            If dLongMaxPer < ToleranciaMinuscula Then 'INICIAL
                Dim RecintoExp1 As Polygon
                RecintoExp1 = PoliExpand(0, -(ToleranciaMinuscula / 2), ShapeTypeConstants.moShapeTypePolygon, shp, 0.001, 0.00005)
                If RecintoExp1.Area < 0.01 Then
                    bOk1 = True
                End If
            End If

            '01/02/2021
            bOK2 = True
            ' Without a parcel every object counts as inside, so the first pass and the kept-as-is
            ' group stay empty.
            If Not ShapeParcela Is Nothing Then

                Dim PtoCentroide As Point
                PtoCentroide = CentroideRapido(shp, ToleranciaPuntos / 10)

                If Not PtoCentroide Is Nothing Then
                    bOK2 = ShapeParcela.IsPointIn(PtoCentroide)
                Else
                    ' When no centroid is found, the shape counts as inside only if every vertex
                    ' of every part lies in the parcel. One outside vertex leaves bOK2 False even
                    ' though only the inner loop is exited.
                    bOK2 = True
                    For Each parti As Points In CType(shp, Polygon).Parts

                        For Each p As Point In parti
                            If ShapeParcela.IsPointIn(p) = False Then
                                bOK2 = False
                                Exit For
                            End If
                        Next
                    Next
                End If
            End If

            ' Four groups: tiny and inside the parcel (merged second), tiny and outside (merged
            ' first), normal and inside (merge targets), normal and outside (kept as is).
            If bOk1 Then
                If bOK2 Then
                    ColUsoMinusculo.Add(c, "", "")
                Else
                    ColMinusculasError.Add(c, "", "")
                End If
            Else
                If bOK2 Then
                    ColSinMinusculas.Add(c, "", "")
                Else
                    ColMinusculas.Add(c, "", "")
                End If
            End If
        Next

        Dim objType As [Object]
        Dim Len As Double
        ' Tiny enclosures outside the parcel are walked from last to first, so entries with a
        ' lower index are still unprocessed and can serve as merge targets for the current one.
        For i = ColMinusculasError.Count To 1 Step -1

            objtype = ColMinusculasError.Item(i)
            ' This is the minimum shared border a neighbour must beat: a quarter of the perimeter
            ' less the tolerance, floored at zero. For the 10 x 0.2 strip with tolerance 0.5 it is
            ' 20.4 / 4 - 0.5 = 4.6.
            Len = ((objtype.shape.Perimeter) / 4) - ToleranciaMinuscula
            If Len < 0 Then Len = 0

            Dim objAnterior As Object

            'Anterior
            Dim colParaUnir As Object
            objAnterior = Nothing
            ' Among the normal enclosures inside the parcel, the winner is the one whose outline
            ' overlaps this outline for the greatest total length. Len is raised to each winner's
            ' length, so a later candidate must share more.
            For Each objType1 As [Object] In ColSinMinusculas

                If ShapeBoxOverlap(objtype.shape, objType1.shape, ToleranciaPuntos) Then
                    ' The shared border is measured by intersecting both outlines as lines and
                    ' summing the lengths of the resulting pieces.
                    colParaUnir = LineOper(LineOperType.Interseccionar, ToleranciaPuntos, PoliAsLine(objtype.shape), PoliAsLine(objType1.shape))
                    Dim longAnter As Double
                    longAnter = 0
                    For Each Lin As CatObjects.Line In colParaUnir
                        longAnter += Lin.Length
                    Next
                    If longAnter > Len Then
                        Len = longAnter
                        objAnterior = objtype1
                    End If
                End If
            Next

            ' Only if no normal neighbour qualifies does the search fall back to the unprocessed
            ' tiny outside enclosures. Merging into one of them enlarges its shape, and that
            ' enlarged shape is what its own turn then works with.
            If objAnterior Is Nothing Then
                For j As Integer = i - 1 To 1 Step -1
                    Dim objType1 As [Object]
                    objType1 = ColMinusculasError.Item(j)

                    If ShapeBoxOverlap(objtype.shape, objType1.shape, ToleranciaPuntos) Then
                        colParaUnir = LineOper(LineOperType.Interseccionar, ToleranciaPuntos, PoliAsLine(objtype.shape), PoliAsLine(objType1.shape))
                        Dim longAnter As Double
                        longAnter = 0
                        For Each Lin As CatObjects.Line In colParaUnir
                            longAnter += Lin.Length
                        Next
                        If longAnter > Len Then
                            Len = longAnter
                            objAnterior = objtype1
                        End If
                    End If

                Next


            End If

            'Si no hay ninguno anterior buscmos un posterior
            If objAnterior Is Nothing Then
                ' Last resort: a normal neighbour that contains every vertex of this enclosure, so
                ' the tiny shape lies within it. The first such neighbour is taken.
                For Each objType1 As [Object] In ColSinMinusculas
                    If ShapeBoxOverlap(objtype.shape, objType1.shape, ToleranciaPuntos) Then
                        Dim Encontrado As Boolean = False
                        For Each parti As Points In objtype.shape.Parts
                            For Each p As Point In parti
                                If objtype1.shape.IsPointIn(p) = False Then
                                    Encontrado = True
                                    Exit For
                                End If
                            Next
                            If Encontrado Then Exit For

                        Next
                        If Encontrado = False Then
                            objAnterior = objtype1
                            Exit For
                        End If
                    End If
                Next
            End If


            ' The chosen neighbour's shape becomes the union. The tiny object itself is added to
            ' no list, so it leaves the result.
            If Not objAnterior Is Nothing Then

                Dim ColUnir As New Collection
                ColUnir.Add(objAnterior.shape, "", "")
                ColUnir.Add(objtype.shape, "", "")

                'Primero probar con una mínima tolerancia para evitar errores (ver si acelera el proceso)
                 ColUnir = UnePoligonos(ColUnir, ToleranciaPuntos, 0.00005) 'Ver si esto merece la pena (elimina muchos errores sin hecho geométricos)


                ' If the union at the base tolerance is Nothing or empty, it is retried at three
                ' times ToleranciaPuntos. Only this retry checks the union against the neighbour's
                ' area: with a neighbour of 100 and a sliver of 2, it must exceed 100. Any other
                ' outcome keeps the tiny enclosure as a separate object.
                If ColUnir Is Nothing OrElse ColUnir.Count = 0 Then

                    ColUnir = New Collection
                    ColUnir.Add(objAnterior.shape, "", "")
                    ColUnir.Add(objtype.shape, "", "")

                    'Primero probar con una mínima tolerancia para evitar errores (ver si acelera el proceso)
                    ColUnir = UnePoligonos(ColUnir, ToleranciaPuntos * 3, 0.00005)    'Ver si esto merece la pena (elimina muchos errores sin hecho geométricos)


                    If ColUnir Is Nothing Then
                        Throw New Exception("ERROR: ColUnir es Nothing")
                    Else
                        If ColUnir.Count <> 1 Then
                            'Añadidos los recintos sin más tratamiento
                            ColSinMinusculas.Add(objtype, "", "")

                        Else
                            If ColUnir.Item(1).area > objAnterior.shape.area Then
                                objAnterior.shape = ColUnir.Item(1)
                            Else
                                'Lo ha sacado como un hueco o algo raro
                                ColSinMinusculas.Add(objtype, "", "")
                            End If
                        End If
                    End If
                Else
                    ' When the first try gives several pieces, the neighbour keeps the piece
                    ' containing its own centroid, taken before its shape changes, and each
                    ' remaining piece becomes a clone of the tiny object. If no piece holds the
                    ' centroid, the neighbour keeps its shape and every piece is cloned.
                    If ColUnir.Count > 1 Then

                        With objAnterior
                            Dim PtoCentroide As Point
                            PtoCentroide = GetCentroide(.shape)

                            'Anterior
                            Dim PtoDef As Point
                            PtoDef = PtoCentroide


                            For i1 As Integer = ColUnir.Count To 1 Step -1
                                bOk1 = ColUnir.Item(i1).IsPointIn(PtoDef)
                                If bOk1 Then
                                    .shape = ColUnir.Item(i1)
                                    ColUnir.Remove(i1)
                                    Exit For
                                End If
                            Next
                        End With


                        'Otras lista, todas menos la primera

                        For i1 As Integer = 1 To ColUnir.Count
                            Dim c1 As [Object]
                            c1 = objType.Clonar
                            c1.shape = ColUnir.Item(i1)

                            ColSinMinusculas.Add(c1, "", "")
                        Next
                    Else
                        ' A single first-try piece replaces the neighbour's shape with no area
                        ' comparison.
                        objAnterior.shape = ColUnir.Item(1)
                    End If
                End If
            Else
                'Lo añadimos sin tela marinera
                ColSinMinusculas.Add(objtype, "", "")
            End If
        Next


        '15/07/2021 Fin tratamiento Area minuscula-error


        For Each c As [Object] In ColUsoMinusculo

            'Primero intentamos extraer las construcciones multiparte
            Dim dLongMaxPer As Double
            ' Second pass, over tiny enclosures inside the parcel. It uses the same border
            ' threshold and longest-border search, but only against the normal list, which by now
            ' also holds objects added in the first pass.
            dLongMaxPer = (c.shape.Perimeter / 4) - ToleranciaMinuscula
            If dLongMaxPer < 0 Then dLongMaxPer = 0

            Dim objAnterior As Object

            'Anterior
            Dim colParaUnir As Object
            objAnterior = Nothing
            For Each objType1 As [Object] In ColSinMinusculas

                If ShapeBoxOverlap(c.shape, objType1.shape, ToleranciaPuntos) Then
                    colParaUnir = LineOper(LineOperType.Interseccionar, ToleranciaPuntos, PoliAsLine(c.shape), PoliAsLine(objType1.shape))
                    Dim longAnter As Double
                    longAnter = 0
                    For Each Lin As CatObjects.Line In colParaUnir
                        longAnter += Lin.Length
                    Next
                    If longAnter > dLongMaxPer Then
                        dLongMaxPer = longAnter
                        objAnterior = objtype1
                    End If
                End If
            Next

            'Si no hay ninguno anterior buscmos un posterior
            If objAnterior Is Nothing Then
                ' Same containment fallback as in the first pass.
                For Each objType1 As [Object] In ColSinMinusculas
                    If ShapeBoxOverlap(c.shape, objType1.shape, ToleranciaPuntos) Then

                        Dim Encontrado As Boolean = False
                        For Each parti As Points In c.shape.Parts
                            For Each p As Point In parti
                                If objtype1.shape.IsPointIn(p) = False Then
                                    Encontrado = True
                                    Exit For
                                End If
                            Next
                            If Encontrado Then Exit For

                        Next
                        If Encontrado = False Then
                            objAnterior = objtype1

                            Exit For
                        End If


                    End If
                Next
            End If


            If objAnterior Is Nothing Then

                ' Unlike the first pass, there is no search among other tiny enclosures, so an
                ' isolated one is kept as its own object.
                ColSinMinusculas.Add(c, "", "")
            Else
                Dim ColUnir As New Collection
                ColUnir.Add(objAnterior.shape, "", "")
                ColUnir.Add(c.shape, "", "")

                'Primero probar con una mínima tolerancia para evitar errores (ver si acelera el proceso)
                ColUnir = UnePoligonos(ColUnir, ToleranciaPuntos, 0.00005)    'Ver si esto merece la pena (elimina muchos errores sin hecho geométricos)


                ' Same two-tolerance union and acceptance rules as in the first pass.
                If ColUnir Is Nothing OrElse ColUnir.Count = 0 Then

                    ColUnir = New Collection
                    ColUnir.Add(objAnterior.shape, "", "")
                    ColUnir.Add(c.shape, "", "")

                    'Primero probar con una mínima tolerancia para evitar errores (ver si acelera el proceso)
                    ColUnir = UnePoligonos(ColUnir, ToleranciaPuntos * 3, 0.00005) 'Ver si esto merece la pena (elimina muchos errores sin hecho geométricos)


                    If ColUnir Is Nothing Then
                        Throw New Exception("ERROR: ColUnir es Nothing")
                    Else
                        If ColUnir.Count <> 1 Then
                            'Añadidos los recintos sin más tratamiento
                            ColSinMinusculas.Add(c, "", "")

                        Else
                            If ColUnir.Item(1).area > objAnterior.shape.area Then
                                objAnterior.shape = ColUnir.Item(1)
                            Else
                                'Lo ha sacado como un hueco o algo raro
                                ColSinMinusculas.Add(c, "", "")
                            End If
                        End If
                    End If
                Else
                    If ColUnir.Count > 1 Then
                        With objAnterior
                            For i1 As Integer = ColUnir.Count To 1 Step -1
                                ' The neighbour keeps the piece holding its own original centroid.
                                bOk1 = ColUnir.Item(i1).IsPointIn(GetCentroide(.shape))
                                If bOk1 Then
                                    .shape = ColUnir.Item(i1)
                                    ColUnir.Remove(i1)
                                    Exit For
                                End If
                            Next
                        End With


                        'Otras lista, todas menos la primera

                        For i1 As Integer = 1 To ColUnir.Count
                            Dim c1 As [Object]
                            c1 = c.Clonar
                            c1.shape = ColUnir.Item(i1)

                            ColSinMinusculas.Add(c1, "", "")
                        Next
                    Else
                        objAnterior.shape = ColUnir.Item(1)
                    End If
                End If

            End If

        Next

        'Todas iguales
        EliminaRecintosMinusculos = New Collection
        ' Merged shapes live in the neighbours, so the result is the normal set followed by the
        ' untouched normal enclosures outside the parcel.
        For Each c As [Object] In ColSinMinusculas
            EliminaRecintosMinusculos.Add(c, "", "")
        Next

        If ColSinMinusculas.Count = 0 Then
            For Each c As [Object] In ColUsoMinusculo
                EliminaRecintosMinusculos.Add(c, "", "")
            Next
        End If

        ' Normal enclosures outside the parcel are never merged; they are returned unchanged.
        For Each c As [Object] In ColMinusculas
            EliminaRecintosMinusculos.Add(c, "", "")
        Next


        Exit Function
' Puts every input object's original shape back, undoing in-place merges on neighbours, and
' returns the input collection itself. Clones created by splits are not in that collection and are
' discarded.
Salida:
        ShowError("Error intentando eliminar recintos minúsculos")
        For k As Integer = 1 To ColFormasOrig.Count
            ColConstru.Item(k).shape = ColFormasOrig.Item(k)
        Next
        EliminaRecintosMinusculos = ColConstru
    End Function

    'Version reducida a Campos MAPINFO
    Public Function ExisteCampo(ByVal fields As DataColumnCollection, ByVal Nombrecampo As String) As Boolean
        ' Compares column captions rather than column names, ignoring case, and stops at the first
        ' match. An empty collection gives False. So does a failure such as a Nothing collection,
        ' since the result is set to False before the loop and the Catch only reports through
        ' ShowError.
        Try
            ExisteCampo = False


            For Each Campo As DataColumn In fields

                If UCase(Campo.Caption) = UCase(Nombrecampo) Then
                    ExisteCampo = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            ShowError("ExisteCampo", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Turns one DataRow into a two-column table with a CAMPO/VALOR row for each column, so a
    ''' record can be shown as a vertical list.
    ''' </summary>
    Public Function dtInvertido(inDataRow As DataRow) As DataTable

        Dim rsCampos As DataColumn

        Try

            ' The table is assigned before any row is added, so an error in the loop still returns
            ' the rows built so far, and a Nothing row gives the empty two-column table.
            dtInvertido = New DataTable

            dtInvertido.Columns.Add("CAMPO", Type.GetType("System.String"))
            dtInvertido.Columns("CAMPO").MaxLength = 50
            dtInvertido.Columns.Add("VALOR", Type.GetType("System.String"))
            dtInvertido.Columns("VALOR").MaxLength = 256

            If Not (inDataRow Is Nothing) Then
                For Each rsCampos In inDataRow.Table.Columns
                    Dim NombreCampo As String = UCase(rsCampos.Caption)

                    ' These four captions are skipped; the comparison is done in upper case, so
                    ' any casing of them is left out.
                    If (NombreCampo = "SHAPE") OrElse NombreCampo = "OBJETO" OrElse NombreCampo = "LONMASA" OrElse NombreCampo = "LONPARCELA" Then

                    Else
                        Dim rwNuevoReg As DataRow = dtInvertido.NewRow

                        rwNuevoReg.Item("Campo") = rsCampos.Caption
                        ' A database null is written as the text - Nulo -, so VALOR never holds
                        ' DBNull for a listed field.
                        If System.DBNull.Value.Equals(inDataRow.Item(rsCampos.Caption)) Then
                            rwNuevoReg.Item("Valor") = "- Nulo -"
                        Else
                            If TypeOf (rsCampos.Caption) Is String Then
                                rwNuevoReg.Item("Valor") = inDataRow.Item(rsCampos.Caption)
                            Else
                                rwNuevoReg.Item("Valor") = CStr(inDataRow.Item(rsCampos.Caption))
                            End If
                        End If

                        dtInvertido.Rows.Add(rwNuevoReg)
                    End If

                Next

            End If

        Catch ex As Exception
            ShowError("Error obteniendo registro invertido", Nothing, False)
        End Try

    End Function

End Module
