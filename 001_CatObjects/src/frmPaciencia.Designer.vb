<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPaciencia
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.btnCancelar = New System.Windows.Forms.Button
        Me.lblArriba = New System.Windows.Forms.Label
        Me.lblAbajo = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(4, 120)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(286, 10)
        Me.ProgressBar1.TabIndex = 0
        '
        'btnCancelar
        '
        Me.btnCancelar.Location = New System.Drawing.Point(296, 116)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(62, 21)
        Me.btnCancelar.TabIndex = 1
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.UseVisualStyleBackColor = True
        Me.btnCancelar.Visible = False
        '
        'lblArriba
        '
        Me.lblArriba.Location = New System.Drawing.Point(9, 57)
        Me.lblArriba.Name = "lblArriba"
        Me.lblArriba.Size = New System.Drawing.Size(349, 13)
        Me.lblArriba.TabIndex = 2
        '
        'lblAbajo
        '
        Me.lblAbajo.Location = New System.Drawing.Point(9, 70)
        Me.lblAbajo.Name = "lblAbajo"
        Me.lblAbajo.Size = New System.Drawing.Size(349, 43)
        Me.lblAbajo.TabIndex = 3
        '
        'frmPaciencia
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(364, 149)
        Me.Controls.Add(Me.lblAbajo)
        Me.Controls.Add(Me.lblArriba)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.ProgressBar1)
        Me.MaximizeBox = False
        Me.Name = "frmPaciencia"
        Me.Text = "frmPaciencia"
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Public WithEvents btnCancelar As System.Windows.Forms.Button
    Public WithEvents lblArriba As System.Windows.Forms.Label
    Public WithEvents lblAbajo As System.Windows.Forms.Label
End Class
