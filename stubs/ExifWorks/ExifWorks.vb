' Stand-in for the ExifWorks library: just the members that validarFXCU1.BuscarPasillosPlantasBD.vb calls on a JPG photo
' (open it, read the GPS map datum, close it). Reads the EXIF tags through System.Drawing's
' PropertyItems (libgdiplus under Mono).
Imports System.Drawing

Public Class ExifWorks
   Implements IDisposable

   Const TagGPSMapDatum = &H12

   Private img As Bitmap, copia As String

   Public Sub New(fileName As String)
      ' libgdiplus reads the EXIF tags only from a file it opens itself, where MONO_IOMAP does not
      ' reach (backslashes, case): it gets a copy made by managed code.
      copia = IO.Path.GetTempFileName()
      IO.File.Copy(fileName, copia, True)
      img = New Bitmap(copia)
   End Sub

   ''' <summary>The GPS map datum tag (e.g. "WGS-84"), or "" where the photo has none.</summary>
   Public ReadOnly Property GPSDatum As String
      Get
         If Array.IndexOf(img.PropertyIdList, TagGPSMapDatum) < 0 Then Return ""
         Return System.Text.Encoding.ASCII.GetString(img.GetPropertyItem(TagGPSMapDatum).Value).TrimEnd(ChrW(0), " "c)
      End Get
   End Property

   Public Sub Dispose() Implements IDisposable.Dispose
      If img IsNot Nothing Then img.Dispose()
      img = Nothing
      If copia IsNot Nothing Then IO.File.Delete(copia)
      copia = Nothing
   End Sub
End Class
