' Binds the program to the sde91 and sg91 native libraries through Declare statements, and
' supplies the constants, enumerations and interop structures those calls need, plus a lookup that
' turns negative status codes into Spanish messages. Connections, streams, layer info, coordinate
' references, shapes and query info all travel as Integer handles. Create functions receive the
' new handle through a ByRef Integer, other functions take an existing handle ByVal to use or fill
' it, and a matching free call releases it. Arrays cross the boundary by passing their first
' element ByRef, so the native side reads from the start of the caller's buffer. Every Declare
' Function returns an Integer that can be compared with SE_SUCCESS and passed to SdeERROR.
Option Explicit On 
Public Module declaresSDE

    '***********************************************************************************************************************
    'DECLARACION DE LAS FUNCIONES DE LA DLL
    Public Const MAX_DOUBLE As Double = 1.79769313486231E+308

    ''' <summary>
    ''' Copies cbCopy bytes from the native address hpvSource into the SE_COLUMN_DEF passed as
    ''' hpvDest, through the RtlMoveMemory export of kernel32. Because the destination is typed, the
    ''' marshaler turns the raw bytes into the structure's fields on return, so cbCopy must not
    ''' exceed the marshaled size of SE_COLUMN_DEF (52 bytes, see that structure). The Integer
    ''' source has the same type as the column_defs address that SE_table_describe hands back.
    ''' </summary>
    Public declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" _
            (ByRef hpvDest As SE_COLUMN_DEF, ByVal hpvSource As Integer, ByVal cbCopy As Integer)

    ''' <summary>
    ''' trace_mode takes the SE_TRACE_* values declared further down, and trace_log_name names the
    ''' log. SE_trace_off is the matching call that ends tracing, so the two calls bracket the calls
    ''' to be traced.
    ''' </summary>
    Declare Function SE_trace_on Lib "sde91" ( _
                       ByVal trace_log_name As String, _
                       ByVal trace_mode As Integer) As Integer

    Declare Function SE_trace_off Lib "sde91" () As Integer

    ''' <summary>
    ''' The suffix keeps this function apart from the SE_INSTANCE_STATUS structure, because Visual
    ''' Basic names are case-insensitive and the two would clash. Alias still binds the real export
    ''' SE_instance_status. The result arrives in istatus, whose embedded SE_RELEASE keeps its
    ''' 96-character inline description so that the fields after it land at the right offsets.
    ''' </summary>
    Declare Function SE_INSTANCE_STATUS_Renamed Lib "sde91" Alias "SE_instance_status" _
            (ByVal server As String, ByVal instance As String, ByRef istatus As SE_INSTANCE_STATUS) As Integer

    ''' <summary>
    ''' The text for error_code comes back through the String passed in, so that string needs room
    ''' for it. SE_MAX_MESSAGE_LENGTH is the width the module gives such text in SE_ERROR. SdeERROR
    ''' is the local alternative: it needs no native call and returns Spanish text.
    ''' </summary>
    Declare Function SE_error_get_string Lib "sde91" ( _
                       ByVal error_code As Integer, _
                       ByVal error_string As String) As Integer

    ''' <summary>
    ''' Same lookup as SE_error_get_string, but it takes a connection handle, so that handle must
    ''' come from SE_connection_create.
    ''' </summary>
    Declare Function SE_connection_get_error_string Lib "sde91" ( _
                       ByVal connection As Integer, _
                       ByVal error_code As Integer, _
                       ByVal error_string As String) As Integer


    ''' <summary>
    ''' The sg91 library's own create and free pair for coordinate references. Its handle is an
    ''' Integer like the one from SE_coordref_create, and each handle goes back to the free function
    ''' of the library that made it.
    ''' </summary>
    Declare Function SgCoordRefCreate Lib "sg91" (ByRef CoordRef As Integer) As Integer

    Declare Function SgCoordRefFree Lib "sg91" (ByVal CoordRef As Integer) As Integer


    ''' <summary>
    ''' Opens a session and writes its handle into connection. On failure the details come back in
    ''' the SE_ERROR passed ByRef, and the marshaler copies its two fixed strings back into err_msg1
    ''' and err_msg2. Every handle later passed as connection comes from here, including the one
    ''' given to SE_stream_create and to the transaction calls.
    ''' </summary>
    Declare Function SE_connection_create Lib "sde91" Alias "SE_connection_create" _
            (ByVal server As String,
             ByVal instance As String,
             ByVal database As String,
             ByVal username As String,
             ByVal password As String,
             ByRef error_Renamed As SE_ERROR,
             ByRef connection As Integer) As Integer


    ''' <summary>
    ''' Releases only the session handle. Streams are separate handles with their own
    ''' SE_stream_free.
    ''' </summary>
    Declare Function SE_connection_free Lib "sde91" (ByVal connection As Integer) As Integer

    '
    ' Set the concurrency policy for an SDE connection.  Currently, only 4 values are accepted for concurrency;
    ' SE_UNPROTECTED_POLICY, SE_TRYLOCK_POLICY, SE_LOCK_POLICY, and SE_ONE_THREAD_POLICY.
    ' The default policy is SE_LOCK_POLICY.  If you are using SDE > 3.2 SP1 or 3.1 SP3 you must
    ' call this routine after every SE_connection_create() or SE_connection_set_init_info().  If
    ' you are using SDE > 3.3 RC1, you only need to call this routine once after the first
    ' SE_connection_create().
    '
    Public Enum SDE_LOCK_POLICY
        ''' <summary>
        ''' These numbers are what SE_connection_set_concurrency receives. A member converts to its
        ''' Integer value when passed, so SE_LOCK_POLICY goes as 3.
        ''' </summary>
        SE_UNPROTECTED_POLICY = 0
        SE_ONE_THREAD_POLICY = 1
        SE_TRYLOCK_POLICY = 2
        SE_LOCK_POLICY = 3
    End Enum
    ''' <summary>
    ''' policy is declared Integer rather than SDE_LOCK_POLICY, so any Integer compiles here. The
    ''' enum above supplies the four named values.
    ''' </summary>
    Declare Function SE_connection_set_concurrency Lib "sde91" _
                                        (ByVal connection As Integer,
                                        ByVal policy As Integer) As Integer


    ''' <summary>
    ''' Creates an empty layer-info handle and returns it in layer. SE_layer_get_info then fills
    ''' that handle for a table and column, and SE_layerinfo_free releases it.
    ''' </summary>
    Declare Function SE_layerinfo_create Lib "sde91" (ByVal CoordRef As Integer, ByRef layer As Integer) As Integer

    Declare Function SE_layerinfo_free Lib "sde91" (ByVal layer As Integer) As Integer

    ''' <summary>
    ''' Takes layer ByVal because it fills a handle that already exists rather than creating one, so
    ''' SE_layerinfo_create must run first.
    ''' </summary>
    Declare Function SE_layer_get_info Lib "sde91" _
            (ByVal connection As Integer,
             ByVal table As String,
             ByVal column As String,
             ByVal layer As Integer) As Integer


    ' sg
    Declare Function SE_coordref_create Lib "sde91" (ByRef CoordRef As Integer) As Integer

    ' sg
    Declare Function SE_coordref_free Lib "sde91" (ByVal CoordRef As Integer) As Integer

    ''' <summary>
    ''' Both handles go ByVal, so CoordRef must already exist, for example from SE_coordref_create.
    ''' It then receives the layer's coordinate reference, and a shape made from that CoordRef with
    ''' SE_shape_create shares it.
    ''' </summary>
    Declare Function SE_layerinfo_get_coordref Lib "sde91" (ByVal layer As Integer, ByVal CoordRef As Integer) As Integer


    ''' <summary>
    ''' Creates a shape handle for CoordRef and returns it in Shape. The generate, get-shape and
    ''' set-shape calls take that handle ByVal and work on it, so it must be created first and
    ''' released with SE_shape_free.
    ''' </summary>
    Declare Function SE_shape_create Lib "sde91" (ByVal CoordRef As Integer, ByRef Shape As Integer) As Integer


    Declare Function SE_shape_free Lib "sde91" (ByVal Shape As Integer) As Integer

    ''' <summary>
    ''' Builds a polygon into tgt_shape from num_pts points in point_array, split into num_parts
    ''' parts whose start indexes are in part_offsets. Both arrays are passed by their first
    ''' element, such as pts(0) and offs(0), and the library reads onward from there. For example,
    ''' two rings of 5 and 4 points give num_pts 9, num_parts 2 and offsets {0, 5}. Z and measure go
    ''' as raw Integer values, not arrays.
    ''' </summary>
    Declare Function SE_shape_generate_polygon Lib "sde91" (ByVal num_pts As Integer,
                                                                ByVal num_parts As Integer,
                                                                ByRef part_offsets As Integer,
                                                                ByRef point_array As SE_POINT,
                                                                ByVal Z As Integer,
                                                                ByVal measure As Integer,
                                                                ByVal tgt_shape As Integer) As Integer

    ''' <summary>
    ''' Takes the same arguments as SE_shape_generate_polygon, with each part of the line starting
    ''' at its offset in point_array.
    ''' </summary>
    Declare Function SE_shape_generate_line Lib "sde91" (ByVal num_pts As Integer,
                                                             ByVal num_parts As Integer,
                                                             ByRef part_offsets As Integer,
                                                             ByRef point_array As SE_POINT,
                                                             ByVal Z As Integer,
                                                             ByVal measure As Integer,
                                                             ByVal tgt_shape As Integer) As Integer

    ''' <summary>
    ''' No part offsets here: all num_pts points from point_array go into tgt_shape in one call.
    ''' </summary>
    Declare Function SE_shape_generate_point Lib "sde91" (ByVal num_pts As Integer,
                                                              ByRef point_array As SE_POINT,
                                                              ByVal z As Integer,
                                                              ByVal measure As Integer,
                                                              ByVal tgt_shape As Integer) As Integer

    ''' <summary>
    ''' center is passed ByVal, so the 16-byte SE_POINT itself goes to the native side rather than
    ''' its address.
    ''' </summary>
    Declare Function SE_shape_generate_circle Lib "sde91" (ByVal center As SE_POINT,
                                                               ByVal radius As Double,
                                                               ByVal num_pts As Integer,
                                                               ByVal tgt_shape As Integer) As Integer


    ''' <summary>
    ''' RECT is passed ByRef, so the library reads the four bounds from the caller's SE_ENVELOPE at
    ''' its address, unlike the circle's centre, which is copied.
    ''' </summary>
    Declare Function SE_shape_generate_rectangle Lib "sde91" (ByRef RECT As SE_ENVELOPE,
                                                                  ByVal tgt_shape As Integer) As Integer

    ''' <summary>
    ''' The untyped form: data is a raw Integer address, and indicator is a Short passed by address.
    ''' </summary>
    Declare Function SE_stream_bind_output_column Lib "sde91" Alias "SE_stream_bind_output_column" _
            (ByVal stream As Integer,
             ByVal column As Short,
             ByVal data As Integer,
             ByRef indicator As Short) As Integer

    ''' <summary>
    ''' All the _bis overloads bind the same export under one Visual Basic name. The compiler picks
    ''' one by the variable's type (Double, Integer, Byte, Single or Short), and ByRef passes that
    ''' variable's address where the untyped form takes a raw Integer.
    ''' </summary>
    Declare Function SE_stream_bind_output_column_bis Lib "sde91" Alias "SE_stream_bind_output_column" _
            (ByVal stream As Integer,
             ByVal column As Short,
             ByRef [Doble] As Double,
             ByRef indicator As Short) As Integer

    Declare Function SE_stream_bind_output_column_bis Lib "sde91" Alias "SE_stream_bind_output_column" _
            (ByVal stream As Integer,
             ByVal column As Short,
             ByRef Entero As Integer,
             ByRef indicator As Short) As Integer

    ''' <summary>
    ''' With a Byte, only the address of the single element given is passed. Passing the first
    ''' element of a Byte array therefore gives the library the start of that array, which must be
    ''' long enough for the column's text.
    ''' </summary>
    Declare Function SE_stream_bind_output_column_bis Lib "sde91" Alias "SE_stream_bind_output_column" _
            (ByVal stream As Integer,
             ByVal column As Short,
             ByRef Caracter As Byte,
             ByRef indicator As Short) As Integer

    Declare Function SE_stream_bind_output_column_bis Lib "sde91" Alias "SE_stream_bind_output_column" _
            (ByVal stream As Integer,
             ByVal column As Short,
             ByRef Flotante As Single,
             ByRef indicator As Short) As Integer

    Declare Function SE_stream_bind_output_column_bis Lib "sde91" Alias "SE_stream_bind_output_column" _
            (ByVal stream As Integer,
             ByVal column As Short,
             ByRef EnteroCorto As Short,
             ByRef indicator As Short) As Integer

    ''' <summary>
    ''' Creates a stream on an open connection. Its handle is what the query, insert, update,
    ''' execute, fetch, get and set calls below take as stream.
    ''' </summary>
    Declare Function SE_stream_create Lib "sde91" (ByVal connection As Integer,
                                                       ByRef stream As Integer) As Integer

    ''' <summary>
    ''' columns is the first element of an IntPtr array of num_columns pointers to column-name
    ''' strings. Those strings must live in native memory, for example from
    ''' Marshal.StringToHGlobalAnsi, and stay allocated until Marshal.FreeHGlobal. The row's values
    ''' are given by column position with the SE_stream_set_* calls.
    ''' </summary>
    Declare Function SE_stream_insert_table Lib "sde91" (ByVal streamAs As Integer,
                                                             ByVal table As String,
                                                             ByVal num_columns As Short,
                                                             ByRef columns As IntPtr) As Integer


    ''' <summary>
    ''' Uses the same column array as the insert call, plus a where string that picks the rows the
    ''' set values go to.
    ''' </summary>
    Declare Function SE_stream_update_table Lib "sde91" (ByVal streamAs As Integer,
                                                             ByVal table As String,
                                                             ByVal num_columns As Short,
                                                             ByRef columns As IntPtr,
                                                             ByVal where As String) As Integer

    Declare Function SE_stream_execute Lib "sde91" (ByVal stream As Integer) As Integer

    ''' <summary>
    ''' Each call returns its own status, so a read loop checks the result of every fetch, not only
    ''' the first.
    ''' </summary>
    Declare Function SE_stream_fetch Lib "sde91" (ByVal stream As Integer) As Integer

    ''' <summary>
    ''' Reads one row by sde_row_id from table, with the same IntPtr array of column names as the
    ''' insert and update calls.
    ''' </summary>
    Declare Function SE_stream_fetch_row Lib "sde91" (ByVal stream As Integer,
                                                          ByVal table As String,
                                                          ByVal sde_row_id As Integer,
                                                          ByVal num_columns As Short,
                                                          ByRef columns As IntPtr) As Integer


    ''' <summary>
    ''' Releases the stream handle. After this the Integer must not be passed to any stream call.
    ''' </summary>
    Declare Function SE_stream_free Lib "sde91" (ByVal stream As Integer) As Integer

    Declare Function SE_stream_close Lib "sde91" (ByVal stream As Integer, ByVal reset_Renamed As Integer) As Integer

    Declare Function SE_stream_get_double Lib "sde91" (ByVal stream As Integer,
                                                           ByVal column As Short,
                                                           ByRef double_val As Double) As Integer

    ''' <summary>
    ''' Fills a whole SE_ERROR, 4616 bytes when marshaled, with the stream's extended error,
    ''' including both fixed-width message fields.
    ''' </summary>
    Declare Function SE_stream_get_ext_error Lib "sde91" (ByVal stream As Integer,
                                                              ByRef error_Renamed As SE_ERROR) As Integer


    Declare Function SE_stream_get_float Lib "sde91" (ByVal stream As Integer,
                                                          ByVal column As Short,
                                                          ByRef float_val As Single) As Integer

    Declare Function SE_stream_get_integer Lib "sde91" (ByVal stream As Integer,
                                                            ByVal column As Short,
                                                            ByRef int_val As Integer) As Integer

    ''' <summary>
    ''' shape_val goes ByVal: the row's geometry goes into a shape already made with
    ''' SE_shape_create, which the caller keeps and later frees.
    ''' </summary>
    Declare Function SE_stream_get_shape Lib "sde91" (ByVal stream As Integer,
                                                          ByVal column As Short,
                                                          ByVal shape_val As Integer) As Integer

    Declare Function SE_stream_get_smallint Lib "sde91" (ByVal stream As Integer,
                                                             ByVal column As Short,
                                                             ByRef short_val As Short) As Integer

    ''' <summary>
    ''' Uses the same scheme as the Byte binding: the first element of a caller's Byte array is
    ''' passed and the text is written from there. The bytes then need decoding to a String, for
    ''' example with an ANSI Encoding, up to the first zero byte.
    ''' </summary>
    Declare Function SE_stream_get_string Lib "sde91" (ByVal stream As Integer,
                                                           ByVal column As Short,
                                                           ByRef string_val As Byte) As Integer

    Declare Function SE_stream_in_progress Lib "sde91" (ByVal stream As Integer,
                                                            ByRef in_progress As Integer) As Integer

    Declare Function SE_stream_num_result_columns Lib "sde91" (ByVal stream As Integer,
                                                                   ByRef num_columns As Short) As Integer

    ''' <summary>
    ''' Fills one SE_COLUMN_DEF per call. SE_stream_num_result_columns gives the count that bounds a
    ''' loop over column positions.
    ''' </summary>
    Declare Function SE_stream_describe_column Lib "sde91" (ByVal stream As Integer,
                                                                ByVal column As Short,
                                                                ByRef column_def As SE_COLUMN_DEF) As Integer

    ''' <summary>
    ''' Sets up the stream from SQL text instead of from column lists.
    ''' </summary>
    Declare Function SE_stream_prepare_sql Lib "sde91" (ByVal stream As Integer,
                                                            ByVal sql_stmt As String) As Integer

    ''' <summary>
    ''' The two SE_stream_query overloads share the export and differ only in how addresses travel.
    ''' This one uses IntPtr, whose size follows the process, together with SE_SQL_CONSTRUCT and its
    ''' IntPtr fields.
    ''' </summary>
    Declare Function SE_stream_query Lib "sde91" Alias "SE_stream_query" _
            (ByVal stream As Integer,
             ByVal num_columns As Short,
             ByRef Columns As IntPtr,
             ByRef Construct As SE_SQL_CONSTRUCT) As Integer

    ''' <summary>
    ''' This overload passes columns and the construct's addresses as Integer, which is always 4
    ''' bytes. Its SE_SQL_CONSTRUCT2 is 12 bytes, the same size as SE_SQL_CONSTRUCT only in a 32-bit
    ''' process.
    ''' </summary>
    Declare Function SE_stream_query Lib "sde91" Alias "SE_stream_query" _
            (ByVal stream As Integer,
             ByVal num_columns As Short,
             ByRef Columns As Integer,
             ByRef Construct As SE_SQL_CONSTRUCT2) As Integer


    ''' <summary>
    ''' Returns the table's column count in num_columns and a native address for its descriptions in
    ''' column_defs. That block is released by passing the same address to
    ''' SE_table_free_descriptions.
    ''' </summary>
    Declare Function SE_table_describe Lib "sde91" (ByVal connection As Integer,
                                                        ByVal table As String,
                                                        ByRef num_columns As Short,
                                                        ByRef column_defs As Integer) As Integer

    ' sg
    Declare Function SE_table_free_descriptions Lib "sde91" (ByVal column_defs As Integer) As Integer

    ' sg
    Declare Function SE_shape_as_text Lib "sde91" (ByVal Shape As Integer,
                                                       ByVal alloc_size As Integer,
                                                       ByVal text_shape As String) As Integer

    ''' <summary>
    ''' Shape reading goes sizes first: parts and subparts come from here and point counts from
    ''' SE_shape_get_num_points. That lets the arrays for SE_shape_get_all_points be sized before it
    ''' writes into them.
    ''' </summary>
    Declare Function SE_shape_get_num_parts Lib "sde91" (ByVal Shape As Integer,
                                                             ByRef num_parts As Integer,
                                                             ByRef num_subparts As Integer) As Integer

    Declare Function SE_shape_get_num_points Lib "sde91" (ByVal Shape As Integer,
                                                              ByVal part_num As Integer,
                                                              ByVal subpart_num As Integer,
                                                              ByRef num_pts As Integer) As Integer

    Declare Function SE_shape_get_num_subparts Lib "sde91" (ByVal Shape As Integer,
                                                                ByVal part_num As Integer,
                                                                ByRef num_subparts As Integer) As Integer


    ''' <summary>
    ''' Writes the shape's vertices into point_array and the subpart offsets into subpart_offsets,
    ''' each starting at the element passed, so both arrays must already hold the counts found
    ''' above. Rotation takes SE_DEFAULT_ROTATION, SE_LEFT_HAND_ROTATION or SE_RIGHT_HAND_ROTATION.
    ''' part_offsets, Z and measure go as raw Integer values.
    ''' </summary>
    Declare Function SE_shape_get_all_points Lib "sde91" (ByVal Shape As Integer,
                                                              ByVal Rotation As Integer,
                                                              ByVal part_offsets As Integer,
                                                              ByRef subpart_offsets As Integer,
                                                              ByRef point_array As SE_POINT,
                                                              ByVal Z As Integer,
                                                              ByVal measure As Integer) As Integer

    ''' <summary>
    ''' Returns the bounds for part_num in the caller's SE_ENVELOPE.
    ''' </summary>
    Declare Function SE_shape_get_extent Lib "sde91" (ByVal Shape As Integer,
                                                          ByVal part_num As Integer,
                                                          ByRef Extent As SE_ENVELOPE) As Integer


    ''' <summary>
    ''' Creates the query-info handle that the set_tables, set_columns, set_where_clause and
    ''' set_by_clause calls and SE_stream_query_with_info all take ByVal. SE_queryinfo_free releases
    ''' it.
    ''' </summary>
    Declare Function SE_queryinfo_create Lib "sde91" _
                        (ByRef hQueryInfo As Integer) As Integer

    ''' <summary>
    ''' Declared as a Sub, so no status comes back and the release cannot be checked.
    ''' </summary>
    Declare Sub SE_queryinfo_free Lib "sde91" (ByVal query_info As Integer)



    ''' <summary>
    ''' pTableName and Aliases each pass the first element of an IntPtr array of native string
    ''' pointers, lNumTables long.
    ''' </summary>
    Declare Function SE_queryinfo_set_tables Lib "sde91" _
                        (ByVal hQueryInfo As Integer,
                         ByVal lNumTables As Integer,
                         ByRef pTableName As IntPtr,
                         ByRef Aliases As IntPtr) As Integer

    Declare Function SE_queryinfo_set_columns Lib "sde91" _
            (ByVal hQueryInfo As Integer,
             ByVal lNumCols As Integer,
             ByRef pFetchColName As IntPtr) As Integer


    Declare Function SE_queryinfo_set_where_clause Lib "sde91" _
                        (ByVal hQueryInfo As Integer,
                         ByVal condicion_where As String) As Integer

    Declare Function SE_stream_query_with_info Lib "sde91" _
                       (ByVal hQueryStream As Integer,
                        ByVal hQueryInfo As Integer) As Integer


    ''' <summary>
    ''' The ordering text is stored in the query info like the where clause, before
    ''' SE_stream_query_with_info applies the info to a stream.
    ''' </summary>
    Declare Function SE_queryinfo_set_by_clause Lib "sde91" _
                        (ByVal hQueryInfo As Integer,
                         ByVal order_by As String) As Integer

    ''' <summary>
    ''' The SE_stream_set_* calls take their value ByRef, so the address of the caller's variable
    ''' goes to the library. column is the position within the list given to the insert or update.
    ''' </summary>
    Declare Function SE_stream_set_smallint Lib "sde91" _
                             (ByVal stream As Integer,
                              ByVal column As Short,
                              ByRef short_val As Short) As Integer


    Declare Function SE_stream_set_double Lib "sde91" _
                             (ByVal stream As Integer,
                              ByVal column As Short,
                              ByRef val_double As Double) As Integer


    Declare Function SE_stream_set_float Lib "sde91" _
                             (ByVal stream As Integer,
                              ByVal column As Short,
                              ByRef val_float As Single) As Integer

    Declare Function SE_stream_set_integer Lib "sde91" _
                             (ByVal stream As Integer,
                              ByVal column As Short,
                              ByRef int_val As Integer) As Integer

    ''' <summary>
    ''' Takes a Byte by reference like SE_stream_get_string. It receives the first element of a Byte
    ''' array that holds the encoded text and ends with a zero byte.
    ''' </summary>
    Declare Function SE_stream_set_string Lib "sde91" _
                             (ByVal stream As Integer,
                              ByVal column As Short,
                              ByRef string_val As Byte) As Integer


    Declare Function SE_stream_set_shape Lib "sde91" _
                             (ByVal stream As Integer,
                              ByVal column As Short,
                              ByVal shape_val As Integer) As Integer


    ''' <summary>
    ''' Sends the rows held back while SE_stream_set_write_mode has buffering on.
    ''' </summary>
    Declare Function SE_stream_flush_buffered_writes Lib "sde91" _
                             (ByVal stream As Integer) As Integer

    ''' <summary>
    ''' Transactions belong to a connection: writes between start and commit stay pending, and
    ''' rollback discards them.
    ''' </summary>
    Declare Function SE_connection_start_transaction Lib "sde91" _
                             (ByVal connection As Integer) As Integer

    Declare Function SE_connection_rollback_transaction Lib "sde91" _
                             (ByVal connection As Integer) As Integer

    Declare Function SE_connection_commit_transaction Lib "sde91" _
                             (ByVal connection As Integer) As Integer

    ''' <summary>
    ''' The connection-level counterpart of SE_stream_get_ext_error, filling the same SE_ERROR
    ''' layout.
    ''' </summary>
    Declare Function SE_connection_get_ext_error Lib "sde91" _
        (ByVal connection As Integer, ByRef error_Renamed As SE_ERROR) As Integer

    ''' <summary>
    ''' filters passes the first of num_filters SE_FILTER structures laid out back to back at 512
    ''' bytes each. search_order takes SE_ATTRIBUTE_FIRST, SE_SPATIAL_FIRST or SE_OPTIMIZE, and each
    ''' filter's method takes one of the SM_* values.
    ''' </summary>
    Declare Function SE_stream_set_spatial_constraints Lib "sde91" _
           (ByVal stream As Integer, _
            ByVal search_order As Short, _
            ByVal calc_masks As Integer, _
            ByVal num_filters As Short, _
            ByRef filters As SE_FILTER) As Integer

    ''' <summary>
    ''' Together with the set call this allows read-modify-write: read the current SE_STREAM_SPEC,
    ''' change one field such as max_size, and set it back so the other fields keep their values.
    ''' </summary>
    Declare Function SE_connection_get_stream_spec Lib "sde91" _
                 (ByVal SE_CONNECTION As Integer, _
                  ByRef spec As SE_STREAM_SPEC) As Integer
    Declare Function SE_connection_set_stream_spec Lib "sde91" _
                 (ByVal SE_CONNECTION As Integer, _
                  ByRef spec As SE_STREAM_SPEC) As Integer
    ''' <summary>
    ''' buffered is a plain Integer flag. Once rows are buffered, SE_stream_flush_buffered_writes is
    ''' the call that sends them.
    ''' </summary>
    Declare Function SE_stream_set_write_mode Lib "sde91" _
                 (ByVal stream As Integer, _
                 ByVal buffered As Integer) As Integer

    '***********************************************************************************************************************
    'DECLARACION DE CONSTANTES PARA LA GESTION DE ERRORES 
    Public Function SdeERROR(ByVal NumError As Integer) As String
        ' Unstructured handler: on a runtime error control jumps to L0, and the function returns
        ' whatever it had assigned, or Nothing if it had assigned nothing yet.
        On Error GoTo L0
        ' Each code from -1 to -168 has its own Case with a Spanish message. For example,
        ' SdeERROR(SE_DB_IO_ERROR), that is -51, returns the database-level error text.
        Select Case NumError
            Case -1
                SdeERROR = "Error fatal en SDE. Posiblemente el usuario indicado no existe"

            Case -2
                SdeERROR = "El puntero a LAYERINFO no ha sido iniciado"

            Case -3
                SdeERROR = "La Shape indicada no tiene anotación"

            Case -4
                SdeERROR = "Ha terminado la carga de Shapes en modo STREAM"

            Case -5
                SdeERROR = "No se ha podido realizar la función porque SDE no está arrancado"

            Case -6
                SdeERROR = "La Shape indicada se ha dejado intacta"

            Case -7
                SdeERROR = "El número de conexiones al servidor ha alcanzado el máximo"

            Case -8
                SdeERROR = "El IOMGR del servidor no admite conexiones"

            Case -9
                SdeERROR = "La password introducida no es correcta"

            Case -10
                SdeERROR = "Error leyendo/ escribiendo en la red"

            Case -11
                SdeERROR = "TIMEOUT leyendo/escribiendo en la red"

            Case -12
                SdeERROR = "No ha sido posible reservar suficiente memoria para la tarea servidora"

            Case -13
                SdeERROR = "No ha sido posible reservar suficiente memoria para la tarea cliente"

            Case -14
                SdeERROR = "La llamada a función está fuera de contexto"

            Case -15
                SdeERROR = "No se tiene acceso al objeto"

            Case -16
                SdeERROR = "Excedido el máximo número de LAYERS en giomgr.defs"

            Case -17
                SdeERROR = "Falta una especificación para la LAYER"

            Case -18
                SdeERROR = "La LAYER indicada está bloqueada"

            Case -19
                SdeERROR = "La LAYER indicada ya existe"

            Case -20
                SdeERROR = "La LAYER indicada no existe"

            Case -21
                SdeERROR = "La LAYER está en uso por otro usuario"

            Case -22
                SdeERROR = "La Shape indicada (LAYER:FID) no existe"

            Case -23
                SdeERROR = "La shape indicada (LAYER:FID) ya existe"

            Case -24
                SdeERROR = "Ambos LAYERS deben ser el mismo para esto"

            Case -25
                SdeERROR = "No tiene permiso suficiente para realizar la operación"

            Case -26
                SdeERROR = "La columna tiene una restricción NOT NULL"

            Case -27
                SdeERROR = "Shape no válida. No puede ser verificada"

            Case -28
                SdeERROR = "Número de LAYER fuera del rango válido"

            Case -29
                SdeERROR = "Tipo de entidad no válido"

            Case -30
                SdeERROR = "Método de búsqueda no válido"

            Case -31
                SdeERROR = "Máscara de tipo de entidad no válida"

            Case -32
                SdeERROR = ""

            Case -33
                SdeERROR = "Tamaño de GRID no válido"

            Case -34
                SdeERROR = "Modo de bloqueo no válido"

            Case -35
                SdeERROR = "No se permite este tipo de Shape en el LAYER"

            Case -36
                SdeERROR = "Excedido el máximo número de puntos permitido"

            Case -37
                SdeERROR = "La tabla indicada no existe"

            Case -38
                SdeERROR = "La columna especificada no existe"

            Case -39
                SdeERROR = "Problema con el gestor de licencias de SDE"

            Case -40
                SdeERROR = "No quedan licencias SDE disponibles"

            Case -41
                SdeERROR = "El valor excede el rango válido"

            Case -42
                SdeERROR = "Cláusula WHERE no válida"

            Case -43
                SdeERROR = "El fichero de LOG no existe"

            Case -44
                SdeERROR = "No ha sido posible acceder al fichero de LOG"

            Case -45
                SdeERROR = "El fichero de LOG indicado no ha sido abierto para lectura/ escritura"

            Case -46
                SdeERROR = "Error de entrada/salida usando un fichero de LOG"

            Case -47
                SdeERROR = "No se han seleccionado o usado Shapes en la operación"

            Case -48
                SdeERROR = "No se han definido bloqueos"

            Case -49
                SdeERROR = "El bloqueo entra en conflicto con otro existente"

            Case -50
                SdeERROR = "Se ha alcanzado el máximo número de bloqueos simultáneos"

            Case -51
                SdeERROR = "Ha ocurrido un error a nivel de base de datos"

            Case -52
                SdeERROR = ""

            Case -53
                SdeERROR = "La columna tiene un tipo de datos no válido"

            Case -54
                SdeERROR = "Error de integridad topológica"

            Case -55
                SdeERROR = "Error de conversión de atributo"

            Case -56
                SdeERROR = "Definición de columna no válida"

            Case -57
                SdeERROR = ""

            Case -58
                SdeERROR = ""

            Case -59
                SdeERROR = "Error en fichero temporal: no se puede abrir o disco lleno"

            Case -60
                SdeERROR = "El tamaño del Grid del índice espacial es demasiado pequeño"

            Case -61
                SdeERROR = "La licencia Run-Time de SDE ha expirado. No se permiten LOGINS"

            Case -62
                SdeERROR = "La tabla ya existe"

            Case -63
                SdeERROR = "Ya existe un índice con ese nombre"

            Case -64
                SdeERROR = "El índice indicado no existe"

            Case -65
                SdeERROR = "El puntero es nulo o no válido"

            Case -66
                SdeERROR = "El valor del parámetro no es válido"

            Case -67
                SdeERROR = ""

            Case -68
                SdeERROR = ""

            Case -69
                SdeERROR = "El IOMGR ha perdido la conexión con el gestor de base de datos"

            Case -70
                SdeERROR = "Un arco (stratpt, midpt, endpt) ya existe"

            Case -71
                SdeERROR = "Puntero SE_ANNO no inicializado"

            Case -72
                SdeERROR = "El punto no existe en la FEAT"

            Case -73
                SdeERROR = "Los puntos especificados deben ser adyacentes"

            Case -74
                SdeERROR = "Punto medio no válido"

            Case -75
                SdeERROR = "Punto final especificado no es válido"

            Case -76
                SdeERROR = "Radio especificado no válido"

            Case -77
                SdeERROR = "Operación no permitida porque el LAYER es LOAD ONLY MODE"

            Case -78
                SdeERROR = "La tabla LAYERS no existe"

            Case -79
                SdeERROR = "Error escribiendo o creando un fichero de texto"

            Case -80
                SdeERROR = "Excedido el tamaño máximo de un BLOB"

            Case -81
                SdeERROR = ""

            Case -82
                SdeERROR = "ERROR de integridad del modelo"

            Case -83
                SdeERROR = "Función u opción no implementada todavía"

            Case -84
                SdeERROR = "Esta Shape tiene un CAD"

            Case -85
                SdeERROR = "Identificativo de transacción interno no válido"

            Case -86
                SdeERROR = "El nombre de la LAYER no puede estar vacío"

            Case -87
                SdeERROR = "Ha usado una clave de configuración de la LAYER no válida"

            Case -88
                SdeERROR = "La Versión/Release de SDE no es válida"

            Case -89
                SdeERROR = "Existe la tabla VERSION"

            Case -90
                SdeERROR = ""

            Case -91
                SdeERROR = "La variable contiene un valor no válido"

            Case -92
                SdeERROR = "La conexión es Nula, está cerrada o no es del tipo adecuado"

            Case -93
                SdeERROR = "La password de administrador no es válida"

            Case -94
                SdeERROR = ""

            Case -95
                SdeERROR = "No se ha definido la variable $SDEHOME y es necesaria una"

            Case -96
                SdeERROR = "El usuario debe ser el propietario de la tabla"

            Case -97
                SdeERROR = "El proceso especificado no corresponde a un servidor SDE"

            Case -98
                SdeERROR = "El gestor de base de datos no aceptó usuario/password"

            Case -99
                SdeERROR = "Ha tardado demasiado en teclear su password"

            Case -100
                SdeERROR = "No se ha encontrado el equipo servidor"

            Case -101
                SdeERROR = "La instancia SDE indicada no está arrancada en el equipo servidor"

            Case -102
                SdeERROR = "No existe la línea de SDE en el fichero /etc/services"

            Case -103
                SdeERROR = "Se ha intentado obtener estadísticas de un campo no numérico"

            Case -104
                SdeERROR = ""

            Case -105
                SdeERROR = "Uso no válido de la función grant/revoke"

            Case -106
                SdeERROR = "El path SDEHOME es nulo o no válido"

            Case -107
                SdeERROR = "El STREAM no existe"

            Case -108
                SdeERROR = "Excedido el máximo número de STREAMS"

            Case -109
                SdeERROR = "Excedido el máximo número de MUTEXS del sistema"

            Case -110
                SdeERROR = "Esta conexión está bloqueada por otra THREAD"

            Case -111
                SdeERROR = "Esta conexión está siendo usada por otro THREAD"

            Case -112
                SdeERROR = "La sentencia SQL no es un SELECT"

            Case -113
                SdeERROR = "La llamada a función ha sido realizada fuera de secuencia"

            Case -114
                SdeERROR = ""

            Case -115
                SdeERROR = ""

            Case -116
                SdeERROR = ""

            Case -117
                SdeERROR = ""

            Case -118
                SdeERROR = ""

            Case -119
                SdeERROR = "Tipo de filtro espacial no reconocido"

            Case -120
                SdeERROR = "La Shape no tiene CAD"

            Case -121
                SdeERROR = "No hay ninguna instancia de SDE corriendo en el servidor"

            Case -122
                SdeERROR = "La instancia tiene una versión anterior a 2.0"

            Case -123
                SdeERROR = "Unidades del sistema < 1 o > 2147483647"

            Case -124
                SdeERROR = "Pies, Metrs, Grados decimales u Otros"

            Case -125
                SdeERROR = "Puntero SE_CAD no inicializado"

            Case -126
                SdeERROR = ""

            Case -127
                SdeERROR = "Los filtros espaciales no son válidos para buscar"

            Case -128
                SdeERROR = "Operación no válida en el STREAM indicado"

            Case -129
                SdeERROR = "La columna contiene valores NOT NULL durante SE_layer_create()"

            Case -130
                SdeERROR = "No hay máscaras espaciales disponibles"

            Case -131
                SdeERROR = "Programa Iomgr no encontrado"

            Case -132
                SdeERROR = "La operación no puede ser realizada en este sistema. Necesita un servidor"

            Case -133
                SdeERROR = "Solo se permite una columna espacial"

            Case -134
                SdeERROR = ""

            Case -135
                SdeERROR = ""

            Case -136
                SdeERROR = "Las Shapes son de tipos incompatibles"

            Case -137
                SdeERROR = "El OFFSET de una parte no es válido"

            Case -138
                SdeERROR = "El sistema de coordenadas del objeto es incompatible"

            Case -139
                SdeERROR = "Coordenadas fuera del rango válido definido en SDE"

            Case -140
                SdeERROR = "Excedido el máximo de Layers en el caché"

            Case -141
                SdeERROR = "Elpuntero al objeto de sistema de coordenadas no es válido"

            Case -142
                SdeERROR = "El identificativo del sistema de coordenadas no es válido"

            Case -143
                SdeERROR = "La descripción del sistema de coordenadas no es válida"

            Case -144
                SdeERROR = ""

            Case -145
                SdeERROR = "Error proyectando puntos de la Shape"

            Case -146
                SdeERROR = "Excedido el máximo de bytes de un array"

            Case -147
                SdeERROR = "2 donuts o 2 contornos se superponen"

            Case -148
                SdeERROR = "Número de puntos inferior al requerido por el elemento gráfico"

            Case -149
                SdeERROR = "Separador de parte en posición errónea"

            Case -150
                SdeERROR = "El polígono no está cerrado adecuadamente"

            Case -151
                SdeERROR = "El polígono externo no encierra todos los agujeros"

            Case -152
                SdeERROR = "El polígono no tiene area"

            Case -153
                SdeERROR = "El polígono tiene una linea vertical"

            Case -154
                SdeERROR = "Los contornos del polígono se solapan"

            Case -155
                SdeERROR = "Linestring o borde de polígono autointersectado"

            Case -156
                SdeERROR = "No es válido el fichero Export"

            Case -157
                SdeERROR = "Intento de modificar o liberar una Shape de solo lectura desde un STABLE"

            Case -158
                SdeERROR = "Data Source no válido"

            Case -159
                SdeERROR = ""

            Case -160
                SdeERROR = "Intento de borrar CAD o Anotación"

            Case -161
                SdeERROR = "Nombre de columna espacial igual al nombre de la tabla"

            Case -162
                SdeERROR = "Nombre de base de datos no válido"

            Case -163
                SdeERROR = "Extensión SQL espacial no presente en el gestor de base de datos"

            Case -164
                SdeERROR = "Parámetro de dimensión en SDODIM no encontrado en fichero dbtune"

            Case -165
                SdeERROR = "Parámetro de dimensión en SDODIM falta o está corrupto"

            Case -166
                SdeERROR = "La operación actual no está soportada en NORMALIZED LAYERS"

            Case -167
                SdeERROR = "Opción no válida: REGISTR¿ERED LAYERS no permite esta opción"

            Case -168
                SdeERROR = "El usuario tiene acceso en modo solo lectura a SE_ROW_ID"

            ' Every code outside -1 to -168 lands here, including SE_SUCCESS (0), any positive
            ' number and SE_NULL_VALUE (-1004).
            Case Else
                SdeERROR = ""

        End Select

' The normal path and the error path both end here, so the label serves only as the handler's
' target.
L0:

    End Function

    '***********************************************************************************************************************
    'DECLARACION DE CONSTANTES PARA LA LLAMADA A LAS DISTINTAS FUNCIONES DE LA DLL

    'CONSTANTES PARA LA FUNCION SE_shape_as_text()
    Private Const SE_MAX_COLUMN_LEN As Short = 32
    ''' <summary>
    ''' These lengths size the inline strings of the structures below. SE_MAX_COLUMN_LEN gives the
    ''' 32 characters of SE_COLUMN_DEF.column_name and SE_FILTER.column.
    ''' </summary>
    Private Const SE_MAX_TABLE_LEN As Short = 160
    Private Const SE_MAX_DATABASE_LEN As Short = 32
    Private Const SE_MAX_OWNER_LEN As Short = 32
    ''' <summary>
    ''' 32 + 32 + 160 + 2 = 226 characters, the width of SE_FILTER.table and
    ''' SE_FILTER.Relleno_table.
    ''' </summary>
    Private Const SE_QUALIFIED_TABLE_NAME As Short = (SE_MAX_DATABASE_LEN + SE_MAX_OWNER_LEN + SE_MAX_TABLE_LEN + 2)

    'CONSTANTES PARA EL MANEJO DE ERRRORES
    Public Const SE_MAX_MESSAGE_LENGTH As Short = 512
    ''' <summary>
    ''' Together with SE_MAX_MESSAGE_LENGTH this sets the inline widths of SE_ERROR.err_msg1 (512)
    ''' and err_msg2 (4096).
    ''' </summary>
    Public Const SE_MAX_SQL_MESSAGE_LENGTH As Short = 4096

    ''' <summary>
    ''' The same code that SdeERROR maps in its -51 case.
    ''' </summary>
    Public Const SE_DB_IO_ERROR As Short = -51
    Public Const SE_SUCCESS As Short = 0
    ''' <summary>
    ''' Lies outside the -1 to -168 range that SdeERROR names, so it falls to Case Else there.
    ''' </summary>
    Public Const SE_NULL_VALUE As Short = -1004

    Public Const vbSrcCopy As Integer = 7
    Public Const SE_SHAPE_FILTER As Short = 1

    ' SE_SEARCH_ORDER constants
    Public Const SE_ATTRIBUTE_FIRST As Short = 1
    ''' <summary>
    ''' Values for search_order in SE_stream_set_spatial_constraints.
    ''' </summary>
    Public Const SE_SPATIAL_FIRST As Short = 2
    Public Const SE_OPTIMIZE As Short = 3

    ''' <summary>
    ''' Each value is a different power of two, so Or keeps every bit separate. For example,
    ''' SE_TRACE_API_VERBOSE Or SE_TRACE_FLUSH is 18, for trace_mode in SE_trace_on.
    ''' </summary>
    Public Const SE_TRACE_API_BRIEF As Short = 1
    Public Const SE_TRACE_API_VERBOSE As Short = 2
    Public Const SE_TRACE_TIME_MINSEC As Short = 4
    Public Const SE_TRACE_TIME_HRMINSEC As Short = 8
    Public Const SE_TRACE_FLUSH As Short = 16
    ''' <summary>
    ''' Values for Rotation in SE_shape_get_all_points.
    ''' </summary>
    Public Const SE_DEFAULT_ROTATION As Short = 0
    Public Const SE_LEFT_HAND_ROTATION As Short = 1
    Public Const SE_RIGHT_HAND_ROTATION As Short = 2

    ' Spatial mask values for SE_stream_set_spatial_constraints()
    Public Const SM_ENVP As Short = 0
    ''' <summary>
    ''' Values for the method field of SE_FILTER. They rise from 0 to 16, and 14 has no name here.
    ''' </summary>
    Public Const SM_ENVP_BY_GRID As Short = 1
    Public Const SM_CP As Short = 2
    Public Const SM_LCROSS As Short = 3
    Public Const SM_COMMON As Short = 4
    Public Const SM_CP_OR_LCROSS As Short = 5
    Public Const SM_LCROSS_OR_CP As Short = 5
    ''' <summary>
    ''' SM_ET_OR_AI, SM_AI_OR_ET, SM_ET_OR_II and SM_II_OR_ET are all 6, and the names at 5, 7 and 8
    ''' also come in pairs. A value read back therefore cannot tell which name was used.
    ''' </summary>
    Public Const SM_ET_OR_AI As Short = 6
    Public Const SM_AI_OR_ET As Short = 6
    Public Const SM_ET_OR_II As Short = 6
    Public Const SM_II_OR_ET As Short = 6
    Public Const SM_AI As Short = 7
    Public Const SM_II As Short = 7
    Public Const SM_AI_NO_ET As Short = 8
    Public Const SM_II_NO_ET As Short = 8
    Public Const SM_PC As Short = 9
    Public Const SM_SC As Short = 10
    Public Const SM_PC_NO_ET As Short = 11
    Public Const SM_SC_NO_ET As Short = 12
    Public Const SM_PIP As Short = 13
    Public Const SM_IDENTICAL As Short = 15
    Public Const SM_CBM As Short = 16

    ' SDE column types
    Public Const SE_SMALLINT_TYPE As Short = 1
    ''' <summary>
    ''' The codes for SE_COLUMN_DEF.sde_type. For example, sde_type 8 matches SE_SHAPE_TYPE, whose
    ''' value is read with SE_stream_get_shape rather than a scalar getter.
    ''' </summary>
    Public Const SE_INTEGER_TYPE As Short = 2
    Public Const SE_FLOAT_TYPE As Short = 3
    Public Const SE_DOUBLE_TYPE As Short = 4
    Public Const SE_STRING_TYPE As Short = 5
    Public Const SE_BLOB_TYPE As Short = 6
    Public Const SE_DATE_TYPE As Short = 7
    Public Const SE_SHAPE_TYPE As Short = 8
    Public Const SE_RASTER_TYPE As Short = 9


    '***********************************************************************************************************************
    'DECLARACION DE ESTRUCTURAS DE LA DLL

    Public Structure SE_ENVELOPE
        ''' <summary>
        ''' Four Doubles, 32 bytes. SE_shape_get_extent fills it and SE_shape_generate_rectangle
        ''' reads it.
        ''' </summary>
        Public MinX As Double
        Public MinY As Double
        Public MaxX As Double
        Public MaxY As Double
    End Structure

    ''' <summary>
    ''' The marshaled size is 4 + 4 + 512 + 4096 = 4616 bytes, so the library writes both messages
    ''' straight into the inline blocks.
    ''' </summary>
    Public Structure SE_ERROR
        Public sde_error As Integer
        Public ext_error As Integer
        ''' <summary>
        ''' VBFixedString governs only Visual Basic's own file functions such as FileGet and
        ''' FilePut. The MarshalAs ByValTStr with SizeConst is what gives the string a fixed inline
        ''' block in native calls.
        ''' </summary>
        <VBFixedString(SE_MAX_MESSAGE_LENGTH), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=SE_MAX_MESSAGE_LENGTH)>
        Public err_msg1 As String
        <VBFixedString(SE_MAX_SQL_MESSAGE_LENGTH), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=SE_MAX_SQL_MESSAGE_LENGTH)>
        Public err_msg2 As String
    End Structure

    ''' <summary>
    ''' Two Doubles, 16 bytes, so an array of points lies back to back as X, Y pairs for the
    ''' generate and get-points calls.
    ''' </summary>
    Public Structure SE_POINT
        Public X As Double
        Public Y As Double
    End Structure

    ''' <summary>
    ''' Laid out as 32 name bytes, then sde_type at 32, Size at 36 and decimal_digits at 40. Two
    ''' padding bytes follow, then nulls_allowed at 44 and row_id_type at 48, and the total rounds
    ''' up to 52 bytes. The padding comes from aligning an Integer after a Short.
    ''' </summary>
    Public Structure SE_COLUMN_DEF
        <VBFixedString(SE_MAX_COLUMN_LEN), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=SE_MAX_COLUMN_LEN)>
        Public column_name As String
        Public sde_type As Integer
        Public Size As Integer
        Public decimal_digits As Short
        Public nulls_allowed As Integer
        Public row_id_type As Short
    End Structure


    ''' <summary>
    ''' With four-byte alignment the fields fall at table 0, column 226, filter_type 260, Shape 264,
    ''' Relleno_table 268, method 496, truth 500, cbm_source 504 and cbm_object_code 508. That gives
    ''' 512 bytes per filter. Shape holds a handle from SE_shape_create.
    ''' </summary>
    Public Structure SE_FILTER
        <VBFixedString(SE_QUALIFIED_TABLE_NAME), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=SE_QUALIFIED_TABLE_NAME)>
        Public table As String
        <VBFixedString(SE_MAX_COLUMN_LEN), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=SE_MAX_COLUMN_LEN)>
        Public column As String
        Public filter_type As Integer
        Public Shape As Integer
        <VBFixedString(SE_QUALIFIED_TABLE_NAME), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=SE_QUALIFIED_TABLE_NAME)>
        Public Relleno_table As String
        Public method As Integer
        Public truth As Integer
        Public cbm_source As Integer
        Public cbm_object_code As Integer
    End Structure

    ''' <summary>
    ''' ptr_tables and Where are native addresses the caller supplies, for example the where text
    ''' from Marshal.StringToHGlobalAnsi and an unmanaged array of table-name pointers. Such memory
    ''' stays allocated until Marshal.FreeHGlobal.
    ''' </summary>
    Public Structure SE_SQL_CONSTRUCT
        Public num_tables As Integer
        Public ptr_tables As IntPtr
        Public Where As IntPtr
    End Structure


    ''' <summary>
    ''' The same three fields as SE_SQL_CONSTRUCT with Integer addresses, for the second
    ''' SE_stream_query overload.
    ''' </summary>
    Public Structure SE_SQL_CONSTRUCT2
        Public num_tables As Integer
        Public ptr_tables As Integer
        Public Where As Integer
    End Structure

    ''' <summary>
    ''' SE_RELEASE is embedded by value, so its 112 bytes come first, with connections at 112 and
    ''' system_mode at 116.
    ''' </summary>
    Public Structure SE_INSTANCE_STATUS

        ' Release information
        Public Version As SE_RELEASE
        Public connections As Integer
        Public system_mode As Integer

    End Structure


    ''' <summary>
    ''' major, minor and bug take 12 bytes and desc 96 more, so release sits at 108 and the
    ''' structure is 112 bytes.
    ''' </summary>
    Public Structure SE_RELEASE
        Public major As Integer
        Public minor As Integer
        Public bug As Integer
        <VBFixedString((96)), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=96)>
        Public desc As String
        Public release As Integer
    End Structure


    ''' <summary>
    ''' Ten Integers, 40 bytes, passed ByRef both to read and to write the connection's stream
    ''' settings.
    ''' </summary>
    Public Structure SE_STREAM_SPEC

        Public min_size As Integer   ' Minimum number of objects to send to the client
        Public max_size As Integer    ' Maximum number of objects to send to the client
        Public min_objects As Integer    ' Smallest number of objects to stream, -INT_BIG to INT_BIG
        Public max_array_size As Integer    ' Maximum numbers of elements in a column array
        Public attribute_bytes As Integer    ' Number of bytes in the attribute portion of the row data
        Public shape_point_bytes As Integer    ' Number of bytes used for storing shape point values
        Public blob_bytes As Integer    ' Number of bytes in the blob portion of the row data
        Public max_bytes_per_blob As Integer    ' Maximum size of any blob column in the result
        Public stream_pool_size As Integer    ' Number of SDE_STREAMs (bytes) used to store row buffers
        Public raster_buf_size As Integer    ' Size of the buffer used to return raster (bytes)
    End Structure


