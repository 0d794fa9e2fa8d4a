''' <summary>
''' Holds the settings for labelling map features: the field that supplies label text, a default
''' text symbol, placement flags, and background, duplicate and masking options. Each property only
''' reads or writes its own private field, with no checks or side effects.
''' </summary>
Public Class LabelPlacer
    Private mvarTextSymbol As CatObjects.TextSymbol
    Private mvarField As String
    Private mvarPlaceAbove As Boolean
    Private mvarPlaceBelow As Boolean
    ''' <summary>
    ''' PlaceAbove, PlaceBelow and PlaceOn are independent flags, and nothing here stops several
    ''' being set at once or all being left False, so code that reads them must decide what that
    ''' combination means.
    ''' </summary>
    Private mvarPlaceOn As Boolean
    Private mvarDrawBackground As Boolean
    Private mvarAllowDuplicates As Boolean
    Private mvarMaskLabels As Boolean
    ''' <summary>
    ''' Colour kept as a plain Integer with no range check; it stays zero until MaskColor is set.
    ''' </summary>
    Private mvarMaskColor As Integer

    ''' <summary>
    ''' The field name is stored as given; Nothing or an empty string is accepted.
    ''' </summary>
    Public Property Field() As String
        Get
            Field = mvarField
        End Get
        Set(ByVal Value As String)
            mvarField = Value
        End Set
    End Property

    Public Property defaultSymbol() As TextSymbol
        Get
            defaultSymbol = mvarTextSymbol
        End Get
        Set(ByVal Value As TextSymbol)
            mvarTextSymbol = Value
        End Set
    End Property

    Public Property PlaceAbove() As Boolean
        Get
            PlaceAbove = mvarPlaceAbove
        End Get
        Set(ByVal Value As Boolean)
            mvarPlaceAbove = Value
        End Set
    End Property

    Public Property PlaceBelow() As Boolean
        Get
            PlaceBelow = mvarPlaceBelow
        End Get
        Set(ByVal Value As Boolean)
            mvarPlaceBelow = Value
        End Set
    End Property

    Public Property PlaceOn() As Boolean
        Get
            PlaceOn = mvarPlaceOn
        End Get
        Set(ByVal Value As Boolean)
            mvarPlaceOn = Value
        End Set
    End Property

    Public Property DrawBackground() As Boolean
        Get
            DrawBackground = mvarDrawBackground
        End Get
        Set(ByVal Value As Boolean)
            mvarDrawBackground = Value
        End Set
    End Property


    Public Property AllowDuplicates() As Boolean
        Get
            AllowDuplicates = mvarAllowDuplicates
        End Get
        Set(ByVal Value As Boolean)
            mvarAllowDuplicates = Value
        End Set
    End Property

    Public Property MaskLabels() As Boolean
        Get
            MaskLabels = mvarMaskLabels
        End Get
        Set(ByVal Value As Boolean)
            mvarMaskLabels = Value
        End Set
    End Property

    Public Property MaskColor() As Integer
        Get
            MaskColor = mvarMaskColor
        End Get
        Set(ByVal Value As Integer)
            mvarMaskColor = Value
        End Set
    End Property

End Class
