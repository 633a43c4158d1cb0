''' <summary>
''' Runs the NF-e, cancellation, correction letter and voiding flows end to end. Each test first
''' resets the database and the UniNFe folders through Preparar. It then writes pending rows
''' straight into tblNFe or an event table and calls Buscar until the search passes have moved every
''' row out of its waiting state. Finally it checks the statuses, the reply XML and the files the
''' passes left. Evento builds the request text that InserirEvento stores with three file names
''' derived from one base name, and Chave with digitoErrado turns the same flow into a rejection.
''' </summary>
Public Class EmissaoNFeTestes

    ''' <summary>
    ''' Default namespace written into the xmlns attribute of every request built in this class.
    ''' </summary>
    Private Const Nfe As String = "http://www.portalfiscal.inf.br/nfe"

    Private Sub Preparar()
        PrepararInstalacao()
        PrepararUniNFe()
        ' Overrides the "Sim" that PrepararInstalacao leaves, so every test here runs its search
        ' passes with this setting at "Nao".
        Configuracoes.Sat_Busca_Automatica = "Nao"
    End Sub

    ''' <summary>
    ''' Stores a minimal model 55 note, series 1, already in 'Enviado', with only its number in ide;
    ''' the key is used both as chave_nfe and inside the infNFe Id after the "NFe" prefix.
    ''' </summary>
    Private Sub InserirNFe(ByVal chaveNfe As String, ByVal numero As Integer)
        Dim xml = "<NFe xmlns=""" & Nfe & """><infNFe Id=""NFe" & chaveNfe & """ versao=""4.00""><ide><mod>55</mod><nNF>" & numero & "</nNF></ide></infNFe></NFe>"
        ' Positional parameters: @p0 is the key, @p1 the XML and @p2 the number.
        Banco.Executar("insert into tblNFe (chave_nfe, Xml_NFe_Envio, Sistuacao_nfe, serie_nfe, numero_nfe) values (@p0, @p1, 'Enviado', '1', @p2)", chaveNfe, xml, numero)
    End Sub

    ''' <summary>
    ''' The infEvento Id is "ID" + event type + key + "01", e.g. type 110111 with a 44-character key
    ''' gives 54 characters. The detalhe text goes into detEvento unescaped, so it must already be
    ''' well-formed XML. dhEvento is local time with a fixed -03:00 suffix.
    ''' </summary>
    Private Function Evento(ByVal tipo As String, ByVal chaveNfe As String, ByVal detalhe As String) As String
        Return "<envEvento xmlns=""" & Nfe & """ versao=""1.00""><idLote>1</idLote><evento versao=""1.00""><infEvento Id=""ID" & tipo & chaveNfe & "01"">" &
            "<cOrgao>35</cOrgao><tpAmb>2</tpAmb><CNPJ>" & Cnpj & "</CNPJ><chNFe>" & chaveNfe & "</chNFe><dhEvento>" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "-03:00</dhEvento>" &
            "<tpEvento>" & tipo & "</tpEvento><nSeqEvento>1</nSeqEvento><verEvento>1.00</verEvento><detEvento versao=""1.00"">" & detalhe & "</detEvento></infEvento></evento></envEvento>"
    End Function

    Private Sub InserirEvento(ByVal tabela As String, ByVal situacao As String, ByVal chaveNfe As String, ByVal numero As Integer, ByVal texto As String, ByVal nomeBase As String)
        Banco.Executar("insert into " & tabela & " (serie_nfe, numero_nfe, chave_nfe, status_nfe, motivo_nfe, Sistuacao_nfe, Texto_NFe_Envio, NomeArquivo, NomeArquivoRetorno, NomeArquivoBackupAutorizado) values ('1', @p0, @p1, @p2, 'Dados do cliente incorretos', @p2, @p3, @p4, @p5, @p6)",
                       numero, chaveNfe, situacao, texto, nomeBase & "-ped-eve.xml", nomeBase & "-eve.xml", nomeBase & "-procEventoNFe.xml")
    End Sub

    ''' <summary>
    ''' The NF-e is sent after an NFC-e that has the same number, and leaves the NFC-e's record
    ''' as it was; an error file of another note, left in Retorno, is not charged to it. UniNFe
    ''' already holds the accepted note, as when it is sent again, so its authorized copies are
    ''' in place before the reply that carries the protocol.
    ''' </summary>
    <Fact>
    Public Sub NFeEnviadaEAutorizadaOuRejeitada()
        Preparar()
        InserirProduto("1", ProdutoSimples)
        ' The sale is inserted with sat "Sim", so its NFC-e is authorized first and takes a number
        ' that the NF-e below reuses under model 55.
        InserirVenda("5120261216150000", "Sim", Item("1", "Pao de queijo", 2.5, 2))
        Assert.True(Buscar(Function() SituacaoNFCe("5120261216150000") = "Autorizado"))
        ' This number is shared on purpose; the check on XmlAssinada below proves the NF-e left
        ' the NFC-e's row untouched.
        Dim numero = CInt(Banco.Valor("select NumeroExtrato from tblXML_NFCe where CodigoVenda = '5120261216150000'"))
        Dim aceita = Chave("55", numero)
        ' Next number, with the last key digit raised by one mod 10 (a computed 9 becomes 0), so
        ' this note is expected to end in 'Erro'.
        Dim rejeitada = Chave("55", numero + 1, digitoErrado:=True)
        InserirNFe(aceita, numero)
        InserirNFe(rejeitada, numero + 1)
        ' The monthly folder that PrepararUniNFe created for the current yyyyMM.
        Dim autorizados = Configuracoes.PastaUniNFe & Cnpj & "/Backup/Autorizados/" & Now.ToString("yyyyMM") & "/"
        Dim enviada = CStr(Banco.Valor("select Xml_NFe_Envio from tblNFe where chave_nfe = @p0", aceita))
        ' Both authorized copies are written before any pass runs, so the procNFe is already in
        ' place when the reply arrives. It wraps the exact sent XML plus a protNFe whose 15-digit
        ' nProt the assertions below look for.
        File.WriteAllText(autorizados & aceita & "-nfe.xml", enviada)
        File.WriteAllText(autorizados & aceita & "-procNFe.xml", "<nfeProc xmlns=""" & Nfe & """ versao=""4.00"">" & enviada &
                          "<protNFe versao=""4.00""><infProt><chNFe>" & aceita & "</chNFe><nProt>135260000000001</nProt><cStat>100</cStat></infProt></protNFe></nfeProc>")
        ' Error reply named after a key numbered 99, which has no row in tblNFe. Backslashes
        ' become slashes so the path joins with "/".
        Dim erroDeOutraNota = Configuracoes.PastaUniNFeRetorno.Replace("\", "/") & "/" & Chave("55", 99) & "-pro-rec.err"
        File.WriteAllText(erroDeOutraNota, "Rejeicao: Duplicidade de NF-e")
        ' Waits until neither inserted note is still 'Enviado'; a note stuck in that state fails
        ' the test after Buscar's default 30 seconds.
        Assert.True(Buscar(Function() CInt(Banco.Valor("select count(*) from tblNFe where Sistuacao_nfe <> 'Enviado'")) = 2))

        Assert.DoesNotContain(aceita, CStr(Banco.Valor("select XmlAssinada from tblXML_NFCe where CodigoVenda = '5120261216150000'")))
        Dim nota = Banco.Linhas("select Sistuacao_nfe, num_nfe_fat, Xml_Nfe_Retorno from tblNFe where numero_nfe = @p0", numero).Rows(0)
        Assert.Equal("Autorizado", nota("Sistuacao_nfe"))
        ' The foreign .err must still be in Retorno: the pass neither consumed it nor charged it
        ' to either note.
        Assert.True(File.Exists(erroDeOutraNota))
        ' num_nfe_fat must be a 15-digit protocol, and the same value must appear as nProt inside
        ' the stored reply.
        Assert.Matches("^\d{15}$", CStr(nota("num_nfe_fat")))
        Assert.Contains("<nProt>" & CStr(nota("num_nfe_fat")) & "</nProt>", CStr(nota("Xml_Nfe_Retorno")))
        Dim erro = Banco.Linhas("select Sistuacao_nfe, Historico from tblNFe where numero_nfe = @p0", numero + 1).Rows(0)
        Assert.Equal("Erro", erro("Sistuacao_nfe"))
        ' Historico must name this key's own -nfe.err file.
        Assert.Contains(rejeitada & "-nfe.err", CStr(erro("Historico")))
    End Sub

    <Fact>
    Public Sub CancelamentoConfirmadoOuComErro()
        Preparar()
        Dim chaveNfe = Chave("55", 21)
        ' Note 21 starts as 'Autorizado' with an empty <NFe/> element; the cancel must move it to
        ' 'Cancelado'.
        Banco.Executar("insert into tblNFe (chave_nfe, Xml_NFe_Envio, Sistuacao_nfe, serie_nfe, numero_nfe) values (@p0, '<NFe/>', 'Autorizado', '1', 21)", chaveNfe)
        ' Well-formed request with a valid key; the base name follows key_type_sequence.
        InserirEvento("tblNFe_Cancelamento", "Cancelar", chaveNfe, 21, Evento("110111", chaveNfe, "<descEvento>Cancelamento</descEvento><nProt>135260000000001</nProt><xJust>Venda cancelada pelo cliente</xJust>"), chaveNfe & "_110111_01")
        ' Request text that is not XML, under base name pedido-22, so the recorded reason must
        ' start with the request's file name.
        InserirEvento("tblNFe_Cancelamento", "Cancelar", Chave("55", 22), 22, "pedido que nao e XML", "pedido-22")
        Dim malformada = Chave("55", 23, digitoErrado:=True)
        ' Well-formed request whose key fails its check digit; the rejection reason must say so.
        InserirEvento("tblNFe_Cancelamento", "Cancelar", malformada, 23, Evento("110111", malformada, "<descEvento>Cancelamento</descEvento><nProt>135260000000002</nProt><xJust>Venda cancelada pelo cliente</xJust>"), malformada & "_110111_01")
        ' No row may stay in 'Cancelar', including the two failing ones.
        Assert.True(Buscar(Function() CInt(Banco.Valor("select count(*) from tblNFe_Cancelamento where status_nfe = 'Cancelar'")) = 0))

        Assert.Equal("Cancelado", Banco.Valor("select status_nfe from tblNFe_Cancelamento where numero_nfe = 21"))
        Assert.Contains("<cStat>135</cStat>", CStr(Banco.Valor("select Xml_Nfe_Retorno from tblNFe_Cancelamento where numero_nfe = 21")))
        ' The cancel also updates the parent tblNFe row, not only the event row.
        Assert.Equal("Cancelado", Banco.Valor("select Sistuacao_nfe from tblNFe where numero_nfe = 21"))
        Dim erro = Banco.Linhas("select status_nfe, xMotivo_Retorno from tblNFe_Cancelamento where numero_nfe = 22").Rows(0)
        Assert.Equal("Erro", erro("status_nfe"))
        Assert.StartsWith("pedido-22-ped-eve.xml", CStr(erro("xMotivo_Retorno")))
        ' The copy of the .err reply keeps the text that was just read from it.
        Dim copia = File.ReadAllText(Configuracoes.PastaUniNFeBackupErro.Replace("\", "/") & "/pedido-22-eve.err")
        Assert.Contains("pedido-22-ped-eve.xml", copia)
        ' A cancellation that UniNFe rejects is recorded with its reason.
        Dim rejeitado = Banco.Linhas("select status_nfe, xMotivo_Retorno from tblNFe_Cancelamento where numero_nfe = 23").Rows(0)
        ' 'Erro ao cancelar' marks a rejection, apart from the plain 'Erro' of the unreadable
        ' request 22.
        Assert.Equal("Erro ao cancelar", rejeitado("status_nfe"))
        Assert.Contains("digito verificador invalido", CStr(rejeitado("xMotivo_Retorno")))
    End Sub

    <Fact>
    Public Sub CartaCorrecaoConfirmadaOuRejeitada()
        Preparar()
        Dim chaveNfe = Chave("55", 31)
        ' The same detail is used for both letters, so only the key differs between the confirmed
        ' and the rejected request.
        Dim correcao = "<descEvento>Carta de Correcao</descEvento><xCorrecao>Endereco de entrega: Rua B, 20</xCorrecao><xCondUso>A Carta de Correcao e disciplinada pelo paragrafo 1o-A do art. 7o do Convenio S/N</xCondUso>"
        InserirEvento("tblNFe_CartaCorrecao", "Solicitado", chaveNfe, 31, Evento("110110", chaveNfe, correcao), "cce-31")
        Assert.True(Buscar(Function() CInt(Banco.Valor("select count(*) from tblNFe_CartaCorrecao where status_nfe = 'Solicitado'")) = 0))
        Dim carta = Banco.Linhas("select status_nfe, nProt, dhRegEvento, motivo_nfe from tblNFe_CartaCorrecao where numero_nfe = 31").Rows(0)
        Assert.Equal("Confirmado", carta("status_nfe"))
        Assert.Matches("^\d{15}$", CStr(carta("nProt")))
        Assert.Equal(Today, CDate(carta("dhRegEvento")).Date)
        ' Compared as a literal prefix, including its spelling and the pipe separators.
        Assert.StartsWith("Código do Evento: 110110|Seguencia: 1|", CStr(carta("motivo_nfe")))

        ' A letter that UniNFe rejects is recorded with its reason.
        Dim malformada = chaveNfe.Substring(0, 43) & ((CInt(chaveNfe.Substring(43)) + 1) Mod 10)
        InserirEvento("tblNFe_CartaCorrecao", "Solicitado", malformada, 32, Evento("110110", malformada, correcao), "cce-32")
        ' The confirmed letter from above is already out of 'Solicitado', so this wait covers only
        ' the new row.
        Assert.True(Buscar(Function() CInt(Banco.Valor("select count(*) from tblNFe_CartaCorrecao where status_nfe = 'Solicitado'")) = 0))
        Dim rejeitada = Banco.Linhas("select status_nfe, xMotivo_Retorno from tblNFe_CartaCorrecao where numero_nfe = 32").Rows(0)
        ' Status text compared exactly, capital S included.
        Assert.Equal("Erro ao Solicitar", rejeitada("status_nfe"))
        Assert.Contains("digito verificador invalido", CStr(rejeitada("xMotivo_Retorno")))
    End Sub

    <Fact>
    Public Sub InutilizacaoDeNumero()
        Preparar()
        ' Model 65 key for number 41, put on an NFC-e row in 'Erro' so the voiding of 41 can reach
        ' that row through chaveAcesso.
        Dim chaveNfe = Chave("65", 41)
        Banco.Executar("insert into tblXML_NFCe (CodigoVenda, NumeroExtrato, serie, Situacao, chaveAcesso, XmlGerado) values ('999', '41', '1', 'Erro', @p0, '<NFe/>')", chaveNfe)
        ' Two ranges: 41 to 41, a single number, and 43 to 42, whose start is past its end and
        ' which must end in 'Erro'.
        For Each faixa In {Tuple.Create(41, 41, "inu-41"), Tuple.Create(43, 42, "inu-43")}
            ' The Id joins the two-digit year, the CNPJ, model 65, series 001 and both numbers
            ' padded to nine digits, e.g. 41 becomes 000000041.
            Dim texto = "<inutNFe xmlns=""" & Nfe & """ versao=""4.00""><infInut Id=""ID35" & Now.ToString("yy") & Cnpj & "65001" & faixa.Item1.ToString("000000000") & faixa.Item2.ToString("000000000") & """>" &
                "<tpAmb>2</tpAmb><xServ>INUTILIZAR</xServ><cUF>35</cUF><ano>" & Now.ToString("yy") & "</ano><CNPJ>" & Cnpj & "</CNPJ><mod>65</mod><serie>1</serie>" &
                "<nNFIni>" & faixa.Item1 & "</nNFIni><nNFFin>" & faixa.Item2 & "</nNFFin><xJust>Numero pulado por falha na emissao</xJust></infInut></inutNFe>"
            ' Only range 41 carries the NFC-e key; range 43 gets an empty chave_nfe. The file
            ' names come from the tuple's third item.
            Banco.Executar("insert into tblnfe_inutilizado (serie_nfe, numero_nfe, chave_nfe, Situacao, descEvento, TextoEvento, NomeArquivo, NomeArquivoRetorno, NomeArquivoBackupAutorizado) values ('1', @p0, @p1, 'Inutilizar', 'Falha', @p2, @p3, @p4, '')",
                           faixa.Item1, If(faixa.Item1 = 41, chaveNfe, ""), texto, faixa.Item3 & "-ped-inu.xml", faixa.Item3 & "-inu.xml")
        Next
        Assert.True(Buscar(Function() CInt(Banco.Valor("select count(*) from tblnfe_inutilizado where Situacao = 'Inutilizar'")) = 0))

        Dim inutilizado = Banco.Linhas("select Situacao, XmlRetorno from tblnfe_inutilizado where numero_nfe = 41").Rows(0)
        Assert.Equal("Inutilizado", inutilizado("Situacao"))
        Assert.Contains("<cStat>102</cStat>", CStr(inutilizado("XmlRetorno")))
        ' The voiding reaches the NFC-e row, turning its 'Erro' into 'Inutilizado'.
        Assert.Equal("Inutilizado", Banco.Valor("select Situacao from tblXML_NFCe where chaveAcesso = @p0", chaveNfe))
        Assert.Equal("Erro", Banco.Valor("select Situacao from tblnfe_inutilizado where numero_nfe = 43"))
    End Sub

    ''' <summary>
    ''' A cancellation and a correction letter whose replies never come under the names their
    ''' rows expect: each is recorded as an error after its 180-second wait.
    ''' </summary>
    <Fact>
    Public Sub EventosSemRespostaRegistramOTempoExpirado()
        Preparar()
        ' Empty keys, and reply names ending -retorno.xml that no reply will carry, so only the
        ' timeout can close these rows.
        Banco.Executar("insert into tblNFe_Cancelamento (serie_nfe, numero_nfe, chave_nfe, status_nfe, Sistuacao_nfe, NomeArquivo, NomeArquivoRetorno, NomeArquivoBackupAutorizado) values ('1', 24, '', 'Cancelar', 'Cancelar', 'can-24-ped-eve.xml', 'can-24-retorno.xml', '')")
        Banco.Executar("insert into tblNFe_CartaCorrecao (serie_nfe, numero_nfe, chave_nfe, status_nfe, Sistuacao_nfe, NomeArquivo, NomeArquivoRetorno, NomeArquivoBackupAutorizado) values ('1', 34, '', 'Solicitado', 'Solicitado', 'cce-34-ped-eve.xml', 'cce-34-retorno.xml', '')")
        IniciarUniNFe()
        ' A single pass, since the condition is true at once; that pass itself must wait out each
        ' row's 180 seconds before the checks run.
        Buscar(Function() True, 1)
        For Each tabela In {"tblNFe_Cancelamento", "tblNFe_CartaCorrecao"}
            ' Each table holds only the row inserted above, so Rows(0) is that row.
            Dim evento = Banco.Linhas("select status_nfe, xMotivo_Retorno from " & tabela).Rows(0)
            Assert.Equal("Erro", evento("status_nfe"))
            Assert.StartsWith("Tempo de retorno Expirou", CStr(evento("xMotivo_Retorno")))
        Next
    End Sub

    ''' <summary>
    ''' A voiding whose reply never comes under the name the row expects: after the 180-second
    ''' wait the row is left as it was, for the next pass.
    ''' </summary>
    <Fact>
    Public Sub InutilizacaoSemRespostaFicaParaAProximaPassagem()
        Preparar()
        Banco.Executar("insert into tblnfe_inutilizado (serie_nfe, numero_nfe, chave_nfe, Situacao, descEvento, TextoEvento, NomeArquivo, NomeArquivoRetorno, NomeArquivoBackupAutorizado) values ('1', 51, '', 'Inutilizar', 'Falha', 'pedido', 'inu-51-ped-inu.xml', 'inu-51-retorno.xml', '')")
        IniciarUniNFe()
        ' With a 1-second limit, Buscar can only reach 180 seconds if a pass itself blocks that
        ' long. A quick pass ends the loop after about a second, and the next assertion then
        ' fails.
        Dim inicio As Date = Now
        Buscar(Function() Now > inicio.AddSeconds(180), 1)
        Assert.True(Now >= inicio.AddSeconds(180))
        ' Unlike the event rows, a voiding without a reply keeps 'Inutilizar' and is not turned
        ' into an error.
        Assert.Equal("Inutilizar", Banco.Valor("select Situacao from tblnfe_inutilizado where numero_nfe = 51"))
    End Sub

End Class
