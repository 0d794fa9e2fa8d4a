'********************************************************************
' ValueMapRenderer
' A ValueMapRenderer contains a symbol array and a set of values that
' serve as an index for each symbol. Two methods are provided to
' load and find symbols given a value. These methods provide
' variations on a Value Map renderer, but have also been used to
' render points symbolized by class.

Public Class ValueMapRenderer

  ''' <summary>
  ''' Keeps parallel arrays of value strings and Symbol objects whose size is set through
  ''' ValueCount. Setting ValueCount reallocates both arrays, which drops earlier values and
  ''' symbols. It then creates one Symbol per value using the current SymbolType and colors them
  ''' with a ramp from black to white. ValueCount must therefore be set before Value or the default
  ''' Symbol indexer is used, because the arrays are Nothing until then. Changing SymbolType later
  ''' pushes the new type into the symbols that already exist. The field-name properties, Tag and
  ''' UseDefault are only stored.
  ''' </summary>
  Private mvarField As String
  Private mvarDefaultSymbol As Symbol
  Private mvarRotationField As String
  Private mvarScalingField As String
  Private mvarSymbolType As SymbolTypeConstants
  Private mvarTag As String
  Private mvarUseDefault As Boolean
  Private mvarValueCount As Integer

  Private mColValue() As String
  Private mColSymbol() As Symbol

  Public ReadOnly Property DefaultSymbol() As Symbol
    Get
      ' Each read replaces the stored default with a new Symbol, so settings made on an earlier
      ' returned object are not kept here.
      mvarDefaultSymbol = New Symbol
      Return mvarDefaultSymbol
    End Get
  End Property

  Property Field() As String
    Get
      Field = mvarField
    End Get
    Set(ByVal Value As String)
      mvarField = Value
    End Set
  End Property

  Property RotationField() As String
    Get
      RotationField = mvarRotationField
    End Get
    Set(ByVal Value As String)
      mvarRotationField = Value
    End Set
  End Property

  Property ScalingField() As String
    Get
      ScalingField = mvarScalingField
    End Get
    Set(ByVal Value As String)
      mvarScalingField = Value
    End Set
  End Property

  ''' <summary>
  ''' As the default property, renderer(i) returns the Symbol at zero-based position i.
  ''' </summary>
  Default Public ReadOnly Property Symbol(ByVal Index As Integer) As Symbol
    Get
      Symbol = mColSymbol(Index)
    End Get
  End Property

  Property SymbolType() As SymbolTypeConstants
    Get
      SymbolType = mvarSymbolType
    End Get
    Set(ByVal Value As SymbolTypeConstants)
      Dim i As Integer

      mvarSymbolType = Value

      ' Only symbols that already exist are updated. Symbols created later take mvarSymbolType in
      ' the ValueCount setter.
      If Not mColSymbol Is Nothing Then
        If mColSymbol.Length > 0 Then
          For i = 0 To mColSymbol.Length - 1
            If Not mColSymbol(i) Is Nothing Then mColSymbol(i).SymbolType = mvarSymbolType
          Next i
        End If

      End If
    End Set
  End Property

  Property Tag() As String
    Get
      Tag = mvarTag
    End Get
    Set(ByVal Value As String)
      mvarTag = Value
    End Set
  End Property

  Property UseDefault() As Boolean
    Get
      UseDefault = mvarUseDefault
    End Get
    Set(ByVal Value As Boolean)
      mvarUseDefault = Value
    End Set
  End Property

  Property ValueCount() As Integer
    Get
      ValueCount = mvarValueCount
    End Get
    Set(ByVal Value As Integer)
      Dim i As Integer
      Dim ForeColor, BackColor As Integer

      mvarValueCount = Value
      ' ReDim (n) allocates n+1 slots, 0 to n, but the loop below creates symbols only for slots 0
      ' to n-1.
      ReDim mColValue(mvarValueCount)
      ReDim mColSymbol(mvarValueCount)
      Try
        For i = 0 To mvarValueCount - 1
          mColSymbol(i) = New Symbol
          mColSymbol(i).SymbolType = mvarSymbolType
        Next i

        ' ToWin32 yields 0 for black and 16777215 for white, so RampColors takes its ascending
        ' branch.
        BackColor = System.Drawing.ColorTranslator.ToWin32(Drawing.Color.Black)
        ForeColor = System.Drawing.ColorTranslator.ToWin32(Drawing.Color.White)
        RampColors(BackColor, ForeColor)
      Catch ex As Exception
        ' The arrays have already been resized when an error is reported, so partial setup
        ' remains.
        ShowError("ValueCount", ex, True)
      End Try

    End Set
  End Property

  Property Value(ByVal index As Integer) As String
    Get
      Value = mColValue(index)
    End Get
    Set(ByVal Value As String)
      mColValue(index) = Value
    End Set
  End Property

  Private Sub RampColors(ByVal startColor As Integer, _
                         ByVal endColor As Integer)

    Dim currentColor As Integer
    Dim i As Integer
    Dim diff As Integer
    Dim increment As Integer

    Try
      diff = Math.Abs(endColor - startColor)
      ' The step divides the packed integer range, not each color channel. With ValueCount 3 the
      ' step is CInt(16777215/4) = 4194304, so the colors are 0, 4194304 and then 16777215.
      increment = CInt(diff / (Me.mvarValueCount + 1))

      If startColor < endColor Then
        ' Going up
        currentColor = startColor
        For i = 0 To Me.mvarValueCount - 1
          ' On the final iteration assign the last color
          If i = Me.mvarValueCount - 1 Then
            Me.mColSymbol(i).Color = endColor
          Else
            Me.mColSymbol(i).Color = currentColor
          End If
          currentColor = currentColor + increment
        Next i
      Else
        ' Going down
        currentColor = endColor
        ' The descending branch walks the indices from the top down to 0, stepping upward from
        ' endColor, and slot 0 receives startColor.
        For i = Me.mvarValueCount To 0 Step -1
          ' On the final iteration assign the first color
          If i = 0 Then
            Me.mColSymbol(i).Color = startColor
          Else
            Me.mColSymbol(i).Color = currentColor
          End If
          currentColor = currentColor + increment
        Next i
      End If

    Catch ex As Exception
      ' The error is reported and the sub returns, leaving the colors assigned so far in place.
      ShowError("RampColors", ex, True)
      Exit Sub
    End Try

  End Sub


End Class
