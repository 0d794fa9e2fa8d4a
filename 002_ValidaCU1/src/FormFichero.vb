' Shows a chosen file in one of two views: a RichTextBox for plain text and .log files, or a
' DataGridView for xls, xlsx, xml and csv files, which Accesorios.GetExcelAsDatatable loads into a
' DataTable. For .log files, the five level checkboxes set which lines are shown, using each
' line's leading digit. MuestraFicheroLog stores the path in the pathfichero field, and every
' checkbox handler reloads that path, so the filter is applied again on each change. The print and
' copy handlers use whichever view is visible at the time.
Imports System.IO

Partial Public Class FormFichero
    ''' <summary>
    ''' Holds the path last loaded by MuestraFicheroLog. It stays empty until that method has run,
    ''' and the checkbox handlers do nothing while it is empty.
    ''' </summary>
    Dim pathfichero As String

    ''' <summary>
    ''' The parameter hides the field of the same name, so this method never sets pathfichero, and
    ''' later checkbox changes will not reload this file.
    ''' </summary>
    Friend Sub MuestraFicheroResumen(pathfichero As String)

        Try
            Frame2.Visible = False
            ' Loads the file only when the path is non-empty and does not end in a backslash, so a
            ' bare folder path is ignored.
            If pathfichero <> "" And modCadenas.Right(pathfichero, 1) <> "\" Then RichTextBox1.LoadFile(pathfichero, RichTextBoxStreamType.PlainText)
        Catch ex As System.Exception
            ShowError("MuestraFicheroResumen", ex, False)
        End Try
    End Sub
    Friend Sub MuestraFicheroLog(PathFicheroLog As String)
        Dim sr As IO.StreamReader = Nothing
        Dim enc As System.Text.Encoding
        Dim nivelesVisibles As String
        Dim nivelVisible As String
        Dim Nivel As Integer
        Dim NivelLinea As Integer

        Try
            nivelesVisibles = ""
            ' The leading 1 keeps the five flag digits at a fixed width even when the first flags
            ' are off. With the three error boxes checked, this gives 100000+100+10+1 = 100111,
            ' and nivelesVisibles becomes "00111".
            Nivel = 100000
            ' Saving the path here lets the checkbox handlers call this method again with the same
            ' file.
            pathfichero = PathFicheroLog
            ' mostrar frame con los chks
            Frame2.Visible = True    ' mostrar chkNivel
            cmdImprimir.Visible = True  ' no imprimir si es excel
            BotonCopiar.Visible = True ' no copiar si es excel
            DataGridView1.Visible = False
            RichTextBox1.Visible = False
            ' ver opciones. para cada una se suma....
            If LCase(GetExtension(PathFicheroLog)) = "log" Then
                ' Each checkbox sets one decimal digit, and that digit's position in
                ' nivelesVisibles stands for a line level from 0 to 4: informative 0, warning 1,
                ' minor 2, serious 3, fatal 4.
                If chkNivelInform.Checked = True Then Nivel = Nivel + 10000
                If chkNivelAviso.Checked = True Then Nivel = Nivel + 1000
                If chkNivelErrorLeve.Checked = True Then Nivel = Nivel + 100
                If chkNivelErrorGrave.Checked = True Then Nivel = Nivel + 10
                If chkNivelErrorFatal.Checked = True Then Nivel = Nivel + 1
                ' nivelesVisibles is only filled for .log files. Every other text file keeps nivelesVisibles empty and
                ' shows all its lines.
                nivelesVisibles = Mid(CStr(Nivel), 2, Len(CStr(Nivel)) - 1)
            Else
                Frame2.Visible = False
            End If
            If LCase(GetExtension(PathFicheroLog)) = "xls" Or LCase(GetExtension(PathFicheroLog)) = "xlsx" _
                Or LCase(GetExtension(PathFicheroLog)) = "xml" Or LCase(GetExtension(PathFicheroLog)) = "csv" Then
                cmdImprimir.Visible = False
                BotonCopiar.Visible = False
                DataGridView1.Visible = True
                DataGridView1.DataSource = Accesorios.GetExcelAsDatatable(PathFicheroLog)
            Else
                ' otros ficheros. Ficheros log y resto
                'leer fichero y grabar en RichTextBox
                RichTextBox1.Visible = True
                ' Reads the file with Windows code page 1252.
                enc = System.Text.Encoding.GetEncoding(1252)
                sr = New System.IO.StreamReader(PathFicheroLog, enc)
                Dim sb As New System.Text.StringBuilder
                Dim cadena As String
                cadena = ""
                While sr.EndOfStream <> True
                    cadena = sr.ReadLine
                    ' mirar nivel
                    If nivelesVisibles <> "" Then
                        ' Val reads only the first character. A line that starts with a letter, or
                        ' an empty line, gives 0, so it counts as level 0 and is shown only when
                        ' the informative box is checked. For example, "3Disk full" with "00111"
                        ' gives Mid("00111", 4, 1) = "1", so the line is shown as "Disk full".
                        NivelLinea = Val(modCadenas.Left(cadena, 1))
                        ' A level above 4 falls past the end of nivelesVisibles, Mid returns "", and the
                        ' line is dropped.
                        nivelVisible = Mid(nivelesVisibles, NivelLinea + 1, 1)
                        If nivelVisible = "1" Then ' escribe linea
                            ' Drops the level digit, when the line has one, before showing the line.
                            If cadena <> "" AndAlso Char.IsDigit(cadena(0)) Then cadena = Mid(cadena, 2)
                            sb.Append(cadena + System.Environment.NewLine)
                        End If
                    Else
                        sb.Append(cadena + System.Environment.NewLine)
                    End If
                End While
                ' The reader is closed here on success; if an exception is thrown, the Catch block
                ' closes it instead.
                sr.Close()
                RichTextBox1.Text = sb.ToString
            End If
            ' Puts the file name in the form caption.
            Me.Text = FileName(PathFicheroLog)
            ' Lets the form repaint before control returns to the caller.
            System.Windows.Forms.Application.DoEvents()
        Catch ex As System.Exception
            ShowError("MuestraFicheroLog", ex, False)
            If sr IsNot Nothing Then sr.Close()
        End Try
    End Sub
    Private Sub BotonAyuda_Click()
        On Error GoTo ERROR1
        Exit Sub
