Imports NFe_NFCe_BelsaRia.My

''' <summary>
''' Starts the main window as the program does, and the rows a start reads.
''' </summary>
Friend Module Janela

    Public Const Cnpj As String = "12345678000195"

    ''' <summary>
    ''' The company, its city and the settings of a configured install, with the database access
    ''' file written by the Banco de dados dialog.
    ''' </summary>
    Public Sub PrepararInstalacao()
        Banco.Limpar()
        Banco.Executar("insert into tblDadosEmpresa (CodigoEmpresa, RasaoSocial, NomeFantasia, CnpjEmpresa, IEEmpresa, RegimeTributario, EstEmpresa, CidEmpresa, BairroEmpresa, Endereco, NumEmpresa, CepEmpresa, TelEmpresa, IM) values (1, @p0, @p1, @p2, '123456789', 'Simples Nacional', 'SP', 'São Paulo', 'Centro', 'Rua A', '10', '01001000', '1133334444', '')",
                       "Padaria Exemplo Ltda", "Padaria Exemplo", Cnpj)
        Banco.Executar("insert into tblIBGE (Codigo_Municipio_Completo, Nome_Municipio, UF) values ('3550308', 'Sao Paulo', '35')")
        With Configuracoes
            .TipoEmissa = "NFCe/NFe"
            .SegundosIniciar = "1"
            .Emissao_While_ou_Tempo = "T"
            .Sat_Busca_Automatica = "Sim"
            .ImpresResumComplet = ""
            .Sat_Local_Servidor = Servidor
            .Sat_Nome_Banco = NomeBanco
            .Sat_Usuario_Banco = Usuario
            .Sat_Senha_Banco = Senha
        End With
        GravarArquivoAcesso(NomeBanco)
    End Sub

    ''' <summary>
    ''' The database access file as the Banco de dados dialog writes it.
    ''' </summary>
    Public Sub GravarArquivoAcesso(ByVal nomeBancoDados As String)
        Using formulario As New FormBancoDados()
            PreencherAcesso(formulario, nomeBancoDados)
            Chamar(formulario, "RegistrarAcessoAoBanco")
        End Using
    End Sub

    Public Sub PreencherAcesso(ByVal formulario As FormBancoDados, ByVal nomeBancoDados As String)
        formulario.txbLocalServidor.Text = Servidor
        formulario.txbNomeBancoDados.Text = nomeBancoDados
        formulario.txbUsuarioBancoDados.Text = Usuario
        formulario.txbSenhaBancoDados.Text = Senha
    End Sub

    ''' <summary>
    ''' Shows Form1 and lets its timer run until the application is "Iniciado" or the database
    ''' check has answered.
    ''' </summary>
    Public Function Iniciar() As Form1
        Dim principal As Form1 = MyProject.Forms.Form1
        principal.Show()
        Esperar(Function() principal.lblAppSituacao.Text = "Iniciado" AndAlso principal.lstPDVs.Columns.Count > 0 OrElse principal.lblConexao.Text.Contains("Não encontrado"), 40)
        Return principal
    End Function

    Public Sub Fechar(ByVal principal As Form1)
        principal.btnParar.PerformClick()
        principal.Dispose()
    End Sub

    ''' <summary>
    ''' What the search thread is doing. Read here and not in a test's body: Mono runs the
    ''' module's initializers, which build its connection string from the settings, as soon as
    ''' a method that touches the module is compiled.
    ''' </summary>
    Public Function SituacaoDaBusca() As String
        Return FuncoesNFCe_UniNFe_TempoBusca.Status_FuncaoNFCe
    End Function

End Module
