' Converts between tab-separated clipboard-style text and tabular data. Outgoing, pShapesAsText
' and the DataTable and RecordSet helpers write a header line of field names and then one
' tab-delimited line per object, with geometry rendered through ShapeToText so header and data
' columns line up. Incoming, TextAsDataTable and TextTabAsDataTable cut the text at CR, drop the
' LF that starts each later line and give each line to AddCamposTabla, while parcel lines go
' through AddCamposParcela, which tokenises with SacarLosCampos and EsSeparador and fills the
' fixed DELEGACIO to REFCAT columns of the newest row. TextAsHelmert reads a CAMPO/VALOR listing
' into a Helmert, and FileAsDatatable loads a tab-delimited file with column types taken from
' header prefixes.
Imports System.IO
Imports CatObjects

''' <summary>
''' The module declares no fields, so no state is kept between calls and the functions can be called
''' in any order.
''' </summary>
Module ModClipBoard
    ''' <summary>
    ''' Turns a table of name/value rows (columns Campo and Valor) sideways: all names on the first
    ''' line and all values on the second, both tab-separated. Example: rows (A,1) and (B,2) give
    ''' "A&lt;tab&gt;B", a newline, then "1&lt;tab&gt;2". A missing column or any other error jumps
    ''' to L0.
    ''' </summary>
    Public Function DatatableInvertidoAsText(recSetInvertido As DataTable) As String
        On Error GoTo L0
        Dim strCampos As String = ""
        Dim strValores As String = ""
        For i As Integer = 0 To recSetInvertido.Rows.Count - 1
            ' A tab is added before every entry after the first, so empty names or values keep
            ' their place.
            If i > 0 Then strCampos &= Convert.ToChar(9)
            If i > 0 Then strValores &= Convert.ToChar(9)

            Dim dRow As DataRow = recSetInvertido.Rows(i)
            strCampos &= dRow("Campo")
            strValores &= dRow("Valor")

        Next

        DatatableInvertidoAsText = strCampos & Environment.NewLine & strValores
        Exit Function
