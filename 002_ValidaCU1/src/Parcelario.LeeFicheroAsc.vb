' Parses a line-oriented .ASC parcel record, read either from a file path or from a byte array,
' and loads it into this Parcelario. Both LeeFicheroAsc overloads read fixed positions in order:
' address and reference lines, a date, four surface figures, a counted list of uses with their
' locations, and an optional trailing expediente block. CompruebaSuperficiesASC may rewrite the
' surface strings in place before they are stored in a CatObjects.Collection assigned to Tag,
' together with the date and the expediente fields. The cadastral reference is then assembled from
' the PC and zona lines, and setPcatastral splits it into hoja, masa, parcela and parcel type. A
' rejected record returns False and leaves the reason in Motivo.
Imports System.Math
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports Proj4Net
Imports CatObjects

Imports GeoAPI.CoordinateSystems
Imports GeoAPI.CoordinateSystems.Transformations
Partial Public Class Parcelario


#Region "parser TMP"

    ''' <summary>
    ''' Returns True only when every check passes; each Exit Function leaves the Boolean result at
    ''' its default False, with Motivo set to the rejection reason.
    ''' </summary>
    Public Function LeeFicheroAsc(ByVal FileAsc As String, ByRef Motivo As String) As Boolean
        Dim ASC As StreamReader = Nothing
        Dim Registro As String
        Dim Provincia As String
        Dim MunicipioEA As String
        Dim NombreMunicipioEA As String
        Dim entidadEA As String
        Dim codigoVia As String
        Dim nombreVia As String
        Dim tipovia As String
        Dim numero As String
        Dim numerodup As String
        Dim zonaRC As String
        Dim PC As String
        Dim fechaliteral As String
        Dim Fecha As Date


        Try

            ' An empty path and a missing file give the same message, and the function returns
            ' before anything is opened.
            If FileAsc = "" Then
                Motivo = "No existe fichero .ASC"
                Exit Function
            End If
            If Not File.Exists(FileAsc) Then
                Motivo = "No existe fichero .ASC"
                Exit Function
            End If

            ' Without an encoding argument, StreamReader decodes as UTF-8 unless a byte order mark
            ' says otherwise.
            ASC = New StreamReader(FileAsc)
            Registro = ASC.ReadLine()
            ' Only the first two characters of the first line are kept, as the province; Municipio
            ' is later taken from the entidad line, not from MunicipioEA.
            Provincia = Left(Registro, 2)
            MunicipioEA = ASC.ReadLine
            entidadEA = ASC.ReadLine
            NombreMunicipioEA = ASC.ReadLine
            codigoVia = ASC.ReadLine
            tipovia = ASC.ReadLine
            nombreVia = ASC.ReadLine
            numero = ASC.ReadLine
            numerodup = ASC.ReadLine
            zonaRC = ASC.ReadLine
            PC = ASC.ReadLine
            Dim paso As String
            For i = 1 To 10
                paso = ASC.ReadLine()
            Next
            fechaliteral = ASC.ReadLine()
            Dim dia As Integer
            Dim mes As Integer
            Dim ano As Integer

            ' Two layouts are accepted: "15/03/09" gives day 15, month 3, year 9 from two
            ' characters, and "15032009" (characters 5-6 equal "20") gives day 15, month 3, year
            ' 2009.
            If Mid(fechaliteral, 3, 1) = "/" And Mid(fechaliteral, 6, 1) = "/" Then
                dia = Val(Left(fechaliteral, 2))
                mes = Val(Mid(fechaliteral, 4, 2))
                ano = Val(Mid(fechaliteral, 7, 2))

            ElseIf Mid(fechaliteral, 5, 2) = "20" Then
                dia = Val(Left(fechaliteral, 2))
                mes = Val(Mid(fechaliteral, 3, 2))
                ano = Val(Mid(fechaliteral, 5, 4))
            Else
                Motivo = "fecha no conforme a norma"
                ASC.Close()
                Exit Function
            End If
            ' Only the ranges are checked here; CDate interprets the day/month/year string under
            ' the current culture, and a combination such as 31/4 makes it throw, which ends in
            ' the Catch.
            If dia >= 1 And dia <= 31 And mes >= 1 And mes <= 12 Then
                Fecha = CDate(CStr(dia) + "/" + CStr(mes) + "/" + CStr(ano))
            Else
                Motivo = "no hay fecha en fichero ASC"
                ASC.Close()
                Exit Function

            End If

            Dim supT As String
            Dim supS As String
            Dim supU As String
            Dim supC As String

            ' Four surface lines follow in order (parcel, above ground, below ground, total built)
            ' and are kept as strings.
            supT = ASC.ReadLine()
            supS = ASC.ReadLine()
            supU = ASC.ReadLine()
            supC = ASC.ReadLine()
            Dim supusos As Double
            supusos = 0
            Dim numUsos As String
            ' Val of a blank or non-numeric count gives 0, so the uses loop is skipped and supusos
            ' stays 0.
            numUsos = ASC.ReadLine()
            Dim numerousos As Integer
            numerousos = Val(numUsos)
            Dim LU As String
            Dim CMU As String
            Dim ubicaciones As String
            ' Each use is LU, CMU and a location count, followed by two lines per location; only
            ' p2 and LU feed the sum, as MiVal(p2) times MiVal(LU).
            For i = 1 To numerousos
                LU = ASC.ReadLine()
                CMU = ASC.ReadLine()
                ubicaciones = ASC.ReadLine()
                Dim nubicaciones As Integer
                nubicaciones = Val(ubicaciones)
                For j = 1 To nubicaciones
                    Dim p1 As String
                    Dim p2 As String
                    p1 = ASC.ReadLine
                    p2 = ASC.ReadLine

                    supusos = supusos + MiVal(p2) * MiVal(LU)
                Next

            Next
            ' supT is passed ByVal and the other three ByRef, so supS, supU and supC may come back
            ' with a decimal point inserted; the Double supusos is narrowed to the Integer
            ' parameter.
            CompruebaSuperficiesASC(supT, supS, supU, supC, supusos)
            Dim expediente As String = ""
            Dim anyoexpediente As String = ""
            Dim numeroexpediente As String = ""
            Dim entidadexp As String = ""


            ' The expediente block is optional; if the next line is not headed "EXPE" or is the
            ' last line, entidadexp stays empty and the blank-entity check below clears
            ' expediente.
            If Not ASC.EndOfStream Then
                expediente = ASC.ReadLine()
                expediente = Trim(expediente)
                If Not ASC.EndOfStream And UCase(Left(expediente, 4)) = "EXPE" Then
                    expediente = "EXPEDIENTE"
                    anyoexpediente = ASC.ReadLine()
                    If Not ASC.EndOfStream Then numeroexpediente = Trim(ASC.ReadLine())
                    If Not ASC.EndOfStream Then entidadexp = ASC.ReadLine()
                    ' Validation only runs with a non-blank entity. A year of 0 (blank or
                    ' non-numeric) is accepted, while 1 to 1989 is rejected.
                    If Trim(entidadexp) <> "" Then
                        If Val(anyoexpediente) < 1990 And Val(anyoexpediente) <> 0 Then
                            Motivo = "El año del expediente no es correcto:" & anyoexpediente
                            ASC.Close()
                            Exit Function
                        End If
                        ' Number 0 with entity 999 clears only the Expediente flag; the year,
                        ' number and entity values are still stored.
                        If Val(numeroexpediente) = 0 And Val(entidadexp) = 999 Then
                            expediente = ""

                        End If

                        If Val(entidadexp) > 999 Then
                            Motivo = "La entidad generadora del expediente no es correcta:" & entidadexp
                            ASC.Close()
                            Exit Function
                        End If
                    End If
                End If
            End If

            If Trim(entidadexp) = "" Then
                expediente = ""
            End If
            ' The reader is closed here, so the later rejections have no stream left to release.
            ASC.Close()

            ' The date is normalised to yyyyMMdd, so 15/3/2009 is stored as "20090315". The year
            ' and entity are stored as numbers through Val; the other values are stored as
            ' strings.
            Dim MyCol As New CatObjects.Collection
            MyCol.Add(Fecha.ToString("yyyyMMdd"), "Fecha", "")
            MyCol.Add(supT, "SuperParcela", "")
            MyCol.Add(supS, "SuperSobreRas", "")
            MyCol.Add(supU, "SuperBajoRas", "")
            MyCol.Add(supC, "SuperTotalCons", "")
            MyCol.Add(expediente, "Expediente", "")
            MyCol.Add(Val(anyoexpediente), "AnhoExpediente", "")
            MyCol.Add(numeroexpediente, "NumeroExpediente", "")
            MyCol.Add(Val(entidadexp), "EntidadExpediente", "")

            MyCol.Add(NombreMunicipioEA, "NombreMunicipio", "")

            ' The street type and street name are joined with a single space.
            MyCol.Add(tipovia + " " + nombreVia, "NombreVia", "")

            Me.Tag = MyCol

            Me.Tipo = TiposObjetos.asc

            Dim refC As String


            ' Delegacion and Municipio are assigned before setPcatastral, which passes
            ' mvarDelegacion and mvarMunicipio to LongitudHojaRustica for rustic references.
            Me.Delegacion = Val(Provincia)

            Me.Municipio = Val(entidadEA)
            PC = Trim(PC)
            ' A 9-character PC goes before the zona and a 7-character PC goes after it; only the
            ' 7-character case assigns Via, Numero and Numerodup. setPcatastral needs 14
            ' characters, so the zona must trim to 5 or 7 characters respectively.
            If Len(PC) = 9 Then
                refC = PC & Trim(zonaRC)
            ElseIf Len(PC) = 7 Then
                refC = Trim(zonaRC) & PC
                Me.Via = Val(codigoVia)
                Me.Numero = Val(numero)
                Me.Numerodup = numerodup

            Else
                Motivo = "La referencia catastral no es correcta"
                Exit Function

            End If


            If setPcatastral(refC) = False Then
                Motivo = "La referencia catastral no es correcta"
                Exit Function
            End If

            ' A rustic parcel numbered 9000 to 9999 is reclassified as "X" through the tipoParcela
            ' property.
            If mvarTipoParcela = "R" Then
                If Val(Me.Parcela) >= 9000 And Val(Me.Parcela) <= 9999 Then
                    Me.tipoParcela = "X"
                End If
            End If
            Return True
        Catch ex As Exception
            ' The reader is closed only if it was opened, and the result stays False.
            If ASC IsNot Nothing Then
                ASC.Close()
            End If
            Motivo = "Error de programa en LeeFicheroAsc"
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Reads the same layout from memory. Differences from the path overload: no empty check (a
    ''' Nothing array makes the MemoryStream constructor throw into the Catch), the expediente
    ''' number is not trimmed, NombreMunicipio and NombreVia are not stored, and the Catch message
    ''' includes the exception text.
    ''' </summary>
    Public Function LeeFicheroAsc(ByVal FileBytesAsc() As Byte, ByRef Motivo As String) As Boolean
        Dim ASC As StreamReader = Nothing
        Dim Asc_BytesStream As MemoryStream = Nothing
        Dim Registro As String
        Dim Provincia As String
        Dim MunicipioEA As String
        Dim NombreMunicipioEA As String
        Dim entidadEA As String
        Dim codigoVia As String
        Dim nombreVia As String
        Dim tipovia As String
        Dim numero As String
        Dim numerodup As String
        Dim zonaRC As String
        Dim PC As String
        Dim fechaliteral As String
        Dim Fecha As Date


        Try
            Asc_BytesStream = New MemoryStream(FileBytesAsc)
            ASC = New StreamReader(Asc_BytesStream)
            Registro = ASC.ReadLine()
            Provincia = Left(Registro, 2)
            MunicipioEA = ASC.ReadLine
            entidadEA = ASC.ReadLine
            NombreMunicipioEA = ASC.ReadLine
            codigoVia = ASC.ReadLine
            tipovia = ASC.ReadLine
            nombreVia = ASC.ReadLine
            numero = ASC.ReadLine
            numerodup = ASC.ReadLine
            zonaRC = ASC.ReadLine
            PC = ASC.ReadLine
            Dim paso As String
            For i = 1 To 10
                paso = ASC.ReadLine()
            Next
            fechaliteral = ASC.ReadLine()
            Dim dia As Integer
            Dim mes As Integer
            Dim ano As Integer

            If Mid(fechaliteral, 3, 1) = "/" And Mid(fechaliteral, 6, 1) = "/" Then
                dia = Val(Left(fechaliteral, 2))
                mes = Val(Mid(fechaliteral, 4, 2))
                ano = Val(Mid(fechaliteral, 7, 2))

            ElseIf Mid(fechaliteral, 5, 2) = "20" Then
                dia = Val(Left(fechaliteral, 2))
                mes = Val(Mid(fechaliteral, 3, 2))
                ano = Val(Mid(fechaliteral, 5, 4))
            Else
                Motivo = "fecha no conforme a norma"
                ASC.Close()
                Exit Function
            End If
            If dia >= 1 And dia <= 31 And mes >= 1 And mes <= 12 Then
                Fecha = CDate(CStr(dia) + "/" + CStr(mes) + "/" + CStr(ano))
            Else
                Motivo = "no hay fecha en fichero ASC"
                ASC.Close()
                Exit Function

            End If

            Dim supT As String
            Dim supS As String
            Dim supU As String
            Dim supC As String

            supT = ASC.ReadLine()
            supS = ASC.ReadLine()
            supU = ASC.ReadLine()
            supC = ASC.ReadLine()
            Dim supusos As Double
            supusos = 0
            Dim numUsos As String
            numUsos = ASC.ReadLine()
            Dim numerousos As Integer
            numerousos = Val(numUsos)
            Dim LU As String
            Dim CMU As String
            Dim ubicaciones As String
            For i = 1 To numerousos
                LU = ASC.ReadLine()
                CMU = ASC.ReadLine()
                ubicaciones = ASC.ReadLine()
                Dim nubicaciones As Integer
                nubicaciones = Val(ubicaciones)
                For j = 1 To nubicaciones
                    Dim p1 As String
                    Dim p2 As String
                    p1 = ASC.ReadLine
                    p2 = ASC.ReadLine

                    supusos = supusos + MiVal(p2) * MiVal(LU)
                Next

            Next
            CompruebaSuperficiesASC(supT, supS, supU, supC, supusos)


            Dim expediente As String = ""
            Dim anyoexpediente As String = ""
            Dim numeroexpediente As String = ""
            Dim entidadexp As String = ""
            If Not ASC.EndOfStream Then
                expediente = ASC.ReadLine()
                expediente = Trim(expediente)
                If Not ASC.EndOfStream And UCase(Left(expediente, 4)) = "EXPE" Then
                    expediente = "EXPEDIENTE"
                    anyoexpediente = ASC.ReadLine()
                    ' The number is stored untrimmed; Val still ignores its blanks for the zero
                    ' test.
                    If Not ASC.EndOfStream Then numeroexpediente = ASC.ReadLine()
                    If Not ASC.EndOfStream Then entidadexp = ASC.ReadLine()
                    If Trim(entidadexp) <> "" Then
                        If Val(anyoexpediente) < 1990 And Val(anyoexpediente) <> 0 Then
                            Motivo = "El año del expediente no es correcto:" & anyoexpediente
                            ASC.Close()
                            Exit Function
                        End If
                        If Val(numeroexpediente) = 0 And Val(entidadexp) = 999 Then
                            expediente = ""

                        End If

                        If Val(entidadexp) > 999 Then
                            Motivo = "La entidad generadora del expediente no es correcta:" & entidadexp
                            ASC.Close()
                            Exit Function
                        End If
                    End If
                End If
            End If

            If Trim(entidadexp) = "" Then
                expediente = ""
            End If
            ASC.Close()
            ' This collection holds only the date, surface and expediente keys.
            Dim MyCol As New CatObjects.Collection
            MyCol.Add(Fecha.ToString("yyyyMMdd"), "Fecha", "")
            MyCol.Add(supT, "SuperParcela", "")
            MyCol.Add(supS, "SuperSobreRas", "")
            MyCol.Add(supU, "SuperBajoRas", "")
            MyCol.Add(supC, "SuperTotalCons", "")
            MyCol.Add(expediente, "Expediente", "")
            MyCol.Add(Val(anyoexpediente), "AnhoExpediente", "")
            MyCol.Add(numeroexpediente, "NumeroExpediente", "")
            MyCol.Add(Val(entidadexp), "EntidadExpediente", "")

            Me.Tag = MyCol
            Me.Tipo = TiposObjetos.asc
            Dim refC As String

            Me.Delegacion = Val(Provincia)
            Me.Municipio = Val(entidadEA)
            PC = Trim(PC)
            If Len(PC) = 9 Then
                refC = PC & Trim(zonaRC)
            ElseIf Len(PC) = 7 Then
                refC = Trim(zonaRC) & PC
                Me.Via = Val(codigoVia)
                Me.Numero = Val(numero)
                Me.Numerodup = numerodup

            Else
                Motivo = "La referencia catastral no es correcta"
                Exit Function

            End If


            If setPcatastral(refC) = False Then
                Motivo = "La referencia catastral no es correcta"
                Exit Function
            End If

            If mvarTipoParcela = "R" Then
                If Val(Me.Parcela) >= 9000 And Val(Me.Parcela) <= 9999 Then
                    Me.tipoParcela = "X"
                End If
            End If

            Return True
        Catch ex As Exception
            ' Both the reader and its MemoryStream are closed and disposed before the explicit
            ' False.
            If (ASC IsNot Nothing) Then
                ASC.Close()
                ASC.Dispose()
            End If

            If Asc_BytesStream IsNot Nothing Then
                Asc_BytesStream.Close()
                Asc_BytesStream.Dispose()
            End If
            Motivo = "Error de programa en LeeFicheroAsc." & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts implied-decimal surface strings to dotted form when the total built surface looks
    ''' too large as a plain integer.
    ''' </summary>
    Private Sub CompruebaSuperficiesASC(ByVal SupParcela As String, ByRef SupSobre As String, ByRef SupBajo As String, ByRef Suptotal As String, ByVal SupUsos As Integer)

        ' A zero or non-numeric total leaves all strings untouched.
        If Val(Suptotal) = 0 Then
            Exit Sub
        End If
        ' A comma or dot means the total already carries its decimals.
        If InStr(Suptotal, ",", General.CompareMethod.Binary) <> 0 Or InStr(Suptotal, ".", General.CompareMethod.Binary) <> 0 Then
            Exit Sub
        End If
        ' After right-trimming, a total needs more than seven characters to have digits past the
        ' 7-digit integer part.
        If Len(RTrim(Suptotal)) < 8 Then
            Exit Sub
        End If
        Dim supParcelaN As Double
        Dim supTotalN As Double
        supParcelaN = Val(SupParcela)

        ' The first seven characters are the integer part and the rest is divided by 100, so
        ' "000012345" gives 123 + 0.45 = 123.45.
        supTotalN = Val(Left(Suptotal, 7)) + Val(Right(Suptotal, Len(Suptotal) - 7)) / 100

        ' The rewrite happens only when that value reaches the parcel surface or exceeds
        ' SupUsos/10; for example, SupUsos 2000 gives a threshold of 200.
        If supTotalN >= supParcelaN Or supTotalN > SupUsos / 10 Then

            ' "000012345" becomes "0000123.45"; SupSobre and SupBajo are split the same way when
            ' longer than seven characters, without the comma/dot check. SupParcela is ByVal and
            ' is never rewritten.
            Suptotal = Left(Suptotal, 7) + "." + Right(Suptotal, Len(Suptotal) - 7)
            If Len(SupSobre) > 7 Then SupSobre = Left(SupSobre, 7) + "." + Right(SupSobre, Len(SupSobre) - 7)
            If Len(SupBajo) > 7 Then SupBajo = Left(SupBajo, 7) + "." + Right(SupBajo, Len(SupBajo) - 7)
            Exit Sub
        End If
    End Sub


#End Region


    'Pone la propiedad PCatastral a partir de su componente Refcatastral


    Function setPcatastral(ByVal PCatastral As String) As Boolean

        Dim RefCatastral As String
        Dim Zona As String
        Try

            ' Any length other than 14 returns False and leaves the fields unchanged.
            If Not Len(PCatastral) = 14 Then Exit Function
            ' The first seven characters form the reference and the last seven form the zona;
            ' EsRustica looks at both to choose the split.
            RefCatastral = Left(PCatastral, 7)
            Zona = Right(PCatastral, 7)

            If EsRustica(RefCatastral, Zona) Then
                ' When LongitudHojaRustica reports 6, the hoja is the first six characters of the
                ' reference; otherwise it is only the sixth character.
                If LongitudHojaRustica(mvarDelegacion, mvarMunicipio, G_Paquete.PrefijoODBCCartoConnector, G_Paquete.ODBCCartoConnector, "") = 6 Then
                    mvarHoja = Mid(RefCatastral, 1, 6)
                Else
                    mvarHoja = Mid(RefCatastral, 6, 1)
                End If
                ' The masa is the seventh character of the reference plus the first two of the
                ' zona, and the parcela is the last five characters of the zona. For example,
                ' reference "1234567" with zona "0109123" gives masa "701" and parcela "09123",
                ' which is typed "X".
                mvarMasa = Right(RefCatastral, 1) & Left(Zona, 2)
                mvarParcela = Right(Zona, 5)
                If Val(mvarParcela) >= 9000 And Val(mvarParcela) <= 9999 Then
                    mvarTipoParcela = "X"
                Else
                    mvarTipoParcela = "R"
                End If
            Else
                ' For urban references the whole zona is the hoja. For example, zona "0012345"
                ' with reference "1234567" is typed "D" with masa "1234" and parcela "567"; zona
                ' "0000000" or any zona without the "00" prefix is typed "U" with masa "12345" and
                ' parcela "67".
                mvarHoja = Zona
                If Left(mvarHoja, 2) = "00" And mvarHoja <> "0000000" Then
                    mvarTipoParcela = "D"
                    mvarMasa = Left(RefCatastral, 4)
                    mvarParcela = Right(RefCatastral, 3)
                Else
                    mvarTipoParcela = "U"
                    mvarMasa = Left(RefCatastral, 5)
                    mvarParcela = Right(RefCatastral, 2)
                End If

            End If

            Return True

        Catch ex As Exception
            ' Any exception during the split, including one from LongitudHojaRustica, reports
            ' failure instead of propagating.
            Return False
        End Try


    End Function


End Class
