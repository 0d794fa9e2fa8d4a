Option Strict Off
Option Explicit On

Partial Public Module GeomShapeLib


	Public Function LineasUnion(ByVal ColSujetos As CatObjects.Collection, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As CatObjects.Collection
		' Une varias líneas por sus primer y último vértice
		Dim pC1, pC2 As CatObjects.Points
		Dim ColTramos As New CatObjects.Collection
		Dim pL1 As CatObjects.Line
		Dim pP1 As CatObjects.Point

		On Error GoTo ErrDes

		' Si la colección de sujetos está vacía
		If ColSujetos.Count < 1 Then
			LineasUnion = New CatObjects.Collection
			If ColSujetos.Count = 1 Then
				LineasUnion.Add(ColSujetos.Item(1), )
			End If
			Exit Function
		End If

		' A 1 colección Puntos cada línea de SelecT
		For Each pL1 In ColSujetos
			For Each pC1 In pL1.Parts
				pC2 = New CatObjects.Points
				For Each pP1 In pC1
					pC2.Add(pP1)
				Next
				ColTramos.Add(pC2)
			Next
		Next

		' Preparo el módulo auxiliar
		Dim pAux As New Tramificador.Tramifica
		pAux.Precision = precision
		' Both offsets come from the first subject's extent, so the empty check above must run
		' before this.
		pAux.XOffset = System.Math.Round(ColSujetos.Item(1).Extent.center.X)
		pAux.YOffset = System.Math.Round(ColSujetos.Item(1).Extent.center.Y)
		pAux.TolLineas = Tolerancia
		pAux.TolPuntos = Tolerancia
		pAux.TolRedondeo = 0
		' Unlike LineasDiferencia, no line is marked rigid here.
		pAux.PrimeraLineaRigida = 0

		' Paso los polylinea a líneas tramificables por GeomShapelib
		Dim MaxNi As Integer
		Dim MaxNp As Integer
		Dim pNi(1) As Integer
		pNi(0) = 0
		Dim pX(100) As Double
		Dim pY(100) As Double

		' Recorrer la colección de líneas buscando unir
		Dim Cont As Integer
		Dim ContU As Integer
		Cont = ColTramos.Count
        ' Pieces are walked from the last down to the second, and each one searches only lower
        ' indexes for a partner. A joined piece is therefore never picked up again, and the merged
        ' result waits in the partner's slot until its own turn. Piece 1 is never the outer piece,
        ' so it is sent after the loop.
        For pass As Integer = Cont To 2 Step -1
            Dim M1, M2 As CatObjects.Points
            Dim PtIni1, PtFin1, PtIni2, PtFin2 As CatObjects.Point
            M1 = ColTramos.Item(pass)
            PtIni1 = M1.Item(0)
            PtFin1 = M1.Item(M1.Count - 1)
            Dim Dist, MinDist As Double
            MinDist = 1.0E+30
            Dim MinCont As Integer
            Dim InvOriginal, InvCandidata As Boolean
            For ContU = (pass - 1) To 1 Step -1
                M2 = ColTramos.Item(ContU)
                PtIni2 = M2.Item(0)
                PtFin2 = M2.Item(M2.Count - 1)

                ' The X gap can never exceed the true distance, so DistanceTo only runs when this
                ' candidate end could still beat the current best. For example, ends at X 10.0 and
                ' 10.5 with MinDist 0.2 are skipped without measuring.
                If System.Math.Abs(PtIni1.X - PtFin2.X) < MinDist Then
                    Dist = PtIni1.DistanceTo(PtFin2)
                    If Dist < MinDist Then
                        MinDist = Dist
                        MinCont = ContU
                        InvOriginal = False
                        InvCandidata = False
                    End If
                End If
                If System.Math.Abs(PtFin1.X - PtFin2.X) < MinDist Then
                    Dist = PtFin1.DistanceTo(PtFin2)
                    If Dist < MinDist Then
                        MinDist = Dist
                        MinCont = ContU
                        InvOriginal = True
                        InvCandidata = False
                    End If
                End If

                If System.Math.Abs(PtIni1.X - PtIni2.X) < MinDist Then
                    Dist = PtIni1.DistanceTo(PtIni2)
                    If Dist < MinDist Then
                        MinDist = Dist
                        MinCont = ContU
                        InvOriginal = False
                        InvCandidata = True
                    End If
                End If
                If System.Math.Abs(PtFin1.X - PtIni2.X) < MinDist Then
                    Dist = PtFin1.DistanceTo(PtIni2)
                    If Dist < MinDist Then
                        MinDist = Dist
                        MinCont = ContU
                        InvOriginal = True
                        InvCandidata = True
                    End If
                End If
                ' A zero gap cannot be beaten, so the search stops. On exact contact the candidate
                ' with the highest index wins.
                If MinDist = 0 Then Exit For
            Next

            ' Si los terminales de la original y de la candidata están suficientemente cerca
            ' se deben unir en una misma line (polyline) ajustando el último nodo y el primero para
            ' que tengan las mismas coordenadas
            If MinDist <= Tolerancia Then

                ' Si se debe dar la vuelta la colección a la que ser une
                M2 = ColTramos.Item(MinCont)
                ' After these reversals the end of M2 always meets the start of M1, so M1 can be
                ' appended in its own order.
                If InvCandidata Then
                    M2.Reverse()
                End If

                ' Se da la vuelta a la colección que será unida
                If InvOriginal Then
                    M1.Reverse()
                End If

                ' Debo eliminar el último punto de la primera colección y pasar a partir
                ' del primer punto de la segunda
                Dim PtRef As CatObjects.Point
                PtRef = M2.Item(M2.Count - 1)
                Dim ContPtRef As Integer

                Dim PtRealRef As CatObjects.Point
                PtRealRef = M1.Item(0)
                ' If M1's start lies within a fixed 0.01 of M2's end, that start is dropped and
                ' M2's last vertex becomes the junction. This limit does not follow Tolerancia.
                If PtRealRef.DistanceTo(PtRef) >= 0.01 Then
                    M2.Add(PtRealRef)
                    PtRef = PtRealRef
                End If

                ' Starts at 1 because index 0 was handled just above.
                For ContPtRef = 1 To M1.Count - 1
                    PtRealRef = M1.Item(ContPtRef)
                    M2.Add(PtRealRef)
                    PtRef = PtRealRef
                Next

                If PtRef Is PtRealRef = False Then
                    M2.Remove(M2.Count - 1)
                    M2.Add(PtRealRef)
                End If

            Else
                ' Si la etiqueta no está en condiciones de unir, esto es, porque no aparece
                ' a menos de la tolerancia de ningún otro arco, debo cerrar la etiqueta original,
                ' Componer el polígono original y pasarlo al módulo auxiliar para su tramificación
                pL1 = New CatObjects.Line
                ' Pieces with negative CalculaArea are reversed, so every piece sent alone has a
                ' non-negative area.
                If CalculaArea(M1) < 0 Then
                    M1.Reverse()
                End If
                pL1.Parts.Add(M1)
                PoliCreate2(pL1, MaxNi, MaxNp, pNi, pX, pY)
                pAux.AddPoliLinea(1, MaxNi, MaxNp, pNi(0), pX(0), pY(0))
            End If
        Next pass

		' Construimos y enviamos la última línea
		pL1 = New CatObjects.Line
		pC1 = ColTramos.Item(1)
		If CalculaArea(pC1) < 0 Then
			pC1.Reverse()
		End If
		pL1.Parts.Add(pC1)
		PoliCreate2(pL1, MaxNi, MaxNp, pNi, pX, pY)
		pAux.AddPoliLinea(1, MaxNi, MaxNp, pNi(0), pX(0), pY(0))

		' Preparo el objeto ShapeLib y solicito la tramificación
		Dim res As Integer
		res = pAux.EjecutaTramificacion
		If res <> 1 Then
			MessageBox.Show("ERROR de programa al tramificar. No se puede unir líneas")
		Else
			' Solicito la construcción de polígonos
			res = pAux.ConstruyePoligonos(1)
			If res <> 1 Then
				MessageBox.Show("ERROR: construyendo polígonos para unir líneas")
			Else
				' Si estamos aquí la tramificación ha sido existosa. Solo queda recoger
				' los tramos e ir añadiéndolo a la colección de líneas objetos catObjects
				LineasUnion = New CatObjects.Collection
				Dim CodigoTramo As Integer
				' Any GetTramo result other than 1 ends collection. After a -3000 there is only
				' one retry with the enlarged arrays.
				Do While res = 1
					' Obtener los tramos
					MaxNi = modCadenas.UBound(pNi, 0)
					MaxNp = modCadenas.UBound(pX, 0)
					res = pAux.GetTramo(CodigoTramo, MaxNi, MaxNp, pNi(0), pX(0), pY(0))
					' Si el array no ha sido suficientemente dimensionado repetimos la operación
					If res = -3000 Then
						' Dimensionar los arrays pNi, pX y pY
						' Los nuevos tamaños están definidos en MaxNp, MaxNi
						If MaxNi > modCadenas.UBound(pNi, 0) Then ReDim pNi(MaxNi + 1)
						If MaxNp > modCadenas.UBound(pX, 0) Then
							ReDim pX(MaxNp + 1)
							ReDim pY(MaxNp + 1)
						End If
						res = pAux.GetTramo(CodigoTramo, MaxNi, MaxNp, pNi(0), pX(0), pY(0))
					End If
					If res = 1 Then
						pL1 = ShapeCreate2(22, MaxNi, MaxNp, pNi, pX, pY)
						LineasUnion.Add(pL1)
					End If
				Loop

				' This exit skips ErrDes. When either step returns something other than 1, control
				' falls into ErrDes after the message, and the function returns Nothing.
				Exit Function
			End If
		End If

ErrDes:
		LineasUnion = Nothing
		Call ShowInfo("LineasUnion")
	End Function

    Public Function LineasDiferencia(ByVal Linea As CatObjects.Line, ByVal ColSujetos As CatObjects.Collection, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As CatObjects.Collection
        ' Devuelve los tramos de la línea que resultan de cortarla con las líneas sujeto
        Dim MaxNp As Integer
        Dim MaxNi As Integer
        Dim nShape As Object
        Dim pL1 As CatObjects.Line

        On Error GoTo ErrDes

        If ColSujetos.Count = 0 Then
            LineasDiferencia = New CatObjects.Collection
            ' With no subjects the result holds a single copy of Linea, not Linea itself.
            LineasDiferencia.Add(ShapeCopy(Linea))
            Exit Function
        End If

        ' The offsets come from the subjects, not from Linea, so the check above must run first.
        Dim pAux As New Tramificador.Tramifica
        pAux.Precision = precision
        pAux.XOffset = System.Math.Round(ColSujetos.Item(1).Extent.center.X)
        pAux.YOffset = System.Math.Round(ColSujetos.Item(1).Extent.center.Y)
        pAux.TolLineas = Tolerancia
        pAux.TolPuntos = Tolerancia
        pAux.TolRedondeo = 0
        pAux.PrimeraLineaRigida = 1
        Dim pNi(1) As Integer
        pNi(0) = 0
        Dim pX(100) As Double
        Dim pY(100) As Double
        PoliCreate2(Linea, MaxNi, MaxNp, pNi, pX, pY)
        ' The cut line goes in first with code 2 and the subjects with code 1. PrimeraLineaRigida
        ' is 1 here, and only pieces that come back with TipoSh 2 are kept below.
        pAux.AddPoliLinea(2, MaxNi, MaxNp, pNi(0), pX(0), pY(0))
        For Each nShape In ColSujetos
            PoliCreate2(nShape, MaxNi, MaxNp, pNi, pX, pY)
            pAux.AddPoliLinea(1, MaxNi, MaxNp, pNi(0), pX(0), pY(0))
        Next
        Dim res As Integer
        Dim TipoSh As Integer
        res = pAux.EjecutaTramificacion
        If res <> 1 Then
            MessageBox.Show("ERROR de programa al tramificar. No se puede unir líneas")
        Else
            ' Recogemos los tramos
            LineasDiferencia = New CatObjects.Collection
            Do While res = 1
                ' Obtener los tramos
                MaxNi = modCadenas.UBound(pNi, 0)
                MaxNp = modCadenas.UBound(pX, 0)
                res = pAux.GetTramo(TipoSh, MaxNi, MaxNp, pNi(0), pX(0), pY(0))
                ' Si el array no ha sido suficientemente dimensionado repetimos la operación
                If res = -3000 Then
                    ' Dimensionar los arrays pNi, pX y pY
                    ' Los nuevos tamaños están definidos en MaxNp, MaxNi
                    If MaxNi > modCadenas.UBound(pNi, 0) Then ReDim pNi(MaxNi + 1)
                    If MaxNp > modCadenas.UBound(pX, 0) Then
                        ReDim pX(MaxNp + 1)
                        ReDim pY(MaxNp + 1)
                    End If
                    res = pAux.GetTramo(TipoSh, MaxNi, MaxNp, pNi(0), pX(0), pY(0))
                End If
                If res = 1 Then
                    ' Solo si es un tramo de la línea original
                    If TipoSh = 2 Then
                        pL1 = ShapeCreate2(22, MaxNi, MaxNp, pNi, pX, pY)
                        LineasDiferencia.Add(pL1)
                    End If
                End If
            Loop

            Exit Function
        End If

' The failure path returns Nothing, never an empty collection.
ErrDes:
        LineasDiferencia = Nothing
        Call ShowInfo("LineasDiferencia")
    End Function

	''' <summary>
	''' Handles Polygon, Line, Point and Points. Every vertex in the result is a new Point that
	''' carries only X and Y.
	''' </summary>
	Public Function ShapeCopy(ByVal nShape As Object) As Object
		' Copia nShape y lo devuelve sin copiar los bojetos asomciados y vacíos
		Dim pPs1, pPs2 As CatObjects.Points
		Dim pP1, pPAux As CatObjects.Point
		
		On Error GoTo ErrDes
		
		If TypeOf nShape Is CatObjects.Polygon Then
			ShapeCopy = New CatObjects.Polygon
		ElseIf TypeOf nShape Is CatObjects.Line Then 
			ShapeCopy = New CatObjects.Line
		ElseIf TypeOf nShape Is CatObjects.Point Then 
			ShapeCopy = New CatObjects.Point
			ShapeCopy.X = nShape.X
			ShapeCopy.Y = nShape.Y
			Exit Function
        ElseIf TypeOf nShape Is CatObjects.Points Then
            ShapeCopy = New CatObjects.Points
            For Each pP1 In nShape
                pPAux = New CatObjects.Point
                pPAux.X = pP1.X
                pPAux.Y = pP1.Y
                ShapeCopy.Add(pPAux)
                pPAux = Nothing
            Next
            Exit Function
        Else
            MessageBox.Show("ERROR: tipo de shape no soportada en Shapelib.ShapeCopy")
            ShapeCopy = Nothing
        End If

		' Componer el objeto a partir de las partes
		For Each pPs1 In nShape.Parts
			pPs2 = New CatObjects.Points
			For Each pP1 In pPs1
				pPAux = New CatObjects.Point
				pPAux.X = pP1.X
				pPAux.Y = pP1.Y
				pPs2.Add(pPAux)
				pPAux = Nothing
			Next pP1
			' Each polygon part gets its first vertex appended again, so a copied ring has one
			' more point than its source and ends where it starts.
			If TypeOf nShape Is CatObjects.Polygon Then
				pPAux = New CatObjects.Point
				pPAux.X = pPs1.Item(0).X
				pPAux.Y = pPs1.Item(0).Y
				pPs2.Add(pPAux)
				pPAux = Nothing
			End If
            ShapeCopy.Parts.Add(pPs2)
            pPs2 = Nothing
        Next pPs1
        Exit Function

ErrDes:
        Call ShowInfo("ShapeLib.ShapeCopy")
        Return Nothing
    End Function
End Module
