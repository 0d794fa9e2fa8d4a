' Maps cadastral sheet and block codes to coordinate rectangles, and maps coordinates back to
' sheet codes. It also classifies pairs of cadastral reference strings and pulls height text out
' of attribute strings. Get_CoorXY_Manzana asks Get_CoorXY_Hoja for a sheet's extent and cuts the
' block rectangle out of it. GetHoja_CoorXY works the other way, building a seven-character sheet
' code from a point, a zone and a scale. These functions read and write no shared fields, so they
' can be called in any order.
Partial Public Module LibCatastro
  ''' <summary>
  ''' Fills Poligono with one closed rectangle for block NombreManzana of sheet NombreHoja and
  ''' returns True. It returns False when a name has the wrong length, the sheet cannot be resolved,
  ''' the block lies outside the sheet's neighbourhood, or anything throws. huso is passed straight
  ''' to Get_CoorXY_Hoja, so it comes back with whatever that call writes.
  ''' </summary>
  Public Function Get_CoorXY_Manzana( _
   ByVal IfCanarias As Boolean, _
   ByVal NombreHoja As String, _
   ByVal NombreManzana As String, _
   ByRef huso As Integer, _
   ByRef Poligono As CatObjects.Polygon _
   ) As Boolean
    '-----------------------------------
    Try
      Get_CoorXY_Manzana = False
      NombreManzana = modCadenas.Trim(NombreManzana)
      ' Sheets whose name starts with "00" take a four-character block name and all others take
      ' five. Longer names are cut and shorter ones rejected. The sheet is only trimmed
      ' afterwards, so a sheet name with leading spaces takes the five-character branch.
      If modCadenas.Left(NombreHoja, 2) = "00" Then
        If modCadenas.Len(NombreManzana) > 4 Then NombreManzana = modCadenas.Left(NombreManzana, 4)
        If modCadenas.Len(NombreManzana) <> 4 Then Exit Function
      Else
        If modCadenas.Len(NombreManzana) > 5 Then NombreManzana = modCadenas.Left(NombreManzana, 5)
        If modCadenas.Len(NombreManzana) <> 5 Then Exit Function
      End If
      NombreHoja = modCadenas.Trim(NombreHoja)
      If modCadenas.Len(NombreHoja) <> 7 Then Exit Function
      '-----------------------------------
      Dim Hoja As New CatObjects.Polygon
      ' The sheet extent is the origin for every offset below. A failed lookup returns before
      ' Poligono is touched.
      If Get_CoorXY_Hoja(IfCanarias, NombreHoja, huso, Hoja) = False Then Exit Function
      '-----------------------------------
      Dim X As Double, Y As Double
      Dim deltaX As Double, DeltaY As Double
      If modCadenas.Left(NombreHoja, 2) = "00" Then
        X = Hoja.Extent.Left
        Y = Hoja.Extent.Bottom
        Dim Mz As Integer
        ' Blocks 1 to 25 form a five by five grid of 1000 by 500 cells, numbered left to right
        ' starting from the top row.
        Mz = modCadenas.Val(NombreManzana)
        If Mz < 1 Or Mz > 25 Then Exit Function
        '--------------------------------------
        Dim y1 As Integer
        ' Subtracting 0.001 keeps multiples of five in their own row. Mz 5 gives 0.9998, so row 1
        ' and column 5. Mz 7 gives row 2 and column 2, so X = Left + 1000 and Y = Bottom + 1500.
        y1 = System.Math.Truncate((Mz - 0.001) / 5) + 1
        Dim x1 As Integer
        x1 = Mz - 5 * (y1 - 1)
        '--------------------------------------
        X = X + (x1 - 1) * 1000
        Y = Y + (5 - y1) * 500
        deltaX = 1000
        DeltaY = 500
      Else
        ' Other sheets start from the 10000-unit square holding the sheet's lower-left corner.
        ' Block digits 1-2 and 3-4 then count hundreds of units east and north inside that square.
        X = System.Math.Truncate(Hoja.Extent.Left / 10000) * 10000
        Y = System.Math.Truncate(Hoja.Extent.Bottom / 10000) * 10000
        '--------------------------------------
        Dim dx As Integer, dy As Integer
        ' Block digits 1 and 3 must equal sheet characters 5 and 6 or differ from them by one. A
        ' difference of 9 means a 0 against a 9 across a square edge, so the base moves one
        ' square. Example: sheet character 5 "9" and block digit "0" give dx = -9, so X gains
        ' 10000 and dx becomes 1.
        If (modCadenas.Mid(NombreManzana, 1, 1) <> modCadenas.Mid(NombreHoja, 5, 1)) Or (modCadenas.Mid(NombreManzana, 3, 1) <> modCadenas.Mid(NombreHoja, 6, 1)) Then
          dx = modCadenas.Val(modCadenas.Mid(NombreManzana, 1, 1)) - modCadenas.Val(modCadenas.Mid(NombreHoja, 5, 1))
          If dx = -9 Then
            X = X + 10000
          ElseIf dx = 9 Then
            X = X - 10000
          End If
          dx = Math.Abs(dx)
          If dx = 9 Then dx = 1
          dy = modCadenas.Val(modCadenas.Mid(NombreManzana, 3, 1)) - modCadenas.Val(modCadenas.Mid(NombreHoja, 6, 1))
          If dy = -9 Then
            Y = Y + 10000
          ElseIf dy = 9 Then
            Y = Y - 10000
          End If
          dy = Math.Abs(dy)
          If dy = 9 Then dy = 1
          ' A block more than one step from the sheet in either direction is rejected.
          If (dx > 1) Or (dy > 1) Then Exit Function
          '--------------------------------------
        End If
        ' For block "45672", X = base + 4500 and Y = base + 6700.
        X = X + modCadenas.Val(modCadenas.Mid(NombreManzana, 1, 2)) * 100
        Y = Y + modCadenas.Val(modCadenas.Mid(NombreManzana, 3, 2)) * 100
        deltaX = 33.3
        DeltaY = 33.3
        Dim cf As String
        cf = modCadenas.Mid(NombreManzana, 5, 1)
        ' Character 5 picks a third-by-third part of the 100-unit cell. 1 to 3 run up the left
        ' column, 4 and 5 along the top, 6 and 7 down the right, 8 is bottom middle and 9 the
        ' centre. Any other character keeps the whole 100 by 100 cell. For "45672", Y gains 33.3.
        Select Case cf
          Case "1"
            X = X + 0
            Y = Y + 0
          Case "2"
            X = X + 0
            Y = Y + 33.3
          Case "3"
            X = X + 0
            Y = Y + 66.6
          Case "4"
            X = X + 33.3
            Y = Y + 66.6
          Case "5"
            X = X + 66.6
            Y = Y + 66.6
          Case "6"
            X = X + 66.6
            Y = Y + 33.3
          Case "7"
            X = X + 66.6
            Y = Y + 0
          Case "8"
            X = X + 33.3
            Y = Y + 0
          Case "9"
            X = X + 33.3
            Y = Y + 33.3
          Case Else
            X = X + 0
            Y = Y + 0
            deltaX = 100
            DeltaY = 100
        End Select
      End If
      '----------------------------------------------------------------------
      If Poligono Is Nothing Then Poligono = New CatObjects.Polygon
      ' An existing polygon is reused, and emptying its parts leaves it with exactly the one ring
      ' added below.
      While Poligono.Parts.Count > 0
        Poligono.Parts.Remove(0)
      End While
      '----------------------------------------------------------------------
      Dim MyPoints As New CatObjects.Points
      Dim MyPoint As New CatObjects.Point
      MyPoint.X = X : MyPoint.Y = Y
      MyPoints.Add(MyPoint, "")
      MyPoint.Y = Y + DeltaY
      MyPoints.Add(MyPoint, "")
      MyPoint.X = X + deltaX
      MyPoints.Add(MyPoint, "")
      MyPoint.Y = Y
      MyPoints.Add(MyPoint, "")
      MyPoint.X = X
      MyPoints.Add(MyPoint, "")
      Poligono.Parts.Add(MyPoints, "")
      '===========================================================================================================
      Get_CoorXY_Manzana = True
    Catch ex As Exception
      Get_CoorXY_Manzana = False
    End Try
  End Function
  ''' <summary>
  ''' Listed province codes get a fixed zone value. Every other code is passed to GetHuso with 0 as
  ''' its second argument.
  ''' </summary>
  Public Function HusoPorDefecto( _
        ByVal Provincia As Integer _
        ) As Integer
    '-----------------------------------
    Select Case Provincia
      Case 3 : Return 30
      Case 6 : Return 29
      Case 10 : Return 29
      Case 11 : Return 30
      Case 12 : Return 30
      Case 22 : Return 30
      Case 24 : Return 30
      Case 33 : Return 30
      Case 37 : Return 30
      Case 38 : Return 28
      Case 41 : Return 30
      Case 44 : Return 30
      Case 46 : Return 30
      Case 49 : Return 30
      Case 50 : Return 30
    End Select
    '----------------------------------
    Return GetHuso(Provincia, 0)
  End Function
  Public Function esUrbana(ByVal pCatastral1 As String, ByVal pCatastral2 As String) As Boolean
    Try
      ' Any pair that fails the rural pattern counts as urban, including malformed or empty
      ' strings.
      esUrbana = Not EsRustica(pCatastral1, pCatastral2)
    Catch ex As Exception
      ShowError("EsUrbana", Nothing, False)
    End Try
  End Function
  ''' <summary>
  ''' True only when the first part starts with a digit then a non-digit and ends in five digits,
  ''' and the second part starts with a non-digit followed by two digits. Each check exits early
  ''' with False.
  ''' </summary>
  Public Function EsBice( _
        ByVal pCatastral1 As String, _
        ByVal pCatastral2 As String _
    ) As Boolean
    '---------------------------------------------
    Try
      EsBice = False
      '--------------------------------
      If Not modCadenas.EsNumero(modCadenas.Left(pCatastral1, 1)) Then Exit Function
      If modCadenas.EsNumero(modCadenas.Mid(pCatastral1, 2, 1)) Then Exit Function
      If Not modCadenas.EsNumero(modCadenas.Right(pCatastral1, 5)) Then Exit Function
      If modCadenas.EsNumero(modCadenas.Left(pCatastral2, 1)) Then Exit Function
      If Not modCadenas.EsNumero(modCadenas.Mid(pCatastral2, 2, 2)) Then Exit Function
      EsBice = True
    Catch ex As Exception
      ShowError("EsUrbana", Nothing, False)
    End Try
  End Function
  Public Function EsRustica( _
          ByVal pCatastral1 As String, _
         ByVal pCatastral2 As String _
     ) As Boolean
    '---------------------------------------------
    EsRustica = False
    '--------------------------------
    Try
      ' Rural means both parts are seven characters long. The first part needs five digits, a
      ' non-digit sixth character and a digit or space last, and the second part must be numeric.
      ' "12345A6" with "0001234" gives True.
      If modCadenas.Len(pCatastral1) = 7 And modCadenas.Len(pCatastral2) = 7 Then
        If Not modCadenas.IsNumeric(modCadenas.Mid(pCatastral1, 6, 1)) And modCadenas.IsNumeric(pCatastral2) Then
          If modCadenas.IsNumeric(modCadenas.Left(pCatastral1, 5)) And (modCadenas.IsNumeric(modCadenas.Right(pCatastral1, 1)) Or (modCadenas.Right(pCatastral1, 1) = " ")) Then
            EsRustica = True
          End If
        End If
      End If
    Catch ex As Exception
      ShowError("EsRustica", Nothing, False)
    End Try
  End Function
  ''' <summary>
  ''' Returns the text that follows Parcela inside Atributo up to the next number, joining later
  ''' matches with "+". Any exception returns Atributo unchanged.
  ''' </summary>
  Public Function AlturasCU1Maclada(ByVal Atributo As String, ByVal Parcela As String) As String
    '--------------------------------------------------------------------------------------------
    Try
      Dim Pendiente As String = ""
      AlturasCU1Maclada = ""
      '--------------------------------------------
      If modCadenas.Len(Parcela) > 2 Then
        ' Leading zeros are stripped only from names longer than two characters, so "012" becomes
        ' "12" but "05" stays.
        While modCadenas.Left(Parcela, 1) = "0"
          Parcela = modCadenas.Right(Parcela, modCadenas.Len(Parcela) - 1)
        End While
      End If
      Dim Inst As Long
      Inst = modCadenas.InStr(1, Atributo, Parcela, General.CompareMethod.Binary)
      If Inst = 0 Then Exit Function
      Dim Letra As String
      ' A match preceded by a non-zero digit is treated as part of a longer number, so the search
      ' moves to the next occurrence. Only one retry is made.
      Letra = modCadenas.Mid(Atributo, Inst - 1, 1)
      If Letra <> "0" Then
        If modCadenas.IsNumeric(Letra) Then
          Inst = modCadenas.InStr(Inst + modCadenas.Len(Parcela), Atributo, Parcela, General.CompareMethod.Binary)
          If Inst = 0 Then Exit Function
        End If
      End If
      '------------------------------------------
      Dim Atributo2 As String
      Atributo2 = modCadenas.Mid(Atributo, Inst + modCadenas.Len(Parcela), modCadenas.Len(Atributo) - Inst - modCadenas.Len(Parcela) + 1)
      Dim i As Integer
      ' Characters are copied until the first digit. If that digit stands alone (followed by a
      ' non-digit or the end), the separator just copied before it is dropped. For two digits
      ' nothing is dropped. Pendiente keeps the text after the digit or digits.
      For i = 1 To modCadenas.Len(Atributo2)
        Letra = modCadenas.Mid(Atributo2, i, 1)
        If modCadenas.IsNumeric(Letra) Then
          Dim Primera As Boolean
          Primera = False
          If i = modCadenas.Len(Atributo2) Then
            Primera = True
            Pendiente = ""
          Else
            Letra = modCadenas.Mid(Atributo2, i + 1, 1)
            Primera = Not modCadenas.IsNumeric(Letra)
            If Primera Then
              Pendiente = modCadenas.Right(Atributo2, modCadenas.Len(Atributo2) - i)
            Else
              Pendiente = modCadenas.Right(Atributo2, modCadenas.Len(Atributo2) - i - 1)
            End If
          End If
          If Primera Then AlturasCU1Maclada = modCadenas.Left(AlturasCU1Maclada, modCadenas.Len(AlturasCU1Maclada) - 1)
          '-----------------------------------------------------------------
          Exit For
          '-----------------------------------------------------------------
        End If
        AlturasCU1Maclada = AlturasCU1Maclada & Letra
      Next
      '----------------------------------------------------------------------------
      If Pendiente <> "" Then
        ' The remainder is searched again for the same parcel. With Parcela "12" and Atributo
        ' "12-III+7-II+12-IV", the first pass collects "-III+", drops "+" at the 7 and leaves
        ' "-II+12-IV". The recursive call returns "-IV", so the result is "-III+-IV".
        Pendiente = AlturasCU1Maclada(Pendiente, Parcela)
        If Pendiente <> "" Then
          AlturasCU1Maclada = AlturasCU1Maclada & "+" & Pendiente
        End If
      End If
      '----------------------------------------------------------------------------
    Catch ex As Exception
      AlturasCU1Maclada = Atributo
    End Try
  End Function
  ''' <summary>
  ''' Builds the seven-character code of the sheet containing (XUT, YUT) for zone Huso1 at scale
  ''' 500, 1000, 2000 or 5000. Out-of-range input gives seven spaces.
  ''' </summary>
  Public Function GetHoja_CoorXY( _
         ByVal XUT As Double, _
         ByVal YUT As Double, _
         ByVal Huso1 As Integer, _
         ByVal ESCALA1 As Integer _
         ) As String
    '-----------------------------------------
    On Error GoTo L0
    '-----------------------------------------
    Huso1 = Math.Abs(Huso1) Mod 100
    '-----------------------------------------
    GetHoja_CoorXY = ""
    '-----------------------------------------
    If XUT < 100000 Or XUT > 900000 Then
      ' X must lie in 100000..900000, giving six integer digits, and Y in 3000000..5000000, giving
      ' seven. Every digit position read below assumes those lengths.
      GetHoja_CoorXY = "       " : Exit Function
    End If
    '-----------------------------------------
    If YUT < 3000000 Or YUT > 5000000 Then
      GetHoja_CoorXY = "       " : Exit Function
    End If
    '-----------------------------------------
    If Huso1 < 27 Or Huso1 > 31 Then GetHoja_CoorXY = "       " : Exit Function
    '-----------------------------------------
    If (ESCALA1 <> 500) And (ESCALA1 <> 1000) And (ESCALA1 <> 2000) And (ESCALA1 <> 5000) Then
      GetHoja_CoorXY = "       " : Exit Function
    End If
    '-----------------------------------------
    Dim X As String, Y As String
    ' Coordinates are read as digit strings counted from the left, so for 456789 X digit 1 is "4".
    X = modCadenas.Mid(XUT, 1, modCadenas.Len(XUT))
    Y = modCadenas.Mid(YUT, 1, modCadenas.Len(YUT))
    '-----------------------------------------
    Dim b1X As String, b1Y As String
    b1X = X : b1Y = Y
    Dim B2 As String, B3 As String
    '-----------------------------------------
    Select Case Huso1 Mod 3
      Case 0
        Select Case modCadenas.Val(modCadenas.Mid(X, 1, 1))
          Case Is >= 8 : B2 = "Z"
          Case Is >= 7 : B2 = "Y"
          Case Is >= 6 : B2 = "X"
          Case Is >= 5 : B2 = "W"
          Case Is >= 4 : B2 = "V"
          Case Is >= 3 : B2 = "U"
          Case Is >= 2 : B2 = "T"
          Case Else : B2 = "S"
        End Select
      Case 1
        Select Case modCadenas.Val(modCadenas.Mid(X, 1, 1))
          Case Is >= 8 : B2 = "H"
          Case Is >= 7 : B2 = "G"
          Case Is >= 6 : B2 = "F"
          Case Is >= 5 : B2 = "E"
          Case Is >= 4 : B2 = "D"
          Case Is >= 3 : B2 = "C"
          Case Is >= 2 : B2 = "B"
          Case Else : B2 = "A"
        End Select
      Case 2
        Select Case modCadenas.Val(modCadenas.Mid(X, 1, 1))
          Case Is >= 8 : B2 = "R"
          Case Is >= 7 : B2 = "Q"
          Case Is >= 6 : B2 = "P"
          Case Is >= 5 : B2 = "N"
          Case Is >= 4 : B2 = "M"
          Case Is >= 3 : B2 = "L"
          Case Is >= 2 : B2 = "K"
          Case Else : B2 = "J"
        End Select
      Case Else
        B2 = "?"
    End Select
    Dim A2 As String
    A2 = B2
    '-----------------------------------------
    Dim ModH As Integer, ModV As Integer
    ModH = Huso1 Mod 2
    ModV = modCadenas.Val(modCadenas.Mid(Y, 1, 1)) Mod 2
    ' The second letter comes from the second Y digit, using one of four ten-letter series. The
    ' series is chosen by the parities of Huso1 and of the first Y digit.
    If (ModH = 1 And ModV = 0) Then
      Select Case modCadenas.Val(modCadenas.Mid(Y, 2, 1))
        Case Is < 1 : B3 = "A"
        Case Is < 2 : B3 = "B"
        Case Is < 3 : B3 = "C"
        Case Is < 4 : B3 = "D"
        Case Is < 5 : B3 = "E"
        Case Is < 6 : B3 = "F"
        Case Is < 7 : B3 = "G"
        Case Is < 8 : B3 = "H"
        Case Is < 9 : B3 = "J"
        Case Is < 10 : B3 = "K"
      End Select
    ElseIf (ModH = 0 And ModV = 0) Then
      Select Case modCadenas.Val(modCadenas.Mid(Y, 2, 1))
        Case Is < 1 : B3 = "F"
        Case Is < 2 : B3 = "G"
        Case Is < 3 : B3 = "H"
        Case Is < 4 : B3 = "J"
        Case Is < 5 : B3 = "K"
        Case Is < 6 : B3 = "L"
        Case Is < 7 : B3 = "M"
        Case Is < 8 : B3 = "N"
        Case Is < 9 : B3 = "P"
        Case Is < 10 : B3 = "Q"
      End Select
    ElseIf (ModH = 1 And ModV = 1) Then
      Select Case modCadenas.Val(modCadenas.Mid(Y, 2, 1))
        Case Is < 1 : B3 = "L"
        Case Is < 2 : B3 = "M"
        Case Is < 3 : B3 = "N"
        Case Is < 4 : B3 = "P"
        Case Is < 5 : B3 = "Q"
        Case Is < 6 : B3 = "R"
        Case Is < 7 : B3 = "S"
        Case Is < 8 : B3 = "T"
        Case Is < 9 : B3 = "U"
        Case Is < 10 : B3 = "V"
      End Select
    ElseIf (ModH = 0 And ModV = 1) Then
      Select Case modCadenas.Val(modCadenas.Mid(Y, 2, 1))
        Case Is < 1 : B3 = "R"
        Case Is < 2 : B3 = "S"
        Case Is < 3 : B3 = "T"
        Case Is < 4 : B3 = "U"
        Case Is < 5 : B3 = "V"
        Case Is < 6 : B3 = "A"
        Case Is < 7 : B3 = "B"
        Case Is < 8 : B3 = "C"
        Case Is < 9 : B3 = "D"
        Case Is < 10 : B3 = "E"
      End Select
    Else
      B3 = "?"
    End If
    Dim A3 As String
    A3 = B3
    '-----------------------------------------
    Dim B4 As String, B5 As String, B6 As String, B7 As String, B8 As String, B9 As String
    B4 = Mid(b1X, 3, 1) : B5 = Mid(b1X, 4, 1) : B6 = Mid(b1Y, 4, 1) : B7 = Mid(b1Y, 5, 1)
    B8 = Mid(b1X, 5, 2) : B9 = Mid(b1Y, 6, 2)
    '-----------------------------------------
    Dim dB8 As Double, dB9 As Double, CF As String
    dB8 = modCadenas.Val(B8) : dB9 = modCadenas.Val(B9)
    If dB8 >= 66.6 Then
      If dB9 >= 66.6 Then
        CF = "5"
      ElseIf dB9 >= 33.3 Then
        CF = "6"
      Else
        CF = "7"
      End If
    ElseIf dB8 >= 33.3 Then
      If dB9 >= 66.6 Then
        CF = "4"
      ElseIf dB9 >= 33.3 Then
        CF = "9"
      Else
        CF = "8"
      End If
    Else
      If dB9 >= 66.6 Then
        CF = "3"
      ElseIf dB9 >= 33.3 Then
        CF = "2"
      Else
        CF = "1"
      End If
    End If
    '-----------------------------------------
    Dim c2 As String, c3 As String, c4 As String, c5 As String
    ' The code's middle characters are X digit 2, Y digit 3, X digit 3 and Y digit 4.
    c2 = Mid(b1X, 2, 1) : c3 = Mid(b1Y, 3, 1)
    c4 = Mid(b1X, 3, 1) : c5 = Mid(b1Y, 4, 1)
    '-----------------------------------------
    Dim D0 As Integer, D00 As Integer, D05 As String, D7 As String
    Select Case ESCALA1
      Case 2000
        ' At 2000 an odd X digit 3 is lowered to the even digit below, so "7" becomes "6", and the
        ' suffix is always "2".
        If (modCadenas.Val(c4) Mod 2) <> 0 Then
          c4 = modCadenas.Trim(modCadenas.Val(c4) - 1)
        End If
        D7 = "2"
        D05 = B4 & B5 & B6 & B7 & CF & "00"
        GetHoja_CoorXY = B2 & B3 & c2 & c3 & c4 & c5 & D7
      Case 1000
        ' At 1000 the suffix is N when the last three Y digits are 500 or more, else S. XUT
        ' 456789, YUT 4123456 and Huso1 30 give "V", "G", "5263" and 456, so "S", for "VG5263S".
        D00 = modCadenas.Val(modCadenas.Mid(b1Y, 5, 3))
        If D00 >= 500 Then
          D7 = "N"
        Else
          D7 = "S"
        End If
        D05 = B4 & B5 & B6 & B7 & CF & "00"
        GetHoja_CoorXY = B2 & B3 & c2 & c3 & c4 & c5 & D7
      Case 500
        ' At 500 the last three Y digits pick one of four 250-unit bands, A/B lowest up to G/H
        ' highest. The last three X digits pick the pair's second letter when they reach 500.
        D0 = modCadenas.Val(modCadenas.Mid(b1Y, 5, 3))
        D00 = modCadenas.Val(modCadenas.Mid(b1X, 4, 3))
        If D0 >= 750 Then
          If D00 >= 500 Then
            D7 = "H"
          Else
            D7 = "G"
          End If
        ElseIf D0 >= 500 Then
          If D00 >= 500 Then
            D7 = "F"
          Else
            D7 = "E"
          End If
        ElseIf D0 >= 250 Then
          If D00 >= 500 Then
            D7 = "D"
          Else
            D7 = "C"
          End If
        ElseIf D00 >= 500 Then
          D7 = "B"
        Else
          D7 = "A"
        End If
        D05 = B4 & B5 & B6 & B7 & CF & "00"
        GetHoja_CoorXY = B2 & B3 & c2 & c3 & c4 & c5 & D7
      Case 5000
        '----------------------------------------------------------
        Dim CX As Integer, CY As Integer, RecX As Integer, RecY As Integer
        '-----------------------------------------
        'Calcular Letra:
        '-----------------------------------------
        D0 = modCadenas.Val(modCadenas.Mid(b1Y, 4, 4))
        ' At 5000 the same lettering uses 2500-unit bands of Y digits 4-7 and 5000-unit halves of
        ' X digits 3-6. The code drops X digit 3 and Y digit 4 and gains the "00" prefix that
        ' Get_CoorXY_Manzana splits into 25 blocks.
        D00 = modCadenas.Val(modCadenas.Mid(b1X, 3, 4))
        If D0 >= 7500 Then
          If D00 >= 5000 Then
            D7 = "H"
          Else
            D7 = "G"
          End If
        ElseIf D0 >= 5000 Then
          If D00 >= 5000 Then
            D7 = "F"
          Else
            D7 = "E"
          End If
        ElseIf D0 >= 2500 Then
          If D00 >= 5000 Then
            D7 = "D"
          Else
            D7 = "C"
          End If
        ElseIf D00 >= 5000 Then
          D7 = "B"
        Else
          D7 = "A"
        End If
        CX = System.Math.Truncate(b1X / 5000#) * 5000
        CY = System.Math.Truncate(b1Y / 2500#) * 2500
        RecX = b1X - CX
        RecY = b1Y - CY
        Dim ct As Integer
        ct = 21 + System.Math.Truncate(RecX / 1000) - 5 * System.Math.Truncate(RecY / 500)
        Dim cf1 As String
        If ct < 10 Then cf1 = "0" & modCadenas.Mid(ct, 2, 1) Else cf1 = modCadenas.Mid(ct, 2, 2)
        D05 = "00" & cf1 & "000"
        GetHoja_CoorXY = "00" & B2 & B3 & c2 & c3 & D7
    End Select
    Exit Function
    '-----------------------------------------
L0:   modTrazas.ShowError("LibCatastro.GetHoja_CoorXY", Nothing, False)
    ' A runtime error returns "" rather than the seven spaces the range checks return, so callers
    ' can tell the two cases apart.
    GetHoja_CoorXY = ""
  End Function
End Module
