' Builds query text for Oracle cadastral tables, computes phonetic name keys, and shows picker
' dialogs for delegation, municipality and map. Most table names are the connector prefix, a table
' stem and a host suffix. A host of "?" is resolved through ConsultaAlfa.NombreHost.
' QueryUrbanistica, QueryTramo and QueryZonValor each keep their last key and result in module
' fields and return that result when the key repeats. Before 2005, QueryUrbanistica runs the query
' that QueryTramo builds, and QueryTramo in turn runs QueryUnidad_Const. Fonetizar asks a database
' procedure first and falls back to Fonetico, which depends on the private Translate, Replace,
' Rpad and Least helpers.
Imports ValidaCU1.Oracle.DataAccess.Client

Module modSigeca

    ''' <summary>
    ''' Turns a one-letter table type into three ByRef outputs: the table family suffix, the
    ''' delegation whose tables are read, and the catastro type flag. Most letters keep the caller's
    ''' delegation, while E, X and Z replace it with a fixed number. On success CodigoError and
    ''' Motivo are not written. An unknown letter leaves all three outputs untouched and fills only
    ''' CodigoError (S013) and Motivo, so callers must check CodigoError before using the outputs.
    ''' </summary>
    Public Sub EvaluaTipoTablas(ByVal Delegacion As Integer, ByVal TipoTablaAlfa As String, _
                            ByRef TipoTablas As String, ByRef DelegacionTablas As Integer, _
                            ByRef TipoCatastro As String, ByRef CodigoError As String, _
                            ByRef Motivo As String)
        Try

            Select Case TipoTablaAlfa
                Case Tipo_Catastro.A_Tablas_definitivas '"A"
                    TipoTablas = Tipos_tablas.Tabla_DEFinitivas
                    DelegacionTablas = Delegacion
                    TipoCatastro = ""

                Case Tipo_Catastro.C_Tablas_Fin '"C"
                    TipoTablas = Tipos_tablas.Tabla_FIN
                    DelegacionTablas = Delegacion
                    TipoCatastro = ""

                ' D has no named constant but produces exactly the same outputs as A.
                Case "D"
                    TipoTablas = Tipos_tablas.Tabla_DEFinitivas
                    DelegacionTablas = Delegacion
                    TipoCatastro = ""

                Case Tipo_Catastro.R_Tablas_Revision '"R"
                    TipoTablas = Tipos_tablas.Tabla_SIMrevision
                    DelegacionTablas = Delegacion
                    TipoCatastro = ""

                ' P has no named constant and produces the same outputs as R.
                Case "P"
                    TipoTablas = Tipos_tablas.Tabla_SIMrevision
                    DelegacionTablas = Delegacion
                    TipoCatastro = ""

                ' S is the only letter that selects the USU tables and the only one that sets
                ' TipoCatastro to a non-empty value.
                Case Tipo_Catastro.S_Tablas_Simulacion '"S"
                    TipoTablas = Tipos_tablas.Tabla_USUario
                    DelegacionTablas = Delegacion
                    TipoCatastro = "S"

                ' E, X and Z all read SIM tables, but the delegation they return is a fixed value
                ' rather than the one passed in.
                Case Tipo_Catastro.E_Catastro_externo '"E"
                    TipoTablas = Tipos_tablas.Tabla_SIMrevision
                    DelegacionTablas = 95
                    TipoCatastro = ""

                Case Tipo_Catastro.X_Catastro_Sauce '"X"
                    TipoTablas = Tipos_tablas.Tabla_SIMrevision
                    DelegacionTablas = 91
                    TipoCatastro = ""

                Case Tipo_Catastro.Z_Catastro_adicional '"Z"
                    TipoTablas = Tipos_tablas.Tabla_SIMrevision
                    DelegacionTablas = 99
                    TipoCatastro = ""

                ' Case Else writes only the error pair, so the three ByRef outputs keep whatever
                ' values the caller passed in.
                Case Else
                    Motivo = "Error de programa. Tipo tabla alfa no válido=" & TipoTablaAlfa
                    CodigoError = "S013"

            End Select
        Catch ex As Exception
            ' Outputs assigned before an exception keep their values; only the error pair is
            ' overwritten, with code -1.
            Motivo = ex.Message
            CodigoError = "-1"
        End Try
    End Sub

    ''' <summary>
    ''' Holds only constants and acts as a named group for the letters matched in EvaluaTipoTablas.
    ''' Not every accepted letter appears here (D and P are missing).
    ''' </summary>
    Public Structure Tipo_Catastro
        Public Const A_Tablas_definitivas As String = "A"
        Public Const R_Tablas_Revision As String = "R"
        Public Const S_Tablas_Simulacion As String = "S"
        Public Const E_Catastro_externo As String = "E"
        Public Const X_Catastro_Sauce As String = "X"
        Public Const Z_Catastro_adicional As String = "Z"
        Public Const C_Tablas_Fin As String = "C"
    End Structure

    ''' <summary>
    ''' These are the table family suffixes returned through TipoTablas. Tabla_FIN is the only value
    ''' that is not a three-letter code.
    ''' </summary>
    Public Structure Tipos_tablas
        Public Const Tabla_DEFinitivas As String = "DEF"
        Public Const Tabla_SIMrevision As String = "SIM"
        Public Const Tabla_USUario As String = "USU"
        Public Const Tabla_FIN As String = "AUXCAT"
    End Structure

    ''' <summary>
    ''' Returns the phonetic key of a full name. The database procedure Fonetizar is preferred. The
    ''' local Fonetico is used when there is no alfa connection, when the call reports failure, or
    ''' when the procedure returns an empty value. An exception anywhere returns an empty string,
    ''' not the local key, so callers see "" only on error.
    ''' </summary>
    Public Function Fonetizar(ByVal Apenom As String) As String
        Try
            ' This is a one-slot output array; EjecutaProcedimientoOracleNet writes the
            ' procedure's single result into Valores(0).
            Dim Valores(0) As String
            If G_Paquete.ODBCAlfaConnector IsNot Nothing Then
                If Not EjecutaProcedimientoOracleNet(G_Paquete.ODBCAlfaConnector, "Fonetizar", 1, 1, Valores, Apenom) Then
                    Return Fonetico(Apenom)
                End If
                If Valores(0) = "" Then
                    Return Fonetico(Apenom)
                Else
                    Return Valores(0)
                End If
            Else
                Return Fonetico(Apenom)
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Builds an 11-character key: five characters from each of the first two words and one from
    ''' the third, after cleanup, abbreviation expansion and letter folding. With ViasIne set,
    ''' folding, padding and truncation are skipped, and the raw words (each up to 30 characters)
    ''' are joined directly. Example: "Garcia Lopez, Juan" gives GARCI + LOPEC + G = "GARCILOPECG".
    ''' An empty name gives eleven spaces.
    ''' </summary>
    Public Function Fonetico(ByVal Apenom As String, Optional ByVal ViasIne As Boolean = False) As String
        Dim Columna As Integer = 0
        Dim Caracter As Integer = 0
        Dim ApeNoFon As String
        Dim i As Integer
        Dim Espacio1 As Integer = 0
        Dim Espacio2 As Integer = 0
        ' Translate runs before UCase, so both ñ and Ñ become '/'. The character filter below also
        ' keeps '/' as it is.
        ApeNoFon = UCase(Translate(Apenom, "ñÑ", "//"))
        ' The surrounding spaces let the space-bounded particle and suffix patterns below match at
        ' the very start or end of the name.
        ApeNoFon = " " & ApeNoFon & " "
        ' Commas become spaces, so "LOPEZ,JUAN" splits into two words.
        ApeNoFon = Replace(ApeNoFon, ",", " ")

        ' LL is folded to Y here; the letter translation at the end then turns Y into I.
        ApeNoFon = Replace(ApeNoFon, "LL", "Y")

        ' Each pattern consumes its bounding spaces and puts back one. Successive different
        ' particles therefore all go: " GARCIA DE LA TORRE " becomes " GARCIA LA TORRE " and then
        ' " GARCIA TORRE ".
        ApeNoFon = Replace(ApeNoFon, " DE ", " ")
        ApeNoFon = Replace(ApeNoFon, " LA ", " ")
        ApeNoFon = Replace(ApeNoFon, " DEL ", " ")
        ApeNoFon = Replace(ApeNoFon, " Y ", " ")
        ApeNoFon = Replace(ApeNoFon, " EL ", " ")

        ' Company-form suffixes are removed in their dotted, spaced and compact spellings. The
        ' dotted forms must come before the dot-to-space step below, or they would no longer
        ' match.
        ApeNoFon = Replace(ApeNoFon, " S.A. ", " ")
        ApeNoFon = Replace(ApeNoFon, " S A ", " ")
        ApeNoFon = Replace(ApeNoFon, " S. A. ", " ")
        ApeNoFon = Replace(ApeNoFon, " S.L. ", " ")
        ApeNoFon = Replace(ApeNoFon, " S L ", " ")
        ApeNoFon = Replace(ApeNoFon, " SA ", " ")
        ApeNoFon = Replace(ApeNoFon, " SC ", " ")
        ApeNoFon = Replace(ApeNoFon, " SL ", " ")
        ApeNoFon = Replace(ApeNoFon, " SRC ", " ")
        ApeNoFon = Replace(ApeNoFon, " CB ", " ")
        ApeNoFon = Replace(ApeNoFon, " I ", " ")
        ApeNoFon = Replace(ApeNoFon, " CIA ", " ")
        ' Dots still left after the suffix removal become word separators.
        ApeNoFon = Replace(ApeNoFon, ".", " ")
        ' Collapses the pairs of spaces created by the removals above, so a single space separates
        ' words in the split below.
        ApeNoFon = Replace(ApeNoFon, "  ", " ")

        ' Removes the padding added earlier, so the first word starts at the first character.
        ApeNoFon = LTrim(RTrim(ApeNoFon))


        Dim ApeNoFonsintraduccir As String
        Dim NumCaracteres As Integer
        Dim TmpCaracter As String
        Dim Ape1NoFon As String
        Dim Ape2NoFon As String
        Dim NomNoFon As String
        Dim EsAlfa As Integer
        NumCaracteres = Len(ApeNoFon)

        ApeNoFonsintraduccir = ""
        ' Every character other than a space, A-Z or 0-9 becomes '/'. Accented letters and
        ' punctuation therefore count as one placeholder character and keep word lengths intact.
        For i = 1 To NumCaracteres
            TmpCaracter = SubStr(ApeNoFon, i, 1)
            EsAlfa = Asc(TmpCaracter)
            If TmpCaracter <> " " And Not (EsAlfa >= 65 And EsAlfa <= 90) And Not (EsAlfa >= 48 And EsAlfa <= 57) Then
                TmpCaracter = "/"
            End If
            ApeNoFonsintraduccir = ApeNoFonsintraduccir & TmpCaracter
        Next i
        ' The trailing space ensures every word, including the last, is followed by a space for
        ' the InStr searches below.
        ApeNoFon = ApeNoFonsintraduccir & " "

        Columna = 1
        Espacio2 = InStr(Columna, ApeNoFon, " ", General.CompareMethod.Binary)
        ' If the text begins with a space, which is the case for empty input because only the
        ' appended space remains, then Espacio2 equals Columna and all three words are set empty.
        If Espacio2 > Columna Then
            ' Each word is cut to at most 30 characters. Least picks the smaller of the word
            ' length and 30.
            Ape1NoFon = SubStr(ApeNoFon, Columna, Least(Espacio2 - Columna, 30))
        Else
            Ape1NoFon = ""
            Ape2NoFon = ""
            NomNoFon = ""
            GoTo Fin
        End If

        ' Only an exact match of the whole first word is expanded. For example, "FDEZ" becomes
        ' "FERNANDEZ" before folding, so abbreviated and full surnames produce the same key.
        If Ape1NoFon = "ALREZ" Then
            Ape1NoFon = "ALVAREZ"
        ElseIf Ape1NoFon = "DGUEZ" Then
            Ape1NoFon = "DOMINGUEZ"
        ElseIf Ape1NoFon = "FDEZ" Then
            Ape1NoFon = "FERNANDEZ"
        ElseIf Ape1NoFon = "GNEZ" Then
            Ape1NoFon = "GIMENEZ"
        ElseIf Ape1NoFon = "GLEZ" Then
            Ape1NoFon = "GONZALEZ"
        ElseIf Ape1NoFon = "GRREZ" Then
            Ape1NoFon = "GUTIERREZ"
        ElseIf Ape1NoFon = "HDEZ" Then
            Ape1NoFon = "HERNANDEZ"
        ElseIf Ape1NoFon = "JMEZ" Then
            Ape1NoFon = "JIMENEZ"
        ElseIf Ape1NoFon = "MNEZ" Then
            Ape1NoFon = "MARTINEZ"
        ElseIf Ape1NoFon = "MTNEZ" Then
            Ape1NoFon = "MARTINEZ"
        ElseIf Ape1NoFon = "MDEZ" Then
            Ape1NoFon = "MENENDEZ"
        ElseIf Ape1NoFon = "RREZ" Then
            Ape1NoFon = "RAMIREZ"
        ElseIf Ape1NoFon = "RGUEZ" Then
            Ape1NoFon = "RODRIGUEZ"
        ElseIf Ape1NoFon = "SCHEZ" Then
            Ape1NoFon = "SANCHEZ"
        ElseIf Ape1NoFon = "VQUEZ" Then
            Ape1NoFon = "VAZQUEZ"
        End If

        ' The second word starts just after the space that ended the first.
        Columna = Espacio2 + 1
        Espacio2 = InStr(Columna, ApeNoFon, " ", General.CompareMethod.Binary)
        ' A missing second word leaves the second surname and the name empty; they later become
        ' padding spaces in the key.
        If Espacio2 > Columna Then
            Ape2NoFon = SubStr(ApeNoFon, Columna, Least(Espacio2 - Columna, 30))
        Else
            Ape2NoFon = ""
            NomNoFon = ""
            GoTo Fin
        End If

        ' The same abbreviation table is applied to the second word. The third word, the given
        ' name, is never expanded.
        If Ape2NoFon = "ALREZ" Then
            Ape2NoFon = "ALVAREZ"
        ElseIf Ape2NoFon = "DGUEZ" Then
            Ape2NoFon = "DOMINGUEZ"
        ElseIf Ape2NoFon = "FDEZ" Then
            Ape2NoFon = "FERNANDEZ"
        ElseIf Ape2NoFon = "GNEZ" Then
            Ape2NoFon = "GIMENEZ"
        ElseIf Ape2NoFon = "GLEZ" Then
            Ape2NoFon = "GONZALEZ"
        ElseIf Ape2NoFon = "GRREZ" Then
            Ape2NoFon = "GUTIERREZ"
        ElseIf Ape2NoFon = "HDEZ" Then
            Ape2NoFon = "HERNANDEZ"
        ElseIf Ape2NoFon = "JMEZ" Then
            Ape2NoFon = "JIMENEZ"
        ElseIf Ape2NoFon = "MNEZ" Then
            Ape2NoFon = "MARTINEZ"
        ElseIf Ape2NoFon = "MTNEZ" Then
            Ape2NoFon = "MARTINEZ"
        ElseIf Ape2NoFon = "MDEZ" Then
            Ape2NoFon = "MENENDEZ"
        ElseIf Ape2NoFon = "RREZ" Then
            Ape2NoFon = "RAMIREZ"
        ElseIf Ape2NoFon = "RGUEZ" Then
            Ape2NoFon = "RODRIGUEZ"
        ElseIf Ape2NoFon = "SCHEZ" Then
            Ape2NoFon = "SANCHEZ"
        ElseIf Ape2NoFon = "VQUEZ" Then
            Ape2NoFon = "VAZQUEZ"
        End If

        Columna = Espacio2 + 1
        Espacio2 = InStr(Columna, ApeNoFon, " ", General.CompareMethod.Binary)
        ' Only the third word is taken as the name; any further words are ignored.
        If Espacio2 > Columna Then
            NomNoFon = SubStr(ApeNoFon, Columna, Least(Espacio2 - Columna, 30))
        Else
            NomNoFon = ""
        End If

