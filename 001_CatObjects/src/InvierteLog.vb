' Declares the shared enumerations and the point and envelope structures that CatObjects code uses
' for alignment, colours, connections, field and shape types, drawing styles and search methods.
' Most members carry explicit numbers. Many are aliases that reuse another member's value, so
' several names can hold the same number and compare equal once assigned. Numbers also line up
' across enums in places: field types 21 to 24 match shape types 21 to 24. The structures are
' plain groups of doubles with no checks of their own.
Imports CatObjects
''' <summary>
''' The cat names alias mo values, and two of them collide. catMiddleLeft and catMiddleRight both
''' equal moAlignCenter, 5, so once stored they cannot be told apart, and a test for one is also
''' True for the other.
''' </summary>
Public Enum AlignmentConstants
    moAlignBaseline = 6
    moAlignBottom = 2
    moAlignCenter = 5
    moAlignLeft = 3
    moAlignRight = 4
    moAlignTop = 1
    catTopLeft = moAlignTop
    catMiddleLeft = moAlignCenter
    catBottomLeft = moAlignBottom
    ''' <summary>
    ''' LeeTextosDXF stores DXF horizontal justification 0, 1 and 2 (left, centre, right) as
    ''' catCenter, catMiddleRight and catMiddleCenter, and anchors the text at its start, middle and
    ''' end for them. The values follow that, not the names.
    ''' </summary>
    catCenter = moAlignLeft
    catMiddleRight = moAlignCenter
    catMiddleCenter = moAlignRight
End Enum
Public Enum CodePageConstants
    moDefaultCodePage = 0
    moOemCodePage = 1
    moAnsiCodePage = 2
