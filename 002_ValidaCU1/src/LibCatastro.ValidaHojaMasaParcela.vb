' Checks whether cadastral sheet, block and parcel codes are well formed for a given Tipo, and
' computes a tolerance from an area and a perimeter. Each validator returns True only when a
' format rule matches. Any other path, including blank input, an unknown Tipo or a runtime error,
' returns False. Tipo "UD" accepts a code that passes either the "U" or the "D" rule.
Option Strict Off
Option Explicit On

Imports ValidaCU1.modCadenas

Partial Public Module LibCatastro


    Function ValidaHoja(ByVal Hoja As String, ByVal Tipo As String) As Boolean
        ' Any runtime error jumps to Salir, so a failure inside a check yields False instead of
        ' propagating to the caller.
        On Error GoTo Salir

        ' Exit Function before assigning leaves the Boolean at its default of False.
        If Trim(Hoja) = "" Then Exit Function

        If Tipo = "U" Then
            ' The code must be 7 characters: two letters from fixed sets, four characters that
            ' pass EsNumero, then a final letter from "ABCDEFGHNS". For example, "YA1234A" passes.
            If Len(Hoja) = 7 And InStr(1, "YABCDEFMNPQTUVWX", Left(Hoja, 1), General.CompareMethod.Binary) <> 0 And InStr(1, "YABCDEFGHJKLMNPRST", Mid(Hoja, 2, 1), General.CompareMethod.Binary) <> 0 And EsNumero(Mid(Hoja, 3, 4)) = True And InStr(1, "ABCDEFGHNS", Right(Hoja, 1), General.CompareMethod.Binary) <> 0 Then
                ValidaHoja = True
                Exit Function
            End If
        ElseIf Tipo = "D" Then

            ' The code is "00", two letters from the same sets as the "U" rule, two characters
            ' that pass EsNumero, and a final letter limited to A–H. For example, "00YA12B"
            ' passes.
            If Len(Hoja) = 7 And Left(Hoja, 2) = "00" And InStr(1, "YABCDEFMNPQTUVWX", Mid(Hoja, 3, 1), General.CompareMethod.Binary) <> 0 And InStr(1, "YABCDEFGHJKLMNPRST", Mid(Hoja, 4, 1), General.CompareMethod.Binary) <> 0 And EsNumero(Mid(Hoja, 5, 2)) = True And InStr(1, "ABCDEFGH", Right(Hoja, 1), General.CompareMethod.Binary) <> 0 Then
                ValidaHoja = True
                Exit Function
            End If
        ElseIf Tipo = "UD" Then

            ' For "UD" the "U" pattern is tried first and the "D" pattern after it, so either
            ' 7-character form is accepted.
            If Len(Hoja) = 7 And InStr(1, "YABCDEFMNPQTUVWX", Left(Hoja, 1), General.CompareMethod.Binary) <> 0 And InStr(1, "YABCDEFGHJKLMNPRST", Mid(Hoja, 2, 1), General.CompareMethod.Binary) <> 0 And EsNumero(Mid(Hoja, 3, 4)) = True And InStr(1, "ABCDEFGHNS", Right(Hoja, 1), General.CompareMethod.Binary) <> 0 Then
                ValidaHoja = True
                Exit Function
            End If
            If Len(Hoja) = 7 And Left(Hoja, 2) = "00" And InStr(1, "YABCDEFMNPQTUVWX", Mid(Hoja, 3, 1), General.CompareMethod.Binary) <> 0 And InStr(1, "YABCDEFGHJKLMNPRST", Mid(Hoja, 4, 1), General.CompareMethod.Binary) <> 0 And EsNumero(Mid(Hoja, 5, 2)) = True And InStr(1, "ABCDEFGH", Right(Hoja, 1), General.CompareMethod.Binary) <> 0 Then
                ValidaHoja = True
                Exit Function
            End If
        Else
            ' Any Tipo other than U, D or UD ends up here. This branch accepts three shapes: five
            ' numeric characters, one non-numeric character, or five numeric characters plus a
            ' non-numeric suffix.
            If Len(Hoja) = 5 Then
                If EsNumero(Hoja) = True Then
                    ' Checking the trimmed length rejects a value padded with spaces even if
                    ' EsNumero accepts it.
                    If Len(Trim(Hoja)) = 5 Then
                        ValidaHoja = True
                        Exit Function
                    End If
                End If
            End If
            ' Because blank input was rejected earlier, a single space cannot reach this point.
            If Len(Hoja) = 1 Then
                If EsNumero(Hoja) = False Then
                    ValidaHoja = True
                    Exit Function
                End If
            End If
            If Len(Hoja) = 6 Then
                If EsNumero(Right(Hoja, 1)) = False Then
                    If EsNumero(Left(Hoja, 5)) = True Then
                        ValidaHoja = True
                        Exit Function
                    End If
                End If
            End If
        End If
