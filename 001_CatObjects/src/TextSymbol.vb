''' <summary>
''' Carries the display settings for a text label (color, font, height, rotation, fitting and
''' alignment) as properties over fields that already hold defaults, so a new instance can be used
''' without setting anything.
''' </summary>
Public Class TextSymbol
    ''' <summary>
    ''' Color is a single Int32 that starts at 0, and the class does not split it into channels.
    ''' </summary>
    Private mvarColor As Int32 = 0
    Private mvarFitted As Boolean = False
    ''' <summary>
    ''' Each new instance builds its own 8.25-point Arial Font object as the default.
    ''' </summary>
    Private mvarFont As New System.Drawing.Font("Arial", 8.25!)
    ''' <summary>
    ''' Starts at 0, and no unit or range is enforced here.
    ''' </summary>
    Private mvarHeight As Double = 0
    ''' <summary>
    ''' By default, text is centered horizontally and sits on the baseline vertically.
    ''' </summary>
    Private mvarHorizontalAlignment As AlignmentConstants = AlignmentConstants.moAlignCenter
    ''' <summary>
    ''' Starts at 0 and is stored as given, with no normalizing into a range.
    ''' </summary>
    Private mvarRotation As Double = 0
    Private mvarVerticalalignment As AlignmentConstants = AlignmentConstants.moAlignBaseline
    Public Property Color() As Int32
        Get
            Color = mvarColor
        End Get
        Set(ByVal value As Int32)
            mvarColor = value
        End Set
    End Property


    Public Property Fitted() As Boolean
        Get
            Fitted = mvarFitted
        End Get
        Set(ByVal value As Boolean)
            mvarFitted = value
        End Set
    End Property

    Public Property Font() As System.Drawing.Font
        Get
            Font = mvarFont
        End Get
        Set(ByVal value As System.Drawing.Font)
            mvarFont = value
        End Set
    End Property
    Public Property Height() As Double
        Get
            Height = mvarHeight
        End Get
        Set(ByVal value As Double)
            mvarHeight = value
        End Set
    End Property

    Public Property HorizontalAlignment() As AlignmentConstants
        Get
            HorizontalAlignment = mvarHorizontalAlignment
        End Get
        Set(ByVal value As AlignmentConstants)
            mvarHorizontalAlignment = value
        End Set
    End Property

    Public Property Rotation() As Double
        Get
            Rotation = mvarRotation
        End Get
        Set(ByVal value As Double)
            mvarRotation = value
        End Set
    End Property


    Public Property Verticalalignment() As AlignmentConstants
        Get
            Verticalalignment = mvarVerticalalignment
        End Get
        Set(ByVal value As AlignmentConstants)
            mvarVerticalalignment = value
        End Set
    End Property

End Class
