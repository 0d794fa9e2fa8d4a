' Converts a polyline, polygon, point or multipoint into screen coordinates with a Helmert affine
' transform, and draws it through either GDI+ or GDI handle calls. Create must run first. It fills
' points as one flat array with the parts stored back to back, and fills numPoints with the vertex
' count of each part. display and both Draw overloads walk the parts by adding up those counts to
' find where each one starts. Each part is stroked by a DrawLine overload with the stored border
' colour and width, and errors come back as -2998 or go to ShowError.
Option Strict Off
Option Explicit On 
Imports System.Drawing
Public Class iShape
    '*********************************************************************************
    ' Este objeto es una entidad gráfica obtenida a partir de una polyline
    ' o una polygon, con lo que es el equivalente a una línea o un polígono.
    ' No tiene asociado ningún atributo de base de datos.
    '*********************************************************************************
    Private Tipo As Integer 'puede ser 22 o 23 (línea o polígono)
    'PROPIEDADES DEL SHAPE
    Private cBorde As Integer 'color de la línea
    Private cStyle As Integer 'estilo
    Private cWidth As Integer 'grosor
    Private cfillmode As Integer 'rellenar polígonos
    Private cRelleno As Integer 'color
    'coordenadas de los puntos
    Private numParts As Integer
    Private numPoints() As Integer
    Private points() As Point
    ''' <summary>
    ''' Returns 0 on success and -2998 if any runtime error is raised. Each vertex (x, y) becomes
    ''' (AX*x + BX*y + cx, AY*x + BY*y + cy).
    ''' </summary>
    Friend Function Create(ByVal shape As Object, ByVal Helmert As Helmert, _
            ByVal ncBorde As Integer, ByVal ncStyle As Integer, ByVal ncWidth As Integer, _
            Optional ByVal ncfillmode As Integer = 10, Optional ByVal ncRelleno As Integer = 0) As Integer
        'debe recibir una Polyline o un Polygon y el Helmert de transformación
        'propiedades del shape
        On Error GoTo L0
        ' Any shape that is not a Polygon, including points, is tagged as a line, so the closing
        ' and fill rules below apply only to polygons.
        If TypeOf shape Is Polygon Then Tipo = ShapeTypeConstants.moShapeTypePolygon Else Tipo = ShapeTypeConstants.moShapeTypeLine
        'Comportamiento para atributos gráficos
        cBorde = ncBorde
        cStyle = ncStyle
        cWidth = ncWidth
        cfillmode = ncfillmode
        cRelleno = ncRelleno
        Dim pts As Points
        Dim pt As Point
        Dim ip, wnPoints As Integer
        Dim X, Y As Double
        'datos de las partes y sus puntos
        Dim iparte As Integer
        Dim x0, y0, x1, y1 As Integer
        Dim npi, npw, ce As Integer
        Dim newpoint As Point
        '******************************FIN DE LA DECLARACIÓN DE VARIABLES
        If shape.ShapeType = ShapeTypeConstants.moShapeTypePoint Or _
               shape.ShapeType = ShapeTypeConstants.moShapeTypeMultipoint Then
            If shape.ShapeType = ShapeTypeConstants.moShapeTypePoint Then
                pt = shape
            Else
                pt = shape.Item(0)
            End If
            ' A point or multipoint is stored as one part of two identical vertices, so it draws
            ' as a zero-length segment. A multipoint keeps only its first point.
            ip = 2
            numParts = 1
            ReDim numPoints(numParts)
            ReDim points(ip)
            numPoints(0) = 2
            newpoint = New Point
            points(0) = newpoint
            points(0).X = Helmert.AX * pt.X + Helmert.BX * pt.Y + Helmert.cx
            points(0).Y = Helmert.AY * pt.X + Helmert.BY * pt.Y + Helmert.cy
            'el ultimo punto (tipo PolyLine)
            points(1) = newpoint
            points(1).X = points(0).X
            points(1).Y = points(0).Y
            Return 0
        End If
        'RECORRER PARTES Y PUNTOS
        ip = 0
        'obtener número total de puntos y de partes
        numParts = 0
        ' First pass only counts the parts and the total number of vertices, so both arrays can be
        ' sized before any copying.
        For iparte = 0 To shape.parts.count - 1
            pts = shape.parts(iparte)
            numParts = numParts + 1
            ip = ip + pts.Count
        Next iparte
        ' ReDim gives upper bounds, so each array has one spare slot beyond the counted total.
        ReDim numPoints(numParts) 'maximo posible
        ReDim points(ip)
        x0 = 0
        npw = 0
        ' x0 is the next free slot in points, npi is the first slot of the current part and ce
        ' counts the vertices written for that part.
        For iparte = 0 To shape.parts.count - 1
            pts = shape.parts(iparte)
            npi = x0
            npw = npw + 1
            ce = 0
            For Each pt In pts
                X = pt.X
                Y = pt.Y
                points(x0) = New Point
                points(x0).X = Helmert.AX * X + Helmert.BX * Y + Helmert.cx
                points(x0).Y = Helmert.AY * X + Helmert.BY * Y + Helmert.cy
                x0 = x0 + 1
                ce = ce + 1
            Next

            'set last point of the polygons
            If Tipo = ShapeTypeConstants.moShapeTypePolygon Then
                ' An open polygon ring is closed by appending a copy of its first vertex and
                ' growing the array by one. For example, an open ring of 4 vertices is stored as 5
                ' vertices with numPoints = 5.
                If points(x0 - 1).X <> points(npi).X Or points(x0 - 1).Y <> points(npi).Y Then
                    ip = ip + 1
                    ce = ce + 1
                    ReDim Preserve points(ip)
                    points(x0) = New Point
                    points(x0).X = points(npi).X
                    points(x0).Y = points(npi).Y
                    x0 = x0 + 1
                End If
            End If
            ' The stored count includes any closing vertex, so pstart in Draw stays aligned with
            ' the next part.
            numPoints(npw - 1) = ce
        Next iparte
        Return 0
