''' <summary>
''' Answers whether a point lies inside a polygon or within a tolerance of its boundary. Assigning
''' Poligono cuts the plane into vertical strips, one starting at each distinct vertex X. It then
''' splits every polygon edge at the strip boundaries and chains the resulting pieces into a linked
''' list for each strip. PtoEnPoli finds the strip that holds the query X with BusquedaBinaria and
''' counts the pieces of that strip lying below the point, where an odd count means inside. Both
''' arrays are 1-based, index 0 means "none", and they are reused and only grown across polygons;
''' with no polygon set, PtoEnPoli returns False.
''' </summary>
Public Class PuntoEnPoligono
    ''' <summary>
    ''' One edge piece, stored with X1 &lt;= X2 (and Y1 &lt;= Y2 when vertical). Modulo is its
    ''' length, used to scale the tolerance in PtoEnPoli. SiguienteSegmento is the index of the next
    ''' piece in the same strip, and 0 ends the list.
    ''' </summary>
    Public Structure Segmento
        Public X1 As Double
        Public Y1 As Double
        Public X2 As Double
        Public Y2 As Double
        Public Modulo As Double
        Public SiguienteSegmento As Integer
    End Structure
    ''' <summary>
    ''' A vertical strip covering xMin &lt;= X &lt; XMax; PrimerSegmento is the head of its piece
    ''' list, or 0 when the strip is empty.
    ''' </summary>
    Public Structure sector
        Public xMin As Double
        Public XMax As Double
        Public PrimerSegmento As Integer
    End Structure
    Public Extent As Rectangle
    ''' <summary>
    ''' Valid entries are 1..NumSectores; MaxSectores is the highest allocated index.
    ''' </summary>
    Dim Sectores() As sector
    Dim MaxSectores As Integer
    Dim NumSectores As Integer
    ''' <summary>
    ''' Valid entries are 1..NumSegmentos; AddSegmento enlarges the array when it fills.
    ''' </summary>
    Dim Segmentos() As Segmento
    Dim MaxSegmentos As Integer
    Dim NumSegmentos As Integer
    Public WriteOnly Property Poligono() As Polygon
        Set(ByVal value As Polygon)
            Extent = value.Extent

            ' primera pasada: añadir los valores X de los puntos en que cambia la X
            ' para crear los sectores

            NumSectores = 0
            NumSegmentos = 0
            Dim Puntos As Points
            Dim P As Point
            Dim NumPuntos As Integer
            NumPuntos = 0
            ' Counting the points first sizes XX; index 0 of XX stays unused, so the values sit at
            ' 1..NumPuntos.
            For Each Puntos In value.Parts
                NumPuntos = NumPuntos + Puntos.Count
            Next

            Dim XX(NumPuntos) As Double
            Dim NumValoresX As Integer
            NumValoresX = 0
            For Each Puntos In value.Parts
                For Each P In Puntos
                    NumValoresX = NumValoresX + 1
                    XX(NumValoresX) = P.X
                Next
            Next

            ' The strip pass below relies on XX being in ascending order between 1 and NumPuntos.
            MatLib.QuickSortArray(XX, 1, NumPuntos)

            Dim X As Double
            ' Starting below any expected coordinate makes the first sorted value open a strip.
            X = -2000000
            ' There is at most one strip per point, so NumPuntos entries always suffice.
            If MaxSectores < NumPuntos Then
                MaxSectores = NumPuntos
                ReDim Sectores(MaxSectores)
            End If

            Dim iX As Integer
            NumSectores = 0
            For iX = 1 To NumPuntos
                ' Each new distinct X opens a strip and closes the previous one there; X values 3,
                ' 1, 3, 5 sort to 1, 3, 3, 5 and give strips [1,3), [3,5) and [5,6), with the
                ' repeated 3 skipped.
                If XX(iX) <> X Then
                    X = XX(iX)
                    NumSectores = NumSectores + 1
                    Sectores(NumSectores).xMin = X
                    Sectores(NumSectores).PrimerSegmento = 0
                    If NumSectores <> 1 Then
                        Sectores(NumSectores - 1).XMax = X
                    End If
                End If
            Next iX
            ' The last strip gets width 1 so that the largest vertex X still falls inside a strip
            ' under the half-open test in BusquedaBinaria.
            Sectores(NumSectores).XMax = X + 1

            ' segunda pasada: definir los segmentos y en qué sector empiezan
            If MaxSegmentos < NumPuntos * 2 Then
                MaxSegmentos = NumPuntos * 2
                ReDim Segmentos(MaxSegmentos)
            End If

            For Each Puntos In value.Parts
                ' Starting from the last point makes the first edge the closing one, from last to
                ' first; if the ring repeats its first point at the end, that edge has zero length
                ' and is skipped below.
                P = Puntos.Item(Puntos.Count - 1)


                For iX = 0 To Puntos.Count - 1
                    Dim X1 As Double
                    Dim Y1 As Double
                    Dim X2 As Double
                    Dim Y2 As Double
                    Dim InicioSegmento As Integer


                    Dim P1 As Point
                    P1 = Puntos.Item(iX)

                    ' Repeated consecutive points give zero-length edges that add no piece;
                    ' jumping to NextiX still advances P.
                    If P1.X = P.X And P1.Y = P.Y Then
                        GoTo NextiX
                    End If

                    ' Edges are oriented left to right so that X1 <= X2; vertical edges are
                    ' instead ordered bottom to top.
                    If P1.X < P.X Then
                        X1 = P1.X
                        Y1 = P1.Y

                        X2 = P.X
                        Y2 = P.Y

                    ElseIf P1.X = P.X Then
                        X1 = P1.X
                        X2 = X1
                        If P1.Y < P.Y Then
                            Y1 = P1.Y
                            Y2 = P.Y
                        Else
                            Y2 = P1.Y
                            Y1 = P.Y
                        End If
                    Else
                        X2 = P1.X
                        Y2 = P1.Y

                        X1 = P.X
                        Y1 = P.Y
                    End If


                    ' X1 is always a vertex X and therefore the xMin of some strip, so the search
                    ' should find it; 0 means no strip matched.
                    InicioSegmento = BusquedaBinaria(X1)
                    If InicioSegmento = 0 Then
                        MessageBox.Show("ERROR de programa: Inicio=0")
                    End If

