''' <summary>
''' Base recordset over a table that subclasses implement: cursor movement, editing, field access
''' and spatial or expression searches. The only shared logic is GetDataTable, which copies the rows
''' from the current cursor position up to EOF into a new DataTable. It builds the columns from a
''' caller-supplied field list, or by default from every table field plus FEATUREID and SHAPE, and
''' types them from TableDesc. It then fills one DataRow per record by reading fields and calling
''' MoveNext. The recordset is left at EOF, so a caller must reposition it with MoveFirst before
''' reading it again.
''' </summary>
Public MustInherit Class RecordSet
    ''' <summary>
    ''' ListaCampos is only read, never changed, even though it is passed ByRef.
    ''' </summary>
    Public Function GetDataTable(Optional ByRef ListaCampos As Collection = Nothing) As System.Data.DataTable
        Dim rs As RecordSet = Me
        ' With On Error Resume Next, any failing statement is skipped and the next one runs. A
        ' field that cannot be read or assigned leaves its cell empty instead of stopping the
        ' export.
        On Error Resume Next
        If rs Is Nothing Then
            GetDataTable = Nothing
        Else
            Dim i As Integer
            Dim colCampos As Collection
            Dim tabla As TableDesc = rs.TableDesc
            Dim campo As Object
            Dim columna As System.Data.DataColumn
            Dim nFila As Integer
            Dim hayFeatureId As Boolean
            ' A supplied list is used exactly. Names that match neither a special column nor a
            ' table field add no column.
            If ListaCampos IsNot Nothing Then
                colCampos = ListaCampos
            Else
                hayFeatureId = False
                colCampos = New Collection
                For i = 0 To tabla.FieldCount - 1
                    colCampos.Add(Trim(tabla.FieldName(i)), "", "")
                    If tabla.FieldName(i) = "FEATUREID" Then
                        hayFeatureId = True
                    End If
                Next
                ' FEATUREID is appended only when no field is named exactly "FEATUREID", so a
                ' table that already has it does not get a duplicate entry.
                If Not hayFeatureId Then
                    colCampos.Add("FEATUREID", "", "")
                End If
                colCampos.Add("SHAPE", "", "")
            End If
            GetDataTable = New System.Data.DataTable
            ' Names are trimmed and upper-cased before matching, so " featureid" maps to the same
            ' Int64 FEATUREID column.
            For Each campo In colCampos
                Select Case UCase(Trim(CStr(campo)))
                    Case "FEATUREID"
                        GetDataTable.Columns.Add("FEATUREID", System.Type.GetType("System.Int64"))
                    Case "NINTERNO"
                        GetDataTable.Columns.Add("NINTERNO", System.Type.GetType("System.Int64"))
                    ' SHAPE and EXTENT columns hold objects: the shape itself, or its Extent, read
                    ' from the SHAPE field.
                    Case "SHAPE", "EXTENT"
                        GetDataTable.Columns.Add(UCase(Trim(CStr(campo))), System.Type.GetType("System.Object"))
                    Case Else
                        Dim encontrado As Boolean = False
                        For i = 0 To tabla.FieldCount - 1
                            If UCase(Trim(tabla.FieldName(i))) = UCase(Trim(CStr(campo))) Then
                                encontrado = True
                                Select Case tabla.FieldType(i)
                                    Case FieldTypeConstants.moLong
                                        ' The value of tabla(i) picks the integer width: above 9
                                        ' gives Int64, 5 to 9 gives Int32, 3 to 4 gives Int16, 1
                                        ' to 2 gives SByte, and 0 or less falls back to Int32. A
                                        ' value of 7 gives Int32.
                                        If tabla(i) > 9 Then
                                            GetDataTable.Columns.Add(tabla.FieldName(i), System.Type.GetType("System.Int64"))
                                        ElseIf tabla(i) > 4 Then
                                            GetDataTable.Columns.Add(tabla.FieldName(i), System.Type.GetType("System.Int32"))
                                        ElseIf tabla(i) > 2 Then
                                            GetDataTable.Columns.Add(tabla.FieldName(i), System.Type.GetType("System.Int16"))
                                        ElseIf tabla(i) > 0 Then
                                            GetDataTable.Columns.Add(tabla.FieldName(i), System.Type.GetType("System.SByte"))
                                        Else
                                            GetDataTable.Columns.Add(tabla.FieldName(i), System.Type.GetType("System.Int32"))
                                        End If
                                    Case FieldTypeConstants.moDouble
                                        GetDataTable.Columns.Add(tabla.FieldName(i), System.Type.GetType("System.Double"))
                                    Case FieldTypeConstants.moString
                                        GetDataTable.Columns.Add(tabla.FieldName(i), System.Type.GetType("System.String"))
                                    ' Date fields are exposed as String columns. Field types not
                                    ' listed add no column.
                                    Case FieldTypeConstants.moDate
                                        GetDataTable.Columns.Add(tabla.FieldName(i), System.Type.GetType("System.String"))
                                End Select
                                Exit For
                            End If
                        Next
                End Select
            Next
            nFila = 0
            ' Reading starts at the current record, not at the first one, because no MoveFirst is
            ' called here.
            Do While Not rs.EOF
                Dim fila As System.Data.DataRow = GetDataTable.NewRow()
                For Each columna In GetDataTable.Columns
                    ' The columns are created without a Caption, so Caption equals the column name
                    ' and can be used to look the field up again.
                    Select Case UCase(columna.Caption)
                        Case "FEATUREID"
                            fila("FeatureID") = rs.fields("FeatureID").Value
                        Case "NINTERNO"
                            fila("NINTERNO") = rs.fields("NINTERNO").Value
                        Case "SHAPE"
                            fila("SHAPE") = rs.fields("SHAPE").Value
                        Case "EXTENT"
                            fila("EXTENT") = rs.fields("SHAPE").Value.Extent
                        Case Else
                            ' DBNull values are skipped, so the cell keeps its default DBNull.
                            If Not DBNull.Value.Equals(rs.fields(columna.Caption).Value) Then
                                fila(columna.Caption) = rs.fields(columna.Caption).Value
                            End If
                    End Select
                Next
                GetDataTable.Rows.Add(fila)
                rs.MoveNext()
            Loop
        End If
    End Function
    ''' <summary>
    ''' Subclasses provide these members. GetDataTable itself depends only on TableDesc, fields, EOF
    ''' and MoveNext.
    ''' </summary>
    Public MustOverride Sub AddNew()
    Public MustOverride Property AutoFlush As Boolean
    Public MustOverride Function CalculateStatistics(fieldName As String) As Statistics
    Public MustOverride Sub CancelUpdate()
    Public MustOverride ReadOnly Property Count As Integer
    Public MustOverride Sub Delete()
    Public MustOverride Sub Dispose()
    Public MustOverride Sub Edit()
    Public MustOverride ReadOnly Property EditMode As Integer
    Public MustOverride ReadOnly Property EOF As Boolean
    Public MustOverride ReadOnly Property fields As Fields
    Public MustOverride ReadOnly Property TableDesc As TableDesc
    Default Public MustOverride ReadOnly Property ValorCampo(Campo As String) As Object
    Public MustOverride Sub MoveFirst()
    Public MustOverride Sub MoveNext()
    Public MustOverride Sub MovePrevious()
    Public MustOverride Sub StopEditing()
    Public MustOverride Property SoloLectura() As Boolean
    Public MustOverride ReadOnly Property SupportsTransactions() As Boolean
    Public MustOverride ReadOnly Property Updatable As Boolean
    Public MustOverride Sub Update()
    Friend MustOverride Function SearchShape(shapeBusqueda As Object, metodoBusqueda As SearchMethodConstants, clausulaWhere As String, FilterTables As Strings, ByRef geoDataSet As GeoDataSet, Optional dt As System.Data.DataTable = Nothing) As Boolean
    Friend MustOverride Function SearchExpression(expression As String, FilterTables As Strings, ByRef geoDataSet As GeoDataSet, Optional dt As System.Data.DataTable = Nothing) As Boolean

End Class
