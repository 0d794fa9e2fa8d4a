Imports CatObjects.declaresSDE
Imports System.Linq
Imports System.Windows.Forms
Imports Oracle.DataAccess.Client

''' <summary>
''' Recordset que permite navegar a modo de cursor por los datos obtenidos en una
''' Búsqueda de Features. También permitirá insertar, modificar y borrar datos y shapes.
''' </summary>
Public Class RecSetDirect
    Inherits RecordSet
    Implements System.Collections.IEnumerable   'Necesaro para poder usar For Each
    Implements IDisposable

    ''' <summary>
    ''' Set only by SearchExpression and SearchShape from the GeoDataSet. AddNew, Edit and Delete
    ''' take their Connection and their optional objTransaction from it.
    ''' </summary>
    Dim mvarConexion As CatObjects.DataConnection
    ''' <summary>
    ''' Filled on first use by the TableDesc property from mvarGeoDataset. AddNew and Edit walk its
    ''' columns to build their INSERT and UPDATE text.
    ''' </summary>
    Dim mvarTableDesc As CatObjects.TableDesc
    ''' <summary>
    ''' Forward-only cursor over the current query. Every positioning method closes and disposes the
    ''' previous reader before replacing it. The Finally block of MoveNext sets it to Nothing once
    ''' the end is reached.
    ''' </summary>
    Dim mvarRsReader As OracleDataReader

    ''' <summary>
    ''' Read by ShapeCumpleCondicion. It decides whether a row that already passed the rectangular
    ''' database filter is kept or skipped in memory.
    ''' </summary>
    Dim mvarMetodoBusqueda As CatObjects.SearchMethodConstants
    Dim mvarGeoDataset As CatObjects.GeoDataSet
    Dim mvarFields As Fields
    ''' <summary>
    ''' Current search geometry: a Rectangle, a Point, a Multipolygon or any object with an Extent.
    ''' When CompruebaMultiPoligono splits a multipolygon, it holds only the polygon being searched
    ''' in the current pass.
    ''' </summary>
    Dim mvarShapeBusqueda As Object
    ''' <summary>
    ''' Prepared intersection helper handed to GeomShapeLib.ShapeOverlapOptimizado for the current
    ''' search polygon. It is reset to Nothing whenever the search moves on to the next polygon of a
    ''' split multipolygon.
    ''' </summary>
    Dim mvarPolIntersec As PolIntersec
    ''' <summary>
    ''' The where text and, below, the parameter array of the last search are kept so that MoveFirst
    ''' can run the same search again.
    ''' </summary>
    Dim mvarWhere As String
    Dim mvarMatParametros() As String 'Filtro padre de la topologia

    Dim mvarCmd As OracleCommand
    ''' <summary>
    ''' Extra tables appended with commas to the FROM clause. When this is set, MoveNext fills
    ''' fields through the branch that removes the leading qualifier from each field name.
    ''' </summary>
    Dim mvarFilterTables As Strings

    'Varables que indican que posición está activa en el Recordset
    Dim mvarEOF As Boolean

    ''' <summary>
    ''' Set to True only by the command-based constructor and exposed through the SoloLectura
    ''' property.
    ''' </summary>
    Dim mvarSoloLectura As Boolean

    'Variables que ontienen la posición activa de datos (Mover estas variables--> MoveNext()
    'Almacena el shape activo
    Dim mvarShape As Object
    ''' <summary>
    ''' One-based position of the POINTS column, where 0 means not looked up yet. This is why
    ''' GetBytes is called with mvarnBLOB - 1. The other two ordinals below are zero-based.
    ''' </summary>
    Dim mvarnBLOB As Integer
    Dim mvarnNUMOFPTS As Integer
    Dim mvarnENTITY As Integer
    ''' <summary>
    ''' Reusable byte buffer for the POINTS blob, starting at 1001 bytes. DecodificaShape enlarges
    ''' it whenever a read fills it completely.
    ''' </summary>
    Dim mvarBytes(1000) As Byte
    'Variables para obtener los valores decodificados del Shape
    Dim NumPartes As Integer
    ''' <summary>
    ''' Decoded geometry of the current row, shared between DecodificaShape, LeePuntosBLOBXY,
    ''' ShapeCumpleCondicion and MoveNext. Partes holds the first point index of each part. X and Y
    ''' are enlarged when a row has more points than they can hold.
    ''' </summary>
    Dim NumPuntos As Integer
    Dim Partes(5) As Integer
    Dim X(100) As Double
    Dim Y(100) As Double
    Dim Entity As Integer
    ''' <summary>
    ''' Chosen from Entity after each decode. MoveNext uses it to decide whether to build a Point, a
    ''' Line or a Polygon.
    ''' </summary>
    Dim TipoShape As TiposObjetos
    'Booleana para gestionar la modificicación/inserción del recordset
    Dim estamosEnAddNew As Boolean
    ''' <summary>
    ''' estamosEnAddNew and estamosEnUpdate are mutually exclusive. AddNew and Edit refuse to start
    ''' while either one is set. Update clears them when it succeeds or fails, and CancelUpdate
    ''' clears them directly.
    ''' </summary>
    Dim estamosEnUpdate As Boolean
    ''' <summary>
    ''' Declared As Object, so they are used late-bound. Each command is built on its first use and
    ''' then reused, so its SQL reflects the table description at that moment.
    ''' </summary>
    Dim mvarComandoInsertar As Object
    Dim mvarComandoModificar As Object
    Dim mvarComandoBorrar As Object

    ''' <summary>
    ''' Polygons of a split multipolygon that are still to be searched. CompruebaEOFMultiPoligono
    ''' takes one off the queue each time the current pass runs out of rows.
    ''' </summary>
    Dim mvarListaShapesFuturas As Queue(Of Polygon)
    ''' <summary>
    ''' Polygons already searched, together with their intersection helpers. ShapeCumpleCondicion
    ''' uses them to drop features that an earlier pass has already returned.
    ''' </summary>
    Dim mvarListaShapesPasadas As List(Of ParejaPolygon)

    ''' <summary>
    ''' Pairs an already searched polygon with its lazily built PolIntersec.
    ''' </summary>
    Private Structure ParejaPolygon
        Dim Shape As Polygon
        Dim PolIntersec As PolIntersec
    End Structure

    ''' <summary>
    ''' Produces an empty recordset at EOF that uses extent overlap. A search method has to be
    ''' called before it holds any rows.
    ''' </summary>
    Friend Sub New()
        Try
            mvarEOF = True
            'Por defecto definimos el Método de búsqueda extensión.
            mvarMetodoBusqueda = SearchMethodConstants.moExtentOverlap
            mvarFields = New Fields
        Catch ex As Exception
            ShowError("RecordSet.New", Nothing, False)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates with no search shape, so no SDO_FILTER is appended and every row of the command is
    ''' kept.
    ''' </summary>
    Sub New(ByVal Comando As ComandoOracle)
        Me.New(Nothing, SearchMethodConstants.moExtentOverlap, Comando)
    End Sub

    ''' <summary>
    ''' Inicia un recordset y obtiene un cursor ejecutando el comando dado, filtrado
    ''' opcionalmente por la extensión del shape de búsqueda.
    ''' </summary>
    ''' <param name="shapeBusqueda"></param>
    ''' <param name="metodoBusqueda"></param>
    ''' <param name="Comando"></param>
    ''' <remarks></remarks>
    Sub New(ByVal shapeBusqueda As Object, ByVal metodoBusqueda As CatObjects.SearchMethodConstants, ByVal Comando As ComandoOracle)
        ' Builds a read-only recordset on a copy of the given command. If a search shape is given,
        ' the copy is narrowed with a spatial window, and then the first row is read.
        Dim dt As System.Data.DataTable
        Dim mvarField As Field
        Try
            mvarEOF = True
            mvarMetodoBusqueda = metodoBusqueda
            mvarFields = New Fields
            mvarSoloLectura = True
            mvarShapeBusqueda = shapeBusqueda
            mvarGeoDataset = New GeoDataSet
            ' Marking the dataset as CatSDO makes DecodificaShape read geometry from the GEOM
            ' column through decodificaShapeSDO.
            mvarGeoDataset.TipoConexion = ConectionType.CatSDO
            ' Must run before the window is computed, because it may replace mvarShapeBusqueda
            ' with the first polygon of a multipolygon. The window then covers only that polygon.
            CompruebaMultiPoligono()
            ' The command is copied into a new OracleCommand so that this recordset owns its own
            ' parameter list. It can then append the window parameters and have MoveFirst rebind
            ' them later.
            mvarCmd = New OracleCommand
            mvarCmd.Connection = Comando.Connection
            mvarCmd.CommandType = Comando.CommandType
            mvarCmd.CommandText = Comando.CommandText
            For Each Parametro As ParametroOracle In Comando.Parameters
                Dim NewParameter As New OracleParameter
                NewParameter.ParameterName = Parametro.ParameterName
                NewParameter.OracleDbType = Parametro.OracleDBType
                NewParameter.Value = Parametro.Value
                NewParameter.Direction = Parametro.Direction
                ' A UDT type name is only meaningful for object and array parameters, so it is
                ' copied only for those.
                If Parametro.OracleDBType = OracleDbType.Object Or Parametro.OracleDBType = OracleDbType.Array Then
                    NewParameter.UdtTypeName = Parametro.UdtTypeName
                End If
                ' Size is copied only when it is positive; otherwise the driver's default size is
                ' kept.
                If Parametro.Size > 0 Then NewParameter.Size = Parametro.Size
                mvarCmd.Parameters.Add(NewParameter)
            Next
            ' A point becomes a rectangle with no width or height. For example, the point (5,7)
            ' gives Left=Right=5 and Bottom=Top=7. Any other shape contributes its Extent.
            If Not mvarShapeBusqueda Is Nothing Then
                Dim mvarRect As Rectangle
                If TypeOf shapeBusqueda Is Rectangle Then
                    mvarRect = shapeBusqueda
                ElseIf TypeOf shapeBusqueda Is Point Then
                    mvarRect = New Rectangle
                    mvarRect.Bottom = shapeBusqueda.Y
                    mvarRect.Top = shapeBusqueda.Y
                    mvarRect.Left = shapeBusqueda.X
                    mvarRect.Right = shapeBusqueda.X
                Else
                    mvarRect = shapeBusqueda.Extent
                End If
                ' The filter is appended with AND, so the command text must already end in a WHERE
                ' clause. The window is a rectangle built from the four bound corner values.
                mvarCmd.CommandText = mvarCmd.CommandText & " AND SDO_FILTER(GEOM,  MDSYS.SDO_GEOMETRY (2003, NULL, SDO_POINT_TYPE(0, 0, 0), MDSYS.SDO_ELEM_INFO_ARRAY (1, 1003, 3), MDSYS.SDO_ORDINATE_ARRAY ( :p_MinX, :p_MinY, :p_MaxX, :p_MaxY )), 'QUERYTYPE=WINDOW') = 'TRUE'"
                ' MoveFirst later rebinds these four parameters by name to the box of the next
                ' search polygon.
                mvarCmd.Parameters.Add(New OracleParameter("p_MinX", OracleDbType.Double, mvarRect.Left, ParameterDirection.Input))
                mvarCmd.Parameters.Add(New OracleParameter("p_MinY", OracleDbType.Double, mvarRect.Bottom, ParameterDirection.Input))
                mvarCmd.Parameters.Add(New OracleParameter("p_MaxX", OracleDbType.Double, mvarRect.Right, ParameterDirection.Input))
                mvarCmd.Parameters.Add(New OracleParameter("p_MaxY", OracleDbType.Double, mvarRect.Top, ParameterDirection.Input))
            End If
            ' With no rows, the recordset starts at EOF. The schema is still read so that the
            ' field list is built either way.
            mvarRsReader = mvarCmd.ExecuteReader()

            If Not mvarRsReader.HasRows Then
                mvarEOF = True
            Else
                mvarEOF = False
            End If
            dt = mvarRsReader.GetSchemaTable

            ' truco para cargar los campos del recorset sin propiedades extendidas
            For I As Integer = 0 To dt.Rows.Count - 1
                Dim cadena As Object = dt.Rows(I).Item("ColumnName")
                ' Geometry and index columns are not exposed as fields. DecodificaShape reads
                ' ENTITY, NUMOFPTS and POINTS by position, and GEOM through the reader.
                If cadena = "GEOM" OrElse cadena = "POINTS" OrElse cadena = "NUMOFPTS" OrElse cadena = "EMINX" OrElse cadena = "EMINY" OrElse cadena = "EMAXX" OrElse cadena = "EMAXY" OrElse cadena = "ENTITY" Then
                    'Los valores geometricos no los metemos
                Else
                    mvarField = New Field
                    mvarField.Name = dt.Rows(I).Item("ColumnName")
                    Dim Tipo As Object
                    Dim Encontrado As Boolean
                    ' CLR types map as follows: Int16, Int32, Int64 and Decimal become moLong;
                    ' Double and Single become moDouble; String becomes moString; DateTime becomes
                    ' moDate. Any other type only raises a message box, and the field is still
                    ' added with its default Type.
                    Tipo = dt.Rows(I).Item("DataType").name
                    Encontrado = (Tipo = "Int16" OrElse Tipo = "Int32" OrElse Tipo = "Int64" OrElse Tipo = "Decimal")
                    If Encontrado Then
                        mvarField.Type = FieldTypeConstants.moLong
                    Else
                        Encontrado = (Tipo = "Double" OrElse Tipo = "Single")
                        If Encontrado Then
                            mvarField.Type = FieldTypeConstants.moDouble
                        Else
                            Encontrado = Tipo = "String"
                            If Encontrado Then
                                mvarField.Type = FieldTypeConstants.moString
                            Else
                                Encontrado = Tipo = "DateTime"
                                If Encontrado Then
                                    mvarField.Type = FieldTypeConstants.moDate
                                Else
                                    MessageBox.Show("Tipo no soportado" & dt.Rows(I).Item("DataType").name)
                                End If
                            End If
                        End If
                    End If
                    ' nvl turns a DBNull size or scale into 0.
                    mvarField.DefinedSize = nvl(dt.Rows(I).Item("ColumnSize"), 0)
                    mvarField.NumericScale = nvl(dt.Rows(I).Item("NumericScale"), 0)
                    mvarFields.Add(mvarField)
                End If
            Next
            ' FEATUREID and SHAPE are appended after all columns, so SHAPE is always the last
            ' field. MoveNext writes mvarFields(mvarFields.Count) on that assumption.
            mvarField = New Field
            mvarField.Name = "FEATUREID"
            mvarField.Type = FieldTypeConstants.moLong
            mvarField.DefinedSize = 20
            mvarFields.Add(mvarField)
            mvarField = New Field
            mvarField.Name = "SHAPE"
            mvarFields.Add(mvarField)
            ' Reads the first row so that field values are available as soon as the object is
            ' constructed.
            If Not mvarEOF Then MoveNext()
            ' If the first polygon of a split multipolygon yields no rows, this moves straight on
            ' to the next polygons.
            CompruebaEOFMultiPoligono()
        Catch ex As Exception
            ShowError("RecordSet.New(shape,metodo,comando)", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Cuando se encuentra que el EOF es true, entonces comprobamos si hay que tratar shapes adicionales por ser MultiPolígonos
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CompruebaEOFMultiPoligono()
        ' Each loop pass archives the current polygon, takes the next one from the queue and
        ' reruns the query through MoveFirst. The loop stops at the first polygon that yields a
        ' row or when the queue is empty. For example, with three queued polygons where the first
        ' is exhausted, the second finds nothing and the third has hits, the loop runs twice.
        If mvarEOF Then
            'Comprobamos si hay más poligonos del multipolígono
            If Not mvarListaShapesFuturas Is Nothing Then
                Do While mvarListaShapesFuturas.Count > 0 And mvarEOF
                    If mvarListaShapesPasadas Is Nothing Then
                        mvarListaShapesPasadas = New List(Of ParejaPolygon)
                    End If
                    ' The finished polygon and its helper are archived so that
                    ' ShapeCumpleCondicion can reject features of later passes that overlap it,
                    ' which would otherwise be returned twice.
                    Dim Pareja As New ParejaPolygon
                    Pareja.Shape = mvarShapeBusqueda
                    Pareja.PolIntersec = mvarPolIntersec
                    mvarListaShapesPasadas.Add(Pareja)
                    mvarShapeBusqueda = mvarListaShapesFuturas.Dequeue
                    ' The helper belonged to the previous polygon, so it is cleared for the new
                    ' one.
                    mvarPolIntersec = Nothing
                    MoveFirst()
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Comprueba si el shape de búsqeuda es un multiPolígono. En este caso, tratará los datos dividiendo el proceso en varios Polígonos.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CompruebaMultiPoligono()
        ' Compares the whole multipolygon's bounding-box area with the sum of its polygons' box
        ' areas. If the whole box is more than twice that sum, the search is split into one pass
        ' per polygon. For example, two 10×10 polygons in opposite corners of a 100×100 extent
        ' give 10000 > 2×200, so two passes are made. A single polygon can never trigger the
        ' split.
        Dim mvarShape As Polygon
        Dim shapeBusqueda As Multipolygon
        Dim AreaGlobales As Double = 0
        ' si la búsqueda es un multiPoligono se comprueba si hay diferencia suficiente como para hacerlo en varias fases
        If TypeOf mvarShapeBusqueda Is Multipolygon Then
            shapeBusqueda = mvarShapeBusqueda
            'Calculamos el área acumulada de cada uno de los shapes
            For Each mvarShape In shapeBusqueda.Polygons
                AreaGlobales = AreaGlobales + mvarShape.Extent.Width * mvarShape.Extent.Height
            Next
            'Multiplicamos el MBR global del shape
            Dim AreaMultiPoligono As Double = shapeBusqueda.Extent.Width * shapeBusqueda.Extent.Height
            'Si el área global del polígono es mucho más grande que el de los shapes, dividimos la consulta
            If AreaMultiPoligono > 2 * AreaGlobales Then
                mvarListaShapesFuturas = New Queue(Of Polygon)
                ' Polygons are indexed from 1. Polygons 2 onward are queued, and polygon 1 becomes
                ' the current search shape.
                For I = 2 To shapeBusqueda.Polygons.Count
                    mvarListaShapesFuturas.Enqueue(shapeBusqueda.Polygons(I))
                Next
                mvarShapeBusqueda = shapeBusqueda.Polygons(1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks the field up by name. Any exception, such as an unknown name, yields Nothing instead
    ''' of an error.
    ''' </summary>
    Default Public Overrides ReadOnly Property ValorCampo(ByVal Campo As String) As Object
        Get
            Try
                ValorCampo = mvarFields(Campo).Value
            Catch
                ValorCampo = Nothing
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property fields() As Fields
        Get
            ' Returns the live collection, so callers see the values written by each MoveNext.
            fields = mvarFields
        End Get
    End Property

    ''' <summary>
    ''' Begins an insert. It resets every field to an empty value and builds the parameterised
    ''' INSERT once. The field values are then filled by the caller and sent by Update.
    ''' </summary>
    Public Overrides Sub AddNew()
        ' prepara el RecordSet para Insertar un nuevo registro
        ' posteriormente se llamara al Update para confirmar los datos
        Dim miCampo As Field
        Try
            If estamosEnUpdate Then
                Throw New Exception("Ya hay una transación EDIT en curso")
            End If

            If estamosEnAddNew Then
                Throw New Exception("Ya hay una transación ADDNEW en curso")
            End If

            ' On a connection that is not CatSDO, it leaves silently without changing state. A
            ' later Update then throws because neither AddNew nor Edit was started.
            If mvarConexion.tipoConexion <> ConectionType.CatSDO Then Exit Sub

            estamosEnAddNew = True
            ' Dates and strings are reset to "", numbers to 0, and geometry and other types to
            ' Nothing.
            For Each miCampo In mvarFields
                Select Case miCampo.Type
                    Case FieldTypeConstants.moDate
                        miCampo.Value = ""
                    Case FieldTypeConstants.moDouble
                        miCampo.Value = 0
                    Case FieldTypeConstants.moLong
                        miCampo.Value = 0
                    Case FieldTypeConstants.moPoint, FieldTypeConstants.moLine, FieldTypeConstants.moPolygon, FieldTypeConstants.moPoints
                        miCampo.Value = Nothing
                    Case FieldTypeConstants.moString
                        miCampo.Value = ""
                    Case Else
                        miCampo.Value = Nothing
                End Select
            Next

            ' Built once and reused. Its parameters are named after the TableDesc columns, leaving
            ' out VPD, SHAPE, NINTERNO and FEATUREID, so NINTERNO is not supplied by this INSERT.
            If mvarComandoInsertar Is Nothing Then
                mvarComandoInsertar = New OracleCommand
                mvarComandoInsertar.Connection = mvarConexion.Connection
                mvarComandoInsertar.CommandType = CommandType.Text
                ' bucle para crear la consulta de inserción y asignar los valores a los parámetros
                Dim cadena As String = ""
                Dim cadena1 As String = ""
                ' For columns NOMBRE (string) and AREA (double), the loop produces "(NOMBRE,AREA,
                ' GEOM ) VALUES (:NOMBRE,:AREA, :GEOM )". The trailing comma of each list is
                ' absorbed because GEOM is always appended.
                For I = 0 To Me.TableDesc.FieldCount - 1
                    Dim mvarNombre As String = mvarTableDesc.FieldName(I)
                    If mvarNombre <> "VPD" And mvarNombre <> "SHAPE" And mvarNombre <> "NINTERNO" And mvarNombre <> "FEATUREID" Then
                        cadena1 = cadena1 & mvarNombre & ","
                        cadena = cadena & ":" & mvarNombre & ","
                        Dim TipoParametro As OracleDbType
                        Select Case mvarTableDesc.FieldType(I)
                            Case FieldTypeConstants.moDate
                                TipoParametro = OracleDbType.Date
                            Case FieldTypeConstants.moDouble
                                TipoParametro = OracleDbType.Double
                            Case FieldTypeConstants.moLong
                                TipoParametro = OracleDbType.Int32
                            Case FieldTypeConstants.moString
                                TipoParametro = OracleDbType.Varchar2
                            Case FieldTypeConstants.moPoint, FieldTypeConstants.moLine, FieldTypeConstants.moPolygon, FieldTypeConstants.moPoints
                                TipoParametro = OracleDbType.Object
                            Case Else
                                TipoParametro = OracleDbType.Varchar2
                        End Select
                        mvarComandoInsertar.Parameters.Add(mvarNombre, TipoParametro, ParameterDirection.Input)
                        ' Double parameters get a precision of 10.
                        If TipoParametro = OracleDbType.Double Then
                            mvarComandoInsertar.Parameters.Item(mvarNombre).Precision = 10
                        End If
                    End If
                Next
                mvarComandoInsertar.CommandText = "INSERT INTO " & mvarGeoDataset.Owner & "." & mvarGeoDataset.TablaName & " (" & cadena1 & " GEOM ) VALUES (" & cadena & " :GEOM )"
                ' The geometry goes in as an MDSYS.SDO_GEOMETRY user-defined type, whose value
                ' Update builds from the SHAPE field.
                Dim geom As OracleParameter = mvarComandoInsertar.CreateParameter()
                geom.ParameterName = "GEOM"
                geom.DbType = DbType.Object
                geom.UdtTypeName = "MDSYS.SDO_GEOMETRY"
                mvarComandoInsertar.Parameters.Add(geom)
            End If
        Catch ex As Exception
            ' If the failure happens after the flag was set, estamosEnAddNew stays True, so
            ' CancelUpdate is needed before AddNew or Edit can start again.
            Throw New Exception("RecSetDirect.AddNew: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Has no body, so the getter returns False and the setter ignores the value.
    ''' </summary>
    Public Overrides Property AutoFlush() As Boolean
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Only leaves edit mode. Values already written into the fields are kept.
    ''' </summary>
    Public Overrides Sub CancelUpdate()
        estamosEnAddNew = False
        estamosEnUpdate = False
    End Sub

    ''' <summary>
    ''' Reports the reader's RecordsAffected value. After MoveNext reaches the end the reader is
    ''' released, and this returns 0.
    ''' </summary>
    Public Overrides ReadOnly Property Count() As Integer
        Get
            If mvarRsReader Is Nothing Then
                Count = 0
            Else
                Count = mvarRsReader.RecordsAffected
            End If
        End Get
    End Property

    ''' <summary>
    ''' Deletes the row whose NINTERNO equals the current FEATUREID. It refuses while an AddNew or
    ''' Edit is pending. The cursor is not moved, so the fields still show the deleted row.
    ''' </summary>
    Public Overrides Sub Delete()
        '   deletes the active record
        Try
            If estamosEnAddNew Or estamosEnUpdate Then
                Throw New Exception("Cancelado DELETE debido a que se ha lanzado un Edit antes")
            End If
            If mvarComandoBorrar Is Nothing Then
                mvarComandoBorrar = New OracleCommand
                mvarComandoBorrar.Connection = mvarConexion.Connection
                mvarComandoBorrar.CommandType = CommandType.Text
                mvarComandoBorrar.Parameters.Add("NINTERNO", OracleDbType.Varchar2, ParameterDirection.Input)
                mvarComandoBorrar.CommandText = "DELETE FROM " & mvarGeoDataset.Owner & "." & mvarGeoDataset.TablaName & " Where NINTERNO = :NINTERNO"
            End If
            ' FEATUREID was filled from NINTERNO by MoveNext, so it identifies the current row.
            mvarComandoBorrar.Parameters.item("NINTERNO").Value = mvarFields.Item("FEATUREID").Value
            ' The connection's open transaction, if any, is joined so that the delete commits or
            ' rolls back with it.
            If Not mvarConexion.objTransaction Is Nothing Then
                mvarComandoBorrar.Transaction = mvarConexion.objTransaction
            End If
            mvarComandoBorrar.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Enters edit mode and builds the UPDATE command once. The new values are taken from the
    ''' fields by Update.
    ''' </summary>
    Public Overrides Sub Edit()
        ' starts editing a record
        Dim miCampo As Field
        Dim TipoParametro As OracleDbType
        Try
            If estamosEnUpdate Then
                Throw New Exception("Ya hay una transación EDIT en curso")
            End If

            If estamosEnAddNew Then
                Throw New Exception("Ya hay una transación ADDNEW en curso")
            End If

            ' The flag is set before the command is built, so a failure while building it leaves
            ' edit mode on until CancelUpdate is called.
            estamosEnUpdate = True

            If mvarComandoModificar Is Nothing Then
                mvarComandoModificar = New OracleCommand
                mvarComandoModificar.Connection = mvarConexion.Connection
                mvarComandoModificar.CommandType = CommandType.Text
                ' bucle para crear la consulta de modificación y asignar los valores a los parámetros
                Dim cadena As String = ""
                Dim cadena1 As String = ""
                For I = 0 To Me.TableDesc.FieldCount - 1
                    Dim mvarNombre As String = mvarTableDesc.FieldName(I)
                    ' Unlike AddNew, columns with an empty name are also skipped here.
                    If mvarNombre <> "VPD" And mvarNombre <> "FEATUREID" And mvarNombre <> "SHAPE" And mvarNombre <> "NINTERNO" And mvarNombre <> "" Then
                        cadena1 = cadena1 & mvarNombre & "=:" & mvarNombre & ","
                        Select Case mvarTableDesc.FieldType(I)
                            Case FieldTypeConstants.moDate
                                TipoParametro = OracleDbType.Date
                            Case FieldTypeConstants.moDouble
                                TipoParametro = OracleDbType.Double
                            Case FieldTypeConstants.moLong
                                TipoParametro = OracleDbType.Int32
                            Case FieldTypeConstants.moString
                                TipoParametro = OracleDbType.Varchar2
                            Case FieldTypeConstants.moPoint, FieldTypeConstants.moLine, FieldTypeConstants.moPolygon, FieldTypeConstants.moPoints
                                TipoParametro = OracleDbType.Object
                            Case Else
                                TipoParametro = OracleDbType.Varchar2
                        End Select
                        mvarComandoModificar.Parameters.Add(mvarNombre, TipoParametro, ParameterDirection.Input)
                        If TipoParametro = OracleDbType.Double Then
                            mvarComandoModificar.Parameters.item(mvarNombre).Precision = 10
                        End If
                    End If
                Next
                mvarComandoModificar.Parameters.Add("NINTERNO", OracleDbType.Varchar2, ParameterDirection.Input)
                ' Left drops the trailing comma of the SET list. For columns NOMBRE and AREA, the
                ' result is "SET NOMBRE=:NOMBRE,AREA=:AREA WHERE NINTERNO=:NINTERNO", with
                ' NINTERNO added as the last parameter.
                mvarComandoModificar.CommandText = "UPDATE " & mvarGeoDataset.Owner & "." & mvarGeoDataset.TablaName & " SET " & Left(cadena1, Len(cadena1) - 1) & " WHERE NINTERNO=:NINTERNO"
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Calls CompruebaEOFMultiPoligono before answering. A loop of the form Do While Not EOF …
    ''' MoveNext therefore moves on to the next polygon's rows as soon as the current pass runs out.
    ''' </summary>
    Public Overrides ReadOnly Property EOF() As Boolean
        Get
            CompruebaEOFMultiPoligono()
            EOF = mvarEOF
        End Get
    End Property

    ''' <summary>
    ''' Advances to the next row that passes ShapeCumpleCondicion. It builds the shape object from
    ''' the decoded arrays and copies column values into the fields. EOF is assumed until a row is
    ''' accepted.
    ''' </summary>
    Public Overrides Sub MoveNext()
        'moves to the next record and updates variables used in exploration mode.
        Dim miCampo As Field
        Dim bLeer As Boolean
        Dim mvarSaleEOF As Boolean

        Try
            mvarSaleEOF = False
            bLeer = False
            mvarEOF = True

            ' When Read fails, the reader is closed here, and the Finally block then sets it to
            ' Nothing.
            If mvarRsReader.Read() Then

                DecodificaShape()

                ' se busca el siguiente shape que cumpla la condición
                If Not mvarShapeBusqueda Is Nothing Then
                    ' Rejected rows are skipped one by one. Running out of rows while skipping
                    ' ends the loop with EOF still True.
                    While Not ShapeCumpleCondicion()
                        If Not mvarRsReader.Read() Then
                            mvarSaleEOF = True
                            If Not mvarRsReader.IsClosed Then mvarRsReader.Close()
                            mvarRsReader.Dispose()
                            Exit While
                        Else
                            DecodificaShape()
                        End If
                    End While
                End If

                If Not mvarSaleEOF Then

                    mvarEOF = False
                    ' A point takes only the first decoded coordinate. Lines and polygons are
                    ' built from the shared part and coordinate arrays. Any other TipoShape leaves
                    ' mvarShape as it was for the previous row.
                    Select Case TipoShape
                        Case TiposObjetos.miPunto
                            Dim b As Point
                            b = New Point
                            b.X = X(0)
                            b.Y = Y(0)
                            mvarShape = b
                        Case TiposObjetos.miLinea
                            mvarShape = New CatObjects.Line(NumPartes, NumPuntos, Partes, X, Y)
                        Case TiposObjetos.miPoligono
                            mvarShape = New CatObjects.Polygon(NumPartes, NumPuntos, Partes, X, Y)
                    End Select
                    ' Fields is one-based, and SHAPE was added last, so this index is the SHAPE
                    ' field.
                    mvarFields(mvarFields.Count).Value = mvarShape
                    ' Without filter tables, every field name is a column of the main query.
                    ' FEATUREID comes from NINTERNO.
                    If mvarFilterTables Is Nothing Then
                        For Each miCampo In mvarFields
                            If UCase(miCampo.Name) = "SHAPE" Then
                                miCampo.Value = mvarShape
                            ElseIf UCase(miCampo.Name) = "FEATUREID" Then
                                miCampo.Value = mvarRsReader.Item("NINTERNO")
                            Else
                                miCampo.Value = mvarRsReader.Item(miCampo.Name)
                            End If
                        Next
                    Else
                        'Obtenemos los valores para los diferntes campos MULTICAPA
                        Dim I As Integer
                        ' Names of joined columns can carry a "TABLA." or "ESQUEMA.TABLA." prefix.
                        ' Everything up to the first dot is removed before the reader is asked for
                        ' the value. For example, "CALLES.NOMBRE" becomes "NOMBRE", and a name
                        ' with no dot gives j = 0 and stays whole. DBNull values become "".
                        For I = 0 To mvarFields.Count - 1
                            Dim mvarField As String = UCase(mvarFields(I + 1).Name)
                            Select Case mvarField
                                Case "GEOM", "POINTS", "NUMOFPTS", "EMINX", "EMINY", "EMAXX", "EMAXY", "ENTITY"
                                Case "SHAPE"
                                    mvarFields(I + 1).Value = mvarShape
                                Case "FEATUREID"
                                    mvarFields(I + 1).Value = mvarRsReader.Item("NINTERNO")
                                Case Else
                                    Dim mvarNombre As String
                                    mvarNombre = mvarFields(I + 1).Name
                                    Dim j As Integer
                                    j = InStr(1, mvarNombre, ".", General.CompareMethod.Binary)
                                    mvarNombre = Mid(mvarNombre, j + 1)
                                    mvarFields(I + 1).Value = nvl(mvarRsReader.Item(mvarNombre), "")
                            End Select
                        Next
                    End If
                End If
            Else
                If Not mvarRsReader.IsClosed Then mvarRsReader.Close()
                mvarRsReader.Dispose()
            End If

        Catch ex As Exception
            ' Wraps the error with the method name; the Finally block still runs.
            Throw New Exception("RecsetDirect.Movenext: " & ex.Message)
        Finally
            ' Once at EOF, the reader is released and set to Nothing. Count then returns 0, and
            ' only MoveFirst or a new search can read again.
            If mvarEOF Then
                If Not mvarRsReader Is Nothing Then
                    If Not mvarRsReader.IsClosed Then mvarRsReader.Close()
                    mvarRsReader.Dispose()
                    mvarRsReader = Nothing
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' No body: the reader only moves forward.
    ''' </summary>
    Public Overrides Sub MovePrevious()
    End Sub

    Public Overrides Sub StopEditing()
        'ends an editing operation
    End Sub

    ''' <summary>
    ''' Always False, even though Delete, Update and the inserts join the connection's transaction
    ''' when one exists.
    ''' </summary>
    Public Overrides ReadOnly Property SupportsTransactions() As Boolean
        Get
            SupportsTransactions = False
        End Get
    End Property

    Public Overrides ReadOnly Property Updatable() As Boolean
        Get
            Updatable = True
        End Get
    End Property

    ''' <summary>
    ''' Sends the pending AddNew as an INSERT or the pending Edit as an UPDATE. Field values are
    ''' converted to parameter values by type. It throws if neither mode is active.
    ''' </summary>
    Public Overrides Sub Update()
        ' updates a new or edited record,
        'or commits a transaction
        Dim dContador As Double
        Dim mvarFeature As Field
        Dim miCampo As Field
        Dim miCampo1 As Field
        Dim TipoParametro As OracleDbType
        Dim mvarValor As Object
        Dim mvarGeom As Object
        Dim mvarNumPartes, mvarNumPuntos As Integer
        Dim mvarPartes() As Integer
        Dim mvarX() As Double
        Dim mvarY() As Double
        Dim sdoGeometria As SdoGeometry

        Try

            If estamosEnAddNew Then
                ' Obtenemos los datos de cada uno de los campos para meterlos en los parámetros
                For Each miCampo In mvarFields
                    ' Each remaining field fills the INSERT parameter with the same name, so field
                    ' names must match the TableDesc column names used in AddNew.
                    If miCampo.Name <> "VPD" And miCampo.Name <> "FEATUREID" And miCampo.Name <> "NINTERNO" And miCampo.Name <> "SHAPE" Then
                        Select Case miCampo.Type
                            Case FieldTypeConstants.moDate
                                ' A Date value is used as it is. Non-empty text is parsed with
                                ' CDate inside # delimiters, and "" or Nothing becomes DBNull.
                                If TypeOf miCampo.Value Is Date Then
                                    mvarValor = miCampo.Value
                                Else
                                    If nvl(miCampo.Value, "") <> "" Then
                                        mvarValor = CDate("#" & miCampo.Value & "#")
                                    Else
                                        mvarValor = DBNull.Value
                                    End If
                                End If
                            Case FieldTypeConstants.moString
                                Dim mvarString As String
                                If miCampo.Value Is Nothing Then
                                    mvarString = ""
                                Else
                                    mvarString = nvl(miCampo.Value, "")
                                End If
                                mvarValor = mvarString
                            Case FieldTypeConstants.moDouble
                                Dim mvarDouble As Double
                                ' Numbers go through MiVal, and Nothing or DBNull becomes 0.
                                mvarDouble = MiVal(nvl(miCampo.Value, 0.0))
                                mvarValor = mvarDouble
                            Case FieldTypeConstants.moLong
                                Dim mvarLong As Long
                                mvarLong = MiVal(nvl(miCampo.Value, 0))
                                mvarValor = mvarLong
                            Case Else
                                mvarValor = nvl(miCampo.Value, 0)
                        End Select
                        mvarComandoInsertar.Parameters.item(miCampo.Name).Value = mvarValor
                    End If
                Next
                'Obtenemos la geometria del registro
                mvarGeom = mvarFields("SHAPE").Value
                If mvarGeom.shapetype = ShapeTypeConstants.moShapeTypePoint Or mvarGeom.shapetype = ShapeTypeConstants.moShapeTypeMultipoint Then
                    mvarNumPartes = 1
                    mvarNumPuntos = 1
                    ' ReDim(1) gives two slots, and only slot 0 is used. mvarPartes stays Nothing
                    ' for points.
                    ReDim mvarX(1)
                    ReDim mvarY(1)
                    If mvarGeom.shapetype = ShapeTypeConstants.moShapeTypeMultipoint Then
                        mvarX(0) = mvarGeom(0).X
                        mvarY(0) = mvarGeom(0).Y
                        Dim mvarPto As New Point
                        mvarPto = mvarGeom(0)
                        mvarGeom = mvarPto
                    Else
                        mvarX(0) = mvarGeom.X
                        mvarY(0) = mvarGeom.Y
                    End If
                Else
                    ' Lines and polygons provide their counts, part starts and coordinates through
                    ' Parts.
                    mvarNumPartes = mvarGeom.Parts.NumPartes
                    mvarNumPuntos = mvarGeom.Parts.NumPuntos
                    mvarPartes = mvarGeom.Parts.Partes
                    mvarX = mvarGeom.Parts.X
                    mvarY = mvarGeom.Parts.Y
                End If
                'also we make a SDOgeometry object from the shape
                sdoGeometria = New SdoGeometry(mvarGeom.shapetype, mvarNumPartes, mvarNumPuntos, mvarPartes, mvarX, mvarY)
                mvarComandoInsertar.Parameters.Item("GEOM").Value = sdoGeometria
                If Not mvarConexion.objTransaction Is Nothing Then
                    mvarComandoInsertar.Transaction = mvarConexion.objTransaction
                End If
                mvarComandoInsertar.ExecuteNonQuery()
                ' The flag is cleared only after the INSERT succeeds. On failure, the Catch block
                ' clears both flags.
                estamosEnAddNew = False

            ElseIf estamosEnUpdate Then
                ' Obtenemos los datos de cada uno de los campos para meterlos en los parámetros

                Dim mvarNOmbreParameter As String
                Dim mvarIndiceParameter As Integer
                Dim mvarValorEnLaBBDD As Object
                Dim mvarRecuperado As Object
                Dim mvarfeatureID As Object
                Dim mvarFeatureIDLocal As Object
                mvarNOmbreParameter = ""
                For Each miCampo In mvarFields
                    If miCampo.Name <> "VPD" And miCampo.Name <> "FEATUREID" And miCampo.Name <> "NINTERNO" And miCampo.Name <> "SHAPE" Then
                        ' The UPDATE path converts differently from the INSERT path. Numbers that
                        ' are DBNull or empty text become DBNull instead of 0. Strings are passed
                        ' as they are, with only Nothing turned into "".
                        Select Case miCampo.Type
                            Case FieldTypeConstants.moDate
                                If TypeOf miCampo.Value Is Date Then
                                    mvarValor = miCampo.Value
                                Else
                                    If nvl(miCampo.Value, "") <> "" Then
                                        mvarValor = CDate("#" & miCampo.Value & "#")
                                    Else
                                        mvarValor = DBNull.Value
                                    End If
                                End If

                            Case FieldTypeConstants.moString
                                If miCampo.Value Is Nothing Then
                                    mvarValor = ""
                                Else
                                    mvarValor = miCampo.Value
                                End If

                            Case FieldTypeConstants.moDouble
                                If System.DBNull.Value.Equals(miCampo.Value) Or miCampo.Value.ToString = "" Then
                                    mvarValor = DBNull.Value
                                Else
                                    Dim mvarDouble As Double
                                    mvarDouble = nvl(miCampo.Value, 0.0)
                                    mvarValor = mvarDouble
                                End If

                            Case FieldTypeConstants.moLong
                                If System.DBNull.Value.Equals(miCampo.Value) Or miCampo.Value.ToString = "" Then
                                    mvarValor = DBNull.Value
                                Else
                                    Dim mvarLong As Integer
                                    mvarLong = miCampo.Value
                                    mvarValor = mvarLong
                                End If
                            Case Else
                                If System.DBNull.Value.Equals(miCampo.Value) Or miCampo.Value = "" Then
                                    mvarValor = DBNull.Value
                                Else
                                    mvarValor = miCampo.Value
                                End If
                        End Select

                        mvarComandoModificar.Parameters.item(miCampo.Name).Value = mvarValor
                    Else
                        ' FEATUREID is not a column of the SET list. It supplies the NINTERNO key
                        ' of the WHERE clause.
                        If miCampo.Name = "FEATUREID" Then
                            mvarValor = miCampo.Value
                            mvarComandoModificar.Parameters.item("NINTERNO").Value = mvarValor
                        End If
                    End If

                Next
                If Not mvarConexion.objTransaction Is Nothing Then
                    mvarComandoModificar.Transaction = mvarConexion.objTransaction
                End If
                ' SHAPE is skipped above and the UPDATE has no GEOM parameter, so only attribute
                ' columns are changed.
                mvarComandoModificar.ExecuteNonQuery()
                estamosEnUpdate = False

            Else
                Throw New Exception("No se pudo hacer Update porque no se inició Addnew ni Edit")
            End If

        Catch ex As Exception
            ' Any failure leaves the recordset out of both modes. The prepared commands are kept
            ' for the next attempt.
            estamosEnAddNew = False
            estamosEnUpdate = False
            Throw New Exception("RecsetDirect.Update: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Restarts the search. For a command-based recordset, it rebinds the window to the current
    ''' search shape and re-executes. It then always reruns the stored search into a fresh Fields
    ''' collection and copies the values back into the original one.
    ''' </summary>
    Public Overrides Sub MoveFirst()
        ' moves to the first record and initializes the exploration process

        'Creamos un fieldsvacio para evitar la destrucción de la colección de Fields
        Dim miFields As Fields
        Dim mvarBoxtemp As Rectangle
        Dim mvarRect As Rectangle

        If Not mvarCmd Is Nothing Then
            If Not mvarShapeBusqueda Is Nothing Then
                If TypeOf mvarShapeBusqueda Is Rectangle Then
                    mvarRect = mvarShapeBusqueda
                ElseIf TypeOf mvarShapeBusqueda Is Point Then
                    mvarRect = New Rectangle
                    mvarRect.Bottom = mvarShapeBusqueda.Y
                    mvarRect.Top = mvarShapeBusqueda.Y
                    mvarRect.Left = mvarShapeBusqueda.X
                    mvarRect.Right = mvarShapeBusqueda.X
                Else
                    mvarRect = mvarShapeBusqueda.Extent
                End If
                ' The four window parameters appended by the constructor are rebound to the
                ' current polygon's box. After a multipolygon split, that is the next polygon's
                ' box.
                mvarCmd.Parameters("P_MinX").Value = mvarRect.Left
                mvarCmd.Parameters("P_MinY").Value = mvarRect.Bottom
                mvarCmd.Parameters("P_MaxX").Value = mvarRect.Right
                mvarCmd.Parameters("P_MaxY").Value = mvarRect.Top
            End If
            If Not mvarRsReader Is Nothing Then
                If Not mvarRsReader.IsClosed Then mvarRsReader.Close()
                mvarRsReader.Dispose()
            End If
            mvarRsReader = mvarCmd.ExecuteReader()

            If Not mvarRsReader.HasRows Then
                mvarEOF = True
            Else
                mvarEOF = False
            End If

            If Not mvarEOF Then MoveNext()
        End If
        ' The original collection is kept aside so that callers holding a reference to it keep a
        ' valid object. The search fills the new one.
        miFields = mvarFields
        mvarFields = New Fields
        If mvarShapeBusqueda Is Nothing Then
            ' The overload is chosen from the stored state: a parameter array when one was given,
            ' and a shape search when a search shape exists.
            If Not mvarMatParametros Is Nothing AndAlso mvarMatParametros.Length > 0 Then
                SearchExpression(mvarMatParametros, mvarFilterTables, mvarGeoDataset)
            Else
                SearchExpression(mvarWhere, mvarFilterTables, mvarGeoDataset)
            End If
        Else
            If Not mvarMatParametros Is Nothing AndAlso mvarMatParametros.Length > 0 Then
                SearchShape(mvarShapeBusqueda, mvarMetodoBusqueda, mvarMatParametros, mvarFilterTables, mvarGeoDataset)
            Else
                SearchShape(mvarShapeBusqueda, mvarMetodoBusqueda, mvarWhere, mvarFilterTables, mvarGeoDataset)
            End If
        End If
        ' Values are copied across only when both collections have the same number of fields.
        ' Otherwise the original keeps its previous values.
        If mvarFields.Count = miFields.Count Then
            For I As Integer = 1 To miFields.Count
                miFields(I).Value = mvarFields(I).Value
            Next
        End If
        mvarFields = miFields
    End Sub

    ''' <summary>
    ''' Has no body, so it always returns 0.
    ''' </summary>
    Public Overrides ReadOnly Property EditMode() As Integer
        Get
        End Get
    End Property

    Public Overrides ReadOnly Property TableDesc() As CatObjects.TableDesc
        ' returns a TableDesc object containing the description of the table
        ' to which the RecordSet belongs.
        Get
            ' Loaded from the dataset on first access and cached afterwards.
            If mvarTableDesc Is Nothing Then
                mvarTableDesc = mvarGeoDataset.TableDesc
            End If
            TableDesc = mvarTableDesc
        End Get
    End Property

    ''' <summary>
    ''' Decides whether the decoded row is kept. Extent overlap keeps every row because the query
    ''' already applied the box. Area intersection and point-in-polygon run the exact overlap test
    ''' with a tolerance of 0.00001. Then, after a multipolygon split, a row is rejected if it also
    ''' overlaps a polygon searched in an earlier pass.
    ''' </summary>
    Private Function ShapeCumpleCondicion() As Boolean
        'el siguiente codigo realiza la comprobacion para el shape 
        Try

            'Según la condición de búsqueda se comprueba
            ShapeCumpleCondicion = False
            Select Case mvarMetodoBusqueda
                Case SearchMethodConstants.moExtentOverlap
                    ShapeCumpleCondicion = True
                Case SearchMethodConstants.moAreaIntersect, SearchMethodConstants.moPointinPolygon
                    ShapeCumpleCondicion = GeomShapeLib.ShapeOverlapOptimizado( _
                    mvarPolIntersec, mvarShapeBusqueda, NumPartes, _
                    NumPuntos, Partes, X, Y, TipoShape, 0.00001)
                    If ShapeCumpleCondicion Then
                        If Not mvarListaShapesPasadas Is Nothing Then
                            Dim mvarBoxTemp As Rectangle

                            ' The bounding box of the decoded points is computed. For example,
                            ' points (1,2), (4,0) and (3,5) give Left 1, Right 4, Bottom 0 and Top
                            ' 5.
                            mvarBoxTemp = New Rectangle
                            mvarBoxTemp.Left = X(0)
                            mvarBoxTemp.Right = X(0)
                            mvarBoxTemp.Bottom = Y(0)
                            mvarBoxTemp.Top = Y(0)
                            For i = 1 To NumPuntos - 1
                                If X(i) < mvarBoxTemp.Left Then mvarBoxTemp.Left = X(i)
                                If X(i) > mvarBoxTemp.Right Then mvarBoxTemp.Right = X(i)
                                If Y(i) < mvarBoxTemp.Bottom Then mvarBoxTemp.Bottom = Y(i)
                                If Y(i) > mvarBoxTemp.Top Then mvarBoxTemp.Top = Y(i)
                            Next
                            'Si se trata de multiPolígonos hay que comprobar si se empaltan entre ellos
                            For Each Pareja As ParejaPolygon In mvarListaShapesPasadas
                                ' The cheap box test runs first, and the exact test runs only for
                                ' earlier polygons whose extent touches the row's box.
                                If GeomShapeLib.ShapeBoxOverlap(Pareja.Shape.Extent, mvarBoxTemp, 0) Then
                                    If Pareja.PolIntersec Is Nothing Then

                                        Pareja.PolIntersec = New PolIntersec
                                        Pareja.PolIntersec.SetPoligono(Pareja.Shape)
                                    End If
                                    If GeomShapeLib.ShapeOverlapOptimizado( _
                                        Pareja.PolIntersec, Pareja.Shape, NumPartes, _
                                        NumPuntos, Partes, X, Y, TipoShape, 0.00001) Then
                                        ' A feature that touches an earlier polygon was already
                                        ' returned in that polygon's pass, so it is skipped here.
                                        ShapeCumpleCondicion = False
                                        Exit Function
                                    End If
                                End If
                            Next

                        End If
                    End If
                Case Else
                    ' Any other search method shows a message and returns False, so every row is
                    ' skipped.
                    MessageBox.Show("No programado ShapeCumpleCondicion")
            End Select
        Catch ex As Exception
            Throw New Exception("RecsetDirect.ShapeCumpleCondicion: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Limpia el recordset y hace una búsqueda rectangular por un "where" dado.
    ''' </summary>
    ''' <param name="clausulaWhere">Expresión Where</param>
    ''' <param name="FilterTables">array con las tablas a filtrar</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function SearchExpression(ByVal clausulaWhere As String, ByVal FilterTables As Strings, ByRef geoDataSet As CatObjects.GeoDataSet, Optional ByVal dt As System.Data.DataTable = Nothing) As Boolean
        ' returns a Recordset from the result of the search
        Try

            ' Stores the search state used by MoveFirst, runs the attribute query and reads the
            ' first row. The field list is appended to mvarFields and is not cleared here.
            mvarGeoDataset = geoDataSet
            mvarConexion = mvarGeoDataset.Connection
            mvarFilterTables = FilterTables
            mvarWhere = clausulaWhere
            mvarMetodoBusqueda = SearchMethodConstants.moExtentOverlap
            ' ejecutaQryAlfa returns -1 on success and 0 on failure. Not -1 is 0, which is False,
            ' so the search continues; Not 0 is -1, which is True, so the search returns False.
            If Not ejecutaQryAlfa(clausulaWhere) Then
                Return False
            End If
            If Not mvarEOF Then MoveNext()
            SearchExpression = True
        Catch ex As Exception
            ShowError("Catobjects.Recordset.SearchExpression. " & ex.Message & "(Tabla:" & mvarGeoDataset.Name & ", OtraCondicion:" & clausulaWhere & ")", Nothing, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Limpia el recordset y hace una búsqueda rectangular por un "where" dado.
    ''' </summary>
    ''' <param name="MatParametros">Matriz de strings con el primer elemento que es la expresión Where y el resto
    ''' que son los parámetros de la consulta</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overloads Function SearchExpression(ByVal MatParametros As String(), ByVal FilterTables As Strings, ByRef geoDataSet As CatObjects.GeoDataSet, Optional ByVal dt As System.Data.DataTable = Nothing) As Boolean
        ' returns a Recordset from the result of the search
        Try

            ' Element 0 of MatParametros is the where text, and elements 1 onward are bound in
            ' order as :P1, :P2 and so on.
            mvarGeoDataset = geoDataSet
            mvarConexion = mvarGeoDataset.Connection
            mvarFilterTables = FilterTables
            mvarWhere = MatParametros(0)
            mvarMatParametros = MatParametros
            mvarMetodoBusqueda = SearchMethodConstants.moExtentOverlap
            If Not ejecutaQryAlfa(MatParametros(0), MatParametros) Then
                Return False
            End If
            If Not mvarEOF Then MoveNext()
            SearchExpression = True
        Catch ex As Exception
            ShowError("Catobjects.Recordset.SearchExpression. " & ex.Message & "(Tabla:" & mvarGeoDataset.Name & ", OtraCondicion:" & MatParametros(0) & ")", Nothing, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Realiza una consulta a la BBDD por la clausula Where dada mediante el campo FeatureId
    ''' </summary>
    ''' <param name="clausulaWhere">Clausula Where que filtrará la consulta</param>
    ''' <param name="RestoParametros">Matriz con los datos de los parámetros. La primera posición contiene el metadato,
    ''' los siguientes valores. Para que funciones estos valores ha de coincidir con los metadatos de la primera posición.
    ''' Por ejemplo <para>MatParametros(0) = "f.clase = :P1 </para>
    ''' <para>MatParametros(1) = "C" </para></param>
    ''' <returns>OK o error</returns>
    ''' <remarks></remarks>
    Private Function ejecutaQryAlfa(ByVal clausulaWhere As String, Optional ByVal RestoParametros() As String = Nothing) As Integer
        Dim queryBusqueda As String
        Dim tablaName As String
        Try
            'Variables para Formar la lista de campos
            Dim dt As System.Data.DataTable
            Dim mvarField As Field
            Dim mvarResultado As Integer

            ' Starts optimistic. EOF is set again below from the reader or from a failure.
            mvarEOF = False
            'Cerramos el rs
            If Not mvarRsReader Is Nothing Then
                If Not mvarRsReader.IsClosed Then mvarRsReader.Close()
                mvarRsReader.Dispose()
            End If

            'corregimos la Where para los problemas SimpleTouches
            If clausulaWhere.ToLower = "false" Then
                clausulaWhere = "1=2"
            ElseIf clausulaWhere.ToLower = "true" Then
                clausulaWhere = "1=1"
            End If

            Dim miOwner As String
            miOwner = mvarGeoDataset.Owner
            tablaName = mvarGeoDataset.TablaName

            Dim otraCondicion As String
            otraCondicion = ""
            Dim cadena As String
            ' Each filter table is added to the FROM list as ",T ", after the main table.
            If Not mvarFilterTables Is Nothing Then
                For Each cadena In mvarFilterTables
                    otraCondicion = otraCondicion & "," & cadena & " "
                Next
            End If

            If mvarGeoDataset.TipoConexion = CatObjects.ConectionType.catOracleDirect Then

                Dim miCapa As Integer = mvarGeoDataset.LayerId

                ' Each word of the condition that isAlfa accepts, that is not a logical keyword
                ' and that has no dot is qualified with the business table alias. For example,
                ' CLASE becomes B.CLASE. The loop relies on GetFirstWord removing the word it
                ' returns from clausulaWhere, and it stops when an empty word comes back.
                If clausulaWhere <> "" Then clausulaWhere = "AND  " & clausulaWhere & " "

                Dim mvarPalabra As String
                Dim mvarClausulaWhereOptimizada As String
                mvarPalabra = ""
                mvarClausulaWhereOptimizada = ""
                mvarPalabra = modCadenas.GetFirstWord(clausulaWhere, " ", True)
                Do While mvarPalabra <> ""
                    If isAlfa(mvarPalabra) And Not (UCase(mvarPalabra) = "AND" Or UCase(mvarPalabra) = "OR" Or UCase(mvarPalabra) = "XAND" Or UCase(mvarPalabra) = "XOR" Or UCase(mvarPalabra) = "NOT" Or UCase(mvarPalabra) = "SORT") Then
                        If InStr(1, mvarPalabra, ".", General.CompareMethod.Binary) = 0 Then mvarPalabra = "B." & mvarPalabra
                    End If
                    mvarClausulaWhereOptimizada = mvarClausulaWhereOptimizada & " " & mvarPalabra
                    mvarPalabra = GetFirstWord(clausulaWhere, " ", True)
                Loop

                clausulaWhere = mvarClausulaWhereOptimizada
                ' Joins the business table B with the feature table of the layer on fid =
                ' ninterno, so that each row carries the geometry columns DecodificaShape needs.
                queryBusqueda = "SELECT /*+ FIRST_ROWS INDEX(F F'" & miCapa & "'_UK1) INDEX(B A'" & miCapa & "'_IX1) */ B.*, " _
                    & "F.entity, f.EMINX, f.EMINY, f.EMAXX, f.EMAXY, F.numofpts, F.points " _
                    & "FROM " & miOwner & "." & tablaName & " B, " & miOwner & ".f" & miCapa & " F" & otraCondicion _
                    & " WHERE(F.fid = B.ninterno) " & clausulaWhere
            Else
                ' Other connection types select straight from the table, with GEOM among its
                ' columns.
                If clausulaWhere <> "" Then clausulaWhere = " WHERE  " & clausulaWhere & " "
                queryBusqueda = "SELECT * FROM " & miOwner & "." & tablaName & otraCondicion & clausulaWhere
            End If

            ShowDebug("RecsetDirect->EjecutaQryAlfa->queryBusqueda: " & queryBusqueda)

            mvarRsReader = ejecutaReader(queryBusqueda, RestoParametros)

            ' No reader means no rows: EOF is set, and 0 tells the caller the search failed.
            If mvarRsReader Is Nothing Then
                mvarEOF = True
                Return 0
            End If

            ' An empty result still builds the field list so that the field names are available.
            If Not mvarRsReader.HasRows Then
                mvarEOF = True
            End If
            dt = mvarRsReader.GetSchemaTable

            'Obtenemos las propiedades extendidas
            Dim colPropiedadesExtendidas As Collection
            colPropiedadesExtendidas = New Collection
            ' truco para cargar los campos del recorset sin propiedades extendidas
            Dim I As Integer
            For I = 0 To dt.Rows.Count - 1
                Dim cadena2 As Object = dt.Rows(I).Item("ColumnName")
                If cadena2 = "GEOM" OrElse cadena2 = "POINTS" OrElse cadena2 = "NUMOFPTS" OrElse cadena2 = "EMINX" OrElse cadena2 = "EMINY" OrElse cadena2 = "EMAXX" OrElse cadena2 = "EMAXY" OrElse cadena2 = "ENTITY" Then
                    'Los valores geometricos no los metemos en la colección
                Else
                    mvarField = New Field
                    ' Columns of the main table keep their plain name. Columns of joined tables
                    ' are named "TABLA.COLUMNA", or "ESQUEMA.TABLA.COLUMNA" when the schema is
                    ' known; MoveNext later removes the part before the first dot.
                    If UCase(dt.Rows(I).Item("BaseSchemaName").ToString) = UCase(miOwner) And UCase(dt.Rows(I).Item("BaseTableName").ToString) = UCase(tablaName) Then
                        mvarField.Name = dt.Rows(I).Item("ColumnName")
                    ElseIf dt.Rows(I).Item("BaseSchemaName").ToString = "" Then
                        mvarField.Name = dt.Rows(I).Item("BaseTableName") & "." & dt.Rows(I).Item("ColumnName")
                    Else
                        mvarField.Name = dt.Rows(I).Item("BaseSchemaName") & "." & dt.Rows(I).Item("BaseTableName") & "." & dt.Rows(I).Item("ColumnName")
                    End If
                    Dim Tipo As Object
                    Dim Encontrado As Boolean
                    Tipo = dt.Rows(I).Item("DataType").name
                    Encontrado = (Tipo = "Int16" OrElse Tipo = "Int32" OrElse Tipo = "Int64" OrElse Tipo = "Decimal")
                    If Encontrado Then
                        mvarField.Type = FieldTypeConstants.moLong
                    Else
                        Encontrado = (Tipo = "Double" OrElse Tipo = "Single")
                        If Encontrado Then
                            mvarField.Type = FieldTypeConstants.moDouble
                        Else
                            Encontrado = Tipo = "String"
                            If Encontrado Then
                                mvarField.Type = FieldTypeConstants.moString
                            Else
                                Encontrado = Tipo = "DateTime"
                                If Encontrado Then
                                    mvarField.Type = FieldTypeConstants.moDate
                                Else
                                    MessageBox.Show("Tipo no soportado " & dt.Rows(I).Item("DataType").name)
                                End If
                            End If
                        End If
                    End If
                    mvarField.DefinedSize = nvl(dt.Rows(I).Item("ColumnSize"), 0)
                    mvarField.NumericScale = nvl(dt.Rows(I).Item("NumericScale"), 0)
                    ' The collection is keyed by field name, so two columns with the same
                    ' resulting name make Add throw. The Catch block then sets EOF, shows the
                    ' error and returns 0.
                    colPropiedadesExtendidas.Add(mvarField, mvarField.Name, "")
                End If
            Next
            For Each mvarField In colPropiedadesExtendidas
                mvarFields.Add(mvarField)
            Next
            ' In this path, FEATUREID is added without a Type or size, unlike the constructor and
            ' ejecutaQryCaja.
            mvarField = New Field
            mvarField.Name = "FEATUREID"
            mvarFields.Add(mvarField)
            mvarField = New Field
            mvarField.Name = "SHAPE"
            mvarFields.Add(mvarField)
            Return -1
        Catch ex As Exception
            mvarEOF = True
            ShowError("Recordset.ejecutaQryAlfa. " & ex.Message & "(Tabla:" & tablaName & "- OtraCondicion:" & clausulaWhere & ")", Nothing, False)
        End Try
    End Function

    ''' <summary>
    ''' Limpia el recordset y hace una búsqueda rectangular por un filtro geometrico definido por el operador.
    ''' </summary>
    ''' <param name="shapeBusqueda"> Es el shape sobre el que se realizara la búsqueda. Puede ser Punto,Polilinea o poligono</param>
    ''' <param name="metodoBusqueda">Método de búsqueda de 5 posibles</param>
    ''' <param name="clausulaWhere">Expresión Where que puede combinarse con la búsqueda espacial rectangular</param>
    ''' <param name="FilterTables">Array de tablas separadas por comas (,). Si se especifica existirá una combinación (join) entre las tablas 
    ''' según la clave primaria y la clave foránea (de manera automática y obligatoria) y la expresión Where definida además de los filtros espaciales</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Overloads Function SearchShape(ByVal shapeBusqueda As Object, ByVal metodoBusqueda As CatObjects.SearchMethodConstants, ByVal clausulaWhere As String, ByVal FilterTables As CatObjects.Strings, ByRef geoDataSet As CatObjects.GeoDataSet, Optional ByVal dt As System.Data.DataTable = Nothing) As Boolean
        ' returns a CatObjects.Recordset from the result of the search
        Try

            ' Stores the search state, splits a sparse multipolygon and runs the box query, then
            ' reads the first accepted row. If the first polygon has no hits, it moves on to the
            ' next ones.
            mvarGeoDataset = geoDataSet
            mvarConexion = mvarGeoDataset.Connection
            mvarFilterTables = FilterTables
            mvarShapeBusqueda = shapeBusqueda
            mvarWhere = clausulaWhere
            mvarMetodoBusqueda = metodoBusqueda
            CompruebaMultiPoligono()

            'Creamos una caja 
            Dim mvarBoxtemp As Rectangle
            ' The box comes from the shapeBusqueda argument, not from the field, so after a split
            ' the query window still covers the whole multipolygon.
            If TypeOf shapeBusqueda Is Rectangle Then
                mvarBoxtemp = shapeBusqueda
            ElseIf TypeOf shapeBusqueda Is Point Then
                mvarBoxtemp = New Rectangle
                mvarBoxtemp.Bottom = shapeBusqueda.Y
                mvarBoxtemp.Top = shapeBusqueda.Y
                mvarBoxtemp.Left = shapeBusqueda.X
                mvarBoxtemp.Right = shapeBusqueda.X
            Else
                mvarBoxtemp = shapeBusqueda.Extent
            End If

            ' The result is not checked, and the row is read and the pass advanced in every case.
            If Not ejecutaQryCaja(mvarBoxtemp, clausulaWhere) Then
            End If

            MoveNext()
            CompruebaEOFMultiPoligono()
            Return True
        Catch ex As Exception
            ShowError("Catobjects.Recordset.searchShape. " & ex.Message & "(Tabla:" & mvarGeoDataset.Name & ", OtraCondicion:" & clausulaWhere & ")", Nothing, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Limpia el recordset y hace una búsqueda rectangular por un filtro geometrico definido por el operador.
    ''' </summary>
    ''' <param name="shapeBusqueda"> Es el shape sobre el que se realizara la búsqueda. Puede ser Punto,Polilinea o poligono</param>
    ''' <param name="metodoBusqueda">Método de búsqueda de 5 posibles</param>
    ''' <param name="MatParametros">Matriz de strings con la expresión Where, que puede combinarse con la búsqueda spacial 
    ''' rectangular como primer elemento y el resto los parámetros de la consulta.</param>
    ''' <param name="FilterTables">Array de tablas separadas por comas (,). Si se especifica existirá una combinación (join) entre las tablas 
    ''' según la clave primaria y la clave foránea (de manera automática y obligatoria) y la expresión Where definida además de los filtros espaciales</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overloads Function SearchShape(ByVal shapeBusqueda As Object, ByVal metodoBusqueda As CatObjects.SearchMethodConstants, ByVal MatParametros() As String, ByVal FilterTables As CatObjects.Strings, ByRef geoDataSet As CatObjects.GeoDataSet, Optional ByVal dt As System.Data.DataTable = Nothing) As Boolean
        ' returns a CatObjects.Recordset from the result of the search
        Try

            ' Same as the other overload, except that MatParametros(0) is the condition and the
            ' following elements are its :P values.
            mvarGeoDataset = geoDataSet
            mvarConexion = mvarGeoDataset.Connection
            mvarFilterTables = FilterTables
            mvarShapeBusqueda = shapeBusqueda
            mvarWhere = MatParametros(0)
            mvarMatParametros = MatParametros
            mvarMetodoBusqueda = metodoBusqueda
            CompruebaMultiPoligono()

            'Creamos una caja 
            Dim mvarBoxtemp As Rectangle
            If TypeOf shapeBusqueda Is Rectangle Then
                mvarBoxtemp = shapeBusqueda
            ElseIf TypeOf shapeBusqueda Is Point Then
                mvarBoxtemp = New Rectangle
                mvarBoxtemp.Bottom = shapeBusqueda.Y
                mvarBoxtemp.Top = shapeBusqueda.Y
                mvarBoxtemp.Left = shapeBusqueda.X
                mvarBoxtemp.Right = shapeBusqueda.X
            Else
                mvarBoxtemp = shapeBusqueda.Extent
            End If

            If Not ejecutaQryCaja(mvarBoxtemp, MatParametros(0), MatParametros) Then
            End If

            MoveNext()
            CompruebaEOFMultiPoligono()
            Return True
        Catch ex As Exception
            ShowError("Catobjects.Recordset.searchShape. " & ex.Message & "(Tabla:" & mvarGeoDataset.Name & ", OtraCondicion:" & MatParametros(0) & ")", Nothing, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Realiza una consulta a la BBDD por la mvarBoxtemp dada mediante el campo FeatureId.Hay que dar las condiciones Where
    ''' globales y sobre PKs y hay que dar un conjunto de restricciones finales dadas por el usuario y que iran a un AND (AND OrigenDatos)
    ''' </summary>
    ''' <param name="Extent">Objeto Box que define la zona sobre la que se realizará la búsqueda</param>
    ''' <returns>OK o error</returns>
    ''' <remarks></remarks>
    Private Function ejecutaQryCaja(ByVal Extent As Rectangle, ByVal OtraCondicion As String, Optional ByVal RestoParametros() As String = Nothing) As Integer
        ' Runs the rectangular query and appends the resulting fields to mvarFields. It returns -1
        ' on success, and also when there are no rows; it returns 0 when an exception is caught.
        Dim queryBusqueda As String
        Dim tablaName As String
        Dim bTodoBLOB As Boolean = False
        Dim i As Integer = 0
        Try
            'Variables para Formar la lista de campos
            Dim dt As System.Data.DataTable
            Dim mvarField As Field
            'Cerramos el rs
            If Not mvarRsReader Is Nothing Then
                If Not mvarRsReader.IsClosed Then mvarRsReader.Close()
                mvarRsReader.Dispose()
            End If
            Dim miOwner As String
            miOwner = mvarGeoDataset.Owner
            tablaName = mvarGeoDataset.TablaName
            Dim tablasFiltro = ""
            Dim cadena As String
            If Not mvarFilterTables Is Nothing Then
                For Each cadena In mvarFilterTables
                    tablasFiltro = tablasFiltro & "," & cadena & " "
                Next
            End If

            ' On the direct connection, a subquery on the layer's spatial index table selects
            ' distinct feature ids by grid cell and by stored extent. For example, with Left 1050,
            ' Right 1110, FalseX 1000 and Gsize1 20, the cells are gx from floor(2.5)=2 to
            ' ceil(5.5)=6. With XYUnits 100, eminx <= 11000 and emaxx >= 5000.
            If mvarGeoDataset.TipoConexion = CatObjects.ConectionType.catOracleDirect Then
                Dim miCapa As Integer = CInt(mvarGeoDataset.LayerId)

                queryBusqueda = "SELECT /*+ FIRST_ROWS INDEX(F F" & miCapa & "_UK1) INDEX(B A" & miCapa & "_IX1) */ " _
                    & "B.*, " _
                    & "F.entity, f.EMINX, f.EMINY, f.EMAXX, f.EMAXY, F.numofpts, F.points " _
                    & "FROM (SELECT /*+ INDEX(I S" & miCapa & "_IX1) */DISTINCT(sp_fid) FROM " & miOwner & ".s" & miCapa _
                    & " WHERE gx >= " & CInt(Math.Floor((Extent.Left - mvarGeoDataset.FalseX) / mvarGeoDataset.Gsize1)) & " AND gx <= " _
                    & CInt(Math.Ceiling((Extent.Right - mvarGeoDataset.FalseX) / mvarGeoDataset.Gsize1)) & " AND gy >= " _
                    & CInt(Math.Floor((Extent.Bottom - mvarGeoDataset.FalseY) / mvarGeoDataset.Gsize1)) & " AND gy <= " _
                    & CInt(Math.Ceiling((Extent.Top - mvarGeoDataset.FalseY) / mvarGeoDataset.Gsize1)) & " AND eminx <= " _
                    & CInt(Math.Ceiling((Extent.Right - mvarGeoDataset.FalseX) * mvarGeoDataset.XYUnits)) & " AND emaxx >= " _
                    & CInt(Math.Floor((Extent.Left - mvarGeoDataset.FalseX) * mvarGeoDataset.XYUnits)) & " AND eminy <= " _
                    & CInt(Math.Ceiling((Extent.Top - mvarGeoDataset.FalseY) * mvarGeoDataset.XYUnits)) & " AND emaxy >= " _
                    & CInt(Math.Floor((Extent.Bottom - mvarGeoDataset.FalseY) * mvarGeoDataset.XYUnits)) & ") S, " _
                    & miOwner & "." & tablaName & " B, " & miOwner & ".f" & miCapa & " F " & tablasFiltro _
                    & "WHERE (s.sp_fid = F.fid) AND s.sp_fid = B.ninterno"

                ' References to owner.table in the extra condition are rewritten to the alias B so
                ' that they resolve inside the join.
                If OtraCondicion <> "" Then queryBusqueda = queryBusqueda & " AND (" & OtraCondicion.Replace(miOwner & "." & tablaName, "B") & ")"

                mvarRsReader = ejecutaReader(queryBusqueda, RestoParametros)
            Else
                ' The window values are bound in order after the query text is completed by
                ' ejecutaReaderOptimizado.
                queryBusqueda = "SELECT /*+ index (B (GEOM)) */ * FROM " & miOwner & "." & tablaName & " B" & tablasFiltro _
                    & " WHERE SDO_FILTER(B.GEOM,  MDSYS.SDO_GEOMETRY (2003, NULL, SDO_POINT_TYPE(0, 0, 0), MDSYS.SDO_ELEM_INFO_ARRAY (1, 1003, 3), " _
                    & "MDSYS.SDO_ORDINATE_ARRAY ( :d_MinX, :d_MinY, :d_MaxX, :d_MaxY )), 'QUERYTYPE=WINDOW') = 'TRUE'"
                mvarRsReader = ejecutaReaderOptimizado(queryBusqueda, Extent.Left, Extent.Bottom, Extent.Right, Extent.Top, OtraCondicion.Replace(miOwner & "." & tablaName, "B"), RestoParametros)
            End If

            ' With no rows, the method returns at once with EOF set and without building any
            ' fields.
            If Not mvarRsReader.HasRows Then
                mvarEOF = True
                Return -1
            End If
            dt = mvarRsReader.GetSchemaTable

            Dim colPropiedadesExtendidas As Collection
            colPropiedadesExtendidas = New Collection
            ' truco para cargar los campos del recorset sin propiedades extendidas
            Dim j As Integer
            For j = 0 To dt.Rows.Count - 1
                Dim cadena2 As Object = dt.Rows(j).Item("ColumnName")
                If cadena2 = "GEOM" OrElse cadena2 = "POINTS" OrElse cadena2 = "NUMOFPTS" OrElse cadena2 = "EMINX" OrElse cadena2 = "EMINY" OrElse cadena2 = "EMAXX" OrElse cadena2 = "EMAXY" OrElse cadena2 = "ENTITY" Then
                    'Los valores geometricos no los metemos en la colección
                Else
                    mvarField = New Field
                    If UCase(dt.Rows(j).Item("BaseSchemaName").ToString) = UCase(miOwner) And UCase(dt.Rows(j).Item("BaseTableName").ToString) = UCase(tablaName) Then
                        mvarField.Name = dt.Rows(j).Item("ColumnName")
                    ElseIf dt.Rows(j).Item("BaseSchemaName").ToString = "" Then
                        mvarField.Name = dt.Rows(j).Item("BaseTableName") & "." & dt.Rows(j).Item("ColumnName")
                    Else
                        mvarField.Name = dt.Rows(j).Item("BaseSchemaName") & "." & dt.Rows(j).Item("BaseTableName") & "." & dt.Rows(j).Item("ColumnName")
                    End If
                    Dim Tipo As Object
                    Dim Encontrado As Boolean
                    Tipo = dt.Rows(j).Item("DataType").name
                    Encontrado = (Tipo = "Int16" OrElse Tipo = "Int32" OrElse Tipo = "Int64" OrElse Tipo = "Decimal")
                    If Encontrado Then
                        mvarField.Type = FieldTypeConstants.moLong
                    Else
                        Encontrado = (Tipo = "Double" OrElse Tipo = "Single")
                        If Encontrado Then
                            mvarField.Type = FieldTypeConstants.moDouble
                        Else
                            Encontrado = Tipo = "String"
                            If Encontrado Then
                                mvarField.Type = FieldTypeConstants.moString
                            Else
                                Encontrado = Tipo = "DateTime"
                                If Encontrado Then
                                    mvarField.Type = FieldTypeConstants.moDate
                                Else
                                    MessageBox.Show("Tipo no soportado" & dt.Rows(j).Item("DataType").name)
                                End If
                            End If
                        End If
                    End If
                    mvarField.DefinedSize = nvl(dt.Rows(j).Item("ColumnSize"), 0)
                    mvarField.NumericScale = nvl(dt.Rows(j).Item("NumericScale"), 0)
                    colPropiedadesExtendidas.Add(mvarField, mvarField.Name, "")
                End If
            Next
            For Each mvarField In colPropiedadesExtendidas
                mvarFields.Add(mvarField)
            Next
            mvarField = New Field
            mvarField.Name = "FEATUREID"
            mvarField.Type = FieldTypeConstants.moLong
            mvarField.DefinedSize = 20
            mvarFields.Add(mvarField)
            mvarField = New Field
            mvarField.Name = "SHAPE"
            mvarFields.Add(mvarField)
            ' A non-empty result leaves the recordset ready for the first MoveNext.
            mvarEOF = False
            Return -1
        Catch ex As Exception
            ShowError("Recordset.ejecutaQryCaja. " & ex.Message & "(Tabla:" & tablaName & "- OtraCondicion:" & OtraCondicion & ")", Nothing, False)
        End Try
    End Function

    ''' <summary>
    ''' Decodes the compressed point blob into coordinates. Each value is a variable-length integer.
    ''' Bit 128 of a byte means another byte follows, bit 64 of the first byte marks a negative
    ''' value, and later bytes are ORed in at shifts of 6, 13, 20 and so on. Values are deltas that
    ''' are accumulated and then scaled. Because array elements are passed ByRef to the flag
    ''' helpers, the flags are cleared inside the buffer itself.
    ''' </summary>
    Private Sub LeePuntosBLOBXY(ByRef BLOB() As Byte, ByRef Numpuntos As Integer, ByRef NumPartes As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double, ByVal xoffset As Double, ByVal yoffset As Double, ByVal xyunits As Double, ByVal TipoEntidad As Integer)
        Try

            Dim I As Integer
            Dim j As Integer
            Dim k As Integer
            Dim Desftx As Integer
            Dim Desfty As Integer
            Dim Desx As Integer
            Dim Desy As Integer
            Dim NumBytes As Integer
            Dim Miindex As Integer
            Dim Desplazamiento As Integer
            Dim mimascara As Byte

            Desplazamiento = 0
            ' X and Y are enlarged to hold every point plus spare slots.
            If UBound(X, 0) < Numpuntos Then
                ReDim X(Numpuntos + 1)
                ReDim Y(Numpuntos + 1)
            End If
            ' The leading value is decoded first, but its result is not used below; point data is
            ' read starting at index 8.
            I = 0
            NumBytes = CInt(CompruebaYLimpiaBit8(BLOB(I)))
            Miindex = BLOB(I)
            k = 6
            Do While NumBytes > 0
                I = I + 1
                NumBytes = CInt(CompruebaYLimpiaBit8(BLOB(I)))
                Miindex = Miindex Or (CLng(BLOB(I)) << k)
                k = k + 7
            Loop
            I = 7
            Desftx = 0
            Desfty = 0
            ' Both arrays have one more slot than there are points, so the polygon branch can
            ' append a closing point.
            Dim Desfx(Numpuntos) As Integer
            Dim Desfy(Numpuntos) As Integer
            For j = 0 To Numpuntos - 1
                I = I + 1
                NumBytes = CInt(CompruebaYLimpiaBit8(BLOB(I)))
                Dim esNegativoX As Boolean = CompruebaYLimpiaBit7(BLOB(I))
                Miindex = BLOB(I)

                k = 6
                Do While NumBytes > 0
                    I = I + 1
                    NumBytes = CInt(CompruebaYLimpiaBit8(BLOB(I)))
                    Miindex = Miindex Or (CLng(BLOB(I)) << k)
                    k = k + 7
                Loop

                ' For example, a single byte 69 has bit 128 clear, so no more bytes follow. Bit 64
                ' is set, so the value is negative. Clearing that bit leaves 5, which gives -5.
                If esNegativoX Then
                    'El bit7 indica que es negativo
                    Miindex = -Miindex
                End If

                ' Deltas add up to absolute values. For example, deltas +5, -2 and +3 give 5, 3
                ' and 6.
                Desfx(j) = Miindex + Desftx
                Desftx = Desftx + Miindex
                I = I + 1
                'comprobamos si es negativo: Y en profundidad
                NumBytes = CInt(CompruebaYLimpiaBit8(BLOB(I)))
                Dim esNegativoY As Boolean = CompruebaYLimpiaBit7(BLOB(I))

                Miindex = BLOB(I)

                k = 6
                Do While NumBytes > 0
                    I = I + 1
                    NumBytes = CInt(CompruebaYLimpiaBit8(BLOB(I)))
                    Miindex = Miindex Or (CLng(BLOB(I)) << k)
                    k = k + 7
                Loop
                If esNegativoY Then
                    'El bit7 indica que es negativo
                    Miindex = -Miindex
                End If
                Desfy(j) = Miindex + Desfty
                Desfty = Desfty + Miindex
            Next

            ' Entities other than 8 form a single part. Each value is scaled by xyunits and
            ' shifted by the false origin. For example, raw 12345 with xyunits 100 and offset 1000
            ' gives 1123.45.
            If TipoEntidad <> 8 Then
                Partes(0) = 0
                NumPartes = 1
                For j = 0 To Numpuntos - 1
                    X(j) = Desfx(j) / xyunits + xoffset
                    Y(j) = Desfy(j) / xyunits + yoffset
                Next
            Else
                ' Polygons are split into rings wherever a point repeats its ring's first point.
                ' For example, the points A B C A D E D give part starts 0, 4 and 7. A ring that
                ' never closes gets its first point appended, and NumPuntos grows through ByRef.
                Dim miPartida As Integer
                Dim mixPartida As Integer
                Dim miyPartida As Integer
                Dim mixfin As Integer
                Dim miyfin As Integer
                Dim zz As Integer
                Dim mxfin As Integer

                Partes(0) = 0
                NumPartes = 0

                mixPartida = Desfx(Partes(NumPartes))
                miyPartida = Desfy(Partes(NumPartes))
                miPartida = Partes(NumPartes)
                ' Each pass scans forward from the current part start. Every repeat of the current
                ' ring's first point opens a new part just after it, and the reference point moves
                ' to that new part's first point.
                Do While Not miPartida = Numpuntos
                    mixfin = miPartida      'mixfin es el inicio de la siguiente parte =, ya que la actual acaba donde empieza la sig
                    miyfin = miPartida
                    For zz = mixfin To Numpuntos - 1
                        If Desfx(zz) = mixPartida And Desfy(zz) = miyPartida Then
                            If zz <> Partes(NumPartes) Then
                                NumPartes = NumPartes + 1
                                If UBound(Partes, 0) < NumPartes Then ReDim Preserve Partes(NumPartes + 5)
                                Partes(NumPartes) = zz + 1
                                mixPartida = Desfx(Partes(NumPartes))
                                miyPartida = Desfy(Partes(NumPartes))
                            End If
                        End If
                    Next

                    ' No closing point was found for this ring, so its first point is copied to
                    ' the end and the point and part counts grow by one.
                    If miPartida = Partes(NumPartes) Then
                        Desfx(Numpuntos) = Desfx(miPartida)
                        Desfy(Numpuntos) = Desfy(miPartida)
                        NumPartes = NumPartes + 1
                        Numpuntos = Numpuntos + 1
                        Partes(NumPartes) = Numpuntos
                    End If
                    ' Trailing points after the last found ring do not close. The boundary is
                    ' moved to NumPuntos, so they stay in the preceding part; the backward loop
                    ' runs no iterations because it starts below its end value.
                    If Not Partes(NumPartes) = Numpuntos Then
                        mixPartida = Desfx(Partes(NumPartes - 1))
                        miyPartida = Desfy(Partes(NumPartes - 1))
                        Partes(NumPartes) = Numpuntos

                        For zz = (Numpuntos - 1) To Partes(NumPartes) Step -1
                            If Desfx(zz) = mixPartida And Desfy(zz) = miyPartida Then
                                Partes(NumPartes) = zz + 1
                                mixPartida = Desfx(Partes(NumPartes))
                                miyPartida = Desfy(Partes(NumPartes))
                                Exit For
                            End If
                        Next
                    End If
                    miPartida = Partes(NumPartes)
                Loop

                Dim x1 As Integer
                Dim y1 As Integer
                ' Each part is written in reverse order. Within a part from inicio to fin, point
                ' y1 goes to slot fin-(y1-inicio). For example, a part 0..3 puts point 0 in slot 3
                ' and point 3 in slot 0.
                For x1 = 0 To NumPartes - 1
                    Dim inicio As Integer
                    Dim fin As Integer
                    inicio = Partes(x1)

                    If x1 = NumPartes - 1 Then
                        fin = Numpuntos - 1
                    Else
                        fin = Partes(x1 + 1) - 1
                    End If

                    For y1 = inicio To fin
                        X(fin - (y1 - inicio)) = Desfx(y1) / xyunits + xoffset
                        Y(fin - (y1 - inicio)) = Desfy(y1) / xyunits + yoffset
                    Next
                Next
            End If

        Catch ex As Exception
            Throw New Exception("RecsetDirect.LeePuntosBLOBXY. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a CLR type to an integer code. Int32 and Decimal share code 2, and Char shares code 5
    ''' with String. Unknown types show an error and return 0.
    ''' </summary>
    Private Function GetMiTipo(ByVal sType As Type) As Integer
        Try
            Select Case Type.GetTypeCode(sType)
                Case TypeCode.Double
                    GetMiTipo = 4
                Case TypeCode.Single
                    GetMiTipo = 3
                Case TypeCode.Int16
                    GetMiTipo = 1
                Case TypeCode.Int32
                    GetMiTipo = 2
                Case TypeCode.Char, TypeCode.String
                    GetMiTipo = 5
                Case TypeCode.Decimal
                    GetMiTipo = 2
                Case TypeCode.DateTime
                    GetMiTipo = 7
                Case Else
                    ShowError("Recordset.GetMiTipo. Error de programa en Campo.FieldType, con el campo: " & Type.GetTypeCode(sType), Nothing, False)
            End Select
        Catch ex As Exception
            ShowError("Recordset.GetMiTipo. " & ex.Message & "-" & ex.Source, Nothing, False)
            GetMiTipo = -1
        End Try
    End Function

    ''' <summary>
    ''' Tests bit 128 and, if it is set, clears it in the caller's byte. For example, 133 returns
    ''' True and leaves 5.
    ''' </summary>
    Private Function CompruebaYLimpiaBit8(ByRef miByte As Byte) As Boolean
        Try
            Dim Resultado As Byte
            Dim n As Byte = 8

            Resultado = miByte And 128 ' Mask off MSB.(espera el más a la izq. de 8 bits)

            If Resultado > 0 Then
                miByte = miByte Xor 128
                CompruebaYLimpiaBit8 = True
            Else
                CompruebaYLimpiaBit8 = False
            End If
        Catch ex As Exception
            ShowError("Recordset.CompruebaYLimpiaBit8. " & ex.Message, Nothing, False)
        End Try

    End Function

    ''' <summary>
    ''' Tests bit 64 and, if it is set, clears it in the caller's byte. For example, 69 returns True
    ''' and leaves 5.
    ''' </summary>
    Private Function CompruebaYLimpiaBit7(ByRef miByte As Byte) As Boolean
        Try
            Dim Resultado As Byte
            Dim n As Byte = 8

            Resultado = miByte And 64 ' Mask off bit 7

            If Resultado > 0 Then
                miByte = miByte Xor 64
                CompruebaYLimpiaBit7 = True
            Else
                CompruebaYLimpiaBit7 = False
            End If
        Catch ex As Exception
            ShowError("Recordset.CompruebaYLimpiaBit7. " & ex.Message, Nothing, False)
        End Try

    End Function

    ''' <summary>
    ''' Decodes the current row's geometry into NumPuntos, NumPartes, Partes, X and Y and sets
    ''' TipoShape. The direct connection reads the compressed POINTS blob, and other connections
    ''' read the GEOM object.
    ''' </summary>
    Private Sub DecodificaShape()
        Dim xyunits As Double
        Dim falsex As Double
        Dim falsey As Double
        Dim Indice As Integer
        Dim Recuperado As Integer
        Dim miblob As OracleBlob

        Try
            xyunits = mvarGeoDataset.XYUnits
            falsex = mvarGeoDataset.FalseX
            falsey = mvarGeoDataset.FalseY

            If mvarGeoDataset.TipoConexion = CatObjects.ConectionType.catOracleDirect Then

                ' Column positions are looked up only on the first call and are never reset, so
                ' later queries are read with the same positions.
                If mvarnBLOB = 0 Then
                    For Indice = 0 To mvarRsReader.FieldCount - 1
                        If mvarRsReader.GetName(Indice) = "POINTS" Then mvarnBLOB = Indice + 1
                        If mvarRsReader.GetName(Indice) = "ENTITY" Then mvarnENTITY = Indice
                        If mvarRsReader.GetName(Indice) = "NUMOFPTS" Then mvarnNUMOFPTS = Indice
                    Next
                End If
                NumPuntos = CInt(mvarRsReader.GetDecimal(mvarnNUMOFPTS))
                Recuperado = mvarRsReader.GetBytes(mvarnBLOB - 1, 0, mvarBytes, 0, mvarBytes.Length)
                ' A read that fills the whole buffer may have cut the blob short. The leading
                ' value is decoded to size a larger buffer, and the blob is read again.
                If Recuperado = mvarBytes.Length Then
                    Dim Desplazamiento As Integer
                    Desplazamiento = 0
                    If UBound(X, 0) < NumPuntos Then
                        ReDim X(NumPuntos + 1)
                        ReDim Y(NumPuntos + 1)
                    End If
                    Dim I As Integer
                    Dim NumBytes As Integer
                    Dim Miindex As Integer
                    Dim k As Integer
                    I = 0
                    NumBytes = CInt(CompruebaYLimpiaBit8(mvarBytes(I)))
                    Miindex = mvarBytes(I)
                    k = 6
                    Do While NumBytes > 0
                        I = I + 1
                        NumBytes = CInt(CompruebaYLimpiaBit8(mvarBytes(I)))
                        Miindex = Miindex Or (CLng(mvarBytes(I)) << k)
                        k = k + 7
                    Loop
                    ' The new size is the decoded leading value plus k plus a margin of 50.
                    ReDim mvarBytes(Miindex + k + 50)
                    Recuperado = mvarRsReader.GetBytes(mvarnBLOB - 1, 0, mvarBytes, 0, mvarBytes.Length)
                End If

                Entity = CInt(mvarRsReader.GetDecimal(mvarnENTITY))
                LeePuntosBLOBXY(mvarBytes, NumPuntos, NumPartes, Partes, X, Y, falsex, falsey, xyunits, Entity)
                ' Codes 1, 2 and 8 map to point, line and polygon. Any other code keeps the
                ' TipoShape of the previous row.
                Select Case Entity
                    Case 1
                        TipoShape = TiposObjetos.miPunto
                    Case 2
                        TipoShape = TiposObjetos.miLinea
                    Case 8
                        TipoShape = TiposObjetos.miPoligono
                End Select

            Else '  /*tipo de conexión SDO*/
                decodificaShapeSDO()
            End If
        Catch ex As Exception
            ShowError("decodificaShape", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads GEOM as an SdoGeometry and unpacks it with LeePuntosSDO. The type comes from its
    ''' gtype: 2001 is a point, 2002 and 2006 are lines, and 2003 and 2007 are polygons.
    ''' </summary>
    Private Sub decodificaShapeSDO()
        Try
            Dim geometry As SdoGeometry = mvarRsReader.Item("GEOM")
            'Obtenemos la información de la geometría (numPuntos, numPartes, ...)
            LeePuntosSDO(geometry, NumPuntos, NumPartes, Partes, X, Y)
            Entity = geometry._gtype
            Select Case Entity
                Case 2001
                    TipoShape = TiposObjetos.miPunto
                Case 2002, 2006
                    TipoShape = TiposObjetos.miLinea
                Case 2003, 2007
                    TipoShape = TiposObjetos.miPoligono
                Case Else
                    MessageBox.Show("Entity tipo " & Entity & " no programada")
            End Select
        Catch ex As Exception
            ' On failure the geometry state is emptied before rethrowing, so no coordinates from
            ' the previous row are left behind.
            NumPuntos = 0
            NumPartes = 0
            TipoShape = TiposObjetos.BASURA
            mvarShape = Nothing
            Throw New Exception("RecsetDirect.decodificaShapeSDO: " & ex.Message)
        End Try
    End Sub

    Public Overrides Property SoloLectura() As Boolean
        Get
            SoloLectura = mvarSoloLectura
        End Get
        Set(ByVal Value As Boolean)
            mvarSoloLectura = Value
        End Set
    End Property

    ''' <summary>
    ''' Método No Implementado
    ''' </summary>
    ''' <param name="fieldName">Nombre del campo para el que se calculan las estadísticas</param>
    ''' <returns>Estructura Estadística</returns>
    ''' <remarks>No Implementado</remarks>
    Public Overrides Function CalculateStatistics(ByVal fieldName As String) As CatObjects.Statistics
    End Function

    ''' <summary>
    ''' Devuelve un Objeto enumerador
    ''' </summary>
    ''' <returns>Enumerando necesario para poder hacer foreach</returns>
    ''' <remarks></remarks>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        ' Enumerates the fields of the current row, not the rows, so For Each over the recordset
        ' yields Field objects.
        Try
            Return mvarFields.GetEnumerator()
        Catch ex As Exception
            ShowDebug("GetEnumerator. Error: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Elimina todas las referencias externas al objeto. Debe ser llamado
    ''' antes de que el objeto padre sea puesto en nothing.
    ''' </summary>
    ''' <remarks>Dispose</remarks>
    Public Overrides Sub Dispose() Implements System.IDisposable.Dispose
        ' Releases the reader and the edit commands and drops the references. The connection is
        ' set to Nothing without being closed.
        mvarConexion = Nothing
        mvarTableDesc = Nothing
        If Not mvarRsReader Is Nothing Then
            If Not mvarRsReader.IsClosed Then mvarRsReader.Close()
            mvarRsReader.Dispose()
        End If
        mvarRsReader = Nothing
        mvarGeoDataset = Nothing

        If Not mvarComandoInsertar Is Nothing Then mvarComandoInsertar.Dispose()
        If Not mvarComandoBorrar Is Nothing Then mvarComandoBorrar.Dispose()
        If Not mvarComandoModificar Is Nothing Then mvarComandoModificar.Dispose()
    End Sub

    ''' <summary>
    ''' Ejecuta una consulta mediante reader y devuelve el Objeto Oracle Datareader
    ''' </summary>
    ''' <param name="queryBusqueda">Consulta SQl que no necesita parametrizarse</param>
    ''' <param name="RestoParametros">Array de Strings [1] primer dato para el primer parámetro</param>
    ''' <returns>Oracle DataReader con el resultado de la consulta SQL</returns>
    ''' <remarks></remarks>
    Private Function ejecutaReader(ByVal queryBusqueda As String, Optional ByVal RestoParametros() As String = Nothing) As OracleDataReader
        ' Executes a query and returns its open reader, which the caller owns from then on.
        ' Without a parameter array, General.ParseQuery returns the rewritten query in element 0
        ' and the values to bind as :P1, :P2 and so on in the following elements.
        Try
            Dim command As OracleCommand
            Dim mvarQuery As String
            Dim reader As OracleDataReader
            If RestoParametros Is Nothing Then
                Dim MatParametros() As String
                MatParametros = General.ParseQuery(queryBusqueda)
                mvarQuery = MatParametros(0)
                command = New OracleCommand(mvarQuery, mvarConexion.Connection)
                For I = 1 To UBound(MatParametros, 0) 'añadimos los parámetros
                    command.Parameters.Add(":P" & Trim(I), MatParametros(I))
                Next
            Else
                mvarQuery = queryBusqueda
                command = New OracleCommand(mvarQuery, mvarConexion.Connection)
                ' Element 0 of RestoParametros is the condition text, so binding starts at element
                ' 1.
                For I = 1 To UBound(RestoParametros, 0)
                    command.Parameters.Add(":P" & Trim(I), RestoParametros(I))
                Next
            End If
            Try
                reader = command.ExecuteReader()
                ' The command is disposed right after executing, and the reader is handed to the
                ' caller.
                command.Dispose()
                Return reader
            Catch ex As Exception
                reader = Nothing
                command.Dispose()
                Throw

            End Try
        Catch ex As Exception
            Throw New Exception("RecsetDirect.ejecutaReader: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Ejecuta una consulta mediante reader y devuelve el Objeto Oracle Datareader
    ''' </summary>
    ''' <param name="queryBusqueda">Consulta SQl que no necesita parametrizarse</param>
    ''' <param name="d_MinX">Coordenada X mínima de la caja de búsqueda</param>
    ''' <param name="d_MinY">Coordenada Y mínima de la caja de búsqueda</param>
    ''' <param name="d_MaxX">Coordenada X máxima de la caja de búsqueda</param>
    ''' <param name="d_MaxY">Coordenada Y máxima de la caja de búsqueda</param>
    ''' <param name="OtraCondicion">Expresión Where</param>
    ''' <param name="RestoParametros">Array de Strings [1] primer dato para el primer parámetro</param>
    ''' <returns>Oracle DataReader con el resultado de la consulta SQL</returns>
    ''' <remarks></remarks>
    Private Function ejecutaReaderOptimizado(ByVal queryBusqueda As String, ByVal d_MinX As Double, ByVal d_MinY As Double, ByVal d_MaxX As Double, ByVal d_MaxY As Double, ByVal OtraCondicion As String, Optional ByVal RestoParametros() As String = Nothing) As OracleDataReader
        ' Appends the optional condition to the window query and executes it. ODP.NET binds by
        ' position unless BindByName is set, so the four window values must come first, in the
        ' order of :d_MinX, :d_MinY, :d_MaxX and :d_MaxY, followed by the :P values.
        Try

            Dim command As OracleCommand
            Dim reader As OracleDataReader
            Dim consulta As String
            Dim MatParametros() As String

            consulta = queryBusqueda
            If OtraCondicion <> "" Then
                If RestoParametros Is Nothing Then 'Primero obtenemos los parámetros de la búsqueda
                    ' Without a parameter array, the condition is parsed, and its rewritten text
                    ' in element 0 is what goes into the query.
                    MatParametros = General.ParseQuery(OtraCondicion)
                    consulta = consulta & " AND (" & MatParametros(0) & ")"
                Else
                    MatParametros = RestoParametros
                    consulta = consulta & " AND (" & OtraCondicion & ")"
                End If
            End If

            command = New OracleCommand(consulta, mvarConexion.Connection)

            command.Parameters.Add(":DMINX", d_MinX)
            command.Parameters.Add(":DMINY", d_MinY)
            command.Parameters.Add(":DMAXX", d_MaxX)
            command.Parameters.Add(":DMAXY", d_MaxY)
            ' With an empty condition, no :P values are bound, even if RestoParametros was given.
            If OtraCondicion <> "" Then
                For I = 1 To UBound(MatParametros, 0) 'añadimos los parámetros que serán consecutivos
                    command.Parameters.Add(":P" & Trim(I), MatParametros(I))
                Next
            End If

            Try
                reader = command.ExecuteReader()
                command.Dispose()
                Return reader
            Catch ex As Exception
                reader = Nothing
                command.Dispose()
                Throw

            End Try
        Catch ex As Exception
            Throw New Exception("RecsetDirect.ejecutaReaderOptimizado: " & ex.Message)
        End Try
    End Function
End Class
