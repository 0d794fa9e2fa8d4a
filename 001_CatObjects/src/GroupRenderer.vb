''' <summary>
''' Esta clase se usa para dibujar datos en un Mapa y soportar Leyendas
''' </summary>
Public Class GroupRenderer
    Dim mvarDrawBackground As Boolean
    ''' <summary>
    ''' The array stays Nothing until the first Add, and Count reports 0 then. Every Add grows
    ''' it by exactly one.
    ''' </summary>
    Dim mColRenderer() As Object

    Public ReadOnly Property Count() As Integer
        Get
            'devolver el numero de elementos de la colección
            If mColRenderer Is Nothing Then
                Count = 0
            Else
                Count = mColRenderer.Length
            End If
        End Get
    End Property

    Public Property DrawBackground() As Boolean
        Get
            'usarla para leer el valor de la propiedad en el código.
            DrawBackground = mvarDrawBackground
        End Get
        Set(ByVal Value As Boolean)
            'usarla para establecer el valor de la propiedad en el código.
            mvarDrawBackground = Value
        End Set
    End Property

    ''' <summary>
    ''' Zero-based index straight into the array. An index out of range throws rather than
    ''' returning Nothing.
    ''' </summary>
    Default ReadOnly Property Renderer(ByVal index As Integer) As Object
        Get
            'usarla para hacer referencia a un objeto concreto de la colección,
            'devuelve una instancia figura de la colección.
            Renderer = mColRenderer(index)
        End Get
    End Property

    Public Function Add(ByVal Renderer As Object) As Integer
        'insertarlo ahora en la colección
        If mColRenderer Is Nothing Then
            ReDim mColRenderer(0)
        Else
            ' The upper bound is set to the old Length, so one slot is added. For example,
            ' length 3 becomes bounds 0..3. The new renderer goes in the last slot.
            ReDim Preserve mColRenderer(mColRenderer.Length)
        End If
        mColRenderer(mColRenderer.Length - 1) = Renderer
    End Function

    Public Sub Remove(ByVal index As Integer)
        Dim NuevaColleccion() As Object
        Dim i As Integer

        If mColRenderer Is Nothing OrElse index >= mColRenderer.Length Then
            Exit Sub
        End If

        ' The new array is one element shorter. Later elements shift down one slot as they are
        ' copied.
        ReDim NuevaColleccion(mColRenderer.Length - 2)

        For i = 0 To NuevaColleccion.Length - 1
            If i < index Then
                NuevaColleccion(i) = mColRenderer(i)
            Else
                NuevaColleccion(i) = mColRenderer(i + 1)
            End If
        Next

        mColRenderer = NuevaColleccion
    End Sub

    Public Sub Draw(ByVal MapaDibujo As Object)

    End Sub

End Class
