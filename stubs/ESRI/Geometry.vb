' Stand-in for ESRI ArcObjects' ESRI.ArcGIS.Geometry: the one name geomShapeLib.vb uses.
' There is no ArcObjects here; the shapes are CatObjects' own.
Namespace ESRI.ArcGIS.Geometry

    ''' <summary>
    ''' The callers compare this with CatObjects' ShapeType (ShapeTypeConstants) and pass it to
    ''' ShapeCreate2, which both take 23 for a polygon, so the member carries that code.
    ''' </summary>
    Public Enum esriGeometryType
        esriGeometryPolygon = 23
    End Enum

End Namespace
