' Saves the authorization return XML for NFC-e and NFe records in SQL Server. Each routine loads
' the XML, turns it into text and builds a timestamped history note. It then runs one
' parameterized UPDATE batch. Both read module-level values (NumeroNFCe, CodigoVenda, nProt_NFe,
' serie_nfe, strCon), which must be set before the call, and both reuse the shared con, Cmd and
' strCmdSalvar.
Imports System.Data.SqlClient

Partial Module FuncoesNFCe_UniNFe_TempoBusca
    
    Private Sub SalvarXML_Retorno(ByVal xmlGeradoRetorno)
        Try
            Dim Codigo_Empresa_Titular As String = My.Settings.Codigo_Empresa_Titular
            ' A non-numeric NumeroNFCe throws here and ends in Falha; the round trip also drops
            ' leading zeros, so "00123" is sent as "123".
            Dim NumeroNFC = CInt(NumeroNFCe)
            Dim xmlRetorno As String
            ' The parameter is untyped, so the Load overload is picked at run time from the
            ' argument.
            Dim xml = System.Xml.Linq.XElement.Load(xmlGeradoRetorno)
            xmlRetorno = xml.ToString
            ' The leading space and line break make the note start on a new line when appended to
            ' the stored history.
            Dim Historico As String = " " & vbCrLf & "Alterado DataHora: " _
                        & Now.ToString("dd/MM/yyyy HH:mm:ss") & " Usuario: NFCe Automatico"
            
            ' The sale row is marked Enviado, and sat becomes Sim only where it is currently Rei.
            Dim strAtualizaPedidoVenda As String = vbCrLf _
                                       & "UPDATE tblGeradoXmlVenda  SET Situacao = 'Enviado' " & vbCrLf _
                                       & "WHERE CodigoVenda in (@CodigoVenda)" & vbCrLf _
                                       & "" & vbCrLf _
                                       & "UPDATE tblGeradoXmlVenda  SET sat = 'Sim' " & vbCrLf _
                                       & "WHERE CodigoVenda in (@CodigoVenda) and sat in ('Rei') "
            
            ' One ExecuteNonQuery runs the sale updates first and the tblXML_NFCe update after
            ' them.
            strCmdSalvar = vbCrLf & vbCrLf & strAtualizaPedidoVenda & vbCrLf & vbCrLf _
                      & " UPDATE tblXML_NFCe" & vbCrLf _
                      & "   SET Situacao = 'Autorizado'" & vbCrLf _
                      & "      ,XmlRetorno = @XmlRetorno,Historico = Historico + '' +  @Historico" & vbCrLf _
                      & " WHERE NumeroExtrato = @NumeroExtrato  and CodigoVenda in (@CodigoVenda)" & vbCrLf & vbCrLf
            
            con = New SqlConnection(strCon)
            Cmd = New SqlCommand(strCmdSalvar, con)
            Cmd.Parameters.AddWithValue("@XmlRetorno", xmlRetorno)
            Cmd.Parameters.AddWithValue("@Historico", Historico)
            Cmd.Parameters.AddWithValue("@NumeroExtrato", CStr(NumeroNFC))
            ' A Nothing CodigoVenda is sent as an empty string, so only rows with an empty code
            ' match.
            Cmd.Parameters.AddWithValue("@CodigoVenda", If(CodigoVenda, String.Empty))
            If con.State <> ConnectionState.Open Then con.Open()
            Cmd.ExecuteNonQuery()
            
            
        Catch ex As Exception
            ' A failed load or update shows as Falha in the main window.
            Status_FuncaoNFCe = "Falha"
        Finally
            If con IsNot Nothing Then con.Dispose()
            
        End Try
    
    End Sub
    Private Sub SalvarXML_NFe_Retorno(ByVal xmlGeradoRetorno)
        Try
            Dim Codigo_Empresa_Titular As String = My.Settings.Codigo_Empresa_Titular
            Dim numeroNFe = CInt(NumeroNFCe)
            
            Dim xmlRetorno As String
            Dim xml = System.Xml.Linq.XElement.Load(xmlGeradoRetorno)
            xmlRetorno = xml.ToString
            
            Dim Historico As String = " " & vbCrLf & "Alterado DataHora: " _
                        & Now.ToString("dd/MM/yyyy HH:mm:ss") & " Usuario: NFe Automatico"
            
            ' The row is found by number and series, and the protocol number is stored in
            ' num_nfe_fat.
            strCmdSalvar = vbCrLf & " UPDATE tblNFe" & vbCrLf _
                            & "   SET Sistuacao_nfe = 'Autorizado', num_nfe_fat = @nProt_NFe" & vbCrLf _
                            & "      ,Xml_Nfe_Retorno = @XmlRetorno, Historico = Historico + '' +  @Historico" & vbCrLf _
                            & " WHERE numero_nfe = @numero_nfe  and serie_nfe = @serie_nfe" & vbCrLf & vbCrLf
            
            con = New SqlConnection(strCon)
            
            Cmd = New SqlCommand(strCmdSalvar, con)
            Cmd.Parameters.AddWithValue("@nProt_NFe", If(nProt_NFe, String.Empty))
            Cmd.Parameters.AddWithValue("@XmlRetorno", xmlRetorno)
            Cmd.Parameters.AddWithValue("@Historico", Historico)
            Cmd.Parameters.AddWithValue("@numero_nfe", CStr(numeroNFe))
            ' A Nothing series is sent as an empty string.
            Cmd.Parameters.AddWithValue("@serie_nfe", If(serie_nfe, String.Empty))
            If con.State <> ConnectionState.Open Then con.Open()
            Cmd.ExecuteNonQuery()
            
            
        Catch ex As Exception
            ' A failed load or update shows as Falha in the main window.
            Status_FuncaoNFCe = "Falha"
        Finally
            If con IsNot Nothing Then con.Dispose()
            
        End Try
    End Sub
End Module
