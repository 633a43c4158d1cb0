' Chooses the NFC-e number and series for the current sale, writes that sale's stored XML into the
' UniNFe send folder, marks the row 'Enviado' and then checks its status. The steps pass data
' through module-level state rather than arguments: GerarNumeroNFCe sets NumeroNFCe and txtserie,
' GerarNFe_Nao_Assinada reads NumeroNFCe and CodigoVenda to find the row and sets txtChaveAcesso.
' So GerarNumeroNFCe must run before EnviarNFCe. EnviarNFe takes a ready XML and key as arguments
' and skips the database lookup. Errors are mostly swallowed and turn into a False result or no
' action.
Imports System.Data.SqlClient
Partial Module FuncoesNFCe_UniNFe_TempoBusca

    ''' <summary>
    ''' Returns True only when the result row was read and converted without error; a failed query
    ''' or a bad value gives False.
    ''' </summary>
    Private Function GerarNumeroNFCe()
        Try
            'Serie alterado para (Tipo NVARCHAR(max)) pois o SAT nao recebe serie ABC123 ele analisa e transforma em ABC123(vira 0000000000)

            Dim SQL As String = "
declare @Contem as int;

update tblXML_NFCe set situacao = 'Erro' where CodigoVenda  in (@CodigoVenda) and CONVERT(NVARCHAR(MAX), XmlRetorno) = ''

declare @Serie as nvarchar(max);
set @Serie = isnull((select max(convert(bigint,serie)) as serie from tblXML_NFCe (NOLOCK) ),1)

set @Contem = (select  count(*) from tblXML_NFCe (NOLOCK) 
where CodigoVenda  in (@CodigoVenda) and situacao <> 'Autorizado')