ERROR1:
        ' This handler has no code before Exit Sub, so only its error label can run ShowError.
        ShowError("BotonAyuda_Click", Nothing, False)
    End Sub
    Private Sub BotonCopiar_Click()
        Dim cadena As String
        On Error GoTo ERROR1
        ' If text is selected, only the selection is copied, and the caret then moves to the
        ' start. With nothing selected, all of the text is copied.
        cadena = RichTextBox1.SelectedText
        If cadena <> "" Then
            Clipboard.Clear()
            Clipboard.SetText(RichTextBox1.SelectedText)
            RichTextBox1.SelectionStart = 0
        Else
            Clipboard.Clear()
            Clipboard.SetText(RichTextBox1.Text)
        End If
        Exit Sub
ERROR1:
        ShowError("BotonCopiar_Click", Nothing, False)
    End Sub
    Private Sub CheckNivel_Click(Index As Integer)
        On Error GoTo ERROR1
        ' Skips the reload while the form is hidden, so checkbox changes made before it is shown
        ' do not load anything.
        If Me.Visible = False Then Exit Sub
        If pathfichero <> "" Then MuestraFicheroLog(pathfichero)
        Exit Sub
ERROR1:
        ShowError("CheckNivel_Click", Nothing, False)
    End Sub
    Private Sub BotonSalir_Click()
        On Error GoTo ERROR1
        MyBase.Dispose()
        Exit Sub
