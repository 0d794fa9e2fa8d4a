' Loads external tabular files into DataTables, writes a DataTable out as a dBase file, picks the
' address-number label nearest a parcel, and cleans label text into a street number.
' GetExcelAsDatatable tries three readers in turn: semicolon CSV by extension, then an XML
' spreadsheet sniffed from the first line. Any other file, or any exception in those two readers,
' falls through to a hidden office automation server reached by COM. BuscaNumerosPortal relies on
' PuntoBusqueda to turn each label segment into one point. CorrigeRotuloNumeroPolicia relies on
' SoloCaracteresPermitidos to reduce the text to letters, digits and spaces first.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.IO
Imports System.Data.Odbc
Imports CatObjects
Imports System.Text


Partial Public Module Accesorios

#Region "Funciones generales de acceso a ficheros externos"
    ''' <summary>
    ''' Connects through the ODBC dBase driver with the file's folder as the database and takes the
    ''' table name from the file name. Fill opens and closes the connection itself. Any exception is
    ''' swallowed by the empty Catch, so the caller gets Nothing instead of an error.
    ''' </summary>
    Public Function GetDbfAsDatatable(ByVal Fichero As String) As System.Data.DataTable
        Try

            Dim DbfCmd As New OdbcCommand()
            Dim DbfConn As OdbcConnection

            Dim Ruta As String
            Dim SQL As String
            Dim strTable As String
            Dim DTable As New DataTable()

            Ruta = "DRIVER={Microsoft dBase Driver (*.dbf)}; UID = admin;FIL=dBase III;DefaultDir=" & modFileSystem.dirName(Fichero) & ";DBQ=" & modFileSystem.dirName(Fichero)
            DbfConn = New OdbcConnection(Ruta)


            strTable = modFileSystem.NoExten(modFileSystem.FileName(Fichero))
            SQL = "SELECT * from " & (modFileSystem.NoExten(strTable))

            ' Rellena el Datatable con los datos de la tabla
            DbfCmd.Connection = DbfConn
            DbfCmd.CommandText = SQL
            Dim oDbAdpter As New OdbcDataAdapter(DbfCmd)
            oDbAdpter.Fill(DTable)
            GetDbfAsDatatable = DTable
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Appends one semicolon-separated line to DataTable as a new row, putting field i into column
    ''' i. The table must already have at least as many columns as the line has fields, or
    ''' Columns(i) throws. Example "A;B;C": fields "A" (1 to 2) and "B" (3 to 4), then PosFin is 0,
    ''' so the tail from position 5 gives "C".
    ''' </summary>
    Private Sub AddCamposTablaCSV(ByRef DataTable As DataTable, ByVal Cadena As String)
        Dim Posini As Integer
        Dim PosFin As Integer
        Dim Campo As String
        Dim i As Integer

        i = 0
        ' Skips a leading line feed left over when the text was split on carriage returns only.
        If Left(Cadena, 1) = Convert.ToChar(10) Then
            Posini = 2
        Else
            Posini = 1
        End If
        PosFin = InStr(Posini, Cadena, ";")

        ' Taken before Rows.Add, so it is the index of the row being added.
        Dim filanueva As Integer = DataTable.Rows.Count

        DataTable.Rows.Add()

        Do While PosFin <> 0
            Campo = Mid(Cadena, Posini, PosFin - Posini)
            ' Values in columns whose caption starts with CAMPO are cut to 20 characters.
            If Left(DataTable.Columns(i).Caption, 5) = "CAMPO" Then
                DataTable.Rows(filanueva).Item(i) = Left(Campo, 20)
            Else
                DataTable.Rows(filanueva).Item(i) = Campo
            End If
            i = i + 1
            Posini = PosFin + 1
            PosFin = InStr(Posini, Cadena, ";")
        Loop
        ' Takes the rest of the line after the last semicolon; it is empty when the line ends in a
        ' semicolon.
        Campo = Mid(Cadena, Posini, Len(Cadena) - Posini + 1)
        DataTable.Rows(filanueva).Item(DataTable.Columns(i)) = Campo

    End Sub

    ''' <summary>
    ''' Returns Nothing when the file does not exist. Errors in the CSV or XML readers are caught
    ''' locally and send the file to the office reader instead. Errors outside them are reported
    ''' through ShowError.
    ''' </summary>
    Public Function GetExcelAsDatatable(ByVal FicheroXLS As String) As System.Data.DataTable
        Try
            Dim bEsExcelCasero As Boolean = False
            GetExcelAsDatatable = Nothing
            If File.Exists(FicheroXLS) Then
                Try
                    If LCase(modFileSystem.GetExtension(FicheroXLS)) = "csv" Then
                        'Es un CSV
                        Dim datos As DataTable
                        Dim linea As String
                        datos = New DataTable
                        ' Reads as Windows-1252; the header line gives the column names. A
                        ' duplicate name makes Columns.Add throw, and so does an empty file, whose
                        ' ReadLine is Nothing. Either case drops to the office reader.
                        Using lector As New StreamReader(FicheroXLS, System.Text.Encoding.GetEncoding(1252))
                            linea = lector.ReadLine()
                            ' Splits on every semicolon with no handling of quotes. An empty
                            ' header name gets a default column name from DataTable.
                            Dim columnas() As String = linea.Split(";")
                            For Each columna In columnas
                                datos.Columns.Add(columna)
                            Next

                            While Not lector.EndOfStream
                                linea = lector.ReadLine()
                                ' Blank lines are skipped. A line with more fields than header
                                ' columns throws on row(i), and a line with fewer leaves the rest
                                ' DBNull.
                                If linea <> "" Then
                                    Dim row As DataRow = datos.NewRow()
                                    Dim i As Integer = 0
                                    Dim valores() As String = linea.Split(";")
                                    For Each valor In valores
                                        row(i) = valor
                                        i = i + 1
                                    Next
                                    datos.Rows.Add(row)
                                End If

                            End While

                            lector.Close()
                        End Using
                        GetExcelAsDatatable = datos
                        Exit Function
                    End If
                    Dim strPrimerCaracter As String = ""
                    ' Only the first line is read, to sniff the format. An empty file yields
                    ' Nothing, Left gives "", and the file goes to the office reader.
                    Using lector As New StreamReader(FicheroXLS)
                        strPrimerCaracter = lector.ReadLine()
                        lector.Close()
                    End Using
                    If Left(strPrimerCaracter, 5) = "<?xml" Then

                        Dim DataSetExcel As DataSet
                        DataSetExcel = New DataSet()

                        ' ReadXml infers one table per element. Elements that carry attributes and
                        ' text get a "<name>_Text" column, which is where the cell values in
                        ' Data_Text come from.
                        DataSetExcel.ReadXml(FicheroXLS)

                        ' One less than the sheet's ExpandedColumnCount. With a count of 4, the
                        ' first 3 Data cells become column names and each later group of 3 cells
                        ' fills one row.
                        Dim NumColumns As Integer = MiVal(DataSetExcel.Tables("table").Rows(0).Item("ExpandedColumnCount")) - 1
                        Dim DataTableData As DataTable

                        DataTableData = DataSetExcel.Tables("Data")

                        Dim DataTable As DataTable
                        DataTable = New DataTable()

                        Dim i As Integer = 0

                        ' No header or row is started at the last Data cell's index. A row group
                        ' that runs past the end throws, and the file then goes to the office
                        ' reader.
                        While i < DataTableData.Rows.Count - 1
                            If i < NumColumns Then
                                Dim Col As DataRow = DataTableData.Rows(i)
                                DataTable.Columns.Add(Col.Item("Data_Text"))
                                i = i + 1
                            Else
                                Dim Row As DataRow = DataTable.NewRow
                                For Each Col As DataColumn In DataTable.Columns
                                    Row.Item(Col.ColumnName) = DataTableData.Rows(i).Item("Data_Text")
                                    i = i + 1
                                Next
                                DataTable.Rows.Add(Row)
                            End If
                        End While
                        GetExcelAsDatatable = DataTable
                        bEsExcelCasero = False
                    Else
                        bEsExcelCasero = True
                    End If
                Catch ex As Exception
                    bEsExcelCasero = True
                End Try

                ' Opens the first sheet hidden. Row 0 supplies column names up to the first empty
                ' header cell, and the following rows are read as strings.
                If bEsExcelCasero Then

                    Dim oServMgr As Object
                    oServMgr = CreateObject("com.sun.star.ServiceManager", "")

                    Dim oDesk, oDocument, oSheet, oCursor
                    oDesk = oServMgr.createInstance("com.sun.star.frame.Desktop")
                    Dim args(1) As Object
                    args(0) = oServMgr.Bridge_GetStruct("com.sun.star.beans.PropertyValue")
                    args(0).Name = "Hidden"
                    args(0).Value = True
                    oDocument = oDesk.loadComponentFromURL("file:///" & FicheroXLS, "_blank", 0, args)
                    oSheet = oDocument.getSheets.getByIndex(0) 'Trabajamos con la primera hoja del libro
                    oCursor = oSheet.createCursor 'Creamos un cursor para movernos entre filas y celdas
                    Dim MyDatatable As DataTable
                    MyDatatable = New DataTable
                    Dim C As Integer
                    For C = 0 To oCursor.getColumns.count - 1 'Recorremos las columnas
                        If oCursor.getCellByPosition(C, 0).string = "" Then Exit For
                        MyDatatable.Columns.Add(oCursor.getCellByPosition(C, 0).string, Type.GetType("System.String"))
                    Next C
                    For F As Integer = 1 To oCursor.getRows.count - 1 'Recorremos las filas
                        Dim Valido As Boolean = True
                        ' The row is added before its cells are checked, so the all-empty row that
                        ' ends the loop stays as the table's last row.
                        Dim Row As DataRow = MyDatatable.Rows.Add()
                        For C = 0 To MyDatatable.Columns.Count - 1
                            If oCursor.getCellByPosition(C, F).string <> "" Then Valido = False
                            Row.Item(C) = oCursor.getCellByPosition(C, F).string
                        Next C
                        If Valido Then Exit For
                    Next F
                    oDocument = Nothing
                    oSheet = Nothing
                    oCursor = Nothing
                    ' Shuts down the office desktop once the sheet has been copied into
                    ' MyDatatable.
                    oDesk.terminate()
                    oDesk = Nothing
                    oServMgr = Nothing
                    GetExcelAsDatatable = MyDatatable
                End If
            End If
        Catch ex As Exception
            ShowError("GetExcelasDatatable", ex)
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Builds dBase field definitions from the column types and deletes any existing file of the
    ''' same name. Each row is then written as one record. Returns True on success. On an exception
    ''' it closes the file and returns False, the Boolean default.
    ''' </summary>
    Public Function GeneraDBF(ByVal ruta As String, ByVal dtDatos As DataTable) As Boolean
        Dim Fic As FicheroDBASE
        Fic = New FicheroDBASE
        Try

            Dim col As Integer
            Dim nomcamp As String
            Dim campo As dBASEField
            Dim fila As Integer
            Dim dbffile As String

            ' The file written is this path plus ".DBF", so ruta's own extension is dropped.
            dbffile = modFileSystem.NoExten(ruta)

            With Fic.Fields

                'Creamos la definición de campos
                For col = 0 To dtDatos.Columns.Count - 1

                    campo = New dBASEField
                    campo.FieldName = dtDatos.Columns(col).ColumnName
                    ' Floating types become N(10,2), integer types N(10,0) and DateTime C(25). A
                    ' column of any other type is still added, but with no type or length set
                    ' here.
                    Select Case UCase(dtDatos.Columns(col).DataType.Name)
                        Case "DOUBLE", "SINGLE", "DECIMAL"
                            campo.FieldType = "N"
                            campo.Fieldlen = 10
                            campo.FieldDec = 2
                        Case "INT32", "INT16", "INT64"
                            campo.FieldType = "N"
                            campo.Fieldlen = 10
                            campo.FieldDec = 0
                        Case "STRING"
                            campo.FieldType = "C"
                            ' MaxLength is -1 for unlimited string columns. In that case the width
                            ' becomes the longest value, with DBNull counted as "" and at least 1.
                            ' Values "AB", "ABCDE" and DBNull give 5.
                            campo.Fieldlen = dtDatos.Columns(col).MaxLength
                            If campo.Fieldlen <= 0 Then
                                Dim wid As Integer
                                wid = campo.Fieldlen
                                If wid < 1 Then wid = 1
                                Dim row1 As DataRow
                                Dim ss As Integer
                                For Each row1 In dtDatos.Rows
                                    ss = Len(CStr(nvl(row1(col), "")))
                                    If ss > wid Then
                                        wid = Len(row1(col))
                                    End If
                                Next
                                campo.Fieldlen = wid
                            End If
                            campo.FieldDec = 0
                        Case "DATETIME"
                            campo.FieldType = "C"
                            campo.Fieldlen = 25
                            campo.FieldDec = 0
                    End Select
                    If Not (campo Is Nothing) Then
                        .Add(campo, dtDatos.Columns(col).ColumnName)
                    End If
                Next

                ' File.Delete does not throw when the file is absent, so a first run needs no
                ' existence check.
                IO.File.Delete(dbffile & ".DBF")

                Fic.NombreFichero = dbffile & ".DBF"
                Fic.AbrirFicheroEscritura()

            End With

            For fila = 0 To dtDatos.Rows.Count - 1
                For col = 0 To dtDatos.Columns.Count - 1
                    ' Fields are found by column name, the same key used when they were added
                    ' above.
                    campo = Fic.Fields.Item(dtDatos.Columns(col).ColumnName)
                    campo.Value = dtDatos.Rows(fila)(col)
                Next
                ' Called once per row, after every field of that row has been assigned.
                Fic.WriteRecord()
            Next

            Fic.CerrarFichero()
            Fic.Dispose()
            Fic = Nothing
            GeneraDBF = True

        Catch ex As Exception
            If Not Fic Is Nothing Then
                Fic.CerrarFichero()
                Fic.Dispose()
                Fic = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Searches label segments that intersect the parcel's extent grown by limdist, and turns each
    ''' into a point with PuntoBusqueda. The nearest point within limdist of the real parcel gives
    ''' the returned line, FeatureID and Rotulo. NRotulos counts the points under minrotdist, or all
    ''' points under limdist when none are that close. On a runtime error it exits with whatever was
    ''' found so far; NRotulos is then still 0.
    ''' </summary>
    Public Function BuscaNumerosPortal(ByVal Parcela As Parcelario, ByVal LayerParcela As MapLayer, ByVal LayerRotulos As MapLayer, ByRef NRotulos As Long, ByRef FeatureID As Long, ByRef Rotulo As String) As Line
        On Error GoTo errores

        Dim r_antes As RecordSet
        Dim shape As Line
        Dim Punto As Point
        Dim v_principal As Collection
        Dim v_anterior As Collection
        Dim dist As Double
        Dim minrotdist As Double
        Dim mindist As Double
        Dim limdist As Double
        Dim parc As Point

        NRotulos = 0
        v_principal = New CatObjects.Collection
        v_anterior = New CatObjects.Collection

        minrotdist = 2
        limdist = 4
        ' Starts above limdist, so the first candidate inside limdist always becomes the current
        ' nearest.
        mindist = limdist + 1

        'Luego buscamos los rótulos que interseccionan con el área expandida y nos quedamos con el de menor distancia
        r_antes = LayerRotulos.SearchShape(GeomShapeLib.PoliExpand(3, limdist, ShapeTypeConstants.moShapeTypePolygon, GeomShapeLib.ExtentAsPolygon(CType(Parcela.Shape, Shape).Extent), 0.001, 0.00005), SearchMethodConstants.INTERSECT, "MAPA=" & Parcela.mapa & " AND TTGGSS='189401' AND FECHABAJA=99999999")
        Do While Not r_antes.EOF
            shape = r_antes.fields("SHAPE").Value
            ' Si es un tramo, tomo el punto inicial del mismo
            Dim pts As Points = shape.Parts(0)
            ' Uses the first two vertices of the first part, so a segment with a single vertex
            ' raises an error and ends the search.
            Punto = PuntoBusqueda(pts.Item(0).X, pts.Item(0).Y, pts.Item(1).X, pts.Item(1).Y)
            ' La distancia se mide contra la Parcela real
            dist = CType(Parcela.Shape, Shape).DistanceTo(Punto)
            ' Si está a menos de la distancia límite...
            If dist < limdist Then
                ' Si es inferior a las demás, comunico el punto y la parcela para buscar
                ' los números dentro de ella
                If dist < mindist Then
                    mindist = dist
                    FeatureID = r_antes.ValorCampo("FeatureID")
                    Rotulo = r_antes.ValorCampo("Rotulo")
                    BuscaNumerosPortal = shape
                    parc = Punto

                    ' Lo meto en el Antes con distancia más ampliada (hasta 'limdist')
                End If
                v_principal.Add(Punto)
                ' Y localizo si está a la distancia definitiva o le he buscado ya una para no buscarle dos's
                If dist < minrotdist Then
                    v_anterior.Add(Punto)
                End If
            End If
            r_antes.MoveNext()
        Loop
        ' Distances 1.5 and 3.0 give NRotulos 1, from the 1.5 point alone. Distances 2.5 and 3.5
        ' leave v_anterior empty, so both count and NRotulos is 2.
        If v_anterior.Count = 0 Then
            ' Al no haber ningún punto en la mínima distancia, reclamo
            ' Los que hay en la distancia ampliada por si fuera el mínimo
            v_anterior = v_principal
        End If

        NRotulos = v_anterior.Count
        If v_anterior.Count = 1 Then
            ' Compruebo si la distancia es muy pequeña
            Dim d As Double
            Dim centro As Point
            Dim bOK As Boolean
            d = mindist
            ' At 0.01 or less the point lies practically on the parcel, and no other parcel is
            ' checked.
            If d <= 0.01 Then
                bOK = True
            Else
                bOK = True


                centro = parc
                Dim R1 As RecordSet

                ' Looks for parcels inside a 24-sided circle of radius d around the point. One
                ' closer than d - 0.01 lies between the point and this parcel, and then NRotulos
                ' is set to 0. With d = 1.2, a parcel at 1.15 clears the count, while this parcel,
                ' at exactly 1.2, never does.
                R1 = LayerParcela.SearchShape(GeomShapeLib.CircleAsPolygon(centro, d, 24), SearchMethodConstants.INTERSECT, "MAPA=" & Parcela.mapa & " AND FECHABAJA=99999999 AND TIPO<>'X'")
                Do While Not R1.EOF
                    If R1.fields("SHAPE").Value.DistanceTo(centro) < d - 0.01 Then
                        NRotulos = 0
                    End If
                    R1.MoveNext()
                Loop

                ' En el caso de que la parcela coincida con el portal,
                ' consideramos que sólo hay un portal y no lo buscamos en su interior
            End If
            If Not bOK Then
                NRotulos = -1
            End If
        End If
        Exit Function