L0:

        ' The partly built strings are discarded, so a failure yields an empty string rather than
        ' a truncated one.
        DatatableInvertidoAsText = ""

    End Function

    ''' <summary>
    ''' Picks one of three layouts. SonParcelas becomes True if any object is a Parcelario, and
    ''' SeEncuentraTodo stays True only if every object has the first object's Tabla. Parcel sets
    ''' from a FONDO or EDICION table are read from the map layer's RecordSet; other single-table
    ''' sets go through GetDatatable and DataTableAsText; mixed sets, and parcels from other tables,
    ''' get a fixed four-column listing.
    ''' </summary>
    Function pShapesAsText(PShapes As Collection) As String

        Dim Texto As String
        Dim objeto As Object
        Dim SeEncuentraTodo As Boolean = True
        Dim SonParcelas As Boolean = False
        ' Collection indexes start at 1, so the first object's table is the reference; an empty
        ' collection fails here before any check runs.
        Dim tabla As String = PShapes(1).Tabla
        Dim capa As MapLayer

        For Each objeto In PShapes
            If TypeOf objeto Is Parcelario Then
                SonParcelas = True
            End If

            If tabla <> objeto.tabla Then
                SeEncuentraTodo = False
                Exit For
            End If
        Next
        If SonParcelas And SeEncuentraTodo Then
            If Left(tabla, 5) = "FONDO" Or tabla = "EDICION" Then
                Dim recSet As RecordSet
                ' An exact "FONDO" uses the active background layer. A longer name drops its first
                ' six characters and looks for a layer with the rest as its name: "FONDO_CALLES"
                ' selects the layer named "CALLES".
                If tabla = "FONDO" Then
                    capa = frmPrincipal.LayerFondoActivo
                ElseIf Left(tabla, 5) = "FONDO" Then
                    For Each layer In frmMapa.Map.Layers
                        If layer.Name = Right(tabla, Len(tabla) - 6) Then capa = layer
                    Next
                Else
                    capa = frmPrincipal.LayerFondoEdicion
                End If
                ' The header comes from the layer's record set. Each object then adds one line
                ' found by its FEATUREID, and each line is preceded by a newline, so this text has
                ' no trailing newline, unlike DataTableAsText.
                recSet = capa.Records
                Texto = CamposRecordSetAsText(recSet)
                For Each objeto In PShapes
                    recSet = capa.SearchExpression("FEATUREID=" & objeto.FeatureID)
                    Texto &= Environment.NewLine & DatosRecordSetAsText(recSet)
                Next
                Return Texto

            Else
                ' Parcels from any other table fall through to the generic four-column listing
                ' below.
                SeEncuentraTodo = False
            End If
        End If
        If SeEncuentraTodo Then
            ' The schema comes from the first object. Each object fills its own new row through
            ' ActualizaDataRow, and the objeto column then holds the Parcelario itself or the
            ' object's shape, which DatosDataTableAsText renders as geometry under the SHAPE
            ' heading.
            Dim dTable As DataTable = PShapes(1).GetDatatable
            For Each objeto In PShapes
                dTable.Rows.Add()
                Dim nr As Integer = dTable.Rows.Count - 1
                objeto.ActualizaDataRow(dTable.Rows(nr))
                If TypeOf objeto Is Parcelario Then
                    dTable.Rows(nr)("objeto") = objeto
                Else
                    dTable.Rows(nr)("objeto") = objeto.shape
                End If
            Next
            Texto = DataTableAsText(dTable)
        Else
            ' Generic listing for mixed tables: a fixed header and then one line per object, each
            ' ending in a newline.
            Texto = "TABLA" & Convert.ToChar(9) & "FeatureID" & Convert.ToChar(9) & "ROTULO" & Convert.ToChar(9) & "SHAPE" & Environment.NewLine
            For Each objeto In PShapes
                Dim lShape As Object = objeto.lShape
                Texto &= objeto.Tabla & Convert.ToChar(9) & objeto.FeatureID & Convert.ToChar(9) & objeto.Rotulo & Convert.ToChar(9) & ShapeToText(lShape) & Environment.NewLine
            Next
        End If
        pShapesAsText = Texto
    End Function

    ''' <summary>
    ''' The result is a header line from CamposDataTableAsText and then one line per row from
    ''' DatosDataTableAsText, each ending in vbCrLf, including the last. Dato starts as Nothing,
    ''' which concatenation treats as empty, so a table with no rows gives just the header and a
    ''' CRLF.
    ''' </summary>
    Function DataTableAsText(Recset As DataTable) As String
        Dim Campos As String = ""
        Dim Dato As String

        Campos = CamposDataTableAsText(Recset) & vbCrLf

        For nr As Integer = 0 To Recset.Rows.Count - 1
            Dato &= DatosDataTableAsText(Recset.Rows(nr)) & vbCrLf
        Next
        DataTableAsText = Campos & Dato

    End Function

    ''' <summary>
    ''' Writes one row as tab-separated values in column order, matching CamposDataTableAsText. A
    ''' column captioned SHAPE (in any case) renders dRow("Shape") through ShapeToText. An OBJETO
    ''' column renders lShape when it is set, otherwise Shape, for the five listed object types;
    ''' other stored values are passed to ShapeToText as they are. DBNull and empty strings add
    ''' nothing but still keep their tab, so later columns stay aligned.
    ''' </summary>
    Function DatosDataTableAsText(dRow As DataRow) As String
        Try
            DatosDataTableAsText = ""
            Dim dTable As DataTable = dRow.Table
            For Each dColumn As DataColumn In dTable.Columns
                If UCase(dColumn.Caption) = "SHAPE" Then
                    DatosDataTableAsText &= ShapeToText(dRow("Shape"))
                Else
                    If UCase(dColumn.Caption) = "OBJETO" Then
                        Dim objeto = dRow("OBJETO")
                        Dim obj
                        If TypeOf objeto Is Parcelario Or TypeOf objeto Is Tramo Or TypeOf objeto Is Punto Or TypeOf objeto Is texto Or TypeOf objeto Is Accesorio Then
                            If objeto.lShape Is Nothing Then
                                obj = objeto.Shape
                            Else
                                obj = objeto.lShape
                            End If

                        Else
                            obj = objeto
                        End If
                        DatosDataTableAsText &= ShapeToText(obj)

                    Else
                        If dRow(dColumn.ColumnName) Is DBNull.Value Then
                        Else
                            If CStr(dRow(dColumn.ColumnName)) = "" Then
                            Else
                                DatosDataTableAsText &= CStr(dRow(dColumn.ColumnName))
                            End If
                        End If

                    End If
                End If

                DatosDataTableAsText &= vbTab

            Next
            ' Removes the tab appended after the last column.
            DatosDataTableAsText = DatosDataTableAsText.Remove(Len(DatosDataTableAsText) - 1, 1)
        Catch ex As Exception
            ' Errors are reported through ShowError, and the function returns whatever text had
            ' been built up to that point.
            ShowError("Error en DatosDataTableAsText", ex, False)
        End Try


    End Function

    ''' <summary>
    ''' Writes the current record in TableDesc field order, each field followed by a tab, and then
    ''' the Shape field, in step with CamposRecordSetAsText. Long integers are written as they are.
    ''' Doubles are trimmed and cut to 15 characters, so "3.14159265358979" (16 characters) becomes
    ''' "3.1415926535897". Every other type is written through ValueAsString.
    ''' </summary>
    Function DatosRecordSetAsText(RecordSet As RecordSet) As String
        DatosRecordSetAsText = ""
        With RecordSet.TableDesc
            For i = 0 To .FieldCount - 1
                If .FieldType(i) = CatObjects.FieldTypeConstants.cgTypeLongInteger Then
                    DatosRecordSetAsText &= RecordSet.Fields(.FieldName(i)).Value & Convert.ToChar(9)
                ElseIf .FieldType(i) = CatObjects.FieldTypeConstants.CgTypeDoubleFloat Then
                    Dim Valor As String = RecordSet.Fields(.FieldName(i)).Value
                    Valor = Trim(Valor)
                    If Len(Valor) > 15 Then Valor = Left(Valor, 15)
                    DatosRecordSetAsText &= Valor & Convert.ToChar(9)
                Else
                    DatosRecordSetAsText &= RecordSet.Fields(.FieldName(i)).ValueAsString & Convert.ToChar(9)
                End If

            Next

            DatosRecordSetAsText &= ShapeToText(RecordSet.Fields("Shape").Value)

        End With


    End Function

    ''' <summary>
    ''' Every field name is followed by a tab and the literal "Shape" closes the line, so it matches
    ''' the extra Shape value that DatosRecordSetAsText appends.
    ''' </summary>
    Function CamposRecordSetAsText(Recset As RecordSet) As String

        CamposRecordSetAsText = ""

        With Recset.TableDesc
            For i As Integer = 0 To .FieldCount - 1
                CamposRecordSetAsText &= .FieldName(i) & Convert.ToChar(9)
            Next
        End With
        CamposRecordSetAsText &= "Shape"

    End Function



    Function CamposDataTableAsText(dTable As DataTable) As String

        CamposDataTableAsText = ""


        For Each dColumn As DataColumn In dTable.Columns
            ' The OBJETO column is headed SHAPE because DatosDataTableAsText writes that object's
            ' geometry in its place.
            If UCase(dColumn.Caption) = "OBJETO" Then
                CamposDataTableAsText &= "SHAPE"
            Else
                CamposDataTableAsText &= dColumn.Caption
            End If

            CamposDataTableAsText &= vbTab
        Next

        ' Removes the tab left after the last caption.
        CamposDataTableAsText = CamposDataTableAsText.Remove(Len(CamposDataTableAsText) - 1, 1)
    End Function

    ''' <summary>
    ''' Builds String columns CAMPO01, CAMPO02 and so on, one per tab-separated field of the first
    ''' line, each with MaxLength 20. It then loads every line, the first one included, as a data
    ''' row. The first line is read up to its CR, so the text must contain at least one CR.
    ''' </summary>
    Function TextTabAsDataTable(texto As String) As DataTable
        Dim Posicion As Integer = 1
        Dim Posicion2 As Integer
        Dim Cadena As String
        Dim ncampo As Integer = 0


        TextTabAsDataTable = New DataTable

        Posicion2 = InStr(Posicion, texto, Convert.ToChar(13))
        Cadena = Mid(texto, Posicion, Posicion2 - Posicion)

        ' A trailing tab means a final empty field. Appending "X" lets the counting loop see it:
        ' "a<tab>b<tab>" becomes "a<tab>b<tab>X" and yields three columns.
        If Right(Cadena, 1) = Convert.ToChar(9) Then
            Cadena &= "X"
        End If

        Do Until Cadena = ""
            ncampo += 1
            ' Each pass counts one column, and the loop relies on this call taking one field off
            ' Cadena until it is empty.
            GetFirstWord(Cadena, Convert.ToChar(9), True)
            TextTabAsDataTable.Columns.Add("CAMPO" & ncampo.ToString.PadLeft(2, "0"), Type.GetType("System.String"))
            TextTabAsDataTable.Columns("CAMPO" & ncampo.ToString.PadLeft(2, "0")).MaxLength = 20


        Loop

        ' Posicion is still 1 here, so the first line is loaded as data too.
        Do Until Posicion2 = 0
            Cadena = Mid(texto, Posicion, Posicion2 - Posicion)
            Posicion = Posicion2 + 1
            Posicion2 = InStr(Posicion, texto, Convert.ToChar(13))
            ' Cutting at CR leaves the LF of each CRLF pair at the start of the next line, so it
            ' is stripped.
            If Left(Cadena, 1) = Convert.ToChar(10) Then Cadena = Right(Cadena, Len(Cadena) - 1)
            AddCamposTabla(TextTabAsDataTable, Cadena)
        Loop

        ' This is the text after the last CR. When the text ends in CRLF it is just the LF, which
        ' is stripped, so no empty row is added.
        Cadena = Mid(texto, Posicion, Len(texto) - Posicion + 1)
        If Asc(Cadena) = 10 Then Cadena = Right(Cadena, Len(Cadena) - 1)
        If Trim(Cadena) <> "" Then
            AddCamposTabla(TextTabAsDataTable, Cadena)
        End If

    End Function
    ''' <summary>
    ''' Decides the layout from the first line. A tabbed first line that contains none of MUN, PCAT,
    ''' SHAPE or VPD (case-insensitive) is not taken as a header: the tabbed text is kept in
    ''' CadenaCampos and parsed as parcel lines. Any other tabbed first line becomes uppercased
    ''' column names. A first line ending in SHAPE gives a single Object column, and anything else
    ''' gives parcel rows.
    ''' </summary>
    Function TextAsDataTable(texto As String) As DataTable
        Dim Posicion As Integer = 1
        Dim Posicion2 As Integer = InStr(Posicion, texto, Convert.ToChar(13))
        Dim Cadena As String
        If Posicion2 = 0 Then
            Cadena = texto
        Else
            Cadena = Mid(texto, Posicion, Posicion2 - Posicion)

        End If

        Dim NombreCampo As String
        Dim CadenaCampos As String

        If InStr(1, Cadena, Convert.ToChar(9)) <> 0 Then
            If InStr(1, Cadena, "MUN", vbTextCompare) = 0 And InStr(1, Cadena, "MUNICIPIO", vbTextCompare) = 0 Then
                If InStr(1, Cadena, "PCAT", vbTextCompare) = 0 Then
                    If InStr(1, Cadena, "SHAPE", vbTextCompare) = 0 Then
                        If InStr(1, Cadena, "VPD", vbTextCompare) = 0 Then
                            CadenaCampos = texto
                            ' After tabs become spaces, the first line has neither tabs nor SHAPE,
                            ' so the parcel branch below is taken. Only tabs change, so CR
                            ' positions in texto and CadenaCampos stay identical.
                            texto = Replace(texto, Convert.ToChar(9), " ")

                            Posicion2 = InStr(Posicion, texto, Convert.ToChar(13))
                            If Posicion2 = 0 Then
                                Cadena = texto
                            Else
                                Cadena = Mid(texto, Posicion, Posicion2 - Posicion)

                            End If
                        End If
                    End If
                End If
            End If
        End If

        If InStr(1, Cadena, Convert.ToChar(9)) <> 0 Then
            TextAsDataTable = New DataTable
            Dim Pos As Integer = 1
            Dim Pos2 As Integer = InStr(Pos, Cadena, Convert.ToChar(9))
            Do Until Pos2 = 0
                NombreCampo = UCase(Trim(Mid(Cadena, Pos, Pos2 - Pos)))
                ' A blank header cell gets a name built from "CAMPO" and the position of its tab.
                If NombreCampo = "" Then NombreCampo = "CAMPO" & Trim(MiStr(Pos2))
                TextAsDataTable.Columns.Add(NombreCampo, Type.GetType("System.String"))
                Pos = Pos2 + 1
                Pos2 = InStr(Pos, Cadena, Convert.ToChar(9))
            Loop

            NombreCampo = UCase(Trim(Mid(Cadena, Pos, Len(Cadena) - Pos + 1)))
            If NombreCampo = "" Then NombreCampo = "CAMPO" & Trim(MiStr(Pos))
            TextAsDataTable.Columns.Add(NombreCampo, Type.GetType("System.String"))

            ' Data starts after the header's CR. Each later line becomes one row, with its fields
            ' matched to columns by position in AddCamposTabla.
            Posicion = Posicion2 + 1
            Posicion2 = InStr(Posicion, texto, Convert.ToChar(13))
            Do Until Posicion2 = 0
                Cadena = Mid(texto, Posicion, Posicion2 - Posicion)
                Posicion = Posicion2 + 1
                Posicion2 = InStr(Posicion, texto, Convert.ToChar(13))
                AddCamposTabla(TextAsDataTable, Cadena)
            Loop
            Cadena = Mid(texto, Posicion, Len(texto) - Posicion + 1)
            If Asc(Cadena) = 10 Then Cadena = Right(Cadena, Len(Cadena) - 1)
            If Trim(Cadena) <> "" Then
                AddCamposTabla(TextAsDataTable, Cadena)
            End If
        ElseIf Right(Cadena, 5) = "SHAPE" Then
            TextAsDataTable = New DataTable
            NombreCampo = "SHAPE"

            TextAsDataTable.Columns.Add(NombreCampo, Type.GetType("System.Object"))

            Posicion = Posicion2 + 1
            Posicion2 = InStr(Posicion, texto, Convert.ToChar(13))
            Dim pos3 As Integer
            Do Until Posicion2 = 0
                Cadena = Mid(texto, Posicion, Posicion2 - Posicion)
                pos3 = InStr(1, Cadena, "MULTI")
                If pos3 = 0 Then pos3 = InStr(1, Cadena, "POINT")
                If pos3 > 1 Then Cadena = Right(Cadena, 1 + Len(Cadena) - pos3)
                AddCamposTabla(TextAsDataTable, Cadena)
                Posicion = Posicion2 + 1
                Posicion2 = InStr(Posicion, texto, Convert.ToChar(13))
            Loop
            Cadena = Mid(texto, Posicion, Len(texto) - Posicion + 1)
            If Asc(Cadena) = 10 Then Cadena = Right(Cadena, Len(Cadena) - 1)
            If Trim(Cadena) <> "" Then
                pos3 = InStr(1, Cadena, "MULTI")
                If pos3 = 0 Then pos3 = InStr(1, Cadena, "POINT")
                If pos3 > 1 Then Cadena = Right(Cadena, 1 + Len(Cadena) - pos3)


                AddCamposTabla(TextAsDataTable, Cadena)
            End If
        Else
            'Las filas son de parcelas
            TextAsDataTable = New DataTable
            ' These six fixed columns come first, so the six leading tabs added before the tabbed
            ' fields below place those fields in the CAMPOnn columns that follow.
            TextAsDataTable.Columns.Add("DELEGACIO", Type.GetType("System.String"))
            TextAsDataTable.Columns("DELEGACIO").MaxLength = 2

            TextAsDataTable.Columns.Add("MUNICIPIO", Type.GetType("System.String"))
            TextAsDataTable.Columns("MUNICIPIO").MaxLength = 3

            TextAsDataTable.Columns.Add("HOJA", Type.GetType("System.String"))
            TextAsDataTable.Columns("HOJA").MaxLength = 7

            TextAsDataTable.Columns.Add("MASA", Type.GetType("System.String"))
            TextAsDataTable.Columns("MASA").MaxLength = 5

            TextAsDataTable.Columns.Add("PARCELA", Type.GetType("System.String"))
            TextAsDataTable.Columns("PARCELA").MaxLength = 5

            TextAsDataTable.Columns.Add("REFCAT", Type.GetType("System.String"))
            TextAsDataTable.Columns("REFCAT").MaxLength = 14
            Dim ncampo As Integer
            Dim PF2 As Integer
            Dim Pf1 As Integer = 1
            Dim CadF As String
            ' Only when the first line was tabbed: CAMPOnn columns are created from its field
            ' count, each with MaxLength 20, as in TextTabAsDataTable.
            If CadenaCampos <> "" Then
                ncampo = 0
                PF2 = InStr(Posicion, CadenaCampos, Convert.ToChar(13))
                ' Text with no CR is a single line, so the whole of CadenaCampos is that line.
                If PF2 = 0 Then PF2 = Len(CadenaCampos) + 1
                Pf1 = 1
                CadF = Mid(CadenaCampos, Pf1, PF2 - Pf1)

                If Right(CadF, 1) = Convert.ToChar(9) Then
                    CadF &= "X"
                End If

                Do Until CadF = ""
                    ncampo += 1
                    GetFirstWord(CadF, Convert.ToChar(9), False)
                    TextAsDataTable.Columns.Add("CAMPO" & ncampo.ToString.PadLeft(2, "0"), Type.GetType("System.String"))
                    TextAsDataTable.Columns("CAMPO" & ncampo.ToString.PadLeft(2, "0")).MaxLength = 20

                Loop

            End If

            ' Unlike the header branch, the first line is data here as well. Pf1 and PF2 walk
            ' CadenaCampos in step with Posicion and Posicion2 on texto, which works because both
            ' strings have their CRs at the same places.
            Do Until Posicion2 = 0
                Cadena = Mid(texto, Posicion, Posicion2 - Posicion)
                Posicion = Posicion2 + 1
                Posicion2 = InStr(Posicion, texto, Convert.ToChar(13))

                If CadenaCampos <> "" Then
                    CadF = Mid(CadenaCampos, Pf1, PF2 - Pf1)
                    If Left(CadF, 1) = Convert.ToChar(10) Then CadF = Right(CadF, Len(CadF) - 1)
                    ' Six empty fields skip the fixed parcel columns, so the line's own tabbed
                    ' fields land in CAMPO01 onward.
                    AddCamposTabla(TextAsDataTable, Convert.ToChar(9) & Convert.ToChar(9) & Convert.ToChar(9) & _
                                                    Convert.ToChar(9) & Convert.ToChar(9) & Convert.ToChar(9) & CadF)
                Else
                    TextAsDataTable.Rows.Add()
                End If
                ' AddCamposParcela always writes into the last row, so the row has to be added
                ' first. When the line yields no usable parts, the row keeps only its CAMPOnn
                ' values or stays blank.
                AddCamposParcela(TextAsDataTable, Cadena)
                Pf1 = PF2 + 1
                PF2 = InStr(Pf1, CadenaCampos, Convert.ToChar(13))

            Loop

            Cadena = Mid(texto, Posicion, Len(texto) - Posicion + 1)
            If Asc(Cadena) = 10 Then Cadena = Right(Cadena, Len(Cadena) - 1)
            If Trim(Cadena) <> "" Then

                If CadenaCampos <> "" Then
                    ' A PF2 of 0 means the last line of CadenaCampos has no CR, so it runs to the
                    ' end of the string.
                    If PF2 <> 0 Then
                        CadF = Mid(CadenaCampos, Pf1, PF2 - Pf1)
                    Else
                        CadF = Mid(CadenaCampos, Pf1, Len(CadenaCampos) - Pf1 + 1)
                    End If
                    If Left(CadF, 1) = Convert.ToChar(10) Then CadF = Right(CadF, Len(CadF) - 1)
                    AddCamposTabla(TextAsDataTable, Convert.ToChar(9) & Convert.ToChar(9) & Convert.ToChar(9) & _
                                                    Convert.ToChar(9) & Convert.ToChar(9) & Convert.ToChar(9) & CadF)
                Else
                    TextAsDataTable.Rows.Add()
                End If
                AddCamposParcela(TextAsDataTable, Cadena)
            End If


        End If
    End Function
    ''' <summary>
    ''' Appends one row and fills its columns left to right from the tab-separated fields of Cadena,
    ''' skipping a leading LF. Fields in columns whose caption starts with CAMPO are cut to 20
    ''' characters to fit their MaxLength. The line may not have more fields than the table has
    ''' columns. Example: "a&lt;tab&gt;b" sets column 0 to "a" and column 1 to "b".
    ''' </summary>
    Private Sub AddCamposTabla(ByRef DataTable As DataTable, Cadena As String)
        Dim NCampos As Integer = 0
        Dim Posicion, Posicion2 As Integer
        Dim NCadena As String
        Dim ndatatable As Integer
        If Left(Cadena, 1) = Convert.ToChar(10) Then
            Posicion = 2
        Else
            Posicion = 1
        End If
        Posicion2 = InStr(Posicion, Cadena, Convert.ToChar(9))
        ndatatable = DataTable.Rows.Count
        DataTable.Rows.Add()
        Do Until Posicion2 = 0
            NCadena = Mid(Cadena, Posicion, Posicion2 - Posicion)
            If Left(DataTable.Columns(NCampos).Caption, 5) = "CAMPO" Then
                DataTable.Rows(ndatatable).Item(NCampos) = Left(NCadena, 20)
            Else
                DataTable.Rows(ndatatable).Item(NCampos) = NCadena
            End If
            NCampos = NCampos + 1
            Posicion = Posicion2 + 1
            Posicion2 = InStr(Posicion, Cadena, Convert.ToChar(9))
        Loop
        NCadena = Mid(Cadena, Posicion, Len(Cadena) - Posicion + 1)
        ' The text after the last tab goes into the next column, so a line with no tabs fills only
        ' the first column.
        DataTable.Rows(ndatatable).Item(DataTable.Columns(NCampos)) = NCadena
    End Sub
    ''' <summary>
    ''' Skips everything before the first character EsNumero accepts, splits the rest with
    ''' SacarLosCampos and tries three token patterns, writing into the last row of dTable. A line
    ''' with no such character, or with fewer than two tokens, leaves the row unchanged.
    ''' </summary>
    Private Sub AddCamposParcela(ByRef dTable As DataTable, Cadena As String)
        Dim Posicion As Integer
        Dim letra As String
        Dim Resto As String = ""
        Dim nombre As Boolean
        For Posicion = 1 To Len(Cadena)
            letra = Mid(Cadena, Posicion, 1)
            If EsNumero(letra) Then
                Resto = Mid(Cadena, Posicion, Len(Cadena) - Posicion + 1)
                Exit For
            End If
        Next
        If Resto = "" Then Exit Sub

        Console.WriteLine("AddCamposParcela " & Resto)
        Dim campos As Collection = SacarLosCampos(Resto)
        Dim RefCatCompleta As String
        Dim Hoja As String
        Dim Masa As String
        Dim Parcela As String
        Dim RefCat As String
        ' A first token of 14 characters, or of 20 characters cut to its first 14, is split into
        ' two 7-character tokens, so the pair check below treats a joined value like two separate
        ' tokens: "1234567AB1234C" becomes "1234567" and "AB1234C".
        If Len(campos(1)) >= 14 Then
            RefCatCompleta = campos(1)
            If Len(RefCatCompleta) = 20 Then RefCatCompleta = Left(RefCatCompleta, 14)
            If Len(RefCatCompleta) = 14 Then
                campos = New Collection
                campos.Add(Left(RefCatCompleta, 7))
                campos.Add(Right(RefCatCompleta, 7))
            End If

        End If
        If campos.Count < 2 Then
            Console.WriteLine("Eliminado por menos de dos campos")
            Exit Sub
        End If

        Dim row As DataRow = dTable.Rows(dTable.Rows.Count - 1)

        ' Looks for the first pair of adjacent 7-character tokens, starting at tokens 1 to 5; Exit
        ' For stops the search when no next token exists. The first pair found fills the row and
        ' ends the method.
        For Posicion = 1 To 5
            If Posicion > campos.Count - 1 Then Exit For
            If Len(campos(Posicion)) = 7 And Len(campos(Posicion + 1)) = 7 Then
                ' Urbana case: the second token is Hoja and the first gives Masa and Parcela,
                ' split 4+3 when Hoja starts with "00" and 5+2 otherwise. Example: "1234567" with
                ' Hoja "AB1234C" gives Masa "12345" and Parcela "67". Delegacio and Municipio come
                ' from the two tokens before the pair, and only when they are numeric and short
                ' enough.
                If esUrbana(campos(Posicion), campos(Posicion + 1)) Then
                    Console.WriteLine("Es urbana")
                    Dim Delegacio As String
                    Dim Municipio As String
                    If Posicion > 2 Then
                        Delegacio = campos(Posicion - 2)
                        If Len(Delegacio) <= 2 And EsNumero(Delegacio) Then
                            row.Item("Delegacio") = Delegacio
                        End If

                    End If
                    If Posicion > 1 Then
                        Municipio = campos(Posicion - 1)
                        If Len(Municipio) <= 3 And EsNumero(Municipio) Then row.Item("Municipio") = Municipio
                    End If
                    Hoja = UCase(campos(Posicion + 1))
                    row.Item("Hoja") = Hoja
                    RefCat = UCase(campos(Posicion))
                    If Mid(Hoja, 1, 2) = "00" Then
                        row.Item("Masa") = Left(RefCat, 4)
                        row.Item("Parcela") = Right(RefCat, 3)
                    Else
                        row.Item("Masa") = Left(RefCat, 5)
                        row.Item("Parcela") = Right(RefCat, 2)

                    End If
                    row.Item("RefCat") = RefCat & Hoja

                Else
                    ' Rústica case, example "2812301" and "2300045": Delegacio 28, Municipio 123,
                    ' Hoja "0", Masa "1" & "23" = "123", Parcela "00045", and RefCat is the two
                    ' tokens joined.
                    Console.WriteLine("Es rústica")
                    row.Item("Delegacio") = Val(Mid(campos(Posicion), 1, 2))
                    row.Item("Municipio") = Val(Mid(campos(Posicion), 3, 3))
                    row.Item("Hoja") = Mid(campos(Posicion), 6, 1)
                    row.Item("Masa") = Right(campos(Posicion), 1) & Left(campos(Posicion + 1), 2)
                    row.Item("Parcela") = Right(campos(Posicion + 1), 5)
                    row.Item("RefCat") = campos(Posicion) & campos(Posicion + 1)
                End If
                Exit Sub
            End If
        Next

        ' A 6-character first token of five digits and then a non-digit is split 2+3+1, so
        ' "28123A" becomes "28", "123" and "A" and can match the five-token pattern below.
        If Len(campos(1)) = 6 Then
            If IsNumeric(Left(campos(1), 5)) And Not IsNumeric(Right(campos(1), 1)) Then
                Dim campos2 As Collection = New Collection
                campos2.Add(Left(campos(1), 2))
                campos2.Add(Mid(campos(1), 3, 3))
                campos2.Add(Right(campos(1), 1))
                For Posicion = 2 To campos.Count
                    campos2.Add(campos(Posicion))
                Next

                campos = campos2
            End If
        End If


        ' The last pattern needs five tokens. Tokens 1, 2 and 4 must be numeric and at most 3
        ' characters long, and token 5 numeric and at most 5 characters long. Any failure leaves
        ' the row unchanged.
        If campos.Count < 5 Then Exit Sub

        For Posicion = 1 To 4
            If Posicion = 3 Then
                ' A numeric third token is used as Hoja directly; any other third token is looked
                ' up through ConsultaAlfa.NombreHojaRuSector.
                nombre = EsNumero(campos(Posicion))
            Else
                If Not EsNumero(campos(Posicion)) Then Exit Sub
                If Len(campos(Posicion)) > 3 Then Exit Sub
            End If
        Next
        Posicion = 5
        If Len(campos(Posicion)) > 5 Then Exit Sub
        If Not EsNumero(campos(Posicion)) Then Exit Sub

        Dim ndatatable As Integer = dTable.Rows.Count - 1


        row.Item("Delegacio") = campos(1)
        row.Item("Municipio") = campos(2)

        Dim Nombre_hoja As String = campos(3)
        If nombre Then
            Hoja = campos(3)
        Else
            Hoja = ConsultaAlfa.NombreHojaRuSector(campos(1), campos(2), campos(3), "?")
        End If

        ' Val drops any leading zeros before padding, so "7" becomes "007" and "45" becomes
        ' "00045".
        Masa = Val(campos(4)).ToString.PadLeft(3, "0")
        Parcela = Val(campos(5)).ToString.PadLeft(5, "0")

        row.Item("Hoja") = Hoja
        row.Item("Masa") = Masa
        row.Item("Parcela") = Parcela
        ' A 6-character Hoja already forms the prefix. Otherwise the padded Delegacio and
        ' Municipio go in front: "28", "79", "1", "7", "45" gives "28" & "079" & "1" & "007" &
        ' "00045" = "28079100700045".
        If Hoja.Length = 6 Then
            row.Item("RefCat") = Hoja & Masa & Parcela
        Else
            row.Item("RefCat") = campos(1).ToString.PadLeft(2, "0") & campos(2).ToString.PadLeft(3, "0") & Hoja & Masa & Parcela

        End If


    End Sub
    ''' <summary>
    ''' Characters that EsSeparador rejects build up a token, and a separator or the last character
    ''' ends it. Spaces are not separators, so they stay in the token, and the inner loop splits on
    ''' them, with Trim absorbing runs. Empty tokens are never added. Example: "12.AB 3" gives "12",
    ''' "AB" and "3".
    ''' </summary>
    Function SacarLosCampos(Cadena As String) As Collection

        SacarLosCampos = New Collection

        Dim Posicion As Integer
        Dim CadenaTexto As String = ""
        Dim letra As String
        For Posicion = 1 To Len(Cadena)
            letra = Mid(Cadena, Posicion, 1)
            If EsSeparador(letra) Or Posicion = Len(Cadena) Then
                ' On the last character, the character is kept only if it is not a separator.
                If Posicion = Len(Cadena) Then If Not EsSeparador(letra) Then CadenaTexto &= letra
                If CadenaTexto <> "" Then

                    CadenaTexto = Trim(CadenaTexto)
                    Dim Posicion2 As Integer = InStr(1, CadenaTexto, " ")
                    Do Until Posicion2 = 0

                        SacarLosCampos.Add(Mid(CadenaTexto, 1, Posicion2 - 1))
                        CadenaTexto = Trim(Mid(CadenaTexto, Posicion2 + 1, Len(CadenaTexto) - Posicion2))
                        Posicion2 = InStr(1, CadenaTexto, " ")

                    Loop
                    SacarLosCampos.Add(CadenaTexto)
                    CadenaTexto = ""
                End If
            Else
                CadenaTexto &= letra
            End If

        Next
    End Function
    ''' <summary>
    ''' ASCII digits (48–57), uppercase letters (65–90) and lowercase letters (97–122) are not
    ''' separators; any other character, including codes above 122 such as accented letters, is. The
    ''' space case has no Return, so it yields the default False and leaves spaces for
    ''' SacarLosCampos to split itself.
    ''' </summary>
    Private Function EsSeparador(Cadena As String) As Boolean
        Select Case Cadena
            Case " "

            Case "."
                Return True


            Case "+"
                Return True


            Case "-"
                Return True
            Case Else
                Select Case Asc(Cadena)
                    Case Is <= 47
                        Return True
                    Case Is <= 57
                        Return False
                    Case Is <= 64
                        Return True
                    Case Is <= 90
                        Return False
                    Case Is <= 96
                        Return True
                    Case Is <= 122
                        Return False
                End Select
                Return True
        End Select
    End Function
    ''' <summary>
    ''' The first line must read exactly "CAMPO VALOR" (case-sensitive) once tabs have become
    ''' spaces. Each later "name value" line sets the coefficient for HAX, HBX, HCX, HAY, HBY or HCY
    ''' (case-insensitive) through MiVal, and any other name is ignored. An error jumps to L0 and
    ''' returns what has been assigned by then: Nothing before the header passes, otherwise the
    ''' partly filled Helmert.
    ''' </summary>
    Function TextAsHelmert(texto As String) As Helmert
        On Error GoTo L0
        If texto = "" Then Exit Function

        texto = Replace(texto, Convert.ToChar(9), " ")

        Dim Posicion As Integer = 1
        Dim Posicion2 As Integer = InStr(Posicion, texto, Convert.ToChar(13))
        ' The header must end in CR; without one, Mid is given a negative length, the handler runs
        ' and Nothing is returned.
        Dim Cadena As String = Mid(texto, Posicion, Posicion2 - Posicion)

        ' Two calls in a row return the first and second words of the line.
        Dim Campo As String = Trim(GetFirstWord(Cadena, " ", True))
        Dim CampoValor As String = Trim(GetFirstWord(Cadena, " ", True))

        If Campo <> "CAMPO" Or CampoValor <> "VALOR" Then Exit Function


        TextAsHelmert = New Helmert

        Posicion = Posicion2 + 1
        Posicion2 = InStr(Posicion, texto, Convert.ToChar(13))
        Do Until Posicion2 = 0
            Cadena = Mid(texto, Posicion, Posicion2 - Posicion)
            Campo = GetFirstWord(Cadena, " ", True)
            ' The LF of each CRLF pair starts the next line, so it is removed from the name before
            ' the match.
            If Left(Campo, 1) = Convert.ToChar(10) Then Campo = Right(Campo, Len(Campo) - 1)
            CampoValor = GetFirstWord(Cadena, " ", True)
            Select Case UCase(Campo)
                Case "HAX" : TextAsHelmert.AX = MiVal(CampoValor)
                Case "HBX" : TextAsHelmert.BX = MiVal(CampoValor)
                Case "HCX" : TextAsHelmert.cx = MiVal(CampoValor)
                Case "HAY" : TextAsHelmert.AY = MiVal(CampoValor)
                Case "HBY" : TextAsHelmert.BY = MiVal(CampoValor)
                Case "HCY" : TextAsHelmert.cy = MiVal(CampoValor)
            End Select

            Posicion = Posicion2 + 1
            Posicion2 = InStr(Posicion, texto, Convert.ToChar(13))
        Loop

        ' A last line without a trailing CR is parsed the same way.
        Cadena = Mid(texto, Posicion, Len(texto) - Posicion + 1)
        If Trim(Cadena) <> "" Then
            Campo = GetFirstWord(Cadena, " ", True)
            If Left(Campo, 1) = Convert.ToChar(10) Then Campo = Right(Campo, Len(Campo) - 1)
            CampoValor = GetFirstWord(Cadena, " ", True)
            Select Case UCase(Campo)
                Case "HAX" : TextAsHelmert.AX = MiVal(CampoValor)
                Case "HBX" : TextAsHelmert.BX = MiVal(CampoValor)
                Case "HCX" : TextAsHelmert.cx = MiVal(CampoValor)
                Case "HAY" : TextAsHelmert.AY = MiVal(CampoValor)
                Case "HBY" : TextAsHelmert.BY = MiVal(CampoValor)
                Case "HCY" : TextAsHelmert.cy = MiVal(CampoValor)
            End Select
        End If


