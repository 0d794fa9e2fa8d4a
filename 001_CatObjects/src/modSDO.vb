' Converts between shape point lists and SdoGeometry objects laid out like Oracle Spatial
' SDO_GEOMETRY. A shape point list has X and Y arrays plus Partes, which holds the zero-based
' first point of each part. getSDO_GEOMETRY builds the gtype and the elementInfo triplets of
' offset, etype and interpretation, then copies the coordinates. LeePuntosSDO reverses that
' mapping into caller-supplied arrays. Polygon rings are stored in reverse point order and
' reversed again on reading, so a round trip keeps the original order. The module is compiled only
' when SIN_GDAL is 0.
Imports System.Windows.Forms

Public Module modSDO
#If SIN_GDAL = 0 Then
Private Function getSDO_GEOMETRY(ByVal tipoShape As ShapeTypeConstants, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, _
                                 ByVal Partes() As Integer, ByVal X() As Double, ByVal Y() As Double) As SdoGeometry
  Dim ipos As Integer
  Dim j As Integer

  Try

    getSDO_GEOMETRY = New SdoGeometry

    If tipoShape = ShapeTypeConstants.moShapeTypePolygon Then
      ' Polygons get room for all points and one triplet per part. Other shapes get a single
      ' triplet and, when they have several parts, only the first part's points: parts starting at
      ' 0 and 5 give 10 ordinates.
      ReDim getSDO_GEOMETRY._ordinates(0 To NumPuntos * 2 - 1)
      ReDim getSDO_GEOMETRY._elementInfo(0 To NumPartes * 3 - 1)
    Else
      If NumPartes = 1 Then
        ReDim getSDO_GEOMETRY._ordinates(0 To NumPuntos * 2 - 1)
      Else
        ReDim getSDO_GEOMETRY._ordinates(0 To Partes(1) * 2 - 1)
      End If
      ReDim getSDO_GEOMETRY._elementInfo(0 To 2)
    End If

    Select Case tipoShape
      Case ShapeTypeConstants.moShapeTypePoint
        getSDO_GEOMETRY._gtype = 2001
        getSDO_GEOMETRY._elementInfo(0) = 1
        getSDO_GEOMETRY._elementInfo(1) = 1
        getSDO_GEOMETRY._elementInfo(2) = 1
      Case ShapeTypeConstants.moShapeTypeLine
        getSDO_GEOMETRY._gtype = 2002
        getSDO_GEOMETRY._elementInfo(0) = 1
        getSDO_GEOMETRY._elementInfo(1) = 2
        getSDO_GEOMETRY._elementInfo(2) = 1
      Case ShapeTypeConstants.moShapeTypeMultipoint
        getSDO_GEOMETRY._gtype = 2005
        getSDO_GEOMETRY._elementInfo(0) = 1
        getSDO_GEOMETRY._elementInfo(1) = 1
        ' For a multipoint the interpretation holds the point count, which is half the ordinate
        ' count.
        getSDO_GEOMETRY._elementInfo(2) = getSDO_GEOMETRY._ordinates.Length \ 2
      Case ShapeTypeConstants.moShapeTypePolygon
        getSDO_GEOMETRY._gtype = 2003
        getSDO_GEOMETRY._elementInfo(0) = 1
        getSDO_GEOMETRY._elementInfo(1) = 1003
        getSDO_GEOMETRY._elementInfo(2) = 1
        For j = 1 To NumPartes - 1
          ' Offsets are 1-based positions in the ordinate array. A ring starting at point 4 gets
          ' offset 1+2*4 = 9, and every ring after the first is marked 2003.
          getSDO_GEOMETRY._elementInfo(3 * j) = 1 + 2 * Partes(j)
          getSDO_GEOMETRY._elementInfo(1 + 3 * j) = 2003
          getSDO_GEOMETRY._elementInfo(2 + 3 * j) = 1
        Next j
      Case ShapeTypeConstants.moShapeTypeRectangle
        getSDO_GEOMETRY._gtype = 2003
        getSDO_GEOMETRY._elementInfo(0) = 1
        getSDO_GEOMETRY._elementInfo(1) = 1003
        ' Interpretation 3 marks a rectangle given by corner points, which are taken from the
        ' first part as supplied.
        getSDO_GEOMETRY._elementInfo(2) = 3
    End Select

    ' A point writes only its first coordinate pair and returns the object through the function
    ' name.
    If tipoShape = ShapeTypeConstants.moShapeTypePoint Then
      getSDO_GEOMETRY._ordinates(0) = X(0)
      getSDO_GEOMETRY._ordinates(1) = Y(0)
      Exit Function
    End If

    If tipoShape = ShapeTypeConstants.moShapeTypePolygon Then
      For j = 0 To NumPartes - 1
        Dim First As Integer
        Dim last As Integer

        First = Partes(j)
        If j = NumPartes - 1 Then
          last = NumPuntos - 1
        Else
          last = Partes(j + 1) - 1
        End If

        ' Each ring fills its own range in reverse order. For a part spanning points 0 to 4, point
        ' 4 lands in ordinates 0 and 1, and point 0 lands in ordinates 8 and 9.
        ipos = First
        For i As Integer = last To First Step -1

          getSDO_GEOMETRY._ordinates(ipos * 2) = X(i)
          getSDO_GEOMETRY._ordinates(ipos * 2 + 1) = Y(i)
          ipos = ipos + 1

        Next i

      Next
    ElseIf tipoShape = ShapeTypeConstants.moShapeTypeLine OrElse tipoShape = ShapeTypeConstants.moShapeTypeMultipoint _
        OrElse tipoShape = ShapeTypeConstants.moShapeTypeRectangle Then

      ' Only the first part of the shape is copied, which matches the ordinate size chosen above.
      j = 0
      Dim First As Integer
      Dim last As Integer
      First = Partes(j)

      If j = NumPartes - 1 Then
        last = NumPuntos - 1
      Else
        last = Partes(j + 1) - 1
      End If

      ' Points keep their own indices, so the first part must start at point 0 to fit the sized
      ' array.
      For i As Integer = First To last
        getSDO_GEOMETRY._ordinates(i * 2) = X(i)
        getSDO_GEOMETRY._ordinates(i * 2 + 1) = Y(i)
      Next i

    End If

    Return getSDO_GEOMETRY

  Catch ex As Exception
    ' Failures are reported and Nothing is returned, so callers must check for Nothing.
    ShowError("Recordset.getSDO_GEOMETRY. " & ex.Message, Nothing, False)
    Return Nothing
  End Try

