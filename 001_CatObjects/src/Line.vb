' Represents a polyline shape stored as a Parts collection of point lists, exposed in a
' GeoJSON-style view through type and coordinates. Distance, length, extent, crossings,
' intersection and text output all read the same Parts data, mostly by passing its part count,
' point count, part offsets and X/Y arrays to shared geometry routines. Failures mostly come back
' as -1, 0, Nothing or an empty string rather than as exceptions.
Imports System.Windows.Forms

Public Class Line
    Inherits Shape

    ''' <summary>
    ''' The line's geometry. It is created by each constructor, tagged as a line, and then read by
    ''' every other member.
    ''' </summary>
    Private mvarParts As Parts

    Public Overrides Property type As String
        Get
            Return "LineString"
        End Get
        Set(value As String)
            ' The value is fixed: the setter accepts only "LineString" and throws for anything
            ' else, so serializers can round-trip it.
            If value <> "LineString" Then Throw New Exception("type debería ser Line")
        End Set
    End Property

    Public Property coordinates As List(Of List(Of Double))
        Get
            Try
                ' Only the first part is exported, with each point rounded to 8 decimals. An empty
                ' line throws inside the block and returns Nothing.
                coordinates = New List(Of List(Of Double))
                Dim pts As Points = mvarParts(0)
                For i As Integer = 0 To pts.Count - 1
                    Dim p As Point = pts(i)
                    Dim l As New List(Of Double)
                    l.Add(Math.Round(p.X, 8))
                    l.Add(Math.Round(p.Y, 8))
                    coordinates.Add(l)
                Next
                Return coordinates
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As List(Of List(Of Double)))
            Try
                ' Coordinates can only be loaded into an empty line. Otherwise, or on malformed
                ' input, ShowError reports the problem and nothing is added.
                If mvarParts.Count > 0 Then Throw New Exception("El polígono no está vacío")
                Dim outerRing As New Points, p As Point

                For Each coord In value
                    p = New Point : p.X = coord.Item(0) : p.Y = coord.Item(1)
                    outerRing.Add(p)
                Next
                ' All the given coordinates become a single new part, so one assignment always
                ' adds exactly one part.
                mvarParts.Add(outerRing)
            Catch ex As Exception
                ShowError("coordinates", ex, False)
            End Try
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        mvarParts = New Parts
        mvarParts.TipoShape = ShapeTypeConstants.moShapeTypeLine
    End Sub

    ''' <summary>
    ''' Builds the parts straight from flat arrays: the part offsets index into X and Y.
    ''' </summary>
    Public Sub New(NumPartes As Integer, NumPuntos As Integer, Partes() As Integer,
                   X() As Double, Y() As Double)
        mvarParts = New Parts(NumPartes, NumPuntos, Partes, X, Y)
        mvarParts.TipoShape = ShapeTypeConstants.moShapeTypeLine
    End Sub

    Public ReadOnly Property Parts() As CatObjects.Parts
        Get
            Return Me.mvarParts
        End Get
    End Property

    Public Overrides ReadOnly Property ShapeType() As ShapeTypeConstants
        Get
            ShapeType = ShapeTypeConstants.moShapeTypeLine
        End Get
    End Property


    Public Overrides Function DistanceTo(Shape As Shape) As Double
        Try
            Dim min As Double
            ' The method dispatches on the other shape's type. The result is the smallest distance
            ' found, -1 for unsupported types, and -1 if anything throws.
            Select Case Shape.ShapeType
                Case ShapeTypeConstants.moShapeTypeMultipoint
                    Dim ds As Double
                    min = Double.MaxValue

                    ' Multipoints are measured point by point, keeping the minimum and stopping
                    ' early once it reaches 0.
                    Dim shp As Points = Shape
                    For Each p As Point In shp
                        ds = Me.DistanceTo(p)
                        If ds < min Then
                            min = ds
                            If min = 0 Then Exit For
                        End If
                    Next
                Case ShapeTypeConstants.moShapeTypePoint
                    Dim shp As Point = Shape
                    ' Distance to a single point is computed directly from this line's part
                    ' arrays, starting from Double.MaxValue.
                    min = DistanceToPoint(shp.X, shp.Y, Double.MaxValue, False, mvarParts.NumPartes, mvarParts.NumPuntos, mvarParts.Partes, mvarParts.X, mvarParts.Y)
                Case ShapeTypeConstants.moShapeTypePolygon
                    Dim shp As Polygon = Shape
                    ' The shared routine gets the other shape's arrays with True for a polygon and
                    ' False for a line, followed by this line's arrays with False.
                    min = modCatObjects.DistanceTo(Double.MaxValue, True, shp.Parts.NumPartes, shp.Parts.NumPuntos, shp.Parts.Partes, shp.Parts.X, shp.Parts.Y, False, mvarParts.NumPartes, mvarParts.NumPuntos, mvarParts.Partes, mvarParts.X, mvarParts.Y)
                Case ShapeTypeConstants.moShapeTypeLine
                    Dim shp As Line = Shape

                    min = modCatObjects.DistanceTo(Double.MaxValue, False, shp.Parts.NumPartes, shp.Parts.NumPuntos, shp.Parts.Partes, shp.Parts.X, shp.Parts.Y, False, mvarParts.NumPartes, mvarParts.NumPuntos, mvarParts.Partes, mvarParts.X, mvarParts.Y)
                    Return min

                ' A multipolygon's distance is the minimum over its polygons, with each polygon
                ' measured by the polygon case above.
                Case ShapeTypeConstants.moShapetypeMultiPolygon
                    Dim shp As Multipolygon = Shape
                    Dim ds As Double
                    min = Double.MaxValue
                    Dim p As Polygon
                    For Each p In shp.Polygons
                        ds = Me.DistanceTo(p)
                        If ds < min Then
                            min = ds
                            If min = 0 Then Exit For
                        End If
                    Next
                Case Else
                    Return -1
            End Select
            Return min
        Catch
            Return -1
        End Try
    End Function

    Public Overrides ReadOnly Property Extent As Rectangle
        Get
            'BBOX
            Return Me.mvarParts.Extent
        End Get
    End Property

    ''' <summary>
    ''' The length sums the distances between consecutive entries of the X/Y arrays up to NumPuntos.
    ''' Fewer than two points gives 0, and any error also gives 0. For example, (0,0), (3,4), (3,10)
    ''' gives 5 + 6 = 11.
    ''' </summary>
    Public ReadOnly Property Length() As Double
        Get
            Try
                Dim i As Integer, n As Integer
                Dim dist As Double
                Dim p1 As New Point, p2 As New Point
                Dim xx() As Double, yy() As Double

                dist = 0
                With Me.mvarParts
                    n = .NumPuntos
                    If n > 1 Then
                        xx = .X
                        yy = .Y
                        For i = 0 To n - 1
                            If i + 1 > n - 1 Then
                                Exit For
                            Else
                                p1.X = xx(i)
                                p2.X = xx(i + 1)
                                p1.Y = yy(i)
                                p2.Y = yy(i + 1)
                                dist = dist + p1.DistanceTo(p2)
                            End If
                        Next
                    End If
                End With
                Length = dist
            Catch
                Length = 0
            End Try
        End Get
    End Property

    Public Function GetCrossings(shape As Shape) As Points
        Try
            GetCrossings = modCatObjects.GetCrossings(Me, shape)
        Catch
            GetCrossings = Nothing
        End Try
    End Function

    Public Function Intersect(anotherShape As Shape, Optional Extent As Rectangle = Nothing) As Line
        Try
            Dim col As Collection

            If anotherShape.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                ' Both a polygon and a rectangle are handled by the same line-polygon intersection
                ' routine; a rectangle is converted to a polygon first.
                col = GeomShapeLib.InterseccionLineaPoligono(Me, anotherShape, True, 0.0099, 0.00005)

            ElseIf anotherShape.ShapeType = ShapeTypeConstants.moShapeTypeRectangle Then
                Dim p As Polygon

                p = GeomShapeLib.ExtentAsPolygon(anotherShape)
                col = GeomShapeLib.InterseccionLineaPoligono(Me, p, True, 0.0099, 0.00005)

            Else
                ' Any other shape type shows a message box and returns Nothing.
                MessageBox.Show("No programado " & CInt(anotherShape.ShapeType))
                Return Nothing
            End If


            ' When there is no overlap the result is Nothing rather than an empty line.
            If col.Count = 0 Then Return Nothing

            Dim tmp, tmp2 As Line
            tmp = New Line
            ' Each piece returned by the intersection contributes its first part to one new
            ' multi-part Line.
            For Each tmp2 In col
                tmp.Parts.Add(tmp2.Parts(0))
            Next
            Return tmp
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Delegates to the shared text conversion and returns an empty string if it throws.
    ''' </summary>
    Public Overrides Function ToText() As String
        Try
            ToText = modCadenas.ShapeToText(Me)
        Catch ex As Exception
            ToText = ""
        End Try
    End Function

End Class
