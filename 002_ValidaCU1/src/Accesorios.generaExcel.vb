' Exports a DataTable to a file, and loads query results into a DataTable while a progress form
' updates. generaExcel first decides the output format. Above 30000 rows, or when forced, it asks
' the user for a file (or silently switches to .DBF) and hands DBF or XLS output to GeneraDBF or
' generaExcelViejo. Otherwise, and for an XML choice, it writes a one-sheet spreadsheet XML
' workbook itself: a header row, then one row per record. ejecutaQueryPaciencia reads the
' connection object's assembly version to choose how the query runs.
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports ValidaCU1.Oracle.DataAccess.Client
Imports ValidaCU1.General

Partial Public Module Accesorios

	''' <summary>
	''' ruta is ByRef, so the caller gets back the path actually used, which may differ in name or
	''' extension from the one passed in. The result is True when a file was written or handed to
	''' the DBF/XLS writer. It is False when the user chose no file, the format was unknown, or
	''' writing failed.
	''' </summary>
	Public Function generaExcel(ByRef ruta As String, ByRef dtDatos As DataTable, Optional ModoSilencioso As Boolean = False, Optional forzarDBF As Boolean = False) As Boolean
		Dim Valor As String, filas As Integer, columnas As Integer, Fic As StreamWriter
		Dim col As DataColumn, row As DataRow, formato As String
		Dim milinea As String, milinea2 As String, retorno As Boolean, extension As String
		Dim estilo As String
		Try
			If dtDatos.Rows.Count > 30000 Or forzarDBF Then
				If Not ModoSilencioso Then
					MessageBox.Show("Debido a que hay mas de 30000 registros, se ha cambiado el tipo de fichero de XML a DBF, compatible con OpenOffice y Excel." & vbCrLf &
									"No obstante puede seleccionar que el fichero se genere en formato XML o XLS." & vbCrLf &
									"Formato XLS: es compatible con Excel y OpenOffice, pero OpenOffice trata mal las referencias catastrales que empiezan por 0" & vbCrLf &
									"Formato XML: se genera todo correcto, pero OpenOffice no lo puede abrir por tener más de 30000 registros", "Generar Excel", MessageBoxButtons.OK, MessageBoxIcon.Information)
					Dim dlg As New SaveFileDialog
					dlg.DefaultExt = "DBF"
					dlg.Title = "Seleccione el fichero a generar"
					dlg.InitialDirectory = dirName(ruta)
					dlg.FileName = NoExten(FileName(ruta))
					dlg.Filter = "Ficheros Dbase III (DBF)|*.DBF|Ficheros Excel (XLS)|*.XLS|Ficheros XML|*.XML"
					dlg.ShowDialog()
					' If the dialog is cancelled, FileName is empty, so the Exit Try below leaves
					' retorno False.
					ruta = dlg.FileName
					If ruta = "" Then
						MessageBox.Show("Debe seleccionar un fichero")
						Exit Try
					End If
				Else
					' In silent mode no dialog is shown. The path goes through NoExten and gets
					' ".DBF" appended, so the Select below takes the DBF branch.
					ruta = NoExten(ruta) & ".DBF"
				End If
				Select Case GetExtension(ruta).ToUpper
					Case "DBF"
						GeneraDBF(ruta, dtDatos)
						Return True
					Case "XLS"
						generaExcelViejo(ruta, dtDatos)
						Return True
					' XML does not return here. Control falls out of the Select and continues into
					' the XML writer below, whatever the row count.
					Case "XML"
						Console.WriteLine("")
					Case Else
						MessageBox.Show("Formato desconocido")
						Return False
				End Select
			End If
			' Also reached for 30000 rows or fewer. A request for .xls or .xlsx is renamed to
			' .xml, and the content written is always the XML workbook.
			extension = GetExtension(ruta).ToUpper
			If extension = "XLS" Or extension = "XLSX" Then
				ruta = NoExten(ruta) & ".xml"
				MessageBox.Show("Se pidió generar XLS o XLSX, pero se cambia a XML por compatibilidad con versiones superiores a Excel 2007")
			End If
			BorraFichero(ruta, "")
			' The writer encodes with code page 1252 while the header declares ISO-8859-1.
			' Accented text in cell values is written with this single-byte encoding.
			Fic = New StreamWriter(ruta, False, Encoding.GetEncoding(1252))
			Fic.WriteLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
			Fic.WriteLine("<?mso-application progid=""Excel.Sheet""?>")
			Fic.WriteLine("<Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet""")
			Fic.WriteLine(" xmlns:o=""urn:schemas-microsoft-com:office:office""")
			Fic.WriteLine(" xmlns:x=""urn:schemas-microsoft-com:office:excel""")
			Fic.WriteLine(" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""")
			Fic.WriteLine(" xmlns:c=""urn:schemas-microsoft-com:office:component:spreadsheet""")
			Fic.WriteLine(" xmlns:html=""http://www.w3.org/TR/REC-html40""")
			Fic.WriteLine(" xmlns:x2=""http://schemas.microsoft.com/office/excel/2003/xml""")
			Fic.WriteLine(" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")
			Fic.WriteLine(" <DocumentProperties xmlns=""urn:schemas-microsoft-com:office:office"">")
			Fic.WriteLine("  <Version>11.9999</Version>")
			Fic.WriteLine(" </DocumentProperties>")
			Fic.WriteLine(" <OfficeDocumentSettings xmlns=""urn:schemas-microsoft-com:office:office"">")
			Fic.WriteLine(" <ExcelWorkbook xmlns=""urn:schemas-microsoft-com:office:excel""></ExcelWorkbook>")
			Fic.WriteLine("  <Colors>")
			Fic.WriteLine("   <Color>")
			Fic.WriteLine("    <Index>3</Index>")
			Fic.WriteLine("    <RGB>#C0C0C0</RGB>")
			Fic.WriteLine("   </Color>")
			Fic.WriteLine("   <Color>")
			Fic.WriteLine("    <Index>4</Index>")
			Fic.WriteLine("    <RGB>#FF0000</RGB>")
			Fic.WriteLine("   </Color>")
			Fic.WriteLine("  </Colors>")
			Fic.WriteLine(" </OfficeDocumentSettings>")
			' The header cells use s32 (bordered, grey fill). s21 is the table and column default.
			' Data cells get no style attribute.
			Fic.WriteLine(" <Styles>")
			Fic.WriteLine("  <Style ss:ID=""Default"" ss:Name=""Normal"">")
			Fic.WriteLine("   <Alignment ss:Vertical=""Bottom""/>")
			Fic.WriteLine("   <Borders/>")
			Fic.WriteLine("   <Font/>")
			Fic.WriteLine("   <Interior/>")
			Fic.WriteLine("   <NumberFormat/>")
			Fic.WriteLine("   <Protection/>")
			Fic.WriteLine("  </Style>")
			Fic.WriteLine("  <Style ss:ID=""s21"" ss:Name=""Default"">")
			Fic.WriteLine("  </Style>")
			Fic.WriteLine("  <Style ss:ID=""s26"" ss:Name=""Excel Built-in Normal"">")
			Fic.WriteLine("   <Font ss:FontName=""Arial1""/>")
			Fic.WriteLine("   <NumberFormat ss:Format=""Fixed""/>")
			Fic.WriteLine("  </Style>")
			Fic.WriteLine("  <Style ss:ID=""s32"" ss:Parent=""s26"">")
			Fic.WriteLine("   <Borders>")
			Fic.WriteLine("    <Border ss:Position=""Bottom"" ss:LineStyle=""Continuous"" ss:Weight=""1""/>")
			Fic.WriteLine("    <Border ss:Position=""Left"" ss:LineStyle=""Continuous"" ss:Weight=""1""/>")
			Fic.WriteLine("    <Border ss:Position=""Right"" ss:LineStyle=""Continuous"" ss:Weight=""1""/>")
			Fic.WriteLine("    <Border ss:Position=""Top"" ss:LineStyle=""Continuous"" ss:Weight=""1""/>")
			Fic.WriteLine("   </Borders>")
			Fic.WriteLine("   <Font ss:FontName=""Arial1""/>")
			Fic.WriteLine("   <Interior ss:Color=""#E0E0E0"" ss:Pattern=""Solid""/>")
			Fic.WriteLine("   <NumberFormat ss:Format=""Fixed""/>")
			Fic.WriteLine("  </Style>")
			Fic.WriteLine(" </Styles>")
			Fic.WriteLine(" <Worksheet ss:Name=""Hoja1"">")
			' The declared extents leave one spare row and one spare column. For example, 10
			' records and 3 columns give ExpandedRowCount 12 and ExpandedColumnCount 4, while 11
			' rows (header plus data) and 3 cells per row are written.
			filas = dtDatos.Rows.Count + 2
			columnas = dtDatos.Columns.Count + 1
			'Preparo la accesibilidad X Excel
			Fic.WriteLine("  <Table ss:ExpandedColumnCount=""" & columnas & """ ss:ExpandedRowCount=""" & filas & """ x:FullColumns=""1""")
			Fic.WriteLine("   x:FullRows=""1"" ss:StyleID=""s21"" ss:DefaultColumnWidth=""60"">")
			Fic.WriteLine("   <Column ss:StyleID=""s21"" ss:Width=""59.25""/>")
			'Cabecera de las columnas
			Fic.WriteLine("   <Row ss:AutoFitHeight=""0"">")
			For Each col In dtDatos.Columns
				Fic.WriteLine("    <Cell ss:StyleID=""s32""><Data ss:Type=""String"">" & col.ColumnName & "</Data></Cell>")
			Next
			Fic.WriteLine("   </Row>")
			'Los datos
			For Each row In dtDatos.Rows
				estilo = ""
				Fic.WriteLine("   <Row ss:AutoFitHeight=""0"">")
				For Each col In dtDatos.Columns
					' The type is matched on its FullName string. Any type not in the list, such
					' as Decimal, Single or DateTime, goes to the String branch.
					Select Case col.DataType.FullName
						Case "System.Int16", "System.Int32", "System.Integer", "System.Double", "System.Int64"
							formato = "Number"
							' A null numeric value is written as 0, not as an empty cell.
							If DBNull.Value.Equals(row(col)) Then
								Valor = "0"
							ElseIf row(col) Is Nothing Then
								Valor = "0"
							Else
								' The value is converted to Double, formatted by MiStr and
								' trimmed. A value that cannot convert raises an exception, which
								' ends the export through the Catch.
								Valor = MiStr(CDbl(row(col))).Trim
							End If
							milinea = Valor
						Case Else
							If DBNull.Value.Equals(row(col)) Then
								milinea2 = ""
							ElseIf row(col) Is Nothing Then
								milinea2 = ""
							ElseIf row(col).ToString.Trim = "" Then
								milinea2 = ""
							Else
								milinea2 = Trim(CStr(row(col)))
							End If
							' The angle brackets are stripped so the text cannot open or close XML
							' tags. The square brackets are stripped so the text cannot end the
							' CDATA section added below.
							milinea2 = milinea2.Replace("<", "")
							milinea2 = milinea2.Replace(">", "")
							milinea2 = milinea2.Replace("[", "")
							milinea2 = milinea2.Replace("]", "")
							milinea = milinea2
							If milinea2 <> "" Then
								' A value containing any of these characters is wrapped in CDATA,
								' so an & or a quote character passes through without escaping.
								' Text without them is written as is.
								If milinea2.Contains("-") Or milinea2.Contains("+") Or milinea2.Contains("/") Or milinea2.Contains("\") Or milinea2.Contains("=") Or milinea2.Contains("&") Or milinea2.Contains("'") Then milinea = "<![CDATA[" & milinea2 & "]]>"
							End If
							formato = "String"
					End Select

					' estilo is reset to empty for each row, so every data cell is written as a
					' bare Cell element.
					Fic.WriteLine("    <Cell" & estilo & "><Data ss:Type=""" & formato & """>" & milinea & "</Data></Cell>")
				Next
				Fic.WriteLine("   </Row>")
			Next
			'Cierres del fichero
			Fic.WriteLine("  </Table>")
			Fic.WriteLine(" </Worksheet>")
			Fic.WriteLine("</Workbook>")
			Fic.Close()
			retorno = True
		Catch ex As Exception
			' On any error the writer is closed and retorno stays False.
			If Fic IsNot Nothing Then Fic.Close()
		End Try
		Return retorno
	End Function
	''' <summary>
	''' It returns a DataTable whose columns come from the reader's schema, or Nothing on error. For
	''' unrecognised driver versions it returns no table. frmPac must already be shown, because its
	''' label and progress bar are updated on every row.
	''' </summary>
	Function ejecutaQueryPaciencia(queryBusqueda As String, ByRef Conexion As Object, ByRef frmPac As frmPaciencia) As DataTable
		Dim VersionDriver As String, Contador As Integer
		Dim MiComando As Object, dataReader As Object
		Try
			Dim dt As DataTable, dcFila As DataColumn, drCampos As DataRow
			Dim drFila As DataRow, pos As Integer

			Dim partesVersion As String() = Conexion.GetType.AssemblyQualifiedName.Split(",")
			Dim i As Integer, parte As String
			For i = 0 To partesVersion.Length
				parte = Trim(partesVersion(i))
				If Left(parte, 7) = "Version" Then
					VersionDriver = Right(parte, parte.Length - 8) : Exit For
				End If
			Next
			VersionDriver = Left(VersionDriver, 4)
			Select Case VersionDriver
				Case "2.10", "10.2", "4.10"
					' The command is created through reflection from the connection's own
					' assembly, so it comes from the same driver assembly as the connection
					' object.
					MiComando = Conexion.GetType.Assembly.CreateInstance("Oracle.DataAccess.Client.OracleCommand")
					MiComando.Connection = Conexion
					MiComando.CommandText = queryBusqueda
					dataReader = MiComando.ExecuteReader()
					' Each schema row describes one result column. String columns also take their
					' MaxLength from Columnsize, so longer values would be rejected when a row is
					' added.
					dt = dataReader.GetSchemaTable
					ejecutaQueryPaciencia = New DataTable
					For Each drCampos In dt.Rows
						dcFila = New DataColumn
						dcFila.ColumnName = drCampos("ColumnName")
						dcFila.DataType = drCampos("DataType")
						If UCase(dcFila.DataType.Name) = "STRING" Then
							dcFila.MaxLength = drCampos("Columnsize")
						End If
						ejecutaQueryPaciencia.Columns.Add(dcFila)
					Next
					' Value cycles 0 to 499 (Contador Mod 500) and never reaches the maximum.
					' Record 1234, for example, shows as 234.
					frmPac.ProgressBar1.Maximum = 501
					While dataReader.Read()
						frmPac.lblAbajo.Text = "Registros tratados: " & Contador
						frmPac.ProgressBar1.Value = Contador Mod 500
						' DoEvents lets the form repaint during a long read loop on the UI thread.
						Application.DoEvents()
						drFila = ejecutaQueryPaciencia.NewRow
						For pos = 0 To ejecutaQueryPaciencia.Columns.Count - 1
							' Values are copied by ordinal, which relies on the columns having
							' been added in schema order above.
							drFila(pos) = dataReader.Item(pos)
						Next
						ejecutaQueryPaciencia.Rows.Add(drFila)
						Contador = Contador + 1
					End While
				Case "2.11", "11.2", "4.11", "4.12"
					ejecutaQueryPaciencia = ejecutaQueryPaciencia11(queryBusqueda, Conexion, frmPac)
				Case Else
					MessageBox.Show("Sin programar")
			End Select

		Catch ex As Exception
			ShowDebug("ejecutaQueryPaciencia. Error: " & ex.Message)
			' Errors are logged through ShowDebug and Nothing is returned. The Finally block still
			' closes the reader and disposes the command if they were created.
			ejecutaQueryPaciencia = Nothing
		Finally
			If dataReader IsNot Nothing Then dataReader.Close()
			If MiComando IsNot Nothing Then MiComando.Dispose()
		End Try
	End Function

	Private Function ejecutaQueryPaciencia11(queryBusqueda As String, ByRef Conexion As Object, ByRef frmPac As frmPaciencia) As DataTable
		Try
		Catch ex As Exception
			ShowDebug("ejecutaQueryPaciencia11. Error: " & ex.Message)
		End Try
	End Function


End Module
