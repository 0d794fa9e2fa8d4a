''' <summary>
''' Line symbol that can draw an arrow or a square at the first and last vertex of each part of the
''' line.
''' </summary>
Public Class Flecha
    Inherits CustomSymbol

#Region "Estructuras"

    ''' <summary>
    ''' Estructura que define el Terminador del Vector a dibujar.
    ''' </summary>
    ''' <remarks>(Vector con Flecha o Plano)</remarks>
    Structure TiposDeTerminadores
        ''' <summary>
        ''' Only these two values are acted on. A default instance holds 0, which matches neither,
        ''' so an unset terminator draws no tie.
        ''' </summary>
        Const _FLECHA = 5
        Const _CUADRADO = 6

        Friend mvarValor As Integer

        ''' <summary>
        ''' Valor numérico del Terminador del Vector a dibujar.
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Integer</returns>
        ''' <remarks>Flecha = 5, Cuadrado = 6</remarks>

        Public ReadOnly Property Valor() As Integer
            Get
                Valor = mvarValor
            End Get
        End Property

        ''' <summary>
        ''' The constructor is Friend, so outside this assembly a value comes only from the two
        ''' shared properties or the default of 0.
        ''' </summary>
        Friend Sub New(ByVal Valor As Integer)
            mvarValor = Valor
        End Sub

        ''' <summary>
        ''' Terminador de Flecha
        ''' </summary>

        Public Shared ReadOnly Property TERMINADOR_FLECHA() As TiposDeTerminadores
            Get
                Dim objNewMember As New TiposDeTerminadores(_FLECHA)
                TERMINADOR_FLECHA = objNewMember
            End Get
        End Property

        ''' <summary>
        ''' Terminador de Cuadrado
        ''' </summary>

        Public Shared ReadOnly Property TERMINADOR_CUADRADO() As TiposDeTerminadores
            Get
                Dim objNewMember As New TiposDeTerminadores(_CUADRADO)
                TERMINADOR_CUADRADO = objNewMember
            End Get
        End Property

        ''' <summary>
        ''' Para permitir Igualdades
        ''' </summary>

        Public Shared Operator =(ByVal left As TiposDeTerminadores, ByVal right As TiposDeTerminadores) As Boolean
            ' Equality compares Valor only. Each call to TERMINADOR_FLECHA builds a new value, and
            ' it still compares equal to any other with Valor 5.
            If left.Valor = right.Valor Then
                Return True
            Else
                Return False
            End If
        End Operator

        ''' <summary>
        ''' Para permitir no igualdades
        ''' </summary>

        Public Shared Operator <>(ByVal left As TiposDeTerminadores, ByVal right As TiposDeTerminadores) As Boolean
            If left.Valor <> right.Valor Then
                Return True
            Else
                Return False
            End If
        End Operator
    End Structure

#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Angulo(°) que separa las lineas de la punta de nuestra Flecha.
    ''' </summary>
    ''' <remarks>Normalmente AnguloFlecha=15 para representar una flecha.
    ''' Si AnguloFlecha=90 dibujaremos una especie de cuadrado</remarks>
    Public AnguloFlecha As Double = 15

    ''' <summary>
    ''' Tipo de Terminador de Inicio del Vector. Ver definición.
    ''' </summary>
    ''' <value>TiposDeTerminadores</value>
    ''' <returns>TiposDeTerminadores</returns>
    ''' <remarks></remarks>
    Public TerminadorInicio As TiposDeTerminadores

    ''' <summary>
    ''' Tipo de Terminador de Final del Vector. Ver definición.
    ''' </summary>
    ''' <value>TiposDeTerminadores</value>
    ''' <returns>TiposDeTerminadores</returns>
    ''' <remarks></remarks>
    Public TerminadorFinal As TiposDeTerminadores

    ''' <summary>
    ''' Never negative, because the setter throws first. At the default of 0 every tie collapses
    ''' onto its vertex.
    ''' </summary>
    Private g_tieLength As Integer
    ''' <summary>
    ''' Longitud en píxeles de los terminadores del Vector.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public Property tieLength() As Integer
        Get
            tieLength = g_tieLength
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then
                Throw New Exception("Length less than zero")
            Else
                g_tieLength = Value
            End If
        End Set
    End Property

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Dibujar el Vector.
    ''' </summary>
    ''' <param name="hdc">Graphics/ObjPrinter que se utilizará para el dibujado.</param>
    ''' <param name="points">Lista de vertices del Vector.</param>
    ''' <param name="partCounts">Número de vertices de cada parte del Vector.</param>
    ''' <param name="numParts">Número de partes que tiene el Vector.</param>
    Public Overrides Overloads Sub Draw(ByVal hdc As Graphics, ByVal points() As System.Drawing.Point, ByVal partCounts() As Integer, ByVal numParts As Integer)
        Dim iIndex As Integer
        Dim firstPoint As Integer

        Try
            'Get first point
            firstPoint = 0
            'Draw multipart
            For iIndex = 0 To numParts - 1
                hdc.DrawLines(g_hPen, ParteDe(points, firstPoint, partCounts(iIndex)))
                'draw the ties and the pen is selected
                DrawTies(hdc, points, firstPoint, partCounts(iIndex))
                ' Start index of the next part in the flat points array. For example, partCounts
                ' {3, 4} gives parts that start at 0 and 3.
                firstPoint = firstPoint + partCounts(iIndex)
            Next iIndex
        Catch ex As Exception
            ' The error is shown rather than rethrown, so parts after the failing one are not
            ' drawn.
            ShowError("Flecha.Draw")
        End Try
    End Sub
    Public Overrides Overloads Sub Draw(ByVal prn As CatObjects.ObjPrinter, ByVal points() As System.Drawing.Point, ByVal partCounts() As Integer, ByVal numParts As Integer)
        Dim iIndex As Integer
        Dim firstPoint As Integer

        Try
            'Get first point
            firstPoint = 0
            'Draw multipart
            For iIndex = 0 To numParts - 1
                prn.DrawLines(g_hPen, ParteDe(points, firstPoint, partCounts(iIndex)))
                'draw the ties and the pen is selected
                DrawTies(prn, points, firstPoint, partCounts(iIndex))
                firstPoint = firstPoint + partCounts(iIndex)
            Next iIndex
        Catch ex As Exception
            ShowError("Flecha.Draw")
        End Try
    End Sub

    ''' <summary>
    ''' Dibuja, en cada segmento de nuestro Vector, una punta en el principio o final segun sea
    ''' TERMINADOR_FLECHA o TERMINADOR_CUADRADO y en el Angulo AnguloFlecha
    ''' </summary>
    ''' <param name="hdc">Graphics que se utilizará para el dibujado.</param>
    ''' <param name="l">Lista de los segmentos (Point) del Vector.</param>
    ''' <param name="Inicio">Segmento de inicio del Vector respecto a la lista de puntos.</param>
    ''' <param name="lCount">Número de segmentos a tratar para cada Vector.</param>
    ''' <remarks></remarks>
    Private Sub DrawTies(ByRef hdc As Object, ByRef l() As System.Drawing.Point, ByVal Inicio As Integer, ByVal lCount As Integer)
        ' hdc is late bound, so DrawLines goes to either Graphics or ObjPrinter. An arrow end
        ' reads two vertices, so a part needs at least 2 points.
        Dim Angulo As Double
        Dim pl() As System.Drawing.Point
        Dim TieLen As Double
        Dim TieAngle As Double
        Dim lineas As LineSegment

        Try
            ' Pixel length is scaled by g_Size. For example, tieLength 4 and g_Size 2 give 8.
            TieLen = CDbl(g_tieLength) * CDbl(g_Size)
            ' Atan(1)/45 is π/180, so this converts degrees to radians, halved so each barb sits
            ' on one side. For example, AnguloFlecha 15 gives ±7.5°, about 0.131 rad, and a 15°
            ' opening.
            TieAngle = 0.5 * Me.AnguloFlecha * Math.Atan(1) / 45

            'draw the lines
            If TerminadorInicio = TiposDeTerminadores.TERMINADOR_FLECHA Then
                ReDim pl(2)

                'Tie at the start point
                lineas.X1 = l(Inicio).X
                lineas.Y1 = l(Inicio).Y
                lineas.X2 = l(Inicio + 1).X
                lineas.Y2 = l(Inicio + 1).Y
                ' X1,Y1 is the end vertex itself and becomes the tip pl(1). Both barbs are offset
                ' from the angle of the first segment.
                Angulo = Me.Angle(lineas)
                pl(0).X = CInt(lineas.X1 + Math.Cos(Angulo + TieAngle) * TieLen)
                pl(0).Y = CInt(lineas.Y1 + Math.Sin(Angulo + TieAngle) * TieLen)
                pl(1).X = lineas.X1
                pl(1).Y = lineas.Y1
                pl(2).X = CInt(lineas.X1 + Math.Cos(Angulo - TieAngle) * TieLen)
                pl(2).Y = CInt(lineas.Y1 + Math.Sin(Angulo - TieAngle) * TieLen)

                ' Three points make an open V: barb, tip, barb.
                hdc.DrawLines(g_hPen, pl)
            End If

            If TerminadorFinal = TiposDeTerminadores.TERMINADOR_FLECHA Then
                ReDim pl(2)

                'Tie at the end point
                lineas.X1 = l(Inicio + lCount - 1).X
                lineas.Y1 = l(Inicio + lCount - 1).Y
                ' The last segment runs backwards, from the last vertex to the one before it, so
                ' the same barb formula points back along the line.
                lineas.X2 = l(Inicio + lCount - 2).X
                lineas.Y2 = l(Inicio + lCount - 2).Y
                Angulo = Me.Angle(lineas)
                pl(0).X = CInt(lineas.X1 + Math.Cos(Angulo + TieAngle) * TieLen)
                pl(0).Y = CInt(lineas.Y1 + Math.Sin(Angulo + TieAngle) * TieLen)
                pl(1).X = lineas.X1
                pl(1).Y = lineas.Y1
                pl(2).X = CInt(lineas.X1 + Math.Cos(Angulo - TieAngle) * TieLen)
                pl(2).Y = CInt(lineas.Y1 + Math.Sin(Angulo - TieAngle) * TieLen)

                hdc.DrawLines(g_hPen, pl)
            End If

            If TerminadorInicio = TiposDeTerminadores.TERMINADOR_CUADRADO Then
                ' Five points, with the last repeating the first, because DrawLines does not close
                ' the outline. The square is axis-aligned with side 2·TieLen whatever the line
                ' direction. For example, TieLen 3 at (10,10) spans (7,7) to (13,13).
                ReDim pl(4)
                'Tie at the start point
                pl(0).X = CInt(l(Inicio).X - TieLen)
                pl(0).Y = CInt(l(Inicio).Y + TieLen)

                pl(1).X = CInt(l(Inicio).X + TieLen)
                pl(1).Y = CInt(l(Inicio).Y + TieLen)

                pl(2).X = CInt(l(Inicio).X + TieLen)
                pl(2).Y = CInt(l(Inicio).Y - TieLen)

                pl(3).X = CInt(l(Inicio).X - TieLen)
                pl(3).Y = CInt(l(Inicio).Y - TieLen)

                pl(4).X = CInt(l(Inicio).X - TieLen)
                pl(4).Y = CInt(l(Inicio).Y + TieLen)

                hdc.DrawLines(g_hPen, pl)
            End If

            If TerminadorFinal = TiposDeTerminadores.TERMINADOR_CUADRADO Then
                ReDim pl(4)

                'Tie at the end point
                pl(0).X = CInt(l(Inicio + lCount - 1).X - TieLen)
                pl(0).Y = CInt(l(Inicio + lCount - 1).Y + TieLen)

                pl(1).X = CInt(l(Inicio + lCount - 1).X + TieLen)
                pl(1).Y = CInt(l(Inicio + lCount - 1).Y + TieLen)

                pl(2).X = CInt(l(Inicio + lCount - 1).X + TieLen)
                pl(2).Y = CInt(l(Inicio + lCount - 1).Y - TieLen)

                pl(3).X = CInt(l(Inicio + lCount - 1).X - TieLen)
                pl(3).Y = CInt(l(Inicio + lCount - 1).Y - TieLen)

                pl(4).X = CInt(l(Inicio + lCount - 1).X - TieLen)
                pl(4).Y = CInt(l(Inicio + lCount - 1).Y + TieLen)

                hdc.DrawLines(g_hPen, pl)
            End If

        Catch ex As Exception
            ShowError("Flecha.DrawTies")
        End Try
    End Sub

    Public Overrides Function Clonar() As CustomSymbol
        Dim nuevo_Flecha As New Flecha

        ' Goes through the setter, which cannot throw here because g_tieLength is never negative.
        nuevo_Flecha.tieLength = g_tieLength
        nuevo_Flecha.TerminadorInicio = Me.TerminadorInicio
        nuevo_Flecha.TerminadorFinal = Me.TerminadorFinal
        nuevo_Flecha.AnguloFlecha = Me.AnguloFlecha

        Return nuevo_Flecha
    End Function

    ''' <summary>
    ''' Devuelve los vertices de una sola parte del Vector.
    ''' </summary>
    Private Function ParteDe(ByVal points() As System.Drawing.Point, ByVal inicio As Integer, ByVal cuenta As Integer) As System.Drawing.Point()
        Dim parte(cuenta - 1) As System.Drawing.Point
        Array.Copy(points, inicio, parte, 0, cuenta)
        Return parte
    End Function

#End Region

End Class
