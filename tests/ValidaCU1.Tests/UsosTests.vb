' The jobs share the program's globals and its forms, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The use codes that frmVALCU1's Load fills from the shipped tables, as UsoValido checks every
''' FXCC use against them.
''' </summary>
Public Class UsosTests
    <Fact>
    Public Sub UsoValidoAcceptsAShippedCodeAndRefusesAnUnknownOne()
        Assert.True(aseguraRsUsos())
        Assert.True(UsoValido("V"))
        Assert.True(UsoValido("AAP.1"))
        Assert.False(UsoValido("XYZ"))
    End Sub

    ''' <summary>A package whose map table has no row for any map.</summary>
    Public Class PaqueteSinMapas
        Public TipoCartoConnector As String = "SHP", ODBCCartoConnector As Object, Filtro As String = "1 = 1", PrefijoODBCAlfaConnector As String = "", EOF As Boolean = True
        Public Function TablaMapa() As Object
            Return Me
        End Function
        Public Function SearchExpression(sWhere As String) As Object
            Return Me
        End Function
    End Class

    <Fact>
    Public Sub DelMunMapaNoDaPorHalladoUnMapaQueNoEsta()
        Dim del = 3, mun = 4
        G_Paquete = New PaqueteSinMapas
        Try
            Assert.False(DelMunMapa(7, del, mun))
            Assert.False(DelMunMapa(7, del, mun))
        Finally
            G_Paquete = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub SoloCaracteresPermitidosGuardaLaUAcentuadaYConDieresis()
        Assert.Equal("ÚLTIMO PINGÜINO", SoloCaracteresPermitidos("último pingüino"))
    End Sub

    <Fact>
    Public Sub QueryViaPoneElHostTrasLaTabla()
        G_Paquete = New PaqueteSinMapas
        Try
            Assert.Contains(" from via@srv a where", QueryVia(3, 4, 5, "@srv"))
        Finally
            G_Paquete = Nothing
        End Try
    End Sub
End Class
