' Translates a two-character cadastral classification code into a three-letter crop grouping code
' through a single Select Case, with each group listing every classification that belongs to it.
' The function keeps no state and calls nothing else, so its result depends only on its argument,
' and unrecognised codes come back flagged rather than raising an error.
Imports ValidaCU1.Cartografia
Imports ValidaCU1.Geometria

Partial Public Module LibCatastro

    ''' <summary>
    ''' Matching compares whole strings with no trimming or padding, so the input must match a
    ''' listed code exactly, including any hyphen or space.
    ''' </summary>
    Public Function GetAgrupacionCultivos(ByVal CalificacionCatastral As String) As String
        Select Case CalificacionCatastral
            Case "A-"
                Return "ARZ"
            Case "IF", "IH", "IN", "IO"
                Return "CBP"
            Case "NB", "NK", "NR", "NS"
                Return "CIT"
            Case "MA", "MM", "MP", "MR", "MS", "MX"
                Return "CON"
            Case "FK", "FM", "FP", "FR", "FT", "RR"
                Return "FCR"
            Case "CH", "F-", "FY", "FZ", "R-", "TF"
                Return "FCS"
            Case "FC", "FE", "FG", "FH", "FS", "MF", "SC", "SE", "SS", "ZC", "ZE", "ZS"
                Return "FRL"
            Case "EU", "RI", "RY", "RZ"
                Return "FRR"
            Case "AR", "AV", "GR"
                Return "FSR"
            Case "AM", "AO", "G-"
                Return "FSS"
            Case "AB", "HB", "HE", "HK", "HR", "HS"
                Return "HUE"
            Case "MB"
                Return "MBJ"
            Case "AT", "MI", "MT", "PL"
                Return "MTR"
            Case "OK", "OR"
                Return "OLR"
            Case "O-", "OY", "OZ", "TO"
                Return "OLS"
            Case "EE", "EO", "KC", "KE", "KG", "KS"
                Return "PAR"
            Case "PM"
                Return "PLM"
            Case "PT"
                Return "PLT"
            Case "PD", "PH", "PP"
                Return "PRD"
            Case "CP", "E-", "ES"
                Return "PST"
            Case "FA"
                Return "SBT"
            Case "CB", "CF", "CK", "CR", "IR", "PR"
                Return "TAR"
            Case "C-", "CC", "CE", "CG", "CN", "CQ", "CS", "CT", "CV", "CX", "PA"
                Return "TAS"
            Case "VB", "VK", "VP", "VR"
                Return "VIR"
            Case "V-", "VS", "VV"
                Return "VIS"
            Case "VO"
                Return "VOL"
            ' Both "O" and "O " are listed because a trailing space is not stripped, and either
            ' form must land in IMP.
            Case "CA", "HG", "I-", "GB", "O", "O ", "TR", "XX", "PF", "VT", "HC", "FF", "EA", "U-", "OT"
                Return "IMP"
            Case Else
                ' An unknown code returns itself with a question mark appended, so "ZZ" yields
                ' "ZZ?", which callers can detect as unmapped.
                Return CalificacionCatastral + "?"
        End Select
    End Function

End Module
