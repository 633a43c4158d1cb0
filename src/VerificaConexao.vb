''' <summary>
''' Tells whether the address in the EnderecoVerificaConexao setting answers, which stands for
''' the internet connection that UniNFe needs.
''' </summary>
Module VerificaConexao

    Public Function VerificaConexao_WebClient() As Boolean
        Try
            Using cliente As New Net.WebClient()
                cliente.DownloadData(My.Settings.EnderecoVerificaConexao)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
