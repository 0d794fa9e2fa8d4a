' Tests whether two shapes touch or overlap, either from raw part and vertex arrays or from
' CatObjects shape objects, and builds polygon or line objects from such arrays. The object
' overload of ShapeOverlap first rejects pairs whose extents are apart using ShapeBoxOverlap, then
' tests point containment, and finally falls back to crossings (zero tolerance) or outline
' distance. Every overlap routine answers True when it hits an error, so a failure counts as a hit
' rather than a miss.
Imports ClsMGeoDatabase.clsGeoDataBase
Imports CatObjects
Imports CatObjects.CObjectGeometry
Imports System.Drawing
Imports ValidaCU1.declaresSDE
Partial Public Module GeomShapeLib

#Region " Shape Create"

    Public Function ShapeCreate2(ByVal TipoShape As Integer, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes() As Integer, ByVal X() As Double, ByVal Y() As Double) As Object
        Dim Shape As Object
        Try
            ' Only types 22 and 23 are built: 23 gives a Polygon and 22 a Line; any other code
            ' returns Nothing.
            If Not TipoShape = 22 And Not TipoShape = 23 Then Return Nothing
            If TipoShape = 23 Then Shape = New CatObjects.Polygon(NumPartes, NumPuntos, Partes, X, Y) Else Shape = New CatObjects.Line(NumPartes, NumPuntos, Partes, X, Y)
            ' A shape whose constructor produced no parts is turned into Nothing, so callers get
            ' the same result as for a bad type or an exception.
            If Shape.Parts.Count = 0 Then Shape = Nothing
        Catch ex As Exception
            ShowInfo("Error en ShapeCreate2 " & ex.Message)
            Shape = Nothing
        End Try
        Return Shape
    End Function

