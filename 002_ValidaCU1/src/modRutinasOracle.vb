' Runs Oracle stored procedures and SQL statements through OracleCommand objects, and sends ODBC
' and OleDb connections through their own data adapters. Each Oracle routine first asks G_Paquete
' for a command already built for the same procedure or statement text and connection string. If
' there is none, it builds one, prepares it and hands it back to G_Paquete. On later calls only
' parameter values and sizes are refreshed, so callers must keep the same parameter count and
' order. FechaActual reads the database clock through ejecutaQuery, which sends every connection
' that is not ODBC or OleDb to ejecutaSelectOptimizado. Errors go to ShowError, and the routine
' returns False or Nothing.
#If USAODBC = 0 Then
Imports System.Data.SqlClient
#End If
Imports System.Data.Common
#If USADAMEN Then
Imports CatObjects.Oracle.DataAccess.Client
#Else
Imports ValidaCU1.Oracle.DataAccess.Client
#End If

Module modRutinasOracle

	Public Function EjecutaFuncionOracleNet(ConexionODBC As Object, NombreFuncion As String, nParametrosInput As Integer, nOutput As Integer, ByRef ParametrosSalida As Object, ParamArray Parametros() As Object) As Object
		Try

		Catch ex As Exception
			EjecutaFuncionOracleNet = ""
			ShowError("EjecutaFuncionOracleNet", ex, True)
		End Try
	End Function

	Public Function EjecutaFuncionOracleNetUDT(ConexionODBC As Object, NombreFuncion As String, nParametrosInput As Integer, nOutput As Integer, ByRef ParametrosSalida As Object, NombreObjOracle As String, ParamArray Parametros() As Object) As Object
		Try

		Catch ex As Exception
			EjecutaFuncionOracleNetUDT = ""
			ShowError("EjecutaFuncionOracleNet", ex, True)
		End Try
	End Function

	Public Function EjecutaProcedimientoOracleNet(ConexionODBC As Object, NombreProcedimiento As String, nParametrosInput As Integer, nOutput As Integer, ByRef ParametrosSalida As Object(), ParamArray Parametros() As Object) As Boolean
		Try

		Catch ex As Exception
			EjecutaProcedimientoOracleNet = False
			ShowError("EjecutaProcedimientoOracleNet", ex, True)
		End Try
	End Function

	''' <summary>
	''' Calls a procedure whose last argument is an output ref cursor and returns the rows it
	''' yields. The first nParametrosInput values are inputs and any remaining values are VarChar2
	''' outputs. If the connection is not an OracleConnection, the function returns False without
	''' reporting an error.
	''' </summary>
	Public Function EjecutaProcedimientoOracleNetDT(ConexionODBC As Object, NombreProcedimiento As String, nParametrosInput As Integer, nOutput As Integer, ByRef ParametrosSalida As DataTable, ParamArray Parametros() As Object) As Boolean
		Try
			Dim cmd As OracleCommand
			Dim PL As OracleParameter = Nothing
			If TypeOf ConexionODBC Is OracleConnection Then

				' The cached command is keyed by procedure name plus connection string, so the
				' same procedure on another connection gets its own command.
				If Not G_Paquete Is Nothing Then cmd = G_Paquete.BuscaTablaProcedimientosOracle(NombreProcedimiento, ConexionODBC.ConnectionString)
				If cmd Is Nothing Then
					cmd = New OracleCommand
					cmd.Connection = ConexionODBC
					cmd.CommandType = CommandType.StoredProcedure
					Dim i As Integer = 0
					For Each x In Parametros
						i += 1
						Dim nInOut As ParameterDirection

						If i <= nParametrosInput Then
							nInOut = ParameterDirection.Input
						Else
							nInOut = ParameterDirection.Output
						End If

						' Sizes have a floor: outputs get at least 255 characters and inputs at
						' least 20. For example, an input "ABC" gets size 20 and a 300-character
						' output gets size 300.
						Dim txt As String = CStr(x)
						Dim nSize As Integer = Len(txt)
						If nInOut = ParameterDirection.Output Then
							If nSize < 255 Then nSize = 255
						Else
							If nSize < 20 Then nSize = 20
						End If
						If nSize = 0 Then nSize = 1
						PL = cmd.CreateParameter()
						PL.ParameterName = ""
						PL.OracleDbType = OracleDbType.VarChar2
						PL.Direction = nInOut
						PL.Size = nSize
						PL.Value = txt
						cmd.Parameters.Add(PL)

					Next
					' The ref cursor is always added after the caller's values, so the procedure
					' signature must end with an output cursor.
					cmd.Parameters.Add("DTCURSOR", PL.OracleDbType.RefCursor).Direction = ParameterDirection.Output
					cmd.CommandText = NombreProcedimiento
					cmd.Prepare()
					If Not G_Paquete Is Nothing Then G_Paquete.AddTablaProcedimientosOracle = cmd
				Else

					' On reuse, positions below nParametrosInput take the new value and grow their
					' Size when the text is longer. A Size never shrinks. Later positions are
					' reset to "".
					Dim i As Integer = 0
					For Each x In Parametros
						If i < nParametrosInput Then
							If Not TypeOf x Is Array And Not TypeOf x Is DBNull Then
								If Len(CStr(x)) > cmd.Parameters.Item(i).Size Then cmd.Parameters.Item(i).Size = Len(CStr(x))
							End If
							cmd.Parameters.Item(i).Value = x
						Else
							cmd.Parameters.Item(i).Value = ""
						End If
						i += 1
					Next
				End If
				Dim miAdapter As New OracleDataAdapter(cmd)
				Dim miDataset As New DataSet
				' Maps the adapter's default source table name so the filled table is called
				' "Resultados". Only the first table is returned.
				miAdapter.TableMappings.Add("Table", "Resultados")
				miAdapter.Fill(miDataset)
				ParametrosSalida = miDataset.Tables(0)

				EjecutaProcedimientoOracleNetDT = True
			Else
				EjecutaProcedimientoOracleNetDT = False
			End If
		Catch ex As Exception
			EjecutaProcedimientoOracleNetDT = False
			ShowError("EjecutaProcedimientoOracleNetDT", ex, False)
		End Try
	End Function

	''' <summary>
	''' Dispatches on the connection type. maxRecords 0 means all rows, otherwise at most that many
	''' from the first row.
	''' </summary>
	Public Function ejecutaQuery(query As String, conexion As Object, Optional maxRecords As Integer = 0, Optional Interactivo As Boolean = False) As DataTable

		Try
			' A CatObjects.DataConnection is refused with a message box and the function returns
			' Nothing.
			If TypeOf conexion Is CatObjects.DataConnection Then
				MessageBox.Show("Error de programa, ejecutaQuery debe recibir un Oracle.Connection")
				Exit Function
			End If

			ShowInfo("ejecutaQuery: " & query)
			' Any connection that is neither ODBC nor OleDb is passed to ejecutaSelectOptimizado
			' as an Oracle connection.
			If Not (TypeOf conexion Is Odbc.OdbcConnection) And Not (TypeOf conexion Is OleDb.OleDbConnection) Then

				Return ejecutaSelectOptimizado(query, conexion, maxRecords)

			End If

			Dim tipo As Type = conexion.GetType()
			If TypeOf (conexion) Is Odbc.OdbcConnection Then

				Dim myConn As Odbc.OdbcConnection = conexion
				ejecutaQuery = New DataTable()
				Dim myDataAdapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(query, myConn)

				Dim myDataSet As DataSet = New DataSet()

				If maxRecords = 0 Then
					myDataAdapter.Fill(myDataSet)
				Else
					' Fills at most maxRecords rows starting at record 0 into a table named
					' "Tabla". That table is then renamed "main" below, so both paths hand callers
					' the same name.
					myDataAdapter.Fill(myDataSet, 0, maxRecords, "Tabla")
				End If

				ejecutaQuery = myDataSet.Tables(0)
				ejecutaQuery.TableName = "main"

			ElseIf TypeOf (conexion) Is OleDb.OleDbConnection Then

				Dim myConn As OleDb.OleDbConnection = conexion
				ejecutaQuery = New DataTable()
				Dim myDataAdapter As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(query, myConn)

				Dim myDataSet As DataSet = New DataSet()

				If maxRecords = 0 Then
					myDataAdapter.Fill(myDataSet)
				Else
					myDataAdapter.Fill(myDataSet, 0, maxRecords, "Tabla")
				End If

				ejecutaQuery = myDataSet.Tables(0)
				ejecutaQuery.TableName = "main"

			Else
				Return Nothing
			End If

		Catch ex As Exception
			ejecutaQuery = Nothing
			ShowError(ex.Message, ex, True)
		End Try

	End Function

	Public Function getDataAdapterUpdatable(query As String, conexion As Object)
		Try
			Dim myConn As OracleConnection = conexion
			getDataAdapterUpdatable = New OracleDataAdapter(query, myConn)
			' The builder derives the UPDATE statement from the adapter's SELECT text. As with
			' ADO.NET command builders, that query has to return key columns.
			Dim builder As OracleCommandBuilder = New OracleCommandBuilder()
			builder.DataAdapter = getDataAdapterUpdatable
			' Only the UpdateCommand is generated. A failure is reported and returns Nothing.
			getDataAdapterUpdatable.UpdateCommand = builder.GetUpdateCommand

		Catch ex As Exception
			getDataAdapterUpdatable = Nothing
			ShowError("getDataAdapterUpdatable", ex, False)
		End Try

	End Function

	Dim fc As Object, fd As Double
	''' <summary>
	''' Returns the database time when a connection is available, otherwise the local clock. With On
	''' Error, any failure jumps to L0 and returns Now.
	''' </summary>
	Public Function FechaActual(Optional dataConnection As Object = Nothing) As DateTime
		On Error GoTo L0
		Dim d1
		d1 = dataConnection
		' With no connection passed in, falls back to G_Paquete.ODBCAlfaConnector, but only when
		' UpperODBCAlfaConnector equals "UPPER" ignoring case.
		If d1 Is Nothing And Not G_Paquete Is Nothing Then
			If UCase(G_Paquete.UpperODBCAlfaConnector) = "UPPER" Then
				d1 = G_Paquete.ODBCAlfaConnector
			End If
		End If
		If Not d1 Is Nothing Then
			If d1 Is fc Then
				' Uses the stored offset in fd instead of querying the database again.
				Return Now.AddMilliseconds(fd)
			Else
				' If the query fails and returns Nothing, the local time is used and the offset
				' below becomes about zero.
				Dim d0 As DataTable = ejecutaQuery("Select sysdate from dual", d1)
				If d0 Is Nothing Then
					FechaActual = Now
				Else
					FechaActual = d0.Rows(0).Item("SYSDATE")
				End If
				' Stores the gap between the database time and the local clock. For example,
				' sysdate 10:00:05 read at local 10:00:00 gives fd = 5000.
				fd = FechaActual.Subtract(Now).TotalMilliseconds
				Exit Function
			End If
		End If
