' Reads the ENTITIES section of a DXF drawing into in-memory tables of lines, labelled texts and
' area centroids, then matches each centroid with a nearby surface text. It also fills the table
' of error descriptions and severity levels. rellenaRecordset opens the file and passes each
' entity to a reader for its kind, and those readers append rows to the tables it was given. It
' then builds the centroids from the "AA" and "AU" texts and sorts the text table by X, and the
' surface search relies on that order. generaListaErrores writes each error slot into listaErrores
' and copies it into erroreshtml under the same index, description and level.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports CatObjects
Imports System

Partial Public Class validarFXCU1

    ''' <summary>
    ''' Builds three new tables from the file Ruta &amp; ".dxf" and returns True when parsing and
    ''' centroid matching finish. Because the tables are ByRef, the caller gets the new instances,
    ''' and MatrizTextoS comes back sorted by X. Any exception closes the reader and returns False
    ''' without writing a log entry. A read that stops early returns True with whatever rows were
    ''' collected.
    ''' </summary>
    Private Function rellenaRecordset(ByRef MatrizLineaS As DataTable,
                                      ByRef MatrizTextoS As DataTable,
                                      ByRef matrizCentroides As DataTable,
                                      ByRef swLog As StreamWriter, ByRef Ruta As String) As Boolean

        ' Declared outside the Try so the Catch can still close the reader. It stays Nothing if
        ' the failure happens before the file is opened.
        Dim stFich As StreamReader
        ' Each Lee2dxf call fills valor with the group code and tipo_dato with the value that
        ' follows it. A code of 0 followed by a name marks the start of a section or an entity.
        Dim valor As String, tipo_dato As String
        ' Scratch coordinates passed by reference to each entity reader. Nothing below reads them
        ' back.
        Dim coorx1 As Double, coory1 As Double, coorx2 As Double, coory2 As Double
        Dim nLinea As Integer
        ' Set to 1 when an entity reader has already consumed the pair that opens the next entity.
        ' The loop then reuses that pair instead of reading past it, which would skip an entity.
        Dim yaLeido As Integer

        Try
            'montamos la matriz de lineas simples
            MatrizLineaS = New DataTable
            MatrizTextoS = New DataTable
            matrizCentroides = New DataTable

            'añadimos las columnas de la MatrizLineaS
            MatrizLineaS.Columns.Add("PLANTA", GetType(Integer))
            MatrizLineaS.Columns.Add("TIPO", GetType(String))
            ' SHAPE holds whatever geometry object the line and polyline readers build, so it is
            ' typed as Object.
            MatrizLineaS.Columns.Add("SHAPE", GetType(Object))
            MatrizLineaS.Columns.Add("LAYER", GetType(String))

            'añadimos las columnas de la matriz de textos para las Etiquetas
            MatrizTextoS.Columns.Add("PLANTA", GetType(Integer))
            MatrizTextoS.Columns.Add("TIPO", GetType(String))
            MatrizTextoS.Columns.Add("X", GetType(Double))
            MatrizTextoS.Columns.Add("Y", GetType(Double))
            MatrizTextoS.Columns.Add("TEXTO", GetType(String))
            MatrizTextoS.Columns.Add("LAYER", GetType(String))

            'Añadimos la columnas para la matriz temporal de centroides
            matrizCentroides.Columns.Add("PLANTA", GetType(Integer))
            matrizCentroides.Columns.Add("X", GetType(Double))
            matrizCentroides.Columns.Add("Y", GetType(Double))
            ' USO is copied from the centroid text. SUPERFICIE is filled by the matching pass
            ' below, and LAYER is left empty in this method.
            matrizCentroides.Columns.Add("USO", GetType(String))
            matrizCentroides.Columns.Add("SUPERFICIE", GetType(Double))
            matrizCentroides.Columns.Add("LAYER", GetType(String))

            ' The info message is logged with Ruta before the file is opened, so it appears even
            ' if the open fails.
            GenLog(swLog, ListaDeErrores.ER_Informacion, "Comenzamos a procesar el fichero .DXF", Ruta)
            ' Code page 1252 is used so accented characters in text entities decode as the drawing
            ' wrote them.
            stFich = New StreamReader(Ruta & ".dxf", System.Text.Encoding.GetEncoding(1252))

            ' sName is prefixed to every topology and surface message, so each log line names its
            ' source drawing.
            Dim sName As String = FileName(Ruta)

            Dim poligono_abierto As Boolean = False
            Dim tipo_primitiva As String = ""
            ' Scans pairs until a SECTION is found whose name is ENTITIES. Any other pair or
            ' section is skipped.
            While Not (stFich.EndOfStream)
                ' A failed read ends the scan. The centroid pass still runs on whatever was
                ' collected.
                If Not Lee2dxf(stFich, nLinea, valor, tipo_dato) Then
                    Exit While
                End If
                If Val(Trim$(valor)) = 0 And tipo_dato = "SECTION" Then
                    If Not Lee2dxf(stFich, nLinea, valor, tipo_dato) Then
                        Exit While
                    End If
                    ' Only ENTITIES is parsed. A SECTION named anything else falls to the Else
                    ' branch and the outer loop continues.
                    If Val(Trim$(valor)) = 2 And tipo_dato = "ENTITIES" Then
                        yaLeido = 0
                        ' Reads entity after entity until ENDSEC. Each group-code 0 pair is sent
                        ' to the reader for its type, and unrecognised types are ignored until the
                        ' next code 0.
                        Do
                            If yaLeido = 0 Then
                                If Not Lee2dxf(stFich, nLinea, valor, tipo_dato) Then
                                    ' Exit While leaves both the Do and the outer While. This
                                    ' happens when the file ends without an ENDSEC.
                                    Exit While
                                End If
                            Else
                                yaLeido = 0
                            End If
                            ' Only group code 0 starts an entity. Other pairs reaching this point
                            ' belong to an entity with no reader and are skipped.
                            If Val(Trim$(valor)) = 0 Then
                                Select Case tipo_dato
                                    ' Handles both LINE and LWLINE with the same reader, which
                                    ' adds a row to MatrizLineaS. yaLeido stays 0, so the next
                                    ' pair is read fresh.
                                    Case "LINE", "LWLINE"   'Es una linea
                                        Linea(MatrizLineaS, stFich, nLinea, valor, tipo_dato, coorx1, coory1, coorx2, coory2)
                                    Case "POINT"   'Es un punto
                                        ' Points are read to move the stream past them but add no
                                        ' row to any table.
                                        modDXF.Punto(stFich, nLinea, valor, tipo_dato, coorx1, coory1, coorx2, coory2)
                                    Case "TEXT"   'Es un texto
                                        ' When the text reader reports a bad entity, the message
                                        ' points at the last stored text. The bad entity may
                                        ' itself have been stored, or it may come just after that
                                        ' text. That is why the message says "in or just after".
                                        If Not modDXF.texto(MatrizTextoS, stFich, nLinea, valor, tipo_dato, coorx1, coory1, coorx2, coory2) Then
                                            If MatrizTextoS.Rows.Count > 0 Then
                                                Dim ultTexto As DataRow = MatrizTextoS.Rows(MatrizTextoS.Rows.Count - 1)
                                                ' The DataRow column lookup ignores case, so "texto"
                                                ' reaches the TEXTO column.
                                                GenLog(swLog, ListaDeErrores.ER_Topologia, sName & "Texto erróneo en (o justo a continuación de) coordenadas " & ultTexto("X") & ", " & ultTexto("Y") & " " & ultTexto("texto"), "")
                                            Else
                                                GenLog(swLog, ListaDeErrores.ER_Topologia, sName & "Texto erróneo", "")
                                            End If
                                        End If
                                        ' The text reader stops after reading the next entity's
                                        ' opening pair, so it must not be read again. This is set
                                        ' whether or not the text was valid.
                                        yaLeido = 1
                                    Case "POLYLINE"   ' Es una polilinea
                                        ' Polilinea also receives tipo_primitiva. yaLeido is not
                                        ' set here, so this branch expects the reader to stop
                                        ' before the next entity's pair.
                                        Polilinea(MatrizLineaS, stFich, nLinea, valor, tipo_dato, coorx1, coory1, coorx2, coory2, tipo_primitiva)
                                    Case "LWPOLYLINE"   'Es una polilinea liviana
                                        LwPolilinea(MatrizLineaS, stFich, nLinea, valor, tipo_dato, coorx1, coory1, coorx2, coory2)
                                        ' Like TEXT, the lightweight polyline reader ends on the
                                        ' following entity's pair, so that pair is reused on the
                                        ' next pass.
                                        yaLeido = 1
                                    Case "ENDSEC"   'fin de seccion
                                        ' ENDSEC ends this section only. The Exit While below then
                                        ' stops the file scan.
                                        Exit Do
                                End Select
                            End If
                        Loop
                        ' Only the first ENTITIES section is parsed. Anything after it in the file
                        ' is never read.
                        Exit While
                    Else
                        If Val(Trim$(valor)) = 2 And tipo_dato <> "TABLES" Then
                            poligono_abierto = True
                        End If
                    End If
                Else
                    poligono_abierto = True
                End If
            End While

            ' The reader is closed before the centroid pass, which works only on the in-memory
            ' tables.
            stFich.Close()
            stFich.Dispose()

            'ahora buscamos los centroides para armar la matriz temporal de centroides
            Dim numPla As Integer
            Dim tipo As String
            Dim txt As String
            Dim X As Double, Y As Double
            ' Every text of type "AA" or "AU" becomes a centroid at the text's position, with the
            ' text itself as its use. SUPERFICIE stays DBNull until the matching pass.
            For Each row As DataRow In MatrizTextoS.Rows
                numPla = row.Item("PLANTA")
                tipo = row.Item("TIPO")
                txt = row.Item("TEXTO")
                X = CDbl(row.Item("X"))
                Y = CDbl(row.Item("Y"))

                If tipo = "AA" Or tipo = "AU" Then
                    'añadimos una fila más a la matriz
                    matrizCentroides.Rows.Add()
                    Dim numFila = matrizCentroides.Rows.Count - 1
                    matrizCentroides.Rows(numFila).Item("PLANTA") = numPla
                    matrizCentroides.Rows(numFila).Item("X") = X
                    matrizCentroides.Rows(numFila).Item("Y") = Y
                    matrizCentroides.Rows(numFila).Item("USO") = txt
                End If
            Next

            'Ordeno la matriz de texto por la Coordenada X
            MatrizTextoS = OrdenaDataTable(MatrizTextoS, "X")

            'ahora buscamos si tenemos textos asociados a los centroides que nos dan superficie
            For Each row As DataRow In matrizCentroides.Rows
                ' For each centroid, looks for an "AS" surface text on the same floor (PLANTA)
                ' within 0.05 in X. The text table has already been sorted by X, which lets the
                ' scan below stop at the first text past the window.
                Dim encontrada As Boolean = False
                Dim X1 As Double = CDbl(row.Item("x"))
                Dim Y1 As Double = CDbl(row.Item("y"))
                Dim num_planta As Integer = CInt(row.Item("PLANTA"))
                ' Starts as the string form of -0.000001. If no candidate text is found, this
                ' negative value survives and the centroid ends with SUPERFICIE = -0.000001.
                Dim Valor_superficie As String = CStr(-0.000001) 'Esta variable la vamos a usar para buscar una posible Superficie (puede estár separado del uso)
                ' Y of the last nearby surface text. When a nearby match is used, the centroid's Y
                ' is moved to it.
                Dim Y_T As Double 'Me va a servir a la hora de actualizar la Coordenada "Y" en el caso de que la superficie este dentro de un rango

                'Ahora buscamos desde la posición X que no se salga del rango de la tolerancia para buscar la superficie
                For Each fila As DataRow In MatrizTextoS.Rows
                    If fila.Item("X") >= (X1 - 0.05) Then 'Nos situamos en el primer punto de busqueda
                        Exit For
                    End If
                Next

                'Desplazamos el puntero hasta que nos salgamos del rango con el Punto X
                For Each fila2 As DataRow In MatrizTextoS.Rows
                    ' Stopping here is valid only because the rows are in ascending X. With
                    ' centroid X = 100.00, a text at X = 100.06 ends the scan.
                    If fila2.Item("X") > (X1 + 0.05) Then
                        'Me salgo del bucle, porque me he pasado del rango de la tolerancia
                        Exit For
                    End If
                    ' Texts left of the window are skipped one by one, since this loop always
                    ' starts from the first row.
                    If fila2.Item("X") < (X1 - 0.05) Then
                        Continue For
                    End If

                    tipo = CStr(fila2.Item("TIPO"))
                    ' Only surface texts on the centroid's own floor count. Same-position texts on
                    ' other floors are ignored.
                    If tipo = "AS" And fila2.Item("PLANTA") = num_planta Then   'cuando sea tipo superficie pasamos....
                        'pero filtramos también por la planta

                        If fila2.Item("Y") = Y1 Then   ' Hemos encontrado su superficie que esta en este caso en la misma linea que la Y.

                            ' An exact Y match takes priority and ends the scan, even if a nearby
                            ' candidate was already recorded.
                            txt = CStr(fila2.Item("TEXTO"))
                            If Not IsNumeric(txt) Then   'vemos si es numérica la superficie
                                'que sea numérica la superficie quiere decir que el usuario ha metido algo mal en la tabla de atributos....
                                GenLog(swLog, ListaDeErrores.ER_SuperficieRecinto, sName & "La superficie no es un valor numérico, vale: '" & txt & "'", Ruta)
                                ' A non-numeric surface is logged and stored as 0, so the centroid
                                ' still counts as having a surface.
                                row.Item("SUPERFICIE") = CDbl(0)
                            Else
                                'Si es numérica la superficie
                                row.Item("SUPERFICIE") = CDbl(Val(txt))
                            End If
                            ' Setting encontrada skips the nearby-text handling below.
                            encontrada = True
                            Exit For
                        Else
                            'Ahora buscamos la superficie justo ABAJO del centroide, dentro del rango de tolerancia
                            If fila2.Item("Y") <= CDbl(Y1 + 0.8) And fila2.Item("Y") >= (Y1 - 0.05) Then
                                ' The window accepts Y from Y1 - 0.05 to Y1 + 0.8. With Y1 =
                                ' 50.00, a text at 50.50 qualifies and one at 50.90 does not. When
                                ' several qualify, the last one in X order overwrites the earlier
                                ' ones.
                                Valor_superficie = CStr(fila2.Item("TEXTO"))
                                Y_T = CDbl(fila2.Item("Y"))
                            End If
                        End If
                    End If
                Next

                ' Runs when no exact-Y text was found. A nearby candidate, or the negative
                ' starting value, decides the outcome.
                If Not encontrada Then

                    ' Texts from the range branch are checked here as in the exact branch: a
                    ' non-numeric text is logged and taken as 0, and numeric ones are read with Val.
                    If Not IsNumeric(Valor_superficie) Then
                        ' The log quotes the raw candidate text before it is replaced by "0".
                        GenLog(swLog, ListaDeErrores.ER_SuperficieRecinto, sName & "La superficie no es un valor numérico, vale: '" & Valor_superficie & "'", Ruta)
                        Valor_superficie = "0"
                    End If
                    ' Val always reads a period as the decimal separator, so "12.5" gives 12.5.
                    ' Zero or more means a usable candidate was found. The negative starting value
                    ' can only reach the Else.
                    If Val(Valor_superficie) >= 0 Then
                        row.Item("SUPERFICIE") = CDbl(Val(Valor_superficie))
                        ' The centroid moves to the Y of the surface text it matched. When a
                        ' non-numeric text was replaced by "0", the centroid still takes that
                        ' text's Y.
                        row.Item("Y") = CDbl(Y_T)
                        encontrada = True
                    Else
                        ' Records -0.000001 as SUPERFICIE when no surface text qualified.
                        row.Item("SUPERFICIE") = -0.000001
                    End If
                End If

            Next

            ' Reached even when the scan stopped on a failed read, as long as no exception was
            ' thrown.
            rellenaRecordset = True
        Catch ex As Exception
            ' The reader may already be closed if the failure happened after parsing. In that case
            ' Close and Dispose are called on it a second time.
            If Not stFich Is Nothing Then
                stFich.Close()
                stFich.Dispose()

            End If
            rellenaRecordset = False
        End Try

    End Function

    ''' <summary>
    ''' Fills each error slot in listaErrores with a description and a severity level, and registers
    ''' the same pair in erroreshtml under the same index. Each slot is written on its own, so the
    ''' order of the blocks does not matter.
    ''' </summary>
    Public Function generaListaErrores() As Boolean

        ' Slot 0 is the only one at the information level. The severities used across the slots
        ' are information, fatal, grave, light (LEVE) and warning (AVISO).
        listaErrores(0).Descripcion = "Información"
        listaErrores(0).Nivel = LEVEL_ERROR.LEVEL_INFORMACION
        erroreshtml.setElemListaErrores(0, listaErrores(0).Descripcion, listaErrores(0).Nivel)

        ' Program errors and user cancellation (slots 2 and 3) are fatal, like the syntax and
        ' map-access failures that follow.
        listaErrores(2).Descripcion = "Error de programa"
        listaErrores(2).Nivel = LEVEL_ERROR.LEVEL_FATAL
        erroreshtml.setElemListaErrores(2, listaErrores(2).Descripcion, listaErrores(2).Nivel)

        listaErrores(3).Descripcion = "El usuario canceló"
        listaErrores(3).Nivel = LEVEL_ERROR.LEVEL_FATAL
        erroreshtml.setElemListaErrores(3, listaErrores(3).Descripcion, listaErrores(3).Nivel)

        listaErrores(1).Descripcion = "Error de sintaxis"
        listaErrores(1).Nivel = LEVEL_ERROR.LEVEL_FATAL
        erroreshtml.setElemListaErrores(1, listaErrores(1).Descripcion, listaErrores(1).Nivel)

        listaErrores(4).Descripcion = "Ya existe el municipio en SDE"
        listaErrores(4).Nivel = LEVEL_ERROR.LEVEL_FATAL
        erroreshtml.setElemListaErrores(4, listaErrores(4).Descripcion, listaErrores(4).Nivel)

        listaErrores(5).Descripcion = "Error de Lectura ó Escritura en SDE"
        listaErrores(5).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(5, listaErrores(5).Descripcion, listaErrores(5).Nivel)

        listaErrores(6).Descripcion = "No tiene AREAT o no esta bloqueada en SDE"
        listaErrores(6).Nivel = LEVEL_ERROR.LEVEL_FATAL
        erroreshtml.setElemListaErrores(6, listaErrores(6).Descripcion, listaErrores(6).Nivel)

        listaErrores(7).Descripcion = "No Existe el Mapa"
        listaErrores(7).Nivel = LEVEL_ERROR.LEVEL_FATAL
        erroreshtml.setElemListaErrores(7, listaErrores(7).Descripcion, listaErrores(7).Nivel)

        ' Slots 15, 34 and 35 cover problems opening or reading the input files and are graded
        ' grave, not fatal.
        listaErrores(15).Descripcion = "Error en apertura de fichero"
        listaErrores(15).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(15, listaErrores(15).Descripcion, listaErrores(15).Nivel)

        listaErrores(34).Descripcion = "Falta uno de los ficheros DXF o ASC"
        listaErrores(34).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(34, listaErrores(34).Descripcion, listaErrores(34).Nivel)

        listaErrores(35).Descripcion = "Fin de fichero prematuro"
        listaErrores(35).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(35, listaErrores(35).Descripcion, listaErrores(35).Nivel)

        ' A centroid with no surface is only a light error, while a missing use (slot 17) or a
        ' missing centroid (slot 18) is grave.
        listaErrores(16).Descripcion = "Centroide no tiene atributo de superficie"
        listaErrores(16).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(16, listaErrores(16).Descripcion, listaErrores(16).Nivel)

        listaErrores(17).Descripcion = "Centroide no tiene atributo de uso"
        listaErrores(17).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(17, listaErrores(17).Descripcion, listaErrores(17).Nivel)

        listaErrores(18).Descripcion = "Centroide no encontrado"
        listaErrores(18).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(18, listaErrores(18).Descripcion, listaErrores(18).Nivel)

        listaErrores(22).Descripcion = "No se encuentra la PUERTA ni en centroides (V.A) ni como texto libre"
        listaErrores(22).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(22, listaErrores(22).Descripcion, listaErrores(22).Nivel)

        listaErrores(23).Descripcion = "El código de local, si se pone debe ser un número"
        listaErrores(23).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(23, listaErrores(23).Descripcion, listaErrores(23).Nivel)

        listaErrores(19).Descripcion = "Linea perimetral no existe"
        listaErrores(19).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(19, listaErrores(19).Descripcion, listaErrores(19).Nivel)

        listaErrores(20).Descripcion = "Primitiva no reconocida"
        listaErrores(20).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(20, listaErrores(20).Descripcion, listaErrores(20).Nivel)

        listaErrores(27).Descripcion = "Flecha de vivienda no existe"
        listaErrores(27).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(27, listaErrores(27).Descripcion, listaErrores(27).Nivel)

        listaErrores(21).Descripcion = "La capa no existe"
        listaErrores(21).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(21, listaErrores(21).Descripcion, listaErrores(21).Nivel)

        listaErrores(24).Descripcion = "Numero de usos no concuerda"
        listaErrores(24).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(24, listaErrores(24).Descripcion, listaErrores(24).Nivel)

        listaErrores(25).Descripcion = "Uso incorrecto"
        listaErrores(25).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(25, listaErrores(25).Descripcion, listaErrores(25).Nivel)

        listaErrores(29).Descripcion = "Superficie construida no concuerda"
        listaErrores(29).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(29, listaErrores(29).Descripcion, listaErrores(29).Nivel)

        listaErrores(32).Descripcion = "Incorrecta estrucura de directorios"
        listaErrores(32).Nivel = LEVEL_ERROR.LEVEL_AVISO
        erroreshtml.setElemListaErrores(32, listaErrores(32).Descripcion, listaErrores(32).Nivel)

        listaErrores(31).Descripcion = "Recinto encontrado no tiene centroide"
        listaErrores(31).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(31, listaErrores(31).Descripcion, listaErrores(31).Nivel)

        listaErrores(30).Descripcion = "No existe un recinto para el centroide"
        listaErrores(30).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(30, listaErrores(30).Descripcion, listaErrores(30).Nivel)

        listaErrores(26).Descripcion = "Superf. calculada <> superf. centroide"
        listaErrores(26).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(26, listaErrores(26).Descripcion, listaErrores(26).Nivel)

        listaErrores(33).Descripcion = "Hay tramos abiertos"
        listaErrores(33).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(33, listaErrores(33).Descripcion, listaErrores(33).Nivel)

        listaErrores(10).Descripcion = "Datos identificativos incorrectos en .ASC"
        listaErrores(10).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(10, listaErrores(10).Descripcion, listaErrores(10).Nivel)

        listaErrores(12).Descripcion = "Datos alfanuméricos incorrectos en .ASC"
        listaErrores(12).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(12, listaErrores(12).Descripcion, listaErrores(12).Nivel)

        listaErrores(13).Descripcion = "Faltan datos de expediente en .ASC"
        listaErrores(13).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(13, listaErrores(13).Descripcion, listaErrores(13).Nivel)

        listaErrores(11).Descripcion = "Datos numéricos incorrectos en .ASC"
        listaErrores(11).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(11, listaErrores(11).Descripcion, listaErrores(11).Nivel)

        listaErrores(28).Descripcion = "Error en el número de plantas"
        listaErrores(28).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(28, listaErrores(28).Descripcion, listaErrores(28).Nivel)

        listaErrores(14).Descripcion = "Código volumen incorrecto en planta general"
        listaErrores(14).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(14, listaErrores(14).Descripcion, listaErrores(14).Nivel)

        listaErrores(9).Descripcion = "Error de coordenadas en DXF"
        listaErrores(9).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(9, listaErrores(9).Descripcion, listaErrores(9).Nivel)

        listaErrores(8).Descripcion = "DXF no georreferenciado"
        listaErrores(8).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(8, listaErrores(8).Descripcion, listaErrores(8).Nivel)

        listaErrores(36).Descripcion = "Recintos de los DXF se superponen"
        listaErrores(36).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(36, listaErrores(36).Descripcion, listaErrores(36).Nivel)

        listaErrores(37).Descripcion = "Ficheros demasiado grandes"
        listaErrores(37).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(37, listaErrores(37).Descripcion, listaErrores(37).Nivel)

        listaErrores(38).Descripcion = "Superficies construidas sin Foto"
        listaErrores(38).Nivel = LEVEL_ERROR.LEVEL_AVISO
        erroreshtml.setElemListaErrores(38, listaErrores(38).Descripcion, listaErrores(38).Nivel)

        listaErrores(39).Descripcion = "Error al crear el ASC"
        listaErrores(39).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(39, listaErrores(39).Descripcion, listaErrores(39).Nivel)

        listaErrores(40).Descripcion = "Error al marcar el FXCC en SIGECA"
        listaErrores(40).Nivel = LEVEL_ERROR.LEVEL_AVISO
        erroreshtml.setElemListaErrores(40, listaErrores(40).Descripcion, listaErrores(40).Nivel)

        ' From slot 41 on, the level is set before the description. Both are written before the
        ' erroreshtml call, so it receives the same values either way.
        listaErrores(41).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        listaErrores(41).Descripcion = "Diferencias entre Superficies construidas declarada y calculada"
        erroreshtml.setElemListaErrores(41, listaErrores(41).Descripcion, listaErrores(41).Nivel)

        listaErrores(42).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        listaErrores(42).Descripcion = "Uso de COMUN, ACCES o ESC es un identificativo de la puesta de vivienda"
        erroreshtml.setElemListaErrores(42, listaErrores(42).Descripcion, listaErrores(42).Nivel)

        listaErrores(43).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        listaErrores(43).Descripcion = "El Número de expediente no es válido"
        erroreshtml.setElemListaErrores(43, listaErrores(43).Descripcion, listaErrores(43).Nivel)

        listaErrores(44).Nivel = LEVEL_ERROR.LEVEL_AVISO
        listaErrores(44).Descripcion = "Posible superposición"
        erroreshtml.setElemListaErrores(44, listaErrores(44).Descripcion, listaErrores(44).Nivel)

        listaErrores(45).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        listaErrores(45).Descripcion = "Hay pasillos o estrangulamientos"
        erroreshtml.setElemListaErrores(45, listaErrores(45).Descripcion, listaErrores(45).Nivel)

        listaErrores(46).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        listaErrores(46).Descripcion = "Falta ASC"
        erroreshtml.setElemListaErrores(46, listaErrores(46).Descripcion, listaErrores(46).Nivel)

        listaErrores(47).Nivel = LEVEL_ERROR.LEVEL_AVISO
        listaErrores(47).Descripcion = "Varios recintos separados"
        erroreshtml.setElemListaErrores(47, listaErrores(47).Descripcion, listaErrores(47).Nivel)

        listaErrores(48).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        listaErrores(48).Descripcion = "Codigos de Linea no válidos"
        erroreshtml.setElemListaErrores(48, listaErrores(48).Descripcion, listaErrores(48).Nivel)

        listaErrores(49).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        listaErrores(49).Descripcion = "Subparcelas fuera del recinto"
        erroreshtml.setElemListaErrores(49, listaErrores(49).Descripcion, listaErrores(49).Nivel)

        ' The NUM_MAX_ERRORES slot is filled by name rather than by a literal index, alongside the
        ' numbered slots around it.
        listaErrores(NUM_MAX_ERRORES).Nivel = LEVEL_ERROR.LEVEL_AVISO
        listaErrores(NUM_MAX_ERRORES).Descripcion = "Directorio vacío"
        erroreshtml.setElemListaErrores(NUM_MAX_ERRORES, listaErrores(NUM_MAX_ERRORES).Descripcion, listaErrores(NUM_MAX_ERRORES).Nivel)

        listaErrores(51).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        listaErrores(51).Descripcion = "EL directorio trae fotos no conformes a norma"
        erroreshtml.setElemListaErrores(51, listaErrores(51).Descripcion, listaErrores(51).Nivel)

        listaErrores(52).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        listaErrores(52).Descripcion = "No se encuentran datos de los FXCC en Oracle"
        erroreshtml.setElemListaErrores(52, listaErrores(52).Descripcion, listaErrores(52).Nivel)

        listaErrores(53).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        listaErrores(53).Descripcion = "No se ha podido descargar el FXCC de la SEDE"
        erroreshtml.setElemListaErrores(53, listaErrores(53).Descripcion, listaErrores(53).Nivel)

        ' Slot 54 covers surface differences between the ASC and DXF data beyond the tolerance,
        ' and is only a warning.
        listaErrores(54).Nivel = LEVEL_ERROR.LEVEL_AVISO
        listaErrores(54).Descripcion = "La diferencia de superficie del ASC y el DXF supera la tolerancia"
        erroreshtml.setElemListaErrores(54, listaErrores(54).Descripcion, listaErrores(54).Nivel)

        ' Slot 55 is the last one filled here. It flags photos without an EXIF header or GPS data
        ' as a warning.
        listaErrores(55).Nivel = LEVEL_ERROR.LEVEL_AVISO
        listaErrores(55).Descripcion = "El FXCC trae fotos sin cabecera EXIF o sin datos GPS"
        erroreshtml.setElemListaErrores(55, listaErrores(55).Descripcion, listaErrores(55).Nivel)
    End Function

End Class
