' Draws a line symbol along polylines. At each fixed step along the line it draws a short dash
' lying on the line, and at every (tieNumJumps+1)-th step it also draws a cross tie perpendicular
' to it. Both Draw overloads split the flat point array into parts and hand each part to DrawTies,
' which calls DrawLines late-bound, so either a Graphics or an ObjPrinter works as the target.
' runningSegLength carries the step phase from one part to the next.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

Public Class TerminoMunicipal
    Inherits CustomSymbol

    Private g_tieLength As Integer
    Private g_tieSpacing As Integer
    Private g_tieNumJumps As Integer
    ''' <summary>
    ''' Holds the polyline distance at which the current segment starts. After each part it becomes
    ''' minus the overshoot of the last step, and since nothing resets it, the next part's first
    ''' mark lands that far in.
    ''' </summary>
    Private runningSegLength As Double  ' used in the current painting. Not stored

    Public Overrides Sub Draw(ByVal hdc As System.Drawing.Graphics, _
                              ByVal points() As System.Drawing.Point, _
                              ByVal partCounts() As Integer, _
                              ByVal numParts As Integer)
        Try

            ' Draw the ties
            Dim i As Integer
            Dim Inicio As Integer = 0
            ' Parts lie back to back in points, so partCounts {3,4} gives parts at indices 0–2 and
            ' 3–6.
            For i = 0 To numParts - 1
                DrawTies(hdc, points, Inicio, partCounts(i))
                Inicio = Inicio + partCounts(i)
            Next i

        Catch ex As Exception
            ShowError("TerminoMunicipal.Draw", Nothing, False)
        End Try
    End Sub
    Public Overrides Sub Draw(ByVal prn As ObjPrinter, _
                               ByVal points() As System.Drawing.Point, _
                               ByVal partCounts() As Integer, _
                               ByVal numParts As Integer)
        Try

            ' Draw the ties
            Dim i As Integer
            Dim Inicio As Integer = 0
            For i = 0 To numParts - 1
                DrawTies(prn, points, Inicio, partCounts(i))
                Inicio = Inicio + partCounts(i)
            Next i


        Catch ex As Exception
            ShowError("TerminoMunicipal.Draw", Nothing, False)
        End Try
    End Sub
    '   Propiedades 
    Public Property tieLength() As Integer

        Get
            Try

                tieLength = g_tieLength

            Catch ex As Exception
                ShowError("TerminoMunicipal.tieLength.Get", Nothing, False)
            End Try
        End Get
        Set(ByVal value As Integer)
            Try

                ' The exception is caught at once, so ShowError reports it and the field keeps its
                ' previous value; the other setters behave the same.
                If value < 0 Then Throw New Exception("Description =Length less than zero")

                g_tieLength = value
            Catch ex As Exception
                ShowError("TerminoMunicipal.tieLength.Set", Nothing, False)
            End Try
        End Set
    End Property

    Public Property tieSpacing() As Integer

        Get
            Try
                tieSpacing = g_tieSpacing
            Catch ex As Exception
                ShowError("TerminoMunicipal.tieSpacing.Get", Nothing, False)
            End Try
        End Get
        Set(ByVal value As Integer)

            Try

                If value < 0 Then Throw New Exception("Spacing less than zero")
                g_tieSpacing = value
            Catch ex As Exception
                ShowError("TerminoMunicipal.tieSpacing.Set", Nothing, False)
            End Try
        End Set
    End Property

    Public Property tieNumJumps() As Integer

        Get
            Try

                tieNumJumps = g_tieNumJumps

            Catch ex As Exception
                ShowError("TerminoMunicipal.tieNumJumps.Get", Nothing, False)
            End Try
        End Get
        Set(ByVal value As Integer)
            Try

                If value < 0 Then Throw New Exception("NumJumps less than zero")
                g_tieNumJumps = value
            Catch ex As Exception
                ShowError("TerminoMunicipal.tieNumJumps.Set", Nothing, False)

            End Try
        End Set
    End Property
    '   ------------
    Private Sub DrawTies(ByRef hdc As Object, _
                         ByRef l() As System.Drawing.Point, _
                         ByVal Inicio As Integer, _
                         ByVal lCount As Integer)
        Try

            Dim runningLen, tieLen, spacingLen, sin_theta, cos_theta As Double
            Dim TmPlen, TmPhalfH As Double
            Dim tmPt(1) As System.Drawing.Point
            Dim jumpCounter As Integer

            runningLen = 0 : jumpCounter = 0
            ' Apply scale to graphic elements
            tieLen = g_tieLength * g_Size
            spacingLen = g_tieSpacing * g_Size
            ' With a zero step, runningLen would never advance and the While loop below would
            ' never end.
            If spacingLen <= 0 Then Exit Sub

            Dim i As Integer
            ' Each pass takes the segment from point i-1 to point i, so a part with fewer than two
            ' points draws nothing.
            For i = Inicio + 1 To Inicio + lCount - 1

                ' process all polyline segments
                Dim segm As LineSegment
                segm.X1 = l(i - 1).X
                segm.Y1 = l(i - 1).Y
                segm.X2 = l(i).X
                segm.Y2 = l(i).Y
                TmPlen = Length(segm)
                sin_theta = System.Math.Sin(Angle(segm))
                cos_theta = System.Math.Cos(Angle(segm))

                ' Places every mark whose polyline distance runningLen falls inside this segment;
                ' TmPhalfH is the mark's distance from the segment start.
                While (runningLen < runningSegLength + TmPlen)

                    TmPhalfH = runningLen - runningSegLength

                    ' separate line jumps
                    jumpCounter = jumpCounter + 1
                    ' With tieNumJumps = 2 the counter passes 2 on every third mark, which gets a
                    ' tie of length tieLen along the normal (-sin, cos). A value of 0 puts a tie
                    ' on every mark, and the counter restarts with each part.
                    If jumpCounter > g_tieNumJumps Then
                        tmPt(0).X = segm.X1 + (cos_theta * TmPhalfH - sin_theta * tieLen / 2)
                        tmPt(0).Y = segm.Y1 + (sin_theta * TmPhalfH + cos_theta * tieLen / 2)
                        tmPt(1).X = segm.X1 + (cos_theta * TmPhalfH + sin_theta * tieLen / 2)
                        tmPt(1).Y = segm.Y1 + (sin_theta * TmPhalfH - cos_theta * tieLen / 2)
                        hdc.DrawLines(g_hPen, tmPt)
                        jumpCounter = 0
                    End If

                    ' The dash is centred on the mark along the segment direction; Option Strict
                    ' Off lets the Double results round into Integer Point coordinates.
                    tmPt(0).X = segm.X1 + cos_theta * TmPhalfH - cos_theta * tieLen / 2
                    tmPt(0).Y = segm.Y1 + sin_theta * TmPhalfH - sin_theta * tieLen / 2
                    tmPt(1).X = segm.X1 + cos_theta * TmPhalfH + cos_theta * tieLen / 2
                    tmPt(1).Y = segm.Y1 + sin_theta * TmPhalfH + sin_theta * tieLen / 2
                    hdc.DrawLines(g_hPen, tmPt)

                    runningLen = runningLen + spacingLen
                End While

                runningSegLength = runningSegLength + TmPlen
            Next
            ' With step 10 on a 25-long part, marks fall at 0, 10 and 20 and runningLen ends at
            ' 30. runningSegLength becomes -5, so the next part's first mark sits 5 into it.
            runningSegLength = runningSegLength - runningLen
            runningLen = 0

        Catch ex As Exception
            ShowError("TerminoMunicipal.DrawTies", Nothing, False)
        End Try
    End Sub
    Public Overrides Function Clonar() As CustomSymbol
        Dim p As TerminoMunicipal
        p = New TerminoMunicipal
        ' Only the three tie settings are copied, through the setters; runningSegLength is not
        ' copied here.
        p.tieLength = Me.g_tieLength
        p.tieSpacing = Me.g_tieSpacing
        p.tieNumJumps = Me.g_tieNumJumps
        Clonar = p
    End Function
End Class
