' Polls the UniNFe exchange folders for up to 60 seconds to learn the outcome of the current
' NFC-e, identified by Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe, and records it. Each pass reads
' XML replies in Retorno and flattens them into pipe-separated text. For replies carrying this
' key, it pulls chNFe, cStat, xMotivo and nProt out with the text parsers below. A code of 100
' leads to saving and archiving the authorized -nfe and -procNFe files, while other codes and .err
' files are registered as errors through funcoesNfe. Results travel between steps in module-level
' fields (CodigoRetorno, nProt_NFe, MensagemRetorno, ConteudotextoErro), so each parser must run
' before its field is read. If the loop ends without both authorized files saved, the note's row
' in tblNFe is set to 'Erro'.
Imports System.Xml
Imports System.IO
Imports System.Data.SqlClient

Partial Module FuncoesNFCe_UniNFe_TempoBusca

    ''' <summary>
    ''' Runs passes back to back with no delay until both authorized files are saved, an error file
    ''' for this key is consumed, or 60 seconds pass; DataHoraAtualizacao_ is only handed on to
    ''' RegistrarRetornoErroNFe.
    ''' </summary>
    Private Sub ConcultarStatusNFe(ByVal DataHoraAtualizacao_ As Object)
        Try
            ' ContadorEmissao is rewritten at the end of every pass with the seconds left relative
            ' to the deadline, and the Finally block puts it back to 0.
            ContadorEmissao = 0
            ' The deadline is fixed once and checked only at the end of a pass, so a pass that
            ' starts before it always runs to completion.
            Dim Timeout_UniNFe As Date = Now.AddSeconds(60)
            ' Setting Rodando to "" anywhere does not stop the current pass; the remaining steps
            ' still run and the While test ends the loop afterwards.
            Dim Rodando As String = "Sim"
            Dim Timeout_Evento As Date = Now.AddSeconds(60)

            Dim Msg As String = ""
            Dim msgErro As String = ""
            Dim containerNFe_Autorizada As Integer = 0
            Dim containerNFe_procNFe As Integer = 0
            Dim ContainerTotal As Integer = 0

            Dim DataNow As Date = Now
            ' Now is read once, so every month folder used in this call is the same six-digit
            ' year-and-month name, even if the clock crosses into a new month during the 60
            ' seconds.
            Dim PastaMes As String = DataNow.ToString("yyyyMM")

            Dim Diretorio_nfe As String = My.Settings.PastaUniNFeCNPJ & "\Enviado\Autorizados\" & PastaMes
            ' All seven folders are created or opened before the loop, so the later GetFiles calls
            ' and saves do not fail on a missing directory.
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(Diretorio_nfe)

            Dim Diretorio_nfe_backup As String = My.Settings.PastaUniNFeBackup & "\Autorizados\" & PastaMes
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(Diretorio_nfe_backup)

            Dim Diretorio_nfe_BackupAutorizado As String = My.Settings.PastaUniNFeCNPJ & "\BackupAutorizado\" & PastaMes
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(Diretorio_nfe_BackupAutorizado)

            Dim Diretorio_nfe_Retorno As String = My.Settings.PastaUniNFeCNPJ & "\Retorno"
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(Diretorio_nfe_Retorno)

            Dim Diretorio_nfe_BackupRetorno As String = My.Settings.PastaUniNFeCNPJ & "\BackupRetorno"
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(Diretorio_nfe_BackupRetorno)

            Dim Diretorio_nfe_Erro As String = My.Settings.PastaUniNFeCNPJ & "\Erro"
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(Diretorio_nfe_Erro)

            Dim Diretorio_nfe_BackupErro As String = My.Settings.PastaUniNFeCNPJ & "\BackupErro"
            Criar_Pasta_Uso_Sistema.ConferirPasta_Criar_OU_Abrir_Pasta(Diretorio_nfe_BackupErro)

            Dim buscarArquivo As String = "*.xml"
            Dim buscarArquivoEventos As String = Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-eve.xml"

            Dim nomeArquivoEvento As String = Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-procEventoNFe.xml"

            ' Only the success block sets StatusNFe, to "Autorizado"; while it stays empty, the
            ' note is marked as Erro after the loop.
            Dim StatusNFe As String = ""
            While Rodando = "Sim"
                '//Listar Todos os Arquivos Do Diretório de Retorno
                Dim files As List(Of FileInfo) = LocalizarArquivos(Diretorio_nfe_Retorno, SearchOption.TopDirectoryOnly, buscarArquivo)
                '//Mover Todos os Arquivos Listados
                For Each arquivoretorno As FileInfo In files
                    Try
                        ' RetornoUniNFe is module-level and keeps growing with every reply name
                        ' seen, across passes and for any key, including files that are later left
                        ' in place.
                        RetornoUniNFe = RetornoUniNFe + arquivoretorno.Name & vbNewLine
                        Dim localRetorno As String = Diretorio_nfe_Retorno & "\" & arquivoretorno.Name
                        Dim Backup_localRetorno As String = Diretorio_nfe_BackupRetorno & "\" & arquivoretorno.Name
                        Dim RetornoName As String = arquivoretorno.Name
                        Dim RetornoExt As String = arquivoretorno.Extension

                        ' The reply is parsed outside the inner Try, so malformed XML reaches the
                        ' outer Catch, which stores the exception text in MensagemRetorno and
                        ' leaves the file in Retorno to be read again next pass.
                        Dim procNFeRetorno = XElement.Load(localRetorno)
                        Try
                            MensagemRetorno = ""
                            Dim Retorno As String = ""
                            Dim RetornoBrasil As String = ""
                            Dim Lista As ArrayList
                            Dim txt As XmlTextReader
                            txt = New XmlTextReader(localRetorno)
                            Lista = New ArrayList()
                            ' Replace removes every ".xml" in the name, not only the extension.
                            Dim Arquivo As String = RetornoName.Replace(RetornoExt, "")

                            Dim StrRetorno As String = ""
                            ' Drops the first dash-separated part (the key) and rejoins the rest;
                            ' for example "123-pro-rec.xml" gives Mat {"123","pro","rec"} and
                            ' Validar "pro-rec".
                            Dim Mat() As String = Arquivo.Split("-")
                            Dim contador As Integer = 0
                            Dim Validar As String = ""
                            Dim txtValidar As String
                            For Each txtValidar In Mat
                                Dim txtTag As String = txtValidar
                                If contador > 0 Then
                                    If Validar = "" Then
                                        Validar = txtTag
                                    Else
                                        Validar += "-" & txtTag
                                    End If
                                End If
                                contador += 1
                            Next

                            ' Only a name whose suffix is exactly this text takes this branch,
                            ' which walks the root's children without acting on them; every other
                            ' reply goes to the Else branch.
                            If Validar = "pro-rec_naousarporenquando" Then
                                Dim procNFe = XElement.Load(localRetorno)
                                Dim nfeCorpo As String = procNFe.ToString
                                Dim nfeDoc As New XmlDocument()
                                nfeDoc.LoadXml(nfeCorpo)
                                Dim Retorno_nfeDoc As XmlElement = nfeDoc.DocumentElement

                                For Each Retorno_node As XmlNode In Retorno_nfeDoc.ChildNodes
                                    Dim collectionName As String = Retorno_node.Name
                                    Dim collectionValue As String = Retorno_node.InnerText
                                    Dim collectionValue2 As String = Retorno_node.InnerXml
                                    Dim collectionValue3 As String = Retorno_node.NodeType
                                    Dim collectionValue4 As String = Retorno_node.LocalName
                                    If collectionName = "NFe" Then
                                    End If
                                Next
                            Else
                                ' Retorno is still empty at this point, so this branch always runs
                                ' when reached.
                                If Retorno = "" Then
                                    Dim Ret = XDocument.Load(localRetorno)
                                    ' XDocument.Elements yields just the root, whose ToString
                                    ' gives the whole indented tree, one element per line.
                                    Dim ElementoCorrente As IEnumerable(Of XElement) = Ret.Elements()
                                    For Each no As XElement In ElementoCorrente
                                        Dim txtRet As String = no.ToString
                                        ' Flattens tags into pipe-separated fields; for example
                                        ' the indented line "  <cStat>100</cStat>" becomes "
                                        ' cStat|100|cStat|", which the parsers below split on "|".
                                        txtRet = txtRet.Replace("</", "|")
                                        txtRet = txtRet.Replace(">", "|")
                                        txtRet = txtRet.Replace("<", "")
                                        txtRet = txtRet.Replace(" xmlns=", "")
                                        txtRet = txtRet.Replace("http://www.portalfiscal.inf.br/nfe", "")
                                        txtRet = txtRet.TrimStart
                                        If MensagemRetorno = "" Then
                                            MensagemRetorno = txtRet
                                        Else
                                            MensagemRetorno = MensagemRetorno & vbNewLine & txtRet
                                        End If
                                    Next
                                    ' A reply is handled only when it carries exactly one chNFe
                                    ' equal to the current key; replies for other notes stay in
                                    ' Retorno for whichever call is waiting on them.
                                    Dim ChaveRetorno As String = LerRetornoMesmaChave(MensagemRetorno)
                                    If ChaveRetorno = Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe Then
                                        Try
                                            ' A copy is kept in BackupRetorno before processing,
                                            ' and a failed save is ignored so the reply is still
                                            ' handled.
                                            procNFeRetorno.Save(Backup_localRetorno)
                                        Catch ex As Exception
                                        End Try
                                        ' RetornoBrasil is the readable "Codigo: ..." and motive
                                        ' text used only in the error record.
                                        RetornoBrasil = LerRetornoUniNFe(MensagemRetorno)
                                        ' CodigoRetorno is module-level; the NF-e block clears
                                        ' it before each note, so it stays empty until a matching
                                        ' file is read, and the last matching file in a pass
                                        ' decides it.
                                        CodigoRetorno = CodigoRetornoUniNFe(MensagemRetorno)

                                        ' For any code other than 100, the error record is built
                                        ' with nProt_NFe, which CodigoRetornoUniNFe has just set
                                        ' if the reply had an nProt line; otherwise it keeps the
                                        ' value from an earlier read.
                                        If CodigoRetorno = "100" Then
                                            txtMensagemUniNFe = "Emitida com Sucesso!"
                                        Else
                                            '// ADICIONAR O RETORNO
                                            Dim DataEntrada As String = ""
                                            Dim HoraEntrada As String = ""
                                            Dim DataSaida As String = ""
                                            Dim HoraSaida As String = ""
                                            Dim DataRetorno As String = ""
                                            Dim chaveAcesso As String = Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe
                                            Dim nProtocolo_Retorno As String = nProt_NFe
                                            Dim CST As String = ""
                                            Dim Origem As String = ""
                                            Dim Tipo As String = ""
                                            Dim StatusNota As String = "Erro"
                                            ' The reply's file name is put on the first line so
                                            ' the stored message shows which file produced it.
                                            Dim Retorno_BR As String = RetornoName & vbNewLine & RetornoBrasil
                                            funcoesNfe.RegistrarRetornoErroNFe(DataEntrada, HoraEntrada, DataSaida, HoraSaida, DataRetorno, chaveAcesso, Retorno_BR, nProtocolo_Retorno, CST, Origem, Tipo, StatusNota, DataHoraAtualizacao_)
                                        End If
                                        Try
                                            ' Deleting the matched reply stops it being processed
                                            ' again; if anything earlier in the inner Try throws,
                                            ' the silent Catch skips this and the file is retried
                                            ' on the next pass.
                                            My.Computer.FileSystem.DeleteFile(Diretorio_nfe_Retorno & "\" & arquivoretorno.Name)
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
                '//Mover Todos os Arquivos Listados

                If (CodigoRetorno = "100") Then
                    ' This block runs on every pass once CodigoRetorno is 100, even after the
                    ' reply file is gone, so authorized files that appear later in the backup
                    ' folder are still picked up.
                    Dim QuantProcNFe_NFe As Integer = 0
                    Dim QuantProcNFe_NFe_X As Integer = 0
                    Try
                        Dim Nome_nfe As String = Diretorio_nfe_backup & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml"
                        Dim Nome_nfe_Backup As New FileInfo(Nome_nfe)
                        If Nome_nfe_Backup.Exists Then
                            Try
                                ' The flags are local to this call, so each file is saved at most
                                ' once per call. The flag is set before the save runs, so a
                                ' throwing save is not retried, and ContainerTotal then cannot
                                ' reach 2 through this file.
                                If containerNFe_Autorizada = 0 Then
                                    containerNFe_Autorizada += 1
                                    SalvarNFe_Autorizada(Nome_nfe)
                                    ContainerTotal += 1
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        Dim Nome_procNFe As String = Diretorio_nfe_backup & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-procNFe.xml"
                        Dim Nome_procNFe_Backup As New FileInfo(Nome_procNFe)
                        If Nome_procNFe_Backup.Exists Then
                            Try
                                If containerNFe_procNFe = 0 Then
                                    containerNFe_procNFe += 1
                                    ContainerTotal += 1
                                    SalvarXML_NFe_Retorno(Nome_procNFe)
                                End If
                                ' The total reaches 2 only when both saves have run, possibly in
                                ' different passes; for example -nfe found in pass 1 gives 1, and
                                ' -procNFe found in pass 3 gives 2 and ends the loop.
                                If ContainerTotal >= 2 Then
                                    Rodando = ""
                                    StatusNFe = "Autorizado"
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        ' Each file is moved by loading it as XML, saving it to BackupAutorizado,
                        ' and deleting the original. If the -nfe move throws, the -procNFe move is
                        ' skipped until the next pass.
                        Dim Env_nfe As String = Diretorio_nfe & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml"
                        Dim Env_nfe_Backup As New FileInfo(Env_nfe)
                        If Env_nfe_Backup.Exists Then
                            Dim NFe_procNFe As String = Diretorio_nfe_BackupAutorizado & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml"
                            Dim procNFeEnv = XElement.Load(Env_nfe)
                            procNFeEnv.Save(NFe_procNFe)
                            My.Computer.FileSystem.DeleteFile(Env_nfe)
                        End If
                        Dim Env_procNFe As String = Diretorio_nfe & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-procNFe.xml"
                        Dim Env_procNFe_Backup As New FileInfo(Env_procNFe)
                        If Env_procNFe_Backup.Exists Then
                            Dim NFe_procNFe As String = Diretorio_nfe_BackupAutorizado & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-procNFe.xml"
                            Dim procNFeEnv = XElement.Load(Env_procNFe)
                            procNFeEnv.Save(NFe_procNFe)
                            My.Computer.FileSystem.DeleteFile(Env_procNFe)
                        End If
                    Catch ex As Exception
                    End Try
                End If

                ' ".xml" is normalized by LocalizarArquivos to the same "*.xml" pattern. The loop
                ' body ignores Lote, so the listing only gates the step: the key's -num-lot.xml is
                ' handled on the first iteration, and only while some XML is still in Retorno.
                Dim filesLote As List(Of FileInfo) = LocalizarArquivos(Diretorio_nfe_Retorno, SearchOption.TopDirectoryOnly, ".xml")
                '//Mover Todos os Arquivos Listados
                For Each Lote As FileInfo In filesLote
                    Try
                        Dim ArquivoLote As String = Diretorio_nfe_Retorno & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-num-lot.xml"
                        Dim ArquivoLoteBackup As String = Diretorio_nfe_BackupRetorno & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-num-lot.xml"
                        If System.IO.File.Exists(ArquivoLote) = True Then
                            Dim texto As String = ""
                            Using objReader As StreamReader = System.IO.File.OpenText(ArquivoLote)
                                texto = objReader.ReadToEnd()
                            End Using
                            ' Deleting the lot file keeps it from being listed and read again on
                            ' later passes.
                            My.Computer.FileSystem.DeleteFile(ArquivoLote)
                        Else
                        End If
                    Catch ex As Exception
                    End Try
                Next

                '//Mover Todos os Arquivos Listados
                Dim filesErr As List(Of FileInfo) = LocalizarArquivos(Diretorio_nfe_Retorno, SearchOption.TopDirectoryOnly, ".err")
                '//Mover Todos os Arquivos Listados
                For Each Lote As FileInfo In filesErr
                    Try
                        ' The current key's -nfe.err is checked first, whichever .err file is
                        ' being iterated, so the first iteration consumes it, under its own
                        ' name, and ends the run.
                        Dim ArquivoLote As String = Diretorio_nfe_Retorno & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.err"
                        Dim ArquivoLoteBackup As String = Diretorio_nfe_BackupRetorno & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.err"
                        Dim nameRetornoErr As String = Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.err"
                        If System.IO.File.Exists(ArquivoLote) = True Then
                            Using objReader As StreamReader = System.IO.File.OpenText(ArquivoLote)
                                ' ConteudotextoErro is module-level and is overwritten here, then
                                ' prefixed with the file name so the stored message identifies its
                                ' source.
                                ConteudotextoErro = objReader.ReadToEnd()
                            End Using
                            '//Descrição do Erro
                            ConteudotextoErro = nameRetornoErr & vbNewLine & ConteudotextoErro

                            Dim DataEntrada As String = ""
                            Dim HoraEntrada As String = ""
                            Dim DataSaida As String = ""
                            Dim HoraSaida As String = ""
                            Dim DataRetorno As String = ""
                            Dim chaveAcesso As String = Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe
                            Dim nProtocolo As String = nProt_NFe
                            Dim CST As String = ""
                            Dim Origem As String = ""
                            Dim Tipo As String = ""
                            Dim StatusNota As String = "Erro"
                            msgErro = ConteudotextoErro
                            ' The record passes the same empty date, CST, origin and type fields
                            ' as the reply path, with StatusNota "Erro".
                            funcoesNfe.RegistrarRetornoErroNFe(DataEntrada, HoraEntrada, DataSaida, HoraSaida, DataRetorno, chaveAcesso, msgErro, nProtocolo, CST, Origem, Tipo, StatusNota, DataHoraAtualizacao_)
                            Try
                                ' nameRetornoErr already ends in ".err", so the copy written to
                                ' PastaUniNFeBackupErro is named KEY-nfe.err.err; a failed write
                                ' is ignored and does not stop the deletion below.
                                Dim CriarArquivo_Erro As New StreamWriter(My.Settings.PastaUniNFeBackupErro & "\" & nameRetornoErr & ".err")
                                CriarArquivo_Erro.WriteLine(ConteudotextoErro)
                                CriarArquivo_Erro.Close()
                            Catch ex As Exception
                            End Try

                            My.Computer.FileSystem.DeleteFile(ArquivoLote)
                            ' Ending here leaves StatusNFe empty unless this same pass had already
                            ' saved both authorized files, so the note is normally marked as Erro
                            ' after the loop.
                            Rodando = ""
                        Else
                            ' Otherwise only the current key's "-pro-rec.err" is handled. For
                            ' example, "123-pro-rec.err" gives UltimoNome "123". Any other name
                            ' or key is left alone, for the note it belongs to.
                            Dim UltimoNome As String = Lote.Name.Replace("-pro-rec.err", "")
                            Dim Arquivo_Err As String = Diretorio_nfe_Retorno & "\" & UltimoNome & "-pro-rec.err"
                            Dim Arquivo_Err_Backup As String = Diretorio_nfe_BackupRetorno & "\" & UltimoNome & "-pro-rec.err"
                            If UltimoNome = Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe AndAlso System.IO.File.Exists(Arquivo_Err) = True Then
                                Using objReader As StreamReader = System.IO.File.OpenText(Arquivo_Err)
                                    ConteudotextoErro = objReader.ReadToEnd()
                                End Using
                                '//Descrição do Erro
                                ConteudotextoErro = UltimoNome & vbNewLine & ConteudotextoErro

                                Dim DataEntrada As String = ""
                                Dim HoraEntrada As String = ""
                                Dim DataSaida As String = ""
                                Dim HoraSaida As String = ""
                                Dim DataRetorno As String = ""
                                Dim chaveAcesso As String = Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe
                                Dim nProtocolo As String = nProt_NFe
                                Dim CST As String = ""
                                Dim Origem As String = ""
                                Dim Tipo As String = ""
                                Dim StatusNota As String = "Erro"
                                msgErro = ConteudotextoErro
                                funcoesNfe.RegistrarRetornoErroNFe(DataEntrada, HoraEntrada, DataSaida, HoraSaida, DataRetorno, chaveAcesso, msgErro, nProtocolo, CST, Origem, Tipo, StatusNota, DataHoraAtualizacao_)
                                Try
                                    ' Unlike the -nfe.err case, this copy is named KEY.err,
                                    ' because UltimoNome has had the "-pro-rec.err" suffix
                                    ' removed.
                                    Dim CriarArquivo_Erro As New StreamWriter(My.Settings.PastaUniNFeBackupErro & "\" & UltimoNome & ".err")
                                    CriarArquivo_Erro.WriteLine(ConteudotextoErro)
                                    CriarArquivo_Erro.Close()
                                Catch ex As Exception
                                End Try

                                My.Computer.FileSystem.DeleteFile(Arquivo_Err)
                                ' Deleting the file before ending the loop means the same error is
                                ' registered only once.
                                Rodando = ""
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next

                '// Pega os arquivos que estão na pasta de erro
                Dim FilesErro As List(Of FileInfo) = LocalizarArquivos(Diretorio_nfe_Erro, SearchOption.TopDirectoryOnly, buscarArquivo)
                '//Mover Todos os Arquivos Listados
                For Each ArquivoCabeca As FileInfo In FilesErro

                    Try
                        ConteudotextoErro = ""

                        ' The body ignores ArquivoCabeca and always targets the current key's
                        ' -nfe.xml. The first iteration moves it to BackupErro, and later
                        ' iterations throw on the load because the file is gone, which the Catch
                        ' swallows. This step neither registers an error nor ends the loop.
                        Dim ArquivoErro As String = Diretorio_nfe_Erro & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml"
                        Dim ArquivoErroBackup As String = Diretorio_nfe_BackupErro & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml"

                        Dim procNFeErro = XElement.Load(ArquivoErro)

                        Try
                            procNFeErro.Save(ArquivoErroBackup)
                            My.Computer.FileSystem.DeleteFile(Diretorio_nfe_Erro & "\" & Gerar_NFCe_CupomFiscal.Chave_Acesso_NFCe & "-nfe.xml")
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                    End Try

                Next
                Dim DataAtual_Rodando As Date = Now
                ' The difference is negative until the deadline; for example, 15 seconds into the
                ' call it is about -45, formatted as "-45.000000", and it approaches 0 as time
                ' runs out.
                Dim DataDiferenca As TimeSpan = DataAtual_Rodando.Subtract(Timeout_UniNFe)
                ContadorEmissao = DataDiferenca.TotalSeconds.ToString("0.000000")
                ' This is the only exit when no result or error file for the key ever arrives.
                If Timeout_UniNFe < Now Then
                    Rodando = ""
                End If
            End While

            '//
            If StatusNFe = "" Then
                ' Reached after a timeout, after an error file, or after a code 100 whose two
                ' authorized files were not both saved; NumeroNFCe is module-level and is passed
                ' on unchanged.
                AlterarStatusNFe_Erro(NumeroNFCe)
            End If
        Catch ex As Exception
        Finally
            ' Runs even when the outer Catch swallows an exception, so the counter never keeps a
            ' stale value.
            ContadorEmissao = 0
        End Try
    End Sub
    ''' <summary>
    ''' Marks one note row as 'Erro' and returns True, or returns False if opening the connection or
    ''' running the update throws; the result is returned As Object because no type is declared.
    ''' </summary>
    Public Function AlterarStatusNFe_Erro(ByVal NumeroNFe As Object)
        ' The implicit conversion is outside the Try, so a value that cannot be converted to
        ' Integer throws to the caller instead of returning False.
        Dim num_NumeroNFe As Integer = NumeroNFe
        Dim txt_sql As String
        txt_sql = "" & vbNewLine
        txt_sql += "update tblNFe set Sistuacao_nfe = 'Erro' where numero_nfe = @numero_nfe"
        ' con and Cmd are module-level and are replaced on each call, so they are shared with any
        ' other code in the module that uses them.
        con = New SqlConnection(strCon)
        Cmd = New SqlCommand(txt_sql, con)
        ' The number goes in as a parameter instead of being pasted into the SQL text, and is sent
        ' as a string.
        Cmd.Parameters.AddWithValue("@numero_nfe", CStr(num_NumeroNFe))
        Try
            con.Open()
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            con.Dispose()
            Cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds readable text from the flattened reply: each line whose pipe-separated fields include
    ''' exactly "cStat" or "xMotivo" contributes its value, in order, joined by a newline and a
    ''' space; empty input or any exception gives "".
    ''' </summary>
    Private Function LerRetornoUniNFe(ByVal Texto)
        Dim Retorno As String = ""
        Try
            Dim ValorCodigo As String = ""
            If Texto <> "" Then
                Dim Texto_R() As String
                Dim retorno_final As String = Texto.TrimStart
                ' Split with two chars breaks on either CR or LF, so a CRLF pair leaves empty
                ' entries, which match no tag and are skipped.
                Texto_R = retorno_final.Split(ControlChars.Cr, ControlChars.Lf)
                For Each txtLinha4 As String In Texto_R
                    Dim txtLinha5 As String = txtLinha4
                    Dim Texto_R_CF1() As String
                    ' Fields are compared whole, and indentation keeps the opening field of a
                    ' child line from matching, so only the closing field matches; for example "
                    ' cStat|100|cStat|" matches once.
                    Texto_R_CF1 = txtLinha5.Split("|")
                    For Each txtLinha0_txt As String In Texto_R_CF1
                        Select Case txtLinha0_txt
                            Case "xMotivo"
                                If ValorCodigo = "" Then
                                    ' Replace removes the tag name and all pipes from the whole
                                    ' line; for example "  xMotivo|Texto|xMotivo|" becomes "Texto"
                                    ' once the leading spaces are trimmed.
                                    ValorCodigo = txtLinha5.Replace("xMotivo", "").Replace("|", "").TrimStart
                                Else
                                    ValorCodigo += vbNewLine & " " & txtLinha5.Replace("xMotivo", "").Replace("|", "").TrimStart
                                End If
                            Case "cStat"
                                If ValorCodigo = "" Then
                                    ' For example a reply with cStat 100 and then an xMotivo line
                                    ' produces "Codigo: 100", a newline, and " " followed by the
                                    ' motive.
                                    ValorCodigo = "Codigo: " & txtLinha5.Replace("cStat", "").Replace("|", "").TrimStart
                                Else
                                    ValorCodigo += vbNewLine & " Codigo: " & txtLinha5.Replace("cStat", "").Replace("|", "").TrimStart
                                End If

                        End Select
                    Next
                Next
            End If
            Retorno = ValorCodigo
        Catch ex As Exception

        End Try
        Return Retorno
    End Function

    ''' <summary>
    ''' Returns the cStat value from the flattened reply, or "" if there is none or an exception
    ''' occurs, and as a side effect stores any nProt value in the module-level nProt_NFe.
    ''' </summary>
    Private Function CodigoRetornoUniNFe(ByVal Texto)
        Dim Retorno As String = ""
        Dim Retorno_Sec As String = ""
        Dim Retorno_Ter As String = ""
        Try
            Dim ValorCodigo As String = ""
            Dim ValorCodigo_Sec As String = ""
            If Texto <> "" Then
                Dim Texto_R() As String
                Dim retorno_final As String = Texto.TrimStart
                Texto_R = retorno_final.Split(ControlChars.Cr, ControlChars.Lf)
                For Each txtLinha4 As String In Texto_R
                    Dim txtLinha5 As String = txtLinha4
                    Dim Texto_R_CF1() As String
                    Texto_R_CF1 = txtLinha5.Split("|")
                    For Each txtLinha0_txt As String In Texto_R_CF1
                        Select Case txtLinha0_txt
                            Case "nProt"
                                ' nProt_NFe is only overwritten when a line has an nProt field, so
                                ' a reply without one leaves the previous value for the error
                                ' record.
                                nProt_NFe = txtLinha5.Replace("nProt", "").Replace("|", "").TrimStart
                            Case "cStat"
                                If ValorCodigo = "" Then
                                    ' Both branches assign, so the last cStat line wins; for
                                    ' example a reply with an outer cStat 104 followed by an inner
                                    ' cStat 100 returns "100".
                                    ValorCodigo = txtLinha5.Replace("cStat", "").Replace("|", "").TrimStart
                                Else
                                    ValorCodigo = txtLinha5.Replace("cStat", "").Replace("|", "").TrimStart
                                End If
                                ValorCodigo_Sec = txtLinha5.Replace("cStat", "").Replace("|", "").TrimStart
                        End Select
                    Next
                Next
            End If
            Retorno = ValorCodigo
        Catch ex As Exception

        End Try
        Return Retorno
    End Function

    ''' <summary>
    ''' Lists files in one folder as FileInfo, taken as a snapshot at call time; the folder must
    ''' exist, since Directory.GetFiles throws for a missing path.
    ''' </summary>
    Private Function LocalizarArquivos(ByVal diretorio As String, ByVal recursive As SearchOption, ByVal ext As String) As List(Of FileInfo)
        ' A leading "*" is stripped and one is put back, so "*.xml" and ".xml" both become
        ' "*.xml"; with a three-letter extension, GetFiles also matches longer extensions that
        ' start with it.
        Dim files As String() = Directory.GetFiles(diretorio, "*" & If(ext.StartsWith("*"), ext.Substring(1), ext), recursive)
        Return files.Select(Function(p) New FileInfo(p)).ToList()
    End Function

    ''' <summary>
    ''' Collects every chNFe value in the flattened reply, using the same line and field rules as
    ''' the readers above, so the caller can compare it with the current key.
    ''' </summary>
    Private Function LerRetornoMesmaChave(ByVal Texto)
        Dim Retorno As String = ""
        Try
            Dim ValorCodigo As String = ""
            If Texto <> "" Then
                Dim Texto_R() As String
                Dim retorno_final As String = Texto.TrimStart
                Texto_R = retorno_final.Split(ControlChars.Cr, ControlChars.Lf)
                For Each txtLinha4 As String In Texto_R
                    Dim txtLinha5 As String = txtLinha4
                    Dim Texto_R_CF1() As String
                    Texto_R_CF1 = txtLinha5.Split("|")
                    For Each txtLinha0_txt As String In Texto_R_CF1
                        Select Case txtLinha0_txt
                            Case "chNFe"
                                If ValorCodigo = "" Then
                                    ValorCodigo = txtLinha5.Replace("chNFe", "").Replace("|", "").TrimStart
                                Else
                                    ' A second chNFe line is appended after a newline and a space,
                                    ' so a reply with two or more chNFe lines never equals a
                                    ' single key and is left in Retorno.
                                    ValorCodigo += vbNewLine & " " & txtLinha5.Replace("chNFe", "").Replace("|", "").TrimStart
                                End If
                        End Select
                    Next
                Next
            End If
            Retorno = ValorCodigo
        Catch ex As Exception

        End Try
        Return Retorno
    End Function

End Module
