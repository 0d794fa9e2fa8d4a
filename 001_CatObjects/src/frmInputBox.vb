''' <summary>
''' A text prompt whose OK button stores the typed text and whose Cancel button stores an empty
''' string; both only hide the form, so the caller reads respuestaInput afterwards, and an empty
''' result cannot tell Cancel apart from empty input.
''' </summary>
Public Class frmInputBox
    Dim mvarRespuestaInput As String
    Public ReadOnly Property respuestaInput() As String
        Get
            Return mvarRespuestaInput
        End Get
    End Property
    Sub New()
        Call InitializeComponent()
        mvarRespuestaInput = ""
        txtRespuesta.SelectAll()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAceptar.Click
        mvarRespuestaInput = txtRespuesta.Text
        Call Me.Hide()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        mvarRespuestaInput = ""
        Call Me.Hide()
    End Sub
End Class
