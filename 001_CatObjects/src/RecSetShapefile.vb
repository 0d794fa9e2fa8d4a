''' <summary>
''' Reads a shapefile and its dBASE table as a forward-only record set, one record number at a time,
''' and allows limited editing. SearchShape or SearchExpression takes the connections from a
''' GeoDataSet, stores the search shape, method and where clause, builds the field list in
''' CreaEstructura and calls MoveNext to reach the first match. MoveNext uses one of three ways to
''' filter: counting record numbers, testing AND-ed equalities directly in RegistroCumpleCondicion,
''' or copying blocks of records to a DataTable and filtering them with DataTable.Select. Each has a
''' spatial-index variant that walks the index cursor instead of record numbers. Candidates then
''' pass the geometric test in ShapeCumpleCondicion, and rellenaCampo copies the chosen record into
''' mvarFields, which ValorCampo reads. Edit, AddNew and Delete are refused when the file is
''' read-only or has a spatial index, and Update writes the pending change and widens the dataset
''' extent.
''' </summary>
Public Class RecSetShapefile
    Inherits RecordSet

    Implements IDisposable

    ''' <summary>
    ''' Values of the current record. CreaEstructura builds the list as the table's fields, then
    ''' SHAPE when the table lacks it, then FeatureId, and rellenaCampo refills it on each move.
    ''' </summary>
    Private mvarFields As Fields

    ''' <summary>
    ''' When Nothing, the record-number paths of MoveNext skip the geometric test altogether.
    ''' </summary>
    Private mvarShapeBusqueda As Object 'Geometria de busqueda
    ''' <summary>
    ''' An empty string means no filter, and Count then reports the shape count; any other value
    ''' makes Count return -1. SearchShape turns Nothing into an empty string.
    ''' </summary>
    Private mvarWhere As String 'Clausula where con los criterios de seleccion
    ''' <summary>
    ''' New sets moExtentOverlap, under which ShapeCumpleCondicion accepts every candidate, so only
    ''' the extent search restricts the result.
    ''' </summary>
    Private mvarMetodoBusqueda As SearchMethodConstants 'Metodo de seleccion

    ''' <summary>
    ''' True before any search and after the cursor runs past the last match; rellenaCampo sets it
    ''' from whether the record number is in range.
    ''' </summary>
    Private mvarEOF As Boolean
    Private mvarConnShape As ficheroShapes
    Private mvarConnDBF As FicheroDBASE
    Private mvarTableDesc As TableDesc
    Private mvarGeoDataset As GeoDataSet
    ''' <summary>
    ''' Current 1-based record number, shared by both files; 0 before the first MoveNext, which
    ''' increments it on the record-number paths.
    ''' </summary>
    Private mvarNReg As Integer

    ''' <summary>
    ''' Rows that Select chose from the current block of mvarTablaAux. Nothing means no block has
    ''' been loaded yet, so MoveFirst and SearchExpression reset it to restart the filtered scan
    ''' from record 1.
    ''' </summary>
    Private mvarFiltroDataRow() As DataRow
    Private mvarCount As Integer

    ''' <summary>
    ''' Index of the current row in mvarFiltroDataRow. mvarNRegMetidos below is how far the block
    ''' loaders have advanced, and MoveNext stops asking for blocks once it reaches the shape count.
    ''' </summary>
    Private mvarNRegFiltroDataRow As Integer
    Private mvarNRegMetidos As Integer
    Private mvarTablaAux As DataTable

    ''' <summary>
    ''' Parallel arrays filled by SoloAndIgual: slot n holds a dBASE field object and the literal it
    ''' must equal, and RegistroCumpleCondicion reads both. Each starts with six slots, 0 to 5.
    ''' Slots left Nothing are skipped.
    ''' </summary>
    Private mvarMatCampos(5) As dBASEField
    Private mvarMatvalores(5) As String
    ''' <summary>
    ''' True when SoloAndIgual accepted the where clause, which lets MoveNext test each record
    ''' directly instead of going through the DataTable.
    ''' </summary>
    Private mvarFiltroDirecto As Boolean


    ''' <summary>
    ''' Number of records per block read into mvarTablaAux, and the step by which mvarNRegMetidos
    ''' advances.
    ''' </summary>
    Private Const nBloque As Integer = 100

    ''' <summary>
    ''' Rectangle handed to the shape file's SearchExtent and ReadShape2. It stays Nothing after
    ''' SearchExpression, and MoveFirst uses that to decide whether to repeat the extent search.
    ''' </summary>
    Private mvarExtentBusqueda As Rectangle


    ''' <summary>
    ''' Set by SearchShape when the shape file reports a non-empty NombreFicheroSBN. When True,
    ''' MoveNext takes records from the index cursor rather than by number, and every editing method
    ''' throws.
    ''' </summary>
    Private Indice_espacial As Boolean


    ''' <summary>
    ''' Set to True by both search methods; Edit, AddNew and Delete throw while it is False.
    ''' </summary>
    Friend mvarEdicion As Boolean
    ''' <summary>
    ''' Pending-change flags that Update consumes and clears: mvarAdd after AddNew, mvarEditar after
    ''' Edit.
    ''' </summary>
    Private mvarAdd As Boolean
    Private mvarEditar As Boolean
    Private mvarSoloLectura As Boolean

    ''' <summary>
    ''' Statistics cached under the uppercased field name, so a field is scanned once and later
    ''' calls reuse the result.
    ''' </summary>
    Private mvarColEstadistics As Collection
    ''' <summary>
    ''' 1-based array in the table's field order: index i + 1 holds the dBASE field object for
    ''' TableDesc field i, and slot 0 is left empty.
    ''' </summary>
    Private MatCamposDBase() As dBASEField

    'Variable para guardar las intersecciones de todos los poligonos citados ese ID
    Private mvarPolInterSec As PolIntersec


    ''' <summary>
    ''' Starts with EOF True and editing off, so a record set that never ran a search reports no
    ''' records and refuses edits.
    ''' </summary>
    Friend Sub New()
        Try
            Me.mvarEOF = True
            mvarMetodoBusqueda = SearchMethodConstants.moExtentOverlap
            mvarFields = New Fields
            mvarEdicion = False
            mvarEditar = False
            mvarAdd = False
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing, rather than throwing, for an unknown field name.
    ''' </summary>
    Default Public Overrides ReadOnly Property ValorCampo(ByVal Campo As String) As Object
        Get
            Try
                ValorCampo = Me.mvarFields.Item(Campo).Value
            Catch ex As Exception
                ValorCampo = Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' When True, AddNew, Edit and Delete throw, and Updatable reports False.
    ''' </summary>
    Public Overrides Property SoloLectura() As Boolean
        Get
            Return mvarSoloLectura
        End Get
        Set(value As Boolean)
            mvarSoloLectura = value
        End Set
    End Property


    Public Overrides ReadOnly Property fields() As Fields
        Get
            fields = Me.mvarFields
        End Get
    End Property

    ''' <summary>
    ''' Sets string fields to an empty string and every other field to 0, including SHAPE when its
    ''' type is not string, so the caller must set SHAPE before Update. The record is written only
    ''' by Update, and mvarAdd marks it as an append.
    ''' </summary>
    Public Overrides Sub AddNew()
        If Me.mvarSoloLectura = False Then
            If mvarEdicion = True And Not Indice_espacial Then
                Dim aux As String = ""
                For i As Integer = 1 To mvarFields.Count
                    If mvarFields(i).Type = FieldTypeConstants.moString Then
                        mvarFields(i).Value = aux
                    Else
                        mvarFields(i).Value = 0
                    End If
                Next
                'El addnew se realiza cuando se llama a Update
                mvarConnDBF.MoveToBottom()
                ' Both files get MoveToBottom before Update calls WriteRecord and WriteShape for
                ' the new record.
                mvarConnShape.MoveToBottom()
                mvarAdd = True
            Else
                ' Raised when no search has enabled editing or when a spatial index exists.
                Throw New System.Exception("Edición de shapefile. El registro no es editable - existe índice espacial. Cod 5010")
            End If
        Else
            Throw New System.Exception("Edición de shapefile. El registro no es editable - fichero de solo lectura. Cod: 5010")
        End If
    End Sub

    Public Overrides Property AutoFlush() As Boolean
        Get
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overrides Sub CancelUpdate()
        'No esta permitido deshacer los cambios con esta version en formato Shape
    End Sub

    ''' <summary>
    ''' The value ignores any spatial filter, and it is -1 with a where clause because the number of
    ''' matches is known only after scanning.
    ''' </summary>
    Public Overrides ReadOnly Property Count() As Integer
        Get
            If mvarWhere = "" Then
                Count = mvarConnShape.nRecords
            Else
                Count = -1
            End If

        End Get
    End Property

    ''' <summary>
    ''' Only the last record can be deleted, and only when it is current. With 50 records, mvarNReg
    ''' must be 50, and afterwards both files report 49. Borrado is set just for this one write and
    ''' then cleared, so it does not stay set for later reads and writes.
    ''' </summary>
    Public Overrides Sub Delete()
        If Me.mvarSoloLectura = False Then
            If mvarEdicion = True And Indice_espacial = False Then
                If mvarConnDBF.NumRecords = mvarNReg Then
                    mvarConnDBF.Borrado = True
                    mvarConnDBF.WriteRecord2(mvarNReg)
                    mvarConnDBF.Borrado = False
                    mvarConnDBF.NumRecords = mvarNReg - 1
                    mvarConnShape.nRecords = mvarNReg - 1
                Else
                    Throw New System.Exception("Edición de shapefile. Solo se puede borrar el último registro. Cod: 5010")
                End If
            Else
                Throw New System.Exception("Edición de shapefile. El registro no es editable - existe índice espacial. Cod: 5010")
            End If
        Else
            Throw New System.Exception("Edición de shapefile. El registro no es editable - fichero de solo lectura. Cod: 5010")
        End If
    End Sub

    ''' <summary>
    ''' Only sets mvarEditar; values changed in fields are written back when Update runs.
    ''' </summary>
    Public Overrides Sub Edit()
        If mvarSoloLectura = False Then
            If Me.mvarEdicion = True And Indice_espacial = False Then
                mvarEditar = True
            Else
                Throw New System.Exception("Edición de shapefile. El registro no es editable - existe índice espacial. Cod: 5010")
            End If
        Else
            Throw New System.Exception("Edición de shapefile. El registro no es editable - fichero de solo lectura. Cod: 5010")
        End If
    End Sub

    Public Overrides ReadOnly Property EOF() As Boolean
        Get
            EOF = Me.mvarEOF
        End Get
    End Property

    ''' <summary>
    ''' Advances to the next record that passes both the attribute filter and the spatial filter,
    ''' then loads it through rellenaCampo. Without a spatial index, the candidate is mvarNReg + 1,
    ''' the next record accepted by RegistroCumpleCondicion, or the next FeatureID from the filtered
    ''' block. With an index, candidates come from the shape file's cursor. Every path that runs out
    ''' sets EOF and returns without calling rellenaCampo, so fields keep the last record's values.
    ''' </summary>
    Public Overrides Sub MoveNext()
        Try
            Dim shapeactual As Object


            Dim Cumple As Boolean
            Dim dummy1 As Integer, dummy2 As Integer
            Dim Vertices() As Integer, px() As Double, py() As Double


            ' No search has bound a shape file yet.
            If mvarConnShape Is Nothing Then
                Me.mvarEOF = True
                Exit Sub
            End If


            If Not Indice_espacial Then
                'Mientras no se cumpla la condicion where mira el siguiente
                Do While Me.mvarEOF = False
                    If mvarWhere = "" Then 'Sin clausulas where
                        mvarNReg = mvarNReg + 1
                        If mvarNReg > mvarConnShape.nRecords Then
                            Me.mvarEOF = True
                            Exit Sub
                        End If
                    ElseIf mvarFiltroDirecto Then

                        'Se implementa el filtrado directo
                        Do While mvarNReg <= mvarConnShape.nRecords
                            ' RegistroCumpleCondicion returns False once mvarNReg passes the
                            ' record count. With 10 records, a scan at 10 moves to 11, fails the
                            ' test and leaves the loop, and the check below then ends the cursor.
                            mvarNReg = mvarNReg + 1

                            If Me.RegistroCumpleCondicion Then
                                Exit Do
                            End If
                        Loop


                        If mvarNReg > mvarConnShape.nRecords Then
                            Me.mvarEOF = True
                            Exit Sub
                        End If

                    Else 'Filtrado con datarow
                        'Con clausula Where
                        If Me.mvarFiltroDataRow Is Nothing Then
                            ' First call after a reset: the block loader starts again from record
                            ' 1.
                            Me.mvarNRegMetidos = 0
                            Me.mvarFiltroDataRow = RellenaTablaAuxiliar
                            Me.mvarNRegFiltroDataRow = 0
                            If Me.mvarFiltroDataRow Is Nothing Then
                                Me.mvarEOF = True
                                Exit Sub
                            End If
                        Else
                            ' Later calls step to the next selected row of the current block.
                            Me.mvarNRegFiltroDataRow = Me.mvarNRegFiltroDataRow + 1
                        End If
                        'Comprobamos que el siguiente esta dentro del array
                        If Me.mvarNRegFiltroDataRow >= Me.mvarFiltroDataRow.Length Then
                            'Si no lo es, buscamos los siguientes bloques hasta que se acabe
                            'el fichero
                            Do While Me.mvarNRegMetidos < mvarConnShape.nRecords
                                ' The current block is used up. Blocks in which no record matched
                                ' are skipped until one has rows or every record has been read.
                                Me.mvarFiltroDataRow = RellenaTablaAuxiliar()
                                Me.mvarNRegFiltroDataRow = 0
                                If Me.mvarFiltroDataRow Is Nothing Then Me.mvarEOF = True : Exit Sub
                                If Me.mvarFiltroDataRow.Length > 0 Then Exit Do
                            Loop

                        End If

                        ' Length 0 here means the last block read had no matches and no records
                        ' remain.
                        If Me.mvarFiltroDataRow.Length = 0 Or Me.mvarNRegFiltroDataRow >= Me.mvarFiltroDataRow.Length Then
                            Me.mvarEOF = True
                            Exit Sub
                        Else
                            'Existe otro
                            Me.mvarNReg = Me.mvarFiltroDataRow(Me.mvarNRegFiltroDataRow).Item("FeatureID")
                        End If

                    End If
                    ' Without a search shape, every attribute match is accepted.
                    Cumple = True
                    'Si hay condiciones espaciales o parecidos, será FALSE si no cumple
                    If Not mvarShapeBusqueda Is Nothing Then
                        If mvarNReg <= mvarConnShape.nRecords Then


                            ' ReadShape2 gets the search extent here; a Nothing result rejects the
                            ' record and the loop moves on.
                            shapeactual = mvarConnShape.ReadShape2(mvarNReg, mvarExtentBusqueda)
                            If shapeactual Is Nothing Then
                                Cumple = False
                            Else


                                'Ver si la condicion espacial se cumple o no
                                If ShapeCumpleCondicion(shapeactual) = False Then
                                    Cumple = False
                                End If

                            End If
                        Else
                            Me.mvarEOF = True
                            Exit Sub

                        End If
                    End If
                    If Cumple Then
                        Exit Do
                    End If

                Loop
            Else ' Si hay indice espacial
                If Me.mvarWhere = "" Then
                    While Not Me.mvarEOF
                        ' On the index paths the record number comes from this cursor call, which
                        ' returns False when no candidates remain.
                        If Me.mvarConnShape.MoveNext(Me.mvarNReg, dummy1, dummy2, Vertices, px, py) Then
                            Cumple = True
                            ' Unlike the record-number path, ReadShape2 gets Nothing as the
                            ' extent, since candidates come from the cursor that SearchExtent
                            ' primed.
                            shapeactual = mvarConnShape.ReadShape2(Me.mvarNReg, Nothing)
                            If Me.ShapeCumpleCondicion(shapeactual) = False Then
                                Cumple = False
                            End If
                            If Cumple = True Then
                                Exit While
                            End If
                        Else
                            Me.mvarEOF = True
                            Exit Sub
                        End If
                    End While
                ElseIf Me.mvarFiltroDirecto = True Then
                    Dim shapeActual1 As Object

                    While Not Me.mvarEOF
                        'Pasamos al siguiente
                        Dim ok As Boolean = True

                        If Me.mvarConnShape.MoveNext(Me.mvarNReg, dummy1, dummy2, Vertices, px, py) Then
                            ' RegistroCumpleCondicion reads the record again and also rejects
                            ' deleted records.
                            Me.mvarConnDBF.ReadRecord2(Me.mvarNReg)
                            If Not Me.RegistroCumpleCondicion Then ok = False

                            ' The shape is read and tested only after the attribute test passes,
                            ' so rejected records never have their geometry read.
                            If ok Then
                                shapeActual1 = mvarConnShape.ReadShape2(Me.mvarNReg, Nothing)
                                If Not Me.ShapeCumpleCondicion(shapeActual1) Then ok = False
                            End If
                        Else
                            Me.mvarEOF = True
                            Exit Sub
                        End If

                        If ok Then Exit While
                    End While

                Else
                    'Con clausula Where
                    If Me.mvarFiltroDataRow Is Nothing Then
                        ' Same block logic as the record-number path, but the blocks come from
                        ' RellenaTablaAuxiliarIndiceEspacial, which has already applied the
                        ' spatial test, so no geometric check follows.
                        Me.mvarNRegMetidos = 0
                        Me.mvarFiltroDataRow = RellenaTablaAuxiliarIndiceEspacial()
                        Me.mvarNRegFiltroDataRow = 0
                        If Me.mvarFiltroDataRow Is Nothing Then
                            Me.mvarEOF = True
                            Exit Sub
                        End If
                    Else
                        Me.mvarNRegFiltroDataRow = Me.mvarNRegFiltroDataRow + 1
                    End If
                    'Comprobamos que el siguiente esta dentro del array
                    If Me.mvarNRegFiltroDataRow >= Me.mvarFiltroDataRow.Length Then
                        'Si no lo es, buscamos los siguientes bloques hasta que se acabe
                        'el fichero
                        Do While Me.mvarNRegMetidos < mvarConnShape.nRecords
                            Me.mvarFiltroDataRow = RellenaTablaAuxiliarIndiceEspacial()
                            Me.mvarNRegFiltroDataRow = 0
                            If Me.mvarFiltroDataRow Is Nothing Then
                                Me.mvarEOF = True
                                Exit Sub
                            End If
                            If Me.mvarFiltroDataRow.Length > 0 Then Exit Do
                        Loop

                    End If

                    If Me.mvarFiltroDataRow.Length = 0 Or Me.mvarNRegFiltroDataRow >= Me.mvarFiltroDataRow.Length Then
                        Me.mvarEOF = True
                        Exit Sub
                    Else
                        'Existe otro
                        Me.mvarNReg = Me.mvarFiltroDataRow(Me.mvarNRegFiltroDataRow).Item("FeatureID")
                    End If
                End If

            End If
            ' Also sets EOF from whether mvarNReg lies between 1 and the shape count.
            rellenaCampo(mvarNReg)

        Catch ex As Exception

            ShowError("RecsetShapefile.MoveNext", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Walks the spatial index cursor and keeps candidates that pass the spatial test and are
    ''' not deleted. It copies their dBASE values into rows. Like RellenaTablaAuxiliar, an
    ''' ORDER BY part is split off for Select, and F values are copied through MiVal.
    ''' </summary>
    Private Function RellenaTablaAuxiliarIndiceEspacial() As System.Data.DataRow()

        Dim dr As DataRow
        Dim nr As Integer
        Dim FeatureID As Long
        Dim dummy1 As Integer, dummy2 As Integer
        Dim Vertices() As Integer, px() As Double, py() As Double
        Try

            ' The table is reused for each block, so the previous block's rows are removed first.
            Me.mvarTablaAux.Rows.Clear()
            ' Position of an ORDER BY part in the where clause, 0 when there is none.
            Dim i As Integer = InStr(UCase(mvarWhere), "ORDER BY", General.CompareMethod.Binary)
            nr = 0
            Do
                ' A new row is made for every candidate but added to the table only when it passes
                ' both tests.
                dr = Me.mvarTablaAux.NewRow

                Dim ok As Boolean = True
                If Me.mvarConnShape.MoveNext(FeatureID, dummy1, dummy2, Vertices, px, py) Then
                    'Mira si el siguiente se adapta a la condición
                    Dim shapeactual As Object
                    shapeactual = mvarConnShape.ReadShape2(FeatureID, Nothing)
                    If Me.ShapeCumpleCondicion(shapeactual) = False Then ok = False
                Else
                    Exit Do
                End If

                If ok Then
                    'Ya estamos en el registro que buscamos
                    'Tenemos que meter los campos del dbf a la tabla auxiliar
                    Me.mvarConnDBF.ReadRecord2(FeatureID)

                    ' Deleted dBASE records are dropped even when their shape passed.
                    If Not Me.mvarConnDBF.Borrado Then
                        dr.Item("FeatureID") = FeatureID
                        Dim mvardBASE As dBASEField
                        For Each mvardBASE In mvarConnDBF.Fields
                            If mvardBASE.FieldType = "F" Then
                                dr.Item(mvardBASE.FieldName) = MiVal(mvardBASE.Value)
                            Else
                                dr.Item(mvardBASE.FieldName) = mvardBASE.Value
                            End If
                        Next
                        Me.mvarTablaAux.Rows.Add(dr)
                    End If
                End If

                ' Counts every candidate taken from the index, matched or not. With an ORDER BY
                ' every candidate goes in one block, so the whole result is sorted at once.
                nr += 1
                ' The check comes after the increment, so nr first exceeds nBloque at 101 and a
                ' block ends after the 101st candidate.
                If nr > nBloque And i = 0 Then
                    'Buscamos el siguiente
                    Exit Do
                End If
            Loop

            ' Advances by nBloque however many candidates were read. MoveNext stops asking for
            ' blocks once this reaches the shape count, so a 250-record file allows at most three
            ' calls, ending at 300.
            Me.mvarNRegMetidos += nBloque

            'En el dataRow tenemos que buscar las que completen la clausula Where
            If i = 0 Then
                ' DataTable.Select applies the whole where clause to this block's rows.
                RellenaTablaAuxiliarIndiceEspacial = mvarTablaAux.Select(mvarWhere)
            Else
                ' Same split as in RellenaTablaAuxiliar, where a worked example is traced.
                RellenaTablaAuxiliarIndiceEspacial = mvarTablaAux.Select(Left(mvarWhere, i - 1), SubStr(mvarWhere, i + 9, mvarWhere.Length))
            End If

        Catch ex As Exception
            ShowError("RecsetShapefile.RellenaTablaAuxiliarIndiceEspacial", ex, False)
        End Try
    End Function


    Public Overrides Sub MovePrevious()

    End Sub

    ''' <summary>
    ''' Restarts the scan: rebuilds the field list, resets the record number and block state, and
    ''' reads the first match. When a search rectangle exists, SearchExtent is called again first so
    ''' the shape file's search starts over.
    ''' </summary>
    Public Overrides Sub MoveFirst()
        Try
            If mvarExtentBusqueda Is Nothing Then
                mvarFields = New Fields
                If Me.CreaEstructura = False Then
                End If
                mvarNReg = 0

                mvarFiltroDataRow = Nothing
                MoveNext()

            Else

                mvarConnShape.SearchExtent(mvarExtentBusqueda.Left, _
                                      mvarExtentBusqueda.Right, _
                                     mvarExtentBusqueda.Bottom, _
                                    mvarExtentBusqueda.Top)
                mvarFields = New Fields
                If Me.CreaEstructura = False Then
                End If
                mvarNReg = 0

                mvarFiltroDataRow = Nothing
                MoveNext()

            End If
        Catch ex As Exception
            ShowError("RecsetShapefile.MoveFirst", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Copies record RowId into mvarFields: SHAPE gets the geometry, FeatureId the record number,
    ''' and every other field the dBASE value at the same position in MatCamposDBase. EOF is set
    ''' True first and cleared only when mvarNReg is between 1 and the shape count, so an
    ''' out-of-range number leaves EOF True and the values unchanged.
    ''' </summary>
    Private Sub rellenaCampo(ByVal RowId As Integer)
        'Rellena el campo con los valores del dbf
        Try
            Dim objField As Field
            Dim Shape As Object
            Dim Flush, bError As Boolean
            bError = False
            Flush = False
            mvarEOF = True

            If mvarNReg < 1 Then bError = True
            If mvarNReg > mvarConnShape.nRecords Then bError = True


            If Not bError Then
                mvarEOF = False


                mvarConnDBF.ReadRecord2(RowId)
                Shape = mvarConnShape.ReadShape2(RowId, Nothing)

                Dim x As Integer = 0
                For Each objField In mvarFields

                    x = x + 1

                    If UCase(objField.Name) = "SHAPE" Then
                        objField.Value = Shape
                    ElseIf UCase(objField.Name) = "FEATUREID" Then
                        objField.Value = RowId

                    Else

                        ' x is the field's 1-based position in mvarFields, which CreaEstructura
                        ' aligned with MatCamposDBase.
                        objField.Value = MatCamposDBase(x).Value

                        ' dBASE character fields are padded with trailing spaces, which are
                        ' trimmed here.
                        If MatCamposDBase(x).FieldType = "C" Then
                            objField.Value = objField.Value.ToString.TrimEnd
                        End If

                    End If
                Next

            End If

        Catch ex As Exception
            ShowError("RecsetShapefile.rellenaCampo Fichero: " & mvarConnShape.NombreFicheroShapes, ex, False)
        End Try

    End Sub


    Public Overrides Sub StopEditing()
    End Sub


    Public Overrides ReadOnly Property SupportsTransactions() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Updatable() As Boolean
        Get
            Updatable = Not Me.mvarSoloLectura
        End Get
    End Property

    ''' <summary>
    ''' Writes the change that Edit or AddNew marked. It then rewrites both file headers and widens
    ''' the dataset extent with the current SHAPE value, even when no change was pending.
    ''' </summary>
    Public Overrides Sub Update()

        Dim oRE As dBASEField
        Dim Shape As Object

        If Me.mvarEditar Then
            'Edit
            For Each oRE In mvarConnDBF.Fields
                ' Values are copied by dBASE field name from mvarFields, so every dBASE field
                ' needs an entry there with the same name.
                oRE.Value = Me.mvarFields.Item(oRE.FieldName).Value
            Next

            ' In edit mode only the dBASE record is rewritten; the geometry in the shape file is
            ' not written.
            mvarConnDBF.WriteRecord2(mvarNReg)


            mvarEditar = False

        End If
        If Me.mvarAdd Then

            For Each oRE In mvarConnDBF.Fields
                oRE.Value = Me.mvarFields.Item(oRE.FieldName).Value
            Next
            Me.mvarConnDBF.WriteRecord()
            ' A new record writes both the attributes and the SHAPE geometry.
            Me.mvarConnShape.WriteShape(mvarFields.Item("SHAPE").Value)
            mvarAdd = False
        End If

        Me.mvarConnDBF.EscribeCabecera()
        Me.mvarConnShape.EscribeCabecera()

        'Una vez escrito en disco, modificamos el extent de la matriz que nos compete
        Dim Extent As Rectangle
        Shape = Me.mvarFields.Item("SHAPE").Value

        ' A point has no extent of its own, so a zero-size rectangle at its coordinates is used: a
        ' point at (3,7) gives left = right = 3 and top = bottom = 7.
        If TypeOf Shape Is Point Then
            Extent = New Rectangle
            Extent.Right = Shape.x
            Extent.Top = Shape.y
            Extent.Left = Extent.Right
            Extent.Bottom = Extent.Top
        Else
            Extent = Shape.extent
        End If


        Dim ListaExtents As New Collection
        ListaExtents.Add(Extent, "", "")
        ListaExtents.Add(mvarGeoDataset.Extent, "", "")
        ' The dataset extent becomes what GetExtentCollection computes from the new shape's extent
        ' and the old dataset extent.
        mvarGeoDataset.Extent = GeomShapeLib.GetExtentCollection(ListaExtents)

    End Sub

    ''' <summary>
    ''' Returns Nothing, which as an Integer is 0.
    ''' </summary>
    Public Overrides ReadOnly Property EditMode() As Integer
        Get
            Return Nothing
        End Get

    End Property

    Public Overrides ReadOnly Property TableDesc() As TableDesc
        Get
            Return Me.mvarTableDesc
        End Get
    End Property

    ''' <summary>
    ''' Binds the record set to a GeoDataSet, stores the search shape, method and where clause,
    ''' starts the shape file's extent search and moves to the first match. It returns False on any
    ''' exception, for example when shapeBusqueda is Nothing. Otherwise it returns True even when
    ''' nothing matched, and EOF tells the two cases apart.
    ''' </summary>
    Friend Overrides Function SearchShape(ByVal shapeBusqueda As Object,
                             ByVal metodoBusqueda As SearchMethodConstants,
                             ByVal clausulaWhere As String,
                             ByVal FilterTables As Strings,
                             ByRef geoDataSet As GeoDataSet,
                             Optional dt As DataTable = Nothing) As Boolean

        Dim xmin, ymin, xmax, ymax As Double

        Try
            mvarEdicion = True
            Me.mvarGeoDataset = geoDataSet
            Me.mvarTableDesc = Me.mvarGeoDataset.TableDesc
            Me.mvarConnShape = Me.mvarGeoDataset.ConnShape
            Me.mvarConnDBF = Me.mvarGeoDataset.connDBF


            Me.mvarShapeBusqueda = shapeBusqueda
            Me.mvarMetodoBusqueda = metodoBusqueda
            Me.mvarWhere = clausulaWhere
            If mvarWhere Is Nothing Then mvarWhere = ""

            ' A non-empty index file name switches MoveNext to the cursor paths and disables
            ' editing.
            If mvarConnShape.NombreFicheroSBN <> "" Then
                Indice_espacial = True
            Else
                Indice_espacial = False
            End If

            mvarConnShape.GetExtent(xmin, ymin, xmax, ymax)

            Me.mvarExtentBusqueda = New Rectangle
            ' Lines and polygons search by their extent and a rectangle by itself; anything else
            ' is treated as a point, giving a zero-size rectangle at its coordinates.
            If shapeBusqueda.shapetype = ShapeTypeConstants.moShapetypeMultiPolygon Or shapeBusqueda.shapetype = ShapeTypeConstants.moShapeTypePolygon Or shapeBusqueda.shapetype = ShapeTypeConstants.moShapeTypeLine Then
                Me.mvarExtentBusqueda = shapeBusqueda.extent


            ElseIf shapeBusqueda.SHAPETYPE = ShapeTypeConstants.moShapeTypeRectangle Then

                Me.mvarExtentBusqueda = shapeBusqueda
            Else
                ' Case ShapeTypeConstants.moShapeTypePoint


                Me.mvarExtentBusqueda.Top = shapeBusqueda.y
                Me.mvarExtentBusqueda.Bottom = shapeBusqueda.y
                Me.mvarExtentBusqueda.Right = shapeBusqueda.x
                Me.mvarExtentBusqueda.Left = shapeBusqueda.x


            End If

            ' Called before MoveNext, whose index paths read their candidates from this search.
            mvarConnShape.SearchExtent(mvarExtentBusqueda.Left,
                                 mvarExtentBusqueda.Right,
                                mvarExtentBusqueda.Bottom,
                               mvarExtentBusqueda.Top)

            Me.mvarFiltroDirecto = False
            ' SoloAndIgual also fills the equality slots that RegistroCumpleCondicion reads.
            If SoloAndIgual() = True Then Me.mvarFiltroDirecto = True


            If Me.CreaEstructura = False Then
            End If

            ' mvarNReg is not reset here. It is 0 on a new record set, so the first MoveNext
            ' reaches record 1.
            MoveNext()

            SearchShape = True



        Catch ex As Exception
            SearchShape = False
        End Try

    End Function

    ''' <summary>
    ''' Binds like SearchShape but with only a where clause. No search shape or extent is set, so
    ''' MoveFirst later skips SearchExtent. Indice_espacial is left as it is, which on a new record
    ''' set is False, so MoveNext uses the record-number paths.
    ''' </summary>
    Friend Overrides Function SearchExpression(ByVal clausulaWhere As String, ByVal FilterTables As Strings, ByRef geoDataSet As GeoDataSet, Optional dt As DataTable = Nothing) As Boolean

        Try

            mvarEdicion = True
            Me.mvarGeoDataset = geoDataSet
            Me.mvarTableDesc = Me.mvarGeoDataset.TableDesc
            Me.mvarConnShape = Me.mvarGeoDataset.ConnShape
            Me.mvarConnDBF = Me.mvarGeoDataset.connDBF


            Me.mvarWhere = clausulaWhere
            Me.mvarFiltroDirecto = False
            If SoloAndIgual() = True Then Me.mvarFiltroDirecto = True

            If Me.CreaEstructura = False Then
            End If
            mvarNReg = 0

            mvarFiltroDataRow = Nothing

            MoveNext()

            SearchExpression = True

        Catch ex As Exception
            SearchExpression = False
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Returns -1 whatever the arguments.
    ''' </summary>
    Private Function ejecutaQryCaja(ByVal Extent As Rectangle, ByVal OtraCondicion As String,
                                Optional ByVal Ordenado As Boolean = False,
                                Optional ByVal NumeroRegistros As Integer = 0) As Integer
        Try
            ejecutaQryCaja = -1

        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Crea la estructura para utilizarla en el Recordset
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CreaEstructura() As Boolean

        Try
            Dim bShape As Boolean

            ' ReDim to FieldCount + 1 leaves slot 0 unused, because rellenaCampo and
            ' CalculateStatistics count fields from 1.
            ReDim MatCamposDBase(mvarTableDesc.FieldCount + 1)

            Dim Coleccion As New Collection

            Dim kk As Field
            'Creamos una coleccion con los campos alfanumericos
            For i As Integer = 0 To mvarTableDesc.FieldCount - 1

                kk = New Field
                kk.Name = mvarTableDesc.FieldName(i)
                kk.Type = mvarTableDesc.FieldType(i)
                kk.DefinedSize = mvarTableDesc.FieldLength(i)
                kk.NumericScale = mvarTableDesc.FieldPrecision(i)
                ' The field name is the Collection key, so a duplicate name throws and the whole
                ' build returns False after ShowError.
                Coleccion.Add(kk, kk.Name)

                If kk.Name = "SHAPE" Then bShape = True

                ' Pairs TableDesc field i with dBASE field i + 1, so values land in the right
                ' fields only when both list their fields in the same order.
                MatCamposDBase(i + 1) = mvarConnDBF.Fields.Item(i + 1)
            Next

            ' Table fields come first, then SHAPE and FeatureId, so a field's position in
            ' mvarFields matches its index in MatCamposDBase. For a table with NAME and AREA, the
            ' order is NAME 1, AREA 2, SHAPE 3, FeatureId 4.
            For Each kk In Coleccion
                ' Appends to whatever mvarFields already holds; MoveFirst replaces it with an
                ' empty Fields before calling here.
                mvarFields.Add(kk)

            Next

            ' SHAPE is added when the table does not list it, so Update and rellenaCampo can
            ' always find it.
            If bShape = False Then
                kk = New Field
                kk.Name = "SHAPE"
                mvarFields.Add(kk)
            End If

            kk = New Field
            kk.Name = "FeatureId"

            'Control de registros al ir moviendose
            kk.Type = FieldTypeConstants.moLong
            kk.DefinedSize = 20


            mvarFields.Add(kk)

            ' Cleared so that MoveNext's loops run; the first move then sets the real value.
            mvarEOF = False

            ' The auxiliary DataTable is built for any where clause, even when the direct test
            ' will be used.
            If mvarWhere <> "" Then

                mvarTablaAux = New DataTable("TABLAAUX")

                mvarTablaAux.Columns.Add("FeatureID", Type.GetType("System.Int32"))
                'Segun el tipo de campo en el dbf, asignamos el dataType
                For Each mvarRE As dBASEField In mvarConnDBF.Fields

                    ' Column types follow the dBASE field types so that Select compares numbers as
                    ' numbers: C and L become strings, F becomes a Double, and N becomes a Double
                    ' when it has decimals.
                    Select Case mvarRE.FieldType
                        Case "C", "L"
                            mvarTablaAux.Columns.Add(mvarRE.FieldName, Type.GetType("System.String"))
                        Case "N"

                            If mvarRE.FieldDec > 0 Then
                                'Un real
                                mvarTablaAux.Columns.Add(mvarRE.FieldName, Type.GetType("System.Double"))
                            Else
                                'un integer
                                If mvarRE.Fieldlen < 10 Then
                                    ' Without decimals, widths below 10 fit an Int32, whose
                                    ' largest value, 2,147,483,647, has ten digits; a 10-digit
                                    ' value such as 9999999999 needs Int64.
                                    mvarTablaAux.Columns.Add(mvarRE.FieldName, Type.GetType("System.Int32"))
                                Else
                                    mvarTablaAux.Columns.Add(mvarRE.FieldName, Type.GetType("System.Int64"))
                                End If
                            End If
                        Case "F"
                            mvarTablaAux.Columns.Add(mvarRE.FieldName, Type.GetType("System.Double"))
                        Case Else
                            mvarTablaAux.Columns.Add(mvarRE.FieldName, Type.GetType("System.String"))
                    End Select

                Next
                mvarNRegFiltroDataRow = 1
            End If

            'si todo ha ido bien, retornamos true
            Return True

        Catch ex As Exception
            ShowError("RecsetShapefile.CreaEstructura", ex, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads dBASE records mvarNRegMetidos + 1 to mvarNRegMetidos + nBloque, capped at the
    ''' shape count, or every remaining record when there is an ORDER BY, and leaves out
    ''' deleted ones.
    ''' </summary>
    Private Function RellenaTablaAuxiliar() As System.Data.DataRow()
        'Copiamos del DBF al DataRow

        Try
            Dim dr As DataRow
            Dim NumeroRegistroDBF As Integer
            Dim i As Integer


            ' Rows of the previous block are cleared, so only one block is held at a time.
            mvarTablaAux.Rows.Clear()

            Dim nHasta As Integer = mvarNRegMetidos + nBloque
            i = InStr(UCase(mvarWhere), "ORDER BY", General.CompareMethod.Binary)
            ' With an ORDER BY, the whole rest of the file is read in one block, so Select sorts
            ' across all matches rather than within a block of 100.
            If i > 0 Then nHasta = mvarConnShape.nRecords
            For NumeroRegistroDBF = mvarNRegMetidos + 1 To nHasta
                ' The shape count bounds the read, the same limit MoveNext uses.
                If NumeroRegistroDBF > mvarConnShape.nRecords Then Exit For
                dr = mvarTablaAux.NewRow

                Dim oRE As dBASEField
                mvarConnDBF.ReadRecord2(NumeroRegistroDBF)
                If mvarConnDBF.Borrado = False Then

                    ' FeatureID keeps the record number, so MoveNext can go back to this record
                    ' after Select.
                    dr.Item("FeatureID") = NumeroRegistroDBF
                    For Each oRE In mvarConnDBF.Fields
                        If oRE.FieldType = "F" Then
                            dr.Item(oRE.FieldName) = MiVal(oRE.Value)
                        Else
                            dr.Item(oRE.FieldName) = oRE.Value
                        End If

                    Next

                    mvarTablaAux.Rows.Add(dr)
                End If
            Next

            ' The counter advances by at least a whole block, even when fewer records were left.
            ' With 250 records, the reads cover 1..100, 101..200 and 201..250, and
            ' mvarNRegMetidos ends at 300, which stops the block loop in MoveNext.
            mvarNRegMetidos = Math.Max(nHasta, mvarNRegMetidos + nBloque)
            'Buscamos en el dataRow las que completen la clausula Where
            If i = 0 Then
                RellenaTablaAuxiliar = mvarTablaAux.Select(mvarWhere)
            Else
                Dim a As String
                Dim b As String
                ' For the clause A = 1 ORDER BY B, i is 7, a is "A = 1 " and b starts at position
                ' 16, just past ORDER BY and one space. When the clause starts with ORDER BY, a is
                ' empty and Select only sorts.
                a = Left(mvarWhere, i - 1)
                b = SubStr(mvarWhere, i + 9, mvarWhere.Length)

                RellenaTablaAuxiliar = mvarTablaAux.Select(a, b)
            End If


        Catch ex As Exception
            ShowError("RecsetShapefile.RellenaTablaAuxiliar", ex, False)
            ' Nothing makes MoveNext end the cursor.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Tests record mvarNReg against the equalities collected by SoloAndIgual. It returns False for
    ''' a deleted record, for any mismatch, and when mvarNReg is past the shape count, because that
    ''' branch never sets the result.
    ''' </summary>
    Private Function RegistroCumpleCondicion() As Boolean
        Try


            If Me.mvarNReg <= mvarConnShape.nRecords Then


                RegistroCumpleCondicion = True

                Dim i As Integer


                ' The stored field objects are compared right after this read, so the test depends
                ' on them showing the record just read.
                mvarConnDBF.ReadRecord2(mvarNReg)
                If Not mvarConnDBF.Borrado Then

                    ' Every filled slot must match, and the first mismatch ends the loop; slots
                    ' still Nothing are skipped.
                    For i = 0 To mvarMatCampos.Length - 1
                        'Si lo cumple, seguimos con el siguiente campo
                        Dim mvarDBASE As dBASEField = mvarMatCampos(i)
                        If mvarDBASE Is Nothing Then
                        ElseIf TypeOf (mvarDBASE.Value) Is String Then
                            ' Strings are compared after trimming trailing padding, exactly and
                            ' case-sensitively: a stored value of ROAD followed by spaces matches
                            ' the literal ROAD but not road.
                            If mvarDBASE.Value.ToString.TrimEnd <> mvarMatvalores(i) Then
                                'No estan los dos campos iguales
                                RegistroCumpleCondicion = False
                                Exit For
                            End If
                        Else
                            ' Other values are compared numerically with Val of the literal, so a
                            ' value of 5 matches both 5 and 5.0.
                            If mvarDBASE.Value <> Val(mvarMatvalores(i)) Then
                                'No estan los dos campos iguales
                                RegistroCumpleCondicion = False
                                Exit For
                            End If

                        End If
                    Next
                Else
                    'Si esta borrado, no lo cogemos
                    RegistroCumpleCondicion = False
                End If

                If RegistroCumpleCondicion = True Then
                    Exit Function
                Else
                    RegistroCumpleCondicion = False
                    Exit Function
                End If
            Else
                Exit Function

            End If

        Catch ex As Exception
            ShowError("RegistroCumplecondicion", ex, True)
            Exit Function

        End Try
    End Function

    ''' <summary>
    ''' Applies mvarMetodoBusqueda to one candidate shape against mvarShapeBusqueda. The result
    ''' defaults to False, so a branch that never sets it, or an exception reported through
    ''' ShowError, rejects the candidate.
    ''' </summary>
    Private Function ShapeCumpleCondicion(ByVal ShapeActual As Object) As Boolean
        Try
            Dim DistanciaRecorridosHastaPunto As Double
            DistanciaRecorridosHastaPunto = 0

            Select Case mvarMetodoBusqueda
                ' Accepts every candidate and leaves the extent match to SearchExtent and
                ' ReadShape2.
                Case SearchMethodConstants.moExtentOverlap
                    ShapeCumpleCondicion = True

                Case SearchMethodConstants.moCommonPoint
                    ' Two points match when PuntosIguales accepts them with 0.001 as its first
                    ' argument. Otherwise a point search matches when PuntosIguales accepts any
                    ' vertex of the candidate's parts.
                    If mvarShapeBusqueda.ShapeType = ShapeTypeConstants.moShapeTypePoint Then
                        If ShapeActual.shapetype = ShapeTypeConstants.moShapeTypePoint Then
                            If GeomLib.PuntosIguales(0.001, mvarShapeBusqueda, ShapeActual) Then
                                ShapeCumpleCondicion = True
                                Exit Function
                            End If
                        Else
                            Dim ShapeParts As Points
                            Dim Punto As Point
                            For Each ShapeParts In ShapeActual.Parts
                                For Each Punto In ShapeParts
                                    If GeomLib.PuntosIguales(0.001, mvarShapeBusqueda, Punto) Then
                                        ShapeCumpleCondicion = True
                                        Exit Function
                                    End If
                                Next
                            Next

                        End If
                    Else

                        'Tenemos que comparar si alguna de las patas de la figura que le pasamos está

                        Dim ShapeParts As Points
                        Dim Punto As Point
                        ' For a search shape with parts, each of its vertices is compared with the
                        ' candidate point or with each candidate vertex, so a shared vertex is
                        ' required; edges that cross without a common vertex do not count.
                        For Each ShapeParts In mvarShapeBusqueda.parts
                            For Each Punto In ShapeParts
                                If ShapeActual.shapetype = ShapeTypeConstants.moShapeTypePoint Then
                                    If GeomLib.PuntosIguales(0.001, Punto, ShapeActual) Then
                                        ShapeCumpleCondicion = True
                                        Exit Function
                                    End If
                                Else
                                    Dim ShapeParts2 As Points
                                    Dim Punto2 As Point
                                    For Each ShapeParts2 In ShapeActual.Parts
                                        For Each Punto2 In ShapeParts2
                                            If GeomLib.PuntosIguales(0.001, Punto, Punto2) Then
                                                ShapeCumpleCondicion = True
                                                Exit Function
                                            End If
                                        Next
                                    Next

                                End If
                            Next
                        Next
                    End If


                Case SearchMethodConstants.moLineCross


                Case SearchMethodConstants.moCommonLine

                    ' Splits the candidate and the search shape against each other with the
                    ' Tramificador, using the tolerances below, and accepts the candidate when any
                    ' resulting piece comes back with ResulTramo 3.
                    Dim T As New CatObjects.Tramificador.Tramifica
                    T.Precision = 0.0005
                    T.TolLineas = 0.0095
                    T.TolPuntos = 0.01
                    T.TolRedondeo = 0.0005

                    T.XOffset = ShapeActual.extent.center.x
                    T.YOffset = ShapeActual.extent.center.y

                    'Añadimos la poligonal a cruzar
                    Dim ResulPolL, ResulPolH As Integer
                    Dim px1() As Integer, py1() As Double, pz() As Double

                    ' One-element buffers to start with; they are regrown when GetTramo asks for
                    ' more.
                    ReDim px1(0)
                    ReDim py1(0)
                    ReDim pz(0)

                    GeomShapeLib.PoliCreate2(ShapeActual, ResulPolL, ResulPolH, px1, py1, pz)
                    ' Polyline 1 is the candidate and polyline 2 the search shape; PoliCreate2
                    ' refills the same buffers for each.
                    T.AddPoliLinea(1, ResulPolL, ResulPolH, px1(0), py1(0), pz(0))
                    GeomShapeLib.PoliCreate2(mvarShapeBusqueda, ResulPolL, ResulPolH, px1, py1, pz)
                    T.AddPoliLinea(2, ResulPolL, ResulPolH, px1(0), py1(0), pz(0))

                    T.EjecutaTramificacion()

                    Dim Res, ResulTramo As Integer
                    Res = 1
                    Do While Res <> 0
                        ' Each call passes the current buffer sizes in ResulPolL and ResulPolH.
                        ' When GetTramo answers trBufferInsuficiente, the sizes it returns are
                        ' compared with the buffers, which are regrown to that size + 1, and the
                        ' same call is repeated. The loop ends when GetTramo returns 0.
                        ResulPolL = UBound(px1, 0)
                        ResulPolH = UBound(py1, 0)
                        Res = T.GetTramo(ResulTramo, ResulPolL, ResulPolH, px1(0), py1(0), pz(0))

                        If Res = Tramificador.RetornosTramificador.trBufferInsuficiente Then
                            If ResulPolL > UBound(px1, 0) Then
                                ReDim px1(ResulPolL + 1)
                            End If
                            If ResulPolH > UBound(py1, 0) Then
                                ReDim py1(ResulPolH + 1)
                                ReDim pz(ResulPolH + 1)
                            End If

                            Res = T.GetTramo(ResulTramo, ResulPolL, ResulPolH, px1(0), py1(0), pz(0))

                        End If

                        If Res = 1 Then
                            If ResulTramo = 3 Then

                                ShapeCumpleCondicion = True
                                Exit Function
                            End If

                        End If
                    Loop

                    ShapeCumpleCondicion = False


                Case SearchMethodConstants.moCommonPointOrLineCross
                Case SearchMethodConstants.moEdgeTouchOrAreaIntersect 'true left, top, right or bottom of the first shape matches an edge of the other shape
                Case SearchMethodConstants.moAreaIntersect

                    ShapeCumpleCondicion = GeomShapeLib.ShapeOverlapOptimizado(mvarPolInterSec, mvarShapeBusqueda, ShapeActual, 0)

                ' Starts with the same call as moAreaIntersect, but overlapping is not enough: every
                ' point of a multipoint, and every piece of a line or polygon left once the search
                ' shape's outline cuts it, must lie in the search shape. Nothing lies in a point.
                Case SearchMethodConstants.moContaining
                    'El actual esta contenido en el argumento

                    ShapeCumpleCondicion = GeomShapeLib.ShapeOverlapOptimizado(mvarPolInterSec, mvarShapeBusqueda, ShapeActual, 0)
                    If ShapeCumpleCondicion And ShapeActual.shapetype <> ShapeTypeConstants.moShapeTypePoint Then
                        Dim Trozos As Object = ShapeActual
                        If ShapeActual.shapetype <> ShapeTypeConstants.moShapeTypeMultipoint Then
                            ' A point search shape cannot hold a line or polygon, so those are
                            ' rejected at once.
                            If mvarShapeBusqueda.shapetype = ShapeTypeConstants.moShapeTypePoint Then Return False
                            Dim Contorno As Object = mvarShapeBusqueda
                            ' A Rectangle search shape is turned into a polygon, and a
                            ' multipolygon into one Polygon holding the parts of all its polygons,
                            ' so that LineOper cuts the candidate against every outline in one
                            ' call.
                            If TypeOf Contorno Is Rectangle Then Contorno = GeomShapeLib.ExtentAsPolygon(Contorno)
                            If TypeOf Contorno Is Multipolygon Then
                                Contorno = New Polygon
                                For Each Pol As Polygon In mvarShapeBusqueda.Polygons
                                    For Each Parte As Points In Pol.Parts
                                        Contorno.Parts.Add(Parte)
                                    Next
                                Next
                            End If
                            Trozos = GeomShapeLib.LineOper(3, 0.0099, ShapeActual, Contorno)
                        End If
                        For Each Trozo As Object In Trozos
                            Dim Punto As Point
                            ' A piece is tested at the middle of its first segment, never at its ends.
                            If TypeOf Trozo Is Point Then
                                Punto = Trozo
                            Else
                                Punto = New Point
                                ' For a piece running from (0,0) to (4,2), the point tested is
                                ' (2,1).
                                Punto.X = (Trozo.Parts.X(0) + Trozo.Parts.X(1)) / 2
                                Punto.Y = (Trozo.Parts.Y(0) + Trozo.Parts.Y(1)) / 2
                            End If
                            If Not GeomShapeLib.ShapeOverlapOptimizado(mvarPolInterSec, mvarShapeBusqueda, Punto, 0) Then Return False
                        Next
                    End If


                Case SearchMethodConstants.moPointinPolygon
                    ' Here the candidate is the one called, with the search shape as argument, the
                    ' reverse of the other cases.
                    ShapeCumpleCondicion = ShapeActual.IsPointIn(mvarShapeBusqueda)
                Case Else
                    ' Any other method shows a message and rejects the candidate.
                    MessageBox.Show("No programado ShapeCumpleCondicion")

            End Select

        Catch ex As Exception
            ShowError("RecsetShapefile.ShapeCumpleCondicion", ex, False)
        End Try

    End Function

    ''' <summary>
    ''' Decides whether the where clause can be checked field by field, filling mvarMatCampos and
    ''' mvarMatvalores while it parses. It returns False at the first sign of another operator, an
    ''' unknown field, or a value that is neither quoted nor numeric. MoveNext then falls back to
    ''' DataTable.Select.
    ''' </summary>
    Private Function SoloAndIgual() As Boolean
        'Devuelve TRUE si la clausula WHERE es un and de += en una expresión 
        'sin ordenesSQL extendidos (>=, in, etc)
        Try
            Dim i As Integer


            Dim nc As Integer


            'inicializamos
            SoloAndIgual = True
            ' These checks look for each operator with a space on either side; OR is matched in
            ' any case by uppercasing first.
            i = InStr(mvarWhere.ToUpper, " OR ", General.CompareMethod.Binary)
            If i > 0 Then SoloAndIgual = False
            i = InStr(mvarWhere, " <> ", General.CompareMethod.Binary)
            If i > 0 Then SoloAndIgual = False
            i = InStr(mvarWhere, " > ", General.CompareMethod.Binary)
            If i > 0 Then SoloAndIgual = False
            i = InStr(mvarWhere, " < ", General.CompareMethod.Binary)
            If i > 0 Then SoloAndIgual = False

            If SoloAndIgual = True Then
                Dim str As String
                Dim aux As String
                Dim b As Boolean
                str = mvarWhere

                nc = 0
                Do While str <> ""
                    ' ReDim Preserve to upper bound Length + 5 adds six slots, so six become
                    ' twelve; both arrays grow together to stay parallel.
                    If nc >= mvarMatCampos.Length Then
                        ReDim Preserve mvarMatCampos(mvarMatCampos.Length + 5)
                        ReDim Preserve mvarMatvalores(mvarMatvalores.Length + 5)
                    End If

                    ' aux is the uppercased, trimmed text before the first equals sign, and it
                    ' must equal a TableDesc field name exactly.
                    aux = UCase(Trim(GetFirstWord(str, "=", True)))

                    'Comprobar que el campo pertenece a la tabla

                    b = False
                    For i = 0 To mvarTableDesc.FieldCount - 1
                        If mvarTableDesc.FieldName(i) = aux Then
                            'Campo existente en la tabla
                            b = True
                            Exit For
                        End If
                    Next
                    If Not b Then
                        'Campo no existente
                        SoloAndIgual = False
                        Exit Function
                    End If

                    mvarMatCampos(nc) = mvarConnDBF.Fields.Item(aux)

                    Dim a, b1 As String
                    ' The value is found in an uppercased copy, so AND is matched in any case.
                    ' Left and Right then take the same lengths from str, which keeps the value
                    ' and the rest of the clause in their original case.
                    b1 = str.ToUpper
                    a = GetFirstWord(b1, " AND ", True)
                    a = Left(str, a.Length)
                    str = Right(str, b1.Length)

                    ' A quoted value is stored without its quotes and compared as text, and a
                    ' numeric one is compared as a number. Anything else, such as another field
                    ' name, makes the clause unsuitable for the direct test.
                    If a.StartsWith("'") Then
                        mvarMatvalores(nc) = a.Trim.Replace("'", "")
                    ElseIf IsNumeric(a) Then
                        mvarMatvalores(nc) = a.Trim

                    Else
                        SoloAndIgual = False
                        Exit Function

                    End If

                    nc = nc + 1
                Loop

            End If

        Catch ex As Exception
            ShowError("SoloAndIgual", ex, True)
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Returns the minimum and maximum of one field over the dBASE records, computes them once and
    ''' caches them by uppercased name. The scan ignores the current search, calls MoveToBottom on
    ''' the dBASE file, changes mvarNReg and leaves EOF True, so the cursor must be restarted with
    ''' MoveFirst afterwards.
    ''' </summary>
    Public Overrides Function CalculateStatistics(ByVal fieldName As String) As Statistics


        ' Here we launch the process to calculate the statistics for the specified
        ' fieldName. Then we return a reference to the appropriate statistic table

        Dim e As Statistics

        Try
            'From the collection we get an item..then if null((throws error))
            'we create a column object ... add this new object the statistics
            'collection 

            If mvarColEstadistics Is Nothing Then mvarColEstadistics = New Collection
            Try
                ' A missing key throws; the error is shown and e stays Nothing, which starts the
                ' scan.
                e = mvarColEstadistics(fieldName)
            Catch ex As Exception
                ShowError("CalculateStatistics", ex, True)
            End Try

            If e Is Nothing Then
                Dim objField As Field
                Dim x, i As Integer
                e = New Statistics
                ' And then go through each record to extract the values for that column

                Dim valor

                mvarConnDBF.MoveToBottom()
                mvarNReg = 1
                For i = 1 To Me.mvarConnDBF.NumRecords
                    ' mvarNReg advances with i, which caps the scan at the shape count when the
                    ' dBASE file has more records.
                    If mvarNReg > mvarConnShape.nRecords Then Exit For


                    mvarConnDBF.ReadRecord2(i)
                    x = 0
                    ' x counts only table fields, skipping SHAPE and FeatureId, so it indexes
                    ' MatCamposDBase the same way rellenaCampo does.
                    For Each objField In mvarFields

                        If UCase(objField.Name) = "SHAPE" Then
                        ElseIf UCase(objField.Name) = "FEATUREID" Then
                            valor = i
                        Else
                            x = x + 1
                            If UCase(objField.Name) = UCase(fieldName) Then
                                valor = MatCamposDBase(x).Value
                                Exit For
                            End If
                        End If
                    Next


                    ' The first record sets both bounds; for the values 5, 2 and 9, Min ends as 2
                    ' and Max as 9.
                    If i = 1 Then
                        e.Min = valor
                        e.Max = valor
                    End If

                    If e.Min > valor Then e.Min = valor
                    If e.Max < valor Then e.Max = valor

                    mvarNReg = mvarNReg + 1

                Next

                mvarEOF = True

                ' Collection keys match regardless of case, so the lookup above finds this entry
                ' for any spelling of the name.
                mvarColEstadistics.Add(e, UCase(fieldName))
            End If


            'Go thru the dataset using the fieldname to return the column object
            CalculateStatistics = e
        Catch ex As Exception
            ShowError("CalculateStatistics", ex, True)

        End Try

    End Function

    ''' <summary>
    ''' Drops this record set's own references; the shape and dBASE connections taken from the
    ''' GeoDataSet are not touched.
    ''' </summary>
    Public Overrides Sub Dispose() Implements IDisposable.Dispose

        Try
            mvarFields = Nothing
            mvarShapeBusqueda = Nothing
            mvarGeoDataset = Nothing
            mvarFiltroDataRow = Nothing
            mvarTablaAux = Nothing
            mvarExtentBusqueda = Nothing
            mvarTableDesc = Nothing
            mvarPolInterSec = Nothing


        Catch ex As Exception
            ShowError("RecSetShapefile.dispose", ex, False)
        End Try

    End Sub
End Class
