' Builds ADO.NET DataTables from spatial recordsets by delegating row and column copying to
' GetDataTable. GetDataTableEspacial makes sure the SHAPE field is requested. It then adds integer
' bounding-box columns computed from each row's geometry and sorts the default view by them.
' GetMemoryLayer uses the same GetDataTable path to copy every field of an existing map layer,
' plus SHAPE, into a new in-memory layer.
Imports CatObjects
Imports CatObjects.G2
Imports ValidaCU1.modConstantes
Imports ValidaCU1.modEstado
Imports ValidaCU1.modArchivos
Imports ValidaCU1.modTrazas
Imports ValidaCU1.frmMensajes
Imports ValidaCU1.modCadenas
Imports System.Drawing.Imaging

Partial Public Module Accesorios

    Private x As String

    Function GetDataTableEspacial(ByRef nRecSet As RecordSet, Optional ByRef ListaCampos As Collection = Nothing, Optional MaxRecords As Integer = 0, Optional PoligonoSeleccion As Polygon = Nothing, Optional RespetarCamposOriginales As Boolean = False, Optional miTableDesc As TableDesc = Nothing) As System.Data.DataTable
        Try
            ' A missing recordset yields Nothing instead of an empty table.
            If nRecSet Is Nothing Then Return Nothing

            Dim i As Integer
            Dim j As Integer
            Dim k As Integer

            Dim TablaDestino As System.Data.DataTable
            Dim CampoDestino As System.Data.DataColumn
            Dim RegistroDestino As System.Data.DataRow

            Dim miPolygon As Polygon
            Dim miRectangulo As Rectangle
            Dim coleccionEspacio As Collection

            Dim CampoNombre As String

            Dim miTD As TableDesc

            ' An explicit TableDesc overrides the recordset's own. It supplies the default field
            ' list and is also passed on to GetDataTable.
            If miTableDesc Is Nothing Then
                miTD = nRecSet.TableDesc
            Else
                miTD = miTableDesc
            End If

            ' A caller-supplied list is used as the same object, so appending SHAPE below also
            ' changes the caller's collection.
            If Not ListaCampos Is Nothing Then
                coleccionEspacio = ListaCampos
            Else
                coleccionEspacio = New Collection
                For i = 0 To miTD.FieldCount - 1
                    coleccionEspacio.Add(Trim(miTD.FieldName(i)), "", "")
                Next
            End If

            Dim bEstaShape As Boolean
            bEstaShape = False
            Dim oCampo As String
            ' The scan stops at the first SHAPE entry. Without one, SHAPE is appended, because the
            ' bounding-box loop reads that column from every row.
            For Each oCampo In coleccionEspacio
                Select Case oCampo
                    Case "SHAPE"
                        bEstaShape = True
                        Exit For
                End Select
            Next

            If Not bEstaShape Then
                coleccionEspacio.Add("SHAPE", "", "")
            End If

            TablaDestino = GetDataTable(nRecSet, coleccionEspacio, MaxRecords, PoligonoSeleccion, RespetarCamposOriginales, miTableDesc)

            ' These four Int32 columns hold each shape's extent rounded outward to whole units.
            CampoDestino = TablaDestino.Columns.Add("XMIN", Type.GetType("System.Int32"))
            CampoDestino = TablaDestino.Columns.Add("YMIN", Type.GetType("System.Int32"))
            CampoDestino = TablaDestino.Columns.Add("XMAX", Type.GetType("System.Int32"))
            CampoDestino = TablaDestino.Columns.Add("YMAX", Type.GetType("System.Int32"))

            For Each RegistroDestino In TablaDestino.Rows
                Dim CampoShape As Object
                CampoShape = RegistroDestino.Item("SHAPE")
                ' For a point, Floor and Ceiling give a box at most one unit wide. For example, x
                ' = 3.4 gives XMIN 3 and XMAX 4, while x = 5 gives 5 for both.
                If TypeOf CampoShape Is Point Then
                    RegistroDestino.Item("XMIN") = Math.Floor(CampoShape.x)
                    RegistroDestino.Item("YMIN") = Math.Floor(CampoShape.y)
                    RegistroDestino.Item("XMAX") = Math.Ceiling(CampoShape.x)
                    RegistroDestino.Item("YMAX") = Math.Ceiling(CampoShape.y)
                Else
                    miPolygon = Nothing
                    If TypeOf CampoShape Is Line Then
                        miPolygon = LineAsPoli(CampoShape)
                    ElseIf TypeOf CampoShape Is Polygon Then
                        miPolygon = CampoShape
                    End If
                    ' Values that are not a Point, Line or Polygon leave all four extent columns
                    ' empty.
                    If Not miPolygon Is Nothing Then
                        miRectangulo = miPolygon.Extent
                        RegistroDestino.Item("XMIN") = Math.Floor(miRectangulo.Left)
                        ' Bottom feeds YMIN and Top feeds YMAX. For example, Left 1.2 and Right
                        ' 4.7 give XMIN 1 and XMAX 5.
                        RegistroDestino.Item("YMIN") = Math.Floor(miRectangulo.Bottom)
                        RegistroDestino.Item("XMAX") = Math.Ceiling(miRectangulo.Right)
                        RegistroDestino.Item("YMAX") = Math.Ceiling(miRectangulo.Top)
                    End If
                End If
            Next

            ' Committing here keeps the computed extents from appearing as pending row
            ' modifications.
            TablaDestino.AcceptChanges()

            ' Only the default view is sorted, so callers must read DefaultView to get rows in
            ' extent order.
            TablaDestino.DefaultView.Sort = "XMIN, XMAX, YMIN, YMAX"

            Return TablaDestino
        Catch ex As Exception
            ' After the error is shown, the function falls through and returns Nothing.
            ShowError("GetDatatableEspacial", ex, False)
        End Try
    End Function

    ''' <summary>
    ''' Always requests every field plus SHAPE and keeps the original fields. Without a Try block,
    ''' errors propagate to the caller. The new layer is named with a "[MEM]" prefix and keeps the
    ''' old layer's projection.
    ''' </summary>
    Function GetMemoryLayer(ViejaLayer As MapLayer) As MemoryLayer
        Dim miRecorset As RecordSet = ViejaLayer.Records
        Dim miTable As TableDesc = miRecorset.TableDesc
        Dim miDt As System.Data.DataTable
        Dim miColeccionCampos As Collection
        Dim i As Integer

        miColeccionCampos = New Collection
        For i = 0 To miTable.FieldCount - 1
            miColeccionCampos.Add(Trim(miTable.FieldName(i)), "", "")
        Next
        miColeccionCampos.Add("SHAPE", "", "")

        miDt = GetDataTable(miRecorset, miColeccionCampos, 0, Nothing, True, miTable)

        Return New MemoryLayer("[MEM]" & ViejaLayer.Name, miDt, ViejaLayer.Proyeccion)

    End Function


End Module
