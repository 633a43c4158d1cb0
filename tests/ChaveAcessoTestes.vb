Public Class ChaveAcessoTestes

    <Fact>
    Public Sub DigitoVerificadorDaChaveDeAcesso()
        Assert.Equal(5, funcoesNfe.modulo11("3524031234567800019565001000000123100004711"))
        Assert.Equal(0, funcoesNfe.modulo11(New String("0"c, 43)))
        Assert.Equal(2, funcoesNfe.modulo11(New String("1"c, 43)))
    End Sub

End Class