L0:
        Return -2998
    End Function
    ''' <summary>
    ''' Lists every transformed vertex part by part in a message box. It needs Create to have filled
    ''' numPoints first.
    ''' </summary>
    Friend Sub display()
        'esta función solo se utiliza para verificar el objeto
        'visualizando las coordenadas de sus vértices
        On Error GoTo L0
        Dim ret As String
        Dim nl As String
        nl = Chr(13) & Chr(10)
        Dim nptos As Integer
        Dim i, j As Integer
        nptos = 0
        For i = 0 To numParts - 1
            For j = 0 To numPoints(i) - 1
                ret = ret & "X= " & points(nptos).X & "  Y= " & points(nptos).Y & nl
                nptos = nptos + 1
            Next j
        Next i
        MessageBox.Show("numero puntos   =" & nptos & nl & _
                        "Numero de partes=" & numParts & nl & _
                        "Numero puntos(0)=" & numPoints(0) & nl & ret)
        Exit Sub
L0:
        ShowError("iShape.Display", Nothing, False)
    End Sub
    Friend Sub Draw(ByRef pic As Graphics)
        'dibujar en un entorno GDI+ (System.Drawing)
        Try
            Dim p As Integer
            Dim ipart, pstart As Integer
            ' A polygon with a nonzero fill colour returns here before drawing anything on the
            ' Graphics surface.
            If cRelleno <> 0 And Tipo = ShapeTypeConstants.moShapeTypePolygon Then
                Exit Sub
            End If
            pstart = 0
            For ipart = 0 To numParts - 1
                ' The start of each part is the running total of the vertex counts of the earlier
                ' parts. For example, counts 5 and 3 give starts 0 and 5.
                If ipart > 0 Then pstart = pstart + numPoints(ipart - 1)
                DrawLine(pic, pstart, numPoints(ipart), cBorde, cStyle, cWidth)
            Next ipart
        Catch ex As Exception
            ShowError("iShape.Draw", Nothing, False)
        End Try
    End Sub
    'Drawing:
    Friend Sub Draw(ByVal whDc As Integer)
        'dibujar en un entorno de API Windows
        On Error GoTo L0
        Dim p As Integer
        Dim ipart, pstart As Integer
        ' This is the same part walk as the GDI+ overload, but without the fill-colour check, so
        ' polygons are always stroked here.
        pstart = 0
        For ipart = 0 To numParts - 1
            If ipart > 0 Then
                pstart = pstart + numPoints(ipart - 1)
            End If
            DrawLine(whDc, pstart, numPoints(ipart), cBorde, cStyle, cWidth)
        Next ipart
        Exit Sub