L0:
		Return Now

	End Function

	''' <summary>
	''' Runs a text query whose placeholders are bound in order from Parametros as unnamed VarChar2
	''' inputs. The command is cached by query text and connection string.
	''' </summary>
	Public Function ejecutaQueryOptimizado(ConexionODBC As OracleConnection, query As String, ParamArray Parametros() As String) As DataTable
		Try
			ShowInfo("ejecutaQueryOptimizado: " & query & " - Parametros: " & Parametros.ToString())
			ejecutaQueryOptimizado = New DataTable()
			Dim cmd As OracleCommand
			Dim Size As Integer
			If Not G_Paquete Is Nothing Then
				cmd = G_Paquete.BuscaTablaProcedimientosOracle(query, ConexionODBC.ConnectionString)
			Else
				cmd = Nothing
			End If
			If cmd Is Nothing Then
				cmd = New OracleCommand
				cmd.Connection = ConexionODBC
				cmd.CommandType = CommandType.Text

				Dim i As Integer = 0
				For Each p In Parametros
					i += 1
					' Each parameter gets a size of at least 20. For example, "12345" gets size 20
					' and a 40-character value gets size 40.
					Size = Len(p)
					If Size < 20 Then Size = 20
					If Size = 0 Then Size = 1
					Dim pL As OracleParameter = cmd.CreateParameter()
					pL.ParameterName = ""
					pL.OracleDbType = OracleDbType.VarChar2
					pL.Direction = ParameterDirection.Input
					pL.Size = Size
					pL.Value = p
					cmd.Parameters.Add(pL)
				Next
				cmd.CommandText = query
				cmd.Prepare()
				If Not G_Paquete Is Nothing Then G_Paquete.AddTablaProcedimientosOracle = cmd
			Else

				Dim i As Integer = 0
				' On reuse, values are bound by position starting at index 0, so the caller must
				' pass the same number of values in the same order.
				For Each p In Parametros
					Dim val = Len(p)
					If val > cmd.Parameters.Item(i).Size Then
						cmd.Parameters.Item(i).Size = Len(p)
					End If
					cmd.Parameters.Item(i).Value = p
					i = i + 1
				Next
			End If
			' When the reader has no rows, the caller receives the empty table created at the
			' start instead of Nothing.
			Using reader As OracleDataReader = cmd.ExecuteReader()
				If reader.HasRows Then
					ejecutaQueryOptimizado = New DataTable()
					ejecutaQueryOptimizado.Load(reader)
				End If
			End Using

		Catch ex As Exception
			ejecutaQueryOptimizado = Nothing
			ShowError("ejecutaQueryOptimizado", ex, True)
		End Try
	End Function

	''' <summary>
	''' Runs a SELECT after General.ParseQuery has split it. Element 0 is the statement and elements
	''' 1 onward are values bound as :P1, :P2 and so on.
	''' </summary>
	Public Function ejecutaSelectOptimizado(SentenciaSelect As String, ConexionODBC As OracleConnection, Optional maxRecords As Integer = 0) As DataTable

		Try
			ShowInfo("ejecutaSelectOptimizado: " & SentenciaSelect)
			ejecutaSelectOptimizado = New DataTable()
			Dim vSql() As String = General.ParseQuery(SentenciaSelect)
			Dim SelectStmt As String = vSql(0)
			Dim Size As Integer

			Dim cmd As OracleCommand
			If (G_Paquete IsNot Nothing) AndAlso (ConexionODBC IsNot Nothing) Then
				' The cache key is the parsed statement, not the original text, so queries that
				' differ only in the values split off by ParseQuery share one prepared command.
				cmd = G_Paquete.BuscaTablaProcedimientosOracle(SelectStmt, ConexionODBC.ConnectionString)
			Else
				cmd = Nothing
			End If
			If cmd Is Nothing Then
				cmd = New OracleCommand
				cmd.Connection = ConexionODBC
				cmd.CommandType = CommandType.Text

				For i As Integer = 1 To UBound(vSql, 0)
					Size = Len(vSql(i))
					If Size < 20 Then Size = 20
					If Size = 0 Then Size = 1
					Dim pL As OracleParameter = cmd.CreateParameter()
					pL.ParameterName = ":P" & Trim(CStr(i))
					pL.OracleDbType = OracleDbType.VarChar2
					pL.Direction = ParameterDirection.Input
					pL.Size = Size
					pL.Value = vSql(i)
					cmd.Parameters.Add(pL)
				Next
				cmd.CommandText = SelectStmt
				cmd.Prepare()
				If Not G_Paquete Is Nothing Then G_Paquete.AddTablaProcedimientosOracle = cmd
			Else

				Dim i As Integer = 0
				' On reuse, p walks vSql from 1 while i walks Parameters from 0, so value vSql(1)
				' goes into parameter 0.
				For p = 1 To UBound(vSql, 0)
					Dim val = Len(vSql(p))
					If val > cmd.Parameters.Item(i).Size Then
						cmd.Parameters.Item(i).Size = Len(vSql(p))
					End If
					cmd.Parameters.Item(i).Value = vSql(p)
					i = i + 1
				Next
			End If
			Dim miAdapter As New OracleDataAdapter(cmd)
			Dim miDataset As New DataSet
			If maxRecords = 0 Then
				miAdapter.Fill(miDataset)
			Else
				miAdapter.Fill(miDataset, 0, maxRecords, "Tabla")
			End If
			' A fill that produces no table returns Nothing. Otherwise the first table is renamed
			' "main", as in ejecutaQuery.
			If miDataset.Tables.Count = 0 Then
				Return Nothing
			Else
				ejecutaSelectOptimizado = miDataset.Tables(0)
				ejecutaSelectOptimizado.TableName = "main"
			End If
			miAdapter.Dispose()
			miDataset.Dispose()
		Catch ex As Exception
			ejecutaSelectOptimizado = Nothing
			ShowError("ejecutaSelectOptimizado", ex, True)
		End Try

	End Function
	''' <summary>
	''' Calls a procedure whose arguments are ordered inputs, then in-outs, then outputs. Output and
	''' in-out results are written back into Parametros and copied into ParametrosSalida.
	''' </summary>
	Public Function EjecutaProcedimientoOracleNetInOut(ConexionODBC As Object, NombreProcedimiento As String, nParametrosInput As Integer, nOutput As Integer, nInOutput As Integer, ByRef ParametrosSalida As Object(), ParamArray Parametros() As Object) As Boolean
		Try
			Dim cmd As OracleCommand, c1 As String, n1 As Integer
			Dim p1 As OracleParameter = Nothing
			If TypeOf ConexionODBC Is OracleConnection Then
				' The argument count must equal the sum of the three counts, otherwise the
				' function leaves with False. For example, 2 inputs, 1 in-out and 1 output need
				' exactly 4 values.
				If Not UBound(Parametros, 0) - LBound(Parametros, 0) + 1 = nParametrosInput + nOutput + nInOutput Then
					Exit Try
				End If
				ReDim ParametrosSalida(nOutput + nInOutput)
				Dim i As Integer

				If Not G_Paquete Is Nothing Then
					cmd = G_Paquete.BuscaTablaProcedimientosOracle(NombreProcedimiento, ConexionODBC.ConnectionString)
				Else
					cmd = Nothing
				End If
				If cmd Is Nothing Then
					cmd = New OracleCommand
					cmd.Connection = ConexionODBC
					cmd.CommandType = CommandType.StoredProcedure
					i = 0
					For Each x In Parametros
						i += 1
						Dim nInOut As ParameterDirection

						' Direction comes from the 1-based position. With nParametrosInput=2 and
						' nInOutput=1, positions 1–2 are inputs, position 3 is in-out and
						' positions 4 and later are outputs.
						If i <= nParametrosInput Then
							nInOut = ParameterDirection.Input
						ElseIf i > nParametrosInput And i <= nParametrosInput + nInOutput Then
							nInOut = ParameterDirection.InputOutput
						Else
							nInOut = ParameterDirection.Output
						End If

						If TypeOf x Is Array Then

						ElseIf TypeOf x Is DBNull Then
							c1 = ""
							n1 = 0
						Else
							c1 = CStr(x)
							n1 = Len(c1)
						End If
						' Outputs and in-outs reserve at least 255 characters and inputs at least
						' 20. DBNull is bound as "" with that minimum size.
						If nInOut = ParameterDirection.Output Or nInOut = ParameterDirection.InputOutput Then
							If n1 < 255 Then n1 = 255
						Else
							If n1 < 20 Then n1 = 20
						End If
						If n1 = 0 Then n1 = 1
						p1 = cmd.CreateParameter()
						p1.ParameterName = ""

						' A Nothing value is typed as Blob, an Integer as Int32, and anything else
						' as VarChar2.
						If x Is Nothing OrElse TypeOf x Is Object Then
							If x Is Nothing Then
								p1.OracleDbType = OracleDbType.Blob
							ElseIf TypeOf x Is Integer Then
								p1.OracleDbType = OracleDbType.Int32
							Else
								p1.OracleDbType = OracleDbType.VarChar2
							End If
						ElseIf TypeOf x Is Byte Then
							p1.OracleDbType = OracleDbType.Blob
						Else
							p1.OracleDbType = OracleDbType.VarChar2
						End If
						p1.Direction = nInOut
						' Arrays are bound as they are and get no Size. Every other value is bound
						' as its string form.
						If TypeOf x Is Array Then
							p1.Value = x
						Else
							p1.Size = n1
							p1.Value = c1
						End If

						cmd.Parameters.Add(p1)

					Next
					cmd.CommandText = NombreProcedimiento
					cmd.Prepare()
					If Not G_Paquete Is Nothing Then G_Paquete.AddTablaProcedimientosOracle = cmd
				Else
					i = 0
					For Each x In Parametros
						' Inputs and in-outs keep the caller's value and grow the parameter Size
						' to fit it.
						If i < nParametrosInput + nInOutput Then
							If TypeOf x Is Array Or TypeOf x Is DBNull Then
							Else
								Dim val = Len(CStr(x))
								If val > cmd.Parameters.Item(i).Size Then
									cmd.Parameters.Item(i).Size = Len(CStr(x))
								End If
							End If
						Else
							' On reuse, every position after the inputs and in-outs is reset according to its
							' current type: "" for strings, 0 for numbers, and Nothing otherwise.
							If TypeOf x Is String Then
								x = ""
							ElseIf TypeOf x Is Integer Or TypeOf x Is Double Or TypeOf x Is Long Or TypeOf x Is Short Then
								x = 0
							Else
								x = Nothing
							End If
						End If
						cmd.Parameters.Item(i).Value = x
						i = i + 1
					Next
				End If
				cmd.ExecuteNonQuery()

				i = 0
				' Converts each output and in-out by the caller's original value. String positions
				' get text, with "" for null. Blob positions are read into a Byte array, or
				' Nothing when empty. Other positions get numeric text, with "0" for null.
				For Each p1 In cmd.Parameters
					i += 1
					If p1.Direction = ParameterDirection.Output Or p1.Direction = ParameterDirection.InputOutput Then
						If TypeOf Parametros(i - 1) Is String Then
							Parametros(i - 1) = nvl(p1.Value, "").ToString
						ElseIf p1.OracleDbType = OracleDbType.Blob Then
							Parametros(i - 1) = p1.Value
							Dim length As Integer = Parametros(i - 1).Length
							If length Then
								Dim buffer(length - 1) As Byte
								Parametros(i - 1).Read(buffer, 0, length)
								Parametros(i - 1) = buffer
							Else
								Parametros(i - 1) = Nothing
							End If
						Else
							If TypeOf p1.Value Is String Then
								Parametros(i - 1) = MiVal(CStr(nvl(p1.Value, "0"))).ToString
							Else
								Parametros(i - 1) = nvl(p1.Value, 0).ToString
							End If
						End If
					End If
				Next

				' Copies results from index 0 onward. For example, with 2 inputs, 1 in-out and 1
				' output, ParametrosSalida(0) = Parametros(2) and ParametrosSalida(1) =
				' Parametros(3).
				For i = 0 To nOutput + nInOutput - 1
					ParametrosSalida(i) = Parametros(nParametrosInput + i)
				Next

				EjecutaProcedimientoOracleNetInOut = True
			Else
				EjecutaProcedimientoOracleNetInOut = False
			End If
		Catch ex As Exception
			EjecutaProcedimientoOracleNetInOut = False
			ShowError("EjecutaProcedimientoOracleNetInOut", ex, True)
		End Try
	End Function

End Module