L0:

    End Function


    Function FileAsDatatable(Fichero As String) As DataTable
        'Cada línea que se lea del archivo (strRec) hay que ponerla como filas 
        'separándola en los diferentes campos que existan
        'Los campos se irán añadiendo al DataTable según se vayan detectando
        'El separador de campos ha de ser Chr(9)
        'Los formatos usados hasta el momento son:
        '   Campo1  Campo2  Campon
        '            Campo1 Campo2  Campon
        '   Campo1 Campo2  Campon
        On Error GoTo L0
        ' The first line sets column names and types. The first column is String(4) when it is
        ' named TIPO and Int32 otherwise. Later columns are typed by prefix in this order: PCAT
        ' String(7), O String(20), SUP Double, SUBPA String(4), and anything else Object.
        Dim dTable As New DataTable
        Dim sr As New System.IO.StreamReader(Fichero, System.Text.Encoding.GetEncoding(1252))
        Dim strRec As String = sr.ReadLine
        ' strtok starts on a new string when passed one and carries on with the same string when
        ' passed DBNull.Value; the loops below treat DBNull.Value as the end of the tokens.
        Dim Campo = strtok(strRec, Convert.ToChar(9))

        If UCase(Campo) = "TIPO" Then
            dTable.Columns.Add(Campo, Type.GetType("System.String"))
            dTable.Columns.Item(Campo).MaxLength = 4
        Else
            dTable.Columns.Add(Campo, Type.GetType("System.Int32"))

        End If
        Campo = strtok(System.DBNull.Value, Convert.ToChar(9))

        Do Until Campo Is System.DBNull.Value
            For car = 1 To Len(Campo)
                ' The Mid statement changes the string in place, turning every space in a column
                ' name into an underscore.
                If Mid(Campo, car, 1) = " " Then Mid(Campo, car, 1) = "_"
            Next

            If UCase(Left(Campo, 4)) = "PCAT" Then
                dTable.Columns.Add(Campo, Type.GetType("System.String"))
                dTable.Columns.Item(Campo).MaxLength = 7
            ElseIf UCase(Left(Campo, 1)) = "O" Then
                dTable.Columns.Add(Campo, Type.GetType("System.String"))
                dTable.Columns.Item(Campo).MaxLength = 20
            ElseIf UCase(Left(Campo, 3)) = "SUP" Then
                dTable.Columns.Add(Campo, Type.GetType("System.Double"))
            ElseIf UCase(Left(Campo, 5)) = "SUBPA" Then
                dTable.Columns.Add(Campo, Type.GetType("System.String"))
                dTable.Columns.Item(Campo).MaxLength = 4
            Else
                dTable.Columns.Add(Campo, Type.GetType("System.Object"))
            End If
            Campo = strtok(System.DBNull.Value, Convert.ToChar(9))
        Loop

        Do Until sr.EndOfStream
            strRec = sr.ReadLine
            Dim rData As DataRow = dTable.NewRow
            ' Tokens fill columns from left to right, so a line with more tokens than columns
            ' raises an error and the load ends through L0.
            Dim Ncolumn As Integer = 0
            Campo = strtok(strRec, Convert.ToChar(9))
            Do Until Campo Is System.DBNull.Value
                If dTable.Columns(Ncolumn).DataType.ToString Is Type.GetType("System.Int32").ToString Then
                    rData(Ncolumn) = Val(Campo)
                Else
                    If dTable.Columns(Ncolumn).DataType.ToString Is Type.GetType("System.Double").ToString Then
                        rData(Ncolumn) = MiVal(Campo)
                    Else
                        rData(Ncolumn) = Campo
                    End If
                End If
                Ncolumn += 1
                Campo = strtok(System.DBNull.Value, Convert.ToChar(9))
            Loop
            dTable.Rows.Add(rData)
            ' Pending window messages are processed after each row is added.
            System.Windows.Forms.Application.DoEvents()

        Loop
        sr.Close()

        Return dTable
