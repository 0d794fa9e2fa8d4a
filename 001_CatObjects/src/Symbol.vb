' Holds the drawing settings of a symbol and turns them into and back from a text of fields
' separated by "^". The constructor that takes text reads the fields in a fixed order, and
' GetAEPString writes them in that same order, so the two must change together. A line symbol
' whose style field is 5 or more has that value held in a Ferrocarril object in Custom, and
' GetAEPString writes it back into the same slot.
Imports System.Drawing
Imports CatObjects.General
Public Class Symbol
    Private mvarCenterOnAscent As Boolean  'local copy
    Private mvarCharacterIndex As Integer  'local copy
    Private mvarColor As Integer  'local copy
    Private mvarCustom As Object  'local copy
    Private mvarFont As Drawing.Font  'local copy
    Private mvarOutline As Boolean  'local copy
    Private mvarOutlineColor As Integer  'local copy
    Private mvarRotation As Double  'local copy
    Private mvarSize As Integer  'local copy
    Private mvarStyle As Integer  'local copy
    Private mvarSymbolType As SymbolTypeConstants  'local copy
    Public Sub New()
        mvarCenterOnAscent = False
        mvarCharacterIndex = 53
        mvarColor = 35248742
        ' Bold 8.25 Arial measured in pixels; the text constructor keeps this style and unit.
        Dim mvarFont As New Drawing.Font("Arial", 8.25!, FontStyle.Bold, GraphicsUnit.Pixel)
        Me.mvarFont = mvarFont
        Outline = True
        mvarSymbolType = SymbolTypeConstants.moFillSymbol
    End Sub

    ''' <summary>
    ''' Field order is color, font name, font size, symbol type, style, outline color, size, outline
    ''' flag, character index, rotation. Each GetFirstWord call is relied on to yield the next
    ''' field. An empty text leaves the defaults from New().
    ''' </summary>
    Public Sub New(AEPString As String)
        Me.New()

        If AEPString <> "" Then
            ' Val reads the leading number and gives 0 for text that is not numeric.
            mvarColor = Val(GetFirstWord(AEPString, "^", True))
            ' Arguments are evaluated left to right, so the font name is read before the size.
            ' The text holds no style or unit, so those of the font from New() are kept.
            Dim mvarFont As New Drawing.Font(GetFirstWord(AEPString, "^", True), Val(GetFirstWord(AEPString, "^", True)), Me.mvarFont.Style, Me.mvarFont.Unit)
            Me.mvarFont = mvarFont
            mvarSymbolType = Val(GetFirstWord(AEPString, "^", True))
            Dim aux As Integer = Val(GetFirstWord(AEPString, "^", True))
            ' With a line symbol and field 6, the buffer gets tieLength 2 and TipoTerminador 6;
            ' with field 5, tieLength stays 5.
            If mvarSymbolType = SymbolTypeConstants.moLineSymbol And aux >= 5 Then
                Dim buffer As New Ferrocarril
                buffer.tieLength = 5
                If aux = 6 Then buffer.tieLength = 2
                buffer.tieSpacing = 0
                buffer.TipoTerminador = aux
                mvarCustom = buffer
                ' Style is left at 0 because the value is kept in the Ferrocarril object instead.
                mvarStyle = 0
            Else
                mvarStyle = aux
            End If

            mvarOutlineColor = Val(GetFirstWord(AEPString, "^", True))
            mvarSize = Val(GetFirstWord(AEPString, "^", True))
            ' Only the value 1 turns the outline on; any other number turns it off.
            mvarOutline = (Val(GetFirstWord(AEPString, "^", True)) = 1)
            mvarCharacterIndex = Val(GetFirstWord(AEPString, "^", True))
            mvarRotation = Val(GetFirstWord(AEPString, "^", True))
        End If

    End Sub
    Public Property CenterOnAscent() As Boolean
        Get
            CenterOnAscent = mvarCenterOnAscent
        End Get
        Set(value As Boolean)
            mvarCenterOnAscent = value
        End Set
    End Property

    Public Property CharacterIndex() As Integer
        Get
            CharacterIndex = mvarCharacterIndex
        End Get
        Set(value As Integer)
            mvarCharacterIndex = value
        End Set
    End Property

    Public Property Color() As Integer
        Get
            Color = mvarColor
        End Get
        Set(value As Integer)
            mvarColor = value
        End Set
    End Property

    Public Property Custom() As Object
        Get
            Custom = mvarCustom
        End Get
        Set(value As Object)
            mvarCustom = value
        End Set
    End Property


    Public Property Font() As Drawing.Font
        Get
            Font = mvarFont
        End Get
        Set(value As Drawing.Font)
            mvarFont = value
        End Set
    End Property

    Public Property Outline() As Boolean
        Get
            Outline = mvarOutline
        End Get
        Set(value As Boolean)

            mvarOutline = value
        End Set
    End Property


    Public Property OutlineColor() As Integer
        Get
            OutlineColor = mvarOutlineColor
        End Get
        Set(value As Integer)
            mvarOutlineColor = value
        End Set
    End Property

    Public Property Rotation() As Double
        Get
            Rotation = mvarRotation
        End Get
        Set(value As Double)
            mvarRotation = value
        End Set
    End Property

    Public Property Size() As Integer
        Get
            Size = mvarSize
        End Get
        Set(value As Integer)
            mvarSize = value
        End Set
    End Property


    Public Property Style() As Integer
        Get
            Style = mvarStyle
        End Get
        Set(value As Integer)
            mvarStyle = value
        End Set
    End Property

    Public Property SymbolType() As SymbolTypeConstants
        Get
            SymbolType = mvarSymbolType
        End Get
        Set(value As SymbolTypeConstants)
            mvarSymbolType = value
        End Set
    End Property

    ''' <summary>
    ''' CenterOnAscent is not written, so it comes back as False when the text is read again.
    ''' </summary>
    Function GetAEPString() As String
        GetAEPString = ""
        GetAEPString = GetAEPString & mvarColor & "^"
        GetAEPString = GetAEPString & mvarFont.Name & "^"
        ' Str uses a period as the decimal separator and adds a leading space to positive numbers;
        ' Val ignores that space when the text is read back.
        GetAEPString = GetAEPString & Str(mvarFont.Size) & "^"
        GetAEPString = GetAEPString & mvarSymbolType & "^"
        ' With a custom object present, its TipoTerminador goes in the style slot, which on
        ' reading gives 5 or more and rebuilds the object for a line symbol.
        If mvarCustom Is Nothing Then
            GetAEPString = GetAEPString & mvarStyle & "^"
        Else
            With CType(mvarCustom, Ferrocarril)
                GetAEPString = GetAEPString & Trim(CStr(.TipoTerminador)) & "^"
            End With
        End If
        GetAEPString = GetAEPString & mvarOutlineColor & "^"
        GetAEPString = GetAEPString & mvarSize & "^"
        GetAEPString = GetAEPString & IIf(mvarOutline, "1", "0") & "^"
        GetAEPString = GetAEPString & mvarCharacterIndex & "^"
        ' Rotation is the last field, so the text has no trailing "^".
        GetAEPString = GetAEPString & Str(mvarRotation)
    End Function
End Class
