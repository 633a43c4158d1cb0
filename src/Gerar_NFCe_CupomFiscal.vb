' Builds an NFC-e XML document for one or more sales and stores it in SQL Server. GerarXml_NFCe
' first has CarregarEmpresa_NFCe fill the module's company fields and derives the access key. It
' then streams NFCe.xml into the program folder in a fixed order: ide, emit, an optional dest, det
' elements for the sold lines with their product and IBPT data, total, transp, pag and infAdic.
' Sale lines, product tax data, IBPT rates, municipality codes and payments each come from their
' own query, with sale codes bound by ParametrosCodigoVenda. Amounts pass through ToString("N4")
' and ValorPardaoNFCe to become point-decimal text with four places, and the small lookup
' functions turn stored descriptions into the codes the XML carries. Last, the file is read back
' and upserted into tblXML_NFCe once per sale code, and the key is left in ChaveAcessoNFCe.
Imports System.Data.SqlClient
Imports System.Xml

''' <summary>
''' As a Module, each field below exists once for the whole program. GerarXml_NFCe rewrites the
''' company fields, the keys and NFCe.xml on every call, so two calls running at the same time would
''' share and overwrite each other's values.
''' </summary>
Module Gerar_NFCe_CupomFiscal

    ''' <summary>
    ''' Connection, command and reader used by the per-sale save loop at the end of GerarXml_NFCe.
    ''' Each iteration of that loop replaces them with new objects built from strCon.
    ''' </summary>
    Dim con As SqlConnection
    Dim adpt As SqlDataAdapter
    Dim tabela As DataTable
    Dim Cmd As SqlCommand
    Dim dr As SqlDataReader
    Dim incluindo As Boolean
    Dim strCmdSalvar As String
    Dim strCmdAlterar As String
    Dim resultado As MsgBoxResult
    ''' <summary>
    ''' Built once from My.Settings when the module is first used. A later change to the server or
    ''' login settings therefore does not reach strCon or conn_XmlCupom, while the queries that
    ''' build their connection string inline read the settings again on each call.
    ''' </summary>
    Dim strCon As String = "server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & ""


    ''' <summary>
    ''' Connection, command and reader shared by CarregarEmpresa_NFCe and
    ''' CarregarSoftwereHouse_NFCe. Each of those calls creates new objects here and disposes them
    ''' in its Finally.
    ''' </summary>
    Dim con_XmlCupom As SqlConnection
    Dim adpt_XmlCupom As SqlDataAdapter
    Dim tabela_XmlCupom As DataTable
    Dim Cmd_XmlCupom As SqlCommand
    Dim dr_XmlCupom As SqlDataReader
    Dim verificaoSenha As String
    Dim resultado_XmlCupom As MsgBoxResult
    Dim strCon_XmlCupom As String = "server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & ""
    ''' <summary>
    ''' A single connection object kept for the module's lifetime and never replaced here. The
    ''' payment query in GerarXml_NFCe reuses it, opening and closing it around its Fill.
    ''' </summary>
    Dim conn_XmlCupom As New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")

    ''' <summary>
    ''' Read once. It goes into the Historico text and the NomePc column of tblXML_NFCe.
    ''' </summary>
    Dim nomePc As String = Environment.MachineName

    Dim incluirVenda As String = "IncluidoCupom"
    Dim StatusCupom As String = "Nova"
    Dim SituacaoGravado As String = "Gravado"
    Dim Cancelar As String = "Cancelado"

    ''' <summary>
    ''' Product code of the delivery fee. The fee's sold lines become freight spread over the other
    ''' items, and their presence switches indPres to "4". See the filter clauses built in
    ''' GerarXml_NFCe.
    ''' </summary>
    Dim CodigoTaxaEntrega As String = My.Settings.CodTaxaEntrega

    ''' <summary>
    ''' Held as text and summed through CDec. As a module field it keeps its running value from one
    ''' call of GerarXml_NFCe to the next.
    ''' </summary>
    Dim Valor_Total_produtos As String = 0

    ''' <summary>
    ''' Selects the four-decimal branch of ValorPardaoNFCe. With 4, short digit strings are padded
    ''' to five characters before the point goes in four places from the right.
    ''' </summary>
    Dim QtdcasasDecimais As Integer = 4

    Dim Situacao As String
    Dim UltimaLinha As Integer
    ''' <summary>
    ''' Company data filled by CarregarEmpresa_NFCe from tblDadosEmpresa. Each column arrives
    ''' through ToString, so a NULL column becomes "". GerarXml_NFCe reads these for the access key,
    ''' emit, the default customer address, transp and the IBPT state.
    ''' </summary>
    Dim CnpjEmpresa As String
    Dim IEEmpresa As String
    Dim CidEmpresa As String
    Dim BairroEmpresa As String
    Dim Endereco As String
    Dim NumEmpresa As String
    Dim CepEmpresa As String
    Dim TelEmpresa As String
    Dim Email As String
    Dim UFEmpresa As String
    Dim NomeFantasia As String
    Dim RasaoSocial As String
    Dim IBGE_Empresa As String
    Dim codCliente As String
    Dim indRatISSQN As String
    Dim cRegTrib As String
    Dim IM As String
    ''' <summary>
    ''' Filled only by CarregarSoftwereHouse_NFCe.
    ''' </summary>
    Dim CnpjSoftHouse As String
    Dim signAC As String

    ''' <summary>
    ''' The key written into the Id attribute and saved in chaveAcesso. It is cleared at the start
    ''' of each GerarXml_NFCe call, so it stays "" if the call fails before the key is built.
    ''' </summary>
    Public ChaveAcessoNFCe As String
    ''' <summary>
    ''' Once the key is built, this always holds the key made from this call's own parts, even when
    ''' ChaveAcessoNFCe takes the supplied Chave_NFCe_Para_gerar instead.
    ''' </summary>
    Public Chave_Acesso_NFCe As String
    ''' <summary>
    ''' Input set by the caller before GerarXml_NFCe. When it is non-empty and its characters 2 to 5
    ''' equal the current yyMM, the call reuses this key and its random code. A reused key needs at
    ''' least 43 characters, since the code reads Substring(35, 8) and Substring(0, 43) from it.
    ''' </summary>
    Public Chave_NFCe_Para_gerar As String

    ''' <summary>
    ''' Builds NFCe.xml for one or more sales and stores it per sale in tblXML_NFCe. Parameters are
    ''' untyped and bound late. Returns True once a row was stored, and False when a query, the
    ''' XML or its save fails.
    ''' </summary>
    Public Function GerarXml_NFCe(ByVal CodigoVenda, ByVal ValorTotalCupom, ByVal ValorAReceber, ByVal tipoRecebimento, ByVal ValorDesconto, _
                                  ByVal ValorAcrescimo, ByVal Cpf_Cnpj, ByVal IE_Cliente, ByVal Codigto_Cliente, ByVal Nome_Cliente, _
                                  ByVal Rua, ByVal numero, ByVal Cidade, ByVal Cep, ByVal Estado, ByVal Bairro, ByVal Complamento, ByVal fone, _
                                  ByVal Numero_NFCe, ByVal SerieEmpresa)
        ' Fills the company fields before anything reads them. Its result is not checked. When
        ' tblDadosEmpresa has no row or the query fails, the fields keep the previous call's
        ' values. On a first call they stay Nothing, UFEmpresa.Replace below then throws, and the
        ' function returns False.
        CarregarEmpresa_NFCe()
        ChaveAcessoNFCe = ""
        Chave_Acesso_NFCe = ""

        ' NFCe.xml sits in the program's startup folder and is overwritten on each call. Its
        ' content is later read back into XmlGerado.
        Dim diretorio As String = System.Windows.Forms.Application.StartupPath

        diretorio = diretorio & "\NFCe.xml"

        ' The writer is created outside the Try. If the file cannot be created, for example when
        ' it is locked or the folder is read-only, the exception goes to the caller instead of
        ' becoming False.
        Dim writer As New System.Xml.XmlTextWriter(diretorio, System.Text.Encoding.GetEncoding("utf-8"))

        Try

            Dim ident_cnpj As String = FormatoNumero(CnpjEmpresa)
            Dim ident_IE As String = FormatoNumero(IEEmpresa)
            Dim ident_xNome As String = RasaoSocial
            Dim ende_emi As String = Endereco
            Dim ende_emi_xMun As String = CidEmpresa
            Dim ende_emi_UF As String = UFEmpresa
            ' Of these totals only TOT_vProd, TOT_VFRETE and TOT_DESC change below. The others
            ' reach ICMSTot as the 0 they start with.
            Dim TOT_vProd As Double = 0
            Dim TOT_vBC As Double = 0
            Dim TOT_vICMS As Double = 0
            Dim TOT_vICMSDeson As Double = 0
            Dim TOT_vFCP As Double = 0
            Dim TOT_vBCST As Double = 0
            Dim TOT_vST As Double = 0
            Dim TOT_vFCPST As Double = 0
            Dim TOT_vFCPSTRet As Double = 0
            Dim TOT_VFRETE As Double = 0
            Dim TOT_VSEG As Double = 0
            ' TOT_DESC keeps the whole discount for the total's vDesc, while descontoAdcionado is
            ' the remainder that the item loop uses up.
            Dim TOT_DESC As Double = CDbl(ValorDesconto)
            Dim descontoAdcionado As Double = CDbl(ValorDesconto)
            Dim TOT_II As Double = 0
            Dim TOT_IPI As Double = 0
            Dim TOT_vIPIDevol As Double = 0
            Dim TOT_vPIS As Double = 0
            Dim TOT_vCOFINS As Double = 0
            Dim TOT_VOutro As Double = 0
            ' The caller's total, not a sum of the items. It feeds vNF in ICMSTot, the fallback
            ' payment entry and the change calculation.
            Dim vNF As Double = CDbl(ValorTotalCupom)
            Dim DataEmi As Date = Now()
            Dim dhEmi As String = DataEmi.ToString("yyyy-MM-ddTHH:mm:sszzz")

            ' Spaces are removed first because BuscarCodigoEstadoIBGE matches the two-letter
            ' abbreviation exactly. An unmatched state yields "" and a key two characters short.
            Dim ident_cUFIBGE As String = BuscarCodigoEstadoIBGE(UFEmpresa.Replace(" ", ""))
            Dim dataidNFCerfiticado As String = DataEmi.ToString("yyMM")
            Dim ident_CNPJ_Emitente As String = funcoesNfe.removeFormatacao(CnpjEmpresa)
            Dim ident_Mod_Nota As String = "65"
            ' The random number is formatted to eight digits with leading zeros, so 1234 becomes
            ' "00001234".
            Dim ident_cNFCerfiticado As String = String.Format("{0:00000000}", funcoesNfe.RandomNumber(99999999, 9))
            Dim dataidtpEmis As String = "1"

            'Serie da empresa conectada
            Dim ident_Serie1 As String = String.Format("{0:000}", Integer.Parse(SerieEmpresa))
            ' Series and number are padded to three and nine digits: series "1" becomes "001" and
            ' number "57" becomes "000000057". Integer.Parse throws on an empty or non-numeric
            ' value, which ends the call with False through the outer Catch.
            Dim ident_nNF1 As String = String.Format("{0:000000000}", Integer.Parse(Numero_NFCe))
            ' Parsing and reformatting keeps the random code at exactly eight digits.
            Dim ident_cNF1 As String = String.Format("{0:00000000}", Integer.Parse(ident_cNFCerfiticado))

            ' In order, the parts are state code (2), yyMM (4), emitter CNPJ digits (14), model
            ' (2), series (3), number (9), emission type (1) and random code (8). When each part
            ' has that width, the result has 43 characters, and the check digit from modulo11
            ' completes the key. This layout is what makes Substring(2, 4) the month and
            ' Substring(35, 8) the random code below.
            Dim chaveSemDigito As String = ident_cUFIBGE & dataidNFCerfiticado & ident_CNPJ_Emitente & ident_Mod_Nota & ident_Serie1 & ident_nNF1 & dataidtpEmis & ident_cNF1
            Dim digitoVerificador As Integer = funcoesNfe.modulo11(chaveSemDigito)
            ChaveAcessoNFCe = chaveSemDigito & digitoVerificador
            Chave_Acesso_NFCe = ChaveAcessoNFCe

            Dim ident_cUF As String
            Dim ident_cNF As String
            Dim ident_NatOp As String
            Dim ident_Mod As String
            Dim ident_Serie As String
            Dim ident_nNF As String
            Dim ident_dEmi As String
            Dim ident_dSaiEnt As String
            Dim ident_tpNF As String
            Dim ident_idDest As String
            Dim ident_cMunFG As String
            Dim ident_tpImp As String
            Dim ident_cDV As String
            Dim ident_tpAmb As String
            Dim ident_finNFe As String
            Dim ident_indFinal As String
            Dim ident_indPres As String
            Dim ident_procEmi As String
            Dim ident_verProc As String

            Dim ident_cEANTrib As String

            ' An unset Chave_NFCe_Para_gerar keeps the new key, and so does Nothing, because VB
            ' compares Nothing equal to "".
            If Chave_NFCe_Para_gerar = "" Then
                ChaveAcessoNFCe = chaveSemDigito & digitoVerificador
            Else
                ' Characters 2 to 5 of a key are its yyMM. A supplied key is therefore reused only
                ' within the month in which it was built; otherwise the new key stands.
                Dim anoMesChave As String = Chave_NFCe_Para_gerar.Substring(2, 4)
                If anoMesChave <> DataEmi.ToString("yyMM") Then
                    ChaveAcessoNFCe = chaveSemDigito & digitoVerificador
                Else
                    ChaveAcessoNFCe = Chave_NFCe_Para_gerar
                    ' Reusing takes the key's own random code and recomputes its check digit from
                    ' the first 43 characters, so cNF and cDV in ide agree with the reused Id.
                    ident_cNFCerfiticado = Chave_NFCe_Para_gerar.Substring(35, 8)
                    digitoVerificador = funcoesNfe.modulo11(Chave_NFCe_Para_gerar.Substring(0, 43))
                End If
            End If

            ident_cUF = ident_cUFIBGE
            ident_cNF = ident_cNFCerfiticado
            ident_NatOp = "venda"
            ident_Mod = ident_Mod_Nota
            ident_Serie = SerieEmpresa
            ident_nNF = Numero_NFCe

            ' Emission and exit are the same moment, formatted with the local UTC offset as +hh:mm
            ' or -hh:mm.
            ident_dEmi = DataEmi.ToString("yyyy-MM-ddTHH:mm:sszzz")
            ident_dSaiEnt = DataEmi.ToString("yyyy-MM-ddTHH:mm:sszzz")
            ident_tpNF = "1"

            ident_idDest = ""
            ' Example: with the company in "SP", a customer in "SP" or with no state gives "1",
            ' and one in "RJ" gives "2". The test uses Estado as passed, before it is defaulted
            ' further down.
            If Estado = UFEmpresa Or Estado = "" Then
                ident_idDest = "1"
            Else
                ident_idDest = "2"
            End If

            ' The municipality code passes through Convert.ToDecimal, so it must be numeric. An
            ' empty code from a failed lookup throws here, and the call ends with False.
            ident_cMunFG = Convert.ToDecimal(IBGE_Empresa)
            ident_tpImp = "4"

            ident_cDV = digitoVerificador
            ident_tpAmb = "2"

            ' Only the setting "PRODUÇÃO", in any letter case, selects 1. Every other value, empty
            ' included, stays at 2.
            If My.Settings.TipoUso_NFe.ToUpper = "PRODUÇÃO" Then
                ident_tpAmb = "1"
            Else
                ident_tpAmb = "2"
            End If


            ident_finNFe = "1"
            ident_indFinal = "1"
            ident_indPres = "1"

            ' The two clauses split sale lines into the delivery fee product and everything else.
            ' They are spliced into the later queries for the freight sum, the line count and the
            ' item list.
            Dim clausula_filtroNormal As String = "AND b.Cod = '" & CodigoTaxaEntrega & "'"
            Dim clausula_filtroTaxa As String = "AND not b.Cod = '" & CodigoTaxaEntrega & "'"

            ' Without a customer document, name or street, freight comes only from lines of
            ' product '0000'. The item queries then no longer leave out the delivery fee product,
            ' so its lines can appear as ordinary items. This branch also skips the indPres query,
            ' which leaves indPres at "1".
            If Cpf_Cnpj = "" Or Nome_Cliente = "" Or Rua = "" Then
                clausula_filtroNormal = "AND b.Cod = '" & "0000" & "'"
                clausula_filtroTaxa = ""
            Else

                Try


                    Dim cmdBusca As SqlCommand = New SqlCommand()
                    ' The sale codes become parameters of cmdBusca, so the query text must run on
                    ' this same command.
                    Dim listaCodigoVenda As String = ParametrosCodigoVenda(cmdBusca, CodigoVenda)

                    Dim strcomandoBuscarQtdProdVendido As String
                    ' Lists the delivery fee lines of the finished sales. Only whether any row
                    ' comes back matters. Errors other than a failed Fill are swallowed by the
                    ' empty Catch further down, which leaves indPres as it was.
                    strcomandoBuscarQtdProdVendido = "SELECT a.ValorTotal" & vbNewLine & _
                                                    " FROM tblProdVendido (NOLOCK) a," & vbNewLine & _
                                                    "                   tblProduto (NOLOCK) b" & vbNewLine & _
                                                    "                   WHERE  a.CodigoVenda  in (" & listaCodigoVenda & ") " & vbNewLine & _
                                                    "                   AND a.Situacao in('Finalizado') " & vbNewLine & _
                                                    "                   AND a.CodigoProduto=b.Cod" & vbNewLine & _
                                                    "                   " & clausula_filtroNormal & ""

                    Dim cn As SqlConnection = New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";" & vbNewLine & "uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")
                    cmdBusca.CommandText = strcomandoBuscarQtdProdVendido
                    cmdBusca.Connection = cn


                    Dim ds As New DataSet
                    Dim dp As New SqlDataAdapter
                    Try
                        cn.Open()
                        dp.SelectCommand = cmdBusca
                        ' A failed Fill returns False at once. The Finally closes this connection
                        ' first.
                        dp.Fill(ds, "tblProdVendido")
                    Catch ex As Exception
                        Return False
                    Finally
                        cn.Close()
                    End Try

                    Dim linha As Integer = 0
                    Dim Contador1 As Integer = 0

                    For i = 0 To ds.Tables("tblProdVendido").Rows.Count - 1

                        Dim valorTaxa As String = ds.Tables("tblProdVendido").Rows(i).Item("ValorTotal")

                        ' Any fee row marks the sale with indPres "4", which also makes ide carry
                        ' indIntermed.
                        ident_indPres = "4"

                    Next

                Catch ex As Exception

                End Try

            End If

            ident_procEmi = "0"
            ident_verProc = "UNICO V8.0"
            ' Indentation only shapes NFCe.xml. XmlGerado is whatever text XElement produces when
            ' it reloads the file.
            writer.Formatting = Formatting.Indented
            writer.WriteStartDocument()
            writer.WriteStartElement("NFe", "http://www.portalfiscal.inf.br/nfe")
            writer.WriteStartElement("infNFe")

            ' Attributes are opened with WriteStartAttribute and filled by WriteRaw, which writes
            ' the text without escaping. The writer ends each attribute when the next attribute or
            ' element starts. The Id is "NFe" followed by the key.
            writer.WriteStartAttribute("Id")
            writer.WriteRaw("NFe" & ChaveAcessoNFCe & "")

            writer.WriteStartAttribute("versao")
            writer.WriteRaw("4.00")

            '--------------- Tag ide' nNF
            With writer

                ' Elements come out in the order of these calls, so moving a call reorders ide in
                ' the document.
                .WriteStartElement("ide")
                .WriteElementString("cUF", ident_cUF)
                .WriteElementString("cNF", ident_cNF)
                .WriteElementString("natOp", ident_NatOp)
                .WriteElementString("mod", ident_Mod)
                .WriteElementString("serie", ident_Serie)
                .WriteElementString("nNF", ident_nNF)
                .WriteElementString("dhEmi", ident_dEmi)
                .WriteElementString("dhSaiEnt", ident_dSaiEnt)
                .WriteElementString("tpNF", ident_tpNF)
                .WriteElementString("idDest", ident_idDest)
                .WriteElementString("cMunFG", ident_cMunFG)
                .WriteElementString("tpImp", ident_tpImp)
                .WriteElementString("tpEmis", dataidtpEmis)
                .WriteElementString("cDV", ident_cDV)
                .WriteElementString("tpAmb", ident_tpAmb)
                .WriteElementString("finNFe", ident_finNFe)
                .WriteElementString("indFinal", ident_indFinal)
                .WriteElementString("indPres", ident_indPres)
                ' indIntermed appears only for indPres "4", between indPres and procEmi.
                If ident_indPres = "4" Then
                    .WriteElementString("indIntermed", "0")
                End If
                .WriteElementString("procEmi", ident_procEmi)
                .WriteElementString("verProc", ident_verProc)


                .WriteEndElement()
            End With
            '--------------- Fim Tag ('ide')

            '--------------- Tag (emitente)
            With writer

                .WriteStartElement("emit")
                .WriteElementString("CNPJ", ident_CNPJ_Emitente)
                .WriteElementString("xNome", RasaoSocial)
                ' xFant is left out when the company has no trade name.
                If NomeFantasia <> "" Then
                    .WriteElementString("xFant", NomeFantasia)
                End If

                .WriteStartElement("enderEmit")
                .WriteElementString("xLgr", Endereco)
                .WriteElementString("nro", NumEmpresa)
                .WriteElementString("xBairro", BairroEmpresa)
                .WriteElementString("cMun", IBGE_Empresa)
                .WriteElementString("xMun", CidEmpresa)
                .WriteElementString("UF", UFEmpresa)
                .WriteElementString("CEP", FormatoNumero(CepEmpresa))
                .WriteElementString("cPais", "1058")
                .WriteElementString("xPais", "BRASIL")
                .WriteElementString("fone", FormatoNumero(TelEmpresa))

                .WriteEndElement()
                .WriteElementString("IE", FormatoNumero(IEEmpresa))
                ' IM and the fixed CNAE are written together, and only when the company has a
                ' municipal registration.
                If IM <> "" Then
                    .WriteElementString("IM", FormatoNumero(IM))
                    .WriteElementString("CNAE", "6202300")
                End If

                Dim CodRegimeTributario As String = ""

                ' Compared in upper case, so the setting matches in any letter case. When
                ' CarregarEmpresa_NFCe found the company row, it has just copied
                ' tblDadosEmpresa.RegimeTributario into this setting. The plain Simples Nacional
                ' text gives 1, the excess-sublimit text gives 2, and any other text gives 3.
                If My.Settings.RegimeTributario.ToUpper = "Simples Nacional".ToUpper Then
                    CodRegimeTributario = 1
                ElseIf My.Settings.RegimeTributario.ToUpper = "Simples Nacional - excesso de sublimite de receita bruta".ToUpper Then
                    CodRegimeTributario = 2
                Else
                    CodRegimeTributario = 3
                End If

                .WriteElementString("CRT", CodRegimeTributario)
                .WriteEndElement()

            End With

            '--------------- Fim Tag (emitente)

            '--------------- Tag endereço do (destinatário/remetente)
            Dim indDest As String
            indDest = "n"

            ' dest is written only when a CPF or CNPJ was passed. A name or address alone is not
            ' enough.
            If Cpf_Cnpj <> "" Then
                indDest = "s"
            Else
                indDest = "n"
            End If

            If indDest = "s" Then

                With writer

                    .WriteStartElement("dest")

                    ' The length is taken from Cpf_Cnpj as passed, so it must hold digits only.
                    ' Eleven characters write CPF and fourteen write CNPJ. Any other length writes
                    ' neither, and dest then has no document element.
                    Select Case Len(Cpf_Cnpj)

                        Case 11

                            .WriteElementString("CPF", Cpf_Cnpj)

                        Case 14

                            .WriteElementString("CNPJ", Cpf_Cnpj)

                    End Select

                    '-- DESTINATÁRIO 
                    '------------------

                    If Nome_Cliente <> "" Then
                        .WriteElementString("xNome", Nome_Cliente)
                    End If

                    ' An empty city, state or CEP falls back to the company's. These changes stay
                    ' in the parameters, so the IBPT lookup further down also sees the defaulted
                    ' state.
                    If Cidade = "" Then
                        Cidade = CidEmpresa
                    End If

                    If Estado = "" Then
                        Estado = UFEmpresa
                    End If

                    If Cep = "" Then
                        Cep = CepEmpresa
                    End If

                    ' Returns "" when the city and state pair is not found in tblIBGE, which then
                    ' leaves out enderDest below.
                    Dim codCidadeCliente = BuscarCodigoIBGECidade(Cidade, Estado)

                    ' enderDest is all-or-nothing. One empty field, a municipality code that was
                    ' not found, or a CEP that is empty after stripping drops the whole address,
                    ' while xNome stays.
                    If Rua <> "" And numero <> "" And Bairro <> "" And Cidade <> "" And
                        Estado <> "" And codCidadeCliente <> "" And FormatoNumero(Cep) <> "" And
                        fone <> "" Then


                        .WriteStartElement("enderDest")
                        .WriteElementString("xLgr", Rua)
                        .WriteElementString("nro", numero)
                        .WriteElementString("xBairro", Bairro)
                        .WriteElementString("cMun", codCidadeCliente)
                        .WriteElementString("xMun", Cidade)
                        .WriteElementString("UF", Estado)
                        .WriteElementString("CEP", FormatoNumero(Cep))
                        .WriteElementString("cPais", 1058)
                        .WriteElementString("xPais", "BRASIL")
                        .WriteElementString("fone", fone)
                        .WriteEndElement()

                    End If


                    ' indIEDest is 9 on every path. Only a 14-character document with a non-empty
                    ' IE_Cliente adds the IE element.
                    If Len(Cpf_Cnpj) = 14 Then

                        If IE_Cliente <> "" Then
                            .WriteElementString("indIEDest", (9))
                            .WriteElementString("IE", IE_Cliente)
                        Else
                            .WriteElementString("indIEDest", (9))
                        End If

                    Else
                        .WriteElementString("indIEDest", (9))
                    End If


                    .WriteEndElement()
                    'fecha grupo de destinatário
                End With

            End If
            '--------------- Fim Tag (destinatário)

            Dim cstOperacao As String
            Dim ICMSAliquot As String

            '--------------Det------------------------------------------------------------------------------------
            Dim CFOPTotal As String

            'totais de impostos sobre o venda
            Dim vFederal As Double = 0
            Dim vEstadual As Double = 0
            Dim vMunicipal As Double = 0
            Dim vTmunicipal As Double = 0
            Dim vTotTribTotal As Double = 0
            Dim versao As String = ""

            ' entrar is set to "S" right here, so the item block always runs.
            Dim entrar As String = "S"

            'CST Cupom sat interno
            With writer

                If entrar = "S" Then

                    Dim contador3 As Integer = 0

                    Dim ordem As Integer = 0
                    Dim pFCP As String
                    Dim ByIMPRESSÃO As Integer = 0
                    Dim Byimpressaoacompanhamento As Integer = 0
                    Dim ByAdicional As Integer = 0
                    Dim BySabor As Integer = 0
                    Dim ByMateriaPrima As Integer = 0
                    Dim ByRevenda As Integer = 0
                    Dim ByServiço As Integer = 0
                    Dim ByProduzido As Integer = 0
                    Dim ByOpcionais As Integer = 0

                    Dim strcomandoBuscarQtdrestCupomSatInterno As String = ""

                    Dim cmdBusca As SqlCommand = New SqlCommand()
                    ' A fresh command is needed because the parameters from ParametrosCodigoVenda
                    ' belong to the command they were added to.
                    Dim listaCodigoVenda As String = ParametrosCodigoVenda(cmdBusca, CodigoVenda)

                    ' Both query variants first set tblCupomVenda.StatusVenda to 'Finalizado' for
                    ' every sale in the list. That happens before any item is read, even if the
                    ' XML is never completed. "Sim" merges a product's lines of one unit price
                    ' and counts distinct products. Otherwise there is one row per sold line,
                    ' ordered by a.cod, and all rows are counted.
                    If My.Settings.ImpresResumComplet = "Sim" Then

                        ' @ValorFrete sums the fee lines, and @ValorFreteUnitario divides that sum
                        ' by @QtdProduto into a decimal(18,2). Example: fee lines of 10.00 and
                        ' three counted products give 3.33 on each row, so the XML freight totals
                        ' 9.99. When fee lines exist but the count is 0, the division fails, Fill
                        ' throws and the call returns False.
                        strcomandoBuscarQtdrestCupomSatInterno = "" & vbNewLine & _
                                                                    "UPDATE tblCupomVenda set StatusVenda = 'Finalizado' where CodigoVenda  in (" & listaCodigoVenda & ") and " & vbNewLine & _
                                                                    "StatusVenda <> 'Finalizado'" & vbNewLine & _
                                                                    "" & vbNewLine & _
                                                                    "declare @ValorFrete as decimal(18,2) = 0" & vbNewLine & _
                                                                    "declare @ValorFreteUnitario as decimal(18,2) = 0" & vbNewLine & _
                                                                    "declare @QtdProduto as int;" & vbNewLine & _
                                                                    "" & vbNewLine & _
                                                                    "set @ValorFrete = isnull((SELECT sum(a.ValorTotal)" & vbNewLine & _
                                                                    " FROM tblProdVendido (NOLOCK) a," & vbNewLine & _
                                                                    "                   tblProduto (NOLOCK) b" & vbNewLine & _
                                                                    "                   WHERE  a.CodigoVenda  in (" & listaCodigoVenda & ") " & vbNewLine & _
                                                                    "                   AND a.Situacao in('Finalizado') " & vbNewLine & _
                                                                    "                   AND a.CodigoProduto=b.Cod" & vbNewLine & _
                                                                    "                   " & clausula_filtroNormal & "),0)" & vbNewLine & _
                                                                    "" & vbNewLine & _
                                                                    "set @QtdProduto = isnull((SELECT count(DISTINCT CodigoProduto) FROM tblProdVendido (NOLOCK) a," & vbNewLine & _
                                                                    "                   tblProduto (NOLOCK) b" & vbNewLine & _
                                                                    "                   WHERE  a.CodigoVenda  in (" & listaCodigoVenda & ") " & vbNewLine & _
                                                                    "                   AND a.Situacao in('Finalizado') " & vbNewLine & _
                                                                    "                   AND a.CodigoProduto=b.Cod" & vbNewLine & _
                                                                    "                   " & clausula_filtroTaxa & "),0)" & vbNewLine & _
                                                                    "if @ValorFrete > 0" & vbNewLine & _
                                                                    "set @ValorFreteUnitario = @ValorFrete / @QtdProduto" & vbNewLine & _
                                                                    "" & vbNewLine & _
                                                                    "SELECT a.CodigoProduto, a.DescProduto, ValorUnitario, Sum(ValorTotal) as ValorTotal," & vbNewLine & _
                                                                    "Sum(QuantProduto) as QuantProduto, @ValorFreteUnitario as ValorFrete," & vbNewLine & _
                                                                    "@QtdProduto as QtdProduto" & vbNewLine & _
                                                                    "FROM tblProdVendido (NOLOCK) a," & vbNewLine & _
                                                                    "                   tblProduto (NOLOCK) b" & vbNewLine & _
                                                                    "                   WHERE  a.CodigoVenda  in (" & listaCodigoVenda & ") AND " & vbNewLine & _
                                                                    "                   a.Situacao in('Finalizado') " & vbNewLine & _
                                                                    "                   AND a.CodigoProduto=b.Cod " & clausula_filtroTaxa & "" & vbNewLine & _
                                                                    "                   AND b.TipoProduto in ('Produzido','Adicionais','Opcionais','Revenda','Serviço')" & vbNewLine & _
                                                                    "                   group by CodigoProduto, a.DescProduto, a.ValorUnitario"
                    Else
                        ' In this variant @QtdProduto counts every line outside the fee filter
                        ' rather than distinct products, since each sold line comes back as its
                        ' own row and carries one share of the freight.
                        strcomandoBuscarQtdrestCupomSatInterno = "" & vbNewLine & _
                                                                    "UPDATE tblCupomVenda set StatusVenda = 'Finalizado' where CodigoVenda  in (" & listaCodigoVenda & ") and " & vbNewLine & _
                                                                    "StatusVenda <> 'Finalizado'" & vbNewLine & _
                                                                    "" & vbNewLine & _
                                                                    "declare @ValorFrete as decimal(18,2) = 0" & vbNewLine & _
                                                                    "declare @ValorFreteUnitario as decimal(18,2) = 0" & vbNewLine & _
                                                                    "declare @QtdProduto as int;" & vbNewLine & _
                                                                    "" & vbNewLine & _
                                                                    "set @ValorFrete = isnull((SELECT sum(a.ValorTotal)" & vbNewLine & _
                                                                    " FROM tblProdVendido (NOLOCK) a," & vbNewLine & _
                                                                    "                   tblProduto (NOLOCK) b" & vbNewLine & _
                                                                    "                   WHERE  a.CodigoVenda  in (" & listaCodigoVenda & ") " & vbNewLine & _
                                                                    "                   AND a.Situacao in('Finalizado') " & vbNewLine & _
                                                                    "                   AND a.CodigoProduto=b.Cod" & vbNewLine & _
                                                                    "                   " & clausula_filtroNormal & "),0)" & vbNewLine & _
                                                                    "" & vbNewLine & _
                                                                    "set @QtdProduto = isnull((SELECT count(*) FROM tblProdVendido (NOLOCK) a," & vbNewLine & _
                                                                    "                   tblProduto (NOLOCK) b" & vbNewLine & _
                                                                    "                   WHERE  a.CodigoVenda  in (" & listaCodigoVenda & ") " & vbNewLine & _
                                                                    "                   AND a.Situacao in('Finalizado') " & vbNewLine & _
                                                                    "                   AND a.CodigoProduto=b.Cod" & vbNewLine & _
                                                                    "                   " & clausula_filtroTaxa & "),0)" & vbNewLine & _
                                                                    "if @ValorFrete > 0" & vbNewLine & _
                                                                    "set @ValorFreteUnitario = @ValorFrete / @QtdProduto" & vbNewLine & _
                                                                    "" & vbNewLine & _
                                                                    "SELECT a.CodigoProduto, a.DescProduto,a.ValorUnitario, a.ValorTotal," & vbNewLine & _
                                                                    "Sum(QuantProduto) as QuantProduto, @ValorFreteUnitario as ValorFrete," & vbNewLine & _
                                                                    "@QtdProduto as QtdProduto" & vbNewLine & _
                                                                    "FROM tblProdVendido (NOLOCK) a," & vbNewLine & _
                                                                    "                   tblProduto (NOLOCK) b" & vbNewLine & _
                                                                    "                   WHERE  a.CodigoVenda  in (" & listaCodigoVenda & ") " & vbNewLine & _
                                                                    "                   AND a.Situacao in('Finalizado') " & vbNewLine & _
                                                                    "                   AND a.CodigoProduto=b.Cod " & clausula_filtroTaxa & "" & vbNewLine & _
                                                                    "                   AND b.TipoProduto in ('Produzido','Adicionais','Opcionais','Revenda','Serviço')" & vbNewLine & _
                                                                    "                   group by a.cod, CodigoProduto, a.DescProduto, a.ValorUnitario, a.ValorTotal" & vbNewLine & _
                                                                    "                   order by a.cod asc"

                    End If


                    Dim cn As SqlConnection = New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";" & vbNewLine & "uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")
                    ' Fill runs the whole batch, the UPDATE included, and loads the final SELECT,
                    ' the only statement that returns rows, into tblProdVendido.
                    cmdBusca.CommandText = strcomandoBuscarQtdrestCupomSatInterno
                    cmdBusca.Connection = cn


                    Dim ds As New DataSet
                    Dim dp As New SqlDataAdapter
                    Try
                        cn.Open()
                        dp.SelectCommand = cmdBusca
                        dp.Fill(ds, "tblProdVendido")
                    Catch ex As Exception
                        Return False
                    Finally
                        cn.Close()
                    End Try

                    Dim linha As Integer = 0
                    Dim Contador1 As Integer = 0

                    ' Each row produces the det elements of one item. A DBNull in any of the
                    ' columns read here throws out of the loop, and the outer Catch ends the call
                    ' with False.
                    For i = 0 To ds.Tables("tblProdVendido").Rows.Count - 1
                        Dim codProdVend As String = ds.Tables("tblProdVendido").Rows(i).Item("CodigoProduto")
                        Dim Descricao As String = ds.Tables("tblProdVendido").Rows(i).Item("DescProduto")
                        Dim qtde As Double = ds.Tables("tblProdVendido").Rows(i).Item("QuantProduto")
                        Dim qtd As Double = qtde

                        Dim ValorUnitario As Double = ds.Tables("tblProdVendido").Rows(i).Item("ValorUnitario")
                        Dim ValorTotalItem As Double = ds.Tables("tblProdVendido").Rows(i).Item("ValorTotal")

                        Dim ValorFrete As Double = ds.Tables("tblProdVendido").Rows(i).Item("ValorFrete")
                        Dim QtdProduto As Double = ds.Tables("tblProdVendido").Rows(i).Item("QtdProduto")

                        ' Every row carries the same share, so TOT_VFRETE grows by it once per
                        ' row: 3.33 on three rows gives 9.99.
                        TOT_VFRETE += ValorFrete

                        Dim Valor_desconto As Double = 0
                        ' The discount is spread over items in row order. An item not larger than
                        ' the remaining discount takes its whole total, and the rest moves on.
                        ' Example: 15.00 over items of 10.00 and 20.00 puts 10.00 on the first and
                        ' 5.00 on the second. Only a discount above the items' total leaves a
                        ' remainder on no item, while total vDesc carries the full ValorDesconto.
                        If descontoAdcionado > 0 Then

                            If descontoAdcionado < ValorTotalItem Then
                                Valor_desconto = descontoAdcionado
                                descontoAdcionado = 0
                            Else

                                Dim Desc As Double = ValorTotalItem
                                ' The item total is rounded to four places through N4 text, and
                                ' that text converts back to Double under the current culture
                                ' before it is subtracted.
                                descontoAdcionado = descontoAdcionado - (Desc.ToString("N4"))
                                Valor_desconto = Desc.ToString("N4")

                            End If


                        End If


                        If TOT_VFRETE > 0 Then

                        End If

                        ' The total vProd sums the query's ValorTotal values as read, before the
                        ' rounding steps below.
                        TOT_vProd = TOT_vProd + ValorTotalItem

                        ' The product is held as culture text, its points become commas, and the
                        ' text turns back into Double. That reads back the same number only under
                        ' a culture whose decimal separator is a comma, such as pt-BR, where 2 ×
                        ' 1,25 gives "2,5".
                        Dim Valor_total_produto_Item As String = qtde * ValorUnitario

                        Dim Filtro_total_produto_Item As Double = Valor_total_produto_Item.Replace(".", ",")

                        Dim Valor_total_produto_Formatado As String = Filtro_total_produto_Item.ToString("N4")


                        ' CDec reads the N4 text under the current culture, so "2,5000" adds 2.5
                        ' where the comma is the decimal separator.
                        Valor_Total_produtos = CDec(Valor_Total_produtos) + CDec(Valor_total_produto_Formatado)

                        ' ValorPardaoSat works on the Double's culture text, so "3,5" becomes
                        ' "3,50". Assigning the result back to the Double leaves the number as it
                        ' was.
                        ValorUnitario = ValorPardaoSat(ValorUnitario)
                        Dim Filtro_ValorUnitario As String
                        Filtro_ValorUnitario = Editar_Texto.Numero_sem_ponto(ValorUnitario)
                        Filtro_ValorUnitario = ConverterValorPadrao(Filtro_ValorUnitario)


                        ValorTotalItem = ValorPardaoSat(ValorTotalItem)
                        Dim Filtro_ValorTotalItem As String
                        Filtro_ValorTotalItem = Editar_Texto.Numero_sem_ponto(ValorUnitario)
                        Filtro_ValorTotalItem = ConverterValorPadrao(Filtro_ValorTotalItem)

                        ' nItem counts the rows of the item query, starting at 1.
                        Contador1 = Contador1 + 1

                        ' A new connection per item row, opened and closed around the product
                        ' Fill.
                        Dim con As SqlConnection = New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";" & vbNewLine & "uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")

                        ' Cod is compared as a number, so a sold code of "0042" finds product 42.
                        ' CodigoBarras is one barcode row of the product, or "" when it has none.
                        Dim es As String = "SELECT * , " & vbNewLine & _
"isnull((select top 1 CodigoBarras from tblCodigo_barra b (NOLOCK) " & vbNewLine & _
"where b.Codigo_Produto = a.Cod),'') as CodigoBarras" & vbNewLine & _
                                            "FROM tblProduto a (NOLOCK) WHERE  convert(bigint,Cod) = @Cod"

                        Dim cmdd As New SqlCommand(es)
                        cmdd.Connection = con
                        cmdd.Parameters.AddWithValue("@Cod", codProdVend)


                        Dim mds As New DataSet
                        Dim mdp As New SqlDataAdapter
                        Try
                            con.Open()
                            mdp.SelectCommand = cmdd
                            mdp.Fill(mds, "tblProduto")
                        Catch ex As Exception
                            Return False
                        Finally
                            con.Close()

                        End Try

                        Dim total As Double
                        Dim soma As Double

                        ' All columns are read before det is opened. A DBNull in any column, or an
                        ' error while the item is written, ends the function with False at the
                        ' Catch below, since the item's amounts are already in TOT_vProd,
                        ' TOT_VFRETE and the discount. Each product row matching the numeric Cod
                        ' writes its own det with the same nItem.
                        For x = 0 To mds.Tables("tblProduto").Rows.Count - 1
                            Try
                                Dim codProduto As String = mds.Tables("tblProduto").Rows(x).Item("Cod")
                                Dim NCM_NFE As String = mds.Tables("tblProduto").Rows(x).Item("NCM_NFE")
                                Dim Cfop As String = mds.Tables("tblProduto").Rows(x).Item("Cfop")

                                Dim UnidadeMedida As String = mds.Tables("tblProduto").Rows(x).Item("UnidadeMedida")
                                Dim RegraCalculo As String = mds.Tables("tblProduto").Rows(x).Item("RegraCalculo")
                                Dim Origem As String = mds.Tables("tblProduto").Rows(x).Item("Origem")
                                Dim CST_NFE As String = mds.Tables("tblProduto").Rows(x).Item("CST_NFE")
                                Dim CSOSN As String = mds.Tables("tblProduto").Rows(x).Item("CSOSN")
                                Dim Cst_Icms As String = mds.Tables("tblProduto").Rows(x).Item("Cst_Icms")
                                Dim Aliq_icms_iss As String = mds.Tables("tblProduto").Rows(x).Item("Aliq_icms_iss")
                                Dim Cst_pis As String = mds.Tables("tblProduto").Rows(x).Item("Cst_pis")
                                Dim Aliq_pis As String = mds.Tables("tblProduto").Rows(x).Item("Aliq_pis")
                                Dim Cst_Confins As String = mds.Tables("tblProduto").Rows(x).Item("Cst_Confins")
                                Dim Aliq_Confins As String = mds.Tables("tblProduto").Rows(x).Item("Aliq_Confins")
                                Dim Reducao_bc_icms As Double = mds.Tables("tblProduto").Rows(x).Item("Reducao_bc_icms")
                                Dim Aliq_ecf As String = mds.Tables("tblProduto").Rows(x).Item("Aliq_ecf")
                                Dim Cest As String = mds.Tables("tblProduto").Rows(x).Item("Cest")
                                Dim Part_icms As String = "0"
                                Dim NumeroItens As String = "0"
                                Dim CodigoBarras As String = mds.Tables("tblProduto").Rows(x).Item("CodigoBarras")

                                Dim Aliquota_ICMS As Double = mds.Tables("tblProduto").Rows(x).Item("Aliquota_ICMS")
                                Dim Aliquota_ICMS_Efetiva As Double = mds.Tables("tblProduto").Rows(x).Item("Aliquota_ICMS_Efetiva")
                                Dim Aliquota_ICMS_ST As Double = mds.Tables("tblProduto").Rows(x).Item("Aliquota_ICMS_ST")
                                Dim AliquotaAplicavelCalculoCredito As Double = mds.Tables("tblProduto").Rows(x).Item("AliquotaAplicavelCalculoCredito")
                                Dim AliquotaSuportadaConsumidorFinal As Double = mds.Tables("tblProduto").Rows(x).Item("AliquotaSuportadaConsumidorFinal")
                                Dim AliquotaSuportConsumidorFinal_ST As Double = mds.Tables("tblProduto").Rows(x).Item("AliquotaSuportConsumidorFinal_ST")
                                Dim BC_ICMS As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS")
                                Dim BC_ICMS_Efetiva As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS_Efetiva")
                                Dim BC_ICMS_FCP As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS_FCP")
                                Dim BC_ICMS_FCP_RetidaAnteriormente As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS_FCP_RetidaAnteriormente")
                                Dim BC_ICMS_FCP_ST As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS_FCP_ST")
                                Dim BC_ICMS_FCP_ST_retido_Anteriomente As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS_FCP_ST_retido_Anteriomente")
                                Dim BC_ICMS_ST As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS_ST")
                                Dim BC_ICMS_ST_FCP_RetidaAnteriormente As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS_ST_FCP_RetidaAnteriormente")
                                Dim BC_ICMS_ST_Retido_UF_Remeten_ST As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS_ST_Retido_UF_Remeten_ST")
                                Dim BC_ICMS_ST_RetidoAnteriormente As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS_ST_RetidoAnteriormente")
                                Dim BC_ICMS_ST_UF_Destino As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS_ST_UF_Destino")
                                Dim BC_ICMS_ST_UF_Destino_ST As Double = mds.Tables("tblProduto").Rows(x).Item("BC_ICMS_ST_UF_Destino_ST")
                                Dim Credito_ICMS_Aproveitado As Double = mds.Tables("tblProduto").Rows(x).Item("Credito_ICMS_Aproveitado")
                                Dim Estado10b As String = mds.Tables("tblProduto").Rows(x).Item("Estado10b")
                                Dim MargemValorAdic_ICMS As Double = mds.Tables("tblProduto").Rows(x).Item("MargemValorAdic_ICMS")
                                Dim MargemValorAdic_ICMS_ST As Double = mds.Tables("tblProduto").Rows(x).Item("MargemValorAdic_ICMS_ST")
                                Dim ModalidDeterm_BC As String = mds.Tables("tblProduto").Rows(x).Item("ModalidDeterm_BC")
                                Dim ModalidDeterm_BC_ICMS As String = mds.Tables("tblProduto").Rows(x).Item("ModalidDeterm_BC_ICMS")
                                Dim ModalidDeterm_BC_ICMS_ST As String = mds.Tables("tblProduto").Rows(x).Item("ModalidDeterm_BC_ICMS_ST")
                                Dim ModalidDeterm_BC_ST As String = mds.Tables("tblProduto").Rows(x).Item("ModalidDeterm_BC_ST")
                                Dim MotivoDesoneracao_ICMS As String = mds.Tables("tblProduto").Rows(x).Item("MotivoDesoneracao_ICMS")
                                Dim MotivoDesoneracao_ICMS_ST As String = mds.Tables("tblProduto").Rows(x).Item("MotivoDesoneracao_ICMS_ST")
                                Dim Porcentagem_BC_OperacaoPropria As Double = mds.Tables("tblProduto").Rows(x).Item("Porcentagem_BC_OperacaoPropria")
                                Dim PorcentagemDiferimento As Double = mds.Tables("tblProduto").Rows(x).Item("PorcentagemDiferimento")
                                Dim PorcentagemDiferimento_FCP As Double = mds.Tables("tblProduto").Rows(x).Item("PorcentagemDiferimento_FCP")
                                Dim PorcentagemRelativo_FCP As Double = mds.Tables("tblProduto").Rows(x).Item("PorcentagemRelativo_FCP")
                                Dim Reducao_BC_Efetiva As Double = mds.Tables("tblProduto").Rows(x).Item("Reducao_BC_Efetiva")
                                Dim Reducao_BC_ICMS_ST As Double = mds.Tables("tblProduto").Rows(x).Item("Reducao_BC_ICMS_ST")
                                Dim Relativo_FCP As Double = mds.Tables("tblProduto").Rows(x).Item("Relativo_FCP")
                                Dim Relativo_FCP_ST As Double = mds.Tables("tblProduto").Rows(x).Item("Relativo_FCP_ST")
                                Dim Relativo_FCP_ST_RetidaAnteriormente As Double = mds.Tables("tblProduto").Rows(x).Item("Relativo_FCP_ST_RetidaAnteriormente")
                                Dim Valor_ICMS As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS")
                                Dim Valor_ICMS_Desonerado As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_Desonerado")

                                Dim Valor_ICMS_Diferenciado As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_Diferenciado")
                                Dim Valor_ICMS_Efetiva As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_Efetiva")
                                Dim Valor_ICMS_FCP As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_FCP")
                                Dim Valor_ICMS_FCP_Diferimento As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_FCP_Diferimento")
                                Dim Valor_ICMS_FCP_ST As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_FCP_ST")
                                Dim Valor_ICMS_FCP_ST_RetidoAnteriormente As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_FCP_ST_RetidoAnteriormente")
                                Dim Valor_ICMS_Operacao As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_Operacao")
                                Dim Valor_ICMS_Proprio_Substituto_ST As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_Proprio_Substituto_ST")
                                Dim Valor_ICMS_ProprioSubstituto As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_ProprioSubstituto")
                                Dim Valor_ICMS_ST As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_ST")
                                Dim Valor_ICMS_ST_Desoneracodo As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_ST_Desoneracodo")
                                Dim Valor_ICMS_ST_Retida_UF_Remetente As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_ST_Retida_UF_Remetente")
                                Dim Valor_ICMS_ST_Retido_UF_Remetente_ST As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_ST_Retido_UF_Remetente_ST")
                                Dim Valor_ICMS_ST_RetidoAnteriormente As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_ST_RetidoAnteriormente")
                                Dim Valor_ICMS_ST_UF_Destino As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_ST_UF_Destino")
                                Dim Valor_ICMS_ST_UF_Destino_ST As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_ST_UF_Destino_ST")
                                Dim ValorEfetivo_ICMS_FCP As Double = mds.Tables("tblProduto").Rows(x).Item("ValorEfetivo_ICMS_FCP")
                                Dim Valor_ICMS_FCP_ST_Desonerado As Double = mds.Tables("tblProduto").Rows(x).Item("Valor_ICMS_FCP_ST_Desonerado")
                                Dim Seguro As Double = mds.Tables("tblProduto").Rows(x).Item("Seguro")
                                Dim despesa_acessoria As Double = mds.Tables("tblProduto").Rows(x).Item("Seguro")
                                Dim Desconto_condicional As Double = 0
                                Dim SituacaoTributariaCompleta As String = mds.Tables("tblProduto").Rows(x).Item("SituacaoTributariaCompleta")

                                Dim ValorIPI As Double = mds.Tables("tblProduto").Rows(x).Item("ValorIPI")
                                Dim ValorPIS As Double = mds.Tables("tblProduto").Rows(x).Item("ValorPIS")
                                Dim ValorCOFINS As Double = mds.Tables("tblProduto").Rows(x).Item("ValorCOFINS")


                                ' Spaces and dots are stripped, so "01.001.00" becomes "0100100".
                                ' An empty CEST leaves the element out below.
                                Cest = Cest.Replace(" ", "").Replace(".", "")


                                ' The code used below is the text before the first "-", with
                                ' spaces removed, plus any suffix from
                                ' BuscarComplementoTributario. "90 - Outras" gives "90", and "10 -
                                ' Tributada com cobrança do ICMS por ST" gives "10a".
                                Dim ComplementoCST As String = RetornarPrimeiraParte(SituacaoTributariaCompleta)
                                Dim Complemento As String = BuscarComplementoTributario(SituacaoTributariaCompleta)

                                ComplementoCST = ComplementoCST & Complemento

                                ' ConverterDuasCasasDecimais pads to two characters, so "0"
                                ' becomes "00".
                                CST_NFE = ConverterDuasCasasDecimais(CST_NFE)

                                ' det stays open through prod and imposto and is closed by the
                                ' last WriteEndElement of this item.
                                writer.WriteStartElement("det")

                                '<det nItem="1">
                                writer.WriteStartAttribute("nItem")
                                ' nItem is Contador1, written as raw text.
                                writer.WriteRaw(Contador1)

                                ' A product without a barcode gets "SEM GTIN" in both cEAN and
                                ' cEANTrib.
                                Dim Cean As String = "SEM GTIN"
                                ident_cEANTrib = "SEM GTIN"
                                If CodigoBarras <> "" Then
                                    ident_cEANTrib = CodigoBarras
                                    Cean = CodigoBarras
                                End If

                                With writer


                                    .WriteStartElement("prod")

                                    .WriteElementString("cProd", codProduto)
                                    .WriteElementString("cEAN", Cean)
                                    .WriteElementString("xProd", Descricao)
                                    .WriteElementString("NCM", NCM_NFE)
                                    If Cest <> "" Then
                                        .WriteElementString("CEST", Cest)
                                    End If
                                    .WriteElementString("CFOP", Cfop)
                                    .WriteElementString("uCom", UnidadeMedida)
                                    ' Every amount takes this path: N4 text, commas turned to
                                    ' points, then ValorPardaoNFCe strips separators and puts a
                                    ' point before the last four digits. Under pt-BR, 1234.5 gives
                                    ' "1.234,5000", then "1.234.5000", then "12345000", then
                                    ' "1234.5000". Under en-US the same value also ends as
                                    ' "1234.5000".
                                    .WriteElementString("qCom", ValorPardaoNFCe(Replace(qtde.ToString("N4"), ",", ".")))
                                    .WriteElementString("vUnCom", ValorPardaoNFCe(Replace(ValorUnitario.ToString("N4"), ",", ".")))
                                    .WriteElementString("vProd", ValorPardaoNFCe(Replace(ValorTotalItem.ToString("N4"), ",", ".")))
                                    .WriteElementString("cEANTrib", ident_cEANTrib)
                                    .WriteElementString("uTrib", UnidadeMedida)
                                    .WriteElementString("qTrib", ValorPardaoNFCe(Replace(qtde.ToString("N4"), ",", ".")))
                                    .WriteElementString("vUnTrib", ValorPardaoNFCe(Replace(ValorUnitario.ToString("N4"), ",", ".")))
                                    '---------------- Este bloco foi adcionado ao leiaute (14/07/2009)
                                    Dim despesa_Zerada As Double = "0"
                                    ' vFrete is the row's freight share from the item query, and
                                    ' vSeg and vOutro are always zero.
                                    .WriteElementString("vFrete", ValorPardaoNFCe(Replace(ValorFrete.ToString("N4"), ",", ".")))
                                    .WriteElementString("vSeg", ValorPardaoNFCe(Replace(despesa_Zerada.ToString("N4"), ",", ".")))
                                    ' vDesc is this item's part of the discount, as spread above.
                                    .WriteElementString("vDesc", ValorPardaoNFCe(Replace(Valor_desconto.ToString("N4"), ",", ".")))
                                    .WriteElementString("vOutro", ValorPardaoNFCe(Replace(despesa_Zerada.ToString("N4"), ",", ".")))
                                    .WriteElementString("indTot", 1)
                                    '---------------------------------------------------
                                    .WriteEndElement()

                                End With
                                'EndProduto 'nItem'>
                                '------------------ ---------------------------------------- -------------------------------

                                'inclui o ibpt para cada produto
                                With writer

                                    ' Estado can still be empty when no dest was written, so the
                                    ' IBPT lookup falls back to the company's state here as well.
                                    If Estado = "" Then
                                        Estado = UFEmpresa
                                    End If


                                    Dim ibpt_codigo As String
                                    Dim ibpt_nacionalfederal As String
                                    Dim ibpt_importadosfederal As String
                                    Dim ibpt_estadual As String
                                    Dim ibpt_municipal As String
                                    Dim versaoIBPT As String


                                    Dim strcomandoBuscarQtdIbpt As String
                                    ' Takes one IBPT row by the product's NCM and the state. The
                                    ' IN with a single parameter acts as an equality test.
                                    strcomandoBuscarQtdIbpt = vbNewLine & _
                                                                    "select top 1 codigo, nacionalfederal, importadosfederal, estadual, municipal, Fonte, versao" & vbNewLine & _
                                                                    "from tblIBPT  (NOLOCK)  where codigo in (@Codigo) and Estado = @Estado"

                                    Dim cmdo As SqlCommand = New SqlCommand(strcomandoBuscarQtdIbpt)
                                    Dim cnn As SqlConnection = New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")
                                    cmdo.Connection = cnn
                                    cmdo.Parameters.AddWithValue("@Codigo", NCM_NFE)
                                    cmdo.Parameters.AddWithValue("@Estado", CStr(Estado))

                                    Dim iboo As New DataSet
                                    Dim iatabela As New SqlDataAdapter
                                    ' A failed Fill is ignored here. When the connection cannot
                                    ' even open, no tblIBPT table is added, the loop below throws,
                                    ' and the item's Catch turns that into False.
                                    Try
                                        cnn.Open()
                                        iatabela.SelectCommand = cmdo
                                        iatabela.Fill(iboo, "tblIBPT")
                                    Catch ex As Exception

                                    Finally
                                        cnn.Close()

                                    End Try

                                    Dim TFiltro_vFederal As Double = 0
                                    Dim TFiltro_vEstadual As Double = 0
                                    Dim TFiltro_vMunicipal As Double = 0
                                    Dim TFiltro_vTmunicipal As Double = 0

                                    ' When no row matches, every share stays 0, and vTotTrib for
                                    ' the item is 0.
                                    For j = 0 To iboo.Tables("tblIBPT").Rows.Count - 1
                                        ' The rate columns are read as text, their points become
                                        ' commas, and the text converts to Double. This needs
                                        ' string columns and a comma-decimal culture.
                                        Dim UnidaAcomp_Nacionalfederal As Double = iboo.Tables("tblIBPT").Rows(j).Item("nacionalfederal").Replace(".", ",")
                                        Dim UnidaAcomp_Importadosfederal As Double = iboo.Tables("tblIBPT").Rows(j).Item("importadosfederal").Replace(".", ",")
                                        Dim UnidaAcomp_Estadual As Double = iboo.Tables("tblIBPT").Rows(j).Item("estadual").Replace(".", ",")
                                        Dim UnidaAcomp_Municipal As Double = iboo.Tables("tblIBPT").Rows(j).Item("municipal").Replace(".", ",")
                                        Dim UnidaAcomp_Fonte As String = iboo.Tables("tblIBPT").Rows(j).Item("Fonte")
                                        Dim UnidaAcomp_versao As String = iboo.Tables("tblIBPT").Rows(j).Item("versao")
                                        versao = UnidaAcomp_versao

                                        ' Each share is the item total times the rate in percent:
                                        ' 40.00 at 13.45 gives 5.38. TFiltro_vMunicipal takes the
                                        ' estadual rate, TFiltro_vTmunicipal the municipal one,
                                        ' and TFiltro_vEstadual stays 0. infAdic prints vMunicipal
                                        ' as the state amount.
                                        TFiltro_vFederal = ValorTotalItem / 100 * UnidaAcomp_Nacionalfederal
                                        TFiltro_vEstadual = 0
                                        TFiltro_vMunicipal = ValorTotalItem / 100 * UnidaAcomp_Estadual
                                        TFiltro_vTmunicipal = ValorTotalItem / 100 * UnidaAcomp_Municipal


                                        ' Format rounds each share to two places as culture text,
                                        ' and assigning it back to the Double keeps the rounded
                                        ' number.
                                        TFiltro_vFederal = Format(TFiltro_vFederal, "0.00")
                                        TFiltro_vEstadual = Format(TFiltro_vEstadual, "0.00")
                                        TFiltro_vMunicipal = Format(TFiltro_vMunicipal, "0.00")
                                        TFiltro_vTmunicipal = Format(TFiltro_vTmunicipal, "0.00")

                                        ' Each item's shares are added to the sale's totals, as
                                        ' vTotTribTotal adds each item's vTotTrib.
                                        vFederal = vFederal + TFiltro_vFederal
                                        vEstadual = vEstadual + TFiltro_vEstadual
                                        vMunicipal = vMunicipal + TFiltro_vMunicipal
                                        vTmunicipal = vTmunicipal + TFiltro_vTmunicipal
                                    Next

                                    ' The item's total is the sum of the last row's shares. With
                                    ' top 1, that is the only row.
                                    Dim vTotTrib As Double = TFiltro_vFederal + TFiltro_vEstadual + TFiltro_vMunicipal + TFiltro_vTmunicipal

                                    ' The item amount is added through N4 text, so it is rounded
                                    ' to four places before it joins the sale total.
                                    vTotTribTotal = vTotTribTotal + (vTotTrib.ToString("N4"))

                                    ' The imposto element opened here holds vTotTrib, ICMS, PIS
                                    ' and COFINS and is closed after COFINS.
                                    .WriteStartElement("imposto")
                                    .WriteElementString("vTotTrib", ValorPardaoNFCe(Replace(vTotTrib.ToString("N4"), ",", ".")))
                                End With
                                With writer

                                    .WriteStartElement("ICMS")

                                    ' Only the exact codes tested below write a child element. Any
                                    ' other code, a suffixed one included, leaves ICMS without a
                                    ' child.
                                    If ComplementoCST = "101" Then

                                        Try

                                            ' CSOSN 101 reports the credit rate from Aliquota_ICMS
                                            ' and the credit amount from Credito_ICMS_Aproveitado.
                                            .WriteStartElement("ICMSSN101")

                                            'Origem
                                            .WriteElementString("orig", Origem)

                                            .WriteElementString("CSOSN", "101")

                                            .WriteElementString("pCredSN", ValorPardaoNFCe(Replace(Aliquota_ICMS.ToString("N4"), ",", ".")))

                                            .WriteElementString("vCredICMSSN", ValorPardaoNFCe(Replace(Credito_ICMS_Aproveitado.ToString("N4"), ",", ".")))


                                            .WriteEndElement()

                                        Catch e As Exception
                                        End Try



                                    ElseIf ComplementoCST = "102" Then
                                        .WriteStartElement("ICMSSN102")

                                        'Origem
                                        .WriteElementString("orig", Origem)
                                        '--CSOSN = Tributada pelo Simples Nacional

                                        .WriteElementString("CSOSN", "102")
                                        .WriteEndElement()
                                    ElseIf ComplementoCST = "103" Then
                                        ' CSOSN 103 is written in the ICMSSN102 group, which the
                                        ' NF-e layout shares among 102, 103, 300 and 400. The 300
                                        ' and 400 branches below use it too.
                                        .WriteStartElement("ICMSSN102")

                                        'Origem
                                        .WriteElementString("orig", Origem)
                                        '--CSOSN = Tributada pelo Simples Nacional

                                        .WriteElementString("CSOSN", "103")
                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "201" Then

                                        .WriteStartElement("ICMSSN201")

                                        'Origem
                                        .WriteElementString("orig", Origem)
                                        '--CSOSN
                                        .WriteElementString("CSOSN", "201")

                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC_ST, True)
                                        .WriteElementString("modBCST", cstOperacao)

                                        .WriteElementString("pMVAST", ValorPardaoNFCe(Replace(MargemValorAdic_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pRedBCST", ValorPardaoNFCe(Replace(Reducao_BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBCST", ValorPardaoNFCe(Replace(BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pICMSST", ValorPardaoNFCe(Replace(Aliquota_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vICMSST", ValorPardaoNFCe(Replace(Valor_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBCFCPST", ValorPardaoNFCe(Replace(BC_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pFCPST", ValorPardaoNFCe(Replace(Relativo_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vFCPST", ValorPardaoNFCe(Replace(Valor_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pCredSN", ValorPardaoNFCe(Replace(AliquotaAplicavelCalculoCredito.ToString("N4"), ",", ".")))

                                        .WriteElementString("vCredICMSSN", ValorPardaoNFCe(Replace(Credito_ICMS_Aproveitado.ToString("N4"), ",", ".")))

                                        .WriteEndElement()

                                        '101 - 202

                                    ElseIf ComplementoCST = "202" Then

                                        ' CSOSN 202 has no pMVAST or pRedBCST. Its pFCPST comes
                                        ' from Relativo_FCP_ST_RetidaAnteriormente.
                                        .WriteStartElement("ICMSSN202")

                                        'Origem
                                        .WriteElementString("orig", Origem)
                                        '--CSOSN
                                        .WriteElementString("CSOSN", "202")

                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC_ICMS_ST, True)
                                        .WriteElementString("modBCST", cstOperacao)


                                        .WriteElementString("vBCST", ValorPardaoNFCe(Replace(BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pICMSST", ValorPardaoNFCe(Replace(Aliquota_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vICMSST", ValorPardaoNFCe(Replace(Valor_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBCFCPST", ValorPardaoNFCe(Replace(BC_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pFCPST", ValorPardaoNFCe(Replace(Relativo_FCP_ST_RetidaAnteriormente.ToString("N4"), ",", ".")))

                                        .WriteElementString("vFCPST", ValorPardaoNFCe(Replace(Valor_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "203" Then

                                        ' CSOSN 203 shares the ICMSSN202 group with 202, as the
                                        ' NF-e layout does.
                                        .WriteStartElement("ICMSSN202")

                                        'Origem
                                        .WriteElementString("orig", Origem)
                                        '--CSOSN
                                        .WriteElementString("CSOSN", "203")

                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC_ICMS_ST, True)
                                        .WriteElementString("modBCST", cstOperacao)


                                        .WriteElementString("vBCST", ValorPardaoNFCe(Replace(BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pICMSST", ValorPardaoNFCe(Replace(Aliquota_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vICMSST", ValorPardaoNFCe(Replace(Valor_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBCFCPST", ValorPardaoNFCe(Replace(BC_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pFCPST", ValorPardaoNFCe(Replace(Relativo_FCP_ST_RetidaAnteriormente.ToString("N4"), ",", ".")))

                                        .WriteElementString("vFCPST", ValorPardaoNFCe(Replace(Valor_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "300" Then

                                        .WriteStartElement("ICMSSN102")

                                        'Origem
                                        .WriteElementString("orig", Origem)
                                        '--CSOSN = Tributada pelo Simples Nacional

                                        .WriteElementString("CSOSN", "300")
                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "400" Then

                                        .WriteStartElement("ICMSSN102")

                                        'Origem
                                        .WriteElementString("orig", Origem)
                                        '--CSOSN = Tributada pelo Simples Nacional

                                        .WriteElementString("CSOSN", "400")
                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "500" Then

                                        .WriteStartElement("ICMSSN500")

                                        'Origem
                                        .WriteElementString("orig", Origem)
                                        '--CSOSN = Tributada pelo Simples Nacional

                                        .WriteElementString("CSOSN", "500")
                                        ' IncluirValores is fixed at "n" just above, so this group
                                        ' carries only orig and CSOSN.
                                        Dim IncluirValores As String = "n"
                                        If IncluirValores = "s" Then
                                            .WriteElementString("vBCSTRet", ValorPardaoNFCe(Replace(BC_ICMS_ST_RetidoAnteriormente.ToString("N4"), ",", ".")))
                                            .WriteElementString("vICMSSTRet", ValorPardaoNFCe(Replace(Valor_ICMS_ST_RetidoAnteriormente.ToString("N4"), ",", ".")))
                                        End If
                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "900" Then

                                        ' CSOSN 900 carries the full set: own ICMS, ST, FCP ST and
                                        ' the Simples Nacional credit, all taken from the product
                                        ' row.
                                        .WriteStartElement("ICMSSN900")

                                        'Origem
                                        .WriteElementString("orig", Origem)
                                        '--CSOSN
                                        .WriteElementString("CSOSN", "900")

                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC_ST)
                                        .WriteElementString("modBC", cstOperacao)

                                        .WriteElementString("vBC", ValorPardaoNFCe(Replace(BC_ICMS.ToString("N4"), ",", ".")))

                                        .WriteElementString("pRedBC", ValorPardaoNFCe(Replace(Reducao_bc_icms.ToString("N4"), ",", ".")))

                                        .WriteElementString("pICMS", ValorPardaoNFCe(Replace(Aliquota_ICMS.ToString("N4"), ",", ".")))

                                        .WriteElementString("vICMS", ValorPardaoNFCe(Replace(Valor_ICMS_Operacao.ToString("N4"), ",", ".")))

                                        '--- ST 'MODALIDADE BASE CÁLCULO
                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC_ICMS_ST, True)
                                        .WriteElementString("modBCST", cstOperacao)

                                        .WriteElementString("pMVAST", ValorPardaoNFCe(Replace(MargemValorAdic_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pRedBCST", ValorPardaoNFCe(Replace(Reducao_BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBCST", ValorPardaoNFCe(Replace(BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pICMSST", ValorPardaoNFCe(Replace(Aliquota_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vICMSST", ValorPardaoNFCe(Replace(Valor_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBCFCPST", ValorPardaoNFCe(Replace(BC_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pFCPST", ValorPardaoNFCe(Replace(Relativo_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vFCPST", ValorPardaoNFCe(Replace(Valor_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pCredSN", ValorPardaoNFCe(Replace(AliquotaAplicavelCalculoCredito.ToString("N4"), ",", ".")))

                                        .WriteElementString("vCredICMSSN", ValorPardaoNFCe(Replace(Credito_ICMS_Aproveitado.ToString("N4"), ",", ".")))

                                        .WriteEndElement()
                                        ' fecha icmssn900 -------------------------------- CSOSN 900
                                    ElseIf ComplementoCST = "00" Then

                                        ' Amounts in these CST groups come straight from the
                                        ' product row as stored, not from the item's sale value.
                                        ' None of them is added to the ICMSTot totals.
                                        .WriteStartElement("ICMS00")
                                        .WriteElementString("orig", Origem)
                                        .WriteElementString("CST", "00")

                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC)
                                        .WriteElementString("modBC", cstOperacao)

                                        .WriteElementString("vBC", ValorPardaoNFCe(Replace(BC_ICMS.ToString("N4"), ",", ".")))


                                        .WriteElementString("pICMS", ValorPardaoNFCe(Replace(Aliquota_ICMS.ToString("N4"), ",", ".")))

                                        .WriteElementString("vICMS", ValorPardaoNFCe(Replace(Valor_ICMS.ToString("N4"), ",", ".")))

                                        .WriteElementString("pFCP", ValorPardaoNFCe(Replace(Relativo_FCP.ToString("N4"), ",", ".")))

                                        .WriteElementString("vFCP", ValorPardaoNFCe(Replace(Valor_ICMS_FCP.ToString("N4"), ",", ".")))


                                        .WriteEndElement()


                                    ElseIf ComplementoCST = "10" Then

                                        ' CST 10 writes own ICMS and FCP first, then the ST set.
                                        ' modBC uses the plain mapping and modBCST the ST mapping.
                                        .WriteStartElement("ICMS10")
                                        .WriteElementString("orig", Origem)
                                        .WriteElementString("CST", "10")

                                        'Modalidade base de cálculo
                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC)
                                        .WriteElementString("modBC", cstOperacao)

                                        'Valor da BC do ICMS
                                        .WriteElementString("vBC", ValorPardaoNFCe(Replace(BC_ICMS.ToString("N4"), ",", ".")))


                                        'Alíquota do imposto
                                        .WriteElementString("pICMS", ValorPardaoNFCe(Replace(Aliquota_ICMS.ToString("N4"), ",", ".")))

                                        'Valor do ICMS
                                        .WriteElementString("vICMS", ValorPardaoNFCe(Replace(Valor_ICMS.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBCFCP", ValorPardaoNFCe(Replace(BC_ICMS_FCP.ToString("N4"), ",", ".")))

                                        .WriteElementString("pFCP", ValorPardaoNFCe(Replace(Relativo_FCP.ToString("N4"), ",", ".")))


                                        .WriteElementString("vFCP", ValorPardaoNFCe(Replace(Valor_ICMS_FCP.ToString("N4"), ",", ".")))
                                        'Modalidade base de cálculo ST
                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC_ST, True)
                                        .WriteElementString("modBCST", cstOperacao)

                                        'Percentual de margem de valor adicionado com icms por ST
                                        .WriteElementString("pMVAST", ValorPardaoNFCe(Replace(MargemValorAdic_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Percentual de redução da BC ICMS ST

                                        .WriteElementString("pRedBCST", ValorPardaoNFCe(Replace(Reducao_BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Valor da BC do ICMS ST
                                        .WriteElementString("vBCST", ValorPardaoNFCe(Replace(BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Alíquota do imposto
                                        .WriteElementString("pICMSST", ValorPardaoNFCe(Replace(Aliquota_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Valor do ICMS ST
                                        .WriteElementString("vICMSST", ValorPardaoNFCe(Replace(Valor_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBCFCPST", ValorPardaoNFCe(Replace(BC_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pFCPST", ValorPardaoNFCe(Replace(Relativo_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vFCPST", ValorPardaoNFCe(Replace(Valor_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        'Valor do ICMS desonerado
                                        .WriteElementString("vICMSSTDeson", ValorPardaoNFCe(Replace(Valor_ICMS_Desonerado.ToString("N4"), ",", ".")))

                                        ' The ST desoneration reason goes through
                                        ' BuscarMobTributario, which also maps reason texts such
                                        ' as "Táxi" or "Outros".
                                        cstOperacao = BuscarMobTributario(MotivoDesoneracao_ICMS_ST)

                                        'Motivo da desoneração do ICMS
                                        .WriteElementString("motDesICMSST", cstOperacao)

                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "20" Then

                                        ' CST 20 writes the base reduction pRedBC before vBC, as
                                        ' the calls are ordered.
                                        .WriteStartElement("ICMS20")
                                        .WriteElementString("orig", Origem)
                                        .WriteElementString("CST", "20")

                                        'Modalidade base de cálculo
                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC)
                                        .WriteElementString("modBC", cstOperacao)

                                        .WriteElementString("pRedBC", ValorPardaoNFCe(Replace(Reducao_bc_icms.ToString("N4"), ",", ".")))
                                        'Valor da BC do ICMS
                                        .WriteElementString("vBC", ValorPardaoNFCe(Replace(BC_ICMS.ToString("N4"), ",", ".")))
                                        .WriteElementString("pICMS", ValorPardaoNFCe(Replace(Aliquota_ICMS.ToString("N4"), ",", ".")))
                                        'Valor do ICMS
                                        .WriteElementString("vICMS", ValorPardaoNFCe(Replace(Valor_ICMS.ToString("N4"), ",", ".")))
                                        .WriteElementString("vBCFCP", ValorPardaoNFCe(Replace(BC_ICMS_FCP.ToString("N4"), ",", ".")))

                                        .WriteElementString("pFCP", ValorPardaoNFCe(Replace(Relativo_FCP.ToString("N4"), ",", ".")))
                                        .WriteElementString("vFCP", ValorPardaoNFCe(Replace(Valor_ICMS_FCP.ToString("N4"), ",", ".")))

                                        'Valor do ICMS desonerado
                                        .WriteElementString("vICMSDeson", ValorPardaoNFCe(Replace(Valor_ICMS_Desonerado.ToString("N4"), ",", ".")))

                                        ' This reason uses BuscarMobTributarioDesoneracao, which
                                        ' knows three texts and gives "" for any other.
                                        cstOperacao = BuscarMobTributarioDesoneracao(MotivoDesoneracao_ICMS)

                                        'Motivo da desoneração do ICMS
                                        .WriteElementString("motDesICMS", cstOperacao)

                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "30" Then

                                        .WriteStartElement("ICMS30")
                                        .WriteElementString("orig", Origem)
                                        .WriteElementString("CST", "30")

                                        'Modalidade base de cálculo ST
                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC_ST, True)
                                        .WriteElementString("modBCST", cstOperacao)

                                        'Percentual de margem de valor adicionado com icms por ST
                                        .WriteElementString("pMVAST", ValorPardaoNFCe(Replace(MargemValorAdic_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Percentual de redução da BC ICMS ST
                                        .WriteElementString("pRedBCST", ValorPardaoNFCe(Replace(Reducao_BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Valor da BC do ICMS ST
                                        .WriteElementString("vBCST", ValorPardaoNFCe(Replace(BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Alíquota do imposto
                                        .WriteElementString("pICMSST", ValorPardaoNFCe(Replace(Aliquota_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Valor do ICMS ST
                                        .WriteElementString("vICMSST", ValorPardaoNFCe(Replace(Valor_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBCFCPST", ValorPardaoNFCe(Replace(BC_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pFCPST", ValorPardaoNFCe(Replace(Relativo_FCP_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vFCPST", ValorPardaoNFCe(Replace(Valor_ICMS_FCP_ST.ToString("N4"), ",", ".")))

                                        'Valor do ICMS desonerado
                                        .WriteElementString("vICMSDeson", ValorPardaoNFCe(Replace(Valor_ICMS_ST_Desoneracodo.ToString("N4"), ",", ".")))

                                        'Motivo da desoneração do ICMS
                                        .WriteElementString("motDesICMS", MotivoDesoneracao_ICMS_ST)

                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "40" Then
                                        ' CST 40, and 41 and 50 below, all use the ICMS40 group
                                        ' that the NF-e layout defines for them, each with its own
                                        ' CST value.
                                        .WriteStartElement("ICMS40")
                                        .WriteElementString("orig", Origem)
                                        .WriteElementString("CST", "40")

                                        .WriteElementString("vICMSDeson", ValorPardaoNFCe(Replace(Valor_ICMS_ST_Desoneracodo.ToString("N4"), ",", ".")))

                                        .WriteElementString("motDesICMS", MotivoDesoneracao_ICMS_ST)

                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "41" Then
                                        .WriteStartElement("ICMS40")
                                        .WriteElementString("orig", Origem)
                                        .WriteElementString("CST", "41")

                                        .WriteElementString("vICMSDeson", ValorPardaoNFCe(Replace(Valor_ICMS_ST_Desoneracodo.ToString("N4"), ",", ".")))

                                        .WriteElementString("motDesICMS", MotivoDesoneracao_ICMS_ST)

                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "50" Then
                                        .WriteStartElement("ICMS40")
                                        .WriteElementString("orig", Origem)
                                        .WriteElementString("CST", "50")

                                        .WriteElementString("vICMSDeson", ValorPardaoNFCe(Replace(Valor_ICMS_ST_Desoneracodo.ToString("N4"), ",", ".")))

                                        .WriteElementString("motDesICMS", MotivoDesoneracao_ICMS_ST)

                                        .WriteEndElement()

                                        'RBC.1 
                                    ElseIf ComplementoCST = "51" Then
                                        .WriteStartElement("ICMS51")
                                        .WriteElementString("orig", Origem)
                                        .WriteElementString("CST", "51")

                                        'Modalidade de determinação da BC do ICMS
                                        '--- ST 'MODALIDADE BASE CÀLCULO
                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC_ST)
                                        .WriteElementString("modBC", cstOperacao)

                                        .WriteElementString("pRedBC", ValorPardaoNFCe(Replace(Reducao_bc_icms.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBC", ValorPardaoNFCe(Replace(BC_ICMS.ToString("N4"), ",", ".")))

                                        .WriteElementString("pICMS", ValorPardaoNFCe(Replace(Aliquota_ICMS.ToString("N4"), ",", ".")))

                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "60" Then
                                        ' For CST 60, every value is taken as stored on the
                                        ' product, the retained and effective groups included.
                                        .WriteStartElement("ICMS60")
                                        .WriteElementString("orig", Origem)
                                        .WriteElementString("CST", "60")

                                        .WriteElementString("vBCSTRet", ValorPardaoNFCe(Replace(BC_ICMS_ST_Retido_UF_Remeten_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pST", ValorPardaoNFCe(Replace(AliquotaSuportadaConsumidorFinal.ToString("N4"), ",", ".")))

                                        .WriteElementString("vICMSSubstituto", ValorPardaoNFCe(Replace(Valor_ICMS_ST_RetidoAnteriormente.ToString("N4"), ",", ".")))

                                        .WriteElementString("vICMSSTRet", ValorPardaoNFCe(Replace(Valor_ICMS_ST_UF_Destino.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBCFCPSTRet", ValorPardaoNFCe(Replace(BC_ICMS_FCP_RetidaAnteriormente.ToString("N4"), ",", ".")))

                                        .WriteElementString("pFCPSTRet", ValorPardaoNFCe(Replace(Relativo_FCP_ST_RetidaAnteriormente.ToString("N4"), ",", ".")))


                                        .WriteElementString("vFCPSTRet", ValorPardaoNFCe(Replace(Valor_ICMS_FCP_ST_RetidoAnteriormente.ToString("N4"), ",", ".")))


                                        .WriteElementString("vBCSTDest", ValorPardaoNFCe(Replace(BC_ICMS_ST_UF_Destino.ToString("N4"), ",", ".")))


                                        .WriteElementString("vICMSSTDest", ValorPardaoNFCe(Replace(Valor_ICMS_ST_UF_Destino.ToString("N4"), ",", ".")))

                                        .WriteElementString("pRedBCEfet", ValorPardaoNFCe(Replace(Reducao_BC_Efetiva.ToString("N4"), ",", ".")))
                                        .WriteElementString("vBCEfet", ValorPardaoNFCe(Replace(BC_ICMS_Efetiva.ToString("N4"), ",", ".")))
                                        .WriteElementString("pICMSEfet", ValorPardaoNFCe(Replace(Aliquota_ICMS_Efetiva.ToString("N4"), ",", ".")))
                                        .WriteElementString("vICMSEfet", ValorPardaoNFCe(Replace(Valor_ICMS_Efetiva.ToString("N4"), ",", ".")))

                                        .WriteEndElement()

                                        'RBC +RCST
                                    ElseIf ComplementoCST = "70" Then


                                        ' CST 70 takes the own ICMS amount from
                                        ' Valor_ICMS_Operacao, as the 90 and CSOSN 900 groups do,
                                        ' while 00, 10 and 20 use Valor_ICMS.
                                        .WriteStartElement("ICMS70")
                                        .WriteElementString("orig", Origem)
                                        .WriteElementString("CST", "70")


                                        'Modalidade de determinação da BC do ICMS
                                        '--- ST 'MODALIDADE BASE CÁLCULO
                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC_ST)
                                        .WriteElementString("modBC", cstOperacao)

                                        .WriteElementString("pRedBC", ValorPardaoNFCe(Replace(Reducao_bc_icms.ToString("N4"), ",", ".")))
                                        .WriteElementString("vBC", ValorPardaoNFCe(Replace(BC_ICMS.ToString("N4"), ",", ".")))
                                        .WriteElementString("pICMS", ValorPardaoNFCe(Replace(Aliquota_ICMS.ToString("N4"), ",", ".")))
                                        'vBC, pICMS, vICMS
                                        .WriteElementString("vICMS", ValorPardaoNFCe(Replace(Valor_ICMS_Operacao.ToString("N4"), ",", ".")))
                                        '------------------------------------------ Diferimento
                                        'Modalidade base de cálculo ST
                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC_ICMS_ST, True)
                                        .WriteElementString("modBCST", cstOperacao)

                                        'Percentual de margem de valor adicionado com icms por ST
                                        .WriteElementString("pMVAST", ValorPardaoNFCe(Replace(MargemValorAdic_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("pRedBCST", ValorPardaoNFCe(Replace(Reducao_BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        .WriteElementString("vBCST", ValorPardaoNFCe(Replace(BC_ICMS_ST.ToString("N4"), ",", ".")))
                                        'Alíquota do imposto
                                        .WriteElementString("pICMSST", ValorPardaoNFCe(Replace(Aliquota_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Valor do ICMS ST
                                        .WriteElementString("vICMSST", ValorPardaoNFCe(Replace(Valor_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Valor do ICMS desonerado
                                        .WriteElementString("vICMSDeson", ValorPardaoNFCe(Replace(Valor_ICMS_Desonerado.ToString("N4"), ",", ".")))


                                        cstOperacao = BuscarMobTributario(MotivoDesoneracao_ICMS_ST)
                                        'Motivo da desoneração do ICMS
                                        .WriteElementString("motDesICMSST", cstOperacao)

                                        .WriteEndElement()

                                    ElseIf ComplementoCST = "90" Then

                                        .WriteStartElement("ICMS90")
                                        .WriteElementString("orig", Origem)
                                        .WriteElementString("CST", "90")

                                        'Modalidade base de cálculo
                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC)
                                        .WriteElementString("modBC", cstOperacao)

                                        'Valor da BC do ICMS
                                        .WriteElementString("vBC", ValorPardaoNFCe(Replace(BC_ICMS.ToString("N4"), ",", ".")))

                                        .WriteElementString("pRedBC", ValorPardaoNFCe(Replace(Reducao_bc_icms.ToString("N4"), ",", ".")))

                                        'Alíquota do imposto
                                        .WriteElementString("pICMS", ValorPardaoNFCe(Replace(Aliquota_ICMS.ToString("N4"), ",", ".")))

                                        'Valor do ICMS
                                        .WriteElementString("vICMS", ValorPardaoNFCe(Replace(Valor_ICMS_Operacao.ToString("N4"), ",", ".")))

                                        'Modalidade base de cálculo ST
                                        cstOperacao = BuscarMobTributario(ModalidDeterm_BC_ICMS_ST, True)
                                        .WriteElementString("modBCST", cstOperacao)

                                        'Percentual de margem de valor adicionado com icms por ST
                                        .WriteElementString("pMVAST", ValorPardaoNFCe(Replace(MargemValorAdic_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Percentual de redução da BC ICMS ST
                                        .WriteElementString("pRedBCST", ValorPardaoNFCe(Replace(Reducao_BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Valor da BC do ICMS ST
                                        .WriteElementString("vBCST", ValorPardaoNFCe(Replace(BC_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Alíquota do imposto
                                        .WriteElementString("pICMSST", ValorPardaoNFCe(Replace(Aliquota_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Valor do ICMS ST
                                        .WriteElementString("vICMSST", ValorPardaoNFCe(Replace(Valor_ICMS_ST.ToString("N4"), ",", ".")))

                                        'Valor do ICMS desonerado
                                        .WriteElementString("vICMSDeson", ValorPardaoNFCe(Replace(Valor_ICMS_Desonerado.ToString("N4"), ",", ".")))

                                        '"Não pode ser numerico", motivo da desoneração do ICMS desonerado"
                                        cstOperacao = BuscarMobTributarioDesoneracao(MotivoDesoneracao_ICMS)

                                        'Motivo da desoneração do ICMS
                                        .WriteElementString("motDesICMS", cstOperacao)


                                        .WriteEndElement()

                                    End If


                                    ' fecha elemento ICMS ---- ICMS
                                    .WriteEndElement()


                                    ' inicia elemento PIS---- PIS
                                    .WriteStartElement("PIS")

                                    ' PIS is always written as PISOutr with CST 99 and zero base,
                                    ' rate and amount, whatever the product row holds. COFINS
                                    ' below follows the same pattern.
                                    .WriteStartElement("PISOutr")

                                    'Código de Situação Tributária do PIS
                                    .WriteElementString("CST", "99")

                                    .WriteElementString("vBC", "0.00")
                                    .WriteElementString("pPIS", "0.0000")
                                    .WriteElementString("vPIS", "0.00")


                                    .WriteEndElement()

                                    .WriteEndElement()

                                    'endPis 'PIS ''''''

                                    ' inicio do COFINS-------------------- COFINS'''''''''''''
                                    .WriteStartElement("COFINS")

                                    .WriteStartElement("COFINSOutr")

                                    'Código de Situação Tributária da COFINS

                                    .WriteElementString("CST", "99")

                                    .WriteElementString("vBC", "0.00")

                                    .WriteElementString("pCOFINS", "0.0000")

                                    .WriteElementString("vCOFINS", "0.00")
                                    .WriteEndElement()

                                    .WriteEndElement()

                                    '-------------------  Fim Cofins'''''
                                    .WriteEndElement()
                                    ' This closes det; the call just above closes imposto.
                                    .WriteEndElement()

                                End With
                            Catch ex As Exception
                                ' Returning here leaves NFCe.xml incomplete, and nothing is saved
                                ' to tblXML_NFCe.
                                Return False
                            End Try
                        Next
                        linha = linha + 1

                    Next

                    '--------------------------------------- IBPT
                End If
            End With

            'TOtais
            With writer

                ' Only vProd, vFrete, vDesc, vNF and vTotTrib can hold values other than zero. The
                ' other ICMSTot fields are the zeros declared at the top.
                .WriteStartElement("total")

                .WriteStartElement("ICMSTot")
                .WriteElementString("vBC", ValorPardaoNFCe(Replace(TOT_vBC.ToString("N4"), ",", ".")))
                .WriteElementString("vICMS", ValorPardaoNFCe(Replace(TOT_vICMS.ToString("N4"), ",", ".")))
                .WriteElementString("vICMSDeson", ValorPardaoNFCe(Replace(TOT_vICMSDeson.ToString("N4"), ",", ".")))
                .WriteElementString("vFCP", ValorPardaoNFCe(Replace(TOT_vFCP.ToString("N4"), ",", ".")))
                .WriteElementString("vBCST", ValorPardaoNFCe(Replace(TOT_vBCST.ToString("N4"), ",", ".")))
                .WriteElementString("vST", ValorPardaoNFCe(Replace(TOT_vST.ToString("N4"), ",", ".")))
                .WriteElementString("vFCPST", ValorPardaoNFCe(Replace(TOT_vFCPST.ToString("N4"), ",", ".")))
                .WriteElementString("vFCPSTRet", ValorPardaoNFCe(Replace(TOT_vFCPSTRet.ToString("N4"), ",", ".")))
                .WriteElementString("vProd", ValorPardaoNFCe(Replace(TOT_vProd.ToString("N4"), ",", ".")))
                .WriteElementString("vFrete", ValorPardaoNFCe(Replace(TOT_VFRETE.ToString("N4"), ",", ".")))
                .WriteElementString("vSeg", ValorPardaoNFCe(Replace(TOT_VSEG.ToString("N4"), ",", ".")))
                .WriteElementString("vDesc", ValorPardaoNFCe(Replace(TOT_DESC.ToString("N4"), ",", ".")))
                .WriteElementString("vII", ValorPardaoNFCe(Replace(TOT_II.ToString("N4"), ",", ".")))
                .WriteElementString("vIPI", ValorPardaoNFCe(Replace(TOT_IPI.ToString("N4"), ",", ".")))
                .WriteElementString("vIPIDevol", ValorPardaoNFCe(Replace(TOT_vIPIDevol.ToString("N4"), ",", ".")))
                .WriteElementString("vPIS", ValorPardaoNFCe(Replace(TOT_vPIS.ToString("N4"), ",", ".")))
                .WriteElementString("vCOFINS", ValorPardaoNFCe(Replace(TOT_vCOFINS.ToString("N4"), ",", ".")))
                .WriteElementString("vOutro", ValorPardaoNFCe(Replace(TOT_VOutro.ToString("N4"), ",", ".")))
                .WriteElementString("vNF", ValorPardaoNFCe(Replace(vNF.ToString("N4"), ",", ".")))
                .WriteElementString("vTotTrib", ValorPardaoNFCe(Replace(vTotTribTotal.ToString("N4"), ",", ".")))
                .WriteEndElement()
                .WriteEndElement()

            End With
            '-------------------------------------------------------
            With writer

                ' modFrete is 9 with no freight and becomes 0 once any freight share was added.
                ' Only 0 adds a transporta group.
                Dim modFret As String = "9"
                Dim ident_modFrete As String

                If TOT_VFRETE > 0 Then
                    modFret = "0"
                End If

                .WriteStartElement("transp")

                'Modalidade do frete
                '0-Por conta do emitente;
                '1-Por conta do destinatário;
                '2-Por conta de terceiros;
                '9-Sem frete.
                .WriteElementString("modFrete", modFret)

                '---------------Transportadora
                If modFret <> "9" Then

                    .WriteStartElement("transporta")

                    ' transporta repeats the emitter: the CNPJ as returned by FormatoNumero, plus
                    ' name, IE, street, city and state. A result of 14 characters writes CNPJ.
                    Select Case Len(ident_cnpj)

                        Case 11

                            .WriteElementString("CPF", ident_cnpj)

                        Case 14

                            .WriteElementString("CNPJ", ident_cnpj)

                    End Select


                    .WriteElementString("xNome", ident_xNome)
                    If ident_IE <> "" Then
                        .WriteElementString("IE", ident_IE)
                    End If

                    .WriteElementString("xEnder", ende_emi)
                    .WriteElementString("xMun", ende_emi_xMun)
                    .WriteElementString("UF", ende_emi_UF)

                    .WriteEndElement()

                End If

                .WriteEndElement()


            End With
            '---TOTAIS PAGAMENTOS
            Dim Troco As Double = 0
            Dim ValorCupom As Double = 0
            With writer
                .WriteStartElement("pag")

                Try

                    ' The payment query gets its own command with new sale code parameters, but it
                    ' runs on the shared conn_XmlCupom.
                    Dim cmdBusca As SqlCommand = New SqlCommand()
                    Dim listaCodigoVenda As String = ParametrosCodigoVenda(cmdBusca, CodigoVenda)

                    Dim strcomandoBuscarQtdTotalpagamento As String
                    ' Payments are summed per method name and type code and come out ordered by
                    ' type code. Each pair gives one detPag.
                    strcomandoBuscarQtdTotalpagamento = "select NomeTipoRecebimento, " & vbNewLine & _
                                                        "        SUM(ValorRecebido) as ValorRecebido, OrdemTipoMonetario" & vbNewLine & _
                                                        "        from tblRegitroTipoRecebimento (NOLOCK) " & vbNewLine & _
                                                        "where CodigoVenda  in (" & listaCodigoVenda & ") and Situacao ='Finalizado'" & vbNewLine & _
                                                        "        group by NomeTipoRecebimento, OrdemTipoMonetario" & vbNewLine & _
                                                        "        order by OrdemTipoMonetario"

                    cmdBusca.CommandText = strcomandoBuscarQtdTotalpagamento
                    cmdBusca.Connection = conn_XmlCupom


                    Dim ds As New DataSet
                    Dim dp As New SqlDataAdapter
                    Try
                        conn_XmlCupom.Open()
                        dp.SelectCommand = cmdBusca
                        dp.Fill(ds, "tblRegitroTipoRecebimento")
                    Catch ex As Exception
                        ' A failed Fill ends the call with False. Other errors while building pag
                        ' are swallowed by the Catch blocks below, which can leave pag with fewer
                        ' entries.
                        Return False
                    Finally
                        conn_XmlCupom.Close()
                    End Try

                    Dim linha As Integer = 0
                    Dim V_t_Cupom As String = Valor_Total_produtos
                    Dim cont_Pag As Integer = 0
                    Try
                        Dim cont_linha = ds.Tables("tblRegitroTipoRecebimento").Rows.Count

                        ' With no payment rows, a single detPag of type "01" covering the whole
                        ' vNF is written instead.
                        If cont_linha > 0 Then

                            Dim ValorTotalRecebeido As Double = 0

                            For i = 0 To ds.Tables("tblRegitroTipoRecebimento").Rows.Count - 1
                                Dim NomeTipoRecebimento As String = ds.Tables("tblRegitroTipoRecebimento").Rows(i).Item("NomeTipoRecebimento")
                                Dim ValorRecebido As Double = ds.Tables("tblRegitroTipoRecebimento").Rows(i).Item("ValorRecebido")
                                Dim OrdemTipoMonetario As String = ds.Tables("tblRegitroTipoRecebimento").Rows(i).Item("OrdemTipoMonetario")

                                ' The type code is left-padded to two characters, so "3" becomes
                                ' "03".
                                Dim filtroOrdemTipoMonetario As String = ConverterDuasCasasDecimais(OrdemTipoMonetario)

                                ' ValorCupom sums what was received and is compared with vNF
                                ' afterwards to find change.
                                ValorCupom = ValorCupom + ValorRecebido

                                cont_Pag = cont_Pag + 1

                                .WriteStartElement("detPag")
                                .WriteElementString("indPag", "0")

                                .WriteElementString("tPag", filtroOrdemTipoMonetario)

                                ' vPag is the summed amount for that method and type.
                                .WriteElementString("vPag", ValorPardaoNFCe(Replace(ValorRecebido.ToString("N4"), ",", ".")))

                                ' Only type "99" carries the method's name in xPag.
                                If filtroOrdemTipoMonetario = "99" Then
                                    .WriteElementString("xPag", NomeTipoRecebimento)
                                End If

                                .WriteEndElement()

                            Next

                        Else

                            .WriteStartElement("detPag")
                            .WriteElementString("indPag", "0")

                            .WriteElementString("tPag", "01")

                            .WriteElementString("vPag", ValorPardaoNFCe(Replace(vNF.ToString("N4"), ",", ".")))

                            .WriteEndElement()

                        End If

                    Catch ex As Exception


                    End Try


                Catch ex As Exception

                End Try


                ' Change is the amount paid above vNF: 50.00 received on a vNF of 42.30 gives
                ' vTroco 7.70. Without payment rows ValorCupom stays 0, so no vTroco is written.
                If ValorCupom > vNF Then
                    Troco = ValorCupom - vNF
                End If

                If Troco > 0 Then
                    .WriteElementString("vTroco", ValorPardaoNFCe(Replace(Troco.ToString("N4"), ",", ".")))
                End If

                .WriteEndElement()

            End With

            ' The IBPT loop adds only zeros to vEstadual, so vFederal keeps the federal shares.
            vFederal = vFederal + vEstadual


            With writer
                .WriteStartElement("infAdic")

                ' The three amounts are the sale's totals of the items' shares.
                ' versao is the version of the last IBPT row read.
                .WriteElementString("infCpl", "Empresa optante pelo " & My.Settings.RegimeTributario & ", conforme lei compl. 128 de 19/12/2008" & "" &
                    ";Voce pagou aproximadamente: " & "R$ " & vFederal.ToString("N2") & " trib. federais / R$ " & vMunicipal.ToString("N2") & " trib. estaduais / R$ " & vTmunicipal.ToString("N2") & " trib. municipais. Fonte: " & "IBPT " & versao & ";")

                .WriteEndElement()
            End With


            'EndInfAdic 'grupo 'B01'

            writer.WriteEndElement()
            ' WriteEndDocument closes the NFe root, which is still open after infNFe is closed.
            writer.WriteEndDocument()
            ' The file must be flushed and closed before XElement.Load reads it back below.
            writer.Flush()
            writer.Close()


            Dim ValorParcela As Double = 0
            ' ValorParcela is 0, so the saved ValorCupom equals the caller's ValorTotalCupom.
            Dim ValorNota As Double = CDbl(ValorTotalCupom) + ValorParcela
            Dim situacaoNota As String = "Gravado"
            ' Dates are saved as text in the yyyy-MM-dd and yyyy-MM-dd HH:mm:ss patterns.
            Dim DataConfirmacao As String = Now.ToString("yyyy-MM-dd")
            Dim CodigoCliente As String = ""
            Dim NumeroExtrato As String = Numero_NFCe
            Dim ChaveConsulta As String = ""
            Dim CpfCnpj As String = Cpf_Cnpj
            ' XElement.ToString returns the root element, indented and without the XML
            ' declaration, and that text is what gets saved.
            Dim arquivoXMl As XElement = XElement.Load(diretorio)
            Dim XmlGerado As String = arquivoXMl.ToString
            Dim XmlRetorno As String = ""
            Dim Mensagem_Retorno As String = ""
            Dim QrCode As String = ""
            ' IdUnica is the current time to the second, so two calls within one second get the
            ' same value.
            Dim IdUnica As String = Now.ToString("yyyyMMddHHmmss")
            Dim DataHoraAtualizacao As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Dim Codigo_Empresa_Titular As String = My.Settings.Codigo_Empresa_Titular
            ' Records the machine, a fixed user label and the time.
            Dim Historico As String = " pc: " & nomePc &
                    " usuario: " & "Automatico NFCe" &
                    " data e hora: " & Now.ToString("dd/MM/yyyy HH:mm:ss")


            Dim CodigoVenda_Nova As String
            ' CodigoVenda must be a String here. Codes arrive joined by "','"; they are rejoined
            ' with commas and split, so each sale gets its own row with the same XML, key and
            ' value. For example, "101','102" saves rows for "101" and "102". A code that itself
            ' contains a comma would be split apart.
            CodigoVenda = CodigoVenda.Replace("','", ",")

            CodigoVenda_Nova = CodigoVenda

            Dim vendasGravadas As Integer = 0

            Dim s As String = CodigoVenda
            Dim words As String() = s.Split(New Char() {","c})

            For Each word As String In words

                CodigoVenda_Nova = word

                Dim strcomandoSalvarXml As String
                ' The existence check and the UPDATE both match CodigoVenda and NumeroExtrato, so
                ' the sale's other notes keep their rows. Mensagem_Retorno and Historico are
                ' appended after a line break. Under SQL Server's default NULL concatenation, a
                ' NULL column stays NULL.
                strcomandoSalvarXml = ("" & vbNewLine & _
                "declare @Contem as int;" & vbNewLine & _
                "" & vbNewLine & _
                "set @Contem = (select count(*) from tblXML_NFCe (NOLOCK)  where CodigoVenda = @CodigoVenda and " & vbNewLine & _
                "NumeroExtrato = @NumeroExtrato)" & vbNewLine & _
                "" & vbNewLine & _
                "" & vbNewLine & _
                "if (@Contem > 0)" & vbNewLine & _
                "" & vbNewLine & _
                "UPDATE dbo.tblXML_NFCe" & vbNewLine & _
                "   SET ValorCupom = @ValorCupom" & vbNewLine & _
                "      ,Situacao = @Situacao" & vbNewLine & _
                "      ,DataConfirmacao = @DataConfirmacao" & vbNewLine & _
                "      ,CodigoCliente = @CodigoCliente" & vbNewLine & _
                "      ,NumeroExtrato = @NumeroExtrato" & vbNewLine & _
                "      ,ChaveConsulta = @ChaveConsulta" & vbNewLine & _
                "      ,CpfCnpj = @CpfCnpj" & vbNewLine & _
                "      ,XmlGerado = @XmlGerado" & vbNewLine & _
                "      ,XmlRetorno = @XmlRetorno" & vbNewLine & _
                "      ,Mensagem_Retorno =  (Mensagem_Retorno + '' + '" & vbNewLine & _
                "' + @Mensagem_Retorno) " & vbNewLine & _
                "      ,chaveAcesso = @chaveAcesso" & vbNewLine & _
                "      ,QrCode = @QrCode" & vbNewLine & _
                "      ,DataHoraAtualizacao = @DataHoraAtualizacao" & vbNewLine & _
                "      ,Codigo_Empresa_Titular = @Codigo_Empresa_Titular" & vbNewLine & _
                "      ,Historico = (Historico + '' +  '" & vbNewLine & _
                "' + @Historico)" & vbNewLine & _
                "      ,serie = @serie" & vbNewLine & _
                " WHERE CodigoVenda = @CodigoVenda and NumeroExtrato = @NumeroExtrato" & vbNewLine & _
                "" & vbNewLine & _
                " else" & vbNewLine & _
                "" & vbNewLine & _
                " INSERT INTO dbo.tblXML_NFCe" & vbNewLine & _
                "           (ValorCupom,Situacao,DataConfirmacao,CodigoVenda" & vbNewLine & _
                "           ,CodigoCliente,NumeroExtrato,ChaveConsulta,CpfCnpj" & vbNewLine & _
                "           ,XmlGerado,XmlRetorno,Mensagem_Retorno,chaveAcesso" & vbNewLine & _
                "           ,QrCode,IdUnica,NomePc,DataHoraAtualizacao" & vbNewLine & _
                "           ,Codigo_Empresa_Titular,Historico,serie)" & vbNewLine & _
                "     VALUES" & vbNewLine & _
                "           (@ValorCupom" & vbNewLine & _
                "           ,@Situacao" & vbNewLine & _
                "           ,@DataConfirmacao" & vbNewLine & _
                "           ,@CodigoVenda" & vbNewLine & _
                "           ,@CodigoCliente" & vbNewLine & _
                "           ,@NumeroExtrato" & vbNewLine & _
                "           ,@ChaveConsulta" & vbNewLine & _
                "           ,@CpfCnpj" & vbNewLine & _
                "           ,@XmlGerado" & vbNewLine & _
                "           ,@XmlRetorno" & vbNewLine & _
                "           ,@Mensagem_Retorno" & vbNewLine & _
                "           ,@chaveAcesso" & vbNewLine & _
                "           ,@QrCode" & vbNewLine & _
                "           ,@IdUnica" & vbNewLine & _
                "           ,@NomePc" & vbNewLine & _
                "           ,@DataHoraAtualizacao" & vbNewLine & _
                "           ,@Codigo_Empresa_Titular" & vbNewLine & _
                "           ,@Historico" & vbNewLine & _
                "           ,@serie)" & vbNewLine & _
                "" & vbNewLine & _
                "")
                ' The module's con, Cmd and dr are replaced for each sale code.
                con = New SqlConnection(strCon)
                Cmd = New SqlCommand(strcomandoSalvarXml, con)
                Cmd.Parameters.AddWithValue("@CodigoVenda", CodigoVenda_Nova)
                ' The If(value, "") forms make sure each parameter is supplied, since ADO.NET
                ' treats a parameter holding Nothing as not supplied.
                Cmd.Parameters.AddWithValue("@NumeroExtrato", If(NumeroExtrato, ""))
                ' ValorNota is sent as its culture text with any comma turned into a point, so
                ' "42,3" becomes "42.3".
                Cmd.Parameters.AddWithValue("@ValorCupom", Replace(ValorNota, ",", "."))
                Cmd.Parameters.AddWithValue("@Situacao", situacaoNota)
                Cmd.Parameters.AddWithValue("@DataConfirmacao", DataConfirmacao)
                Cmd.Parameters.AddWithValue("@CodigoCliente", CodigoCliente)
                Cmd.Parameters.AddWithValue("@ChaveConsulta", ChaveConsulta)
                Cmd.Parameters.AddWithValue("@CpfCnpj", If(CpfCnpj, ""))
                Cmd.Parameters.AddWithValue("@XmlGerado", XmlGerado)
                Cmd.Parameters.AddWithValue("@XmlRetorno", XmlRetorno)
                Cmd.Parameters.AddWithValue("@Mensagem_Retorno", Mensagem_Retorno)
                Cmd.Parameters.AddWithValue("@chaveAcesso", If(ChaveAcessoNFCe, ""))
                Cmd.Parameters.AddWithValue("@QrCode", QrCode)
                Cmd.Parameters.AddWithValue("@IdUnica", IdUnica)
                Cmd.Parameters.AddWithValue("@NomePc", If(nomePc, ""))
                Cmd.Parameters.AddWithValue("@DataHoraAtualizacao", DataHoraAtualizacao)
                Cmd.Parameters.AddWithValue("@Codigo_Empresa_Titular", If(Codigo_Empresa_Titular, ""))
                Cmd.Parameters.AddWithValue("@Historico", Historico)
                ' The series is stored as passed, without padding, while the key holds the
                ' three-digit form.
                Cmd.Parameters.AddWithValue("@serie", CStr(SerieEmpresa))
                Try
                    con.Open()
                    ' ExecuteReader runs the batch and the reader is never read. Closing the
                    ' connection in Finally ends it. vendasGravadas counts successful executions, and
                    ' failures are swallowed.
                    dr = Cmd.ExecuteReader()
                    vendasGravadas = vendasGravadas + 1
                Catch erro As Exception

                Finally
                    con.Close()

                End Try
            Next

            ' The result is True only when a row was saved.
            If vendasGravadas > 0 Then
                Return True
            End If

        Catch ex As Exception

            ' Any other exception in the body lands here. The file is closed and the function
            ' returns False at the end.
            writer.Flush()
            writer.Close()

        Finally
            ' Closes the file on every way out, the early Return False included, so the next
            ' call can open it again.
            writer.Close()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Maps a two-letter state abbreviation to its two-digit code by exact comparison; "SP" gives
    ''' "35". Nothing, spaces or any unknown value give "".
    ''' </summary>
    Private Function BuscarCodigoEstadoIBGE(ByVal Estado As Object) As Object
        Dim CodigoEstadoIBGE As String = ""
        Try

            Dim StrEstados As String = _
                "; ; " & vbNewLine & _
                "; Bahia - BA; Ceará - CE; Distrito Federal - DF; Espírito Santo - ES; " & vbNewLine & _
                "Goiás - GO; Maranhão - MA; Mato Grosso - MT; Mato Grosso do Sul - MS; Minas Gerais - MG; " & vbNewLine & _
                "Pará - PA; Paraíba - PB; Paraná - PR; Pernambuco - PE; Piauí - PI; Roraima - RR; Rondônia - RO;" & vbNewLine & _
                "Rio de Janeiro - RJ; Rio Grande do Norte - RN; Rio Grande do Sul - RS; Santa Catarina - SC; " & vbNewLine & _
                "São Paulo - SP; Sergipe - SE; Tocantins - TO" & vbNewLine & _
                ""

            If Estado = "AC" Then
                CodigoEstadoIBGE = "12"
            ElseIf Estado = "AL" Then
                CodigoEstadoIBGE = "27"
            ElseIf Estado = "AP" Then
                CodigoEstadoIBGE = "16"
            ElseIf Estado = "AM" Then
                CodigoEstadoIBGE = "13"
            ElseIf Estado = "BA" Then
                CodigoEstadoIBGE = "29"
            ElseIf Estado = "CE" Then
                CodigoEstadoIBGE = "23"
            ElseIf Estado = "DF" Then
                CodigoEstadoIBGE = "53"
            ElseIf Estado = "ES" Then
                CodigoEstadoIBGE = "32"
            ElseIf Estado = "GO" Then
                CodigoEstadoIBGE = "52"
            ElseIf Estado = "MA" Then
                CodigoEstadoIBGE = "21"
            ElseIf Estado = "MT" Then
                CodigoEstadoIBGE = "51"
            ElseIf Estado = "MS" Then
                CodigoEstadoIBGE = "50"
            ElseIf Estado = "MG" Then
                CodigoEstadoIBGE = "31"
            ElseIf Estado = "PA" Then
                CodigoEstadoIBGE = "15"
            ElseIf Estado = "PB" Then
                CodigoEstadoIBGE = "25"
            ElseIf Estado = "PR" Then
                CodigoEstadoIBGE = "41"
            ElseIf Estado = "PE" Then
                CodigoEstadoIBGE = "26"
            ElseIf Estado = "PI" Then
                CodigoEstadoIBGE = "22"
            ElseIf Estado = "RR" Then
                CodigoEstadoIBGE = "14"
            ElseIf Estado = "RO" Then
                CodigoEstadoIBGE = "11"
            ElseIf Estado = "RJ" Then
                CodigoEstadoIBGE = "33"
            ElseIf Estado = "RN" Then
                CodigoEstadoIBGE = "24"
            ElseIf Estado = "RS" Then
                CodigoEstadoIBGE = "43"
            ElseIf Estado = "SC" Then
                CodigoEstadoIBGE = "42"
            ElseIf Estado = "SP" Then
                CodigoEstadoIBGE = "35"
            ElseIf Estado = "SE" Then
                CodigoEstadoIBGE = "28"
            ElseIf Estado = "TO" Then
                CodigoEstadoIBGE = "17"
            End If

        Catch ex As Exception

        End Try


        Return CodigoEstadoIBGE

    End Function
    ''' <summary>
    ''' Reads the row with Cod 1 from tblSoftwereHouse into CnpjSoftHouse and signAC. Returns True
    ''' when that row was found, and False when there is no such row or the query fails. The
    ''' connection and command are disposed on every path.
    ''' </summary>
    Public Function CarregarSoftwereHouse_NFCe()

        Dim cod As Integer = 1

        Dim strcomandoBuscarEmpresa_XmlCupom As String
        ' The code is the fixed integer 1, so the query text is the same on every call.
        strcomandoBuscarEmpresa_XmlCupom = "Select * FROM tblSoftwereHouse (NOLOCK) where Cod ='" & cod & "'"

        con_XmlCupom = New SqlConnection(strCon_XmlCupom)

        Cmd_XmlCupom = New SqlCommand(strcomandoBuscarEmpresa_XmlCupom, con_XmlCupom)
        Try
            con_XmlCupom.Open()
            dr_XmlCupom = Cmd_XmlCupom.ExecuteReader
            Dim achou As Boolean
            If dr_XmlCupom.Read() Then

                CnpjSoftHouse = dr_XmlCupom.Item("CnpjEmpresa").ToString
                signAC = dr_XmlCupom.Item("signAC").ToString
                Return True

            ElseIf Not dr_XmlCupom.HasRows Then
                Return False
            End If

        Catch ex As Exception
            Return False
        Finally
            con_XmlCupom.Dispose()
            Cmd_XmlCupom.Dispose()
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Loads the company row with CodigoEmpresa 1 into the module fields and returns True only when
    ''' it is found. On no row or any error it returns False, and the fields keep their earlier
    ''' values. The return is untyped, so callers get a boxed Boolean.
    ''' </summary>
    Public Function CarregarEmpresa_NFCe()

        Dim cod As Integer = 1

        Dim strcomandoBuscarEmpresa_XmlCupom As String
        strcomandoBuscarEmpresa_XmlCupom = "SELECT * FROM tblDadosEmpresa (NOLOCK) " & vbNewLine & "        where CodigoEmpresa ='" & cod & "'"

        con_XmlCupom = New SqlConnection(strCon_XmlCupom)

        Cmd_XmlCupom = New SqlCommand(strcomandoBuscarEmpresa_XmlCupom, con_XmlCupom)
        Try
            con_XmlCupom.Open()
            dr_XmlCupom = Cmd_XmlCupom.ExecuteReader
            Dim achou As Boolean
            If dr_XmlCupom.Read() Then

                CnpjEmpresa = dr_XmlCupom.Item("CnpjEmpresa").ToString
                IEEmpresa = dr_XmlCupom.Item("IEEmpresa").ToString
                NomeFantasia = dr_XmlCupom.Item("NomeFantasia").ToString
                RasaoSocial = dr_XmlCupom.Item("RasaoSocial").ToString
                indRatISSQN = dr_XmlCupom.Item("indRatISSQN").ToString

                cRegTrib = dr_XmlCupom.Item("RegimeTributario").ToString
                ' Copies the database's regime text into My.Settings, where GerarXml_NFCe reads it
                ' for CRT and infCpl. Nothing here saves the settings.
                My.Settings.RegimeTributario = cRegTrib
                IM = dr_XmlCupom.Item("IM").ToString

                UFEmpresa = dr_XmlCupom.Item("EstEmpresa").ToString
                CidEmpresa = dr_XmlCupom.Item("CidEmpresa").ToString

                BairroEmpresa = dr_XmlCupom.Item("BairroEmpresa").ToString
                Endereco = dr_XmlCupom.Item("Endereco").ToString

                NumEmpresa = dr_XmlCupom.Item("NumEmpresa").ToString
                CepEmpresa = dr_XmlCupom.Item("CepEmpresa").ToString
                TelEmpresa = dr_XmlCupom.Item("TelEmpresa").ToString
                Email = dr_XmlCupom.Item("Email").ToString

                ' Needs CidEmpresa and UFEmpresa, so it runs after both are read. It gives "" when
                ' the municipality is not found, which later makes GerarXml_NFCe fail at the
                ' cMunFG conversion.
                IBGE_Empresa = BuscarCodigoIBGECidade(CidEmpresa, UFEmpresa)
                Return True

            ElseIf Not dr_XmlCupom.HasRows Then
                Return False
            End If

        Catch ex As Exception
            Return False
        Finally
            con_XmlCupom.Dispose()
            Cmd_XmlCupom.Dispose()
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Looks up the full municipality code in tblIBGE by city name and state. Returns the code of
    ''' the single row top 1 allows, or "" when nothing matches or the query fails.
    ''' </summary>
    Private Function BuscarCodigoIBGECidade(ByVal Cidade As Object, ByVal Estado As Object) As Object
        Dim CodigoCidadeIBGE As String = ""
        ' The city goes through Editar_Texto.Texto_Normal_NFe before it is compared with
        ' Nome_Municipio.
        Cidade = Editar_Texto.Texto_Normal_NFe(Cidade)
        ' tblIBGE.UF is compared with the numeric state code, not the abbreviation. This line is
        ' outside the Try, so a Nothing Estado throws to the caller.
        Dim EstadoBuscar As String = BuscarCodigoEstadoIBGE(Estado.Replace(" ", ""))
        Try
            Dim comandoEndereco As String
            comandoEndereco = vbNewLine & _
                               "select top 1 Codigo_Municipio_Completo from tblIBGE  (NOLOCK) " & vbNewLine & _
                               "where Nome_Municipio = @Cidade and UF = @UF"


            Dim cn As SqlConnection = New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")
            Dim cmdBusca As SqlCommand = New SqlCommand(comandoEndereco)
            cmdBusca.Connection = cn
            cmdBusca.Parameters.AddWithValue("@Cidade", CStr(Cidade))
            cmdBusca.Parameters.AddWithValue("@UF", EstadoBuscar)


            Dim ds As New DataSet
            Dim dp As New SqlDataAdapter
            ' A failed Fill is ignored. When no table was added, the loop below throws and the
            ' outer Catch returns "".
            Try
                cn.Open()
                dp.SelectCommand = cmdBusca
                dp.Fill(ds, "tblIBGE")
            Catch ex As Exception

            Finally
                cn.Close()
            End Try
            Dim contador As Integer = 0
            Dim lista As New System.Windows.Forms.ListViewItem

            For i = 0 To ds.Tables("tblIBGE").Rows.Count - 1
                Dim Codigo_Municipio_Completo As String = ds.Tables("tblIBGE").Rows(i).Item("Codigo_Municipio_Completo")
                CodigoCidadeIBGE = Codigo_Municipio_Completo


            Next

        Catch ex As Exception

        End Try
        Return CodigoCidadeIBGE
    End Function
    Private Function ParametrosCodigoVenda(ByVal cmd As SqlCommand, ByVal CodigoVenda As Object) As String
        Dim codigos As String() = CStr(CodigoVenda).Split(New String() {"','"}, StringSplitOptions.None)
        Dim nomes(codigos.Length - 1) As String
        For i As Integer = 0 To codigos.Length - 1
            nomes(i) = "@CodigoVenda" & i
            cmd.Parameters.AddWithValue(nomes(i), codigos(i))
        Next
        Return String.Join(",", nomes)
    End Function
    ''' <summary>
    ''' Turns number text into point-decimal text with four places. Separators and spaces are
    ''' dropped, and a point goes in before the last four digits, so "12,5000" becomes "125000" and
    ''' then "12.5000".
    ''' </summary>
    Private Function ValorPardaoNFCe(ByVal entrada As Object) As Object
        ' The string methods are late-bound, so entrada must be a String. Points and commas are
        ' all removed whichever was the decimal mark, so the result is right only when the text
        ' had exactly four decimal digits, as N4 gives.
        entrada = entrada.replace(".", "").replace(",", "").replace(" ", "")
        If QtdcasasDecimais = 4 Then

            ' Short inputs are padded on the right to five characters. "7" becomes "70000" and
            ' then "7.0000", "12" becomes "12000" and then "1.2000", and "5000" becomes "50000"
            ' and then "5.0000".
            If entrada.Trim.Length = 1 Then
                entrada = entrada + "0000"
            ElseIf entrada.Trim.Length = 2 Then
                entrada = entrada + "000"
            ElseIf entrada.Trim.Length = 3 Then
                entrada = entrada + "00"
            ElseIf entrada.Trim.Length = 4 Then
                entrada = entrada + "0"
            End If

        Else


            If entrada.Trim.Length = 1 Then
                entrada = entrada + "00"
            ElseIf entrada.Trim.Length = 2 Then
                entrada = entrada + "0"
            End If
        End If

        Dim valor As String = "0"
        ' Empty input is not padded and stays shorter than four characters, so Substring throws.
        Dim sEntrada1 As String = entrada.Substring(entrada.Length - 4, 4)
        Dim sEntrada2 As String = Left(entrada, Len(entrada) - 4)
        Dim Sehvalor As String = sEntrada2 & "." & sEntrada1

        Dim parteInteira As String = Left(Sehvalor, Len(Sehvalor) - 5)

        If parteInteira = "" Then
            Sehvalor = "0" + Sehvalor
        End If


        valor = Sehvalor

        Return valor

    End Function
    'Retornar código formatado 'Número'
    Private Function FormatoNumero(ByVal Entrada) As Object
        Dim codigo As String = Entrada
        Try

            Entrada = Entrada.replace(" ", "")
            Entrada = Entrada.replace("-", "")
            Entrada = Entrada.replace(".", "")
            Entrada = Entrada.replace(",", "")
            Entrada = Entrada.replace("(", "")
            Entrada = Entrada.replace(")", "")

            codigo = Entrada
        Catch ex As Exception

        End Try


        Return codigo
    End Function
    ''' <summary>
    ''' Appends "0" when exactly one character follows a point or comma in the second-to-last place,
    ''' so "3,5" becomes "3,50". "3,25", "12" and any text under three characters come back
    ''' unchanged.
    ''' </summary>
    Private Function ValorPardaoSat(ByVal Valor As String) As Object

        Dim Filtro As String = ""


        ' Trim applies only to this length test; the other steps see the text as passed.
        If Valor.Trim.Length < 3 Then

            Filtro = Valor


        Else
            Dim sEntrada2 As String = Valor.Remove(Valor.Length - 1)
            Dim sEntrada1 As String = sEntrada2.Substring(sEntrada2.Length - 1)

            If sEntrada1 = "." Or sEntrada1 = "," Then
                Filtro = Valor + "0"
            Else

                sEntrada1 = Valor.Remove(Valor.Length - 2)
                sEntrada1 = sEntrada1.Substring(sEntrada1.Length - 1)

                If sEntrada1 = "." Or sEntrada1 = "," Then
                    Filtro = Valor
                Else
                    Filtro = Valor
                End If
            End If


        End If
        Return Filtro
    End Function
    'Converte o valor para o padrao com duas casas decimais
    Private Function ConverterValorPadrao(ByVal entrada) As Object

        If entrada.Trim.Length = 1 Then
            entrada = entrada + "00"
        End If

        If entrada.Trim.Length = 2 Then
            entrada = entrada + "0"
        End If
        Dim valor As String = "0"

        Dim sEntrada1 As String = entrada.Substring(entrada.Length - 2, 2)
        Dim sEntrada2 As String = Left(entrada, Len(entrada) - 2)

        Dim Sehvalor As String = sEntrada2 & "." & sEntrada1

        Dim parteInteira As String = Left(Sehvalor, Len(Sehvalor) - 3)

        If parteInteira = "" Then
            Sehvalor = "0" + Sehvalor
        End If


        valor = Sehvalor

        Return valor
    End Function

    ''' <summary>
    ''' Left-pads to two characters: "" becomes "00" and "3" becomes "03". Longer text is returned
    ''' as is. It serves the CST and the payment type code.
    ''' </summary>
    Private Function ConverterDuasCasasDecimais(ByVal entrada) As Object

        Dim Saida As String = entrada

        If entrada.Trim.Length = 0 Then
            entrada = "00" & entrada
        End If

        If entrada.Trim.Length = 1 Then
            entrada = "0" & entrada
        End If

        Saida = entrada

        Return Saida
    End Function
    ''' <summary>
    ''' Maps the three desoneration reason texts to "1", "2" and "3" by exact comparison; any other
    ''' text gives "". The same "Outros" text gives "9" in BuscarMobTributario.
    ''' </summary>
    Private Function BuscarMobTributarioDesoneracao(ByVal ModalidDeterm As Object) As Object

        Dim CodMobTributario As String = ""

        Try
            If ModalidDeterm = "Produtor Agropecuário" Then
                CodMobTributario = "1"
            ElseIf ModalidDeterm = "Outros" Then
                CodMobTributario = "2"
            ElseIf ModalidDeterm = "Órgão de formento e desenvolvimento agropecuário" Then
                CodMobTributario = "3"
            End If

        Catch ex As Exception

        End Try

        Return CodMobTributario

    End Function
    ''' <summary>
    ''' Exact, case-sensitive text map to a code. The first matching test wins, and unknown texts
    ''' return "", which is written as an empty element. "Pauta(Valor)" is 1 for modBC and 5 for
    ''' modBCST, which the callers of modBCST ask for with ModalidadeST.
    ''' </summary>
    Private Function BuscarMobTributario(ByVal ModalidDeterm_BC_ST As Object, Optional ByVal ModalidadeST As Boolean = False) As Object

        Dim CodMobTributario As String = ""

        Try
            ' Tests run top to bottom. Besides base modalities, this chain maps desoneration
            ' reason texts such as "Táxi" or "SUFRAMA", which is how the CST 10 and 70 branches
            ' use it for motDesICMSST.
            If ModalidDeterm_BC_ST = "Margem Valor Agregado" Then
                CodMobTributario = "0"
            ElseIf ModalidDeterm_BC_ST = "Pauta(Valor)" And Not ModalidadeST Then
                CodMobTributario = "1"
            ElseIf ModalidDeterm_BC_ST = "Preço Tabelado Máx. (valor)" Then
                CodMobTributario = "2"
            ElseIf ModalidDeterm_BC_ST = "Valor da Operação" Then
                CodMobTributario = "3"
            ElseIf ModalidDeterm_BC_ST = "Preço Tabelado ou Máximo Sugerido" Then
                CodMobTributario = "0"
            ElseIf ModalidDeterm_BC_ST = "Lista Negativa(Valor)" Then
                CodMobTributario = "1"
            ElseIf ModalidDeterm_BC_ST = "Lista Positiva(Valor)" Then
                CodMobTributario = "2"
            ElseIf ModalidDeterm_BC_ST = "Lista Neutra(alor)" Then
                CodMobTributario = "3"
            ElseIf ModalidDeterm_BC_ST = "Margem Valor Agregado(%)" Then
                CodMobTributario = "4"
            ElseIf ModalidDeterm_BC_ST = "Pauta(Valor)" Then
                CodMobTributario = "5"
            ElseIf ModalidDeterm_BC_ST = "Valor" Then
                CodMobTributario = "6"

            ElseIf ModalidDeterm_BC_ST = "Táxi" Then
                CodMobTributario = "1"
            ElseIf ModalidDeterm_BC_ST = "Produtor Agropecuário" Then
                CodMobTributario = "2"
            ElseIf ModalidDeterm_BC_ST = "Froresta/Locadora" Then
                CodMobTributario = "3"
            ElseIf ModalidDeterm_BC_ST = "Diplomatico/Consular" Then
                CodMobTributario = "5"
            ElseIf ModalidDeterm_BC_ST = "Ultil. e Motoc. da Amazonia Ocid. e Ária de Livre Comércio" Then
                CodMobTributario = "6"
            ElseIf ModalidDeterm_BC_ST = "SUFRAMA" Then
                CodMobTributario = "7"
            ElseIf ModalidDeterm_BC_ST = "Outros" Then
                CodMobTributario = "9"
            End If


        Catch ex As Exception

        End Try

        Return CodMobTributario

    End Function
    ''' <summary>
    ''' Gives a letter suffix for a few exact CST descriptions: "a" or "b" for the 10 and 41 texts,
    ''' and "" for the 60 and 90 texts and any unknown text. GerarXml_NFCe appends it to the number
    ''' from RetornarPrimeiraParte.
    ''' </summary>
    Private Function BuscarComplementoTributario(ByVal SituacaoTributariaCompleta As Object) As Object
        Dim complemnto As String = ""
        Try

            Dim ComplementoCST As String = ""
            If SituacaoTributariaCompleta = "10 - Tributada com cobrança do ICMS por ST" Then
                ComplementoCST = "a"
            ElseIf SituacaoTributariaCompleta = "10 - Tributada com cobrança do ICMS por ST (com partilha do ICMS entre a UF de origem e UF de destino ou a UF definid N lwgislação)" Then
                ComplementoCST = "b"
            ElseIf SituacaoTributariaCompleta = "41 - Não tributada" Then
                ComplementoCST = "a"
            ElseIf SituacaoTributariaCompleta = "41 - Não tributada (ICMSST devido para a UF de destino, nas operações interestaduais de produtos que tiveram retenção antecipada de por ST na UF do destino)" Then
                ComplementoCST = "b"
            ElseIf SituacaoTributariaCompleta = "60 - Cobrado anteriormente ST" Then
                ComplementoCST = ""
            ElseIf SituacaoTributariaCompleta = "60 - Cobrado anteriormente por ST (ICMS devido para UF destino, nas oprerações interestadual de produtos que tiveram retenção de ICMS por ST na UF do remetente" Then
                ComplementoCST = ""
            ElseIf SituacaoTributariaCompleta = "90 - Outras (com partilha Do ICMS entre UF de origem e a UF de destino ou a UF definida na legislação)" Then
                ComplementoCST = ""
            ElseIf SituacaoTributariaCompleta = "90 - Outras" Then
                ComplementoCST = ""
            End If

            complemnto = ComplementoCST


        Catch ex As Exception

        End Try

        Return complemnto

    End Function

    ''' <summary>
    ''' Returns the text before the first "-", with spaces removed, so "00 - Tributada
    ''' integralmente" gives "00". Text without "-" comes back whole without spaces, and Nothing
    ''' gives "" through the swallowed exception.
    ''' </summary>
    Private Function RetornarPrimeiraParte(ByVal linha) As Object

        Dim ValorFiltrado As String = ""

        Try

            Dim conteudoArquivo As String = linha
            Dim palavras As String()
            palavras = conteudoArquivo.Split(New Char() {"-"c})
            Dim contador As Integer = 0

            ' Only the first piece is kept, though the loop still walks the rest.
            For Each palavra As String In palavras

                If contador = 0 Then

                    ValorFiltrado = palavra
                    ValorFiltrado = ValorFiltrado.Replace(" ", "")
                End If

                contador = contador + 1
            Next

        Catch ex As Exception

        End Try

        Return ValorFiltrado

    End Function

End Module
