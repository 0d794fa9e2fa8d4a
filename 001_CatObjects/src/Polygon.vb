' Holds a polygon as a set of rings in a Parts collection and offers it both as nested coordinate
' lists and through geometric queries. The coordinates setter fills an empty polygon and sets each
' ring's winding so that GeomLib.PartArea is positive for the first ring and negative for every
' later one. The getter returns closed rings with their vertices in reverse stored order. Area,
' Perimeter, containment and distance read mvarParts, mostly by passing its flat arrays
' (NumPartes, NumPuntos, Partes, X, Y) to GeomShapeLib and modCatObjects routines. Errors are
' mostly caught and reported as Nothing, a default value or through ShowError.
Imports System.Windows.Forms

Public Class Polygon
    Inherits Shape
    Private mvarParts As Parts
    ''' <summary>
    ''' Overwritten on each read of Area; Reset sets it back to 0.
    ''' </summary>
    Private mvarArea As Double
    ''' <summary>
    ''' Overwritten on each read of Perimeter, which rebuilds the sum from zero.
    ''' </summary>
    Private mvarPerimeter As Double

    Public Overrides Property type As String
        Get
            Return "Polygon"
        End Get
        Set(value As String)
            ' The getter always reports "Polygon", so the setter only validates; any other value
            ' throws.
            If value <> "Polygon" Then
                Throw New Exception("type debería ser Polygon")
            End If

        End Set
    End Property

    Public Property coordinates As List(Of List(Of List(Of Double)))
        Get
            Try

                Dim pointList As List(Of List(Of List(Of Double)))
                pointList = New List(Of List(Of List(Of Double)))
                Dim iPoint As Integer
                Dim anillo As List(Of List(Of Double))
                ' Each Points ring becomes one inner list of [x, y] pairs rounded to 8 decimals.
                For Each part As Points In mvarParts
                    anillo = New List(Of List(Of Double))
                    Dim lastPoint As Point
                    ' Walking from the last index to 0 emits the ring in reverse stored order, the
                    ' opposite winding to what the setter stored.
                    For iPoint = part.Count - 1 To 0 Step -1
                        Dim r As Point
                        r = part(iPoint)
                        Dim coord As List(Of Double)
                        coord = New List(Of Double)
                        coord.Add(Math.Round(r.X, 8))
                        coord.Add(Math.Round(r.Y, 8))
                        anillo.Add(coord)
                    Next iPoint
                    ' After the reversal the output starts with part(Count-1) and ends with
                    ' part(0), so an open ring is closed by appending part(Count-1) again. For
                    ' stored A,B,C with A different from C the output is C,B,A,C. A ring already
                    ' closed is left as it is.
                    lastPoint = part(part.Count - 1)
                    Dim primerPoint As Point
                    primerPoint = part(0)
                    If Math.Round(lastPoint.X, 8) <> Math.Round(primerPoint.X, 8) Or Math.Round(lastPoint.Y, 8) <> Math.Round(primerPoint.Y, 8) Then
                        Dim coord As List(Of Double)
                        coord = New List(Of Double)
                        coord.Add(Math.Round(lastPoint.X, 8))
                        coord.Add(Math.Round(lastPoint.Y, 8))
                        anillo.Add(coord)
                    End If
                    pointList.Add(anillo)
                Next part
                Return pointList
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        ''' <summary>
        ''' El setter calcula una partición de la lista de coordenadas en anillos y las almacena ordenadas
        ''' en la serie de objetos mvarParts. Se supone que el primer anillo es el exterior. El usuario es
        ''' responsable de que dicha suposición sea cierta
        ''' </summary>
        ''' <value>Una lista envolvente que contiene las coordenasdas de los anillos</value>
        ''' <returns>Una lista envolvente que contiene las coordenasdas de los anillos</returns>
        Set(value As List(Of List(Of List(Of Double))))
            ' Errors here are passed to ShowError and not rethrown. Rings added before the failure
            ' stay in mvarParts.
            Try
                ' The setter only appends, so it accepts input only while the polygon has no
                ' rings.
                If mvarParts.Count > 0 Then
                    Throw New Exception("El polígono no está vacío")
                End If
                Dim first As Boolean = True
                For Each part As List(Of List(Of Double)) In value
                    Dim poligono As Points
                    poligono = New Points
                    For Each coord As List(Of Double) In part
                        Dim punto As Point
                        punto = New Point
                        ' Only the first two numbers of each coordinate are read. Extra values are
                        ' ignored, and fewer than two raise an error.
                        punto.X = coord(0)
                        punto.Y = coord(1)
                        poligono.Add(punto, "")
                    Next coord
                    Dim Area As Double
                    ' The sign of PartArea picks the winding. The first ring is reversed when the
                    ' sign is negative and each later ring when it is positive, so the first ring
                    ' and the later ones end up with opposite signs.
                    Area = GeomLib.PartArea(poligono)
                    If first Then
                        first = False
                        If Area < 0 Then
                            poligono.Reverse()
                        End If
                    Else
                        If Area > 0 Then
                            poligono.Reverse()
                        End If

                    End If
                    mvarParts.Add(poligono, "")
                Next
            Catch ex As Exception
                ShowError("coordinates", ex, False)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Starts with an empty Parts tagged as polygon, which is the state the coordinates setter
    ''' requires.
    ''' </summary>
    Public Sub New()
        mvarParts = New Parts
        mvarParts.TipoShape = ShapeTypeConstants.moShapeTypePolygon
    End Sub
    ''' <summary>
    ''' Builds the rings from flat arrays in the same NumPartes, NumPuntos, Partes, X, Y form that
    ''' the geometry routines read back from Parts.
    ''' </summary>
    Public Sub New(NumPartes As Integer, NumPuntos As Integer, Partes() As Integer, X() As Double, Y() As Double)
        mvarParts = New Parts(NumPartes, NumPuntos, Partes, X, Y)
        mvarParts.TipoShape = ShapeTypeConstants.moShapeTypePolygon
    End Sub


    Public ReadOnly Property Area() As Double
        Get
            Dim part As Points
            Try
                ' Recomputed on every read as the sum of CalculaArea over all rings, so any sign
                ' CalculaArea gives holes carries into the total.
                mvarArea = 0
                For Each part In Me.Parts
                    mvarArea = mvarArea + CalculaArea(part)
                Next
                Return mvarArea
            Catch ex As Exception
                ShowError("Area", ex, True)
            End Try

        End Get
    End Property

    Public ReadOnly Property Centroid As Point
        Get
            Try
                ' Exceptions from GetCentroide are turned into Nothing.
                Return GetCentroide(Me, 0)
            Catch ex As Exception
                Return Nothing

            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Extent As Rectangle


        Get
            Return (mvarParts.Extent)
        End Get
    End Property

    Public ReadOnly Property Parts As Parts
        Get
            Return mvarParts
        End Get
    End Property
    Public ReadOnly Property Perimeter() As Double
        Get
            Dim p As Integer
            Dim a, b As Point
            Try
                mvarPerimeter = 0
                For Each part As Points In mvarParts
                    ' Adds the lengths of consecutive vertex pairs. A ring with n vertices gives n
                    ' - 1 segments.
                    For p = 0 To part.Count - 2
                        a = part.Item(p)
                        b = part.Item(p + 1)
                        mvarPerimeter = mvarPerimeter + a.DistanceTo(b)
                    Next

                    ' Adds the closing segment from the first to the last vertex. For the square
                    ' (0,0),(1,0),(1,1),(0,1) the sum is 3 + 1 = 4. If the ring repeats its first
                    ' vertex at the end, this segment adds 0.
                    a = part.Item(0)
                    b = part.Item(part.Count - 1)
                    mvarPerimeter = mvarPerimeter + a.DistanceTo(b)
                Next part

                Return (mvarPerimeter)
            Catch ex As Exception
                ShowError("Perimeter", ex, True)
            End Try
        End Get

    End Property

    Public Overrides ReadOnly Property ShapeType As ShapeTypeConstants
        Get
            ShapeType = ShapeTypeConstants.moShapeTypePolygon
        End Get
    End Property

    ''' <summary>
    ''' Wraps anotherShape in a one-item Collection for DiferenciaMultiple. The resulting pieces are
    ''' merged into a single new Polygon by UnePartesPoligonos, and this polygon is left unchanged.
    ''' </summary>
    Public Function Difference(anotherShape As Shape, Optional Extent As Rectangle = Nothing) As Polygon
        Try
            Dim ColPol As Collection
            ColPol = New Collection
            ColPol.Add(anotherShape, "", "")
            Dim ColResultado As Collection
            ColResultado = GeomShapeLib.DiferenciaMultiple(Me, ColPol, 0, 0.00005)
            ' A Nothing result is turned into an exception so that it reaches ShowError. The
            ' function then returns Nothing.
            If ColResultado Is Nothing Then
                Throw New Exception("ERROR: ColPol es Nothing")
            End If
            Dim nuevoPoligono As Polygon
            nuevoPoligono = GeomShapeLib.UnePartesPoligonos(ColResultado)
            Return (nuevoPoligono)
        Catch ex As Exception
            ShowError("Difference", ex, False)
        End Try
    End Function


    ''' <summary>
    ''' Distance routes by the other shape's type. Point, line and polygon cases return 0 when they
    ''' fall inside this polygon, and the multi-shape cases recurse and keep the minimum. For any
    ''' other ShapeType no case matches and the result is 0.
    ''' </summary>
    Public Overrides Function DistanceTo(shape As Shape) As Double
        Try
            Select Case shape.ShapeType
                Case ShapeTypeConstants.moShapeTypeMultipoint
                    Dim multiPoint As Points
                    ' A multipoint is cast straight to Points, and each of its points is measured
                    ' through the Point case below.
                    multiPoint = CType(shape, Points)
                    Dim Menor As Double
                    Dim Calculo As Double
                    Menor = Double.MaxValue
                    Dim punto As Point
                    For Each punto In multiPoint
                        Calculo = Me.DistanceTo(punto)
                        If Calculo < Menor Then
                            Menor = Calculo
                            ' Once a distance of 0 is found it cannot be beaten, so the loop stops
                            ' early.
                            If Menor = 0 Then
                                Exit For

                            End If

                        End If
                    Next
                    Return Menor
                Case ShapeTypeConstants.moShapeTypePoint
                    Dim pt As Point
                    pt = CType(shape, Point)
                    ' PuntoEnPoligono returning 1 is treated as outside, so any other result gives
                    ' distance 0. Only points treated as outside reach DistanceToPoint.
                    If GeomShapeLib.PuntoEnPoligono(mvarParts.NumPartes, mvarParts.NumPuntos, mvarParts.Partes, mvarParts.X, mvarParts.Y, pt.X, pt.Y, 0.00001) <> 1 Then
                        Return (0)
                    Else
                        Return (modCatObjects.DistanceToPoint(pt.X, pt.Y, 1.79769313486231E+308, False, mvarParts.NumPartes, mvarParts.NumPuntos, mvarParts.Partes, mvarParts.X, mvarParts.Y))
                    End If
                Case ShapeTypeConstants.moShapeTypePolygon
                    Dim otroPoligono As Polygon
                    otroPoligono = CType(shape, Polygon)
                    ' Only the other polygon's first vertex is tested. If that vertex is outside,
                    ' the distance is left to modCatObjects.DistanceTo over both sets of rings.
                    If GeomShapeLib.PuntoEnPoligono(mvarParts.NumPartes, mvarParts.NumPuntos, mvarParts.Partes, mvarParts.X, mvarParts.Y, otroPoligono.Parts.X(0), otroPoligono.Parts.Y(0), 0.00001) <> 1 Then
                        Return (0)
                    Else
                        Return modCatObjects.DistanceTo(1.79769313486231E+308, True, otroPoligono.Parts.NumPartes, otroPoligono.Parts.NumPuntos, otroPoligono.Parts.Partes, otroPoligono.Parts.X, otroPoligono.Parts.Y, True, mvarParts.NumPartes, mvarParts.NumPuntos, mvarParts.Partes, mvarParts.X, mvarParts.Y)
                    End If
                Case ShapeTypeConstants.moShapeTypeLine
                    Dim myLine As Line
                    myLine = CType(shape, Line)
                    ' As with polygons, only the line's first vertex decides between 0 and the
                    ' full modCatObjects.DistanceTo calculation.
                    If GeomShapeLib.PuntoEnPoligono(mvarParts.NumPartes, mvarParts.NumPuntos, mvarParts.Partes, mvarParts.X, mvarParts.Y, myLine.Parts.X(0), myLine.Parts.Y(0), 0.00001) <> 1 Then
                        Return (0)
                    Else
                        Return (modCatObjects.DistanceTo(1.79769313486231E+308, False, myLine.Parts.NumPartes, myLine.Parts.NumPuntos, myLine.Parts.Partes, myLine.Parts.X, myLine.Parts.Y, True, mvarParts.NumPartes, mvarParts.NumPuntos, mvarParts.Partes, mvarParts.X, mvarParts.Y))
                    End If
                Case ShapeTypeConstants.moShapetypeMultiPolygon
                    Dim multi As Multipolygon
                    multi = CType(shape, Multipolygon)
                    Dim locMenor As Double
                    Dim locCalculo As Double
                    locMenor = Double.MaxValue
                    Dim poligono As Polygon
                    ' Each member polygon goes back through the Polygon case, and the smallest
                    ' result is kept, stopping at 0.
                    For Each poligono In multi.Polygons
                        locCalculo = Me.DistanceTo(poligono)
                        If locCalculo < locMenor Then
                            locMenor = locCalculo
                            If locMenor = 0 Then
                                Exit For

                            End If

                        End If
                    Next
                    Return locMenor
            End Select

        Catch ex As Exception
            ShowError("DistanceTo", ex, True)
        End Try
    End Function


    ''' <summary>
    ''' Delegates to modCatObjects.GetCrossings and maps any exception to Nothing.
    ''' </summary>
    Public Function GetCrossings(shape As Shape) As Points
        Try
            Return modCatObjects.GetCrossings(Me, shape)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses a fixed tolerance of 0.00001. The overload below takes the tolerance from the caller
    ''' and is otherwise the same.
    ''' </summary>
    Public Function IsPointIn(Punto As Point) As Boolean
        Dim limites As Rectangle
        Dim result As Boolean
        limites = mvarParts.Extent
        ' Bounding-box rejection first. Bottom and Top act as the minimum and maximum Y. A point
        ' exactly on an edge of the box goes on to the full test.
        If limites.Left > Punto.X Then
            Return False

        ElseIf limites.Right < Punto.X Then
            Return False

        ElseIf limites.Bottom > Punto.Y Then
            Return False

        ElseIf limites.Top < Punto.Y Then
            Return False

        Else
            ' A result of 1 from PuntoEnPoligono means outside, as in DistanceTo, so result is
            ' True for any other value.
            result = Not (GeomShapeLib.PuntoEnPoligono(mvarParts.NumPartes, mvarParts.NumPuntos, mvarParts.Partes, mvarParts.X, mvarParts.Y, Punto.X, Punto.Y, 0.00001) = 1)
            If result = False Then
                Return False
            Else
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' Devuelve True o False dependiendo de si el punto dado está o no dentro del polígono
    ''' </summary>
    ''' <param name="Punto"> Un punto</param>
    ''' <param name="Tolerancia">la tolerancia con la que se calcula</param>
    Public Function IsPointIn(Punto As Point, Tolerancia As Double) As Boolean
        Dim limites As Rectangle
        Dim result As Boolean
        limites = mvarParts.Extent
        If limites.Left > Punto.X Then
            Return False

        ElseIf limites.Right < Punto.X Then
            Return False

        ElseIf limites.Bottom > Punto.Y Then
            Return False

        ElseIf limites.Top < Punto.Y Then
            Return False

        Else
            result = Not (GeomShapeLib.PuntoEnPoligono(mvarParts.NumPartes, mvarParts.NumPuntos, mvarParts.Partes, mvarParts.X, mvarParts.Y, Punto.X, Punto.Y, Tolerancia) = 1)
            If result = False Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Only polygons and rectangles are handled, and a rectangle is first converted to its
    ''' four-corner polygon. Any exception gives Nothing.
    ''' </summary>
    Public Function Intersect(anotherShape As Shape, Optional Extent As Rectangle = Nothing) As Shape
        Try
            Dim ColPoligonos As Collection
            Dim poly As Polygon

            If anotherShape.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                ColPoligonos = GeomShapeLib.InterseccionPoligonos(Me, CType(anotherShape, Polygon), 0.001, 0.001)
            ElseIf anotherShape.ShapeType = ShapeTypeConstants.moShapeTypeRectangle Then
                poly = GeomShapeLib.ExtentAsPolygon(CType(anotherShape, Rectangle))
                ColPoligonos = GeomShapeLib.InterseccionPoligonos(Me, poly, 0.001, 0.001)
            Else
                ' Other shape types show a message box and return Nothing.
                MessageBox.Show("No programado " & anotherShape.ShapeType)
                Return Nothing
            End If
            ' An empty intersection returns Nothing rather than an empty Polygon.
            If ColPoligonos.Count = 0 Then
                Return Nothing
            End If
            Dim nuevoPoligono As Polygon
            ' The intersection pieces are merged into one new Polygon, as in Difference.
            nuevoPoligono = GeomShapeLib.UnePartesPoligonos(ColPoligonos)


            Return nuevoPoligono

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Only the cached area is cleared. Area recomputes it on every read anyway, and the Boolean
    ''' result is always False.
    ''' </summary>
    Friend Function Reset() As Boolean
        mvarArea = 0
    End Function
    ''' <summary>
    ''' Any exception from ShapeToText yields an empty string.
    ''' </summary>
    Public Overrides Function ToText() As String
        Try
            Return (ShapeToText(Me))
        Catch ex As Exception
            Return ""
        End Try
    End Function


End Class
