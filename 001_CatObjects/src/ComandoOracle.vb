' Wraps an Oracle command so callers can collect parameters, set the text, type and connection,
' and then run either a query that returns a DataTable or a statement that returns success.
' executeCommand picks the path from the connection. If the connection is a DataTable, the
' parameter values are spliced into the text and the WHERE clause is applied as a filter on that
' in-memory table. Otherwise an Oracle command is built once, kept in m_cmd, and has its values
' rebound on every call. Errors are caught and become Nothing or False, and some are reported
' through ShowError.
Imports CatObjects.modTrazas
Imports CatObjects.modCadenas
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class ComandoOracle
	Implements IDisposable

	''' <summary>
	''' Holds either a provider connection or a DataTable, and executeCommand tests which of the two
	''' it is.
	''' </summary>
	Private mvarConexion As Object
	Private mvarVersionORA As Integer
	''' <summary>
	''' Holds ParametroOracle items. Their order matters because values are bound to the command by
	''' position on every execution.
	''' </summary>
	Private mvarParameters As Collection
	''' <summary>
	''' Late-bound command that is built on the first execution only. Its parameter list is frozen
	''' from the collection at that moment, so later calls expect the same parameters in the same
	''' order.
	''' </summary>
	Private m_cmd As Object
	''' <summary>
	''' Assembly from which the reflection-based variants create the provider types by name.
	''' </summary>
	Private mvarAssembly As System.Reflection.Assembly
	''' <summary>
	''' The CommandType is kept as a string of its numeric value; the default "1" corresponds to
	''' CommandType.Text.
	''' </summary>
	Private mvarCommandType As String
	Private mvarCommandText As String

	''' <summary>
	''' Late-bound query path that creates the command and adapter by type name from mvarAssembly
	''' instead of referencing the provider types directly. Apart from that it follows the same
	''' build-once, rebind-values flow, and on error it returns Nothing without reporting.
	''' </summary>
	Private Function ejecutaVerORA10() As DataTable
		Try
			Dim intLength As Integer
			Dim intIdx As Integer
			Dim itmX As Object
			Dim Cont As Integer
			Dim TheDataAdapter As Object
			Dim TheDataTable As DataTable
			Dim objParams() As Object

			intLength = mvarParameters.Count 'es colección
			If m_cmd Is Nothing Then 'sólo se crea el comando si no existe
				m_cmd = mvarAssembly.CreateInstance("Oracle.DataAccess.Client.OracleCommand")

				'ajusta las propiedades del comando
				m_cmd.Connection = mvarConexion
				m_cmd.CommandType = mvarCommandType
				m_cmd.CommandText = mvarCommandText

				'Trabaja con todos los parámetros capturados
				ReDim objParams(intLength - (0))
				For Each itmX In mvarParameters
					objParams(intIdx) = m_cmd.CreateParameter()
					objParams(intIdx).ParameterName = itmX.ParameterName
					objParams(intIdx).OracleDbType = itmX.OracleDBType
					objParams(intIdx).Direction = itmX.Direction

					m_cmd.Parameters.Add(objParams(intIdx))
					intIdx = intIdx + 1
				Next
			End If
			'asigna los valores del parámetro cada vez que se llama el comando
			Cont = 0
			' Values are copied by position on every call, so a command built earlier runs with
			' the current values.
			For Each itmX In mvarParameters
				m_cmd.parameters(Cont).value = itmX.Value
				Cont = Cont + 1
			Next

			TheDataTable = New DataTable
			TheDataAdapter = mvarAssembly.CreateInstance("Oracle.DataAccess.Client.OracleDataAdapter")
			TheDataAdapter.SelectCommand = m_cmd
			' FillSchema runs before Fill so the table takes its column types and keys from the
			' source before any rows are loaded.
			TheDataAdapter.FillSchema(TheDataTable, SchemaType.Source)
			TheDataAdapter.Fill(TheDataTable)
			Return TheDataTable
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Strongly typed query path used by executeCommand. It reports failures through ShowError and
	''' then returns Nothing.
	''' </summary>
	Private Function ejecutaVerORA() As DataTable
		Try
			Dim intLength As Integer
			Dim itmX As ParametroOracle
			Dim Cont As Integer 'contador
			Dim TheDataAdapter As Oracle.DataAccess.Client.OracleDataAdapter
			Dim TheDataTable As DataTable
			Dim objParams() As Oracle.DataAccess.Client.OracleParameter
			Dim intIdx As Integer

			intLength = mvarParameters.Count 'es colección
			If m_cmd Is Nothing Then 'sólo se crea el comando si no existe
				m_cmd = New Oracle.DataAccess.Client.OracleCommand

				'ajusta las propiedades del comando
				m_cmd.Connection = mvarConexion
				m_cmd.CommandType = mvarCommandType
				m_cmd.CommandText = mvarCommandText

				'Trabaja con todos los parámetros capturados
				ReDim objParams(intLength - (0))
				For Each itmX In mvarParameters
					objParams(intIdx) = m_cmd.CreateParameter()
					objParams(intIdx).ParameterName = itmX.ParameterName
					objParams(intIdx).OracleDbType = itmX.OracleDBType
					objParams(intIdx).Direction = itmX.Direction

					m_cmd.Parameters.Add(objParams(intIdx))
					intIdx = intIdx + 1
				Next
			End If
			'asigna los valores del parámetro cada vez que se llama el comando
			Cont = 0
			For Each itmX In mvarParameters
				' Position Cont must match the order in which the parameters were added when m_cmd
				' was built.
				m_cmd.parameters.item(Cont).value = itmX.Value
				Cont = Cont + 1
			Next

			TheDataTable = New DataTable
			TheDataAdapter = New Oracle.DataAccess.Client.OracleDataAdapter(m_cmd)
			TheDataAdapter.FillSchema(TheDataTable, SchemaType.Source)
			TheDataAdapter.Fill(TheDataTable)
			Return TheDataTable
		Catch ex As Exception
			ShowError("ejecutaVerORA", ex, True)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Same flow as ejecutaVerORA, except that errors return Nothing without being shown.
	''' </summary>
	Private Function ejecutaVerORA11() As DataTable
		Try
			Dim intLength As Integer
			Dim itmX As ParametroOracle
			Dim Cont As Integer 'contador
			Dim TheDataAdapter As Oracle.DataAccess.Client.OracleDataAdapter
			Dim TheDataTable As DataTable
			Dim objParams() As Oracle.DataAccess.Client.OracleParameter
			Dim intIdx As Integer

			intLength = mvarParameters.Count 'es colección
			If m_cmd Is Nothing Then 'sólo se crea el comando si no existe
				m_cmd = New Oracle.DataAccess.Client.OracleCommand

				'ajusta las propiedades del comando
				m_cmd.Connection = mvarConexion
				m_cmd.CommandType = mvarCommandType
				m_cmd.CommandText = mvarCommandText

				'Trabaja con todos los parámetros capturados
				ReDim objParams(intLength - (0))
				For Each itmX In mvarParameters
					objParams(intIdx) = m_cmd.CreateParameter()
					objParams(intIdx).ParameterName = itmX.ParameterName
					objParams(intIdx).OracleDbType = itmX.OracleDBType
					objParams(intIdx).Direction = itmX.Direction

					m_cmd.Parameters.Add(objParams(intIdx))
					intIdx = intIdx + 1
				Next
			End If
			'asigna los valores del parámetro cada vez que se llama el comando
			Cont = 0
			For Each itmX In mvarParameters
				m_cmd.parameters.item(Cont).value = itmX.Value
				Cont = Cont + 1
			Next

			TheDataTable = New DataTable
			TheDataAdapter = New Oracle.DataAccess.Client.OracleDataAdapter(m_cmd)
			TheDataAdapter.FillSchema(TheDataTable, SchemaType.Source)
			TheDataAdapter.Fill(TheDataTable)
			Return TheDataTable
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' A DataTable connection goes to the in-memory emulation; any other connection goes to the
	''' Oracle query path.
	''' </summary>
	Public Function executeCommand() As DataTable
		Try
			If TypeOf (mvarConexion) Is DataTable Then
				executeCommand = EjecutaComandoDataTable()
			Else            'Select a oracle
				executeCommand = ejecutaVerORA()
			End If
		Catch ex As Exception
			ShowError("ComandoOracle.executeCommand", ex, False)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Emulates a parameterised SELECT against the DataTable held in mvarConexion. The placeholders
	''' are replaced textually, the text after WHERE becomes a DataTable.Select filter, and the
	''' matching rows are copied into a new table with the same structure.
	''' </summary>
	Private Function EjecutaComandoDataTable() As DataTable
		Try
			Dim intLength As Integer
			Dim itmX As Object
			Dim strConsulta As String
			Dim p1 As Integer, p2 As Integer
			Dim strCondicion As String
			Dim theDataTable As DataTable
			Dim rowResultado As DataRow()

			intLength = mvarParameters.Count
			' The text is uppercased so that it matches the uppercased parameter names during the
			' placeholder search.
			strConsulta = UCase(mvarCommandText)
			Dim parName As String, parType As Integer, parVal As String

			For Each itmX In mvarParameters
				parName = UCase(itmX.ParameterName)
				parType = itmX.OracleDBType
				parVal = itmX.value
				' For type codes 126 and 104 the value is quoted and any embedded single quotes
				' are doubled. Other types are inserted as they are.
				If parType = 126 Or parType = 104 Then
					parVal = "'" & Replace(parVal, "'", "''") & "'"
				End If
				p1 = BuscaMarcador(strConsulta, ":" & parName)
				p2 = Len(parName)
				' Example: ":ID" found at position 28 gives p2 = 2. The text up to position 27 is
				' kept, the value is appended, and the text resumes at position 31, just past the
				' name.
				strConsulta = SubStr(strConsulta, 1, p1 - 1) & parVal & SubStr(strConsulta, p1 + p2 + 1, Len(strConsulta))
			Next

			' Everything after the first "WHERE " becomes the filter. Without a WHERE the filter
			' is empty, and Select then returns every row.
			p1 = InStr(strConsulta, "WHERE", General.CompareMethod.Binary)
			If p1 > 0 Then
				strCondicion = SubStr(strConsulta, p1 + Len("WHERE "), Len(strConsulta))
			Else
				strCondicion = ""
			End If

			' Clone copies only the columns and constraints. ImportRow then copies each matching
			' row with its values into that independent table.
			theDataTable = mvarConexion.clone
			rowResultado = mvarConexion.select(strCondicion)
			Dim row As DataRow
			For Each row In rowResultado
				theDataTable.ImportRow(row)
			Next
			Return theDataTable
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Returns the 1-based position of the first occurrence of marca that is not followed by a
	''' letter, digit, "_", "$" or "#", or 0 if there is none. This stops ":ID" from matching inside
	''' ":IDX".
	''' </summary>
	Private Function BuscaMarcador(ByVal texto As String, ByVal marca As String) As Integer
		Dim p As Integer = InStr(texto, marca, General.CompareMethod.Binary)
		Dim sig As String
		Do While p > 0
			sig = Mid(texto, p + Len(marca), 1)
			' Example: in "A = :IDX OR B = :ID" the first hit is followed by "X" and is skipped.
			' The second hit is at the end, the next character is empty, and its position is
			' returned.
			If sig = "" OrElse Not (Char.IsLetterOrDigit(sig, 0) OrElse sig = "_" OrElse sig = "$" OrElse sig = "#") Then Return p
			' The search resumes one character past the rejected hit.
			p = InStr(p + 1, texto, marca, General.CompareMethod.Binary)
		Loop
		Return 0
	End Function

	''' <summary>
	''' Late-bound non-query path. It returns True only when ExecuteNonQuery completes. On an
	''' exception the function value stays at its default False, and the error is shown only when
	''' MostrarMensajes is set.
	''' </summary>
	Private Function ExecuteNonQueryVerORA10(ByVal MostrarMensajes As Boolean) As Boolean
		Try
			Dim intLength As Integer
			Dim itmX As Object
			Dim Cont As Integer 'contador
			Dim intIdx As Integer
			Dim objParams() As Object
			intLength = mvarParameters.Count

			If m_cmd Is Nothing Then
				m_cmd = mvarAssembly.CreateInstance("Oracle.DataAccess.Client.OracleCommand")

				'ajusta las propiedades del comando
				m_cmd.Connection = mvarConexion
				m_cmd.CommandType = mvarCommandType
				m_cmd.CommandText = mvarCommandText

				'Trabaja con todos los parámetros capturados
				ReDim objParams(intLength - (0))
				For Each itmX In mvarParameters
					objParams(intIdx) = m_cmd.CreateParameter()
					objParams(intIdx).ParameterName = itmX.ParameterName
					objParams(intIdx).OracleDbType = itmX.OracleDBType
					objParams(intIdx).Direction = itmX.Direction

					m_cmd.Parameters.Add(objParams(intIdx))
					intIdx = intIdx + 1
				Next
			End If

			'asigna los valores del parámetro cada vez que se llama el comando
			Cont = 0
			For Each itmX In mvarParameters
				m_cmd.parameters(Cont).value = itmX.Value
				Cont = Cont + 1
			Next

			'ejecuta el comando
			m_cmd.ExecuteNonQuery()
			ExecuteNonQueryVerORA10 = True
		Catch ex As Exception
			If MostrarMensajes Then ShowError("Error en 'ComandoOracle.ExecuteNonQueryVerORA10'", ex, False)
			Exit Function
		End Try
	End Function

	''' <summary>
	''' Strongly typed non-query path used by ExecuteNonQuery. It uses the same build-once,
	''' rebind-values flow as the query paths.
	''' </summary>
	Private Function ExecuteNonQueryVer(ByVal MostrarMensajes As Boolean) As Boolean
		Try
			Dim intLength As Integer
			Dim itmX As ParametroOracle
			Dim Cont As Integer 'contador
			Dim intIdx As Integer
			Dim objParams() As Oracle.DataAccess.Client.OracleParameter
			intLength = mvarParameters.Count

			If m_cmd Is Nothing Then
				m_cmd = New Oracle.DataAccess.Client.OracleCommand

				'ajusta las propiedades del comando
				m_cmd.Connection = mvarConexion
				m_cmd.CommandType = mvarCommandType
				m_cmd.CommandText = mvarCommandText

				'Trabaja con todos los parámetros capturados
				ReDim objParams(intLength - (0))
				For Each itmX In mvarParameters
					objParams(intIdx) = m_cmd.CreateParameter()
					objParams(intIdx).ParameterName = itmX.ParameterName
					objParams(intIdx).OracleDbType = itmX.OracleDBType
					objParams(intIdx).Direction = itmX.Direction

					m_cmd.Parameters.Add(objParams(intIdx))
					intIdx = intIdx + 1
				Next
			End If

			'asigna los valores del parámetro cada vez que se llama el comando
			Cont = 0
			For Each itmX In mvarParameters
				m_cmd.parameters.item(Cont).value = itmX.Value
				Cont = Cont + 1
			Next

			'ejecuta el comando
			m_cmd.ExecuteNonQuery()
			ExecuteNonQueryVer = True

		Catch ex As Exception
			If MostrarMensajes Then ShowError("Error en 'ComandoOracle.ExecuteNonQueryVer'", ex, False)
			Exit Function
		End Try
	End Function

	''' <summary>
	''' Same as ExecuteNonQueryVer, but it labels its error message with its own name.
	''' </summary>
	Private Function ExecuteNonQueryVerORA11(ByVal MostrarMensajes As Boolean) As Boolean
		Try
			Dim intLength As Integer
			Dim itmX As ParametroOracle
			Dim Cont As Integer 'contador
			Dim intIdx As Integer
			Dim objParams() As Oracle.DataAccess.Client.OracleParameter
			intLength = mvarParameters.Count

			If m_cmd Is Nothing Then
				m_cmd = New Oracle.DataAccess.Client.OracleCommand

				'ajusta las propiedades del comando
				m_cmd.Connection = mvarConexion
				m_cmd.CommandType = mvarCommandType
				m_cmd.CommandText = mvarCommandText

				'Trabaja con todos los parámetros capturados
				ReDim objParams(intLength - (0))
				For Each itmX In mvarParameters
					objParams(intIdx) = m_cmd.CreateParameter()
					objParams(intIdx).ParameterName = itmX.ParameterName
					objParams(intIdx).OracleDbType = itmX.OracleDBType
					objParams(intIdx).Direction = itmX.Direction

					m_cmd.Parameters.Add(objParams(intIdx))
					intIdx = intIdx + 1
				Next
			End If

			'asigna los valores del parámetro cada vez que se llama el comando
			Cont = 0
			For Each itmX In mvarParameters
				m_cmd.parameters.item(Cont).value = itmX.Value
				Cont = Cont + 1
			Next

			'ejecuta el comando
			m_cmd.ExecuteNonQuery()
			ExecuteNonQueryVerORA11 = True
		Catch ex As Exception
			If MostrarMensajes Then ShowError("Error en 'ComandoOracle.ExecuteNonQueryVerORA11'", ex, False)
			Exit Function
		End Try
	End Function

	''' <summary>
	''' Always delegates to ExecuteNonQueryVer. Errors are shown by default unless the caller passes
	''' False.
	''' </summary>
	Public Function ExecuteNonQuery(Optional ByVal MostrarMensajes As Boolean = True) As Boolean
		Try
			ExecuteNonQuery = ExecuteNonQueryVer(MostrarMensajes)
		Catch ex As Exception
			If MostrarMensajes Then ShowError("ComandoOracle.executeNonQuery", ex, False)
			Exit Function
		End Try
	End Function

	''' <summary>
	''' Returns the live collection. Items added here define the parameters and their binding order.
	''' </summary>
	Public ReadOnly Property Parameters() As Collection
		Get
			Parameters = mvarParameters
		End Get
	End Property

	''' <summary>
	''' Returns a new, empty parameter that is not attached; the caller must add it to Parameters.
	''' </summary>
	Public Function createParameter() As ParametroOracle
		Try
			createParameter = New ParametroOracle
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Fills a new parameter with Size 10 and Value "" as defaults. It is not added to Parameters
	''' automatically.
	''' </summary>
	Public Function createParameter(ByVal Name As String, ByVal Type As Integer, ByVal Direccion As Integer, Optional ByVal Size As Integer = 10, Optional ByVal Valor As Object = "") As ParametroOracle
		Try
			createParameter = New ParametroOracle
			createParameter.ParameterName = Name
			createParameter.OracleDBType = Type
			createParameter.Direction = Direccion
			createParameter.Size = Size
			createParameter.Value = Valor
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' No type check is made. Assigning a DataTable routes executeCommand to the in-memory
	''' emulation.
	''' </summary>
	Public Property Connection() As Object
		Get
			Connection = mvarConexion
		End Get
		Set(ByVal Value As Object)
			Try
				mvarConexion = Value
			Catch ex As Exception
				ShowError("ComandoOracle.Connection.Set", ex, False)
				Exit Property
			End Try
		End Set
	End Property

	Public Property CommandType() As CommandType
		Get
			' Converts the stored numeric string back to the enum. For example, StoredProcedure is
			' stored as "4" and read back as 4.
			CommandType = CInt(mvarCommandType)
		End Get
		Set(ByVal Value As CommandType)
			Try
				' UCase turns the enum value into its digits as text.
				mvarCommandType = UCase(Value)
			Catch ex As Exception
				ShowError("ComandoOracle.CommandType.Set", ex, False)
				Exit Property
			End Try
		End Set
	End Property

	''' <summary>
	''' The value is copied into the command only when m_cmd is first built. Changes made after the
	''' first execution do not reach the cached command.
	''' </summary>
	Public Property CommandText() As String
		Get
			CommandText = mvarCommandText
		End Get
		Set(ByVal Value As String)
			Try
				' Uppercasing here also changes string literals in the SQL, whereas the
				' constructors store the text unchanged.
				mvarCommandText = UCase(Value)
			Catch ex As Exception
				ShowError("ComandoOracle.CommandText.Set", ex, False)
				Exit Property
			End Try
		End Set
	End Property

	''' <summary>
	''' Only drops references and restores the defaults; the command and connection are not closed
	''' here. After this, Parameters is Nothing, so a later execution fails inside its Try and
	''' returns Nothing or False.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		mvarParameters = Nothing
		mvarConexion = Nothing
		mvarVersionORA = Nothing
		m_cmd = Nothing
		mvarAssembly = Nothing
		mvarCommandType = CStr(1)
		mvarCommandText = ""
	End Sub

	''' <summary>
	''' Creates an empty parameter collection and sets Text type with empty text and no connection.
	''' </summary>
	Public Sub New()
		mvarParameters = New Collection
		mvarCommandType = CStr(1)
		mvarCommandText = ""
	End Sub

	''' <summary>
	''' Stores the text as given, without the uppercasing applied by the CommandText setter.
	''' </summary>
	Public Sub New(ByVal cmdText As String)
		mvarCommandType = CStr(1)
		mvarCommandText = ""
		Try
			mvarParameters = New Collection
			mvarCommandText = cmdText
		Catch ex As Exception
			ShowError("New(cmdText)", ex, True)
			Exit Sub
		End Try
	End Sub

	''' <summary>
	''' conn may be an Oracle connection or a DataTable, and that choice decides which path
	''' executeCommand takes.
	''' </summary>
	Public Sub New(ByVal cmdText As String, ByVal conn As Object)
		mvarCommandType = CStr(1)
		mvarCommandText = ""
		Try
			mvarParameters = New Collection
			mvarCommandText = cmdText
			mvarConexion = conn
		Catch ex As Exception
			ShowError("New(cmdText, conn)", ex, True)
			Exit Sub
		End Try
	End Sub
End Class
