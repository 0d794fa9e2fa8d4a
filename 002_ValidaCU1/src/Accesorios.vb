' Gathers helpers: Win32 window calls, building filter strings from delegation, municipality and
' two code fragments, finding per-municipality folders on disk, and picking DataTable rows whose
' bounding box overlaps a shape. Window search runs EnumWindows, whose callback fills two parallel
' collections of handles and titles. The title is then matched exactly, then by prefix, then as a
' substring. Both folder lookups search a root for subfolders named with a two-digit delegation
' and three-digit municipality prefix. Each keeps its last result in module fields, so a repeat
' call with the same inputs returns without touching disk or database.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.xml
Imports System.IO

Imports CatObjects
Imports ValidaCU1.modTrazas
Imports ValidaCU1.modFunciones
Imports ValidaCU1.modCadenas
Imports ValidaCU1.modCatObjects
Imports ValidaCU1.modGeneral
Imports ValidaCU1.modRutinasOracle
Imports System.Data


Partial Public Module Accesorios


    <DllImport("User32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Function SetWindowPos(ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    End Function

    <DllImport("User32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Function SetParent(ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer
    End Function

    ''' <summary>
    ''' These are SetWindowPos flag bits and the insert-after handle; HWND_TOPMOST (-1) puts a
    ''' window above all non-topmost windows.
    ''' </summary>
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const SWP_NOMOVE As Integer = &H2
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const SWP_SHOWWINDOW As Integer = &H40
    Private Const SWP_NOOWNERZORDER As Integer = &H200
    Private Const HWND_TOPMOST As Integer = -1
    ''' <summary>
    ''' Combining NOSIZE, NOMOVE, NOACTIVATE and SHOWWINDOW means a SetWindowPos call with these
    ''' flags keeps position and size, shows the window and does not activate it, so only z-order
    ''' and visibility change.
    ''' </summary>
    Public Const SWP_FLAGS As Integer = SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOACTIVATE Or SWP_SHOWWINDOW

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Propiedades de los colores de fondo del formulario
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Const colorDiferente As Integer = &HBFE5FF
    Public Const colorBaja As Integer = &HF2F2F2
    Public Const colorAlta As Integer = &HE5F2CC
    Public Const ColorFondo As Integer = &H80000002
    Public Const colorDiferenteFuerte As Integer = &H99FF
    Public Const colorBajaFuerte As Integer = &HCCCCCC
    Public Const colorAltaFuerte As Integer = &H99CC33
    Public Const colorDiferenteConstru As Integer = &HFFFF

    ''' <summary>
    ''' These are nCmdShow values for ShowWindow; SW_MAXIMIZE and SW_SHOWMAXIMIZED share the value
    ''' 3.
    ''' </summary>
    Public Const SW_HIDE As Integer = 0
    Public Const SW_SHOWNORMAL As Integer = 1
    Public Const SW_SHOWMINIMIZED As Integer = 2
    Public Const SW_MAXIMIZE As Integer = 3
    Public Const SW_SHOWMAXIMIZED As Integer = 3
    Public Const SW_SHOWNOACTIVATE As Integer = 4
    Public Const SW_SHOW As Integer = 5
    Public Const SW_MINIMIZE As Integer = 6
    Public Const SW_SHOWMINNOACTIVE As Integer = 7
    Public Const SW_SHOWNA As Integer = 8
    Public Const SW_RESTORE As Integer = 9

    <DllImport("User32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Function ShowWindow(ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    End Function

    <DllImport("User32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Function SetForegroundWindow(ByVal hwnd As Integer) As Integer
    End Function


    ''' <summary>
    ''' EnumWindows calls the delegate once per top-level window before returning; the lParam passed
    ''' here is 0 and the callback ignores it.
    ''' </summary>
    <DllImport("user32.dll")> _
    Public Function EnumWindows(ByVal lpfn As EnumWindowsDelegate, ByVal lParam As Integer) As Boolean
    End Function
    ''' <summary>
    ''' These are parallel lists: item i of the handle list belongs to item i of the title list.
    ''' GetVentanaWindows recreates both and EnumWindowsProc fills them.
    ''' </summary>
    Private ColVentanasWindows As Collection
    Private ColNombresWindows As Collection

    <DllImport("user32.dll")> _
    Public Function EnumChildWindows(ByVal hWndParent As IntPtr, ByVal lpEnumFunc As EnumWindowsDelegate, ByVal lParam As Integer) As Integer
    End Function

    <DllImport("user32.dll")> _
    Public Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer
    End Function

    Private colWin As New System.Collections.Specialized.StringDictionary

    ''' <summary>
    ''' Returns the fixed prefix "SDC" whatever arguments are passed.
    ''' </summary>
    Public Function DamePrefijoSDE(ByVal PrefijoAntiguo As String, ByVal ConexionCarto As Object) As String
        Try
            Return "SDC"
        Catch ex As Exception
            Return PrefijoAntiguo
        End Try
    End Function

    ''' <summary>
    ''' Builds a filter string, not a full query. For example, Del "8", Mun "19", Pcat1 "1234567"
    ''' gives DELEGACIO=8 and MUNICIPIO=19 AND PCAT1 = '1234567' and ((MASA='12345' and
    ''' PARCELA='67') or (MASA='1234' and PARCELA='567')).
    ''' </summary>
    Public Function QueryRefCat(ByVal Del As String, ByVal Mun As String, ByVal Pcat1 As String, ByVal Pcat2 As String) As String
        Try
            Del = Trim(Del) : Mun = Trim(Mun)
            Pcat1 = UCase(Trim(Pcat1))
            Pcat2 = UCase(Trim(Pcat2))
            ' A non-numeric delegation or municipality is dropped, not quoted, because both are
            ' written into the filter as bare numbers.
            If Not IsNumeric(Del) Then Del = ""
            If Not IsNumeric(Mun) Then Mun = ""
            ' Single quotes are doubled so the fragments can sit inside quoted literals in the
            ' filter.
            Pcat1 = Pcat1.Replace("'", "''")
            Pcat2 = Pcat2.Replace("'", "''")

            QueryRefCat = ""

            If Del <> "" Then
                QueryRefCat = "DELEGACIO=" & Del
                ' The municipality is used only when a delegation is also given.
                If Mun <> "" Then
                    If QueryRefCat <> "" Then QueryRefCat = QueryRefCat & " and "
                    QueryRefCat = QueryRefCat & "MUNICIPIO=" & Mun
                End If
            End If

            ' A 7-character fragment also gets an exact match on its own column (PCAT1 or PCAT2).
            If Len(Pcat1) = 7 Then
                If QueryRefCat = "" Then
                    QueryRefCat = "PCAT1 = '" & Pcat1 & "' "
                Else
                    QueryRefCat = QueryRefCat & " AND " & "PCAT1 = '" & Pcat1 & "' "
                End If
            End If
            If Len(Pcat2) = 7 Then
                If QueryRefCat = "" Then
                    QueryRefCat = "PCAT2 = '" & Pcat2 & "'"
                Else
                    QueryRefCat = QueryRefCat & " AND " & "PCAT2 = '" & Pcat2 & "'"
                End If
            End If
            ' When both fragments have 7 characters, only the exact PCAT1/PCAT2 clauses are used,
            ' plus delegation and municipality.
            If Len(Pcat1) = 7 And Len(Pcat2) = 7 Then Exit Function

            ' Below 4 characters, Pcat1 becomes a prefix match on MASA; an empty Pcat1 adds
            ' nothing.
            If Len(Pcat1) < 4 Then
                If Pcat1 <> "" Then
                    If QueryRefCat <> "" Then QueryRefCat = QueryRefCat & " and "
                    QueryRefCat = QueryRefCat & "MASA like '" & Pcat1 & "%'"
                End If
            Else
                ' Pcat1 is read two ways, ORed together. B takes 5 characters as MASA and the next
                ' 1–2 as PARCELA, and A takes 4 as MASA and up to 3 as PARCELA. For "ABCDEF": B is
                ' MASA='ABCDE' and PARCELA LIKE 'F%', and A is MASA='ABCD' and PARCELA LIKE 'EF%'.
                Dim cPorComA, cPorComB As String
                If Len(Pcat1) >= 5 Then
                    cPorComB = "MASA='" & Left(Pcat1, 5) & "'"
                    If Len(Pcat1) > 5 Then
                        If Len(Pcat1) < 7 Then
                            cPorComB = cPorComB & " and PARCELA LIKE '" & Mid(Pcat1, 6, 1) & "%'"
                        Else
                            cPorComB = cPorComB & " and PARCELA='" & Mid(Pcat1, 6, 2) & "'"
                        End If
                    End If
                Else
                    ' With exactly 4 characters, B becomes a prefix match while A still requires
                    ' MASA equal to all four.
                    cPorComB = "MASA LIKE '" & Pcat1 & "%'"
                End If

                If Len(Pcat1) >= 4 Then
                    cPorComA = "MASA='" & Left(Pcat1, 4) & "'"
                    If Len(Pcat1) > 4 Then
                        If Len(Pcat1) < 7 Then
                            cPorComA = cPorComA & " and PARCELA LIKE '" & Mid(Pcat1, 5, Len(Pcat1) - 4) & "%'"
                        Else
                            cPorComA = cPorComA & " and PARCELA='" & Mid(Pcat1, 5, 3) & "'"
                        End If
                    End If
                Else
                    cPorComA = "MASA LIKE '" & Pcat1 & "%'"
                End If
                If QueryRefCat <> "" Then QueryRefCat = QueryRefCat & " and "
                QueryRefCat = QueryRefCat & "((" & cPorComB & ") or (" & cPorComA & "))"
            End If

            ' Pcat2 is matched against hoja: exact at 7 characters, otherwise as a prefix. So a
            ' 7-character Pcat2 alone yields both PCAT2= and hoja= clauses.
            If Len(Pcat2) > 0 Then
                If QueryRefCat <> "" Then QueryRefCat = QueryRefCat & " and "
                If Len(Pcat2) = 7 Then
                    QueryRefCat = QueryRefCat & "hoja = '" & Pcat2 & "'"
                Else
                    QueryRefCat = QueryRefCat & "hoja LIKE '" & Pcat2 & "%'"
                End If
            End If
        Catch ex As Exception
            ' On any error the caller gets an empty filter.
            QueryRefCat = ""
            ShowError("QueryRefCat", ex, False)
        End Try
    End Function

    ''' <summary>
    ''' These fields cache the last delegation and municipality passed to
    ''' NombreDirectorioMunicipioOracle, plus the seven folders it found. They start at 0, so a
    ''' first call with both codes 0 returns the unset cache without querying.
    ''' </summary>
    Private AntCodDel, AntCodMun As Integer
    Private AntdirEscan, AntdirMapas, AntdirOrtos, AntdirPonen As String
    Private AntdirPorci, AntdirRedes, antdirRestri As String

    ''' <summary>
    ''' Results come only through the ByRef folder arguments. When there is no package or its
    ''' connector type is not "SDO", the arguments are left untouched.
    ''' </summary>
    Public Function NombreDirectorioMunicipioOracle(ByVal CodigoDelegacion As Integer, ByVal CodigoMunicipio As Integer, _
              ByRef dirEscaneado As String, ByRef dirMapas As String, ByRef dirOrtos As String, _
              ByRef dirPonencias As String, ByRef dirPorciones As String, ByRef dirRedes As String, ByRef dirRestringido As String)
        Try

            If G_Paquete Is Nothing OrElse G_Paquete.TipoCartoConnector <> "SDO" Then Exit Function

            If CodigoDelegacion = AntCodDel And CodigoMunicipio = AntCodMun Then
                dirEscaneado = AntdirEscan : dirMapas = AntdirMapas : dirOrtos = AntdirOrtos
                dirPonencias = AntdirPonen : dirPorciones = AntdirPorci : dirRedes = AntdirRedes
                dirRestringido = antdirRestri
                Exit Function
            End If

            ' The row is chosen by delegation alone; the municipality is used only in the
            ' folder-name pattern. An empty result makes Rows(0) throw into the outer handler, so
            ' the cache is not updated.
            Dim Tabla As DataTable = ejecutaQuery("Select escaneado,mapas,ortos,ponencias,porciones,redes,restringido " & _
                                                  "from SDC.OPCIONESSIGCA where delegacio = " & CodigoDelegacion, _
                                                  G_Paquete.ODBCCartoConnector, 0, False)

            Dim DAct As DataRow = Tabla.Rows(0)
            Dim nDel, nMun As String
            ' Codes are zero-padded so, for example, delegation 8 and municipality 19 search for
            ' subfolders matching "08019*".
            nDel = CodigoDelegacion.ToString.PadLeft(2, "0"c)
            nMun = CodigoMunicipio.ToString.PadLeft(3, "0"c)
            ' Each column holds a root folder. The first subfolder matching the prefix goes, with
            ' a trailing backslash, to the output named by that column. A root that cannot be
            ' listed is reported and skipped, and that output keeps its incoming value.
            For Each Col As DataColumn In Tabla.Columns
                Dim Dir As String = DAct(Col.ColumnName).ToString()
                Try
                    Dim di As String
                    For Each di In System.IO.Directory.GetDirectories(Dir, nDel & nMun & "*")
                        If Right(di, 1) <> "\" Then
                            Select Case UCase(Col.ColumnName)
                                Case "ESCANEADO" : dirEscaneado = di & "\"
                                Case "MAPAS" : dirMapas = di & "\"
                                Case "ORTOS" : dirOrtos = di & "\"
                                Case "PONENCIAS" : dirPonencias = di & "\"
                                Case "PORCIONES" : dirPorciones = di & "\"
                                Case "REDES" : dirRedes = di & "\"
                                Case "RESTRINGIDO" : dirRestringido = di & "\"
                            End Select
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    ShowError("NombreDirectorioMunicipioOracle", ex, True)
                End Try
            Next

            ' The cache is stored even if some roots failed, so a repeat call returns the same
            ' partial result.
            AntCodDel = CodigoDelegacion : AntCodMun = CodigoMunicipio
            AntdirEscan = dirEscaneado : AntdirMapas = dirMapas : AntdirOrtos = dirOrtos
            AntdirPonen = dirPonencias : AntdirPorci = dirPorciones : AntdirRedes = dirRedes
            antdirRestri = dirRestringido

        Catch ex As Exception
            ShowError("NombreDirectorioMunicipioOracle", ex, False)
        End Try
    End Function

    ' Dado el directorio raíz donde tenemos todas las delegaciones y municipios obtiene el que le corresponde al número 
    ' de delegación y municipio que le pasemos.
    Private dNomRaizOk As String
    ''' <summary>
    ''' These fields hold the root, codes and folder found by the last successful
    ''' NombreDirectorioMunicipio call.
    ''' </summary>
    Private codDelOk, codMunOk As Integer
    Private NomMunicipio As String

    ''' <summary>
    ''' Returns the first subfolder of Raiz whose name starts with the padded codes, ending in a
    ''' backslash, or "" if none exists or any error occurs. The cache is checked with a
    ''' case-insensitive root comparison.
    ''' </summary>
    Public Function NombreDirectorioMunicipio(ByVal Raiz As String, ByVal CodigoDelegacion As Integer, ByVal CodigoMunicipio As Integer)
        On Error GoTo lError

        If UCase(dNomRaizOk) = UCase(Raiz) And CodigoDelegacion = codDelOk And CodigoMunicipio = codMunOk Then
            NombreDirectorioMunicipio = NomMunicipio
            Exit Function
        End If
        NombreDirectorioMunicipio = ""
        If Raiz = "" Then Exit Function
        Dim NomDif As String = Trim(Raiz)
        ' One trailing backslash is removed so the root can be passed to GetDirectories and
        ' rebuilt with "\".
        If Right(NomDif, 1) = "\" Then NomDif = Left(NomDif, Len(NomDif) - 1)

        ' Existence is checked only when the root differs from the cached one; a known root with
        ' new codes skips the check.
        If UCase(Raiz) <> UCase(dNomRaizOk) Then
            If Not Directory.Exists(NomDif & "\") Then Exit Function
        End If

        Dim substrDels As String = CodigoDelegacion.ToString("00")
        Dim substrMuns As String = CodigoMunicipio.ToString("000")

        Dim OneMun As String

        Dim nombreMunicipio As String = ""
        For Each OneMun In Directory.GetDirectories(NomDif, substrDels & substrMuns & "*")
            If Right(OneMun, 1) <> "\" Then
                nombreMunicipio = OneMun & "\"
                Exit For
            End If
        Next

        ' A miss returns "" and leaves the cache holding the previous successful lookup.
        If nombreMunicipio = "" Then Exit Function

        NombreDirectorioMunicipio = nombreMunicipio

        dNomRaizOk = Raiz
        codDelOk = CodigoDelegacion
        codMunOk = CodigoMunicipio
        NomMunicipio = NombreDirectorioMunicipio

        Exit Function
lError:
        NombreDirectorioMunicipio = ""
    End Function

    ' A partir del texto de una ventana busca la ventana que lo tiene 
    ' en el titulo y retorna su hWnd.
    Public Function GetVentanaWindows(ByVal NombreVentana As String) As Integer
        Try
            ' Fresh collections per call keep titles from earlier enumerations out of the match.
            ColVentanasWindows = New Collection
            ColNombresWindows = New Collection

            GetVentanaWindows = 0
            ' EnumWindows runs the callback for every window synchronously, so both collections
            ' are complete before the matching loops run.
            Dim Rdo As Boolean = EnumWindows(AddressOf EnumWindowsProc, 0)

            Dim i As Integer
            ' First pass, an exact match ignoring case and surrounding spaces; the first hit in
            ' enumeration order wins, and 0 is returned if no pass matches.
            For i = 1 To ColNombresWindows.Count
                If UCase(Trim(NombreVentana)) = UCase(Trim(ColNombresWindows(i))) Then
                    GetVentanaWindows = ColVentanasWindows(i)
                    Exit Function
                End If
            Next
            ' Second pass, a prefix match: the trimmed title's first Len(NombreVentana) characters
            ' must equal the name, so "Sigca" matches a title "SIGCA 3 - mapa".
            For i = 1 To ColNombresWindows.Count
                If UCase(Trim(NombreVentana)) = Mid(UCase(Trim(ColNombresWindows(i))), 1, Len(NombreVentana)) Then
                    GetVentanaWindows = ColVentanasWindows(i)
                    Exit Function
                End If
            Next

            ' Third pass, the name anywhere in the title; InStr returns a position, and any
            ' nonzero value counts as true.
            For i = 1 To ColNombresWindows.Count
                If InStr(1, UCase(Trim(ColNombresWindows(i))), UCase(NombreVentana), General.CompareMethod.Binary) Then
                    GetVentanaWindows = ColVentanasWindows(i)
                    Exit Function
                End If
            Next

        Catch ex As Exception
            ' On error a message box is shown and 0 is returned.
            MessageBox.Show("Error obteniendo los datos de SIGECA", "Sigca 3", MessageBoxButtons.OK)
        End Try
    End Function

    ''' <summary>
    ''' Returns True every time so the enumeration continues through all windows.
    ''' </summary>
    Private Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal parametro As Integer) As Boolean
        'Ventana sin título ==> retorna true
        Dim sb As New StringBuilder(New String(" "c, 256))
        ' The buffer holds 256 characters including the terminator, so longer titles are cut to
        ' 255 characters.
        Dim n As Integer = GetWindowText(hWnd, sb, sb.Length)
        ' A zero length means no title or a failed read; the window is skipped without stopping
        ' the enumeration.
        If n = 0 Then Return True
        Dim titulo As String = sb.ToString().Substring(0, n)
        If titulo <> Nothing AndAlso titulo.Length > 0 Then
            ' Handle and title are added in the same step so their indexes stay paired.
            ColVentanasWindows.Add(hWnd.ToInt32, "", "")
            ColNombresWindows.Add(titulo, "", "")
        End If
        Return True
    End Function

    ''' <summary>
    ''' The signature matches the EnumWindows callback: window handle, caller value, and a Boolean
    ''' to continue.
    ''' </summary>
    Public Delegate Function EnumWindowsDelegate(ByVal hWnd As IntPtr, ByVal parametro As Integer) As Boolean

    ''' <summary>
    ''' Strips leading zeros and spaces but always keeps the last character: "00120" gives "120",
    ''' "0000" gives "0", and texts of 0 or 1 characters come back unchanged.
    ''' </summary>
    Public Function NoCeros(ByVal texto As String) As String
        Dim Carac As String
        Dim Con As Integer
        Dim Lon As Integer = Len(texto)
        If Lon <= 1 Then Return texto
        ' The loop stops one short of the end so the final character is never examined or removed;
        ' Right(texto, Lon - Con + 2) keeps everything from position Con.
        Lon = Lon - 1
        For Con = 1 To Lon
            Carac = Mid(texto, Con, 1)
            If Carac <> "0" And Carac <> " " Then
                Return Right(texto, Lon - Con + 2)
            End If
        Next Con
        Return Right(texto, 1)
    End Function

    ''' <summary>Dado un shape y un datatable con coordenada X,Y te devuelve los registros del datatable
    ''' en las que X,Y están dentro del shape.
    ''' Si el Qry está relleno, además se debe cumplir la condición del Qry</summary>
    ''' <param name="nRecSet">Datatable en el que buscar</param>
    ''' <param name="Shape">Polígono de búsqueda</param>
    ''' <param name="Qry">Condición adicional</param>
    ''' <param name="conDecimales">Hace que no trabaje a nivel de pixel (menor escala permitida por geográficos)</param>
    Public Function SearchShapeDatatable(ByRef nRecSet As DataTable, ByVal Shape As Object, ByVal Qry As String, Optional ByVal conDecimales As Boolean = False) As DataRow()
        ' The shape is late-bound. A polygon contributes its extent, a rectangle is used as is,
        ' and a point becomes a box 0.01 units wide on each side.
        Try
            Dim eExt As Rectangle
            If TypeOf Shape Is Polygon Then
                eExt = Shape.Extent
            ElseIf TypeOf Shape Is Rectangle Then
                eExt = Shape
            ElseIf TypeOf Shape Is Point Then
                eExt = New Rectangle
                eExt.Left = Shape.X - 0.01
                eExt.Right = Shape.X + 0.01
                eExt.Bottom = Shape.Y - 0.01
                eExt.Top = Shape.Y + 0.01
            End If
            Dim Left, Right, Bottom, Top As Double
            ' Without decimals the box is widened outward to whole units, for example Left 10.3 to
            ' 10 and Right 12.1 to 13.
            If Not conDecimales Then
                Left = Math.Floor(eExt.Left)
                Right = Math.Ceiling(eExt.Right)
                Top = Math.Ceiling(eExt.Top)
                Bottom = Math.Floor(eExt.Bottom)
            Else
                Left = eExt.Left
                Right = eExt.Right
                Top = eExt.Top
                Bottom = eExt.Bottom
            End If

            ' A row matches when its XMIN–XMAX/YMIN–YMAX box overlaps the search box. Only extents
            ' are compared, so rows inside a polygon's extent but outside the polygon are returned
            ' too. Invariant culture keeps "." as the decimal separator.
            Dim Qry2 As String = "XMIN<=" & Right.ToString(Globalization.CultureInfo.InvariantCulture) & " AND XMAX >= " & Left.ToString(Globalization.CultureInfo.InvariantCulture) & " AND YMIN <= " & Top.ToString(Globalization.CultureInfo.InvariantCulture) & " AND YMAX >= " & Bottom.ToString(Globalization.CultureInfo.InvariantCulture)

            ' The extra condition is wrapped in parentheses so an OR inside it cannot escape the
            ' overlap test.
            If Trim(Qry) <> "" Then Qry2 &= " AND (" & Qry & ")"

            ' DataTable.Select returns the matching rows; after an error ShowError is called and
            ' Nothing is returned.
            SearchShapeDatatable = nRecSet.Select(Qry2)
        Catch ex As Exception
            ShowError("SearchShapeDatatable", ex, True)
        End Try
    End Function


End Module
