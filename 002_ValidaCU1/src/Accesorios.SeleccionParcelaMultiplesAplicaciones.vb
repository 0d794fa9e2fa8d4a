' Offers a popup menu of map viewers, cadastral and agricultural registers, imagery and
' property-listing services for one parcel, then opens the chosen one with the parcel's
' identifiers or location. The menu is built from fixed entries, some shown only for certain
' parcel types, forms, delegations or users, plus extra services loaded once from the
' SERVICIOSINTERNET table into the shared Tv_SINAI. After the choice, the parcel centroid is
' converted from its map's projection to geographic coordinates (pTemp2) and then to a fixed query
' system (pTemp3). Each Select Case branch builds a URL or a KML file from those points. Any
' exception is caught and reported through ShowError.
Option Strict Off
Option Explicit On

Imports CatObjects
Imports System.IO
Imports System.Math

Partial Public Module Accesorios
    Sub SeleccionParcelaMultiplesAplicaciones(ByVal Formulario As Control, ByVal ObjetoParcelario As Parcelario, Optional ByVal NombreCalle As String = "", Optional ByVal NombreMunicipio As String = "")
        'Selección de parcela desde el mapa por mapeo a las múltiples aplicaciones posibles:
        '   - Google Earth
        '   - google maps
        '   - msn maps
        '   - street map
        '   - sede.catastro.meh.es
        Try
            ' ConjuntoConsultas is a local declared here, so it is Nothing on entry, the test
            ' below is always true, and the menu is rebuilt on every call.
            Dim ConjuntoConsultas As Strings

            Dim sCoord As Point
            Dim ProjActual As Proyeccion
            Dim ProjConsulta As Proyeccion

            ' The menu text of each entry is also the key that the Select Case further down
            ' matches, so a label changed here must be changed in its Case too.
            If G_Delegacion <> ObjetoParcelario.Delegacion Or ConjuntoConsultas Is Nothing Then
                ConjuntoConsultas = New Strings

                ' "Cancelar" is added first, so it is always the first popup entry; choosing it,
                ' or closing the popup with an empty result, reaches the empty Case "Cancelar", ""
                ' and does nothing.
                ConjuntoConsultas.Add("Cancelar")
                ' The two agricultural register entries appear only for parcels whose tipoParcela
                ' is "R" or "X".
                If ObjetoParcelario.tipoParcela = "R" Or ObjetoParcelario.tipoParcela = "X" Then
                    ConjuntoConsultas.Add("SIGPAC")
                    ConjuntoConsultas.Add("Datos parcela SIGPAC")
                End If
                ConjuntoConsultas.Add("Sede Catastro")
                ConjuntoConsultas.Add("Mapa sede Catastro")
                ConjuntoConsultas.Add("Google Earth")
                ConjuntoConsultas.Add("Google Maps")
                ConjuntoConsultas.Add("Microsoft Bing Maps")
                ' These two entries are left out when EstamosEnCitrix() is true or the user is
                ' flagged UsuarioExternoSIGECA.
                If Not EstamosEnCitrix() And Not G_Paquete.UsuarioExternoSIGECA Then
                    ConjuntoConsultas.Add("Blom Urban Explorer")
                    ConjuntoConsultas.Add("Blom PentaView")
                End If
                ConjuntoConsultas.Add("Guia Repsol")
                ConjuntoConsultas.Add("HERE maps")
                ConjuntoConsultas.Add("Yandex maps (ruso)")
                ConjuntoConsultas.Add("IDEE")
                ' IDECatalunya is offered only when the package delegation is zero or negative, or
                ' is one of the four listed values.
                If G_Paquete.Delegacion <= 0 Or G_Paquete.Delegacion = 8 Or G_Paquete.Delegacion = 17 Or G_Paquete.Delegacion = 25 Or G_Paquete.Delegacion = 43 Then
                    ConjuntoConsultas.Add("IDECatalunya")
                End If
                ConjuntoConsultas.Add("Buscar muestras mercado")
                ConjuntoConsultas.Add("Map Channels")
                ConjuntoConsultas.Add("Vista de calle")
                ConjuntoConsultas.Add("Fototeca IGN")
                ConjuntoConsultas.Add("Comparador ortofotos PNOA")


                ' Sigca3 is offered from any form except frmprincipal; the comparison is
                ' lower-cased, so the form name's casing does not matter.
                If Formulario.Name.ToLower <> "frmprincipal" Then
                    ConjuntoConsultas.Add("Sigca3")
                End If
                ' Extra services from Tv_SINAI are added only for "Paquete Catastral" and "Paquete
                ' Shapes" packages.
                If G_Paquete.TipoObjeto = "Paquete Catastral" Or G_Paquete.TipoObjeto = "Paquete Shapes" Then
                    If Tv_SINAI Is Nothing Then
                        'Construir los servicios de internet disponibles (Tv_SINAI) para la autonomía y provincia
                        'para este momento el G_Delegacion viene de un scroll y es el que viene dado en el objeto parcelario
                        Dim provincia As Int32 = GetProvincia(ObjetoParcelario.Delegacion)
                        ' Province and autonomy are taken from the parcel's own delegation, not
                        ' from the package.
                        Dim autonomia As Int32 = GetAutonomia(provincia)
                        ' A zero in AUTONOMIA or PROVINCIA marks a row valid everywhere. For
                        ' example, autonomy 9 and province 8 give WHERE (AUTONOMIA=0 OR
                        ' AUTONOMIA=9) AND (PROVINCIA=0 OR PROVINCIA=8).
                        Dim sWhere As String = "WHERE (AUTONOMIA=0 OR AUTONOMIA=" & autonomia & ") AND (PROVINCIA=0 OR PROVINCIA=" & provincia & ")"

                        ' The result is kept in the shared Tv_SINAI; later calls take the Else
                        ' branch and reuse it without querying again, even for parcels of another
                        ' province.
                        Tv_SINAI = ejecutaQuery("SELECT * FROM SERVICIOSINTERNET " & sWhere, G_Paquete.ODBCAlfaConnector, 0, False)

                        ' G_Delegacion is updated only when at least one service row exists; with
                        ' an empty table the menu gets no extra entries.
                        If Tv_SINAI.Rows.Count > 0 Then
                            For i As Integer = 0 To Tv_SINAI.Rows.Count - 1
                                ConjuntoConsultas.Add(Tv_SINAI.Rows(i).Item("Descripcion"))
                            Next
                            G_Delegacion = ObjetoParcelario.Delegacion
                        End If
                    Else
                        If Tv_SINAI.Rows.Count > 0 Then
                            For i As Integer = 0 To Tv_SINAI.Rows.Count - 1
                                ConjuntoConsultas.Add(Tv_SINAI.Rows(i).Item("Descripcion"))
                            Next
                            G_Delegacion = ObjetoParcelario.Delegacion
                        End If
                    End If
                End If
                ' "Exportar a Excel" is added only when the caller is frmcatalogoconst.
                If Formulario.Name.ToLower = "frmcatalogoconst" Then ConjuntoConsultas.Add("Exportar a Excel")

            End If
            ' selPopup shows the menu over Formulario and returns the text of the chosen entry,
            ' which drives the Select Case below.
            Dim valor As String = selPopup(Formulario, ConjuntoConsultas)
            ProjConsulta = New Proyeccion
            Dim j As pMapa
            ' The map j supplies the projection of the parcel's coordinates. With an SDO connector
            ' on a PaqueteCatastral it comes from that package's maps, keyed by the parcel's mapa.
            If G_Paquete.TipoCartoConnector = "SDO" And TypeOf G_Paquete Is PaqueteCatastral Then
                j = CType(G_Paquete, PaqueteCatastral).Mapas.Item(ObjetoParcelario.mapa)
            ElseIf G_Paquete.EdicionEnCurso Then
                Dim dt As DataTable = G_Paquete.Mapas.getDataTableMapas
                ' During editing with exactly one map, that map is used whatever the parcel's mapa
                ' says; otherwise the map is looked up by key.
                If dt.Rows.Count = 1 Then
                    ' The loop body is empty; iterating only leaves j holding the last, here the
                    ' single, map.
                    For Each j In G_Paquete.Mapas
                    Next
                Else
                    j = G_Paquete.Mapas.Item(ObjetoParcelario.mapa)
                End If
            Else
                j = G_Paquete.Mapas.Item(ObjetoParcelario.mapa)
            End If

            ' The conversions here run before the choice is examined, even for "Cancelar", and
            ' their results pTemp2 and pTemp3 are shared by most cases below.
            ProjActual = DameObjetoProyeccion(j.proye.Identif, True)
            ProjConsulta.PreDefinidas(-2, True)
            sCoord = ObjetoParcelario.Centroide
            'Sea cual sea el sistema actual del centroide, lo calcula en geográficas
            Dim pTemp2 As Point = ProjActual.Geograficas(sCoord, ProjActual.Elipsoide)
            'Lo convierte luego al sistema de las consultas
            Dim pTemp3 As Point = ProjConsulta.Cartesianas(pTemp2, ProjActual.Elipsoide)
            Dim ProjBlom As New Proyeccion
            ' mar1 to mar4 are used only by "Buscar muestras mercado", to hold the rounded corners
            ' of the search box.
            Dim mar1, mar2, mar3, mar4 As Double
            Dim prefijoSRS As String
            Dim prefijoXY, prefijoRC As String
            Dim aux As DataRow()

            Select Case valor
                Case "SIGPAC"
                    Dim valAgregado As Integer
                    Dim valZona As Integer

                    ' GetAgregadoZona fills valAgregado and valZona by reference from delegation,
                    ' municipality and sheet.
                    ConsultaAlfa.GetAgregadoZona(ObjetoParcelario.Delegacion, ObjetoParcelario.Municipio, ObjetoParcelario.Hoja, valAgregado, valZona)
                    ' Val turns the padded polygon and parcel strings into plain numbers, for
                    ' example "005" into 5, so the URL carries no leading zeros.
                    AbrirConChrome("http://sigpac.magrama.es/fega/visor/?provincia=" & GetProvincia(ObjetoParcelario.Delegacion) & "&municipio=" & ObjetoParcelario.Municipio & "&AGREGADO=" & valAgregado & "&zona=" & valZona & "&poligono=" & Val(ObjetoParcelario.Masa) & "&parcela=" & Val(ObjetoParcelario.Parcela))

                Case "Datos parcela SIGPAC"
                    Dim valAgregado As Integer
                    Dim valZona As Integer

                    ConsultaAlfa.GetAgregadoZona(ObjetoParcelario.Delegacion, ObjetoParcelario.Municipio, ObjetoParcelario.Hoja, valAgregado, valZona)
                    AbrirEnExplorador("http://sigpac.magrama.es/fega/serviciosvisorsigpac/layerinfo.aspx?layer=parcela&id=" & GetProvincia(ObjetoParcelario.Delegacion) & "," & ObjetoParcelario.Municipio & "," & valAgregado & "," & valZona & "," & Val(ObjetoParcelario.Masa) & "," & Val(ObjetoParcelario.Parcela))


                Case "Sede Catastro"
                    ' The reference is split into its first seven characters and the rest; a
                    ' reference shorter than seven characters throws in Substring and ends in
                    ' ShowError.
                    AbrirEnExplorador("https://www1.sedecatastro.gob.es/CYCBienInmueble/OVCListaBienes.aspx?del=" & ObjetoParcelario.Delegacion & "&muni=" & ObjetoParcelario.Municipio & "&rc1=" & ObjetoParcelario.ReferenciaCatastral.Substring(0, 7) & "&rc2=" & ObjetoParcelario.ReferenciaCatastral.Substring(7))
                Case "Mapa sede Catastro"
                    AbrirEnExplorador("https://www1.sedecatastro.gob.es/Cartografia/mapa.aspx?del=" & ObjetoParcelario.Delegacion & "&mun=" & ObjetoParcelario.Municipio & "&refcat=" & ObjetoParcelario.ReferenciaCatastral & "&from=OVCBusqueda&pest=rc&final=&RCCompleta=" & ObjetoParcelario.ReferenciaCatastral)
                Case "Google Earth"
                    ' The same temporary KML path is rewritten on every Google Earth request.
                    Dim sFichKML As String = GetDirTemp() & "\tmpBuscarKML.kml"
                    Dim str As New StreamWriter(sFichKML)
                    str.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
                    str.WriteLine("<kml xmlns=""http://earth.google.com/kml/2.1"">")
                    str.WriteLine("<Folder>")
                    str.WriteLine("<Placemark>")
                    ' A parcel with a street (Via not 0) is named by street, number and
                    ' municipality; otherwise by polygon and parcel number.
                    If ObjetoParcelario.Via <> 0 Then
                        str.WriteLine("<name>" & NombreCalle & ", " & ObjetoParcelario.Via & ", " & NombreMunicipio & "</name>")
                    Else
                        str.WriteLine("<name>" + "Polígono " & Val(ObjetoParcelario.Masa) & ", " & "Parcela " & Val(ObjetoParcelario.Parcela) & ", " & NombreMunicipio & "</name>")
                    End If
                    str.WriteLine("<Snippet maxLines=""2"">")
                    str.WriteLine("" & ObjetoParcelario.ReferenciaCatastral & "</Snippet>")
                    ' The balloon description links to the cadastral record using pCatastral1 and
                    ' pCatastral2, and to a 3D drawing using the full reference.
                    str.WriteLine("<description><![CDATA[<font size=+1>Consultar en la Sede Electrónica <br>del Catastro la parcela:</font><br><font size=+2><A href=""https://www1.sedecatastro.gob.es/CYCBienInmueble/OVCListaBienes.aspx?del=" & ObjetoParcelario.Delegacion & "&muni=" & ObjetoParcelario.Municipio & "&rc1=" & ObjetoParcelario.pCatastral1 & "&rc2=" & ObjetoParcelario.pCatastral2 & """>" & ObjetoParcelario.ReferenciaCatastral & "</a>")
                    str.WriteLine("<BR>")
                    str.WriteLine("<A href=""https://www1.sedecatastro.gob.es/cartografia/WMS/BuscarParcelaGoogle.aspx?del=" & ObjetoParcelario.Delegacion & "&muni=" & ObjetoParcelario.Municipio & "&refcat=" & ObjetoParcelario.ReferenciaCatastral & "&tipo=3D"">Dibujar en 3D</a>")
                    str.WriteLine("</font>]]></description>")
                    str.WriteLine("<Point>")
                    ' The first placemark marks the centroid in the query system, written X before
                    ' Y as KML longitude-latitude order.
                    str.WriteLine("<coordinates>" & MiStr(pTemp3.X) & "," & MiStr(pTemp3.Y) & ",0</coordinates>")
                    str.WriteLine("</Point>")
                    str.WriteLine("</Placemark>")
                    str.WriteLine("<Placemark>")
                    ' Each outline is drawn 0.1 above the ground, with altitudeMode
                    ' relativeToGround.
                    Dim altura As Double = 0.1
                    'Para Google Earth, el shape se envía en el sistema de las consultas
                    Dim NRings As Integer
                    ' One LineString is written per shape part; NRings is the last part index, so
                    ' a shape with no parts writes an empty placemark.
                    NRings = ObjetoParcelario.shape.Parts.Count - 1
                    For iRing As Integer = 0 To NRings
                        str.WriteLine("<LineString>")
                        str.WriteLine("<altitudeMode>relativeToGround</altitudeMode>")
                        str.WriteLine("<coordinates>")
                        Dim vert As Points
                        vert = ObjetoParcelario.shape.Parts.Item(iRing)
                        ' Vertices are written in reverse order, and then the last vertex is appended
                        ' again to close the ring. A ring with no vertices throws there, and
                        ' the exception ends in ShowError.
                        For k As Integer = vert.Count - 1 To 0 Step -1
                            Dim sCoord2 As Point = vert(k)
                            'Lo convierte a Geograficas en el Elipsoide actual
                            pTemp2 = ProjActual.Geograficas(sCoord2, ProjActual.Elipsoide)
                            'Lo convierte al sistema de las consultas
                            sCoord2 = ProjConsulta.Cartesianas(pTemp2, ProjActual.Elipsoide)
                            ' A Double concatenated into a string uses the current culture and may
                            ' come out with a decimal comma. Replacing commas with dots keeps KML
                            ' coordinates readable, for example 0.1 written as "0,1" becomes
                            ' "0.1".
                            str.WriteLine(Replace(sCoord2.X, ",", ".", 0, 0, 0) & "," & Replace(sCoord2.Y, ",", ".", 0, 0, 0) & "," & Replace(altura, ",", ".", 0, 0, 0))
                        Next
                        'Cerramos el polígono abierto
                        Dim sCoord1 As Point = vert(vert.Count - 1)
                        'Lo convierte a Geograficas en el Elipsoide actual
                        pTemp2 = ProjActual.Geograficas(sCoord1, ProjActual.Elipsoide)
                        'Lo convierte al sistema de las consultas
                        sCoord1 = ProjConsulta.Cartesianas(pTemp2, ProjActual.Elipsoide)
                        str.WriteLine(Replace(sCoord1.X, ",", ".", 0, 0, 0) & "," & Replace(sCoord1.Y, ",", ".", 0, 0, 0) & "," & Replace(altura, ",", ".", 0, 0, 0))
                        str.WriteLine("</coordinates>")
                        str.WriteLine("</LineString>")

                    Next
                    str.WriteLine("</Placemark>")
                    str.WriteLine("</Folder>")
                    str.WriteLine("</kml>")
                    ' The writer must be closed before the file is opened or copied so that all
                    ' lines are flushed to disk.
                    str.Close()
                    ' G_GoogleEarthInstalado is a shared three-state flag: 0 means not yet
                    ' checked, 1 means a program is associated with .kml files, and -1 means none.
                    ' The association is looked up once and then remembered.
                    If G_GoogleEarthInstalado = 0 Then
                        If GetProgramaAsociado(sFichKML) = "" Then
                            G_GoogleEarthInstalado = -1
                        Else
                            G_GoogleEarthInstalado = 1
                        End If
                    End If
                    If G_GoogleEarthInstalado = 1 Then
                        AbrirConProgramaAsociado(sFichKML)
                    Else
                        'Se solicita el nombre del fichero de salida
                        Dim sdf As New SaveFileDialog
                        With sdf
                            .Title = "Google Earth no está instalado - Introduzca Fichero de Salida"
                            .AddExtension = True
                            .DefaultExt = "KML"
                            .OverwritePrompt = True
                            .RestoreDirectory = True
                            .ValidateNames = True
                            .Filter = "KML de Google (*.KML)|*.kml"
                            .ShowDialog()
                            ' If the dialog returns no file name, the method returns and the
                            ' temporary KML stays where it is.
                            If Len(.FileName) = 0 Then Return
                        End With
                        ' Without an associated program, the generated KML is copied to the path
                        ' the user chose instead of being opened.
                        CopiaFichero(sFichKML, sdf.FileName, False, False, "")
                    End If
                Case "Google Maps"
                    ' Google Maps receives Y then X, the reverse of the KML order, labelled with
                    ' the cadastral reference.
                    AbrirEnExplorador("http://maps.google.com/maps?t=k&z=18&q=" & Trim(MiStr(pTemp3.Y)) & "," & Trim(MiStr(pTemp3.X)) & "(" & ObjetoParcelario.ReferenciaCatastral & ")")
                Case "Microsoft Bing Maps"
                    ' Bing Maps also takes Y then X, joined with "~" instead of a comma.
                    AbrirEnExplorador("http://www.bing.com/maps/default.aspx?v=2&cp=" & Trim(MiStr(pTemp3.Y)) & "~" & Trim(MiStr(pTemp3.X)) & "&style=o&lvl=16&tilt=-90&dir=0&alt=-1000&encType=1")
                Case "StreetMap"
                    AbrirEnExplorador("http://maps.google.com/maps/sv?cbll=" & Trim(MiStr(pTemp3.Y)) & "," & Trim(MiStr(pTemp3.X)))
                Case "Vista de calle"
                    ' The street-view page takes X and Y as separate named parameters.
                    AbrirEnExplorador("http://www.catastro.meh.es/esp/cartografia/vistasdecalle.html?X=" & Trim(MiStr(pTemp3.X)) & "&Y=" & Trim(MiStr(pTemp3.Y)))
                Case "Blom Urban Explorer"
                    Dim pCoord As Point
                    ' Blom coordinates come from re-projecting pTemp3 with predefined system 3785
                    ' on the WGS84 ellipsoid, not from the centroid directly.
                    ProjBlom.PreDefinidas(3785, True)
                    pCoord = ProjBlom.Cartesianas(pTemp3, "WGS84")
                    AbrirEnExplorador("http://intranet.example/informatica/documentos/cartografia/blom.html?x=" & Trim(MiStr(pCoord.X)) & "&y=" & Trim(MiStr(pCoord.Y)))
                Case "Blom PentaView"
                    Dim pCoord As Point
                    ProjBlom.PreDefinidas(3785, True)
                    pCoord = ProjBlom.Cartesianas(pTemp3, "WGS84")
                    AbrirEnExplorador("http://intranet.example/informatica/documentos/cartografia/PentaView.html?x=" & Trim(MiStr(pCoord.X)) & "&y=" & Trim(MiStr(pCoord.Y)))
                Case "Blom Pictometry"
                    Dim fil1() As Byte
                    Static ficheros As Collection
                    If ficheros Is Nothing Then
                        ficheros = New Collection
                        fil1 = DownloadDataBytes("http://geoservices.blom.es/v01/getLibraries?id_country=3&srid=4326&format=text&time=2000/" & Trim(CStr(DateTime.Now.Year)), "GET")
                        Dim ms As New MemoryStream(fil1)
                        Dim sr As New System.IO.StreamReader(ms)
                        Dim linea As String = sr.ReadLine()
                        sr.Close()
                        While Trim(linea) <> ""
                            Dim Identificador As String = GetFirstWord(linea, "#", True)
                            Dim Constru As String = GetFirstWord(linea, "#", True)
                            Dim Creador As String = GetFirstWord(linea, "#", True)
                            Dim mapa As Integer = GetFirstWord(linea, "#", True)
                            Dim Xmin As Double = Val(GetFirstWord(linea, "#", True))
                            Dim Ymin As Double = Val(GetFirstWord(linea, "#", True))
                            Dim Xmax As Double = Val(GetFirstWord(linea, "#", True))
                            Dim Ymax As Double = Val(GetFirstWord(linea, "#", True))
                            Dim libreria As New Parcelario
                            libreria.Constru = Constru
                            libreria.mapa = mapa
                            Dim rExtent As New Rectangle
                            rExtent.Right = Xmax
                            rExtent.Left = Xmin
                            rExtent.Top = Ymax
                            rExtent.Bottom = Ymin
                            libreria.shape = ExtentAsPolygon(rExtent)
                            ficheros.Add(libreria, "", "")
                        End While
                    End If
                    For Each libreria As Parcelario In ficheros
                        If libreria.shape.IsPointIn(pTemp3) Then
                            Dim ProjPictometry As New Proyeccion
                            Select Case libreria.mapa
                                Case 32628, 32629, 32630, 32631
                                    ProjPictometry.PreDefinidas(32600 - libreria.mapa, True)
                                Case Else
                                    MessageBox.Show("Error: la librería de Pictometry tiene una proyección no soportada: " & libreria.mapa)
                            End Select
                            Dim spCoord As Point = ProjPictometry.Cartesianas(pTemp2, ProjActual.Elipsoide)
                            AbrirEnExplorador("http://geoservices.blom.es/viewer/dual_es.htm?country=3&city=" & libreria.Constru & "&lon=" & MiStr(spCoord.X) & "&lat=" & MiStr(spCoord.Y) & "&zoom=3&orient=N&sync=true&cadaster=true")
                            Return

                        End If
                    Next
                    MessageBox.Show("No hay pictometry en esta zona. Se abrirá en la zona más cercana")
                    Dim libCercana As Parcelario = ficheros(1)
                    Dim distMinima As Double
                    Dim distancia As Double
                    distMinima = libCercana.shape.DistanceTo(pTemp3)
                    For Each libreria As Parcelario In ficheros
                        distancia = libreria.shape.DistanceTo(pTemp3)
                        If distancia < distMinima Then
                            distMinima = distancia
                            libCercana = libreria
                        End If
                    Next
                    AbrirEnExplorador("http://geoservices.blom.es/viewer/dual_es.htm?country=3&city=" & libCercana.Constru & "&zoom=1&orient=N&sync=true&cadaster=true")
                    Return
                Case "Guia Repsol"
                    ' The Repsol guide URL puts X and Y in the fragment after "#", passed through
                    ' MiStr without Trim.
                    Dim url As String = "http://www.guiarepsol.com/MapasRutas/Ruta/mapa.aspx#X=" & MiStr(pTemp3.X) & "&Y=" & MiStr(pTemp3.Y) & "&z=19&View=2&ViewSt=true&enlace=true"
                    AbrirEnExplorador(url)

                Case "HERE maps"
                    ' HERE maps takes Y then X, followed by fixed zoom and view settings.
                    AbrirEnExplorador("http://here.com/?map=" & Trim(MiStr(pTemp3.Y)) & "," & Trim(MiStr(pTemp3.X)) & ",16.91,0,0,3d.day")
                Case "Yandex maps (ruso)"
                    ' Yandex takes X before Y, the reverse of Google Maps and HERE.
                    AbrirEnExplorador("http://maps.yandex.com/?ll=" & Trim(MiStr(pTemp3.X)) & "," & Trim(MiStr(pTemp3.Y)) & "&z=18&l=sat")
                Case "Flash Earth"
                    AbrirEnExplorador("http://www.flashearth.com/?lat=" & Trim(MiStr(pTemp3.Y)) & "&lon=" & Trim(MiStr(pTemp3.X)) & "&z=18&r=0&src=ggl")
                Case "IDEE"
                    ' The scale comes from the current map form and is raised to at least 1000, so
                    ' a map at 1:500 opens the viewer at 1:1000.
                    Dim escala As Int32 = frmMapa.Escala
                    If escala < 1000 Then escala = 1000
                    ' The initial extent is pTemp3 plus or minus 0.01 on each axis, a square 0.02
                    ' wide.
                    AbrirEnExplorador("http://www.idee.es/clientesIGN/wmsGenericClient/?lang=ES&initMinX=" & Trim(MiStr(pTemp3.X - 0.01)) & "&initMinY=" & Trim(MiStr(pTemp3.Y - 0.01)) & "&initMaxX=" & Trim(MiStr(pTemp3.X + 0.01)) & "&initMaxY=" & Trim(MiStr(pTemp3.Y + 0.01)) & "&initSrs=EPSG:4258&initScale=" & escala)
                Case "IDECatalunya"
                    Dim pcatal As Proyeccion
                    pcatal = DameObjetoProyeccion(25831, True)
                    ' The point is re-projected into the system returned for identifier 25831, and
                    ' a box 100 units wide is centred on it, 50 either side.
                    Dim icCoord As Point = pcatal.Cartesianas(pTemp3, pcatal.Elipsoide)
                    Dim url As String = "http://mapaidec.icc.cat/idecwebservices/mapawms/index.jsp?lang=ca_ES&clau=idec&mapLink=vincle;ORTO;" & MiStr(icCoord.X - 50) & "," & MiStr(icCoord.Y - 50) & "," & MiStr(icCoord.X + 50) & "," & MiStr(icCoord.Y + 50) & ";;;"
                    AbrirEnExplorador(url)
                Case "Fototeca IGN"
                    Dim url As String = "http://fototeca.cnig.es/?xy="
                    Dim tCoord As Point = DameObjetoProyeccion(25830, True).Cartesianas(pTemp3, "WGS84")
                    ' Truncate drops decimals from a box 1000 units wide centred on the converted
                    ' point, for example X 440123.7 gives 439623 to 440623.
                    url = url & Math.Truncate(tCoord.X - 500) & "," & Math.Truncate(tCoord.Y - 500) & "," & Math.Truncate(tCoord.X + 500) & "," & Math.Truncate(tCoord.Y + 500)
                    AbrirEnExplorador(url)
                Case "Comparador ortofotos PNOA"
                    Dim url As String = "http://www.ign.es/web/comparador_pnoa/index.html#map=18/"
                    Dim qCoord As Point = DameObjetoProyeccion(3785, True).Cartesianas(pTemp3, "WGS84")
                    ' The converted X and Y are truncated to whole numbers before going into the
                    ' fragment, followed by zoom and layer names.
                    url = url & Math.Truncate(qCoord.X) & "/" & Math.Truncate(qCoord.Y) & "/0"
                    url = url & "/6/pnoa2010,pnoaActualIGN"
                    AbrirEnExplorador(url)
                Case "Buscar muestras mercado"
                    ' The answer is a string that is converted implicitly in the arithmetic below;
                    ' an empty answer (Cancel) or non-numeric text fails the conversion and ends
                    ' in ShowError.
                    Dim sDistancia As String = InputBox("Indique la distancia de búsqueda de muestras en metros (mínimo 1000)", "Distancia de búsqueda", "1000")
                    Dim minCoord As New Point
                    Dim maxCoord As New Point
                    ' The box is built in the parcel's current projection, not in the query
                    ' system. For example, centroid X 1000 with distance 1000 gives a minimum X of
                    ' 0 and a maximum X of 2000.
                    minCoord.X = ObjetoParcelario.Centroide.X - sDistancia
                    minCoord.Y = ObjetoParcelario.Centroide.Y - sDistancia
                    pTemp2 = ProjActual.Geograficas(minCoord, ProjActual.Elipsoide)
                    ' This overwrites the shared pTemp3, which no later code in this case reads.
                    pTemp3 = ProjConsulta.Cartesianas(pTemp2, ProjActual.Elipsoide)
                    mar1 = Round(pTemp3.X, 2)
                    mar2 = Round(pTemp3.Y, 2)

                    maxCoord.X = ObjetoParcelario.Centroide.X + sDistancia
                    maxCoord.Y = ObjetoParcelario.Centroide.Y + sDistancia
                    pTemp2 = ProjActual.Geograficas(maxCoord, ProjActual.Elipsoide)
                    pTemp3 = ProjConsulta.Cartesianas(pTemp2, ProjActual.Elipsoide)
                    mar3 = Round(pTemp3.X, 2)
                    mar4 = Round(pTemp3.Y, 2)
                    ' Rounding to two decimals can collapse a narrow box; widening by 0.01 keeps
                    ' maximum above minimum on each axis.
                    If mar4 = mar2 Then mar4 = mar2 + 0.01
                    If mar3 = mar1 Then mar3 = mar1 + 0.01
                    ' Corners are passed as max Y, max X, min Y, min X.
                    AbrirEnExplorador("http://www.nestoria.es/coord_" + Trim(MiStr(mar4)) + "," + Trim(MiStr(mar3)) + "," + Trim(MiStr(mar2)) + "," + Trim(MiStr(mar1)) + "/casa/comprar")
                Case "Map Channels"
                    ' The same point is sent as both the main and the second map centre.
                    AbrirEnExplorador("http://data.mapchannels.com/mm/dual2/map.htm?x=" & Trim(MiStr(pTemp3.X)) & "&y=" & Trim(MiStr(pTemp3.Y)) & "&z=16&gm=0&ve=3&gc=0&xb=" & Trim(MiStr(pTemp3.X)) & "&yb=" & Trim(MiStr(pTemp3.Y)) & "&zb=1&db=0&bar=1&mw=1&sv=1&svb=0")
                Case "Sigca2"
                    'Si estamos en edición @sigca de SIGECA, damos opción a ir al Sigca
                    MostrarParcelaEnSigca2(ObjetoParcelario.Delegacion, ObjetoParcelario.Municipio, ObjetoParcelario.pCatastral1, ObjetoParcelario.pCatastral2)
                ' Only offered outside frmprincipal; passes the two halves of the cadastral
                ' reference, not the full string.
                Case "Sigca3"
                    'Si estamos en edición @sigca de SIGECA, damos opción a ir al Sigca
                    MostrarParcelaEnSigca3(ObjetoParcelario.Delegacion, ObjetoParcelario.Municipio, ObjetoParcelario.pCatastral1, ObjetoParcelario.pCatastral2)
                ' Both cancelling and an empty popup result end with nothing opened.
                Case "Cancelar", ""
                Case "Directorio restringido"
                    Dim sDir As String
                    If G_DirectorioRestringido = "" Then
                        If Right(G_DirectorioCU1, 1) = "\" Then
                            G_DirectorioRestringido = dirName(dirName(G_DirectorioCU1)) & "\Restringido"
                        Else
                            G_DirectorioRestringido = dirName(G_DirectorioCU1) & "\Restringido"
                        End If
                        sDir = G_DirectorioRestringido
                        If Not Directory.Exists(sDir) Then
                            MessageBox.Show("ERROR: debe configurar el directorio de 'Información restringida' del menú 'Opciones' (Dentro del menú 'Ver')", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Exit Sub
                        End If
                    Else
                        sDir = G_DirectorioRestringido
                    End If
                    frmMostrarRaster.Show()
                    'Por si minimizado
                    If frmMostrarRaster.WindowState = FormWindowState.Minimized Then
                        frmMostrarRaster.WindowState = FormWindowState.Normal
                    End If
                    frmMostrarRaster.BringToFront()
                    frmMostrarRaster.SetParcelaConRC(ObjetoParcelario.Delegacion, ObjetoParcelario.Municipio, ObjetoParcelario.ReferenciaCatastral, ObjetoParcelario.tipoParcela, sDir)
                Case Else
                    'Buscamos la consulta en la Tv_SINAI
                    'Existen varias filas con la misma consulta => Buscar registro adecuado
                    aux = Tv_SINAI.Select("DESCRIPCION ='" & valor.Replace("'", "''") & "'")
                    If aux.Length = 0 Then
                        MessageBox.Show("Error: no encontrada " & valor)
                        Exit Sub
                    Else
                        Dim encontrado As Boolean = False
                        Dim pp As Integer
                        ' The first row whose Municipio is 0 (valid for every municipality) or
                        ' equals the parcel's municipality wins. pp keeps that row's index after
                        ' Exit For.
                        For pp = 0 To aux.Length - 1
                            ' Or evaluates both sides, and CDbl throws if the Municipio column is
                            ' null; either case ends in ShowError.
                            If CDbl(aux(pp).Item("Municipio")) = 0 _
                            Or aux(pp).Item("Municipio") = ObjetoParcelario.Municipio Then
                                encontrado = True
                                Exit For
                            End If
                        Next
                        If Not encontrado Then
                            MessageBox.Show("Error: " & valor & " no está disponible para este municipio")
                            Exit Sub
                        Else
                            ' DataTable.Select compares strings case-insensitively by default,
                            ' while this VB comparison is binary, so a row that differs from the
                            ' menu text only in letter case is rejected here.
                            If aux(pp).Item("Descripcion") <> valor Then
                                MessageBox.Show("Error: " & valor & " no está disponible para este municipio")
                                Exit Sub
                            Else
                                ' For SINAI services the projection is taken straight from the
                                ' map's proye object, and the query system is switched to the
                                ' row's SRS before the centroid is converted again.
                                j = G_Paquete.Mapas.Item(ObjetoParcelario.mapa)
                                ProjActual = j.proye
                                ProjConsulta.PreDefinidas(aux(pp).Item("SRS"), True)

                                sCoord = ObjetoParcelario.Centroide

                                pTemp2 = ProjActual.Geograficas(sCoord, ProjActual.Elipsoide)
                                pTemp3 = ProjConsulta.Cartesianas(pTemp2, ProjActual.Elipsoide)


                                ' prefijoSRS, prefijoXY and prefijoRC start as Nothing. An empty prefix
                                ' column therefore adds nothing to the URL, which is built as
                                ' pagina + SRS part + coordinates + reference.
                                If Trim(nvl(aux(pp).Item("prefijosrs"), "")) <> "" Then prefijoSRS = aux(pp).Item("prefijosrs") & "EPSG:" & aux(pp).Item("SRS")
                                If Trim(nvl(aux(pp).Item("prefijox"), "")) <> "" Then
                                    ' Coordinates whose converted Y is above 100 are rounded to
                                    ' whole numbers, for example Y 4470123.6 becomes 4470124.
                                    ' Smaller values are written in full through MiStr, for
                                    ' example 40.4167.
                                    If pTemp3.Y > 100 Then prefijoXY = aux(pp).Item("prefijox") & Round(pTemp3.X) & aux(pp).Item("prefijoy") & Round(pTemp3.Y) Else prefijoXY = aux(pp).Item("prefijox") & MiStr(pTemp3.X) & aux(pp).Item("prefijoy") & MiStr(pTemp3.Y)
                                End If
                                If Trim(nvl(aux(pp).Item("prefijorc"), "")) <> "" Then prefijoRC = aux(pp).Item("prefijorc") & ObjetoParcelario.ReferenciaCatastral


                                ' The final address is pagina followed by the optional SRS,
                                ' coordinate and reference parts, in that order; each part is
                                ' added only when its prefix column is not blank.
                                AbrirEnExplorador(aux(pp).Item("pagina") & prefijoSRS & prefijoXY & prefijoRC)
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Every failure in menu building, projection, file writing or URL building ends here;
            ' ShowError is called with the title "Ir a..." and False.
            ShowError("Ir a...", ex, False)
        End Try
    End Sub

End Module