Salir:
        Return False
    End Function

    ''' <summary>
    ''' Block codes follow the same pattern as sheets, but here an unrecognised Tipo is rejected
    ''' rather than handled by a fallback branch.
    ''' </summary>
    Function ValidaMasa(ByVal masa As String, ByVal Tipo As String) As Boolean
        On Error GoTo Salir

        If Trim(masa) = "" Then Exit Function

        If Tipo = "U" Then
            If Len(masa) = 5 And EsNumero(masa) = True Then
                ValidaMasa = True
                Exit Function
            End If
        ElseIf Tipo = "D" Then
            ' For example, "0012" passes, while "0000" fails because its last two characters are
            ' "00".
            If Len(masa) = 4 And Left(masa, 2) = "00" And EsNumero(Mid(masa, 3, 2)) = True And Mid(masa, 3, 2) <> "00" Then
                ValidaMasa = True
                Exit Function
            End If
        ElseIf Tipo = "UD" Then
            If Len(masa) = 5 And EsNumero(masa) = True Then
                ValidaMasa = True
                Exit Function
            End If
            If Len(masa) = 4 And Left(masa, 2) = "00" And EsNumero(Mid(masa, 3, 2)) = True And Mid(masa, 3, 2) <> "00" Then
                ValidaMasa = True
                Exit Function
            End If
        ElseIf Tipo = "R" Or Tipo = "X" Then
            ' This reads as (masa = "000") = False, so three numeric characters pass except the
            ' all-zero block.
            If Len(masa) = 3 And EsNumero(masa) = True And masa = "000" = False Then
                ValidaMasa = True
                Exit Function
            End If
        End If
Salir:
        Return False
    End Function

    Function ValidaParcela(ByVal Parcela As String, ByVal Tipo As String) As Boolean
        On Error GoTo Salir

        If Trim(Parcela) = "" Then Exit Function

        If Tipo = "U" Then
            ' The first character may be a digit or a letter, but I, O and W are absent from the
            ' set. For example, "A5" passes and "I5" fails.
            If Len(Parcela) = 2 And EsNumero(Right(Parcela, 1)) = True And InStr(1, "0123456789ABCDEFGHJKLMNPQRSTUVXYZ", Left(Parcela, 1), General.CompareMethod.Binary) <> 0 Then
                ValidaParcela = True
                Exit Function
            End If
        ElseIf Tipo = "D" Then
            If Len(Parcela) = 3 And EsNumero(Parcela) = True Then
                ValidaParcela = True
                Exit Function
            End If
        ElseIf Tipo = "R" Or Tipo = "X" Then
            ' The "R" and "X" rule accepts only five characters that pass EsNumero, with no
            ' exception for all zeros.
            If Len(Parcela) = 5 And EsNumero(Parcela) = True Then
                ValidaParcela = True
                Exit Function
            End If
        ElseIf Tipo = "UD" Then
            If Len(Parcela) = 2 And EsNumero(Right(Parcela, 1)) = True And InStr(1, "0123456789ABCDEFGHJKLMNPQRSTUVXYZ", Left(Parcela, 1), General.CompareMethod.Binary) <> 0 Then
                ValidaParcela = True
                Exit Function
            End If
            If Len(Parcela) = 3 And EsNumero(Parcela) = True Then
                ValidaParcela = True
                Exit Function
            End If
        End If
Salir:
        Return False
    End Function

    ''' <summary>
    ''' The first estimate depends on the area band. It is 10% of the perimeter below 500, scales
    ''' with area times perimeter up to 5000, and is the whole perimeter above that.
    ''' </summary>
    Function ToleranciaTecnica(ByVal SupSigeca As Double, ByVal Perimetro As Double) As Double
        Dim TolPerim As Double
        If SupSigeca < 500 Then
            TolPerim = 0.1 * Perimetro
        ElseIf SupSigeca < 3000 Then
            TolPerim = 0.0002 * SupSigeca * Perimetro
        ElseIf SupSigeca < 5000 Then
            TolPerim = 0.00014 * SupSigeca * Perimetro
        Else
            TolPerim = Perimetro
        End If

        ' The result is clamped between 3% and 10% of SupSigeca. For example, 400 and 100 give 10,
        ' which is raised to 12. Likewise 1000 and 200 give 40, which stays within the 30 to 100
        ' range.
        If TolPerim < 0.03 * SupSigeca Then
            TolPerim = 0.03 * SupSigeca
        End If
        If TolPerim > 0.1 * SupSigeca Then
            TolPerim = 0.1 * SupSigeca
        End If
        Return TolPerim
    End Function

End Module
