Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Xml.Schema
Imports Newtonsoft.Json.Linq
Imports System.Runtime.Serialization

''' <summary>
''' Clase base de la que se derivan todos los tipos de objetos espaciales
''' Point, MultiPoint, Line, Polygon, Multipolygon y Rectangle
''' </summary>
<JsonConverter(GetType(ShapeConverter))>
<TypeConverter(GetType(ShapeTypeConverter))>
Public MustInherit Class Shape
    Implements IXmlSerializable

    Private mvarParts As Parts

    ''' <summary>
    ''' Nombre descriptivo del tipo de Shape (Point, Rectangle, Line, etc)
    ''' </summary>
    ''' <remarks>Normalmente, habrá una Clase Shape que actuará como base de donde derivarán los distintos objetos (Point, Rectangle, Polygon, etc).
    '''  La propiedad type indica qué tipo de objeto es: Point, Rectangle, Polygon, etc.
    '''  Dentro de la clase derivada (ej Point) la propiedad type devolverá el valor "Point".</remarks>
    Public MustOverride Property type As String

    ''' <summary>
    ''' Geometry type constants. 
    ''' 0 Invalid
    ''' 1 Point
    ''' 3 Line
    ''' 5 Polygon
    ''' 8 MultiPoint
    ''' 11 MultiLine
    ''' 13 MultiPolygon 
    ''' </summary>
    Public MustOverride ReadOnly Property ShapeType As ShapeTypeConstants

    ''' <summary>
    ''' retorna la información del Shape en formato servidor para updates e inserts.
    ''' </summary>
    ''' <returns>Information of Shape in server format</returns>
    ''' 
    Public MustOverride Function ToText() As String

    ''' <summary>
    ''' Obtiene la distancia geométrica a otro shape.
    ''' </summary>
    ''' <param name="Shape">Shape al que se requiere la distancia</param>
    ''' <returns>Distancia en las unidades de la proyección en que se encuentra</returns>
    ''' <remarks>Si la proyección es UTM 23N, devolverá metros. En cartesianas las unidades que haya definidos</remarks>
    Public MustOverride Function DistanceTo(ByVal Shape As Shape) As Double

    ''' <summary>
    ''' Protected, so only derived shape classes can be instantiated.
    ''' </summary>
    Protected Sub New()


    End Sub

    ''' <summary>
    ''' Clipboard text is the line SHAPE followed by ToText. Windows Forms clipboard access
    ''' requires an STA thread.
    ''' </summary>
    Public Overridable Sub SetClipboard()
        Clipboard.SetText("SHAPE" & General.vbCrLf & ToText)
    End Sub

    ''' <summary>
    ''' Obtiene el Extent (o rectángulo contenedor) del shape
    ''' </summary>
    ''' <returns>El rectangulo contenedor del Shape</returns>
    ''' <remarks>En el caso de un punto, el Extent es el propio punto
    ''' En el caso de todas las demás formas (Line, multiline, polygon, multipolygon o rectangle) el extent es su envolvente rectangular. </remarks>
    Overridable ReadOnly Property Extent As Rectangle
        Get
            ' A point gives a zero-size rectangle at its own location. A rectangle returns the
            ' same instance, not a copy. Any other type, or any failure, ends in the generic
            ' exception below, which replaces the original one.
            Try
                Select Case ShapeType
                    Case ShapeTypeConstants.moShapeTypePoint
                        Dim E As New Rectangle
                        Dim rP As New Point
                        rP = DirectCast(Me, Point)
                        With E

                            .Left = rP.X
                            .Right = rP.X
                            .Top = rP.Y
                            .Bottom = rP.Y
                        End With
                        Return E
                    Case ShapeTypeConstants.moShapeTypeRectangle
                        Return DirectCast(Me, Rectangle)
                    Case Else
                        Throw New Exception("Tipo no soportado: " & ShapeType)
                End Select
            Catch
                Throw New Exception("Error al generar la función Extent de: " & ShapeType)
            End Try


        End Get
    End Property

    ''' <summary>
    ''' Convierte la información del Shape a una cadena JSON con el formato GeoJSON. 
    ''' </summary>
    ''' <returns>Cadena JSON representando el Shape</returns>
    ''' <remarks></remarks>
    Public Function toJsonString() As String
        ' The JsonConverter attribute on Shape sends this through ShapeConverter, which
        ' produces a GeoJSON-style object with type and coordinates.
        Return JsonConvert.SerializeObject(Me)
    End Function

    ''' <summary>
    ''' Reconstruye un objeto Shape a partir de la cadena JSON generada por ToJsonString
    ''' </summary>
    ''' <param name="JsonString">Cadena JSON previamente generada por ToJsonString de un objeto Shape de un objeto Shape.</param>
    ''' <returns></returns>
    ''' <remarks>El objeto retornado debe ser convertido del tipo Shape al tipo concreto (Rectangle, Point, Polygon, etc)</remarks>
    Public Shared Function FromJsonString(JsonString As String) As Shape
        ' ShapeConverter picks the concrete class from the type member, so the result must be
        ' cast by the caller.
        Return JsonConvert.DeserializeObject(Of Shape)(JsonString)
    End Function

    ''' <summary>
    ''' Ya no se usa más. No hace nada más que retornar Nothing
    ''' </summary>
    ''' <returns>Nothing</returns>
    ''' <remarks></remarks>
    Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
        ' Returning Nothing is the usual value for IXmlSerializable.GetSchema.
        Return Nothing
    End Function

    ''' <summary>
    ''' no implementado
    ''' </summary>
    ''' <param name="reader"></param>
    ''' <remarks>No implementado</remarks>
    Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
        ' Shapes can be written to XML but never read back, so XmlSerializer deserialisation
        ' always fails here.
        Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' Serializa el objeto actual a un XML
    ''' </summary>
    ''' <param name="writer">XML al que se desea serializar</param>
    Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
        ' The element content is the ToText server format, not GeoJSON.
        writer.WriteString(ToText)
    End Sub

End Class

''' <summary>
''' Clase auxiliar que se usa para serializar todos los objetos derivados de Shape (Rectangle, Line, Polygon, etc) a JSON
''' </summary>
Public Class ShapeConverter
    Inherits JsonConverter
    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Matching is by exact type, so subclasses of these types are not claimed.
    ''' </summary>
    Public Overrides Function CanConvert(objectType As Type) As Boolean
        If objectType.Equals(GetType(Multipolygon)) Then
            Return True
        End If
        If objectType.Equals(GetType(Polygon)) Then
            Return True
        End If
        If objectType.Equals(GetType(Line)) Then
            Return True
        End If
        If objectType.Equals(GetType(Point)) Then
            Return True
        End If
        If objectType.Equals(GetType(Rectangle)) Then
            Return True
        End If

        If objectType.Equals(GetType(Shape)) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Every supported type writes only type and coordinates. Anything else throws
    ''' SerializationException.
    ''' </summary>
    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        Dim objectType As Type = value.GetType()
        If objectType = GetType(Multipolygon) Then
            Dim mp As Multipolygon = DirectCast(value, Multipolygon)
            Dim jo As New JObject()
            jo.Add("type", JToken.FromObject(mp.type))
            jo.Add("coordinates", JToken.FromObject(mp.coordinates))
            jo.WriteTo(writer)
        ElseIf objectType = GetType(Polygon) Then
            Dim mp As Polygon = DirectCast(value, Polygon)

            Dim jo As New JObject()
            jo.Add("type", JToken.FromObject(mp.type))
            jo.Add("coordinates", JToken.FromObject(mp.coordinates))
            jo.WriteTo(writer)
        ElseIf objectType = GetType(Rectangle) Then
            Dim mp As Rectangle = DirectCast(value, Rectangle)

            Dim jo As New JObject()
            jo.Add("type", JToken.FromObject(mp.type))
            jo.Add("coordinates", JToken.FromObject(mp.coordinates))
            jo.WriteTo(writer)
        ElseIf objectType = GetType(Line) Then
            Dim mp As Line = DirectCast(value, Line)

            Dim jo As New JObject()
            jo.Add("type", JToken.FromObject(mp.type))
            jo.Add("coordinates", JToken.FromObject(mp.coordinates))
            jo.WriteTo(writer)
        ElseIf objectType = GetType(Point) Then
            Dim mp As Point = DirectCast(value, Point)

            Dim jo As New JObject()
            jo.Add("type", JToken.FromObject(mp.type))
            jo.Add("coordinates", JToken.FromObject(mp.coordinates))
            jo.WriteTo(writer)
        Else
            Throw New SerializationException("El objeto no es ningún tipo soportado")
        End If

    End Sub

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object

        ' The object must contain a type member. Without it, type.ToString below throws.
        Dim jo As JObject = JObject.Load(reader)
        Dim type As JToken = jo.SelectToken("type")
        Dim coord As JToken = jo.SelectToken("coordinates")


        Select Case type.ToString
            Case "MultiPolygon"
                Dim mp As New Multipolygon()

                Dim multisCoord As List(Of List(Of List(Of List(Of Double)))) = coord.ToObject(Of List(Of List(Of List(Of List(Of Double)))))()
                mp.coordinates = multisCoord
                Return mp

            Case "Polygon"

                Dim mp As New Polygon()

                Dim polyCoord As List(Of List(Of List(Of Double))) = coord.ToObject(Of List(Of List(Of List(Of Double))))()
                mp.coordinates = polyCoord
                Return mp
            ' A MultiLineString is read back as a single Line. Each line string is parsed into
            ' a temporary Line, and that Line's first part is appended to mp in input order.
            Case "MultiLineString"

                Dim mp As New Line()

                Dim lCoord As List(Of List(Of List(Of Double))) = coord.ToObject(Of List(Of List(Of List(Of Double))))()
                For Each l As List(Of List(Of Double)) In lCoord
                    Dim lPart As New Line()
                    lPart.coordinates = l
                    mp.Parts.Add(lPart.Parts(0), "")
                Next

                Return mp
            Case "LineString"
                Dim mp As New Line()

                Dim lCoord As List(Of List(Of Double)) = coord.ToObject(Of List(Of List(Of Double)))()
                mp.coordinates = lCoord
                Return mp
            Case "Point"
                Dim mp As New Point
                Dim pCoord As List(Of Double) = coord.ToObject(Of List(Of Double))()
                mp.coordinates = pCoord
                Return mp
            ' No case reads a Rectangle, so a written rectangle is read back only if its type
            ' string matches one of these cases.
            Case Else
                Throw New SerializationException("El tipo de objeto " & type.ToString & " no es ningún tipo soportado")
        End Select

    End Function
End Class

''' <summary>
''' Lets designers and property grids turn a JSON string into a Shape.
''' </summary>
Friend Class ShapeTypeConverter
    Inherits TypeConverter

    ' Overrides the CanConvertFrom method of TypeConverter.
    ' The ITypeDescriptorContext interface provides the context for the
    ' conversion. Typically, this interface is used at design time to 
    ' provide information about the design-time container.
    Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
        ' Only strings are accepted here. Other source types go to the base converter.
        If sourceType = GetType(String) Then
            Return True ' we can convert a string to a ShapeType.
        End If


        ' Always call the base to see if it can perform the conversion.
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function


    ' Overrides the ConvertFrom method of TypeConverter.
    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object

        ' The string must be in the toJsonString format. The culture argument is not used.
        If TypeOf (value) Is String Then
            ' Create an Shape object based on the text value.
            Return Shape.FromJsonString(value.ToString)
        End If

        ' Always call the base to see if it can perform the conversion.
        Return MyBase.ConvertFrom(context, culture, value)
    End Function


End Class
