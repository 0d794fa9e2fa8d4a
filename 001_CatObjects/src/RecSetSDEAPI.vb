' Provides a forward-only RecordSet over one SDE layer table by calling the SDE C API through
' declaresSDE. SearchExpression and SearchShape connect to the table, optionally build a search
' geometry, run the query on a native stream and load the first row. conecta_tabla_remota creates
' the stream and a reusable row shape. crea_shape caches the layer info and coordinate reference,
' and lee_estructura supplies the column list that the query methods bind to the stream. MoveNext
' fetches each row, rebuilds its geometry and copies the values into mvarFields, disposing the
' native handles at end of data. AddNew or Edit reopen the stream for insert or update, and Update
' writes mvarFields to it; the native handles live in Integer fields shared by all these methods
' and are freed by Dispose, which resets each one to zero.
Imports System.Windows.Forms

Public Class RecSetSDEAPI
    Inherits RecordSet
    Implements IDisposable

    Public Const SE_NET_FAILURE As Short = -10  'No tiene que ver con el fichero .h
    ''' <summary>
    ''' Internal end-of-data flag that decides whether MoveNext fetches; the public EOF property
    ''' reads mvarEOF instead, which MoveNext keeps in step with this one.
    ''' </summary>
    Public Eof_Renamed As Boolean
    ''' <summary>
    ''' Last error code recorded by any method: an SDE return code, 0 after a successful execute, or
    ''' -1 after a caught exception.
    ''' </summary>
    Public CodigoError As Integer

    Private rem_conexion As Integer
    ''' <summary>
    ''' Stream handle, 0 meaning none; the same handle serves the query, then the insert or update
    ''' opened by InicioEscritura or InicioActualizacion.
    ''' </summary>
    Private rem_stream As Integer
    Private rem_tabla As String
    ''' <summary>
    ''' Layer info and coordinate reference are created once by crea_shape and reused for every
    ''' shape this instance creates, until Dispose frees them.
    ''' </summary>
    Private rem_layer As Integer
    Private rem_coordref As Integer
    ''' <summary>
    ''' Per-row shape handle filled by SE_stream_get_shape in MoveNext and regenerated by setShape
    ''' before Update writes it.
    ''' </summary>
    Private rem_shape As Integer
    ''' <summary>
    ''' 0 before any read, 2 when the last shape read succeeded, 1 when it did not; GetShapePoints
    ''' skips reading points when it is 1.
    ''' </summary>
    Private rem_shape_null As Short
    ''' <summary>
    ''' Search geometry used as the spatial filter; conecta_tabla_remota does not release it, so
    ''' once created it constrains later queries on this instance until Dispose.
    ''' </summary>
    Private rem_shape_Busqueda As Integer
    ''' <summary>
    ''' Filter structure completed in establece_condicion_espacial; its method member is set earlier
    ''' by establece_shape_busqueda or establece_ventana_busqueda.
    ''' </summary>
    Private rem_filtros As declaresSDE.SE_FILTER
    Private sql_construct As declaresSDE.SE_SQL_CONSTRUCT
    ''' <summary>
    ''' Column objects in stream output order, keyed by name; MoveNext reads values from them, and
    ''' InicioEscritura, InicioActualizacion and Update use their order as the write column order.
    ''' </summary>
    Private rem_fields As Collection
    ''' <summary>
    ''' Scratch point buffer shared by GetShapeXY and ShapeCumpleCondicion; GetShapePoints may ReDim
    ''' it larger, and the larger size is then kept for later rows.
    ''' </summary>
    Private rem_Puntos() As declaresSDE.SE_POINT
    ''' <summary>
    ''' This is the 1-based position of the shape among the columns kept by lee_estructura.
    ''' </summary>
    Private rem_ColumaShape As Integer
    Private NumElementosGuardados As Integer   'Guarda el numero de shapes insertados
    Private Const m_autoFlush As Integer = 2000

    ''' <summary>
    ''' Kind of the last query; MoveNext branches on "RowID", "Caja" and "Shape", and every other
    ''' value takes the stream fetch path.
    ''' </summary>
    Private TipoQry As String
    Private mvarShape As Object
    Private mvarEnvelope As declaresSDE.SE_ENVELOPE
    Private mvarEOF As Boolean
    Private mvarShapeBusqueda As Object
    ''' <summary>
    ''' Public row image: built once by the first ejecuta_qry_remoto, filled by MoveNext and read
    ''' back by Update.
    ''' </summary>
    Private mvarFields As Fields
    Private mvarGeoDataset As GeoDataSet

    Private mvarMetodoBusqueda As Integer
    Private mvarNumPuntosFiltro As Integer
    Private mvarNumPartesFiltro As Integer
    Private mvarPartesFiltro() As Integer
    Private mvarXFiltro() As Double
    Private mvarYFiltro() As Double
    Private mvarTipoShapeFiltro As declaresSDE.TiposObjetos

    ''' <summary>
    ''' When set, MoveNext walks its rows by mvarNumeroRegistro instead of fetching, and
    ''' GetShapePoints and GetShapeXY do nothing.
    ''' </summary>
    Private mvarTabla As DataTable
    Private mvarNumeroRegistro As Integer
    Private mvarLayer_id As Integer
    Private strSeparador As String

    ''' <summary>
    ''' True between AddNew or Edit and a successful Update; while it is set, another AddNew or Edit
    ''' throws.
    ''' </summary>
    Private mvarModoAppend As Boolean
    ''' <summary>
    ''' Set by Update; Dispose and conecta_tabla_remota flush buffered writes only when it is true.
    ''' </summary>
    Private mvarAlgoTocado As Boolean

    Public Overrides ReadOnly Property fields() As Fields
        Get
            fields = mvarFields
        End Get
    End Property

    Public Property Connection() As Integer
        Get
            Connection = rem_conexion
        End Get
        Set(ByVal Value As Integer)
            ' Cerramos y reabrimos el RecordSet pq con la conexa y el RecordSet
            '   pelati comprometido el servidor empieza a tirar pelotas al suelo.
            Dispose()
            ' Marks end of data so that MoveNext does not fetch from the stream Dispose just
            ' freed; the next query clears it.
            Eof_Renamed = True
            rem_conexion = Value
        End Set
    End Property


    ''' <summary>
    ''' Starts with every native handle at 0 (none), a 101-point buffer and both EOF flags true
    ''' until a query succeeds.
    ''' </summary>
    Public Sub New()
        Try
            rem_stream = 0
            rem_layer = 0
            rem_coordref = 0
            rem_shape = 0
            rem_shape_Busqueda = 0
            ReDim rem_Puntos(100)
            Eof_Renamed = True
            mvarEOF = True
            mvarMetodoBusqueda = 0
            mvarFields = New Fields
        Catch ex As Exception
            modTrazas.ShowError("miRecordset.New", Nothing, False)
        End Try
    End Sub


    ''' <summary>
    ''' Flushes pending writes before anything is freed, because the flush needs the stream and the
    ''' stream is released last. Each handle is reset to 0, so a second call skips it. Exceptions
    ''' are swallowed.
    ''' </summary>
    Public Overrides Sub Dispose() Implements IDisposable.Dispose
        Try
            Dim s As Integer
            If mvarAlgoTocado Then
                declaresSDE.SE_stream_flush_buffered_writes(rem_stream)
            End If

            If rem_layer <> 0 Then
                declaresSDE.SE_layerinfo_free(rem_layer)
                rem_layer = 0
            End If
            If rem_coordref <> 0 Then
                declaresSDE.SE_coordref_free(rem_coordref)
                rem_coordref = 0
            End If
            If rem_shape <> 0 Then
                declaresSDE.SE_shape_free(rem_shape)
                rem_shape = 0
            End If
            If rem_shape_Busqueda <> 0 Then
                declaresSDE.SE_shape_free(rem_shape_Busqueda)
                rem_shape_Busqueda = 0
            End If

            ' The stream goes after the shapes and layer objects; its return code is kept in s but
            ' not checked.
            If rem_stream <> 0 Then
                s = declaresSDE.SE_stream_free(rem_stream)
                rem_stream = 0
            End If

            ' Drops the column binding; the next query rebuilds rem_fields.
            rem_fields = Nothing

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Stores the upper-cased table name, releases the previous row shape and stream (flushing
    ''' pending writes first), then creates a fresh shape and stream for the new table. It returns 0
    ''' or the first failing SDE code. The layer info and coordinate reference cached by crea_shape
    ''' are not refreshed here.
    ''' </summary>
    Public Function conecta_tabla_remota( _
        ByRef Tabla As String) As Integer
        Try
            Dim Error_Renamed As Integer

            rem_tabla = UCase(Tabla)
            If rem_shape <> 0 Then
                declaresSDE.SE_shape_free(rem_shape)
                rem_shape = 0
            End If
            If rem_stream <> 0 Then
                If mvarAlgoTocado Then
                    declaresSDE.SE_stream_flush_buffered_writes(rem_stream)
                End If
                declaresSDE.SE_stream_free(rem_stream)
                rem_stream = 0
            End If
            ' The stream is created only when the shape succeeded; otherwise rem_stream stays 0
            ' and the shape error is returned.
            Error_Renamed = crea_shape(rem_conexion, rem_tabla, rem_shape)
            If Error_Renamed Then
                If Error_Renamed = SE_NET_FAILURE Then
                    If rem_conexion > 0 Then
                    End If
                End If
            Else
                Error_Renamed = declaresSDE.SE_stream_create(rem_conexion, rem_stream)
                If Error_Renamed Then
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                End If
            End If
            conecta_tabla_remota = Error_Renamed
        Catch ex As Exception
            conecta_tabla_remota = -1
        End Try
    End Function


    ''' <summary>
    ''' Fills rem_shape_Busqueda with a polygon, line or point built from the part offsets and
    ''' points, and stores Metodo as the filter method. Partes and Puntos are passed by their first
    ''' element, so they must hold NumPartes and NumPuntos entries; a point uses only Puntos(0).
    ''' Rectangles and other types return -1, and SearchShape turns rectangles into polygons before
    ''' calling this.
    ''' </summary>
    Public Function establece_shape_busqueda( _
        ByRef Metodo As Integer, _
        ByRef NumPartes As Integer, _
        ByRef NumPuntos As Integer, _
        ByRef Partes() As Integer, _
        ByRef Puntos() As declaresSDE.SE_POINT, _
        ByRef TipoShape As ShapeTypeConstants) As Integer
        'Establece el shape de busqueda en el STREAM
        Try
            Dim Error_Renamed As Integer

            ' An existing search shape handle is reused and overwritten by the generate call;
            ' Error_Renamed starts at 0, so that case goes straight to generation.
            If rem_shape_Busqueda = 0 Then
                Error_Renamed = crea_shape(rem_conexion, rem_tabla, rem_shape_Busqueda)
                If Error_Renamed Then
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                End If
            End If

            If Error_Renamed = 0 Then
                If (TipoShape = ShapeTypeConstants.moShapeTypePolygon) Then
                    Error_Renamed = declaresSDE.SE_shape_generate_polygon(NumPuntos, NumPartes, Partes(0), Puntos(0), 0, 0, rem_shape_Busqueda)
                    If Error_Renamed Then
                        If Error_Renamed = SE_NET_FAILURE Then
                            If rem_conexion > 0 Then
                            End If
                        End If
                    End If
                    rem_filtros.method = Metodo

                ElseIf (TipoShape = ShapeTypeConstants.moShapeTypeLine) Then
                    Error_Renamed = declaresSDE.SE_shape_generate_line(NumPuntos, NumPartes, Partes(0), Puntos(0), 0, 0, rem_shape_Busqueda)
                    If Error_Renamed Then
                        If Error_Renamed = SE_NET_FAILURE Then
                            If rem_conexion > 0 Then
                            End If
                        End If
                    End If
                    rem_filtros.method = Metodo

                ElseIf (TipoShape = ShapeTypeConstants.moShapeTypePoint) Then
                    Error_Renamed = declaresSDE.SE_shape_generate_point(1, Puntos(0), 0, 0, rem_shape_Busqueda)
                    If Error_Renamed Then
                        If Error_Renamed = SE_NET_FAILURE Then
                            If rem_conexion > 0 Then
                            End If
                        End If
                    End If
                    rem_filtros.method = Metodo

                Else
                    Error_Renamed = -1
                    GoTo salir
                End If
            End If

            establece_shape_busqueda = Error_Renamed
            Exit Function
