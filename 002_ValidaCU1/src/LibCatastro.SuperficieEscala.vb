' Holds catastral helpers: the kinds of table a process can work in, and three independent numeric
' functions. These give the theoretical common area for a local by its use, the largest scale
' denominator allowed by precision and sheet size, and a scale rounded up to a standard series. No
' state is shared between them.
Imports System.Windows.Forms
Imports ValidaCU1.SharedCOM.Tables
Imports ValidaCU1.SharedCOM

Partial Public Module LibCatastro
    ''' <summary>
    ''' Enumeración con el tipo de tablas a consultar
    ''' </summary>
    ''' <remarks>se usa principalmente para saber dentro de que tabla estás tratando según el área en que se ejecute</remarks>
    Public Enum TipoTablas
        ttTablaProvisional = 0
        ttTablaDefinitiva = 1
        ttCruceCU1 = 2
        ttTablaCatastroExterno = 3
        ttTablaSimulacion = 4
        ttTablaRenovacion = 5
        ttTablaFIN = 6
        ttTablaFINExterno = 7
        ttTablaFINSimulacion = 8
        ttTablaFIN2006 = 9
        ttTablaSAUCE = 10
        ttTablaPonParcial = 11
    End Enum

    ''' <summary>
    ''' Función para calcular la superficie máxima de las comunes
    ''' </summary>
    Public Function SuperficieTeoricaComunes(ByVal SuperficieLocal As Double, ByVal UsoLong As String) As Double
        ' Only the first letter of the use counts, case-insensitive, and "O" is treated as "V";
        ' any other letter, or an empty use, gives 0.
        Dim tmpUso As String = UCase(Left(UsoLong, 1))
        If tmpUso = "O" Then tmpUso = "V"
        If tmpUso = "V" Then
            If SuperficieLocal < 360 Then
                ' Exponential below 360, linear above. For 60: 5·1.18² ≈ 6.96, giving 7. At 360
                ' both branches give 36.
                Return Math.Round(5 * (1.18 ^ (SuperficieLocal / 30)), 0)
            Else
                Return Math.Round(SuperficieLocal / 10, 0)
            End If
        ElseIf tmpUso = "A" Then
            If SuperficieLocal < 30 Then
                ' The area of the local itself, capped at 30.
                Return SuperficieLocal * 1
            Else
                Return 30
            End If
        Else
            Return 0
        End If
    End Function


    Public Function denEscalaMax(Precision As Single, Ancho As Single, Alto As Single) As Single
        ' The smaller of two limits wins. Precision 0.5 gives 500; a largest side of 8 gives
        ' 8/0.02 = 400, so 400 is returned.
        Dim Escala As Single = Precision * 1000
        Dim EsBase As Single = Math.Max(Ancho, Alto) / 0.02
        If EsBase < Escala Then
            Escala = EsBase
        End If
        Return Escala
    End Function

    Public Function RedondeaEscala(tmpEscala As Double) As Double

        Dim TmpEsc As Double
        Try
            TmpEsc = tmpEscala 'Entrada
            Dim TmpMult As Double = 1

            ' Reduces the value to a mantissa in (1,10] and keeps the power of ten, so 4200
            ' becomes 4.2 with a multiplier of 1000.
            While TmpEsc > 10
                TmpEsc = TmpEsc / 10
                TmpMult *= 10
            End While
            ' Lets a value a hair above a step, such as 2.0000001, stay at that step.
            TmpEsc *= 0.999999

            ' Rounds up to the next step, so 4.2 becomes 5 and the result is 5000.
            If TmpEsc <= 1.5 Then
                TmpEsc = 1.5
            ElseIf TmpEsc <= 2 Then
                TmpEsc = 2
            ElseIf TmpEsc <= 2.5 Then
                TmpEsc = 2.5
            ElseIf TmpEsc <= 3 Then
                TmpEsc = 3
            ElseIf TmpEsc <= 4 Then
                TmpEsc = 4
            ElseIf TmpEsc <= 5 Then
                TmpEsc = 5
            ElseIf TmpEsc <= 6 Then
                TmpEsc = 6
            ElseIf TmpEsc <= 8 Then
                TmpEsc = 8
            Else

                TmpEsc = 10
            End If

            TmpEsc *= TmpMult
        Catch ex As Exception
            ShowError("RedondeaEscala", ex, False)
        End Try
        Return TmpEsc
    End Function

End Module
