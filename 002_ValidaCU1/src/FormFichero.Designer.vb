<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormFichero
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Frame2 = New System.Windows.Forms.GroupBox()
        Me.chkNivelErrorFatal = New System.Windows.Forms.CheckBox()
        Me.chkNivelErrorGrave = New System.Windows.Forms.CheckBox()
        Me.chkNivelErrorLeve = New System.Windows.Forms.CheckBox()
        Me.chkNivelAviso = New System.Windows.Forms.CheckBox()
        Me.chkNivelInform = New System.Windows.Forms.CheckBox()
        Me.cmdImprimir = New System.Windows.Forms.Button()
        Me.BotonCopiar = New System.Windows.Forms.Button()
        Me.BotonAyuda = New System.Windows.Forms.Button()
        Me.BotonSalir = New System.Windows.Forms.Button()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.Frame2.SuspendLayout()
        Me.Frame1.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Frame2
        '
        Me.Frame2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame2.Controls.Add(Me.chkNivelErrorFatal)
        Me.Frame2.Controls.Add(Me.chkNivelErrorGrave)
        Me.Frame2.Controls.Add(Me.chkNivelErrorLeve)
        Me.Frame2.Controls.Add(Me.chkNivelAviso)
        Me.Frame2.Controls.Add(Me.chkNivelInform)
        Me.Frame2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame2.Location = New System.Drawing.Point(597, 17)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.Size = New System.Drawing.Size(139, 159)
        Me.Frame2.TabIndex = 1
        Me.Frame2.TabStop = False
        Me.Frame2.Text = "Nivel de Detalle"
        '
        'chkNivelErrorFatal
        '
        Me.chkNivelErrorFatal.AutoSize = True
        Me.chkNivelErrorFatal.Checked = True
        Me.chkNivelErrorFatal.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNivelErrorFatal.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNivelErrorFatal.Location = New System.Drawing.Point(21, 129)
        Me.chkNivelErrorFatal.Name = "chkNivelErrorFatal"
        Me.chkNivelErrorFatal.Size = New System.Drawing.Size(71, 17)
        Me.chkNivelErrorFatal.TabIndex = 4
        Me.chkNivelErrorFatal.Text = "Error fatal"
        Me.chkNivelErrorFatal.UseVisualStyleBackColor = True
        '
        'chkNivelErrorGrave
        '
        Me.chkNivelErrorGrave.AutoSize = True
        Me.chkNivelErrorGrave.Checked = True
        Me.chkNivelErrorGrave.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNivelErrorGrave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNivelErrorGrave.Location = New System.Drawing.Point(21, 103)
        Me.chkNivelErrorGrave.Name = "chkNivelErrorGrave"
        Me.chkNivelErrorGrave.Size = New System.Drawing.Size(78, 17)
        Me.chkNivelErrorGrave.TabIndex = 3
        Me.chkNivelErrorGrave.Text = "Error grave"
        Me.chkNivelErrorGrave.UseVisualStyleBackColor = True
        '
        'chkNivelErrorLeve
        '
        Me.chkNivelErrorLeve.AutoSize = True
        Me.chkNivelErrorLeve.Checked = True
        Me.chkNivelErrorLeve.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNivelErrorLeve.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNivelErrorLeve.Location = New System.Drawing.Point(21, 77)
        Me.chkNivelErrorLeve.Name = "chkNivelErrorLeve"
        Me.chkNivelErrorLeve.Size = New System.Drawing.Size(75, 17)
        Me.chkNivelErrorLeve.TabIndex = 2
        Me.chkNivelErrorLeve.Text = "Error Leve"
        Me.chkNivelErrorLeve.UseVisualStyleBackColor = True
        '
        'chkNivelAviso
        '
        Me.chkNivelAviso.AutoSize = True
        Me.chkNivelAviso.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNivelAviso.Location = New System.Drawing.Point(21, 51)
        Me.chkNivelAviso.Name = "chkNivelAviso"
        Me.chkNivelAviso.Size = New System.Drawing.Size(52, 17)
        Me.chkNivelAviso.TabIndex = 1
        Me.chkNivelAviso.Text = "Aviso"
        Me.chkNivelAviso.UseVisualStyleBackColor = True
        '
        'chkNivelInform
        '
        Me.chkNivelInform.AutoSize = True
        Me.chkNivelInform.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNivelInform.Location = New System.Drawing.Point(21, 25)
        Me.chkNivelInform.Name = "chkNivelInform"
        Me.chkNivelInform.Size = New System.Drawing.Size(81, 17)
        Me.chkNivelInform.TabIndex = 0
        Me.chkNivelInform.Text = "Información"
        Me.chkNivelInform.UseVisualStyleBackColor = True
        '
        'cmdImprimir
        '
        Me.cmdImprimir.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdImprimir.Location = New System.Drawing.Point(628, 182)
        Me.cmdImprimir.Name = "cmdImprimir"
        Me.cmdImprimir.Size = New System.Drawing.Size(72, 34)
        Me.cmdImprimir.TabIndex = 2
        Me.cmdImprimir.Text = "Imprimir"
        Me.cmdImprimir.UseVisualStyleBackColor = True
        '
        'BotonCopiar
        '
        Me.BotonCopiar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BotonCopiar.Location = New System.Drawing.Point(628, 222)
        Me.BotonCopiar.Name = "BotonCopiar"
        Me.BotonCopiar.Size = New System.Drawing.Size(72, 34)
        Me.BotonCopiar.TabIndex = 3
        Me.BotonCopiar.Text = "Copiar"
        Me.BotonCopiar.UseVisualStyleBackColor = True
        '
        'BotonAyuda
        '
        Me.BotonAyuda.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BotonAyuda.Location = New System.Drawing.Point(628, 262)
        Me.BotonAyuda.Name = "BotonAyuda"
        Me.BotonAyuda.Size = New System.Drawing.Size(72, 34)
        Me.BotonAyuda.TabIndex = 4
        Me.BotonAyuda.Text = "Ayuda"
        Me.BotonAyuda.UseVisualStyleBackColor = True
        '
        'BotonSalir
        '
        Me.BotonSalir.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BotonSalir.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BotonSalir.Location = New System.Drawing.Point(628, 302)
        Me.BotonSalir.Name = "BotonSalir"
        Me.BotonSalir.Size = New System.Drawing.Size(72, 34)
        Me.BotonSalir.TabIndex = 5
        Me.BotonSalir.Text = "Salir"
        Me.BotonSalir.UseVisualStyleBackColor = True
        '
        'Frame1
        '
        Me.Frame1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame1.Controls.Add(Me.DataGridView1)
        Me.Frame1.Controls.Add(Me.RichTextBox1)
        Me.Frame1.Location = New System.Drawing.Point(4, 4)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.Size = New System.Drawing.Size(550, 328)
        Me.Frame1.TabIndex = 6
        Me.Frame1.TabStop = False
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToOrderColumns = True
        Me.DataGridView1.AllowUserToResizeRows = False
        Me.DataGridView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(8, 13)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.Size = New System.Drawing.Size(536, 306)
        Me.DataGridView1.TabIndex = 1
        Me.DataGridView1.Visible = False
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RichTextBox1.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RichTextBox1.Location = New System.Drawing.Point(6, 13)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.Size = New System.Drawing.Size(538, 298)
        Me.RichTextBox1.TabIndex = 0
        Me.RichTextBox1.Text = ""
        '
        'FormFichero
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BotonSalir
        Me.ClientSize = New System.Drawing.Size(748, 343)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.BotonSalir)
        Me.Controls.Add(Me.BotonAyuda)
        Me.Controls.Add(Me.BotonCopiar)
        Me.Controls.Add(Me.cmdImprimir)
        Me.Controls.Add(Me.Frame2)
        Me.Name = "FormFichero"
        Me.Text = "Fichero log"
        Me.Frame2.ResumeLayout(False)
        Me.Frame2.PerformLayout()
        Me.Frame1.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Frame2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkNivelInform As System.Windows.Forms.CheckBox
    Friend WithEvents chkNivelErrorFatal As System.Windows.Forms.CheckBox
    Friend WithEvents chkNivelErrorGrave As System.Windows.Forms.CheckBox
    Friend WithEvents chkNivelErrorLeve As System.Windows.Forms.CheckBox
    Friend WithEvents chkNivelAviso As System.Windows.Forms.CheckBox
    Friend WithEvents cmdImprimir As System.Windows.Forms.Button
    Friend WithEvents BotonCopiar As System.Windows.Forms.Button
    Friend WithEvents BotonAyuda As System.Windows.Forms.Button
    Friend WithEvents BotonSalir As System.Windows.Forms.Button
    Friend WithEvents Frame1 As System.Windows.Forms.GroupBox
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
End Class
