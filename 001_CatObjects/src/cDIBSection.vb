Imports System.Drawing.Imaging

''' <summary>
''' Off-screen bitmap that ObjPrinter.CreaBMP/CreaBMPTransparente draw on: Create makes a bitmap of
''' the given size (3 bytes a pixel: 24-bit RGB; 4: 32-bit ARGB, transparent), Lienzo is its
''' Graphics and Bitmap the image that MapLayer and DrawLib take from it.
''' </summary>
Public Class cDIBSection
    Implements IDisposable

    Public Bitmap As Bitmap
    Public Lienzo As Graphics

    Public Function Create(ByVal Ancho As Integer, ByVal Alto As Integer, ByVal BytesPorPixel As Integer) As Boolean
        Try
            Bitmap = New Bitmap(Ancho, Alto, If(BytesPorPixel = 4, PixelFormat.Format32bppArgb, PixelFormat.Format24bppRgb))
            Lienzo = Graphics.FromImage(Bitmap)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Lienzo IsNot Nothing Then Lienzo.Dispose()
        If Bitmap IsNot Nothing Then Bitmap.Dispose()
        Lienzo = Nothing
        Bitmap = Nothing
    End Sub
End Class
