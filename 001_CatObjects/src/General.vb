''' <summary>
''' Shared helpers for the rest of the program, kept in a module so callers use them without a
''' qualifier. They cover settings read and written under the current user's registry branch, small
''' date, text and colour helpers, and a lookup that turns a database or server name into an
''' environment code. There are also two converters: ParseQuery splits a filter condition into query
''' text with :P1, :P2… markers plus the literal values taken out of it, and Recset2Datatable copies
''' every record of a RecordSet into a new DataTable. Most functions catch their own exceptions,
''' pass them to ShowError, and then return the default of their return type or a fallback value
''' instead of throwing.
''' </summary>
Public Module General
    Public g_UltimoError As String
    Public Const ERRORDEPROGRAMA As Integer = -2998

    ''' <summary>
    ''' ClearMemory passes -1 for both sizes, which asks Windows to take as many pages as it can out
    ''' of the process working set; those pages are brought back when they are touched again.
    ''' </summary>
    Private Declare Auto Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal procHandle As IntPtr,
                                                                       ByVal min As Integer, ByVal max As Integer) As Boolean

    ''' <summary>
    ''' Codes 9, 13, 10 and 0 are tab, carriage return, line feed and null. vbCrLf comes from
    ''' Environment.NewLine, so it follows the platform's line break. These are public fields rather
    ''' than constants, so any caller can reassign them.
    ''' </summary>
    Public vbTab As Char = Convert.ToChar(9)
    Public vbCrLf As String = System.Environment.NewLine()
    Public vbCr As Char = Convert.ToChar(13)
    Public VbLf As Char = Convert.ToChar(10)
    Public vbNullChar As Char = Convert.ToChar(0)

#Region "Enumerados"

    ''' <summary>
    ''' total is the bitwise union of the two modes: 1 Or 2 = 3.
    ''' </summary>
    Public Enum TIPO_ACCESO_FICHERO
        LECTURA = 1
        ESCRITURA = 2
        total = 3
    End Enum

    ''' <summary>
    ''' Several names here share one value, for example LEVEL_WARNING and LEVEL_AVISO, or ER_188,
    ''' LEVEL_GRAVISIMO and LEVEL_MUY_GRAVE. Aliases are the same number at run time, so Select Case
    ''' cannot tell them apart and Enum.ToString may print either name.
    ''' </summary>
    Public Enum LEVEL_ERROR
        LEVEL_CERO = -1
        LEVEL_INFORMACION = 0
        LEVEL_AVISO = 1
        LEVEL_LEVE = 2
        LEVEL_GRAVE = 3
        LEVEL_FATAL = 4
        LEVEL_WARNING = LEVEL_AVISO
        ''' <summary>
        ''' Rows at LEVEL_GRAVE and above count as elements with errors.
        ''' </summary>
        LEVEL_ERROR = LEVEL_GRAVE
        ''' <summary>
        ''' In the FIN report the level is a slot of validarFINN's error list: 20 is code 016 (no
        ''' parcel reference), 77 code 074 (wrong case file), 78 code 075 (record of no finca) and 79
        ''' code 076 (duplicate record). The other record readers pass 20, 77 and 78 as numbers for
        ''' the same messages.
        ''' </summary>
        LEVEL_MUY_GRAVE = 20
        LEVEL_GRAVISIMO = LEVEL_MUY_GRAVE
        ER_188 = LEVEL_MUY_GRAVE
        LEVEL_SIN_EXPEDIENTE = 77
        ER_077 = LEVEL_SIN_EXPEDIENTE
        LEVEL_SIN_ASOCIACION = 78
        LEVEL_NOIMPORTANTE = LEVEL_SIN_ASOCIACION
        ER_078 = LEVEL_SIN_ASOCIACION
        LEVEL_GRAVE_8 = 79
        ''' <summary>
        ''' In the FIN/FXCC cross report the level is the code of frmVALCU1.ListaDeErrores: 5
        ''' ER_NoHayFXCU1, 9 ER_SupParcela5, 10 ER_NoExpediente, 12 ER_FXCU1Sueltos, 13 ER_CodVia, 14
        ''' ER_NumPolicia, 17 ER_EscPlantaPuerta, 18 ER_SuperficiesComunes.
        ''' </summary>
        LEVEL_ERROR_FXCC_AUSENTE = 5
        LEVEL_ERROR_SUBPARCELA = 9
        LEVEL_ERROR_EXPEDIENTE = 10
        LEVEL_ERROR_FXCU1 = 12
        LEVEL_ERROR_FXCC_SOBRANTE = LEVEL_ERROR_FXCU1
        LEVEL_ERROR_CODVIA = 13
        LEVEL_ERROR_NUMPOLICIA = 14
        LEVEL_WARNING_FXCU1 = 17
        LEVEL_WARNING_FIN = 18
    End Enum

    Enum ESTADO_LIBRERIA
        LIBRERIA_BUENA = 1
        LIBRERIA_LEVE = 2
        LIBRERIA_GRAVE = 3
        LIBRERIA_FATAL = 4
        LIBRERIA_MALA = 5
        LIBRERIA_DESCARTADA = 6
    End Enum

    Enum CompareMethod
        Binary = 0
        Text = 1
    End Enum

    Enum FileAttribute As Integer
        Normal = 0
        [ReadOnly] = 1
        Hidden = 2
        System = 3
        Volume = 4
        Directory = 5
        Archive = 6
        [Alias] = 7
    End Enum

    ' Enumeration of the different intervals that DateDiff supports.
    Enum DateInterval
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

    Enum FirstDayOfWeek
        System = 0
        Sunday = 1
        Monday = 2
        Tuesday = 3
        Wednesday = 4
        Thursday = 5
        Friday = 6
        Saturday = 7
    End Enum

    Enum FirstWeekOfYear
        System = 0
        Jan1 = 1
        FirstFourDays = 2
        FirstFullWeek = 3
    End Enum
#End Region

    Public Function IsNull(ByVal valor As Object) As Boolean
        ' Only DBNull counts as null here; Nothing and empty strings return False.
        If DBNull.Value.Equals(valor) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Inputs -29, -30 and -31 become 23000 minus the input (for example, -30 gives 23030). Inputs
    ''' 27 to 31 become 32600 plus the input (for example, 30 gives 32630). -2 gives 4326 and -1
    ''' gives 4230. Every other value is returned unchanged, so an input already in output form,
    ''' such as 23030, passes straight through.
    ''' </summary>
    Public Function EPSG(proye As Integer) As Integer
        Select Case proye
            Case -31
                Return 23031
            Case -30
                Return 23030
            Case -29
                Return 23029
            Case -2
                Return 4326
            Case -1
                Return 4230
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
    ''' Values live under HKEY_CURRENT_USER\Software\VB and VBA Program Settings\AppName\Section, in
    ''' the value named Key.
    ''' </summary>
    Public Function GetSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, Optional ByVal [Default] As String = "") As String
        Try
            Dim RegValue As Object
            RegValue = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & AppName & "\" & Section, Key, [Default])
            ' Registry.GetValue returns Nothing when the key path does not exist and returns
            ' [Default] when only the value is missing, so both cases end up returning [Default].
            If RegValue Is Nothing Then
                GetSetting = [Default]
            Else
                GetSetting = RegValue
            End If

        Catch ex As Exception
            ' After ShowError the function result was never assigned, so the caller gets Nothing.
            ShowError("GetSetting", ex, True)
        End Try

    End Function

    Public Function DeleteSetting(ByVal AppName As String, Optional ByVal Section As String = Nothing, Optional ByVal Key As String = Nothing) As Boolean

        Try

            Dim cuKey As Object = Microsoft.Win32.Registry.CurrentUser
            ' Empty parts are left out. AppName "X" with Section "S" targets …\VB and VBA Program
            ' Settings\X\S, while an empty AppName and Section target the settings root itself.
            Dim subKey As String = "HKEY_CURRENT_USER\Software\VB and VBA Program Settings" & If(String.IsNullOrEmpty(AppName), "", "\" & AppName) & If(String.IsNullOrEmpty(Section), "", "\" & Section)
            ' DeleteSubKeyTree and OpenSubKey on CurrentUser take paths relative to the hive, so
            ' the "HKEY_CURRENT_USER\" prefix is cut off, which leaves "Software\VB and VBA
            ' Program Settings\…".
            Dim rutaRelativa As String = subKey.Substring("HKEY_CURRENT_USER\".Length)

            ' With no Key given, the section is deleted when it exists; with a Key, when that
            ' value is not empty. Otherwise nothing is deleted, and False is returned.
            Dim valor As Object = My.Computer.Registry.GetValue(subKey, Key, "")
            ' AndAlso binds tighter than OrElse, so this reads as (Key empty AndAlso valor IsNot
            ' Nothing) OrElse valor <> "".
            If String.IsNullOrEmpty(Key) AndAlso valor IsNot Nothing OrElse valor <> "" Then
                If String.IsNullOrEmpty(Key) Then
                    cuKey.DeleteSubKeyTree(rutaRelativa)
                    Return True
                Else
                    ' The key is opened writable (True) because DeleteValue fails on a read-only
                    ' key. When Key is not among the value names, the function falls through and
                    ' returns False.
                    Using savekey = cuKey.OpenSubKey(rutaRelativa, True)

                        If savekey.GetValueNames().Contains(Key) Then
                            savekey.DeleteValue(Key)
                            Return True
                        End If
                    End Using
                End If
            End If
        Catch ex As Exception
            ShowError("DeleteSetting", ex, True)
        End Try

    End Function

    Public Sub SaveSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, ByVal Setting As String)
        Try
            ' Registry.SetValue creates any missing keys on the path, and Setting is stored as a
            ' string value.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & AppName & "\" & Section, Key, Setting)

        Catch ex As Exception
            ShowError("SaveSetting", ex, True)
        End Try

    End Sub
    ''' <summary>
    ''' A DateTime argument cannot be Nothing, so Year, Month and Day simply return that part of the
    ''' date.
    ''' </summary>
    Public Function Year(ByVal fecha As DateTime) As Integer
        Try
            Year = fecha.Year
        Catch ex As Exception
            ShowError("Year", ex, True)
        End Try
    End Function

    Public Function Month(ByVal fecha As DateTime) As Integer
        Try
            Month = fecha.Month
        Catch ex As Exception
            ShowError("Month", ex, True)
        End Try
    End Function

    Public Function Day(ByVal fecha As DateTime) As Integer
        Try
            Day = fecha.Day
        Catch ex As Exception
            ShowError("Day", ex, True)
        End Try
    End Function

    Public Function isDate(ByVal Fecha As String) As Boolean
        Try
            Dim vFecha As DateTime

            ' Dashes are replaced with slashes first, so the exact parse below can accept either
            ' separator.
            Fecha = Replace(Fecha, "-", "/", 0, 0, 0)
            ' Day comes first under es-ES, so "05/03/…" is read as 5 March, not May 3.
            isDate = DateTime.TryParseExact(Fecha, "dd/MM/yyyy", New System.Globalization.CultureInfo("es-ES"), _
                                                System.Globalization.DateTimeStyles.None, vFecha)

            If Not isDate Then
                ' This fallback uses the current culture and its general formats, so strings such
                ' as a date with a time part can still count as dates.
                isDate = DateTime.TryParse(Fecha, vFecha)
            End If

        Catch ex As Exception
            ShowError("isDate", ex, True)
        End Try

    End Function

    ''' <summary>
    ''' The span is Date1 minus Date2, so the result is positive when Date1 is later.
    ''' </summary>
    Public Function DateDiff(ByVal Interval As DateInterval, ByVal Date1 As Date, ByVal Date2 As Date, Optional ByVal DayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday, Optional ByVal WeekOfYear As FirstWeekOfYear = FirstWeekOfYear.Jan1) As Integer

        ' Subtract them and return the interval in proper form.

        Select Case Interval

            Case DateInterval.Day

                ' TimeSpan.Days truncates toward zero: a span of 1 day 23 h gives 1, and a span of
                ' -1 day 12 h gives -1.
                Return Date1.Subtract(Date2).Days

            Case DateInterval.DayOfYear

                MessageBox.Show("Sin Programar")

            Case DateInterval.Hour

                ' Whole days are turned into hours and the leftover hours are added: 1 day 5 h 30
                ' min gives 24 + 5 = 29.
                Return (Date1.Subtract(Date2).Days * 24) + Date1.Subtract(Date2).Hours

            Case DateInterval.Minute

                ' Using the same span, 29 h × 60 + 30 min gives 1770.
                Return (((Date1.Subtract(Date2).Days * 24) + Date1.Subtract(Date2).Hours) * 60) + Date1.Subtract(Date2).Minutes

            Case DateInterval.Month

                MessageBox.Show("Sin Programar")

            Case DateInterval.Quarter

                MessageBox.Show("Sin Programar")

            Case DateInterval.Second

                ' Using the same span, 1770 min × 60 plus the leftover seconds.
                Return ((((Date1.Subtract(Date2).Days * 24) + Date1.Subtract(Date2).Hours) * 60) + Date1.Subtract(Date2).Minutes) * 60 + Date1.Subtract(Date2).Seconds

            Case DateInterval.Weekday

                MessageBox.Show("Sin Programar")

            Case DateInterval.WeekOfYear

                MessageBox.Show("Sin Programar")

            Case DateInterval.Year

                ' Only the calendar years are compared, so two moments one day apart across New
                ' Year give 1.
                Return Date1.Year - Date2.Year

        End Select

    End Function

    ''' <summary>
    ''' Both TruePart and FalsePart are evaluated by the caller before the call, and the result is
    ''' typed Object, so callers cast it.
    ''' </summary>
    Public Function IIf(ByVal Expression As [Boolean], ByVal TruePart As Object, ByVal FalsePart As Object) As Object
        Try
            If Expression Then
                Return TruePart
            Else
                Return FalsePart
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function CreateObject(ByVal ProgId As String, Optional ByVal ServerName As String = "") As Object
        Try
            ' There is no COM: a class of the program whose ProgId attribute or full name fits is
            ' made. ServerName is ignored. None fitting gives Nothing.
            Dim tipo = AppDomain.CurrentDomain.GetAssemblies().SelectMany(Function(a) a.GetTypes()).FirstOrDefault(
                Function(t) UCase(t.FullName) = UCase(ProgId) OrElse
                    t.GetCustomAttributes(GetType(System.Runtime.InteropServices.ProgIdAttribute), False).Any(Function(p) UCase(p.Value) = UCase(ProgId)))
            ' The first matching type in assembly enumeration order wins, and it needs a public
            ' parameterless constructor. If nothing matches, tipo is Nothing, CreateInstance
            ' throws, and the exception goes to ShowError.
            Return Activator.CreateInstance(tipo)
        Catch ex As System.Exception
            ShowError("CreateObject", ex, True)
            Return Nothing
        End Try
    End Function

    Public Function RGB(ByVal red As Integer,
                     ByVal green As Integer,
                     ByVal blue As Integer) As Integer
        Try
            ' ToOle ignores the alpha of 100 and packs red + green×256 + blue×65536, so RGB(0, 0,
            ' 255) gives 16711680. Components outside 0–255 make FromArgb throw, and the function
            ' then returns 0.
            Return System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(100, red, green, blue))
        Catch ex As Exception
            ShowError("RGB", ex, True)
        End Try
    End Function

    Public Function InputBox(ByVal prompt As String, Optional ByVal title As String = "SIGCA", Optional ByVal respDefault As String = "") As String

        Dim frmInput As New frmInputBox

        Try
            frmInput.Text = title
            frmInput.txtRespuesta.Text = respDefault
            frmInput.lblInfo.Text = prompt & vbCrLf & vbCrLf & vbCrLf & vbCrLf
            frmInput.txtRespuesta.SelectAll()
            ' ShowDialog blocks until the form closes. The answer is read from respuestaInput
            ' before Dispose, and an exception gives an empty string.
            frmInput.ShowDialog()
            Dim respuesta As String = frmInput.respuestaInput
            frmInput.Dispose()
            Return respuesta
        Catch ex As Exception
            frmInput.Dispose()
            Return ""
        End Try

    End Function

    Public Function MonthName(ByVal monthNum As Integer) As String
        Try
            ' Year 1 is only a carrier for the month. "MMM" gives the abbreviated name in the
            ' current culture. A monthNum outside 1–12 throws, and the function returns Nothing.
            Return New System.DateTime(1, monthNum, 1).ToString("MMM")
        Catch ex As Exception
            ShowError("MonthName", ex, True)
        End Try
    End Function

    Public Function PunteroAObjeto(ByVal Objeto As Object) As IntPtr
        Dim id As Long

        Dim gc As System.Runtime.InteropServices.GCHandle
        ' A pinned handle keeps the object from being moved by the garbage collector, so the
        ' address stays valid while the handle exists. Alloc throws for objects that are not
        ' blittable.
        gc = System.Runtime.InteropServices.GCHandle.Alloc(Objeto, Runtime.InteropServices.GCHandleType.Pinned)
        id = gc.AddrOfPinnedObject().ToInt64()

        Return New IntPtr(id)
    End Function

    Public Function DameEntorno(NombreBDD As String, NombreServidorSDE As String) As String

        DameEntorno = "PRO"
        Try

            ' The tests run in order, so a name containing both "DES" and "PRE" gives "DES". Only
            ' the name is upper-cased, but the searched texts are upper-case literals, so letter
            ' case in the name does not matter. For example, "bd_pre01" gives "PRE".
            If InStr(1, UCase(NombreBDD), "DES", General.CompareMethod.Binary) > 0 Then
                DameEntorno = "DES"
            ElseIf InStr(1, UCase(NombreBDD), "PRE", General.CompareMethod.Binary) > 0 Then
                DameEntorno = "PRE"
            ElseIf InStr(1, UCase(NombreBDD), "CLA", General.CompareMethod.Binary) > 0 Then
                DameEntorno = "CLA"
            ElseIf NombreBDD = "" Then
                If InStr(1, UCase(NombreServidorSDE), "DESAR", General.CompareMethod.Binary) > 0 Then
                    DameEntorno = "DES"
                ElseIf InStr(1, UCase(NombreServidorSDE), "PPRAC", General.CompareMethod.Binary) > 0 Then
                    DameEntorno = "PRE"
                ElseIf InStr(1, UCase(NombreServidorSDE), "CLA", General.CompareMethod.Binary) > 0 Then
                    DameEntorno = "CLA"
                Else
                    DameEntorno = "PRO"
                End If
            End If
        Catch ex As Exception
            ShowError("DameEntorno", ex, True)
        End Try
    End Function

    Public Function GetSistemaOperativo() As String

        Dim strSO As String
        Dim ofs As System.OperatingSystem
        ofs = System.Environment.OSVersion

        With ofs
            Select Case .Platform
                Case PlatformID.Win32Windows

                    ' Versions not listed under either platform leave strSO unassigned, so the
                    ' function returns Nothing. "S.O no conocido" is returned only for other
                    ' platforms.
                    Select Case .Version.Minor
                        Case 0
                            strSO = "Windows 95"
                        Case 10
                            If .Version.Build = 2222 Then
                                strSO = "Windows 98 Second Edition"
                            Else
                                strSO = "Windows 98"
                            End If
                        Case 90
                            strSO = "Windows Me"
                    End Select
                Case PlatformID.Win32NT
                    Select Case .Version.Major
                        Case 3
                            strSO = "Windows NT 3.51"
                        Case 4
                            strSO = "Windows NT 4.0"
                        Case 5
                            If .Version.Minor = 0 Then
                                strSO = "Windows 2000"
                            Else
                                strSO = "Windows XP"
                            End If
                        Case 6
                            ' Major version 6 with minor 0 or 3 falls into the Else branch, so
                            ' minor 3 is also reported as "Windows Vista".
                            If .Version.Minor = 1 Then
                                strSO = "Windows 7"
                            ElseIf .Version.Minor = 2 Then
                                strSO = "Windows Server 2012"
                            Else
                                strSO = "Windows Vista"
                            End If
                    End Select
                Case Else
                    strSO = "S.O no conocido"
            End Select
        End With
        Return strSO
    End Function

    Public Sub ClearMemory()

        Try
            Dim myProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
            ' Any failure of the trim is ignored, and the caller is not told.
            Call SetProcessWorkingSetSize(myProcess.Handle, -1, -1)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub LiberaMemoria()
    End Sub

    ''' <summary>
    ''' Walks the condition one character at a time. Text outside literal values is copied to the
    ''' query, and each value after =, &lt;, &gt; or a two-character operator is replaced by :Pn and
    ''' stored in order. For example, "N = 'AB'" gives {"N = :P1 ", "AB"}. Element 0 is the query
    ''' and elements 1..n are the values. If a literal has no closing quote, or an error occurs, the
    ''' whole condition comes back as the single element.
    ''' </summary>
    Public Function ParseQuery(ByVal Condicion As String) As String()

        Try

            Dim sQry As String = ""
            Dim cParametros As New Collection
            Dim contador As Integer = 1
            ' Mid is 1-based, so contador is the 1-based position of caracter and the loop ends
            ' once contador reaches Condicion.Length.
            Dim caracter As String = Mid(Condicion, contador, 1)
            Dim opcional2 As String

            Do
                sQry = sQry & caracter
                If caracter = "=" Or caracter = "<" Or caracter = ">" Then
                    ' A "<" or ">" followed by ">" or "=" is copied as one operator, so "<>", "<="
                    ' and ">=" are treated like "=".
                    If caracter = "<" Or caracter = ">" Then
                        opcional2 = Mid(Condicion, contador + 1, 1)
                        If opcional2 = ">" Or opcional2 = "=" Then
                            sQry = sQry & opcional2
                            contador = contador + 1
                        End If
                    End If
                    Dim param As String = ""
                    contador = contador + 1
                    caracter = Mid(Condicion, contador, 1)
                    ' Spaces after the operator stay in the query, so "ID = 5" keeps the space in
                    ' "ID = :P1".
                    Do While caracter = " " And contador < Condicion.Length
                        sQry = sQry & caracter
                        contador = contador + 1
                        caracter = Mid(Condicion, contador, 1)
                    Loop

                    If caracter = "'" Then
                        contador = contador + 1
                        caracter = Mid(Condicion, contador, 1)
                        Do While caracter <> "'" And contador < Condicion.Length
                            param = param & caracter
                            contador = contador + 1
                            caracter = Mid(Condicion, contador, 1)
                        Loop

                        ' The closing quote was never reached before the end of the string, so
                        ' nothing is split.
                        If caracter <> "'" Then
                            Dim sArray(0) As String
                            sArray(0) = Condicion
                            Return sArray

                        ElseIf contador = Condicion.Length Then

                            ' The closing quote is the last character, so the value is stored and
                            ' the walk ends here.
                            cParametros.Add(param, "", "")
                            sQry = sQry & ":P" & cParametros.Count & " "
                            Exit Do
                        Else
                            ' A literal '' would leave param empty and be skipped by the check
                            ' further down. This marker keeps it, and it is turned back into ""
                            ' just before it is stored.
                            If param = "" And caracter = "'" Then
                                param = "_STRING_VACIO_"
                            End If
                            contador = contador + 1
                            caracter = Mid(Condicion, contador, 1)
                            ' Two quotes in a row stand for one quote inside the literal. One "'"
                            ' is kept and reading goes on to the next quote.
                            If caracter = "'" Then
                                param = param & caracter
                                contador = contador + 1

                                caracter = Mid(Condicion, contador, 1)
                                Do While caracter <> "'" And contador < Condicion.Length
                                    param = param & caracter
                                    contador = contador + 1
                                    caracter = Mid(Condicion, contador, 1)
                                Loop

                                If contador = Condicion.Length Then
                                    cParametros.Add(param, "", "")
                                    sQry = sQry & ":P" & cParametros.Count & " "
                                    Exit Do
                                End If
                                contador = contador + 1
                                caracter = Mid(Condicion, contador, 1)

                                ' A quote straight after the second closing quote, meaning a
                                ' second doubled quote, makes the function return the condition
                                ' unsplit.
                                If caracter = "'" Then
                                    Dim sArray(0) As String
                                    sArray(0) = Condicion
                                    Return sArray
                                End If
                            End If
                        End If
                    Else
                        ' Values that EsNumero rejects, such as a column name in "A = B", get no
                        ' parameter, and their characters are copied as query text on later
                        ' passes.
                        If Not EsNumero(caracter) Then
                            param = ""
                        Else
                            ' A number ends at a space or ")". That ending character is not part
                            ' of param, and it is copied to the query on the next pass of the
                            ' outer loop.
                            Do While caracter <> " " And caracter <> ")"
                                param = param & caracter
                                If contador >= Condicion.Length Then
                                    Exit Do
                                Else
                                    contador = contador + 1
                                    caracter = Mid(Condicion, contador, 1)
                                End If
                            Loop

                            If contador = Condicion.Length Then
                                cParametros.Add(param, "", "")
                                sQry = sQry & ":P" & cParametros.Count

                                ' For example, "(ID=5)": after "5" the position reaches the final
                                ' ")", so param is "5" and the query becomes "(ID=:P1)".
                                If caracter = ")" Then
                                    sQry = sQry & caracter
                                End If
                                Exit Do

                            End If
                        End If

                    End If

                    ' A value that ends before the end of the string is stored here, and a space
                    ' follows the marker.
                    If param <> "" Then
                        If param = "_STRING_VACIO_" Then
                            param = ""
                        End If
                        cParametros.Add(param, "", "")

                        sQry = sQry & ":P" & cParametros.Count & " "

                    End If
                Else
                    If contador >= Condicion.Length Then
                        Exit Do
                    Else
                        contador = contador + 1
                        caracter = Mid(Condicion, contador, 1)
                    End If
                End If


            Loop

            ' The upper bound is cParametros.Count, so the array holds the query plus one slot per
            ' value. The 1-based Collection items map straight onto indices 1..Count.
            Dim queryResult As String() = New String((cParametros.Count)) {}

            queryResult(0) = sQry
            For zz As Integer = 1 To cParametros.Count
                queryResult(zz) = cParametros(zz)
            Next

            Return queryResult
        Catch ex As Exception
            ShowError("ParseQuery " & vbCrLf & Condicion, ex, False)

            Dim sArray(0) As String
            sArray(0) = Condicion
            Return sArray
        End Try
    End Function

    ''' <summary>
    ''' Builds the column set from the RecordSet's TableDesc, then copies every record into a row of
    ''' a new DataTable. Nothing in gives Nothing out, and any exception is shown and also gives
    ''' Nothing.
    ''' </summary>
    Public Function Recset2Datatable(nRecSet As RecordSet) As Data.DataTable

        Try
            If nRecSet Is Nothing Then
                Return Nothing

            Else
                Dim numCampo As Integer
                Dim descTabla As TableDesc = nRecSet.TableDesc
                Dim cNombres As New Collection
                Dim pNombre As Object

                For numCampo = 0 To descTabla.FieldCount - 1
                    cNombres.Add(Trim(descTabla.FieldName(numCampo)), "", "")
                Next
                ' NINTERNO and SHAPE are always appended after the real fields, so the table has
                ' both columns even when TableDesc does not list them.
                cNombres.Add("NINTERNO", "", "")
                cNombres.Add("SHAPE", "", "")
                Recset2Datatable = New Data.DataTable

                For Each pNombre In cNombres

                    Select Case UCase(Trim(pNombre))
                        Case "FEATUREID"
                            Recset2Datatable.Columns.Add("FEATUREID", System.Type.GetType("System.Int32"))
                            Continue For
                        Case "NINTERNO"
                            ' The existence check stops a NINTERNO or SHAPE that appears both in
                            ' TableDesc and in the appended names from being added twice. The
                            ' column keeps its first position.
                            If Recset2Datatable.Columns("NINTERNO") Is Nothing Then
                                Recset2Datatable.Columns.Add("NINTERNO", System.Type.GetType("System.Int32"))
                            End If
                            Continue For
                        Case "SHAPE"
                            If Recset2Datatable.Columns("SHAPE") Is Nothing Then
                                Recset2Datatable.Columns.Add(UCase(Trim(pNombre)), System.Type.GetType("System.Object"))
                            End If
                            Continue For
                        Case "EXTENT"
                            Recset2Datatable.Columns.Add(UCase(Trim(pNombre)), System.Type.GetType("System.Object"))
                            Continue For
                        Case Else
                            ' The type follows the field type: moLong becomes Int32, moDouble
                            ' becomes Double and moString becomes String. A field of any other
                            ' type gets no column, so its values are not copied.
                            For numCampo = 0 To descTabla.FieldCount - 1
                                If UCase(Trim(descTabla.FieldName(numCampo))) = UCase(Trim(pNombre)) Then
                                    Select Case descTabla.FieldType(numCampo)
                                        Case FieldTypeConstants.moLong
                                            Recset2Datatable.Columns.Add(descTabla.FieldName(numCampo), System.Type.GetType("System.Int32"))
                                        Case FieldTypeConstants.moDouble
                                            Recset2Datatable.Columns.Add(descTabla.FieldName(numCampo), System.Type.GetType("System.Double"))
                                        Case FieldTypeConstants.moString
                                            Recset2Datatable.Columns.Add(descTabla.FieldName(numCampo), System.Type.GetType("System.String"))
                                    End Select
                                    Exit For
                                End If
                            Next
                    End Select
                Next
                ' Copying always starts from the first record, whatever the RecordSet's current
                ' position was.
                nRecSet.MoveFirst()

                While Not nRecSet.EOF
                    Recset2Datatable.Rows.Add()
                    Dim numFila As Integer
                    Dim numColumna As Integer
                    Dim pColumna As Data.DataColumn

                    numFila = Recset2Datatable.Rows.Count - 1
                    numColumna = 0
                    Dim Valores(Recset2Datatable.Columns.Count - 1) As Object

                    For Each pColumna In Recset2Datatable.Columns
                        ' Caption defaults to the column name, so each column is looked up in the
                        ' RecordSet under its own name.
                        Select Case UCase(pColumna.Caption)
                            Case "FEATUREID"
                                Valores(numColumna) = nRecSet.fields("FeatureID").Value
                                Recset2Datatable.Rows.Item(numFila).Item("FeatureID") = nRecSet.fields("FeatureID").Value
                                Continue For
                            Case "NINTERNO"
                                Valores(numColumna) = nRecSet.fields("NINTERNO").Value
                                Recset2Datatable.Rows.Item(numFila).Item("NINTERNO") = nRecSet.fields("NINTERNO").Value
                                Continue For
                            Case "SHAPE"
                                Valores(numColumna) = nRecSet.fields("SHAPE").Value
                                Recset2Datatable.Rows.Item(numFila).Item("SHAPE") = nRecSet.fields("SHAPE").Value
                                Continue For
                            Case Else
                                ' Null fields are skipped, so the cell keeps DBNull. FEATUREID,
                                ' NINTERNO and SHAPE above are copied without this check.
                                If Not DBNull.Value.Equals(nRecSet.fields(pColumna.Caption).Value) Then
                                    Valores(numColumna) = nRecSet.fields(pColumna.Caption).Value
                                    Recset2Datatable.Rows.Item(numFila).Item(pColumna.Caption) = nRecSet.fields(pColumna.Caption).Value
                                End If
                        End Select
                        numColumna += 1
                    Next
                    nRecSet.MoveNext()
                End While
            End If

        Catch ex As Exception
            ShowError("Recset2Datatable", ex, True)
            Return Nothing

        End Try

    End Function

End Module
