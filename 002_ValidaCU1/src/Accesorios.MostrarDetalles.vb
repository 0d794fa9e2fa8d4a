' Shows the details of a selection from a named table. The selection can arrive as a RecordSet,
' DataTable, DataRow, DataGridView or another recordset object, and an empty selection stops with
' an informational message. For cartographic tables, the package's edit map may first be set from
' the first record's "Mapa" field. The selection is then either listed whole in the grid form
' frmTabla, or reduced to one record and routed, by its trimmed upper-cased table name, to a
' dedicated detail form or to the generic frmMostrarRegistro.
Imports CatObjects
Imports ValidaCU1.modMenusYBarras
Imports ValidaCU1.modTrazas
Imports ValidaCU1.modCadenas
Imports ValidaCU1.modValCU1
Imports ValidaCU1.modCatObjects
Imports ValidaCU1.modIGN1
Imports ValidaCU1.modAplicacion
Imports System.Math
Imports ValidaCU1.modRecordset
Imports ValidaCU1.modConversion
Imports ValidaCU1.modMerge
Imports ValidaCU1.modAuditoria
Imports ValidaCU1.modActualizaBaseDatos

Imports CodeArquitects.CS2PRJ.Proj4Net
Imports GeoAPI.CoordinateSystems.Transformations
Imports GeoAPI.CoordinateSystems
Imports ValidaCU1.modGeodesia

