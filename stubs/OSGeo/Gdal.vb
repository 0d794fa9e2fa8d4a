' Stand-in for the GDAL .NET bindings (namespace OSGeo.GDAL): the called members only, each
' handing on to Debian's libgdal through the C API declared in Native.vb.
Imports System.Runtime.InteropServices
Imports OSGeo.N

Namespace OSGeo.GDAL
    ''' <summary>
    ''' Only read-only access exists here; the GDAL bindings' Access also has GA_Update.
    ''' </summary>
    Public Enum Access
        GA_ReadOnly = 0
    End Enum

    ''' <summary>
    ''' Only three types are named here. The bindings also define GDT_Unknown, GDT_UInt32,
    ''' GDT_Float32 and others, so a band of another type comes back as a DataType value with no
    ''' named member.
    ''' </summary>
    Public Enum DataType
        GDT_Byte = 1
        GDT_UInt16 = 2
        GDT_Int16 = 3
    End Enum

    Public Enum ColorInterp
        GCI_GrayIndex = 1
        GCI_PaletteIndex = 2
        GCI_RedBand = 3
        GCI_GreenBand = 4
        GCI_BlueBand = 5
        GCI_AlphaBand = 6
    End Enum

    ''' <summary>
    ''' Only CE_None is named. The bindings also define CE_Debug, CE_Warning, CE_Failure and
    ''' CE_Fatal, so a failing set call returns an unnamed value here.
    ''' </summary>
    Public Enum CPLErr
        CE_None = 0
    End Enum

    Public Class Gdal
        Public Shared Sub SetConfigOption(key As String, value As String)
            CPLSetConfigOption(key, value)
        End Sub

        ''' <summary>Throws with GDAL's message when the file cannot be opened.</summary>
        Public Shared Function Open(utf8_path As String, eAccess As Access) As Dataset
            Dim h = GDALOpen(utf8_path, eAccess)
            If h = IntPtr.Zero Then Throw New ApplicationException(Str(CPLGetLastErrorMsg()))
            Return New Dataset(h)
        End Function

        ''' <summary>Size of the type in bits.</summary>
        Public Shared Function GetDataTypeSize(eDataType As DataType) As Integer
            Return GDALGetDataTypeSizeBits(eDataType)
        End Function

        ''' <summary>Puts a copy of the bytes in GDAL's memory file system (/vsimem/...).</summary>
        Public Shared Sub FileFromMemBuffer(utf8_path As String, bytes As Byte())
            Dim p = VSIMalloc(New UIntPtr(CULng(Math.Max(bytes.Length, 1))))
            Marshal.Copy(bytes, 0, p, bytes.Length)
            VSIFCloseL(VSIFileFromMemBuffer(utf8_path, p, CULng(bytes.Length), 1))
        End Sub

        Public Shared Function Unlink(utf8_path As String) As Integer
            Return VSIUnlink(utf8_path)
        End Function
    End Class

    Public Class Dataset
        Implements IDisposable
        Private H As IntPtr

        Friend Sub New(h As IntPtr)
            Me.H = h
        End Sub

        Public ReadOnly Property RasterCount As Integer
            Get
                Return GDALGetRasterCount(H)
            End Get
        End Property

        Public ReadOnly Property RasterXSize As Integer
            Get
                Return GDALGetRasterXSize(H)
            End Get
        End Property

        Public ReadOnly Property RasterYSize As Integer
            Get
                Return GDALGetRasterYSize(H)
            End Get
        End Property

        Public Function GetMetadata(pszDomain As String) As String()
            Return StrList(GDALGetMetadata(H, pszDomain))
        End Function

        Public Function GetProjection() As String
            Return Str(GDALGetProjectionRef(H))
        End Function

        Public Function SetProjection(prj As String) As CPLErr
            Return GDALSetProjection(H, prj)
        End Function

        Public Sub GetGeoTransform(argout As Double())
            GDALGetGeoTransform(H, argout)
        End Sub

        Public Function SetGeoTransform(argin As Double()) As CPLErr
            Return GDALSetGeoTransform(H, argin)
        End Function

        Public Function GetRasterBand(nBand As Integer) As Band
            Dim b = GDALGetRasterBand(H, nBand)
            Return If(b = IntPtr.Zero, Nothing, New Band(b))
        End Function

        ''' <summary>Reads a window, resampled to the buffer size, into memory at buffer.</summary>
        Public Function ReadRaster(xOff As Integer, yOff As Integer, xSize As Integer, ySize As Integer, buffer As IntPtr, buf_xSize As Integer, buf_ySize As Integer,
                                   buf_type As DataType, bandCount As Integer, bandMap As Integer(), pixelSpace As Integer, lineSpace As Integer, bandSpace As Integer) As CPLErr
            Return GDALDatasetRasterIO(H, 0, xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, buf_type, bandCount, bandMap, pixelSpace, lineSpace, bandSpace)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If H <> IntPtr.Zero Then GDALClose(H)
            H = IntPtr.Zero
        End Sub
    End Class

    Public Class Band
        Private ReadOnly H As IntPtr

        Friend Sub New(h As IntPtr)
            Me.H = h
        End Sub

        Public ReadOnly Property DataType As DataType
            Get
                Return GDALGetRasterDataType(H)
            End Get
        End Property

        Public Function GetRasterColorInterpretation() As ColorInterp
            Return GDALGetRasterColorInterpretation(H)
        End Function

        Public Function GetRasterColorTable() As ColorTable
            Dim t = GDALGetRasterColorTable(H)
            Return If(t = IntPtr.Zero, Nothing, New ColorTable(t))
        End Function
    End Class

    Public Class ColorTable
        Private ReadOnly H As IntPtr

        Friend Sub New(h As IntPtr)
            Me.H = h
        End Sub

        Public Function GetCount() As Integer
            Return GDALGetColorEntryCount(H)
        End Function

        Public Function GetColorEntry(entry As Integer) As ColorEntry
            Dim p = GDALGetColorEntry(H, entry)
            If p = IntPtr.Zero Then Return Nothing
            Return New ColorEntry With {.c1 = Marshal.ReadInt16(p, 0), .c2 = Marshal.ReadInt16(p, 2), .c3 = Marshal.ReadInt16(p, 4), .c4 = Marshal.ReadInt16(p, 6)}
        End Function
    End Class

    ''' <summary>A palette entry: c1..c3 red, green, blue (or gray), c4 alpha.</summary>
    Public Class ColorEntry
        Public c1, c2, c3, c4 As Short
    End Class
End Namespace