#Region "Enumerados del Visor"
    'TIPOS DE RASTERS QUE SE PUEDEN CARGAR EN EL VISOR DE GEOPISTA.
    Public Enum tipoRaster
        tipoRasterSinGeoreferencias = 1          'LOS RASTER QUE NO TIENE INFORMACIÓN DE GEOREFERENCIACION.
        ''' <summary>
        ''' Has no initializer, so it takes the next value, 2.
        ''' </summary>
        tipoRasterGeoreferenciado               'RASTERS QUE TIENE INFORMACIÓN DE GEOREFERENCIACIÓN.
    End Enum

    'TIPOS DE GEOMETRIAS POSIBLES PARA LAS FEATURES
    Public Enum TiposObjetos
        ''' <summary>
        ''' Geometry kinds run from 21 to 25 and the remaining kinds from 31 to 45, with 26 to 30
        ''' unused; BASURA is 0. These values do not overlap the SDE column type codes 1 to 9.
        ''' </summary>
        miPunto = 21
        miLinea = 22
        miPoligono = 23
        miMultipunto = 24
        miRectangulo = 25
        miTexto = 31
        miCentroide = 32
        miMasa = 33
        miParcela = 34
        miSubparcela = 35
        miConspun = 36
        miConspol = 37
        mihoja = 38
        miConstru = 39
        miIndex = 40
        mimapa = 41
        miGenerico = 42
        ''' <summary>
        ''' MASA and cuMasa equal miMasa (33), and each alias below likewise equals one base member.
        ''' A test such as x = TiposObjetos.Edificio is true for miConstru, a Select Case branch on
        ''' one alias also catches its twins, and Enum.GetName or ToString on 39 may return any of
        ''' its names.
        ''' </summary>
        MASA = miMasa
        cuMasa = miMasa
        PARCELA = miParcela
        ''' <summary>
        ''' LeeFicheroAsc gives this type to the parcel it reads from the FXCC's ASC file.
        ''' </summary>
        asc = miParcela
        SUBPARCELA = miSubparcela
        cuSubparcela = miSubparcela
        POligonoSubparcela = miSubparcela
        CONSTRU = miConstru
        cuConstru = miConstru
        CONSTRUCCION = miConstru
        Edificio = miConstru
        edificacion = miConstru
        ''' <summary>
        ''' NodoPunto is 21, the same value as miPunto.
        ''' </summary>
        NodoPunto = miPunto
        ''' <summary>
        ''' A Parcelario that has no type yet is 0, and the RefCat setter takes it for a parcel.
        ''' </summary>
        BASURA = 0
        ''' <summary>
        ''' Only PlanchaShape uses these (nothing outside it calls it): an Encl_Subparcela parent
        ''' yields Encl_Construccion pieces, and an Encl_Municipio takes the new shape as it is.
        ''' </summary>
        Encl_Municipio = 43
        Encl_Subparcela = 44
        Encl_Construccion = 45
    End Enum

    'TIPOS DE RELLENO A USAR AL DIBUJAR
    Public Enum miFillStyle
        miSolidFill = 0
        miTransparentFill = 1
        miHorizontalFill = 2
        miVerticalFill = 3
        miUpwardDiagonalFill = 4
        miDownwardDiagonalFill = 5
        miCrossFill = 6
        miDiagonalCrossFill = 7
        miLightGrayFill = 8
        miGrayFill = 9
        miDarkGrayFill = 10
        ''' <summary>
        ''' Jumps to 13, leaving 11 and 12 without names. An Integer 11 still converts to
        ''' miFillStyle without error, since .NET enums accept unnamed values.
        ''' </summary>
        miEstiloVertical = 13
    End Enum

#End Region

End Module
