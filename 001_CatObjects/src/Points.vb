' Holds an ordered list of points that serves both as a GeoJSON MultiPoint and as one part inside
' a Parts object. When the optional parent link is set, each method that changes the list calls
' the parent's setRecalcular. The parent then rebuilds its flat coordinate arrays from the changed
' list.
Option Strict Off
Option Explicit On
Imports System.Linq

<ComClass("E87A29D9-0ED4-470D-B9EB-BF30D2A3E9BD")>
Public Class Points
    Inherits Shape
    Implements System.Collections.IEnumerable
    Const MAX_DOUBLE = 1.79769313486231E+308

    ''' <summary>
    ''' The collection is addressed from 1, so public zero-based indexes are shifted by 1.
    ''' </summary>
    Private mCol As New Collection(Of Point)
    Private mvarExtent As Rectangle 'local copy
    ''' <summary>
    ''' Set by Parts when this list is added or read; Parts.Remove and Parts.Dispose clear it. While
    ''' set, edits here mark the parent stale.
    ''' </summary>
    Private mvarPadreAddress As Parts
    Public Overrides Property type() As String
        Get
            Return "MultiPoint"
        End Get
        Set(ByVal value As String)
            If value <> "MultiPoint" Then
                Throw New System.Exception("type debería ser MultiPoint")
            End If
        End Set
    End Property

    Public Property coordinates As List(Of List(Of Double))
        Get
            Try
                coordinates = New List(Of List(Of Double))

                ' Each point becomes an [x, y] pair rounded to 8 decimals; Z is left out.
                For gg As Integer = 1 To mCol.Count
                    Dim pp As CatObjects.Point
                    Dim arr As List(Of Double)
                    pp = mCol(gg)
                    arr = New List(Of Double)
                    arr.Add(Math.Round(pp.X, 8))
                    arr.Add(Math.Round(pp.Y, 8))
                    coordinates.Add(arr)
                Next
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As List(Of List(Of Double)))
            Dim lPoint As Point
            Try
                ' New points are appended to the existing ones without clearing them. If a pair is
                ' bad, the error is reported and the points before it are kept.
                For Each par As List(Of Double) In value
                    lPoint = New CatObjects.Point()
                    lPoint.X = par(0)
                    lPoint.Y = par(1)
                    Add(lPoint)
                Next
            Catch ex As Exception
                ShowError("coordinates", ex, False)
            End Try
        End Set
    End Property

    Public WriteOnly Property PadreAddress() As CatObjects.Parts
        Set(ByVal Value As CatObjects.Parts)
            mvarPadreAddress = Value
        End Set
    End Property
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Makes a deep copy: each point is duplicated with X, Y and Z.
    ''' </summary>
    Public Sub New(ByVal lPoints As Points)
        Dim cPoint As CatObjects.Point
        Dim lPoint As CatObjects.Point
        Dim puntero As Integer
        For puntero = 0 To lPoints.Count - 1
            lPoint = lPoints.Item(puntero)
            cPoint = New CatObjects.Point(lPoint)
            mCol.Add(cPoint)
        Next puntero
    End Sub

    ''' <summary>
    ''' Stores a new point holding only X and Y of the argument, so later changes to the caller's
    ''' point do not affect this list and Z is not copied.
    ''' </summary>
    Public Sub Add(ByVal Punto As Point, Optional ByVal sKey As String = "")