#End Region

    Public Function ShapeOverlap(ByVal ShapeType1 As declaresSDE.TiposObjetos, ByVal NumPartes1 As Integer, ByVal NumPuntos1 As Integer, ByVal Partes1() As Integer, ByVal X1() As Double, ByVal Y1() As Double, _
                                 ByVal ShapeType2 As declaresSDE.TiposObjetos, ByVal NumPartes2 As Integer, ByVal NumPuntos2 As Integer, ByVal Partes2() As Integer, ByVal X2() As Double, ByVal Y2() As Double, ByVal Tolerancia As Double, ByVal Precision As Double) As Boolean
        Try
            ' If ShapeHayCorte reports True for the two shapes, the containment checks below are
            ' skipped.
            If ShapeHayCorte(NumPartes1, NumPuntos1, Partes1, X1, Y1, NumPartes2, NumPuntos2, Partes2, X2, Y2, Tolerancia, Precision) Then Return True
            If ShapeType1 = TiposObjetos.miPoligono Then
                ' Only the first vertex of the other shape is tested, with a fixed tolerance of
                ' 0.00001; any PuntoEnPoligono result other than 1 counts as overlap.
                If PuntoEnPoligono(NumPartes1, NumPuntos1, Partes1, X1, Y1, X2(0), Y2(0), 0.00001) <> 1 Then Return True
            End If
            If ShapeType2 = TiposObjetos.miPoligono Then
                If PuntoEnPoligono(NumPartes2, NumPuntos2, Partes2, X2, Y2, X1(0), Y1(0), 0.00001) <> 1 Then Return True
            End If
            Return False
        Catch ex As Exception
            ShowInfo("geomShapeLib.ShapeOverlap " & ex.Message)
            ' An exception is reported and treated as overlap.
            Return True
        End Try
    End Function

    Public Function ShapeOverlap(ByVal Shape1 As Object, ByVal Shape2 As Object, Optional ByVal Tolerancia As Double = 0, Optional ByVal Shape2ContieneTotalmenteShape1 As Boolean = False) As Object
        ' Any runtime error in the late-bound calls below jumps to L0, which returns True.
        On Error GoTo L0
        ShapeOverlap = False
        ' The late-bound call picks the Polygon or Point overload from the runtime types; disjoint
        ' extents end the test with False.
        If Not ShapeBoxOverlap(Shape1, Shape2, Tolerancia) Then Exit Function
        '1 punto, 2 punto
        If Shape1.ShapeType = ShapeTypeConstants.ShapePoint Then
            If Shape2.ShapeType = ShapeTypeConstants.ShapePolygon Then Return Shape2.IsPointIn(Shape1)
            ' With zero tolerance a point that is not tested against a polygon falls through to
            ' the exact distance test further down.
            If Tolerancia <> 0 Then Return (Shape1.DistanceTo(Shape2) < Tolerancia)

        ElseIf Shape1.ShapeType = ShapeTypeConstants.ShapeMultiPoint Then
            ' Any point of the multipoint inside the polygon counts as overlap.
            If Shape2.ShapeType = ShapeTypeConstants.ShapePolygon Then
                For Each _Pto As CatObjects.Point In Shape1
                    If Shape2.IsPointIn(_Pto) Then Return True
                Next
                Return False
            End If
            ' Only the first point of the multipoint is measured against a shape that is not a
            ' polygon.
            If Tolerancia = 0 Then Return (Shape1.Item(0).DistanceTo(Shape2) = 0)
            Return (Shape1.Item(0).DistanceTo(Shape2) < Tolerancia)

        ElseIf Shape2.ShapeType = ShapeTypeConstants.ShapePoint And (Shape1.ShapeType = ShapeTypeConstants.ShapePolygon Or Shape1.shapetype = ShapeTypeConstants.ShapeExtent) Then
            Return Shape1.IsPointIn(Shape2)

        ElseIf Shape2.ShapeType = ShapeTypeConstants.ShapeMultiPoint And Shape1.ShapeType = ShapeTypeConstants.ShapePolygon Then
            ' Swaps the arguments so the multipoint branch above handles it; the containment flag
            ' is not passed on and takes its default of False.
            Return ShapeOverlap(Shape2, Shape1, Tolerancia)

        ElseIf Shape2ContieneTotalmenteShape1 Then
            Dim R1 As CatObjects.Rectangle, R2 As CatObjects.Rectangle
            If Shape1.ShapeType = ShapeTypeConstants.ShapeExtent Then R1 = Shape1 Else R1 = Shape1.Extent
            If Shape2.ShapeType = ShapeTypeConstants.ShapeExtent Then R2 = Shape2 Else R2 = Shape2.Extent
            ' Comparisons are strict, so equal edges with zero tolerance fail: Left 5 against Left
            ' 5 is not contained, but with Tolerancia 0.1 the test 5 > 4.9 passes.
            Return (R1.Left > R2.Left - Tolerancia And R1.Right < R2.Right + Tolerancia And R1.Bottom > R2.Bottom - Tolerancia And R1.Top < R2.Top + Tolerancia)

        ElseIf Shape1.ShapeType = ShapeTypeConstants.ShapePolygon Or Shape1.ShapeType = ShapeTypeConstants.ShapeExtent Then
            If Shape2.ShapeType = ShapeTypeConstants.ShapePolygon Or Shape2.ShapeType = ShapeTypeConstants.ShapePolyline Then
                ' Checks whether the other shape's first vertex, or an extent's centre, lies
                ' inside Shape1.
                If Shape1.IsPointIn(Shape2.Parts(0).Item(0)) Then Return True
            Else
                If Shape2.ShapeType = ShapeTypeConstants.ShapeExtent Then If Shape1.IsPointIn(Shape2.center) Then Return True
            End If
            ' The reverse test is skipped for polylines, since a line cannot contain Shape1.
            If Shape2.ShapeType <> ShapeTypeConstants.ShapePolyline Then
                If Shape1.shapetype = ShapeTypeConstants.ShapePolygon Then
                    If Shape2.IsPointIn(Shape1.Parts(0).Item(0)) Then Return True
                Else
                    If Shape2.IsPointIn(Shape1.center) Then Return True
                End If
            End If

        ElseIf Shape2.ShapeType = ShapeTypeConstants.ShapePolygon Or Shape2.ShapeType = ShapeTypeConstants.ShapeExtent Then
            If Shape1.ShapeType = ShapeTypeConstants.ShapePolyline Then
                If Shape2.IsPointIn(Shape1.Parts(0).Item(0)) Then Return True
            End If
        End If
        ' With zero tolerance a point pair must be at distance 0; other pairs overlap only if
        ' GetCrossings returns at least one crossing.
        If Tolerancia = 0 Then
            Dim NumPuntosint As Integer
            If TypeOf Shape1 Is CatObjects.Point Or TypeOf Shape2 Is CatObjects.Point Then
                If Shape1.distanceto(Shape2) = 0 Then
                    NumPuntosint = 1
                End If
            Else
                NumPuntosint = Shape1.GetCrossings(Shape2).Count
            End If
            Return (NumPuntosint > 0)
        End If

        ' Polygons and extents are reduced to their outlines with PoliAsLine, so the distance
        ' below is measured between boundaries; containment was already handled above.
        Dim _shape1, _shape2 As Object
        If Shape1.ShapeType = ShapeTypeConstants.ShapePolyline Then
            _shape1 = Shape1
        Else
            If Shape1.ShapeType = ShapeTypeConstants.ShapePolygon Then
                _shape1 = PoliAsLine(Shape1)
            Else
                If Shape1.ShapeType = ShapeTypeConstants.ShapeExtent Then
                    _shape1 = PoliAsLine(ExtentAsPolygon(Shape1))
                Else
                    _shape1 = Shape1
                End If
            End If
        End If
        If Shape2.ShapeType = ShapeTypeConstants.ShapePolyline Then
            _shape2 = Shape2
        Else
            If Shape2.ShapeType = ShapeTypeConstants.ShapePolygon Then
                _shape2 = PoliAsLine(Shape2)
            Else
                If Shape2.ShapeType = ShapeTypeConstants.ShapeExtent Then
                    _shape2 = PoliAsLine(ExtentAsPolygon(Shape2))
                Else
                    _shape2 = Shape2
                End If
            End If
        End If
        ' Strict comparison: shapes exactly Tolerancia apart do not overlap.
        Return (_shape1.DistanceTo(_shape2) < Tolerancia)
