' Converts UTM coordinates into catastral sheet and block codes, locates a municipality's folder
' under a network root, writes .prj projection files, asks the user about printing boundaries and
' cuts a polygon along a 500 m grid. GetRefMan_CoorXY reads digits at fixed positions of the
' coordinates' text form, so it relies on its range checks to fix the digit counts.
' NombreDirectorioMunicipioRedes keeps the arguments and result of its last successful search in
' static variables and returns them unchanged when called again with the same arguments. generaPRJ
' writes one projection file and then copies it once per layer name, so the file must be closed
' before the copies start. TroceaEnKilometros builds grid lines around the polygon's extent and
' hands them to GeomShapeLib.DividePoligono.
Imports CatObjects
Imports System.Data.OleDb
Imports Proj4Net

Imports GeoAPI
Imports GeoAPI.CoordinateSystems.Transformations

Partial Public Module LibCatastro

#Region "Nombres"

    ''' <summary>
    ''' The returned value is only the in-sheet part: at scales 500 and 1000 it is five characters,
    ''' at 5000 it is four. The sheet letters and digits are assembled in HojaCompleta, which is not
    ''' returned. Invalid input gives seven spaces and a runtime error gives "", so callers can tell
    ''' the two apart.
    ''' </summary>
    Function GetRefMan_CoorXY(ByVal XUT As Double, ByVal YUT As Double, ByVal Huso1 As Integer, ByVal ESCALA1 As Integer) As String
        '----------------------------------------------------------------------------------------------------------------------------------------
        ' Devuelve el codigo de la Manzana y la hoja a partir de las coordenadas UTM Usadas en el catastro
        '
        ' Entradas:       
        '	XUT: Coordenada  x
        '	YUT: Coordenada y
        '	ESCALA: Escala de las hojas 500, 1000, 5000 (2000 se trata como 5000)
        '	Huso1: huso
        '----------------------------------------------------------------------------------------------------------------------------------------

        On Error GoTo Errores
        ' The sign and any hundreds are dropped before validation, so -29 and 129 are both handled
        ' as huso 29.
        Huso1 = Math.Abs(Huso1) Mod 100

        Dim SXUt As String
        Dim SYUt As String
        Dim XMay As String
        Dim YMay As String
        Dim SecOct As String
        Dim SHuso As String
        Dim SLetraOct As String
        Dim NumHoja As String
        Dim DHuso As Integer
        Dim DOcXUT As Integer
        Dim SKmX As String
        Dim SHmX As String
        Dim SKmY As String
        Dim SHmY As String
        Dim SCX As String
        Dim SCY As String
        Dim XDUt As Double
        Dim YDUt As Double
        Dim SCuadro As String
        Dim SDecKmX As String
        Dim SDecKmY As String
        Dim SXX As String
        Dim SYY As String
        Dim INumHoj As Integer
        Dim Res As String = ""
        Dim HojaCompleta As String
        Dim INumFila As Integer
        Dim INumCol As Integer
        Dim CX As Integer
        Dim CY As Integer
        Dim RecX As Integer
        Dim RecY As Integer
        Dim INumCuadro As Integer
        Dim SNumCuadro As String

        '===================================================================================================
        '	VALIDACIONES
        '===================================================================================================

        '	Xut
        If XUT < 100000 Or XUT > 900000 Then
            ' All four validation failures return the same seven-space string rather than "".
            GetRefMan_CoorXY = "       "
            Exit Function
        End If

        '	Yut
        If YUT < 3000000 Or YUT > 5000000 Then
            GetRefMan_CoorXY = "       "
            Exit Function
        End If

        '	Huso
        If Huso1 < 27 Or Huso1 > 31 Then
            GetRefMan_CoorXY = "       "
            Exit Function
        End If

        '	ESCALA
        If ESCALA1 = 2000 Then
            ESCALA1 = 5000
        End If

        If ESCALA1 <> 500 And ESCALA1 <> 1000 And ESCALA1 <> 5000 Then
            GetRefMan_CoorXY = "       "
            Exit Function
        End If

        '===================================================================================================
        '	Letra de huso
        '===================================================================================================
        SXUt = Mid(CStr(XUT), 1, Len(CStr(XUT)))
        ' The ranges checked above give X a 6-digit integer part and Y a 7-digit one, so every Mid
        ' below reads a fixed decimal place. For example, 456789 gives "456789" and 4321098 gives
        ' "4321098".
        SYUt = Mid(CStr(YUT), 1, Len(CStr(YUT)))

        XMay = SXUt
        YMay = SYUt

        ' The first X digit, in hundreds of km, picks one letter out of eight. The set of eight
        ' letters depends on huso Mod 3, so neighbouring husos use different letters. Example:
        ' huso 30 (Mod 3 = 0) with X 456789 has first digit 4, which gives "V".
        Select Case Huso1 Mod 3
            Case Is = 0 'HUSOs 30, 33, 36, 39, 42
                Select Case Val(Mid(SXUt, 1, 1))
                    Case Is >= 8
                        SecOct = "Z"
                    Case Is >= 7
                        SecOct = "Y"
                    Case Is >= 6
                        SecOct = "X"
                    Case Is >= 5
                        SecOct = "W"
                    Case Is >= 4
                        SecOct = "V"
                    Case Is >= 3
                        SecOct = "U"
                    Case Is >= 2
                        SecOct = "T"
                    Case Else
                        SecOct = "S"
                End Select
            Case Is = 1 'HUSOs  28, 31, 34, 37, 40,
                Select Case Val(Mid(SXUt, 1, 1))
                    Case Is >= 8
                        SecOct = "H"
                    Case Is >= 7
                        SecOct = "G"
                    Case Is >= 6
                        SecOct = "F"
                    Case Is >= 5
                        SecOct = "E"
                    Case Is >= 4
                        SecOct = "D"
                    Case Is >= 3
                        SecOct = "C"
                    Case Is >= 2
                        SecOct = "B"
                    Case Else
                        SecOct = "A"
                End Select
            Case Is = 2 ' HUSOS 29, 32, 35, 38, 41, 43
                Select Case Val(Mid(SXUt, 1, 1))
                    Case Is >= 8
                        SecOct = "R"
                    Case Is >= 7
                        SecOct = "Q"
                    Case Is >= 6
                        SecOct = "P"
                    Case Is >= 5
                        SecOct = "N"
                    Case Is >= 4
                        SecOct = "M"
                    Case Is >= 3
                        SecOct = "L"
                    Case Is >= 2
                        SecOct = "K"
                    Case Else
                        SecOct = "J"
                End Select
            Case Else
                SecOct = "?"
        End Select

        SHuso = SecOct

        '===================================================================================================
        '	Letra del octante
        '===================================================================================================
        DHuso = Huso1 Mod 2
        ' The parity of huso and the parity of the first Y digit together choose one of four
        ' ten-letter tables. The second Y digit, in hundreds of km, then indexes that table.
        DOcXUT = CInt(Val(Mid(SYUt, 1, 1)) Mod 2)
        If DHuso = 1 And DOcXUT = 0 Then
            ' Example: huso 30 is even and Y 4321098 starts with 4, which is even, so the DHuso =
            ' 0 / DOcXUT = 0 table is used. The second digit is 3, which is below 4 and gives "J".
            Select Case Val(Mid(SYUt, 2, 1))
                Case Is < 1
                    SecOct = "A"
                Case Is < 2
                    SecOct = "B"
                Case Is < 3
                    SecOct = "C"
                Case Is < 4
                    SecOct = "D"
                Case Is < 5
                    SecOct = "E"
                Case Is < 6
                    SecOct = "F"
                Case Is < 7
                    SecOct = "G"
                Case Is < 8
                    SecOct = "H"
                Case Is < 9
                    SecOct = "J"
                Case Is < 10
                    SecOct = "K"
            End Select
        ElseIf DHuso = 0 And DOcXUT = 0 Then
            Select Case Val(Mid(SYUt, 2, 1))
                Case Is < 1
                    SecOct = "F"
                Case Is < 2
                    SecOct = "G"
                Case Is < 3
                    SecOct = "H"
                Case Is < 4
                    SecOct = "J"
                Case Is < 5
                    SecOct = "K"
                Case Is < 6
                    SecOct = "L"
                Case Is < 7
                    SecOct = "M"
                Case Is < 8
                    SecOct = "N"
                Case Is < 9
                    SecOct = "P"
                Case Is < 10
                    SecOct = "Q"
            End Select
        ElseIf DHuso = 1 And DOcXUT = 1 Then
            Select Case Val(Mid(SYUt, 2, 1))
                Case Is < 1
                    SecOct = "L"
                Case Is < 2
                    SecOct = "M"
                Case Is < 3
                    SecOct = "N"
                Case Is < 4
                    SecOct = "P"
                Case Is < 5
                    SecOct = "Q"
                Case Is < 6
                    SecOct = "R"
                Case Is < 7
                    SecOct = "S"
                Case Is < 8
                    SecOct = "T"
                Case Is < 9
                    SecOct = "U"
                Case Is < 10
                    SecOct = "V"
            End Select
        ElseIf DHuso = 0 And DOcXUT = 1 Then
            Select Case Val(Mid(SYUt, 2, 1))
                Case Is < 1
                    SecOct = "R"
                Case Is < 2
                    SecOct = "S"
                Case Is < 3
                    SecOct = "T"
                Case Is < 4
                    SecOct = "U"
                Case Is < 5
                    SecOct = "V"
                Case Is < 6
                    SecOct = "A"
                Case Is < 7
                    SecOct = "B"
                Case Is < 8
                    SecOct = "C"
                Case Is < 9
                    SecOct = "D"
                Case Is < 10
                    SecOct = "E"
            End Select
        Else
            SecOct = "?"
        End If

        SLetraOct = SecOct
        ' Two-letter prefix of the sheet name, for example "V" & "J" = "VJ" for the sample
        ' coordinates above.
        NumHoja = SHuso & SLetraOct

        '===================================================================================================
        ' posición de la coordenada en el octante de 1 km
        '===================================================================================================
        SKmX = Mid(XMay, 3, 1)
        SHmX = Mid(XMay, 4, 1)
        SKmY = Mid(YMay, 4, 1)
        SHmY = Mid(YMay, 5, 1)
        SCX = Mid(XMay, 5, 2)
        SCY = Mid(YMay, 6, 2)

        XDUt = Val(SCX)
        YDUt = Val(SCY)

        ' The 100 m square is split into a 3x3 grid at 33.3 and 66.6. Cells are numbered 1-2-3 up
        ' the left column, 4-5 across the top, 6-7 down the right column, 8 at bottom centre and 9
        ' in the middle. Example: SCX 89 and SCY 98 are both at least 66.6, which gives "5".
        If XDUt >= 66.6 Then
            If YDUt >= 66.6 Then
                SCuadro = "5"
            ElseIf YDUt >= 33.3 Then
                SCuadro = "6"
            Else
                SCuadro = "7"
            End If
        Else
            If XDUt >= 33.3 Then
                If YDUt >= 66.6 Then
                    SCuadro = "4"
                ElseIf YDUt >= 33.3 Then
                    SCuadro = "9"
                Else
                    SCuadro = "8"
                End If
            Else
                If YDUt >= 66.6 Then
                    SCuadro = "3"
                ElseIf YDUt >= 33.3 Then
                    SCuadro = "2"
                Else
                    SCuadro = "1"
                End If
            End If
        End If

        '===================================================================================================
        ' 	Parte entera de la coordenada X de la HOJA (sin decimales)
        '===================================================================================================
        SDecKmX = Mid(XMay, 2, 1)
        ' Tens-of-km digit (X 2nd, Y 3rd) and km digit (X 3rd, Y 4th) of each coordinate. These
        ' are used only to build HojaCompleta.
        SDecKmY = Mid(YMay, 3, 1)
        SXX = Mid(XMay, 3, 1)
        SYY = Mid(YMay, 4, 1)

        '===================================================================================================
        '	Numero de hoja
        '===================================================================================================
        Select Case ESCALA1
            Case 1000
                ' The last three Y digits are metres within the kilometre. Values below 500 fall
                ' in the lower half and give "S"; other values give "N".
                INumHoj = CInt(Val(Mid(YMay, 5, 3)))
                If INumHoj < 500 Then
                    SecOct = "S"
                Else
                    SecOct = "N"
                End If
                ' Example at scale 1000: X 456789 and Y 4321098 give "6" & "7" & "1" & "0" & "5" =
                ' "67105".
                Res = SKmX & SHmX & SKmY & SHmY & SCuadro
                HojaCompleta = NumHoja & SDecKmX & SDecKmY & SXX & SYY & SecOct
            Case 500
                ' HOJA A,B,C,D,E,F,G,H
                INumCol = CInt(Val(Mid(YMay, 5, 3)))
                INumFila = CInt(Val(Mid(XMay, 4, 3)))
                If INumCol < 250 Then
                    If INumFila < 500 Then
                        SecOct = "A"
                    Else
                        SecOct = "B"
                    End If
                ElseIf INumCol < 500 Then
                    If INumFila < 500 Then
                        SecOct = "C"
                    Else
                        SecOct = "D"
                    End If
                ElseIf INumCol < 750 Then
                    If INumFila < 500 Then
                        SecOct = "E"
                    Else
                        SecOct = "F"
                    End If
                Else
                    If INumFila < 500 Then
                        SecOct = "G"
                    Else
                        SecOct = "H"
                    End If
                End If
                ' The returned value is built exactly as at scale 1000. The A-H letter only
                ' affects HojaCompleta.
                Res = SKmX & SHmX & SKmY & SHmY & SCuadro
                HojaCompleta = NumHoja & SDecKmX & SDecKmY & SXX & SYY & SecOct
            Case 5000
                ' Here the last four digits are metres within a 10 km block. Y is cut into
                ' quarters at 2500, 5000 and 7500, and X into halves at 5000.
                INumCol = CInt(Val(Mid(YMay, 4, 4)))
                INumFila = CInt(Val(Mid(XMay, 3, 4)))
                If INumCol < 2500 Then
                    If INumFila < 5000 Then
                        SecOct = "A"
                    Else
                        SecOct = "B"
                    End If
                ElseIf INumCol < 5000 Then
                    If INumFila < 5000 Then
                        SecOct = "C"
                    Else
                        SecOct = "D"
                    End If
                ElseIf INumCol < 7500 Then
                    If INumFila < 5000 Then
                        SecOct = "E"
                    Else
                        SecOct = "F"
                    End If
                Else
                    If INumFila < 5000 Then
                        SecOct = "G"
                    Else
                        SecOct = "H"
                    End If
                End If

                ' CX and CY snap the coordinate down to a 5000 m (X) by 2500 m (Y) cell, and RecX
                ' and RecY are the offsets inside it. Example: 456789 gives CX 455000 and RecX
                ' 1789; 4321098 gives CY 4320000 and RecY 1098.
                CX = CInt(Fix(CDbl(XMay) / 5000) * 5000)
                CY = CInt(Fix(CDbl(YMay) / 2500) * 2500)
                RecX = CInt(CDbl(XMay) - CX)
                RecY = CInt(CDbl(YMay) - CY)
                ' RecX / 1000 and RecY / 500 each truncate to 0..4, so the square number runs from
                ' 1 to 25. Rows go downward as Y grows. Example: 21 + 1 - 5*2 = 12.
                INumCuadro = CInt(21 + Fix(RecX / 1000) - 5 * Fix(RecY / 500))
                ' Pads to two digits so the result always has four characters, for example 7
                ' becomes "07".
                If INumCuadro < 10 Then
                    SNumCuadro = "0" & CStr(INumCuadro)
                Else
                    SNumCuadro = CStr(INumCuadro)
                End If
                Res = "00" & SNumCuadro
                HojaCompleta = "00" & NumHoja & SDecKmX & SDecKmY & SecOct
        End Select

        ' Returns before the Errores label, so the handler runs only when a runtime error jumps to
        ' it.
        Return Res
