''' <summary>
''' Enumerations of numeric codes for field and shape types, colours, visibility, marker, fill and
''' line styles, alignment, filter order, code pages, connection errors, image catalogue modes and
''' data source kinds; the triangle shapefile writer, for example, sets moPolygon as its shape type.
''' </summary>
Public Enum FieldTypeConstants
    moNone = 0
    moLong = 3
    moDouble = 5
    moString = 8
    moDate = 7
    moBoolean = 11
    moPoint = 21
    moLine = 22
    moPolygon = 23
    moPoints = 24
End Enum

''' <summary>
''' Each colour is an integer with red in the lowest byte, green in the next and blue in the third:
''' moRed is 255, moGreen 255 × 256 = 65280 and moBlue 255 × 65536 = 16711680.
''' </summary>
Public Enum ColorConstants
    moBlack = 0
    moRed = 255
    moGreen = 65280
    moBlue = 16711680
    moMagenta = 16711935
    moCyan = 16776960
    moWhite = 16777215
    moLightGray = 12632256
    moDarkGray = 4210752
    moGray = 8421504
    moPaleYellow = 13697023
    moLightYellow = 8454143
    moYellow = 65535
    moLimeGreen = 12639424
    moTeal = 8421440
    moDarkGreen = 16384
    moMaroon = 128
    moPurple = 8388736
    moOrange = 33023
    moKhaki = 7051175
    MoOlive = 32896
    moBrown = 4210816
    moNavy = 8404992
End Enum
''' <summary>
''' Invisible is 0, so a variable of this type that is never assigned reads as Invisible; Automatico
''' is -1.
''' </summary>
Public Enum EstadosVisibilidad
    Automatico = -1
    Visible = 1
    Invisible = 0
End Enum
Public Enum MarkerStyleConstants
    moCircleMarker = 0
    moSquareMarker = 1
    moTriangleMarker = 2
    moCrossMarker = 3
    moTrueTypeMarker = 4
End Enum
Public Enum LayerTypeConstants
    moMapLayer = 0
    momoImageLayer = 1
End Enum

Public Enum FilterOrderConstants
    moAttributeFirst = 0
    moShapeFirst = 1
    moOptimize = 2
End Enum

Public Enum CodePageConstants
    moDefaultCodePage = 0
    moOemCodePage = 1
    moAnsiCodePage = 2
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

Public Enum LineStyleConstants
    moSolidLine = 0
    moDashLine = 1
    moDotLine = 2
    moDashDotLine = 3
    moDashDotDotLine = 4
End Enum

''' <summary>
''' Values are explicit and not in declaration order, so the numbers, not the positions, are what
''' any stored or compared value depends on.
''' </summary>
Public Enum AlignmentConstants
    moAlignBaseline = 6
    moAlignBottom = 2
    moAlignCenter = 5
    moAlignLeft = 3
    moAlignRight = 4
    moAlignTop = 1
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
Public Enum ImageCatalogConstants
    moOpenImagesInDisplay = 0
    moOpenAllImages = 1
    moOpenOneImage = 2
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
