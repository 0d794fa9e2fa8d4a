' Holds the description of one geographic layer together with the handles used to read it: a data
' connection, or shapefile and dBASE readers, chosen by the connection type. Most members are
' plain stored values, but two are filled lazily on first read. TableDesc, for CatSDO connections
' only, queries the table Owner.TablaName through the connection and turns the result's column
' schema into field names and types. Extent builds a bounding rectangle from the shapefile or from
' fixed bounds, caches it and hands out copies. Dispose releases the readers and, except for
' CatSDO, also drops the connection and cached values so they are rebuilt on next use.
Imports System.Data
Imports System.Windows.Forms


Public Class GeoDataSet
    Implements IDisposable

    Private mvarAllowSharing As Boolean
    Private mvarHasMeasure As Boolean
    Private mvarHasZ As Boolean
    Private mvarName As String
    Private mvarOwner As String
    Private mvarShapeType As ShapeTypeConstants
    Private mvarLayerId As Integer
    ''' <summary>
    ''' Table or file name. For CatSDO it is joined to mvarOwner as Owner.TablaName when the table
    ''' description is built, and the second constructor fills it from shpFile.
    ''' </summary>
    Private mvarTablaName As String
    Private mvarGsize1 As Double
    Private mvarXYUnits As Double
    Private mvarFalseX As Double
    Private mvarFalseY As Double
    ''' <summary>
    ''' Cache for the TableDesc getter. It stays Nothing until it is first read on a CatSDO
    ''' connection or until it is set directly.
    ''' </summary>
    Private mvarTableDesc As TableDesc

    ''' <summary>
    ''' Both the TableDesc getter and DameTableDesc read the connection type from this object, so it
    ''' must be set before TableDesc is read.
    ''' </summary>
    Private mvarConexion As DataConnection

    Private mvarFShape As ficheroShapes
    Private mvarFDBF As FicheroDBASE
    Private mvarTipoConexion As ConectionType
    ''' <summary>
    ''' Cache for Extent, where Nothing means not yet computed. Dispose clears it for non-CatSDO
    ''' layers.
    ''' </summary>
    Private mvarExtent As Rectangle
    Private mvarRem_conexion As Integer

    Friend Property Rem_conexion() As Integer
        Get
            Rem_conexion = mvarRem_conexion
        End Get
        Set(ByVal Value As Integer)
            mvarRem_conexion = Value
        End Set
    End Property

    Public Property AllowSharing() As Boolean
        Get
            AllowSharing = mvarAllowSharing
        End Get
        Set(ByVal Value As Boolean)
            mvarAllowSharing = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Name = mvarName
        End Get
        Set(ByVal Value As String)
            mvarName = Value
        End Set
    End Property

    Friend Property Owner() As String
        Get
            Owner = mvarOwner
        End Get
        Set(ByVal Value As String)
            mvarOwner = Value
        End Set
    End Property

    Public Property ShapeType() As ShapeTypeConstants
        Get
            ShapeType = mvarShapeType
        End Get
        Set(ByVal Value As ShapeTypeConstants)
            mvarShapeType = Value
        End Set
    End Property

    Friend Property LayerId() As Integer
        Get
            LayerId = mvarLayerId
        End Get
        Set(ByVal Value As Integer)
            mvarLayerId = Value
        End Set
    End Property

    Friend Property TablaName() As String
        Get
            TablaName = mvarTablaName
        End Get
        Set(ByVal Value As String)
            mvarTablaName = Value
        End Set
    End Property

    Friend Property Gsize1() As Double
        Get
            Gsize1 = mvarGsize1
        End Get
        Set(ByVal Value As Double)
            mvarGsize1 = Value
        End Set
    End Property

    Friend Property XYUnits() As Double
        Get
            XYUnits = mvarXYUnits
        End Get
        Set(ByVal Value As Double)
            mvarXYUnits = Value
        End Set
    End Property

    Friend Property FalseX() As Double
        Get
            FalseX = mvarFalseX
        End Get
        Set(ByVal Value As Double)
            mvarFalseX = Value
        End Set
    End Property

    Friend Property FalseY() As Double
        Get
            FalseY = mvarFalseY
        End Get
        Set(ByVal Value As Double)
            mvarFalseY = Value
        End Set
    End Property

    Public Property TableDesc() As TableDesc
        Get
            ' The description is built lazily, and only for CatSDO connections. For any other type
            ' the getter returns whatever was last set, possibly Nothing. A Nothing result from
            ' DameTableDesc leaves the cache empty, so the query runs again on the next read.
            If mvarTableDesc Is Nothing Then
                If (mvarConexion.tipoConexion = ConectionType.CatSDO) Then
                    mvarTableDesc = DameTableDesc(mvarOwner & "." & mvarTablaName)
                End If
            End If
            TableDesc = mvarTableDesc
        End Get
        Set(ByVal value As TableDesc)
            mvarTableDesc = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a field list by running a query on the table and reading the schema of the returned
    ''' reader rather than its rows. The geometry column and the NINTERNO column are skipped.
    ''' </summary>
    Private Function DameTableDesc(NombreTabla As String) As TableDesc
        Try
            Dim rs As Object
            ' A name holding anything but letters, digits, _, $, #, dots or double quotes is
            ' refused with Nothing before it is placed into the SQL text.
            If Not System.Text.RegularExpressions.Regex.IsMatch(NombreTabla, "^[A-Za-z0-9_$#.""]+$") Then Return Nothing
            If (mvarConexion.tipoConexion = ConectionType.CatSDO) Then
                ' ROWNUM <= 1 limits the CatSDO query to a single row, since only the column
                ' schema is used.
                rs = mvarConexion.Execute("SELECT * FROM " & NombreTabla & " WHERE ROWNUM <=1")
            Else
                rs = mvarConexion.Execute("SELECT * FROM " & NombreTabla)
            End If
            ' rs is late bound, so GetSchemaTable and dispose are resolved at run time. The schema
            ' table has one row per column and is taken before the reader is disposed.
            Dim Tablas As DataTable = rs.GetSchemaTable
            rs.dispose()

            Dim salida As New CatObjects.TableDesc
            'aquí rellemos los valores de la tabla
            'buscamos los nombres de los campos

            'quitamos el campo interno y el sdo_geometry
            Dim soloTabla As String = Mid(NombreTabla, InStrRev(NombreTabla, ".") + 1)
            ' FieldCount excludes the columns skipped below: one for SDO-prefixed names and for
            ' any other name, two for SDC-prefixed names. The owner part is removed first. For
            ' example, an SDC table whose schema has 5 rows gets FieldCount 3.
            If UCase(Left(soloTabla, 3)) = "SDO" Then
                salida.FieldCount = Tablas.Rows.Count - 1
            ElseIf UCase(Left(soloTabla, 3)) = "SDC" Then
                salida.FieldCount = Tablas.Rows.Count - 2
            Else
                salida.FieldCount = Tablas.Rows.Count - 1
            End If

            Dim i As Integer = 0
            For Each row As DataRow In Tablas.Rows
                ' Geometry-typed columns and NINTERNO are skipped, and i only advances for kept
                ' columns, so fields are packed from index 0 in schema order.
                If UCase(row.Item("datatype").ToString) <> "CATOBJECTS.SDOGEOMETRY" And UCase(row.Item("columnname").ToString) <> "NINTERNO" Then
                    salida.FieldName(i) = row.Item("columnname").ToString

                    Select Case UCase(row.Item("datatype").ToString)
                        ' All .NET integral types and Decimal map to moLong. An unmapped type
                        ' shows a message box and leaves that field's type unset, but the field is
                        ' still added.
                        Case "SYSTEM.INT64", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.DECIMAL"
                            salida.FieldType(i) = FieldTypeConstants.moLong
                        Case "SYSTEM.STRING"
                            salida.FieldType(i) = FieldTypeConstants.moString
                        Case "SYSTEM.DOUBLE", "SYSTEM.SINGLE"
                            salida.FieldType(i) = FieldTypeConstants.moDouble
                        Case "SYSTEM.DATETIME"
                            salida.FieldType(i) = FieldTypeConstants.moDate
                        Case Else
                            MessageBox.Show("NO PROGRAMADO")
                    End Select
                    salida(i) = row.Item("columnsize")
                    ' Concatenating onto 0 yields a digit string that is converted again on
                    ' assignment. For example, precision 10 becomes "010" and therefore 10.
                    salida.FieldPrecision(i) = 0 & row.Item("numericprecision")
                    salida.FieldScale(i) = 0 & row.Item("numericscale")
                    i = i + 1
                End If
            Next
            Return salida
        Catch ex As Exception
            ' Any failure, from the query or from filling the description, yields Nothing rather
            ' than a partial description.
            Return Nothing
        End Try
    End Function

    Public Property Connection() As DataConnection
        Get
            Connection = mvarConexion
        End Get
        Set(ByVal Value As DataConnection)
            mvarConexion = Value
        End Set
    End Property

    Friend Property ConnShape() As ficheroShapes
        Get
            ConnShape = mvarFShape
        End Get
        Set(ByVal Value As ficheroShapes)
            mvarFShape = Value
        End Set
    End Property

    Friend Property connDBF() As FicheroDBASE
        Get
            connDBF = mvarFDBF
        End Get
        Set(ByVal Value As FicheroDBASE)
            mvarFDBF = Value
        End Set
    End Property

    Friend Property TipoConexion() As ConectionType
        Get
            TipoConexion = mvarTipoConexion
        End Get
        Set(ByVal Value As ConectionType)
            mvarTipoConexion = Value
        End Set
    End Property

    Friend Property Extent() As Rectangle
        Get
            Try

                Dim grande As Rectangle
                Dim top As Double
                Dim bottom As Double
                Dim left As Double
                Dim right As Double

                ' The extent is computed once and cached. Later reads reuse mvarExtent until
                ' Dispose clears it or the setter replaces it.
                If mvarExtent Is Nothing Then
                    Select Case mvarTipoConexion
                        Case ConectionType.CatShapefile
                            ' a veces falla nose pq.
                            Try
                                ' The shapefile extent comes from the reader. If that call throws,
                                ' the same fixed bounds used by the other branches are taken
                                ' instead.
                                mvarFShape.GetExtent(top, bottom, left, right)
                            Catch ex As Exception
                                bottom = 3131931.26718619
                                top = 4859444.0625
                                left = -1004426.0103174
                                right = 1127056.84269917

                            End Try

                            mvarExtent = New Rectangle
                            mvarExtent.Bottom = bottom
                            mvarExtent.Top = top
                            mvarExtent.Left = left
                            mvarExtent.Right = right

                        ' Direct Oracle, DXF and GDAL layers never measure their data; they always
                        ' receive the fixed bounds.
                        Case ConectionType.catOracleDirect

                            bottom = 3131931.26718619
                            top = 4859444.0625
                            left = -1004426.0103174
                            right = 1127056.84269917


                            mvarExtent = New Rectangle
                            mvarExtent.Bottom = bottom
                            mvarExtent.Top = top
                            mvarExtent.Left = left
                            mvarExtent.Right = right


                        Case ConectionType.CatDXF, ConectionType.catGDAL

                            If mvarExtent Is Nothing Then

                                bottom = 3131931.26718619
                                top = 4859444.0625
                                left = -1004426.0103174
                                right = 1127056.84269917


                                mvarExtent = New Rectangle
                                mvarExtent.Bottom = bottom
                                mvarExtent.Top = top
                                mvarExtent.Left = left
                                mvarExtent.Right = right
                            End If
                    End Select
                End If
                ' A fresh copy is returned so callers cannot alter the cached rectangle. If
                ' mvarExtent is still Nothing here, as happens for an unlisted connection type,
                ' reading Top throws, and the catch reports the error and returns Nothing.
                grande = New Rectangle()
                grande.Top = mvarExtent.Top
                grande.Bottom = mvarExtent.Bottom
                grande.Right = mvarExtent.Right
                grande.Left = mvarExtent.Left

                Return grande
            Catch ex As Exception
                ShowError("Extent", ex, True)
            End Try
            Return Nothing
        End Get
        Set(ByVal Value As Rectangle)
            ' The rectangle is stored as given, without copying, and is returned as a copy on
            ' later reads.
            mvarExtent = Value
        End Set
    End Property


    ''' <summary>
    ''' The readers are disposed and cleared for every type. The connection, table description and
    ''' extent are dropped, and the type is reset to catSDE, only when the type is not CatSDO.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mvarFShape Is Nothing Then
            mvarFShape.Dispose()
            mvarFShape = Nothing
        End If
        If Not mvarFDBF Is Nothing Then
            mvarFDBF.Dispose()
            mvarFDBF = Nothing
        End If
        If Not mvarTipoConexion = ConectionType.CatSDO Then
            mvarTipoConexion = ConectionType.catSDE
            mvarConexion = Nothing
            mvarTableDesc = Nothing
            mvarExtent = Nothing
        End If
    End Sub

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' TipoConexion arrives as an Integer and is converted to the enum. Owner, the connection and
    ''' the readers are left unset and must be filled before TableDesc or Extent is read.
    ''' </summary>
    Public Sub New(Nombre As String, TipoConexion As Integer, shpFile As String, tipoShape As ShapeTypeConstants)
        Try
            mvarName = Nombre
            mvarTipoConexion = TipoConexion
            mvarShapeType = tipoShape
            mvarTablaName = shpFile
        Catch ex As Exception
            ShowError("New", ex, True)
        End Try
    End Sub
End Class
