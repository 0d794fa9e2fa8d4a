Imports System.Linq
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types

#Region "Point"
'User defined type
Public Class SdoPoint
    Implements IOracleCustomType, INullable
    ' name must match base element name in SDO_POINT_TYPE
    <OracleObjectMapping(0)> Public X As [Double]
    ''' <summary>
    ''' The mapping indexes 0, 1 and 2 are the attribute positions in SDO_POINT_TYPE.
    ''' ToCustomObject and FromCustomObject use the same positions, so all three must change
    ''' together.
    ''' </summary>
    <OracleObjectMapping(1)> Public Y As [Double]
    <OracleObjectMapping(2)> Public Z As [Double]
    ''' <summary>
    ''' Only the Null property sets this flag. Instances made with New, including those from
    ''' SdoPointFactory, are never null.
    ''' </summary>
    Private m_bIsNull As Boolean

    Public ReadOnly Property IsNull() As Boolean Implements INullable.IsNull
        Get
            Return m_bIsNull
        End Get
    End Property

    ''' <summary>
    ''' Returns an instance that reports IsNull; X, Y and Z stay 0. If an exception is caught,
    ''' the property returns Nothing.
    ''' </summary>
    Public Shared ReadOnly Property [Null]() As SdoPoint
        Get
            Try
                Dim obj As New SdoPoint()
                obj.m_bIsNull = True
                Return obj
            Catch ex As Exception
                ShowError("SdoPoint.Null")
            End Try
        End Get
    End Property
    Public Overrides Function ToString() As String
        Try
            If m_bIsNull Then
                Return "SdoPoint.Null"
            End If

            ' CStr formats by the current culture, so a comma decimal separator is swapped for
            ' a point. For example, 1.5 under a comma culture gives "1,5" and is written as
            ' "1.5".
            Return "SdoPoint(" + CStr(X).Replace(",", ".") + "," + CStr(Y).Replace(",", ".") + "," + CStr(Z).Replace(",", ".") + ")"
        Catch ex As Exception
            ShowError("SdoPoint.ToString")
        End Try
    End Function

#Region "IOracleCustomType Members"

    ''' <summary>
    ''' A database NULL attribute is skipped, so its field keeps its previous value, which is 0
    ''' on a fresh instance.
    ''' </summary>
    Public Sub ToCustomObject(ByVal con As OracleConnection, ByVal pUdt As IntPtr) Implements IOracleCustomType.ToCustomObject
        Try
            If Not OracleUdt.IsDBNull(con, pUdt, 0) Then
                X = CDbl(OracleUdt.GetValue(con, pUdt, 0))
            End If
            If Not OracleUdt.IsDBNull(con, pUdt, 1) Then
                Y = CDbl(OracleUdt.GetValue(con, pUdt, 1))
            End If
            If Not OracleUdt.IsDBNull(con, pUdt, 2) Then
                Z = CDbl(OracleUdt.GetValue(con, pUdt, 2))
            End If
        Catch ex As Exception
            ShowError("SdoPoint.ToCustomObject")
        End Try
    End Sub

    ''' <summary>
    ''' All three values are always written, so a missing Z is stored as 0 and never as NULL.
    ''' </summary>
    Public Sub FromCustomObject(ByVal con As OracleConnection, ByVal pUdt As IntPtr) Implements IOracleCustomType.FromCustomObject
        Try
            OracleUdt.SetValue(con, pUdt, 0, X)
            OracleUdt.SetValue(con, pUdt, 1, Y)
            OracleUdt.SetValue(con, pUdt, 2, Z)
        Catch ex As Exception
            ShowError("SdoPoint.FromCustomObject")
        End Try
    End Sub

#End Region

End Class


'Type factory class
<OracleCustomTypeMapping("MDSYS.SDO_POINT_TYPE") _
  > _
Public Class SdoPointFactory
    Implements IOracleCustomTypeFactory
#Region "IOracleCustomTypeFactory Members"
    ''' <summary>
    ''' Creates an instance of the SDOPoint class.
    ''' </summary>
    ''' <returns></returns>
    Public Function CreateObject() As IOracleCustomType Implements IOracleCustomTypeFactory.CreateObject
        ' ODP.NET calls this through the OracleCustomTypeMapping attribute whenever it reads
        ' an MDSYS.SDO_POINT_TYPE value.
        Try
            Dim obj As New SdoPoint()
            Return obj
        Catch ex As Exception
            ShowError("SdoPointFactory.microsoft.visualbasic.createobject")
        End Try
    End Function

