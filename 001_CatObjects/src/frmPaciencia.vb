''' <summary>
''' A progress window for long-running work: code holding it steps ProgressBar1 through
''' AumentaBarraProceso and asks CalculaTiemporestante for a remaining-time text. The Cancel button
''' only records the user's choice in G_Cancelar. A title-bar close is detected in WndProc and
''' turned into minimizing in FormClosing, so the window stays open until code closes it.
''' </summary>
Public Class frmPaciencia

    Private Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer
    Private Declare Function mciGetErrorString Lib "winmm.dll" Alias "mciGetErrorStringA" (ByVal dwError As Integer, ByVal lpstrBuffer As String, ByVal uLength As Integer) As Integer
    Private Declare Function GetShortPathName Lib "kernel32.dll" Alias "GetShortPathNameA" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Integer) As Integer


    Private Const WS_CHILD As Integer = &H40000000

    ''' <summary>
    ''' Set True when the user confirms stopping and False when they decline; nothing in this form
    ''' acts on it.
    ''' </summary>
    Public G_Cancelar As Boolean

    Public Sub New()
        MyBase.New()
        Call InitializeComponent()
    End Sub

    Friend WriteOnly Property FicheroAVI() As String
        Set(ByVal Value As String)


        End Set
    End Property

    ''' <summary>
    ''' Assumes constant speed: remaining time is elapsed seconds times (Maximum - Value) / Value.
    ''' For example, 30 s elapsed at Value 25 of 100 gives 30 * 75 / 25 = 90 s, shown as "1 minutos
    ''' 30 segundos". It returns an empty string while no time has passed or Value is 0.
    ''' </summary>
    Public Function CalculaTiemporestante(ByVal HoraInicio As Date) As String
        Dim Segundos As Double = Date.Now.Subtract(HoraInicio).TotalSeconds

        Dim SegundosRestantes As Double = 0
        Dim TextoTiempo As String = ""

        If Segundos > 0 AndAlso ProgressBar1.Value > 0 Then
            SegundosRestantes = Segundos * ((ProgressBar1.Maximum - ProgressBar1.Value) / (ProgressBar1.Value))


            If SegundosRestantes < 60 Then
                TextoTiempo = Math.Floor(SegundosRestantes) & " segundos"
            ElseIf SegundosRestantes < (60 * 60) Then
                Dim Minutos As Integer
                Minutos = Math.Floor(SegundosRestantes / 60)
                ' In VB, & binds more loosely than -, so the leftover seconds are computed before
                ' concatenation.
                TextoTiempo = Minutos & " minutos " & Math.Floor(SegundosRestantes) - 60 * Minutos & " segundos"
            ElseIf SegundosRestantes < 24 * 3600 Then
                Dim Minutos As Integer
                Dim Horas As Integer
                Minutos = Math.Floor(SegundosRestantes / 60)
                Horas = Math.Floor(Minutos / 60)
                TextoTiempo = Horas & " horas " & Minutos - (60 * Horas) & " minutos"
            ElseIf SegundosRestantes < 24 * 365.25 * 3600 Then
                ' hasta un año
                Dim Horas As Integer
                Dim Dias As Integer
                Horas = Math.Floor(SegundosRestantes / 3600)
                Dias = Math.Floor(Horas / 24)
                TextoTiempo = Dias & " dias " & Horas - (24 * Dias) & " horas"
            Else
                ' más de un año
                TextoTiempo = " años"
            End If
        End If
        CalculaTiemporestante = TextoTiempo
    End Function


    ''' <summary>
    ''' Steps the bar by one and wraps it to Minimum at Maximum, so it keeps moving when the total
    ''' is unknown; any exception from setting Value is passed to ShowDebug.
    ''' </summary>
    Public Sub AumentaBarraProceso()
        Try
            If ProgressBar1.Value < ProgressBar1.Maximum Then
                ProgressBar1.Value = ProgressBar1.Value + 1
            Else
                ProgressBar1.Value = ProgressBar1.Minimum
            End If
        Catch ex As Exception
            ShowDebug("AumentaBarraProceso. Error: " & ex.Message)
        End Try

    End Sub

    Private Sub btnCancelar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancelar.Click
        Try
            Dim Resultado As DialogResult
            Resultado = MessageBox.Show("¿Esta seguro de querer detener el proceso?", "Atención", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            ' A No answer resets the flag, which withdraws an earlier request.
            If Resultado = DialogResult.Yes Then
                G_Cancelar = True
            Else
                G_Cancelar = False
            End If

        Catch ex As Exception
            ShowError("FrmPaciencia.CmdCancelar_Click", Nothing, False)

        End Try

    End Sub

    Public Sub PlayAVIPictureBox(ByVal FileName As String, ByRef Window As PictureBox)

    End Sub

    Private m_CierreUsuario As Boolean

    ''' <summary>
    ''' SC_CLOSE marks a close by the user; Mono sends its WM_CLOSE only after this returns.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' &H112 is WM_SYSCOMMAND; Windows uses the low four bits of WParam internally, so they are
        ' masked off before comparing with SC_CLOSE (&HF060).
        If m.Msg = &H112 AndAlso (m.WParam.ToInt64() And &HFFF0L) = &HF060L Then m_CierreUsuario = True
        MyBase.WndProc(m)
    End Sub

    Private Sub frmPaciencia_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A Close call from code also reports UserClosing, so the flag from WndProc is what
        ' separates it from a title-bar close; clearing the flag lets the next close go through
        ' unless another SC_CLOSE arrives.
        If e.CloseReason = CloseReason.UserClosing AndAlso m_CierreUsuario Then
            m_CierreUsuario = False
            Me.WindowState = FormWindowState.Minimized
            e.Cancel = True
        End If
    End Sub
End Class
