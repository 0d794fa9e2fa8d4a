' Holds a 2D affine transform X' = AX*x + BX*y + cx, Y' = AY*x + BY*y + cy, which starts as the
' identity, and applies it forwards or backwards to points and shapes. Transform and the inline
' formulas in the shape methods map forwards, while iTransform and ToMap solve the 2x2 linear
' system to map back. iHelmert builds the inverse coefficients by sampling iTransform. Merge
' composes two transforms, and the es* predicates classify the coefficients within a 1e-7
' tolerance. ShapeMove and iShapeMove pick a branch by the runtime type of the shape and pass
' polygons to PoliMove and iPolyMove, which close each ring.
Option Strict Off
Option Explicit On

Imports CatObjects

Public Class Helmert
    ''' <summary>
    ''' The six coefficients are public and read directly by Merge, CopyHelmert and every mapping
    ''' method, so changing one changes all later results.
    ''' </summary>
    Public AX As Double
    Public BX As Double
    Public cx As Double
    Public AY As Double
    Public BY As Double
    Public cy As Double

    ''' <summary>
    ''' The result applies this transform first and otroHelmert second: substituting this X' and Y'
    ''' into otroHelmert's formulas gives the x coefficient oAX*AX + oBX*AY, and likewise for the
    ''' other terms.
    ''' </summary>
    Public Function Merge(ByRef otroHelmert As Helmert) As Helmert
        Dim Res As New Helmert

        Res.AX = otroHelmert.AX * AX + otroHelmert.BX * AY
        Res.BX = otroHelmert.AX * BX + otroHelmert.BX * BY
        Res.cx = otroHelmert.AX * cx + otroHelmert.BX * cy + otroHelmert.cx

        Res.AY = otroHelmert.AY * AX + otroHelmert.BY * AY
        Res.BY = otroHelmert.AY * BX + otroHelmert.BY * BY
        Res.cy = otroHelmert.AY * cx + otroHelmert.BY * cy + otroHelmert.cy

        Return Res
    End Function

    ''' <summary>
    ''' Because the inverse of an affine map is affine, three images are enough: the image of (0,0)
    ''' gives the offsets, and the images of (1,0) and (0,1) minus that offset give the linear
    ''' coefficients.
    ''' </summary>
    Public Function iHelmert() As Helmert
        Dim Res As New Helmert
        Dim p1 As New Point
        Dim p2 As New Point

        p2.X = 0
        p2.Y = 0
        p1 = iTransform(p2)
        Res.cx = p1.X
        Res.cy = p1.Y

        ' p2.Y is still 0 from the first sample, so this samples (1,0).
        p2.X = 1
        p1 = iTransform(p2)
        Res.AX = p1.X - Res.cx
        Res.AY = p1.Y - Res.cy

        p2.X = 0
        p2.Y = 1
        p1 = iTransform(p2)
        Res.BX = p1.X - Res.cx
        Res.BY = p1.Y - Res.cy

        iHelmert = Res
    End Function

    Public Sub CopyHelmert(ByRef otroHelmert As Helmert)
        AX = otroHelmert.AX
        BX = otroHelmert.BX
        cx = otroHelmert.cx
        AY = otroHelmert.AY
        BY = otroHelmert.BY
        cy = otroHelmert.cy
    End Sub


    ''' <summary>
    ''' Xo and Yo are fixed at 0, so cx and cy reduce to Traslacion.X and Traslacion.Y. Giro is in
    ''' radians for Math.Cos and Math.Sin. For example, Giro=0 and Escala=2 give AX=BY=2 and
    ''' BX=AY=0.
    ''' </summary>
    Public Function SetTraslacionGiroEscala(ByRef Traslacion As Drawing.Point, ByVal Giro As Double, ByVal Escala As Double)
        Dim Xo As Double = 0
        Dim Yo As Double = 0
        Dim cosGiro As Double
        Dim senGiro As Double

        cosGiro = Math.Cos(Giro)
        senGiro = Math.Sin(Giro)

        AX = cosGiro * Escala
        BX = senGiro * Escala
        cx = Traslacion.X - cosGiro * Escala * Xo - senGiro * Escala * Yo

        ' With AY = -sin and BX = +sin, a positive Giro turns the point clockwise in a Y-up
        ' system.
        AY = -senGiro * Escala
        BY = cosGiro * Escala
        cy = Traslacion.Y + senGiro * Escala * Xo - cosGiro * Escala * Yo

    End Function

    ''' <summary>
    ''' Forward mapping. For example, AX=BY=2, BX=AY=0, cx=10, cy=5 maps (2,2) to (14,9).
    ''' </summary>
    Public Function Transform(ByRef Punto As Point) As Point
        Dim Resultado As New Point

        Resultado.X = AX * Punto.X + BX * Punto.Y + cx
        Resultado.Y = AY * Punto.X + BY * Punto.Y + cy

        Transform = Resultado

    End Function

    ''' <summary>
    ''' Inverts Transform by elimination. Multiplying X' by AY and Y' by AX and subtracting cancels
    ''' x, which isolates y over the determinant BX*AY - AX*BY. Then x comes from the X' equation.
    ''' Using the Transform example, (14,9) gives y = (0-18-0+10)/(0-4) = 2 and x = (14-0-10)/2 = 2.
    ''' </summary>
    Public Function iTransform(ByRef Punto As Point) As Point
        Dim Resultado As New Point


        ' The general formula divides by AX, so an exact zero takes this path. Here X' depends
        ' only on y, and x is solved from the Y' equation. A computed cosine of a right angle is
        ' seldom exactly zero, so it usually takes the other branch.
        If AX = 0 Then
            Resultado.Y = (Punto.X - cx) / BX
            Resultado.X = (Punto.Y - BY * Resultado.Y - cy) / AY
        Else
            Resultado.Y = (AY * Punto.X - AX * Punto.Y - AY * cx + AX * cy) / (BX * AY - AX * BY)
            Resultado.X = (Punto.X - BX * Resultado.Y - cx) / AX
        End If
        iTransform = Resultado

    End Function

    ''' <summary>
    ''' Applies the same inverse as iTransform to integer input coordinates. If an error is raised,
    ''' ShowError runs and the function returns Nothing.
    ''' </summary>
    Public Function ToMap(ByRef X As Integer, ByRef Y As Integer) As Point
        On Error GoTo LbError

        Dim A As New Point

        If AX = 0 Then
            A.Y = (X - cx) / BX
            A.X = (Y - BY * A.Y - cy) / AY
        Else
            A.Y = (AY * X - AX * Y - AY * cx + AX * cy) / (BX * AY - AX * BY)
            A.X = (X - BX * A.Y - cx) / AX
        End If

        ToMap = A
        Exit Function

LbError:
        ShowError("Helmert.ToMap", Nothing, False)
        Exit Function
    End Function

    ''' <summary>
    ''' Shows the coefficients in a dialog. Choosing OK on the "copy to clipboard?" prompt puts them
    ''' on the clipboard as well.
    ''' </summary>
    Public Sub display()
        If MessageBox.Show("Helmert:" + Environment.NewLine _
            + ".ax = " + CStr(AX) + Environment.NewLine _
            + ".bx = " + CStr(BX) + Environment.NewLine _
            + ".cx = " + CStr(cx) + Environment.NewLine _
            + ".ay = " + CStr(AY) + Environment.NewLine _
            + ".by = " + CStr(BY) + Environment.NewLine _
            + ".cy = " + CStr(cy) + Environment.NewLine _
            + "¿Desea copiarlo al portapapeles?", "", MessageBoxButtons.OKCancel) = DialogResult.OK _
            Then
            CopyClipboard()
        End If
    End Sub

    Public Sub CopyClipboard()
        Dim CliP As String

        ' Builds a tab-separated table with a CAMPO/VALOR/MUN header and one row per coefficient.
        ' The rows fill only the first two columns. CStr formats the numbers with the current
        ' culture.
        CliP = "CAMPO" & Convert.ToChar(9) & "VALOR" & Convert.ToChar(9) & "MUN" & Environment.NewLine
        CliP = CliP & "HAX" & Convert.ToChar(9) & CStr(AX) & Environment.NewLine
        CliP = CliP & "HBX" & Convert.ToChar(9) & CStr(BX) & Environment.NewLine
        CliP = CliP & "HCX" & Convert.ToChar(9) & CStr(cx) & Environment.NewLine
        CliP = CliP & "HAY" & Convert.ToChar(9) & CStr(AY) & Environment.NewLine
        CliP = CliP & "HBY" & Convert.ToChar(9) & CStr(BY) & Environment.NewLine
        CliP = CliP & "HCY" & Convert.ToChar(9) & CStr(cy) & Environment.NewLine
        Clipboard.Clear()
        Clipboard.SetText(CliP)
    End Sub

    ''' <summary>
    ''' The shape parameter is untyped, and Option Strict Off lets the shape.X and shape.parts calls
    ''' bind at run time. The result type depends on the branch taken.
    ''' </summary>
    Public Function ShapeMove(ByRef shape)
        On Error GoTo LbError

        Dim newShape
        Dim newPart As Points
        Dim oldPart As Points
        Dim newPoint As Point
        Dim jRecorreaPuntos As Integer
        Dim partes As Parts
        Dim item
        Dim I
        Dim punto As Point
        Dim punto1 As Point

        ' For a Points collection only item 0 is mapped, and the mapped single Point is returned.
        ' The original item is written back unchanged.
        If TypeOf shape Is Points Then
            item = shape
            I = 0
            punto = item.Item(I)
            punto1 = Transform(punto)
            item.Item(I) = punto
            Return punto1
        ElseIf TypeOf shape Is Point Then
            newPoint = New Point
            newPoint.X = AX * shape.X + BX * shape.Y + cx
            newPoint.Y = AY * shape.X + BY * shape.Y + cy
            Return newPoint
        ElseIf TypeOf shape Is Polygon Then
            Dim aux As Polygon
            aux = shape
            Dim polig As Polygon = PoliMove(aux)
            shape = aux
            Return polig
        Else
            ' Any other shape is rebuilt as a new Line with the same part structure, each point
            ' mapped forwards.
            newShape = New Line
            partes = shape.parts
            For Each oldPart In partes
                newPart = New Points
                For jRecorreaPuntos = 0 To oldPart.Count - 1
                    newPoint = New Point
                    newPoint.X = AX * oldPart(jRecorreaPuntos).X + BX * oldPart(jRecorreaPuntos).Y + cx
                    newPoint.Y = AY * oldPart(jRecorreaPuntos).X + BY * oldPart(jRecorreaPuntos).Y + cy
                    newPart.Add(newPoint)
                Next jRecorreaPuntos

                If TypeOf shape Is Polygon Then
                    newPart.Add(newPart(0))
                End If

                newShape.Parts.Add(newPart)
            Next oldPart

            Return newShape
        End If

        Exit Function

LbError:
        ' On an error the function returns Nothing after reporting.
        ShowError("Helmert.SapeMove", Nothing, False)
        Exit Function
    End Function

    ''' <summary>
    ''' Builds a new Polygon and leaves the input untouched. After mapping, a part whose first and
    ''' last points are more than 1e-5 apart gets its first point appended, so every output ring is
    ''' closed.
    ''' </summary>
    Function PoliMove(ByRef shape As Polygon) As Polygon
        On Error GoTo LbError

        Dim newShape As New Polygon
        Dim newPart As Points
        Dim oldPart As Points
        Dim newPoint As Point
        Dim oldPoint As Point

        For Each oldPart In shape.Parts
            newPart = New Points
            For Each oldPoint In oldPart
                newPoint = New Point
                newPoint.X = AX * oldPoint.X + BX * oldPoint.Y + cx
                newPoint.Y = AY * oldPoint.X + BY * oldPoint.Y + cy
                newPart.Add(newPoint)
            Next oldPoint
            If newPart(0).DistanceTo(newPart(newPart.Count - 1)) > 0.00001 Then
                newPart.Add(newPart(0))
            End If
            newShape.Parts.Add(newPart)
        Next oldPart

        Return newShape

