<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIncluirFXCC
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.CmdExaminarFXCC = New System.Windows.Forms.Button()
        Me.cmdExaminarFINN = New System.Windows.Forms.Button()
        Me.txtDirFXCC = New System.Windows.Forms.TextBox()
        Me.txtFicheroFINN = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdCancelar = New System.Windows.Forms.Button()
        Me.cmdValidar = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CmdExaminarFXCC)
        Me.GroupBox1.Controls.Add(Me.cmdExaminarFINN)
        Me.GroupBox1.Controls.Add(Me.txtDirFXCC)
        Me.GroupBox1.Controls.Add(Me.txtFicheroFINN)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(7, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(403, 132)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'CmdExaminarFXCC
        '
        Me.CmdExaminarFXCC.Image = My.Resources.Resources.FindHS
        Me.CmdExaminarFXCC.Location = New System.Drawing.Point(319, 86)
        Me.CmdExaminarFXCC.Name = "CmdExaminarFXCC"
        Me.CmdExaminarFXCC.Size = New System.Drawing.Size(75, 23)
        Me.CmdExaminarFXCC.TabIndex = 5
        Me.CmdExaminarFXCC.Text = "Examinar"
        Me.CmdExaminarFXCC.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CmdExaminarFXCC.UseVisualStyleBackColor = True
        '
        'cmdExaminarFINN
        '
        Me.cmdExaminarFINN.Image = My.Resources.Resources.FindHS
        Me.cmdExaminarFINN.Location = New System.Drawing.Point(319, 40)
        Me.cmdExaminarFINN.Name = "cmdExaminarFINN"
        Me.cmdExaminarFINN.Size = New System.Drawing.Size(75, 23)
        Me.cmdExaminarFINN.TabIndex = 4
        Me.cmdExaminarFINN.Text = "Examinar"
        Me.cmdExaminarFINN.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdExaminarFINN.UseVisualStyleBackColor = True
        '
        'txtDirFXCC
        '
        Me.txtDirFXCC.Location = New System.Drawing.Point(15, 88)
        Me.txtDirFXCC.Name = "txtDirFXCC"
        Me.txtDirFXCC.Size = New System.Drawing.Size(298, 20)
        Me.txtDirFXCC.TabIndex = 3
        '
        'txtFicheroFINN
        '
        Me.txtFicheroFINN.Location = New System.Drawing.Point(15, 42)
        Me.txtFicheroFINN.Name = "txtFicheroFINN"
        Me.txtFicheroFINN.Size = New System.Drawing.Size(298, 20)
        Me.txtFicheroFINN.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(193, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Ruta del directorio de los FXCC a incluir"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(265, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Ruta del fichero FIN al que se le van a incluir los FXCC"
        '
        'cmdCancelar
        '
        Me.cmdCancelar.Image = My.Resources.Resources.Critical
        Me.cmdCancelar.Location = New System.Drawing.Point(98, 146)
        Me.cmdCancelar.Name = "cmdCancelar"
        Me.cmdCancelar.Size = New System.Drawing.Size(75, 26)
        Me.cmdCancelar.TabIndex = 5
        Me.cmdCancelar.Text = "Cancelar"
        Me.cmdCancelar.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdCancelar.UseVisualStyleBackColor = True
        '
        'cmdValidar
        '
        Me.cmdValidar.Image = My.Resources.Resources.OK
        Me.cmdValidar.Location = New System.Drawing.Point(7, 146)
        Me.cmdValidar.Name = "cmdValidar"
        Me.cmdValidar.Size = New System.Drawing.Size(75, 26)
        Me.cmdValidar.TabIndex = 6
        Me.cmdValidar.Text = "Aceptar"
        Me.cmdValidar.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdValidar.UseVisualStyleBackColor = True
        '
        'frmIncluirFXCC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(420, 185)
        Me.Controls.Add(Me.cmdValidar)
        Me.Controls.Add(Me.cmdCancelar)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "frmIncluirFXCC"
        Me.Text = "Generar FIN con los FXCC del directorio seleccionado"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtDirFXCC As System.Windows.Forms.TextBox
    Friend WithEvents txtFicheroFINN As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CmdExaminarFXCC As System.Windows.Forms.Button
    Friend WithEvents cmdExaminarFINN As System.Windows.Forms.Button
    Friend WithEvents cmdCancelar As System.Windows.Forms.Button
    Friend WithEvents cmdValidar As System.Windows.Forms.Button
End Class
