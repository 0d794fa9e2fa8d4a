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
End Class
