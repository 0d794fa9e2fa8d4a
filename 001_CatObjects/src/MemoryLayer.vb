''' <summary>
''' Wraps an in-memory DataTable whose SHAPE column holds geometries as a map layer, and answers
''' attribute and spatial queries over it. The constructor computes the layer extent and builds one
''' index entry per row, sorted by Xmin and chained both ways. Queries that parseQuery can reduce to
''' simple AND-joined conditions run in memory through RecsetMemory. Any other query is combined
''' with FilterExpression and passed to RecSetGDAL. SearchShape keeps a shared cursor into the chain
''' between calls, so both search methods serialise on one lock object.
''' </summary>
Public Class MemoryLayer
	Inherits MapLayer
	Private mvarGeodataset As GeoDataSet
	Private mvarDatosDXF As DataTable
	''' <summary>
	''' Lock object shared by SearchExpression and SearchShape, because SearchShape moves
	''' mvarPuntoMovil.
	''' </summary>
	Private mvar_localObj As New Object
	Private mvarListaPuntos As List(Of IPuntoLista)
	''' <summary>
	''' Largest extent width of any row, or 0 for point layers. SearchShape widens its window to the
	''' left by this amount, because entries are sorted by their left edge only.
	''' </summary>
	Private mvarAnchoMax As Double
	''' <summary>
	''' Starts at the head of the sorted chain. After that, it stays wherever the last SearchShape
	''' call left it.
	''' </summary>
	Private mvarPuntoMovil As IPuntoLista
	', que nos servirá para la búsqueda
	' de puntos mediante el método SearchShape (o Records)


	Public Sub New(NombreLayer As String, dtDatos As DataTable, Proyeccion As Object)
		Try
			Dim shape, shp As Object
			Dim Tipo As ShapeTypeConstants
			Dim Extent, Ext As Rectangle, PC As IPuntoLista
			Dim iam As Integer
			Dim Pto As CatObjects.Point

			mvarDatosDXF = dtDatos
			' With an empty table, the name, index list, cursor and GeoDataSet are never set, so
			' the cursor stays Nothing.
			If dtDatos.Rows.Count = 0 Then Exit Sub
			Me.Name = NombreLayer

			' The first row's shape type decides how every row is indexed, so all rows must share
			' that type.
			shape = dtDatos.Rows(0).Item("SHAPE")

			Tipo = shape.shapetype
			Extent = New Rectangle
			mvarListaPuntos = New List(Of IPuntoLista)
			mvarAnchoMax = 0

			' Points become zero-size entries with Xmin and Ymin at the point, so mvarAnchoMax
			' stays 0.
			If Tipo = ShapeTypeConstants.moShapeTypePoint Then
				Pto = shape
				Extent.Right = Pto.X
				Extent.Left = Pto.X
				Extent.Top = Pto.Y
				Extent.Bottom = Pto.Y

				For iam = 0 To dtDatos.Rows.Count - 1 Step 1
					shp = dtDatos.Rows(iam).Item("SHAPE")
					Pto = shp
					If Pto.X > Extent.Right Then Extent.Right = Pto.X
					If Pto.X < Extent.Left Then Extent.Left = Pto.X
					If Pto.Y > Extent.Top Then Extent.Top = Pto.Y
					If Pto.Y < Extent.Bottom Then Extent.Bottom = Pto.Y

					PC = New PuntoLista
					PC.Xmin = Pto.X
					PC.Ymin = Pto.Y
					PC.Row = iam
					mvarListaPuntos.Add(PC)
				Next iam

			Else
				' Other shapes are indexed by their bounding rectangle. The layer extent grows to
				' cover every row's extent.
				Ext = shape.extent
				Extent.Right = Ext.Right
				Extent.Left = Ext.Left
				Extent.Top = Ext.Top
				Extent.Bottom = Ext.Bottom

				For iam = 0 To dtDatos.Rows.Count - 1
					shp = dtDatos.Rows(iam).Item("SHAPE")
					Ext = shp.extent
					If Ext.Right > Extent.Right Then Extent.Right = Ext.Right
					If Ext.Left < Extent.Left Then Extent.Left = Ext.Left
					If Ext.Top > Extent.Top Then Extent.Top = Ext.Top
					If Ext.Bottom < Extent.Bottom Then Extent.Bottom = Ext.Bottom

					PC = New RecLista
					PC.Xmin = Ext.Left
					PC.Ymin = Ext.Bottom
					DirectCast(PC, RecLista).XMax = Ext.Right
					DirectCast(PC, RecLista).YMax = Ext.Top
					PC.Row = iam
					mvarListaPuntos.Add(PC)

					' For example, rows with widths 3 and 5 leave mvarAnchoMax at 5.
					Dim dblAncho As Double = Ext.Width
					If dblAncho > mvarAnchoMax Then
						mvarAnchoMax = dblAncho
					End If
				Next
			End If

			'Ordenamos la lista mvarListaPuntos por valor del Xmin
			mvarListaPuntos.Sort(Function(x As IPuntoLista, y As IPuntoLista) (x.Xmin.CompareTo(y.Xmin)))

			'crear el linked list
			Dim pAnterior As IPuntoLista = Nothing
			' Links each entry to its neighbours in Xmin order. The first entry becomes the
			' initial cursor.
			For Each pActual As IPuntoLista In mvarListaPuntos
				If pAnterior Is Nothing Then mvarPuntoMovil = pActual Else pAnterior.Siguiente = pActual
				pActual.Anterior = pAnterior
				pAnterior = pActual
			Next


			mvarGeodataset = New GeoDataSet
			mvarGeodataset.TipoConexion = ConectionType.catGDAL
			mvarGeodataset.ShapeType = shape.shapetype
			Me.GeoDataSet = mvarGeodataset
			setDatos(dtDatos, Extent, Proyeccion)

		Catch ex As Exception
			ShowError("Error conectando a datatable en memoria ", ex, False)
		End Try
	End Sub

	Public Overrides Function SearchExpression(expression As String) As RecordSet
		Try
			SyncLock mvar_localObj

				' Nothing means the expression cannot be evaluated in memory. An empty list means
				' there are no conditions.
				Dim listaSentencias As List(Of Sentencia) = parseQuery(expression)
				If listaSentencias IsNot Nothing Then
					If Me.FilterExpression <> "" Then
						Dim listaSentencias2 As List(Of Sentencia) = parseQuery(FilterExpression)
						' If the filter cannot be parsed, the whole query falls back to the GDAL
						' path, so the filter is never dropped.
						If listaSentencias2 Is Nothing Then listaSentencias = Nothing Else listaSentencias.AddRange(listaSentencias2)
					End If
				End If
				If listaSentencias Is Nothing Then
					If FilterExpression <> "" Then
						If expression = "" Then
							expression = FilterExpression
						Else
							' The filter always applies. The filter and the caller's
							' expression are parenthesised so their own operators stay grouped.
							expression = "(" & FilterExpression & ") AND (" & expression & ")"
						End If
					End If
					Dim rs As New RecSetGDAL
					rs.SearchExpression(expression, Me.FilterTables, mvarGeodataset, mvarDatosDXF)
					Return rs

				Else
					' The in-memory recordset starts from the current cursor and tests every
					' condition in the list.
					Dim rs As New RecsetMemory
					rs.PuntoMovil = mvarPuntoMovil
					rs.ListaCondiciones = listaSentencias
					If Not rs.SearchExpression(expression, Nothing, mvarGeodataset, mvarDatosDXF) Then
						Return Nothing
					Else
						Return rs
					End If
				End If

			End SyncLock

		Catch ex As Exception
			ShowError("Catobjects.SearchExpression. ", ex, False)
			Return Nothing
		End Try
	End Function

	Public Overrides ReadOnly Property Records() As RecordSet
		Get
			Try
				' An empty expression parses to an empty list, so all rows are returned in memory,
				' subject only to the filter's conditions.
				Return SearchExpression("")

			Catch ex As Exception
				ShowError("Catobjects.Records. " & ex.Message & "", Nothing, False)
				Return Nothing
			End Try
		End Get
	End Property

	Public Overrides Function SearchShape(shape As Object, searchMethod As SearchMethodConstants, expression As String) As RecordSet
		Try
			If shape Is Nothing Then Return Nothing

			' SyncLock evita que estos segmentos de código se ejecuten en varios
			' hilos simultáneamente con la consiguiente alteración de valores.
			SyncLock mvar_localObj

				Dim listaSentencias As List(Of Sentencia) = parseQuery(expression)
				If listaSentencias IsNot Nothing Then
					If Me.FilterExpression <> "" Then
						Dim listaSentencias2 As List(Of Sentencia) = parseQuery(FilterExpression)
						If listaSentencias2 Is Nothing Then listaSentencias = Nothing Else listaSentencias.AddRange(parseQuery(FilterExpression))
					End If
				End If

				If listaSentencias Is Nothing Then
					'añadimos a la expression el filtro, pero la consulta no se hará
					'en memoria, sino que se hará a través de sql
					If FilterExpression <> "" Then
						If expression = "" Then
							expression = FilterExpression
						Else
							expression = "(" & FilterExpression & ") AND (" & expression & ")"
						End If
					End If

					Dim rs As New RecSetGDAL
					rs.SearchShape(shape, searchMethod, expression, Me.FilterTables, mvarGeodataset, mvarDatosDXF)
					Return rs


				ElseIf mvarPuntoMovil Is Nothing Then
					'No hay shapes definidos para este layer. (hay que devolver recordset vacío)
					Dim rs As New RecSetGDAL
					' With no index entries, the result is an empty recordset that still carries
					' the table's field definitions.
					rs.SetFields(mvarDatosDXF)
					Return rs

				Else
					'La consulta se puede hacer en memoria y declaramos las coordenadas de los extremos
					Dim xmin, xmax As Double
					' For a point at x = 10 with mvarAnchoMax = 4, the window is 6 to 10. An entry
					' starting left of 6 ends before 10, so it cannot contain the point.
					If TypeOf shape Is Point Then
						xmin = shape.x - mvarAnchoMax
						xmax = shape.x
					Else
						Dim ext As Rectangle
						If TypeOf shape Is Rectangle Then
							ext = shape
						Else
							ext = shape.extent
						End If
						xmin = Extent.Left - mvarAnchoMax
						xmax = Extent.Right
					End If


					'Retrocedemos el puntero hacia el principio del linkedlist
					Do While mvarPuntoMovil.Xmin >= xmin
						' Walks back until an entry lies left of xmin, or the head of the chain is
						' reached.
						If mvarPuntoMovil.Anterior Is Nothing Then Exit Do
						mvarPuntoMovil = mvarPuntoMovil.Anterior
					Loop
					'Adelantamos el puntero hacia el final del linkedlist fuera del extent
					Do While mvarPuntoMovil.Xmin < xmin
						' Reaching the tail with every Xmin still below xmin means no entry can
						' match, so an empty recordset is returned.
						If mvarPuntoMovil.Siguiente Is Nothing Then
							Dim rs As New RecSetGDAL
							rs.SetFields(mvarDatosDXF)
							Return rs
						End If

						' The cursor is left on the first entry with Xmin >= xmin, so nearby
						' follow-up searches move it only a short way.
						mvarPuntoMovil = mvarPuntoMovil.Siguiente
					Loop

					Dim rs2 As New RecsetMemory
					' Gives the recordset the right-hand limit of the window.
					rs2.XMax = xmax

					'Se forma un punto-lista ficticio para pasarselo al recordset
					'El recordset consta de un puntero a la lista de puntos y un puntero
					'al del extent.
					Dim pm As New PuntoLista
					' The placeholder's Siguiente is the first candidate entry.
					pm.Siguiente = mvarPuntoMovil
					rs2.PuntoMovil = pm

					rs2.ListaCondiciones = listaSentencias
					rs2.SearchShape(shape, searchMethod, expression, Me.FilterTables, mvarGeodataset, mvarDatosDXF)
					Return rs2
				End If
			End SyncLock

		Catch ex As Exception
			ShowError("MemoryLayer.SearchShape. ", ex, False)
			Return Nothing
		End Try
	End Function

	Private Function parseQuery(Query As String) As List(Of Sentencia)
		Dim Sent As Sentencia
		Dim CamposValores(), strCondiciones(), Cadena, Valores() As String
		Dim Lista As New List(Of Sentencia)
		' A blank query returns an empty list rather than Nothing, so it counts as parsable.
		If Trim(Query) = "" Then Return Lista
		Cadena = Query
		' Only these three casings of AND split the query. Any other casing, or an OR, leaves
		' extra tokens and makes the query unparsable.
		CamposValores = Cadena.Split(New String() {" AND ", " and ", " And "}, StringSplitOptions.RemoveEmptyEntries)
		For Each cad As String In CamposValores
			' Each condition must be exactly three space-separated tokens. For example, "NAME = 'A
			' B'" gives four tokens, so the method returns Nothing.
			Valores = cad.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
			If Valores.Length <> 3 Then
				Return Nothing
			End If

			Sent = New Sentencia
			Sent.Campo = Valores(0)
			Sent.Condicion = UCase(Valores(1))
			Select Case Sent.Condicion
				Case "=", "<", ">", "<=", ">=", "<>", "IS", "IN"
				Case Else
					Return Nothing
			End Select
			Dim Valor As String = Valores(2)
			If Sent.Condicion = "IN" Then
				'Los valores los dejamos en una colección
				Dim Cadvalor As New Collection
				Valor = Trim(Valor)
				' Drops the first and last characters, so "(1,2)" becomes "1,2".
				Valor = Mid(Valor, 2, Valor.Length - 2)
				strCondiciones = Valor.Split(New Char() {","c})
				For Each Valor In strCondiciones
					' Quoted items are stored without their quotes. All other items go through
					' MiVal.
					If Left(Valor, 1) = "'" And Right(Valor, 1) = "'" Then
						Cadvalor.Add(Valor.Replace("'", ""))
					ElseIf EsNumero(Valor) Then
						Cadvalor.Add(MiVal(Valor))
					Else
						Cadvalor.Add(MiVal(Valor))
					End If
				Next
				Sent.Valor = Cadvalor
			Else
				' Replace removes every quote character in the value, not only the outer pair.
				If Left(Valor, 1) = "'" And Right(Valor, 1) = "'" Then
					Sent.Valor = Valor.Replace("'", "")
				ElseIf EsNumero(Valor) Then
					Sent.Valor = MiVal(Valor)
				Else
					' Unquoted non-numeric values, such as the operand of IS, are kept as raw
					' text.
					Sent.Valor = Valor
				End If
			End If

			Lista.Add(Sent)
		Next
		Return Lista
	End Function

	Public Overrides Function UpdateCampo(Fid As Integer, Campo As String, Valor As Object) As Object
		Try
			Dim cad As Object
			' Fid is 1-based, so Fid 1 edits row 0. An out-of-range Fid is caught and returns
			' Nothing.
			Dim r As DataRow = mvarDatosDXF.Rows(Fid - 1)
			cad = r.Item(Campo)
			r.BeginEdit()
			r.Item(Campo) = Valor
			r.EndEdit()
			' Returns the field's value from before the edit.
			Return cad
		Catch ex As Exception
			ShowError("UpdateCampo", ex, False)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Index entry for one table row. Row is the row's index in the DataTable, and Anterior and
	''' Siguiente link the entries in Xmin order.
	''' </summary>
	Friend Interface IPuntoLista
		Property Xmin As Double
		Property Ymin As Double
		Property Anterior As IPuntoLista
		Property Siguiente As IPuntoLista
		Property Row As Integer
		Function Overlap(Ext As Rectangle) As Boolean
		Function Overlap(Pto As Point) As Boolean
	End Interface

	Friend Class PuntoLista
		Implements IPuntoLista
		Property Xmin As Double Implements IPuntoLista.Xmin
		Property Ymin As Double Implements IPuntoLista.Ymin
		Property Anterior As IPuntoLista Implements IPuntoLista.Anterior
		Property Siguiente As IPuntoLista Implements IPuntoLista.Siguiente
		Property Row As Integer Implements IPuntoLista.Row

		''' <summary>
		''' True when the point lies inside the rectangle or on its edges.
		''' </summary>
		Public Function Overlap(Ext As Rectangle) As Boolean Implements IPuntoLista.Overlap
			If Ext.Bottom <= Ymin And Ymin <= Ext.Top Then _
				If Ext.Left <= Xmin And Xmin <= Ext.Right Then Return True
			Return False
		End Function

		''' <summary>
		''' Matches only when both coordinates are exactly equal.
		''' </summary>
		Public Function Overlap(Pto As Point) As Boolean Implements IPuntoLista.Overlap
			If Pto.X = Xmin Then
				If Pto.Y = Ymin Then Return True
			End If
			Return False
		End Function
	End Class

	Friend Class RecLista
		Implements IPuntoLista
		Property Xmin As Double Implements IPuntoLista.Xmin
		Property Ymin As Double Implements IPuntoLista.Ymin
		Property Anterior As IPuntoLista Implements IPuntoLista.Anterior
		Property Siguiente As IPuntoLista Implements IPuntoLista.Siguiente
		Property Row As Integer Implements IPuntoLista.Row

		''' <summary>
		''' Right and top edges of the row's extent, which pair with Xmin and Ymin.
		''' </summary>
		Public XMax As Double
		Public YMax As Double
		''' <summary>
		''' Rectangles that only touch at an edge still count as overlapping.
		''' </summary>
		Public Function Overlap(Ext As Rectangle) As Boolean Implements IPuntoLista.Overlap
			If Ext.Bottom > YMax Or Ymin > Ext.Top Then
				Return False
			ElseIf Ext.Left > XMax Or Xmin > Ext.Right Then
				Return False
			Else
				Return True
			End If
		End Function

		''' <summary>
		''' True when the point lies inside or on the border of the entry's extent.
		''' </summary>
		Public Function Overlap(Pto As Point) As Boolean Implements IPuntoLista.Overlap
			If Ymin <= Pto.Y And Pto.Y <= YMax Then _
				If Xmin <= Pto.X And Pto.X <= XMax Then Return True
			Return False
		End Function
	End Class

	''' <summary>
	''' One parsed condition. Valor holds a Collection for IN, and otherwise a string or the numeric
	''' result of MiVal.
	''' </summary>
	Friend Structure Sentencia
		Public Campo As String
		Public Condicion As String
		Public Valor As Object
	End Structure

End Class
