' Validates one delivery made of a .ASC text file and a .DXF drawing with the same base name, and
' reports every finding through GenLog to sw instead of returning a result. The .ASC is read
' first, field by field in a fixed order. Its floor counts, per-floor use lists and surfaces drive
' the DXF checks that follow. The DXF is read twice: once as raw group-code pairs, which fill a
' table of texts and are handed the coordinate box d, e, f, g, and once through map layers, which
' supply the line geometry per floor. Those lines go to two Tramifica instances that rebuild the
' outline and the rooms of each floor, and the rebuilt areas are compared with the surface texts
' and the .ASC figures. Floor 0 must run before the others, because the vr1 outline, the coldif
' collection and the weighted SupAcum it produces are reused by later floors and by the closing
' checks.
Imports CatObjects
Imports System.IO

Partial Public Class validarFXCU1

    ''' <summary>
    ''' None of the ByRef arguments is reassigned; recintoFXCU1 is changed only through its SHAPE
    ''' column. noValidarDXF stops after the .ASC checks. SoloPlantaGeneral ends the floor loop
    ''' after floor 0. ComprobarTopologia turns on all polygon building. soloEsenciales silences the
    ''' access-line, local-number and door-letter messages. procesarMasivo doubles the room
    ''' tolerances. comprobarPG turns on the database floor check, which also receives restoDatos.
    ''' generarKML writes a KML file at the end.
    ''' </summary>
    Private Sub Validar(ByRef contador As Integer, ByRef sw As StreamWriter, ByRef fileEn As String, ByRef Ruta As String, ByRef DirTmp As String, _
    ByRef EstrucDir As Boolean, ByRef ComprobarTopologia As Boolean, ByRef soloEsenciales As Boolean, ByRef noValidarDXF As Boolean, ByRef SoloPlantaGeneral As Boolean, _
    ByRef recintoFXCU1 As DataRow, ByRef generarKML As Boolean, ByRef procesarMasivo As Boolean, ByRef comprobarPG As Boolean, Optional ByVal restoDatos As CatObjects.Strings = Nothing)
        Dim sr As StreamReader
        Dim sa As StreamReader
        Dim prefi As String
        Dim d As Double
        Dim e As Double
        Dim f As Double
        Dim g As Double
        ' K is the running line counter handed to every .ASC and DXF reader, and it is incremented
        ' by hand after the direct ReadLine of the expediente header. It is set back to 0 before
        ' the DXF scan, so positions restart for the second file.
        Dim K As Integer
        ' Inside the ENTITIES loop, C = 1 means the last entity reader has already left the next
        ' group code and value in CodE and Cab. The loop must then dispatch that pair instead of
        ' reading a new one, and it clears C again.
        Dim C As Integer
        Dim a As Integer
        Dim J1 As Integer
        Dim CU1 As String, CU2 As String, CU3 As String, CU4 As String, CU6 As String
        Dim CU7 As String, CU8 As String, CU9 As String, CU10 As String
        Dim CU11_1 As String, CU11_2 As String, CU11_6 As String, CU11_7 As String, CU11_8 As String, CU11_9 As String
        Dim CU11_10 As String, CU11_11 As String, CU11_12 As String, CU11_13 As String, CU11_14 As String, CU11_15 As String, CU11_16 As String
        Dim CU12 As String, CU13 As String, CU14 As String, CU15 As String, CU16 As String
        Dim msg As Object
        Dim msgVacia As Object
        Dim sTex As String
        Dim sc As String
        Dim errMarcado As String
        Dim NumeroPlantasSeg As Integer
        ' errStrct is set only inside the directory checks. When EstrucDir is False it keeps its
        ' default False, so the access-line, per-floor use count and subparcel containment checks
        ' later run as they do for that value.
        Dim errStrct As Boolean
        Dim refParcelaDEL As String
        Dim RefPlano As String
        Dim ldir As String
        Dim padreDirName As String
        Dim miNumeroPlanta As String
        Dim rutaSinBarra As String
        Dim dirMunicipio As String
        Dim tienePlantasS As Boolean
        Dim NumeroPlantasReales As Integer
        Dim SupConstruida As Double
        Dim PlantasLeidas As Integer
        ' The per-floor arrays are indexed by significant floor, starting at 1. Slot 0 is used
        ' only by aSuperficieLocal, for the parcel surface. With 51 slots each, a declared count
        ' above 50 raises an index exception, which the Catch block logs as a program error.
        Dim aPlantas() As String
        Dim aNombrePlanta() As String
        Dim aElementosPlanta() As String
        ' For each floor, this holds the use codes declared in the .ASC after the non-computed
        ' prefixes are dropped. Its count is compared with the codes found in the DXF for the same
        ' floor.
        Dim TablaUsosOKPlanta() As CatObjects.Strings
        Dim aUsosPlanta() As String
        Dim aSuperficieLocal() As Double
        Dim aUsosCatastrales As CatObjects.Collection
        Dim enPlanta As String
        Dim CodigoUso As String
        Dim CodigoUsoT As String
        Dim CantiPlanta As String
        Dim Relleno As String
        Dim ExpAno As String, ExpNum As String, ExpOrig As String
        ' dtInt gets one row for each use centroid that lies in a built polygon. The row carries
        ' the floor name and index, the first word and the full text of the use, the declared
        ' surface and the polygon itself.
        Dim dtInt As DataTable
        Dim dtPla As DataTable
        Dim dtCen As DataTable
        Dim dtCenUsos As DataTable
        Dim CodE As String, Cab As String
        Dim iPrim As Integer
        Dim lyr0DXF As CatObjects.MapLayer, lyr1DXF As CatObjects.MapLayer, lyr5DXF As CatObjects.MapLayer, lyr6DXF As CatObjects.MapLayer
        Dim q1DXF As CatObjects.RecordSet
        Dim AntiguoSubparcelario As Boolean
        Dim Codigointerno As String
        Dim iRow As Integer
        Dim iRowUso As Integer
        Dim dr As DataRow
        Dim dr1 As DataRow
        Dim dr2 As DataRow
        Dim dr3 As DataRow
        Dim contadorR As Integer
        Dim Planta As Integer
        Dim TipoTexto As String
        Dim TextoTexto As String
        Dim X As Double
        Dim Y As Double
        Dim TodoOKfx As Boolean
        Dim SupTexto As String
        Dim PosYtxt3 As Double
        Dim iCen As Integer, jCen As Integer
        Dim ComponentesPoligono() As Integer
        Dim VectorX() As Double
        Dim VectorY() As Double
        Dim Tramif1 As Tramificador.Tramifica
        Dim Tramif As Tramificador.Tramifica
        Dim idr() As DataRow
        Dim coldif As CatObjects.Collection
        Dim aAlturas As CatObjects.Strings
        Dim listaAlturas As CatObjects.Strings
        Dim K1 As Integer
        Dim ColSF As CatObjects.Collection
        Dim Superf As Double
        Dim NumPla As Integer
        Dim NumUso As Integer
        Dim HayLF As Boolean
        Dim numPartes As Integer
        Dim numPuntos As Integer
        Dim resTram As Integer
        Dim counter As Integer
        Dim vr1 As CatObjects.Polygon
        Dim vR1DXF As CatObjects.Polygon
        Dim vr2 As CatObjects.Polygon
        Dim vRecDXFVR As CatObjects.Polygon
        Dim coldifb As CatObjects.Collection
        Dim idDangle As Integer
        Dim Primeralinea As CatObjects.Line
        Dim puncab As CatObjects.Point, PuntoF As CatObjects.Point
        Dim Supe As Double
        Dim SupDXF As Double
        Dim Porcentaje As Double
        Dim polirecA As CatObjects.Polygon
        Dim jPli As Integer
        Dim ptc10 As CatObjects.Point
        Dim colDif1 As CatObjects.Collection
        Dim poliDif As CatObjects.Polygon
        Dim ptcDif As CatObjects.Point
        Dim RecintoOK As Integer
        Dim i1 As Integer
        Dim polirecAux As CatObjects.Polygon
        Dim ptc11 As CatObjects.Point
        Dim ColSFT As CatObjects.Strings
        ' These accumulators are reset on every floor iteration, but only floor 0 feeds them,
        ' because the height parsing runs only when K1 is 0.
        Dim maxAltSobre As Double, maxAltBajo As Double, maxAltSobreMax As Double, supSobre As Double, supBajo As Double
        Dim SupAcum As Double
        Dim False1 As Boolean
        Dim CodigoAlturas As String
        Dim sufijoRef As String
        Dim altSobre As Double, altBajo As Double, altSobreMax As Double
        Dim sUsos As String
        Dim J As Integer
        Dim ptc12 As CatObjects.Point
        Dim OrdenaPA() As Integer
        Dim OrdenaPB() As Integer
        Dim iAlt As Integer
        Dim LtAltu As String, LtAltu1 As String, LtAltu2 As String
        Dim Intervl As Integer
        Dim Valor As Integer
        Dim ValorB As Integer
        Dim OK As Integer
        Dim listSinLet As String
        Dim SupDXFParcela As Integer
        Dim superf_dxf As Integer
        Dim max_discr As Integer
        Dim discr As Double
        Dim m2 As Integer

        Try
            ' abrimos dos streams uno DXF y otro ASC
            If AbrirFicheros(fileEn, sr, sa, Ruta) Then
                ' From here until the DXF scan ends, sa and sr stay open. If anything throws in
                ' between, the Catch block closes whichever of them is still set.
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_Informacion, "Comenzamos a procesar los ficheros " & fileEn & ".DXF y " & fileEn & ".ASC", Ruta & fileEn)
            Else
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_AperturaFichero, "Error en la apertura del fichero " & Ruta & fileEn & ".* ", Ruta & fileEn)
                Exit Sub
            End If

            ' Every message below starts with this prefix, which is the full path cut by
            ' CortarString to 35 characters plus a space, so each log line names its file.
            prefi = modFileSystem.CortarString(Ruta & fileEn, 35) & " "    ' todos los mensajes de log comienzan con esto.

            K = 0
            C = 0
            ' The box starts inverted: the minima are huge and the maxima hugely negative, so the
            ' coordinates handed to the DXF readers can widen it. It is read afterwards as minimum
            ' X (d), minimum Y (e), maximum X (f) and maximum Y (g), both for the Tramifica
            ' offsets and for the final coordinate checks.
            d = 99999999999999.0#
            e = 99999999999999.0#
            f = -99999999999999.0#
            g = -99999999999999.0#
            ReDim aPlantas(50)
            ReDim aNombrePlanta(50)
            ReDim aElementosPlanta(50)
            ReDim TablaUsosOKPlanta(50)
            ReDim aUsosPlanta(50)
            ReDim aSuperficieLocal(50)

            dtInt = New DataTable
            With dtInt
                .Columns.Add("PLANTASIG", Type.GetType("System.String"))
                .Columns.Add("PLANTAREAL", Type.GetType("System.Int32"))
                .Columns.Add("SUPERFICIE", Type.GetType("System.Double"))
                .Columns.Add("ATRIBUTOIZDA", Type.GetType("System.String"))
                .Columns.Add("ATRIBUTODCHA", Type.GetType("System.String"))
                .Columns.Add("NUMLOCAL", Type.GetType("System.String"))
                .Columns.Add("SHAPE", Type.GetType("System.Object"))
            End With

            Dim iSuperTolerancia As Integer
            ' In mass processing every room surface tolerance is multiplied by 2. For example, the
            ' 5% band for rooms above 40 becomes 10%, and the 200% band for rooms up to 2 becomes
            ' 400%.
            If procesarMasivo Then iSuperTolerancia = 2 Else iSuperTolerancia = 1
            aUsosCatastrales = New CatObjects.Collection
            aUsosCatastrales.Add(1, "", "")

            GenLog(sw, validarFXCU1.ListaDeErrores.ER_Informacion, "Comenzamos a procesar el fichero .ASC", Ruta & fileEn)
            ' The two message tails are appended to a field's name: msg after fields checked as
            ' numbers, msgVacia after fields that must not be empty.
            msg = " no es numérico, contiene caracteres"
            msgVacia = " es una cadena vacia"
            ' The .ASC is positional. Each COMPRUEBAasc or LeeAsc call takes the next field from
            ' sa and advances K, so these calls must stay in this exact order, including those
            ' whose failure is not logged. Removing one would shift every later field. Mode 3
            ' calls are paired with the not-numeric tail and mode 1 calls with the empty-string
            ' tail.
            If COMPRUEBAasc(sa, K, CU1, 3) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_RefCatEnFicheroAsc, prefi & "El código de gerencia" & msg, Ruta & fileEn)
            End If
            If COMPRUEBAasc(sa, K, CU2, 1) = False Then
            End If
            If COMPRUEBAasc(sa, K, CU3, 3) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_RefCatEnFicheroAsc, prefi & "El código de municipio" & msg, Ruta & fileEn)
            End If
            If COMPRUEBAasc(sa, K, CU4, 1) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_AlfaNumEnFicheroAsc, prefi & "El nombre del municipio" & msgVacia, Ruta & fileEn)
            End If
            If COMPRUEBAasc(sa, K, CU6, 3) = False Then
            End If
            If COMPRUEBAasc(sa, K, CU7, 1) = False Then
            End If
            If COMPRUEBAasc(sa, K, CU8, 1) = False Then
            End If
            If COMPRUEBAasc(sa, K, CU9, 3) = False Then
            End If
            ' The result of LeeAsc is not checked at these points. The call only consumes the
            ' field, so that later fields stay in position.
            If LeeAsc(sa, K, CU10) Then
            End If
            If COMPRUEBAasc(sa, K, CU11_1, 1) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_RefCatEnFicheroAsc, prefi & "La referencia de parcela" & msgVacia, Ruta & fileEn)
            End If
            If COMPRUEBAasc(sa, K, CU11_2, 1) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_RefCatEnFicheroAsc, prefi & "La referencia del plano" & msgVacia, Ruta & fileEn)
            End If
            ' This handles a reference split as 5 + 9 characters instead of 7 + 7. Example: CU11_1
            ' "12345" and CU11_2 "ABCDEFGHI" give sTex "ABCDEFGHI12345", then CU11_1 "ABCDEFG" and
            ' CU11_2 "HI12345". All later checks see the rebuilt pair.
            If Len(CU11_1) = 5 And Len(CU11_2) = 9 Then
                'tiene el formato cu11_1 + cu11_2 concatenados
                sTex = CU11_2 & CU11_1
                CU11_1 = Left(sTex, 7)
                CU11_2 = Right(sTex, 7)
            End If
            ' UCase leaves the joined reference unchanged only when it has no lowercase letter, so
            ' one lowercase character is enough to log. The check runs after the reshuffle above,
            ' on the final pair.
            If Not UCase(CU11_1 & CU11_2) = CU11_1 & CU11_2 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_RefCatEnFicheroAsc, prefi & "La referencia catastral debe venir en mayúsculas", Ruta & fileEn)
            End If
            If COMPRUEBAasc(sa, K, CU11_6, 1) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_AlfaNumEnFicheroAsc, prefi & "El literal DR del lindero derecho" & msgVacia, Ruta & fileEn)
            End If
            If COMPRUEBAasc(sa, K, CU11_7, 1) = False Then
            End If
            If COMPRUEBAasc(sa, K, CU11_8, 1) = False Then
            End If
            If COMPRUEBAasc(sa, K, CU11_9, 1) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_AlfaNumEnFicheroAsc, prefi & "El literal IZ del lindero izquierdo" & msgVacia, Ruta & fileEn)
            End If
            If COMPRUEBAasc(sa, K, CU11_10, 3) = False Then
            End If
            If COMPRUEBAasc(sa, K, CU11_11, 1) = False Then
            End If
            If COMPRUEBAasc(sa, K, CU11_12, 1) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_AlfaNumEnFicheroAsc, prefi & "El literal FD del lindero de fondo" & msgVacia, Ruta & fileEn)
            End If
            If COMPRUEBAasc(sa, K, CU11_13, 3) = False Then
            End If

            If COMPRUEBAasc(sa, K, CU11_14, 1) = False Then
            End If
            If LeeAsc(sa, K, CU11_15) Then
            End If
            If LeeAsc(sa, K, CU11_16) Then
            End If
            If COMPRUEBAasc(sa, K, CU12, 3) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumericoEnFicheroAsc, prefi & "La superficie de parcela" & msg, Ruta & fileEn)
            End If
            ' Slot 0 stores the parcel surface; the floor slots 1..n are filled by the use loop
            ' below. The floor comparison after room building only reads slots from 1 upward.
            aSuperficieLocal(0) = MiVal(CU12)
            If COMPRUEBAasc(sa, K, CU13, 3) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumericoEnFicheroAsc, prefi & "La superficie bajo rasante" & msg, Ruta & fileEn)
            End If
            If COMPRUEBAasc(sa, K, CU14, 3) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumericoEnFicheroAsc, prefi & "La superficie sobre rasante" & msg, Ruta & fileEn)
            End If
            If COMPRUEBAasc(sa, K, CU15, 3) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumericoEnFicheroAsc, prefi & "La superficie total construida" & msg, Ruta & fileEn)
            End If
            If COMPRUEBAasc(sa, K, CU16, 3) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumericoEnFicheroAsc, prefi & "El número de plantas significativas" & msg, Ruta & fileEn)
            End If
            ' An empty count means 0 floors. A non-numeric count is logged, and NumeroPlantasSeg
            ' keeps its default 0, so in both cases no floor block is read from the .ASC.
            CU16 = CU16.Trim
            If CU16 = "" Then
                NumeroPlantasSeg = 0
            Else
                If EsNumero(CU16) Then
                    NumeroPlantasSeg = CInt(Val(CU16))
                Else
                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumericoEnFicheroAsc, prefi & "El número de plantas no es numérico = " & CU16, Ruta & fileEn)
                End If
            End If
            ' Counts outside 0..30 are only reported, and processing goes on with them. A count of
            ' 0 also produces the no-significant-floors message, which can lead to the database
            ' check below.
            If NumeroPlantasSeg < 0 Or NumeroPlantasSeg > 30 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumericoEnFicheroAsc, prefi & "El número de plantas significativas es extraño = " & NumeroPlantasSeg, Ruta & fileEn)
            End If
            If NumeroPlantasSeg = 0 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumericoEnFicheroAsc, prefi & "El FXCC no trae plantas significativas", Ruta & fileEn)
            End If
            ' The photo is expected next to the pair, named from fileEn without extension plus
            ' .JPG, and it is required only when the declared total built surface CU15 is above 0.
            If (MiVal(CU15) > 0) Then
                sc = Ruta & NoExten(fileEn) & ".JPG"
                If Not File.Exists(sc) Then
                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_FaltaFoto, prefi & "El FXCC tiene superficies construidas pero no trae foto.", Ruta & fileEn)
                End If
            End If
            If (Not frmHerramientasAdmin Is Nothing) Then
                ' This only runs when frmHerramientasAdmin exists. The first two characters of CU1
                ' and the value of CU3 go in as numbers with the reference. An empty return means
                ' success; any other text is logged as the cause.
                errMarcado = FXCU1BuenoParcela(CInt(Val(Left(CU1, 2))), CInt(Val(CU3)), CU11_1, CU11_2)
                If errMarcado <> "" Then
                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_MarcarFXCCEnSIGECA, "No se ha podido marcar como entregado el FXCC en Oracle. Causa del error: " & errMarcado, Ruta & fileEn)
                End If
            End If

            ' Comprobamos la estructura de directorios
            If EstrucDir = True Then

                ' The urban pattern requires that CU11_1 has five leading digits, a non-digit
                ' sixth character and a trailing digit, and that CU11_2 is numeric. Example:
                ' "12345A6" + "7890123" gives refParcelaDEL "90123" and RefPlano "12345A678". Any
                ' other shape takes CU11_1 as the parcel and CU11_2 as the plan.
                If EsNumero(Left(CU11_1, 5)) And Not EsNumero(Mid(CU11_1, 6, 1)) And EsNumero(Right(CU11_1, 1)) And EsNumero(CU11_2) Then
                    'el nombre del fichero es urbano
                    errStrct = True
                    refParcelaDEL = Right(CU11_2, 5)
                    RefPlano = CU11_1 & Left(CU11_2, 2)
                Else
                    'Nombre rural
                    refParcelaDEL = CU11_1
                    RefPlano = CU11_2
                    ' In the non-urban branch, errStrct is False only when the sixth character of
                    ' CU11_1 is numeric; otherwise it is True as in the urban branch.
                    If IsNumeric(Mid(CU11_1, 6, 1)) Then
                        errStrct = False
                    Else
                        errStrct = True
                    End If
                End If

                ' The expected base name is the full reference CU11_1 & CU11_2. Two older forms
                ' get their own message: with errStrct True, the last character of CU11_1 followed
                ' by CU11_2; with errStrct False, CU11_1 alone. Any other name gets the generic
                ' message naming the expected file.
                If Not UCase(fileEn) = CU11_1 & CU11_2 Then
                    'el nombre del fichero no sigue el patrón normal. O bien es rural, o urbano antiguo.
                    If errStrct = True And UCase(fileEn) = Right(CU11_1, 1) & CU11_2 _
                    Or errStrct = False And UCase(fileEn) = CU11_1 Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_MalaEstructuraDirectorio, prefi & "El nombre del fichero sigue el sistema antiguo. Ahora hay que poner la referencia catastral completa (14 posiciones)", Ruta & fileEn)
                    Else
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_MalaEstructuraDirectorio, prefi & "El nombre del fichero no es correcto. Debería ser " & CU11_1 & CU11_2 & ".dxf", Ruta & fileEn)
                    End If
                End If

                ' The folder checks walk up from the file one level at a time with dirName and
                ' FileName: first the parcel folder, then the plan folder, then the municipality
                ' folder.
                ldir = dirName(Ruta & fileEn & ".dxf")
                padreDirName = FileName(ldir)

                ' For names that are not 14 characters long, the parcel folder must match
                ' refParcelaDEL ignoring case. For 14-character names it may be either the whole
                ' base name or refParcelaDEL, and a mismatch with refParcelaDEL in a short folder
                ' name is logged only when errStrct is False.
                If Len(fileEn) <> 14 Then
                    If UCase(padreDirName) <> UCase(refParcelaDEL) Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_MalaEstructuraDirectorio, prefi & "El directorio del FXCU1 no se llama como la referencia de parcela", Ruta & fileEn)
                    End If
                Else   ' El nombre del fichero lleva 14 posiciones
                    If Len(padreDirName) <> 14 Then
                        If UCase(padreDirName) <> UCase(refParcelaDEL) Then
                            If Not errStrct Then
                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_MalaEstructuraDirectorio, prefi & "El directorio del FXCU1 no se llama como la referencia de parcela", Ruta & fileEn)
                            End If
                        End If
                    Else
                        If UCase(padreDirName) <> UCase(fileEn) Then    ' Tiene que ser igual al radical
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_MalaEstructuraDirectorio, prefi & "El directorio del FXCU1 no se llama como la referencia de parcela", Ruta & fileEn)
                        End If
                    End If

                End If

                ldir = dirName(ldir)   ' Nos comemos la parcela
                padreDirName = FileName(ldir)
                miNumeroPlanta = FileName(Ruta)
                ' remover la última barra
                If Right(miNumeroPlanta, 1) = "\" Then miNumeroPlanta = Left(miNumeroPlanta, Len(miNumeroPlanta) - 1)

                ' The plan folder is checked only for names that are not 14 characters long;
                ' full-reference names skip this level.
                If Len(fileEn) <> 14 Then
                    If UCase(padreDirName) <> UCase(RefPlano) Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_MalaEstructuraDirectorio, prefi & "El directorio del que cuelga la parcela " & padreDirName & " no se llama como la referencia de plano " & RefPlano, Ruta & fileEn)
                    End If
                End If

                ldir = dirName(ldir)   ' Nos comemos el plano
                padreDirName = FileName(ldir)

                If Len(fileEn) <> 14 Then
                    ' The expected prefix is the first two characters of CU1 plus CU3 padded to
                    ' three digits. For example, CU1 "28x" and CU3 "7" give "28007". Only the
                    ' first five characters of the folder are compared. The message shows the
                    ' whole folder name when it is not exactly five characters, and the
                    ' five-character prefix when it is.
                    If Left(padreDirName, 5) <> (Left(CU1, 2) & CU3.ToString.PadLeft(3, "0"c)) Then
                        If Len(padreDirName) <> 5 Then
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_MalaEstructuraDirectorio, prefi & "El directorio del que cuelga el plano es " & padreDirName & " y el .ASC indica " & Left(CU1, 2) & CU3.ToString.PadLeft(3, "0"c), Ruta & fileEn)
                        Else
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_MalaEstructuraDirectorio, prefi & "El directorio del que cuelga el plano es " & Left(padreDirName, 5) & " y el .ASC indica " & Left(CU1, 2) & CU3.ToString.PadLeft(3, "0"c), Ruta & fileEn)
                        End If
                    End If
                Else     ' El nombre del fichero lleva 14 posiciones
                    If Right(Ruta, 1) = "\" Then rutaSinBarra = Left(Ruta, Len(Ruta) - 1)
                    dirMunicipio = FileName(dirName(rutaSinBarra))   ' Nos comemos el la CCCCC
                End If

            End If

            ' comprobar el número de plantas en la base de datos
            If NumeroPlantasSeg = 0 And comprobarPG = True Then
                ' Only when the .ASC declares no significant floors; tienePlantasS comes back True if the
                ' stored record has floors.
                If compruebaPlantasBD(sw, CU11_1 & CU11_2, Ruta & fileEn, tienePlantasS, restoDatos) Then
                    If tienePlantasS = True Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumPlantasError, prefi & "El FXCC que viene es de SOLO PG, y el que hay en BD contiene plantas significativas", Ruta & fileEn)
                    End If
                End If
            End If

            ' These totals collect the floor blocks that follow. NumeroPlantasReales adds up the
            ' real floors, SupConstruida the surfaces weighted by real floors, and PlantasLeidas
            ' the blocks read.
            NumeroPlantasReales = 0
            SupConstruida = 0
            a = 0
            PlantasLeidas = 0
            '#######################################################################
            '#Lectura del número de Plantas
            '#######################################################################
            For a = 1 To NumeroPlantasSeg ' Leemos las plantas
                ' Each significant floor block is, in order: the number of real floors, the floor
                ' name, the number of uses, then one code line and one surface line per use.
                If COMPRUEBAasc(sa, K, aPlantas(a), 3) = False Then
                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_AlfaNumEnFicheroAsc, prefi & "El número de plantas reales en la planta significativa " & a & "," & msg, Ruta & fileEn)
                Else
                    ' Only counts that pass the check are added. A floor entry of "3" adds 3, so
                    ' NumeroPlantasReales ends as the total of real floors, which is later
                    ' compared with the heights found on floor 0.
                    NumeroPlantasReales = NumeroPlantasReales + Val(aPlantas(a))
                End If

                aUsosCatastrales.Add(aPlantas(a), "", "")
                If COMPRUEBAasc(sa, K, aNombrePlanta(a), 1) = False Then   ' El nombre de la planta
                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_AlfaNumEnFicheroAsc, prefi & "El nombre de la planta en la planta significativa " & a & "," & msgVacia, Ruta & fileEn)
                End If
                ' enPlanta is the floor phrase appended to every later message about this floor.
                ' NombrePlanta builds it from the index and the names read so far.
                enPlanta = " en la " & NombrePlanta(a, aNombrePlanta)

                If COMPRUEBAasc(sa, K, aElementosPlanta(a), 3) = False Then   ' El número de elementos a definir en esa planta
                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumericoEnFicheroAsc, prefi & "El número de usos registrados  en la planta significativa " & a & "," & msg, Ruta & fileEn)
                End If

                ' ###############################
                ' Leemos el nombre de los elementos de la planta
                ' ###############################
                TablaUsosOKPlanta(a) = New CatObjects.Strings

                ' The use count drives how many code and surface pairs are read. A non-numeric
                ' count gives Val 0, so no uses are read and the following lines are taken as the
                ' next floor's fields.
                For J1 = 1 To Val(aElementosPlanta(a))
                    If LeeAsc(sa, K, aUsosPlanta(a)) = True Then
                        ' Comprobamos que sea un Uso Catastral válido
                        If Not UsoValido(aUsosPlanta(a)) Then
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_AlfaNumEnFicheroAsc, prefi & "Código de uso no válido encontrado" & enPlanta & ". Código: " & aUsosPlanta(a), Ruta & fileEn)
                        End If
                    End If

                    CodigoUso = UCase(Trim(aUsosPlanta(a)))
                    ' Only the part of the code that GetFirstWord returns for the "." separator is
                    ' counted. The full code is still used for the door-identifier check and the
                    ' surface messages.
                    CodigoUsoT = GetFirstWord(CodigoUso, ".", True)   ' Esto es lo que hay que computar. No el resto
                    ' These prefix exclusions (PTO, TZA, POR, SOP, YSP, and exactly HUE) must
                    ' match the filter used when ColSFT is filled from the DXF centroids, because
                    ' the two counts are compared per floor.
                    If Left(CodigoUsoT, 3) <> "PTO" And CodigoUsoT <> "HUE" And Left(CodigoUsoT, 3) <> "TZA" And Left(CodigoUsoT, 3) <> "POR" And Left(CodigoUsoT, 3) <> "SOP" And Left(CodigoUsoT, 3) <> "YSP" Then TablaUsosOKPlanta(a).Add(CodigoUsoT)

                    ' This test uses the full trimmed code, not the first word, so only a use
                    ' written exactly as COMUN, ACCES or ESC is reported as a wrong door
                    ' identifier.
                    If CodigoUso = "COMUN" Or CodigoUso = "ACCES" Or CodigoUso = "ESC" Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_IDPuerta, prefi & "Identificador de puerta de vivienda incorrecto: " & CodigoUsoT & "." & CodigoUso, Ruta & fileEn)
                    End If

                    ' A premature end only leaves the use loop. The outer floor loop still counts
                    ' the floor as read and tries to read the next block.
                    If sa.EndOfStream = True Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_FinFichero, prefi & "Fin de fichero prematuro leyendo usos en la planta significativa " & a, Ruta & fileEn)
                        Exit For
                    End If

                    If COMPRUEBAasc(sa, K, CantiPlanta, 3) = False Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumericoEnFicheroAsc, prefi & "La superficie dedicada a uso " & aUsosPlanta(a) & " en la planta significativa " & a & "," & msg, Ruta & fileEn)
                    Else
                        ' PTO and HUE surfaces must not appear in the .ASC. When they do, they are
                        ' logged and left out of both SupConstruida and the floor surface.
                        If Left(CodigoUsoT, 3) = "PTO" Or CodigoUsoT = "HUE" Then
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumUsosNoConcuerda, prefi & "No se debe incluir en el fichero ASC el uso " & aUsosPlanta(a) & " en la planta significativa " & a, Ruta & fileEn)
                        Else
                            ' Each use surface counts once per real floor of its block. For
                            ' example, 80 on a block of 3 real floors adds 240. MiVal works on the
                            ' raw text, before the decimal point is inserted on the next line.
                            SupConstruida = SupConstruida + (MiVal(CantiPlanta) * MiVal(aPlantas(a)))
                            ' A surface with no "." and more than 7 characters gets a point after
                            ' the seventh character, so "123456789" becomes "1234567.89" before it
                            ' is added to this floor's total.
                            If InStr(CantiPlanta, ".", General.CompareMethod.Binary) = 0 And Len(CantiPlanta) > 7 Then CantiPlanta = Left(CantiPlanta, 7) & "." & Right(CantiPlanta, Len(CantiPlanta) - 7)
                            aSuperficieLocal(a) = aSuperficieLocal(a) + Val(CantiPlanta)
                        End If
                    End If
                Next
                PlantasLeidas = PlantasLeidas + 1
            Next

            ' Lectura de los datos del EXPEDIENTE
            Relleno = ""
            ' After the last floor comes the expediente block: a header line that should start
            ' with "EXPE", then year, number and issuing entity. If the file ends right after the
            ' header, only the header text is checked.
            If Not sa.EndOfStream Then

                Relleno = sa.ReadLine ' Leemos los datos del Expediente
                K = K + 1
                Relleno = Trim(Relleno)
                If Not sa.EndOfStream Then
                    If UCase(Left(Relleno, 4)) <> "EXPE" Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_NoExpediente, prefi & "Se encuentra [" & Relleno & "] en lugar del literal [EXPEDIENTE]", Ruta & fileEn)
                    End If
                    If LeeAsc(sa, K, ExpAno) = False Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_NoExpediente, prefi & "El año del expediente no es correcto.", Ruta & fileEn)
                    End If
                    If LeeAsc(sa, K, ExpNum) = False Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_NoExpediente, prefi & "El número del expediente no es correcto.", Ruta & fileEn)
                    End If
                    If LeeAsc(sa, K, ExpOrig) = False Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_NoExpediente, prefi & "El código de entidad generadora del expediente no es correcto.", Ruta & fileEn)
                    End If
                    ' An issuing entity of 999 requires a numeric expediente number. The test only
                    ' runs when both values were read as non-empty.
                    If ExpNum <> "" And ExpOrig <> "" Then
                        If Not IsNumeric(ExpNum) And ExpOrig = "999" Then
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumeroEXPErroneo, prefi & "El número de expediente es alfanumérico, y la entidad generadora es Gerencia (999).", Ruta & fileEn)
                        End If
                    End If
                    ' The year must be 1990 or later, and 0 is let through. A number of 0 is
                    ' rejected only for entity 999. The entity must be between 1 and 999.
                    If Val(ExpAno) < 1990 And Val(ExpAno) <> 0 Then GenLog(sw, validarFXCU1.ListaDeErrores.ER_NoExpediente, prefi & "El año del expediente no es correcto:" & ExpAno, Ruta & fileEn)
                    If Val(ExpNum) = 0 And Val(ExpOrig) = 999 Then GenLog(sw, validarFXCU1.ListaDeErrores.ER_NoExpediente, prefi & "El número del expediente no es correcto:" & ExpNum, Ruta & fileEn)
                    If Val(ExpOrig) = 0 Or Val(ExpOrig) > 999 Then GenLog(sw, validarFXCU1.ListaDeErrores.ER_NoExpediente, prefi & "La entidad generadora del expediente no es correcta:" & ExpOrig, Ruta & fileEn)
                    ' Entities above 900 need a numeric number of at most 99999999, that is 8
                    ' digits. For example, "123456789" is logged.
                    If Val(ExpOrig) > 900 Then
                        If EsNumero(ExpNum) Then
                            Dim numExp1 As Double = MiVal(ExpNum)
                            If Val(ExpOrig) > 900 And numExp1 > 99999999 Then
                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_NoExpediente, prefi & "Expediente incorrecto: la entidad generadora es >900 y el expdiente es más largo de 8 posiciones", Ruta & fileEn)
                            End If
                        Else
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_NoExpediente, prefi & "Expediente incorrecto: la entidad generadora es >900 y el expediente no es numerico", Ruta & fileEn)
                        End If
                    End If
                Else
                    If Not Relleno = "" Then
                        If UCase(Left(Relleno, 4)) <> "EXPE" Then GenLog(sw, validarFXCU1.ListaDeErrores.ER_NoExpediente, prefi & "Se encuentra [" & Relleno & "] en lugar del literal [EXPEDIENTE]", Ruta & fileEn)
                    End If
                End If
            End If
            ' Relleno stays empty when the file ends before the block or when the header line is
            ' blank. Otherwise the expediente number is written to the HTML report, even if some
            ' of the checks above failed.
            If Relleno = "" Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_NoExpediente, prefi & "No existen datos del expediente.", Ruta & fileEn)
            Else
                erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_CERO, "EXPEDIENTE:" & ExpNum, Ruta & fileEn)
            End If

            If NumeroPlantasSeg <> PlantasLeidas Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumPlantasError, prefi & "No coincide el número de plantas declarado= " & NumeroPlantasSeg & " con las reales del fichero .ASC= " & PlantasLeidas, Ruta & fileEn)
            End If

            'Comprobamos los diferentes elementos para saber si las superficies son correctas.
            CompruebaSuperficiesASC(CU12, CU13, CU14, CU15, CLng(SupConstruida))

            ' Only an excess is logged. For example, uses totalling 520 against a declared 500 are
            ' reported, while 480 against 500 passes here.
            If MiVal(CStr(SupConstruida)) - MiVal(CU15) > 0 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperConstruNOconcuerda, prefi & "La superfice por usos= " & SupConstruida & " no concuerda con la declarada Total Construida= " & MiVal(CU15), Ruta & fileEn)
            End If
            ' Any non-zero difference is reported, with no tolerance. For example, 500 against 300
            ' + 199 is logged.
            If Math.Abs(MiVal(CU15) - (MiVal(CU13) + MiVal(CU14))) > 0 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperConstruNOconcuerda, prefi & "La superficie total construida no es igual a sobre rasante + bajo rasante.", Ruta & fileEn)
            End If

            ' Cerramos el Fichero .ASC
            sa.Close()
            sa.Dispose()

            ' Si no queremos validar el fichero DXF salimos
            If noValidarDXF = True Then

                ' With noValidarDXF set, the DXF stream is closed without being read, and no
                ' geometry, surface or coordinate check runs.
                sr.Close()
                sr.Dispose()
                Exit Sub

            End If
            ' abrimos el DXF, vamos línea a línea leyendo del fichero DXF
            '*********************************************************
            '*** Introducimos las tablas de recintos de la parcela ***
            '*********************************************************

            K = 0
            ' dtPla holds one line shape per row with its floor and type, dtCen every text with
            ' its floor, type, position and content, and dtCenUsos the use centroids taken from
            ' dtCen, which get a surface later.
            dtPla = New DataTable
            dtCen = New DataTable
            dtCenUsos = New DataTable

            With dtPla
                .Columns.Add("PLANTA", Type.GetType("System.Int32"))
                .Columns.Add("TIPO", Type.GetType("System.String"))
                .Columns.Add("SHAPE", Type.GetType("System.Object"))
                .Columns.Add("LAYER", Type.GetType("System.String"))
            End With
            With dtCen
                .Columns.Add("PLANTA", Type.GetType("System.Int32"))
                .Columns.Add("TIPO", Type.GetType("System.String"))
                .Columns.Add("X", Type.GetType("System.Double"))
                .Columns.Add("Y", Type.GetType("System.Double"))
                .Columns.Add("TEXTO", Type.GetType("System.String"))
                .Columns.Add("LAYER", Type.GetType("System.String"))
            End With

            With dtCenUsos
                .Columns.Add("PLANTA", Type.GetType("System.Int32"))
                .Columns.Add("X", Type.GetType("System.Double"))
                .Columns.Add("Y", Type.GetType("System.Double"))
                .Columns.Add("USO", Type.GetType("System.String"))
                .Columns.Add("SUPERFICIE", Type.GetType("System.Double"))
                .Columns.Add("LAYER", Type.GetType("System.String"))
            End With

            GenLog(sw, validarFXCU1.ListaDeErrores.ER_Informacion, "Comenzamos a procesar el fichero .DXF", Ruta & fileEn)

            ' The list starts with VERTEX and SEQEND, which belong to polylines, so any entity
            ' name added after those two is an unrecognised primitive. The report further on
            ' starts from the third entry for that reason.
            Dim aQuitar As New CatObjects.Strings
            aQuitar.Add("VERTEX")
            aQuitar.Add("SEQEND")

            Dim TodoSections As Boolean = False
            Dim sLayer As String = ""
            While Not sr.EndOfStream
                If Not Lee2dxf(sr, K, CodE, Cab) Then
                    Exit While
                End If
                If Val(Trim(CodE)) = 0 And Cab = "SECTION" Then
                    If Not Lee2dxf(sr, K, CodE, Cab) Then
                        Exit While
                    End If
                    If Val(Trim(CodE)) = 2 And Cab = "ENTITIES" Then
                        C = 0
                        ' Each entity starts at a code 0 pair. The readers consume its group
                        ' codes, and the ones that set C = 1 have read one pair too many, which
                        ' then starts the next entity.
                        While True
                            If C = 0 Then
                                If Not Lee2dxf(sr, K, CodE, Cab) Then
                                    Exit While
                                End If
                            Else
                                C = 0
                            End If
                            If Val(Trim(CodE)) = 0 Then
                                ' Entramos en la transformación de los elementos leídos
                                Select Case Cab

                                    Case "LINE", "LWLINE"
                                        Linea(dtPla, sr, K, CodE, Cab, d, e, f, g)
                                    Case "POINT"
                                        modDXF.Punto(sr, K, CodE, Cab, d, e, f, g)
                                    Case "TEXT"
                                        If Not modDXF.texto(dtCen, sr, K, CodE, Cab, d, e, f, g) Then
                                            ' When a text cannot be parsed, the position in the
                                            ' message is taken from the last row of dtCen, which
                                            ' is why it speaks of the text at or just after those
                                            ' coordinates.
                                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_Topologia, prefi & "Texto erróneo en (o justo a continuación de) coordenadas " & dtCen.Rows(dtCen.Rows.Count - 1).Item("X") & ", " & dtCen.Rows(dtCen.Rows.Count - 1).Item("Y") & " " & dtCen.Rows(dtCen.Rows.Count - 1).Item("texto"), "")
                                        End If
                                        C = 1
                                    Case "POLYLINE"
                                        Polilinea(dtPla, sr, K, CodE, Cab, d, e, f, g, sLayer)
                                        ' sLayer is passed to Polilinea and checked after the
                                        ' call. An empty name or one without "-" is reported,
                                        ' since the layer parsing below needs the "-" separator.
                                        If sLayer = "" Then
                                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_CodigoLinea, prefi & "Algún valor en el código de línea '" & sLayer & "' no es válido", Ruta & fileEn)
                                        Else
                                            If InStr(1, sLayer, "-", General.CompareMethod.Binary) = 0 Then
                                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_CodigoLinea, prefi & "El código de línea '" & sLayer & "' no es válido", Ruta & fileEn)
                                            End If
                                        End If
                                    Case "LWPOLYLINE"
                                        LwPolilinea(dtPla, sr, K, CodE, Cab, d, e, f, g)
                                        C = 1
                                    ' ENDSEC ends the entity loop, and the Exit While that follows
                                    ' ends the outer loop too.
                                    Case "ENDSEC"
                                        Exit While
                                    Case Else
                                        aQuitar.Add(Cab)
                                End Select
                            End If
                        End While
                        Exit While
                    End If
                    If Val(Trim(CodE)) = 2 And Cab <> "TABLES" Then TodoSections = True
                Else
                    TodoSections = True
                End If
            End While

            sr.Close()
            sr.Dispose()
            If TodoSections Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_PrimitivaNoReconocida, prefi & "El fichero DXF solo debe contener la SECTION = ENTITIES", Ruta & fileEn)
            End If

            If aQuitar.Count > 2 Then
                For iPrim = 3 To aQuitar.Count
                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_PrimitivaNoReconocida, prefi & "Entidad de primitiva = " & aQuitar.Item(iPrim - 1) & " no válida", Ruta & fileEn)
                Next
            End If

            ' -------- PUNTOS-------
            If conectaLayersDXF(Ruta & fileEn & ".DXF", lyr1DXF, lyr0DXF, lyr5DXF, lyr6DXF, True) = False Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_AperturaFichero, prefi & "No se ha podido abrir el fichero DXF. Posiblemente está corrupto", Ruta & fileEn)
                Exit Sub
            End If
            q1DXF = lyr0DXF.Records

            sLayer = ""
            AntiguoSubparcelario = False
            q1DXF.MoveFirst()
            ' Whatever the raw scan put in dtPla is discarded, and the table is rebuilt from the
            ' layer records, so the shapes used for topology are those that lyr0DXF returns.
            dtPla.Rows.Clear()
            Do Until q1DXF.EOF
                sLayer = q1DXF.ValorCampo("Layer")
                If InStr(1, sLayer, "-", General.CompareMethod.Binary) <> 0 Then

                    ' The floor is taken from the text before the first "-", trimmed, without its
                    ' first two characters. For example, "AB12-LP" gives floor 12 and type LP. A
                    ' layer whose suffix is not LP, LI, LS or LF is skipped without a message.
                    Codigointerno = Left(sLayer, InStr(1, sLayer, "-", General.CompareMethod.Binary) - 1)
                    Codigointerno = Trim(Codigointerno)
                    Codigointerno = Right(Codigointerno, Len(Codigointerno) - 2)
                    Select Case Right(sLayer, 2)
                        Case "LP", "LI", "LS", "LF"
                            ' A record with a null shape is logged and produces no row, so its
                            ' floor may later appear to have no perimeter line.
                            If General.IsNull(q1DXF.fields("SHAPE").Value) Then
                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_CodigoLinea, prefi & "El código de línea '" & sLayer & "' contiene datos de geometría no válidos", Ruta & fileEn)
                            Else
                                dtPla.Rows.Add()
                                iRow = dtPla.Rows.Count - 1
                                dtPla.Rows(iRow)("PLANTA") = MiVal(Codigointerno)
                                dtPla.Rows(iRow)("TIPO") = Right(sLayer, 2)
                                dtPla.Rows(iRow)("SHAPE") = q1DXF.fields("SHAPE").Value
                            End If
                    End Select
                Else
                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_CodigoLinea, prefi & "El código de línea '" & sLayer & "' no es válido", Ruta & fileEn)
                End If
                q1DXF.MoveNext()
            Loop

            ' Comprobamos las superficies que vienen en los puntos.
            contadorR = 0
            For Each dr In dtCen.Rows
                'Montamos la matriz de texto
                Planta = nvl(dr.Item("PLANTA"), "")
                TipoTexto = nvl(dr.Item("TIPO"), "")
                TextoTexto = nvl(dr.Item("TEXTO"), "")
                X = dr.Item("X")
                Y = dr.Item("Y")
                ' Only AA and AU texts become use centroids. AS texts are looked up below as their
                ' surfaces, AL texts are checked as local numbers, and TO and TL texts stop the
                ' door-letter scan.
                If TipoTexto = "AA" Or TipoTexto = "AU" Then
                    dtCenUsos.Rows.Add()
                    iRowUso = dtCenUsos.Rows.Count - 1
                    dtCenUsos.Rows(iRowUso)("PLANTA") = Planta
                    dtCenUsos.Rows(iRowUso)("X") = X
                    dtCenUsos.Rows(iRowUso)("Y") = Y
                    dtCenUsos.Rows(iRowUso)("USO") = TextoTexto
                End If
            Next

            ' The centroid count goes to the HTML report before any surface matching.
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_CERO, "NUM_CENTROIDES:" & dtCenUsos.Rows.Count, Ruta & fileEn)

            ' dtCen is sorted by X so that the search for each centroid can skip to a narrow X
            ' window and stop as soon as it passes X + 0.05.
            dtCen = Accesorios.OrdenaDataTable(dtCen, "X")
            For Each dr In dtCenUsos.Rows
                TodoOKfx = False

                X = dr.Item("x")
                Y = dr.Item("y")
                Planta = dr.Item("PLANTA")
                ' -0.000001 is the marker for a missing surface. If no AS text qualifies, this
                ' text passes IsNumeric, Val gives a negative number, and the missing-text branch
                ' below is taken.
                SupTexto = CStr(-0.000001)

                ' iCen ends at the first text with X ≥ X - 0.05, or at the row count when there is
                ' none, in which case the window loop does not run.
                For iCen = 0 To dtCen.Rows.Count - 1
                    If dtCen.Rows(iCen)("X") >= X - 0.05 Then Exit For
                Next
                For jCen = iCen To dtCen.Rows.Count - 1
                    If dtCen.Rows(jCen)("X") > X + 0.05 Then Exit For
                    TipoTexto = dtCen.Rows(jCen)("TIPO")
                    ' An AS text on the same floor and at exactly the same Y wins at once.
                    ' Otherwise the last AS text in the window with Y from Y - 0.05 up to Y + 0.8
                    ' is kept as a fallback. For example, a centroid at Y 50 accepts a text at
                    ' 50.5 but not one at 50.9.
                    If (TipoTexto = "AS" And dtCen.Rows(jCen)("PLANTA") = Planta) Then
                        If dtCen.Rows(jCen)("Y") = Y Then
                            TextoTexto = dtCen.Rows(jCen)("TEXTO")
                            ' Probamos si TextoTexto es correcto
                            If IsNumeric(TextoTexto) Then
                                dr("SUPERFICIE") = Val(TextoTexto)
                            Else
                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperficieRecinto, prefi & "La superficie no es un valor numérico, vale: '" & TextoTexto & "'", Ruta & fileEn)
                                dr("SUPERFICIE") = 0.0#
                            End If
                            TodoOKfx = True
                            Exit For
                        ElseIf dtCen.Rows(jCen)("Y") <= Y + 0.8 _
                        And dtCen.Rows(jCen)("Y") >= Y - 0.05 Then
                            SupTexto = dtCen.Rows(jCen)("TEXTO")
                            PosYtxt3 = dtCen.Rows(jCen)("Y")
                        End If
                    End If
                Next jCen

                If Not TodoOKfx Then   ' Ahora chequeamos la superficie con punto
                    ' A non-numeric fallback text is logged and taken as a surface of 0.
                    If Not IsNumeric(SupTexto) Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperficieRecinto, prefi & "La superficie no es un valor numérico, vale: '" & SupTexto & "'", Ruta & fileEn)
                        SupTexto = "0"
                    End If
                    ' When the fallback is used, the centroid's Y is moved to the text's Y. The
                    ' polygon lookup and the outline containment test later use this moved
                    ' position. Negative values keep the marker surface, which later excludes the
                    ' centroid from the room comparison.
                    If Val(SupTexto) >= 0 Then
                        dr("SUPERFICIE") = Val(SupTexto)
                        dr("Y") = PosYtxt3
                        TodoOKfx = True
                    Else
                        dr("SUPERFICIE") = -0.000001
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_CentroideSuperficie, prefi & "Falta texto de superficie para uso= " & dr("USO") & " en " & NombrePlanta(Planta, aNombrePlanta) & " X=" & dr("X") & "; Y=" & dr("Y"), Ruta & fileEn)
                    End If
                End If
            Next

            ' These are the starting sizes of the shared coordinate buffers; they are regrown
            ' whenever Tramifica asks for more room.
            ReDim ComponentesPoligono(10)
            ReDim VectorX(100)
            ReDim VectorY(100)
            ' Tramif, with 0.01 tolerances, gets the LP, LI and LS lines of a floor to build its
            ' rooms. Tramif1, with tighter tolerances, gets only the LP lines to build the
            ' outline.
            Tramif1 = New Tramificador.Tramifica
            Tramif = New Tramificador.Tramifica
            Tramif.Precision = 0.01#
            Tramif.PrimeraLineaRigida = 0
            Tramif.TolLineas = 0.01
            Tramif.TolPuntos = 0.01
            Tramif.TolRedondeo = 0
            ' Both instances work relative to the centre of the coordinate box. For example, d
            ' 400000 and f 400100 give an XOffset of 400050.
            Tramif.XOffset = ((f + d) / 2)
            Tramif.YOffset = ((g + e) / 2)
            Tramif1.Precision = 0.0005
            Tramif1.TolPuntos = 0.0095
            Tramif1.TolLineas = 0.009
            Tramif1.TolRedondeo = 0
            Tramif1.XOffset = ((f + d) / 2)
            Tramif1.YOffset = ((g + e) / 2)

            If dtPla.Rows.Count = 0 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_CodigoLinea, prefi & "No se encuentran elementos lineales en ninguna de las plantas", Ruta & fileEn)
            End If

            ' The access-line check looks for LF lines across all floors at once. It runs only
            ' when errStrct is False and is silenced by soloEsenciales.
            If Not errStrct Then
                idr = dtPla.Select("TIPO='LF'")
                If idr.Length = 0 Then
                    If Not soloEsenciales Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_FlechaViviendaNoExiste, prefi & "No se ha encontrado línea de acceso a vivienda en Planta General", Ruta & fileEn)
                    End If
                End If
            End If

            ' Segunda. Creamos en memoria y comprobamos topología
            coldif = New CatObjects.Collection
            ' aAlturas collects, per qualifying floor 0 centroid, its rounded maximum height above
            ' ground, and listaAlturas its height below ground. They are used for the
            ' missing-floor listing.
            aAlturas = New CatObjects.Strings
            listaAlturas = New CatObjects.Strings
            ' K1 runs from 0, the general plan, up to the number of floor blocks read. Each pass
            ' clears both Tramifica instances and the surface sum, so only vr1, coldif, SupAcum
            ' and the height lists carry over between floors.
            For K1 = 0 To PlantasLeidas
                ColSF = New CatObjects.Collection
                Superf = 0
                Tramif.Clear()
                Tramif1.Clear()

                enPlanta = " en la " & NombrePlanta(K1, aNombrePlanta)

                NumPla = 0
                NumUso = 0
                For Each dr In dtCenUsos.Rows
                    If dr.Item("Planta") = K1 Then
                        NumPla = NumPla + 1
                        ' Centroids with the missing-surface marker count on the text side too, so
                        ' they balance themselves. For example, 4 AS texts and 5 centroids, one of
                        ' them without text, give 5 against 5 and no message.
                        If dr.Item("Superficie") < 0 Then NumUso = NumUso + 1
                    End If
                Next
                For Each dr1 In dtCen.Rows  ' Número de textos de superficie
                    TipoTexto = dr1.Item("TIPO")
                    If TipoTexto = "AS" And dr1.Item("PLANTA") = K1 Then NumUso = NumUso + 1
                Next
                ' More surface texts than centroids means unmatched texts. For example, 6 texts
                ' against 4 centroids reports 2 missing centroids.
                If NumUso > NumPla Then
                    If NumUso - NumPla = 1 Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_CentroideUso, prefi & "Falta un centroide de uso " & enPlanta & " (hay " & NumUso & " textos de superficie y " & NumPla & " de uso)", Ruta & fileEn)
                    Else
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_CentroideUso, prefi & "Faltan " & (NumUso - NumPla) & " centroides de uso " & enPlanta & " (hay " & NumUso & " textos de superficie y " & NumPla & " de uso)", Ruta & fileEn)
                    End If
                End If

                ' Añadimos las líneas al tramificador
                HayLF = False
                ' HayLF becomes True only when the floor has an LP line. LF lines are never added
                ' to either instance, and all lines are skipped when ComprobarTopologia is off.
                For Each dr1 In dtPla.Rows
                    If dr1.Item("PLANTA") = K1 Then
                        If dr1.Item("TIPO") = "LP" Then HayLF = True
                        'Solo comprobamos la topología de los LP, los LI y los LS
                        If ComprobarTopologia And dr1.Item("TIPO") <> "LF" Then
                            ' PoliCreate2 fills the part count, point count and coordinate buffers
                            ' from the stored shape, and both instances read the lines from
                            ' element 0 of those buffers.
                            GeomShapeLib.PoliCreate2(dr1.Item("SHAPE"), numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                            Tramif.AddPoliLinea(1, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                            If dr1.Item("TIPO") = "LP" Then Tramif1.AddPoliLinea(1, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                        End If
                    End If
                Next
                ' Líneas perimetrales ----------------------

                If Not HayLF Then
                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_LpNoExiste, prefi & "No se ha encontrado linea perimetral" & enPlanta, Ruta & fileEn)
                End If

                ' All polygon building and room checks for the floor sit inside this block. With
                ' topology off, vr1 is never built and the containment checks further on find it
                ' Nothing.
                If ComprobarTopologia = True Then
                    Tramif1.EjecutaTramificacion()
                    Tramif1.ConstruyePoligonos(1)
                    numPartes = UBound(ComponentesPoligono, 0)
                    numPuntos = UBound(VectorX, 0)
                    ' numPartes and numPuntos go in as the buffer capacities. A result of -3000
                    ' leaves in them the sizes needed, so the buffers are regrown and the call is
                    ' made once more. 1 means a polygon came back, and any other value ends the
                    ' loops below. Every GetPoligono, GetDangle and GetPoligonoCentroide call here
                    ' follows the same pattern.
                    resTram = Tramif1.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                    If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                        ' Los arrays son pequeños: los ampliamos y repetimos
                        If numPartes > UBound(ComponentesPoligono, 0) Then
                            ReDim ComponentesPoligono(numPartes + 1)
                        End If
                        If numPuntos > UBound(VectorX, 0) Then
                            ReDim VectorX(numPuntos + 1)
                            ReDim VectorY(numPuntos + 1)
                        End If
                        resTram = Tramif1.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                    End If

                    ' Without a first outline polygon, the message says whether LP lines existed
                    ' but did not close, or were missing.
                    If resTram <> 1 Then
                        If HayLF Then
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_Topologia, prefi & "La línea perimetral " & enPlanta & " no está cerrada", Ruta & fileEn)
                        Else
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_Topologia, prefi & "No existe la línea perimetral " & enPlanta, Ruta & fileEn)
                        End If
                    Else    'Montamos el recinto
                        ' vr1 is reassigned on every floor whose LP lines close, so after floor 0
                        ' it holds the current floor's outline. On a floor whose lines don't
                        ' close, it keeps the previous value. The separate copy added to ColSF
                        ' keeps the first polygon unmerged.
                        counter = 1
                        vr1 = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                        vR1DXF = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                        ColSF.Add(vR1DXF, "", "")

                        Do Until resTram <> 1
                            resTram = Tramif1.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                            If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                                If numPartes > UBound(ComponentesPoligono, 0) Then
                                    ReDim ComponentesPoligono(numPartes + 1)
                                End If
                                If numPuntos > UBound(VectorX, 0) Then
                                    ReDim VectorX(numPuntos + 1)
                                    ReDim VectorY(numPuntos + 1)
                                End If
                                resTram = Tramif1.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                            End If
                            If resTram = 1 Then
                                vr2 = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                                ' Later polygons for which ShapeOverlap against vr1 returns False
                                ' count as separate pieces. They are added to ColSF and appended
                                ' as parts of vr1, so vr1 ends as one multi-part outline.
                                If Not GeomShapeLib.ShapeOverlap(vr2, vr1, 0, True) Then
                                    counter = counter + 1
                                    vRecDXFVR = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                                    ColSF.Add(vRecDXFVR, "", "")
                                    For Each S2 As CatObjects.Points In vRecDXFVR.Parts
                                        vr1.Parts.Add(S2, "")
                                    Next
                                End If
                            End If
                        Loop

                        ' Comprobamos el número de poligonos
                        If K1 = 0 Then
                            ' On floor 0, more than one piece is reported. The outline area is
                            ' compared with CU12 using the difference against their mean: 95
                            ' against 110 gives 30 > 20.5 and is logged, while 105 against 110
                            ' gives 10 against 21.5 and passes.
                            If counter > 1 Then
                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_VariosRecintos, prefi & "La parcela tiene varios recintos separados (" & counter & ").", Ruta & fileEn)
                            End If
                            If Math.Abs(vr1.Area - MiVal(CU12)) > 0.0# Then
                                If 2 * Math.Abs(vr1.Area - MiVal(CU12)) > 0.1 * (vr1.Area + MiVal(CU12)) Then
                                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperConstruNOconcuerda, prefi & "No coincide la superficie del solar, calculada= " & vr1.Area & " con la declarada= " & MiVal(CU12) & " en el .ASC", Ruta & fileEn)
                                End If
                            End If
                            ' coldif shares the same collection as this floor's ColSF, so the
                            ' floor 0 rooms added to coldif later sit after the outline polygons,
                            ' and coldif(1) stays the first outline polygon.
                            coldif = ColSF
                        End If
                    End If

                    ' Dangles are line pieces of the LP set that did not become part of any
                    ' polygon. They are merged with LineasUnion, and only the ends of the first
                    ' merged piece are reported.
                    numPartes = UBound(ComponentesPoligono, 0)
                    numPuntos = UBound(VectorX, 0)
                    coldifb = New CatObjects.Collection
                    resTram = 1
                    Do Until resTram <> 1
                        numPartes = UBound(ComponentesPoligono, 0)
                        numPuntos = UBound(VectorX, 0)
                        resTram = Tramif1.GetDangle(idDangle, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                        If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                            If numPartes > UBound(ComponentesPoligono, 0) Then
                                ReDim ComponentesPoligono(numPartes + 1)
                            End If
                            If numPuntos > UBound(VectorX, 0) Then
                                ReDim VectorX(numPuntos + 1)
                                ReDim VectorY(numPuntos + 1)
                            End If
                            resTram = Tramif1.GetDangle(idDangle, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                        End If
                        If resTram = 1 Then coldifb.Add(GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypeLine, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY), "", "")
                    Loop

                    If coldifb.Count > 0 Then
                        coldifb = GeomShapeLib.LineasUnion(coldifb, Tramif1.TolPuntos, 0.01)
                        If coldifb.Count > 0 Then
                            Primeralinea = coldifb(1)
                            numPuntos = Primeralinea.Parts(0).Count
                            puncab = Primeralinea.Parts(0).Item(0)
                            PuntoF = Primeralinea.Parts(0).Item(numPuntos - 1)
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_Topologia, prefi & "Existen tramos abiertos en la línea perimetral " & enPlanta & ". Extremo1 x= " & puncab.X & ", Y= " & puncab.Y & ". Extremo2 x= " & PuntoF.X & ", Y= " & PuntoF.Y, Ruta & fileEn)
                        End If
                    End If

                    ' On floor 0 the caller's row receives vr1 with all its parts, or Nothing when
                    ' no outline closed.
                    If K1 = 0 Then recintoFXCU1.Item("SHAPE") = vr1

                    ' ########################################
                    ' CREACION DE RECINTOS POR PLANTA
                    ' ########################################
                    ' Tramificamos las líneas, y obtenemos polígonos
                    Tramif.EjecutaTramificacion()
                    ' Each centroid of this floor is matched to the Tramif polygon that contains
                    ' its point. A centroid whose point lies in no polygon ends in the
                    ' centroid-without-room message.
                    Tramif.ConstruyePoligonos(1)
                    For Each dr1 In dtCenUsos.Rows
                        If dr1.Item("PLANTA") = K1 Then

                            'Buscamos, a partir del centroide, el poligono que lo contiene
                            numPartes = UBound(ComponentesPoligono, 0)
                            numPuntos = UBound(VectorX, 0)
                            resTram = Tramif.GetPoligonoCentroide(CDbl(dr1.Item("X")), CDbl(dr1.Item("Y")), numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                            If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                                If numPartes > UBound(ComponentesPoligono, 0) Then
                                    ReDim ComponentesPoligono(numPartes + 1)
                                End If
                                If numPuntos > UBound(VectorX, 0) Then
                                    ReDim VectorX(numPuntos + 1)
                                    ReDim VectorY(numPuntos + 1)
                                End If
                                resTram = Tramif.GetPoligonoCentroide(CDbl(dr1.Item("X")), CDbl(dr1.Item("Y")), numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                            End If

                            If resTram = 1 Then
                                'Creamos el shape. Ahora, con la tramificación hecha, ya hay topología.
                                Supe = dr1.Item("SUPERFICIE")
                                polirecA = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                                If Supe >= 0 Then

                                    SupDXF = polirecA.Area

                                    CodigoUsoT = UCase(Trim(dr1.Item("USO")))
                                    CodigoUsoT = GetFirstWord(CodigoUsoT, ".", True)   ' Esto es lo que hay que computar. No el resto

                                    'Tanto las puertas (PTO) como los huecos de la escalera (HUE)
                                    'no han de ser comprobados
                                    If Left(CodigoUsoT, 3) <> "PTO" And CodigoUsoT <> "HUE" Then
                                        ' On floors other than 0, TZA, POR and YSP rooms, matched
                                        ' by prefix, and rooms coded exactly SOP are compared at
                                        ' half their computed area.
                                        If K1 <> 0 Then
                                            If Left(CodigoUsoT, 3) = "TZA" Or CodigoUsoT = "SOP" Or Left(CodigoUsoT, 3) = "POR" Or Left(CodigoUsoT, 3) = "YSP" Then
                                                SupDXF = SupDXF / 2
                                            End If
                                        End If

                                        ' This is the difference against the mean, in percent. For
                                        ' example, 8 computed against 12 declared gives 2·4/20·100
                                        ' = 40. Because the 8 is at most 9, the 25% band applies,
                                        ' so the room is logged, or passes at 50% in mass
                                        ' processing. When both areas are 0, the result is NaN and
                                        ' no band logs it.
                                        Porcentaje = 2 * Math.Abs(SupDXF - Supe) / (SupDXF + Supe) * 100

                                        ' The band is chosen by whichever area is smaller, so a
                                        ' room with 3 computed and 100 declared is judged by the
                                        ' band for rooms up to 5.
                                        If SupDXF <= 2 Or Supe <= 2 Then
                                            If Porcentaje > 200 * iSuperTolerancia Then GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperficieLocales, prefi & "No coincide la superficie calculada= " & CInt(SupDXF) & " con la declarada= " & CInt(Supe) & ": USO= " & dr1.Item("USO") & enPlanta & ". Local de menos de 2 m con tolerancia del " & 200 * iSuperTolerancia & "%", Ruta & fileEn)

                                        ElseIf SupDXF <= 5 Or Supe <= 5 Then
                                            If Porcentaje > NUM_MAX_ERRORES * iSuperTolerancia Then GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperficieLocales, prefi & "No coincide la superficie calculada= " & CInt(SupDXF) & " con la declarada= " & CInt(Supe) & ": USO= " & dr1.Item("USO") & enPlanta & ". Local de menos de 5 m con tolerancia del " & NUM_MAX_ERRORES * iSuperTolerancia & "%", Ruta & fileEn)

                                        ElseIf SupDXF <= 9 Or Supe <= 9 Then
                                            If Porcentaje > 25 * iSuperTolerancia Then GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperficieLocales, prefi & "No coincide la superficie calculada= " & CInt(SupDXF) & " con la declarada= " & CInt(Supe) & ": USO= " & dr1.Item("USO") & enPlanta & ". Local entre 5 y 9 m con tolerancia del " & 25 * iSuperTolerancia & "%", Ruta & fileEn)

                                        ElseIf SupDXF <= 20 Or Supe <= 20 Then
                                            If Porcentaje > 15 * iSuperTolerancia Then GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperficieLocales, prefi & "No coincide la superficie calculada= " & CInt(SupDXF) & " con la declarada= " & CInt(Supe) & ": USO= " & dr1.Item("USO") & enPlanta & ". Local entre 9 y 20 m con tolerancia del " & 15 * iSuperTolerancia & "%", Ruta & fileEn)

                                        ElseIf SupDXF <= 40 Or Supe <= 40 Then
                                            If Porcentaje > 10 * iSuperTolerancia Then GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperficieLocales, prefi & "No coincide la superficie calculada= " & CInt(SupDXF) & " con la declarada= " & CInt(Supe) & ": USO= " & dr1.Item("USO") & enPlanta & ". Local entre 20 y 40 m con tolerancia del " & 10 * iSuperTolerancia & "%", Ruta & fileEn)
                                        Else
                                            If Porcentaje > 5 * iSuperTolerancia Then GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperficieLocales, prefi & "No coincide la superficie calculada= " & CLng(SupDXF) & " con la declarada= " & CLng(Supe) & ": USO= " & dr1.Item("USO") & enPlanta & ". Local de mas de 40 m con tolerancia del " & 5 * iSuperTolerancia & "%", Ruta & fileEn)
                                        End If

                                        ' Only the declared surfaces of compared rooms go into
                                        ' Superf. PTO, HUE and rooms without a surface text are
                                        ' left out of the floor total.
                                        Superf = Superf + Supe

                                    End If
                                End If

                                dtInt.Rows.Add()
                                jPli = dtInt.Rows.Count - 1
                                dtInt.Rows(jPli)("plantasig") = NombrePlanta(K1, aNombrePlanta)
                                dtInt.Rows(jPli)("plantareal") = K1

                                CodigoUsoT = UCase(Trim(dr1.Item("USO")))

                                ' The full use is cut to 25 characters before its first word is
                                ' taken, so both stored attributes fit 25 characters.
                                If Len(CodigoUsoT) > 25 Then CodigoUsoT = Left(CodigoUsoT, 25)
                                TipoTexto = GetFirstWord(CodigoUsoT, ".", True)
                                If Len(TipoTexto) > 25 Then TipoTexto = Left(TipoTexto, 25)
                                dtInt.Rows(jPli)("atributoizda") = TipoTexto
                                dtInt.Rows(jPli)("atributodcha") = CodigoUsoT
                                dtInt.Rows(jPli)("Superficie") = dr1.Item("SUPERFICIE")
                                dtInt.Rows(jPli)("SHAPE") = polirecA
                                If K1 = 0 Then
                                    ' On floor 0, when errStrct is True and an outline exists,
                                    ' each room's centroid must lie inside vr1, otherwise it is
                                    ' reported as a subparcel outside the contour.
                                    If Not vr1 Is Nothing And errStrct Then
                                        ptc10 = GeomLib.GetCentroide(polirecA, 0)
                                        If Not ptc10 Is Nothing Then
                                            If vr1.IsPointIn(ptc10) = False Then
                                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperficieRecinto, prefi & "Hay subparcelas fuera del contorno; Centroide: X= " & ptc10.X & "  Y= " & ptc10.Y, Ruta & fileEn)
                                            End If
                                        End If
                                    End If
                                    ' Floor 0 rooms join the outline polygons in coldif, and the
                                    ' rooms of other floors are then tested against that
                                    ' collection.
                                    coldif.Add(polirecA, "", "")
                                Else
                                    ' Rooms whose use starts with "." and rooms of area 2 or less
                                    ' are not tested. DiferenciaMultiple gives the parts of the
                                    ' room outside coldif. A non-empty result is computed again
                                    ' with 0.05, so that only larger leftovers remain.
                                    If Left(CStr(dr1.Item("USO")), 1) <> "." And polirecA.Area > 2 Then
                                        colDif1 = GeomShapeLib.DiferenciaMultiple(polirecA, coldif, 0.01, 0.0001)
                                        If colDif1 Is Nothing Then
                                            ' A Nothing result raises an exception, which the
                                            ' Catch block logs as a program error; the rest of
                                            ' this validation is then abandoned.
                                            Throw New System.Exception("ERROR: ColDif es Nothing")
                                        End If

                                        If colDif1.Count > 0 Then
                                            colDif1 = GeomShapeLib.DiferenciaMultiple(polirecA, coldif, 0.05, 0.0001)
                                            If colDif1 Is Nothing Then
                                                Throw New System.Exception("ERROR: ColDif es Nothing")
                                            End If
                                        End If

                                        If colDif1.Count > 0 Then
                                            ' Only the first leftover is judged, and thin slivers
                                            ' are ignored. For example, a piece 10 by 0.1 has area
                                            ' 1 against 20.2 × 0.05 = 1.01, so it is not reported.
                                            If colDif1(1).area > colDif1(1).Perimeter * 0.05 Then
                                                poliDif = colDif1(1)
                                                ptcDif = GeomLib.GetCentroide(poliDif, 0)
                                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_SubpaFueraParcela, prefi & "La geometría de la planta se sale de la planta general en X=" & ptcDif.X & " Y=" & ptcDif.Y & " " & enPlanta, Ruta & fileEn)
                                            End If
                                        End If

                                    End If
                                End If

                            Else
                                Supe = dr1.Item("SUPERFICIE")
                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_CentroideSinRecinto, prefi & "Centroide sin recinto: Superficie declarada = " & Supe & " USO = " & dr1.Item("USO") & enPlanta & " X=" & dr1.Item("X") & " Y=" & dr1.Item("Y"), Ruta & fileEn)
                            End If
                        End If
                    Next

                    If K1 <> 0 Then
                        ' The floor's declared .ASC total must be within 10% of the sum of both
                        ' figures. For example, 90 against 100 gives 10, not above 19, so it
                        ' passes, while 80 against 100 gives 20 > 18 and is logged.
                        If Math.Abs(Superf - aSuperficieLocal(K1)) > 0.1 * (Superf + aSuperficieLocal(K1)) Then ' Comparamos las superficies
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperficieRecinto, prefi & "La superficie total construida de la planta = " & aSuperficieLocal(K1) & " no concuerda con la suma de los centroides correctos del DXF= " & Superf & enPlanta, Ruta & fileEn)
                        End If
                    End If

                    ' After the centroid lookups, every Tramif polygon returned here whose
                    ' centroid lies inside the current vr1 is reported as a room without a
                    ' centroid. Polygons outside vr1 are not reported, and neither are any
                    ' polygons when vr1 is Nothing.
                    resTram = 1
                    RecintoOK = 0
                    Do Until resTram <> 1
                        'Obtenemos los poligonillos...
                        numPartes = UBound(ComponentesPoligono, 0)
                        numPuntos = UBound(VectorX, 0)
                        resTram = Tramif.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                        If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                            If numPartes > UBound(ComponentesPoligono, 0) Then
                                ReDim ComponentesPoligono(numPartes + 1)
                            End If
                            If numPuntos > UBound(VectorX, 0) Then
                                ReDim VectorX(numPuntos + 1)
                                ReDim VectorY(numPuntos + 1)
                            End If
                            resTram = Tramif.GetPoligono(numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                        End If

                        If resTram = 1 Then
                            polirecAux = GeomShapeLib.ShapeCreate2(ShapeTypeConstants.moShapeTypePolygon, numPartes, numPuntos, ComponentesPoligono, VectorX, VectorY)
                            ptc11 = GeomLib.GetCentroide(polirecAux, 0)
                            If ptc11 Is Nothing Then
                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_RecintoSinCentroide, prefi & "No se ha podido obtener el centroide del polígono", Ruta & fileEn)
                            Else
                                If Not vr1 Is Nothing AndAlso vr1.IsPointIn(ptc11) = True Then
                                    RecintoOK = RecintoOK + 1
                                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_RecintoSinCentroide, prefi & "Recinto sin centroide" & enPlanta & " X=" & ptc11.X & " Y=" & ptc11.Y, Ruta & fileEn)
                                End If
                            End If
                        End If
                    Loop

                    ' Unlike the outline dangles, every open piece of the room lines is reported
                    ' on its own.
                    resTram = 1
                    i1 = 0
                    Do Until resTram <> 1
                        numPartes = UBound(ComponentesPoligono, 0)
                        numPuntos = UBound(VectorX, 0)
                        resTram = Tramif.GetDangle(idDangle, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                        If resTram = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                            If numPartes > UBound(ComponentesPoligono, 0) Then
                                ReDim ComponentesPoligono(numPartes + 1)
                            End If
                            If numPuntos > UBound(VectorX, 0) Then
                                ReDim VectorX(numPuntos + 1)
                                ReDim VectorY(numPuntos + 1)
                            End If
                            resTram = Tramif.GetDangle(idDangle, numPartes, numPuntos, ComponentesPoligono(0), VectorX(0), VectorY(0))
                        End If
                        If resTram = 1 Then
                            ' VectorX holds the X and VectorY the Y of each vertex, so these are the
                            ' first and last vertices of the open piece.
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_Topologia, prefi & "Tramo abierto" & enPlanta & " DESDE X=" & VectorX(0) & " Y=" & VectorY(0) & " HASTA X=" & VectorX(numPuntos - 1) & " Y=" & VectorY(numPuntos - 1), Ruta & fileEn)
                            i1 = i1 + 1
                        End If
                    Loop
                End If

                If K1 = 0 Then
                    ' This runs on floor 0 even with topology off, in which case vr1 is Nothing.
                    ' HayPasillos writes its own message.
                    If HayPasillos(vr1, sw, prefi) Then
                        ' Se ha enviado ya el mensaje.
                    End If
                End If

                ' Comprobamos los centroides y las superficies
                If dtCenUsos.Rows.Count = 0 Then
                    ' This test sits inside the floor loop, so an empty centroid table is reported
                    ' once for each floor pass.
                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_CentroideNoExiste, prefi & "No hay ningun centroide", Ruta & fileEn)
                End If
                ColSFT = New CatObjects.Strings
                ColSFT.Clear()
                maxAltSobre = 0
                maxAltBajo = 0
                maxAltSobreMax = 0
                supSobre = 0
                supBajo = 0
                ' Ordenamos el DataTable
                dtCenUsos = Accesorios.OrdenaDataTable(dtCenUsos, "PLANTA")

                For Each dr2 In dtCenUsos.Rows
                    False1 = False
                    If dr2.Item("PLANTA") = K1 Then
                        False1 = True
                        ' Guardamos los usos (centroides) que hemos encontrado
                        CodigoUso = UCase(Trim(dr2.Item("USO")))
                        CodigoUso = GetFirstWord(CodigoUso, ".", True)   ' Esto (y sólo esto) hay que computarlo
                        ' ColSFT receives this floor's DXF use codes under the same exclusions as
                        ' the .ASC list, so the two counts can be compared.
                        If Not Left(CodigoUso, 3) = "PTO" And Not CodigoUso = "HUE" _
                        And Not Left(CodigoUso, 3) = "TZA" _
                        And Not Left(CodigoUso, 3) = "POR" And Not Left(CodigoUso, 3) = "SOP" _
                        And Not Left(CodigoUso, 3) = "YSP" Then
                            ColSFT.Add(CodigoUso)
                        End If
                        ' Heights are parsed only on floor 0 and only for codes that are not
                        ' subparcels. A code starting with "." is first expanded by
                        ' AlturasCU1Maclada with a suffix from the reference, and the raw code is
                        ' used if that returns empty.
                        If K1 = 0 And Not LibCatastro.CodigoEsSubparcela(dr2.Item("USO")) Then
                            ' Si es una subparcela, no se verifica nada
                            CodigoAlturas = dr2.Item("USO")
                            If (Left(CodigoAlturas, 1)) = "." Then
                                ' The suffix is the last 5 characters of CU11_2 for non-urban
                                ' references. For urban ones it is the last 3 characters of CU11_1
                                ' when CU11_2 starts with "00" and is not all zeros, and the last
                                ' 2 characters otherwise.
                                If Not LibCatastro.esUrbana(CU11_1, CU11_2) Then
                                    sufijoRef = Right(CU11_2, 5)
                                Else
                                    If Left(CU11_2, 2) = "00" And CU11_2 <> "0000000" Then
                                        sufijoRef = Right(CU11_1, 3)
                                    Else
                                        sufijoRef = Right(CU11_1, 2)
                                    End If
                                End If

                                CodigoAlturas = LibCatastro.AlturasCU1Maclada(CodigoAlturas, sufijoRef)
                                If CodigoAlturas = "" Then CodigoAlturas = dr2.Item("Uso")

                            End If

                            ' AlturasCU1 returns the heights above and below ground and the
                            ' maximum above ground. The per-floor maxima keep the largest value of
                            ' each, and a failed parse is logged unless the use is "?".
                            If LibCatastro.AlturasCU1((CodigoAlturas), altSobre, altBajo, 0, altSobreMax) Then
                                If altSobreMax > maxAltSobreMax Then
                                    maxAltSobreMax = altSobreMax
                                End If
                                If altSobre > maxAltSobre Then
                                    maxAltSobre = altSobre
                                End If
                                If altBajo > maxAltBajo Then
                                    maxAltBajo = altBajo
                                End If

                                ' The altSobre and altBajo values from AlturasCU1 are weighted by the
                                ' centroid's surface. Example: altSobre 3, altBajo 1 and a surface of 100
                                ' add 300 and 100, so SupAcum becomes 400 on plant 0.
                                supSobre = supSobre + altSobre * MiVal(dr2.Item("Superficie"))
                                supBajo = supBajo + altBajo * MiVal(dr2.Item("Superficie"))

                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_Informacion, prefi & " - " & CodigoAlturas & " = " & altSobre * MiVal(dr2.Item("Superficie")), Ruta & fileEn)
                            Else
                                If dr2.Item("Uso").ToString <> "?" Then
                                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_AlturasCU1, prefi & "Código de alturas incorrecto: " & dr2.Item("Uso").ToString, Ruta & fileEn)
                                End If
                            End If
                        End If
                    End If
                Next

                If K1 = 0 Then
                    ' SupAcum is set only from floor 0, as the height-weighted surface total; it
                    ' is compared with the declared total CU15 after the loop.
                    SupAcum = supSobre + supBajo
                End If

                If Not soloEsenciales Then
                    ' Comprobamos los números de local
                    For Each dr3 In dtCen.Rows
                        ' Local numbers are the AL texts of this floor, and each one must be
                        ' numeric on its own.
                        If dr3.Item("PLANTA") = K1 Then
                            If dr3.Item("TIPO") = "AL" Then
                                If Not IsNumeric(CStr(dr3.Item("TEXTO"))) Then
                                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_CodigoLocalesNoNumerico, prefi & "Número de local no es numérico: " & dr3.Item("TEXTO") & enPlanta, Ruta & fileEn)
                                End If
                            End If
                        End If
                    Next
                End If

                ' Comparamos los usos declarados por planta con los del DXF
                If K1 <> 0 And Not errStrct Then
                    ' Only the counts are compared, not the codes themselves. On a mismatch both
                    ' lists are written to the log, so the difference can be read there.
                    If TablaUsosOKPlanta(K1).Count <> ColSFT.Count Then
                        If TablaUsosOKPlanta(K1).Count = 1 Then
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_UsoIncorrecto, prefi & "Hay un uso declarado en el .ASC, frente a " & ColSFT.Count & " contados en el DXF," & enPlanta, Ruta & fileEn)
                        Else
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_UsoIncorrecto, prefi & "Hay " & TablaUsosOKPlanta(K1).Count & " usos declarados en el .ASC, frente a " & ColSFT.Count & " contados en el DXF," & enPlanta, Ruta & fileEn)
                        End If
                        sUsos = ""
                        For J = 0 To TablaUsosOKPlanta(K1).Count - 1
                            If Not sUsos = "" Then sUsos = sUsos & ", "
                            sUsos = sUsos & TablaUsosOKPlanta(K1).Item(J)
                        Next
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_Informacion, prefi & "Lista de usos en ASC =" & sUsos, Ruta & fileEn)
                        sUsos = ""
                        For J = 0 To ColSFT.Count - 1
                            If Not sUsos = "" Then sUsos = sUsos & ", "
                            sUsos = sUsos & ColSFT.Item(J)
                        Next
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_Informacion, prefi & "Lista de usos en DXF =" & sUsos, Ruta & fileEn)
                    End If
                End If

                ' Allows a difference of one. Example: 5 real floors in the .ASC against maxAltSobreMax 3
                ' + maxAltBajo 1 gives 1, which is not logged; with 6 real floors the result is 2,
                ' which is logged. This only runs on plant 0.
                If Math.Abs(NumeroPlantasReales - maxAltSobreMax - maxAltBajo) > 1 And K1 = 0 Then
                    ' The height mismatch is not reported in general-plan-only mode, since the
                    ' floor blocks it relies on are not checked there.
                    If SoloPlantaGeneral = False Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_NumPlantasError, prefi & "No hay coincidencia de alturas: Se encontraron " & (maxAltSobreMax + maxAltBajo) & " alturas en Planta General del .Dxf y " & NumeroPlantasReales & " , por contra, en el .Asc", Ruta & fileEn)
                    End If
                End If

                If ComprobarTopologia = True Then
                    If K1 = 0 Then
                        ' This listing needs topology on, because vr1 must exist, and it runs only
                        ' on floor 0.
                        If vr1 Is Nothing Then
                            GenLog(sw, validarFXCU1.ListaDeErrores.ER_Topologia, prefi & "Error de Topología: La Planta General no existe o no está cerrada", "")
                        End If

                        For Each dr In dtCenUsos.Rows
                            ' Centroids whose use starts with "?" and subparcels are skipped. Only
                            ' floor 0 centroids inside the outline, with a parseable height code
                            ' and a surface above 10, add their heights.
                            If Left(Trim(CStr(dr.Item("USO"))), 1) <> "?" And Not LibCatastro.CodigoEsSubparcela(dr.Item("USO")) Then 'Excluimos las subparcelas
                                ptc12 = New CatObjects.Point
                                ptc12.X = dr.Item("X")
                                ptc12.Y = dr.Item("Y")
                                If Not vr1 Is Nothing Then
                                    If vr1.IsPointIn(ptc12) = True Then
                                        If LibCatastro.AlturasCU1(CStr(dr.Item("USO")), altSobre, altBajo, 0, altSobreMax) And (dr.Item("Planta") = 0) Then
                                            'VAMOS A POR LA PLANTA GENERAL
                                            If dr.Item("SUPERFICIE") > 10 Then
                                                ' Adding 0.0001 before CLng avoids
                                                ' round-half-to-even. For example, 2.5 alone rounds
                                                ' to 2, while 2.5001 rounds to 3. Zero heights are
                                                ' not added.
                                                If Not altSobreMax = 0 Then aAlturas.Add(CStr(CLng(altSobreMax + 0.0001)))
                                                If Not altBajo = 0 Then listaAlturas.Add(CStr(CLng(altBajo + 0.0001)))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        If SoloPlantaGeneral = False Then
                            ' The test counts the list entries, one per qualifying centroid,
                            ' against the floor blocks read. Only then is the listing of the
                            ' expected floors built.
                            If (aAlturas.Count + listaAlturas.Count) > PlantasLeidas Then
                                ReDim OrdenaPA(aAlturas.Count)
                                ReDim OrdenaPB(listaAlturas.Count)
                                For iAlt = 0 To aAlturas.Count - 1
                                    ' Both arrays are filled from index 1, leaving slot 0 unused,
                                    ' and QuickSortArray sorts the range from 1 to the entry
                                    ' count.
                                    OrdenaPA(iAlt + 1) = CLng(aAlturas.Item(iAlt))
                                Next
                                For iAlt = 0 To listaAlturas.Count - 1
                                    OrdenaPB(iAlt + 1) = CLng(listaAlturas.Item(iAlt))
                                Next

                                MatLib.QuickSortArray(OrdenaPA, 1, aAlturas.Count)
                                MatLib.QuickSortArray(OrdenaPB, 1, listaAlturas.Count)
                                LtAltu1 = ""
                                Intervl = 1
                                ' Heights above ground become floor numbers one lower, and gaps
                                ' become ranges. For example, {1, 2, 4} gives "0, 1, 2 a 3, ",
                                ' since Intervl tracks the next expected height.
                                For iAlt = 1 To aAlturas.Count
                                    Valor = OrdenaPA(iAlt)

                                    If Valor = Intervl Then
                                        LtAltu1 = LtAltu1 & CStr(Valor - 1) & ", "
                                    Else
                                        LtAltu1 = LtAltu1 & CStr(Intervl - 1) & " a " & CStr(Valor - 1) & ", "
                                    End If
                                    Intervl = Valor + 1
                                Next
                                LtAltu2 = ""
                                Intervl = -1
                                ' Heights below ground are negated and prepended, so {1, 2} gives
                                ' "-2, -1, ". Joined with the example above, after the trailing ",
                                ' " is removed, LtAltu is "-2, -1, 0, 1, 2 a 3".
                                For iAlt = 1 To listaAlturas.Count
                                    ValorB = -OrdenaPB(iAlt)

                                    If ValorB = Intervl Then
                                        LtAltu2 = CStr(ValorB) & ", " & LtAltu2
                                    Else
                                        LtAltu2 = CStr(Intervl) & " a " & CStr(ValorB) & ", " & LtAltu2
                                    End If
                                    Intervl = ValorB - 1
                                Next

                                LtAltu = LtAltu2 & LtAltu1
                                If Len(LtAltu) > 2 Then LtAltu = Left(LtAltu, Len(LtAltu) - 2)
                                GenLog(sw, validarFXCU1.ListaDeErrores.ER_AlturasCU1, prefi & "Faltan plantas significativas. Hay " & PlantasLeidas & " y según la planta general debe haber " & LtAltu & ".", Ruta & fileEn)

                            End If

                        End If

                    End If

                End If

                ' Comprobamos textos de puerta
                ColSFT = New CatObjects.Strings
                ' ColSFT is reused here as a fresh list for the door-letter check. The scan goes
                ' through dtCen in X order, and OK counts the AU texts that fail the check.
                OK = 0
                listSinLet = ""
                For Each dr2 In dtCen.Rows
                    If dr2.Item("PLANTA") = K1 Then
                        ' The first TO or TL text of this floor, or the first AU text containing
                        ' ".", ends the whole scan, so texts after it are never counted.
                        If dr2.Item("TIPO") = "TO" Or dr2.Item("TIPO") = "TL" Then Exit For
                        ' Chequeamos: texto libre y subparcela para lanzar (o no) el error
                        If dr2.Item("TIPO") = "AU" Then
                            If InStr(1, CStr(dr2.Item("TEXTO")), ".", General.CompareMethod.Binary) <> 0 Then Exit For
                            ' A text is counted only when ColSFT.Add returns False for it. TZA,
                            ' POR and PTO texts are never counted.
                            If Not ColSFT.Add(CStr(dr2.Item("TEXTO"))) Then
                                If dr2.Item("TEXTO") <> "TZA" _
                                    And dr2.Item("TEXTO") <> "POR" _
                                    And dr2.Item("TEXTO") <> "PTO" Then
                                    OK = OK + 1
                                    listSinLet = listSinLet & dr2.Item("TEXTO") & ", "
                                End If
                            End If
                        End If
                    End If

                Next

                ' Only five or more such texts are reported, and the message lists all of them.
                If (OK > 4) Then
                    If Not soloEsenciales Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_TextoLibreNoExiste, prefi & "Falta letra de puerta para usos: " & listSinLet & enPlanta, Ruta & fileEn)
                    End If
                End If

                ' Nos salimos ya si existe el check de sólo
                ' planta general, pues de lo contrario darían
                ' un montón de fallos en plantas incompletas.
                If SoloPlantaGeneral = True Then Exit For

            Next

            ' The parcel area is coldif(1), the first outline polygon, rounded to a whole number,
            ' or 0 when no outline closed. The tolerance is the mean of the two areas divided by
            ' 1000, plus 1. For example, 1000 against 998 gives max_discr CInt(1.999) = 2 and
            ' discr 2, which passes.
            If ComprobarTopologia = True Then
                'comparacion de superficies DXF/ASC
                If coldif.Count > 0 Then SupDXFParcela = coldif(1).area
                superf_dxf = CInt(MiVal(CU12))
                max_discr = CInt((superf_dxf + SupDXFParcela) / 2 / 1000 + 1)
                discr = Math.Abs(superf_dxf - SupDXFParcela)
                If discr > max_discr Then
                    GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperficieASCYDXF, prefi & "La superficie de la parcela del ASC: " & superf_dxf & " no es igual a la superficie del DXF: " & SupDXFParcela & ".", Ruta & fileEn)
                End If
            End If

            ' Val reads only "." as the decimal separator, so a comma would cut the value at the
            ' integer part.
            CU15 = CU15.Replace(",", ".")

            ' m2 is the rounded difference, so differences below 0.5 skip the check. For example,
            ' 400.3 against 400 gives m2 0. m1 is the larger of the two values and is the base for
            ' the tolerance.
            m2 = CInt(Math.Abs(Val(CU15) - SupAcum))
            If m2 > 0.0# Then
                Dim m1 As Double
                If Val(CU15) > SupAcum Then
                    ' Uso la maxima
                    m1 = Val(CU15)
                Else
                    m1 = SupAcum
                End If
                ' ahora comparamos con m1 y m2 el porcentaje
                If m2 >= m1 * tolSuperficies Then
                    ' Half of the floor 0 TZA, POR and SOP surfaces widens only the upper limit.
                    ' For example, SupAcum 400 with 40 of such surfaces lets CU15 reach 420 plus
                    ' the m1 tolerance.
                    Dim mitadSupTzaPorSop As Double = 0
                    For Each drPG As DataRow In dtCenUsos.Rows
                        If drPG.Item("PLANTA") = 0 Then
                            Dim UsoPG As String = UCase(Trim(drPG.Item("USO")))
                            UsoPG = GetFirstWord(UsoPG, ".", True)
                            If Left(UsoPG, 3) = "TZA" _
                                Or Left(UsoPG, 3) = "POR" _
                                Or Left(UsoPG, 3) = "SOP" Then
                                mitadSupTzaPorSop = mitadSupTzaPorSop + drPG.Item("SUPERFICIE") / 2.0
                            End If
                        End If
                    Next
                    ' The declared total may be below SupAcum by at most m1 · tolSuperficies, and
                    ' above it by that amount plus the half surfaces summed above.
                    If Val(CU15) < (SupAcum - m1 * tolSuperficies) Or _
                        Val(CU15) > (SupAcum + mitadSupTzaPorSop + m1 * tolSuperficies) Then
                        GenLog(sw, validarFXCU1.ListaDeErrores.ER_SuperConstruNOconcuerda, prefi & "La superficie construida del ASC: " & CU15 & " no es igual a la superficie del DXF: " & SupAcum & ". La diferencia supera la tolerancia del " & (tolSuperficies * 100) & "%", Ruta & fileEn)
                    End If
                End If
            End If
            ' The KML is written whatever the validation found.
            If generarKML = True Then libFXCU1.generarKML(Ruta & fileEn, False, "KML")

            ' Comprobamos si todos nuestros puntos están en una coordenada coherente
            If e < 3000000 Then
                ' Each bound of the coordinate box is checked on its own against fixed limits. The
                ' checks only log and run after all geometry work.
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_GEOrreferencia, prefi & "FXCU1 sin georreferenciar. Y mínima = " & e, Ruta & fileEn)
            End If
            If d < -1000 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_Coordenadas, prefi & "Coordenada de 'X' extraña = " & d, Ruta & fileEn)
            End If
            If f > 900000 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_Coordenadas, prefi & "Coordenada de 'X' extraña = " & f, Ruta & fileEn)
            End If
            If e < -1000 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_Coordenadas, prefi & "Coordenada de 'Y' extraña = " & e, Ruta & fileEn)
            End If
            If g > 4900000 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_Coordenadas, prefi & "Coordenada de 'Y' extraña = " & g, Ruta & fileEn)
            End If
            ' A spread above 10000 on either axis is reported separately from the bounds.
            If g - e > 10000 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_Coordenadas, prefi & "Diferencia en coordenadas 'Y' demasiado grande = " & (g - e), Ruta & fileEn)
            End If
            If f - d > 10000 Then
                GenLog(sw, validarFXCU1.ListaDeErrores.ER_Coordenadas, prefi & "Diferencia en coordenadas 'X' demasiado grande = " & (f - d), Ruta & fileEn)
            End If

        Catch ex As System.Exception
            ' Any exception, including an index past the 50 floor slots or a Nothing difference,
            ' ends the validation here. It is logged with the file prefix, and whichever stream is
            ' still set is closed.
            GenLog(sw, validarFXCU1.ListaDeErrores.ER_DePrograma, prefi & "Error de programa: Módulo ValidarFXCU1 " & ex.Message, Ruta & fileEn)
            If Not sa Is Nothing Then sa.Close()
            If Not sr Is Nothing Then sr.Close()

        End Try
    End Sub

End Class
