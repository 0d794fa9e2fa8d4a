''' <summary>
''' Keeps a list of strings together with a dictionary that maps each string's upper-cased text to
''' its position in the list. The dictionary lets Add reject duplicates without regard to case and
''' lets Find answer without scanning. The list and the dictionary must stay in step: Clear empties
''' both, Add appends to both, and Sort reorders the list and then rebuilds every dictionary entry
''' from the new order.
''' </summary>
Public Class Strings
    Implements System.Collections.IEnumerable

    Private mCol As New ArrayList
    ''' <summary>
    ''' Key is UCase of the string and value is its index in mCol, so "abc" and "ABC" share one
    ''' entry.
    ''' </summary>
    Private keys As New Dictionary(Of String, Integer)
    Sub Clear()
        mCol.Clear()
        keys.Clear()
    End Sub
    ''' <summary>
    ''' Returns False for a case-insensitive duplicate or an ArgumentException, and True once the
    ''' string is stored; any other exception is rethrown carrying only its message.
    ''' </summary>
    Function Add(Cadena As String) As Boolean
        Add = False
        Try
            Dim index As Integer
            If keys.TryGetValue(UCase(Cadena), index) = False Then
                ' mCol.Count read before the append equals the index the new string is about to
                ' take.
                keys.Add(UCase(Cadena), mCol.Count)
                mCol.Add(Cadena)
            Else
                Exit Function
            End If
            Add = True
        Catch ex As System.ArgumentException
        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Returns -1 when the name is absent or its position is below startPos. Names are unique, so
    ''' startPos only filters: an item at 2 with startPos 3 gives -1.
    ''' </summary>
    Public Function Find(itemName As String, Optional startPos As Integer = 0) As Integer


        Try

            Dim index As Integer
            If keys.TryGetValue(UCase(itemName), index) = True Then
                If startPos > index Then
                    Find = -1
                    Exit Function
                End If
                Find = index
            Else
                Find = -1
            End If

        Catch ex As Exception
            ShowError("Find", ex, True)
        End Try

    End Function

    Default ReadOnly Property Item(index) As String
        Get
            Try
                Item = mCol(index)
            Catch ex As Exception
                ShowError("Item", ex, True)
            End Try

        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = 0
            Try
                Count = mCol.Count
            Catch ex As Exception
                ShowError("Count", ex, True)
            End Try

        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Nothing
        Try
            GetEnumerator = mCol.GetEnumerator
        Catch ex As Exception
            ShowDebug("GetEnumerator. Error: " & ex.Message)
        End Try
    End Function
    Public Sub Sort(Optional sortOrder As StringsOrderConstants = StringsOrderConstants.moAsciiOrderAscending)

        Try
            Dim i As Object


            ' Ordinal order compares character codes, so "B" sorts before "a"; the other branch
            ' uses the list's default, culture-aware comparison.
            If sortOrder = StringsOrderConstants.moAsciiOrderAscending Or sortOrder = StringsOrderConstants.moAsciiOrderDescending Then
                mCol.Sort(StringComparer.Ordinal)
            Else
                mCol.Sort()
            End If
            ' Descending orders come from reversing the ascending sort.
            If sortOrder = StringsOrderConstants.moLexicalOrderDescending Or sortOrder = StringsOrderConstants.moAsciiOrderDescending Then mCol.Reverse()
            keys.Clear()
            For Each i In mCol
                ' keys.Count before each Add equals the position of i, so entries are rebuilt as
                ' 0, 1, 2… in the new order; Add's duplicate check means no key repeats here.
                keys.Add(UCase(i), keys.Count)
            Next
        Catch ex As Exception
            ShowError("Sort", ex, True)
        End Try

    End Sub
End Class
