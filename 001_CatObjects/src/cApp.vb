''' <summary>
''' What ShowError tells of the running program: EXEName is the name of the given assembly.
''' </summary>
Friend Class cApp
    Private mvarAssembly As Reflection.Assembly

    Public Sub New(ByVal Ensamblado As Reflection.Assembly)
        mvarAssembly = Ensamblado
    End Sub

    Public ReadOnly Property EXEName() As String
        Get
            Return mvarAssembly.GetName().Name
        End Get
    End Property
End Class
