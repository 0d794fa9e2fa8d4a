' Opens a raster file through GDAL in read-only mode and exposes its size, georeference and
' projection zone, and renders windows of it as GDI+ bitmaps. The constructor configures GDAL, may
' pre-read an ECW projection zone, opens the dataset and sets ImagenValida and strError, so
' callers should check strError before using anything else. getExtentFile and getHelmertFile both
' read the dataset's six-value geotransform, and only getExtentFile fills the pixel sizes behind
' SizePixelX and SizePixelY. SaveBitmapDirect maps the dataset's bands onto a pixel format and
' reads straight into the locked bitmap memory. Dispose releases the dataset.
Imports OSGeo.GDAL
Imports System.Drawing.Imaging

Friend Class GDALRaster
    Implements IDisposable

    ''' <summary>
    ''' Set True only after the dataset opened with at least one band; getExtentFile and
    ''' getHelmertFile return Nothing while it is False.
    ''' </summary>
    Private ImagenValida As Boolean
    Private mvarStrError As String
    ''' <summary>
    ''' Filled only by getExtentFile, so SizePixelX and SizePixelY read 0 until that has been called
    ''' once.
    ''' </summary>
    Private mvarSizePixelX As Double
    Private mvarSizePixelY As Double
    Private mvarHuso As String
    Private mvarFile As String
    ''' <summary>
    ''' Stays Nothing unless the file is a PDF whose SUBDATASETS metadata domain is present.
    ''' </summary>
    Private mvarPaginas() As String
    ''' <summary>
    ''' Used only for Open; Dispose just drops the reference.
    ''' </summary>
    Private tmpGDAL As OSGeo.GDAL.Gdal
    Private tmpDsGDAL As OSGeo.GDAL.Dataset

    Public ReadOnly Property Paginas() As String()
        Get
            Paginas = mvarPaginas
        End Get
    End Property
    Public ReadOnly Property strError() As String
        Get
            strError = mvarStrError
        End Get
    End Property
    ''' <summary>
    ''' Errors are never thrown out of here: every failure leaves ImagenValida False with a message
    ''' in strError, and after an early exit tmpDsGDAL may be Nothing.
    ''' </summary>
    Public Sub New(ByVal FileOrigen As String)
        Try
            mvarStrError = ""
            mvarFile = FileOrigen
            ShowDebug("GDAL.GdalConfiguration.ConfigureGdal()")
            GDAL.GdalConfiguration.ConfigureGdal()
            ShowDebug("tmpGDAL = New OSGeo.GDAL.Gdal")
            tmpGDAL = New OSGeo.GDAL.Gdal()
            ' ** GDAL 1.10 ** no lee correctamente las coordenadas del mundo
            ' ** Si se quita la siguiente linea, no se lee correctamente el fichero ECW
            ShowDebug("tmpGDAL.SetConfigOption(GDAL_GEOREF_SOURCES, INTERNAL,WORLDFILE)")
            ' Must be set before Open so that georeferencing is taken from internal metadata first
            ' and then from a world file.
            OSGeo.GDAL.Gdal.SetConfigOption("GDAL_GEOREF_SOURCES", "INTERNAL,WORLDFILE")
            ' The ECW zone is read from the file text here, so the Huso property later returns it
            ' without asking the dataset.
            If UCase(Right(FileOrigen, 3)) = "ECW" Then
                ShowDebug("Leer Proyeccion ECW")
                ' Tiene que hacerse asi, porque llamar a SRS da errores de memoria
                mvarHuso = getHusoFile(mvarFile)
            End If
            ' Refuses names that QuitaAcentos changes only when a companion file named FileOrigen
            ' plus "W" exists beside it.
            If UCase(QuitaAcentos(FileName(FileOrigen))) <> UCase(FileName(FileOrigen)) Then
                If System.IO.File.Exists(FileOrigen & "W") Then
                    mvarStrError = "Sigca 3 no puede leer ficheros con tildes" & vbCrLf & "Quite caracteres con tildes e inténtelo de nuevo"
                    ImagenValida = False
                    Exit Sub
                End If
            End If
            Dim spath As String = FileOrigen
            tmpDsGDAL = tmpGDAL.Open(spath, OSGeo.GDAL.Access.GA_ReadOnly)
            If tmpDsGDAL Is Nothing Then
                mvarStrError = "No se pudo abrir el fichero"
                ImagenValida = False
                Exit Sub
            Else
                ' A dataset with no bands is treated as unreadable, because SaveBitmapDirect and
                ' the band logic need at least one.
                If tmpDsGDAL.RasterCount = 0 Then
                    mvarStrError = "No ha sido posible leer los datos del fichero." & vbCrLf & "Es posible que el formato sea de una versión superior a la soportada por GDAL"
                    ImagenValida = False
                    Exit Sub
                End If
                ImagenValida = True
            End If
            If UCase(GetExtension(spath)) = "PDF" Then
                'metadata
                Dim md As String()
                md = tmpDsGDAL.GetMetadata("SUBDATASETS")
                If md IsNot Nothing Then mvarPaginas = md
            End If

            ImagenValida = True
        Catch ex As Exception
            ShowError("GDALRaster.New", ex, True)
            Try
                ImagenValida = False
                ' The GDAL message text is matched to give a friendlier error for unsupported
                ' formats; any other message is passed on after a prefix.
                If InStr(1, ex.Message, "not recognised as a supported file format") Then
                    mvarStrError = "Formato no reconocido por Sigca 3"
                Else
                    mvarStrError = "Error al abrir fichero: " & ex.Message
                End If
            Catch ex1 As Exception
                ShowError("GDALRaster.New", ex1, True)
            End Try
        End Try
    End Sub
    Public ReadOnly Property Huso() As String
        Get
            ' In VB a Nothing string compares equal to "", so a failed getHusoFile also falls
            ' through to the dataset projection.
            If mvarHuso = "" Then
                Dim Proj As String = tmpDsGDAL.GetProjection()
                If Proj <> "" Then
                    mvarHuso = Proj
                    ' Projection strings longer than 20 characters are treated as full WKT and
                    ' reduced by DameCodigoProyePRJ; shorter ones are returned as they are.
                    If Len(mvarHuso) > 20 Then mvarHuso = DameCodigoProyePRJ(mvarHuso)
                End If
            End If
            Huso = mvarHuso
        End Get
    End Property
    ''' <summary>
    ''' Returns a world-space rectangle with Top above Bottom and Left below Right whatever the
    ''' transform's signs, or pixel bounds when there is no georeference.
    ''' </summary>
    Public Function getExtentFile() As Rectangle
        Try
            If ImagenValida = False Then Exit Function
            Dim padfTransform As Double()
            padfTransform = New Double(6) {}
            tmpDsGDAL.GetGeoTransform(padfTransform)
            Dim dblExtent As New Rectangle
            ' An X origin of 0 is taken to mean no georeference. Example: origin (500000,
            ' 4400000), pixel 0.5 by -0.5, 2000x1000 pixels give Left 500000, Right 501000, Top
            ' 4400000, Bottom 4399500.
            If padfTransform(0) <> 0 Then
                dblExtent.Top = padfTransform(3)
                dblExtent.Bottom = dblExtent.Top + tmpDsGDAL.RasterYSize * padfTransform(5)
                dblExtent.Left = padfTransform(0)
                dblExtent.Right = dblExtent.Left + tmpDsGDAL.RasterXSize * padfTransform(1)
                mvarSizePixelX = padfTransform(1)
                mvarSizePixelY = padfTransform(5)
            Else
                ' Pixel fallback puts Y upward: Top is the row count and Bottom 0, with a pixel
                ' size of 1 by -1.
                dblExtent.Top = tmpDsGDAL.RasterYSize
                dblExtent.Bottom = 0
                dblExtent.Left = 0
                dblExtent.Right = tmpDsGDAL.RasterXSize
                mvarSizePixelX = 1
                mvarSizePixelY = -1
            End If
            ' Entra invertido
            If dblExtent.Right < dblExtent.Left Then
                Dim tmpValue As Double
                tmpValue = dblExtent.Right
                dblExtent.Right = dblExtent.Left
                dblExtent.Left = tmpValue
            End If
            If dblExtent.Top < dblExtent.Bottom Then
                Dim tmpValue As Double
                tmpValue = dblExtent.Top
                dblExtent.Top = dblExtent.Bottom
                dblExtent.Bottom = tmpValue
            End If
            getExtentFile = dblExtent
            Exit Function
        Catch ex As Exception
            mvarStrError = "Error no controlado: " & ex.Message
            getExtentFile = Nothing
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing when the image is invalid, when the X origin is 0, or on error.
    ''' </summary>
    Public Function getHelmertFile() As Helmert
        Try
            If ImagenValida = False Then Exit Function
            Dim padfTransform As Double()
            padfTransform = New Double(6) {}
            tmpDsGDAL.GetGeoTransform(padfTransform)
            ' Maps GDAL's order (originX, pixelW, rotX, originY, rotY, pixelH) so that X = cx +
            ' AX*col + BX*row and Y = cy + AY*col + BY*row.
            If padfTransform(0) <> 0 Then
                getHelmertFile = New Helmert
                getHelmertFile.AX = padfTransform(1)
                getHelmertFile.BX = padfTransform(2)
                getHelmertFile.cx = padfTransform(0)
                getHelmertFile.AY = padfTransform(4)
                getHelmertFile.BY = padfTransform(5)
                getHelmertFile.cy = padfTransform(3)
            End If
            Exit Function
        Catch ex As Exception
            mvarStrError = "Error no controlado: " & ex.Message
            getHelmertFile = Nothing
            Exit Function
        End Try
    End Function
    Public ReadOnly Property Width() As Integer
        Get
            Width = tmpDsGDAL.RasterXSize
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Height = tmpDsGDAL.RasterYSize
        End Get
    End Property
    Public ReadOnly Property SizePixelX() As Double
        Get
            SizePixelX = mvarSizePixelX
        End Get
    End Property
    Public ReadOnly Property SizePixelY() As Double
        Get
            SizePixelY = mvarSizePixelY
        End Get
    End Property
    ''' <summary>
    ''' Reads the source window (xOff, yOff, width, height) resampled to imageWidth x imageHeight.
    ''' huboError is only ever set True here, so the caller's initial value survives a clean read.
    ''' The bitmap belongs to the caller, who must dispose it.
    ''' </summary>
    Public Function SaveBitmapDirect(ByVal xOff As Integer, ByVal yOff As Integer, ByVal width As Integer, ByVal height As Integer, ByVal imageWidth As Integer, ByVal imageHeight As Integer, ByRef huboError As Boolean) As Bitmap
        SaveBitmapDirect = Nothing
        If tmpDsGDAL.RasterCount = 0 Then
            Exit Function
        End If
        Dim pBandMap As Integer()
        ' Slots follow GDI+ byte order in memory: 0 blue, 1 green, 2 red, 3 alpha; each holds a
        ' 1-based band number.
        pBandMap = New Integer(3) {}
        Dim cantColores As Integer = 1
        Dim bConPaleta As Boolean = False
        Dim bEsBlancoNegro As Boolean = False
        Dim bTieneTransparencia As Boolean = False
        Dim nbBitsBandas As Integer = 8
        Dim tabla As ColorTable = Nothing
        Dim ultimaBanda As Integer
        'Coloca las bandas en orden para que se visualice la combinación en color verdadero
        For i As Integer = 0 To tmpDsGDAL.RasterCount - 1
            Dim band As Band = tmpDsGDAL.GetRasterBand(i + 1)
            Dim gdalW As New OSGeo.GDAL.Gdal
            ' Any band wider than 8 bits switches the whole read to 16-bit samples.
            If OSGeo.GDAL.Gdal.GetDataTypeSize(band.DataType) > 8 Then nbBitsBandas = 16
            gdalW = Nothing
            Select Case band.GetRasterColorInterpretation
                Case OSGeo.GDAL.ColorInterp.GCI_AlphaBand
                    cantColores = 4
                    bTieneTransparencia = True
                    pBandMap(3) = i + 1
                Case OSGeo.GDAL.ColorInterp.GCI_BlueBand
                    If cantColores < 3 Then cantColores = 3
                    pBandMap(0) = i + 1
                Case OSGeo.GDAL.ColorInterp.GCI_RedBand
                    If cantColores < 3 Then cantColores = 3
                    pBandMap(2) = i + 1
                Case OSGeo.GDAL.ColorInterp.GCI_GreenBand
                    If cantColores < 3 Then cantColores = 3
                    pBandMap(1) = i + 1
                ' Palette and gray bands both go to slot 0 and force an 8-bit indexed bitmap
                ' further down.
                Case OSGeo.GDAL.ColorInterp.GCI_PaletteIndex
                    tabla = band.GetRasterColorTable
                    bConPaleta = True
                    pBandMap(0) = i + 1
                Case OSGeo.GDAL.ColorInterp.GCI_GrayIndex
                    bConPaleta = True
                    bEsBlancoNegro = True
                    pBandMap(0) = i + 1
                Case Else
                    ' Bands without a colour role fill the free slot of the same index, among the
                    ' first four only.
                    If i < 4 Then
                        If pBandMap(i) = 0 Then
                            If cantColores < i Then cantColores = i
                            pBandMap(i) = i + 1
                        End If
                    End If
            End Select
            ultimaBanda = i
        Next
        ' Example: three uninterpreted bands give map 1,2,3 with cantColores 2 and ultimaBanda 2,
        ' so it becomes 3,2,1 and band 1 lands in the red slot. Three bands tagged RGB give
        ' cantColores 3, which differs from 2, so their own mapping stays.
        If cantColores = ultimaBanda And bTieneTransparencia = False And ultimaBanda <> 1 Then
            pBandMap(0) = 3
            pBandMap(1) = 2
            pBandMap(2) = 1
        End If
        Dim dt As OSGeo.GDAL.DataType
        Dim nvalsperpixel As Integer
        Dim bpp As PixelFormat
        If bConPaleta = True Then
            bpp = PixelFormat.Format8bppIndexed
            dt = OSGeo.GDAL.DataType.GDT_Byte
            nvalsperpixel = 1
        Else
            ' Here cantColores is only 1 when no band had a colour role and at most two bands
            ' exist.
            If cantColores = 1 Then
                If nbBitsBandas > 8 Then
                    bpp = PixelFormat.Format16bppGrayScale
                    dt = OSGeo.GDAL.DataType.GDT_Int16
                    nvalsperpixel = 2
                Else
                    bpp = PixelFormat.Format24bppRgb
                    dt = OSGeo.GDAL.DataType.GDT_Byte
                    nvalsperpixel = 3
                End If
            Else
                If bTieneTransparencia Then
                    If nbBitsBandas > 8 Then
                        bpp = PixelFormat.Format64bppArgb
                        dt = OSGeo.GDAL.DataType.GDT_UInt16
                        ' Pixel space is in bytes: four 16-bit samples make 8 bytes, and three
                        ' make 6 in the 48bpp case.
                        nvalsperpixel = 8
                    Else
                        bpp = PixelFormat.Format32bppArgb
                        dt = OSGeo.GDAL.DataType.GDT_Byte
                        nvalsperpixel = 4
                    End If
                    cantColores = 4
                Else
                    If nbBitsBandas > 8 Then
                        bpp = PixelFormat.Format48bppRgb
                        dt = OSGeo.GDAL.DataType.GDT_UInt16
                        nvalsperpixel = 6
                    Else
                        bpp = PixelFormat.Format24bppRgb
                        dt = OSGeo.GDAL.DataType.GDT_Byte
                        nvalsperpixel = 3
                    End If
                    cantColores = 3
                End If
            End If
        End If
        ' Create the result bitmap
        Dim resultado As Bitmap = Nothing
        Dim bmd As BitmapData = Nothing
        Try
            resultado = New Bitmap(imageWidth, imageHeight, bpp)
            'set the palette if needed
            If bConPaleta = True Then
                If tabla IsNot Nothing Then
                    Dim count As Integer = tabla.GetCount()
                    Dim cpPal As ColorPalette = resultado.Palette

                    ' Colour entries hold c1..c4 as red, green, blue, alpha, which FromArgb takes
                    ' alpha first.
                    For i As Integer = 0 To count - 1
                        Dim colorEntry As ColorEntry = tabla.GetColorEntry(i)
                        ' Converts the source format (which may be
                        ' RGBA or grayscale) to .NET Color Values
                        cpPal.Entries(i) = Color.FromArgb(colorEntry.c4, colorEntry.c1, colorEntry.c2, colorEntry.c3)
                    Next
                    resultado.Palette = cpPal
                Else
                    ' sin paleta!... create a gray scale
                    Dim cpPal As ColorPalette = resultado.Palette
                    ' Gray bands and palette bands without a table get a linear 0-255 gray ramp.
                    For i As Integer = 0 To 255
                        cpPal.Entries(i) = System.Drawing.Color.FromArgb(255, i, i, i)
                    Next
                    resultado.Palette = cpPal
                End If
            End If
            bmd = resultado.LockBits(New System.Drawing.Rectangle(0, 0, imageWidth, imageHeight), ImageLockMode.[ReadWrite], bpp)
            Dim piStride As Integer = bmd.Stride 'stride = number of bytes on 1 scanline on the image
            Dim dataPointer As IntPtr = bmd.Scan0

            ' Reads the source window xOff,yOff,width,height resampled to imageWidth x
            ' imageHeight. Pixels are interleaved: nvalsperpixel bytes per pixel, piStride bytes
            ' per row, one sample of type dt between bands.
            Dim errCode As CPLErr = tmpDsGDAL.ReadRaster(xOff, yOff, width, height, dataPointer, imageWidth, imageHeight, dt, cantColores, pBandMap, nvalsperpixel, piStride, OSGeo.GDAL.Gdal.GetDataTypeSize(dt) \ 8)
            Console.Write(CInt(errCode))
            If errCode <> CPLErr.CE_None Then huboError = True
        Catch
            ' On failure the bits are unlocked and the bitmap disposed before rethrowing; clearing
            ' bmd stops Finally from unlocking a second time.
            If resultado IsNot Nothing AndAlso bmd IsNot Nothing Then resultado.UnlockBits(bmd)
            bmd = Nothing
            If resultado IsNot Nothing Then resultado.Dispose()
            resultado = Nothing
            Throw
        Finally
            ' On success the bits are unlocked here, before the bitmap is returned.
            If resultado IsNot Nothing AndAlso bmd IsNot Nothing Then resultado.UnlockBits(bmd)
        End Try
        SaveBitmapDirect = resultado
    End Function

    ''' <summary>
    ''' After this, Width, Height, Huso and the read methods have no dataset to use.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If tmpGDAL IsNot Nothing Then tmpGDAL = Nothing
        If tmpDsGDAL IsNot Nothing Then
            tmpDsGDAL.Dispose()
            tmpDsGDAL = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Scans the first 80 characters of the file for a datum name and a two-digit zone and returns
    ''' datum base plus zone as text, e.g. ED50 with "UTM30" gives 23000 + 30 = "23030". With no
    ''' known datum it returns Nothing, and on an exception it returns "".
    ''' </summary>
    Private Function getHusoFile(ByVal filePath As String) As String

        Dim streamReader As System.IO.StreamReader = Nothing
        Try
            Dim ArchivoPRJ(80) As Char
            streamReader = New System.IO.StreamReader(filePath)
            ' Filling from index 1 leaves index 0 as a null character, so the text searched by
            ' InStr has a leading character and a match at 1-based position p starts at array
            ' index p - 1.
            streamReader.ReadBlock(ArchivoPRJ, 1, 80)
            Dim Elipsoide As Integer = 0
            Dim Datum As String
            Dim Medida As String
            Dim offSet As Integer
            ' ED50
            offSet = InStr(1, ArchivoPRJ, "ED50")
            If offSet Then
                Datum = "ED50"
                Elipsoide = 23000 ' European 1950 Datum
            Else
                ' ETRS89
                offSet = InStr(1, ArchivoPRJ, "ETRS89")
                If offSet Then
                    Datum = "ETRS89"
                    Elipsoide = 25800 ' European Terrestial Reference System 1989
                Else
                    ' WGS84
                    offSet = InStr(1, ArchivoPRJ, "WGS84")
                    If offSet Then
                        Datum = "WGS84"
                        Elipsoide = 32600 ' WGS 1984
                    Else
                        Exit Function
                    End If
                End If
            End If
            'UTM
            Dim offSet2 As Integer = InStr(offSet, ArchivoPRJ, "UTM")
            If offSet2 = 0 Then
                'Caso de ficheros PRJ procedentes del CNIG. No tienen el nombre expreso de UTM sino de ETRS89 WGS
                If offSet = 0 Then Exit Function 'no ese topónimo
                ' Without UTM, the zone is taken from two characters at a fixed distance after the
                ' datum name and must be numeric.
                Medida = ArchivoPRJ(offSet + 19) & ArchivoPRJ(offSet + 20)
                If Not IsNumeric(Medida) Then Exit Function
            Else
                'Caso de ficheros PRJ tal y como los genera SIGCA3
                Medida = ArchivoPRJ(offSet2 + 2) & ArchivoPRJ(offSet2 + 3)
            End If
            getHusoFile = Elipsoide + Val(Medida)

        Catch Err As Exception
            getHusoFile = ""
        Finally
            If streamReader IsNot Nothing Then streamReader.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes a zone and a six-value geotransform onto the open dataset; getExtentFile and
    ''' getHelmertFile read the geotransform from the dataset when they are called.
    ''' </summary>
    Public Sub SetParametrosProyeccion(ByVal NuevoHuso As Integer, ByVal NuevosParametros() As Double)
        Dim Value() As Double
        With tmpDsGDAL
            .SetProjection(NuevoHuso)
            .SetGeoTransform(NuevosParametros)
            ReDim Value(6)
            tmpDsGDAL.GetGeoTransform(Value)
        End With
    End Sub

    ''' <summary>
    ''' Returns the array index of the first match of Cadena in Texto at or after Inicio, or 0 when
    ''' it is absent. A match at index 0 also returns 0, so the two cases look the same. Example:
    ''' Texto "xxUTM30" with Cadena "UTM" gives 2.
    ''' </summary>
    Private Function LocalizaTexto(ByVal Inicio As Integer, ByVal Texto() As Char, ByVal Cadena As String) As Integer
        Try
            Dim PrimerCaracter As Char = Cadena.Substring(0, 1)
            For k As Integer = Inicio To UBound(Texto) - Cadena.Length + 1
                If Texto(k) = PrimerCaracter Then
                    Dim OkCadena As Boolean = True
                    For ind As Integer = 0 To Cadena.Length - 1
                        Dim CadParcial As String = Cadena.Substring(ind, 1)
                        If Texto(k + ind) <> CadParcial Then
                            OkCadena = False
                            Exit For
                        End If
                    Next
                    If OkCadena = True Then
                        LocalizaTexto = k
                        Exit Function
                    End If
                End If
            Next
            LocalizaTexto = 0
            Exit Function
        Catch ex As Exception
            ' After the error is reported the function returns the Integer default, 0, for example
            ' when Cadena is empty and Substring throws.
            ShowError("LocalizaTexto", ex, True)
        End Try

    End Function

End Class