' Unlike iPolyMove, this handler returns the unmodified input polygon instead of Nothing.
LbError:
        ShowError("Helmert.PoliMove", Nothing, False)
        Return shape
    End Function

    ''' <summary>
    ''' Mirrors ShapeMove but maps every branch through iTransform, so a degenerate transform yields
    ''' non-finite coordinates.
    ''' </summary>
    Public Function iShapeMove(ByRef shape)
        On Error GoTo LbError

        Dim newShape
        Dim newPart As Points
        Dim oldPart As Points
        Dim newPoint As Point
        Dim oldPoint As Point
        Dim jRecorreaPuntos As Integer

        Dim item
        Dim I
        Dim punto As Point
        Dim punto1 As Point

        If TypeOf shape Is Points Then
            item = shape
            I = 0
            punto = item.Item(I)
            punto1 = iTransform(punto)
            item.Item(I) = punto
            Return punto1
        ElseIf TypeOf shape Is Point Then
            oldPoint = shape
            newPoint = iTransform(oldPoint)
            shape = oldPoint
            Return newPoint
        ElseIf TypeOf shape Is Polygon Then
            Dim aux As Polygon
            aux = shape
            Dim pol As Polygon = iPolyMove(aux)
            shape = aux
            Return pol
        Else
            ' Non-point, non-polygon shapes come back as a new Line whose parts hold the
            ' inverse-mapped points.
            newShape = New Line
            For Each oldPart In shape.Parts
                newPart = New Points
                For jRecorreaPuntos = 0 To oldPart.Count - 1
                    oldPoint = oldPart.Item(jRecorreaPuntos)
                    newPoint = iTransform(oldPoint)
                    newPart.Add(newPoint)
                Next jRecorreaPuntos

                If TypeOf shape Is Polygon Then
                    newPart.Add(newPart(0))
                End If

                newShape.Parts.Add(newPart)
            Next oldPart

            Return newShape
        End If

        Exit Function

