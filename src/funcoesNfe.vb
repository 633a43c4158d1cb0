Imports System.Data.SqlClient

''' <summary>
''' Helpers for the access key and for recording a document that UniNFe rejected.
''' </summary>
Module funcoesNfe

    Private ReadOnly Aleatorio As New Random()

    ''' <summary>
    ''' Keeps only the digits, so "12.345.678/0001-95" gives "12345678000195".
    ''' </summary>
    Public Function removeFormatacao(ByVal cnpj) As String
        Return New String(Convert.ToString(cnpj).Where(Function(c) Char.IsDigit(c)).ToArray())
    End Function

    ''' <summary>
    ''' A random Integer from minimo to maximo, both included.
    ''' </summary>
    Public Function RandomNumber(ByVal maximo As Integer, ByVal minimo As Integer) As Integer
        SyncLock Aleatorio
            Return Aleatorio.Next(minimo, maximo + 1)
        End SyncLock
    End Function

    ''' <summary>
    ''' The access key's check digit: the digits weighted 2 to 9 from the right, restarting at 2;
    ''' a remainder of 0 or 1 gives 0, any other gives 11 minus the remainder.
    ''' </summary>
    Public Function modulo11(ByVal chave) As Integer
        Dim soma As Integer = 0
        Dim peso As Integer = 2
        Dim digitos As String = Convert.ToString(chave)
        For i = digitos.Length - 1 To 0 Step -1
            soma += Val(digitos(i)) * peso
            peso = If(peso = 9, 2, peso + 1)
        Next
        Dim resto As Integer = soma Mod 11
        Return If(resto < 2, 0, 11 - resto)
    End Function

    ''' <summary>
    ''' The tblXML_NFCe row of that access key gets Situacao = StatusNota and the message appended
    ''' to Mensagem_Retorno. Never throws.
    ''' </summary>
    Public Sub RegistrarRetornoErroNFCe(ByVal DataEntrada, ByVal HoraEntrada, ByVal DataSaida, ByVal HoraSaida, ByVal DataRetorno, ByVal chaveAcesso, ByVal Retorno, ByVal nProtocolo, ByVal CST, ByVal Origem, ByVal Tipo, ByVal StatusNota)
        RegistrarErro("update tblXML_NFCe set Situacao = @Situacao, Mensagem_Retorno = isnull(Mensagem_Retorno, '') + @Mensagem where chaveAcesso = @chave", StatusNota, Retorno, chaveAcesso)
    End Sub

    ''' <summary>
    ''' The tblNFe row of that chave_nfe gets Sistuacao_nfe = StatusNota and the message appended to
    ''' Historico. Never throws.
    ''' </summary>
    Public Sub RegistrarRetornoErroNFe(ByVal DataEntrada, ByVal HoraEntrada, ByVal DataSaida, ByVal HoraSaida, ByVal DataRetorno, ByVal chaveAcesso, ByVal Retorno, ByVal nProtocolo, ByVal CST, ByVal Origem, ByVal Tipo, ByVal StatusNota, ByVal DataHoraAtualizacao)
        RegistrarErro("update tblNFe set Sistuacao_nfe = @Situacao, Historico = isnull(Historico, '') + @Mensagem where chave_nfe = @chave", StatusNota, Retorno, chaveAcesso)
    End Sub

    Private Sub RegistrarErro(ByVal strCmd, ByVal StatusNota, ByVal Retorno, ByVal chaveAcesso)
        Try
            Using con As New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco)
                Dim Cmd As New SqlCommand(strCmd, con)
                Cmd.Parameters.AddWithValue("@Situacao", Convert.ToString(StatusNota))
                Cmd.Parameters.AddWithValue("@Mensagem", vbNewLine & Convert.ToString(Retorno))
                Cmd.Parameters.AddWithValue("@chave", Convert.ToString(chaveAcesso))
                con.Open()
                Cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception

        End Try
    End Sub

End Module
