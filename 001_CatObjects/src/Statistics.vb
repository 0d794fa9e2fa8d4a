''' <summary>
''' Holds summary figures for a set of values: Max and Min can be read and written, while Mean,
''' StdDev and StdSum are read-only here. The last two are rounded to Integer by CInt, which rounds
''' halves to even, so 2.5 reads as 2.
''' </summary>
Public Class Statistics
  Private mvarCount As Integer
  Private mvarMax As Double
  Private mvarMean As Double
  Private mvarMin As Double
  Private mvarStdDev As Double
  Private mvarSum As Double

  Property Max() As Double
    Get
      Max = mvarMax
    End Get
    Set(ByVal Value As Double)
      mvarMax = Value
    End Set
  End Property

  ReadOnly Property Mean() As Double
    Get
      Mean = mvarMean
    End Get
  End Property

  Property Min() As Double
    Get
      Min = mvarMin
    End Get
    Set(ByVal Value As Double)
      mvarMin = Value
    End Set
  End Property

  ReadOnly Property StdDev() As Integer
    Get
      StdDev = CInt(mvarStdDev)
    End Get
  End Property

  ReadOnly Property StdSum() As Integer
    Get
      StdSum = CInt(mvarSum)
    End Get
  End Property

End Class
