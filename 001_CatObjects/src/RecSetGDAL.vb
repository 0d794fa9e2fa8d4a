' Serves a DataTable that was loaded beforehand as a forward-only cursor with the RecordSet
' interface, filtered by an optional where clause and an optional search geometry.
' SearchExpression or SearchShape stores the dataset, picks or copies the rows into mvarDt, builds
' Fields from the columns and calls MoveNext to land on the first match. MoveNext loads the
' current row into the shared mvarRowHolder, so every field reads that row, and it sets a
' synthetic FeatureId to the row position plus one. Edit and AddNew record the edited index that
' Update checks, and Update widens the dataset extent with the edited shape.
Option Explicit On

Imports System.Collections.Generic
Imports GeoAPI.Geometries

Public Class RecSetGDAL
    Inherits RecordSet
    Implements IEnumerable, IDisposable
#Region "Declaraciones de propiedades y variables"
#Region "Propiedades y variables de RecordSet"
    Protected mvarFields As Fields
    ''' <summary>
    ''' Search geometry, late bound; when it is Nothing, MoveNext applies no spatial filter and
    ''' stops on the next row.
    ''' </summary>
    Protected mvarShapeBusqueda
    Private mvarWhere As String
    Protected mvarEOF As Boolean
    ''' <summary>
    ''' Chooses the test in ShapeCumpleCondicion; the constructor sets extent overlap as the
    ''' default.
    ''' </summary>
    Protected mvarMetodoBusqueda As SearchMethodConstants
    Protected mvarUpdatable As Boolean
    Private mvarTableDesc As TableDesc
    Private mvarGeoDataset As GeoDataSet
