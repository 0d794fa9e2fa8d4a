' Copies the records of a CatObjects recordset into a new DataTable, and turns one DataRow into a
' two-column list of field names and values for display. GetDataTable works in two passes. First
' it builds the columns from the requested field list, typing each one from the table description
' or from a fixed set of special names. Then it walks the recordset from its first record, filling
' one row for each record that passes the optional polygon filter. The column names chosen in the
' first pass decide which source field each cell is read from in the second, so the matching
' Select Case blocks in both passes must be changed together. DataTableInvertido works on its own
' and only reads the given row and its parent table.
Option Strict Off
Option Explicit On

Imports CatObjects

Partial Public Module Accesorios

    Private u As String

    ''' <summary>
    ''' Rellena un Datatable a partir  de los resultados de una consulta
    ''' </summary>
    ''' <param name="nRecSet">El RecordSet</param>
    ''' <param name="ListaCampos">Lista de campos. Si se omite, se supone que son todos los campos del RecordSet</param>
    ''' <returns>En Datatable de salida</returns>
    Function GetDataTable(ByRef nRecSet As CatObjects.RecordSet,
                          Optional ByRef ListaCampos As CatObjects.Collection = Nothing,
                          Optional ByVal MaxRecords As Integer = 0,
                          Optional PoligonoSeleccion As CatObjects.Polygon = Nothing,
                          Optional RespetarCamposOriginales As Boolean = False,
                          Optional miTableDesc As CatObjects.TableDesc = Nothing) As DataTable
        ' A failing statement is skipped and execution carries on with the next one. A missing
        ' field, a duplicate column name or a failed renderer lookup therefore leaves that column
        ' or cell out instead of stopping the function, and the caller may get a table with fewer
        ' columns or empty cells.
        On Error Resume Next
        Dim i As Integer
        Dim j As Integer
        Dim idx As Integer
        Dim myFields As CatObjects.Collection
        Dim myFieldName As Object
        Dim miColumn As DataColumn
        Dim valores() As Object
        Dim myTableDesc As CatObjects.TableDesc
        Dim myRenderer As Object


        ' A null recordset returns Nothing at once, before any table is created.
        If nRecSet Is Nothing Then
            GetDataTable = Nothing
            Exit Function
        End If

        myRenderer = Nothing

        ' A table description passed in replaces the recordset's own. It is used both to list
        ' every field when no field list is given and to type each requested column.
        If miTableDesc Is Nothing Then
            myTableDesc = nRecSet.TableDesc
        Else
            myTableDesc = miTableDesc
        End If

        'Crear los campos del DataTable
        If Not ListaCampos Is Nothing Then
            myFields = ListaCampos
        Else
            ' With no field list, every field of the description is used with its name trimmed, so
            ' the table mirrors the whole record.
            myFields = New CatObjects.Collection
            For i = 0 To myTableDesc.FieldCount - 1
                myFields.Add(Trim(myTableDesc.FieldName(i)), "", "")
            Next
        End If
        GetDataTable = New DataTable

        For Each myFieldName In myFields
            ' In the default mode some names are remapped. NINTERNO becomes a column called
            ' FEATUREID, AGREGADO and ZONA become integer columns filled later from HOJA, and
            ' POLIGONO becomes a string column filled from MASA when that field exists.
            If RespetarCamposOriginales = False Then
                Select Case UCase(Trim(myFieldName))
                    Case "FEATUREID"
                        GetDataTable.Columns.Add("FEATUREID", Type.GetType("System.Int32"))
                    Case "NINTERNO"
                        GetDataTable.Columns.Add("FEATUREID", Type.GetType("System.Int32"))
                    ' Geometry and its bounding box are stored as plain objects, and the column
                    ' name is upper-cased so the fill pass matches it by Caption.
                    Case "SHAPE", "EXTENT"
                        GetDataTable.Columns.Add(UCase(Trim(myFieldName)), Type.GetType("System.Object"))
                    ' The PCAT columns hold at most 8 characters, and assigning a longer value
                    ' raises an error. Under On Error Resume Next that error leaves the cell
                    ' empty.
                    Case "PCAT1", "PCAT2"
                        GetDataTable.Columns.Add(myFieldName, Type.GetType("System.String"))
                        GetDataTable.Columns(myFieldName).MaxLength = 8
                    Case "AGREGADO"
                        GetDataTable.Columns.Add(myFieldName, Type.GetType("System.Int32"))
                    Case "ZONA"
                        GetDataTable.Columns.Add(myFieldName, Type.GetType("System.Int32"))
                    Case "POLIGONO"
                        GetDataTable.Columns.Add(myFieldName, Type.GetType("System.String"))
                    ' Any other name is looked up in the table description, ignoring case, and
                    ' typed from its field type. The column takes the description's spelling of
                    ' the name, not the requested one.
                    Case Else
                        Dim Encontrado As Boolean
                        Encontrado = False
                        For i = 0 To myTableDesc.FieldCount - 1
                            If UCase(Trim(myTableDesc.FieldName(i))) = UCase(Trim(myFieldName)) Then
                                Encontrado = True
                                ' A field type other than integer, double, string or date adds no
                                ' column, so that field is absent from the result.
                                Select Case myTableDesc.FieldType(i)
                                    Case CatObjects.FieldTypeConstants.FIELDTYPE_INTEGER
                                        ' The integer width comes from the declared length: above
                                        ' 9 gives Int64, 5 to 9 gives Int32, 3 or 4 gives Int16, 1
                                        ' or 2 gives SByte, and 0 or less falls back to Int32. For
                                        ' example, a length of 6 yields an Int32 column.
                                        If myTableDesc.FieldLength(i) > 9 Then
                                            GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.Int64"))
                                        ElseIf myTableDesc.FieldLength(i) > 4 Then
                                            GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.Int32"))
                                        ElseIf myTableDesc.FieldLength(i) > 2 Then
                                            GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.Int16"))
                                        Else
                                            If myTableDesc.FieldLength(i) > 0 Then
                                                GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.SByte"))
                                            Else
                                                GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.Int32"))
                                            End If
                                        End If
                                    Case CatObjects.FieldTypeConstants.FIELDTYPE_DOUBLE
                                        GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.Double"))
                                    Case CatObjects.FieldTypeConstants.FIELDTYPE_STRING
                                        GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.String"))
                                        ' A string column takes the declared length as its
                                        ' MaxLength only when that length is positive, so a zero
                                        ' length leaves the column unbounded.
                                        If myTableDesc.FieldLength(i) > 0 Then GetDataTable.Columns(myTableDesc.FieldName(i)).MaxLength = myTableDesc.FieldLength(i)
                                    Case CatObjects.FieldTypeConstants.FIELDTYPE_DATE
                                        GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.DateTime"))
                                End Select
                                Exit For
                            End If
                        Next i
                        ' TEMATICO is only created when it is not a real field. It gets a
                        ' 10-character string column, and the renderer of the PARCELARIO layer is
                        ' fetched so each row's value can be computed from it during the fill.
                        If (Not Encontrado) And (UCase(Trim(myFieldName)) = "TEMATICO") Then
                            GetDataTable.Columns.Add(CStr(myFieldName), Type.GetType("System.String"))
                            GetDataTable.Columns(myFieldName).MaxLength = 10
                            'Verificar el renderer
                            myRenderer = G_Paquete.Capas("PARCELARIO").Renderer()
                        End If
                End Select
            Else
                ' When the original fields are kept, NINTERNO keeps its own name and PCAT,
                ' AGREGADO, ZONA and POLIGONO get no special handling. Date fields are stored as
                ' strings and no string column gets a MaxLength.
                Select Case UCase(Trim(myFieldName))
                    Case "FEATUREID"
                        GetDataTable.Columns.Add("FEATUREID", Type.GetType("System.Int32"))
                    Case "NINTERNO"
                        GetDataTable.Columns.Add("NINTERNO", Type.GetType("System.Int32"))
                    Case "SHAPE", "EXTENT"
                        GetDataTable.Columns.Add(UCase(Trim(myFieldName)), Type.GetType("System.Object"))
                    Case Else
                        Dim Encontrado As Boolean
                        Encontrado = False
                        For i = 0 To myTableDesc.FieldCount - 1
                            If UCase(Trim(myTableDesc.FieldName(i))) = UCase(Trim(myFieldName)) Then
                                Encontrado = True
                                Select Case myTableDesc.FieldType(i)
                                    Case CatObjects.FieldTypeConstants.FIELDTYPE_INTEGER
                                        If myTableDesc.FieldLength(i) > 9 Then
                                            GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.Int64"))
                                        ElseIf myTableDesc.FieldLength(i) > 4 Then
                                            GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.Int32"))
                                        ElseIf myTableDesc.FieldLength(i) > 2 Then
                                            GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.Int16"))
                                        Else
                                            If myTableDesc.FieldLength(i) > 0 Then
                                                GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.SByte"))
                                            Else
                                                GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.Int32"))
                                            End If
                                        End If
                                    Case CatObjects.FieldTypeConstants.FIELDTYPE_DOUBLE
                                        GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.Double"))
                                    Case CatObjects.FieldTypeConstants.FIELDTYPE_STRING
                                        GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.String"))
                                    Case CatObjects.FieldTypeConstants.FIELDTYPE_DATE
                                        GetDataTable.Columns.Add(myTableDesc.FieldName(i), Type.GetType("System.String"))
                                End Select
                                Exit For
                            End If
                        Next i
                        If (Not Encontrado) And (UCase(Trim(myFieldName)) = "TEMATICO") Then
                            GetDataTable.Columns.Add(CStr(myFieldName), Type.GetType("System.String"))
                            GetDataTable.Columns(myFieldName).MaxLength = 10
                            'Verificar el renderer
                            myRenderer = G_Paquete.Capas("PARCELARIO").Renderer()
                        End If
                End Select
            End If
        Next

        'Rellenar el DataTable
        Dim n As Integer
        ' The counter starts at MaxRecords and drops by one for each accepted row, and the prompt
        ' appears only when it reaches exactly zero. With 500, the user is asked after the 500th
        ' row and can stop there. With the default 0, the counter goes to -1 on the first row and
        ' the prompt never appears.
        n = MaxRecords
        nRecSet.MoveFirst()
        idx = 0
        Dim PasaFiltro As Boolean
        ' Iteration always restarts at the first record, so the recordset's position before the
        ' call does not matter. The recordset is left at the point where the loop ended.
        While Not nRecSet.EOF
            PasaFiltro = True
            ' When a selection polygon is given, a record is kept only if its SHAPE overlaps the
            ' polygon within a tolerance of 0.000001. Without a polygon every record is kept.
            If Not PoligonoSeleccion Is Nothing Then
                PasaFiltro = GeomShapeLib.ShapeOverlap(PoligonoSeleccion, nRecSet.fields("SHAPE").Value, 0.000001, False)
            Else
                PasaFiltro = True
            End If
            If PasaFiltro Then
                ' An empty row is appended first and then filled cell by cell through its index.
                ' Source values that are DBNull therefore just leave the cell null.
                GetDataTable.Rows.Add()
                Dim nFila As Integer = GetDataTable.Rows.Count - 1
                j = 0
                ' valores is resized to the column count and, position by position through j,
                ' receives the same values as the row's cells.
                ReDim valores(GetDataTable.Columns.Count - 1)
                For Each miColumn In GetDataTable.Columns
                    If RespetarCamposOriginales = False Then
                        ' A column's Caption equals the name it was given in the first pass, so
                        ' these cases must match the names created there.
                        Select Case UCase(miColumn.Caption)
                            Case "FEATUREID"
                                ' idx holds the FeatureID of the previous kept record. If two kept
                                ' records in a row share a FeatureID, the function warns the user
                                ' and returns Nothing, dropping the rows built so far. For
                                ' example, FeatureIDs 10, 11, 11 stop at the third record.
                                If idx = nRecSet.fields("FeatureID").Value Then
                                    MessageBox.Show("La función 'GetDataTable' se ha embuclado. Los datos pedidos están corruptos en SDE. Póngase en contacto con el Administrador", "Sigca 2", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                    GetDataTable = Nothing
                                    Exit Function
                                Else
                                    idx = nRecSet.fields("FeatureID").Value
                                End If
                                valores(j) = nRecSet.fields("FeatureID").Value
                                GetDataTable.Rows(nFila)("FEATUREID") = nRecSet.fields("FeatureID").Value
                            Case "SHAPE"
                                valores(j) = nRecSet.fields("SHAPE").Value
                                GetDataTable.Rows(nFila)("SHAPE") = nRecSet.fields("SHAPE").Value
                                ' Añadido extent Para poder exportar poligonos ogc
                            Case "EXTENT"
                                ' The EXTENT cell is taken from the Extent of the record's SHAPE,
                                ' so the recordset must include SHAPE even when only EXTENT was
                                ' requested.
                                valores(j) = nRecSet.fields("SHAPE").Value.Extent
                                GetDataTable.Rows(nFila)("EXTENT") = nRecSet.fields("SHAPE").Value.Extent
                            Case "PCAT1"
                                valores(j) = nRecSet.fields("PCAT1").Value
                                GetDataTable.Rows(nFila)("PCAT1") = nRecSet.fields("PCAT1").Value
                            Case "PCAT2"
                                valores(j) = nRecSet.fields("PCAT2").Value
                                GetDataTable.Rows(nFila)("PCAT2") = nRecSet.fields("PCAT2").Value
                            Case "AGREGADO"
                                ' AGREGADO and ZONA both come from HOJA, which is split by
                                ' character position: a HOJA of "12345" gives "123" and "45".
                                valores(j) = Left(nRecSet.fields("HOJA").Value, 3)
                                GetDataTable.Rows(nFila)("AGREGADO") = Left(nRecSet.fields("HOJA").Value, 3)
                            Case "ZONA"
                                valores(j) = Right(nRecSet.fields("HOJA").Value, 2)
                                GetDataTable.Rows(nFila)("ZONA") = Right(nRecSet.fields("HOJA").Value, 2)
                            Case "POLIGONO"
                                ' On every row the recordset's actual fields are scanned for MASA,
                                ' ignoring case. When MASA is present, its value fills POLIGONO
                                ' instead of the POLIGONO field.
                                Dim miCampo As Field
                                Dim ExisteCampoMasa As Boolean = False
                                For Each miCampo In nRecSet.fields
                                    If UCase(miCampo.Name) = "MASA" Then
                                        ExisteCampoMasa = True
                                        Exit For
                                    End If
                                Next
                                If ExisteCampoMasa = True Then
                                    valores(j) = nRecSet.fields("MASA").Value
                                Else
                                    valores(j) = nRecSet.fields("POLIGONO").Value
                                End If
                                GetDataTable.Rows(nFila)("POLIGONO") = valores(j)
                            Case "TEMATICO"
                                ' Without a renderer, the value is read from a field named
                                ' TEMATICO. With one, the renderer computes the text from the
                                ' current record, and ValorAsString is called twice per row.
                                If myRenderer Is Nothing Then
                                    If Not IsDBNull(nRecSet.fields(miColumn.Caption).Value) Then
                                        valores(j) = nRecSet.fields(miColumn.Caption).Value
                                        GetDataTable.Rows(nFila)(miColumn.Caption) = nRecSet.fields(miColumn.Caption).Value
                                    End If
                                Else
                                    valores(j) = myRenderer.ValorAsString(nRecSet)
                                    GetDataTable.Rows(nFila)(miColumn.Caption) = myRenderer.ValorAsString(nRecSet)
                                End If
                            Case Else
                                ' Other columns read the field of the same name, and a DBNull
                                ' value is skipped so the cell stays null.
                                If Not IsDBNull(nRecSet.fields(miColumn.Caption).Value) Then
                                    valores(j) = nRecSet.fields(miColumn.Caption).Value
                                    GetDataTable.Rows(nFila)(miColumn.Caption) = nRecSet.fields(miColumn.Caption).Value
                                End If
                        End Select
                    Else
                        ' In this mode only FEATUREID, NINTERNO, SHAPE, EXTENT and TEMATICO get
                        ' special handling. There is no repeated-FeatureID check, and every other
                        ' column is copied by name.
                        Select Case UCase(miColumn.Caption)
                            Case "FEATUREID"
                                valores(j) = nRecSet.fields("FeatureID").Value
                                GetDataTable.Rows(nFila)("FeatureID") = nRecSet.fields("FeatureID").Value
                            Case "NINTERNO"
                                valores(j) = nRecSet.fields("NINTERNO").Value
                                GetDataTable.Rows(nFila)("NINTERNO") = nRecSet.fields("NINTERNO").Value
                            Case "SHAPE"
                                valores(j) = nRecSet.fields("SHAPE").Value
                                GetDataTable.Rows(nFila)("SHAPE") = nRecSet.fields("SHAPE").Value
                            Case "EXTENT"
                                valores(j) = nRecSet.fields("SHAPE").Value.Extent
                                GetDataTable.Rows(nFila)("EXTENT") = nRecSet.fields("SHAPE").Value.Extent
                            Case "TEMATICO"
                                If myRenderer Is Nothing Then
                                    If Not IsDBNull(nRecSet.fields(miColumn.Caption).Value) Then
                                        valores(j) = nRecSet.fields(miColumn.Caption).Value
                                        GetDataTable.Rows(nFila)(miColumn.Caption) = nRecSet.fields(miColumn.Caption).Value
                                    End If
                                Else
                                    valores(j) = myRenderer.ValorAsString(nRecSet)
                                    GetDataTable.Rows(nFila)(miColumn.Caption) = myRenderer.ValorAsString(nRecSet)
                                End If
                            Case Else
                                If Not IsDBNull(nRecSet.fields(miColumn.Caption).Value) Then
                                    valores(j) = nRecSet.fields(miColumn.Caption).Value
                                    GetDataTable.Rows(nFila)(miColumn.Caption) = nRecSet.fields(miColumn.Caption).Value
                                End If
                        End Select
                    End If
                    j = j + 1
                Next
                ' Only rows that passed the polygon filter count toward the limit.
                n = n - 1
                If n = 0 Then
                    If MessageBox.Show("Se han seleccionado más de 500 elementos. ¿Desea recuperarlos todos?", "Sigca 3", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    Else
                        ' Answering No leaves the loop with the rows added so far. Answering Yes
                        ' continues, and because the counter is now negative the question is not
                        ' asked again.
                        Exit While
                    End If
                End If
            End If
            nRecSet.MoveNext()
        End While

    End Function

    ''' <summary>
    ''' Builds a vertical view of one row. Each column of the row's table becomes one output row,
    ''' with the column caption in CAMPO and the value as text in VALOR.
    ''' </summary>
    Public Function DataTableInvertido(ByVal inDataTable As System.Data.DataRow) As DataTable
        Dim outDataTable As New DataTable
        Dim myField As DataColumn
        Dim nData As DataTable
        Dim miRow As DataRow

        Try
            ' CAMPO holds at most 50 characters and VALOR at most 256. A longer caption raises an
            ' error, which ends the loop through the Catch block.
            outDataTable.Columns.Add("CAMPO", Type.GetType("System.String"))
            outDataTable.Columns("CAMPO").MaxLength = 50
            outDataTable.Columns.Add("VALOR", Type.GetType("System.String"))
            outDataTable.Columns("VALOR").MaxLength = 256

            ' The columns are read from the row's parent table, so the row must belong to a table.
            nData = inDataTable.Table

            For Each myField In nData.Columns
                miRow = outDataTable.NewRow()
                Select Case UCase(myField.Caption)
                    ' Geometry, OBJETO, LONMASA and LONPARCELA are skipped, and the row created
                    ' just before is dropped without being added.
                    Case "SHAPE", "OBJETO", "LONMASA", "LONPARCELA"
                        GoTo continuar
                End Select
                miRow("CAMPO") = myField.Caption
                ' A null value is shown as the text "- Nulo -". A string is cut to 256 characters
                ' to fit VALOR's MaxLength, and any other value uses its ToString text.
                If IsDBNull(inDataTable.Item(myField)) Then
                    miRow("VALOR") = "- Nulo -"
                Else
                    If TypeOf inDataTable.Item(myField) Is String Then
                        miRow("VALOR") = Left(CType(inDataTable.Item(myField), String), 256)
                    Else
                        miRow("VALOR") = inDataTable.Item(myField).ToString
                    End If
                End If
                outDataTable.Rows.Add(miRow)
continuar:
            Next myField
        Catch ex As Exception
            ' On any error the user sees a message, and the rows added before the failure are
            ' still returned. The result may be incomplete but is never Nothing.
            ShowError("Error obteniendo registro invertido", Nothing, False)
        End Try
        Return outDataTable
    End Function


End Module
