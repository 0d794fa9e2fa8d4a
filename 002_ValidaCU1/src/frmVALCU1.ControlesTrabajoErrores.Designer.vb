Partial Class frmVALCU1
    Inherits System.Windows.Forms.Form

    Friend WithEvents optAlta As System.Windows.Forms.RadioButton
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents icboSistemaReferencia As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtTolerancia As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdExaminarDirTrabajo As System.Windows.Forms.Button
    Friend WithEvents txtDirTrabajo As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox12 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox11 As System.Windows.Forms.GroupBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents optFXCC As System.Windows.Forms.RadioButton
    Friend WithEvents optCruce As System.Windows.Forms.RadioButton
    Friend WithEvents dgErrores As System.Windows.Forms.DataGridView
    Friend WithEvents chkTopologia As System.Windows.Forms.CheckBox
    Friend WithEvents txtMunicipioOra As System.Windows.Forms.TextBox
    Friend WithEvents lblMunOra As System.Windows.Forms.Label
    Friend WithEvents chkPG As System.Windows.Forms.CheckBox
    Friend WithEvents txtbxDNI As System.Windows.Forms.TextBox
End Class
