''' <summary>
''' Writes trace events through the shared TraceSource and file listener, which callers must assign,
''' together with mvarVersion, before any call. ShowError builds a text from the executing
''' assembly's EXE name, the title and the exception message, and logs it at Error level through
''' ShowTrace. It also shows that text in a message box unless sinMensajeUsuario is True;
''' ShowWarning, ShowInfo and ShowDebug only log.
''' </summary>
Public Module modTrazas

    Public mvarSource As TraceSource
    Public mvarVersion As String
    Public mvarEventLogListener As EventLogTraceListener
    Public mvarftraceListener As Logging.FileLogTraceListener

    Public Function ShowError(ByVal Titulo As String,
                               Optional ex As Exception = Nothing,
                               Optional sinMensajeUsuario As Boolean = False) As Boolean
        Dim app As cApp
        Dim traceTitulo As String
        Dim mensajeUsuario As String

        app = New cApp(Reflection.Assembly.GetExecutingAssembly)

        If ex IsNot Nothing Then
            mensajeUsuario = "Detectado error: " & app.EXEName & Environment.NewLine & "Módulo     : " & Titulo & Environment.NewLine & _
                            Environment.NewLine & "Descripción:     " & ex.Message
            traceTitulo = "Módulo: " & Titulo & " | Desc: " & ex.Message
        Else
            mensajeUsuario = "Detectado error: " & app.EXEName & Environment.NewLine & "Módulo     : " & Titulo & Environment.NewLine & Environment.NewLine
            traceTitulo = "Módulo: " & Titulo
        End If

        ShowTrace(TraceEventType.Error, traceTitulo)

        If Not sinMensajeUsuario Then MessageBox.Show(mensajeUsuario, "Control de errores", MessageBoxButtons.OK, MessageBoxIcon.Error)

    End Function

    Public Function ShowTrace(ByVal Nivel As System.Diagnostics.TraceEventType, ByVal Texto As String)
        Try
            ' mvarVersion is passed as the numeric event id, so it must convert to Integer. A
            ' failed conversion, or an unset source or listener, is caught and returns False
            ' without logging.
            mvarSource.TraceEvent(Nivel, mvarVersion, Date.Now.ToString + "-" + Texto)
            mvarftraceListener.Flush()
            ' The file listener is flushed and the source closed after each event, so every trace
            ' reaches the log at once.
            mvarSource.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function ShowWarning(ByVal Titulo As String) As Boolean
        ShowTrace(TraceEventType.Warning, Titulo)
    End Function
    Public Function ShowInfo(ByVal Titulo As String) As Boolean
        ShowTrace(TraceEventType.Information, Titulo)
    End Function
    Public Function ShowDebug(ByVal Titulo As String) As Boolean
        ShowTrace(TraceEventType.Verbose, Titulo)
    End Function
End Module
