''' <summary>
''' Complex helpers and an in-place FFT on 1-based arrays. Element 0 is never touched.
''' </summary>
Module FFT_mod3
    ' extraído del listado Module Mod_FFT
    ' Ejemplo que permite calcular la transformada rapida de Fourier (FFT) de
    ' un vector de nvalores complejos y su transformada inversa, segun la
    ' siguientes formulas:
    '
    '    Y(k) = Sum(C(n)*exp(-j*2*pi*k*n/nvalores)),          kEntorno.intervalos.extremo1...nvalores-1
    '                 n=0..nvalores-1
    '
    '    C(n) = (1/nvalores)*Sum(Y(k)exp(j*2*pi*n*k/nvalores)), nEntorno.intervalos.extremo1...nvalores-1
    '                   k=0..nvalores-1

    ' El Numero de valores debe ser potencia de 2 : 2, 4, 8, 16, 32, 64, 128, 256,

    Public Structure COMPLEJO
        Dim real As Double ' Parte Real del numero complejo
        Dim imaginario As Double ' Parte Imaginaria del numero complejo
    End Structure

    ''' <summary>
    ''' (a+bi)(c+di) = (ac - bd) + (ad + bc)i. For example, (1+2i)(3+4i) = -5+10i.
    ''' </summary>
    Public Function MulComplejo(Valor1 As COMPLEJO, Valor2 As COMPLEJO) As COMPLEJO
        ' Multiplicacion de numeros complejos
        MulComplejo.real = Valor1.real * Valor2.real - _
        Valor1.imaginario * Valor2.imaginario

        MulComplejo.imaginario = Valor1.real * Valor2.imaginario + _
        Valor1.imaginario * Valor2.real

    End Function

    Public Function SumComplejo(Valor1 As COMPLEJO, Valor2 As COMPLEJO) As COMPLEJO
        ' Suma de Numeros Complejos
        SumComplejo.real = Valor1.real + Valor2.real
        SumComplejo.imaginario = Valor1.imaginario + Valor2.imaginario

    End Function

    Public Function RestaComplejo(Valor1 As COMPLEJO, Valor2 As COMPLEJO) As COMPLEJO
        ' Resta de Numeros Complejos
        RestaComplejo.real = Valor1.real - Valor2.real
        RestaComplejo.imaginario = Valor1.imaginario - Valor2.imaginario

    End Function

    ''' <summary>
    ''' Rounded to 11 decimals, it differs from Math.PI by about 2e-13, which bounds twiddle
    ''' accuracy.
    ''' </summary>
    Public Const Pi As Double = 3.14159265359
    Public Const MatrizBase As Integer = 2 ' Indica la base que debe tener la matriz
    ''' <summary>
    ''' Works in place on vx(1) to vx(nvalores). nvalores must be a power of two; otherwise nx never
    ''' equals it and doubling runs until Integer overflow throws. With 1, nothing changes.
    ''' </summary>
    Public Sub Calcula_FFT_DIR(vx() As COMPLEJO, nvalores As Integer)
        ' Subroutine FFT_DIR realiza la transformacion rapida de fourier
        ' directa ( FFT_DIR) de un vector de valores complejos y obtiene
        ' otro vector de valores complejos
        ' Parametros
        ' vx  Vector de Valores complejos. Dimension:  from  01 to  nvalores
        ' IMPORTANTE: El Parametro es modificada en esta subrutina
        ' nvalores Numero de Valores de nuestra FFT
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim nf As Integer
        Dim nc As Integer
        Dim nx As Integer
        Dim xsub1 As COMPLEJO
        Dim xsub2 As COMPLEJO
        Dim xsub3 As COMPLEJO
        Dim ThX As Double
        Dim ComplejoAux As COMPLEJO
        Dim Wn As COMPLEJO
        Dim Mult2 As COMPLEJO

        nx = 1
        nc = nvalores
        nf = 1
        ' Each pass halves the pair distance nc and doubles the group count nf. For n = 8 it runs
        ' 3 passes, with nc = 4, 2, 1.
        While nx <> nvalores
            nx = nx * MatrizBase
            nc = nc \ MatrizBase
            ' mod quitado por mí.
            For i = 1 To nf
                For j = 1 To nc
                    ' Group i covers 2*nc entries starting at (i-1)*2*nc+1, and its first half
                    ' pairs with its second. For n = 8 and nc = 2 the pairs are (1,3), (2,4),
                    ' (5,7), (6,8).
                    k = j + (i - 1) * nc * MatrizBase
                    xsub1 = vx(k)
                    xsub2 = vx(k + nc)
                    ' The angle depends only on j and nc, so every group of a pass uses the same
                    ' twiddles.
                    ThX = -2 * Pi * (j - 1) / (nc * MatrizBase)
                    Wn.real = Math.Cos(ThX)
                    Wn.imaginario = Math.Sin(ThX)
                    Mult2 = MulComplejo(Wn, RestaComplejo(xsub1, xsub2))
                    ' The sum goes to vx(k) and the difference, turned by the twiddle, to
                    ' vx(k + nc).
                    xsub3 = SumComplejo(xsub1, xsub2)
                    vx(k) = xsub3
                    xsub3 = Mult2
                    vx(k + nc) = xsub3
                Next j
            Next i
            nf = nf * MatrizBase
        End While
        ' Ajusta posiciones. Para poder hacer el calculo interando
        ' En realidad es un algoritmo muy similar a los dos bucles que se pueden hacer arriba
        ' manejando indices.
        j = 1
        ' Bit-reversal reorder on 1-based indices. Swapping only when i < j exchanges each pair
        ' once. For n = 8, positions 2 and 5 swap.
        For i = 1 To nvalores - 1
            If i < j Then
                ComplejoAux = vx(j)
                vx(j) = vx(i)
                vx(i) = ComplejoAux
            End If
            k = nvalores \ MatrizBase
            Do While k < j
                j = j - k
                k = k \ MatrizBase
            Loop
            j = j + k
        Next i
    End Sub
    ''' <summary>
    ''' Negates each imaginary part, runs the forward routine in place, then divides each entry by
    ''' nvalores and negates its imaginary part. The same power-of-two rule applies.
    ''' </summary>
    Public Sub CalculaFFT_INV(vf() As COMPLEJO, nvalores As Integer)
        ' Subroutine FFT_INV realiza la transformacion rapida de fourier
        ' inversa  de un vector de valores complejos y obtiene
        ' otro vector de valores complejos
        ' Parametros
        ' vf  Vector de Valores complejos. Dimension: from  1 to  nvalores
        ' IMPORTANTE: El Parametro es Cambiada en esta subrutina
        ' nvalores Numero de Valores de nuestra FFT
        Dim i As Integer
        'Cabe señalar que la llamada a la subrutina que
        'realiza la transformada directa ha sido sustituida
        'por innecesaria y también habría que llamar a otra
        'subrutina que ordenase los elementos del vector vf (). 
        For i = 1 To nvalores
            vf(i).imaginario = -1 * vf(i).imaginario
        Next
        Calcula_FFT_DIR(vf, nvalores)
        For i = 1 To nvalores
            vf(i).real = vf(i).real / nvalores
            vf(i).imaginario = -1 * vf(i).imaginario / nvalores
        Next
    End Sub

End Module
