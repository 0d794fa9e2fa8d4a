' Partial Windows Forms form holding an error-manager instance, two validator instances and three
' public error-type DataTables; the constructor builds the designer controls, and Dispose releases
' the component container first.
Imports CatAutomatismos
Imports CatalogoErrores
Imports ValidaCU1.ClasesAuxiliaresCUPG
Imports ValidaCU1.ClasesAuxiliaresErrores
Imports ColParser.Parsers

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmVALCU1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public cruceFXCU1FINN As gestorErrores
    Dim validacionFXCU1 As validarFXCU1
    Dim validacionFINN As validarFINN

    Public rsErroresTipoFXCC As DataTable
    Public rsErroresTipoFIN As DataTable
    Public rsErroresTipoCruce As DataTable

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' components may be Nothing, so it is checked before being disposed.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Sits in Finally so base cleanup runs even if disposing components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