End Enum
''' <summary>
''' Values are Windows colour integers in &amp;HBBGGRR order, with red in the low byte. For example,
''' moRed is &amp;HFF and moBlue is &amp;HFF0000, while moOrange, &amp;H80FF, is red &amp;HFF with
''' green &amp;H80 and no blue.
''' </summary>
Public Enum ColorConstants
    moBlack = &H0
    moRed = &HFF
    moGreen = &HFF00
    moBlue = &HFF0000
    moMagenta = &HFF00FF
    moCyan = &HFFFF00
    moWhite = &HFFFFFF
    moLightGray = &HC0C0C0
    moDarkGray = &H404040
    moGray = &H808080
    moPaleYellow = &HD0FFFF
    moLightYellow = &H80FFFF
    moYellow = &HFFFF
    moLimeGreen = &HC0DCC0
    moTeal = &H808040
    moDarkGreen = &H4000
    moMaroon = &H80
    moPurple = &H800080
    moOrange = &H80FF
    moKhaki = &H6B97A7
    MoOlive = &H8080
    moBrown = &H404080
    moNavy = &H804000
End Enum
Public Enum ConectionType
    catSDE = 0
    catOracleDirect = 1
    CatSDO = 2
    CatShapefile = 3
    CatDXF = 4
    CatKML = 5
    catGDAL = 6
End Enum
Public Enum ConnectionErrorConstants
    moNoError = 0
    moUnknownError = 1
    moAccessDenied = 2
    moInvalidUser = 3
    moNetworkTimeout = 4
    moInvalidDatabase = 5
    moTasksExceeded = 6
    moFileNotFound = 7
    moInvalidDirectory = 8
    moHostUnknown = 9
End Enum
''' <summary>
''' Automatico is -1, the number Visual Basic gives True, so True converted to this enum yields
''' Automatico rather than Visible, while False, 0, yields Invisible.
''' </summary>
Public Enum EstadosVisibilidad
    Automatico = -1
    Visible = 1
    Invisible = 0
End Enum
''' <summary>
''' Every alias reduces to one of the base codes, so adVarChar, dBaseString, FIELDTYPE_STRING and
''' GEN_STR all equal moString, 8.
''' </summary>
Public Enum FieldTypeConstants
    moBoolean = 11
    moDate = 7
    moDouble = 5
    moLine = 22
    moLong = 3
    moNone = 0
    moPoint = 21
    moPoints = 24
    moPolygon = 23
    moString = 8
    FIELDTYPE_INTEGER = moLong
    FIELDTYPE_DOUBLE = moDouble
    FIELDTYPE_STRING = moString
    FIELDTYPE_DATE = moDate
    adInteger = moLong
    adReal = moDouble
    adVarChar = moString
    dBaseInteger = moLong
    dBaseNumber = moDouble
    dBaseString = moString
    dBaseBoolean = moBoolean
    dBaseDate = moDate
    cgTypeLongInteger = moLong
    CgTypeDoubleFloat = moDouble
    ''' <summary>
    ''' 17 is the VARIANT code for Byte, beside 3, 5, 7, 8 and 11 above. No TableDesc in CatObjects
    ''' sets it.
    ''' </summary>
    GEN_BYTE = 17
    GEN_LONG = moLong
    GEN_STR = moString
    GEN_BOOL = moBoolean
    GEN_DATE = moDate
    ''' <summary>
    ''' The ecw shape aliases equal moPoint 21, moLine 22 and moPolygon 23, the same numbers as
    ''' moShapeTypePoint, moShapeTypeLine and moShapeTypePolygon in ShapeTypeConstants.
    ''' </summary>
    ecwPointShape = moPoint
    ecwPolylineShape = moLine
    ecwPolygonShape = moPolygon
End Enum
Public Enum FillStyleConstants
    moSolidFill = 0
    moTransparentFill = 1
    moHorizontalFill = 2
    moVerticalFill = 3
    moUpwardDiagonalFill = 4
    moDownwardDiagonalFill = 5
    mocrossFill = 6
    moDiagonalCrossFill = 7
    moLightGrayFill = 8
    moGrayFill = 9
    moDarkGrayFill = 10
End Enum
Public Enum FilterOrderConstants
    moAttributeFirst = 0
    moShapeFirst = 1
    moOptimize = 2
End Enum
Public Enum ImageCatalogConstants
    moOpenImagesInDisplay = 0
    moOpenAllImages = 1
    moOpenOneImage = 2
End Enum
Public Enum LayerTypeConstants
    moMapLayer = 0
    momoImageLayer = 1
End Enum
Public Enum LineStyleConstants
    moSolidLine = 0
    moDashLine = 1
    moDotLine = 2
    moDashDotLine = 3
    moDashDotDotLine = 4
End Enum
Public Enum MarkerStyleConstants
    moCircleMarker = 0
    moSquareMarker = 1
    moTriangleMarker = 2
    moCrossMarker = 3
    moTrueTypeMarker = 4
End Enum
Public Enum MousePointerConstants
    moDefault = 0
    moArrow = 1
    moCross = 2
    moIbeam = 3
    moIconPointer = 4
    moSizePointer = 5
    moSizeNESW = 6
    moSizeNS = 7
    moSizeNWSE = 8
    moSizeWE = 9
    moUpArrow = 10
    moHourglass = 11
    moNoDrop = 12
    moArrowHourglass = 13
    moArrowQuestion = 14
    moSizeAll = 15
    moZoom = 50
    moZoomIn = 51
    moZoomOut = 52
    moPan = 53
    moPanning = 54
    moIdentify = 55
    moLabel = 56
    moHotLink = 57
    moPencil = 58
End Enum
Public Enum SearchMethodConstants
    moExtentOverlap = 0
    moCommonPoint = 1
    moLineCross = 2
    moCommonLine = 3
    moCommonPointOrLineCross = 4
    moEdgeTouchOrAreaIntersect = 5
    moAreaIntersect = 6
    moareaIntersectNoEdgeTouch = 7
    moContainedBy = 8
    moContaining = 9
    moContainingByNoEdgeTouch = 10
    moContainingNoEdgeTouch = 11
    moPointinPolygon = 12
    moCentroidInPolygon = 13
    moidentical = 14
    ''' <summary>
    ''' INTERSECT, loIntersect and G_INTERSECT are other names for moAreaIntersect, 6, and none of
    ''' them selects a search method of its own.
    ''' </summary>
    INTERSECT = moAreaIntersect
    loIntersect = moAreaIntersect
    G_INTERSECT = moAreaIntersect
End Enum
''' <summary>
''' Two corners of a box in doubles; the structure does not keep MinX at or below MaxX, so whoever
''' fills it sets that order.
''' </summary>
Public Structure SgShapeEnvelope
    Dim MinX As Double
    Dim MinY As Double
    Dim MaxX As Double
    Dim MaxY As Double
End Structure
''' <summary>
''' Unset members of a structure start at zero, so a point given only X and Y carries Z = 0 and M =
''' 0.
''' </summary>
Public Structure SgShapePoint
    Dim X As Double
    Dim Y As Double
    Dim Z As Double
    Dim M As Double
End Structure
Public Structure SgSimpleShapePoint
    Dim X As Double
    Dim Y As Double
End Structure
Public Enum ShapeTypeConstants
    moShapeTypeEllipse = 26
    moShapeTypeLine = 22
    moShapeTypeMultipoint = 24
    moShapetypeMultiPolygon = 53
    moShapeTypePoint = 21
    moShapeTypePolygon = 23
    moShapeTypeRectangle = 25
    ''' <summary>
    ''' Shapefile type codes. No CatObjects shape reports them, so a test against them is False and
    ''' the whole shape goes on to ficheroShapes.WriteShape.
    ''' </summary>
    shpPoint = 1
    shpPolygon = 5
    EsriShapeTypeMultiPatch = 31
End Enum
Public Enum StringsOrderConstants
    moLexicalOrderAscending = 0
    moLexicalOrderDescending = 1
    moAsciiOrderAscending = 2
    moAsciiOrderDescending = 3
    ''' <summary>
    ''' ORDER_ASC is moLexicalOrderAscending under another name, value 0, which is also what an
    ''' unset StringsOrderConstants variable holds.
    ''' </summary>
    ORDER_ASC = moLexicalOrderAscending
End Enum
Public Enum SymbolTypeConstants
    moPointSymbol = 0
    moLineSymbol = 1
    moFillSymbol = 2
End Enum
''' <summary>
''' TTGGSS codes for Tramifica.AddPoliLinea and GetPolilinea, as the same calls elsewhere pass them:
''' the subject goes in as 3, the cutting outline as 1, and polyline 0 is read back.
''' </summary>
Public Enum TipoLinea
    plTramificada = 0
    plCorta = 1
    plTramificar = 3
End Enum
''' <summary>
''' Numbering starts at 1, so a TIPO_SHAPE variable left at its default, 0, equals none of the four
''' members.
''' </summary>
Public Enum TIPO_SHAPE
    TIPO_LINEA = 1
    TIPO_PUNTO = 2
    TIPO_TEXTO = 3
    TIPO_POLIGONO = 4
End Enum