ERROR1:
        ShowError("BotonSalir_Click", Nothing, False)
    End Sub
    Private Sub cmdImprimir_Click()
    End Sub
    Private Sub Form_Resize()
        On Error GoTo ERROR1
        ' Layout is skipped while the form is minimized.
        If Me.WindowState = System.Windows.Forms.FormWindowState.Minimized Then
            Exit Sub
        End If
        ' Keeps the form at least 6000 high and 6000 wide. The other controls are placed from the
        ' form size: for Width 8000, Frame1 becomes 6200 wide, the RichTextBox becomes 5900 wide,
        ' the buttons sit at Left 6350, and Frame2 sits at Left 6000.
        If Me.Height < 6000 Then Me.Height = 6000
        If Me.Width <= 6000 Then Me.Width = 6000
        Frame1.Height = Me.Height - 500
        RichTextBox1.Height = Me.Height - 850
        Frame2.Left = Me.Width - 2000
        BotonSalir.Left = Me.Width - 1650
        BotonAyuda.Left = Me.Width - 1650
        BotonCopiar.Left = Me.Width - 1650
        cmdImprimir.Left = Me.Width - 1650
        Frame1.Width = Me.Width - 1800
        RichTextBox1.Width = Frame1.Width - 300
        Exit Sub
ERROR1:
        ' Any layout error is dropped without a message.
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Builds one block of text from the visible view, writes it into a PDF in the temp folder
    ''' through the printer object, then offers to open that PDF with its associated program.
    ''' </summary>
    Private Sub cmdImprimir_Click(sender As Object, e As EventArgs) Handles cmdImprimir.Click
        Dim objListado As NOUSAR_PDFLibPrinter
        Dim ancho As Double, altura As Double
        Dim FileTexto1 As String = Nothing
        Dim objStreamReader As StreamReader
        Try
            objListado = New NOUSAR_PDFLibPrinter()
            objListado.Previsualizar = True
            objListado.BaseName = GetDirTemp() & "listado.pdf"
            ' A return of 0 from StartDoc means the document could not be started, so the method
            ' shows a message and stops before any printing.
            If objListado.StartDoc("listado", 1960, 2700, , True) = 0 Then
                MessageBox.Show("Error imprimiendo página", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Exit Sub
            End If
            ancho = 100
            altura = 100
            If RichTextBox1.Visible = True Then
                ' Writes the box text to a temp file and reads it back line by line, so every line
                ' ends in vbCrLf whatever line breaks the box held.
                File.WriteAllText(GetDirTemp() & "richtext.txt", RichTextBox1.Text, System.Text.Encoding.GetEncoding(1252))
                objStreamReader = New StreamReader(GetDirTemp() & "richtext.txt", System.Text.Encoding.GetEncoding(1252))
                While objStreamReader.EndOfStream <> True
                    FileTexto1 = FileTexto1 & objStreamReader.ReadLine & vbCrLf
                End While
                objStreamReader.Close()
                objStreamReader.Dispose()
                Accesorios.ImprimeListado(ancho, altura, objListado, FileTexto1, 1960, 2700)
            ElseIf DataGridView1.Visible = True Then
                Dim dt As DataTable
                Dim i As Integer
                ' DataSource is read back as the DataTable that MuestraFicheroLog assigned.
                dt = DataGridView1.DataSource
                If Not dt Is Nothing Then
                    FileTexto1 = CamposDataTableAsText(dt)
                    For i = 0 To dt.Rows.Count - 1
                        ' Each row is written after a NewLine and also ends with vbCrLf, so
                        ' printed rows are separated by a blank line.
                        FileTexto1 = FileTexto1 & System.Environment.NewLine & DatosDataTableAsText(dt.Rows(i)) & vbCrLf
                    Next
                End If
                Accesorios.ImprimeListado(ancho, altura, objListado, FileTexto1, 1960, 2700)
            End If
            ' EndDoc runs even when neither view is visible and nothing was sent to
            ' ImprimeListado.
            objListado.EndDoc()
            If MessageBox.Show("Generación del listado completa. ¿Desea ver el fichero PDF resultante?",
             "SIGCA3", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                AbrirConProgramaAsociado(GetDirTemp() & "listado.pdf")
            End If
            Exit Sub
        Catch ex As System.Exception
            ShowError("cmdImprimir.Click", ex, False)
        End Try
    End Sub

    Private Sub BotonSalir_Click(sender As Object, e As EventArgs) Handles BotonSalir.Click
        Try
            MyBase.Dispose()
        Catch ex As System.Exception
            ShowError("BotonSalir_Click", Nothing, False)
        End Try
    End Sub

    Private Sub BotonCopiar_Click(sender As Object, e As EventArgs) Handles BotonCopiar.Click
        Dim cadena As String = Nothing
        Try
            If RichTextBox1.Visible = True Then
                If RichTextBox1.SelectedText <> "" Then
                    Clipboard.Clear()
                    Clipboard.SetText(RichTextBox1.SelectedText)
                    RichTextBox1.SelectionStart = 0
                Else
                    Clipboard.Clear()
                    Clipboard.SetText(RichTextBox1.Text)
                End If
            ElseIf DataGridView1.Visible = True Then
                ' SelectAll only highlights the grid. What gets copied is always the header line
                ' from CamposDataTableAsText plus every row, whatever cells are selected.
                DataGridView1.SelectAll()
                Clipboard.Clear()

                Dim dt As DataTable
                Dim i As Integer
                dt = DataGridView1.DataSource
                If Not dt Is Nothing Then
                    cadena = CamposDataTableAsText(dt)
                    For i = 0 To dt.Rows.Count - 1
                        ' Rows are joined with NewLine only, so, unlike printing, the copied text
                        ' has no blank lines and no trailing line break.
                        cadena = cadena & System.Environment.NewLine & DatosDataTableAsText(dt.Rows(i))
                    Next
                End If
                Clipboard.SetText(cadena)
            Else
                MessageBox.Show("No programado")
            End If

        Catch ex As System.Exception
            ShowError("BotonCopiar_Click", Nothing, False)
        End Try

    End Sub

    ''' <summary>
    ''' All five level checkboxes share this pattern: while the form is visible and a file has been
    ''' loaded, they reload it with MuestraFicheroLog, which reads the new checkbox states. Each one
    ''' reports errors under the name "CheckNivel_Click".
    ''' </summary>
    Private Sub chkNivelErrorLeve_CheckedChanged(sender As Object, e As EventArgs) Handles chkNivelErrorLeve.CheckedChanged
        On Error GoTo ERROR1
        If Me.Visible = False Then Exit Sub
        If pathfichero <> "" Then MuestraFicheroLog(pathfichero)
        Exit Sub
ERROR1:
        ShowError("CheckNivel_Click", Nothing, False)
    End Sub

    Private Sub chkNivelErrorFatal_CheckedChanged(sender As Object, e As EventArgs) Handles chkNivelErrorFatal.CheckedChanged
        On Error GoTo ERROR1
        If Me.Visible = False Then Exit Sub
        If pathfichero <> "" Then MuestraFicheroLog(pathfichero)
        Exit Sub
ERROR1:
        ShowError("CheckNivel_Click", Nothing, False)
    End Sub

    Private Sub chkNivelErrorGrave_CheckedChanged(sender As Object, e As EventArgs) Handles chkNivelErrorGrave.CheckedChanged
        On Error GoTo ERROR1
        If Me.Visible = False Then Exit Sub
        If pathfichero <> "" Then MuestraFicheroLog(pathfichero)
        Exit Sub
ERROR1:
        ShowError("CheckNivel_Click", Nothing, False)
    End Sub

    Private Sub chkNivelAviso_CheckedChanged(sender As Object, e As EventArgs) Handles chkNivelAviso.CheckedChanged
        On Error GoTo ERROR1
        If Me.Visible = False Then Exit Sub
        If pathfichero <> "" Then MuestraFicheroLog(pathfichero)
        Exit Sub
ERROR1:
        ShowError("CheckNivel_Click", Nothing, False)
    End Sub

    Private Sub chkNivelInform_CheckedChanged(sender As Object, e As EventArgs) Handles chkNivelInform.CheckedChanged
        On Error GoTo ERROR1
        If Me.Visible = False Then Exit Sub
        If pathfichero <> "" Then MuestraFicheroLog(pathfichero)
        Exit Sub
ERROR1:
        ShowError("CheckNivel_Click", Nothing, False)
    End Sub
End Class