L0:
        ' On any error the reader is closed, the rows read so far are dropped and Nothing is
        ' returned.
        If sr IsNot Nothing Then sr.Close()
        Debug.Print("  -> Error al procesar test = " & Fichero)
        Return Nothing

    End Function

    ''' <summary>
    ''' When no object is a pShape and all share the first object's Tabla, the table uses the first
    ''' object's GetDataTable schema, each row is filled by ActualizaDataRow and the object itself
    ''' goes into Objeto. Otherwise four generic columns are used, with lShape preferred over Shape.
    ''' The Objeto column is what CamposDataTableAsText and DatosDataTableAsText turn into a SHAPE
    ''' column when this table is written as text.
    ''' </summary>
    Function pShapesAsDatatable(PShapes As Collection) As DataTable

        Dim objeto As Object
        Dim SeEncuentraTodo As Boolean = True
        Dim tabla As String = PShapes(1).Tabla
        For Each objeto In PShapes
            If TypeOf objeto Is pShape Then
                SeEncuentraTodo = False
                Exit For
            End If
            If tabla <> objeto.tabla Then
                SeEncuentraTodo = False
                Exit For
            End If
        Next

        If SeEncuentraTodo Then
            Dim dTable As DataTable = PShapes(1).GetDataTable
            For Each objeto In PShapes
                Dim rData As DataRow = dTable.NewRow
                objeto.ActualizaDataRow(rData)
                rData("Objeto") = objeto
                dTable.Rows.Add(rData)
            Next
            pShapesAsDatatable = dTable
        Else
            Dim dTable As New DataTable
            dTable.Columns.Add("TABLA", Type.GetType("System.String"))
            dTable.Columns.Add("FeatureID", Type.GetType("System.Int32"))
            dTable.Columns.Add("ROTULO", Type.GetType("System.String"))
            dTable.Columns.Add("SHAPE", Type.GetType("System.Object"))
            For Each objeto In PShapes
                Dim Shape As Object
                If objeto.lshape Is Nothing Then
                    Shape = objeto.Shape
                Else
                    Shape = objeto.lShape
                End If
                ' Calling Rows.Add with no values creates the row, adds it to the table and
                ' returns it, so it is filled in place.
                Dim rData As DataRow = dTable.Rows.Add
                rData("Tabla") = objeto.Tabla
                rData("FeatureID") = objeto.FeatureID
                rData("Rotulo") = objeto.Rotulo
                rData("shape") = Shape

                pShapesAsDatatable = dTable
            Next
        End If


    End Function



End Module
