' Converts a seven-character sheet code into a rectangular polygon in metre coordinates, and
' reports the zone (huso) the code belongs to. The code is decoded in stages. The first letter,
' and sometimes the second, picks the zone. The first letter then gives the hundred-kilometre
' easting band and the second letter the northing band, the digits add ten- and one-kilometre
' steps, and the final character sets the rectangle's size and offset. The result replaces
' whatever the caller's Polygon held, and the Boolean return says whether decoding succeeded.
Imports CatObjects
Imports System.IO.Compression
Imports ValidaCU1.modCadenas


Partial Public Module LibCatastro

    ''' <summary>
    ''' Returns False as soon as any character fails to match, but huso may already have been
    ''' assigned by then, so callers should check the return value before using either ByRef
    ''' argument.
    ''' </summary>
    Public Function Get_CoorXY_Hoja(ByVal IfCanarias As Boolean,
                                    ByVal NombreHoja As String,
                                    ByRef huso As Integer,
                                    ByRef Poligono As Polygon) As Boolean

        Try

            ' Trimming and uppercasing first lets lowercase or padded codes match the uppercase
            ' Case labels below.
            NombreHoja = UCase(Trim(NombreHoja))

            Get_CoorXY_Hoja = False

            If Len(NombreHoja) <> 7 Then Exit Function

            Dim velem As Integer
            ' A "00" prefix marks a coarser sheet. The prefix is dropped, leaving letter, letter,
            ' digit, digit, final character, and every size and offset chosen by the final
            ' character is multiplied by ten.
            If Left(NombreHoja, 2) = "00" Then
                velem = 10
                NombreHoja = Right(NombreHoja, 5)

            Else
                velem = 1
            End If

            'Calculo el huso
            Select Case Left(NombreHoja, 1)
                Case "Y"
                    If IfCanarias Then huso = 27 Else huso = 30
                Case "B", "C", "D", "E", "F", "G"
                    Select Case Mid(NombreHoja, 2, 1)
                        Case "R", "S", "T"
                            huso = 28
                        Case "C", "D", "E", "F", "G", "H"
                            huso = 31
                        Case Else : Exit Function
                    End Select
                Case "K", "L", "M", "N", "P", "Q"
                    huso = 29
                Case "T", "U", "V", "W", "X"
                    huso = 30
                Case Else : Exit Function
            End Select

            Dim velemult, valtot As Integer

            'Calculo los metros iniciales izquierda abajo
            Select Case huso Mod 3
                Case 0
                    Select Case Left(NombreHoja, 1)
                        Case "Z" : velemult = 8
                        Case "Y" : velemult = 7
                        Case "X" : velemult = 6
                        Case "W" : velemult = 5
                        Case "V" : velemult = 4
                        Case "U" : velemult = 3
                        Case "T" : velemult = 2
                        Case "S" : velemult = 1
                        Case Else : Exit Function
                    End Select
                Case 1
                    Select Case Left(NombreHoja, 1)
                        Case "H" : velemult = 8
                        Case "G" : velemult = 7
                        Case "F" : velemult = 6
                        Case "E" : velemult = 5
                        Case "D" : velemult = 4
                        Case "C" : velemult = 3
                        Case "B" : velemult = 2
                        Case "A" : velemult = 1
                        Case Else : Exit Function
                    End Select
                Case 2
                    Select Case Left(NombreHoja, 1)
                        Case "R" : velemult = 8
                        Case "Q" : velemult = 7
                        Case "P" : velemult = 6
                        Case "N" : velemult = 5
                        Case "M" : velemult = 4
                        Case "L" : velemult = 3
                        Case "K" : velemult = 2
                        Case "J" : velemult = 1
                        Case Else : Exit Function
                    End Select
                Case Else : Exit Function
            End Select

            Dim velempar As Integer = huso Mod 2
            Dim pi As Integer = Val(Mid(NombreHoja, 1, 1)) Mod 2
            'Calculo los metros iniciales izquierda arriba
            If huso Mod 2 = 1 Then
                Select Case Mid(NombreHoja, 2, 1)
                    Case "A" : valtot = 40
                    Case "B" : valtot = 41
                    Case "C" : valtot = 42
                    Case "D" : valtot = 43
                    Case "E" : valtot = 44
                    Case "F" : valtot = 45
                    Case "G" : valtot = 46
                    Case "H" : valtot = 47
                    Case "J" : valtot = 48
                    Case "K" : valtot = 49
                    Case "L" : valtot = 30
                    Case "M" : valtot = 31
                    Case "N" : valtot = 32
                    Case "P" : valtot = 33
                    Case "Q" : valtot = 34
                    Case "R" : valtot = 35
                    Case "S" : valtot = 36
                    Case "T" : valtot = 37
                    Case "U" : valtot = 38
                    Case "V" : valtot = 39
                    Case Else : Exit Function
                End Select
            Else
                Select Case Mid(NombreHoja, 2, 1)
                    Case "F" : valtot = 40
                    Case "G" : valtot = 41
                    Case "H" : valtot = 42
                    Case "J" : valtot = 43
                    Case "K" : valtot = 44
                    Case "L" : valtot = 45
                    Case "M" : valtot = 46
                    Case "N" : valtot = 47
                    Case "P" : valtot = 48
                    Case "Q" : valtot = 49
                    Case "R" : valtot = 30
                    Case "S" : valtot = 31
                    Case "T" : valtot = 32
                    Case "U" : valtot = 33
                    Case "V" : valtot = 34
                    Case "A" : valtot = 35
                    Case "B" : valtot = 36
                    Case "C" : valtot = 37
                    Case "D" : valtot = 38
                    Case "E" : valtot = 39
                    Case Else : Exit Function
                End Select
            End If

            Dim xmetros0, ymetros0 As Double
            Dim vcol, vfil, vcol2, vfil2 As Integer

            ' Val reads one character at a time, so a non-digit in a digit position yields 0
            ' instead of failing.
            vcol = Val(Mid(NombreHoja, 3, 1))
            vfil = Val(Mid(NombreHoja, 4, 1))
            If velem = 10 Then
                vcol2 = 0
                vfil2 = 0
            Else
                vcol2 = Val(Mid(NombreHoja, 5, 1))
                vfil2 = Val(Mid(NombreHoja, 6, 1))
            End If

            ' For "KG1234A" outside Canarias: zone 29, easting band 2, northing band 46 and digits
            ' 1, 2, 3, 4. So x = 200000 + 10000 + 3000 = 213000 and y = 4600000 + 20000 + 4000 =
            ' 4624000.
            xmetros0 = velemult * 100000.0 + vcol * 10000.0 + _
                        vcol2 * 1000.0
            ymetros0 = valtot * 100000.0 + vfil * 10000.0 + _
                        vfil2 * 1000.0

            Dim longitud As Integer

            'convierto a metros los cambios
            Select Case Right(NombreHoja, 1)
                Case "2" : longitud = 2000
                Case "N" : longitud = 1000 : ymetros0 = ymetros0 + 500
                Case "S" : longitud = 1000
                Case "A" : longitud = 500 * velem : xmetros0 += 0 * velem : ymetros0 = ymetros0 + 0 * velem
                Case "B" : longitud = 500 * velem : xmetros0 += 500 * velem : ymetros0 = ymetros0 + 0 * velem
                Case "C" : longitud = 500 * velem : xmetros0 += 0 * velem : ymetros0 = ymetros0 + 250 * velem
                Case "D" : longitud = 500 * velem : xmetros0 += 500 * velem : ymetros0 = ymetros0 + 250 * velem
                Case "E" : longitud = 500 * velem : xmetros0 += 0 * velem : ymetros0 = ymetros0 + 500 * velem
                Case "F" : longitud = 500 * velem : xmetros0 += 500 * velem : ymetros0 = ymetros0 + 500 * velem
                Case "G" : longitud = 500 * velem : xmetros0 += 0 * velem : ymetros0 = ymetros0 + 750 * velem
                Case "H" : longitud = 500 * velem : xmetros0 += 500 * velem : ymetros0 = ymetros0 + 750 * velem
                Case Else : Exit Function
            End Select

            'seleccionamos el vertice inicial
            If Poligono Is Nothing Then Poligono = New CatObjects.Polygon
            While Poligono.Parts.Count > 0
                Poligono.Parts.Remove(0)
            End While

            ' The ring starts and ends at the lower-left corner and runs up, across, down and
            ' back, so the rectangle is longitud wide and half longitud tall. For "KG1234A" it
            ' spans 213000 to 213500 in x and 4624000 to 4624250 in y.
            Dim pts As CatObjects.Points
            pts = New CatObjects.Points
            Dim pto As CatObjects.Point = New CatObjects.Point
            pto.X = xmetros0 : pto.Y = ymetros0
            pts.Add(pto, "")
            pto.Y = ymetros0 + 0.5 * longitud
            pts.Add(pto, "")
            pto.X = xmetros0 + longitud
            pts.Add(pto, "")
            pto.Y = ymetros0
            pts.Add(pto, "")
            pto.X = xmetros0
            pts.Add(pto, "")
            Poligono.Parts.Add(pts, "")
            Get_CoorXY_Hoja = True

        Catch ex As Exception
            ShowError("LibCatastro.Get_CoorXY_Hoja", Nothing, False)
            Get_CoorXY_Hoja = False
        End Try


    End Function

End Module
