' Draws maps, scale bars, axes, north symbols, labelled boxes and shape symbols onto a GDI+
' canvas, and manages multi-page output in which each page is a bitmap saved as a numbered PNG
' file. StartDoc opens the first page through CreaEMF. NewPage closes the current page with
' CierraEMF and opens the next. EndDoc closes the last page and then either hands the collected
' page files to a preview form or prints the single page through PrintMetafile. All drawing
' methods share one canvas, mvarLienzo, along with the current pen, brushes, font, text angle and
' StringFormat that SetPen, SetBrush, SetFont and SetTextAlign set, so those setters must run
' before the drawing they should affect. Map geometry is converted to canvas units through X0, Y0,
' FEscalax and FEscalay, which ComienzoDibujoMapa or ComienzoDibujoMapaWMS set up, and
' FinDibujoMapa then removes their clip.
Option Strict Off
Option Explicit On
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Public Class ObjPrinter
    Inherits Object 'Para C#
    Implements IDisposable
    ''' <summary>
    ''' Holds the file name of each finished page, in page order; StartDoc creates it in preview
    ''' mode, and ColPaginas exposes it.
    ''' </summary>
    Private ColEMF As Collection 'p/ Almacenar la coleccion de metafiles
    ''' <summary>
    ''' Map coordinates that land on canvas pixel (0,0), set by ComienzoDibujoMapa or
    ''' ComienzoDibujoMapaWMS and used in every conversion as (X - X0) * FEscalax and (Y0 - Y) *
    ''' FEscalay, so canvas Y grows downward while map Y grows upward.
    ''' </summary>
    Public Y0 As Double 'p/ almacenar las coordenadas del punto origen de dibujo de las lineas
    Public X0 As Double
    Private PenX As Double 'posición actual de la pluma para MoveTo y LineTo
    Private PenY As Double
    ''' <summary>
    ''' Canvas units per map unit on each axis; ComienzoDibujoMapa makes both 10000 / Escala, while
    ''' ComienzoDibujoMapaWMS derives each from the window size and the map extent.
    ''' </summary>
    Public FEscalax As Double 'p/ guardar la escala para los puntos dentro del Print Page
    Public FEscalay As Double
    Public TamX As Double 'Tamaño en pixels de la hoja
    Public TamY As Double
    Public Ancho_Minimo As Integer
    Public DeviceName As String 'Nombre y tipo de impresora
    Public DriverName As String
    'Declaraciones para gestionar el EMF
    Private mvarLienzo As System.Drawing.Graphics
    ''' <summary>
    ''' Current pen for LineTo, DrawRectangle, DrawEllipse and shape outlines; it starts black from
    ''' the constructor and SetPen replaces it.
    ''' </summary>
    Private hPen As System.Drawing.Pen
    ''' <summary>
    ''' Current fill brush; SetBrush style 1 sets it to the shared Brushes.Transparent object, and
    ''' DrawRectangle tests for that exact object to skip filling.
    ''' </summary>
    Private hBrush As System.Drawing.Brush
    Private hTextBrush As Brush
    Private hFont As System.Drawing.Font
    ''' <summary>
    ''' Alignment shared by all text drawing. Methods that change it for one label save and restore
    ''' it, while SetTextAlign, DrawTextXY and the character branch of DrawShapeXY leave their
    ''' settings in place for later text.
    ''' </summary>
    Private hStringFormat As New StringFormat
    Private hRect As System.Drawing.Rectangle
    ''' <summary>
    ''' Text angle in tenths of a degree, stored by every SetFont call; DrawTexto rotates by minus a
    ''' tenth of it, so 900 makes text run upward.
    ''' </summary>
    Private hAnguloRotulo As Short
    ''' <summary>
    ''' Stores the huso argument of ComienzoDibujoMapa for callers to read.
    ''' </summary>
    Public Huso0 As Integer
    Private Const Resolucion As Double = 2.64583653846154 'Pixels per mm
    Protected mvarPrevisualizar As Boolean
    Public PageOpen As Boolean
    ''' <summary>
    ''' Page counter that CreaEMF and both CreaBMP methods increment before use; StartDoc in preview
    ''' and the Basename setter reset it to 0, so the next file is numbered 01.
    ''' </summary>
    Protected nPag As Integer
    Protected mvarBaseName As String
    ''' <summary>
    ''' Image of the page being drawn; PrintMetafile reloads it from the saved page file, and
    ''' print_PrintPage draws it.
    ''' </summary>
    Private WorkEMF As System.Drawing.Image
    ''' <summary>
    ''' Path of the current page file, chosen by CreaEMF and written by CierraEMF.
    ''' </summary>
    Private WorkField As String
    ''' <summary>
    ''' Set in PrintMetafile before printing and read by print_PrintPage to decide whether to
    ''' stretch the page image.
    ''' </summary>
    Private AjustarImpresion As Boolean
    ''' <summary>
    ''' Held as Object so that EndDoc's objPrinter, FEscala, Ancho_Minimo and ShowDialog calls bind
    ''' late, which Option Strict Off allows.
    ''' </summary>
    Private mvarfrmPrinter As Object
    Private Const LF_FACESIZE As Short = 32
    Private Const OUT_TT_ONLY_PRECIS As Short = 7
    Private Const BS_SOLID As Integer = 0 'Estilo de SetBrush: relleno sólido
    ''' <summary>
    ''' Container for the Win32 LOGFONT fields that DrawTextXY fills; of these fields only lfHeight
    ''' feeds the Font that is actually drawn.
    ''' </summary>
    Private Structure LOGFONT
        Dim lfHeight As Integer
        Dim lfWidth As Integer
        Dim lfEscapement As Integer
        Dim lfOrientation As Integer
        Dim lfWeight As Integer
        Dim lfItalic As Byte
        Dim lfUnderline As Byte
        Dim lfStrikeOut As Byte
        Dim lfCharSet As Byte
        Dim lfOutPrecision As Byte
        Dim lfClipPrecision As Byte
        Dim lfQuality As Byte
        Dim lfPitchAndFamily As Byte
        Dim lfFaceName As String
    End Structure

    ''' <summary>
    ''' Returns 1 when a page canvas is ready and 0 when CreaEMF fails or anything throws. A call
    ''' made while a page is already open just starts another page through NewPage, and a zero SizeX
    ''' or SizeY makes CreaEMF use its default page size.
    ''' </summary>
    Public Overridable Function StartDoc(ByVal DocName As String, Optional ByVal SizeX As Integer = 0, Optional ByVal SizeY As Integer = 0, Optional ByVal modificable As Boolean = False) As Integer

        Try
            System.Console.WriteLine("StartDoc")

            If PageOpen Then
                StartDoc = NewPage(SizeX, SizeY)
            Else
                ' Preview keeps every page, so the page counter and the collection of page names
                ' start fresh here.
                If mvarPrevisualizar Then
                    nPag = 0
                    System.Console.WriteLine("Página 1")
                    ColEMF = New Collection
                    System.Console.WriteLine("Antes de CreaEMF")
                    WorkEMF = CreaEMF(SizeX, SizeY)
                    If WorkEMF Is Nothing Then
                        StartDoc = 0
                    Else
                        StartDoc = 1
                    End If
                Else
                    ' Outside preview no collection is kept, and EndDoc prints WorkField directly.
                    StartDoc = 1
                    WorkEMF = CreaEMF(SizeX, SizeY)
                    If WorkEMF Is Nothing Then
                        StartDoc = 0
                    Else
                        StartDoc = 1
                    End If
                End If
            End If
            ' Any nonzero result counts as True here, marking the document open for NewPage and
            ' EndDoc.
            If StartDoc Then PageOpen = True
        Catch ex As Exception
            StartDoc = 0
        End Try
    End Function

    ''' <summary>
    ''' Only acts in preview mode; outside preview no page is closed and no new canvas is made, so
    ''' further drawing goes onto the same page.
    ''' </summary>
    Public Overridable Function NewPage(Optional ByVal SizeX As Integer = 0, Optional ByVal SizeY As Integer = 0) As Integer
        If PageOpen Then
            If mvarPrevisualizar Then
                ' The current page is closed first, which writes its page file. Its
                ' name is then stored before CreaEMF overwrites WorkField with the next page's
                ' name, so these three steps must stay in this order.
                CierraEMF()
                ColEMF.Add(WorkField, "", "")
                WorkEMF = CreaEMF(SizeX, SizeY)
                If WorkEMF Is Nothing Then
                    NewPage = 0
                Else
                    NewPage = 1
                End If
            End If
        Else
            NewPage = 0
        End If 'PageOpen
    End Function

    ''' <summary>
    ''' The last page is saved before its name is added or printed. PageOpen is cleared before the
    ''' preview form opens, so the form reads a complete ColPaginas.
    ''' </summary>
    Public Overridable Function EndDoc() As Integer
        If PageOpen Then
            ' WorkEMF is Nothing only when the last CreaEMF failed, in which case there is no
            ' canvas to save.
            If Not WorkEMF Is Nothing Then CierraEMF()
            If mvarPrevisualizar Then
                ColEMF.Add(WorkField, "", "")
                PageOpen = False 'si está cerrado podemos acceder a las páginas de la colección
                ' The preview form receives this object and is shown modally, so the call returns
                ' only when the form closes. The form's scale and minimum width are then reset and
                ' the form is disposed, so a fresh form must be passed to SetPrevisualizar before
                ' another preview.
                mvarfrmPrinter.objPrinter = Me
                mvarfrmPrinter.ShowDialog()
                mvarfrmPrinter.FEscala = 0.0 'En el siguiente pedido de impresión no hemos definido ninguna escala
                mvarfrmPrinter.Ancho_Minimo = 0 'En el siguiente pedido de impresión no hemos definido ninguna escala
                mvarfrmPrinter.Dispose()
            Else 'only one page per file
                PrintMetafile(WorkField) 'Once printed, dispose the EMF
            End If
        Else
            EndDoc = 0
        End If 'PageOpen
        PageOpen = False 'si está cerrado podemos acceder a las páginas de la colección
    End Function
#Region "Metafile"
    Private Sub PrintMetafile(ByVal FileName As String)
        'cogemos el metafile anterior y lo imprimimos
        Try
            Dim print As New System.Drawing.Printing.PrintDocument()
            Dim ps As New System.Drawing.Printing.PrinterSettings()
            Dim XPage As Double
            Dim YPage As Double
            Dim XEMF As Double
            Dim YEMF As Double
            print.PrinterSettings = ps
            ' Paper and page image are each reduced to a pair of long side and short side, so the
            ' fit test below ignores orientation.
            If print.DefaultPageSettings.PaperSize.Width > print.DefaultPageSettings.PaperSize.Height Then
                XPage = print.DefaultPageSettings.PaperSize.Width
                YPage = print.DefaultPageSettings.PaperSize.Height
            Else
                XPage = print.DefaultPageSettings.PaperSize.Height
                YPage = print.DefaultPageSettings.PaperSize.Width
            End If
            ' Loads the page file written by CierraEMF back into WorkEMF so that print_PrintPage
            ' can draw it.
            WorkEMF = System.Drawing.Image.FromFile(FileName)
            If WorkEMF.Width > WorkEMF.Height Then
                XEMF = WorkEMF.Width
                YEMF = WorkEMF.Height
            Else
                XEMF = WorkEMF.Height
                YEMF = WorkEMF.Width
            End If
            AjustarImpresion = False
            ' If either side is too long, the user may cancel, which disposes the image and prints
            ' nothing. Accepting sets AjustarImpresion, so print_PrintPage stretches the image to
            ' the page bounds.
            If XEMF > XPage Or YEMF > YPage Then
                If MessageBox.Show("La página no cabe en la impresora seleccionada." & vbCrLf & vbCrLf & "¿Desea sacar una versión reducida?", "Página demasiado grande", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.Cancel Then
                    WorkEMF.Dispose()
                    Exit Sub
                End If
                AjustarImpresion = True
            End If
            ' Orientation follows the image's own shape, so a page wider than it is tall prints
            ' landscape.
            If WorkEMF.Width > WorkEMF.Height Then
                print.DefaultPageSettings.Landscape = True
            Else
                print.DefaultPageSettings.Landscape = False
            End If
            If AjustarImpresion Then
                print.OriginAtMargins = False
            Else
                print.OriginAtMargins = False
            End If
            ' Print raises PrintPage for the page, and the handler reads WorkEMF and
            ' AjustarImpresion, so both must be set before this call and the image may be disposed
            ' only after Print returns.
            AddHandler print.PrintPage, AddressOf Me.print_PrintPage
            print.Print()
            WorkEMF.Dispose()
        Catch ex As System.Exception
            ShowError("frmprinter.PrintMetafile")
        End Try

    End Sub
    ''' <summary>
    ''' Draws the single page either stretched to the full page bounds, when shrinking was accepted,
    ''' or at natural size from the top-left corner.
    ''' </summary>
    Private Sub print_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        If AjustarImpresion Then
            e.Graphics.DrawImage(WorkEMF, 0, 0, e.PageSettings.Bounds.Width, e.PageSettings.Bounds.Height)
        Else
            e.Graphics.DrawImage(WorkEMF, 0, 0)
        End If

        ' Specify that this is the last page to print.
        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' The Graphics is disposed before saving so that all drawing on the bitmap is finished; the
    ''' PNG then goes to WorkField, the name CreaEMF chose for this page.
    ''' </summary>
    Private Sub CierraEMF()
        Try
            ' Errors here are only written to the console.
            mvarLienzo.Dispose()
            WorkEMF.Save(WorkField, ImageFormat.Png)
            WorkEMF.Dispose()
        Catch ex As Exception
            System.Console.WriteLine("Error al cerrar EMF")
        End Try
    End Sub

    Public Overridable Sub Dibuja_Norte(ByVal X As Integer, ByVal Y As Integer)
        Try

            MoveTo(X, Y)
            LineTo(X, Y - 50)

            ' The fourth point repeats the first because Polygon draws only nCount - 1 edges and
            ' does not close the figure itself.
            Dim Norte(10) As System.Drawing.Point
            Norte(0).X = X
            Norte(0).Y = Y
            Norte(1).X = X
            Norte(1).Y = Y - 75
            Norte(2).X = X + 10
            Norte(2).Y = Y
            Norte(3).X = X
            Norte(3).Y = Y
            SetBrush(ColorTranslator.ToOle(Color.Red), 0)
            Polygon(Norte, 4)

            MoveTo(X, Y)
            LineTo(X - 10, Y)
            MoveTo(X - 10, Y)


            LineTo(X, Y - 75)

            MoveTo(X, Y)
            LineTo(X, Y + 80)

            MoveTo(X + 5, Y + 50) 'letra N
            LineTo(X + 5, Y + 110)
            MoveTo(X - 5, Y + 50)
            LineTo(X - 5, Y + 110)
            MoveTo(X + 10, Y + 65)
            LineTo(X + 10, Y + 95)
            MoveTo(X - 10, Y + 65)
            LineTo(X - 10, Y + 95)

            MoveTo(X - 7, Y + 40) 'letra E
            LineTo(X - 7, Y + 10)
            MoveTo(X - 7, Y + 10)
            LineTo(X + 7, Y + 40)
            MoveTo(X + 7, Y + 40)
            LineTo(X + 7, Y + 10)

        Catch ex As Exception
            ShowError("objPrinterNET.Dibuja_Norte")
        End Try
    End Sub

    ''' <summary>
    ''' Draws a four-armed compass rose centred on (X, Y). The arms reach 100 units up and down and
    ''' 50 units left and right, and each is outlined by a four-point Polygon plus two lines to its
    ''' side vertex. An N is drawn centred, with its bottom edge on the tip of the top arm.
    ''' </summary>
    Public Overridable Sub Dibuja_Norte2(ByVal X As Integer, ByVal Y As Integer)
        Try

            Try


                Dim Norte(10) As System.Drawing.Point
                Norte(0).X = X
                Norte(0).Y = Y
                Norte(1).X = X
                Norte(1).Y = Y - 100
                Norte(2).X = X + 10
                Norte(2).Y = Y - 10
                Norte(3).X = X
                Norte(3).Y = Y
                SetBrush(RGB(150, 150, 150), BS_SOLID)
                Polygon(Norte, 4)

                MoveTo(X, Y)
                LineTo(X - 10, Y - 10)

                MoveTo(X - 10, Y - 10)
                LineTo(X, Y - 100)

                Norte(0).X = X
                Norte(0).Y = Y
                Norte(1).X = X
                Norte(1).Y = Y + 100
                Norte(2).X = X - 10
                Norte(2).Y = Y + 10
                Norte(3).X = X
                Norte(3).Y = Y
                Polygon(Norte, 4)

                MoveTo(X, Y)
                LineTo(X + 10, Y + 10)

                MoveTo(X + 10, Y + 10)
                LineTo(X, Y + 100)

                Norte(0).X = X
                Norte(0).Y = Y
                Norte(1).X = X + 50
                Norte(1).Y = Y
                Norte(2).X = X + 10
                Norte(2).Y = Y + 10
                Norte(3).X = X
                Norte(3).Y = Y
                Polygon(Norte, 4)

                MoveTo(X, Y)
                LineTo(X + 10, Y - 10)

                MoveTo(X + 10, Y - 10)
                LineTo(X + 50, Y)

                Norte(0).X = X
                Norte(0).Y = Y
                Norte(1).X = X - 50
                Norte(1).Y = Y
                Norte(2).X = X - 10
                Norte(2).Y = Y - 10
                Norte(3).X = X
                Norte(3).Y = Y
                Polygon(Norte, 4)

                MoveTo(X, Y)
                LineTo(X - 10, Y + 10)

                MoveTo(X - 10, Y + 10)
                LineTo(X - 50, Y)


                ' Passing Angulo 0 also resets the stored text angle, so a rotation left from
                ' earlier labels does not rotate the N.
                SetFont("Times", 0, 30, 0, True, True, False, 18)
                SetTextAlign("C", "B")
                DrawTexto(X, Y - 100, "N")
                ' Leaves a white, partly transparent solid brush current for the caller's next
                ' fills.
                SetBrush(RGB(255, 255, 255), 0)

            Catch ex As Exception

            End Try


        Finally
        End Try
    End Sub

    ''' <summary>
    ''' libgdiplus (Mono) records no metafile, so each page is a bitmap of one pixel per tenth of a
    ''' millimetre (254 dpi), written as PNG by CierraEMF. Without a size the page is A4 upright.
    ''' </summary>
    Private Function CreaEMF(ByVal SizeX As Integer, ByVal SizeY As Integer) As System.Drawing.Image
        Try
            nPag += 1
            ' Builds the page file name from the base name and a two-digit page number, e.g. base
            ' plano on page 3 gives plano03.png; from page 100 onward the number has three digits.
            WorkField = mvarBaseName & Trim(nPag.ToString("00")) & ".png"
            If SizeX = 0 Or SizeY = 0 Then SizeX = 2100 : SizeY = 2970
            Dim emf As New Bitmap(SizeX, SizeY)
            emf.SetResolution(254, 254)
            ' The new Graphics becomes the shared canvas for every drawing method, and CierraEMF
            ' disposes it when the page ends.
            mvarLienzo = Graphics.FromImage(emf)
            mvarLienzo.Clear(Color.White) 'de fondo blanco
            ' Single-bit text, high-speed compositing, nearest-neighbour interpolation and no
            ' smoothing draw without anti-aliasing, so each pixel is either ink or background.
            mvarLienzo.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            mvarLienzo.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighSpeed
            mvarLienzo.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.NearestNeighbor
            mvarLienzo.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.None
            Return emf
        Catch ex As Exception
            ' Failure returns Nothing, which StartDoc and NewPage report as 0.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Makes an off-screen white canvas on a cDIBSection, installs its Graphics as the shared
    ''' canvas and returns the section, or returns Nothing when Create fails or something throws.
    ''' TamanhoPixel is the number of drawing units per pixel: with 2, a 100-unit line covers 50
    ''' pixels.
    ''' </summary>
    Public Function CreaBMP(ByVal SizeX As Integer, ByVal SizeY As Integer, ByVal TamanhoPixel As Double) As cDIBSection
        Dim CDIB As cDIBSection
        Try

            CDIB = New cDIBSection
            If Not CDIB.Create(SizeX, SizeY, 3) Then
                CDIB.Dispose()
                CDIB = Nothing
                ShowError("objPrinterNET.CreaBMP.Create8888" & "objPrinterNET.CreaBMP.Create" & "objPrinterNET.CreaBMP.Create")
                Exit Function
            Else
                Dim g_Graphic As Graphics = CDIB.Lienzo
                mvarLienzo = g_Graphic

                g_Graphic.FillRectangle(System.Drawing.Brushes.White, 0, 0, SizeX, SizeY)
                g_Graphic.ScaleTransform(1 / TamanhoPixel, 1 / TamanhoPixel)

                g_Graphic.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
                g_Graphic.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighSpeed
                g_Graphic.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.NearestNeighbor
                g_Graphic.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.None

                ' Counts the canvas as a page, as CreaEMF does, although no file name is built
                ' here.
                nPag += 1
            End If

        Catch ex As Exception
            ShowError("objPrinterNET.CreaBMP")
            Return Nothing
        End Try
        Return CDIB
    End Function

    ''' <summary>
    ''' Works like CreaBMP, but passes 4 to Create instead of 3 and starts with a transparent fill
    ''' instead of white, so areas left undrawn stay see-through.
    ''' </summary>
    Public Function CreaBMPTransparente(ByVal SizeX As Integer, ByVal SizeY As Integer, ByVal TamanhoPixel As Double) As cDIBSection
        Dim CDIB As cDIBSection
        Try

            CDIB = New cDIBSection
            If Not CDIB.Create(SizeX, SizeY, 4) Then
                CDIB.Dispose()
                CDIB = Nothing
                ShowError("objPrinterNET.CreaBMPTransparente.Create8888" & "objPrinterNET.CreaBMPTransparente.Create" & "objPrinterNET.CreaBMPTransparente.Create")
                Exit Function
            Else
                Dim g_Graphic As Graphics = CDIB.Lienzo
                mvarLienzo = g_Graphic

                g_Graphic.FillRectangle(System.Drawing.Brushes.Transparent, 0, 0, SizeX, SizeY)
                g_Graphic.ScaleTransform(1 / TamanhoPixel, 1 / TamanhoPixel)

                g_Graphic.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
                g_Graphic.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighSpeed
                g_Graphic.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.NearestNeighbor
                g_Graphic.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.None

                nPag += 1
            End If

        Catch ex As Exception
            ShowError("objPrinterNET.CreaBMP")
            Return Nothing
        End Try
        Return CDIB
    End Function

    ''' <summary>
    ''' Lets a caller read or replace the shared canvas directly; a Graphics set here gets none of
    ''' the transforms or quality settings that CreaEMF, CreaBMP and PrintPage_Graphics apply.
    ''' </summary>
    Public Property Lienzo() As Graphics
        Get
            Return mvarLienzo
        End Get
        Set(ByVal Value As Graphics)
            mvarLienzo = Value
        End Set
    End Property

    ''' <summary>
    ''' Installs a printer page's Graphics as the canvas. If that Graphics measures in hundredths of
    ''' an inch, as a PrintPage Graphics does by default, scaling by 1/2.54 makes one drawing unit
    ''' 0.1 mm, the same as on a CreaEMF page.
    ''' </summary>
    Public WriteOnly Property PrintPage_Graphics() As Graphics
        Set(ByVal Value As Graphics)
            mvarLienzo = Value
            'Si no lo hacemos así no se distinguen las posiciones de los puntos y rayas
            mvarLienzo.ScaleTransform(1 / 2.54, 1 / 2.54)

            mvarLienzo.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            mvarLienzo.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighSpeed
            mvarLienzo.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.NearestNeighbor
            mvarLienzo.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.None

        End Set
    End Property

    ''' <summary>
    ''' Prefix for page file names; setting it restarts numbering, so the next CreaEMF writes page
    ''' 01.
    ''' </summary>
    Public Property Basename() As String
        Get
            Return mvarBaseName
        End Get
        Set(ByVal Value As String)
            mvarBaseName = Value
            nPag = 0
        End Set
    End Property

    Public ReadOnly Property Previsualizar() As Boolean
        Get
            Previsualizar = mvarPrevisualizar
        End Get
    End Property

    ''' <summary>
    ''' Passing Nothing turns preview off but keeps any earlier form reference; passing a form
    ''' stores it for EndDoc, which shows the form and then disposes it.
    ''' </summary>
    Public Sub SetPrevisualizar(ByVal formularioPrevisualizacion As System.Windows.Forms.Form)

        If formularioPrevisualizacion Is Nothing Then
            mvarPrevisualizar = False
        Else
            mvarfrmPrinter = formularioPrevisualizacion
            mvarPrevisualizar = True
        End If

    End Sub
#End Region
#Region "Metodos del objeto vbPrinter"
    ''' <summary>
    ''' Rebuilds hPen only when colour, style or width differ from the previous call, which Static
    ''' locals remember for each instance. Styles 0 to 4 select solid, dash, dot, dash-dot and
    ''' dash-dot-dot; any other value keeps the solid default of a new Pen.
    ''' </summary>
    Public Overridable Sub SetPen(ByVal Color As Integer, ByVal Estilo As Integer, ByVal Grosor As Single)
        Static ultColor As Integer 'Recordar la última llamada a setPen
        Static ultEstilo As Integer
        Static ultGrosor As Single
        Try
            If Color = ultColor And Estilo = ultEstilo And Grosor = ultGrosor Then Exit Sub
            ultColor = Color
            ultEstilo = Estilo
            ultGrosor = Grosor
            'Construimos el objeto PEN
            Dim c As System.Drawing.Color
            ' The colour is first read through FromHtml from the number's text; when that gives
            ' zero alpha, the integer is read as an OLE colour instead.
            c = System.Drawing.ColorTranslator.FromHtml(Color)
            If c.A = 0 Then c = System.Drawing.ColorTranslator.FromOle(Color)

            hPen = New Pen(c, Grosor)
            Select Case Estilo
                Case 0
                    hPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid
                Case 1
                    hPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
                Case 2
                    hPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
                Case 3
                    hPen.DashStyle = System.Drawing.Drawing2D.DashStyle.DashDot
                Case 4
                    hPen.DashStyle = System.Drawing.Drawing2D.DashStyle.DashDotDot
            End Select
        Catch ex As Exception
            ShowError("objPrinterNET.SetPen")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds hBrush only when colour or style change. The Static values are Objects, so they
    ''' start as Nothing and the first call always builds a brush. Colours are OLE values.
    ''' </summary>
    Overridable Sub SetBrush(ByVal Color As Integer, ByVal Estilo As Integer)
        Static ultColor As Object 'Recordar última llamada a setbrush
        Static ultEstilo As Object
        Try
            If Not ultColor Is Nothing AndAlso Color = ultColor And Estilo = ultEstilo Then Exit Sub
            ultColor = Color
            ultEstilo = Estilo
            Dim col As System.Drawing.Color
            col = System.Drawing.ColorTranslator.FromOle(Color)
            Select Case Estilo
                Case 0
                    ' Solid style uses alpha 200 of 255, so fills are slightly see-through and let
                    ' earlier drawing show through.
                    hBrush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(200, col.R, col.G, col.B))
                Case 1
                    ' DrawRectangle tests for this shared object by reference to skip its fill.
                    hBrush = Brushes.Transparent
                Case 8
                    hBrush = New Drawing2D.HatchBrush(Drawing2D.HatchStyle.Percent25, col, System.Drawing.Color.Transparent)
                Case 9
                    hBrush = New Drawing2D.HatchBrush(Drawing2D.HatchStyle.Percent50, col, System.Drawing.Color.Transparent)
                Case 10
                    hBrush = New Drawing2D.HatchBrush(Drawing2D.HatchStyle.Percent75, col, System.Drawing.Color.Transparent)
                Case 13 'los patrones están compensados
                    ' The roles are swapped here: the pattern lines are transparent and the given
                    ' colour fills the background.
                    hBrush = New Drawing2D.HatchBrush(Drawing2D.HatchStyle.Vertical, System.Drawing.Color.Transparent, ColorTranslator.FromOle(Color))
                Case Else    'cuadrícula: 15
                    ' Any other style is shifted down by 2 and cast to a HatchStyle value, e.g.
                    ' style 6 gives HatchStyle 4, drawn in the colour over a transparent
                    ' background.
                    hBrush = New Drawing2D.HatchBrush(Estilo - 2, ColorTranslator.FromOle(Color), System.Drawing.Color.Transparent)
            End Select
        Catch ex As Exception
            ShowError("objPrinterNET.SetBrush")
        End Try
    End Sub


    ''' <summary>
    ''' Stores Angulo on every call, even when the font itself is unchanged, because the cache check
    ''' below can exit early. The size is the absolute value of fontSizeY in points, the default
    ''' unit of this Font constructor. Bold wins over italic and italic over underline, so only one
    ''' style is applied.
    ''' </summary>
    Public Overridable Sub SetFont(ByVal fontName As String, ByVal fontSizeX As Short, ByVal fontSizeY As Short, ByVal Angulo As Short, Optional ByVal fontBold As Boolean = False, Optional ByVal fontItalic As Boolean = False, Optional ByVal fontUnderline As Boolean = False, Optional ByVal PitchAndFamily As Integer = 0, Optional ByVal CharSet As Integer = 0)
        Static ultFontName As String 'última llamada a SetFont
        Static ultSizeX, ultSizeY As Short, ultBold, ultItalic, ultUnderline As Boolean
        Static ultPitchAndFamily, ultCharSet As Integer
        Try
            hAnguloRotulo = Angulo
            ' All eight settings must match the previous call for the existing hFont to be kept.
            If ultFontName = fontName And ultSizeX = fontSizeX And ultSizeY = fontSizeY And ultBold = fontBold And ultItalic = fontItalic And ultUnderline = fontUnderline And ultPitchAndFamily = PitchAndFamily And ultCharSet = CharSet Then Exit Sub
            ultFontName = fontName
            ultSizeX = fontSizeX
            ultSizeY = fontSizeY
            ultBold = fontBold
            ultItalic = fontItalic
            ultUnderline = fontUnderline
            ultPitchAndFamily = PitchAndFamily
            ultCharSet = CharSet
            If fontBold Then
                hFont = New System.Drawing.Font(fontName, Math.Abs(fontSizeY), System.Drawing.FontStyle.Bold)
            ElseIf fontItalic Then
                hFont = New System.Drawing.Font(fontName, Math.Abs(fontSizeY), System.Drawing.FontStyle.Italic)
            ElseIf fontUnderline Then
                hFont = New System.Drawing.Font(fontName, Math.Abs(fontSizeY), System.Drawing.FontStyle.Underline)
            Else
                hFont = New System.Drawing.Font(fontName, Math.Abs(fontSizeY))
            End If
        Catch ex As Exception
            ShowError("objPrinterNET.SetFont")
        End Try
    End Sub

    Public Overridable Sub SetTextAlign(ByVal justificaH As String, Optional ByVal JustificaV As String = "T")
        Try
            'justificaH puede ser "I", "D" o "C"
            'JustificaV puede ser "T", "B" o "C"
            Select Case UCase(justificaH)
                Case "I"
                    hStringFormat.Alignment = Drawing.StringAlignment.Near
                Case "D"
                    hStringFormat.Alignment = Drawing.StringAlignment.Far
                Case "C"
                    hStringFormat.Alignment = Drawing.StringAlignment.Center
                Case Else
                    hStringFormat.Alignment = Drawing.StringAlignment.Near
            End Select
            Select Case UCase(JustificaV)
                Case "T"
                    hStringFormat.LineAlignment = Drawing.StringAlignment.Near
                Case "B"
                    hStringFormat.LineAlignment = Drawing.StringAlignment.Far
                Case "C"
                    hStringFormat.LineAlignment = Drawing.StringAlignment.Center
                Case Else
                    hStringFormat.LineAlignment = Drawing.StringAlignment.Far
            End Select
        Catch ex As Exception
            ShowError("objPrinterNET.SetTextAlign")
        End Try
    End Sub

    ''' <summary>
    ''' Mode 9 blends new drawing over the existing pixels with gamma-corrected quality; any other
    ''' mode replaces the destination pixels, alpha included.
    ''' </summary>
    Public Overridable Sub SetModoDibujo(ByVal Modo As Integer)
        Try
            If Modo = 9 Then
                mvarLienzo.CompositingMode = CompositingMode.SourceOver
                mvarLienzo.CompositingQuality = CompositingQuality.GammaCorrected
            Else
                mvarLienzo.CompositingMode = CompositingMode.SourceCopy
            End If
        Catch ex As Exception
            ShowError("objPrinterNET.SetModoDibujo")
        End Try
    End Sub

    ''' <summary>
    ''' Reduces a shape to an anchor for DrawTextXY: points use their own coordinate, polygons use
    ''' the centre of their extent, and other shapes pass all their parts so the label follows the
    ''' first segment. The one-point arrays have two slots because DrawTextXY copies point 0 into
    ''' index 1.
    ''' </summary>
    Public Overridable Sub DrawText(ByVal Text As String, ByVal shape As Object, ByVal Symbol As TextSymbol)
        Try
            Select Case shape.shapetype
                Case TiposObjetos.miPunto
                    Dim Par(1) As Integer
                    Dim X(1), Y(1) As Double
                    X(0) = shape.X
                    Y(0) = shape.Y
                    Par(0) = 0
                    DrawTextXY(Text, 1, 1, Par, X, Y, Symbol)
                Case TiposObjetos.miPoligono
                    Dim Par(1) As Integer
                    Dim X(1), Y(1) As Double
                    X(0) = shape.Extent.Center.X
                    Y(0) = shape.Extent.Center.Y
                    Par(0) = 0
                    DrawTextXY(Text, 1, 1, Par, X, Y, Symbol)
                Case Else
                    DrawTextXY(Text, shape.Parts.NumPartes, shape.Parts.NumPuntos, shape.Parts.Partes, shape.Parts.X, shape.Parts.Y, Symbol)
            End Select

            Exit Sub
        Catch ex As Exception
            ShowError("objPrinterNET.DrawText", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Draws at canvas coordinates with the current font, text brush and alignment. A non-zero
    ''' angle, in tenths of a degree, is applied by moving the origin to (X, Y) and rotating by its
    ''' negated tenth, so alignment is measured from the rotated anchor. For example, 450 turns the
    ''' text 45 degrees counterclockwise as seen on the page, and restoring the saved state leaves
    ''' later drawing unrotated.
    ''' </summary>
    Public Overridable Sub DrawTexto(ByVal X As Integer, ByVal Y As Integer, ByVal texto As String)
        Try
            ' Falls back to black when no text brush has been set.
            If hTextBrush Is Nothing Then hTextBrush = Brushes.Black
            If hAnguloRotulo = 0 Then
                mvarLienzo.DrawString(texto, hFont, hTextBrush, X, Y, hStringFormat)
            Else
                'https://support.microsoft.com/en-us/kb/307280
                ' Save the graphics state.
                Dim gsave As System.Drawing.Drawing2D.GraphicsState = mvarLienzo.Save()
                ' Translate the coordinate system to the text point.
                mvarLienzo.TranslateTransform(X, Y)

                ' Rotate the coordinate system by the text angle.
                mvarLienzo.RotateTransform(-hAnguloRotulo / 10)
                mvarLienzo.DrawString(texto, hFont, hTextBrush, 0, 0, hStringFormat)
                ' Reset the graphics state.
                mvarLienzo.Restore(gsave)
            End If
        Catch ex As Exception
            ShowError("objPrinterNET.DrawTexto", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Forces centred horizontal alignment for one label and then restores the previous value,
    ''' leaving the vertical alignment as it was.
    ''' </summary>
    Public Overridable Sub DrawTextoCentrado(ByVal X As Integer, ByVal Y As Integer, ByVal texto As String)
        Try
            Dim dalign As Integer
            dalign = hStringFormat.Alignment
            hStringFormat.Alignment = Drawing.StringAlignment.Center
            DrawTexto(X, Y, texto)
            hStringFormat.Alignment = dalign
        Catch ex As Exception
            ShowError("objPrinterNET.DrawTextoCentrado", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Draws with the pen passed in, not with hPen, and leaves the pen position unchanged.
    ''' </summary>
    Public Overridable Sub DrawLines(ByVal Pen As System.Drawing.Pen, ByVal puntos() As System.Drawing.Point)
        Try
            mvarLienzo.DrawLines(Pen, puntos)
        Catch ex As Exception
            ShowError("objPrinterNET.DrawLines", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only records the pen position; nothing is drawn until LineTo.
    ''' </summary>
    Public Overridable Sub MoveTo(ByVal X As Integer, ByVal Y As Integer)
        Try
            PenX = X
            PenY = Y
        Catch ex As Exception
            ShowError("objPrinterNET.MoveTo", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Draws with hPen from the recorded position and then moves that position to the end, so
    ''' successive calls draw a connected polyline.
    ''' </summary>
    Public Overridable Sub LineTo(ByVal X As Integer, ByVal Y As Integer)
        Try
            mvarLienzo.DrawLine(hPen, CSng(PenX), CSng(PenY), X, Y)
            PenX = X
            PenY = Y
        Catch ex As Exception
            ShowError("objPrinterNET.LineTo", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes two corners rather than a size: (100, 200, 300, 250) gives a 200 by 50 box, filled
    ''' with hBrush and then outlined with hPen.
    ''' </summary>
    Public Overridable Sub DrawRectangle(ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer)
        Try
            ' Width and height come from the corner difference, so X2 and Y2 are expected to be
            ' the larger corner.
            'Para que se dibuje antes el cuadrado de fondo
            If Not hBrush Is Brushes.Transparent Then
                mvarLienzo.FillRectangle(hBrush, X1, Y1, X2 - X1, Y2 - Y1)
            End If
            mvarLienzo.DrawRectangle(hPen, X1, Y1, X2 - X1, Y2 - Y1)
        Catch ex As Exception
            ShowError("objPrinterNET.DrawRectangle", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Outline only: the ellipse fits the box spanned by the two corners, and hBrush is not used.
    ''' </summary>
    Public Overridable Sub DrawEllipse(ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer)
        Try
            mvarLienzo.DrawEllipse(hPen, X1, Y1, X2 - X1, Y2 - Y1)
        Catch ex As Exception
            ShowError("objPrinterNET.DrawEllipse", ex)
        End Try
    End Sub

    Public Overridable Function GetTextExtent(ByVal texto As String, ByRef X As Integer, ByRef Y As Integer) As Integer
        Try
            X = 770 '48/0.035295
            Y = 50
        Catch ex As Exception
            ShowError("objPrinter.GetTextExtent", ex)
        End Try
    End Function

    Public Overridable Sub Caja(ByVal Titulo As String, ByVal Valor As String, ByVal X As Integer, ByVal Y As Integer, ByVal Largo As Integer, ByVal Ajuste As String, Optional ByVal Alto As Integer = 50)
        Try
            SetFont("Arial", 0, 18, 0, False, False, False, 34)
            Dim dalign As Integer
            dalign = hStringFormat.Alignment
            hStringFormat.Alignment = Drawing.StringAlignment.Near
            Dim dalignV As Integer
            dalignV = hStringFormat.LineAlignment
            hStringFormat.LineAlignment = Drawing.StringAlignment.Far
            DrawTexto(X, Y, Titulo)
            DrawRectangle(X, Y, X + Largo, Y + Alto)
            SetFont("Arial", 0, 29, 0, True, False, False, 34)
            hStringFormat.LineAlignment = Drawing.StringAlignment.Center
            Select Case Ajuste
                Case "I"
                    hStringFormat.Alignment = Drawing.StringAlignment.Near
                    ' Y + Alto / 2 is a Double that is converted back to Integer, e.g. Alto 50
                    ' gives Y + 25.
                    DrawTexto(X + 10, Y + (Alto / 2), Valor)
                Case Else
                    hStringFormat.Alignment = Drawing.StringAlignment.Center
                    DrawTexto(X + (Largo / 2), Y + (Alto / 2), Valor)
            End Select

            hStringFormat.LineAlignment = dalignV
            hStringFormat.Alignment = dalign
            Exit Sub
        Catch ex As Exception
            ShowError("objPrinterNET.Caja", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the box and then three L-shaped strokes along its bottom and right sides, each shifted
    ''' 2.5 units further down and right and rounded to whole units, which gives a drop shadow. The
    ''' pen position ends at the top-right end of the last stroke.
    ''' </summary>
    Public Overridable Sub CajaSombra(ByVal X As Integer, ByVal Y As Integer, ByVal Largo As Integer, ByVal Alto As Integer)
        Try
            Dim i As Integer
            Dim X1, Y1, X2, Y2 As Integer
            DrawRectangle(X, Y, X + Largo, Y + Alto)
            For i = 1 To 3
                X1 = X + 2.5 * i
                Y1 = Y + 2.5 * i
                X2 = X + Largo + 2.5 * i
                Y2 = Y + Alto + 2.5 * i
                MoveTo(X1, Y2)
                LineTo(X2, Y2)
                LineTo(X2, Y1)
            Next
        Catch ex As Exception
            ShowError("objPrinterNET.Caja", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a bar scale for a map at 1:Escala. The scale is split into a mantissa below 10 and a
    ''' power of ten; the mantissa picks a segment length and a segment count. Each segment length
    ''' in map units is then converted to canvas units by Unidad * 10000 / Escala, the factor
    ''' ComienzoDibujoMapa also uses.
    ''' </summary>
    Public Overridable Sub Dibuja_Escala_Grafica(ByVal CorX As Integer, ByVal CorY As Integer, ByVal Escala As Double, ByVal Centrado As Boolean, Optional ByVal alto As Integer = 20)
        'CorX y CorY es la esquina inferior izq. de la escala
        Try
            Dim escala10 As Double = 1, CorX2 As Double, CorY2 As Double, Tic As Integer
            Dim Tramos As Integer, i As Integer
            Dim Unidad, AnchoTramo As Double
            Dim NUnidades As Integer, k As Integer
            Dim dalign As Integer, Unidades As Double
            Dim Mantisa As Double = Escala

            ' For example, Escala 25000 leaves Mantisa 2.5 and escala10 10000, while a scale below
            ' 10 keeps escala10 at 1.
            Do While Mantisa >= 10
                Mantisa = Mantisa / 10
                escala10 = escala10 * 10
            Loop
            If Mantisa < 1.5 Then
                Unidad = 0.02
                NUnidades = 5
            ElseIf Mantisa < 2 Then
                Unidad = 0.02
                NUnidades = 5
            ElseIf Mantisa < 2.5 Then
                Unidad = 0.05
                NUnidades = 4
            ElseIf Mantisa < 3 Then
                Unidad = 0.05
                NUnidades = 5
            ElseIf Mantisa < 4 Then
                Unidad = 0.05
                NUnidades = 6
            ElseIf Mantisa < 6 Then
                Unidad = 0.1
                NUnidades = 4
            ElseIf Mantisa < 8 Then
                Unidad = 0.1
                NUnidades = 5
            Else
                Unidad = 0.1
                NUnidades = 6
            End If
            ' A non-centred scale always has five segments, each 0.01, 0.02 or 0.05 times
            ' escala10, depending on whether the mantissa is exactly 1, exactly 2 or anything
            ' else.
            If Not Centrado Then
                If Mantisa = 1 Then
                    Unidad = 0.01
                    NUnidades = 5
                ElseIf Mantisa = 2 Then
                    Unidad = 0.02
                    NUnidades = 5
                Else
                    Unidad = 0.05
                    NUnidades = 5
                End If
            End If
            ' Continuing the centred 1:25000 example, Unidad 0.05 becomes 500, AnchoTramo is 500 *
            ' 10000 / 25000 = 200 units, and five segments make a 1000-unit bar, so CorX moves 500
            ' units left to centre it.
            Unidad = (Unidad * escala10)
            AnchoTramo = Unidad * 10000 / Escala
            If Centrado Then
                CorX = CorX - (AnchoTramo * NUnidades / 2)
            End If
            CorY = CorY 'Posición del texto sobre la escala
            ' The outer rectangle uses the transparent style, so only its outline is drawn; the
            ' segments below use the black solid brush.
            SetBrush(ColorTranslator.ToOle(Color.White), 1)
            DrawRectangle(CorX, CorY, CorX + (NUnidades * AnchoTramo), CorY + alto)
            SetBrush(ColorTranslator.ToOle(Color.Black), BS_SOLID)
            SetFont("Arial", 0, 40, 0, True, False, False, 34)
            dalign = hStringFormat.Alignment
            hStringFormat.Alignment = Drawing.StringAlignment.Center
            Unidades = 0
            ' Labels sit 70 units above the top of the bar, centred on each segment boundary, and
            ' the last one carries the unit, e.g. 2500 m.
            DrawTexto(CorX, CorY - 70, "0")
            For Tramos = 1 To NUnidades
                i = i + 1
                ' Even segments fill the upper half of the bar and odd segments the lower half,
                ' which gives the alternating pattern.
                If 2 * CInt(Tramos / 2) = Tramos Then
                    DrawRectangle(CorX, CorY, CorX + AnchoTramo, CorY + (alto / 2))
                Else
                    DrawRectangle(CorX, CorY + (alto / 2), CorX + AnchoTramo, CorY + alto)
                End If
                Unidades = Unidades + Unidad
                CorX = CorX + AnchoTramo
                If Tramos = NUnidades Then
                    DrawTexto(CorX, CorY - 70, Unidades & " m")
                Else
                    DrawTexto(CorX, CorY - 70, Unidades)
                End If
            Next Tramos
            hStringFormat.Alignment = dalign
            ' Leaves a white, partly transparent solid brush current.
            SetBrush(ColorTranslator.ToOle(Color.White), 0)
        Catch ex As Exception
            ShowError("objPrinterNET.Dibuja_Escala_Grafica", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a numeric axis along the bottom edge (Tipo X) or the left edge (any other Tipo,
    ''' treated as Y) of a canvas rectangle. The value range YMin to YMax is mapped onto that edge,
    ''' with a labelled major tick every YINC and NTICS - 1 shorter ticks between major ticks. Ticks
    ''' point right or up when IfDerecha is True and left or down otherwise, and text alignment is
    ''' restored at the end.
    ''' </summary>
    Public Overridable Sub DrawEje(ByVal Xleft As Integer, ByVal Xright As Integer, ByVal Ybottom As Integer, ByVal Ytop As Integer, ByVal YMin As Double, ByVal YMax As Double, ByVal YINC As Double, ByVal Tipo As String, Optional ByVal NDEC As Integer = 0, Optional ByVal NTICS As Integer = 1, Optional ByVal IfDerecha As Boolean = False, Optional ByVal LongTics As Integer = 50)
        Dim WY, WX, WLong As Integer, transparente As Boolean
        Dim Ypos As Integer, Xpos As Integer
        Dim WYINC As Integer, Sentido As Integer
        Dim CuantosTicks As Integer, w As Integer
        Dim WYMin As Double, Formato As String
        Dim iXleft As Integer, iXright As Integer, iYbottom As Integer, iYtop As Integer
        Try
            '---------------------------------------------------
            'Son coordenadas enteras de la imagen
            '--------------------------------------------------
            Dim dalign As Integer, dalignV As Integer

            transparente = SetBkMode(True)
            iXleft = Xleft
            iXright = Xright
            iYbottom = Ybottom
            iYtop = Ytop

            ' An empty or inverted range draws nothing. A missing step becomes a tenth of the
            ' range, and a step smaller than a fiftieth of the range is multiplied by ten until it
            ' is large enough, switching to ten subdivisions.
            If YMax <= YMin Then Exit Sub 'm3D
            If YINC < 0 Then YINC = -YINC
            If YINC = 0 Then YINC = (YMax - YMin) / 10
            Do While YINC < (YMax - YMin) / 50
                YINC = YINC * 10
                NTICS = 10
            Loop
            If IfDerecha = True Then Sentido = 1 Else Sentido = -1
            If NTICS < 1 Then NTICS = 1
            ' WYMin is the largest multiple of YINC not above YMin: YMin 27 and YINC 10 give
            ' CInt(2.7) * 10 = 30, which is then lowered to 20. Ticks start there, and those that
            ' fall outside the rectangle are skipped below.
            WYMin = CInt(YMin / YINC) * YINC
            If WYMin > YMin Then WYMin = WYMin - YINC
            If UCase(Tipo) = "X" Then
                WY = iYbottom
                If WYMin <> YMin Then
                    ' Places the first tick proportionally along the axis; when WYMin is below
                    ' YMin, this position lies before the start of the rectangle.
                    Xpos = CInt(iXright - (iXright - iXleft) * (YMax - WYMin) / (YMax - YMin))
                Else
                    Xpos = iXleft
                End If
            Else 'Tipo = "Y"
                WX = iXleft
                Tipo = "Y"
                If WYMin <> YMin Then
                    Ypos = CInt(iYtop - (iYtop - iYbottom) * (YMax - WYMin) / (YMax - YMin))
                Else
                    Ypos = iYbottom
                End If
            End If


            If Tipo = "Y" Then
                If IfDerecha = True Then
                    dalign = hStringFormat.Alignment
                    hStringFormat.Alignment = Drawing.StringAlignment.Near
                Else
                    dalign = hStringFormat.Alignment
                    hStringFormat.Alignment = Drawing.StringAlignment.Far
                End If
                dalignV = hStringFormat.LineAlignment
                hStringFormat.LineAlignment = Drawing.StringAlignment.Far
            Else
                If IfDerecha = True Then
                    dalignV = hStringFormat.LineAlignment
                    hStringFormat.LineAlignment = Drawing.StringAlignment.Far
                Else
                    dalignV = hStringFormat.LineAlignment
                    hStringFormat.LineAlignment = Drawing.StringAlignment.Near
                End If
                dalign = hStringFormat.Alignment
                hStringFormat.Alignment = Drawing.StringAlignment.Center
            End If
            If NDEC = 0 Then
                Formato = "#,###,###,###,##0"
            Else
                Formato = "#,###,###,###,##0." & New String("0"c, NDEC)
            End If
            ' Example for a Y axis from Ybottom 1000 to Ytop 0 with YMin 0, YMax 100, YINC 10 and
            ' NTICS 1: CuantosTicks is 10 and WYINC is 10 * (0 - 1000) / 100 = -100, so ticks at Y
            ' 1000, 900 and so on up to 0 are labelled 0 to 100.
            CuantosTicks = NTICS * 1.0001 * (YMax - WYMin) / YINC
            If CuantosTicks < 1 Then CuantosTicks = 1
            If Tipo = "Y" Then
                WYINC = YINC * (iYtop - iYbottom) / (YMax - YMin) / NTICS
            Else
                WYINC = YINC * (iXright - iXleft) / (YMax - YMin) / NTICS
            End If
            'dibujamos los ticks GRANDES
            For w = 0 To CuantosTicks
                Dim Dibujar As Boolean
                If Tipo = "Y" Then
                    WY = Ypos + (w * WYINC)
                    ' The Y-axis test expects Ytop to be the smaller canvas Y, i.e. above Ybottom
                    ' on the page.
                    If WY >= iYtop And WY <= iYbottom Then
                        Dibujar = True
                    Else
                        Dibujar = False
                    End If
                Else
                    WX = Xpos + (w * WYINC)
                    If WX >= iXleft And WX <= iXright Then
                        Dibujar = True
                    Else
                        Dibujar = False
                    End If
                End If
                If Dibujar Then
                    ' Every NTICS-th tick is a full-length, labelled major tick; the others are
                    ' one third as long and carry no label.
                    If (w Mod NTICS) = 0 Then
                        WLong = LongTics
                    Else
                        WLong = CInt(LongTics / 3)
                    End If

                    If Tipo = "Y" Then
                        MoveTo(WX, WY)
                        LineTo(WX + (WLong * Sentido), WY)
                    Else
                        MoveTo(WX, WY)
                        LineTo(WX, WY - (WLong * Sentido))
                    End If
                    If (w Mod NTICS) = 0 Then
                        If Tipo = "Y" Then
                            ' The label value is WYMin plus w subdivisions, formatted with
                            ' thousands separators and NDEC decimals, e.g. NDEC 2 gives the format
                            ' #,###,###,###,##0.00.
                            DrawTexto(WX + (WLong * Sentido), WY, (WYMin + (YINC * w / NTICS)).ToString(Formato))
                        Else
                            DrawTexto(WX, WY - (WLong * Sentido), (WYMin + (YINC * w / NTICS)).ToString(Formato))
                        End If
                    End If
                End If
            Next w
            hStringFormat.Alignment = dalign
            hStringFormat.LineAlignment = dalignV

            SetBkMode(transparente)
        Catch ex As Exception
            ShowError("objPrinterNET.DrawEje", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a solid text brush from an OLE colour only when the colour differs from the last
    ''' call. The remembered value starts at 0, so a first call with 0 keeps the black brush set in
    ''' New.
    ''' </summary>
    Public Overridable Sub SetTextColor(ByVal Color As Integer)
        Static ultColor As Integer
        Try
            If ultColor = Color Then Exit Sub
            ultColor = Color
            hTextBrush = New System.Drawing.SolidBrush(ColorTranslator.FromOle(Color))
        Catch ex As Exception
            ShowError("objPrinterNET.SetTextColor")
        End Try
    End Sub

    Public Overridable Function SetBkMode(ByVal Transparente As Boolean) As Boolean
        Try

        Catch ex As Exception
            ShowError("objPrinterNET.SetBkMode", ex)
        End Try
    End Function

    ''' <summary>
    ''' Prepares map drawing at 1:Escala inside the canvas rectangle from (iXmin, iYmin) to (iXmax,
    ''' iYmax), clipped to it until FinDibujoMapa, with 10000 / Escala canvas units per map unit. X0
    ''' and Y0 put map point (xMin, YMax) on the rectangle's top-left corner. For example, Escala
    ''' 10000, iXmin 100 and xMin 500000 give FEscalax 1 and X0 499900, so map X 500050 is drawn at
    ''' canvas X 150.
    ''' </summary>
    Public Overridable Sub ComienzoDibujoMapa(ByVal iXmin As Integer, ByVal iYmin As Integer, ByVal iXmax As Integer, ByVal iYmax As Integer, ByVal xMin As Double, ByVal YMax As Double, ByVal Escala As Double, Optional ByVal huso As Integer = 0)
        Try
            hRect = New System.Drawing.Rectangle(iXmin, iYmin, iXmax - iXmin, iYmax - iYmin)
            ' Intersect keeps any clip already on the canvas, so the drawable area can only
            ' shrink.
            mvarLienzo.SetClip(hRect, CombineMode.Intersect)
            FEscalax = (10000 / Escala)
            FEscalay = FEscalax
            'ESTO OBLIGA A QUE EL PUNTO CENTRAL SEA EL CORRECTO EN LO QUE ATAÑE A UN LOOKAT
            X0 = xMin - (iXmin / FEscalax)
            Y0 = YMax + (iYmin / FEscalay)

            '------------------------------------------------
            'Pixels ANCHO ALTO DE LA PAGINA CAD.
            '------------------------------------------------

            TamX = (iXmax - iXmin + 1) / FEscalax
            TamY = (iYmax - iYmin) / FEscalay


            Huso0 = huso

            SetBkMode(True)
        Catch ex As Exception
            ShowError("objPrinterNET.ComienzoDibujoMapa", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fits the map extent exactly into the canvas rectangle with separate X and Y factors, so the
    ''' drawing stretches when the two aspect ratios differ; for example, 1000 canvas units over
    ''' 5000 map units give FEscalax 0.2. Clip and origin work as in ComienzoDibujoMapa, but TamX,
    ''' TamY and Huso0 are left unchanged.
    ''' </summary>
    Public Overridable Sub ComienzoDibujoMapaWMS(ByVal iXmin As Integer, ByVal iYmin As Integer, ByVal iXmax As Integer, ByVal iYmax As Integer, ByVal xMin As Double, ByVal xMax As Double, ByVal yMin As Double, ByVal yMax As Double)
        Try
            hRect = New System.Drawing.Rectangle(iXmin, iYmin, iXmax - iXmin, iYmax - iYmin)
            mvarLienzo.IntersectClip(hRect)
            FEscalax = (iXmax - iXmin) / (xMax - xMin)
            FEscalay = (iYmax - iYmin) / (yMax - yMin)

            'ESTO OBLIGA A QUE EL PUNTO CENTRAL SEA EL CORRECTO EN LO QUE ATAÑE A UN LOOKAT
            X0 = xMin - (iXmin / FEscalax)
            Y0 = yMax + (iYmin / FEscalay)
            SetBkMode(True)
        Catch ex As Exception
            ShowError("objPrinterNET.ComienzoDibujoMapaWMS")
        End Try
    End Sub

    ' Simbolo es una matriz que indica qué símbolos utilizaremos
    Public Overridable Sub DrawShapeXY(ByVal TipoShape As Integer, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes() As Integer, ByVal XP() As Double, ByVal YP() As Double, ByVal Symbol As Symbol)
        ' Partes holds the index in XP and YP where each part starts: part i runs to Partes(i + 1)
        ' - 1, and the last part runs to NumPuntos - 1. Every point is converted to canvas units
        ' with X0, Y0 and the scale factors.
        Dim p As Drawing.Point()
        Try
            Dim ParAux(NumPartes) As Integer
            Dim i, a, b, c, X, Y As Integer
            Dim NumPuntosParte As Integer

            Dim bCerrado As Boolean
            Dim bLineas As Boolean
            Dim bPuntos As Boolean

            ' A point needs only a coordinate; any other type needs at least one part and one
            ' point, or nothing is drawn.
            If TipoShape = ShapeTypeConstants.moShapeTypePoint Then
                If NumPuntos = 0 Then Exit Sub
            Else
                If NumPartes = 0 Or NumPuntos = 0 Then Exit Sub
            End If

            bCerrado = False
            bLineas = False
            bPuntos = False
            Select Case TipoShape
                Case ShapeTypeConstants.moShapeTypePolygon
                    bCerrado = True
                Case ShapeTypeConstants.moShapeTypeLine
                    bLineas = True
                Case ShapeTypeConstants.moShapeTypePoint
                    bPuntos = True
            End Select

            ' A custom symbol takes over completely: a clone is prepared on the canvas at 254 dpi,
            ' it draws each converted part, the canvas is reset, and the method returns without
            ' any of the standard drawing below.
            If Not Symbol Is Nothing Then
                If Not Symbol.Custom Is Nothing Then
                    Dim PuntoSVG As CustomSymbol = Symbol.Custom.clonar()
                    If Not PuntoSVG Is Nothing Then
                        PuntoSVG.SetupDC(mvarLienzo, 254, Symbol)

                        c = 0 'Contador de puntos
                        For i = 0 To NumPartes - 1
                            If i = NumPartes - 1 Then
                                b = NumPuntos - 1
                            Else
                                b = Partes(i + 1) - 1
                            End If
                            NumPuntosParte = b - (Partes(i)) + 1

                            'Buscamos la cola de la línea
                            ReDim p(NumPuntosParte - 1)
                            c = 0
                            For i2 As Integer = Partes(i) To b
                                p(c).X = CInt((XP(i2) - X0) * FEscalax)
                                p(c).Y = CInt((Y0 - YP(i2)) * FEscalay)
                                c = c + 1
                            Next i2
                            ParAux(0) = NumPuntosParte
                            PuntoSVG.Draw(mvarLienzo, p, ParAux, 1)
                        Next i
                        PuntoSVG.ResetDC(mvarLienzo)
                        Exit Sub
                    End If
                End If
            End If

            Dim pat As New System.Drawing.Drawing2D.GraphicsPath
            If bLineas Then
                ' Lines with several parts or more than two points are drawn one segment at a time
                ' by calling this method with a single two-point part, which takes the plain
                ' drawing path below; a five-point line, for example, makes four calls.
                If NumPartes > 1 Or (NumPartes = 1 And NumPuntos > 2) Then


                    For i = 0 To NumPartes - 1
                        If i = NumPartes - 1 Then
                            b = NumPuntos - 1
                        Else
                            b = Partes(i + 1) - 1
                        End If
                        NumPuntosParte = b - (Partes(i)) + 1
                        For a = Partes(i) To (b - 1)
                            Dim ParAuxX(1) As Integer
                            Dim xpx(2), ypy(2) As Double
                            ParAuxX(0) = 0
                            xpx(0) = XP(a)
                            ypy(0) = YP(a)
                            xpx(1) = XP(a + 1)
                            ypy(1) = YP(a + 1)
                            'No le pasamos el Punto central
                            DrawShapeXY(TipoShape, 1, 2, ParAuxX, xpx, ypy, Symbol)
                        Next
                    Next i
                    Exit Sub
                End If
            End If

            ' After this loop, p holds the canvas points of the last part, which the outline and
            ' line branches draw first before redrawing the earlier parts.
            If bCerrado Or bLineas Then
                c = 0
                For i = 0 To NumPartes - 1
                    If i = NumPartes - 1 Then
                        b = NumPuntos - 1
                    Else
                        b = Partes(i + 1) - 1
                    End If
                    NumPuntosParte = b - (Partes(i)) + 1
                    'Buscamos la cola de la línea
                    ReDim p(NumPuntosParte - 1)
                    c = 0
                    For i2 As Integer = Partes(i) To b
                        p(c).X = CInt((XP(i2) - X0) * FEscalax)
                        p(c).Y = CInt((Y0 - YP(i2)) * FEscalay)
                        c = c + 1
                    Next i2
                    ' Each polygon part becomes its own closed figure in one path, so under the
                    ' path's default alternate fill mode an inner part cuts a hole in an outer
                    ' one.
                    If bCerrado Then
                        pat.AddLines(p)
                        pat.CloseFigure()
                    End If
                    ParAux(i) = NumPuntosParte
                Next i
            End If

            If bCerrado Then
                ' Style 1 means no fill, matching SetBrush's transparent style; any other style is
                ' passed to SetBrush with the symbol colour.
                If Symbol.Style <> 1 Then
                    SetBrush(Symbol.Color, Symbol.Style)
                    mvarLienzo.FillPath(hBrush, pat)
                End If

                If Symbol.Outline Then
                    ' Outline width is 2.5 canvas units per unit of symbol size, so size 2 gives a
                    ' solid pen 5 units wide.
                    SetPen(Symbol.OutlineColor, 0, Symbol.Size * 2.5)
                    mvarLienzo.DrawLines(hPen, p)
                    If NumPartes > 1 Then
                        For i = 0 To NumPartes - 2
                            If i = NumPartes - 1 Then
                                b = NumPuntos - 1
                            Else
                                b = Partes(i + 1) - 1
                            End If
                            NumPuntosParte = b - (Partes(i)) + 1
                            'Buscamos la cola de la línea
                            ReDim p(NumPuntosParte - 1)
                            c = 0
                            For i2 As Integer = Partes(i) To b
                                p(c).X = CInt((XP(i2) - X0) * FEscalax)
                                p(c).Y = CInt((Y0 - YP(i2)) * FEscalay)
                                c = c + 1
                            Next i2
                            mvarLienzo.DrawLines(hPen, p)
                        Next i
                    End If
                End If
            ElseIf bLineas Then
                ' Lines use the symbol's style as the dash pattern index, with the same width
                ' factor of 2.5.
                SetPen(Symbol.Color, Symbol.Style, Symbol.Size * 2.5)
                mvarLienzo.DrawLines(hPen, p)
                If NumPartes > 1 Then
                    For i = 0 To NumPartes - 2
                        If i = NumPartes - 1 Then
                            b = NumPuntos - 1
                        Else
                            b = Partes(i + 1) - 1
                        End If
                        NumPuntosParte = b - (Partes(i)) + 1
                        'Buscamos la cola de la línea
                        ReDim p(NumPuntosParte - 1)
                        c = 0
                        For i2 As Integer = Partes(i) To b
                            p(c).X = CInt((XP(i2) - X0) * FEscalax)
                            p(c).Y = CInt((Y0 - YP(i2)) * FEscalay)
                            c = c + 1
                        Next i2
                        mvarLienzo.DrawLines(hPen, p)
                    Next i
                End If
            Else
                ' A point symbol is centred on its first coordinate, converted to canvas units and
                ' rounded to whole units.
                X = (XP(0) - X0) * FEscalax 'x
                Y = (Y0 - YP(0)) * FEscalay 'y

                If Not Symbol.Custom Is Nothing Then
                    If TypeOf Symbol.Custom Is Bitmap Then
                        mvarLienzo.DrawImage(CType(Symbol.Custom, Bitmap), X, Y)
                    End If
                End If

                ' Style 4 draws a single character of the symbol's font, chosen by CharacterIndex
                ' and centred on the point. Its height is the symbol size times 3.52778, the same
                ' points conversion that DrawTextXY applies, and the centred alignment stays in
                ' hStringFormat afterwards.
                If Symbol.Style = 4 Then
                    SetFont(Symbol.Font.Name, 0, -3.52778 * Symbol.Size, 0, False, False, False, 0, 1)

                    hStringFormat.LineAlignment = Drawing.StringAlignment.Center
                    hStringFormat.Alignment = Drawing.StringAlignment.Center
                    SetTextColor(Symbol.Color)
                    SetBkMode(True)
                    mvarLienzo.DrawString(Convert.ToChar(Symbol.CharacterIndex), hFont, hTextBrush, X, Y, hStringFormat)
                Else
                    SetPen(Symbol.Color, 0, 1)
                    SetBrush(Symbol.Color, 0)
                    Dim alt As Integer
                    Dim puntos(5) As System.Drawing.Point

                    ' Symbol.Size es diámetro
                    alt = (Symbol.Size / 2)
                    If alt = 0 Then alt = 1 '//*** Criterio Atlas Nacional de España ****//
                    'El ancho viene dado
                    Select Case Symbol.Style 'Tamanho.
                        Case 1  'cuadrado
                            ' A square with sides of 2 * alt, filled with the symbol colour at
                            ' alpha 200 and outlined with a 1-unit pen.
                            DrawRectangle(X - alt, Y - alt, X + alt, Y + alt)
                        Case 2  'triángulo
                            ' An upward-pointing equilateral triangle with its vertices alt from
                            ' the centre: the top vertex is at Y - alt, the base at Y + alt / 2,
                            ' and the half-width is alt * sqrt(3) / 2, about 3.46 for alt 4. The
                            ' fourth point repeats the first.
                            Dim t As Single = (alt * System.Math.Sqrt(3)) / 2
                            puntos(0).X = X
                            puntos(0).Y = Y - alt
                            puntos(1).X = X + t
                            puntos(1).Y = Y + (alt / 2)
                            puntos(2).X = X - t
                            puntos(2).Y = Y + (alt / 2)
                            puntos(3).X = puntos(0).X
                            puntos(3).Y = puntos(0).Y
                            mvarLienzo.FillPolygon(hBrush, puntos)
                        Case 3  'Aspa
                            mvarLienzo.DrawLine(hPen, X, Y - alt, X, Y + alt)
                            mvarLienzo.DrawLine(hPen, X - alt, Y, X + alt, Y)
                        Case 4  'texto
                        Case Else   'circulo
                            ' A circle with a diameter of Symbol.Size, whose top-left corner is
                            ' offset from the centre by the rounded alt.
                            mvarLienzo.FillEllipse(hBrush, X - alt, Y - alt, Symbol.Size, Symbol.Size)
                    End Select
                End If
            End If
        Catch ex As Exception
            ' Overflow, which converting distant map points to Integer canvas units can raise, is
            ' ignored without a message; every other error is reported.
            If ex.GetType.ToString <> "System.OverflowException" Then
                ShowError("objPrinterNET.DrawShapeXY", ex, True)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Copies the point coordinates into Double arrays with two spare slots and draws them through
    ''' DrawShapeXY, so they are treated as map coordinates and pass through the same X0, Y0 and
    ''' scale conversion.
    ''' </summary>
    Friend Overridable Sub DrawShapePoints(ByVal TipoShape As Integer, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes() As Integer, ByVal P() As Point, ByVal Symbol As Symbol)
        Try
            Dim X() As Double
            Dim Y() As Double
            Dim i As Integer

            ReDim X(NumPuntos + 1)
            ReDim Y(NumPuntos + 1)
            For i = 0 To NumPuntos - 1
                X(i) = P(i).X
                Y(i) = P(i).Y
            Next
            DrawShapeXY(TipoShape, NumPartes, NumPuntos, Partes, X, Y, Symbol)
        Catch ex As Exception
            ShowError("objPrinterNET.DrawShapePoints" & ex.Message & ".(TipoShape:" & TipoShape & ", NumPartes:" & NumPartes & ", NumPuntos" & NumPuntos & ")" & ex.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks a shape object into the part and coordinate arrays that DrawShapeXY expects.
    ''' Polygons and lines go through PoliCreate2, and rectangles are first turned into a polygon by
    ''' ExtentAsPolygon. Multipoints use only their first point, and anything else is treated as a
    ''' single point; a Nothing shape draws nothing.
    ''' </summary>
    Public Overridable Sub DrawShape(ByVal shape As Object, ByVal Symbol As Symbol)
        Dim TipoDeObjeto As ShapeTypeConstants
        Try
            If shape Is Nothing Then Exit Sub
            TipoDeObjeto = shape.ShapeType
            Dim NumPartes As Integer, i, NumPuntos As Integer
            Dim Partes(10) As Integer
            Dim X(100), Y(100) As Double
            If TipoDeObjeto = ShapeTypeConstants.moShapeTypePolygon Or TipoDeObjeto = ShapeTypeConstants.moShapeTypeLine Then
                PoliCreate2(shape, NumPartes, NumPuntos, Partes, X, Y)
            ElseIf TipoDeObjeto = ShapeTypeConstants.moShapeTypeRectangle Then
                Dim poli As Polygon = ExtentAsPolygon(shape)
                PoliCreate2(poli, NumPartes, NumPuntos, Partes, X, Y)
            Else
                NumPuntos = 1
                Dim p As Point
                If TipoDeObjeto = ShapeTypeConstants.moShapeTypeMultipoint Then
                    p = shape.Item(0)
                    ' A multipoint is not of the point type, so DrawShapeXY would reject it
                    ' without at least one part.
                    NumPartes = 1
                Else
                    p = shape
                End If
                X(0) = p.X
                Y(0) = p.Y
            End If
            DrawShapeXY(TipoDeObjeto, NumPartes, NumPuntos, Partes, X, Y, Symbol)
        Catch ex As Exception
            ShowError("DrawShape", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a label anchored on the first segment of a line. The segment's direction sets the
    ''' angle, the symbol's horizontal alignment picks the segment's start, end or midpoint as
    ''' anchor, and the font is built in world units from the symbol's point size. With a single
    ''' point, XP and YP must still have a second slot, which is overwritten with the first point.
    ''' </summary>
    Public Overridable Sub DrawTextXY(ByVal Text As String, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes() As Integer, ByVal XP() As Double, ByVal YP() As Double, ByVal Symbol As TextSymbol)


        Try
            If Symbol Is Nothing Then Exit Sub

            Dim lf As LOGFONT
            Dim AnguloTexto As Integer

            ' The angle is in tenths of a degree. From (0, 0) to (10, 10), Atan(1) gives 450; from
            ' (10, 0) to (0, 10), the -450 has 1800 added to make 1350, so the text runs in the
            ' segment's direction. A vertical segment gives 900 going up or -900 going down.
            If NumPuntos > 1 Then
                'Calculamos el ángulo del texto
                If XP(1) = XP(0) Then
                    If YP(1) > YP(0) Then
                        AnguloTexto = 900
                    Else
                        AnguloTexto = -900
                    End If
                Else
                    AnguloTexto = 1800 * Math.Atan((YP(1) - YP(0)) / (XP(1) - XP(0))) / 3.141592654
                End If
                If XP(1) < XP(0) Then
                    AnguloTexto = AnguloTexto + 1800
                End If
                lf.lfEscapement = AnguloTexto
            Else
                XP(1) = XP(0)
                YP(1) = YP(0)
                lf.lfEscapement = 0
            End If

            lf.lfFaceName = RTrim(Symbol.Font.Name) & Chr(0)
            ' For example, a 10-point font gives -35.2778, stored as -35, so the font that is
            ' drawn is 35 world units high.
            lf.lfHeight = -3.52778 * Symbol.Font.Size 'Conversión de puntos a mm
            lf.lfWidth = 0

            If Symbol.Font.Bold = True Then    'BOLD
                lf.lfWeight = 700
            Else
                lf.lfWeight = 0
            End If
            If Symbol.Font.Italic = True Then    'ITALIC
                lf.lfItalic = 1
            End If
            If Symbol.Font.Underline = True Then    'UNDERLINE
                lf.lfUnderline = 1
            End If
            ' set CHARSET and QUALITY

            lf.lfOrientation = 0
            lf.lfCharSet = 1
            lf.lfClipPrecision = 0
            lf.lfOutPrecision = OUT_TT_ONLY_PRECIS
            lf.lfQuality = 0

            '-----------------------------------------------------------------------------
            'Creamos el objeto font (copia del symbol)
            '-----------------------------------------------------------------------------

            Dim hFont As System.Drawing.Font
            ' Mono's Font.FromLogFont takes only its own LOGFONT, so the same font is built from
            ' the fields: -lfHeight world units of character height, in the symbol's style.
            hFont = New System.Drawing.Font(Symbol.Font.FontFamily, -lf.lfHeight, Symbol.Font.Style, GraphicsUnit.World)
            Dim StringAlignmentH As String
            Dim StringAlignmentV As String
            Dim X, Y As Integer

            ' Left or unknown alignment anchors on the first point, right alignment on the second
            ' and centre alignment on the midpoint, each converted to canvas units in the same way
            ' as shape points.
            Select Case Symbol.horizontalalignment
                Case AlignmentConstants.moAlignLeft
                    StringAlignmentH = "I"
                    X = (XP(0) - X0) * FEscalax
                    Y = (Y0 - YP(0)) * FEscalay
                Case AlignmentConstants.moAlignRight
                    StringAlignmentH = "D"
                    X = (XP(1) - X0) * FEscalax
                    Y = (Y0 - YP(1)) * FEscalay
                Case AlignmentConstants.moAlignCenter
                    StringAlignmentH = "C"
                    X = ((XP(0) + XP(1)) / 2 - X0) * FEscalax
                    Y = (Y0 - ((YP(0) + YP(1)) / 2)) * FEscalay
                Case Else
                    StringAlignmentH = "I"
                    X = (XP(0) - X0) * FEscalax
                    Y = (Y0 - YP(0)) * FEscalay
            End Select
            ' Posición del rótulo con respecto a la línea
            Select Case Symbol.verticalalignment
                Case AlignmentConstants.moAlignTop
                    StringAlignmentV = "T"
                Case AlignmentConstants.moAlignBottom
                    StringAlignmentV = "B"
                Case AlignmentConstants.moAlignBaseline
                    StringAlignmentV = "C"
                Case Else
                    StringAlignmentV = "C"
            End Select
            SetTextAlign(StringAlignmentH, StringAlignmentV)
            SetTextColor(Symbol.Color)
            ' Rotation works as in DrawTexto, but uses this label's own angle instead of
            ' hAnguloRotulo and a local font that is disposed afterwards, so the class font and
            ' stored angle are left untouched.
            If AnguloTexto = 0 Then
                mvarLienzo.DrawString(Text, hFont, hTextBrush, X, Y, hStringFormat)
            Else
                ' Save the graphics state.
                Dim gsave As Drawing2D.GraphicsState = mvarLienzo.Save()
                ' Translate the coordinate system to the text point.
                mvarLienzo.TranslateTransform(X, Y)
                ' Rotate the coordinate system by the text angle.
                mvarLienzo.RotateTransform(-AnguloTexto / 10)
                mvarLienzo.DrawString(Text, hFont, hTextBrush, 0, 0, hStringFormat)
                ' Reset the graphics state.
                mvarLienzo.Restore(gsave)
            End If

            hFont.Dispose()


            Exit Sub
        Catch ex As Exception
            ShowError("objPrinterNET.DrawTextXY", ex, True)
        End Try


    End Sub

    ''' <summary>
    ''' Removes every clip from the canvas, including any clip that existed before
    ''' ComienzoDibujoMapa.
    ''' </summary>
    Public Overridable Sub FinDibujoMapa()
        Try
            mvarLienzo.ResetClip()
        Catch ex As Exception
            ShowError("objPrinterNET.FinDibujoMapa", ex)
        End Try

    End Sub

    ''' <summary>
    ''' When either dimension is 0, the bitmap is drawn at its natural size, which DrawImage derives
    ''' from the bitmap's resolution; otherwise it is stretched into Ancho by Alto.
    ''' </summary>
    Public Overridable Sub DrawBMP(ByVal FicheroBMP As Bitmap, ByVal X As Integer, ByVal y As Integer, Optional ByVal Ancho As Integer = 0, Optional ByVal Alto As Integer = 0)
        If Ancho = 0 Or Alto = 0 Then
            mvarLienzo.DrawImage(CType(FicheroBMP, Bitmap), X, y)
        Else
            mvarLienzo.DrawImage(CType(FicheroBMP, Bitmap), X, y, Ancho, Alto)
        End If
    End Sub

    ''' <summary>
    ''' Loads an image file, draws it at (X, Y) either at natural size or stretched so its pixel
    ''' bounds fill Ancho by Alto, and then disposes it; a load failure goes to ShowError.
    ''' </summary>
    Public Overridable Sub DrawEnhMetafile(ByVal FileName As String, ByVal X As Integer, ByVal Y As Integer, Optional ByVal Ancho As Integer = 0, Optional ByVal Alto As Integer = 0)
        Try
            Dim i_emf As Image
            i_emf = System.Drawing.Image.FromFile(FileName)
            Dim rect As System.Drawing.Rectangle
            With i_emf.GetBounds(GraphicsUnit.Pixel)
                ' Bounds seems to include white space around the image.
                rect = New System.Drawing.Rectangle(.X, .Y, .Width, .Height)
            End With
            If Ancho = 0 Or Alto = 0 Then
                mvarLienzo.DrawImage(i_emf, X, Y)
            Else
                mvarLienzo.DrawImage(i_emf, New System.Drawing.Rectangle(X, Y, Ancho, Alto), rect, GraphicsUnit.Pixel)
            End If
            i_emf.Dispose()
        Catch ex As Exception
            ShowError("DrawEnhMetafile", ex, True)
        End Try
    End Sub


#Region "APIS 32 BITS"

    ''' <summary>
    ''' Built only from MoveTo and LineTo, so it strokes with hPen and the current brush never fills
    ''' it. The pen position ends at the last vertex.
    ''' </summary>
    Private Sub Polygon(ByVal lpPoint() As Drawing.Point, ByVal nCount As Integer, Optional ByVal PosicionInicial As Integer = 0)
        Dim c As String
        Dim i As Integer
        Try
            c = ""
            MoveTo(lpPoint(i).X, lpPoint(i).Y)
            ' The loop draws nCount - 1 edges to points from PosicionInicial + 1 onward, so
            ' closing an outline needs the first point repeated as the last, as Dibuja_Norte and
            ' Dibuja_Norte2 do.
            For i = PosicionInicial + 1 To PosicionInicial + nCount - 1
                LineTo(lpPoint(i).X, lpPoint(i).Y)

            Next i

        Catch ex As Exception
            ShowError("Polygon", ex, True)
        End Try
    End Sub
#End Region

#End Region
#Region "Dispose"
    '----------------------------------------------------------------
    'GESTION DE DESTRUCTORES
    'IMPLEMENT IDISPOSABLE
    '----------------------------------------------------------------
    Public Sub New()
        ' These defaults let drawing start before any setter runs: a black pen, a white brush (so
        ' DrawRectangle fills white until SetBrush is called) and black text.
        Try
            hPen = Pens.Black
            hBrush = Brushes.White
            hTextBrush = Brushes.Black
        Catch ex As Exception
            ShowError("objPrinterNET.New")
        End Try
    End Sub

    ''' <summary>
    ''' Releases only the working page image; the canvas, pens, brushes and fonts are not disposed
    ''' here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dispose(False)
        Catch ex As Exception
            ShowError("objPrinterNET.Dispose")
        End Try
    End Sub

    ''' <summary>
    ''' Errors are reported only when the call does not come from a finalizer; the public Dispose
    ''' always passes False.
    ''' </summary>
    Private Sub Dispose(ByVal vieneFinalize As Boolean)
        Try
            If Not (WorkEMF Is Nothing) Then WorkEMF.Dispose()
        Catch ex As Exception
            If Not vieneFinalize Then
                ShowError("objPrinterNET.Dispose")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the collection object itself, which holds each page file name added since StartDoc;
    ''' it is Nothing until a preview document has started.
    ''' </summary>
    Public ReadOnly Property ColPaginas() As Collection
        Get
            ColPaginas = ColEMF
        End Get
    End Property
#End Region
End Class