L0:
        Return True
    End Function

    Public Function ShapeBoxOverlap(ByVal Shape1 As CatObjects.Polygon, ByVal Shape2 As CatObjects.Polygon, Optional ByVal Tolerancia As Double = 0) As Object
        Try
            ShapeBoxOverlap = True
            ' A missing shape never overlaps.
            If Shape1 Is Nothing Or Shape2 Is Nothing Then ShapeBoxOverlap = False : Exit Function
            Dim R1 As CatObjects.Rectangle, R2 As CatObjects.Rectangle
            R1 = Shape1.Extent
            R2 = Shape2.Extent
            ' Each line rejects one direction where the boxes are separated by more than
            ' Tolerancia; touching edges still count, for example Bottom 10 against Top 9.5 with
            ' Tolerancia 0.5 gives 10 > 10, which is False, so the test continues.
            If R1.Bottom > R2.Top + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            If R2.Bottom > R1.Top + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            If R1.Left > R2.Right + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            If R2.Left > R1.Right + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            ShapeBoxOverlap = True
        Catch ex As Exception
            ' Errors are treated as overlap so that the caller goes on to the detailed tests.
            ShapeBoxOverlap = True
        End Try
    End Function

    Public Function ShapeBoxOverlap(ByVal Shape1 As CatObjects.Point, ByVal Shape2 As CatObjects.Point, Optional ByVal Tolerancia As Double = 0) As Object
        Try
            ShapeBoxOverlap = True
            If Shape1 Is Nothing Or Shape2 Is Nothing Then ShapeBoxOverlap = False : Exit Function
            ' Each point becomes a zero-size rectangle, so the test reduces to both the X gap and
            ' the Y gap being at most Tolerancia: (0,0) and (1,0.5) with Tolerancia 1 overlap.
            Dim R1 As New CatObjects.Rectangle : R1.Right = Shape1.X : R1.Left = Shape1.X : R1.Top = Shape1.Y : R1.Bottom = Shape1.Y
            Dim R2 As New CatObjects.Rectangle : R2.Right = Shape2.X : R2.Left = Shape2.X : R2.Top = Shape2.Y : R2.Bottom = Shape2.Y
            If R1.Bottom > R2.Top + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            If R2.Bottom > R1.Top + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            If R1.Left > R2.Right + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            If R2.Left > R1.Right + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            ShapeBoxOverlap = True
        Catch ex As Exception
            ShapeBoxOverlap = True
        End Try
    End Function

End Module
