' Polls the UniNFe exchange folders for up to about 60 seconds for the outcome of the current
' NFC-e, which is identified by Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe. Each pass reads XML
' returns in the Retorno folder and keeps only those whose access key matches. It backs them up,
' records the status code and deletes them. Once code 100 is seen, the signed and processed XMLs
' go to SalvarXML_Assinada and SalvarXML_Retorno and are moved into the BackupAutorizado month
' folder. The same pass clears num-lot and .err returns and files in the Erro folder, and results
' reach callers through module-level state such as CodigoRetorno, MensagemRetorno,
' txtMensagemUniNFe and RetornoUniNFe.
Imports System.IO
Imports System.Xml

Partial Module FuncoesNFCe_UniNFe_TempoBusca

    ''' <summary>
    ''' Repeats full scans of the folders with no pause between passes. It stops when both
    ''' authorized XMLs have been saved, when an .err file for the key has been handled, or when the
    ''' 60-second deadline has passed. Every exception is caught here or in an inner block, and the
    ''' Finally clause resets ContadorEmissao whatever the outcome.
    ''' </summary>
    Private Sub ConcultarStatusNFCe()

        Try

            ' ContadorEmissao is shared module state; it holds the elapsed-time reading written at
            ' the end of each pass and is zeroed again in Finally.
            ContadorEmissao = 0

            ' The whole polling loop is bounded by this instant, fixed once at entry: a call that
            ' starts at second 0 stops after the first pass that ends past second 60.
            Dim DataHoraLimitePesquisarPastas As DateTime = Now.AddSeconds(60)
            Dim PesquisarPastasArquivos As String = "Sim"

            Dim ContarPastasArquivos As DateTime = Now.AddSeconds(60)

            Dim MensagemPastasRetorno As String = ""
            Dim MensagemPastasRetornoErro As String = ""

            Dim ContadorXML_Assinada As Integer = 0
            Dim ContadorXML_Retorno As Integer = 0
            Dim ContadorPastas As Integer = 0

            Dim DataHoraAtual As DateTime = Now

            ' Format gives a four-digit year followed by a two-digit month, so each month's
            ' authorized files land in their own subfolder under every root built below.
            Dim DataHoraAtual_AnoMes As String = DataHoraAtual.ToString("yyyyMM")

            ' Each folder is ensured before the loop, so later Save and DeleteFile calls do not
            ' fail on a missing directory.
            Dim varPastaXMLENVIADO_PorAno As String = My.Settings.PastaUniNFeCNPJ & "\Enviado\" & "Autorizados\" & DataHoraAtual_AnoMes
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(varPastaXMLENVIADO_PorAno)

            Dim varPastaBackupXMLEnviado_PorAno As String = My.Settings.PastaUniNFeBackup & "\" & "Autorizados\" & DataHoraAtual_AnoMes
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(varPastaBackupXMLEnviado_PorAno)

            Dim PastaEnviadoAutorizado As String = My.Settings.PastaUniNFeCNPJ & "\" & "BackupAutorizado\" & DataHoraAtual_AnoMes
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(PastaEnviadoAutorizado)


            Dim varPastaXMLRETORNO As String = My.Settings.PastaUniNFeCNPJ & "\Retorno"
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(varPastaXMLRETORNO)

            Dim varPastaBackupXMLRETORNO As String = My.Settings.PastaUniNFeCNPJ & "\" & "BackupRetorno"
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(varPastaBackupXMLRETORNO)

            Dim varPastaXMLErro As String = My.Settings.PastaUniNFeCNPJ & "\Erro"
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(varPastaXMLErro)

            Dim varPastaBackupXMLErro As String = My.Settings.PastaUniNFeCNPJ & "\" & "BackupErro"
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(varPastaBackupXMLErro)

            Dim Filtrar_XML As String = "*.xml"

            Dim varArquivo As String
            Dim varArquivoRetornoCancelado As String

            varArquivo = NumeroNFCe & "-eve.xml"
            varArquivoRetornoCancelado = NumeroNFCe & "-procEventoNFe.xml"

            ' The flag is a string rather than a Boolean; any value other than "Sim" ends the
            ' loop, and the code uses an empty string for that.
            Do While PesquisarPastasArquivos = "Sim"

                'Lista arquivos XML
                Dim lstFiles As List(Of IO.FileInfo) = LocalizarArquivos(varPastaXMLRETORNO, System.IO.SearchOption.TopDirectoryOnly, Filtrar_XML)

                ' The Retorno folder can hold returns for several documents, so each file is
                ' opened and checked against the current access key before anything is done with
                ' it.
                For Each Arquivo As IO.FileInfo In lstFiles

                    Try
                        ' RetornoUniNFe keeps growing with every file name seen on every pass, so
                        ' a file left in place is appended again each time the loop repeats.
                        RetornoUniNFe = RetornoUniNFe & Arquivo.Name & vbNewLine

                        Dim varCaminhoArquivoPastaRetorno As String = varPastaXMLRETORNO & "\" & Arquivo.Name
                        Dim varCaminhoArquivoPastaBackupRetomo As String = varPastaBackupXMLRETORNO & "\" & Arquivo.Name

                        Dim NomeArquivo As String = Arquivo.Name
                        Dim ExtensaoArquivo As String = Arquivo.Extension

                        ' Loaded before the inner Try, so a file that is not well-formed XML goes
                        ' straight to the outer Catch, which stores the exception text in
                        ' MensagemRetorno.
                        Dim doc As XElement = XElement.Load(varCaminhoArquivoPastaRetorno)
                        Try
                            MensagemRetorno = ""
                            Dim MensagemRetornoErro As String = ""
                            Dim RetornoAutorizado As String = ""

                            Dim ReadXML As XmlTextReader = New XmlTextReader(varCaminhoArquivoPastaRetorno)

                            Dim getXML As ArrayList = New ArrayList()

                            ' Replace removes the extension wherever it occurs in the name, not
                            ' just at the end.
                            Dim tempTexto As String = NomeArquivo.Replace(ExtensaoArquivo, "")

                            Dim nodeAtributo As String = ""

                            ' Everything after the first dash becomes the file type:
                            ' "35123-pro-rec.xml" gives "35123-pro-rec", which splits into
                            ' "35123", "pro" and "rec" and is rejoined as "pro-rec".
                            Dim spliter As String() = tempTexto.Split("-"c)

                            Dim position As Integer = 0
                            Dim Tipo_FunDom_XML As String = ""

                            For Each valor As String In spliter

                                Dim item = valor
                                If position > 0 Then

                                    If Tipo_FunDom_XML = "" Then
                                        Tipo_FunDom_XML = item
                                    Else
                                        Tipo_FunDom_XML = Tipo_FunDom_XML & "-" & item
                                    End If

                                End If
                                position += 1

                            Next

                            ' This branch only walks the root's child nodes and acts on none of
                            ' them; every other type falls through to the status check.
                            If Tipo_FunDom_XML = "pro-rec_naousarporenquando" Then

                                Dim doc2 As XElement = XElement.Load(varCaminhoArquivoPastaRetorno)

                                Dim str As String = doc2.ToString()

                                ' PROVIDE THE XML STRING TO FILL THE DOCUMENT.
                                Dim doc3 As XmlDocument = New XmlDocument()
                                doc3.LoadXml(str)

                                Dim nodes As XmlNode
                                nodes = doc3.DocumentElement

                                For Each node As XmlNode In nodes.ChildNodes

                                    Dim nome As String = node.Name
                                    Dim innerText As String = node.InnerText
                                    Dim innerXML As String = node.InnerXml
                                    Dim tipo As String = CStr(node.NodeType)
                                    Dim localNome As String = node.LocalName

                                    If nome = "NFe" Then

                                    End If

                                Next

                            Else

                                ' RetornoAutorizado was just set to empty for this file, so each
                                ' file reaches the status parsing.
                                If RetornoAutorizado = "" Then
                                    'Verificar Status da NFC-e
                                    Dim ReadXML_Status As XDocument = XDocument.Load(varCaminhoArquivoPastaRetorno)

                                    ' Elements of an XDocument yields its single root, so this
                                    ' loop runs once and flattens the whole document.
                                    Dim elementos As IEnumerable(Of XElement) = ReadXML_Status.Elements

                                    For Each node As XElement In elementos

                                        Dim temp As String = node.ToString
                                        ' Tags are turned into pipe-separated text for the parsers
                                        ' below: "<cStat>100</cStat>" becomes "cStat|100|cStat|".
                                        ' The namespace declaration and URI are then removed so
                                        ' they do not appear in the text.
                                        temp = temp.Replace("</", "|")
                                        temp = temp.Replace(">", "|")
                                        temp = temp.Replace("<", "")
                                        temp = temp.Replace(" xmlns=", "")
                                        temp = temp.Replace("http://www.portalfiscal.inf.br/nfe", "")

                                        temp = temp.TrimStart
                                        If MensagemRetorno = "" Then
                                            MensagemRetorno = temp
                                        Else
                                            MensagemRetorno = MensagemRetorno & vbNewLine & temp
                                        End If

                                    Next

                                    ' Returns that belong to another access key are left untouched
                                    ' in Retorno and are seen again on the next pass.
                                    Dim ChaveAcessoRetorno As String = LerRetornoMesmaChave(MensagemRetorno)

                                    If ChaveAcessoRetorno = Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe Then
                                        Try
                                            ' A failed backup copy is ignored, so the status is
                                            ' still read and the return file is still deleted
                                            ' afterwards.
                                            doc.Save(varCaminhoArquivoPastaBackupRetomo)
                                        Catch ex As Exception

                                        End Try

                                        'Ler Arquivo
                                        RetornoAutorizado = LerRetornoUniNFe(MensagemRetorno)

                                        ' CodigoRetorno is module-level and is also read after
                                        ' this loop to decide whether to collect the authorized
                                        ' XMLs.
                                        CodigoRetorno = CodigoRetornoUniNFe(MensagemRetorno)


                                        ' Only code 100 counts as success; any other code is
                                        ' logged with the file name on the first line of the
                                        ' message.
                                        If CodigoRetorno = "100" Then
                                            txtMensagemUniNFe = "Emitida com Sucesso!"

                                        Else

                                            funcoesNfe.RegistrarRetornoErroNFCe("", "", "", "", "", Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe, NomeArquivo & vbNewLine & RetornoAutorizado, "", "", "", "", "Erro")

                                        End If
                                        Try
                                            ' Deleting the matched return stops it from being
                                            ' parsed again on the next pass.
                                            My.Computer.FileSystem.DeleteFile(varPastaXMLRETORNO & "\" & Arquivo.Name)
                                        Catch ex As Exception

                                        End Try

                                    End If
                                End If

                            End If

                        Catch ex As Exception

                        End Try

                    Catch ex As Exception
                        MensagemRetorno = ex.ToString
                    End Try

                Next

                ' Collection of the authorized files starts only after a success code has been
                ' seen, and is retried on each pass until both files are present.
                If CodigoRetorno = "100" Then

                    Dim ContagemXML_Assinada As Integer = 0
                    Dim ContagemXML_Retorno As Integer = 0

                    Try

                        ' The signed XML is looked for under the backup root's Autorizados month
                        ' folder, keyed as accesskey-nfe.xml.
                        Dim varArquivoXML_Assinada As String = varPastaBackupXMLEnviado_PorAno & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml"
                        Dim SN_XML_Assinada_Salvo As New IO.FileInfo(varArquivoXML_Assinada)

                        If SN_XML_Assinada_Salvo.Exists Then
                            Try
                                ' The counters make each Salvar call run at most once per call of
                                ' this method, even though the loop may see the file on many
                                ' passes.
                                If ContadorXML_Assinada = 0 Then
                                    ContadorXML_Assinada += 1
                                    SalvarXML_Assinada(varArquivoXML_Assinada)
                                    ContadorPastas += 1
                                End If

                            Catch ex As Exception

                            End Try
                        End If

                        Dim varArquivoXML_Retorno As String = varPastaBackupXMLEnviado_PorAno & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-procNFe.xml"
                        Dim SN_XML_Retorno_Salvo As New IO.FileInfo(varArquivoXML_Retorno)

                        If SN_XML_Retorno_Salvo.Exists Then
                            Try
                                If ContadorXML_Retorno = 0 Then
                                    ContadorXML_Retorno += 1
                                    ContadorPastas += 1
                                    SalvarXML_Retorno(varArquivoXML_Retorno)
                                End If

                                ' ContadorPastas reaches 2 only after both the signed and the
                                ' processed XML were handed off. This check runs only when the
                                ' processed file exists, so the loop keeps polling until it
                                ' appears or time runs out.
                                If ContadorPastas >= 2 Then
                                    PesquisarPastasArquivos = ""
                                End If

                            Catch ex As Exception

                            End Try
                        End If

                    Catch ex As Exception

                    End Try


                    Try

                        ' A second copy under the UniNFe Enviado\Autorizados month folder is
                        ' moved, not copied: it is re-saved into BackupAutorizado and then
                        ' deleted.
                        Dim varArquivoXML_Assinada As String = varPastaXMLENVIADO_PorAno & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml"
                        Dim SN_XML_Assinada_Salvo As New IO.FileInfo(varArquivoXML_Assinada)

                        If SN_XML_Assinada_Salvo.Exists Then
                            Dim varPastaBackupXMLEnviado_Salvo_Enviado As String = PastaEnviadoAutorizado & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml"

                            ' The file is written back through XElement rather than copied byte
                            ' for byte, so its formatting may differ from the source.
                            Dim ReadXML_Retorno As XElement = XElement.Load(varArquivoXML_Assinada)
                            ReadXML_Retorno.Save(varPastaBackupXMLEnviado_Salvo_Enviado)
                            My.Computer.FileSystem.DeleteFile(varArquivoXML_Assinada)
                        End If

                        Dim varArquivoXML_Retorno As String = varPastaXMLENVIADO_PorAno & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-procNFe.xml"
                        Dim SN_XML_Retorno_Salvo As New IO.FileInfo(varArquivoXML_Retorno)

                        If SN_XML_Retorno_Salvo.Exists Then
                            Dim varPastaBackupXMLEnviado_Salvo_Enviado As String = PastaEnviadoAutorizado & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-procNFe.xml"

                            Dim ReadXML_Retorno As XElement = XElement.Load(varArquivoXML_Retorno)
                            ReadXML_Retorno.Save(varPastaBackupXMLEnviado_Salvo_Enviado)
                            My.Computer.FileSystem.DeleteFile(varArquivoXML_Retorno)
                        End If

                    Catch ex As Exception

                    End Try

                End If


                ' The file list is used only to repeat the check; each iteration looks for the
                ' same accesskey-num-lot.xml path.
                Dim lstFiles_num_lot As List(Of IO.FileInfo) = LocalizarArquivos(varPastaXMLRETORNO, System.IO.SearchOption.TopDirectoryOnly, ".xml")

                For Each Arquivo As IO.FileInfo In lstFiles_num_lot

                    Try

                        Dim varArquivoRetorno_ENVIADO As String = varPastaXMLRETORNO & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-num-lot.xml"
                        Dim varArquivoRetorno_BacupRetornoEnviado As String = varPastaBackupXMLRETORNO & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-num-lot.xml"

                        If System.IO.File.Exists(varArquivoRetorno_ENVIADO) Then

                            Dim Conteudotexto_RetoE As String = ""
                            ' The content is read into a local before the file is deleted; nothing
                            ' else in this method uses it.
                            Using sr As StreamReader = File.OpenText(varArquivoRetorno_ENVIADO)
                                Conteudotexto_RetoE = sr.ReadToEnd()
                            End Using

                            My.Computer.FileSystem.DeleteFile(varArquivoRetorno_ENVIADO)

                        Else

                        End If

                    Catch ex As Exception

                    End Try

                Next

                ' As with num-lot, every listed file triggers a check of the same
                ' accesskey-nfe.err path, so only that one error file is processed.
                Dim lstFiles_Erro As List(Of IO.FileInfo) = LocalizarArquivos(varPastaXMLRETORNO, System.IO.SearchOption.TopDirectoryOnly, ".err")

                For Each Arquivo As IO.FileInfo In lstFiles_Erro

                    Try

                        Dim varArquivoRetornoErro_ENVIADO As String = varPastaXMLRETORNO & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.err"
                        Dim varArquivoRetornoErro_BacupRetornoEnviado As String = varPastaBackupXMLRETORNO & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.err"

                        Dim NomeArquivo As String = Arquivo.Name

                        If System.IO.File.Exists(varArquivoRetornoErro_ENVIADO) Then

                            Using sr As StreamReader = File.OpenText(varArquivoRetornoErro_ENVIADO)
                                ConteudotextoErro = sr.ReadToEnd()
                            End Using

                            ' NomeArquivo is the name of the listed file, which is not necessarily
                            ' the key's .err file read above.
                            ConteudotextoErro = NomeArquivo & vbNewLine & ConteudotextoErro

                            funcoesNfe.RegistrarRetornoErroNFCe("", "", "", "", "", Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe, ConteudotextoErro, "", "", "", "", "Erro")

                            Try

                                ' The copy takes the listed name plus ".err", so "x-nfe.err" is
                                ' written as "x-nfe.err.err" in the backup error folder.
                                Dim sw As New System.IO.StreamWriter(My.Settings.PastaUniNFeBackupErro & "\" & NomeArquivo & ".err")
                                sw.WriteLine(ConteudotextoErro)
                                sw.Close()

                            Catch ex As Exception

                            End Try

                            My.Computer.FileSystem.DeleteFile(varArquivoRetornoErro_ENVIADO)
                            ' An error return for this key is final, so the loop ends after the
                            ' current pass.
                            PesquisarPastasArquivos = ""

                        Else

                        End If

                    Catch ex As Exception

                    End Try
                Next

                ' Each listed file again leads to the same accesskey-nfe.xml path. If that file is
                ' missing, Load throws and the outer Catch skips the iteration.
                Dim lstFilesErro As List(Of IO.FileInfo) = LocalizarArquivos(varPastaXMLErro, System.IO.SearchOption.TopDirectoryOnly, Filtrar_XML)

                For Each Arquivo As IO.FileInfo In lstFilesErro
                    Try

                        ConteudotextoErro = ""

                        Dim varArquivoXMLErro_ENVIADO As String = varPastaXMLErro & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml"
                        Dim varArquivoXMLErro_ENVIADOBACKUP As String = varPastaBackupXMLErro & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml"

                        ' The backup is saved before the delete, so a failed save leaves the
                        ' original in Erro.
                        Dim doc As XElement = XElement.Load(varArquivoXMLErro_ENVIADO)

                        Try

                            doc.Save(varArquivoXMLErro_ENVIADOBACKUP)

                            My.Computer.FileSystem.DeleteFile(varPastaXMLErro & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml")

                        Catch ex As Exception

                        End Try

                    Catch ex As Exception

                    End Try

                Next

                Dim DataHoraAtualFinal As DateTime = Now

                ' Measured against the deadline, not the start, so the value is negative while
                ' time remains: 15 seconds into the call it reads -45.000000.
                Dim span As TimeSpan = DataHoraAtualFinal.Subtract(DataHoraLimitePesquisarPastas)
                ContadorEmissao = span.TotalSeconds.ToString("0.000000")


                'Verificar Tempo para retornar ao Inicio do Sistema
                If DataHoraLimitePesquisarPastas < Now Then
                    ' Checked after a full pass, so the last pass may end slightly after the
                    ' 60-second limit.
                    PesquisarPastasArquivos = ""
                End If

            Loop

        Catch ex As Exception

        Finally
            ' Runs on normal exit and after a caught exception alike, so the next call starts from
            ' zero.
            ContadorEmissao = 0
        End Try
    End Sub
End Module
