Imports System.Data.SqlClient

''' <summary>
''' Loads the Descricao/Definicao rows stored by SalvarConfiguracoes (tblConfiguracaoGeral) and by
''' FormBancoDados (tblConfiguracaoSat) back into the settings of the same name. Rows that name no
''' setting are skipped, and so is Sat_Busca_Automatica: the main window's box owns it and stores
''' it in the settings alone (Buca_Atomatica_Padrao), so the row the dialog wrote may be older.
''' </summary>
Module BuscarConfiguracaoGeral

    Public Function CarregarConfiguracaoGeral() As Boolean
        Return CarregarConfiguracoes("select Descricao, Definicao from tblConfiguracaoGeral")
    End Function

    Public Function CarregarConfiguracoesTextBoxPDV() As Boolean
        Return CarregarConfiguracoes("select Descricao, Definicao from tblConfiguracaoSat")
    End Function

    Private Function CarregarConfiguracoes(ByVal strCmd As String) As Boolean
        Try
            Using con As New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco)
                Dim Cmd As New SqlCommand(strCmd, con)
                con.Open()
                Using dr As SqlDataReader = Cmd.ExecuteReader()
                    While dr.Read()
                        Dim Descricao As String = dr("Descricao").ToString
                        If My.Settings.Properties(Descricao) IsNot Nothing AndAlso Descricao <> "Sat_Busca_Automatica" Then
                            My.Settings(Descricao) = dr("Definicao").ToString
                        End If
                    End While
                End Using
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
