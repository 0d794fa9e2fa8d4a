' Writes the fixed opening of a KML document for one parcel to a StreamWriter, and lists the floor
' numbers found in a table of premises. creaCabeceraKML writes, in order, screen overlays for a
' logo, one per photo and a legend, then a LookAt camera, then a set of named styles, then a
' description link and a name built from the parcel reference parts. The camera position comes
' from the parcel extent: either the one passed in or one built from the rows typed 'LP'. That
' extent is converted to longitude and latitude through a Helmert transform, and the transform is
' handed back to the caller through ByRef. damePlantas is independent of the KML writer.
Imports System.Data.OleDb
Imports System.IO
Imports CatObjects
Imports System.Xml
Imports Proj4Net

Partial Public Class validarFXCU1

    ''' <summary>
    ''' Its only output is what it writes to swKML and the Helmert transform left in KMLHelmert. The
    ''' Document and kml elements are left open, so whatever writes to swKML next has to add the
    ''' rest and close them.
    ''' </summary>
    Private Function creaCabeceraKML(ByRef codGerencia As Integer, ByRef rsLineas As DataTable, ByRef swKML As StreamWriter, ByRef ExtParcela As CatObjects.Rectangle, _
                             ByRef KMLHelmert As Helmert, ByRef colFotos As CatObjects.Strings, ByRef Pcat1 As String, ByRef Pcat2 As String, ByRef CodMunicipio As Integer) As Object
        ' Any runtime error jumps to Salir, which passes the error on to the caller.
        ' The stream may be left holding a
        ' partly written header.
        On Error GoTo Salir

        ' The declared encoding and the encoding swKML was opened with must agree, or accented
        ' text such as "Simbología" will not read back correctly.
        swKML.WriteLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        swKML.WriteLine("<kml xmlns=""http://earth.google.com/kml/2.0"">")
        swKML.WriteLine("<Document>")

        '/// logotipo de Catastro
        swKML.WriteLine("<ScreenOverlay>")
        swKML.WriteLine("  <name>Logotipo Catastro</name>")
        swKML.WriteLine("  <Icon>")
        swKML.WriteLine("   <href>http://www.catastro.meh.es/servicios/wms/imagenes/3d_google.gif</href>")
        swKML.WriteLine("  </Icon>")
        ' Matching overlayXY and screenXY at 0,1 pin the image's top-left corner to the screen's
        ' top-left corner, and a size of 0,0 shows it at its native size.
        swKML.WriteLine("  <overlayXY x=""0"" y=""1"" xunits=""fraction"" yunits=""fraction""/>")
        swKML.WriteLine("  <screenXY  x=""0"" y=""1"" xunits=""fraction"" yunits=""fraction""/>")
        swKML.WriteLine("  <size x=""0"" y=""0"" xunits=""fraction"" yunits=""fraction""/>")
        swKML.WriteLine("</ScreenOverlay>")


        Dim Foto
        ' Each entry in colFotos yields one hidden overlay. An empty collection writes none, and
        ' entries are written into the href as they are.
        For Each Foto In colFotos
            swKML.WriteLine("<ScreenOverlay>")
            swKML.WriteLine("<name>FOTO</name>")
            swKML.WriteLine("<visibility>0</visibility>")
            swKML.WriteLine("<Icon>")
            swKML.WriteLine("<href>" & Foto & "</href>")
            swKML.WriteLine("</Icon>")
            swKML.WriteLine("<overlayXY x=""1"" y=""1"" xunits=""fraction"" yunits=""fraction""/>")
            swKML.WriteLine("<screenXY x=""1"" y=""1"" xunits=""fraction"" yunits=""fraction""/>")
            ' Both overlayXY and screenXY are 1,1, which anchors the photo at the top-right
            ' corner. A height of 0.3 of the screen with width 0 keeps the image's aspect ratio.
            swKML.WriteLine("<size x=""0"" y=""0.3"" xunits=""fraction"" yunits=""fraction""/>")
            swKML.WriteLine("</ScreenOverlay>")
        Next

        ' The legend starts hidden and is anchored at the middle of the left edge at native size.
        swKML.WriteLine("<ScreenOverlay>")
        swKML.WriteLine("<name>Simbología</name>")
        swKML.WriteLine("<visibility>0</visibility>")
        swKML.WriteLine("<Icon>")
        swKML.WriteLine("<href>http://www.catastro.meh.es/servicios/wms/imagenes/simbolos.png</href>")
        swKML.WriteLine("</Icon>")
        swKML.WriteLine("<overlayXY x=""0"" y=""0.5"" xunits=""fraction"" yunits=""fraction""/>")
        swKML.WriteLine("<screenXY x=""0"" y=""0.5"" xunits=""fraction"" yunits=""fraction""/>")
        swKML.WriteLine("<size x=""0"" y=""0"" xunits=""pixels"" yunits=""pixels""/>")
        swKML.WriteLine("</ScreenOverlay>")

        swKML.WriteLine("  <LookAt>")

        Dim Rect As CatObjects.Rectangle
        Dim desX As Double, desY As Double, desZ As Double
        ' ExtParcela wins when given. Otherwise the extent is the union of the shapes of all rows
        ' whose TIPO is 'LP'.
        If ExtParcela Is Nothing Then
            Dim rwLP() As DataRow = rsLineas.Select("TIPO='LP'")
            ' B and L start high so the first row replaces them. T and R start at 0, so they only
            ' move for positive coordinates. For example, tops 120 and 150 give T = 150.
            Dim T As Integer = 0, B As Integer = 99999999, L As Integer = 99999999, R As Integer = 0
            If rwLP.Length <> 0 Then
                For K As Integer = 0 To rwLP.Length - 1
                    If T < rwLP(K)("SHAPE").Value.Extent.Top Then
                        T = rwLP(K)("SHAPE").Value.Extent.Top
                    End If
                    If B > rwLP(K)("SHAPE").Value.Extent.Floor Then
                        B = rwLP(K)("SHAPE").Value.Extent.Floor
                    End If
                    If L > rwLP(K)("SHAPE").Value.Extent.Left Then
                        L = rwLP(K)("SHAPE").Value.Extent.Left
                    End If
                    If R < rwLP(K)("SHAPE").Value.Extent.Right Then
                        R = rwLP(K)("SHAPE").Value.Extent.Right
                    End If
                Next K
                ' Rect is only built when at least one LP row exists. With no rows and no
                ' ExtParcela it stays Nothing, and the Rect.center call below raises an error that
                ' goes to Salir.
                Rect = New CatObjects.Rectangle
                Rect.Top = T
                Rect.Floor = B
                Rect.Left = L
                Rect.Right = R
            End If
        Else
            Rect = ExtParcela
        End If

        ' The camera target is moved down by a quarter of the extent height. For example, a centre
        ' at Y 1000 with height 40 becomes Y 990.
        Dim Punto As CatObjects.Point = Rect.center
        Punto.Y = Punto.Y - (Rect.Height / 4)
        Dim huso As Integer
        ' With SistemaReferencia set, GetHuso takes codGerencia and the extent's left edge, and
        ' the result is negated for "ETRS89". With it empty, GetHuso takes CodMunicipio and the
        ' target's X instead.
        If SistemaReferencia <> "" Then
            huso = GetHuso(codGerencia, Rect.Left)
            If SistemaReferencia = "ETRS89" Then huso = -huso
        Else
            huso = GetHuso(CodMunicipio, Punto.X)
        End If

        Dim ProyeccionUTMH30N As New Proyeccion
        ProyeccionUTMH30N.PreDefinidas(huso, True)

        Dim ProyeccionLatLon As New Proyeccion
        ProyeccionLatLon.PreDefinidas(-2, True)

        ' The transform is built from the two projections over Rect, replaced by its inverse, and
        ' only then applied to Punto. The inverse stays in the ByRef KMLHelmert for the caller.
        KMLHelmert = ProyeccionLatLon.TransHelmert(ProyeccionUTMH30N, Rect)
        KMLHelmert = KMLHelmert.iHelmert
        Punto = KMLHelmert.Transform(Punto)

        swKML.WriteLine("    <longitude>" & Punto.X & "</longitude>")
        swKML.WriteLine("    <latitude>" & Punto.Y & "</latitude>")
        ' The range is five times the extent height, so a height of 40 gives 200. It uses the
        ' untransformed extent, not the converted point.
        swKML.WriteLine("    <range>" & Rect.Height * 5 & "</range>")
        swKML.WriteLine("    <tilt>45</tilt>")
        swKML.WriteLine("    <heading>0</heading>")
        swKML.WriteLine("  </LookAt>")

        '' PANORAMICOS
        swKML.WriteLine("<Style id=""pg-sobre"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>ffC6C6ff</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>ffC6C6ff</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        ' KML reads colours as aabbggrr, so the leading ff makes every style in this group opaque.
        ' pg-jardin and pg-cultivo write the same colour.
        swKML.WriteLine("<Style id=""pg-bajo"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>ffc6c6c6</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>ffc6c6c6</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""pg-solar"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>ffc6c690</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>ffc6c690</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""pg-jardin"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>ffc6ffc6</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>ffc6ffc6</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""pg-piscina"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>ffffffc6</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>ffffffc6</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""pg-cultivo"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>ffc6ffc6</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>ffc6ffc6</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        'USOS

        swKML.WriteLine("<Style id=""vivienda"">")
        ' Here the leading byte af makes each use style partly see-through, unlike the opaque
        ' group above. Each id must stay unique within the document.
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>afC6C6ff</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>afC6C6ff</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""comun"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>afc6c6c6</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>afc6c6c6</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""aparcamiento"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>af7d7d7d</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>af7d7d7d</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")


        swKML.WriteLine("<Style id=""almacen"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>af404080</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>af404080</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""comercio"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>af0080ff</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>af0080ff</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""oficina"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>af00ffff</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>af00ffff</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""enseñanza"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>afff962d</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>afff962d</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""turismo"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>af008c00</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>af008c00</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")


        swKML.WriteLine("<Style id=""industrial"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>afff96c8</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>afff96c8</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""deportivo"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>af00ff00</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>af00ff00</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""piscina"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>afffff00</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>afffff00</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")


        swKML.WriteLine("<Style id=""solar"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>afc6c690</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>afc6c690</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")


        swKML.WriteLine("<Style id=""publico"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>af0000ff</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>af0000ff</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""religioso"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>afff9980</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>afff9980</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")


        swKML.WriteLine("<Style id=""espectaculo"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>af408080</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>af408080</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        swKML.WriteLine("<Style id=""otros"">")
        swKML.WriteLine("    <LineStyle>")
        swKML.WriteLine("      <color>afff00ff</color>")
        swKML.WriteLine("    </LineStyle>")
        swKML.WriteLine("    <PolyStyle>")
        swKML.WriteLine("      <color>afff00ff</color>")
        swKML.WriteLine("    </PolyStyle>")
        swKML.WriteLine("</Style>")

        ' Texto only halves the geometry scale and sets no colour.
        swKML.WriteLine("  <Style id=""Texto"">")
        swKML.WriteLine("    <geomScale>0.5</geomScale>")
        swKML.WriteLine("  </Style>")

        ' CDATA keeps the anchor tag as raw HTML inside the description. The query string carries
        ' codGerencia, CodMunicipio, Pcat1 and Pcat2, and the link text is Pcat1 followed directly
        ' by Pcat2.
        swKML.WriteLine("  <description><![CDATA[<A")
        swKML.Write("  href = ""https://ovc.catastro.meh.es/CYCBienInmueble/OVCListaBienes.aspx?")
        swKML.WriteLine("del=" & codGerencia & "&muni=" & CodMunicipio & "&rc1=" & Pcat1 & "&rc2=" & Pcat2 & """>" & Pcat1 & Pcat2 & "</a><br>")
        swKML.WriteLine("  Consultar en Oficina Virtual del Catastro la")
        swKML.WriteLine("  parcela]]></description>")

        ' The document name is the same joined reference, with no separator.
        swKML.WriteLine("  <name>" & Pcat1 & Pcat2 & "</name>")
        ' On success the function always returns Nothing, so callers rely only on its side
        ' effects.
        Return Nothing
Salir:
        ' Err.GetException turns the error recorded by On Error into an exception and throws it,
        ' so the caller sees the original failure after whatever was already written.
        Throw Err.GetException()
    End Function

    ''' <summary>
    ''' Builds the list of distinct floor values by scanning rows in table order. It adds a value
    ''' whenever it differs from the previous row's value.
    ''' </summary>
    Private Function damePlantas(ByRef rsLocales As DataTable) As CatObjects.Collection
        Try
            damePlantas = New CatObjects.Collection
            ' The sentinel only has to differ from any real floor. If the first row's floor were
            ' -10000 it would not be added.
            Dim PlantaAreal As Integer = -10000
            For Each rwLocales As DataRow In rsLocales.Rows
                ' Only repeats in adjacent rows are dropped, so the table should be sorted by
                ' plantareal for each floor to appear once. For example, 0, 0, 1, 1, 0 gives 0, 1,
                ' 0.
                If rwLocales("plantareal") <> PlantaAreal Then
                    PlantaAreal = CInt(rwLocales("plantareal"))
                    damePlantas.Add(PlantaAreal, "", "")
                End If
            Next rwLocales
        Catch ex As Exception
            ' Any failure, such as a non-numeric or null plantareal, makes the whole result
            ' Nothing rather than a partial list. Callers must check for Nothing before use.
            damePlantas = Nothing
        End Try
    End Function

End Class
