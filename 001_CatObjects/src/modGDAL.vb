' Loads vector files through the GDAL/OGR bindings and turns their features into DataTables and
' map layers. conectaFicheroGDAL reads a file from disk into four shared tables, one each for
' polygons, lines, points and texts, and conectaLayerGDAL wraps those tables in MapLayer objects.
' conectaFicheroGML reads a byte buffer through GDAL's in-memory file system into one table per
' layer, and ConectaLayersGML styles those tables as layers. For both paths, ReportLayer and
' ReportFeature walk the features and dispatch on geometry name to the GDAL_* handlers, which
' build Polygon, Line and Point shapes, copy attributes through procesaCamposALFA and widen a
' running extent. When GDAL gives no EPSG code, getProyeccionGML scans GML text for srsName
' attributes instead.
Imports System.IO

Public Module modGDAL

  ''' <summary>
  ''' Fills the four ByRef tables from every layer of the file and grows extension to cover all
  ''' features read. Returns False on any failure; errors are reported through ShowError rather than
  ''' thrown.
  ''' </summary>
  Public Function conectaFicheroGDAL(ByVal pathFile As String, ByRef dtPoligonos As DataTable, ByRef dtLineas As DataTable, ByRef dtPuntos As DataTable, ByRef dtTextos As DataTable, ByRef extension As Rectangle, ByRef Proyeccion As String, Optional soloExtension As Boolean = False, Optional conTimeOut As Boolean = False, Optional ByVal xsd As String = "", Optional ByRef Motivo As String = "") As Boolean
    Dim ogrDataSource As OSGeo.OGR.DataSource = Nothing
    Try
      dtPoligonos = New DataTable()
      dtLineas = New DataTable()
      dtPuntos = New DataTable()
      dtTextos = New DataTable()
      ' All outputs are replaced with new objects first, so nothing the caller passed in survives,
      ' even on failure.
      extension = New Rectangle()

      ShowDebug("GDAL.GdalConfiguration.ConfigureOgr()")
      ' OGR must be configured before GetDriverByName can find any driver, so this call has to
      ' come first.
      GDAL.GdalConfiguration.ConfigureOgr()

      ' The upper-cased file extension is used directly as the OGR driver name, so a file with
      ' extension gml asks for driver "GML".
      Dim extensionFichero As String = UCase(GetExtension(pathFile))
      Dim ogrDriver As OSGeo.OGR.Driver = OSGeo.OGR.Ogr.GetDriverByName(extensionFichero)
      ' The second argument 0 opens the data source read-only.
      ogrDataSource = ogrDriver.Open(pathFile, 0)
      If ogrDataSource Is Nothing Then Throw New Exception("No se pudo abrir un driver GDAL a " & pathFile)

      'Recorremos todas las layers(tables) del fichero
      Dim numLayer As Integer = ogrDataSource.GetLayerCount()
      For i As Integer = 0 To numLayer - 1
        Dim thisLayer As OSGeo.OGR.Layer = ogrDataSource.GetLayerByIndex(i)
        Dim fieldDef As OSGeo.OGR.FeatureDefn = thisLayer.GetLayerDefn()
        Dim numField As Integer = fieldDef.GetFieldCount()

        'Recorremos todos los campos de la Layer(Feature)-> obtenemos todas las columnas de los datos geograficos 
        For ii As Integer = 0 To numField - 1
          Dim fd As OSGeo.OGR.FieldDefn = fieldDef.GetFieldDefn(ii)

          ' Every attribute column is typed String whatever the OGR field type is;
          ' procesaCamposALFA writes text or numbers into it.
          Dim dataType As Type = Type.GetType("System.String")
          Dim nameField As String = fd.GetNameRef()
          ' The two INSPIRE identifier fields are renamed here, and procesaCamposALFA applies the
          ' same renaming, so the row lookups find these columns.
          Select Case nameField.ToLower
            Case "inspireid_namespace" : nameField = "NAMESPACE"
            Case "inspireid_localid" : nameField = "LOCALID"
          End Select
          ' Each of the four tables receives the union of the field names of all layers, so a
          ' feature's row can have empty columns that belong to other layers.
          If Not dtPoligonos.Columns.Contains(nameField) Then dtPoligonos.Columns.Add(nameField, dataType)
          If Not dtLineas.Columns.Contains(nameField) Then dtLineas.Columns.Add(nameField, dataType)
          If Not dtPuntos.Columns.Contains(nameField) Then dtPuntos.Columns.Add(nameField, dataType)
          If Not dtTextos.Columns.Contains(nameField) Then dtTextos.Columns.Add(nameField, dataType)
        Next

        ' The fixed columns are added only while reading the first layer. With zero layers the
        ' tables get no SHAPE column at all.
        If i = 0 Then                                                         'para no añadirle las 3 columnas a las 4 tablas para cada layer
          'Columnas fijas: STYPE: estilo y SHAPE: la geometria y LAYER_GML que es la capa de donde viene el feature
          dtPoligonos.Columns.Add("STYLE", Type.GetType("System.String"))
          dtPoligonos.Columns.Add("SHAPE", Type.GetType("System.Object"))
          dtPoligonos.Columns.Add("LAYER_GML", Type.GetType("System.String"))

          dtLineas.Columns.Add("STYLE", Type.GetType("System.String"))
          dtLineas.Columns.Add("SHAPE", Type.GetType("System.Object"))
          dtLineas.Columns.Add("LAYER_GML", Type.GetType("System.String"))

          dtPuntos.Columns.Add("STYLE", Type.GetType("System.String"))
          dtPuntos.Columns.Add("SHAPE", Type.GetType("System.Object"))
          dtPuntos.Columns.Add("LAYER_GML", Type.GetType("System.String"))

          dtTextos.Columns.Add("STYLE", Type.GetType("System.String"))
          dtTextos.Columns.Add("SHAPE", Type.GetType("System.Object"))
          dtTextos.Columns.Add("LAYER_GML", Type.GetType("System.String"))
        End If

        'Recorremos todos los "Features"(features que obtiene datos)
        If Not ReportLayer(thisLayer, dtPoligonos, dtLineas, dtPuntos, dtTextos, extension, soloExtension, conTimeOut) Then ogrDataSource.Dispose() : Return False
      Next

      ' The data source is released before the text scan below, which reopens the file as a plain
      ' stream. The projection is only looked for in GML files; for other formats Proyeccion keeps
      ' whatever value the caller passed in.
      ogrDataSource.Dispose()

      'Solo leemos una proyeccion de los GML pues es dificil de leer de otra manera
      If UCase(GetExtension(pathFile)) = "GML" Then Proyeccion = getProyeccionGML(pathFile, Motivo)

      Return True

    Catch ex As Exception
      If ogrDataSource IsNot Nothing Then ogrDataSource.Dispose()
      ShowError("conectaFicheroGDAL", ex, True)
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Reads the whole file into memory and passes it to the byte overload, along with the file's
  ''' extension as the driver name.
  ''' </summary>
  Public Function ConectaLayersGML(NombreFicheroGML As String) As List(Of MapLayer)
    Try
      'Leemos todos los bytes:
      Dim fileStream As FileStream = New FileStream(NombreFicheroGML, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
      ' The buffer is sized to the whole file length. The stream is opened with
      ' FileShare.ReadWrite, so a file another process still holds open for writing can be read.
      Dim bytes() As Byte = New Byte(fileStream.Length - 1) {}
      fileStream.Read(bytes, 0, fileStream.Length)
      fileStream.Close()
      fileStream.Dispose()

      ' The byte overload catches its own errors and returns an empty list on failure.
      Return ConectaLayersGML(bytes, GetExtension(NombreFicheroGML))
    Catch ex As Exception
      ShowError("ConectaLayersGML(Nombrefichero)", ex, False)
    End Try
  End Function


  ''' <summary>
  ''' Builds one styled MapLayer for each table conectaFicheroGML returns. Layers named
  ''' CadastralZoning are kept in a separate list and appended after the rest, so they come last in
  ''' the result.
  ''' </summary>
  Public Function ConectaLayersGML(FicheroGML() As Byte, Extension As String) As List(Of MapLayer)
    Try
      Dim resultado As New List(Of MapLayer)
      Dim resultadoOculto As New List(Of MapLayer)

      Dim ProyeccionDelGML As String = ""

      'Bucle que lee todas las layers que tiene dentro:
      Dim EPSG As Proyeccion = Nothing
      ' For Each evaluates conectaFicheroGML once, before the first pass of the loop.
      ' ProyeccionDelGML is therefore already final when the first layer is handled. If that call
      ' fails and returns Nothing, the loop throws, and the Catch returns an empty list.
      For Each layer As DataTable In conectaFicheroGML(FicheroGML, Extension, ProyeccionDelGML)

        'La proyección del GML tiene prioridad, siempre que se haya podido leer, 
        'y si no leer la de la zona que tenemos al principio en OperacionesMap
        If Trim(ProyeccionDelGML) <> "" Then
          ' The projection object is built once, from the first non-blank code, and shared by
          ' every layer. CInt throws on a non-numeric code, which ends in the Catch with an empty
          ' list.
          If EPSG Is Nothing Then EPSG = ProjLib.DameObjetoProyeccion(CInt(ProyeccionDelGML), True)
        End If

        Dim MemLayer As MapLayer = New MemoryLayer(layer.TableName, layer, EPSG)

        'Catastral Zoning lo ponemos invertido (no visible y encima rojo) y el Parcel lo tapará con la transparencia
        If layer.TableName = "CadastralZoning" Then
          ' Only polygon layers get fill and outline symbol values; the Style and colour numbers
          ' are passed to the map symbol exactly as written.
          If MemLayer.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then                      'Solo los polígonos tienen simbolo
            MemLayer.Symbol.Style = 8
            MemLayer.Symbol.OutlineColor = 255
            MemLayer.Symbol.Color = 16711680
            MemLayer.Symbol.Size = 1
          End If
          ' Zoning layers skip the line and point symbols below; they are only collected for the
          ' end of the list.
          resultadoOculto.Add(MemLayer)
        Else
          'Simbolizamos las layers
          If MemLayer.ShapeType = ShapeTypeConstants.moShapeTypePolygon Then                      'Solo los polígonos tienen simbolo
            MemLayer.Symbol.Style = 8
            MemLayer.Symbol.OutlineColor = 4210752
            MemLayer.Symbol.Color = 65535
            MemLayer.Symbol.Size = 1
          ElseIf MemLayer.ShapeType = ShapeTypeConstants.moShapeTypeLine Then
            MemLayer.Symbol.Style = 0
            MemLayer.Symbol.Color = 4210752
            MemLayer.Symbol.Size = 1
          Else                                                                       'Puntos
            MemLayer.Symbol.Style = 3
            MemLayer.Symbol.Color = 4210752
            MemLayer.Symbol.Size = 3
          End If
          resultado.Add(MemLayer)
        End If

      Next

      ' The case of exactly one visible layer and one zoning layer is handled on its own. When the
      ' visible layer is CadastralParcel, the zoning layer is set to Invisible.
      If resultado.Count = 1 And resultadoOculto.Count = 1 Then      'Si es de catastro dejamos oculta la parcela
        If resultado(0).Name = "CadastralParcel" Then resultadoOculto(0).Visible = EstadosVisibilidad.Invisible
      End If

      ' Appending the zoning layers after the others fixes their position at the end of the
      ' returned list.
      resultado.AddRange(resultadoOculto)                            'Muestra el zoning el último

      Return resultado
    Catch ex As Exception
      ShowError("ConectaLayersGML", ex, False)
      Return New List(Of MapLayer)
    End Try

  End Function


  ''' <summary>
  ''' Está sobrecargada en MEMORY STREAN
  ''' Conecta el fichero existente en el path especificado y devuelve cargadas en los data tables las diferentes geometrías
  ''' </summary>
  ''' <param name="FicheroGML">Stream del GML(se le puede pasar un array de Byte con (New MemoryStream(FicheroGML)</param>
  ''' <returns>Si todo va bien, carga dichos dt: Polígonos.line, puntos y points </returns>
  ''' <remarks></remarks>
  Public Function conectaFicheroGML(ByVal FicheroGML() As Byte, Extension As String, ByRef Proyeccion As String) As List(Of DataTable)
    ' Returns one table per layer of the buffer and sets Proyeccion to the first EPSG code found,
    ' or "" if none. Returns Nothing on any error.
    Try
      Proyeccion = ""
      'Inicializamos la configuración con Ogr y el extensions:
      ShowDebug("GDAL.GdalConfiguration.ConfigureOgr()")
      ' Configuring OGR here as well lets this function run without a prior call to
      ' conectaFicheroGDAL.
      GDAL.GdalConfiguration.ConfigureOgr()

      Dim ogrDriver As OSGeo.OGR.Driver = OSGeo.OGR.Ogr.GetDriverByName(Extension)
      ' The virtual file name is built from date and time parts with no padding, so 5 March at
      ' 9:07:02 gives day 5, month 3, then the year, 9, 7 and 2 run together.
      Dim fecha As String = Day(Date.Now) & Month(Date.Now) & Year(Date.Now) & Hour(Date.Now) & Minute(Date.Now) & Second(Date.Now)
      Dim ficheroLocal As String = "/vsimem/imagen" & fecha & "." & Extension
      ' The buffer is registered as a file under GDAL's /vsimem in-memory file system, so the
      ' driver can open it like a path. Unlink at the end removes it.
      OSGeo.GDAL.Gdal.FileFromMemBuffer(ficheroLocal, FicheroGML)
      ' The second argument 0 opens the in-memory data source read-only.
      Dim ogrDataSource As OSGeo.OGR.DataSource = ogrDriver.Open(ficheroLocal, 0)
      If ogrDataSource Is Nothing Then Throw New Exception("No se pudo abrir un driver GDAL")

      'Recorremos todas las layers(tables) del fichero
      Dim PoligonosResult As New List(Of DataTable)
      'No lo leo si han venido en el constructor, es decir no sobreescribo el valor, solo leo si está vacio

      Dim numLayer As Integer = ogrDataSource.GetLayerCount()
      ' Each layer gets a table of its own. The projection comes first from the layer's spatial
      ' reference, and is then filled in from features only while it is still "".
      For i As Integer = 0 To numLayer - 1
        Dim thisLayer As OSGeo.OGR.Layer = ogrDataSource.GetLayerByIndex(i)
        Dim refSys As OSGeo.OSR.SpatialReference = thisLayer.GetSpatialRef           'Referencia espacial
        If refSys IsNot Nothing Then
          If Proyeccion = "" Then
            ' Takes the code from the AUTHORITY node of the layer's spatial reference. A code of
            ' "0" is treated as no code.
            Proyeccion = refSys.GetAttrValue("AUTHORITY", 1)                   'Coge el 1 de AUTHORITY["EPSG","2062"]
            If Proyeccion = "0" Then Proyeccion = ""
          End If
        End If

        'La presentamos extendida porque hay múltiples geometrias en la misma tabla
        Dim nuevoDtgeo As DataTable = Nothing
        ' A new table per layer means that all geometry kinds of one layer share a single table.
        nuevoDtgeo = New DataTable()
        nuevoDtgeo.TableName = thisLayer.GetName()

        'Por ahora los asociamos a un rectangulo, esto habria que cambiarlo
        Dim extensionTodaFicha As New Rectangle

        Dim layerName As String = nuevoDtgeo.TableName
        'Rellenamos todos los nombres de campos dinámicos de la geometría
        Dim fieldDef As OSGeo.OGR.FeatureDefn = thisLayer.GetLayerDefn()
        Dim numField As Integer = fieldDef.GetFieldCount()

        ' Unlike the shared tables of conectaFicheroGDAL, each table here holds only its own
        ' layer's fields, with the same INSPIRE renaming.
        For ii As Integer = 0 To numField - 1
          Dim fd As OSGeo.OGR.FieldDefn = fieldDef.GetFieldDefn(ii)
          Dim dataType As Type = Type.GetType("System.String")
          Dim nameField As String = fd.GetNameRef
          Select Case nameField.ToLower
            Case "inspireid_namespace" : nameField = "NAMESPACE"
            Case "inspireid_localid" : nameField = "LOCALID"
          End Select
          nuevoDtgeo.Columns.Add(nameField, dataType)

        Next

        'Columnas fijas: STYPE: estilo y SHAPE: la geometria y LAYER_GML que es la capa de donde viene el feature(le añadidas)
        nuevoDtgeo.Columns.Add("STYLE", Type.GetType("System.String"))
        ' SHAPE is typed Object because it holds Polygon, Line or Point instances.
        nuevoDtgeo.Columns.Add("SHAPE", Type.GetType("System.Object"))
        nuevoDtgeo.Columns.Add("LAYER_GML", Type.GetType("System.String"))

        Dim Feature As OSGeo.OGR.Feature                         'Leemos todos los "Features"
        Dim NumOK As Integer = 0
        Dim NumErrores As Integer = 0
        ' The loop ends only when GetNextFeature returns Nothing. A feature that throws is counted
        ' as an error and reading carries on with the next one.
        While True
          Try
            Feature = thisLayer.GetNextFeature()
            If Feature Is Nothing Then Exit While
            Dim strProyeccion As String = ""
            ' The same table is passed as the polygon, line, point and text table, so every
            ' geometry kind lands in this layer's table.
            ReportFeature(Feature, fieldDef, nuevoDtgeo, nuevoDtgeo, nuevoDtgeo, nuevoDtgeo, layerName, extensionTodaFicha, strProyeccion)
            Feature.Dispose()
            ' A code read from a feature geometry fills Proyeccion only if neither the layer nor
            ' an earlier feature gave one.
            If strProyeccion <> "" Then
              If Proyeccion = "" Then Proyeccion = strProyeccion
            End If
            NumOK += 1
          Catch
            NumErrores += 1
          End Try
        End While
        ' Failed features are reported once per layer with their count; they are not added to the
        ' table.
        If NumErrores > 0 Then ShowError("En la layer " & layerName & " hay " & NumErrores & " geometrías erróneas que no se han leido", Nothing, False)
        PoligonosResult.Add(nuevoDtgeo)

      Next

      ogrDataSource.Dispose()
      OSGeo.GDAL.Gdal.Unlink(ficheroLocal)

      '¿Tenemos proyección del GML en XML?
      If UCase(Extension) = "GML" And Proyeccion = "" Then
        ' When GDAL found no code in a GML buffer, the raw bytes are scanned as text for srsName
        ' attributes. Any mismatch or failure message is only shown, not thrown.
        Dim motivo As String = ""
        Dim streamDesdeFicheroGML As New MemoryStream(FicheroGML)
        Proyeccion = getProyeccionGML(streamDesdeFicheroGML, motivo)
        If motivo <> "" Then ShowError("conectaFicheroGML", New Exception(motivo), False)
      End If

      Return PoligonosResult

    Catch ex As Exception
      ShowError("conectaFicheroGML", ex, True)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Funcion que cuando no hay proyeccion en el gml busca el srsName= a ver si conseguimos
  ''' leerla con los datos que nos han dado y encontramos un mismo EPSG en el GMl
  ''' </summary>
  ''' <param name="pathFile"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function getProyeccionGML(pathFile As String, ByRef Motivo As String) As String
    ' Opens the file at pathFile and scans it; on an error the message is put in Motivo.
    Try
      Dim stream = New FileStream(pathFile, FileMode.Open, FileAccess.Read)
      Return getProyeccionGML(stream, Motivo)
    Catch ex As Exception
      ShowError("getProyeccionGML", ex, False)
      Motivo = ex.Message
    End Try
  End Function

  ''' <summary>
  ''' Scans the text line by line, upper-casing each line, and collects the EPSG code found after
  ''' each srsName. Returns the first code, or "" with a reason in Motivo when none is found. When
  ''' the collected codes differ, the first one is still returned and Motivo lists them.
  ''' </summary>
  Private Function getProyeccionGML(Stream As Stream, ByRef Motivo As String) As String

    Try
      Motivo = ""
      ' The reader is closed at the end of the scan, which also closes the underlying stream.
      Dim sr As StreamReader = New StreamReader(Stream)              ' Open the stream and read it back.
      Dim linea As String = sr.ReadLine()
      Dim arrayEPSG As New List(Of String)

      'Leemos todas las líneas hasta encontrar una cadena. Se podría leer directamente pero el str reader no tiene
      'la propiedad lenght y para saber cuantas líneas tiene hay que hacer un bucle igualmente
      Dim linea1 As Integer = -1
      Dim linea2 As Integer = -1
      Dim EPSG As String = ""
      Dim Original As String
      While Not linea Is Nothing
        linea = linea.ToUpper
        Original = linea

        ' Comparing the first and last match tells a line with one srsName from a line with
        ' several.
        linea1 = linea.IndexOf("SRSNAME")
        linea2 = linea.LastIndexOf("SRSNAME")
        If linea1 >= 0 Then
          ' With one srsName on the line, the first EPSG marker anywhere on the line is taken.
          If linea1 = linea2 Then                                                  '1 ocurrencia del srsName (dentro encontramos el EPSG)
            EPSG = getEPSG(linea)
            If Not String.IsNullOrEmpty(EPSG) Then arrayEPSG.Add(EPSG)
          Else                                                                     '2 o más ocurrencias
            ' Each pass takes the first EPSG marker in the remaining text, then cuts that text
            ' past the next SRSNAME. The same code can therefore be collected more than once;
            ' equal codes do no harm below.
            Do While linea1 <> -1
              EPSG = getEPSG(Original)
              If Not String.IsNullOrEmpty(EPSG) Then arrayEPSG.Add(EPSG)
              linea1 = Original.IndexOf("SRSNAME")
              ' IndexOf is zero-based and Mid is one-based. Starting at linea1 + 8 begins the text
              ' just after the seven letters of SRSNAME: a match at index 10 keeps the text from
              ' character 18 on.
              Original = Mid(Original, linea1 + 8)
            Loop
          End If
        End If
        linea = sr.ReadLine()                                                      'Avanza a la nueva posicion
      End While

      sr.Close()
      sr.Dispose()

      ' Zero codes gives "" with a reason, and exactly one code is returned as it is.
      If arrayEPSG.Count = 0 Then
        Motivo = "No se han encontrado EPSG válidos"
        Return ""
      ElseIf arrayEPSG.Count = 1 Then
        Motivo = ""
        Return arrayEPSG(0)
      Else                                                                         'Si hay más de uno y son iguales cogemos ese sino da error
        Dim avisos As String = ""
        Dim EPSGUnico As String = ""
        ' The first code collected is the one returned. Later codes that differ from it only go
        ' into the warning.
        EPSGUnico = arrayEPSG(0)
        For Each EPSGBis As String In arrayEPSG
          ' With codes 25830, 25830 and 25829 collected, only 25829 is added here. The message
          ' then starts with 25830, followed by 25829.
          If EPSGUnico <> EPSGBis Then avisos = avisos.Trim & EPSGBis & ", "
        Next
        If avisos <> "" Then
          avisos = EPSGUnico & ", " & avisos
          ' Drops the last character, the space after the final separator.
          avisos = avisos.Substring(0, avisos.Length - 1)
          Motivo = "Se han encontrado distintos EPSG en el GML:  " & avisos
        End If
        Return EPSGUnico
      End If

    Catch ex As Exception
      Motivo = "No se ha podido encontrar el EPSG en el GML"
      Return ""
    End Try

  End Function

  ''' <summary>
  ''' Mira en que posicion esta y devuelve el codigo EPSG
  ''' </summary>
  ''' <param name="buffer"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function getEPSG(buffer As String) As String
    ' Returns the digits after an "EPSG/" or "EPSG:" marker in buffer. If neither marker is found,
    ' the function falls through and returns Nothing.
    Try
      ' The search is case-sensitive. Callers pass upper-cased text, so lower-case markers in the
      ' file are still found.
      Dim pos As Integer = InStr(buffer, "EPSG/", General.CompareMethod.Binary)
      If pos <> 0 Then
        getEPSG = Mid(buffer, pos + 5, 10)
        getEPSG = GetFirstWord(getEPSG, """", True)
        GetFirstWord(getEPSG, "/", True)                        'Para el caso que haya ya leido el epsg y venga algo del tipo 23029"/>
        Exit Function
      End If

      ' This branch is reached only when no "EPSG/" marker exists.
      pos = InStr(buffer, "EPSG:", General.CompareMethod.Binary)
      If pos <> 0 Then
        getEPSG = Mid(buffer, pos + 5, 5)
        getEPSG = GetFirstWord(getEPSG, """", True)
        ' In the URN form EPSG::25830, the five characters after "EPSG:" start with the second
        ' colon. When that fails EsNumero, the read moves one character to the right.
        If Not EsNumero(getEPSG) Then
          getEPSG = Mid(buffer, pos + 6, 5)
          getEPSG = GetFirstWord(getEPSG, """", True)
        End If
        Exit Function
      End If

    Catch ex As Exception
      Return ""
    End Try

  End Function

#Region "CONFIGURACION GDAL"

  ''' <summary>
  ''' Reads every feature of layer into the four tables and grows extension. Returns False only if
  ''' something outside the per-feature Try fails.
  ''' </summary>
  Private Function ReportLayer(layer As OSGeo.OGR.Layer, ByRef dtPoligonos As DataTable, ByRef dtLineas As DataTable, ByRef dtPuntos As DataTable, ByRef dtTextos As DataTable, ByRef extension As Rectangle, Optional soloExtension As Boolean = False, Optional conTImeOut As Boolean = False)
    'Recorre los datos de una layer completa y la devuelve en ...
    Try
      ReportLayer = True
      Dim layerDef As OSGeo.OGR.FeatureDefn = layer.GetLayerDefn()
      Dim layerName As String = layerDef.GetName()

      ' TickCount is in milliseconds. With conTImeOut set, DoEvents runs at most about every 500
      ' ms so the window keeps responding while large layers load.
      Dim T0 As Integer = Environment.TickCount
      Dim numReads As Integer = 0
      Dim numError As Integer = 0
      ' Reading stops at the end of the layer, or once 100 features have failed.
      While numError < 100
        If conTImeOut Then
          Dim ActualT As Integer = Environment.TickCount
          If ActualT - T0 > 500 Then
            T0 = ActualT
            Application.DoEvents()
          End If
        End If

        Try
          ' Each feature is released after its row is built; a feature that throws is counted and
          ' skipped.
          Dim feature As OSGeo.OGR.Feature = layer.GetNextFeature()
          If feature Is Nothing Then Exit While
          ReportFeature(feature, layerDef, dtPoligonos, dtLineas, dtPuntos, dtTextos, layerName, extension, "")
          feature.Dispose()
          numReads += 1
        Catch
          numError += 1
        End Try
      End While
      If numError > 0 Then ShowError("En la layer " & layerName & " hay " & numError & " geometrías erróneas que no se han leido", Nothing, False)
      Return True

    Catch ex As Exception
      ShowError("ReportLayer", ex, True)
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Builds the rows for one feature, chosen by its geometry name, and merges the feature's bounds
  ''' into Extension. Errors are only written to the debug output, so a bad feature never stops the
  ''' caller's loop.
  ''' </summary>
  Private Sub ReportFeature(feat As OSGeo.OGR.Feature, def As OSGeo.OGR.FeatureDefn, ByRef dtPoligonos As DataTable, ByRef dtLineas As DataTable, ByRef dtPuntos As DataTable, ByRef dtTextos As DataTable, layerName As String, ByRef Extension As Rectangle, ByRef strProye As String)

    Try
      Dim row As DataRow
      ' A feature without geometry adds no row at all.
      Dim geom As OSGeo.OGR.Geometry = feat.GetGeometryRef()
      If geom IsNot Nothing Then
        Dim numPoints As Integer = geom.GetPointCount()
        Dim Segments(numPoints) As Double
        Dim Vertices(numPoints) As Double
        Dim XMin, YMin, XMax, YMax As Double
        Dim referenciaEspacial As OSGeo.OSR.SpatialReference
        ' Each handler sets row to the last row it added and fills the four local bounds.
        Select Case geom.GetGeometryName
          Case "POINT" : GDAL_Point(feat, def, geom, row, dtTextos, dtPuntos, XMin, YMin, XMax, YMax)
          Case "LINESTRING" : GDAL_Line(feat, def, geom, row, dtLineas, XMin, YMin, XMax, YMax)
          Case "POLYGON" : GDAL_Polygon(feat, def, geom, row, dtPoligonos, XMin, YMin, XMax, YMax)
          Case "GEOMETRYCOLLECTION" : GDAL_GeometryCollection(feat, def, geom, row, dtPoligonos, dtLineas, dtPuntos, dtTextos, XMin, YMin, XMax, YMax)
          Case "MULTILINESTRING" : GDAL_MultiLineString(feat, def, geom, row, dtLineas, XMin, YMin, XMax, YMax)
          Case "MULTIPOLYGON" : GDAL_MultiPolygon(feat, def, geom, row, dtPoligonos, XMin, YMin, XMax, YMax)
          Case Else : MessageBox.Show("Tipo de dato vectorial no soportado " & geom.GetGeometryName & Convert.ToChar(9) & "Póngase en contacto con MISAREN", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
        End Select

        ' Because row is the last row added, a feature split into several rows gets the layer name
        ' on its last row here.
        If row IsNot Nothing Then row("LAYER_GML") = layerName                     '#15226 Pongo a que capa de gml pertenece
        ' Zero is used as the "unset" value. A bound of exactly 0 is therefore replaced by the
        ' first non-zero value seen, and only then narrowed or widened with min and max.
        If XMin <> 0 Or XMax <> 0 Then
          If Extension.Left = 0 Then Extension.Left = XMin
          If Extension.Right = 0 Then Extension.Right = XMax
          If Extension.Top = 0 Then Extension.Top = YMax
          If Extension.Bottom = 0 Then Extension.Bottom = YMin
          If Extension.Left > XMin Then Extension.Left = XMin
          If Extension.Right < XMax Then Extension.Right = XMax
          If Extension.Top < YMax Then Extension.Top = YMax
          If Extension.Bottom > YMin Then Extension.Bottom = YMin
        End If

        ' The geometry's EPSG code is handed back through strProye, with "0" treated as no code.
        ' ReportLayer passes a literal, so there the code is discarded.
        referenciaEspacial = geom.GetSpatialReference()
        If referenciaEspacial IsNot Nothing Then
          strProye = referenciaEspacial.GetAttrValue("AUTHORITY", 1)
          If strProye = "0" Then strProye = ""
        End If

      End If
    Catch ex As Exception
      ShowDebug("ReportFeature. Error: " & ex.Message)
    End Try

  End Sub

  ''' <summary>
  ''' Adds one polygon row per member of the multipolygon and widens the running bounds across all
  ''' members.
  ''' </summary>
  Private Sub GDAL_MultiPolygon(ByRef feat As OSGeo.OGR.Feature, ByRef def As OSGeo.OGR.FeatureDefn, ByRef geom As OSGeo.OGR.Geometry, ByRef row As DataRow, ByRef dtPoligonos As DataTable, ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)
    Dim numGeometries As Integer = geom.GetGeometryCount()
    Dim i As Integer

    For i = 0 To numGeometries - 1
      Dim poligonGeometry As OSGeo.OGR.Geometry = geom.GetGeometryRef(i)
      ' The row is added before the extent is checked, so a member without an extent still keeps
      ' its SHAPE but gets no attributes.
      row = dtPoligonos.Rows.Add                                                   'Agrego un poligono más
      Dim Poly As Polygon = procesaPolygon(poligonGeometry)
      row("SHAPE") = Poly
      Dim extent As Rectangle = Poly.Extent
      ' The first non-zero value sets each bound; the comparisons after it then take the minimum
      ' and maximum across members.
      If extent IsNot Nothing Then
        If XMin = 0 Then XMin = Poly.Extent.Left
        If XMax = 0 Then XMax = Poly.Extent.Right
        If YMax = 0 Then YMax = Poly.Extent.Top
        If YMin = 0 Then YMin = Poly.Extent.Bottom
        If XMin > Poly.Extent.Left Then XMin = Poly.Extent.Left
        If XMax < Poly.Extent.Right Then XMax = Poly.Extent.Right
        If YMax < Poly.Extent.Top Then YMax = Poly.Extent.Top
        If YMin > Poly.Extent.Bottom Then YMin = Poly.Extent.Bottom

        ' Every member row receives the same attributes, taken from the whole feature, and the
        ' EXTENDEDENTITY value of the multi geometry.
        procesaCamposALFA(feat, def, row, geom)
      Else
        ShowError("Geometría extraña GDAL_Multipolygon", Nothing, True)
      End If

    Next
  End Sub
  ''' <summary>
  ''' Adds one line row per member of the multilinestring, skipping members that procesaLinea
  ''' returned with no positive Length.
  ''' </summary>
  Private Sub GDAL_MultiLineString(ByRef feat As OSGeo.OGR.Feature, ByRef def As OSGeo.OGR.FeatureDefn, ByRef geom As OSGeo.OGR.Geometry, ByRef row As DataRow, ByRef dtLineas As DataTable, ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)
    Dim numGeometries As Integer = geom.GetGeometryCount()
    Dim i As Integer

    For i = 0 To numGeometries - 1
      Dim lineGeometry As OSGeo.OGR.Geometry = geom.GetGeometryRef(i)
      Dim theLine As Line = procesaLinea(lineGeometry)
      ' A member whose reading stopped at its first vertex has zero Length and gets no row, no
      ' bounds and no attributes.
      If theLine.Length > 0 Then
        row = dtLineas.Rows.Add                                                      'Agrego una nueva linea más
        row("SHAPE") = theLine
        If XMin = 0 Then XMin = theLine.Extent.Left
        If XMax = 0 Then XMax = theLine.Extent.Right
        If YMax = 0 Then YMax = theLine.Extent.Top
        If YMin = 0 Then YMin = theLine.Extent.Bottom
        If XMin > theLine.Extent.Left Then XMin = theLine.Extent.Left
        If XMax < theLine.Extent.Right Then XMax = theLine.Extent.Right
        If YMax < theLine.Extent.Top Then YMax = theLine.Extent.Top
        If YMin > theLine.Extent.Bottom Then YMin = theLine.Extent.Bottom

        procesaCamposALFA(feat, def, row, geom)
      End If

    Next
  End Sub

  ''' <summary>
  ''' Sends each member of the collection to the handler for its geometry name, calling itself for
  ''' nested collections. The bounds and row are shared across all members.
  ''' </summary>
  Private Sub GDAL_GeometryCollection(ByRef feat As OSGeo.OGR.Feature, ByRef def As OSGeo.OGR.FeatureDefn, ByRef geom As OSGeo.OGR.Geometry, ByRef row As DataRow, ByRef dtPoligonos As DataTable, ByRef dtLineas As DataTable, ByRef dtPuntos As DataTable, ByRef dtTextos As DataTable, ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)

    Dim numGeometries As Integer = geom.GetGeometryCount()
    Dim i As Integer
    For i = 0 To numGeometries - 1
      Dim geomBis As OSGeo.OGR.Geometry = geom.GetGeometryRef(i)
      ' Plain members overwrite the bounds, while multi members merge into them. The result after
      ' several members therefore depends on their order.
      Select Case geomBis.GetGeometryName
        Case "POINT" : GDAL_Point(feat, def, geomBis, row, dtTextos, dtPuntos, XMin, YMin, XMax, YMax)
        Case "LINESTRING" : GDAL_Line(feat, def, geomBis, row, dtLineas, XMin, YMin, XMax, YMax)
        Case "POLYGON" : GDAL_Polygon(feat, def, geomBis, row, dtPoligonos, XMin, YMin, XMax, YMax)
        Case "MULTILINESTRING" : GDAL_MultiLineString(feat, def, geomBis, row, dtLineas, XMin, YMin, XMax, YMax)
        Case "MULTIPOLYGON" : GDAL_MultiPolygon(feat, def, geomBis, row, dtPoligonos, XMin, YMin, XMax, YMax)
        Case "GEOMETRYCOLLECTION" : GDAL_GeometryCollection(feat, def, geomBis, row, dtPoligonos, dtLineas, dtPuntos, dtTextos, XMin, YMin, XMax, YMax)
        ' An unknown member type only shows the message; the remaining members are still read.
        Case Else : MessageBox.Show("Tipo de dato vectorial no soportado " & geomBis.GetGeometryName & Convert.ToChar(9) & "Póngase en contacto con MISAREN", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
      End Select
    Next
  End Sub

  ''' <summary>
  ''' Adds one polygon row and sets the bounds to this polygon's extent, replacing any earlier
  ''' values.
  ''' </summary>
  Private Sub GDAL_Polygon(ByRef feat As OSGeo.OGR.Feature, ByRef def As OSGeo.OGR.FeatureDefn, ByRef geom As OSGeo.OGR.Geometry, ByRef row As DataRow, ByRef dtPoligonos As DataTable, ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)

    row = dtPoligonos.Rows.Add                                         'Agrego un poligono más
    Dim poligono As Polygon = procesaPolygon(geom)
    row("SHAPE") = poligono
    ' These are plain assignments, not min and max, so inside a collection a later plain member
    ' replaces the bounds already set.
    XMin = poligono.Extent.Left
    XMax = poligono.Extent.Right
    YMin = poligono.Extent.Bottom
    YMax = poligono.Extent.Top

    procesaCamposALFA(feat, def, row, geom)
  End Sub

  ''' <summary>
  ''' Adds one line row and sets the bounds to the line's extent, replacing any earlier values.
  ''' </summary>
  Private Sub GDAL_Line(ByRef feat As OSGeo.OGR.Feature, ByRef def As OSGeo.OGR.FeatureDefn, ByRef geom As OSGeo.OGR.Geometry, ByRef row As DataRow, ByRef dtLineas As DataTable, ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)

    row = dtLineas.Rows.Add                                              'Agrego una nueva linea más
    Dim linea As Line = procesaLinea(geom)
    row("SHAPE") = linea
    XMin = linea.Extent.Left
    XMax = linea.Extent.Right
    YMin = linea.Extent.Bottom
    YMax = linea.Extent.Top

    procesaCamposALFA(feat, def, row, geom)
  End Sub

  ''' <summary>
  ''' Adds a point or text row through procesaPunto. The bounds collapse to the single point, with
  ''' min equal to max on both axes.
  ''' </summary>
  Private Sub GDAL_Point(ByRef feat As OSGeo.OGR.Feature, ByRef def As OSGeo.OGR.FeatureDefn, ByRef geom As OSGeo.OGR.Geometry, ByRef row As DataRow, ByRef dtTextos As DataTable, ByRef dtPuntos As DataTable, ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)

    procesaPunto(feat, geom, row, dtTextos, dtPuntos)
    ' procesaPunto sets row, so the shape is read back from the row it just added.
    Dim Punto As Point = row("SHAPE")
    XMin = Punto.X
    XMax = Punto.X
    YMin = Punto.Y
    YMax = Punto.Y

    procesaCamposALFA(feat, def, row, geom)

  End Sub

  ''' <summary>
  ''' Copies the feature's attribute values into row, using the same column names the tables were
  ''' built with. Then writes the geometry name into an EXTENDEDENTITY column if the table has one.
  ''' </summary>
  Private Sub procesaCamposALFA(ByRef feat As OSGeo.OGR.Feature, def As OSGeo.OGR.FeatureDefn, ByRef row As Object, ByRef geom As OSGeo.OGR.Geometry)
    Try
      'Pasamos los campos no gráficos del gml
      Dim numField As Integer = feat.GetFieldCount() - 1
      ' Field indexes run from 0 to the feature's field count minus one and are looked up in def,
      ' so def must describe this feature's layer.
      For i As Integer = 0 To numField
        Dim fd As OSGeo.OGR.FieldDefn = def.GetFieldDefn(i)
        Dim nameField As String = fd.GetNameRef
        Select Case nameField.ToLower
          Case "inspireid_namespace" : nameField = "NAMESPACE"
          Case "inspireid_localid" : nameField = "LOCALID"
        End Select

        ' An unset field is written as "" rather than left empty, as the existing comment below
        ' notes.
        If feat.IsFieldSet(i) Then
          ' For list fields each element overwrites the same cell, so only the last element
          ' remains: a list of "a", "b" stores "b".
          If fd.GetFieldType() = OSGeo.OGR.FieldType.OFTStringList Then
            Dim Valores() As String = feat.GetFieldAsStringList(i)
            For Each Valor As String In Valores
              row(nameField) = Valor
            Next
          ElseIf fd.GetFieldType() = OSGeo.OGR.FieldType.OFTIntegerList Then
            Dim numValores As Integer
            Dim Valores() As Integer = feat.GetFieldAsIntegerList(i, numValores)
            For tam As Integer = 0 To numValores - 1
              row(nameField) = Valores(tam)
            Next
          ElseIf fd.GetFieldType() = OSGeo.OGR.FieldType.OFTRealList Then
            Dim numValores As Integer
            Dim Valores() As Double = feat.GetFieldAsDoubleList(i, numValores)
            For tam As Integer = 0 To numValores - 1
              Console.Write(Valores(tam).ToString + " ")
              row(nameField) = Valores(tam).ToString
            Next
          ElseIf fd.GetFieldType() = OSGeo.OGR.FieldType.OFTReal Then
            row(nameField) = feat.GetFieldAsString(i)
          Else                                                               'Si hay alguno sin definir pone espacio en blanco (DEBERIA LA CREARSE COMO STRING DINAMICA)
            row(nameField) = feat.GetFieldAsString(i)
          End If
        Else
          ' The empty string here keeps every column of the row filled with a value.
          row(nameField) = ""                                                  'Si el campo no está seteado y no lo deja en blanco (da error en construrctores de datatable.Rows.Add())
        End If
      Next

      'en la columna data ponemos el tipo de geometría con el que trabajamos, es un valor diferente al de la layer
      For Each col As DataColumn In row.Table.Columns
        ' The name written is that of the geometry passed in, which for multi geometries is the
        ' whole multipart name, not the member's.
        If col.ColumnName.ToUpper = "EXTENDEDENTITY" Then row("EXTENDEDENTITY") = geom.GetGeometryName
      Next

    Catch ex As Exception
      ShowError("procesaCamposALFA", ex, True)
    End Try

  End Sub

#End Region

  ''' <summary>
  ''' Builds a Polygon with one part per ring of the OGR geometry, keeping the ring order GDAL
  ''' gives. On error the Polygon built so far is returned.
  ''' </summary>
  Private Function procesaPolygon(ByRef geom As OSGeo.OGR.Geometry) As Polygon
    Try
      procesaPolygon = New Polygon
      Dim numRings As Integer = geom.GetGeometryCount()
      ' Each ring is read vertex by vertex into its own Points collection before being added as a
      ' part.
      For j As Integer = 0 To numRings - 1
        Dim ring As OSGeo.OGR.Geometry = geom.GetGeometryRef(j)
        Dim Part As New Points
        Dim numPoints As Integer = ring.GetPointCount()
        For i As Integer = 0 To numPoints - 1
          Dim vertice As New Point
          vertice.X = ring.GetX(i)
          vertice.Y = ring.GetY(i)
          Part.Add(vertice, "")
        Next
        procesaPolygon.Parts.Add(Part, "")
      Next
    Catch ex As Exception
      ShowError("procesaPolygon", ex, True)
    End Try
  End Function

  ''' <summary>
  ''' Builds a Line with a single part from the geometry's vertices.
  ''' </summary>
  Private Function procesaLinea(ByRef geom As OSGeo.OGR.Geometry) As Line
    Try
      procesaLinea = New Line
      Dim Part As New Points
      Dim vertice As New Point
      Dim numPoints As Integer = geom.GetPointCount()
      For i As Integer = 0 To numPoints - 1
        vertice.X = geom.GetX(i)
        ' Reading stops at the first vertex whose X or Y is exactly 0, and every vertex after it
        ' is left out.
        If vertice.X = 0 Then Exit For                                      'Para los decimales hemos sufrido algún caso que corta aquí
        vertice.Y = geom.GetY(i)
        If vertice.Y = 0 Then Exit For
        Part.Add(vertice, "")
      Next
      procesaLinea.Parts.Add(Part, "")

    Catch ex As Exception
      ShowError("procesaLinea", ex, True)
    End Try

  End Function

  ''' <summary>
  ''' Adds the point to the texts table if the feature has a set, non-empty field named TEXT in any
  ''' letter case, and to the points table otherwise. Then stores the first vertex as its shape.
  ''' </summary>
  Private Sub procesaPunto(ByRef feat As OSGeo.OGR.Feature, ByRef geom As OSGeo.OGR.Geometry, ByRef row As DataRow, ByRef dtTextos As DataTable, ByRef dtPuntos As DataTable)
    Try
      Dim esTexto As Boolean = False
      ' Only a field literally named TEXT, compared in upper case, counts; the first such field
      ' with a value decides.
      For i As Integer = 0 To feat.GetFieldCount() - 1
        If UCase(feat.GetFieldDefnRef(i).GetNameRef) = "TEXT" Then        'Hay cadastro que el campo se llama texto
          If feat.IsFieldSet(i) Then
            If feat.GetFieldAsString(i) <> "" Then
              esTexto = True
              Exit For
            End If
          End If
        End If
      Next

      ' row is ByRef, so GDAL_Point receives the row added here.
      If esTexto Then
        row = dtTextos.Rows.Add                                                 'Agrego un nuevo texto más
      Else
        row = dtPuntos.Rows.Add                                                 'Agrego un nuevo punto más
      End If

      Dim newPunto As New Point
      ' Index 0 is the only vertex of a POINT geometry.
      newPunto.X = geom.GetX(0)
      newPunto.Y = geom.GetY(0)
      row("SHAPE") = newPunto

    Catch ex As Exception
      ShowError("procesaPunto", ex, True)
    End Try
  End Sub

  ''' <summary>
  ''' Assigns value to target and returns it, so an assignment can be used inside an expression.
  ''' </summary>
  Private Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
    target = value
    Return value
  End Function


  ''' <summary>
  ''' Carga de datos con el método de GDAL: funciona con DWG, DGN,GML,KML, etc
  ''' </summary>
  ''' <param name="pathFile">Path del fichero a cargar</param>
  ''' <returns>si lo puede abrir o no</returns>
  ''' <remarks>Es la que se debe de usar en vez de getDataSourceOGR ¿o al revés?</remarks>
  Public Function conectaLayerGDAL(ByVal pathFile As String, ByRef layerPoligonos As MapLayer, ByRef layerLineas As MapLayer, ByRef layerPuntos As MapLayer, ByRef layerTextos As MapLayer, Optional soloExtension As Boolean = False, Optional conTimeOut As Boolean = False) As Boolean
    ' Creates four layers through ConectaCAD, reads the file through conectaFicheroGDAL, then
    ' gives each layer its table, the shared extent and the projection object.
    Try
      layerPoligonos = New MapLayer()
      layerLineas = New MapLayer()
      layerPuntos = New MapLayer()
      layerTextos = New MapLayer()

      ' The layers from ConectaCAD replace the MapLayer instances created just above.
      layerPoligonos = ConectaCAD(pathFile, TiposCAD.CADArea, True)
      layerLineas = ConectaCAD(pathFile, TiposCAD.CADLine, True)
      layerPuntos = ConectaCAD(pathFile, TiposCAD.CADPoint, True)
      layerTextos = ConectaCAD(pathFile, TiposCAD.CADText, True)

      Dim dtPoligonos As DataTable = Nothing, dtLineas As DataTable = Nothing, dtPuntos As DataTable = Nothing, dtTextos As DataTable = Nothing
      Dim stringProyeccion As String
      Dim extension As Rectangle
      ' On failure the function returns False before setDatos, so the layers are not filled.
      If Not conectaFicheroGDAL(pathFile, dtPoligonos, dtLineas, dtPuntos, dtTextos, extension, stringProyeccion, soloExtension, conTimeOut) Then
        dtPoligonos = Nothing
        layerLineas = Nothing
        layerPuntos = Nothing
        Return False
      End If

      Dim Proyeccion As Object = Nothing
      ' Without a code the layers receive Nothing as their projection; CInt throws on a
      ' non-numeric code, which ends in the Catch.
      If stringProyeccion IsNot Nothing AndAlso stringProyeccion <> "" Then Proyeccion = ProjLib.DameObjetoProyeccion(CInt(stringProyeccion), True)

      ' All four layers share the one extension, which covers features of every kind.
      layerPoligonos.setDatos(dtPoligonos, extension, Proyeccion)
      layerLineas.setDatos(dtLineas, extension, Proyeccion)
      layerPuntos.setDatos(dtPuntos, extension, Proyeccion)
      layerTextos.setDatos(dtTextos, extension, Proyeccion)

      Return True
    Catch ex As Exception
      ShowError("conectaLayerGDAL", ex, True)
      Return False
    End Try

  End Function


  'FUNCIÓN BUENA CON DETECCIÓN DE PROYECCION
  Public Function conectaLayerGDAL(ByVal pathFile As String, ByRef layerPoligonos As MapLayer, ByRef layerLineas As MapLayer, ByRef layerPuntos As MapLayer, ByRef layerTextos As MapLayer, ByRef dtPoligonos As DataTable, Optional soloExtension As Boolean = False, Optional ByRef Extension As Rectangle = Nothing, Optional ByRef Proye As Object = Nothing, Optional ByRef Motivo As String = "") As Boolean
    ' Works like the overload above, but also hands back the polygon table, the extent, the
    ' projection object and the reason text through its ByRef parameters.
    Try
      layerPoligonos = New MapLayer()
      layerLineas = New MapLayer()
      layerPuntos = New MapLayer()
      layerTextos = New MapLayer()

      layerPoligonos = ConectaCAD(pathFile, TiposCAD.CADArea, True)
      layerLineas = ConectaCAD(pathFile, TiposCAD.CADLine, True)
      layerPuntos = ConectaCAD(pathFile, TiposCAD.CADPoint, True)
      layerTextos = ConectaCAD(pathFile, TiposCAD.CADText, True)

      Dim dtLineas As DataTable, dtPuntos As DataTable, dtTextos As DataTable
      Dim stringProyeccion As String
      ' Motivo is passed through to conectaFicheroGDAL, which fills it from the GML projection
      ' scan.
      If Not conectaFicheroGDAL(pathFile, dtPoligonos, dtLineas, dtPuntos, dtTextos, Extension, stringProyeccion, soloExtension, , , Motivo) Then
        dtPoligonos = Nothing
        layerLineas = Nothing
        layerPuntos = Nothing
        Return False
      End If

      Dim objProyeccion As Object = Nothing
      ' Proye is set only when a code was found, so otherwise the caller's value is left as it
      ' was.
      If stringProyeccion IsNot Nothing AndAlso stringProyeccion <> "" Then
        objProyeccion = ProjLib.DameObjetoProyeccion(CInt(stringProyeccion), True)
        Proye = objProyeccion
      Else
        objProyeccion = Nothing
      End If

      layerPoligonos.setDatos(dtPoligonos, Extension, objProyeccion)
      layerLineas.setDatos(dtLineas, Extension, objProyeccion)
      layerPuntos.setDatos(dtPuntos, Extension, objProyeccion)
      layerTextos.setDatos(dtTextos, Extension, objProyeccion)

      Return True
    Catch ex As Exception
      ' Unlike the other entry points, errors here return False without any message.
      Return False
    End Try


  End Function


End Module
