' Turns a stored sale into an NFC-e. GerarNFCE first calls BuscarCupomVenda, which totals the
' sale's rows into module-level fields and, through PesquisaNomeCliente, fills the customer
' fields. GerarNFCE then passes all of those fields to Gerar_NFCe_CupomFiscal.GerarXml_NFCe, reads
' the XML saved for the sale back from tblXML_NFCe, walks its main groups and publishes the raw
' text in txtXML_NFCe. The three functions share no parameters beyond the sale code; they talk
' only through module fields, so the order of calls matters. The totals are added with +=, and
' GerarNFCE itself clears only txtXML_NFCe, Impresso and txtCodigoCliente.
Imports System.Data.SqlClient
Imports System.Xml
Partial Module FuncoesNFCe_UniNFe_TempoBusca

#Region "Dados Clientes Retorno NFCE"
#End Region

    ''' <summary>
    ''' Returns True once the sale is found, GerarXml_NFCe succeeds and the query for the stored XML
    ''' runs. It still returns True when no row comes back or the XML fails to parse; txtXML_NFCe is
    ''' then empty or holds unparsed text. chaveAcesso has no declared type, so it arrives as Object
    ''' and is handed on unchanged.
    ''' </summary>
    Private Function GerarNFCE(ByVal chaveAcesso) ' Gerar NFE
        Try
            ' These outputs are cleared first, so a run that stops early never leaves an earlier
            ' sale's XML or customer code in them.
            txtXML_NFCe = ""
            Impressao = ""
            txtCodigoCliente = ""
            GerarNumeroNFCe()

            ' Spaces are stripped only for this lookup. GerarXml_NFCe and the tblXML_NFCe query
            ' get CodigoVenda as it is. For example, "12 34" looks up sale rows under "1234" but
            ' reads the stored XML under "12 34".
            If BuscarCupomVenda(CodigoVenda.Replace(" ", "")) Then
                ' The key reaches the generator through a shared member rather than as an
                ' argument, so it is assigned before GerarXml_NFCe runs.
                Gerar_NFCe_CupomFiscal.Chave_NFCe_Para_gerar = chaveAcesso
                ' Every argument is a module field filled by BuscarCupomVenda or
                ' PesquisaNomeCliente. If the sale has no customer code, PesquisaNomeCliente is
                ' not called, and Cpf_Cnpj, Nome_Cliente, the address fields and fone keep
                ' whatever they already held.
                If Gerar_NFCe_CupomFiscal.GerarXml_NFCe(CodigoVenda, ValorTotalCupom, ValorAReceber, tipoRecebimento, ValorDesconto, ValorAcrescimo, Cpf_Cnpj, IE_Cliente, Codigto_Cliente, Nome_Cliente, Rua, numero, Cidade, Cep, Estado, Bairro, Complamento, fone, NumeroNFCe, txtserie) Then

                    Dim XML As String = ""
                    ' pegar o Retorno
                    Dim strSqlBuscandoXMLNFCe As String = ""
                    ' top 1 has no ORDER BY, so when several rows share a CodigoVenda the server
                    ' picks which one is returned. NOLOCK reads without waiting on locks, so
                    ' uncommitted rows can be read too.
                    strSqlBuscandoXMLNFCe &= vbNewLine & "select top 1 XmlGerado, chaveAcesso  from tblXML_NFCe (NOLOCK) "
                    ' With a single parameter, "in (@CodigoVenda)" acts as equality. A value
                    ' holding commas is compared as one string, not split into a list.
                    strSqlBuscandoXMLNFCe &= vbNewLine & "where CodigoVenda in (@CodigoVenda) "

                    ' The connection string is built from the Sat_ settings, as in
                    ' BuscarCupomVenda. PesquisaNomeCliente connects through strCon instead.
                    Dim conTblXML_NFCe As New SqlClient.SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")
                    Dim CmdTblXML_NFCe As New SqlClient.SqlCommand(strSqlBuscandoXMLNFCe)
                    CmdTblXML_NFCe.Connection = conTblXML_NFCe
                    ' CommandTimeout is in seconds, so 6000 allows up to 100 minutes.
                    CmdTblXML_NFCe.CommandTimeout = 6000
                    CmdTblXML_NFCe.Parameters.AddWithValue("@CodigoVenda", CodigoVenda)


                    Dim dsTblXML_NFCe As New DataSet()
                    Dim adpTblXML_NFCe As New SqlClient.SqlDataAdapter
                    Try
                        ' If the query fails, this returns False without setting CodigoRetorno or
                        ' motivo_nfe. Finally closes the connection on both paths.
                        conTblXML_NFCe.Open()
                        adpTblXML_NFCe.SelectCommand = CmdTblXML_NFCe
                        adpTblXML_NFCe.Fill(dsTblXML_NFCe, "tblXML_NFCe")
                    Catch exBuscandoXMLNFCE As Exception
                        Return False
                    Finally
                        conTblXML_NFCe.Close()
                    End Try

                    Dim ContLinhasXML As Integer = 0
                    ' Because of top 1 the loop runs at most once. With no row, XML stays "" and
                    ' the key on the generator is left as it was.
                    For ContRetorno = 0 To dsTblXML_NFCe.Tables("tblXML_NFCe").Rows.Count - 1
                        Try
                            ' Item returns Object. A DBNull in XmlGerado or chaveAcesso throws on
                            ' the conversion to String, and the empty Catch swallows it. A null
                            ' key therefore leaves XML set but the key unchanged, and the count is
                            ' not incremented.
                            XML = dsTblXML_NFCe.Tables("tblXML_NFCe").Rows(ContRetorno).Item("XmlGerado")
                            Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe = dsTblXML_NFCe.Tables("tblXML_NFCe").Rows(ContRetorno).Item("chaveAcesso")
                            ContLinhasXML += 1
                        Catch exCont As Exception

                        End Try
                    Next

                    Dim ReadStr As String = ""
                    Try
                        Dim docCupom As New Xml.XmlDocument

                        Dim inputValue As String = XML

                        ' ReadStr is taken before LoadXml, so txtXML_NFCe still receives the raw
                        ' text when parsing throws and the outer Catch skips the walk.
                        ReadStr = inputValue


                        ' LoadXml throws XmlException on an empty or malformed string. The outer
                        ' Catch below handles that by doing nothing.
                        docCupom.LoadXml(inputValue)
                        ' Only the root's direct children are visited. A child is expanded only
                        ' when its Name, which includes any prefix, equals "infNFe".
                        Dim root As XmlNode = docCupom.DocumentElement
                        Dim sprular As String
                        Dim texto As String

                        ' sprular is two CR+LF pairs, so texto begins as two blank lines.
                        sprular = Chr(13) + Chr(10) + Chr(13) + Chr(10)
                        texto = sprular & ""

                        ' For the four named requesters texto stays as the two blank lines. Any
                        ' other Solicitante, empty included, runs texto through
                        ' LimitarCaracterPorLinha with QuantidadeColuna_ as the column count.
                        Dim cont As Integer = QuantidadeColuna_
                        If Solicitante = "Caixa" Then
                        ElseIf Solicitante = "Detalhes" Then
                        ElseIf Solicitante = "Vendas" Then
                        ElseIf Solicitante = "Crediario" Then
                        Else
                            texto = LimiteQuarentaLetrasLinha.LimitarCaracterPorLinha(texto, cont)
                        End If

                        ' impresso collects the text of each leaf group, joined with newlines, in
                        ' document order.
                        Dim impresso As String = ""
                        For Each oNode As XmlNode In root.ChildNodes

                            ' The Try is per node, so an exception on one child of the root does
                            ' not stop the loop over the others.
                            Try
                                Dim PegarNomeNoXml As String = oNode.Name
                                Dim PegarValorDoNome As String = oNode.InnerText
                                Dim PegarConteudoDoNome As String = oNode.InnerXml
                                ' Assigning the XmlNodeType enum to a String gives its numeric
                                ' text, for example "1" for an element.
                                Dim NodeTpy As String = oNode.NodeType
                                Dim LocalName As String = oNode.LocalName


                                Dim ImpressoNovamente As String

                                If PegarNomeNoXml = "infNFe" Then
                                    Dim docInfNfe As New Xml.XmlDocument
                                    ' The children's markup is wrapped in a fresh element and
                                    ' parsed as a new document. Only what lies between the tags
                                    ' carries over; attributes on the original infNFe element are
                                    ' not part of InnerXml and are lost.
                                    docInfNfe.LoadXml("<infNFe>" & PegarConteudoDoNome & "</infNFe>")
                                    Dim rootInfNfe As XmlNode = docInfNfe.DocumentElement

                                    ' Only eight names are expanded: ide, emit, dest, det, total,
                                    ' transp, pag and infAdic. Any other child of infNFe adds
                                    ' nothing to impresso.
                                    For Each oNodeInfNfe As XmlNode In rootInfNfe.ChildNodes
                                        Dim PegarNomeNoXml2 As String = oNodeInfNfe.Name
                                        Dim PegarValorDoNome2 As String = oNodeInfNfe.InnerText
                                        Dim PegarConteudoDoNome2 As String = oNodeInfNfe.InnerXml
                                        Dim NodeTpy2 As String = oNodeInfNfe.NodeType
                                        Dim LocalName2 As String = oNodeInfNfe.LocalName


                                        If PegarNomeNoXml2 = "ide" Then
                                            Dim docIde As New Xml.XmlDocument
                                            ' ide and emit wrap with literal tag names. The later
                                            ' branches build the tag from PegarNomeNoXml2, which
                                            ' equals the name just matched, so the result is the
                                            ' same.
                                            docIde.LoadXml("<ide>" & PegarConteudoDoNome2 & "</ide>")
                                            Dim rooIdet As XmlNode = docIde.DocumentElement

                                            For Each oNodeIde As XmlNode In rooIdet.ChildNodes
                                                Dim PegarNomeNoXml3 As String = oNodeIde.Name
                                                ' InnerText joins all descendant text with no
                                                ' separator. A child holding sub-elements "A" and
                                                ' "B" therefore adds one line, "AB".
                                                Dim PegarValorDoNome3 As String = oNodeIde.InnerText
                                                Dim PegarConteudoDoNome3 As String = oNodeIde.InnerXml
                                                Dim NodeTpy3 As String = oNodeIde.NodeType
                                                Dim LocalName3 As String = oNodeIde.LocalName

                                                ' The first value is stored without a leading
                                                ' newline. Values "1" then "2" give "1" & vbNewLine
                                                ' & "2".
                                                If impresso = "" Then
                                                    impresso = PegarValorDoNome3
                                                Else
                                                    impresso = impresso & vbNewLine & PegarValorDoNome3
                                                End If

                                            Next

                                        ElseIf PegarNomeNoXml2 = "emit" Then

                                            Dim docEmit As New Xml.XmlDocument
                                            docEmit.LoadXml("<emit>" & PegarConteudoDoNome2 & "</emit>")
                                            Dim rooEmit As XmlNode = docEmit.DocumentElement
                                            ' Same flattening as ide: one line per direct child of
                                            ' emit, with any nested groups run together.
                                            For Each oNodeEmit As XmlNode In rooEmit.ChildNodes
                                                Dim PegarNomeNoXml3 As String = oNodeEmit.Name
                                                Dim PegarValorDoNome3 As String = oNodeEmit.InnerText
                                                Dim PegarConteudoDoNome3 As String = oNodeEmit.InnerXml
                                                Dim NodeTpy3 As String = oNodeEmit.NodeType
                                                Dim LocalName3 As String = oNodeEmit.LocalName

                                                If impresso = "" Then
                                                    impresso = PegarValorDoNome3
                                                Else
                                                    impresso = impresso & vbNewLine & PegarValorDoNome3
                                                End If
                                            Next

                                        ElseIf PegarNomeNoXml2 = "dest" Then
                                            Dim docDest As New Xml.XmlDocument
                                            docDest.LoadXml("<" & PegarNomeNoXml2 & ">" & PegarConteudoDoNome2 & "</" & PegarNomeNoXml2 & ">")
                                            Dim rooDest As XmlNode = docDest.DocumentElement
                                            ' dest is flattened the same way. When the XML has no
                                            ' dest element, nothing is added for the customer.
                                            For Each oNodeDest As XmlNode In rooDest.ChildNodes
                                                Dim PegarNomeNoXml3 As String = oNodeDest.Name
                                                Dim PegarValorDoNome3 As String = oNodeDest.InnerText
                                                Dim PegarConteudoDoNome3 As String = oNodeDest.InnerXml
                                                Dim NodeTpy3 As String = oNodeDest.NodeType
                                                Dim LocalName3 As String = oNodeDest.LocalName

                                                If impresso = "" Then
                                                    impresso = PegarValorDoNome3
                                                Else
                                                    impresso = impresso & vbNewLine & PegarValorDoNome3
                                                End If
                                            Next

                                        ElseIf PegarNomeNoXml2 = "det" Then
                                            ' Each det element of infNFe reaches this branch
                                            ' separately, so the items' lines are appended in the
                                            ' order they appear.
                                            Dim docDet As New Xml.XmlDocument
                                            docDet.LoadXml("<" & PegarNomeNoXml2 & ">" & PegarConteudoDoNome2 & "</" & PegarNomeNoXml2 & ">")
                                            Dim rooDet As XmlNode = docDet.DocumentElement
                                            For Each oNodeDet As XmlNode In rooDet.ChildNodes
                                                Dim PegarNomeNoXml3 As String = oNodeDet.Name
                                                Dim PegarValorDoNome3 As String = oNodeDet.InnerText
                                                Dim PegarConteudoDoNome3 As String = oNodeDet.InnerXml
                                                Dim NodeTpy3 As String = oNodeDet.NodeType
                                                Dim LocalName3 As String = oNodeDet.LocalName

                                                If impresso = "" Then
                                                    impresso = PegarValorDoNome3
                                                Else
                                                    impresso = impresso & vbNewLine & PegarValorDoNome3
                                                End If
                                            Next

                                        ElseIf PegarNomeNoXml2 = "total" Then
                                            Dim docTotal As New Xml.XmlDocument
                                            docTotal.LoadXml("<" & PegarNomeNoXml2 & ">" & PegarConteudoDoNome2 & "</" & PegarNomeNoXml2 & ">")
                                            Dim rooTotal As XmlNode = docTotal.DocumentElement
                                            ' Each direct child of total adds one line. Nested
                                            ' totals become one concatenated line.
                                            For Each oNodeTotal As XmlNode In rooTotal.ChildNodes
                                                Dim PegarNomeNoXml3 As String = oNodeTotal.Name
                                                Dim PegarValorDoNome3 As String = oNodeTotal.InnerText
                                                Dim PegarConteudoDoNome3 As String = oNodeTotal.InnerXml
                                                Dim NodeTpy3 As String = oNodeTotal.NodeType
                                                Dim LocalName3 As String = oNodeTotal.LocalName

                                                If impresso = "" Then
                                                    impresso = PegarValorDoNome3
                                                Else
                                                    impresso = impresso & vbNewLine & PegarValorDoNome3
                                                End If
                                            Next

                                        ElseIf PegarNomeNoXml2 = "transp" Then
                                            Dim docTransp As New Xml.XmlDocument
                                            docTransp.LoadXml("<" & PegarNomeNoXml2 & ">" & PegarConteudoDoNome2 & "</" & PegarNomeNoXml2 & ">")
                                            Dim rooTransp As XmlNode = docTransp.DocumentElement
                                            ' transp is flattened like the groups above, one line
                                            ' per direct child.
                                            For Each oNodeTransp As XmlNode In rooTransp.ChildNodes
                                                Dim PegarNomeNoXml3 As String = oNodeTransp.Name
                                                Dim PegarValorDoNome3 As String = oNodeTransp.InnerText
                                                Dim PegarConteudoDoNome3 As String = oNodeTransp.InnerXml
                                                Dim NodeTpy3 As String = oNodeTransp.NodeType
                                                Dim LocalName3 As String = oNodeTransp.LocalName

                                                If impresso = "" Then
                                                    impresso = PegarValorDoNome3
                                                Else
                                                    impresso = impresso & vbNewLine & PegarValorDoNome3
                                                End If
                                            Next

                                        ElseIf PegarNomeNoXml2 = "pag" Then
                                            Dim docPag As New Xml.XmlDocument
                                            docPag.LoadXml("<" & PegarNomeNoXml2 & ">" & PegarConteudoDoNome2 & "</" & PegarNomeNoXml2 & ">")
                                            Dim rooPag As XmlNode = docPag.DocumentElement
                                            ' pag is flattened like the groups above. A payment
                                            ' group with sub-elements becomes one run-together
                                            ' line.
                                            For Each oNodePag As XmlNode In rooPag.ChildNodes
                                                Dim PegarNomeNoXml3 As String = oNodePag.Name
                                                Dim PegarValorDoNome3 As String = oNodePag.InnerText
                                                Dim PegarConteudoDoNome3 As String = oNodePag.InnerXml
                                                Dim NodeTpy3 As String = oNodePag.NodeType
                                                Dim LocalName3 As String = oNodePag.LocalName

                                                If impresso = "" Then
                                                    impresso = PegarValorDoNome3
                                                Else
                                                    impresso = impresso & vbNewLine & PegarValorDoNome3
                                                End If
                                            Next

                                        ElseIf PegarNomeNoXml2 = "infAdic" Then
                                            Dim docInfAdic As New Xml.XmlDocument
                                            docInfAdic.LoadXml("<" & PegarNomeNoXml2 & ">" & PegarConteudoDoNome2 & "</" & PegarNomeNoXml2 & ">")
                                            Dim rooInfAdic As XmlNode = docInfAdic.DocumentElement
                                            ' infAdic is the last group expanded. Its children's
                                            ' text ends impresso when it is the final recognised
                                            ' group.
                                            For Each oNodeInfAdic As XmlNode In rooInfAdic.ChildNodes
                                                Dim PegarNomeNoXml3 As String = oNodeInfAdic.Name
                                                Dim PegarValorDoNome3 As String = oNodeInfAdic.InnerText
                                                Dim PegarConteudoDoNome3 As String = oNodeInfAdic.InnerXml
                                                Dim NodeTpy3 As String = oNodeInfAdic.NodeType
                                                Dim LocalName3 As String = oNodeInfAdic.LocalName

                                                If impresso = "" Then
                                                    impresso = PegarValorDoNome3
                                                Else
                                                    impresso = impresso & vbNewLine & PegarValorDoNome3
                                                End If
                                            Next

                                        End If
                                    Next
                                End If
                                ImpressoNovamente = "n"

                                If ImpressoNovamente = "s" Then
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    Catch ex As Exception

                    End Try
                    ' txtXML_NFCe receives the raw stored XML, not impresso. It is "" when no row
                    ' came back or XmlGerado could not be read.
                    txtXML_NFCe = ReadStr

                    Return True
                Else
                    ' These are set when GerarXml_NFCe returns False, and by the Catch below on an
                    ' error. A sale that isn't found returns False and leaves them unchanged.
                    CodigoRetorno = "000"
                    motivo_nfe = "Erro ao Gerar XML!"
                End If

            End If

        Catch ex As Exception
            CodigoRetorno = "000"
            motivo_nfe = "Erro ao Gerar XML!"
        End Try
        ' Reached when the sale is not found, when generation fails, or after the outer Catch.
        Return False
    End Function
    ''' <summary>
    ''' The parameter CodigoVenda shadows the module field of the same name inside this function. It
    ''' is untyped, so it arrives as Object. Returns True only when the single result row is read
    ''' without error, and adds that row's sums into the module totals.
    ''' </summary>
    Private Function BuscarCupomVenda(ByVal CodigoVenda)

        Try


            '----------------------- AQUI IRÁ GERAR      D       E      T      A       L      H      E       S
            Dim strSqlCupomVenda As String = ""
            ' The sums cover all of the sale's rows, whatever their seller, status or customer
            ' columns, and the customer codes are the highest found on them. ValorDesconto is
            ' null-safe, but ValorTotalProduto is not.
            strSqlCupomVenda &= "" & vbNewLine & "select top 1 sum(ValorTotalProduto) as ValorTotalProduto,  sum(isnull(ValorDesconto,0)) as ValorDesconto, "
            strSqlCupomVenda &= vbNewLine & "isnull(max(isnull(CodCliente, ficCodigo)),'') as CodCliente, isnull(max(ficCodigo), '') as ficCodigo,"
            ' These subqueries have no isnull and no ORDER BY. They return the value from
            ' whichever row the server picks, and DBNull when that value is NULL.
            strSqlCupomVenda &= vbNewLine & "(select top 1 NomeVendedor from tblCupomVenda  (NOLOCK) b "
            strSqlCupomVenda &= vbNewLine & "where b.Codigovenda in (@CodigoVenda)) as NomeVendedor, "
            strSqlCupomVenda &= vbNewLine & "(select top 1 StatusVenda from tblCupomVenda  (NOLOCK) b "
            strSqlCupomVenda &= vbNewLine & "where b.Codigovenda in (@CodigoVenda)) as StatusVenda "
            ' With no GROUP BY, this aggregate returns exactly one row even when the sale has no
            ' rows. Its sums are then NULL and CodCliente is ''.
            strSqlCupomVenda &= vbNewLine & "from tblCupomVenda  (NOLOCK) a"
            strSqlCupomVenda &= vbNewLine & "where Codigovenda in (@CodigoVenda) "
            strSqlCupomVenda &= vbNewLine & " "

            Dim conBuscarCupomVenda As New SqlClient.SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")
            Dim CmdBuscarCupomVenda As New SqlClient.SqlCommand(strSqlCupomVenda)
            CmdBuscarCupomVenda.Connection = conBuscarCupomVenda
            CmdBuscarCupomVenda.CommandTimeout = 6000
            ' If() turns Nothing into "", so the parameter always has a value. A parameter left as
            ' Nothing would make SqlClient report the parameter as not supplied.
            CmdBuscarCupomVenda.Parameters.AddWithValue("@CodigoVenda", If(CodigoVenda, ""))

            Dim ds_CupomVenda As New DataSet()
            Dim adp_CupomVenda As New SqlClient.SqlDataAdapter

            Try
                ' A failed query returns False here and sets no error fields. Finally closes the
                ' connection.
                conBuscarCupomVenda.Open()
                adp_CupomVenda.SelectCommand = CmdBuscarCupomVenda
                adp_CupomVenda.Fill(ds_CupomVenda, "tblCupomVenda")
            Catch ex As Exception
                Return False
            Finally
                conBuscarCupomVenda.Close()
            End Try

            Dim CupomVendaAuxiliar As String = ""
            Dim ContLinhasDigitadas As Integer = 0
            ' The aggregate yields one row, so this loop body runs once.
            For contarCupomVenda = 0 To ds_CupomVenda.Tables("tblCupomVenda").Rows.Count - 1
                Try
                    ' When no sale rows matched, the sum is NULL and this conversion throws. The
                    ' count then stays 0, txtCodigoCliente is set to "", and the function returns
                    ' False.
                    Dim ValorTotalProduto As Double = ds_CupomVenda.Tables("tblCupomVenda").Rows(contarCupomVenda).Item("ValorTotalProduto")
                    Dim ValorDescontoProduto As Double = ds_CupomVenda.Tables("tblCupomVenda").Rows(contarCupomVenda).Item("ValorDesconto")
                    ' The customer key is the CodCliente column the query builds, which falls back
                    ' to ficCodigo. An empty one skips the customer lookup.
                    Dim CodCliente As String = ds_CupomVenda.Tables("tblCupomVenda").Rows(contarCupomVenda).Item("CodCliente")
                    CupomVendaAuxiliar = CodCliente
                    ' CupomVendaAuxiliar is already assigned at this point. A NULL NomeVendedor or
                    ' StatusVenda therefore still sets the customer code and triggers the lookup,
                    ' but skips the totals, and the function returns False.
                    Dim NomeVendedor As String = ds_CupomVenda.Tables("tblCupomVenda").Rows(contarCupomVenda).Item("NomeVendedor")
                    Dim StatusVenda As String = ds_CupomVenda.Tables("tblCupomVenda").Rows(contarCupomVenda).Item("StatusVenda")

                    ' The totals are added, not assigned, so they hold this sale's values only if
                    ' they start at zero. ValorAReceber is not reduced by the discount. For
                    ' example, rows of 10.00 and 5.50 with a 1.00 discount add 15.50, 15.50 and
                    ' 1.00.
                    ValorTotalCupom += ValorTotalProduto
                    ValorAReceber += ValorTotalProduto
                    ' tipoRecebimento is always cleared, so GerarXml_NFCe gets an empty payment
                    ' type from here.
                    tipoRecebimento = ""
                    ValorDesconto += ValorDescontoProduto
                    ValorAcrescimo += "0"

                    ContLinhasDigitadas += 1
                Catch exdados As Exception

                End Try
            Next


            ' This must be set before PesquisaNomeCliente runs, because that function copies
            ' txtCodigoCliente into Codigto_Cliente.
            txtCodigoCliente = CupomVendaAuxiliar

            If CupomVendaAuxiliar <> "" Then
                ' The Boolean result is ignored. A customer who is not found, or a failed lookup,
                ' does not stop the sale from returning True.
                PesquisaNomeCliente(CupomVendaAuxiliar)
            End If

            ' True needs a fully read row. The count can only be 0 or 1 here.
            If ContLinhasDigitadas > 0 Then
                Return True
            End If

        Catch ex As Exception

        End Try
        ' Also returned after any exception outside the inner Try blocks, with no error fields
        ' set.
        Return False
    End Function

#Region "Dados Clientes Retorno NFCE"
    ''' <summary>
    ''' Finds one customer and copies its document, name, address and phone into module fields for
    ''' GerarXml_NFCe. Returns True only when a row is read. The value passed in is the sale's
    ''' CodCliente.
    ''' </summary>
    Private Function PesquisaNomeCliente(ByVal DescricaoBusca) As Boolean
        Dim strSql As String = ""
        Dim strWhereCodigo As String = ""
        ' IsNumeric picks how to match. "00123" is matched against cod, CnpjCliente and
        ' CpfCliente. Non-numeric text must equal NomeCliente exactly.
        If IsNumeric(DescricaoBusca) Then
            strWhereCodigo = " (cod = @DescricaoBusca or CnpjCliente = @DescricaoBusca or " & vbNewLine & "CpfCliente = @DescricaoBusca) "
        Else
            strWhereCodigo = " NomeCliente = @DescricaoBusca "
        End If


        ' Every column except situacaocliente is wrapped in isnull, so the string reads below
        ' never meet DBNull. There is no ORDER BY, so when several customers match, the first row
        ' the server returns is used.
        strSql = "SELECT isnull(cod,'') as cod," & vbNewLine & _
