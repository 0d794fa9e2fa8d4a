Imports CatObjects
Imports System.Text
Imports System.IO
Imports System.Windows.Forms
Imports CatObjects.modDefDxf

Public Module libFXCU1

    ''' <summary>
    ''' One significant floor read from the ASC in LeeLocalesAsc: its 1-based position, its name
    ''' trimmed to 30 characters, a code such as PS03, how many equal real floors it stands for, and
    ''' NombresPlantas, filled from index 1 up to that count with the floor code of each real floor.
    ''' </summary>
    Private Structure PlantaSignificativa 'en el asc
        Dim Numero As Integer
        Dim Nombre As String
        Dim Codigo As String
        Dim NumeroPlantas As Integer
        ''' <summary>
        ''' Sized by ReDim to NumeroPlantas when the highest slot is filled first; index 0 is never
        ''' filled.
        ''' </summary>
        Dim NombresPlantas() As String
    End Structure

    ''' <summary>
    ''' A common or access zone gathered in LeeLocalesAsc: Name is the full uppercased tuple code
    ''' that identifies it, and Value is the sum of its per-floor area times the equal-floor count
    ''' of every significant floor where that code appears.
    ''' </summary>
    Private Structure ZonaComun
        Dim Name As String
        Dim Value As Double
    End Structure


