' Keeps items in a List(Of T) in insertion order, with a dictionary that maps an upper-cased key
' to the item's zero-based position. Integer indexes given to Item and Remove are one-based, while
' Key(i) takes the zero-based position stored in the dictionary. Each removal, and each insert in
' front of an existing item, calls DesplazaClaves to shift the stored positions so that every key
' keeps pointing at the same item.
Imports System.Collections

Public Class Collection(Of T)
    Implements IEnumerable
    'local variable to hold collection
    Private mCol As New List(Of T)
    Private keys As New Dictionary(Of String, Integer)

    Public Function Contains(ByVal value As String) As Boolean
        Try
            ' Looks the string up exactly as given, while Add and Item upper-case keys, so a
            ' lower-case argument does not match.
            Return keys.ContainsKey(value)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub Remove(ByVal vntIndexKey As Integer)
        Try
            Dim obj As Object = mCol.Item(vntIndexKey - 1)
            Dim Entry As KeyValuePair(Of String, Integer)

            ' Remove(2) drops list position 1 and the key stored at 1, then moves keys at position
            ' 2 or above down by one. The loop exits right after changing the dictionary, before
            ' enumeration continues.
            mCol.RemoveAt(vntIndexKey - 1)
            For Each Entry In keys
                If Entry.Value = vntIndexKey - 1 Then
                    keys.Remove(Entry.Key)
                    Exit For
                End If
            Next
            DesplazaClaves(vntIndexKey, -1)
        Catch ex As Exception
            ShowError("Remove", ex, True)
        End Try

    End Sub
    Public Sub Remove(ByVal vntIndexKey As String)
        Try
            ' Position of the keyed item; its key is removed and later keys move down, as in the
            ' integer overload.
            Dim obj As Integer = keys.Item(UCase(vntIndexKey))
            mCol.RemoveAt(obj)
            keys.Remove(UCase(vntIndexKey))
            DesplazaClaves(obj + 1, -1)
        Catch ex As Exception
            ShowError("Error en Collection.Remove.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds Cambio to the position of every key at Desde or above. The keys to move are gathered
    ''' first, as the dictionary cannot be changed while it is enumerated.
    ''' </summary>
    Private Sub DesplazaClaves(ByVal Desde As Integer, ByVal Cambio As Integer)
        Dim auxkeys As New Dictionary(Of String, Integer)
        For Each Entry As KeyValuePair(Of String, Integer) In keys
            If Entry.Value >= Desde Then
                auxkeys.Add(Entry.Key, Entry.Value)
            End If
        Next
        For Each Entry As KeyValuePair(Of String, Integer) In auxkeys
            keys(Entry.Key) = Entry.Value + Cambio
        Next
    End Sub

    Public Sub Clear()
        'remove all objects from the collection
        mCol.Clear()
        keys.Clear()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mCol.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal vntIndexKey As String) As T
        Get
            Try
                Dim index As Integer
                ' A missing key returns Nothing, except that FEATUREID falls back to the item
                ' keyed NINTERNO.
                If keys.TryGetValue(UCase(vntIndexKey), index) Then
                    Return mCol.Item(index)
                ElseIf UCase(vntIndexKey) = "FEATUREID" Then
                    Return mCol.Item(keys("NINTERNO"))
                End If
            Catch ex As Exception
                ShowError("Item", ex, True)
            End Try
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Integer) As T
        Get
            ' Throws when the index is 0 or above Count.
            Return mCol.Item(vntIndexKey - 1) ' miramos si nos han dado un numero para leer el objeto
        End Get
    End Property
    Public ReadOnly Property Key(ByVal i As Integer) As String
        Get
            ' Linear scan for the key stored at zero-based position i; returns Nothing if no key
            ' has that position.
            For Each Entry As KeyValuePair(Of String, Integer) In keys
                If Entry.Value = i Then
                    Return Entry.Key
                End If
            Next
        End Get
    End Property


    Public Function GetEnumerator() As System.Collections.IEnumerator _
              Implements System.Collections.IEnumerable.GetEnumerator
        Return mCol.GetEnumerator()
    End Function

    Public Function Add(ByVal objeto As T, Optional ByVal Key As String = "", Optional ByVal Before As String = "") As Boolean
        Try
            If Key <> "" Then
                ' The key is added before the item, so a duplicate key throws before the list
                ' changes and Add returns False. The stored position is the count before the item
                ' is added.
                keys.Add(UCase(Key), mCol.Count)
                mCol.Add(objeto)
            ElseIf Before <> "" Then
                Try
                    Dim index As Integer
                    ' Before is read only when Key is empty. It is a one-based position when
                    ' numeric and otherwise the key of the item to insert in front of; the
                    ' inserted item gets no key.
                    If EsNumero(Before) Then
                        index = Val(Before) - 1
                    Else
                        index = keys(UCase(Before))
                    End If
                    mCol.Insert(index, objeto)
                    ' Keys at the insert position or after move up by one to follow their items.
                    DesplazaClaves(index, 1)
                Catch ex As System.Collections.Generic.KeyNotFoundException
                    ' An unknown Before key appends the item instead.
                    mCol.Add(objeto)
                End Try
            Else
                mCol.Add(objeto)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


End Class