SigueSector:

                    ' With strips [1,3), [3,5), [5,6), the edge (1,0)-(5,4) yields the piece
                    ' (1,0)-(3,2) in strip 1, with Y3 interpolated; 5 is not greater than XMax 5,
                    ' so (3,2)-(5,4) goes into strip 2. Since every vertex X is a strip edge, each
                    ' non-vertical piece spans its strip from xMin to XMax. Here X1 <= xMin < XMax
                    ' < X2, so the division never sees X2 equal to X1.
                    If X2 > Sectores(InicioSegmento).XMax Then
                        ' El segmento abarca varios sectores
                        Dim X3 As Double
                        Dim Y3 As Double

                        X3 = Sectores(InicioSegmento).XMax
                        Y3 = Y1 + (X3 - X1) * (Y2 - Y1) / (X2 - X1)

                        AddSegmento(InicioSegmento, X1, Y1, X3, Y3)

                        InicioSegmento = InicioSegmento + 1

                        X1 = X3
                        Y1 = Y3

                        GoTo SigueSector
                    Else
                        ' El segmento está en un único sector
                        AddSegmento(InicioSegmento, X1, Y1, X2, Y2)
                    End If
NextiX:
                    P = P1
                Next
            Next

        End Set
    End Property
    ''' <summary>
    ''' The 0.00001 added to the tolerance lets a zero tolerance still absorb rounding in the
    ''' comparisons below.
    ''' </summary>
    Public Function PtoEnPoli(ByVal XP As Double, ByVal YP As Double, ByVal ToleranciaEntrada As Double) As Boolean
        Dim fTolerancia As Double
        fTolerancia = ToleranciaEntrada + 0.00001


        Dim xP1 As Double
        Dim XP2 As Double
        Dim yP1 As Double
        Dim yP2 As Double
        Dim yMax As Double
        Dim yMin As Double

        PtoEnPoli = False

        Dim InicioSector As Integer
        InicioSector = BusquedaBinaria(XP)

        Dim iSegmento As Integer
        If InicioSector <> 0 Then
            iSegmento = Sectores(InicioSector).PrimerSegmento
            While iSegmento <> 0
                xP1 = Segmentos(iSegmento).X1
                yP1 = Segmentos(iSegmento).Y1
                XP2 = Segmentos(iSegmento).X2
                yP2 = Segmentos(iSegmento).Y2
                ' A cheap box test filters before the exact circle test of radius fTolerancia
                ' around the piece's start point.
                If Math.Abs(xP1 - XP) <= fTolerancia And Math.Abs(yP1 - YP) <= fTolerancia Then
                    If (xP1 - XP) * (xP1 - XP) + (yP1 - YP) * (yP1 - YP) <= fTolerancia * fTolerancia Then
                        PtoEnPoli = True
                        Exit Function
                    End If
                End If

                ' yMin and yMax bound the piece vertically, widened by the tolerance on each side.
                If yP1 > yP2 Then
                    yMax = yP1 + fTolerancia
                    yMin = yP2 - fTolerancia
                Else
                    yMax = yP2 + fTolerancia
                    yMin = yP1 - fTolerancia
                End If
                ' Only a point with exactly this X can lie on a vertical piece, and then a YP
                ' inside the widened Y range means it is on the boundary; vertical pieces never
                ' change the parity.
                If xP1 = XP2 Then
                    ' el segmento es vertical
                    If XP = XP2 Then
                        If yMin <= YP And YP <= yMax Then
                            PtoEnPoli = True
                            Exit Function
                        End If
                    End If
                Else
                    ' The piece spans the full strip width, so when the point is above it, a
                    ' downward ray from the point crosses it and the inside/outside parity flips.
                    If YP > yMax Then
                        PtoEnPoli = Not PtoEnPoli
                    Else
                        If YP < yMin Then
                            GoTo Siguiente
                        End If
                        Dim Prod As Double
                        ' producto escalar
                        Prod = (YP - yP1) * (XP2 - xP1) - (XP - xP1) * (yP2 - yP1)
                        Dim ProdDif As Double
                        ProdDif = fTolerancia * Segmentos(iSegmento).Modulo
                        ' Beyond the tolerance above the line the parity flips, beyond it below
                        ' the piece is ignored, and otherwise the point is on the edge.
                        If Prod > ProdDif Then
                            PtoEnPoli = Not PtoEnPoli
                        Else
                            If Prod < -ProdDif Then
                                GoTo Siguiente
                            End If
                            PtoEnPoli = True
                            Exit Function
                        End If
