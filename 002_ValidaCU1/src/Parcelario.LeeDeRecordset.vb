' Fills a Parcelario from the current record of a CatObjects RecordSet. It clears the symbol,
' shape and coordinate members, then derives the object type from the table name. Next it walks
' every field, matching names without regard to case, and copies each known field into its member,
' putting defaults in place of database nulls. After the loop it copies the address parts into the
' "Original" members as a snapshot. Any exception goes to ShowError instead of reaching the
' caller.
Partial Public Class Parcelario
    ''' <summary>
    ''' Holds FEATUREID when the record has it, otherwise NINTERNO.
    ''' </summary>
    Dim mvarFeatureID As Object
    ''' <summary>
    ''' Points to the same polygon as mvarShape when SHAPE is a polygon, and is cleared on every
    ''' load.
    ''' </summary>
    Dim mvarlShape As Object
    
    ''' <summary>
    ''' Set from the TEMATICO field. It is not cleared at the start of a load, so a record without
    ''' TEMATICO leaves the earlier value in place.
    ''' </summary>
    Public Tag As Object

    ' Direccion original

    Public Sub LeeDeRecordset(nTabla As String, ByRef RecordSet As CatObjects.RecordSet)
        Try
            
            Dim mvarField As CatObjects.Field
            Dim blnTieneFeatureId As Boolean
            Dim mvarFields As CatObjects.Fields
            
            ' Ini variables
            mvarNumSymbol = 0
            ' Cleared so that a record with no polygon SHAPE does not keep the previous record's
            ' polygon.
            mvarShape = Nothing
            mvarlShape = Nothing
            
            ' Both coordinates can come from a point SHAPE or from COORX/COORY, so whichever field
            ' comes later in field order wins.
            mvarCoorX = 0
            mvarCoorY = 0
            
            mvarTabla = UCase(Trim(nTabla))
            
            ' The Select has no Case Else, so any other table name leaves mvarTipo as it was.
            Select Case mvarTabla
                Case "MASA"
                    mvarTipo = declaresSDE.TiposObjetos.MASA
                Case "PARCELA"
                    mvarTipo = declaresSDE.TiposObjetos.PARCELA
                Case "SUBPARCE"
                    mvarTipo = declaresSDE.TiposObjetos.SUBPARCELA
                Case "CONSTRU"
                    mvarTipo = declaresSDE.TiposObjetos.CONSTRUCCION
            End Select
            
            blnTieneFeatureId = False
            mvarFields = RecordSet.Fields
            
            For Each mvarField In mvarFields
                ' Only the fields listed below are read. Members whose field is missing keep their
                ' previous values, apart from the few reset above.
                Select Case UCase(mvarField.Name)
                    Case "NINTERNO", "FEATUREID"
                        If UCase(mvarField.Name) = "FEATUREID" Then blnTieneFeatureId = True
                        ' Field order matters. NINTERNO=5 then FEATUREID=9 gives 9, because
                        ' FEATUREID overwrites. FEATUREID=9 then NINTERNO=5 also gives 9, because
                        ' the flag is already set and NINTERNO is skipped. NINTERNO alone gives 5.
                        If UCase(mvarField.Name) = "FEATUREID" Or Not blnTieneFeatureId Then mvarFeatureID = mvarField.Value
                    Case "MAPA"
                        mvarMapa = mvarField.Value
                    Case "VPD"
                        mvarVpd = mvarField.Value
                    Case "DELEGACIO"
                        mvarDelegacion = mvarField.Value
                    Case "MUNICIPIO"
                        mvarMunicipio = mvarField.Value
                    Case "SHAPE"
                        ' A polygon is kept as the shape, and a point supplies the coordinates.
                        ' Any other geometry type is ignored.
                        If TypeOf mvarField.Value Is CatObjects.Polygon Then
                            mvarShape = mvarField.Value
                            mvarlShape = mvarShape
                        ElseIf TypeOf mvarField.Value Is CatObjects.Point Then
                            mvarCoorX = mvarField.Value.X
                            mvarCoorY = mvarField.Value.Y
                        End If
                    Case "TIPO"
                        ' A null becomes a single space, which later code here treats as the
                        ' "empty" placeholder.
                        mvarTipoParcela = IIf(IsDBNull(mvarField.Value), " ", mvarField.Value)
                    Case "HOJA"
                        mvarHoja = IIf(IsDBNull(mvarField.Value), " ", mvarField.Value)
                        ' Only real values are trimmed, so the one-space placeholder is not
                        ' reduced to "".
                        If mvarHoja <> " " Then mvarHoja = Trim(mvarHoja)
                    Case "MASA"
                        mvarMasa = IIf(IsDBNull(mvarField.Value), " ", mvarField.Value)
                        If mvarMasa <> " " Then mvarMasa = Trim(mvarMasa)
                    Case "VIA"
                        mvarVia = IIf(IsDBNull(mvarField.Value), 0, mvarField.Value)
                    Case "NUMERO"
                        mvarNumero = IIf(IsDBNull(mvarField.Value), 0, mvarField.Value)
                    Case "NUMERODUP"
                        mvarNumeroDup = IIf(IsDBNull(mvarField.Value), " ", mvarField.Value)
                    Case "NUM_EXP"
                        ' NUM_EXP becomes 0 when it is null, an empty string or a numeric zero.
                        ' Any other value goes through nvl with 0 as the fallback, so non-numeric
                        ' text such as "A1" is passed on.
                        If Not IsNull(mvarField.Value) Then
                            If Not EsNumero(mvarField.Value) Then
                                If mvarField.Value = "" Then
                                    mvarNumero_exp = 0
                                Else
                                    mvarNumero_exp = nvl(mvarField.Value, 0)
                                End If
                            Else
                                If mvarField.Value = 0 Then
                                    mvarNumero_exp = 0
                                Else
                                    mvarNumero_exp = nvl(mvarField.Value, 0)
                                End If
                            End If
                        Else
                            mvarNumero_exp = 0
                        End If

                    Case "CONTROL"
                        If Not IsNull(mvarField.Value) Then
                            ' Only fields of type moString go through the empty-text and zero checks. Any
                            ' other type is assigned directly.
                            If mvarField.Type = FieldTypeConstants.moString Then
                                If Not EsNumero(mvarField.Value) Then
                                    If mvarField.Value = "" Then
                                        mvarControl_exp = 0
                                    Else
                                        mvarControl_exp = nvl(mvarField.Value, 0)
                                    End If
                                Else
                                    If mvarField.Value = 0 Then
                                        mvarControl_exp = 0
                                    Else
                                        mvarControl_exp = nvl(mvarField.Value, 0)
                                    End If
                                End If
                            Else
                                mvarControl_exp = mvarField.Value
                            End If
                        Else
                            ' The CONTROL and EJERCICIO branches follow the same null, empty and
                            ' zero rules as NUM_EXP.
                            mvarControl_exp = 0
                        End If

                    Case "EJERCICIO"
                        If Not IsNull(mvarField.Value) Then
                            If Not EsNumero(mvarField.Value) Then
                                If mvarField.Value = "" Then
                                    mvarEjercicio_exp = 0
                                Else
                                    mvarEjercicio_exp = nvl(mvarField.Value, 0)
                                End If
                            Else
                                If mvarField.Value = 0 Then
                                    mvarEjercicio_exp = 0
                                Else
                                    mvarEjercicio_exp = nvl(mvarField.Value, 0)
                                End If
                            End If
                        Else
                            mvarEjercicio_exp = 0
                        End If
                    Case "PARCELA"
                        mvarParcela = IIf(IsDBNull(mvarField.Value), " ", mvarField.Value)
                        If mvarParcela <> " " Then mvarParcela = Trim(mvarParcela)
                    Case "SUBPARCE", "SUBPARCELA"
                        ' A null subparcel becomes three spaces followed by "0".
                        mvarSubparcela = IIf(IsDBNull(mvarField.Value), "   0", mvarField.Value)
                    Case "CONSTRU"
                        ' A null construction becomes "?".
                        mvarConstru = IIf(IsDBNull(mvarField.Value), "?", mvarField.Value)
                    Case "COORX"
                        ' These values overwrite any coordinates already taken from a point SHAPE,
                        ' and a later point SHAPE would overwrite them in turn.
                        mvarCoorX = mvarField.Value
                    Case "COORY"
                        mvarCoorY = mvarField.Value
                    Case "NUMSYMBOL"
                        mvarNumSymbol = mvarField.Value
                    Case "FECHAALTA"
                        mvarFechaAlta = mvarField.Value
                    Case "FECHABAJA"
                        mvarFechaBaja = mvarField.Value
                    Case "AREA"
                        CampoArea = mvarField.Value
                    Case "ALTITUD"
                        mvarAltitud = IIf(IsDBNull(mvarField.Value), 0, mvarField.Value)
                    Case "PENDIENTE"
                        ' A null slope becomes 0. Other values are rounded to two decimals, so
                        ' 3.14159 becomes 3.14.
                        mvarPendiente = If(IsDBNull(mvarField.Value), 0, CDbl(Math.Round(mvarField.Value, 2)))
                    Case "TEMATICO"
                        Tag = mvarField.Value
                End Select
            Next
            
            ' Direccion original
            mvarRefCatOriginal = ""
            mvarDelOriginal = Delegacion
            mvarMunOriginal = Municipio
            mvarHojaOriginal = mvarHoja
            mvarMasaOriginal = mvarMasa
            mvarParcelaOriginal = mvarParcela
            mvarSubParcelaOriginal = mvarSubparcela
            mvarConstruOriginal = mvarConstru
            mvarViaOriginal = mvarVia
            mvarNumeroOriginal = mvarNumero
            mvarNumeroDupOriginal = mvarNumeroDup
        
            Exit Sub
            
        Catch ex As Exception
            ' An error part way through leaves the members set so far changed, and the "Original"
            ' snapshot is not taken.
            ShowError("LeeDeRecordset", ex, True)
        End Try
        
    End Sub
End Class
