' Converts a two-character code into a one-digit category string. For some codes, a numeric second
' argument picks the category by comparing it against thresholds. The function reuses its input
' parameter as the result variable. Each matched branch overwrites that variable, and the function
' returns it at the end.
Partial Public Module LibCatastro

    ''' <summary>
    ''' Each group of codes maps either to one fixed category or to several categories chosen by
    ''' descending thresholds on TipoEvaluatorio. Every comparison is a strict greater-than, so a
    ''' value equal to a threshold drops to the next branch down.
    ''' </summary>
    Public Function getCategoriaAgrologica(ByVal BuscaValor As String, ByVal TipoEvaluatorio As Double) As String
        ' Codes must match exactly, so letter case and trailing spaces matter. For example, "O"
        ' and "O " are listed as separate entries.
        Select Case BuscaValor
            Case "AB", "AK", "HB", "HK", "HR", "HS", "HY", "HZ", "IF", "IH", "IN", "IO"
                BuscaValor = "1"
            Case "HE"
                ' Worked case: 200 gives "2" because 200 is not greater than 200, while 200.5
                ' gives "1".
                If TipoEvaluatorio > 200 Then
                    BuscaValor = "1"
                Else
                    BuscaValor = "2"
                End If
            Case "A-", "CB", "CK", "CR", "HT", "HV", "IR", "PR"
                BuscaValor = "1"
            Case "AO", "AV", "FA"
                BuscaValor = "2"
            Case "NB", "NJ", "NK", "NR", "NS"
                BuscaValor = "2"
            Case "FM", "FN", "FP", "FK", "FR", "FT", "FV", "PT", "RR", "VK"
                ' Worked case: exactly 80 gives "3", and 80.1 gives "2".
                If TipoEvaluatorio > 80 Then
                    BuscaValor = "2"
                Else
                    BuscaValor = "3"
                End If
            Case "GR"
                BuscaValor = "3"
            Case "OR", "OK", "OS", "OV"
                If TipoEvaluatorio > 100 Then
                    BuscaValor = "2"
                Else
                    BuscaValor = "3"
                End If
            Case "VR", "VB", "VP", "VY", "VZ", "AR"
                BuscaValor = "3"
            Case "C-", "CC", "CE", "CF", "CG", "CN", "CQ", "CS", "CT", "CV", "CX", "CZ"
                ' This is a four-way split. For example, 5 is above 2 but not above 10, so it
                ' gives "4". Exactly 2 gives "5", and 51 gives "2".
                If TipoEvaluatorio > 50 Then
                    BuscaValor = "2"
                ElseIf TipoEvaluatorio > 10 Then
                    BuscaValor = "3"
                ElseIf TipoEvaluatorio > 2 Then
                    BuscaValor = "4"
                Else
                    BuscaValor = "5"
                End If
            Case "PD", "PH", "PP"
                If TipoEvaluatorio > 50 Then
                    BuscaValor = "2"
                ElseIf TipoEvaluatorio > 10 Then
                    BuscaValor = "3"
                Else
                    BuscaValor = "4"
                End If
            Case "O-", "OY", "OZ", "TO"
                If TipoEvaluatorio > 50 Then
                    BuscaValor = "2"
                ElseIf TipoEvaluatorio > 10 Then
                    BuscaValor = "3"
                Else
                    BuscaValor = "4"
                End If
            Case "AM"
                ' Uses the same thresholds as the "C-" group but lands one category lower, so 60
                ' gives "3" instead of "2".
                If TipoEvaluatorio > 50 Then
                    BuscaValor = "3"
                ElseIf TipoEvaluatorio > 10 Then
                    BuscaValor = "4"
                Else
                    BuscaValor = "5"
                End If
            Case "V-", "VO", "VS", "VV"
                If TipoEvaluatorio > 50 Then
                    BuscaValor = "3"
                Else
                    BuscaValor = "4"
                End If
            Case "CH", "F-", "FB", "FY", "FZ", "G-", "R-", "TF"
                If TipoEvaluatorio > 50 Then
                    BuscaValor = "2"
                ElseIf TipoEvaluatorio > 10 Then
                    BuscaValor = "3"
                Else
                    BuscaValor = "4"
                End If
            Case "PM"
                ' Has only one threshold: 10 or less gives "4", and anything above gives "3".
                If TipoEvaluatorio > 10 Then
                    BuscaValor = "3"
                Else
                    BuscaValor = "4"
                End If
            Case "Z-"
                BuscaValor = "4"
            Case "AY", "AZ", "CP", "E-", "EE", "EO", "ES", "EV", "EX"
                BuscaValor = "5"
            Case "AT"
                BuscaValor = "7"
            Case "EU"
                BuscaValor = "6"
            Case "RI", "RY", "RZ", "MI"
                BuscaValor = "2"
            Case "PA"
                BuscaValor = "5"
            Case "FC", "FE", "FG", "FH", "FS", "KY", "KZ", "MA", "MM", "MP", "MR", "MS", "MX", "MY", "SC", "SE", "SG", "SH", "SS", "VC", "ZC", "ZE", "ZG", "ZH", "ZS"
                BuscaValor = "6"
            Case "K-", "KC", "KE", "KG", "KP", "KS", "MB", "ME", "MF", "MT", "MZ", "PL"
                BuscaValor = "7"
            Case "I-"
                BuscaValor = "8"
            ' These codes resolve to "0" whatever TipoEvaluatorio is.
            Case "AG", "CA", "HG", "PF", "U-", "VT", "EA", "EG", "FF", "GB", "HC", "OT", "O", "O ", "PZ", "SM", "ST", "BI"
                BuscaValor = "0"
            Case Else
                ' Only shows a modal dialog and does not reassign BuscaValor. The unrecognised
                ' code itself is therefore returned, and callers must tell it apart from a digit
                ' result.
                MessageBox.Show("Error: código de cultivo no implementado: " & BuscaValor)
        End Select

        ' Returns the reassigned local copy. Because the parameter is ByVal, the caller's own
        ' variable keeps its original code.
        Return BuscaValor

    End Function


End Module
