Partial Class frmVALCU1
    Inherits System.Windows.Forms.Form

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmVALCU1))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkValidarFXCU1 = New System.Windows.Forms.CheckBox()
        Me.TabControl3 = New System.Windows.Forms.TabControl()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.txtMunicipioOra = New System.Windows.Forms.TextBox()
        Me.lblMunOra = New System.Windows.Forms.Label()
        Me.cmdExaminar = New System.Windows.Forms.Button()
        Me.txtDirectorio = New System.Windows.Forms.TextBox()
        Me.optFXCCOracle = New System.Windows.Forms.RadioButton()
        Me.optFXCCEnFIN = New System.Windows.Forms.RadioButton()
        Me.OptZIP = New System.Windows.Forms.RadioButton()
        Me.optDirectorio = New System.Windows.Forms.RadioButton()
        Me.optFXCCPortaParcelas = New System.Windows.Forms.RadioButton()
        Me.TabPage7 = New System.Windows.Forms.TabPage()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.DTPicker2 = New System.Windows.Forms.DateTimePicker()
        Me.DTPicker1 = New System.Windows.Forms.DateTimePicker()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkFiltroFecha = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkValidaFINN = New System.Windows.Forms.CheckBox()
        Me.TabControl2 = New System.Windows.Forms.TabControl()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.cmdExaminarFINN = New System.Windows.Forms.Button()
        Me.txtFicheroFINN = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.txtMunicipio = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.chkExpedientes = New System.Windows.Forms.CheckBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.optTodasFincas = New System.Windows.Forms.RadioButton()
        Me.optPortaparcelas = New System.Windows.Forms.RadioButton()
        Me.optSoloFXCC = New System.Windows.Forms.RadioButton()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.txtbxDNI = New System.Windows.Forms.TextBox()
        Me.optFIN06 = New System.Windows.Forms.RadioButton()
        Me.optFIN98Ext = New System.Windows.Forms.RadioButton()
        Me.optFIN98 = New System.Windows.Forms.RadioButton()
        Me.optSimulacion = New System.Windows.Forms.RadioButton()
        Me.optExterno = New System.Windows.Forms.RadioButton()
        Me.optProvisional = New System.Windows.Forms.RadioButton()
        Me.optDefinitivas = New System.Windows.Forms.RadioButton()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.cmdExaminarDirTrabajo = New System.Windows.Forms.Button()
        Me.txtDirTrabajo = New System.Windows.Forms.TextBox()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtTolerancia = New System.Windows.Forms.TextBox()
        Me.optMasivo = New System.Windows.Forms.RadioButton()
        Me.optAlta = New System.Windows.Forms.RadioButton()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.icboSistemaReferencia = New System.Windows.Forms.ComboBox()
        Me.lblSistemaReferencia = New System.Windows.Forms.Label()
        Me.chkKML = New System.Windows.Forms.CheckBox()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtNombreMun = New System.Windows.Forms.TextBox()
        Me.txtDel = New System.Windows.Forms.TextBox()
        Me.txtMun = New System.Windows.Forms.TextBox()
        Me.chkGenerarASC = New System.Windows.Forms.CheckBox()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.chkPG = New System.Windows.Forms.CheckBox()
        Me.chkNoValidarDXF = New System.Windows.Forms.CheckBox()
        Me.chkSoloEsenciales = New System.Windows.Forms.CheckBox()
        Me.chkSoloPlantaGeneral = New System.Windows.Forms.CheckBox()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.dgErrores = New System.Windows.Forms.DataGridView()
        Me.GroupBox12 = New System.Windows.Forms.GroupBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.GroupBox11 = New System.Windows.Forms.GroupBox()
        Me.optFXCC = New System.Windows.Forms.RadioButton()
        Me.optCruce = New System.Windows.Forms.RadioButton()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.HerramientasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GeneraFINConLosFXCCDelDirectorioSeleccionadoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmdValidar = New System.Windows.Forms.Button()
        Me.cmdCancelar = New System.Windows.Forms.Button()
        Me.cmdAyuda = New System.Windows.Forms.Button()
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider()
        Me.ChkEstrucDir = New System.Windows.Forms.CheckBox()
        Me.chkCruce = New System.Windows.Forms.CheckBox()
        Me.chkTopologia = New System.Windows.Forms.CheckBox()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TabControl3.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.TabPage7.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabControl2.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox10.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox9.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        CType(Me.dgErrores, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox12.SuspendLayout()
        Me.GroupBox11.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Location = New System.Drawing.Point(8, 30)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(672, 440)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBox2)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(664, 414)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Validación FIN/FXCC y Cruce"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkValidarFXCU1)
        Me.GroupBox2.Controls.Add(Me.TabControl3)
        Me.GroupBox2.Location = New System.Drawing.Point(350, 18)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(304, 384)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        '
        'chkValidarFXCU1
        '
        Me.chkValidarFXCU1.AutoSize = True
        Me.chkValidarFXCU1.BackColor = System.Drawing.Color.White
        Me.chkValidarFXCU1.Checked = True
        Me.chkValidarFXCU1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkValidarFXCU1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkValidarFXCU1.Location = New System.Drawing.Point(10, -1)
        Me.chkValidarFXCU1.Name = "chkValidarFXCU1"
        Me.chkValidarFXCU1.Size = New System.Drawing.Size(100, 17)
        Me.chkValidarFXCU1.TabIndex = 1
        Me.chkValidarFXCU1.Text = "Validar FXCC"
        Me.chkValidarFXCU1.UseVisualStyleBackColor = False
        '
        'TabControl3
        '
        Me.TabControl3.Controls.Add(Me.TabPage6)
        Me.TabControl3.Controls.Add(Me.TabPage7)
        Me.TabControl3.Location = New System.Drawing.Point(6, 29)
        Me.TabControl3.Name = "TabControl3"
        Me.TabControl3.SelectedIndex = 0
        Me.TabControl3.Size = New System.Drawing.Size(287, 345)
        Me.TabControl3.TabIndex = 0
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.txtMunicipioOra)
        Me.TabPage6.Controls.Add(Me.lblMunOra)
        Me.TabPage6.Controls.Add(Me.cmdExaminar)
        Me.TabPage6.Controls.Add(Me.txtDirectorio)
        Me.TabPage6.Controls.Add(Me.optFXCCOracle)
        Me.TabPage6.Controls.Add(Me.optFXCCEnFIN)
        Me.TabPage6.Controls.Add(Me.OptZIP)
        Me.TabPage6.Controls.Add(Me.optDirectorio)
        Me.TabPage6.Controls.Add(Me.optFXCCPortaParcelas)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage6.Size = New System.Drawing.Size(279, 319)
        Me.TabPage6.TabIndex = 0
        Me.TabPage6.Text = "Origen de los FXCC"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'txtMunicipioOra
        '
        Me.txtMunicipioOra.Location = New System.Drawing.Point(46, 135)
        Me.txtMunicipioOra.Name = "txtMunicipioOra"
        Me.txtMunicipioOra.Size = New System.Drawing.Size(53, 20)
        Me.txtMunicipioOra.TabIndex = 11
        Me.txtMunicipioOra.Visible = False
        '
        'lblMunOra
        '
        Me.lblMunOra.AutoSize = True
        Me.lblMunOra.Location = New System.Drawing.Point(12, 138)
        Me.lblMunOra.Name = "lblMunOra"
        Me.lblMunOra.Size = New System.Drawing.Size(28, 13)
        Me.lblMunOra.TabIndex = 10
        Me.lblMunOra.Text = "Mun"
        Me.lblMunOra.Visible = False
        '
        'cmdExaminar
        '
        Me.cmdExaminar.Location = New System.Drawing.Point(169, 138)
        Me.cmdExaminar.Name = "cmdExaminar"
        Me.cmdExaminar.Size = New System.Drawing.Size(89, 25)
        Me.cmdExaminar.TabIndex = 9
        Me.cmdExaminar.Text = "Examinar"
        Me.cmdExaminar.UseVisualStyleBackColor = True
        '
        'txtDirectorio
        '
        Me.txtDirectorio.Location = New System.Drawing.Point(14, 112)
        Me.txtDirectorio.Name = "txtDirectorio"
        Me.txtDirectorio.Size = New System.Drawing.Size(244, 20)
        Me.txtDirectorio.TabIndex = 8
        '
        'optFXCCOracle
        '
        Me.optFXCCOracle.AutoSize = True
        Me.optFXCCOracle.Location = New System.Drawing.Point(15, 85)
        Me.optFXCCOracle.Name = "optFXCCOracle"
        Me.optFXCCOracle.Size = New System.Drawing.Size(155, 17)
        Me.optFXCCOracle.TabIndex = 7
        Me.optFXCCOracle.Text = "Comprobar FXCC de Oracle"
        Me.optFXCCOracle.UseVisualStyleBackColor = True
        '
        'optFXCCEnFIN
        '
        Me.optFXCCEnFIN.AutoSize = True
        Me.optFXCCEnFIN.Location = New System.Drawing.Point(15, 62)
        Me.optFXCCEnFIN.Name = "optFXCCEnFIN"
        Me.optFXCCEnFIN.Size = New System.Drawing.Size(246, 17)
        Me.optFXCCEnFIN.TabIndex = 6
        Me.optFXCCEnFIN.Text = "Comprobar FXCCs dentro del FIN (Solo FIN 06)"
        Me.optFXCCEnFIN.UseVisualStyleBackColor = True
        '
        'OptZIP
        '
        Me.OptZIP.AutoSize = True
        Me.OptZIP.Location = New System.Drawing.Point(15, 39)
        Me.OptZIP.Name = "OptZIP"
        Me.OptZIP.Size = New System.Drawing.Size(146, 17)
        Me.OptZIP.TabIndex = 5
        Me.OptZIP.Text = "Comprobar un fichero ZIP"
        Me.OptZIP.UseVisualStyleBackColor = True
        '
        'optDirectorio
        '
        Me.optDirectorio.AutoSize = True
        Me.optDirectorio.Checked = True
        Me.optDirectorio.Location = New System.Drawing.Point(15, 16)
        Me.optDirectorio.Name = "optDirectorio"
        Me.optDirectorio.Size = New System.Drawing.Size(139, 17)
        Me.optDirectorio.TabIndex = 4
        Me.optDirectorio.TabStop = True
        Me.optDirectorio.Text = "Comprobar un Directorio"
        Me.optDirectorio.UseVisualStyleBackColor = True
        '
        'optFXCCPortaParcelas
        '
        Me.optFXCCPortaParcelas.Location = New System.Drawing.Point(31, 192)
        Me.optFXCCPortaParcelas.Name = "optFXCCPortaParcelas"
        Me.optFXCCPortaParcelas.Size = New System.Drawing.Size(227, 47)
        Me.optFXCCPortaParcelas.TabIndex = 1
        Me.optFXCCPortaParcelas.Text = "Incluir solo los FXCC de las parcelas del portaparcelas"
        Me.optFXCCPortaParcelas.UseVisualStyleBackColor = True
        '
        'TabPage7
        '
        Me.TabPage7.Controls.Add(Me.GroupBox3)
        Me.TabPage7.Location = New System.Drawing.Point(4, 22)
        Me.TabPage7.Name = "TabPage7"
        Me.TabPage7.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage7.Size = New System.Drawing.Size(279, 319)
        Me.TabPage7.TabIndex = 1
        Me.TabPage7.Text = "Filtro"
        Me.TabPage7.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.DTPicker2)
        Me.GroupBox3.Controls.Add(Me.DTPicker1)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.chkFiltroFecha)
        Me.GroupBox3.Location = New System.Drawing.Point(22, 21)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(251, 136)
        Me.GroupBox3.TabIndex = 1
        Me.GroupBox3.TabStop = False
        '
        'DTPicker2
        '
        Me.DTPicker2.Location = New System.Drawing.Point(23, 93)
        Me.DTPicker2.Name = "DTPicker2"
        Me.DTPicker2.Size = New System.Drawing.Size(213, 20)
        Me.DTPicker2.TabIndex = 3
        '
        'DTPicker1
        '
        Me.DTPicker1.Location = New System.Drawing.Point(23, 37)
        Me.DTPicker1.Name = "DTPicker1"
        Me.DTPicker1.Size = New System.Drawing.Size(213, 20)
        Me.DTPicker1.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(128, 64)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(12, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "y"
        '
        'chkFiltroFecha
        '
        Me.chkFiltroFecha.BackColor = System.Drawing.Color.White
        Me.chkFiltroFecha.Location = New System.Drawing.Point(6, -4)
        Me.chkFiltroFecha.Name = "chkFiltroFecha"
        Me.chkFiltroFecha.Size = New System.Drawing.Size(235, 35)
        Me.chkFiltroFecha.TabIndex = 0
        Me.chkFiltroFecha.Text = "Solo coger los FXCC que estén comprendidos entre:"
        Me.chkFiltroFecha.UseVisualStyleBackColor = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkValidaFINN)
        Me.GroupBox1.Controls.Add(Me.TabControl2)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 18)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(328, 384)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'chkValidaFINN
        '
        Me.chkValidaFINN.AutoSize = True
        Me.chkValidaFINN.BackColor = System.Drawing.Color.White
        Me.chkValidaFINN.Checked = True
        Me.chkValidaFINN.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkValidaFINN.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkValidaFINN.Location = New System.Drawing.Point(10, -1)
        Me.chkValidaFINN.Name = "chkValidaFINN"
        Me.chkValidaFINN.Size = New System.Drawing.Size(89, 17)
        Me.chkValidaFINN.TabIndex = 1
        Me.chkValidaFINN.Text = "Validar FIN"
        Me.chkValidaFINN.UseVisualStyleBackColor = False
        '
        'TabControl2
        '
        Me.TabControl2.Controls.Add(Me.TabPage4)
        Me.TabControl2.Controls.Add(Me.TabPage5)
        Me.TabControl2.Location = New System.Drawing.Point(6, 29)
        Me.TabControl2.Name = "TabControl2"
        Me.TabControl2.SelectedIndex = 0
        Me.TabControl2.Size = New System.Drawing.Size(316, 345)
        Me.TabControl2.TabIndex = 0
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.cmdExaminarFINN)
        Me.TabPage4.Controls.Add(Me.txtFicheroFINN)
        Me.TabPage4.Controls.Add(Me.Label2)
        Me.TabPage4.Controls.Add(Me.Label1)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(308, 319)
        Me.TabPage4.TabIndex = 0
        Me.TabPage4.Text = "Leer FIN de fichero"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'cmdExaminarFINN
        '
        Me.cmdExaminarFINN.Location = New System.Drawing.Point(233, 43)
        Me.cmdExaminarFINN.Name = "cmdExaminarFINN"
        Me.cmdExaminarFINN.Size = New System.Drawing.Size(66, 30)
        Me.cmdExaminarFINN.TabIndex = 3
        Me.cmdExaminarFINN.Text = "Examinar"
        Me.cmdExaminarFINN.UseVisualStyleBackColor = True
        '
        'txtFicheroFINN
        '
        Me.txtFicheroFINN.Location = New System.Drawing.Point(6, 49)
        Me.txtFicheroFINN.Name = "txtFicheroFINN"
        Me.txtFicheroFINN.Size = New System.Drawing.Size(221, 20)
        Me.txtFicheroFINN.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(6, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(263, 48)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Esta versión del programa acepta ficheros FIN con formato FIN98 y formato FIN2006."
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(102, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Ruta del fichero FIN"
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.txtMunicipio)
        Me.TabPage5.Controls.Add(Me.Label4)
        Me.TabPage5.Controls.Add(Me.chkExpedientes)
        Me.TabPage5.Controls.Add(Me.GroupBox5)
        Me.TabPage5.Controls.Add(Me.GroupBox4)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(308, 319)
        Me.TabPage5.TabIndex = 1
        Me.TabPage5.Text = "Leer FIN de base de datos catastral"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'txtMunicipio
        '
        Me.txtMunicipio.Location = New System.Drawing.Point(43, 289)
        Me.txtMunicipio.Name = "txtMunicipio"
        Me.txtMunicipio.Size = New System.Drawing.Size(53, 20)
        Me.txtMunicipio.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 292)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(28, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Mun"
        '
        'chkExpedientes
        '
        Me.chkExpedientes.AutoSize = True
        Me.chkExpedientes.BackColor = System.Drawing.Color.Transparent
        Me.chkExpedientes.Location = New System.Drawing.Point(102, 291)
        Me.chkExpedientes.Name = "chkExpedientes"
        Me.chkExpedientes.Size = New System.Drawing.Size(162, 17)
        Me.chkExpedientes.TabIndex = 2
        Me.chkExpedientes.Text = "Solo expedientes pendientes"
        Me.chkExpedientes.UseVisualStyleBackColor = False
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.optTodasFincas)
        Me.GroupBox5.Controls.Add(Me.optPortaparcelas)
        Me.GroupBox5.Controls.Add(Me.optSoloFXCC)
        Me.GroupBox5.Location = New System.Drawing.Point(6, 193)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(296, 89)
        Me.GroupBox5.TabIndex = 1
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Opciones"
        '
        'optTodasFincas
        '
        Me.optTodasFincas.AutoSize = True
        Me.optTodasFincas.Location = New System.Drawing.Point(6, 65)
        Me.optTodasFincas.Name = "optTodasFincas"
        Me.optTodasFincas.Size = New System.Drawing.Size(129, 17)
        Me.optTodasFincas.TabIndex = 9
        Me.optTodasFincas.Text = "Incluir todas las fincas"
        Me.optTodasFincas.UseVisualStyleBackColor = True
        '
        'optPortaparcelas
        '
        Me.optPortaparcelas.AutoSize = True
        Me.optPortaparcelas.Location = New System.Drawing.Point(6, 42)
        Me.optPortaparcelas.Name = "optPortaparcelas"
        Me.optPortaparcelas.Size = New System.Drawing.Size(196, 17)
        Me.optPortaparcelas.TabIndex = 8
        Me.optPortaparcelas.Text = "Incluir las parcelas del portaparcelas"
        Me.optPortaparcelas.UseVisualStyleBackColor = True
        '
        'optSoloFXCC
        '
        Me.optSoloFXCC.AutoSize = True
        Me.optSoloFXCC.Checked = True
        Me.optSoloFXCC.Location = New System.Drawing.Point(6, 19)
        Me.optSoloFXCC.Name = "optSoloFXCC"
        Me.optSoloFXCC.Size = New System.Drawing.Size(223, 17)
        Me.optSoloFXCC.TabIndex = 7
        Me.optSoloFXCC.TabStop = True
        Me.optSoloFXCC.Text = "Incluir solo las fincas que vienen en FXCC"
        Me.optSoloFXCC.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.txtbxDNI)
        Me.GroupBox4.Controls.Add(Me.optFIN06)
        Me.GroupBox4.Controls.Add(Me.optFIN98Ext)
        Me.GroupBox4.Controls.Add(Me.optFIN98)
        Me.GroupBox4.Controls.Add(Me.optSimulacion)
        Me.GroupBox4.Controls.Add(Me.optExterno)
        Me.GroupBox4.Controls.Add(Me.optProvisional)
        Me.GroupBox4.Controls.Add(Me.optDefinitivas)
        Me.GroupBox4.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(296, 181)
        Me.GroupBox4.TabIndex = 0
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Tipos de tablas alfanuméricas"
        '
        'txtbxDNI
        '
        Me.txtbxDNI.Location = New System.Drawing.Point(88, 88)
        Me.txtbxDNI.Name = "txtbxDNI"
        Me.txtbxDNI.Size = New System.Drawing.Size(141, 20)
        Me.txtbxDNI.TabIndex = 9
        '
        'optFIN06
        '
        Me.optFIN06.AutoSize = True
        Me.optFIN06.Location = New System.Drawing.Point(6, 158)
        Me.optFIN06.Name = "optFIN06"
        Me.optFIN06.Size = New System.Drawing.Size(195, 17)
        Me.optFIN06.TabIndex = 6
        Me.optFIN06.Text = "Cruzar contra FIN (Tablas AUXCAT)"
        Me.optFIN06.UseVisualStyleBackColor = True
        '
        'optFIN98Ext
        '
        Me.optFIN98Ext.AutoSize = True
        Me.optFIN98Ext.Enabled = False
        Me.optFIN98Ext.Location = New System.Drawing.Point(6, 134)
        Me.optFIN98Ext.Name = "optFIN98Ext"
        Me.optFIN98Ext.Size = New System.Drawing.Size(165, 17)
        Me.optFIN98Ext.TabIndex = 5
        Me.optFIN98Ext.Text = "Cruzar contra FIN98 (Externo)"
        Me.optFIN98Ext.UseVisualStyleBackColor = True
        '
        'optFIN98
        '
        Me.optFIN98.AutoSize = True
        Me.optFIN98.Enabled = False
        Me.optFIN98.Location = New System.Drawing.Point(6, 111)
        Me.optFIN98.Name = "optFIN98"
        Me.optFIN98.Size = New System.Drawing.Size(146, 17)
        Me.optFIN98.TabIndex = 4
        Me.optFIN98.Text = "Cruzar contra cinta FIN98"
        Me.optFIN98.UseVisualStyleBackColor = True
        '
        'optSimulacion
        '
        Me.optSimulacion.AutoSize = True
        Me.optSimulacion.Location = New System.Drawing.Point(6, 88)
        Me.optSimulacion.Name = "optSimulacion"
        Me.optSimulacion.Size = New System.Drawing.Size(76, 17)
        Me.optSimulacion.TabIndex = 3
        Me.optSimulacion.Text = "Simulación"
        Me.optSimulacion.UseVisualStyleBackColor = True
        '
        'optExterno
        '
        Me.optExterno.AutoSize = True
        Me.optExterno.Location = New System.Drawing.Point(6, 65)
        Me.optExterno.Name = "optExterno"
        Me.optExterno.Size = New System.Drawing.Size(103, 17)
        Me.optExterno.TabIndex = 2
        Me.optExterno.Text = "Catastro Externo"
        Me.optExterno.UseVisualStyleBackColor = True
        '
        'optProvisional
        '
        Me.optProvisional.AutoSize = True
        Me.optProvisional.Location = New System.Drawing.Point(6, 42)
        Me.optProvisional.Name = "optProvisional"
        Me.optProvisional.Size = New System.Drawing.Size(177, 17)
        Me.optProvisional.TabIndex = 1
        Me.optProvisional.Text = "Catastro Provisional (Ponencias)"
        Me.optProvisional.UseVisualStyleBackColor = True
        '
        'optDefinitivas
        '
        Me.optDefinitivas.AutoSize = True
        Me.optDefinitivas.Checked = True
        Me.optDefinitivas.Location = New System.Drawing.Point(6, 19)
        Me.optDefinitivas.Name = "optDefinitivas"
        Me.optDefinitivas.Size = New System.Drawing.Size(74, 17)
        Me.optDefinitivas.TabIndex = 0
        Me.optDefinitivas.TabStop = True
        Me.optDefinitivas.Text = "Definitivas"
        Me.optDefinitivas.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.GroupBox10)
        Me.TabPage2.Controls.Add(Me.GroupBox6)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(664, 414)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Opciones avanzadas"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'GroupBox10
        '
        Me.GroupBox10.Controls.Add(Me.cmdExaminarDirTrabajo)
        Me.GroupBox10.Controls.Add(Me.txtDirTrabajo)
        Me.GroupBox10.Location = New System.Drawing.Point(6, 300)
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.Size = New System.Drawing.Size(652, 68)
        Me.GroupBox10.TabIndex = 11
        Me.GroupBox10.TabStop = False
        Me.GroupBox10.Text = "Directorio de trabajo"
        '
        'cmdExaminarDirTrabajo
        '
        Me.cmdExaminarDirTrabajo.Location = New System.Drawing.Point(547, 24)
        Me.cmdExaminarDirTrabajo.Name = "cmdExaminarDirTrabajo"
        Me.cmdExaminarDirTrabajo.Size = New System.Drawing.Size(89, 25)
        Me.cmdExaminarDirTrabajo.TabIndex = 10
        Me.cmdExaminarDirTrabajo.Text = "Examinar"
        Me.cmdExaminarDirTrabajo.UseVisualStyleBackColor = True
        '
        'txtDirTrabajo
        '
        Me.txtDirTrabajo.Location = New System.Drawing.Point(12, 27)
        Me.txtDirTrabajo.Name = "txtDirTrabajo"
        Me.txtDirTrabajo.Size = New System.Drawing.Size(522, 20)
        Me.txtDirTrabajo.TabIndex = 3
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.GroupBox9)
        Me.GroupBox6.Controls.Add(Me.optMasivo)
        Me.GroupBox6.Controls.Add(Me.optAlta)
        Me.GroupBox6.Controls.Add(Me.Label9)
        Me.GroupBox6.Controls.Add(Me.icboSistemaReferencia)
        Me.GroupBox6.Controls.Add(Me.lblSistemaReferencia)
        Me.GroupBox6.Controls.Add(Me.chkKML)
        Me.GroupBox6.Controls.Add(Me.GroupBox8)
        Me.GroupBox6.Controls.Add(Me.GroupBox7)
        Me.GroupBox6.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(652, 274)
        Me.GroupBox6.TabIndex = 0
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Opciones FXCC"
        '
        'GroupBox9
        '
        Me.GroupBox9.Controls.Add(Me.Label10)
        Me.GroupBox9.Controls.Add(Me.txtTolerancia)
        Me.GroupBox9.Location = New System.Drawing.Point(436, 185)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(200, 68)
        Me.GroupBox9.TabIndex = 10
        Me.GroupBox9.TabStop = False
        Me.GroupBox9.Text = "Tolerancia Planta General"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(96, 30)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(83, 13)
        Me.Label10.TabIndex = 5
        Me.Label10.Text = "% de Tolerancia"
        '
        'txtTolerancia
        '
        Me.txtTolerancia.Location = New System.Drawing.Point(29, 27)
        Me.txtTolerancia.Name = "txtTolerancia"
        Me.txtTolerancia.Size = New System.Drawing.Size(61, 20)
        Me.txtTolerancia.TabIndex = 3
        Me.txtTolerancia.Text = "2"
        Me.txtTolerancia.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'optMasivo
        '
        Me.optMasivo.Location = New System.Drawing.Point(32, 221)
        Me.optMasivo.Name = "optMasivo"
        Me.optMasivo.Size = New System.Drawing.Size(287, 42)
        Me.optMasivo.TabIndex = 9
        Me.optMasivo.TabStop = True
        Me.optMasivo.Text = "Proceso masivo. PVC o similares. Trabajos masivos de actualización del catastro  (t" & _
    "olerancia relajada)"
        Me.optMasivo.UseVisualStyleBackColor = True
        '
        'optAlta
        '
        Me.optAlta.AutoSize = True
        Me.optAlta.Location = New System.Drawing.Point(32, 198)
        Me.optAlta.Name = "optAlta"
        Me.optAlta.Size = New System.Drawing.Size(287, 17)
        Me.optAlta.TabIndex = 8
        Me.optAlta.TabStop = True
        Me.optAlta.Text = "Altas individuales. Expedientes 902* (tolerancia estricta)"
        Me.optAlta.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(29, 182)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(79, 13)
        Me.Label9.TabIndex = 7
        Me.Label9.Text = "Tipo Trabajo"
        '
        'icboSistemaReferencia
        '
        Me.icboSistemaReferencia.FormattingEnabled = True
        Me.icboSistemaReferencia.Location = New System.Drawing.Point(436, 158)
        Me.icboSistemaReferencia.Name = "icboSistemaReferencia"
        Me.icboSistemaReferencia.Size = New System.Drawing.Size(161, 21)
        Me.icboSistemaReferencia.TabIndex = 6
        '
        'lblSistemaReferencia
        '
        Me.lblSistemaReferencia.AutoSize = True
        Me.lblSistemaReferencia.Location = New System.Drawing.Point(260, 162)
        Me.lblSistemaReferencia.Name = "lblSistemaReferencia"
        Me.lblSistemaReferencia.Size = New System.Drawing.Size(170, 13)
        Me.lblSistemaReferencia.TabIndex = 5
        Me.lblSistemaReferencia.Text = "Sistema de referencia de los FXCC"
        '
        'chkKML
        '
        Me.chkKML.AutoSize = True
        Me.chkKML.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkKML.Location = New System.Drawing.Point(12, 158)
        Me.chkKML.Name = "chkKML"
        Me.chkKML.Size = New System.Drawing.Size(196, 17)
        Me.chkKML.TabIndex = 3
        Me.chkKML.Text = "Generar KML de Google Earth"
        Me.chkKML.UseVisualStyleBackColor = True
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.Label7)
        Me.GroupBox8.Controls.Add(Me.Label6)
        Me.GroupBox8.Controls.Add(Me.Label5)
        Me.GroupBox8.Controls.Add(Me.txtNombreMun)
        Me.GroupBox8.Controls.Add(Me.txtDel)
        Me.GroupBox8.Controls.Add(Me.txtMun)
        Me.GroupBox8.Controls.Add(Me.chkGenerarASC)
        Me.GroupBox8.Location = New System.Drawing.Point(277, 19)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(369, 99)
        Me.GroupBox8.TabIndex = 2
        Me.GroupBox8.TabStop = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 65)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(92, 13)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Nombre Municipio"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(195, 30)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(77, 13)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Cod. Municipio"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 30)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(86, 13)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Cod. Delegación"
        '
        'txtNombreMun
        '
        Me.txtNombreMun.Location = New System.Drawing.Point(107, 62)
        Me.txtNombreMun.Name = "txtNombreMun"
        Me.txtNombreMun.Size = New System.Drawing.Size(239, 20)
        Me.txtNombreMun.TabIndex = 3
        '
        'txtDel
        '
        Me.txtDel.Location = New System.Drawing.Point(107, 27)
        Me.txtDel.Name = "txtDel"
        Me.txtDel.Size = New System.Drawing.Size(75, 20)
        Me.txtDel.TabIndex = 2
        '
        'txtMun
        '
        Me.txtMun.Location = New System.Drawing.Point(278, 27)
        Me.txtMun.Name = "txtMun"
        Me.txtMun.Size = New System.Drawing.Size(68, 20)
        Me.txtMun.TabIndex = 1
        '
        'chkGenerarASC
        '
        Me.chkGenerarASC.AutoSize = True
        Me.chkGenerarASC.BackColor = System.Drawing.Color.White
        Me.chkGenerarASC.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkGenerarASC.Location = New System.Drawing.Point(18, 0)
        Me.chkGenerarASC.Name = "chkGenerarASC"
        Me.chkGenerarASC.Size = New System.Drawing.Size(317, 17)
        Me.chkGenerarASC.TabIndex = 0
        Me.chkGenerarASC.Text = "Generar fichero ASC en caso de que éste no exista"
        Me.chkGenerarASC.UseVisualStyleBackColor = False
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.chkPG)
        Me.GroupBox7.Controls.Add(Me.chkNoValidarDXF)
        Me.GroupBox7.Controls.Add(Me.chkSoloEsenciales)
        Me.GroupBox7.Controls.Add(Me.chkSoloPlantaGeneral)
        Me.GroupBox7.Location = New System.Drawing.Point(6, 19)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(265, 133)
        Me.GroupBox7.TabIndex = 1
        Me.GroupBox7.TabStop = False
        '
        'chkPG
        '
        Me.chkPG.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPG.Location = New System.Drawing.Point(6, 88)
        Me.chkPG.Name = "chkPG"
        Me.chkPG.Size = New System.Drawing.Size(239, 39)
        Me.chkPG.TabIndex = 3
        Me.chkPG.Text = "Comprobar si los cargados en BD contienen Plantas Significativas"
        Me.chkPG.UseVisualStyleBackColor = True
        '
        'chkNoValidarDXF
        '
        Me.chkNoValidarDXF.AutoSize = True
        Me.chkNoValidarDXF.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNoValidarDXF.Location = New System.Drawing.Point(6, 65)
        Me.chkNoValidarDXF.Name = "chkNoValidarDXF"
        Me.chkNoValidarDXF.Size = New System.Drawing.Size(239, 17)
        Me.chkNoValidarDXF.TabIndex = 2
        Me.chkNoValidarDXF.Text = "Quitar todas las validaciones del DXF"
        Me.chkNoValidarDXF.UseVisualStyleBackColor = True
        '
        'chkSoloEsenciales
        '
        Me.chkSoloEsenciales.AutoSize = True
        Me.chkSoloEsenciales.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSoloEsenciales.Location = New System.Drawing.Point(6, 42)
        Me.chkSoloEsenciales.Name = "chkSoloEsenciales"
        Me.chkSoloEsenciales.Size = New System.Drawing.Size(217, 17)
        Me.chkSoloEsenciales.TabIndex = 1
        Me.chkSoloEsenciales.Text = "Quitar validaciones no esenciales"
        Me.chkSoloEsenciales.UseVisualStyleBackColor = True
        '
        'chkSoloPlantaGeneral
        '
        Me.chkSoloPlantaGeneral.AutoSize = True
        Me.chkSoloPlantaGeneral.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSoloPlantaGeneral.Location = New System.Drawing.Point(6, 19)
        Me.chkSoloPlantaGeneral.Name = "chkSoloPlantaGeneral"
        Me.chkSoloPlantaGeneral.Size = New System.Drawing.Size(212, 17)
        Me.chkSoloPlantaGeneral.TabIndex = 0
        Me.chkSoloPlantaGeneral.Text = "Comprobar solo la planta general"
        Me.chkSoloPlantaGeneral.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.dgErrores)
        Me.TabPage3.Controls.Add(Me.GroupBox12)
        Me.TabPage3.Controls.Add(Me.GroupBox11)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(664, 414)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Personalización de errores"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'dgErrores
        '
        Me.dgErrores.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgErrores.Location = New System.Drawing.Point(3, 85)
        Me.dgErrores.Name = "dgErrores"
        Me.dgErrores.Size = New System.Drawing.Size(658, 325)
        Me.dgErrores.TabIndex = 2
        '
        'GroupBox12
        '
        Me.GroupBox12.Controls.Add(Me.Label12)
        Me.GroupBox12.Controls.Add(Me.Label11)
        Me.GroupBox12.Location = New System.Drawing.Point(296, 3)
        Me.GroupBox12.Name = "GroupBox12"
        Me.GroupBox12.Size = New System.Drawing.Size(365, 77)
        Me.GroupBox12.TabIndex = 1
        Me.GroupBox12.TabStop = False
        Me.GroupBox12.Text = "Niveles de Error"
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(180, 22)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(148, 40)
        Me.Label12.TabIndex = 1
        Me.Label12.Text = "Nivel 3: ERROR GRAVE        Nivel 4: ERROR FATAL"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(17, 22)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(130, 65)
        Me.Label11.TabIndex = 0
        Me.Label11.Text = "Nivel 0: INFORMACION  Nivel 1: AVISO          Nivel 2: ERROR LEVE"
        '
        'GroupBox11
        '
        Me.GroupBox11.Controls.Add(Me.optFXCC)
        Me.GroupBox11.Controls.Add(Me.optCruce)
        Me.GroupBox11.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox11.Name = "GroupBox11"
        Me.GroupBox11.Size = New System.Drawing.Size(287, 77)
        Me.GroupBox11.TabIndex = 0
        Me.GroupBox11.TabStop = False
        Me.GroupBox11.Text = "Personalizar errores (Solo gerencias)"
        '
        'optFXCC
        '
        Me.optFXCC.AutoSize = True
        Me.optFXCC.Location = New System.Drawing.Point(17, 45)
        Me.optFXCC.Name = "optFXCC"
        Me.optFXCC.Size = New System.Drawing.Size(103, 17)
        Me.optFXCC.TabIndex = 1
        Me.optFXCC.TabStop = True
        Me.optFXCC.Text = "Errores de FXCC"
        Me.optFXCC.UseVisualStyleBackColor = True
        '
        'optCruce
        '
        Me.optCruce.AutoSize = True
        Me.optCruce.Location = New System.Drawing.Point(17, 22)
        Me.optCruce.Name = "optCruce"
        Me.optCruce.Size = New System.Drawing.Size(106, 17)
        Me.optCruce.TabIndex = 0
        Me.optCruce.TabStop = True
        Me.optCruce.Text = "Errores del Cruce"
        Me.optCruce.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HerramientasToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(688, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'HerramientasToolStripMenuItem
        '
        Me.HerramientasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GeneraFINConLosFXCCDelDirectorioSeleccionadoToolStripMenuItem})
        Me.HerramientasToolStripMenuItem.Name = "HerramientasToolStripMenuItem"
        Me.HerramientasToolStripMenuItem.Size = New System.Drawing.Size(154, 20)
        Me.HerramientasToolStripMenuItem.Text = "Herramientas de FIN 2006"
        '
        'GeneraFINConLosFXCCDelDirectorioSeleccionadoToolStripMenuItem
        '
        Me.GeneraFINConLosFXCCDelDirectorioSeleccionadoToolStripMenuItem.Name = "GeneraFINConLosFXCCDelDirectorioSeleccionadoToolStripMenuItem"
        Me.GeneraFINConLosFXCCDelDirectorioSeleccionadoToolStripMenuItem.Size = New System.Drawing.Size(350, 22)
        Me.GeneraFINConLosFXCCDelDirectorioSeleccionadoToolStripMenuItem.Text = "Genera FIN con los FXCC del directorio seleccionado"
        '
        'cmdValidar
        '
        Me.cmdValidar.Location = New System.Drawing.Point(12, 472)
        Me.cmdValidar.Name = "cmdValidar"
        Me.cmdValidar.Size = New System.Drawing.Size(75, 23)
        Me.cmdValidar.TabIndex = 2
        Me.cmdValidar.Text = "Validar"
        Me.cmdValidar.UseVisualStyleBackColor = True
        '
        'cmdCancelar
        '
        Me.cmdCancelar.Location = New System.Drawing.Point(524, 472)
        Me.cmdCancelar.Name = "cmdCancelar"
        Me.cmdCancelar.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancelar.TabIndex = 3
        Me.cmdCancelar.Text = "Cancelar"
        Me.cmdCancelar.UseVisualStyleBackColor = True
        '
        'cmdAyuda
        '
        Me.cmdAyuda.Location = New System.Drawing.Point(605, 472)
        Me.cmdAyuda.Name = "cmdAyuda"
        Me.cmdAyuda.Size = New System.Drawing.Size(75, 23)
        Me.cmdAyuda.TabIndex = 4
        Me.cmdAyuda.Text = "Ayuda"
        Me.cmdAyuda.UseVisualStyleBackColor = True
        '
        'ChkEstrucDir
        '
        Me.ChkEstrucDir.AutoSize = True
        Me.ChkEstrucDir.Checked = True
        Me.ChkEstrucDir.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkEstrucDir.Location = New System.Drawing.Point(174, 472)
        Me.ChkEstrucDir.Name = "ChkEstrucDir"
        Me.ChkEstrucDir.Size = New System.Drawing.Size(140, 17)
        Me.ChkEstrucDir.TabIndex = 6
        Me.ChkEstrucDir.Text = "Estructura de directorios"
        Me.ChkEstrucDir.UseVisualStyleBackColor = True
        Me.ChkEstrucDir.Visible = False
        '
        'chkCruce
        '
        Me.chkCruce.AutoSize = True
        Me.chkCruce.Checked = True
        Me.chkCruce.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCruce.Location = New System.Drawing.Point(101, 478)
        Me.chkCruce.Name = "chkCruce"
        Me.chkCruce.Size = New System.Drawing.Size(201, 17)
        Me.chkCruce.TabIndex = 5
        Me.chkCruce.Text = "Realizar cruce entre el FXCC y el FIN"
        Me.chkCruce.UseVisualStyleBackColor = True
        Me.chkCruce.Visible = False
        '
        'chkTopologia
        '
        Me.chkTopologia.AutoSize = True
        Me.chkTopologia.Checked = True
        Me.chkTopologia.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTopologia.Location = New System.Drawing.Point(320, 476)
        Me.chkTopologia.Name = "chkTopologia"
        Me.chkTopologia.Size = New System.Drawing.Size(162, 17)
        Me.chkTopologia.TabIndex = 7
        Me.chkTopologia.Text = "Comprobaciones topológicas"
        Me.chkTopologia.UseVisualStyleBackColor = True
        Me.chkTopologia.Visible = False
        '
        'frmVALCU1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(688, 501)
        Me.Controls.Add(Me.chkTopologia)
        Me.Controls.Add(Me.ChkEstrucDir)
        Me.Controls.Add(Me.chkCruce)
        Me.Controls.Add(Me.cmdAyuda)
        Me.Controls.Add(Me.cmdCancelar)
        Me.Controls.Add(Me.cmdValidar)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "frmVALCU1"
        Me.Text = "Validación de formato FXCC y ficheros FIN"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.TabControl3.ResumeLayout(False)
        Me.TabPage6.ResumeLayout(False)
        Me.TabPage6.PerformLayout()
        Me.TabPage7.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabControl2.ResumeLayout(False)
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage5.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox10.ResumeLayout(False)
        Me.GroupBox10.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.GroupBox9.ResumeLayout(False)
        Me.GroupBox9.PerformLayout()
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        CType(Me.dgErrores, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox12.ResumeLayout(False)
        Me.GroupBox11.ResumeLayout(False)
        Me.GroupBox11.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