Errores:
        ' Any runtime error in the conversion is reported and the function returns "" instead of
        ' the seven-space invalid-input value.
        ShowError("LibCatastro.Getrefman_CoorXY", Nothing, False)
        Return ""

    End Function

    ''' <summary>
    ''' Returns the full path of the first directory directly under Raiz whose name starts with the
    ''' 2-digit delegation code followed by the 3-digit municipality code. It returns "" when the
    ''' root is empty or unreachable, when nothing matches, or when an exception occurs.
    ''' </summary>
    Public Function NombreDirectorioMunicipioRedes(ByVal Raiz As String, ByVal CodigoDelegacion As Integer, ByVal CodigoMunicipio As Integer)
        ' Si ya se ha llamado con los mismos datos se devuelve el valor anterior
        Static ultimaRaiz As String
        ' These statics survive between calls and are written only after a successful search, so
        ' failed searches are never cached.
        Static UltimoCodigoDelegacion As Integer
        Static UltimoCodigoMunicipio As Integer
        Static UltimoDMunicipio As String
        Dim DMunicipio As String

        Dim DProvincia As String
        Dim RutaRaiz As String

        Dim atrb As System.IO.FileAttributes
        Try
            ' Cache hit: the same root and codes as the last successful call return the stored
            ' path without touching the file system.
            If ultimaRaiz = Raiz And CodigoDelegacion = UltimoCodigoDelegacion And CodigoMunicipio = UltimoCodigoMunicipio Then
                Return UltimoDMunicipio
            End If
            NombreDirectorioMunicipioRedes = ""

            ' Exits with the "" assigned just above.
            If Raiz = "" Then
                Exit Function
            End If

            RutaRaiz = Trim(Raiz)

            ' Removes one trailing backslash so that each join below inserts exactly one
            ' separator.
            If Right(RutaRaiz, 1) = "\" Then
                RutaRaiz = Left(RutaRaiz, Len(RutaRaiz) - 1)
            End If

            ' The root is checked for existence only when it differs from the last successfully
            ' used root, which avoids repeating the network check for every municipality under the
            ' same root.
            If Raiz <> ultimaRaiz Then
                'Probamos si podemos acceder al directorio
                'No se encuentra es que no existe el directorio
                AseguraConexionRed(RutaRaiz)
                If Dir(RutaRaiz & "\", FileAttribute.Directory) = "" Then
                    Exit Function
                End If

            End If

            'buscamos el directorio del la delegación. 
            Dim strDelegacion As String
            ' Zero-padded codes form the name prefix, for example delegation 8 and municipality 42
            ' give the pattern "08042*".
            strDelegacion = CodigoDelegacion.ToString("00")


            'buscamos el directorio del municipio
            Dim strMunicipio As String
            strMunicipio = CodigoMunicipio.ToString("000")

            DProvincia = Dir(RutaRaiz & "\" & strDelegacion & "*", FileAttribute.Directory)
            DMunicipio = Dir(RutaRaiz & "\" & DProvincia & "\" & strDelegacion & strMunicipio & "*", FileAttribute.Directory)


            ' This must be the last Dir call with a pattern before the loop, because Dir() inside
            ' the loop continues this search.
            DMunicipio = Dir(RutaRaiz & "\" & strDelegacion & strMunicipio & "*", FileAttribute.Directory)


            ' Dir with FileAttribute.Directory can also return plain files, so each match is
            ' checked in turn until a directory is found or the matches run out.
            While DMunicipio <> ""
                Try
                    atrb = System.IO.File.GetAttributes(RutaRaiz & "\" & DMunicipio)
                Catch ex As Exception
                    ShowError("NombreDirectorioMunicipioRedes", ex, True)
                End Try
                ' Only entries with the Directory attribute are accepted, whatever other
                ' attributes they also carry. Plain files are skipped.
                If (atrb And System.IO.FileAttributes.Directory) = System.IO.FileAttributes.Directory Then Exit While
                ' Calling Dir() without arguments returns the next entry matching the same
                ' pattern, or "" when none remain.
                DMunicipio = Dir()
            End While
            'por si acaso el nombre del municipio ha cambiado
            If DMunicipio = "" Then
                Exit Function
            Else
                ' The first matching directory wins, and the arguments and result are stored for
                ' the cache check at the top.
                NombreDirectorioMunicipioRedes = RutaRaiz & "\" & DMunicipio

                ultimaRaiz = Raiz
                UltimoCodigoDelegacion = CodigoDelegacion
                UltimoCodigoMunicipio = CodigoMunicipio
                UltimoDMunicipio = NombreDirectorioMunicipioRedes
            End If
        Catch ex As Exception
            ' Any exception gives "" and leaves the cache as it was.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Genera un .prj con el sistema de coordenadas indicado 
    ''' </summary>
    ''' <param name="Proye">Código de la proyección: 27..31, -29..-31, 3785, 23029, 23030, 23031, 25829, 25830, 25831, 32627, 32628, 32629, 32630 y 32631</param>
    ''' <param name="rutaPRJ">Ruta a donde se va a exportar el prj</param>
    ''' <param name="colLayer">Colección con los nombres de capas para generarles un .prj con el mismo</param>
    ''' <returns>True si no ha habido errores, false en caso contrario</returns>
    Public Function generaPRJ(ByVal Proye As Integer, ByVal rutaPRJ As String, Optional ByVal colLayer As CatObjects.Strings = Nothing) As Boolean
        ' Held outside the Try so the Catch block can close it if writing or copying fails.
        Dim StreamWriter As System.IO.StreamWriter = Nothing
        Try
            ' An existing file is kept as it is and reported as success. In that case no per-layer
            ' copies are made, because the function exits before the loop.
            If ExisteFichero(rutaPRJ) Then
                generaPRJ = True
                Exit Function
            End If

            StreamWriter = New System.IO.StreamWriter(rutaPRJ)

            ' Each projection has two accepted codes. Positive 27 and 28 give WGS 84 zones 27N and
            ' 28N, negative 29 to 31 give ED 1950 zones, and positive 29 to 31 give ETRS 1989
            ' zones, each together with its four- or five-digit code. Any other code writes
            ' nothing, so the file is created empty.
            Select Case Proye
                Case 27, 32627
                    StreamWriter.WriteLine("PROJCS[""WGS_1984_UTM_Zone_27N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137,298.257223563]],PRIMEM[""Greenwich"",0],UNIT[""Degree"",0.017453292519943295]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000],PARAMETER[""False_Northing"",0],PARAMETER[""Central_Meridian"",-21],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0],UNIT[""Meter"",1]]")
                Case 28, 32628
                    StreamWriter.WriteLine("PROJCS[""WGS_1984_UTM_Zone_28N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137,298.257223563]],PRIMEM[""Greenwich"",0],UNIT[""Degree"",0.017453292519943295]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000],PARAMETER[""False_Northing"",0],PARAMETER[""Central_Meridian"",-15],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0],UNIT[""Meter"",1]]")
                Case -29, 23029
                    StreamWriter.WriteLine("PROJCS[""ED_1950_UTM_Zone_29N"",GEOGCS[""GCS_European_1950"",DATUM[""D_European_1950"",SPHEROID[""International_1924"",6378388,297]],PRIMEM[""Greenwich"",0],UNIT[""Degree"",0.017453292519943295]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000],PARAMETER[""False_Northing"",0],PARAMETER[""Central_Meridian"",-9],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0],UNIT[""Meter"",1]]")
                Case -30, 23030
                    StreamWriter.WriteLine("PROJCS[""ED_1950_UTM_Zone_30N"",GEOGCS[""GCS_European_1950"",DATUM[""D_European_1950"",SPHEROID[""International_1924"",6378388,297]],PRIMEM[""Greenwich"",0],UNIT[""Degree"",0.017453292519943295]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000],PARAMETER[""False_Northing"",0],PARAMETER[""Central_Meridian"",-3],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0],UNIT[""Meter"",1]]")
                Case -31, 23031
                    StreamWriter.WriteLine("PROJCS[""ED_1950_UTM_Zone_31N"",GEOGCS[""GCS_European_1950"",DATUM[""D_European_1950"",SPHEROID[""International_1924"",6378388,297]],PRIMEM[""Greenwich"",0],UNIT[""Degree"",0.017453292519943295]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000],PARAMETER[""False_Northing"",0],PARAMETER[""Central_Meridian"",3],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0],UNIT[""Meter"",1]]")
                Case 29, 25829
                    StreamWriter.WriteLine("PROJCS[""ETRS_1989_UTM_Zone_29N"",GEOGCS[""GCS_ETRS_1989"",DATUM[""D_ETRS_1989"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-9.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
                Case 30, 25830
                    StreamWriter.WriteLine("PROJCS[""ETRS_1989_UTM_Zone_30N"",GEOGCS[""GCS_ETRS_1989"",DATUM[""D_ETRS_1989"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-3.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
                Case 31, 25831
                    StreamWriter.WriteLine("PROJCS[""ETRS_1989_UTM_Zone_31N"",GEOGCS[""GCS_ETRS_1989"",DATUM[""D_ETRS_1989"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",3.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
                Case 32629
                    StreamWriter.WriteLine("PROJCS[""WGS_1984_UTM_Zone_29N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-9.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
                Case 32630
                    StreamWriter.WriteLine("PROJCS[""WGS_1984_UTM_Zone_30N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-3.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
                Case 32631
                    StreamWriter.WriteLine("PROJCS[""WGS_1984_UTM_Zone_31N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",3.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
                Case 3785
                    StreamWriter.WriteLine("PROJCS[""Popular Visualisation CRS / Mercator"",GEOGCS[""Popular Visualisation CRS"",DATUM[""D_Popular_Visualisation_Datum"",SPHEROID[""Popular_Visualisation_Sphere"",6378137,0]],PRIMEM[""Greenwich"",0],UNIT[""Degree"",0.017453292519943295]],PROJECTION[""Mercator""],PARAMETER[""central_meridian"",0],PARAMETER[""scale_factor"",1],PARAMETER[""false_easting"",0],PARAMETER[""false_northing"",0],UNIT[""Meter"",1]]")
            End Select
            ' Closed before copying so that the text is flushed to disk and the file can be read
            ' by CopyFile.
            StreamWriter.Close()

            If colLayer IsNot Nothing Then


                ' Each layer gets an identical copy named after the layer, in the same folder as
                ' rutaPRJ. The True argument overwrites an existing copy.
                For Each NomLayer As Object In colLayer
                    'Generamos el prj para la capa
                    Dim rutaPRJLayer As String = dirName(rutaPRJ) & "\" & CStr(NomLayer) & ".PRJ"
                    My.Computer.FileSystem.CopyFile(rutaPRJ, rutaPRJLayer, True)

                Next
            End If
            ' Reached only when writing and every copy succeeded. Any exception skips this, so the
            ' function returns False.
            generaPRJ = True

        Catch ex As Exception
            ' Closes the writer if the failure happened before the Close call above. The function
            ' result stays False.
            If StreamWriter IsNot Nothing Then StreamWriter.Close()
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Asks the user whether to print with boundaries and returns True only for an affirmative
    ''' answer.
    ''' </summary>
    Public Function ConLinderos() As Boolean
        Dim imprimeLinderos As String = InputBox("Desea imprimir con linderos? (Si/No)", "Impresión CEDG", "Si")
        ' After trimming and upper-casing, only "S", "SI" and "SÍ" count as yes. Cancel, an empty
        ' answer or any other text gives False.
        Return UCase(Trim(imprimeLinderos)) = "S" Or UCase(Trim(imprimeLinderos)) = "SI" Or UCase(Trim(imprimeLinderos)) = "SÍ"
    End Function
    ''' <summary>
    ''' Trocea una parcela en cuadrados de 500 x 500 m
    ''' </summary>
    ''' <param name="Trozo">Polígono a trocear</param>
    ''' <returns>Un conjunto de Poligonos</returns>
    Public Function TroceaEnKilometros(ByVal Trozo As CatObjects.Polygon) As CatObjects.Collection
        ' Returns the pieces of the polygon cut at every 500 m grid line, or Nothing when the cut
        ' fails.
        Try
            ' A polygon narrower and lower than 500 m is returned whole as a one-item collection,
            ' even if it crosses a grid line.
            If Trozo.Extent.Width < 500 And Trozo.Extent.Height < 500 Then
                TroceaEnKilometros = New CatObjects.Collection
                TroceaEnKilometros.Add(Trozo, "", "")
                Exit Function
            End If
            Dim lineas As New CatObjects.Collection
            Dim Extent As CatObjects.Rectangle
            Extent = Trozo.Extent

            ' The range starts one grid step before the left edge and ends two steps after the
            ' right edge, so the lines cover the extent with a margin. Example: Left 1200 and
            ' Right 2300 give X1 from 1 to 6, so lines at X 500 to 3000.
            For X1 As Integer = CInt(Fix(Extent.Left / 500) - 1) To CInt(Fix(Extent.Right / 500) + 2)

                'Vertical
                Dim Lin2 As New CatObjects.Line
                Dim Part21 As New CatObjects.Points
                Dim Pt21 As New CatObjects.Point


                Pt21.X = X1 * 500.0
                ' Each vertical line reaches 1 unit below and above the extent, so it fully
                ' crosses the polygon.
                Pt21.Y = Extent.Bottom - 1
                Part21.Add(Pt21, "")


                Pt21 = New CatObjects.Point()
                Pt21.X = X1 * 500.0
                Pt21.Y = Extent.Top + 1
                Part21.Add(Pt21, "")
                Lin2.Parts.Add(Part21, "")


                lineas.Add(Lin2, "", "")
            Next


            ' Same construction for horizontal lines at multiples of 500 in Y, each reaching 1
            ' unit past the left and right edges.
            For Y1 As Integer = CInt(Fix(Extent.Bottom / 500) - 1) To CInt(Fix(Extent.Top / 500) + 2)
                'Horizontal
                Dim Lin3 As New CatObjects.Line
                Dim Part31 As New CatObjects.Points
                Dim Pt31 As New CatObjects.Point


                Pt31.X = Extent.Left - 1
                Pt31.Y = Y1 * 500.0
                Part31.Add(Pt31, "")


                Pt31 = New CatObjects.Point()
                Pt31.X = Extent.Right + 1
                Pt31.Y = Y1 * 500.0
                Part31.Add(Pt31, "")
                Lin3.Parts.Add(Part31, "")

                lineas.Add(Lin3, "", "")
            Next
            ' If the first call returns Nothing, the cut is retried with a different first
            ' tolerance. The second tolerance is the same in both calls.
            TroceaEnKilometros = GeomShapeLib.DividePoligono(Trozo, lineas, 0.0099, 0.00005)
            If TroceaEnKilometros Is Nothing Then
                TroceaEnKilometros = GeomShapeLib.DividePoligono(Trozo, lineas, 0.0001, 0.00005)
            End If

            ' Throwing here sends the failure through the Catch block below, so it is reported the
            ' same way as any other error.
            If TroceaEnKilometros Is Nothing Then
                Throw New Exception("ERROR: TroceaEnKilometros es Nothing")

            End If
        Catch ex As Exception
            ShowError("TroceaEnKilometros", ex, True)
            ' On any failure callers receive Nothing, not an empty collection.
            TroceaEnKilometros = Nothing

        End Try

    End Function


End Module
