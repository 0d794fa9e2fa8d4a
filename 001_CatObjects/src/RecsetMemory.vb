''' <summary>
''' Keeps an in-memory table's rows browsable as a recordset, either by scanning every row in order
''' or, when searching by shape, by walking a doubly linked list of point or rectangle entries kept
''' sorted by Xmin. Searches prepare the data and fields and then call MoveNext. MoveNext stops on
''' the next row that passes the attribute conditions and, on the list path, the extent overlap and
''' shape checks. Update keeps the list in step with edits: when a row's shape changes, its entry is
''' unlinked, given the new coordinates and reinserted at its sorted place. The list cursor, the
''' Xmax cut-off and the condition list come from outside through write-only properties and are read
''' by MoveNext.
''' </summary>
Friend Class RecsetMemory
    Inherits RecSetGDAL

    ''' <summary>
    ''' Upper X limit for the shape search; because the list is sorted by Xmin, MoveNext stops once
    ''' an entry starts past it.
    ''' </summary>
    Private mvarXmax As Double
    ''' <summary>
    ''' Cursor into the doubly linked list; MoveNext starts from its Siguiente, and Update leaves it
    ''' on the entry it just reinserted.
    ''' </summary>
    Private mvarPuntoMovil As MemoryLayer.IPuntoLista
    ''' <summary>
    ''' Attribute conditions that a returned row must meet, all combined with AND.
    ''' </summary>
    Private mvarListaCondiciones As List(Of MemoryLayer.Sentencia)


    Friend Sub New()
        Try

            ' Marks the recordset as editable, so Update may be called on it.
            mvarUpdatable = True

        Catch ex As Exception
            ShowError("RecsetMemory.New")

        End Try

    End Sub
    Public WriteOnly Property XMax As Double
        Set(value As Double)
            Me.mvarXmax = value
        End Set
    End Property

    Public WriteOnly Property PuntoMovil As MemoryLayer.IPuntoLista
        Set(value As MemoryLayer.IPuntoLista)
            Me.mvarPuntoMovil = value
        End Set
    End Property

    Public WriteOnly Property ListaCondiciones As List(Of MemoryLayer.Sentencia)
        Set(value As List(Of MemoryLayer.Sentencia))
            Me.mvarListaCondiciones = value
        End Set
    End Property
    Public Overrides Sub Update()

        Dim feat As Object
        Dim pl As MemoryLayer.IPuntoLista

        ' The current shape is compared by reference with mvarViejaShape; a different object means
        ' the geometry was replaced and the list entry must move.
        feat = mvarRowHolder.Row("SHAPE")

        'Si el shape ha cambiado, actualizar localización
        'geométrica
        If Not mvarViejaShape Is feat Then
            ' With no previous shape there is no entry to move, so pl stays Nothing and a new
            ' entry is created after the base update.
            If Not mvarViejaShape Is Nothing Then
                ' The cursor may have moved off the edited row; the row's entry is searched for in
                ' both directions, and the update stops if none holds it.
                If Not Me.mvarPuntoMovil.Row = mvarNReg Then
                    Dim encontrado As MemoryLayer.IPuntoLista = BuscarPunto(Me.mvarPuntoMovil)
                    If encontrado Is Nothing Then
                        ShowError("ERROR: puntero inválido RecsetMemory")
                        Exit Sub
                    End If
                    Me.mvarPuntoMovil = encontrado
                End If

                'Desvincular el punto móvil de la lista
                Dim anterior As MemoryLayer.IPuntoLista
                Dim siguiente As MemoryLayer.IPuntoLista

                ' Unlinking joins the two neighbours directly, so the list stays connected while
                ' the entry is rebuilt.
                anterior = Me.mvarPuntoMovil.Anterior
                siguiente = Me.mvarPuntoMovil.Siguiente
                If Not anterior Is Nothing Then
                    anterior.Siguiente = siguiente
                End If
                If Not siguiente Is Nothing Then
                    siguiente.Anterior = anterior
                End If
                ' pl keeps the detached entry so it can be reused with the new coordinates.
                pl = Me.mvarPuntoMovil
                ' Reinsertion starts from a neighbour, since the unlinked entry is no longer in the list.
                If Not anterior Is Nothing Then
                    Me.mvarPuntoMovil = anterior
                ElseIf Not siguiente Is Nothing Then
                    Me.mvarPuntoMovil = siguiente
                End If

            End If

        End If
        ' The base class writes the row; the list is repositioned only afterwards.
        MyBase.Update()

        'Si el shape ha cambiado, actualizar localización
        'geométrica
        If Not mvarViejaShape Is feat Then
            ' The entry type follows the cursor's: point lists store the point's X and Y in Xmin
            ' and Ymin, other lists store the full extent.
            If TypeOf Me.mvarPuntoMovil Is MemoryLayer.PuntoLista Then
                Dim Point As Point = feat
                If pl Is Nothing Then pl = New MemoryLayer.PuntoLista
                pl.Xmin = Point.X
                pl.Ymin = Point.Y
                pl.Row = mvarNReg
            Else
                Dim rectLista As MemoryLayer.RecLista
                Dim extent As Rectangle = feat.extent
                ' The unlinked entry is reused as a RecLista when there is one; otherwise a new
                ' one is made.
                If pl Is Nothing Then
                    rectLista = New MemoryLayer.RecLista
                    pl = rectLista
                Else
                    rectLista = pl
                End If
                ' Ymin comes from Bottom and YMax from Top, so Bottom is taken as the lower Y.
                rectLista.Xmin = extent.Left
                rectLista.Ymin = extent.Bottom
                rectLista.XMax = extent.Right
                rectLista.YMax = extent.Top
                rectLista.Row = mvarNReg
            End If

            ' An entry alone in the list has no neighbour to go beside, so it stays as it is.
            If mvarPuntoMovil Is pl Then Exit Sub
            'Insertar el punto donde estaba
            If pl.Xmin < mvarPuntoMovil.Xmin Then
                ' The backward walk stops on the first entry whose Xmin is not above pl's and
                ' steps forward again, so pl goes in front of the cursor. Example: Xmin 1, 4, 7
                ' with the cursor on 7 and pl.Xmin 5: the walk reaches 4, 5 >= 4 steps back to 7,
                ' and pl is linked between 4 and 7. If the head is reached, pl becomes the new
                ' head.
                While Not mvarPuntoMovil.Anterior Is Nothing
                    mvarPuntoMovil = mvarPuntoMovil.Anterior
                    If pl.Xmin >= mvarPuntoMovil.Xmin Then
                        mvarPuntoMovil = mvarPuntoMovil.Siguiente
                        Exit While
                    End If
                End While
                ' pl is linked before the cursor; the predecessor's forward link is patched only
                ' when there is a predecessor.
                Dim anterior As MemoryLayer.IPuntoLista
                anterior = mvarPuntoMovil.Anterior
                If Not (anterior Is Nothing) Then
                    anterior.Siguiente = pl
                End If
                pl.Anterior = anterior
                pl.Siguiente = mvarPuntoMovil
                mvarPuntoMovil.Anterior = pl
                mvarPuntoMovil = pl
            Else
                ' Mirror of the backward walk: it stops on the first entry whose Xmin is not below
                ' pl's and steps back, so pl goes after the cursor. With Xmin 1, 4, 7, the cursor
                ' on 1 and pl.Xmin 5, the walk reaches 7, steps back to 4, and pl lands between 4
                ' and 7. At the tail, pl is appended.
                While Not mvarPuntoMovil.Siguiente Is Nothing
                    mvarPuntoMovil = mvarPuntoMovil.Siguiente
                    If pl.Xmin <= mvarPuntoMovil.Xmin Then
                        mvarPuntoMovil = mvarPuntoMovil.Anterior
                        Exit While
                    End If
                End While
                Dim siguiente As MemoryLayer.IPuntoLista
                siguiente = mvarPuntoMovil.Siguiente
                If Not siguiente Is Nothing Then
                    siguiente.Anterior = pl
                End If
                pl.Siguiente = siguiente
                pl.Anterior = mvarPuntoMovil
                mvarPuntoMovil.Siguiente = pl
                ' The cursor ends on the updated entry, which a later Update checks against the
                ' current row.
                mvarPuntoMovil = pl
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the list entry of the current row, walking back and then forward from the given entry.
    ''' </summary>
    Private Function BuscarPunto(desde As MemoryLayer.IPuntoLista) As MemoryLayer.IPuntoLista
        ' The start entry is checked in both passes; Nothing is returned only when neither
        ' direction holds the current row.
        Dim p As MemoryLayer.IPuntoLista = desde
        While Not p Is Nothing
            If p.Row = mvarNReg Then Return p
            p = p.Anterior
        End While
        p = desde
        While Not p Is Nothing
            If p.Row = mvarNReg Then Return p
            p = p.Siguiente
        End While
        Return Nothing
    End Function
    Public Overrides ReadOnly Property EOF As Boolean
        Get
            Return mvarEOF
        End Get
    End Property

    Friend Overrides Function SearchExpression(clausulaWhere As String, FilterTables As Strings, ByRef geoDataSet As GeoDataSet, Optional ByVal dt As DataTable = Nothing) As Boolean

        Try
            ' The expression search passes no search shape.
            SetDatos(Nothing, SearchMethodConstants.moExtentOverlap, clausulaWhere, FilterTables, geoDataSet, dt)
            SetFields(dt)
            mvarEOF = False
            ' Starting at -1 lets MoveNext's first increment land on row 0.
            mvarNReg = -1
            Me.MoveNext()

            Return True
        Catch ex As Exception
            ShowError("Recsetmemory.SearchExpression", ex, True)
            Return False
        End Try
    End Function

    Friend Overrides Function SearchShape(shapeBusqueda As Object, metodoBusqueda As SearchMethodConstants,
                                clausulaWhere As String, FilterTables As Strings,
                                ByRef geoDataSet As GeoDataSet, Optional ByVal dt As DataTable = Nothing) As Boolean
        Try

            ' Unlike SearchExpression, mvarNReg is not reset here; the list walk in MoveNext takes
            ' its position from mvarPuntoMovil.
            SetDatos(shapeBusqueda, metodoBusqueda, clausulaWhere, FilterTables, geoDataSet, dt)
            SetFields(dt)
            mvarEOF = False
            ' Positions on the first match, so EOF can be read right away.
            Me.MoveNext()
            Return True

        Catch ex As Exception
            ShowError("Recsetmemory.SearchShape", ex, True)
            Return False
        End Try
    End Function
    Public Overrides Sub MoveNext()

        Dim row As DataRow

        Try
            ' Two paths: a full scan in row order when there is no search shape, otherwise a walk
            ' of the sorted list.
            If mvarShapeBusqueda Is Nothing Then
                'no hay shape de búsqueda
                While True
                    mvarNReg += 1
                    If mvarNReg >= mvarDt.Rows.Count Then
                        mvarEOF = True
                        Return
                    End If
                    row = mvarDt.Rows(mvarNReg)
                    If RegistroCumpleCondicion(row) Then
                        mvarRowHolder.Row = row
                        ' The feature id is 1-based, so row index 0 gives id 1.
                        mvarCampoFeatureId.Value = mvarNReg + 1
                        Return
                    End If
                End While
            Else
                'Existe shape de búsqueda
                While True
                    ' The walk starts from the entry after the cursor, so the cursor must sit
                    ' before the first candidate.
                    mvarPuntoMovil = mvarPuntoMovil.Siguiente
                    If mvarPuntoMovil Is Nothing Then
                        mvarEOF = True
                        Return
                    End If
                    ' Entries are sorted by Xmin, so once one starts past Xmax no later entry can
                    ' overlap and the walk ends.
                    If mvarPuntoMovil.Xmin > mvarXmax Then
                        mvarEOF = True
                        Return
                    End If
                    ' The bounding-box test comes first; the attribute conditions and the exact
                    ' shape check run only for entries that pass it.
                    If mvarPuntoMovil.Overlap(mvarExtentBusqueda) Then
                        row = mvarDt.Rows(mvarPuntoMovil.Row)

                        'chequeo condiciones
                        If RegistroCumpleCondicion(row) Then
                            'chequeo sobre shape
                            If ShapeCumpleCondicion(row("SHAPE")) Then
                                mvarNReg = mvarPuntoMovil.Row
                                mvarRowHolder.Row = row
                                mvarCampoFeatureId.Value = mvarNReg + 1
                                Return
                            End If
                        End If
                    End If
                End While
            End If
        Catch ex As Exception
            ' Any error ends the iteration, so loops that test EOF stop.
            mvarEOF = True
            ShowError("RecsetMemory.MoveNext", ex)
        End Try


    End Sub


    Private Function RegistroCumpleCondicion(lRow As DataRow) As Boolean

        Dim cond As MemoryLayer.Sentencia
        Dim valCampo As Object

        ' Each condition must hold, and the first failing one rejects the row; an empty list
        ' accepts every row.
        For Each cond In Me.mvarListaCondiciones
            ' The value compared is the field value passed through nvl.
            valCampo = nvl(lRow(cond.Campo))
            Select Case cond.Condicion
                Case "="
                    If Not valCampo = cond.Valor Then
                        Return False
                    End If
                Case "<>"
                    If valCampo = cond.Valor Then
                        Return False
                    End If
                Case "IS"
                    If UCase(cond.Valor) = "NULL" Then
                        If Not DBNull.Value.Equals(valCampo) Then
                            Return False
                        End If
                    Else
                        MessageBox.Show("Sin programar")
                    End If
                ' For IN, Valor holds a Collection, and the row passes if any element equals the
                ' field value.
                Case "IN"
                    Dim valores As Collection
                    valores = cond.Valor
                    Dim valor As Object
                    Dim encontrado = False
                    For Each valor In valores
                        If valor = valCampo Then
                            encontrado = True
                            Exit For
                        End If
                    Next
                    If Not encontrado Then
                        Return False
                    End If
                ' The range operators compare Object values with late binding, so the field value
                ' and Valor must be of comparable types.
                Case "<"
                    If valCampo >= cond.Valor Then
                        Return False
                    End If
                Case ">"
                    If valCampo <= cond.Valor Then
                        Return False
                    End If
                Case "<="
                    If valCampo > cond.Valor Then
                        Return False
                    End If
                Case ">="
                    If valCampo < cond.Valor Then
                        Return False
                    End If
                Case Else
                    MessageBox.Show("Sin programar")
            End Select
        Next

        ' Reached only when no condition rejected the row.
        Return True

    End Function


End Class
