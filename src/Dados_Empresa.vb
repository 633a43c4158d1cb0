Imports System.Data.SqlClient

''' <summary>
''' Loads company 1 of tblDadosEmpresa into the settings the rest of the program reads.
''' </summary>
Module Dados_Empresa

    ''' <summary>
    ''' True when the row exists.
    ''' </summary>
    Public Function Puxar_Dados_Empresa() As Boolean
        Try
            Using con As New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco)
                Dim Cmd As New SqlCommand("select top 1 CnpjEmpresa, RasaoSocial, RegimeTributario from tblDadosEmpresa where CodigoEmpresa = @CodigoEmpresa", con)
                ' The code is passed as the text "1", so only the row for company 1 is loaded.
                Cmd.Parameters.AddWithValue("@CodigoEmpresa", "1")
                con.Open()
                Using dr As SqlDataReader = Cmd.ExecuteReader()
                    If dr.Read() Then
                        ' A NULL column arrives as DBNull, whose ToString gives an empty string,
                        ' so the setting is blanked rather than an exception being thrown.
                        My.Settings.cnpjEmpresa = dr("CnpjEmpresa").ToString
                        My.Settings.RasaoSocial = dr("RasaoSocial").ToString
                        My.Settings.RegimeTributario = dr("RegimeTributario").ToString
                        Return True
                    End If
                End Using
            End Using
        Catch ex As Exception

        End Try
        ' Reached when no row matches or when opening or reading fails, since the empty Catch
        ' absorbs the error. In both cases the three settings keep their earlier values.
        Return False
    End Function

End Module