End Function

''' <summary>
''' Fills the caller's arrays by reference, growing them only when they are too small, and returns
''' True on success. Any failure is rethrown with a prefixed message.
''' </summary>
Public Function LeePuntosSDO(ByVal SDO As SdoGeometry, ByRef Numpuntos As Integer, _
                             ByRef NumPartes As Integer, _
                             ByRef Partes() As Integer, _
                             ByRef X() As Double, ByRef Y() As Double) As Boolean
  Dim info As Array
  Dim Ords() As Double
  Dim i As Integer
  Dim j As Integer
  Dim ipos As Integer

  Try
    Select Case SDO._gtype
      Case 2001
        Numpuntos = 1
        NumPartes = 1
        If Numpuntos > modCadenas.UBound(X, 0) Then
          ReDim X(0 To Numpuntos)
          ReDim Y(0 To Numpuntos)
        End If
        ' A stored point of (0,0) is treated as absent and the first ordinate pair is used
        ' instead, so a true origin point depends on its ordinates.
        If SDO._point.X = 0 And SDO._point.Y = 0 Then
          X(0) = SDO._ordinates(0)
          Y(0) = SDO._ordinates(1)
        Else
          X(0) = SDO._point.X
          Y(0) = SDO._point.Y
        End If
      Case Else
        info = SDO.ElementInfo
        Ords = SDO._ordinates

        ' Half the ordinate count gives the point count: 10 ordinates give 5 points. The arrays
        ' get spare slots when they are regrown.
        Numpuntos = Ords.Length / 2
        If Numpuntos > modCadenas.UBound(X, 0) Then
          ReDim X(0 To Numpuntos + 1)
          ReDim Y(0 To Numpuntos + 1)
        End If
        ' One part is counted per elementInfo triplet, and Partes keeps its existing entries while
        ' gaining six spare slots.
        NumPartes = info.Length / 3
        If modCadenas.UBound(Partes, 0) < NumPartes Then
          ReDim Preserve Partes(0 To NumPartes + 5)
        End If

        For j = 0 To NumPartes - 1
          ' This undoes the offset formula: offset 9 gives (9-1)/2 = point 4.
          Partes(j) = (info(j * 3) - 1) / 2
        Next j

        Dim polygon As Boolean
        If NumPartes > 1 Then polygon = True

        For j = 0 To NumPartes - 1
          Dim First As Integer
          Dim last As Integer

          First = Partes(j)
          If j = NumPartes - 1 Then
            last = Numpuntos - 1
          Else
            last = Partes(j + 1) - 1
          End If

          ' Polygon gtypes 2003 and 2007 are read back reversed, restoring the order that
          ' getSDO_GEOMETRY reversed.
          If SDO._gtype = 2003 Or SDO._gtype = 2007 Then
            ipos = First
            For i = last To First Step -1
              X(i) = Ords(ipos * 2)
              Y(i) = Ords(ipos * 2 + 1)
              ipos = ipos + 1
            Next i
          Else
            For i = First To last
              X(i) = Ords(i * 2)
              Y(i) = Ords(i * 2 + 1)
            Next i
          End If
        Next j
    End Select

    LeePuntosSDO = True

  Catch ex As Exception
    Throw New Exception("RecSetDirect.LeePuntosSDO. " & ex.Message)
  End Try

End Function

#End If
End Module