"isnull(NomeCliente,'') as NomeCliente," & vbNewLine & _
"isnull(NomeFantasiaCliente,'') as NomeFantasiaCliente," & vbNewLine & _
"isnull(CnpjCliente,'') as CnpjCliente," & vbNewLine & _
"isnull(IECliente,'') as IECliente," & vbNewLine & _
"isnull(CpfCliente,'') as CpfCliente," & vbNewLine & _
"isnull(RgCliente,'') as RgCliente," & vbNewLine & _
"isnull(TelefoneCliente,'') as TelefoneCliente," & vbNewLine & _
"isnull(CelularCliente,'') as CelularCliente," & vbNewLine & _
"isnull(SiteCliente,'') as SiteCliente," & vbNewLine & _
"isnull(EmailCliente,'') as EmailCliente," & vbNewLine & _
"isnull(CepCliente,'') as CepCliente," & vbNewLine & _
"isnull(EnderecoCliente,'') as EnderecoCliente," & vbNewLine & _
"isnull(NumeroCliente,'') as NumeroCliente," & vbNewLine & _
"isnull(BairroCliente,'') as BairroCliente," & vbNewLine & _
"isnull(CidadeCliente,'') as CidadeCliente," & vbNewLine & _
"isnull(EstadoCliente,'') as EstadoCliente," & vbNewLine & _
"isnull(ObsCliente,'') as ObsCliente," & vbNewLine & _
"isnull(SituacaoCliente,'') as SituacaoCliente," & vbNewLine & _
"isnull(TipoPessoa,'') as TipoPessoa," & vbNewLine & _
"isnull(latitude,'') as latitude," & vbNewLine & _
"isnull(longitude,'') as longitude," & vbNewLine & _
"isnull(NomeConvenio,'') as NomeConvenio," & vbNewLine & _
"isnull(UsarConvenio,'') as UsarConvenio," & vbNewLine & _
"isnull(ListaPrecoDiferenciado,'') as ListaPrecoDiferenciado , " & vbNewLine & _
"isnull(ListaDePreco,'') as ListaDePreco," & vbNewLine & _
"isnull(ContatoComercial,'') as ContatoComercial," & vbNewLine & _
"isnull(EnderecoEntrega,'') as EnderecoEntrega," & vbNewLine & _
"isnull(NumeroEntrega,'') as NumeroEntrega," & vbNewLine & _
"isnull(BairroEntrega,'') as BairroEntrega," & vbNewLine & _
"isnull(CidadeEntrega,'') as CidadeEntrega," & vbNewLine & _
"isnull(EstadoEntrega,'') as EstadoEntrega," & vbNewLine & _
"isnull(ContatoEntrega,'') as ContatoEntrega," & vbNewLine & _
"isnull(TelefoneEntrega,'') as TelefoneEntrega," & vbNewLine & _
"isnull(CelularEntrega,'') as CelularEntrega," & vbNewLine & _
"isnull(EmailEntrega,'') as EmailEntrega," & vbNewLine & _
"isnull(CepEntrega,'') as CepEntrega," & vbNewLine & _
"isnull(ObsEntrega,'') as ObsEntrega," & vbNewLine & _
"isnull(latitudeEntrega,'') as latitudeEntrega," & vbNewLine & _
"isnull(longitudeEntrega,'') as longitudeEntrega," & vbNewLine & _
"isnull(EnderecoFinanceiro,'') as EnderecoFinanceiro," & vbNewLine & _
"isnull(NumeroFinanceiro,'') as NumeroFinanceiro," & vbNewLine & _
"isnull(BairroFinanceiro,'') as BairroFinanceiro," & vbNewLine & _
"isnull(CidadeFinanceiro,'') as CidadeFinanceiro," & vbNewLine & _
"isnull(EstadoFinanceiro,'') as EstadoFinanceiro," & vbNewLine & _
"isnull(ContatoFinanceiro,'') as ContatoFinanceiro," & vbNewLine & _
"isnull(TelefoneFinanceiro,'') as TelefoneFinanceiro," & vbNewLine & _
"isnull(CelularFinanceiro,'') as CelularFinanceiro," & vbNewLine & _
"isnull(EmailFinanceiro,'') as EmailFinanceiro," & vbNewLine & _
"isnull(CepFinanceiro,'') as CepFinanceiro," & vbNewLine & _
"isnull(ObsFinanceiro,'') as ObsFinanceiro," & vbNewLine & _
"isnull(latitudeFinanceiro,'') as latitudeFinanceiro," & vbNewLine & _
"isnull(longitudeFinanceiro,'') as longitudeFinanceiro," & vbNewLine & _
"situacaocliente," & vbNewLine & _
"isnull(CodigoVendedor,'') as CodigoVendedor," & vbNewLine & _
"isnull(NomeVendedor,'') as NomeVendedor," & vbNewLine & _
"isnull(ObsPagamento,'') as ObsPagamento," & vbNewLine & _
"isnull(CodigoAgencia,'') as CodigoAgencia," & vbNewLine & _
"isnull(NomeAgencia,'') as NomeAgencia," & vbNewLine & _
"isnull(CodigoTransp,'') as CodigoTransp," & vbNewLine & _
"isnull(NomeTransp,'') as NomeTransp" & vbNewLine & _
"FROM tblCliente (NOLOCK) " & vbNewLine & _
"   WHERE " & strWhereCodigo & ""

        ' con and Cmd are module-level fields, not locals. They are reassigned on each call, and
        ' the connection is disposed in Finally.
        con = New SqlClient.SqlConnection(strCon)
        Cmd = New SqlClient.SqlCommand(strSql, con)
        ' The same parameter serves every comparison in the WHERE clause, whichever branch built
        ' it.
        Cmd.Parameters.AddWithValue("@DescricaoBusca", DescricaoBusca)

        Try
            con.Open()
            Dim Reader As SqlClient.SqlDataReader
            Reader = Cmd.ExecuteReader
            If Reader.Read Then
                Dim TipoPessoa As String = Reader.Item("TipoPessoa").ToString
                ' "J" is compared case-sensitively, while "JURIDICA" is compared after ToUpper. So
                ' "Juridica" takes the company branch, but "j" falls through to the person branch.
                If TipoPessoa = "J" Or TipoPessoa.ToUpper = "JURIDICA" Then
                    Dim CnpjCliente As String = Reader.Item("CnpjCliente").ToString
                    ' Dots, commas, dashes and slashes are removed, but spaces are kept.
                    ' "11.222.333/0001-44" becomes "11222333000144".
                    Dim CpfCnpj_Limpo As String = CnpjCliente.Replace(".", "")
                    Dim CpfCnpj_Limpo1 As String = CpfCnpj_Limpo.Replace(",", "")
                    Dim CpfCnpj_Limpo2 As String = CpfCnpj_Limpo1.Replace("-", "")
                    Cpf_Cnpj = CpfCnpj_Limpo2.Replace("/", "")

                    Dim IECliente As String = Reader.Item("IECliente").ToString
                    ' The IE is stripped of the same characters plus spaces. An empty IE stays
                    ' empty.
                    IECliente = IECliente.Replace(".", "")
                    IECliente = IECliente.Replace(",", "")
                    IECliente = IECliente.Replace("-", "")
                    IECliente = IECliente.Replace("/", "")
                    IECliente = IECliente.Replace(" ", "")
                    IE_Cliente = IECliente
                Else
                    ' Any other TipoPessoa, empty included, uses the CPF as the document and puts
                    ' the RG into IE_Cliente.
                    Dim CpfCliente As String = Reader.Item("CpfCliente").ToString
                    Dim CpfCnpj_Limpo As String = CpfCliente.Replace(".", "")
                    Dim CpfCnpj_Limpo1 As String = CpfCnpj_Limpo.Replace(",", "")
                    Dim CpfCnpj_Limpo2 As String = CpfCnpj_Limpo1.Replace("-", "")
                    Cpf_Cnpj = CpfCnpj_Limpo2.Replace("/", "")

                    Dim RgCliente As String = Reader.Item("RgCliente").ToString
                    RgCliente = RgCliente.Replace(".", "")
                    RgCliente = RgCliente.Replace(",", "")
                    RgCliente = RgCliente.Replace("-", "")
                    RgCliente = RgCliente.Replace("/", "")
                    RgCliente = RgCliente.Replace(" ", "")
                    IE_Cliente = RgCliente
                End If

                ' Codigto_Cliente comes from the sale's CodCliente set in BuscarCupomVenda, not
                ' from the cod column of the matched row.
                Codigto_Cliente = txtCodigoCliente
                ' The name and address come from the matched row, while Codigto_Cliente comes from
                ' the sale.
                Nome_Cliente = Reader.Item("NomeCliente").ToString

                Rua = Reader.Item("EnderecoCliente").ToString
                numero = Reader.Item("NumeroCliente").ToString
                Cidade = Reader.Item("CidadeCliente").ToString
                Cep = Reader.Item("CepCliente").ToString
                Estado = Reader.Item("EstadoCliente").ToString
                Bairro = Reader.Item("BairroCliente").ToString
                ' An empty neighbourhood is replaced with the literal text "Bairro", so that field
                ' is never passed on empty.
                If Bairro = "" Then
                    Bairro = "Bairro"
                End If
                ' Complamento takes the customer's observation column. SqlDataReader falls back to
                ' a case-insensitive name match, so "obscliente" finds ObsCliente.
                Complamento = Reader.Item("obscliente").ToString

                Dim celular As String = Reader.Item("CelularCliente")
                fone = Reader.Item("TelefoneCliente").ToString
                ' The phone falls back in order: first TelefoneCliente, then CelularCliente, and
                ' when both are empty a fixed digit string.
                If fone = "" Then
                    fone = celular
                    If fone = "" Then
                        fone = "9999999999"
                    End If
                End If
                Return True
            End If

        Catch ex As Exception
            ' Any SQL or conversion error returns False, leaving the customer fields partly
            ' updated if some were already assigned.
            Return False
        Finally
            ' Disposing the connection also closes the reader opened on it.
            con.Dispose()
        End Try
        ' Reached when no customer matched, leaving every customer field unchanged.
        Return False
    End Function
#End Region

End Module
