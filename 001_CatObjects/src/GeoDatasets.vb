''' <summary>
''' Keeps GeoDataSet objects in a Visual Basic Collection keyed by each dataset's Name, so names
''' must be unique. Adding a duplicate, or removing an unknown name, raises an error that ShowError
''' reports. The integer indexer is zero-based and adds one for the one-based Collection. Both
''' indexers return Nothing for a missing position or name instead of throwing. Enumeration follows
''' insertion order.
''' </summary>
Public Class GeoDatasets
    Implements System.Collections.IEnumerable

    Private mCol As Collection

    Public ReadOnly Property Count() As Short
        Get
            Count = mCol.Count
        End Get
    End Property

    Public Sub New()
        MyBase.New
        mCol = New Collection
    End Sub

    Default Public ReadOnly Property Item(ByVal vntIndexKey As Integer) As GeoDataSet
        Get
            Try
                Item = mCol.Item(vntIndexKey + 1) 'vntIndexKey es una posición ordinal. Luego en la colección empieza por 1
            Catch
                Item = Nothing
            End Try
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal vntIndexKey As String) As GeoDataSet
        Get
            Try
                Item = mCol.Item(vntIndexKey)
            Catch
                Item = Nothing
            End Try
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator _
    Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator()
    End Function

    Friend Sub Add(GeoDataset As GeoDataSet)
        Try
            mCol.Add(GeoDataset, GeoDataset.Name)
        Catch ex As Exception
            ShowError("Add", ex, True)
        End Try
    End Sub

    Friend Sub Remove(name As String)
        Try
            mCol.Remove(name)
        Catch ex As Exception
            ShowError("Remove", ex, True)
        End Try
    End Sub

End Class
