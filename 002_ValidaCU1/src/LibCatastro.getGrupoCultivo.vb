' Translates a two-character crop code into the two-digit crop group string used elsewhere in the
' module, or warns the user when the code is unknown. It is a single lookup function with no
' shared state, so it can be called in any order.
Imports CatObjects
Imports CatObjects.CalculoCoordenadas
Imports System.Data.SqlClient
Imports System.Data.Common

Partial Public Module LibCatastro
#Region "Utilidades"

#Region "Grupos de cultivo"
    ''' <summary>
    ''' The parameter is reused as the result: a matched code is overwritten with its group, so "HC"
    ''' returns "02". Several separate Case branches lead to the same group, such as "04" and "05".
    ''' </summary>
    Function getGrupoCultivo(ByVal BuscaValor As String) As String
        Select Case BuscaValor
            Case "U-", "PF"
                BuscaValor = "01"
            Case "VT", "HC", "FF"
                BuscaValor = "02"
            Case "AB", "AK", "HB", "HE", "HK", "HR", "HS", "HY", "HZ", "IF", "IH", "IN", "IO", "TM", "CZ"
                BuscaValor = "03"
            Case "A-", "AG"
                BuscaValor = "04"
            Case "CB", "CF", "CK", "CR", "HT", "HV", "IR", "PR", "PZ"
                BuscaValor = "04"
            Case "AV", "EG", "FA", "FK", "FM", "FP", "FR", "FT", "FV", "GR", "NB", "NK", "NR", "NS", "PT", "RR", "VB", "VK", "VP"
                BuscaValor = "05"
            Case "FB", "FN", "FO", "FU", "NJ", "NL", "NM", "TN", "TP", "EA"
                BuscaValor = "05"
            Case "OR", "OS", "OV", "OB", "OT", "OK"
                BuscaValor = "06"
            Case "VR", "VY", "VZ", "AR"
                BuscaValor = "07"
            Case "C-", "CC", "CE", "CG", "CN", "CQ", "CT", "CV", "CX", "MI"
                BuscaValor = "08"
            Case "PD", "PH", "CS"
                BuscaValor = "09"
            Case "O-", "OY", "OZ", "TO"
                BuscaValor = "10"
            Case "AO", "AM", "F-", "FY", "FZ", "G-", "PM", "R-", "TF", "V-", "VO", "VS", "VV", "AP", "PA", "AS", "FQ", "TA", "TG", "Z-"
                BuscaValor = "11"
            Case "BB", "BC", "BL", "BM", "CL", "CM", "CP", "LA", "LE", "LG", "LM", "LP", "LT", "PC", "PV", "PX", "E-", "EE", "EO", "EV", "EX", "PP"
                BuscaValor = "12"
            Case "VC"
                BuscaValor = "13"
            Case "EU", "RI", "RY", "RZ", "KI", "KR", "CH"
                BuscaValor = "14"
            Case "FC", "FE", "FG", "FH", "FS", "KC", "KE", "KG", "KP", "KS", "KY", "KZ", "MA", "MB", "ME", "MM", "MP", "MR", "MS", "MX", "SC", "SE", "SS", "ZC", "ZE", "ZS", "KA", "KB", "KH", "KL", "KN", "KX", "MH", "SG", "SH", "ZG", "ZH"
                BuscaValor = "16"
            Case "AT", "AY", "AZ", "MF", "MT", "MY", "MZ", "PL", "ES", "SM", "ST"
                BuscaValor = "17"
            ' Both "O" and "O " are listed, so a one-letter code with or without a trailing space
            ' falls into group "18".
            Case "CA", "HG", "I-", "GB", "O", "O ", "TR", "XX"
                BuscaValor = "18"
            ' An unknown code such as "ZZ" shows a blocking message box and then falls through
            ' unchanged.
            Case Else
                MessageBox.Show("Error: código de cultivo no implementado: " & BuscaValor)
        End Select
        ' Callers get back either a group number or, for an unmapped code, the original code, so
        ' they cannot tell the two apart by length alone.
        Return BuscaValor
    End Function
#End Region 'Grupos de cultivo

#End Region 'Utilidades


End Module
