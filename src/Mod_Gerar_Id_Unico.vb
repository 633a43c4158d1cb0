Imports System.Data.SqlClient
Module Mod_Gerar_Id_Unico
    Dim con As SqlConnection
    Dim adpt As SqlDataAdapter
    Dim tabela As DataTable
    Dim Cmd As SqlCommand
    Dim dr As SqlDataReader
    Dim incluindo As Boolean
    Dim strCmdSalvar As String
    Dim verificaoSenha As String
    Dim resultado As MsgBoxResult
    Dim qtdRetorno As String
    Public Codigo_Id_Unico As String

    Dim strCon As String = "server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & ""
    Dim nomePc As String = System.Environment.MachineName
    Dim numeroPadrao As String = "5"
    Dim CodCaixa As String = My.Settings.NumCadCaixa
    ''' <summary>
    ''' Relies on nomePc being declared above, since module fields initialize in declaration order.
    ''' </summary>
    Public IncluirNomePc As String = nomePc
    Dim StatusCupom As String = "Nova"
    Public DataHoraAtualizacao As String = ""
    Dim UltimoMomento As Date

    Function gerar_Id_Unica(ByVal tabela)

        DataHoraAtualizacao = Now.ToString("yyyyMMdd HH:mm:ss.fff")

        ' "5", the register number and the time to the tick, one tick past the previous id when the
        ' clock has not moved on since, so each call gets its own id.
        Dim momento As Date = Now
        If momento <= UltimoMomento Then momento = UltimoMomento.AddTicks(1)
        UltimoMomento = momento
        Codigo_Id_Unico = numeroPadrao & CodCaixa & momento.ToString("yyyyMMddHHmmssfffffff")

        Return True
    End Function

End Module
