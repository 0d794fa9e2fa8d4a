' Stand-in for the ExifWorks library: just the members that validarFXCU1.2.vb calls on a JPG photo
' (open it, read the GPS map datum, close it). Reads the EXIF tags through System.Drawing's
' PropertyItems (libgdiplus under Mono).
Imports System.Drawing

Public Class ExifWorks
   Implements IDisposable

   Const TagGPSMapDatum = &H12

   Private img As Bitmap

   Public Sub New(fileName As String)
      img = New Bitmap(fileName)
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
   End Sub
End Class
