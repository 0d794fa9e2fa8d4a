' Stand-in for the OGR and OSR .NET bindings (namespaces OSGeo.OGR, OSGeo.OSR): the called members
' only, each handing on to Debian's libgdal through the C API declared in Native.vb. Layers,
' definitions, geometries and spatial references are owned by their data source or feature.
Imports System.Runtime.InteropServices
Imports OSGeo.N

Namespace OSGeo.OGR
    Public Enum FieldType
        OFTIntegerList = 1
        OFTReal = 2
        OFTRealList = 3
        OFTStringList = 5
    End Enum

    Public Class Ogr
        ''' <summary>Nothing when no registered driver has that name.</summary>
        Public Shared Function GetDriverByName(name As String) As Driver
            Dim h = OGRGetDriverByName(name)
            Return If(h = IntPtr.Zero, Nothing, New Driver(h))
        End Function
    End Class

    Public Class Driver
        Private ReadOnly H As IntPtr

        Friend Sub New(h As IntPtr)
            Me.H = h
        End Sub

        ''' <summary>Nothing when the driver cannot open the file.</summary>
        Public Function Open(utf8_path As String, update As Integer) As DataSource
            Dim d = OGR_Dr_Open(H, utf8_path, update)
            Return If(d = IntPtr.Zero, Nothing, New DataSource(d))
        End Function
    End Class

    Public Class DataSource
        Implements IDisposable
        Private H As IntPtr

        Friend Sub New(h As IntPtr)
            Me.H = h
        End Sub

        Public Function GetLayerCount() As Integer
            Return OGR_DS_GetLayerCount(H)
        End Function

        Public Function GetLayerByIndex(index As Integer) As Layer
            Dim l = OGR_DS_GetLayer(H, index)
            Return If(l = IntPtr.Zero, Nothing, New Layer(l))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If H <> IntPtr.Zero Then OGR_DS_Destroy(H)
            H = IntPtr.Zero
        End Sub
    End Class

    Public Class Layer
        Private ReadOnly H As IntPtr

        Friend Sub New(h As IntPtr)
            Me.H = h
        End Sub

        Public Function GetName() As String
            Return Str(OGR_L_GetName(H))
        End Function

        Public Function GetLayerDefn() As FeatureDefn
            Return New FeatureDefn(OGR_L_GetLayerDefn(H))
        End Function

        Public Function GetSpatialRef() As OSR.SpatialReference
            Return OSR.SpatialReference.Wrap(OGR_L_GetSpatialRef(H))
        End Function

        ''' <summary>Nothing at the end of the layer.</summary>
        Public Function GetNextFeature() As Feature
            Dim f = OGR_L_GetNextFeature(H)
            Return If(f = IntPtr.Zero, Nothing, New Feature(f))
        End Function
    End Class

    Public Class FeatureDefn
        Private ReadOnly H As IntPtr

        Friend Sub New(h As IntPtr)
            Me.H = h
        End Sub

        Public Function GetName() As String
            Return Str(OGR_FD_GetName(H))
        End Function

        Public Function GetFieldCount() As Integer
            Return OGR_FD_GetFieldCount(H)
        End Function

        Public Function GetFieldDefn(i As Integer) As FieldDefn
            Return FieldDefn.Wrap(OGR_FD_GetFieldDefn(H, i))
        End Function
    End Class

    Public Class FieldDefn
        Private ReadOnly H As IntPtr

        Private Sub New(h As IntPtr)
            Me.H = h
        End Sub

        Friend Shared Function Wrap(h As IntPtr) As FieldDefn
            Return If(h = IntPtr.Zero, Nothing, New FieldDefn(h))
        End Function

        Public Function GetNameRef() As String
            Return Str(OGR_Fld_GetNameRef(H))
        End Function

        Public Function GetFieldType() As FieldType
            Return OGR_Fld_GetType(H)
        End Function
    End Class

    Public Class Feature
        Implements IDisposable
        Private H As IntPtr

        Friend Sub New(h As IntPtr)
            Me.H = h
        End Sub

        Public Function GetGeometryRef() As Geometry
            Return Geometry.Wrap(OGR_F_GetGeometryRef(H))
        End Function

        Public Function GetFieldCount() As Integer
            Return OGR_F_GetFieldCount(H)
        End Function

        Public Function GetFieldDefnRef(i As Integer) As FieldDefn
            Return FieldDefn.Wrap(OGR_F_GetFieldDefnRef(H, i))
        End Function

        Public Function IsFieldSet(i As Integer) As Boolean
            Return OGR_F_IsFieldSet(H, i) <> 0
        End Function

        Public Function GetFieldAsString(i As Integer) As String
            Return Str(OGR_F_GetFieldAsString(H, i))
        End Function

        Public Function GetFieldAsStringList(i As Integer) As String()
            Return StrList(OGR_F_GetFieldAsStringList(H, i))
        End Function

        Public Function GetFieldAsIntegerList(i As Integer, ByRef count As Integer) As Integer()
            Dim p = OGR_F_GetFieldAsIntegerList(H, i, count)
            Dim r(count - 1) As Integer
            If count > 0 Then Marshal.Copy(p, r, 0, count)
            Return r
        End Function

        Public Function GetFieldAsDoubleList(i As Integer, ByRef count As Integer) As Double()
            Dim p = OGR_F_GetFieldAsDoubleList(H, i, count)
            Dim r(count - 1) As Double
            If count > 0 Then Marshal.Copy(p, r, 0, count)
            Return r
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If H <> IntPtr.Zero Then OGR_F_Destroy(H)
            H = IntPtr.Zero
        End Sub
    End Class

    Public Class Geometry
        Private ReadOnly H As IntPtr

        Private Sub New(h As IntPtr)
            Me.H = h
        End Sub

        Friend Shared Function Wrap(h As IntPtr) As Geometry
            Return If(h = IntPtr.Zero, Nothing, New Geometry(h))
        End Function

        ''' <summary>The WKT name: POINT, LINESTRING, POLYGON, MULTIPOLYGON ...</summary>
        Public Function GetGeometryName() As String
            Return Str(OGR_G_GetGeometryName(H))
        End Function

        Public Function GetPointCount() As Integer
            Return OGR_G_GetPointCount(H)
        End Function

        Public Function GetX(point As Integer) As Double
            Return OGR_G_GetX(H, point)
        End Function

        Public Function GetY(point As Integer) As Double
            Return OGR_G_GetY(H, point)
        End Function

        ''' <summary>The number of rings of a polygon or of members of a collection.</summary>
        Public Function GetGeometryCount() As Integer
            Return OGR_G_GetGeometryCount(H)
        End Function

        Public Function GetGeometryRef(geom As Integer) As Geometry
            Return Wrap(OGR_G_GetGeometryRef(H, geom))
        End Function

        Public Function GetSpatialReference() As OSR.SpatialReference
            Return OSR.SpatialReference.Wrap(OGR_G_GetSpatialReference(H))
        End Function
    End Class
End Namespace

Namespace OSGeo.OSR
    Public Class SpatialReference
        Private ReadOnly H As IntPtr

        Private Sub New(h As IntPtr)
            Me.H = h
        End Sub

        Friend Shared Function Wrap(h As IntPtr) As SpatialReference
            Return If(h = IntPtr.Zero, Nothing, New SpatialReference(h))
        End Function

        ''' <summary>E.g. ("AUTHORITY", 1) gives the code of AUTHORITY["EPSG","25830"]; Nothing when absent.</summary>
        Public Function GetAttrValue(name As String, child As Integer) As String
            Return Str(OSRGetAttrValue(H, name, child))
        End Function
    End Class
End Namespace
