' Holds a single 2D/3D point that can be serialised as GeoJSON and measured against other shapes.
' DistanceTo handles points directly, reduces multipolygons to their member polygons, and turns
' the other shape into a part/point array set for modCatObjects.DistanceTo.
Option Strict Off
Option Explicit On

<ComClass("3B1268CB-35CB-4EEA-A74E-ED166B05B3AF")>
Public Class Point
       Inherits Shape

       ''' <summary>
       ''' Starting bound passed to modCatObjects.DistanceTo.
       ''' </summary>
       Const MAX_DOUBLE = 1.79769313486231E+308

       Private mvarX As Double 'copia local
       Private mvarY As Double
       Private mvarZ As Double
       Public Overrides Property type() As String
           Get
               Return "Point"
           End Get
           Set(ByVal value As String)
               ' Only the literal "Point" is accepted, so deserialised input cannot change the
               ' type.
               If value <> "Point" Then
                   Throw New System.Exception("type debería ser Point")
               End If
           End Set
       End Property
       Public Property coordinates As List(Of Double)
           Get
               Try
                   ' Only X and Y are returned, each rounded to 8 decimals; Z is left out.
                   coordinates = New List(Of Double)
                   coordinates.Add(Math.Round(mvarX, 8))
                   coordinates.Add(Math.Round(mvarY, 8))
               Catch ex As Exception
                   Return Nothing
               End Try
           End Get
           Set(value As List(Of Double))
               ' Reads the first two entries as X and Y and leaves Z unchanged; a shorter list is
               ' reported through ShowError and not thrown.
               Try
                   mvarX = value(0)
                   mvarY = value(1)
               Catch ex As Exception
                   ShowError("coordinates", ex, False)
               End Try
           End Set
       End Property
       Public Sub New()
           MyBase.New()
       End Sub
       ''' <summary>
       ''' Copies X, Y and Z from the given point.
       ''' </summary>
       Public Sub New(ByVal lPoint As Point)
           mvarX = lPoint.X
           mvarY = lPoint.Y
           mvarZ = lPoint.Z
       End Sub
       Public Property Y() As Double
           Get
               Y = mvarY
           End Get
           Set(ByVal Value As Double)
               mvarY = Value
           End Set
       End Property

	Public Property X() As Double
		Get
			X = mvarX
		End Get
		Set(ByVal Value As Double)
			mvarX = Value
		End Set
       End Property
       Public Property Z() As Double
           Get
               Z = mvarZ
           End Get
           Set(ByVal Value As Double)
               mvarZ = Value
           End Set
       End Property

       Public Overrides ReadOnly Property ShapeType() As CatObjects.ShapeTypeConstants
           Get
               ShapeType = ShapeTypeConstants.moShapeTypePoint
           End Get
       End Property

       Public Overrides Function DistanceTo(ByVal Shape As CatObjects.Shape) As Double
           Try
               Dim esPoligono As Boolean
               Dim np As Integer
               Dim npt As Integer

               ' A multipolygon's distance is the smallest distance to any of its polygons; the
               ' loop stops early once it reaches 0.
               If Shape.ShapeType = ShapeTypeConstants.moShapetypeMultiPolygon Then
                   'Devuelvo la más pequeña de las distancias
                   Dim multi1 As MultiPolygon
                   multi1 = CType(Shape, CatObjects.MultiPolygon)
                   Dim multiDist As Double = Double.MaxValue
                   For Each polig As Polygon In multi1.Polygons
                       Dim distAux As Double = DistanceTo(polig)
                       If distAux < multiDist Then
                           multiDist = distAux
                           If multiDist = 0 Then Exit For
                       End If
                   Next
                   Return multiDist
               End If

               Dim nn3 As Integer
               Dim np2 As Integer

               esPoligono = False

               Dim partesN(5) As Integer
               Dim partesN2(5) As Integer
               Dim x(100) As Double
               Dim y(100) As Double
               Dim x2(100) As Double
               Dim y2(100) As Double

               ' The point itself is described as one part made of one vertex, starting at index
               ' 0.
               nn3 = 1
               np2 = 1

               partesN(0) = 0
               x(0) = mvarX
               y(0) = mvarY

               If Shape.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                   Dim polig As Polygon
                   polig = CType(Shape, CatObjects.Polygon)
                   np = polig.Parts.NumPartes
                   npt = polig.Parts.NumPuntos
                   ' The 100-slot buffers are replaced by the shape's own Parts arrays.
                   partesN2 = polig.Parts.Partes
                   x2 = polig.Parts.X
                   y2 = polig.Parts.Y
                   ' PuntoEnPoligono is called with a tolerance of 0.00001. Any result other than
                   ' 1 returns 0 at once; only a result of 1 goes on to the distance calculation.
                   If Not (GeomShapeLib.PuntoEnPoligono(np, npt, partesN2, x2, y2, mvarX, mvarY, 0.00001) = 1) Then
                       Return 0
                   End If

               ElseIf Shape.ShapeType = ShapeTypeConstants.moShapeTypeLine Then
                   Dim linea As Line
                   linea = CType(Shape, CatObjects.Line)
                   np = linea.Parts.NumPartes
                   npt = linea.Parts.NumPuntos
                   partesN2 = linea.Parts.Partes
                   x2 = linea.Parts.X
                   y2 = linea.Parts.Y

               ElseIf Shape.ShapeType = ShapeTypeConstants.moShapeTypePoint Then
                   Dim Point As CatObjects.Point
                   Point = CType(Shape, CatObjects.Point)
                   Return Math.Sqrt((mvarX - Point.X) * (mvarX - Point.X) + (mvarY - Point.Y) * (mvarY - Point.Y))

               ElseIf Shape.ShapeType = CatObjects.ShapeTypeConstants.moShapeTypeRectangle Then
                   Dim rectangulo As CatObjects.Rectangle
                   rectangulo = CType(Shape, CatObjects.Rectangle)
                   ' A rectangle is converted to a polygon so that it goes through the same test
                   ' and distance path as a polygon.
                   Dim poligono As CatObjects.Polygon = GeomShapeLib.ExtentAsPolygon(rectangulo)
                   np = poligono.Parts.NumPartes
                   npt = poligono.Parts.NumPuntos
                   partesN2 = poligono.Parts.Partes
                   x2 = poligono.Parts.X
                   y2 = poligono.Parts.Y
                   If Not (GeomShapeLib.PuntoEnPoligono(np, npt, partesN2, x2, y2, mvarX, mvarY, 0.00001) = 1) Then
                       Return 0
                   End If

               Else
                   ' For other shape types a message is shown, and the code still goes on to the
                   ' final call with np and npt at 0.
                   System.Windows.Forms.MessageBox.Show("Sin programar")
               End If

               ' Polygons and rectangles are passed as areas; lines are passed as open paths.
               If Shape.ShapeType = ShapeTypeConstants.moShapeTypePolygon Or Shape.ShapeType = ShapeTypeConstants.moShapeTypeRectangle Then
                   esPoligono = True
               End If

               DistanceTo = modCatObjects.DistanceTo(MAX_DOUBLE, False, nn3, np2, partesN, x, y, esPoligono, np, npt, partesN2, x2, y2)
           Catch ex As System.Exception
               ShowError("DistanceTo", ex, True)
           End Try
       End Function

	''' <summary>
	''' Always returns Nothing, whatever the arguments.
	''' </summary>
	Public Function [Get](ByVal X As Double, ByVal Y As Double, ByVal Z As Double, ByVal Measure As Double) As CatObjects.Points
           Return Nothing
	End Function

	''' <summary>
	''' Measure is not stored.
	''' </summary>
	Public Sub [Set](ByVal X As Double, ByVal Y As Double, ByVal Z As Double, ByVal Measure As Double)
		mvarX = X
		mvarY = Y
           mvarZ = Z
       End Sub

       Public Overrides Function ToText() As String
           Try
               ToText = ShapeToText(Me)
           Catch ex As Exception
               Return ""
           End Try
       End Function

       ''' <summary>
       ''' Devuelve la geometría en formato Geojson
       ''' </summary>
       Public Function toJsonString() As String
           Try
               ' Str writes the number with a period as the decimal separator and a leading space
               ' for non-negative values. For example, X 1.5 and Y -2 give {"type":
               ' "Point","coordinates":[ 1.5,-2]}.
               toJsonString = "{""type"": ""Point"",""coordinates"":[" + Str(Math.Round(mvarX, 8)) + "," + Str(Math.Round(mvarY, 8)) + "" & "]}"
           Catch ex As System.Exception
               Return Nothing
           End Try
       End Function
   End Class
