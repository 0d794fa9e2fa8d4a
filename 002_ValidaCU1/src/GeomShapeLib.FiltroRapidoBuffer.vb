' Thins point sequences by dropping vertices that lie within a tolerance of the chord they span,
' and builds small buffer polygons around a segment or a point. FiltroRapido branches on the
' geometry type. Polygons and lines call it again on each of their parts, and only the Points
' branch thins vertices. When a part's result is Nothing, the unfiltered part is used instead.
' segment_buffer and point_buffer each return a one-ring Polygon, or Nothing when an error is
' raised.
Imports CatObjects

Partial Public Module GeomShapeLib

#Region "Funciones de filtrado para Georeferenciación"

    '----------------------------------------------------------------------------
    ' Object = FiltroRapido(Object Parte, Double tolerancia)
    '  Elimina todos los vértices que no tengan influencia con la geometría tras
    ' variar sus coordenadas un valor (tolerancia)
    '----------------------------------------------------------------------------
    Public Function FiltroRapido(ByVal parte As Object, ByVal tolerancia As Double) As Object
        On Error GoTo FiltroRapido_Error

        Dim res As Object
        Dim part As Points   ' Una iteración de parte
        Dim o_parte As Points ' El objeto que se va a retornar

        If TypeOf parte Is Polygon Then
            res = New Polygon()
            For Each part In parte.Parts
                Dim anillo As Points = part
                ' A ring is closed by appending its first vertex when its last vertex is more than
                ' 1e-6 away from it.
                If part.Item(part.Count - 1).DistanceTo(part.Item(0)) > 0.000001 Then
                    anillo = New Points(part)
                    anillo.Add(part.Item(0))
                End If

                o_parte = FiltroRapido(anillo, tolerancia)
                If o_parte Is Nothing Then
                    o_parte = anillo
                End If

                ' Rings with fewer than 3 vertices after thinning are dropped, so the result can
                ' be a polygon with no parts.
                If o_parte.Count >= 3 Then
                    res.Parts.Add(o_parte)
                End If
            Next   ' Fin del bucle for each de los nudos...
            Return res
        ElseIf TypeOf parte Is Line Then
            res = New Line()
            Dim linea As Points
            Dim o_linea As Object
            For Each linea In parte.Parts
                o_linea = FiltroRapido(linea, tolerancia)
                If o_linea Is Nothing Then
                    o_linea = linea
                End If

                res.Parts.Add(o_linea)
            Next

            Return res

        ElseIf TypeOf parte Is Points Then
            res = New Points()
            Dim i As Integer = 0
            Dim j As Integer
            Dim k As Integer
            ' n is the last index. With 0 or 1 points the loop never runs and the function returns
            ' Nothing, which callers replace with the input.
            Dim n As Integer = parte.Count - 1

            While i < n
                res.Add(parte.Item(i))
                j = i + 1
                Dim tododentro As Boolean = False
                ' Extends the chord end j away from anchor i one vertex at a time, as long as
                ' every vertex between them stays inside the tolerance band.
                While j < n
                    j = j + 1
                    Dim dx As Double = parte.Item(j).X - parte.Item(i).X
                    Dim dy As Double = parte.Item(j).Y - parte.Item(i).Y

                    Dim ro_cuadrado As Double = tolerancia * tolerancia * (dx * dx + dy * dy)
                    For k = i + 1 To j - 1
                        ' The cross product equals the perpendicular distance times the chord
                        ' length. For anchor (0,0) and j=(2,0), dx=2 and dy=0, so ro_cuadrado=0.04
                        ' at tolerance 0.1. Vertex (1,0.05) gives prodp=-0.1, and 0.01 is not
                        ' above 0.04, so it is dropped.
                        Dim prodp As Double = (parte.Item(k).X - parte.Item(i).X) * dy - (parte.Item(k).Y - parte.Item(i).Y) * dx
                        If prodp * prodp > ro_cuadrado Then
                            ' Despite its name, the flag means some vertex left the band. Exit
                            ' While leaves only the inner loop over j.
                            tododentro = True
                            Exit While
                        End If
                    Next
                End While
                ' At the final vertex, j-1 is kept when the last extension failed, then vertex n
                ' closes the result.
                If j = n Then
                    If tododentro Then
                        res.Add(parte.Item(j - 1))
                    End If
                    res.Add(parte.Item(j))
                    Return res
                End If
                ' Vertex j-1 becomes the new anchor because it is the farthest end whose chord
                ' kept everything in the band. It is added at the top of the next pass.
                i = j - 1
            End While
        End If
        Exit Function

' Any runtime error ends the function with no return value, so it returns Nothing.
FiltroRapido_Error:
    End Function

#End Region

