Imports System.IO
Imports System.Data.SqlClient

Partial Module FuncoesNFCe_UniNFe_TempoBusca

    ''' <summary>
    ''' Writes the voiding request to the send folder and waits up to 180 seconds for the reply
    ''' NomeArquivoRetorno in Retorno, as CancelamentoNFe does for a cancellation. cStat 102 marks
    ''' the tblnfe_inutilizado row 'Inutilizado' with the reply, and the tblXML_NFCe row of that
    ''' key too; any other code marks the row 'Erro'. With no reply the row stays as it was and is
    ''' sent again on the next pass.
    ''' </summary>
    Private Sub InutilizarNFe(ByVal texto, ByVal NomeArquivo, ByVal NomeArquivoRetorno, ByVal NomeArquivoBackupAutorizado, ByVal numero_nfe, ByVal Situacao, ByVal chave_nfe)
        Try
            Using Arquivo As New StreamWriter(CStr(My.Settings.PastaUniNFeEnvio & "\" & NomeArquivo))
                Arquivo.WriteLine(texto)
            End Using
            Dim Arquivo_Retorno_ As String = My.Settings.PastaUniNFeCNPJ & "\Retorno\" & NomeArquivoRetorno
            Dim tempoEsperado As DateTime = Now.AddSeconds(180)
            While tempoEsperado >= Now
                If File.Exists(Arquivo_Retorno_) Then
                    Dim XmlRetorno As String = XElement.Load(Arquivo_Retorno_).ToString
                    Dim temp As String = XmlRetorno.Replace("</", "|").Replace(">", "|").Replace("<", "").Replace(" xmlns=", "").Replace("http://www.portalfiscal.inf.br/nfe", "").TrimStart
                    Dim stat_ As String = CodigoRetornoUniNFe(temp)
                    Dim Resultado As String = If(stat_ = "102", "Inutilizado", "Erro")
                    File.Copy(Arquivo_Retorno_, My.Settings.PastaUniNFeCNPJ & "\BackupRetorno\" & NomeArquivoRetorno, True)
                    File.Delete(Arquivo_Retorno_)

                    Dim Sql As String = "update tblnfe_inutilizado set Situacao = @Resultado, XmlRetorno = @XmlRetorno, Historico = isnull(Historico, '') + @Historico where serie_nfe = @serie_nfe and numero_nfe = @numero_nfe and Situacao = @Situacao"
                    If Resultado = "Inutilizado" Then
                        Sql = Sql & vbNewLine & "update tblXML_NFCe set Situacao = @Resultado where chaveAcesso = @chave_nfe"
                    End If
                    Using con As New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco)
                        Dim Cmd As New SqlCommand(Sql, con)
                        Cmd.Parameters.AddWithValue("@Resultado", Resultado)
                        Cmd.Parameters.AddWithValue("@XmlRetorno", If(Resultado = "Inutilizado", XmlRetorno, ""))
                        Cmd.Parameters.AddWithValue("@Historico", vbNewLine & LerRetornoUniNFe(temp))
                        Cmd.Parameters.AddWithValue("@serie_nfe", serie_nfe)
                        Cmd.Parameters.AddWithValue("@numero_nfe", Convert.ToString(numero_nfe))
                        Cmd.Parameters.AddWithValue("@Situacao", Convert.ToString(Situacao))
                        Cmd.Parameters.AddWithValue("@chave_nfe", Convert.ToString(chave_nfe))
                        con.Open()
                        Cmd.ExecuteNonQuery()
                    End Using
                    Exit While
                End If
                Threading.Thread.Sleep(200)
            End While
        Catch ex As Exception

        End Try
    End Sub

End Module
