' Reports errors, warnings, information and debug notes through the Traza object held in G_Traza,
' which Main in modValCU1 creates. Calling any of these before Main has set G_Traza raises a
' NullReferenceException. ShowError builds a long text for a message box and a one-line text for
' the trace. ShowTrace instead writes straight to this module's own TraceSource and listener.
Imports System.Diagnostics
Imports CatObjects

Module modTrazas

    Public mvarSource As TraceSource

    Public mvarVersion As String

    Public mvarEventLogListener As EventLogTraceListener

    Public mvarftraceListener As Logging.FileLogTraceListener
    ''' <summary>
    ''' No result is assigned, so each call returns False, as do ShowWarning, ShowInfo and
    ''' ShowDebug. Pass sinMensajeUsuario as True to trace without showing the box.
    ''' </summary>
    Public Function ShowError(ByVal Titulo As String, Optional ByVal ex As Exception = Nothing, Optional ByVal sinMensajeUsuario As Boolean = False) As Boolean
        Dim strMensaje As String
        Dim strTrozoMensaje As String
        Dim oApp As New cApp(System.Reflection.Assembly.GetExecutingAssembly)
        If Not ex Is Nothing Then
            strMensaje = "Detectado error: " & oApp.EXEName & Environment.NewLine & "Módulo     : " & Titulo & Environment.NewLine & Environment.NewLine & _
                         "Descripción:     " & ex.Message
            strTrozoMensaje = "Módulo: " & Titulo & " | Desc: " & ex.Message
        Else
            strMensaje = "Detectado error: " & oApp.EXEName & Environment.NewLine & "Módulo     : " & Titulo & Environment.NewLine & Environment.NewLine
            strTrozoMensaje = "Módulo: " & Titulo
        End If
        ' Tambien saca un mensaje
        G_Traza.ShowTrace(TraceEventType.Error, strTrozoMensaje)
        If Not sinMensajeUsuario Then MessageBox.Show(strMensaje, "Control de errores", MessageBoxButtons.OK, MessageBoxIcon.Error)

    End Function
    Public Function ShowTrace(ByVal Nivel As TraceEventType, ByVal Texto As String)
        Try

            ' CInt throws if mvarVersion holds no whole number. That failure, or a source or
            ' listener left as Nothing, lands in the Catch and gives False rather than an
            ' exception.
            mvarSource.TraceEvent(Nivel, CInt(mvarVersion), DateTime.Now.ToString & "-" & Texto)
            mvarftraceListener.Flush()
            mvarSource.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function ShowWarning(ByVal Titulo As String) As Boolean
        G_Traza.ShowTrace(TraceEventType.Warning, Titulo)
    End Function
    Public Function ShowInfo(ByVal Titulo As String) As Boolean
        G_Traza.ShowTrace(TraceEventType.Information, Titulo)
    End Function
    Public Function ShowDebug(ByVal Titulo As String) As Boolean
        G_Traza.ShowTrace(TraceEventType.Verbose, Titulo)
    End Function
End Module
