' Wraps one geographic data source and exposes its layers as a GeoDatasets collection that is
' built when first needed. The source can be an Oracle connection used directly, through Oracle
' spatial index metadata (SDO), or alongside an SDE API handle; it can also be a folder of
' shapefiles or a bracket-tagged DXF/GDAL source string. Callers set Database (which may switch
' the connection type), User, Password, Server and the Delegacion/AutPerfil context, then call
' Connect, which uses ConectaOracle and ConectarSDE to open the handles and, for a nonzero
' Delegacion, push that context through PKG_gestion_VPD. GeoDatasets and FindGeoDataSet then fill
' the shared mvarGeoDataSets through RellenaGeodataSets, rellenaSDO or insertaGeoDataSets
' according to mvarTipoConexion, and each GeoDataSet points back to this object as its Connection.
' Disconnect, the transaction methods and Execute branch on the same type and reuse the single
' mvarConexion and mvarRem_conexion handles.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports CatObjects.Formularios
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports gdalNet
Imports ogrNet
Imports osrNet
Imports OSGeo.OGR
Imports Oracle.DataAccess.Types
Imports Oracle.DataAccess.Client
Imports OSGeo.OSR

Public Class DataConnection

    Implements IDisposable

    ''' <summary>
    ''' Layer cache keyed by dataset name; filled on demand, replaced by a new collection when
    ''' RellenaGeodataSets reloads all Oracle/SDE layers, and set to Nothing by Dispose.
    ''' </summary>
    Private mvarGeoDataSets As New GeoDatasets
    Private mvarConnectError As ConnectionErrorConstants
    Private mvarExtendedError As String
    Private mvarDatabase As String
    Private mvarServer As String
    Private mvarPassWord As String
    Private mvarUser As String 'local copy
    ''' <summary>
    ''' Chooses the branch taken in Connect, Disconnect, the layer loaders and the transaction
    ''' methods; the Database setter can overwrite it.
    ''' </summary>
    Private mvarTipoConexion As ConectionType
    ''' <summary>
    ''' Shapefile and dBASE readers created by RellenaGeodataSets for the most recently loaded
    ''' shapefile layer; Disconnect closes only this pair.
    ''' </summary>
    Private mvarFShape As ficheroShapes
    Private mvarFDbf As FicheroDBASE
    Private mvarConnected As Boolean
    Private mvarFDxf As String
    ''' <summary>
    ''' SDE connection handle filled by SE_connection_create; zero means no SDE connection, and
    ''' Connect reads it to decide whether the SDE branch succeeded.
    ''' </summary>
    Private mvarRem_conexion As Integer
    Private mvarInstance As String
    ''' <summary>
    ''' Set by StartTransaction; CommitTransaction and RollbackTransaction do nothing unless it is
    ''' True.
    ''' </summary>
    Private mvarConTransacciones As Boolean
    ''' <summary>
    ''' Held as Object and called late-bound under Option Strict Off, so it carries the
    ''' OracleConnection returned by ConectaOracle; Execute, the transactions and the VPD calls all
    ''' share this one connection.
    ''' </summary>
    Private mvarConexion As Object
    ''' <summary>
    ''' Delegation pushed into the session context on connect; the SDO queries also format it to two
    ''' digits to pick a partition, so 7 selects SDC_07.
    ''' </summary>
    Public Delegacion As Integer
    ''' <summary>
    ''' Profile sent with Delegacion to the context function and to the access log; for the
    ''' administrator message only the GetFirstWord result with '?' as separator is sent.
    ''' </summary>
    Public AutPerfil As String
    Private versionOra As Integer
    Public ReadOnly Property versionORACLE As Integer
        Get
            versionORACLE = versionOra
        End Get
    End Property

    ''' <summary>
    ''' Runs sql on the held connection and returns the open OracleDataReader, which the caller must
    ''' read and dispose. Any error is shown through ShowError and the function yields Nothing;
    ''' insertaGeoDataSets relies on that Nothing to tell whether a table exists.
    ''' </summary>
    Public Function Execute(sql As String)
        'ver si pasa lo mismo con el executenonquery
        Try
            Dim OraCommand As New OracleCommand(sql, mvarConexion)
            Execute = OraCommand.ExecuteReader()
            OraCommand.Dispose()
            Return Execute
        Catch ex As Exception
            ShowError("Execute", ex, True)
        End Try
    End Function

    Function ExtendedError() As Integer

    End Function
    Private mvarAssembly As System.Reflection.Assembly
    Public ReadOnly Property Assembly As System.Reflection.Assembly
        Get
            Assembly = mvarAssembly
        End Get
    End Property

    Public ReadOnly Property rem_conexion As Integer
        Get
            rem_conexion = mvarRem_conexion
        End Get
    End Property

    Public Property instanciaSDE As String
        Get
            instanciaSDE = mvarInstance
        End Get
        Set(ByVal value As String)
            mvarInstance = value
        End Set
    End Property

    Public Property tipoConexion As ConectionType
        Get
            tipoConexion = mvarTipoConexion
        End Get
        Set(ByVal value As ConectionType)
            mvarTipoConexion = value
        End Set
    End Property

    ''' <summary>
    ''' Setting Database also infers the connection type. For example, "[CADLine]..." selects
    ''' CatDXF, "[GCADLine]..." selects catGDAL and an existing folder selects CatShapefile. Any
    ''' other value, such as an Oracle data source name, leaves mvarTipoConexion as it was, so
    ''' tipoConexion must be set for Oracle-based types.
    ''' </summary>
    Public Property Database As String
        Get
            Database = mvarDatabase
        End Get
        Set(ByVal Value As String)
            Dim res As Boolean = True

            mvarDatabase = Value
            'mirar que equipara a carpeta 
            If Left(Value, 2) = "[C" Then
                mvarTipoConexion = ConectionType.CatDXF
            ElseIf Left(Value, 2) = "[G" Then
                mvarTipoConexion = ConectionType.catGDAL
            ElseIf My.Computer.FileSystem.DirectoryExists(Value) <> res Then
            Else
                mvarTipoConexion = ConectionType.CatShapefile
            End If
        End Set
    End Property
    ''' <summary>
    ''' Used only by SDO connections; Nothing means no open transaction, which StartTransaction
    ''' checks before opening another.
    ''' </summary>
    Private mvarTransaction As Object
    Public ReadOnly Property objTransaction As Object
        Get
            objTransaction = mvarTransaction
        End Get
    End Property

    ''' <summary>
    ''' Assigning a connection here bypasses Connect, so Connected keeps its previous value.
    ''' </summary>
    Public Property Connection As Object
        Get
            Connection = mvarConexion
        End Get
        Set(ByVal Value As Object)
            mvarConexion = Value
        End Set
    End Property

    Public ReadOnly Property ConnectError As ConnectionErrorConstants
        Get
            ConnectError = mvarConnectError
        End Get
    End Property

    Public ReadOnly Property Connected As Boolean
        Get
            Connected = mvarConnected
        End Get
    End Property

    Public Function ExtendedErrorString() As String
    End Function
    ''' <summary>
    ''' Creates an empty shapefile layer on disk and registers it in the cache. It writes a DBF
    ''' whose columns follow TableDesc and an SHP/SHX pair of the given shape type, all named after
    ''' the NoExten form of Name. Any exception makes it return Nothing.
    ''' </summary>
    Function AddGeoDataset(ByVal Name As String, ByVal shapeType As ShapeTypeConstants, ByVal TableDesc As TableDesc, Optional ByVal HasZ As Boolean = False, Optional ByVal HasMeasure As Boolean = False) As GeoDataSet
        Try
            Dim DataSet As New GeoDataSet

            DataSet.Name = Name
            DataSet.ShapeType = shapeType
            DataSet.TableDesc = TableDesc
            ' Always marked as a shapefile layer, whatever this connection's own type is.
            DataSet.TipoConexion = ConectionType.CatShapefile
            'usaremos las clases ficheroShapes, FicheroDBASE y dBASEField
            'creamos el shape
            Dim Shape As New ficheroShapes
            Dim Dbase As New FicheroDBASE
            Dim Campos As Collection = Dbase.Fields

            Dim i As Integer
            For i = 0 To TableDesc.FieldCount - 1
                Dim campo As New dBASEField
                campo.FieldName = TableDesc.FieldName(i)
                campo.Fieldlen = TableDesc(i)
                campo.FieldDec = TableDesc.FieldPrecision(i)

                ' Only three TableDesc types map explicitly: doubles become N with the table's
                ' precision, longs become N with zero decimals, and every other type, dates
                ' included, is stored as character C.
                Select Case TableDesc.FieldType(i)
                    Case FieldTypeConstants.moDouble
                        campo.FieldType = "N"
                        campo.FieldDec = TableDesc.FieldPrecision(i)
                    Case FieldTypeConstants.moLong
                        campo.FieldType = "N"
                        campo.FieldDec = 0
                    Case FieldTypeConstants.moString
                        campo.FieldType = "C"
                    Case Else
                        campo.FieldType = "C"
                End Select
                ' The field name is the Collection key, so two TableDesc fields with the same name
                ' make Add throw and the whole call return Nothing.
                Campos.Add(campo, campo.FieldName, "")
            Next

            'Crear el fichero DBASE
            Dbase.NombreFichero = NoExten(Name) & ".DBF"
            ' Each file is opened for writing and closed at once, so the call produces the DBF,
            ' SHP and SHX without writing any records here.
            Dbase.AbrirFicheroEscritura()
            Dbase.CerrarFichero()

            DataSet.connDBF = Dbase

            Shape.TipoShape = shapeType
            Shape.NombreFicheroShapes = NoExten(Name) & ".SHP"
            Shape.NombreFicheroIndex = NoExten(Name) & ".SHX"
            Shape.AbrirFicheroEscritura()
            Shape.CerrarFichero()

            DataSet.ConnShape = Shape


            mvarGeoDataSets.Add(DataSet)

            AddGeoDataset = DataSet

        Catch ex As Exception
            AddGeoDataset = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes by key and turns any exception from the removal into a False result instead of
    ''' propagating it.
    ''' </summary>
    Public Function DeleteGeoDataSet(ByVal Name As String) As Boolean
        Try
            mvarGeoDataSets.Remove(Name)
            DeleteGeoDataSet = True
        Catch ex As Exception
            DeleteGeoDataSet = False
        End Try
    End Function

    ''' <summary>
    ''' Devuelve el objeto GeoDataSets, que es una colección de elementos GeoDataSet
    ''' </summary>
    ''' <returns>Objeto GeoDataSets con los datos de la conexión</returns>
    Public ReadOnly Property GeoDatasets As GeoDatasets
        Get
            ' Returns Nothing only after Dispose. An empty cache triggers a load with an empty
            ' name, which for Oracle and SDE connections lists every layer in the SDE catalogue.
            If mvarGeoDataSets Is Nothing Then
                Return Nothing
            Else
                If mvarGeoDataSets.Count = 0 Then RellenaGeodataSets("")
                Return mvarGeoDataSets
            End If
        End Get
    End Property

    ''' <summary>
    ''' Looks Name up in three stages. First it checks the cache, then it calls
    ''' RellenaGeodataSets(Name), which for Oracle/SDE loads the layers of the owner in Name. Last
    ''' it calls insertaGeoDataSets(Name) for a single SDO layer. If the final stage adds nothing,
    ''' the function leaves with Nothing; errors show a message and also return Nothing.
    ''' </summary>
    Public Function FindGeoDataSet(ByVal Name As String) As GeoDataSet
        Try
            ' The staged lookup relies on the indexer giving Nothing for an unknown key. Loaders
            ' name datasets OWNER.TABLE.COLUMN.SUFFIX in upper case, e.g.
            ' CAT.PARCELAS.SHAPE.POLYGONS, so Name must use that form to hit.
            If mvarGeoDataSets(Name) Is Nothing Then RellenaGeodataSets(Name)
            If mvarGeoDataSets(Name) Is Nothing Then
                insertaGeoDataSets(Name)
                If mvarGeoDataSets(Name) Is Nothing Then Exit Function
            End If
            ' The found dataset is re-stamped with the current connection type on every lookup.
            mvarGeoDataSets(Name).TipoConexion = mvarTipoConexion
            FindGeoDataSet = mvarGeoDataSets.Item(Name)
        Catch ex As Exception
            MessageBox.Show("FindGeoDataSet " & ex.Message)
            FindGeoDataSet = Nothing
        End Try
    End Function
    Public Property Password As String
        Get
            Password = mvarPassWord
        End Get

        Set(ByVal Value As String)
            mvarPassWord = Value
        End Set
    End Property

    Public Property Server As String
        Get
            Server = mvarServer
        End Get
        Set(ByVal Value As String)
            mvarServer = Value
        End Set
    End Property
    Public Property User As String
        Get
            User = mvarUser
        End Get
        Set(ByVal Value As String)
            mvarUser = Value
        End Set
    End Property

    Public Property Version As String
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    Public Sub ClearConnectError()

    End Sub

    ''' <summary>
    ''' Returns True at once when the held connection is already open. Otherwise it opens according
    ''' to mvarTipoConexion: Oracle-based types succeed when ConectaOracle returns a connection,
    ''' while DXF and GDAL succeed without opening anything. The outcome is always copied into
    ''' Connected.
    ''' </summary>
    Public Function Connect(Optional ByVal verORA As Integer = 0, Optional ByVal MostrarMensaje As Boolean = True) As Boolean

        Try
            If Not mvarConexion Is Nothing Then
                ' State is read late-bound, so any held object exposing State passes this check.
                If mvarConexion.State = ConnectionState.Open Then
                    Connect = True
                    mvarConnected = Connect
                    Exit Function
                End If
            End If
            Select Case mvarTipoConexion
                Case ConectionType.catOracleDirect, ConectionType.CatSDO
                    mvarConexion = ConectaOracle(mvarDatabase, mvarUser, mvarPassWord, MostrarMensaje)
                    If mvarConexion Is Nothing Then
                        Connect = False
                    Else
                        Connect = True
                    End If
                Case ConectionType.CatShapefile
                    'comprobar si es un NUEVO
                    If Directory.Exists(mvarDatabase) = True Then
                        Connect = True
                    Else
                        mvarConexion = ConectaOracle(mvarDatabase, mvarUser, mvarPassWord, MostrarMensaje)
                        If mvarConexion Is Nothing Then
                            Connect = False
                        Else
                            Connect = True
                        End If
                    End If
                Case ConectionType.CatDXF, ConectionType.catGDAL
                    Connect = True
                    'solo se permitirá la conexión
                Case ConectionType.catSDE
                    'NECESITAREMOS AQUI PARA RECUPERAR EL ID DE LA CONEXION
                    'QUE ES UN VALOR QUE RECOGEREMOS PARA CONSERVAR MIENTRAS EXISTE LA CONEXIÓN

                    mvarConexion = ConectaOracle(mvarDatabase, mvarUser, mvarPassWord, True) ' (Usuario, clave)
                    ' The SDE path first opens the Oracle connection, always with the welcome
                    ' message shown, then asks ConectarSDE for an SDE handle using the same
                    ' credentials.
                    If mvarConexion Is Nothing Then
                        Connect = False
                    Else
                        Connect = True
                        ConectarSDE(mvarDatabase, mvarServer, mvarUser, mvarPassWord, mvarInstance)

                        ' ConectarSDE frees and zeroes the handle when creation or its context
                        ' call fails, so a zero handle here means the SDE side failed even though
                        ' Oracle opened.
                        If mvarRem_conexion <> 0 Then
                            Connect = True
                        Else
                            Connect = False
                        End If
                    End If



            End Select
        Catch ex As Exception
            ' Any exception drops the connection reference and reports failure; Connected is then
            ' set from the same result after the Try.
            ShowError("Conexion.Conectar", ex, False)
            mvarConexion = Nothing
            Connect = False
        End Try
        mvarConnected = Connect
    End Function

    ''' <summary>
    ''' Closes what Connect or the layer loader opened for the current type; DXF and GDAL
    ''' connections hold nothing to close. Connected becomes False even when closing throws.
    ''' </summary>
    Public Sub Disconnect()
        Try
            Select Case mvarTipoConexion
                Case ConectionType.catOracleDirect, ConectionType.CatSDO
                    mvarConexion.Close()
                Case ConectionType.CatShapefile
                    ' These readers are created by RellenaGeodataSets; until a shapefile layer has
                    ' been loaded they are Nothing and the exception goes to ShowError.
                    mvarFShape.CerrarFichero()
                    mvarFDbf.CerrarFichero()
                Case ConectionType.catSDE
                    mvarConexion.Close()
                    ' Frees the SDE handle after the Oracle connection is closed, then clears
                    ' the handle value.
                    SE_connection_free(mvarRem_conexion)
                    mvarRem_conexion = 0
            End Select
        Catch ex As Exception
            ShowError("Disconnect", ex, True)
        End Try
        mvarConnected = False
    End Sub
    ''' <summary>
    ''' Opens an OracleConnection with Server as data source. For a nonzero Delegacion it then sets
    ''' the VPD context and logs the access, and afterwards it shows the administrator message. It
    ''' returns Nothing when Password is empty, when Open fails or when the context call fails.
    ''' Failures in logging or in the message only show a notice, and the open connection is still
    ''' returned.
    ''' </summary>
    Public Function ConectaOracle(
            ByVal Server As String, ByVal Usuario As String,
            ByRef Password As String, Optional ByVal MostrarMensaje As Boolean = True) As OracleConnection
        Try

            Dim sAplicacion As String
            sAplicacion = "SIGCA 3"
            Dim strConexion As String
            ' Builds a plain user and password connection string, e.g. Server "ORCL" and user "u"
            ' give "Data Source=ORCL;User Id=u;Password=...;".
            strConexion = "Data Source=" & Server & ";" _
                    & "User Id=" & Usuario & ";" _
                    & "Password=" & Password & ";"

            Dim cnOracle As New OracleConnection(strConexion)
            cnOracle.ConnectionString = strConexion


            Try
                ' An empty password is refused before any open attempt, and the unopened
                ' connection object is abandoned.
                If Password = "" Then
                    Return Nothing
                End If
                cnOracle.Open()
            Catch ex As Exception
                ShowError("ConectaOracle 12", ex, False)
                Return Nothing
            End Try

            'code for changing role security for user
            Try


                ' With Delegacion zero the session keeps its default context and no access record
                ' is written.
                If Delegacion <> 0 Then
                    Dim strs As String = "SELECT PKG_gestion_VPD.F_Cambia_Contexto (:DELEGACION,:PERFIL) AS RESUL FROM DUAL"
                    Dim cmd As ComandoOracle = New ComandoOracle(strs, cnOracle)
                    cmd.Parameters.Add(cmd.createParameter("DELEGACION", OracleDbType.Decimal, ParameterDirection.Input, 10, Delegacion), "", "")
                    cmd.Parameters.Add(cmd.createParameter("PERFIL", OracleDbType.Varchar2, ParameterDirection.Input, 30, AutPerfil), "", "")
                    ' A Nothing result from executeCommand counts as failure; the thrown exception
                    ' reaches the outer catch, which disposes the connection and returns Nothing.
                    If cmd.executeCommand() Is Nothing Then Throw New Exception("PKG_gestion_VPD.F_Cambia_Contexto")
                    cmd.Dispose()
                    'ESTO NO IRIA AQUI, SOLO SI ENGANCHAMOS CON LOS ACTUALIZADOS
                    Try

                        ' Access logging has its own Try, so an error here is shown but does not
                        ' undo the open connection.
                        Dim entorno As String = General.DameEntorno(cnOracle.DatabaseName, "") 'OBTENER DATABASE.ENTORNO
                        Dim fecha As String = FechaActual(cnOracle).ToString("dd/MM/yyyy")
                        Dim parms As Object()
                        ' The argument array carries six values in this order: user, profile,
                        ' delegation, the application code, the environment from DameEntorno and
                        ' the date from FechaActual formatted as dd/MM/yyyy.
                        If EjecutaProcedimientoOracleNet(
                                cnOracle, "CUCA.PKG_ACCESO.SET_ACCESO",
                                6, 0,
                                parms, New Object() _
                                {Usuario, AutPerfil, Delegacion, "SIGCA3", entorno, fecha}) Then
                            'Todo va bien
                        End If
                    Catch Ex As Exception
                        ShowError("ConectaOracle", ex, True)
                    End Try
                End If

            Catch ex As Exception
                ' A failure in the context step closes the connection and returns Nothing.
                ShowError("ConectaOracle", ex, False)
                cnOracle.Dispose()
                Return Nothing
            End Try

            'code for showing admin message to user when connecting
            Try

                ' The message function gets the GetFirstWord result of AutPerfil with '?' as
                ' separator, or the full AutPerfil when that result is empty.
                Dim sPerfil As String = ""
                sPerfil = AutPerfil
                sPerfil = GetFirstWord(sPerfil, "?", True)

                If sPerfil = "" Then sPerfil = AutPerfil

                Dim args As Object()
                'code for showing admin message to user when connecting
                Dim success As String = EjecutaFuncionOracleNet(
                        cnOracle, "SINOI.PKG_MENSAJES.GET_MENSAJES",
                        4, 0, args, New Object() {Delegacion, "SIGCA2", Usuario, sPerfil})

                ' A literal "NULL" result means there is no administrator message. The text then
                ' becomes a welcome line naming the first active row of gerencia, or stays "NULL"
                ' when no row is active.
                If success.ToUpper = "NULL" Then
                    Dim sql As String = "select denominacion from gerencia where activa= 'S' "
                    Dim Dt As DataTable = ejecutaSelectOptimizado(sql, cnOracle, 0)
                    If Dt.Rows.Count > 0 Then
                        success = "Bienvenido a la Aplicación " & sAplicacion & " (" & Dt.Rows(0).Item(0) & ")"
                    End If
                    Dt.Dispose()
                    Dt = Nothing
                End If

                Dim sCarto As String = ""
                ' The CartoEstable user setting under "Sigca" decides which label follows the
                ' message: "S" means official cartography; any other value or no setting means
                ' working cartography.
                If GetSetting("Sigca", "Settings", "CartoEstable", "") = "S" Then
                    sCarto &= " Cartografía oficial"
                Else
                    sCarto &= " Cartografía de trabajo"
                End If
                ' Character 10 is a line feed separating message and label; DoEvents processes
                ' pending window messages once the dialog closes.
                If MostrarMensaje Then MessageBox.Show(success & Convert.ToChar(10) & sCarto & Convert.ToChar(10), "Conexión " & Usuario & " @ " & Server)
                Application.DoEvents()
            Catch Exc As Exception

                If MostrarMensaje Then
                    MessageBox.Show("No se ha podido mostrar mensaje del Administrador",
                                    "Conexión " & Usuario & " @ " & Server)
                End If
            End Try

            ' Reached even when the logging or message steps failed.
            Return cnOracle

        Catch ex As Exception
            ' Unexpected errors are only written to debug output; the function then ends without a
            ' Return and yields Nothing.
            Debug.WriteLine(ex.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Fallback used by FindGeoDataSet for one SDO layer that the bulk load did not produce; other
    ''' connection types add nothing. The spatial index metadata row supplies the geometry type and
    ''' extent. When there is no such row, the layer is still accepted if a GEOM column can be
    ''' selected from OWNER.LAYER.
    ''' </summary>
    Private Sub insertaGeoDataSets(ByVal Name As String)
        Dim shapeType As ShapeTypeConstants
        Try
            Select Case mvarTipoConexion
                Case ConectionType.catOracleDirect, ConectionType.catSDE
                    ' definir lo de sde conexion
                Case ConectionType.CatShapefile
                    'recolectar informacion sobre layers
                Case ConectionType.CatDXF
                Case ConectionType.CatSDO
                    Dim rsLayers As Object
                    Dim DataSet As New GeoDataSet
                    DataSet.Connection = Me
                    DataSet.Name = Name
                    DataSet.TipoConexion = mvarTipoConexion
                    Dim strsql As String = ""

                    'separar owner y layer
                    Dim Owner As String = GetFirstWord(Name, ".", True)
                    Dim Layer As String = GetFirstWord(Name, ".", True)

                    ' Doubled quotes keep owner and layer inside their string literals. The index
                    ' name is matched as I1_ followed by the layer, and the partition as SDC_ with
                    ' the two-digit delegation, or any non-partitioned index.
                    rsLayers = Execute("select sdo_index_owner owner, substr(sdo_index_name, 4, length(sdo_index_name) - 3) layer, sdo_layer_gtype tipo, sdo_root_mbr sdo from mdsys.all_sdo_index_metadata where  sdo_index_owner = '" & Replace(Owner, "'", "''") & "' and sdo_index_name = 'I1_" & Replace(Layer, "'", "''") & "' and (sdo_index_partition = 'SDC_" & Delegacion.ToString("00") & "' OR SDO_PARTITIONED IS NULL)")
                    Dim strLayer As String = ""
                    If rsLayers.Read Then
                        'Por ahora solo coge el primero
                        Select Case rsLayers.Item("tipo").ToString()
                            Case "MULTIPOINT"
                                strLayer = "MULTIPOINTS"
                                shapeType = ShapeTypeConstants.moShapeTypeMultipoint
                            Case "MULTIPOLYGON"
                                strLayer = "POLYGONS"
                                shapeType = ShapeTypeConstants.moShapeTypePolygon
                            Case "MULTILINE"
                                strLayer = "LINES"
                                shapeType = ShapeTypeConstants.moShapeTypeLine
                            Case Else
                                strLayer = GetExtension(Name)
                                Select Case strLayer
                                    Case "MULTIPOINTS"
                                        shapeType = ShapeTypeConstants.moShapeTypeMultipoint
                                    Case "POLYGONS"
                                        shapeType = ShapeTypeConstants.moShapeTypePolygon
                                    Case "LINES"
                                        shapeType = ShapeTypeConstants.moShapeTypeLine
                                End Select
                        End Select
                        DataSet = New GeoDataSet
                        ' The name is rebuilt from metadata in upper case, e.g. owner "cat", layer
                        ' "parcelas" and MULTIPOLYGON give CAT.PARCELAS.GEOM.POLYGONS.
                        DataSet.Name = UCase(Trim(rsLayers.Item("owner"))) & "." & UCase(Trim(rsLayers.Item("layer"))) & ".GEOM." & strLayer
                        DataSet.Owner = rsLayers.Item("owner")
                        DataSet.TablaName = rsLayers.Item("layer")
                        DataSet.ShapeType = shapeType


                        Dim rect As New Rectangle
                        Dim sdogeom As SdoGeometry
                        sdogeom = rsLayers.Item("sdo")
                        ' The root MBR ordinates are read as minx, miny, maxx and maxy at indexes
                        ' 0 to 3; without ordinates the extent stays a default Rectangle.
                        If Not sdogeom.Ordinates Is Nothing Then
                            rect.Bottom = sdogeom.Ordinates(1)
                            rect.Top = sdogeom.Ordinates(3)
                            rect.Left = sdogeom.Ordinates(0)
                            rect.Right = sdogeom.Ordinates(2)
                        End If

                        DataSet.Extent = rect
                        DataSet.Connection = Me
                        DataSet.TipoConexion = mvarTipoConexion

                    Else
                        'verificamos que exista la tabla
                        Dim rsTabla As Object
                        ' A failing SELECT makes Execute return Nothing and the layer is not
                        ' added; a successful reader serves only as an existence test and is
                        ' disposed.
                        rsTabla = Execute("SELECT GEOM FROM " & UCase(Owner) & "." & UCase(Layer))
                        If rsTabla Is Nothing Then
                            Exit Sub
                        Else
                            rsTabla.DISPOSE()
                        End If
                        GetFirstWord(Name, ".", True)
                        ' ORA-29400: cartridge error: SYS_IL0000020165$$: ORA-13236: Cannot build a 2D spatial index on an object layer containing 3D data

                        Select Case Name
                            Case "MULTIPOINTS"
                                strLayer = "MULTIPOINTS"
                                shapeType = ShapeTypeConstants.moShapeTypeMultipoint
                            Case "POLYGONS"
                                strLayer = "POLYGONS"
                                shapeType = ShapeTypeConstants.moShapeTypePolygon
                            Case "LINES"
                                strLayer = "LINES"
                                shapeType = ShapeTypeConstants.moShapeTypeLine
                            Case Else
                                'es un punto??
                        End Select
                        DataSet = New GeoDataSet
                        DataSet.Name = UCase(Owner) & "." & UCase(Layer) & ".GEOM." & strLayer
                        DataSet.Owner = Owner
                        DataSet.TablaName = Layer
                        DataSet.ShapeType = shapeType

                        Dim rect As New Rectangle
                        ' With no index metadata there is no MBR to read, so a fixed rectangle is
                        ' used as the extent.
                        rect.Bottom = 3083341.99
                        rect.Top = 4817557.0055
                        rect.Left = 216551.204
                        rect.Right = 769507.1745

                        DataSet.Extent = rect
                        DataSet.Connection = Me
                        DataSet.TipoConexion = mvarTipoConexion
                    End If


                    mvarGeoDataSets.Add(DataSet)
                    ' Reached after either branch; in the fallback branch this disposes the empty
                    ' metadata reader, because rsTabla was already disposed.
                    rsLayers.dispose()

            End Select
        Catch ex As Exception
            ShowError("insertaGeoDataSets", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads datasets into the cache for the current connection type. DXF/GDAL add one dataset
    ''' named Name for the whole source. Oracle/SDE read the SDE layer catalogue, either all layers
    ''' when Name is empty or only the owner in Name. A shapefile connection opens Name's files in
    ''' the Database folder, and SDO delegates to rellenaSDO only while the cache is empty.
    ''' </summary>
    Private Sub RellenaGeodataSets(ByVal Name As String)
        Dim rsLayers As OracleDataReader
        Dim shapeType As ShapeTypeConstants
        Try
            Select Case mvarTipoConexion
                Case ConectionType.CatDXF, ConectionType.catGDAL
                    Dim DataSet As New GeoDataSet
                    DataSet = New GeoDataSet
                    DataSet.Name = Name
                    DataSet.TablaName = mvarDatabase
                    'VERSION 6.6.1
                    Select Case GetFirstWord(mvarDatabase, "]", True)
                        Case "[CADArea", "[GCADArea"
                            DataSet.ShapeType = ShapeTypeConstants.moShapeTypePolygon
                        Case "[CADLine", "[GCADLine", "[CADText", "[GCADText"
                            DataSet.ShapeType = ShapeTypeConstants.moShapeTypeLine
                        Case "[CADPoint", "[GCADPoint"
                            DataSet.ShapeType = ShapeTypeConstants.moShapeTypePoint
                    End Select
                    DataSet.TipoConexion = mvarTipoConexion
                    mvarGeoDataSets.Add(DataSet)
                Case ConectionType.catOracleDirect, ConectionType.catSDE
                    Dim strWhere As String = ""
                    ' A named load keeps the current cache and adds to it, while an empty Name
                    ' replaces the cache, so a full load discards every earlier entry.
                    If Name <> "" Then
                        Dim sOwner As String = GetFirstWord(Name, ".", True)
                        strWhere = "AND owner = '" & Replace(sOwner, "'", "''") & "'"
                    Else
                        mvarGeoDataSets = New GeoDatasets
                    End If
                    ' Extents come back through to_char as text, and all four go through
                    ' MiVal.
                    rsLayers = Execute("SELECT OWNER, LAYER_ID, TABLE_NAME, SPATIAL_COLUMN, EFLAGS, gsize1, xyunits, falsex, falsey, to_char(minx) as minx, to_char(miny) as miny, to_char(maxx) as maxx, to_char(maxy) as maxy  FROM sde.LAYERS l, sde.SPATIAL_REFERENCES r WHERE(l.srid = r.srid) " & strWhere)
                    Do While rsLayers.Read
                        Dim strLayer As String = ""
                        Dim DataSet As GeoDataSet
                        Dim rect As Rectangle
                        Dim TbDesc As TableDesc
                        ' EFLAGS is compared as text against the listed integer values under
                        ' Option Strict Off; a value outside them leaves strLayer empty, and the
                        ' name then ends with a dot.
                        Select Case rsLayers("EFlags").ToString
                            Case 268697602
                                strLayer = "MULTIPOINTS"
                                shapeType = ShapeTypeConstants.moShapeTypeMultipoint
                            Case 268697616, 269746192
                                strLayer = "POLYGONS"
                                shapeType = ShapeTypeConstants.moShapeTypePolygon
                            Case 268697612
                                strLayer = "LINES"
                                shapeType = ShapeTypeConstants.moShapeTypeLine
                        End Select
                        DataSet = New GeoDataSet
                        ' Example: owner " cat ", table parcelas, column shape and a polygon flag
                        ' give CAT.PARCELAS.SHAPE.POLYGONS.
                        DataSet.Name = UCase(Trim(rsLayers("Owner"))) & "." & UCase(Trim(rsLayers("Table_Name"))) & "." & UCase(Trim(rsLayers("Spatial_Column"))) & "." & strLayer
                        DataSet.Owner = rsLayers("Owner")
                        DataSet.LayerId = rsLayers("Layer_Id")
                        DataSet.TablaName = rsLayers("Table_Name")
                        DataSet.ShapeType = shapeType
                        DataSet.Gsize1 = rsLayers("Gsize1")
                        DataSet.XYUnits = rsLayers("XYUnits")
                        DataSet.FalseX = rsLayers("FalseX")
                        DataSet.FalseY = rsLayers("FalseY")
                        rect = New Rectangle
                        rect.Bottom = MiVal(rsLayers("miny"))
                        rect.Top = MiVal(rsLayers("maxy"))
                        rect.Left = MiVal(rsLayers("minx"))
                        rect.Right = MiVal(rsLayers("maxx"))
                        DataSet.Extent = rect
                        DataSet.Connection = Me
                        DataSet.TipoConexion = mvarTipoConexion
                        TbDesc = New TableDesc
                        ' The column description comes from a SELECT * on OWNER.TABLE_NAME, so
                        ' each layer costs one extra query.
                        TbDesc = DameTableDesc(rsLayers("Owner").ToString & "." & rsLayers("Table_Name").ToString)
                        DataSet.TableDesc = TbDesc
                        ' Each dataset stores the handle number as it is now; a later reconnect
                        ' does not update it.
                        DataSet.Rem_conexion = mvarRem_conexion
                        mvarGeoDataSets.Add(DataSet)
                    Loop
                    rsLayers.Dispose()
                Case ConectionType.CatShapefile
                    'recolectar informacion sobre layers
                    mvarFShape = New ficheroShapes
                    mvarFShape.NombreFicheroShapes = mvarDatabase & "\" & Name & ".SHP"
                    mvarFShape.NombreFicheroIndex = mvarDatabase & "\" & Name & ".SHX"
                    Dim ConIndice As Boolean = False
                    Dim bfichero As Boolean
                    ' Both .SBN and .SBX must exist for the spatial index to be used; with only
                    ' the .SBN present the index is ignored.
                    If My.Computer.FileSystem.FileExists _
                    (mvarDatabase & "\" & Name & ".SBN") _
                    And My.Computer.FileSystem.FileExists _
                    (mvarDatabase & "\" & Name & ".SBX") Then
                        mvarFShape.NombreFicheroSBN = mvarDatabase & "\" & Name & ".SBN"
                        mvarFShape.NombreFicheroSBX = mvarDatabase & "\" & Name & ".SBX"
                        ConIndice = True
                    End If
                    mvarFDbf = New FicheroDBASE
                    mvarFDbf.NombreFichero = mvarDatabase & "\" & Name & ".DBF"
                    ' A spatial index forces read-only opening; otherwise a read-only attribute on
                    ' the DBF, SHP or SHX does. Each single-line If checks the next file only
                    ' while bfichero is still False.
                    bfichero = ConIndice
                    If Not bfichero Then If (My.Computer.FileSystem.GetFileInfo _
                   (mvarFDbf.NombreFichero).Attributes And FileAttributes.ReadOnly) _
                     > 0 Then bfichero = True
                    If Not bfichero Then If (My.Computer.FileSystem.GetFileInfo _
                    (mvarFShape.NombreFicheroShapes).Attributes And _
              FileAttributes.ReadOnly) > 0 Then bfichero = True
                    If Not bfichero Then If (My.Computer.FileSystem.GetFileInfo _
                    (mvarFShape.NombreFicheroIndex).Attributes And _
              FileAttributes.ReadOnly) > 0 Then bfichero = True
                    If bfichero Then
                        mvarFShape.AbrirFicheroLectura()
                        mvarFDbf.AbrirFicheroLectura()
                    Else
                        ' Append mode is tried first; if either open throws, both files are
                        ' reopened for reading.
                        Try
                            mvarFShape.AbrirFicheroAppend()
                            mvarFDbf.AbrirFicheroAppend()
                        Catch ex As Exception
                            mvarFShape.AbrirFicheroLectura()
                            mvarFDbf.AbrirFicheroLectura()
                        End Try

                    End If
                    Dim DataSet As GeoDataSet
                    DataSet = New GeoDataSet
                    DataSet = New GeoDataSet
                    DataSet.Name = Name
                    DataSet.TablaName = DataSet.Name
                    DataSet.Connection = Me
                    DataSet.TipoConexion = mvarTipoConexion
                    ' ShapeType is read from the opened SHP, so the files must be opened before
                    ' this point.
                    DataSet.ShapeType = mvarFShape.TipoShape
                    DataSet.ConnShape = mvarFShape
                    DataSet.connDBF = mvarFDbf
                    Dim TbDesc As TableDesc
                    TbDesc = New TableDesc
                    ' DameTableDescShape reads the field list of mvarFDbf, so this call must
                    ' follow the DBF open above.
                    TbDesc = DameTableDescShape(mvarDatabase & "\" & Name)
                    DataSet.TableDesc = TbDesc
                    mvarGeoDataSets.Add(DataSet)
                Case ConectionType.CatSDO
                    ' rsLayers is passed ByRef so this method's variable refers to the reader
                    ' rellenaSDO opens, which the catch below disposes.
                    If mvarGeoDataSets.Count = 0 Then Call rellenaSDO(Name, rsLayers)
            End Select
        Catch ex As Exception
            If Not rsLayers Is Nothing Then rsLayers.Dispose()
            ShowError("RellenaGeoDataSets", ex, True)
        End Try
    End Sub
    ''' <summary>
    ''' Loads every SDO-indexed layer of the owner in Name from the spatial index metadata, one
    ''' GeoDataSet per index, named OWNER.LAYER.GEOM.SUFFIX with the root MBR as extent. An error is
    ''' shown and stops the loop, and datasets added before it stay in the cache. It returns no
    ''' value.
    ''' </summary>
    Private Function rellenaSDO(Name As String, ByRef rsLayers As OracleDataReader)
        Dim shapeType As ShapeTypeConstants
        Try
            Dim DataSet As New GeoDataSet
            DataSet.Connection = Me
            DataSet.Name = Name
            DataSet.TipoConexion = mvarTipoConexion

            Dim strsql As String = ""

            'separar owner
            Dim Owner As String = GetFirstWord(Name, ".", True)

            'ojo que Layer.owner = sdo_index_owner
            rsLayers = Execute("select sdo_index_owner owner, substr(sdo_index_name, 4, length(sdo_index_name) - 3) layer, sdo_layer_gtype tipo, sdo_root_mbr sdo from mdsys.all_sdo_index_metadata where sdo_index_owner = '" & Replace(Owner, "'", "''") & "' and (sdo_index_partition = 'SDC_" & Delegacion.ToString("00") & "' OR SDO_PARTITIONED IS NULL OR SDO_PARTITIONED =0)")

            Do While rsLayers.Read
                Dim strLayer As String = ""
                'obtenemos el objeto metadato
                Select Case rsLayers("tipo").ToString
                    Case "MULTIPOINT"
                        strLayer = "MULTIPOINTS"
                        shapeType = ShapeTypeConstants.moShapeTypeMultipoint
                    Case "MULTIPOLYGON"
                        strLayer = "POLYGONS"
                        shapeType = ShapeTypeConstants.moShapeTypePolygon
                    Case "MULTILINE"
                        strLayer = "LINES"
                        shapeType = ShapeTypeConstants.moShapeTypeLine
                End Select
                DataSet = New GeoDataSet
                DataSet.Name = UCase(Trim(rsLayers("owner"))) & "." & UCase(Trim(rsLayers("layer"))) & ".GEOM." & strLayer
                DataSet.Owner = rsLayers("owner")
                DataSet.TablaName = rsLayers("layer")
                DataSet.ShapeType = shapeType

                Dim rect As New Rectangle
                Dim sdogeom As SdoGeometry
                sdogeom = rsLayers("sdo")
                If Not sdogeom.Ordinates Is Nothing Then
                    rect.Bottom = sdogeom.Ordinates(1)
                    rect.Top = sdogeom.Ordinates(3)
                    rect.Left = sdogeom.Ordinates(0)
                    rect.Right = sdogeom.Ordinates(2)
                End If

                DataSet.Extent = rect
                DataSet.Connection = Me
                DataSet.TipoConexion = mvarTipoConexion


                mvarGeoDataSets.Add(DataSet)
            Loop
            rsLayers.Dispose()

        Catch ex As Exception
            ShowError("rellenaSDO", ex, True)
        End Try
    End Function
    ''' <summary>
    ''' Builds a TableDesc from the field list of the already-open mvarFDbf. dBASE N with decimals
    ''' maps to double, N without decimals to long, F to double, C to string, D to date and L to
    ''' boolean. Any error returns Nothing.
    ''' </summary>
    Private Function DameTableDescShape(ByVal NombreFichero As String) As TableDesc
        Try
            Dim Campo As dBASEField
            Dim TbDesc As New TableDesc
            TbDesc.FieldCount = mvarFDbf.Fields.Count
            Dim i As Integer = 0
            For Each Campo In mvarFDbf.Fields
                TbDesc.FieldName(i) = Campo.FieldName
                Select Case UCase(Campo.FieldType)
                    Case "N"
                        If Campo.FieldDec > 0 Then
                            TbDesc.FieldType(i) = FieldTypeConstants.moDouble
                        Else
                            TbDesc.FieldType(i) = FieldTypeConstants.moLong
                        End If
                    Case "F"
                        TbDesc.FieldType(i) = FieldTypeConstants.moDouble
                    Case "C"
                        TbDesc.FieldType(i) = FieldTypeConstants.moString
                    Case "D"
                        TbDesc.FieldType(i) = FieldTypeConstants.moDate
                    Case "L"
                        TbDesc.FieldType(i) = FieldTypeConstants.moBoolean
                    ' Other types show a notice, but the field still gets its name, length and
                    ' precision with the default type.
                    Case Else
                        MessageBox.Show("NO PROGRAMADO")
                End Select
                TbDesc.FieldLength(i) = Campo.Fieldlen
                ' "0" is concatenated with the decimal count, e.g. 2 decimals give "02", which
                ' Option Strict Off converts back to 2.
                TbDesc.FieldPrecision(i) = 0 & Campo.FieldDec
                i = i + 1
            Next

            DameTableDescShape = TbDesc
        Catch ex As Exception
            DameTableDescShape = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Describes an Oracle table's columns by opening SELECT * and reading the reader's schema
    ''' table. Columns of type CatObjects.SdoGeometry and the NINTERNO column are left out. Any
    ''' failure, including Execute returning Nothing, ends in the catch and returns Nothing.
    ''' </summary>
    Private Function DameTableDesc(ByVal NombreTabla As String) As TableDesc
        Try
            Dim Res As Object
            Res = Execute("SELECT * FROM " & NombreTabla)
            Dim dtCampos As System.Data.DataTable
            dtCampos = Res.GetSchemaTable
            ' The schema table is a separate DataTable, so the reader can be disposed before the
            ' rows are walked.
            Res.dispose()
            Dim TbDesc As New TableDesc
            'el recuento excluye la columna geometry y NINTERNO, igual que el bucle
            Dim nCampos As Integer = 0
            For Each fila As DataRow In dtCampos.Rows
                If (UCase(fila("datatype").ToString) <> "CATOBJECTS.SDOGEOMETRY" And UCase(fila("columnname").ToString) <> "NINTERNO") Then nCampos = nCampos + 1
            Next
            ' The count is fixed before the loop, so it must equal the number of columns the
            ' loop keeps.
            TbDesc.FieldCount = nCampos

            Dim i As Integer = 0

            For Each row As DataRow In dtCampos.Rows
                'verificamos que no sea un geometry y que no sea ninterno
                If (UCase(row("datatype").ToString) <> "CATOBJECTS.SDOGEOMETRY" And UCase(row("columnname").ToString) <> "NINTERNO") Then
                    TbDesc.FieldName(i) = row("columnname").ToString
                    Select Case UCase(row("datatype").ToString)
                        ' Integer and decimal columns all become long, so a NUMBER with decimals
                        ' keeps its scale only in FieldScale.
                        Case "SYSTEM.INT64", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.DECIMAL"
                            TbDesc.FieldType(i) = FieldTypeConstants.moLong
                        Case "SYSTEM.STRING"
                            TbDesc.FieldType(i) = FieldTypeConstants.moString
                        Case "SYSTEM.DOUBLE", "SYSTEM.SINGLE"
                            TbDesc.FieldType(i) = FieldTypeConstants.moDouble
                        Case "SYSTEM.DATETIME"
                            TbDesc.FieldType(i) = FieldTypeConstants.moDate
                        Case Else
                            MessageBox.Show("NO PROGRAMADO")
                    End Select
                    TbDesc.FieldLength(i) = row("columnsize")
                    ' Prefixing "0" turns a DBNull precision or scale into "0", and e.g. precision
                    ' 10 into "010", which converts back to 10.
                    TbDesc.FieldPrecision(i) = 0 & row("numericprecision")
                    TbDesc.FieldScale(i) = 0 & row("numericscale")

                    i = i + 1
                End If
            Next
            DameTableDesc = TbDesc
        Catch ex As Exception
            DameTableDesc = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only drops the layer cache. It does not close mvarConexion or free the SDE handle, which
    ''' Disconnect does; afterwards GeoDatasets returns Nothing.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
        mvarGeoDataSets = Nothing
    End Sub
    ''' <summary>
    ''' Creates the SDE handle in mvarRem_conexion and sets the delegation and profile context on
    ''' it. It first makes the client libraries reachable on the process PATH, then tries the
    ''' connection up to three times and runs F_Cambia_Contexto through an SDE stream. When creation
    ''' or the context call fails, the handle is freed and zeroed.
    ''' </summary>
    Private Sub ConectarSDE(ByVal dataBase As String, ByVal servidor As String, ByVal Usuario As String, ByVal Password As String, ByVal instancia As String)
        Try
            'almacenar la conexión
            Dim sPATH As String = System.Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)
            ' When no PATH entry contains the vendor folder name, the matching folder under Common
            ' Program Files is appended for this process only. If that folder is missing, the
            ' method shows an error and exits with the handle unchanged.
            If InStr(sPATH, "ESRI", CompareMethod.Binary) = 0 Then
                Dim Ruta As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) & "\ESRI"

                If Not Directory.Exists(Ruta) Then
                    MessageBox.Show("No se encuentran las DLLs de la API de SDE en el equipo, y por tanto no se puede conectar." & Environment.NewLine & "Para utilizar un paquete de conexión de tipo API de SDE, es necesario tener instalado el cliente de SDE en el equipo." & Environment.NewLine & "Como último recurso, se pueden poner las DLLs en el directorio:" & Environment.NewLine & Ruta, "No se encuentra el fichero sde91.dll", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                Else
                    sPATH &= ";" & Ruta
                    System.Environment.SetEnvironmentVariable("PATH", sPATH, EnvironmentVariableTarget.Process)
                End If
            End If

            Dim err As SE_ERROR
            Dim res As Integer
            'Establece la conexión con SDE
            Dim rem_stream As Integer
            Dim intnumero As Integer = 0
            ' Each attempt frees any handle left by the previous one, and a nonzero result waits
            ' 500 ms before the next try. For example, failures on the first two attempts and
            ' success on the third leave res at 0 with intnumero at 3.
            Do

                intnumero += 1
                If mvarRem_conexion <> 0 Then
                    SE_connection_free(mvarRem_conexion)
                End If
                Try
                    res = SE_connection_create(servidor, instancia,
                    dataBase, Usuario, Password, err, mvarRem_conexion)
                Catch ex As Exception
                    ' An exception from the API call shows its text and exits at once without
                    ' further attempts.
                    MessageBox.Show("El acceso a SDE ha fallado. Error:" & Environment.NewLine & ex.ToString())
                    Exit Sub

                End Try
                If res Then
                    Threading.Thread.Sleep(500)
                End If
            Loop While res <> 0 And intnumero < 3
            If res Then
                ShowError("SE_connection_create - Conexion.Conectar.SE_connection_create", Nothing, False)
                If Not mvarRem_conexion = 0 Then SE_connection_free(mvarRem_conexion)
                ' Assigning Nothing to the Integer handle stores 0, which Connect reads as
                ' failure.
                mvarRem_conexion = Nothing
            Else

                Try
                    ' rem_conexion is the read-only property over the handle just created.
                    res = SE_stream_create(rem_conexion, rem_stream)
                    If res = 0 Then
                        ' The profile is embedded as a literal with its quotes doubled,
                        ' because this stream call takes no bound parameters. A failure of
                        ' this context call frees the SDE handle.
                        res = SE_stream_prepare_sql(rem_stream, "SELECT PKG_gestion_VPD.F_Cambia_Contexto (" & Delegacion & ",'" & Replace(AutPerfil, "'", "''") & "') AS RESUL FROM DUAL")
                        If res = 0 Then
                            res = SE_stream_execute(rem_stream)
                        End If
                        SE_stream_free(rem_stream)
                    End If
                Catch ex As Exception
                    res = -1

                End Try
                If res <> 0 Then
                    ShowError("Conexion.Conectar.F_Cambia_Contexto", Nothing, False)
                    SE_connection_free(mvarRem_conexion)
                    mvarRem_conexion = 0
                End If

            End If

        Catch ex As Exception
            ShowError("Conexion.Conectar", ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Opens a transaction through the SDE API for SDE, or through BeginTransaction on the held
    ''' connection for SDO, allowing only one open SDO transaction at a time. Shapefile connections
    ''' accept the call and do nothing, and every other type, catOracleDirect included, throws.
    ''' </summary>
    Public Sub StartTransaction()
        mvarConTransacciones = True
        Dim err As SE_ERROR
        Dim res As Integer
        If mvarTipoConexion = ConectionType.catSDE Then 'Conexiones SDE
            res = SE_connection_start_transaction(rem_conexion)
            ' A nonzero result becomes an exception carrying the first SDE error message.
            If res Then
                SE_connection_get_ext_error(rem_conexion, err)
                Throw New Exception("Error al ejecutar SE_connection_start_transaction: " & err.err_msg1)

            End If
        ElseIf mvarTipoConexion = ConectionType.CatSDO Then
            If Not mvarTransaction Is Nothing Then
                Throw New Exception("Ya hay una transacción activa, y no se pueden crear nuevas")
            End If
            mvarTransaction = mvarConexion.BeginTransaction
        ElseIf mvarTipoConexion = ConectionType.CatShapefile Then

        Else
            Throw New Exception("No se pueden realizar transacciones con este tipo de conexión")
        End If
    End Sub
    ''' <summary>
    ''' Commits only when StartTransaction set the flag. A failed SDE commit throws with the flag
    ''' still set, so a rollback can follow. The SDO transaction is committed, disposed and cleared
    ''' so StartTransaction can open another.
    ''' </summary>
    Public Sub CommitTransaction()
        Dim err As SE_ERROR
        Dim res As Integer
        If mvarConTransacciones Then
            If mvarTipoConexion = ConectionType.catSDE Then
                res = SE_connection_commit_transaction(rem_conexion)
                If res Then
                    SE_connection_get_ext_error(rem_conexion, err)
                    Throw New Exception("Error al ejecutar SE_connection_commit_transaction: " & err.err_msg1)
                Else
                    mvarConTransacciones = False
                End If
            ElseIf mvarTipoConexion = ConectionType.CatSDO Then
                mvarTransaction.Commit()
                mvarTransaction.dispose()
                mvarTransaction = Nothing
                mvarConTransacciones = False
            ElseIf mvarTipoConexion = ConectionType.CatShapefile Then
            Else
                MessageBox.Show("No se ueden realizar transacciones con este tipo de conexión", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rolls back for SDE and SDO. There is no shapefile branch here, so a shapefile connection
    ''' with the flag set gets the warning dialog and keeps the flag.
    ''' </summary>
    Public Sub RollbackTransaction()
        Dim err As SE_ERROR
        Dim res As Integer
        If mvarConTransacciones Then
            If mvarTipoConexion = ConectionType.catSDE Then
                res = SE_connection_rollback_transaction(rem_conexion)
                If res Then
                    SE_connection_get_ext_error(rem_conexion, err)
                    ' The throw skips clearing the flag, so after a failed SDE rollback it stays
                    ' True.
                    Throw New Exception("Error al ejecutar SE_connection_rollback_transaction: " & err.err_msg1)
                End If
                mvarConTransacciones = False
            ElseIf mvarTipoConexion = ConectionType.CatSDO Then
                If Not mvarTransaction Is Nothing Then
                    mvarTransaction.Rollback()
                    mvarTransaction.dispose()
                    mvarTransaction = Nothing
                End If
                mvarConTransacciones = False
            Else
                MessageBox.Show("No se ueden realizar transacciones con este tipo de conexión", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Casts the held connection to OracleConnection, so this works only for Oracle-based types.
    ''' GetSchema without arguments returns the provider's list of metadata collections.
    ''' </summary>
    Public Function OpenSchema() As DataTable
        Dim con As OracleConnection = mvarConexion
        Return con.GetSchema()
    End Function

    ''' <summary>
    ''' Runs Pkg_gestion_Vpd.activa_ver_todo on the held connection, only for SDO connections;
    ''' errors are shown and not rethrown.
    ''' </summary>
    Public Sub ActivaVerTodo()
        Try
            If mvarTipoConexion = ConectionType.CatSDO Then
                Dim strs As String = "call Pkg_gestion_Vpd.activa_ver_todo()"
                Dim cmd As ComandoOracle = New ComandoOracle(strs, mvarConexion)
                cmd.executeCommand()
                cmd.Dispose()
            End If
        Catch ex As Exception
            ShowError("ActivaVerTodo", ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Runs desactiva_ver_todo, the counterpart of ActivaVerTodo, under the same SDO-only rule and
    ''' error handling.
    ''' </summary>
    Public Sub DesactivaVerTodo()
        Try
            If mvarTipoConexion = ConectionType.CatSDO Then
                Dim strs As String = "call Pkg_gestion_Vpd.desactiva_ver_todo()"
                Dim cmd As ComandoOracle = New ComandoOracle(strs, mvarConexion)
                cmd.executeCommand()
                cmd.Dispose()
            End If
        Catch ex As Exception
            ShowError("DesactivaVerTodo", ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the session context to the given delegation with the current AutPerfil, using the
    ''' same bound-parameter call that ConectaOracle makes on connect. The parameter hides the
    ''' Delegacion field, so the field, and with it the SDC_ partition used by the SDO queries,
    ''' keeps its old value. Zero is refused with a warning.
    ''' </summary>
    Public Sub CambiaContexto(ByVal Delegacion As Integer)
        Try
            If Delegacion = 0 Then
                MessageBox.Show("Ya no se puede poner el contexto a 0. Se anula la llamada a CambiaContexto", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            Dim strs As String = "SELECT PKG_gestion_VPD.F_Cambia_Contexto (:DELEGACION,:PERFIL) AS RESUL FROM DUAL"
            Dim cmd As ComandoOracle = New ComandoOracle(strs, mvarConexion)
            cmd.Parameters.Add(cmd.createParameter("DELEGACION", OracleDbType.Decimal, ParameterDirection.Input, 10, Delegacion), "", "")
            cmd.Parameters.Add(cmd.createParameter("PERFIL", OracleDbType.Varchar2, ParameterDirection.Input, 30, AutPerfil), "", "")
            ' Errors go to ShowError and are not rethrown; the connection stays open either way.
            cmd.executeCommand()
            cmd.Dispose()
        Catch ex As Exception
            ShowError("CambiaContexto", ex, False)
        End Try
    End Sub
End Class
