' Collects shared helpers for the program. Some are functions named and shaped like classic Visual
' Basic runtime functions: registry settings under the VB and VBA Program Settings key, date
' parts, IIf, RGB, InputBox and CreateObject. Others map projection codes, pick an environment tag
' from database or server names, and copy a CatObjects RecordSet into a DataTable. ParseQuery
' rewrites a condition string so each literal after a comparison operator becomes a numbered
' placeholder, and returns the rewritten text followed by the literals in order. Many helpers pass
' errors to ShowError and then return the default value of their type.
Imports CatObjects
Imports System.Globalization
Imports System.Runtime.InteropServices

Public Module General

    ''' <summary>
    ''' ClearMemory passes -1 for both sizes, which Windows takes as a request to trim the process
    ''' working set.
    ''' </summary>
    Private Declare Auto Function SetProcessWorkingSetSize Lib "kernel32.dll" (procHandle As IntPtr, min As Integer, max As Integer) As Boolean

    ''' <summary>
    ''' LECTURA and ESCRITURA are 1 and 2, so total (3) equals their bitwise Or.
    ''' </summary>
    Public Enum TIPO_ACCESO_FICHERO
        LECTURA = 1
        ESCRITURA = 2
        total = 3
    End Enum

    Public Const ERRORDEPROGRAMA As Integer = -2998

    Public Enum LEVEL_ERROR
        LEVEL_CERO = -1
        LEVEL_INFORMACION = 0
        LEVEL_AVISO = 1
        LEVEL_LEVE = 2
        LEVEL_GRAVE = 3
        LEVEL_FATAL = 4
    End Enum

    Public Enum ESTADO_LIBRERIA
        LIBRERIA_BUENA = 1
        LIBRERIA_LEVE = 2
        LIBRERIA_GRAVE = 3
        LIBRERIA_FATAL = 4
        LIBRERIA_MALA = 5
        LIBRERIA_DESCARTADA = 6
    End Enum

    Public g_UltimoError As String
    ''' <summary>
    ''' Module-level copies of the VB control characters; vbCrLf takes Environment.NewLine, which is
    ''' carriage return plus line feed on Windows. These are fields, not constants, so any code can
    ''' reassign them.
    ''' </summary>
    Public vbTab As Char = Convert.ToChar(9)
    Public vbCrLf As String = Environment.NewLine
    Public vbCr As Char = Convert.ToChar(13)
    Public VbLf As Char = Convert.ToChar(10)
    Public vbNullChar As Char = Convert.ToChar(0)

    Public Enum CompareMethod As Integer
        Binary = 0
        Text = 1
    End Enum

    Public Enum DateInterval As Integer
        Year = 0
        Quarter = 1
        Month = 2
        DayOfYear = 3
        Day = 4
        WeekOfYear = 5
        Weekday = 6
        Hour = 7
        Minute = 8
        Second = 9
    End Enum

    Public Enum FirstDayOfWeek As Integer
        System = 0
        Sunday = 1
        Monday = 2
        Tuesday = 3
        Wednesday = 4
        Thursday = 5
        Friday = 6
        Saturday = 7
    End Enum

    Public Enum FirstWeekOfYear As Integer
        System = 0
        Jan1 = 1
        FirstFourDays = 2
        FirstFullWeek = 3
    End Enum

    ''' <summary>
    ''' Values run 0 to 7 in sequence rather than as powers of two, so Or does not give distinct
    ''' flags: ReadOnly Or Hidden gives 3, the same as System.
    ''' </summary>
    Public Enum FileAttribute As Integer
        Normal = 0
        [ReadOnly] = 1
        Hidden = 2
        System = 3
        Volume = 4
        Directory = 5
        Archive = 6
        [Alias] = 7
    End Enum

    ''' <summary>
    ''' Only DBNull.Value counts as null here; Nothing returns False.
    ''' </summary>
    Public Function IsNull(valor As Object) As Boolean
        If System.DBNull.Value.Equals(valor) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Positive codes 27 to 31 become 32600 plus the code, -29 to -31 become 23000 plus the
    ''' absolute value, and -1 and -2 have fixed results. Anything else is returned unchanged, so a
    ''' value that is already a full code passes through. Example: 30 gives 32630, -30 gives 23030,
    ''' 25830 gives 25830.
    ''' </summary>
    Public Function EPSG(proye As Integer) As Integer
        Select Case proye
            Case -2
                Return 4326
            Case -1
                Return 4230
            Case -29
                Return 23029
            Case -30
                Return 23030
            Case -31
                Return 23031
            Case 27
                Return 32627
            Case 28
                Return 32628
            Case 29
                Return 32629
            Case 30
                Return 32630
            Case 31
                Return 32631
            Case Else
                Return proye
        End Select
    End Function

    ''' <summary>
    ''' Registry.GetValue gives Nothing when the key is missing and Default when only the value is
    ''' missing, so both cases return Default. After an exception, ShowError runs and the function
    ''' returns Nothing.
    ''' </summary>
    Public Function GetSetting(AppName As String, Section As String, Key As String, Optional [Default] As String = "") As String

        Try
            Dim valor As Object = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & AppName & "\" & Section, Key, [Default])

            If valor Is Nothing Then
                Return [Default]
            Else
                Return valor
            End If

        Catch ex As Exception
            ShowError("GetSetting", ex, True)
        End Try

    End Function

    ''' <summary>
    ''' Without Key, the whole App or App\Section subtree is deleted; with Key, only that value is
    ''' removed, and only if it exists. True comes back only when something was deleted; every other
    ''' path, errors included, gives False.
    ''' </summary>
    Public Function DeleteSetting(AppName As String, Optional Section As String = Nothing, Optional Key As String = Nothing) As Boolean

        Try
            Dim key_hkcu As Object = Microsoft.Win32.Registry.CurrentUser
            Dim registryPath As String = "HKEY_CURRENT_USER\Software\VB and VBA Program Settings" & If(AppName IsNot Nothing AndAlso AppName.Length > 0, "\" & AppName, "") & If(Section IsNot Nothing AndAlso Section.Length > 0, "\" & Section, "")
            ' CurrentUser methods take paths relative to the hive, so the HKEY_CURRENT_USER\
            ' prefix that GetValue needs is cut off here.
            Dim subKeyPath As String = registryPath.Substring("HKEY_CURRENT_USER\".Length)

            Dim valor As Object = My.Computer.Registry.GetValue(registryPath, Key, "")
            If (Key Is Nothing OrElse Key.Length = 0) AndAlso valor IsNot Nothing OrElse valor <> "" Then
                If Key Is Nothing OrElse Key.Length = 0 Then
                    key_hkcu.DeleteSubKeyTree(subKeyPath)
                    Return True
                Else
                    ' OpenSubKey must be opened writable for DeleteValue to succeed.
                    Using appKey = key_hkcu.OpenSubKey(subKeyPath, True)
                        If appKey.GetValueNames().Contains(Key) Then
                            appKey.DeleteValue(Key)
                            Return True
                        End If
                    End Using
                End If
            End If
        Catch ex As Exception
            ShowError("DeleteSetting", ex, True)
        End Try

    End Function

    ''' <summary>
    ''' Registry.SetValue creates missing keys, so the first save for a new application or section
    ''' needs no setup; the value is stored as a string.
    ''' </summary>
    Public Sub SaveSetting(AppName As String, Section As String, Key As String, Setting As String)
        Try
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & AppName & "\" & Section, Key, Setting)
        Catch ex As Exception
            ShowError("SaveSetting", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' If the catch runs, the function ends without Return and yields 0, the Integer default; Month
    ''' and Day behave the same way.
    ''' </summary>
    Public Function Year(fecha As DateTime) As Integer
        Try
            Return fecha.Year
        Catch ex As Exception
            ShowError("Year", ex, True)
        End Try
    End Function

    Public Function Month(fecha As DateTime) As Integer
        Try
            Return fecha.Month
        Catch ex As Exception
            ShowError("Month", ex, True)
        End Try
    End Function

    Public Function Day(fecha As DateTime) As Integer
        Try
            Return fecha.Day
        Catch ex As Exception
            ShowError("Day", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' First tries an exact day/month/four-digit-year pattern in es-ES. If that fails, it falls
    ''' back to a parse in the current culture, so other formats may also be accepted.
    ''' </summary>
    Public Function isDate(Fecha As String) As Boolean
        Try
            Fecha = Replace(Fecha, "-", "/")

            Dim FechaOk As Date

            ' The earlier dash replacement lets a day-month-year string written with dashes match
            ' this slash pattern.
            isDate = DateTime.TryParseExact(Fecha, "dd/MM/yyyy", New CultureInfo("es-ES"), DateTimeStyles.None, FechaOk)

            If isDate = False Then
                isDate = DateTime.TryParse(Fecha, FechaOk)
            End If
        Catch ex As Exception
            ShowError("isDate", ex, True)
        End Try

    End Function
    ''' <summary>
    ''' Works on Date1 minus Date2, so a later Date1 gives a positive result. Day, Hour, Minute and
    ''' Second count whole units of the TimeSpan, truncated toward zero.
    ''' </summary>
    Public Function DateDiff(ByVal Interval As General.DateInterval, ByVal Date1 As System.DateTime, ByVal Date2 As System.DateTime, Optional ByVal DayOfWeek As General.FirstDayOfWeek = General.FirstDayOfWeek.Sunday, Optional ByVal WeekOfYear As General.FirstWeekOfYear = General.FirstWeekOfYear.Jan1) As Integer
        Select Case Interval
            Case General.DateInterval.Day
                Return Date1.Subtract(Date2).Days
            Case General.DateInterval.DayOfYear
                MessageBox.Show("Sin Programar")
            Case General.DateInterval.Hour
                ' Example: a gap of 1 day 5 hours 30 minutes gives 1*24+5 = 29 hours; the Minute
                ' case then gives 29*60+30 = 1770.
                Return Date1.Subtract(Date2).Days * 24 + Date1.Subtract(Date2).Hours
            Case General.DateInterval.Minute
                Return (Date1.Subtract(Date2).Days * 24 + Date1.Subtract(Date2).Hours) * 60 + Date1.Subtract(Date2).Minutes
            Case General.DateInterval.Month
                MessageBox.Show("Sin Programar")
            Case General.DateInterval.Quarter
                MessageBox.Show("Sin Programar")
            Case General.DateInterval.Second
                ' This is Integer arithmetic, so gaps above about 68 years exceed Int32 seconds
                ' and raise an OverflowException that nothing here catches.
                Return ((Date1.Subtract(Date2).Days * 24 + Date1.Subtract(Date2).Hours) * 60 + Date1.Subtract(Date2).Minutes) * 60 + Date1.Subtract(Date2).Seconds
            Case General.DateInterval.Weekday
                MessageBox.Show("Sin Programar")
            Case General.DateInterval.WeekOfYear
                MessageBox.Show("Sin Programar")
            Case General.DateInterval.Year
                ' Only calendar years are subtracted, so the last day of one year and the first
                ' day of the next differ by 1.
                Return Date1.Year - Date2.Year
        End Select
    End Function

    ''' <summary>
    ''' The caller evaluates both parts before this runs, so side effects in either part happen
    ''' whatever Expression is.
    ''' </summary>
    Public Function IIf(Expression As Boolean, TruePart As Object, FalsePart As Object) As Object
        Try

            If Expression = True Then
                Return TruePart
            Else
                Return FalsePart
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' GetTypeFromProgID returns Nothing for an unregistered ProgID; CreateInstance then throws,
    ''' and the catch returns Nothing after ShowError.
    ''' </summary>
    Public Function CreateObject(ProgId As String, Optional ServerName As String = "") As Object
        Try
            Return Activator.CreateInstance(Type.GetTypeFromProgID(ProgId))
        Catch ex As Exception
            ShowError("CreateObject", ex, True)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' ColorTranslator.ToOle packs red into the low byte, green into the next and blue into the
    ''' third, with no alpha. For example, RGB(255,0,0) is 255 and RGB(0,0,255) is 16711680.
    ''' Components outside 0 to 255 make Color.FromArgb throw, and the function then returns 0 after
    ''' ShowError.
    ''' </summary>
    Public Function RGB(red As Integer, green As Integer, blue As Integer) As Integer
        Try
            Return ColorTranslator.ToOle(Color.FromArgb(100, red, green, blue))
        Catch ex As Exception
            ShowError("RGB", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Shows frmInputBox modally and returns whatever the form leaves in respuestaInput. The
    ''' Finally disposes the form on every path, including the Return inside With; an exception
    ''' gives an empty string.
    ''' </summary>
    Public Function InputBox(prompt As String, Optional title As String = "SIGCA", Optional respDefault As String = "") As String
        Dim objInput As New frmInputBox
        Try
            With objInput
                .Text = title
                .txtRespuesta.Text = respDefault
                ' The appended line breaks leave blank lines under the prompt in the label.
                .lblInfo.Text = prompt & vbCrLf & vbCrLf & vbCrLf & vbCrLf
                .txtRespuesta.SelectAll()
                .ShowDialog()
                Return .respuestaInput
            End With
        Catch ex As Exception
            Return ""
        Finally
            objInput.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds a date in year 1 with the given month and formats it as "MMM", the abbreviated month
    ''' name of the current culture. A monthNum outside 1 to 12 makes the constructor throw, and the
    ''' function returns Nothing after ShowError.
    ''' </summary>
    Public Function MonthName(monthNum As Integer) As String
        Try
            Return New DateTime(1, monthNum, 1).ToString("MMM")
        Catch ex As Exception
            ShowError("MonthName", ex, True)
        End Try

    End Function

    ''' <summary>
    ''' A pinned GCHandle needs an object with blittable content, otherwise Alloc throws
    ''' ArgumentException. The address stays fixed only while the handle is allocated, and callers
    ''' receive only the address, not the handle.
    ''' </summary>
    Public Function PunteroAObjeto(Objeto As Object) As IntPtr
        ' Make a GCHandle to Objeto.
        Dim handle As GCHandle = GCHandle.Alloc(Objeto, GCHandleType.Pinned)

        ' Get the address of the pinned object.
        Dim ptr_obj As IntPtr = handle.AddrOfPinnedObject

        ' Get the pointer as an int.
        Dim ptr_int As Int64 = ptr_obj.ToInt64

        ' The Int64 round trip gives back the same address value.
        Return New IntPtr(ptr_int)
    End Function

    ''' <summary>
    ''' The database name decides first, checking DES, PRE and CLA in that order without regard to
    ''' case. The server name is consulted only when the database name is empty. Example: "CLA_DES"
    ''' gives "DES" because DES is tested first, and "BDGEN" falls to the default "PRO".
    ''' </summary>
    Public Function DameEntorno(NombreBDD As String, NombreServidorSDE As String) As String
        Dim resp As String = "PRO"
        Try
            If InStr(1, UCase(NombreBDD), "DES") > 0 Then
                resp = "DES"
            ElseIf InStr(1, UCase(NombreBDD), "PRE") > 0 Then
                resp = "PRE"
            ElseIf InStr(1, UCase(NombreBDD), "CLA") > 0 Then
                resp = "CLA"
            ElseIf NombreBDD = "" Then
                If InStr(1, UCase(NombreServidorSDE), "DESAR") > 0 Then
                    resp = "DES"
                ElseIf InStr(1, UCase(NombreServidorSDE), "PPRAC") > 0 Then
                    resp = "PRE"
                ElseIf InStr(1, UCase(NombreServidorSDE), "CLA") > 0 Then
                    resp = "CLA"
                Else
                    resp = "PRO"
                End If
            End If

        Catch ex As Exception
            ShowError("DameEntorno", ex, True)
        End Try

        Return resp
    End Function

    ''' <summary>
    ''' Windows 9x versions are told apart by minor version, NT versions by major then minor; NT 6.3
    ''' lands in the Vista branch. Combinations not listed, such as NT major 10, leave the Select
    ''' without a Return and yield Nothing. Only platforms other than Win32Windows and Win32NT get
    ''' "S.O no conocido".
    ''' </summary>
    Public Function GetSistemaOperativo() As String

        Dim vOS As System.OperatingSystem
        vOS = Environment.OSVersion
        With vOS
            Select Case .Platform
                Case PlatformID.Win32Windows
                    Select Case .Version.Minor
                        Case 0
                            Return "Windows 95"
                        Case 10
                            If .Version.Build = 2222 Then
                                Return "Windows 98 Second Edition"
                            Else
                                Return "Windows 98"
                            End If
                        Case 90
                            Return "Windows Me"
                    End Select
                Case PlatformID.Win32NT
                    Select Case .Version.Major
                        Case 3
                            Return "Windows NT 3.51"
                        Case 4
                            Return "Windows NT 4.0"
                        Case 5
                            If .Version.Minor = 0 Then
                                Return "Windows 2000"
                            Else
                                Return "Windows XP"
                            End If
                        Case 6
                            If .Version.Minor = 1 Then
                                Return "Windows 7"
                            ElseIf .Version.Minor = 2 Then
                                Return "Windows Server 2012"
                            Else
                                Return "Windows Vista"
                            End If
                    End Select
                Case Else
                    Return "S.O no conocido"
            End Select
        End With
    End Function

    ''' <summary>
    ''' Any failure of the process lookup or the trim call is swallowed.
    ''' </summary>
    Public Sub ClearMemory()
        Try
            Dim p As Process = System.Diagnostics.Process.GetCurrentProcess()

            SetProcessWorkingSetSize(p.Handle, -1, -1)
        Catch ex As Exception
        End Try

    End Sub
    Public Sub LiberaMemoria()
    End Sub

    ''' <summary>
    ''' Element 0 of the result is the condition with each literal after =, &lt;, &gt;, &lt;&gt;,
    ''' &lt;= or &gt;= replaced by :P1, :P2 and so on; the following elements hold those literals in
    ''' order, without quotes. An unclosed quote, a second doubled quote in one literal, or any
    ''' exception gives a one-element array holding the unchanged condition. Example: "A = 'x' AND B
    ''' = 'y'" gives {"A = :P1  AND B = :P2 ", "x", "y"}.
    ''' </summary>
    Public Function ParseQuery(Condicion As String) As String()
        Try

            Dim queryPar As String = ""

            Dim col As New Collection

            ' car is a 1-based position for Mid. At the top of each pass, ch holds the character
            ' at car and is copied into queryPar.
            Dim car As Integer = 1

            Dim ch As String = Mid(Condicion, car, 1)

            Dim car1 As String

            While True

                queryPar = queryPar & ch

                If ch = "=" Or ch = "<" Or ch = ">" Then

                    ' The second character of "<>", "<=" or ">=" is copied together with the
                    ' first, so a two-character operator is not split.
                    If ch = "<" Or ch = ">" Then

                        car1 = Mid(Condicion, car + 1, 1)

                        If car1 = ">" Or car1 = "=" Then

                            queryPar = queryPar & car1

                            car = car + 1

                        End If

                    End If

                    Dim valor As String = ""

                    car = car + 1

                    ch = Mid(Condicion, car, 1)

                    ' Spaces between the operator and the value are kept in the output, so the
                    ' placeholder keeps the original spacing.
                    While ch = " " And car < Condicion.Length

                        queryPar = queryPar & ch

                        car = car + 1

                        ch = Mid(Condicion, car, 1)

                    End While

                    If ch = "'" Then

                        car = car + 1

                        ch = Mid(Condicion, car, 1)

                        ' Collects characters up to the next quote but stops at the last
                        ' character. If the end comes without a quote, ch is not a quote and the
                        ' unparsed condition is returned.
                        While ch <> "'" And car < Condicion.Length

                            valor = valor & ch

                            car = car + 1

                            ch = Mid(Condicion, car, 1)

                        End While

                        If ch <> "'" Then

                            Dim res(0) As String

                            res(0) = Condicion

                            Return res

                        Else

                            ' When the closing quote is the last character, the value is
                            ' registered at once and parsing stops, since nothing follows.
                            If car = Condicion.Length Then

                                col.Add(valor, "", "")

                                queryPar = queryPar & ":P" & col.Count & " "

                                Exit While

                            End If

                            ' The marker lets an empty literal '' pass the later non-empty test,
                            ' where it is turned back into an empty string.
                            If valor = "" And ch = "'" Then

                                valor = "_STRING_VACIO_"

                            End If

                            car = car + 1

                            ch = Mid(Condicion, car, 1)

                            ' A doubled quote stands for one quote in the value: 'O''K' yields
                            ' O'K.
                            If ch = "'" Then 'comilla simple dentro del valor

                                valor = valor & ch

                                car = car + 1

                                ch = Mid(Condicion, car, 1)

                                While ch <> "'" And car < Condicion.Length

                                    valor = valor & ch

                                    car = car + 1

                                    ch = Mid(Condicion, car, 1)

                                End While

                                If car = Condicion.Length Then

                                    col.Add(valor, "", "")

                                    queryPar = queryPar & ":P" & col.Count & " "

                                    Exit While

                                Else

                                    car = car + 1

                                    ch = Mid(Condicion, car, 1)

                                    ' A further doubled quote after the first is not handled, so
                                    ' the whole condition is returned unparsed.
                                    If ch = "'" Then
                                        Dim res(0) As String

                                        res(0) = Condicion

                                        Return res
                                    End If

                                End If

                            End If

                        End If

                    Else

                        ' An unquoted value that EsNumero rejects, such as a column name, gets no
                        ' placeholder; later passes of the loop copy it as it is.
                        If Not EsNumero(ch) Then

                            valor = ""

                        Else

                            ' A number ends at a space, a closing parenthesis or the end of the
                            ' string. The terminator is not part of valor and is copied on the
                            ' next pass.
                            While ch <> " " And ch <> ")"

                                valor = valor & ch

                                If car < Condicion.Length Then

                                    car = car + 1

                                    ch = Mid(Condicion, car, 1)

                                Else

                                    Exit While

                                End If

                            End While

                            ' At the end of the string no trailing space is added, and a final ")"
                            ' is copied here because the loop exits.
                            If car = Condicion.Length Then

                                col.Add(valor, "", "")

                                queryPar = queryPar & ":P" & col.Count

                                If ch = ")" Then

                                    queryPar = queryPar & ch

                                End If

                                Exit While

                            End If

                        End If

                    End If

                    ' After a literal, ch holds the character that follows it, which the next pass
                    ' copies. That is why the example output has two spaces after :P1.
                    If valor <> "" Then

                        If valor = "_STRING_VACIO_" Then

                            valor = ""

                        End If

                        col.Add(valor, "", "")

                        queryPar = queryPar & ":P" & col.Count & " "

                    End If

                Else

                    If car < Condicion.Length Then

                        car = car + 1

                        ch = Mid(Condicion, car, 1)

                    Else

                        Exit While

                    End If

                End If

            End While

            ' Collection is 1-based, so slot i of the result takes col(i), and the array is sized
            ' col.Count+1 to keep slot 0 for the query text.
            Dim strRes(col.Count) As String

            strRes(0) = queryPar

            For i As Integer = 1 To col.Count

                strRes(i) = col(i)

            Next

            Return strRes

        Catch ex As Exception
            ShowError("ParseQuery " & vbCrLf & Condicion, ex, False)
            Dim res(0) As String

            res(0) = Condicion

            Return res
        End Try

    End Function
    ''' <summary>
    ''' Builds columns from the TableDesc fields plus NINTERNO and SHAPE, then copies each record,
    ''' from the first to EOF, into a new row. Input of Nothing, or an error, returns Nothing.
    ''' </summary>
    Public Function Recset2Datatable(nRecSet As RecordSet) As DataTable
        Try

            If nRecSet Is Nothing Then

                Return Nothing

            End If


            Dim nDescription As TableDesc = nRecSet.TableDesc
            Dim coleccion As New Collection
            Dim ncampo As Integer
            For ncampo = 0 To nDescription.FieldCount - 1
                coleccion.Add(Trim(nDescription.FieldName(ncampo)), "", "")
            Next
            ' NINTERNO and SHAPE are always appended after the described fields; the duplicate
            ' checks below keep a single column when TableDesc also lists them.
            coleccion.Add("NINTERNO", "", "")
            coleccion.Add("SHAPE", "", "")


            Dim mtable As New DataTable
            Dim item As Object

            For Each item In coleccion
                ' FEATUREID and NINTERNO become Int32, and SHAPE and EXTENT become Object. Other
                ' fields are typed from FieldType: dbInteger as Int32, dbDouble as Double,
                ' dbCharacter as String. A field of any other type gets no column and is not
                ' copied.
                Select Case UCase(Trim(item))
                    Case "FEATUREID"
                        mtable.Columns.Add("FEATUREID", Type.[GetType]("System.Int32"))
                    Case "NINTERNO"
                        If mtable.Columns("NINTERNO") Is Nothing Then
                            mtable.Columns.Add("NINTERNO", Type.[GetType]("System.Int32"))
                        End If
                    Case "SHAPE"
                        If mtable.Columns("SHAPE") Is Nothing Then
                            mtable.Columns.Add(UCase(Trim(item)), Type.[GetType]("System.Object"))
                        End If
                    Case "EXTENT"
                        mtable.Columns.Add(UCase(Trim(item)), Type.[GetType]("System.Object"))
                    Case Else
                        Dim nCampo2 As Integer
                        For nCampo2 = 0 To nDescription.FieldCount - 1
                            If UCase(Trim(nDescription.FieldName(nCampo2))) = UCase(Trim(item)) Then
                                Select Case (nDescription.FieldType(nCampo2))
                                    Case FieldTypeConstants.dbInteger
                                        mtable.Columns.Add(nDescription.FieldName(nCampo2), Type.[GetType]("System.Int32"))
                                    Case FieldTypeConstants.dbDouble
                                        mtable.Columns.Add(nDescription.FieldName(nCampo2), Type.[GetType]("System.Double"))
                                    Case FieldTypeConstants.dbCharacter
                                        mtable.Columns.Add(nDescription.FieldName(nCampo2), Type.[GetType]("System.String"))
                                End Select
                                Exit For
                            End If
                        Next
                End Select

            Next

            ' Rewinding first means every record is copied, even if the caller moved the cursor.
            nRecSet.MoveFirst()

            Dim fil As Integer

            Dim nColumn As DataColumn
            While Not nRecSet.EOF
                ' An empty value array yields a row whose cells are all DBNull. Cells are then set
                ' one by one, so a null field in the general branch stays DBNull.
                mtable.Rows.Add({})
                fil = mtable.Rows.Count - 1
                Dim col As Integer = 0
                Dim valores(mtable.Columns.Count - 1) As Object
                For Each nColumn In mtable.Columns
                    ' Caption equals ColumnName unless set otherwise, so fields are read by their
                    ' TableDesc spelling. Lookup of a DataTable column by name falls back to a
                    ' case-insensitive match, so "FeatureID" finds the FEATUREID column.
                    Select Case UCase(nColumn.Caption)
                        Case "FEATUREID"
                            valores(col) = nRecSet.fields("FeatureID").Value
                            mtable.Rows.Item(fil)("FeatureID") = nRecSet.fields("FeatureID").Value
                        Case "NINTERNO"
                            valores(col) = nRecSet.fields("NINTERNO").Value
                            mtable.Rows.Item(fil)("NINTERNO") = nRecSet.fields("NINTERNO").Value
                        Case "SHAPE"
                            valores(col) = nRecSet.fields("SHAPE").Value
                            mtable.Rows.Item(fil)("SHAPE") = nRecSet.fields("SHAPE").Value
                        Case Else
                            If Not IsDBNull(nRecSet.fields(nColumn.Caption).Value) Then
                                valores(col) = nRecSet.fields(nColumn.Caption).Value
                                mtable.Rows.Item(fil)(nColumn.Caption) = nRecSet.fields(nColumn.Caption).Value
                            End If
                    End Select
                    col += 1
                Next
                nRecSet.MoveNext()
            End While

            Return mtable
        Catch ex As Exception
            ShowError("Recset2Datatable", ex, True)
            Return Nothing
        End Try

    End Function

End Module
