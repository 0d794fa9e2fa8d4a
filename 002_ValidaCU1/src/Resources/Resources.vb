Namespace My.Resources
    ''' <summary>
    ''' The program's own images (the buttons of frmIncluirFXCC), embedded from Resources\*.png.
    ''' </summary>
    Friend Module Resources
        ''' <summary>
        ''' Looks up the embedded stream named Nombre plus ".png" in this assembly; if no resource
        ''' has that exact name there is no stream, and building the Bitmap fails.
        ''' </summary>
        Private Function Imagen(ByVal Nombre As String) As Bitmap
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(Nombre & ".png"))
        End Function

        ''' <summary>
        ''' Every read of these properties builds a new Bitmap, so each caller gets its own separate
        ''' image.
        ''' </summary>
        Friend ReadOnly Property FindHS As Bitmap
            Get
                Return Imagen("FindHS")
            End Get
        End Property

        Friend ReadOnly Property Critical As Bitmap
            Get
                Return Imagen("Critical")
            End Get
        End Property

        Friend ReadOnly Property OK As Bitmap
            Get
                Return Imagen("OK")
            End Get
        End Property
    End Module
End Namespace
