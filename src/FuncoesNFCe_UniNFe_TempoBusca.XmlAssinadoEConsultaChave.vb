' Looks up a sale's NFC-e in tblXML_NFCe and, when no authorized reply is stored, recovers it from
' the transmitter's XML folders or asks the transmitter for the key's status. ConsultarNumeroNFCe
' drives the flow. It queries the database and searches the folders through LocalizarArquivosXML.
' It hands signed -nfe.xml files to SalvarXML_Assinada and processed -procNFe.xml files to
' SalvarXML_Retorno, then falls back to ConsultarChaveAcesso, which drops a status request file
' and polls for the reply. The methods pass data through shared fields such as the access key,
' NumeroNFCe, txtserie, CodigoRetorno, MensagemRetorno, con and Cmd, so the row values must be set
' before the save methods run. Exceptions are caught and not rethrown, so a failure shows only as
' a False result or unchanged fields.
Imports System.Data.SqlClient
Imports System
Imports System.IO
Imports System.Xml
Imports System.Collections
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security.AccessControl


Partial Module FuncoesNFCe_UniNFe_TempoBusca

    ''' <summary>
    ''' Loads the XML file at the given path and writes its text into XmlAssinada for the row
    ''' matching NumeroNFCe and CodigoVenda, which are read from outside the method, so they must be
    ''' set before the call. A failure before the command runs, such as a non-numeric NumeroNFCe or
    ''' an unreadable file, is swallowed and nothing is written.
    ''' </summary>
    Private Sub SalvarXML_Assinada(ByVal xmlGeradoRetorno As Object)
        Try
            'PASTA
            Dim Codigo_Empresa_Titular = My.Settings.Codigo_Empresa_Titular

            'NUMERO
            Dim Numero = CInt(NumeroNFCe)

            'XML
            Dim xDoc As XElement = XElement.Load(xmlGeradoRetorno)
            ' XElement.ToString reformats the document with indentation and drops any XML
            ' declaration, so the stored text is not byte-for-byte the file.
            Dim TextoStringXML As String = xDoc.ToString

            'INFORMACOES DE ALTERACAO
            Dim historico As String = " " & vbNewLine & "Alterado DataHora: " & Now.ToString("dd/MM/yyyy HH:mm:ss") & " Usuario: NFCe Automatico"

            Dim comando2 As String
            ' With a single parameter, "in (@CodigoVenda)" acts as equality; a comma-separated
            ' value is compared as one string, not split into a list.
            comando2 = "UPDATE tblGeradoXmlVenda  SET Situacao = 'Enviado' " & vbNewLine & _
            "WHERE CodigoVenda in (@CodigoVenda)"

            ' The batch marks the sale as sent and then writes 'Assinada', unless the first
            ' tblXML_NFCe row read for the sale already says 'Autorizado'; that keeps an
            ' authorized status when a signed file is saved later. It also appends the timestamped
            ' history text. NumeroExtrato comes from CInt, so only an integer's digits and sign
            ' reach the concatenated text.
            strCmdSalvar = vbNewLine & comando2 & vbNewLine & vbNewLine & "  " & _
            "declare @Situacao as nvarchar(max);" & vbNewLine & _
            " declare @SituacaoGravar as nvarchar(max);" & vbNewLine & vbNewLine & _
            " set @SituacaoGravar = 'Assinada'" & vbNewLine & vbNewLine & _
            " set @Situacao = (select top 1 Situacao from tblXML_NFCe  (NOLOCK) where CodigoVenda in (@CodigoVenda)) " & vbNewLine & _
            " " & vbNewLine & _
            " if @Situacao = 'Autorizado'" & vbNewLine & _
            " set @SituacaoGravar = 'Autorizado'" & vbNewLine & vbNewLine & _
            " UPDATE tblXML_NFCe" & vbNewLine & _
            "   SET Situacao = @SituacaoGravar" & vbNewLine & _
            "      ,XmlAssinada = @XmlAssinada,Historico = Historico + '' +  @Historico" & vbNewLine & _
            " WHERE NumeroExtrato = '" & Numero & "'  and CodigoVenda in (@CodigoVenda)" & vbNewLine & vbNewLine & ""


            'FIM ATUALIZAR

            'Abertura de conexao com o banco
            con = New SqlConnection(strCon)

            'Criacao do comando a ser executado
            Cmd = New SqlCommand(strCmdSalvar, con)
            Cmd.Parameters.AddWithValue("@XmlAssinada", TextoStringXML)
            Cmd.Parameters.AddWithValue("@Historico", historico)
            ' A Nothing CodigoVenda becomes an empty string, so both updates then match only rows
            ' whose code is empty.
            Cmd.Parameters.AddWithValue("@CodigoVenda", If(CodigoVenda, ""))

            'Abre conexão com o banco de dados
            If con.State = ConnectionState.Open Then

            Else
                ' con was created just above and is still closed, so this branch is the one that
                ' runs.
                con.Open()
            End If

            'Executa a instrução sql
            Cmd.ExecuteNonQuery()

        Catch ex As Exception
            'Pra que não dê erro de exceção na etapa de conversão
        Finally
            ' Disposing also closes the connection; every use of con in this file assigns a new
            ' SqlConnection before opening it.
            con.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds and runs the same batch as SalvarXML_Assinada, with the same status rule and the same
    ''' XmlAssinada column; neither method calls the other, so an edit to one batch does not reach
    ''' the other.
    ''' </summary>
    Private Sub SalvarNFe_Autorizada(ByVal xmlGeradoRetorno As Object)
        Try
            'PASTA
            Dim Codigo_Empresa_Titular = My.Settings.Codigo_Empresa_Titular

            'NUMERO
            Dim Numero = CInt(NumeroNFCe)

            'XML
            Dim xDoc As XElement = XElement.Load(xmlGeradoRetorno)
            Dim TextoStringXML As String = xDoc.ToString

            'INFORMACOES DE ALTERACAO
            Dim historico As String = " " & vbNewLine & "Alterado DataHora: " & Now.ToString("dd/MM/yyyy HH:mm:ss") & " Usuario: NFCe Automatico"

                        
            Dim comando2 As String
            comando2 = "UPDATE tblGeradoXmlVenda  SET Situacao = 'Enviado' " & vbNewLine & _
            "WHERE CodigoVenda in (@CodigoVenda)"

            strCmdSalvar = vbNewLine & comando2 & vbNewLine & vbNewLine & "  " & _
            "declare @Situacao as nvarchar(max);" & vbNewLine & _
            " declare @SituacaoGravar as nvarchar(max);" & vbNewLine & vbNewLine & _
            " set @SituacaoGravar = 'Assinada'" & vbNewLine & vbNewLine & _
            " set @Situacao = (select top 1 Situacao from tblXML_NFCe  (NOLOCK) where CodigoVenda in (@CodigoVenda)) " & vbNewLine & _
            " " & vbNewLine & _
            " if @Situacao = 'Autorizado'" & vbNewLine & _
            " set @SituacaoGravar = 'Autorizado'" & vbNewLine & vbNewLine & _
            " UPDATE tblXML_NFCe" & vbNewLine & _
            "   SET Situacao = @SituacaoGravar" & vbNewLine & _
            "      ,XmlAssinada = @XmlAssinada,Historico = Historico + '' +  @Historico" & vbNewLine & _
            " WHERE NumeroExtrato = '" & Numero & "'  and CodigoVenda in (@CodigoVenda)" & vbNewLine & vbNewLine & ""

            'FIM ATUALIZAR

            'Abertura de conexao com o banco
            con = New SqlConnection(strCon)

            'Criacao do comando a ser executado
            Cmd = New SqlCommand(strCmdSalvar, con)
            Cmd.Parameters.AddWithValue("@XmlAssinada", TextoStringXML)
            Cmd.Parameters.AddWithValue("@Historico", historico)
            Cmd.Parameters.AddWithValue("@CodigoVenda", If(CodigoVenda, ""))

            'Abre conexão com o banco de dados
            If con.State = ConnectionState.Open Then

            Else
                con.Open()
            End If

            'Executa a instrução sql
            Cmd.ExecuteNonQuery()

        Catch ex As Exception
            'Pra que não dê erro de exceção na etapa de conversão
        Finally
            con.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns an untyped Object holding True once an authorized reply is found stored or recovered
    ''' from the folders, otherwise False. It leaves the last row's key, number and series in the
    ''' shared fields, and it can set CodigoRetorno to "100" or "539" for the caller to read
    ''' afterwards.
    ''' </summary>
    Private Function ConsultarNumeroNFCe(ByVal CodigoVenda)
        Try
            Dim comando As String

            comando = ""
            ' First pass covers only rows already marked 'Autorizado'. Any such row with non-empty
            ' XmlRetorno counts as complete and ends the search.
            comando = vbNewLine & _
            "select NumeroExtrato, Situacao, XmlRetorno, ChaveAcesso, serie from tblXML_NFCe  (NOLOCK) " & vbNewLine & _
            "where CodigoVenda in (@CodigoVenda) and situacao = 'Autorizado'"

            ' Built from the Sat_* settings rather than strCon; the same connection object is
            ' reopened for the second query below.
            Dim con As New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")
            Dim cmdConsulta As New SqlCommand(comando)
            cmdConsulta.Parameters.AddWithValue("@CodigoVenda", Convert.ToString(CodigoVenda))
            cmdConsulta.Connection = con
            ' CommandTimeout is in seconds, so this query may wait 6000 s; the second query sets
            ' none and keeps SqlCommand's 30-second default.
            cmdConsulta.CommandTimeout = 6000
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter

            Try
                con.Open()
                da.SelectCommand = cmdConsulta
                da.Fill(ds, "tblXML_NFCe")
            Catch ex As Exception
                ' A failed query returns False here, after Finally closes the connection, and
                ' neither the folder search nor the status request is tried.
                Return False
            Finally
                con.Close()
            End Try

            Dim Achou As Integer = 0

            ' Each row overwrites the shared key, number and series, so with several rows the
            ' values of the last row read remain.
            For i As Integer = 0 To ds.Tables("tblXML_NFCe").Rows.Count - 1
                Try
                    Dim Situacao As String = ds.Tables("tblXML_NFCe").Rows(i)("Situacao")
                    Dim XmlRetorno As String = ds.Tables("tblXML_NFCe").Rows(i)("XmlRetorno")
                    Dim ChaveAcesso As String = ds.Tables("tblXML_NFCe").Rows(i)("ChaveAcesso")
                    Dim NumeroExtrato As String = ds.Tables("tblXML_NFCe").Rows(i)("NumeroExtrato")
                    Dim serie As Integer = ds.Tables("tblXML_NFCe").Rows(i)("serie")
                    Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe = ChaveAcesso
                    NumeroNFCe = NumeroExtrato
                    txtserie = serie
                    txtChaveAcesso = ChaveAcesso
                    If Situacao = "Autorizado" Then
                        CodigoRetorno = "100"
                    Else
                    End If

                    If XmlRetorno <> "" Then
                        Achou += 1
                    End If

                Catch ex As Exception
                    ' A null column throws on the cast and skips that row; matches counted on
                    ' earlier rows stay.
                End Try
            Next

            ' CodigoRetorno was set to "100" on the counted row before this early True.
            If Achou > 0 Then
                Return True
            End If

            Dim comando6 As String

            comando6 = ""
            ' Second pass reads every row for the sale whatever its status, adding
            ' DataHoraAtualizacao.
            comando6 = vbNewLine & _
            "select NumeroExtrato, Situacao, XmlRetorno, ChaveAcesso, serie, DataHoraAtualizacao " & vbNewLine & _
            "from tblXML_NFCe  (NOLOCK) " & vbNewLine & _
            "where CodigoVenda in (@CodigoVenda) "

            Dim cmd4 As New SqlCommand(comando6)
            cmd4.Parameters.AddWithValue("@CodigoVenda", Convert.ToString(CodigoVenda))
            cmd4.Connection = con

            Dim ds4 As New DataSet
            Dim da4 As New SqlDataAdapter
            Dim X_Situacao_Uni As String

            Try
                con.Open()
                da4.SelectCommand = cmd4
                da4.Fill(ds4, "tblXML_NFCe")
            Catch ex As Exception
                Return False
            Finally
                con.Close()
            End Try

            ' Assigned before the other columns are cast, so it holds the last row's Situacao even
            ' when that row throws later.
            X_Situacao_Uni = ""

            For i As Integer = 0 To ds4.Tables("tblXML_NFCe").Rows.Count - 1
                Try
                    X_Situacao_Uni = ds4.Tables("tblXML_NFCe").Rows(i)("Situacao")

                    ' This holds DataHoraAtualizacao. A null value throws here, into the Catch
                    ' below.
                    Dim DataHoraAtualizacao_ As String = ds4.Tables("tblXML_NFCe").Rows(i)("DataHoraAtualizacao")
                    Dim ChaveAcesso As String = ds4.Tables("tblXML_NFCe").Rows(i)("ChaveAcesso")
                    Dim NumeroExtrato As String = ds4.Tables("tblXML_NFCe").Rows(i)("NumeroExtrato")
                    Dim serie As Integer = ds4.Tables("tblXML_NFCe").Rows(i)("serie")
                    Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe = ChaveAcesso
                    NumeroNFCe = NumeroExtrato
                    txtserie = serie


                    Dim DataEnvio As Date = DataHoraAtualizacao_
                    Dim PastaEnvio As String = DataEnvio.ToString("yyyyMM")
                    Dim PastaEOUTRA As String = My.Settings.PastaUniNFeCNPJ & "\Backup\Autorizados\" & PastaEnvio


                    'PEGAR PASTAS'
                    Dim filtro As String = "*.xml"
                    ' Characters 2-3 and 4-5 of the key are the emission year and month, giving
                    ' "01/MM/YY".
                    Dim pesquisa As String = "01/" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe.Substring(4, 2) & "/" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe.Substring(2, 2)

                    ' The implicit String-to-Date conversion uses the current culture, which must
                    ' read the day first for MM to land in the month; PastaDestino then becomes a
                    ' four-digit year plus month.
                    Dim DataDestino As Date = pesquisa
                    Dim PastaDestino = DataDestino.ToString("yyyyMM")

                    Dim Pasta_Atual As String = Now.ToString("yyyyMM")

                    ' The first 34 digits are UF, year-month, CNPJ, model, series and number, leaving
                    ' out emission type, random code and check digit, so files are matched on this
                    ' prefix. A key shorter than 34 characters throws here, into the Catch below.
                    Dim PD_L As String = Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe.Substring(0, 34)

                    Dim Pasta01 As String = "Autorizados" & "\" & PastaDestino
                    ' The current month is searched as well as the key's month, so a file backed
                    ' up in a later month is still found.
                    Dim Pasta02 As String = "Autorizados" & "\" & Pasta_Atual

                    ' The four paths are joined with CrLf, split on Cr and stripped of Lf: the
                    ' key's month and the current month under Autorizados, then the backup-return
                    ' and return folders. When the two months are equal, that folder is searched
                    ' twice and its files are handled twice.
                    Dim DiretorioUNI As String = My.Settings.PastaUniNFeBackup & "\" & Pasta01 & vbNewLine & _
                        My.Settings.PastaUniNFeBackup & "\" & Pasta02 & vbNewLine & _
                        My.Settings.PastaUniNFeBackupRetorno & vbNewLine & My.Settings.PastaUniNFeRetorno

                    Dim stringDividida2 As String() = DiretorioUNI.Split(ControlChars.Cr)

                    Dim contagem = 0

                    For Each text As String In stringDividida2

                        Dim Diretorio As String = text.Replace(vbLf, "")

                        Dim AchePasta As New List(Of FileInfo)
                        ' Directory.GetFiles throws for a missing folder, such as a month with no
                        ' files yet; that folder is skipped and the others are still searched.
                        Try
                            AchePasta = LocalizarArquivosXML(Diretorio, IO.SearchOption.TopDirectoryOnly, filtro, PD_L)
                        Catch ex As Exception
                        End Try

                        For Each arquivo As FileInfo In AchePasta
                            Dim NomeArquivo = arquivo.Name
                            Dim ExtensaoArquivo = arquivo.Extension
                            Dim Achou__ = 0
                            ' Every part after the first dash is rejoined, dropping the key:
                            ' "<key>-procNFe.xml" gives "procNFe.xml", while "<key>-ped-sit.xml"
                            ' gives "ped-sit.xml" and matches neither branch.
                            Dim palavras() As String = NomeArquivo.Split(New Char() {"-"c})
                            Dim VariavelXml = ""
                       
                            For Each s As String In palavras
                                Dim Valor_Atual = s
                                If Achou__ > 0 Then
                                    If VariavelXml = "" Then
                                        VariavelXml = Valor_Atual
                                    Else
                                        VariavelXml = VariavelXml & "-" & Valor_Atual
                                    End If
                                End If
                                Achou__ += 1
                            Next


                            ' A signed file is saved through SalvarXML_Assinada, whose WHERE uses
                            ' the NumeroNFCe set from this row; it is not counted as found, so the
                            ' search goes on.
                            If VariavelXml = "nfe.xml" Then
                                Try
                                    Dim Arquivo__ = Diretorio & "\" & NomeArquivo
                                    Dim arquivo2 As New System.IO.FileInfo(Arquivo__)
                                    If arquivo2.Exists = True Then
                                        SalvarXML_Assinada(Arquivo__)
                                    Else

                                    End If


                                Catch ex As Exception

                                End Try
                            ElseIf VariavelXml = "procNFe.xml" Then

                                Try
                                    Dim Arquivo__ = Diretorio & "\" & NomeArquivo

                                    ' The key is taken from the file name and replaces the one
                                    ' read from the row before SalvarXML_Retorno runs.
                                    Dim NovoArquivoNomeChave As String = NomeArquivo.Replace("-procNFe.xml", "")

                                    Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe = NovoArquivoNomeChave

                                    Dim arquivo2 As New System.IO.FileInfo(Arquivo__)
                                    If arquivo2.Exists = True Then
                                        SalvarXML_Retorno(Arquivo__)
                                        ' Counting happens only after SalvarXML_Retorno succeeds;
                                        ' if loading the file or LerXMLRetorno then throws, the
                                        ' match still counts but CodigoRetorno is not set.
                                        Achou += 1

                                        Dim xDoc As XElement = XElement.Load(Arquivo__)
                                        Dim TextoStringXML As String = xDoc.ToString

                                        LerXMLRetorno(TextoStringXML)


                                        CodigoRetorno = "100"

                                    End If

                                Catch ex As Exception

                                End Try

                            Else

                            End If
                        

                        Next

                        contagem += 1
                    Next

                Catch ex As Exception
                    ' A null column or a short key skips this row's folder search; the
                    ' transmitter is still queried below.
                End Try
            Next


            ' Achou is still zero from the first pass, so only processed files found in the
            ' folders make this True.
            If Achou > 0 Then
                Return True
            End If

            If X_Situacao_Uni = "" Or X_Situacao_Uni = "SemRetorno" Or X_Situacao_Uni = "Falha" Then

            End If

            ' Reached when nothing was found. A True answer from the transmitter, which also marks
            ' the sale authorized, sets CodigoRetorno to "539", yet this function still returns
            ' False.
            If ConsultarChaveAcesso(CodigoVenda) Then
                CodigoRetorno = "539"
            Else

            End If

        Catch ex As Exception

        End Try

        Return False
    End Function

#Region "Localizar Arquivos XML"

    ''' <summary>
    ''' The extension is accepted with or without a leading "*", so "*.xml" and ".xml" both become
    ''' the pattern "*.xml". The substring test runs case-sensitively on the full path, so a folder
    ''' name containing it would match every file. GetFiles throws for a missing folder, and each
    ''' caller here catches that.
    ''' </summary>
    Private Function LocalizarArquivosXML(ByVal diretorio As String, ByVal recursive As IO.SearchOption, ByVal ext As String, ByVal palavra_no_nome_do_arquivo As String) As List(Of FileInfo)
        Return (From p In IO.Directory.GetFiles(diretorio, "*" & If(ext.StartsWith("*"), ext.Substring(1), ext), recursive) Where p.Contains(palavra_no_nome_do_arquivo) Select New IO.FileInfo(p)).ToList
    End Function


    ''' <summary>
    ''' Reads the sale's stored key, writes a status request file for it into the send folder, then
    ''' polls Retorno for up to 35 seconds for the matching reply. True comes only when a reply
    ''' yields "100" from CodigoRetornoUniNFe and both updates run. No key, no reply in time,
    ''' another code or any exception gives False.
    ''' </summary>
    Private Function ConsultarChaveAcesso(ByVal CodigoVenda)

        Try
            Dim comando As String


            comando = ""
            comando = vbNewLine & _
            "select top 1 chaveAcesso from tblXML_NFCe " & vbNewLine & _
            "where CodigoVenda = @CodigoVenda" & vbNewLine

            Dim cmdConsulta As New SqlCommand(comando)
            cmdConsulta.Parameters.AddWithValue("@CodigoVenda", Convert.ToString(CodigoVenda))
            Dim conConsulta As New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")
            cmdConsulta.Connection = conConsulta
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter

            Try
                conConsulta.Open()
                da.SelectCommand = cmdConsulta
                ' A failed query is swallowed. The table then does not exist, so reading it below
                ' throws into the outer Catch and the method returns False.
                da.Fill(ds, "tblXML_NFCe")
            Catch ex As Exception

            Finally
                conConsulta.Close()
            End Try


            Dim ChaveAcesso As String = ""

            ' TOP 1 gives at most one row; a null chaveAcesso throws on the cast and ends the
            ' method with False.
            For i As Integer = 0 To ds.Tables("tblXML_NFCe").Rows.Count - 1
                ChaveAcesso = ds.Tables("tblXML_NFCe").Rows(i)("chaveAcesso")
            Next

            If ChaveAcesso <> "" Then
                Dim tpamb As String = "2"
                ' Only a setting that upper-cases to exactly "PRODUÇÃO" selects environment 1;
                ' anything else, including the word without the accent, requests environment 2.
                If My.Settings.TipoUso_NFe.ToUpper = "PRODUÇÃO" Then
                    tpamb = "1"
                Else
                    tpamb = "2"
                End If

                Dim tpAmb2 = tpamb
                Dim xServ = "CONSULTAR"
                Dim tpEmis = "1"
                Dim chnfe = ChaveAcesso
                Dim versao = "4.00"

                ' One key|value pair per line, for example "tpAmb|1" then "xServ|CONSULTAR";
                ' WriteLine adds a final line break.
                Dim conteudoArquivo As String = "tpAmb|" & tpAmb2 & vbNewLine & "xServ|" & xServ & vbNewLine & "tpEmis|" & tpEmis & vbNewLine & "chNFe|" & chnfe & vbNewLine & "versao|" & versao & "" & ""
                Dim NomeArquivo1 As String = chnfe & "-ped-sit.txt"
                Dim DiretorioCaminho As String = My.Settings.PastaUniNFeEnvio

                ' A StreamWriter opened on a path overwrites an earlier request for the same key;
                ' a missing send folder throws and returns False.
                Dim escreverArquivo As New StreamWriter(DiretorioCaminho & "\" & NomeArquivo1)
                escreverArquivo.WriteLine(conteudoArquivo)
                escreverArquivo.Close()

                ' A reply moves this deadline 35 seconds into the past, so the While ends after
                ' the current pass whatever code the reply holds.
                Dim DataFinalizar As Date = Now.AddSeconds(35)

                Dim Pastas_Achei As String = ""
                Dim RetornoStringUni As String = ""
                Dim RetornoStringUniErro As String = ""

                ' Each pass rescans Retorno from scratch. Errors in a pass are kept in
                ' MensagemRetorno and polling continues until the deadline.
                While (DataFinalizar >= Now)
                    Try
                        Dim P_Atual As Date = Now
                        Dim Pasta_Atual As String = P_Atual.ToString("yyyyMM")

                        Dim DiretorioXMLRetornoUniNFe As String = My.Settings.PastaUniNFeCNPJ & "\" & "Retorno"
                        Dim DiretorioXMLBackupRetornoUniNFe As String = My.Settings.PastaUniNFeCNPJ & "\" & "BackupRetorno"
                        Dim filtro As String = "*.xml"
                        Dim pesquisa_XML_Retorno As String = chnfe & "-sit.xml"

                        Dim pesquisa_XML_Retorno_Erro As String = chnfe & "-sit.err.xml"

                        RetornoUniNFeUnica = ""

                        Dim Arquivo_XML As List(Of FileInfo)
                        Arquivo_XML = LocalizarArquivosXML(DiretorioXMLRetornoUniNFe, IO.SearchOption.TopDirectoryOnly, filtro, pesquisa_XML_Retorno)

                        ' Only this key's -sit.xml reply is processed, copied to BackupRetorno
                        ' and deleted; replies for other keys stay in Retorno.
                        For Each arquivo As FileInfo In Arquivo_XML
                            Try

                                ' Only appended to in this method, so it gathers the name of every
                                ' reply seen.
                                RetornoUniNFe &= arquivo.Name & vbNewLine

                                Dim Arquivo_XML_NFCe_Assinada As String = DiretorioXMLRetornoUniNFe & "\" & arquivo.Name
                                Dim Arquivo_XML_NFCe_Assinada_Backup As String = DiretorioXMLBackupRetornoUniNFe & "\" & arquivo.Name
                                Dim xDoc As XElement = XElement.Load(Arquivo_XML_NFCe_Assinada)
                                Try
                                    Try
                                        ' The BackupRetorno copy is what gets parsed below; if
                                        ' this save fails, the load reads whatever is already at
                                        ' that path or throws.
                                        xDoc.Save(Arquivo_XML_NFCe_Assinada_Backup)
                                    Catch ex As Exception

                                    End Try

                                    MensagemRetorno = ""
                                    Dim CodigoStatus As String = ""
                                    Dim Motivo As String = ""
                                    Dim xmlTexto As New XmlTextReader(Arquivo_XML_NFCe_Assinada_Backup)
                                    Dim ArrayDados As New ArrayList()
                                    If CodigoStatus = "" Then
                                        Dim ArquivoXML = XDocument.Load(Arquivo_XML_NFCe_Assinada_Backup)
                                        Dim Resultado = ArquivoXML.Elements

                                        ' XDocument.Elements yields only the root, so this runs
                                        ' once and flattens the whole reply. For example,
                                        ' "<cStat>100</cStat>" becomes "cStat|100|cStat|", and the
                                        ' namespace declaration and its URI are removed.
                                        For Each Info As XElement In Resultado
                                            Dim InfoString As String = Info.ToString
                                            InfoString = InfoString.Replace("</", "|")
                                            InfoString = InfoString.Replace(">", "|")
                                            InfoString = InfoString.Replace("<", "")
                                            InfoString = InfoString.Replace(" xmlns=", "")
                                            InfoString = InfoString.Replace("http://www.portalfiscal.inf.br/nfe", "")
                                            InfoString = InfoString.TrimStart

                                            If MensagemRetorno = "" Then
                                                MensagemRetorno = InfoString
                                            Else
                                                MensagemRetorno &= vbNewLine & InfoString
                                            End If

                                        Next

                                        ' Only a result of "100" sets Pastas_Achei, but both
                                        ' branches move the deadline into the past, so any parsed
                                        ' reply ends polling.
                                        Dim cstat As String = CodigoRetornoUniNFe(MensagemRetorno)

                                        If cstat = "100" Then
                                            DataFinalizar = Now.AddSeconds(-35)
                                            Pastas_Achei = "ok"
                                        Else
                                            DataFinalizar = Now.AddSeconds(-35)
                                        End If
                                    End If


                                    Try
                                        ' The reply is deleted only after parsing. If loading the
                                        ' backup throws, the outer Catch skips this delete, the
                                        ' file stays in Retorno and is read again on the next
                                        ' pass.
                                        My.Computer.FileSystem.DeleteFile(DiretorioXMLRetornoUniNFe & "\" & arquivo.Name)
                                    Catch ex As Exception

                                    End Try

                                Catch ex As Exception

                                End Try

                            Catch ex As Exception
                                MensagemRetorno = ex.ToString
                            End Try

                        Next

                    Catch ex As Exception
                        MensagemRetorno = ex.ToString
                    End Try
                End While


                If Pastas_Achei = "ok" Then

                    ' Both tables are updated in one batch for the sale, and both stamp
                    ' Codigo_Empresa_Titular, which is sent as an empty string when Nothing.
                    Dim strCmdSalvar2 As String = vbNewLine & _
                    "update tblXML_NFCe set Situacao = 'Autorizado', Codigo_Empresa_Titular = @Codigo_Empresa_Titular" & vbNewLine & _
                    "where CodigoVenda = @CodigoVenda" & vbNewLine & _
                    "update tblGeradoXmlVenda set Situacao = 'Enviado', Codigo_Empresa_Titular = @Codigo_Empresa_Titular" & vbNewLine & _
                    "where CodigoVenda = @CodigoVenda" & vbNewLine & vbNewLine

                    'Abertura de conexao com o banco
                    con = New SqlConnection(strCon)

                    'Criacao do comando a ser executado
                    Cmd = New SqlCommand(strCmdSalvar2, con)
                    Cmd.Parameters.AddWithValue("@Codigo_Empresa_Titular", If(Codigo_Empresa_Titular, ""))
                    Cmd.Parameters.AddWithValue("@CodigoVenda", Convert.ToString(CodigoVenda))

                    ' ExecuteReader runs the updates and its reader goes into the shared dr,
                    ' closed with the connection in Finally. A database error returns False even
                    ' though the reply was "100".
                    Try
                        'Abre conexão com o banco de dados
                        con.Open()

                        'Executa instrução sql
                        dr = Cmd.ExecuteReader()
                    Catch ex As Exception
                        Return False
                    Finally
                        'Fecha conexão com o banco de dados
                        con.Close()
                    End Try


                    Return True
                End If

            End If
        Catch ex As Exception
        Finally

        End Try

        Return False
    End Function
#End Region



End Module
