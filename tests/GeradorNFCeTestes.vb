''' <summary>
''' The NFC-e XML as GerarXml_NFCe writes it for a pending sale, read back from tblXML_NFCe.
''' </summary>
Public Class GeradorNFCeTestes

    ''' <summary>
    ''' Element names are built as Nfe + "local"; lookups without it would match nothing in the
    ''' generated XML.
    ''' </summary>
    Private ReadOnly Nfe As XNamespace = "http://www.portalfiscal.inf.br/nfe"

    ''' <summary>
    ''' Inserts the sale with sat "Nao", then waits for and parses its XML; items are the (product,
    ''' description, unit price, quantity) tuples from Item.
    ''' </summary>
    Private Function GerarXml(ByVal codigoVenda As String, ParamArray itens As Tuple(Of String, String, Double, Double)()) As XElement
        InserirVenda(codigoVenda, "Nao", itens)
        Return XmlGerado(codigoVenda)
    End Function

    Private Function XmlGerado(ByVal codigoVenda As String) As XElement
        ' Switched on before the passes so they generate the sale's XML.
        Configuracoes.Sat_Busca_Automatica = "Sim"
        ' Waits, up to Buscar's default 30 seconds, only for the row to exist, then parses its
        ' XmlGerado.
        Assert.True(Buscar(Function() CInt(Banco.Valor("select count(*) from tblXML_NFCe where CodigoVenda = @p0", codigoVenda)) > 0))
        Return XElement.Parse(CStr(Banco.Valor("select XmlGerado from tblXML_NFCe where CodigoVenda = @p0", codigoVenda)))
    End Function

    Private Function Icms(ByVal xml As XElement, ByVal numeroItem As Integer) As XElement
        ' Picks the det whose nItem equals the 1-based item number, then the single child of its
        ' ICMS element, such as ICMSSN201. Single throws on zero or several matches.
        Return xml.Descendants(Nfe + "det").Single(Function(d) d.@nItem = numeroItem.ToString).Descendants(Nfe + "ICMS").Single().Elements().Single()
    End Function

    <Fact>
    Public Sub ChaveDeAcessoComDigitoVerificador()
        PrepararInstalacao()
        PrepararUniNFe()
        InserirProduto("1", ProdutoSimples)
        Dim xml = GerarXml("5120261216200000", Item("1", "Pao de queijo", 2.5, 4))
        Dim chaveGerada As String = CStr(Banco.Valor("select chaveAcesso from tblXML_NFCe where CodigoVenda = '5120261216200000'"))
        ' Literal layout: 35, current yyMM, CNPJ, model 65, series 001, number 000000001 for the
        ' first note of a cleared database, then ten more digits.
        Assert.Matches("^35" & Now.ToString("yyMM") & Cnpj & "65001000000001\d{10}$", chaveGerada)
        ' The 44th character must equal DigitoVerificador over the first 43, the same computation
        ' Chave uses.
        Assert.Equal(DigitoVerificador(chaveGerada.Substring(0, 43)).ToString, chaveGerada.Substring(43))
        Assert.Equal("NFe" & chaveGerada, xml.Element(Nfe + "infNFe").@Id)
        Assert.Equal(chaveGerada.Substring(43), xml.Descendants(Nfe + "cDV").Single().Value)
    End Sub

    <Fact>
    Public Sub GruposDeIcmsEImpostosAproximados()
        PrepararInstalacao()
        PrepararUniNFe()
        InserirIbpt()
        ' Tax columns are name/value pairs; 1.25 here must come out as pCredSN "1.2500", with four
        ' decimals.
        InserirProduto("1", "201 - Tributada pelo Simples Nacional com permissão de crédito e com cobrança do ICMS por ST",
                       "AliquotaAplicavelCalculoCredito", 1.25, "Credito_ICMS_Aproveitado", 0.15)
        InserirProduto("2", "900 - Outros", "MargemValorAdic_ICMS_ST", 40, "Reducao_BC_ICMS_ST", 10)
        ' 'Pauta(Valor)' must map to modBCST 5.
        InserirProduto("3", "30 - Isenta ou não tributada e com cobrança do ICMS por ST", "Relativo_FCP_ST", 2, "Valor_ICMS_FCP_ST", 1.23, "ModalidDeterm_BC_ST", "Pauta(Valor)")
        InserirProduto("4", "51 - Diferimento")
        InserirProduto("5", "70 - Com redução de base de cálculo e cobrança do ICMS por ST")
        ' Items are numbered 1 to 5 in this order, with line totals 12, 7, 5, 1 and 2.
        Dim xml = GerarXml("5120261216210000", Item("1", "Agua", 3, 4), Item("2", "Suco", 7, 1), Item("3", "Bolo", 5, 1), Item("4", "Cafe", 1, 1), Item("5", "Leite", 2, 1))

        Dim sn201 = Icms(xml, 1)
        Assert.Equal("ICMSSN201", sn201.Name.LocalName)
        Assert.Equal("201", sn201.Element(Nfe + "CSOSN").Value)
        Assert.Equal("1.2500", sn201.Element(Nfe + "pCredSN").Value)

        Dim sn900 = Icms(xml, 2)
        Assert.Equal("ICMSSN900", sn900.Name.LocalName)
        Assert.Equal("40.0000", sn900.Element(Nfe + "pMVAST").Value)
        Assert.Equal("10.0000", sn900.Element(Nfe + "pRedBCST").Value)

        Dim icms30 = Icms(xml, 3)
        Assert.Equal("2.0000", icms30.Element(Nfe + "pFCPST").Value)
        Assert.Equal("1.2300", icms30.Element(Nfe + "vFCPST").Value)
        Assert.Equal("5", icms30.Element(Nfe + "modBCST").Value)

        For Each numeroItem In {4, 5}
            Dim grupo = Icms(xml, numeroItem)
            Assert.Single(grupo.Elements(Nfe + "modBC"))
            ' Item 4 must carry no modBCST, and item 5 exactly one.
            Assert.Equal(If(numeroItem = 4, 0, 1), grupo.Elements(Nfe + "modBCST").Count)
        Next

        ' Each item's IBPT shares (13.45 federal, 18.00 state, 2.00 municipal), rounded, summed
        ' over the sale: 12.00 + 7.00 + 5.00 + 1.00 + 2.00 = 27.00.
        Dim totais = {13.45, 18, 2}.Select(Function(taxa) {12.0, 7, 5, 1, 2}.Sum(Function(valor) Math.Round(valor * taxa / 100, 2, MidpointRounding.AwayFromZero))).ToArray()
        ' Each rate is applied per item and rounded away from zero to cents before summing, e.g.
        ' federal 12 × 13.45% = 1.614 gives 1.61. {0:N2} uses the current culture's separators.
        Assert.Contains(String.Format("Voce pagou aproximadamente: R$ {0:N2} trib. federais / R$ {1:N2} trib. estaduais / R$ {2:N2} trib. municipais.", totais(0), totais(1), totais(2)),
                        xml.Descendants(Nfe + "infCpl").Single().Value)
    End Sub

    ''' <summary>
    ''' After the rollover from series 9 to 10, numbering goes on in series 10, the highest as a
    ''' number.
    ''' </summary>
    <Fact>
    Public Sub NumeracaoSegueNaSerieMaisAlta()
        PrepararInstalacao()
        PrepararUniNFe()
        InserirProduto("1", ProdutoSimples)
        For Each nota In {Tuple.Create("9", "999999"), Tuple.Create("10", "1")}
            ' Two authorized notes: series "9" number 999999 and series "10" number 1. The next
            ' note must be series 10 number 2, so series must compare as numbers; as text, "9"
            ' would sort above "10".
            Banco.Executar("insert into tblXML_NFCe (CodigoVenda, serie, NumeroExtrato, Situacao, chaveAcesso, XmlGerado, XmlRetorno) values ('5120261216220000', @p0, @p1, 'Autorizado', '', '<NFe/>', '<retorno/>')", nota.Item1, nota.Item2)
        Next
        Dim ide = GerarXml("5120261216230000", Item("1", "Pao de queijo", 2.5, 4)).Descendants(Nfe + "ide").Single()
        Assert.Equal("10", ide.Element(Nfe + "serie").Value)
        Assert.Equal("2", ide.Element(Nfe + "nNF").Value)
    End Sub

    ''' <summary>
    ''' A sale in two rows of different sellers, the second carrying a discount of the whole
    ''' sale: vNF sums both rows, and the item takes the whole discount.
    ''' </summary>
    <Fact>
    Public Sub TotaisDeVendaEmDuasLinhasComDescontoTotal()
        PrepararInstalacao()
        PrepararUniNFe()
        InserirProduto("1", ProdutoSimples)
        InserirVenda("5120261216240000", "Nao", Item("1", "Pao de queijo", 2.5, 4))
        ' The first row's total drops from 10 to 6, and the second row adds 4 with a discount of
        ' 10. vNF must be 6 + 4 = 10, and the single item takes the whole 10 as vDesc.
        Banco.Executar("update tblCupomVenda set ValorTotalProduto = 6 where CodigoVenda = '5120261216240000'")
        Banco.Executar("insert into tblCupomVenda (CodigoVenda, NumeroAberturaCaixa, ValorTotalProduto, ValorDesconto, NomeVendedor, StatusVenda) values ('5120261216240000', 1, 4, 10, 'Bia', 'Aberta')")
        ' The sale is already inserted, so only the wait and parse are needed.
        Dim xml = XmlGerado("5120261216240000")
        Dim totais = xml.Descendants(Nfe + "ICMSTot").Single()
        Assert.Equal("10.0000", totais.Element(Nfe + "vNF").Value)
        Assert.Equal("10.0000", totais.Element(Nfe + "vDesc").Value)
        Assert.Equal("10.0000", xml.Descendants(Nfe + "prod").Single().Element(Nfe + "vDesc").Value)
    End Sub

    ''' <summary>
    ''' A delivery sale printed in summary, with a product sold in two lines: the lines make one
    ''' item, and the fee is the freight once.
    ''' </summary>
    <Fact>
    Public Sub FreteDaEntregaNoResumo()
        PrepararInstalacao()
        PrepararUniNFe()
        ' With summary printing on, lines of the same product are expected to merge into one item.
        Configuracoes.ImpresResumComplet = "Sim"
        InserirProduto("1", ProdutoSimples)
        InserirProduto(TaxaEntrega, ProdutoSimples)
        Banco.Executar("insert into tblCliente (cod, NomeCliente, CpfCliente, EnderecoCliente, NumeroCliente, BairroCliente, CidadeCliente, EstadoCliente, CepCliente, TelefoneCliente, TipoPessoa) values ('7', 'Maria Souza', '12345678909', 'Rua B', '20', 'Centro', 'Sao Paulo', 'SP', '01002000', '11999990000', 'F')")
        ' Product 1's lines of 2.50 and 5.00 must merge into one prod with vProd 7.50. The 5.00
        ' fee line must become vFrete rather than an item.
        InserirVenda("5120261216270000", "Nao", Item("1", "Pao de queijo", 2.5, 1), Item("1", "Pao de queijo", 2.5, 2), Item(TaxaEntrega, "Taxa de entrega", 5, 1))
        Banco.Executar("update tblCupomVenda set ficCodigo = '7' where CodigoVenda = '5120261216270000'")
        Dim xml = XmlGerado("5120261216270000")
        Assert.Equal("5.0000", xml.Descendants(Nfe + "ICMSTot").Single().Element(Nfe + "vFrete").Value)
        Assert.Equal("7.5000", xml.Descendants(Nfe + "prod").Single().Element(Nfe + "vProd").Value)
    End Sub

    ''' <summary>
    ''' A company city missing from tblIBGE stops the XML, and the generator says so.
    ''' </summary>
    <Fact>
    Public Sub XmlInterrompidoNaoEConfirmado()
        PrepararInstalacao()
        ' A city name matching no tblIBGE row inserted by PrepararInstalacao.
        Banco.Executar("update tblDadosEmpresa set CidEmpresa = 'Sao Paolo'")
        ' Calls the generator directly with positional arguments; only its Boolean result is
        ' checked, and it must be False.
        Assert.False(CBool(Gerar_NFCe_CupomFiscal.GerarXml_NFCe("5120261216250000", 10.0, 10.0, "", 0.0, 0.0, "", "", "", "", "", "", "", "", "", "", "", "", "1", "1")))
    End Sub

    ''' <summary>
    ''' A sale whose XML fails, first in the product query (a product code that isn't a number),
    ''' then in an item's tax shares (an empty IBPT rate), gets no XML until the data is mended,
    ''' and then its whole XML, in the file the failed passes wrote too.
    ''' </summary>
    <Fact>
    Public Sub XmlComFalhaEGeradoDepoisDaCorrecao()
        PrepararInstalacao()
        PrepararUniNFe()
        IniciarUniNFe()
        InserirProduto("1", ProdutoSimples)
        ' A non-numeric product code: the first failure.
        InserirProduto("A1", ProdutoSimples)
        ' Empty municipal rate: the second failure, still present after A1 is deleted.
        Banco.Executar("insert into tblIBPT (codigo, Estado, nacionalfederal, importadosfederal, estadual, municipal, Fonte, versao) values (@p0, 'SP', '13.45', '17.00', '18.00', '', 'IBPT', '24.1.A')", Ncm)
        InserirVenda("5120261216260000", "Nao", Item("1", "Pao de queijo", 2.5, 4))
        Configuracoes.Sat_Busca_Automatica = "Sim"
        ' A condition that is always true makes exactly one pass; the same holds for the second
        ' call.
        Buscar(Function() True)
        Banco.Executar("delete from tblProduto where Cod = 'A1'")
        Buscar(Function() True)
        Assert.Null(Banco.Valor("select XmlGerado from tblXML_NFCe where CodigoVenda = '5120261216260000'"))

        Banco.Executar("update tblIBPT set municipal = '2.00'")
        ' With a 0-second limit the loop still runs once, so this single pass after the fix must
        ' produce the XML.
        Assert.True(Buscar(Function() Banco.Valor("select XmlGerado from tblXML_NFCe where CodigoVenda = '5120261216260000'") IsNot Nothing, 0))
        Dim infNFe = XElement.Parse(CStr(Banco.Valor("select XmlGerado from tblXML_NFCe where CodigoVenda = '5120261216260000'"))).Element(Nfe + "infNFe")
        ' Exactly one det and a total element: the whole XML, not a partial one left by the
        ' earlier passes.
        Assert.Single(infNFe.Elements(Nfe + "det"))
        Assert.NotNull(infNFe.Element(Nfe + "total"))
    End Sub

End Class
