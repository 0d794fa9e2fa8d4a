' Draws a railway line symbol: each part of a polyline is stroked with the base class pen, then
' marked along its length or at its ends. Points arrive as one flat array, with partCounts giving
' the size of each consecutive part. Both Draw overloads copy each part out, draw it, and hand the
' flat array and the part's offset to DrawTies. If tieSpacing is above zero, DrawTies draws cross
' ties at that spacing. Otherwise it draws end markers chosen by TipoTerminador. SetupDC must have
' run first so that the pen and g_Size are set.
#Region "Imports"

Imports System.Drawing

#End Region

Public Class Ferrocarril
    Inherits CustomSymbol
#Region "Ferrocarril"

    ''' <summary>
    ''' In_lCount is the start of the current part in points. Example: partCounts {3, 4} copies
    ''' points 0–2, then points 3–6. The counts must add up to no more than the length of points.
    ''' </summary>
    Public Overrides Sub Draw(hdc As Graphics, points As System.Drawing.Point(), partCounts As Integer(), numParts As Integer)
        Try

            Dim iPart As Integer
            Dim In_lCount As Integer = 0

            For iPart = 0 To numParts - 1
                Dim partPts As System.Drawing.Point() = New System.Drawing.Point(partCounts(iPart) - 1) {}
                Array.Copy(points, In_lCount, partPts, 0, partCounts(iPart))
                Call hdc.DrawLines(g_hPen, partPts)
                DrawTies(hdc, points, In_lCount, partCounts(iPart))
                In_lCount = In_lCount + partCounts(iPart)
            Next
        Catch ex As Exception
            ShowError("Ferrocarril.Draw", Nothing, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same walk as the Graphics overload, drawing through the printer object.
    ''' </summary>
    Public Overrides Sub Draw(prn As ObjPrinter, points As System.Drawing.Point(), partCounts As Integer(), numParts As Integer)
        Try

            Dim iPart As Integer
            Dim In_lCount As Integer = 0

            For iPart = 0 To numParts - 1
                Dim partPts As System.Drawing.Point() = New System.Drawing.Point(partCounts(iPart) - 1) {}
                Array.Copy(points, In_lCount, partPts, 0, partCounts(iPart))
                Call prn.DrawLines(g_hPen, partPts)
                DrawTies(prn, points, In_lCount, partCounts(iPart))
                In_lCount = In_lCount + partCounts(iPart)
            Next iPart
        Catch ex As Exception
            ShowError("Ferrocarril.Draw", Nothing, False)
        End Try
    End Sub

#End Region

#Region "ModFerrocarril"

    Public Property tieLength As Integer
        Get
            Return Me.g_tieLength
        End Get
        Set(ByVal value As Integer)
            ' Zero is accepted; only negative values are refused.
            If value < 0 Then Throw New Exception("Length less than zero")
            Me.g_tieLength = value
        End Set
    End Property
    Dim g_tieLength As Integer

    Public Property tieSpacing As Integer
        Get
            Return Me.g_tieSpacing
        End Get
        Set(ByVal value As Integer)
            ' Zero turns off periodic ties, and DrawTies then draws end markers instead.
            If value < 0 Then Throw New Exception("Spacing less than zero")
            Me.g_tieSpacing = value
        End Set
    End Property
    Dim g_tieSpacing As Integer

    Public TipoTerminador As Integer

    ''' <summary>
    ''' Carries the tie phase from one part or call to the next, so spacing stays even across them.
    ''' After a part it holds minus the distance still left to the next tie. It is not reset between
    ''' calls and is not copied by Clonar.
    ''' </summary>
    Dim runningSegLength As Double

    ''' <summary>
    ''' hdc is late bound, so it works with both a Graphics and an ObjPrinter; each only needs
    ''' DrawLines(Pen, Point()). Inicio and lCount select the part within l.
    ''' </summary>
    Private Sub DrawTies(ByRef hdc As Object, ByRef l As System.Drawing.Point(), Inicio As Integer, lCount As Integer)
        Try

            Dim runningLength As Double = 0

            ' Tie length and spacing are in units of g_Size. Example: tieLength 2 with Size 1
            ' gives g_Size 3 and ties 6 long.
            Dim tieLen As Double = g_tieLength * g_Size
            Dim tieSpace As Double
            tieSpace = g_tieSpacing * g_Size

            Dim segLength As Double
            Dim segAngle As Double
            Dim sinAngle As Double
            Dim cosAngle As Double
            Dim runningTieLength As Double
            Dim tiePts As System.Drawing.Point()
            Dim j As Integer
            Dim lineSeg As LineSegment
            Dim drawTerminadores As Boolean = Me.g_tieSpacing > 0

            If drawTerminadores = True Then

                tiePts = New System.Drawing.Point(1) {}

                For j = Inicio + 1 To Inicio + lCount - 1
                    lineSeg.X1 = l(j - 1).X
                    lineSeg.Y1 = l(j - 1).Y
                    lineSeg.X2 = l(j).X
                    lineSeg.Y2 = l(j).Y
                    segLength = Length(lineSeg)
                    segAngle = Angle(lineSeg)
                    sinAngle = Math.Sin(segAngle)
                    cosAngle = Math.Cos(segAngle)

                    ' runningLength is the position of the next tie and runningSegLength is the
                    ' position where this segment starts, both along the part. A tie is drawn
                    ' while the next position falls before the segment's end.
                    Do While runningLength < runningSegLength + segLength
                        runningTieLength = runningLength - runningSegLength
                        ' The endpoints are the point runningTieLength along the segment, moved
                        ' ±tieLen/2 along the perpendicular (-sin, cos). This gives a tie of
                        ' length tieLen centred on the line.
                        tiePts(0).X = CInt((lineSeg.X1 + (cosAngle * runningTieLength - sinAngle * tieLen / 2)))
                        tiePts(0).Y = CInt((lineSeg.Y1 + (sinAngle * runningTieLength + cosAngle * tieLen / 2)))
                        tiePts(1).X = CInt((lineSeg.X1 + (cosAngle * runningTieLength + sinAngle * tieLen / 2)))
                        tiePts(1).Y = CInt((lineSeg.Y1 + (sinAngle * runningTieLength - cosAngle * tieLen / 2)))
                        ' Genero los terminadores
                        hdc.DrawLines(g_hPen, tiePts)

                        runningLength = runningLength + tieSpace
                    Loop
                    runningSegLength = runningSegLength + segLength
                Next


                ' Example: with spacing 10 and a 25-long part, ties fall at 0, 10 and 20, and
                ' runningLength ends at 30. The field becomes 25 - 30 = -5, so the next part's
                ' first tie falls 5 into it.
                runningSegLength = runningSegLength - runningLength

            ElseIf TipoTerminador = 5 Then

                ' Type 5 draws a V at each end. Its apex is the endpoint, and its arms reach
                ' tieLen along the line and tieLen/2 to each side. The part needs at least two
                ' points.
                tiePts = New System.Drawing.Point(2) {}

                lineSeg.X1 = l(Inicio).X
                lineSeg.Y1 = l(Inicio).Y
                lineSeg.X2 = l(Inicio + 1).X
                lineSeg.Y2 = l(Inicio + 1).Y
                segAngle = Angle(lineSeg)
                sinAngle = Math.Sin(segAngle)
                cosAngle = Math.Cos(segAngle)

                tiePts(0).X = CInt((lineSeg.X1 + cosAngle * tieLen - sinAngle * tieLen / 2))
                tiePts(0).Y = CInt((lineSeg.Y1 + sinAngle * tieLen + cosAngle * tieLen / 2))
                tiePts(1).X = lineSeg.X1
                tiePts(1).Y = lineSeg.Y1
                tiePts(2).X = CInt((lineSeg.X1 + cosAngle * tieLen + sinAngle * tieLen / 2))
                tiePts(2).Y = CInt((lineSeg.Y1 + sinAngle * tieLen - cosAngle * tieLen / 2))

                hdc.DrawLines(g_hPen, tiePts)

                ' The last segment is taken backwards, from the final point to the one before, so
                ' the end V opens back along the line.
                lineSeg.X1 = l(Inicio + lCount - 1).X
                lineSeg.Y1 = l(Inicio + lCount - 1).Y
                lineSeg.X2 = l(Inicio + lCount - 2).X
                lineSeg.Y2 = l(Inicio + lCount - 2).Y
                segAngle = Angle(lineSeg)
                sinAngle = Math.Sin(segAngle)
                cosAngle = Math.Cos(segAngle)

                tiePts(0).X = CInt((lineSeg.X1 + cosAngle * tieLen - sinAngle * tieLen / 2))
                tiePts(0).Y = CInt((lineSeg.Y1 + sinAngle * tieLen + cosAngle * tieLen / 2))
                tiePts(1).X = lineSeg.X1
                tiePts(1).Y = lineSeg.Y1
                tiePts(2).X = CInt((lineSeg.X1 + cosAngle * tieLen + sinAngle * tieLen / 2))
                tiePts(2).Y = CInt((lineSeg.Y1 + sinAngle * tieLen - cosAngle * tieLen / 2))

                hdc.DrawLines(g_hPen, tiePts)

            Else 'Terminador cuadrado
                ' Any other type draws an axis-aligned square centred on the first and on the last
                ' point, with a side of 2*tieLen. The fifth point repeats the first to close the
                ' square, and the square does not turn with the line.
                tiePts = New System.Drawing.Point(4) {}

                tiePts(0).X = CInt((l(Inicio).X - tieLen))
                tiePts(0).Y = CInt((l(Inicio).Y + tieLen))
                tiePts(1).X = CInt((l(Inicio).X + tieLen))
                tiePts(1).Y = CInt((l(Inicio).Y + tieLen))

                tiePts(2).X = CInt((l(Inicio).X + tieLen))
                tiePts(2).Y = CInt((l(Inicio).Y - tieLen))
                tiePts(3).X = CInt((l(Inicio).X - tieLen))
                tiePts(3).Y = CInt((l(Inicio).Y - tieLen))
                tiePts(4).X = CInt((l(Inicio).X - tieLen))
                tiePts(4).Y = CInt((l(Inicio).Y + tieLen))

                hdc.DrawLines(g_hPen, tiePts)

                tiePts(0).X = CInt((l(Inicio + lCount - 1).X - tieLen))
                tiePts(0).Y = CInt((l(Inicio + lCount - 1).Y + tieLen))
                tiePts(1).X = CInt((l(Inicio + lCount - 1).X + tieLen))
                tiePts(1).Y = CInt((l(Inicio + lCount - 1).Y + tieLen))

                tiePts(2).X = CInt((l(Inicio + lCount - 1).X + tieLen))
                tiePts(2).Y = CInt((l(Inicio + lCount - 1).Y - tieLen))
                tiePts(3).X = CInt((l(Inicio + lCount - 1).X - tieLen))
                tiePts(3).Y = CInt((l(Inicio + lCount - 1).Y - tieLen))
                tiePts(4).X = CInt((l(Inicio + lCount - 1).X - tieLen))
                tiePts(4).Y = CInt((l(Inicio + lCount - 1).Y + tieLen))


                hdc.DrawLines(g_hPen, tiePts)
            End If

        Catch ex As Exception
            ShowError("Ferrocarril.DrawTies", Nothing, False)
        End Try
    End Sub

    ''' <summary>
    ''' Copies only the tie settings and the marker type through the properties. The copy needs its
    ''' own SetupDC before drawing, and its tie phase starts from zero.
    ''' </summary>
    Public Overrides Function Clonar() As CustomSymbol
        Dim ps As New Ferrocarril()
        ps.tieLength = g_tieLength
        ps.tieSpacing = g_tieSpacing
        ps.TipoTerminador = Me.TipoTerminador
        Return ps
    End Function

#End Region

End Class
