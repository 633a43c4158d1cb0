' Sends a correction letter for an invoice by writing its text to the configured send folder, then
' polls the Retorno folder under PastaUniNFeCNPJ for about 180 seconds for the matching reply or
' an error file. The outcome is written to the 'Solicitado' row of tblNFe_CartaCorrecao.
' CartaCorrecaoNFe shares module-level state (con, Cmd, dr, strCon, serie_nfe, Status_FuncaoNFCe)
' with the rest of the module, and a database failure sets Status_FuncaoNFCe to "Falha" and ends
' the call. Limpartela resets the module's per-sale fields. The two MudarStatus methods each move
' one sale's sat flag in tblGeradoXmlVenda from one given state back to 'Nao'.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml

Partial Module FuncoesNFCe_UniNFe_TempoBusca


#Region "Funções UniNFe"
    ''' <summary>
    ''' The parameters have no type, so they are Object. For the final update to change anything, a
    ''' 'Solicitado' row must exist for serie_nfe and numero_nfe. Passing status_nfe_ as "Erro ao
    ''' Solicitar" turns on the path that reuses an archived reply. Nothing is returned: the outcome
    ''' goes to the database, and Status_FuncaoNFCe is set to "Falha" only when an update fails.
    ''' </summary>
    Private Sub CartaCorrecaoNFe(ByVal motivo_nfe_informado, ByVal TextoCartaCorrecao, ByVal NomeArquivo, ByVal NomeArquivoRetorno, ByVal NomeArquivoBackupAutorizado, ByVal numero_nfe, ByVal status_nfe_)
        Try
            ' The request is written to PastaUniNFeEnvio, while every reply path below is built
            ' from PastaUniNFeCNPJ instead.
            Dim Pasta As String = My.Settings.PastaUniNFeEnvio

            ' StreamWriter overwrites any file with the same name. If the write fails, the outer
            ' Catch swallows the error and the method returns without polling or touching the
            ' database.
            Dim arquivo As StreamWriter = New StreamWriter(Pasta & "\" & NomeArquivo.ToString)
            arquivo.WriteLine(TextoCartaCorrecao)
            arquivo.Close()


            ' Deadline for the wait loop. A branch that reaches a result sets tempo to Now minus
            ' 160 or 180 seconds, so the deadline is already past at the next check of the loop
            ' condition.
            Dim tempo As Date = Now.AddSeconds(180)
            Dim Status_Venda As String = ""
            Dim RetornoEvento As String = ""
            Dim Situacao_Venda As String = ""
            ' cStat and the other result variables are declared outside the loop, so values parsed
            ' from a reply survive into later passes and into the update.
            Dim cStat As String = ""
            Dim sequencia_evento As String = ""
            ' Starts as the time of the call. A reply's dhRegEvent replaces it, and it is stored
            ' as dhRegEvento only in the update that is not for an expired wait.
            Dim DataRegistroEvento As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' Any exception inside a pass is swallowed by the inner Catch, and the loop tries
            ' again. The loop ends when a branch below has a result and moved tempo into the
            ' past; once 180 seconds have passed with no result, one more pass records
            ' TempoExpirou.
            While tempo >= Now Or Situacao_Venda = ""
                ' This test runs at the top of a pass, so the expired pass still checks the files
                ' one more time. A reply found in that pass overwrites TempoExpirou with its own
                ' result.
                If tempo < Now And Situacao_Venda = "" Then Situacao_Venda = "TempoExpirou"
                Try
                    Dim Data_Retorno As Date = Now
                    ' Six digits, year then month, used to name the month subfolders.
                    Dim CapturaAno As String = Data_Retorno.ToString("yyyyMM")

                    Dim PastaAutorizado As String = My.Settings.PastaUniNFeCNPJ & "\Enviado\Autorizados\" & CapturaAno
                    Dim PastaBackupAutorizado As String = My.Settings.PastaUniNFeCNPJ & "\BackupAutorizado\" & CapturaAno
                    Dim PastaRetorno As String = My.Settings.PastaUniNFeCNPJ & "\Retorno"
                    Dim PastaBackupRetorno As String = My.Settings.PastaUniNFeCNPJ & "\BackupRetorno"

                    Dim filtroxml As String = "*.xml"
                    ' A module-level field, cleared on every pass.
                    RetornoUniNFeUnica = ""

                    ' The reply and its archive copy share NomeArquivoRetorno. The archive copy
                    ' lives in BackupRetorno.
                    Dim ArquivoRetorno As String = PastaRetorno & "\" & NomeArquivoRetorno
                    Dim ArquivoBackupRetorno As String = PastaBackupRetorno & "\" & NomeArquivoRetorno

                    Dim numero_protocolo As String = ""
                    Dim texto_xml_completo As String = ""
                    ' Until the reply file appears, this whole block is skipped and the pass goes
                    ' straight to the error-file checks.
                    If File.Exists(ArquivoRetorno) Then
                        ' The whole reply is read into memory and the reader is closed before
                        ' parsing, so the file is free for the later load and delete.
                        Dim abrir_arquivo As StreamReader = New StreamReader(ArquivoRetorno)
                        texto_xml_completo = abrir_arquivo.ReadToEnd
                        abrir_arquivo.Close()

                        Dim doc As New XmlDocument()
                        ' With XmlResolver set to Nothing, LoadXml does not resolve external DTDs
                        ' or entities.
                        doc.XmlResolver = Nothing
                        ' LoadXml throws on malformed or partly written XML. The pass's Catch
                        ' takes it, and the next pass reads the file again.
                        doc.LoadXml(texto_xml_completo)

                        ' Parseia elementos e atributos.
                        Dim root As XmlNode = doc.DocumentElement
                        'Antes do 'ForEach', declarar "" ou 0.
                        Dim valorTag As String = ""
                        Dim incrementa As Integer = 0

                        'No 'ForEach', deixa como esta.
                        For Each nodes As XmlNode In root.ChildNodes

                            'Antes do 'Try', declarar "".
                            Dim name As String = ""
                            Dim innerText As String = ""
                            Dim innerXml As String = ""
                            Dim valor As String = ""
                            Dim localName As String = ""

                            Try
                                name = nodes.Name

                                'Associa o valor ao name, também trabalhando com o texto "dentro" do valor.
                                innerText = nodes.InnerText

                                'Pega o texto completo da tag e outras coisas como aparecem 'ape-nada'.
                                innerXml = nodes.InnerXml

                                valor = nodes.NodeType

                                'Associa o valor a um valor para manipulação, nesse caso de varios locais iguais pega apenas um.
                                localName = nodes.LocalName

                                ' Only root children named retEvento are processed. Any failure
                                ' inside one child is caught per node, so a bad child does not
                                ' stop the others.
                                If (name = "retEvento") Then
                                    Dim doc_evento As XmlDocument = New XmlDocument()
                                    ' The child's inner XML is wrapped in a bare element of the
                                    ' same name and parsed again. This drops any attributes of
                                    ' retEvento itself, leaving only its children to walk.
                                    Dim texto_xml_evento As String = "<" + name + ">" + innerXml + "</" + name + ">"
                                    doc_evento.LoadXml(texto_xml_evento)

                                    Dim root1 As XmlNode = doc_evento.DocumentElement
                                    For Each nodes1 As XmlNode In root1.ChildNodes

                                        Dim name1 As String = nodes1.Name

                                        Dim innerText1 As String = nodes1.InnerText

                                        Dim innerXml1 As String = nodes1.InnerXml

                                        Dim valor1 As String = nodes1.NodeType

                                        Dim localName1 As String = nodes1.LocalName
                                        ' Only infEvento is read. The same rewrap is done once
                                        ' more before its fields are collected.
                                        If (name1 = "infEvento") Then


                                            Dim doc_infEvento As XmlDocument = New XmlDocument()
                                            Dim texto_xml_infEvento As String = "<" + name1 + ">" + innerXml1 + "</" + name1 + ">"
                                            doc_infEvento.LoadXml(texto_xml_infEvento)

                                            Dim tpAmb As String = ""
                                            Dim verAplic As String = ""
                                            Dim cOrgao As String = ""


                                            Dim chNFe As String = ""
                                            Dim tpEvento As String = ""
                                            Dim nSeqEvento As String = ""
                                            Dim dhRegEvent As String = ""
                                            Dim nProt As String = ""

                                            Dim root2 As XmlNode = doc_infEvento.DocumentElement
                                            ' Each recognised tag overwrites its variable, so if a
                                            ' tag repeats, the last one wins. cStat, xMotivo,
                                            ' nSeqEvento, dhRegEvent and nProt go into
                                            ' method-level variables used by the update. The other
                                            ' tags stay local to this block.
                                            For Each nodes2 As XmlNode In root2.ChildNodes

                                                Dim name2 As String = nodes2.Name

                                                Dim innerText2 As String = nodes2.InnerText

                                                Dim innerXml2 As String = nodes2.InnerXml
                                                Dim valor2 As String = nodes2.NodeType

                                                Dim localName2 As String = nodes2.LocalName

                                                If name2 = "tpAmb" Then
                                                    tpAmb = innerText2

                                                ElseIf name2 = "verAplic" Then
                                                    verAplic = innerText2

                                                ElseIf name2 = "cOrgao" Then
                                                    cOrgao = innerText2

                                                ElseIf name2 = "cStat" Then
                                                    ' cStat keeps its value across passes, and the retry
                                                    ' test further down checks it.
                                                    cStat = innerText2

                                                ElseIf name2 = "xMotivo" Then
                                                    RetornoEvento = innerText2

                                                ElseIf name2 = "chNFe" Then
                                                    chNFe = innerText2

                                                ElseIf name2 = "tpEvento" Then
                                                    tpEvento = innerText2

                                                ElseIf name2 = "nSeqEvento" Then
                                                    nSeqEvento = innerText2
                                                    ' The sequence number goes into the motivo text
                                                    ' built for a confirmed correction.
                                                    sequencia_evento = nSeqEvento

                                                ElseIf name2 = "dhRegEvent" Then
                                                    dhRegEvent = innerText2
                                                    ' Replaces the start-of-call timestamp. CDate
                                                    ' reformats it before storage.
                                                    DataRegistroEvento = dhRegEvent

                                                ElseIf name2 = "nProt" Then
                                                    nProt = innerText2
                                                    numero_protocolo = nProt

                                                End If

                                            Next

                                            ' Le o codigo de retorno para veriicar se ocorreu problema na geracao da NFe
                                            If cStat = "135" Then
                                                ' Code 135 records "Confirmado". Moving the deadline
                                                ' 160 seconds back ends the loop after this pass's
                                                ' update.
                                                tempo = Now.AddSeconds(-160)
                                                Status_Venda = "ok"
                                                Situacao_Venda = "Confirmado"
                                            Else
                                                'ocorreu um problema no envio ou na geracao do Xml da NFe
                                                Situacao_Venda = "Erro ao Solicitar"
                                                ' Any other code is stored as "Erro ao Solicitar"
                                                ' with the reply's xMotivo text. tempo = Now falls
                                                ' into the past as soon as the clock moves on.
                                                tempo = Now
                                            End If
                                        End If
                                    Next

                                End If

                            Catch ex As Exception
                            End Try
                        Next
                        ' The reply is archived only on cStat 135, for the update below and the
                        ' retry path, but deleted in every case. If loading or saving throws, the
                        ' delete is skipped and the same file is read again on the next pass.
                        Try
                            ' The archive copy is produced by loading the file as an XElement and
                            ' saving that, not by copying the bytes.
                            Dim xml_retorno As XElement
                            xml_retorno = XElement.Load(ArquivoRetorno)
                            If cStat = "135" Then
                                xml_retorno.Save(ArquivoBackupRetorno)
                            End If

                            My.Computer.FileSystem.DeleteFile(ArquivoRetorno)
                        Catch ex As Exception
                        End Try

                    Else

                    End If
                    Dim conteudoErro As String = ""
                    ' Example: a reply named "X-eve.xml" gives "X-eve.err" in the same Retorno
                    ' folder. If the name does not contain "-eve.xml", Replace leaves it
                    ' unchanged.
                    Dim ArquivoRetornoErro As String = ArquivoRetorno.Replace("-eve.xml", "-eve.err")

                    ' This check runs after the reply parsing. If both files exist in one pass,
                    ' the error text and TempoExpirou override the parsed result.
                    If File.Exists(ArquivoRetornoErro) Then
                        Using reader As StreamReader = File.OpenText(ArquivoRetornoErro)
                            conteudoErro = reader.ReadToEnd()
                        End Using
                        ' The request file name is put first, so the stored message shows which
                        ' request failed.
                        conteudoErro = NomeArquivo & vbNewLine & conteudoErro
                        RetornoEvento = conteudoErro
                        Situacao_Venda = "Erro ao Solicitar"
                        tempo = Now.AddSeconds(-160)
                        ' The "Erro ao Solicitar" value above is overwritten at once.
                        ' "TempoExpirou" is the value that routes control to the Else branch of
                        ' the update below, which marks the row as 'Erro'. RetornoEvento carries the file name
                        ' plus the .err text into xMotivo_Retorno.
                        Situacao_Venda = "TempoExpirou"
                        Try
                            ' A copy goes to PastaUniNFeBackupErro. A failure to write the copy is
                            ' ignored, and the delete below still runs.
                            Dim ArquivoBackupRetornoErro As String = My.Settings.PastaUniNFeBackupErro & "\" & NomeArquivoRetorno.Replace("-eve.xml", "-eve.err")
                            Dim arquivo_erro As StreamWriter = New StreamWriter(ArquivoBackupRetornoErro)
                            arquivo_erro.WriteLine(conteudoErro)
                            arquivo_erro.Close()
                        Catch ex As Exception
                        End Try

                        ' If DeleteFile throws, the pass's Catch takes it, and the next pass finds
                        ' and handles the same error file again.
                        My.Computer.FileSystem.DeleteFile(ArquivoRetornoErro)
                    Else
                    End If

                    ' A second error file name gets the same handling: "X-eve.xml" becomes
                    ' "X-ped-eve.err". Because this check runs later, its text replaces any from
                    ' the first error file.
                    Dim ArquivoRetornoErroPed As String = ArquivoRetorno.Replace("-eve.xml", "-ped-eve.err")
                    If File.Exists(ArquivoRetornoErroPed) Then
                        Using reader As StreamReader = File.OpenText(ArquivoRetornoErroPed)
                            conteudoErro = reader.ReadToEnd()
                        End Using
                        conteudoErro = NomeArquivo & vbNewLine & conteudoErro
                        RetornoEvento = conteudoErro
                        Situacao_Venda = "Erro ao Solicitar"
                        tempo = Now.AddSeconds(-160)
                        ' As with the first error file, TempoExpirou sends control to the update
                        ' that marks the row 'Erro'.
                        Situacao_Venda = "TempoExpirou"
                        Try
                            Dim ArquivoBackupRetornoErroPed As String = My.Settings.PastaUniNFeBackupErro & "\" & NomeArquivoRetorno.Replace("-eve.xml", "-ped-eve.err")
                            Dim arquivo_erro_ped As StreamWriter = New StreamWriter(ArquivoBackupRetornoErroPed)
                            arquivo_erro_ped.WriteLine(conteudoErro)
                            arquivo_erro_ped.Close()
                        Catch ex As Exception
                        End Try
                        My.Computer.FileSystem.DeleteFile(ArquivoRetornoErroPed)
                    Else
                    End If
                    ' Retry path. When the caller passes a row already marked "Erro ao Solicitar"
                    ' and no code 135 has been read, the archived reply in BackupRetorno is parsed
                    ' instead. In this method the archive is written only when cStat is 135. Since
                    ' cStat is method-level, this path runs on every pass until a 135 is seen.
                    If status_nfe_ = "Erro ao Solicitar" And cStat <> "135" Then
                        If File.Exists(ArquivoBackupRetorno) Then
                            Dim abrir_arquivo As StreamReader = New StreamReader(ArquivoBackupRetorno)
                            texto_xml_completo = abrir_arquivo.ReadToEnd
                            abrir_arquivo.Close()

                            ' Same nested parse as above, but both outcomes move tempo 180 seconds
                            ' back.
                            Dim doc As New XmlDocument
                            doc.XmlResolver = Nothing
                            doc.LoadXml(texto_xml_completo)

                            Dim root As XmlNode = doc.DocumentElement

                            Dim valorTag As String = ""
                            Dim incrementa As Integer = 0

                            'No 'ForEach', deixa como esta.
                            For Each nodes As XmlNode In root.ChildNodes
                                'Antes do 'Try', declarar "".
                                Dim name As String = ""
                                Dim innerText As String = ""
                                Dim innerXml As String = ""
                                Dim valor As String = ""
                                Dim localName As String = ""
                                Try
                                    name = nodes.Name

                                    'Associa o valor ao name, também trabalhando com o texto "dentro" do valor.
                                    innerText = nodes.InnerText

                                    'Pega o texto completo da tag e outras coisas como aparecem 'ape-nada'.
                                    innerXml = nodes.InnerXml

                                    valor = nodes.NodeType

                                    'Associa o valor a um valor para manipulação, nesse caso de varios locais iguais pega apenas um.
                                    localName = nodes.LocalName

                                    If (name = "retEvento") Then
                                        Dim doc_evento As XmlDocument = New XmlDocument()
                                        Dim texto_xml_evento As String = "<" + name + ">" + innerXml + "</" + name + ">"
                                        doc_evento.LoadXml(texto_xml_evento)

                                        Dim root1 As XmlNode = doc_evento.DocumentElement
                                        For Each nodes1 As XmlNode In root1.ChildNodes

                                            Dim name1 As String = nodes1.Name

                                            Dim innerText1 As String = nodes1.InnerText

                                            Dim innerXml1 As String = nodes1.InnerXml

                                            Dim valor1 As String = nodes1.NodeType

                                            Dim localName1 As String = nodes1.LocalName
                                            If (name1 = "infEvento") Then


                                                Dim doc_infEvento As XmlDocument = New XmlDocument()
                                                Dim texto_xml_infEvento As String = "<" + name1 + ">" + innerXml1 + "</" + name1 + ">"
                                                doc_infEvento.LoadXml(texto_xml_infEvento)

                                                Dim tpAmb As String = ""
                                                Dim verAplic As String = ""
                                                Dim cOrgao As String = ""


                                                Dim chNFe As String = ""
                                                Dim tpEvento As String = ""
                                                Dim nSeqEvento As String = ""
                                                Dim dhRegEvent As String = ""
                                                Dim nProt As String = ""

                                                Dim root2 As XmlNode = doc_infEvento.DocumentElement
                                                For Each nodes2 As XmlNode In root2.ChildNodes

                                                    Dim name2 As String = nodes2.Name

                                                    Dim innerText2 As String = nodes2.InnerText

                                                    Dim innerXml2 As String = nodes2.InnerXml
                                                    Dim valor2 As String = nodes2.NodeType

                                                    Dim localName2 As String = nodes2.LocalName

                                                    If name2 = "tpAmb" Then
                                                        tpAmb = innerText2

                                                    ElseIf name2 = "verAplic" Then
                                                        verAplic = innerText2

                                                    ElseIf name2 = "cOrgao" Then
                                                        cOrgao = innerText2

                                                    ElseIf name2 = "cStat" Then
                                                        cStat = innerText2

                                                    ElseIf name2 = "xMotivo" Then
                                                        RetornoEvento = innerText2

                                                    ElseIf name2 = "chNFe" Then
                                                        chNFe = innerText2

                                                    ElseIf name2 = "tpEvento" Then
                                                        tpEvento = innerText2

                                                    ElseIf name2 = "nSeqEvento" Then
                                                        nSeqEvento = innerText2
                                                        sequencia_evento = nSeqEvento

                                                    ElseIf name2 = "dhRegEvent" Then
                                                        dhRegEvent = innerText2
                                                        DataRegistroEvento = dhRegEvent

                                                    ElseIf name2 = "nProt" Then
                                                        nProt = innerText2
                                                        numero_protocolo = nProt

                                                    End If

                                                Next

                                                ' Le o codigo de retorno para veriicar se ocorreu problema na geracao da NFe
                                                If cStat = "135" Then
                                                    Status_Venda = "ok"
                                                    Situacao_Venda = "Confirmado"
                                                    tempo = Now.AddSeconds(-180)
                                                Else
                                                    'ocorreu um problema no envio ou na geracao do Xml da NFe
                                                    Situacao_Venda = "Erro ao Solicitar"
                                                    ' An archived reply without code 135 still ends the
                                                    ' wait, recording "Erro ao Solicitar".
                                                    tempo = Now.AddSeconds(-180)
                                                End If
                                            End If
                                        Next

                                    End If

                                Catch ex As Exception
                                End Try
                            Next

                        Else
                        End If
                    End If


                    ' A pass that has no result yet records nothing, and the next pass looks
                    ' again.
                    If Situacao_Venda = "" Then

                    ElseIf Not Situacao_Venda = "TempoExpirou" Then
                        Dim arquivoBackupAutorizado As String = PastaRetorno & "\" & NomeArquivoBackupAutorizado
                        Dim texto_xml_completo_autorizado As String = ""
                        ' Only a confirmed reply has a backup copy, so only then is it read.
                        Dim xXml1 As XElement = If(Situacao_Venda = "Confirmado", XElement.Load(ArquivoBackupRetorno), Nothing)
                        Dim texto_autorizado As String = ""
                        If Situacao_Venda = "Confirmado" Then
                            ' The archived reply's XML text becomes Xml_Nfe_Retorno. For "Erro ao
                            ' Solicitar" it stays empty.
                            texto_autorizado = xXml1.ToString
                        End If

                        Dim DataHora As String = Now.ToString("yyyyMMddHHmmss")
                        Dim DataAtual As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
                        Dim CodigoEmpresa As String = My.Settings.Codigo_Empresa_Titular
                        Dim nomeInstalacao As String = " pc: " & nomePc & " data e hora: " & Now.ToString("dd/MM/yyyy HH:mm:ss")
                        If RetornoEvento <> "" Then
                            ' Non-empty return text is passed through
                            ' Editar_Texto.Texto_Normal_BelsaRiaPedido before it is stored.
                            RetornoEvento = Editar_Texto.Texto_Normal_BelsaRiaPedido(RetornoEvento)
                        End If
                        ' Brings either the start-of-call stamp or the reply's dhRegEvent into the
                        ' yyyy-MM-dd HH:mm:ss form. If CDate cannot parse it, the pass's Catch
                        ' takes the exception and the loop tries again.
                        DataRegistroEvento = CDate(DataRegistroEvento).ToString("yyyy-MM-dd HH:mm:ss")
                        Dim placeHolderCorrecao As String = ""

                        If Situacao_Venda = "Confirmado" Then
                            ' Example: sequencia_evento "1" gives "Código do Evento:
                            ' 110110|Seguencia: 1|Data/Hora do evento: ", then the timestamp, a
                            ' line break, and "Correção: " followed by the caller's text. Only the
                            ' local copy of this ByVal parameter changes.
                            motivo_nfe_informado = "Código do Evento: 110110|Seguencia: " & sequencia_evento & "|Data/Hora do evento: " & DataRegistroEvento & vbCrLf & "Correção: " & motivo_nfe_informado
                            ' motivo_nfe is written only on confirmation. In the other case
                            ' @motivo_nfe is still added below but the SQL does not refer to it,
                            ' so the column keeps its old value.
                            placeHolderCorrecao = " motivo_nfe = @motivo_nfe, "
                        End If
                        ' The filter status_nfe = 'Solicitado' means a row is updated only once.
                        ' After this runs, the row's status is "Confirmado" or "Erro ao
                        ' Solicitar", so later runs skip it. serie_nfe comes from module state,
                        ' not from a parameter of this method.
                        Dim strCmdSalvarcorrecao As String = vbCrLf & "update tblNFe_CartaCorrecao set status_nfe = @status_nfe, Sistuacao_nfe = @status_nfe, " & placeHolderCorrecao & vbCrLf & "Xml_Nfe_Retorno = @Xml_Nfe_Retorno, xMotivo_Retorno = @xMotivo_Retorno, " & vbCrLf & "DataHoraAtualizacao = @DataHoraAtualizacao, nProt = @nProt, dhRegEvento = @dhRegEvento" & vbCrLf & "where serie_nfe = @serie_nfe and   numero_nfe = @numero_nfe and status_nfe = 'Solicitado'" & vbCrLf & vbCrLf


                        ' con, Cmd and dr are module-level fields, so this replaces whatever
                        ' connection and command they held before.
                        con = New SqlConnection(strCon)
                        Cmd = New SqlCommand(strCmdSalvarcorrecao, con)
                        ' The single @status_nfe parameter fills both status_nfe and Sistuacao_nfe
                        ' with the same value.
                        Cmd.Parameters.AddWithValue("@status_nfe", Situacao_Venda)
                        Cmd.Parameters.AddWithValue("@motivo_nfe", motivo_nfe_informado & "")
                        Cmd.Parameters.AddWithValue("@Xml_Nfe_Retorno", texto_autorizado)
                        Cmd.Parameters.AddWithValue("@xMotivo_Retorno", RetornoEvento & "")
                        Cmd.Parameters.AddWithValue("@DataHoraAtualizacao", DataAtual)
                        ' numero_protocolo stays empty if the reply had no nProt.
                        Cmd.Parameters.AddWithValue("@nProt", numero_protocolo)
                        Cmd.Parameters.AddWithValue("@dhRegEvento", DataRegistroEvento)
                        ' Appending "" turns a Nothing value into an empty string before it is
                        ' bound.
                        Cmd.Parameters.AddWithValue("@serie_nfe", serie_nfe & "")
                        Cmd.Parameters.AddWithValue("@numero_nfe", numero_nfe & "")
                        Try
                            con.Open()

                            ' The UPDATE runs when ExecuteReader is called. The reader is left in
                            ' the shared dr field, and the Finally closes the connection. On
                            ' failure, Exit Sub leaves the wait loop at once, shown as Falha, and
                            ' the Finally still runs.
                            dr = Cmd.ExecuteReader()

                        Catch ex As Exception
                            Status_FuncaoNFCe = "Falha"
                            Exit Sub
                        Finally
                            con.Close()
                        End Try

                    Else
                        ' Expired or error-file case: the row becomes 'Erro', and only
                        ' xMotivo_Retorno and DataHoraAtualizacao change along with the status.
                        Dim DataHora As String = Now.ToString("yyyyMMddHHmmss")
                        Dim DataAtual As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
                        Dim CodigoEmpresa As String = My.Settings.Codigo_Empresa_Titular
                        Dim nomeInstalacao As String = " pc: " & nomePc & " data e hora: " & Now.ToString("dd/MM/yyyy HH:mm:ss")

                        ' When no text was gathered from a reply or error file, a fixed expiry
                        ' message is stored instead.
                        If RetornoEvento = "" Then
                            RetornoEvento = "Tempo de retorno Expirou, verifique os dados da nota e tente novamente!"
                        Else
                            RetornoEvento = Editar_Texto.Texto_Normal_BelsaRiaPedido(RetornoEvento)
                        End If

                        ' The status is the literal 'Erro' here rather than a parameter. The same
                        ' 'Solicitado' filter keeps this update away from a row that is already
                        ' settled.
                        Dim strCmdErroCorrecao As String = vbCrLf & "update tblNFe_CartaCorrecao set status_nfe = 'Erro', Sistuacao_nfe = 'Erro', xMotivo_Retorno = @xMotivo_Retorno," & vbCrLf & "DataHoraAtualizacao = @DataHoraAtualizacao" & vbCrLf & "where serie_nfe = @serie_nfe and   numero_nfe = @numero_nfe and status_nfe = 'Solicitado'" & vbCrLf
                        con = New SqlConnection(strCon)
                        Cmd = New SqlCommand(strCmdErroCorrecao, con)
                        Cmd.Parameters.AddWithValue("@xMotivo_Retorno", RetornoEvento & "")
                        Cmd.Parameters.AddWithValue("@DataHoraAtualizacao", DataAtual)
                        Cmd.Parameters.AddWithValue("@serie_nfe", serie_nfe & "")
                        Cmd.Parameters.AddWithValue("@numero_nfe", numero_nfe & "")
                        Try
                            con.Open()

                            ' Same pattern as the other branch: ExecuteReader runs the update, the
                            ' reader is left in dr, and Finally closes the connection.
                            dr = Cmd.ExecuteReader()

                        Catch ex As Exception
                            Status_FuncaoNFCe = "Falha"
                            Exit Sub
                        Finally
                            con.Close()
                        End Try
                    End If
                Catch ex As Exception
                End Try
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "LimparCliente"
    ''' <summary>
    ''' Resets the module's sale and customer fields so the next sale starts empty. Any exception is
    ''' swallowed.
    ''' </summary>
    Private Sub Limpartela()
        Try
            motivo_nfe = ""
            CodigoRetorno = ""
            CodigoVenda = ""
            txtCodigoCliente = ""
            txtXML_NFCe = ""
            Impressao = ""
            txtChaveAcesso = ""
            NumeroNFCe = ""
            txtserie = ""
            Cpf_Cnpj = ""
            IE_Cliente = ""
            Codigto_Cliente = ""
            Nome_Cliente = ""
            Rua = ""
            numero = ""
            Cidade = ""
            Cep = ""
            Estado = ""
            Bairro = ""
            Complamento = ""
            fone = ""

            ' Money fields go back to the string "0", not to empty.
            ValorTotalCupom = "0"
            ValorAReceber = "0"
            tipoRecebimento = ""
            ValorDesconto = "0"
            ValorAcrescimo = "0"

        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Mudar Status Nfce"
    ''' <summary>
    ''' Moves one sale from sat 'Rei' back to 'Nao'. Rows in any other sat state are left alone, and
    ''' when nothing matches, nothing changes.
    ''' </summary>
    Private Sub MudarStatusEmissao(ByVal Codigo_Venda)
        Try
            ' With a single parameter, IN (@CodigoVenda) compares against one value: the whole
            ' Codigo_Venda string is bound as one item.
            strCmdSalvar = vbCrLf & "update tblGeradoXmlVenda set sat = 'Nao' where CodigoVenda in (@CodigoVenda) and sat in ('Rei')" & vbCrLf


            con = New SqlConnection(strCon)

            Cmd = New SqlCommand(strCmdSalvar, con)
            Cmd.Parameters.AddWithValue("@CodigoVenda", Codigo_Venda & "")

            ' A newly created SqlConnection starts closed, so this check always leads to Open.
            If con.State = ConnectionState.Open Then

            Else
                con.Open()
            End If
            Cmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Failure is reported only through the shared Status_FuncaoNFCe field. No exception
            ' reaches the caller.
            Status_FuncaoNFCe = "Falha"
        Finally
            ' Dispose in the Finally releases the connection even when the update fails, which
            ' shows as Falha.
            con.Dispose()

        End Try
    End Sub

    ''' <summary>
    ''' Same as MudarStatusEmissao but for sat 'Cred', and it also sets ContadorEnvio to '1' on the
    ''' same row.
    ''' </summary>
    Private Sub MudarStatusCrediario(ByVal Codigo_Venda)
        Try
            strCmdSalvar = vbCrLf & "update tblGeradoXmlVenda set sat = 'Nao', ContadorEnvio = '1' " & vbCrLf & "where CodigoVenda in (@CodigoVenda) and sat in ('Cred')" & vbCrLf


            con = New SqlConnection(strCon)
            Cmd = New SqlCommand(strCmdSalvar, con)
            Cmd.Parameters.AddWithValue("@CodigoVenda", Codigo_Venda & "")

            If con.State = ConnectionState.Open Then

            Else
                con.Open()
            End If
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Status_FuncaoNFCe = "Falha"
        Finally
            ' Dispose runs even when Open or the update threw, in which case Status_FuncaoNFCe
            ' already holds "Falha".
            con.Dispose()

        End Try
    End Sub
#End Region


End Module
