''' <summary>
''' Several polygons taken as one shape. Polygons is one-based, and PolIntersec keeps the helper
''' that overlap tests build for the polygon of the same index.
''' </summary>
Public Class Multipolygon
    Inherits Shape
    Private mvarPolygons As New Collection(Of Polygon)
    Private mvarPolIntersec As New Dictionary(Of Integer, PolIntersec)

    Public Overrides Property type As String
        Get
            Return "MultiPolygon"
        End Get
        Set(value As String)
            If value <> "MultiPolygon" Then Throw New Exception("type debería ser MultiPolygon")
        End Set
    End Property

    ''' <summary>
    ''' One entry per polygon, each as Polygon.coordinates gives and takes it.
    ''' </summary>
    Public Property coordinates As List(Of List(Of List(Of List(Of Double))))
        Get
            coordinates = New List(Of List(Of List(Of List(Of Double))))
            For Each p As Polygon In mvarPolygons
                coordinates.Add(p.coordinates)
            Next
        End Get
        Set(value As List(Of List(Of List(Of List(Of Double)))))
            For Each c As List(Of List(Of List(Of Double))) In value
                Dim p As New Polygon
                p.coordinates = c
                mvarPolygons.Add(p)
            Next
        End Set
    End Property

    Public ReadOnly Property Polygons As Collection(Of Polygon)
        Get
            Return mvarPolygons
        End Get
    End Property

    ''' <summary>
    ''' Nothing until a helper is stored for that polygon index.
    ''' </summary>
    Public Property PolIntersec(Index As Integer) As PolIntersec
        Get
            Dim p As PolIntersec = Nothing
            mvarPolIntersec.TryGetValue(Index, p)
            Return p
        End Get
        Set(value As PolIntersec)
            mvarPolIntersec(Index) = value
        End Set
    End Property

    Public Overrides ReadOnly Property ShapeType As ShapeTypeConstants
        Get
            ShapeType = ShapeTypeConstants.moShapetypeMultiPolygon
        End Get
    End Property

    ''' <summary>
    ''' The box around all polygons; Nothing when there are none.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Rectangle
        Get
            Dim r As Rectangle = Nothing
            For Each p As Polygon In mvarPolygons
                Dim e As Rectangle = p.Extent
                If r Is Nothing Then
                    r = New Rectangle
                    r.Left = e.Left : r.Right = e.Right : r.Top = e.Top : r.Bottom = e.Bottom
                Else
                    If e.Left < r.Left Then r.Left = e.Left
                    If e.Right > r.Right Then r.Right = e.Right
                    If e.Top > r.Top Then r.Top = e.Top
                    If e.Bottom < r.Bottom Then r.Bottom = e.Bottom
                End If
            Next
            Return r
        End Get
    End Property

    ''' <summary>
    ''' The smallest distance from any polygon, stopping at the first 0. No polygons give
    ''' Double.MaxValue.
    ''' </summary>
    Public Overrides Function DistanceTo(Shape As Shape) As Double
        Dim min As Double = Double.MaxValue
        For Each p As Polygon In mvarPolygons
            min = Math.Min(min, p.DistanceTo(Shape))
            If min = 0 Then Exit For
        Next
        Return min
    End Function

    ''' <summary>
    ''' All rings of all polygons in one MULTIPOLYGON text, as Polygon.ToText writes its own rings.
    ''' Any failure gives an empty string.
    ''' </summary>
    Public Overrides Function ToText() As String
        Try
            Dim s As String = ""
            Dim t As String
            For Each p As Polygon In mvarPolygons
                t = p.ToText
                If s <> "" Then s = s & " , "
                s = s & Mid(t, 15, Len(t) - 15)
            Next
            Return "MULTIPOLYGON (" & s & ")"
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
