' Translates a three-letter agricultural grouping code from the cadastre into its Spanish
' description, and returns a readable message rather than failing when the code is unknown.
Imports GeoAPI

Partial Public Module LibCatastro

    ''' <summary>
    ''' Matching is on the whole string, so a padded value such as "ARZ " matches no case and ends
    ''' up in the fallback branch.
    ''' </summary>
    Public Function GetNombreAgrupacion(ByVal Agrupacion As String) As String
        Select Case Agrupacion
            Case "ARZ"
                Return "Arrozal"
            Case "CBP"
                Return "Invernaderos y cultivos bajo plástico"
            Case "CIT"
                Return "Cítrico"
            Case "CON"
                Return "Coníferas"
            Case "FCR"
                Return "Frutal carnoso regadío"
            Case "FCS"
                Return "Frutal carnoso secano"
            Case "FRL"
                Return "Frondosas de crecimiento lento"
            Case "FRR"
                Return "Frondosas de crecimiento rápido"
            Case "FSR"
                Return "Frutos secos regadío"
            Case "FSS"
                Return "Frutos secos secano"
            Case "HUE"
                Return "Huerta"
            Case "MBJ"
                Return "Monte bajo"
            Case "MTR"
                Return "Matorral"
            Case "OLR"
                Return "Olivar Regadío"
            Case "OLS"
                Return "Olivar Secano"
            Case "PAR"
                Return "Pasto con arbolado"
            Case "PLM"
                Return "Palmeras"
            Case "PLT"
                Return "Plátanos"
            Case "PRD"
                Return "Prados"
            Case "PST"
                Return "Pastizal"
            Case "SBT"
                Return "Cultivos subtropicales"
            Case "TAR"
                Return "Tierras arables regadío"
            Case "TAS"
                Return "Tierras arables secano"
            Case "VIR"
                Return "Viñedo Regadío"
            Case "VIS"
                Return "Viñedo Secano"
            Case "VOL"
                Return "Viña olivar"
            Case "IMP"
                Return "Improductivo y asimilados"
            ' Any unrecognised code, including Nothing or an empty string, lands here instead of
            ' throwing. For example, "XYZ" returns "Agrupación desconocida: XYZ". Callers that
            ' need to detect unknown codes must therefore check for this prefix, since the
            ' function never returns Nothing.
            Case Else
                Return "Agrupación desconocida: " + Agrupacion
        End Select
    End Function

End Module
