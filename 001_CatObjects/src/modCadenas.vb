' Provides string helpers that reproduce classic Visual Basic functions on top of .NET String
' methods, plus conversion between CatObjects geometries and Well-Known-Text-style strings. Within
' this module, calls such as Mid, InStr, Left and Val resolve to these versions, so their 1-based
' positions and clamping rules apply throughout. Geometry output runs from ShapeToText to
' PartToText, writing "." as the decimal mark; input runs from TextToShape to TextToPart,
' TextToPoint and MiVal, splitting on parentheses, commas and spaces. Many helpers catch
' exceptions, report them through modTrazas.ShowError and return the type's default value instead
' of throwing.
Imports System.Globalization


Public Module modCadenas

    ''' <summary>
    ''' Turns numeric text into a Double; on any exception it reports through ShowError and returns
    ''' 0.
    ''' </summary>
    Public Function MiVal(ByVal NumeroComoTexto As String) As Double
        Try

            ' A leading dot gets a zero in front, so ".5" becomes "0.5" and then 0.5 through Val.
            If Left(NumeroComoTexto, 1) = "." Then
                NumeroComoTexto = "0" & NumeroComoTexto
            End If
            If InStr(1, NumeroComoTexto, ",", General.CompareMethod.Binary) <> 0 Then
                If InStr(1, NumeroComoTexto, ".", General.CompareMethod.Binary) <> 0 Then
                    ' With both a comma and a dot present, the commas are stripped and the result
                    ' parsed again only when the text returned by NoExten still holds a comma.
                    Dim mini As String = modFileSystem.NoExten(NumeroComoTexto)
                    If InStr(1, mini, ",", General.CompareMethod.Binary) = 0 Then
                    Else
                        Return MiVal(Replace(NumeroComoTexto, ",", ""))
                    End If

                End If
                ' The String is converted to Double by Visual Basic's implicit conversion, which
                ' parses with the current culture, so how a comma is read depends on that culture.
                Return NumeroComoTexto
            Else
                ' Only comma-free text reaches Val, which parses with the invariant culture and
                ' gives 0 for non-numeric text.
                Return Val(NumeroComoTexto)
            End If
        Catch ex As Exception
            modTrazas.ShowError("Mival", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Any runtime error jumps to L0, so the function then returns Nothing instead of raising.
    ''' </summary>
    Public Function ShapeToText(ByVal shape As Object) As String
        On Error GoTo L0
        Dim aNewText As String
        Dim oPart As CatObjects.Points
        If (TypeOf shape Is CatObjects.Point) Or (TypeOf shape Is CatObjects.Points) Then
            ' Es punto o multipoint
            If TypeOf shape Is CatObjects.Point Then
                ' CStr formats with the current culture, so commas are turned into dots to keep
                ' "." as the decimal mark in the output.
                Return "POINT (" & CStr(shape.X).Replace(",", ".") & " " & CStr(shape.Y).Replace(",", ".") & ")"
            Else
                ' A Points collection holding one point is written as POINT, not as a one-element
                ' MULTIPOINT.
                If shape.Count = 1 Then
                    Return "POINT (" & CStr(shape(0).X).Replace(",", ".") & " " & CStr(shape(0).Y).Replace(",", ".") & ")"
                End If
                Return "MULTIPOINT " & PartToText(shape, False)
            End If
        Else
            Dim ifPoligono As Boolean
            ' Only Polygon gives MULTIPOLYGON; every other non-point shape is written as
            ' MULTILINESTRING.
            If TypeOf shape Is CatObjects.Polygon Then
                aNewText = "MULTIPOLYGON ("
                ifPoligono = True
            Else
                aNewText = "MULTILINESTRING ("
                ifPoligono = False
            End If
            For Each oPart In shape.parts
                ' The separator is added only once the text ends with a part's closing ")", so the
                ' first part follows "(" directly; a polygon with two parts yields "MULTIPOLYGON
                ' ((x y , ...) , (...))".
                If Right(aNewText, 1) = ")" Then aNewText = aNewText & " , "
                aNewText = aNewText & PartToText((oPart), ifPoligono)
            Next
        End If
        ' A shape without parts gives "MULTIPOLYGON ()" or "MULTILINESTRING ()".
        Return aNewText & ")"
L0:
    End Function
    ''' <summary>
    ''' Writes the points as "(x1 y1 , x2 y2)", with coordinates separated by a space and points by
    ''' " , "; an empty collection gives "()".
    ''' </summary>
    Private Function PartToText(ByVal aPart As CatObjects.Points, ByVal IfPoligono As Boolean) As Object
        Dim aNewText
        Dim aPoint As CatObjects.Point
        Dim first As Boolean = True
        aNewText = "("
        For Each aPoint In aPart
            If first Then
                first = False
            Else
                aNewText = aNewText & " , "
            End If
            aNewText = aNewText & CStr(aPoint.X).Replace(",", ".") & " " & CStr(aPoint.y).Replace(",", ".")
        Next
        aNewText = aNewText & ")"
        Return aNewText
    End Function

#Region "String"
    ''' <summary>
    ''' Gives ValorNulo for DBNull, Nothing or a null OracleString, and returns any other value
    ''' unchanged.
    ''' </summary>
    Public Function nvl(Valor, Optional ValorNulo = Nothing)
        If System.DBNull.Value.Equals(Valor) Then
            Return ValorNulo
        ElseIf Valor Is Nothing Then
            Return ValorNulo

        Else
            If TypeOf Valor Is Oracle.DataAccess.Types.OracleString Then
                If Valor = Oracle.DataAccess.Types.OracleString.Null Then
                    Return ValorNulo
                End If
            End If

            Return Valor
        End If
    End Function

    Public Function Left(ByVal Texto As String, ByVal Length As Integer) As String
        ' es como el left de visual basic que devuelve los primeros caracteres
        If Length < 1 Then Return ""
        ' In Visual Basic a Nothing string compares equal to "", so both checks catch a null
        ' argument.
        If Texto = Nothing Or Texto = "" Then
            Return ""
        End If

        Dim longitud As Integer = Texto.Length
        If longitud > 0 Then
            ' The count is clamped to the text length, so Left("abc", 5) returns "abc".
            If Length > longitud Then
                Length = longitud
            End If
            Return Mid(Texto, 1, Length)
        Else
            Return ""
        End If
    End Function
    Public Function Right(ByVal Texto As String, ByVal len As Integer) As String
        If Texto = Nothing Or Texto = "" Then
            Return ""
        End If

        Dim longitud As Integer = Texto.Length
        If longitud > 0 Then
            If len > longitud Then
                len = longitud
            End If
            ' Right("abcdef", 2) calls Mid with start 5 and length 2 and returns "ef"; a zero or
            ' negative len makes Mid return "".
            Return Mid(Texto, longitud - len + 1, len)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' True for ASCII A–Z and a–z and for code points 209 and 241 (Ñ and ñ); Asc gives 0 for an
    ''' empty string, so that yields False.
    ''' </summary>
    Public Function isAlfa(ByVal Caracter As String) As Boolean
        Dim dev As Integer
        dev = Asc(Caracter)
        If dev >= 65 And dev <= 90 Then isAlfa = True
        If dev >= 97 And dev <= 122 Then isAlfa = True
        If dev = 209 Or dev = 241 Then isAlfa = True ' ñ
    End Function
    Public Function Trim(ByVal Texto As String) As String
        Try
            If Texto IsNot Nothing Then
                ' String.Trim removes all leading and trailing white space, not only spaces; a
                ' Nothing argument returns Nothing.
                Return (Texto.Trim)
            End If
        Catch ex As Exception
            modTrazas.ShowError("Mival", ex, True)
        End Try

    End Function

    'Los argumentos comparacion solo pueden ser 0 o 1
    'compar: 0 al del visual

    Public Function InStr(ByVal Start As Integer, ByVal String1 As String, ByVal String2 As String, Optional ByVal Comparacion As General.CompareMethod = General.CompareMethod.Binary) As Integer
        Try
            InStr = 0
            If String1 Is Nothing Or String2 Is Nothing Then Exit Function
            If String1.Length = 0 Or String2.Length = 0 Then Exit Function

            Dim compar As StringComparison

            ' Any value other than Binary selects an ordinal case-insensitive search, not a
            ' culture-aware one.
            If Comparacion = General.CompareMethod.Binary Then
                compar = StringComparison.Ordinal
            Else
                compar = StringComparison.OrdinalIgnoreCase
            End If

            ' IndexOf returns -1 when nothing is found, which the +1 maps to 0; InStr(1, "a,b",
            ' ",") gives 1 + 1 = 2. A Start of 0 or beyond length + 1 throws, and the catch then
            ' returns 0.
            Return (String1.IndexOf(String2, CInt(Start) - 1, compar) + 1)
        Catch ex As Exception
            modTrazas.ShowError("InStr", ex, True)
        End Try
    End Function

    Public Function InStr(ByVal String1 As String, ByVal String2 As String, Optional ByVal comparacion As General.CompareMethod = General.CompareMethod.Binary) As Integer
        Try
            Return (InStr(1, String1, String2, comparacion))
        Catch ex As Exception
            modTrazas.ShowError("InStr", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' A Nothing argument returns 0.
    ''' </summary>
    Public Function Len(ByVal Texto As String) As Integer
        Try
            If Texto Is Nothing Then Exit Function
            Len = Texto.Length
        Catch ex As Exception
            modTrazas.ShowError("Len", ex, True)
        End Try
    End Function

    Public Function LCase(ByVal valor As String) As String
        Try
            If valor Is Nothing Then Exit Function
            ' ToLower uses the current culture; a Nothing argument returns Nothing, as in UCase
            ' below.
            LCase = valor.ToLower
        Catch ex As Exception
            modTrazas.ShowError("LCase", ex, True)
        End Try
    End Function

    Public Function UCase(ByVal valor As String) As String
        Try
            If valor Is Nothing Then Exit Function
            UCase = valor.ToUpper
        Catch ex As Exception
            modTrazas.ShowError("UCase", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Returns the UTF-16 code of the first character, so non-ASCII characters give their Unicode
    ''' value; empty or Nothing gives 0.
    ''' </summary>
    Public Function Asc(Texto As String) As Integer

        Try
            If Texto = "" Then Return (0)
            Return (Convert.ToInt32(Texto(0)))
        Catch ex As Exception
            Return (0)
        End Try
    End Function

    Public Function Mid(ByVal Texto As String, ByVal start As Integer) As String
        Try
            If Texto IsNot Nothing Then
                ' Passing the whole length as count lets the three-argument overload clamp it to
                ' the end of the text.
                Return (Mid(Texto, start, Texto.Length))
            End If
        Catch ex As Exception
            modTrazas.ShowError("Mid", ex, True)
        End Try
    End Function
    ''' <summary>
    ''' Start is 1-based; an out-of-range count is clamped rather than raising, but a start below 1
    ''' makes Substring throw, which is logged and returns Nothing.
    ''' </summary>
    Public Function Mid(ByVal Texto As String, ByVal start As Integer, ByVal length As Integer) As String
        Try
            If Texto IsNot Nothing Then
                If length = 0 Then Return ("")
                ' Clamps the count to the characters left from start: Mid("abc", 2, 10) gives
                ' length 3 - 2 + 1 = 2, so "bc".
                If start + length > Texto.Length Then
                    length = Texto.Length - start + 1
                End If
                ' A start past the end gives a negative length here, which is zeroed; the next
                ' checks then return "", so Mid("abc", 5, 1) is "".
                If (length < 0) Then length = 0

                If Texto.Length = 0 Then Return ("") ' 20161206 Pruebas
                If Not (Texto.Length > start - 1) Then Return ("")

                If length > Texto.Length Then length = Texto.Length

                Return (Texto.Substring(start - 1, length)) ' Mid("abcdef",2,3) --> debe dar "bcd"

            End If
        Catch ex As Exception
            modTrazas.ShowError("Mid", ex, True)
        End Try
    End Function
    ''' <summary>
    ''' numero contenido en una cadena de caracteres. 
    ''' El decimal siempre será el punto
    ''' Devuelve 0 en caso de producirse algún problema.
    ''' </summary>
    ''' <param name="Texto"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' valor como caracter a double (.09=0.09)
    ''' </remarks>
    Public Function Val(ByVal Texto As String) As Double
        Try
            ' IsNumeric tests with the current culture, while the parse below uses the invariant
            ' culture; text that fails the parse also ends as 0 in the catch.
            If Texto = "" Or Not IsNumeric(Texto) Then
                Return (0)
            End If
            Return (Double.Parse(Texto, System.Globalization.NumberFormatInfo.InvariantInfo))

        Catch ex As Exception
            Return (0)
        End Try
    End Function

    Public Function Str(ByVal valor As Double) As String
        Try
            ' The invariant culture always writes "." as the decimal mark.
            Return (valor.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Catch ex As Exception
            modTrazas.ShowError("Str", ex, True)
        End Try
    End Function

    Public Function Replace(ByVal expresion As String, ByVal encontrar As String, ByVal reemplazarCon As String, Optional ByVal inicio As Integer = Nothing, Optional ByVal contar As Integer = Nothing, Optional ByVal comparar As Integer = Nothing) As String
        Try
            ' The inicio, contar and comparar arguments are not used: every occurrence is
            ' replaced, ordinal and case-sensitive. Nothing or an empty search string raises, is
            ' logged and returns Nothing.
            Return (expresion.Replace(encontrar, reemplazarCon))
        Catch ex As Exception
            modTrazas.ShowError("Replace", ex, True)
        End Try
    End Function

    ' es realmente transformar a Hexadecimal
    ' https://msdn.microsoft.com/en-us/library/aa303194(v=vs.71).aspx
    Function Hex(ByVal color As Integer) As String

        ' https://msdn.microsoft.com/en-us/library/system.convert(v=vs.110).aspx
        Return (Convert.ToString(color, 16))

    End Function
    ''' <summary>
    ''' Character is converted to a single Char for PadRight, so StrDup(3, "ab") gives "aaa"; a
    ''' negative count raises, is logged and returns Nothing.
    ''' </summary>
    Public Function StrDup(ByVal Number As Integer, ByVal Character As String) As String
        Try
            StrDup = ""
            Return (StrDup.PadRight(Number, Character))

        Catch ex As Exception
            modTrazas.ShowError("StrDup", ex, True)
        End Try
    End Function
    Public Function LTrim(ByVal valor As String) As String
        Try
            ' A Nothing argument raises inside the Try, is logged and returns Nothing.
            Return (valor.TrimStart)
        Catch ex As Exception
            modTrazas.ShowError("LTrim", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Works like StrDup: pads an empty string to repeticiones copies of the character.
    ''' </summary>
    Public Function [String](ByVal repeticiones As Integer, ByVal caracter As String) As String
        Dim aux As String
        Try
            [String] = ""
            aux = [String]
            Return (aux.PadRight(repeticiones, caracter))
        Catch ex As Exception
            modTrazas.ShowError("[String]", ex, True)
        End Try
    End Function
    Public Function Space(ByVal repeticiones As Integer) As String
        Try
            Space = ""
            Return (Space.PadRight(repeticiones, " "))
        Catch ex As Exception
            modTrazas.ShowError("Space", ex, True)
        End Try
    End Function
#End Region

#Region "Array"
    ''' <summary>
    ''' Rank here is the 0-based dimension index used by .NET, not the 1-based one of the classic
    ''' LBound.
    ''' </summary>
    Public Function LBound(ByVal Array As Array, Optional ByVal Rank As Integer = 0) As Integer
        Try
            Return (Array.GetLowerBound(Rank))
        Catch ex As Exception
            modTrazas.ShowError("LBound", ex, True)
        End Try
    End Function
    Public Function UBound(ByVal Array As Array, Optional ByVal Rank As Integer = 0) As Integer
        Try
            ' Length minus one equals the upper bound only when the dimension starts at 0.
            Return (Array.GetLength(Rank) - 1)
        Catch ex As Exception
            modTrazas.ShowError("UBound", ex, True)
        End Try
    End Function
#End Region

    Public Function StrComp(ByVal String1 As String, ByVal String2 As String, Optional ByVal Compare As StringComparison = StringComparison.CurrentCulture) As Integer
        Try
            ' The result is String.Compare's sign (negative, zero or positive), not necessarily -1
            ' or 1; the default compares with the current culture.
            Return (String.Compare(String1, String2, Compare))
        Catch ex As Exception
            modTrazas.ShowError("StrComp", ex, True)
        End Try
    End Function


    Public Function Fix(ByVal Number) As Object
        Try
            ' Truncates toward zero, so Fix(-2.7) gives -2.
            Return (Math.Truncate(Number))
        Catch ex As Exception
            modTrazas.ShowError("Fix", ex, True)
        End Try
    End Function


    Function FileLen(ByVal File As String) As Integer
        Try

            Dim Info As New System.IO.FileInfo(File)
            ' A missing file or a length beyond Integer.MaxValue raises, is logged and returns 0.
            Dim Length As Integer = CType(Info.Length, Integer)
            Info = Nothing
            Return (Length)
        Catch ex As Exception
            modTrazas.ShowError("FileLen", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' PadLeft never shortens, so text longer than repeticiones comes back whole; LSet below
    ''' behaves the same on the right.
    ''' </summary>
    Function RSet(ByRef valor As String, ByVal repeticiones As Integer) As String
        Return (valor.PadLeft(repeticiones, " "))

    End Function
    Function LSet(ByRef valor As String, ByVal repeticiones As Integer) As String
        Return (valor.PadRight(repeticiones, " "))
    End Function
    ''' <summary>
    ''' True only when every character is a digit 0–9, so signs, decimal points and spaces give
    ''' False, as does an empty string.
    ''' </summary>
    Function EsNumero(ByVal Cadena As String) As Boolean

        Dim car As Integer, i As Integer

        If Cadena = "" Then
            EsNumero = False
        Else

            EsNumero = False
            For i = 1 To Len(Cadena)
                car = Asc(Mid(Cadena, i, 1))
                ' Jumping to salir leaves the result at False.
                If car < 48 Or car > 57 Then GoTo salir
            Next
            EsNumero = True

        End If
salir:
    End Function
    ''' <summary>
    ''' True only when the text is non-empty and every character, after upper-casing, lies between
    ''' "A" and "Z"; Nothing raises, is logged and returns False.
    ''' </summary>
    Public Function EsAbecedario(ByVal Cadena As String) As Boolean
        Try
            Cadena = Cadena.ToUpper
            Dim j As Integer
            EsAbecedario = False
            For j = 1 To Len(Cadena)
                If Mid(Cadena, j, 1) >= "A" And Mid(Cadena, j, 1) <= "Z" Then
                    EsAbecedario = True
                Else
                    EsAbecedario = False
                    Exit Function
                End If
            Next
        Catch ex As Exception
            modTrazas.ShowError("EsAbecedario", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Replaces a severity digit at the start of the text or of a line with a label; numbered lines
    ''' such as "1." are left as they are.
    ''' </summary>
    Function FormateaMotivo(ByVal Motivo As String) As String
        Dim s As String = ""
        Dim Cad As String
        Dim esError As Boolean
        Dim i, contador As Integer
        contador = 1
        For i = 1 To Len(Motivo)
            esError = False
            Cad = ""
            If IsNumeric(Mid(Motivo, i, 1)) Then ' no coge los inicios de frases que son numeros naturales
                If i <> 1 Then
                    ' Asc reads only the first character of each argument, so this compares the
                    ' character two places back with the first character of Environment.NewLine.
                    If i > 2 AndAlso Asc(System.Environment.NewLine) = Asc(Mid(Motivo, i - 2, 2)) And Mid(Motivo, i + 1, 1) <> "." Then
                        esError = True
                    End If
                Else
                    esError = True
                End If

                If esError = True Then
                    ' Under implicit conversion the digit text is compared as a number: 2, 3 and 4
                    ' pick a label, and other digits get none.
                    Select Case Mid(Motivo, i, 1)
                        Case 2
                            Cad = "Error Leve  "
                        Case 3
                            Cad = "Error Grave "
                        Case 4
                            Cad = "Error Fatal "
                    End Select
                    ' Advancing i drops the digit and appends the following character instead, so
                    ' "2 texto" becomes "Error Leve   texto".
                    i = i + 1
                End If
            End If
            s = s & Cad & Mid(Motivo, i, 1)
        Next
        Return s
    End Function

    ''' <summary>
    ''' Parses with the current culture and returns the TryParse result as a Boolean; the initial 96
    ''' is overwritten. Nothing gives False.
    ''' </summary>
    Public Function IsNumeric(ByVal str As String)

        Dim s As String = str
        Dim d As Double = 96
        Return Double.TryParse(s, d)

    End Function

    Public Function RTrim(ByVal Texto As String) As String
        Try
            If Texto IsNot Nothing Then
                Return (Texto.TrimEnd)
            End If
        Catch ex As Exception
            modTrazas.ShowError("RTrim", ex, True)
        End Try
    End Function

    Public Function SubStr(ByVal Cadena As String, ByVal Posicion As Integer, ByVal Longitud As Integer) As String

        Return (Mid(Cadena, Posicion, Longitud))

    End Function

    ''' <summary>
    ''' True as soon as any character has a code above 127; an empty text gives False.
    ''' </summary>
    Public Function hayCaracteresRaros(texto As String) As Boolean
        Dim i, j As Integer

        Try
            For i = 1 To Len(texto)
                Dim jj As String = Mid(texto, i, 1)
                j = Asc(jj)
                If j > 127 Then
                    Return (True)
                End If
            Next
        Catch ex As Exception
            modTrazas.ShowError("hayCaracteresRaros", ex, True)
        End Try
    End Function

    ' Sustituye los carácteres con tilde por los mismos sin tilde
    Public Function QuitaAcentos(ByVal Texto As String)
        Dim Salida
        Dim Car As String
        Dim i As Integer
        Try
            Salida = ""
            For i = 1 To Len(Texto)
                Car = Mid(Texto, i, 1)
                Select Case Car
                    Case "à", "á", "â", "ä"  ' se usan minisculas para compararla con la cadena
                        Car = "a"
                    Case "è", "é", "ê", "ë"
                        Car = "e"
                    Case "ì", "í", "î", "ï"
                        Car = "i"
                    Case "ò", "ó", "ô", "ö"
                        Car = "o"
                    Case "ù", "ú", "û", "ü"
                        Car = "u"
                    Case "À", "Á", "Â", "Ä"
                        Car = "A"
                    Case "È", "É", "Ê", "Ë"
                        Car = "E"
                    Case "Ì", "Í", "Î", "Ï"
                        Car = "I"
                    Case "Ò", "Ó", "Ô", "Ö"
                        Car = "O"
                    Case "Ù", "Ú", "Û", "Ü"
                        Car = "U"
                    Case "ç"
                        Car = "c"
                    Case "Ç"
                        Car = "C"
                End Select
                Salida = Salida & Car
            Next
        Catch ex As Exception
            modTrazas.ShowError("QuitaAcentos", ex, True)
        End Try
        Return Salida
    End Function

    ''' <summary>
    ''' Counts the fewest single-character insertions, deletions or substitutions, case-sensitively:
    ''' "gato" to "pato" is 1. Nothing for either string raises to the caller.
    ''' </summary>
    Public Function LevenshteinDistance(
    ByVal String1 As String, ByVal String2 As String) As Integer

        Dim MatrixArray(0 To String1.Length, 0 To String2.Length) As Integer
        'Setup the Matrix for String
        Dim i As Integer = 0
        For i = 0 To String1.Length
            MatrixArray(i, 0) = i  'Column space
        Next
        For i = 0 To String2.Length
            MatrixArray(0, i) = i  'Row space
        Next
        'Start setting the rest of the matrix
        For col As Integer = 1 To String2.Length
            For row As Integer = 1 To String1.Length
                If String1(row - 1) = String2(col - 1) Then
                    MatrixArray(row, col) = MatrixArray(row - 1, col - 1)
                Else
                    ' A cell takes one more than the cheapest of deleting, inserting or
                    ' substituting from its neighbours.
                    MatrixArray(row, col) = _
                    Math.Min(MatrixArray(row - 1, col) + 1, _
                    Math.Min(MatrixArray(row, col - 1) + 1, _
                    MatrixArray(row - 1, col - 1) + 1))
                End If
            Next
        Next
        Return MatrixArray(String1.Length, String2.Length)
    End Function

    'Text to shapes
    Public Function TextToShape(ByVal Text As String)
        Try

            Text = UCase(Trim(Text))
            Dim nextPar As Integer
            If Left(Text, 5) = "POINT" Then
                TextToShape = New CatObjects.Point
                Text = Right(Text, Len(Text) - 5)
                Text = Trim(Text)
                ' Drops the surrounding parentheses: "POINT (1.5 2)" leaves "1.5 2", split at the
                ' first space into X = 1.5 and Y = 2.
                Text = Mid(Text, 2, Len(Text) - 2)
                Text = Trim(Text)
                nextPar = InStr(1, Text, " ")
                If nextPar > 0 Then
                    TextToShape.X = MiVal(Left(Text, nextPar - 1))
                    TextToShape.Y = MiVal(Right(Text, Len(Text) - nextPar))
                Else
                    TextToShape = Nothing
                    Exit Function
                End If
            Else
                If Left(Text, 15) = "MULTILINESTRING" Then
                    TextToShape = New CatObjects.Line
                    Text = Right(Text, Len(Text) - 15)
                ElseIf Left(Text, 10) = "LINESTRING" Then
                    TextToShape = New CatObjects.Line
                    ' LINESTRING has only one level of parentheses, so an extra pair is added to
                    ' match the MULTILINESTRING layout before the outer pair is stripped below.
                    Text = "(" & Right(Text, Len(Text) - 10) & ")"
                ElseIf Left(Text, 12) = "MULTIPOLYGON" Then
                    TextToShape = New CatObjects.Polygon
                    Text = Right(Text, Len(Text) - 12)
                ElseIf Left(Text, 7) = "POLYGON" Then
                    TextToShape = New CatObjects.Polygon
                    Text = Right(Text, Len(Text) - 7)
                Else
                    TextToShape = Nothing
                    Exit Function
                End If
                Text = Trim(Text)
                ' Removes the outermost parentheses, leaving one or more parenthesised parts for
                ' the loop.
                Text = Mid(Text, 2, Len(Text) - 2)
                Text = Trim(Text)
                nextPar = InStr(1, Text, "(")
                If nextPar = 0 Then
                    TextToShape = Nothing
                    Exit Function
                End If
                Dim lastPar As Integer
                ' Each part runs from the innermost "(" up to the first ")" after it.
                Do While nextPar <> 0
                    lastPar = InStr(nextPar, Text, ")")
                    ' lastPar is 1-based, so lastPar - 1 is the 0-based index just before ")" and
                    ' LastIndexOf finds the nearest "(" before it; nested polygons are therefore
                    ' flattened into one list of parts.
                    nextPar = Text.LastIndexOf("("c, lastPar - 1) + 1
                    TextToShape.Parts.Add(TextToPart(Mid(Text, nextPar, lastPar - nextPar + 1)))
                    nextPar = InStr(lastPar + 1, Text, "(")
                Loop
            End If
        Catch
            TextToShape = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Turns "(1 2, 3 4)" into a Points collection with (1, 2) and (3, 4); commas separate points,
    ''' so coordinates must use "." as the decimal mark.
    ''' </summary>
    Private Function TextToPart(ByVal Text As String) As CatObjects.Points
        Dim apartTexto As String
        TextToPart = New CatObjects.Points
        Text = Trim(Text)
        Text = Mid(Text, 2, Len(Text) - 2)
        Text = Trim(Text)
        Dim init, nextComa As Integer
        init = 1
        nextComa = InStr(1, Text, ",")
        Do While nextComa <> 0
            apartTexto = Mid(Text, init, nextComa - init)
            TextToPart.Add(TextToPoint(apartTexto), "")
            init = nextComa + 1
            nextComa = InStr(nextComa + 1, Text, ",")
        Loop
        ' The text after the last comma is the final point; an empty "()" still adds one point,
        ' which TextToPoint reads as (0, 0).
        TextToPart.Add(TextToPoint(Mid(Text, init, Len(Text) - init + 1)), "")
    End Function
    Private Function TextToPoint(ByVal Text As String) As CatObjects.Point
        Text = Trim(Text)
        TextToPoint = New CatObjects.Point
        Dim espacio As Integer
        ' With no space, espacio is 0: Left gives "" and X becomes 0, while Y takes the whole
        ' text, so "5" gives (0, 5).
        espacio = InStr(1, Text, " ")
        TextToPoint.X = MiVal(Left(Text, espacio - 1))
        TextToPoint.Y = MiVal(Right(Text, Len(Text) - espacio))
    End Function

    ''' <summary>
    ''' Returns the text before the first Caracter and removes it and the separator from InString:
    ''' "a;b;c" returns "a" and leaves "b;c"; without a separator the whole text is returned and
    ''' InString becomes "".
    ''' </summary>
    Public Function GetFirstWord(ByRef InString As String, Optional ByVal Caracter As String = ";", Optional ByVal HacerTrim As Boolean = True) As String
        Dim FirstWord As String
        If HacerTrim Then
            InString = Trim(InString)
        End If
        ' numChars is a String, so the comparisons and the Left and Right calls below convert it
        ' back to a number.
        Dim numChars As String = InStr(1, InString, Caracter) - 1
        If numChars = 0 Then numChars = 0
        If numChars < 0 Then
            FirstWord = InString
            InString = ""
        Else
            FirstWord = Left(InString, numChars)
            InString = Right(InString, Len(InString) - numChars - Len(Caracter))
            If HacerTrim Then
                FirstWord = Trim(FirstWord)
                InString = Trim(InString)
            End If
        End If
        If FirstWord = Caracter Then FirstWord = ""
        Return FirstWord
    End Function

End Module
