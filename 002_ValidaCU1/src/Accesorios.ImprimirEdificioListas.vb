' Writes buildings as GML feature members and provides the lookups and conversions around them.
' Building data is fetched for a parcel reference and merged with polygon geometry into one
' Building element on a StreamWriter the caller supplies. The caller must open and close the
' enclosing document, because only a featureMember fragment is written per call. Province,
' municipality and street lists are queried through the alphanumeric connection, DataTable columns
' are translated into dBASE field definitions, and integer yyyymmdd dates are converted to and
' from Date. Each routine reports exceptions through ShowError, and the functions then return
' Nothing, False or -1.
Imports CatObjects
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports System.Math
Imports Proj4NetDotNet
Imports Proj4Net

Partial Public Module Accesorios
    Private t As String


    Public Enum edEstadoObjetoEdicion
        edbloqueado = 0
        edSinCambios = 1
        edModificado = 2
        edborrado = 3
    End Enum
    Public Enum mpEstadosMapa
        mpNormal = 0
        mpTrackPolygon = 1
        mpTrackLine = 2
        mpTrackPoint = 3
        mpTrackRectangle = 4
        mpDigitalizado = 5
    End Enum
    Public Enum TIPO_SHAPE
        TIPO_LINEA = 1
        TIPO_PUNTO = 2
        TIPO_TEXTO = 3
        TIPO_POLIGONO = 4
    End Enum
    Public Enum RESULTADO_VERIFICACION
        REGISTRO_CORRECTO = 0
        REGISTRO_INCORRECTO = 1
        REGISTRO_DESCARTABLE = 2
    End Enum
    Public Enum TipoTablasPonencia
        Ponencia
        Deteccion
        Zonavalor
        Urbanizable
    End Enum
    ''' <summary>
    ''' Writes one featureMember/Building fragment for the parcel Pcat1 &amp; Pcat2. Huso is placed
    ''' after the EPSG prefix in every srsName and link, and FechaAlta and FechaBaja are read as
    ''' yyyymmdd strings. Lines go to sw as they are produced, so an exception partway through
    ''' leaves a partial fragment in the stream.
    ''' </summary>
    Public Sub G_ImprimirEdificio(ByVal sw As System.IO.StreamWriter, ByVal Del As String, ByVal Mun As String, ByVal Pcat1 As String, ByVal Pcat2 As String, ByVal Area As Double, ByVal FechaAlta As String, ByVal FechaBaja As String, ByVal Huso As String, ByVal ColShapes As CatObjects.Collection)
        Try

            ' With no shapes nothing at all is written, not even the alphanumeric part, so the
            ' output skips buildings without geometry.
            If ColShapes IsNot Nothing AndAlso ColShapes.Count > 0 Then
                Dim Refcat As String = Pcat1 & Pcat2

                Dim CondicionCONST As String
                Dim FechaCONSTbeginning As String
                Dim FechaCONSTend As String
                Dim UsoDominante(20) As String
                Dim SupPor(20) As Integer
                Dim NCargos As Long
                Dim NViviendas As Long
                Dim SuperficieConstruida As Long

                ' Everything written below about condition, construction dates, use, units,
                ' dwellings and floor area comes from these variables after this call.
                ' UsoDominante and SupPor are arrays, so their contents are filled in place.
                ConsultaAlfa.G_DatosAlfaEdificio(Del, Mun, Pcat1, Pcat2, CondicionCONST, FechaCONSTbeginning, FechaCONSTend, UsoDominante, SupPor, NCargos, NViviendas, SuperficieConstruida)

                Dim CadMunicipio As String = Del & Mun
                Dim cadFecha As String
                Dim cadFechaBaja As String
                ' Fixed offsets turn "20210305" into "2021-03-05T00:00:00", so FechaAlta must hold
                ' exactly eight digits in year-month-day order.
                cadFecha = Mid(FechaAlta, 1, 4) & "-" & Mid(FechaAlta, 5, 2) & "-" & Mid(FechaAlta, 7, 2) & "T00:00:00"

                sw.WriteLine("  <gml:featureMember>")
                sw.WriteLine("    <bu-ext2d:Building gml:id=""ES.SDGC.BU." & Refcat & """>")

                ' The envelope is the minimum of all Left/Bottom and the maximum of all Right/Top
                ' over every polygon's extent. For example, extents (10,20)-(30,40) and
                ' (5,25)-(15,50) give a lower corner of 5 20 and an upper corner of 30 50.
                Dim X As Double = 999999999
                Dim Y As Double = 999999999
                Dim X1 As Double = 0
                Dim Y1 As Double = 0
                For Each Shape As CatObjects.Polygon In ColShapes
                    If X > Shape.Extent.Left Then X = Shape.Extent.Left
                    If Y > Shape.Extent.Bottom Then Y = Shape.Extent.Bottom

                    If X1 < Shape.Extent.Right Then X1 = Shape.Extent.Right
                    If Y1 < Shape.Extent.Top Then Y1 = Shape.Extent.Top
                Next

                sw.WriteLine("    <gml:boundedBy>")
                sw.WriteLine("      <gml:Envelope srsName=""urn:ogc:def:crs:EPSG::" & Huso & """>")

                ' The replacement turns a comma decimal separator from the current culture into
                ' the dot that GML coordinates require.
                Dim EsquinaInf As String = X.ToString.Replace(",", ".") & " " & Y.ToString.Replace(",", ".")
                Dim EsquinaSup As String = X1.ToString.Replace(",", ".") & " " & Y1.ToString.Replace(",", ".")
                sw.WriteLine("         <gml:lowerCorner>" & EsquinaInf & "</gml:lowerCorner>")
                sw.WriteLine("         <gml:upperCorner>" & EsquinaSup & "</gml:upperCorner>")

                sw.WriteLine("      </gml:Envelope>")
                sw.WriteLine("    </gml:boundedBy>")
                sw.WriteLine("      <bu-core2d:beginLifespanVersion>" & cadFecha & "</bu-core2d:beginLifespanVersion>")
                sw.WriteLine("      <bu-core2d:conditionOfConstruction>" & CondicionCONST & "</bu-core2d:conditionOfConstruction>")
                sw.WriteLine("      <bu-core2d:dateOfConstruction>")
                sw.WriteLine("        <bu-core2d:DateOfEvent>")
                ' FechaCONSTbeginning is written as a year, followed by a fixed -01-01 date part.
                sw.WriteLine("          <bu-core2d:beginning>" & FechaCONSTbeginning & "-01-01T00:00:00</bu-core2d:beginning>")
                sw.WriteLine("          <bu-core2d:end>" & FechaCONSTend & "-01-01T00:00:00</bu-core2d:end>")
                sw.WriteLine("        </bu-core2d:DateOfEvent>")
                sw.WriteLine("      </bu-core2d:dateOfConstruction>")
                ' The value 99999999 marks a building with no end date, so the element is written
                ' as nil. Any other value goes through the same yyyymmdd slicing as the start
                ' date.
                If FechaBaja = "99999999" Then
                    sw.WriteLine("      <bu-core2d:endLifespanVersion xsi:nil=""true"" nilReason=""other:unpopulated""></bu-core2d:endLifespanVersion>")
                Else
                    cadFechaBaja = Mid(FechaBaja, 1, 4) & "-" & Mid(FechaBaja, 5, 2) & "-" & Mid(FechaBaja, 7, 2) & "T00:00:00"
                    sw.WriteLine("      <bu-core2d:endLifespanVersion>" & cadFechaBaja & "</bu-core2d:endLifespanVersion>")
                End If
                Dim urlDatosCatastrales As String = "https://www1.sedecatastro.gob.es/CYCBienInmueble/OVCListaBienes.aspx?rc1="
                Dim cadPcat2 As String = "&rc2="
                sw.WriteLine("      <bu-core2d:externalReference>")
                sw.WriteLine("        <bu-core2d:ExternalReference>")
                sw.WriteLine("          <bu-core2d:informationSystem><![CDATA[" & urlDatosCatastrales & Pcat1 & cadPcat2 & Pcat2 & "]]></bu-core2d:informationSystem>")
                sw.WriteLine("          <bu-core2d:informationSystemName></bu-core2d:informationSystemName>")
                sw.WriteLine("          <bu-core2d:reference>" & Refcat & "</bu-core2d:reference>")
                sw.WriteLine("        </bu-core2d:ExternalReference>")
                sw.WriteLine("      </bu-core2d:externalReference>")
                sw.WriteLine("      <bu-core2d:inspireId>")
                sw.WriteLine("        <base:Identifier>")
                sw.WriteLine("          <base:localId>" & Refcat & "</base:localId>")
                sw.WriteLine("          <base:namespace>ES.SDGC.BU</base:namespace>")
                sw.WriteLine("        </base:Identifier>")
                sw.WriteLine("      </bu-core2d:inspireId>")
                ' Inside an XML attribute the query separators must be written as &amp;. The CDATA
                ' reference above keeps a raw & because CDATA is not parsed.
                Dim urlWFSAddress As String = "http://ovc.catastro.meh.es/INSPIRE/wfsAD.aspx?service=wfs&amp;version=2&amp;request=GetFeature&amp;STOREDQUERIE_ID=GetadByRefcat&amp;refcat=" & Refcat & "&amp;srsname=EPSG::" & Huso
                sw.WriteLine("      <bu-core2d:addresses xlink:href=""" & urlWFSAddress & """></bu-core2d:addresses>")
                urlWFSAddress = "http://ovc.catastro.meh.es/INSPIRE/wfsCP.aspx?service=wfs&amp;version=2&amp;request=GetFeature&amp;STOREDQUERIE_ID=GetParcel&amp;refcat=" & Refcat & "&amp;srsname=EPSG::" & Huso
                sw.WriteLine("      <bu-core2d:cadastralParcels xlink:href=""" & urlWFSAddress & """></bu-core2d:cadastralParcels>")
                sw.WriteLine("      <bu-ext2d:geometry>")
                sw.WriteLine("       <bu-core2d:BuildingGeometry>")
                sw.WriteLine("        <bu-core2d:geometry>")
                sw.WriteLine("         <gml:Surface gml:id=""Surface_ES.SDGC.BU." & Refcat & """ srsName=""urn:ogc:def:crs:EPSG::" & Huso & """>")
                sw.WriteLine("           <gml:patches>")
                Dim contador As Integer = 0

                ' Each polygon in ColShapes becomes its own PolygonPatch inside a single Surface,
                ' so a building made of several footprints stays one feature.
                For Each shape As CatObjects.Polygon In ColShapes
                    contador = contador + 1

                    sw.WriteLine("                <gml:PolygonPatch>")
                    ' Part 0 is taken as the outer ring, and any further parts are written as
                    ' holes by the loop below.
                    Dim Parte As CatObjects.Points = shape.Parts(0)
                    sw.WriteLine("                <gml:exterior>")
                    sw.WriteLine("                    <gml:LinearRing>")
                    Dim Coordenadas As String = ""
                    Dim Cpoly As Long = 0
                    Dim Pto As CatObjects.Point
                    ' Each point adds " x y" to the list, so the posList starts with a space.
                    ' Cpoly counts the points for the count attribute, which is therefore the
                    ' number of coordinate pairs, not values.
                    For Each Pto In Parte
                        Coordenadas = Coordenadas & " " & Pto.X.ToString.Replace(",", ".") & " " & Pto.Y.ToString.Replace(",", ".")
                        Cpoly = Cpoly + 1
                    Next
                    sw.WriteLine("                      <gml:posList srsDimension=""2"" count=""" & Cpoly & """>" & Coordenadas & "</gml:posList>")
                    sw.WriteLine("                    </gml:LinearRing>")
                    sw.WriteLine("                  </gml:exterior>")
                    ' Starts at 1 because part 0 was already written as the exterior. A
                    ' single-part polygon skips this loop.
                    For cont2 As Integer = 1 To shape.Parts.Count - 1
                        Parte = shape.Parts(cont2)
                        sw.WriteLine("                  <gml:interior>")
                        sw.WriteLine("                    <gml:LinearRing>")
                        Coordenadas = ""
                        Cpoly = 0

                        For Each Pto In shape.Parts(cont2)
                            Coordenadas = Coordenadas & " " & Pto.X.ToString.Replace(",", ".") & " " & Pto.Y.ToString.Replace(",", ".")
                            Cpoly = Cpoly + 1
                        Next
                        sw.WriteLine("                      <gml:posList srsDimension=""2"" count=""" & Cpoly & """>" & Coordenadas & "</gml:posList>")
                        sw.WriteLine("                    </gml:LinearRing>")
                        sw.WriteLine("                  </gml:interior>")
                    Next
                    sw.WriteLine("                </gml:PolygonPatch>")
                Next
                sw.WriteLine("           </gml:patches>")
                sw.WriteLine("         </gml:Surface>")
                sw.WriteLine("        </bu-core2d:geometry>")
                sw.WriteLine(" " & vbTab & "      <bu-core2d:horizontalGeometryEstimatedAccuracy uom=""m"">0.1</bu-core2d:horizontalGeometryEstimatedAccuracy>")
                sw.WriteLine(" " & vbTab & "      <bu-core2d:horizontalGeometryReference>footPrint</bu-core2d:horizontalGeometryReference>")
                sw.WriteLine(" " & vbTab & "      <bu-core2d:referenceGeometry>true</bu-core2d:referenceGeometry>")
                sw.WriteLine("       </bu-core2d:BuildingGeometry>")
                sw.WriteLine("      </bu-ext2d:geometry>")
                ' Only the use in UsoDominante(1) is output. A "-" or an empty value is written as
                ' nil.
                If UsoDominante(1) = "-" Or UsoDominante(1) = "" Then
                    sw.WriteLine("        <bu-ext2d:currentUse xsi:nil=""true"" nilReason=""other:unpopulated""></bu-ext2d:currentUse>")
                Else
                    sw.WriteLine("        <bu-ext2d:currentUse>" & UsoDominante(1) & "</bu-ext2d:currentUse>")
                End If

                sw.WriteLine("      <bu-ext2d:numberOfBuildingUnits>" & NCargos & "</bu-ext2d:numberOfBuildingUnits>")
                sw.WriteLine("      <bu-ext2d:numberOfDwellings>" & NViviendas & "</bu-ext2d:numberOfDwellings>")
                sw.WriteLine("      <bu-ext2d:numberOfFloorsAboveGround xsi:nil=""true"" nilReason=""other:unpopulated""></bu-ext2d:numberOfFloorsAboveGround>")
                Dim UrlImagenCatastro As String = "http://ovc.catastro.meh.es/OVCServWeb/OVCWcfLibres/OVCFotoFachada.svc/RecuperarFotoFachadaGet?ReferenciaCatastral="
                sw.WriteLine("      <bu-ext2d:document>")
                sw.WriteLine("         <bu-ext2d:Document>")
                sw.WriteLine("          <bu-ext2d:documentLink>" & UrlImagenCatastro & Refcat & "</bu-ext2d:documentLink>")
                sw.WriteLine("          <bu-ext2d:format>jpeg</bu-ext2d:format>")
                sw.WriteLine("          <bu-ext2d:sourceStatus>NotOfficial</bu-ext2d:sourceStatus>")
                sw.WriteLine("         </bu-ext2d:Document>")
                sw.WriteLine("      </bu-ext2d:document>")
                sw.WriteLine("      <bu-ext2d:officialArea>")
                sw.WriteLine("         <bu-ext2d:OfficialArea>")
                sw.WriteLine("          <bu-ext2d:officialAreaReference>grossFloorArea</bu-ext2d:officialAreaReference>")
                ' SuperficieConstruida is written as a whole number because it is declared Long,
                ' so any fraction is lost before this point.
                sw.WriteLine("          <bu-ext2d:value uom=""m2"">" & SuperficieConstruida & "</bu-ext2d:value>")
                sw.WriteLine("         </bu-ext2d:OfficialArea>")
                sw.WriteLine("      </bu-ext2d:officialArea>")
                sw.WriteLine("    </bu-ext2d:Building>")
                sw.WriteLine("  </gml:featureMember>")

            End If
        Catch ex As Exception
            ' False is passed here, while the list queries pass True. The caller gets no signal of
            ' failure, and only the stream shows where writing stopped.
            ShowError("G_ImprimirEdificio", ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns all delegation names except the SSCC entry, sorted alphabetically, or Nothing after
    ''' reporting an error.
    ''' </summary>
    Public Function GetDTListaProvincias() As DataTable
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT DENOMINACION FROM DELEGACION WHERE DENOMINACION<>'SSCC' ORDER BY DENOMINACION ASC"

            Return modRutinasOracle.ejecutaQuery(strSQL, G_Paquete.ODBCAlfaConnector, 0, False)
        Catch ex As Exception
            ShowError("ListaProvincias", ex, True)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the names of the municipalities in one delegation, leaving out code 999, sorted by
    ''' name, or Nothing on error.
    ''' </summary>
    Public Function GetDTListaMunicipios(Delegacion As Integer) As DataTable
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT DENOMINACION FROM MUNICIPIO WHERE MUNICIPIO<>999 AND DELEGACION='" & Delegacion & " ' ORDER BY DENOMINACION ASC"
            Return modRutinasOracle.ejecutaQuery(strSQL, G_Paquete.ODBCAlfaConnector, 0, False)
        Catch ex As Exception
            ShowError("ListaMunicipios", ex, True)
            Return Nothing
        End Try
    End Function
    Public Function GetDTListaCalles(Delegacion As Integer, Municipio As Integer) As DataTable
        Try
            Dim strSQL As String = ""
            ' The street list returns SIGLA and DENOMINACION for one delegation and municipality.
            ' Both numbers are concatenated directly into the SQL text.
            strSQL = "SELECT SIGLA, DENOMINACION FROM VIA WHERE DELEGACION=" & Delegacion & "  AND MUNICIPIO=" & Municipio & " ORDER BY DENOMINACION ASC"
            Return modRutinasOracle.ejecutaQuery(strSQL, G_Paquete.ODBCAlfaConnector, 0, False)
        Catch ex As Exception
            ShowError("ListaMunicipios", ex, True)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Appends a dBASE field definition to campos for each DataTable column whose type can be
    ''' mapped. Each definition is added under the original column name as its key, so the caller
    ''' can match fields back to columns. It returns True on success and False after an error, and
    ''' campos may already hold some fields when it fails.
    ''' </summary>
    Public Function CopiaEstructuraDT(ByVal dtDatos As DataTable, ByRef campos As CatObjects.Collection, Optional conFeatureID As Boolean = False) As Boolean
        Try
            For Each dc As DataColumn In dtDatos.Columns
                Dim campo As CatObjects.dBASEField
                campo = New CatObjects.dBASEField
                campo.FieldName = dc.ColumnName
                ' NINTERNO is kept only when conFeatureID is True, while GEOM and VPD are always
                ' left out. All three checks ignore case.
                If (UCase(campo.FieldName) = "NINTERNO" And conFeatureID) Or (UCase(campo.FieldName) <> "NINTERNO" And UCase(campo.FieldName) <> "GEOM" And UCase(campo.FieldName) <> "VPD") Then
                    Select Case UCase(dc.DataType.Name)
                        ' Floating and decimal columns become numeric 10.2, and the integer widths
                        ' 5, 10 and 12 grow with the size of the source type.
                        Case "DOUBLE", "SINGLE", "DECIMAL"
                            campo.FieldType = "N"
                            campo.Fieldlen = 10
                            campo.FieldDec = 2
                        Case "INT16"
                            campo.FieldType = "N"
                            campo.Fieldlen = 5
                            campo.FieldDec = 0
                        Case "INT32"
                            campo.FieldType = "N"
                            campo.Fieldlen = 10
                            campo.FieldDec = 0
                        Case "INT64"
                            campo.FieldType = "N"
                            campo.Fieldlen = 12
                            campo.FieldDec = 0
                        Case "STRING"
                            campo.FieldType = "C"
                            campo.Fieldlen = dc.MaxLength
                            ' A MaxLength of zero or less means the column has no declared limit.
                            ' The width is then the longest value in any row, with at least 1. For
                            ' example, rows "ab", "abcd" and DBNull give a width of 4, because nvl
                            ' turns DBNull into "".
                            If campo.Fieldlen <= 0 Then
                                Dim tam As Integer = campo.Fieldlen
                                If tam < 1 Then tam = 1
                                campo.Fieldlen = tam
                                For Each dr As DataRow In dtDatos.Rows
                                    If Len(CStr(nvl(dr.Item(dc.ColumnName), ""))) > tam Then
                                        tam = Len(CStr(dr.Item(dc.ColumnName)))
                                    End If
                                Next
                                campo.Fieldlen = tam
                            End If
                            campo.FieldDec = 0
                        ' Dates are stored as 25-character text rather than as a dBASE date type.
                        Case "DATETIME"
                            campo.FieldType = "C"
                            campo.Fieldlen = 25
                            campo.FieldDec = 0
                        ' Object and unrecognised types are dropped by setting campo to Nothing,
                        ' which the check below skips.
                        Case "OBJECT"
                            campo = Nothing
                        Case Else
                            campo = Nothing
                    End Select
                    If campo IsNot Nothing Then
                        ' Only names longer than nine characters are shortened and checked against
                        ' the fields already in campos. Shorter names are added as they are.
                        If campo.FieldName.Length > 9 Then
                            campo.FieldName = Left(campo.FieldName, 9)
                            Dim encontrado As Boolean = False
                            For Each existente As Object In campos
                                If campo.FieldName = existente.fieldname Then
                                    encontrado = True
                                    Exit For
                                End If
                            Next
                            ' On a clash the ninth character is replaced by a digit from 2 upward
                            ' until a free name is found. For example, "SUPERFICIE_A" and
                            ' "SUPERFICIE_B" both become "SUPERFICI", so the second becomes
                            ' "SUPERFIC2".
                            If encontrado = True Then
                                Dim contName As Integer = 2
                                Do
                                    campo.FieldName = Left(campo.FieldName, 8) & Trim(contName)
                                    encontrado = False
                                    For Each existente As Object In campos
                                        If campo.FieldName = existente.fieldname Then
                                            encontrado = True
                                            Exit For
                                        End If
                                    Next
                                    If encontrado = False Then Exit Do
                                    contName = contName + 1
                                Loop Until contName > 9
                            End If
                        End If
                        campos.Add(campo, dc.ColumnName, "")
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            ShowError("CopiaEstructuraDT", ex, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads an integer as yyyymmdd. For example, 20210305 gives year 2021, month 3, day 5.
    ''' </summary>
    Public Function GetFechaDate(FechaNum As Integer) As Date
        Try
            Dim fecha As String
            fecha = CStr(FechaNum)



            ' A seven-digit number gets a leading zero so the fixed substring offsets still line
            ' up.
            If fecha.Length = 7 Then fecha = "0" & fecha
            Dim mes As Integer
            Dim dia As Integer
            Dim ano As Integer

            mes = fecha.Substring(4, 2)
            dia = fecha.Substring(6, 2)

            ano = fecha.Substring(0, 4)

            ' An impossible month or day makes the Date constructor throw, which ends in the Catch
            ' below.
            Return New Date(ano, mes, dia)
        Catch ex As Exception
            ShowError("GetFechaDate", ex, False)
            ' Nothing for a Date returns its default value, 1/1/0001, rather than a null.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a yyyymmdd integer from the short date string. It expects day, month and year
    ''' separated by "/".
    ''' </summary>
    Public Function GetDateFechaNum(ByVal fecha As Date) As Integer
        Try

            Dim sFecha As String = fecha.ToShortDateString
            ' The two calls take the day and then the month, and whatever is left in sFecha is
            ' used as the year. For example, "05/03/2021" becomes "2021" & "03" & "05", which is
            ' 20210305.
            Dim dia As String = GetFirstWord(sFecha, "/", True)
            Dim mes As String = GetFirstWord(sFecha, "/", True)
            Dim ano As String = sFecha

            ' CInt drops nothing here only if the pieces are all digits. Any other text throws,
            ' and the function returns -1.
            Return CInt(ano & mes & dia)
        Catch ex As Exception
            ShowError("GetDateFechaNum", ex, True)
            Return -1
        End Try

    End Function


End Module