#Region "Funciones...."
    ''' <summary>
    ''' Win32 ShellExecuteA, used at the end of generarKML to open the written file with whatever
    ''' program the system associates with its extension.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' Builds the numeral one decimal place at a time, left to right: the length of the digits
    ''' still left picks the one, five and ten letters for that place, and the digit picks the
    ''' pattern. Example 1994: M, then 9 hundreds gives CM, 9 tens XC and 4 units IV, so MCMXCIV.
    ''' Zero returns an empty string, and so does any number of five or more digits, because no
    ''' branch matches and each pass adds nothing. A negative number fails, since the minus sign
    ''' reaches CInt.
    ''' </summary>
    Public Function ConvertirRomano(ByVal Numero As Integer) As String
        Dim i As Integer
        Dim Entero As Integer
        Dim Str As String = CStr(Numero)
        Dim sRomano As String
        Dim Uno, Cinco, Diez As String

        ' The upper bound is taken once from the starting length, so the loop runs once per digit
        ' even though Str is shortened inside it.
        For i = 1 To Len(Str)
            ' Each branch takes the leading digit and keeps the rest, so the next pass sees one
            ' digit fewer and drops to the next lower place.
            If Len(Str) = 4 Then
                Uno = "M" : Cinco = "Q" : Diez = "H"
                Entero = CInt(Left(Str, 1)) : Str = Right(Str, 3)
            ElseIf Len(Str) = 3 Then
                Uno = "C" : Cinco = "D" : Diez = "M"
                Entero = CInt(Left(Str, 1)) : Str = Right(Str, 2)
            ElseIf Len(Str) = 2 Then
                Uno = "X" : Cinco = "L" : Diez = "C"
                Entero = CInt(Left(Str, 1)) : Str = Right(Str, 1)
            ElseIf Len(Str) = 1 Then
                Uno = "I" : Cinco = "V" : Diez = "X"
                Entero = CInt(Left(Str, 1)) : Str = ""
            End If

            ' Digits 0 to 3 repeat the one letter; 0 adds nothing, which is how an inner zero
            ' vanishes, so 1005 gives M, nothing, nothing, V.
            If Entero <= 3 Then 'I, II, III
                For j As Integer = 1 To Entero
                    sRomano = sRomano & Uno
                Next
            ElseIf Entero < 5 Then 'IV
                sRomano = Uno & Cinco
            ElseIf Entero = 5 Then 'V
                sRomano = Cinco
            ElseIf Entero <= 8 Then 'VI, VII, VIII
                sRomano = Cinco
                For j As Integer = 1 To Entero - 5
                    sRomano = sRomano & Uno
                Next
            ElseIf Entero = 9 Then 'IX
                sRomano = Uno & Diez
            End If

            ' Appends this place's letters; sRomano is then cleared because the 0 to 3 and 6 to 8
            ' branches add to it instead of assigning it.
            ConvertirRomano = ConvertirRomano & sRomano
            sRomano = ""
        Next
    End Function


    ''' <summary>
    ''' Parses an ASC file, or the given memory stream when one is passed instead of a path, into a
    ''' table of premises. It returns Nothing when the file is missing, a count guard trips or an
    ''' exception is caught, with the reason in Motivo; on success Motivo can still carry a date
    ''' warning, so callers should test the returned table rather than Motivo. conACC makes codes
    ''' starting with ACC count as common zones, and plantaConBlancos keeps the leading space put
    ''' before basement floor codes.
    ''' </summary>
    Public Function LeeLocalesAsc(ByVal FileAsc As String, ByRef Motivo As String, Optional ByVal conACC As Boolean = False, Optional ByVal plantaConBlancos As Boolean = True, Optional ByVal FileStreamASC As MemoryStream = Nothing) As DataTable
        'Leemos el ASC
        Dim sr As StreamReader = Nothing
        Try
            'Abrimos un streaming de texto para leer del fichero
            If FileStreamASC Is Nothing Then
                If FileAsc = "" Then
                    Motivo = "No existe fichero .ASC"
                    Exit Function
                End If
                If Not File.Exists(FileAsc) Then
                    Motivo = "No existe fichero .ASC"
                    Exit Function
                End If
                ' No encoding is passed, so this reader uses its default; the other readers in
                ' this module pass code page 1252.
                sr = New StreamReader(FileAsc)
            Else
                sr = New StreamReader(FileStreamASC)
            End If

            ' Cleared only once a reader exists; the early exits above have already set their own
            ' message and return Nothing.
            Motivo = ""
            ' The header is a fixed sequence of one value per line, and each ReadLine consumes the
            ' next record, so adding or removing a read here shifts every later field, including
            ' the floor count read after the date.
            Dim strPrimeraLinea As String = sr.ReadLine
            Dim tipoFormato As String = Left(strPrimeraLinea, 2)
            Dim NumProceso As String = sr.ReadLine
            Dim strReferencia1 As String = sr.ReadLine 'No. Referencia catastral 
            Dim strReferencia2 As String = sr.ReadLine

            Dim FXparcela As String = sr.ReadLine

            Dim SupSobre As String = sr.ReadLine
            Dim SupBajo As String = sr.ReadLine
            Dim SupTotal As String = sr.ReadLine
            Dim LongFachada As String = sr.ReadLine
            Dim CodDelegacion As String = sr.ReadLine

            Dim FXgerencia As String = sr.ReadLine

            Dim CodigoEntidad As String = sr.ReadLine
            Dim CodProvincia As String = sr.ReadLine
            Dim CodMunicipio As String = sr.ReadLine
            Dim CodDistrito As String = sr.ReadLine
            Dim Numero As String = sr.ReadLine
            Dim CodVia As String = sr.ReadLine
            Dim NombreVia As String = sr.ReadLine
            Dim CodParcela As String = sr.ReadLine
            Dim strLinea20 As String = sr.ReadLine
            Dim strLinea21 As String = sr.ReadLine
            Dim FechaReferenciaRevision As String = sr.ReadLine

            'tratamos la fecha
            'la norma dice dd/mm/aaaa pero vienen casos con mmddaaaaa falsos
            Dim dd As Integer
            Dim mm As Integer
            Dim aa As Integer

            ' Two layouts are accepted for the date record: with slashes at positions 3 and 6,
            ' day, month and a four-digit year come from positions 1-2, 4-5 and 7-10; without
            ' slashes, a record whose characters 5 and 6 are 20 is read as day, month and
            ' four-digit year packed together in that order.
            If Mid(FechaReferenciaRevision, 3, 1) = "/" And Mid(FechaReferenciaRevision, 6, 1) = "/" Then
                'dd/mm/aaaa
                dd = Val(Left(FechaReferenciaRevision, 2))
                mm = Val(Mid(FechaReferenciaRevision, 4, 2))
                aa = Val(Mid(FechaReferenciaRevision, 7, 4))
            Else
                If Mid(FechaReferenciaRevision, 5, 2) = "20" Then
                    'mmddaaaaa 
                    dd = Val(Left(FechaReferenciaRevision, 2))
                    mm = Val(Mid(FechaReferenciaRevision, 3, 2))
                    aa = Val(Mid(FechaReferenciaRevision, 5, 4))
                Else
                    ' Only a warning: dd and mm stay 0, so the range check below then overwrites
                    ' this message with the missing-date one and parsing carries on.
                    Motivo = "fecha no conforme a norma"
                End If
            End If
            Dim dFechaReferencia As DateTime
            ' A failed check does not stop the read; the premises are still returned with Motivo
            ' set and dFechaReferencia left at its default value.
            If dd >= 1 And dd <= 31 And mm >= 1 And mm <= 12 Then
                dFechaReferencia = CDate(CStr(dd) & "/" & CStr(mm) & "/" & CStr(aa))
            Else
                Motivo = "no hay fecha en fichero ASC"
            End If

            Dim CodigoSGVC As String = sr.ReadLine
            Dim CodigoAplicacionDIGITAL As String = sr.ReadLine
            Dim CodigoAplicacionANOTA As String = sr.ReadLine
            Dim VersionDatos As String = sr.ReadLine

            'Matriz de Locales
            '   planta         ESCALERA         PUERTA    DESTINO    SUPERFICIE

            Dim Superficie As Double = 0
            'Numero de plantas significativas
            Dim strNumeroPlantasSignificativas As String
            Dim intNumeroPlantasSignificativas As Integer

            ' Indices 0 to 5 exist, but zones are stored from index 1, so the search below starts
            ' at 1 and index 0 is never filled.
            Dim zonasComunes As ZonaComun() = New ZonaComun(5) {} '5 serviran para 5 zonas comunes por parcela
            Dim numZonasComunes As Integer = 0

            ' Columns are added with no type, so every value is stored as text; DataRow lookups
            ' ignore case, which is why rows are later written through names such as escalera and
            ' ordenplanta.
            Dim rsLocales As New DataTable
            rsLocales.Columns.Add("Escalera")
            rsLocales.Columns.Add("Planta")
            rsLocales.Columns.Add("Puerta")
            rsLocales.Columns.Add("Destino")
            rsLocales.Columns.Add("SUPERFICIE")
            rsLocales.Columns.Add("OrdenPlanta")

            rsLocales.Columns.Add("Fecha")

            'es el contador de plantas significativas sumadas para 
            'ponerlo en orden cuando vengan como 3+2+2 +1 +2
            Dim contador As Integer = 0

            strNumeroPlantasSignificativas = sr.ReadLine()
            intNumeroPlantasSignificativas = Val(strNumeroPlantasSignificativas)

            ' A count above 100 is treated as a misread file: the reader is closed and Nothing is
            ' returned with the reason in Motivo.
            If intNumeroPlantasSignificativas > 100 Then
                Motivo = "Hay más de 100 plantas significativas (" & intNumeroPlantasSignificativas & "). Seguramente hay un error de formato."
                sr.Close()
                Exit Function
            End If
            ' Declared from 0 to the count so floors are addressed from 1.
            Dim plantasSig(intNumeroPlantasSignificativas) As PlantaSignificativa


            ' Each significant floor is a block: its equal-floor count, its name, a tuple count,
            ' then two lines per tuple, the code and the per-floor area.
            For i As Integer = 1 To intNumeroPlantasSignificativas
                plantasSig(i).Numero = i
                ' The code is PS plus the 1-based position padded to two digits, so the third
                ' floor gives PS03.
                plantasSig(i).Codigo = "PS" & i.ToString.PadLeft(2, "0"c)
                'Numero Plantas iguales
                Dim strNumeroPlantasIguales As String = sr.ReadLine
                'Nombre Planta
                Dim strNombrePlanta As String = sr.ReadLine

                ' CInt raises on a non-numeric count, which the Catch turns into an error message
                ' in Motivo.
                plantasSig(i).NumeroPlantas = CInt(strNumeroPlantasIguales)
                plantasSig(i).Nombre = Left(Trim(strNombrePlanta), 30)

                ' Val(...) is an expression, so the ByRef count argument receives a temporary and
                ' the count read from the file is what drives the loop below. The result is a
                ' comma list of floor codes such as 01,02,03, or a range kept as 01 A 05.
                Dim codPlantasAsig As String = ExtraeCodigosPlantas(strNombrePlanta, Val(strNumeroPlantasIguales))

                ' Fills NombresPlantas from the highest slot down, taking two characters off the
                ' right of the code list each time after dropping a trailing comma or a dangling Y
                ' or I. With 01,02,03 and count 3, slots 3, 2 and 1 get 03, 02 and 01.
                For j As Integer = CInt(strNumeroPlantasIguales) To 1 Step -1
                    If j = strNumeroPlantasIguales Then ReDim plantasSig(i).NombresPlantas(j)
                    plantasSig(i).NombresPlantas(j) = ""
                    If Right(codPlantasAsig, 1) = "," Or UCase(Right(codPlantasAsig, 2)) = " Y" Or UCase(Right(codPlantasAsig, 2)) = " I" Then
                        codPlantasAsig = Trim(Left(codPlantasAsig, Len(codPlantasAsig) - 1))
                    End If
                    ' A trailing A marks a range whose upper end is already in slot j + 1; the
                    ' remaining slots count down from it. For 01 A 05 and count 5, slot 5 gets 05
                    ' and slots 4 to 1 get 04, 03, 02 and 01. A range at the very right has no
                    ' slot j + 1, so the index raises and the Catch reports it.
                    If Right(codPlantasAsig, 2) = " A" Then
                        Dim plantaND As Integer = Val(plantasSig(i).NombresPlantas(j + 1)) 'Planta +1 (que es la mayor)
                        Dim cont As Integer
                        For cont = j To 1 Step -1
                            plantaND = plantaND - 1
                            plantasSig(i).NombresPlantas(cont) = plantaND.ToString.PadLeft(2, "0"c)
                        Next
                        Exit For
                    End If

                    plantasSig(i).NombresPlantas(j) = Right(codPlantasAsig, 2)
                    ' Shortening stops at two characters, so when the count is larger than the
                    ' codes present the last code left is repeated into the lower slots.
                    If Len(codPlantasAsig) > 2 Then

                        codPlantasAsig = Trim(Left(codPlantasAsig, Len(codPlantasAsig) - 2))
                    End If
                Next

                'ahora los locales de esa planta significativa      
                'Numero de tuplas
                Dim strNumeroTuplas As String = sr.ReadLine

                ' Val gives 0 for a blank or non-numeric count, so such a floor contributes no
                ' premises.
                Dim intNumeroTuplas As Integer = Val(strNumeroTuplas)

                ' More than 2500 tuples on one significant floor is treated as a misread file: the
                ' reader is closed and Nothing is returned with the reason.
                If intNumeroTuplas > 2500 Then
                    Motivo = "Hay más de 750 usos diferentes (" & intNumeroTuplas & "). Seguramente hay un error de formato."
                    sr.Close()
                    Exit Function
                End If

                For j As Integer = 1 To intNumeroTuplas
                    ' Running out of lines inside a block means the counts do not match the body;
                    ' the bare exception sends control to the Catch, which reports it in Motivo.
                    If sr.EndOfStream Then Throw New Exception()
                    Dim strPuertaEsca As String = sr.ReadLine
                    Dim strSuperficie As String = sr.ReadLine

                    'acumulamos la superficie de la parcela
                    Superficie = Superficie + ((MiVal(strSuperficie)) * MiVal(strNumeroPlantasIguales))

                    ' Codes are compared uppercased and trimmed, so com.v01 and COM.V01 fall into
                    ' the same common zone.
                    Dim sDestinoEscalera As String = UCase(Trim(strPuertaEsca))

                    ' And binds tighter than Or, so any code starting with COM is a common zone,
                    ' while codes starting with ACC are only when conACC is True; otherwise ACC
                    ' codes become ordinary premises.
                    If Left(sDestinoEscalera, 3) = "COM" Or Left(sDestinoEscalera, 3) = "ACC" And conACC = True Then
                        'buscamos si es ya zona comun guardada
                        Dim indiceZC As Integer = 0
                        Dim contadorZC As Integer
                        ' Linear search by exact code among the zones stored so far; a match means
                        ' the area is added to that zone instead of storing a second copy.
                        For contadorZC = 1 To numZonasComunes
                            If zonasComunes(contadorZC).Name = sDestinoEscalera Then
                                indiceZC = contadorZC
                                Exit For
                            End If
                        Next
                        If indiceZC = 0 Then
                            'sumamos la zona comun
                            numZonasComunes = numZonasComunes + 1
                            ' Grows the array before it can overflow: after the fifth zone
                            ' numZonasComunes is 5, equal to UBound, so the array becomes 0 to 15
                            ' with its contents kept.
                            If numZonasComunes >= UBound(zonasComunes) Then
                                ReDim Preserve zonasComunes(numZonasComunes + 10)
                            End If

                            contadorZC = numZonasComunes
                            zonasComunes(contadorZC).Name = sDestinoEscalera
                            zonasComunes(contadorZC).Value = 0
                        End If
                        ' The area is per floor, so it is multiplied by the equal-floor count;
                        ' CDbl raises on a non-numeric count and ends the read through the Catch.
                        zonasComunes(contadorZC).Value = zonasComunes(contadorZC).Value + Val(strSuperficie) * CDbl(strNumeroPlantasIguales)
                    Else
                        Dim esc As String = ""
                        Dim planta As String = ""
                        Dim puerta As String = ""

                        ' The code is split on dots, successive GetFirstWord calls taking
                        ' successive fields: the first field is the destination, the second the
                        ' door, and what is left serves as the stair, so V.001.01 gives
                        ' destination V, door 001 and stair 01.
                        esc = sDestinoEscalera
                        Dim sDestino As String = GetFirstWord(esc, ".", True)
                        puerta = GetFirstWord(esc, ".", True)

                        ' One row per real floor covered by the significant floor, each with the
                        ' same stair, door, destination and per-floor area but its own floor code
                        ' from NombresPlantas.
                        For v As Integer = 1 To CInt(strNumeroPlantasIguales)
                            planta = plantasSig(i).NombresPlantas(v)
                            rsLocales.Rows.Add()
                            Dim up As Integer = rsLocales.Rows.Count - 1
                            rsLocales.Rows(up)("escalera") = Left(Trim(esc), 2)
                            ' Floor codes are cut to three characters; a code whose Val is
                            ' negative, such as -1, or the code SS gets a leading space, which
                            ' stays only when plantaConBlancos is True.
                            planta = Left(Trim(planta), 3)

                            'para las plantas negativas añadir " 
                            If Val(planta) < 0 Or planta = "SS" Then planta = " " & planta

                            If plantaConBlancos Then
                                rsLocales.Rows(up)("Planta") = planta
                            Else
                                rsLocales.Rows(up)("Planta") = Trim(planta)
                            End If


                            rsLocales.Rows(up)("puerta") = Left(Trim(puerta), 3)
                            rsLocales.Rows(up)("Destino") = Left(Trim(sDestino), 15)
                            ' The stored area is the per-floor value, not multiplied by the
                            ' equal-floor count as the running total is.
                            rsLocales.Rows(up)("Superficie") = Val(strSuperficie)
                            ' OrdenPlanta numbers real floors consecutively across significant
                            ' floors: with counts 3 and 2, the first block's rows get 1 to 3 and
                            ' the second block's rows 4 and 5.
                            rsLocales.Rows(up)("ordenplanta") = contador + v 'contador sera donde estemos
                        Next

                    End If

                Next j
                ' Moves the running floor total past this significant floor so the next one
                ' continues the numbering.
                contador = contador + (CDbl(strNumeroPlantasIguales))
            Next i
            'metemos las zonas comunes
            Dim v1 As Integer
            ' Common zones are appended after all premises, one row per zone with its summed area
            ' and an OrdenPlanta one past the last real floor, which is 6 after counts 3 and 2.
            For v1 = 1 To numZonasComunes
                Dim esc As String = ""
                Dim planta As String = ""
                Dim puerta As String = ""

                ' The zone code is cut by position: the first character goes to Escalera,
                ' characters 2 and 3 to Planta, and after an optional dot the next three
                ' characters to Puerta, so COM.V01 gives Puerta V01.
                esc = zonasComunes(v1).Name
                Dim escalera As String = Left(esc, 1)
                planta = Mid(esc, 2, 2)
                esc = Trim(Right(esc, Len(esc) - 3))

                If Left(esc, 1) = "." Then
                    esc = Trim(Right(esc, Len(esc) - 1))
                End If
                puerta = Trim(Left(esc, 3))
                Dim descrip As String = Left(puerta, 1)
                ' The first letter of the door picks the destination written for the zone: V keeps
                ' V, U gives an empty destination, G gives AAP, T gives AAL, and any other letter
                ' keeps the whole remaining text.
                Select Case descrip
                    Case "V"
                        descrip = "V"
                    Case "U"
                        descrip = ""
                    Case "G"
                        descrip = "AAP"
                    Case "T"
                        descrip = "AAL"
                    Case Else
                        descrip = esc
                End Select

                rsLocales.Rows.Add()
                Dim up As Integer = rsLocales.Rows.Count - 1
                rsLocales.Rows(up)("escalera") = (escalera)

                rsLocales.Rows(up)("Planta") = planta
                rsLocales.Rows(up)("puerta") = (puerta)
                rsLocales.Rows(up)("Destino") = (descrip)
                rsLocales.Rows(up)("Superficie") = zonasComunes(v1).Value
                rsLocales.Rows(up)("ordenplanta") = contador + 1
                rsLocales.Rows(up)("Fecha") = ""
            Next
            sr.Close()
            LeeLocalesAsc = rsLocales
        Catch ex As Exception
            ' Any failure, including conversion errors on counts, ends here: the reader is closed
            ' and the function returns Nothing with the exception text in Motivo.
            If sr IsNot Nothing Then sr.Close()
            Motivo = "Error de programa en LeeLocalesAsc: " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Reads the TEXT entities of a DXF's ENTITIES section into a table with position, height,
    ''' angle, layer, color, floor, text, alignment and a short orientation line in Shape. Lee2dxf
    ''' reads one group code and its value per call, as DXF stores them on alternating lines. The
    ''' caller owns the reader and where it starts; reading stops when the ENTITIES section ends or
    ''' the stream runs out, and any error makes the function return Nothing through the handler at
    ''' the end.
    ''' </summary>
    Public Function LeeTextosDXF(ByVal sr As StreamReader) As DataTable
        On Error GoTo error_Renamed

        Dim i As Integer
        Dim bExit As Boolean
        Dim n As Integer
        Dim Code, Entidad As String
        Dim X, Y As Double
        Dim HJustify1, VJustify2 As Integer
        Dim P, P1 As CatObjects.Point
        Dim Pts As CatObjects.Points
        Dim Ln As CatObjects.Line
        'Matriz de Texto
        Dim MatrizTextoS As New DataTable
        P = New CatObjects.Point
        P1 = New CatObjects.Point
        With MatrizTextoS
            .Columns.Add("XCentroide")
            .Columns.Add("YCentroide")
            .Columns.Add("Altura")
            .Columns.Add("Angulo")
            .Columns.Add("Layer")
            .Columns.Add("Color")
            .Columns.Add("Planta")
            .Columns.Add("Texto")
            .Columns.Add("AliHor")
            .Columns("AliHor").DataType = System.Type.GetType("System.Double")
            .Columns.Add("AliVer")
            .Columns("AliVer").DataType = System.Type.GetType("System.Double")
            .Columns.Add("Shape", System.Type.GetType("System.Object"))
        End With
        i = 0
        ' The outer scan skips pairs until a code 0 SECTION is followed by a code 2 ENTITIES;
        ' other sections are passed over pair by pair.
        Do While Not sr.EndOfStream

            If Not Lee2dxf(sr, n, Code, Entidad) Then Exit Do
            If Val(Trim(Code)) = 0 And Entidad = "SECTION" Then

                If Not Lee2dxf(sr, n, Code, Entidad) Then Exit Do
                If Val(Trim(Code)) = 2 And Entidad = "ENTITIES" Then
                    bExit = False
                    ' bExit carries a lookahead: the TEXT reader below stops only after it has
                    ' read the next code 0 pair, so the next pass must examine that pair instead
                    ' of reading a new one, or the following entity would be skipped.
                    Do
                        If Not bExit Then
                            If Not Lee2dxf(sr, n, Code, Entidad) Then Exit Do
                        Else
                            bExit = False
                        End If
                        If Val(Trim(Code)) = 0 Then
                            Select Case Entidad
                                Case "TEXT"
                                    'Leemos el texto
                                    MatrizTextoS.Rows.Add()
                                    ' Every field starts as DBNull and the angle as 0, so an
                                    ' entity missing a group leaves a null in that column while
                                    ' the angle arithmetic below still works.
                                    Dim ur As Integer = MatrizTextoS.Rows.Count - 1
                                    MatrizTextoS.Rows(ur)("Layer") = DBNull.Value
                                    MatrizTextoS.Rows(ur)("Color") = DBNull.Value
                                    MatrizTextoS.Rows(ur)("Planta") = DBNull.Value
                                    MatrizTextoS.Rows(ur)("texto") = DBNull.Value
                                    MatrizTextoS.Rows(ur)("xcentroide") = DBNull.Value
                                    MatrizTextoS.Rows(ur)("ycentroide") = DBNull.Value
                                    MatrizTextoS.Rows(ur)("Altura") = DBNull.Value
                                    MatrizTextoS.Rows(ur)("Angulo") = 0
                                    HJustify1 = 0
                                    VJustify2 = 0
                                    ' -999999 marks the alignment point as unset; it stays so when
                                    ' groups 11 and 21 never appear.
                                    X = -999999
                                    Y = X
                                    P1.X = X
                                    P1.Y = Y
                                    ' Reads the entity's groups until the next code 0, which
                                    ' starts the next entity; group codes not listed are ignored.
                                    Do
                                        If Not Lee2dxf(sr, n, Code, Entidad) Then Exit Do
                                        Select Case Val(Trim(Code))
                                            Case 1
                                                MatrizTextoS.Rows(ur)("texto") = (Entidad)
                                            Case 8
                                                ' Layer names are cut to ten characters. The part
                                                ' before the first hyphen names the floor: PG gives
                                                ' 0, PS followed by a number gives that number, so
                                                ' PS03-... gives 3, and a value of 0 after PS is
                                                ' stored as -1; any other prefix leaves the floor
                                                ' null, and a layer with no hyphen leaves it as it
                                                ' was.
                                                Entidad = Trim(Entidad)
                                                If Len(Entidad) > 10 Then Entidad = Left(Entidad, 10)
                                                MatrizTextoS.Rows(ur)("Layer") = (Entidad)
                                                Dim pos As Integer = modCadenas.InStr(1, Entidad, "-")
                                                If pos <> 0 Then
                                                    Dim strPlanta As String = Left(Entidad, pos - 1)
                                                    'Layer sobre rasante
                                                    Select Case Left(strPlanta, 2)
                                                        Case "PG"
                                                            MatrizTextoS.Rows(ur)("Planta") = 0
                                                        Case "PS"
                                                            MatrizTextoS.Rows(ur)("Planta") = MiVal(Right(strPlanta, Len(strPlanta) - 2))
                                                            If MatrizTextoS.Rows(ur)("Planta") = 0 Then MatrizTextoS.Rows(ur)("Planta") = -1
                                                        Case Else
                                                            MatrizTextoS.Rows(ur)("Planta") = DBNull.Value
                                                    End Select
                                                End If
                                            Case 10
                                                'Coordenada X del Centroide
                                                X = MiVal(Entidad)
                                            Case 11
                                                'Coordenada X del punto de alineacion
                                                P1.X = MiVal(Entidad)
                                            Case 20
                                                'Coordenada Y del Centroide
                                                Y = MiVal(Entidad)
                                            Case 21
                                                'Coordenada Y del punto de alineacion
                                                P1.Y = MiVal(Entidad)
                                            Case 40
                                                'Altura Texto
                                                MatrizTextoS.Rows(ur)("Altura") = (MiVal(Entidad))
                                            Case 50
                                                'Angulo de orientación
                                                MatrizTextoS.Rows(ur)("Angulo") = MiVal(Entidad)
                                            Case 62
                                                'Color
                                                MatrizTextoS.Rows(ur)("Color") = MiVal(Entidad)
                                            Case 72
                                                HJustify1 = CInt(MiVal(Entidad))
                                            Case 73
                                                VJustify2 = CInt(MiVal(Entidad))
                                        End Select
                                    Loop Until Val(Trim(Code)) = 0
                                    ' Chooses the anchor: the first point from groups 10 and 20,
                                    ' unless an alignment point was read and either justification
                                    ' is non-zero, in which case the alignment point from groups
                                    ' 11 and 21 is used, as DXF places justified text.
                                    If P1.X = -999999 Or P1.Y = -999999 Then
                                        MatrizTextoS.Rows(ur)("xcentroide") = ((X))
                                        MatrizTextoS.Rows(ur)("ycentroide") = ((Y))
                                    Else

                                        If HJustify1 = 0 And VJustify2 = 0 Then
                                            MatrizTextoS.Rows(ur)("xcentroide") = ((X))
                                            MatrizTextoS.Rows(ur)("ycentroide") = ((Y))
                                        Else
                                            MatrizTextoS.Rows(ur)("xcentroide") = ((P1.X))
                                            MatrizTextoS.Rows(ur)("ycentroide") = ((P1.Y))
                                        End If
                                    End If

                                    ' Group 73 is mapped to a vertical AlignmentConstants value
                                    ' and group 72 to a horizontal one; values outside the listed
                                    ' cases fall back to top-left and middle-right respectively.
                                    Select Case VJustify2
                                        Case 0
                                            'DT_TOP
                                            MatrizTextoS.Rows(ur)("AliVer") = (AlignmentConstants.catTopLeft)
                                        Case 1
                                            'DT_BOTTOM
                                            MatrizTextoS.Rows(ur)("AliVer") = (AlignmentConstants.catBottomLeft)
                                        Case 2
                                            'DT_VCENTER
                                            MatrizTextoS.Rows(ur)("AliVer") = (AlignmentConstants.catTopLeft)
                                        Case 3
                                            'DT_BASELINE
                                            MatrizTextoS.Rows(ur)("AliVer") = (AlignmentConstants.catMiddleLeft)
                                        Case Else
                                            MatrizTextoS.Rows(ur)("AliVer") = (AlignmentConstants.catTopLeft)
                                    End Select

                                    Select Case HJustify1
                                        Case 0
                                            MatrizTextoS.Rows(ur)("AliHor") = (AlignmentConstants.catCenter)
                                        Case 1
                                            MatrizTextoS.Rows(ur)("AliHor") = (AlignmentConstants.catMiddleRight)
                                        Case 2
                                            MatrizTextoS.Rows(ur)("AliHor") = (AlignmentConstants.catMiddleCenter)
                                        Case Else
                                            MatrizTextoS.Rows(ur)("AliHor") = (AlignmentConstants.catMiddleRight)
                                    End Select

                                    ' Converts the angle from degrees to radians. Shape becomes a
                                    ' two-point line along the text direction placed by the
                                    ' horizontal alignment: centre runs from the anchor 2 units
                                    ' forward, middle-right spans 1 unit either side, and
                                    ' middle-centre ends at the anchor from 2 units back. At 90
                                    ' degrees a centred text anchored at (10, 20) gives a line
                                    ' from (10, 20) to (10, 22).
                                    Dim dAng As Double = (MatrizTextoS.Rows(ur)("Angulo") * 3.141592654) / 180

                                    Select Case MatrizTextoS.Rows(ur)("AliHor")

                                        Case AlignmentConstants.catCenter
                                            P.X = MatrizTextoS.Rows(ur)("xcentroide")
                                            P.Y = MatrizTextoS.Rows(ur)("ycentroide")
                                            P1.X = MatrizTextoS.Rows(ur)("xcentroide") + 2 * Math.Cos(dAng)
                                            P1.Y = MatrizTextoS.Rows(ur)("ycentroide") + 2 * Math.Sin(dAng)
                                        Case AlignmentConstants.catMiddleRight
                                            P.X = MatrizTextoS.Rows(ur)("xcentroide") - Math.Cos(dAng)
                                            P.Y = MatrizTextoS.Rows(ur)("ycentroide") - Math.Sin(dAng)

                                            P1.X = MatrizTextoS.Rows(ur)("xcentroide") + Math.Cos(dAng)
                                            P1.Y = MatrizTextoS.Rows(ur)("ycentroide") + Math.Sin(dAng)

                                        Case AlignmentConstants.catMiddleCenter
                                            P.X = MatrizTextoS.Rows(ur)("xcentroide") - 2 * Math.Cos(dAng)
                                            P.Y = MatrizTextoS.Rows(ur)("ycentroide") - 2 * Math.Sin(dAng)
                                            P1.X = MatrizTextoS.Rows(ur)("xcentroide")
                                            P1.Y = MatrizTextoS.Rows(ur)("ycentroide")
                                    End Select

                                    Pts = New CatObjects.Points
                                    Pts.Add(P, "")
                                    Pts.Add(P1, "")
                                    Ln = New CatObjects.Line
                                    Ln.Parts.Add(Pts, "")

                                    MatrizTextoS.Rows(ur)("Shape") = (Ln)

                                    ' Sets the lookahead so the next pass reuses the code 0 pair
                                    ' that ended this entity.
                                    i = i + 1
                                    bExit = True
                                ' ENDSEC ends the ENTITIES section; the Exit Do after the inner
                                ' loop then stops the whole scan, so later sections are not read.
                                Case "ENDSEC"
                                    Exit Do
                            End Select
                        End If
                    Loop
                    Exit Do
                End If


            End If

        Loop
        LeeTextosDXF = MatrizTextoS
        Exit Function
' Any runtime error lands here and the function returns Nothing, discarding rows read before the
' error.
error_Renamed:

    End Function
    'Normalizar superficies parcela si vienen solo con un decimal
    Public Sub CompruebaSuperficiesASC(ByRef SupParcela As String, ByRef SupSobre As String, ByRef SupBajo As String, ByRef Suptotal As String, ByRef SupUsos As Integer)
        ' Works only on a total that is non-zero, has no comma or point and is at least eight
        ' characters long; any other total is left as it is.
        If Val(Suptotal) = 0 Then Exit Sub
        If modCadenas.InStr(Suptotal, ",") <> 0 Or modCadenas.InStr(Suptotal, ".") <> 0 Then Exit Sub
        If Len(RTrim(Suptotal)) < 8 Then Exit Sub
        ' Reads the first seven characters as whole units and the rest as hundredths, so 000123450
        ' gives 1234 + 50/100 = 1234.5. If that is at least the parcel area or more than a tenth
        ' of SupUsos, the total is taken to carry two implicit decimals and a point is put after
        ' the seventh character, giving 0001234.50; the above- and below-grade areas are rewritten
        ' the same way when longer than seven characters.
        Dim ns1 As Double = Val(SupParcela)
        Dim ns2 As Double = Val(Left(Suptotal, 7)) + Val(Right(Suptotal, Len(Suptotal) - 7)) / 100
        If ns2 >= ns1 Or ns2 > SupUsos / 10 Then
            Suptotal = Left(Suptotal, 7) & "." & Right(Suptotal, Len(Suptotal) - 7)
            If Len(SupSobre) > 7 Then SupSobre = Left(SupSobre, 7) & "." & Right(SupSobre, Len(SupSobre) - 7)
            If Len(SupBajo) > 7 Then SupBajo = Left(SupBajo, 7) & "." & Right(SupBajo, Len(SupBajo) - 7)
        End If
    End Sub
    Public Function ExtraeCodigosPlantas(ByVal NombrePlanta As String, ByRef NumPlantasReales As Integer) As String

        'Jamás debe devolver COMUN como codigoplanta
        Dim strAux As String

        strAux = UCase(Trim(NombrePlanta))
        'las ,  pasan a blancos
        strAux = Replace(strAux, ",", " ")
        ' Commas become spaces so they split words like any blank; a leading word that starts with
        ' PLAN, such as PLANTA or PLANTAS, is removed from strAux.
        If Left(strAux, 4) = "PLAN" Then
            GetFirstWord(strAux, " ", True)
        End If


        Dim Codigos As String = ""
        Do While strAux <> ""
            Dim strplanta As Object = Trim(GetFirstWord(strAux, " ", True))
            strAux = Trim(strAux)
            ' Branches are tried in order, so a one-character word is caught by the length test
            ' before any of the prefix tests that follow it.
            If strplanta = "BAJA" Or strplanta = "BAJO" Or strplanta = "BAXA" Or strplanta = "BAIXA" Then
                Codigos = Codigos & " 00"
            ElseIf strplanta = "CUBIERTA" Then
                Codigos = Codigos & " BC"
            ElseIf (Left(strplanta, 6) = "SEMISO") Then
                Codigos = Codigos & " SM"
            ElseIf (Left(strplanta, 6) = "ENTREP") Then
                Codigos = Codigos & " EP"
            ElseIf Len(strplanta) = 1 Then
                If IsNumeric(strplanta) Then
                    Codigos = Codigos & " 0" & strplanta
                Else
                    Codigos = Codigos & " " & strplanta
                End If
            ElseIf Left(strplanta, 10) = "ENTRESUELO" Then
                Codigos = Codigos & " EN"
            ElseIf Left(strplanta, 10) = "ALTILLO" Then
                Codigos = Codigos & " AL"
            Else 'son plantas genericas 
                Select Case Left(strplanta, 3)
                    ' SOTANO as the last word gives -1; otherwise a minus is put in front of the
                    ' remaining text so the next word becomes negative, and SOTANO 2 gives -2.
                    Case "SOT"
                        If strAux = "" Then
                            Codigos = Codigos & " -1"
                        ElseIf Left(strAux, 1) <> "-" Then
                            strAux = "-" & strAux
                        End If

                    Case "PRI", "UNO", "UNA"
                        Codigos = Codigos & " 01"

                    Case "SEG", "DOS"
                        Codigos = Codigos & " 02"

                    Case "TER", "TRE"
                        Codigos = Codigos & " 03"

                    Case "CUA", "QUA"
                        Codigos = Codigos & " 04"

                    Case "QUI", "CIN"
                        Codigos = Codigos & " 05"

                    Case "SEX", "SEI", "SES"
                        Codigos = Codigos & " 06"

                    Case "SIE", "SEP", "SET"
                        Codigos = Codigos & " 07"

                    Case "OCT", "OCH"
                        Codigos = Codigos & " 08"

                    Case "NOV", "NUE"
                        Codigos = Codigos & " 09"

                    Case "DEC", "DIE"
                        Codigos = Codigos & " 10"

                    ' Anything not recognised, including numbers of two or more characters such as
                    ' 12 or -2, is copied as it is.
                    Case Else
                        Codigos = Codigos & " " & strplanta
                End Select
            End If
        Loop
        strAux = Trim(Codigos)
        ' Given a count of 0, it is set to the floors named: each code but A, Y and I, and a
        ' range "01 A 03" counts 3.
        If NumPlantasReales = 0 Then
            Dim cods() As String = strAux.Split(" "c)
            For k As Integer = 0 To cods.Length - 1
                If cods(k) = "A" And k > 0 And k < cods.Length - 1 Then
                    NumPlantasReales = NumPlantasReales + Val(cods(k + 1)) - Val(cods(k - 1)) - 1
                ElseIf cods(k) <> "Y" And cods(k) <> "I" And cods(k) <> "" Then
                    NumPlantasReales = NumPlantasReales + 1
                End If
            Next
        End If

        'Las plantas iguales con 2 digitos SIEMPRE
        Dim strNombPlanta As String = ""

        Dim contadorPlantas As Integer
        For contadorPlantas = NumPlantasReales To 1 Step -1
            If Right(strAux, 1) = "," Or UCase(Right(strAux, 2)) = " Y" Or UCase(Right(strAux, 2)) = " I" Then
                strAux = Trim(Left(strAux, Len(strAux) - 1))
            End If
            If Right(strAux, 2) = " A" Then
                strNombPlanta = Right(strAux, 4) & " " & strNombPlanta
                Exit For
            Else
                strNombPlanta = Right(strAux, 2) & "," & strNombPlanta
            End If
            ' Shortening stops at two characters, so a count larger than the codes present repeats
            ' the leftmost code, and 01 with count 2 gives 01,01.
            If Len(strAux) > 2 Then
                strAux = Trim(Left(strAux, Len(strAux) - 2))
            End If
        Next contadorPlantas
        ' Removes the comma left after the last code written.
        If Right(strNombPlanta, 1) = "," Then strNombPlanta = Left(strNombPlanta, Len(strNombPlanta) - 1)
        ExtraeCodigosPlantas = strNombPlanta

    End Function

    ''' <summary>
    ''' Maps a floor index to a display name: 0 is the general floor, an index past the end of
    ''' NomPlanta gets a generated label, and any other index the trimmed name read from the ASC. A
    ''' negative index raises an out-of-range error.
    ''' </summary>
    Public Function NombrePlanta(ByVal NumeroPlanta As Integer, ByVal NomPlanta() As String) As String
        If NumeroPlanta = 0 Then
            NombrePlanta = "Planta General"
        ElseIf NumeroPlanta > UBound(NomPlanta) Then
            NombrePlanta = "Planta Significativa No. " & NumeroPlanta
        Else
            NombrePlanta = Trim(NomPlanta(NumeroPlanta))
        End If
    End Function

    ''' <summary>
    ''' True when the first dot-separated field of Uso is one of the common, access or stair codes,
    ''' or appears as DESTINO in the shared G_rsUsos table, so that table must be loaded before the
    ''' first call. The code is placed as a quoted literal in the Select filter, and the result
    ''' comes back as an Object holding a Boolean.
    ''' </summary>
    Public Function UsoValido(ByVal Uso As String)
        Dim rsUsos As DataRow()
        UsoValido = False
        Dim codUso As String = GetFirstWord(Uso, ".", True)
        If codUso = "COMUN" Or codUso = "COM" Or codUso = "ACCES" Or codUso = "ACC" Or codUso = "ESC" Then
            'Hay tablas de Codigos de Usos que vienen con escalera.
            'Esto solo pasa con el 4020
            UsoValido = True
        Else
            rsUsos = G_rsUsos.Select("DESTINO='" & codUso & "'")
            If rsUsos.Length <> 0 Then UsoValido = True
        End If

    End Function

    ''' <summary>
    ''' Keeps only the characters whose codes are 48 to 57, the digits 0 to 9, and converts them
    ''' together, so PS12-B gives 12; a conversion error is reported through ShowError.
    ''' </summary>
    Private Sub SacaNumero(ByVal Cadena As String, ByVal Numero As Integer)
        On Error GoTo error_Renamed

        Dim i As Integer
        Dim Letra As Integer
        Dim Str As String

        Str = ""
        For i = 1 To Len(Cadena)
            Letra = Asc(Mid(Cadena, i, 1))
            If Letra >= 48 And Letra <= 57 Then
                Str = Str & Convert.ToChar(Letra)
            End If
        Next
        Numero = MiVal(Str)
        Exit Sub

