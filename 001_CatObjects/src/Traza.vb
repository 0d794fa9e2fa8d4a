''' <summary>
''' The program's trace: initTrace opens the TraceSource that modTrazas' ShowError, ShowWarning,
''' ShowInfo and ShowDebug write to, at the given level, with a log file named after the program
''' (FileLogTraceListener's default folder). The program's major version is the event id.
''' </summary>
Public Class Traza
    Public Sub initTrace(ByVal Nivel As SourceLevels)
        Dim Programa = Reflection.Assembly.GetEntryAssembly().GetName()
        mvarVersion = CStr(Programa.Version.Major)
        mvarftraceListener = New Logging.FileLogTraceListener(Programa.Name) With {.BaseFileName = Programa.Name}
        mvarSource = New TraceSource(Programa.Name, Nivel)
        mvarSource.Listeners.Add(mvarftraceListener)
    End Sub
End Class
