''' <summary>
''' Keeps a set of break values and one Symbol per class, with both arrays indexed 0 to BreakCount.
''' Setting BreakCount reallocates both arrays, clears every break and gives every slot a new fill
''' symbol with default settings. It must therefore be set before Break values, SymbolType or
''' RampColors, which then edit the symbols in place. RampColors fills the symbol colours with an
''' even gradient between two colours.
''' </summary>
Public Class ClassBreaksRenderer
    Private mvarBreak() As Double 'copia local
    Private mvarBreakCount As Integer 'copia local
    Private mvarDrawBackGround As Boolean 'copia local
    Private mvarField As String 'copia local
    Private mvarSymbol As New Symbol 'copia local
    Private mvarSymbolType As SymbolTypeConstants 'copia local
    Private mvarTag As String 'copia local
    Private mvarColsymbol() As Symbol

    ''' <summary>
    ''' Starts with a single symbol so that Symbol(0), SymbolType and RampColors work before
    ''' BreakCount is set; the break array stays unallocated until then.
    ''' </summary>
    Public Sub New()
        mvarSymbol = New Symbol
        ReDim mvarColsymbol(0)
        mvarColsymbol(0) = New Symbol
    End Sub

    ''' <summary>
    ''' Reads and writes the array directly, so Index must be 0 to BreakCount, and BreakCount must
    ''' have been set first.
    ''' </summary>
    Default Public Property [Break](ByVal Index As Integer) As Double
        Get
            [Break] = mvarBreak(Index)
        End Get
        Set(value As Double)
            mvarBreak(Index) = value
        End Set
    End Property
    Public Property BreakCount() As Integer
        Get
            Return mvarBreakCount
        End Get
        Set(value As Integer)
            Dim font As System.Drawing.Font
            mvarBreakCount = value

            ' ReDim without Preserve drops earlier breaks and symbols; the arrays get BreakCount +
            ' 1 slots, so BreakCount 3 gives indexes 0 to 3.
            ReDim mvarBreak(mvarBreakCount)
            ReDim mvarColsymbol(mvarBreakCount)
            For i As Integer = 0 To mvarBreakCount
                ' A new Symbol and a new Font for each slot keep the slots from sharing one
                ' instance, so colouring one class leaves the others unchanged; mvarSymbol ends up
                ' as the last slot's symbol.
                mvarSymbol = New Symbol
                mvarSymbol.CenterOnAscent = False
                mvarSymbol.CharacterIndex = 53
                mvarSymbol.Color = 40129554
                mvarSymbol.Custom = Nothing
                font = New System.Drawing.Font("Arial", 10)
                mvarSymbol.Font = font
                mvarSymbol.Outline = False
                mvarSymbol.OutlineColor = 0
                mvarSymbol.Rotation = 0.0#
                mvarSymbol.Size = 0
                mvarSymbol.Style = 0
                mvarSymbol.SymbolType = SymbolTypeConstants.moFillSymbol
                mvarColsymbol(i) = mvarSymbol
            Next
        End Set
    End Property
    Public Property DrawBackGround() As Boolean
        Get
            Return mvarDrawBackGround
        End Get
        Set(value As Boolean)
            mvarDrawBackGround = value
        End Set
    End Property
    Public Property Field() As String
        Get
            Return mvarField
        End Get
        Set(value As String)
            mvarField = value
        End Set
    End Property
    Public ReadOnly Property Symbol(ByVal index As Integer) As Symbol
        Get
            Return mvarColsymbol(index)
        End Get
    End Property
    Public Property SymbolType() As SymbolTypeConstants
        Get
            Return mvarSymbolType
        End Get
        Set(value As SymbolTypeConstants)
            mvarSymbolType = value
            ' Applies the type to every slot, 0 to BreakCount inclusive.
            For i As Integer = 0 To mvarBreakCount
                mvarColsymbol(i).SymbolType = mvarSymbolType
            Next
        End Set
    End Property
    Public Property Tag() As String
        Get
            Return mvarTag
        End Get
        Set(value As String)
            mvarTag = value

        End Set
    End Property

    Public Sub RampColors(ByVal startColor As Integer, ByVal endColor As Integer)
        RampColors(ColorTranslator.FromOle(startColor), ColorTranslator.FromOle(endColor))
    End Sub
    Public Sub RampColors(ByVal startColor As System.Drawing.Color, ByVal endColor As System.Drawing.Color)
        Try
            ' Each step is the channel difference divided by BreakCount + 1 and rounded to
            ' Integer. For 0 to 255 with BreakCount 3 the step is 64, so slots 0 to 2 get 0, 64
            ' and 128, and the loop's 192 for slot 3 is replaced by the end colour below.
            Dim stepR As Integer = (CInt(endColor.R) - CInt(startColor.R)) / (mvarBreakCount + 1)
            Dim stepG As Integer = (CInt(endColor.G) - CInt(startColor.G)) / (mvarBreakCount + 1)
            Dim stepB As Integer = (CInt(endColor.B) - CInt(startColor.B)) / (mvarBreakCount + 1)
            Dim r As Integer = startColor.R
            Dim g As Integer = startColor.G
            Dim b As Integer = startColor.B


            For i As Integer = 0 To mvarBreakCount
                mvarColsymbol(i).Color = ColorTranslator.ToOle(Color.FromArgb(r, g, b))
                r = r + stepR
                g = g + stepG
                b = b + stepB
            Next i
            mvarColsymbol(mvarBreakCount).Color = ColorTranslator.ToOle(Color.FromArgb(endColor.R, endColor.G, endColor.B))

        Catch ex As Exception
            ' Errors are logged without a message box.
            ShowError("RampColors", ex, True)
        End Try

    End Sub


End Class
