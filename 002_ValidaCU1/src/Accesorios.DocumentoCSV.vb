' Works with catalogue documents identified by a CSV code, and with related lookups: reading a
' verification URL, finding the next free map number, fetching document bytes, and turning a
' georeferenced plan page into a JPG with a world file. The document bytes come first from the
' Oracle procedure PKG_DOC_CATALOGO.RecuperarDocumento; if that call fails, the file is downloaded
' from DameUrlDescargaCSV. DescargarPlanoGeoreferenciado uses the second localGetBytesDocumento
' overload to get the PDF it renders. AgrupaDataTable is a separate in-memory GROUP BY over a
' DataTable. Connectors, delegation and user come from G_Paquete, and errors go to ShowError and
' become a fallback return value instead of being rethrown.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports CatObjects
Imports CatObjects.GeoUtils.Measurement
Imports CatObjects.Renderers
Imports CatObjects.Symbols


Partial Public Module Accesorios

    ''' <summary>
    ''' Cached URL, valid only while mNombreBDAlfaUrlVerificacionCSV matches the current
    ''' DataConnector server; an empty value means it still has to be read.
    ''' </summary>
    Private mUrlVerificacionCSV As String
    ''' <summary>
    ''' Server the cached URL was read from.
    ''' </summary>
    Private mNombreBDAlfaUrlVerificacionCSV as string 

    ''' <summary>
    ''' Returns urlcatalogo from the aplicacion table, querying once per server and reusing the
    ''' cached value after that.
    ''' </summary>
    Public Function DameUrlVerificacionCSV() As String
        Try
            ' Switching to another server drops the cached URL, so the value is read again from
            ' that server's database.
            If mNombreBDAlfaUrlVerificacionCSV <> G_Paquete.DataConnector.Server Then mUrlVerificacionCSV = ""
            If mUrlVerificacionCSV <> "" Then Return mUrlVerificacionCSV
            Dim OraDa As DataTable = ejecutaQuery("select urlcatalogo from aplicacion", G_Paquete.ODBCAlfaConnector, 0, False)
            ' With no rows nothing is cached, so the next call queries again, and this call
            ' returns the function's default value.
            If OraDa.Rows.Count <> 0 Then
                DameUrlVerificacionCSV = OraDa.Rows(0)("urlcatalogo")
                mUrlVerificacionCSV = DameUrlVerificacionCSV
                mNombreBDAlfaUrlVerificacionCSV = G_Paquete.DataConnector.Server
            End If
        Catch ex As Exception
            ShowError("DameUrlVerificacionCSV", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Returns the lowest unused map number for the current delegation, built as Delegacion * 1000
    ''' plus a 1-based sequence, or -2 on error.
    ''' </summary>
    Public Function PrimerMapaLibre() As Integer
        Dim nSql As String
        Try
            Dim Otable As New DataTable
            '03/10/2007 Cambio ODBCCartoConnector por PrefijoODBCCartoConnector
            nSql = "Select distinct Mapa FROM " & G_Paquete.PrefijoODBCCartoConnector & "MAPA " & _
                     "where VPD = " & G_Paquete.Delegacion & " " & _
                     "and Fechabaja  = 99999999 " & _
                     "order by Mapa"
            ' Only maps of this delegation still in force (Fechabaja 99999999) are read, in
            ' ascending order, which the gap search below relies on.
            Otable = ejecutaQuery(nSql, G_Paquete.ODBCCartoConnector, 0, False)

            ' Walks the counter alongside the last three digits of each map. For example, with
            ' Delegacion 28 and maps 28001, 28002, 28004, the third row gives 4 against 3, so
            ' 28003 is returned.
            Dim Correlativo As Integer = 1
            For Each oRow As DataRow In Otable.Rows
                If Correlativo <> (oRow("mapa") Mod 1000) Then
                    PrimerMapaLibre = Correlativo
                    Exit For
                End If
                Correlativo += 1
            Next
            Otable.Dispose()

            ' With no gap, the counter ends one past the row count: maps 28001 and 28002 give
            ' 28003, and no maps give 28001.
            Return CInt((G_Paquete.Delegacion * 1000) + Correlativo)
        Catch ex As Exception
            ShowError("PrimerMapaLibre", Nothing, False)
            Return -2
        End Try
    End Function

    ''' <summary>
    ''' Fetches a document's bytes by CSV code. If the procedure call fails, the file is downloaded
    ''' and its path is handed back through LocalFile.
    ''' </summary>
    Public Function localGetBytesDocumento(ByVal CSV As String, ByRef LocalFile As String) As Byte()
        Try
            Dim tmpFileName As String = NoExten(CSV)
            ' Drops the 8-character "[ORACLE]" prefix so only the bare code is used in the
            ' download URL; the procedure still receives the full CSV.
            If Left(tmpFileName, 8) = "[ORACLE]" Then tmpFileName = Right(tmpFileName, Len(tmpFileName) - 8)

            ' The Param slots are buffers for the procedure's outputs: a one-byte placeholder for
            ' the document, then padded strings sized for each returned text.
            Dim pDocCSV() As Byte = New Byte(0) {}
            Dim Param(6) As Object
            Param(0) = pDocCSV(0)
            Param(1) = Space(10) 'Espacio para el mimeType
            Param(2) = Space(100) 'Espacio para el nombre de fichero
            Param(3) = Space(100) 'Espacio para el msgError1
            Param(4) = Space(100) 'Espacio para el msgerror2
            Param(5) = Space(100) 'Espacio para el sistemaprodictor

            ' Four input values follow Param, then six output slots that are mapped to Param(0)
            ' through Param(5).
            If EjecutaProcedimientoOracleNet(G_Paquete.ODBCCartoConnector, "PKG_DOC_CATALOGO.RecuperarDocumento", 4, 6, Param, _
                G_Paquete.Delegacion, CSV, "SIGCA", G_Paquete.UsuarioBDAlfa, _
                Param(0), Param(1), Param(2), Param(3), Param(4), Param(5)) Then
                If Param.Length <> 0 And Not Param Is Nothing Then
                    Dim vMsgError1 As String = Param(4)
                    Dim vMsgError2 As String = Param(5)
                    ' The error text is read from Param(4), with detail in Param(5). When it is
                    ' empty, Param(0) holds the document. Otherwise the message is shown and
                    ' Nothing is returned without trying the download.
                    If vMsgError1 = "" Then
                        Return Param(0)
                    Else
                        MessageBox.Show("ERROR " & vMsgError1 & ": " & vMsgError2, "Sigca3", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End If
                End If
            End If
            ' Reached only when the procedure call returns False; LocalFile starts as the temp
            ' directory for the download.
            LocalFile = GetDirTemp()
            If DescargaFicheroIE(DameUrlDescargaCSV() & tmpFileName, LocalFile, False) Then
                Dim fl As New System.IO.FileStream(LocalFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Dim Datos() As Byte

                fl.Position = 0
                ' The array is sized to exactly the file length and filled with a single Read
                ' call.
                ReDim Datos(CInt(fl.Length - 1))
                fl.Read(Datos, 0, fl.Length)
                fl.Close()
                fl.Dispose()
                ' The path handed back to the caller gets a backslash and the bare file name
                ' appended to the value DescargaFicheroIE left.
                LocalFile = LocalFile & "\" & tmpFileName

                Return Datos
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ShowError("localGetBytesDocumento", ex, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as the overload above, except that LocalFile goes to the download as the caller
    ''' gave it, no file name is appended afterwards, and the error box has no caption.
    ''' </summary>
    Public Function localGetBytesDocumento(ByVal CSV As String, ByVal FeatureId As Long, Optional ByRef LocalFile As String = "") As Byte()
        Try
            Dim tmpFileName As String = NoExten(CSV)
            If Left(tmpFileName, 8) = "[ORACLE]" Then tmpFileName = Right(tmpFileName, Len(tmpFileName) - 8)

            Dim pDocCSV() As Byte = New Byte(0) {}
            Dim Param(6) As Object
            Param(0) = pDocCSV(0)
            Param(1) = Space(10)  'Espacio para el mimeType
            Param(2) = Space(100) 'Espacio para el nombre de ficheo
            Param(3) = Space(100) 'Espacio para el msgError1
            Param(4) = Space(100) 'Espacio para el msgerror2
            Param(5) = Space(100) 'Espacio para el sistemaprodictor

            If EjecutaProcedimientoOracleNet(G_Paquete.ODBCCartoConnector, "PKG_DOC_CATALOGO.RecuperarDocumento", 4, 6, Param, _
                G_Paquete.Delegacion, CSV, "SIGCA", G_Paquete.UsuarioBDAlfa, _
                Param(0), Param(1), Param(2), Param(3), Param(4), Param(5)) Then

                If Param.Length <> 0 And Not Param Is Nothing Then
                    Dim vMsgError1 As String = Param(4)
                    Dim vMsgError2 As String = Param(5)
                    If vMsgError1 = "" Then
                        Return Param(0)
                    Else
                        MessageBox.Show("ERROR " & vMsgError1 & ": " & vMsgError2)
                        Return Nothing
                    End If
                End If
            End If
            ' DescargaFicheroIE sets LocalFile to the downloaded file, whatever it held before.
            If DescargaFicheroIE(DameUrlDescargaCSV() & tmpFileName, LocalFile, False) Then
                Dim fl As New System.IO.FileStream(LocalFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Dim Datos() As Byte

                fl.Position = 0
                ReDim Datos(CInt(fl.Length - 1))
                fl.Read(Datos, 0, fl.Length)
                fl.Close()
                fl.Dispose()

                Return Datos
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ShowError("localGetBytesDocumento", ex, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes ruta.PDF, ruta.JPG and ruta.JPGW for a plan page that has a row in SDC.GEOREF_PLANOS.
    ''' Returns True even when there is no such row and nothing is written, and False after a
    ''' reported error.
    ''' </summary>
    Public Function DescargarPlanoGeoreferenciado(ByVal CSV As String, ByVal numPagina As Integer, ByVal ruta As String) As Boolean
        Try
            Dim afquery As String = "Select * from SDC.GEOREF_PLANOS " & _
                                 "where CSV = '" & CSV.Replace("'", "''") & "' and pagina = " & numPagina
            Dim afDt As DataTable = ejecutaQuery(afquery, G_Paquete.ODBCCartoConnector, 0, False)
            If afDt.Rows.Count > 0 Then

                ' If no bytes come back, DocBytes.Length throws, and the catch makes the result
                ' False.
                Dim DocBytes() As Byte = localGetBytesDocumento(CSV, 0, "")

                Using DocStream As New IO.FileStream(ruta & ".PDF", IO.FileMode.Create, IO.FileAccess.Write)
                    DocStream.Write(DocBytes, 0, DocBytes.Length)
                    DocStream.Close()
                    DocStream.Dispose()
                End Using
                Dim plImageLayer As New ImageLayer
                plImageLayer.File = ruta & ".PDF"
                ' The layer page is the stored page plus one, so pagina 0 exports PDF page 1; a
                ' single-page PDF ignores the number.
                If plImageLayer.PDFTieneVariasPaginas Then
                    plImageLayer.PDFSetPagina(numPagina + 1)
                End If
                plImageLayer.exportImageAsJPG(ruta & ".JPG")
                plImageLayer.Dispose()

                Dim afDr As DataRow = afDt.Rows(0)

                Dim ax As Double, bx As Double, cx As Double
                Dim ay As Double, by As Double, cy As Double

                ax = MiVal(afDr("HAX"))
                bx = MiVal(afDr("HBX"))
                cx = MiVal(afDr("HCX"))
                ay = MiVal(afDr("HAY"))
                by = MiVal(afDr("HBY"))
                cy = MiVal(afDr("HCY"))
                Dim JPGWfile As String
                JPGWfile = ruta & ".JPGW"
                Using worldFile As New IO.StreamWriter(JPGWfile)
                ' ToString follows the current culture, so commas become dots to keep the file
                ' readable whatever the decimal separator is.
                worldFile.WriteLine(Replace(ax.ToString("0.00000000"), ",", ".", 1, -1, CompareMethod.Binary))
                worldFile.WriteLine(Replace(bx.ToString("0.00000000"), ",", ".", 1, -1, CompareMethod.Binary))
                worldFile.WriteLine(Replace(ay.ToString("0.00000000"), ",", ".", 1, -1, CompareMethod.Binary))
                worldFile.WriteLine(Replace(by.ToString("0.00000000"), ",", ".", 1, -1, CompareMethod.Binary))
                ' The two offset lines are the transform evaluated at column 1, row 1. For
                ' example, ax 0.5, bx 0 and cx 1000 give 1000.500.
                worldFile.WriteLine(Replace((cx + ax + bx).ToString("0.000"), ",", ".", 1, -1, CompareMethod.Binary))
                worldFile.WriteLine(Replace((cy + ay + by).ToString("0.000"), ",", ".", 1, -1, CompareMethod.Binary))

                Dim Proy As Proyeccion
                Proy = DameObjetoProyeccion(CInt(afDr("huso")), True)

                ' After the six numbers come two more lines: the last two digits of Identif for
                ' the projection of the row's huso, and its ellipsoid.
                worldFile.WriteLine(Trim(CStr(Proy.Identif Mod 100)))
                worldFile.WriteLine(Proy.Elipsoide)

                worldFile.Close()
                End Using
            End If
            afDt.Dispose()
            Return True
        Catch ex As Exception
            ShowError("DescargarPlanoGeoreferenciado", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Groups Origen like SQL GROUP BY, adding min, max and sum columns plus _COUNT (rows per
    ''' group) and _NROW (position of the group's first row in the sorted source view).
    ''' </summary>
    Public Function AgrupaDataTable( _
                        ByVal Origen As DataTable, _
                        ByVal ColCamposGroupBy() As String, _
                        ByVal ColCamposMin() As String, _
                        ByVal ColcamposMax() As String, _
                        ByVal ColcamposSum() As String, _
                        ByVal filtro As String) As DataTable

        Try
            ' DefaultView belongs to Origen, so the filter and sort set here stay on Origen's
            ' default view after the call.
            Dim dv As DataView = Origen.DefaultView
            If filtro <> "" Then
                dv.RowFilter = filtro
            End If
            ' Gives one result row per distinct combination of the group columns; the aggregate
            ' columns are added after it.
            AgrupaDataTable = dv.ToTable(True, ColCamposGroupBy)
            Dim ColCount As Boolean = False
            AgrupaDataTable.Columns.Add("_COUNT", Type.GetType("System.Int32"))
            Dim ColNROW As Boolean = False
            AgrupaDataTable.Columns.Add("_NROW", Type.GetType("System.Int32"))
            Dim campo As String
            For Each campo In ColCamposMin
                If Not campo Is Nothing Then
                    ' "_NROW" in the Min list takes each group's _NROW from the source row instead
                    ' of its position, and the column is not added again.
                    If campo = "_NROW" Then
                        ColNROW = True
                    ElseIf campo <> "" Then
                        Dim newCol As DataColumn = AgrupaDataTable.Columns.Add(campo, Origen.Columns(campo).DataType)
                        If Origen.Columns(campo).MaxLength > 0 Then
                            newCol.MaxLength = Origen.Columns(campo).MaxLength
                        End If
                    End If
                End If
            Next
            For Each campo In ColcamposMax
                If Not campo Is Nothing Then
                    If campo <> "" Then
                        Dim newCol As DataColumn = AgrupaDataTable.Columns.Add(campo, Origen.Columns(campo).DataType)
                        If Origen.Columns(campo).MaxLength > 0 Then
                            newCol.MaxLength = Origen.Columns(campo).MaxLength
                        End If
                    End If
                End If
            Next
            For Each campo In ColcamposSum
                If Not campo Is Nothing Then
                    ' "_COUNT" in the Sum list adds up the source _COUNT values instead of
                    ' counting rows, so an already grouped table can be grouped again.
                    If campo = "_COUNT" Then
                        ColCount = True
                    ElseIf campo <> "" Then
                        Dim newCol As DataColumn = AgrupaDataTable.Columns.Add(campo, Origen.Columns(campo).DataType)
                        If Origen.Columns(campo).MaxLength > 0 Then
                            newCol.MaxLength = Origen.Columns(campo).MaxLength
                        End If
                    End If
                End If
            Next

            Dim camposGroupby As String = ""
            For Each campo In ColCamposGroupBy
                If Not campo Is Nothing Then
                    camposGroupby &= campo & ","
                End If
            Next
            camposGroupby = camposGroupby.TrimEnd(","c)

            ' The result and the view are sorted on the same key, so the walk below meets the
            ' groups in the same order in both.
            AgrupaDataTable = OrdenaDataTable(AgrupaDataTable, camposGroupby)

            ' An empty array has UBound -1 and gives a zero-length buffer, but a Nothing array
            ' throws here.
            Dim MinValues(UBound(ColCamposMin, 0)) As Double
            Dim MaxValues(UBound(ColcamposMax, 0)) As Double
            Dim Sumatorios(UBound(ColcamposSum, 0)) As Double

            dv.Sort = camposGroupby
            Dim j As Integer = 0
            Dim dr As DataRow
            Dim drv As DataRowView
            ' Merge walk: j stays on the sorted view and moves past each group's source rows while
            ' i moves over the result rows.
            For i As Integer = 0 To AgrupaDataTable.Rows.Count - 1
                dr = AgrupaDataTable.Rows(i)
                If j = dv.Count Then
                    Exit For
                End If
                drv = dv.Item(j)
                Dim nrows As Integer
                For index As Integer = 0 To UBound(ColCamposMin, 0)
                    ' Min and max start from the group's first source row; nulls count as 0.
                    MinValues(index) = nvl(drv(ColCamposMin(index)), 0)
                Next index
                For index As Integer = 0 To UBound(ColcamposMax, 0)
                    MaxValues(index) = nvl(drv(ColcamposMax(index)), 0)
                Next index
                For index As Integer = 0 To UBound(ColcamposSum, 0)
                    Sumatorios(index) = 0
                Next index
                If ColNROW Then
                    nrows = CInt(drv("_NROW"))
                Else
                    nrows = j
                End If
                Dim ncount As Integer = 0
                ' For example, with source rows (A,1), (A,3), (B,2) grouped on the first column
                ' and the second summed: A gets 4, count 2, _NROW 0 and j ends at 2; B gets 2,
                ' count 1, _NROW 2.
                While j < dv.Count
                    drv = dv.Item(j)
                    For Each campo In ColCamposGroupBy
                        Dim valor1 As String = nvl(dr(campo), "")
                        Dim valor2 As String = nvl(drv(campo), "")
                        ' Values are compared as trimmed strings with nulls as "", and the first
                        ' column that differs ends the group.
                        If Trim(valor2) <> Trim(valor1) Then
                            Exit While
                        End If
                    Next
                    Dim index2 As Integer
                    For index2 = 0 To ColCamposMin.Length - 1
                        If nvl(drv(ColCamposMin(index2)), 0) < MinValues(index2) Then
                            MinValues(index2) = nvl(drv(ColCamposMin(index2)), 0)
                        End If
                    Next index2
                    For index2 = 0 To ColcamposMax.Length - 1
                        If nvl(drv(ColcamposMax(index2)), 0) > MaxValues(index2) Then
                            MaxValues(index2) = nvl(drv(ColcamposMax(index2)), 0)
                        End If
                    Next index2
                    For index2 = 0 To ColcamposSum.Length - 1
                        Sumatorios(index2) += nvl(drv(ColcamposSum(index2)), 0)
                    Next index2
                    If ColCount Then
                        ncount = drv("_COUNT") + ncount
                    Else
                        ncount += 1
                    End If
                    j += 1
                End While
                Dim ind As Integer
                For ind = 0 To ColCamposMin.Length - 1
                    dr.Item(ColCamposMin(ind)) = MinValues(ind)
                Next ind
                For ind = 0 To ColcamposMax.Length - 1
                    dr.Item(ColcamposMax(ind)) = MaxValues(ind)
                Next ind
                For index2 As Integer = 0 To ColcamposSum.Length - 1
                    dr.Item(ColcamposSum(index2)) = Sumatorios(index2)
                Next index2
                dr("_COUNT") = ncount
                dr("_NROW") = nrows
            Next
        Catch ex As Exception
            ' On error the caller gets the table built so far, or Nothing if the failure came
            ' before ToTable.
            ShowError("AgrupaDataTable", ex, False)
        End Try
    End Function

End Module
