Option Strict Off
Option Explicit On

''' <summary>
''' Reads the ENTITIES section of a DXF drawing into the four tables of modKML.CreaEstructura:
''' every LINE, POLYLINE and LWPOLYLINE goes to the line table as a Line, and the closed
''' polylines go to the area table as well, as a Polygon. TEXT and MTEXT go to the text table
''' and POINT to the point table, each as a Point. Other entities are skipped.
''' </summary>
Public Module modDXF

    Public Function conectaFicheroDXF(ByVal pathDXF As String, ByRef dtArea As DataTable, ByRef dtLineas As DataTable, ByRef dtTextos As DataTable, ByRef dtPuntos As DataTable, ByRef extension As Rectangle, Optional ByVal mostrarMensajes As Boolean = True) As Boolean
        Try
            Dim Motivo As String = ""
            If Not System.IO.File.Exists(pathDXF) Then
                Motivo = "No existe el fichero " & pathDXF
            ElseIf modKML.CreaEstructura(dtArea, dtLineas, dtTextos, dtPuntos) Then
                Using sr As New System.IO.StreamReader(pathDXF, System.Text.Encoding.GetEncoding(1252), True)
                    conectaFicheroDXF = LeeFicheroDXF(sr, Motivo, dtArea, dtLineas, dtTextos, dtPuntos, extension)
                End Using
            End If
            ' El motivo sólo se muestra cuando se piden mensajes; siempre queda en la traza.
            If Not conectaFicheroDXF Then ShowError("conectaFicheroDXF. " & Motivo, Nothing, Not mostrarMensajes)
        Catch ex As Exception
            ShowError("conectaFicheroDXF", ex, Not mostrarMensajes)
            conectaFicheroDXF = False
        End Try
    End Function

    ''' <summary>
    ''' Reads from the current position of streamDXF and leaves the stream open. Failures are
    ''' only traced.
    ''' </summary>
    Public Function conectaStreamDXF(ByVal streamDXF As System.IO.Stream, ByRef dtArea As DataTable, ByRef dtLineas As DataTable, ByRef dtTextos As DataTable, ByRef dtPuntos As DataTable, ByRef extension As Rectangle) As Boolean
        Try
            Dim Motivo As String = ""
            If modKML.CreaEstructura(dtArea, dtLineas, dtTextos, dtPuntos) Then
                conectaStreamDXF = LeeFicheroDXF(New System.IO.StreamReader(streamDXF, System.Text.Encoding.GetEncoding(1252), True), Motivo, dtArea, dtLineas, dtTextos, dtPuntos, extension)
            End If
            If Not conectaStreamDXF Then ShowError("conectaStreamDXF. " & Motivo, Nothing, True)
        Catch ex As Exception
            ShowError("conectaStreamDXF", ex, True)
            conectaStreamDXF = False
        End Try
    End Function

    ''' <summary>
    ''' Each entity is handled when the group 0 pair of the next one arrives. The vertices of a
    ''' POLYLINE gather until its SEQEND. The extent covers every shape added; with none it
    ''' stays inverted, as in modKML.
    ''' </summary>
    Private Function LeeFicheroDXF(ByVal sr As System.IO.StreamReader, ByRef Motivo As String, ByRef dtArea As DataTable, ByRef dtLineas As DataTable, ByRef dtTextos As DataTable, ByRef dtPuntos As DataTable, ByRef extension As Rectangle) As Boolean
        Try
            Dim codigo As Integer, valor As String = "", anterior As String = ""
            Dim fin As Boolean, enEntidades As Boolean = False
            Dim entidad As String = "", texto As String = ""
            Dim atr As New Dictionary(Of Integer, String)       'primer valor de cada código de la entidad
            Dim xs As New List(Of Double), ys As New List(Of Double) 'puntos 10/20 y 11/21 de la entidad
            Dim atrPol As Dictionary(Of Integer, String) = Nothing 'cabecera de la POLYLINE abierta
            Dim vx As New List(Of Double), vy As New List(Of Double) 'sus vértices
            Dim Contador As Integer = 1

            extension = New Rectangle()
            extension.Left = 99999999999999.0#
            extension.Right = -99999999999999.0#
            extension.Bottom = 99999999999999.0#
            extension.Top = -99999999999999.0#

            Do
                fin = Not LeePar(sr, codigo, valor)
                If fin Then codigo = 0 : valor = "EOF"
                If Not enEntidades Then
                    enEntidades = (codigo = 2 And valor = "ENTITIES" And anterior = "SECTION")
                    anterior = If(codigo = 0, valor, "")
                ElseIf codigo <> 0 Then
                    Select Case codigo
                        Case 10, 11
                            xs.Add(MiVal(valor))
                            ys.Add(0)
                        Case 20, 21
                            If ys.Count > 0 Then ys(ys.Count - 1) = MiVal(valor)
                        Case 1, 3 'MTEXT trae el texto en trozos 3 antes del 1
                            texto = texto & valor
                        Case Else
                            If Not atr.ContainsKey(codigo) Then atr(codigo) = valor
                    End Select
                Else
                    Select Case entidad
                        Case "LINE"
                            If xs.Count >= 2 Then
                                Dim linea As New Line()
                                linea.Parts.Add(CreaPuntos(xs, ys, False), "")
                                AgregaFila(dtLineas, entidad, atr, "", linea, Contador, extension)
                            End If
                        Case "LWPOLYLINE"
                            AgregaPolilinea(dtArea, dtLineas, entidad, atr, xs, ys, Contador, extension)
                        Case "POLYLINE"
                            atrPol = atr
                            vx.Clear()
                            vy.Clear()
                        Case "VERTEX"
                            ' Se saltan los puntos de control de splines y las caras de mallas
                            Dim flag As Integer = CInt(Numero(atr, 70))
                            If atrPol IsNot Nothing And xs.Count > 0 And (flag And 16) = 0 And (flag And 192) <> 128 Then
                                vx.Add(xs(0))
                                vy.Add(ys(0))
                            End If
                        Case "SEQEND"
                            If atrPol IsNot Nothing Then AgregaPolilinea(dtArea, dtLineas, "POLYLINE", atrPol, vx, vy, Contador, extension)
                            atrPol = Nothing
                        Case "POINT"
                            If xs.Count > 0 Then AgregaFila(dtPuntos, entidad, atr, "", NuevoPunto(xs(0), ys(0)), Contador, extension)
                        Case "TEXT", "MTEXT"
                            ' Un TEXT justificado (72 o 73 distintos de 0) se sitúa en su segundo punto (11/21)
                            Dim i As Integer = 0
                            If entidad = "TEXT" And xs.Count > 1 And (Numero(atr, 72) <> 0 Or Numero(atr, 73) <> 0) Then i = 1
                            If xs.Count > 0 Then AgregaFila(dtTextos, entidad, atr, texto, NuevoPunto(xs(i), ys(i)), Contador, extension)
                    End Select
                    If valor = "ENDSEC" Then Exit Do
                    entidad = valor
                    texto = ""
                    atr = New Dictionary(Of Integer, String)
                    xs.Clear()
                    ys.Clear()
                End If
            Loop Until fin

            If Not enEntidades Then Motivo = "El fichero DXF no tiene sección ENTITIES"
            LeeFicheroDXF = enEntidades
        Catch ex As Exception
            Motivo = "Error leyendo el DXF: " & ex.Message
            LeeFicheroDXF = False
        End Try
    End Function

    ''' <summary>
    ''' Reads one group code and its value. Values are trimmed except texts (codes 1 and 3).
    ''' </summary>
    Private Function LeePar(ByVal sr As System.IO.StreamReader, ByRef codigo As Integer, ByRef valor As String) As Boolean
        Dim linea As String = sr.ReadLine()
        valor = sr.ReadLine()
        If valor Is Nothing Then Return False
        If Not Integer.TryParse(linea.Trim(), codigo) Then Throw New FormatException("código de grupo no válido '" & linea & "'")
        If codigo <> 1 And codigo <> 3 Then valor = valor.Trim()
        Return True
    End Function

    ''' <summary>
    ''' Every polyline becomes a Line. A closed one (flag 70 bit 1, or first point repeated at
    ''' the end) ends on its first point and is also added as a clockwise Polygon.
    ''' </summary>
    Private Sub AgregaPolilinea(ByVal dtArea As DataTable, ByVal dtLineas As DataTable, ByVal entidad As String, ByVal atr As Dictionary(Of Integer, String), ByVal xs As List(Of Double), ByVal ys As List(Of Double), ByRef Contador As Integer, ByVal extension As Rectangle)
        Dim n As Integer = xs.Count
        If n < 2 Then Exit Sub
        Dim cerrada As Boolean = (CInt(Numero(atr, 70)) And 1) = 1 Or (n > 3 And xs(0) = xs(n - 1) And ys(0) = ys(n - 1))
        Dim linea As New Line()
        linea.Parts.Add(CreaPuntos(xs, ys, cerrada), "")
        AgregaFila(dtLineas, entidad, atr, "", linea, Contador, extension)
        If cerrada And n > 2 Then
            Dim puntos As Points = CreaPuntos(xs, ys, True)
            If CalculaArea(puntos) < 0 Then puntos.Reverse()
            Dim poly As New Polygon()
            poly.Parts.Add(puntos, "")
            AgregaFila(dtArea, entidad, atr, "", poly, Contador, extension)
        End If
    End Sub

    Private Function CreaPuntos(ByVal xs As List(Of Double), ByVal ys As List(Of Double), ByVal cerrar As Boolean) As Points
        CreaPuntos = New Points()
        For i As Integer = 0 To xs.Count - 1
            CreaPuntos.Add(NuevoPunto(xs(i), ys(i)), "")
        Next
        If cerrar And (xs(0) <> xs(xs.Count - 1) Or ys(0) <> ys(ys.Count - 1)) Then CreaPuntos.Add(NuevoPunto(xs(0), ys(0)), "")
    End Function

    Private Function NuevoPunto(ByVal x As Double, ByVal y As Double) As Point
        NuevoPunto = New Point()
        NuevoPunto.X = x
        NuevoPunto.Y = y
    End Function

    Private Function Numero(ByVal atr As Dictionary(Of Integer, String), ByVal codigo As Integer) As Double
        If atr.ContainsKey(codigo) Then Return MiVal(atr(codigo))
        Return 0
    End Function

    ''' <summary>
    ''' Fills one row from the entity's group codes: 6 line type, 370 line weight, 38 (or else 30)
    ''' elevation, 40 text height, 8 layer, 5 handle, 7 text style, 62 colour (256, BYLAYER, when
    ''' absent) and 39 thickness. NINTERNO numbers the rows of all four tables together.
    ''' </summary>
    Private Sub AgregaFila(ByVal dt As DataTable, ByVal entidad As String, ByVal atr As Dictionary(Of Integer, String), ByVal texto As String, ByVal forma As Shape, ByRef Contador As Integer, ByVal extension As Rectangle)
        Dim fila As DataRow = dt.NewRow()
        fila("LINETYPE") = If(atr.ContainsKey(6), atr(6), "")
        fila("LINEWIDTH") = CInt(Numero(atr, 370))
        fila("ENTITY") = entidad
        fila("ELEVATION") = CInt(If(atr.ContainsKey(38), Numero(atr, 38), Numero(atr, 30)))
        fila("HEIGHTTEXT") = CInt(Numero(atr, 40))
        fila("LAYER") = If(atr.ContainsKey(8), atr(8), "0")
        fila("HANDLE") = If(atr.ContainsKey(5), atr(5), "")
        fila("STYLE") = If(atr.ContainsKey(7), atr(7), "")
        fila("COLOR") = If(atr.ContainsKey(62), CInt(Numero(atr, 62)), 256)
        fila("THICKNESS") = CInt(Numero(atr, 39))
        fila("TEXT") = texto
        fila("SHAPE") = forma
        fila("NINTERNO") = Contador
        If dt.Columns.Contains("PLANTA") Then fila("PLANTA") = ""
        dt.Rows.Add(fila)
        Contador = Contador + 1

        Dim ext As Rectangle = forma.Extent
        If ext.Left < extension.Left Then extension.Left = ext.Left
        If ext.Right > extension.Right Then extension.Right = ext.Right
        If ext.Bottom < extension.Bottom Then extension.Bottom = ext.Bottom
        If ext.Top > extension.Top Then extension.Top = ext.Top
    End Sub

    ' Lectores de una entidad para quien recorre él mismo la sección ENTITIES, par a par (ValidaCU1).

    ''' <summary>
    ''' Called just after the group 0 pair of a LINE. Reads up to its end point (code 21), so the
    ''' caller's next read is the pair after it, and adds the Line to dt. n counts the lines read
    ''' (two a pair), code and entidad keep the last pair, and minX…maxY widen over the points.
    ''' </summary>
    Public Sub Linea(ByVal dt As DataTable, ByVal sr As System.IO.StreamReader, ByRef n As Integer, ByRef code As String, ByRef entidad As String, ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double)
        Try
            Dim codigo As Integer, capa As String = "0"
            Dim xs As New List(Of Double), ys As New List(Of Double)
            Do While LeeParN(sr, n, code, entidad, codigo)
                Select Case codigo
                    Case 8
                        capa = entidad
                    Case 10, 11
                        xs.Add(MiVal(entidad))
                        ys.Add(0)
                    Case 20, 21
                        If ys.Count > 0 Then ys(ys.Count - 1) = MiVal(entidad)
                End Select
                If codigo = 21 Or codigo = 0 Then Exit Do
            Loop
            AgregaLinea(dt, capa, xs, ys, False, minX, minY, maxX, maxY)
        Catch ex As Exception
            ShowError("Linea", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Called just after the group 0 pair of a POINT. Reads up to its Y (code 20) and only widens
    ''' minX…maxY: the point is not kept.
    ''' </summary>
    Public Sub Punto(ByVal sr As System.IO.StreamReader, ByRef n As Integer, ByRef code As String, ByRef entidad As String, ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double)
        Try
            Dim codigo As Integer, x As Double
            Do While LeeParN(sr, n, code, entidad, codigo)
                If codigo = 10 Then x = MiVal(entidad)
                If codigo = 20 Then Amplia(x, MiVal(entidad), minX, minY, maxX, maxY)
                If codigo = 20 Or codigo = 0 Then Exit Do
            Loop
        Catch ex As Exception
            ShowError("Punto", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Called just after the group 0 pair of a TEXT. Reads up to the group 0 pair of the next
    ''' entity, which stays in code and entidad for the caller to handle, and always adds one row
    ''' to dt: X and Y (the second point, 11/21, when justified by 72 or 73), TEXTO and the layer.
    ''' False when the text has no point, a group code is not valid or the file ends first.
    ''' </summary>
    Public Function texto(ByVal dt As DataTable, ByVal sr As System.IO.StreamReader, ByRef n As Integer, ByRef code As String, ByRef entidad As String, ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double) As Boolean
        Dim codigo As Integer = -1
        Dim atr As New Dictionary(Of Integer, String)
        Try
            Do While LeeParN(sr, n, code, entidad, codigo)
                If codigo = 0 Then Exit Do
                If Not atr.ContainsKey(codigo) Then atr(codigo) = entidad
            Loop
        Catch ex As Exception
            ShowError("texto", ex, True)
            codigo = -1
        End Try
        Dim i As Integer = 0
        If atr.ContainsKey(11) And (Numero(atr, 72) <> 0 Or Numero(atr, 73) <> 0) Then i = 1
        Dim fila As DataRow = dt.NewRow()
        fila("X") = Numero(atr, 10 + i)
        fila("Y") = Numero(atr, 20 + i)
        fila("TEXTO") = If(atr.ContainsKey(1), atr(1), "")
        AsignaCapa(fila, If(atr.ContainsKey(8), atr(8), "0"))
        dt.Rows.Add(fila)
        If atr.ContainsKey(10) Then Amplia(fila("X"), fila("Y"), minX, minY, maxX, maxY)
        texto = codigo = 0 And atr.ContainsKey(10) And atr.ContainsKey(20)
    End Function

    ''' <summary>
    ''' Called just after the group 0 pair of a POLYLINE. Reads its VERTEX entities up to the
    ''' group 0 pair that ends them (SEQEND), so the caller's next read is the pair after it, and
    ''' adds the Line (closed when flag 70 has bit 1) to dt. capa returns the POLYLINE's layer,
    ''' empty when it has none.
    ''' </summary>
    Public Sub Polilinea(ByVal dt As DataTable, ByVal sr As System.IO.StreamReader, ByRef n As Integer, ByRef code As String, ByRef entidad As String, ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double, ByRef capa As String)
        capa = ""
        Try
            Dim codigo As Integer, flag As Integer, enVertice As Boolean = False
            Dim xs As New List(Of Double), ys As New List(Of Double)
            Do While LeeParN(sr, n, code, entidad, codigo)
                If codigo = 0 Then
                    If entidad <> "VERTEX" Then Exit Do
                    enVertice = True
                ElseIf Not enVertice Then
                    If codigo = 8 Then capa = entidad
                    If codigo = 70 Then flag = CInt(MiVal(entidad))
                ElseIf codigo = 10 Then
                    xs.Add(MiVal(entidad))
                    ys.Add(0)
                ElseIf codigo = 20 And ys.Count > 0 Then
                    ys(ys.Count - 1) = MiVal(entidad)
                End If
            Loop
            AgregaLinea(dt, capa, xs, ys, (flag And 1) = 1, minX, minY, maxX, maxY)
        Catch ex As Exception
            ShowError("Polilinea", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Called just after the group 0 pair of a LWPOLYLINE. Reads up to the group 0 pair of the
    ''' next entity, which stays in code and entidad for the caller to handle, and adds the Line
    ''' (closed when flag 70 has bit 1) to dt.
    ''' </summary>
    Public Sub LwPolilinea(ByVal dt As DataTable, ByVal sr As System.IO.StreamReader, ByRef n As Integer, ByRef code As String, ByRef entidad As String, ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double)
        Try
            Dim codigo As Integer, flag As Integer, capa As String = "0"
            Dim xs As New List(Of Double), ys As New List(Of Double)
            Do While LeeParN(sr, n, code, entidad, codigo)
                Select Case codigo
                    Case 0
                        Exit Do
                    Case 8
                        capa = entidad
                    Case 70
                        flag = CInt(MiVal(entidad))
                    Case 10
                        xs.Add(MiVal(entidad))
                        ys.Add(0)
                    Case 20
                        If ys.Count > 0 Then ys(ys.Count - 1) = MiVal(entidad)
                End Select
            Loop
            AgregaLinea(dt, capa, xs, ys, (flag And 1) = 1, minX, minY, maxX, maxY)
        Catch ex As Exception
            ShowError("LwPolilinea", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' LeePar for the entity readers: counts two lines in n and leaves the code as text in code.
    ''' </summary>
    Private Function LeeParN(ByVal sr As System.IO.StreamReader, ByRef n As Integer, ByRef code As String, ByRef valor As String, ByRef codigo As Integer) As Boolean
        If Not LeePar(sr, codigo, valor) Then Return False
        n = n + 2
        code = CStr(codigo)
        Return True
    End Function

    Private Sub AgregaLinea(ByVal dt As DataTable, ByVal capa As String, ByVal xs As List(Of Double), ByVal ys As List(Of Double), ByVal cerrada As Boolean, ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double)
        If xs.Count < 2 Then Exit Sub
        Dim linea As New Line()
        linea.Parts.Add(CreaPuntos(xs, ys, cerrada), "")
        Dim fila As DataRow = dt.NewRow()
        fila("SHAPE") = linea
        AsignaCapa(fila, capa)
        dt.Rows.Add(fila)
        For i As Integer = 0 To xs.Count - 1
            Amplia(xs(i), ys(i), minX, minY, maxX, maxY)
        Next
    End Sub

    ''' <summary>
    ''' LAYER, and the floor and type read from it as the callers do: before the first dash, less
    ''' its first two characters, the floor; the last two characters, the type. "PG-LP" gives
    ''' PLANTA 0 and TIPO LP, "AB3-AS" PLANTA 3 and TIPO AS; without a dash, 0 and "".
    ''' </summary>
    Private Sub AsignaCapa(ByVal fila As DataRow, ByVal capa As String)
        Dim i As Integer = InStr(capa, "-")
        fila("LAYER") = capa
        fila("PLANTA") = If(i > 0, CInt(MiVal(Mid(Trim(Left(capa, i - 1)), 3))), 0)
        fila("TIPO") = If(i > 0, Right(capa, 2), "")
    End Sub

    Private Sub Amplia(ByVal x As Double, ByVal y As Double, ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double)
        If x < minX Then minX = x
        If y < minY Then minY = y
        If x > maxX Then maxX = x
        If y > maxY Then maxY = y
    End Sub

End Module
