''' <summary>
''' Clase Helmert para tratar objetos CatObjects con Transformaciones Helmert
''' </summary>
Public Class Helmert

    ''' <summary>El miembro de datos AX de la clase Helmert </summary>
    Public AX As Double
    ''' <summary>El miembro de datos BX de la clase Helmert </summary>
    Public BX As Double
    ''' <summary>El miembro de datos cx de la clase Helmert </summary>
    Public cx As Double
    ''' <summary>El miembro de datos AY de la clase Helmert </summary>
    Public AY As Double
    ''' <summary>El miembro de datos BY de la clase Helmert </summary>
    Public BY As Double
    ''' <summary>El miembro de datos cy de la clase Helmert </summary>
    Public cy As Double

    ''' <summary>
    ''' Compone dos transformaciones Helmert
    ''' </summary>
    ''' <param name="otroHelmert">Transformación Helmert a componer</param>
    ''' <returns>Transformación resultante de la composición de Helmerts</returns>
    ''' <remarks></remarks>
    Public Function Merge(ByRef otroHelmert As Helmert) As Helmert
        Merge = New Helmert
        ' The result applies this transformation first and otroHelmert second. With this a shift
        ' cx = 10 and otroHelmert a scale AX = BY = 2, the merged cx is 2 * 10 = 20, so (0,0) goes
        ' to (20,0).
        Merge.AX = otroHelmert.AX * AX + otroHelmert.BX * AY
        Merge.BX = otroHelmert.AX * BX + otroHelmert.BX * BY
        Merge.cx = otroHelmert.AX * cx + otroHelmert.BX * cy + otroHelmert.cx
        Merge.AY = otroHelmert.AY * AX + otroHelmert.BY * AY
        Merge.BY = otroHelmert.AY * BX + otroHelmert.BY * BY
        Merge.cy = otroHelmert.AY * cx + otroHelmert.BY * cy + otroHelmert.cy
    End Function

    ''' <summary>
    ''' Calcula la transformación Helmert inversa
    ''' </summary>
    ''' <returns>Transformación Helmert inversa</returns>
    ''' <remarks></remarks>
    Public Function iHelmert() As Helmert
        iHelmert = New Helmert
        Dim nPunto As New Point
        Dim Punto As New Point
        Punto.X = 0
        Punto.Y = 0
        ' The inverse of an affine map is affine, so the images of (0,0), (1,0) and (0,1) fix it
        ' completely. The origin gives the translation and the differences give the two columns.
        nPunto = iTransform(Punto)
        iHelmert.cx = nPunto.X
        iHelmert.cy = nPunto.Y
        ' Y is still 0 from the previous step, so this is the point (1,0). The order of these
        ' assignments matters.
        Punto.X = 1
        nPunto = iTransform(Punto)
        iHelmert.AX = nPunto.X - iHelmert.cx
        iHelmert.AY = nPunto.Y - iHelmert.cy
        Punto.X = 0
        Punto.Y = 1
        nPunto = iTransform(Punto)
        iHelmert.BX = nPunto.X - iHelmert.cx
        iHelmert.BY = nPunto.Y - iHelmert.cy
    End Function

    ''' <summary>
    ''' Copia a la transformación Helmert actual los parámetros de otra transformación
    ''' </summary>
    ''' <param name="otroHelmert">Transformación origen de parámetros</param>
    ''' <remarks></remarks>
    Public Sub CopyHelmert(ByRef otroHelmert As Helmert)
        AX = otroHelmert.AX
        BX = otroHelmert.BX
        cx = otroHelmert.cx
        AY = otroHelmert.AY
        BY = otroHelmert.BY
        cy = otroHelmert.cy
    End Sub

    ''' <summary>
    ''' Calcula los parámetros Helmert a partir de traslación, giro y escala
    ''' </summary>
    ''' <param name="Traslacion">Punto de traslación</param>
    ''' <param name="Giro">Ángulo de giro</param>
    ''' <param name="Escala">Escala</param>
    ''' <remarks>El centro de giro es el punto origen  0,0</remarks>
    Public Function SetTraslacionGiroEscala(ByRef Traslacion As Point, ByVal Giro As Double, ByVal Escala As Double)
        Dim Seno As Double
        Dim Coseno As Double
        Dim X As Double
        Dim Y As Double
        X = 0
        Y = 0
        Coseno = Math.Cos(Giro)
        Seno = Math.Sin(Giro)

        ' For positive Giro, in radians, the rotation turns clockwise. Giro = pi/2, Escala = 2 and
        ' a zero Traslacion send (1,0) to (0,-2).
        AX = Coseno * Escala
        BX = Seno * Escala
        ' X and Y are always 0 here, so cx and cy reduce to Traslacion.X and Traslacion.Y and the
        ' rotation centre is the origin.
        cx = Traslacion.X - (Coseno * Escala * X) - (Seno * Escala * Y)
        AY = -(Seno * Escala)
        BY = Coseno * Escala
        cy = Traslacion.Y + (Seno * Escala * X) - (Coseno * Escala * Y)
    End Function

    ''' <summary>
    ''' Transforma un punto con la transformación Helmert actual
    ''' </summary>
    ''' <param name="Punto">Punto en el sistema de partida</param>
    ''' <returns>Punto en el sistema destino</returns>
    ''' <remarks></remarks>
    Public Function Transform(ByRef Punto As Point) As Point
        Transform = New Point
        Transform.X = AX * Punto.X + BX * Punto.Y + cx
        Transform.Y = AY * Punto.X + BY * Punto.Y + cy
    End Function

    ''' <summary>
    ''' Transforma un punto con la transformación Helmert inversa
    ''' </summary>
    ''' <param name="Punto">Punto en el sistema de destino</param>
    ''' <returns>Punto en el sistema de partida</returns>
    ''' <remarks></remarks>
    Public Function iTransform(ByRef Punto As Point) As Point
        iTransform = New Point
        ' The general route divides by AX, so when AX = 0 the value of Y comes from the first
        ' equation alone. This branch needs BX and AY to be non-zero, as in a 90 degree rotation.
        If AX = 0 Then
            iTransform.Y = (Punto.X - cx) / BX
            iTransform.X = (Punto.Y - BY * iTransform.Y - cy) / AY
        Else
            ' Solves the two equations for Y by Cramer's rule. The denominator BX*AY - AX*BY is
            ' minus the determinant, so it is zero only for a singular transformation, and then
            ' Double division gives Infinity or NaN instead of raising an error.
            iTransform.Y = (AY * Punto.X - AX * Punto.Y - AY * cx + AX * cy) / (BX * AY - AX * BY)
            iTransform.X = (Punto.X - BX * iTransform.Y - cx) / AX
        End If
    End Function

    ''' <summary>
    ''' Transforma a coordenadas del Mapa un punto en pantalla
    ''' </summary>
    ''' <param name="X">coordenada X del punto de pantalla</param>
    ''' <param name="Y">coordenada Y del punto de pantalla</param>
    ''' <returns>Punto coordenadas del Mapa</returns>
    ''' <remarks></remarks>
    Public Function ToMap(ByRef X As Integer, ByRef Y As Integer) As Point
        On Error GoTo L0
        ToMap = New Point
        ' This is the same solution as iTransform, so this transformation maps map coordinates to
        ' screen pixels and ToMap undoes it for integer pixel positions.
        If AX = 0 Then
            ToMap.Y = (X - cx) / BX
            ToMap.X = (Y - BY * ToMap.Y - cy) / AY
        Else
            ToMap.Y = (AY * X - AX * Y - AY * cx + AX * cy) / (BX * AY - AX * BY)
            ToMap.X = (X - BX * ToMap.Y - cx) / AX
        End If
        Exit Function
L0:     ShowError("Helmert.ToMap", Nothing, False)
    End Function

    ''' <summary>
    ''' Muestra los parámetros Helmert
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub display()
        ' OK copies the parameters to the clipboard. Cancel only closes the message.
        If MessageBox.Show("Helmert:" & Environment.NewLine & _
                            ".ax = " & AX & Environment.NewLine & _
                            ".bx = " & BX & Environment.NewLine & _
                            ".cx = " & cx & Environment.NewLine & _
                            ".ay = " & AY & Environment.NewLine & _
                            ".by = " & BY & Environment.NewLine & _
                            ".cy = " & cy & Environment.NewLine & _
                            "¿Desea copiarlo al portapapeles?", "", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK _
            Then
            CopyClipboard()
        End If
    End Sub

    ''' <summary>
    ''' Copia los parámetros Helmert al portapapeles
    ''' </summary>
    ''' <remarks>Pueden colarse por línea de comandos</remarks>
    Public Sub CopyClipboard()
        Dim sText As String ' Texto con todas las diferencias sin tratar
        ' The rows are tab-separated under a three-column header, and the MUN column stays empty.
        ' The numbers follow the current culture's decimal separator.
        sText = "CAMPO" & Convert.ToChar(9) & "VALOR" & Convert.ToChar(9) & "MUN" & Environment.NewLine 'Cabecera
        sText = sText & "HAX" & Convert.ToChar(9) & AX & Environment.NewLine
        sText = sText & "HBX" & Convert.ToChar(9) & BX & Environment.NewLine
        sText = sText & "HCX" & Convert.ToChar(9) & cx & Environment.NewLine
        sText = sText & "HAY" & Convert.ToChar(9) & AY & Environment.NewLine
        sText = sText & "HBY" & Convert.ToChar(9) & BY & Environment.NewLine
        sText = sText & "HCY" & Convert.ToChar(9) & cy & Environment.NewLine
        ' Windows Forms clipboard calls need an STA thread and raise an error otherwise.
        Clipboard.Clear()   'Vacía el portapapeles
        Clipboard.SetText(sText) 'Pone los datos en el portapapeles
    End Sub

    ''' <summary>
    ''' Transforma un objeto CatObjects con la transformación Helmert actual
    ''' </summary>
    ''' <param name="shape">Puntos, Punto, Polilínea o Polígono</param>
    ''' <returns>Objeto Cat Transformado</returns>
    ''' <remarks></remarks>
    Public Function ShapeMove(ByRef shape As Object)
        On Error GoTo L0
        Dim Pol As Points, polDest As Points
        Dim Pun As Point
        Dim i, j As Integer
        Dim lPol As Parts
        Dim oP As Object
        Dim iP As Object
        Dim Pd As Point, Pt As Point
        If TypeOf shape Is Points Then
            oP = shape
            ' Only the first point of a Points collection is transformed, and the result is a
            ' single Point, not a collection.
            iP = 0
            Pd = oP.Item(iP) 'Se hace para asegurar el cumplimiento del método ByRef
            Pt = Transform(Pd)  'Transforma el punto
            oP.Item(iP) = Pd
            Return Pt
        ElseIf TypeOf shape Is Point Then
            Pun = New Point
            Pun.X = AX * shape.X + BX * shape.Y + cx
            Pun.Y = AY * shape.X + BY * shape.Y + cy
            Return Pun
        ElseIf TypeOf shape Is Polygon Then
            ShapeMove = PoliMove(shape)
            Exit Function
        Else
            ShapeMove = New Line
        End If
        ' Any other shape is rebuilt as a Line from its parts, whatever its original type.
        lPol = shape.parts
        For Each Pol In lPol
            polDest = New Points
            For i = 0 To Pol.Count - 1
                Pun = New Point
                Pun.X = AX * Pol.Item(i).X + BX * Pol.Item(i).Y + cx
                Pun.Y = AY * Pol.Item(i).X + BY * Pol.Item(i).Y + cy
                polDest.Add(Pun)
            Next
            If TypeOf shape Is Polygon Then
                polDest.Add(polDest.Item(0))
            End If
            ShapeMove.Parts.Add(polDest)
        Next
        Exit Function
L0:     ShowError("Helmert.SapeMove", Nothing, False)
        ' After the error is shown, the caller gets Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Transforma un polígono un objeto CatObjects con la transformación Helmert actual
    ''' </summary>
    ''' <param name="shape">Polígono a transformar</param>
    ''' <returns>Polígono Transformado</returns>
    ''' <remarks>Puede aplicarse a polígonos con más de una parte</remarks>
    Public Function PoliMove(ByRef shape As Polygon) As Polygon
        On Error GoTo L0
        PoliMove = New Polygon
        Dim Pol As Points, pt As Point, polDest As Points, ptDest As Point
        For Each Pol In shape.Parts
            polDest = New Points
            For Each pt In Pol
                ptDest = New Point
                ptDest.X = AX * pt.X + BX * pt.Y + cx
                ptDest.Y = AY * pt.X + BY * pt.Y + cy
                polDest.Add(ptDest)
            Next
            ' Each output ring is closed by repeating its first point, unless its last point is
            ' already within 0.00001 of it. The distance is measured after the transformation.
            If polDest.Item(0).DistanceTo(polDest.Item(polDest.Count - 1)) > 0.00001 Then
                polDest.Add(polDest.Item(0))
            End If
            PoliMove.Parts.Add(polDest)
        Next
        Exit Function
L0:     ShowError("Helmert.PoliMove", Nothing, False)
        ' On error the original, untransformed polygon is returned, while iPolyMove returns
        ' Nothing in the same case.
        Return shape
    End Function

    ''' <summary>
    ''' Transforma un objeto CatObjects con la transformación Helmert inversa a la actual
    ''' </summary>
    ''' <param name="shape">Puntos, Punto, Polilínea o Polígono</param>
    ''' <returns>Objeto Cat Transformado</returns>
    ''' <remarks></remarks>
    Public Function iShapeMove(ByRef shape As Object)
        On Error GoTo L0
        Dim Pol As Points, polDest As Points
        Dim Pun As Point
        Dim i, j As Integer
        Dim oP As Object
        Dim iP As Object
        Dim Pd As Point, Pt As Point
        If TypeOf shape Is Points Then
            oP = shape
            iP = 0
            Pd = oP.Item(iP)      'Recupera el punto a transformar
            Pt = iTransform(Pd)      'Transforma el punto
            oP.Item(iP) = Pd
            Return Pt
        ElseIf TypeOf shape Is Point Then
            Pd = shape
            Pun = iTransform(Pd)
            ' shape is ByRef, so the point is written back to the caller's variable.
            shape = Pd
            Return Pun
        ElseIf TypeOf shape Is Polygon Then
            Return iPolyMove(shape)
        Else
            ' Any other shape is rebuilt as a Line, as in ShapeMove.
            iShapeMove = New Line
        End If
        For Each Pol In shape.Parts
            polDest = New Points
            For i = 0 To Pol.Count - 1
                Pd = Pol(i)
                Pun = iTransform(Pd)
                polDest.Add(Pun)
            Next
            If TypeOf shape Is Polygon Then
                polDest.Add(polDest.Item(0))
            End If
            iShapeMove.Parts.Add(polDest)
        Next
        Exit Function
L0:     ShowError("Helmert.iSapeMove", Nothing, False)
        Return Nothing
    End Function

    ''' <summary>
    ''' Transforma un polígono con la transformación Helmert inversa
    ''' </summary>
    ''' <param name="shape">Polígono a transformar</param>
    ''' <returns>Polígono Transformado</returns>
    ''' <remarks>Puede aplicarse a polígonos con más de una parte</remarks>
    Public Function iPolyMove(ByRef shape As Polygon) As Polygon
        On Error GoTo L0
        iPolyMove = New Polygon
        Dim Pol As Points, pt As Point, polDest As Points
        Dim i, j, k As Integer
        ' Parts are counted from 1 but read with a zero-based index, i - 1.
        For i = 1 To shape.Parts.Count
            polDest = New Points
            Pol = shape.Parts.Item(i - 1)
            For j = 0 To Pol.Count - 1
                ' Each vertex goes through iTransform, so a singular transformation yields
                ' Infinity or NaN coordinates rather than an error.
                pt = iTransform(Pol(j))
                polDest.Add(pt)
            Next
            If polDest.Item(0).DistanceTo(polDest.Item(polDest.Count - 1)) > 0.00001 Then
                polDest.Add(polDest.Item(0))
            End If
            iPolyMove.Parts.Add(polDest)
        Next
        Exit Function
L0:     ShowError("Helmert.iPolyMove", Nothing, False)
        Return Nothing
    End Function

    ''' <summary>
    ''' Instancia un nuevo objeto Helmert
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        ' A new instance starts as the identity, so esUnitario is True until parameters are set.
        AX = 1
        BX = 0
        cx = 0
        AY = 0
        BY = 1
        cy = 0
    End Sub

    ''' <summary>
    ''' The tolerance of 1e-7 is absolute, not scaled to the size of the values. The result stays
    ''' False when the difference is not smaller.
    ''' </summary>
    Private Function SonIguales(ByVal a As Double, ByVal b As Double) As Boolean
        Const Limite As Double = 0.0000001
        If Math.Abs(a - b) < Limite Then
            SonIguales = True
        Else
        End If
    End Function

    ''' <summary>
    ''' Comprueba si la transformación Helmert es unitaria
    ''' </summary>
    ''' <returns>True si la transformación es unitaria</returns>
    ''' <remarks></remarks>
    Public Function esUnitario() As Boolean
        Try
            If Not SonIguales(AX, 1) Then esUnitario = False : Exit Function
            If Not SonIguales(BX, 0) Then esUnitario = False : Exit Function
            If Not SonIguales(cx, 0) Then esUnitario = False : Exit Function
            If Not SonIguales(AY, 0) Then esUnitario = False : Exit Function
            If Not SonIguales(BY, 1) Then esUnitario = False : Exit Function
            If Not SonIguales(cy, 0) Then esUnitario = False : Exit Function
            esUnitario = True
        Catch ex As Exception
            ShowError("esUnitario", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Comprueba si la transformación Helmert es una traslación
    ''' </summary>
    ''' <returns>True si la transformación es una traslación</returns>
    ''' <remarks></remarks>
    Public Function esTraslacion() As Boolean
        Try
            ' cx and cy are not checked, so the identity also counts as a translation.
            If Not SonIguales(AX, 1) Then esTraslacion = False : Exit Function
            If Not SonIguales(BX, 0) Then esTraslacion = False : Exit Function
            If Not SonIguales(AY, 0) Then esTraslacion = False : Exit Function
            If Not SonIguales(BY, 1) Then esTraslacion = False : Exit Function
            esTraslacion = True
        Catch ex As Exception
            ShowError("esTraslacion", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Comprueba si la transformación Helmert es una traslación y un giro
    ''' </summary>
    ''' <returns>True si la transformación es traslación y giro</returns>
    ''' <remarks></remarks>
    Public Function esTraslacionYGiro() As Boolean
        Try
            If Not SonIguales(AX, BY) Then esTraslacionYGiro = False : Exit Function
            If Not SonIguales(BX, -AY) Then esTraslacionYGiro = False : Exit Function
            ' The scale is sqrt(AX^2 + AY^2). SetTraslacionGiroEscala with Escala 2 gives AX^2 +
            ' AY^2 = 4, so a scale of 2. This check requires scale 1 and accepts any translation.
            If Not SonIguales(Math.Sqrt(AX * AX + AY * AY), 1) Then esTraslacionYGiro = False : Exit Function
            esTraslacionYGiro = True
        Catch ex As Exception
            ShowError("esTraslacionYGiro", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Comprueba si la transformación Helmert es una transformación de semejanza
    ''' </summary>
    ''' <returns>True si la transformación es una transformación de semejanza</returns>
    ''' <remarks></remarks>
    Public Function esHelmert() As Boolean
        Try
            ' AX = BY and BX = -AY admit rotation, uniform scale and translation but no
            ' reflection, which would flip the sign of one pair. Any scale passes, including zero.
            If Not SonIguales(AX, BY) Then esHelmert = False : Exit Function
            If Not SonIguales(BX, -AY) Then esHelmert = False : Exit Function
            esHelmert = True
        Catch ex As Exception
            ShowError("esHelmert", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Compara si dos transformaciones Helmert son iguales
    ''' </summary>
    ''' <returns>True si las dos transformaciones son iguales</returns>
    ''' <remarks></remarks>
    Public Function HelmertIgual(ByVal OtroHelmert As Helmert, ByVal Extension As Rectangle, ByVal Tolerancia As Double) As Boolean
        Try
            Dim pBorde As New Points ' Rectángulo de extensión
            Dim pPunto As New Point  ' Punto para crear el rectángulo de extensión
            Dim ptOrigen As Point    ' Transformación del punto con el Helmert local
            Dim ptDestino As Point   ' Transformación del punto con el Helmert otroHelmert
            Dim dX, dY As Double
            ' Crea el rectángulo de extensión con 5 puntos
            ' LeftBottom-LeftTop-RightTop-RightBottom-LeftBottom
            pPunto.X = Extension.Left                       ' LeftBottom
            pPunto.Y = Extension.Bottom
            pBorde.Add(pPunto)
            pPunto.Y = Extension.Top                        ' LeftTop
            pBorde.Add(pPunto)
            pPunto.X = Extension.Right                      ' RightTop
            pBorde.Add(pPunto)
            pPunto.Y = Extension.Bottom                     ' RightBottom
            pBorde.Add(pPunto)
            pPunto.X = Extension.Left                       ' LeftBottom
            pBorde.Add(pPunto)
            ' recorre los puntos  de extensión
            For Each pPunto In pBorde
                ' Transforma el punto del borde con las dos transformaciones
                ptOrigen = Transform(pPunto)
                ' Both transformations are affine, so the distance between their results is a
                ' convex function of the point and is largest at a corner. Checking the four
                ' corners bounds the difference over the whole Extension.
                ptDestino = OtroHelmert.Transform(pPunto)
                ' Calcula la distancia
                dX = ptDestino.X - ptOrigen.X
                dY = ptDestino.Y - ptOrigen.Y
                ' Tolerancia is in the units of the transformed coordinates. A distance exactly
                ' equal to Tolerancia still counts as equal.
                If Math.Sqrt(dX * dX + dY * dY) > Tolerancia Then
                    ' Si no el punto está fuera de la Tolerancia
                    HelmertIgual = False : Exit Function
                End If
            Next
            ' Todos los puntos dentro de Tolerancia
            HelmertIgual = True
        Catch ex As Exception
            ' After an exception the function returns False, as do the other checks above.
            ShowError("HelmertIgual", ex, True)
        End Try
    End Function

End Class
