' Turns use codes into drawing colours, heights and paint flags, and writes the ASC summary file
' for a DXF drawing. dameDestinoPS and dameTipoLocal reduce a code to a family in the same way,
' then return either a colour with surface flags or a readable label. dameDestinoPG gives the
' colour and elevation of a parcel attribute. crearAsc loads the drawing's text, centroid and line
' tables and derives provLoc and codMun from the file or folder names. It then totals the floor-0
' areas, weighted by height, and writes a fixed header followed by one block per floor.
Imports System.IO
Imports CatObjects
Imports System.Text

Partial Public Class validarFXCU1

    ''' <summary>
    ''' Reduces Destino to a use family and returns the colour, which surfaces to paint, the wall
    ''' height and the floor elevation through its ByRef arguments. For example, Planta 3 gives
    ''' Altura (3 - 1) * 2.95 = 5.9 as text. Any failure goes to ShowError, and the arguments keep
    ''' whatever had been set up to that point.
    ''' </summary>
    Private Sub dameDestinoPS(ByRef Destino As String, ByRef Altura As String, ByRef Color As String, ByRef Planta As Object, ByRef pintaSuelo As Boolean, ByRef pintaTecho As Boolean, ByRef pintaParedes As Boolean, ByRef alturaPared As Double)
        Try
            Dim pal As String
            pal = UCase(Trim(Destino))
            ' Only the text GetFirstWord returns for the "." separator is classified, upper-cased
            ' and without surrounding spaces.
            pal = GetFirstWord(pal, ".", True)

            ' Three letters are enough to tell the full codes from the families: "KPSX" becomes
            ' "KPS", while "KAB" becomes "K".
            pal = Left(pal, 3)
            ' COM, ESC, KPS, PTO, POR, TZA and YSP keep all three letters. Codes starting with A,
            ' V, M or R are not reduced, so "VIV" falls to Case Else.
            If Left(pal, 1) = "C" And pal <> "COM" Then pal = "C"
            If Left(pal, 1) = "E" And pal <> "ESC" Then pal = "E"
            If Left(pal, 1) = "G" Then pal = "G"
            If Left(pal, 1) = "I" Then pal = "I"

            If Left(pal, 1) = "K" And pal <> "KPS" Then pal = "K"
            If Left(pal, 1) = "O" Then pal = "O"
            If Left(pal, 1) = "P" And pal <> "PTO" And pal <> "POR" Then pal = "P"
            If Left(pal, 1) = "T" And pal <> "TZA" Then pal = "T"
            If Left(pal, 1) = "Y" And pal <> "YSP" Then pal = "Y"

            ' These are the defaults for a normal storey, with every surface drawn and a 2.95
            ' wall; the cases below only switch off or lower what differs.
            pintaSuelo = True
            pintaTecho = True
            pintaParedes = True
            alturaPared = 2.95
            Altura = (Planta - 1) * alturaPared  'Esto es el suelo

            Select Case pal
                ' Color is not assigned here, so the caller's previous value stays in place for
                ' these codes.
                Case "PTO", "HUE"
                    pintaSuelo = False
                    pintaTecho = False
                    pintaParedes = False
                Case "COM", "ACC", "ESC"
                    Color = "comun"
                Case "V"
                    Color = "vivienda"
                Case "TZA"
                    Color = "vivienda"
                    ' Terraces get a low 1.5 parapet and are left open above.
                    alturaPared = 1.5
                    pintaTecho = False
                Case "SOP", "POR", "YSP"
                    Color = "vivienda"
                    pintaParedes = False
                Case "AAP", "A"
                    Color = "aparcamiento"
                Case "AAL", "AES"
                    Color = "almacen"
                Case "C"
                    Color = "comercio"
                Case "E"
                    Color = "enseñanza"
                Case "G"
                    Color = "turismo"
                Case "I"
                    Color = "industrial"
                ' Pools, sports areas and lots are drawn as a 0.2 border with no ceiling and no
                ' walls.
                Case "KPS"
                    Color = "piscina"
                    alturaPared = 0.2
                    pintaTecho = False
                    pintaParedes = False
                Case "K"
                    Color = "deportivo"
                    alturaPared = 0.2
                    pintaTecho = False
                    pintaParedes = False
                Case "M"
                    Color = "solar"
                    alturaPared = 0.2
                    pintaTecho = False
                    pintaParedes = False
                Case "O"
                    Color = "oficina"
                Case "P"
                    Color = "publico"
                Case "R"
                    Color = "religioso"
                Case "T"
                    Color = "espectaculo"
                Case "Y"
                    Color = "otros"
                ' Any code that is not listed, including a blank one, is drawn as housing with the
                ' default flags.
                Case Else
                    Color = "vivienda"
            End Select

        Catch exc As Exception
            ShowError("dameDespinoPS", exc, True)
        End Try
    End Sub
    ''' <summary>
    ''' Chooses the colour for a parcel attribute and the elevation of its layer: two floors below
    ''' grade give 2 * 3 + 0.1 = 6.1. Codes are compared case-sensitively, and each early Exit Sub
    ''' leaves the colour that was last assigned.
    ''' </summary>
    Private Sub dameDestinoPG(ByRef Atributo As String, ByRef Altura As String, ByRef Color As String, ByRef plantasBajo As Integer)

        Altura = plantasBajo * 3 + 0.1    'Esto es el suelo
        'Normalmente.

        Dim pal2 As String
        Dim pal3 As String
        Dim pal As String
        pal = Left(Atributo, 1)

        ' pg-sobre is kept for codes starting with I, V or X, for combined codes containing +I, +V
        ' or +X, and for the prefixes tested below.
        Color = "pg-sobre"
        If pal = "I" Or pal = "V" Or pal = "X" Then Exit Sub

        If InStr(Atributo, "+I", CompareMethod.Binary) Then Exit Sub
        If InStr(Atributo, "+V", CompareMethod.Binary) Then Exit Sub
        If InStr(Atributo, "+X", CompareMethod.Binary) Then Exit Sub


        pal3 = Left(Atributo, 3)
        If pal3 = "TZA" Or pal3 = "TER" Or pal3 = "SOP" Or pal3 = "PJE" Then Exit Sub
        If pal = "T" Or pal = "B" Or pal3 = "ESC" Then Exit Sub
        If pal3 = "EPT" Or pal3 = "TRF" Then Exit Sub

        pal2 = Left(Atributo, 2)
        If pal2 = "CO" Then Exit Sub

        ' A leading minus, SS, or exactly ZPAV marks ground below grade; everything else starts as
        ' garden and is refined.
        If pal = "-" Or pal2 = "SS" Or Atributo = "ZPAV" Then
            Color = "pg-bajo"
        Else
            Color = "pg-jardin"
            If pal2 = "JD" Or pal3 = "PRG" Or pal3 = "GON" Then Exit Sub
            If pal2 = "ZD" Or pal3 = "FUT" Or pal3 = "TEN" Then Exit Sub
            If pal2 = "PI" Or pal3 = "ETQ" Or pal3 = "DEP" Then
                Color = "pg-piscina"
            Else
                Color = "pg-solar"
                ' Atributo is trimmed only here, and because it is ByRef the caller sees the
                ' trimmed text; the earlier prefix tests used it untrimmed.
                Atributo = Trim(Atributo)
                If Atributo = "P" Or Atributo = "POR" Or Atributo = "PATIO" Then Exit Sub
                If Atributo = "MAR" Or Atributo = "RUINA" Then Exit Sub
                If Atributo = "SOLAR" Then Exit Sub
                If Atributo = "SUELO" Then Exit Sub
                If Atributo = "TERRENY" Or Atributo = "PAV" Then Exit Sub
                ' pal was taken before trimming. An ASCII lowercase first letter (codes 97 to 122)
                ' marks crop land, so "ol" becomes pg-cultivo while "OL" stays pg-sobre.
                If Asc(pal) >= 97 And Asc(pal) <= 122 Then
                    Color = "pg-cultivo"
                Else
                    Color = "pg-sobre"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Devuelve la descripcion del tipo
    ''' </summary>
    Private Function dameTipoLocal(ByRef usoCentroide As String) As String
        Dim pal As String

        ' Because usoCentroide is ByRef, the caller is left with the upper-cased first three
        ' characters of the text GetFirstWord returns, and a second call gives the same label.
        usoCentroide = UCase(Trim(usoCentroide))
        usoCentroide = GetFirstWord(usoCentroide, ".", True)
        usoCentroide = Left(usoCentroide, 3)

        pal = usoCentroide
        ' The families are reduced to one letter as in dameDestinoPS, so "CAL" is "Comercio".
        If Left(pal, 1) = "C" And pal <> "COM" Then pal = "C"
        If Left(pal, 1) = "E" And pal <> "ESC" Then pal = "E"
        If Left(pal, 1) = "G" Then pal = "G"
        If Left(pal, 1) = "I" Then pal = "I"
        If Left(pal, 1) = "K" And pal <> "KPS" Then pal = "K"
        If Left(pal, 1) = "O" Then pal = "O"
        If Left(pal, 1) = "P" And pal <> "PTO" And pal <> "POR" Then pal = "P"
        If Left(pal, 1) = "T" And pal <> "TZA" Then pal = "T"
        If Left(pal, 1) = "Y" And pal <> "YSP" Then pal = "Y"
        ' PTO, HUE, unknown codes and Y all give "Local", and YSP gives a lowercase "vivienda".
        Select Case pal
            Case "COM", "ACC", "ESC"
                Return "Local COMUN"
            Case "V"
                Return "Vivienda"
            Case "TZA"
                Return "Terraza"
            Case "SOP"
                Return "Soportal"
            Case "POR"
                Return "Porche"
            Case "YSP"
                Return "vivienda"
            Case "AAP", "A"
                Return "Aparcamiento"
            Case "AAL", "AES"
                Return "Almacén"
            Case "C"
                Return "Comercio"
            Case "E"
                Return "Enseñanza"
            Case "G"
                Return "Turismo"
            Case "I"
                Return "Industrial"
            Case "KPS"
                Return "Piscina"
            Case "K"
                Return "Deportivo"
            Case "M"
                Return "Solar"
            Case "O"
                Return "Oficina"
            Case "P"
                Return "Publico"
            Case "R"
                Return "Religioso"
            Case "T"
                Return "Espectaculo"
            Case "Y"
                Return "Local"
            Case Else
                Return "Local"
        End Select
    End Function
    ''' <summary>
    ''' Builds DirectorioInicio\name.ASC from the DXF's tables and returns True once it is written.
    ''' fileDXF loses its extension in the caller's variable too. If the tables fail to load it logs
    ''' and returns False; on any later exception it closes the writer, reports through ShowError
    ''' and returns the Boolean default, False.
    ''' </summary>
    Private Function crearAsc(ByRef fileDXF As String, ByRef DirectorioInicio As String, ByRef restoDatos As Strings, ByRef swLog As StreamWriter) As Boolean

        Dim sw As StreamWriter
        Dim dtTextos As DataTable
        Dim dtLineas As DataTable
        Dim dtCentroides As DataTable

        Dim x As Integer
        Dim sumaSup As Integer
        Dim dr() As DataRow

        Dim alturaCubierta As Double, alturaBajo As Double
        Dim supSobre As Double, supBajo As Double, SupTotCub As Double

        Dim provLoc As String
        Dim codMun As String
        Dim dirPadre As String


        Dim partCat As Integer
        Dim partCatC As String

        Dim nPlanta As Integer
        Dim Planta As Integer
        Dim x2 As Integer
        Dim alturaSobre As Double


        Try

            fileDXF = NoExten(fileDXF)

            If Not rellenaRecordset(dtTextos, dtCentroides, dtLineas, swLog, DirectorioInicio + fileDXF) Then
                GenLog(swLog, ListaDeErrores.ER_CreacionASC, "Error en la creación de los recordset de Textos, Centroides o Lineas", fileDXF)
                Return False
            End If

            ' Short names take both codes from the folder path. Which folder gives which code
            ' depends on whether the last folder name is longer than 8 characters, and the parent
            ' folder is found by cutting the last 8 characters off DirectorioInicio.
            If Len(fileDXF) < 14 Then
                'Es el primero y no me deja guardar el fichero DXF con un nombre distinto al original.
                If Len(FileName(DirectorioInicio)) > 8 Then
                    codMun = Left(FileName(DirectorioInicio), 5)

                    dirPadre = Left(DirectorioInicio, Len(DirectorioInicio) - 8)
                    provLoc = Left(FileName(dirPadre), 9)

                Else
                    provLoc = Left(FileName(DirectorioInicio), 7)
                    dirPadre = Left(DirectorioInicio, Len(DirectorioInicio) - 8)
                    codMun = Left(FileName(dirPadre), 7)

                End If

            Else
                'Son los siguientes. El formato viene de aplicar las coordenadas y el DXF será como 46215cc999xx_y_z_t.DXF
                provLoc = Left(fileDXF, 7)
                ' Longer names carry both codes: the first 7 characters of the name and the last 7
                ' of the name without its extension.
                codMun = Right(NoExten(fileDXF), 7)

            End If

            'Calculo de las superficies y Altura del centroide.
            dr = dtLineas.Select("PLANTA=0")

            ' Only floor-0 rows feed the totals: sumaSup adds the raw areas, while supSobre and
            ' supBajo add them weighted by height.
            For partCat = 0 To dr.Length - 1

                sumaSup = sumaSup + dr(partCat)("Superficie")

                'Esto es la super cubierta
                Dim sUso As String
                sUso = dr(partCat)("Uso")

                ' Uses starting with a dot are first translated by AlturasCU1Maclada with part of
                ' the codes. It gets the last 5 of codMun when EsRustica holds, otherwise the last
                ' 3 of provLoc when codMun starts with "00" and is not all zeros, and the last 2
                ' in any other case. An empty translation keeps the original use.
                If Left(sUso, 1) = "." Then
                    If EsRustica(provLoc, codMun) Then
                        partCatC = Right(codMun, 5)
                    Else
                        If Left(codMun, 2) = "00" And codMun <> "0000000" Then
                            partCatC = Right(provLoc, 3)
                        Else
                            partCatC = Right(provLoc, 2)
                        End If
                    End If

                    sUso = AlturasCU1Maclada(sUso, partCatC)
                    If sUso = "" Then sUso = dr(partCat)("Uso")
                End If

                ' Each area is weighted by the code's heights above and below grade. For example, height 2
                ' on 50 m² adds 100. Unknown codes add the bare area.
                If AlturasCU1(sUso, alturaSobre, alturaBajo, alturaCubierta, 0) Then

                    supSobre = supSobre + (alturaSobre * CDbl(dr(partCat)("Superficie")))
                    supBajo = supBajo + (alturaBajo * CDbl(dr(partCat)("Superficie")))
                Else
                    supSobre = supSobre + CDbl(dr(partCat)("Superficie"))
                End If

            Next

            Dim rutaDXF As String
            ' The ASC file goes next to the DXF with the same base name, is written in
            ' Windows-1252, and replaces any existing file.
            rutaDXF = DirectorioInicio + "\" + NoExten(fileDXF) + ".ASC"

            sw = New StreamWriter(rutaDXF, False, Encoding.GetEncoding(1252))
            ' restoDatos supplies the first values, padded on the left with zeros: "7" becomes
            ' "07" here and "12" becomes "012" two lines below.
            sw.WriteLine(restoDatos(0).PadLeft(2, "0"))
            sw.WriteLine("")
            sw.WriteLine(restoDatos(1).PadLeft(3, "0"))
            sw.WriteLine(restoDatos(2))
            sw.WriteLine("00000")
            sw.WriteLine("")
            sw.WriteLine("")
            sw.WriteLine("0000")
            sw.WriteLine("")
            sw.WriteLine(UCase(provLoc))
            sw.WriteLine(UCase(codMun))
            sw.WriteLine("DR")
            sw.WriteLine("00000")
            sw.WriteLine("")
            sw.WriteLine("IZ")
            sw.WriteLine("00000")
            sw.WriteLine("")
            sw.WriteLine("FD")
            sw.WriteLine("00000")
            sw.WriteLine("")
            sw.WriteLine("0")

            Dim fechadxf As String
            ' The DXF's last access time is turned into text with the current culture. The first
            ' six characters are kept and the year is cut to its last two digits, so a
            ' day/month/year culture gives a dd/MM/yy value.
            fechadxf = File.GetLastAccessTime(DirectorioInicio + "\" + fileDXF + ".DXF")

            sw.WriteLine(Left(fechadxf, 6) + Right(Year(CDate(fechadxf)), 2))
            ' The raw floor-0 total is written as seven digits, so 250 gives "0000250".
            sw.WriteLine(sumaSup.ToString("0000000"))

            Dim Superficie As String
            ' Each weighted total is formatted with seven integer and two decimal digits before
            ' the GetFirstWord results are joined. The third total is the sum of the areas above
            ' and below grade.
            Superficie = supSobre.ToString("0000000.00")
            sw.WriteLine(GetFirstWord(Superficie, ",", True) + GetFirstWord(Superficie, ",", True))

            Superficie = supBajo.ToString("0000000.00")
            sw.WriteLine(GetFirstWord(Superficie, ",", True) + GetFirstWord(Superficie, ",", True))   'INCENTIVOS

            Superficie = (supSobre + supBajo).ToString("0000000.00")
            sw.WriteLine(GetFirstWord(Superficie, ",", True) + GetFirstWord(Superficie, ",", True))

            SupTotCub = 0

            'Cogemos el valor más alto que sea de la tabla de centroides. 
            'Esto puede ser un problema si tenemos plantas con I en el centroide.
            'Y cotas incorrectas si no existe coincidencia con el valor más alto
            dtLineas = OrdenaDataTable(dtLineas, "PLANTA DESC")
            ' After the descending sort, the first row holds the highest floor number, which
            ' becomes the floor count. Floors are numbered from 1 up to it, so floor 0 appears
            ' only in the totals.
            nPlanta = dtLineas.Rows(0)("Planta")
            sw.WriteLine(nPlanta.ToString().PadLeft(2, "0"))


            For Planta = 1 To nPlanta

                'Obtenemos el Publicador de la planta
                dr = dtLineas.Select("PLANTA = " + Planta.ToString + " AND USO <> 'PTO'")
                Dim dPub() As DataRow
                Dim sPub As String
                Dim numLineas As Integer
                Dim sCodigos As String
                ' A TP text gives the count of the floors it names; without one, the floor gets a
                ' generic name and a count of 1.
                dPub = dtCentroides.Select("PLANTA = " + Planta.ToString + " AND TIPO = 'TP'")
                If dPub.Length <> 0 Then
                    sPub = dPub(0)("texto")
                    x = 0
                    sCodigos = ExtraeCodigosPlantas(sPub, x)
                Else
                    sPub = "PLANTA " + Planta.ToString
                    x = 1
                End If
                ' Each floor block holds a two-digit count, the name, the number of uses as two
                ' digits, and then one use/area line pair per row.
                sw.WriteLine(x.ToString().PadLeft(2, "0"))
                sw.WriteLine(sPub)
                ' The number of uses of the floor: the rows written in the loop below.
                numLineas = dr.Length

                sw.WriteLine(numLineas.ToString().PadLeft(2, "0"))

                For x2 = 0 To dr.Length - 1

                    Dim Atributo As String
                    ' Short uses are padded on the left with zeros, so "V" is written as "00V".
                    ' The area is rounded to a whole number in seven digits, so 85.6 gives
                    ' "0000086".
                    Atributo = dr(x2)("Uso").ToString().PadLeft(3, "0")
                    sw.WriteLine(Atributo)

                    Dim ddsbSup As String
                    ddsbSup = dr(x2)("Superficie").ToString
                    Dim dssSup As String
                    dssSup = CDbl(ddsbSup).ToString("0000000")
                    sw.WriteLine(dssSup)
                Next

            Next


            ' Closing flushes the buffered text to disk before True is returned.
            sw.Close()
            sw.Dispose()

            Return True

        Catch exc As Exception

            ' sw is still Nothing if the failure happened before the file was opened.
            If sw IsNot Nothing Then
                sw.Close()
                sw.Dispose()
            End If


            ShowError("crearAsc", exc, False)
        End Try


    End Function
End Class