error_Renamed:
        ShowError("SacaNumero", Nothing, False)

    End Sub


    ''' <summary>
    ''' Reads the next ASC record into Resultado and checks it against the bits of TipoValidacion: 1
    ''' requires a non-blank value and 2 a numeric one, so 3 asks for both. Even when a check fails,
    ''' the record has been consumed and Resultado holds it, so callers that ignore the result still
    ''' stay in step with the file.
    ''' </summary>
    Public Function COMPRUEBAasc(ByRef sr As StreamReader, ByRef nReg As Integer, ByRef Resultado As String, ByVal TipoValidacion As Integer) As Boolean
        COMPRUEBAasc = False
        If Not LeeAsc(sr, nReg, Resultado) Then Exit Function
        'NO TIENE BLANCOS?
        If (TipoValidacion And 1) <> 0 Then
            If Trim(Resultado) = "" Then Exit Function
        End If
        'SI ES NUMERICA?
        If (TipoValidacion And 2) <> 0 Then
            If Not IsNumeric(Resultado) Then Exit Function
        End If
        '--------------------------------------
        COMPRUEBAasc = True

    End Function


    ''' <summary>
    ''' Reads one line into Valor and counts it in nReg. At end of stream it returns False and
    ''' leaves both unchanged; a read error is reported through ShowError and also returns False.
    ''' </summary>
    Public Function LeeAsc(ByRef sr As StreamReader, ByRef nReg As Integer, ByRef Valor As String) As Boolean
        On Error GoTo error_Renamed
        LeeAsc = False
        If sr.EndOfStream Then

            Exit Function
        End If
        Valor = sr.ReadLine
        'insertamos el valor del campo 
        nReg = nReg + 1
        LeeAsc = True
        Exit Function

error_Renamed:
        ShowError("LeeAsc", Nothing, False)

    End Function

#End Region

#Region "Exportación a KML"
    ''' <summary>
    ''' Lists PLANTAREAL values in row order, adding a value whenever it differs from the previous
    ''' row's, so it relies on rows being grouped by floor, as generarKML appends them floor by
    ''' floor: values 0, 0, 1, 1, 2 give 0, 1, 2. An empty table gives an empty collection; an
    ''' error, such as a null floor, returns Nothing.
    ''' </summary>
    Private Function damePlantas(ByVal rsLocales As DataTable) As CatObjects.Collection

        On Error GoTo error_Renamed
        Dim plantasReales As New CatObjects.Collection
        'devolvemos una coleccion con las plantas reales distintas
        Dim plantaBuena As Integer = -10000
        'poblamos la coleccion
        With rsLocales
            Dim u As Integer
            For u = 0 To rsLocales.Rows.Count - 1
                If .Rows(u)("plantareal") <> plantaBuena Then
                    plantaBuena = CInt(.Rows(u)("plantareal"))
                    plantasReales.Add(plantaBuena, "", "")
                End If
            Next
        End With
        damePlantas = plantasReales
        Exit Function

