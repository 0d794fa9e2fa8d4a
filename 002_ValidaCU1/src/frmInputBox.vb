''' <summary>
''' Holds a reply typed into the dialog. Aceptar copies the text box into respuestaInput and
''' Cancelar clears it, so an empty string also means cancelled. Both buttons only hide the form, so
''' the caller can still read the property afterwards.
''' </summary>
Public Class frmInputBox
    Private mvarRespuestaInput As String

    Public ReadOnly Property respuestaInput() As String
        Get
            Return mvarRespuestaInput
        End Get
    End Property

    Public Sub New()

        MyBase.New()

        'Llamada necesaria para el diseñador.
        InitializeComponent()
        mvarRespuestaInput = ""
        txtRespuesta.SelectAll()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAceptar.Click
        mvarRespuestaInput = txtRespuesta.Text
        Me.Hide()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        mvarRespuestaInput = ""
        Me.Hide()
    End Sub
End Class
