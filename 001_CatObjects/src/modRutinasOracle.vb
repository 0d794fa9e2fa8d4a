' Wraps Oracle.DataAccess calls so the rest of the program can run stored functions, stored
' procedures and SELECT statements by passing plain values in a ParamArray. The stored-call
' executors check that the connection is an OracleConnection. Each asks G_Paquete for a command
' registered earlier under the same name or text and connection string; when none comes back, it
' builds one with positional parameters, prepares it and registers it. Callers order the values as
' inputs, then in-outs where supported, then outputs, and outputs are written back into that array
' and copied into ParametrosSalida. ejecutaQuery sends ODBC and OLE DB connections to their own
' adapters and other connections to ejecutaSelectOptimizado, while FechaActual keeps a
' per-connection server clock offset in the module fields.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports System.Drawing
Imports System.Windows.Forms

Public Module modRutinasOracle

    ''' <summary>
    ''' Connection whose server clock offset FechaActual measured last. It is compared by reference,
    ''' so a different connection object to the same database triggers a new measurement.
    ''' </summary>
    Private mcConn As Object
    ''' <summary>
    ''' Milliseconds to add to the local clock to get the server time for mcConn; it only has
    ''' meaning once mcConn has been set.
    ''' </summary>
    Private mDifFechaActual As Double

    ''' <summary>
    ''' Calls a stored function and returns its result as text. The first nParametrosInput values
    ''' are bound as inputs and the rest as outputs, with the function's return value bound ahead of
    ''' them as RETORNO. Outputs end up both in Parametros and, from index nParametrosInput on, in
    ''' ParametrosSalida. Returns "" when the connection is not an OracleConnection or when the call
    ''' raises an exception.
    ''' </summary>
    Public Function EjecutaFuncionOracleNet(ByVal ConexionODBC As Object, ByVal NombreFuncion As String, ByVal nParametrosInput As Integer, ByVal nOutput As Integer, ByRef ParametrosSalida As Object, ByVal ParamArray Parametros() As Object) As Object
        Try
            Dim mCommand As OracleCommand
            Dim mcadena As String
            Dim lTamanyo As Integer
            Dim mDirect As ParameterDirection
            Dim mParameter As OracleParameter = Nothing
            ' Any other connection type skips all work and returns "" without resizing
            ' ParametrosSalida.
            If TypeOf ConexionODBC Is OracleConnection Then
                ' With no outputs the array still gets one slot, left as Nothing, so callers can
                ' read ParametrosSalida(0) without an index error.
                If nOutput = 0 Then
                    ReDim ParametrosSalida(0) ' Paso nOutput ya hay valor al menos 1
                Else
                    ReDim ParametrosSalida(nOutput - 1)
                End If
                ' When G_Paquete is set, a command registered earlier under this function name and
                ' connection string is reused. When G_Paquete is Nothing, mCommand stays Nothing
                ' and a fresh command is built and prepared on every call.
                If Not G_Paquete Is Nothing Then mCommand = G_Paquete.BuscaTablaProcedimientosOracle(NombreFuncion, ConexionODBC.ConnectionString)
                If mCommand Is Nothing Then
                    mCommand = New OracleCommand
                    mCommand.Connection = ConexionODBC
                    mCommand.CommandType = CommandType.StoredProcedure
                    Dim iParam As Integer
                    Dim mParam As Object
                    iParam = 0
                    'El primero parámetro siempre es el resultado
                    mParameter = mCommand.CreateParameter()
                    ' The return slot is a 2000-character Varchar2 pre-filled with spaces, which
                    ' gives the function's string result up to that much room.
                    mParameter.ParameterName = "RETORNO"
                    mParameter.Direction = ParameterDirection.ReturnValue
                    mParameter.OracleDbType = OracleDbType.Varchar2
                    mParameter.Size = 2000
                    mParameter.Value = Space(mParameter.Size)
                    ' Parameters are bound by position because ParameterName is left empty, so
                    ' RETORNO must stay at index 0 and the rest must follow the function's
                    ' argument order.
                    mParameter = mCommand.Parameters.Add(mParameter)
                    For Each mparam In Parametros
                        iParam = iParam + 1
                        ' Example: nParametrosInput = 2 with three values makes positions 1 and 2
                        ' inputs and position 3 an output.
                        If iParam > nParametrosInput Then
                            mDirect = ParameterDirection.Output
                        Else
                            mDirect = ParameterDirection.Input
                        End If
                        ' Arrays, DBNull and SdoGeometry values are bound as they are, so no text
                        ' copy or length is taken for them. Any other value is turned into text
                        ' with CStr and measured.
                        If (TypeOf (mparam) Is Array Or TypeOf (mparam) Is DBNull Or TypeOf (mparam) Is SdoGeometry) Then
                        Else
                            mcadena = CStr(mparam)
                            lTamanyo = Len(mcadena)
                        End If
                        ' Sizes have floors: outputs get at least 255 characters and inputs at
                        ' least 20. Example: input "ABC" gets size 20, a 40-character input gets
                        ' 40, and an empty output gets 255.
                        If mDirect = ParameterDirection.Output Then
                            If lTamanyo < 255 Then lTamanyo = 255
                        Else
                            If lTamanyo < 20 Then lTamanyo = 20
                        End If
                        If lTamanyo = 0 Then lTamanyo = 1
                        mParameter = mCommand.CreateParameter()
                        mParameter.ParameterName = ""
                        ' Type choice: a single Byte or any array is bound as Blob, DBNull as
                        ' Varchar2, SdoGeometry as the MDSYS.SDO_GEOMETRY object type, and Nothing
                        ' as Blob. TypeOf ... Is Object holds for every other non-Nothing value,
                        ' so all remaining values, numbers and dates included, are bound as
                        ' Varchar2.
                        If TypeOf (mparam) Is Byte Then
                            mParameter.OracleDbType = OracleDbType.Blob
                        ElseIf TypeOf (mparam) Is Array Then
                            mParameter.OracleDbType = OracleDbType.Blob
                        ElseIf TypeOf (mparam) Is DBNull Then
                            mParameter.OracleDbType = OracleDbType.Varchar2
                        ElseIf TypeOf (mparam) Is SdoGeometry Then
                            mParameter.OracleDbType = OracleDbType.Object
                            mParameter.UdtTypeName = "MDSYS.SDO_GEOMETRY"
                        ElseIf mparam Is Nothing OrElse TypeOf (mparam) Is Object Then
                            If mparam Is Nothing Then
                                mParameter.OracleDbType = OracleDbType.Blob
                            Else
                                mParameter.OracleDbType = OracleDbType.Varchar2
                            End If
                        Else
                            mParameter.OracleDbType = OracleDbType.Varchar2
                        End If
                        mParameter.Direction = mDirect
                        ' Non-array, non-null, non-geometry values are sent as their CStr text,
                        ' whatever OracleDbType was chosen above.
                        If TypeOf (mparam) Is Array Or TypeOf (mparam) Is DBNull Or TypeOf (mparam) Is SdoGeometry Then
                            mParameter.Value = mparam
                        Else
                            mParameter.Size = lTamanyo
                            mParameter.Value = mcadena
                        End If
                        mCommand.Parameters.Add(mParameter)
                    Next mparam
                    ' The command is prepared once and handed to G_Paquete, so later calls with
                    ' the same name and connection string take the reuse branch below instead of
                    ' rebuilding.
                    mCommand.CommandText = NombreFuncion
                    mCommand.Prepare()
                    If Not G_Paquete Is Nothing Then G_Paquete.AddTablaProcedimientosOracle = mCommand
                Else
                    Dim iParam As Integer
                    Dim mparam As Object

                    iParam = 0
                    ' Actualizamos el valor de los parámetros
                    For Each mparam In Parametros
                        iParam += 1
                        ' Parameters(0) is RETORNO, so the i-th value goes to Parameters(i). A
                        ' reused command keeps the types and directions from the call that built
                        ' it, so later calls must pass the same number and kinds of values. Sizes
                        ' only grow.
                        If Not TypeOf mparam Is Array And Not TypeOf mparam Is DBNull And Not TypeOf mparam Is SdoGeometry Then
                            If Len(mparam) > mCommand.Parameters(iParam).Size Then mCommand.Parameters(iParam).Size = Len(mparam)
                        End If
                        mCommand.Parameters(iParam).Value = mparam
                    Next
                End If

                ' Runs the function; the return value and the outputs are read back from the
                ' parameter objects afterwards.
                mCommand.ExecuteNonQuery()
                ' Actualización de los parámetros de tipo INPUT-OUTPUT y OUTPUT.
                Dim pos As Integer = 0
                ' Only Output and InputOutput parameters are copied back. Input slots of
                ' Parametros keep the caller's values.
                For Each mParameter In mCommand.Parameters
                    pos += 1
                    If (mParameter.Direction = ParameterDirection.Output Or mParameter.Direction = ParameterDirection.InputOutput) Then
                        Dim lLen As Integer
                        Dim mBytes() As Byte
                        ' The kind of value the caller put in each slot decides the conversion. A
                        ' String slot gets text, and a null Varchar2 becomes "".
                        If TypeOf Parametros(pos - 1) Is String Then
                            Select Case mParameter.OracleDbType
                                Case OracleDbType.Varchar2
                                    If mParameter.Value.isNull Then
                                        Parametros(pos - 1) = ""
                                    Else
                                        Parametros(pos - 1) = mParameter.Value.ToString
                                    End If
                                Case Else
                                    ' Non-Varchar2 results in a String slot go through nvl with ""
                                    ' as the fallback and are then turned into text.
                                    Parametros(pos - 1) = nvl(mParameter.Value, "").ToString

                            End Select
                        Else
                            Select Case mParameter.OracleDbType
                                ' A Blob output arrives as an Oracle LOB object, and its whole
                                ' content is read into a new Byte array. An empty LOB becomes
                                ' Nothing. Example: a 3-byte LOB yields a Byte array with upper
                                ' bound 2.
                                Case OracleDbType.Blob
                                    Parametros(pos - 1) = mParameter.Value
                                    lLen = Parametros(pos - 1).Length
                                    If lLen <> 0 Then
                                        ReDim mBytes(lLen - 1)
                                        Parametros(pos - 1).Read(mBytes, 0, lLen)
                                        Parametros(pos - 1) = mBytes
                                    Else
                                        Parametros(pos - 1) = Nothing
                                    End If
                                Case Else
                                    Select Case mParameter.OracleDbType
                                        Case OracleDbType.Varchar2
                                            If mParameter.Value.isNull Then
                                                Parametros(pos - 1) = ""
                                            Else
                                                Parametros(pos - 1) = mParameter.Value.ToString
                                            End If
                                        Case Else
                                            ' Any other non-string output is turned into text with
                                            ' 0 as the nvl fallback, so numbers come back as
                                            ' strings.
                                            Parametros(pos - 1) = nvl(mParameter.Value, 0).ToString

                                    End Select
                            End Select
                        End If
                    ElseIf mParameter.Direction = ParameterDirection.ReturnValue Then
                        'Devolvemos el valor (esperemos que un valor)
                        EjecutaFuncionOracleNet = mParameter.Value.ToString
                        ' Undoes the count for RETORNO so that the first real parameter maps to
                        ' Parametros(0). In general, collection position k maps to Parametros(k -
                        ' 1).
                        pos -= 1
                    End If
                Next

                ' Luego el resto son los outputs
                Dim j As Integer
                ' Outputs follow the inputs in Parametros, so slot j of ParametrosSalida takes
                ' Parametros(nParametrosInput + j). Example: 2 inputs and 1 output copies
                ' Parametros(2) into ParametrosSalida(0).
                For j = 0 To nOutput - 1
                    ParametrosSalida(j) = Parametros(nParametrosInput + j)
                Next j

            Else
                EjecutaFuncionOracleNet = ""
            End If
        Catch ex As Exception
            ' Any exception, including a database error from ExecuteNonQuery or Prepare, returns
            ' "" and is reported through ShowError.
            EjecutaFuncionOracleNet = ""
            Call ShowError("EjecutaFuncionOracleNet", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as EjecutaFuncionOracleNet, with one difference. The function's return
    ''' value is bound as an Oracle collection of the user-defined type named by NombreObjOracle,
    ''' and that value's ToString text is what comes back. Input, output and fallback handling match
    ''' the plain version.
    ''' </summary>
    Public Function EjecutaFuncionOracleNetUDT(ByVal ConexionODBC As Object, ByVal NombreFuncion As String, ByVal nParametrosInput As Integer, ByVal nOutput As Integer, ByRef ParametrosSalida As Object, ByVal NombreObjOracle As String, ByVal ParamArray Parametros() As Object) As Object
        Try
            Dim mCommand As OracleCommand
            Dim mcadena As String
            Dim lTamanyo As Integer
            Dim mDirect As ParameterDirection
            Dim mParameter As OracleParameter = Nothing
            If TypeOf ConexionODBC Is OracleConnection Then
                If nOutput = 0 Then
                    ReDim ParametrosSalida(0) ' Paso nOutput ya hay valor al menos 1
                Else
                    ReDim ParametrosSalida(nOutput - 1)
                End If
                ' The command is reused when G_Paquete holds one for this name and connection
                ' string, so two calls under the same name with different NombreObjOracle values
                ' share the first command's return type.
                If Not G_Paquete Is Nothing Then mCommand = G_Paquete.BuscaTablaProcedimientosOracle(NombreFuncion, ConexionODBC.ConnectionString)
                If mCommand Is Nothing Then
                    mCommand = New OracleCommand
                    mCommand.Connection = ConexionODBC
                    mCommand.CommandType = CommandType.StoredProcedure
                    Dim iParam As Integer
                    Dim mParam As Object
                    iParam = 0
                    'El primero parámetro siempre es el resultado
                    mParameter = mCommand.CreateParameter()
                    mParameter.ParameterName = "RETORNO"
                    mParameter.Direction = ParameterDirection.ReturnValue
                    ' The return slot is typed as a collection whose Oracle type name comes from
                    ' the caller. No Size or initial value is set, unlike the Varchar2 return slot
                    ' of the plain version.
                    mParameter.OracleDbType = OracleDbType.Array
                    mParameter.UdtTypeName = NombreObjOracle
                    mParameter = mCommand.Parameters.Add(mParameter)
                    For Each mparam In Parametros
                        iParam = iParam + 1
                        ' Positions up to nParametrosInput are inputs and later ones outputs,
                        ' counted from 1 after the return slot.
                        If iParam > nParametrosInput Then
                            mDirect = ParameterDirection.Output
                        Else
                            mDirect = ParameterDirection.Input
                        End If
                        If (TypeOf (mparam) Is Array Or TypeOf (mparam) Is DBNull Or TypeOf (mparam) Is SdoGeometry) Then
                        Else
                            mcadena = CStr(mparam)
                            lTamanyo = Len(mcadena)
                        End If
                        If mDirect = ParameterDirection.Output Then
                            If lTamanyo < 255 Then lTamanyo = 255
                        Else
                            If lTamanyo < 20 Then lTamanyo = 20
                        End If
                        If lTamanyo = 0 Then lTamanyo = 1
                        mParameter = mCommand.CreateParameter()
                        mParameter.ParameterName = ""
                        If TypeOf (mparam) Is Byte Then
                            mParameter.OracleDbType = OracleDbType.Blob
                        ElseIf TypeOf (mparam) Is Array Then
                            mParameter.OracleDbType = OracleDbType.Blob
                        ElseIf TypeOf (mparam) Is DBNull Then
                            mParameter.OracleDbType = OracleDbType.Varchar2
                        ElseIf TypeOf (mparam) Is SdoGeometry Then
                            mParameter.OracleDbType = OracleDbType.Object
                            mParameter.UdtTypeName = "MDSYS.SDO_GEOMETRY"
                        ElseIf mparam Is Nothing OrElse TypeOf (mparam) Is Object Then
                            If mparam Is Nothing Then
                                mParameter.OracleDbType = OracleDbType.Blob
                            Else
                                mParameter.OracleDbType = OracleDbType.Varchar2
                            End If
                        Else
                            mParameter.OracleDbType = OracleDbType.Varchar2
                        End If
                        mParameter.Direction = mDirect
                        If TypeOf (mparam) Is Array Or TypeOf (mparam) Is DBNull Or TypeOf (mparam) Is SdoGeometry Then
                            mParameter.Value = mparam
                        Else
                            mParameter.Size = lTamanyo
                            mParameter.Value = mcadena
                        End If
                        mCommand.Parameters.Add(mParameter)
                    Next mparam
                    mCommand.CommandText = NombreFuncion
                    mCommand.Prepare()
                    If Not G_Paquete Is Nothing Then G_Paquete.AddTablaProcedimientosOracle = mCommand
                Else
                    Dim iParam As Integer
                    Dim mparam As Object

                    iParam = 0
                    ' Actualizamos el valor de los parámetros
                    For Each mparam In Parametros
                        iParam += 1
                        ' On reuse, values are only assigned to Parameters(1) onward, after the
                        ' return slot. The sizes stay as set when the command was built.
                        mCommand.Parameters(iParam).Value = mparam
                    Next
                End If

                ' Runs the function; the collection return and any outputs are read from the
                ' parameter objects afterwards.
                mCommand.ExecuteNonQuery()
                ' Actualización de los parámetros de tipo INPUT-OUTPUT y OUTPUT.
                Dim pos As Integer = 0
                For Each mParameter In mCommand.Parameters
                    pos += 1
                    If (mParameter.Direction = ParameterDirection.Output Or mParameter.Direction = ParameterDirection.InputOutput) Then
                        Dim lLen As Integer
                        Dim mBytes() As Byte
                        If TypeOf Parametros(pos - 1) Is String Then
                            Select Case mParameter.OracleDbType
                                Case OracleDbType.Varchar2
                                    If mParameter.Value.isNull Then
                                        Parametros(pos - 1) = ""
                                    Else
                                        Parametros(pos - 1) = mParameter.Value.ToString
                                    End If
                                Case Else
                                    Parametros(pos - 1) = nvl(mParameter.Value, "").ToString

                            End Select
                        Else
                            Select Case mParameter.OracleDbType
                                ' Blob outputs are read whole into a Byte array, and an empty LOB
                                ' becomes Nothing.
                                Case OracleDbType.Blob
                                    Parametros(pos - 1) = mParameter.Value
                                    lLen = Parametros(pos - 1).Length
                                    If lLen <> 0 Then
                                        ReDim mBytes(lLen - 1)
                                        Parametros(pos - 1).Read(mBytes, 0, lLen)
                                        Parametros(pos - 1) = mBytes
                                    Else
                                        Parametros(pos - 1) = Nothing
                                    End If
                                Case Else
                                    Select Case mParameter.OracleDbType
                                        Case OracleDbType.Varchar2
                                            If mParameter.Value.isNull Then
                                                Parametros(pos - 1) = ""
                                            Else
                                                Parametros(pos - 1) = mParameter.Value.ToString
                                            End If
                                        Case Else
                                            Parametros(pos - 1) = nvl(mParameter.Value, 0).ToString

                                    End Select
                            End Select
                        End If
                    ElseIf mParameter.Direction = ParameterDirection.ReturnValue Then
                        'Devolvemos el valor (esperemos que un valor)
                        EjecutaFuncionOracleNetUDT = mParameter.Value.ToString
                        ' As in the plain version, undoes the count for the return slot so outputs
                        ' map back to Parametros from index 0.
                        pos -= 1
                    End If
                Next

                ' Luego el resto son los outputs
                Dim j As Integer
                For j = 0 To nOutput - 1
                    ' Slot j of ParametrosSalida takes the output stored at
                    ' Parametros(nParametrosInput + j).
                    ParametrosSalida(j) = Parametros(nParametrosInput + j)
                Next j

            Else
                EjecutaFuncionOracleNetUDT = ""
            End If
        Catch ex As Exception
            EjecutaFuncionOracleNetUDT = ""
            Call ShowError("EjecutaFuncionOracleNet", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Calls a stored procedure that has no return value. The first nParametrosInput values are
    ''' bound as inputs and the rest as outputs; outputs are then written back into Parametros and
    ''' copied into ParametrosSalida. Returns True on success, and False on a count mismatch, a
    ''' non-Oracle connection or an exception.
    ''' </summary>
    Public Function EjecutaProcedimientoOracleNet(ByVal ConexionODBC As Object, ByVal NombreProcedimiento As String, ByVal nParametrosInput As Integer, ByVal nOutput As Integer, ByRef ParametrosSalida() As Object, ByVal ParamArray Parametros() As Object) As Boolean


        Try
            Dim mCommand As OracleCommand
            Dim mParameter As OracleParameter = Nothing
            Dim mcadena As String
            Dim lTamanyo As Integer
            Dim mDirect As ParameterDirection
            Dim mVar As OracleBlob


            If TypeOf ConexionODBC Is OracleConnection Then
                ' The number of values must equal nParametrosInput + nOutput. Otherwise the
                ' function leaves at once with the default False and leaves ParametrosSalida
                ' untouched. Example: 2 inputs and 1 output need exactly three values.
                If (UBound(Parametros) - LBound(Parametros) + 1) <> nParametrosInput + nOutput Then
                    Exit Function
                End If
                ' The upper bound is nOutput, so the array has nOutput + 1 slots, and the copy
                ' loop at the end leaves the last one unfilled.
                ReDim ParametrosSalida(nOutput)

                If Not G_Paquete Is Nothing Then mCommand = G_Paquete.BuscaTablaProcedimientosOracle(NombreProcedimiento, ConexionODBC.ConnectionString)

                If mCommand Is Nothing Then
                    mCommand = New OracleCommand
                    mCommand.Connection = ConexionODBC
                    mCommand.CommandType = CommandType.StoredProcedure
                    Dim iParam As Integer
                    Dim mParam As Object
                    iParam = 0

                    ' Uses the same binding rules as the function variants, but with no return
                    ' slot, so Parameters(0) holds the first value.
                    For Each mparam In Parametros

                        iParam = iParam + 1
                        If iParam > nParametrosInput Then
                            mDirect = ParameterDirection.Output
                        Else
                            mDirect = ParameterDirection.Input
                        End If
                        If (TypeOf (mparam) Is Array Or TypeOf (mparam) Is DBNull Or TypeOf (mparam) Is SdoGeometry) Then
                        Else
                            mcadena = CStr(mparam)
                            lTamanyo = Len(mcadena)
                        End If
                        If mDirect = ParameterDirection.Output Then
                            If lTamanyo < 255 Then lTamanyo = 255
                        Else
                            If lTamanyo < 20 Then lTamanyo = 20
                        End If
                        If lTamanyo = 0 Then lTamanyo = 1
                        mParameter = mCommand.CreateParameter()
                        mParameter.ParameterName = ""
                        If TypeOf (mparam) Is Byte Then
                            mParameter.OracleDbType = OracleDbType.Blob
                        ElseIf TypeOf (mparam) Is Array Then
                            mParameter.OracleDbType = OracleDbType.Blob
                        ElseIf TypeOf (mparam) Is DBNull Then
                            mParameter.OracleDbType = OracleDbType.Varchar2
                        ElseIf TypeOf (mparam) Is SdoGeometry Then
                            mParameter.OracleDbType = OracleDbType.Object
                            mParameter.UdtTypeName = "MDSYS.SDO_GEOMETRY"
                        ElseIf mparam Is Nothing OrElse TypeOf (mparam) Is Object Then
                            If mparam Is Nothing Then
                                mParameter.OracleDbType = OracleDbType.Blob
                            Else
                                mParameter.OracleDbType = OracleDbType.Varchar2
                            End If
                        Else
                            mParameter.OracleDbType = OracleDbType.Varchar2
                        End If
                        mParameter.Direction = mDirect
                        If TypeOf (mparam) Is Array Or TypeOf (mparam) Is DBNull Or TypeOf (mparam) Is SdoGeometry Then
                            mParameter.Value = mparam
                        Else
                            mParameter.Size = lTamanyo
                            mParameter.Value = mcadena
                        End If
                        mCommand.Parameters.Add(mParameter)
                    Next mparam
                    mCommand.CommandText = NombreProcedimiento
                    mCommand.Prepare()
                    If Not G_Paquete Is Nothing Then G_Paquete.AddTablaProcedimientosOracle = mCommand
                Else
                    Dim iParam As Integer
                    Dim mparam As Object

                    iParam = 0
                    ' Actualizamos el valor de los parámetros
                    For Each mparam In Parametros
                        ' On reuse iParam starts at 0 because there is no return slot. Input slots
                        ' can only grow in Size, and every output slot is set to "" before the
                        ' call.
                        If iParam < nParametrosInput Then
                            If Not TypeOf mparam Is Array And Not TypeOf mparam Is DBNull And Not TypeOf mparam Is SdoGeometry Then
                                If Len(mparam) > mCommand.Parameters(iParam).Size Then
                                    mCommand.Parameters(iParam).Size = Len(mparam)
                                End If
                            End If
                        Else
                            mparam = ""
                        End If
                        mCommand.Parameters(iParam).Value = mparam
                        iParam += 1
                    Next
                End If

                mCommand.ExecuteNonQuery()

                ' Actualización de los parámetros de tipo INPUT-OUTPUT y OUTPUT.
                Dim pos As Integer = 0
                For Each mParameter In mCommand.Parameters
                    pos += 1

                    ' Only Output and InputOutput parameters are written back; position k in the
                    ' collection maps straight to Parametros(k - 1).
                    If (mParameter.Direction = ParameterDirection.Output Or mParameter.Direction = ParameterDirection.InputOutput) Then
                        If TypeOf Parametros(pos - 1) Is String Then

                            Select Case mParameter.OracleDbType
                                Case OracleDbType.Varchar2
                                    If mParameter.Value.isNull Then
                                        Parametros(pos - 1) = ""
                                    Else
                                        Parametros(pos - 1) = mParameter.Value.ToString
                                    End If
                                Case Else
                                    Parametros(pos - 1) = nvl(mParameter.Value, "").ToString

                            End Select
                        Else
                            ' Blob outputs are cast to OracleBlob and read whole into a Byte
                            ' array; a zero-length LOB becomes Nothing.
                            If mParameter.OracleDbType = OracleDbType.Blob Then
                                mVar = CType(mParameter.Value, OracleBlob)
                                Dim lLen As Integer = CInt(mVar.Length)
                                Dim mBytes() As Byte
                                If lLen <> 0 Then
                                    ReDim mBytes(lLen - 1)
                                    mVar.Read(mBytes, 0, lLen)
                                    Parametros(pos - 1) = mBytes
                                Else
                                    Parametros(pos - 1) = Nothing
                                End If
                            Else

                                ' Other non-string outputs: a null Varchar2 becomes "", and
                                ' anything else is turned into text with 0 as the nvl fallback.
                                Select Case mParameter.OracleDbType
                                    Case OracleDbType.Varchar2
                                        If mParameter.Value.isNull Then
                                            Parametros(pos - 1) = ""
                                        Else
                                            Parametros(pos - 1) = mParameter.Value.ToString
                                        End If
                                    Case Else
                                        Parametros(pos - 1) = nvl(mParameter.Value, 0).ToString

                                End Select
                            End If
                        End If
                    End If
                Next mParameter

                ' Luego el resto son los outputs
                For n As Integer = 0 To nOutput - 1
                    ' Copies the outputs, which follow the inputs in Parametros, into
                    ' ParametrosSalida from index 0.
                    ParametrosSalida(n) = Parametros(nParametrosInput + n)
                Next
                EjecutaProcedimientoOracleNet = True

            Else
                EjecutaProcedimientoOracleNet = False
            End If
        Catch ex As Exception
            ' Any exception is reported through ShowError and returns False; ParametrosSalida may
            ' already have been resized by then.
            EjecutaProcedimientoOracleNet = False
            Call ShowError("EjecutaProcedimientoOracleNet", ex, True)
        End Try
    End Function


    ''' <summary>
    ''' Calls a stored procedure whose last argument is a REF CURSOR and returns the rows it yields
    ''' as a DataTable in ParametrosSalida. The first nParametrosInput values are inputs and the
    ''' rest outputs, and a DTCURSOR output is appended after them. Returns True when the fill
    ''' succeeds, and False on a non-Oracle connection or an exception. Output values other than the
    ''' cursor are not copied back into Parametros.
    ''' </summary>
    Public Function EjecutaProcedimientoOracleNetDT(ByVal ConexionODBC As Object, ByVal NombreProcedimiento As String, ByVal nParametrosInput As Integer, ByVal nOutput As Integer, ByRef ParametrosSalida As DataTable, ByVal ParamArray Parametros() As Object) As Boolean


        Try
            Dim mCommand As OracleCommand

            Dim mParameter As OracleParameter = Nothing
            Dim mDirect As ParameterDirection


            If TypeOf ConexionODBC Is OracleConnection Then
                ' Buscamos si el procedimiento está cacheado en el Paquete
                Dim mDA As OracleDataAdapter
                Dim mDS As DataSet

                If Not G_Paquete Is Nothing Then mCommand = G_Paquete.BuscaTablaProcedimientosOracle(NombreProcedimiento, ConexionODBC.ConnectionString)
                ' Reuses the command G_Paquete holds for this name and connection string, which
                ' already carries the DTCURSOR slot.
                If mCommand Is Nothing Then
                    mCommand = New OracleCommand
                    mCommand.Connection = ConexionODBC
                    mCommand.CommandType = CommandType.StoredProcedure
                    Dim iParam As Integer
                    iParam = 0
                    ' Ponemos los parámetros que necesitamos
                    For Each mparam In Parametros
                        iParam += 1
                        If iParam > nParametrosInput Then
                            mDirect = ParameterDirection.Output
                        Else
                            mDirect = ParameterDirection.Input
                        End If
                        ' Every value is converted with CStr and bound as Varchar2. The size
                        ' floors are 255 characters for outputs and 20 for inputs, so "42" as an
                        ' input gets size 20.
                        Dim cad As String = CStr(mparam)
                        Dim tam As Integer = Len(cad)
                        ' Redondeo el tamaño del parámetro para mejorar rendimiento.
                        If mDirect = ParameterDirection.Output Then
                            If tam < 255 Then tam = 255
                        Else
                            If tam < 20 Then tam = 20
                        End If
                        If tam = 0 Then tam = 1
                        mParameter = mCommand.CreateParameter()
                        mParameter.ParameterName = ""
                        mParameter.OracleDbType = OracleDbType.Varchar2

                        mParameter.Direction = mDirect
                        mParameter.Size = tam
                        mParameter.Value = cad
                        mCommand.Parameters.Add(mParameter)
                    Next mparam
                    ' El último parámetro tiene que ser sí o sí el cursor con los datos de salida
                    mCommand.Parameters.Add("DTCURSOR", OracleDbType.RefCursor).Direction = ParameterDirection.Output
                    ' The cursor parameter is added after all values from Parametros, so the
                    ' stored procedure must declare it as its last argument.
                    mCommand.CommandText = NombreProcedimiento
                    mCommand.Prepare()
                    If Not G_Paquete Is Nothing Then G_Paquete.AddTablaProcedimientosOracle = mCommand

                Else
                    Dim iParam As Integer
                    iParam = 0
                    ' Actualizamos el valor de los parámetros
                    For Each mparam In Parametros
                        ' On reuse, inputs may grow in Size and take their new values, while
                        ' output slots are reset to "". The DTCURSOR parameter after them is left
                        ' as it is.
                        If iParam < nParametrosInput Then
                            If Not TypeOf mparam Is Array And Not TypeOf mparam Is DBNull Then
                                If Len(CStr(mparam)) > mCommand.Parameters(iParam).Size Then mCommand.Parameters(iParam).Size = Len(CStr(mparam))
                            End If
                            mCommand.Parameters(iParam).Value = mparam
                        Else
                            mCommand.Parameters(iParam).Value = ""
                        End If
                        iParam += 1
                    Next
                End If
                ' Ejecutamos
                mDA = New OracleDataAdapter(mCommand)

                mDS = New DataSet()
                ' The adapter loads the cursor's rows into a table mapped from the default name
                ' "Table" to "Resultados", and that first table is what the caller receives.
                mDA.TableMappings.Add("Table", "Resultados")
                mDA.Fill(mDS)

                ' ParametrosSalida is replaced only after a successful fill; on an exception it
                ' keeps whatever the caller passed in.
                ParametrosSalida = mDS.Tables(0)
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
    ''' Runs a SELECT on an ODBC, OLE DB or other connection and returns the first result table,
    ''' renamed "main". A maxRecords of 0 means all rows, and a positive value caps the rows fetched
    ''' from the start. Returns Nothing on an error or when a DataConnection is passed.
    ''' </summary>
    Public Function ejecutaQuery(ByVal query As String, ByVal conexion As Object, Optional ByVal maxRecords As Integer = 0, Optional ByVal Interactivo As Boolean = False) As DataTable


        Dim ValorRetorno As DataTable
        Dim mRecordSet As DataSet

        Try
            ' A DataConnection is rejected with a message box, and the function ends returning
            ' Nothing.
            If TypeOf (conexion) Is DataConnection Then
                MessageBox.Show("Error de programa, ejecutaQuery debe recibir un Oracle.Connection")
                Exit Function
            End If

            ShowInfo("ejecutaQuery: " & query)


            ' ODBC and OLE DB connections use a plain data adapter with the query text unchanged.
            ' Any other connection object is passed to ejecutaSelectOptimizado, which takes an
            ' OracleConnection and binds values parsed out of the statement.
            If TypeOf (conexion) Is Odbc.OdbcConnection Or TypeOf (conexion) Is OleDbConnection Then
                ' Código heredado
                Dim tipo As Type = conexion.GetType()

                If TypeOf (conexion) Is Odbc.OdbcConnection Then
                    Dim _ConexionAcceso As Odbc.OdbcConnection = CType(conexion, Odbc.OdbcConnection)

                    ValorRetorno = New DataTable()
                    Dim objDTAdapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(query, _ConexionAcceso)
                    mRecordSet = New DataSet

                    ' With a cap, Fill loads at most maxRecords rows, starting at row 0, into a
                    ' table named "Tabla" that is then renamed. Example: maxRecords = 50 on a
                    ' 200-row result keeps the first 50 rows.
                    If maxRecords = 0 Then
                        objDTAdapter.Fill(mRecordSet)
                    Else
                        objDTAdapter.Fill(mRecordSet, 0, maxRecords, "Tabla")
                    End If
                    ValorRetorno = mRecordSet.Tables(0)
                    ValorRetorno.TableName = "main"
                ElseIf TypeOf (conexion) Is OleDbConnection Then
                    Dim _ConexionAcceso As OleDbConnection = CType(conexion, OleDbConnection)

                    ValorRetorno = New DataTable()
                    Dim objDTAdapter As OleDbDataAdapter = New OleDbDataAdapter(query, _ConexionAcceso)
                    mRecordSet = New DataSet

                    If maxRecords = 0 Then
                        objDTAdapter.Fill(mRecordSet)
                    Else
                        objDTAdapter.Fill(mRecordSet, 0, maxRecords, "Tabla")
                    End If
                    ValorRetorno = mRecordSet.Tables(0)
                    ValorRetorno.TableName = "main"
                End If
            Else
                ' Para el caso de oracle
                ValorRetorno = ejecutaSelectOptimizado(query, conexion, maxRecords)
            End If

            ' On the Oracle path ValorRetorno is Nothing when ejecutaSelectOptimizado produced no
            ' table or hit an error of its own.
            ejecutaQuery = ValorRetorno
            Exit Function

            'Manejador de Errores
        Catch ex As Exception
            ejecutaQuery = Nothing
            ' The exception message serves as ShowError's first argument, and the caller gets
            ' Nothing.
            Call ShowError(ex.Message, ex, True)
        End Try

    End Function

    ''' <summary>
    ''' Builds an OracleDataAdapter for query whose UpdateCommand is generated by an
    ''' OracleCommandBuilder, so rows changed in a DataTable filled from it can be written back with
    ''' Update. No return type is declared, so the adapter comes back as Object.
    ''' </summary>
    Public Function getDataAdapterUpdatable(ByVal query As String, ByVal conexion As Object)
        Try
            Dim _conn As OracleConnection = CType(conexion, OracleConnection)
            Dim odataAdapter As New OracleDataAdapter(query, _conn)
            Dim ocommandBuilder As New OracleCommandBuilder()

            ocommandBuilder.DataAdapter = odataAdapter
            ' GetUpdateCommand derives the UPDATE from the select's metadata, so query must be a
            ' select the builder can map to a single table with a key; otherwise it throws here.
            odataAdapter.UpdateCommand = ocommandBuilder.GetUpdateCommand()
            getDataAdapterUpdatable = odataAdapter
        Catch ex As Exception
            ' Every error, including a connection that is not Oracle, is reported and returns
            ' Nothing.
            getDataAdapterUpdatable = Nothing
            ShowError("getDataAdapterUpdatable", ex, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the database server's current time, estimated from the local clock plus an offset
    ''' measured once per connection object. Without a connection argument it falls back to
    ''' G_Paquete.ODBCAlfaConnector when UpperODBCAlfaConnector reads "UPPER" in any letter case.
    ''' With no connection at all it returns the local time.
    ''' </summary>
    Public Function FechaActual(Optional dataConnection As Object = Nothing) As DateTime
        ' Any runtime error, such as an empty result from the query, jumps to Err_ and returns the
        ' local time.
        On Error GoTo Err_
        Dim mConn As Object = dataConnection

        If mConn Is Nothing And Not G_Paquete Is Nothing Then
            If UCase(G_Paquete.UpperODBCAlfaConnector) = "UPPER" Then
                mConn = G_Paquete.ODBCAlfaConnector
            End If
        End If
        If Not mConn Is Nothing Then
            ' Reference comparison: repeat calls with the same object skip the query, while
            ' passing another connection re-measures and replaces the cached one.
            If mConn Is mcConn Then
                Return Date.Now.AddMilliseconds(mDifFechaActual)
            Else
                Dim mTable As DataTable
                ' The query goes through ejecutaQuery, so for an Oracle connection the SYSDATE
                ' column comes through ejecutaSelectOptimizado, and for an ODBC or OLE DB
                ' connection it comes through their adapters.
                mTable = ejecutaQuery("Select sysdate from dual", mConn)
                If mTable Is Nothing Then
                    Return Date.Now
                Else
                    FechaActual = CDate(mTable.Rows(0)("SYSDATE"))
                End If
                ' The offset is measured after the query returns, so it includes the round-trip
                ' time. Example: server 10:00:05, local 10:00:00, offset +5000 ms; a later local
                ' 11:00:00 returns 11:00:05. When the query gives Nothing, local time is returned
                ' and neither the offset nor the connection is cached.
                mDifFechaActual = FechaActual.Subtract(Date.Now).TotalMilliseconds
                mcConn = mConn
                Return FechaActual
            End If
        Else
            Return Date.Now
        End If
Err_:
        ' Err_ is reached only through On Error, since every normal path returns earlier.
        Return Date.Now
    End Function

    ''' <summary>
    ''' Runs a SQL text with positional Varchar2 input values and returns its rows. The prepared
    ''' command is registered in G_Paquete under the query text and connection string, so repeated
    ''' calls with the same text only rebind values. Returns an empty DataTable when there are no
    ''' rows, and Nothing on error.
    ''' </summary>
    Public Function ejecutaQueryOptimizado(ByVal ConexionODBC As OracleConnection, ByVal query As String, ByVal ParamArray Parametros() As String) As DataTable
        Dim mCommand As OracleCommand

        Try

            ShowInfo("ejecutaQueryOptimizado: " & query & " - Parametros: " & Parametros.ToString)

            ejecutaQueryOptimizado = New DataTable()
            ' The connection string is part of the lookup key, so the same text on two connections
            ' gets two commands; a Nothing connection throws here and ends in the Catch.
            If Not G_Paquete Is Nothing Then mCommand = G_Paquete.BuscaTablaProcedimientosOracle(query, ConexionODBC.ConnectionString)

            If mCommand Is Nothing Then
                mCommand = New OracleCommand
                mCommand.Connection = ConexionODBC
                mCommand.CommandType = CommandType.Text

                Dim iParam As Integer
                iParam = 0

                ' Each value becomes an input bound by position, at least 20 characters wide.
                ' Example: "ABCDE" gets size 20, and a 32-character value gets size 32.
                For Each param In Parametros
                    iParam += 1
                    Dim tam As Integer = Len(param)
                    ' Redondeo el tamaño del parámetro para mejorar rendimiento.
                    If tam < 20 Then tam = 20
                    If tam = 0 Then tam = 1
                    Dim mParameter As OracleParameter = mCommand.CreateParameter()
                    mParameter.ParameterName = ""
                    mParameter.OracleDbType = OracleDbType.Varchar2
                    mParameter.Direction = ParameterDirection.Input
                    mParameter.Size = tam
                    mParameter.Value = param

                    mCommand.Parameters.Add(mParameter)
                Next
                mCommand.CommandText = query
                mCommand.Prepare()
                If Not G_Paquete Is Nothing Then G_Paquete.AddTablaProcedimientosOracle = mCommand

            Else
                Dim iParam As Integer
                iParam = 0

                ' Values are matched to slots by position. A longer value grows the slot's Size, a
                ' shorter one leaves it, and values beyond the slots that were built raise an
                ' error that ends in the Catch.
                For Each param In Parametros
                    If Len(param) > mCommand.Parameters(iParam).Size Then mCommand.Parameters(iParam).Size = Len(param)
                    mCommand.Parameters(iParam).Value = param
                    iParam += 1
                Next
            End If

            ' Ejecutamos y devolvemos el datareader
            Using cDataReader As OracleDataReader = mCommand.ExecuteReader()

                ' The DataTable created before the reader stays empty when the reader has no rows;
                ' Load runs only when rows exist.
                If cDataReader.HasRows Then
                    ejecutaQueryOptimizado = New DataTable
                    ejecutaQueryOptimizado.Load(cDataReader)
                End If
            End Using

        Catch ex As Exception
            ejecutaQueryOptimizado = Nothing
            Call ShowError("ejecutaQueryOptimizado", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Runs a SELECT after splitting it with General.ParseQuery. args(0) becomes the command text,
    ''' and args(1) onward are bound as Varchar2 inputs named :P1, :P2 and so on. Returns the first
    ''' table renamed "main", or Nothing when no table is produced or an error occurs.
    ''' </summary>
    Public Function ejecutaSelectOptimizado(ByVal SentenciaSelect As String, ByVal ConexionODBC As OracleConnection, Optional ByVal maxRecords As Integer = 0) As DataTable
        Dim mCommand As OracleCommand

        Try
            ShowInfo("ejecutaSelectOptimizado: " & SentenciaSelect)

            ejecutaSelectOptimizado = New DataTable
            Dim args() As String = General.ParseQuery(SentenciaSelect)
            Dim query As String = args(0)

            ' The cache key is the parsed text args(0), not the full statement. Calls whose parsed
            ' text matches therefore share one prepared command, and only the values from args(1)
            ' on change.
            If Not G_Paquete Is Nothing AndAlso Not ConexionODBC Is Nothing Then mCommand = G_Paquete.BuscaTablaProcedimientosOracle(query, ConexionODBC.ConnectionString)
            If mCommand Is Nothing Then
                mCommand = New OracleCommand
                mCommand.Connection = ConexionODBC
                mCommand.CommandType = CommandType.Text

                For n As Integer = 1 To UBound(args)
                    Dim tam As Integer = Len(args(n))
                    ' Redondeo el tamaño del parámetro para mejorar rendimiento.
                    If tam < 20 Then tam = 20
                    If tam = 0 Then tam = 1
                    Dim mParameter As OracleParameter = mCommand.CreateParameter()
                    ' Trim turns n into its text, so the names run :P1, :P2 … in the same order as
                    ' args.
                    mParameter.ParameterName = ":P" & Trim(n)
                    mParameter.OracleDbType = OracleDbType.Varchar2
                    mParameter.Direction = ParameterDirection.Input
                    mParameter.Size = tam
                    mParameter.Value = args(n)

                    mCommand.Parameters.Add(mParameter)
                Next n
                mCommand.CommandText = query
                mCommand.Prepare()
                If Not G_Paquete Is Nothing Then G_Paquete.AddTablaProcedimientosOracle = mCommand
            Else
                Dim iParam As Integer
                iParam = 0
                ' On reuse, args(1) goes to slot 0, args(2) to slot 1 and so on; a longer value
                ' grows that slot's Size.
                For n As Integer = 1 To UBound(args)

                    If Len(args(n)) > mCommand.Parameters(iParam).Size Then mCommand.Parameters(iParam).Size = Len(args(n))
                    mCommand.Parameters(iParam).Value = args(n)
                    iParam += 1
                Next
            End If

            ' Ejecutamos

            Dim mDA As OracleDataAdapter = New OracleDataAdapter(mCommand)

            Dim mDS As DataSet = New DataSet()
            ' maxRecords = 0 loads every row. A positive value loads at most that many rows from
            ' the first one, so 10 keeps the first ten.
            If maxRecords = 0 Then
                mDA.Fill(mDS)
            Else
                mDA.Fill(mDS, 0, maxRecords, "Tabla")
            End If
            ' A statement that yields no result set leaves the DataSet without tables, and the
            ' caller then gets Nothing.
            If mDS.Tables.Count = 0 Then
                ejecutaSelectOptimizado = Nothing
            Else
                ejecutaSelectOptimizado = mDS.Tables(0)
                ejecutaSelectOptimizado.TableName = "main"
            End If
            ' The adapter and DataSet are disposed once the first table has been taken from the
            ' DataSet.
            mDA.Dispose()
            mDS.Dispose()

        Catch ex As Exception
            ejecutaSelectOptimizado = Nothing
            Call ShowError("ejecutaSelectOptimizado", ex, True)
        End Try

    End Function

    ''' <summary>
    ''' Calls a stored procedure whose arguments are ordered as inputs, then in-out values, then
    ''' outputs, with counts nParametrosInput, nInOutput and nOutput. In-out and output values are
    ''' written back into Parametros and copied into ParametrosSalida from index 0. Returns True on
    ''' success, and False on a count mismatch, a non-Oracle connection or an exception.
    ''' </summary>
    Public Function EjecutaProcedimientoOracleNetInOut(ByVal ConexionODBC As Object, ByVal NombreProcedimiento As String, ByVal nParametrosInput As Integer, ByVal nOutput As Integer, ByVal nInOutput As Integer, ByRef ParametrosSalida() As Object, ByVal ParamArray Parametros() As Object) As Boolean


        Try
            Dim mCommand As OracleCommand
            Dim mParameter As OracleParameter = Nothing
            Dim mcadena As String
            Dim lTamanyo As Integer
            Dim mDirect As ParameterDirection


            If TypeOf ConexionODBC Is OracleConnection Then
                ' Example: 1 input, 2 in-outs and 1 output need exactly four values; any other
                ' count returns False at once.
                If (UBound(Parametros) - LBound(Parametros) + 1) <> nParametrosInput + nOutput + nInOutput Then
                    Exit Function
                End If
                ' The upper bound nOutput + nInOutput gives one slot more than the copy loop
                ' fills.
                ReDim ParametrosSalida(nOutput + nInOutput)

                If Not G_Paquete Is Nothing Then mCommand = G_Paquete.BuscaTablaProcedimientosOracle(NombreProcedimiento, ConexionODBC.ConnectionString)
                If mCommand Is Nothing Then
                    mCommand = New OracleCommand
                    mCommand.Connection = ConexionODBC
                    mCommand.CommandType = CommandType.StoredProcedure
                    Dim iParam As Integer
                    Dim mParam As Object
                    iParam = 0

                    For Each mparam In Parametros

                        iParam = iParam + 1
                        ' Positions nParametrosInput + 1 through nParametrosInput + nInOutput are
                        ' InputOutput, and anything later is Output. Example: with 1 input and 2
                        ' in-outs, positions 2 and 3 are InputOutput and position 4 is Output.
                        If iParam > nParametrosInput Then
                            If iParam > nParametrosInput And iParam <= nParametrosInput + nInOutput Then
                                mDirect = ParameterDirection.InputOutput
                            Else
                                mDirect = ParameterDirection.Output
                            End If
                        Else
                            mDirect = ParameterDirection.Input
                        End If
                        ' DBNull is bound as an empty string, with the size floor still applied;
                        ' arrays are bound as they are.
                        If (TypeOf (mparam) Is Array) Then
                        ElseIf TypeOf (mparam) Is DBNull Then
                            mcadena = ""
                            lTamanyo = 0
                        Else
                            mcadena = CStr(mparam)
                            lTamanyo = Len(mcadena)
                        End If
                        ' In-out slots share the 255-character floor of outputs, while inputs get
                        ' 20.
                        If mDirect = ParameterDirection.Output Or mDirect = ParameterDirection.InputOutput Then
                            If lTamanyo < 255 Then lTamanyo = 255
                        Else
                            If lTamanyo < 20 Then lTamanyo = 20
                        End If
                        If lTamanyo = 0 Then lTamanyo = 1
                        mParameter = mCommand.CreateParameter()
                        mParameter.ParameterName = ""
                        ' Nothing is bound as Blob and an Integer as Int32. Every other value
                        ' reaches the Varchar2 branch, since TypeOf ... Is Object holds for any
                        ' non-Nothing value.
                        If mparam Is Nothing OrElse TypeOf (mparam) Is Object Then
                            If mparam Is Nothing Then
                                mParameter.OracleDbType = OracleDbType.Blob
                            ElseIf TypeOf (mparam) Is Integer Then
                                mParameter.OracleDbType = OracleDbType.Int32
                            Else
                                mParameter.OracleDbType = OracleDbType.Varchar2
                            End If
                        ElseIf TypeOf (mparam) Is Byte Then
                            mParameter.OracleDbType = OracleDbType.Blob
                        Else
                            mParameter.OracleDbType = OracleDbType.Varchar2
                        End If
                        mParameter.Direction = mDirect
                        If TypeOf (mparam) Is Array Then
                            mParameter.Value = mparam
                        Else
                            mParameter.Size = lTamanyo
                            mParameter.Value = mcadena
                        End If
                        mCommand.Parameters.Add(mParameter)
                    Next mparam
                    mCommand.CommandText = NombreProcedimiento
                    mCommand.Prepare()
                    If Not G_Paquete Is Nothing Then G_Paquete.AddTablaProcedimientosOracle = mCommand
                Else
                    Dim iParam As Integer
                    Dim mparam As Object

                    iParam = 0
                    ' Actualizamos el valor de los parámetros
                    For Each mparam In Parametros
                        ' On reuse, the first nParametrosInput + nInOutput slots take the caller's
                        ' values and may grow in Size.
                        If iParam < nParametrosInput + nInOutput Then
                            If Not TypeOf mparam Is Array And Not TypeOf mparam Is DBNull Then
                                If Len(mparam) > mCommand.Parameters(iParam).Size Then
                                    mCommand.Parameters(iParam).Size = Len(mparam)
                                End If
                            End If
                        Else
                            ' Every slot after the inputs and in-outs is reset before execution by
                            ' the kind of value passed. Strings become "", the listed numeric types become 0,
                            ' and anything else becomes Nothing.
                            If TypeOf (mparam) Is String Then
                                mparam = ""
                            ElseIf TypeOf (mparam) Is Integer Or TypeOf (mparam) Is Double Or TypeOf (mparam) Is Long Or TypeOf (mparam) Is Short Then
                                mparam = 0
                            Else
                                mparam = Nothing
                            End If
                        End If
                        mCommand.Parameters(iParam).Value = mparam
                        iParam += 1
                    Next
                End If

                mCommand.ExecuteNonQuery()

                ' Actualización de los parámetros de tipo INPUT-OUTPUT y OUTPUT.
                Dim pos As Integer = 0
                For Each mParameter In mCommand.Parameters
                    pos += 1

                    If (mParameter.Direction = ParameterDirection.Output Or mParameter.Direction = ParameterDirection.InputOutput) Then
                        If TypeOf Parametros(pos - 1) Is String Then
                            ' String slots take the value through nvl with "" as the fallback,
                            ' without the Varchar2 null check used by the other executors.
                            Parametros(pos - 1) = nvl(mParameter.Value, "").ToString
                        Else
                            ' Blob outputs are read whole into a Byte array, and a zero-length LOB
                            ' becomes Nothing.
                            If mParameter.OracleDbType = OracleDbType.Blob Then
                                Parametros(pos - 1) = mParameter.Value
                                Dim lLen As Integer = Parametros(pos - 1).Length
                                Dim mBytes() As Byte
                                If lLen <> 0 Then
                                    ReDim mBytes(lLen - 1)
                                    Parametros(pos - 1).Read(mBytes, 0, lLen)
                                    Parametros(pos - 1) = mBytes
                                Else
                                    Parametros(pos - 1) = Nothing
                                End If
                            Else
                                ' For non-string, non-Blob results, a String value is parsed by
                                ' MiVal and written back as text. Any other value is turned into
                                ' text with 0 as the nvl fallback.
                                If TypeOf mParameter.Value Is String Then
                                    Parametros(pos - 1) = MiVal(CStr(nvl(mParameter.Value, "0"))).ToString
                                Else
                                    Parametros(pos - 1) = nvl(mParameter.Value, 0).ToString
                                End If
                            End If
                        End If
                    End If
                Next mParameter

                ' Luego el resto son los outputs
                For n As Integer = 0 To nOutput + nInOutput - 1
                    ' In-outs come first, then outputs, both starting at
                    ' Parametros(nParametrosInput). Example: 1 input, 2 in-outs and 1 output fill
                    ' ParametrosSalida(0) to (2) from Parametros(1) to (3).
                    ParametrosSalida(n) = Parametros(nParametrosInput + n)
                Next
                EjecutaProcedimientoOracleNetInOut = True

            Else
                EjecutaProcedimientoOracleNetInOut = False
            End If
        Catch ex As Exception
            ' Any exception is reported through ShowError and returns False; values already
            ' written back into Parametros stay there.
            EjecutaProcedimientoOracleNetInOut = False
            Call ShowError("EjecutaProcedimientoOracleNetInOut", ex, True)
        End Try
    End Function

End Module
