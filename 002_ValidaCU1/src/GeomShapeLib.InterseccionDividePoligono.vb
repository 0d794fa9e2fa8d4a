' Splits, intersects and overlap-checks polygons by loading their vertex arrays into a
' Tramificador.Tramifica instance and reading back the polygons it builds. Each polygon routine
' keeps the same call order: set Precision, offsets and tolerances, add polylines with
' AddPoliLinea, call EjecutaTramificacion, then ConstruyePoligonos, then read with GetPoligono
' until it stops returning 1. Each piece read back gets a test point from CentroideRapidoXY, and
' PuntoEnPoligono or IsPointIn against the inputs decides whether the piece is kept. The flat
' arrays StartPoly, X and Y are reused by every call and grown whenever a read returns -3000.
Imports CatObjects
Imports CatObjects.Polygon
Imports CatObjects.Line

Partial Public Module GeomShapeLib

    ''' <summary>
    ''' Builds the pieces that lie in both sujeto and clippol, returned as an untyped Collection of
    ''' Polygon. It returns Nothing when noding or polygon building does not return 1, or when any
    ''' exception is caught, so callers cannot tell an error from a failed check.
    ''' </summary>
    Public Function InterseccionPoligonos(sujeto As Polygon, clippol As Polygon,
                                          Tolerancia As Double, Optional Precision As Double = 0.00005) As Collection
        Dim Tramificador As Tramificador.Tramifica = Nothing
        Try
            Tramificador = New Tramificador.Tramifica
            Tramificador.Precision = Precision
            ' The offsets are the subject's extent centre rounded to whole units, with
            ' Math.Round's default ties-to-even rule; for a centre of (1234.5, 87.2) they become
            ' (1234, 87).
            Tramificador.XOffset = Math.Round(sujeto.Extent.center.X)
            Tramificador.YOffset = Math.Round(sujeto.Extent.center.Y)
            ' This clamp only governs the tolerances in force while the subject is added. With
            ' Tolerancia 0.05 the subject gets 0.009 for lines and 0.0099 for points, and the clip
            ' polygon then gets the unclamped 0.05.
            If Tolerancia > 0.01 Then
                Tramificador.TolLineas = 0.009
                Tramificador.TolPuntos = 0.0099
            Else
                Tramificador.TolLineas = Tolerancia
                Tramificador.TolPuntos = Tolerancia
            End If
            Tramificador.TolRedondeo = 0


            Dim StartPoly(1) As Integer
            StartPoly(0) = 0
            Dim X(100), Y(100) As Double
            Dim np As Integer, nv As Integer
            Dim PoligonoSalida As Polygon
            Dim ipoly As Integer
            Dim iret As Integer
            ' The subject is added with code 3 and everything after it with code 1, so it must be
            ' loaded first and before the tolerances are reset.
            PoliCreate2(sujeto, np, nv, StartPoly, X, Y)
            iret = Tramificador.AddPoliLinea(3, np, nv, StartPoly(0), X(0), Y(0))
            Tramificador.TolLineas = Tolerancia
            Tramificador.TolPuntos = Tolerancia
            PoliCreate2(clippol, np, nv, StartPoly, X, Y)
            iret = Tramificador.AddPoliLinea(1, np, nv, StartPoly(0), X(0), Y(0))
            ' Every AddPoliLinea result is overwritten unchecked; only this noding result and
            ' later ones stop the routine.
            iret = Tramificador.EjecutaTramificacion

            If iret <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If
            'Esta tramificación no es íntegra para el polígono sujeto.Si hay intersecciones, distintas partes pueden aparecer en distintos polígonos
            'Con lo cual se debe leer antes las polilíneas (que harán de objetos RAMA en el proceso
            'de construcción de los polígonos
            np = modCadenas.UBound(StartPoly, 0)
            nv = modCadenas.UBound(X, 0)
            ' np and nv are loaded from the arrays' upper bounds just before the read, so the call
            ' receives the current capacity; ipoly is never assigned, so the first polyline, index
            ' 0, is the one read.
            iret = Tramificador.GetPolilinea(ipoly, np, nv, StartPoly(0), X(0), Y(0))
            ' On -3000 the code reads np and nv back as the sizes needed, grows only the arrays
            ' that are too small with one spare slot, and retries once; a second failure falls
            ' through to the Else branch below.
            If iret = -3000 Then
                If np > modCadenas.UBound(StartPoly, 0) Then ReDim StartPoly(np + 1)
                If nv > modCadenas.UBound(X, 0) Then
                    ReDim X(nv + 1)
                    ReDim Y(nv + 1)
                End If
                iret = Tramificador.GetPolilinea(ipoly, np, nv, StartPoly(0), X(0), Y(0))
            End If
            If iret = 1 Then
                ' The rebuilt outline replaces the subject only when it has as many parts as the
                ' original; otherwise the original sujeto is used for all later point tests.
                If np = sujeto.Parts.Count Then
                    PoligonoSalida = ShapeCreate2(23, np, nv, StartPoly, X, Y)
                Else
                    PoligonoSalida = sujeto
                End If
            Else
                PoligonoSalida = sujeto
            End If
            Dim StartPolySal(1) As Integer
            StartPolySal(0) = 0
            Dim XSal(100), YSal(100) As Double
            Dim npSal, nvSal As Integer
            ' The reference shapes are copied into their own arrays because StartPoly, X and Y are
            ' overwritten by every GetPoligono call in the loop.
            PoliCreate2(PoligonoSalida, npSal, nvSal, StartPolySal, XSal, YSal)

            Dim StartpolyClip(1) As Integer
            StartpolyClip(0) = 0
            Dim XClip(100), YClip(100) As Double
            Dim npClip, nvClip As Integer
            PoliCreate2(clippol, npClip, nvClip, StartpolyClip, XClip, YClip)


            ' The loop condition relies on iret holding 1 here; any other value has already
            ' returned.
            iret = Tramificador.ConstruyePoligonos(1)
            If iret <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If
            Dim NuevaColeccion As New Collection
            ' Each pass reads one built polygon; the loop ends as soon as a read returns anything
            ' but 1, so an unrecoverable read ends the list quietly with the pieces collected so
            ' far.
            While iret = 1
                np = modCadenas.UBound(StartPoly, 0)
                nv = modCadenas.UBound(X, 0)
                iret = Tramificador.GetPoligono(np, nv, StartPoly(0), X(0), Y(0))
                If iret = -3000 Then
                    If np > modCadenas.UBound(StartPoly, 0) Then ReDim StartPoly(np + 1)
                    If nv > modCadenas.UBound(X, 0) Then
                        ReDim X(nv + 1)
                        ReDim Y(nv + 1)
                    End If

                    iret = Tramificador.GetPoligono(np, nv, StartPoly(0), X(0), Y(0))
                End If
                If iret = 1 Then
                    'Compruebo si el centroide del polígono generado está sobre alguno de los originales
                    Dim xCent, ycent As Double
                    ' The test point is searched with twice the caller's tolerance, so it sits
                    ' farther from the piece's edges than the margin used in the point tests
                    ' below.
                    CentroideRapidoXY(np, nv, StartPoly, X, Y, xCent, ycent, Tolerancia * 2)
                    Dim PCent As New Point
                    PCent.X = xCent
                    PCent.Y = ycent
                    Dim Tol As Double
                    ' Point tests use at most 0.009; with Tolerancia 0.02 the tests use 0.009
                    ' while the test point search above used 0.04.
                    If Tolerancia > 0.009 Then
                        Tol = 0.009
                    Else
                        Tol = Tolerancia
                    End If
                    Dim insujeto As Integer = PuntoEnPoligono(npSal, nvSal, StartPolySal, XSal, YSal, xCent, ycent, Tol)

                    ' The code treats 1 as the point lying outside, so a piece whose test point is
                    ' outside either input is skipped without further work.
                    If insujeto = 1 Then
                        Continue While
                    End If
                    Dim inclip As Integer = PuntoEnPoligono(npClip, nvClip, StartpolyClip, XClip, YClip, xCent, ycent,
                                                           Tol)
                    If inclip = 1 Then
                        Continue While
                    End If
                    ' A test point that returns -1 for both inputs is taken as proof the piece is
                    ' in both and it is kept with no further check.
                    If insujeto = -1 And inclip = -1 Then
                        PoligonoSalida = ShapeCreate2(23, np, nv, StartPoly, X, Y)
                        NuevaColeccion.Add(PoligonoSalida)
                    Else
                        ' Reaching here means at least one test returned 0, so the test point is
                        ' on an outline and the piece needs a closer look.
                        PoligonoSalida = ShapeCreate2(23, np, nv, StartPoly, X, Y)
                        ' 4 times area over perimeter is close to twice the width for a thin
                        ' strip: a 10 by 0.002 strip gives 0.08 / 20.004, about 0.004, below 1.5
                        ' times 0.009 (0.0135), so the sliver is dropped, while a 1 by 1 square
                        ' gives 1 and is checked.
                        Dim Indice As Double = 4 * PoligonoSalida.Area / PoligonoSalida.Perimeter
                        If Indice > Tol * 1.5 Then
                            'Compruebo otros puntos del polígono generado
                            Dim NoQuedaFuera As Boolean = True
                            ' Every vertex of the piece is tested against both inputs; Exit For
                            ' leaves only the inner loop, but NoQuedaFuera stays False, so later
                            ' parts cannot admit the piece again.
                            For Each parte As Points In PoligonoSalida.Parts
                                For Each Punto As Point In parte
                                    insujeto = PuntoEnPoligono(npSal, nvSal, StartPolySal, XSal, YSal, Punto.X,
                                                              Punto.Y, Tol)
                                    If insujeto = 1 Then
                                        NoQuedaFuera = False
                                        Exit For
                                    End If
                                    inclip = PuntoEnPoligono(npClip, nvClip, StartpolyClip, XClip, YClip, Punto.X, Punto.Y, Tol)
                                    If inclip = 1 Then
                                        NoQuedaFuera = False
                                        Exit For
                                    End If
                                Next
                            Next
                            If NoQuedaFuera = True Then
                                NuevaColeccion.Add(PoligonoSalida)
                            End If
                        End If
                    End If
                End If
            End While
            Return NuevaColeccion
        Catch ex As Exception
            ' Any exception, including one rethrown by CentroideRapidoXY, is reported and turned
            ' into a Nothing result.
            ShowInfo("geomShapeLib.InterseccionPoligonos " & ex.Message)
            Return Nothing
        Finally
            Tramificador = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Intersects two axis-aligned rectangles whose Top is numerically above Bottom: the result
    ''' takes the larger Left and Bottom and the smaller Right and Top. For (L0, B0, R10, T10) and
    ''' (L5, B-2, R20, T6) it gives (L5, B0, R10, T6).
    ''' </summary>
    Public Function InterseccionRectangulos(Sujeto As Rectangle, ClipPol As Rectangle) As Rectangle
        On Error GoTo err_
        Dim Base As New Rectangle
        If Sujeto.Right < ClipPol.Right Then
            Base.Right = Sujeto.Right
        Else
            Base.Right = ClipPol.Right
        End If
        If Sujeto.Left > ClipPol.Left Then
            Base.Left = Sujeto.Left
        Else
            Base.Left = ClipPol.Left
        End If

        ' Top takes the smaller value and Bottom the larger, which matches a y-up convention where
        ' Top is greater than Bottom.
        If Sujeto.Top < ClipPol.Top Then
            Base.Top = Sujeto.Top
        Else
            Base.Top = ClipPol.Top
        End If

        If Sujeto.Bottom > ClipPol.Bottom Then
            Base.Bottom = Sujeto.Bottom
        Else
            Base.Bottom = ClipPol.Bottom
        End If

        ' Only a strict inversion counts as empty; rectangles that merely touch return a
        ' zero-width or zero-height rectangle, not Nothing.
        If Base.Left > Base.Right Or Base.Bottom > Base.Top Then
            Return Nothing
        Else
            Return Base
        End If
