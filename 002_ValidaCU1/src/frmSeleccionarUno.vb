' Shows a DataTable in a read-only grid and lets the user narrow it and pick one or more rows.
' Data arrives either from the caller, through setRecordSet, setMORecordSet or DataSource, or from
' Query, which Load runs against the connection. The full table stays in dt. Every filter builds a
' new table from dt and only swaps the grid's DataSource, so removing a filter just rebinds dt.
' Accepting copies the selected rows into RegistroSeleccionado and hides the form, so the caller
' can still read the result, while cancelling clears the result and disposes the form.
Imports System.Windows.Forms

Public Class frmSeleccionarUno
    Dim ds As DataSet
    Dim dt As DataTable
    Dim mvarODBCCon
    ''' <summary>
    ''' Holds only the rows copied on Accept, with the grid's schema; it is Nothing after Load,
    ''' after Cancel or when Accept finds no selection.
    ''' </summary>
    Dim mvarRegistroSeleccionado As DataTable
    Dim mvarQuery As String
    Dim mvarDelegacion As String
    Dim mvarMunicipio As String
    Dim mvarDescripcion As String

    Public TextoInicial As String

    Dim mvarCampoBusqueda As String

    Public MultiSelect As Boolean
    Public SeleccionarTodo As Boolean

    ''' <summary>
    ''' CampoBusqueda names the column that both filters search and that the Query result is sorted
    ''' by. Set it before showing the form.
    ''' </summary>
    Public Property CampoBusqueda() As String
        Get
            Return mvarCampoBusqueda
        End Get
        Set(ByVal value As String)
            Try
                mvarCampoBusqueda = value
                ' With no table loaded yet, only the name is stored and no key is set. Setting
                ' PrimaryKey on a column with repeated or null values throws, and ShowError then
                ' reports it.
                If Not dt Is Nothing Then
                    Dim pc(0) As DataColumn
                    pc(0) = dt.Columns.Item(mvarCampoBusqueda)
                    dt.PrimaryKey = pc
                End If
            Catch ex As Exception
                ShowError("CampoBusqueda", ex, True)
            End Try
        End Set
    End Property

    Public Property ODBCCon() As Object
        Get
            Return mvarODBCCon
        End Get
        Set(ByVal value As Object)
            ' Assigning the same object again keeps the loaded data. A different connection drops
            ' dt and unbinds the grid.
            If value Is mvarODBCCon Then Return
            mvarODBCCon = value
            dt = Nothing
            dgvGrid.DataSource = Nothing
        End Set
    End Property

    Public Sub setMORecordSet(nRecSet As CatObjects.RecordSet, ListaCampos As CatObjects.Collection)
        Try
            ' Converts the record set to a DataTable and then takes the same path as setRecordSet.
            setRecordSet(GetDataTable(nRecSet, ListaCampos, 500, Nothing, False, Nothing))
        Catch ex As Exception
            ShowError("setMORecordset", ex, True)
        End Try
    End Sub

    Public Sub setRecordSet(nDt As DataTable)
        Try
            dt = nDt
            dgvGrid.DataSource = dt
            BloqueaGrid()
        Catch ex As Exception
            ShowError("setRecordSet", ex, True)
        End Try
    End Sub


    Public Property Query() As String
        Get
            Return mvarQuery
        End Get
        Set(ByVal value As String)
            ' An unchanged query keeps the current grid. A new one clears the binding, and Load
            ' runs it again whenever Query is not Nothing.
            If StrComp(mvarQuery, value, StringComparison.CurrentCulture) = 0 Then Return
            mvarQuery = value
            ds = Nothing
            dgvGrid.DataSource = Nothing
        End Set
    End Property

    Private Sub BtnAceptar_Click(sender As Object, e As EventArgs) Handles BtnAceptar.Click
        Try
            ' With no selection the form stays open and the result is cleared, so a caller reading
            ' RegistroSeleccionado gets Nothing.
            If dgvGrid.SelectedRows.Count < 1 Then
                MessageBox.Show("Realice una selección antes de Aceptar", "HerramientasNet", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                mvarRegistroSeleccionado = Nothing
            Else
                ' Reads the grid's current source, which is the filtered table when a filter is
                ' active, so Clone copies its schema and ImportRow copies the chosen rows' values.
                Dim dtTemp = DirectCast(dgvGrid.DataSource, DataTable)
                mvarRegistroSeleccionado = dtTemp.Clone
                Dim rUnidades As DataRow() = getDataRowSeleccionados(dgvGrid)
                For Each nRow In rUnidades
                    mvarRegistroSeleccionado.ImportRow(nRow)
                Next
                ' Hides instead of closing so the caller can still read RegistroSeleccionado from
                ' this instance.
                Hide()
            End If
        Catch ex As Exception
            ShowError("BtnAceptar_Click", ex, False)
        End Try
    End Sub

    Public ReadOnly Property RegistroSeleccionado() As DataTable
        Get
            Return mvarRegistroSeleccionado
        End Get
    End Property

    Public ReadOnly Property Delegacion As String
        Get
            Return mvarDelegacion
        End Get
    End Property

    Public ReadOnly Property Municipio As String
        Get
            Return mvarMunicipio
        End Get
    End Property

    Public ReadOnly Property Descripcion As String
        Get
            Return mvarDescripcion
        End Get
    End Property

    Private Sub BtnCancelar_Click(sender As Object, e As EventArgs) Handles BtnCancelar.Click
        mvarRegistroSeleccionado = Nothing
        ' Disposes the form, so the caller sees RegistroSeleccionado as Nothing and cannot reuse
        ' the instance.
        MyBase.Dispose()
    End Sub

    Private Sub frmSeleccionarUno_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles Me.HelpRequested
        ' F1 opens the same help topic as the help button.
        btnAyuda_Click(sender, System.EventArgs.Empty)
    End Sub

    Private Sub frmSeleccionarUno_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            dgvGrid.MultiSelect = MultiSelect
            dgvGrid.AllowUserToAddRows = False
            dgvGrid.AllowUserToDeleteRows = False
            dgvGrid.AllowUserToResizeRows = False
            dgvGrid.RowHeadersVisible = False
            dgvGrid.ReadOnly = True
            dgvGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect

            ' This runs before the Query load below, so it selects only the rows already bound
            ' through setRecordSet or DataSource.
            If SeleccionarTodo = True Then
                For Indice = 0 To dgvGrid.Rows.Count - 1
                    dgvGrid.Rows(Indice).Selected = True
                Next
            End If

            Cursor = Cursors.WaitCursor
            If Not Query Is Nothing Then
                Cursor = Cursors.WaitCursor
                ' Falls back to the shared connector when no connection was assigned.
                If mvarODBCCon Is Nothing Then mvarODBCCon = G_Paquete.ODBCCartoConnector
                dt = ejecutaQuery(Query, mvarODBCCon, 0, False)
                dt = OrdenaDataTable(dt, CampoBusqueda)
                dgvGrid.DataSource = dt
                BloqueaGrid()
                Cursor = Cursors.Default
            Else
                ' The filter button is enabled only when a filter from an earlier showing is still
                ' active. Rebinding dt here restores the full table before the filter controls are
                ' reset.
                If cmdQuitarFiltro.Enabled = True Then
                    dgvGrid.DataSource = dt
                    BloqueaGrid()
                End If
            End If
            txtFiltro.Text = ""
            cmdQuitarFiltro.Enabled = False
            cmdFiltro.Enabled = True
            txtFiltro.Enabled = True
            mvarRegistroSeleccionado = Nothing
            lblTextForm.Text = "Número de elementos "
            lblTotal.Text = dgvGrid.Rows.Count
            ' An empty table shows a warning and hides the form without a selection. If no data
            ' was ever loaded, dt is Nothing and the exception goes to ShowError.
            If dt.Rows.Count = 0 Then
                Cursor = Cursors.Default
                MessageBox.Show("No hay ningún registro", "Error " & Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Hide()
                Exit Sub
            End If
            ' A non-empty TextoInicial fires Text1_TextChanged, so the form opens already filtered
            ' by that text.
            Text1.Text = TextoInicial
            Cursor = Cursors.Default
        Catch ex As Exception
            ShowError("SeleccionarUno.Activate", ex, False)
        End Try
    End Sub

    Private Sub dgvGrid_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles dgvGrid.MouseDoubleClick
        Try
            ' A double click selects the row under the pointer first, so this accepts the row that
            ' was clicked.
            BtnAceptar_Click(Me, e)
        Catch ex As Exception
            ShowError("dgvGrid_MouseDoubleClick.Activate", ex, False)

        End Try
    End Sub

    ''' <summary>
    ''' Binds the table and keeps it as the unfiltered source for later filters. It does not call
    ''' BloqueaGrid itself.
    ''' </summary>
    Public Sub DataSource(dtSource As DataTable)
        Try
            dgvGrid.DataSource = dtSource
            dt = dtSource
        Catch ex As Exception
            ShowError("DataSource", ex, False)
        End Try
    End Sub

    Private Sub frmSeleccionarUno_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        ' Keeps the form at least 447 by 312 so the grid and buttons remain usable.
        If Me.Width < 447 Then Me.Width = 447
        If Me.Height < 312 Then Me.Height = 312
    End Sub

    Private Sub BloqueaGrid()
        For Each col As DataGridViewColumn In dgvGrid.Columns
            ' Column names are matched case-insensitively through UCase.
            Select Case UCase(col.Name)
                Case "DELEGACIO", "DELEGACION"
                    col.Name = "Del"
                    ' Integer assignment rounds the half width, so a width of 75 becomes 37.5 and
                    ' then 38.
                    col.Width = col.Width / 2
                Case "MUNICIPIO"
                    col.Name = "Mun"
                    col.Width = col.Width / 2
                Case "OBJETO", "SHAPE", "FEATUREID", "FECHAALTA", "FECHABAJA", "NUMSYMBOL" : col.Visible = False
                Case "VIA", "NUMERO", "NUMERODUP" : col.Width = 60
                Case "MAPA" : col.Width = 50
                Case "COORX", "COORY" : col.Width = 100
            End Select
            col.ReadOnly = True
        Next
        AjustaColumnasGrid(dgvGrid, False)
    End Sub

    Private Sub cmdFiltro_Click(sender As Object, e As EventArgs) Handles cmdFiltro.Click
        Dim sWhere As String

        Try
            Cursor = Cursors.WaitCursor
            ' Blank or whitespace-only text behaves like removing the filter.
            If Trim(txtFiltro.Text) = "" Then
                cmdQuitarFiltro_Click(sender, e)
            Else
                ' Single quotes are doubled for the filter expression. For example, searching d'Or
                ' on column NOMBRE gives the expression NOMBRE like '%d''Or%'.
                sWhere = mvarCampoBusqueda & " like '%" & Trim(txtFiltro.Text).Replace("'", "''") & "%'"
                dgvGrid.DataSource = CreaFiltroDataTable(dt, sWhere, "")
                BloqueaGrid()
                ' Filter text and button stay locked until the filter is removed, so filters are
                ' never stacked.
                cmdQuitarFiltro.Enabled = True
                cmdFiltro.Enabled = False
                txtFiltro.Enabled = False
            End If
            lblTotal.Text = dgvGrid.Rows.Count
            Cursor = Cursors.Default
        Catch ex As Exception
            ShowError("cmdFiltro_Click", ex, False)
        End Try
    End Sub

    Private Sub cmdQuitarFiltro_Click(sender As Object, e As EventArgs) Handles cmdQuitarFiltro.Click
        Try
            Cursor = Cursors.WaitCursor
            cmdQuitarFiltro.Enabled = False
            cmdFiltro.Enabled = True
            txtFiltro.Enabled = True
            ' Restores the unfiltered table. Text typed in Text1 is not cleared here.
            dgvGrid.DataSource = dt
            txtFiltro.Text = ""
            BloqueaGrid()
            lblTotal.Text = dgvGrid.Rows.Count
            Cursor = Cursors.Default
        Catch ex As Exception
            ShowError("cmdQuitarFiltro_Click", ex, False)
        End Try
    End Sub

    Private Sub Text1_TextChanged(sender As Object, e As EventArgs) Handles Text1.TextChanged
        Try
            Cursor = Cursors.WaitCursor
            ' Each change filters the full dt again rather than the current view, so deleting
            ' characters widens the result.
            If Text1.Text.Length > 0 Then
                dgvGrid.DataSource = FiltraDatatable(dt, Text1.Text)
            Else
                dgvGrid.DataSource = dt
            End If
            BloqueaGrid()
            lblTotal.Text = dgvGrid.Rows.Count
        Catch ex As Exception
            ShowError("Text1.TextChanged", ex, True)
        End Try
        ' Sits outside the Try so the cursor is reset even after an error.
        Cursor = Cursors.Default
    End Sub


    Private Function FiltraDatatable(dtOrig As DataTable, Texto As String) As DataTable
        ' The search strings are cached per table reference. A different dtOrig rebuilds them
        ' once, uppercase with accents removed, so typing only has to compare strings.
        Static tablaCacheada As DataTable
        Static textosCacheados() As String
        Dim buscado As String
        Dim Temporal As DataTable
        Try
            If tablaCacheada Is dtOrig Then
            Else
                tablaCacheada = dtOrig
                ReDim textosCacheados(dtOrig.Rows.Count)
                For Dato = 0 To dtOrig.Rows.Count - 1
                    textosCacheados(Dato) = UCase(QuitaAcentos(dtOrig.Rows(Dato)(CampoBusqueda)))
                Next
            End If

            ' The search text gets the same normalization as the cached strings, so matching
            ' ignores case and accents.
            Texto = UCase(QuitaAcentos(Texto))
            'Creamos un datatable temporal con la capacidad para contener las filas encontradas
            Temporal = New DataTable
            'creamos las mismas columas que el datatable original
            For Each col As DataColumn In dtOrig.Columns
                Dim coltemporal As New DataColumn(col.ColumnName, col.DataType)
                coltemporal.AllowDBNull = col.AllowDBNull
                coltemporal.Caption = col.Caption
                coltemporal.MaxLength = col.MaxLength
                coltemporal.Unique = col.Unique
                Temporal.Columns.Add(coltemporal)
            Next

            '' Recorremos todas las filas, y si encontramos la cadena añadimos esa fila
            For i = 0 To dtOrig.Rows.Count - 1
                buscado = textosCacheados(i)
                ' Keeps every row whose search value contains the text anywhere, not only at the
                ' start.
                If buscado.IndexOf(Texto, System.StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                    Dim fila As DataRow = dtOrig.Rows(i)
                    Dim filatemporal As DataRow = Temporal.NewRow
                    'El primer paso que tenemos que dar es rellenar esta fila
                    For Each col As DataColumn In dtOrig.Columns
                        filatemporal(col.ColumnName) = fila(col.ColumnName)
                    Next
                    'Una vez rellenada, la añadimos
                    Temporal.Rows.Add(filatemporal)
                End If
            Next

            ' Fuzzy fallback runs only when nothing matched and the table has at most 500 rows,
            ' because computing the distance for every row costs more on large tables.
            If Temporal.Rows.Count = 0 And dtOrig.Rows.Count <= 500 Then

                Dim Pcts(dtOrig.Rows.Count) As Double

                Dim pctMax As Double = 0
                For i = 0 To dtOrig.Rows.Count - 1
                    buscado = textosCacheados(i)
                    'Calculamos la probabilidad de que las letras que buscamos estén en la cadena
                    Pcts(i) = Len(buscado) - LevenshteinDistance(buscado, Texto)
                    If Pcts(i) > pctMax Then pctMax = Pcts(i)
                Next
                If pctMax > 0 Then
                    For i = 0 To dtOrig.Rows.Count - 1
                        ' Keeps every row within one point of the best score, so with a best of 4,
                        ' rows scoring 3 or 4 are returned. If no score is above 0, the result
                        ' stays empty.
                        If Pcts(i) >= (pctMax - 1) Then
                            Dim fila As DataRow = dtOrig.Rows(i)
                            Dim filatemporal As DataRow = Temporal.NewRow
                            'El primer paso que tenemos que dar es rellenar esta fila
                            For Each col As DataColumn In dtOrig.Columns
                                filatemporal(col.ColumnName) = fila(col.ColumnName)
                            Next
                            'Una vez rellenada, la añadimos
                            Temporal.Rows.Add(filatemporal)
                        End If
                    Next
                End If
            End If

            '' Devolvemos la nueva tabla filtrada
        Catch ex1 As Exception
            ' On any error the original table is returned, and the grid shows everything
            ' unfiltered.
            Temporal = dtOrig
        End Try
        Return Temporal

    End Function

    Private Sub btnAyuda_Click(sender As Object, e As EventArgs) Handles btnAyuda.Click
        ' Opens the help topic by its ID from the main form's help file.
        Help.ShowHelp(Me, frmPrincipal.HelpSigca3.HelpNamespace, HelpNavigator.TopicId, "850")
    End Sub

End Class