error_Renamed:
        'no hay locales
    End Function

    ''' <summary>
    ''' Style and base height for a premise on the general floor. Altura is plantasBajo × 3 + 0.1,
    ''' written into a String; the callers pass an Integer, which gets it back rounded, so one floor
    ''' below grade gives 3.1 and then 3. Color is decided by the first test that matches, in order:
    ''' the codes in the first block keep pg-sobre, codes starting with a minus or SS or exactly
    ''' ZPAV give pg-bajo, then come pg-jardin, pg-piscina, pg-solar for the listed words,
    ''' pg-cultivo for lowercase codes, and pg-sobre for the rest.
    ''' </summary>
    Private Sub dameDestinoPG(ByVal Atributo As String, ByRef Altura As String, ByRef Color As String, ByRef plantasBajo As Integer)
        'en la planta general no nos interesan las superficies
        Altura = (plantasBajo * 3) + 0.1

        Dim primeraLetra As String
        primeraLetra = Left(Atributo, 1)
        Color = "pg-sobre"
        ' Every exit in this block keeps pg-sobre; a code that passes all of them goes on to the
        ' ground classes below.
        If primeraLetra = "I" Or primeraLetra = "V" Or primeraLetra = "X" Then Exit Sub
        If modCadenas.InStr(Atributo, "+I") <> 0 Then Exit Sub
        If modCadenas.InStr(Atributo, "+V") <> 0 Then Exit Sub
        If modCadenas.InStr(Atributo, "+X") <> 0 Then Exit Sub
        Dim dosLetras As String
        Dim tresLetras As String = Left(Atributo, 3)
        If tresLetras = "TZA" Or tresLetras = "TER" Or tresLetras = "SOP" Or tresLetras = "PJE" Then Exit Sub
        If primeraLetra = "T" Or primeraLetra = "B" Or tresLetras = "ESC" Then Exit Sub
        If tresLetras = "EPT" Or tresLetras = "TRF" Then Exit Sub
        dosLetras = Left(Atributo, 2)
        If dosLetras = "CO" Then Exit Sub

        If primeraLetra = "-" Or dosLetras = "SS" Or Atributo = "ZPAV" Then
            Color = "pg-bajo"
        Else 'es color jardin,etc
            Color = "pg-jardin"
            'parque/jardin
            If dosLetras = "JD" Or tresLetras = "PRG" Or tresLetras = "GON" Then Exit Sub
            'campo de deportes
            If dosLetras = "ZD" Or tresLetras = "FUT" Or tresLetras = "TEN" Then Exit Sub
            If dosLetras = "PI" Or tresLetras = "ETQ" Or tresLetras = "DEP" Then
                Color = "pg-piscina"
            Else
                Color = "pg-solar"

                'comparacion literal con el atributo completo
                Atributo = Trim(Atributo)
                If Atributo = "P" Or Atributo = "POR" Or Atributo = "PATIO" Then Exit Sub
                If Atributo = "MAR" Or Atributo = "RUINA" Then Exit Sub
                If Atributo = "SOLAR" Then Exit Sub
                If Atributo = "SUELO" Then Exit Sub
                If Atributo = "TERRENY" Or Atributo = "PAV" Then Exit Sub
                ' A lowercase first letter, a to z by character code, gives the cultivation style.
                ' An empty attribute reaches Asc of an empty string, which raises and is handled
                ' by the caller's error handler.
                If Asc(primeraLetra) >= 97 And Asc(primeraLetra) <= 122 Then     'minusculas (color cultivos/explotaciones)
                    Color = "pg-cultivo"
                Else
                    'el resto se pinta como los techos
                    Color = "pg-sobre"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Style, base height and faces to draw for a premise on a significant floor. The three-letter
    ''' code is reduced to its family, then the Select sets Color to a style id written by
    ''' creaCabeceraKML and may clear pintaSuelo, pintaTecho or pintaParedes or lower alturaPared.
    ''' Altura is (Planta - 1) × 2.95 for any type, written into a String that the caller's Integer
    ''' gets back rounded, so Planta 4 gives 8.85 and then 9.
    ''' </summary>
    Private Sub dameDestinoPS(ByVal Destino As String, ByRef Altura As String, ByRef Color As String, ByVal Planta As Object, _
                              ByRef pintaSuelo As Boolean, ByRef pintaTecho As Boolean, ByRef pintaParedes As Boolean, _
                              ByRef alturaPared As Double)
        Dim tipo As String
        ' Only the first dot field, cut to three characters, decides the type, so V.001 is judged
        ' as V and AAP.01 as AAP.
        tipo = UCase(Trim(Destino))
        tipo = GetFirstWord(tipo, ".", True)
        tipo = Left(tipo, 3)

        ' Each letter family is collapsed to one letter so the Select below can match it. COM,
        ' ESC, KPS, PTO, POR, TZA and YSP keep their three letters. V, A, M and R are not collapsed, so a
        ' longer code such as "VIV" reaches Case Else, which also gives "vivienda".
        If Left(tipo, 1) = "C" And tipo <> "COM" Then tipo = "C"
        If Left(tipo, 1) = "E" And tipo <> "ESC" Then tipo = "E"
        If Left(tipo, 1) = "G" Then tipo = "G"
        If Left(tipo, 1) = "I" Then tipo = "I"
        If Left(tipo, 1) = "K" And tipo <> "KPS" Then tipo = "K"
        If Left(tipo, 1) = "O" Then tipo = "O"
        If Left(tipo, 1) = "P" And tipo <> "PTO" And tipo <> "POR" Then tipo = "P"
        If Left(tipo, 1) = "T" And tipo <> "TZA" Then tipo = "T"
        If Left(tipo, 1) = "Y" And tipo <> "YSP" Then tipo = "Y"

        pintaSuelo = True
        pintaTecho = True
        pintaParedes = True
        alturaPared = 2.95
        ' Computed before the Select, so the smaller wall heights set there change only the walls,
        ' not the base height.
        Altura = (Planta - 1) * alturaPared
        Select Case tipo
            ' locales tecnicos (no se crean techos, cubiertas ni suelos)
            Case "PTO", "HUE" 'HUE tiene que mirarse la ALTURA
                ' PTO and HUE get no faces, so the writers produce no Placemark or feature for
                ' them; Color is not assigned and keeps the value the caller's variable already
                ' held.
                pintaSuelo = False
                pintaTecho = False
                pintaParedes = False
            ' COMUNES
            Case "COM", "ACC", "ESC"
                Color = "comun"
            Case "V"
                Color = "vivienda"

            'TERRAZAS Y SIMILARES
            Case "TZA"
                ' Terraces get walls of 1.5 and no roof.
                Color = "vivienda"
                alturaPared = 1.5
                pintaTecho = False

            ' Walls are dropped, while floor and roof are still drawn.
            Case "SOP", "POR", "YSP"
                Color = "vivienda"
                pintaParedes = False

                'GARAJES Y ALMACENES
            Case "AAP", "A"
                Color = "aparcamiento"
            Case "AAL", "AES"
                Color = "almacen"

                'LOCALES COMERCIALES Y DE OFICINAS
            Case "C"
                Color = "comercio"
            Case "E"
                Color = "enseñanza"
            Case "G"
                Color = "turismo"
            Case "I"
                Color = "industrial"

                'INSTALACIONES DEPORTIVAS
            Case "KPS"
                ' Pools, sports grounds and plots draw only the floor plate; with walls off, the
                ' 0.2 wall height has no effect on the output.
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

                'VARIOS
            Case "P"
                Color = "publico"
            Case "R"
                Color = "religioso"
            Case "T"
                Color = "espectaculo"
            Case "Y"
                Color = "otros"
            Case Else
                Color = "vivienda"
        End Select

    End Sub

    ''' <summary>
    ''' As in dameDestinoPS, codes are collapsed to their family's first letter, so "C01" maps
    ''' to "Comercio".
    ''' </summary>
    Private Function dameTipoLocal(ByVal usoCentroide As String) As String

        usoCentroide = UCase(Trim(usoCentroide))
        usoCentroide = GetFirstWord(usoCentroide, ".", True)
        usoCentroide = Left(usoCentroide, 3)
        If Left(usoCentroide, 1) = "C" And usoCentroide <> "COM" Then usoCentroide = "C"
        If Left(usoCentroide, 1) = "E" And usoCentroide <> "ESC" Then usoCentroide = "E"
        If Left(usoCentroide, 1) = "G" Then usoCentroide = "G"
        If Left(usoCentroide, 1) = "I" Then usoCentroide = "I"
        If Left(usoCentroide, 1) = "K" And usoCentroide <> "KPS" Then usoCentroide = "K"
        If Left(usoCentroide, 1) = "O" Then usoCentroide = "O"
        If Left(usoCentroide, 1) = "P" And usoCentroide <> "PTO" And usoCentroide <> "POR" Then usoCentroide = "P"
        If Left(usoCentroide, 1) = "T" And usoCentroide <> "TZA" Then usoCentroide = "T"
        If Left(usoCentroide, 1) = "Y" And usoCentroide <> "YSP" Then usoCentroide = "Y"

        ' Returns the label written in Placemark descriptions and as currentUse in GML; codes not
        ' listed and the Y family give Local, while YSP gives lowercase vivienda.
        Select Case usoCentroide
            ' COMUNES
            Case "COM", "ACC", "ESC"
                dameTipoLocal = "Local COMUN"
            Case "V"
                dameTipoLocal = "Vivienda"

                'TERRAZAS Y SIMILARES
            Case "TZA"
                dameTipoLocal = "Terraza"
            Case "SOP"
                dameTipoLocal = "Soportal"
            Case "POR"
                dameTipoLocal = "Porche"
            Case "YSP"
                dameTipoLocal = "vivienda"
                'GARAJES Y ALMACENES
            Case "AAP", "A"
                dameTipoLocal = "Aparcamiento"
            Case "AAL", "AES"
                dameTipoLocal = "Almacén"

                'LOCALES COMERCIALES Y DE OFICINAS
            Case "C"
                dameTipoLocal = "Comercio"
            Case "E"
                dameTipoLocal = "Enseñanza"
            Case "G"
                dameTipoLocal = "Turismo"
            Case "I"
                dameTipoLocal = "Industrial"

                'INSTALACIONES DEPORTIVAS
            Case "KPS"
                dameTipoLocal = "Piscina"
            Case "K"
                dameTipoLocal = "Deportivo"

                'OTRAS INSTALACIONES
            Case "M"
                dameTipoLocal = "Solar"
            Case "O"
                dameTipoLocal = "Oficina"

                'VARIOS
            Case "P"
                dameTipoLocal = "Publico"
            Case "R"
                dameTipoLocal = "Religioso"
            Case "T"
                dameTipoLocal = "Espectaculo"
            Case "Y"
                dameTipoLocal = "Local"
            Case Else
                dameTipoLocal = "Local"
        End Select
    End Function

    ''' <summary>
    ''' Builds a KML, the default, or a GML model of a parcel from RutaDXF and the ASC with the same
    ''' base name in the same folder, writes it into a KML or GML folder under the temporary
    ''' directory next to copies of the folder's JPG photos, and can open it. Returns True only when
    ''' the whole file was written; a failed writer or any runtime error returns False, the latter
    ''' through the handler at the end, which closes the readers.
    ''' </summary>
    Public Function generarKML(ByVal RutaDXF As String, ByVal abrirConGoogleEarth As Boolean, Optional ByVal formato As String = "KML") As Boolean
        On Error GoTo errror
        On Error GoTo errror

        Dim i As Integer
        Dim j As Integer
        Dim contador As Integer
        Dim MinBx, MinBy, MaxBx, MaxBy As Double
        Dim n As Integer
        Dim Mensaje As String

        Dim FXgerencia As String
        Dim CodigoAplicacionDIGITAL As String
        Dim CodMunicipio As String
        Dim CodigoAplicacionANOTA As String
        Dim VersionDatos As String
        Dim NumProceso As String
        Dim CodigoSGVC As String
        Dim CodDelegacion As String
        Dim CodigoEntidad As String
        Dim Registro1 As String
        Dim Registro2 As String
        Dim FXparcela As String
        Dim SupSobre As String
        Dim SupBajo As String
        Dim SupTotal As String
        Dim LongFachada As String
        Dim CodProvincia As String
        Dim CodDistrito As String
        Dim Numero As String
        Dim CodVia As String
        Dim NombreVia As String
        Dim CodParcela As String
        Dim SupParcela As String
        Dim sAux As String
        Dim sAux2 As String
        Dim sAux3 As String
        Dim strNPS As String 'numero de plantas significativas
        Dim sSuperficie As String
        Dim code As String
        Dim entidad As String
        Dim cadZ As String
        Dim superaux As Double
        Dim alturasBajoRasante As CatObjects.Strings
        Dim poligono As CatObjects.Polygon
        Dim plantasBajo As Integer
        Dim tipoDangle As Integer
        Dim alturaSobre, alturaBajo, numeroPlanta As Double

        'los mosaicos
        Dim NombreFicheroDXF As String = modFileSystem.NoExten(modFileSystem.FileName(RutaDXF))
        Dim Directorio As String = modFileSystem.dirName(RutaDXF)
        ' Only the folder and base name of RutaDXF are used to locate both inputs, so the
        ' extension passed in RutaDXF does not matter.
        If Right(Directorio, 1) <> "\" Then Directorio = Directorio & "\"
        Dim srg As StreamReader
        srg = New StreamReader(Directorio & NombreFicheroDXF & ".dxf", Encoding.GetEncoding(1252))
        Dim srAsc As StreamReader
        srAsc = New StreamReader(Directorio & NombreFicheroDXF & ".asc", Encoding.GetEncoding(1252))
        n = 0
        contador = 0
        ' Extent sentinels: the DXF readers widen these ByRef values as they see coordinates, and
        ' their midpoint later becomes the Tramificador offset.
        MinBx = 99999999999999.0#
        MinBy = 99999999999999.0#
        MaxBx = -99999999999999.0#
        MaxBy = -99999999999999.0#

        Dim PlantaBajoRasante As Integer
        Dim PlantaSobreRasante As Integer

        ' Per-floor arrays used from index 1 up to the ASC's significant-floor count, with index 0
        ' of SupPlanta holding the parcel area; more than 50 significant floors run past them and
        ' end in the error handler.
        Dim PlantaSignificativa(50) As String
        Dim sNombrePlanta(50) As String
        Dim NumUsos(50) As String
        Dim UsosPlanta(50) As CatObjects.Strings
        Dim UsoSignificativa(50) As String
        Dim SupPlanta(50) As Double
        Dim Superficie As Double

        'Matriz de Locales
        Dim MatrizPlantaS As New DataTable

        Dim indice As Integer
        Dim plantasRealesSalvadas As CatObjects.Collection
        Dim mensajeError1 As Object
        Dim mensajeError2 As Object

        Dim MatrizLineaS As DataTable
        Dim MatrizTextoS As DataTable
        Dim MatrizCentroidesS As DataTable

        With MatrizPlantaS
            .Columns.Add("PLANTASIG", System.Type.GetType("System.String"))
            .Columns("PLANTASIG").MaxLength = 35
            .Columns.Add("PLANTAREAL", System.Type.GetType("System.Int32"))
            .Columns.Add("SUPERFICIE", System.Type.GetType("System.Double"))
            .Columns.Add("ATRIBUTOIZDA", System.Type.GetType("System.String"))
            .Columns("ATRIBUTOIZDA").MaxLength = 20
            .Columns.Add("ATRIBUTODCHA", System.Type.GetType("System.String"))
            .Columns("ATRIBUTODCHA").MaxLength = 20
            .Columns.Add("NUMLOCAL", System.Type.GetType("System.String"))
            .Columns("NUMLOCAL").MaxLength = 3
            .Columns.Add("SHAPE", System.Type.GetType("System.Object"))
        End With

        indice = 1
        'BUSCAMOS LAS PLANTAS REALES
        plantasRealesSalvadas = New CatObjects.Collection
        ' Entry 1 stands for the general floor, index 0, which is written once; each significant
        ' floor then adds its equal-floor count, and salvarKML and salvarGML read floor k's count
        ' back with Item(k + 1).
        plantasRealesSalvadas.Add(1, "", "")
        mensajeError1 = " no es numérico, contiene caracteres"
        mensajeError2 = " es una cadena vacia"

        ' The ASC header is consumed record by record in this fixed order. The If bodies are
        ' empty, so a failed check only leaves an unusual value in the variable, and each call
        ' that finds a record still consumes it, which keeps later reads aligned.
        If Not COMPRUEBAasc(srAsc, n, FXgerencia, 3) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, CodigoAplicacionDIGITAL, 1) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, CodMunicipio, 3) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, CodigoAplicacionANOTA, 1) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, VersionDatos, 3) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, NumProceso, 1) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, CodigoSGVC, 1) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, CodDelegacion, 3) Then
        End If
        If LeeAsc(srAsc, n, CodigoEntidad) Then
        End If

        'Leemos la referencia Catastral
        If Not COMPRUEBAasc(srAsc, n, Registro1, 1) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, Registro2, 1) Then
        End If
        Dim FXREFAC As String
        ' A reference split into 5 and 9 characters is rejoined as second then first, 14
        ' characters, and recut into two 7-character halves, the split used for the KML name and
        ' query link.
        If Len(Registro1) = 5 And Len(Registro2) = 9 Then
            FXREFAC = Registro2 & Registro1
            Registro1 = Left(FXREFAC, 7)
            Registro2 = Right(FXREFAC, 7)
        End If
        If Not COMPRUEBAasc(srAsc, n, FXparcela, 1) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, SupSobre, 1) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, SupBajo, 1) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, SupTotal, 1) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, LongFachada, 3) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, CodProvincia, 1) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, CodDistrito, 1) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, Numero, 3) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, CodVia, 1) Then
        End If
        If LeeAsc(srAsc, n, NombreVia) Then
        End If
        If LeeAsc(srAsc, n, CodParcela) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, SupParcela, 3) Then
        End If
        ' Index 0 holds the parcel area read from the ASC.
        SupPlanta(0) = MiVal(SupParcela)
        If Not COMPRUEBAasc(srAsc, n, sAux, 3) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, sAux2, 3) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, sAux3, 3) Then
        End If
        If Not COMPRUEBAasc(srAsc, n, strNPS, 3) Then
        End If

        'leemos las superficies de los locales
        PlantaBajoRasante = 0
        Superficie = 0
        i = 0
        PlantaSobreRasante = 0
        ' Each significant floor block holds its equal-floor count, name, number of uses and then
        ' pairs of use code and area; CInt raises on a non-numeric floor count and ends in the
        ' handler.
        For i = 1 To CInt(strNPS)
            If Not COMPRUEBAasc(srAsc, n, PlantaSignificativa(i), 3) Then
            Else
                ' Summed only when the count record passes its checks, so this total counts the
                ' real floors of every significant floor read.
                PlantaBajoRasante = PlantaBajoRasante + Val(PlantaSignificativa(i))
            End If

            'INSERTAMOS ESAS PLANTAS REALES
            plantasRealesSalvadas.Add(PlantaSignificativa(i), "", "")

            If Not COMPRUEBAasc(srAsc, n, sNombrePlanta(i), 1) Then
            End If
            Mensaje = " en la " & NombrePlanta(i, sNombrePlanta)

            'Numero de usos en la Planta
            If Not COMPRUEBAasc(srAsc, n, NumUsos(i), 3) Then
            End If

            UsosPlanta(i) = New CatObjects.Strings
            For j = 1 To CInt(Val(NumUsos(i)))
                If LeeAsc(srAsc, n, UsoSignificativa(i)) Then
                End If
                ' Only the first dot field of the use decides: technical codes PTO and HUE and the
                ' terrace-like codes TZA, POR, SOP and YSP are left out of the floor's use list.
                Dim NumPlanInv As String = UCase(Trim(UsoSignificativa(i)))
                Dim NumPlanInv2 As String = GetFirstWord(NumPlanInv, ".", True)
                'quitamos los usos que no son locales
                If Left(NumPlanInv2, 3) <> "PTO" And NumPlanInv2 <> "HUE" _
                And Left(NumPlanInv2, 3) <> "TZA" And Left(NumPlanInv2, 3) <> "POR" And Left(NumPlanInv2, 3) <> "SOP" _
                And Left(NumPlanInv2, 3) <> "YSP" Then
                    UsosPlanta(i).Add(NumPlanInv2)
                End If

                ' Stops this floor's uses if the file ends between a use and its area.
                If srAsc.EndOfStream Then Exit For
                If Not COMPRUEBAasc(srAsc, n, sSuperficie, 1) Then Continue For

                ' PTO and HUE areas are read but not added to either total.
                If Left(NumPlanInv2, 3) = "PTO" Or NumPlanInv2 = "HUE" Then Continue For

                ' The running total multiplies by the equal-floor count; the per-floor sum below
                ' does not.
                Superficie = Superficie + MiVal(sSuperficie) * MiVal(PlantaSignificativa(i))
                ' An area with no point and more than seven characters is read as seven whole
                ' digits followed by decimals, so 000012345 becomes 0000123.45, that is 123.45.
                If InStr(sSuperficie, ".") = 0 And Len(sSuperficie) > 7 Then
                    sSuperficie = Left(sSuperficie, 7) & "." & Right(sSuperficie, Len(sSuperficie) - 7)
                End If
                SupPlanta(i) = SupPlanta(i) + Val(sSuperficie)
            Next
            ' Counts significant floors whether or not their records passed; this is the top floor
            ' index the geometry loop visits.
            PlantaSobreRasante = PlantaSobreRasante + 1
        Next i

        srAsc.Close()

        ' The record counter is reset because Lee2dxf counts DXF lines in the same variable.
        n = 0

        MatrizLineaS = New DataTable
        MatrizTextoS = New DataTable
        MatrizCentroidesS = New DataTable

        MatrizLineaS.Columns.Add("PLANTA", System.Type.GetType("System.Int32"))
        MatrizLineaS.Columns.Add("TIPO", System.Type.GetType("System.String"))
        MatrizLineaS.Columns.Add("SHAPE", System.Type.GetType("System.Object"))
        MatrizLineaS.Columns.Add("LAYER", System.Type.GetType("System.String"))

        MatrizTextoS.Columns.Add("PLANTA", System.Type.GetType("System.Int32"))
        MatrizTextoS.Columns.Add("TIPO", System.Type.GetType("System.String"))
        MatrizTextoS.Columns.Add("X", System.Type.GetType("System.Double"))
        MatrizTextoS.Columns.Add("Y", System.Type.GetType("System.Double"))
        MatrizTextoS.Columns.Add("TEXTO", System.Type.GetType("System.String"))
        MatrizTextoS.Columns.Add("LAYER", System.Type.GetType("System.String"))

        MatrizCentroidesS.Columns.Add("PLANTA", System.Type.GetType("System.Int32"))
        MatrizCentroidesS.Columns.Add("X", System.Type.GetType("System.Double"))
        MatrizCentroidesS.Columns.Add("Y", System.Type.GetType("System.Double"))
        MatrizCentroidesS.Columns.Add("USO", System.Type.GetType("System.String"))
        MatrizCentroidesS.Columns.Add("SUPERFICIE", System.Type.GetType("System.Double"))
        MatrizCentroidesS.Columns.Add("LAYER", System.Type.GetType("System.String"))

        ' Starts with VERTEX and SEQEND and collects the name of every other entity type met in
        ' ENTITIES.
        Dim LayerNoSig As New CatObjects.Strings
        LayerNoSig.Add("VERTEX")
        LayerNoSig.Add("SEQEND")

        Dim bOk As Boolean = False

        'bucle para leer el dxf
        '*****************************************************************
        While Not srg.EndOfStream
            If Not Lee2dxf(srg, n, code, entidad) Then Exit While
            'Si code=0 y Segundo dato SECTION ,entonces comienza una 
            'nueva session a leer, si no sigue buscando la 
            'linea que comience por SECTION
            If Val(Trim(code)) = 0 And entidad = "SECTION" Then
                'Siguiente linea tiene que ser 2 
                'Y entidad ENTITIES
                If Not Lee2dxf(srg, n, code, entidad) Then Exit While
                'Si code es 2 y la entidad es ENTITIES
                'la sección tiene datos a leer
                If Val(Trim(code)) = 2 And entidad = "ENTITIES" Then
                    ' contador is a lookahead flag: after TEXT and LWPOLYLINE the next read is
                    ' skipped, so the pair those readers leave in code and entidad is examined as
                    ' the next entity; the other readers are followed by a fresh read.
                    contador = 0
                    Do
                        If contador = 0 Then
                            If Not Lee2dxf(srg, n, code, entidad) Then Exit Do
                        Else
                            contador = 0
                        End If

                        'Si code=0,entonces comienza una nueva 
                        'entidad a leer
                        If Val(Trim(code)) = 0 Then
                            Select Case entidad
                                Case "LINE", "LWLINE"
                                    ' Each reader appends to MatrizLineaS or MatrizTextoS and
                                    ' widens MinBx, MinBy, MaxBx and MaxBy.
                                    modDXF.Linea(MatrizLineaS, srg, n, code, entidad, MinBx, MinBy, MaxBx, MaxBy)
                                Case "POINT"
                                    CatObjects.modDXF.Punto(srg, n, code, entidad, MinBx, MinBy, MaxBx, MaxBy)
                                Case "TEXT"
                                    If Not CatObjects.modDXF.texto(MatrizTextoS, srg, n, code, entidad, MinBx, MinBy, MaxBx, MaxBy) Then
                                    End If
                                    contador = 1
                                Case "POLYLINE"
                                    modDXF.Polilinea(MatrizLineaS, srg, n, code, entidad, MinBx, MinBy, MaxBx, MaxBy, cadZ)
                                Case "LWPOLYLINE"
                                    modDXF.LwPolilinea(MatrizLineaS, srg, n, code, entidad, MinBx, MinBy, MaxBx, MaxBy)
                                    contador = 1
                                Case "ENDSEC"
                                    Exit Do
                                Case Else
                                    LayerNoSig.Add(entidad)
                            End Select
                        End If

                    Loop
                    ' Only the first ENTITIES section is read; the outer loop ends here.
                    Exit While
                End If

                If Val(Trim(code)) = 2 And entidad <> "TABLES" Then
                    'sI ES UN DXF CORRECTO
                    bOk = True
                End If
            Else
                bOk = True
            End If

        End While

        srg.Close()

        Dim cont2 As Integer
        Dim PlantaLocal As Integer
        Dim UsoLocal As String
        Dim texto1 As String
        Dim X As Double
        Dim Y As Double
        'recorremos la matriz de textos y sacamos los centroides
        cont2 = 0
        ' Label texts whose type ends in AA or AU become premise centroids at the text position
        ' with the label as the use; nvl stands in 0, two blanks or an empty text for nulls so a
        ' partial text row does not raise.
        For Each row As DataRow In MatrizTextoS.Rows
            PlantaLocal = CInt(nvl(row("PLANTA"), 0))
            UsoLocal = Right(CStr(nvl(row("TIPO"), "  ")), 2)
            texto1 = CStr(nvl(row("TEXTO"), ""))
            X = CDbl(nvl(row("X"), 0.0#))
            Y = CDbl(nvl(row("Y"), 0.0#))
            If UsoLocal = "AA" Or UsoLocal = "AU" Then
                'ponemos el uso la planta la x la y
                MatrizCentroidesS.Rows.Add()
                Dim un As Integer = MatrizCentroidesS.Rows.Count - 1
                MatrizCentroidesS.Rows(un)("PLANTA") = PlantaLocal
                MatrizCentroidesS.Rows(un)("X") = X
                MatrizCentroidesS.Rows(un)("Y") = Y
                MatrizCentroidesS.Rows(un)("USO") = texto1
            End If
        Next

        'ordenamos la matriz de textos por coordenadas, ya que van
        'en posiciones completamente aleatorias
        MatrizTextoS = Accesorios.OrdenaDataTable(MatrizTextoS, "X")

        Dim answer As Boolean
        Dim cResultado As String
        Dim u As Integer
        'recorremos los centroides y buscamos el texto de superficie
        For Each r1 As DataRow In MatrizCentroidesS.Rows
            ' For each centroid, the area text is searched among texts sorted by X: first the
            ' index of the first text with X at least X − 0.05, then forward while X stays within
            ' X + 0.05. Among AS texts on the same floor, one at exactly the same Y is taken at
            ' once; otherwise the last one whose Y lies from Y − 0.05 to Y + 0.8 is kept. A label
            ' at (100.00, 50.00) and an area text 85 at (100.02, 50.40) give SUPERFICIE 85 and
            ' move the centroid to Y 50.40.
            answer = False
            X = CDbl(r1("x"))
            Y = CDbl(r1("y"))
            PlantaLocal = CInt(r1("PLANTA"))
            ' A negative sentinel; Val(cResultado) >= 0 below is how a found surface text is told
            ' apart from none.
            cResultado = CStr(-0.000001)

            'buscamos por x
            For u = 0 To MatrizTextoS.Rows.Count - 1
                ' When no text reaches the window, u ends at the row count and the next loop does
                ' not run.
                If MatrizTextoS.Rows(u)("X") >= X - 0.05 Then Exit For
            Next
            For u = u To MatrizTextoS.Rows.Count - 1
                If MatrizTextoS.Rows(u)("X") > X + 0.05 Then Exit For
                UsoLocal = Right(CStr(MatrizTextoS.Rows(u)("TIPO")), 2)
                If UsoLocal = "AS" And MatrizTextoS.Rows(u)("PLANTA") = PlantaLocal Then
                    If MatrizTextoS.Rows(u)("y") = Y Then
                        texto1 = CStr(MatrizTextoS.Rows(u)("TEXTO"))
                        ' A non-numeric text at the exact Y sets area 0 rather than leaving it
                        ' missing.
                        If IsNumeric(texto1) Then
                            r1("SUPERFICIE") = Val(texto1)
                        Else
                            r1("SUPERFICIE") = 0.0#
                        End If
                        answer = True
                        Exit For
                    End If
                    If MatrizTextoS.Rows(u)("y") <= Y + 0.8 And MatrizTextoS.Rows(u)("y") >= Y - 0.05 Then
                        cResultado = CStr(MatrizTextoS.Rows(u)("TEXTO"))
                        superaux = CDbl(MatrizTextoS.Rows(u)("y"))
                    End If
                End If
            Next
            If Not answer Then
                ' Val of a non-numeric nearby text is 0, which passes this test, so such a text
                ' gives area 0; with none kept, the area is set to the negative value that marks
                ' it missing.
                If Val(cResultado) >= 0 Then
                    r1("SUPERFICIE") = Val(cResultado)
                    ' The centroid takes the area text's Y, and that moved position is what
                    ' GetPoligonoCentroide later uses to find the enclosing polygon.
                    r1("Y") = superaux
                    answer = True
                Else
                    r1("SUPERFICIE") = -0.000001
                End If
            End If
        Next

        ' Working buffers shared by every Tramificador call below; capacities are passed in nglXY
        ' and ngnXY and the arrays grown when a call reports too little space.
        Dim poliParts(10) As Integer
        Dim poliPointX(100) As Double
        Dim poliPointY(100) As Double

        Dim Tram As Tramificador.Tramifica
        Dim Dang As Tramificador.Tramifica
        Dang = New Tramificador.Tramifica
        Tram = New Tramificador.Tramifica

        ' Tram will hold every drawn line of a floor to find the premise polygons, and Dang only
        ' the parcel lines to find the outline. Both use 0.01 tolerances and centre on the
        ' midpoint of the drawing extents, so X extents 1000 and 1200 give XOffset 1100.
        Tram.Precision = 0.01
        Tram.PrimeraLineaRigida = 0
        Tram.TolLineas = 0.01
        Tram.TolPuntos = 0.01
        Tram.TolRedondeo = 0
        Tram.XOffset = (MaxBx + MinBx) / 2
        Tram.YOffset = (MaxBy + MinBy) / 2
        Dang.Precision = 0.01
        Dang.PrimeraLineaRigida = 0
        Dang.TolLineas = 0.01
        Dang.TolPuntos = 0.01
        Dang.TolRedondeo = 0
        Dang.XOffset = (MaxBx + MinBx) / 2
        Dang.YOffset = (MaxBy + MinBy) / 2

        Dim nglXY As Integer, ngnXY As Integer
        Dim estado As Integer
        Dim strLinea As String
        Dim superficieAcumuladaPlanta As Double
        Dim plantaActual As Integer

        ' Floor 0 is the general floor and 1 to PlantaSobreRasante the significant floors; both
        ' engines are cleared so each floor is built from its own lines.
        For plantaActual = 0 To PlantaSobreRasante

            superficieAcumuladaPlanta = 0
            Tram.Clear()
            Dang.Clear()
            Mensaje = " en la " & NombrePlanta(plantaActual, sNombrePlanta)
            For Each row As DataRow In MatrizLineaS.Rows

                If row("PLANTA") = plantaActual Then
                    'creamos la disgregación por planta
                    If row("TIPO") <> "LF" Then
                        ' LF lines are left out; every other type goes to Tram, and LP lines also
                        ' go to Dang.
                        GeomShapeLib.PoliCreate2(row("SHAPE"), nglXY, ngnXY, poliParts, poliPointX, poliPointY)
                        Tram.AddPoliLinea(1, nglXY, ngnXY, poliParts(0), poliPointX(0), poliPointY(0))
                        If row("TIPO") = "LP" Then
                            Dang.AddPoliLinea(1, nglXY, ngnXY, poliParts(0), poliPointX(0), poliPointY(0))
                        End If
                    End If
                End If

            Next


            Dang.EjecutaTramificacion()
            Dang.ConstruyePoligonos(1)
            ' Buffer protocol: the call receives the capacity in nglXY and ngnXY and, on
            ' trBufferInsuficiente, returns the sizes it needs; the arrays are then grown to one
            ' more than that and the call repeated once. A result of 1 means a polygon was
            ' delivered.
            nglXY = UBound(poliParts)
            ngnXY = UBound(poliPointX)
            estado = Dang.GetPoligono(nglXY, ngnXY, poliParts(0), poliPointX(0), poliPointY(0))
            If estado = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                If nglXY > UBound(poliParts) Then ReDim poliParts(nglXY + 1)
                If ngnXY > UBound(poliPointX) Then
                    ReDim poliPointX(ngnXY + 1)
                    ReDim poliPointY(ngnXY + 1)
                End If
                estado = Dang.GetPoligono(nglXY, ngnXY, poliParts(0), poliPointX(0), poliPointY(0))
            End If
            If estado = 1 Then
                ' The first outline polygon becomes poligono; each later one that does not overlap
                ' it is merged in as extra parts, so separate pieces end up in one shape. poligono
                ' is declared outside the floor loop, so a floor yielding no outline keeps the one
                ' built earlier.
                Dim n_poligonos As Integer = 1
                poligono = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, nglXY, ngnXY, poliParts, poliPointX, poliPointY)
                Dim Poligono2 As CatObjects.Polygon
                While estado = 1
                    estado = Dang.GetPoligono(nglXY, ngnXY, poliParts(0), poliPointX(0), poliPointY(0))
                    If estado = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                        If nglXY > UBound(poliParts) Then ReDim poliParts(nglXY + 1)
                        If ngnXY > UBound(poliPointX) Then
                            ReDim poliPointX(ngnXY + 1)
                            ReDim poliPointY(ngnXY + 1)
                        End If
                        estado = Dang.GetPoligono(nglXY, ngnXY, poliParts(0), poliPointX(0), poliPointY(0))
                    End If
                    If estado = 1 Then
                        Poligono2 = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, nglXY, ngnXY, poliParts, poliPointX, poliPointY)
                        If Not GeomShapeLib.ShapeOverlap(Poligono2, poligono, 0, True) Then
                            n_poligonos = n_poligonos + 1

                            Dim Poligono3 As CatObjects.Polygon
                            Poligono3 = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, nglXY, ngnXY, poliParts, poliPointX, poliPointY)

                            For Each p As CatObjects.Points In Poligono3.Parts
                                poligono.Parts.Add(p, "")
                            Next

                        End If
                    End If
                End While
            End If

            ' Resets the capacities to the current array sizes, which may have grown above.
            nglXY = UBound(poliParts)   'ojo que se redimensiona en el PoliCreate
            ngnXY = UBound(poliPointX)   'ojo que se redimensiona en el PoliCreate
            Dim ClDangle As New CatObjects.Collection
            'repetimos lo mismo para las líneas sueltas
            estado = 1
            ' Collects the loose line pieces Dang could not close into polygons, then joins them
            ' with LineasUnion using its point tolerance and reads the first joined line's end
            ' points.
            While estado = 1

                nglXY = UBound(poliParts)   'ojo que se redimensiona en el PoliCreate
                ngnXY = UBound(poliPointX)   'ojo que se redimensiona en el PoliCreate
                estado = Dang.GetDangle(tipoDangle, nglXY, ngnXY, poliParts(0), poliPointX(0), poliPointY(0))
                If estado = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                    If nglXY > UBound(poliParts) Then ReDim poliParts(nglXY + 1)
                    If ngnXY > UBound(poliPointX) Then
                        ReDim poliPointX(ngnXY + 1)
                        ReDim poliPointY(ngnXY + 1)
                    End If
                    estado = Dang.GetDangle(tipoDangle, nglXY, ngnXY, poliParts(0), poliPointX(0), poliPointY(0))
                End If
                If estado = 1 Then

                    ClDangle.Add(GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, nglXY, ngnXY, poliParts, poliPointX, poliPointY), "", "")

                End If

            End While
            If ClDangle.Count > 0 Then
                ClDangle = GeomShapeLib.LineasUnion(ClDangle, Dang.TolPuntos, 0.01)
                If ClDangle.Count > 0 Then
                    Dim lineaPP As CatObjects.Line
                    Dim primerpunto As CatObjects.Point
                    Dim ultimoPunto As CatObjects.Point
                    lineaPP = CType(ClDangle(1), CatObjects.Line)
                    ngnXY = lineaPP.Parts(0).Count
                    primerpunto = lineaPP.Parts(0)(0)
                    ultimoPunto = lineaPP.Parts(0)(ngnXY - 1)
                End If
            End If

            'REPETIMOS DE NUEVO EL PROCESO PARA CENTROIDES Y LOCALES EN LA PLANTA ACTUAL
            Tram.EjecutaTramificacion()
            ' Tram runs after Dang's results are read; each centroid on this floor then asks for
            ' the polygon that contains it.
            Tram.ConstruyePoligonos(1)

            For Each row As DataRow In MatrizCentroidesS.Rows

                If row("PLANTA") = plantaActual Then
                    nglXY = UBound(poliParts)   'ojo que se redimensiona en el PoliCreate
                    ngnXY = UBound(poliPointX)   'ojo que se redimensiona en el PoliCreate
                    ' Same buffer protocol as above, with the centroid position choosing which
                    ' polygon is returned.
                    estado = Tram.GetPoligonoCentroide(CDbl(row("X")), CDbl(row("Y")), nglXY, ngnXY, poliParts(0), poliPointX(0), poliPointY(0))
                    If estado = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                        If nglXY > UBound(poliParts) Then ReDim poliParts(nglXY + 1)
                        If ngnXY > UBound(poliPointX) Then
                            ReDim poliPointX(ngnXY + 1)
                            ReDim poliPointY(ngnXY + 1)
                        End If
                        estado = Tram.GetPoligonoCentroide(CDbl(row("X")), CDbl(row("Y")), nglXY, ngnXY, poliParts(0), poliPointX(0), poliPointY(0))
                    End If
                    If estado = 1 Then
                        Dim superficiecentrointxt As Double = CDbl(row("SUPERFICIE"))
                        Dim poligonoLocal As CatObjects.Polygon
                        'Aqui tengo el poligono y la superficie calculada a partir del centroide
                        poligonoLocal = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, nglXY, ngnXY, poliParts, poliPointX, poliPointY)

                        ' One MatrizPlantaS row per located premise: the floor name, the floor
                        ' index, the use split at its first dot into ATRIBUTOIZDA and the rest in
                        ' ATRIBUTODCHA, so V.001 gives V and 001, then the area and the polygon. A
                        ' value longer than its column MaxLength raises and ends in the handler.
                        MatrizPlantaS.Rows.Add()
                        Dim ul As Integer = MatrizPlantaS.Rows.Count - 1
                        MatrizPlantaS.Rows(ul)("plantasig") = NombrePlanta(plantaActual, sNombrePlanta)
                        MatrizPlantaS.Rows(ul)("plantareal") = plantaActual
                        strLinea = UCase(Trim(CStr(row("USO"))))
                        Dim atrizq As String = GetFirstWord(strLinea, ".", True)
                        MatrizPlantaS.Rows(ul)("atributoizda") = atrizq
                        MatrizPlantaS.Rows(ul)("atributodcha") = strLinea
                        MatrizPlantaS.Rows(ul)("Superficie") = row("SUPERFICIE")
                        MatrizPlantaS.Rows(ul)("SHAPE") = poligonoLocal
                    End If
                End If
            Next

            'en la planta general buscamos las plantas bajo rasante
            If plantaActual = 0 Then
                ' On the general floor only: each centroid whose use does not start with ? and is
                ' not a subparcel, lying inside the outline, is passed to AlturasCU1; for those on
                ' floor 0 with area above 10 and a known use, a non-zero below-grade count is
                ' added to the list.
                alturasBajoRasante = New CatObjects.Strings
                For Each row As DataRow In MatrizCentroidesS.Rows
                    'omitimos los usos problematicos y las subparcelas
                    If Left(Trim(CStr(row("USO"))), 1) <> "?" And Not LibCatastro.CodigoEsSubparcela(CStr(row("USO"))) Then

                        Dim ptoCentroide As New CatObjects.Point
                        ptoCentroide.X = CDbl(row("X"))
                        ptoCentroide.Y = CDbl(row("Y"))
                        If Not poligono Is Nothing Then
                            If poligono.IsPointIn(ptoCentroide) Then

                                Dim codUsoCentroide As String = CStr(row("USO"))

                                Dim alturaCubierta As Double = 0

                                If LibCatastro.AlturasCU1(codUsoCentroide, alturaSobre, alturaBajo, alturaCubierta, numeroPlanta) And row("Planta") = 0 Then
                                    If row("SUPERFICIE") > 10 Then
                                        ' CLng rounds halves to even, so the small nudge makes 2.5
                                        ' give 3 instead of 2.
                                        If alturaBajo <> 0 Then alturasBajoRasante.Add(CStr(CLng(alturaBajo + 0.0001)))
                                    End If
                                End If

                            End If
                        End If
                    End If
                Next
            End If
        Next

        'CREO EL KML o el GML
        Dim KMLHelmert As CatObjects.Helmert
        ' KMLHelmert is filled by creaCabeceraKML, which receives it ByRef, and salvarKML then
        ' uses it to move every shape, so the header has to be written first.
        KMLHelmert = New CatObjects.Helmert
        Dim dirSalida As String = modFileSystem.GetDirTemp

        If Right(dirSalida, 1) <> "\" Then dirSalida = dirSalida & "\"
        ' Output goes to a KML or GML folder under the temporary directory, created if absent, and
        ' the file takes the DXF's base name with a .KML or .GML extension.
        If formato <> "GML" Then
            dirSalida = dirSalida & "\KML\"
        Else
            dirSalida = dirSalida & "GML\"
        End If

        If Not Directory.Exists(dirSalida) Then modFileSystem.CreaDirectorio(dirSalida)
        Dim ficheroSalida As String
        If formato <> "GML" Then
            ficheroSalida = dirSalida & modFileSystem.NoExten(NombreFicheroDXF) & ".KML"
        Else
            ficheroSalida = dirSalida & modFileSystem.NoExten(NombreFicheroDXF) & ".GML"
        End If
        'COPIAR TODAS LAS IMAGENES AL TEMP
        Dim Fotos As New CatObjects.Strings
        Dim FileFoto As String
        ' Copies every JPG next to the input into the output folder, overwriting copies from an
        ' earlier run, and keeps the names so the KML header can point to them by file name.
        FileFoto = modFileSystem.Dir(Directorio & "*.JPG", General.FileAttribute.Normal)
        Do While (FileFoto <> "")
            File.Copy(Directorio & FileFoto, dirSalida & FileFoto, True)
            Fotos.Add(FileFoto)
            FileFoto = modFileSystem.Dir() ' TRAE SIGUIENTE ELEMENTO
        Loop


        Dim codif As Encoding = System.Text.Encoding.GetEncoding(1252)
        Dim swFile As New StreamWriter(ficheroSalida, False, codif)

        'Creamos la cabecera
        If formato <> "GML" Then
            ' The gerencia code is the first two characters of its record, and the outline's
            ' extent frames the view; when no outline was built, poligono is Nothing and reading
            ' its extent ends in the handler.
            creaCabeceraKML(CInt(Left(FXgerencia, 2)), MatrizLineaS, swFile, poligono.Extent, KMLHelmert, Fotos, _
                             Registro1, Registro2, CInt(Val(CodMunicipio)))
        Else
            creaCabeceraGML(swFile)
        End If

        'numero de plantas bajo rasante
        For Each plantaUso As Object In alturasBajoRasante
            ' plantasBajo ends as the largest below-grade count found on the general floor, 0 when
            ' there is none; the comparison between the Object and the Integer is numeric.
            If plantasBajo < plantaUso Then plantasBajo = CInt(plantaUso)
        Next

        If formato <> "GML" Then
            ' A failed writer closes the file and returns False with the file left partly written.
            If Not salvarKML(MatrizPlantaS, swFile, KMLHelmert, plantasBajo, plantasRealesSalvadas) Then swFile.Close() : Exit Function
        Else
            If Not salvarGML(MatrizPlantaS, swFile, modFileSystem.NoExten(NombreFicheroDXF), Left(FXgerencia, 2), plantasBajo, plantasRealesSalvadas) Then swFile.Close() : Exit Function
        End If
        'cerramos el archivo sea cual sea
        If formato <> "GML" Then
            ' Closing tags are written here, not by the header writers, so header, body and this
            ' step must run in this order.
            swFile.WriteLine("</Document>")
            swFile.WriteLine("</kml>")
        Else
            swFile.WriteLine("</gml:FeatureCollection>")
        End If

        swFile.Close()

        If abrirConGoogleEarth Then
            ' A return value of 31 is taken as no program being available to open the file.
            If ShellExecute(0, "Open", ficheroSalida, "", "", SW_SHOWNORMAL) = 31 Then
                MessageBox.Show("No está instalado el Google Earth", "No se puede ver el KML", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
        generarKML = True
        Exit Function

errror:
        If srg IsNot Nothing Then srg.Close()
        If srAsc IsNot Nothing Then srAsc.Close()
    End Function

    ''' <summary>
    ''' Writes the opening of the KML document: the XML declaration, the kml and Document start
    ''' tags, screen overlays for the logo, each copied photo and the legend, a LookAt view, one
    ''' Style per colour name used by dameDestinoPG and dameDestinoPS, and the description and name.
    ''' Document is left open for salvarKML and generarKML to finish. As a side effect KMLHelmert is
    ''' replaced with the transform later used for every shape; an error stops writing silently.
    ''' </summary>
    Private Function creaCabeceraKML(ByVal codGerencia As Integer, ByVal rsLineas As DataTable, ByRef swFile As System.IO.StreamWriter, _
                                 ByVal ExtParcela As CatObjects.Rectangle, ByRef KMLHelmert As CatObjects.Helmert, _
                                 ByVal colFotos As CatObjects.Strings, ByVal pCat1 As String, ByVal pCat2 As String, _
                                 ByVal CodMunicipio As Integer)
        On Error GoTo error_Renamed
        Dim bbot, btop, bright As Integer
        Dim extnt As CatObjects.Rectangle
        Dim PtoLookAt As CatObjects.Point

        swFile.WriteLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        swFile.WriteLine("<kml xmlns=""http://earth.google.com/kml/2.0"">")
        swFile.WriteLine("<Document>")
        swFile.WriteLine("<ScreenOverlay>")

        swFile.WriteLine("  <name>Logotipo Catastro</name>")
        swFile.WriteLine("  <Icon>")
        swFile.WriteLine("   <href>http://www.catastro.meh.es/servicios/wms/imagenes/3d_google.gif</href>")
        swFile.WriteLine("  </Icon>")
        swFile.WriteLine("  <overlayXY x=""0"" y=""1"" xunits=""fraction"" yunits=""fraction""/>")
        swFile.WriteLine("  <screenXY  x=""0"" y=""1"" xunits=""fraction"" yunits=""fraction""/>")
        swFile.WriteLine("  <size x=""0"" y=""0"" xunits=""fraction"" yunits=""fraction""/>")

        swFile.WriteLine("</ScreenOverlay>")

        ' Each copied photo gets its own hidden overlay; the href is the bare file name, which
        ' resolves because generarKML copies the photos into the same folder as the KML.
        For Each foto As Object In colFotos
            swFile.WriteLine("<ScreenOverlay>")
            swFile.WriteLine("<name>FOTO</name>")
            swFile.WriteLine("<visibility>0</visibility>")
            swFile.WriteLine("<Icon>")
            swFile.WriteLine("<href>" & foto & "</href>")
            swFile.WriteLine("</Icon>")
            swFile.WriteLine("<overlayXY x=""1"" y=""1"" xunits=""fraction"" yunits=""fraction""/>")
            swFile.WriteLine("<screenXY x=""1"" y=""1"" xunits=""fraction"" yunits=""fraction""/>")
            swFile.WriteLine("<size x=""0"" y=""0.3"" xunits=""fraction"" yunits=""fraction""/>")
            swFile.WriteLine("</ScreenOverlay>")
        Next

        swFile.WriteLine("<ScreenOverlay>")
        swFile.WriteLine("<name>Simbología</name>")
        swFile.WriteLine("<visibility>0</visibility>")
        swFile.WriteLine("<Icon>")
        swFile.WriteLine("<href>http://www.catastro.meh.es/servicios/wms/imagenes/simbolos.png</href>")
        swFile.WriteLine("</Icon>")
        swFile.WriteLine("<overlayXY x=""0"" y=""0.5"" xunits=""fraction"" yunits=""fraction""/>")
        swFile.WriteLine("<screenXY x=""0"" y=""0.5"" xunits=""fraction"" yunits=""fraction""/>")
        swFile.WriteLine("<size x=""0"" y=""0"" xunits=""pixels"" yunits=""pixels""/>")
        swFile.WriteLine("</ScreenOverlay>")


        'el pto en el centro de la parcela
        'la vista es inclinada a 45º

        swFile.WriteLine("  <LookAt>")

        ' Without a parcel extent, the frame is rebuilt from the bounding boxes of the LP line
        ' shapes in rsLineas.
        If ExtParcela Is Nothing Then
            'calculamos la extension con las lineas de parcela
            Dim sLineas As DataRow()
            sLineas = rsLineas.Select("TIPO='LP'")
            Dim bleft As Integer = 99999999

            If sLineas.Length > 0 Then
                Dim indiceLinea As Integer = sLineas.Length - 1
                Dim u1 As Integer
                For u1 = 0 To indiceLinea
                    If btop < sLineas(u1)("SHAPE").Value.Extent.Top Then
                        btop = sLineas(u1)("SHAPE").Value.Extent.Top
                    End If
                    If bbot > sLineas(u1)("SHAPE").Value.Extent.Floor Then
                        bbot = sLineas(u1)("SHAPE").Value.Extent.Floor
                    End If
                    If bleft > sLineas(u1)("SHAPE").Value.Extent.Left Then
                        bleft = sLineas(u1)("SHAPE").Value.Extent.Left
                    End If
                    If bright < sLineas(u1)("SHAPE").Value.Extent.Right Then
                        bright = sLineas(u1)("SHAPE").Value.Extent.Right
                    End If
                Next
            End If
            extnt = New CatObjects.Rectangle
            extnt.Top = btop
            extnt.Floor = bbot
            extnt.Left = bleft
            extnt.Right = bright
        Else
            extnt = ExtParcela
        End If
        ' The view target is the centre of the extent moved down in Y by a quarter of its height,
        ' with a range of five times the height and a 45-degree tilt.
        PtoLookAt = extnt.center
        PtoLookAt.Y = PtoLookAt.Y - extnt.Height / 4

        'la latitud y longitud sera el centro
        'con huso (25800 + huso)
        Dim codigoEPSG As Integer = 25800 + LibCatastro.GetHuso(codGerencia, extnt.Left)
        Dim ProjFrom As New CatObjects.Proyeccion
        ProjFrom.PreDefinidas(codigoEPSG, True)

        Dim ProjTo As New CatObjects.Proyeccion
        ProjTo.PreDefinidas(-2, True)


        ' A Helmert transform between the two projections is fitted over the parcel extent and
        ' inverted; the result converts the view point here and, through the ByRef parameter,
        ' every shape in salvarKML.
        KMLHelmert = ProjTo.TransHelmert(ProjFrom, extnt)
        'Aplicamos la transformacion inversa
        KMLHelmert = KMLHelmert.iHelmert()
        'transformamos el centroide
        PtoLookAt = KMLHelmert.Transform(PtoLookAt)


        ' CStr follows the current culture, so a decimal comma is replaced by the point KML
        ' expects.
        swFile.WriteLine("    <longitude>" & Replace(CStr(PtoLookAt.X), ",", ".") & "</longitude>")
        swFile.WriteLine("    <latitude>" & Replace(CStr(PtoLookAt.Y), ",", ".") & "</latitude>")
        swFile.WriteLine("    <range>" & Replace(CStr(extnt.Height * 5), ",", ".") & "</range>")
        swFile.WriteLine("    <tilt>45</tilt>")
        'donde apunta el 0 N 
        swFile.WriteLine("    <heading>0</heading>")
        swFile.WriteLine("  </LookAt>")

        ' Style ids must match the Color names set by dameDestinoPG and dameDestinoPS, since each
        ' Placemark refers to its style by that id.
        swFile.WriteLine("<Style id=""pg-sobre"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>ffC6C6ff</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>ffC6C6ff</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""pg-bajo"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>ffc6c6c6</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>ffc6c6c6</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""pg-solar"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>ffc6c690</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>ffc6c690</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""pg-jardin"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>ffc6ffc6</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>ffc6ffc6</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""pg-piscina"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>ffffffc6</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>ffffffc6</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""pg-cultivo"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>ffc6ffc6</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>ffc6ffc6</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""vivienda"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>afC6C6ff</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>afC6C6ff</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""comun"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>afc6c6c6</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>afc6c6c6</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""aparcamiento"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>af7d7d7d</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("    <color>af7d7d7d</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""almacen"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>af404080</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>af404080</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""comercio"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>af0080ff</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>af0080ff</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""oficina"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>af00ffff</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>af00ffff</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""enseñanza"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>afff962d</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>afff962d</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""turismo"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>af008c00</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>af008c00</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""industrial"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>afff96c8</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>afff96c8</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""deportivo"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>af00ff00</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>af00ff00</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""piscina"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>afffff00</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>afffff00</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""solar"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>afc6c690</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>afc6c690</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""publico"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>af0000ff</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>af0000ff</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""religioso"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>afff9980</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>afff9980</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""espectaculo"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>af408080</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>af408080</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")

        swFile.WriteLine("<Style id=""otros"">")
        swFile.WriteLine("    <LineStyle>")
        swFile.WriteLine("      <color>afff00ff</color>")
        swFile.WriteLine("    </LineStyle>")
        swFile.WriteLine("    <PolyStyle>")
        swFile.WriteLine("      <color>afff00ff</color>")
        swFile.WriteLine("    </PolyStyle>")
        swFile.WriteLine("</Style>")


        swFile.WriteLine("  <Style id=""Texto"">")
        swFile.WriteLine("    <geomScale>0.5</geomScale>")
        swFile.WriteLine("  </Style>")

        ' The description holds a link to the public cadastre query page built from the gerencia,
        ' the municipality and the two reference halves, and the document name is the joined
        ' reference.
        swFile.WriteLine("  <description><![CDATA[<A")

        swFile.Write("  href = ""https://www1.sedecatastro.gob.es/CYCBienInmueble/OVCListaBienes.aspx?")
        swFile.WriteLine("del=" & codGerencia & "&muni=" & CStr(CodMunicipio) & "&rc1=" & pCat1 & "&rc2=" & pCat2 & """>" & pCat1 & pCat2 & "</a><br>")
        swFile.WriteLine("  Consultar en Oficina Virtual del Catastro la")
        swFile.WriteLine("  parcela]]></description>")
        swFile.WriteLine("  <name>" & pCat1 & pCat2 & "</name>")

        Exit Function
error_Renamed:

    End Function

    ''' <summary>
    ''' Writes the XML declaration, a comment and the opening FeatureCollection with the namespace
    ''' prefixes the features use; generarKML writes the closing tag after salvarGML.
    ''' </summary>
    Private Function creaCabeceraGML(ByRef swFile As System.IO.StreamWriter)
        On Error GoTo error_Renamed
        swFile.WriteLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        swFile.WriteLine("<!--Edificios (unidades) de la D.G. del Catastro.-->")
        swFile.WriteLine("<gml:FeatureCollection gml:id=""ES.SDGC.BU.Unit"" xmlns:ad=""urn:x-inspire:specification:gmlas:Addresses:3.0"" xmlns:base=""http://inspire.ec.europa.eu/schemas/base/3.3"" xmlns:base1=""urn:x-inspire:specification:gmlas:BaseTypes:3.2"" xmlns:base2=""http://inspire.ec.europa.eu/schemas/base2/1.0"" xmlns:bu-base=""http://inspire.ec.europa.eu/schemas/bu-base/3.0"" xmlns:bu-core2d=""http://inspire.ec.europa.eu/schemas/bu-core2d/3.0"" xmlns:bu-ext=""http://inspire.ec.europa.eu/schemas/bu-ext/3.0"" xmlns:bu-ext2d=""http://inspire.ec.europa.eu/schemas/bu-ext2d/3.0"" xmlns:cp=""urn:x-inspire:specification:gmlas:CadastralParcels:3.0"" xmlns:gco=""http://www.isotc211.org/2005/gco"" xmlns:gmd=""http://www.isotc211.org/2005/gmd"" xmlns:gml=""http://www.opengis.net/gml/3.2"" xmlns:gn=""urn:x-inspire:specification:gmlas:GeographicalNames:3.0"" xmlns:gsr=""http://www.isotc211.org/2005/gsr"" xmlns:gss=""http://www.isotc211.org/2005/gss"" xmlns:gts=""http://www.isotc211.org/2005/gts"" xmlns:xlink=""http://www.w3.org/1999/xlink"" xmlns:xml=""http://www.w3.org/XML/1998/namespace"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:schemaLocation=""http://inspire.ec.europa.eu/schemas/bu-ext2d/3.0 http://services.cuzk.cz/xsd/inspire/bu-ext2d/3.0/BuildingsExtended2D.xsd"">")
        Exit Function
error_Renamed:

    End Function

    ''' <summary>
    ''' Writes one Folder per real floor for each equal floor it stands for, each holding one
    ''' Placemark per premise with its floor plate, roof and walls as dameDestinoPG or dameDestinoPS
    ''' request. Shapes are moved with lHelmert before writing, and heights come from those helpers.
    ''' An empty table writes nothing and returns True; any error returns False.
    ''' </summary>
    Private Function salvarKML(ByVal Recset As DataTable, ByRef swFile As System.IO.StreamWriter, _
                               ByVal lHelmert As CatObjects.Helmert, ByVal plantasBajo As Integer, _
                               ByVal plantasRealesEnSig As CatObjects.Collection) As Boolean

        On Error GoTo error_Renamed
        Dim d As Object 'Objeto de transporte de coordenadas
        Dim Pcoord As CatObjects.Point 'Punto de coordenadas
        Dim acum As Integer
        Dim est As String
        Dim placas As Boolean
        Dim techos As Boolean
        Dim pared As Boolean
        Dim tamparedes As Double
        If Recset.Rows.Count = 0 Then
            salvarKML = True
            Exit Function
        End If
        ' plantaActual counts folders written over the whole run, starting at 0 for the general
        ' floor; it is the floor number passed to dameDestinoPS and so sets each folder's height.
        Dim plantaActual As Integer = 0

        Dim plantasReales As CatObjects.Collection
        plantasReales = damePlantas(Recset)
        Dim pr As Object
        For Each pr In plantasReales
            ' Folders for this real floor: 1 for the general floor, otherwise its equal-floor
            ' count from the ASC. A floor standing for 3 equal floors writes its premises three
            ' times, each copy at the next height.
            Dim sigs As Integer = CInt(Val(plantasRealesEnSig.Item(pr + 1)))
            Dim ct As Integer
            For ct = 1 To sigs

                ' Sorted by attributes so premises come out in a fixed order; filas is not empty
                ' because damePlantas lists only floors that have rows.
                Recset = Accesorios.OrdenaDataTable(Recset, "ATRIBUTODCHA, ATRIBUTOIZDA")
                Dim filas As DataRow()
                filas = Recset.Select("PLANTAREAL=" & pr)
                swFile.WriteLine("   <Folder>")
                swFile.WriteLine("   <description>Locales de esta planta</description>")


                'pintamos el nombre
                If Val(plantasRealesEnSig.Item(pr + 1)) > 1 Then
                    ' Repeated floors are named by position, plantaActual minus plantasBajo minus
                    ' 1, so with no floors below grade the first copy of the first significant
                    ' floor, written as folder 1, is PLANTA 0.
                    swFile.WriteLine("   <name>PLANTA " & (plantaActual - plantasBajo - 1) & "</name>")
                Else
                    swFile.WriteLine("   <name>" & filas(0)("plantasig") & "</name>")
                End If

                Dim i As Integer
                For i = 0 To filas.Length - 1


                    Dim atributo As String

                    ' The attribute shown and styled is the rejoined use code, so V and 001 give
                    ' V.001, and a blank right part gives just the left part.
                    If Trim(filas(i)("atributodcha")) = "" Then
                        atributo = filas(i)("atributoizda") & filas(i)("atributodcha")
                    Else
                        atributo = filas(i)("atributoizda") & "." & filas(i)("atributodcha")
                    End If
                    ' The general floor draws only a floor plate at its fixed height;
                    ' dameDestinoPG does not set the face flags, so they are set here.
                    If pr = 0 Then
                        'tratamos los estilos de los locales de planta baja
                        dameDestinoPG(atributo, acum, est, plantasBajo)
                        placas = True
                        techos = False
                        pared = False
                    Else
                        dameDestinoPS(atributo, acum, est, plantaActual, placas, techos, pared, tamparedes)
                    End If
                    ' The moved shape is held in a late-bound Object, so its Parts are reached by
                    ' name at run time.
                    d = lHelmert.ShapeMove(filas(i)("SHAPE"))
                    If placas Or techos Or pared Then
                        swFile.WriteLine("      <Placemark>")
                        swFile.WriteLine("         <name>" & atributo & "</name>")
                        swFile.WriteLine("         <description>" & dameTipoLocal(atributo) & " - Sup: " & filas(i)("Superficie") & "</description>")
                        swFile.WriteLine("         <styleUrl>#" & est & "</styleUrl>")
                        swFile.WriteLine("         <GeometryCollection>")

                    End If

                    ' Each ring is written in reverse point order and closed by repeating its
                    ' first point; part 0 is the outer boundary and any further parts are holes,
                    ' all at altitude acum above ground.
                    If placas Then
                        'pisos (el local)
                        swFile.WriteLine("<Polygon>") : swFile.WriteLine("<altitudeMode>relativeToGround</altitudeMode>") : swFile.WriteLine("<outerBoundaryIs>") : swFile.WriteLine("<LinearRing>") : swFile.WriteLine("<coordinates>")
                        Dim pts As CatObjects.Points
                        pts = d.Parts(0)
                        For j As Integer = pts.Count - 1 To 0 Step -1
                            'Mandamos en grados
                            Pcoord = pts(j)
                            swFile.WriteLine(Replace(CStr(Pcoord.X), ",", ".") & "," & Replace(CStr(Pcoord.Y), ",", ".") & "," & Replace(CStr(acum), ",", "."))
                        Next
                        'cerramos el poligono repitiendo el primer punto
                        Pcoord = pts(0)
                        swFile.WriteLine(Replace(CStr(Pcoord.X), ",", ".") & "," & Replace(CStr(Pcoord.Y), ",", ".") & "," & Replace(CStr(acum), ",", "."))
                        swFile.WriteLine("</coordinates>") : swFile.WriteLine("</LinearRing>") : swFile.WriteLine("</outerBoundaryIs>")
                        For j As Integer = 1 To d.Parts.Count - 1
                            swFile.WriteLine("<innerBoundaryIs>") : swFile.WriteLine("<LinearRing>") : swFile.WriteLine("<coordinates>")
                            pts = d.Parts(j)
                            For j1 As Integer = pts.Count - 1 To 0 Step -1
                                Pcoord = pts(j1)
                                swFile.WriteLine(Replace(CStr(Pcoord.X), ",", ".") & "," & Replace(CStr(Pcoord.Y), ",", ".") & "," & Replace(CStr(acum), ",", "."))
                            Next
                            Pcoord = pts(0)
                            swFile.WriteLine(Replace(CStr(Pcoord.X), ",", ".") & "," & Replace(CStr(Pcoord.Y), ",", ".") & "," & Replace(CStr(acum), ",", "."))
                            swFile.WriteLine("</coordinates>") : swFile.WriteLine("</LinearRing>") : swFile.WriteLine("</innerBoundaryIs>")
                        Next
                        swFile.WriteLine("</Polygon>")


                    End If


                    'techos
                    If techos = True Then
                        'techo (el local sobre el suelo)
                        swFile.WriteLine("<Polygon>") : swFile.WriteLine("<altitudeMode>relativeToGround</altitudeMode>") : swFile.WriteLine("<outerBoundaryIs>") : swFile.WriteLine("<LinearRing>") : swFile.WriteLine("<coordinates>")
                        ' The roof repeats the floor plate 3 units higher, whatever wall height
                        ' was set.
                        Dim pts As CatObjects.Points
                        pts = d.Parts(0)
                        For j As Integer = pts.Count - 1 To 0 Step -1
                            Pcoord = pts(j)
                            swFile.WriteLine(Replace(CStr(Pcoord.X), ",", ".") & "," & Replace(CStr(Pcoord.Y), ",", ".") & "," & Replace(CStr(acum + 3), ",", "."))
                        Next
                        Pcoord = pts(0)
                        swFile.WriteLine(Replace(CStr(Pcoord.X), ",", ".") & "," & Replace(CStr(Pcoord.Y), ",", ".") & "," & Replace(CStr(acum + 3), ",", "."))
                        swFile.WriteLine("</coordinates>") : swFile.WriteLine("</LinearRing>") : swFile.WriteLine("</outerBoundaryIs>")
                        For j As Integer = 1 To d.Parts.Count - 1
                            swFile.WriteLine("<innerBoundaryIs>") : swFile.WriteLine("<LinearRing>") : swFile.WriteLine("<coordinates>")
                            pts = d.Parts(j)
                            For j1 As Integer = pts.Count - 1 To 0 Step -1
                                Pcoord = pts(j1)
                                swFile.WriteLine(Replace(CStr(Pcoord.X), ",", ".") & "," & Replace(CStr(Pcoord.Y), ",", ".") & "," & Replace(CStr(acum + 3), ",", "."))
                            Next
                            Pcoord = pts(0)
                            swFile.WriteLine(Replace(CStr(Pcoord.X), ",", ".") & "," & Replace(CStr(Pcoord.Y), ",", ".") & "," & Replace(CStr(acum + 3), ",", "."))
                            swFile.WriteLine("</coordinates>") : swFile.WriteLine("</LinearRing>") : swFile.WriteLine("</innerBoundaryIs>")
                        Next
                        swFile.WriteLine("</Polygon>")

                    End If
                    ' Walls are one quad per edge of every ring, from acum up to acum +
                    ' tamparedes, the last edge closing back to the first point; acum 9 with a
                    ' 2.95 wall gives corners at 9 and 11.95.
                    If pared Then

                        Dim pts As CatObjects.Points
                        Dim j As Integer
                        'paredes
                        For Each pts In d.Parts
                            For j = 0 To pts.Count - 1
                                swFile.WriteLine("<Polygon>") : swFile.WriteLine("<altitudeMode>relativeToGround</altitudeMode>") : swFile.WriteLine("<outerBoundaryIs>") : swFile.WriteLine("<LinearRing>") : swFile.WriteLine("<coordinates>")
                                Dim Pcoord1 As CatObjects.Point
                                Dim Pcoord2 As CatObjects.Point
                                Pcoord1 = pts(j)
                                If (j < pts.Count - 1) Then
                                    Pcoord2 = pts(j + 1)
                                Else
                                    'cerramos el poligono con el primer punto
                                    Pcoord2 = pts(0)
                                End If

                                swFile.WriteLine(Replace(CStr(Pcoord1.X), ",", ".") & "," & Replace(CStr(Pcoord1.Y), ",", ".") & "," & Replace(CStr(acum), ",", "."))
                                swFile.WriteLine(Replace(CStr(Pcoord1.X), ",", ".") & "," & Replace(CStr(Pcoord1.Y), ",", ".") & "," & Replace(CStr(acum + tamparedes), ",", "."))
                                swFile.WriteLine(Replace(CStr(Pcoord2.X), ",", ".") & "," & Replace(CStr(Pcoord2.Y), ",", ".") & "," & Replace(CStr(acum + tamparedes), ",", "."))
                                swFile.WriteLine(Replace(CStr(Pcoord2.X), ",", ".") & "," & Replace(CStr(Pcoord2.Y), ",", ".") & "," & Replace(CStr(acum), ",", "."))
                                swFile.WriteLine("</coordinates>") : swFile.WriteLine("</LinearRing>") : swFile.WriteLine("</outerBoundaryIs>") : swFile.WriteLine("</Polygon>")
                            Next
                        Next

                    End If
                    If placas Or techos Or pared Then
                        swFile.WriteLine("         </GeometryCollection>") : swFile.WriteLine("         </Placemark>")
                    End If
                Next

                swFile.WriteLine("   </Folder>")

                plantaActual = plantaActual + 1
            Next
        Next

        salvarKML = True
        Exit Function

error_Renamed:

    End Function


    ''' <summary>
    ''' Writes one building feature per premise that has a floor plate, skipping floors whose first
    ''' row is named Planta General, which is how the general floor is labelled. Coordinates stay in
    ''' the projected system, named by an EPSG code from the zone, each feature gets a number j
    ''' unique in the file, and floors are numbered relative to plantasBajo. An empty table writes
    ''' nothing and returns True; any error returns False.
    ''' </summary>
    Private Function salvarGML(ByVal Recset As DataTable, ByRef swFile As System.IO.StreamWriter, ByVal REFCAT As String, ByVal codGerencia As String, _
                               ByVal plantasBajo As Integer, ByVal plantasRealesEnSig As CatObjects.Collection) As Boolean

        On Error GoTo error_Renamed
        Dim d As Object 'Objeto de transporte de coordenadas
        Dim acum As Integer
        Dim est As String
        Dim placas As Boolean
        Dim techos As Boolean
        Dim pared As Boolean
        Dim tamparedes As Double
        If Recset.Rows.Count = 0 Then
            salvarGML = True
            Exit Function
        End If
        Dim j As Integer = 1
        Dim plantaActual As Integer
        plantaActual = 0


        'recorremos cada planta real
        Dim plantasReales As CatObjects.Collection
        plantasReales = damePlantas(Recset)
        Dim pr As Object
        'plantas reales
        For Each pr In plantasReales
            Dim PA As Integer = CInt(Val(plantasRealesEnSig.Item(pr + 1)))
            Dim conta As Integer
            'las plantas significativas
            For conta = 1 To PA
                ' Repeats once per equal floor as in salvarKML, but plantaActual advances only for
                ' floors written, so the first significant floor is floor 0 here.
                Recset = Accesorios.OrdenaDataTable(Recset, "ATRIBUTODCHA, ATRIBUTOIZDA")
                Dim filas As DataRow()
                filas = Recset.Select("PLANTAREAL=" & pr)
                If filas(0)("PLANTASIG") <> "Planta General" Then
                    Dim i As Integer
                    For i = 0 To filas.Length - 1

                        Dim atributo As String

                        If Trim(filas(i)("atributodcha")) = "" Then
                            atributo = filas(i)("atributoizda") & filas(i)("atributodcha")
                        Else
                            atributo = filas(i)("atributoizda") & "." & filas(i)("atributodcha")
                        End If

                        If pr = 0 Then
                            'tratamos los estilos de los locales de planta baja
                            dameDestinoPG(atributo, acum, est, plantasBajo)
                            placas = True
                            techos = False
                            pared = False
                        Else
                            ' With plantaActual starting at 0, the first floor written gets a base
                            ' height of (0 − 1) × 2.95, which acum receives as −3.
                            dameDestinoPS(atributo, acum, est, plantaActual, placas, techos, pared, tamparedes)
                        End If

                        If placas = True Then


                            d = filas(i)("SHAPE")


                            swFile.WriteLine(" <gml:featureMember>")
                            ' j numbers the features and their polygons across the whole file, so
                            ' gml:id values do not repeat.
                            swFile.WriteLine(" <bu-ext2d:Building gml:id=""BU." & REFCAT & "." & j & """>")
                            swFile.WriteLine("  <bu-base:beginLifespanVersion xsi:nil=""true"" nilReason=""UNKNOWN""/>")
                            swFile.WriteLine("  <bu-base:conditionOfConstruction/>")
                            swFile.WriteLine("  <bu-base:inspireId>")
                            swFile.WriteLine("   <base:Identifier>")
                            swFile.WriteLine("    <base:localId>" & REFCAT & "</base:localId>")
                            swFile.WriteLine("    <base:namespace>ES.SDGC.BU</base:namespace>")
                            swFile.WriteLine("   </base:Identifier>")
                            swFile.WriteLine("  </bu-base:inspireId>")
                            swFile.WriteLine("  <bu-core2d:geometry2D>")
                            swFile.WriteLine("   <bu-base:BuildingGeometry2D>")
                            swFile.WriteLine("    <bu-base:geometry/>")
                            swFile.WriteLine("    <bu-base:referenceGeometry>true</bu-base:referenceGeometry>")
                            swFile.WriteLine("    <bu-base:horizontalGeometryReference/>")
                            swFile.WriteLine("    <bu-base:horizontalGeometryEstimatedAccuracy uom=""m"">0.1</bu-base:horizontalGeometryEstimatedAccuracy>")
                            swFile.WriteLine("   </bu-base:BuildingGeometry2D>")
                            swFile.WriteLine("  </bu-core2d:geometry2D>")
                            swFile.WriteLine("<!-- PLANTA " & plantaActual - plantasBajo & "   -->")
                            swFile.WriteLine("  <bu-ext2d:buildingInfo>")
                            swFile.WriteLine("   <bu-ext:floorDistribution>")
                            swFile.WriteLine("    <bu-ext:FloorRange>")
                            ' lowestFloor and highestFloor are the same value, the floor position
                            ' minus plantasBajo.
                            swFile.WriteLine("     <bu-ext:lowestFloor>" & plantaActual - plantasBajo & "</bu-ext:lowestFloor>")
                            swFile.WriteLine("     <bu-ext:highestFloor>" & (plantaActual - plantasBajo) & "</bu-ext:highestFloor>")
                            swFile.WriteLine("    </bu-ext:FloorRange>")
                            swFile.WriteLine("   </bu-ext:floorDistribution>")


                            swFile.WriteLine("   <bu-ext:buildingUnit>")

                            swFile.WriteLine("    <bu-ext2d:BuildingUnit>")
                            swFile.WriteLine("     <bu-ext:officialArea>")
                            swFile.WriteLine("      <bu-ext:OfficialArea>")
                            swFile.WriteLine("       <bu-ext:value uom=""m2"">" & filas(i)("Superficie") & "</bu-ext:value>")
                            swFile.WriteLine("       <bu-ext:officialAreaReference/>")
                            swFile.WriteLine("      </bu-ext:OfficialArea>")
                            swFile.WriteLine("     </bu-ext:officialArea>")
                            swFile.WriteLine("     <bu-ext:inspireId>")
                            swFile.WriteLine("      <base:Identifier>")
                            swFile.WriteLine("       <base:localId>" & REFCAT & "." & atributo & "</base:localId>")
                            swFile.WriteLine("       <base:namespace>ES.SDGC.BU.Unit</base:namespace>")
                            swFile.WriteLine("      </base:Identifier>")
                            swFile.WriteLine("     </bu-ext:inspireId>")
                            swFile.WriteLine("     <bu-ext:externalReference>")
                            swFile.WriteLine("      <bu-base:informationSystem/>")
                            swFile.WriteLine("      <bu-base:informationSystemName/>")

                            swFile.WriteLine("      <bu-base:reference>" & atributo & "</bu-base:reference>")
                            swFile.WriteLine("     </bu-ext:externalReference>")

                            swFile.WriteLine("     <bu-ext:currentUse>")
                            swFile.WriteLine("      <bu-base:currentUse>" & dameTipoLocal(atributo) & "</bu-base:currentUse>")
                            swFile.WriteLine("      <bu-base:percentage>100</bu-base:percentage>")
                            swFile.WriteLine("     </bu-ext:currentUse>")
                            swFile.WriteLine("     <bu-base:beginLifespanVersion xsi:nil=""true"" nilReason=""UNKNOWN""/>")

                            Dim pts As CatObjects.Points
                            pts = d.Parts(0)
                            Dim Pcoord As CatObjects.Point
                            ' The zone is taken from the second point of the outer ring, so that
                            ' ring needs at least two points.
                            Pcoord = pts(1)
                            Dim codigoEPSG As Integer
                            codigoEPSG = 25800 + LibCatastro.GetHuso(CInt(codGerencia), Pcoord.X)

                            swFile.WriteLine("     <bu-ext2d:geometry2D>")
                            swFile.WriteLine("      <gml:Polygon gml:id=""geom." & j & """ srsName=""urn:ogc:def:crs:EPSG::" & codigoEPSG & """>")

                            swFile.WriteLine("       <gml:exterior>")
                            swFile.WriteLine("        <gml:LinearRing>")
                            ' Points go out in reverse order as X, Y and height with a point as
                            ' decimal separator; unlike the KML writer no closing point is added,
                            ' so count equals the points in the part.
                            swFile.WriteLine("         <gml:posList srsDimension=""3"" count=""" & pts.Count & """>")


                            For h As Integer = pts.Count - 1 To 0 Step -1
                                Pcoord = pts(h)
                                swFile.WriteLine(Replace(CStr(Pcoord.X), ",", ".") & " " & Replace(CStr(Pcoord.Y), ",", ".") & " " & Replace(CStr(acum), ",", "."))
                            Next
                            swFile.WriteLine("         </gml:posList>")
                            swFile.WriteLine("        </gml:LinearRing>")
                            swFile.WriteLine("       </gml:exterior>")

                            For k As Integer = 1 To d.Parts.Count - 1
                                swFile.WriteLine("   <gml:interior>")
                                swFile.WriteLine("    <gml:LinearRing>")
                                pts = d.Parts(k)


                                swFile.WriteLine("     <gml:posList srsDimension=""3"" count=""" & pts.Count & """>")
                                For h As Integer = pts.Count - 1 To 0 Step -1
                                    Pcoord = pts(h)
                                    swFile.WriteLine(Replace(CStr(Pcoord.X), ",", ".") & " " & Replace(CStr(Pcoord.Y), ",", ".") & " " & Replace(CStr(acum), ",", "."))
                                Next

                                swFile.WriteLine("     </gml:posList>")
                                swFile.WriteLine("    </gml:LinearRing>")
                                swFile.WriteLine("   </gml:interior>")

                            Next

                            swFile.WriteLine("      </gml:Polygon>")
                            swFile.WriteLine("     </bu-ext2d:geometry2D>")
                            swFile.WriteLine("    </bu-ext2d:BuildingUnit>")
                            swFile.WriteLine("   </bu-ext:buildingUnit>")
                            swFile.WriteLine("  </bu-ext2d:buildingInfo>")
                            swFile.WriteLine(" </bu-ext2d:Building>")
                            swFile.WriteLine(" </gml:featureMember>")
                            j = j + 1
                        End If

                    Next
                    plantaActual = plantaActual + 1
                End If

            Next
        Next
        salvarGML = True
        Exit Function

error_Renamed:

    End Function

    ''' <summary>
    ''' Rebuilds the ASC for a drawing: it reads labels and areas from EntradaFXCU1, recomputes
    ''' total, above-grade and below-grade areas from the general floor's premises, and writes into
    ''' DirectorioSalida a new ASC that copies the original's opening records, writes its own date,
    ''' area and floor records, then copies the rest of the original after skipping part of it.
    ''' Returns False with Motivo set when the drawing cannot be read, False with Motivo untouched
    ''' when the original ASC is absent, and False after ShowError on any exception.
    ''' </summary>
    Public Function crearAsc(ByRef EntradaFXCU1 As String, ByRef DirectorioSalida As String, ByRef Motivo As String) As Boolean
        'esta funcion entra un FXCU1 y un directorio de salida
        'crea el ASC
        'le cambia las superficies y la fecha
        Dim srAsc As StreamWriter = Nothing
        Dim srOrg As StreamReader = Nothing
        Dim SupTotal As Integer
        Dim SupSobre As Double
        Dim SupBajo As Double 'esta no se tiene que cumplir
        Dim alturaSobre, alturaBajo, aux As Double
        Dim resstr As String
        Dim plantasIguales As Integer
        Try
            Dim MatrizLineas As DataTable
            Dim MatrizTexto As DataTable
            Dim MatrizLocales As DataTable
            Dim strUso As String


            MatrizLineas = New DataTable
            MatrizTexto = New DataTable
            MatrizLocales = New DataTable
            ' MatrizLocales receives the centroid table, so each row is one labelled premise with
            ' PLANTA, USO and SUPERFICIE; lookups below as Uso or Superficie work because DataRow
            ' column names ignore case.
            If Not rellenaRecordset(MatrizLineas, MatrizTexto, MatrizLocales, EntradaFXCU1) Then MatrizLineas = Nothing
            '_______________________________________________________________________
            If MatrizLineas Is Nothing OrElse MatrizTexto Is Nothing OrElse MatrizLocales Is Nothing Then
                Motivo = "No se ha podido leer el fichero DXF"
                crearAsc = False
                Exit Function
            End If
            '_______________________________________________________________________

            'sacamos el año del nombre del fichero
            Dim ano As String = Left(modFileSystem.FileName(EntradaFXCU1), 7)

            'sacamos el año/base
            Dim base As String = Right(modFileSystem.FileName(modFileSystem.NoExten(EntradaFXCU1)), 7)

            'pasamos por superficies de planta sobre rasante y bajo rasante

            Dim aChequeoSuperficie As DataRow()
            Dim inr As Integer
            ' Only premises on the general floor feed the area totals; SupTotal is an Integer, so
            ' each addition is rounded.
            aChequeoSuperficie = MatrizLocales.Select("PLANTA=0")
            For inr = 0 To aChequeoSuperficie.Length - 1
                SupTotal = SupTotal + aChequeoSuperficie(inr)("Superficie")
                strUso = CStr(aChequeoSuperficie(inr)("Uso"))

                ' A use starting with a dot is generic; AlturasCU1Maclada resolves it with a
                ' suffix taken from the file name, the last five characters of base for rustic
                ' files, otherwise the last three or two characters of ano depending on how base
                ' starts. An empty result keeps the original use.
                If Left(strUso, 1) = "." Then
                    Dim sufix As String
                    'tratamos el uso genérico
                    If LibCatastro.EsRustica(ano, base) Then
                        sufix = Right(base, 5)
                    Else
                        If ((Left(base, 2) = "00") And (base <> "0000000")) Then
                            sufix = Right(ano, 3)
                        Else
                            sufix = Right(ano, 2)
                        End If

                    End If
                    strUso = LibCatastro.AlturasCU1Maclada(strUso, sufix)
                    If strUso = "" Then
                        strUso = CStr(aChequeoSuperficie(inr)("Uso"))
                    End If
                End If
                'calculamos la superficie en bajo y sobre rasante
                Dim numeroPlanta As Double = 0
                ' AlturasCU1 gives above- and below-grade multipliers for a use and the area is
                ' weighted by each, so area 100 with 2 above and 1 below adds 200 and 100. A use
                ' it does not know counts wholly above grade.
                If LibCatastro.AlturasCU1(strUso, alturaSobre, alturaBajo, aux, numeroPlanta) Then
                    SupSobre = SupSobre + (alturaSobre * CDbl(aChequeoSuperficie(inr)("Superficie")))
                    SupBajo = SupBajo + (alturaBajo * CDbl(aChequeoSuperficie(inr)("Superficie")))
                Else
                    SupSobre = SupSobre + CDbl(aChequeoSuperficie(inr)("Superficie"))

                End If
            Next
            'leemos el FICHERO ASC
            '************************************************************************

            Dim dirOrg As String
            Dim dirDst As String

            dirOrg = modFileSystem.NoExten(EntradaFXCU1) & ".ASC"
            dirDst = DirectorioSalida & "\" & modFileSystem.FileName(modFileSystem.NoExten(EntradaFXCU1) & ".ASC")

            If Not File.Exists(dirOrg) Then
                crearAsc = False
                Exit Function
            End If
            srOrg = New StreamReader(dirOrg, Encoding.GetEncoding(1252))

            'escribimos el asc
            srAsc = New StreamWriter(dirDst, False, Encoding.GetEncoding(1252))

            'copiamos la cabecera hasta la linea 22
            Dim regAsc As Integer
            ' Starting the counter at 1 copies the first 21 records unchanged, since LeeAsc raises
            ' regAsc by one per read.
            regAsc = 1
            Do While regAsc < 22
                If Not LeeAsc(srOrg, regAsc, resstr) Then Exit Do
                srAsc.WriteLine(resstr)
            Loop

            'fecha del fichero con el año en formato YY
            Dim fechaAcceso As String = CStr(File.GetLastAccessTime(EntradaFXCU1))
            ' The date record is the first six characters of the culture's text for the input's
            ' last access time followed by the last two digits of its year.
            srAsc.WriteLine(Left(fechaAcceso, 6) & Right(CStr(Year(CDate(fechaAcceso))), 2))


            ' Total area as a seven-digit whole number.
            srAsc.WriteLine(SupTotal.ToString("0000000"))
            Dim strResDB As String

            ' Each area is formatted with two decimals and the text on both sides of the comma is
            ' joined, so with a comma-decimal culture 1234.5 becomes 000123450, seven whole digits
            ' then two decimals, the layout CompruebaSuperficiesASC reads back.
            strResDB = SupSobre.ToString("0000000.00")

            srAsc.WriteLine(GetFirstWord(strResDB, ",", True) & GetFirstWord(strResDB, ",", True))

            strResDB = SupBajo.ToString("0000000.00")

            srAsc.WriteLine(GetFirstWord(strResDB, ",", True) & GetFirstWord(strResDB, ",", True))

            strResDB = (SupSobre + SupBajo).ToString("0000000.00")


            srAsc.WriteLine(GetFirstWord(strResDB, ",", True) & GetFirstWord(strResDB, ",", True))

            'leemos el no de plantas sign
            Dim plantasrealesDB As Double = 0
            ' After sorting by floor descending, the first row gives the highest floor number,
            ' written as the significant-floor count; an empty table raises here and ends in the
            ' Catch.
            MatrizLocales = Accesorios.OrdenaDataTable(MatrizLocales, "PLANTA DESC")

            Dim plantassignificativasn As Integer
            plantassignificativasn = CInt(MatrizLocales.Rows(0)("Planta"))
            srAsc.WriteLine(plantassignificativasn.ToString.PadLeft(2, "0"c))

            Dim CodPlanta As Integer

            For CodPlanta = 1 To plantassignificativasn
                ' Premises of this floor, leaving out PTO uses.
                aChequeoSuperficie = MatrizLocales.Select("PLANTA = " & CodPlanta & " AND USO <> 'PTO'")

                'PODEMOS TENER LA TABLA SIGNIFICATIVA CON UNA LINEA TP
                Dim aCajonTP As DataRow() = MatrizTexto.Select("PLANTA = " & CodPlanta & " AND TIPO = 'TP'")
                'si no la dejamos como estaba planta 1 2 3 4 5
                Dim TextoCajonTP As String
                Dim strReferen As String
                ' A TP text on the floor supplies the name, and ExtraeCodigosPlantas, given 0,
                ' counts the real floors it names into plantasIguales; with no such text the floor
                ' is named PLANTA n and counts once.
                If aCajonTP.Length <> 0 Then
                    TextoCajonTP = CStr(aCajonTP(0)("texto"))
                    plantasIguales = 0
                    strReferen = ExtraeCodigosPlantas(TextoCajonTP, plantasIguales)
                Else
                    TextoCajonTP = "PLANTA " & CodPlanta
                    plantasIguales = 1
                End If

                srAsc.WriteLine(plantasIguales.ToString.PadLeft(2, "0"c))
                srAsc.WriteLine(TextoCajonTP)
                'Numero de filas

                Dim numeroFilas As Integer = aChequeoSuperficie.Length

                srAsc.WriteLine(numeroFilas.ToString.PadLeft(2, "0"c))

                Dim NumeroLinea As Integer
                For NumeroLinea = 0 To aChequeoSuperficie.Length - 1
                    Dim codigoUsoLet As String
                    Dim superficieFL As String
                    ' Each use is left-padded with zeros to three characters and each area written
                    ' as a seven-digit whole number.
                    codigoUsoLet = aChequeoSuperficie(NumeroLinea)("Uso").ToString.PadLeft(3, "0"c)
                    srAsc.WriteLine(codigoUsoLet)
                    superficieFL = CDbl(aChequeoSuperficie(NumeroLinea)("Superficie")).ToString("0000000")
                    srAsc.WriteLine(superficieFL)
                Next
            Next

            'saltamos los registros que ya se han escrito
            Dim r As Integer
            ' Twelve records of the original are read and dropped before the remainder is copied
            ' unchanged; this count stays fixed whatever number of records was written above.
            For r = 0 To 11
                LeeAsc(srOrg, regAsc, resstr)
            Next

            While LeeAsc(srOrg, regAsc, resstr)
                srAsc.WriteLine(resstr)
            End While

            srOrg.Close()
            srOrg.Dispose()
            srAsc.Close()
            srAsc.Dispose()

            crearAsc = True
        Catch ex As Exception
            If srAsc IsNot Nothing Then
                srAsc.Close()
                srAsc.Dispose()
            End If
            If srOrg IsNot Nothing Then
                srOrg.Close()
                srOrg.Dispose()
            End If
            ShowError("crearAsc", ex, False)
        End Try
    End Function

    ''' <summary>
    ''' One premise centroid: its floor, position, use text, a second Y, its area and a list of
    ''' premises.
    ''' </summary>
    Private Structure Centroide
        Dim Planta As Integer
        Dim X As Double
        Dim y As Double
        Dim Uso As String
        Dim Y2 As Double ' la y mas grande (en el caso de que existan 2 textos)
        Dim Superficie As Double
        Dim ListaLocales As String
    End Structure

    ''' <summary>
    ''' Fills three tables from the DXF at Ruta: drawn lines, texts, and centroids made from AA or
    ''' AU label texts with their area text matched as in generarKML. The tables are created afresh,
    ''' replacing whatever the caller passed. Returns False when the file cannot be read or a text
    ''' row lacks floor, type, text or position, since those values are converted without null
    ''' checks.
    ''' </summary>
    Private Function rellenaRecordset(ByRef MatrizLineaS As DataTable,
                                      ByRef MatrizTextoS As DataTable,
                                      ByRef matrizCentroides As DataTable,
                                      ByRef Ruta As String) As Boolean

        Dim sr As StreamReader = Nothing
        Dim Code As String
        Dim Entidad As String
        Dim MinBx, MinBy, MaxBx, MaxBy As Double
        Dim n As Integer
        Dim superaux As Double
        Try

            MatrizLineaS = New DataTable
            MatrizTextoS = New DataTable
            matrizCentroides = New DataTable

            MatrizLineaS.Columns.Add("PLANTA", System.Type.GetType("System.Int32"))
            'semisotano,bajo cubierta,entreplanta 
            MatrizLineaS.Columns.Add("TIPO", System.Type.GetType("System.String"))

            MatrizLineaS.Columns.Add("SHAPE", System.Type.GetType("System.Object"))
            MatrizLineaS.Columns.Add("LAYER", System.Type.GetType("System.String"))

            MatrizTextoS.Columns.Add("PLANTA", System.Type.GetType("System.Int32"))
            'semisotano,bajo cubierta,entreplanta 
            MatrizTextoS.Columns.Add("TIPO", System.Type.GetType("System.String"))
            MatrizTextoS.Columns.Add("X", System.Type.GetType("System.Double"))
            MatrizTextoS.Columns.Add("Y", System.Type.GetType("System.Double"))
            MatrizTextoS.Columns.Add("TEXTO", System.Type.GetType("System.String"))
            MatrizTextoS.Columns.Add("LAYER", System.Type.GetType("System.String"))


            'TABLA CON LOS CENTROIDES DE LOS LOCALES
            matrizCentroides.Columns.Add("PLANTA", System.Type.GetType("System.Int32"))
            matrizCentroides.Columns.Add("X", System.Type.GetType("System.Double"))
            matrizCentroides.Columns.Add("Y", System.Type.GetType("System.Double"))
            matrizCentroides.Columns.Add("USO", System.Type.GetType("System.String"))
            matrizCentroides.Columns.Add("SUPERFICIE", System.Type.GetType("System.Double"))
            matrizCentroides.Columns.Add("LAYER", System.Type.GetType("System.String"))

            sr = New StreamReader(Ruta, Encoding.GetEncoding(1252))
            Dim Fichero As String
            Fichero = modFileSystem.FileName(Ruta)
            Dim bOk As Boolean
            bOk = False
            Dim cadZ As String = ""
            Dim bDatos As Integer
            Do While Not sr.EndOfStream

                'Leemos la línea en curso del fichero DXF
                If Not Lee2dxf(sr, n, Code, Entidad) Then Exit Do

                'Si code=0 y Segundo dato SECTION ,entonces comienza una 
                'nueva session a leer, si no sigue buscando la 
                'linea que comience por SECTION
                If Val(Trim(Code)) = 0 And Entidad = "SECTION" Then

                    'Siguiente linea tiene que ser 2 
                    'Y entidad ENTITIES
                    If Not Lee2dxf(sr, n, Code, Entidad) Then Exit Do

                    'Si code es 2 y la entidad es ENTITIES
                    'la sección tiene datos a leer
                    If Val(Trim(Code)) = 2 And Entidad = "ENTITIES" Then

                        ' bDatos plays the lookahead role contador has in generarKML: after TEXT
                        ' and LWPOLYLINE the pair already held is examined instead of reading a
                        ' new one.
                        bDatos = 0
                        Do

                            If bDatos = 0 Then

                                If Not Lee2dxf(sr, n, Code, Entidad) Then Exit Do

                            Else

                                bDatos = 0

                            End If


                            'Si code=0,entonces comienza una nueva 
                            'entidad a leer, si no sigue buscando la 
                            'linea que comience por 0
                            If Val(Trim(Code)) = 0 Then
                                Select Case Entidad
                                    Case "LINE", "LWLINE"
                                        modDXF.Linea(MatrizLineaS, sr, n, Code, Entidad, MinBx, MinBy, MaxBx, MaxBy)
                                    Case "POINT"
                                        modDXF.Punto(sr, n, Code, Entidad, MinBx, MinBy, MaxBx, MaxBy)
                                    Case "TEXT"
                                        modDXF.texto(MatrizTextoS, sr, n, Code, Entidad, MinBx, MinBy, MaxBx, MaxBy)
                                        bDatos = 1
                                    Case "POLYLINE"
                                        modDXF.Polilinea(MatrizLineaS, sr, n, Code, Entidad, MinBx, MinBy, MaxBx, MaxBy, cadZ)
                                    Case "LWPOLYLINE"
                                        modDXF.LwPolilinea(MatrizLineaS, sr, n, Code, Entidad, MinBx, MinBy, MaxBx, MaxBy)
                                        bDatos = 1
                                    Case "ENDSEC"
                                        Exit Do
                                End Select
                            End If

                        Loop
                        Exit Do
                    End If
                    '-----------------------------------------------------------------------------------------------------------

                    If Val(Trim(Code)) = 2 And Entidad <> "TABLES" Then
                        'sI ES UN DXF CORRECTO
                        bOk = True
                    End If


                    '-----------------------------------------------------------------------------------------------------------
                Else

                    bOk = True

                End If

            Loop

            sr.Close()
            sr.Dispose()

            Dim cont2 As Integer
            Dim PlantaLocal As Integer
            Dim UsoLocal As String
            Dim texto1 As String
            Dim X, Y As Double
            'recorremos la matriz de textos
            'solo los centroides de locales

            cont2 = 0
            For Each row As DataRow In MatrizTextoS.Rows
                PlantaLocal = CInt(row("PLANTA"))
                UsoLocal = CStr(row("TIPO"))
                texto1 = CStr(row("TEXTO"))

                X = CDbl(row("X"))
                Y = CDbl(row("Y"))
                ' The type is compared whole here, while generarKML compares its last two
                ' characters.
                If UsoLocal = "AA" Or UsoLocal = "AU" Then
                    'ponemos el uso la planta la x la y
                    matrizCentroides.Rows.Add()
                    Dim un As Integer = matrizCentroides.Rows.Count - 1
                    matrizCentroides.Rows(un)("PLANTA") = PlantaLocal
                    matrizCentroides.Rows(un)("X") = X
                    matrizCentroides.Rows(un)("Y") = Y
                    matrizCentroides.Rows(un)("USO") = texto1
                End If
            Next row

            'ordenamos la matriz de textos por coordenadas, ya que van
            'en posiciones completamente aleatorias
            MatrizTextoS = Accesorios.OrdenaDataTable(MatrizTextoS, "X")

            Dim cResultado As String
            Dim answer As Boolean

            'recorremos los centroides y buscamos su texto de superficie
            For Each r1 As DataRow In matrizCentroides.Rows
                answer = False
                X = CDbl(r1("x"))
                Y = CDbl(r1("y"))
                PlantaLocal = CInt(r1("PLANTA"))
                cResultado = CStr(-0.000001)

                'buscamos por x
                Dim u As Integer
                For u = 0 To MatrizTextoS.Rows.Count - 1
                    If MatrizTextoS.Rows(u)("X") >= X - 0.05 Then Exit For
                Next
                ' This scan starts where the first one stopped and stops at the first text past X + 0.05.
                For u = u To MatrizTextoS.Rows.Count - 1
                    Dim rowTexto As DataRow = MatrizTextoS.Rows(u)
                    If rowTexto("X") > X + 0.05 Then Exit For
                    UsoLocal = CStr(rowTexto("TIPO"))
                    If UsoLocal = "AS" And rowTexto("PLANTA") = PlantaLocal Then
                        If rowTexto("Y") = Y Then
                            texto1 = CStr(rowTexto("TEXTO"))
                            If IsNumeric(texto1) Then
                                r1("SUPERFICIE") = Val(texto1)
                            Else
                                r1("SUPERFICIE") = 0.0#
                            End If
                            answer = True
                            Exit For
                        End If
                        ' Area texts from 0.05 below to 0.8 above the label are kept as fallback;
                        ' the last one in X order wins.
                        If rowTexto("Y") <= Y + 0.8 And rowTexto("Y") >= Y - 0.05 Then
                            cResultado = CStr(rowTexto("TEXTO"))
                            superaux = CDbl(rowTexto("Y"))
                        End If
                    End If
                Next
                ' Same fallback as in generarKML: a kept text sets the area and moves the centroid
                ' to its Y, otherwise the area is set to the negative value that marks it missing.
                If answer = False Then
                    If Val(cResultado) >= 0 Then
                        r1("SUPERFICIE") = Val(cResultado)
                        r1("Y") = superaux
                        answer = True
                    Else
                        r1("SUPERFICIE") = -0.000001
                    End If
                End If
            Next

            rellenaRecordset = True
        Catch ex As Exception
            If sr IsNot Nothing Then
                sr.Close()
                sr.Dispose()
            End If
            rellenaRecordset = False
        End Try
    End Function

#End Region

End Module
