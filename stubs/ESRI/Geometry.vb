' Stand-in for ESRI ArcObjects' ESRI.ArcGIS.Geometry: the two names geomShapeLib.vb uses.
' There is no ArcObjects here; the shapes are CatObjects' own.
Namespace ESRI.ArcGIS.Geometry

    ''' <summary>
    ''' The callers compare this with CatObjects' ShapeType (ShapeTypeConstants) and pass it to
    ''' ShapeCreate2, which both take 23 for a polygon, so the member carries that code.
    ''' </summary>
    Public Enum esriGeometryType
        esriGeometryPolygon = 23
    End Enum

    ''' <summary>
    ''' A point read for its coordinates. An interface, as in ArcObjects, so that a shape's point
    ''' object converts to it where the caller declares one.
    ''' </summary>
    Public Interface Point
        ReadOnly Property X As Double
        ReadOnly Property Y As Double
    End Interface

End Namespace
