Option Strict On
Imports System
Imports System.Collections.Generic
Imports System.Collections

''' <summary>
''' Field objects kept in insertion order, with name lookup that ignores case through an index of
''' upper-cased names.
''' </summary>
Public Class Fields
    Implements IEnumerable

    Private mCol As List(Of Field)
    ''' <summary>
    ''' Maps each upper-cased name to that field's position in mCol; the positions stay valid
    ''' because fields are only appended.
    ''' </summary>
    Private keys As Dictionary(Of String, Integer)

    Friend Sub New()
        mCol = New List(Of Field)
        keys = New Dictionary(Of String, Integer)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    ''' <summary>
    ''' An unknown name yields Nothing, except "FEATUREID", which falls back to the field named
    ''' NINTERNO; if NINTERNO is also absent, the KeyNotFoundException goes to ShowError and the
    ''' result is Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As String) As Field
        Get
            Try
                Dim index As Integer
                If (keys.TryGetValue(UCase(vntIndexKey), index)) Then
                    Item = mCol.Item(index)
                ElseIf (UCase(vntIndexKey) = "FEATUREID") Then
                    Item = mCol.Item(keys("NINTERNO"))
                End If
            Catch ex As Exception
                ShowError("Item", ex, True)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The index is 1-based, so Item(1) returns mCol(0); 0, or any number above Count, throws.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Integer) As Field
        Get
            Item = mCol(vntIndexKey - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mCol.GetEnumerator
    End Function

    ''' <summary>
    ''' Duplicates are found ignoring case, so adding "Id" after "ID" returns False and keeps the
    ''' first field. The key is set to mCol.Count before the append, so the first field maps to 0.
    ''' </summary>
    Public Function Add(ByVal campo As Field) As Boolean
        Try
            Dim index As Integer
            If (Not keys.TryGetValue(UCase(campo.Name), index)) Then
                keys.Add(UCase(campo.Name), mCol.Count)
                mCol.Add(campo)
                Add = True
            Else
                Add = False
            End If
        Catch
            'error: el elemento ya esta en la coleccion
            Add = False
        End Try
    End Function

End Class
