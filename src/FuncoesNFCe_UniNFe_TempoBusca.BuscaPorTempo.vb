' Scans the SQL Server database for fiscal documents waiting to be issued and hands each one found
' to the UniNFe routines. The emission types in the TipoEmissa setting choose the work. NFCe runs
' up to four searches for pending sales, and NFe runs four for NF-e sending, cancellation,
' correction letters and number voiding. Most searches are batches that return at most one row, so
' a backlog is worked through only over repeated calls. Progress and failure are reported only
' through the shared Status_FuncaoNFCe, and ExeculcaoWhileTempo flags a pass in progress. Per-row
' values such as CodigoVenda, NumeroNFCe and serie_nfe are written to shared variables before each
' UniNFe call.
Imports System.Data.SqlClient

Module FuncoesNFCe_UniNFe_TempoBusca
    ''' <summary>
    ''' Returns True on every path, including failures, because every exception is caught inside.
    ''' With no As clause the return type is Object. The outcome of a pass can only be read from
    ''' Status_FuncaoNFCe.
    ''' </summary>
    Function BuscarNFCe_A_Emitir_PorTempo()
        Try
            ' Set before any work and cleared in the Finally at the end, so it holds "s" exactly
            ' while a pass runs, even when the pass throws.
            ExeculcaoWhileTempo = "s"
            Try
                ' Counts NFC-e rows that reached the end of their per-row Try. Only the NFCe
                ' blocks increment it, so a pass that processed only NF-e documents still counts
                ' as idle at the end.
                Dim Cont_Cupom As Integer = 0
                ' Read once per pass. The NFCe and NFe sections run in the order the types are
                ' listed in this setting.
                Dim TipoEmissao As String = My.Settings.TipoEmissa
                ' Splits the setting on "/". For example, "NFCe / NFe" gives "NFCe " and " NFe",
                ' and the space removal below turns these into the two Case labels. A Nothing
                ' setting throws here and ends the pass with Falha.
                Dim A() As String = TipoEmissao.Split("/"c)
                Dim i As Integer = 0
                For Each Item As String In A
                    ' Removes every space, not only leading and trailing ones. Matching is
                    ' case-sensitive, and any entry that is not exactly one of the two labels,
                    ' including an empty setting, selects no work.
                    Dim TipoEmissao_Exp As String = Item.Replace("/", "").Replace(" ", "")
                    Select Case TipoEmissao_Exp
                        Case "NFCe"

                            Dim solicitacao_BuscarSAT As String = My.Settings.Sat_Busca_Automatica
                            ' Only the literal "Sim" enables this first NFC-e search. Any other
                            ' value, including "sim", goes straight on to the SituacaoAplicativo
                            ' blocks below.
                            If solicitacao_BuscarSAT = "Sim" Then

                                ' Number of days the search looks back; an empty setting keeps the
                                ' default of 2. A non-numeric value fails the implicit
                                ' String-to-Integer conversion, and the outer Catch ends the whole
                                ' pass with Falha.
                                Dim Tempo_Em_Dias_Pesquisa As Integer = 2
                                If My.Settings.Sat_Dias_Pesquisas = "" Then
                                    Tempo_Em_Dias_Pesquisa = 2
                                Else
                                    Tempo_Em_Dias_Pesquisa = My.Settings.Sat_Dias_Pesquisas
                                End If

                                ' Minimum age of a pending sale before it is picked up. With the
                                ' default of 30, a sale updated 10 minutes ago is left for a later
                                ' pass.
                                Dim Tempo_Em_Minutos_Pesquisa As Integer = 30
                                If My.Settings.Sat_MinutosPesquisa = "" Then
                                    Tempo_Em_Minutos_Pesquisa = 30
                                Else
                                    Tempo_Em_Minutos_Pesquisa = My.Settings.Sat_MinutosPesquisa
                                End If

                                ' Counts first and selects only when the count is positive,
                                ' returning the most recently updated match. A sale matches when
                                ' its Situacao is Aguardando and it joins through coupon, cash
                                ' opening and cash register. It must also fall inside the time
                                ' window, have no tblXML_NFCe row yet, and have at least one
                                ' payment type outside the four listed names. Example run at 14:00
                                ' with the defaults: the lower bound is midnight two days back,
                                ' because the date carries no time part, and the upper bound is
                                ' 13:30 today.
                                Dim Sql_Update = "" & _
                                        vbCrLf + vbCrLf + "declare @Qtd as int = (select count(*) from tblgeradoxmlvenda  (NOLOCK) a, tblCupomVenda  (NOLOCK) b, tblAberturaCaixa  (NOLOCK) c, tblCadastroCaixa (NOLOCK)  d" & _
                                        vbCrLf + "where a.Situacao='Aguardando' and b.CodigoVenda=a.CodigoVenda and" & _
                                        vbCrLf + "b.NumeroAberturaCaixa=c.NumeroCaixa and c.NumeroPcTerminal = d.NumeroPcTerminal and" & _
                                        vbCrLf + "a.DataHoraAtualizacao >= '" & Now.AddDays(-Tempo_Em_Dias_Pesquisa).ToString("yyyy-MM-dd") & "' and" & _
                                        vbCrLf + "a.DataHoraAtualizacao <= '" & Now.AddMinutes(-Tempo_Em_Minutos_Pesquisa).ToString("yyyy-MM-dd HH:mm:ss") & "'" & _
                                        vbCrLf + "and (select count(*) from tblXML_NFCe (NOLOCK) f where f.CodigoVenda = b.CodigoVenda ) = 0" & _
                                        vbCrLf + "and (select count(*) from tblRegitroTipoRecebimento (NOLOCK) g " & _
                                        vbCrLf + "where g.CodigoVenda = b.CodigoVenda and " & _
                                        vbCrLf + "not g.NomeTipoRecebimento in ('Dinheiro', 'Crediario', 'Ifood', 'Funcionario')) > 0)" & _
                                        vbCrLf + vbCrLf + "if @Qtd > 0" & _
                                        vbCrLf + "select top 1 d.NumCadCaixa ,a.CodigoVenda,a. ValorTotal,a.xmlGerado, a.Cpf_Cnpj,a.Sat, a.DataHoraAtualizacao" & _
                                        vbCrLf + "from tblgeradoxmlvenda  (NOLOCK) a, tblCupomVenda  (NOLOCK) b, tblAberturaCaixa  (NOLOCK) c, tblCadastroCaixa (NOLOCK)  d" & _
                                        vbCrLf + "where a.Situacao='Aguardando' and b.CodigoVenda=a.CodigoVenda and" & _
                                        vbCrLf + "b.NumeroAberturaCaixa=c.NumeroCaixa and c.NumeroPcTerminal = d.NumeroPcTerminal and" & _
                                        vbCrLf + "a.DataHoraAtualizacao >= '" & Now.AddDays(-Tempo_Em_Dias_Pesquisa).ToString("yyyy-MM-dd") & "' and" & _
                                        vbCrLf + "a.DataHoraAtualizacao <= '" & Now.AddMinutes(-Tempo_Em_Minutos_Pesquisa).ToString("yyyy-MM-dd HH:mm:ss") & "'" & _
                                        vbCrLf + "and (select count(*) from tblXML_NFCe (NOLOCK) f where f.CodigoVenda = b.CodigoVenda ) = 0" & _
                                        vbCrLf + "and (select count(*) from tblRegitroTipoRecebimento (NOLOCK) g " & _
                                        vbCrLf + "where g.CodigoVenda = b.CodigoVenda and " & _
                                        vbCrLf + "not g.NomeTipoRecebimento in ('Dinheiro', 'Crediario', 'Ifood', 'Funcionario')) > 0" & _
                                        vbCrLf + "order by a.DataHoraAtualizacao desc" & vbCrLf
                                Dim Sql As String = Sql_Update
                                ' A new connection is made for each block and held open only
                                ' around Fill, then closed in Finally. No connection stays open
                                ' while the UniNFe calls below run.
                                Dim ConexaoUpdate As New SqlClient.SqlConnection("server = " & My.Settings.Sat_Local_Servidor & _
                                                 ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & _
                                                                                 My.Settings.Sat_Senha_Banco & "")
                                Dim Query As New SqlClient.SqlCommand(Sql)
                                ' Busca marks the query phase. It becomes Falha if the query
                                ' throws, and then Gerar and Emitir as the row moves on.
                                Status_FuncaoNFCe = "Busca"
                                Query.Connection = ConexaoUpdate
                                ' CommandTimeout is in seconds, so 6000 lets the batch run up to
                                ' 100 minutes before SqlClient raises a timeout.
                                Query.CommandTimeout = 6000
                                Dim Tabela As New DataSet
                                Dim da As New SqlClient.SqlDataAdapter
                                Try
                                    ConexaoUpdate.Open()
                                    da.SelectCommand = Query
                                    ' When @Qtd is 0 the batch returns no result set, so no table
                                    ' named tblgeradoxmlvenda is added to the DataSet. The Rows
                                    ' access below then throws, and the empty Catch around the
                                    ' loop absorbs it, which is how an empty search ends quietly.
                                    da.Fill(Tabela, "tblgeradoxmlvenda")

                                Catch ex As Exception
                                    ' A failed query also leaves the DataSet without the table, so
                                    ' the loop is skipped as for an empty search. The next block
                                    ' then replaces this status with Busca or Parado.
                                    Status_FuncaoNFCe = "Falha"
                                Finally
                                    ConexaoUpdate.Close()

                                End Try

                                Try


                                    ' With the TOP 1 batch this runs at most once.
                                    For i2 = 0 To Tabela.Tables("tblgeradoxmlvenda").Rows.Count - 1
                                        Try


                                            ' Called for each row before CodigoVenda is assigned.
                                            ' The sale code is written to a shared variable rather
                                            ' than passed, and it is set before VerificarUniNFe
                                            ' and GerarNFCE run for that row.
                                            Limpartela()
                                            ' A DBNull in this column makes the assignment throw.
                                            ' The per-row Catch sets Falha, and the loop continues
                                            ' with the next row without counting this one.
                                            CodigoVenda = Tabela.Tables("tblgeradoxmlvenda").Rows(i2)("CodigoVenda")
                                            ' Nothing is generated unless VerificarUniNFe returns
                                            ' True. The row is still counted in Cont_Cupom either
                                            ' way, provided nothing threw.
                                            If VerificarUniNFe() Then

                                                Status_FuncaoNFCe = "Gerar"
                                                ' GerarNFCE gets an empty key here, whereas the two
                                                ' blocks below pass the key read from tblXML_NFCe.
                                                ' EnviarNFCe runs only when generation reports True.
                                                If GerarNFCE("") Then

                                                    Status_FuncaoNFCe = "Emitir"
                                                    EnviarNFCe()

                                                End If

                                            End If
                                            ' Reached only when this row raised no exception, so a
                                            ' row that ended in Falha does not count toward
                                            ' keeping the pass busy.
                                            Cont_Cupom = Cont_Cupom + 1
                                        Catch ex As Exception
                                            Status_FuncaoNFCe = "Falha"
                                        End Try
                                    Next
                                Catch ex As Exception

                                End Try
                            End If




                            ' Runs whatever Sat_Busca_Automatica says. Only SituacaoAplicativo
                            ' being exactly "Iniciado" enables this search for Aguardando sales
                            ' marked sat 'Sim'.
                            Select Case SituacaoAplicativo
                                Case "Iniciado"
                                    'Aqui busca os cupons que ainda não foram gerado previamente a venda do Rei.
                                    'Para não deixar pendente no sistema os cupons que estão aguardando geração.

                                    Dim Tempo_Em_Dias_Pesquisa As Integer = 2
                                    ' Same day-window rule as the first block: 2 when the setting
                                    ' is empty, and a non-numeric value ends the whole pass.
                                    If My.Settings.Sat_Dias_Pesquisas = "" Then
                                        Tempo_Em_Dias_Pesquisa = 2
                                    Else
                                        Tempo_Em_Dias_Pesquisa = My.Settings.Sat_Dias_Pesquisas
                                    End If

                                    Dim Tempo_Em_Minutos_Pesquisa As Integer = 30
                                    If My.Settings.Sat_MinutosPesquisa = "" Then
                                        Tempo_Em_Minutos_Pesquisa = 30
                                    Else
                                        Tempo_Em_Minutos_Pesquisa = My.Settings.Sat_MinutosPesquisa
                                    End If

                                    ' Differs from the first query in three ways. There is no
                                    ' minimum-age upper bound, so a sale is eligible as soon as it
                                    ' is written. The payment-type test is replaced by a
                                    ' tblGeradoXmlVenda row with sat 'Sim'. It also returns
                                    ' QtdEmetida, the count of tblXML_NFCe rows for the sale, and
                                    ' chaveAcesso, the first key found or '' through isnull.
                                    Dim Sql_Update = "" & _
                               vbCrLf + "declare @Qtd as int = (select count(*) from tblgeradoxmlvenda  (NOLOCK) a, tblCupomVenda  (NOLOCK) b, tblAberturaCaixa  (NOLOCK) c, tblCadastroCaixa (NOLOCK)  d" & _
                               vbCrLf + "where " & _
                               vbCrLf + "(a.Situacao='Aguardando' and b.CodigoVenda=a.CodigoVenda and" & _
                               vbCrLf + "b.NumeroAberturaCaixa=c.NumeroCaixa and c.NumeroPcTerminal = d.NumeroPcTerminal and" & _
                               vbCrLf + "a.DataHoraAtualizacao >= '" & Now.AddDays(-Tempo_Em_Dias_Pesquisa).ToString("yyyy-MM-dd") & "' and" & _
                               vbCrLf + "(select count(*) from tblXML_NFCe (NOLOCK) f where f.CodigoVenda = b.CodigoVenda ) = 0 and" & _
                               vbCrLf + "(select count(*) from tblGeradoXmlVenda h (NOLOCK) where h.CodigoVenda = a.CodigoVenda and sat in ('Sim')) > 0))" & _
                               vbCrLf + vbCrLf + "if @Qtd > 0" & _
                               vbCrLf + "select top 1 d.NumCadCaixa ,a.CodigoVenda,a. ValorTotal,a.xmlGerado, a.Cpf_Cnpj,a.Sat, a.DataHoraAtualizacao," & _
                               vbCrLf + "(select count(*) from tblXML_NFCe (NOLOCK) f where f.CodigoVenda = b.CodigoVenda) as QtdEmetida," & _
                               vbCrLf + "isnull((select top 1 chaveAcesso from tblXML_NFCe (NOLOCK) f where f.CodigoVenda = b.CodigoVenda),'') as chaveAcesso" & _
                               vbCrLf + "from tblgeradoxmlvenda  (NOLOCK) a, tblCupomVenda  (NOLOCK) b, tblAberturaCaixa  (NOLOCK) c, tblCadastroCaixa (NOLOCK)  d" & _
                               vbCrLf + "where " & _
                               vbCrLf + "(a.Situacao='Aguardando' and b.CodigoVenda=a.CodigoVenda and" & _
                               vbCrLf + "b.NumeroAberturaCaixa=c.NumeroCaixa and c.NumeroPcTerminal = d.NumeroPcTerminal and" & _
                               vbCrLf + "a.DataHoraAtualizacao >= '" & Now.AddDays(-Tempo_Em_Dias_Pesquisa).ToString("yyyy-MM-dd") & "' and" & _
                               vbCrLf + "(select count(*) from tblXML_NFCe (NOLOCK) f where f.CodigoVenda = b.CodigoVenda ) = 0 and" & _
                               vbCrLf + "(select count(*) from tblGeradoXmlVenda h (NOLOCK) where h.CodigoVenda = a.CodigoVenda and sat in ('Sim')) > 0)" & _
                               vbCrLf + "order by a.DataHoraAtualizacao desc" & vbCrLf + vbCrLf

                                    Dim Sql As String = Sql_Update
                                    Dim ConexaoUpdate As New SqlClient.SqlConnection("server = " & My.Settings.Sat_Local_Servidor & _
                                                     ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & _
                                                                                     My.Settings.Sat_Senha_Banco & "")
                                    Dim Query As New SqlClient.SqlCommand(Sql)
                                    Status_FuncaoNFCe = "Busca"
                                    Query.Connection = ConexaoUpdate
                                    Query.CommandTimeout = 6000
                                    Dim Tabela As New DataSet
                                    Dim da As New SqlClient.SqlDataAdapter
                                    Try
                                        ConexaoUpdate.Open()
                                        da.SelectCommand = Query
                                        da.Fill(Tabela, "tblgeradoxmlvenda")

                                    Catch ex As Exception
                                        Status_FuncaoNFCe = "Falha"
                                    Finally
                                        ConexaoUpdate.Close()
                                    End Try

                                    Dim Item_ As New ListViewItem

                                    Try

                                        For i2 = 0 To Tabela.Tables("tblgeradoxmlvenda").Rows.Count - 1
                                            Try

                                                Limpartela()
                                                CodigoVenda = Tabela.Tables("tblgeradoxmlvenda").Rows(i2)("CodigoVenda")
                                                ' Converted implicitly to Integer. The column comes
                                                ' from count(*), so it is never DBNull.
                                                Dim QtdEmetida As Integer = Tabela.Tables("tblgeradoxmlvenda").Rows(i2)("QtdEmetida")
                                                ' The isnull in the query turns a missing key into
                                                ' '', so this String read does not meet DBNull for
                                                ' that case.
                                                Dim chaveAcesso As String = Tabela.Tables("tblgeradoxmlvenda").Rows(i2)("chaveAcesso")
                                                If VerificarUniNFe() Then

                                                    Status_FuncaoNFCe = "Gerar"
                                                    'Aqui vamos consultar para verificar se o cupom já existe na UniNFE, para que somente não gere novamente, 
                                                    'evitando duplicidade na UniNFE. E assim não emitindo a nota 2 vexes por erro.
                                                    If QtdEmetida > 0 Then
                                                        ' UniNFe is queried only when a tblXML_NFCe record
                                                        ' already exists. A True answer skips generation and
                                                        ' sending, and the row goes straight to
                                                        ' MudarStatusEmissao.
                                                        Dim Emitida As Boolean = ConsultarNumeroNFCe(CodigoVenda)
                                                        If Emitida = True Then

                                                        Else
                                                            ' Passes the key already stored for the sale to
                                                            ' GerarNFCE. EnviarNFCe follows only when generation
                                                            ' reports True.
                                                            Dim Gerar As Boolean = GerarNFCE(chaveAcesso)
                                                            If Gerar = True Then
                                                                Status_FuncaoNFCe = "Emitir"
                                                                EnviarNFCe()
                                                            End If

                                                        End If
                                                    Else
                                                        Dim Gerar As Boolean = GerarNFCE(chaveAcesso)
                                                        If Gerar = True Then
                                                            Status_FuncaoNFCe = "Emitir"
                                                            EnviarNFCe()

                                                        End If

                                                    End If
                                                    ' Runs for every verified row whose branch above
                                                    ' finished without throwing: found already emitted,
                                                    ' generated and sent, or not generated. The stored
                                                    ' status is therefore updated even when nothing new
                                                    ' went out.
                                                    MudarStatusEmissao(CodigoVenda)
                                                End If
                                                Cont_Cupom = Cont_Cupom + 1
                                            Catch ex As Exception
                                                Status_FuncaoNFCe = "Falha"
                                            End Try

                                        Next
                                    Catch ex As Exception

                                    End Try

                                Case Else
                                    ' Any other application state, including an empty one, reports
                                    ' Parado and does no database work for this block.
                                    Status_FuncaoNFCe = "Parado"

                            End Select

                            Select Case SituacaoAplicativo

                                ' Same flow as the previous block, but for sales marked sat 'Rei'.
                                ' There is no date window, so an Aguardando sale of that kind is
                                ' retried on every pass, whatever its age.
                                Case "Iniciado"
                                    'Aqui busca os cupons que ainda não foram gerado previamente a venda do Rei.
                                    'Para não deixar pendente no sistema os cupons que estão aguardando geração.

                                    Dim Tempo_Em_Dias_Pesquisa As Integer = 2
                                    If My.Settings.Sat_Dias_Pesquisas = "" Then
                                        Tempo_Em_Dias_Pesquisa = 2
                                    Else
                                        Tempo_Em_Dias_Pesquisa = My.Settings.Sat_Dias_Pesquisas
                                    End If

                                    Dim Tempo_Em_Minutos_Pesquisa As Integer = 30
                                    If My.Settings.Sat_MinutosPesquisa = "" Then
                                        Tempo_Em_Minutos_Pesquisa = 30
                                    Else
                                        Tempo_Em_Minutos_Pesquisa = My.Settings.Sat_MinutosPesquisa
                                    End If

                                    ' Excludes a sale only when it already has an NFC-e record in
                                    ' Autorizado or Inutilizado. A record in any other situation
                                    ' keeps the sale eligible and makes QtdEmetida positive. For
                                    ' example, one tblXML_NFCe row in another situation gives
                                    ' QtdEmetida 1 plus that row's chaveAcesso, and sends the row
                                    ' through the ConsultarNumeroNFCe check below.
                                    Dim Sql_Update = "" & _
                               vbCrLf + "declare @Qtd as int = (select count(*) from tblgeradoxmlvenda  (NOLOCK) a, tblCupomVenda  (NOLOCK) b, tblAberturaCaixa  (NOLOCK) c, tblCadastroCaixa (NOLOCK)  d" & _
                               vbCrLf + "where " & _
                               vbCrLf + "(b.CodigoVenda=a.CodigoVenda and  a.Situacao='Aguardando' and " & _
                               vbCrLf + "b.NumeroAberturaCaixa=c.NumeroCaixa and c.NumeroPcTerminal = d.NumeroPcTerminal and" & _
                               vbCrLf + "(select count(*) from tblXML_NFCe (NOLOCK) f where f.CodigoVenda = b.CodigoVenda and " & _
                               vbCrLf + "situacao in ('Autorizado','Inutilizado')) = 0 and" & _
                               vbCrLf + "(select count(*) from tblGeradoXmlVenda h (NOLOCK) where h.CodigoVenda = a.CodigoVenda and sat in ('Rei')) > 0))" & _
                               vbCrLf + vbCrLf + "if @Qtd > 0" & _
                               vbCrLf + "select top 1 d.NumCadCaixa ,a.CodigoVenda,a. ValorTotal,a.xmlGerado, a.Cpf_Cnpj,a.Sat, a.DataHoraAtualizacao," & _
                               vbCrLf + "(select count(*) from tblXML_NFCe (NOLOCK) f where f.CodigoVenda = b.CodigoVenda) as QtdEmetida," & _
                               vbCrLf + "isnull((select top 1 chaveAcesso from tblXML_NFCe (NOLOCK) f where f.CodigoVenda = b.CodigoVenda),'') as chaveAcesso" & _
                               vbCrLf + "from tblgeradoxmlvenda  (NOLOCK) a, tblCupomVenda  (NOLOCK) b, tblAberturaCaixa  (NOLOCK) c, tblCadastroCaixa (NOLOCK)  d" & _
                               vbCrLf + "where " & _
                               vbCrLf + "(b.CodigoVenda=a.CodigoVenda and  a.Situacao='Aguardando' and " & _
                               vbCrLf + "b.NumeroAberturaCaixa=c.NumeroCaixa and c.NumeroPcTerminal = d.NumeroPcTerminal and" & _
                               vbCrLf + "(select count(*) from tblXML_NFCe (NOLOCK) f where f.CodigoVenda = b.CodigoVenda and " & _
                               vbCrLf + "situacao in ('Autorizado','Inutilizado')) = 0 and" & _
                               vbCrLf + "(select count(*) from tblGeradoXmlVenda h (NOLOCK) where h.CodigoVenda = a.CodigoVenda and sat in ('Rei')) > 0)" & _
                               vbCrLf + "order by a.DataHoraAtualizacao desc" & vbCrLf + vbCrLf

                                    Dim Sql As String = Sql_Update
                                    Dim ConexaoUpdate As New SqlClient.SqlConnection("server = " & My.Settings.Sat_Local_Servidor & _
                                                     ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & _
                                                                                     My.Settings.Sat_Senha_Banco & "")
                                    Dim Query As New SqlClient.SqlCommand(Sql)
                                    Status_FuncaoNFCe = "Busca"
                                    Query.Connection = ConexaoUpdate
                                    Query.CommandTimeout = 6000
                                    Dim Tabela As New DataSet
                                    Dim da As New SqlClient.SqlDataAdapter
                                    Try
                                        ConexaoUpdate.Open()
                                        da.SelectCommand = Query
                                        da.Fill(Tabela, "tblgeradoxmlvenda")

                                    Catch ex As Exception
                                        Status_FuncaoNFCe = "Falha"
                                    Finally
                                        ConexaoUpdate.Close()
                                    End Try

                                    Dim Item_ As New ListViewItem

                                    Try

                                        For i2 = 0 To Tabela.Tables("tblgeradoxmlvenda").Rows.Count - 1
                                            Try

                                                Limpartela()
                                                CodigoVenda = Tabela.Tables("tblgeradoxmlvenda").Rows(i2)("CodigoVenda")
                                                ' QtdEmetida counts every tblXML_NFCe row for the
                                                ' sale, whatever its situation, while the filter
                                                ' excludes only Autorizado and Inutilizado. A
                                                ' positive value here therefore means a record in
                                                ' some other situation exists.
                                                Dim QtdEmetida As Integer = Tabela.Tables("tblgeradoxmlvenda").Rows(i2)("QtdEmetida")
                                                Dim chaveAcesso As String = Tabela.Tables("tblgeradoxmlvenda").Rows(i2)("chaveAcesso")
                                                If VerificarUniNFe() Then

                                                    Status_FuncaoNFCe = "Gerar"
                                                    'Aqui vamos consultar para verificar se o cupom já existe na UniNFE, para que somente não gere novamente, 
                                                    'evitando duplicidade na UniNFE. E assim não emitindo a nota 2 vexes por erro.
                                                    If QtdEmetida > 0 Then
                                                        ' True means UniNFe already has the note, so the row
                                                        ' is neither regenerated nor resent. False
                                                        ' regenerates it with the stored key and then sends
                                                        ' it.
                                                        Dim Emitida As Boolean = ConsultarNumeroNFCe(CodigoVenda)
                                                        If Emitida = True Then

                                                        Else
                                                            Dim Gerar As Boolean = GerarNFCE(chaveAcesso)
                                                            If Gerar = True Then
                                                                Status_FuncaoNFCe = "Emitir"
                                                                EnviarNFCe()
                                                            End If

                                                        End If
                                                    Else
                                                        Dim Gerar As Boolean = GerarNFCE(chaveAcesso)
                                                        If Gerar = True Then
                                                            Status_FuncaoNFCe = "Emitir"
                                                            EnviarNFCe()

                                                        End If

                                                    End If
                                                    ' Called for every verified row that finished its
                                                    ' branch without throwing, the same as in the
                                                    ' previous block.
                                                    MudarStatusEmissao(CodigoVenda)
                                                End If
                                                Cont_Cupom = Cont_Cupom + 1
                                            Catch ex As Exception
                                                Status_FuncaoNFCe = "Falha"
                                            End Try

                                        Next
                                    Catch ex As Exception

                                    End Try

                                Case Else
                                    Status_FuncaoNFCe = "Parado"

                            End Select

                            Dim solicitacao_BuscarCrediario As String = "Nao"
                            If solicitacao_BuscarCrediario = "Sim" Then

                                ' Groups Aguardando rows with sat 'Cred' and ContadorEnvio '0' by
                                ' IdUnica. STUFF over FOR XML PATH('') joins each group's sale
                                ' codes into one comma list and removes the leading comma. For
                                ' example, codes 101, 102 and 103 under one IdUnica give
                                ' CodigoVenda_ = "101,102,103".
                                Dim Sql_Update = "" & _
                               vbCrLf + "SELECT T1.IdUnica, " & _
                               vbCrLf + "       STUFF(" & _
                               vbCrLf + "              (" & _
                               vbCrLf + "                SELECT ',' + convert(nvarchar, T2.CodigoVenda)" & _
                               vbCrLf + "                FROM tblGeradoXmlVenda T2 (NOLOCK)" & _
                               vbCrLf + "                WHERE sat = 'Cred' and ContadorEnvio = '0' and t2.IdUnica = t1.IdUnica and T2.Situacao in ('Aguardando')" & _
                               vbCrLf + "                FOR XML PATH('')" & _
                               vbCrLf + "              ), 1, 1, ''" & _
                               vbCrLf + "            ) CodigoVenda_" & _
                               vbCrLf + "FROM tblGeradoXmlVenda T1 (NOLOCK) where sat = 'Cred' and ContadorEnvio = '0' and Situacao in ('Aguardando')" & _
                               vbCrLf + "GROUP BY T1.IdUnica;" & _
                               vbCrLf + vbCrLf

                                Dim Sql As String = Sql_Update
                                Dim ConexaoUpdate As New SqlClient.SqlConnection("server = " & My.Settings.Sat_Local_Servidor & _
                                                 ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & _
                                                                                 My.Settings.Sat_Senha_Banco & "")
                                Dim Query As New SqlClient.SqlCommand(Sql)
                                Status_FuncaoNFCe = "Busca"
                                Query.Connection = ConexaoUpdate
                                Query.CommandTimeout = 6000
                                Dim Tabela As New DataSet
                                Dim da As New SqlClient.SqlDataAdapter
                                Try
                                    ConexaoUpdate.Open()
                                    da.SelectCommand = Query
                                    da.Fill(Tabela, "tblgeradoxmlvenda")

                                Catch ex As Exception
                                    Status_FuncaoNFCe = "Falha"
                                Finally
                                    ConexaoUpdate.Close()
                                End Try

                                Dim Item_ As New ListViewItem

                                Try
                                    ' There is no TOP in this query, so every IdUnica group
                                    ' returned is handled in this pass.
                                    For i2 = 0 To Tabela.Tables("tblgeradoxmlvenda").Rows.Count - 1
                                        Try

                                            Limpartela()
                                            ' CodigoVenda_ holds the whole group's joined list,
                                            ' not a single sale code.
                                            CodigoVenda = Tabela.Tables("tblgeradoxmlvenda").Rows(i2)("CodigoVenda_")

                                            ' Turns "101,102,103" into "101','102','103", which
                                            ' reads '101','102','103' once enclosed in single
                                            ' quotes.
                                            CodigoVenda = CodigoVenda.Replace(",", "','")
                                            If VerificarUniNFe() Then
                                                Status_FuncaoNFCe = "Gerar"

                                                ' Checked before generating, so a group UniNFe
                                                ' already reports is not generated again.
                                                ' MudarStatusCrediario still runs for it.
                                                Dim Retorno_NumeroNFCe As Boolean = ConsultarNumeroNFCe(CodigoVenda)


                                                If Retorno_NumeroNFCe = True Then
                                                Else
                                                    ' Called with an empty key, while the group's quoted
                                                    ' code list is held in the shared CodigoVenda.
                                                    Dim RetornoGerarNFCe As Boolean = GerarNFCE("")
                                                    If RetornoGerarNFCe = True Then
                                                        Status_FuncaoNFCe = "Emitir"
                                                        'Aqui pode ser que tenha um erro ao Gerar o cupom novo
                                                        EnviarNFCe()

                                                    End If
                                                End If

                                                ' Receives the same quoted list that was given to
                                                ' ConsultarNumeroNFCe.
                                                MudarStatusCrediario(CodigoVenda)
                                            End If
                                            Cont_Cupom = Cont_Cupom + 1
                                        Catch ex As Exception
                                            Status_FuncaoNFCe = "Falha"
                                        End Try
                                    Next
                                Catch ex As Exception

                                End Try


                            ElseIf SituacaoAplicativo <> "Iniciado" Then
                                ' As in the blocks above, Parado only while the application is
                                ' not Iniciado, so the outcome of this pass's NFCe work stays.
                                Status_FuncaoNFCe = "Parado"
                            End If

                        ' NF-e work depends neither on SituacaoAplicativo nor on
                        ' Sat_Busca_Automatica. All four of its blocks run on each pass whenever
                        ' "NFe" is listed in TipoEmissa.
                        Case "NFe"

                            Dim solicitacao_BuscarSAT As String = "Sim"

                            If solicitacao_BuscarSAT = "Sim" Then

                                ' Counts tblNFe rows whose Sistuacao_nfe is Enviado and selects
                                ' one only when the count is positive. With no ORDER BY, SQL
                                ' Server does not fix which row TOP 1 returns.
                                Dim Sql_Update = "" & _
                    vbCrLf + "declare @Qtd as int = (select count(*) from dbo.tblNFe  where Sistuacao_nfe in ('Enviado'))" & vbCrLf & _
                    vbCrLf + "if @Qtd > 0" & _
                    vbCrLf + "SELECT top 1 chave_nfe, Xml_NFe_Envio, Sistuacao_nfe, serie_nfe, numero_nfe, DataHoraAtualizacao" & _
                    vbCrLf + "  FROM dbo.tblNFe  where Sistuacao_nfe in ('Enviado')" & vbCrLf + vbCrLf

                                Dim Sql As String = Sql_Update
                                Dim ConexaoUpdate As New SqlClient.SqlConnection("server = " & My.Settings.Sat_Local_Servidor & _
                                                 ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & _
                                                                                 My.Settings.Sat_Senha_Banco & "")
                                Dim Query As New SqlClient.SqlCommand(Sql)
                                Status_FuncaoNFCe = "Busca"
                                Query.Connection = ConexaoUpdate
                                Query.CommandTimeout = 6000
                                Dim Tabela As New DataSet
                                Dim da As New SqlClient.SqlDataAdapter
                                Try
                                    ConexaoUpdate.Open()
                                    da.SelectCommand = Query
                                    ' Filled under the table name tblNFe, which the loop below
                                    ' uses to find the rows. An empty result leaves no such table,
                                    ' and the empty Catch ends the block.
                                    da.Fill(Tabela, "tblNFe")

                                Catch ex As Exception
                                    Status_FuncaoNFCe = "Falha"
                                Finally
                                    ConexaoUpdate.Close()
                                End Try

                                Dim Item_ As New ListViewItem

                                Try
                                    For i2 = 0 To Tabela.Tables("tblNFe").Rows.Count - 1
                                        ' The NF-e loops have no per-row Try. A DBNull in any
                                        ' column read here throws, and the surrounding empty Catch
                                        ' ends the block without setting Falha and without
                                        ' counting toward Cont_Cupom.
                                        Dim Xml_NFe_Envio As String = Tabela.Tables("tblNFe").Rows(i2)("Xml_NFe_Envio")
                                        Dim Sistuacao_nfe As String = Tabela.Tables("tblNFe").Rows(i2)("Sistuacao_nfe")
                                        Dim chave_nfe As String = Tabela.Tables("tblNFe").Rows(i2)("chave_nfe")
                                        Dim serie_nfe_ As String = Tabela.Tables("tblNFe").Rows(i2)("serie_nfe")
                                        Dim numero_nfe_ As String = Tabela.Tables("tblNFe").Rows(i2)("numero_nfe")
                                        ' Converted to text in the current culture's date format
                                        ' before it is passed to EnviarNFe.
                                        Dim DataHoraAtualizacao_ As String = Tabela.Tables("tblNFe").Rows(i2)("DataHoraAtualizacao")

                                        If VerificarUniNFe() Then

                                            ' Set to Emitir straight after verification, since
                                            ' sending an NF-e has no Gerar stage here.
                                            Status_FuncaoNFCe = "Emitir"
                                            ' The shared nProt_NFe, CodigoRetorno and the NFC-e's
                                            ' CodigoVenda are cleared, and NumeroNFCe, serie_nfe and
                                            ' Chave_Acesso_NFCe are set from this row before the
                                            ' call, so nothing from a previous document is left in them.
                                            nProt_NFe = ""
                                            CodigoRetorno = ""
                                            CodigoVenda = ""
                                            NumeroNFCe = numero_nfe_
                                            serie_nfe = serie_nfe_
                                            Chave_Acesso_NFCe = chave_nfe
                                            ' Receives the stored XML, key and update time
                                            ' directly. Number, series and key were also placed in
                                            ' the shared variables just above.
                                            EnviarNFe(Xml_NFe_Envio, chave_nfe, DataHoraAtualizacao_)

                                        End If
                                    Next
                                Catch ex As Exception

                                End Try
                            End If




                            If solicitacao_BuscarSAT = "Sim" Then

                                ' Same count-then-select pattern, over tblNFe_Cancelamento rows
                                ' whose status_nfe is Cancelar, one row per pass.
                                Dim Sql_Update = "" & _
                    vbCrLf + vbCrLf + "declare @Qtd as int = (select count(*) from tblNFe_Cancelamento where status_nfe in ('Cancelar'))" & vbCrLf & _
                    vbCrLf + "if @Qtd > 0" & _
                    vbCrLf + "select top 1 serie_nfe, numero_nfe, chave_nfe, data_digitacao, status_nfe," & _
                    vbCrLf + "motivo_nfe, Sistuacao_nfe, Texto_NFe_Envio, Xml_Nfe_Retorno," & _
                    vbCrLf + "NomePc, DataHoraAtualizacao, Codigo_Empresa_Titular, IdUnica, Historico, " & _
                    vbCrLf + "NomeArquivo, NomeArquivoRetorno, NomeArquivoBackupAutorizado" & _
                    vbCrLf + vbTab + " from tblNFe_Cancelamento  where status_nfe in ('Cancelar')" & vbCrLf + vbCrLf

                                Dim Sql As String = Sql_Update
                                Dim ConexaoUpdate As New SqlClient.SqlConnection("server = " & My.Settings.Sat_Local_Servidor & _
                                                 ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & _
                                                                                 My.Settings.Sat_Senha_Banco & "")
                                Dim Query As New SqlClient.SqlCommand(Sql)
                                Status_FuncaoNFCe = "Busca"
                                Query.Connection = ConexaoUpdate
                                Query.CommandTimeout = 6000
                                Dim Tabela As New DataSet
                                Dim da As New SqlClient.SqlDataAdapter
                                Try
                                    ConexaoUpdate.Open()
                                    da.SelectCommand = Query
                                    da.Fill(Tabela, "tblNFe_Cancelamento")

                                Catch ex As Exception
                                    Status_FuncaoNFCe = "Falha"
                                Finally
                                    ConexaoUpdate.Close()
                                End Try

                                Dim Item_ As New ListViewItem

                                Try
                                    For i2 = 0 To Tabela.Tables("tblNFe_Cancelamento").Rows.Count - 1
                                        ' Each column must be non-null. Every String read throws
                                        ' on DBNull, and that ends this block through the empty
                                        ' Catch.
                                        Dim serie_nfe_ As String = Tabela.Tables("tblNFe_Cancelamento").Rows(i2)("serie_nfe")
                                        Dim numero_nfe_ As String = Tabela.Tables("tblNFe_Cancelamento").Rows(i2)("numero_nfe")
                                        Dim chave_nfe_ As String = Tabela.Tables("tblNFe_Cancelamento").Rows(i2)("chave_nfe")
                                        Dim data_digitacao_ As String = Tabela.Tables("tblNFe_Cancelamento").Rows(i2)("data_digitacao")
                                        Dim status_nfe_ As String = Tabela.Tables("tblNFe_Cancelamento").Rows(i2)("status_nfe")
                                        Dim motivo_nfe_ As String = Tabela.Tables("tblNFe_Cancelamento").Rows(i2)("motivo_nfe")
                                        Dim Sistuacao_nfe_ As String = Tabela.Tables("tblNFe_Cancelamento").Rows(i2)("Sistuacao_nfe")
                                        Dim Texto_NFe_Envio_ As String = Tabela.Tables("tblNFe_Cancelamento").Rows(i2)("Texto_NFe_Envio")
                                        Dim NomeArquivo_ As String = Tabela.Tables("tblNFe_Cancelamento").Rows(i2)("NomeArquivo")
                                        Dim NomeArquivoRetorno_ As String = Tabela.Tables("tblNFe_Cancelamento").Rows(i2)("NomeArquivoRetorno")
                                        Dim NomeArquivoBackupAutorizado_ As String = Tabela.Tables("tblNFe_Cancelamento").Rows(i2)("NomeArquivoBackupAutorizado")

                                        If VerificarUniNFe() Then

                                            Status_FuncaoNFCe = "Emitir"
                                            ' Only nProt_NFe is reset, and number, series and key
                                            ' are taken from this row. CodigoRetorno and
                                            ' CodigoVenda are not cleared here, unlike the sending
                                            ' block.
                                            nProt_NFe = ""
                                            NumeroNFCe = numero_nfe_
                                            serie_nfe = serie_nfe_
                                            Chave_Acesso_NFCe = chave_nfe_
                                            ' This loop writes nothing back to
                                            ' tblNFe_Cancelamento. The row leaves the Cancelar
                                            ' selection only through what CancelamentoNFe records.
                                            CancelamentoNFe(Texto_NFe_Envio_, NomeArquivo_, NomeArquivoRetorno_, NomeArquivoBackupAutorizado_, numero_nfe_, Sistuacao_nfe_)

                                        End If
                                    Next
                                Catch ex As Exception

                                End Try
                            End If




                            If solicitacao_BuscarSAT = "Sim" Then

                                ' Selects one tblNFe_CartaCorrecao row whose status_nfe is
                                ' Solicitado. The column list matches the cancellation query, so
                                ' the row-reading code has the same shape.
                                Dim Sql_Update = "" & _
                    vbCrLf + vbCrLf + "declare @Qtd as int = (select count(*) from tblNFe_CartaCorrecao where status_nfe in ('Solicitado'))" & vbCrLf & _
                    vbCrLf + "if @Qtd > 0" & _
                    vbCrLf + "select top 1 serie_nfe, numero_nfe, chave_nfe, data_digitacao, status_nfe," & _
                    vbCrLf + "motivo_nfe, Sistuacao_nfe, Texto_NFe_Envio, Xml_Nfe_Retorno," & _
                    vbCrLf + "NomePc, DataHoraAtualizacao, Codigo_Empresa_Titular, IdUnica, Historico, " & _
                    vbCrLf + "NomeArquivo, NomeArquivoRetorno, NomeArquivoBackupAutorizado" & _
                    vbCrLf + vbTab + " from tblNFe_CartaCorrecao  where status_nfe in ('Solicitado')" & vbCrLf + vbCrLf

                                Dim Sql As String = Sql_Update
                                Dim ConexaoUpdate As New SqlClient.SqlConnection("server = " & My.Settings.Sat_Local_Servidor & _
                                                 ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & _
                                                                                 My.Settings.Sat_Senha_Banco & "")
                                Dim Query As New SqlClient.SqlCommand(Sql)
                                Status_FuncaoNFCe = "Busca"
                                Query.Connection = ConexaoUpdate
                                Query.CommandTimeout = 6000
                                Dim Tabela As New DataSet
                                Dim da As New SqlClient.SqlDataAdapter
                                Try
                                    ConexaoUpdate.Open()
                                    da.SelectCommand = Query
                                    da.Fill(Tabela, "tblNFe_CartaCorrecao")

                                Catch ex As Exception
                                    Status_FuncaoNFCe = "Falha"
                                Finally
                                    ConexaoUpdate.Close()
                                End Try

                                Dim Item_ As New ListViewItem

                                Try
                                    For i2 = 0 To Tabela.Tables("tblNFe_CartaCorrecao").Rows.Count - 1
                                        Dim serie_nfe_ As String = Tabela.Tables("tblNFe_CartaCorrecao").Rows(i2)("serie_nfe")
                                        Dim numero_nfe_ As String = Tabela.Tables("tblNFe_CartaCorrecao").Rows(i2)("numero_nfe")
                                        Dim chave_nfe_ As String = Tabela.Tables("tblNFe_CartaCorrecao").Rows(i2)("chave_nfe")
                                        Dim data_digitacao_ As String = Tabela.Tables("tblNFe_CartaCorrecao").Rows(i2)("data_digitacao")
                                        Dim status_nfe_ As String = Tabela.Tables("tblNFe_CartaCorrecao").Rows(i2)("status_nfe")
                                        Dim motivo_nfe_ As String = Tabela.Tables("tblNFe_CartaCorrecao").Rows(i2)("motivo_nfe")
                                        Dim Sistuacao_nfe_ As String = Tabela.Tables("tblNFe_CartaCorrecao").Rows(i2)("Sistuacao_nfe")
                                        Dim Texto_NFe_Envio_ As String = Tabela.Tables("tblNFe_CartaCorrecao").Rows(i2)("Texto_NFe_Envio")
                                        Dim NomeArquivo_ As String = Tabela.Tables("tblNFe_CartaCorrecao").Rows(i2)("NomeArquivo")
                                        Dim NomeArquivoRetorno_ As String = Tabela.Tables("tblNFe_CartaCorrecao").Rows(i2)("NomeArquivoRetorno")
                                        Dim NomeArquivoBackupAutorizado_ As String = Tabela.Tables("tblNFe_CartaCorrecao").Rows(i2)("NomeArquivoBackupAutorizado")

                                        If VerificarUniNFe() Then

                                            Status_FuncaoNFCe = "Emitir"
                                            nProt_NFe = ""
                                            NumeroNFCe = numero_nfe_
                                            serie_nfe = serie_nfe_
                                            Chave_Acesso_NFCe = chave_nfe_
                                            ' Passes motivo_nfe_ first, then the six values that
                                            ' CancelamentoNFe also receives, in the same order.
                                            CartaCorrecaoNFe(motivo_nfe_, Texto_NFe_Envio_, NomeArquivo_, NomeArquivoRetorno_, NomeArquivoBackupAutorizado_, numero_nfe_, Sistuacao_nfe_)

                                        End If
                                    Next
                                Catch ex As Exception

                                End Try
                            End If


                            If solicitacao_BuscarSAT = "Sim" Then

                                ' tblnfe_inutilizado uses other column names, so the query aliases
                                ' them to the names the cancellation and correction loops read.
                                ' dhEvento becomes data_digitacao, Situacao becomes both
                                ' status_nfe and Sistuacao_nfe, TextoEvento becomes
                                ' Texto_NFe_Envio and XmlRetorno becomes Xml_Nfe_Retorno. Rows are
                                ' selected where Situacao is Inutilizar.
                                Dim Sql_Update = "" & _
                    vbCrLf + vbCrLf + "declare @Qtd as int = (select count(*) from tblnfe_inutilizado where Situacao in ('Inutilizar'))" & vbCrLf & _
                    vbCrLf + "if @Qtd > 0" & _
                    vbCrLf + "select top 1 serie_nfe, numero_nfe, chave_nfe, dhEvento as data_digitacao, Situacao as status_nfe," & _
                    vbCrLf + "descEvento as motivo_nfe, Situacao as Sistuacao_nfe, TextoEvento Texto_NFe_Envio, XmlRetorno as Xml_Nfe_Retorno," & _
                    vbCrLf + "NomePc, DataHoraAtualizacao, Codigo_Empresa_Titular, IdUnica, Historico, " & _
                    vbCrLf + "NomeArquivo, NomeArquivoRetorno, NomeArquivoBackupAutorizado" & _
                    vbCrLf + vbTab + " from tblnfe_inutilizado  where Situacao in ('Inutilizar')" & vbCrLf + vbCrLf

                                Dim Sql As String = Sql_Update
                                Dim ConexaoUpdate As New SqlClient.SqlConnection("server = " & My.Settings.Sat_Local_Servidor & _
                                                 ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & _
                                                                                 My.Settings.Sat_Senha_Banco & "")
                                Dim Query As New SqlClient.SqlCommand(Sql)
                                Status_FuncaoNFCe = "Busca"
                                Query.Connection = ConexaoUpdate
                                Query.CommandTimeout = 6000
                                Dim Tabela As New DataSet
                                Dim da As New SqlClient.SqlDataAdapter
                                Try
                                    ConexaoUpdate.Open()
                                    da.SelectCommand = Query
                                    da.Fill(Tabela, "tblnfe_inutilizado")

                                Catch ex As Exception
                                    Status_FuncaoNFCe = "Falha"
                                Finally
                                    ConexaoUpdate.Close()
                                End Try

                                Dim Item_ As New ListViewItem

                                Try
                                    For i2 = 0 To Tabela.Tables("tblnfe_inutilizado").Rows.Count - 1
                                        Dim serie_nfe_ As String = Tabela.Tables("tblnfe_inutilizado").Rows(i2)("serie_nfe")
                                        Dim numero_nfe_ As String = Tabela.Tables("tblnfe_inutilizado").Rows(i2)("numero_nfe")
                                        Dim chave_nfe_ As String = Tabela.Tables("tblnfe_inutilizado").Rows(i2)("chave_nfe")
                                        Dim data_digitacao_ As String = Tabela.Tables("tblnfe_inutilizado").Rows(i2)("data_digitacao")
                                        Dim status_nfe_ As String = Tabela.Tables("tblnfe_inutilizado").Rows(i2)("status_nfe")
                                        Dim motivo_nfe_ As String = Tabela.Tables("tblnfe_inutilizado").Rows(i2)("motivo_nfe")
                                        Dim Sistuacao_nfe_ As String = Tabela.Tables("tblnfe_inutilizado").Rows(i2)("Sistuacao_nfe")
                                        Dim Texto_NFe_Envio_ As String = Tabela.Tables("tblnfe_inutilizado").Rows(i2)("Texto_NFe_Envio")
                                        Dim NomeArquivo_ As String = Tabela.Tables("tblnfe_inutilizado").Rows(i2)("NomeArquivo")
                                        Dim NomeArquivoRetorno_ As String = Tabela.Tables("tblnfe_inutilizado").Rows(i2)("NomeArquivoRetorno")
                                        Dim NomeArquivoBackupAutorizado_ As String = Tabela.Tables("tblnfe_inutilizado").Rows(i2)("NomeArquivoBackupAutorizado")

                                        If VerificarUniNFe() Then

                                            Status_FuncaoNFCe = "Emitir"
                                            nProt_NFe = ""
                                            NumeroNFCe = numero_nfe_
                                            serie_nfe = serie_nfe_
                                            Chave_Acesso_NFCe = chave_nfe_
                                            ' Besides the six values given to CancelamentoNFe, it
                                            ' also receives chave_nfe_ as a final argument.
                                            InutilizarNFe(Texto_NFe_Envio_, NomeArquivo_, NomeArquivoRetorno_, NomeArquivoBackupAutorizado_, numero_nfe_, Sistuacao_nfe_, chave_nfe_)

                                        End If
                                    Next

                                Catch ex As Exception

                                End Try

                            End If


                    End Select
                Next

                ' When no NFC-e row got through a pass, the status becomes Execultando and the
                ' thread sleeps one second before returning. Passes that handled an NFC-e row
                ' return at once.
                If Cont_Cupom = 0 Then
                    Status_FuncaoNFCe = "Execultando"
                    Threading.Thread.Sleep(1000)
                End If
            Catch ex As Exception
                ' Reached by failures outside the per-row and per-block handlers, such as a
                ' Nothing TipoEmissa or a non-numeric day or minute setting. Types later in the
                ' list are then not processed in this pass.
                Status_FuncaoNFCe = "Falha"
            End Try

        Catch ex As Exception
            ' Catches anything raised outside the inner Try and reports Erro rather than Falha.
            Status_FuncaoNFCe = "Erro"
        Finally
            ' Clears the running flag whichever Catch ran, so ExeculcaoWhileTempo is never left at
            ' "s" after the function returns.
            ExeculcaoWhileTempo = ""
        End Try
        Return True
    End Function
End Module
