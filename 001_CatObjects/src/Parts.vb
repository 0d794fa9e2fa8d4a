' Keeps a multi-part geometry in two forms that are kept in step lazily: a collection of Points
' objects, one per part, and flat arrays where Partes holds each part's first index into X and Y.
' The array constructor leaves the collection unbuilt, and the first Add, Remove, Item or
' enumeration rebuilds it from the arrays through creaColPoints. Any change to the collection,
' either here or through a child Points that holds this object as its parent, sets recalcular and
' clears the cached extent. The array getters then rebuild the arrays through recalcularDatos.
Option Strict On
Option Explicit On
Imports Proj4Net.Datum

<ComClass("5BB88882-ACDD-48C1-B7B7-1DF627EAC274")>
Public Class Parts
	Implements System.Collections.IEnumerable, IDisposable

	''' <summary>
	''' Nothing after the array constructor until a member that needs the collection builds it from
	''' the arrays.
	''' </summary>
	Private mCol As Collection(Of CatObjects.Points)
	''' <summary>
	''' Cached bounding box; every change sets it back to Nothing so that Extent measures it again.
	''' </summary>
	Private mvarExtent As Rectangle
	Private mvarNumPartes As Integer
	Private mvarNumPuntos As Integer
	''' <summary>
	''' Start index into mvarX/mvarY of each part, in part order; a part ends where the next one
	''' starts.
	''' </summary>
	Private mvarPartes() As Integer
	Private mvarX() As Double
       Private mvarY() As Double
	Private mvarTipoShape As ShapeTypeConstants
	''' <summary>
	''' True when the collection has changed since the arrays were filled, so the arrays must be
	''' rebuilt before they are read.
	''' </summary>
	Private recalcular As Boolean
	Friend WriteOnly Property TipoShape() As ShapeTypeConstants
		Set(ByVal Value As ShapeTypeConstants)
			mvarTipoShape = Value
		End Set
	End Property

	Friend Sub Dispose()
		Dim lPoints As CatObjects.Points
		If Not mCol Is Nothing Then
			For Each lPoints In mCol
				lPoints.PadreAddress = Nothing
			Next
		End If
	End Sub
	Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
		Dispose()
	End Sub

	''' <summary>
	''' Children call this with -1, but any value has the same effect: the arrays and the extent are
	''' marked stale.
	''' </summary>
	Public WriteOnly Property setRecalcular() As Integer
		Set(ByVal Value As Integer)
			recalcular = True
			mvarExtent = Nothing
		End Set
	End Property
	Public ReadOnly Property NumPartes() As Integer
		Get
			If recalcular Then
				recalcularDatos()
			End If
			NumPartes = mvarNumPartes
		End Get
	End Property

       Public ReadOnly Property NumPuntos() As Integer
           Get
               If recalcular Then
                   recalcularDatos()
               End If
               NumPuntos = mvarNumPuntos
           End Get
       End Property
       Public ReadOnly Property Partes() As Integer()
		Get
               If recalcular Then
                   recalcularDatos()
               End If
               Partes = mvarPartes
		End Get
	End Property
       Public ReadOnly Property X() As Double()
           Get
               If recalcular Then
                   recalcularDatos()
               End If
               X = mvarX
           End Get
       End Property
       Public ReadOnly Property Y() As Double()
           Get
               If recalcular Then
                   recalcularDatos()
               End If
               Y = mvarY
           End Get
       End Property

       Public Sub New()
           mCol = New Collection(Of CatObjects.Points)
       End Sub

       Friend Sub New(ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes() As Integer, ByVal X() As Double, ByVal Y() As Double)
           Dim i As Integer

           mvarNumPartes = NumPartes
           mvarNumPuntos = NumPuntos

           ' The arrays are sized one slot larger than the counts, and only the first
           ' NumPartes/NumPuntos entries are copied from the caller's arrays.
           ReDim mvarPartes(mvarNumPartes)
           For i = 0 To (mvarNumPartes - 1)
               mvarPartes(i) = Partes(i)
           Next i
           ReDim mvarX(NumPuntos)
           ReDim mvarY(NumPuntos)
           For i = 0 To (NumPuntos - 1)
               mvarX(i) = X(i)
               mvarY(i) = Y(i)
           Next i
           ' The collection is left unbuilt on purpose; creaColPoints builds it on demand from
           ' these arrays.
           mCol = Nothing
           recalcular = False
       End Sub
       Public Sub Add(ByRef puntos As CatObjects.Points, Optional ByVal sKey As String = "")
           Try
               Dim nIndice As Integer
               If mvarNumPuntos = 0 Then
                   nIndice = 0
               Else
                   nIndice = mvarNumPuntos
               End If
               ' The collection is built from the arrays before appending, so that parts loaded
               ' through the array constructor are kept.
               If mCol Is Nothing Then
                   mCol = New Collection(Of CatObjects.Points)
                   creaColPoints()
               End If
               If Len(sKey) = 0 Then
                   mCol.Add(puntos)
               Else
                   mCol.Add(puntos, sKey)
               End If
               ' The back-link lets later edits on this Points mark this object stale.
               puntos.PadreAddress = Me
               recalcular = True

               mvarExtent = Nothing
           Catch ex As System.Exception
               ShowError("Add", ex, True)
           End Try
       End Sub

       Public Sub Remove(ByVal index As Integer)
           Try
               Dim puntos As CatObjects.Points
               If mCol Is Nothing Then
                   mCol = New Collection(Of CatObjects.Points)
                   creaColPoints()
               End If
               ' The index is zero-based, so 1 is added to get the collection position; the
               ' removed child loses its back-link.
               puntos = mCol.Item((index) + 1)
               puntos.PadreAddress = Nothing
               mCol.Remove((index) + 1)

               mvarExtent = Nothing
               recalcular = True
           Catch ex As System.Exception
               ShowError("Remove", ex, True)
           End Try
       End Sub

	Default Public ReadOnly Property Item(ByVal vntIndexKey As Integer) As CatObjects.Points
		Get
			Try
				' Returns Nothing when there are no parts or when the lookup fails.
				If mCol Is Nothing Then
					mCol = New Collection(Of Points)
					creaColPoints()
				End If
				If mCol.Count > 0 Then
					Dim lPoints As Points = mCol(vntIndexKey + 1)
					' The back-link is set on every read, because parts built by creaColPoints
					' have none, and edits made through the returned object must reach this
					' parent.
					lPoints.PadreAddress = Me
					Return lPoints
				End If
			Catch ex As Exception
				Return Nothing
			End Try
		End Get
	End Property

	''' <summary>
	''' While stale, this counts every collection entry, including parts with fewer than two points
	''' that recalcularDatos would drop; otherwise it returns the array part count.
	''' </summary>
	Public ReadOnly Property Count() As Integer
		Get
			If recalcular Then
				Count = mCol.Count
			Else
				Count = mvarNumPartes
			End If
		End Get
	End Property

	Friend ReadOnly Property Extent() As Rectangle
		Get
               Try
				Dim lPoints As Points
				Dim lPoint As Point
				' While stale, the box is seeded from the first point of the first non-empty part
				' and then widened. Top holds the largest Y and Bottom the smallest Y. The loop
				' only widens the box, so running it again on a cached box gives the same result.
				If recalcular Then
					' An empty collection gives an empty Rectangle, not Nothing.
					If mCol.Count = 0 Then
						Return New Rectangle()
					End If
					For Each lPoints In mCol
						If (mvarExtent Is Nothing) AndAlso (lPoints.Count > 0) Then
							mvarExtent = New Rectangle()
                               lPoint = lPoints(CObj(0))
							mvarExtent.Left = lPoint.X
							mvarExtent.Right = lPoint.X
							mvarExtent.Top = lPoint.Y
                               mvarExtent.Bottom = lPoint.Y
                           End If
                           For Each lPoint In lPoints
                               If lPoint.X < mvarExtent.Left Then mvarExtent.Left = lPoint.X
                               If lPoint.X > mvarExtent.Right Then mvarExtent.Right = lPoint.X
                               If lPoint.Y < mvarExtent.Bottom Then mvarExtent.Bottom = lPoint.Y
                               If lPoint.Y > mvarExtent.Top Then mvarExtent.Top = lPoint.Y
                           Next
                       Next
                   End If
                   ' When there is no cached box yet, it is measured from the arrays. Reading X
                   ' and Y here may first trigger recalcularDatos.
                   If mvarExtent Is Nothing Then
                       If ((X IsNot Nothing) Or (Y IsNot Nothing)) And mvarNumPuntos > 0 Then
                           mvarExtent = New Rectangle
                           mvarExtent.Left = X(0)
                           mvarExtent.Right = X(0)
                           mvarExtent.Top = Y(0)
                           mvarExtent.Bottom = Y(0)
                           Dim i As Integer
                           For i = 0 To mvarNumPuntos - 1
                               If mvarX(i) < mvarExtent.Left Then mvarExtent.Left = mvarX(i)
                               If mvarX(i) > mvarExtent.Right Then mvarExtent.Right = mvarX(i)
                               If mvarY(i) < mvarExtent.Bottom Then mvarExtent.Bottom = mvarY(i)
                               If mvarY(i) > mvarExtent.Top Then mvarExtent.Top = mvarY(i)
                           Next

                       Else
                           ' Returns Nothing when there are no points at all.
                           Return Nothing
                       End If
                   End If
                   ' A copy is returned, so callers cannot change the cached box.
                   Extent = New Rectangle
                   Extent.Left = mvarExtent.Left
                   Extent.Right = mvarExtent.Right
                   Extent.Top = mvarExtent.Top
                   Extent.Bottom = mvarExtent.Bottom
               Catch ex As Exception
				Return Nothing
			End Try
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
           Try
			If mCol Is Nothing Then
				mCol = New Collection(Of Points)
				creaColPoints()
			End If
               GetEnumerator = mCol.GetEnumerator
           Catch ex As Exception
               ' On failure the error is logged and the result is Nothing.
               ShowDebug("GetEnumerator. Error: " + ex.Message)
           End Try
	End Function

       Private Sub creaColPoints()
           Try
               Dim nuevosPoints As CatObjects.Points
               Dim puntero As Integer
               Dim puntero2 As Integer
               Dim ultimo As Integer
               ' Each part runs from its own start index up to one before the next part's start;
               ' the last part runs up to NumPuntos - 1. For example, Partes {0,3} with 5 points
               ' gives points 0..2 and 3..4.
               For puntero = 0 To mvarNumPartes - 1
                   nuevosPoints = New CatObjects.Points
                   ultimo = mvarPartes(puntero)
                   Dim siguiente As Integer
                   If puntero = mvarNumPartes - 1 Then
                       siguiente = mvarNumPuntos - 1
                   Else
                       siguiente = mvarPartes(puntero + 1) - 1
                   End If
                   Dim nuevoPoint As CatObjects.Point
                   For puntero2 = ultimo To siguiente
                       nuevoPoint = New CatObjects.Point
                       nuevoPoint.X = X(puntero2)
                       nuevoPoint.Y = Y(puntero2)
                       nuevosPoints.Add(nuevoPoint)
                   Next
                   mCol.Add(nuevosPoints)
               Next
           Catch ex As Exception
               ShowError("creaColPoints", ex, True)
           End Try
       End Sub

       ''' <summary>
       ''' Refills the arrays from the collection. Parts with fewer than two points are skipped.
       ''' Polygon rings are closed by repeating the first vertex when the last one differs.
       ''' </summary>
       Private Sub recalcularDatos()
           Try
               ' With an empty collection the arrays and counts are left as they were.
               If mCol.Count = 0 Then Exit Sub
               Dim nump As Integer
               Dim nuevoPoint As Point
               Dim lPoints As Points

               mvarNumPartes = mCol.Count
               mvarNumPuntos = 0
               For Each lPoints In mCol
                   mvarNumPuntos = mvarNumPuntos + lPoints.Count
               Next
               ' For polygons, one extra slot is reserved per part for the closing vertex, so this
               ' is an upper bound on the points written.
               If mvarTipoShape = ShapeTypeConstants.moShapeTypePolygon Then
                   mvarNumPuntos = mvarNumPuntos + mvarNumPartes
               End If
               If Not mvarPartes Is Nothing Then
                   ' The arrays are only ever grown, with one slot of slack; the stored counts,
                   ' not the array lengths, mark the valid entries.
                   If mvarNumPartes > UBound(mvarPartes) Then
                       ReDim mvarPartes(mvarNumPartes + 1)
                   End If
                   If mvarNumPuntos > UBound(mvarX) Then
                       ReDim mvarX(mvarNumPuntos + 1)
                       ReDim mvarY(mvarNumPuntos + 1)
                   End If
			Else
                   ReDim mvarPartes(mvarNumPartes + 1)
                   ReDim mvarX(mvarNumPuntos + 1)
                   ReDim mvarY(mvarNumPuntos + 1)
               End If
			' The minimum number of points a part needs to be kept.
			nump = 2
			mvarNumPuntos = 0
			mvarNumPartes = 0
			For Each lPoints In mCol
                   If lPoints.Count >= nump Then
                       mvarPartes(mvarNumPartes) = mvarNumPuntos
                       mvarNumPartes = mvarNumPartes + 1
                       For Each nuevoPoint In lPoints
                           mvarX(mvarNumPuntos) = nuevoPoint.X
                           mvarY(mvarNumPuntos) = nuevoPoint.Y
                           mvarNumPuntos = mvarNumPuntos + 1
                       Next
                       ' A square (0,0),(1,0),(1,1),(0,1) gets (0,0) appended, giving 5 points; a
                       ' ring that already ends on its first vertex is left as it is.
                       If Me.mvarTipoShape = ShapeTypeConstants.moShapeTypePolygon Then
                           nuevoPoint = lPoints(CObj(0))
                           If (mvarX(mvarNumPuntos - 1) <> nuevoPoint.X) Or (mvarY(mvarNumPuntos - 1) <> nuevoPoint.Y) Then
                               mvarX(mvarNumPuntos) = nuevoPoint.X
                               mvarY(mvarNumPuntos) = nuevoPoint.Y
                               mvarNumPuntos = mvarNumPuntos + 1
                           End If
                       End If
                   End If
               Next
           Catch ex As System.Exception
               ShowError("recalcularDatos", ex, True)
           End Try
       End Sub
   End Class