LbError:
        ShowError("Helmert.iSapeMove", Nothing, False)
        Exit Function

    End Function

    ''' <summary>
    ''' Inverse counterpart of PoliMove. It walks parts by index, from 1 to Count and reading
    ''' Parts(i-1), and closes each ring with the same 1e-5 test. On an error it returns Nothing.
    ''' </summary>
    Function iPolyMove(ByRef shape As Polygon) As Polygon
        On Error GoTo LbError

        Dim newShape As New Polygon
        Dim newPart As Points
        Dim oldPart As Points
        Dim newPoint As Point
        Dim iRecorreparts As Integer
        Dim iRecorrepuntos As Integer


        For iRecorreparts = 1 To shape.Parts.Count
            newPart = New Points
            oldPart = shape.Parts(iRecorreparts - 1)
            For iRecorrepuntos = 0 To oldPart.Count - 1
                newPoint = iTransform(oldPart(iRecorrepuntos))
                newPart.Add(newPoint)
            Next iRecorrepuntos
            If newPart(0).DistanceTo(newPart(newPart.Count - 1)) > 0.00001 Then
                newPart.Add(newPart(0))
            End If
            newShape.Parts.Add(newPart)
        Next iRecorreparts

        Return newShape

LbError:
        ShowError("Helmert.iPolyMove", Nothing, False)
        Exit Function

    End Function

    ''' <summary>
    ''' Starts as the identity, so Transform returns the input coordinates until the coefficients
    ''' are set.
    ''' </summary>
    Public Sub New()
        AX = 1
        BX = 0
        cx = 0
        AY = 0
        BY = 1
        cy = 0
    End Sub

    ''' <summary>
    ''' Equal when the values differ by less than 1e-7. Otherwise the function falls off its end and
    ''' returns the default False.
    ''' </summary>
    Private Function SonIguales(a As Double, b As Double) As Boolean
        If Math.Abs(a - b) < 0.0000001 Then Return True

    End Function

    ''' <summary>
    ''' True only for the identity: unit diagonal, zero cross terms and zero offsets. The error
    ''' handler also leaves the default False.
    ''' </summary>
    Public Function esUnitario() As Boolean
        Try

            If SonIguales(AX, 1) = False Then Return False
            If SonIguales(BX, 0) = False Then Return False
            If SonIguales(cx, 0) = False Then Return False
            If SonIguales(AY, 0) = False Then Return False
            If SonIguales(BY, 1) = False Then Return False
            If SonIguales(cy, 0) = False Then Return False
            Return True

        Catch ex As Exception
            ShowError("esUnitario", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Checks only the linear part, so any cx and cy pass.
    ''' </summary>
    Public Function esTraslacion() As Boolean
        Try

            If SonIguales(AX, 1) = False Then Return False
            If SonIguales(BX, 0) = False Then Return False
            If SonIguales(AY, 0) = False Then Return False
            If SonIguales(BY, 1) = False Then Return False
            Return True

        Catch ex As Exception
            ShowError("esTraslacion", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' AX=BY and BX=-AY describe a rotation with uniform scale, and requiring sqrt(AX^2+AY^2)=1
    ''' forces the scale to 1. For example, SetTraslacionGiroEscala with Escala=2 fails here but
    ''' passes esHelmert.
    ''' </summary>
    Public Function esTraslacionYGiro() As Boolean
        Try
            If SonIguales(AX, BY) = False Then Return False
            If SonIguales(BX, -AY) = False Then Return False
            If SonIguales(Math.Sqrt(AX * AX + AY * AY), 1) = False Then Return False
            Return True

        Catch ex As Exception
            ShowError("esTraslacionYGiro", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Accepts any rotation with uniform scale and translation, whatever the scale. Mirror
    ''' transforms such as AX=1, BY=-1 fail the first test.
    ''' </summary>
    Public Function esHelmert() As Boolean
        Try

            If SonIguales(AX, BY) = False Then Return False
            If SonIguales(BX, -AY) = False Then Return False
            Return True

        Catch ex As Exception
            ShowError("esHelmert", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Compares two transforms over a rectangle by mapping its corners through both and returning
    ''' False at the first corner whose displacement exceeds Tolerancia. The difference of two
    ''' affine maps is affine and its length is convex, so the largest gap inside the rectangle
    ''' occurs at a corner.
    ''' </summary>
    Public Function HelmertIgual(OtroHelmert As Helmert, Extension As Rectangle, Tolerancia As Double) As Boolean

        Try
            ' PuntoBase is changed one coordinate at a time and added after each change, tracing
            ' the corners from Left/Bottom round to Left/Bottom again. The repeated fifth point
            ' adds no new check.
            Dim Poligono As New Points()
            Dim PuntoBase As New Point
            PuntoBase.X = Extension.Left
            PuntoBase.Y = Extension.Bottom
            Poligono.Add(PuntoBase)
            PuntoBase.Y = Extension.Top
            Poligono.Add(PuntoBase)
            PuntoBase.X = Extension.Right
            Poligono.Add(PuntoBase)
            PuntoBase.Y = Extension.Bottom
            Poligono.Add(PuntoBase)
            PuntoBase.X = Extension.Left
            Poligono.Add(PuntoBase)

            For Each Punto As Point In Poligono
                Dim PuntoActualH1 As Point = Transform(Punto)
                Dim PuntoDatum As Point = OtroHelmert.Transform(Punto)

                'Si nos fiamos de las diferencias de coordenadas: PuntoDatum.X - PuntoActualH1.X , PuntoDatum.Y - PuntoActualH1.Y 
                ' El error en ambos casos a lo sumo es del mismo orden de magnitud que el de cada H, ya que si ahi una diferencia 
                'mucha entre los dos helmerts, entonces el punto cuya diferencia sirve para medir esta entre los dos sistemas por debajo, 
                'pues uno de los dos sistemas CO esta mal
                'si las diferencias estan muy por debajo de la diferencia real entre los helmerts, entonces vemos que es al revés
                ' y es el otro punto quien nos garantiza mejor que diferencia se detecta.

                Dim DXm As Double = PuntoDatum.X - PuntoActualH1.X
                Dim DYm As Double = PuntoDatum.Y - PuntoActualH1.Y

                ' Euclidean distance between the two images of the same corner. For example,
                ' offsets of 3 and 4 give 5, which fails a tolerance of 4.
                Dim ErrorEn As Double = Math.Sqrt(DXm * DXm + DYm * DYm)
                If ErrorEn > Tolerancia Then Return False
            Next

            Return True
        Catch ex As Exception
            ' After an exception the function reports it and returns the default False.
            ShowError("HelmertIgual", ex, True)
        End Try



    End Function

End Class
