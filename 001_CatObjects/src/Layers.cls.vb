Imports System.Collections.ObjectModel

''' <summary>
''' Wraps a one-based VB Collection, while the public indexes are zero-based, so every index is
''' shifted by 1 on the way in.
''' </summary>
Public Class Layers
    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' Cached value that is refreshed only when Count is read.
    ''' </summary>
    Private mvarCount As Integer
    Private mColLayers As Collection

    Sub New()
        mColLayers = New Collection()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            'Valor que devuelve el nuemer de elementos de la coleción
            If mColLayers Is Nothing Then
                mvarCount = 0
            Else
                mvarCount = mColLayers.Count
            End If

            Count = mvarCount
        End Get
    End Property

    ''' <summary>
    ''' Añade una nueva capa al mapa (The Add method adds a new layer to the map. 
    ''' An arbitrary number can be added using the "Add" method.)
    ''' </summary>
    ''' <param name="layer">Objeto capa</param>
    Public Function Add(ByVal layer As Object) As Boolean
        Try
            'insertarlo ahora en la colección
            If mColLayers Is Nothing Then
                mColLayers = New Collection
            End If

            Try
                ' Late bound: layer must expose name and file. With no name, the key is the
                ' upper-cased file name.
                If layer.name Is Nothing Then
                    mColLayers.Add(layer, UCase$(FileName(layer.file)))
                Else
                    ' Collection keys must be unique, and VB Collection keys ignore case. A
                    ' duplicate key throws, is only logged, and the layer is not added.
                    mColLayers.Add(layer, layer.name)
                End If
                Add = True
            Catch ex As Exception
                ShowDebug("Layers.Add Error: " + ex.Message)
            End Try
        Catch ex As Exception
            ShowDebug("Layers.Add Error: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Limpiar la colección de Capas
    ''' </summary>
    ''' <remarks>La colección luego se debería vaciar de Capas(puntero a Nothing) y los
    ''' objetos recolectados vía garbage collector.</remarks>
    Public Sub Clear()
        'borrar todos los elementos de la colección
        mColLayers.Clear()
    End Sub

    ''' <summary>
    ''' Indexador pro Layer x Indice
    ''' </summary>
    ''' <value>Integer</value>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Object
        'usarla para hacer referencia a un objeto concreto de la colección,
        'devuelve una instancia figura de la colección.
        Get
            Try
                ' Zero-based index converted to one-based. An index out of range gives Nothing
                ' instead of throwing.
                Item = mColLayers(index + 1)
            Catch ex As Exception
                Item = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Indexador pro Layer x Clave
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Key As String) As Object
        'usarla para hacer referencia a un objeto concreto de la colección,
        'devuelve una instancia figura de la colección.
        Get
            Try
                ' A missing key gives Nothing rather than throwing.
                Item = mColLayers(Key)
            Catch ex As Exception
                Item = Nothing
            End Try
        End Get
    End Property

    Public Sub MoveTo(ByVal fromIndex As Integer, ByVal toIndex As Integer)
        'Mueve un Layer(capa) de una posición a otra MoveTo Method
        'The MoveTo method moves a layer fromIndex to a toIndex layer index in the Layers collection.
        Dim colTemp As Collection
        Dim iIndex As Integer
        Dim obj As Object
        Dim cLayerName As String

        Try
            ' Converts both indexes to the one-based Collection indexes.
            fromIndex += 1
            toIndex += 1

            If (fromIndex = toIndex) Then
                Exit Sub
            End If

            ' Comprobar que los índices son válidos.
            If (fromIndex <= mColLayers.Count) And _
                (toIndex <= mColLayers.Count) Then
                colTemp = New Collection()
                obj = mColLayers(fromIndex)

                'Para poder mantener el mismo nombre de capa que tenia antes haremos lo siguiente:
                cLayerName = ""
                ' Keys are read again so every layer keeps its old key in the rebuilt collection.
                cLayerName = mColLayers.Key(fromIndex - 1)

                ' Copies every layer except the moved one, in order, and inserts the moved one
                ' beside the layer at toIndex. For example, with layers A,B,C,D, MoveTo(0,2) gives
                ' B,C,A,D and MoveTo(3,1) gives A,D,B,C.
                For iIndex = 1 To mColLayers.Count
                    If iIndex <> fromIndex Then
                        Dim sKey As String
                        sKey = mColLayers.Key(iIndex - 1)
                        If iIndex = toIndex Then
                            If fromIndex > toIndex Then
                                ' Layer moving down.
                                colTemp.Add(obj, cLayerName)
                                colTemp.Add(mColLayers(iIndex), sKey)
                            Else
                                ' Layer moving up.
                                colTemp.Add(mColLayers(iIndex), sKey)
                                colTemp.Add(obj, cLayerName)
                            End If
                        Else
                            colTemp.Add(mColLayers(iIndex), sKey)
                        End If
                    End If
                Next
                ' The collection is swapped in only after the full rebuild, so a failure partway
                ' leaves the old order intact.
                mColLayers = colTemp
            End If

        Catch ex As Exception
            ShowError("MoveTo", ex, True)
        End Try
    End Sub


    Public Sub MoveToBottom(ByVal index As Integer)
        'The MoveToBottom method moves the layer 
        'at the specified index to the bottom of the layers.
        Try
            ' Bottom is index 0.
            MoveTo(index, 0)
        Catch ex As Exception
            ShowError("MoveToBottom", ex, True)
        End Try
    End Sub


    Public Sub MoveToTop(ByVal index As Integer)
        'The MoveToTop method moves the layer 
        'at the specified index to the top of the layers.
        Try
            ' Top is the last index, Count - 1.
            MoveTo(index, mColLayers.Count() - 1)
        Catch ex As Exception
            ShowError("MoveToTop", ex, True)
        End Try
    End Sub


    Public Sub Remove(ByVal index As Integer)
        'Las capas se Referencian por su indice comenzando por 0
        Try
            Dim objOldMember As Object
            objOldMember = mColLayers(index + 1)
            ' Zero-based index converted to one-based. An index out of range raises an error,
            ' which is shown and not rethrown.
            mColLayers.Remove((index + 1))
        Catch ex As Exception
            ShowError("Remove", ex, True)
        End Try
    End Sub


    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates in collection order, from the bottom layer at index 0 upwards.
        Return mColLayers.GetEnumerator
    End Function

End Class
