' Provides the shared pen, the size unit and the segment geometry that custom line symbols draw
' with, on either a Graphics or an ObjPrinter. SetupDC creates the pen that Draw uses, and ResetDC
' disposes it. Calls must therefore go SetupDC, Draw, ResetDC, and SetupDC must run again before
' the next Draw.
#Region "Imports"
Imports System.Drawing

#End Region

Public MustInherit Class CustomSymbol
    Protected Structure LineSegment
        Public X1 As Integer
        Public X2 As Integer
        Public Y1 As Integer
        Public Y2 As Integer
    End Structure

    Protected g_hPen As System.Drawing.Pen
    ''' <summary>
    ''' Unit that subclasses scale their own dimensions by. SetupDC sets it to the same value as the
    ''' pen width.
    ''' </summary>
    Protected g_Size As Integer

    Protected Function Length(ln As LineSegment) As Double
        Try
            ' The differences and products use Double arithmetic, so large coordinate
            ' differences do not overflow; any other error is reported and 0 is returned.
            Return Math.Sqrt((CDbl(ln.X1) - ln.X2) * (CDbl(ln.X1) - ln.X2) + (CDbl(ln.Y1) - ln.Y2) * (CDbl(ln.Y1) - ln.Y2))
        Catch ex As Exception
            ShowError("Ferrocarril.Length", Nothing, False)
        End Try
    End Function

    ''' <summary>
    ''' Gives the direction in radians, above -pi and up to pi, like Atan2(deltaY, deltaX);
    ''' Atan(1)*2 is pi/2 and Atan(1)*4 is pi. Example: from (0,0) to (-1,-1) the base angle is pi/4
    ''' and the third branch returns -3pi/4. A vertical segment gives pi/2 or -pi/2 by the sign of
    ''' deltaY, and a zero-length one gives pi/2.
    ''' </summary>
    Protected Function Angle(ln As LineSegment) As Double
        Try
            Dim deltaX As Double = ln.X2 - ln.X1
            Dim deltaY As Double = ln.Y2 - ln.Y1
            Dim baseAngle As Double

            If deltaX = 0 Then
                baseAngle = Math.Atan(1) * 2
            Else
                baseAngle = Math.Atan(deltaY / deltaX)
            End If

            baseAngle = Math.Abs(baseAngle)

            If (0 <= deltaX And 0 <= deltaY) Then
                Return baseAngle
            ElseIf (deltaX < 0 And 0 <= deltaY) Then
                Return Math.Atan(1) * 4 - baseAngle
            ElseIf (deltaX < 0 And deltaY < 0) Then
                Return -Math.Atan(1) * 4 + baseAngle
            Else
                Return -baseAngle
            End If
        Catch ex As Exception
            ShowError("Ferrocarril.Angle", Nothing, False)
        End Try
    End Function

    MustOverride Sub Draw(ByVal hdc As Graphics, ByVal points As System.Drawing.Point(), ByVal partCounts As Integer(), ByVal numParts As Integer)
    MustOverride Sub Draw(ByVal hdc As ObjPrinter, ByVal points As System.Drawing.Point(), ByVal partCounts As Integer(), ByVal numParts As Integer)

    ''' <summary>
    ''' baseSym is read late bound, so it needs an OLE Color and a numeric Size. With Size 2, both
    ''' the pen width and g_Size become 6.
    ''' </summary>
    Sub SetupDC(ByVal hdc As Graphics, ByVal dpi As Double, baseSym As Object)
        Try
            g_hPen = New System.Drawing.Pen(ColorTranslator.FromOle(baseSym.Color), baseSym.Size * 3)
            g_Size = baseSym.Size * 3
        Catch ex As Exception
            ShowError("Ferrocarril.SetupDC", Nothing, False)
        End Try
    End Sub

    Sub ResetDC(ByVal hdc As Graphics)
        Try
            g_hPen.Dispose()
        Catch ex As Exception
            ShowError("Ferrocarril.ResetDC", Nothing, False)
        End Try
    End Sub

    MustOverride Function Clonar() As CustomSymbol

End Class