Fin:
        If Not ViasIne Then
            ' Translate folds letters: H is dropped, J becomes G, K, Q, S, X and Z become C, M
            ' becomes N, V and W become B, and Y becomes I. Spaces, including the one that
            ' replaced H, are then removed, and Rpad brings short words up to five characters.
            ' Example: LOPEZ becomes LOPEC; JOSE becomes GOCE.
            Ape1NoFon = Rpad(Replace(Translate(Ape1NoFon, "HJKMQSVWXYZ", " GCNCCBBCIC"), " ", ""), 5, " ")
            Ape2NoFon = Rpad(Replace(Translate(Ape2NoFon, "HJKMQSVWXYZ", " GCNCCBBCIC"), " ", ""), 5, " ")
            ' The name is padded to one character, so a missing name still adds one space and the
            ' key stays 11 long.
            NomNoFon = Rpad(Replace(Translate(NomNoFon, "HJKMQSVWXYZ", " GCNCCBBCIC"), " ", ""), 1, " ")

            ' Longer words are cut here. For example, GARCIA (six letters) contributes GARCI.
            Return SubStr(Ape1NoFon, 1, 5) & _
                   SubStr(Ape2NoFon, 1, 5) & _
                   SubStr(NomNoFon, 1, 1)
        Else
            Return Ape1NoFon & Ape2NoFon & NomNoFon
        End If

    End Function


    ''' <summary>
    ''' Maps characters in the style of SQL TRANSLATE. Each character of Cadena found in CharOrigen
    ''' is replaced by the character at the same position in CharFin; other characters pass through
    ''' unchanged. A match beyond CharFin's length maps to Mid's empty result and is dropped. For an
    ''' empty Cadena the loop never runs and the result is Nothing, which the VB string functions
    ''' used afterwards treat as empty.
    ''' </summary>
    Private Function Translate(ByVal Cadena As String, ByVal CharOrigen As String, _
                       ByVal CharFin As String) As String
        Dim i As Integer
        Dim TmpChar As String
        Dim TmpCharFin As Integer
        For i = 1 To Len(Cadena)
            TmpChar = Mid(Cadena, i, 1)
            ' The comparison is binary, so case matters. "ñ" and "Ñ" therefore need separate
            ' entries in CharOrigen.
            TmpCharFin = InStr(1, CharOrigen, TmpChar, General.CompareMethod.Binary)
            If TmpCharFin <> 0 Then
                Translate = Translate & Mid(CharFin, TmpCharFin, 1)
            Else
                Translate = Translate & TmpChar
            End If
        Next i
    End Function

    ''' <summary>
    ''' Inside this module every unqualified Replace call reaches this version rather than
    ''' Strings.Replace. It replaces every non-overlapping occurrence, scanning left to right with
    ''' case-sensitive matching, and returns Cadena itself when there is no match.
    ''' </summary>
    Private Function Replace(ByVal Cadena As String, ByVal CharOrigen As String, _
                             Optional ByVal CharFin As String = "") As String
        Dim TmpCar As Integer
        Dim RegInicio As Integer
        RegInicio = 1
        TmpCar = InStr(RegInicio, Cadena, CharOrigen, General.CompareMethod.Binary)
        If TmpCar = 0 Then
            Replace = Cadena
        Else
            ' The loop relies on Integer-to-Boolean conversion: an InStr result of 0 ends it.
            While TmpCar
                If TmpCar > RegInicio Then
                    ' Copies the text between the end of the previous match and the start of this
                    ' one.
                    Replace = Replace & Mid(Cadena, RegInicio, TmpCar - RegInicio)
                End If
                Replace = Replace & CharFin
                ' Scanning resumes after the whole match, so inserted text is never rescanned. For
                ' example, replacing "LL" with "Y" in "LLL" gives "YL".
                RegInicio = TmpCar + Len(CharOrigen)
                TmpCar = InStr(RegInicio, Cadena, CharOrigen, General.CompareMethod.Binary)
            End While
            ' Appends whatever follows the last match. When the match ends the string, RegInicio
            ' passes Len and nothing is added.
            If RegInicio <= Len(Cadena) Then
                Replace = Replace & Mid(Cadena, RegInicio, Len(Cadena) - RegInicio + 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Pads Cadena on the right up to Longitud. Only the first character of CharPad is used. A
    ''' string already at or above Longitud is returned unchanged, not truncated.
    ''' </summary>
    Private Function Rpad(ByVal Cadena As String, ByVal Longitud As Integer, _
                          ByVal CharPad As String) As String
        Dim StrPad As String
        StrPad = Cadena
        Dim CadNull As String
        CadNull = ""
        If Len(Cadena) < Longitud Then
            ' PadLeft on an empty string just produces Longitud minus Len(Cadena) copies of the
            ' pad character, which are then appended.
            StrPad = StrPad & CadNull.PadLeft(Longitud - Len(Cadena), CChar(CharPad))
        End If
        Return StrPad
    End Function

    ''' <summary>
    ''' Returns the smaller of two integers. When they are equal, Num2 is returned, which is the
    ''' same value.
    ''' </summary>
    Private Function Least(ByVal Num1 As Integer, ByVal Num2 As Integer) As Integer
        If Num1 < Num2 Then Return Num1 Else Return Num2
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal. Nothing becomes
    ''' an empty string instead of failing.
    ''' </summary>
    Private Function TextoSQL(ByVal Valor As String) As String
        If Valor Is Nothing Then Return ""
        Return Valor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Looks up BASE_LIQUIDABLE for one cargo of a parcel in a given revision year. The result is
    ''' an Object: -1 when no row matches or anything fails, otherwise the first row's column value
    ''' as stored, which may be DBNull.
    ''' </summary>
    Public Function BaseLiquidable(ByVal Delegacion As Integer, _
                            ByVal Municipio As Integer, _
                            ByVal Pcatastral1 As String, ByVal Pcatastral2 As String, _
                            ByVal Cargo As Integer, ByVal DC1 As String, ByVal DC2 As String, ByVal aa_rev As Integer, Optional ByVal FechaBusqueda As String = "") As Object
        Try
            ' The return value is set first, so -1 survives both an empty result and the swallowed
            ' exception.
            BaseLiquidable = -1
            Dim Instruccion As String
            Dim RegTemp As DataTable
            Dim nomtabla As String = G_Paquete.PrefijoODBCAlfaConnector & "inmueble_bl"
            Dim fecha As String = ""
            ' With a search date, the c-prefixed table is read instead, and a row counts when
            ' desde is at or before the date and desdeh is after it or null. The comparison is
            ' between string literals.
            If FechaBusqueda <> "" Then
                nomtabla = G_Paquete.PrefijoODBCAlfaConnector & "cinmueble_bl"
                fecha = " and a.desde <='" & TextoSQL(FechaBusqueda) & "' and (a.desdeh >'" & TextoSQL(FechaBusqueda) & "' or a.desdeh is null)"
            End If
            Instruccion = "select * from " & nomtabla & " a where delegacion =" & CStr(Delegacion) & _
                          " and municipio =" & CStr(Municipio) & _
                          " and pcatastral1 ='" & TextoSQL(Pcatastral1) & "' and pcatastral2='" & TextoSQL(Pcatastral2) & "'" & _
                          " and cargo =" & CStr(Cargo) & " and CARGO_DC1='" & TextoSQL(DC1) & "'" & _
                          " AND CARGO_DC2='" & TextoSQL(DC2) & "'" & _
                          " AND AAREV=" & aa_rev & fecha
            RegTemp = ejecutaQuery(Instruccion, G_Paquete.ODBCAlfaConnector, 0, False)
            ' If several rows match, only the first one returned is used.
            If RegTemp.Rows.Count > 0 Then
                BaseLiquidable = RegTemp.Rows(0)("BASE_LIQUIDABLE")
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>Devuelve el municipio homologado para las bases liquidables que cambiaron
    ''' de municipio como consecuencia de modificaciones volitivas</summary>
    Public Function Mun_Anterior(ByVal Delegacion As Integer, ByVal Municipio As Integer) As Integer
        ' Pairs not listed return 0, so callers can tell "no earlier municipality" apart from a
        ' real code. The listed pairs never overlap, so at most one If assigns a value.
        Mun_Anterior = 0
        If Delegacion = 4 And Municipio = 106 Then Mun_Anterior = 29
        If Delegacion = 18 And Municipio = 108 Then Mun_Anterior = 79
        If Delegacion = 18 And Municipio = 201 Then Mun_Anterior = 161
        If Delegacion = 18 And Municipio = 202 Then Mun_Anterior = 107
        If Delegacion = 29 And Municipio = 101 Then Mun_Anterior = 84
        If Delegacion = 29 And Municipio = 104 Then Mun_Anterior = 84
        If Delegacion = 10 And Municipio = 227 Then Mun_Anterior = 184
    End Function

    ''' <summary>
    ''' Builds, but does not run, a query that joins the host's tcalc, finca and poligono tables.
    ''' The finca row of the parcel supplies the polygon and calculation formula, the polygon row
    ''' supplies aanormas, and the matching tcalc rows are returned with the host name as a
    ''' NOMBREHOST column.
    ''' </summary>
    Public Function QueryFCalculo(ByVal Delegacion As Integer, _
                              ByVal Municipio As Integer, ByVal pCatastral1 As String, ByVal pCatastral2 As String, _
                              Optional ByVal host As String = "?") As String
        ' Any error, including one raised inside NombreHost, makes the function return
        ' String.Empty, so callers must treat an empty string as failure.
        On Error GoTo fin
        If host = "?" Then
            ' The "?" default means the host suffix is resolved from the delegation and
            ' municipality.
            host = ConsultaAlfa.NombreHost(Delegacion, Municipio)
        End If

        QueryFCalculo = _
                     "select a.*  , '" & host & "' as NOMBREHOST from " & G_Paquete.PrefijoODBCAlfaConnector & "tcalc" & host & " a, " _
                     & G_Paquete.PrefijoODBCAlfaConnector & "finca" & host & " b, " & G_Paquete.PrefijoODBCAlfaConnector & "poligono" & host & " c " _
                     & "where " _
                     & "b.delegacion = " & Delegacion _
                     & " and b.MUNICIPIO = " & Municipio & " and b.PCATASTRAL1 = '" & TextoSQL(pCatastral1) & "' and b.PCATASTRAL2 = '" & TextoSQL(pCatastral2) & "'" _
                     & " and b.delegacion = c.delegacion " _
                     & " and b.municipio = c.municipio and b.poligono = c.poligono " _
                     & " and  a.tcal_aanormas = c.aanormas and a.tcal_formula = b.calculo"
        Exit Function
fin:
        QueryFCalculo = String.Empty
    End Function

    ''' <summary>
    ''' Builds query text for the polygon rows of one ponencia year. PPonencia is compared as a
    ''' quoted string, and the host name is echoed as NOMBREHOST.
    ''' </summary>
    Public Function QueryPoligono(ByVal Delegacion As Integer, _
                                      ByVal Municipio As Integer, ByVal AAPonencia As Integer, _
                           ByVal PPonencia As String, Optional ByVal host As String = "?") As String
        On Error GoTo fin
        If host = "?" Then
            host = ConsultaAlfa.NombreHost(Delegacion, Municipio)
        End If

        QueryPoligono = "select a.*  , '" & host & "' as NOMBREHOST from " & G_Paquete.PrefijoODBCAlfaConnector & "poligono" & host & " a " _
                          & "where DELEGACION = " & Delegacion _
                        & " and MUNICIPIO = " & Municipio _
                        & " and AAPONENCIA = " & AAPonencia _
                        & " and POLIGONO = '" & TextoSQL(PPonencia) & "'"

        Exit Function
fin:
        QueryPoligono = String.Empty
    End Function

    ''' <summary>
    ''' This is a single-entry cache for QueryUrbanistica, holding the last key and its result. The
    ''' key leaves out AAPonencia and host, so a repeat call for the same parcel and Prefijo returns
    ''' the earlier text even if those two differ.
    ''' </summary>
    Private GlbDelex As Integer
    Private GlbMunex As Integer
    Private GlbPc1ex As String
    Private GlbPc2ex As String
    Private GlbPrefex As String
    Private GlbReturnex As String

    ''' <summary>
    ''' Builds a query for the urbanistica rows that apply to a parcel. For ponencia years before
    ''' 2005, the zone and year pairs come from the tramo rows matched by QueryTramo's query. From
    ''' 2005, the zones come from the parcel's soil rows, and the years are limited to those
    ''' CNTPONURB years that share the total year given by localAnhoPonenciaTotal. It returns an
    ''' empty string when no zone is found.
    ''' </summary>
    Public Function QueryUrbanistica(ByVal Delegacion As Integer, _
                                          ByVal Municipio As Integer, ByVal AAPonencia As Integer, _
                                          ByVal pCatastral1 As String, ByVal pCatastral2 As String, _
                                          Optional ByVal host As String = "?", _
                                          Optional ByVal Prefijo As String = "") As String
        On Error GoTo fin
        If Delegacion = GlbDelex And Municipio = GlbMunex And pCatastral1 = GlbPc1ex _
            And pCatastral2 = GlbPc2ex And Prefijo = GlbPrefex Then
            ' On a cache hit no query is run and NombreHost is not called.
            Return GlbReturnex
        End If
        If host = "?" Then
            host = ConsultaAlfa.NombreHost(Delegacion, Municipio)
        End If
        Dim i As Integer
        Dim Instruccion As String
        Dim RegTemp As New DataTable
        QueryUrbanistica = ""
        If AAPonencia < 2005 Then
            Instruccion = QueryTramo(Delegacion, Municipio, AAPonencia, pCatastral1, pCatastral2, host, Prefijo)
            ' An empty tramo query means QueryTramo found no sections or failed. The function
            ' exits empty here without storing anything in the cache.
            If Instruccion = "" Then Exit Function
            RegTemp = ejecutaQuery(Instruccion, G_Paquete.ODBCAlfaConnector, 0, False)
            With RegTemp
                For Each dr As DataRow In .Rows
                    If QueryUrbanistica <> "" Then QueryUrbanistica = QueryUrbanistica & " OR "
                    ' Each tramo row adds one pair, for example (ZONA_URBANISTICA='U1' and
                    ' AAPONENCIA=1990), and pairs are joined with OR.
                    QueryUrbanistica = QueryUrbanistica & "(ZONA_URBANISTICA='" & dr("Urbanistica") & "' and AAPONENCIA=" & dr("AAPonencia") & ")"
                Next
            End With
        Else
            ' From 2005 the zones come straight from the parcel's soil rows; tramo rows are not
            ' used on this branch.
            Instruccion = ConsultaAlfa.QuerySuelo(Delegacion, Municipio, pCatastral1, pCatastral2, host, Prefijo, "")
            RegTemp = ejecutaQuery(Instruccion, G_Paquete.ODBCAlfaConnector, 0, False)
            With RegTemp
                For Each dr As DataRow In .Rows
                    If QueryUrbanistica <> "" Then QueryUrbanistica = QueryUrbanistica & " OR "
                    QueryUrbanistica = QueryUrbanistica & "ZONA_URBANISTICA='" & dr("Zona_Urbanistica") & "'"
                Next
            End With
            If QueryUrbanistica <> "" Then
                ' Example: zones U1 and U2 with total year 2012 give (ZONA_URBANISTICA='U1' OR
                ' ZONA_URBANISTICA='U2') and AAPONENCIA IN (SELECT AAPONENCIA FROM CNTPONURB WHERE
                ' ... AND AA_PONTOT=2012). CNTPONURB is named without the connector prefix.
                QueryUrbanistica = "(" & QueryUrbanistica & ")" _
                                    & " and AAPONENCIA IN " _
                                    & "(" _
                                    & "SELECT AAPONENCIA FROM CNTPONURB WHERE " _
                                    & "DELEGACION=" & Delegacion & " " _
                                    & "AND MUNICIPIO=" & Municipio & " " _
                                    & "AND AA_PONTOT=" & localAnhoPonenciaTotal(Delegacion, Municipio, AAPonencia) & _
                                    ")"
            End If
        End If
        If QueryUrbanistica <> "" Then
            ' The condition list is wrapped in parentheses so its ORs bind inside the fixed
            ' delegation and municipality filter.
            QueryUrbanistica = "SELECT * FROM " _
                               & G_Paquete.PrefijoODBCAlfaConnector _
                               & "URBANISTICA" & host _
                               & " WHERE DELEGACION=" & Delegacion _
                               & " AND MUNICIPIO=" & Municipio _
                               & " AND (" & QueryUrbanistica & ")"
        End If
        ' The cache is written only on this path, and an empty result is cached too. The error
        ' label and the early exit skip this step, so a failed call is retried next time.
        GlbDelex = Delegacion
        GlbMunex = Municipio
        GlbPc1ex = pCatastral1
        GlbPc2ex = pCatastral2
        GlbPrefex = Prefijo
        GlbReturnex = QueryUrbanistica
        Exit Function
fin:
        QueryUrbanistica = ""

    End Function

    ''' <summary>
    ''' Single-entry cache for localAnhoPonenciaTotal. The key is delegation, municipality and year;
    ''' the connector used is not part of it.
    ''' </summary>
    Private GlbDeleap As Integer
    Private GlbMunap As Integer
    Private GlbAnhoap As Integer
    Private AnhoPonenciaTotal As Object
    ''' <summary>
    ''' Maps a ponencia year to its AA_PONTOT group in CNTPONURB. The year itself is used when there
    ''' is no row, when nvl replaces a null AA_PONTOT, or when any error occurs. Example: if there
    ''' is no CNTPONURB row for 2010, the result is 2010.
    ''' </summary>
    Private Function localAnhoPonenciaTotal(ByVal Delegacion As Integer, ByVal Municipio As Integer, _
                                            ByVal AnhoPonencia As Integer, _
                                            Optional ByVal Conector As OracleConnection = Nothing) As Integer
        Try
            ' The fields start at 0, so a call with delegation, municipality and year all 0 hits
            ' the empty cache and returns CInt(Nothing), which is 0.
            If GlbDeleap = Delegacion And GlbMunap = Municipio And GlbAnhoap = AnhoPonencia Then
                Return CInt(AnhoPonenciaTotal)
            End If
            Dim RegTemp = New DataTable
            Dim SQL As String = "Select AA_PONTOT from " _
                & "CNTPONURB where delegacion=" & Delegacion _
                & " and municipio=" & Municipio & " and aaponencia =" & AnhoPonencia
            ' When no Conector is given, the shared alfa connector is used.
            If Conector Is Nothing Then
                RegTemp = ejecutaQuery(SQL, G_Paquete.ODBCAlfaConnector, 0, False)
            Else
                RegTemp = ejecutaQuery(SQL, Conector, 0, False)
            End If

            If RegTemp.Rows.Count = 0 Then
                localAnhoPonenciaTotal = AnhoPonencia
            Else
                localAnhoPonenciaTotal = CInt(nvl(RegTemp.Rows(0)("AA_pontot"), AnhoPonencia))
            End If
            GlbDeleap = Delegacion
            GlbMunap = Municipio
            GlbAnhoap = AnhoPonencia
            ' Only successful lookups are cached. An exception returns the year without touching
            ' the cache.
            AnhoPonenciaTotal = localAnhoPonenciaTotal
        Catch ex As Exception
            Return AnhoPonencia
        End Try

    End Function


    ''' <summary>
    ''' Single-entry cache for QueryTramo. Unlike the QueryUrbanistica cache, its key includes
    ''' AAPonencia; host is still left out.
    ''' </summary>
    Private delet As Integer
    Private munict As Integer
    Private pcat1t As String
    Private pcat2t As String
    Private prefijot As String
    Private queryt As String
    Private aapont As Integer
    ''' <summary>
    ''' Builds one OR list of street sections taken from both the parcel's soil rows and its
    ''' construction units. A section present in both appears twice, which the OR tolerates.
    ''' AAPonencia is written into every condition and is part of the cache key.
    ''' </summary>
    Public Function QueryTramo(ByVal Delegacion As Integer, _
                                          ByVal Municipio As Integer, _
                                          ByVal AAPonencia As Integer, _
                                          ByVal pCatastral1 As String, ByVal pCatastral2 As String, _
                                          Optional ByVal host As String = "?", _
                                          Optional ByVal Prefijo As String = "") As String
        On Error GoTo fin
        ' A hit returns the stored text, even an empty one, without querying the soil or
        ' construction tables again.
        If Delegacion = delet And Municipio = munict And pCatastral1 = pcat1t And pCatastral2 = pcat2t And Prefijo = prefijot And AAPonencia = aapont Then
            Return queryt
        End If
        If host = "?" Then
            host = ConsultaAlfa.NombreHost(Delegacion, Municipio)
        End If
        Dim i As Integer
        Dim Instruccion As String
        Dim RegTemp As New DataTable
        QueryTramo = ""
        ' The first set of sections comes from the parcel's soil rows through
        ' ConsultaAlfa.QuerySuelo.
        Instruccion = ConsultaAlfa.QuerySuelo(Delegacion, Municipio, pCatastral1, pCatastral2, host, Prefijo, "")
        RegTemp = ejecutaQuery(Instruccion, G_Paquete.ODBCAlfaConnector, 0, False)
        With RegTemp
            For Each dr As DataRow In .Rows
                If QueryTramo <> "" Then QueryTramo = QueryTramo & " OR "
                ' nvl turns a null viap into 0, and tramop is inserted as read. Example: (VIA=120
                ' AND TRAMO='01' and AAPONENCIA=1995).
                QueryTramo = QueryTramo & "(VIA=" & nvl(dr("viap"), 0) & " AND TRAMO='" & dr("tramop") & "' and AAPONENCIA=" & AAPonencia & ")"
            Next
        End With

        'Tambien cogemos lo tramos de las contrucciones en ds, cuyo xnorma <> que el de las parcelas
        Instruccion = QueryUnidad_Const(Delegacion, Municipio, pCatastral1, pCatastral2, host, Prefijo)
        ' This step needs the unidad_const rows to expose viap and tramop, which reach the result
        ' through the U.* part of QueryUnidad_Const's select list.
        RegTemp = ejecutaQuery(Instruccion, G_Paquete.ODBCAlfaConnector, 0, False)
        With RegTemp
            For Each dr As DataRow In .Rows
                If QueryTramo <> "" Then QueryTramo = QueryTramo & " OR "
                QueryTramo = QueryTramo & "(VIA=" & nvl(dr("viap"), 0) & " AND TRAMO='" & dr("tramop") & "' and AAPONENCIA=" & AAPonencia & ")"
            Next
        End With
        If QueryTramo <> "" Then
            ' The OR list is parenthesised so it stays inside the delegation and municipality
            ' filter of the host's TRAMO table.
            QueryTramo = "SELECT * FROM " _
                               & G_Paquete.PrefijoODBCAlfaConnector _
                               & "TRAMO" & host _
                               & " WHERE DELEGACION=" & Delegacion _
                               & " AND MUNICIPIO=" & Municipio _
                               & " AND (" & QueryTramo & ")"
        End If

        ' The cache is stored only when no error occurred. An empty result is stored as well, so a
        ' parcel without sections is not queried again for the same key.
        delet = Delegacion
        munict = Municipio
        pcat1t = pCatastral1
        pcat2t = pCatastral2
        prefijot = Prefijo
        queryt = QueryTramo
        aapont = AAPonencia
        Exit Function
fin:
        QueryTramo = ""
    End Function

    ''' <summary>
    ''' Builds query text for every construction unit of a parcel, left-outer-joined with Oracle (+)
    ''' syntax to VREF_UNIDAD_CONST_AD or its _AUX variant. Units without a match are therefore
    ''' still returned. The joined COEF_CONSERVACION is renamed COEF_CONSERVACIONDUP. There is no
    ''' cache here.
    ''' </summary>
    Public Function QueryUnidad_Const(ByVal Delegacion As Integer, _
                                              ByVal Municipio As Integer, _
                                              ByVal pCatastral1 As String, ByVal pCatastral2 As String, _
                                              Optional ByVal host As String = "?", _
                                              Optional ByVal Prefijo As String = "") As String
        On Error GoTo fin

        If host = "?" Then
            host = ConsultaAlfa.NombreHost(Delegacion, Municipio)
        End If
        Dim Instruccion As String
        Dim Campos As String
        Dim campoClase As String = ""
        ' Tables with the AUXCAT_ prefix hold the class in CLASE_BIEN, and the select list uses
        ' whichever column exists.
        If Prefijo = "AUXCAT_" Then
            campoClase = "u.CLASE_BIEN"
        Else
            campoClase = "u.CLASE"
        End If
        Dim sufijoAUX As String = ""
        ' ConsultaAlfa.CamposEspecificosDeshabilitados decides whether the _AUX reference view is
        ' joined instead of the plain one.
        If ConsultaAlfa.CamposEspecificosDeshabilitados(Delegacion, Municipio) Then
            sufijoAUX = "_AUX"
        End If
        ' The named columns are listed before U.*, so the result repeats them under the same
        ' names. The host reaches the result only as the NOMBREHOST text column.
        Campos = "u.UNIDAD_CONST, " & campoClase & ", u.SUPERFICIE_HUELLA," & _
                 "u.VIA,u.NUMERO,u.NUMERO_DUP,u.NUMERO2,u.NUMERO2_DUP,u.KM,u.RESTO_DIR, U.* "
        ' The unit table name uses the connector prefix and Prefijo but no host suffix, and the
        ' reference view gets no prefix at all.
        QueryUnidad_Const = "select " & Campos & _
        " ,  '" & host & "' as NOMBREHOST, f.COEF_CONSERVACION as COEF_CONSERVACIONDUP " & "from " & _
              G_Paquete.PrefijoODBCAlfaConnector & Prefijo & "unidad_const U, VREF_UNIDAD_CONST_AD" & sufijoAUX & " f " & _
              "where " & _
              " u.delegacion=f.delegacion (+) and u.municipio=f.municipio(+) " & _
              " and u.pcatastral1=f.pcatastral1(+) and u.pcatastral2=f.pcatastral2(+) " & _
              " and u.unidad_const=f.unidad_const(+) " & _
              " and u.delegacion = " & Delegacion & _
                                " and u.municipio = " & Municipio & _
                                " and u.pcatastral1 = '" & TextoSQL(pCatastral1) & "'" & _
                                " and u.pcatastral2 = '" & TextoSQL(pCatastral2) & "'"

        Exit Function
fin:
        QueryUnidad_Const = String.Empty
    End Function

    ''' <summary>
    ''' Single-entry cache for QueryZonValor. Like the QueryUrbanistica cache, its key omits
    ''' AAPonencia and host.
    ''' </summary>
    Private GlbDelezv As Integer
    Private GlbMunezv As Integer
    Private GlbPc1ezv As String
    Private GlbPc2ezv As String
    Private GlbPrefezv As String
    Private GlbReturnezv As String
    ''' <summary>
    ''' Builds a query for the parcel's value zones. For ponencia years before 2005 it returns an
    ''' empty string, and that empty result is cached. From 2005 it mirrors QueryUrbanistica: zones
    ''' come from the soil rows' Zona_Valor, and years are limited to those sharing
    ''' localAnhoPonenciaTotal's group in CNTPONURB.
    ''' </summary>
    Public Function QueryZonValor(ByVal Delegacion As Integer, _
                                              ByVal Municipio As Integer, _
                                              ByVal AAPonencia As Integer, _
                                              ByVal pCatastral1 As String, _
                                              ByVal pCatastral2 As String, _
                                              Optional ByVal host As String = "?", _
                                              Optional ByVal Prefijo As String = "") As String
        On Error GoTo fin
        If Delegacion = GlbDelezv And Municipio = GlbMunezv And pCatastral1 = GlbPc1ezv _
            And pCatastral2 = GlbPc2ezv And Prefijo = GlbPrefezv Then
            Return GlbReturnezv
        End If
        If host = "?" Then
            host = ConsultaAlfa.NombreHost(Delegacion, Municipio)
        End If
        Dim i As Integer
        Dim Instruccion As String
        Dim RegTemp As New DataTable
        QueryZonValor = ""
        If AAPonencia < 2005 Then
            QueryZonValor = ""
        Else
            Instruccion = ConsultaAlfa.QuerySuelo(Delegacion, Municipio, pCatastral1, pCatastral2, host, Prefijo, "")
            RegTemp = ejecutaQuery(Instruccion, G_Paquete.ODBCAlfaConnector, 0, False)
            With RegTemp
                For Each dr As DataRow In .Rows
                    If QueryZonValor <> "" Then QueryZonValor = QueryZonValor & " OR "
                    ' Example: two soil rows with zones V1 and V2 give ZONA_valor='V1' OR
                    ' ZONA_valor='V2' before the year filter is added.
                    QueryZonValor = QueryZonValor & "ZONA_valor='" & dr("Zona_Valor") & "'"
                Next
            End With
            If QueryZonValor <> "" Then
                QueryZonValor = "(" & QueryZonValor & ")" _
                                    & " and AAPONENCIA IN " _
                                    & "(" _
                                    & "SELECT AAPONENCIA FROM CNTPONURB WHERE " _
                                    & "DELEGACION=" & Delegacion & " " _
                                    & "AND MUNICIPIO=" & Municipio & " " _
                                    & "AND AA_PONTOT=" & localAnhoPonenciaTotal(Delegacion, Municipio, AAPonencia) & _
                                    ")"
            End If

        End If
        If QueryZonValor <> "" Then
            ' Reads the host's zona_valor table within the given delegation and municipality.
            QueryZonValor = "SELECT * FROM " _
                               & G_Paquete.PrefijoODBCAlfaConnector _
                               & "zona_valor" & host _
                               & " WHERE DELEGACION=" & Delegacion _
                               & " AND MUNICIPIO=" & Municipio _
                               & " AND (" & QueryZonValor & ")"
        End If
        ' The cache is reached only on the success path; an error goes to fin without updating it.
        GlbDelezv = Delegacion
        GlbMunezv = Municipio
        GlbPc1ezv = pCatastral1
        GlbPc2ezv = pCatastral2
        GlbPrefezv = Prefijo
        GlbReturnezv = QueryZonValor
        Exit Function
fin:
        QueryZonValor = ""
    End Function

    ''' <summary>
    ''' Builds query text for the rural subparcels of a parcel, optionally narrowed to one
    ''' subparcela and to the rows valid on a date. When UpperODBCAlfaConnector is "UPPER", the crop
    ''' table is outer-joined for its denominacion and the surface is computed or aliased. Otherwise
    ''' only the subparcel table is read.
    ''' </summary>
    Public Function QueryRusubparcela(ByVal Delegacion As Integer, _
                                                 ByVal Municipio As Integer, ByVal pCatastral1 As String, _
                                                 ByVal pCatastral2 As String, Optional ByVal Subparcela As String = "", _
                                                 Optional ByVal host As String = "?", Optional ByVal Prefijo As String = "", _
                                                 Optional ByVal FechaBusqueda As String = "") As String

        On Error GoTo fin
        Dim Instruccion As String
        Dim Campos As String
        Dim NomCampos As Microsoft.VisualBasic.Collection
        Dim i As Integer
        Dim j As Integer

        If host = "?" Then host = ConsultaAlfa.NombreHost(Delegacion, Municipio)

        ' "99999999" is treated the same as no date.
        If FechaBusqueda = "99999999" Then
            FechaBusqueda = ""
        End If
        If FechaBusqueda <> "" Then
            ' A date replaces any caller Prefijo with "c", so the AUX branch below is never taken
            ' together with a date.
            Prefijo = "c"
        End If

        If G_Paquete.UpperODBCAlfaConnector = "UPPER" Then

            If Prefijo = "AUX" Then
                ' AUX tables split the surface into hectareas, areas and centiareas, and the sum
                ' gives square metres. Example: 1 ha, 2 a and 3 ca give 10203.
                Instruccion = "select b.denominacion , hectareas*10000 + areas*100 + centiareas as superficie, "
            Else
                ' The alias superficie_ keeps this column distinct from the superficie that a.*
                ' also returns.
                Instruccion = "select b.denominacion , a.superficie as superficie_, a.cargo, a.clase, "
            End If
            ' The (+) on the crop side makes that join outer, so subparcels without a matching cc
            ' still appear, with a null denominacion.
            Instruccion = Instruccion & " a.* , '" & host & "' as NOMBREHOST " & " from " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & _
                 "rusubparcela" & host & " a," & _
                 G_Paquete.PrefijoODBCAlfaConnector & "rucultivo" & host & " b" & _
                 " where a.DELEGACION = " & Delegacion & _
                 " and a.MUNICIPIO = " & Municipio & _
                 " and a.PCATASTRAL1 = '" & TextoSQL(pCatastral1) & "'" & _
                 " and a.PCATASTRAL2 = '" & TextoSQL(pCatastral2) & "'" & _
                 " and b.cc (+) = a.cc"
        Else
            Instruccion = "select a.* , '" & host & "' as NOMBREHOST " & " from " & G_Paquete.PrefijoODBCAlfaConnector & Prefijo & _
                                "rusubparcela" & host & " a" & _
                                " where a.DELEGACION = " & Delegacion & _
                                " and a.MUNICIPIO = " & Municipio & _
                                " and a.PCATASTRAL1 = '" & TextoSQL(pCatastral1) & "'" & _
                                " and a.PCATASTRAL2 = '" & TextoSQL(pCatastral2) & "'"
        End If
        ' An empty Subparcela adds no filter, so all subparcels of the parcel are returned.
        If Len(Subparcela) > 0 Then
            Instruccion = Instruccion & " and a.SUBPARCELA = '" & TextoSQL(Subparcela) & "'"
        End If
        If FechaBusqueda <> "" Then
            Dim CadenaFecha As String = FechaBusqueda
            Dim nDia As Integer
            Dim nMes As Integer
            Dim nAno As Integer
            ' Expects yyyymmdd. A 7-digit value has a one-digit month, which gets a leading zero
            ' before the year, month and day are cut out.
            If CadenaFecha.Length = 7 Then
                CadenaFecha = CadenaFecha.Substring(0, 4) & "0" & CadenaFecha.Substring(4)
            End If
            ' CInt throws on non-digits and New DateTime throws on an impossible date. Either
            ' error jumps to fin, and the whole query becomes String.Empty.
            nMes = CInt(CadenaFecha.Substring(4, 2))
            nDia = CInt(CadenaFecha.Substring(6, 2))
            nAno = CInt(CadenaFecha.Substring(0, 4))
            Dim Fecha As New DateTime(nAno, nMes, nDia)
            ' The date is written as yyyymmdd and read with an explicit to_date format, so the
            ' literal that reaches SQL does not depend on regional or session settings.
            FechaBusqueda = Fecha.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
            ' A row is valid on the date when desde is at or before it and desdeh is after it or
            ' open (null).
            Instruccion = Instruccion & " and a.desde <=to_date('" & TextoSQL(FechaBusqueda) & "','YYYYMMDD') and (a.desdeh >to_date('" & TextoSQL(FechaBusqueda) & "','YYYYMMDD') or a.desdeh is null)"
        End If
        ' The explicit Return stops the normal path from falling through into fin, which would
        ' blank the result.
        Return Instruccion
fin:
        QueryRusubparcela = String.Empty
    End Function

#If Not DesignTime Then

    ''' <summary>
    ''' Shows frmSeleccionarUno with the current municipalities and returns the rows the user
    ''' picked. With a direct SDE or SDO connection shared by both connectors, the dialog runs its
    ''' own SQL over mapa joined to municipio for the current delegation. Otherwise the map layer is
    ''' read, filtered to FECHABAJA = 99999999, and repeated delegation and municipality pairs are
    ''' removed. On error it shows the message and returns Nothing.
    ''' </summary>
    Public Function SeleccionaMunicipio(ByVal IfMultiple As Boolean) As DataTable
        Try
            Dim Sel As New frmSeleccionarUno

            Dim UsarQuery As Boolean = False
            Sel.Text = "Selección de Municipio"
            Sel.TextoInicial = ""
            ' Is compares references, so the SQL path needs the alfa and carto connectors to be
            ' the very same object, not just the same database.
            If (UCase(G_Paquete.TipoCartoConnector) = "SDE" Or UCase(G_Paquete.TipoCartoConnector) = "SDO") _
                And G_Paquete.ODBCCartoConnector IsNot Nothing _
                And G_Paquete.ODBCAlfaConnector Is G_Paquete.ODBCCartoConnector Then
                'Tenemos una conexión directa, si es Oracle podemos utilizar algunas funciones especiales
                Sel.ODBCCon = G_Paquete.ODBCCartoConnector
                ' Here the user sees the names from the municipio table, matched through
                ' delegation and municipality.
                Sel.Query = "select distinct a.delegacio, a.municipio, b.denominacion as descrip" _
                          & " from " & G_Paquete.PrefijoODBCCartoConnector & "mapa a, " & G_Paquete.PrefijoODBCAlfaConnector & "municipio b " _
                          & " where a.delegacio=" & G_Paquete.Delegacion & " and a.FECHABAJA = 99999999 " _
                          & "and a.delegacio  = b.delegacion and a.municipio=b.municipio " _
                          & "order by descrip"

            Else
                'Utilizamos capa MUNICIPIO
                'Necesitamos un SDECoordConnector activo.. 
                G_Paquete.AseguraConexion()
                Dim Municipios As CatObjects.RecordSet
                Dim tmunicipio As CatObjects.MapLayer
                tmunicipio = G_Paquete.TablaMapa
                Municipios = tmunicipio.SearchExpression("FECHABAJA = 99999999")

                Dim Campos = New CatObjects.Collection
                Campos.Add("Delegacio", "", "")
                Campos.Add("Municipio", "", "")
                Campos.Add("Descrip", "", "")

                Dim Datos As DataTable
                Datos = Accesorios.GetDataTable(Municipios, Campos, 0, Nothing, False, Nothing)
                ' The record set is disposed once GetDataTable has copied the requested fields
                ' into a DataTable.
                Municipios.Dispose()
                Municipios = Nothing
                ' Sorting makes duplicate pairs adjacent, so comparing each row with the one above
                ' finds them all.
                Datos = Accesorios.OrdenaDataTable(Datos, "DELEGACIO, MUNICIPIO")
                ' Bajamos el numero para quitar los repetidos
                ' Buscamos de abajo hacia arriba para borrar adecuadamente
                For i As Integer = Datos.Rows.Count - 1 To 1 Step -1
                    ' Values go through CDbl, so numeric columns match whatever numeric type the
                    ' layer returns. A null here would throw and end in ShowError.
                    If CDbl(Datos.Rows(i)("Delegacio")) = CDbl(Datos.Rows(i - 1)("Delegacio")) _
                    And CDbl(Datos.Rows(i)("Municipio")) = CDbl(Datos.Rows(i - 1)("Municipio")) Then
                        Datos.Rows(i).Delete()
                    End If
                Next
                Sel.setRecordSet(Datos)
            End If
            Sel.CampoBusqueda = "DESCRIP"
            Sel.MultiSelect = IfMultiple
            ' The dialog is modal, so RegistroSeleccionado is read only after the user closes it.
            Sel.ShowDialog()
            Return Sel.RegistroSeleccionado

        Catch ex As Exception
            ' No value is assigned on this path, so the function returns Nothing after the
            ' message.
            ShowError("SeleccionaMunicipio", ex, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows a delegation picker. With an alfa connection the dialog queries the delegacion table,
    ''' leaving out five fixed codes. Without one it lists codes 1 to 52 named by
    ''' LibCatastro.NombreProvincia.
    ''' </summary>
    Public Function SeleccionaDelegacion(ByVal ifMultiple As Boolean) As DataTable
        Try
            Dim ACat As New frmSeleccionarUno
            ACat.Text = "Selección de Delegación"
            ' The current delegation is passed as the dialog's initial text.
            ACat.TextoInicial = G_Paquete.Delegacion
            ACat.MultiSelect = ifMultiple
            Dim i As Int16
            Dim Datos As New DataTable
            If G_Paquete.ODBCAlfaConnector IsNot Nothing Then
                'Tenemos una conexión directa, si es Oracle podemos utilizar algunas funciones especiales
                ACat.ODBCCon = G_Paquete.ODBCAlfaConnector
                ACat.Query = "select denominacion, delegacion " _
                           & "from " & G_Paquete.PrefijoODBCAlfaConnector & "delegacion " _
                           & " where delegacion <> 1 and delegacion <> 20 " _
                           & "and delegacion <> 31 " _
                           & "and delegacion <> 48 and delegacion <> 90" _
                           & " order by denominacion"
            Else
                Datos.Columns.Add("DENOMINACION", Type.GetType("System.String"))
                ' Assigning a name longer than 15 characters to this column throws, which would
                ' end in ShowError.
                Datos.Columns("DENOMINACION").MaxLength = 15
                Datos.Columns.Add("DELEGACION", Type.GetType("System.Int32"))
                For i = 1 To 52
                    Dim nRow As DataRow = Datos.NewRow
                    nRow("denominacion") = LibCatastro.NombreProvincia(i)
                    nRow("Delegacion") = i
                    Datos.Rows.Add(nRow)
                Next
                ACat.setRecordSet(Datos)
            End If

            ACat.CampoBusqueda = "DENOMINACION"
            ACat.ShowDialog()
            ' Returns the rows picked in the modal dialog; on error it returns Nothing.
            Return ACat.RegistroSeleccionado
        Catch ex As Exception
            ShowError("SeleccionaDelegacion", ex, False)
        End Try
    End Function

    ''' <summary>
    ''' Map picker for one delegation. In the SQL path only maps whose VPD equals Delegacion are
    ''' listed. The layer path filters only on FECHABAJA and removes rows whose map, delegation and
    ''' municipality all repeat the row above.
    ''' </summary>
    Public Function SeleccionaMapa(ByVal Delegacion As Integer, ByVal MultiSel As Boolean) As DataTable
        Try
            Dim MapasLocal As DataTable
            Dim Campos As CatObjects.Collection
            Dim Instruccion As String

            Dim SelLocal As New frmSeleccionarUno
            SelLocal.Text = "Selección de Mapa de Trabajo"
            SelLocal.TextoInicial = ""
            If (UCase(G_Paquete.TipoCartoConnector) = "SDE" Or UCase(G_Paquete.TipoCartoConnector) = "SDO") _
                And G_Paquete.ODBCCartoConnector IsNot Nothing _
                And G_Paquete.ODBCAlfaConnector Is G_Paquete.ODBCCartoConnector Then
                'Tenemos una conexión directa, si es Oracle podemos utilizar algunas funciones especiales
                SelLocal.ODBCCon = G_Paquete.ODBCCartoConnector
                Dim WhereAdd As String = ""
                ' WhereAdd ends in AND so the fixed FECHABAJA condition can follow directly.
                WhereAdd = "VPD=" & CStr(Delegacion) & " AND "
                SelLocal.Query = "select  MAPA, DELEGACIO, MUNICIPIO, TIPO, " _
                             & "DESCRIP, PROYE, VPD from " & G_Paquete.PrefijoODBCCartoConnector & "mapa WHERE " & WhereAdd _
                             & "FECHABAJA=99999999"
            Else
                'Utilizamos capa MUNICIPIO
                'Necesitamos un SDECoordConnector activo.. 
                G_Paquete.AseguraConexion()
                Dim Mapas As CatObjects.RecordSet
                Dim tmapas As CatObjects.MapLayer
                tmapas = G_Paquete.TablaMapa
                Mapas = tmapas.SearchExpression("FECHABAJA = 99999999")

                Campos = New CatObjects.Collection
                Campos.Add("Mapa", "", "")
                Campos.Add("Delegacio", "", "")
                Campos.Add("Municipio", "", "")
                Campos.Add("Tipo", "", "")
                Campos.Add("Descrip", "", "")
                Campos.Add("Proye", "", "")
                Campos.Add("VPD", "", "")

                MapasLocal = Accesorios.GetDataTable(Mapas, Campos, 0, Nothing, False, Nothing)

                Mapas.Dispose()
                Mapas = Nothing
                MapasLocal = Accesorios.OrdenaDataTable(MapasLocal, "MAPA, DELEGACIO, MUNICIPIO")
                ' Bajamos el numero para quitar los repetidos
                ' Buscamos de abajo hacia arriba para borrar adecuadamente
                For i As Integer = MapasLocal.Rows.Count - 1 To 1 Step -1
                    ' Equals compares the map values as objects, so the check works whether the
                    ' layer returns Mapa as text or as a number.
                    If MapasLocal.Rows(i)("Mapa").Equals(MapasLocal.Rows(i - 1)("Mapa")) _
                    And CDbl(MapasLocal.Rows(i)("Delegacio")) = CDbl(MapasLocal.Rows(i - 1)("Delegacio")) _
                    And CDbl(MapasLocal.Rows(i)("Municipio")) = CDbl(MapasLocal.Rows(i - 1)("Municipio")) Then
                        MapasLocal.Rows(i).Delete()
                    End If
                Next
                SelLocal.setRecordSet(MapasLocal)
            End If

            SelLocal.CampoBusqueda = "DESCRIP"
            SelLocal.MultiSelect = MultiSel
            SelLocal.ShowDialog()
            Return SelLocal.RegistroSeleccionado
        Catch ex As Exception
            SeleccionaMapa = Nothing
            ShowError("SeleccionaMapa", ex, False)
        End Try
    End Function

    ''' <summary>
    ''' Map picker with no delegation filter. The SQL path orders by description. In the layer path
    ''' a row is dropped when its delegation and municipality equal the row above, whatever its map.
    ''' </summary>
    Public Function SeleccionaMapaGlobal(Optional ByVal MultiSel As Boolean = False) As DataTable
        Try
            Dim SelLocal As New frmSeleccionarUno
            SelLocal.Text = "Selección de Mapa de Trabajo"
            SelLocal.TextoInicial = ""
            If (UCase(G_Paquete.TipoCartoConnector) = "SDE" Or UCase(G_Paquete.TipoCartoConnector) = "SDO") _
            And G_Paquete.ODBCCartoConnector IsNot Nothing _
            And G_Paquete.ODBCAlfaConnector Is G_Paquete.ODBCCartoConnector Then
                'Tenemos una conexión directa, si es Oracle podemos utilizar algunas funciones especiales
                SelLocal.ODBCCon = G_Paquete.ODBCCartoConnector
                SelLocal.Query = "select  VPD, MAPA, DELEGACIO, MUNICIPIO, TIPO, " _
                           & "DESCRIP, PROYE from " & G_Paquete.PrefijoODBCCartoConnector & "mapa WHERE " _
                           & "FECHABAJA=99999999 order by descrip"
            Else
                'Utilizamos capa MUNICIPIO
                'Necesitamos un SDECoordConnector activo.. 
                G_Paquete.AseguraConexion()
                Dim Mapas As CatObjects.RecordSet
                Dim tmapas As CatObjects.MapLayer
                tmapas = G_Paquete.TablaMapa
                Mapas = tmapas.SearchExpression("FECHABAJA = 99999999")
                Dim Campos = New CatObjects.Collection
                Campos.Add("Mapa", "", "")
                Campos.Add("Delegacio", "", "")
                Campos.Add("Municipio", "", "")
                Campos.Add("Tipo", "", "")
                Campos.Add("Descrip", "", "")
                Campos.Add("Proye", "", "")
                Dim MapasLocal As DataTable
                MapasLocal = Accesorios.GetDataTable(Mapas, Campos, 0, Nothing, False, Nothing)
                Mapas.Dispose()
                Mapas = Nothing
                MapasLocal = Accesorios.OrdenaDataTable(MapasLocal, "MAPA, DELEGACIO, MUNICIPIO")
                ' Bajamos el numero para quitar los repetidos
                ' Buscamos de abajo hacia arriba para borrar adecuadamente
                For i As Integer = MapasLocal.Rows.Count - 1 To 1 Step -1
                    ' Unlike SeleccionaMapa, Mapa is not compared here. After the sort by map, a
                    ' row sharing the pair with the row above is removed even if its map differs.
                    If CDbl(MapasLocal.Rows(i)("Delegacio")) = CDbl(MapasLocal.Rows(i - 1)("Delegacio")) _
                    And CDbl(MapasLocal.Rows(i)("Municipio")) = CDbl(MapasLocal.Rows(i - 1)("Municipio")) Then
                        MapasLocal.Rows(i).Delete()
                    End If
                Next
                SelLocal.setRecordSet(MapasLocal)
            End If

            SelLocal.CampoBusqueda = "DESCRIP"
            SelLocal.MultiSelect = MultiSel
            SelLocal.ShowDialog()
            Return SelLocal.RegistroSeleccionado
        Catch ex As Exception
            SeleccionaMapaGlobal = Nothing
            ShowError("SeleccionaMapaGlobal", ex, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs the stored procedure PKG_GESTION_VPD.ACTIVA_AUDITORIA on the alfa connection. Returns
    ''' True only if the call completes without an exception; otherwise it returns False and shows
    ''' nothing.
    ''' </summary>
    Public Function ActivaAuditoriaSIGECA() As Boolean
        Try
            ActivaAuditoriaSIGECA = False
            Dim Comando As New CatObjects.ComandoOracle
            Comando.CommandType = System.Data.CommandType.StoredProcedure
            Comando.CommandText = "PKG_GESTION_VPD.ACTIVA_AUDITORIA"
            Comando.Connection = G_Paquete.ODBCAlfaConnector
            Comando.ExecuteNonQuery(True)
            ActivaAuditoriaSIGECA = True
        Catch ex As Exception
            ActivaAuditoriaSIGECA = False
        End Try
    End Function

    ''' <summary>
    ''' Mirror of ActivaAuditoriaSIGECA, calling PKG_GESTION_VPD.DESACTIVA_AUDITORIA; returns True
    ''' only when no exception occurs.
    ''' </summary>
    Public Function DesActivaAuditoriaSIGECA() As Boolean
        Try
            DesActivaAuditoriaSIGECA = False
            Dim Comando As New CatObjects.ComandoOracle
            Comando.CommandType = System.Data.CommandType.StoredProcedure
            Comando.CommandText = "PKG_GESTION_VPD.DESACTIVA_AUDITORIA"
            Comando.Connection = G_Paquete.ODBCAlfaConnector
            Comando.ExecuteNonQuery(True)
            DesActivaAuditoriaSIGECA = True
        Catch ex As Exception
            DesActivaAuditoriaSIGECA = False
        End Try
    End Function

    ''' <summary>
    ''' Reads the package value V_AUDITORIA_ACTIVADA through dual. Only the exact value "S" counts
    ''' as active. An empty result throws on Rows(0) and, like any other error, reads as inactive.
    ''' </summary>
    Public Function AuditoriaSIGECAActivada() As Boolean
        Try
            AuditoriaSIGECAActivada = False
            Dim Resultados As DataTable
            Resultados = ejecutaQuery("select PKG_GESTION_VPD.V_AUDITORIA_ACTIVADA from dual", G_Paquete.ODBCAlfaConnector, 0, False)

            If Resultados.Rows(0).Item(0) = "S" Then
                AuditoriaSIGECAActivada = True
            Else
                AuditoriaSIGECAActivada = False
            End If
        Catch ex As Exception
            AuditoriaSIGECAActivada = False
        End Try
    End Function

    Public Function CompruebaEdicionesSigeca(ByVal cParcela As Parcelario, ByVal Numero_exp As Integer, ByVal Control_exp As Integer, ByVal Ejercicio_exp As Integer) As String
        Try

        Catch ex As Exception
            ShowError("CompruebaEdicionesSigeca", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Returns True in two cases, otherwise False. First, when the value ends in a character isAlfa
    ''' accepts and the leading numeric part is 1 to 200. Second, when it equals the alfa database
    ''' user name, or that name without its first character, ignoring case. A leading "*" or a first
    ''' character isAlfa accepts returns False straight away. Examples: "150X" gives True; "201X"
    ''' falls through to the user check.
    ''' </summary>
    Public Function CifEnListaVIP(ByVal CIF As String) As Boolean
        Try
            If Left(CIF, 1) = "*" Then
                CifEnListaVIP = False
                Exit Function
            End If
            If isAlfa(Left(CIF, 1)) Then
                CifEnListaVIP = False
                Exit Function
            End If
            If isAlfa(Right(CIF, 1)) Then
                ' Val reads only the leading numeric characters, so "0012A" gives 12 and a
                ' non-numeric start gives 0, which is outside the range.
                Dim n As Integer = CInt(Val(Left(CIF, Len(CIF) - 1)))
                If n > 0 And n <= 200 Then
                    CifEnListaVIP = True
                    Exit Function
                End If
            End If
            ' Right with length minus one drops the user name's first character. For a user XABC,
            ' both "XABC" and "ABC" match.
            If UCase(CIF) = UCase(G_Paquete.UsuarioBDAlfa) Or _
               UCase(CIF) = UCase(Right(G_Paquete.UsuarioBDAlfa, Len(G_Paquete.UsuarioBDAlfa) - 1)) Then
                CifEnListaVIP = True
                Exit Function
            End If
            CifEnListaVIP = False
        Catch ex As Exception
            CifEnListaVIP = False
        End Try
    End Function
    ''' <summary>
    ''' Tri-state cache for EsUsuarioSELDELIA: "S", "N", or Nothing before the first database check.
    ''' Once set it is never cleared, so a later change in entorno is not seen in the same session.
    ''' </summary>
    Private autsgps As String
    ''' <summary>
    ''' Returns True when the data connector's autperfil contains CALBERIO, a check made on every
    ''' call and never cached. Otherwise it returns True when entorno's codentger is null or 762,
    ''' and False in all other cases. That result is cached in autsgps. Errors show a message and
    ''' return False without caching.
    ''' </summary>
    Public Function EsUsuarioSELDELIA() As Boolean
        Try
            If InStr(1, G_Paquete.DataConnector.autperfil, "CALBERIO", General.CompareMethod.Binary) > 0 Then
                EsUsuarioSELDELIA = True
                Exit Function
            End If
            If autsgps = "S" Then
                EsUsuarioSELDELIA = True
                Exit Function
            ElseIf autsgps = "N" Then
                EsUsuarioSELDELIA = False
                Exit Function
            End If
            Dim RegTemp As DataTable
            RegTemp = ejecutaQuery("select codentger from entorno;", G_Paquete.ODBCAlfaConnector, 0, False)
            ' An empty entorno table is cached as "N".
            If RegTemp.Rows.Count = 0 Then
                autsgps = "N"
                EsUsuarioSELDELIA = False
                Exit Function
            End If
            If General.IsNull(RegTemp.Rows(0)("CODENTGER")) Then
                autsgps = "S"
                EsUsuarioSELDELIA = True
                Exit Function
            End If
            ' The database value is compared with 762 through late binding, so a numeric column
            ' compares by value.
            If RegTemp.Rows(0)("CODENTGER") = 762 Then
                autsgps = "S"
                EsUsuarioSELDELIA = True
                Exit Function
            End If
            autsgps = "N"
            EsUsuarioSELDELIA = False
        Catch ex As Exception
            ShowError("EsUsuarioSELDELIA", ex, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts the cfinca rows for the parcel whose Modificacion is before the fixed cutoff in the
    ''' query. Returns True when at least one exists, and False when none exist or on any error. The
    ''' parcel key is passed as bound parameters, not as text in the SQL.
    ''' </summary>
    Public Function DiseminadoExisteSigeca(ByVal Delegacion As Integer, _
                                           ByVal Municipio As Integer, _
                                           ByVal pCatastral1 As String, _
                                           ByVal pCatastral2 As String) As Boolean
        Try
            Dim RegTemp As DataTable
            Dim Comando As CatObjects.ComandoOracle
            Comando = New CatObjects.ComandoOracle
            Comando.CommandText = "select count(*) from cfinca " & _
                                  "where Modificacion < to_date('01/01/2010','DD/MM/YYYY') " & _
                                  " AND delegacion=:DELE " & _
                                  " AND municipio=:MUNI " & _
                                  " AND pcatastral1=:PCAT1 " & _
                                  " AND pcatastral2=:PCAT2 "
            Comando.Parameters.Add(Comando.createParameter("DELE", OracleDbType.Long, 1, 10, Delegacion), "", "")
            Comando.Parameters.Add(Comando.createParameter("MUNI", OracleDbType.Long, 1, 10, Municipio), "", "")
            Comando.Parameters.Add(Comando.createParameter("PCAT1", OracleDbType.Varchar2, 1, 7, pCatastral1), "", "")
            Comando.Parameters.Add(Comando.createParameter("PCAT2", OracleDbType.Varchar2, 1, 7, pCatastral2), "", "")
            Comando.Connection = G_Paquete.ODBCAlfaConnector
            RegTemp = Comando.executeCommand
            If RegTemp.Rows(0).Item(0) > 0 Then
                DiseminadoExisteSigeca = True
                Exit Function
            End If
            DiseminadoExisteSigeca = False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns the polygon's parts and X/Y coordinates into an SDO_GEOMETRY and asks
    ''' SDO_GEOM.VALIDATE_GEOMETRY_WITH_CONTEXT, with tolerance 1.0e-5, whether it is valid. That
    ''' function returns the text TRUE or a diagnostic. Only the exact reply "TRUE" gives True; any
    ''' other reply leaves the default False, and errors show a message and return False.
    ''' </summary>
    Public Function ValidarGeometria(ByVal Poligono As CatObjects.Polygon) As Boolean
        ' The reader is declared outside Try so that Finally can dispose it whether or not an
        ' exception occurred.
        Dim DReader As OracleDataReader = Nothing
        Try
            Dim Comando As OracleCommand
            Comando = New OracleCommand
            Comando.CommandType = CommandType.Text
            Comando.Connection = G_Paquete.ODBCCartoConnector
            Comando.CommandText = "select SDO_geom.VALIDATE_GEOMETRY_with_context(:GEOM,1.0e-5) from dual"
            Dim Clave As OracleParameter
            Clave = Comando.CreateParameter
            Clave.ParameterName = "GEOM"
            ' The parameter is bound as an object of the user-defined type MDSYS.SDO_GEOMETRY, so
            ' the value must be a matching custom type instance.
            Clave.DbType = DbType.Object
            Clave.UdtTypeName = "MDSYS.SDO_GEOMETRY"
            Comando.Parameters.Add(Clave)
            Dim NumPar As Integer
            Dim NumPt As Integer
            Dim Parts() As Integer
            Dim X() As Double
            Dim Y() As Double
            NumPar = Poligono.Parts.NumPartes
            NumPt = Poligono.Parts.NumPuntos
            Parts = Poligono.Parts.Partes
            X = Poligono.Parts.X
            Y = Poligono.Parts.Y
            Dim SdoGeom As CatObjects.SdoGeometry
            ' The geometry object is built from the shape type, the part and point counts, the
            ' part array and the coordinate arrays.
            SdoGeom = New CatObjects.SdoGeometry(Poligono.ShapeType, NumPar, NumPt, Parts, X, Y)
            Comando.Parameters("GEOM").Value = SdoGeom
            DReader = Comando.ExecuteReader()
            ' Read moves to the single row that the select from dual returns.
            DReader.Read()
            Dim Valida As String
            Valida = DReader.GetString(0)
            DReader.Dispose()
            Debug.Print(Valida)
            If Valida = "TRUE" Then
                ValidarGeometria = True
            End If
        Catch ex As Exception
            ShowError("ValidarGeometria", ex, False)
            ValidarGeometria = False
        Finally
            If DReader IsNot Nothing Then DReader.Dispose()
        End Try

    End Function


#End If
End Module
