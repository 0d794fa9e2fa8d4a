' Geometry-editing helpers that offset polygons and lines by a distance, thin out nearly collinear
' vertices, and build buffer rings around a segment or a point. ShapeParalela first passes each
' part through the Points overload of FiltroRapido, then moves every remaining vertex along the
' bisector of its two neighbouring edges. FiltroRapido has three forms: one simplifies Polygon,
' Line or Points objects, one works the same way in place on flat coordinate arrays, and the
' Points branch holds the actual reduction. The two buffer builders each return a single closed
' ring inside a new Polygon. Errors are reported through ShowInfo.
Imports System.Math

Partial Public Module GeomShapeLib
#Region "geometry edition"
    ''' <summary>
    ''' Returns a new shape of the same kind whose parts run parallel to the input at distance
    ''' Distancia, one output part per input part; any runtime error, including a part reduced to
    ''' fewer than two points, is reported and yields Nothing.
    ''' </summary>
    Public Function ShapeParalela(ByVal nShape As Object, ByVal Distancia As Double)
        On Error GoTo errorHandler
        Dim nShapeO
        ' Only Polygon and Line are offset; any other object returns Nothing straight away.
        If TypeOf nShape Is Polygon Then
            nShapeO = New Polygon
        ElseIf TypeOf nShape Is Line Then
            nShapeO = New Line
        Else : Return Nothing
        End If
        Dim Puntos As Points
        Dim PtosO As Points, PtoO As Point
        Dim PtoA As Point, PtoB As Point, nVectAP As Point, nVectPB As Point
        Dim PtoR As Point, Dx As Double

        Dim parte As Points
        For Each parte In CType(nShape.Parts, Parts)
            ' Vertices lying within 0.0001 of a chord through their neighbours are dropped first,
            ' so near-collinear points do not produce spurious offset vertices.
            PtosO = FiltroRapido(parte, 0.0001)
            Dim iPt As Integer
            Dim PtoP As Point, PtoN As Point
            Puntos = New Points
            For iPt = 0 To PtosO.Count - 1
                PtoO = PtosO.Item(iPt)
                PtoR = New Point
                ' For the first vertex, the previous neighbour comes from the end of the part: the
                ' second-to-last point when the part is closed, the last point for an open polygon
                ' ring, or the vertex itself for a line start, which gives a zero vector below.
                If iPt = 0 Then
                    PtoA = PtosO.Item(PtosO.Count - 1)
                    If PtoA.DistanceTo(PtoO) < 0.0000001 Then
                        PtoA = PtosO.Item(PtosO.Count - 2)
                    Else
                        If TypeOf nShape Is Polygon Then
                            PtoA = PtosO.Item(PtosO.Count - 1)
                        Else : PtoA = PtoO
                        End If
                    End If
                Else : PtoA = PtosO.Item(iPt - 1)
                End If

                ' The next neighbour mirrors the previous-neighbour choice: the second point when
                ' the part is closed, the first point for an open polygon ring, or the vertex
                ' itself at a line end.
                If iPt = PtosO.Count - 1 Then
                    PtoB = PtosO.Item(0)
                    If PtoB.DistanceTo(PtoO) < 0.0000001 Then
                        PtoB = PtosO.Item(1)
                    Else
                        If TypeOf nShape Is Polygon Then
                            PtoB = PtosO.Item(0)
                        Else : PtoB = PtoO
                        End If
                    End If
                Else : PtoB = PtosO.Item(iPt + 1)
                End If
                'calculo de vectores unitarios de los dos segmentos
                '*****************************************************
                nVectAP = New Point : nVectPB = New Point
                ' vector unitario del punto hacia A
                nVectAP.X = PtoA.X - PtoO.X
                nVectAP.Y = PtoA.Y - PtoO.Y
                Dx = Sqrt(nVectAP.X * nVectAP.X + nVectAP.Y * nVectAP.Y)
                ' Coincident neighbours give a zero vector rather than a division by near zero;
                ' the following normal then vanishes and the other edge alone sets the direction.
                If Dx > 0.0000000001 Then
                    nVectAP.X = nVectAP.X / Dx
                    nVectAP.Y = nVectAP.Y / Dx
                Else : nVectAP.X = 0.0# : nVectAP.Y = 0.0#
                End If
                ' vector unitario del punto hacia B
                nVectPB.X = PtoB.X - PtoO.X
                nVectPB.Y = PtoB.Y - PtoO.Y
                Dx = Sqrt(nVectPB.X * nVectPB.X + nVectPB.Y * nVectPB.Y)
                If Dx > 0.0000000001 Then
                    nVectPB.X = nVectPB.X / Dx
                    nVectPB.Y = nVectPB.Y / Dx
                Else : nVectPB.X = 0.0# : nVectPB.Y = 0.0#
                End If

                'calculo del vector suma de los dos vectores normales unitarios
                '*****************************************************
                PtoP = New Point : PtoN = New Point
                ' Rotating the vector towards A by +90 degrees and the one towards B by -90
                ' degrees puts both normals on the same side; for A=(-1,0), O=(0,0), B=(1,0) each
                ' normal is (0,-1).
                PtoP.X = -nVectAP.Y
                PtoP.Y = nVectAP.X
                PtoN.X = nVectPB.Y
                PtoN.Y = -nVectPB.X
                Dim PtoV As New Point
                PtoV.X = PtoP.X + PtoN.X
                PtoV.Y = PtoP.Y + PtoN.Y
                Dx = Sqrt(PtoV.X * PtoV.X + PtoV.Y * PtoV.Y)
                ' When the normals cancel, as at a spike where A and B lie in the same direction
                ' from O, the vector stays zero and the vertex is copied unmoved.
                If Not (Dx < 0.0000000001) Then
                    PtoV.X = PtoV.X / Dx
                    PtoV.Y = PtoV.Y / Dx

                    'calculo de la longitud del vector paralelo al suma
                    'que satisface que su proyeccion en cada uno de los
                    'dos vectores normales sea igual a la distancia 
                    '*****************************************************
                    If Not (PtoP.X = 0 And PtoP.Y = 0) Then
                        Dx = PtoV.X * PtoP.X + PtoV.Y * PtoP.Y
                    Else
                        Dx = PtoV.X * PtoN.X + PtoV.Y * PtoN.Y
                    End If
                    If Dx < 0 Then
                        Console.WriteLine("pepe")
                    End If
                    ' The projection is the cosine of half the turn angle, and the floor of 0.1
                    ' caps the stretch at ten times Distancia on very sharp corners.
                    If Dx < 0.1 Then Dx = 0.1
                    PtoV.X = PtoV.X / Dx
                    PtoV.Y = PtoV.Y / Dx
                End If

                'calculo del punto situado a la distacncia indicada
                'en el paralelo al vector suma desde el punto del original
                '*****************************************************
                PtoR = New Point
                ' Subtracting moves the vertex to the left of the travel direction for a positive
                ' distance: in the straight example, V=(0,-1) gives (0, Distancia).
                PtoR.X = PtoO.X - Distancia * PtoV.X
                PtoR.Y = PtoO.Y - Distancia * PtoV.Y
                Puntos.Add(PtoR)
                PtoR = Nothing
            Next iPt

            ' Offsetting a closed ring can leave its ends apart by rounding, so a copy of the
            ' first offset point is appended when the gap exceeds 1e-6.
            If TypeOf nShape Is Polygon Then
                ' si esta cerrada, compruebo y completo 
                ' con los puntos iniciales y finales
                Dim pri As Point
                pri = Puntos.Item(0)
                If pri.DistanceTo(Puntos.Item(Puntos.Count - 1)) > 0.000001 Then
                    PtoR = New Point
                    PtoR.X = pri.X : PtoR.Y = pri.Y
                    Puntos.Add(PtoR)
                    PtoR = Nothing
                End If
            End If
            ' paso la parte a la salida generica
            nShapeO.Parts.Add(Puntos)
            Puntos = Nothing
        Next parte
        Return nShapeO

errorHandler:
        ' Reached through On Error; the partly built shape is discarded.
        ShowInfo("ShapeLib.ShapeParalela")
        Return Nothing
    End Function

    ''' <summary>
    ''' Array form of the same reduction: each part's vertices are compacted towards the front of X
    ''' and Y, the part start offsets in Partes are rewritten to match, and NumPuntos becomes the
    ''' new total, while NumPartes is left unchanged.
    ''' </summary>
    Public Sub FiltroRapido(ByRef NumPartes As Integer, ByRef NumPuntos As Integer,
            ByRef Partes() As Integer, ByRef X() As System.Double, ByRef Y() As System.Double,
            ByVal Tolerancia As Double)

        Try
            Dim ip As Integer, ia As Integer
            Dim ne As Integer = 0, ie As Integer, iu As Integer, fi As Integer, ff As Integer
            Dim Dx As Double, Dy As Double, Db2 As Double, Dp As Double
            Dim Mantener As Boolean
            For ip = 1 To NumPartes

                ' The old start and end of this part are read before its entry in Partes is
                ' overwritten with the compacted start; the next entry is still read unchanged as
                ' this part's end bound.
                iu = Partes(ip - 1)
                If ip = NumPartes Then
                    fi = NumPuntos - 1
                Else
                    fi = Partes(ip) - 1
                End If
                Partes(ip - 1) = ne
                ie = iu
                ' Writes at ne never overtake the read positions ie and ia, so compacting in place
                ' does not lose unread points; a part of a single point emits nothing, leaving its
                ' start equal to the next part's.
                While ie < fi
                    X(ne) = X(ie)
                    Y(ne) = Y(ie)
                    ne += 1
                    ia = ie + 1
                    Mantener = False
                    While ia < fi
                        ia += 1
                        Dx = X(ia) - X(ie)
                        Dy = Y(ia) - Y(ie)
                        ' The cross product equals the perpendicular distance times the chord
                        ' length, so comparing its square with Tolerancia squared times the
                        ' squared length tests an absolute distance of Tolerancia without taking
                        ' roots.
                        Db2 = Tolerancia * Tolerancia * (Dx * Dx + Dy * Dy)
                        ' busco los puntos comprendidos entre si 
                        ' que esten fuera de la tolerancia
                        For ff = ie + 1 To ia - 1
                            Dp = (X(ff) - X(ie)) * Dy - (Y(ff) - Y(ie)) * Dx
                            If Dp * Dp > Db2 Then
                                Mantener = True
                                Exit While
                            End If
                        Next
                    End While
                    ' elimino los puntos situados dentro de la "tolerancia"
                    ' de los direferentes segmentos que forman la linea
                    If ia = fi Then
                        ' si se ha llegado al final del intervalo y quedaron
                        ' puntos fuera, se introduce el ultimo punto dentro 
                        If Mantener Then
                            X(ne) = X(ia - 1)
                            Y(ne) = Y(ia - 1)
                            ne += 1
                        End If
                        ' en cualquier caso se añade el ultimo punto
                        X(ne) = X(ia)
                        Y(ne) = Y(ia)
                        ne += 1
                        ie = fi
                    Else ' si no llegó al final se añade el punto, menos el ultimo
                        ' The last chord that kept every intermediate point inside becomes the
                        ' next anchor, so its end point is emitted on the next pass.
                        ie = ia - 1
                    End If
                End While
            Next
            NumPuntos = ne
        Catch ex As Exception
            ShowInfo("geomShapelib.FiltroRapido " & ex.Message)
            ' The failure is shown, then raised again as a new Exception carrying the original
            ' message.
            Throw New Exception("geomShapelib.FiltroRapido " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Simplifies a Polygon, a Line or a single Points sequence by dropping vertices closer than
    ''' tolerance to the chord between the kept anchor and a later point; returns Nothing for other
    ''' types or on error.
    ''' </summary>
    Public Function FiltroRapido(ByVal parte As Object, ByVal tolerancia As Double)
        On Error GoTo errorHandler
        Dim nShape
        If TypeOf parte Is Polygon Then
            nShape = New Polygon
            Dim punts As Points
            Dim punt As Points
            For Each punts In parte.Parts
                ' Unclosed rings get their first point appended before filtering.
                If punts.Item(punts.Count - 1).DistanceTo(punts.Item(0)) > 0.000001 Then
                    punts.Add(punts.Item(0))
                End If
                punt = FiltroRapido(punts, tolerancia)
                If punt Is Nothing Then punt = punts
                ' Simplified rings with fewer than three points are dropped, while every line part
                ' is kept, falling back to the unfiltered points when filtering returns Nothing.
                If punt.Count >= 3 Then
                    nShape.Parts.Add(punt)
                End If
            Next
            Return nShape
        ElseIf TypeOf parte Is Line Then
            nShape = New Line
            Dim punts As Points
            Dim punto
            For Each punts In parte.Parts
                punto = FiltroRapido(punts, tolerancia)
                If punto Is Nothing Then punto = punts
                nShape.Parts.Add(punto)
            Next
            Return nShape
        ElseIf TypeOf parte Is Points Then
            nShape = New Points
            Dim VX1, VY1, DP, DB2 As Double
            Dim i1, i2, i3 As Integer
            Dim Mantener As Boolean
            i1 = 0
            ' With fewer than two points the loop never runs and execution falls through to the
            ' Nothing return.
            Dim nUltimo As Integer = parte.Count - 1
            Do While i1 < nUltimo
                nShape.Add(parte.Item(i1))
                i2 = i1 + 1
                Mantener = False
                Do While i2 < nUltimo
                    i2 = i2 + 1
                    VX1 = parte.Item(i2).X - parte.Item(i1).X
                    VY1 = parte.Item(i2).Y - parte.Item(i1).Y
                    ' Example with tolerance 0.0001: from (0,0),(1,0.00005),(2,0),(3,1) the chord
                    ' to (2,0) keeps (1,0.00005) within tolerance, but the chord to (3,1) does
                    ' not, so the result is (0,0),(2,0),(3,1).
                    DB2 = tolerancia * tolerancia * (VX1 * VX1 + VY1 * VY1)
                    ' busco los puntos comprendidos entre si 
                    ' que esten fuera de la tolerancia
                    For i3 = i1 + 1 To i2 - 1
                        DP = (parte.Item(i3).X - parte.Item(i1).X) * VY1 - (parte.Item(i3).Y - parte.Item(i1).Y) * VX1
                        If DP * DP > DB2 Then
                            Mantener = True
                            Exit Do
                        End If
                    Next
                Loop
                ' elimino los puntos situados dentro de la "tolerancia"
                ' de los direferentes segmentos que forman la linea
                If i2 = nUltimo Then
                    ' si se ha llegado al final del intervalo y quedaron
                    ' puntos fuera, se introduce el ultimo punto dentro 
                    If Mantener Then
                        ' The last point tested as within tolerance is kept before the end point
                        ' when the final chord failed.
                        nShape.Add(parte.Item(i2 - 1))
                    End If
                    ' en cualquier caso se añade el ultimo punto
                    nShape.Add(parte.Item(i2))
                    Return nShape
                Else ' si no llegó al final se añade el punto, menos el ultimo
                    ' Resumes from the end of the longest acceptable chord.
                    i1 = i2 - 1
                End If
            Loop
        End If
' Also reached by falling out of the If blocks, which is how too-short Points input and other
' types return Nothing.
errorHandler:
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds a six-sided closed ring around the segment: offset edges on both sides plus a pointed
    ''' cap Buffer beyond each end; for P1=(0,0), P2=(2,0), Buffer=1 it gives
    ''' (2,1),(0,1),(-1,0),(0,-1),(2,-1),(3,0),(2,1).
    ''' </summary>
    Private Function segment_buffer(ByVal Buffer As Double, ByVal P1 As Point, ByVal P2 As Point) As Polygon
        Dim Vector As New Point, UnitVect As New Point
        On Error GoTo err1
        Vector.X = P2.X - P1.X
        Vector.Y = P2.Y - P1.Y
        Dim divisor As Double = Sqrt(Vector.X * Vector.X + Vector.Y * Vector.Y)
        ' A zero-length segment takes (1,0) as its direction so the ring is still built around the
        ' single point.
        If divisor = 0 Then Vector.X = 1 : Vector.Y = 0 Else Vector.X = Vector.X / divisor : Vector.Y = Vector.Y / divisor
        UnitVect.X = -Vector.Y
        UnitVect.Y = Vector.X
        segment_buffer = New Polygon
        Dim nRing As New Points
        Dim nPoint As Point
        nPoint = New Point
        nPoint.X = P2.X + Buffer * UnitVect.X
        nPoint.Y = P2.Y + Buffer * UnitVect.Y
        nRing.Add(nPoint)
        nPoint = New Point
        nPoint.X = P1.X + Buffer * UnitVect.X
        nPoint.Y = P1.Y + Buffer * UnitVect.Y
        nRing.Add(nPoint)
        nPoint = New Point
        nPoint.X = P1.X - Buffer * Vector.X
        nPoint.Y = P1.Y - Buffer * Vector.Y
        nRing.Add(nPoint)
        nPoint = New Point
        nPoint.X = P1.X - Buffer * UnitVect.X
        nPoint.Y = P1.Y - Buffer * UnitVect.Y
        nRing.Add(nPoint)
        nPoint = New Point
        nPoint.X = P2.X - Buffer * UnitVect.X
        nPoint.Y = P2.Y - Buffer * UnitVect.Y
        nRing.Add(nPoint)
        nPoint = New Point
        nPoint.X = P2.X + Buffer * Vector.X
        nPoint.Y = P2.Y + Buffer * Vector.Y
        nRing.Add(nPoint)
        nPoint = New Point
        nPoint.X = P2.X + Buffer * UnitVect.X
        nPoint.Y = P2.Y + Buffer * UnitVect.Y
        nRing.Add(nPoint)
        ' Reversing whenever the signed area is negative gives every result the same winding under
        ' CalculaArea.
        If CalculaArea(nRing) < 0 Then nRing.Reverse()
        segment_buffer.Parts.Add(nRing)
        Exit Function
err1:
        segment_buffer = Nothing
        ShowInfo("SegmentBuffer")
    End Function
    Private Function point_buffer(ByVal Buffer As Double, ByVal P1 As Point) As Polygon
        On Error GoTo err1
        Dim nPoly As New Polygon
        Dim nRing As New Points
        Dim nPoint As Point, angle As Double
        Dim i As Integer = 0
        Do
            ' Twenty-five points at 15-degree steps from 0 to 360 degrees with increasing angle,
            ' so the 24-sided ring closes back on its first point.
            angle = i * 15 * 3.141592654 / 180
            nPoint = New Point
            nPoint.X = P1.X + Buffer * Math.Cos(angle)
            nPoint.Y = P1.Y + Buffer * Math.Sin(angle)
            nRing.Add(nPoint)
            i = i + 1
        Loop While i < 25
        nPoly.Parts.Add(nRing)
        Return nPoly
err1:
        Return Nothing
    End Function
#End Region
End Module
