' Cadastral helper routines that turn a construction's floor attribute into floor counts and check
' subparcel codes. They also map delegation codes to province numbers and names, and pick a
' projection huso per province or per municipality. AlturasCU1 splits the attribute into blocks
' and reads each block's numeral through ConvertirArabe, which scores each symbol with VerValor.
' GetHuso uses DecideHuso for provinces whose huso depends on the X coordinate. GetHusoMunicipio
' reads the MAPA table and keeps the last delegation, municipality and result in module fields, so
' a repeated call for the same pair skips the query.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports CatObjects


Partial Public Module LibCatastro
    Private straux As String
    Private nAux1 As Integer
    Private nAux2 As Integer
    Private climiti As String

    ''' <summary>
    ''' True only for a trimmed code of at most four characters with no uppercase letters that
    ''' either starts with a to z (Asc 97 to 122) or is entirely numeric. For example "ab" and "12"
    ''' pass, while "A" and "1a" fail, since "1a" neither starts with a letter nor is numeric.
    ''' </summary>
    Public Function CodigoEsSubparcela(ByVal NuevaConstru As String) As Boolean
        NuevaConstru = Trim(NuevaConstru)
        ' Leaving before any assignment returns the Boolean default, so a blank code gives False.
        If NuevaConstru = "" Then Exit Function
        CodigoEsSubparcela = False
        ' LCase changes the text only if it holds an uppercase letter, so any uppercase letter
        ' rejects the code.
        If LCase(NuevaConstru) <> NuevaConstru Then Exit Function
        If Len(NuevaConstru) > 4 Then Exit Function
        Dim Cod As Integer
        Cod = Asc(NuevaConstru)
        If (Cod >= 97 And Cod <= 122) Or IsNumeric(NuevaConstru) Then CodigoEsSubparcela = True
    End Function

    ' TotalAlturasSobre = Suma por la que se tiene que multiplicar la superficie sobre rasante para obtener el total de metros cúbicos.
    Public Function AlturasCU1(ByVal Atributo As String, ByRef Sobre As Double, ByRef Bajo As Double, ByRef Cubierta As Double, Optional ByRef TotalAlturasSobre As Double = 0) As Boolean
        ' Any runtime error jumps to MalDiseño, which zeroes Sobre and Bajo and returns False.
        ' Cubierta and TotalAlturasSobre keep whatever had been accumulated up to that point.
        On Error GoTo MalDiseño

        Dim Pos As Integer
        ' Blocks are stored from index 1, so an attribute with more than 99 separators runs past
        ' the array and ends in MalDiseño.
        Dim Planta(100) As String
        Dim N As Integer
        Dim NumPlantas As Integer
        Dim NP As Integer, Valor As Double
        Dim C As String
        Dim Min As Double
        Dim Max As Double
        Dim AlturaEsta As Double
        Dim AlturasSobreEsta As Double
        Dim SoloSuelo As Boolean
        Dim BajoRasante As Boolean

        NumPlantas = 1
        Sobre = 0
        Bajo = 0
        Cubierta = 0
        TotalAlturasSobre = 0

        ' The result starts as True. An empty block or a block with an unrecognised suffix sets it
        ' to False.
        AlturasCU1 = True

        ' Revisamos si tiene puntos un poco erráticos que creamos que deben interpretarse como sumas.
        If Left(Atributo, 1) = "." Then
            Dim AtrCopia As String
            AtrCopia = ""
            For Pos = 2 To Len(Atributo)
                C = Mid(Atributo, Pos, 1)
                If IsNumeric(C) Then
                    Dim Ultimo As Boolean
                    Ultimo = False
                    If Pos = Len(Atributo) Then
                        Ultimo = True
                    Else
                        C = Mid(Atributo, Pos + 1, 1)
                        Ultimo = Not IsNumeric(C)
                    End If
                    ' This drops the separator that came before the lone digit, so no empty block
                    ' is left at the end.
                    If Ultimo Then AtrCopia = Left(AtrCopia, Len(AtrCopia) - 1)
                    Exit For
                Else
                    AtrCopia = AtrCopia + C
                End If
            Next Pos
            Atributo = AtrCopia
        End If

        ' Both "+" and "." start a new block. For example "II+B" gives Planta(1)="II" and
        ' Planta(2)="B", while "II++B" leaves an empty block that later makes the result False.
        For Pos = 1 To Len(Atributo)
            C = Mid(Atributo, Pos, 1)
            If C = "+" Or C = "." Then 'SALTO DE BLOQUE
                NumPlantas = NumPlantas + 1
            Else
                Planta(NumPlantas) = Planta(NumPlantas) & C
            End If
        Next Pos

        ' Repasamos la información almacenada en cada bloque de plantas (están separados por el caracter "+")
        Min = 0
        Max = 0
        AlturaEsta = 0
        AlturasSobreEsta = 0
        ' Each block adds Min to Sobre and Max to Bajo, adds AlturasSobreEsta to
        ' TotalAlturasSobre, and raises Cubierta to the largest AlturaEsta seen. Cubierta
        ' therefore never exceeds 1.
        For NP = 1 To NumPlantas
            Dim UnPlanta As String
            UnPlanta = UCase(Trim(Planta(NP)))

            ' These block codes add nothing to any total.
            If UnPlanta = "RUINA" _
            Or UnPlanta = "CONS" _
            Or UnPlanta = "P" _
            Or UnPlanta = "VOL" _
            Or UnPlanta = "ESC" _
            Or UnPlanta = "SOLAR" _
            Or UnPlanta = "SUELO" _
            Or UnPlanta = "MAR" _
            Or UnPlanta = "ETQ" _
            Or UnPlanta = "PRG" _
            Or UnPlanta = "JD" _
            Or UnPlanta = "?" _
            Or UnPlanta = "TERRENY" _
            Or UnPlanta = "PAV" _
            Or UnPlanta = "DARSENA" _
                Then ' Caso especial en el que no existe la altura.
                Min = 0
                Max = 0
                AlturaEsta = 0
                AlturasSobreEsta = 0
                SoloSuelo = True

            ElseIf UnPlanta = "B" _
            Or UnPlanta = "T" _
            Or UnPlanta = "TER" _
            Or UnPlanta = "TZA" _
            Or UnPlanta = "POR" _
            Or UnPlanta = "SOP" _
            Or UnPlanta = "PJE" _
            Or UnPlanta = "YSP" _
                Then
                ' These codes count half a floor above grade but weigh 1 in TotalAlturasSobre.
                Min = 0.5
                Max = 0
                AlturaEsta = 0.5
                AlturasSobreEsta = 1
                SoloSuelo = True

            ElseIf UnPlanta = "CO" _
            Or UnPlanta = "EPT" _
            Or UnPlanta = "SS" _
            Or UnPlanta = "ALT" _
            Or UnPlanta = "SILO" _
            Or UnPlanta = "HORREO" _
            Or UnPlanta = "DEP" _
            Or UnPlanta = "TRF" _
            Or UnPlanta = "PRESA" _
                Then
                ' These codes count as one whole floor above grade.
                Min = 1
                Max = 0
                AlturaEsta = 1
                AlturasSobreEsta = 1
                SoloSuelo = True

            ElseIf UnPlanta = "PI" _
            Or UnPlanta = "ZBE" _
            Or UnPlanta = "TEN" _
            Or UnPlanta = "FUT" _
            Or UnPlanta = "ZD" _
            Or UnPlanta = "ZPAV" _
            Or UnPlanta = "YJD" _
            Or UnPlanta = "PTLAN" _
            Or UnPlanta = "GOLF" _
            Or UnPlanta = "CAMPING" _
            Or UnPlanta = "HELIP" _
            Or UnPlanta = "AEROD" _
                Then
                ' These codes add one floor to Sobre but contribute nothing to Cubierta or
                ' TotalAlturasSobre.
                Min = 1
                Max = 0
                AlturaEsta = 0
                AlturasSobreEsta = 0
                SoloSuelo = True

            Else
                ' An empty block, for example from two separators in a row, ends parsing at once.
                ' Sobre and Bajo are zeroed, but Cubierta and TotalAlturasSobre keep their partial
                ' sums.
                If UnPlanta = "" Then
                    AlturasCU1 = False
                    Sobre = 0
                    Bajo = 0
                    Exit Function
                End If

                ' A leading minus sends the block's floors to Bajo instead of Sobre.
                If Mid(UnPlanta, 1, 1) = "-" Then
                    BajoRasante = True
                    UnPlanta = Mid(UnPlanta, 2)
                Else
                    BajoRasante = False
                End If

                ' Extraemos valores
                Dim ValorRomano As String
                Dim ValorArabe As String
                Dim CaracterEncontrado As String
                Dim PosI As Integer
                Dim ValIzquierdas As String
                Dim CaracterExcluido As String
                Dim Incremento As Double

                ValorRomano = ""
                ValorArabe = ""
                ValIzquierdas = ""
                CaracterExcluido = ""
                ' The scan collects the letters I, V, X, L and C as a Roman numeral. Digits are
                ' collected only while no Roman letter has been seen. The first other character
                ' stops the scan and defines the suffix.
                For N = 1 To Len(UnPlanta)
                    CaracterEncontrado = Mid(UnPlanta, N, 1)
                    If CaracterEncontrado = "I" Or CaracterEncontrado = "V" _
                    Or CaracterEncontrado = "X" Or CaracterEncontrado = "L" _
                    Or CaracterEncontrado = "C" Then
                        ValorRomano = ValorRomano & CaracterEncontrado
                    ElseIf IsNumeric(CaracterEncontrado) And ValorRomano = "" Then
                        ValorArabe = ValorArabe & CaracterEncontrado
                    Else
                        ' Miramos todo lo que hay a la derecha y despreciamos espacios o comas intermedios
                        For PosI = Len(UnPlanta) To N Step -1
                            CaracterEncontrado = Mid(UnPlanta, PosI, 1)
                            If CaracterEncontrado = "I" Or CaracterEncontrado = "V" Or CaracterEncontrado = "X" Or CaracterEncontrado = "L" Or CaracterEncontrado = "C" _
                            Or CaracterEncontrado = " " Or CaracterEncontrado = "," Or IsNumeric(CaracterEncontrado) Then
                                ValIzquierdas = CaracterEncontrado & ValIzquierdas
                            Else
                                ' This span runs from the first non-numeral character to the
                                ' rightmost character that is not a numeral, space or comma.
                                CaracterExcluido = Mid(UnPlanta, N, 1 + PosI - N)
                                Exit For
                            End If
                        Next PosI
                        Exit For
                    End If
                Next N

                ' A bare numeral such as "III" counts whole floors.
                If CaracterExcluido = "" And ValIzquierdas = "" Then
                    Incremento = 1
                Else
                    If CaracterExcluido = "B" Or CaracterExcluido = "T" Or CaracterExcluido = "TZA" _
                    Or CaracterExcluido = "POR" Or CaracterExcluido = "SOP" Or CaracterExcluido = "PJE" Or CaracterExcluido = "YSP" Then
                        Incremento = 0.5
                    Else
                        ' The scan reads the V of a VOL suffix as part of the numeral, so the V is
                        ' removed here. For example "IIVOL" becomes "II" with an increment of 1.
                        If Right(ValorRomano, 1) = "V" And CaracterExcluido = "O" And ValIzquierdas = "L" Then
                            ValorRomano = Left(ValorRomano, Len(ValorRomano) - 1)
                            Incremento = 1
                        Else
                            ' For any other suffix, such as a digit after a Roman numeral ("II2"),
                            ' the block contributes 0 floors and the result becomes False, but
                            ' parsing continues with the next block.
                            Incremento = 0
                            AlturasCU1 = False
                        End If
                    End If
                End If

                ' A Roman numeral takes precedence over Arabic digits. A block with neither counts
                ' as 1, so "-" alone adds one floor to Bajo and "-B" adds 0.5.
                If ValorRomano <> "" Then
                    Valor = ConvertirArabe(ValorRomano)
                Else
                    If ValorArabe <> "" Then
                        Valor = Val(ValorArabe)
                    Else
                        Valor = 1
                    End If
                End If
                If BajoRasante Then
                    Max = Valor * Incremento
                    Min = 0
                    AlturasSobreEsta = 0
                Else
                    ' Sobre gets the value scaled by the increment, but TotalAlturasSobre gets the
                    ' unscaled value. For example "IIB" adds 1 to Sobre and 2 to
                    ' TotalAlturasSobre.
                    Min = Valor * Incremento
                    Max = 0
                    AlturasSobreEsta = Valor
                End If
                ' Cubierta is built from this increment, not from the floor count, so it records
                ' only 0, 0.5 or 1.
                AlturaEsta = Incremento
            End If ' Fin de anidación de casos....

            Sobre = Sobre + Min
            Bajo = Bajo + Max

            If AlturaEsta > Cubierta Then Cubierta = AlturaEsta
            TotalAlturasSobre = TotalAlturasSobre + AlturasSobreEsta

        Next NP

        Exit Function
' This is reached on any runtime error in the parsing above.
MalDiseño:

        AlturasCU1 = False
        Sobre = 0
        Bajo = 0


    End Function

    Public Function ConvertirArabe(ByVal Romano As String) As Integer
        Dim Total As Integer
        'SI La cadena está vacía que devuelva 0
        If Len(Romano) = 0 Then ConvertirArabe = 0 : Exit Function

        Dim Rom As String
        Rom = Trim(Romano)

        Dim Simbolo As String
        Dim Valor As Integer
        Dim Valor2 As Integer
        Total = 0
        Do
            Simbolo = Left(Rom, 1)
            Rom = Right(Rom, Len(Rom) - 1)
            Valor = VerValor(Simbolo)
            Simbolo = Left(Rom, 1)
            ' On the last symbol the remaining string is empty, VerValor returns 0, and so the
            ' last symbol is always added.
            Valor2 = VerValor(Simbolo)
            If Valor < Valor2 Then
                Total = Total - Valor
            Else
                Total = Total + Valor
            End If
        Loop Until Len(Rom) = 0
        ConvertirArabe = Total
    End Function

    ''' <summary>
    ''' Symbols not listed, including the empty string, return the Integer default of 0.
    ''' ConvertirArabe relies on this when it reaches the end of the numeral.
    ''' </summary>
    Public Function VerValor(ByVal Simbolo As String) As Integer
        Select Case Simbolo
            Case "I" : VerValor = 1
            Case "V" : VerValor = 5
            Case "X" : VerValor = 10
            Case "L" : VerValor = 50
            Case "C" : VerValor = 100
            Case "D" : VerValor = 500
            Case "M" : VerValor = 1000
            Case "Q" : VerValor = 5000
            Case "H" : VerValor = 10000
        End Select
    End Function

    ''' <summary>
    ''' Accepts "   0", or a four-character string with a leading space whose remaining characters
    ''' all belong to the lowercase set below. For example "  ab" passes, while "  aB" and " a b"
    ''' fail. A string of any other length falls through to TratarError and gives False.
    ''' </summary>
    Public Function ValidaSubParcela(ByVal Subparcela As String) As Boolean
        Dim Pos As Integer
        Dim Solucion As Boolean

        On Error GoTo TratarError

        ' The integer values are converted to Boolean under Option Strict Off: 0 becomes False and
        ' 1 becomes True.
        If Trim(Subparcela) = "" Then ValidaSubParcela = 0 : Exit Function

        ' This special case is needed because "0" is not in the letter set checked below.
        If Subparcela = "   0" Then ValidaSubParcela = 1 : Exit Function

        If Len(Subparcela) = 4 Then
            If Left(Subparcela, 1) <> " " Then Exit Function
            Subparcela = LTrim(Subparcela)
            For Pos = 1 To Len(Subparcela)
                Solucion = False
                ' The binary comparison is case-sensitive, so uppercase letters are rejected.
                If InStr(1, "abcdefghijklmnpqrstuvwz", Mid(Subparcela, Pos, 1), General.CompareMethod.Binary) <> 0 Then Solucion = True

                If Solucion = False Then Exit Function
            Next
            ValidaSubParcela = True
            Exit Function
        End If
