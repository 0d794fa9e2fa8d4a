' Loads an object's state from the first row of a DataTable. It resets the geometry, coordinates
' and symbol number, and sets the object type from the table name. It then walks every column and
' copies the row-0 value into the field matched by the upper-cased column name, using defaults for
' DBNull where the code gives one. Last, it copies the identifying fields into the "Original"
' fields. Only row 0 is read, so the table needs at least one row.
Imports CatObjects
Imports CatObjects.declaresSDE

Partial Public Class Parcelario

    Public Sub LeeDeDataTable(nTabla As String, ByRef DataTable As DataTable)
        Dim Column As DataColumn
        Dim blnTieneFeatureId As Boolean
        Try
            ' These fields are reset before the loop, so a table with no SHAPE, COORX, COORY or
            ' NUMSYMBOL column leaves them empty or zero. Other fields keep their earlier values
            ' when their column is absent.
            mvarNumSymbol = 0
            mvarShape = Nothing
            mvarlShape = Nothing
            mvarCoorX = 0
            mvarCoorY = 0
            mvarTabla = UCase(Trim(nTabla))

            ' A table name outside these four leaves mvarTipo unchanged.
            Select Case mvarTabla
                Case "MASA"
                    mvarTipo = TiposObjetos.MASA
                Case "PARCELA"
                    mvarTipo = TiposObjetos.PARCELA
                Case "SUBPARCE"
                    mvarTipo = TiposObjetos.SUBPARCELA
                Case "CONSTRU"
                    mvarTipo = TiposObjetos.CONSTRUCCION
            End Select

            ' FEATUREID wins over NINTERNO whatever the column order. If NINTERNO comes first it
            ' is stored and FEATUREID later overwrites it. If FEATUREID comes first, the flag
            ' makes a later NINTERNO be skipped.
            blnTieneFeatureId = False
            With DataTable
                For Each Column In .Columns
                    Select Case UCase(Column.ColumnName)
                        Case "NINTERNO", "FEATUREID"
                            If UCase(Column.ColumnName) = "FEATUREID" Then blnTieneFeatureId = True
                            If UCase(Column.ColumnName) = "FEATUREID" Or Not blnTieneFeatureId Then
                                ' An empty table makes Rows(0) throw. The Catch handles it, and
                                ' fields assigned so far keep their new values.
                                mvarFeatureID = .Rows(0).Item(Column.ColumnName)
                            End If
                        Case "MAPA"
                            mvarMapa = .Rows(0).Item(Column.ColumnName)
                        Case "VPD"
                            mvarVpd = .Rows(0).Item(Column.ColumnName)
                        Case "DELEGACIO"
                            ' DBNull or empty text gives 0. Otherwise CInt normalises the value,
                            ' and since varValor is a String, " 08" becomes "8". Text that is not
                            ' numeric makes CInt throw into the Catch.
                            Dim varValor As String = IIf(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), "", .Rows(0).Item(Column.ColumnName))
                            If varValor = "" Then
                                varValor = 0
                            Else
                                varValor = CInt(.Rows(0).Item(Column.ColumnName))
                            End If
                            mvarDelegacion = varValor
                        Case "MUNICIPIO"
                            Dim varValor As String = IIf(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), "", .Rows(0).Item(Column.ColumnName))
                            If varValor = "" Then
                                varValor = 0
                            Else
                                varValor = CInt(.Rows(0).Item(Column.ColumnName))
                            End If
                            mvarMunicipio = varValor
                        Case "SHAPE"
                            ' A Polygon fills both shape fields. A Point gives only coordinates.
                            ' Any other type leaves the shapes Nothing.
                            If TypeOf (.Rows(0).Item(Column.ColumnName)) Is Polygon Then
                                mvarShape = .Rows(0).Item(Column.ColumnName)
                                mvarlShape = mvarShape
                            ElseIf TypeOf (.Rows(0).Item(Column.ColumnName)) Is CatObjects.Point Then
                                ' COORX and COORY columns also write these fields, so whichever of
                                ' them comes later in column order wins.
                                mvarCoorX = .Rows(0).Item(Column.ColumnName).X
                                mvarCoorY = .Rows(0).Item(Column.ColumnName).Y
                            End If
                        Case "TIPO"
                            mvarTipoParcela = .Rows(0).Item(Column.ColumnName)
                        Case "HOJA"
                            ' DBNull becomes a single space. Any other value is trimmed, so a
                            ' stored "  12 " becomes "12" and an all-blank value other than
                            ' exactly " " becomes "".
                            mvarHoja = IIf(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), " ", .Rows(0).Item(Column.ColumnName))
                            If mvarHoja <> " " Then mvarHoja = Trim(mvarHoja)
                        Case "MASA"
                            mvarMasa = IIf(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), " ", .Rows(0).Item(Column.ColumnName))
                            If mvarMasa <> " " Then mvarMasa = Trim(mvarMasa)
                        Case "VIA"
                            mvarVia = IIf(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), 0, .Rows(0).Item(Column.ColumnName))
                        Case "NUMERO"
                            mvarNumero = IIf(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), 0, .Rows(0).Item(Column.ColumnName))
                        Case "NUMERODUP"
                            mvarNumeroDup = IIf(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), " ", .Rows(0).Item(Column.ColumnName))
                        Case "NUM_EXP"
                            mvarNumero_exp = nvl(.Rows(0).Item(Column.ColumnName), 0)
                        Case "CONTROL"
                            mvarControl_exp = nvl(.Rows(0).Item(Column.ColumnName), 0)
                        Case "EJERCICIO"
                            mvarEjercicio_exp = nvl(.Rows(0).Item(Column.ColumnName), 0)
                        Case "PARCELA"
                            mvarParcela = IIf(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), " ", .Rows(0).Item(Column.ColumnName))
                            If mvarParcela <> " " Then mvarParcela = Trim(mvarParcela)
                        Case "SUBPARCE", "SUBPARCELA"
                            ' A DBNull subparcel defaults to three spaces followed by "0". The
                            ' value is not trimmed, unlike Hoja, Masa and Parcela.
                            mvarSubparcela = IIf(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), "   0", .Rows(0).Item(Column.ColumnName))
                        Case "CONSTRU"
                            ' A DBNull construction code defaults to "?".
                            mvarConstru = IIf(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), "?", .Rows(0).Item(Column.ColumnName))
                        Case "COORX"
                            mvarCoorX = .Rows(0).Item(Column.ColumnName)
                        Case "COORY"
                            mvarCoorY = .Rows(0).Item(Column.ColumnName)
                        Case "NUMSYMBOL"
                            mvarNumSymbol = .Rows(0).Item(Column.ColumnName)
                        Case "FECHAALTA"
                            mvarFechaAlta = .Rows(0).Item(Column.ColumnName)
                        Case "FECHABAJA"
                            mvarFechaBaja = .Rows(0).Item(Column.ColumnName)
                        Case "AREA"
                            CampoArea = .Rows(0).Item(Column.ColumnName)
                        Case "ALTITUD"
                            ' DBNull altitude is stored as 0.
                            mvarAltitud = IIf(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), 0, .Rows(0).Item(Column.ColumnName))
                        Case "PENDIENTE"
                            ' Math.Round keeps two decimals and rounds halves to even.
                            mvarPendiente = If(Convert.IsDBNull(.Rows(0).Item(Column.ColumnName)), 0, Math.Round(.Rows(0).Item(Column.ColumnName), 2))
                        Case "TEMATICO"
                            ' The TEMATICO value goes into Tag, not into an mvar field.
                            Tag = .Rows(0).Item(Column.ColumnName)
                    End Select
                Next Column
            End With
            ' The snapshot is taken after the loop, so the Original fields hold the values just
            ' loaded, including the DBNull defaults. If an exception stops the loop, these lines
            ' are skipped and the previous Original values remain.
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

        Catch ex As Exception
            ' Every exception inside the Try, including a missing row or a failed conversion, is
            ' passed to ShowError with the method name.
            ShowError("LeeDeDataTable", ex, True)
        End Try

    End Sub

End Class
