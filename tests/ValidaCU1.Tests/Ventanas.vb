Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Closes every modal window (MessageBox, dialog) opened under Xvfb while it lives, keeping its
''' texts in Vistos, so that no test waits for a click: it answers Respuesta, or just closes the
''' window when Respuesta is None.
''' </summary>
Friend Class Guarda
    Implements IDisposable
    Public ReadOnly Vistos As New List(Of String)
    Private ReadOnly Respuesta As DialogResult
    Private ReadOnly t As System.Threading.Timer

    Public Sub New(Optional respuesta As DialogResult = DialogResult.None)
        Me.Respuesta = respuesta
        t = New System.Threading.Timer(AddressOf Mira, Nothing, 300, 300)
    End Sub

    Private Sub Mira(o As Object)
        Try
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If f.Modal OrElse f.GetType().Name.Contains("MessageBox") Then
                    Dim txt = f.Text
                    For Each c In f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).Where(Function(c1) c1.FieldType Is GetType(String))
                        txt &= " | " & CStr(c.GetValue(f))
                    Next
                    SyncLock Vistos
                        Vistos.Add(txt)
                    End SyncLock
                    If Respuesta = DialogResult.None Then
                        f.BeginInvoke(New Action(AddressOf f.Close))
                    Else
                        f.BeginInvoke(New Action(Sub() f.DialogResult = Respuesta))
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        t.Dispose()
    End Sub
End Class

''' <summary>Temporary folders of a test class, deleted when it ends.</summary>
Public MustInherit Class ConCarpetas
    Implements IDisposable
    Private ReadOnly Carpetas As New List(Of String)

    Protected Function NuevaCarpeta() As String
        Dim d = Path.Combine(Path.GetTempPath(), Me.GetType().Name & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(d)
        Carpetas.Add(d)
        Return d
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each d In Carpetas
            Directory.Delete(d, True)
        Next
    End Sub
End Class

Friend Module Ventanas
    ''' <summary>The control of the form with that name, wherever it sits.</summary>
    Function Ctl(Of T As Control)(f As Form, nombre As String) As T
        Return DirectCast(f.Controls.Find(nombre, True).Single(), T)
    End Function
End Module
