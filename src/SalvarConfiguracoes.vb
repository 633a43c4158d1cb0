' Saves one named setting to tblConfiguracaoGeral in the configured database, updating it when a
' row with the same Descricao exists and inserting it otherwise. Before the SQL runs,
' gerar_Id_Unica is called so the shared Codigo_Id_Unico and DataHoraAtualizacao fields hold fresh
' values for the insert. Failures are reported to the user in a message box instead of being
' thrown.
Imports System.Data.SqlClient
Imports System.Threading
Module SalvarConfiguracoes
    Dim con As SqlConnection
    Dim adpt As SqlDataAdapter
    Dim tabela As DataTable
    Dim Cmd As SqlCommand
    Dim dr As SqlDataReader 'sqlDataReader é um objeto que possibilita armazenar a informação que e trazida do banco de dados.
    Dim incluindo As Boolean
    Dim strCmdSalvar As String
    Dim strCmdAlterar As String
    Dim trd As Thread

    Dim strCon As String = "server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & ""
    Dim nomePc As String = System.Environment.MachineName

    Sub SalvarConfiguracaoMensagem(ByVal Descrica, ByVal Obs, ByVal Definicao)
        Try
            Dim resultado As MsgBoxResult
            ' Must run before the parameters are added, since @pIdUnica and @pDataHoraAtualizacao
            ' read the fields this call sets.
            Mod_Gerar_Id_Unico.gerar_Id_Unica("tblConfiguracaoGeral")
            ' The update changes only Definicao, so an existing row keeps its Obs, IdUnica, NomePc
            ' and DataHoraatualizacao; the closing select returns the saved row in either case.
            strCmdSalvar = "
declare @TemConfiguracao as int;
Declare @Descricao as nvarchar(max);
Declare @Obs as nvarchar(max);
Declare @Definicao as nvarchar(max);

set @Descricao = @pDescricao
set @Obs = @pObs
set @Definicao = @pDefinicao

set @TemConfiguracao = (select count(*) from tblConfiguracaoGeral where Descricao = @Descricao)

if @TemConfiguracao > 0
update tblConfiguracaoGeral set Definicao = @Definicao
where Descricao = @Descricao

else
insert into tblConfiguracaoGeral (Descricao, Obs, Definicao, IdUnica, NomePc, DataHoraatualizacao)
values
(@Descricao, @Obs, @Definicao,
@pIdUnica, @pNomePc, @pDataHoraAtualizacao)

select Descricao,  Definicao from tblConfiguracaoGeral where Descricao = @Descricao

"
            Dim acNumeros = New AutoCompleteStringCollection()

            con = New SqlConnection(strCon) 'armazenando a conexão do banco na variavel con.
            Cmd = New SqlCommand(strCmdSalvar, con)
            ' Each argument goes through Convert.ToString, so any type can be passed and a Nothing
            ' argument is stored as an empty string.
            Cmd.Parameters.AddWithValue("@pDescricao", Convert.ToString(Descrica))
            Cmd.Parameters.AddWithValue("@pObs", Convert.ToString(Obs))
            Cmd.Parameters.AddWithValue("@pDefinicao", Convert.ToString(Definicao))
            Cmd.Parameters.AddWithValue("@pIdUnica", Codigo_Id_Unico)
            Cmd.Parameters.AddWithValue("@pNomePc", IncluirNomePc)
            Cmd.Parameters.AddWithValue("@pDataHoraAtualizacao", DataHoraAtualizacao)
            Try 'comeca o tente 
                con.Open() ' A conexão

                dr = Cmd.ExecuteReader() 'executa tudo o que estiver na variavel cmd e joga na dr.

                If dr.Read Then
                    Dim Descricao As String = dr("Descricao").ToString
                    Dim DefinicaoBanco As String = dr("Definicao").ToString

                End If

            Catch ex As Exception 'ex pode ser qualquer nome
                ' Errors from opening the connection or running the batch show the full exception
                ' text; the Finally disposes the connection either way.
                MsgBox("Não foi possivel conectar ao banco de dados para salvar alteração de perfil, erro 01:" & vbCrLf & ex.ToString, vbInformation, "Erro ao Conectar")
            Finally ' é indepedente se vai dar erro ou não, vai acontecer sempre no final
                con.Dispose()
            End Try

        Catch ex As Exception
            MsgBox("Não foi possivel salvar a configuração " & Convert.ToString(Descrica) & ", erro:" & vbCrLf & ex.ToString, vbInformation, "Erro ao Salvar")
        End Try
    End Sub

End Module
