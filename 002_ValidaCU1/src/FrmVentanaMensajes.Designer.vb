<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmVentanaMensajes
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmVentanaMensajes))
        Me.cmdAceptar = New System.Windows.Forms.Button()
        Me.cmdVerInforme = New System.Windows.Forms.Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.LblMensajes = New System.Windows.Forms.Label()
        Me.ImgCarga = New System.Windows.Forms.PictureBox()
        Me.cmdInformesHTML = New System.Windows.Forms.Button()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.txtProgreso = New System.Windows.Forms.TextBox()
        CType(Me.ImgCarga, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdAceptar
        '
        Me.cmdAceptar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAceptar.Location = New System.Drawing.Point(12, 162)
        Me.cmdAceptar.Name = "cmdAceptar"
        Me.cmdAceptar.Size = New System.Drawing.Size(116, 26)
        Me.cmdAceptar.TabIndex = 0
        Me.cmdAceptar.Text = "Salir"
        Me.cmdAceptar.UseVisualStyleBackColor = True
        '
        'cmdVerInforme
        '
        Me.cmdVerInforme.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdVerInforme.Location = New System.Drawing.Point(590, 162)
        Me.cmdVerInforme.Name = "cmdVerInforme"
        Me.cmdVerInforme.Size = New System.Drawing.Size(116, 26)
        Me.cmdVerInforme.TabIndex = 1
        Me.cmdVerInforme.Text = "Ver Informe"
        Me.cmdVerInforme.UseVisualStyleBackColor = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "Happy")
        Me.ImageList1.Images.SetKeyName(1, "Admiracion")
        Me.ImageList1.Images.SetKeyName(2, "Sad")
        Me.ImageList1.Images.SetKeyName(3, "Stop")
        Me.ImageList1.Images.SetKeyName(4, "Trabajando")
        '
        'LblMensajes
        '
        Me.LblMensajes.AutoSize = True
        Me.LblMensajes.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblMensajes.Location = New System.Drawing.Point(144, 9)
        Me.LblMensajes.MaximumSize = New System.Drawing.Size(600, 0)
        Me.LblMensajes.Name = "LblMensajes"
        Me.LblMensajes.Size = New System.Drawing.Size(96, 16)
        Me.LblMensajes.TabIndex = 2
        Me.LblMensajes.Text = "lblMensajes"
        '
        'ImgCarga
        '
        Me.ImgCarga.Location = New System.Drawing.Point(13, 7)
        Me.ImgCarga.Name = "ImgCarga"
        Me.ImgCarga.Size = New System.Drawing.Size(116, 103)
        Me.ImgCarga.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.ImgCarga.TabIndex = 3
        Me.ImgCarga.TabStop = False
        '
        'cmdInformesHTML
        '
        Me.cmdInformesHTML.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdInformesHTML.Location = New System.Drawing.Point(590, 130)
        Me.cmdInformesHTML.Name = "cmdInformesHTML"
        Me.cmdInformesHTML.Size = New System.Drawing.Size(116, 26)
        Me.cmdInformesHTML.TabIndex = 4
        Me.cmdInformesHTML.Text = "Informe HTML"
        Me.cmdInformesHTML.UseVisualStyleBackColor = True
        Me.cmdInformesHTML.Visible = False
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        '
        'txtProgreso
        '
        Me.txtProgreso.Location = New System.Drawing.Point(147, 54)
        Me.txtProgreso.Multiline = True
        Me.txtProgreso.Name = "txtProgreso"
        Me.txtProgreso.Size = New System.Drawing.Size(392, 134)
        Me.txtProgreso.TabIndex = 5
        Me.txtProgreso.Text = "txtProgreso (no visible al arrancar)"
        Me.txtProgreso.Visible = False
        '
        'FrmVentanaMensajes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(715, 193)
        Me.Controls.Add(Me.txtProgreso)
        Me.Controls.Add(Me.cmdVerInforme)
        Me.Controls.Add(Me.cmdInformesHTML)
        Me.Controls.Add(Me.ImgCarga)
        Me.Controls.Add(Me.LblMensajes)
        Me.Controls.Add(Me.cmdAceptar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmVentanaMensajes"
        CType(Me.ImgCarga, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdAceptar As System.Windows.Forms.Button
    Friend WithEvents cmdVerInforme As System.Windows.Forms.Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents LblMensajes As System.Windows.Forms.Label
    Friend WithEvents ImgCarga As System.Windows.Forms.PictureBox
    Friend WithEvents cmdInformesHTML As System.Windows.Forms.Button
    Friend WithEvents BackgroundWorker1 As ComponentModel.BackgroundWorker
    Friend WithEvents txtProgreso As TextBox
End Class