#End Region
End Class
#End Region

#Region "SdoGeometry"
'User defined type for geometry object - maps to SDO_GEOMETRY
Public Class SdoGeometry
    Implements INullable, IOracleCustomType
    ' make sure the names of the fields/properties matches the attribute names in SDO_GEOMETRY type
    <OracleObjectMapping(0)> Public _gtype As Integer
    ''' <summary>
    ''' SRID is kept as text. The reader converts the number with CInt and then CStr, so a value
    ''' of 3 becomes "3".
    ''' </summary>
    <OracleObjectMapping(1)> Public _srid As String
    <OracleObjectMapping(2)> Public _point As SdoPoint
    <OracleObjectMapping(3)> Public _elementInfo As Integer()
    <OracleObjectMapping(4)> Public _ordinates As [Double]()
    Private m_bIsNull As Boolean

    Public ReadOnly Property IsNull() As Boolean Implements INullable.IsNull
        Get
            Return m_bIsNull
        End Get
    End Property

    Public Shared ReadOnly Property [Null]() As SdoGeometry
        Get
            Try
                Dim obj As New SdoGeometry()
                obj.m_bIsNull = True
                Return obj
            Catch ex As Exception
                ShowError("SdoGeometry.Null")
            End Try
        End Get
    End Property

#Region "IOracleCustomType Members"

    Public Sub ToCustomObject(ByVal con As OracleConnection, ByVal pUdt As IntPtr) Implements IOracleCustomType.ToCustomObject
        Try
            If Not OracleUdt.IsDBNull(con, pUdt, 0) Then
                _gtype = CInt(OracleUdt.GetValue(con, pUdt, 0))
            End If
            If Not OracleUdt.IsDBNull(con, pUdt, 1) Then
                _srid = CStr(CInt(OracleUdt.GetValue(con, pUdt, 1)))
            End If

            ' when you have a object type as an attribute, use SDO_POINT_TYPE.GetFactory()
            ' to tell the connection how to create the object.
            ' read more about TypeFactories in the ODP.NET Users's guide.

            _point = DirectCast(OracleUdt.GetValue(con, pUdt, 2), SdoPoint)
            ' These casts work only because SdoElemInfoArrayFactory and
            ' SdoOrdinateArrayFactory create Integer() and Double() arrays. The attribute at
            ' position 2 is materialised through SdoPointFactory.
            If Not OracleUdt.IsDBNull(con, pUdt, 3) Then
                _elementInfo = DirectCast(OracleUdt.GetValue(con, pUdt, 3), Integer())
            End If
            If Not OracleUdt.IsDBNull(con, pUdt, 4) Then
                _ordinates = DirectCast(OracleUdt.GetValue(con, pUdt, 4), [Double]())
            End If
        Catch ex As Exception
            ShowError("SdoGeometry.ToCustomObject")
        End Try
    End Sub

    Public Sub FromCustomObject(ByVal con As OracleConnection, ByVal pUdt As IntPtr) Implements IOracleCustomType.FromCustomObject
        Try
            ' The write order and positions must match the OracleObjectMapping indexes on the
            ' fields above.
            OracleUdt.SetValue(con, pUdt, 0, _gtype)
            OracleUdt.SetValue(con, pUdt, 1, _srid)
            OracleUdt.SetValue(con, pUdt, 2, _point)
            OracleUdt.SetValue(con, pUdt, 3, _elementInfo)
            OracleUdt.SetValue(con, pUdt, 4, _ordinates)
        Catch ex As Exception
            ShowError("SdoGeometry.FromCustomObject")
        End Try
    End Sub

    ''' <summary>
    ''' Gets the element info array
    ''' </summary>
    Public ReadOnly Property ElementInfo() As Integer()
        Get
            Return _elementInfo
        End Get
    End Property

    ''' <summary>
    ''' Gets the ordinate array
    ''' </summary>
    Public ReadOnly Property Ordinates() As [Double]()
        Get
            Return _ordinates
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Provides the string representation of the Geometry Object.
    ''' </summary>
    ''' <returns>The string SdoGeometry</returns>
    Public Overrides Function ToString() As String
        Try
            Dim strElementInfo As String = String.Empty
            Dim strOrdinates As String = String.Empty

            If m_bIsNull Then
                Return "SdoGeometry.Null"
            End If

            ' Both arrays must hold at least one element, because index 0 is read before the
            ' loop.
            strElementInfo = _elementInfo(0).ToString()
            For i As Integer = 1 To _elementInfo.Length - 1
                strElementInfo += "," & _elementInfo(i)
            Next
            strElementInfo = "ElementInfo(" + strElementInfo + ")"
            strOrdinates = _ordinates(0).ToString().Replace(",", ".")
            For i As Integer = 1 To _ordinates.Length - 1
                strOrdinates = strOrdinates + "," + _ordinates(i).ToString.Replace(",", ".")
            Next
            strOrdinates = "Ordinates(" + strOrdinates + ")"

            ' _point is formatted through SdoPoint.ToString.
            Return String.Format("SdoGeometry({0},{1},{2},{3},{4})", _gtype, _srid, _point, strElementInfo, strOrdinates)
        Catch ex As Exception
            ShowError("SdoGeometry.ToString")
        End Try
    End Function

    ''' <summary>
    ''' Builds SQL constructor text for direct use in an INSERT or UPDATE. A null geometry gives
    ''' the literal NULL. Example: gtype 2001, no point, element info 1,1,1 and ordinates 2.5
    ''' and 3 give
    ''' SDO_GEOMETRY(2001,NULL,NULL,SDO_ELEM_INFO_ARRAY(1,1,1),SDO_ORDINATE_ARRAY(2.5,3)).
    ''' </summary>
    Public Function ToInsertString() As String
        Try
            Dim strElementInfo As String = String.Empty
            Dim strOrdinates As String = String.Empty

            If m_bIsNull Then
                Return "NULL"
            End If

            strElementInfo = _elementInfo(0).ToString()
            For i As Integer = 1 To _elementInfo.Length - 1
                strElementInfo += "," & _elementInfo(i)
            Next
            strElementInfo = "SDO_ELEM_INFO_ARRAY(" + strElementInfo + ")"

            ' Every ordinate has its comma decimal separator replaced, so the text stays valid
            ' SQL in any culture.
            strOrdinates = _ordinates(0).ToString.Replace(",", ".")
            For i As Integer = 1 To _ordinates.Length - 1
                strOrdinates = strOrdinates + "," + _ordinates(i).ToString.Replace(",", ".")
            Next
            strOrdinates = "SDO_ORDINATE_ARRAY(" + strOrdinates + ")"

            ' When there is no point, the SRID is also written as NULL, whatever _srid holds.
            If _point Is Nothing Then
                Return String.Format("SDO_GEOMETRY({0},{1},{2},{3},{4})", _gtype, "NULL", "NULL", strElementInfo, strOrdinates)
            Else
                Dim strPoint As String = "SDO_POINT_TYPE(" + CStr(_point.X).Replace(",", ".") + "," + CStr(_point.Y).Replace(",", ".") + "," + CStr(_point.Z).Replace(",", ".") + ")"
                Return String.Format("SDO_GEOMETRY({0},{1},{2},{3},{4})", _gtype, If(String.IsNullOrEmpty(_srid), "NULL", _srid), strPoint, strElementInfo, strOrdinates)
            End If

        Catch ex As Exception
            ShowError("SdoGeometry.ToString", ex)
        End Try
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Partes holds the index in X and Y of the first point of each part, and NumPuntos is the
    ''' total point count. Example: a polygon with Partes = {0,5} and NumPuntos = 9 gets 18
    ''' ordinates and element info 1,1003,1,11,2003,1.
    ''' </summary>
    Public Sub New(ByVal tipoShape As ShapeTypeConstants, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes() As Integer, ByVal X() As Double, ByVal Y() As Double)
        Try

            'Definición de la estructura de datos
            'Paths in Oracle (Interiors) are counterclockwise and outer polygons are clockwise
            'The simple method of generating the paths is that the first path is always outer, and the rest are considered interiors
            'In ArcGis, this does not occur, and the orientation does not matter
            'So, an algorithm changing this orientation of paths was necessary

            'Definition of the data structure
            'type in Oracle in _gtype. SRID in _scrid. Maybe 0 (our case)
            'Point is not used in our model because is always null
            'ElementInfo has three values. We have only on element for every polygon is the second value (1003 Polygon 2003 Multipolygon)
            'An the value 1 (line segments). 
            'First value is the position in Oracle Array, so it must be the sum of (Number of points of all previous paths) * 2 + 1 (The beginning of this path)


            If tipoShape = ShapeTypeConstants.moShapeTypePolygon Then
                ' ReDim takes an upper bound, so this gives NumPuntos * 2 slots with X and Y
                ' interleaved, and one triplet of element info per part.
                ReDim _ordinates(NumPuntos * 2 - 1)
                ReDim _elementInfo((NumPartes * 3) - 1)
            Else
                If NumPartes = 1 Then
                    ReDim _ordinates(NumPuntos * 2 - 1)
                Else
                    ' Partes(1) is the first point of the second part, so only the points of
                    ' the first part are given room.
                    ReDim _ordinates(Partes(1) * 2 - 1)
                End If

                ' Every non-polygon type gets a single element info triplet.
                ReDim _elementInfo(2)
            End If


            Select Case tipoShape
                Case ShapeTypeConstants.moShapeTypePoint
                    _gtype = 2001
                    _elementInfo(0) = 1
                    _elementInfo(1) = 1
                    _elementInfo(2) = 1

                ' Lines use gtype 2002 and etype 2 with straight segments.
                Case ShapeTypeConstants.moShapeTypeLine
                    _gtype = 2002
                    _elementInfo(0) = 1
                    _elementInfo(1) = 2
                    _elementInfo(2) = 1

                Case ShapeTypeConstants.moShapeTypeMultipoint
                    _gtype = 2005
                    _elementInfo(0) = 1
                    _elementInfo(1) = 1
                    _elementInfo(2) = NumPuntos

                Case ShapeTypeConstants.moShapeTypePolygon
                    _gtype = 2003
                    _elementInfo(0) = 1
                    _elementInfo(1) = 1003
                    _elementInfo(2) = 1

                    ' Each later ring starts at the 1-based ordinate position 1 + 2 * its
                    ' first point index. For example, a ring starting at point 5 begins at
                    ' ordinate 11, and it is tagged 2003 as an interior ring.
                    For k As Integer = 1 To NumPartes - 1
                        _elementInfo(3 * k) = 1 + (2 * Partes(k))
                        _elementInfo((3 * k) + 1) = 2003
                        _elementInfo((3 * k) + 2) = 1
                    Next
                Case ShapeTypeConstants.moShapeTypeRectangle
                    _gtype = 2003
                    _elementInfo(0) = 1
                    _elementInfo(1) = 1003
                    ' Interpretation 3 is the Oracle Spatial optimised rectangle, described by
                    ' two corner points.
                    _elementInfo(2) = 3
            End Select

            Dim i As Integer
            Dim j As Integer

            ' Only the first X and Y are used for a point.
            If tipoShape = ShapeTypeConstants.moShapeTypePoint Then
                _ordinates(0) = X(0)
                _ordinates(1) = Y(0)
            ElseIf tipoShape = ShapeTypeConstants.moShapeTypePolygon Then
                Dim IPuntos As Integer
                For i = 0 To NumPartes - 1
                    Dim start As Integer = Partes(i)
                    Dim fin As Integer
                    ' The last part runs to the final point. Every other part ends just before
                    ' the start of the next part.
                    If i = NumPartes - 1 Then
                        fin = NumPuntos - 1
                    Else
                        fin = Partes(i + 1) - 1
                    End If


                    'Change the values of X Y from counterclockwise to clockwise, starting from sencond point
                    IPuntos = start
                    ' Walks each part from its last point back to its first and writes into
                    ' the same slot range, so every ring's orientation is reversed in place.
                    ' Example: points 0 to 4 are stored in the order 4,3,2,1,0. A closed ring,
                    ' whose first point equals its last, stays closed.
                    For j = fin To start Step -1
                        Dim pX As Double = X(j)
                        Dim pY As Double = Y(j)
                        _ordinates((IPuntos * 2)) = pX
                        _ordinates(((IPuntos * 2) + 1)) = pY
                        IPuntos = IPuntos + 1
                    Next

                Next
            ElseIf tipoShape = ShapeTypeConstants.moShapeTypeLine Then
                ' No tiene más que una "Parte" (el resto se ajusta a esta) No hay que hacer bucle de postparte
                i = 0
                ' Only the first part is copied. Ordinates are indexed by the original point
                ' index j, so they fill from slot 0 only when Partes(0) is 0.
                Dim start As Integer = Partes(i)
                Dim fin As Integer


                ' A single-part line runs to NumPuntos - 1. A multi-part line stops before
                ' Partes(1), which matches the array sized above.
                If i = NumPartes - 1 Then
                    fin = NumPuntos - 1
                Else
                    fin = Partes(i + 1) - 1

                End If

                For j = start To fin
                    Dim pX As Double = X(j)
                    Dim pY As Double = Y(j)
                    _ordinates(j * 2) = pX
                    _ordinates((j * 2) + 1) = pY

                Next
            ElseIf tipoShape = ShapeTypeConstants.moShapeTypeMultipoint Then
                ReDim _ordinates(NumPuntos * 2 - 1)
                For j = 0 To NumPuntos - 1
                    _ordinates(j * 2) = X(j)
                    _ordinates((j * 2) + 1) = Y(j)
                Next
            ElseIf tipoShape = ShapeTypeConstants.moShapeTypeRectangle Then
                ReDim _ordinates(3)
                _ordinates(0) = X.Take(NumPuntos).Min()
                _ordinates(1) = Y.Take(NumPuntos).Min()
                _ordinates(2) = X.Take(NumPuntos).Max()
                _ordinates(3) = Y.Take(NumPuntos).Max()
            End If
        Catch ex As Exception
            ' On failure the error is reported and the object is left partly filled.
            ShowError("SDOGeom.New() " + ex.Message)
        End Try
    End Sub


End Class

'Type factory class
' make sure the class name matches the database object typename
<OracleCustomTypeMapping("MDSYS.SDO_GEOMETRY")> Public Class SdoGeometryFactory
    Implements IOracleCustomTypeFactory
    ''' <summary>
    ''' Creates an instance of the user-defined type class
    ''' </summary>
    ''' <returns>The new instance of SdoGeometry</returns>
    Public Function CreateObject() As IOracleCustomType Implements IOracleCustomTypeFactory.CreateObject
        ' ODP.NET calls this through the mapping attribute for each MDSYS.SDO_GEOMETRY it
        ' reads.
        Try
            Return New SdoGeometry()
        Catch ex As Exception
            ShowError("SdoGeometryFactory.microsoft.visualbasic.createobject")
        End Try
    End Function

End Class

''' <summary>
''' Oracle array factory for SdoElemInfoArray 
''' </summary>
<OracleCustomTypeMapping("MDSYS.SDO_ELEM_INFO_ARRAY")> _
Public Class SdoElemInfoArrayFactory
    Implements IOracleArrayTypeFactory

