' Builds and combines line and polygon geometry on top of the Tramifica splitting engine and a few
' plain geometric helpers. LineOper and the polygon functions share one pattern. Each sets up a
' Tramifica with an offset taken from the first shape's extent center and with the given
' tolerances. It then feeds shapes through PoliCreate2 and AddPoliLinea, runs
' EjecutaTramificacion, and reads results one at a time into reusable arrays that are grown and
' read again when the engine answers trBufferInsuficiente. MakeArc turns either a center with two
' angles or three points into a polyline by rotating the start point around the center in fixed
' steps, with GetCenter supplying the center for the three-point form.
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports CatObjects.Tramificador
Partial Public Module GeomShapeLib
    ''' <summary>
    ''' LineOper's Operacion: 2 keeps the pieces the two lines share.
    ''' </summary>
    Public Enum LineOperType
        Interseccionar = 2
    End Enum

    ''' <summary>
    ''' Operacion 1 merges the two shapes through LineasUnion. Any other value splits both shapes
    ''' against each other and keeps only pieces of a matching TipoTramo: 3 for Operacion 2 and 1
    ''' for Operacion 3, so other values give an empty collection. Shape1 and Shape2 are used
    ''' late-bound and must expose Extent.center. Errors return Nothing.
    ''' </summary>
    Public Function LineOper(ByVal Operacion As Integer, ByVal Tolerancia As Double, ByVal Shape1 As Object, ByVal Shape2 As Object, Optional ByVal precision As Double = 0.00005) As Collection
        ' Any runtime error jumps to L1, which returns Nothing and reports through ShowInfo.
        On Error GoTo L1
        Dim ColS As Collection
        Dim TramifT As Tramifica
        Dim CodigoError As Integer
        Dim NumPuntsP As Integer
        Dim NumPuntsT As Integer
        Dim TipoTramo As Integer
        Dim LinsP() As Integer
        Dim pxs() As Double
        Dim pys() As Double
        Dim ColResultado As Collection
        Dim Shp As Line
        Select Case Operacion
            Case 1
                ColS = New Collection
                ColS.Add(Shape1, "", "")
                ColS.Add(Shape2, "", "")
                ' The precision argument is passed on only in this union branch; the splitting
                ' branch below sets its own Precision.
                Return LineasUnion(ColS, Tolerancia, precision)

            Case Else

                ' These are starting buffer sizes; GetTramo reports larger needs through its count
                ' arguments and the arrays are regrown below.
                ReDim LinsP(20)
                ReDim pxs(100)
                ReDim pys(100)
                TramifT = New Tramifica
                ' Coordinates are handled relative to Shape1's extent center, rounded to a whole
                ' number, so both shapes share one offset.
                TramifT.XOffset = Math.Round(Shape1.Extent.center.X)
                TramifT.YOffset = Math.Round(Shape1.Extent.center.Y)
                TramifT.TolLineas = Tolerancia
                TramifT.TolPuntos = Tolerancia
                TramifT.PrimeraLineaRigida = 0
                TramifT.Precision = 0.00005
                TramifT.TolRedondeo = 0

                ' PoliCreate2 refills the same arrays for each shape just before it is added;
                ' Shape1 goes in as group 1 and Shape2 as group 2.
                PoliCreate2(Shape1, NumPuntsP, NumPuntsT, LinsP, pxs, pys)
                CodigoError = TramifT.AddPoliLinea(1, NumPuntsP, NumPuntsT, LinsP(0), pxs(0), pys(0))
                PoliCreate2(Shape2, NumPuntsP, NumPuntsT, LinsP, pxs, pys)
                CodigoError = TramifT.AddPoliLinea(2, NumPuntsP, NumPuntsT, LinsP(0), pxs(0), pys(0))

                ' Only 1 counts as success here; any other code goes straight to L1.
                CodigoError = TramifT.EjecutaTramificacion()
                If CodigoError <> 1 Then
                    GoTo L1
                Else
                    ColResultado = New Collection
                    Do While CodigoError = 1
                        ' Before each request the counts hold the arrays' upper bounds, passed as
                        ' the room GetTramo may fill.
                        NumPuntsP = UBound(LinsP)
                        NumPuntsT = UBound(pxs)
                        CodigoError = TramifT.GetTramo(TipoTramo, NumPuntsP, NumPuntsT, LinsP(0), pxs(0), pys(0))
                        ' On trBufferInsuficiente the counts come back holding the sizes needed.
                        ' Only arrays that are too small are reallocated, with one spare slot, and
                        ' GetTramo is called once more. ReDim without Preserve drops the contents,
                        ' which the repeated call refills.
                        If CodigoError = RetornosTramificador.trBufferInsuficiente Then
                            If NumPuntsP > UBound(LinsP) Then
                                ReDim LinsP(NumPuntsP + 1)
                            End If
                            If NumPuntsT > UBound(pxs) Then
                                ReDim pxs(NumPuntsT + 1)
                                ReDim pys(NumPuntsT + 1)
                            End If
                            CodigoError = TramifT.GetTramo(TipoTramo, NumPuntsP, NumPuntsT, LinsP(0), pxs(0), pys(0))
                        End If
                        If CodigoError = 1 Then
                            ' Example: with Operacion 2 a piece of TipoTramo 1 is read and
                            ' dropped; only TipoTramo 3 pieces become Line shapes.
                            If (Operacion = 2 And TipoTramo = 3) Or (Operacion = 3 And TipoTramo = 1) Then
                                Shp = ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, NumPuntsP, NumPuntsT, LinsP, pxs, pys)
                                ColResultado.Add(Shp, "", "")
                            End If

                        ElseIf CodigoError = 0 Then
                            ' Code 0 ends retrieval normally, and the collection built so far is
                            ' returned below.
                            Exit Do
                        Else
                            ' Any other code, including a second buffer shortage, abandons the
                            ' result and returns Nothing.
                            MessageBox.Show("Error: recuperando geometría")
                            GoTo L1
                        End If
                    Loop
                    Return ColResultado
                End If
        End Select
' Reached only through GoTo or an error, because the normal paths return before it.
L1:
        LineOper = Nothing
        ShowInfo(NameOf(LineOper))
    End Function
    ''' <summary>
    ''' Builds an arc polyline around Centro from Angulo1 by increasing angle to Angulo2, adding a
    ''' vertex about every Sweep degrees; angles are in degrees. Sweep must be nonzero so the
    ''' stepping loop moves the point.
    ''' </summary>
    Public Function MakeArc(ByVal Centro As Point, ByVal Radio As Double, ByVal Angulo1 As Double, ByVal Angulo2 As Double, Optional ByVal Sweep As Double = 15) As Line
        Dim PrimerPunto As Point
        Dim SegundoPunto As Point
        Dim Ptoaux As Point
        Dim Shape As Line


        ' A single add or subtract of 360 brings angles from -360 to 720 into 0..360; values
        ' further out stay outside that range.
        If Angulo1 < 0 Then
            Angulo1 = Angulo1 + 360
        End If
        If Angulo1 > 360 Then
            Angulo1 = Angulo1 - 360
        End If
        If Angulo2 < 0 Then
            Angulo2 = Angulo2 + 360
        End If
        If Angulo2 > 360 Then
            Angulo2 = Angulo2 - 360
        End If
        ' Forcing Angulo2 >= Angulo1 makes the arc run by increasing angle; for example 350 to 10
        ' becomes 350 to 370, with its midpoint at 360.
        If Angulo2 < Angulo1 Then
            Angulo2 = Angulo2 + 360
        End If
        ' The midpoint angle places SegundoPunto, which fixes which way round the circle the arc
        ' goes.
        Dim dblAnguloAux As Double = Angulo1 + ((Angulo2 - Angulo1) / 2)
        PrimerPunto = New Point
        SegundoPunto = New Point
        Ptoaux = New Point
        PrimerPunto.X = Centro.X + Radio * Math.Cos(Angulo1 * (Math.PI / 180.0#))
        PrimerPunto.Y = Centro.Y + Radio * Math.Sin(Angulo1 * (Math.PI / 180.0#))
        SegundoPunto.X = Centro.X + Radio * Math.Cos(dblAnguloAux * (Math.PI / 180))
        SegundoPunto.Y = Centro.Y + Radio * Math.Sin(dblAnguloAux * (Math.PI / 180))
        Ptoaux.X = Centro.X + Radio * Math.Cos(Angulo2 * (Math.PI / 180))
        Ptoaux.Y = Centro.Y + Radio * Math.Sin(Angulo2 * (Math.PI / 180))

        Shape = New Line
        Dim gira As New Points
        gira.Add(PrimerPunto)
        Dim CosC As Double
        Dim SenC As Double
        Dim pp As Point
        Dim RadioDist As Double
        Dim RadioSweep As Double
        Dim dist12 As Double
        Dim sentido13 As Integer
        Dim dist13 As Double
        Dim sentido12 As Integer
        Dim sentido32 As Integer
        Dim cierre As Boolean
        Dim segunda As Boolean

        ' The step rotation is computed once; each loop pass turns the point by exactly Sweep
        ' degrees.
        CosC = Math.Cos(Sweep * (Math.PI / 180.0#))
        SenC = Math.Sin(Sweep * (Math.PI / 180.0#))

        RadioDist = Centro.DistanceTo(PrimerPunto)
        ' RadioSweep is the chord of one step, 2·R·sin(Sweep/2). For R = 10 and Sweep = 15 it is
        ' sqrt(0.341² + 2.588²) ≈ 2.61. Within that distance a rotated point counts as having
        ' reached the midpoint or the end.
        RadioSweep = Math.Sqrt(Math.Pow((RadioDist - (CosC * RadioDist)), 2) + Math.Pow((SenC * RadioDist), 2))
        dist12 = PrimerPunto.DistanceTo(SegundoPunto)
        ' sentido13 and sentido12 are the signs of the cross products of (midpoint − start) and
        ' (end − start) with (center − start), telling on which side of each chord the center
        ' lies.
        sentido13 = Math.Sign((SegundoPunto.X - PrimerPunto.X) * (Centro.Y - PrimerPunto.Y) - (SegundoPunto.Y - PrimerPunto.Y) * (Centro.X - PrimerPunto.X))
        dist13 = PrimerPunto.DistanceTo(Ptoaux)
        sentido12 = Math.Sign((Ptoaux.X - PrimerPunto.X) * (Centro.Y - PrimerPunto.Y) - (Ptoaux.Y - PrimerPunto.Y) * (Centro.X - PrimerPunto.X))

        ' When the center lies on the same side of both chords and the whole arc spans no more
        ' than one step chord, the midpoint alone is placed between start and end.
        If sentido13 = sentido12 And (dist12 <= dist13 And dist13 <= RadioSweep) Then
            gira.Add(SegundoPunto)
        Else
            ' On the same side but with the midpoint farther away than the end, the rotation sign
            ' is taken opposite to sentido13, falling back to -1 when sentido13 is zero so the
            ' direction is never zero.
            If sentido13 = sentido12 And dist12 > dist13 Then
                sentido32 = -sentido13
                If sentido32 = 0 Then
                    sentido32 = -1
                End If
            Else
                ' Otherwise the rotation follows sentido13. If the midpoint already lies within
                ' one step of the start, it is added now and marked as passed.
                sentido32 = sentido13
                If dist12 < RadioSweep Then
                    gira.Add(SegundoPunto)
                    segunda = True
                End If
            End If
            ' A separate copy of the start point is rotated, so PrimerPunto keeps its value.
            pp = New Point
            pp.X = PrimerPunto.X
            pp.Y = PrimerPunto.Y
            Do While cierre = False
                Dim difx As Double = pp.X - Centro.X
                Dim dify As Double = pp.Y - Centro.Y
                ' This is the standard rotation about the center by sentido32·Sweep: with 1 the
                ' point turns counterclockwise and with -1 clockwise, taking the y axis as
                ' pointing up.
                pp.X = Centro.X + (difx * CosC) - (sentido32 * dify * SenC)
                pp.Y = Centro.Y + (dify * CosC) + (sentido32 * difx * SenC)
                gira.Add(pp)
                ' The loop may stop only after the midpoint has been passed, so an arc whose end
                ' lies near its start still goes round through the midpoint.
                If Not segunda And pp.DistanceTo((SegundoPunto)) < RadioSweep Then
                    segunda = True
                End If
                ' The loop stops once a vertex lands within one step chord of the end; the exact
                ' end point is appended after the loop.
                cierre = pp.DistanceTo((Ptoaux)) <= RadioSweep And segunda
            Loop
        End If
        ' The computed end point closes the polyline exactly, whatever part of a step was left
        ' over.
        gira.Add(Ptoaux)
        Shape.Parts.Add(gira)

        Return Shape
    End Function
    ''' <summary>
    ''' Draws an arc from PrimerPunto through SegundoPunto to TercerPunto, stepped around the circle
    ''' found by GetCenter. Degenerate input falls back to the three points as a plain polyline.
    ''' </summary>
    Public Function MakeArc(ByVal PrimerPunto As Point, ByVal SegundoPunto As Point, ByVal TercerPunto As Point, Optional ByVal Sweep As Double = 15) As Line
        Dim Shape As Line


        Dim cntrl As Point
        Dim PuntoDesplazado As Point
        Shape = New Line
        Dim gira As New Points
        gira.Add(PrimerPunto)
        ' GetCenter returns Nothing for collinear points, or when a point repeats its neighbour
        ' and first and third points differ.
        cntrl = GetCenter(PrimerPunto, SegundoPunto, TercerPunto)
        If cntrl Is Nothing Then
            gira.Add(SegundoPunto)
            gira.Add(TercerPunto)
            Shape.Parts.Add(gira)
            Return Shape
        End If

        Dim CosC As Double
        Dim SenC As Double
        Dim RadioDist As Double
        Dim RadioSweep As Double
        Dim dist12 As Double
        Dim sentido13 As Integer
        Dim dist13 As Double
        Dim sentido12 As Integer
        Dim sentido32 As Integer
        Dim cierre As Boolean
        Dim segunda As Boolean

        CosC = Math.Cos(Sweep * (3.14159265359 / 180.0#))
        SenC = Math.Sin(Sweep * (3.14159265359 / 180.0#))

        RadioDist = cntrl.DistanceTo(PrimerPunto)
        ' Radii under 0.1 or over 1000 are not stepped; the three points are returned as a
        ' polyline.
        If RadioDist < 0.1 Or RadioDist > 1000 Then
            gira.Add(SegundoPunto)
            gira.Add(TercerPunto)
            Shape.Parts.Add(gira)
            Return Shape
        End If
        ' sss is the sagitta R·(1 − cos Sweep), the largest gap between a step chord and the arc.
        ' Below 0.1 the step is widened until the gap is exactly 0.1. For R = 1 and Sweep = 15 the
        ' gap is 0.034, so CosC becomes 0.9 and SenC ≈ 0.436, a step of about 25.8°.
        Dim sss As Double = RadioDist * (1 - CosC)
        If sss < 0.1 Then
            CosC = 1 - (0.1 / RadioDist)
            SenC = Math.Sqrt(1 - CosC * CosC)
        End If

        ' RadioSweep uses the possibly widened step, so the distance checks match the real step
        ' length.
        RadioSweep = Math.Sqrt(Math.Pow((RadioDist - (CosC * RadioDist)), 2) + Math.Pow((SenC * RadioDist), 2))
        dist12 = PrimerPunto.DistanceTo(SegundoPunto)
        sentido13 = Math.Sign((SegundoPunto.X - PrimerPunto.X) * (cntrl.Y - PrimerPunto.Y) - (SegundoPunto.Y - PrimerPunto.Y) * (cntrl.X - PrimerPunto.X))
        dist13 = PrimerPunto.DistanceTo(TercerPunto)
        sentido12 = Math.Sign((TercerPunto.X - PrimerPunto.X) * (cntrl.Y - PrimerPunto.Y) - (TercerPunto.Y - PrimerPunto.Y) * (cntrl.X - PrimerPunto.X))

        If sentido13 = sentido12 And (dist12 <= dist13 And dist13 <= RadioSweep) Then
            gira.Add(SegundoPunto)
        Else
            If sentido13 = sentido12 And dist12 > dist13 Then
                sentido32 = -sentido13
                If sentido32 = 0 Then
                    sentido32 = -1
                End If
            Else
                sentido32 = sentido13
                If dist12 < RadioSweep Then
                    gira.Add(SegundoPunto)
                    segunda = True
                End If
            End If
            PuntoDesplazado = New Point
            PuntoDesplazado.X = PrimerPunto.X
            PuntoDesplazado.Y = PrimerPunto.Y
            Do While cierre = False
                Dim difx As Double = PuntoDesplazado.X - cntrl.X
                Dim dify As Double = PuntoDesplazado.Y - cntrl.Y
                PuntoDesplazado.X = cntrl.X + (difx * CosC) - (sentido32 * dify * SenC)
                PuntoDesplazado.Y = cntrl.Y + (dify * CosC) + (sentido32 * difx * SenC)
                gira.Add(PuntoDesplazado)
                ' Unlike the center-and-angles form, SegundoPunto itself is inserted as a vertex
                ' when the stepping reaches it, so the polyline passes exactly through the given
                ' middle point.
                If Not segunda And PuntoDesplazado.DistanceTo((SegundoPunto)) < RadioSweep Then
                    gira.Add(SegundoPunto)
                    segunda = True
                End If
                cierre = PuntoDesplazado.DistanceTo((TercerPunto)) <= RadioSweep And segunda
            Loop
        End If
        ' The polyline ends exactly on TercerPunto.
        gira.Add(TercerPunto)
        Shape.Parts.Add(gira)

        Return Shape
    End Function
    ''' <summary>
    ''' Returns the center of the circle through a, b and c as the crossing of the perpendicular
    ''' bisectors of ab and bc, or Nothing when there is no single crossing. Example: a = (1,0), b =
    ''' (0,1), c = (-1,0) give slopes 1 and -1 with intercepts 0, so the center is (0,0).
    ''' </summary>
    Public Function GetCenter(a As Point, b As Point, c As Point) As Point
        ' For repeated points, when a equals c (all three equal included) the midpoint of a and b
        ' is returned; any other coincidence returns Nothing.
        If (a.X = b.X And a.Y = b.Y) Or (b.X = c.X And b.Y = c.Y) Or (c.X = a.X And c.Y = a.Y) Then
            If c.X = a.X And c.Y = a.Y Then
                Dim der As New Point
                der.X = (a.X + b.X) / 2
                der.Y = (a.Y + b.Y) / 2
                Console.WriteLine("Coinciden")
                Return der
            End If
            Return Nothing
        End If
        ' An arithmetic error from here on jumps to L0 and returns Nothing.
        On Error GoTo L0
        Dim x11, y11, x21, y21, x31, y31, x32, y32, nx, ny As Double
        Dim x22, y22, ox, oy As Double
        Dim nCenter As New Point

        ' (x11, y11) and (x22, y22) are the midpoints of ab and bc. (x31, y31) and (x32, y32) are
        ' half of each segment turned 90 degrees, giving the bisector directions.
        x11 = (a.X + b.X) / 2
        y11 = (a.Y + b.Y) / 2
        x21 = b.X
        y21 = b.Y
        x22 = (c.X + b.X) / 2
        y22 = (c.Y + b.Y) / 2
        x31 = (y21 - y11)
        y31 = -(x21 - x11)
        x32 = (y21 - y22)
        y32 = -(x21 - x22)
        ' x31 is 0 when a and b share a Y, so the ab bisector is the vertical line x = x11. If
        ' both are vertical, all three points lie on one horizontal line.
        If x31 = 0 Then
            If x32 = 0 Then
                Return Nothing
            Else
                nCenter.X = (x11)
                nx = y32 / x32
                ny = y22 - (nx * (x22))
                nCenter.Y = (nx * nCenter.X) + ny
            End If
        Else
            ' This is the mirror case: bc is horizontal, so its bisector is x = x22 and only ab
            ' needs a slope.
            If x32 = 0 Then
                nCenter.X = x22
                ox = y31 / x31
                oy = y11 - (ox * x11)
                nCenter.Y = (ox * nCenter.X) + oy
            Else
                ox = y31 / x31
                oy = y11 - (ox * x11)
                nx = y32 / x32
                ny = y22 - (nx * x22)
                ' Equal slopes mean parallel bisectors, which means collinear points with no
                ' crossing.
                If ox = nx Then
                    Return Nothing
                End If
                ' This solves y = ox·x + oy together with y = nx·x + ny.
                nCenter.X = (ny - oy) / (ox - nx)
                nCenter.Y = (ox * nCenter.X) + oy
            End If
        End If

        Return nCenter
' Falling into L0 leaves the function's default value, Nothing.
L0:
    End Function
    ''' <summary>
    ''' Splits all polygons of ColSujetos together and reads back the engine's complementary
    ''' polygon. That polygon is then split and rebuilt alone, and every polygon read out is merged
    ''' as parts of one Polygon. The list is indexed from zero, so its first item sets the offset.
    ''' Failures return Nothing after a message box or ShowInfo.
    ''' </summary>
    Public Function GetPoligonoExterno(ColSujetos As Collection(Of Polygon), Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Polygon
        Dim TramifT As Tramifica
        Dim piy As Integer
        Dim pix As Integer
        Dim pam(1) As Integer
        Dim pxo(100) As Double
        Dim pyo(100) As Double
        Dim cod As Integer
        Dim SegT As Polygon
        Dim SegE As Polygon
        GetPoligonoExterno = Nothing
        Try
            TramifT = New Tramifica
            TramifT.Precision = precision
            TramifT.XOffset = Math.Round(ColSujetos(0).Extent.center.X)
            TramifT.YOffset = Math.Round(ColSujetos(0).Extent.center.Y)
            TramifT.TolLineas = Tolerancia
            TramifT.TolPuntos = Tolerancia
            TramifT.TolRedondeo = 0
            TramifT.PrimeraLineaRigida = 0
            ' All subjects go in as group 1, unlike LineOper, which keeps its two shapes in
            ' separate groups.
            pam(0) = 0
            For Each SegT In ColSujetos
                PoliCreate2(SegT, pix, piy, pam, pxo, pyo)
                cod = TramifT.AddPoliLinea(1, pix, piy, pam(0), pxo(0), pyo(0))
            Next SegT

            cod = TramifT.EjecutaTramificacion()
            If cod <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                GoTo L1
            End If
            ' The order used throughout is add, EjecutaTramificacion, ConstruyePoligonos, then
            ' read results.
            cod = TramifT.ConstruyePoligonos(1)
            If cod <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                GoTo L1
            End If
            ' The counts carry the arrays' upper bounds as room. On trBufferInsuficiente they
            ' return the sizes needed, arrays that are too small are regrown with one spare slot,
            ' and the call is repeated once.
            pix = UBound(pam)
            piy = UBound(pxo)
            cod = TramifT.GetPoligonoComplementario(pix, piy, pam(0), pxo(0), pyo(0))
            If cod = RetornosTramificador.trBufferInsuficiente Then
                If pix > UBound(pam) Then
                    ReDim pam(pix + 1)
                End If
                If piy > UBound(pxo) Then
                    ReDim pxo(piy + 1)
                    ReDim pyo(piy + 1)
                End If
                cod = TramifT.GetPoligonoComplementario(pix, piy, pam(0), pxo(0), pyo(0))
            End If
            If cod <> 1 Then
                MessageBox.Show("Error: recuperando polígono")
                GoTo L1
            End If
            ' Clear empties the engine so the complementary polygon is processed by itself. Its
            ' data is still in pam, pxo and pyo, with counts pix and piy from the read above.
            TramifT.Clear()
            cod = TramifT.AddPoliLinea(1, pix, piy, pam(0), pxo(0), pyo(0))

            cod = TramifT.EjecutaTramificacion()
            If cod <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede arreglar polígono")
                GoTo L1
            End If
            cod = TramifT.ConstruyePoligonos(1)
            If cod <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                GoTo L1
            End If
            ' Resetting to Nothing makes the first polygon read become the result, with later ones
            ' merged into it.
            GetPoligonoExterno = Nothing

            ' Any code other than 1 ends the loop, and whatever has been merged so far is
            ' returned; a second buffer shortage also ends it.
            While cod = 1
                pix = UBound(pam)
                piy = UBound(pxo)
                cod = TramifT.GetPoligono(pix, piy, pam(0), pxo(0), pyo(0))
                If cod = RetornosTramificador.trBufferInsuficiente Then
                    If pix > UBound(pam) Then
                        ReDim pam(pix + 1)
                    End If
                    If piy > UBound(pxo) Then
                        ReDim pxo(piy + 1)
                        ReDim pyo(piy + 1)
                    End If
                    cod = TramifT.GetPoligono(pix, piy, pam(0), pxo(0), pyo(0))
                End If
                If cod = 1 Then
                    SegE = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, pix, piy, pam, pxo, pyo)
                    ' The parts of each further polygon are appended to the first, giving one
                    ' multi-part Polygon.
                    If GetPoligonoExterno Is Nothing Then
                        GetPoligonoExterno = SegE
                    Else
                        For Each plgn As Points In SegE.Parts
                            GetPoligonoExterno.Parts.Add(plgn)
                        Next
                    End If

                End If
            End While

        Catch ex As Exception
            GetPoligonoExterno = Nothing
            ShowInfo("GetPoligonoExterno " + ex.Message)
        End Try
' Early failures jump here with the result still Nothing.
L1:
    End Function
    ''' <summary>
    ''' Same pipeline for a Visual Basic Collection, which is indexed from one, so ColSujetos(1)
    ''' sets the offset and the items are used late-bound.
    ''' </summary>
    Public Function GetPoligonoExterno(ColSujetos As Collection, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Polygon
        Dim TramifT As Tramifica
        Dim piy As Integer
        Dim pix As Integer
        Dim pam(1) As Integer
        Dim pxo(100) As Double
        Dim pyo(100) As Double
        Dim cod As Integer
        Dim SegT As Object
        Dim SegE As Polygon
        GetPoligonoExterno = Nothing
        Try
            TramifT = New Tramifica
            TramifT.Precision = precision
            TramifT.XOffset = Math.Round(ColSujetos(1).Extent.center.X)
            TramifT.YOffset = Math.Round(ColSujetos(1).Extent.center.Y)
            TramifT.TolLineas = Tolerancia
            TramifT.TolPuntos = Tolerancia
            TramifT.TolRedondeo = 0
            TramifT.PrimeraLineaRigida = 0
            pam(0) = 0
            For Each SegT In ColSujetos
                PoliCreate2(SegT, pix, piy, pam, pxo, pyo)
                cod = TramifT.AddPoliLinea(1, pix, piy, pam(0), pxo(0), pyo(0))
            Next SegT

            cod = TramifT.EjecutaTramificacion()
            If cod <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                GoTo L1
            End If
            cod = TramifT.ConstruyePoligonos(1)
            If cod <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                GoTo L1
            End If
            pix = UBound(pam)
            piy = UBound(pxo)
            cod = TramifT.GetPoligonoComplementario(pix, piy, pam(0), pxo(0), pyo(0))
            If cod = RetornosTramificador.trBufferInsuficiente Then
                If pix > UBound(pam) Then
                    ReDim pam(pix + 1)
                End If
                If piy > UBound(pxo) Then
                    ReDim pxo(piy + 1)
                    ReDim pyo(piy + 1)
                End If
                cod = TramifT.GetPoligonoComplementario(pix, piy, pam(0), pxo(0), pyo(0))
            End If
            If cod <> 1 Then
                MessageBox.Show("Error: recuperando polígono")
                GoTo L1
            End If
            TramifT.Clear()
            cod = TramifT.AddPoliLinea(1, pix, piy, pam(0), pxo(0), pyo(0))

            cod = TramifT.EjecutaTramificacion()
            If cod <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede arreglar polígono")
                GoTo L1
            End If
            cod = TramifT.ConstruyePoligonos(1)
            If cod <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                GoTo L1
            End If
            GetPoligonoExterno = Nothing
            While cod = 1
                pix = UBound(pam)
                piy = UBound(pxo)
                cod = TramifT.GetPoligono(pix, piy, pam(0), pxo(0), pyo(0))
                If cod = RetornosTramificador.trBufferInsuficiente Then
                    If pix > UBound(pam) Then
                        ReDim pam(pix + 1)
                    End If
                    If piy > UBound(pxo) Then
                        ReDim pxo(piy + 1)
                        ReDim pyo(piy + 1)
                    End If
                    cod = TramifT.GetPoligono(pix, piy, pam(0), pxo(0), pyo(0))
                End If
                If cod = 1 Then
                    SegE = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, pix, piy, pam, pxo, pyo)
                    If GetPoligonoExterno Is Nothing Then
                        GetPoligonoExterno = SegE
                    Else
                        For Each plgn As Points In SegE.Parts
                            GetPoligonoExterno.Parts.Add(plgn)
                        Next
                    End If
                End If
            End While
        Catch ex As Exception
            GetPoligonoExterno = Nothing
            ShowInfo("GetPoligonoExterno " + ex.Message)
        End Try
L1:
    End Function
    ''' <summary>
    ''' Runs the same split, complement and rebuild sequence as GetPoligonoExterno, but returns each
    ''' resulting polygon as its own item in a new Collection. A runtime error or a failing engine
    ''' code returns Nothing through ShowInfo.
    ''' </summary>
    Public Function GetColPoligonosExternos(ColSujetos As Collection, Optional ByVal Tolerancia As Double = 0.0099, Optional ByVal precision As Double = 0.00005) As Collection
        On Error GoTo L0
        Dim TramifT As Tramifica
        Dim piy As Integer
        Dim pix As Integer
        Dim pam() As Integer
        Dim pxo() As Double
        Dim pyo() As Double
        Dim cod As Integer
        Dim SegT As Object
        Dim SegE As Polygon
        Dim ColPols As Collection
        TramifT = New Tramifica
        TramifT.Precision = precision
        TramifT.XOffset = Math.Round(ColSujetos(1).Extent.center.X)
        TramifT.YOffset = Math.Round(ColSujetos(1).Extent.center.y)
        TramifT.TolLineas = Tolerancia
        TramifT.TolPuntos = Tolerancia
        TramifT.TolRedondeo = 0
        TramifT.PrimeraLineaRigida = 0
        ReDim pam(1)
        pam(0) = 0

        ReDim pxo(100)

        ReDim pyo(100)

        For Each SegT In ColSujetos
            PoliCreate2(SegT, pix, piy, pam, pxo, pyo)
            cod = TramifT.AddPoliLinea(1, pix, piy, pam(0), pxo(0), pyo(0))
        Next SegT

        cod = TramifT.EjecutaTramificacion()
        If cod <> 1 Then
            MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
            GoTo L1
        End If
        cod = TramifT.ConstruyePoligonos(1)
        If cod <> 1 Then
            MessageBox.Show("ERROR: construyendo polígonos ")
            GoTo L1
        End If
        pix = UBound(pam)
        piy = UBound(pxo)
        cod = TramifT.GetPoligonoComplementario(pix, piy, pam(0), pxo(0), pyo(0))
        If cod = RetornosTramificador.trBufferInsuficiente Then
            If pix > UBound(pam) Then
                ReDim pam(pix + 1)
            End If
            If piy > UBound(pxo) Then
                ReDim pxo(piy + 1)
                ReDim pyo(piy + 1)
            End If
            cod = TramifT.GetPoligonoComplementario(pix, piy, pam(0), pxo(0), pyo(0))
        End If
        If cod <> 1 Then
            MessageBox.Show("Error: recuperando polígono")
            GoTo L1
        End If
        TramifT.Clear()
        cod = TramifT.AddPoliLinea(1, pix, piy, pam(0), pxo(0), pyo(0))

        cod = TramifT.EjecutaTramificacion()
        If cod <> 1 Then
            MessageBox.Show("ERROR de programa al tramificar. No se puede arreglar polígono")
            GoTo L1
        End If
        cod = TramifT.ConstruyePoligonos(1)
        If cod <> 1 Then
            MessageBox.Show("ERROR: construyendo polígonos ")
            GoTo L1
        End If
        ColPols = New Collection

        ' Each polygon read becomes one collection item; any code other than 1 stops the loop.
        While cod = 1
            pix = UBound(pam)
            piy = UBound(pxo)
            cod = TramifT.GetPoligono(pix, piy, pam(0), pxo(0), pyo(0))
            If cod = RetornosTramificador.trBufferInsuficiente Then
                If pix > UBound(pam) Then
                    ReDim pam(pix + 1)
                End If
                If piy > UBound(pxo) Then
                    ReDim pxo(piy + 1)
                    ReDim pyo(piy + 1)
                End If
                cod = TramifT.GetPoligono(pix, piy, pam(0), pxo(0), pyo(0))
            End If
            If cod = 1 Then
                SegE = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, pix, piy, pam, pxo, pyo)
                ColPols.Add(SegE, "", "")
            End If
        End While
        Return ColPols

L1:
' Both labels share the failure exit; normal completion has already returned ColPols above.
L0:
        GetColPoligonosExternos = Nothing
        ShowInfo("GetColPoligonosExternos ")
    End Function

End Module