Dim objnewmember As CatObjects.Point
        objnewmember = New CatObjects.Point()
        objnewmember.X = Punto.X
        objnewmember.Y = Punto.Y

        If Len(sKey) = 0 Then
            mCol.Add(objnewmember)
        Else
            mCol.Add(objnewmember, sKey)
        End If

        'Se borra el extent
        mvarExtent = Nothing

        'Le decimos al padre que actualice
        If Not mvarPadreAddress Is Nothing Then
            mvarPadreAddress.setRecalcular = -1
        End If
    End Sub

    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As CatObjects.Point
        Get
            ' A number, or a string that looks like one, is a zero-based index; any other value is
            ' a key.
            If IsNumeric(vntIndexKey) Then
                Return mCol.Item(CInt(vntIndexKey) + 1)
            End If
            Return mCol.Item(vntIndexKey)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mCol.Count
        End Get
    End Property

    Public Overrides ReadOnly Property Extent() As CatObjects.Rectangle
        Get
            ' Measured from scratch on every call when there are points; Top holds the largest Y
            ' and Bottom the smallest Y.
            If mCol.Count > 0 Then
                mvarExtent = New CatObjects.Rectangle
                'Recoger el punto inicial
                mvarExtent.Top = mCol.Item(1).Y
                mvarExtent.Bottom = mCol.Item(1).Y
                mvarExtent.Right = mCol.Item(1).X
                mvarExtent.Left = mCol.Item(1).X
                Dim puntero As Integer
                For puntero = 2 To mCol.Count
                    If mCol.Item(puntero).X < mvarExtent.Left Then mvarExtent.Left = mCol.Item(puntero).X
                    If mCol.Item(puntero).X > mvarExtent.Right Then mvarExtent.Right = mCol.Item(puntero).X
                    If mCol.Item(puntero).Y < mvarExtent.Bottom Then mvarExtent.Bottom = mCol.Item(puntero).Y
                    If mCol.Item(puntero).Y > mvarExtent.Top Then mvarExtent.Top = mCol.Item(puntero).Y
                Next puntero
            End If
            Extent = mvarExtent
        End Get
    End Property

    Public Overrides ReadOnly Property ShapeType() As CatObjects.ShapeTypeConstants
        Get
            ShapeType = ShapeTypeConstants.moShapeTypeMultipoint
        End Get
    End Property
    Public Overrides Function DistanceTo(ByVal Shape As CatObjects.Shape) As Double
        Try
            ' An empty list returns Double.MaxValue; a distance of 0 ends the search at once.
            Dim minDist As Double = Double.MaxValue
            Dim dist As Double
            Dim pp As Point
            For Each pp In mCol
                dist = pp.DistanceTo(Shape)
                If dist = 0 Then
                    Return dist
                End If
                If dist < minDist Then minDist = dist

            Next
            Return minDist
        Catch ex As System.Exception
            ShowError("DistanceTo", ex, True)
        End Try
    End Function
    Public Overrides Function ToText() As String
        Try
            ToText = ShapeToText(Me)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator
    End Function

    ''' <summary>
    ''' Rebuilds the list with the given point object, not a copy, at the zero-based position
    ''' nPointPoint. Keys are not carried over. An index out of range leaves the points as they
    ''' were.
    ''' </summary>
    Public Function [Set](ByVal nPointPoint As Integer, ByVal Point As CatObjects.Point)
        Try
            Dim aux As New Collection(Of Point)
            Dim puntero As Integer
            For puntero = 1 To mCol.Count
                If (puntero - 1) <> nPointPoint Then
                    aux.Add(mCol.Item(puntero))
                Else
                    aux.Add(Point)
                End If
            Next
            mCol = aux
            'Le decimos al padre que actualice
            If Not mvarPadreAddress Is Nothing Then
                mvarPadreAddress.setRecalcular = -1
            End If
        Catch ex As System.Exception
            ShowError("Set", ex, True)
        End Try
    End Function

    Public Function Insert(ByVal nPointPoint As Integer, ByVal Point As CatObjects.Point)
        ' Stores the given object itself with an empty key; the third argument carries the 1-based
        ' position nPointPoint + 1.
        mCol.Add(Point, "", (nPointPoint + 1))
        'Le decimos al padre que actualice
        If Not mvarPadreAddress Is Nothing Then
            mvarPadreAddress.setRecalcular = -1
        End If
    End Function

    Public Sub Reverse()
        ' Copies the points in reverse order into a new collection, which drops any keys.
        Dim aux As New Collection(Of Point)
        Dim puntero As Integer
        For puntero = mCol.Count To 1 Step -1
            aux.Add(mCol.Item(puntero))
        Next
        mCol = Nothing
        mCol = aux
        'Le decimos al padre que actualice
        If Not mvarPadreAddress Is Nothing Then
            mvarPadreAddress.setRecalcular = -1
        End If
    End Sub

    Public Function Remove(ByVal Indice As Integer)
        ' The index is zero-based.
        mCol.Remove(Indice + 1)
        'Le decimos al padre que actualice
        If Not mvarPadreAddress Is Nothing Then
            mvarPadreAddress.setRecalcular = -1
        End If
    End Function

    ''' <summary>
    ''' Devuelve la geometría en formato Geojson
    ''' </summary>
    Public Function toJsonString() As String
        Try
            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
            sb.Clear()
            sb.Append("{""type"": ""MultiPoint"",""coordinates"":[")
            Dim primer As Boolean = True
            For Each vertice As Point In mCol
                ' A comma is written before every vertex except the first. For example, (1,2) and
                ' (3,4) give [[ 1, 2],[ 3, 4]], with Str adding the leading spaces.
                If primer Then primer = False Else sb.Append(",")
                sb.Append("[")
                sb.Append(Str(Math.Round(vertice.X, 8)))
                sb.Append(",")
                sb.Append(Str(Math.Round(vertice.Y, 8)))
                sb.Append("]")
            Next
            sb.Append("]}")
            toJsonString = sb.ToString
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function
End Class
