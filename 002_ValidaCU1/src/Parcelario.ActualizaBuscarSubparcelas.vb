' Copies a cadastral object's state into storage rows, finds its child objects by spatial search,
' and opens the detail form for its table. ActualizaDataRow fills a DataRow and ActualizaMORecSet
' fills a RecordSet from the same private fields; the RecordSet path rounds coordinates and area.
' BuscarSubparcelas picks a child table from mvarTabla and the parcel type and builds an attribute
' filter. It then runs an intersect search on the PARCELARIO layer and keeps records that pass
' centroid or same-masa checks, holding the G_Paquete connection from AseguraConexion to
' LiberaConexion. SetParcela and SetPoligono zero-pad the parcel and masa codes.
Option Strict Off
Option Explicit On
Imports CatObjects
Imports CatObjects.declaresSDE
Partial Public Class Parcelario

    ''' <summary>
    ''' Fills the row in two passes. The first loop matches column captions case-insensitively and
    ''' writes only the columns that exist. The fixed assignments after it assume the named columns
    ''' are present. Because of On Error Resume Next, a missing column or a rejected value skips
    ''' just that write, so the True result does not mean every column was set.
    ''' </summary>
    Public Function ActualizaDataRow(ByVal DataRow As System.Data.DataRow) As Boolean
        Dim DataColumn As DataColumn
        Dim NombreColumna As String

        On Error Resume Next

        With DataRow.Table
            For Each DataColumn In .Columns
                NombreColumna = UCase(DataColumn.Caption)
                Select Case NombreColumna
                    Case "AGREGADO"

                        DataRow(DataColumn.Caption) = Me.agregado


                    Case "ZONA"
                        DataRow(DataColumn.Caption) = Me.zona
                    Case "PCAT1"
                        DataRow(DataColumn.Caption) = Me.pCatastral1

                    Case "PCAT2"
                        DataRow(DataColumn.Caption) = Me.pCatastral2

                    Case "HOJA"
                        DataRow(DataColumn.Caption) = Me.Hoja

                    ' Both the SUBPARCE and CONSTRU columns get the same code: Subparcela for
                    ' subparcela objects, Constru for construction objects, and nothing for any
                    ' other type.
                    Case "SUBPARCE"
                        If Me.mvarTipo = TiposObjetos.cuSubparcela Then
                            DataRow(DataColumn.Caption) = Me.Subparcela
                        End If
                        If Me.mvarTipo = TiposObjetos.cuConstru Then
                            DataRow(DataColumn.Caption) = Me.Constru
                        End If
                    Case "CONSTRU"
                        If Me.mvarTipo = TiposObjetos.cuSubparcela Then
                            DataRow(DataColumn.Caption) = Me.Subparcela
                        End If
                        If Me.mvarTipo = TiposObjetos.cuConstru Then
                            DataRow(DataColumn.Caption) = Me.Constru
                        End If
                    Case "NUM_EXP"
                        DataRow(NombreColumna) = Me.mvarNumero_exp
                    Case "CONTROL"
                        DataRow(NombreColumna) = Me.mvarControl_exp
                    Case "EJERCICIO"
                        DataRow(NombreColumna) = Me.mvarEjercicio_exp
                End Select
            Next

            ' lonmasa depends only on the parcel type: "D" gives 4, "R" or "X" gives 3, and "U",
            ' "S" or any other type gives 5.
            DataRow("Masa") = Me.Masa
            Select Case Me.mvarTipoParcela
                Case "U", "S"
                    DataRow("lonmasa") = 5
                Case "D"
                    DataRow("lonmasa") = 4
                Case "R", "X"
                    DataRow("lonmasa") = 3
                Case Else
                    DataRow("lonmasa") = 5
            End Select
            ' MASA objects leave Parcela and LONPARCELA untouched.
            If Me.mvarTipo <> TiposObjetos.cuMasa Then
                DataRow("Parcela") = Me.Parcela
                ' LONPARCELA uses its own mapping: "U" or "S" gives 2, "D" gives 3, and "R", "X"
                ' or any other type gives 5.
                Select Case Me.mvarTipoParcela
                    Case "U", "S"
                        DataRow("LONPARCELA") = 2
                    Case "D"
                        DataRow("LONPARCELA") = 3
                    Case "R", "X"
                        DataRow("LONPARCELA") = 5
                    Case Else
                        DataRow("LONPARCELA") = 5
                End Select
            End If
            ' The address fields Via, Numero and Numerodup are written only for PARCELA objects;
            ' other types leave them as they were in the row.
            If Me.mvarTipo = TiposObjetos.PARCELA Then
                DataRow("Via") = Me.Via
                DataRow("Numero") = Me.Numero
                DataRow("Numerodup") = Me.Numerodup
            End If
            DataRow("CoorX") = Me.CoorX
            DataRow("CoorY") = Me.CoorY
            ' While editing, a nonzero CampoArea takes priority unless Estado is Segregada. Hectares are
            ' square units divided by 10000, so 25000 gives 2.5.
            If G_Paquete.EdicionEnCurso Then
                If Me.CampoArea <> 0 And Me.Estado <> e_estado.Segregada Then
                    DataRow("area") = Me.CampoArea
                    DataRow("hectarea") = Me.CampoArea / 10000
                Else
                    DataRow("area") = Me.area
                    DataRow("hectarea") = Me.area / 10000
                End If
            Else
                DataRow("area") = Me.area
                DataRow("hectarea") = Me.area / 10000
            End If
            DataRow("Delegacio") = Me.mvarDelegacion
            DataRow("Municipio") = Me.mvarMunicipio


            DataRow("Mapa") = Me.mvarMapa
            DataRow("VPD") = Me.mvarVpd
            DataRow("Tipo") = Me.mvarTipoParcela

            ' IIf evaluates both arguments and returns Object, so a missing feature ID is stored
            ' as DBNull rather than Nothing.
            DataRow("NINTERNO") = IIf(mvarFeatureID Is Nothing, System.DBNull.Value, mvarFeatureID)
            DataRow("FECHAALTA") = Me.mvarFechaAlta
            DataRow("FECHABAJA") = Me.mvarFechaBaja

            ' ALTITUD and PENDIENTE are written only for subparcela objects.
            If Me.mvarTipo = TiposObjetos.cuSubparcela Then
                DataRow("ALTITUD") = Me.mvarAltitud
                DataRow("PENDIENTE") = Me.mvarPendiente
            End If
            ' Only a String Tag is written, and only into a column whose caption is exactly
            ' "TEMATICO". This is a case-sensitive match, unlike the first loop.
            If TypeOf Tag Is String Then
                For Each DataColumn In .Columns
                    If DataColumn.Caption = "TEMATICO" Then
                        DataRow(DataColumn) = Tag
                    End If
                Next
            End If

            ' These writes go by column name, whereas the first loop matched on caption, so PCAT1
            ' and PCAT2 are set even when a column's caption differs from its name.
            DataRow("PCAT1") = Me.pCatastral1
            DataRow("PCAT2") = Me.pCatastral2
        End With
        ActualizaDataRow = True
    End Function
    ''' <summary>
    ''' Returns the children found inside this object's shape. The result is an empty collection
    ''' when the table has no child table, and on error it holds whatever was collected before the
    ''' failure.
    ''' </summary>
    Public Function BuscarSubparcelas(ByVal Filtro As String, Optional ByVal Layerparcela As MapLayer = Nothing, Optional ByVal LayerConstru As MapLayer = Nothing, Optional ByVal LayerSubpa As MapLayer = Nothing) As CatObjects.Collection
        Dim Subparce As Parcelario
        Dim FiltroLayer As String
        Dim TablaHija As String, Registro As RecordSet
        Dim Layer As CatObjects.MapLayer
        Dim polyBusca As Polygon
        Dim BuscarMas As Boolean
        Dim Incluir As Boolean
        Dim capaParcelario As Capa
        Dim Conectado As Boolean
        Try
            Dim SPH As String = ""

            BuscarSubparcelas = New CatObjects.Collection
            With Me
                ' MASA searches PARCELA. A PARCELA of type R or X searches SUBPARCE first and
                ' CONSTRU second; any other PARCELA searches CONSTRU first and SUBPARCE second.
                ' SPH names the second table and stays empty for MASA.
                Select Case Me.mvarTabla
                    Case "MASA"
                        TablaHija = "PARCELA"
                    Case "PARCELA"
                        If Me.mvarTipoParcela = "R" Or Me.mvarTipoParcela = "X" Then
                            TablaHija = "SUBPARCE"
                            SPH = "CONSTRU"
                        Else
                            TablaHija = "CONSTRU"
                            SPH = "SUBPARCE"
                        End If
                    Case Else
                        MessageBox.Show("Error: la capa " & Me.mvarTabla & " no tiene hijas ", "SIGCA", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                        Exit Function
                End Select

                G_Paquete.AseguraConexion()
                ' Conectado is set only after AseguraConexion succeeds and is cleared before the
                ' normal release, so the Catch releases the connection at most once and only when
                ' it was taken.
                Conectado = True
                capaParcelario = G_Paquete.Capas("PARCELARIO")
                ' Example: mapa 12, VPD 3, a MASA of type R, and an empty Filtro replaced by
                ' G_Paquete.Filtro give "MAPA=12 AND VPD=3 AND (TIPO='R' OR TIPO='X') and "
                ' followed by that filter. A VPD of 0 adds no VPD condition.
                FiltroLayer = "MAPA=" & mvarMapa
                If Me.mvarVpd <> 0 Then FiltroLayer &= " AND VPD=" & Me.mvarVpd
                If Me.mvarTipo = TiposObjetos.cuMasa And Me.mvarTipoParcela = "R" Then FiltroLayer &= " AND (TIPO='R' OR TIPO='X')"
                If Me.mvarTipo = TiposObjetos.PARCELA And Me.mvarTipoParcela = "X" Then FiltroLayer &= " AND (TIPO='X')"
                If Filtro = "" Then Filtro = G_Paquete.Filtro
                FiltroLayer = FiltroLayer & " and " & Filtro

                Select Case Me.mvarTabla
                    Case "MASA"
                        ' This choice must mirror TablaHija above, since each record is read with
                        ' LeeDeRecordset using that table name.
                        Layer = capaParcelario.Tablas("PARCELA")
                    Case "PARCELA"
                        If Me.mvarTipoParcela = "R" Or Me.mvarTipoParcela = "X" Then
                            Layer = capaParcelario.Tablas("SUBPARCE")
                        Else
                            Layer = capaParcelario.Tablas("CONSTRU")
                        End If
                End Select

                polyBusca = Me.mvarShape
                ' BuscarMas ends up True on every path, so the fallback checks below apply to
                ' every table, not only urban parcels.
                BuscarMas = True
                If Me.mvarTabla = "PARCELA" And Me.mvarTipoParcela = "U" Then
                    BuscarMas = True 'En el urbano buscamos mas porque hay riesgo de no encontrarlas todas
                    ' For urban parcels the search uses an expansion of the shape's bounding
                    ' extent instead of the shape itself. When the expansion returns Nothing, the
                    ' object's own shape is used.
                    polyBusca = GeomShapeLib.PoliExpand(3, 15.0#, ShapeTypeConstants.moShapeTypePolygon, GeomShapeLib.ExtentAsPolygon(polyBusca.Extent), 0.001, 0.00005)
                    If polyBusca Is Nothing Then polyBusca = Me.mvarShape
                End If

                Registro = Layer.SearchShape(polyBusca, SearchMethodConstants.loIntersect, FiltroLayer)

                Do While Registro.EOF = False
                    Subparce = New Parcelario
                    Subparce.LeeDeRecordset(TablaHija, Registro)
                    Subparce.Estado = 0 ' Estado = 0 significa no modificada
                    ' A record is kept when its centroid lies in this shape. Otherwise it is kept
                    ' when it shares the masa and either has the same parcel with a blank or equal
                    ' Hoja, or has another parcel with a Constru starting with "." for which
                    ' AlturasCU1Maclada returns a non-empty result for this parcel.
                    Incluir = Me.mvarShape.IsPointIn(Subparce.Centroide)
                    If Not Incluir And BuscarMas Then
                        If Subparce.Masa = Me.mvarMasa Then
                            If Subparce.Parcela = Me.mvarParcela Then
                                If Subparce.Hoja = "" Or Subparce.Hoja = Me.mvarHoja Then Incluir = True
                            Else
                                If Left(Subparce.Constru, 1) = "." Then
                                    If LibCatastro.AlturasCU1Maclada(Subparce.Constru, Me.mvarParcela) <> "" Then
                                        Incluir = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If Incluir Then
                        BuscarSubparcelas.Add(Subparce, "", "")
                    End If
                    Registro.MoveNext()
                Loop
                ' The shapes of the children kept so far are gathered here so they can be passed
                ' to DiferenciaMultiple together with this object's shape.
                Dim polySOb As New CatObjects.Collection
                For Each Subparce In BuscarSubparcelas
                    polySOb.Add(Subparce.shape, "", "")
                Next
                polySOb = GeomShapeLib.DiferenciaMultiple(Me.mvarShape, polySOb, 0.01, 0.00005)
                ' The second search runs only when DiferenciaMultiple returns a non-empty
                ' collection and a second table exists, which is only the case for PARCELA.
                If Not polySOb Is Nothing Then
                    If polySOb.Count > 0 Then
                        If SPH <> "" Then
                            Layer = capaParcelario.Tablas(SPH)
                            polyBusca = Me.mvarShape
                            ' The second search uses the unexpanded shape and also requires TIPO
                            ' to equal this parcel's type, with any quote doubled for the SQL
                            ' literal.
                            Registro = Layer.SearchShape(polyBusca, SearchMethodConstants.loIntersect, FiltroLayer & " AND TIPO='" & Replace(Me.mvarTipoParcela, "'", "''") & "'")
                            Do While Registro.EOF = False
                                Subparce = New Parcelario
                                Subparce.LeeDeRecordset(SPH, Registro)
                                Subparce.Estado = 0 ' Estado = 0 significa no modificada
                                Incluir = Me.mvarShape.IsPointIn(Subparce.Centroide)
                                If Not Incluir And BuscarMas Then
                                    If Subparce.Masa = Me.mvarMasa Then
                                        ' The same-parcel branch is empty here, so a same-parcel
                                        ' record whose centroid falls outside the shape is not
                                        ' added in the second search, unlike in the first.
                                        If Subparce.Parcela = Me.mvarParcela Then
                                        Else
                                            If Left(Subparce.Constru, 1) = "." Then
                                                If LibCatastro.AlturasCU1Maclada(Subparce.Constru, Me.mvarParcela) <> "" Then
                                                    Incluir = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                If Incluir Then
                                    BuscarSubparcelas.Add(Subparce, "", "")
                                End If
                                Registro.MoveNext()
                            Loop
                        End If
                    End If
                End If
            End With
            Conectado = False
            G_Paquete.LiberaConexion()
        Catch ex As Exception
            ' The error is reported without rethrowing, and the function returns the children
            ' collected before the failure.
            ShowError("Parcelario.BuscarSubparcelas", Nothing, False)
            If Conectado Then G_Paquete.LiberaConexion()
        End Try
    End Function
    Public Function SetParcela(ByVal Parcela As Integer)
        ' Pads the number to five digits, so 42 becomes "00042".
        Me.mvarParcela = Parcela.ToString("00000")
    End Function
    ''' <summary>
    ''' Switches the edit map first when G_Paquete exists. Then it shows the form for this table and
    ''' passes it the table and this object. Any other table opens nothing.
    ''' </summary>
    Public Sub mostrarDetalles()
        If Not G_Paquete Is Nothing Then G_Paquete.CambiaMapaEdicion(Me.mvarMapa)
        Select Case Me.Tabla.Trim.ToUpper
            Case "MASA"
                frmPrincipal.MostrarFormulario(G_frmMasa)
                G_frmMasa.Tabla = Me.Tabla
                G_frmMasa.Objeto = Me
            Case "PARCELA"
                frmPrincipal.MostrarFormulario(G_frmParcela)
                G_frmParcela.Tabla = Me.Tabla
                G_frmParcela.Objeto = Me
            Case "SUBPARCE"
                frmPrincipal.MostrarFormulario(G_frmSubparce)
                G_frmSubparce.Tabla = Me.Tabla
                G_frmSubparce.Objeto = Me
            Case "CONSTRU"
                frmPrincipal.MostrarFormulario(G_frmConstru)
                G_frmConstru.Tabla = Me.Tabla
                G_frmConstru.Objeto = Me
        End Select
    End Sub

    Friend ReadOnly Property FechaBaja() As Integer
        Get
            FechaBaja = mvarFechaBaja
        End Get
    End Property

    Friend ReadOnly Property Fechaalta() As Integer
        Get
            Fechaalta = mvarFechaAlta
        End Get
    End Property
    ''' <summary>
    ''' Fields PCAT1, PCAT2, HOJA, NUM_EXP and altitud are checked for Nothing before being written;
    ''' all other named fields are written without a check. When NUM_EXP exists, CONTROL and
    ''' EJERCICIO are written with it, and when altitud exists, pendiente is written too.
    ''' </summary>
    Public Function ActualizaMORecSet(ByRef MORecset As CatObjects.RecordSet) As Boolean
        With MORecset
            .fields.Item("mapa").Value = Me.mapa
            .fields.Item("Delegacio").Value = Me.Delegacion
            .fields.Item("Municipio").Value = Me.Municipio
            .fields.Item("Tipo").Value = Me.tipoParcela
            .fields.Item("NumSymbol").Value = Me.NumSymbol

            If Not .fields.Item("PCAT1") Is Nothing Then .fields.Item("PCAT1").Value = Me.pCatastral1
            If Not .fields.Item("PCAT2") Is Nothing Then .fields.Item("PCAT2").Value = Me.pCatastral2
            If Not .fields.Item("HOJA") Is Nothing Then .fields.Item("Hoja").Value = Me.Hoja

            .fields.Item("masa").Value = Me.mvarMasa
            If Me.mvarTipo <> TiposObjetos.cuMasa Then .fields.Item("Parcela").Value = Me.Parcela
            If Me.mvarTipo = TiposObjetos.PARCELA Then
                .fields.Item("Via").Value = Me.Via
                ' Right keeps the last four characters, so "12345" is stored as "2345", and
                ' shorter values are stored unchanged.
                .fields.Item("Numero").Value = Right(Me.Numero, 4)
                .fields.Item("Numerodup").Value = Me.Numerodup
            End If

            If Not .fields.Item("NUM_EXP") Is Nothing Then
                .fields.Item("NUM_EXP").Value = Me.mvarNumero_exp
                .fields.Item("CONTROL").Value = Me.mvarControl_exp
                .fields.Item("EJERCICIO").Value = Me.mvarEjercicio_exp
            End If
            If Me.mvarTipo = TiposObjetos.cuSubparcela Then
                .fields.Item("subparce").Value = Me.Subparcela
                If Not .fields.Item("altitud") Is Nothing Then
                    .fields.Item("altitud").Value = Me.mvarAltitud
                    .fields.Item("pendiente").Value = Me.mvarPendiente
                End If
            End If
            If Me.mvarTipo = TiposObjetos.cuConstru Then
                .fields.Item("Constru").Value = Me.Constru
            End If
            ' Math.Round without a mode rounds halves to even, so a coordinate of 100.125 becomes
            ' 100.12.
            .fields.Item("CoorX").Value = System.Math.Round(Me.CoorX, 2)
            .fields.Item("CoorY").Value = System.Math.Round(Me.CoorY, 2)
            ' Construction areas keep two decimals and all other areas are rounded to whole units,
            ' so 153.456 is stored as 153.46 for a construction and 153 otherwise.
            If Me.mvarTipo = TiposObjetos.cuConstru Then
                .fields.Item("area").Value = System.Math.Round(Me.area, 2)
            Else
                .fields.Item("area").Value = System.Math.Round(Me.area, 0)
            End If
        End With
        ActualizaMORecSet = True
    End Function

    Public Function SetPoligono(ByVal Poligono As Integer)
        ' Pads the number to three digits, so 7 becomes "007".
        Me.mvarMasa = Poligono.ToString("000")
    End Function
End Class
