' Sends a cancellation event for a fiscal note through a file-exchange gateway and records the
' result in SQL Server, all within one subroutine of a partial module. The request text is written
' once to the gateway's send folder. A loop then keeps scanning the return folder for the reply
' XML and for -eve.err or -ped-eve.err error files. On a retry flagged by the caller, it also
' rereads a reply archived by an earlier accepted attempt. Within a pass the reply is handled
' first, then the error files, then the archive, so a later step can overwrite an earlier result.
' The outcome in RetornoCancelamento, with the cStat and message, picks one of two UPDATE batches
' run through the module's shared con, Cmd and dr fields, with serie_nfe and strCon also taken
' from module state.
Imports System.IO
Imports System.Data.SqlClient
Imports MessagingToolkit.QRCode.Codec


Imports System.Xml


Partial Module FuncoesNFCe_UniNFe_TempoBusca


    ''' <summary>
    ''' Writes the cancellation request to the gateway's send folder, then polls up to 180 seconds
    ''' for the reply or error file. It records the outcome in tblNFe_Cancelamento, and also in
    ''' tblnfe when accepted; with no reply by then it records the timeout. The parameters are
    ''' untyped. A status_nfe_ of "Erro ao cancelar" enables reading an earlier archived reply.
    ''' Exceptions are swallowed; a failed update sets Status_FuncaoNFCe to "Falha".
    ''' </summary>
    Private Sub CancelamentoNFe(ByVal TextoCancelamento, ByVal NomeArquivo, ByVal NomeArquivoRetorno, ByVal NomeArquivoBackupAutorizado, numero_nfe, ByVal status_nfe_)
        ' This outer Try catches failures of the request write itself. If the send folder cannot
        ' be written, or NomeArquivo is Nothing so ToString throws, the routine returns with
        ' nothing recorded and Status_FuncaoNFCe untouched.
        Try
            '***************************************************************
            Dim CaminhoArquivo As String = My.Settings.PastaUniNFeEnvio
            ' The StreamWriter(String) constructor creates the file or overwrites one of the same
            ' name, so resending the same NomeArquivo replaces the earlier request instead of
            ' appending to it; WriteLine adds a line break after the text.
            Dim Arquivo As New System.IO.StreamWriter(CaminhoArquivo & "\" & NomeArquivo.ToString)
            Arquivo.WriteLine(TextoCancelamento)
            Arquivo.Close()

            ' The deadline is fixed once, before the first pass. Branches that reach a result move
            ' it into the past, so the loop condition ends the wait after that pass.
            Dim tempoEsperado As New DateTime
            tempoEsperado = Now.AddSeconds(180)
            Dim ArquivoMovidoRetorno As String = ""
            ' status_ carries the message text and stat_ the cStat code. Both are declared outside
            ' the loop, so values found in one step of a pass are still seen by the later steps
            ' and by the update.
            Dim status_ As String = ""
            Dim RetornoCancelamento As String = ""
            Dim stat_ As String = ""

            ' The loop ends when a pass with a result moves tempoEsperado into the past, or
            ' through Exit Sub on a failed update. Once 180 seconds have elapsed with no result,
            ' one more pass records TempoExpirou.
            While tempoEsperado >= Now Or RetornoCancelamento = ""
                ' Trace: nothing has arrived after 180 seconds, so this sets TempoExpirou and the
                ' pass still scans the folders once more. If the reply lands in that same pass,
                ' the 135 branch overwrites TempoExpirou with Cancelado. Otherwise the pass
                ' reaches the timeout update, and the loop ends because the deadline is past and
                ' the result is no longer empty.
                If tempoEsperado < Now And RetornoCancelamento = "" Then RetornoCancelamento = "TempoExpirou"
                ' Any exception inside a pass is swallowed here and skips that pass's update. A
                ' reply file that keeps throwing at LoadXml is never deleted and is retried each
                ' pass. The pass that sets TempoExpirou throws as well, so the loop then ends with
                ' no row updated.
                Try

                    Dim CaminhoPastaAutorizados As String
                    Dim CaminhoPastaBackupAutorizados As String
                    Dim CaminhoPastaRetorno As String
                    Dim CaminhoPastaBackupRetornos As String
                    Dim filtroAuw As String
                    '**********************************
                    '*********determina data atual
                    Dim RightNow As DateTime
                    ' dataAtual is the yyyyMM year-month stamp taken from the clock on each pass,
                    ' so folder paths built from it follow the month current at that pass.
                    RightNow = Now
                    Dim dataAtual As String = RightNow.ToString("yyyyMM")
                    '*********determina pasta filtro
                    CaminhoPastaAutorizados = My.Settings.PastaUniNFeCNPJ & "\Enviado\Autorizados\" & dataAtual
                    CaminhoPastaBackupAutorizados = My.Settings.PastaUniNFeCNPJ & "\BackupAutorizado\" & dataAtual
                    CaminhoPastaRetorno = My.Settings.PastaUniNFeCNPJ & "\Retorno"
                    CaminhoPastaBackupRetornos = My.Settings.PastaUniNFeCNPJ & "\BackupRetorno"
                    filtroAuw = "*.xml"
                    ' RetornoUniNFeUnica is shared module state; it is cleared at the start of
                    ' every pass and not otherwise touched by this routine.
                    RetornoUniNFeUnica = ""


                    ' The reply and its archived copy use the same file name, NomeArquivoRetorno,
                    ' in the Retorno and BackupRetorno folders. The error-file names below are
                    ' derived from this same reply path.
                    Dim Arquivo_Retorno_ As String = CaminhoPastaRetorno & "\" & NomeArquivoRetorno
                    Dim Arquivo_Retorno_Backup As String = CaminhoPastaBackupRetornos & "\" & NomeArquivoRetorno
                    Dim strMensagemRetorno As String = ""

                    ' Until the gateway writes the reply this is false, and the pass goes straight
                    ' on to the error-file checks.
                    If System.IO.File.Exists(Arquivo_Retorno_) = True Then

                        ' The whole file is read before parsing. If the gateway is still writing
                        ' the reply, LoadXml throws, which abandons the pass and leaves the file
                        ' for the next one.
                        Dim SR2 As StreamReader = New StreamReader(Arquivo_Retorno_)
                        strMensagemRetorno = SR2.ReadToEnd()
                        SR2.Close()

                        Dim doc As New XmlDocument()
                        doc.LoadXml(strMensagemRetorno)

                        '// get a list of all elements in the document

                        Dim elemList As XmlNode = doc.DocumentElement

                        Dim xstatus_ As String = ""
                        Dim nStat_ As Integer = 0

                        ' Only direct children of the root whose name is exactly retEvento are
                        ' examined, so a name carrying a namespace prefix does not match. Each
                        ' child is handled inside its own Try, so a child that fails to parse is
                        ' skipped without stopping the others.
                        For Each elem As XmlNode In elemList.ChildNodes

                            Try

                                Dim node_nome01 As String = elem.Name
                                Dim node_text01 As String = elem.InnerText
                                Dim node_xml01 As String = elem.InnerXml
                                Dim node_type01 As String = elem.NodeType
                                Dim node_local01 As String = elem.LocalName

                                If node_nome01 = "retEvento" Then
                                    Dim docEvento As New XmlDocument()
                                    ' The retEvento element is rebuilt as a standalone document
                                    ' from its tag name and inner XML, so its own attributes are
                                    ' not carried over; only its child elements are scanned.
                                    Dim StringNodeXml As String = "<" & node_nome01 & ">" & node_xml01 & "</" & node_nome01 & ">"
                                    docEvento.LoadXml(StringNodeXml)

                                    '// get a list of all elements in the document

                                    Dim elemListEvento As XmlNode = docEvento.DocumentElement

                                    For Each elemEvento As XmlNode In elemListEvento.ChildNodes

                                        Dim node_nome02 As String = elemEvento.Name
                                        Dim node_text02 As String = elemEvento.InnerText
                                        Dim node_xml02 As String = elemEvento.InnerXml
                                        Dim node_type02 As String = elemEvento.NodeType
                                        Dim node_local02 As String = elemEvento.LocalName


                                        If node_nome02 = "infEvento" Then
                                            Dim docInfEvento As New XmlDocument()
                                            ' infEvento is rebuilt the same way, and the scan
                                            ' below reads its direct children by exact name.
                                            Dim StringNodeXmlInfEvento As String = "<" & node_nome02 & ">" & node_xml02 & "</" & node_nome02 & ">"
                                            docInfEvento.LoadXml(StringNodeXmlInfEvento)

                                            Dim tpamb As String = ""
                                            Dim verAplic As String = ""
                                            Dim corgao As String = ""
                                            Dim chNFe As String = ""
                                            Dim tpEvento As String = ""
                                            Dim nSeqEvento As String = ""
                                            Dim dhRegEvent As String = ""
                                            Dim nProt As String = ""

                                            '// get a list of all elements in the document
                                            Dim elemListInfEvento As XmlNode = docInfEvento.DocumentElement


                                            ' cStat is stored in stat_ and xMotivo in status_; the
                                            ' other fields go into locals of this block. If a name
                                            ' repeats, its last occurrence wins, and a missing
                                            ' cStat leaves stat_ at its previous value.
                                            For Each elemtInfEvento As XmlNode In elemListInfEvento.ChildNodes

                                                Dim node_nome03 As String = elemtInfEvento.Name
                                                Dim node_text03 As String = elemtInfEvento.InnerText
                                                Dim node_xml03 As String = elemtInfEvento.InnerXml
                                                Dim node_type03 As String = elemtInfEvento.NodeType
                                                Dim node_local03 As String = elemtInfEvento.LocalName

                                                If node_nome03 = "tpAmb" Then
                                                    tpamb = node_text03
                                                ElseIf node_nome03 = "verAplic" Then
                                                    verAplic = node_text03
                                                ElseIf node_nome03 = "cOrgao" Then
                                                    corgao = node_text03
                                                ElseIf node_nome03 = "cStat" Then
                                                    stat_ = node_text03
                                                ElseIf node_nome03 = "xMotivo" Then
                                                    status_ = node_text03
                                                ElseIf node_nome03 = "chNFe" Then
                                                    chNFe = node_text03
                                                ElseIf node_nome03 = "tpEvento" Then
                                                    tpEvento = node_text03
                                                ElseIf node_nome03 = "nSeqEvento" Then
                                                    nSeqEvento = node_text03
                                                ElseIf node_nome03 = "dhRegEvent" Then
                                                    dhRegEvent = node_text03
                                                ElseIf node_nome03 = "nProt" Then
                                                    nProt = node_text03
                                                End If

                                            Next


                                            ' Only cStat 135 is taken as acceptance. Any other
                                            ' code, including an empty one when infEvento had no
                                            ' cStat, becomes Erro ao cancelar. Trace: cStat 135
                                            ' gives Cancelado, the file is archived below, and the
                                            ' first update writes both tables. The deadline, now
                                            ' 160 seconds back, ends the loop after this pass.
                                            If stat_ = "135" Then
                                                tempoEsperado = Now.AddSeconds(-160)
                                                ArquivoMovidoRetorno = "ok"
                                                RetornoCancelamento = "Cancelado"


                                            Else
                                                RetornoCancelamento = "Erro ao cancelar"

                                                ' Unlike the 135 branch, this sets the deadline to
                                                ' the current moment rather than into the past. The
                                                ' loop ends once the clock has moved beyond it at
                                                ' the next condition check.
                                                tempoEsperado = Now


                                            End If

                                        End If

                                    Next


                                End If

                            Catch ex As Exception

                            End Try


                        Next


                        Try
                            ' The file is parsed again with XElement to write the archive copy,
                            ' and only when stat_ is 135. That copy is what the Cancelado update
                            ' and the retry step read later. A failure here is swallowed, and then
                            ' the reply file is not deleted either.
                            Dim xD As XElement = XElement.Load(Arquivo_Retorno_)
                            If stat_ = "135" Then
                                xD.Save(Arquivo_Retorno_Backup)
                            End If

                            ' The reply is deleted whether or not it was accepted, so later passes
                            ' cannot find it again. Only an accepted reply survives, as the backup
                            ' copy that the update below stores and the retry path reads.
                            My.Computer.FileSystem.DeleteFile(Arquivo_Retorno_)
                        Catch ex As Exception

                        End Try


                    Else


                    End If
                    '********************************************************
                    '*****************************************Aquia verificação e erro
                    '********************************************************
                    Dim ConteudotextoAtualErr As String = ""
                    ' Example: a reply path ending in key-eve.xml gives key-eve.err in the same
                    ' Retorno folder. If the name lacks -eve.xml, Replace leaves it unchanged and
                    ' this check looks at the reply path itself.
                    Dim CaminhoRetornoErr As String = Arquivo_Retorno_.Replace("-eve.xml", "-eve.err")
                    If System.IO.File.Exists(CaminhoRetornoErr) = True Then
                        Using sr As StreamReader = File.OpenText(CaminhoRetornoErr)
                            ConteudotextoAtualErr = sr.ReadToEnd
                        End Using
                        ConteudotextoAtualErr = NomeArquivo & vbNewLine & ConteudotextoAtualErr
                        ' The stored message is the request file name, a line break, then the
                        ' whole error file. It later goes through the text routine before being
                        ' written as xMotivo_Retorno.
                        status_ = ConteudotextoAtualErr

                        ' Erro ao cancelar is overwritten at once by TempoExpirou, so an error
                        ' file is recorded through the timeout update as status Erro with this
                        ' text. Because this step runs after the reply step, an error file found
                        ' in the same pass as an accepted reply still turns the result into Erro.
                        ' The deadline, pushed 160 seconds back, ends the loop after the update.
                        RetornoCancelamento = "Erro ao cancelar"
                        tempoEsperado = Now.AddSeconds(-160)
                        RetornoCancelamento = "TempoExpirou"
                        Try
                            ' The error text is copied under the same derived name into
                            ' PastaUniNFeBackupErro, overwriting any earlier copy. A failed copy
                            ' is ignored and the delete still runs.
                            Dim NomeBackup As String = My.Settings.PastaUniNFeBackupErro & "\" & NomeArquivoRetorno.Replace("-eve.xml", "-eve.err")
                            Dim ArquivoErr As New System.IO.StreamWriter(NomeBackup)
                            ArquivoErr.WriteLine(ConteudotextoAtualErr)
                            ArquivoErr.Close()
                        Catch ex As Exception

                        End Try
                        ' Deleting the error file keeps later passes from finding it again. This
                        ' delete is outside the inner Try, so if it throws, the pass ends before
                        ' the update. With the deadline already past and the result set, the loop
                        ' then ends with nothing recorded.
                        My.Computer.FileSystem.DeleteFile(CaminhoRetornoErr)

                    Else


                    End If

                    '********************************************************
                    '*****************************************Aqui a verificação e erro DPEC
                    '********************************************************
                    Dim CaminhoRetornoErrDPEC As String = Arquivo_Retorno_.Replace("-eve.xml", "-ped-eve.err")
                    ' The -ped-eve.err file is handled exactly like -eve.err. If both exist in one
                    ' pass, this check runs second, so its text replaces the first in status_ and
                    ' only it reaches the update; both files are still copied and deleted.
                    If System.IO.File.Exists(CaminhoRetornoErrDPEC) = True Then
                        Using sr As StreamReader = File.OpenText(CaminhoRetornoErrDPEC)
                            ConteudotextoAtualErr = sr.ReadToEnd
                        End Using
                        ConteudotextoAtualErr = NomeArquivo & vbNewLine & ConteudotextoAtualErr
                        status_ = ConteudotextoAtualErr

                        RetornoCancelamento = "Erro ao cancelar"
                        tempoEsperado = Now.AddSeconds(-160)
                        RetornoCancelamento = "TempoExpirou"
                        Try
                            Dim NomeBackup As String = My.Settings.PastaUniNFeBackupErro & "\" & NomeArquivoRetorno.Replace("-eve.xml", "-ped-eve.err")
                            Dim ArquivoErr As New System.IO.StreamWriter(NomeBackup)
                            ArquivoErr.WriteLine(ConteudotextoAtualErr)
                            ArquivoErr.Close()
                        Catch ex As Exception

                        End Try
                        My.Computer.FileSystem.DeleteFile(CaminhoRetornoErrDPEC)

                    Else


                    End If

                    '********************************************************

                    If status_nfe_ = "Erro ao cancelar" And stat_ <> "135" Then
                        ' Runs only when the caller passes Erro ao cancelar and no 135 has been
                        ' seen, and it is tried on every such pass. It reads the archived reply in
                        ' BackupRetorno and leaves that file in place. Since it follows the
                        ' error-file checks, its result replaces a TempoExpirou set there.
                        If System.IO.File.Exists(Arquivo_Retorno_Backup) = True Then

                            Dim SR2 As StreamReader = New StreamReader(Arquivo_Retorno_Backup)
                            strMensagemRetorno = SR2.ReadToEnd()
                            SR2.Close()

                            Dim doc As New XmlDocument()
                            doc.LoadXml(strMensagemRetorno)

                            '// get a list of all elements in the document

                            Dim elemList As XmlNode = doc.DocumentElement

                            Dim xstatus_ As String = ""
                            Dim nStat_ As Integer = 0

                            For Each elem As XmlNode In elemList.ChildNodes

                                Try

                                    Dim node_nome01 As String = elem.Name
                                    Dim node_text01 As String = elem.InnerText
                                    Dim node_xml01 As String = elem.InnerXml
                                    Dim node_type01 As String = elem.NodeType
                                    Dim node_local01 As String = elem.LocalName

                                    If node_nome01 = "retEvento" Then
                                        Dim docEvento As New XmlDocument()
                                        Dim StringNodeXml As String = "<" & node_nome01 & ">" & node_xml01 & "</" & node_nome01 & ">"
                                        docEvento.LoadXml(StringNodeXml)

                                        '// get a list of all elements in the document

                                        Dim elemListEvento As XmlNode = docEvento.DocumentElement

                                        For Each elemEvento As XmlNode In elemListEvento.ChildNodes

                                            Dim node_nome02 As String = elemEvento.Name
                                            Dim node_text02 As String = elemEvento.InnerText
                                            Dim node_xml02 As String = elemEvento.InnerXml
                                            Dim node_type02 As String = elemEvento.NodeType
                                            Dim node_local02 As String = elemEvento.LocalName


                                            If node_nome02 = "infEvento" Then
                                                Dim docInfEvento As New XmlDocument()
                                                Dim StringNodeXmlInfEvento As String = "<" & node_nome02 & ">" & node_xml02 & "</" & node_nome02 & ">"
                                                docInfEvento.LoadXml(StringNodeXmlInfEvento)

                                                Dim tpamb As String = ""
                                                Dim verAplic As String = ""
                                                Dim corgao As String = ""
                                                Dim chNFe As String = ""
                                                Dim tpEvento As String = ""
                                                Dim nSeqEvento As String = ""
                                                Dim dhRegEvent As String = ""
                                                Dim nProt As String = ""

                                                '// get a list of all elements in the document
                                                Dim elemListInfEvento As XmlNode = docInfEvento.DocumentElement
                                                For Each elemtInfEvento As XmlNode In elemListInfEvento.ChildNodes

                                                    Dim node_nome03 As String = elemtInfEvento.Name
                                                    Dim node_text03 As String = elemtInfEvento.InnerText
                                                    Dim node_xml03 As String = elemtInfEvento.InnerXml
                                                    Dim node_type03 As String = elemtInfEvento.NodeType
                                                    Dim node_local03 As String = elemtInfEvento.LocalName

                                                    If node_nome03 = "tpAmb" Then
                                                        tpamb = node_text03
                                                    ElseIf node_nome03 = "verAplic" Then
                                                        verAplic = node_text03
                                                    ElseIf node_nome03 = "cOrgao" Then
                                                        corgao = node_text03
                                                    ElseIf node_nome03 = "cStat" Then
                                                        stat_ = node_text03
                                                    ElseIf node_nome03 = "xMotivo" Then
                                                        status_ = node_text03
                                                    ElseIf node_nome03 = "chNFe" Then
                                                        chNFe = node_text03
                                                    ElseIf node_nome03 = "tpEvento" Then
                                                        tpEvento = node_text03
                                                    ElseIf node_nome03 = "nSeqEvento" Then
                                                        nSeqEvento = node_text03
                                                    ElseIf node_nome03 = "dhRegEvent" Then
                                                        dhRegEvent = node_text03
                                                    ElseIf node_nome03 = "nProt" Then
                                                        nProt = node_text03
                                                    End If

                                                Next

                                                ' Both outcomes push the deadline 180 seconds back,
                                                ' so the loop ends after this pass's update. An
                                                ' archived reply whose code is not 135 is recorded
                                                ' as Erro ao cancelar with an empty Xml_Nfe_Retorno.
                                                If stat_ = "135" Then
                                                    ArquivoMovidoRetorno = "ok"
                                                    RetornoCancelamento = "Cancelado"
                                                    tempoEsperado = Now.AddSeconds(-180)

                                                Else
                                                    RetornoCancelamento = "Erro ao cancelar"
                                                    tempoEsperado = Now.AddSeconds(-180)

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
                    ' again. Cancelado and Erro ao cancelar take the first update below.
                    If RetornoCancelamento = "" Then

                    ElseIf RetornoCancelamento <> "TempoExpirou" Then
                        Dim arquivoRetorno As String = CaminhoPastaRetorno & "\" & NomeArquivoBackupAutorizado
                        Dim ArquivoRetornoBackup = ""

                        ' Only an accepted reply has a backup copy, so only then is it read.
                        Dim xml As XElement = If(RetornoCancelamento = "Cancelado", XElement.Load(Arquivo_Retorno_Backup), Nothing)
                        ' For Erro ao cancelar the column is written as an empty string, which
                        ' clears any XML stored there before.
                        Dim XmlRetornoNota As String = ""


                        If RetornoCancelamento = "Cancelado" Then
                            XmlRetornoNota = xml.ToString
                        Else

                        End If

                        Dim DataComHora As String = Now.ToString("yyyyMMddHHmmss")
                        Dim DataAgora2 As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
                        Dim Codigo_Empresa_Titular As String = My.Settings.Codigo_Empresa_Titular
                        Dim InfoPc As String = " pc: " & nomePc & " data e hora: " & Now.ToString("dd/MM/yyyy HH:mm:ss")

                        Dim confirmAtt_Nfe As String = ""
                        ' An empty message stays empty rather than going through the text routine.
                        ' For an accepted or rejected reply it normally holds xMotivo.
                        If status_ <> "" Then

                            status_ = Editar_Texto.Texto_Normal_BelsaRiaPedido(status_)
                        Else

                        End If

                        ' The tblnfe update is appended to the same command text only for
                        ' Cancelado. Both statements then run in one batch and share the
                        ' @serie_nfe and @numero_nfe parameters; for Erro ao cancelar, tblnfe is
                        ' left alone.
                        If RetornoCancelamento = "Cancelado" Then
                            confirmAtt_Nfe = " " & vbNewLine & "update tblnfe set Sistuacao_nfe = 'Cancelado' " & _
                        vbNewLine & "where serie_nfe = @serie_nfe and Numero_nfe = @numero_nfe "
                        End If

                        ' status_nfe and Sistuacao_nfe both receive the outcome text. The filter
                        ' status_nfe <> 'Cancelado' keeps a row that is already cancelled from
                        ' being overwritten by a later error; the appended tblnfe statement has no
                        ' such filter.
                        Dim SqlUpdate As String = vbNewLine & "update tblNFe_Cancelamento set status_nfe = @RetornoCancelamento, " & "Sistuacao_nfe = @RetornoCancelamento," & vbNewLine & _
                        "Xml_Nfe_Retorno = @Xml_Nfe_Retorno, xMotivo_Retorno = @xMotivo_Retorno, DataHoraAtualizacao = @DataHoraAtualizacao" & vbNewLine & _
                        "where serie_nfe = @serie_nfe and   numero_nfe = @numero_nfe and status_nfe <> 'Cancelado'" & vbNewLine _
                        & vbNewLine & confirmAtt_Nfe

                        ' con, Cmd and dr are shared module fields and are replaced on each
                        ' update. serie_nfe is module state, not a parameter of this routine.
                        ' If(serie_nfe, "") sends an empty string when it is Nothing, and
                        ' numero_nfe is treated the same way before CStr.
                        con = New SqlConnection(strCon)
                        Cmd = New SqlCommand(SqlUpdate, con)
                        Cmd.Parameters.AddWithValue("@RetornoCancelamento", RetornoCancelamento)
                        Cmd.Parameters.AddWithValue("@Xml_Nfe_Retorno", XmlRetornoNota)
                        Cmd.Parameters.AddWithValue("@xMotivo_Retorno", If(status_, ""))
                        Cmd.Parameters.AddWithValue("@DataHoraAtualizacao", DataAgora2)
                        Cmd.Parameters.AddWithValue("@serie_nfe", If(serie_nfe, ""))
                        Cmd.Parameters.AddWithValue("@numero_nfe", CStr(If(numero_nfe, "")))
                        Try
                            con.Open()
                            ' ExecuteReader runs the whole batch; the returned reader goes into
                            ' the shared dr field and is not read here.
                            dr = Cmd.ExecuteReader()
                        Catch ex As Exception
                            ' A failed open or update leaves the whole routine, not just this
                            ' pass, and shows as Falha. Finally still closes the connection first.
                            Status_FuncaoNFCe = "Falha"
                            Exit Sub
                        Finally
                            con.Close()
                        End Try

                    Else

                        Dim DataComHora As String = Now.ToString("yyyyMMddHHmmss")
                        Dim DataAgora2 As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
                        Dim Codigo_Empresa_Titular As String = My.Settings.Codigo_Empresa_Titular
                        Dim InfoPc As String = " pc: " & nomePc & " data e hora: " & Now.ToString("dd/MM/yyyy HH:mm:ss")


                        ' Trace: when neither a reply nor an error file arrives before the
                        ' deadline, status_ is empty and this fixed message is stored. When an
                        ' error file set status_, its file-name-plus-text message is normalized
                        ' instead.
                        If status_ = "" Then
                            status_ = "Tempo de retorno Expirou, verifique os dados da nota e tente novamente!"
                        Else
                            status_ = Editar_Texto.Texto_Normal_BelsaRiaPedido(status_)
                        End If

                        ' The timeout path writes the literal Erro, not the RetornoCancelamento
                        ' text, to both columns. It leaves Xml_Nfe_Retorno and tblnfe unchanged,
                        ' and again excludes rows already Cancelado.
                        Dim SqlUpdate As String = vbNewLine & "update tblNFe_Cancelamento set status_nfe = 'Erro', " & "Sistuacao_nfe = 'Erro', " & _
                        "xMotivo_Retorno = @xMotivo_Retorno," & vbNewLine & _
                        "DataHoraAtualizacao = @DataHoraAtualizacao" & vbNewLine & _
                        "where serie_nfe = @serie_nfe and   numero_nfe = @numero_nfe and status_nfe <> 'Cancelado'" & vbNewLine

                        ' Connection handling matches the first update: a failure sets Falha and
                        ' leaves the routine. After a success the loop ends, because the deadline
                        ' is past and the result is TempoExpirou.
                        con = New SqlConnection(strCon)
                        Cmd = New SqlCommand(SqlUpdate, con)
                        Cmd.Parameters.AddWithValue("@xMotivo_Retorno", If(status_, ""))
                        Cmd.Parameters.AddWithValue("@DataHoraAtualizacao", DataAgora2)
                        Cmd.Parameters.AddWithValue("@serie_nfe", If(serie_nfe, ""))
                        Cmd.Parameters.AddWithValue("@numero_nfe", CStr(If(numero_nfe, "")))
                        Try
                            con.Open()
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


End Module
