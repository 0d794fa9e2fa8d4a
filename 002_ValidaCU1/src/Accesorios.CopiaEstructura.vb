' Builds a list of dBASE-style field descriptions (name, type, length, decimals) for a named
' table, adding them to a collection the caller supplies. With an SDE or SDO connector and an open
' ODBC connection, the columns are read from Oracle's sys.all_tab_columns and mapped. When that
' query returns no rows, or the connector is of another kind, the fields come from a fixed list
' for CARVIA or from the table description of the matching layer in G_Paquete.Capas. A small
' helper appends one field, and another resets a grid to two columns.
Imports System.Data
Imports System.Data.OleDb
Imports CatObjects
Imports System.Windows.Forms

Partial Public Module Accesorios


    ''' <summary>
    ''' Returns True when fields were added or the Oracle path ran. Returns False when no layer
    ''' holds the table or when an exception occurs. Fields are appended to campos and nothing
    ''' already in it is removed.
    ''' </summary>
    Public Function CopiaEstructura(ByVal Tabla As String, _
                                    ByRef campos As CatObjects.Collection, _
                                    Optional ByVal conFeautureID As Boolean = False) As Boolean
        Try

            Dim campo As dBASEField
            Dim I As Integer
            CopiaEstructura = False

            Dim owner As String
            ' The owner is the ODBC prefix without its last character, so a prefix "CATA." gives
            ' "CATA". It is set only for SDE and SDO, which is the only case where the query uses
            ' it.
            If UCase(G_Paquete.TipoCartoConnector) = "SDE" Or UCase(G_Paquete.TipoCartoConnector) = "SDO" Then
                If Not G_Paquete.PrefijoODBCCartoConnector = "" Then
                    owner = Mid(G_Paquete.PrefijoODBCCartoConnector, 1, Len(G_Paquete.PrefijoODBCCartoConnector) - 1)
                Else
                    owner = ""
                End If
            End If


            Dim l_origen As CatObjects.MapLayer = Nothing
            Dim l_rs As CatObjects.RecordSet
            Dim l_ts As CatObjects.TableDesc

            ' Encontrado ends up True when the layer/CARVIA fallback below must run. It stays
            ' False only when the Oracle query returned columns.
            Dim Encontrado As Boolean

            Dim l_capa As Capa
            If UCase(G_Paquete.TipoCartoConnector) = "SDE" Or UCase(G_Paquete.TipoCartoConnector) = "SDO" Then

                If Not G_Paquete.ODBCCartoConnector Is Nothing Then
                    Dim rs As New DataTable
                    Encontrado = True
                    ' Quotes in the owner and table names are doubled before they go into the SQL
                    ' literals. Ordering by column_id keeps the fields in the table's own column
                    ' order.
                    rs = ejecutaQuery("select Column_name, data_type, trunc(data_length,0) as data_Length, trunc(data_precision,0) as data_precision, trunc(data_scale,0) as data_scale from sys.all_tab_columns where  owner = '" & Replace(owner, "'", "''") & "' and table_name = '" & Replace(Tabla, "'", "''") & "'  order by column_id", G_Paquete.ODBCCartoConnector, 0, False)
                    Encontrado = False

                    ' No rows means Oracle has no such table for this owner, so the fallback path
                    ' is used instead.
                    If rs.Rows.Count = 0 Then
                        Encontrado = True
                    Else
                        For fila As Integer = 0 To rs.Rows.Count - 1
                            campo = New dBASEField
                            campo.FieldName = rs.Rows(fila)("Column_name")

                            ' NINTERNO is kept only when conFeautureID is set. GEOM and VPD are
                            ' always dropped, and every other column is kept.
                            If (UCase(campo.FieldName) = "NINTERNO" And conFeautureID) _
                            Or (UCase(campo.FieldName) <> "NINTERNO" And UCase(campo.FieldName) <> "GEOM" And UCase(campo.FieldName) <> "VPD") Then
                                ' Only NUMBER maps to numeric. VARCHAR2, DATE, TIMESTAMP and any
                                ' other type become character fields.
                                Select Case UCase(rs.Rows(fila)("data_type"))
                                    Case "NUMBER"
                                        campo.FieldType = "N"
                                    Case "VARCHAR2"
                                        campo.FieldType = "C"
                                    Case Else
                                        campo.FieldType = "C"
                                End Select

                                If campo.FieldType = "C" Then
                                    campo.Fieldlen = rs.Rows(fila)("data_length")
                                    ' DATE and TIMESTAMP hold 7 or 11 bytes, but go out as text such
                                    ' as "12/31/2024 11:59:59 PM", which takes up to 22.
                                    If UCase(rs.Rows(fila)("data_type")) = "DATE" Or Left(UCase(rs.Rows(fila)("data_type")), 9) = "TIMESTAMP" Then campo.Fieldlen = 22
                                    campo.FieldDec = 0
                                Else
                                    ' A NUMBER with no declared precision or scale gets 0 for
                                    ' both here; a length still 0 below takes the column's
                                    ' data_length.
                                    campo.Fieldlen = nvl(rs.Rows(fila)("data_precision"), 0)
                                    campo.FieldDec = nvl(rs.Rows(fila)("data_scale"), 0)

                                    ' A decimal point needs a byte, so NUMBER(10,2) becomes length
                                    ' 11 with 2 decimals.
                                    If campo.FieldDec > 0 Then campo.Fieldlen = campo.Fieldlen + 1

                                End If

                                ' For these two tables, zero lengths get fixed widths. Six names
                                ' ending in 2 are renamed to nine characters, so the digit
                                ' survives. Plain truncation would turn TIPOLOGIA2 into TIPOLOGIA,
                                ' the same as the name without the suffix.
                                If Tabla = "C_SIM_ZONVALOR_OCMI" Or Tabla = "C_ZONVALOR_OCMI" Then
                                    If campo.Fieldlen = 0 Then
                                        Select Case UCase(campo.FieldName)
                                            Case "ANTIGUEDA"
                                                campo.Fieldlen = 4
                                            Case "SUPERF"
                                                campo.Fieldlen = 7
                                            Case "SANEXOS"
                                                campo.Fieldlen = 6
                                        End Select
                                    End If
                                    If campo.FieldName = "TIPOLOGIA2" Then campo.FieldName = "TIPOLOGI2"
                                    If campo.FieldName = "CATEGORIA2" Then campo.FieldName = "CATEGORI2"
                                    If campo.FieldName = "ANTIGUEDA2" Then campo.FieldName = "ANTIGUED2"
                                    If campo.FieldName = "VSGARPTES2" Then campo.FieldName = "VSGARPTE2"
                                    If campo.FieldName = "VCGARTIPO2" Then campo.FieldName = "VCGARTIP2"
                                    If campo.FieldName = "VCGARESTA2" Then campo.FieldName = "VCGAREST2"
                                End If
                                ' Any length still 0 here, from either branch, falls back to
                                ' Oracle's data_length for the column.
                                If campo.Fieldlen = 0 Then campo.Fieldlen = rs.Rows(fila)("data_length")
                                'Adiciona el campo
                                campos.Add(campo, rs.Rows(fila)("Column_name"), "")
                                ' Names longer than nine characters are cut only after the field
                                ' has been added under its full Oracle column name as the key. The
                                ' duplicate check stops before the last index of campos.
                                If campo.FieldName.Length > 9 Then
                                    campo.FieldName = Left(campo.FieldName, 9)
                                    Dim cmp As Boolean = False
                                    For I = 1 To campos.Count - 1
                                        If campo.FieldName = campos.Item(I).fieldname Then
                                            cmp = True
                                            Exit For
                                        End If
                                    Next
                                    ' On a clash, the ninth character is replaced with 2, then 3
                                    ' and so on up to 9, stopping at the first free name. For
                                    ' example, DESCRIPCION1 gives DESCRIPCI, then DESCRIPC2 if
                                    ' DESCRIPCI is taken. If all eight are taken, the name stays
                                    ' with the 9.
                                    If cmp Then
                                        For I = 2 To 9
                                            campo.FieldName = Left(campo.FieldName, 8) & Trim(I)
                                            cmp = False
                                            For l As Integer = 1 To campos.Count - 1
                                                If campo.FieldName = campos.Item(l).fieldname Then
                                                    cmp = True
                                                    Exit For
                                                End If
                                            Next
                                            If Not cmp Then Exit For
                                        Next

                                    End If
                                End If
                            End If
                        Next
                        rs.Dispose()
                    End If
                Else
                    Encontrado = True
                End If
            Else
                Encontrado = True
            End If

            Dim cas As New CatObjects.Collection

            If Encontrado Then

                ' CARVIA gets a fixed set of six fields, and no layer is consulted.
                If Tabla = "CARVIA" Then
                    AddDBaseFieldAColeccion(campos, "MAPA", "N", 6, 0)
                    AddDBaseFieldAColeccion(campos, "TTGGSS", "C", 6, 0)
                    AddDBaseFieldAColeccion(campos, "VIA", "N", 10, 0)
                    AddDBaseFieldAColeccion(campos, "DENOMINA", "C", 25, 0)
                    AddDBaseFieldAColeccion(campos, "FECHAALTA", "N", 8, 0)
                    AddDBaseFieldAColeccion(campos, "FECHABAJA", "N", 8, 0)
                    CopiaEstructura = True
                Else
                    Dim bEncontrado As Boolean = False
                    ' Searches every layer's tables for an exact name match and leaves both loops
                    ' at the first hit, so l_origen holds the matching table.
                    For Each l_capa In G_Paquete.Capas
                        For Each l_origen In l_capa.Tablas
                            If l_origen.Name = Tabla Then
                                bEncontrado = True
                                Exit For
                            End If
                        Next
                        If bEncontrado Then Exit For
                    Next
                    ' The table appears in no layer, so no fields are added and the result is
                    ' False.
                    If Not bEncontrado OrElse l_origen Is Nothing Then
                        CopiaEstructura = False
                        Exit Function
                    End If

                    ' The layer's record set supplies the table description, and it is disposed
                    ' once all fields have been read.
                    l_rs = l_origen.Records
                    l_ts = l_rs.TableDesc
                    For I = 0 To l_ts.FieldCount - 1
                        campo = New dBASEField
                        campo.FieldName = l_ts.FieldName(I)

                        ' Integer and number both map to N, string to C, boolean to L and date to
                        ' D. Any other type is treated as character.
                        Select Case l_ts.FieldType(I)
                            Case CatObjects.FieldTypeConstants.dBaseInteger
                                campo.FieldType = "N"
                            Case CatObjects.FieldTypeConstants.dBaseNumber
                                campo.FieldType = "N"
                            Case CatObjects.FieldTypeConstants.dBaseString
                                campo.FieldType = "C"
                            Case CatObjects.FieldTypeConstants.dBaseBoolean
                                campo.FieldType = "L"
                            Case CatObjects.FieldTypeConstants.dBaseDate
                                campo.FieldType = "D"
                            Case Else
                                campo.FieldType = "C"
                        End Select

                        campo.Fieldlen = l_ts.FieldLength(I)

                        If l_ts.FieldType(I) = CatObjects.FieldTypeConstants.dBaseNumber Then

                            ' COORX, COORY and AREA always get 2 decimals, whatever scale the
                            ' layer declares. Other numeric fields keep the declared scale, and
                            ' non-numeric fields get 0.
                            Select Case UCase(Trim(campo.FieldName))
                                Case "COORX", "COORY", "AREA"
                                    campo.FieldDec = 2
                                Case Else
                                    campo.FieldDec = l_ts.FieldScale(I)
                            End Select


                        Else
                            campo.FieldDec = 0
                        End If

                        ' Here the key is the layer's field name, and no truncation or renaming is
                        ' applied.
                        campos.Add(campo, l_ts.FieldName(I), "")
                    Next

                    l_rs.Dispose()
                End If

            End If
            ' Reached after both the Oracle path and the layer/CARVIA path.
            CopiaEstructura = True

        Catch ex As Exception
            ' Any failure, including one from the query or from the layer access, is reported
            ' through ShowError and turned into a False result instead of being thrown.
            CopiaEstructura = False
            ShowError("CopiaEstructura", ex, False)

        End Try

    End Function


    ''' <summary>
    ''' Removes every column and leaves the grid with two columns. No value is assigned to the
    ''' function, so it returns the Boolean default, False.
    ''' </summary>
    Public Function limpiaFlexGrid(ByRef dg As DataGridView) As Boolean
        dg.Columns.Clear()
        dg.ColumnCount = 2

    End Function

    ''' <summary>
    ''' Builds one field from the given values and adds it to campos, keyed by its name.
    ''' CopiaEstructura uses it for the fixed CARVIA fields.
    ''' </summary>
    Public Sub AddDBaseFieldAColeccion(ByVal campos As CatObjects.Collection, _
                                       ByVal Name As String, _
                                       ByVal Tipo As String, _
                                       ByVal Longitud As Integer, _
                                       ByVal Decimales As Integer)

        Dim campo As New dBASEField

        campo.FieldName = Name
        campo.FieldType = Tipo
        campo.Fieldlen = Longitud
        campo.FieldDec = Decimales
        campos.Add(campo, Name, "")

    End Sub


End Module
