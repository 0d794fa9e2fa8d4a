' Helpers for working with DataTable and DataGridView data: they turn selected rows into a
' field/value table, copy selected grid rows into new tables or DataRow arrays, filter, sort and
' pick distinct rows, clean text for display or file names, and check edit permissions against the
' global package G_Paquete. Several public functions catch their own exceptions and return
' Nothing, or a partly built table, instead of throwing, so callers must check the result.
' SelectDistinct works through three private helpers that share one lastValues array, which holds
' the values of the last row kept from the sorted input.
Imports System
Imports System.Drawing.Imaging
Imports System.Math
Imports System.Windows.Forms
Imports System.IO
Imports CatObjects.GeomDB
Imports CatObjects.Sigca
Imports CatObjects.Validador
Imports System.Data
Imports System.Resources
Imports GeoAPI.Geometries

Partial Public Module Accesorios


    'Crea un DataTable invertido de un registro(pasamos dataRow)
    Public Function DataTableInvertido(ByVal inDataTable() As DataRow) As DataTable

        ' vFiltro is sized from this table's column count, so it holds exactly the CAMPO and VALOR
        ' values for each output row.
        Dim outdt As New DataTable()

        Try
            'Creamos dos columnas nombre del campo y valor
            outdt.Columns.Add("CAMPO", Type.GetType("System.String"))
            outdt.Columns("CAMPO").MaxLength = 50
            outdt.Columns.Add("VALOR", Type.GetType("System.String"))
            outdt.Columns("VALOR").MaxLength = 256

            'obtenemos el datatable del array que se ha pasado
            Dim inDT As DataTable
            ' The array must hold at least one row. An empty array makes this line throw, and the
            ' Catch then returns outdt with its two columns and no rows.
            inDT = inDataTable(0).Table

            'Rellenamos los registros de la tabla
            'añadimos un registro por cada columna del datatable que ha llegado
            Dim oItem As DataColumn
            Dim oRow As DataRow
            ' Incorporado 13/03/2015
            ' Modificamos para que busque CUALQUIER valor en los registros con diferentes valores
            Dim vFiltro(outdt.Columns.Count() - 1) As Object
            Dim bGrabar As Boolean
            ' For each source column, every passed row is compared. VALOR keeps the shared value
            ' when all rows agree and becomes "" otherwise. For example, values 5 and 5 give (COD,
            ' "5"), while 5 and 7 give (COD, "").
            For Each oItem In inDT.Columns
                bGrabar = True
                vFiltro(0) = oItem.Caption
                For Each oRow In inDataTable
                    ' The column caption is upper-cased first, so the excluded names match in any
                    ' case. Exit For leaves the row loop with bGrabar False, so the column gets no
                    ' output row.
                    Select Case UCase(oItem.Caption)
                        Case "SHAPE", "OBJETO", "LONMASA", "LONPARCELA"
                            ' No tratamos estos campos ni buscamos valores diferentes
                            bGrabar = False
                            Exit For
                    End Select
                    Dim strValor As String

                    'if value is nothing
                    If DBNull.Value.Equals(oRow(oItem)) Then
                        ' A null becomes the text "- Nulo -", so a null in one row and a value in
                        ' another count as different.
                        strValor = "- Nulo -"
                    Else
                        If TypeOf oRow(oItem) Is String Then
                            'Limitamos el texto al tamaño permitido en outdt (256 caracteres)
                            strValor = Left(CStr(oRow(oItem)), 256)
                        Else
                            strValor = oRow(oItem).ToString()
                        End If
                    End If
                    ' Nothing marks that no row has been read yet for this column, so the first
                    ' row's value is stored without a comparison.
                    If vFiltro(1) Is Nothing Then
                        vFiltro(1) = strValor
                    Else
                        If vFiltro(1) <> strValor Then
                            vFiltro(1) = ""
                            Exit For
                        End If
                    End If

                Next
                If bGrabar Then
                    outdt.Rows.Add(vFiltro)
                End If
                ' Both slots are cleared so that the next column starts with no earlier value.
                vFiltro(0) = Nothing
                vFiltro(1) = Nothing
            Next

        Catch zEx As Exception
            ShowError("Error obteniendo registro invertido", Nothing, False)
        End Try

        Return outdt

    End Function
    ''' <summary>
    ''' Returns the grid's own source table when all rows are selected, or when none are and the
    ''' user confirms. Otherwise it returns a new table holding only the selected rows. If the user
    ''' declines, the result has a single "Basura" column and no rows. A null grid gives an empty
    ''' table, and any exception gives Nothing.
    ''' </summary>
    Public Function RegistrosSeleccionados(ByRef dgOrigen As DataGridView) As DataTable


        Dim oSeleccionados As New DataTable

        Try


            If Not dgOrigen Is Nothing Then

                'obtenemos el datatable del data grid
                Dim OrigenDt As DataTable

                ' The data source must be a DataTable. Any other source fails this assignment and
                ' ends in the Catch.
                OrigenDt = dgOrigen.DataSource

                Dim TodosRegs As Boolean = False

                If dgOrigen.SelectedRows.Count = 0 Then

                    If Not MessageBox.Show("No ha seleccionado ningún registro. ¿Desea procesarlos todos?", "Selección de registros", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        oSeleccionados.Columns.Add("Basura", Type.GetType("System.Int32"))
                        Return oSeleccionados
                    Else
                        TodosRegs = True
                    End If


                ElseIf dgOrigen.SelectedRows.Count = OrigenDt.Rows.Count Then

                    TodosRegs = True

                End If


                If TodosRegs = True Then

                    ' This is the same object the grid is bound to, so any change the caller makes
                    ' also changes the grid's data.
                    oSeleccionados = OrigenDt

                Else

                    'Clonamos la tabla original 
                    Dim oItem As DataColumn
                    For Each oItem In OrigenDt.Columns
                        ' Each copied column is named after the source column's Caption. The grid
                        ' cells are later looked up by that same name, so each grid column must
                        ' carry that name or the copy fails into the Catch.
                        oSeleccionados.Columns.Add(oItem.Caption, oItem.DataType)
                        If oItem.DataType.FullName = "System.String" Then
                            oSeleccionados.Columns(oItem.Caption).MaxLength = oItem.MaxLength
                        End If
                    Next

                    'Cargamos los registros seleccionados
                    Dim oRowO As DataGridViewRow
                    Dim numcel As Integer
                    For Each oRowO In dgOrigen.SelectedRows
                        numcel = 0
                        Dim vValoresCelda(oSeleccionados.Columns.Count - 1) As Object
                        For Each oItem In oSeleccionados.Columns
                            vValoresCelda(numcel) = oRowO.Cells(oItem.Caption).Value()
                            numcel = numcel + 1
                        Next
                        oSeleccionados.Rows.Add(vValoresCelda)
                    Next

                End If
            End If


        Catch zEx As Exception
            oSeleccionados = Nothing
        End Try

        Return oSeleccionados

    End Function
    'Crea un DataTable filtrado
    Public Function CreaFiltroDataTable(ByVal DTable As DataTable, ByVal Condicion As String, ByVal Sort As String) As DataTable


        Dim oFiltro As DataTable

        Try

            ' Clone copies only the schema, and ImportRow then copies each chosen row's values
            ' into it.
            oFiltro = DTable.Clone

            Dim orow() As DataRow
            Dim i As Integer

            ' When both strings are empty, the last branch calls Select(Nothing, "") and returns
            ' every row in table order. A bad filter or sort expression ends in the Catch and
            ' returns Nothing.
            If Not Condicion = "" And Not Sort = "" Then
                orow = DTable.Select(Condicion, Sort)
            Else
                If Not Condicion = "" Then
                    orow = DTable.Select(Condicion)
                Else
                    orow = DTable.Select(Nothing, Sort)
                End If
            End If


            For i = 0 To orow.Length - 1
                oFiltro.ImportRow(orow(i))
            Next

        Catch zEx As Exception

            oFiltro = Nothing
        End Try

        CreaFiltroDataTable = oFiltro


    End Function
    ''' <summary>
    ''' Sorting by all the fields places equal combinations next to each other, so a row is kept
    ''' only when it differs from the last kept row. For example, A, B, A sorts to A, A, B and
    ''' yields A, B. An unknown field name throws from the column lookup.
    ''' </summary>
    Public Function SelectDistinct(SourceTable As DataTable, ParamArray FieldNames() As String) As DataTable
        If FieldNames Is Nothing OrElse FieldNames.Length = 0 Then Throw New ArgumentNullException("FieldNames")

        Dim lastValues(FieldNames.Length - 1) As Object
        Dim newTable As New DataTable

        For Each fieldName As String In FieldNames
            newTable.Columns.Add(fieldName, SourceTable.Columns(fieldName).DataType)
        Next

        For Each Row As DataRow In SourceTable.Select("", String.Join(", ", FieldNames))
            If Not fieldValuesAreEqual(lastValues, Row, FieldNames) Then
                newTable.Rows.Add(createRowClone(Row, newTable.NewRow, FieldNames))

                setLastValues(lastValues, Row, FieldNames)
            End If
        Next

        Return newTable
    End Function
    ' Comprueba si los valores anteriores son iguales
    Private Function fieldValuesAreEqual(lastValues() As Object, currentRow As DataRow, fieldNames() As String) As Boolean
        Dim areEqual As Boolean = True

        For i As Integer = 0 To fieldNames.Length - 1
            ' A Nothing entry counts as different, so the first row is always kept. Equals
            ' compares the boxed values, so DBNull values in a row match each other.
            If lastValues(i) Is Nothing OrElse Not lastValues(i).Equals(currentRow(fieldNames(i))) Then
                areEqual = False
                Exit For
            End If
        Next

        Return areEqual
    End Function
    ' Copia los campos indicados en la nueva fila
    Private Function createRowClone(sourceRow As DataRow, newRow As DataRow, fieldNames() As String) As DataRow
        For Each field As String In fieldNames
            newRow(field) = sourceRow(field)
        Next

        Return newRow
    End Function

    ''' <summary>
    ''' Stores the values of the row just added, and the next comparison in SelectDistinct uses
    ''' them.
    ''' </summary>
    Private Sub setLastValues(lastValues() As Object, sourceRow As DataRow, fieldNames() As String)
        For i As Integer = 0 To fieldNames.Length - 1
            lastValues(i) = sourceRow(fieldNames(i))
        Next
    End Sub

    'Array de DataRow con los registros seleccionados de un grid
    Public Function getDataRowSeleccionados(ByVal DataGrid As DataGridView) As DataRow()

        Try
            Dim oRowD As DataRow
            Dim DataGridViewAux As New DataGridView

            ' Only DataTable sources are handled. A null source returns Nothing, and any other
            ' source type shows a message and also returns Nothing.
            If TypeOf DataGrid.DataSource Is DataTable Then
                ' Clonamos la estructura para que se conserve el datatable original sin cambios
                ' los registros del DataTable se modifican al pasarlos a la ventana de valores

                'Creamos la nueva dataTable
                Dim ResultadoDt As New DataTable
                ' The rows are built in a cloned table, so edits to the returned rows do not reach
                ' the grid's source.
                ResultadoDt = DataGrid.DataSource.clone()

                ' Array temporal para guardar los valores de cada registro seleccionado
                Dim vValoresCelda() As Object


                'Este array guarda los registros seleccionados
                Dim oArrayDataRowSelected() As DataRow

                ' Values are read by position from the bound row, up to the grid's column count,
                ' so the grid columns must match the table columns in number.
                ReDim vValoresCelda(DataGrid.Columns.Count - 1)
                ReDim oArrayDataRowSelected(DataGrid.SelectedRows.Count - 1)
                Dim oRow As DataGridViewRow
                Dim ContRegSeleccionado As Integer
                For ContRegSeleccionado = 0 To DataGrid.SelectedRows.Count - 1
                    oRow = DataGrid.SelectedRows(ContRegSeleccionado)
                    ' A selected row without a bound item is skipped, and its slot in the result
                    ' array stays Nothing.
                    If Not oRow.DataBoundItem Is Nothing Then
                        oRowD = ResultadoDt.NewRow
                        Dim ContCeldasRow As Integer
                        For ContCeldasRow = 0 To vValoresCelda.Length - 1
                            vValoresCelda(ContCeldasRow) = oRow.DataBoundItem(ContCeldasRow)
                        Next
                        oRowD.ItemArray = vValoresCelda
                        ResultadoDt.Rows.Add(oRowD)
                        ' The array is filled from the end. With three selected rows, selection
                        ' index 0 goes to slot 2 and index 2 goes to slot 0.
                        oArrayDataRowSelected(DataGrid.SelectedRows.Count - 1 - ContRegSeleccionado) = oRowD
                    End If
                Next

                getDataRowSeleccionados = oArrayDataRowSelected


            Else


                If DataGrid.DataSource Is Nothing Then
                    getDataRowSeleccionados = Nothing
                Else
                    MessageBox.Show("No programado")
                    getDataRowSeleccionados = Nothing
                End If

            End If

        Catch zEx As Exception

            getDataRowSeleccionados = Nothing
        End Try


    End Function
    'Ordena un DataTable
    Public Function OrdenaDataTable(ByVal dTable As DataTable, ByVal Campos As String) As DataTable

        Try
            ' The sort is set on the input table's DefaultView and stays there after the call.
            ' ToTable then builds a new table in that order. An invalid sort string returns
            ' Nothing.
            Dim dv As DataView = dTable.DefaultView
            dv.Sort = Campos
            OrdenaDataTable = dv.ToTable()
        Catch zEx As Exception
            OrdenaDataTable = Nothing
            Exit Function
        End Try

        OrdenaDataTable = OrdenaDataTable


    End Function
    'Cambiamos caracteres raros por espacios
    Public Function QuitaCaracteresRaros(ByVal texto As String) As String
        Dim texto_out = ""
        Dim num_char As Integer
        For num_char = 1 To Len(texto)
            Dim caracter As String
            caracter = Mid(texto, num_char, 1)
            ' Every character that fails both tests becomes a space, so the output keeps the
            ' input's length.
            If Not IsNumeric(caracter) And Not isAlfa(caracter) Then
                caracter = " "
            End If
            texto_out = texto_out + caracter
        Next num_char
        QuitaCaracteresRaros = texto_out

    End Function
    'Quita del nombre del fichero los caracteres no permitidos.
    Public Function QuitaCaracteresInvalidosFichero(ByVal texto As String) As String
        Dim textoSalida As String = ""
        ' Because the array is Static, the invalid-name characters are fetched only on the first
        ' call.
        Static caracteresNoPermitidos As Char() = Path.GetInvalidFileNameChars()
        Dim caracter As Char
        Dim chars() As Char = texto.ToCharArray
        For Each caracter In chars
            For Each caracterNoValido As Char In caracteresNoPermitidos
                If caracter = caracterNoValido Then
                    caracter = " "
                End If

            Next
            'Quitamos también los puntos
            If caracter = "." Then
                caracter = " "
            End If
            textoSalida = textoSalida & caracter.ToString
        Next

        Return textoSalida
    End Function

    'Función que comprueba si es editable una carta de una delegación
    Public Function DelegacionEditable(ByVal CodigoDelegacion As Integer) As Boolean

        Try

            ' Nueva comprobación de Objeto ver. 4.2
            If G_Paquete.TipoObjeto.ToUpper = "PAQUETE SHAPES" Then
                Return True
            End If

            If CodigoDelegacion = G_Paquete.Delegacion Then
                Return True
            End If


            Return False

        Catch zEx As Exception
            Return False


        End Try
    End Function

    'Función que comprueba si es permiten editar un municipio
    Public Function MunicipioPermitido(ByVal CodigoDelegacion As Integer, ByVal CodigoMunicipio As Integer, ByVal TipoAcceso As String) As Boolean
        Try

            ' With no package loaded, every municipality is allowed.
            If Not G_Paquete Is Nothing Then

                Dim oOA_org As Object = Nothing
                'parche
                If TypeOf G_Paquete Is PaqueteCatastral Then

                    Return G_Paquete.ObjetoUsuario.MunicipioPermitido(CodigoDelegacion, CodigoMunicipio, G_Paquete.TipoObjeto, G_Paquete.Delegacion)
                End If
                If TypeOf G_Paquete Is PaqueteShapefile Then


                    ' Shapefile and detection packages pass the check to their PaqueteSigca's user
                    ' object. They use that package's delegation but the outer package's
                    ' TipoObjeto.
                    oOA_org = CType(G_Paquete, PaqueteShapefile).PaqueteSigca

                    Return oOA_org.ObjetoUsuario.MunicipioPermitido(CodigoDelegacion, CodigoMunicipio, G_Paquete.TipoObjeto, oOA_org.Delegacion)
                End If
                If TypeOf G_Paquete Is PaqueteDeteccion Then


                    oOA_org = CType(G_Paquete, PaqueteDeteccion).PaqueteSigca

                    Return oOA_org.ObjetoUsuario.MunicipioPermitido(CodigoDelegacion, CodigoMunicipio, G_Paquete.TipoObjeto, oOA_org.Delegacion)
                End If

                If TypeOf G_Paquete Is PaqueteOVC Then

                    Return True

                End If

                ' Any package type not listed above is refused.
                Return False

            End If

            Return True
        Catch zEx As Exception
            ShowError("MunicipioPermitido", zEx, True)
            Return False
        End Try

    End Function

End Module
