' Holds shared state for NFC-e emission through UniNFe polling: a SQL Server connection string
' built from application settings, ADO.NET objects, print-layout values, customer and total
' fields, UniNFe return text and XML documents, all as module-level fields shared by the module's
' routines. BuscarNFCe_A_Emitir is the entry point and calls BuscarNFCe_A_Emitir_PorTempo
' repeatedly for as long as BuscarAutomatc_ holds "Sim". Status_FuncaoNFCe reports how that loop
' ended.
Imports System.Xml
Imports System.Xml.Serialization
Imports NFe_NFCe_BelsaRia.FuncoesNFeMono
Imports NFe_NFCe_BelsaRia.FuncoesNFCe_UniNFe_TempoBusca

Partial Module FuncoesNFCe_UniNFe_TempoBusca

    ''' <summary>
    ''' Built once when the module is initialized, so settings changed later are not reflected until
    ''' the application restarts.
    ''' </summary>
    Dim strCon As String = "server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco
    ''' <summary>
    ''' Captured once at initialization, so every routine in the module sees the same machine name.
    ''' </summary>
    Dim nomePc As String = Environment.MachineName
    Private con As SqlClient.SqlConnection
    Private adpt As SqlClient.SqlDataAdapter
    Private tabela As DataTable
    Private Cmd As SqlClient.SqlCommand
    Private dr As SqlClient.SqlDataReader
    Dim incluindo As Boolean
    Dim strCmdSalvar As String
    Dim strCmdAlterar As String
    Dim resultado As MsgBoxResult
    Dim Situacao As String
    Dim TipoImpressao As String      '1 pdf  2 para impressoras texto
    Dim FonteImpressao As Font
    Dim TamanhoFonte As Integer
    Private _texto As String
    Dim PrimeiraColuna_ As Integer          'DEFINE A MARGEM
    Dim TamanhoCabecalho_ As Integer         'DEFINE A MARGEM CENTRO DA FOLHA
    Dim LarguraImpressao_ As Integer       'DEFINE A MARGEM PARA A LETRAS
    Dim QuantidadeColuna_ As Integer         'DEFINE O TAMANHO DOS ITENS(TREIS PARTES)
    Dim Cpf_Cnpj As String = ""
    Dim IE_Cliente As String = ""
    Dim Codigto_Cliente As String = ""
    Dim Nome_Cliente As String = ""
    Dim Rua As String = ""
    Dim numero As String = ""
    Dim Cidade As String = ""
    Dim Cep As String = ""
    Dim Estado As String = ""
    Dim Bairro As String = ""
    Dim Complamento As String = ""
    Dim fone As String = ""
    ''' <summary>
    ''' The string "0" is converted implicitly to the Double value 0 when the module initializes;
    ''' the same holds for the other totals below.
    ''' </summary>
    Dim ValorTotalCupom As Double = "0"
    Dim ValorAReceber As Double = "0"
    Dim tipoRecebimento As String = ""
    Dim ValorDesconto As Double = "0"
    Dim ValorAcrescimo As Double = "0"
    Dim Emitente As String        'Informacoes da empresa que emitin o pedido
    Dim Consumidor As String      'informacoes do cliente
    Dim Produtos As String        'Decricao dos itens
    Dim InformacaoTotais As String 'Descricao Do totais Itens
    Dim Pagamentos As String      'Forma de Pagamentos
    Dim Tributos As String        'Tributos
    Dim LinkChave As String       'Lihk da Chave
    Dim InformacoesChave As String   'Link da Chave
    Dim NumeroProtocolo As String   'Numero do Protocolo
    Dim QRCodeNFCe As String        'QRCode Da notaFiscal
    Dim Observacao As String      'Algumas Mensagem sobre a venda
    Dim Impressao As String       'String responsavel pela  imprecsao
    Dim NumeroNFCe As String
    Dim serie_nfe As String
    'RETORNO UNINFE VARIAVEIS############################################
    Dim MensagemRetorno As String = ""
    Dim RetornoUniNFe As String = ""
    Dim RetornoUniNFeUnica As String = ""
    Dim BuscaRetornoiniciada As Integer = 0
    Dim MenssagemErro As String = ""
    Dim TituloMenssagemErro As String = ""
    Dim txtRetornoUniNFe As String = "" 'retorno do servico UniNfe
    Dim txtRetorno As String = ""  'erro
    Dim txtMensagemUniNFe As String = "" 'erro
    Dim MesagemNFeAutorizada As String = "" 'erro
    Dim UlimalinhaRetorno As String = ""

    Dim txtserie As String
    Dim txtChaveAcesso As String
    Dim txtXML_NFCe As String
    Dim txtCodigoCliente As String
    Dim ConteudotextoErro As String = ""

    Dim IniciarBuscaEnvio As Integer = 0
    Dim Texto_Impressao As String = ""
    Dim Codigo_Empresa_Titular As String = My.Settings.Codigo_Empresa_Titular
    ''' <summary>
    ''' Reads the same setting as Codigo_Empresa_Titular, so both fields start with equal values.
    ''' </summary>
    Dim CodigoEmpresa As String = My.Settings.Codigo_Empresa_Titular
    Dim CodigoRetorno As String = ""

    Dim motivo_nfe As String = ""
    Dim PastaLogoPadraoVipNFCe As String = ""

    Public ExeculcaoWhileTempo As String = ""
    Public ContadorEmissao As Int32 = 0

    Public Solicitante As String
    Public CodigoVenda As String
    Public Status_FuncaoNFCe As String

    Public SituacaoAplicativo As String

    Public BuscarAutomatc_ As String

    ''' <summary>
    ''' Blocks the calling thread, running one timed search per pass until the flag is no longer
    ''' "Sim" or an exception escapes the search.
    ''' </summary>
    Sub BuscarNFCe_A_Emitir()

        Try
            ' The comparison is case-sensitive, so a value such as "sim" stops the loop on its
            ' next check, or prevents it from starting.
            While BuscarAutomatc_ = "Sim"

                BuscarNFCe_A_Emitir_PorTempo()

            End While

            ' Runs only after a normal exit, so the flag reads "Nao" and the status reads
            ' "Parado".
            BuscarAutomatc_ = "Nao"
            Status_FuncaoNFCe = "Parado"
        Catch ex As Exception
            ' Any exception from a pass ends the loop and sets the status to "Erro". The flag is
            ' also reset, so the search only resumes once the flag is set to "Sim" again and this
            ' routine is called anew.
            Status_FuncaoNFCe = "Erro"
            BuscarAutomatc_ = "Nao"
        End Try

    End Sub


    Dim SubXmlNfe_nomeArquivo As String = String.Empty

    Dim SubXmlNfe_mDocumento As XmlDocument = Nothing
    ''' <summary>
    ''' Created once at initialization, so its entries persist across calls unless a routine clears
    ''' the list.
    ''' </summary>
    Dim SubXmlNfe_arquivos As New List(Of String)

    Dim SubXmlNfe_mDocumentoInterno As XmlDocument = Nothing
    Dim SubXmlNfe_mDocumentoSub As XmlDocument = Nothing
    Dim SubIIXmlNfe_mDocumentoSubII As XmlDocument = Nothing
    Dim nProt_NFe As String = ""

End Module
