' Wraps one map layer: a GeoDataSet as data source, a Symbol or renderer for styling, an optional
' filter expression, and an optional Helmert transform with X/Y offsets that is applied when
' drawing. Searches go through one lock object, merge the layer filter with the caller's
' expression, and return a RecordSet built by getRecordset for the connection type. DibujaImagen
' and DibujaBMP search the visible extent, mapped back through the inverse transform when one is
' set, then move each shape forward and pass it to an ObjPrinter, either directly or through
' DrawRenderer. DibujaBMP caches its last bitmap together with the extent and scale it was drawn
' at, and can be cancelled through CancelaBmp. The GeoDataSet must be set by a constructor, the
' GeoDataSet property or setGeoDataSet before any search or drawing, and SetHelmert must be called
' again after Xoffset or yoffset change.
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports CatShapeLib
Imports CatGeomShapes
Imports CatTrazas
Imports CatCadenas
Imports CatGeomLib

Public Class MapLayer
    Implements System.IDisposable

    Private mvarGeodataSet As GeoDataSet
    Private mvarSymbol As Symbol
    Private mvarName As String
    Private mvarTag As String
    ''' <summary>
    ''' Starts False in every constructor; only the Valid property changes it, so nothing in this
    ''' class reads it.
    ''' </summary>
    Private mvarValid As Boolean
    Private mvarSoloLectura As Boolean
    Private mvarVisible As EstadosVisibilidad = EstadosVisibilidad.Visible
    ''' <summary>
    ''' Holds a GroupRenderer, ValueMapRenderer, ClassBreaksRenderer, LabelRenderer or LabelPlacer.
    ''' When it is not Nothing, drawing goes through DrawRenderer instead of the plain symbol.
    ''' </summary>
    Private mvarRenderer As Object
    Private mvarBitmap As System.Drawing.Bitmap 'ult BMP Dibujado
    ''' <summary>
    ''' Kept between 0 and 255 by the Transparencia setter, and starts at 255.
    ''' </summary>
    Private mvarTransparencia As Integer
    Private mvarFilterExpression As String
    Private mvarFilterTables As Strings
    ''' <summary>
    ''' Passed to CreaBMPTransparente, and multiplies the bitmap width and height to give the
    ''' drawing area handed to ComienzoDibujoMapa in DibujaBMP.
    ''' </summary>
    Private Const Resolucion As Double = 2.64583653846154
    ''' <summary>
    ''' DibujaBMP compares this and mvarEscalaZoomActual with its arguments to decide whether the
    ''' cached bitmap can be reused. Dispose sets it to Nothing, and after that DibujaBMP returns at
    ''' once.
    ''' </summary>
    Private mvarExtentZoomActual As Rectangle ' extent del ultimo bmp dibujado
    Private mvarEscalaZoomActual As Double ' ultima escala del bmp dibujado
    ''' <summary>
    ''' False while DibujaBMP is drawing. True after a completed drawing or an exception. A
    ''' cancelled drawing leaves it False.
    ''' </summary>
    Private mvarFinDibujoBmp As Boolean 'control de final del dibujo asincrono
    ''' <summary>
    ''' Cleared at the start of DibujaBMP and polled on each row. DibujaBMP sets it back to True
    ''' when it leaves through its normal end, a cancellation Return or an exception.
    ''' </summary>
    Private mvarCancelarBmp As Boolean 'control de final del dibujo asincrono
    ''' <summary>
    ''' Starts as an empty table. getSuperposicionExtent returns its argument unchanged while this
    ''' has no rows, and every search passes it to the recordset.
    ''' </summary>
    Private mvarDatosDXF As DataTable 'datos asociados a la entidad dxf
    ''' <summary>
    ''' Nothing means no transform. SetHelmert leaves it Nothing for the identity with zero offsets,
    ''' so each drawing path can skip the transform with a single null check.
    ''' </summary>
    Private mvar_Helmert As Helmert
    Private mvar_Proyeccion As Object
    Private mvar_EscalaMax As Integer
    Private mvar_EscalaMin As Integer
    ''' <summary>
    ''' When set through SetLayerExtent, the Extent property returns this instead of the GeoDataSet
    ''' extent.
    ''' </summary>
    Private mvarExtension As Rectangle
    ''' <summary>
    ''' Added to the Helmert translation terms only inside SetHelmert, so a change takes effect at
    ''' the next SetHelmert call.
    ''' </summary>
    Private mvarXoffset As Double 'distorsion x con la que se dibujaran las entidades
    Private mvarYoffset As Double
    ''' <summary>
    ''' A value of 0 means unset. The GeoDataSet setter copies the data set's shape type only in
    ''' that case, so the first value assigned sticks.
    ''' </summary>
    Private mvarShapeType As CatObjects.ShapeTypeConstants
    ''' <summary>
    ''' For shapefile connections, each new search calls Dispose on the recordset returned by
    ''' the previous search, and UpdateCampo does the same. A caller must finish with one result
    ''' before searching this layer again. DibujaImagen and DibujaBMP take their own result out
    ''' of it, so a search made while they draw does not dispose the recordset they iterate.
    ''' </summary>
    Private mvarRecsetAnterior As RecSetShapefile 'guarda el acceso a la recordset devuelta en la capa anterior
    ''' <summary>
    ''' Cached layer extent after the Helmert transform, filled in by getSuperposicionExtent.
    ''' SetHelmert sets it back to Nothing so the next call rebuilds it.
    ''' </summary>
    Private mvarExtentHuso As Rectangle
    ''' <summary>
    ''' Lock shared by every search method. SearchByDistance calls SearchShape while already holding
    ''' it, which works because a SyncLock can be taken again by the thread that holds it.
    ''' </summary>
    Private mvar_localObj As Object = New Object
    ''' <summary>
    ''' Attaches an in-memory table to the layer. The GeoDataSet extent is set to the given one and
    ''' the field description is rebuilt from the table columns. mvarGeodataSet must already exist,
    ''' otherwise the exception is reported through ShowError.
    ''' </summary>
    Public Sub setDatos(ByVal dtDatos As DataTable, ByVal extension As Rectangle, Optional ByVal Proyeccion As Object = Nothing)

        Try
            mvarDatosDXF = dtDatos
            mvarGeodataSet.Extent = extension
            mvarGeodataSet.TableDesc = getTableDescDXF(dtDatos)
            mvar_Proyeccion = Proyeccion
        Catch ex As Exception
            ShowError("setDatos", ex, True)
        End Try
    End Sub
    ''' <summary>
    ''' Maps each non-SHAPE column of the table to a field entry, using the .NET type name to pick
    ''' the field type, size and precision. Returns Nothing if any step throws.
    ''' </summary>
    Protected Function getTableDescDXF(ByVal dtDatos As DataTable) As TableDesc
        Dim bRes As TableDesc
        Try
            bRes = New TableDesc
            ' Counts every column but one, matching the single SHAPE column that the loop skips.
            ' For example, a table with columns SHAPE, ID and NAME gives two fields, ID at index 0
            ' and NAME at index 1.
            bRes.FieldCount = dtDatos.Columns.Count - 1
            Dim i As Integer = 0
            For Each column As DataColumn In dtDatos.Columns
                ' The comparison is made in upper case, so "Shape" or "shape" is skipped as well.
                If UCase(column.ColumnName) <> "SHAPE" Then
                    bRes.FieldName(i) = UCase(column.ColumnName)
                    Select Case UCase(column.DataType.Name)
                        Case "DOUBLE", "SINGLE", "DECIMAL"
                            bRes.FieldType(i) = FieldTypeConstants.moDouble
                            bRes(i) = 10
                            bRes.FieldPrecision(i) = 2
                        Case "INT32", "INT16", "INT64", "SBYTE"
                            bRes.FieldType(i) = FieldTypeConstants.moLong
                            bRes(i) = 10
                            bRes.FieldPrecision(i) = 10
                        Case "STRING"
                            bRes.FieldType(i) = FieldTypeConstants.moString
                        ' Dates are described as 25-character strings with no precision, not as a
                        ' date field type.
                        Case "DATETIME"
                            bRes.FieldType(i) = FieldTypeConstants.moString
                            bRes(i) = 25
                            bRes.FieldPrecision(i) = 0
                        Case "BOOLEAN"
                            bRes.FieldType(i) = FieldTypeConstants.moBoolean
                        Case "OBJECT"
                            bRes.FieldType(i) = FieldTypeConstants.moString
                        Case Else
                            MessageBox.Show("NO PROGRAMADO " & column.DataType.Name)
                    End Select
                    ' Incremented only for non-SHAPE columns, so field indexes stay contiguous
                    ' whatever position the SHAPE column has.
                    i += 1
                End If
            Next

        Catch ex As Exception
            bRes = Nothing
        End Try
        Return bRes
    End Function
    ''' <summary>
    ''' Creates a layer with no GeoDataSet. setGeoDataSet or the GeoDataSet property must be called
    ''' before searching or drawing.
    ''' </summary>
    Public Sub New()
        mvarSymbol = New Symbol
        mvarSoloLectura = False
        mvarTransparencia = 255
        mvarExtentZoomActual = New Rectangle
        mvarDatosDXF = New DataTable
        mvarFilterExpression = ""
        mvarFilterTables = Nothing
        mvarValid = False

    End Sub


    ''' <summary>
    ''' Builds the GeoDataSet from a name, connection type, file and shape type, then assigns it
    ''' through the GeoDataSet property so that the layer name, shape type and symbol type are
    ''' derived from it.
    ''' </summary>
    Public Sub New(ByVal NombreGeoDataSet As String, ByVal TipoConexion As Integer, ByVal shpFile As String, ByVal tipoShape As CatObjects.ShapeTypeConstants)

        mvarSymbol = New Symbol
        mvarSoloLectura = False
        mvarTransparencia = 255
        mvarExtentZoomActual = New Rectangle
        mvarDatosDXF = New DataTable
        mvarFilterExpression = ""
        mvarFilterTables = Nothing
        mvarValid = False

        Dim nuevoGeoDataSet As New GeoDataSet(NombreGeoDataSet, TipoConexion, shpFile, tipoShape)
        Me.GeoDataSet = nuevoGeoDataSet
    End Sub
    ''' <summary>
    ''' This layer takes the new GeoDataSet through the GeoDataSet property, so its shape type
    ''' and symbol type come from it, and is then named after the table and given its symbol.
    ''' </summary>
    Public Sub New(ByVal nombreLayer As String, ByVal tipoShape As ShapeTypeConstants, Conexion As DataConnection)
        mvarSymbol = New Symbol
        mvarSoloLectura = False
        mvarTransparencia = 255
        mvarExtentZoomActual = New Rectangle
        mvarDatosDXF = New DataTable
        mvarFilterExpression = ""
        mvarFilterTables = Nothing
        mvarValid = False
        Try
            Dim geometryType As String
            ' Only point, multipoint, line and polygon types are accepted; any other type returns
            ' with no GeoDataSet. The geometryType string is computed but not used afterwards.
            Select Case tipoShape
                Case ShapeTypeConstants.moShapeTypePoint, ShapeTypeConstants.moShapeTypeMultipoint
                    geometryType = "MULTIPOINTS"

                Case ShapeTypeConstants.moShapeTypeLine
                    geometryType = "LINES"

                Case ShapeTypeConstants.moShapeTypePolygon
                    geometryType = "POLYGONS"
                Case Else
                    Return
            End Select

            Dim owner As String = GetFirstWord(nombreLayer, ".", True)
            Dim shapeTable As String = nombreLayer

            mvarGeodataSet = New GeoDataSet
            ' The data set name is built as the upper-cased owner, the upper-cased layer name,
            ' ".GEOM." and the numeric value of the shape type, joined in that order.
            mvarGeodataSet.Name = UCase(owner) & "." & UCase(nombreLayer) & ".GEOM." & tipoShape
            mvarGeodataSet.Owner = owner
            mvarGeodataSet.TablaName = shapeTable
            mvarGeodataSet.ShapeType = tipoShape
            mvarGeodataSet.Extent = New Rectangle
            mvarGeodataSet.Connection = Conexion
            mvarGeodataSet.TipoConexion = ConectionType.CatSDO
            ' NuevaCapa is the instance under construction, so these assignments configure this
            ' layer. The Try block swallows any exception, which can leave a partly configured
            ' layer.
            Dim NuevaCapa As MapLayer = Me
            NuevaCapa.GeoDataSet = mvarGeodataSet
            NuevaCapa.Name = shapeTable
            ' Polygon layers get a filled style with an outline. Every other type only gets a
            ' symbol size of 1.
            If NuevaCapa.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                NuevaCapa.Symbol.Style = 8
                NuevaCapa.Symbol.Outline = True
                NuevaCapa.Symbol.OutlineColor = 65535
            Else
                NuevaCapa.Symbol.Size = 1
            End If
            NuevaCapa.Visible = EstadosVisibilidad.Visible
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Priority: the extent set through SetLayerExtent comes first, then the GeoDataSet extent.
    ''' When the GeoDataSet has none, a fixed rectangle is stored into the GeoDataSet, so later
    ''' calls return that same rectangle.
    ''' </summary>
    Public ReadOnly Property Extent As Rectangle
        Get

            ' mvarGeodataSet must not be Nothing here whenever no extent was set through
            ' SetLayerExtent.
            If mvarExtension Is Nothing Then
                If mvarGeodataSet.Extent Is Nothing Then
                    Dim nExtent As New Rectangle
                    nExtent.Bottom = 3083341.99
                    nExtent.Top = 4817557.0055
                    nExtent.Left = 216551.204
                    nExtent.Right = 769507.1745
                    mvarGeodataSet.Extent = nExtent
                End If

                Extent = mvarGeodataSet.Extent
            Else
                Extent = mvarExtension

            End If
        End Get
    End Property

    Public WriteOnly Property SetLayerExtent As Rectangle
        Set(ByVal value As Rectangle)
            mvarExtension = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the overlap between tmpExtent and the layer extent as it appears after the Helmert
    ''' transform. If the attached table is empty, tmpExtent comes back unchanged, and an exception
    ''' gives Nothing.
    ''' </summary>
    Public Function getSuperposicionExtent(ByVal tmpExtent As Rectangle) As Rectangle
        ' A Static local in an instance method belongs to each instance, so this lock serialises
        ' calls on one layer only.
        Static [syncLock] As New Object
        Dim bRes As Rectangle = Nothing
        Try
            SyncLock [syncLock]
                If mvarDatosDXF Is Nothing OrElse mvarDatosDXF.Rows.Count = 0 Then Return tmpExtent
                ' The transformed extent is computed once and cached. The layer extent is turned
                ' into a polygon, moved by the Helmert transform, and the moved polygon's bounding
                ' box is kept. SetHelmert clears the cache.
                If mvarExtentHuso Is Nothing Then
                    If mvar_Helmert Is Nothing Then
                        mvarExtentHuso = Extent
                    Else
                        Dim tmpPoli As Polygon = GeomShapeLib.ExtentAsPolygon(Extent)
                        tmpPoli = mvar_Helmert.PoliMove(tmpPoli)
                        mvarExtentHuso = tmpPoli.Extent
                    End If
                End If
                ' InterseccionRectangulos receives the cached extent and the requested one; the
                ' result is whatever it returns, including the case where the two do not meet.
                bRes = InterseccionRectangulos(mvarExtentHuso, tmpExtent)
            End SyncLock
        Catch ex As Exception
            ShowError("getSuperposicionExtent", ex, True)
        End Try
        Return bRes
    End Function

    Public Property FilterExpression As String
        Get
            FilterExpression = mvarFilterExpression
        End Get
        Set(ByVal Value As String)
            mvarFilterExpression = Value
        End Set
    End Property

    Public Property FilterTables As Strings
        Get
            FilterTables = mvarFilterTables
        End Get
        Set(ByVal Value As Strings)
            mvarFilterTables = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a GeoDataSet fills an empty layer name from the table name, takes the data set's
    ''' shape type if none is set yet, and picks the symbol type from that shape type. Rectangle and
    ''' polygon get a fill symbol, point and multipoint a point symbol, line and ellipse a line
    ''' symbol.
    ''' </summary>
    Public WriteOnly Property GeoDataSet() As GeoDataSet
        Set(ByVal Value As GeoDataSet)
            mvarGeodataSet = Value
            If mvarName = "" Then
                mvarName = mvarGeodataSet.TablaName
            End If
            If mvarShapeType = 0 Then mvarShapeType = mvarGeodataSet.ShapeType
            Select Case mvarShapeType
                Case ShapeTypeConstants.moShapeTypeRectangle, ShapeTypeConstants.moShapeTypePolygon
                    mvarSymbol.SymbolType = SymbolTypeConstants.moFillSymbol
                Case ShapeTypeConstants.moShapeTypePoint, ShapeTypeConstants.moShapeTypeMultipoint
                    mvarSymbol.SymbolType = SymbolTypeConstants.moPointSymbol
                Case ShapeTypeConstants.moShapeTypeLine, ShapeTypeConstants.moShapeTypeEllipse
                    mvarSymbol.SymbolType = SymbolTypeConstants.moLineSymbol
            End Select
        End Set
    End Property

    Public ReadOnly Property Indexed() As Boolean
        Get
        End Get
    End Property

    Public ReadOnly Property LayerType() As LayerTypeConstants
        Get
            LayerType = LayerTypeConstants.moMapLayer
        End Get
    End Property

    Public Property Name() As String
        Get
            Name = mvarName
        End Get
        Set(ByVal Value As String)
            mvarName = Value
        End Set
    End Property

    ''' <summary>
    ''' Each read runs a new search and returns a new recordset. Without a filter, a CatSDO
    ''' connection limits the query with ROWNUM&lt;=1, so it returns at most one row. Otherwise the
    ''' stored filter expression is used as the query.
    ''' </summary>
    Public Overridable ReadOnly Property Records() As RecordSet
        Get
            Try
                If mvarGeodataSet IsNot Nothing Then
                    Records = getRecordset(mvarGeodataSet.TipoConexion)
                    If mvarGeodataSet.TipoConexion = ConectionType.CatSDO AndAlso mvarFilterExpression = "" Then
                        Records.SearchExpression("ROWNUM<=1", mvarFilterTables, mvarGeodataSet, mvarDatosDXF)

                    Else
                        Records.SearchExpression(mvarFilterExpression, mvarFilterTables, mvarGeodataSet, mvarDatosDXF)
                    End If
                End If

            Catch ex As Exception
                ShowError("Catobjects.Records. " & ex.Message, Nothing, False)
                Records = Nothing
            End Try
        End Get
    End Property

    Public Property Renderer() As Object
        Get
            Renderer = mvarRenderer
        End Get
        Set(ByVal value As Object)
            mvarRenderer = value
        End Set
    End Property

    Public Property Visible() As EstadosVisibilidad
        Get
            Visible = mvarVisible
        End Get
        Set(ByVal Value As EstadosVisibilidad)
            mvarVisible = Value
        End Set
    End Property

    Public ReadOnly Property ShapeType() As ShapeTypeConstants
        Get
            Return mvarShapeType
        End Get
    End Property


    Public ReadOnly Property Symbol() As Symbol
        Get
            Symbol = mvarSymbol
        End Get
    End Property

    Public Property Tag() As String
        Get
            Tag = mvarTag
        End Get
        Set(ByVal Value As String)
            mvarTag = Value
        End Set
    End Property
    Public Property Valid() As Boolean
        Get
            Valid = mvarValid
        End Get
        Set(ByVal Value As Boolean)
            mvarValid = Value
        End Set
    End Property
    ''' <summary>
    ''' Delegates to the shapefile connection of the GeoDataSet. force is passed through unchanged.
    ''' </summary>
    Public Function Buildindex(ByVal force As Boolean) As Boolean
        Buildindex = mvarGeodataSet.ConnShape.CreaIndiceEspacial(force)

    End Function

    Public Sub RemoveRelates()
    End Sub

    ''' <summary>
    ''' Buffers the shape by distance and returns the records whose geometry intersects the buffer,
    ''' using the caller's expression as an extra condition. Returns Nothing for a Nothing shape or
    ''' on any exception.
    ''' </summary>
    Public Function SearchByDistance(ByVal shape As Object, ByVal distance As Double, ByVal expression As String) As RecordSet
        Dim bRes As RecordSet
        Try
            If shape Is Nothing Then Return Nothing

            SyncLock mvar_localObj
                Dim tmpPoli As Polygon
                ' A point becomes a 24-segment circle of radius distance. Any other shape is
                ' expanded with PoliExpand, whose first argument depends on whether the first part
                ' has more than 30 vertices.
                If shape.shapetype = ShapeTypeConstants.moShapeTypePoint Then
                    tmpPoli = GeomShapeLib.CircleAsPolygon(DirectCast(shape, Point), distance, 24)
                Else
                    If shape.Parts(0).Count > 30 Then
                        tmpPoli = GeomShapeLib.PoliExpand(0, distance, shape.ShapeType, shape, 0.001, 0.00005)
                    Else
                        tmpPoli = GeomShapeLib.PoliExpand(1, distance, shape.ShapeType, shape, 0.001, 0.00005)
                    End If
                End If
                ShowInfo("SearchByDistance - Tabla:" & mvarGeodataSet.TablaName & ", query = " & expression)
                ' SearchShape applies the layer filter, so it is not combined here.
                bRes = SearchShape(tmpPoli, SearchMethodConstants.moAreaIntersect, expression)
            End SyncLock

        Catch ex As Exception
            ShowError("SearchByDistance", ex, True)
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Runs an attribute search and returns the new recordset, or Nothing when the search reports
    ''' failure or throws.
    ''' </summary>
    Public Overridable Function SearchExpression(ByVal expression As String) As RecordSet
        Try
            SyncLock mvar_localObj

                SearchExpression = getRecordset(mvarGeodataSet.TipoConexion)
                ' For shapefile connections, the previous recordset is disposed and this one is
                ' kept so the next search can dispose it. See the note on mvarRecsetAnterior.
                If mvarGeodataSet.TipoConexion = ConectionType.CatShapefile Then
                    If Not mvarRecsetAnterior Is Nothing Then
                        mvarRecsetAnterior.Dispose()
                    End If
                    mvarRecsetAnterior = SearchExpression
                End If
                ' A read-only layer marks each recordset it returns as read-only.
                If mvarSoloLectura = True Then
                    SearchExpression.SoloLectura = True
                End If
                If mvarGeodataSet IsNot Nothing Then
                    ' An empty caller expression means the layer filter alone is used. An empty
                    ' filter leaves the caller's expression as it is.
                    If FilterExpression <> "" Then
                        If expression = "" Then
                            expression = FilterExpression
                        Else
                            ' Both are parenthesised, so an OR in either stays grouped. For
                            ' example, filter "A=1" and expression "B=2" give "(A=1) AND (B=2)".
                            expression = "(" & FilterExpression & ") AND (" & expression & ")"
                        End If
                    End If
                    ShowInfo("SearchExpression - Tabla:" & mvarGeodataSet.TablaName & ", query = " & expression)
                    If Not (SearchExpression.SearchExpression(expression, mvarFilterTables, mvarGeodataSet, mvarDatosDXF)) Then

                        Return Nothing
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ShowError("Catobjects.SearchExpression. ", ex, False)
            SearchExpression = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Parameter-based variant that only works for CatSDO connections. Any other type throws, and
    ''' the Catch turns that into Nothing. It builds a RecSetDirect itself instead of going through
    ''' getRecordset.
    ''' </summary>
    Public Overridable Function SearchExpression(ByVal MatParametros() As String) As RecordSet

        Try
            SyncLock mvar_localObj
                If mvarGeodataSet.TipoConexion <> ConectionType.CatSDO Then Throw New Exception("No soportado")
                Dim searchRecset = New RecSetDirect

                If mvarSoloLectura = True Then
                    searchRecset.SoloLectura = True
                End If
                If mvarGeodataSet IsNot Nothing Then
                    If FilterExpression <> "" Then
                        MessageBox.Show("sin programar")
                    End If
                    ShowInfo("SearchExpression - Tabla:" & mvarGeodataSet.TablaName & ", Params = " & MatParametros.ToString)
                    ' Returns the recordset only when its own search reports success.
                    ' mvarGeodataSet is already dereferenced above, so the IsNot Nothing test here
                    ' does not protect that line.
                    If Not searchRecset.SearchExpression(MatParametros, mvarFilterTables, mvarGeodataSet, mvarDatosDXF) Then
                        Return Nothing
                    End If
                    Return searchRecset
                End If

            End SyncLock
        Catch ex As Exception
            ShowError("Catobjects.SearchExpression. ", ex, False)
            SearchExpression = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Spatial search with searchMethod against shape, combined with the layer filter in the same
    ''' way as SearchExpression. The Boolean result of the inner SearchShape is not checked, so the
    ''' recordset is returned even when that search fails.
    ''' </summary>
    Public Overridable Function SearchShape(ByVal shape As Object, ByVal searchMethod As CatObjects.SearchMethodConstants, expression As String) As RecordSet
        Try
            If shape Is Nothing Then Return Nothing
            SyncLock mvar_localObj
                ' The same previous-recordset disposal as in SearchExpression applies to shapefile
                ' connections here.
                SearchShape = getRecordset(mvarGeodataSet.TipoConexion)
                If mvarGeodataSet.TipoConexion = ConectionType.CatShapefile Then
                    If Not mvarRecsetAnterior Is Nothing Then
                        mvarRecsetAnterior.Dispose()
                    End If
                    mvarRecsetAnterior = SearchShape
                End If
                If mvarSoloLectura = True Then
                    SearchShape.SoloLectura = True
                End If
                If mvarGeodataSet IsNot Nothing Then

                    If FilterExpression <> "" Then
                        If expression = "" Then
                            expression = FilterExpression
                        Else
                            expression = "(" & FilterExpression & ") AND (" & expression & ")"
                        End If
                    End If
                    ShowInfo("SearchShape - Tabla:" & mvarGeodataSet.TablaName & ", Query = " & expression)
                    SearchShape.SearchShape(shape, searchMethod, expression, mvarFilterTables, mvarGeodataSet, mvarDatosDXF)
                End If
            End SyncLock
        Catch ex As Exception
            ShowError("Catobjects.SearchShape. ", ex, False)
            SearchShape = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parameter-based spatial search, limited to CatSDO connections like its SearchExpression
    ''' counterpart. The recordset is returned whatever its inner search reports.
    ''' </summary>
    Public Overridable Function SearchShape(ByVal shape As Object, ByVal searchMethod As CatObjects.SearchMethodConstants, MatParametros() As String) As RecordSet

        Try
            If shape Is Nothing Then Return Nothing
            SyncLock mvar_localObj
                If mvarGeodataSet.TipoConexion <> ConectionType.CatSDO Then Throw New Exception("No soportado")
                Dim searchRecset = New RecSetDirect
                If mvarSoloLectura = True Then
                    searchRecset.SoloLectura = True
                End If
                If mvarGeodataSet IsNot Nothing Then
                    If FilterExpression <> "" Then
                        MessageBox.Show("sin programar")
                    End If
                    ShowInfo("SearchShape - Tabla:" & mvarGeodataSet.TablaName & ", Params = " & MatParametros.ToString)
                    searchRecset.SearchShape(shape, searchMethod, MatParametros, mvarFilterTables, mvarGeodataSet, mvarDatosDXF)
                    Return searchRecset
                End If
            End SyncLock
        Catch ex As Exception
            ShowError("Catobjects.SearchShape. ", ex, False)
            SearchShape = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Replaces the GeoDataSet without deriving the name, shape type or symbol type as the
    ''' GeoDataSet property does. The Boolean result is always False.
    ''' </summary>
    Public Function setGeoDataSet(ByRef geoDataSet As GeoDataSet) As Boolean
        mvarGeodataSet = geoDataSet
        Return Nothing
    End Function

    ''' <summary>
    ''' The setter stores a new Bitmap built from the given image, so the caller keeps ownership of
    ''' its own bitmap and may dispose it.
    ''' </summary>
    Public Property BitMap() As System.Drawing.Bitmap
        Get

            Return mvarBitmap
        End Get


        Set(ByVal Value As System.Drawing.Bitmap)
            If Not Value Is Nothing Then
                mvarBitmap = New System.Drawing.Bitmap(CType(Value, System.Drawing.Image))
            Else
                mvarBitmap = Nothing
            End If

        End Set
    End Property
    Public Property Transparencia As Integer
        Get

            Return mvarTransparencia
        End Get
        Set(ByVal value As Integer)
            ' Clamps to 0..255; for example, -10 is stored as 0 and 300 as 255.
            If value < 0 Then value = 0
            If value > 255 Then value = 255
            mvarTransparencia = value
        End Set
    End Property
    ''' <summary>
    ''' Draws this layer's shapes inside Extension onto a printer the caller supplies, between
    ''' ComienzoDibujoMapa and FinDibujoMapa. Each shape is clipped to the view first when needed,
    ''' then drawn with the renderer, or with the layer symbol if there is no renderer.
    ''' </summary>
    Public Sub DibujaImagen(ByRef MapaDibujo As ObjPrinter, ByVal OrigiX As Integer, ByVal OrigiY As Integer, ByVal Ancho As Integer, ByVal Alto As Integer, ByVal Extension As Rectangle, ByVal Escala As Double)
        Dim ExtentIncrementado As Rectangle
        Dim ExtensionReducida As Rectangle
        Dim tmpCatRecset As RecordSet

        Try
            ExtentIncrementado = New Rectangle
            ExtentIncrementado.Top = Extension.Top
            ExtentIncrementado.Bottom = Extension.Bottom
            ExtentIncrementado.Right = Extension.Right
            ExtentIncrementado.Left = Extension.Left


            ' ExtentIncrementado grows by five times the width and height on each side. For a view
            ' 1000 wide and 500 high, it becomes 11000 by 5500. The rectangle is built assuming
            ' Top is greater than Bottom.
            ExtentIncrementado.Top = ExtentIncrementado.Top + (Extension.Height * 5)
            ExtentIncrementado.Bottom = ExtentIncrementado.Bottom - (Extension.Height * 5)
            ExtentIncrementado.Right = ExtentIncrementado.Right + (Extension.Width * 5)
            ExtentIncrementado.Left = ExtentIncrementado.Left - (Extension.Width * 5)

            'incrementamos ligeramente los bordes
            ExtensionReducida = New Rectangle
            ' This rectangle grows by 5% on each side. The same 1000 by 500 view becomes 1100 by
            ' 550. Pieces clipped to it extend slightly past the view edges.
            ExtensionReducida.Top = Extension.Top + (Extension.Height * 0.05)
            ExtensionReducida.Bottom = Extension.Bottom - (Extension.Height * 0.05)
            ExtensionReducida.Right = Extension.Right + (Extension.Width * 0.05)
            ExtensionReducida.Left = Extension.Left - (Extension.Width * 0.05)


            MapaDibujo.ComienzoDibujoMapa(OrigiX, OrigiY, Ancho, Alto, Extension.Left, Extension.Top, Escala, 0)
            Dim miSimbolo As Symbol = mvarSymbol

            MapaDibujo.SetTextColor(255)
            MapaDibujo.SetTextAlign("D", "B")
            MapaDibujo.SetBrush(16777215, 0)
            MapaDibujo.SetBkMode(False)
            ' With a transform, the view is mapped back through the inverse (iPolyMove) so the
            ' search runs in the data's own coordinates. Each shape found is then moved forward
            ' before drawing.
            If mvar_Helmert Is Nothing Then
                tmpCatRecset = SearchShape(Extension, SearchMethodConstants.moExtentOverlap, mvarFilterExpression)
            Else
                Dim tmpPoli = GeomShapeLib.ExtentAsPolygon(Extension)
                Dim iTmpPoli = mvar_Helmert.iPolyMove(tmpPoli)
                tmpCatRecset = SearchShape(iTmpPoli, SearchMethodConstants.moExtentOverlap, mvarFilterExpression)
            End If
            mvarRecsetAnterior = Nothing

            Do While Not tmpCatRecset.EOF
                ' DoEvents lets other handlers run mid-loop, including ones that start another
                ' draw, which searches into a recordset of its own.
                Application.DoEvents()
                Dim tmpColG As New Collection
                Dim tmpObj As Object = tmpCatRecset.fields("SHAPE").Value
                tmpColG.Add(tmpObj, "", "")
                ' Only line and polygon layers are clipped. A shape that ShapeOverlap does not
                ' report as overlapping the greatly enlarged extent is cut against the slightly
                ' enlarged one, and may come back as several pieces, each drawn separately.
                If mvarShapeType = ShapeTypeConstants.moShapeTypeLine Or mvarShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                    If Not ShapeOverlap(tmpObj, ExtentIncrementado, 0.01, True) Then
                        If TypeOf tmpObj Is Polygon Then
                            tmpColG = InterseccionPoligonos(tmpObj, ExtentAsPolygon(ExtensionReducida), 0.001, 0.001)
                        ElseIf TypeOf tmpObj Is Line Then
                            tmpColG = InterseccionLineaPoligono(tmpObj, ExtentAsPolygon(ExtensionReducida), False, 0.001, 0.001)
                        Else
                            ' For other shape objects, their own Intersect is used, and the
                            ' original is kept if that returns Nothing. A rectangle result is
                            ' turned into a polygon so it can be drawn through its Parts.
                            Dim TmpValor = tmpObj.Intersect(ExtensionReducida)

                            If TmpValor IsNot Nothing Then
                                tmpObj = TmpValor
                            End If
                            If tmpObj.ShapeType = ShapeTypeConstants.moShapeTypeRectangle Then
                                tmpObj = ExtentAsPolygon(tmpObj)
                            End If

                            tmpColG = New Collection
                            tmpColG.Add(tmpObj, "", "")
                        End If

                    End If

                End If

                For Each tmpObj In tmpColG
                    If mvarRenderer IsNot Nothing Then
                        DrawRenderer(MapaDibujo, mvarRenderer, tmpCatRecset, tmpObj)
                    Else
                        If Me.ShapeType = ShapeTypeConstants.moShapeTypePoint Then
                            Dim tmpPoint As Point = tmpObj

                            If mvar_Helmert IsNot Nothing Then tmpPoint = mvar_Helmert.Transform(tmpPoint)
                            ' Each single point is drawn as one part with one vertex: X goes in
                            ' the third array and Y in the fourth. The arrays have two elements,
                            ' but only index 0 is filled.
                            Dim numPartes(1) As Integer
                            Dim numPuntos(1) As Double
                            Dim valPartes(1) As Double
                            numPartes(0) = 1
                            numPuntos(0) = tmpPoint.X
                            valPartes(0) = tmpPoint.Y
                            MapaDibujo.DrawShapeXY(ShapeType, 1, 1, numPartes, numPuntos, valPartes, miSimbolo)
                        ElseIf Me.ShapeType = ShapeTypeConstants.moShapeTypeLine Then
                            Dim tmpLine As Line = tmpObj
                            If mvar_Helmert IsNot Nothing Then tmpLine = mvar_Helmert.ShapeMove(tmpLine)
                            MapaDibujo.DrawShapeXY(ShapeType, tmpLine.Parts.NumPartes, tmpLine.Parts.NumPuntos, tmpLine.Parts.Partes, tmpLine.Parts.X, tmpLine.Parts.Y, miSimbolo)
                        ElseIf Me.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                            Dim tmpPoli As Polygon = tmpObj

                            If mvar_Helmert IsNot Nothing Then tmpPoli = mvar_Helmert.PoliMove(tmpPoli)
                            MapaDibujo.DrawShapeXY(ShapeType, tmpPoli.Parts.NumPartes, tmpPoli.Parts.NumPuntos, tmpPoli.Parts.Partes, tmpPoli.Parts.X, tmpPoli.Parts.Y, miSimbolo)
                        ElseIf Me.ShapeType = ShapeTypeConstants.moShapeTypeMultipoint Then
                            ' Multipoint geometry is drawn point by point, and the transform is
                            ' applied to each point.
                            For Each ptValue As Point In tmpObj
                                Dim tmpPoint As Point
                                tmpPoint = ptValue
                                If mvar_Helmert IsNot Nothing Then tmpPoint = mvar_Helmert.Transform(tmpPoint)
                                Dim numPartes(1) As Integer
                                Dim numPuntos(1) As Double
                                Dim valPartes(1) As Double
                                numPartes(0) = 1
                                numPuntos(0) = tmpPoint.X
                                valPartes(0) = tmpPoint.Y
                                MapaDibujo.DrawShapeXY(ShapeType, 1, 1, numPartes, numPuntos, valPartes, miSimbolo)
                            Next

                        Else
                            If mvar_Helmert IsNot Nothing Then tmpObj = mvar_Helmert.ShapeMove(tmpObj)
                            MapaDibujo.DrawShapeXY(ShapeType, tmpObj.Parts.NumPartes, tmpObj.Parts.NumPuntos, tmpObj.Parts.Partes, tmpObj.Parts.X, tmpObj.Parts.Y, miSimbolo)
                        End If
                    End If
                Next

                tmpCatRecset.MoveNext()
            Loop


            MapaDibujo.FinDibujoMapa()
        Catch ex As Exception
            ShowError("DibujaImagen", ex, True)
        End Try

    End Sub
    ''' <summary>
    ''' Draws the layer into a new transparent bitmap stored in mvarBitmap. The drawing is skipped
    ''' when the extent and scale match the last completed drawing and forzarDibujado is False. In
    ''' that case the cached bitmap is kept.
    ''' </summary>
    Public Sub DibujaBMP(ByVal bmpAncho As Integer, ByVal bmpAlto As Integer, ByVal Extension As Rectangle _
    , ByVal Escala As Double, ByVal forzarDibujado As Boolean)
        Dim tmpCatRecset As RecordSet
        Dim miObjPrinter As ObjPrinter = Nothing
        Dim bmpDib As cDIBSection = Nothing
        Try
            mvarCancelarBmp = False
            ' After Dispose, the cached extent is Nothing and nothing is drawn.
            If mvarExtentZoomActual Is Nothing Then Return
            If mvarExtentZoomActual.Left <> Extension.Left _
                Or mvarExtentZoomActual.Right <> Extension.Right _
                Or mvarExtentZoomActual.Top <> Extension.Top _
                Or mvarExtentZoomActual.Bottom <> Extension.Bottom _
                Or forzarDibujado _
                Or mvarEscalaZoomActual <> Escala Then
                ' The old bitmap is released before the size check, so a zero width or height
                ' leaves the layer with no bitmap.
                If Not (mvarBitmap Is Nothing) Then
                    mvarBitmap.Dispose()
                    mvarBitmap = Nothing
                End If
                If bmpAlto = 0 Or bmpAncho = 0 Then Return
                mvarFinDibujoBmp = False

                miObjPrinter = New ObjPrinter
                bmpDib = miObjPrinter.CreaBMPTransparente(bmpAncho, bmpAlto, Resolucion)

                miObjPrinter.ComienzoDibujoMapa(0, 0, bmpAncho * Resolucion, bmpAlto * Resolucion, Extension.Left, Extension.Top, Escala, 0)
                miObjPrinter.SetModoDibujo(9)
                Dim miSimbolo As Symbol = mvarSymbol


                miObjPrinter.SetTextColor(255)
                miObjPrinter.SetTextAlign("D", "B")
                miObjPrinter.SetBrush(16777215, 0)
                miObjPrinter.SetBkMode(False)
                If mvar_Helmert Is Nothing Then
                    tmpCatRecset = SearchShape(Extension, SearchMethodConstants.moExtentOverlap, mvarFilterExpression)
                Else

                    Dim tmpPoli = GeomShapeLib.ExtentAsPolygon(Extension)
                    Dim iTmpPoli = mvar_Helmert.iPolyMove(tmpPoli)
                    tmpCatRecset = SearchShape(iTmpPoli, SearchMethodConstants.moExtentOverlap, mvarFilterExpression)
                End If
                mvarRecsetAnterior = Nothing
                Do While Not tmpCatRecset.EOF
                    ' Setting CancelaBmp to True from elsewhere stops the loop at the next row.
                    ' mvarFinDibujoBmp stays False, and the cached extent and scale are not
                    ' updated, so the next call draws again.
                    If mvarCancelarBmp Then Exit Sub
                    If Not mvarCancelarBmp Then ' si esta pendiente un dibujarbmp lo matamos porque vamos a hacerlo otra vez
                        If mvarRenderer IsNot Nothing Then
                            DrawRenderer(miObjPrinter, mvarRenderer, tmpCatRecset, tmpCatRecset.fields("SHAPE").Value)
                        Else
                            If Me.ShapeType = ShapeTypeConstants.moShapeTypePoint Then
                                Dim tmpPoint As Point = tmpCatRecset.fields("SHAPE").Value
                                If mvar_Helmert IsNot Nothing Then tmpPoint = mvar_Helmert.Transform(tmpPoint)
                                Dim numPartes(1) As Integer
                                Dim numPuntos(1) As Double
                                Dim valPartes(1) As Double
                                numPartes(0) = 1
                                numPuntos(0) = tmpPoint.X
                                valPartes(0) = tmpPoint.Y
                                miObjPrinter.DrawShapeXY(ShapeType, 1, 1, numPartes, numPuntos, valPartes, miSimbolo)
                            ElseIf Me.ShapeType = ShapeTypeConstants.moShapeTypeLine Then
                                Dim tmpLine As Line = tmpCatRecset.fields("SHAPE").Value
                                If mvar_Helmert IsNot Nothing Then tmpLine = mvar_Helmert.ShapeMove(tmpLine)
                                miObjPrinter.DrawShapeXY(ShapeType, tmpLine.Parts.NumPartes, tmpLine.Parts.NumPuntos, tmpLine.Parts.Partes, tmpLine.Parts.X, tmpLine.Parts.Y, miSimbolo)
                            ElseIf Me.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                                Dim tmpPoli As Polygon = tmpCatRecset.fields("SHAPE").Value
                                If mvar_Helmert IsNot Nothing Then tmpPoli = mvar_Helmert.PoliMove(tmpPoli)
                                miObjPrinter.DrawShapeXY(ShapeType, tmpPoli.Parts.NumPartes, tmpPoli.Parts.NumPuntos, tmpPoli.Parts.Partes, tmpPoli.Parts.X, tmpPoli.Parts.Y, miSimbolo)
                            ElseIf Me.ShapeType = ShapeTypeConstants.moShapeTypeMultipoint Then
                                ' Multipoint layers may hold either plain points or point
                                ' collections in SHAPE, and both forms are drawn as single points.
                                Dim tmpObj As Object = tmpCatRecset.fields("SHAPE").Value
                                If TypeOf tmpObj Is Point Then
                                    Dim tmpPoint As Point = tmpCatRecset.fields("SHAPE").Value
                                    If mvar_Helmert IsNot Nothing Then tmpPoint = mvar_Helmert.Transform(tmpPoint)
                                    Dim numPartes(1) As Integer
                                    Dim numPuntos(1) As Double
                                    Dim valPartes(1) As Double
                                    numPartes(0) = 1
                                    numPuntos(0) = tmpPoint.X
                                    valPartes(0) = tmpPoint.Y
                                    miObjPrinter.DrawShapeXY(ShapeType, 1, 1, numPartes, numPuntos, valPartes, miSimbolo)
                                Else
                                    For Each ptValue As Point In tmpCatRecset.fields("SHAPE").Value
                                        Dim tmpPoint As Point
                                        tmpPoint = ptValue
                                        If mvar_Helmert IsNot Nothing Then tmpPoint = mvar_Helmert.Transform(tmpPoint)
                                        Dim numPartes(1) As Integer
                                        Dim numPuntos(1) As Double
                                        Dim valPartes(1) As Double
                                        numPartes(0) = 1
                                        numPuntos(0) = tmpPoint.X
                                        valPartes(0) = tmpPoint.Y
                                        miObjPrinter.DrawShapeXY(ShapeType, 1, 1, numPartes, numPuntos, valPartes, miSimbolo)
                                    Next
                                End If

                            Else
                                Dim tmpPoli = tmpCatRecset.fields("SHAPE").Value
                                If mvar_Helmert IsNot Nothing Then tmpPoli = mvar_Helmert.ShapeMove(tmpPoli)
                                miObjPrinter.DrawShapeXY(ShapeType, tmpPoli.Parts.NumPartes, tmpPoli.Parts.NumPuntos, tmpPoli.Parts.Partes, tmpPoli.Parts.X, tmpPoli.Parts.Y, miSimbolo)

                            End If
                        End If

                    End If

                    tmpCatRecset.MoveNext()
                Loop
                ' A cancellation that arrives after the last row also drops the result, before the
                ' cached extent and scale are updated.
                If CancelaBmp Then Return
                mvarExtentZoomActual = Extension
                mvarEscalaZoomActual = Escala

                miObjPrinter.Dispose()
                ' The bitmap is cloned out of the DIB section before the section is disposed, so
                ' mvarBitmap does not depend on it.
                mvarBitmap = CType(bmpDib.Bitmap.Clone(), Bitmap)
                bmpDib.Dispose()
                mvarFinDibujoBmp = True
            End If
        Catch ex As Exception
            mvarFinDibujoBmp = True
        Finally
            ' A drawing cancelled mid-loop or after it, or failed, releases the printer and
            ' the DIB section here too.
            If miObjPrinter IsNot Nothing Then miObjPrinter.Dispose()
            If bmpDib IsNot Nothing Then bmpDib.Dispose()
        End Try
        mvarCancelarBmp = True
    End Sub
    ''' <summary>
    ''' Picks a symbol and/or text symbol for the current record from the renderer, then draws
    ''' lShape with them. Group renderers recurse once per child, so each child draws the same shape
    ''' again. Exceptions only go to ShowDebug.
    ''' </summary>
    Private Sub DrawRenderer(ByRef prn As ObjPrinter, ByVal Renderer As Object, ByRef RecSet As RecordSet, ByVal lShape As Object)
        Try
            Dim objSym As Symbol

            Dim txtSym As TextSymbol

            Dim xField As String = ""
            Dim yField As String = ""
            Dim txtField As String = ""
            ' Local copy of the layer shape type, so a label renderer can switch line labels to
            ' point placement without changing the layer.
            Dim lShapeType As CatObjects.ShapeTypeConstants = ShapeType
            If TypeOf (Renderer) Is GroupRenderer Then
                For i As Integer = 0 To Renderer.count - 1
                    DrawRenderer(prn, Renderer.renderer(i), RecSet, lShape)

                Next
                Exit Sub
            End If
            Select Case True
                Case TypeOf Renderer Is ValueMapRenderer
                    Dim vR As ValueMapRenderer = DirectCast(Renderer, ValueMapRenderer)
                    With vR
                        ' Takes the symbol of the first value equal to the trimmed field text,
                        ' with Nothing treated as "". If no value matches, objSym stays Nothing
                        ' and no shape is drawn.
                        For i As Integer = 1 To .ValueCount
                            If Trim(nvl(RecSet.fields(vR.Field).Value, "")) = nvl(vR.Value(i - 1), "") Then
                                objSym = vR.Symbol(i - 1)
                                Exit For
                            End If
                        Next
                    End With
                Case TypeOf Renderer Is ClassBreaksRenderer
                    Dim cR As ClassBreaksRenderer
                    cR = DirectCast(Renderer, ClassBreaksRenderer)
                    With cR
                        ' The loop runs from 0 to BreakCount inclusive and keeps the symbol of the
                        ' first break the value is below. With breaks 10 and 20, a value of 15
                        ' fails 15<10 at i=0 and passes 15<20 at i=1, so symbol 1 is used.
                        For i As Integer = 0 To .BreakCount
                            objSym = cR.Symbol(i)
                            If RecSet.fields(cR.Field).Value < cR(i) Then
                                Exit For
                            End If
                        Next
                    End With

                Case TypeOf Renderer Is LabelRenderer
                    Dim lR As LabelRenderer
                    lR = DirectCast(Renderer, LabelRenderer)
                    txtSym = lR.Symbol(0)
                    ' When the label field is missing, txtField stays "" and an empty label is
                    ' still drawn.
                    If RecSet.fields(lR.Field) IsNot Nothing Then
                        txtField = Trim(RecSet.fields(lR.Field).Value.ToString()) & ""
                    Else
                        '2014.05.06 09:09:35   si no el campo de texto esta vacio
                        '                      se imprime logicamente todo vacio
                        '                      si que hay sincronisma entre campos
                    End If
                    xField = lR.XOffsetField
                    yField = lR.YOffsetField
                    ' The offset fields are used only when the X offset field exists in the
                    ' recordset; otherwise both are cleared and placement falls back to
                    ' coordinates or the centroid. Only the X field is checked, and the Y field is
                    ' assumed to be present with it.
                    Dim fieldExist As Boolean = False
                    For Each campo As Field In RecSet.fields
                        If campo.Name = xField Then
                            fieldExist = True
                            Exit For
                        End If
                    Next
                    If Not fieldExist Then
                        xField = ""
                        yField = ""
                    End If

                    ' With DrawBackground, the layer symbol is drawn under the label.
                    If lR.DrawBackground Then
                        objSym = mvarSymbol
                    End If
                    ' For DXF and GDAL sources, line labels are placed as points at the first
                    ' vertex of the line, through the point branch below.
                    If mvarGeodataSet.TipoConexion = ConectionType.CatDXF Or mvarGeodataSet.TipoConexion = ConectionType.catGDAL Then
                        If lShapeType = ShapeTypeConstants.moShapeTypeLine Then
                            lShapeType = ShapeTypeConstants.moShapeTypePoint
                        End If
                    End If

                ' LabelPlacer sets no symbol, so nothing is drawn for it.
                Case TypeOf Renderer Is LabelPlacer
                Case Renderer Is Nothing
                    Exit Sub
            End Select

            If lShapeType = ShapeTypeConstants.moShapeTypePoint Or lShapeType = ShapeTypeConstants.moShapeTypeMultipoint Then
                Dim tmpPunto As Point
                ' Lines reaching the point branch, from the label case above, are reduced to their
                ' first vertex.
                If TypeOf (lShape) Is Line Then
                    Dim tmpLine As Line = lShape
                    tmpPunto = tmpLine.Parts.Item(0).Item(0)
                Else
                    tmpPunto = lShape
                End If
                If mvar_Helmert IsNot Nothing Then tmpPunto = mvar_Helmert.Transform(tmpPunto)
                Dim numPartes(1) As Integer
                Dim numPuntos(1) As Double
                Dim valPartes(1) As Double
                numPartes(0) = 1
                numPuntos(0) = tmpPunto.X
                valPartes(0) = tmpPunto.Y

                If objSym IsNot Nothing Then prn.DrawShapeXY(lShapeType, 1, 1, numPartes, numPuntos, valPartes, objSym)
                If txtSym IsNot Nothing Then prn.DrawTextXY(txtField, 1, 1, numPartes, numPuntos, valPartes, txtSym)
            ElseIf lShapeType = ShapeTypeConstants.moShapeTypeLine Then
                Dim tmpLine As Line
                tmpLine = lShape
                If mvar_Helmert IsNot Nothing Then tmpLine = mvar_Helmert.ShapeMove(tmpLine)
                If objSym IsNot Nothing Then prn.DrawShapeXY(ShapeType, tmpLine.Parts.NumPartes, tmpLine.Parts.NumPuntos, tmpLine.Parts.Partes, tmpLine.Parts.X, tmpLine.Parts.Y, objSym)
                If txtSym IsNot Nothing Then prn.DrawTextXY(txtField, tmpLine.Parts.NumPartes, tmpLine.Parts.NumPuntos, tmpLine.Parts.Partes, tmpLine.Parts.X, tmpLine.Parts.Y, txtSym)
            ElseIf lShapeType = ShapeTypeConstants.moShapeTypePolygon Then
                Dim tmpPoli As Polygon
                tmpPoli = lShape
                If mvar_Helmert IsNot Nothing Then tmpPoli = mvar_Helmert.PoliMove(tmpPoli)
                If objSym IsNot Nothing Then prn.DrawShapeXY(ShapeType, tmpPoli.Parts.NumPartes, tmpPoli.Parts.NumPuntos, tmpPoli.Parts.Partes, tmpPoli.Parts.X, tmpPoli.Parts.Y, objSym)
                If txtSym IsNot Nothing Then 'si no tiene simbolo de texto no pintamos
                    Dim numPartes(1) As Integer
                    numPartes(0) = 1
                    Dim numPuntos(1) As Double
                    Dim valPartes(1) As Double
                    numPartes(0) = 1
                    ' Offset fields place the label relative to the centroid of the polygon after
                    ' the transform, and the offsets themselves are not transformed. For example,
                    ' a centroid of (100, 200) with offsets (5, -3) puts the label at (105, 197).
                    If xField <> "" Then
                        Dim txtX As Double = RecSet.fields(xField).Value
                        Dim txtY As Double = RecSet.fields(yField).Value
                        Dim cnt As Point = GeomLib.polyCentroid(tmpPoli)
                        numPuntos(0) = cnt.X + txtX
                        valPartes(0) = cnt.Y + txtY
                    Else
                        ' Without offset fields, a COORX/COORY pair in the record gives the label
                        ' point, moved by the Helmert transform if one is set. When there is no
                        ' COORX field, the polygon's own centroid is used.
                        If RecSet.fields("COORX") Is Nothing Then
                            numPuntos(0) = tmpPoli.Centroid.X
                            valPartes(0) = tmpPoli.Centroid.Y
                        Else
                            If mvar_Helmert Is Nothing Then
                                numPuntos(0) = RecSet.fields("COORX").Value
                                valPartes(0) = RecSet.fields("COORY").Value
                            Else
                                ' 2015.02.27 15:39:16 hay que transformar las coordenadas
                                Dim tmpPt = New Point
                                tmpPt.X = RecSet.fields("COORX").Value
                                tmpPt.Y = RecSet.fields("COORY").Value
                                tmpPt = mvar_Helmert.Transform(tmpPt)
                                numPuntos(0) = tmpPt.X
                                valPartes(0) = tmpPt.Y
                            End If
                        End If
                    End If
                    prn.DrawTextXY(txtField, 1, 1, numPartes, numPuntos, valPartes, txtSym)
                End If
            Else
                Dim tmpShape As Object = lShape
                If mvar_Helmert IsNot Nothing Then tmpShape = mvar_Helmert.ShapeMove(tmpShape)
                If objSym IsNot Nothing Then prn.DrawShapeXY(ShapeType, tmpShape.Parts.NumPartes, tmpShape.Parts.NumPuntos, tmpShape.Parts.Partes, tmpShape.Parts.X, tmpShape.Parts.Y, objSym)
                If txtSym IsNot Nothing Then prn.DrawTextXY(txtField, tmpShape.Parts.NumPartes, tmpShape.Parts.NumPuntos, tmpShape.Parts.Partes, tmpShape.Parts.X, tmpShape.Parts.Y, txtSym)

            End If
        Catch ex As Exception
            ShowDebug("DrawRenderer. Error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' DibujaBMP polls this on every row. Setting True cancels a drawing in progress, and DibujaBMP
    ''' itself sets it True again when it finishes.
    ''' </summary>
    Public Property CancelaBmp As Boolean
        Get
            Return mvarCancelarBmp
        End Get
        Set(value As Boolean)
            System.Threading.Interlocked.Exchange(mvarCancelarBmp, value)
        End Set
    End Property
    ''' <summary>
    ''' True once DibujaBMP has finished or failed. It stays False after a cancelled drawing.
    ''' </summary>
    Public ReadOnly Property FindibujoBmp As Boolean
        Get
            Return mvarFinDibujoBmp
        End Get
    End Property

    ''' <summary>
    ''' Sets the affine transform used for searching and drawing, with the layer offsets added to
    ''' the two translation terms. For example, CX=100 with Xoffset=5 gives cx=105.
    ''' </summary>
    Public Sub SetHelmert(ByVal AX As Double, ByVal BX As Double, ByVal CX As Double, ByVal AY As Double, ByVal BY As Double, ByVal CY As Double)
        ' The cached transformed extent depends on the transform, so it is cleared on every call.
        mvarExtentHuso = Nothing
        ' The identity (AX=1, BY=1, all other terms 0) with zero offsets removes the transform
        ' altogether instead of storing one that changes nothing.
        If mvarXoffset = 0 And mvarYoffset = 0 Then
            If AX = 1 Then
                If BX = 0 And CX = 0 And AY = 0 And BY = 1 And CY = 0 Then
                    mvar_Helmert = Nothing
                    Exit Sub
                End If
            End If
        End If
        mvar_Helmert = New Helmert
        mvar_Helmert.AX = AX
        mvar_Helmert.BX = BX
        mvar_Helmert.cx = CX + mvarXoffset
        mvar_Helmert.AY = AY
        mvar_Helmert.BY = BY
        mvar_Helmert.cy = CY + mvarYoffset
    End Sub

    Public Property Proyeccion As Object
        Get
            Proyeccion = mvar_Proyeccion
        End Get
        Set(value As Object)
            mvar_Proyeccion = value
        End Set
    End Property

    Public Property EscalaMin As Integer
        Get
            EscalaMin = mvar_EscalaMin
        End Get
        Set(value As Integer)
            mvar_EscalaMin = value
        End Set
    End Property

    Public Property EscalaMax As Integer
        Get
            EscalaMax = mvar_EscalaMax
        End Get
        Set(value As Integer)
            mvar_EscalaMax = value
        End Set
    End Property

    ''' <summary>
    ''' Disposes the GeoDataSet and clears the filter, renderer and cached extent. The cleared
    ''' extent makes later DibujaBMP calls return without drawing. The cached bitmap is not disposed
    ''' here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If mvarGeodataSet IsNot Nothing Then mvarGeodataSet.Dispose()
        mvarFilterExpression = ""
        mvarFilterTables = Nothing
        mvarRenderer = Nothing
        mvarExtentZoomActual = Nothing

    End Sub

    Public Property Xoffset As Double
        Get
            Return mvarXoffset
        End Get
        Set(value As Double)
            mvarXoffset = value
        End Set
    End Property

    Public Property yoffset As Double
        Get
            Return mvarYoffset
        End Get
        Set(value As Double)
            mvarYoffset = value
        End Set
    End Property
    ''' <summary>
    ''' Writes one field of one DBF record and returns the previous value. This works only for
    ''' shapefile connections; other connection types, or an exception, return Nothing.
    ''' </summary>
    Public Overridable Function UpdateCampo(ByVal Fid As Integer, ByVal Campo As String, ByVal Valor As Object) As Object

        Try
            If mvarGeodataSet.TipoConexion = ConectionType.CatShapefile Then
                ' The previous search's recordset is disposed before the DBF record is written.
                If Not mvarRecsetAnterior Is Nothing Then
                    mvarRecsetAnterior.Dispose()
                End If
                Dim connDbf As FicheroDBASE = mvarGeodataSet.connDBF
                ' The record is read first so the old value can be returned, and the record is
                ' then written back with the new value in Campo.
                connDbf.ReadRecord2(Fid)
                Dim tmpValor = connDbf.Fields(Campo).value
                connDbf.Fields(Campo).value = Valor
                connDbf.WriteRecord2(Fid)
                Return tmpValor
            End If
        Catch ex As Exception
            ShowError("UpdateCampo", ex, False)
            Return Nothing
        End Try
    End Function
End Class
