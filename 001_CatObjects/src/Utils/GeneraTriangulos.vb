' Builds a piecewise transformation from pairs of points and applies it. GeneraTriangulos collects
' displacement vectors, each a start and an end point, keeping one per distinct start. It can add
' motionless points around or at the corners of their extent, then Delaunay-triangulates the start
' points and solves, per triangle, the six coefficients that carry its three start vertices onto
' their end points. The triangles go to a DataTable, a MemoryLayer or a shapefile with its dBASE
' table. TransformaTriangulos reads such a triangle layer and moves each point by the coefficients
' of the triangle holding it, caching the last hit and the triangles near the current shape.
' Vectors must be added before AddPuntosFijos, AddEsquinas or DatatableTriangulos, since these use
' what the list holds at that moment.
Imports System.Windows.Forms
Namespace Utils
    Public Class GeneraTriangulos
        ''' <summary>
        ''' Keys of the start points already taken; AddVector keeps a vector only when Add here
        ''' returns True, so a second vector with the same start key is dropped even if its end
        ''' differs.
        ''' </summary>
        Private mvarListaInicios As New Strings
        ''' <summary>
        ''' Accepted vectors in insertion order; each is a Line whose first part holds the start
        ''' point at index 0 and the end point at index 1, and the position in this list becomes the
        ''' vertex number used by DatatableTriangulos.
        ''' </summary>
        Private mvarListaVectores As New List(Of Line)
        ''' <summary>
        ''' Written to the one-character TAG column of every triangle row; a single space until Tag
        ''' is set.
        ''' </summary>
        Private mvarTag As String = " "
        Public WriteOnly Property Tag As String
            Set(value As String)
                ' Only the first character is kept, matching the TAG column length of 1 in both
                ' the DataTable and the dBASE file.
                mvarTag = Left(value, 1)
            End Set
        End Property

        Public Sub AddVector(Vector As Line)
            Try
                Dim punto1 As Point = Vector.Parts(0)(0)
                ' Key is X and Y rounded to 10 decimals and joined by a dash, so with a point as
                ' decimal separator a start of (12.5, -3) gives "12.5--3" and starts equal to 10
                ' decimals collide, keeping coincident sites out of the triangulation.
                Dim Indice As String = Trim(Math.Round(punto1.X, 10)) & "-" & Trim(Math.Round(punto1.Y, 10))

                If mvarListaInicios.Add(Indice) Then
                    mvarListaVectores.Add(Vector)
                End If
            Catch ex As Exception
                ' Errors are shown through ShowError and swallowed, so a vector without a first
                ' part or point is simply not added.
                ShowError("AddVector", ex, False)
            End Try
        End Sub
        ''' <summary>
        ''' Adds one vector; with Punto2 omitted the end equals the start, a zero-length vector that
        ''' marks a point the transformation leaves where it is.
        ''' </summary>
        Public Sub AddPuntos(Punto1 As Point, Optional Punto2 As Point = Nothing)
            Try
                If Punto2 Is Nothing Then Punto2 = Punto1
                Dim Linea As New Line
                Dim Puntos As New Points
                Puntos.Add(Punto1, "")
                Puntos.Add(Punto2, "")
                Linea.Parts.Add(Puntos, "")
                AddVector(Linea)
            Catch ex As Exception
                ShowError("AddPuntos", ex, False)
            End Try
        End Sub
        ''' <summary>
        ''' Reads rows 1..Num_PuntosHomologos of a 1-based matrix: columns 1 and 2 are the start X
        ''' and Y, columns 3 and 4 the end X and Y; row 0 and column 0 are ignored. A count of 0 or
        ''' less adds nothing; if the matrix has fewer rows, the rows before the failing one stay
        ''' added and the error is shown.
        ''' </summary>
        Public Sub AddMatPuntos(Num_PuntosHomologos As Integer, Mat_PuntosMovidos(,) As Double)
            Try
                Select Case Num_PuntosHomologos
                    Case 0
                        Exit Sub
                    Case Else
                        Dim R As Integer
                        For R = 1 To Num_PuntosHomologos
                            Dim Linea As New Line
                            Dim Puntos As New Points
                            Dim punto = New Point With {.X = Mat_PuntosMovidos(R, 1), .Y = Mat_PuntosMovidos(R, 2)}
                            Puntos.Add(punto, "")
                            punto = New Point With {.X = Mat_PuntosMovidos(R, 3), .Y = Mat_PuntosMovidos(R, 4)}
                            Puntos.Add(punto, "")
                            Linea.Parts.Add(Puntos, "")
                            AddVector(Linea)
                        Next
                End Select
            Catch ex As Exception
                ShowError("AddMatPuntos", ex, False)
            End Try
        End Sub
        ''' <summary>
        ''' Returns the bounding rectangle of the Extent of every accepted vector, or Nothing when
        ''' none were added. Top keeps the largest value and Bottom the smallest, the convention
        ''' every rectangle test in this file follows.
        ''' </summary>
        Public Function GetExtension() As Rectangle
            Try
                Dim ExtS As New Rectangle
                If mvarListaVectores.Count = 0 Then Return Nothing
                Dim TmpExtS As Rectangle = mvarListaVectores(0).Extent
                ' Edges are copied into a fresh Rectangle so that widening it below never writes
                ' into the object returned by the first vector's Extent.
                With ExtS
                    .Left = TmpExtS.Left
                    .Right = TmpExtS.Right
                    .Top = TmpExtS.Top
                    .Bottom = TmpExtS.Bottom
                End With
                For Each Vector In mvarListaVectores
                    TmpExtS = Vector.Extent
                    With ExtS
                        If TmpExtS.Left < .Left Then .Left = TmpExtS.Left
                        If TmpExtS.Right > .Right Then .Right = TmpExtS.Right
                        If TmpExtS.Top > .Top Then .Top = TmpExtS.Top
                        If TmpExtS.Bottom < .Bottom Then .Bottom = TmpExtS.Bottom
                    End With
                Next
                Return ExtS

            Catch ex As Exception
                ShowError("GetExtension", ex, False)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Surrounds the data with 24 motionless points on a circle about the extent's centre, so
        ''' the triangulation reaches well beyond the vectors and triangles near its edge have outer
        ''' vertices that do not move. Radius is Distancia plus the mean of width and height: a 2000
        ''' by 1000 extent with the default 10000 gives 11500. With no vectors yet GetExtension
        ''' returns Nothing, the next line throws and the error is only shown.
        ''' </summary>
        Public Sub AddPuntosFijos(Optional Distancia As Double = 10000)
            Try
                Dim Extension = GetExtension()
                Dim Centro = Extension.center
                Dim Radio As Double = Distancia + (Extension.Width + Extension.Height) / 2
                Dim Circulo = GeomShapeLib.CircleAsPolygon(Centro, Radio, 24)
                ' If the polygon's part ends with a copy of its first vertex, that copy has the
                ' same start key and AddVector drops it.
                For Each Punto As Point In Circulo.Parts(0)
                    AddPuntos(Punto)
                Next
            Catch ex As Exception
                ShowError("AddPuntosFijos", ex, False)
            End Try
        End Sub
        ''' <summary>
        ''' Adds the corners of the current extent as motionless points; after AddPuntosFijos that
        ''' extent already includes the circle, so the corners depend on the order of the two calls.
        ''' </summary>
        Public Sub AddEsquinas()
            Try
                Dim Extension = GetExtension()
                Dim P = CatObjects.GeomShapeLib.ExtentAsPolygon(Extension)
                For Each Punto As Point In P.Parts(0)
                    AddPuntos(Punto)
                Next
            Catch ex As Exception
                ShowError("AddPuntosFijos", ex, False)
            End Try
        End Sub
        ''' <summary>
        ''' NombreFichero loses its extension and becomes the base name of the .SHP, .SHX and .DBF
        ''' written here. The table needs the columns read below plus Shape; DataTable column lookup
        ''' ignores case, so the upper-case columns made by DatatableTriangulos match.
        ''' </summary>
        Public Sub SalvaShapefile(Datatable As System.Data.DataTable, NombreFichero As String)
            Try
                NombreFichero = NoExten(NombreFichero)
                Dim Fichero As New ficheroShapes
                Dim Fichero_DBase_Triangulos As New FicheroDBASE
                ' Eight fields: the six coefficients as numbers 14 wide with 9 decimals, except
                ' HCX and HCY with 4; RATIO 10 wide with 4 decimals; TAG as one character.
                With Fichero_DBase_Triangulos.Fields
                    Dim Campo As dBASEField
                    Campo = New dBASEField
                    Campo.FieldName = "HAX"
                    Campo.FieldType = "N"
                    Campo.Fieldlen = 14
                    Campo.FieldDec = 9
                    .Add(Campo, Campo.FieldName, "")
                    Campo = New dBASEField
                    Campo.FieldName = "HBX"
                    Campo.FieldType = "N"
                    Campo.Fieldlen = 14
                    Campo.FieldDec = 9
                    .Add(Campo, Campo.FieldName, "")
                    Campo = New dBASEField
                    Campo.FieldName = "HCX"
                    Campo.FieldType = "N"
                    Campo.Fieldlen = 14
                    Campo.FieldDec = 4
                    .Add(Campo, Campo.FieldName, "")
                    Campo = New dBASEField
                    Campo.FieldName = "HAY"
                    Campo.FieldType = "N"
                    Campo.Fieldlen = 14
                    Campo.FieldDec = 9
                    .Add(Campo, Campo.FieldName, "")
                    Campo = New dBASEField
                    Campo.FieldName = "HBY"
                    Campo.FieldType = "N"
                    Campo.Fieldlen = 14
                    Campo.FieldDec = 9
                    .Add(Campo, Campo.FieldName, "")
                    Campo = New dBASEField
                    Campo.FieldName = "HCY"
                    Campo.FieldType = "N"
                    Campo.Fieldlen = 14
                    Campo.FieldDec = 4
                    .Add(Campo, Campo.FieldName, "")
                    Campo = New dBASEField
                    Campo.FieldName = "RATIO"
                    Campo.FieldType = "N"
                    Campo.Fieldlen = 10
                    Campo.FieldDec = 4
                    .Add(Campo, Campo.FieldName, "")
                    Campo = New dBASEField
                    Campo.FieldName = "TAG"
                    Campo.FieldType = "C"
                    Campo.Fieldlen = 1
                    .Add(Campo, Campo.FieldName, "")
                End With
                ' Existing files with the base name are removed first, including the .SBN and .SBX
                ' spatial index, which would otherwise be left describing the old shapes.
                If IO.File.Exists(NombreFichero & ".DBF") Then
                    My.Computer.FileSystem.DeleteFile(NombreFichero & ".DBF")
                End If
                If IO.File.Exists(NombreFichero & ".SBN") Then
                    My.Computer.FileSystem.DeleteFile(NombreFichero & ".SBN")
                End If
                If IO.File.Exists(NombreFichero & ".SBX") Then
                    My.Computer.FileSystem.DeleteFile(NombreFichero & ".SBX")
                End If
                If IO.File.Exists(NombreFichero & ".SHP") Then
                    My.Computer.FileSystem.DeleteFile(NombreFichero & ".SHP")
                End If
                If IO.File.Exists(NombreFichero & ".SHX") Then
                    My.Computer.FileSystem.DeleteFile(NombreFichero & ".SHX")
                End If
                Fichero.NombreFicheroShapes = NombreFichero & ".SHP"
                Fichero.NombreFicheroIndex = NombreFichero & ".SHX"
                ' Every shape written is a polygon, one per triangle row.
                Fichero.TipoShape = FieldTypeConstants.moPolygon
                Fichero.AbrirFicheroEscritura()
                Fichero_DBase_Triangulos.NombreFichero = NombreFichero & ".DBF"
                Fichero_DBase_Triangulos.AbrirFicheroEscritura()
                ' The inner Finally closes both files even when a row fails, leaving what was
                ' written so far; the outer Catch then shows the error.
                Try
                    ' Triangulos 
                    For Each fila As System.Data.DataRow In Datatable.Rows
                        With fila
                            With Fichero_DBase_Triangulos.Fields
                                .Item("HAX").value = fila.Item("hax")
                                .Item("HBX").value = fila.Item("hbx")
                                .Item("HCX").value = fila.Item("hcx")
                                .Item("HAY").value = fila.Item("hay")
                                .Item("HBY").value = fila.Item("hby")
                                .Item("HCY").value = fila.Item("hcy")
                                .Item("RATIO").value = fila.Item("ratio")
                                .Item("TAG").value = fila.Item("tag")
                            End With
                            ' The shape is written before its record, so shape n and record n of
                            ' the two files always describe the same row.
                            Fichero.WriteShape(fila.Item("Shape"))
                            Fichero_DBase_Triangulos.WriteRecord()       ' Escribir Registro
                        End With
                    Next
                Finally
                    Fichero.CerrarFichero()
                    Fichero_DBase_Triangulos.CerrarFichero()
                End Try

            Catch ex As Exception
                ShowError("SalvaShapefile", ex, False)
            End Try
        End Sub
        ''' <summary>
        ''' Triangulates the current vectors when no table is passed and wraps the table in an
        ''' in-memory layer named TRIANGULOS; after an error the function returns Nothing.
        ''' </summary>
        Public Function LayerTriangulos(Optional dtTriangulos As DataTable = Nothing) As MemoryLayer
            Try
                If dtTriangulos Is Nothing Then dtTriangulos = DatatableTriangulos()
                Return New MemoryLayer("TRIANGULOS", dtTriangulos, Nothing)
            Catch ex As Exception
                ShowError("LayerTriangulos", ex, False)
            End Try
        End Function
        ''' <summary>
        ''' Returns one row per triangle with its start polygon in SHAPE, the six coefficients that
        ''' move it onto the end triangle, the area ratio and the tag; returns Nothing after a
        ''' triangulation or any other error.
        ''' </summary>
        Public Function DatatableTriangulos() As DataTable
            Try
                Dim VectoresTotales, VectoresTriangulados As Integer
                VectoresTotales = mvarListaVectores.Count
                ' Arrays are 1-based along their second index: row 1 is X, row 2 is Y, and column
                ' i belongs to the i-th vector of the list, with column 0 left at zero.
                Dim XY2(2, VectoresTotales) As Double
                Dim XY2Salida(2, VectoresTotales) As Double
                ' INDS(i) = i, so the vertex numbers DTRIW2 returns are direct column indexes into
                ' both XY2 and XY2Salida, and a triangle's start and end corners come from the
                ' same vectors.
                Dim INDS(VectoresTotales) As Integer
                Dim MENSAJE As String = "Valor imposible"
                VectoresTriangulados = 0
                For Each j In mvarListaVectores
                    VectoresTriangulados += 1
                    Dim Puntos As Points = j.Parts(0)
                    Dim Punto As Point = Puntos(0)
                    XY2(1, VectoresTriangulados) = Punto.X
                    XY2(2, VectoresTriangulados) = Punto.Y
                    Punto = Puntos(1)
                    XY2Salida(1, VectoresTriangulados) = Punto.X
                    XY2Salida(2, VectoresTriangulados) = Punto.Y
                    INDS(VectoresTriangulados) = VectoresTriangulados
                Next
                ' A planar triangulation of n points has at most 2n - 5 triangles, so 2n columns
                ' hold every triangle and its neighbours.
                Dim LISTOUT(3, VectoresTriangulados * 2) As Integer
                Dim LPTR(3, VectoresTriangulados * 2) As Integer
                Dim NT As Integer
                Dim IERR As Integer
                DTRIW2(VectoresTriangulados, XY2, INDS, NT, LISTOUT, LPTR, IERR)
                ' DTRIW2 sets IERR to 1 when it produces no triangle, for example with fewer than
                ' three distinct start points; the user sees the code and the function returns
                ' Nothing.
                If IERR <> 0 Then
                    MessageBox.Show("Errore di triangolazione IERR = " & CStr(IERR) & vbCrLf & "(Vedere tabella degli errori)", "GeneraTriangulos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Function
                End If
                Dim DT = New DataTable
                DT.Columns.Add("HAX", Type.GetType("System.Double"))
                DT.Columns.Add("HBX", Type.GetType("System.Double"))
                DT.Columns.Add("HCX", Type.GetType("System.Double"))
                DT.Columns.Add("HAY", Type.GetType("System.Double"))
                DT.Columns.Add("HBY", Type.GetType("System.Double"))
                DT.Columns.Add("HCY", Type.GetType("System.Double"))
                DT.Columns.Add("RATIO", Type.GetType("System.Double"))
                DT.Columns.Add("TAG", Type.GetType("System.String"))
                DT.Columns("TAG").MaxLength = 1
                DT.Columns.Add("SHAPE", Type.GetType("System.Object"))
                For T = 1 To NT
                    Dim DR As System.Data.DataRow
                    DR = DT.NewRow
                    Dim T1 = LISTOUT(1, T)
                    ' Vertices 2 and 3 are swapped, turning the counterclockwise order from DTRIW2
                    ' into clockwise rings, the orientation shapefiles use for outer rings.
                    Dim T2 = LISTOUT(3, T)
                    Dim T3 = LISTOUT(2, T)
                    Dim PA As Polygon
                    Dim PB As Polygon
                    Dim PTemp As Points
                    Dim PunTemp As Point
                    ' PA is the triangle at the start points; PB below uses the same three vertex
                    ' numbers at the end points.
                    PA = New Polygon
                    PTemp = New Points
                    PunTemp = New Point
                    PunTemp.X = XY2(1, T1)
                    PunTemp.Y = XY2(2, T1)
                    PTemp.Add(PunTemp, "")
                    PunTemp = New Point
                    PunTemp.X = XY2(1, T2)
                    PunTemp.Y = XY2(2, T2)
                    PTemp.Add(PunTemp, "")
                    PunTemp = New Point
                    PunTemp.X = XY2(1, T3)
                    PunTemp.Y = XY2(2, T3)
                    PTemp.Add(PunTemp, "")
                    PA.Parts.Add(PTemp, "")
                    DR("SHAPE") = PA
                    PB = New Polygon
                    PTemp = New Points
                    PunTemp = New Point
                    PunTemp.X = XY2Salida(1, T1)
                    PunTemp.Y = XY2Salida(2, T1)
                    PTemp.Add(PunTemp, "")
                    PunTemp = New Point
                    PunTemp.X = XY2Salida(1, T2)
                    PunTemp.Y = XY2Salida(2, T2)
                    PTemp.Add(PunTemp, "")
                    PunTemp = New Point
                    PunTemp.X = XY2Salida(1, T3)
                    PunTemp.Y = XY2Salida(2, T3)
                    PTemp.Add(PunTemp, "")
                    PB.Parts.Add(PTemp, "")
                    ' If CalculaTransformacion fails it returns Nothing, HT.AX then throws and the
                    ' whole table is discarded through the Catch.
                    Dim HT As Helmert = CalculaTransformacion(PA, PB)
                    DR("HAX") = HT.AX
                    DR("HBX") = HT.BX
                    DR("HCX") = HT.cx
                    DR("HAY") = HT.AY
                    DR("HBY") = HT.BY
                    DR("HCY") = HT.cy
                    ' Verifies the coefficients by moving PA and comparing with PB within the
                    ' given tolerances; a mismatch only shows a message and the row is still kept.
                    If Not GeomLib.ShapesIguales(HT.ShapeMove(PA), PB, 0.001, 0.00005) Then MessageBox.Show("ERROR: no se obtiene lo que se debía")
                    ' End area as a percentage of start area: a start triangle of area 50 that
                    ' becomes 55 gives 110.
                    DR("RATIO") = 100 * PB.Area / PA.Area
                    DR("TAG") = mvarTag
                    DT.Rows.Add(DR)
                Next
                Return DT
            Catch ex As Exception
                ShowError("DatatableTriangulos", ex, False)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Solves two 3 by 3 systems over the same matrix, one against the three end X values and
        ''' one against the three end Y values. Each pairs the unknowns with a start vertex's x, y
        ''' and the constant 1, so the result maps the three vertices exactly: for starts (0,0),
        ''' (1,0), (0,1) shifted by (10,5), X gets 1, 0, 10 and Y gets 0, 1, 5. Three start vertices
        ''' on one line leave no unique solution.
        ''' </summary>
        Public Function CalculaTransformacion(TrianguloInicio As Polygon, TrianguloFinal As Polygon) As Helmert
            Try
                Dim Points1 As Points = TrianguloInicio.Parts(0)
                Dim Points2 As Points = TrianguloFinal.Parts(0)
                Dim MatI(3, 3) As Double
                Dim Vpun(3) As Double
                Dim VectorResult(3) As Double
                Vpun(1) = Points2(0).X
                VectorResult(1) = Points2(0).Y
                MatI(1, 1) = Points1(0).X
                MatI(2, 1) = Points1(0).Y
                MatI(3, 1) = 1
                Vpun(2) = Points2(1).X
                VectorResult(2) = Points2(1).Y
                MatI(1, 2) = Points1(1).X
                MatI(2, 2) = Points1(1).Y
                MatI(3, 2) = 1
                Vpun(3) = Points2(2).X
                VectorResult(3) = Points2(2).Y
                MatI(1, 3) = Points1(2).X
                MatI(2, 3) = Points1(2).Y
                MatI(3, 3) = 1
                Dim Vpum(3) As Double
                CalculaTransformacion = New CatObjects.Helmert
                ' Vpum is reused: the X coefficients are read out before the second solve
                ' overwrites it.
                MatLib.SOLVE(MatI, Vpum, Vpun, 3)
                CalculaTransformacion.AX = Vpum(1)
                CalculaTransformacion.BX = Vpum(2)
                CalculaTransformacion.cx = Vpum(3)
                MatLib.SOLVE(MatI, Vpum, VectorResult, 3)
                CalculaTransformacion.AY = Vpum(1)
                CalculaTransformacion.BY = Vpum(2)
                CalculaTransformacion.cy = Vpum(3)
            Catch ex As Exception
                ShowError("CalculaTransformacion", ex, False)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Delaunay triangulation of the points 1..N of VCL (VCL(1, i) = X, VCL(2, i) = Y), handed on
        ''' to NetTopologySuite. NTRI receives the triangle count, TIL(1..3, t) the counterclockwise
        ''' vertex numbers IND(i) of triangle t and TNBR(1..3, t) the triangle across each edge (0 on
        ''' the hull). IERR is 0, or 1 when fewer than three distinct points can be triangulated.
        ''' </summary>
        Private Sub DTRIW2(ByVal N As Integer, ByVal VCL(,) As Double, ByVal IND() As Integer, ByRef NTRI As Integer, ByVal TIL(,) As Integer, ByVal TNBR(,) As Integer, ByRef IERR As Integer)
            ' Coordinates compare by X and Y, so a repeated start point keeps the index of its
            ' first occurrence and reaches the builder once.
            Dim Indices As New Dictionary(Of NetTopologySuite.Geometries.Coordinate, Integer)
            For i = 1 To N
                Dim c As New NetTopologySuite.Geometries.Coordinate(VCL(1, i), VCL(2, i))
                If Not Indices.ContainsKey(c) Then Indices.Add(c, IND(i))
            Next
            Dim Builder As New NetTopologySuite.Triangulate.DelaunayTriangulationBuilder
            Builder.SetSites(Indices.Keys.ToList())
            ' Each geometry returned is a triangle polygon whose closed ring lists three sites and
            ' then repeats the first.
            Dim Triangulos = Builder.GetTriangles(New NetTopologySuite.Geometries.GeometryFactory())
            NTRI = Triangulos.NumGeometries
            IERR = If(NTRI = 0, 1, 0)
            Dim Aristas As New Dictionary(Of String, Integer)
            For t = 1 To NTRI
                Dim Anillo = Triangulos.GetGeometryN(t - 1).Coordinates
                ' Reversing a closed ring keeps it closed, so its first three coordinates are
                ' still the three vertices.
                If Not NetTopologySuite.Algorithm.Orientation.IsCCW(Anillo) Then Array.Reverse(Anillo)
                For k = 1 To 3
                    ' The vertices are the builder's own sites, so each coordinate is found
                    ' exactly in Indices.
                    TIL(k, t) = Indices(Anillo(k - 1))
                Next
                ' Edge k runs from vertex k to vertex k mod 3 + 1, and Aristas maps each directed
                ' edge "a-b" to its triangle; with every triangle counterclockwise, the triangle
                ' across runs the edge as b to a. Example: triangle 1 stores "4-7"; triangle 5,
                ' walking 7 to 4, finds it, takes 1 as neighbour and writes 5 into triangle 1's
                ' slot for edge 4 to 7.
                For k = 1 To 3
                    Dim a = TIL(k, t), b = TIL(k Mod 3 + 1, t)
                    Dim Vecino As Integer
                    If Aristas.TryGetValue(b & "-" & a, Vecino) Then
                        TNBR(k, t) = Vecino
                        For m = 1 To 3
                            If TIL(m, Vecino) = b And TIL(m Mod 3 + 1, Vecino) = a Then TNBR(m, Vecino) = t
                        Next
                    End If
                    Aristas(a & "-" & b) = t
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Applies a triangle layer like the one built above: each point is moved by the coefficients
    ''' of the triangle containing it, and points outside every triangle come back unchanged.
    ''' </summary>
    Public Class TransformaTriangulos
        Private mvarLayerTriangulos As MapLayer
        ''' <summary>
        ''' Extent of the layer taken once at construction; points outside it skip all searching.
        ''' </summary>
        Private mvarExtent As Rectangle
        ''' <summary>
        ''' Triangles read for the current search window ExtensionTriangulos; reloaded only when a
        ''' point falls outside that window, so consecutive points of one shape share them.
        ''' </summary>
        Private Triangulos As Collection(Of Triangulo)
        Private ExtensionTriangulos As Rectangle
        ''' <summary>
        ''' Triangle that held the previous point, tested before any search.
        ''' </summary>
        Private UltimoTriangulo As Triangulo
        Public Sub New(LayerTriangulos As MapLayer)
            mvarLayerTriangulos = LayerTriangulos
            mvarExtent = mvarLayerTriangulos.Extent
        End Sub
        Public Function TransformarShape(nShape As Point, Extension As Rectangle) As Point
            Try
                ' Outside the layer extent the same point object is returned.
                If Not mvarExtent.IsPointIn(nShape) Then
                    Return nShape
                End If
                TransformarShape = New Point
                Dim ix = nShape.X
                Dim iy = nShape.Y
                If UltimoTriangulo IsNot Nothing Then
                    If UltimoTriangulo.Shape.IsPointIn(nShape) Then
                        Return UltimoTriangulo.Helmert.Transform(nShape)
                    End If
                End If
                ' A window with no triangles leaves Triangulos empty but not Nothing, so further
                ' points inside it are not searched again.
                If Triangulos Is Nothing OrElse Not ExtensionTriangulos.IsPointIn(nShape) Then
                    UltimoTriangulo = Nothing
                    Triangulos = New Collection(Of Triangulo)
                    ' A wide extent is clipped to 1000 by 1000 around the point, edges only moving
                    ' inward: extent 0..5000 by 0..3000 and point (1200, 800) give Left 700, Right
                    ' 1700, Bottom 300, Top 1300.
                    If Extension.Width > 1000 Or Extension.Height > 1000 Then
                        ExtensionTriangulos = New Rectangle
                        ExtensionTriangulos.Right = Extension.Right
                        ExtensionTriangulos.Left = Extension.Left
                        ExtensionTriangulos.Top = Extension.Top
                        ExtensionTriangulos.Bottom = Extension.Bottom
                        If ExtensionTriangulos.Left < ix - 500 Then ExtensionTriangulos.Left = ix - 500
                        If ExtensionTriangulos.Right > ix + 500 Then ExtensionTriangulos.Right = ix + 500
                        If ExtensionTriangulos.Bottom < iy - 500 Then ExtensionTriangulos.Bottom = iy - 500
                        If ExtensionTriangulos.Top > iy + 500 Then ExtensionTriangulos.Top = iy + 500
                    Else
                        ExtensionTriangulos = Extension
                    End If
                    ' A window 10 units wide or high or less grows by 10 on each side, so a single
                    ' point still finds the triangles around it; Top lies above Bottom, so Top
                    ' grows and Bottom shrinks.
                    If ExtensionTriangulos.Width <= 10 Then
                        ExtensionTriangulos.Left = ExtensionTriangulos.Left - 10
                        ExtensionTriangulos.Right = ExtensionTriangulos.Right + 10
                    End If
                    If ExtensionTriangulos.Height <= 10 Then
                        ExtensionTriangulos.Top = ExtensionTriangulos.Top + 10
                        ExtensionTriangulos.Bottom = ExtensionTriangulos.Bottom - 10
                    End If

                    ' Every triangle whose extent overlaps the window is loaded with its polygon
                    ' and the six stored coefficients.
                    Dim rs As RecordSet = mvarLayerTriangulos.SearchShape(ExtensionTriangulos, SearchMethodConstants.moExtentOverlap, "")
                    While rs.EOF = False
                        Dim HT As Helmert
                        HT = New Helmert
                        HT.AX = rs.fields.Item("HAX").Value
                        HT.BX = rs.fields.Item("HBX").Value
                        HT.cx = rs.fields.Item("HCX").Value
                        HT.AY = rs.fields.Item("HAY").Value
                        HT.BY = rs.fields.Item("HBY").Value
                        HT.cy = rs.fields.Item("HCY").Value
                        Dim Triangulo As New Triangulo
                        Triangulo.Shape = rs.fields("Shape").Value
                        Triangulo.Helmert = HT
                        Triangulos.Add(Triangulo, "", "")
                        rs.MoveNext()
                    End While
                End If
                ' Bounding-box test first, then the exact overlap test. A point on an edge shared
                ' by two triangles takes the first one met; both give the same result there up to
                ' the rounding of the stored coefficients, since two affine maps agreeing at the
                ' edge's ends agree along it.
                For Each Triangulo As Triangulo In Triangulos
                    Dim Ext1 = Triangulo.Shape.Extent
                    If Ext1.Left <= ix And Ext1.Right >= ix Then
                        If Ext1.Bottom <= iy And Ext1.Top >= iy Then
                            If GeomShapeLib.ShapeOverlap(Triangulo.Shape, nShape, 0, False) Then
                                UltimoTriangulo = Triangulo
                                Return UltimoTriangulo.Helmert.Transform(nShape)
                            End If
                        End If
                    End If
                Next
                ' No loaded triangle contains the point, so it is returned unchanged.
                Return nShape

            Catch ex As Exception
                ShowError("TransformarShape point", ex, False)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Pairs a triangle polygon with the coefficients read from its record.
        ''' </summary>
        Private Class Triangulo
            Public Shape As Polygon
            Public Helmert As Helmert
        End Class
        ''' <summary>
        ''' Moves every vertex through the point overload. Without Extension the polygon's own
        ''' extent is the search window, so its vertices share one loaded set of triangles unless
        ''' clipping to 1000 by 1000 forces a reload.
        ''' </summary>
        Public Function TransformarShape(nShape As Polygon, Optional Extension As Rectangle = Nothing) As Polygon
            Try
                TransformarShape = New Polygon
                If Extension Is Nothing Then Extension = nShape.Extent
                For Each part1 As Points In nShape.Parts
                    Dim Part2 As New Points
                    For Each nPunto As Point In part1
                        Dim nPunto2 = TransformarShape(nPunto, Extension)
                        Part2.Add(nPunto2, "")
                        nPunto2 = Nothing
                    Next
                    ' Closes each output ring by appending its first point when the last differs,
                    ' whether or not the input ring was closed; an empty part makes Part2(0) throw
                    ' and the whole result is Nothing.
                    If Part2(0).X <> Part2(Part2.Count - 1).X Or (Part2(0).Y <> Part2(Part2.Count - 1).Y) Then
                        Dim Punto As New Point
                        Punto.X = Part2(0).X
                        Punto.Y = Part2(0).Y
                        Part2.Add(Punto, "")
                        Punto = Nothing
                    End If
                    TransformarShape.Parts.Add(Part2, "")
                    Part2 = Nothing
                Next
            Catch ex As Exception
                ShowError("TransformarShape polígono", ex, False)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Same vertex-by-vertex mapping as for polygons, without closing the parts.
        ''' </summary>
        Public Function TransformarShape(nShape As Line, Optional Extension As Rectangle = Nothing) As Line
            Try
                TransformarShape = New Line
                If Extension Is Nothing Then Extension = nShape.Extent
                For Each part1 As Points In nShape.Parts
                    Dim Part2 As New Points
                    For Each nPunto As Point In part1
                        Dim nPunto2 = TransformarShape(nPunto, Extension)
                        Part2.Add(nPunto2, "")
                        nPunto2 = Nothing
                    Next
                    TransformarShape.Parts.Add(Part2, "")
                    Part2 = Nothing
                Next
            Catch ex As Exception
                ShowError("TransformarShape linea", ex, False)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Maps a point set one point at a time, sharing the window built from its extent.
        ''' </summary>
        Public Function TransformarShape(nShape As Points, Optional Extension As Rectangle = Nothing) As Points
            Try
                If Extension Is Nothing Then Extension = nShape.Extent
                TransformarShape = New Points
                For Each nPunto As Point In nShape
                    Dim nPunto2 = TransformarShape(nPunto, Extension)
                    TransformarShape.Add(nPunto2, "")
                    nPunto2 = Nothing
                Next
            Catch ex As Exception
                ShowError("TransformarShape points", ex, False)
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
