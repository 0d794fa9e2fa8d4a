Public Class FrmVentanaMensajes
    Public G_Cancelar As Boolean
    Public G_Ficherolog As String
    Public G_FicheroResumen As String
    Public rutaInformeHTML As String

    ' --------------------------------------------------------------------
    ' Subrutina que activa la imagen correspondiente al resultado
    ' del proceso:
    ' En IMAGELIST1 se cargan las distintas imágenes con keys
    '  Los formularios que ejecuten este MsgBox puede usar asi:
    '  frmMensaje.ImagenResultado "Sad"
    '  (la key de la imagen) y muestra el icono correspondiente
    '  al estado o resultado del proceso
    ' --------------------------------------------------------------------
    Public Sub ImagenResultado(Imagen As String)
        ' ImageList returns Nothing for an unknown key, which clears the picture. The designer
        ' defines the keys Happy, Admiracion, Sad, Stop and Trabajando.
        Me.ImgCarga.Image = Me.ImageList1.Images.Item(Imagen)
    End Sub

    Private Sub Form_Load()
        ' establece el icono del formulario que indica proceso activo
        Try
            Me.ImgCarga.Image = Me.ImageList1.Images.Item("Stop")
        Catch ex As Exception
            ShowError("Form_Load", Nothing, False)
        End Try
    End Sub


    Private Sub LblMensajes_Change()
        ' --------------------------------------------------------------
        ' ajusta el tamaño del form en función del tamaño de los mensajes
        ' --------------------------------------------------------------
        Try

            Dim Alto As Integer
            If Me.LblMensajes.Height > Me.ImgCarga.Height Then
                Alto = Me.LblMensajes.Height
            Else
                Alto = Me.ImgCarga.Height
            End If

            ' calcula el tamaño del formulario
            Me.Height = 135 + 270 + Me.LblMensajes.Top + Alto + 200 + Me.cmdAceptar.Height + 100

            ' situa el botón aceptar
            Me.cmdAceptar.Top = Me.Height - Me.cmdAceptar.Height - 100 - (135 + 270)

            Me.ImgCarga.Top = Me.LblMensajes.Top + (Alto - Me.ImgCarga.Height) / 2

        Catch ex As Exception
            ShowError("LblMensajes_Change", Nothing, False)
        End Try
    End Sub

    ''' <summary>
    ''' While the job runs, the window is only hidden, because disposing it would also dispose
    ''' BackgroundWorker1. Completion makes it visible again.
    ''' </summary>
    Private Sub cmdAceptar_Click(sender As Object, e As EventArgs) Handles cmdAceptar.Click
        ' cierra la ventana
        If Me.BackgroundWorker1.IsBusy = True Then
            ' esta ejecutándose en segundo plano
            Me.Visible = False
        Else
            Me.Dispose()
        End If
    End Sub


    Private Sub cmdVerInforme_Click(sender As Object, e As EventArgs) Handles cmdVerInforme.Click
        ' Abre el documento con el programa asociado por defecto al tipo de documento
        Try
            ' TypeOf ... Is is False when FormFichero is Nothing, so the shell path is then used.
            If TypeOf FormFichero Is System.Windows.Forms.Form Then
                FormFichero.MuestraFicheroLog(Me.G_Ficherolog)
                FormFichero.Show()
                FormFichero.BringToFront()
            Else
                Dim p As New System.Diagnostics.Process()
                ' With a file path, the shell opens it in the program associated with its
                ' extension.
                AbrirConProgramaAsociado(Me.G_Ficherolog)
            End If
        Catch ex As Exception
            MessageBox.Show("Error abriendo el fichero " & G_Ficherolog, "No se puede mostrar el documento", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

    Private Sub cmdInformesHTML_Click(sender As Object, e As EventArgs) Handles cmdInformesHTML.Click
        ' Lanza en el navegador el informe en formato HTML
        Try
            ' A path or URL opens in the default browser (through xdg-open under Mono, where a missing
            ' file is xdg-open's own failure). Elsewhere a missing file throws and ShowError reports it.
            AbrirConProgramaAsociado(Me.rutaInformeHTML)

        Catch ex As Exception
            ShowError("cmdInformesHTML_Click", ex, False)
        End Try
    End Sub


#Region " Ejecucion en segundo plano "