if @Contem > 0
select top 1 NumeroExtrato as NumeroExtrato, serie, @Contem as contem from tblXML_NFCe (NOLOCK) 
where CodigoVenda  in (@CodigoVenda) and situacao <> 'Autorizado' 
order by convert(bigint,NumeroExtrato)
else
select isnull(max(convert(bigint,NumeroExtrato) + 1),1) as NumeroExtrato,
@Serie as serie , @Contem as contem
from tblXML_NFCe (NOLOCK) where serie = @Serie
 "

            ' The query first marks this sale's rows with an empty XmlRetorno as 'Erro'. If any of
            ' its rows are not 'Autorizado', the lowest of those numbers is reused. Otherwise it
            ' returns the highest number of the highest series (compared as numbers) plus one,
            ' in that series.
            Dim Conexao As New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")
            Dim Cmd As New SqlCommand(SQL)
            ' A null CodigoVenda is sent as an empty string. Being one parameter, "in
            ' (@CodigoVenda)" matches just that single value.
            Cmd.Parameters.AddWithValue("@CodigoVenda", If(CodigoVenda, ""))
            Cmd.Connection = Conexao
            Cmd.CommandTimeout = 6000
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter

            Try
                Conexao.Open()
                Da.SelectCommand = Cmd
                Da.Fill(Ds, "tblXML_NFCe")

            Catch ex As Exception
                ' Returning here leaves NumeroNFCe and txtserie as they were before the call; the
                ' Finally block still closes the connection.
                Return False
            Finally
                Conexao.Close()
            End Try

            Dim Contador As Integer = 0

            ' Each branch of the query yields one row, either the top pending number or a single
            ' aggregate, so this body runs once.
            For i As Integer = 0 To Ds.Tables("tblXML_NFCe").Rows.Count - 1
                Try
                    NumeroNFCe = Ds.Tables("tblXML_NFCe").Rows(i)("NumeroExtrato")

                    Dim Serie As Integer = Ds.Tables("tblXML_NFCe").Rows(i)("serie")
                    Dim Contem As Integer = Ds.Tables("tblXML_NFCe").Rows(i)("contem") 'Entra se existe nota pendente

                    'Caso chegue em 1 milhao de NFE por serie muda nro da Serie
                    If NumeroNFCe > 999999 And Contem = 0 Then
                        NumeroNFCe = 1
                        Serie = Serie + 1
                    End If

                    txtserie = Serie
                    ' A failed cast above jumps to the empty Catch before this line, so Contador
                    ' stays 0 and the function returns False.
                    Contador = Contador + 1

                Catch ex As Exception

                End Try
            Next

            If Contador > 0 Then
                Return True
            End If

        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Sub EnviarNFCe()
        Try
            TituloMenssagemErro = ""
            txtMensagemUniNFe = ""
            UlimalinhaRetorno = ""
            '******* Enviar a NFCe ****

            Dim Caminho_Pasta_UniNFe_Envio As String = My.Settings.PastaUniNFeEnvio

            ' The status check runs only when the stored XML was written to the folder.
            If GerarNFe_Nao_Assinada(Caminho_Pasta_UniNFe_Envio) Then ' gerar o arquivo não assinado
                ConcultarStatusNFCe()
            End If

        Catch ex As Exception
        End Try
    End Sub
    Private Sub EnviarNFe(ByVal Xml_NFe_Envio, ByVal chave_nfe, ByVal DataHoraAtualizacao_)
        Try
            TituloMenssagemErro = ""
            txtMensagemUniNFe = ""
            UlimalinhaRetorno = ""

            Dim Caminho_Pasta_UniNFe_Envio As String = My.Settings.PastaUniNFeEnvio

            'Salvar xml na pasta Enviar
            Dim xmled As XElement = XElement.Parse(Xml_NFe_Envio)
            ' The file name pattern, key plus "-nfe.xml", is the same one used in
            ' GerarNFe_Nao_Assinada. If the text is not valid XML, Parse throws and the status
            ' check is skipped.
            xmled.Save(Caminho_Pasta_UniNFe_Envio & "\" & chave_nfe & "-nfe.xml")

            ConcultarStatusNFe(DataHoraAtualizacao_)

        Catch ex As Exception
        End Try

    End Sub
    Private Function GerarNFe_Nao_Assinada(ByVal PastaSalvar)
        'Funcao apenas grava na pasta os xml das notas que ainda não foram assinadas
        Try
            ' NumeroNFCe must already hold the number chosen by GerarNumeroNFCe, or no row matches
            ' and the function returns False.
            Dim SQL As String = "SELECT top 1 chaveAcesso, XmlGerado, Situacao, NumeroExtrato
  FROM dbo.tblXML_NFCe (NOLOCK) where CodigoVenda in (@CodigoVenda) and 
NumeroExtrato = @NumeroExtrato "

            Dim Conexao As New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")
            Dim Cmd As New SqlCommand(SQL)
            Cmd.Parameters.AddWithValue("@CodigoVenda", If(CodigoVenda, ""))
            Cmd.Parameters.AddWithValue("@NumeroExtrato", If(NumeroNFCe, ""))
            Cmd.Connection = Conexao
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter

            Try
                Conexao.Open()
                Da.SelectCommand = Cmd
                Da.Fill(Ds, "tblXML_NFCe")

            Catch ex As Exception
                ' After this message the DataSet has no table, so the loop below throws and the
                ' outer Catch returns False.
                MessageBox.Show("Erro Ao Carregar XML Gerado!", "", MessageBoxButtons.OK)
            Finally
                Conexao.Close()
            End Try
            Dim contador As Integer = 0
            Dim Xml_gerado, Situacao, chaveAcesso, NumeroExtrato As String

            For i As Integer = 0 To Ds.Tables("tblXML_NFCe").Rows.Count - 1
                Xml_gerado = Ds.Tables("tblXML_NFCe").Rows(i)("xmlGerado")
                Situacao = Ds.Tables("tblXML_NFCe").Rows(i)("Situacao")
                chaveAcesso = Ds.Tables("tblXML_NFCe").Rows(i)("chaveAcesso")
                NumeroExtrato = Ds.Tables("tblXML_NFCe").Rows(i)("NumeroExtrato")

                txtChaveAcesso = chaveAcesso

                Dim xmlsalvar As XElement = XElement.Parse(Xml_gerado)
                xmlsalvar.Save(PastaSalvar & "\" & chaveAcesso & "-nfe.xml")

                Dim Situacao_ As String = "Status: Enviado"

                ' The row is set to 'Enviado' before any reply arrives. A later GerarNumeroNFCe
                ' for the same sale still counts it as not 'Autorizado' and reuses this number.
                MudarStatusNFCe(CodigoVenda, NumeroExtrato, "Enviado")


                contador += 1
            Next
            If contador > 0 Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sets Situacao for one sale and number. It overwrites the module-level con, Cmd and
    ''' strCmdSalvar on every call.
    ''' </summary>
    Private Sub MudarStatusNFCe(ByVal Cod_Venda, ByVal Num_NFCe, ByVal Situacao)
        Try

            Dim NNum_NFCe As Integer = NumeroNFCe

            Dim Registro As String = " 
Alterado DataHora: " & Now.ToString("dd/MM/yyyy HH:mm:ss") & " Usuario: NFCe Automatico"

            strCmdSalvar = "

  UPDATE tblXML_NFCe
   SET Situacao = @Situacao
 WHERE NumeroExtrato = @NumeroExtrato  and CodigoVenda = @CodigoVenda

"
            ' A new connection is built on each call, so the check below always finds it closed
            ' and opens it.
            con = New SqlConnection(strCon)
            Cmd = New SqlCommand(strCmdSalvar, con)
            Cmd.Parameters.AddWithValue("@Situacao", If(Situacao, ""))
            Cmd.Parameters.AddWithValue("@NumeroExtrato", If(Num_NFCe, ""))
            Cmd.Parameters.AddWithValue("@CodigoVenda", If(Cod_Venda, ""))
            If con.State = ConnectionState.Open Then

            Else
                con.Open()
            End If
            Cmd.ExecuteNonQuery()

        Catch ex As Exception
        Finally
            ' The connection is disposed even when the update fails, and that failure is not
            ' reported to the caller.
            con.Dispose()
        End Try
    End Sub
End Module
