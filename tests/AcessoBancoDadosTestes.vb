''' <summary>
''' Checks that the access file written by GravarArquivoAcesso is read back by
''' FormBancoDados.DescriptografarAcessobancoDados, and that reading fails when the file is absent.
''' The first test writes the file and expects it to have 11 lines, with neither the password nor
''' the database name in plain text. It then blanks the settings and expects the read to restore
''' them. The second test deletes AcessoBancoDadosSistema.txt with Usar_BancoDados_Diferentes set to
''' "s" and expects False.
''' </summary>
Public Class AcessoBancoDadosTestes

    <Fact>
    Public Sub ArquivoDeAcessoGravadoVoltaAsConfiguracoes()
        Configuracoes.Usar_BancoDados_Diferentes = ""
        Configuracoes.Sat_Dias_Pesquisas = "3"
        Configuracoes.Sat_MinutosPesquisa = ""
        GravarArquivoAcesso(NomeBanco)
        Using formulario As New FormBancoDados()
            Dim texto As String = File.ReadAllText("C:/Taltedex_/Banco/AcessoBancoDadosSat.txt")
            Assert.Equal(11, File.ReadAllLines("C:/Taltedex_/Banco/AcessoBancoDadosSat.txt").Length)
            Assert.DoesNotContain(Senha, texto)
            Assert.DoesNotContain(NomeBanco, texto)

            ' Blanking these first means the assertions after Using can only pass if the read
            ' wrote them back.
            Configuracoes.Sat_Local_Servidor = ""
            Configuracoes.Sat_Nome_Banco = ""
            Configuracoes.Sat_Senha_Banco = ""
            Configuracoes.Sat_Dias_Pesquisas = ""
            Assert.True(formulario.DescriptografarAcessobancoDados())
        End Using
        Assert.Equal(Servidor, Configuracoes.Sat_Local_Servidor)
        Assert.Equal(NomeBanco, Configuracoes.Sat_Nome_Banco)
        Assert.Equal(Usuario, Configuracoes.Sat_Usuario_Banco)
        Assert.Equal(Senha, Configuracoes.Sat_Senha_Banco)
        Assert.Equal("3", Configuracoes.Sat_Dias_Pesquisas)
        ' Sat_MinutosPesquisa was written as "" and is not blanked before the read, so the empty
        ' value must come through unchanged.
        Assert.Equal("", Configuracoes.Sat_MinutosPesquisa)
    End Sub

    <Fact>
    Public Sub SemArquivoDeAcessoNadaECarregado()
        Configuracoes.Usar_BancoDados_Diferentes = "s"
        Try
            File.Delete("C:\Taltedex_\Banco\AcessoBancoDadosSistema.txt")
            Using formulario As New FormBancoDados()
                Assert.False(formulario.DescriptografarAcessobancoDados())
            End Using
        Finally
            ' Restored in Finally so a failed assertion does not leave "s" in the shared settings
            ' for later tests.
            Configuracoes.Usar_BancoDados_Diferentes = ""
        End Try
    End Sub

End Class