errores:
        Exit Function
    End Function

    ''' <summary>
    ''' Returns a point 0.25 along the unit direction from P1 to P2 and 0.5 to its left, using the
    ''' perpendicular (-dy, dx). With P1 (0,0) and P2 (10,0) the result is (0.25, 0.5). A
    ''' zero-length segment returns P1 itself.
    ''' </summary>
    Public Function PuntoBusqueda(ByVal P1x As Double, ByVal P1y As Double, ByVal P2x As Double, ByVal P2y As Double) As CatObjects.Point
        'Devuelve el punto para asignar el código de portal.
        '¿Esta forma de hacerlo inspirada por la necesidad? No, simplemente inspirada.

        Dim dx As Double
        Dim dy As Double
        Dim longitud As Double

        dx = P2x - P1x
        dy = P2y - P1y
        PuntoBusqueda = New CatObjects.Point
        longitud = System.Math.Sqrt(dx * dx + dy * dy)

        If longitud = 0 Then
            PuntoBusqueda.X = P1x
            PuntoBusqueda.Y = P1y
        Else
            dx = dx / longitud
            dy = dy / longitud
            PuntoBusqueda.X = P1x + dx * 0.25 - dy * 0.5
            PuntoBusqueda.Y = P1y + dy * 0.25 + dx * 0.5
        End If
        Return PuntoBusqueda
    End Function
#Region "funciones para el Catastrao"
    ''' <summary>
    ''' Keeps words that start with a digit, joined by spaces. A non-numeric word is kept only if it
    ''' is the last word and a number came before it; it is then appended without a space. "12 BIS"
    ''' gives "12BIS", "N 12" gives "12", and "s/n" becomes "S N" and then "0".
    ''' </summary>
    Public Function CorrigeRotuloNumeroPolicia(ByVal NumeroPolicia As String) As String
        ' Corrige una cadena de rótulo para quedarse con el número de policía
        NumeroPolicia = SoloCaracteresPermitidos(Trim(NumeroPolicia))
        If Left(NumeroPolicia, 3) = "S N" Then
            NumeroPolicia = "0" & Trim(Mid(NumeroPolicia, 4, Len(NumeroPolicia)))
        End If
        CorrigeRotuloNumeroPolicia = ""
        Dim Palabra As String
        ' The loop ends only once GetFirstWord has emptied NumeroPolicia, so it depends on that
        ' call consuming the word it returns.
        Do While Not NumeroPolicia = ""
            Palabra = GetFirstWord(NumeroPolicia, " ", True)
            If IsNumeric(Left(Palabra, 1)) Then
                CorrigeRotuloNumeroPolicia = CorrigeRotuloNumeroPolicia & " " & Palabra
            Else
                If (Trim(NumeroPolicia) = "") Then
                    If Not CorrigeRotuloNumeroPolicia = "" Then
                        CorrigeRotuloNumeroPolicia = CorrigeRotuloNumeroPolicia & Palabra
                    End If
                End If
            End If
        Loop
        Return Trim(CorrigeRotuloNumeroPolicia)
    End Function

    ''' <summary>
    ''' Uppercases the text and replaces each disallowed character with one space, so the result is
    ''' as long as the input. "c/ 5-a" gives "C  5 A". On a runtime error it returns what was built
    ''' so far.
    ''' </summary>
    Public Function SoloCaracteresPermitidos(ByVal texto As String) As String
        On Error GoTo errores

        Dim Caracter As Long
        Dim Longtexto As Long

        texto = UCase(texto)
        SoloCaracteresPermitidos = ""

        Longtexto = Len(texto)

        For Caracter = 1 To Longtexto
            ' Compares character codes, since no Option Compare Text is set. The Á to Ü range
            ' includes Ñ.
            If (Mid(texto, Caracter, 1) >= "A" And Mid(texto, Caracter, 1) <= "Z") Or (Mid(texto, Caracter, 1) >= "Á" And Mid(texto, Caracter, 1) <= "Ü") Or (Mid(texto, Caracter, 1) >= "0" And Mid(texto, Caracter, 1) <= "9") Or Mid(texto, Caracter, 1) = "ª" Or Mid(texto, Caracter, 1) = "º" Then
                ' Caracteres OK
                SoloCaracteresPermitidos = SoloCaracteresPermitidos & Mid(texto, Caracter, 1)
            Else
                ' Caracteres que no corresponden se convertien en Espacios en blanco en las Consultas a la DGC
                SoloCaracteresPermitidos = SoloCaracteresPermitidos & " "
            End If
        Next Caracter

        Exit Function

errores:
    End Function
#End Region


    ''' <summary>
    ''' Turns the verification URL into a download URL by replacing its "Busqueda/CSV/" segment with
    ''' a PDF download query that ends in "CSV=". A CSV code appended afterwards then becomes that
    ''' parameter. A URL without the segment comes back unchanged.
    ''' </summary>
    Public Function DameUrlDescargaCSV() As String
        Try
            DameUrlDescargaCSV = DameUrlVerificacionCSV.Replace("Busqueda/CSV/", "DescargarDocumentoNombre?Extension=.pdf&CSV=")
        Catch ex As Exception
            DameUrlDescargaCSV = DameUrlVerificacionCSV()
        End Try
    End Function

End Module