' Any runtime error jumps here through On Error GoTo, is reported, and yields Nothing as for
' disjoint rectangles.
err_:
        Base = Nothing
        ShowInfo("InterseccionRectangulos")
        Return Nothing

    End Function

    ''' <summary>
    ''' Splits Poligono by the cutter polygons and returns the pieces that lie inside it. Unlike the
    ''' public overload it uses Tolerancia unclamped in the point tests and treats a doubtful piece
    ''' as an error, which makes the whole call return Nothing.
    ''' </summary>
    Friend Function DividePoligono(Poligono As Polygon, ShapeCorte As Collection(Of Polygon),
                                   Optional Tolerancia As Double = 0.0099,
                                   Optional Precision As Double = 0.00005) As Collection(Of Polygon)
        Dim Tramificador As New Tramificador.Tramifica
        Try

            If TypeOf (ShapeCorte) Is Collection(Of Polygon) Then
                ' With no cutters the polygon is returned alone, without noding.
                If ShapeCorte.Count = 0 Then
                    Dim NuevacoleccionPoli = New Collection(Of Polygon)
                    NuevacoleccionPoli.Add(Poligono)
                    Return NuevacoleccionPoli
                End If

            End If

            Tramificador.Precision = Precision
            Tramificador.XOffset = Math.Round(Poligono.Extent.center.X)
            Tramificador.YOffset = Math.Round(Poligono.Extent.center.Y)
            If Tolerancia > 0.01 Then
                Tramificador.TolLineas = 0.009
                Tramificador.TolPuntos = 0.0099
            Else
                Tramificador.TolLineas = Tolerancia
                Tramificador.TolPuntos = Tolerancia
            End If
            Tramificador.TolRedondeo = 0

            Dim StartPoly(1) As Integer
            StartPoly(0) = 0
            Dim X(100), Y(100) As Double
            Dim np As Integer, nv As Integer
            Dim PoligonoSalida As Polygon
            Dim ipoly As Integer
            PoliCreate2(Poligono, np, nv, StartPoly, X, Y)
            Dim iret As Integer = Tramificador.AddPoliLinea(3, np, nv, StartPoly(0), X(0), Y(0))
            Tramificador.TolLineas = Tolerancia
            Tramificador.TolPuntos = Tolerancia
            If TypeOf (ShapeCorte) Is Collection(Of Polygon) Then
                For Each objeto As Object In ShapeCorte
                    ' Line and Polygon items are passed directly; any other item is read through
                    ' its late-bound shape member, which must exist or the exception ends the call
                    ' with Nothing.
                    If TypeOf (objeto) Is Line Or TypeOf (objeto) Is Polygon Then
                        PoliCreate2(objeto, np, nv, StartPoly, X, Y)
                    Else
                        PoliCreate2(objeto.shape, np, nv, StartPoly, X, Y)
                    End If
                    iret = Tramificador.AddPoliLinea(1, np, nv, StartPoly(0), X(0), Y(0))
                Next

            Else
                PoliCreate2(ShapeCorte, np, nv, StartPoly, X, Y)
                iret = Tramificador.AddPoliLinea(1, np, nv, StartPoly(0), X(0), Y(0))
            End If
            iret = Tramificador.EjecutaTramificacion
            If iret <> 1 Then

                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If

            'Esta tramificación no es íntegra para el polígono sujeto.Si hay intersecciones, distintas partes pueden aparecer en distintos polígonos
            'Con lo cual se debe leer antes las polilíneas (que harán de objetos RAMA en el proceso
            'de construcción de los polígonos
            np = modCadenas.UBound(StartPoly, 0)
            nv = modCadenas.UBound(X, 0)
            iret = Tramificador.GetPolilinea(ipoly, np, nv, StartPoly(0), X(0), Y(0))
            If iret = -3000 Then
                If np > modCadenas.UBound(StartPoly, 0) Then ReDim StartPoly(np + 1)
                If nv > modCadenas.UBound(X, 0) Then
                    ReDim X(nv + 1)
                    ReDim Y(nv + 1)
                End If
                iret = Tramificador.GetPolilinea(ipoly, np, nv, StartPoly(0), X(0), Y(0))
            End If
            If iret = 1 Then
                ' As in the other routines, the rebuilt outline is used only when its part count
                ' matches the input's.
                If np = Poligono.Parts.Count Then
                    PoligonoSalida = ShapeCreate2(23, np, nv, StartPoly, X, Y)
                Else
                    PoligonoSalida = Poligono
                End If
            Else
                PoligonoSalida = Poligono
            End If
            Dim StartPolySal(1) As Integer
            StartPolySal(0) = 0
            Dim XSal(100), YSal(100) As Double
            Dim npSal, nvSal As Integer
            PoliCreate2(PoligonoSalida, npSal, nvSal, StartPolySal, XSal, YSal)

            iret = Tramificador.ConstruyePoligonos(1)
            If iret <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If
            Dim NuevaColeccion As New Collection(Of Polygon)
            While iret = 1
                np = modCadenas.UBound(StartPoly, 0)
                nv = modCadenas.UBound(X, 0)
                iret = Tramificador.GetPoligono(np, nv, StartPoly(0), X(0), Y(0))
                If iret = -3000 Then
                    If np > modCadenas.UBound(StartPoly, 0) Then
                        ReDim StartPoly(np + 1)
                    End If

                    If nv > modCadenas.UBound(X, 0) Then
                        ReDim X(nv + 1)
                        ReDim Y(nv + 1)
                    End If

                    iret = Tramificador.GetPoligono(np, nv, StartPoly(0), X(0), Y(0))
                End If
                If iret = 1 Then
                    'Compruebo si el centroide del polígono generado está sobre alguno de los originales
                    Dim xCent, ycent As Double
                    ' The test point is searched with the caller's tolerance, then tested with
                    ' half of it, so a point found 1.25 times Tolerancia or more inside clears the
                    ' test margin.
                    CentroideRapidoXY(np, nv, StartPoly, X, Y, xCent, ycent, Tolerancia)

                    Dim IsPointIn As Integer = PuntoEnPoligono(npSal, nvSal, StartPolySal, XSal, YSal, xCent, ycent,
                                                              Tolerancia / 2)
                    ' Pieces returning -1 are kept; pieces returning 1 are outside the polygon,
                    ' for example areas covered only by a cutter, and are dropped silently.
                    If IsPointIn = -1 Then
                        PoligonoSalida = ShapeCreate2(23, np, nv, StartPoly, X, Y)
                        NuevaColeccion.Add(PoligonoSalida)
                    ElseIf IsPointIn = 0 Then
                        ' A test point on the outline is tolerated only for slivers; with
                        ' Tolerancia 0.0099 the limit is 0.01485, so a 10 by 0.005 strip (index
                        ' about 0.01) is dropped, while a 1 by 10 piece (index about 1.8) throws.
                        PoligonoSalida = ShapeCreate2(23, np, nv, StartPoly, X, Y)
                        Dim Indice As Double = 4 * PoligonoSalida.Area / PoligonoSalida.Perimeter
                        If Indice > Tolerancia * 1.5 Then
                            ' The exception is caught below, so the caller receives Nothing
                            ' instead of a partial list.
                            Throw New Exception("ERROR de programa: detectado error topológico al dividir el polígono.")
                        End If
                    End If
                End If
            End While
            Return NuevaColeccion
        Catch ex As Exception
            ShowInfo("geomShapeLib.DividePoligono " & ex.Message)
            Return Nothing
        Finally
            Tramificador = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds areas covered by two or more of the given polygons and returns them as new polygons.
    ''' Fewer than two inputs yield an empty collection, while noding, building or runtime failures
    ''' yield Nothing.
    ''' </summary>
    Friend Function ComprobarSuperposiciones(Poligonos As Collection(Of Polygon), Optional Tolerancia As Double = 0.0099,
                                             Optional Precision As Double = 0.00005) As Collection(Of Polygon)
        Dim Tramificador As Tramificador.Tramifica = Nothing
        Try

            If Poligonos.Count <= 1 Then
                Return New Collection(Of Polygon)
            End If
            Tramificador = New Tramificador.Tramifica
            Tramificador.Precision = Precision
            ' Count is at least 2 here, so index 1 exists whether the collection is zero- or
            ' one-based.
            Tramificador.XOffset = Math.Round(Poligonos(1).Extent.center.X)
            Tramificador.YOffset = Math.Round(Poligonos(1).Extent.center.Y)

            ' No clamp is applied and every polygon is added with code 1, so no input is given the
            ' subject role used by the split routines.
            Tramificador.TolLineas = Tolerancia
            Tramificador.TolPuntos = Tolerancia

            Tramificador.TolRedondeo = 0

            Dim StartPoly(1) As Integer
            StartPoly(0) = 0
            Dim X(100), Y(100) As Double
            Dim np As Integer, nv As Integer
            Dim PoligonoSalida As Polygon
            Dim iret As Integer

            ' This loop accepts Line items and other items with a shape member, but the counting
            ' loop below declares each item As Polygon, so only Polygon inputs get through both
            ' loops.
            For Each objeto As Object In Poligonos
                If TypeOf (objeto) Is Line Or TypeOf (objeto) Is Polygon Then
                    PoliCreate2(objeto, np, nv, StartPoly, X, Y)
                Else
                    PoliCreate2(objeto.shape, np, nv, StartPoly, X, Y)
                End If
                iret = Tramificador.AddPoliLinea(1, np, nv, StartPoly(0), X(0), Y(0))
            Next


            iret = Tramificador.EjecutaTramificacion
            If iret <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If

            np = modCadenas.UBound(StartPoly, 0)
            nv = modCadenas.UBound(X, 0)
            ' np and nv are set above only for symmetry; the loop reloads them from the array
            ' bounds before each read.
            iret = Tramificador.ConstruyePoligonos(1)
            If iret <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If
            Dim NuevaColeccion As New Collection(Of Polygon)
            While iret = 1
                np = modCadenas.UBound(StartPoly, 0)
                nv = modCadenas.UBound(X, 0)
                iret = Tramificador.GetPoligono(np, nv, StartPoly(0), X(0), Y(0))
                If iret = -3000 Then
                    If np > modCadenas.UBound(StartPoly, 0) Then ReDim StartPoly(np + 1)
                    If nv > modCadenas.UBound(X, 0) Then
                        ReDim X(nv + 1)
                        ReDim Y(nv + 1)
                    End If

                    iret = Tramificador.GetPoligono(np, nv, StartPoly(0), X(0), Y(0))
                End If

                If iret = 1 Then
                    Dim xCent, ycent As Double
                    CentroideRapidoXY(np, nv, StartPoly, X, Y, xCent, ycent, Tolerancia)
                    Dim PCent As New Point
                    PCent.X = xCent
                    PCent.Y = ycent

                    Dim NumPoligonosEn As Integer = 0
                    For Each pol As Polygon In Poligonos

                        ' The zero-margin box test is a cheap filter so IsPointIn runs only for
                        ' polygons whose extent contains the test point.
                        If ShapeBoxOverlap(pol, PCent, 0) Then
                            If pol.IsPointIn(PCent) Then
                                NumPoligonosEn += 1
                            End If
                        End If

                    Next

                    ' A piece is kept only when its test point lies in at least two inputs; pieces
                    ' covered by one polygon are the normal, non-overlapping areas.
                    If NumPoligonosEn > 1 Then
                        PoligonoSalida = ShapeCreate2(23, np, nv, StartPoly, X, Y)
                        NuevaColeccion.Add(PoligonoSalida)


                    End If

                End If
            End While
            Return NuevaColeccion
        Catch ex As Exception
            ShowInfo("geomShapeLib.DividePoligono " & ex.Message)
            Return Nothing
        Finally
            Tramificador = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Public overload that takes either a single cutter shape or a Microsoft.VisualBasic
    ''' Collection of shapes and returns an untyped Collection of the pieces inside Poligono.
    ''' Doubtful pieces are judged with the tolerance clamped to 0.009, and a topology error makes
    ''' it return Nothing.
    ''' </summary>
    Public Function DividePoligono(Poligono As Polygon, ShapeCorte As Object,
                                   Optional Tolerancia As Double = 0.0099,
                                   Optional Precision As Double = 0.00005) As Collection

        Dim Tramificador As Tramificador.Tramifica = Nothing
        Try


            ' Only an empty Collection is short-circuited; a single cutter shape goes through the
            ' Else branch below.
            If TypeOf (ShapeCorte) Is Collection Then
                If ShapeCorte.Count = 0 Then
                    Dim NuevacoleccionPoli = New Collection
                    NuevacoleccionPoli.Add(Poligono)
                    Return NuevacoleccionPoli
                End If

            End If

            Tramificador = New Tramificador.Tramifica
            Tramificador.Precision = Precision
            Tramificador.XOffset = Math.Round(Poligono.Extent.center.X)
            Tramificador.YOffset = Math.Round(Poligono.Extent.center.Y)
            If Tolerancia > 0.01 Then
                Tramificador.TolLineas = 0.009
                Tramificador.TolPuntos = 0.0099
            Else
                Tramificador.TolLineas = Tolerancia
                Tramificador.TolPuntos = Tolerancia
            End If
            Tramificador.TolRedondeo = 0

            Dim StartPoly(1) As Integer
            StartPoly(0) = 0
            Dim X(100), Y(100) As Double
            Dim np As Integer, nv As Integer
            Dim PoligonoSalida As Polygon
            Dim ipoly As Integer
            Dim iret As Integer
            PoliCreate2(Poligono, np, nv, StartPoly, X, Y)
            iret = Tramificador.AddPoliLinea(3, np, nv, StartPoly(0), X(0), Y(0))
            Tramificador.TolLineas = Tolerancia
            Tramificador.TolPuntos = Tolerancia
            If TypeOf (ShapeCorte) Is Collection Then
                For Each objeto In ShapeCorte
                    If TypeOf (objeto) Is Line Or TypeOf (objeto) Is Polygon Then
                        PoliCreate2(objeto, np, nv, StartPoly, X, Y)
                    Else
                        PoliCreate2(objeto.shape, np, nv, StartPoly, X, Y)
                    End If
                    iret = Tramificador.AddPoliLinea(1, np, nv, StartPoly(0), X(0), Y(0))
                Next

            Else
                ' A non-Collection cutter is handed straight to PoliCreate2, so it must be a shape
                ' PoliCreate2 can read.
                PoliCreate2(ShapeCorte, np, nv, StartPoly, X, Y)
                iret = Tramificador.AddPoliLinea(1, np, nv, StartPoly(0), X(0), Y(0))
            End If
            iret = Tramificador.EjecutaTramificacion
            If iret <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If
            'Esta tramificación no es íntegra para el polígono sujeto.Si hay intersecciones, distintas partes pueden aparecer en distintos polígonos
            'Con lo cual se debe leer antes las polilíneas (que harán de objetos RAMA en el proceso
            'de construcción de los polígonos
            np = modCadenas.UBound(StartPoly, 0)
            nv = modCadenas.UBound(X, 0)
            iret = Tramificador.GetPolilinea(ipoly, np, nv, StartPoly(0), X(0), Y(0))
            If iret = -3000 Then
                If np > modCadenas.UBound(StartPoly, 0) Then ReDim StartPoly(np + 1)
                If nv > modCadenas.UBound(X, 0) Then
                    ReDim X(nv + 1)
                    ReDim Y(nv + 1)
                End If

                iret = Tramificador.GetPolilinea(ipoly, np, nv, StartPoly(0), X(0), Y(0))
            End If
            If iret = 1 Then
                If np = Poligono.Parts.Count Then
                    PoligonoSalida = ShapeCreate2(23, np, nv, StartPoly, X, Y)
                Else
                    PoligonoSalida = Poligono
                End If
            Else
                PoligonoSalida = Poligono
            End If
            Dim StartPolySal(1) As Integer
            StartPolySal(0) = 0
            Dim XSal(100), YSal(100) As Double
            Dim npSal, nvSal As Integer
            PoliCreate2(PoligonoSalida, npSal, nvSal, StartPolySal, XSal, YSal)

            iret = Tramificador.ConstruyePoligonos(1)
            If iret <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If
            Dim NuevaColeccion As New Collection
            While iret = 1
                np = modCadenas.UBound(StartPoly, 0)
                nv = modCadenas.UBound(X, 0)
                iret = Tramificador.GetPoligono(np, nv, StartPoly(0), X(0), Y(0))
                If iret = -3000 Then
                    If np > modCadenas.UBound(StartPoly, 0) Then ReDim StartPoly(np + 1)
                    If nv > modCadenas.UBound(X, 0) Then
                        ReDim X(nv + 1)
                        ReDim Y(nv + 1)
                    End If

                    iret = Tramificador.GetPoligono(np, nv, StartPoly(0), X(0), Y(0))
                End If
                If iret = 1 Then
                    'Compruebo si el centroide del polígono generado está sobre alguno de los originales
                    Dim xCent, ycent As Double
                    CentroideRapidoXY(np, nv, StartPoly, X, Y, xCent, ycent, Tolerancia)
                    Dim PCent As New Point
                    PCent.X = xCent
                    PCent.Y = ycent
                    Dim Tol As Double
                    ' With the default 0.0099 the clamp gives Tol 0.009, a point test margin of
                    ' 0.0045 and a sliver limit of 1.7 times 0.009, about 0.0153.
                    If Tolerancia > 0.009 Then
                        Tol = 0.009
                    Else
                        Tol = Tolerancia
                    End If
                    Dim IsPointIn As Integer = PuntoEnPoligono(npSal, nvSal, StartPolySal, XSal, YSal, xCent, ycent,
                                                              Tol / 2)
                    ' -1 keeps the piece, 1 drops it silently, and 0 falls to the sliver check.
                    If IsPointIn = -1 Then
                        PoligonoSalida = ShapeCreate2(23, np, nv, StartPoly, X, Y)
                        NuevaColeccion.Add(PoligonoSalida)
                    ElseIf IsPointIn = 0 Then
                        PoligonoSalida = ShapeCreate2(23, np, nv, StartPoly, X, Y)
                        Dim Indice As Double = 4 * PoligonoSalida.Area / PoligonoSalida.Perimeter
                        ' The factor here is 1.7, against 1.5 in the typed overload, so slightly
                        ' thicker pieces on an outline are still dropped without an error.
                        If Indice > Tol * 1.7 Then
                            Throw New Exception("ERROR de programa: detectado error topológico al dividir el polígono.")
                        End If
                    End If
                End If
            End While
            Return NuevaColeccion
        Catch ex As Exception
            ShowInfo("geomShapeLib.DividePoligono " & ex.Message)
            Return Nothing
        Finally
            Tramificador = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Finds a test point for a polygon given as flat arrays, writing it to CoorX and CoorY. It
    ''' tries the centroid for a single triangle, then points stepped inward from each vertex, then
    ''' the area centroid, then the midpoint of a quadrilateral's shorter diagonal, and finally the
    ''' first vertex. Exceptions are reported and rethrown.
    ''' </summary>
    Public Sub CentroideRapidoXY(NumPartes As Integer, NumPuntos As Integer, Partes As Integer(),
                                 X As Double(), Y As Double(), ByRef CoorX As Double, ByRef CoorY As Double,
                                 Optional Tolerancia As Double = 0.01)
        Try
            ' A single part with three vertices, or four where the last repeats the first, is a
            ' triangle, whose centroid always lies inside it, so no search is needed.
            If NumPartes = 1 Then
                If NumPuntos = 3 Then
                    Dim poli As Polygon = ShapeCreate2(23, NumPartes, NumPuntos, Partes, X, Y)
                    Dim Punto As Point = polyCentroid(poli)
                    CoorX = Punto.X
                    CoorY = Punto.Y
                    Exit Sub
                ElseIf NumPuntos = 4 Then
                    If X(0) = X(3) And Y(0) = Y(3) Then
                        Dim poli As Polygon = ShapeCreate2(23, NumPartes, NumPuntos, Partes, X, Y)
                        Dim Punto As Point = polyCentroid(poli)
                        CoorX = Punto.X
                        CoorY = Punto.Y
                        Exit Sub
                    End If

                End If

            End If

            Dim i, j, jn As Integer
            Dim dist As Double
            Dim ux, uy As Double
            Dim xP, yP As Double
            Dim xAnt, yAnt, xSig, ySig As Double
            Dim ux11, uy11, ux22, uy22 As Double
            ' Lengths at or below Tolerancia times 1e-8 count as zero; with Tolerancia 0.01 that
            ' is 1e-10.
            Dim toleranciaMin As Double = Tolerancia * 0.00000001
            For i = 0 To NumPartes - 1 'para cada parte...
                ' jn is the next part's start index, or the last vertex index for the final part,
                ' so j stays one below jn and X(j + 1) stays in range.
                If i = NumPartes - 1 Then
                    jn = NumPuntos - 1
                Else
                    jn = Partes(i + 1)
                End If

                For j = 1 To jn - 1 'para cada vértice de la parte menos cerrar y primero
                    xP = X(j)
                    yP = Y(j)
                    xAnt = X(j - 1)
                    yAnt = Y(j - 1)
                    xSig = X(j + 1)
                    ySig = Y(j + 1)
                    ' The vectors to the previous and next vertex are normalised; a repeated
                    ' vertex gives a zero vector and the vertex is skipped below.
                    ux11 = xAnt - xP
                    uy11 = yAnt - yP
                    dist = Math.Sqrt(ux11 * ux11 + uy11 * uy11)
                    If dist > toleranciaMin Then
                        ux11 = ux11 / dist
                        uy11 = uy11 / dist
                    Else
                        ux11 = 0
                        uy11 = 0
                    End If
                    ux22 = xSig - xP
                    uy22 = ySig - yP
                    dist = Math.Sqrt(ux22 * ux22 + uy22 * uy22)
                    If dist > toleranciaMin Then
                        ux22 = ux22 / dist
                        uy22 = uy22 / dist
                    Else
                        ux22 = 0
                        uy22 = 0
                    End If
                    If (ux11 = 0 And uy11 = 0) Or (ux22 = 0 And uy22 = 0) Then
                        dist = 0
                    Else
                        'Calculo normal a (VectorN1+ Vector N2)
                        Dim ux1, uy1, ux2, uy2 As Double
                        ' The vector to the previous vertex is turned 90 degrees counterclockwise
                        ' and the vector to the next vertex 90 degrees clockwise; their sum points
                        ' into the angle at the vertex. At P (0,0) with previous (1,0) and next
                        ' (0,1) the sum is (1,1), length about 1.414.
                        ux1 = -uy11
                        uy1 = ux11
                        ux2 = uy22
                        uy2 = -ux22
                        ux = ux1 + ux2
                        uy = uy1 + uy2
                        dist = Math.Sqrt(ux * ux + uy * uy)
                    End If
                    ' A sum near zero means a spike so sharp that the previous and next directions
                    ' coincide, and no inward direction exists.
                    If dist < toleranciaMin Then
                        Continue For
                    End If
                    ux = ux / dist
                    uy = uy / dist
                    Dim Factor As Double
                    ' Factor is 2.5 over the sum's length, so it runs from 1.25 for a straight
                    ' vertex (length 2) upward; the right-angle case gives about 1.77 and a step
                    ' of 0.0177 for Tolerancia 0.01.
                    Factor = 2.5 / dist
                    If Factor < 1.1 Then Factor = 1.1
                    ' Factor 10 or more, a sum length of 0.25 or less, marks a very sharp vertex,
                    ' which is skipped because a step there could leave the polygon.
                    If Factor < 10 Then
                        Dim dist2 As Double = Factor * Tolerancia
                        CoorX = xP + dist2 * ux
                        CoorY = yP + dist2 * uy
                        ' The first candidate that the point test returns -1 for is kept; rejected
                        ' candidates still overwrite CoorX and CoorY until the centroid fallback
                        ' replaces them.
                        If PuntoEnPoligono(NumPartes, NumPuntos, Partes, X, Y, CoorX, CoorY, Tolerancia) = -1 Then
                            Exit Sub
                        End If
                    End If
                Next
            Next
            Dim Poligono As Polygon = ShapeCreate2(23, NumPartes, NumPuntos, Partes, X, Y)
            Dim PuntoC As Point = polyCentroid(Poligono)
            CoorX = PuntoC.X
            CoorY = PuntoC.Y
            ' The area centroid is kept unless the point test, with the tiny tolerance, returns 1
            ' for it; an on-edge result of 0 is accepted.
            If PuntoEnPoligono(NumPartes, NumPuntos, Partes, X, Y, CoorX, CoorY, toleranciaMin) <> 1 Then
                Exit Sub
            End If
            If NumPartes = 1 Then
                ' And binds tighter than Or, so four vertices qualify on count alone, while five
                ' need the last vertex equal to the first in both X and Y.
                If NumPuntos = 4 Or (NumPuntos = 5 AndAlso X(0) = X(4)) And Y(0) = Y(4) Then
                    ' The squared lengths of diagonals 0-2 and 1-3 are compared, and the midpoint
                    ' of the shorter one is used.
                    Dim hip2 As Double = (X(0) - X(2)) * (X(0) - X(2)) + (Y(0) - Y(2)) * (Y(0) - Y(2))
                    Dim hip1 As Double = (X(1) - X(3)) * (X(1) - X(3)) + (Y(1) - Y(3)) * (Y(1) - Y(3))
                    If hip2 < hip1 Then
                        CoorX = (X(0) + X(2)) * 0.5
                        CoorY = (Y(0) + Y(2)) * 0.5

                    Else
                        CoorX = (X(1) + X(3)) * 0.5
                        CoorY = (Y(1) + Y(3)) * 0.5
                    End If
                    Exit Sub

                End If
            End If
            ' Last resort: the first vertex, which lies on the outline rather than inside it.
            CoorX = X(0)
            CoorY = Y(0)
        Catch ex As Exception
            ' The error is shown and a new exception is thrown with the message prefixed, so
            ' callers such as the routines above catch it and return Nothing.
            ShowError("geomShapelib.CentroideRapidoXY", ex, True)
            Throw New Exception("geomCentroide.CentroideRapidoXY" & ex.Message)
        End Try
    End Sub

End Module