' This label is reached both after a runtime error and by plain fall-through when the length is
' not 4.
TratarError:
        ValidaSubParcela = 0
        Exit Function
    End Function

    ''' <summary>
    ''' A three-character gerencia code uses its first two digits as the delegation, and shorter
    ''' codes are read whole with Val. For example "531" gives 53, which is remapped to 11. A code
    ''' longer than three characters only shows a message and is then read whole, so "4601" reaches
    ''' the unknown branch and is returned unchanged.
    ''' </summary>
    Public Function GetProvincia(ByVal gerencia As String) As Integer
        Dim NProv As Integer
        ' sacar prefijo de provincia
        If Len(gerencia) > 3 Then MessageBox.Show("RERROR: gerencia con más de 3 dígitos")
        If Len(gerencia) = 3 Then
            NProv = Val(Left(gerencia, 2))
        Else
            NProv = Val(gerencia)
        End If

        ' Delegations 51 to 56 are remapped to province numbers. Any other value above 50 is
        ' returned as it is after an error message.
        If NProv > 50 Then
            Select Case NProv
                Case 51 : NProv = 30
                Case 52 : NProv = 33
                Case 53 : NProv = 11
                Case 54 : NProv = 36
                Case 55 : NProv = 51
                Case 56 : NProv = 52

                Case Else
                    MessageBox.Show("ERROR: Gerencia desconocida " & gerencia)
            End Select
        End If

        GetProvincia = NProv

    End Function

    ''' <summary>
    ''' Applies the same 51 to 56 remapping as GetProvincia, but to a delegation that is already an
    ''' integer.
    ''' </summary>
    Public Function NumeroProvincia(ByVal Delegacion As Integer) As Integer
        Dim NProv As Integer

        NProv = Delegacion

        If NProv > 50 Then
            Select Case NProv
                Case 51 : NProv = 30
                Case 52 : NProv = 33
                Case 53 : NProv = 11
                Case 54 : NProv = 36
                Case 55 : NProv = 51
                Case 56 : NProv = 52
                Case Else
                    MessageBox.Show("ERROR: Delegación desconocida " & CStr(Delegacion))
            End Select
        End If

        NumeroProvincia = NProv

    End Function
    ''' <summary>
    ''' With no As clause the result is an Object holding a String. Numbers outside 1 to 52 give an
    ''' empty string.
    ''' </summary>
    Public Function NombreProvincia(ByVal nProv As Integer)

        Select Case nProv
            Case 1 ' Alava
                NombreProvincia = "Alava"
            Case 2 ' Albacete
                NombreProvincia = "Albacete"
            Case 3 ' Alicante
                NombreProvincia = "Alicante"
            Case 4 ' Almeria
                NombreProvincia = "Almeria"
            Case 5 ' Avila
                NombreProvincia = "Avila"
            Case 6 ' Badajoz
                NombreProvincia = "Badajoz"
            Case 7 ' Baleares
                NombreProvincia = "Baleares"
            Case 8 ' Barcelona
                NombreProvincia = "Barcelona"
            Case 9 ' Burgos
                NombreProvincia = "Burgos"
            Case 10 ' Caceres
                NombreProvincia = "Caceres"
            Case 11 ' Cadiz
                NombreProvincia = "Cadiz"
            Case 12 ' Castellon
                NombreProvincia = "Castellon"
            Case 13 ' Ciudad Real
                NombreProvincia = "Ciudad Real"
            Case 14 ' Cordoba
                NombreProvincia = "Cordoba"
            Case 15 ' A Coruña
                NombreProvincia = "A Coruña"
            Case 16 ' Cuenca
                NombreProvincia = "Cuenca"
            Case 17 ' Girona
                NombreProvincia = "Girona"
            Case 18 ' Granada
                NombreProvincia = "Granada"
            Case 19 ' Guadalajara
                NombreProvincia = "Guadalajara"
            Case 20 ' Guipuzcoa
                NombreProvincia = "Guipuzcoa"
            Case 21 ' Huelva
                NombreProvincia = "Huelva"
            Case 22 ' Huesca
                NombreProvincia = "Huesca"
            Case 23 ' Jaen
                NombreProvincia = "Jaen"
            Case 24 ' Leon
                NombreProvincia = "Leon"
            Case 25 ' Lleida
                NombreProvincia = "Lleida"
            Case 26 ' Rioja (La)
                NombreProvincia = "Rioja (La)"
            Case 27 ' Lugo
                NombreProvincia = "Lugo"
            Case 28 ' Madrid
                NombreProvincia = "Madrid"
            Case 29 ' Malaga
                NombreProvincia = "Malaga"
            Case 30 ' Murcia
                NombreProvincia = "Murcia"
            Case 31 ' Navarra
                NombreProvincia = "Navarra"
            Case 32 ' Ourense
                NombreProvincia = "Ourense"
            Case 33 ' Asturias
                NombreProvincia = "Asturias"
            Case 34 ' Palencia
                NombreProvincia = "Palencia"
            Case 35 ' Palmas (Las)
                NombreProvincia = "Palmas (Las)"
            Case 36 ' Pontevedra
                NombreProvincia = "Pontevedra"
            Case 37 ' Salamanca
                NombreProvincia = "Salamanca"
            Case 38 ' S.C.Tenerife
                NombreProvincia = "S.C.Tenerife"
            Case 39 ' Cantabria
                NombreProvincia = "Cantabria"
            Case 40 ' Segovia
                NombreProvincia = "Segovia"
            Case 41 ' Sevilla
                NombreProvincia = "Sevilla"
            Case 42 ' Soria
                NombreProvincia = "Soria"
            Case 43 ' Tarragona
                NombreProvincia = "Tarragona"
            Case 44 ' Teruel
                NombreProvincia = "Teruel"
            Case 45 ' Toledo
                NombreProvincia = "Toledo"
            Case 46 ' Valencia
                NombreProvincia = "Valencia"
            Case 47 ' Valladolid
                NombreProvincia = "Valladolid"
            Case 48 ' Vizcaya
                NombreProvincia = "Vizcaya"
            Case 49 ' Zamora
                NombreProvincia = "Zamora"
            Case 50 ' Zaragoza
                NombreProvincia = "Zaragoza"
            Case 51 ' Ceuta
                NombreProvincia = "Ceuta"
            Case 52 ' Melilla
                NombreProvincia = "Melilla"
            Case Else
                NombreProvincia = ""
        End Select

    End Function

    'Esta funcion a pesar de su nombre, en realidad, devuelve el huso parcial a nivel de provincia.
    'ya que el huso completo es: Huso + JOTA parcial. ej: 29 + 6 = 296
    Public Function GetHuso(ByVal Provincia As Integer, ByVal X As Double) As Integer

        ' Provinces that need the X coordinate go through DecideHuso. Cases 1, 20, 31 and 48 have
        ' no entry and fall to Case Else, which warns and returns 30. Any exception returns 0.
        Try
            Select Case Provincia
                Case 2 ' Albacete
                    GetHuso = 30
                Case 3 ' Alicante
                    GetHuso = DecideHuso(30, X)
                Case 4 ' Almeria
                    GetHuso = 30
                Case 5 ' Avila
                    GetHuso = 30
                Case 6 ' Badajoz
                    GetHuso = DecideHuso(29, X)
                Case 7 ' Baleares
                    GetHuso = 31
                Case 8 ' Barcelona
                    GetHuso = 31
                Case 9 ' Burgos
                    GetHuso = 30
                Case 10 ' Caceres
                    GetHuso = DecideHuso(29, X)
                Case 11 ' Cadiz
                    GetHuso = DecideHuso(29, X)
                Case 12 ' Castellon
                    GetHuso = DecideHuso(30, X)
                Case 13 ' Ciudad Real
                    GetHuso = 30
                Case 14 ' Cordoba
                    GetHuso = 30
                Case 15 ' A Coruña
                    GetHuso = 29
                Case 16 ' Cuenca
                    GetHuso = 30
                Case 17 ' Girona
                    GetHuso = 31
                Case 18 ' Granada
                    GetHuso = 30
                Case 19 ' Guadalajara
                    GetHuso = 30
                Case 21 ' Huelva
                    GetHuso = 29
                Case 22 ' Huesca
                    GetHuso = DecideHuso(30, X)
                Case 23 ' Jaen
                    GetHuso = 30
                Case 24 ' Leon
                    GetHuso = DecideHuso(29, X)
                Case 25 ' Lleida
                    GetHuso = 31
                Case 26 ' Rioja (La)
                    GetHuso = 30
                Case 27 ' Lugo
                    GetHuso = 29
                Case 28 ' Madrid
                    GetHuso = 30
                Case 29 ' Malaga
                    GetHuso = 30
                Case 30 ' Murcia
                    GetHuso = 30
                Case 32 ' Ourense
                    GetHuso = 29
                Case 33 ' Asturias
                    GetHuso = DecideHuso(29, X)
                Case 34 ' Palencia
                    GetHuso = 30
                Case 35 ' Palmas (Las)
                    GetHuso = 28 ' El timbre del huso se imprime configurándolo para 29, aunque daremos al FolMap1 como 28.
                Case 36 ' Pontevedra
                    GetHuso = 29
                Case 37 ' Salamanca
                    GetHuso = DecideHuso(29, X)
                Case 38 ' S.C.Tenerife
                    GetHuso = DecideHuso(27, X)
                Case 39 ' Cantabria
                    GetHuso = 30
                Case 40 ' Segovia
                    GetHuso = 30
                Case 41 ' Sevilla
                    GetHuso = DecideHuso(29, X)
                Case 42 ' Soria
                    GetHuso = 30
                Case 43 ' Tarragona
                    GetHuso = 31
                Case 44 ' Teruel
                    GetHuso = DecideHuso(30, X)
                Case 45 ' Toledo
                    GetHuso = 30
                Case 46 ' Valencia
                    GetHuso = DecideHuso(30, X)
                Case 47 ' Valladolid
                    GetHuso = 30
                Case 49 ' Zamora
                    GetHuso = DecideHuso(29, X)
                Case 50 ' Zaragoza
                    GetHuso = DecideHuso(30, X)
                Case 51 ' Ceuta
                    GetHuso = 30
                Case 52 ' Melilla
                    GetHuso = 30

                Case Else
                    MessageBox.Show("ERROR grave: Delegación desconocida. Posiblemente País Vasco o Navarra")
                    GetHuso = 30
            End Select
        Catch ex As Exception
            GetHuso = 0
        End Try
    End Function

    ''' <summary>
    ''' An X below 500000 gives the huso to the right of the given one. For example Valencia (46)
    ''' with X = 450000 gives 31, and with X = 720000 gives 30.
    ''' </summary>
    Private Function DecideHuso(ByVal HusoIzquierdo As Integer, ByVal X As Double) As Integer

        If X < 500000 Then
            DecideHuso = HusoIzquierdo + 1
        Else
            DecideHuso = HusoIzquierdo
        End If

    End Function

    ''' <summary>
    ''' A one-entry cache for GetHusoMunicipio. These start at 0, so a first call with delegation 0
    ''' and municipality 0 returns 0 without running a query.
    ''' </summary>
    Dim h_del, h_mun, h_Huso As Integer
    Public Function GetHusoMunicipio(ByVal Delegacion As Integer, ByVal Municipio As Integer, ByVal Prefijo As String, ByVal ConexionCarto As Object, Optional ByVal Host As String = "?") As Integer
        'Retorna el huso del municipio.
        'Si existe cualquier municipio con la variable COD_TIPO_GRAFIADO = U (Urbano) el huso que se va a mostrar para el municipio es el huso del urbano.
        'Si no hay ningun municipio con la variable COD_TIPO_GRAFIADO = U (Urbano) el huso que se va a mostrar para el municipio es el huso del rural.
        'En el caso que no se hayan cargado los datos geograficos para los dos tipos retorna el que ha cargado.
        'Pruebas:
        '         Delegacion 05 Municipio 213 tiene Huso 30
        '         Delegacion 46 Municipio 013 tiene Huso 296
        '         Delegacion 46 Municipio 250 tiene Huso 296

        Dim ds As DataTable
        Dim sSQL As String
        Dim dRow As DataRow
        Dim xHuso, xHusoU, xHusoR As Integer
        Dim xTipo As String

        Try
            'Mira si ya tiene las variables cargadas de la delegacion junto
            'con el municipio.Si es la misma, no hace nada con lo que retorna
            'los valores ya cargados con eso conseguimos incrementar la velocidad.
            If Delegacion = h_del And Municipio = h_mun Then
                GetHusoMunicipio = h_Huso
                Exit Function
            End If

            ' The default "?" means no host was given, so the suffix is taken from
            ' ConsultaAlfa.NombreHost for this delegation and municipality.
            If Host = "?" Then Host = ConsultaAlfa.NombreHost(Delegacion, Municipio)

            xHusoU = 0
            xHusoR = 0

            ' The table name is "MAPA" followed by the host suffix. Only rows with FECHABAJA equal
            ' to 99999999 are read.
            sSQL = "SELECT PROYE, TIPO " & _
            "FROM MAPA" & Host & " WHERE DELEGACIO = " & Delegacion & " AND MUNICIPIO = " & Municipio & _
            " AND FECHABAJA = 99999999"

            ds = New DataTable
            ' The query runs through G_Paquete.ODBCCartoConnector.
            ds = ejecutaQuery(sSQL, G_Paquete.ODBCCartoConnector, 0, False)

            ' If several rows share a type, the last one read wins. A non-numeric PROYE makes CInt
            ' throw, which ends in the Catch.
            For Each dRow In ds.Rows
                xHuso = CInt(dRow.Item("Proye").ToString)
                xTipo = dRow.Item("Tipo").ToString()
                If xTipo = "U" Then
                    'Huso del Urbano
                    xHusoU = xHuso
                Else
                    'Huso del Rural
                    xHusoR = xHuso
                End If
            Next dRow

            ds.Dispose()

            ' An urban huso is preferred over a rural one. If neither was found, 0 is returned and
            ' cached.
            If xHusoU <> 0 Then
                xHuso = xHusoU
            Else
                xHuso = xHusoR
            End If

            'Grabo la delegacion y el municipio en una variable junto con los datos obtenidos....
            'para cuando vuelva a ser llamada de nuevo esta función no tenga realizar nuevamente la consulta SQL.
            h_del = Delegacion
            h_mun = Municipio
            h_Huso = xHuso

            GetHusoMunicipio = xHuso

        Catch ex As Exception
            ' After the error is shown, the function returns the Integer default of 0.
            ShowError("GetHusoMunicipio", ex, False)
        End Try

    End Function
End Module
