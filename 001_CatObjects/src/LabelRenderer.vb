''' <summary>
''' Stores the settings for drawing text labels: names of data fields for the text, height,
''' rotation, offsets, level and symbol choice, a few drawing flags, and an indexed set of
''' TextSymbol objects. The symbols live in one array that the Symbol indexer grows on demand and
''' that SymbolCount rebuilds from scratch. mvarSymbol is the template copied into every slot the
''' indexer fills, so changing the template before an empty slot is read changes what that slot
''' starts with.
''' </summary>
Public Class LabelRenderer
    ''' <summary>
    ''' Symbol slots, which may hold Nothing until the indexer reads them. The indexer can make the
    ''' array longer than SymbolCount, because growing it does not update the count.
    ''' </summary>
    Private mvarColsymbol() As TextSymbol
    ''' <summary>
    ''' Template symbol. Right after construction it is also slot 0, the very same object, so
    ''' editing Symbol(0) also edits the values that later empty slots are copied from, until
    ''' SymbolCount replaces the template.
    ''' </summary>
    Private mvarSymbol As New TextSymbol
    Private mvarAllowDuplicates As Boolean
    Private mvarDrawBackground As Boolean
    ''' <summary>
    ''' Like the other field-name settings below, this is only stored and returned; no code in this
    ''' class reads it.
    ''' </summary>
    Private mvarField As String
    Private mvarFittedField As String
    Private mvarFlip As Boolean
    Private mvarHeightField As String
    Private mvarLevelField As String
    Private mvarMaxLevel As Integer
    Private mvarMinLevel As Integer
    Private mvarRotationField As String
    Private mvarSplinedText As Boolean
    Private mvarSymbolCount As Integer
    Private mvarSymbolField As String
    Private mvarTag As String
    Private mvarXOffsetField As String
    Private mvarYOffsetField As String

    Public Sub New()
        ' One slot is made here, so Symbol(0) works without setting SymbolCount first.
        ReDim mvarColsymbol(0)
        mvarColsymbol(0) = mvarSymbol

    End Sub

    Public Property AllowDuplicates() As Boolean
        Get
            AllowDuplicates = mvarAllowDuplicates
        End Get
        Set(ByVal Value As Boolean)
            mvarAllowDuplicates = Value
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

    Public Property Field() As String
        Get
            Field = mvarField
        End Get
        Set(ByVal Value As String)
            mvarField = Value
        End Set
    End Property


    Public Property FittedField() As String
        Get
            FittedField = mvarFittedField
        End Get
        Set(ByVal Value As String)
            mvarFittedField = Value
        End Set
    End Property


    Public Property Flip() As Boolean
        Get
            Flip = mvarFlip
        End Get
        Set(ByVal Value As Boolean)
            mvarFlip = Value
        End Set
    End Property


    Public Property HeightField() As String
        Get
            HeightField = mvarHeightField
        End Get
        Set(ByVal Value As String)
            mvarHeightField = Value
        End Set
    End Property


    Public Property LevelField() As String
        Get
            LevelField = mvarLevelField
        End Get
        Set(ByVal Value As String)
            mvarLevelField = Value
        End Set
    End Property


    Public Property MaxLevel() As Integer
        Get
            MaxLevel = mvarMaxLevel
        End Get
        Set(ByVal Value As Integer)
            mvarMaxLevel = Value
        End Set
    End Property


    Public Property MinLevel() As Integer
        Get
            MinLevel = mvarMinLevel
        End Get
        Set(ByVal Value As Integer)
            mvarMinLevel = Value
        End Set
    End Property


    Public Property RotationField() As String
        Get
            RotationField = mvarRotationField
        End Get
        Set(ByVal Value As String)
            mvarRotationField = Value
        End Set
    End Property


    Public Property SplinedText() As Boolean
        Get
            SplinedText = mvarSplinedText
        End Get
        Set(ByVal Value As Boolean)
            mvarSplinedText = Value
        End Set
    End Property


    ''' <summary>
    ''' Growing keeps the existing entries, and any empty slot gets its own copy of mvarSymbol
    ''' when it is read. Starting from one slot, Symbol(3) fills slot 3, and slots 1 and 2 are
    ''' filled when they are read. A negative index throws.
    ''' </summary>
    Default Public ReadOnly Property Symbol(ByVal index As Integer) As TextSymbol
        Get

            ' Length is the last index plus one, so an index equal to Length is the first one that
            ' needs growth; ReDim to index then gives exactly index plus one slots.
            If mvarColsymbol.Length <= index Then
                ReDim Preserve mvarColsymbol(index)
            End If
            If mvarColsymbol(index) Is Nothing Then
                mvarColsymbol(index) = CopyOfDefaultSymbol()
            End If

            Symbol = mvarColsymbol(index)

        End Get
    End Property

    ''' <summary>
    ''' Builds a new symbol from the template's seven settings so that each filled slot is its own
    ''' object; the template's Font is assigned as it is rather than constructed again.
    ''' </summary>
    Private Function CopyOfDefaultSymbol() As TextSymbol
        Dim s As New TextSymbol
        s.Fitted = mvarSymbol.Fitted
        s.Color = mvarSymbol.Color
        s.Font = mvarSymbol.Font
        s.Rotation = mvarSymbol.Rotation
        s.Height = mvarSymbol.Height
        s.HorizontalAlignment = mvarSymbol.HorizontalAlignment
        s.Verticalalignment = mvarSymbol.Verticalalignment
        Return s
    End Function


    Public Property SymbolCount() As Integer
        Get
            SymbolCount = mvarSymbolCount
        End Get
        Set(ByVal Value As Integer)
            Dim i As Integer

            mvarSymbolCount = Value

            ' ReDim without Preserve drops every existing symbol. The bound is Value, so there are
            ' Value plus one slots, and the loop fills only the first Value of them. For 3, slots
            ' 0 to 2 get new symbols and slot 3 stays Nothing until the indexer copies the
            ' template into it. For 0, one empty slot is made and the template is left as it was.
            ReDim mvarColsymbol(mvarSymbolCount)
            For i = 0 To mvarSymbolCount - 1
                ' A fresh symbol is built on each pass, so after the loop mvarSymbol is the last
                ' one built. It then supplies the values copied into slots that Symbol fills later.
                mvarSymbol = New TextSymbol
                mvarSymbol.Fitted = True
                mvarSymbol.Color = 40129554
                Dim font As New Font("Arial", 10)
                mvarSymbol.Font = font
                mvarSymbol.Rotation = 0#

                ' The slot holds the same object as mvarSymbol, so the settings made after this
                ' line still reach the stored symbol.
                mvarColsymbol(i) = mvarSymbol
                mvarSymbol.Height = 0
                mvarSymbol.HorizontalAlignment = AlignmentConstants.moAlignCenter
                mvarSymbol.Rotation = 0
                mvarSymbol.Verticalalignment = AlignmentConstants.moAlignCenter
            Next i
        End Set
    End Property


    Public Property SymbolField() As String
        Get
            SymbolField = mvarSymbolField
        End Get
        Set(ByVal Value As String)
            mvarSymbolField = Value
        End Set
    End Property


    Public Property Tag() As String
        Get
            Tag = mvarTag
        End Get
        Set(ByVal Value As String)
            mvarTag = Value
        End Set
    End Property


    Public Property XOffsetField() As String
        Get
            XOffsetField = mvarXOffsetField
        End Get
        Set(ByVal Value As String)
            mvarXOffsetField = Value
        End Set
    End Property


    Public Property YOffsetField() As String
        Get
            YOffsetField = mvarYOffsetField
        End Get
        Set(ByVal Value As String)
            mvarYOffsetField = Value
        End Set
    End Property


End Class 'LabelRenderer