Siguiente:
                    End If
                End If
                iSegmento = Segmentos(iSegmento).SiguienteSegmento
            End While
            ' For the square (0,0), (4,0), (4,4), (0,4), the strips are [0,4) and [4,5). Point
            ' (2,2) with tolerance 0 falls in strip 1: it skips the vertical piece at X 0, flips
            ' on the bottom edge (2 > yMax) and skips the top edge (2 < yMin), ending True.
            If PtoEnPoli Then
                Exit Function
            End If
        End If

        ' miramos antes
        Dim ix As Integer
        ' A point near a strip boundary can be within tolerance of a vertex stored in a
        ' neighbouring strip, so strips to the left are scanned for endpoints only. The scan stops
        ' at the first strip whose right edge is more than the tolerance away, and it does not run
        ' when InicioSector is 0.
        For ix = InicioSector - 1 To 1 Step -1
            If XP >= (Sectores(ix).XMax + fTolerancia) Then
                Exit For
            End If
            iSegmento = Sectores(ix).PrimerSegmento

            While iSegmento <> 0
                If Math.Abs(Segmentos(iSegmento).X1 - XP) <= fTolerancia And Math.Abs(Segmentos(iSegmento).Y1 - YP) <= fTolerancia AndAlso (Segmentos(iSegmento).X1 - XP) * (Segmentos(iSegmento).X1 - XP) + (Segmentos(iSegmento).Y1 - YP) * (Segmentos(iSegmento).Y1 - YP) <= fTolerancia * fTolerancia Then
                    PtoEnPoli = True
                    Exit Function
                End If
                If Math.Abs(Segmentos(iSegmento).X2 - XP) <= fTolerancia And Math.Abs(Segmentos(iSegmento).Y2 - YP) <= fTolerancia AndAlso (Segmentos(iSegmento).X2 - XP) * (Segmentos(iSegmento).X2 - XP) + (Segmentos(iSegmento).Y2 - YP) * (Segmentos(iSegmento).Y2 - YP) <= fTolerancia * fTolerancia Then
                    PtoEnPoli = True
                    Exit Function
                End If
                iSegmento = Segmentos(iSegmento).SiguienteSegmento
            End While
        Next

        ' miramos después
        For ix = InicioSector + 1 To NumSectores
            If XP <= Sectores(ix).xMin - fTolerancia Then
                Exit For
            End If
            iSegmento = Sectores(ix).PrimerSegmento

            While iSegmento <> 0
                If Math.Abs(Segmentos(iSegmento).X1 - XP) < fTolerancia And Math.Abs(Segmentos(iSegmento).Y1 - YP) < fTolerancia AndAlso (Segmentos(iSegmento).X1 - XP) * (Segmentos(iSegmento).X1 - XP) + (Segmentos(iSegmento).Y1 - YP) * (Segmentos(iSegmento).Y1 - YP) <= fTolerancia * fTolerancia Then
                    PtoEnPoli = True
                    Exit Function
                End If
                If Math.Abs(Segmentos(iSegmento).X2 - XP) < fTolerancia And Math.Abs(Segmentos(iSegmento).Y2 - YP) < fTolerancia AndAlso (Segmentos(iSegmento).X2 - XP) * (Segmentos(iSegmento).X2 - XP) + (Segmentos(iSegmento).Y2 - YP) * (Segmentos(iSegmento).Y2 - YP) <= fTolerancia * fTolerancia Then
                    PtoEnPoli = True
                    Exit Function
                End If
                iSegmento = Segmentos(iSegmento).SiguienteSegmento
            End While
        Next


    End Function

    ''' <summary>
    ''' Returns the index of the strip with xMin &lt;= X &lt; XMax, or 0 when X lies outside every
    ''' strip, which includes the case where no strips exist.
    ''' </summary>
    Private Function BusquedaBinaria(ByVal X As Double)
        Dim Bajo As Integer
        Dim Alto As Integer
        Dim Medio As Integer

        Bajo = 1
        ' Bajo and Alto bracket the answer, with Alto one past the last strip.
        Alto = NumSectores + 1

        While Bajo < Alto - 1
            ' The division yields a Double that the Integer assignment rounds half to even, so
            ' (2+5)/2 = 3.5 becomes 4; because Alto is at least Bajo + 2 here, Medio still lands
            ' strictly between them.
            Medio = (Bajo + Alto) / 2
            If X < Sectores(Medio).xMin Then
                Alto = Medio
            ElseIf X >= Sectores(Medio).XMax Then
                Bajo = Medio
            Else
                Return Medio
            End If
        End While
        ' The loop ends with Alto = Bajo + 1, leaving only Bajo to check.
        If (X >= Sectores(Bajo).xMin And X < Sectores(Bajo).XMax) Then
            Return Bajo
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Starting capacities; Poligono enlarges them when a polygon needs more.
    ''' </summary>
    Public Sub New()
        NumSectores = 0
        MaxSectores = 100
        ReDim Sectores(MaxSectores)

        NumSegmentos = 0
        MaxSegmentos = 200
        ReDim Segmentos(MaxSegmentos)
    End Sub
    ''' <summary>
    ''' Appends a piece to the tail of strip Inicio's list, walking the list each time so that
    ''' pieces keep the order in which edges were visited.
    ''' </summary>
    Private Sub AddSegmento(ByVal Inicio As Integer, ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double)
        NumSegmentos = NumSegmentos + 1
        ' Growth is by 1.4, rounded when stored back into the Integer (200 becomes 280), and
        ' Preserve keeps the pieces already stored.
        If NumSegmentos >= MaxSegmentos Then
            MaxSegmentos = MaxSegmentos * 1.4
            ReDim Preserve Segmentos(MaxSegmentos)
        End If
        Segmentos(NumSegmentos).X1 = X1
        Segmentos(NumSegmentos).Y1 = Y1
        Segmentos(NumSegmentos).X2 = X2
        Segmentos(NumSegmentos).Y2 = Y2

        Segmentos(NumSegmentos).Modulo = Math.Sqrt((X2 - X1) * (X2 - X1) + (Y2 - Y1) * (Y2 - Y1))
        Segmentos(NumSegmentos).SiguienteSegmento = 0
        If Sectores(Inicio).PrimerSegmento = 0 Then
            Sectores(Inicio).PrimerSegmento = NumSegmentos
        Else
            Dim Sgte As Integer
            Sgte = Sectores(Inicio).PrimerSegmento
            While Segmentos(Sgte).SiguienteSegmento <> 0
                Sgte = Segmentos(Sgte).SiguienteSegmento
            End While
            Segmentos(Sgte).SiguienteSegmento = NumSegmentos
        End If

        ' A piece must start at its strip's xMin and end inside the strip; a violation shows a
        ' message, but the piece is kept.
        If X1 <> Sectores(Inicio).xMin Then
            MessageBox.Show("ERROR: X1 fuera")
        End If
        If X2 < Sectores(Inicio).xMin Or X2 > Sectores(Inicio).XMax Then
            MessageBox.Show("ERROR: X2 fuera")
        End If
    End Sub
End Class
