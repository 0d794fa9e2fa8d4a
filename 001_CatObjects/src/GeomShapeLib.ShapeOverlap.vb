' Decides whether two shapes overlap, erring towards "overlap" because every error path returns
' True. The array-based ShapeOverlap asks ShapeHayCorte first and then tests one vertex against
' the other shape's polygon. The object-based ShapeOverlap first rejects shapes whose extents are
' apart, using the ShapeBoxOverlap overloads. It then runs point-in-shape tests chosen by shape
' type. Finally it counts crossings, or, when Tolerancia is non-zero, measures the distance
' between boundaries. The ShapeBoxOverlap overloads compare bounding boxes widened by Tolerancia,
' and the Polygon, Point and Rectangle overloads differ only in how they obtain those boxes.
Imports System.math
Imports gView.CatastroMath.geometry

Partial Public Module GeomShapeLib

    ''' <summary>
    ''' Works on raw vertex arrays, where Partes holds the part start indices and X/Y hold the
    ''' coordinates. It returns True when ShapeHayCorte does. Otherwise it returns True when either
    ''' shape is a polygon and the first vertex of the other shape gives a PuntoEnPoligono result
    ''' other than 1. Only those two vertices are probed, so overlaps that the probes miss return
    ''' False.
    ''' </summary>
    Public Function ShapeOverlap( _
                                 ByVal ShapeType1 As declaresSDE.TiposObjetos, _
                                        ByVal NumPartes1 As Integer, _
                                        ByVal NumPuntos1 As Integer, _
                                        ByVal Partes1() As Integer, _
                                        ByVal X1() As Double, _
                                        ByVal Y1() As Double, _
                                 ByVal ShapeType2 As declaresSDE.TiposObjetos, _
                                        ByVal NumPartes2 As Integer, _
                                        ByVal NumPuntos2 As Integer, _
                                        ByVal Partes2() As Integer, _
                                        ByVal X2() As Double, _
                                        ByVal Y2() As Double, _
                                  ByVal Tolerancia As Double, _
                                  ByVal Precision As Double) As Boolean
        Try
            If ShapeHayCorte(NumPartes1, NumPuntos1, Partes1, X1, Y1, NumPartes2, NumPuntos2, Partes2, X2, Y2, Tolerancia, Precision) Then
                Return True
            Else
                If ShapeType1 = declaresSDE.TiposObjetos.miPoligono Then
                    ' Uses a fixed tolerance of 0.00001 rather than Tolerancia, and probes only
                    ' vertex 0 of shape 2.
                    If PuntoEnPoligono(NumPartes1, NumPuntos1, Partes1, X1, Y1, X2(0), Y2(0), 0.00001) <> 1 Then Return True
                End If
                If ShapeType2 = declaresSDE.TiposObjetos.miPoligono Then
                    If PuntoEnPoligono(NumPartes2, NumPuntos2, Partes2, X2, Y2, X1(0), Y1(0), 0.00001) <> 1 Then Return True
                End If

                Return False
            End If
        Catch ex As Exception
            ' Any exception is logged and then reported as overlap, so callers treat a failed test
            ' as a possible conflict.
            Call modTrazas.ShowInfo("geomShapeLib.ShapeOverlap " & ex.Message)
            Return True
        End Try
    End Function
    '
    'SE UTILIZA PARA RESOLVER CASOS DUDOSOS
    '
    Public Function ShapeOverlap(ByVal Shape1 As Object, _
                                 ByVal Shape2 As Object, _
                                  Optional ByVal Tolerancia As Double = 0, _
                                  Optional ByVal Shape2ContieneTotalmenteShape1 As Boolean = False)
        ' Late-bound version for shape objects. The result is an Object holding a Boolean, and any
        ' runtime error, including a missing member on an unexpected shape type, jumps to
        ' LOCAL_ERROR and yields True.
        On Error GoTo LOCAL_ERROR
        Dim bRet As Object = False
        ' Cheap rejection: if the extents stay apart even after widening by Tolerancia, no further
        ' test runs and False is returned.
        If Not ShapeBoxOverlap(Shape1, Shape2, Tolerancia) Then Return bRet

        Select Case Shape1.ShapeType
            Case ShapeTypeConstants.moShapeTypePoint
                Select Case Shape2.ShapeType
                    Case ShapeTypeConstants.moShapeTypePolygon
                        ' A point against a polygon is pure containment, so Tolerancia plays no
                        ' part beyond the box test above.
                        Return Shape2.IsPointIn(Shape1)
                    Case Else
                        ' The comparison is strict, so with Tolerancia 0 only a zero distance
                        ' counts as touching.
                        If Tolerancia = 0 Then Return Shape1.DistanceTo(Shape2) = 0
                        Return Shape1.DistanceTo(Shape2) < Tolerancia
                End Select
            Case ShapeTypeConstants.moShapeTypeMultipoint
                Select Case Shape2.ShapeType
                    Case ShapeTypeConstants.moShapeTypePolygon
                        ' Any point of the multipoint inside the polygon counts as overlap.
                        Dim i As Integer
                        For i = 0 To Shape1.Count - 1
                            If Shape2.IsPointIn(Shape1.Item(i)) Then Return True
                        Next
                        Return False
                    Case Else
                        ' Against non-polygons, only the first point of the multipoint is
                        ' measured, so the other points can touch Shape2 without being noticed.
                        If Tolerancia = 0 Then Return Shape1.Item(0).DistanceTo(Shape2) = 0
                        Return Shape1.Item(0).DistanceTo(Shape2) < Tolerancia
                End Select
            Case Else
                ' And/Or do not short-circuit here, so every ShapeType read is evaluated. A
                ' polygon or rectangle paired with a point becomes a containment test, and all
                ' other pairs fall through.
                If Shape2.ShapeType = ShapeTypeConstants.moShapeTypePoint And _
                   (Shape1.ShapeType = ShapeTypeConstants.moShapeTypePolygon Or _
                    Shape1.shapetype = ShapeTypeConstants.moShapeTypeRectangle) Then
                    Return Shape1.IsPointIn(Shape2)
                End If
        End Select
        If Shape2.ShapeType = ShapeTypeConstants.moShapeTypeMultipoint And _
           Shape1.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
            ' Swaps the arguments so the multipoint-against-polygon loop above handles this case.
            ' Shape2ContieneTotalmenteShape1 is not passed on, so it takes its default of False.
            Return ShapeOverlap(Shape2, Shape1, Tolerancia)
        End If
        '
        If Shape2ContieneTotalmenteShape1 Then
            'Por razones de rendimiento
            Dim EX1 As Rectangle
            Dim EX2 As Rectangle
            If Shape1.ShapeType = ShapeTypeConstants.moShapeTypeRectangle Then
                EX1 = Shape1
            Else
                EX1 = Shape1.Extent
            End If
            If Shape2.ShapeType = ShapeTypeConstants.moShapeTypeRectangle Then
                EX2 = Shape2
            Else
                EX2 = Shape2.Extent
            End If
            ' Tests containment of extents only, not of the real geometry. The comparisons are
            ' strict and are loosened by Tolerancia. For example, with EX1.Left = EX2.Left = 10,
            ' Tolerancia 0 gives 10 > 10, which is False. Tolerancia 0.5 gives 10 > 9.5, which is
            ' True.
            Return (EX1.Left > EX2.Left - Tolerancia) And _
                   (EX1.Right < EX2.Right + Tolerancia) And _
                   (EX1.Bottom > EX2.Bottom - Tolerancia) And _
                   (EX1.Top < EX2.Top + Tolerancia)
        Else
            If (Shape1.ShapeType = ShapeTypeConstants.moShapeTypePolygon) Or _
               (Shape1.ShapeType = ShapeTypeConstants.moShapeTypeRectangle) Then
                '
                If (Shape2.ShapeType = ShapeTypeConstants.moShapeTypePolygon) Or _
                   (Shape2.ShapeType = ShapeTypeConstants.moShapeTypeLine) Then
                    ' Vertex 0 of part 0 of Shape2, or a rectangle's center, lying inside Shape1
                    ' proves overlap. This catches Shape2 nested inside Shape1, where no
                    ' boundaries cross.
                    If Shape1.IsPointIn(Shape2.Parts(0).Item(0)) Then
                        Return True
                    End If
                Else
                    If Shape2.ShapeType = ShapeTypeConstants.moShapeTypeRectangle Then
                        If Shape1.IsPointIn(Shape2.center) Then
                            Return True
                        End If
                    End If
                End If
                '
                If Shape2.ShapeType <> ShapeTypeConstants.moShapeTypeLine Then
                    If Shape1.shapetype = ShapeTypeConstants.moShapeTypePolygon Then
                        If Shape2.IsPointIn(Shape1.Parts(0).Item(0)) Then
                            Return True
                        End If
                    Else
                        If Shape2.IsPointIn(Shape1.center) Then
                            Return True
                        End If
                    End If
                End If
            Else
                '
                If (Shape2.ShapeType = ShapeTypeConstants.moShapeTypePolygon) Or _
                   (Shape2.ShapeType = ShapeTypeConstants.moShapeTypeRectangle) Then
                    ' For a line inside a polygon or rectangle, the line's first vertex decides.
                    ' Other line cases go on to the crossing or distance test.
                    If Shape1.ShapeType = ShapeTypeConstants.moShapeTypeLine Then
                        If Shape2.IsPointIn(Shape1.Parts(0).Item(0)) Then
                            Return True
                        End If
                    End If
                End If
            End If
        End If

        ' With zero tolerance, overlap means a zero point distance or at least one boundary
        ' crossing. Nesting has already been handled by the vertex probes above.
        If Tolerancia = 0 Then
            Dim Inters As Integer
            If (TypeOf (Shape1) Is Point) Or (TypeOf (Shape2) Is Point) Then
                If Shape1.distanceto(Shape2) = 0 Then
                    Inters = 1
                End If
            Else
                Inters = Shape1.GetCrossings(Shape2).Count
            End If
            Return Inters > 0
        End If

        ' For a positive tolerance, polygons and rectangles are turned into their outlines with
        ' PoliAsLine, so the distance is measured boundary to boundary. A shape inside another
        ' would otherwise measure 0 regardless of Tolerancia. Any other shape type is used
        ' unchanged.
        Dim L1, L2

        If Shape1.ShapeType = ShapeTypeConstants.moShapeTypeLine Then
            L1 = Shape1
        ElseIf Shape1.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
            L1 = PoliAsLine(Shape1)
        ElseIf Shape1.ShapeType = ShapeTypeConstants.moShapeTypeRectangle Then
            L1 = PoliAsLine(ExtentAsPolygon(Shape1))
        Else
            L1 = Shape1
        End If

        If Shape2.ShapeType = ShapeTypeConstants.moShapeTypeLine Then
            L2 = Shape2
        ElseIf Shape2.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
            L2 = PoliAsLine(Shape2)
        ElseIf Shape2.ShapeType = ShapeTypeConstants.moShapeTypeRectangle Then
            L2 = PoliAsLine(ExtentAsPolygon(Shape2))
        Else
            L2 = Shape2
        End If

        ' The comparison is strict: outlines exactly Tolerancia apart do not overlap.
        Return L1.DistanceTo(L2) < Tolerancia

' Reached only through On Error. The normal paths all return before this label.
LOCAL_ERROR:
        Return True
    End Function

    '
    ' BOX Overlapps
    '
    Public Function ShapeBoxOverlap(ByVal Shape1 As Polygon, ByVal Shape2 As Polygon, Optional ByVal Tolerancia As Double = 0)
        ' Separating-box test on the two extents. A Nothing argument is the only early answer that
        ' returns False without comparing boxes, and exceptions count as overlap.
        Try
            ShapeBoxOverlap = True
            If (Shape1 Is Nothing) Or (Shape2 Is Nothing) Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            Dim Ex1 As Rectangle = Shape1.Extent
            Dim Ex2 As Rectangle = Shape2.Extent

            ' Each check finds a gap along one axis that is larger than Tolerancia. For example,
            ' with Ex1.Bottom 5 and Ex2.Top 4, Tolerancia 0.5 gives 5 > 4.5, so the boxes are
            ' apart. Tolerancia 1 gives 5 > 5, which is False, so the test continues. Boxes that
            ' exactly touch count as overlapping.
            If Ex1.Bottom > Ex2.Top + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            If Ex2.Bottom > Ex1.Top + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If

            If Ex1.Left > Ex2.Right + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            If Ex2.Left > Ex1.Right + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            ShapeBoxOverlap = True
        Catch other As Exception
            ShapeBoxOverlap = True
        End Try
    End Function

    ''' <summary>
    ''' Builds zero-size boxes at each point, so the four checks reduce to |dx| &lt;= Tolerancia and
    ''' |dy| &lt;= Tolerancia. That is a square window, not a circular distance. Points (0,0) and
    ''' (3,0) overlap with Tolerancia 3, since 3 &gt; 3 is False, but not with Tolerancia 2.
    ''' </summary>
    Public Function ShapeBoxOverlap(ByVal Shape1 As Point, ByVal Shape2 As Point, Optional ByVal Tolerancia As Double = 0)
        Try
            ShapeBoxOverlap = True
            If (Shape1 Is Nothing) Or (Shape2 Is Nothing) Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            Dim Ex1 As New Rectangle
            Ex1.Right = Shape1.X
            Ex1.Left = Shape1.X
            Ex1.Top = Shape1.Y
            Ex1.Bottom = Shape1.Y
            Dim Ex2 As New Rectangle
            Ex2.Right = Shape2.X
            Ex2.Left = Shape2.X
            Ex2.Top = Shape2.Y
            Ex2.Bottom = Shape2.Y

            If Ex1.Bottom > Ex2.Top + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            If Ex2.Bottom > Ex1.Top + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If

            If Ex1.Left > Ex2.Right + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            If Ex2.Left > Ex1.Right + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            ShapeBoxOverlap = True
        Catch other As Exception
            ShapeBoxOverlap = True
        End Try
    End Function

    ''' <summary>
    ''' The rectangles are their own extents, so they are compared directly with the same four gap
    ''' checks.
    ''' </summary>
    Public Function ShapeBoxOverlap(ByVal Shape1 As Rectangle, ByVal Shape2 As Rectangle, Optional ByVal Tolerancia As Double = 0)
        Try
            ShapeBoxOverlap = True
            If (Shape1 Is Nothing) Or (Shape2 Is Nothing) Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            Dim Ex1 As Rectangle = Shape1
            Dim Ex2 As Rectangle = Shape2

            If Ex1.Bottom > Ex2.Top + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            If Ex2.Bottom > Ex1.Top + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If

            If Ex1.Left > Ex2.Right + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            If Ex2.Left > Ex1.Right + Tolerancia Then
                ShapeBoxOverlap = False
                Exit Function
            End If
            ShapeBoxOverlap = True
        Catch other As Exception
            ShapeBoxOverlap = True
        End Try
    End Function

End Module