#Region "IOracleArrayTypeFactory Members"

    ''' <summary>
    ''' Creates a managed array object which subsequently is populated by Oracle data access
    ''' </summary>
    ''' <param name="numElems">The number of elements to be held in the array</param>
    ''' <returns>The managed array</returns>
    Public Function CreateArray(ByVal numElems As Integer) As [Array] Implements IOracleArrayTypeFactory.CreateArray
        Try
            ' ODP.NET requests an array of numElems items. An upper bound of numElems - 1
            ' gives exactly that many, and 0 gives an empty array.
            Return New Integer(numElems - 1) {}
        Catch ex As Exception
            ShowError("SdoElemInfoArrayFactory.CreateArray")
        End Try
    End Function
    ''' <summary>
    ''' Creates a managed array of indicators if and when needed
    ''' </summary>
    ''' <param name="numElems"></param>
    ''' <returns></returns>
    Public Function CreateStatusArray(ByVal numElems As Integer) As [Array] Implements IOracleArrayTypeFactory.CreateStatusArray
        ' Returning Nothing means no per-element null indicators are kept for the array.
        Return Nothing
    End Function

#End Region
End Class
''' <summary>
''' Oracle array factory for SdoOrdinateArray 
''' </summary>
<OracleCustomTypeMapping("MDSYS.SDO_ORDINATE_ARRAY")> _
Public Class SdoOrdinateArrayFactory
    Implements IOracleArrayTypeFactory

#Region "IOracleArrayTypeFactory Members"

    ''' <summary>
    ''' Creates a managed array object which subsequently is populated by Oracle data access
    ''' </summary>
    ''' <param name="numElems">The number of elements to be held in the array</param>
    ''' <returns>The managed array</returns>
    Public Function CreateArray(ByVal numElems As Integer) As [Array] Implements IOracleArrayTypeFactory.CreateArray
        Try
            ' Same sizing rule as the element info factory, but the elements are Double to
            ' hold the coordinates.
            Return New [Double](numElems - 1) {}
        Catch ex As Exception
            ShowError("SdoOrdinateArrayFactory.CreateArray")
        End Try
    End Function

    ''' <summary>
    ''' Creates a managed array of indicators if and when needed
    ''' </summary>
    ''' <param name="numElems"></param>
    ''' <returns></returns>
    Public Function CreateStatusArray(ByVal numElems As Integer) As [Array] Implements IOracleArrayTypeFactory.CreateStatusArray
        Return Nothing
    End Function

#End Region
End Class
#End Region
