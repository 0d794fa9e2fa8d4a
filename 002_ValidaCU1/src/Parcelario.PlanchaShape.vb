' Replaces the shape of a node in the Parcelario hierarchy with a new polygon and redistributes
' its children's geometry to fit it, recursing down the tree. The outer rings of the old and new
' shapes are first rotated so they start at their topmost vertex. A first Tramificador pass over
' the old parent and child shapes yields internal boundary lines, which are filtered, snapped onto
' the new outline or extended, and fed with the new polygon into a second pass that builds
' polygons. Each polygon is matched to a child by centroid; orphan pieces are attached to a
' neighbour, and unmatched children carve their own pieces. Each piece then recurses into its
' child or becomes a new child; mvarShape, mvarHijos and the accumulated motivo are updated along
' the way, and success means motivo stayed empty.
Option Strict Off
Option Explicit On

Imports System.Math
Imports CatObjects

Partial Public Class Parcelario

    ' Planchado del shape que colga de la estructura jerárquica con un nuevo shape
    Public Function PlanchaShape(ByVal ShapeParcelaSDE As CatObjects.Polygon, ByRef motivo As String,
                Optional ByVal ToleranciaFiltro As Double = 0.02, Optional ByVal SnapNodos As Boolean = True, Optional ByVal SerGenerosos As Boolean = False) As Boolean
        ' Any exception, including the explicit ones thrown when a geometry call returns Nothing,
        ' is caught at the end and turned into a False result with a program-error message in
        ' motivo.
        Try
            Dim Punto As New CatObjects.Point
            Dim EsUrba As Boolean
            Dim cl As Double

            ' Leaf case: with no children, or for a parcel or municipio enclosure, the new polygon
            ' is taken as is and success is returned without touching any child geometry.
            If mvarHijos Is Nothing Or mvarTipo = declaresSDE.TiposObjetos.Parcela Or mvarTipo = declaresSDE.TiposObjetos.Encl_Municipio Then
                mvarShape = ShapeParcelaSDE
                PlanchaShape = True
                motivo = ""
                Exit Function
            End If

            Dim ParcelaHija As Parcelario, HijoPadre As Parcelario, i, j As Integer, SubParcContenidas As Integer, nHijas As Integer
            Dim ColI As CatObjects.Collection, ColResto As CatObjects.Collection
            Dim coleccionLineas As CatObjects.Collection
            Dim shLinOriginal As CatObjects.Line, ShLinHijos As CatObjects.Line
            Dim Puntos As CatObjects.Points, Encontrado As Boolean
            Dim Pto1 As CatObjects.Point, PtoO As CatObjects.Point, shLineaOriginal As CatObjects.Line

            ' With a single child, that child receives the whole new polygon by recursion and its
            ' result is returned. The optional arguments are not passed on, so the child runs with
            ' the defaults 0.02, True and False.
            If mvarHijos.Count = 1 Then
                PlanchaShape = mvarHijos(1).PlanchaShape(ShapeParcelaSDE, motivo)
                mvarShape = ShapeParcelaSDE
                Exit Function
            End If

            ' From here on, every early Exit Function returns False, because the result is only
            ' set to True by the final Return.
            PlanchaShape = False
            motivo = ""
            If mvarTipoParcela = "U" Then
                EsUrba = True
            Else
                EsUrba = False
            End If

            ' shLinOriginal is the outline of the new polygon. It is used only when SnapNodos is
            ' False, to anchor the extended line ends.
            shLinOriginal = GeomShapeLib.PoliAsLine(ShapeParcelaSDE)
            ShLinHijos = GeomShapeLib.PoliAsLine(mvarShape)

            shLineaOriginal = New CatObjects.Line
            ' Outer ring of the current (old) shape, with holes removed.
            Dim ShapePoliSinRelleno As CatObjects.Line = GeomShapeLib.PoliAsLine(GeomLib.QuitaAgujeros(mvarShape))
            coleccionLineas = New CatObjects.Collection
            Puntos = New CatObjects.Points
            Encontrado = False

            ' The ring is rotated to start at the first vertex lying on the extent's top. Example:
            ' for the closed ring A,B,C,D,A with B topmost, coleccionLineas collects A,B and
            ' Puntos gets B,C,D,A. The block below then appends A,B, so the line starts and ends
            ' at B.
            For Each Pto1 In ShapePoliSinRelleno.Parts(0)
                If Encontrado Then
                    Puntos.Add(Pto1, "")
                Else
                    coleccionLineas.Add(Pto1, "", "")
                    If Pto1.Y = ShapePoliSinRelleno.Extent.Top Then
                        Encontrado = True
                        Puntos.Add(Pto1, "")
                    End If
                End If
            Next
            ' When the first vertex is already the topmost, coleccionLineas holds only that
            ' vertex. The ring is then already closed at it, so nothing is appended.
            If coleccionLineas.Count > 1 Then
                For Each PtoO In coleccionLineas
                    Puntos.Add(PtoO, "")
                Next
            End If
            shLineaOriginal.Parts.Add(Puntos, "")

            Dim PartesOriginales As CatObjects.Line, PartesNuevas As CatObjects.Line
            PartesNuevas = GeomShapeLib.PoliAsLine(mvarShape)
            PartesNuevas.Parts.Remove(0)

            ' Vemos cual es el tramo más largo que se desvía más de X metros con respecto al borde final
            Dim MaxDesviacion As Double
            MaxDesviacion = 0
            Dim Ptos As Integer
            Dim PreP1, PreP2 As CatObjects.Point
            Dim Pre1, Pre2 As CatObjects.Point
            PreP1 = Puntos(0)
            ' MaxDesviacion is the largest horizontal span among consecutive segments of the
            ' rotated old outline whose slope dy/dx is under 0.2. Vertical segments (difX = 0) are
            ' skipped. Example: (0,0)-(10,1) has slope 0.1 and gives 10, while (0,0)-(1,1) has
            ' slope 1 and is ignored. The value widens the tolerance used at the distance check
            ' further down.
            For Ptos = 1 To Puntos.Count - 1
                PreP2 = Puntos(Ptos)
                Dim difY, difX, Pendiente As Double
                difY = Abs(PreP2.Y - PreP1.Y)
                difX = Abs(PreP2.X - PreP1.X)
                If difX > 0 Then
                    Pendiente = difY / difX
                    If Pendiente < 0.2 Then
                        If difX > MaxDesviacion Then
                            MaxDesviacion = difX
                        End If
                    End If
                End If
                PreP1 = PreP2
            Next

            Dim shapeLineaPrincipalPadre As CatObjects.Line
            shapeLineaPrincipalPadre = New CatObjects.Line
            ' The same rotation is applied to the new polygon, so both outlines are measured from
            ' their topmost vertex. This makes distances along them comparable when a node is
            ' moved from one to the other.
            ShapePoliSinRelleno = GeomShapeLib.PoliAsLine(GeomLib.QuitaAgujeros(ShapeParcelaSDE))
            coleccionLineas = New CatObjects.Collection
            Puntos = New CatObjects.Points
            Encontrado = False
            For Each Pto1 In ShapePoliSinRelleno.Parts(0)
                If Encontrado Then
                    Puntos.Add(Pto1, "")
                Else
                    coleccionLineas.Add(Pto1, "", "")
                    If Pto1.Y = ShapePoliSinRelleno.Extent.Top Then
                        Encontrado = True
                        Puntos.Add(Pto1, "")
                    End If
                End If
            Next
            If coleccionLineas.Count > 1 Then
                For Each PtoO In coleccionLineas
                    Puntos.Add(PtoO, "")
                Next
            End If
            shapeLineaPrincipalPadre.Parts.Add(Puntos, "")

            ' Estudiamos la relación entre la polilinea del exterior del poligono original
            ' el poligono del ultimo hijo nuevo
            PartesOriginales = GeomShapeLib.PoliAsLine(ShapeParcelaSDE)
            ' Removing part 0 leaves only the remaining parts of the new polygon. Nodes that are
            ' not near the old outer outline are snapped onto these parts.
            PartesOriginales.Parts.Remove(0)
            ' The coordinate buffers start with two elements each. They are regrown whenever the
            ' tramificador reports that they are too small.
            Dim Lin(1) As Integer, PX(1) As Double, PY(1) As Double

            Dim Tmf As Tramificador.Tramifica
            Tmf = New Tramificador.Tramifica
            Tmf.Precision = 0.0005
            Tmf.TolPuntos = 0.0095
            Tmf.TolLineas = 0.009
            Tmf.TolRedondeo = 0
            ' The offsets are the parent's coordinates rounded to whole units. Both tramificador
            ' passes use identical settings.
            Tmf.XOffset = Math.Round(mvarCoorX)
            Tmf.YOffset = Math.Round(mvarCoorY)
            Tmf.PrimeraLineaRigida = 1
            Dim npar, nptos, resB As Integer

            ' First pass: the old parent shape is added with code 2 and each non-deleted child's
            ' shape with code 1. Deleted children therefore contribute no boundaries.
            GeomShapeLib.PoliCreate2(mvarShape, npar, nptos, Lin, PX, PY)
            Tmf.AddPoliLinea(2, npar, nptos, Lin(0), PX(0), PY(0))

            For Each ParcelaHija In mvarHijos
                If ParcelaHija.Estado <> e_estado.Borrada Then
                    GeomShapeLib.PoliCreate2(ParcelaHija.shape, npar, nptos, Lin, PX, PY)
                    Tmf.AddPoliLinea(1, npar, nptos, Lin(0), PX(0), PY(0))
                End If
            Next
            Tmf.EjecutaTramificacion()

            Dim ColI2 As CatObjects.Collection, Lineas As CatObjects.Strings
            ColI2 = New CatObjects.Collection
            Lineas = New CatObjects.Strings
            Dim sh As CatObjects.Line
            Dim ShLinea As CatObjects.Line
            resB = 1
            ' GetTramo is called until it returns 0. Before each call, npar and nptos hold the
            ' current buffer upper bounds.
            Do While resB = 1
                npar = modCadenas.UBound(Lin, 0)
                nptos = modCadenas.UBound(PX, 0)
                resB = Tmf.GetTramo(i, npar, nptos, Lin(0), PX(0), PY(0))
                ' On trBufferInsuficiente, the returned npar and nptos are treated as the required
                ' sizes. The buffers are enlarged and the same tramo is requested once more.
                If resB = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If npar > modCadenas.UBound(Lin, 0) Then
                        ReDim Lin(npar + 1)
                    End If
                    If nptos > modCadenas.UBound(PX, 0) Then
                        ReDim PX(nptos + 1)
                        ReDim PY(nptos + 1)
                    End If
                    resB = Tmf.GetTramo(i, npar, nptos, Lin(0), PX(0), PY(0))
                End If
                If resB = 1 Then
                    ' Tramos for which GetTramo sets i to 1 are kept as lines to be reprocessed.
                    ' For all others, only both endpoints are stored as "x;y" text keys, for exact
                    ' matching of nodes below.
                    If i = 1 Then
                        ShLinea = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, npar, nptos, Lin, PX, PY)
                        ColI2.Add(ShLinea, "", "")
                    Else
                        Lineas.Add(modCadenas.Trim(PX(0).ToString) & ";" & modCadenas.Trim(PY(0).ToString))
                        Lineas.Add(modCadenas.Trim(PX(nptos - 1).ToString) & ";" & modCadenas.Trim(PY(nptos - 1).ToString))
                    End If
                ElseIf resB <> 0 Then
                    ' Any return other than 1 or 0 aborts with the result still False.
                    motivo = "ERROR del tramificador"
                    Exit Function
                End If
            Loop

            ' The second tramificador starts with the new polygon as code 3. Only the reprocessed
            ' lines (and, without SnapNodos, the old shape) are added to it afterwards.
            Tmf = New Tramificador.Tramifica
            Tmf.Precision = 0.0005
            Tmf.TolPuntos = 0.0095
            Tmf.TolLineas = 0.009
            Tmf.TolRedondeo = 0
            Tmf.XOffset = Math.Round(mvarCoorX)
            Tmf.YOffset = Math.Round(mvarCoorY)
            Tmf.PrimeraLineaRigida = 1

            GeomShapeLib.PoliCreate2(ShapeParcelaSDE, npar, nptos, Lin, PX, PY)
            Tmf.AddPoliLinea(3, npar, nptos, Lin(0), PX(0), PY(0))

            ' With SnapNodos, overlapping lines are merged using the same 0.0095 and 0.0005
            ' tolerances as the tramificador, and pseudonodes are removed before snapping.
            If SnapNodos And ColI2.Count > 0 Then
                ColI2 = GeomShapeLib.LineasSuperposicion(ColI2, 0.0095, 0.0005)
                ColI2 = GeomShapeLib.EliminaPseudonodos(ColI2)
            End If

            Dim shapeLinea As CatObjects.Line
            Dim ExtremoNuevo As Boolean
            Dim ExtremoAntiguo As Boolean
            Dim Prese, j2 As Integer
            Dim Distancia, DistanciaNueva, DistanciaCorregida As Double
            For Each ShLinea In ColI2

                Puntos = ShLinea.Parts(0)
                ' Filtro del punto para quitar los picos estrechos
                Puntos = GeomLib.DPFilt(Puntos, ToleranciaFiltro)
                shapeLinea = New CatObjects.Line
                shapeLinea.Parts.Add(Puntos, "")
                GeomShapeLib.PoliCreate2(shapeLinea, npar, nptos, Lin, PX, PY)
                ExtremoNuevo = False
                ExtremoAntiguo = False
                For i = 0 To nptos - 1
                    ' Without SnapNodos only the two line ends are checked; with it every vertex
                    ' is. A vertex is handled only if its formatted coordinates exactly equal a
                    ' stored endpoint key.
                    If (i = 0) Or (i = nptos - 1) Or (SnapNodos) Then
                        Prese = Lineas.Find(modCadenas.Trim(PX(i).ToString) & ";" & modCadenas.Trim(PY(i).ToString), 0)
                        If Prese <> -1 Then
                            Punto.X = PX(i)
                            Punto.Y = PY(i)

                            If SnapNodos Then
                                ' A node within 0.01 of the old outer outline must land on the new
                                ' outer outline. Its position along the old line is recorded so
                                ' the jump along the outline can be measured after snapping.
                                If shLineaOriginal.DistanceTo(Punto) < 0.01 Then
                                    ' TENEMOS QUE ANCLARLO EN MAS DE UN PUNTO
                                    Distancia = GeomLib.DistanciaSegunLinea(shLineaOriginal, Punto, 0.01)
                                    ' The snap tolerance is the node's current distance to the new
                                    ' outline plus ToleranciaFiltro plus 0.01, so the nearest
                                    ' point on that outline is always within reach.
                                    cl = shapeLineaPrincipalPadre.DistanceTo(Punto)
                                    GeomLib.SnapPoint(False, False, cl + ToleranciaFiltro + 0.01, cl + 0.01, Punto, shapeLineaPrincipalPadre, ShapeTypeConstants.moShapeTypeLine, -1, -1, 1)
                                    DistanciaNueva = GeomLib.DistanciaSegunLinea(shapeLineaPrincipalPadre, Punto, 0.01)
                                    ' The along-line shift is measured the short way round the
                                    ' ring. Example: with an old length of 100, Distancia 5 and
                                    ' DistanciaNueva 97, the difference 92 exceeds 50 and becomes
                                    ' 8.
                                    DistanciaCorregida = System.Math.Abs(DistanciaNueva - Distancia)
                                    If DistanciaCorregida > (shLineaOriginal.Length / 2) Then
                                        DistanciaCorregida = shLineaOriginal.Length - DistanciaCorregida
                                    End If
                                    ' If the node moved further than a tenth of the old outline
                                    ' length plus MaxDesviacion, it is re-snapped from its
                                    ' original coordinates by along-line distance instead of by
                                    ' proximity.
                                    If DistanciaCorregida > ((shLineaOriginal.Length / 10) + MaxDesviacion) Then
                                        Punto.X = PX(i)
                                        Punto.Y = PY(i)
                                        GeomLib.SnapPointDistancia(Distancia, (shLineaOriginal.Length / 10) + MaxDesviacion, False, False, shLineaOriginal.Length, shLineaOriginal.Length, Punto, shapeLineaPrincipalPadre, ShapeTypeConstants.moShapeTypeLine, -1, -1, -1)
                                    End If
                                    PX(i) = Punto.X
                                    PY(i) = Punto.Y
                                Else
                                    ' Nodes away from the old outer outline are snapped onto the
                                    ' remaining parts of the new polygon.
                                    cl = PartesOriginales.DistanceTo(Punto)
                                    GeomLib.SnapPoint(False, True, cl + ToleranciaFiltro + 0.01, cl + 0.01, Punto, PartesOriginales, ShapeTypeConstants.moShapeTypeLine, -1, -1, 1)
                                    PX(i) = Punto.X
                                    PY(i) = Punto.Y
                                End If
                            Else
                                ' Without SnapNodos, matched ends are not moved. They are only
                                ' flagged for extension: index 0 marks the start and the last
                                ' index marks the end.
                                If i = 0 Then
                                    ExtremoNuevo = True
                                Else
                                    ExtremoAntiguo = True
                                End If
                            End If
                        End If
                    End If
                Next
                ' The start is prolonged outward along the first segment by the old extent's width
                ' plus height. Example: P0=(0,0), P1=(3,4) and a 10 by 20 extent give the unit
                ' vector (-0.6,-0.8) times 30, so a new first point at (-18,-24).
                If ExtremoNuevo Then
                    Pre1 = New CatObjects.Point
                    Pre1.X = PX(0) - PX(1)
                    Pre1.Y = PY(0) - PY(1)
                    Dim Distap, DistVector As Double
                    Distap = Sqrt((Pre1.X * Pre1.X) + (Pre1.Y * Pre1.Y))
                    Pre2 = New CatObjects.Point
                    Pre2.X = Pre1.X / Distap
                    Pre2.Y = Pre1.Y / Distap
                    DistVector = mvarShape.Extent.Width + mvarShape.Extent.Height
                    Pre1.X = Pre2.X * DistVector
                    Pre1.Y = Pre2.Y * DistVector

                    ' Inserting a point needs one more slot than nptos; the arrays are grown with
                    ' their contents kept.
                    If nptos >= modCadenas.UBound(PX, 0) Then
                        ReDim Preserve PX(nptos + 2)
                        ReDim Preserve PY(nptos + 2)
                    End If
                    ' Points are shifted up by one index from the end backwards, so none is
                    ' overwritten before it is copied.
                    For j2 = nptos - 1 To 0 Step -1
                        PX(j2 + 1) = PX(j2)
                        PY(j2 + 1) = PY(j2)
                    Next
                    PX(0) = PX(1) + Pre1.X
                    PY(0) = PY(1) + Pre1.Y

                    nptos = nptos + 1
                End If
                ' The end is prolonged the same way, along the last segment, and the new point is
                ' appended after index nptos - 1.
                If ExtremoAntiguo Then
                    Pre1 = New CatObjects.Point
                    j2 = nptos - 1
                    Pre1.X = PX(j2) - PX(j2 - 1)
                    Pre1.Y = PY(j2) - PY(j2 - 1)
                    Dim Distap, DistVector As Double
                    Distap = Sqrt((Pre1.X * Pre1.X) + (Pre1.Y * Pre1.Y))
                    Pre2 = New CatObjects.Point
                    Pre2.X = Pre1.X / Distap
                    Pre2.Y = Pre1.Y / Distap

                    DistVector = mvarShape.Extent.Width + mvarShape.Extent.Height
                    Pre1.X = Pre2.X * DistVector
                    Pre1.Y = Pre2.Y * DistVector

                    If nptos >= modCadenas.UBound(PX, 0) Then
                        ReDim Preserve PX(nptos + 2)
                        ReDim Preserve PY(nptos + 2)
                    End If
                    PX(j2 + 1) = PX(j2) + Pre1.X
                    PY(j2 + 1) = PY(j2) + Pre1.Y
                    nptos = nptos + 1
                End If
                ' The line, possibly extended, is added to the second pass as code 1.
                Tmf.AddPoliLinea(1, npar, nptos, Lin(0), PX(0), PY(0))
            Next

            ColI2 = Nothing

            Dim Xnew(), Ynew() As Double
            ' Without SnapNodos, ExtremoNuevo, ExtremoAntiguo, PX, PY and nptos still hold the
            ' state of the last line processed in the loop above. If ColI2 was empty, both flags
            ' are False.
            If Not SnapNodos Then
                ReDim Xnew(1)
                ReDim Ynew(1)
                If ExtremoNuevo Then
                    ' After the shift, PX(1) is the line's original first point. A two-point
                    ' segment joins it to its snap on the new outline.
                    Punto.X = PX(1)
                    Punto.Y = PY(1)
                    Xnew(1) = Punto.X
                    Ynew(1) = Punto.Y
                    cl = shLinOriginal.DistanceTo(Punto)
                    GeomLib.SnapPoint(False, False, cl + ToleranciaFiltro + 0.01, cl + 0.01, Punto, shLinOriginal, ShapeTypeConstants.moShapeTypeLine, -1, -1, 1)
                    Xnew(0) = Punto.X
                    Ynew(0) = Punto.Y
                    Tmf.AddPoliLinea(1, 1, 2, Lin(0), Xnew(0), Ynew(0))
                End If
                If ExtremoAntiguo Then
                    ' Index nptos - 2 is the original last point, because nptos already includes
                    ' the appended extension point.
                    Punto.X = PX(nptos - 2)
                    Punto.Y = PY(nptos - 2)
                    Xnew(1) = Punto.X
                    Ynew(1) = Punto.Y
                    cl = shLinOriginal.DistanceTo(Punto)
                    GeomLib.SnapPoint(False, False, cl + ToleranciaFiltro + 0.01, cl + 0.01, Punto, shLinOriginal, ShapeTypeConstants.moShapeTypeLine, -1, -1, 1)
                    Xnew(0) = Punto.X
                    Ynew(0) = Punto.Y
                    Tmf.AddPoliLinea(1, 1, 2, Lin(0), Xnew(0), Ynew(0))
                End If
                ' The old shape is also added as code 1. PoliCreate2 overwrites the coordinate
                ' buffers here.
                GeomShapeLib.PoliCreate2(mvarShape, npar, nptos, Lin, PX, PY)
                Tmf.AddPoliLinea(1, npar, nptos, Lin(0), PX(0), PY(0))
            End If

            ' Both the tramification and the polygon construction must return 1; any other value
            ' aborts with the result False.
            If Tmf.EjecutaTramificacion <> 1 Then
                motivo = "Error tramificando"
                Exit Function
            End If
            If Tmf.ConstruyePoligonos(1) <> 1 Then
                motivo = "Error construyendo polígonos"
                Exit Function
            End If

            ColI = New CatObjects.Collection
            Dim shpoli, PoliOriginal As CatObjects.Polygon
            ' The new polygon without holes is used to tell pieces lying in a hole from pieces
            ' lying outside it.
            PoliOriginal = GeomLib.QuitaAgujeros(ShapeParcelaSDE)
            ' The array has indexes 0 to Count. Only 1 to nHijas are filled, and a slot is set to
            ' Nothing once its child has been given a piece.
            Dim ArrayPadreHija(mvarHijos.Count) As Parcelario
            nHijas = 0

            ' INICIO---- Chapu para parcelas con centroide como hija de dos o más municipios 
            Dim cuantosI As Integer
            Dim CentroideInvalido As CatObjects.Point
            Dim ColInterseccion As CatObjects.Collection
            ' Each live child is cloned, keeps its current shape, and carries the original child
            ' object in Tag for the recursion at the end.
            For Each ParcelaHija In mvarHijos
                If ParcelaHija.Estado <> e_estado.Borrada Then
                    nHijas = nHijas + 1
                    ArrayPadreHija(nHijas) = ParcelaHija.Clonar
                    ArrayPadreHija(nHijas).shape = ParcelaHija.shape
                    ArrayPadreHija(nHijas).Tag = ParcelaHija
                    ' For rural parents, a child whose centroid lies outside the new polygon has
                    ' its coordinates moved into its overlap with that polygon, so it can still be
                    ' matched to a piece.
                    If Not ShapeParcelaSDE.IsPointIn(ParcelaHija.Centroide) And EsUrba = False Then
                        ColInterseccion = GeomShapeLib.InterseccionPoligonos(ShapeParcelaSDE, ParcelaHija.shape, 0.001, 0.00005)
                        If ColInterseccion Is Nothing Then
                            Throw New Exception("ERROR: ColInterseccion es Nothing")
                        End If
                        cuantosI = ColInterseccion.Count
                        ' A child with no overlap at all makes the whole operation fail
                        ' immediately.
                        If cuantosI = 0 Then
                            motivo = motivo & " Un hijo se sale completamente del nuevo recinto: " & ArrayPadreHija(nHijas).CoorX & "  " & ArrayPadreHija(nHijas).CoorY & " " & ArrayPadreHija(nHijas).Constru
                            PlanchaShape = False
                            Exit Function
                        End If
                        ' Only the first intersection piece is used to place the moved centroid.
                        CentroideInvalido = GeomLib.GetCentroide(ColInterseccion.Item(1), 0)
                        ArrayPadreHija(nHijas).CoorX = CentroideInvalido.X
                        ArrayPadreHija(nHijas).CoorY = CentroideInvalido.Y
                    End If
                End If
            Next
            ' FIN---- Chapu para parcelas con centroide como hija de dos o más municipios 

            ' Partimos el terreno del padre en los polígonos de los hijos más el de fuera
            npar = modCadenas.UBound(Lin, 0)
            nptos = modCadenas.UBound(PX, 0)
            ' Polygons are read until GetPoligono returns 0, with the same buffer regrowth and
            ' single retry as the tramo loop.
            resB = 1
            Dim pcentro As CatObjects.Point
            Dim pc As CatObjects.Point
            Dim dist As Double
            Do While resB <> 0
                resB = Tmf.GetPoligono(npar, nptos, Lin(0), PX(0), PY(0))
                If resB = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If npar > modCadenas.UBound(Lin, 0) Then
                        ReDim Lin(npar + 1)
                    End If
                    If nptos > modCadenas.UBound(PX, 0) Then
                        ReDim PX(nptos + 1)
                        ReDim PY(nptos + 1)
                    End If
                    resB = Tmf.GetPoligono(npar, nptos, Lin(0), PX(0), PY(0))
                End If

                If resB = 1 Then
                    shpoli = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, npar, nptos, Lin, PX, PY)
                    ' By default a piece is a clone of this parent, retyped one level down:
                    ' subparcels give constructions, "U" and "D" give municipio enclosures, and
                    ' others give parcels.
                    ParcelaHija = Clonar()
                    If mvarTipo = declaresSDE.TiposObjetos.Encl_Subparcela Then
                        ParcelaHija.Tipo = declaresSDE.TiposObjetos.Encl_Construccion
                    Else
                        If mvarTipoParcela = "U" Or mvarTipoParcela = "D" Then
                            ParcelaHija.Tipo = declaresSDE.TiposObjetos.Encl_Municipio
                            ParcelaHija.Constru = ""
                        Else
                            ParcelaHija.Tipo = declaresSDE.TiposObjetos.Parcela
                            ParcelaHija.Subparcela = ""
                        End If
                    End If
                    ParcelaHija.shape = shpoli
                    SubParcContenidas = 0

                    Dim shExtent As CatObjects.Rectangle
                    shExtent = shpoli.Extent
                    ' A bounding-box test runs before the point-in-polygon test. j ends as the
                    ' last matching child.
                    For i = 1 To nHijas
                        If ArrayPadreHija(i) IsNot Nothing Then
                            pcentro = ArrayPadreHija(i).Centroide
                            If shExtent.Left <= pcentro.X And pcentro.X <= shExtent.Right Then
                                If shExtent.Bottom <= pcentro.Y And pcentro.Y <= shExtent.Top Then
                                    If shpoli.IsPointIn(pcentro) Then
                                        SubParcContenidas = SubParcContenidas + 1
                                        j = i
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' Calculamos el más antiguo en caso de que más de 1 recinto contengan el centroide
                    If SubParcContenidas > 1 Then
                        ' When several unassigned child centroids fall inside the piece, the one
                        ' farthest from its boundary wins. Example: centroids 2 and 5 units inside
                        ' choose the latter.
                        Dim MayorDistancia As Double
                        Dim shL As CatObjects.Line
                        shL = GeomShapeLib.PoliAsLine(shpoli)
                        MayorDistancia = 0
                        Dim t As Integer
                        For t = 1 To nHijas
                            If ArrayPadreHija(t) IsNot Nothing Then
                                pcentro = ArrayPadreHija(t).Centroide
                                If shpoli.IsPointIn(pcentro) Then
                                    dist = shL.DistanceTo(pcentro)
                                    If dist > MayorDistancia Then
                                        MayorDistancia = dist
                                        j = t
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' INICIO---- Chapu para parcelas con centroide como hija de dos o más municipios 
                    If EsUrba Then
                        ' In the urban case, a piece with no centroid is marked "¿*?". It is
                        ' discarded only when its centroid lies in a hole of the new polygon;
                        ' pieces outside the outer ring are kept marked.
                        If SubParcContenidas = 0 Then
                            pc = GeomLib.GetCentroide(shpoli, 0)
                            ParcelaHija.Constru = "¿*?"       ' Ha salido una parcela que no contiene a ningún centroide de los hijos
                            If PoliOriginal.IsPointIn(pc) Then
                                If Not ShapeParcelaSDE.IsPointIn(pc) Then ParcelaHija = Nothing
                            End If
                        Else
                            ParcelaHija = ArrayPadreHija(j)
                            ParcelaHija.shape = shpoli
                            ' Clearing the slot prevents the same child from being matched to
                            ' another piece or being carved again later.
                            ArrayPadreHija(j) = Nothing
                        End If
                    Else
                        ' In the rural case, an unmatched piece inside the new polygon fails the
                        ' whole operation unless SerGenerosos is set. Unmatched pieces outside the
                        ' polygon are discarded.
                        If SubParcContenidas = 0 Then
                            pc = GeomLib.GetCentroide(shpoli, 0)
                            ParcelaHija.Constru = "¿*?"       ' Ha salido una parcela que no contiene a ningún centroide de los hijos
                            If ShapeParcelaSDE.IsPointIn(pc) Then
                                If Not SerGenerosos Then
                                    motivo = motivo & "Hay recinto sin centroide: " & pc.X & " " & pc.Y
                                    Return False
                                End If
                            Else
                                ParcelaHija = Nothing
                            End If
                        Else
                            ParcelaHija = ArrayPadreHija(j)
                            ParcelaHija.shape = shpoli
                            ArrayPadreHija(j) = Nothing
                        End If
                    End If
                    ' FIN---- Chapu para parcelas con centroide como hija de dos o más municipios 

                    If ParcelaHija IsNot Nothing Then ColI.Add(ParcelaHija, "", "")

                ElseIf resB <> 0 Then
                    motivo = "Error construyendo polígonos"
                    Exit Function
                End If
            Loop

            Dim cuantasCI As Integer
            cuantasCI = ColI.Count
            Dim DistanciaMinima As Double
            Dim PendeDeEste As Boolean
            Dim k As Integer
            ' The loop runs backwards so that ColI.Remove(k) does not shift the items still to be
            ' visited.
            For k = cuantasCI To 1 Step -1
                ParcelaHija = ColI.Item(k)
                ' 9000 is the ceiling on the centroid-to-boundary distance. Only centroids closer
                ' than it can be picked.
                DistanciaMinima = 9000
                If ParcelaHija.Constru = "¿*?" Then
                    ' j = 0 means no remaining unassigned child centroid lies inside this orphan
                    ' piece. Otherwise, the child whose centroid is nearest the boundary takes the
                    ' piece.
                    j = 0
                    For i = 1 To nHijas
                        If ArrayPadreHija(i) IsNot Nothing Then
                            pcentro = ArrayPadreHija(i).Centroide
                            If ParcelaHija.shape.IsPointIn(pcentro) Then
                                dist = ParcelaHija.shape.DistanceTo(pcentro)
                                If dist < DistanciaMinima Then DistanciaMinima = dist : j = i
                            End If
                        End If
                    Next
                    ' An orphan with no child is marked "??" and detached from any original child,
                    ' and its coordinates are moved to its own centroid.
                    If j = 0 Then
                        PendeDeEste = False
                        ParcelaHija.Constru = "??"
                        ParcelaHija.Tag = Nothing
                        pcentro = GeomLib.GetCentroide(ParcelaHija.shape, 0)
                        ParcelaHija.CoorX = pcentro.X
                        ParcelaHija.CoorY = pcentro.Y

                        ' mvarShape still holds the old shape at this point, so this checks
                        ' whether the orphan lies inside the old parent.
                        If mvarShape.IsPointIn(pcentro) Then
                            ' Buscamos el más grande que lo contiene
                            ' Si no lo hay buscamos el de más tiempo compartiendo frontera
                            Dim padreMasGrande As Parcelario = Nothing
                            ' For orphans larger than 0.5, the first matched piece whose original
                            ' child's old shape contains the orphan's centroid is chosen.
                            If ParcelaHija.area > 1 / 2 Then
                                For Each HijoPadre In ColI
                                    If HijoPadre.Constru <> "¿*?" Then
                                        If HijoPadre.Tag IsNot Nothing Then
                                            If HijoPadre.Tag.shape.IsPointIn(pcentro) Then
                                                padreMasGrande = HijoPadre
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            ' And binds tighter than Or, so the shared-border search runs when
                            ' nothing was found and SerGenerosos is set, or whenever the area is
                            ' under 0.5. An area of exactly 0.5 takes neither branch.
                            If padreMasGrande Is Nothing And SerGenerosos Or ParcelaHija.area < 1 / 2 Then
                                ' no se ha encontrado el padre con el hijo contenido
                                ' buscamos el padre que más frontera comparte
                                ' seleccionamos un porcentaje del perímetro de la parcela que no tiene centroide
                                Dim MasFront As Double
                                ' A neighbour must share more than a quarter of the orphan's
                                ' perimeter minus 1, clamped at 0. Example: a perimeter of 40
                                ' gives a threshold of 9, so a neighbour sharing 12 wins over one
                                ' sharing 8.
                                MasFront = (ParcelaHija.shape.Perimeter / 4) - 1
                                If MasFront < 0 Then MasFront = 0
                                Dim MejorHijo As Object
                                Dim h As Object
                                MejorHijo = Nothing
                                For Each h In ColI
                                    If h.Constru <> "¿*?" Then
                                        If h IsNot Nothing And h IsNot ParcelaHija Then
                                            If GeomShapeLib.ShapeBoxOverlap(ParcelaHija.shape, (h.shape), 0.01) Then
                                                ' The lengths of the line pieces returned for the
                                                ' two outlines are summed as the border length they
                                                ' share.
                                                ColResto = GeomShapeLib.LineOper(2, 0.01, GeomShapeLib.PoliAsLine(ParcelaHija.shape), GeomShapeLib.PoliAsLine(h.shape), 0.00005)
                                                Dim longFrente As Double
                                                longFrente = 0
                                                For Each sh In ColResto
                                                    longFrente = longFrente + sh.Length
                                                Next
                                                If longFrente > MasFront Then
                                                    MasFront = longFrente
                                                    MejorHijo = h
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                padreMasGrande = MejorHijo
                            End If
                            If padreMasGrande IsNot Nothing Then
                                ' hay padreMasGrande, es hermano o padre carnal
                                HijoPadre = padreMasGrande ' no es un padre, es un hermano carnal
                                ' With SerGenerosos, the orphan is merged into the neighbour. This
                                ' happens only when the union yields exactly one polygon, and the
                                ' orphan is then removed from ColI.
                                If SerGenerosos Then
                                    Dim colUnir As New CatObjects.Collection
                                    colUnir.Add(HijoPadre.shape, "", "")
                                    colUnir.Add(ParcelaHija.shape, "", "")
                                    colUnir = GeomShapeLib.UnePoligonos(colUnir, 0.0099, 0.00005)
                                    If colUnir Is Nothing Then
                                        Throw New Exception("ERROR: ColUnion es Nothing")
                                    End If

                                    If colUnir.Count = 1 Then
                                        HijoPadre.shape = colUnir.Item(1)
                                        PendeDeEste = True
                                        ColI.Remove(k)
                                        ParcelaHija.Constru = "OK"
                                    End If
                                End If
                                ' Otherwise the orphan keeps its own polygon but copies the
                                ' neighbour's identifying fields. Since its Tag is Nothing, it is
                                ' added as a new direct child at the end.
                                If Not PendeDeEste Then
                                    ParcelaHija.Tipo = HijoPadre.Tipo
                                    ParcelaHija.tipoParcela = HijoPadre.tipoParcela
                                    ParcelaHija.Constru = HijoPadre.Constru
                                    ParcelaHija.Subparcela = HijoPadre.Subparcela
                                    ParcelaHija.Parcela = HijoPadre.Parcela
                                    ParcelaHija.Masa = HijoPadre.Masa
                                    ParcelaHija.Hoja = HijoPadre.Hoja
                                    PendeDeEste = True
                                End If
                            End If
                        End If
                        ' Unresolved orphans are always reported. With SnapNodos, orphans that
                        ' were not attached to a neighbour are reported too, so the method will
                        ' return False.
                        If ParcelaHija.Constru = "??" Or (SnapNodos And PendeDeEste = False) Then
                            If motivo <> "" Then motivo = motivo & vbCrLf
                            motivo = motivo & "Hay recinto sin centroide: " & ParcelaHija.CoorX & "  " & ParcelaHija.CoorY & " " & ParcelaHija.Constru
                        End If
                        ' "??" is turned into "?" so the final piece carries a single-character
                        ' marker.
                        If ParcelaHija.Constru = "??" Then ParcelaHija.Constru = "?"
                    Else
                        ' The orphan's polygon is handed to the nearest unassigned child clone,
                        ' and that child's slot is cleared.
                        shpoli = ParcelaHija.shape
                        ParcelaHija = ArrayPadreHija(j)
                        ParcelaHija.shape = shpoli
                        ArrayPadreHija(j) = Nothing
                    End If
                End If
            Next

            ' Children still unassigned got no piece from the tramificador. They are given pieces
            ' cut from overlapping pieces, provided their stored centroid lies in the new polygon.
            For k = 1 To nHijas
                If ArrayPadreHija(k) IsNot Nothing Then
                    pcentro = New CatObjects.Point
                    pcentro.X = ArrayPadreHija(k).CoorX
                    pcentro.Y = ArrayPadreHija(k).CoorY

                    ' Small children (area 0.1 or less) are dropped when SerGenerosos is set;
                    ' their clones are not added to ColI.
                    If ArrayPadreHija(k).area > 0.1 Or SerGenerosos = False Then
                        If ShapeParcelaSDE.IsPointIn(pcentro) Then
                            Dim colNuevosTrozos As New CatObjects.Collection

                            For Each shParcPadreHija As Parcelario In ColI
                                ' The overlap with each piece becomes part of the child. The piece
                                ' keeps the remainder only when exactly one polygon remains;
                                ' otherwise a message is recorded and the piece keeps its shape.
                                If GeomShapeLib.ShapeOverlap(ArrayPadreHija(k).shape, shParcPadreHija.shape, 0, False) Then
                                    ColInterseccion = GeomShapeLib.InterseccionPoligonos(ArrayPadreHija(k).shape, shParcPadreHija.shape, 0.01, 0.00005)
                                    If ColInterseccion Is Nothing Then
                                        Throw New Exception("ERROR: ColInterseccion es Nothing")
                                    End If
                                    For Each shpoli In ColInterseccion
                                        colNuevosTrozos.Add(shpoli, "", "")
                                    Next
                                    If ColInterseccion.Count > 0 Then
                                        ColResto = GeomShapeLib.DiferenciaMultiple((shParcPadreHija.shape), ColInterseccion, 0.01, 0.00005)
                                        If ColResto Is Nothing Then
                                            Throw New Exception("ERROR: ColResto es Nothing")
                                        End If

                                        If ColResto.Count = 1 Then
                                            shParcPadreHija.shape = ColResto.Item(1)
                                        Else
                                            If motivo <> "" Then motivo = motivo & vbCrLf
                                            motivo = motivo & " Hay centroides sin recinto: " & ArrayPadreHija(k).CoorX & "  " & ArrayPadreHija(k).CoorY & " " & ArrayPadreHija(k).Constru
                                        End If
                                    End If
                                End If
                            Next

                            ' The cut fragments are merged, and each resulting polygon becomes a
                            ' separate clone of the child.
                            colNuevosTrozos = GeomShapeLib.UnePoligonos(colNuevosTrozos, 0.0099, 0.00005)
                            If colNuevosTrozos Is Nothing Then
                                Throw New Exception("ERROR: ColNuevosTrozos es Nothing")
                            End If
                            Dim shParcTrozada As Parcelario
                            Dim ctpcentro As CatObjects.Point

                            For Each shpoli In colNuevosTrozos
                                shParcTrozada = ArrayPadreHija(k).Clonar
                                shParcTrozada.shape = shpoli
                                shParcTrozada.Tag = ArrayPadreHija(k).Tag

                                ctpcentro = shParcTrozada.Centroide

                                ' A clone whose centroid lies outside its fragment gets the
                                ' fragment's own centroid as coordinates.
                                If Not shParcTrozada.shape.IsPointIn(ctpcentro) Then
                                    pcentro = GeomLib.GetCentroide(shParcTrozada.shape, 0)

                                    shParcTrozada.CoorX = pcentro.X
                                    shParcTrozada.CoorY = pcentro.Y
                                End If
                                ColI.Add(shParcTrozada, "", "")
                            Next
                            ArrayPadreHija(k).shape = Nothing
                        End If
                        ArrayPadreHija(k).shape = Nothing
                    Else
                        ArrayPadreHija(k).shape = Nothing
                    End If
                End If
            Next

            ' The parent now takes the new polygon.
            mvarShape = ShapeParcelaSDE
            'Calculamos la composición del shape del padre

            For k = mvarHijos.Count To 1 Step -1
                ' All children shapes are cleared, so any child that gets no piece in the loop
                ' below is left with Nothing and removed.
                mvarHijos(k).shape = Nothing
            Next

            Dim ParcelaTrozada As Parcelario
            For Each ParcelaTrozada In ColI
                Dim Padre As Parcelario
                If ParcelaTrozada.Tag Is Nothing Then
                    Padre = Nothing
                Else
                    Padre = ParcelaTrozada.Tag
                End If
                Dim motivoHijo As String
                If Padre IsNot Nothing Then ' Buscamos al padre
                    ' Miro y profundizo
                    If Padre.PlanchaShape(ParcelaTrozada.shape, motivoHijo, ToleranciaFiltro) = False Then
                        motivo = motivo & motivoHijo
                    End If
                Else
                    ' Pieces with no original child become new direct children of this node.
                    mvarHijos.Add(ParcelaTrozada, "", "")
                End If
            Next

            ' Children without a shape are removed, iterating backwards so that indexes stay
            ' valid.
            For k = mvarHijos.Count To 1 Step -1
                If mvarHijos(k).shape Is Nothing Then mvarHijos.Remove(k)
            Next

            ' Any accumulated message makes the result False, even though the shapes have already
            ' been rewritten.
            Return (motivo = "")
        Catch ex As Exception
            PlanchaShape = False
            motivo = "Error de programa en planchashape: " & ex.Message
        End Try
    End Function

End Class
