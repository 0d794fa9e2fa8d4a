' Axis-aligned box with Left, Right, Bottom and Top bounds, plus Floor and Ceiling for a third
' dimension. It also acts as a Shape. Geometry that needs a ring, such as coordinates, text output
' and most distances, first turns the box into a four-corner Polygon with
' GeomShapeLib.ExtentAsPolygon and reuses the polygon or modCatObjects routines. Containment and
' the derived sizes use the fields directly, without checking that they are ordered.
Imports System.Windows.Forms
Public Class Rectangle
  Inherits Shape
  Private mvarLeft As Double = 0
  Private mvarRight As Double = 0
  Private mvarTop As Double = 0
  Private mvarBottom As Double = 0
  ''' <summary>
  ''' Floor and Ceiling take part only in Depth. No other member reads them.
  ''' </summary>
  Private mvarCeiling As Double = 0
  Private mvarFloor As Double = 0

    ''' <summary>
    ''' The box reports itself as "Polygon" and ignores any value set, which matches the
    ''' polygon-shaped coordinates it returns.
    ''' </summary>
    Public Overrides Property type As String
        Get
            Return "Polygon"


        End Get
        Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' Coordinates come from the equivalent polygon's getter. The setter discards its value, so a
    ''' rectangle cannot be built from coordinates.
    ''' </summary>
    Public Property coordinates As List(Of List(Of List(Of Double)))
        Get
            Dim poligono As Polygon
            poligono = GeomShapeLib.ExtentAsPolygon(Me)
            Return poligono.coordinates
        End Get
        Set(value As List(Of List(Of List(Of Double))))
        End Set
    End Property
  Public Property Bottom() As Double
    Get
      Return (mvarBottom)
    End Get
    Set(ByVal Value As Double)
      mvarBottom = Value
    End Set
  End Property

  Public Property Ceiling() As Double
    Get
      Return (mvarCeiling)
    End Get
    Set(ByVal Value As Double)
      mvarCeiling = Value
    End Set
  End Property

    ''' <summary>
    ''' Midpoint of the bounds. Left 0, Right 4, Bottom 0, Top 2 gives (2, 1).
    ''' </summary>
    Public ReadOnly Property center() As Point
        Get
            Dim locPoint As Point
            locPoint = New Point

            locPoint.X = (mvarLeft + mvarRight) / 2
            locPoint.Y = (mvarTop + mvarBottom) / 2
            Return locPoint
        End Get
    End Property
  ''' <summary>
  ''' Depth, Height and Width are plain differences. No ordering is enforced, so they come out
  ''' negative when, for example, Top is below Bottom.
  ''' </summary>
  Public ReadOnly Property Depth() As Double
    Get
      Depth = mvarCeiling - mvarFloor
    End Get
  End Property

  Public ReadOnly Property Height() As Double
    Get
      Height = mvarTop - mvarBottom
    End Get
  End Property

  Public ReadOnly Property Width() As Double
    Get
      Width = mvarRight - mvarLeft
    End Get
  End Property

  ''' <summary>
  ''' Edges count as inside because only strict comparisons reject a point. Floor and Ceiling are
  ''' not checked.
  ''' </summary>
  Public Function IsPointIn(ByVal [Point] As Point) As Boolean
    Dim lResultado As Boolean = False
    With [Point]
      If .X < Me.mvarLeft Then
        Return False
      End If
      If .X > Me.mvarRight Then
        Return False
      End If
      If .Y < Me.mvarBottom Then
        Return lResultado
      End If
      If .Y > Me.mvarTop Then
        Return lResultado
      End If
      lResultado = True
    End With
    Return lResultado
  End Function


  Public Property Floor() As Double
    Get
      Return (mvarFloor)
    End Get
    Set(ByVal Value As Double)
      mvarFloor = Value
    End Set
  End Property
  Public Property Left() As Double
    Get
      Return (mvarLeft)
    End Get
    Set(ByVal Value As Double)
      mvarLeft = Value
    End Set
  End Property

  Public Overrides ReadOnly Property ShapeType As ShapeTypeConstants
    Get
      ShapeType = ShapeTypeConstants.moShapeTypeRectangle
    End Get
  End Property

  Public Property Right() As Double
    Get
      Return (mvarRight)
    End Get
    Set(ByVal Value As Double)
      mvarRight = Value
    End Set
  End Property

  Public Property Top() As Double
    Get
      Return (mvarTop)
    End Get
    Set(ByVal Value As Double)
      mvarTop = Value
    End Set
  End Property


    ''' <summary>
    ''' Points, rectangles and polygons are handled. For any other shape type a message box is shown
    ''' and the function returns 0.
    ''' </summary>
    Public Overrides Function DistanceTo(ByVal shape As Shape) As Double
        Select Case shape.ShapeType
            Case ShapeTypeConstants.moShapeTypePoint
                Dim lobjPoint As Point
                Dim lobjPoints As Points
                Dim lobjParts As Parts
                ' A four-vertex ring is built in the order top-left, top-right, bottom-right,
                ' bottom-left, without repeating the first corner. It is wrapped in a Parts object
                ' so that DistanceToPoint can read its flat arrays.
                lobjPoints = New Points
                Dim locPunto As Point
                locPunto = New Point
                locPunto.X = mvarLeft
                locPunto.Y = mvarTop
                lobjPoints.Add(locPunto, "")
                locPunto = New Point
                locPunto.X = mvarRight
                locPunto.Y = mvarTop
                lobjPoints.Add(locPunto, "")
                locPunto = New Point
                locPunto.X = mvarRight
                locPunto.Y = mvarBottom
                lobjPoints.Add(locPunto, "")
                locPunto = New Point
                locPunto.X = mvarLeft
                locPunto.Y = mvarBottom
                lobjPoints.Add(locPunto, "")
                lobjParts = New Parts
                lobjParts.Add(lobjPoints, "")
                lobjPoint = CType(shape, Point)
                DistanceTo = modCatObjects.DistanceToPoint(lobjPoint.X, lobjPoint.Y, 1.79769313486231E+308, False, lobjParts.NumPartes, lobjParts.NumPuntos, lobjParts.Partes, lobjParts.X, lobjParts.Y)
            ' Both rectangles are converted to polygons and measured ring to ring.
            Case ShapeTypeConstants.moShapeTypeRectangle
                Dim lobjPolygon1, lobjPolygon As Polygon
                lobjPolygon1 = GeomShapeLib.ExtentAsPolygon(Me)
                lobjPolygon = GeomShapeLib.ExtentAsPolygon(CType(shape, Rectangle))
                Return (modCatObjects.DistanceTo(1.79769313486231E+308, True, lobjPolygon.Parts.NumPartes, lobjPolygon.Parts.NumPuntos, lobjPolygon.Parts.Partes, lobjPolygon.Parts.X, lobjPolygon.Parts.Y, True, lobjPolygon1.Parts.NumPartes, lobjPolygon1.Parts.NumPuntos, lobjPolygon1.Parts.Partes, lobjPolygon1.Parts.X, lobjPolygon1.Parts.Y))
            Case ShapeTypeConstants.moShapeTypePolygon
                Dim lobjExtent As Polygon
                Dim lobjPolygon As Polygon
                lobjExtent = GeomShapeLib.ExtentAsPolygon(Me)
                lobjPolygon = CType(shape, Polygon)
                ' Returns 0 when the polygon's first vertex lies in the box, or when the box's
                ' first corner lies in the polygon. Only otherwise is the full edge distance
                ' computed.
                If Me.IsPointIn(lobjPolygon.Parts(0).Item(0)) Then
                    Return (0)
                ElseIf lobjPolygon.IsPointIn(lobjExtent.Parts(0).Item(0)) Then
                    Return (0)
                Else
                    Return modCatObjects.DistanceTo(1.79769313486231E+308, True, lobjPolygon.Parts.NumPartes, lobjPolygon.Parts.NumPuntos, lobjPolygon.Parts.Partes, lobjPolygon.Parts.X, lobjPolygon.Parts.Y, True, lobjExtent.Parts.NumPartes, lobjExtent.Parts.NumPuntos, lobjExtent.Parts.Partes, lobjExtent.Parts.X, lobjExtent.Parts.Y)
                End If

            Case Else
                MessageBox.Show("Sin programar: cálculo de distancias entre rectángulo y " & shape.type)
        End Select
    End Function

    ''' <summary>
    ''' Only rectangle with rectangle is handled, through InterseccionRectangulos. Other shapes show
    ''' a message box and return Nothing.
    ''' </summary>
    Public Function Intersect(AnotherShape As Shape) As Shape
        If AnotherShape.ShapeType = ShapeTypeConstants.moShapeTypeRectangle Then
            Return GeomShapeLib.InterseccionRectangulos(CType(AnotherShape, Rectangle), Me)
        Else
            MessageBox.Show("sin programar")
        End If
    End Function
    Public Function Intersects(rect As Rectangle) As Boolean

        ' Overlap of the two boxes is tested with a tolerance of 0.
        If GeomShapeLib.ShapeBoxOverlap(Me, rect, 0) Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Delegates to modCatObjects.GetCrossings and returns Nothing on any exception.
    ''' </summary>
    Public Function GetCrossings(shape As Shape) As Points
        Try
            Return modCatObjects.GetCrossings(Me, shape)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' The text is that of the equivalent four-corner polygon. Exceptions give an empty string.
    ''' </summary>
    Public Overrides Function ToText() As String
        Try
            Return (ShapeToText(ExtentAsPolygon(Me)))
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