#Region "buffer interno (validacion)"

    ' Función que calcula el área del buffer del segmento definido por P1 y P2
    '-----------------------------------------------------------------------------------
    Private Function segment_buffer(ByVal Buffer As Double, ByVal P1 As Point, ByVal P2 As Point) As Polygon
        Dim directional_vector As New Point, normal_vector As New Point
        Dim modVector As Double
        Dim anillo As Points
        Dim punto As Point

        On Error GoTo SegmentBuffer_Error

        ' Obtenemos un punto en la dirección de P1A
        directional_vector.X = P2.X - P1.X
        directional_vector.Y = P2.Y - P1.Y
        ' A zero-length segment falls back to direction (1,0), which gives a diamond-like shape
        ' around the point instead of dividing by zero.
        modVector = CDbl(System.Math.Sqrt(directional_vector.X * directional_vector.X + directional_vector.Y * directional_vector.Y))

        ' Se gestiona el caso en que los puntos tengan las mismas coordenadas
        If modVector = 0 Then
            directional_vector.X = 1
            directional_vector.Y = 0
        Else
            directional_vector.X = CDbl(directional_vector.X / modVector)
            directional_vector.Y = CDbl(directional_vector.Y / modVector)
        End If

        ' Calculamos los puntos ortogonales
        normal_vector.X = -directional_vector.Y
        normal_vector.Y = directional_vector.X


        ' Composición del polígono
        segment_buffer = New Polygon

        ' Creamos el anillo
        anillo = New Points
        ' The ring runs from P2's left side to P1's left side, then P1's cap tip, P1's right side,
        ' P2's right side and P2's cap tip, then repeats the first point. For P1=(0,0), P2=(10,0)
        ' and Buffer=1 it gives (10,1),(0,1),(-1,0),(0,-1),(10,-1),(11,0),(10,1).
        punto = New Point
        punto.X = P2.X + Buffer * normal_vector.X
        punto.Y = P2.Y + Buffer * normal_vector.Y
        anillo.Add(punto, "")

        punto = New Point
        punto.X = CDbl(P1.X + Buffer * normal_vector.X)
        punto.Y = CDbl(P1.Y + Buffer * normal_vector.Y)
        anillo.Add(punto, "")

        punto = New Point
        punto.X = CDbl(P1.X - Buffer * directional_vector.X)
        punto.Y = CDbl(P1.Y - Buffer * directional_vector.Y)
        anillo.Add(punto, "")

        punto = New Point
        punto.X = CDbl(P1.X - Buffer * normal_vector.X)
        punto.Y = CDbl(P1.Y - Buffer * normal_vector.Y)
        anillo.Add(punto, "")

        punto = New Point
        punto.X = CDbl(P2.X - Buffer * normal_vector.X)
        punto.Y = CDbl(P2.Y - Buffer * normal_vector.Y)
        anillo.Add(punto, "")

        punto = New Point
        punto.X = CDbl(P2.X + Buffer * directional_vector.X)
        punto.Y = CDbl(P2.Y + Buffer * directional_vector.Y)
        anillo.Add(punto, "")

        punto = New Point
        punto.X = CDbl(P2.X + Buffer * normal_vector.X)
        punto.Y = CDbl(P2.Y + Buffer * normal_vector.Y)
        anillo.Add(punto, "")

        ' The vertex order is reversed when needed so that CalculaArea is never negative, which
        ' gives every segment buffer the same orientation.
        If CalculaArea(anillo) < 0.0 Then
            anillo.Reverse()
        End If
        segment_buffer.Parts.Add(anillo, "")

        Exit Function

SegmentBuffer_Error:
        segment_buffer = Nothing
        ShowInfo("SegmentBuffer")

    End Function

    Private Function point_buffer(ByVal Buffer As Double, ByVal P1 As Point) As Polygon
        On Error GoTo PointBuffer_Error

        ' Composición del polígono
        Dim poligon As New Polygon

        Dim anillo As New Points
        Dim punto As Point
        Dim teta As Double
        ' There are 25 points at 15° steps, so i=24 comes back to 360° and closes the ring, up to
        ' the rounded pi. The result is a 24-sided polygon inscribed in a circle of radius Buffer,
        ' with its angles increasing.
        For i As Integer = 0 To 24
            teta = CDbl(i * 15.0 * 3.141592654 / 180.0)
            punto = New Point
            punto.X = CDbl(P1.X + Buffer * Math.Cos(teta))
            punto.Y = CDbl(P1.Y + Buffer * Math.Sin(teta))
            anillo.Add(punto, "")
        Next
        poligon.Parts.Add(anillo, "")

        Return poligon

PointBuffer_Error:
        Return Nothing
    End Function

#End Region

End Module