salir:
            establece_shape_busqueda = Error_Renamed
            Exit Function

        Catch ex As Exception
            establece_shape_busqueda = -1
        End Try
    End Function

    ''' <summary>
    ''' Acts only when no search shape exists yet: it creates one, fills it with the rectangle of
    ''' Ventana and selects method 0. If a search shape is already there, it returns 0 and leaves
    ''' that shape and method unchanged.
    ''' </summary>
    Public Function establece_ventana_busqueda(ByRef Ventana As declaresSDE.SE_ENVELOPE) As Integer
        Try
            Dim Error_Renamed As Integer
            If rem_shape_Busqueda = 0 Then
                Error_Renamed = crea_shape(rem_conexion, rem_tabla, rem_shape_Busqueda)
                If Error_Renamed Then
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                Else
                    Error_Renamed = declaresSDE.SE_shape_generate_rectangle(Ventana, rem_shape_Busqueda)
                    If Error_Renamed Then
                        If Error_Renamed = SE_NET_FAILURE Then
                            If rem_conexion > 0 Then
                            End If
                        End If
                    Else
                        rem_filtros.method = 0 'SE_FILTER_MBR_ONLY
                    End If
                End If
            End If

            establece_ventana_busqueda = Error_Renamed
        Catch ex As Exception
            establece_ventana_busqueda = -1
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 without adding a constraint when no search shape exists, so the query runs
    ''' unfiltered. Otherwise it fills the filter and registers it on the stream. The query methods
    ''' call it after SE_stream_query and the column binding and before SE_stream_execute.
    ''' </summary>
    Private Function establece_condicion_espacial() As Integer
        Try
            'Establece el shape de busqueda en el STREAM
            Dim Error_Renamed As Integer

            TipoQry = "Espacial"

            If rem_shape_Busqueda = 0 Then
                Error_Renamed = 0
            Else
                rem_filtros.table = rem_tabla
                ' For example, rem_tabla "SDOUSER.PARCELS" filters on GEOM and "CARTO.PARCELS"
                ' filters on NINTERNO; the test looks only at the start of the owner-qualified
                ' name.
                If modCadenas.Left(rem_tabla, 3) = "SDO" Then 'es una tabla oracle Spatial
                    rem_filtros.Column = "GEOM"
                Else
                    rem_filtros.Column = "NINTERNO"
                End If
                rem_filtros.filter_type = 1
                rem_filtros.Shape = rem_shape_Busqueda
                rem_filtros.truth = 1   'SE_SHAPE_OPERAND_IS_RIGHT
                rem_filtros.cbm_source = 0
                rem_filtros.cbm_object_code = 0
                rem_filtros.Relleno_table = Convert.ToChar(0)

                Error_Renamed = declaresSDE.SE_stream_set_spatial_constraints(rem_stream, 2, 0, 1, rem_filtros)
                If Error_Renamed Then
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                End If
            End If

            establece_condicion_espacial = Error_Renamed
        Catch ex As Exception
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Always rereads the table structure through lee_estructura and overwrites the caller's Campos
    ''' with it, then asks the stream for those columns under condicion_where. It binds each column,
    ''' adds the spatial constraint, executes, builds mvarFields on first use and loads the first
    ''' row through MoveNext. It returns 0 on success.
    ''' </summary>
    Public Function ejecuta_qry_remoto(ByRef Campos As Collection, ByRef condicion_where As String) As Integer
        Try
            Dim Campo As Campo
            Dim Error_Renamed As Integer
            TipoQry = "QryRemoto"
            Campos = lee_estructura(rem_conexion, rem_tabla)

            'ahora añado los campos de la tabla
            Dim Fields(Campos.Count + 1) As String
            Fields(0) = "NINTERNO"


            Dim n As Integer
            For n = 1 To Campos.Count
                Campo = Campos.Item(n)
                ' The FEATUREID entry that lee_estructura appends last is requested as SE_ROW_ID,
                ' so the last stream column carries the row id.
                If Campo.Name = "FEATUREID" Then
                    Fields(n) = "SE_ROW_ID"
                Else
                    Fields(n) = Campo.FieldName
                End If
            Next

            ' Each column name is copied into unmanaged ANSI memory so that its address can be
            ' passed in the native array.
            Dim aux_fields(Campos.Count + 1) As IntPtr
            Dim j As Integer
            For j = 1 To Campos.Count
                aux_fields(j) = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(Fields(j))
            Next

            Dim ptr(2) As IntPtr
            ' Single-table list: the pointer to the table name is written into the unmanaged block
            ' that sql_construct.ptr_tables points to.
            ptr(0) = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(rem_tabla)
            sql_construct.num_tables = 1
            sql_construct.ptr_tables = System.Runtime.InteropServices.Marshal.AllocHGlobal(10)
            System.Runtime.InteropServices.Marshal.WriteIntPtr(sql_construct.ptr_tables, ptr(0))

            sql_construct.where = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(condicion_where)

            Error_Renamed = declaresSDE.SE_stream_query(rem_stream, _
                            CShort(Campos.Count), _
                            aux_fields(1), _
                            sql_construct)

            ' The where string, the table block, the table name and every column name are released
            ' right after SE_stream_query, whether it succeeded or failed.
            System.Runtime.InteropServices.Marshal.FreeHGlobal(sql_construct.where)
            System.Runtime.InteropServices.Marshal.FreeHGlobal(sql_construct.ptr_tables)
            System.Runtime.InteropServices.Marshal.FreeHGlobal(ptr(0))

            For j = 1 To Campos.Count
                System.Runtime.InteropServices.Marshal.FreeHGlobal(aux_fields(j))
            Next

            ' A query result of -407 is handled like success here, the same as in lee_estructura.
            If Error_Renamed <> 0 And Not Error_Renamed = -407 Then
                If Error_Renamed = SE_NET_FAILURE Then
                    If rem_conexion > 0 Then
                    End If
                End If
                CodigoError = Error_Renamed
            Else 'Es un select
                ' Rebuilt keyed by Name; a duplicate name makes Collection.Add throw, which the
                ' Catch turns into -1.
                rem_fields = New Collection

                For n = 1 To Campos.Count  'por cada campo
                    Campo = Campos.Item(n)
                    rem_fields.Add(Campo, Campo.Name)
                    'hay que unirlo al strem con objetos de clas campo
                    Error_Renamed = Campo.BindOutputColumn(rem_stream, CShort(n))
                    If Error_Renamed Then
                        If Error_Renamed = SE_NET_FAILURE Then
                            If rem_conexion > 0 Then
                            End If
                        End If
                        CodigoError = Error_Renamed
                        ejecuta_qry_remoto = Error_Renamed
                        GoTo salir
                    End If
                Next
                'hay que cargar el shape

                Error_Renamed = establece_condicion_espacial()
                ' Execute runs only when the spatial constraint was accepted; otherwise that error
                ' becomes the result.
                If Error_Renamed = 0 Then Error_Renamed = declaresSDE.SE_stream_execute(rem_stream)
                If Error_Renamed Then
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                    CodigoError = Error_Renamed
                Else
                    'partimos en dos el proceso
                    ' 1 obtenemos la estructura una vez que ejecutemos el SE_stream_execute()
                    ' 2 hacemos las operaciones habituales con el fecht
                    If mvarFields.Count = 0 Then
                        ' The public field list is built only when it is empty, so later queries
                        ' on the same instance reuse it and must return the same column names.
                        ' FEATUREID and SHAPE are added after the table columns.
                        Dim FieldAux As Field
                        For Each Campo In rem_fields
                            If Campo.Name <> "NINTERNO" Then
                                FieldAux = New Field
                                With FieldAux
                                    .name = Campo.FieldName
                                    .Type = Campo.COFieldType
                                    .DefinedSize = Campo.DefinedSize
                                    .NumericScale = Campo.NumericScale
                                    mvarFields.Add(FieldAux)
                                End With
                            End If
                        Next Campo
                        FieldAux = New Field
                        FieldAux.name = "FEATUREID"
                        FieldAux.Type = FieldTypeConstants.moLong
                        FieldAux.DefinedSize = 20
                        mvarFields.Add(FieldAux)

                        FieldAux = New Field
                        FieldAux.name = "SHAPE"
                        ' SHAPE takes the dataset's shape type and later holds the object MoveNext
                        ' builds with ShapeCreate2.
                        FieldAux.Type = mvarGeoDataset.ShapeType
                        mvarFields.Add(FieldAux)
                    End If

                    ' Clearing the flag lets the MoveNext call below fetch the first row; MoveNext
                    ' then sets mvarEOF.
                    Eof_Renamed = False

                    CodigoError = 0
                    ' Muevete al primer elemento con la variable Shape ya cargada
                    Me.MoveNext()

                End If
            End If
            ejecuta_qry_remoto = Error_Renamed


        Catch ex As Exception
            CodigoError = -1
            ejecuta_qry_remoto = -1
        End Try
        ' Skips the salir label; the GoTo salir on a bind failure returns the code set just before
        ' the jump.
        Exit Function
