' Shows a progress window for a long process. The caller advances the bar with AumentaBarraProceso
' and can ask CalculaTiemporestante for an estimate from the start time. After a Yes confirmation,
' the Cancelar button sets the public G_Cancelar flag for the calling code to read. WndProc and
' FormClosing work as a pair, so the window's close command minimises the form instead of closing
' it.
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Public Class frmPaciencia

    Private Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal _
          lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As _
          Integer, ByVal hwndCallback As Integer) As Integer

    Private Declare Function mciGetErrorString Lib "winmm.dll" Alias "mciGetErrorStringA" (ByVal _
          dwError As Integer, ByVal lpstrBuffer As String, ByVal uLength As Integer) As Integer

    Private Declare Function GetShortPathName Lib "kernel32.dll" Alias "GetShortPathNameA" _
    (ByVal lpszLongPath As String, ByVal lpszShortPath As String, _
     ByVal cchBuffer As Integer) As Integer

    Private Const WS_CHILD = &H40000000

    Public G_Cancelar As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Assumes the rate so far stays constant, so remaining = elapsed × (Maximum − Value) / Value.
    ''' Example: 30 s elapsed at Value 25 of Maximum 100 gives 30 × 75 / 25 = 90 s, which the
    ''' minutes branch shows as "1 minutos 30 segundos". If no time has passed or the bar is still
    ''' at zero, an empty string is returned.
    ''' </summary>
    Public Function CalculaTiemporestante(ByVal HoraInicio As Date) As String
        Dim TRestante As Double
        Dim Maxim As Double
        Dim Avance As Double
        Dim Tacum As Double
        Dim Res As String = ""

        Tacum = DateTime.Now.Subtract(HoraInicio).TotalSeconds()
        TRestante = 0

        If Tacum > 0 Then
            Maxim = ProgressBar1.Maximum
            Avance = ProgressBar1.Value
            ' This guard stops a division by zero before the bar has moved.
            If Avance > 0 Then
                TRestante = Tacum * ((Maxim - Avance) / Avance)

                'obtenemos el tiempo restante a partir del avance

                If TRestante < 60 Then
                    Res = CStr(Math.Floor(TRestante)) & " segundos"
                ElseIf TRestante < 3600 Then
                    Dim minut As Integer
                    minut = Math.Floor(TRestante / 60)
                    Res = CStr(minut) & " minutos " & CStr(Math.Floor(TRestante) - (60 * minut)) & " segundos"
                ElseIf TRestante < 86400 Then
                    Dim h As Integer
                    Dim m As Integer
                    ' Minutes are computed first and hours from them. For example, 5400 s gives m
                    ' = 90, h = 1 and "1 horas 30 minutos".
                    m = Math.Floor(TRestante / 60)
                    h = Math.Floor(m / 60)
                    Res = CStr(h) & " horas " & m - (60 * h) & " minutos"
                ElseIf TRestante < 31557600 Then
                    Dim d As Integer
                    Dim h As Integer
                    ' Whole hours come first, then days. 31557600 s is 365.25 days; past that, "
                    ' años" is returned without a count.
                    h = Math.Floor(TRestante / 3600)
                    d = Math.Floor(h / 24)
                    Res = CStr(d) & " dias " & CStr(h - (24 * d)) & " horas"
                Else
                    Res = " años"
                End If
            End If
        End If
        Return Res
    End Function

    Friend WriteOnly Property FicheroAVI() As String
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Steps the bar by one and wraps back to Minimum once Maximum is reached. The wrap also lowers
    ''' Value, so later CalculaTiemporestante estimates are based on the smaller value.
    ''' </summary>
    Friend Sub AumentaBarraProceso()
        Try
            If ProgressBar1.Value < ProgressBar1.Maximum Then
                ProgressBar1.Value = ProgressBar1.Value + 1
            Else
                ProgressBar1.Value = ProgressBar1.Minimum
            End If
        Catch ex As Exception
            modTrazas.ShowDebug("AumentaBarraProceso. Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This only sets the flag, so the process stops only when the code running it checks
    ''' G_Cancelar. Answering No clears a flag that was set earlier.
    ''' </summary>
    Private Sub btnCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        Try

            Dim Respuesta As DialogResult

            Respuesta = MessageBox.Show("¿Esta seguro de querer detener el proceso?", _
              "Atención", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If Respuesta = System.Windows.Forms.DialogResult.Yes Then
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
        ' &H112 is WM_SYSCOMMAND and &HF060 is SC_CLOSE. The low four bits of WParam are masked
        ' off because the system uses them for its own purposes.
        If m.Msg = &H112 AndAlso (m.WParam.ToInt64() And &HFFF0L) = &HF060L Then m_CierreUsuario = True
        MyBase.WndProc(m)
    End Sub

    Private Sub frmPaciencia_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A close is turned into minimising only when the system close command flagged it. A Close
        ' call from code raises UserClosing too, but without the flag it goes ahead. The flag is
        ' reset so each close command is absorbed once.
        If e.CloseReason = CloseReason.UserClosing AndAlso m_CierreUsuario Then
            m_CierreUsuario = False
            Me.WindowState = FormWindowState.Minimized
            e.Cancel = True
        End If
    End Sub

End Class
