''' <summary>
''' The rows the point-of-sale system writes for a sale, and the UniNFe folders the program
''' hands the documents to, with the UniNFe stand-in installed there.
''' </summary>
Friend Module Vendas

    Public Const Ncm As String = "19052090"
    Public Const ProdutoSimples As String = "102 - Tributada pelo Simples Nacional sem permissão de crédito"
    ''' <summary>
    ''' The delivery fee's product, as the settings name it.
    ''' </summary>
    Public Const TaxaEntrega As String = "99"

    ''' <summary>
    ''' Points the settings at Pasta/uninfe/ through the program's own Configuração pastas code,
    ''' with the company's folders that its folder picker creates.
    ''' </summary>
    Public Sub PrepararUniNFe()
        Dim pastaUniNFe As String = Path.Combine(Pasta, "uninfe") & "/"
        If Directory.Exists(pastaUniNFe & Cnpj) Then Directory.Delete(pastaUniNFe & Cnpj, True)
        For Each subpasta In {"Envio", "Backup", "BackupAutorizado", "BackupErro", "BackupReserva", "BackupRetorno"}
            Directory.CreateDirectory(pastaUniNFe & Cnpj & "/" & subpasta)
        Next
        ' UniNFe's own folders: its replies, and the documents it authorized this month.
        Directory.CreateDirectory(pastaUniNFe & Cnpj & "/Retorno")
        Directory.CreateDirectory(pastaUniNFe & Cnpj & "/Backup/Autorizados/" & Now.ToString("yyyyMM"))
        File.Copy(Path.Combine(Stubs, "UniNFe", "uninfe.exe"), pastaUniNFe & "uninfe.exe", True)
        Configuracoes.cnpjEmpresa = Cnpj
        Configuracoes.PastaUniNFe = pastaUniNFe
        Configuracoes.TipoUso_NFe = "HOMOLOGAÇÃO"
        Using formulario As New FormNFe_Configuracao()
            formulario.SalvarConfiguracaoNFe()
        End Using
    End Sub

    ''' <summary>
    ''' A product, with the CST text and the tax columns given as name/value pairs.
    ''' </summary>
    Public Sub InserirProduto(ByVal cod As String, ByVal situacaoTributaria As String, ParamArray impostos As Object())
        Dim colunas As String = ""
        Dim valores As String = ""
        Dim parametros As New List(Of Object) From {cod, situacaoTributaria}
        For i = 0 To impostos.Length - 1 Step 2
            colunas &= ", " & CStr(impostos(i))
            valores &= ", @p" & parametros.Count
            parametros.Add(impostos(i + 1))
        Next
        Banco.Executar("insert into tblProduto (Cod, TipoProduto, NCM_NFE, Cfop, UnidadeMedida, Origem, CST_NFE, SituacaoTributariaCompleta" & colunas & ") values (@p0, 'Revenda', '" & Ncm & "', '5102', 'UN', '0', '102', @p1" & valores & ")", parametros.ToArray())
    End Sub

    Public Sub InserirIbpt()
        Banco.Executar("insert into tblIBPT (codigo, Estado, nacionalfederal, importadosfederal, estadual, municipal, Fonte, versao) values (@p0, 'SP', '13.45', '17.00', '18.00', '2.00', 'IBPT', '24.1.A')", Ncm)
    End Sub

    ''' <summary>
    ''' A finished sale waiting for its NFC-e, paid by card, updated an hour ago, with its items as
    ''' (product, description, unit price, quantity).
    ''' </summary>
    Public Sub InserirVenda(ByVal codigoVenda As String, ByVal sat As String, ParamArray itens As Tuple(Of String, String, Double, Double)())
        If CInt(Banco.Valor("select count(*) from tblAberturaCaixa")) = 0 Then
            Banco.Executar("insert into tblAberturaCaixa (NumeroCaixa, NumeroPcTerminal) values (1, 'PC01')")
            Banco.Executar("insert into tblCadastroCaixa (NumeroPcTerminal, numcadcaixa, Monitorado, NomeSat) values ('PC01', '1', 'Sim', 'NCFe')")
        End If
        Dim total As Double = itens.Sum(Function(i) i.Item3 * i.Item4)
        Banco.Executar("insert into tblGeradoXmlVenda (CodigoVenda, Situacao, DataHoraAtualizacao, ValorTotal, Sat) values (@p0, 'Aguardando', @p1, @p2, @p3)",
                       codigoVenda, Now.AddHours(-1).ToString("yyyy-MM-dd HH:mm:ss"), total, sat)
        Banco.Executar("insert into tblCupomVenda (CodigoVenda, NumeroAberturaCaixa, ValorTotalProduto, ValorDesconto, NomeVendedor, StatusVenda) values (@p0, 1, @p1, 0, 'Ana', 'Aberta')", codigoVenda, total)
        Banco.Executar("insert into tblRegitroTipoRecebimento (CodigoVenda, NomeTipoRecebimento, ValorRecebido, OrdemTipoMonetario, Situacao) values (@p0, 'Cartao Credito', @p1, '03', 'Finalizado')", codigoVenda, total)
        For Each vendido In itens
            Banco.Executar("insert into tblProdVendido (CodigoVenda, Situacao, CodigoProduto, DescProduto, ValorUnitario, ValorTotal, QuantProduto) values (@p0, 'Finalizado', @p1, @p2, @p3, @p4, @p5)",
                           codigoVenda, vendido.Item1, vendido.Item2, vendido.Item3, vendido.Item3 * vendido.Item4, vendido.Item4)
        Next
    End Sub

    Public Function Item(ByVal produto As String, ByVal descricao As String, ByVal valorUnitario As Double, ByVal quantidade As Double) As Tuple(Of String, String, Double, Double)
        Return Tuple.Create(produto, descricao, valorUnitario, quantidade)
    End Function

    ''' <summary>
    ''' Passes of the search thread that the main window's timer starts, as many as the condition
    ''' needs within the time given, with the application "Iniciado" as the main window leaves it;
    ''' the first pass may start UniNFe and find it not yet running.
    ''' </summary>
    Public Function Buscar(ByVal condicao As Func(Of Boolean), Optional ByVal segundos As Integer = 30) As Boolean
        Dim limite As Date = Now.AddSeconds(segundos)
        Do
            FuncoesNFCe_UniNFe_TempoBusca.SituacaoAplicativo = "Iniciado"
            FuncoesNFCe_UniNFe_TempoBusca.BuscarNFCe_A_Emitir_PorTempo()
            If condicao() Then Return True
        Loop While Now < limite
        Return False
    End Function

    ''' <summary>
    ''' An access key of the company for this month, with its check digit worked out here:
    ''' weights 2 to 9 from the right, remainder 0 or 1 giving 0, else 11 minus the remainder.
    ''' </summary>
    Public Function Chave(ByVal modelo As String, ByVal numero As Integer, Optional ByVal digitoErrado As Boolean = False) As String
        Dim semDigito As String = "35" & Now.ToString("yyMM") & Cnpj & modelo & "001" & numero.ToString("000000000") & "1" & "12345678"
        Return semDigito & ((DigitoVerificador(semDigito) + If(digitoErrado, 1, 0)) Mod 10)
    End Function

    Public Function DigitoVerificador(ByVal semDigito As String) As Integer
        Dim soma As Integer = 0
        For i = 0 To semDigito.Length - 1
            soma += CInt(semDigito(semDigito.Length - 1 - i).ToString) * (2 + i Mod 8)
        Next
        Return If(soma Mod 11 < 2, 0, 11 - soma Mod 11)
    End Function

    ''' <summary>
    ''' UniNFe started before the program looks for it, as an install runs it.
    ''' </summary>
    Public Sub IniciarUniNFe()
        Process.Start(New ProcessStartInfo("mono", """" & Configuracoes.PastaUniNFe & "uninfe.exe""") With {.UseShellExecute = False}).Dispose()
        Assert.True(Esperar(Function() Process.GetProcessesByName("uninfe").Length > 0, 20))
    End Sub

    Public Function SituacaoNFCe(ByVal codigoVenda As String) As String
        Return CStr(Banco.Valor("select Situacao from tblXML_NFCe where CodigoVenda = @p0", codigoVenda))
    End Function

End Module
