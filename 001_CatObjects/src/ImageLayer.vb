' Wraps one raster layer for a map view and renders the part of it that falls inside a requested
' map extent into a bitmap. The source can be an image file, a PDF page, an in-memory buffer, or a
' WMS or static-map URL. File, FileGdalBytes or FileBytes loads the source. It either keeps a GDAL
' raster open for windowed reads or decodes the whole image into a GDI+ bitmap, and reads
' georeferencing from GDAL and an optional world file into two Helmert transforms. SetHelmert and
' SetParametrosProyeccion then place the image, getSuperposicionExtent reports how it overlaps a
' view, and DibujaBMP rebuilds the cached output bitmap only when the extent or scale changes or a
' redraw is forced. Dispose releases the GDAL raster and any in-memory GDAL file that loading
' created.
Option Explicit On
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports OSGeo.GDAL
Imports OSGeo.OSR
Imports iTextSharp.text.pdf
Imports System.Windows.Forms

''' <summary>
''' Holds either an open GDALRaster (mvarGDAL) or a decoded GDI+ bitmap (mvarBitmapOrigBMP) as the
''' pixel source; most members branch on whether mvarGDAL is set, so a loader must leave exactly the
''' intended one populated.
''' </summary>
Public Class ImageLayer
    Implements IDisposable

    ''' <summary>
    ''' Re-renders another page of a PDF that File opened through iText. tratarPDF disposes the
    ''' current original bitmap and replaces it through its ByRef argument. The extent is then reset
    ''' to plain pixel units, so for a 1700x2200 render Top becomes 2200 and Right 1700, and the
    ''' zone is cleared because a rendered page carries no projection.
    ''' </summary>
    Public Sub PDFSetPagina(numPagina As Integer)
        Try
            If mvarPDF IsNot Nothing Then
                tratarPDF(mvarFile, numPagina, mvarBitmapOrigBMP, False, True)
                mvarExtent = New Rectangle
                mvarExtent.Top = mvarBitmapOrigBMP.Height
                mvarExtent.Bottom = 0
                mvarExtent.Left = 0
                mvarExtent.Right = mvarBitmapOrigBMP.Width
                mvarHuso = ""
                mvarExtentPixels = New Rectangle
                mvarExtentPixels.Left = 0
                mvarExtentPixels.Right = ImageWidth - 1
                mvarExtentPixels.Bottom = 0
                mvarExtentPixels.Top = ImageHeight - 1
            End If
        Catch ex As Exception
            ShowError("PDFSetPagina", ex, True)
        End Try
    End Sub
    ''' <summary>
    ''' Returns page labels for the multi-page picker. For an iText PDF the array is sized
    ''' NumberOfPages+1 because VB array bounds are inclusive, and index 0 stays Nothing, so three
    ''' pages give {Nothing, "1", "2", "3"}. Other sources defer to the GDAL raster's own page list,
    ''' or return Nothing when there is none.
    ''' </summary>
    Public Function PDFPaginas() As String()
        Try
            If mvarPDF IsNot Nothing Then
                Dim paginasArrayTmp(mvarPDF.NumberOfPages) As String

                For a As Integer = 1 To mvarPDF.NumberOfPages
                    Dim diccionario As PdfDictionary = mvarPDF.GetPageN(a)
                    paginasArrayTmp(a) = CStr(a)
                Next
                PDFPaginas = paginasArrayTmp
                Exit Function
            Else
                If mvarGDAL Is Nothing Then
                    PDFPaginas = Nothing
                    Exit Function
                Else
                    If mvarGDAL.Paginas Is Nothing Then
                        PDFPaginas = Nothing
                        Exit Function
                    Else
                        PDFPaginas = mvarGDAL.Paginas
                        Exit Function
                    End If
                End If
            End If
        Catch ex As Exception
            ShowError("PDFPaginas", ex, True)
        End Try
    End Function
    ''' <summary>
    ''' For iText PDFs, more than one page means several pages. For GDAL sources, any non-empty page
    ''' list counts as true. On an exception the error is shown and the function falls through with
    ''' its default False.
    ''' </summary>
    Public Function PDFTieneVariasPaginas() As Boolean
        Try
            If mvarPDF IsNot Nothing Then
                PDFTieneVariasPaginas = mvarPDF.NumberOfPages > 1
                Exit Function
            Else
                If mvarGDAL Is Nothing Then
                    PDFTieneVariasPaginas = False
                    Exit Function
                Else
                    If mvarGDAL.Paginas Is Nothing Then
                        PDFTieneVariasPaginas = False
                        Exit Function
                    Else
                        PDFTieneVariasPaginas = mvarGDAL.Paginas.Length > 0
                        Exit Function
                    End If
                End If
            End If

        Catch ex As Exception
            ShowError("PDFTieneVariasPaginas", ex, True)
        End Try
    End Function
    ''' <summary>
    ''' Returns the raw, signed X pixel size from GDAL, and 0 when the layer has no GDAL raster
    ''' because the getter then assigns nothing.
    ''' </summary>
    Public ReadOnly Property GDALSizePixel As Double
        Get
            If mvarGDAL IsNot Nothing Then
                GDALSizePixel = mvarGDAL.SizePixelX
            End If
        End Get
    End Property
    ''' <summary>
    ''' Exposes the temporary folder that tratarPDF rendered the PDF into; exportImageAsJPG copies
    ''' its JPG from there.
    ''' </summary>
    Public ReadOnly Property getRutaDescarga() As String
        Get
            getRutaDescarga = mvarRutaDescarga
        End Get
    End Property
    ''' <summary>
    ''' Ground size of one image pixel, used in DibujaBMP to size the output when a Helmert is
    ''' active. With GDAL this is the absolute X pixel size. Otherwise it is the length of the
    ''' Helmert X axis vector, so AX=0.6 and BX=0.8 give 1.0 regardless of rotation. With neither,
    ''' it falls back to 1.
    ''' </summary>
    Private ReadOnly Property SizePixel() As Double
        Get
            If mvarGDAL IsNot Nothing Then
                SizePixel = Math.Abs(mvarGDAL.SizePixelX)
            Else
                If mvarHelmertGiro IsNot Nothing Then
                    SizePixel = Math.Sqrt(mvarHelmertGiro.AX * mvarHelmertGiro.AX + mvarHelmertGiro.BX * mvarHelmertGiro.BX)
                Else
                    SizePixel = 1
                End If
            End If
        End Get
    End Property
    Public Property soloExtension As Boolean
        Get
            soloExtension = mvarSoloExtension
        End Get
        Set(value As Boolean)
            mvarSoloExtension = value
        End Set
    End Property
    ''' <summary>
    ''' Resolution passed to the PDF renderer as -r; the constructor sets 200, and PDFSetPagina uses
    ''' the current value when a page is rendered again.
    ''' </summary>
    Public Property PPPScan() As Integer
        Get
            PPPScan = mvarPPP
        End Get
        Set(ByVal Valor As Integer)
            mvarPPP = Valor
        End Set
    End Property
    Private mvarNombreLayer As String
    Private mvarTag As String
    Private mvarSoloLectura As Boolean
    ''' <summary>
    ''' Cached original image when GDI+ is used, or the downsampled overview built by
    ''' LeerCacheBitmapConGDAL when GDAL is used.
    ''' </summary>
    Private mvarVisible As EstadosVisibilidad
    Private mvarBitmap As Drawing.Bitmap
    ''' <summary>
    ''' Path under GDAL's /vsimem virtual file system created by FileGdalBytes; Dispose unlinks it
    ''' so the buffer is released.
    ''' </summary>
    Private mvarFicheroGDALTemporal As String = ""
    Private mvarBitmapOrigBMP As Drawing.Bitmap
    ''' <summary>
    ''' Longest side, in pixels, of the downsampled overview bitmap built from a GDAL raster.
    ''' </summary>
    Private mvarCacheAnchoOAlto As Integer = 1000
    Private mvarEscalaBitmap As Double
    Private mvarTransparencia As Integer
    Private mvarTransparent As Boolean
    Private mvarClipExtent As Rectangle
    Private mvarColumns As Integer
    Private mvarFile As String
    Private mvarRows As Integer
    Private mvarTransparentColor As Integer
    Private mvarUpdateWhileDrawing As Boolean
    Private mvarUrl As String
    Private mvarValid As Boolean
    Private mvarStrError As String
    ''' <summary>
    ''' Extent in map units as reported by GDAL or set by the loaders; getSuperposicionExtent uses
    ''' it when there is no Helmert.
    ''' </summary>
    Private mvarExtent As Rectangle
    ''' <summary>
    ''' Image extent in pixel units, from 0 to width-1 and 0 to height-1. It is the coordinate frame
    ''' that DibujaBMP intersects with the requested view when the image is drawn.
    ''' </summary>
    Private mvarExtentPixels As Rectangle
    ''' <summary>
    ''' Placement transform that DibujaBMP and getSuperposicionExtent apply; it is built from the
    ''' world file or by SetHelmert.
    ''' </summary>
    Private mvar_Helmert As Helmert
    Private mvarXoffset As Double
    Private mvarYoffset As Double
    ''' <summary>
    ''' Georeferencing transform read from GDAL or the world file; SetHelmert composes user
    ''' coefficients with it, and HelmertJPGW exposes a copy of it.
    ''' </summary>
    Private mvarHelmertGiro As Helmert
    Private mvarErrorEscala As Double
    Private mvar_Proyeccion
    Private mvar_EscalaMin As Integer
    Private mvar_EscalaMax As Integer
    Private mvarGDAL As GDALRaster
    ''' <summary>
    ''' DibujaBMP's cache key: together with mvarEscalaZoomActual, this is the extent and scale the
    ''' current mvarBitmap was built for.
    ''' </summary>
    Private mvarExtentZoomActual As Rectangle
    Private mvarEscalaZoomActual As Double
    Private mvarHuso As String
    Private mvarEPSG As String
    Private mvarColEPSGs As ArrayList
    Private mvarPPP As Integer
    ''' <summary>
    ''' Lazily computed overlap footprint used by getSuperposicionExtent; SetHelmert resets it to
    ''' Nothing so it is recomputed with the new transform.
    ''' </summary>
    Private mvarExtentHuso As Rectangle
    Private mvarForzarGdal As Boolean = False
    Private mvarForzarWindows As Boolean = False
    ''' <summary>
    ''' Set only when the PDF branch of File opened the document; PDFSetPagina, PDFPaginas and
    ''' PDFTieneVariasPaginas test it to tell a PDF loaded that way apart from other sources.
    ''' </summary>
    Private mvarPDF As PdfReader
    Private mvarRutaDescarga As String
    Private mvarVideoInverso As String = ""
    Private mvarVideoInvertido As Boolean = False
    Private mvarImagenDibujadaVideoInverso As Boolean
    Private mvarSoloExtension As Boolean
    Public Property VideoInverso() As String
        Get
            VideoInverso = mvarVideoInverso
        End Get
        Set(ByVal Valor As String)
            mvarVideoInverso = Valor
        End Set
    End Property
    Public ReadOnly Property ImagenDibujadaVideoInverso() As Boolean
        Get
            ImagenDibujadaVideoInverso = mvarImagenDibujadaVideoInverso
        End Get
    End Property
    Public Property arrayEPSGs() As ArrayList
        Get
            arrayEPSGs = mvarColEPSGs
        End Get
        Set(ByVal value As ArrayList)
            mvarColEPSGs = value
        End Set
    End Property
    Public Property Huso() As String
        Get
            Huso = mvarHuso
        End Get
        Set(ByVal Valor As String)
            mvarHuso = Valor
        End Set
    End Property
    ''' <summary>
    ''' Defaults: a fully opaque layer (255), colour &amp;HFFFFFF as the transparent key, and 200 as
    ''' the PDF rendering resolution.
    ''' </summary>
    Public Sub New()
        mvarSoloLectura = False
        mvarTransparencia = 255
        mvarVisible = EstadosVisibilidad.Visible
        mvarExtentZoomActual = New Rectangle
        mvarTransparentColor = &HFFFFFF
        mvarPPP = 200
    End Sub
    ''' <summary>
    ''' When a GDAL raster is open, disposes it and unlinks the /vsimem file. Otherwise it disposes
    ''' the decoded original bitmap.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If mvarGDAL IsNot Nothing Then
            mvarGDAL.Dispose()
            If mvarFicheroGDALTemporal <> "" Then
                OSGeo.GDAL.Gdal.Unlink(mvarFicheroGDALTemporal)
            End If
        Else
            If mvarBitmapOrigBMP IsNot Nothing Then mvarBitmapOrigBMP.Dispose()
        End If
    End Sub
    Public Property ClipExtent() As Rectangle
        Get
            ClipExtent = mvarClipExtent
        End Get
        Set(ByVal newValue As Rectangle)
            mvarClipExtent = newValue
        End Set
    End Property
    Public Property Columns() As Integer
        Get
            Columns = mvarColumns
        End Get
        Set(ByVal newValue As Integer)
            mvarColumns = newValue
        End Set
    End Property
    Public ReadOnly Property Extent() As Rectangle
        Get
            Extent = mvarExtent
        End Get
    End Property
    Public ReadOnly Property layerStrError() As String
        Get
            layerStrError = mvarStrError
        End Get
    End Property
    ''' <summary>
    ''' Exposed as Integer over a Boolean field, so the getter returns -1 when set and 0 otherwise,
    ''' and any nonzero value assigned switches the flag on. It must be set before File for the GDAL
    ''' route to take effect.
    ''' </summary>
    Public Property forzarGDAL As Integer
        Get
            forzarGDAL = mvarForzarGdal
        End Get
        Set(ByVal Valor As Integer)
            mvarForzarGdal = Valor
        End Set
    End Property
    Public Property forzarWINDOWS As Integer
        Get
            forzarWINDOWS = mvarForzarWindows
        End Get
        Set(ByVal Valor As Integer)
            mvarForzarWindows = Valor
        End Set
    End Property

    ''' <summary>
    ''' Decodes an encoded image from memory through GDI+ only, without GDAL. The MemoryStream is
    ''' left open because GDI+ reads from it for the bitmap's lifetime. Failure clears Valid and
    ''' stores the message instead of throwing.
    ''' </summary>
    WriteOnly Property FileBytes As Byte()
        Set(value As Byte())
            'sólo para abrir con GetWorldImage
            Try
                mvarBitmapOrigBMP = Drawing.Bitmap.FromStream(New MemoryStream(value))
                mvarExtent = New Rectangle
                mvarExtent.Top = mvarBitmapOrigBMP.Height
                mvarExtent.Bottom = 0
                mvarExtent.Left = 0
                mvarExtent.Right = mvarBitmapOrigBMP.Width
                mvarExtentPixels = New Rectangle
                mvarExtentPixels.Left = 0
                mvarExtentPixels.Right = ImageWidth - 1
                mvarExtentPixels.Bottom = 0
                mvarExtentPixels.Top = ImageHeight - 1
                mvarHuso = ""
                mvarValid = True
            Catch ex As Exception
                mvarValid = False
                mvarStrError = ex.Message
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Puts the bytes in GDAL's in-memory file system and opens them through File with GDAL forced.
    ''' The name is built from a new GUID, so each call uses its own path.
    ''' </summary>
    Function FileGdalBytes(ByVal FileBytes As Byte(), ByVal Extension As String) As Boolean
        Try
            ' GDAL's drivers must be registered before FileFromMemBuffer or opening a raster.
            CatObjects.GDAL.GdalConfiguration.ConfigureGdal()
            Dim nombreUnico As String = Guid.NewGuid().ToString("N")
            mvarFicheroGDALTemporal = "/vsimem/imagen" & nombreUnico & "." & Extension
            OSGeo.GDAL.Gdal.FileFromMemBuffer(mvarFicheroGDALTemporal, FileBytes)
            ' The /vsimem path exists only inside GDAL and FileStream or GDI+ cannot open it, so
            ' forcing GDAL makes the File setter keep the raster rather than try the Windows
            ' route. The result is whatever Valid the setter left, or the default False after an
            ' exception here.
            forzarGDAL = True
            File = mvarFicheroGDALTemporal
            FileGdalBytes = mvarValid
        Catch ex As Exception
            mvarValid = False
            mvarStrError = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Takes ownership of the raster opened by File, which Dispose later releases, and copies its
    ''' zone. On an exception the untyped function returns Nothing, which the callers' "= False"
    ''' test treats as failure, and File then stops loading.
    ''' </summary>
    Private Function leerConGDAL(ByVal value As String, ByRef strError As String, ByRef tmpGdal As GDALRaster)
        Try
            mvarGDAL = tmpGdal
            mvarHuso = mvarGDAL.Huso
            If mvarSoloExtension Then
                Return True
            Else
                Return True
            End If
        Catch ex As Exception
            strError = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Builds, once, a whole-image overview whose longer side is mvarCacheAnchoOAlto pixels. For an
    ''' 8000x4000 raster the factors are 8 and 4, the larger (8) is kept, and the overview is
    ''' 1000x500. A 500x250 raster gives 0.5 and the image is enlarged to 1000x500. Errors are
    ''' swallowed, which leaves the overview Nothing.
    ''' </summary>
    Private Sub LeerCacheBitmapConGDAL()
        Try
            If mvarBitmapOrigBMP Is Nothing Then
                Dim dblFactorX As Double
                Dim dblFactorY As Double
                dblFactorX = mvarGDAL.Width / mvarCacheAnchoOAlto
                dblFactorY = mvarGDAL.Height / mvarCacheAnchoOAlto
                mvarEscalaBitmap = Math.Max(dblFactorX, dblFactorY)
                Dim sinRotacion As Boolean
                mvarBitmapOrigBMP = mvarGDAL.SaveBitmapDirect(0, 0, mvarGDAL.Width, mvarGDAL.Height, mvarGDAL.Width / mvarEscalaBitmap, mvarGDAL.Height / mvarEscalaBitmap, sinRotacion)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Releases the probing GDAL raster and decodes the whole file with GDI+. Unless
    ''' EstamosEnCitrix is true, the file is copied into a MemoryStream first, so the bitmap does
    ''' not keep the file locked. The stream stays open because GDI+ needs it while the bitmap
    ''' lives.
    ''' </summary>
    Private Function leerConWindows(ByVal value As String, ByRef strError As String, ByRef gDal As GDALRaster)
        Try
            gDal.Dispose()
            If EstamosEnCitrix() = True Then
                mvarBitmapOrigBMP = Drawing.Bitmap.FromFile(value)
            Else
                Dim fs As New FileStream(value, FileMode.Open, FileAccess.Read)
                Dim ms As New MemoryStream()
                fs.CopyTo(ms)
                fs.Dispose()
                ms.Position = 0
                mvarBitmapOrigBMP = Drawing.Bitmap.FromStream(ms)
            End If
            Return True
        Catch ex As Exception
            strError = ex.Message
        End Try
    End Function
    Private ReadOnly Property ImageWidth() As Double
        Get
            If mvarGDAL Is Nothing Then
                ImageWidth = mvarBitmapOrigBMP.Width
            Else
                ImageWidth = mvarGDAL.Width
            End If
        End Get
    End Property
    Private ReadOnly Property ImageHeight() As Double
        Get
            If mvarGDAL Is Nothing Then
                ImageHeight = mvarBitmapOrigBMP.Height
            Else
                ImageHeight = mvarGDAL.Height
            End If
        End Get
    End Property
    ''' <summary>
    ''' Setting the path is the main loader. A GDALRaster is always opened first to read the extent
    ''' and georeferencing, and then one of two routes keeps the pixels: GDAL, or a whole GDI+
    ''' bitmap.
    ''' </summary>
    Public Property File() As String
        Get
            File = mvarFile
        End Get
        Set(ByVal value As String)
            Dim strExt As String
            Dim hax As Double
            Dim hbx As Double
            Dim hay As Double
            Dim hby As Double
            Dim hcx As Double
            Dim hcy As Double
            Dim NombreJPGW As String

            mvarFile = value
            Try
                ' TIFF is folded into TIF, so both spellings are treated the same in the format
                ' test.
                strExt = UCase(GetExtension(value))
                If strExt = "TIFF" Then
                    strExt = "TIF"
                End If
                mvarErrorEscala = 1
                Dim varGDAL As New GDALRaster(mvarFile)
                mvarExtent = varGDAL.getExtentFile
                mvarHelmertGiro = varGDAL.getHelmertFile
                ' Route order: forced GDAL wins over forced Windows, and then the extension
                ' decides.
                If mvarForzarGdal = True Then
                    If leerConGDAL(value, mvarStrError, varGDAL) = False Then
                        Exit Property
                    End If
                Else
                    If mvarForzarWindows = True Then
                        If leerConWindows(value, mvarStrError, varGDAL) = False Then
                            Exit Property
                        End If
                    Else
                        If strExt = "JPG" Or strExt = "BMP" Or strExt = "TIF" Or strExt = "GIF" Then
                            ' Common formats are decoded whole by GDI+ unless a side exceeds 10000
                            ' pixels. A 12000x800 JPG therefore stays in GDAL, while a 5000x5000
                            ' TIF is loaded into memory.
                            If varGDAL.Height > 10000 Or varGDAL.Width > 10000 Then
                                If leerConGDAL(value, mvarStrError, varGDAL) = False Then
                                    Exit Property
                                End If
                            Else
                                If leerConWindows(value, mvarStrError, varGDAL) = False Then
                                    Exit Property
                                End If
                            End If
                        Else
                            If strExt = "PDF" Then

                                mvarPDF = New PdfReader(value)
                                Dim ficheroJPG As String
                                Dim abrirConGDAL As Boolean
                                ' Page 1 is rendered to a JPG, and the extent and Helmert are then
                                ' read again from that JPG. tratarPDF sets abrirConGDAL when the
                                ' render produced several files, a side over 15000 pixels, or an
                                ' error.
                                tratarPDF(value, 1, Nothing, abrirConGDAL, False, ficheroJPG)
                                varGDAL.Dispose()
                                varGDAL = New GDALRaster(ficheroJPG)
                                mvarExtent = varGDAL.getExtentFile
                                mvarHelmertGiro = varGDAL.getHelmertFile

                                If abrirConGDAL Then
                                    If leerConGDAL(ficheroJPG, mvarStrError, varGDAL) = False Then
                                        Exit Property
                                    End If
                                Else
                                    If leerConWindows(ficheroJPG, mvarStrError, varGDAL) = False Then
                                        Exit Property
                                    End If
                                    varGDAL.Dispose()
                                End If
                            Else
                                ' Any other extension, such as SID or PNG, stays on the GDAL
                                ' route.
                                If leerConGDAL(value, mvarStrError, varGDAL) = False Then
                                    Exit Property
                                End If
                            End If
                        End If
                    End If
                End If
                ' The pixel extent runs from 0 to size-1. For a 1000x800 image, Right is 999 and
                ' Top is 799, read from whichever source is now open.
                mvarExtentPixels = New Rectangle
                mvarExtentPixels.Left = 0
                mvarExtentPixels.Right = ImageWidth - 1
                mvarExtentPixels.Bottom = 0
                mvarExtentPixels.Top = ImageHeight - 1

                ' When a world file exists, its coefficients replace GDAL's Helmert and also
                ' become the active placement transform mvar_Helmert.
                getDatosFIleW(hax, hbx, hay, hby, hcx, hcy, NombreJPGW)
                ' A missing extent makes the layer invalid, and GDAL's error text is copied when a
                ' raster is open.
                If mvarExtent Is Nothing Then
                    mvarValid = False
                    If mvarGDAL IsNot Nothing Then
                        mvarStrError = mvarGDAL.strError
                    End If
                Else
                    mvarValid = True
                    If NombreJPGW <> "" Then
                        mvarHelmertGiro = New Helmert
                        mvarHelmertGiro.AX = hax
                        mvarHelmertGiro.BX = hbx
                        mvarHelmertGiro.cx = hcx
                        mvarHelmertGiro.AY = hay
                        mvarHelmertGiro.BY = hby
                        mvarHelmertGiro.cy = hcy
                        mvar_Helmert = New Helmert
                        mvar_Helmert.AX = hax
                        mvar_Helmert.BX = hbx
                        mvar_Helmert.cx = hcx
                        mvar_Helmert.AY = hay
                        mvar_Helmert.BY = hby
                        mvar_Helmert.cy = hcy
                    End If
                End If
                ' Guarantees a georeferencing Helmert after every successful load; without any
                ' georeferencing this is a Helmert with BY set to -1.
                If mvarHelmertGiro Is Nothing Then
                    mvarHelmertGiro = New Helmert
                    mvarHelmertGiro.BY = -1
                End If
            Catch ex As Exception
                mvarValid = False
                mvarStrError = ex.Message
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Renders one PDF page to JPG with the Ghostscript console executable, then decides how the
    ''' result should be opened. When leerImagen is true, the JPG is also decoded into imagen,
    ''' replacing and disposing the bitmap passed in. The ByRef outputs are abrirConGDAL and,
    ''' optionally, imagenJPGResul, the path of the rendered file.
    ''' </summary>
    Private Sub tratarPDF(Fichero As String, pagina As Integer, ByRef imagen As Bitmap, ByRef abrirConGDAL As Boolean, leerImagen As Boolean, Optional ByRef imagenJPGResul As String = "")
        Try
            abrirConGDAL = False
            ' The download folder is the temp directory plus PDFToPNG plus the PDF's bare name, so
            ' every page of the same PDF is rendered into the same folder.
            mvarRutaDescarga = GetDirTemp() & "PDFToPNG\" & FileName(NoExten(Fichero))
            Try
                If imagen IsNot Nothing Then
                    imagen.Dispose()
                End If

                System.IO.Directory.CreateDirectory(mvarRutaDescarga)
                If System.IO.Directory.Exists(mvarRutaDescarga) = False Then Exit Sub
                ' The folder is emptied first, so the *.JPG count taken afterwards reflects only
                ' this render.
                For Each ficheroBorrar As String In IO.Directory.GetFiles(mvarRutaDescarga)
                    IO.File.Delete(ficheroBorrar)
                Next
                Dim rutas = dirName(Application.ExecutablePath)
                ' The renderer is expected in a GDAL subfolder next to the running executable.
                Dim ficheroGS = rutas & "\GDAL\gswin64c.exe"

                ' Asks for one page (FirstPage equals LastPage) as JPEG at mvarPPP dpi. Both the
                ' output and the input paths are quoted, so paths containing spaces still work.
                Dim Argumentos As String = "-dNOPAUSE -sDEVICE=jpeg -r" & CStr(mvarPPP) & " -dBATCH -dFirstPage=" & pagina & " -dLastPage=" & pagina & " -sOutputFile=" & Chr(34) & mvarRutaDescarga & "\" & FileName(NoExten(Fichero)) & ".JPG" & Chr(34) & " " & Chr(34) & Fichero & Chr(34)
                Dim proceso = New ProcessStartInfo(ficheroGS, Argumentos)
                proceso.WindowStyle = ProcessWindowStyle.Hidden
                Dim ejecutarTareaDos = Process.Start(proceso)
                ' Waits for the renderer to exit, so that the JPG file is complete before the
                ' folder is listed.
                ejecutarTareaDos.WaitForExit()
                Dim ficheros() As String
                ficheros = IO.Directory.GetFiles(mvarRutaDescarga, "*.JPG")
                If ficheros.Length = 0 Then
                    MessageBox.Show("No se ha podido renderizar el PDF", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    mvarValid = False
                End If
                ' More than one output file, or a side over 15000 pixels, sends the PDF to the
                ' GDAL route instead of a whole in-memory bitmap.
                If ficheros.Length > 1 Then
                    abrirConGDAL = True
                Else
                    imagenJPGResul = ficheros(0)
                    Dim varGDAL As New GDALRaster(ficheros(0))
                    If varGDAL.Height > 15000 Or varGDAL.Width > 15000 Then
                        varGDAL.Dispose()
                        abrirConGDAL = True
                    Else
                        varGDAL.Dispose()
                        Application.DoEvents()
                        imagenJPGResul = ficheros(0)
                        If leerImagen = True Then
                            If EstamosEnCitrix() = True Then
                                imagen = Drawing.Bitmap.FromFile(ficheros(0))
                            Else
                                ' Copies the JPG into memory so the file is not kept locked by
                                ' GDI+; the PDF folder is emptied on the next render.
                                Dim varStream As New FileStream(ficheros(0), FileMode.Open)
                                Dim varMemoria As New MemoryStream()
                                varStream.CopyTo(varMemoria)
                                varStream.Close()
                                varStream.Dispose()
                                varMemoria.Position = 0
                                imagen = Drawing.Image.FromStream(varMemoria)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ShowError("tratarPDF", ex, False)
                abrirConGDAL = True
                Exit Sub
            End Try
        Catch ex As Exception
            ShowError("tratarPDF", ex, True)
        End Try
    End Sub
    Private Sub getDatosFIleW(ByRef HAX As Double, ByRef HBX As Double, ByRef HAY As Double, ByRef HBY As Double, ByRef HCX As Double, _
                    ByRef HCY As Double, ByRef NombreJPGW As String)
        ' Finds the world file beside the image, trying two extensions per format: JPG/JPEG use
        ' .JPGW then .JGW, TIF/TIFF use .TFW then .TIFW, PNG uses .PNGW then .PGW, BMP uses .BMPW
        ' then .BPW, and SID uses .SDW. For other extensions the name stays empty, and no world
        ' file is read.
        Dim cadena As String
        Dim sr As StreamReader
        Dim huso As String
        Try

            ' Obtenemos el nombre del jpgw apropiado
            If UCase(GetExtension(mvarFile)) = "JPG" Or UCase(GetExtension(mvarFile)) = "JPEG" Then
                NombreJPGW = Basename(mvarFile) & ".JPGW"
                If ExisteFichero(NombreJPGW) = False Then
                    NombreJPGW = Basename(mvarFile) & ".JGW"
                    If ExisteFichero(NombreJPGW) = False Then NombreJPGW = ""
                End If
            End If
            If UCase(GetExtension(mvarFile)) = "TIF" Or UCase(GetExtension(mvarFile)) = "TIFF" Then
                NombreJPGW = Basename(mvarFile) & ".TFW"
                If ExisteFichero(NombreJPGW) = False Then
                    NombreJPGW = Basename(mvarFile) & ".TIFW"
                    If ExisteFichero(NombreJPGW) = False Then NombreJPGW = ""
                End If
            End If
            If UCase(GetExtension(mvarFile)) = "PNG" Then
                NombreJPGW = Basename(mvarFile) & ".PNGW"
                If ExisteFichero(NombreJPGW) = False Then
                    NombreJPGW = Basename(mvarFile) & ".PGW"
                    If ExisteFichero(NombreJPGW) = False Then NombreJPGW = ""
                End If
            End If

            If UCase(GetExtension(mvarFile)) = "BMP" Then
                NombreJPGW = Basename(mvarFile) & ".BMPW"
                If ExisteFichero(NombreJPGW) = False Then
                    NombreJPGW = Basename(mvarFile) & ".BPW"
                    If ExisteFichero(NombreJPGW) = False Then NombreJPGW = ""
                End If
            End If
            If UCase(GetExtension(mvarFile)) = "SID" Then
                NombreJPGW = Basename(mvarFile) & ".SDW"
                If ExisteFichero(NombreJPGW) = False Then NombreJPGW = ""
            End If
            If UCase(GetExtension(mvarFile)) = "PDF" Then
                NombreJPGW = Basename(mvarFile) & ".PDFW"
                If ExisteFichero(NombreJPGW) = False Then
                    NombreJPGW = Basename(mvarFile) & ".PFW"
                    If ExisteFichero(NombreJPGW) = False Then NombreJPGW = ""
                End If
                ' A world file for a PDF is reported and then ignored.
                If NombreJPGW <> "" Then
                    MessageBox.Show("Sin programar: PDF con world file")
                    NombreJPGW = ""
                End If
            End If
            ' Reads six coefficient lines in the order AX, BX, AY, BY, CX, CY, which the File
            ' setter copies into Helmert fields of the same names.
            If NombreJPGW <> "" Then
                cadena = ""
                sr = New StreamReader(NombreJPGW)
                cadena = sr.ReadLine.Trim
                ' Commas become points and the value is parsed with the invariant culture, so
                ' "0.5" and "0,5" both read as one half whatever the Windows locale.
                HAX = Double.Parse(cadena.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
                cadena = sr.ReadLine.Trim
                HBX = Double.Parse(cadena.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
                cadena = sr.ReadLine.Trim
                HAY = Double.Parse(cadena.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
                cadena = sr.ReadLine.Trim
                HBY = Double.Parse(cadena.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
                cadena = sr.ReadLine.Trim
                HCX = Double.Parse(cadena.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
                cadena = sr.ReadLine.Trim
                HCY = Double.Parse(cadena.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
                ' Only when no zone is known yet, two optional extra lines give a zone and a
                ' datum. The datum adds an offset to the zone, so zone "30" with "ETRS89" gives
                ' "25830", and with "WGS84" gives "32630". Any other datum leaves the zone empty.
                If mvarHuso = "" Or mvarHuso Is Nothing Then
                    huso = sr.ReadLine
                    If huso <> "" Then
                        Dim datum As String = sr.ReadLine
                        If datum <> "" Then
                            If datum = "ED50" Then
                                mvarHuso = (CStr(Val(huso) + 23000))
                            End If
                            If datum = "WGS84" Then
                                mvarHuso = (CStr(Val(huso) + 32600))
                            End If
                            If datum = "ETRS89" Then
                                mvarHuso = (CStr(Val(huso) + 25800))
                            End If
                        End If
                    End If
                End If


                sr.Close()
                sr.Dispose()
            End If
        Catch ex As Exception
            ' The reader is disposed on failure too, so a malformed world file does not leave the
            ' file open.
            If sr IsNot Nothing Then sr.Dispose()
            ShowError("getDatosFileW", ex, True)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the part of tmpExtent that the image covers. Web layers have no fixed footprint, so
    ''' they return tmpExtent unchanged.
    ''' </summary>
    Public Function getSuperposicionExtent(tmpExtent As Rectangle) As Rectangle
        ' A Static local in an instance method is per instance, so this lock serializes calls on
        ' one layer only.
        Static lObjSyncObject As New Object
        Dim lObjPoly As Polygon

        Try
            If mvarUrl <> "" Then
                getSuperposicionExtent = tmpExtent
                Exit Function
            End If
            SyncLock lObjSyncObject
                ' Computed once until SetHelmert clears it. With a Helmert, the pixel-extent
                ' rectangle is pushed through the transform and its bounding box is kept, so a
                ' rotated image yields a larger axis-aligned box.
                If mvarExtentHuso Is Nothing Then
                    If mvar_Helmert Is Nothing Then
                        mvarExtentHuso = mvarExtent
                    Else
                        lObjPoly = GeomShapeLib.ExtentAsPolygon(mvarExtentPixels)
                        lObjPoly = mvar_Helmert.PoliMove(lObjPoly)
                        mvarExtentHuso = lObjPoly.Extent
                    End If
                End If
                getSuperposicionExtent = GeomShapeLib.InterseccionRectangulos(mvarExtentHuso, tmpExtent)
            End SyncLock
        Catch ex As Exception
            ShowError("getSuperposicionExtent", ex, True)
        End Try
    End Function
    Public ReadOnly Property LayerType() As LayerTypeConstants
        Get
            LayerType = LayerTypeConstants.momoImageLayer
        End Get
    End Property
    Public ReadOnly Property URL() As String
        Get
            URL = mvarUrl
        End Get
    End Property
    ''' <summary>
    ''' Returns a fresh copy of the georeferencing Helmert, so callers cannot change the layer's own
    ''' transform. When cx is 0 the result is Nothing.
    ''' </summary>
    Public ReadOnly Property HelmertJPGW() As Helmert
        Get
            If Not mvarHelmertGiro Is Nothing Then
                If mvarHelmertGiro.cx <> 0 Then
                    HelmertJPGW = New Helmert
                    HelmertJPGW.AX = mvarHelmertGiro.AX
                    HelmertJPGW.BX = mvarHelmertGiro.BX
                    HelmertJPGW.cx = mvarHelmertGiro.cx
                    HelmertJPGW.AY = mvarHelmertGiro.AY
                    HelmertJPGW.BY = mvarHelmertGiro.BY
                    HelmertJPGW.cy = mvarHelmertGiro.cy
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Dropping the georeferencing Helmert lets a later SetHelmert call with identity coefficients
    ''' clear the placement entirely, and it stops HelmertJPGW from returning a transform.
    ''' </summary>
    Public Sub LimpiaHelmertJPGW()
        mvarHelmertGiro = Nothing
    End Sub
    Public Property Name() As String
        Get
            Name = mvarNombreLayer
        End Get
        Set(ByVal newValue As String)
            mvarNombreLayer = newValue
        End Set
    End Property
    Public Property Rows() As Integer
        Get
            Rows = mvarRows
        End Get
        Set(ByVal newValue As Integer)
            mvarRows = newValue
        End Set
    End Property
    Public Property Visible() As EstadosVisibilidad
        Get
            Visible = mvarVisible
        End Get
        Set(ByVal newValue As EstadosVisibilidad)
            mvarVisible = newValue
        End Set
    End Property
    Public Property Tag() As String
        Get
            Tag = mvarTag
        End Get
        Set(ByVal newValue As String)
            mvarTag = newValue
        End Set
    End Property
    Public Property Valid() As Boolean
        Get
            Valid = mvarValid
        End Get
        Set(ByVal newValue As Boolean)
            mvarValid = newValue
        End Set
    End Property
    'TRICKY
    Public Property BitMapOrigBMP() As Drawing.Bitmap
        Get
            ' The setter disposes the current bitmap and stores a copy made with New Bitmap, so
            ' the caller still owns and may dispose the object it passed in.
            BitMapOrigBMP = mvarBitmapOrigBMP
        End Get
        Set(ByVal newValue As Drawing.Bitmap)
            If Not mvarBitmapOrigBMP Is Nothing Then
                mvarBitmapOrigBMP.Dispose()
                mvarBitmapOrigBMP = Nothing
            End If
            If Not newValue Is Nothing Then
                mvarBitmapOrigBMP = New Drawing.Bitmap(newValue)
            Else
                'TRICKY   20090207 PARA REDUCIR MEMORIA, puede ser poco fiable
                If Not mvarBitmapOrigBMP Is Nothing Then mvarBitmapOrigBMP.Dispose()
                mvarBitmapOrigBMP = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rendered output of DibujaBMP. Assigning a value replaces it with a private copy and disposes
    ''' the previous one.
    ''' </summary>
    Public Property BitMap() As Drawing.Bitmap
        Get
            BitMap = mvarBitmap
        End Get
        Set(ByVal newValue As Drawing.Bitmap)
            If Not mvarBitmap Is Nothing Then
                mvarBitmap.Dispose()
                mvarBitmap = Nothing
            End If
            If Not newValue Is Nothing Then
                mvarBitmap = New Drawing.Bitmap(newValue)
            Else
                'TRICKY   20090207 PARA REDUCIR MEMORIA
                If Not mvarBitmap Is Nothing Then mvarBitmap.Dispose()
                mvarBitmap = Nothing
            End If
        End Set
    End Property
    Public Property Transparent() As Boolean
        Get
            Transparent = mvarTransparent
        End Get
        Set(ByVal newValue As Boolean)
            mvarTransparent = newValue
        End Set
    End Property
    Public Property TransparentColor() As Integer
        Get
            TransparentColor = mvarTransparentColor
        End Get
        Set(ByVal newValue As Integer)
            mvarTransparentColor = newValue
        End Set
    End Property
    Public Property UpdateWhileDrawing() As Boolean
        Get
            UpdateWhileDrawing = mvarUpdateWhileDrawing
        End Get
        Set(ByVal newValue As Boolean)
            mvarUpdateWhileDrawing = newValue
        End Set
    End Property
    Public Property Transparencia() As Integer
        Get
            Transparencia = mvarTransparencia
        End Get
        Set(ByVal value As Integer)
            ' Clamped to 0 to 255, so for example 300 is stored as 255 and -5 as 0.
            If value < 0 Then value = 0
            If value > 255 Then value = 255
            mvarTransparencia = value
        End Set
    End Property
    ''' <summary>
    ''' Only records the URL. A non-empty URL switches DibujaBMP to downloading images and makes
    ''' getSuperposicionExtent pass extents through unchanged. The function returns its default
    ''' False.
    ''' </summary>
    Public Function ConectarWms(ByVal URL As String) As Boolean
        Try
            mvarUrl = URL
        Catch ex As Exception
            ShowError("ConectarWms", ex, True)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Renders the view into mvarBitmap and then hands it to the printer object. A redraw is always
    ''' forced, so a print never reuses a bitmap built for the screen.
    ''' </summary>
    Public Sub DibujaImagen(ByRef MapaDibujo As ObjPrinter, OrigiX As Integer, OrigiY As Integer, Ancho As Integer, Alto As Integer, Extension As Rectangle, Escala As Double)
        Dim lintAnchoMaxGDI As Integer
        Dim lintAltoMaxGDI As Integer
        Try
            ' The printer size is divided by 2.54 and each side is capped at 2048 pixels. Ancho
            ' 2540 gives 1000, and Ancho 10000 gives 3937, which is capped to 2048.
            lintAnchoMaxGDI = Ancho / 2.54
            lintAltoMaxGDI = Alto / 2.54
            If lintAnchoMaxGDI > 2048 Then
                lintAnchoMaxGDI = 2048
            End If
            If lintAltoMaxGDI > 2048 Then
                lintAltoMaxGDI = 2048
            End If
            DibujaBMP(lintAnchoMaxGDI, lintAltoMaxGDI, Extension, Escala, True)

            If mvarBitmap Is Nothing Then Exit Sub
            MapaDibujo.DrawBMP(mvarBitmap, OrigiX, OrigiY, Ancho - OrigiX, Alto - OrigiY) ' (equivale a un CopyPixels)
        Catch ex As Exception
            ShowError("DibujaImagen", ex, True)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Produces mvarBitmap for the requested map extent and output size, following one of three
    ''' paths: a static-map tile, a WMS GetMap request, or a crop of the local image. The cache key
    ''' is stored only when the method reaches its end. Every early exit therefore leaves mvarBitmap
    ''' disposed or replaced, and the next call draws again.
    ''' </summary>
    Public Sub DibujaBMP(OrigbmpAncho As Integer, OrigbmpAlto As Integer, OrigExtension As Rectangle, Escala As Double, ForzarDibujo As Boolean)
        Static lObjSyncObject As New Object
        Try
            SyncLock lObjSyncObject
                ' Skips all work when nothing forces a redraw and the extent and scale match the
                ' ones the current bitmap was built for.
                If ForzarDibujo = True _
                    Or Not mvarExtentZoomActual.Left = OrigExtension.Left _
                    Or Not mvarExtentZoomActual.Right = OrigExtension.Right _
                    Or Not mvarExtentZoomActual.Top = OrigExtension.Top _
                    Or Not mvarExtentZoomActual.Bottom = OrigExtension.Bottom _
                    Or Not mvarEscalaZoomActual = Escala Then

                    If Not mvarBitmap Is Nothing Then
                        mvarBitmap.Dispose()
                        mvarBitmap = Nothing
                    End If


                    Dim transparente As Drawing.Color
                    Dim nuevaExtension As Rectangle
                    Dim bmpAlto As Integer
                    Dim bmpAncho As Integer
                    ' A zero output size exits after the old bitmap has already been released, so
                    ' BitMap then returns Nothing.
                    If OrigbmpAncho = 0 Or OrigbmpAlto = 0 Then Exit Sub
                    transparente = Color.FromArgb(mvarTransparentColor)
                    ' With a Helmert, the view rectangle is pulled back through the inverse
                    ' transform into image space. The output size keeps the view's resolution. For
                    ' a 1000x500 view drawn at 2000x1000, mmPorPixel is 0.5, and a 400x300
                    ' image-space box with SizePixel 1 gives an 800x600 bitmap.
                    If mvar_Helmert Is Nothing Then
                        nuevaExtension = OrigExtension
                        bmpAlto = OrigbmpAlto
                        bmpAncho = OrigbmpAncho
                    Else
                        'LLAMADA POLYGONO
                        Dim lPolyOriginal As Polygon = GeomShapeLib.ExtentAsPolygon(OrigExtension)
                        Dim lPolyFotoMovido As Polygon = mvar_Helmert.iPolyMove(lPolyOriginal)
                        Dim mmPorPixel As Double
                        nuevaExtension = lPolyFotoMovido.Extent()
                        mmPorPixel = Math.Min(OrigExtension.Width / OrigbmpAncho, OrigExtension.Height / OrigbmpAlto)
                        bmpAlto = (nuevaExtension.Height * SizePixel) / mmPorPixel
                        bmpAncho = (nuevaExtension.Width * SizePixel) / mmPorPixel
                    End If
                    If Not mvarUrl = "" Then
                        'conector WMS
                        If mvarErrorEscala = Nothing Then 'TRICKY
                            mvarErrorEscala = 1
                        End If
                        ' Static-map services take a zoom level and a centre point instead of a
                        ' bounding box. ZoomDimensions holds the span of each level, starting at
                        ' 360 and halving at each step: 360, 180, 90, and so on.
                        If (UCase(Left(mvarUrl, 27)) = "HTTP://MAPS.GOOGLEAPIS.COM/" Or UCase(Left(URL, 27)) = "HTTP://DEV.VIRTUALEARTH.NET") Then
                            'https://developers.google.com/maps/documentation/staticmaps/
                            'http://msdn.microsoft.com/en-us/library/ff701714.aspx
                            Dim h As Double = nuevaExtension.Height
                            Static ZoomDimensions(30) As Double

                            Dim maxZoomGMaps As Integer = 23
                            Dim tmpZoom As Integer

                            ' The table is filled once per instance; entry 1 being 360 marks it as
                            ' already built.
                            If ZoomDimensions(1) <> 360 Then
                                ZoomDimensions(1) = 360
                                For tmpZoom = 2 To 30
                                    ZoomDimensions(tmpZoom) = ZoomDimensions(tmpZoom - 1) / 2
                                Next
                            End If
                            Dim zoomGMaps As Integer = 0
                            ' Picks the deepest level whose span still reaches the view height.
                            ' For h=1.0, levels 1 to 9 (360 down to about 1.406) are at least 1,
                            ' level 10 (about 0.703) is smaller, and the loop ends with 10, which
                            ' the decrement turns into 9. Levels beyond 23 make the method return
                            ' without an image.
                            For tmpZoom = 1 To 30
                                If ZoomDimensions(tmpZoom) < h Then
                                    Exit For
                                Else
                                    zoomGMaps = tmpZoom + 1
                                End If
                            Next
                            zoomGMaps -= 1
                            If zoomGMaps > maxZoomGMaps Then Exit Sub

                            Dim centro As Point = nuevaExtension.center
                            'compensar el centro
                            Dim nuevaExtension0 As New Rectangle
                            ' The extent is replaced by the area the tile actually covers: 1.25
                            ' times the level span wide, centred on the view. Its height is shrunk
                            ' by the cosine of the latitude, so at latitude 60 it is half the
                            ' width.
                            nuevaExtension0.Right = centro.X + (1.25 * ZoomDimensions(zoomGMaps) / 2)
                            nuevaExtension0.Left = nuevaExtension0.Right - (1.25 * ZoomDimensions(zoomGMaps))
                            Dim d As Double = (1.25 * ZoomDimensions(zoomGMaps)) * Math.Cos((centro.Y * Math.PI) / 180)
                            nuevaExtension0.Top = centro.Y + d / 2
                            nuevaExtension0.Bottom = nuevaExtension0.Top - d
                            nuevaExtension = nuevaExtension0

                            Dim direccionHttp As String
                            If (UCase(Left(mvarUrl, 27)) = "HTTP://MAPS.GOOGLEAPIS.COM/") Then
                                direccionHttp = mvarUrl & "&zoom=" & zoomGMaps & "&center=" & centro.Y.ToString(Globalization.CultureInfo.InvariantCulture) & "," & centro.X.ToString(Globalization.CultureInfo.InvariantCulture)
                            Else 'ejemplo:
                                'http://dev.virtualearth.net/REST/v1/Imagery/Map/Road/42.006875,-0.004757/16?key=BingMapsKey

                                Dim cadena1 = centro.Y.ToString(Globalization.CultureInfo.InvariantCulture) & "," & centro.X.ToString(Globalization.CultureInfo.InvariantCulture) & "/" & zoomGMaps
                                direccionHttp = Left(mvarUrl, mvarUrl.Length - 1) & cadena1 & "?key=BING_MAPS_KEY&mapsize=640,640"

                            End If
                            ' A failed download draws the ErrorWMS.JPG image from the program
                            ' folder instead. The method returns before the cache key is stored,
                            ' so the next call tries again.
                            Dim varBuffer() As Byte = DownloadDataBytes(direccionHttp, "GET")
                            If varBuffer Is Nothing Then
                                Dim ruta As String
                                DameRutaPrograma(ruta)
                                mvarBitmap = New Bitmap(ruta & "\bitmaps\ErrorWMS.JPG")
                                Exit Sub
                            End If
                            Dim MS As New MemoryStream(varBuffer)
                            mvarBitmap = New Bitmap(MS)

                        Else
                            ' WMS path: the request carries BBOX in the order left, bottom, right,
                            ' top. Invariant culture is used so decimals are written with a point
                            ' in any locale.
                            Dim BBOX As String = "BBOX= " & nuevaExtension.Left.ToString(Globalization.CultureInfo.InvariantCulture) & "," & nuevaExtension.Bottom.ToString(Globalization.CultureInfo.InvariantCulture) & "," & nuevaExtension.Right.ToString(Globalization.CultureInfo.InvariantCulture) & "," & nuevaExtension.Top.ToString(Globalization.CultureInfo.InvariantCulture)
                            Dim tmpEPSG = mvarEPSG
                            ' The code set through EPSG is the default, and a nonzero zone
                            ' replaces it with the code General.EPSG derives from it.
                            If Not mvarHuso = 0 Then tmpEPSG = General.EPSG(CInt(mvarHuso))
                            Dim strEPSG = "EPSG:" & tmpEPSG
                            ' When the server's list of codes lacks the wanted one, matching falls
                            ' back in three steps. First, the legacy or alternative codes in the
                            ' table are folded together, so 25830 becomes 32630. Next, any code of
                            ' the same length with the same last two digits is taken, so wanting
                            ' 23030 accepts EPSG:32630. Failing both, the list's first entry is
                            ' used.
                            If Not mvarColEPSGs Is Nothing Then
                                Dim lblnEPSGEncontrado As Boolean
                                For Each epsgDisponible As String In mvarColEPSGs
                                    If epsgDisponible = strEPSG Then
                                        lblnEPSGEncontrado = True
                                        Exit For
                                    End If
                                Next

                                If Not lblnEPSGEncontrado Then
                                    'cojemos el huso original si lo tiene, para hacer compatible catmandu 2.2 con la 2.1
                                    Dim lintHuso As Integer
                                    lintHuso = CInt(Right(strEPSG, strEPSG.Length - 5))
                                    Select Case lintHuso
                                        Case -2, 4258, 4326
                                            lintHuso = 4326
                                        Case -1, 4230
                                            lintHuso = 4230
                                        Case 27, 32627
                                            lintHuso = 32627
                                        Case 28, 32628
                                            lintHuso = 32628
                                        Case -29, 23029
                                            lintHuso = 23029
                                        Case -30, 23030
                                            lintHuso = 23030
                                        Case -31, 23031
                                            lintHuso = 23031
                                        Case 29, 25829, 32629
                                            lintHuso = 32629
                                        Case 30, 25830, 32630
                                            lintHuso = 32630
                                        Case 31, 25831, 32631
                                            lintHuso = 32631
                                        Case 3785 'esto se puede cambiar por 3857
                                            lintHuso = 3785
                                        Case Else
                                            'no hacemos nada
                                    End Select
                                    'buscamos el huso nuevo
                                    For Each epsgDisponible As String In mvarColEPSGs
                                        If epsgDisponible = "EPSG:" & CStr(lintHuso) Then
                                            lblnEPSGEncontrado = True
                                            strEPSG = epsgDisponible
                                            Exit For
                                        End If
                                    Next

                                    If Not lblnEPSGEncontrado Then
                                        'buscamos por los dos últimos digitos
                                        For Each epsgDisponible As String In mvarColEPSGs
                                            If Len(CStr(lintHuso)) = epsgDisponible.Length - 5 Then
                                                If Right(CStr(lintHuso), 2) = Right(epsgDisponible, 2) Then
                                                    lblnEPSGEncontrado = True
                                                    strEPSG = epsgDisponible
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        If Not lblnEPSGEncontrado Then strEPSG = mvarColEPSGs(0)
                                    End If
                                End If

                            End If

                            Dim CRSStr As String = "SRS=" & strEPSG
                            ' Servers at version 1.3.0 expect CRS=, while earlier versions take
                            ' SRS=. The five characters after VERSION= in the URL decide which one
                            ' is sent.
                            Dim lintpos = InStr(mvarUrl, "VERSION=", General.CompareMethod.Binary)
                            If lintpos Then
                                Dim tmpVersion As String
                                tmpVersion = Mid(mvarUrl, lintpos + 8, 5)
                                If tmpVersion = "1.3.0" Then
                                    CRSStr = "CRS=" & strEPSG
                                End If
                            End If

                            Dim docHttp As String

                            docHttp = mvarUrl & "&REQUEST=GetMap&" & CRSStr & "&width=" & bmpAncho & "&height=" & bmpAlto & "&" & BBOX
                            Try
                                Dim varBuffer() As Byte = DownloadDataBytes(docHttp, "GET")
                                Dim varStream As Stream

                                varStream = New MemoryStream(varBuffer)
                                varStream = New MemoryStream(varBuffer)
                                mvarBitmap = New Bitmap(varStream)
                                ' For indexed images, the loop leaves transparente holding the
                                ' last palette entry, or white when that entry has alpha 0. The
                                ' final MakeTransparent step uses that colour.
                                If Not mvarBitmap.Palette Is Nothing Then
                                    Dim lcolPaleta As System.Drawing.Color() = mvarBitmap.Palette.Entries
                                    Dim colorPaleta As System.Drawing.Color
                                    Dim i As Integer
                                    For i = 0 To lcolPaleta.Length - 1
                                        transparente = lcolPaleta(i)
                                        If transparente.A = 0 Then 'TRICKY asegurarnos que el fondo never es transparente
                                            transparente = Color.White
                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                                ' Any download or decode failure shows the ErrorWMS.JPG
                                ' placeholder instead of propagating.
                                Dim ruta As String
                                DameRutaPrograma(ruta)
                                mvarBitmap = New Bitmap(ruta & "\bitmaps\ErrorWMS.JPG")
                            End Try
                        End If
                    Else
                        'intersectamos con el extent de la imagen
                        Dim intersecacionGeograficaJPGW As Bitmap = Nothing
                        ' Local image path: only the part of the view that overlaps the pixel
                        ' extent is read. Its output size scales with the bitmap, so for a
                        ' 1000-unit view drawn 500 wide, a 300-unit overlap becomes 150 pixels.
                        If BoxOverlap(nuevaExtension, mvarExtentPixels, 0) Then
                            Dim intersecacionGeografica As New Rectangle
                            intersecacionGeografica = GeomShapeLib.InterseccionRectangulos(mvarExtentPixels, nuevaExtension)
                            'TRICKY el extent original debería ser uno proporcional
                            Dim bmpIntersecacionAncho As Integer = intersecacionGeografica.Width * bmpAncho / nuevaExtension.Width
                            Dim bmpIntersecacionAlto As Integer = intersecacionGeografica.Height * bmpAlto / nuevaExtension.Height
                            If bmpIntersecacionAncho = 0 Or bmpIntersecacionAlto = 0 Then Exit Sub
                            Dim leerImagen As Boolean
                            ' GDAL sources are read through the overview when it already holds
                            ' more pixels across the overlap than the output needs, and directly
                            ' from the raster otherwise. For a 20000-pixel-wide image drawn whole
                            ' at 800 wide, the overview gives about 1000 pixels, so it is used.
                            ' Zoomed to a 2000-pixel strip, the overview gives about 100 pixels,
                            ' so GDAL is read directly.
                            If mvarGDAL Is Nothing Then
                                leerImagen = False
                            Else
                                If mvarBitmapOrigBMP Is Nothing Then
                                    If intersecacionGeografica.Width * mvarCacheAnchoOAlto / mvarExtentPixels.Width > bmpIntersecacionAncho Then
                                        LeerCacheBitmapConGDAL()
                                        leerImagen = False
                                    Else
                                        leerImagen = True
                                    End If
                                Else
                                    If intersecacionGeografica.Width * mvarBitmapOrigBMP.Width / mvarExtentPixels.Width > bmpIntersecacionAncho Then
                                        leerImagen = False
                                    Else
                                        leerImagen = True
                                    End If
                                End If
                            End If


                            Dim grIntersecacionGeografica As Graphics

                            ' Definimos el colorkey para que al pintarlo con los graphics lo haga transparente. Usamos el que el usuario quiera, ok?

                            If leerImagen = True Then
                                ' Leemos la foto usando GDAL
                                Dim desplazamientoX As Integer = intersecacionGeografica.Left
                                Dim desplazamientoY As Integer = intersecacionGeografica.Bottom
                                Dim anchoLectura As Integer = intersecacionGeografica.Width
                                Dim altoLectura As Integer = intersecacionGeografica.Height
                                ' The read window is clipped so that offset plus size never runs
                                ' past the raster's width or height.
                                If desplazamientoX + anchoLectura > mvarGDAL.Width Then 'esto es un error que desborda el tamaño de la imagen, puede pasar por un truncamiento...
                                    anchoLectura = mvarGDAL.Width - desplazamientoX
                                End If
                                If desplazamientoY + altoLectura > mvarGDAL.Height Then 'esto es un error que desborda el tamaño de la imagen, puede pasar por un truncamiento...
                                    altoLectura = mvarGDAL.Height - desplazamientoY
                                End If
                                '========================================
                                ' 20081001
                                If bmpIntersecacionAncho > 2048 Then
                                    ' The resampled output is capped at 2048 on each side, the
                                    ' same limit DibujaImagen uses.
                                    bmpIntersecacionAncho = 2048
                                End If
                                If bmpIntersecacionAlto > 2048 Then
                                    bmpIntersecacionAlto = 2048
                                End If
                                '====================================
                                intersecacionGeograficaJPGW = mvarGDAL.SaveBitmapDirect(desplazamientoX, desplazamientoY, anchoLectura, altoLectura, bmpIntersecacionAncho, bmpIntersecacionAlto, False)
                            Else
                                ' Leemos la foto mala con windows
                                intersecacionGeograficaJPGW = New Bitmap(bmpIntersecacionAncho, bmpIntersecacionAlto, Drawing.Imaging.PixelFormat.Format32bppArgb)
                                ' The colour key makes pixels of the configured transparent colour
                                ' come out transparent when the original bitmap is drawn onto the
                                ' 32-bit ARGB tile.
                                Dim lAtributos As New Drawing.Imaging.ImageAttributes()
                                lAtributos.SetColorKey(transparente, transparente)
                                Dim lRectanguloOrigen As System.Drawing.Rectangle
                                ' The source rectangle is mapped from pixel-extent units into the
                                ' bitmap's own pixels, which also covers the overview being
                                ' smaller than the raster. With a Helmert the row offset is
                                ' measured from Bottom; without one it is measured from Top,
                                ' because bitmap rows run downward.
                                If mvar_Helmert IsNot Nothing Then
                                    lRectanguloOrigen = New System.Drawing.Rectangle( _
                                        (intersecacionGeografica.Left - mvarExtentPixels.Left) * (mvarBitmapOrigBMP.Width + 1) / mvarExtentPixels.Width, _
                                        (intersecacionGeografica.Bottom - mvarExtentPixels.Bottom) * (mvarBitmapOrigBMP.Height + 1) / mvarExtentPixels.Height, _
                                        (intersecacionGeografica.Right - intersecacionGeografica.Left) * (mvarBitmapOrigBMP.Width + 1) / mvarExtentPixels.Width, _
                                        (intersecacionGeografica.Top - intersecacionGeografica.Bottom) * (mvarBitmapOrigBMP.Height + 1) / mvarExtentPixels.Height)
                                Else
                                    lRectanguloOrigen = New System.Drawing.Rectangle( _
                                        (intersecacionGeografica.Left - mvarExtentPixels.Left) * (mvarBitmapOrigBMP.Width + 1) / mvarExtentPixels.Width, _
                                        (mvarExtentPixels.Top - intersecacionGeografica.Top) * (mvarBitmapOrigBMP.Height + 1) / mvarExtentPixels.Height, _
                                        (intersecacionGeografica.Right - intersecacionGeografica.Left) * (mvarBitmapOrigBMP.Width + 1) / mvarExtentPixels.Width, _
                                        (intersecacionGeografica.Top - intersecacionGeografica.Bottom) * (mvarBitmapOrigBMP.Height + 1) / mvarExtentPixels.Height)
                                End If
                                Dim lRectDestino As New System.Drawing.Rectangle(0, 0, bmpIntersecacionAncho, bmpIntersecacionAlto)

                                ' The tile starts fully transparent, so any area the source does
                                ' not cover stays see-through. A drawing exception is swallowed
                                ' and leaves that tile blank.
                                grIntersecacionGeografica = Graphics.FromImage(intersecacionGeograficaJPGW)
                                grIntersecacionGeografica.Clear(Color.Transparent) 'nuevo ya que el jpgw desplazado, las pixels que caen fuera aparecen negras.
                                Try
                                    grIntersecacionGeografica.DrawImage(mvarBitmapOrigBMP, lRectDestino, lRectanguloOrigen.X, lRectanguloOrigen.Y, lRectanguloOrigen.Width, lRectanguloOrigen.Height, GraphicsUnit.Pixel, lAtributos)
                                Catch ex As Exception

                                End Try

                                grIntersecacionGeografica.Dispose()
                                grIntersecacionGeografica = Nothing
                            End If

                            ' Creamos un bitmap intermedio de la intersección ya reescalada
                            If nuevaExtension.Left = intersecacionGeografica.Left And nuevaExtension.Right = intersecacionGeografica.Right And nuevaExtension.Top = intersecacionGeografica.Top And nuevaExtension.Bottom = intersecacionGeografica.Bottom Then
                                ' When the overlap is the whole view, the tile already is the
                                ' result. Otherwise it is placed into a bitmap of the full output
                                ' size at the scaled offset, so an overlap 200 units from the left
                                ' of a 1000-unit view drawn 500 wide lands at x=100.
                                If Not mvarBitmap Is Nothing Then
                                    mvarBitmap.Dispose()
                                    mvarBitmap = Nothing
                                End If
                                mvarBitmap = intersecacionGeograficaJPGW.Clone
                            Else
                                If Not mvarBitmap Is Nothing Then
                                    mvarBitmap.Dispose()
                                    mvarBitmap = Nothing
                                End If
                                mvarBitmap = New Bitmap(bmpAncho, bmpAlto)
                                Dim posiXBitMapIntersecacionGeografica As Integer = (intersecacionGeografica.Left - nuevaExtension.Left) * bmpAncho / nuevaExtension.Width
                                Dim posiYBitMapIntersecacionGeografica As Integer = (intersecacionGeografica.Bottom - nuevaExtension.Bottom) * bmpAlto / nuevaExtension.Height
                                Dim grBitmapResultado As Graphics = Graphics.FromImage(mvarBitmap)
                                grBitmapResultado.DrawImage(intersecacionGeograficaJPGW, posiXBitMapIntersecacionGeografica, posiYBitMapIntersecacionGeografica)
                                intersecacionGeograficaJPGW.Dispose()
                                intersecacionGeograficaJPGW = Nothing
                                grBitmapResultado.Dispose()
                                grBitmapResultado = Nothing
                            End If
                        Else
                            If Not mvarBitmap Is Nothing Then mvarBitmap.Dispose() : mvarBitmap = Nothing
                        End If
                        If Not intersecacionGeograficaJPGW Is Nothing Then
                            intersecacionGeograficaJPGW.Dispose()
                            intersecacionGeograficaJPGW = Nothing
                        End If
                    End If
                    ' The cache key is recorded only here, after the image has been built
                    ' successfully.
                    mvarExtentZoomActual = OrigExtension
                    mvarEscalaZoomActual = Escala
                    ' Only a Helmert with a rotation or shear term (BX or AY nonzero) is resampled
                    ' pixel by pixel through MueveBitmap. A pure scale and offset is already
                    ' handled by the cropping above.
                    If Not mvar_Helmert Is Nothing And Not mvarBitmap Is Nothing Then ' Rotamos si nos viene un resultado
                        If Not mvar_Helmert.BX = 0 Or Not (mvar_Helmert.AY = 0) Then
                            Dim bitmapMovido As Bitmap = MueveBitmap(mvarBitmap, nuevaExtension, mvar_Helmert, OrigbmpAncho, OrigbmpAlto, OrigExtension)
                            mvarBitmap.Dispose()
                            mvarBitmap = bitmapMovido.Clone
                            bitmapMovido.Dispose()
                        End If
                    End If
                    If mvarBitmap Is Nothing Then Exit Sub
                    ' Si el helmertgiro es el de un video inverso giramos la foto
                    If mvarVideoInverso = "S" Then
                        ' Records whether the inverse ("S") display was requested, for callers
                        ' reading ImagenDibujadaVideoInverso.
                        mvarImagenDibujadaVideoInverso = True
                    Else
                        mvarImagenDibujadaVideoInverso = False
                    End If
                    ' Inverts the colours only when the requested mode ("S") and the current state
                    ' of mvarVideoInvertido differ.
                    If mvarVideoInverso = "S" And Not mvarVideoInvertido Or mvarVideoInverso = "N" And mvarVideoInvertido Then
                        ' Esto lo que hace es hacer más negras las zonas blancas
                        Dim esBlancoYNegro As Boolean = False
                        ' The source counts as black-and-white when it is 8-bit indexed. The
                        ' 32-bit branch below can only run when mvarBitmapOrigBMP exists, because
                        ' with no original bitmap the test was made on mvarBitmap itself.
                        If mvarBitmapOrigBMP Is Nothing Then
                            esBlancoYNegro = (mvarBitmap.PixelFormat = PixelFormat.Format8bppIndexed)
                        Else
                            esBlancoYNegro = (mvarBitmapOrigBMP.PixelFormat = PixelFormat.Format8bppIndexed)
                        End If
                        If esBlancoYNegro Then
                            If mvarBitmap.PixelFormat = PixelFormat.Format32bppArgb Then
                                ' A palette whose entries 1 and 2 are equal is taken as
                                ' two-colour. Each pixel is then rewritten: if its first byte is
                                ' 255 or it is not fully opaque, it becomes opaque black;
                                ' otherwise it becomes fully transparent white.
                                Dim mvarPaleta As ColorPalette = mvarBitmapOrigBMP.Palette
                                If mvarPaleta.Entries(2) = mvarPaleta.Entries(1) Then
                                    ' Objeto BitmapData.
                                    Dim bmpDatos As System.Drawing.Imaging.BitmapData
                                    Dim punteroImagen As IntPtr


                                    ' Obtiene el formato de pixel de la imagen original.
                                    Dim formatoPixel As System.Drawing.Imaging.PixelFormat
                                    formatoPixel = mvarBitmap.PixelFormat

                                    ' Bloquea la imagen y nos da acceso a los datos del bitmap.
                                    bmpDatos = mvarBitmap.LockBits(New System.Drawing.Rectangle(0, 0, mvarBitmap.Width, mvarBitmap.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, formatoPixel)

                                    ' puntero a los pixels del bitmap.
                                    ' Para poder acceder a ellos usaremos PtrToStructure.
                                    punteroImagen = bmpDatos.Scan0

                                    Dim bytesPorPixel As Integer = 4

                                    Dim puntero As Integer = 0

                                    ' Fila a fila...
                                    For bucle2 As Integer = 0 To mvarBitmap.Height - 1
                                        ' Columna pixel por pixel...
                                        For bucle1 As Integer = 0 To mvarBitmap.Width - 1

                                            ' Para cada pixel pillamos su valor de R


                                            Dim valorR As Byte = System.Runtime.InteropServices.Marshal.ReadByte(punteroImagen, puntero + (bytesPorPixel * bucle1))

                                            'acceso al alfa
                                            Dim valorA As Byte = System.Runtime.InteropServices.Marshal.ReadByte(punteroImagen, puntero + (bytesPorPixel * bucle1) + 3)

                                            If valorR = 255 Or Not valorA = 255 Then
                                                System.Runtime.InteropServices.Marshal.WriteByte(punteroImagen, puntero + (bytesPorPixel * bucle1), 0)
                                                System.Runtime.InteropServices.Marshal.WriteByte(punteroImagen, puntero + (bytesPorPixel * bucle1) + 1, 0)
                                                System.Runtime.InteropServices.Marshal.WriteByte(punteroImagen, puntero + (bytesPorPixel * bucle1) + 2, 0) 'alfa 255
                                                System.Runtime.InteropServices.Marshal.WriteByte(punteroImagen, puntero + (bytesPorPixel * bucle1) + 3, 255)
                                            Else
                                                System.Runtime.InteropServices.Marshal.WriteByte(punteroImagen, puntero + (bytesPorPixel * bucle1), 255)
                                                System.Runtime.InteropServices.Marshal.WriteByte(punteroImagen, puntero + (bytesPorPixel * bucle1) + 1, 255)
                                                System.Runtime.InteropServices.Marshal.WriteByte(punteroImagen, puntero + (bytesPorPixel * bucle1) + 2, 255) 'alfa 0
                                                System.Runtime.InteropServices.Marshal.WriteByte(punteroImagen, puntero + (bytesPorPixel * bucle1) + 3, 0)
                                            End If
                                        Next
                                        ' avanzar al inicio de la siguente línea.
                                        puntero += bmpDatos.Stride
                                    Next
                                    ' Desbloqueamos el bitmap
                                    mvarBitmap.UnlockBits(bmpDatos)
                                End If
                            Else
                                ' For an indexed result the palette is edited instead. Entries 0
                                ' and 1 become black and transparent, swapped according to which
                                ' one was transparent. The Palette getter returns a copy, so the
                                ' edited palette must be assigned back.
                                Dim mvarPaleta As ColorPalette = mvarBitmap.Palette
                                If mvarPaleta.Entries(2) = mvarPaleta.Entries(1) Then
                                    If mvarPaleta.Entries(1).ToArgb = Drawing.Color.Transparent.ToArgb Then
                                        mvarPaleta.Entries(0) = Drawing.Color.Transparent
                                        mvarPaleta.Entries(1) = Drawing.Color.Black
                                    Else
                                        mvarPaleta.Entries(1) = Drawing.Color.Transparent
                                        mvarPaleta.Entries(0) = Drawing.Color.Black
                                    End If
                                    mvarBitmap.Palette = mvarPaleta
                                End If
                            End If
                        End If
                    End If

                    ' MakeTransparent is skipped when the key equals Color.Transparent. With the
                    ' default key &HFFFFFF, FromArgb gives white with alpha 0, whose ARGB value is
                    ' the same as Color.Transparent, so nothing is keyed.
                    If mvarBitmap.PixelFormat <> PixelFormat.Format32bppArgb Then
                        If transparente.ToArgb <> Drawing.Color.Transparent.ToArgb Then
                            mvarBitmap.MakeTransparent(transparente)
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ShowError("DibujaBMP", ex, True)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Resamples lBitmap through the placement Helmert by nearest neighbour, producing an image of
    ''' OrigbmpAncho x OrigbmpAlto in the same pixel format. Each output pixel is mapped back to a
    ''' source pixel, and source pixels that fall outside are filled with a background value.
    ''' </summary>
    Private Function MueveBitmap(ByVal lBitmap As Bitmap, extension As Rectangle, mHelmert As Helmert, OrigbmpAncho As Integer, OrigbmpAlto As Integer, OrigExtension As Rectangle) As Bitmap
        ' Obtenemos el factor multiplicativo, en flag
        Dim flag As Integer
        ' The number of bytes per pixel is used to compute pixel offsets within a row. A format
        ' not listed leaves it at 0.
        Select Case lBitmap.PixelFormat
            Case PixelFormat.Format8bppIndexed
                flag = 1
            Case PixelFormat.Format16bppGrayScale
                flag = 2
            Case PixelFormat.Format24bppRgb
                flag = 3
            Case PixelFormat.Format32bppArgb
                flag = 4
            Case PixelFormat.Format48bppRgb
                flag = 6
            Case PixelFormat.Format64bppArgb
                flag = 8
        End Select

        Dim mNewBitmap As New Bitmap(OrigbmpAncho, OrigbmpAlto, lBitmap.PixelFormat)

        ' Objeto BitmapData.
        Dim bmpDatosDesdeAqui As BitmapData
        Dim bmpDatosNuevoBitmap As BitmapData

        ' Punteros a la imagen original y a la nueva
        Dim punteroImagen As IntPtr
        Dim punteroNewImagen As IntPtr

        Dim transparente As Byte

        ' For indexed images, the output shares the palette, and the index closest to white is
        ' used as the background. The score is the sum of each channel's distance from 255; its
        ' maximum is 765, below the starting 2500, so the first entry always qualifies. With black
        ' and white entries, white wins with a score of 0.
        If lBitmap.PixelFormat = PixelFormat.Format8bppIndexed Then
            ' Copia de la paleta de colores
            mNewBitmap.Palette = lBitmap.Palette
            ' Calculamos que color de los blancos es más cercano en su canal azul
            Dim dif As Integer = 2500
            For i As Integer = 0 To UBound(lBitmap.Palette.Entries, 0)
                Dim col As System.Drawing.Color = lBitmap.Palette.Entries(i)
                Dim Newdif As Integer = (255 - col.R) + (255 - col.G) + (255 - col.B)
                If Newdif < dif Then
                    dif = Newdif
                    transparente = i
                End If
            Next
        End If

        'Creamos un helmert con las coordenadas de la foto en mm, know
        Dim HelmertFoto As New Helmert
        ' HelmertFoto maps lBitmap pixels into the extent's coordinates. For web images, rows are
        ' counted down from Top rather than up from Bottom, because the downloaded picture has
        ' north at row 0.
        If mvarUrl = "" Then 'video e imagen
            HelmertFoto.AX = extension.Width / lBitmap.Width
            HelmertFoto.BX = 0
            HelmertFoto.cx = extension.Left
            HelmertFoto.AY = 0
            HelmertFoto.BY = extension.Height / lBitmap.Height
            HelmertFoto.cy = extension.Bottom
        Else
            'import: la url siempre es al reves
            HelmertFoto.AX = extension.Width / lBitmap.Width
            HelmertFoto.BX = 0
            HelmertFoto.cx = extension.Left
            HelmertFoto.AY = 0
            HelmertFoto.BY = -extension.Height / lBitmap.Height
            HelmertFoto.cy = extension.Top
        End If

        ' helmert3 maps output pixels (column, row) into the view extent with Y counted down from
        ' Top. HelmertTotal chains it with the inverse placement and the inverse HelmertFoto, so
        ' feeding it an output pixel yields the source pixel to copy.
        Dim helmert3 As New Helmert
        helmert3.AX = OrigExtension.Width / OrigbmpAncho
        helmert3.BX = 0
        helmert3.cx = OrigExtension.Left
        helmert3.AY = 0
        helmert3.BY = -OrigExtension.Height / OrigbmpAlto
        helmert3.cy = OrigExtension.Top

        ' Creamos le helmert total, pasa por la pantalla
        ' helmerntotal = helmert3 + iHelmert + iHelmertFoto
        Dim HelmertTotal As Helmert = helmert3.Merge(mHelmert.iHelmert).Merge(HelmertFoto.iHelmert)
        ' Bloquea la imagen y nos da acceso a los datos del bitmap.
        bmpDatosNuevoBitmap = mNewBitmap.LockBits(New System.Drawing.Rectangle(0, 0, mNewBitmap.Width, mNewBitmap.Height), ImageLockMode.ReadWrite, lBitmap.PixelFormat)
        ' Both bitmaps stay locked for the whole loop and are unlocked in Finally, so an exception
        ' cannot leave them locked.
        bmpDatosDesdeAqui = lBitmap.LockBits(New System.Drawing.Rectangle(0, 0, lBitmap.Width, lBitmap.Height), ImageLockMode.ReadWrite, lBitmap.PixelFormat)
        Try
            ' puntero a los pixels del bitmap.
            ' Para poder acceder a ellos usaremos PtrToStructure.
            Dim ByteOffset As Integer = bmpDatosNuevoBitmap.Stride
            punteroNewImagen = bmpDatosNuevoBitmap.Scan0
            Dim ByteOffset1 As Integer = bmpDatosDesdeAqui.Stride
            punteroImagen = bmpDatosDesdeAqui.Scan0
            Dim a As Integer, b As Integer 'indices de los píxeles rotados por la url    
            For a = 0 To OrigbmpAlto - 1
                ' Columna pixel por pixel...
                For b = 0 To OrigbmpAncho - 1
                    ' Source coordinates are stored in Integer variables, which rounds them to the
                    ' nearest pixel; results outside the source bounds take the background value.
                    Dim c As Integer = HelmertTotal.AX * b + HelmertTotal.BX * a + HelmertTotal.cx
                    Dim d As Integer = HelmertTotal.AY * b + HelmertTotal.BY * a + HelmertTotal.cy

                    If _
                    c >= 0 And c < lBitmap.Width And _
                    d >= 0 And d < lBitmap.Height Then
                        Select Case bmpDatosDesdeAqui.PixelFormat
                            Case PixelFormat.Format8bppIndexed
                                System.Runtime.InteropServices.Marshal.WriteByte(punteroNewImagen, ByteOffset * a + 1 * b, System.Runtime.InteropServices.Marshal.ReadByte(punteroImagen, ByteOffset1 * d + 1 * c))
                            Case PixelFormat.Format16bppGrayScale
                                System.Runtime.InteropServices.Marshal.WriteInt16(punteroNewImagen, ByteOffset * a + 2 * b, System.Runtime.InteropServices.Marshal.ReadInt16(punteroImagen, ByteOffset1 * d + 2 * c))
                            Case PixelFormat.Format24bppRgb, PixelFormat.Format32bppArgb
                                ' For every pixel except the last one, a whole Int32 is copied at
                                ' a time. The very last pixel is copied byte by byte, so for
                                ' 24-bit images the 4-byte write does not run past the end of the
                                ' last 3-byte pixel.
                                If a <> (OrigbmpAlto - 1) Or b <> (OrigbmpAncho - 1) Then 'escalan las últimas row y colums
                                    System.Runtime.InteropServices.Marshal.WriteInt32(punteroNewImagen, ByteOffset * a + flag * b, System.Runtime.InteropServices.Marshal.ReadInt32(punteroImagen, ByteOffset1 * d + flag * c))
                                Else
                                    For i As Integer = 0 To flag - 1
                                        System.Runtime.InteropServices.Marshal.WriteByte(punteroNewImagen, ByteOffset * a + flag * b + i, System.Runtime.InteropServices.Marshal.ReadByte(punteroImagen, ByteOffset1 * d + flag * c + i))
                                    Next
                                End If
                            Case PixelFormat.Format64bppArgb
                                System.Runtime.InteropServices.Marshal.WriteInt64(punteroNewImagen, ByteOffset * a + flag * b, System.Runtime.InteropServices.Marshal.ReadInt64(punteroImagen, ByteOffset1 * d + flag * c))
                            Case Else
                                For i As Integer = 0 To flag - 1
                                    System.Runtime.InteropServices.Marshal.WriteByte(punteroNewImagen, ByteOffset * a + flag * b + i, System.Runtime.InteropServices.Marshal.ReadByte(punteroImagen, ByteOffset1 * d + flag * c + i))
                                Next
                        End Select
                    Else
                        ' Background values: the near-white palette index for 8-bit images, 255
                        ' for 16-bit greyscale, and 16777215 (&HFFFFFF) for 24-, 32- and 64-bit
                        ' images.
                        Select Case bmpDatosDesdeAqui.PixelFormat
                            Case PixelFormat.Format8bppIndexed
                                ' cambiar por condiciones en el helmert
                                System.Runtime.InteropServices.Marshal.WriteByte(punteroNewImagen, ByteOffset * a + 1 * b, transparente) 'nuevo ya que el jpgw desplazado, las pixels que caen fuera aparecen negras.
                            Case PixelFormat.Format16bppGrayScale
                                System.Runtime.InteropServices.Marshal.WriteInt16(punteroNewImagen, ByteOffset * a + 2 * b, 255I)
                            Case PixelFormat.Format24bppRgb, PixelFormat.Format32bppArgb
                                System.Runtime.InteropServices.Marshal.WriteInt32(punteroNewImagen, ByteOffset * a + flag * b, 16777215)
                            Case PixelFormat.Format64bppArgb
                                System.Runtime.InteropServices.Marshal.WriteInt64(punteroNewImagen, ByteOffset * a + 8 * b, 16777215)
                            Case Else
                                For i As Integer = 0 To flag - 1
                                    System.Runtime.InteropServices.Marshal.WriteByte(punteroNewImagen, ByteOffset * a + flag * b + i, 255)
                                Next
                        End Select
                    End If
                Next
            Next


        Finally
            ' Desbloqueamos el bitmap
            'TRICKY al hacerlo siempre casca debido a que las funciones dotnet del divineobject y puede que tambien las GDI...
            lBitmap.UnlockBits(bmpDatosDesdeAqui)
            mNewBitmap.UnlockBits(bmpDatosNuevoBitmap)
        End Try
        Return mNewBitmap
    End Function
    ''' <summary>
    ''' Returns a colour-inverted copy. On an exception the error is shown and the result is
    ''' Nothing.
    ''' </summary>
    Public Function InvierteBitmap(ByVal lBitmap As Bitmap) As Bitmap
        Dim pf As System.Drawing.Imaging.PixelFormat
        Try
            Dim retorno As Bitmap
            If pf = PixelFormat.Format8bppIndexed Then
                retorno = lBitmap.Clone
                Dim mvarPaleta As ColorPalette = retorno.Palette
                Dim lcolPaleta As System.Drawing.Color() = mvarPaleta.Entries
                Dim transparente As Drawing.Color

                Dim i As Integer
                For i = 0 To lcolPaleta.Length - 1
                    transparente = lcolPaleta(i)
                    transparente = System.Drawing.Color.FromArgb(255, 255 - transparente.R, 255 - transparente.G, 255 - transparente.B)
                Next


                mvarBitmap.Palette = mvarPaleta


            Else
                ' New Bitmap(width, height) is 32-bit ARGB. Both bitmaps are locked in that
                ' format, so any source format is read as 4 bytes per pixel.
                Dim mNewBitmap As New Bitmap(lBitmap.Width, lBitmap.Height)

                pf = mNewBitmap.PixelFormat


                ' Objeto BitmapData.
                Dim bmpDatosDesdeAqui As BitmapData
                Dim bmpDatosNuevoBitmap As BitmapData

                ' Puntero a la imagen original.
                Dim punteroImagen As IntPtr
                ' Puntero a la imagen donde vuelco
                Dim punteroNewImagen As IntPtr

                'variables de mi propio puntero
                Dim bytesPorPixel As Integer

                bytesPorPixel = 4

                ' Bloquea la imagen y nos da acceso a los datos del bitmap.
                bmpDatosNuevoBitmap = mNewBitmap.LockBits(New System.Drawing.Rectangle(0, 0, lBitmap.Width, lBitmap.Height), ImageLockMode.ReadWrite, pf)
                bmpDatosDesdeAqui = lBitmap.LockBits(New System.Drawing.Rectangle(0, 0, lBitmap.Width, lBitmap.Height), ImageLockMode.ReadWrite, pf)
                Try
                    ' puntero a los pixels del bitmap.
                    ' Para poder acceder a ellos usaremos PtrToStructure.
                    Dim ByteOffset As Integer = bmpDatosNuevoBitmap.Stride
                    punteroNewImagen = bmpDatosNuevoBitmap.Scan0
                    Dim ByteOffset1 As Integer = bmpDatosDesdeAqui.Stride
                    punteroImagen = bmpDatosDesdeAqui.Scan0
                    Dim fila As Integer
                    Dim columna As Integer
                    ' Fila a fila...
                    For fila = 0 To lBitmap.Height - 1
                        ' Columna pixel por pixel...
                        For columna = 0 To lBitmap.Width - 1
                            Dim pixelValue As Integer = System.Runtime.InteropServices.Marshal.ReadInt32(punteroImagen, (ByteOffset1 * fila) + (bytesPorPixel * columna))
                            Dim cl1 As Color = Drawing.Color.FromArgb(pixelValue)
                            ' Opaque pixels have their RGB inverted, so (255,10,200,30) becomes
                            ' (255,245,55,225). Pixels that are not fully opaque become an opaque
                            ' grey of 255 minus alpha, so a fully transparent pixel turns white
                            ' and alpha 128 gives 127.
                            If cl1.A <> 255 Then
                                cl1 = Color.FromArgb(255, 255 - cl1.A, 255 - cl1.A, 255 - cl1.A)
                            Else
                                cl1 = Color.FromArgb(255, 255 - cl1.R, 255 - cl1.G, 255 - cl1.B)
                            End If
                            System.Runtime.InteropServices.Marshal.WriteInt32(punteroNewImagen, (ByteOffset * fila) + (bytesPorPixel * columna), cl1.ToArgb)
                        Next
                    Next
                Finally
                    lBitmap.UnlockBits(bmpDatosDesdeAqui)
                    mNewBitmap.UnlockBits(bmpDatosNuevoBitmap)
                End Try
                retorno = mNewBitmap
            End If
            Return retorno

        Catch ex As Exception
            ShowError("InvierteBitmap", ex, False)
        End Try

    End Function
    Public Property Proyeccion()
        Get
            Proyeccion = mvar_Proyeccion
        End Get
        Set(length)
            mvar_Proyeccion = length
        End Set
    End Property
    ''' <summary>
    ''' Default code used by WMS requests when the layer has no zone.
    ''' </summary>
    Public WriteOnly Property EPSG() As String
        Set(ByVal value As String)
            mvarEPSG = value
        End Set
    End Property
    Public Property EscalaMin() As Integer
        Get
            EscalaMin = mvar_EscalaMin
        End Get
        Set(length As Integer)
            mvar_EscalaMin = length
        End Set
    End Property
    Public Property EscalaMax() As Integer
        Get
            EscalaMax = mvar_EscalaMax
        End Get
        Set(length As Integer)
            mvar_EscalaMax = length
        End Set
    End Property
    ''' <summary>
    ''' Sets the placement transform from user coefficients. mvarExtentHuso is cleared, so the
    ''' overlap footprint is recomputed on the next call.
    ''' </summary>
    Public Sub SetHelmert(ByVal AX As Double, ByVal BX As Double, ByVal CX As Double, _
                ByVal AY As Double, ByVal BY As Double, ByVal CY As Double)
        'esto sobra, si el usuario dice los coeficientes sobre la imagen...
        mvarExtentHuso = Nothing
        ' An identity call (AX=1, BY=1, everything else 0) with no offsets and no georeferencing
        ' Helmert removes the placement. After a successful File load the georeferencing Helmert
        ' is always assigned, so this shortcut then applies only after LimpiaHelmertJPGW.
        If mvarXoffset = 0 And mvarYoffset = 0 And mvarHelmertGiro Is Nothing Then
            If AX = 1 Then  ' Si no hay que hacer nada ignoramos la llamada
                If BX = 0 And CX = 0 And AY = 0 And BY = 1 And CY = 0 Then
                    mvar_Helmert = Nothing
                    Exit Sub
                End If
            End If
        End If
        ' The offsets are added to the translation terms, and the result is then composed with the
        ' georeferencing Helmert, so user coefficients act on top of the file's own placement.
        mvar_Helmert = New Helmert
        mvar_Helmert.AX = AX
        mvar_Helmert.BX = BX
        mvar_Helmert.cx = CX + mvarXoffset
        mvar_Helmert.AY = AY
        mvar_Helmert.BY = BY
        mvar_Helmert.cy = CY + mvarYoffset

        'si esto está compuesto con el helmert de giro localizado en las esquinas hay que recalcularlo
        If Not mvarHelmertGiro Is Nothing Then
            mvar_Helmert = mvarHelmertGiro.Merge(mvar_Helmert)
        End If
    End Sub
    Public Property Xoffset() As Double
        Get
            Xoffset = mvarXoffset
        End Get
        Set(ByVal Valor As Double)
            mvarXoffset = Valor
        End Set
    End Property
    Public Property Yoffset() As Double
        Get
            Yoffset = mvarYoffset
        End Get
        Set(ByVal Valor As Double)
            mvarYoffset = Valor
        End Set
    End Property
    Public ReadOnly Property Width() As Integer
        Get
            If mvarGDAL Is Nothing Then
                Width = mvarBitmapOrigBMP.Width
            Else
                Width = mvarGDAL.Width
            End If
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            If mvarGDAL Is Nothing Then
                Height = mvarBitmapOrigBMP.Height
            Else
                Height = mvarGDAL.Height
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reprojects a GDAL source and builds a rotation by Angulo about the centre of the extent as
    ''' the georeferencing Helmert. Without GDAL, the extent is left as a new empty Rectangle and
    ''' the rotation is built about its centre.
    ''' </summary>
    Public Sub SetParametrosProyeccion(ByVal NuevoHuso As Integer, ByVal Angulo As Double, ByVal NuevosParametros() As Double)
        ' Como la función SetHuso(ByVal NuevoHuso As Integer, ByVal Angulo As Double) no es adecuada
        ' para hacer messupdate de las coordenadas porque se pierde mucha precisión la carga de la
        ' información, esta es la manera de cargarlo: una modificación de la actual, cambiando datos
        ' haciendo funcionarla con nuevos parámetros de proyección proj4

        ' Nueva versión 20100406
        ' - Sólo sirve para el Transverso de Mercator
        ' - Cargar valores el huso y los parametros
        Dim seno As Double
        Dim coseno As Double
        mvarHuso = NuevoHuso
        mvarExtent = New Rectangle
        If Not mvarGDAL Is Nothing Then
            mvarGDAL.SetParametrosProyeccion(NuevoHuso, NuevosParametros)
            mvarExtent = mvarGDAL.getExtentFile
            mvarHuso = mvarGDAL.Huso
        End If

        ' Creamos los elementos para la transformación de rotación
        coseno = Math.Cos(Angulo)
        seno = Math.Sin(Angulo)
        Dim punto As New Point
        punto = mvarExtent.center
        ' m is 1/cos(latitude), which stretches X so that the rotation keeps angles on geographic
        ' coordinates. At latitude 60, m is 2, so BX is twice sin and AY is half of -sin.
        Dim m As Double = 1 / Math.Cos((punto.Y * Math.PI / 180))
        ' Los construimos 
        mvarHelmertGiro = New Helmert
        ' Angulo is in radians. An angle of 0 gives AX=BY=1, BX=AY=0, and translations of 0, which
        ' is the identity.
        mvarHelmertGiro.AX = coseno
        mvarHelmertGiro.BX = seno * m
        mvarHelmertGiro.cx = punto.X - ((punto.X * coseno + punto.Y * m * seno))
        mvarHelmertGiro.AY = -seno / m
        mvarHelmertGiro.BY = coseno
        mvarHelmertGiro.cy = punto.Y + ((punto.X / m * seno - punto.Y * coseno))
        mvarValid = True
    End Sub
    ''' <summary>
    ''' Writes the layer's image to a JPEG file and returns False on any failure.
    ''' </summary>
    Public Function exportImageAsJPG(Fichero As String) As Boolean
        Try
            ' A rendered PDF is copied from its download folder. The file name is derived through
            ' FileName, the same helper tratarPDF used when naming its output, and an existing
            ' target is overwritten.
            If mvarRutaDescarga <> "" Then
                Dim ficheroTemp As String = FileName(mvarRutaDescarga) & ".JPG"
                System.IO.File.Copy(mvarRutaDescarga & "\" & ficheroTemp, Fichero, True)
            Else
                ' Other sources save the decoded bitmap, or render the GDAL raster at full
                ' resolution. A very large raster therefore produces an equally large temporary
                ' bitmap.
                If mvarGDAL Is Nothing Then
                    mvarBitmapOrigBMP.Save(Fichero, Drawing.Imaging.ImageFormat.Jpeg)
                Else
                    Dim sinRotacion As Boolean
                    Dim tmpBmp As Drawing.Bitmap = mvarGDAL.SaveBitmapDirect(0, 0, mvarGDAL.Width, mvarGDAL.Height, mvarGDAL.Width, mvarGDAL.Height, sinRotacion)
                    tmpBmp.Save(Fichero, Drawing.Imaging.ImageFormat.Jpeg)
                    tmpBmp.Dispose()
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
