''' <summary>
''' Turns GeoJSON-style geometry text into Point, Points, Line and Polygon objects, and writes
''' collections of lines or polygons back as MultiLineString or MultiPolygon text. JsonAsObject
''' picks a reader by the type name. Each JsonAs function checks for its own type name, finds the
''' first bracket and hands a one-based position to a small recursive parser. The parse functions
''' share that position by reference: each one consumes its own bracketed list and leaves the index
''' just past its closing bracket, so the caller continues from there. A failure inside a public
''' function goes to ShowError, and the function then returns Nothing.
''' </summary>
Public Class TransformaGeom

    Public Sub New()

    End Sub


    Public Function JsonAsObject(json As String) As Object
        Try
            ' Only the first 50 characters are searched, so a type name that appears later in the
            ' text is reported as unknown. The quotes around each name keep "Point" from matching
            ' inside "MultiPoint", and likewise for the other Multi names, so the order of the
            ' tests does not matter.
            Dim leyend As String = Left(json, 50)
            If leyend.Contains("""Point""") Then
                Return JsonAsPoint(json)
            ElseIf leyend.Contains("""MultiPoint""") Then
                Return JsonAsPoints(json)
            ElseIf leyend.Contains("""LineString""") Then
                Return JsonAsLine(json)
            ElseIf leyend.Contains("""MultiLineString""") Then
                Return JsonAsLines(json)
            ElseIf leyend.Contains("""Polygon""") Then
                Return JsonAsPolygon(json)
            ElseIf leyend.Contains("""MultiPolygon""") Then
                Return JsonAsPolygons(json)
            ElseIf leyend.Contains("""GeometryCollection""") Then
                ShowError("El tipo GeometryCollection no está soportado", Nothing, False)
                Return Nothing
            Else
                ' No value is returned on this path, so the function gives Nothing, as it also
                ' does after a caught exception.
                ShowError("Error: tipo de geometría desconocido.", Nothing, False)
            End If
        Catch ex As Exception
            ShowError("JsonAsObject", ex, True)
        End Try
    End Function
    Public Function JsonAsPolygons(json As String) As List(Of Polygon)
        Try
            ' Unlike JsonAsObject, this test searches the whole string for the quoted name.
            If Not json.Contains("""MultiPolygon""") Then Return Nothing
            ' IndexOf is zero-based but Mid is one-based, so one is added to point at the first
            ' bracket. No bracket gives 0 and returns Nothing.
            Dim pos As Integer = json.IndexOf("[") + 1
            If pos <= 0 Then Return Nothing
            Return parsePolygons(json, pos)
        Catch ex As Exception
            ShowError("JsonAsPolygons", ex, True)
        End Try
    End Function
    Public Function PolygonsAsJson(ColPoligonos As IEnumerable(Of Polygon)) As String
        Try
            Dim oSt As New Text.StringBuilder
            oSt.Clear()
            ' The output nests three bracket levels inside coordinates: polygon, part and point.
            ' Each level writes a comma before every item except the first, and a line break
            ' follows each polygon. An empty collection yields only the header, a line break and
            ' the closing brackets.
            oSt.Append("{""type"": ""MultiPolygon"",""coordinates"":[")
            oSt.Append(vbCrLf)
            Dim first As Boolean = True
            For Each oPolygon As Polygon In ColPoligonos
                If first = True Then
                    first = False
                Else
                    oSt.Append(",")
                End If
                oSt.Append("[")
                Dim first2 As Boolean = True
                For Each oParte As Points In oPolygon.Parts
                    If first2 = True Then
                        first2 = False
                    Else
                        oSt.Append(",")
                    End If
                    oSt.Append("[")
                    Dim first3 As Boolean = True
                    For Each oPoint As Point In oParte
                        If first3 = True Then
                            first3 = False
                        Else
                            oSt.Append(",")
                        End If
                        oSt.Append("[")
                        ' Str always uses a dot for decimals and adds a leading space to values
                        ' that are not negative, so the point 1.5, -2 is written as [ 1.5,-2].
                        ' Each value is rounded to eight decimal places first.
                        oSt.Append(Str(Math.Round(oPoint.X, 8)))
                        oSt.Append(",")
                        oSt.Append(Str(Math.Round(oPoint.Y, 8)))
                        oSt.Append("]")
                    Next
                    oSt.Append("]")
                Next
                oSt.Append("]")
                oSt.Append(vbCrLf)
            Next
            oSt.Append("]}")
            Return oSt.ToString
        Catch ex As Exception
            ShowError("PolygonsAsJson", ex, True)
        End Try
    End Function
    Public Function JsonAsPolygon(json As String) As Polygon
        Try
            If Not json.Contains("""Polygon""") Then Return Nothing
            ' As in the other readers, parsing starts at the first bracket anywhere in the text,
            ' which is taken to open the coordinates array.
            Dim pos As Integer = json.IndexOf("[") + 1
            If pos <= 0 Then Return Nothing
            Return parsePolygon(json, pos)
        Catch ex As Exception
            ShowError("JsonAsPolygon", ex, True)
        End Try
    End Function
    Public Function JsonAsLines(json As String) As List(Of Line)
        Try
            If Not json.Contains("""MultiLineString""") Then Return Nothing
            Dim pos As Integer = json.IndexOf("[") + 1
            If pos <= 0 Then Return Nothing
            Return parseLines(json, pos)
        Catch ex As Exception
            ShowError("JsonAsLines", ex, True)
        End Try
    End Function
    Public Function LinesAsJson(ColLineas As IEnumerable(Of Line)) As String
        Try
            Dim oSt As New Text.StringBuilder
            oSt.Clear()
            ' Uses the same layout as PolygonsAsJson, with lines in place of polygons; the parts
            ' are written in their stored order.
            oSt.Append("{""type"": ""MultiLineString"",""coordinates"":[")
            oSt.Append(vbCrLf)
            Dim first As Boolean = True
            For Each oLine As Line In ColLineas
                If first = True Then
                    first = False
                Else
                    oSt.Append(",")
                End If
                oSt.Append("[")
                Dim first2 As Boolean = True
                For Each oParte As Points In oLine.Parts
                    If first2 = True Then
                        first2 = False
                    Else
                        oSt.Append(",")
                    End If
                    oSt.Append("[")
                    Dim first3 As Boolean = True
                    For Each oPoint As Point In oParte
                        If first3 = True Then
                            first3 = False
                        Else
                            oSt.Append(",")
                        End If
                        oSt.Append("[")
                        oSt.Append(Str(Math.Round(oPoint.X, 8)))
                        oSt.Append(",")
                        oSt.Append(Str(Math.Round(oPoint.Y, 8)))
                        oSt.Append("]")
                    Next
                    oSt.Append("]")
                Next
                oSt.Append("]")
                oSt.Append(vbCrLf)
            Next
            oSt.Append("]}")
            Return oSt.ToString
        Catch ex As Exception
            ShowError("LinesAsJson", ex, True)
        End Try
    End Function
    Public Function JsonAsLine(json As String) As Line
        Try
            If Not json.Contains("""LineString""") Then Return Nothing
            Dim pos As Integer = json.IndexOf("[") + 1
            If pos <= 0 Then Return Nothing
            Return parseLine(json, pos)
        Catch ex As Exception
            ShowError("JsonAsLine", ex, True)
        End Try
    End Function
    Public Function JsonAsPoints(json As String) As Points
        Try
            If Not json.Contains("""MultiPoint""") Then Return Nothing
            Dim pos As Integer = json.IndexOf("[") + 1
            If pos <= 0 Then Return Nothing
            Return parsePoints(json, pos)
        Catch ex As Exception
            ShowError("JsonAsPoints", ex, True)
        End Try
    End Function
    Public Function JsonAsPoint(json As String) As Point
        Try
            If Not json.Contains("""Point""") Then Return Nothing
            Dim pos As Integer = json.IndexOf("[") + 1
            If pos <= 0 Then Return Nothing
            Return parsePoint(json, pos)
        Catch ex As Exception
            ShowError("JsonAsPoint", ex, True)
        End Try
    End Function


    ''' <summary>
    ''' Each list parser follows one pattern. It skips ignorable characters and requires an opening
    ''' bracket, returning an empty result if there is none. It then loops until a closing bracket
    ''' or the end of the text, consuming one comma before each item after the first.
    ''' </summary>
    Private Function parsePolygons(ByRef str As String, ByRef index As Long) As List(Of Polygon)
        Dim result As New List(Of Polygon)
        skipChar(str, index)
        Dim ch As String = Mid(str, index, 1)
        If ch <> "[" Then
            Return result
        End If
        index += 1

        Do
            skipChar(str, index)
            If "]" = Mid(str, index, 1) Then
                index += 1
                Exit Do
            End If
            ' After a comma the next item is parsed without looking for a closing bracket. A
            ' trailing comma therefore adds one empty polygon: parsePolygon returns an empty one
            ' without moving the index, and the next pass then finds the bracket.
            If "," = Mid(str, index, 1) Then
                index += 1
                skipChar(str, index)
            ElseIf index > Len(str) Then
                Exit Do
            End If
            Dim oPolygon As Polygon = parsePolygon(str, index)
            result.Add(oPolygon)
        Loop
        Return result
    End Function

    Private Function parsePolygon(ByRef str As String, ByRef index As Long) As Polygon
        Dim result As New Polygon
        skipChar(str, index)
        Dim ch As String = Mid(str, index, 1)
        If ch <> "[" Then
            Return result
        End If
        index += 1
        Do
            skipChar(str, index)
            If "]" = Mid(str, index, 1) Then
                index += 1
                Exit Do
            End If
            If "," = Mid(str, index, 1) Then
                index += 1
                skipChar(str, index)
            ElseIf index > Len(str) Then
                Exit Do
            End If
            Dim oPoints As Points = parsePoints(str, index)
            ' Each part's points are stored in the reverse of their order in the text. The writers
            ' emit the stored order, so reading back text from PolygonsAsJson reverses them again.
            oPoints.Reverse()
            result.Parts.Add(oPoints)
        Loop
        Return result
    End Function

    Private Function parseLines(ByRef str As String, ByRef index As Long) As List(Of Line)
        Dim result As New List(Of Line)
        skipChar(str, index)
        Dim ch As String = Mid(str, index, 1)
        If ch <> "[" Then
            Return result
        End If
        index += 1

        Do
            skipChar(str, index)
            If "]" = Mid(str, index, 1) Then
                index += 1
                Exit Do
            End If
            If "," = Mid(str, index, 1) Then
                index += 1
                skipChar(str, index)
            ElseIf index > Len(str) Then
                Exit Do
            End If
            Dim oLine As Line = parseLine(str, index)
            result.Add(oLine)
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Reads three bracket levels: the line, its parts, and the points of each part.
    ''' </summary>
    Private Function parseLine(ByRef str As String, ByRef index As Long) As Line
        Dim result As New Line
        skipChar(str, index)
        Dim ch As String = Mid(str, index, 1)
        If ch <> "[" Then
            Return result
        End If
        index += 1
        Do
            skipChar(str, index)
            If "]" = Mid(str, index, 1) Then
                index += 1
                Exit Do
            End If
            If "," = Mid(str, index, 1) Then
                index += 1
                skipChar(str, index)
            ElseIf index > Len(str) Then
                Exit Do
            End If
            result.Parts.Add(parsePoints(str, index))
        Loop
        Return result
    End Function

    Private Function parsePoints(ByRef str As String, ByRef index As Long) As Points
        Dim result As New Points
        skipChar(str, index)
        Dim ch As String = Mid(str, index, 1)
        If ch <> "[" Then
            Return result
        End If
        index += 1
        Do
            skipChar(str, index)
            If "]" = Mid(str, index, 1) Then
                index += 1
                Exit Do
            End If
            If "," = Mid(str, index, 1) Then
                index += 1
                skipChar(str, index)
            ElseIf index > Len(str) Then
                Exit Do
            End If
            ' A point that comes back as Nothing is still added to the list.
            result.Add(parsePoint(str, index))
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when no bracket is at index, without moving the index, and also for an empty
    ''' pair "[]". The first number becomes X and every later one overwrites Y, so [1.5, 2, 7] gives
    ''' X 1.5 and Y 7.
    ''' </summary>
    Private Function parsePoint(ByRef str As String, ByRef index As Long) As Point
        skipChar(str, index)
        Dim ch As String = Mid(str, index, 1)
        If ch <> "[" Then
            Return Nothing
        End If
        index += 1
        Dim result As Point
        Do
            skipChar(str, index)
            If "]" = Mid(str, index, 1) Then
                index += 1
                Exit Do
            End If
            If "," = Mid(str, index, 1) Then
                index += 1
                skipChar(str, index)
            ElseIf index > Len(str) Then
                Exit Do
            End If
            If result Is Nothing Then
                result = New Point
                result.X = parseNumber(str, index)
            Else
                result.Y = parseNumber(str, index)
            End If
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Reads any nesting of numbers and arrays into a Collection, with each inner array becoming a
    ''' nested Collection. parseValue picks the branch by whether the next character is an opening
    ''' bracket.
    ''' </summary>
    Private Function parseArray(ByRef str As String, ByRef index As Long) As Collection
        Dim result As New Collection
        skipChar(str, index)
        Dim ch As String = Mid(str, index, 1)
        If ch <> "[" Then
            Return result
        End If
        index += 1
        Do
            skipChar(str, index)
            If "]" = Mid(str, index, 1) Then
                index += 1
                Exit Do
            End If
            If "," = Mid(str, index, 1) Then
                index += 1
                skipChar(str, index)
            ElseIf index > Len(str) Then
                Exit Do
            End If
            result.Add(parseValue(str, index))
        Loop
        Return result
    End Function

    Private Function parseValue(ByRef str As String, ByRef index As Long) As Object
        skipChar(str, index)
        Dim ch As String = Mid(str, index, 1)
        If ch = "[" Then
            Return parseArray(str, index)
        Else
            Return parseNumber(str, index)
        End If
    End Function

    ''' <summary>
    ''' Gathers the run of sign, digit, dot and exponent characters and converts it with Val. Val
    ''' reads a dot as the decimal mark and stops at the first character it cannot use, so a run
    ''' such as "1-2" yields 1. The conversion runs only when a character outside the set ends the
    ''' run; if the text ends inside the run, the result stays 0.
    ''' </summary>
    Private Function parseNumber(ByRef str As String, ByRef index As Long) As Double
        skipChar(str, index)
        Dim result As Double
        Dim value As String
        Do While (index > 0 And index <= Len(str))
            Dim ch As String = Mid(str, index, 1)
            If InStr("+-0123456789.eE", ch) <> 0 Then
                value &= ch
                index += 1
            Else
                result = Val(value)
                Exit Do
            End If
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Advances index past line breaks, tabs, spaces and the characters ( ) / *, stopping at the
    ''' first other character or at the end. It reads nothing when index is 0 or below or past the
    ''' end, so such a position is left unchanged.
    ''' </summary>
    Private Sub skipChar(ByRef str As String, ByRef index As Long)
        Do While (index > 0 And index <= Len(str))
            Select Case (Mid(str, index, 1))
                Case vbCr, vbLf, vbTab, " ", "(", ")", "/", "*"
                    Exit Select
                Case Else
                    Exit Do
            End Select
            index = index + 1
        Loop
    End Sub

End Class