#End Region
    ''' <summary>
    ''' Rows the cursor walks; with a where clause this is a filtered copy, otherwise the very table
    ''' the caller passed in.
    ''' </summary>
    Protected mvarDt As DataTable
    ''' <summary>
    ''' Only the Count getter writes this cache.
    ''' </summary>
    Private mvarCount As Integer

    Private mvarTipoLayer As TiposCAD
    Protected mvarNReg As Integer 'Indica la fila que tenemos en memoria actualmente
    ''' <summary>
    ''' Update throws unless this equals mvarNReg, so each Update must follow an Edit or AddNew on
    ''' the same row.
    ''' </summary>
    Protected mvarRegistroEditado As Integer 'Indica la fila que está siendo editada
    ''' <summary>
    ''' Synthetic field that is not a table column; its value is the cursor index plus one, e.g. row
    ''' 0 gives 1.
    ''' </summary>
    Protected mvarCampoFeatureId As Field
#End Region

    Private Enum TiposCAD
        CADArea
        CADLine
        CADPoint
        CADText
    End Enum

    ''' <summary>
    ''' EOF stays True until a search positions the cursor; any constructor failure is only
    ''' reported.
    ''' </summary>
    Friend Sub New()
        MyBase.New()

        Try
            mvarEOF = True
            mvarMetodoBusqueda = SearchMethodConstants.moExtentOverlap

            mvarFields = New Fields
            mvarUpdatable = False
         Catch ex As Exception
            ShowError("RecordSet.New", Nothing, False)
        End Try

    End Sub

    ''' <summary>
    ''' Appends the row to mvarDt, so with a where clause it goes into the filtered copy and not
    ''' into the source table.
    ''' </summary>
    Public Overrides Sub AddNew()
        Dim Field As Field
        Dim row As DataRow = mvarDt.NewRow
        mvarDt.Rows.Add(row)

        ' Moves the cursor to the new row, whose FeatureId becomes the new row count, e.g. 4 when
        ' three rows already existed.
        mvarNReg = mvarDt.Rows.Count - 1
        mvarRowHolder.Row = row
        mvarCampoFeatureId.Value = mvarNReg + 1  'El id del último objeto

        For Each Field In mvarFields
            ' FeatureId is skipped because the table has no such column and row(Field.Name) would
            ' throw.
            If Field.Name <> "FeatureId" Then
                If System.DBNull.Value.Equals(row(Field.Name)) Then
                    'Valores por defecto
                    Select Case Field.Type
                                ' Only double and string fields get defaults; fields of other
                                ' types stay DBNull.
                                Case FieldTypeConstants.moDouble : row(Field.Name) = 0
                                Case FieldTypeConstants.moString : row(Field.Name) = ""
                            End Select
                        End If

            End If

        Next Field
        ' Marks the new row as edited so that the Update check passes without a separate Edit.
        mvarRegistroEditado = mvarNReg
        ' Nothing means the new record had no earlier shape.
        mvarViejaShape = Nothing
    End Sub

    Public Overrides Property AutoFlush() As Boolean
        Get

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Overrides Function CalculateStatistics(fieldName As String) As Statistics
        Return Nothing
    End Function

    Public Overrides Sub CancelUpdate()

    End Sub

    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' -1 means unknown when a where clause is set. Otherwise the row count is read from
            ' the table on each call.
            If mvarWhere = "" Then
                ' A where clause that is Nothing also lands here, because VB compares Nothing
                ' equal to an empty string.
                mvarCount = mvarDt.Rows.Count
                Return mvarCount
            Else
                Return -1
            End If
        End Get
    End Property

    Public Overrides Sub Delete()

    End Sub

    ''' <summary>
    ''' Only drops references; the DataTable and the row holder are left untouched.
    ''' </summary>
    Public Overrides Sub Dispose() Implements IDisposable.Dispose
        mvarFields = Nothing
        mvarShapeBusqueda = Nothing
        mvarGeoDataset = Nothing
        mvarExtentBusqueda = Nothing
    End Sub

    Public Overrides Sub Edit()
        If Not mvarUpdatable Then
            Throw New InvalidOperationException("Recordset no editable")
        Else
            ' Works on whichever row the cursor last loaded, so MoveNext or AddNew must come
            ' first.
            mvarRowHolder.Row.BeginEdit()

            mvarRegistroEditado = mvarNReg

            ' Keeps the shape as it was before editing, read straight from the row's SHAPE column.
            mvarViejaShape = mvarRowHolder.Row.Item("SHAPE")
        End If

    End Sub

    Public Overrides ReadOnly Property EditMode() As Integer
        Get

        End Get
    End Property

    Public Overrides ReadOnly Property EOF() As Boolean
        Get
            ' Set by MoveNext; it stays True when no further row matches.
            EOF = mvarEOF
        End Get
    End Property

    Public Overrides ReadOnly Property fields() As Fields
        Get
            fields = mvarFields
        End Get
    End Property

    ''' <summary>
    ''' Starts again before the first row, as the searches do, so the cursor lands on the first
    ''' match.
    ''' </summary>
    Public Overrides Sub MoveFirst()
        mvarNReg = -1
        MoveNext()
    End Sub

    ''' <summary>
    ''' Advances to the next row that matches the search geometry, or to the very next row when
    ''' there is none.
    ''' </summary>
    Public Overrides Sub MoveNext()
        'Necesario buscar porque nunca lo contabiliza EOF
        Try

            Dim CumpleCondicion As Boolean
            Dim EOFIndicator As Boolean 'indica que puede ser el último registro
            Dim i As Integer

            EOFIndicator = False
            CumpleCondicion = False
            ' Assumed at the end until a row is found, so an exception or an exhausted scan leaves
            ' EOF True.
            mvarEOF = True

            mvarNReg = mvarNReg + 1

            Select Case mvarTipoLayer
                Case TiposCAD.CADArea, TiposCAD.CADLine, TiposCAD.CADPoint

                    ' Trace with three rows, a search shape and only row 2 matching: i=0 and i=1
                    ' fail, i=2 matches, and the cursor stops at 2 with FeatureId 3. If nothing
                    ' matches, the loop ends with i=3, which equals the count.
                    For i = mvarNReg To mvarDt.Rows.Count - 1
                        If mvarShapeBusqueda IsNot Nothing Then
                            If ShapeCumpleCondicion(mvarDt.Rows(i).Item("SHAPE")) Then
                                mvarNReg = i
                                Exit For
                            End If
                        Else
                            ' With no search shape, the first row tried is taken.
                            Exit For
                        End If
                        mvarNReg = i
                    Next

                    ' i equals the row count only when the loop ran to the end without Exit For,
                    ' which includes an empty table where the loop never runs.
                    If i = mvarDt.Rows.Count Then
                        EOFIndicator = True
                    End If

                    If Not EOFIndicator Then
                        mvarEOF = False
                        ' Swapping the holder's Row makes every field built in SetFields read the
                        ' new row; on EOF the previous row stays loaded.
                        mvarRowHolder.Row = mvarDt.Rows(mvarNReg)
                        mvarCampoFeatureId.Value = mvarNReg + 1
                    End If
                            ' Text layers are not filtered by geometry; the new index is only
                            ' checked against the row count.
                            Case TiposCAD.CADText

                    If mvarNReg = mvarDt.Rows.Count Then
                        EOFIndicator = True
                    End If

                    If Not EOFIndicator Then
                        mvarEOF = False
                        mvarRowHolder.Row = mvarDt.Rows(mvarNReg)
                        mvarCampoFeatureId.Value = mvarNReg + 1
                    End If
            End Select
        Catch ex As Exception
            'Salir del bucle si llegamos todo al final
            ShowError("RecSetDXF.MoveNext", Nothing, False)

        End Try

    End Sub

    Public Overrides Sub MovePrevious()
    End Sub
    ''' <summary>
    ''' Positions on the first row that satisfies only the where clause; any previous search shape
    ''' and extent are cleared, so geometry plays no part.
    ''' </summary>
    Friend Overrides Function SearchExpression(ByVal clausulaWhere As String, FilterTables As Strings, ByRef geoDataSet As GeoDataSet, Optional dt As DataTable = Nothing) As Boolean
        'Nos posicionamos en un objeto geográfico siguiente que cumpla 
        'la condición
        Try
            mvarGeoDataset = geoDataSet
            mvarTableDesc = mvarGeoDataset.TableDesc  'Almacenamos el puntero para después
            mvarShapeBusqueda = Nothing
            mvarExtentBusqueda = Nothing
            mvarWhere = clausulaWhere

            Dim Tabla As String = mvarGeoDataset.TablaName
            ' The word is compared with bracketed CAD table names; a name that matches none is
            ' treated as a line layer.
            Tabla = GetFirstWord(Tabla, "]", True)
            Select Case Tabla
                Case "[GCADArea"
                    mvarTipoLayer = TiposCAD.CADArea
                Case "[GCADLine"
                    mvarTipoLayer = TiposCAD.CADLine
                Case "[GCADPoint"
                    mvarTipoLayer = TiposCAD.CADPoint
                Case "[GCADText"
                    ' Text tables get the point type here, so they take the geometry branch of
                    ' MoveNext.
                    mvarTipoLayer = TiposCAD.CADPoint
                Case Else
                    mvarTipoLayer = TiposCAD.CADLine
            End Select

            'El sql no nos lo puede hacer
            If mvarWhere <> "" Then
                Dim rows As DataRow()
                Dim row As DataRow
                Dim newDt As DataTable = New DataTable
                ' DataTable.Select runs the clause over dt, and Clone and ImportRow copy the hits
                ' into a new table with the same schema, so later edits do not reach dt.
                rows = dt.Select(mvarWhere) 'dt has all the records
                newDt = dt.Clone()
                For Each row In rows
                    newDt.ImportRow(row)
                Next row
                mvarDt = newDt
            Else
                mvarDt = dt
            End If
            ' Fields are built from dt's columns, which the clone shares, so they are the same
            ' with or without a filter.
            SetFields(dt)
            ' Starting at -1 lets the first MoveNext test row 0.
            mvarNReg = -1
            'Se posiciona en el primer registro como en cursores OLEDB
            MoveNext()

            ' Returns True even when no row matches; callers must check EOF.
            SearchExpression = True

        Catch ex As Exception
            ShowError("SearchExpression", ex, True)
            SearchExpression = False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the field list on each search, discarding the previous fields and FeatureId.
    ''' </summary>
    Friend Sub SetFields(dt As DataTable)
        Dim column As DataColumn
        Dim field As FieldMemory

        mvarFields = New Fields
        For Each column In dt.Columns
            field = New FieldMemory
            field.Name = column.ColumnName
            field.DefinedSize = column.MaxLength

            Select Case True
                Case column.DataType Is GetType(String)
                    field.Type = FieldTypeConstants.moString
                ' Integer columns are exposed as doubles; unlisted column types keep the field's
                ' default type.
                Case column.DataType Is GetType(Int32), column.DataType Is GetType(Integer)
                    field.Type = FieldTypeConstants.moDouble
                Case column.DataType Is GetType(Double), column.DataType Is GetType(Single)
                    field.Type = FieldTypeConstants.moDouble
                Case Else
                    'Error
            End Select
            ' Every field gets the same holder instance, so moving the cursor needs no rebuild of
            ' the fields.
            field.RowHolder = mvarRowHolder
            mvarFields.Add(field)
        Next

        'Creamos el campo FeatureId que no existe
        mvarCampoFeatureId = New Field
        mvarCampoFeatureId.Name = "FeatureId"
        mvarCampoFeatureId.DefinedSize = 10
        ' FeatureId goes last, after all the table columns.
        mvarFields.Add(mvarCampoFeatureId)
    End Sub

    ''' <summary>
    ''' Like SearchExpression, but it also stores the search geometry and method that MoveNext tests
    ''' each row against.
    ''' </summary>
    Friend Overrides Function SearchShape(ByVal shapeBusqueda As Object, ByVal metodoBusqueda As SearchMethodConstants, ByVal clausulaWhere As String, FilterTables As Strings,
                                          ByRef geoDataSet As GeoDataSet, Optional dt As DataTable = Nothing) As Boolean
        'Nos posicionamos en un objeto geográfico siguiente que cumpla la condición
        Try

            mvarGeoDataset = geoDataSet
            mvarTableDesc = mvarGeoDataset.TableDesc  'Almacenamos el puntero para después

            mvarShapeBusqueda = shapeBusqueda
            mvarWhere = clausulaWhere
            mvarMetodoBusqueda = metodoBusqueda

            'Almacenamos el extent búsqueda (como mínimo en la primera actualización)
            If TypeOf shapeBusqueda Is Rectangle Then
                ' A point becomes a zero-size rectangle, e.g. (5,7) gives Left=Right=5 and
                ' Top=Bottom=7; any other shape gives its own Extent.
                mvarExtentBusqueda = CType(shapeBusqueda, Rectangle)
            ElseIf TypeOf shapeBusqueda Is Point Then
                mvarExtentBusqueda = New Rectangle
                mvarExtentBusqueda.Bottom = shapeBusqueda.Y
                mvarExtentBusqueda.Top = shapeBusqueda.Y
                mvarExtentBusqueda.Left = shapeBusqueda.X
                mvarExtentBusqueda.Right = shapeBusqueda.X
            Else
                ' A Nothing shape fails here and ends in the catch, which returns False; SetDatos
                ' instead handles Nothing explicitly.
                mvarExtentBusqueda = shapeBusqueda.Extent
            End If

            'El sql no nos lo puede hacer
            If mvarWhere <> "" Then
                Dim rows As DataRow()
                Dim row As DataRow
                Dim newDt As DataTable = New DataTable
                rows = dt.Select(mvarWhere) 'dt has all the records
                newDt = dt.Clone()
                For Each row In rows
                    newDt.ImportRow(row)
                Next row
                mvarDt = newDt
            Else
                mvarDt = dt
            End If

            SetFields(dt)
            mvarNReg = -1
            'Se posiciona en el primer registro como en cursores OLEDB
            MoveNext()

            Return True

        Catch ex As Exception
            ShowError("SearchShape", ex, True)
            Return False
        End Try

    End Function
    Public Overrides Property SoloLectura() As Boolean
        Get

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Overrides Sub StopEditing()
    End Sub

    Public Overrides ReadOnly Property SupportsTransactions As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property TableDesc() As TableDesc
        Get
            TableDesc = mvarTableDesc
        End Get
    End Property

    Public Overrides ReadOnly Property Updatable() As Boolean
        Get
            Updatable = mvarUpdatable
        End Get
    End Property

    ''' <summary>
    ''' Commits the row's edit, then grows the dataset extent to cover the edited shape.
    ''' </summary>
    Public Overrides Sub Update()
        If mvarRegistroEditado <> mvarNReg Then
            Throw New Exception("Se ha intentado hacer UPDATE en un registro sin el EDIT correspondiente")
        End If
        'Actualizar el envelope de la capa.
        '(El envelope será el de los objetos que se hayan editado más el que hubiera)
        mvarDt.Rows(mvarNReg).EndEdit()

        ' Read through the field, which sees the holder's row; this assumes the cursor still sits
        ' on the edited row.
        Dim shape = mvarFields("SHAPE").Value
        Dim extentActualizar As Rectangle
        ' A point becomes a zero-size rectangle at its coordinates, the same way the searches
        ' build one.
        If TypeOf (shape) Is Point Then
            extentActualizar = New Rectangle
            extentActualizar.Right = shape.x
            extentActualizar.Top = shape.y
            extentActualizar.Left = extentActualizar.Right
            extentActualizar.Bottom = extentActualizar.Top
        Else
            extentActualizar = shape.extent
        End If

        Dim collExtent As New Collection
        collExtent.Add(extentActualizar)
        collExtent.Add(mvarGeoDataset.Extent)
        'Si la llamada al update se está haciendo en un evento, no se llamará
        'un evento adicional de actualizar geometría al actualizar el extent
        mvarGeoDataset.Extent = GeomShapeLib.GetExtentCollection(collExtent)
    End Sub

    ''' <summary>
    ''' Default property; a name not in Fields, FeatureId included, is looked up the same way.
    ''' </summary>
    Default Public Overrides ReadOnly Property ValorCampo(ByVal Campo As String) As Object
        Get
            ValorCampo = mvarFields(Campo).Value
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the fields of the current row, not the rows; after an error it returns Nothing.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Try
            GetEnumerator = mvarFields.GetEnumerator
        Catch ex As Exception
            ShowDebug("GetEnumerator. Error: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Tells whether one row's shape matches the current search.
    ''' </summary>
    Protected Function ShapeCumpleCondicion(ShapeActual) As Boolean
        Try

            ' Zero means no tolerance is added to the overlap tests.
            Dim UmbralEnPixel As Double = 0
            ShapeCumpleCondicion = False 'prevalecemos el False
            Select Case mvarMetodoBusqueda
                Case SearchMethodConstants.moExtentOverlap
                    ShapeCumpleCondicion = GeomShapeLib.ShapeBoxOverlap(mvarExtentBusqueda, ShapeActual, UmbralEnPixel)

                Case SearchMethodConstants.moAreaIntersect
                    ' The cheap box test runs first, so the exact overlap test runs only for
                    ' shapes inside the search extent.
                    If GeomShapeLib.ShapeBoxOverlap(mvarExtentBusqueda, ShapeActual, UmbralEnPixel) Then
                        ShapeCumpleCondicion = GeomShapeLib.ShapeOverlapOptimizado(mvarPolInterSec, mvarShapeBusqueda, ShapeActual, UmbralEnPixel)
                    Else
                        ShapeCumpleCondicion = False
                    End If

            End Select

        Catch ex As Exception
            ' After an error the result stays False, so the row is skipped rather than stopping
            ' the scan.
            ShowError("Recorset.ShapeCumpleCondicion", Nothing, False)
        End Try
    End Function

    ''' <summary>
    ''' Stores the search state and table like SearchShape, but does no where filtering and does not
    ''' move the cursor, so mvarNReg and EOF keep their values.
    ''' </summary>
    Protected Friend Sub SetDatos(ByVal shapeBusqueda As Object, ByVal metodoBusqueda As SearchMethodConstants, ByVal clausulaWhere As String, FilterTables As Strings, ByRef geoDataSet As GeoDataSet, Optional dt As DataTable = Nothing)

        mvarGeoDataset = geoDataSet
        mvarTableDesc = mvarGeoDataset.TableDesc  'Almacenamos el puntero para después

        mvarShapeBusqueda = shapeBusqueda
        mvarWhere = clausulaWhere
        mvarMetodoBusqueda = metodoBusqueda

        ' Always uses the caller's table, even when a where clause is given.
        mvarDt = dt

        'Almacenamos el extent búsqueda (como mínimo en la primera actualización)
        If TypeOf shapeBusqueda Is Rectangle Then
            mvarExtentBusqueda = CType(shapeBusqueda, Rectangle)
        ElseIf TypeOf shapeBusqueda Is Point Then
            mvarExtentBusqueda = New Rectangle
            mvarExtentBusqueda.Bottom = shapeBusqueda.Y
            mvarExtentBusqueda.Top = shapeBusqueda.Y
            mvarExtentBusqueda.Left = shapeBusqueda.X
            mvarExtentBusqueda.Right = shapeBusqueda.X
        Else
            If shapeBusqueda Is Nothing Then
                ' A missing search shape leaves no extent, and MoveNext then applies no spatial
                ' filter.
                mvarExtentBusqueda = Nothing
            Else
                mvarExtentBusqueda = shapeBusqueda.Extent()
            End If
        End If

    End Sub

    ''' <summary>
    ''' One mutable box shared by the recordset and all its fields, so they all see the same current
    ''' row.
    ''' </summary>
    Friend Class RowHolder
        Public Row As DataRow
    End Class
    Friend mvarRowHolder As New RowHolder

    ''' <summary>
    ''' Shape saved by Edit before changes; AddNew sets it to Nothing.
    ''' </summary>
    Protected mvarViejaShape
    ''' <summary>
    ''' Passed to the exact overlap test in ShapeCumpleCondicion.
    ''' </summary>
    Private mvarPolInterSec As PolIntersec

    ''' <summary>
    ''' Bounding box that every spatial test checks first; the search methods build it from a
    ''' rectangle, a point or a shape's Extent.
    ''' </summary>
    Protected mvarExtentBusqueda As Rectangle

End Class
