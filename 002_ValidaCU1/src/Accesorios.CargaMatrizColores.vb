' Maps layer names to shape kinds, reads optional background-map correction factors from the
' stored settings, and fills colour palettes by name. The three routines share no state; each
' works only from its arguments, the settings store or fixed tables in the code. getShapeTypeLayer
' and CargaMatrizColores both match names without regard to case, through UCase.
' CargaMatrizColores can also fill a DataTable that pairs codes with colours. A palette name
' ending in " INVERTIDO" gives the base palette in reverse order.
Option Strict Off
Option Explicit On

Imports ADODB

Imports CatObjects
Imports Proj4Net

Imports CanvasObjects


Partial Public Module Accesorios

    '2.0R2 Color de los registros de 'construccion'


    Public Function getShapeTypeLayer(ByVal nameLayer As String) As FieldTypeConstants
        ' Returns the shape kind for an upper-cased layer name, so "parcela" and "PARCELA" both
        ' give ecwPolygonShape. Several Case groups return the same value. The text layers ELEMTEX
        ' and ALTITEX are given ecwPolylineShape, not a point kind. Every failure path returns 0,
        ' which callers have to treat as meaning no shape type.
        Try
            Select Case UCase(nameLayer)

                Case "MAPA", "MASA", "HOJA", "PARCELA", "SUBPARCE", "CONSTRU", "SIM_POLIGONO", "SIM_SUNAU_N", "SIM_SUNAU_V", "SIM_ZONVALOR", "SIM_URBANIS", "POLIGONO", "SUNAU_N", "ZONVALOR_CCON",
                      "ZONVALOR_PON", "URBANIS", "ZONVALOR_OCMI", "SIM_ZONVALOR_OCMI", "DETECAR", "DETEMALLA", "GRADO_DESARROLLO"
                    Return FieldTypeConstants.ecwPolygonShape

                Case "TILES", "BLOQUEO", "HOJAS", "SIM_BLOQUEO"
                    Return FieldTypeConstants.ecwPolygonShape

                Case "ELEMLIN", "EJES", "LIMITES", "ERRLIN", "ALTILIN"
                    Return FieldTypeConstants.ecwPolylineShape


                Case "ELEMPUN", "ALTIPUN", "SIM_MUESTRAS", "MUESTRAS"
                    Return FieldTypeConstants.ecwPointShape

                Case "ELEMTEX", "ALTITEX"
                    Return FieldTypeConstants.ecwPolylineShape

                Case "AMBITO", "SIM_AMBITO"
                    Return FieldTypeConstants.ecwPolygonShape

                Case Else
                    ' An unknown name shows a warning box to the user before returning 0. A new
                    ' layer therefore has to be added to one of the groups above, or this message
                    ' appears on every call for it.
                    MessageBox.Show("ERROR: tabla desconocida: " & nameLayer, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return 0
            End Select
        Catch ex As Exception
            ' Any exception also returns 0, but with no message, unlike the unknown-name case.
            Return 0
        End Try
    End Function

    Public Sub CorregirErrorDesplazamientoMapasFondo(ByVal NombreFicheroEMF As String, ByVal AnchoMapa As Integer, ByVal AltoMapa As Integer, ByRef FactorErrorX As Double, ByRef FactorErrorY As Double)
        'Apaño 
        Dim CorregirError As Boolean
        ' The switch is stored under Sigca/Planos/CorregirErrorTFT. When the key is missing, the
        ' empty default comes back.
        Select Case General.GetSetting("Sigca", "Planos", "CorregirErrorTFT", "")
            ' On first use the key is written as "N", so the setting then exists in the store and
            ' can be edited later, and correction stays off.
            Case "" : General.SaveSetting("Sigca", "Planos", "CorregirErrorTFT", "N") : CorregirError = False
            ' Only an exact "S" turns correction on. Any other stored text, including a lower-case
            ' "s", leaves it off.
            Case "S" : CorregirError = True
            Case Else : CorregirError = False
        End Select
        If CorregirError Then
            ' The factors are stored as text and converted with MiVal. The defaults are written
            ' with a comma as the decimal separator, so stored values have to follow that same
            ' form.
            FactorErrorX = MiVal(General.GetSetting("Sigca", "Planos", "CorregirErrorTFT_X", "1,0000000000"))
            FactorErrorY = MiVal(General.GetSetting("Sigca", "Planos", "CorregirErrorTFT_Y", "1,0000000000"))
        Else
            ' With correction off, both ByRef outputs are set to 1, so the caller gets both
            ' factors back whichever branch runs.
            FactorErrorX = 1 : FactorErrorY = 1
        End If

    End Sub

    ''' <summary>
    ''' Fills MatrizColores with the palette named by NombrePaleta and returns True. It returns
    ''' False only when an exception is caught. Each case resizes the array with ReDim, which throws
    ''' away its earlier contents. A name that matches no case leaves MatrizColores as it was passed
    ''' in and still returns True. Only GRADO_DESARROLLO and DETECAR build dTColores; every other
    ''' palette leaves it untouched.
    ''' </summary>
    Public Function CargaMatrizColores(ByVal NombrePaleta As String, ByRef MatrizColores() As Integer, Optional ByRef dTColores As DataTable = Nothing) As Boolean
        Dim I As Integer
        Dim n As Integer
        Dim ColorAux As Integer

        Try

            ' The result starts as False. The inverted branch replaces it with the result of the
            ' base-palette call, and the plain branch sets True only after the Select has
            ' finished.
            CargaMatrizColores = False
            ' " INVERTIDO" is ten characters counting the leading space, which matches the 10 used
            ' by Right and Left. For example, "Pastel invertido" is upper-cased for this test, and
            ' "Pastel" is passed to the recursive call, where UCase matches it.
            If Right(UCase(NombrePaleta), 10) = " INVERTIDO" Then
                ' The recursive call passes no dTColores, so for "DETECAR INVERTIDO" or
                ' "GRADO_DESARROLLO INVERTIDO" the caller's table is not filled; only the array is
                ' reversed. If the base name is unknown and MatrizColores was Nothing, UBound
                ' below throws and the Catch returns False.
                CargaMatrizColores = CargaMatrizColores(Left(NombrePaleta, Len(NombrePaleta) - 10), MatrizColores)
                I = 0
                n = UBound(MatrizColores)
                ' Swaps pairs from both ends toward the middle. With 25 colours, n = 24 and n \ 2
                ' = 12, so pairs 0↔24 through 11↔13 are swapped and I = 12 swaps with itself. With
                ' 20 colours, n = 19 and n \ 2 = 9, so the last swap is 9↔10 and no pair is
                ' swapped back.
                For I = 0 To n \ 2
                    ColorAux = MatrizColores(I)
                    MatrizColores(I) = MatrizColores(n - I)
                    MatrizColores(n - I) = ColorAux
                Next I

            Else
                ' Each case sets its own size (25, 20, 24, 14, 27 or 20 entries), so callers have
                ' to read the length with UBound instead of assuming one.
                Select Case UCase(NombrePaleta)
                    'GRADIENTE SIMPLE
                    Case "CASE MARTA"
                        '25 PALETAS (normal)
                        ReDim MatrizColores(24)
                        ' RGB puts red in the low byte, green in the next and blue in the third.
                        ' For example, RGB(128, 128, 0) = 128 + 128 × 256 = 32896. The decimal
                        ' literals in the DETECAR case go into this same Integer array.
                        MatrizColores(0) = RGB(128, 128, 128)
                        MatrizColores(1) = RGB(128, 128, 0)
                        MatrizColores(2) = RGB(0, 128, 0)
                        MatrizColores(3) = RGB(0, 128, 128)
                        MatrizColores(4) = RGB(0, 0, 128)
                        MatrizColores(5) = RGB(128, 0, 128)
                        MatrizColores(6) = RGB(128, 0, 0)
                        MatrizColores(7) = RGB(255, 0, 0)
                        MatrizColores(8) = RGB(255, 128, 0)
                        MatrizColores(9) = RGB(255, 255, 0)
                        MatrizColores(10) = RGB(128, 255, 0)
                        MatrizColores(11) = RGB(0, 255, 0)
                        MatrizColores(12) = RGB(0, 255, 128)
                        MatrizColores(13) = RGB(0, 255, 255)
                        MatrizColores(14) = RGB(0, 128, 255)
                        MatrizColores(15) = RGB(0, 0, 255)
                        MatrizColores(16) = RGB(128, 0, 255)
                        MatrizColores(17) = RGB(255, 0, 255)
                        MatrizColores(18) = RGB(255, 0, 128)
                        MatrizColores(19) = RGB(255, 128, 128)
                        MatrizColores(20) = RGB(255, 255, 128)
                        MatrizColores(21) = RGB(128, 255, 128)
                        MatrizColores(22) = RGB(128, 255, 255)
                        MatrizColores(23) = RGB(128, 128, 255)
                        MatrizColores(24) = RGB(255, 128, 255)
                    ' Holds the same 25 colours as "CASE MARTA", checked entry by entry, but in a
                    ' different order. Index 0 is the same grey in both.
                    Case "25 TONOS"
                        '25 PALETAS (normal)
                        ReDim MatrizColores(24)
                        MatrizColores(0) = RGB(128, 128, 128)
                        MatrizColores(1) = RGB(128, 0, 0)
                        MatrizColores(2) = RGB(255, 0, 0)
                        MatrizColores(3) = RGB(255, 128, 128)
                        MatrizColores(4) = RGB(255, 128, 0)
                        MatrizColores(5) = RGB(255, 255, 0)
                        MatrizColores(6) = RGB(255, 255, 128)
                        MatrizColores(7) = RGB(128, 128, 0)
                        MatrizColores(8) = RGB(128, 255, 128)
                        MatrizColores(9) = RGB(0, 255, 128)
                        MatrizColores(10) = RGB(128, 255, 0)
                        MatrizColores(11) = RGB(0, 255, 0)
                        MatrizColores(12) = RGB(0, 128, 0)
                        MatrizColores(13) = RGB(128, 255, 255)
                        MatrizColores(14) = RGB(0, 255, 255)
                        MatrizColores(15) = RGB(0, 128, 255)
                        MatrizColores(16) = RGB(128, 128, 255)
                        MatrizColores(17) = RGB(128, 0, 255)
                        MatrizColores(18) = RGB(0, 128, 128)
                        MatrizColores(19) = RGB(0, 0, 255)
                        MatrizColores(20) = RGB(0, 0, 128)
                        MatrizColores(21) = RGB(255, 128, 255)
                        MatrizColores(22) = RGB(255, 0, 255)
                        MatrizColores(23) = RGB(255, 0, 128)
                        MatrizColores(24) = RGB(128, 0, 128)
                    ' Twenty colours that step around the hue circle from red through yellow,
                    ' green, cyan and blue to magenta, with a light pink at the end.
                    Case "TONOS PUROS"
                        ReDim MatrizColores(19)
                        '20 PALETAS (normal)
                        MatrizColores(0) = RGB(245, 0, 0)
                        MatrizColores(1) = RGB(255, 115, 0)
                        MatrizColores(2) = RGB(255, 168, 0)
                        MatrizColores(3) = RGB(255, 214, 128)
                        MatrizColores(4) = RGB(245, 245, 0)
                        MatrizColores(5) = RGB(214, 255, 0)
                        MatrizColores(6) = RGB(168, 255, 0)
                        MatrizColores(7) = RGB(115, 255, 0)
                        MatrizColores(8) = RGB(0, 245, 0)
                        MatrizColores(9) = RGB(0, 255, 214)
                        MatrizColores(10) = RGB(0, 245, 245)
                        MatrizColores(11) = RGB(0, 214, 255)
                        MatrizColores(12) = RGB(0, 168, 255)
                        MatrizColores(13) = RGB(0, 115, 255)
                        MatrizColores(14) = RGB(0, 0, 245)
                        MatrizColores(15) = RGB(115, 0, 255)
                        MatrizColores(16) = RGB(168, 0, 255)
                        MatrizColores(17) = RGB(214, 0, 255)
                        MatrizColores(18) = RGB(245, 0, 245)
                        MatrizColores(19) = RGB(255, 128, 255)
                    ' Two names share this case. In every entry each channel stays between 168 and
                    ' 255, which keeps all 24 tones light.
                    Case "PASTEL", "TONOS PASTEL"
                        ReDim MatrizColores(23)
                        '24 PALETAS (pastel)
                        MatrizColores(0) = RGB(255, 168, 168)
                        MatrizColores(1) = RGB(255, 192, 168)
                        MatrizColores(2) = RGB(255, 214, 168)
                        MatrizColores(3) = RGB(255, 235, 168)
                        MatrizColores(4) = RGB(255, 255, 168)
                        MatrizColores(5) = RGB(235, 255, 168)
                        MatrizColores(6) = RGB(214, 255, 168)
                        MatrizColores(7) = RGB(192, 255, 168)
                        MatrizColores(8) = RGB(168, 255, 168)
                        MatrizColores(9) = RGB(168, 255, 192)
                        MatrizColores(10) = RGB(168, 255, 214)
                        MatrizColores(11) = RGB(168, 255, 235)
                        MatrizColores(12) = RGB(168, 255, 255)
                        MatrizColores(13) = RGB(168, 235, 255)
                        MatrizColores(14) = RGB(168, 214, 255)
                        MatrizColores(15) = RGB(168, 192, 255)
                        MatrizColores(16) = RGB(168, 168, 255)
                        MatrizColores(17) = RGB(192, 168, 255)
                        MatrizColores(18) = RGB(214, 168, 255)
                        MatrizColores(19) = RGB(235, 168, 255)
                        MatrizColores(20) = RGB(255, 168, 255)
                        MatrizColores(21) = RGB(255, 168, 235)
                        MatrizColores(22) = RGB(255, 168, 214)
                        MatrizColores(23) = RGB(255, 168, 192)
                    ' Indexes 0 to 2 and 4 to 8 hold the same colours as the same indexes in
                    ' GRADO_DESARROLLO. Index 3 differs, and the colour commented CCGU sits at 19
                    ' here but at 13 there.
                    Case "20 TONOS"
                        ReDim MatrizColores(19)
                        '20 PALETAS (normal)
                        MatrizColores(0) = RGB(147, 115, 79) 'PSCA              
                        MatrizColores(1) = RGB(100, 80, 49) 'PSCU
                        MatrizColores(2) = RGB(255, 255, 200)
                        MatrizColores(3) = RGB(255, 255, 140)
                        MatrizColores(4) = RGB(255, 255, 40)
                        MatrizColores(5) = RGB(230, 255, 255)
                        MatrizColores(6) = RGB(191, 217, 132)
                        MatrizColores(7) = RGB(137, 186, 63)
                        MatrizColores(8) = RGB(141, 252, 197)
                        MatrizColores(9) = RGB(85, 255, 85)
                        MatrizColores(10) = RGB(218, 248, 247)
                        MatrizColores(11) = RGB(145, 251, 230)
                        MatrizColores(12) = RGB(132, 233, 251)
                        MatrizColores(13) = RGB(3, 227, 252)
                        MatrizColores(14) = RGB(121, 165, 185)
                        MatrizColores(15) = RGB(47, 151, 255)
                        MatrizColores(16) = RGB(245, 236, 255)
                        MatrizColores(17) = RGB(221, 187, 255)
                        MatrizColores(18) = RGB(170, 170, 255)
                        MatrizColores(19) = RGB(128, 64, 64)
                    ' Table row i and array index i get the same colour. For example, row 3 "PSRV"
                    ' and MatrizColores(3) are both RGB(228, 109, 10), so a code's row position is
                    ' also its palette index. A new code has to be added to both lists at the same
                    ' position to keep this true.
                    Case "GRADO_DESARROLLO"
                        '2.0R2 Creo una matriz de colores
                        dTColores = New DataTable()
                        dTColores.Columns.Add("CODIGO")
                        dTColores.Columns.Add("COLOR")
                        dTColores.Rows.Add("PSCA", RGB(147, 115, 79))
                        dTColores.Rows.Add("PSCU", RGB(100, 80, 49))
                        dTColores.Rows.Add("PSCN", RGB(255, 255, 200))
                        dTColores.Rows.Add("PSRV", RGB(228, 109, 10))
                        dTColores.Rows.Add("PSSU", RGB(255, 255, 40))
                        dTColores.Rows.Add("PSRP", RGB(230, 255, 255))
                        dTColores.Rows.Add("PSRD", RGB(191, 217, 132))
                        dTColores.Rows.Add("PSRU", RGB(137, 186, 63))
                        dTColores.Rows.Add("PSDT", RGB(141, 252, 197))
                        dTColores.Rows.Add("PVCP", RGB(178, 161, 199))
                        dTColores.Rows.Add("PVCG", RGB(96, 73, 123))
                        dTColores.Rows.Add("PESP", RGB(165, 165, 165))
                        dTColores.Rows.Add("NO", RGB(217, 151, 149))
                        dTColores.Rows.Add("CCGU", RGB(128, 64, 64))

                        ReDim MatrizColores(13)
                        '14 PALETAS (normal)
                        MatrizColores(0) = RGB(147, 115, 79) 'PSCA              
                        MatrizColores(1) = RGB(100, 80, 49) 'PSCU
                        MatrizColores(2) = RGB(255, 255, 200) 'PSCN
                        MatrizColores(3) = RGB(228, 109, 10) 'PSRV
                        MatrizColores(4) = RGB(255, 255, 40) 'PSSU
                        MatrizColores(5) = RGB(230, 255, 255) 'PSRP
                        MatrizColores(6) = RGB(191, 217, 132) 'PSRD
                        MatrizColores(7) = RGB(137, 186, 63) 'PSRU
                        MatrizColores(8) = RGB(141, 252, 197) 'PSDT
                        MatrizColores(9) = RGB(178, 161, 199) 'PVCP
                        MatrizColores(10) = RGB(96, 73, 123) 'PVCG
                        MatrizColores(11) = RGB(165, 165, 165) 'PESP
                        MatrizColores(12) = RGB(217, 151, 149) 'NO
                        MatrizColores(13) = RGB(128, 64, 64) 'CCGU
                    ' The table gets 30 rows but the array only 27 entries, so unlike
                    ' GRADO_DESARROLLO, a row's position is not its palette index. Several codes
                    ' share a colour; for example, NPIS and BALSA both use 16764573.
                    Case "DETECAR"
                        '2.0R2 Creo una matriz de colores
                        dTColores = New DataTable()
                        dTColores.Columns.Add("CODIGO")
                        dTColores.Columns.Add("COLOR")
                        dTColores.Rows.Add("ACT", 10337279)
                        dTColores.Rows.Add("CDES", 59110)
                        dTColores.Rows.Add("CPAR", 10477206)
                        dTColores.Rows.Add("DME", 7385329)
                        dTColores.Rows.Add("NCON", 9934847)
                        dTColores.Rows.Add("NPIS", 16764573)
                        dTColores.Rows.Add("PCON", 11053311)
                        dTColores.Rows.Add("BALSA", 16764573)
                        dTColores.Rows.Add("PCONI", 16290001)
                        dTColores.Rows.Add("PINFR", 12369084)
                        dTColores.Rows.Add("SDES", 12320767)
                        dTColores.Rows.Add("CCUL", 10337279)
                        dTColores.Rows.Add("CPLA", 10337279)
                        dTColores.Rows.Add("CCBP", 10337279)
                        dTColores.Rows.Add("CZES", 10337279)
                        dTColores.Rows.Add("REHAB", 10337279)
                        dTColores.Rows.Add("REFOR", 10337279)
                        dTColores.Rows.Add("CUSO", 10337279)
                        dTColores.Rows.Add("CIC", 10477206)
                        dTColores.Rows.Add("DMA", 7385329)
                        dTColores.Rows.Add("PINFL", 12369084)
                        dTColores.Rows.Add("DESU", 12369084)
                        dTColores.Rows.Add("HSOL", 12369084)
                        dTColores.Rows.Add("PPEOL", 12369084)
                        dTColores.Rows.Add("TIPO", 16756910)
                        dTColores.Rows.Add("RECC", 10477206)
                        ' NULO takes the current value of colorDiferenteConstru when this runs,
                        ' instead of a literal, so it follows whatever that variable holds at call
                        ' time.
                        dTColores.Rows.Add("NULO", colorDiferenteConstru)
                        dTColores.Rows.Add("DOCC", 11599715)
                        dTColores.Rows.Add("DEXT", 5187327)
                        dTColores.Rows.Add("ANTG", 33023)

                        ' Twenty-seven entries, indexes 0 to 26. The '---' comments only split
                        ' them into groups; the array itself has no gaps.
                        ReDim MatrizColores(26)
                        MatrizColores(0) = 10337279
                        MatrizColores(1) = 59110
                        MatrizColores(2) = 10477206
                        MatrizColores(3) = 7385329
                        MatrizColores(4) = 9934847
                        MatrizColores(5) = 16764573
                        MatrizColores(6) = 11053311
                        MatrizColores(7) = 16764573
                        MatrizColores(8) = 16290001
                        MatrizColores(9) = 12369084
                        MatrizColores(10) = 12369084
                        '---
                        MatrizColores(11) = 10337279
                        MatrizColores(12) = 10337279
                        MatrizColores(13) = 10337279
                        MatrizColores(14) = 10337279
                        MatrizColores(15) = 10477206
                        MatrizColores(16) = 7385329
                        MatrizColores(17) = 12369084
                        '---
                        MatrizColores(18) = 12369084
                        MatrizColores(19) = 12369084
                        MatrizColores(20) = 12369084
                        MatrizColores(21) = 16756910
                        MatrizColores(22) = 10477206
                        MatrizColores(23) = colorDiferenteConstru 'NULO
                        MatrizColores(24) = 11599715
                        MatrizColores(25) = 5187327
                        MatrizColores(26) = 33023
                    ' UCase of the name has to give "ANTIGÜEDAD" with the Ü. A name spelt without
                    ' the diaeresis matches no case and leaves the array unchanged.
                    Case "ANTIGÜEDAD"
                        '2.0R1 #15 Creo una matriz de colores

                        ReDim MatrizColores(19)
                        ' Twenty colours that start at white and run through yellows, oranges and
                        ' reds, then blues and greens, to browns.
                        MatrizColores(0) = RGB(255, 255, 255)
                        MatrizColores(1) = RGB(255, 255, 204)
                        MatrizColores(2) = RGB(255, 255, 102)
                        MatrizColores(3) = RGB(255, 204, 0)
                        MatrizColores(4) = RGB(255, 153, 51)
                        MatrizColores(5) = RGB(255, 102, 0)
                        MatrizColores(6) = RGB(255, 0, 0)
                        MatrizColores(7) = RGB(214, 0, 147)
                        MatrizColores(8) = RGB(178, 161, 199)
                        MatrizColores(9) = RGB(102, 153, 255)
                        MatrizColores(10) = RGB(51, 204, 255)
                        MatrizColores(11) = RGB(0, 255, 255)
                        MatrizColores(12) = RGB(0, 255, 153)
                        MatrizColores(13) = RGB(0, 204, 102)
                        MatrizColores(14) = RGB(146, 208, 80)
                        MatrizColores(15) = RGB(204, 204, 0)
                        MatrizColores(16) = RGB(204, 153, 0)
                        MatrizColores(17) = RGB(204, 51, 0)
                        MatrizColores(18) = RGB(153, 102, 0)
                        MatrizColores(19) = RGB(153, 51, 0)

                End Select
                ' Set after the Select whichever case ran, and also when none matched.
                CargaMatrizColores = True
            End If
        Catch
            ' Reached when UBound meets a Nothing array after an unknown inverted name, among
            ' other exceptions. Any entries already written by the failing branch stay in
            ' MatrizColores.
            CargaMatrizColores = False
            Exit Function
        End Try

    End Function

End Module