Partial Public Module Accesorios

    ''' <summary>
    ''' MostrarSoloUno defaults to True, which selects the single-record path. False shows every
    ''' record in frmTabla instead. dtOriginal is only used by the generic form in the Case Else
    ''' branch.
    ''' </summary>
    Sub MostrarDetalles(NombreTabla As String, RecSet As Object, Optional MostrarSoloUno As Boolean = True, Optional dtOriginal As DataTable = Nothing)

        Dim dtrDetalles As DataRow

        Try
            ' Only Nothing, RecordSet, DataTable and DataGridView are checked for emptiness; a
            ' DataRow or any other recordset type goes on unchecked.
            If RecSet Is Nothing Then
                MessageBox.Show("No se seleccionaron datos ", "Detalles selección en " & NombreTabla, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            ElseIf TypeOf RecSet Is RecordSet Then
                ' RecSet is typed Object, so eof and rows are resolved late-bound at run time.
                If RecSet.eof Then
                    MessageBox.Show("No se seleccionaron datos ", "Detalles selección en " & NombreTabla, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            ElseIf TypeOf RecSet Is DataTable Then
                If RecSet.rows.count = 0 Then
                    MessageBox.Show("No se seleccionaron datos ", "Detalles selección en " & NombreTabla, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            ElseIf TypeOf RecSet Is DataGridView Then
                ' This counts the grid's rows, not its selection, so a grid with rows but nothing
                ' selected passes this check.
                If RecSet.rows.count = 0 Then
                    MessageBox.Show("No se seleccionaron datos ", "Detalles selección en " & NombreTabla, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            End If

            ' As in the form dispatch below, this name is trimmed before it is matched.
            Select Case UCase(Trim(NombreTabla))
                Case "MAPA", "MASA", "PARCELA", "SUBPARCE", "CONSTRU", "BLOQUEO", "ELEMLIN", "EJES", "ERRLIN", "ALTILIN", "LIMITES", "ELEMTEX", "ALTITEX", "ELEMPUN", "ALTIPUN"
                    If Not G_Paquete Is Nothing Then
                        If G_Paquete.EdicionEnCurso Then
                            ' The edit map is switched only when none is set yet (zero), so a map
                            ' already under edit is never replaced here.
                            If G_Paquete.MapaEdicion = 0 Then
                                If TypeOf RecSet Is RecordSet Then
                                    G_Paquete.CambiaMapaEdicion(RecSet.fields("Mapa").Value)
                                Else
                                    ' For anything that is not a RecordSet, the map number is read
                                    ' from the first row.
                                    G_Paquete.CambiaMapaEdicion(RecSet.rows(0)("Mapa"))
                                End If
                            End If
                        End If
                    End If
            End Select

            If Not MostrarSoloUno Then
                If TypeOf RecSet Is DataTable Then
                    frmTabla.DataTable = RecSet
                ElseIf TypeOf RecSet Is DataGridView Then
                    ' A grid is shown through its DataSource, so frmTabla gets whatever object is
                    ' bound to it.
                    frmTabla.DataTable = RecSet.datasource()
                Else
                    frmTabla.RecordSet = RecSet
                End If
                frmTabla.NombreTabla = NombreTabla
                ' The grid columns become read-only unless an edit of the package is in progress.
                If G_Paquete Is Nothing OrElse Not G_Paquete.EdicionEnCurso Then
                    Dim objColA As DataGridViewColumn
                    For Each objColA In frmTabla.DataGrid1.Columns
                        objColA.ReadOnly = True
                    Next
                End If
                frmPrincipal.MostrarFormulario(frmTabla)
            Else
                ' dtrDetalles stays Nothing for RecordSet inputs. The recordset-based forms below
                ' take RecSet directly, and the generic branch converts it itself.
                If TypeOf RecSet Is DataTable Then
                    dtrDetalles = RecSet.Rows(0)
                ElseIf TypeOf RecSet Is DataRow Then
                    dtrDetalles = RecSet
                ElseIf TypeOf RecSet Is DataGridView Then
                    ' Only the first selected grid row is shown.
                    Dim arrDtr() As DataRow = getDataRowSeleccionados(RecSet)
                    dtrDetalles = arrDtr(0)
                End If

                Select Case UCase(Trim(NombreTabla))

                    Case "MASA"
                        frmPrincipal.MostrarFormulario(G_frmMasa)
                        G_frmMasa.Tabla = NombreTabla
                        ' MASA, PARCELA, SUBPARCE and CONSTRU forms read from the whole RecSet
                        ' rather than from dtrDetalles, and their Tabla keeps the name exactly as
                        ' passed.
                        G_frmMasa.LeeDeRecordSet(RecSet)

                    Case "PARCELA"
                        ' When G_LlamadoDesdeSauce is set, the parcel form is loaded without being
                        ' shown.
                        If Not G_LlamadoDesdeSauce Then
                            frmPrincipal.MostrarFormulario(G_frmParcela)
                        End If
                        G_frmParcela.Tabla = NombreTabla
                        G_frmParcela.LeeDeRecordSet(RecSet)

                    Case "SUBPARCE"
                        frmPrincipal.MostrarFormulario(G_frmSubparce)
                        G_frmSubparce.Tabla = NombreTabla
                        G_frmSubparce.LeeDeRecordSet(RecSet)

                    Case "CONSTRU"
                        frmPrincipal.MostrarFormulario(G_frmConstru)
                        G_frmConstru.Tabla = NombreTabla
                        G_frmConstru.LeeDeRecordSet(RecSet)

                    Case "BLOQUEO"
                        frmPrincipal.MostrarFormulario(frmBloqueo)
                        frmBloqueo.LeeDeRecordset(RecSet)
                        ' ModoAppend is cleared after loading so the form treats the record as
                        ' existing rather than new.
                        frmBloqueo.ModoAppend = False

                    Case "ELEMLIN", "EJES", "ERRLIN", "ALTILIN", "LIMITES", "ELEMTEX", "ALTITEX", "ELEMPUN", "ALTIPUN"

                        frmPrincipal.MostrarFormulario(frmElementosGraficos)
                        ' Unlike the branches above, Tabla gets the normalized name; for example,
                        ' " ejes" becomes "EJES".
                        frmElementosGraficos.Tabla = UCase(Trim(NombreTabla))
                        frmElementosGraficos.LeeDeRecordset(RecSet)

                    Case "FINCA", "FINCAH", "SIM_FINCA", "PON_FINCA", "FINCA (DATOS CONSOLIDADOS)", "CERTIF_FINCA", "AUXCAT_FINCA"

                        Dim strSit As String = ""
                        ' This match is on the trimmed, upper-cased name. A name such as
                        ' "FINCA (DATOS CONSOLIDADOS)" reaches this branch but leaves Situacion
                        ' empty.
                        Select Case UCase(Trim(NombreTabla))
                            Case "FINCA"
                                strSit = "ACTUAL"
                            Case "FINCAH"
                                strSit = "HISTORIA"
                            Case "SIM_FINCA"
                                strSit = "SIMULACION"
                            Case "PON_FINCA"
                                strSit = "PONENCIAS"
                            Case "AUXCAT_FINCA"
                                strSit = "TABLASFIN"
                            Case "CERTIF_FINCA"
                                strSit = "ESTABLE"
                        End Select

                        ' Situacion is assigned before the form is shown and loaded, so
                        ' LeeDeDataRow already sees it.
                        frmFinca.Situacion = strSit
                        frmPrincipal.MostrarFormulario(frmFinca)
                        frmFinca.LeeDeDataRow(dtrDetalles)

                    Case "CARGO", "SIM_CARGO", "INMUEBLE", "SIM_INMUEBLE", "CERTIF_INMUEBLE"

                        Dim strSit As String = ""
                        ' CARGO and SIM_CARGO leave Situacion empty. SIM_INMUEBLE maps to
                        ' "PONENCIAS", whereas SIM_FINCA maps to "SIMULACION".
                        Select Case UCase(Trim(NombreTabla))
                            Case "INMUEBLE"
                                strSit = "ACTUAL"
                            Case "SIM_INMUEBLE"
                                strSit = "PONENCIAS"
                            Case "CERTIF_INMUEBLE"
                                strSit = "ESTABLE"
                        End Select

                        frmCargo.Situacion = strSit
                        frmPrincipal.MostrarFormulario(frmCargo)
                        frmCargo.LeeDeDataRow(dtrDetalles)

                    Case "COTITULAR", "PERSONA"
                        frmPrincipal.MostrarFormulario(frmPersona)
                        frmPersona.LeeDeDataRow(dtrDetalles)

                    Case "EXPEDIENTE"
                        frmPrincipal.MostrarFormulario(frmExpediente)
                        frmExpediente.LeeDeDataRow(dtrDetalles)

                    Case "RUSUBPARCELA", "AUXRUSUBPARCELA"
                        frmPrincipal.MostrarFormulario(frmRuSubparcela)
                        ' LeeDeDataTable receives a single DataRow here. The window title is the
                        ' table name as passed, not normalized.
                        frmRuSubparcela.LeeDeDataTable(dtrDetalles)
                        frmRuSubparcela.text = NombreTabla

                    Case "BICE"
                        frmPrincipal.MostrarFormulario(frmBICE)
                        frmBICE.LeeDeDataTable(dtrDetalles)
                        frmBICE.Text = NombreTabla

                    Case "NOTREGH"
                        frmPrincipal.MostrarFormulario(frmDetalleNotReg)
                        frmDetalleNotReg.LeeDeDataRow(dtrDetalles)
                        frmDetalleNotReg.Text = NombreTabla
                    Case Else
                        frmPrincipal.MostrarFormulario(frmMostrarRegistro)
                        frmMostrarRegistro.Tabla = UCase(Trim(NombreTabla))

                        ' Every recordset-like type is handed over as a recordset; a DataTable
                        ' contributes only its first row.
                        If TypeOf RecSet Is RecordSet Or TypeOf RecSet Is RecSetDirect _
                Or TypeOf RecSet Is RecSetSDEAPI Or TypeOf RecSet Is RecSetShapefile Then
                            frmMostrarRegistro.setRecordset = RecSet
                        ElseIf TypeOf RecSet Is DataTable Then
                            frmMostrarRegistro.setDataRow = RecSet.rows(0)
                        Else
                            ' Any other input, such as a DataRow, is assigned to setDataRow as it
                            ' is.
                            frmMostrarRegistro.setDataRow = RecSet
                        End If

                        ' Both branches build the same row. They differ only in whether dtOriginal
                        ' is passed on to LeeDeDataTable.
                        If dtOriginal Is Nothing Then
                            If TypeOf RecSet Is RecordSet Or TypeOf RecSet Is RecSetDirect _
                    Or TypeOf RecSet Is RecSetSDEAPI Or TypeOf RecSet Is RecSetShapefile Then
                                ' Recordset inputs are converted through GetDataTable, and the
                                ' first row of the result is shown. A DataTable, DataRow or grid
                                ' keeps the row chosen earlier.
                                dtrDetalles = GetDataTable(RecSet, Nothing, 0).Rows(0)
                            End If
                            frmMostrarRegistro.LeeDeDataTable(dtrDetalles)
                        Else
                            If TypeOf RecSet Is RecordSet Or TypeOf RecSet Is RecSetDirect _
                    Or TypeOf RecSet Is RecSetSDEAPI Or TypeOf RecSet Is RecSetShapefile Then
                                dtrDetalles = GetDataTable(RecSet, Nothing, 0).Rows(0)
                            End If
                            frmMostrarRegistro.LeeDeDataTable(dtrDetalles, dtOriginal)
                        End If
                End Select
            End If

        Catch ex As Exception
            ' Any exception in the routine ends here. Only the method name is passed to ShowError,
            ' not the exception itself.
            ShowError("MostrarDetalles")
        End Try

    End Sub

End Module