L0:
        ShowError("iShape.Draw", Nothing, False)
    End Sub
    ''' <summary>
    ''' Strokes vertices ptStartPoint through ptStartPoint+iPointCount-1 as consecutive segments. It
    ''' returns 0 unless an exception occurs.
    ''' </summary>
    Private Function DrawLine(ByRef gr As System.Drawing.Graphics, ByVal ptStartPoint As Integer, _
                                ByVal iPointCount As Integer, ByVal crBorde As Integer, _
                                ByVal crStyle As Integer, ByVal crWidth As Integer) As Integer
        'dibujar en un entorno Drawing
        Try
            ' With no vertices at all, the function exits and returns the default 0.
            If points.Length = 0 Then
                Exit Function
            End If
            Dim i As Integer
            Dim ax0, ay0, ax1, ay1 As Integer
            Dim hPen As Pen
            hPen = New Pen(ColorTranslator.FromOle(crBorde), crWidth)
            Using hPen
            If iPointCount = 1 Then
                ' A part with a single vertex is drawn as a circle centred on it. Its diameter
                ' comes from the cWidth field, not the crWidth argument.
                gr.DrawEllipse(hPen, CSng(points(ptStartPoint).X - (cWidth / 2)), CSng(points(ptStartPoint).Y - (cWidth / 2)), cWidth, cWidth)
            ElseIf iPointCount > 1 Then
                For i = ptStartPoint To ptStartPoint + iPointCount - 2
                    ' A segment is skipped when either endpoint falls outside the Integer range,
                    ' because CInt would overflow on it. The remaining segments are still drawn.
                    If Not (points(i).X >= Integer.MinValue And points(i).X <= Integer.MaxValue) Then Continue For
                    ax0 = CInt(points(i).X)
                    If Not (points(i).Y >= Integer.MinValue And points(i).Y <= Integer.MaxValue) Then Continue For
                    ay0 = CInt(points(i).Y)
                    If Not (points(i + 1).X >= Integer.MinValue And points(i + 1).X <= Integer.MaxValue) Then Continue For
                    ax1 = CInt(points(i + 1).X)
                    If Not (points(i + 1).Y >= Integer.MinValue And points(i + 1).Y <= Integer.MaxValue) Then Continue For
                    ay1 = CInt(points(i + 1).Y)
                    gr.DrawLine(hPen, ax0, ay0, ax1, ay1)
                Next
            End If
            End Using
        Catch ex As Exception
            DrawLine = -2998
        End Try
    End Function
    'declaraciones de API:
    Private Declare Function CreatePen Lib "gdi32" (ByVal nPenStyle As Integer, ByVal nWidth As Integer, ByVal crColor As Integer) As Integer
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As Integer) As Integer
    Private Declare Function Polyline Lib "gdi32" (ByVal hdc As Integer, ByRef lPoint As System.Drawing.Point, ByVal nCount As Integer) As Integer
    Private Declare Function Ellipse Lib "gdi32" (ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
    Private Structure POINTAPI
        Dim X As Integer
        Dim Y As Integer
    End Structure
    Private Declare Function MoveToEx Lib "gdi32" (ByVal hdc As Integer, ByVal X As Integer, ByVal Y As Integer, ByRef lpPoint As POINTAPI) As Integer
    Private Declare Function APILineTo Lib "gdi32" Alias "LineTo" (ByVal hdc As Integer, ByVal X As Integer, ByVal Y As Integer) As Integer


    ''' <summary>
    ''' This GDI version uses the same segment loop as the GDI+ overload, drawing into a device
    ''' context handle with a pen of the given style, width and colour.
    ''' </summary>
    Private Function DrawLine(ByVal hdcDevice As Integer, ByVal ptStartPoint As Integer, _
                                ByVal iPointCount As Integer, ByVal crBorde As Integer, _
                                ByVal crStyle As Integer, ByVal crWidth As Integer) As Integer
        'dibujar en un entorno de API Windows
        On Error GoTo L0
        Dim hPen As Integer
        Dim hPenOld As Integer
        Dim i As Integer
        Dim ax0, ay0, ax1, ay1 As Integer
        Dim lpPoint As POINTAPI

        ' The new pen is selected into the device context, and the handle of the pen it replaces
        ' is kept so it can be put back afterwards.
        hPen = CreatePen(crStyle, crWidth, crBorde)
        hPenOld = DrawLib.SelectObject(hdcDevice, hPen)

        If iPointCount = 1 Then
            ' The ellipse bounding box runs from the vertex minus half the width to that corner
            ' plus the width, which centres the circle on the vertex.
            Ellipse(hdcDevice, CSng(points(ptStartPoint).X - (cWidth / 2)), CSng(points(ptStartPoint).Y - (cWidth / 2)), _
                    CSng(points(ptStartPoint).X - (cWidth / 2)) + cWidth, CSng(points(ptStartPoint).Y - (cWidth / 2)) + cWidth)
        ElseIf iPointCount > 1 Then
            For i = ptStartPoint To ptStartPoint + iPointCount - 2
                If Not (points(i).X >= Integer.MinValue And points(i).X <= Integer.MaxValue) Then Continue For
                ax0 = CInt(points(i).X)
                If Not (points(i).Y >= Integer.MinValue And points(i).Y <= Integer.MaxValue) Then Continue For
                ay0 = CInt(points(i).Y)
                If Not (points(i + 1).X >= Integer.MinValue And points(i + 1).X <= Integer.MaxValue) Then Continue For
                ax1 = CInt(points(i + 1).X)
                If Not (points(i + 1).Y >= Integer.MinValue And points(i + 1).Y <= Integer.MaxValue) Then Continue For
                ay1 = CInt(points(i + 1).Y)
                ' MoveToEx sets the current position before each LineTo and writes the previous
                ' position into lpPoint, which is not read afterwards.
                MoveToEx(hdcDevice, ax0, ay0, lpPoint)
                APILineTo(hdcDevice, ax1, ay1)
            Next
        End If

        ' The old pen is restored before the new pen is deleted, so the deleted pen is no longer
        ' selected in the device context. The function returns what SelectObject gives back.
        DrawLine = DrawLib.SelectObject(hdcDevice, hPenOld)
        DeleteObject(hPen)
        Exit Function
L0:
        DrawLine = -2998
    End Function
End Class