salir:
    End Function


    ''' <summary>
    ''' Fetches a single row by row id with SE_stream_fetch_row. Here the NINTERNO placeholder is
    ''' sent as column 1, so table column n is bound at n+1. Campos is read from the table only when
    ''' Nothing. Because TipoQry becomes "RowID", the next MoveNext ends the set.
    ''' </summary>
    Public Function ejecuta_qry_RowID_viejo(ByRef Campos As Collection, ByRef RowId As Integer) As Integer
        Try
            Dim Campo As Field  'Campo
            Dim Error_Renamed As Integer
            Dim n As Integer
            TipoQry = "RowID"

            If Campos Is Nothing Then
                Campos = lee_estructura(rem_conexion, rem_tabla)
            End If

            'ahora añado los campos de la tabla
            Dim Fields(Campos.Count + 1) As String
            Fields(0) = "NINTERNO"  'siempre los pongo

            For n = 1 To Campos.Count
                Campo = Campos.Item(n)
                ' NINTERNO and FEATUREID entries are both requested as the row id.
                If Campo.Name = "NINTERNO" Or Campo.Name = "FEATUREID" Then  'siempre los pongo
                    Fields(n) = "SE_ROW_ID"
                Else
                    Fields(n) = Campo.Name
                End If
            Next

            Dim aux_fields(Campos.Count + 1) As IntPtr

            Dim h As Integer
            ' Count+1 names are marshalled, from the placeholder at 0 to the last column, matching
            ' the count passed to SE_stream_fetch_row.
            For h = 0 To Campos.Count
                aux_fields(h) = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(Fields(h))
            Next

            rem_fields = New Collection

            For n = 1 To Campos.Count  'por cada campo

                Campo = Campos.Item(n)
                rem_fields.Add(Campo, Campo.Name)
                'hay que unirlo al stream con objetos de clase campo; tiene introinsecamente el buffer
                Error_Renamed = Campo.BindOutputColumn(rem_stream, CShort(n + 1))
                If Error_Renamed Then
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                    CodigoError = Error_Renamed
                    ejecuta_qry_RowID_viejo = Error_Renamed
                    GoTo salir
                End If
            Next
            'campos.count-1 xq el primero es el nombre del layer
            Error_Renamed = declaresSDE.SE_stream_fetch_row(rem_stream, rem_tabla, RowId, CShort(Campos.Count + 1), aux_fields(0))

            ' Names are released right after the fetch, before its result is examined.
            For h = 0 To Campos.Count
                System.Runtime.InteropServices.Marshal.FreeHGlobal(aux_fields(h))
            Next

            If Error_Renamed Then
                If Error_Renamed = SE_NET_FAILURE Then
                    If rem_conexion > 0 Then
                    End If
                End If
                CodigoError = Error_Renamed
            Else
                'calculamos el resto de flags que nos sobran
                Eof_Renamed = False
                mvarEOF = False
                CodigoError = 0

                If rem_shape <> 0 Then
                    'cogemos el shape
                    Error_Renamed = declaresSDE.SE_stream_get_shape(rem_stream, 1, rem_shape)
                    If Error_Renamed = 0 Then
                        rem_shape_null = 2
                    ElseIf Error_Renamed = -1004 Then
                        rem_shape_null = 1
                    Else
                        rem_shape_null = 1
                        If Error_Renamed = SE_NET_FAILURE Then
                            If rem_conexion > 0 Then
                            End If
                        End If
                        CodigoError = Error_Renamed
                    End If
                End If

            End If
            ejecuta_qry_RowID_viejo = Error_Renamed
        Catch ex As Exception
            CodigoError = -1
            Return -1
        End Try
salir:
    End Function


    ''' <summary>
    ''' Runs arbitrary SQL on a newly created stream. It counts and describes the result columns,
    ''' builds a Field for each, binds it at its 1-based result position and keys rem_fields by
    ''' column name. It then executes and loads the first row. The first failing SDE code is
    ''' returned and also kept in CodigoError.
    ''' </summary>
    Public Function ejecuta_qry_alfa(ByRef Sentencia_sql As String) As Integer
        Try


            Dim Error_Renamed As Integer
            TipoQry = "Alfa"

            ' The new stream handle is stored in rem_stream.
            Error_Renamed = declaresSDE.SE_stream_create(rem_conexion, rem_stream)
            If Error_Renamed Then
                If Error_Renamed = SE_NET_FAILURE Then
                    If rem_conexion > 0 Then
                    End If
                End If
                CodigoError = Error_Renamed
                ejecuta_qry_alfa = Error_Renamed
                GoTo salir
            End If


            Error_Renamed = declaresSDE.SE_stream_prepare_sql(rem_stream, Sentencia_sql)
            If Error_Renamed Then
                If Error_Renamed = SE_NET_FAILURE Then
                    If rem_conexion > 0 Then
                    End If
                End If
                CodigoError = Error_Renamed
                ejecuta_qry_alfa = Error_Renamed
                GoTo salir
            End If


            'ahora termos que atar las variables a los valores

            Dim a_column_count As Short
            Error_Renamed = declaresSDE.SE_stream_num_result_columns(rem_stream, a_column_count)

            If Error_Renamed Then
                If Error_Renamed = SE_NET_FAILURE Then
                    If rem_conexion > 0 Then
                    End If
                End If
                CodigoError = Error_Renamed
                ejecuta_qry_alfa = Error_Renamed
                GoTo salir
            End If

            rem_fields = New Collection
            Dim Campo As Field
            Dim Columnas As declaresSDE.SE_COLUMN_DEF

            Dim i As Short
            For i = 1 To a_column_count  'por cada campo

                ' The Field is built and added even when describe fails; binding is then skipped
                ' and the loop exits with that code.
                Error_Renamed = declaresSDE.SE_stream_describe_column(rem_stream, i, Columnas)

                Campo = New Field
                Campo.name = Columnas.column_name
                Campo.Type = Columnas.sde_type
                Campo.DefinedSize = Columnas.Size
                Campo.NumericScale = Columnas.decimal_digits


                rem_fields.Add(Campo, Campo.Name)

                If Error_Renamed = 0 Then Error_Renamed = Campo.BindOutputColumn(rem_stream, i)
                If Error_Renamed Then
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                    CodigoError = Error_Renamed
                    ejecuta_qry_alfa = Error_Renamed
                    GoTo salir
                End If
            Next

            Error_Renamed = declaresSDE.SE_stream_execute(rem_stream)

            If Error_Renamed Then
                If Error_Renamed = SE_NET_FAILURE Then
                    If rem_conexion > 0 Then
                    End If
                End If
                CodigoError = Error_Renamed
            Else
                'calculamos el resto de flags que nos sobran
                Eof_Renamed = False
                CodigoError = 0
                ' Muevete al primer elemento.
                Me.MoveNext()

            End If
            ejecuta_qry_alfa = Error_Renamed
        Catch ex As Exception
            CodigoError = -1
            ejecuta_qry_alfa = -1
        End Try
        Exit Function
salir:

    End Function

    ''' <summary>
    ''' Advances the cursor. A RowID set ends at once. When mvarTabla is set, "Caja" steps through
    ''' its rows and "Shape" skips rows until ShapeCumpleCondicion accepts one. Every other case
    ''' fetches from the stream, rebuilds the geometry and copies the values into mvarFields.
    ''' Reaching the end, a fetch error or an exception disposes all native handles.
    ''' </summary>
    Public Overrides Sub MoveNext()

        Dim miCampo As Campo
        Dim Error_Renamed As Integer
        'Esta función no debe recibir los Move, debe ser utilizado un Index

        Try

            ' A RowID query loaded its only row during fetch_row, so the first MoveNext ends the
            ' set.
            If TipoQry = "RowID" Then
                Eof_Renamed = True
                mvarEOF = True
                Dispose()
                Exit Sub

            ElseIf TipoQry = "Caja" Then
                If Not mvarTabla Is Nothing Then
                    ' For example, with 3 rows and the index at 2, the index becomes 3, 3 >= 3,
                    ' and the set ends.
                    mvarNumeroRegistro += 1
                    If mvarNumeroRegistro >= mvarTabla.Rows.Count Then
                        Eof_Renamed = True
                        Me.Dispose()
                    Else
                        For Each miCampo In rem_fields
                            miCampo.setRow(mvarTabla.Rows.Item(mvarNumeroRegistro))
                        Next
                    End If
                    Exit Sub
                End If

            ElseIf TipoQry = "Shape" Then
                ' Rows are skipped until one passes ShapeCumpleCondicion; running past the last
                ' row ends the set without loading a row.
                Dim EsteShapeSi As Boolean = False
                If Not mvarTabla Is Nothing Then
                    Do While EsteShapeSi = False
                        mvarNumeroRegistro += 1
                        If mvarNumeroRegistro >= mvarTabla.Rows.Count Then
                            Eof_Renamed = True
                            Me.Dispose()
                            Exit Sub
                        End If

                        EsteShapeSi = ShapeCumpleCondicion()
                    Loop

                    For Each miCampo In rem_fields
                        miCampo.setRow(mvarTabla.Rows.Item(mvarNumeroRegistro))
                    Next
                    Exit Sub
                End If
            End If

            If Not Eof_Renamed Then

                ' Muevete al primer elemento.
                Error_Renamed = declaresSDE.SE_stream_fetch(rem_stream)

                ' Any nonzero result from the fetch, including the end of the rows, is treated as
                ' end of data: the code goes to CodigoError and the handles are freed.
                If Error_Renamed Then
                    Eof_Renamed = True
                    mvarEOF = Eof_Renamed
                    CodigoError = Error_Renamed
                    Me.Dispose()
                    Exit Sub
                End If

                ' The shape comes from column rem_ColumaShape. -1004 marks the shape as absent
                ' without setting CodigoError, so GetShapePoints then returns empty counts.
                If rem_shape <> 0 Then
                    'cogemos el shape
                    Error_Renamed = declaresSDE.SE_stream_get_shape(rem_stream, CShort(rem_ColumaShape), rem_shape)
                    If Error_Renamed = 0 Then
                        rem_shape_null = 2
                    ElseIf Error_Renamed = -1004 Then
                        rem_shape_null = 1
                    Else
                        rem_shape_null = 1
                        CodigoError = Error_Renamed
                    End If
                End If


                'cargamos el resto de formas
                Dim numpartes As Integer, NumPuntos As Integer
                ' These start at 11 parts and 101 points; GetShapePoints grows Partes and
                ' GetShapeXY grows the X and Y arrays when a shape is larger.
                Dim Partes(10) As Integer
                Dim XPoints(100) As Double
                Dim YPoints(100) As Double

                GetShapeXY(numpartes, NumPuntos, Partes, XPoints, YPoints)
                ' The geometry object is built from the points just read, using the dataset's
                ' shape type.
                mvarShape = GeomShapeLib.ShapeCreate2(mvarGeoDataset.ShapeType, numpartes, NumPuntos, Partes, XPoints, YPoints)

                mvarEOF = False

                ' Values are copied by FieldName into mvarFields; NINTERNO is skipped, and
                ' FEATUREID is copied the same way as the other columns.
                For Each miCampo In rem_fields
                    If miCampo.Name = "NINTERNO" Then
                        'el campo nInterno este ya lo tenemos en el featureid
                    ElseIf miCampo.Name = "FEATUREID" Then
                        mvarFields.Item(miCampo.FieldName).Value = miCampo.Value
                    Else
                        mvarFields.Item(miCampo.FieldName).Value = miCampo.Value
                    End If
                Next
                mvarFields.Item("SHAPE").Value = mvarShape

                mvarEOF = Eof_Renamed

            Else
                ' Once Eof_Renamed is set, calls only refresh mvarEOF; nothing is fetched.
                mvarEOF = True
            End If

        Catch ex As Exception
            ' On an exception the error is traced, CodigoError becomes -1 and the handles are
            ' freed, which ends the set.
            modTrazas.ShowError("RecordSet.MoveNext", Nothing, False)
            CodigoError = -1
            Eof_Renamed = True
            Me.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Reads the column definitions of the table with SE_table_describe and returns one Campo per
    ''' supported column, in table order, followed by a synthetic FEATUREID. It also records where
    ''' the shape column falls in that list. On an SDE error other than -407 it records the code and
    ''' returns an empty collection.
    ''' </summary>
    Private Function lee_estructura( _
                ByRef pri_conexion As Integer, _
                ByRef layer As String) As Collection

        Try
            Dim Error_Renamed As Integer
            Dim Campos As New Collection
            Dim Columnas As declaresSDE.SE_COLUMN_DEF
            Dim Columnas_Count As Short
            Dim Columnas_Array As Integer
            Dim Columnas_ptr As Integer
            Dim j As Integer

            Error_Renamed = declaresSDE.SE_table_describe(pri_conexion, layer, Columnas_Count, Columnas_Array)

            Columnas_ptr = Columnas_Array
            If Error_Renamed <> 0 And Not Error_Renamed = -407 Then
                If Error_Renamed = SE_NET_FAILURE Then
                    If rem_conexion > 0 Then
                    End If

                End If
                CodigoError = Error_Renamed
            Else

                Dim campo As Campo
                For j = 0 To Columnas_Count - 1
                    ' Each column definition is copied out of the native array into the Columnas
                    ' structure.
                    declaresSDE.CopyMemory(Columnas, Columnas_ptr, Microsoft.VisualBasic.Len(Columnas))
                    Columnas_ptr = Columnas_ptr + Microsoft.VisualBasic.Len(Columnas) + Microsoft.VisualBasic.Len(Columnas_ptr)


                    campo = New Campo
                    campo.FieldName = Columnas.column_name
                    campo.FieldType = Columnas.sde_type
                    campo.DefinedSize = Columnas.Size
                    campo.NumericScale = Columnas.decimal_digits

                    ' Only string, smallint, integer, float, double and shape columns are kept;
                    ' any other type is left out of the list and therefore out of every query and
                    ' write.
                    If campo.FieldType = declaresSDE.SE_STRING_TYPE _
                            Or campo.FieldType = declaresSDE.SE_SMALLINT_TYPE _
                            Or campo.FieldType = declaresSDE.SE_INTEGER_TYPE _
                            Or campo.FieldType = declaresSDE.SE_FLOAT_TYPE _
                            Or campo.FieldType = declaresSDE.SE_DOUBLE_TYPE _
                            Or campo.FieldType = declaresSDE.SE_SHAPE_TYPE Then
                        Campos.Add(campo)
                    End If

                    ' For example, columns NAME (string), ALTA (date) and SHAPE keep NAME at 1 and
                    ' SHAPE at 2, because the date is skipped, so rem_ColumaShape becomes 2 and
                    ' FEATUREID lands at 3.
                    If (campo.FieldType = declaresSDE.SE_SHAPE_TYPE) Then
                        ' The shape was just added, so its place in Campos is its stream position.
                        rem_ColumaShape = Campos.Count
                    End If
                Next

                ' FEATUREID is always last. Update and InicioEscritura leave the last entry out of
                ' what they write, and ejecuta_qry_remoto maps it to SE_ROW_ID.
                campo = New Campo
                campo.FieldName = "FEATUREID"
                campo.FieldType = declaresSDE.SE_INTEGER_TYPE
                campo.DefinedSize = 20
                Campos.Add(campo)
                ' The native descriptions are released only on this success path, after every
                ' definition has been copied.
                declaresSDE.SE_table_free_descriptions(Columnas_Array)
            End If

            lee_estructura = Campos

        Catch ex As Exception
            ' An exception yields an empty collection, so callers bind no columns.
            CodigoError = -1
            lee_estructura = New Collection
        End Try
    End Function


    ''' <summary>
    ''' Copies the part offsets and points of rem_shape into the caller's arrays, growing them when
    ''' too small. It returns 0 on success (the function's default) and -2000 at end of data or when
    ''' the shape has no parts or points. A point-read failure returns that SDE code with both
    ''' counts reset to 0. When rem_shape_null is 1, it returns 0 with both counts at 0, and it does
    ''' nothing at all while mvarTabla is set.
    ''' </summary>
    Public Function GetShapePoints(ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef Puntos() As declaresSDE.SE_POINT) As Integer
        Try

            Dim Error_Renamed As Integer
            If mvarTabla Is Nothing Then

                NumPartes = 0
                NumPuntos = 0
                If Eof_Renamed Then
                    GetShapePoints = -2000
                    Exit Function
                End If

                'numparte cota maxima 1000puntos * 4bytes/punto = 4000bytes
                If rem_shape_null <> 1 Then
                    ' A part-count failure is recorded in CodigoError, and the method continues
                    ' with whatever NumPartes holds.
                    Error_Renamed = declaresSDE.SE_shape_get_num_parts(rem_shape, 0, NumPartes)
                    If Error_Renamed Then
                        If Error_Renamed = SE_NET_FAILURE Then
                            If rem_conexion > 0 Then
                            End If

                        End If
                        CodigoError = Error_Renamed
                    End If

                    If NumPartes <> 0 Then

                        Error_Renamed = declaresSDE.SE_shape_get_num_points(rem_shape, 0, 0, NumPuntos)
                        If Error_Renamed Then
                            If Error_Renamed = SE_NET_FAILURE Then
                                If rem_conexion > 0 Then
                                End If
                            End If
                            CodigoError = Error_Renamed
                        End If

                        If NumPuntos <> 0 Then
                            ' For example, 12 parts against UBound 10 gives Partes(13), and 150
                            ' points against UBound 100 gives Puntos(200). No Preserve is needed
                            ' because the next call fills both arrays.
                            If NumPartes > UBound(Partes) Then
                                ReDim Partes(NumPartes + 1)
                            End If

                            If NumPuntos > UBound(Puntos) Then
                                ReDim Puntos(NumPuntos + 50)
                            End If

                            'obtenemos los datos
                            Error_Renamed = declaresSDE.SE_shape_get_all_points(rem_shape, _
                                            2, 0, _
                                            Partes(0), Puntos(0), 0, 0)

                            ' On failure both counts are reset, so callers copy nothing.
                            If Error_Renamed Then
                                If Error_Renamed = SE_NET_FAILURE Then
                                    If rem_conexion > 0 Then
                                    End If
                                End If
                                NumPartes = 0
                                NumPuntos = 0
                                GetShapePoints = Error_Renamed
                                CodigoError = Error_Renamed
                            End If
                        Else
                            GetShapePoints = -2000
                        End If
                    Else
                        GetShapePoints = -2000
                    End If
                End If

            Else

            End If
        Catch ex As Exception
            NumPartes = 0
            NumPuntos = 0
            CodigoError = -1
            GetShapePoints = -1
        End Try
    End Function

    ''' <summary>
    ''' Reads the points into the shared rem_Puntos through GetShapePoints, then splits them into
    ''' the caller's X and Y arrays and returns the GetShapePoints code. With counts of 0 nothing is
    ''' copied, and it does nothing while mvarTabla is set.
    ''' </summary>
    Public Function GetShapeXY(ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef X() As Double, ByRef Y() As Double) As Integer

        Try
            Dim Punto As Integer
            Dim Error_Renamed As Integer

            If mvarTabla Is Nothing Then
                ' rem_Puntos is passed ByRef, so a ReDim inside GetShapePoints leaves this field
                ' pointing at the larger buffer.
                Error_Renamed = GetShapePoints(NumPartes, NumPuntos, Partes, rem_Puntos)
                ' For example, 150 points against UBound 100 resizes X and Y to indices 0 through
                ' 151.
                If NumPuntos > UBound(X) Then
                    ReDim X(NumPuntos + 1)
                    ReDim Y(NumPuntos + 1)
                End If
                For Punto = 0 To NumPuntos - 1
                    X(Punto) = rem_Puntos(Punto).X
                    Y(Punto) = rem_Puntos(Punto).Y
                Next
                If Error_Renamed Then
                    CodigoError = Error_Renamed
                End If
                GetShapeXY = Error_Renamed
            Else
            End If

        Catch ex As Exception
            CodigoError = -1
            GetShapeXY = -1
        End Try
    End Function


    ''' <summary>
    ''' Builds a byte array in which index 0 is unused, the characters sit at 1 through Len and a
    ''' zero follows. "AB" gives five bytes with the characters at 1 and 2 and the zero at 3. A
    ''' character whose Asc value exceeds 255 raises an overflow that the empty Catch swallows,
    ''' leaving the rest of the array unfilled.
    ''' </summary>
    Private Sub StrAsByte(ByVal Texto As String, ByRef lByte() As Byte)
        Try
            Dim i As Integer

            ReDim lByte(Texto.Length + 2)
            For i = 1 To Len(Texto)
                lByte(i) = Asc(Mid(Texto, i, 1))
            Next i
            lByte(Len(Texto) + 1) = 0

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Joins the current column values as " NAME = value," pairs; two columns A=1 and B=x give " A
    ''' = 1, B = x". An empty rem_fields returns Nothing, and an exception, for example when
    ''' rem_fields is Nothing, returns the fixed error text.
    ''' </summary>
    Private Function DameCampos() As String
        Try
            Dim Campos As String
            Dim x As Integer
            If rem_fields.Count >= 1 Then
                For x = 1 To rem_fields.Count
                    Campos = Campos & " " & rem_fields(x).Name & " = " & rem_fields(x).Value
                    If x <> rem_fields.Count Then
                        Campos = Campos & ","
                    End If
                Next
            End If
            DameCampos = Campos
        Catch ex As Exception
            DameCampos = "(Error en la lectura de campos)"
        End Try
    End Function


    ''' <summary>
    ''' Builds a query-info object: the table from rem_tabla, the NINTERNO placeholder plus every
    ''' column, an optional where clause and an optional ORDER BY. It runs the query on the stream,
    ''' then binds each table column at u+1, adds the spatial constraint, executes and loads the
    ''' first row. Each SDE failure returns its code at once and also stores it in CodigoError.
    ''' </summary>
    Public Function ejecuta_qry_remoto_ordenado(ByVal tabla As String, ByRef Campos As Collection, ByRef condicion_where As String, ByVal orden As String, ByRef colCamposOrden As Collection) As Integer
        Dim Error_Renamed As Integer
        Try
            Dim qi_id As Integer
            TipoQry = "QryRemotoOrdenado"

            Error_Renamed = declaresSDE.SE_queryinfo_create(qi_id)
            If Error_Renamed <> 0 Then
                CodigoError = Error_Renamed
                ejecuta_qry_remoto_ordenado = Error_Renamed
                Exit Function
            End If
            Dim ptr(2) As IntPtr
            ptr(0) = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(rem_tabla)
            Error_Renamed = declaresSDE.SE_queryinfo_set_tables(qi_id, 1, ptr(0), ptr(1))

            If Error_Renamed <> 0 Then
                CodigoError = Error_Renamed
                ejecuta_qry_remoto_ordenado = Error_Renamed
                Exit Function
            End If
            'ahora cargo los campos a seleccionar
            If Campos Is Nothing Then
                ' Campos is read from the table only when the caller passed Nothing.
                Campos = lee_estructura(rem_conexion, rem_tabla)
            End If

            'ahora añado los campos de la tabla
            Dim Fields(Campos.Count + 1) As String
            Dim Campo As Field
            Dim u As Integer
            Dim count_col As Integer

            Fields(0) = "NINTERNO"  'este es para controlar, no es un campo de la tabla. Realmente ntra primera col tiene desplazamiento 1 y no necesitamos añadirlo
            For u = 1 To Campos.Count
                Campo = Campos.Item(u)
                If Campo.Name = "NINTERNO" Or Campo.Name = "FEATUREID" Then  'siempre los pongo
                    Fields(u) = "SE_ROW_ID"
                Else
                    Fields(u) = Campo.Name
                End If
            Next

            Dim aux_fields(Campos.Count + 1) As IntPtr

            For u = 0 To Campos.Count
                aux_fields(u) = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(Fields(u))
            Next
            ' The placeholder counts as column 1, so 4 Campos give 5 names, with the table columns
            ' at stream positions 2 to 5.
            count_col = Campos.Count + 1    'para el nombre de las columnas

            'suponiendo aux_fields a 0 indica que empiezo por la primera (espero)
            Error_Renamed = declaresSDE.SE_queryinfo_set_columns(qi_id, count_col, aux_fields(0))
            If Error_Renamed <> 0 Then
                CodigoError = Error_Renamed
                ejecuta_qry_remoto_ordenado = Error_Renamed
                Exit Function
            End If

            ' The where clause is sent only when it is non-empty, so an empty condition selects
            ' every row.
            If Len(condicion_where) > 0 Then
                'la funcion requiere la exp. where: "  where xxxx"
                Error_Renamed = declaresSDE.SE_queryinfo_set_where_clause(qi_id, condicion_where)
                If Error_Renamed <> 0 Then
                    CodigoError = Error_Renamed
                    ejecuta_qry_remoto_ordenado = Error_Renamed
                    Exit Function
                End If
            End If

            'la orden de la Select
            If Not colCamposOrden Is Nothing Then
                Dim ordenado As String
                For Each Campo In colCamposOrden
                    ordenado = ordenado & Campo.Name & ", "
                Next
                ' For example, ordering fields A and B with orden "desc" give "A, B, " trimmed to
                ' "A, B", and the clause becomes "ORDER BY A, B DESC".
                ordenado = modCadenas.Left(ordenado, Len(ordenado) - 2)
                Error_Renamed = declaresSDE.SE_queryinfo_set_by_clause(qi_id, "ORDER BY " & ordenado & " " & UCase(orden))
                If Error_Renamed <> 0 Then
                    CodigoError = Error_Renamed
                    ejecuta_qry_remoto_ordenado = Error_Renamed
                    Exit Function
                End If
            End If
            'cojo los campos elegidos y los meto en el QI
            Error_Renamed = declaresSDE.SE_stream_query_with_info(rem_stream, qi_id)
            ' A failure of the query itself returns here, before any column is bound.
            If Error_Renamed <> 0 Then
                CodigoError = Error_Renamed
                ejecuta_qry_remoto_ordenado = Error_Renamed
                Exit Function
            End If


            If Error_Renamed <> 0 And Not Error_Renamed = -407 Then
                If Error_Renamed = SE_NET_FAILURE Then
                    If rem_conexion > 0 Then
                    End If
                End If
                CodigoError = Error_Renamed
            Else 'Es un select

                rem_fields = New Collection

                For u = 1 To Campos.Count  'por cada campo
                    Campo = Campos.Item(u)
                    rem_fields.Add(Campo, Campo.Name)
                    'hay que unirlo al strem con objetos de clase campo
                    Error_Renamed = Campo.BindOutputColumn(rem_stream, CShort(u + 1))
                    If Error_Renamed Then
                        If Error_Renamed = SE_NET_FAILURE Then
                            If rem_conexion > 0 Then
                            End If
                        End If
                        CodigoError = Error_Renamed
                        ejecuta_qry_remoto_ordenado = Error_Renamed
                        Exit Function
                    End If
                Next
                'hay que cargar el shape
                Error_Renamed = establece_condicion_espacial()

                ' Execute runs only when the spatial constraint was accepted, the same as in
                ' ejecuta_qry_remoto.
                If Error_Renamed = 0 Then Error_Renamed = declaresSDE.SE_stream_execute(rem_stream)

                If Error_Renamed Then
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                    CodigoError = Error_Renamed
                Else
                    'calculamos el resto de flags que nos sobran
                    Eof_Renamed = False
                    CodigoError = 0
                    ' Muevete al primer elemento.
                    Me.MoveNext()

                End If

            End If
            ejecuta_qry_remoto_ordenado = Error_Renamed

        Catch ex As Exception
            Error_Renamed = -1
            CodigoError = Error_Renamed
            ejecuta_qry_remoto_ordenado = Error_Renamed
        End Try
    End Function

    ''' <summary>
    ''' Maps a .NET type to the integer codes below through its TypeCode; Int32 and Decimal share a
    ''' code, and any unlisted type returns the default 0.
    ''' </summary>
    Private Function GetMiTipo(ByVal sType As Type) As Integer

        Try

            Select Case System.Type.GetTypeCode(sType)
                Case TypeCode.Double
                    GetMiTipo = 4
                Case TypeCode.Single
                    GetMiTipo = 3
                Case TypeCode.Int16
                    GetMiTipo = 1
                Case TypeCode.Int32, TypeCode.Decimal
                    GetMiTipo = 2
                Case TypeCode.Char, TypeCode.String
                    GetMiTipo = 5
                Case TypeCode.DateTime
                    GetMiTipo = 7
            End Select
        Catch ex As Exception
            CodigoError = -1
        End Try

    End Function
    ''' <summary>
    ''' Matches a type name against the TypeCode names ("Double", "Int32" and so on) plus
    ''' "Varchar2"; unlike the Type overload it also maps Int64, and unmatched names return 0.
    ''' </summary>
    Private Function GetMiTipo(ByVal nType As String) As Integer

        Try

            Select Case nType
                Case TypeCode.Double.ToString
                    GetMiTipo = 4

                Case TypeCode.Single.ToString
                    GetMiTipo = 3

                Case TypeCode.Int16.ToString
                    GetMiTipo = 1

                Case TypeCode.Int32.ToString, TypeCode.Int64.ToString, TypeCode.Decimal.ToString
                    GetMiTipo = 2

                Case TypeCode.String.ToString, TypeCode.Char.ToString, "Varchar2"
                    GetMiTipo = 5

                Case TypeCode.DateTime.ToString
                    GetMiTipo = 7


            End Select


        Catch ex As Exception
            CodigoError = -1
        End Try

    End Function

    ''' <summary>
    ''' Creates the layer info and coordinate reference only once per instance, filling them from
    ''' the layer of Tabla, then creates a new shape bound to that coordinate reference in Shape. It
    ''' returns 0, or the first failing SDE code, which it also stores in CodigoError. Because the
    ''' layer objects are cached, later calls create only the shape.
    ''' </summary>
    Private Function crea_shape(ByVal pri_conexion As Integer, ByVal Tabla As String, ByRef Shape As Integer) As Integer

        Try
            Dim Error_Renamed As Integer

            If rem_layer = 0 Then
                Error_Renamed = declaresSDE.SE_layerinfo_create(0, rem_layer)
                If Error_Renamed Then
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                    CodigoError = Error_Renamed
                    crea_shape = Error_Renamed
                    Exit Function
                End If

                ' Layer information is requested for Tabla with NINTERNO as the column name.
                Error_Renamed = declaresSDE.SE_layer_get_info(pri_conexion, Tabla, "NINTERNO", rem_layer)
                If Error_Renamed Then
                    ShowError("crea_shape.SE_layer_get_info.(Tabla:" & Tabla & ")", Nothing, False)
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                    CodigoError = Error_Renamed
                    crea_shape = Error_Renamed
                    Exit Function
                End If
            End If

            If rem_coordref = 0 Then

                Error_Renamed = declaresSDE.SE_coordref_create(rem_coordref)
                If Error_Renamed Then
                    ShowError("crea_shape.SE_coordref_create.(Tabla:" & Tabla & ")", Nothing, False)
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                    CodigoError = Error_Renamed
                    crea_shape = Error_Renamed
                    Exit Function
                End If
                'hay que cargar las coordenadas de las coord reference
                Error_Renamed = declaresSDE.SE_layerinfo_get_coordref(rem_layer, rem_coordref)
                ' The coordinate reference is filled from the cached layer info, so every shape
                ' created afterwards uses that layer's coordinate system.
                If Error_Renamed Then
                    ShowError("crea_shape.SE_layerinfo_get_coordref.(Tabla:" & Tabla & ")", Nothing, False)
                    If Error_Renamed = SE_NET_FAILURE Then
                        If rem_conexion > 0 Then
                        End If
                    End If
                    CodigoError = Error_Renamed
                    crea_shape = Error_Renamed
                    Exit Function
                End If

            End If

            '3) crea un objeto shape (SE-SHAPE) llamando sólo una vez para cada stream
            '   un parte de memoria que se llena llamandola otra vez.
            Error_Renamed = declaresSDE.SE_shape_create(rem_coordref, Shape)
            If Error_Renamed Then
                ShowError("crea_shape.SE_shape_create.(Tabla:" & Tabla & ")", Nothing, False)
                If Error_Renamed = SE_NET_FAILURE Then
                    If rem_conexion > 0 Then
                    End If
                End If
                CodigoError = Error_Renamed
                crea_shape = Error_Renamed
                Exit Function
            End If

            crea_shape = 0
        Catch ex As Exception
            ShowError("miRecorset.crea_shape", Nothing, False)
            CodigoError = -1
            crea_shape = -1
        End Try
    End Function

    ''' <summary>
    ''' With method 0 every shape passes; with method 6 the result is GeomShapeLib.ShapeOverlap
    ''' between the stored search shape and ShapeActual; any other method returns False.
    ''' </summary>
    Private Function ShapeCumpleCondicion(ByVal ShapeActual As Object) As Boolean
        Try
            Dim Solape As Double
            Solape = 0
            'he añadido tres metodos de busqueda los tres primeros
            ShapeCumpleCondicion = False

            Select Case mvarMetodoBusqueda
                Case 0
                    ShapeCumpleCondicion = True

                Case 6
                    'igual que el overlapp
                    ShapeCumpleCondicion = GeomShapeLib.ShapeOverlap(mvarShapeBusqueda, ShapeActual, Solape, False)

            End Select

            Exit Function

        Catch ex As Exception
            ShowError("Recorset.ShapeCumpleCondicion", Nothing, False)
        End Try
    End Function


    Public Overrides Function CalculateStatistics(ByVal fieldName As String) As Statistics
        Throw New Exception("Sin programar el CalculateStatistics")
    End Function

    ''' <summary>
    ''' Opens the stream for insert through InicioEscritura, resets every field to "" for strings or
    ''' 0 otherwise, and sets append mode. Failures, including a second AddNew before Update, are
    ''' shown through ShowError and not rethrown.
    ''' </summary>
    Public Overrides Sub AddNew()
        Dim ErrNum As Integer
        Dim mCampo As Field

        Try
            If mvarModoAppend = False Then
                ErrNum = InicioEscritura()
                If ErrNum <> 0 Then
                    Throw New Exception("No se ha podido hacer AddNew. Codigo: " & ErrNum)
                End If

                'Opcional: Puedo poner aqui los campos con valor por defecto
                For Each mCampo In mvarFields
                    If mCampo.Type = FieldTypeConstants.moString Then
                        mCampo.Value = ""
                    Else
                        mCampo.Value = 0
                    End If

                Next

                mvarModoAppend = True
            Else
                Throw New Exception("Ya hay una operación de escritura en curso")
            End If
        Catch ex As Exception
            ShowError("Imposible completar la operación NEW", ex, False)
        End Try
    End Sub

    Public Overrides Property AutoFlush() As Boolean
        Get
            Throw New Exception("Sin programar el Autoflush")
        End Get
        Set(ByVal Value As Boolean)
            Throw New Exception("Sin programar el Autoflush")
        End Set
    End Property

    Public Overrides Sub CancelUpdate()
        Throw New Exception("Sin programar el CancelUpdate")
    End Sub

    ''' <summary>
    ''' Rows are fetched one at a time from the stream, so no row count exists and -1 is reported.
    ''' </summary>
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return -1
        End Get
    End Property

    Public Overrides Sub Delete()
        Throw New Exception("Sin programar el Delete")
    End Sub

    ''' <summary>
    ''' Reopens the stream as an update of the row whose FEATUREID is in mvarFields, so a row must
    ''' already have been loaded by MoveNext. Errors are passed to ShowError.
    ''' </summary>
    Public Overrides Sub Edit()
        Try
            Dim ErrNum As Integer
            If mvarModoAppend = True Then
                Throw New Exception("Ya hay una operación de escritura en curso")
            End If

            'Abre el stream para escritura / actualizacion
            'Y los shapes...
            ErrNum = InicioActualizacion()
            If ErrNum <> 0 Then
                Throw New Exception("No se ha podido hacer AddNew. Codigo: " & ErrNum)
            End If
            mvarModoAppend = True

        Catch ex As Exception
            ShowError("Edit", ex, True)
        End Try

    End Sub
    Public Overrides ReadOnly Property EditMode() As Integer
        Get
            Throw New Exception("Sin programar el Delete")
        End Get
    End Property

    ''' <summary>
    ''' Reports mvarEOF, which MoveNext sets after each fetch, not the Eof_Renamed flag.
    ''' </summary>
    Public Overrides ReadOnly Property EOF() As Boolean
        Get
            EOF = mvarEOF
        End Get
    End Property

    Public Overrides Sub MoveFirst()

    End Sub

    Public Overrides Sub MovePrevious()
        Throw New Exception("Sin programar el MovePrevious")
    End Sub


    ''' <summary>
    ''' Connects to Owner.TablaName on the dataset's connection and runs ejecuta_qry_remoto with
    ''' expression as the where clause. Any search shape left by an earlier SearchShape on this
    ''' instance still filters the result. It returns True once the first row is loaded, and False
    ''' with a message on failure.
    ''' </summary>
    Friend Overrides Function SearchExpression(ByVal expression As String, ByVal FilterTables As Strings, ByRef geoDataSet As GeoDataSet, Optional ByVal dt As DataTable = Nothing) As Boolean
        Try

            ' The dataset is kept for its shape type, used by MoveNext and ShapeCumpleCondicion,
            ' and for TableDesc.
            mvarGeoDataset = geoDataSet

            Dim Tabla As String = geoDataSet.Owner & "." & geoDataSet.TablaName

            rem_conexion = geoDataSet.Rem_conexion

            Dim ErrNum As Integer = conecta_tabla_remota(Tabla)
            If ErrNum <> 0 Then
                SearchExpression = False
                ShowError("SearchExpression en " & Tabla, Nothing, False)
                Exit Function
            End If

            Dim mvarFieldsAux As Collection
            ErrNum = ejecuta_qry_remoto(mvarFieldsAux, expression)
            If ErrNum <> 0 Then
                SearchExpression = False
                ShowError("SearchExpression en " & Tabla, Nothing, False)
                Exit Function
            End If
            SearchExpression = True
        Catch ex As Exception
            ShowError("Conexion.SearchExpression", Nothing, False)
        End Try
    End Function

    ''' <summary>
    ''' Connects to the table, turns the search object into parts and points, installs it as the
    ''' spatial filter through establece_shape_busqueda and runs ejecuta_qry_remoto with
    ''' clausulaWhere. Rectangles become polygons first; multipolygons and unknown types show a
    ''' message and return False. Any SDE failure sets Eof_Renamed and returns False.
    ''' </summary>
    Friend Overrides Function SearchShape(ByVal shapeBusqueda As Object, ByVal metodoBusqueda As SearchMethodConstants, ByVal clausulaWhere As String, ByVal FilterTables As Strings, ByRef geoDataSet As GeoDataSet, Optional ByVal dt As DataTable = Nothing) As Boolean
        Try

            Dim NumPartes As Integer
            Dim NOverlap As Integer
            Dim NumPuntos As Integer
            Dim Partes(10) As Integer
            Dim Puntos(100) As declaresSDE.SE_POINT
            Dim XPoints(100) As Double, YPoints(100) As Double
            Dim ShapeType As ShapeTypeConstants
            Dim ErrNum As Integer

            mvarGeoDataset = geoDataSet

            Dim Tabla As String = geoDataSet.Owner & "." & geoDataSet.TablaName

            rem_conexion = geoDataSet.Rem_conexion

            ErrNum = conecta_tabla_remota(Tabla)
            If ErrNum <> 0 Then
                ShowError("ConsultasSDE.SearchShape", Nothing, False)
                Exit Function
            End If

            Dim mvarFieldsAux As Collection

            ' Each supported search method picks the method code passed on to
            ' establece_shape_busqueda; any other method leaves it at 0.
            If metodoBusqueda = SearchMethodConstants.moAreaIntersect Then
                NOverlap = 7
            ElseIf metodoBusqueda = SearchMethodConstants.moExtentOverlap Then
                NOverlap = 0
            ElseIf metodoBusqueda = SearchMethodConstants.moLineCross Then
                NOverlap = 3
            ElseIf metodoBusqueda = SearchMethodConstants.moPointinPolygon Then
                NOverlap = 7
            End If

            If TypeOf shapeBusqueda Is Polygon Then
                ShapeType = ShapeTypeConstants.moShapeTypePolygon
            ElseIf TypeOf shapeBusqueda Is Line Then
                ShapeType = ShapeTypeConstants.moShapeTypeLine
            ElseIf TypeOf shapeBusqueda Is Rectangle Then
                ShapeType = ShapeTypeConstants.moShapeTypeRectangle
            ElseIf TypeOf shapeBusqueda Is Point Then
                ShapeType = ShapeTypeConstants.moShapeTypePoint
            ElseIf TypeOf shapeBusqueda Is Multipolygon Then
                MessageBox.Show("ERROR: el tipo de shape Multipolygon nolo soportan las API de SDE")
                Exit Function
            Else
                MessageBox.Show("ERROR: tipo de shape no soportada en CatObjects.Recordset.SearchShape")
                Exit Function
            End If

            mvarShapeBusqueda = shapeBusqueda

            If ShapeType = ShapeTypeConstants.moShapeTypePoint Then
                NumPartes = 1
                NumPuntos = 1

                ' Point coordinates are read late-bound from the search object.
                Puntos(0).X = shapeBusqueda.X
                Puntos(0).Y = shapeBusqueda.y
            ElseIf ShapeType = ShapeTypeConstants.moShapeTypeRectangle Then
                'convertimos el rectangulo en poligono
                Dim miPoli As Polygon

                ' A rectangle is expanded to its extent polygon and then sent as a polygon.
                miPoli = GeomShapeLib.ExtentAsPolygon(mvarShapeBusqueda)
                GeomShapeLib.PoliCreate2(miPoli, NumPartes, NumPuntos, Partes, XPoints, YPoints)
                ' Puntos is resized to exactly NumPuntos entries; a count of 0 leaves it empty, so
                ' the Puntos(0) access in establece_shape_busqueda throws and returns -1.
                ReDim Puntos(NumPuntos - 1)
                Dim u As Integer
                For u = 0 To NumPuntos - 1
                    Puntos(u).X = XPoints(u)
                    Puntos(u).Y = YPoints(u)
                Next
                ShapeType = ShapeTypeConstants.moShapeTypePolygon
            Else
                GeomShapeLib.PoliCreate2(mvarShapeBusqueda, NumPartes, NumPuntos, Partes, XPoints, YPoints)
                ReDim Puntos(NumPuntos - 1)
                Dim u As Integer
                For u = 0 To NumPuntos - 1
                    Puntos(u).X = XPoints(u)
                    Puntos(u).Y = YPoints(u)
                Next
            End If

            ' The search shape must be installed before the query, because ejecuta_qry_remoto
            ' applies it through establece_condicion_espacial.
            ErrNum = establece_shape_busqueda(NOverlap, NumPartes, NumPuntos, Partes, Puntos, ShapeType)
            If ErrNum <> 0 Then
                Eof_Renamed = True
                Exit Function
            End If

            ErrNum = ejecuta_qry_remoto(mvarFieldsAux, clausulaWhere)
            If ErrNum <> 0 Then
                Eof_Renamed = True
                Exit Function
            End If
            SearchShape = True

        Catch ex As Exception
            ShowError("ConsultasSDE.SearchShape", Nothing, False)
        End Try
    End Function

    Public Overrides Property SoloLectura() As Boolean
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Overrides Sub StopEditing()
    End Sub
    Public Overrides ReadOnly Property SupportsTransactions() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Comes from the dataset stored by SearchExpression or SearchShape; before either runs,
    ''' mvarGeoDataset is Nothing and this getter throws.
    ''' </summary>
    Public Overrides ReadOnly Property TableDesc() As TableDesc
        Get
            Return mvarGeoDataset.TableDesc
        End Get
    End Property

    Public Overrides ReadOnly Property Updatable() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Runs only in append mode. It turns the SHAPE value into rem_shape, sends each column value
    ''' to the stream by type and executes the insert or update. Any failure throws into the Catch,
    ''' which shows the error and leaves append mode set, so a later AddNew or Edit is refused.
    ''' </summary>
    Public Overrides Sub Update()
        Dim i As Short
        Dim ErrNum As Integer
        'Para ir alamcenando los shapes
        Dim ShapeAux As Object
        Dim FieldType As Object

        Try
            If mvarModoAppend = True Then
                ' Setting this makes the next Dispose or conecta_tabla_remota flush buffered
                ' writes.
                mvarAlgoTocado = True
                ShapeAux = mvarFields.Item("SHAPE").Value
                ErrNum = setShape(ShapeAux)
                If ErrNum Then
                    Throw New Exception("No se ha podido generar el shape para el UPDATE")
                End If
                ' The loop stops before the last rem_fields entry, which is FEATUREID when
                ' lee_estructura built the list. With 5 entries, i runs 1 to 4, matching the 4
                ' columns named in InicioEscritura or InicioActualizacion.
                For i = 1 To rem_fields.Count - 1
                    FieldType = rem_fields.Item(i).fieldtype
                    If FieldType = declaresSDE.SE_SMALLINT_TYPE Then
                        Dim aux As Short
                        aux = mvarFields.Item(rem_fields.Item(i).fieldname).Value
                        ErrNum = declaresSDE.SE_stream_set_smallint(rem_stream, i, aux)
                    ElseIf FieldType = declaresSDE.SE_INTEGER_TYPE Then
                        Dim aux As Integer
                        aux = mvarFields.Item(rem_fields.Item(i).fieldname).Value
                        ErrNum = declaresSDE.SE_stream_set_integer(rem_stream, i, aux)
                    ElseIf FieldType = declaresSDE.SE_FLOAT_TYPE Then
                        Dim aux As Single
                        aux = mvarFields.Item(rem_fields.Item(i).fieldname).Value
                        ErrNum = declaresSDE.SE_stream_set_float(rem_stream, i, aux)
                    ElseIf FieldType = declaresSDE.SE_DOUBLE_TYPE Then
                        Dim aux As Double
                        aux = mvarFields.Item(rem_fields.Item(i).fieldname).Value
                        ErrNum = declaresSDE.SE_stream_set_double(rem_stream, i, aux)
                    ElseIf FieldType = declaresSDE.SE_STRING_TYPE Then
                        Dim aux As String
                        ' Two nulls are appended and copied byte by byte into a 101-byte buffer;
                        ' "ABC" fills bytes 0 to 4 and then zeroes byte 6. A value of 98 or more
                        ' characters indexes past byte 100 and throws.
                        aux = mvarFields.Item(rem_fields.Item(i).fieldname).Value & Convert.ToChar(0) & Convert.ToChar(0)
                        Dim buffer(100) As Byte

                        Dim ktoc As Integer
                        For ktoc = 1 To aux.Length
                            buffer(ktoc - 1) = Asc(Mid(aux, ktoc, 1))
                        Next ktoc
                        buffer(ktoc) = 0
                        ErrNum = declaresSDE.SE_stream_set_string(rem_stream, i, buffer(0))

                    ElseIf FieldType = declaresSDE.SE_BLOB_TYPE Then
                        Throw New Exception("Sin programar la inserción de BLOB")
                    ElseIf FieldType = declaresSDE.SE_DATE_TYPE Then
                        Throw New Exception("Sin programar la inserción de FECHAS")
                    ElseIf FieldType = declaresSDE.SE_SHAPE_TYPE Then
                        ' The shape column receives the rem_shape that setShape just generated.
                        ErrNum = declaresSDE.SE_stream_set_shape(rem_stream, i, rem_shape)
                    Else
                        ' Any other column type is sent as a double.
                        Dim aux As Double
                        aux = mvarFields.Item(rem_fields.Item(i).fieldname).Value
                        ErrNum = declaresSDE.SE_stream_set_double(rem_stream, i, aux)
                    End If
                    ' On a failed set, the extended error message is read from the stream and
                    ' thrown, so nothing is executed for this row.
                    If ErrNum Then
                        Dim EXT_ERROR As declaresSDE.SE_ERROR
                        declaresSDE.SE_stream_get_ext_error(rem_stream, EXT_ERROR)
                        Throw New Exception("Error al ejecutar el UPDATE: " & EXT_ERROR.err_msg1)
                    End If
                Next

                NumElementosGuardados += 1                  'autoFlush Manual.
                ErrNum = declaresSDE.SE_stream_execute(rem_stream)

                If ErrNum Then
                    Dim EXT_ERROR As declaresSDE.SE_ERROR
                    declaresSDE.SE_stream_get_ext_error(rem_stream, EXT_ERROR)
                    Throw New Exception("Error al ejecutar el UPDATE: " & EXT_ERROR.err_msg1)
                End If

                ' Append mode is cleared only after a successful execute, which allows the next
                ' AddNew or Edit.
                mvarModoAppend = False
            End If

        Catch ex As Exception
            ShowError("Update", ex, True)
        End Try


    End Sub
    ''' <summary>
    ''' Returns Nothing for any column name; values are read through the fields collection instead.
    ''' </summary>
    Default Public Overrides ReadOnly Property ValorCampo(ByVal Campo As String) As Object
        Get
            Return Nothing
        End Get
    End Property

    'Busca si el shape actual cumple la condición de búsqueda
    Private Function ShapeCumpleCondicion() As Boolean
        ' Reads the current row's shape into local X and Y arrays, growing them past 101 points
        ' when needed. It picks the object type from the dataset's shape type and returns True
        ' only when GeomShapeLib.ShapeOverlap matches it against the stored filter arrays. When
        ' mvarTabla is set, no points are read and the counts stay 0.
        Try
            Dim numpartes As Integer, NumPuntos As Integer
            Dim Partes(5) As Integer
            Dim XPoints(100) As Double
            Dim YPoints(100) As Double

            Dim Solape As Double
            Dim TipoObjeto As declaresSDE.TiposObjetos
            If mvarTabla Is Nothing Then
                GetShapePoints(numpartes, NumPuntos, Partes, rem_Puntos)
                If NumPuntos > UBound(XPoints) Then
                    ReDim XPoints(NumPuntos + 1)
                    ReDim YPoints(NumPuntos + 1)
                End If
                For CountPoint As Integer = 0 To NumPuntos - 1
                    XPoints(CountPoint) = rem_Puntos(CountPoint).X
                    YPoints(CountPoint) = rem_Puntos(CountPoint).Y
                Next

                ' Shape types other than point, line and polygon leave TipoObjeto at its default
                ' value.
                Select Case mvarGeoDataset.ShapeType
                    Case ShapeTypeConstants.moShapeTypePoint
                        TipoObjeto = declaresSDE.TiposObjetos.miPunto

                    Case ShapeTypeConstants.moShapeTypeLine
                        TipoObjeto = declaresSDE.TiposObjetos.miLinea

                    Case ShapeTypeConstants.moShapeTypePolygon
                        TipoObjeto = declaresSDE.TiposObjetos.miPoligono
                End Select

            End If
            Solape = 0
            If GeomShapeLib.ShapeOverlap(mvarTipoShapeFiltro, mvarNumPartesFiltro, mvarNumPuntosFiltro, mvarPartesFiltro, mvarXFiltro, mvarYFiltro, TipoObjeto, numpartes, NumPuntos, Partes, XPoints, YPoints, Solape, Solape) = True Then
                ShapeCumpleCondicion = True
            End If
            Exit Function
        Catch ex As Exception
            ShowError("miRecorset.ShapeCumpleCondicion", Nothing, False)
            CodigoError = -1
        End Try

    End Function

    ''' <summary>
    ''' Closes the query on the stream and reopens it as an insert into rem_tabla for the first
    ''' count_col-1 columns of rem_fields, in buffered write mode. It returns 0 or the first failing
    ''' SDE code, and -1 on an exception.
    ''' </summary>
    Private Function InicioEscritura() As Integer
        Try
            '3) crea un objeto shape (SE-SHAPE) llamando sólo una vez para cada stream
            '   un parte de memoria que se llena llamandola otra vez.

            Dim Campo As Campo  'Campos a extraer
            Dim n As Integer
            Dim ErrNum As Integer

            'El array de campos necesita comvertirse en puntero
            Dim Fields() As String
            ReDim Fields(rem_fields.Count + 1)
            Dim count_col As Integer
            count_col = 0

            For n = 1 To rem_fields.Count
                Campo = rem_fields(n)
                Fields(count_col) = Campo.FieldName
                count_col += 1
            Next

            Dim aux_fields() As IntPtr
            ReDim aux_fields(count_col)
            For n = 0 To count_col - 1
                aux_fields(n) = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(Fields(n))
            Next

            ' The query must be closed before the same stream can be reused for the insert.
            ErrNum = declaresSDE.SE_stream_close(rem_stream, 0)

            If ErrNum Then
                InicioEscritura = ErrNum
                GoTo salir
            End If

            ' With 5 entries in rem_fields, count_col is 5 and 4 columns are named, leaving out
            ' the last entry; Update writes the same 4.
            ErrNum = declaresSDE.SE_stream_insert_table(rem_stream, rem_tabla, CShort(count_col - 1), aux_fields(0))

            If ErrNum Then
                InicioEscritura = ErrNum
                GoTo salir
            End If
            ErrNum = declaresSDE.SE_stream_set_write_mode(rem_stream, 0)

            If ErrNum Then
                InicioEscritura = ErrNum
                GoTo salir
            End If
            InicioEscritura = 0

' Both the success path and every GoTo salir reach this loop, so the marshalled names are released
' on either outcome.
salir:
            'liberar la memoria usada para buffer
            For n = 0 To count_col - 1
                System.Runtime.InteropServices.Marshal.FreeHGlobal(aux_fields(n))
            Next
            Exit Function


        Catch ex As Exception
            InicioEscritura = -1
        End Try
    End Function

    ''' <summary>
    ''' Fills rem_shape from a geometry object read late-bound: a point uses X(0) and Y(0), lines
    ''' and polygons copy every point of their Parts. It returns the SDE generate code converted to
    ''' Boolean, so any nonzero code, and any exception, comes back True, which Update treats as
    ''' failure. Shape types other than point, line and polygon generate nothing and return False.
    ''' </summary>
    Private Function setShape(ByVal shape As Object) As Boolean
        Dim Puntos() As declaresSDE.SE_POINT
        Dim K As Integer

        Try
            'Rellena el estructura de puntos del shape
            If shape.ShapeType = FieldTypeConstants.moPoint Then
                ReDim Puntos(1)
                Puntos(0).X = shape.X(0)
                Puntos(0).Y = shape.Y(0)
            Else
                ReDim Puntos(shape.Parts.NumPuntos)

                For K = 0 To shape.parts.NumPuntos - 1
                    Puntos(K).X = shape.parts.X(K)
                    Puntos(K).Y = shape.parts.Y(K)

                Next
            End If

            Select Case shape.ShapeType
                Case FieldTypeConstants.moPolygon
                    Dim numPuntosAux As Integer
                    Dim NumPartesAux As Integer

                    numPuntosAux = shape.Parts.NumPuntos
                    NumPartesAux = shape.parts.NumPartes

                    ' Points and part offsets are passed by their first element, with the counts
                    ' taken from shape.Parts.
                    setShape = declaresSDE.SE_shape_generate_polygon(numPuntosAux, NumPartesAux, shape.Parts.partes(0), Puntos(0), 0, 0, rem_shape)

                Case FieldTypeConstants.moLine
                    Dim numPuntosAux As Integer
                    Dim NumPartesAux As Integer

                    numPuntosAux = shape.Parts.NumPuntos
                    NumPartesAux = shape.parts.NumPartes

                    setShape = declaresSDE.SE_shape_generate_line(numPuntosAux, NumPartesAux, shape.Parts.partes(0), Puntos(0), 0, 0, rem_shape)

                Case FieldTypeConstants.moPoint
                    setShape = declaresSDE.SE_shape_generate_point(1, Puntos(0), 0, 0, rem_shape)
            End Select
        Catch ex As Exception
            setShape = True
        End Try
    End Function


    ''' <summary>
    ''' Like InicioEscritura, it closes the query and reuses the stream with the first count_col-1
    ''' column names, here as an update filtered to the current row's id. It returns 0 or the first
    ''' failing SDE code, and -1 on an exception.
    ''' </summary>
    Private Function InicioActualizacion() As Integer
        Try
            Dim Campo As Campo  'Campos a extraer
            Dim n As Integer
            Dim ErrNum As Integer
            Dim miFiltro As String

            'El array de campos necesita comvertirse en puntero
            Dim Fields() As String
            ReDim Fields(rem_fields.Count + 1)
            Dim count_col As Integer
            count_col = 0

            For n = 1 To rem_fields.Count
                Campo = rem_fields(n)
                Fields(count_col) = Campo.FieldName
                count_col += 1
            Next

            Dim aux_fields() As IntPtr
            ReDim aux_fields(count_col)
            For n = 0 To count_col - 1
                aux_fields(n) = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(Fields(n))
            Next

            ErrNum = declaresSDE.SE_stream_close(rem_stream, 0)

            If ErrNum Then
                InicioActualizacion = ErrNum
                GoTo salir
            End If

            ' The row is selected by its FEATUREID value; for example, 42 gives "NINTERNO = 42".
            miFiltro = "NINTERNO = " & CLng(mvarFields.Item("FEATUREID").Value)

            ErrNum = declaresSDE.SE_stream_update_table(rem_stream, rem_tabla, CShort(count_col - 1), aux_fields(0), miFiltro)

            If ErrNum Then
                InicioActualizacion = ErrNum
                GoTo salir
            End If
            InicioActualizacion = 0

salir:
            'liberar la memoria usada para buffer
            For n = 0 To count_col - 1
                System.Runtime.InteropServices.Marshal.FreeHGlobal(aux_fields(n))
            Next
            Exit Function

        Catch ex As Exception
            InicioActualizacion = -1
        End Try
    End Function

End Class
