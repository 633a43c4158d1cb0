Public Class EmissaoNFCeTestes

    ''' <summary>
    ''' A configured install with UniNFe, one product, and the automatic search as given.
    ''' </summary>
    Private Sub Preparar(ByVal buscaAutomatica As String)
        PrepararInstalacao()
        PrepararUniNFe()
        Configuracoes.Sat_Busca_Automatica = buscaAutomatica
        InserirProduto("1", ProdutoSimples)
    End Sub

    <Fact>
    Public Sub VendaPendenteDaBuscaAutomaticaEAutorizada()
        Preparar("Sim")
        InserirVenda("5120261216100000", "Nao", Item("1", "Pao de queijo", 2.5, 4))
        Buscar(Function() CInt(Banco.Valor("select count(*) from tblXML_NFCe where Situacao = 'Autorizado'")) > 0)
        Dim nota = Banco.Linhas("select Situacao, XmlRetorno, chaveAcesso, NumeroExtrato from tblXML_NFCe where CodigoVenda = '5120261216100000'")
        Assert.Equal("Autorizado", nota.Rows(0)("Situacao"))
        Assert.Contains("<nProt>", CStr(nota.Rows(0)("XmlRetorno")))
        Assert.Equal("Enviado", Banco.Valor("select Situacao from tblGeradoXmlVenda where CodigoVenda = '5120261216100000'"))
    End Sub

    <Fact>
    Public Sub VendaSatSimEAutorizada()
        Preparar("Nao")
        InserirVenda("5120261216110000", "Sim", Item("1", "Pao de queijo", 2.5, 2))
        Assert.True(Buscar(Function() SituacaoNFCe("5120261216110000") = "Autorizado"))
        Assert.Equal("Enviado", Banco.Valor("select Situacao from tblGeradoXmlVenda where CodigoVenda = '5120261216110000'"))
    End Sub

    <Fact>
    Public Sub VendaSatReiEAutorizada()
        Preparar("Nao")
        InserirVenda("5120261216120000", "Rei", Item("1", "Pao de queijo", 2.5, 2))
        Assert.True(Buscar(Function() SituacaoNFCe("5120261216120000") = "Autorizado"))
        Dim venda = Banco.Linhas("select Situacao, Sat from tblGeradoXmlVenda where CodigoVenda = '5120261216120000'").Rows(0)
        Assert.Equal("Enviado", venda("Situacao"))
        ' Saving the authorized reply turns 'Rei' into 'Sim', so the sale leaves the 'Rei' search.
        Assert.Equal("Sim", venda("Sat"))
    End Sub

    ''' <summary>
    ''' A 'Rei' sale that already has its XML record, in a month for which UniNFe has not made its
    ''' folder of authorized files yet: no authorized file is found, the situation query answers
    ''' that the key is unknown, and the sale is issued again under the same key and number.
    ''' Another key's reply waiting in Retorno is left there.
    ''' </summary>
    <Fact>
    Public Sub VendaSatReiComRegistroConsultaAChave()
        Preparar("Nao")
        InserirVenda("5120261216130000", "Rei", Item("1", "Pao de queijo", 2.5, 2))
        Dim chaveVenda = Chave("65", 7)
        Directory.Delete(Configuracoes.PastaUniNFeBackup.Replace("\", "/") & "/Autorizados/" & Now.ToString("yyyyMM"))
        Dim outraResposta = Configuracoes.PastaUniNFeRetorno.Replace("\", "/") & "/" & Chave("65", 8) & "-sit.xml"
        File.WriteAllText(outraResposta, "<retConsSitNFe xmlns=""http://www.portalfiscal.inf.br/nfe""><cStat>100</cStat><chNFe>" & Chave("65", 8) & "</chNFe></retConsSitNFe>")
        Banco.Executar("insert into tblXML_NFCe (CodigoVenda, NumeroExtrato, serie, Situacao, chaveAcesso, XmlGerado, DataHoraAtualizacao) values ('5120261216130000', '7', '1', 'Enviado', @p0, '<NFe/>', @p1)",
                       chaveVenda, Now.ToString("yyyy-MM-dd HH:mm:ss"))
        Assert.True(Buscar(Function() SituacaoNFCe("5120261216130000") = "Autorizado"))
        Dim nota = Banco.Linhas("select chaveAcesso, NumeroExtrato, XmlRetorno from tblXML_NFCe where CodigoVenda = '5120261216130000'").Rows(0)
        Assert.Equal(chaveVenda, nota("chaveAcesso"))
        Assert.Equal("7", nota("NumeroExtrato"))
        Assert.Contains("<cStat>100</cStat>", CStr(nota("XmlRetorno")))
        Assert.True(File.Exists(Configuracoes.PastaUniNFeCNPJ.Replace("\", "/") & "/BackupRetorno/" & chaveVenda & "-sit.xml"))
        Assert.True(File.Exists(outraResposta))
    End Sub

    ''' <summary>
    ''' A 'Rei' sale whose NFC-e UniNFe authorized while its record stayed 'Enviado': the
    ''' authorized file is found and recorded, and nothing is sent again.
    ''' </summary>
    <Fact>
    Public Sub VendaJaAutorizadaNaoEEmitidaDeNovo()
        Preparar("Nao")
        InserirVenda("5120261216170000", "Rei", Item("1", "Pao de queijo", 2.5, 2))
        Dim chaveVenda = Chave("65", 9)
        Dim nfce = "<NFe xmlns=""http://www.portalfiscal.inf.br/nfe""><infNFe Id=""NFe" & chaveVenda & """ versao=""4.00""><ide><mod>65</mod></ide></infNFe></NFe>"
        Banco.Executar("insert into tblXML_NFCe (CodigoVenda, NumeroExtrato, serie, Situacao, chaveAcesso, XmlGerado, DataHoraAtualizacao) values ('5120261216170000', '9', '1', 'Enviado', @p0, @p1, @p2)",
                       chaveVenda, nfce, Now.ToString("yyyy-MM-dd HH:mm:ss"))
        ' The earlier send, which UniNFe answered after the program had stopped waiting.
        IniciarUniNFe()
        File.WriteAllText(Configuracoes.PastaUniNFeEnvio.Replace("\", "/") & "/" & chaveVenda & "-nfe.xml", nfce)
        Dim autorizados = Configuracoes.PastaUniNFeBackup.Replace("\", "/") & "/Autorizados/" & Now.ToString("yyyyMM") & "/" & chaveVenda
        Assert.True(Esperar(Function() File.Exists(autorizados & "-procNFe.xml"), 20))
        Dim protocolo = XElement.Load(autorizados & "-procNFe.xml").Descendants().First(Function(e) e.Name.LocalName = "nProt").Value

        Assert.True(Buscar(Function() SituacaoNFCe("5120261216170000") = "Autorizado"))
        Assert.Contains("<nProt>" & protocolo & "</nProt>", CStr(Banco.Valor("select XmlRetorno from tblXML_NFCe where CodigoVenda = '5120261216170000'")))
        Assert.Equal(1, CInt(Banco.Valor("select count(*) from tblXML_NFCe where CodigoVenda = '5120261216170000'")))
        ' UniNFe's log: the document reached it once, from the earlier send.
        Assert.Single(File.ReadAllLines(Configuracoes.PastaUniNFe & "uninfe.log").Where(Function(linha) linha.Contains(chaveVenda & "-nfe.xml")))
    End Sub

    ''' <summary>
    ''' A 'Rei' sale with a cancelled NFC-e besides its pending one: the pending one is issued
    ''' again under its number, and the cancelled one keeps its number and key.
    ''' </summary>
    <Fact>
    Public Sub VendaSatReiComNotaCanceladaMantemANota()
        Preparar("Nao")
        InserirVenda("5120261216180000", "Rei", Item("1", "Pao de queijo", 2.5, 2))
        For Each numero In {7, 8}
            Banco.Executar("insert into tblXML_NFCe (CodigoVenda, NumeroExtrato, serie, Situacao, chaveAcesso, XmlGerado, XmlRetorno) values ('5120261216180000', @p0, '1', @p1, @p2, '<NFe/>', @p3)",
                           numero.ToString, If(numero = 7, "Enviado", "Cancelado"), Chave("65", numero), If(numero = 7, "", "<retEvento/>"))
        Next
        Assert.True(Buscar(Function() CInt(Banco.Valor("select count(*) from tblXML_NFCe where CodigoVenda = '5120261216180000' and Situacao = 'Autorizado'")) > 0))
        Dim cancelada = Banco.Linhas("select chaveAcesso, Situacao from tblXML_NFCe where CodigoVenda = '5120261216180000' and NumeroExtrato = '8'")
        Assert.Equal(1, cancelada.Rows.Count)
        Assert.Equal(Chave("65", 8), cancelada.Rows(0)("chaveAcesso"))
        Assert.Equal("Cancelado", cancelada.Rows(0)("Situacao"))
    End Sub

    <Fact>
    Public Sub VendaRejeitadaTemOErroRegistrado()
        Preparar("Sim")
        Banco.Executar("update tblDadosEmpresa set CnpjEmpresa = '1234567800019'")
        InserirVenda("5120261216140000", "Nao", Item("1", "Pao de queijo", 2.5, 2))
        Assert.True(Buscar(Function() SituacaoNFCe("5120261216140000") = "Erro"))
        Assert.Contains("Rejeicao", CStr(Banco.Valor("select Mensagem_Retorno from tblXML_NFCe where CodigoVenda = '5120261216140000'")))
        Assert.Equal("Aguardando", Banco.Valor("select Situacao from tblGeradoXmlVenda where CodigoVenda = '5120261216140000'"))
    End Sub

End Class
