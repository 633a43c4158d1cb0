Imports System.Windows.Forms

Public Class JanelaPrincipalTestes

    ''' <summary>
    ''' The main window's timer runs the searches in TEMPO ("T") and WHILE ("W") mode: a pending
    ''' sale is authorized while the window shows the work, Parar stops new searches and Iniciar
    ''' starts them again.
    ''' </summary>
    <Theory>
    <InlineData("T")>
    <InlineData("W")>
    Public Sub JanelaAcompanhaAEmissao(ByVal modo As String)
        PrepararInstalacao()
        PrepararUniNFe()
        Configuracoes.Emissao_While_ou_Tempo = modo
        InserirProduto("1", ProdutoSimples)
        Dim principal = Iniciar()
        Try
            Assert.Equal(If(modo = "T", "TEMPO", "WHILE"), principal.lblWhileTempo.Text)
            Dim situacoes As New HashSet(Of String)
            Dim autorizada = Function(codigo As String) SituacaoNFCe(codigo) = "Autorizado"
            InserirVenda("5120261216150000", "Nao", Item("1", "Pao de queijo", 2.5, 2))
            Dim acompanhar = Function(condicao As Func(Of Boolean)) Esperar(Function()
                                                                                 situacoes.Add(principal.lblStatus.Text.TrimEnd("."c))
                                                                                 Return condicao()
                                                                             End Function, 90)
            Assert.True(acompanhar(Function() autorizada("5120261216150000")))
            Assert.True(acompanhar(Function() situacoes.Contains("Busca") AndAlso situacoes.Contains("Execultando")))
            Assert.True(Esperar(Function() principal.lblStatus.Text.StartsWith(SituacaoDaBusca()), 10))
            Assert.Matches("^\d\d:\d\d:\d\d     -?\d+$", principal.lblHorario.Text)

            principal.btnParar.PerformClick()
            Assert.Equal("Parado", principal.lblAppSituacao.Text)
            Esperar(Function() SituacaoDaBusca() <> "Busca", 10)
            InserirVenda("5120261216160000", "Nao", Item("1", "Pao de queijo", 2.5, 1))
            Esperar(Function() False, 5)
            Assert.Equal(0, CInt(Banco.Valor("select count(*) from tblXML_NFCe where CodigoVenda = '5120261216160000'")))

            principal.btnIniciar.PerformClick()
            Assert.Equal("Iniciado", principal.lblAppSituacao.Text)
            Assert.True(Esperar(Function() autorizada("5120261216160000"), 90))
        Finally
            Fechar(principal)
        End Try
    End Sub

    ''' <summary>
    ''' The main window hides while a dialog of its menu is open and is shown and usable again
    ''' when the dialog closes itself through its own button.
    ''' </summary>
    <Fact>
    Public Sub JanelaVoltaDepoisDosDialogos()
        PrepararInstalacao()
        Dim principal = Iniciar()
        Try
            Capturar(AddressOf principal.BancoDeDadosToolStripMenuItem.PerformClick, Sub(dialogo) CType(dialogo, FormBancoDados).Button2.PerformClick())
            Assert.True(principal.Visible AndAlso principal.Enabled)
            Assert.Equal("Iniciado", principal.lblAppSituacao.Text)
            Capturar(AddressOf principal.ConfiguraçãoPastasEmissorToolStripMenuItem.PerformClick, Sub(dialogo) CType(dialogo, FormNFe_Configuracao).btnSair.PerformClick())
            Assert.True(principal.Visible AndAlso principal.Enabled)
        Finally
            Fechar(principal)
        End Try
    End Sub

End Class
