Imports System.Windows.Forms

''' <summary>
''' Drives the program's forms against the test database: the startup labels and terminal list, the
''' database dialog's test and save buttons, the NF-e settings save and the save of monitored
''' terminals.
''' </summary>
Public Class BancoDadosTestes

    <Fact>
    Public Sub InicioComBancoConfigurado()
        PrepararInstalacao()
        ' Three terminals, with PC01 and PC03 marked 'Sim': the list must show all three and check
        ' only those two.
        Banco.Executar("insert into tblCadastroCaixa (NumeroPcTerminal, numcadcaixa, Monitorado, NomeSat) values ('PC01', '1', 'Sim', 'NCFe'), ('PC02', '2', '', ''), ('PC03', '3', 'Sim', 'NCFe')")
        ' This mixes a known key with a value, a key that names no setting, and a known key whose
        ' Definicao is empty.
        Banco.Executar("insert into tblConfiguracaoSat (Descricao, Definicao) values ('Sat_MinutosPesquisa', '45'), ('NaoEConfiguracao', 'x'), ('Sat_Busca_Automatica', '')")
        ' With the name blanked, the label at the first assertion can only show NomeBanco if
        ' startup loads it again.
        Configuracoes.Sat_Nome_Banco = ""
        Configuracoes.Sat_MinutosPesquisa = "30"

        Dim principal = Iniciar()
        Try
            Assert.Equal(NomeBanco & " Conectado", principal.lblConexao.Text)
            Assert.Equal("Iniciado", principal.lblAppSituacao.Text)
            Assert.Equal("Padaria Exemplo Ltda - " & Cnpj, principal.lblRasaoEmpresa.Text)
            Assert.Equal({"1", "2", "3"}, principal.lstPDVs.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            Assert.Equal({"1", "3"}, principal.lstPDVs.CheckedItems.Cast(Of ListViewItem).Select(Function(i) i.Text))
            ' The stored 45 wins over the 30 put in the settings before start.
            Assert.Equal("45", Configuracoes.Sat_MinutosPesquisa)
            ' The box of the main window keeps its own choice, which the search follows.
            Assert.True(principal.cbxBuscarAutomatico.Checked)
            Assert.Equal("Sim", Configuracoes.Sat_Busca_Automatica)
            Assert.Equal(Cnpj, Configuracoes.cnpjEmpresa)
        Finally
            ' In Finally so that a failed assertion still closes the main window before the next
            ' test.
            Fechar(principal)
        End Try
    End Sub

    <Fact>
    Public Sub BancoConfiguradoQueNaoExiste()
        PrepararInstalacao()
        ' This rewrites the access file with a name the server has no database for, which gives
        ' the label's "connected but not found" text.
        GravarArquivoAcesso("BancoQueNaoExiste")
        Dim principal = Iniciar()
        Try
            Assert.Equal("Conectado mas o" & vbNewLine & "banco de dados Não encontrado!", principal.lblConexao.Text)
        Finally
            Fechar(principal)
            ' Puts the shared setting back to the real database name for the tests that follow.
            Configuracoes.Sat_Nome_Banco = NomeBanco
        End Try
    End Sub

    <Fact>
    Public Sub TestarConexaoNoDialogo()
        Dim unused = Configuracoes
        Using formulario As New FormBancoDados()
            formulario.Show()
            PreencherAcesso(formulario, NomeBanco)
            ' Button1 is the connection test; Capturar returns the text of each modal box shown
            ' during the click, and exactly one success message is expected.
            Assert.Equal({"Conexão Com Banco " & NomeBanco & " realizada com sucesso!"}, Capturar(AddressOf formulario.Button1.PerformClick))

            ' Only the password changes, so the failure comes from the login.
            formulario.txbSenhaBancoDados.Text = "SenhaErrada"
            Dim mensagens = Capturar(AddressOf formulario.Button1.PerformClick)
            Assert.Single(mensagens)
            Assert.StartsWith("Não foi possivel conectar ao banco de dados, erro: ", mensagens(0))
            Assert.Contains("Login failed", mensagens(0))
        End Using
    End Sub

    <Fact>
    Public Sub GravarNoDialogo()
        PrepararInstalacao()
        ' Saving twice with different days shows that the second save updates the rows: the count
        ' is 10 after each pass, and the days value follows the latest save.
        For Each dias In {"3", "4"}
            Using formulario As New FormBancoDados()
                formulario.Show()
                PreencherAcesso(formulario, NomeBanco)
                formulario.cbxDiasBuscas.Text = dias
                formulario.cbxWhileOuTempo.Text = "TEMPO"
                ' An empty list means the save showed no message box; success is reported in
                ' lblInforme instead.
                Assert.Empty(Capturar(AddressOf formulario.btnGravar.PerformClick))
                Assert.Equal("Novo banco Gravado com sucesso! Click Reiniciar.", formulario.lblInforme.Text)
            End Using
            Assert.Equal(10, CInt(Banco.Valor("select count(*) from tblConfiguracaoSat")))
            Assert.Equal(dias, Banco.Valor("select Definicao from tblConfiguracaoSat where Descricao = 'Sat_Dias_Pesquisas'"))
        Next
        ' "TEMPO" in the combo box is kept in the settings as "T".
        Assert.Equal("T", Configuracoes.Emissao_While_ou_Tempo)

        ' The next start reads the access file back.
        Configuracoes.Sat_Local_Servidor = ""
        ' Blanked so the read below must restore them, with the days from the last save, "4".
        Configuracoes.Sat_Dias_Pesquisas = ""
        Using formulario As New FormBancoDados()
            Assert.True(formulario.DescriptografarAcessobancoDados())
        End Using
        Assert.Equal(Servidor, Configuracoes.Sat_Local_Servidor)
        Assert.Equal("4", Configuracoes.Sat_Dias_Pesquisas)

        ' Without the access file's folder the save fails, and says so.
        Dim pastaBanco As String = Path.Combine(Pasta, "C:", "Taltedex_", "Banco")
        Directory.Move(pastaBanco, pastaBanco & ".fora")
        Try
            Using formulario As New FormBancoDados()
                formulario.Show()
                PreencherAcesso(formulario, NomeBanco)
                formulario.cbxDiasBuscas.Text = "3"
                Dim mensagens = Capturar(AddressOf formulario.btnGravar.PerformClick)
                Assert.Single(mensagens)
                Assert.StartsWith("Erro: ", mensagens(0))
                Assert.NotEqual("Novo banco Gravado com sucesso! Click Reiniciar.", formulario.lblInforme.Text)
            End Using
        Finally
            ' Moved back in Finally so later tests still find the access file's folder.
            Directory.Move(pastaBanco & ".fora", pastaBanco)
        End Try
    End Sub

    <Fact>
    Public Sub PastaUniNFeGravadaVoltaNoInicio()
        PrepararInstalacao()
        Configuracoes.cnpjEmpresa = Cnpj
        ' Two saves with different folders: the second must replace the first, leaving one row
        ' that holds "/tmp/uninfe/".
        For Each pastaUniNFe In {"/tmp/uninfe-antigo/", "/tmp/uninfe/"}
            Using formulario As New FormNFe_Configuracao()
                formulario.Show()
                formulario.txtPastaEmissorUniNFe.Text = pastaUniNFe
                Assert.Empty(Capturar(AddressOf formulario.btnGravar.PerformClick))
            End Using
        Next
        Assert.Equal("/tmp/uninfe/", Banco.Valor("select Definicao from tblConfiguracaoGeral where Descricao = 'PastaUniNFe'"))
        Assert.Equal(1, CInt(Banco.Valor("select count(*) from tblConfiguracaoGeral")))
        ' The send folder joins the saved folder, the CNPJ and "Envio" with backslashes, even
        ' after a folder written with forward slashes: "/tmp/uninfe/" gives
        ' "/tmp/uninfe/\<Cnpj>\Envio".
        Assert.Equal("/tmp/uninfe/\" & Cnpj & "\Envio", Configuracoes.PastaUniNFeEnvio)

        ' Blanked so the startup must restore the folder from tblConfiguracaoGeral.
        Configuracoes.PastaUniNFe = ""
        Dim principal = Iniciar()
        Try
            Assert.Equal("/tmp/uninfe/", Configuracoes.PastaUniNFe)
        Finally
            Fechar(principal)
        End Try
    End Sub

    <Fact>
    Public Sub ConfiguracoesGravadasEmSeguidaTemIdsDiferentes()
        PrepararInstalacao()
        ' In a lambda, so that the module is first used after the settings are in place.
        Dim salvar As Action(Of String) = Sub(nome) SalvarConfiguracoes.SalvarConfiguracaoMensagem(nome, "", "/tmp/" & nome)
        Assert.Empty(Capturar(Sub()
                                  salvar("PastaUniNFe")
                                  salvar("PastaUniNFePDF")
                              End Sub))
        ' Two saves made one right after the other must still get distinct IdUnica values.
        Assert.Equal(2, CInt(Banco.Valor("select count(distinct IdUnica) from tblConfiguracaoGeral")))
    End Sub

    <Fact>
    Public Sub SalvarTerminaisMonitorados()
        PrepararInstalacao()
        ' Only PC01 starts monitored; the test then inverts the choice to terminals 2 and 3.
        Banco.Executar("insert into tblCadastroCaixa (NumeroPcTerminal, numcadcaixa, Monitorado, NomeSat) values ('PC01', '1', 'Sim', 'NCFe'), ('PC02', '2', '', ''), ('PC03', '3', '', '')")
        Dim principal = Iniciar()
        Try
            principal.lstPDVs.Items(0).Checked = False
            principal.lstPDVs.Items(1).Checked = True
            principal.lstPDVs.Items(2).Checked = True
            Capturar(AddressOf principal.btnSalvar.PerformClick)
            Assert.Equal({"2", "3"}, Banco.Linhas("select numcadcaixa from tblCadastroCaixa where Monitorado = 'Sim' order by numcadcaixa").Rows.Cast(Of DataRow).Select(Function(l) CStr(l(0))))
            ' The unchecked terminal's Monitorado becomes an empty string, not NULL.
            Assert.Equal("", Banco.Valor("select Monitorado from tblCadastroCaixa where numcadcaixa = '1'"))
            ' The program's timers or events may rebuild the list after the save, so Esperar pumps
            ' messages for up to 10 seconds until it shows two checked items with the second among
            ' them.
            Esperar(Function() principal.lstPDVs.CheckedItems.Count = 2 AndAlso principal.lstPDVs.Items(1).Checked, 10)
            Assert.Equal({"2", "3"}, principal.lstPDVs.CheckedItems.Cast(Of ListViewItem).Select(Function(i) i.Text))

            ' With every terminal unchecked none stays monitored.
            For Each item As ListViewItem In principal.lstPDVs.Items
                item.Checked = False
            Next
            Capturar(AddressOf principal.btnSalvar.PerformClick)
            ' With every box unchecked the save clears 'Sim' from all rows, including the two set
            ' above.
            Assert.Equal(0, CInt(Banco.Valor("select count(*) from tblCadastroCaixa where Monitorado = 'Sim'")))
        Finally
            Fechar(principal)
        End Try
    End Sub

End Class