#End Region


    ''' <summary>
    ''' Ejecuta el proceso en segundo plano y mostrando información en el formulario
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EjecutaEnSegundoPlano(NombreProceso As String, Worker As iWorker)
        Try

            ' The window stays hidden while the job runs. RunWorkerCompleted shows it again,
            ' except on -1.
            Me.Visible = False

            Me.Text = NombreProceso

            ' Cambiar icono al de trabajando
            Me.ImgCarga.Image = Me.ImageList1.Images.Item("Trabajando")

            Me.txtProgreso.Visible = True
            Me.txtProgreso.Text = "Progreso del proceso:"
            Me.LblMensajes.Text = "TRABAJANDO..."
            Me.cmdVerInforme.Visible = False
            Me.cmdInformesHTML.Visible = False
            ' mvarWorker belongs to this window. It must be set before RunWorkerAsync, because
            ' DoWork reads it.
            mvarWorker = Worker
            ' If the worker is already busy, this throws and ShowError reports it.
            Me.BackgroundWorker1.RunWorkerAsync(1)

        Catch ex As Exception
            ShowError("EjecutaEnSegundoPlano", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Trabaja en segundo plano
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            Dim arg = CInt(e.Argument)
            Dim Worker As System.ComponentModel.BackgroundWorker = CType(sender, ComponentModel.BackgroundWorker)

            Worker.ReportProgress(0, "Comienzo proceso: " & DateTime.Now.ToShortDateString)

            ' Ejecuta el proceso
            mvarWorker.BackGroundWorker = Worker
            ' EjecutaProceso runs on the worker thread and its value becomes e.Result. If an
            ' exception is caught below, e.Result is set to 1 so the completed handler reports
            ' errors.
            e.Result = mvarWorker.EjecutaProceso
            ' This is reached only when the process returns normally. The iWorker keeps its
            ' BackgroundWorker reference only for the length of the run.
            mvarWorker.BackGroundWorker = Nothing


            Worker.ReportProgress(100, "Fin proceso: " & DateTime.Now.ToShortDateString)

        Catch ex As Exception
            e.Result = 1
            ShowError("BackgroundWorker1_DoWork", ex, False)
        End Try

    End Sub

    Private Sub BackgroundWorker1_ProgressChange(sender As Object, e As ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        Try
            ' This runs on the UI thread. Each call appends a line such as "100% Fin proceso:
            ' <date> <time>". If UserState is Nothing, ToString throws and ShowError reports it.
            Me.txtProgreso.Text() = Me.txtProgreso.Text() & General.vbCrLf & e.ProgressPercentage.ToString & "% " & e.UserState.ToString & " " & Date.Now.ToLongTimeString
        Catch ex As Exception
            ShowError("BackgroundWorker1_ProgressChange", ex, False)
        End Try

    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        Try
            ' -1 disposes the window, any value above 0 shows "Sad", and 0 or any other negative
            ' value shows "Happy".
            Dim Resultado = CInt(e.Result)


            Me.G_Ficherolog = modCadenas.Trim(mvarWorker.FicheroLog)
            Me.rutaInformeHTML = modCadenas.Trim(mvarWorker.rutaInformeHTML)
            ' An empty path hides its button, so Process.Start never gets an empty string from
            ' these buttons.
            Me.cmdVerInforme.Visible = Me.G_Ficherolog <> ""
            Me.cmdInformesHTML.Visible = Me.rutaInformeHTML <> ""

            If Resultado = -1 Then
                Me.Dispose()
                Exit Sub
            ElseIf Resultado > 0 Then
                Me.ImagenResultado("Sad")
                Me.LblMensajes.Text = "Ha habido errores" & Environment.NewLine &
                    "Pulse en [Ver Informe] para ver el detalle."
            Else
                Me.ImagenResultado("Happy")
                Me.LblMensajes.Text = "El proceso se ha realizado correctamente" & Environment.NewLine &
                    "Pulse en [Ver Informe] para ver el detalle."
            End If

            ' muestra el formulario mensaje
            Me.Visible = True
            BringToFront()

        Catch ex As Exception
            ShowError("BackgroundWorker1_RunWorkerCompleted", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Implementers receive BackGroundWorker before EjecutaProceso runs and Nothing after it.
    ''' EjecutaProceso runs off the UI thread, so it reports text through that worker's
    ''' ReportProgress. It returns -1 to close the window silently, more than 0 for errors, and 0
    ''' for success.
    ''' </summary>
    Public Interface iWorker
        ''' <summary>
        ''' Tiene que contener un componente BackGrounWorker que se lanza en segundo plano.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        WriteOnly Property BackGroundWorker As System.ComponentModel.BackgroundWorker

        ''' <summary>
        ''' Devuelve el fichero de trazas o resumen al finalizar el proceso
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        ReadOnly Property FicheroLog As String
        ' Genera el informe html y almacena en la ruta
        ReadOnly Property rutaInformeHTML As String

        ''' <summary>
        ''' Ejecuta el proceso y obtiene el resultado.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function EjecutaProceso() As Integer

    End Interface
    ''' <summary>
    ''' Trabajador o proceso en segundo plano.
    ''' Se puede ejecutar el requerido ya que implementa el tipo específico
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarWorker As iWorker

    Private Sub FrmVentanaMensajes_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If Me.BackgroundWorker1.IsBusy = True Then
                'Impide cerrar el formulario mientras se está ejecutando un proceso
                Me.Visible = True
                ' Closing is refused while busy, so the worker and its completion handler keep a
                ' live form.
                e.Cancel = True
            End If
        Catch ex As Exception
            ShowError("FrmVentanaMensajes_FormClosing", ex, False)
        End Try

    End Sub
End Class
