' Presents CAD drawing layers (areas, lines, points and texts) held in a DataTable as a
' forward-only record set. A caller first runs SearchShape or SearchExpression: each stores the
' dataset, picks the layer type from the table name, filters rows by an optional where clause,
' builds the Fields collection from the table's columns, and calls MoveNext to load the first
' record. MoveNext advances the row index mvarNReg, skipping non-text rows whose SHAPE fails the
' spatial test in ShapeCumpleCondicion, and copies the row into Fields. EOF and ValorCampo then
' report on that loaded record, and MoveFirst restarts from row 0.
Option Strict Off
Option Explicit On

Imports System.Data

Public Class RecSetDXF
    Inherits RecordSet
    Implements IDisposable

    ''' <summary>
    ''' The layer kind decides how MoveNext walks rows: only text layers bypass the spatial test.
    ''' CADArea is 0, so it is also the default value of mvarTipoLayer.
    ''' </summary>
    Enum TiposCAD
        CADArea = 0
        CADLine = 1
        CADPoint = 2
        CADText = 3
    End Enum

    Private mvarDt As DataTable
    Private mvarFields As Fields
    Private mvarShapeBusqueda As Object
    Private mvarWhere As String
    Private mvarMetodoBusqueda As SearchMethodConstants
    Private mvarEOF As Boolean
    Private mvarTableDesc As TableDesc
    Private mvarGeoDataset As GeoDataSet
    ''' <summary>
    ''' Index of the next row MoveNext will examine, not of the record currently loaded.
    ''' </summary>
    Private mvarNReg As Integer
    Private mvarCount As Integer
    Private mvarExtentBusqueda As Rectangle
    Private mvarSoloLectura As Boolean
    Private mvarConectado As Boolean
    Private mvarTipoLayer As TiposCAD
    Private mvarPolInterSec As PolIntersec
    ''' <summary>
    ''' EOF stays True until a search loads a row. Extent overlap is the default search method, and
    ''' any exception here is swallowed.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            ' Es lo que se desenvuelve cuando se crea el objeto
            mvarEOF = True
            mvarMetodoBusqueda = SearchMethodConstants.moExtentOverlap 'por defecto

            mvarFields = New Fields()
        Catch ex As Exception

        End Try
    End Sub

    Default Public Overrides ReadOnly Property ValorCampo(ByVal Campo As String) As Object
        Get
            ' Reads the value that the last successful MoveNext copied into the named field.
            Return mvarFields.Item(Campo).Value
        End Get
    End Property

    Public Overrides Property SoloLectura() As Boolean
        Get
            SoloLectura = mvarSoloLectura
        End Get
        Set(ByVal Value As Boolean)
            mvarSoloLectura = Value
        End Set
    End Property


    Public Overrides ReadOnly Property fields As Fields
        Get
            Return mvarFields
        End Get
    End Property

    Public Overrides Sub AddNew()

    End Sub
    Public Overrides Property AutoFlush() As Boolean
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Overrides Sub CancelUpdate()

    End Sub
    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' A filtered search reports -1 instead of a row count, so callers cannot size a
            ' where-clause result through Count.
            If mvarWhere = "" Then
                ' The rows are counted on each call, so a later search is counted afresh.
                mvarCount = mvarDt.Rows.Count
                Count = mvarCount
            Else
                Count = -1
            End If

        End Get
    End Property


    Public Overrides Sub Delete()

    End Sub


    Public Overrides Sub Edit()

    End Sub

    Public Overrides ReadOnly Property EOF() As Boolean
        Get
            EOF = mvarEOF
        End Get
    End Property

    Public Overrides Sub MoveNext()
        Dim Field As CatObjects.Field
        Try

            Dim FalsoEOF As Boolean
            Dim Centinela As Boolean
            Dim n1 As Integer
            FalsoEOF = False
            Centinela = False
            ' EOF is set first, so running out of rows or hitting an exception leaves the record
            ' set at EOF.
            mvarEOF = True

            Select Case mvarTipoLayer
                Case TiposCAD.CADLine, TiposCAD.CADArea, TiposCAD.CADPoint
                    ' With no search shape, the loop exits on its first pass and returns row
                    ' mvarNReg as it is. Otherwise it stops at the first row whose SHAPE passes
                    ' the test. Example: with 5 rows and mvarNReg = 2, if rows 2 and 3 fail and
                    ' row 4 passes, row 4 is loaded and mvarNReg becomes 5.
                    For n1 = mvarNReg To mvarDt.Rows.Count - 1
                        If Not mvarShapeBusqueda Is Nothing Then
                            If ShapeCumpleCondicion(mvarDt.Rows(n1)("SHAPE")) = True Then
                                mvarNReg = n1
                                Exit For
                            End If
                        Else
                            Exit For
                        End If

                        mvarNReg = n1
                    Next n1
                    ' A VB For loop that runs to completion leaves its counter one past the end.
                    ' If mvarNReg already equals the row count, the loop never runs and n1 keeps
                    ' that value. Either way n1 equals Rows.Count exactly when no row qualified.
                    If n1 = mvarDt.Rows.Count Then FalsoEOF = True
                    If Not FalsoEOF Then
                        'registro en formato geoobjeto
                        mvarFields.Item(mvarFields.Count).Value = mvarDt.Rows(mvarNReg)("SHAPE")
                        For Each Field In mvarFields
                            If Field.Name = "LAYER" Then
                                Field.Value = mvarDt.Rows(mvarNReg)("LAYER")
                            Else
                                Field.Value = mvarDt.Rows(mvarNReg)(Field.Name)
                            End If
                        Next
                        mvarEOF = False
                        mvarNReg = mvarNReg + 1 'se incrementa al devolver el registro
                    End If
                Case TiposCAD.CADText
                    ' Text rows get no spatial test, so each call returns the next row in table
                    ' order until the index reaches the row count.
                    If mvarNReg = mvarDt.Rows.Count Then FalsoEOF = True
                    If Not FalsoEOF Then
                        For Each Field In mvarFields

                            Field.Value = mvarDt.Rows(mvarNReg)(Field.Name)
                        Next
                        mvarEOF = False

                        mvarNReg = mvarNReg + 1 'se incrementa al devolver el registro
                    End If

            End Select


        Catch ex As Exception
            Call ShowError("RecSetDXF.MoveNext", ex, True)
        End Try

    End Sub

    Private Function RellenaTablaAuxiliarIndiceEspacial() As DataRow()
        Try


        Catch ex As Exception
            Call ShowDebug("RellenaTablaAuxiliarIndiceEspacial. Error: " + ex.Message)
        End Try
    End Function

    Public Overrides Sub MovePrevious()

    End Sub

    Public Overrides Sub MoveFirst()
        ' Restarting at row 0 lets MoveNext rescan the table with the same filter and search
        ' shape.
        mvarNReg = 0
        MoveNext()
    End Sub


    Public Overrides Sub StopEditing()

    End Sub

    Public Overrides ReadOnly Property SupportsTransactions() As Boolean
        Get
        End Get
    End Property

    Public Overrides ReadOnly Property Updatable() As Boolean
        Get
        End Get
    End Property

    Public Overrides Sub Update()

    End Sub

    Public Overrides ReadOnly Property EditMode() As Integer
        Get
        End Get
    End Property

    Public Overrides ReadOnly Property TableDesc() As TableDesc
        Get
            TableDesc = mvarTableDesc
        End Get
    End Property


    Friend Overrides Function SearchShape(ByVal shapeBusqueda As Object, ByVal metodoBusqueda As SearchMethodConstants, ByVal clausulaWhere As String, ByVal FilterTables As Strings, ByRef geoDataSet As GeoDataSet, Optional ByVal dt As System.Data.DataTable = Nothing) As Boolean
        'en Extent si hay whereclause va la condición

        Try
            Dim Extent As Rectangle
            ' mvarNReg is not reset here, so the first MoveNext starts from its current value,
            ' which is 0 on a new object.
            mvarGeoDataset = geoDataSet
            mvarTableDesc = mvarGeoDataset.TableDesc
            mvarShapeBusqueda = shapeBusqueda
            mvarWhere = clausulaWhere
            mvarMetodoBusqueda = metodoBusqueda
            ' The search shape is reduced to a bounding rectangle for the extent-overlap test.
            If TypeOf shapeBusqueda Is Rectangle Then
                Extent = shapeBusqueda
            ElseIf TypeOf shapeBusqueda Is Point Then 'Es un punto
                ' A point becomes a zero-size rectangle. For example, the point (10, 20) gives
                ' Left = Right = 10 and Bottom = Top = 20.
                Extent = New Rectangle
                Extent.Bottom = CType(shapeBusqueda, Object).Y
                Extent.Top = CType(shapeBusqueda, Object).Y
                Extent.Left = CType(shapeBusqueda, Object).X
                Extent.Right = CType(shapeBusqueda, Object).X
            Else
                ' Any other shape is late-bound, which Option Strict Off allows, and must expose
                ' an Extent property.
                Extent = CType(shapeBusqueda, Object).Extent 'Rectangle que rodea al polígono
            End If
            mvarExtentBusqueda = Extent
            Dim TablaName = mvarGeoDataset.TablaName
            TablaName = GetFirstWord(TablaName, "]", True)
            ' Only the part of the table name up to its first bracket decides the layer. This
            ' Select has no Case Else, so an unrecognised name keeps the previous mvarTipoLayer.
            Select Case TablaName

                Case "[CADArea"
                    mvarTipoLayer = TiposCAD.CADArea
                Case "[CADLine"
                    mvarTipoLayer = TiposCAD.CADLine
                Case "[CADPoint"
                    mvarTipoLayer = TiposCAD.CADPoint
                Case "[CADText"
                    mvarTipoLayer = TiposCAD.CADText
            End Select


            Dim col As DataColumn
            'vemos si la cláusula contiene algo
            If mvarWhere <> "" Then
                Dim CopyTable As System.Data.DataTable
                Dim NewRow As DataRow
                Dim dr As DataRow()
                CopyTable = New DataTable()
                ' Rows matching the where clause are copied into a clone of dt that has the same
                ' schema, so mvarDt holds copies and dt is left untouched. Without a clause,
                ' mvarDt is dt itself.
                dr = dt.Select(mvarWhere) ' Select exact matching rows 
                CopyTable = dt.Clone 'Copia la estructura de rowdt
                For Each NewRow In dr ' Cycle through selected rows 
                    CopyTable.ImportRow(NewRow)
                Next
                mvarDt = CopyTable
            Else
                mvarDt = dt
            End If

            'Rellenamos con los campos de la tabla

            For Each col In dt.Columns
                Dim Field As New CatObjects.Field()
                Field.Name = col.ColumnName
                Field.DefinedSize = col.MaxLength
                mvarFields.Add(Field)
            Next

            ' Loads the first qualifying record, so EOF is already meaningful when the search
            ' returns.
            Call MoveNext()
            SearchShape = True
        Catch ex As Exception
            ' After an error the function keeps its default result of False.
            Call ShowError("RecSetDXF.SearchShape", ex, True)

        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as SearchShape but sets no search shape or extent. On a new object
    ''' mvarShapeBusqueda is Nothing, so MoveNext returns every filtered row in order.
    ''' </summary>
    Friend Overrides Function SearchExpression(ByVal clausulaWhere As String, ByVal FilterTables As Strings, ByRef geoDataSet As GeoDataSet, Optional ByVal dt As System.Data.DataTable = Nothing) As Boolean
        Try
            '--------------------
            mvarGeoDataset = geoDataSet
            mvarTableDesc = mvarGeoDataset.TableDesc
            mvarWhere = clausulaWhere
            Dim TablaName = mvarGeoDataset.TablaName
            TablaName = GetFirstWord(TablaName, "]", True)
            Select Case TablaName

                Case "[CADArea"
                    mvarTipoLayer = TiposCAD.CADArea
                Case "[CADLine"
                    mvarTipoLayer = TiposCAD.CADLine
                Case "[CADPoint"
                    mvarTipoLayer = TiposCAD.CADPoint
                Case "[CADText"
                    mvarTipoLayer = TiposCAD.CADText
                ' Unlike SearchShape, an unrecognised table name falls back to the line layer
                ' here.
                Case Else
                    mvarTipoLayer = TiposCAD.CADLine

            End Select


            Dim col As DataColumn
            'vemos si la cláusula contiene algo
            If mvarWhere <> "" Then
                Dim CopyTable As System.Data.DataTable
                Dim NewRow As DataRow
                Dim dr As DataRow()
                CopyTable = New DataTable()
                dr = dt.Select(mvarWhere) ' Select exact matching rows 
                CopyTable = dt.Clone 'Copia la estructura de rowdt
                For Each NewRow In dr ' Cycle through selected rows 
                    CopyTable.ImportRow(NewRow)
                Next
                mvarDt = CopyTable
            Else
                mvarDt = dt
            End If

            'Rellenamos con los campos de la tabla
            For Each col In dt.Columns
                Dim Field As New CatObjects.Field()
                Field.Name = col.ColumnName
                Field.DefinedSize = col.MaxLength
                mvarFields.Add(Field)
            Next

            Call MoveNext()
            SearchExpression = True
            Exit Function
        Catch ex As Exception
            ' Failures are not reported here; the caller only sees False.
            SearchExpression = False
        End Try
    End Function
    Private Function ejecutaQryCaja(ByVal Extent As Rectangle, ByVal OtraCondicion As String, Optional ByVal Ordenado As Boolean = False, Optional NumeroRegistros As Integer = 0) As Integer
        Try

            ejecutaQryCaja = -1

        Catch ex As Exception
        End Try
    End Function
    'Devuelve True si se debe quedar con la shape como candidata, False en caso contrario
    Private Function ShapeCumpleCondicion(ByVal ShapeActual As Object) As Boolean
        Try
            'Llega una shapeActual y una shapeBusqueda, ambas son GeoObjects
            'Los metodos ShapeOverlap y ShapeContains son simétricos, si es True
            'uno para algo entonces es True para el otro
            'En este caso el que decide si hay intersección es la forma de buscar: ShapeOverlap
            Dim mvarAreaMinimaInt As Double = 0 'definimos un mínimo de intersección con m2
            ' Any search method other than the two handled below leaves the result False, so
            ' MoveNext skips every row.
            ShapeCumpleCondicion = False
            Select Case mvarMetodoBusqueda
                Case SearchMethodConstants.moExtentOverlap
                    ' Extent overlap accepts a row when its extent overlaps the search extent.
                    ShapeCumpleCondicion = GeomShapeLib.ShapeBoxOverlap(mvarExtentBusqueda, ShapeActual, 0)
                Case SearchMethodConstants.moAreaIntersect
                    ' Area intersection compares the real search shape with the row's shape, with
                    ' a minimum intersection area of 0.
                    ShapeCumpleCondicion = GeomShapeLib.ShapeOverlapOptimizado(mvarPolInterSec, mvarShapeBusqueda, ShapeActual, mvarAreaMinimaInt)
            End Select
        Catch ex As Exception
            ' An exception leaves the result False, so MoveNext treats the row as failing and
            ' moves on.
            Call ShowError("Recorset.ShapeCumpleCondicion", Nothing, False)
        End Try
    End Function

    Public Overrides Function CalculateStatistics(ByVal fieldName As String) As CatObjects.Statistics

    End Function

    Public Overloads Sub Dispose(ByVal disposing As Boolean)
    End Sub


    Public Overrides Sub Dispose() Implements IDisposable.Dispose
        ' Releases the references to the fields, search shape, dataset and extent.
        mvarFields = Nothing
        mvarShapeBusqueda = Nothing
        mvarGeoDataset = Nothing
        mvarExtentBusqueda = Nothing

    End Sub


End Class
