' Stand-in for the GDAL/OGR/OSR .NET bindings: the P/Invoke declarations of the GDAL C API
' (libgdal, mapped to libgdal.so.32 by OSGeo.dll.config) that the OSGeo classes hand on to.
Imports System.Runtime.InteropServices

Namespace OSGeo
    Friend Module N
        Const L As String = "gdal"
        <DllImport(L)> Sub GDALAllRegister() : End Sub
        <DllImport(L)> Sub CPLSetConfigOption(k As String, v As String) : End Sub
        <DllImport(L)> Function CPLGetLastErrorMsg() As IntPtr : End Function
        <DllImport(L)> Function VSIMalloc(n As UIntPtr) As IntPtr : End Function
        <DllImport(L)> Function VSIFileFromMemBuffer(f As String, p As IntPtr, n As ULong, own As Integer) As IntPtr : End Function
        <DllImport(L)> Function VSIFCloseL(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function VSIUnlink(f As String) As Integer : End Function
        <DllImport(L)> Function GDALOpen(f As String, a As Integer) As IntPtr : End Function
        <DllImport(L)> Sub GDALClose(h As IntPtr) : End Sub
        <DllImport(L)> Function GDALGetRasterCount(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALGetRasterXSize(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALGetRasterYSize(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALGetMetadata(h As IntPtr, d As String) As IntPtr : End Function
        <DllImport(L)> Function GDALGetProjectionRef(h As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function GDALSetProjection(h As IntPtr, w As String) As Integer : End Function
        <DllImport(L)> Function GDALGetGeoTransform(h As IntPtr, <[In], Out> t As Double()) As Integer : End Function
        <DllImport(L)> Function GDALSetGeoTransform(h As IntPtr, t As Double()) As Integer : End Function
        <DllImport(L)> Function GDALGetRasterBand(h As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function GDALDatasetRasterIO(h As IntPtr, rw As Integer, x As Integer, y As Integer, w As Integer, hh As Integer, buf As IntPtr, bw As Integer, bh As Integer,
                                                    t As Integer, nb As Integer, map As Integer(), ps As Integer, ls As Integer, bs As Integer) As Integer : End Function
        <DllImport(L)> Function GDALGetDataTypeSizeBits(t As Integer) As Integer : End Function
        <DllImport(L)> Function GDALGetRasterDataType(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALGetRasterColorInterpretation(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALGetRasterColorTable(h As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function GDALGetColorEntryCount(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALGetColorEntry(h As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGRGetDriverByName(n As String) As IntPtr : End Function
        <DllImport(L)> Function OGR_Dr_Open(h As IntPtr, f As String, upd As Integer) As IntPtr : End Function
        <DllImport(L)> Sub OGR_DS_Destroy(h As IntPtr) : End Sub
        <DllImport(L)> Function OGR_DS_GetLayerCount(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_DS_GetLayer(h As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_L_GetLayerDefn(h As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_L_GetSpatialRef(h As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_L_GetName(h As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_L_GetNextFeature(h As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_FD_GetFieldCount(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_FD_GetFieldDefn(h As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_FD_GetName(h As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_Fld_GetNameRef(h As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_Fld_GetType(h As IntPtr) As Integer : End Function
        <DllImport(L)> Sub OGR_F_Destroy(h As IntPtr) : End Sub
        <DllImport(L)> Function OGR_F_GetGeometryRef(h As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_F_GetFieldCount(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_F_GetFieldDefnRef(h As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_F_IsFieldSet(h As IntPtr, i As Integer) As Integer : End Function
        <DllImport(L)> Function OGR_F_GetFieldAsString(h As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_F_GetFieldAsStringList(h As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_F_GetFieldAsIntegerList(h As IntPtr, i As Integer, ByRef n As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_F_GetFieldAsDoubleList(h As IntPtr, i As Integer, ByRef n As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_G_GetPointCount(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_GetGeometryName(h As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_G_GetGeometryCount(h As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_GetGeometryRef(h As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_G_GetX(h As IntPtr, i As Integer) As Double : End Function
        <DllImport(L)> Function OGR_G_GetY(h As IntPtr, i As Integer) As Double : End Function
        <DllImport(L)> Function OGR_G_GetSpatialReference(h As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OSRGetAttrValue(h As IntPtr, n As String, i As Integer) As IntPtr : End Function

        ''' <summary>A UTF-8 C string owned by GDAL; Nothing for a null pointer.</summary>
        Function Str(p As IntPtr) As String
            If p = IntPtr.Zero Then Return Nothing
            Dim n As Integer = 0
            While Marshal.ReadByte(p, n) <> 0 : n += 1 : End While
            Dim b(n - 1) As Byte
            Marshal.Copy(p, b, 0, n)
            Return Text.Encoding.UTF8.GetString(b)
        End Function

        ''' <summary>A null-terminated list of C strings (CSL) owned by GDAL; empty for a null pointer.</summary>
        Function StrList(p As IntPtr) As String()
            Dim r As New List(Of String)
            If p <> IntPtr.Zero Then
                While Marshal.ReadIntPtr(p, r.Count * IntPtr.Size) <> IntPtr.Zero
                    r.Add(Str(Marshal.ReadIntPtr(p, r.Count * IntPtr.Size)))
                End While
            End If
            Return r.ToArray()
        End Function
    End Module
End Namespace
