' Collects helper routines for the validation tool's forms: launching an external viewer for a
' parcel, building and showing a shared context menu and returning the user's choice, checking a
' text for characters that are neither digits nor letters, and tinting grid rows by a change-state
' column. The routines share no state with each other. selPopup relies on frmPopup's
' ContextMenuMultiusos and on its mnuMultiusosOpcIndex and mnuMultiusosOpcTexto fields, which the
' menu's own handlers must set while the menu is open.
Imports ValidaCU1.modGlobales
Imports ValidaCU1.modCadenas
Imports ValidaCU1.modLocal
Imports CatObjects
Imports System.Data.OleDb
Imports CatObjects.modDBF
Imports CatObjects.modConexion
Imports CatObjects.modGML
Imports System.Xml.Serialization
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Drawing.Printing
Imports System.Drawing

Partial Public Module Accesorios

    ''' <summary>
    ''' Ignores all four parameters and only shows a fixed message box.
    ''' </summary>
    Public Sub MostrarParcelaEnSigca2(ByVal Del As Integer, ByVal Mun As Integer, ByVal Pcat1 As String, ByVal Pcat2 As String)
        MessageBox.Show("Eliminado")
    End Sub

    Public Sub MostrarParcelaEnSigca3(ByVal Del As Integer, ByVal Mun As Integer, ByVal Pcat1 As String, ByVal Pcat2 As String)

        Try
            ' Runs the executable in the application's own folder, passing the -PARURB switch
            ' followed by delegation, municipality, both parcel codes and the connector's profile,
            ' all separated by spaces, e.g. " -PARURB  41 91 A B p".
            System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\Sigca 3.exe", " -PARURB  " & Del & " " & Mun & " " & Pcat1 & " " & Pcat2 & " " & G_Paquete.DataConnector.autperfil)
        Catch ex As Exception
            ' A launch failure is only logged, so callers never see an exception.
            ShowDebug("MostrarParcelaEnSigca3. Error: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Returns the text of the chosen option, or "" when the menu closes with no choice, when the
    ''' chosen entry has a submenu, or on any error.
    ''' </summary>
    Public Function selPopup(ByVal Formulario As Control, ByVal ParamArray itemsLista() As Object) As Object

        'Añade ammenity al frmPopup y lanza el evento Opening.
        'itemsLista es un array de objetos de dos tipos posibles strings y contexMenuStrip
        Try
            Dim item As Object
            Dim itemCtx As System.Windows.Forms.ContextMenuStrip  'objeto context menu
            Dim index As Integer
            Dim indexM As Integer
            Dim itemsN As Integer  'items del componente ammenity

            selPopup = ""
            itemsN = 0

            ' First pass counts the slots the menu needs: one per element of a collection, one per
            ' item of a ContextMenuStrip, and one for anything else, including "-".
            For Each item In itemsLista
                If TypeOf item Is Strings Then
                    For index = 1 To item.count
                        itemsN = itemsN + 1
                    Next
                ElseIf TypeOf item Is ContextMenuStrip Then
                    itemsN = itemsN + item.items.count
                Else
                    itemsN = itemsN + 1
                End If

            Next

            frmPopup.ContextMenuMultiusos.Items.Clear()

            ' Right after Clear the count is zero, so this always pads the menu with itemsN blank
            ' entries; e.g. ("Abrir", "-", "Cerrar") gives three.
            If frmPopup.ContextMenuMultiusos.Items.Count - 1 < itemsN Then
                For indexM = frmPopup.ContextMenuMultiusos.Items.Count + 1 To itemsN
                    frmPopup.ContextMenuMultiusos.Items.Add("")
                Next
            End If

            index = 0
            For Each item In itemsLista
                If TypeOf item Is Strings Then
                    For indexM = 0 To item.Count - 1
                        frmPopup.ContextMenuMultiusos.Items(index).Visible = True 'Para que salga la opcion marcada
                        frmPopup.ContextMenuMultiusos.Items(index).Text = item.item(indexM)
                        index = index + 1
                    Next
                ElseIf TypeOf item Is ContextMenuStrip Then
                    ' Inserting a ToolStripItem into another strip takes it out of its original
                    ' owner, so Items(0) yields the next source item on each pass.
                    For indexM = 0 To item.items.Count - 1
                        frmPopup.ContextMenuMultiusos.Items.RemoveAt(index)
                        frmPopup.ContextMenuMultiusos.Items.Insert(index, item.ITEMS(0))
                        index = index + 1
                    Next
                ElseIf item = "-" Then
                    frmPopup.ContextMenuMultiusos.Items.RemoveAt(index)
                    ' Add appends the separator and Insert then moves that same item to position
                    ' index, so the menu keeps exactly itemsN entries.
                    Dim separador As System.Windows.Forms.ToolStripItem = frmPopup.ContextMenuMultiusos.Items.Add("-")
                    frmPopup.ContextMenuMultiusos.Items.Insert(index, separador)
                    index = index + 1
                Else

                    frmPopup.ContextMenuMultiusos.Items(index).Visible = True 'Para que salga la opcion marcada
                    frmPopup.ContextMenuMultiusos.Items(index).Text = item
                    index = index + 1
                End If
            Next

            ' Clears the last selection so the checks below can tell whether the handlers recorded
            ' anything this time.
            frmPopup.mnuMultiusosOpcIndex = -1
            frmPopup.mnuMultiusosOpcTexto = ""

            frmPopup.ContextMenuMultiusos.Show(Control.MousePosition)
            ' Keeps processing messages while the menu holds focus, which makes the call wait for
            ' the user as a modal dialog would.
            Do While frmPopup.ContextMenuMultiusos.Focus()
                Application.DoEvents()
            Loop

            If frmPopup.mnuMultiusosOpcTexto = "" Then
                If frmPopup.mnuMultiusosOpcIndex = -1 Then
                    selPopup = ""
                    Exit Function
                Else
                    ' An entry that opens a submenu gives no result here; only a leaf entry's text
                    ' is returned.
                    If CType(frmPopup.ContextMenuMultiusos.Items(frmPopup.mnuMultiusosOpcIndex), System.Windows.Forms.ToolStripMenuItem).DropDown.Items.Count <= 0 Then
                        selPopup = frmPopup.ContextMenuMultiusos.Items(frmPopup.mnuMultiusosOpcIndex).Text
                    End If
                End If
            Else
                selPopup = frmPopup.mnuMultiusosOpcTexto
            End If

        Catch ex As Exception
            selPopup = ""
            Exit Function
        End Try

    End Function


    ''' <summary>
    ''' Scans one character at a time and returns True at the first one that neither IsNumeric nor
    ''' isAlfa accepts; e.g. "AB-1" stops at "-". An empty text returns False.
    ''' </summary>
    Public Function tieneCaracteresRaros(ByVal texto As String) As Boolean

        Dim a As Integer
        Dim carac As String

        tieneCaracteresRaros = False

        For a = 1 To Len(texto)
            carac = Mid(texto, a, 1)
            If Not IsNumeric(carac) And Not isAlfa(carac) Then
                tieneCaracteresRaros = True
                Exit Function
            End If
        Next

    End Function


    ''' <summary>
    ''' Row r of the table styles row r of the grid, so both must hold the same rows in the same
    ''' order. Any runtime error jumps to Err_ and the function returns False.
    ''' </summary>
    Public Function coloreaGrid(ByVal dg As DataGridView, ByVal dtFinal As DataTable) As Boolean


        coloreaGrid = False

        On Error GoTo Err_

        Dim r As Integer
        Dim c As Integer
        Dim dc As DataColumn
        Dim hayEstado As Boolean
        Dim estado As Object

        If dtFinal.Rows.Count > 0 Then

            hayEstado = False
            For Each dc In dtFinal.Columns
                If dc.Caption = "_ESTADO" Then hayEstado = True
            Next

            If hayEstado = True Then
                For r = 0 To dtFinal.Rows.Count - 1
                    estado = dtFinal.Rows(r).Item("_ESTADO")
                    ' A null state becomes "", which matches no branch and leaves the row
                    ' unstyled.
                    If IsDBNull(estado) Then estado = ""

                    ' States map to backgrounds: A light blue, M light salmon, X light green, V
                    ' medium purple; B stays white with a struck-through font.
                    If estado = "A" Then
                        For c = 0 To dg.ColumnCount - 1
                            dg.Rows(r).DefaultCellStyle.BackColor = Color.LightBlue
                        Next
                    ElseIf estado = "B" Then
                        For c = 0 To dg.ColumnCount - 1
                            dg.Rows(r).DefaultCellStyle.BackColor = Color.White

                            ' The strikeout font is set cell by cell, 10 pixels in Arial.
                            Dim fuente As New Font("Arial", 10, FontStyle.Strikeout, GraphicsUnit.Pixel)
                            dg.Rows(r).Cells(c).Style.Font = fuente

                        Next
                    ElseIf estado = "M" Then
                        For c = 0 To dg.ColumnCount - 1
                            dg.Rows(r).DefaultCellStyle.BackColor = Color.LightSalmon
                        Next
                    ElseIf estado = "X" Then
                        For c = 0 To dg.ColumnCount - 1
                            dg.Rows(r).DefaultCellStyle.BackColor = Color.LightGreen
                        Next
                    ElseIf estado = "V" Then
                        For c = 0 To dg.ColumnCount - 1
                            dg.Rows(r).DefaultCellStyle.BackColor = Color.MediumPurple
                        Next
                    End If
                Next
            End If
        End If

        ' Clears the grid's selection so it does not hide the new background colours.
        dg.ClearSelection()

        Exit Function

Err_:

    End Function


End Module
