''' <summary>
''' Keeps objects paired with a sort value. Callers use 1-based positions (AddObjeto,
''' ObjetoOrdenado, MedidaOrdenada), which are stored at index minus one.
''' </summary>
Public Class clsSort
    '/// <summary>
    '/// clase para ordenar un conjunto de objetos por un campo numérico
    '/// </summary>

    '/// <summary>
    '/// definimos una estructura o registro, que posteriormente definimos como array y
    '/// nos permite almacenar un objeto junto con un valor que queremos rdenar
    '/// </summary>
    Public Structure objeto_lista
        Dim Objeto As Object
        Dim Medida As Object
    End Structure
    Private mvarMaxItems As Integer
    Private ListaObjetos() As objeto_lista
    Friend Property MaxItems() As Integer
        '/// <summary>
        '/// Número de Oidtes
        '/// </summary>
        Get
            Return mvarMaxItems
        End Get
        '/// <summary>
        '/// Set del número de objetos contenidos (es Friend para limitar su visibilidad)
        '/// </summary>
        Set(ByVal Value As Integer)
            ' A zero or negative value leaves the array as it is but still becomes MaxItems.
            If Value > 0 Then
                ' ReDim without Preserve drops every item added so far, so set MaxItems before
                ' adding.
                ReDim ListaObjetos(Value - 1)
            End If
            mvarMaxItems = Value
        End Set
    End Property
    '/// <summary>
    '/// Ordena los Items
    '/// </summary>
    '/// <param name="nItems">Número de items</param>
    '/// <remarks>Usa quicksort</remarks>
    Friend Sub DoSort(ByVal nItems As Integer)
        ' Only the first nItems slots are sorted, and never more than MaxItems.
        Dim mayor As Boolean = nItems > mvarMaxItems
        If mayor Then nItems = mvarMaxItems
        QuickSortObjetos(ListaObjetos, 0, nItems - 1)
    End Sub

    '/// <summary>
    '/// Devuelve la medida ordenada  tras el proceso de ordenación
    '/// </summary>
    '/// <param name="Indice">Índice</param>
    '//[u05.10.2015]
    Friend Function MedidaOrdenada(ByVal Indice As Integer) As Object
        ' An out-of-range position returns Nothing instead of throwing.
        If Indice < 1 Or Indice > mvarMaxItems Then
            Exit Function
        Else
            Return ListaObjetos(Indice - 1).Medida
        End If
    End Function

    '/// <summary>
    '/// Devuelve el objeto en la posición indicada tras el proceso de ordenación
    '/// </summary>
    '/// <param name="Indice">Índice</param>
    Friend Function ObjetoOrdenado(ByVal Indice As Integer) As Object
        If Indice < 1 Or Indice > mvarMaxItems Then
            Exit Function
        Else
            Return ListaObjetos(Indice - 1).Objeto
        End If
    End Function

    '/// <summary>
    '/// Añade un objeto a la lista
    '/// </summary>
    '/// <param name="Indice">Posición que ocupa el objeto</param>
    '/// <param name="NuevoObjeto">Objeto a aadir</param>
    '/// <param name="Medida">Valor por el que se va a ordenar</param>
    Public Sub AddObjeto(ByVal Indice As Integer, ByVal NuevoObjeto As Object, ByVal Medida As Object)
        '[u11.07.2006]
        If Indice < 1 Then
            Exit Sub
        Else
            ' Going past capacity grows it with headroom. For example, Indice 50 gives MaxItems 50
            ' * 1.2 + 10 = 70.
            If Indice > mvarMaxItems Then
                'se supone que no lo vamos a superdimensionar, por tanto
                mvarMaxItems = Indice * 1.2 + 10
                ReDim Preserve ListaObjetos(mvarMaxItems - 1)
            End If
        End If
        ' Position Indice is stored in slot Indice - 1.
        ListaObjetos(Indice - 1).Objeto = NuevoObjeto
        ListaObjetos(Indice - 1).Medida = Medida
    End Sub

End Class
