' Collects object and measure pairs in slots numbered from 1 and hands the first n slots to
' MatLib.QuickSortObjetos. Afterwards the pairs are read back by rank. Fill slots through MaxItems
' or AddObjeto, call DoSort, and only then read MedidaOrdenada or ObjetoOrdenado.
Namespace Utils
Public Class clsSort

  Public Structure objeto_lista
    Dim Objeto As Object
    Dim Medida As Object
  End Structure

  Private mvarMaxItems As Integer
  Private ListaObjetos() As objeto_lista

  Property MaxItems() As Integer
    Get
      Return mvarMaxItems
    End Get
    Set(ByVal Value As Integer)
      If Value > 0 Then
        ' ReDim without Preserve discards every stored pair, so set MaxItems before adding
        ' objects. A zero or negative value keeps the old array.
        ReDim ListaObjetos(Value - 1)
      End If
      mvarMaxItems = Value
    End Set
  End Property

  Sub DoSort(ByVal nItems As Integer)
    Dim Trim As Boolean

    ' The count is clamped to capacity: asking for 50 items with MaxItems 40 sorts array indices 0
    ' to 39.
    Trim = nItems > mvarMaxItems
    If Trim Then nItems = mvarMaxItems

    MatLib.QuickSortObjetos(ListaObjetos, 0, nItems - 1)

  End Sub

  Function MedidaOrdenada(ByVal Indice As Integer) As Object
    ' An index outside 1 to MaxItems reaches End Function with no Return, so the caller gets
    ' Nothing.
    If Indice < 1 Or Indice > mvarMaxItems Then
    Else
      Return ListaObjetos(Indice - 1).Medida
    End If

  End Function

  Function ObjetoOrdenado(ByVal Indice As Integer) As Object
    If Indice < 1 Or Indice > mvarMaxItems Then
    Else
      Return ListaObjetos(Indice - 1).Objeto
    End If

  End Function

  Public Sub AddObjeto(ByVal Indice As Integer, _
                       ByVal NuevoObjeto As Object, _
                       ByVal Medida As Object)

    If Indice < 1 Then Exit Sub
    If Indice > mvarMaxItems Then
      ' Capacity grows past the requested slot with spare room. Index 100 gives 100*1.2+10 = 130
      ' slots, and index 5 gives 16.
      mvarMaxItems = Indice * 1.2 + 10
      ReDim Preserve ListaObjetos(mvarMaxItems - 1)
    End If

    ListaObjetos(Indice - 1).Objeto = NuevoObjeto
    ListaObjetos(Indice - 1).Medida = Medida

  End Sub

End Class
End Namespace
