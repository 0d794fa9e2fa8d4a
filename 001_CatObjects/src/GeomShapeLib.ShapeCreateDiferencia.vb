Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms


Partial Public Module GeomShapeLib

    ''' <summary>
    ''' Returns True unless the boxes lie apart by more than Tolerancia on some axis. It accepts a
    ''' Point, a Rectangle, or any object with an Extent. Nothing for either shape gives False. Any
    ''' other failure gives True, so an error never excludes a pair.
    ''' </summary>
    Public Function ShapeBoxOverlap(Shape1 As Object, Shape2 As Object, Optional Tolerancia As Double = 0) As Object
        Dim Extent1 As Rectangle
        Dim Extent2 As Rectangle

        ' devuelve TRUE si los cuadrados de las shapes se solapan
        Try
            ShapeBoxOverlap = True

            If Shape1 Is Nothing Or Shape2 Is Nothing Then ShapeBoxOverlap = False : Exit Function

            ' A point becomes a zero-size box at its own coordinates.
            If TypeOf Shape1 Is Point Then
                Extent1 = New Rectangle
                Extent1.Right = Shape1.X
                Extent1.Left = Shape1.X
                Extent1.Top = Shape1.Y
                Extent1.Bottom = Shape1.Y
            ElseIf TypeOf Shape1 Is Rectangle Then
                Extent1 = Shape1
            Else
                Extent1 = Shape1.Extent
            End If
            If TypeOf Shape2 Is Point Then
                Extent2 = New Rectangle
                Extent2.Right = Shape2.X
                Extent2.Left = Shape2.X
                Extent2.Top = Shape2.Y
                Extent2.Bottom = Shape2.Y
            ElseIf TypeOf Shape2 Is Rectangle Then
                Extent2 = Shape2
            Else
                Extent2 = Shape2.Extent
            End If
            ' Top is the larger Y here. Example: Extent1.Bottom = 10 and Extent2.Top = 9.5 with
            ' Tolerancia 1 still overlap, since 10 is not above 10.5.
            If Extent1.Bottom > Extent2.Top + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            If Extent2.Bottom > Extent1.Top + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            If Extent1.Left > Extent2.Right + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            If Extent2.Left > Extent1.Right + Tolerancia Then ShapeBoxOverlap = False : Exit Function
            ShapeBoxOverlap = True
        Catch ex As Exception
            ShapeBoxOverlap = True
        End Try
    End Function

    ''' <summary>
    ''' Copies every ring into a Line part and closes any ring whose ends are more than 1e-7 apart
    ''' by repeating its first point. Nothing gives Nothing. Each part needs at least one point.
    ''' </summary>
    Public Function PoliAsLine(Poly As Polygon) As Line

        If Poly Is Nothing Then PoliAsLine = Nothing : Exit Function

        PoliAsLine = New Line
        Dim partids As Integer
        Dim lPart As Points, pto As Point
        For partids = 0 To Poly.Parts.Count - 1
            lPart = New Points
            For Each pto In Poly.Parts.Item(partids)
                lPart.Add(pto)
            Next
            If lPart.Item(0).DistanceTo(lPart.Item(lPart.Count - 1)) > 0.0000001 Then
                pto = lPart.Item(0)
                lPart.Add(pto)
            End If
            PoliAsLine.Parts.Add(lPart)
        Next partids
    End Function

    Public Function LineAsPoli(Line As Line) As Polygon
        If Line Is Nothing Then LineAsPoli = Nothing : Exit Function

        LineAsPoli = New Polygon
        Dim idparte As Integer, lPart As Points, pto1 As Point, pto2 As Point
        For idparte = 0 To Line.Parts.Count - 1
            lPart = New Points(Line.Parts.Item(idparte))
            pto1 = lPart.Item(0)
            pto2 = lPart.Item(lPart.Count - 1)
            ' Closing here uses exact coordinate comparison, unlike the 1e-7 distance in
            ' PoliAsLine.
            If pto1.X <> pto2.X Or pto1.Y <> pto2.Y Then
                lPart.Add(pto1)
            End If
            LineAsPoli.Parts.Add(lPart)
        Next idparte

    End Function

    ''' <summary>
    ''' Returns True when the splitter finds the two outlines crossing. The outlines are given as
    ''' part offsets and coordinate arrays, and are added as sources 1 and 2. Any exception gives
    ''' False and is logged, whereas ShapeBoxOverlap answers True on error.
    ''' </summary>
    Public Function ShapeHayCorte(NumPartes1 As Integer, NumPuntos1 As Integer, Partes1() As Integer, X1() As Double, Y1() As Double _
    , NumPartes2 As Integer, NumPuntos2 As Integer, Partes2() As Integer, X2() As Double, Y2() As Double _
    , Tolerancia As Double, Precision As Double) As Boolean

        'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto Tramo. Clic aquí para obtener más información.
        Dim lTramificador As CatObjects.Tramificador.Tramifica = Nothing
        Try
            lTramificador = New CatObjects.Tramificador.Tramifica
            lTramificador.Precision = Precision
            lTramificador.TolPuntos = Tolerancia
            lTramificador.TolLineas = Tolerancia
            lTramificador.TolRedondeo = 0
            ' The offsets are the first vertex of the first shape rounded to whole numbers, so X1
            ' and Y1 need at least one element.
            lTramificador.XOffset = Math.Round(X1(0))
            lTramificador.YOffset = Math.Round(Y1(0))

            Dim ret As Integer
            'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador.AddPoliLinea(). Clic aquí para obtener más información.
            ret = lTramificador.AddPoliLinea(1, NumPartes1, NumPuntos1, Partes1(0), X1(0), Y1(0))
            'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador.AddPoliLinea(). Clic aquí para obtener más información.
            ret = lTramificador.AddPoliLinea(2, NumPartes2, NumPuntos2, Partes2(0), X2(0), Y2(0))
            'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador.EjecutaTramificacion(). Clic aquí para obtener más información.
            ret = lTramificador.EjecutaTramificacion()

            ' PuntosX, PuntosY and quienX are used from index 1 up to numcortes, and index 0 stays
            ' unused. When full, they grow by ReDim Preserve to numcortes + 5.
            Dim numcortes As Integer
            Dim PuntosX(10) As Double, PuntosY(10) As Double
            Dim quienX(10) As Integer
            Dim pelx As Integer, pely As Integer, pel As Integer
            'UPGRADE_WARNING: El límite inferior de la matriz index ahora es 0; vea 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-AD9E-479D-AFA9-DC96F3D351B2"'
            Dim index(5) As Integer
            Dim Ex(100) As Double, Ey(100) As Double
            Dim tipo As Integer
            Do While ret = 1
                ' pelx and pely go in as the upper bounds of index and Ex, which is the room the
                ' splitter may fill.
                pelx = UBound(index, 0)
                pely = UBound(Ex, 0)
                'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador.GetTramo(). Clic aquí para obtener más información.
                ret = lTramificador.GetTramo(tipo, pelx, pely, index(0), Ex(0), Ey(0))
                ' -3000 means the buffers were too small. Arrays whose bounds are exceeded by the
                ' returned counts are regrown without keeping their contents, and the call is
                ' repeated once. A second -3000 ends the loop with False.
                If ret = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If pelx > UBound(index, 0) Then ReDim index(pelx + 1)
                    If pely > UBound(Ex, 0) Then ReDim Ex(pely + 1) : ReDim Ey(pely + 1)
                    'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador.GetTramo(). Clic aquí para obtener más información.
                    ret = lTramificador.GetTramo(tipo, pelx, pely, index(0), Ex(0), Ey(0))
                End If
                If ret = 1 Then
                    ' Kind 3 ends the search at once with True. Other kinds are matched through
                    ' the end points of their segments below.
                    If tipo = 3 Then
                        ShapeHayCorte = True
                        'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador.Clear(). Clic aquí para obtener más información.
                        lTramificador.Clear()
                        'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador. Clic aquí para obtener más información.
                        lTramificador = Nothing
                        Exit Function
                    Else 'es corte
                        Dim istiene As Boolean
                        istiene = False
                        Dim j As Integer
                        For j = 1 To numcortes
                            If Ex(0) = PuntosX(j) And Ey(0) = PuntosY(j) Then
                                ' A point already stored with a kind that adds up to 3 with the
                                ' current kind counts as a crossing. A point seen again with any
                                ' other kind is only marked as present and is not stored twice.
                                ' Coordinates are compared exactly, with no tolerance.
                                If quienX(j) + tipo = 3 Then
                                    ShapeHayCorte = True
                                    'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador.Clear(). Clic aquí para obtener más información.
                                    lTramificador.Clear()
                                    'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador. Clic aquí para obtener más información.
                                    lTramificador = Nothing
                                    Exit Function
                                End If
                                istiene = True
                            End If
                        Next
                        If Not istiene Then
                            numcortes = numcortes + 1
                            If numcortes > UBound(PuntosX, 0) Then
                                ReDim Preserve PuntosX(numcortes + 5)
                                ReDim Preserve PuntosY(numcortes + 5)
                                ReDim Preserve quienX(numcortes + 5)
                            End If
                            PuntosX(numcortes) = Ex(0)
                            PuntosY(numcortes) = Ey(0)
                            quienX(numcortes) = tipo
                        End If

                        istiene = False
                        ' pely - 1 is taken as the index of the segment's last point, so both ends
                        ' of every segment are recorded.
                        pel = pely - 1
                        For j = 1 To numcortes
                            If Ex(pel) = PuntosX(j) And Ey(pel) = PuntosY(j) Then
                                If quienX(j) + tipo = 3 Then
                                    ShapeHayCorte = True
                                    'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador.Clear(). Clic aquí para obtener más información.
                                    lTramificador.Clear()
                                    'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador. Clic aquí para obtener más información.
                                    lTramificador = Nothing
                                    Exit Function
                                End If
                                istiene = True
                            End If
                        Next
                        If Not istiene Then
                            numcortes = numcortes + 1
                            If numcortes > UBound(PuntosX, 0) Then
                                ReDim Preserve PuntosX(numcortes + 5)
                                ReDim Preserve PuntosY(numcortes + 5)
                                ReDim Preserve quienX(numcortes + 5)
                            End If
                            PuntosX(numcortes) = Ex(pel)
                            PuntosY(numcortes) = Ey(pel)
                            quienX(numcortes) = tipo
                        End If

                    End If
                End If
            Loop
            ShapeHayCorte = False
            'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador.Clear(). Clic aquí para obtener más información.
            lTramificador.Clear()
            'UPGRADE_ISSUE: No se pudo resolver la referencia predeterminada de la propiedad del objeto lTramificador. Clic aquí para obtener más información.
            lTramificador = Nothing
        Catch ex As Exception
            If Not lTramificador Is Nothing Then
                lTramificador = Nothing
            End If
            ShapeHayCorte = False
            Call modTrazas.ShowInfo("geomShapeLib.ShapeHayCorte " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when CentroideRapidoXY or the arrays fail.
    ''' </summary>
    Public ReadOnly Property CentroideRapido(Numpartes As Integer, Numpuntos As Integer, Partes() As Integer, X() As Double, Y() As Double, Tolerancia As Double) As Point
        Get
            Dim CentroX As Double, CentroY As Double
            Try
                CentroideRapidoXY(Numpartes, Numpuntos, Partes, X, Y, CentroX, CentroY, Tolerancia)

                Dim p As New Point
                p.X = CentroX
                p.Y = CentroY

                CentroideRapido = p

            Catch ex As Exception
                CentroideRapido = Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Reads the arrays from the polygon's Parts. A Nothing polygon also gives Nothing.
    ''' </summary>
    Public ReadOnly Property CentroideRapido(tmppol As Polygon, Tolerancia As Double) As Point
        Get
            Dim CentroX As Double, CentroY As Double
            Dim Numpartes As Integer, Numpuntos As Integer, Partes() As Integer, X() As Double, Y() As Double
            Try
                Numpartes = tmppol.Parts.NumPartes
                Numpuntos = tmppol.Parts.NumPuntos
                Partes = tmppol.Parts.Partes
                X = tmppol.Parts.X
                Y = tmppol.Parts.Y

                CentroideRapidoXY(Numpartes, Numpuntos, Partes, X, Y, CentroX, CentroY, Tolerancia)

                Dim p As New Point
                p.X = CentroX
                p.Y = CentroY

                CentroideRapido = p

            Catch ex As Exception
                CentroideRapido = Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Builds the closed five-point ring Left-Bottom, Left-Top, Right-Top, Right-Bottom,
    ''' Left-Bottom. CalculaArea measures this ring as positive.
    ''' </summary>
    Public Function ExtentAsPolygon(lExtent As Rectangle) As Polygon

        ExtentAsPolygon = New Polygon
        Dim Puntos As New Points, Punto As New Point
        Punto.X = lExtent.Left
        Punto.Y = lExtent.Bottom
        Puntos.Add(Punto)
        Punto.Y = lExtent.Top
        Puntos.Add(Punto)
        Punto.X = lExtent.Right
        Puntos.Add(Punto)
        Punto.Y = lExtent.Bottom
        Puntos.Add(Punto)
        Punto.X = lExtent.Left
        Puntos.Add(Punto)
        ExtentAsPolygon.Parts.Add(Puntos)

    End Function


    ' función para crear shapes desde cod C#
    Public Function ShapeCreate(TipoShape As ShapeTypeConstants, numPoints As Integer, numParts As Integer, PartOffsets() As Integer _
                                , ByVal points() As Point) As Object

        ' Part j spans points(PartOffsets(j)) through points(PartOffsets(j+1) - 1), and the last
        ' part runs through points(numPoints - 1). Any runtime error shows a message and returns
        ' Nothing.
        On Error GoTo ErrorHandler
        Dim j As Integer, numpts As Integer
        Dim lPart As Points, lPoint As Point, i As Integer
        Dim lShapeList As New Collection
        ShapeCreate = Nothing
        'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto lPoint. Clic aquí para obtener más información.
        lPoint = New Point

        Dim tipo As Integer
        If TipoShape = ShapeTypeConstants.moShapeTypePolygon Then
            tipo = 1
            ShapeCreate = New Polygon
        Else
            tipo = 0
            ShapeCreate = New Line
        End If

        Dim xx As String
        ' Reading points(0) sends an empty or Nothing array to ErrorHandler before any part is
        ' built.
        xx = points(0).X
        xx = points(0).Y

        For j = 0 To numParts - 1
            lPart = New Points
            If j < numParts - 1 Then
                numpts = PartOffsets(j + 1) - 1
            Else
                numpts = numPoints - 1
            End If
            ' The last index used must stay below UBound(points). PoliCreate sizes points to its
            ' first count plus one, which leaves that margin. Otherwise a message is shown and the
            ' part stays empty, so it is dropped below.
            If numpts < UBound(points, 0) Then
                For i = PartOffsets(j) To numpts
                    lPoint.X = points(i).X
                    lPoint.Y = points(i).Y
                    lPart.Add(lPoint)
                Next i
            Else
                MessageBox.Show("ERROR: de programa: " & System.Environment.NewLine & "No se han dimensionado suficientes puntos para operación geomética" & System.Environment.NewLine & "numPoints = " & numPoints & ",   Dimension = " & UBound(points, 0), "ShapeLib.ShapeCreate", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            If tipo = 1 Then
                If lPart.Count > 0 Then
                    Dim pto As Point
                    pto = lPart.Item(0)
                    ' The 1e-20 limit closes any ring whose ends are not the same point.
                    If pto.DistanceTo(lPart.Item(lPart.Count - 1)) > 1.0E-20 Then
                        lPart.Add(pto)
                    End If
                End If
                ' A polygon part needs at least three points after closing, and a line part needs
                ' two.
                If lPart.Count > 2 Then
                    'UPGRADE: Los valores de los parámetros opcionales de "Add" esperan un literal. Clic aquí para obtener más información.
                    If CalculaArea(lPart) > 0 Then
                        ShapeCreate.Parts.Add(lPart)
                    Else
                        'UPGRADE_WARNING: Es posible que el objeto lShapeList.Add ya tenga un punto predeterminado. Dé un valor explícito a la propiedad al pasar parámetros ByRef. Clic aquí para obtener más información.
                        lShapeList.Add(lPart)
                    End If
                End If
            Else ' es un Line
                If lPart.Count > 1 Then ShapeCreate.Parts.Add(lPart)
            End If
        Next

        If tipo = 1 Then
            If lShapeList.Count > 0 Then
                For Each lPart In lShapeList
                    ShapeCreate.Parts.Add(lPart)
                Next
            End If

        End If

        Exit Function
ErrorHandler:
        MessageBox.Show("Error en ShapeCreate")
        ShapeCreate = Nothing
    End Function

    ''' <summary>
    ''' Totals the points of all parts, closing points included. Shape is late bound and must expose
    ''' parts.
    ''' </summary>
    Public Function GetNumPuntos(Shape As Object) As Integer
        GetNumPuntos = 0

        Dim Parte As Points
        Dim Parts As Parts
        Parts = Shape.parts
        For Each Parte In Parts
            GetNumPuntos = GetNumPuntos + Parte.Count
        Next
    End Function


    ' funcion para crear las estructuras puntos, partes, número puntos, etc. partiendo de una shape
    ' es MUY importante que todas estas funciones sean iguales que las de C# de geomshape
    ' se llama polycreate xq selabiza que sólo puede ser de ese tipo
    Public Function PoliCreate(Shape As Object, ByRef numPoints As Integer, ByRef numParts As Integer, ByRef PartOffsets() As Integer _
                                , ByRef points() As Point) As Object

        On Error GoTo ErrorHandler
        Dim Parts As Parts
        Dim part As Points
        Dim j As Integer
        Dim pto As Point
        Dim lTipo As Integer
        Parts = Shape.Parts
        If TypeOf Shape Is Polygon Then
            lTipo = 1
        Else
            lTipo = 0
        End If
        numParts = Parts.Count
        ' A negative Count is replaced by counting the parts through enumeration.
        If numParts < 0 Then
            numParts = 0
            For Each part In Parts
                numParts = numParts + 1
            Next
        End If
        ' This first count reserves one extra slot per polygon ring for a closing point, and both
        ' arrays then get two slots more.
        numPoints = 0
        For Each part In Parts
            numPoints = numPoints + part.Count + lTipo
        Next

        'UPGRADE_WARNING: El límite inferior de la matriz PartOffsets cambió de 1 a 0. Haga clic aquí para obtener más información.
        ReDim PartOffsets(numParts + 1)
        'UPGRADE_WARNING: El límite inferior de la matriz points cambió de 1 a 0. Haga clic aquí para obtener más información.
        ReDim points(numPoints + 1)

        Dim contador As Integer
        contador = 0
        j = 0
        For Each part In Parts
            ' PartOffsets(j) is the index in points of the first point of part j.
            PartOffsets(j) = contador
            For Each pto In part
                'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto points(contador). Clic aquí para obtener más información.
                points(contador) = New Point
                'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto points(contador). Clic aquí para obtener más información.
                points(contador).X = pto.X
                'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto points(contador). Clic aquí para obtener más información.
                points(contador).Y = pto.Y
                contador = contador + 1
            Next
            If lTipo = 1 Then
                pto = part.Item(0)
                'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto points(contador). Clic aquí para obtener más información.
                If pto.X <> points(contador - 1).X Or pto.Y <> points(contador - 1).Y Then
                    'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto points(contador). Clic aquí para obtener más información.
                    points(contador) = New Point
                    'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto points(contador). Clic aquí para obtener más información.
                    points(contador).X = pto.X
                    'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto points(contador). Clic aquí para obtener más información.
                    points(contador).Y = pto.Y
                    contador = contador + 1
                End If
            End If
            j = j + 1
        Next

        ' numPoints ends as the number of points actually written, which can be below the first
        ' count.
        numPoints = contador

        ' Returns 0 on success, and -2998 after any error, which also shows a message.
        PoliCreate = 0
        Exit Function
ErrorHandler:
        MessageBox.Show("Error en PoliCreate")
        Return -2998
    End Function

    ''' <summary>
    ''' Signed area of one ring by the trapezoid rule. Rings listed clockwise with Y pointing up
    ''' come out positive, e.g. (0,0),(0,1),(1,1),(1,0),(0,0) gives 1 and the reverse order gives
    ''' -1. A part with no points gives 0.
    ''' </summary>
    Private Function CalculaArea(ByVal Part As Points) As Double
        Dim anyo As Double
        Dim XFirst As Double
        Dim XSecond As Double
        Dim YFirst As Double
        Dim YSecond As Double
        Dim Area As Double

        Area = 0
        If Part.Count < 1 Then
            Exit Function
        End If

        anyo = Part.Item(0).Y * 2
        Dim i As Integer
        Dim pto As Point
        For i = 0 To Part.Count - 1
            pto = Part.Item(i)
            XFirst = pto.X
            YFirst = pto.Y
            ' The last point pairs with the first, so an open ring is closed implicitly and an
            ' already closed ring only adds a zero-length edge.
            If i = Part.Count - 1 Then
                pto = Part.Item(0)
            Else
                pto = Part.Item(i + 1)
            End If
            XSecond = pto.X
            YSecond = pto.Y
            ' Subtracting twice the first Y from each edge's Y sum keeps the products small
            ' without changing the result, because the X steps of a ring that wraps back to its
            ' first point add up to zero.
            Area = Area + ((YSecond + YFirst - anyo) * (XSecond - XFirst)) / 2
        Next
        CalculaArea = Area
    End Function

    ''' <summary>
    ''' Returns a Collection of the pieces kept from splitting Sujeto against ClipPol, which can be
    ''' empty. A failed split or build shows a message and returns Nothing. An exception returns
    ''' Nothing and is logged.
    ''' </summary>
    Public Function DiferenciaPoligonos(Sujeto As Polygon, ClipPol As Polygon, Tolerancia As Double) As Collection
        Dim lTramificador As CatObjects.Tramificador.Tramifica = Nothing
        Try
            lTramificador = New CatObjects.Tramificador.Tramifica
            lTramificador.Precision = 0.00005
            ' The offsets are the centre of the subject's extent rounded to whole numbers.
            lTramificador.XOffset = Math.Round(Sujeto.Extent.center.X)
            lTramificador.YOffset = Math.Round(Sujeto.Extent.center.Y)
            ' The subject is added with tolerances capped just under 0.01 as source 3. The clip is
            ' added after the reassignment below, with Tolerancia as given, as source 1.
            If Tolerancia > 0.01 Then
                lTramificador.TolLineas = 0.009
                lTramificador.TolPuntos = 0.0099
            Else
                lTramificador.TolLineas = Tolerancia
                lTramificador.TolPuntos = Tolerancia
            End If
            lTramificador.TolRedondeo = 0
            Dim ret As Integer
            Dim nPartes As Integer, npuntos As Integer, fuente As Integer
            Dim tmppartesX(1) As Integer
            tmppartesX(0) = 0
            Dim tmpX(100) As Double
            Dim tmpY(100) As Double

            PoliCreate2(Sujeto, nPartes, npuntos, tmppartesX, tmpX, tmpY)


            ' tramificamos sujeto y clip

            'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto lTramificador.AddPoliLinea(). Clic aquí para obtener más información.
            ret = lTramificador.AddPoliLinea(3, nPartes, npuntos, tmppartesX(0), tmpX(0), tmpY(0))
            lTramificador.TolLineas = Tolerancia
            lTramificador.TolPuntos = Tolerancia
            PoliCreate2(ClipPol, nPartes, npuntos, tmppartesX, tmpX, tmpY)
            'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto lTramificador.AddPoliLinea(). Clic aquí para obtener más información.
            ret = lTramificador.AddPoliLinea(1, nPartes, npuntos, tmppartesX(0), tmpX(0), tmpY(0))
            'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto lTramificador.EjecutaTramificacion(). Clic aquí para obtener más información.
            ret = lTramificador.EjecutaTramificacion()

            If ret <> 1 Then
                MessageBox.Show("ERROR de programa al tramificar. No se puede dividir polígono")
                Return Nothing
            End If
            ' sacamos la polilinea correcta
            nPartes = UBound(tmppartesX, 0)
            npuntos = UBound(tmpX, 0)
            'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto lTramificador.GetPolilinea(). Clic aquí para obtener más información.
            ret = lTramificador.GetPolilinea(fuente, nPartes, npuntos, tmppartesX(0), tmpX(0), tmpY(0))
            ' -3000 means the buffers were too small. They are regrown from the returned counts
            ' without keeping their contents, and the call is repeated once.
            If ret = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                ' no es una excepción, por tanto no cogemos con el try del llamador
                If nPartes > UBound(tmppartesX, 0) Then ReDim tmppartesX(nPartes + 1)
                If npuntos > UBound(tmpX, 0) Then ReDim tmpX(npuntos + 1) : ReDim tmpY(npuntos + 1)
                'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto lTramificador.GetPolilinea(). Clic aquí para obtener más información.
                ret = lTramificador.GetPolilinea(fuente, nPartes, npuntos, tmppartesX(0), tmpX(0), tmpY(0))
            End If
            Dim PolTram As Polygon
            If ret = 1 Then
                ' The split subject replaces Sujeto only when it has the same number of parts.
                ' Otherwise, or when the call fails, Sujeto itself is used.
                If nPartes = Sujeto.Parts.Count Then
                    PolTram = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, nPartes, npuntos, tmppartesX, tmpX, tmpY)
                Else
                    PolTram = Sujeto
                End If
            Else
                PolTram = Sujeto
            End If


            Dim nPartesSuj As Integer, npuntosSuj As Integer
            Dim partesSuj(1) As Integer
            partesSuj(0) = 0
            Dim xSuj(100) As Double
            Dim ySuj(100) As Double

            ' Subject and clip are flattened once here, so every piece below is tested against the
            ' same arrays.
            PoliCreate2(PolTram, nPartesSuj, npuntosSuj, partesSuj, xSuj, ySuj)


            ' sacamos la polilinea correcta
            Dim nPartesClip As Integer, npuntosClip As Integer
            Dim partesClip(1) As Integer
            partesClip(0) = 0
            Dim xClip(100) As Double
            Dim yClip(100) As Double
            PoliCreate2(ClipPol, nPartesClip, npuntosClip, partesClip, xClip, yClip)

            ' construimos
            ret = lTramificador.ConstruyePoligonos(1)
            If ret <> 1 Then
                MessageBox.Show("ERROR: construyendo polígonos ")
                Return Nothing
            End If

            Dim ListaNueva As New Collection
            ' The loop ends on the first return other than 1, including a repeated -3000, and
            ' keeps the pieces gathered so far.
            Do While ret = 1
                nPartes = UBound(tmppartesX, 0)
                npuntos = UBound(tmpX, 0)
                'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto lTramificador.GetPoligono(). Clic aquí para obtener más información.
                ret = lTramificador.GetPoligono(nPartes, npuntos, tmppartesX(0), tmpX(0), tmpY(0))
                If ret = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    ' no es una excepción, por tanto no cogemos con el try del llamador
                    If nPartes > UBound(tmppartesX, 0) Then ReDim tmppartesX(nPartes + 1)
                    If npuntos > UBound(tmpX, 0) Then ReDim tmpX(npuntos + 1) : ReDim tmpY(npuntos + 1)
                    'UPGRADE_WARNING: No se pudo resolver la propiedad predeterminada del objeto lTramificador.GetPoligono(). Clic aquí para obtener más información.
                    ret = lTramificador.GetPoligono(nPartes, npuntos, tmppartesX(0), tmpX(0), tmpY(0))
                End If
                If ret = 1 Then
                    Dim x As Double, y As Double, p As Point
                    CentroideRapidoXY(nPartes, npuntos, tmppartesX, tmpX, tmpY, x, y, Tolerancia * 2)
                    p = New Point
                    p.X = x
                    p.Y = y
                    Dim tini As Double
                    ' Point tests use the tolerance capped at 0.009, while the centroid above uses
                    ' twice the raw value.
                    If Tolerancia > 0.009 Then tini = 0.009 Else tini = Tolerancia
                    ' si es 1 pertenece al sujeto o al clip
                    ' si es -1 es el fondo de gota
                    Dim r1 As Integer
                    ' A piece is dropped when its centroid gives 1 against the subject or -1
                    ' against the clip. It is kept directly on -1 and 1, and otherwise judged by
                    ' its width and vertices below.
                    r1 = PuntoEnPoligono(nPartesSuj, npuntosSuj, partesSuj, xSuj, ySuj, x, y, tini)
                    If r1 = 1 Then ' es parte del sujeto
                        Continue Do
                    End If
                    Dim r2 As Integer
                    r2 = PuntoEnPoligono(nPartesClip, npuntosClip, partesClip, xClip, yClip, x, y, tini)
                    If r2 = -1 Then ' es fondo de gota
                        Continue Do
                    End If
                    If r1 = -1 And r2 = 1 Then
                        Dim ptmp As Polygon
                        ptmp = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, nPartes, npuntos, tmppartesX, tmpX, tmpY)
                        ListaNueva.Add(ptmp)
                        Continue Do
                    End If
                    ' si aún no hemos comprobado todos los puntos del poligono b, los comprobamos todos
                    Dim ptmp2 As Polygon
                    ptmp2 = ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, nPartes, npuntos, tmppartesX, tmpX, tmpY)
                    Dim centroa As Double
                    ' 4 * area / perimeter approximates the width of a thin piece. A square of
                    ' side s gives s, while a 10 by 0.005 strip gives 0.2 / 20.01, about 0.01.
                    ' That is below the 0.0135 threshold reached when tini is 0.009, so such a
                    ' strip is dropped.
                    centroa = 4 * ptmp2.Area / ptmp2.Perimeter
                    If centroa > tini * 1.5 Then ' no es un poligonillo
                        Dim todoNo As Boolean = True
                        Dim pt As Points
                        For Each pt In ptmp2.Parts
                            Dim p2 As Point
                            For Each p2 In pt
                                Dim res As Integer
                                ' vemos si es parte del sujeto
                                res = PuntoEnPoligono(nPartesSuj, npuntosSuj, partesSuj, xSuj, ySuj, p2.X, p2.Y, tini)
                                If res = 1 Then
                                    todoNo = False
                                    Exit For
                                End If
                                ' vemos si es parte del clip
                                res = PuntoEnPoligono(nPartesClip, npuntosClip, partesClip, xClip, yClip, p2.X, p2.Y, tini)
                                If res <> 1 Then ' no está fuera, ni dentro
                                    todoNo = False
                                    Exit For
                                End If
                            Next

                        Next
                        If todoNo Then
                            ListaNueva.Add(ptmp2)
                        End If
                    End If
                End If

            Loop

            Return ListaNueva
        Catch ex As Exception

            DiferenciaPoligonos = Nothing
            Call modTrazas.ShowInfo("DiferenciaPoligonos " & ex.Message)
            Exit Function
        Finally
            If lTramificador IsNot Nothing Then lTramificador = Nothing
        End Try
    End Function

End Module
