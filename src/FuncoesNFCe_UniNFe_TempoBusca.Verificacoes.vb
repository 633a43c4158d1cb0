' Formats a CNPJ or CPF number with punctuation for display, and checks whether the UniNFe program
' is running. VerificarUniNFe first needs the web connection check to pass. It then scans the
' configured folder for the executable's name, and that scan also starts the program when no
' process of that name exists. Finally it looks for running processes by that name. Each function
' swallows exceptions and falls back to an empty string or False.
Imports System.IO

Partial Module FuncoesNFCe_UniNFe_TempoBusca

    Private Function CNPJPadraoImpressao(ByVal CNPJ) ''Mostra na MSG do FORM para Imprimir
        Dim CnpjImp As String = ""

        Try

            ' 14 characters get the 2.3.3/4-2 mask, so "12345678000190" becomes
            ' "12.345.678/0001-90". 8 characters get 2.3-3, and any other length is cut as
            ' 3.3.3-2. Fewer than 11 characters in that last case throw, and the empty string is
            ' returned.
            If CNPJ.ToString.Count = 14 Then
                Dim ba As String = CNPJ.Substring(0, 2)
                Dim bb As String = CNPJ.Substring(2, 3)
                Dim bc As String = CNPJ.Substring(5, 3)
                Dim bd As String = CNPJ.Substring(8, 4)
                Dim be As String = CNPJ.Substring(12, 2)

                CnpjImp = ba & "." & bb & "." & bc & "/" & bd & "-" & be

            ElseIf CNPJ.ToString.Count = 8 Then
                Dim ba As String = CNPJ.Substring(0, 2)
                Dim bb As String = CNPJ.Substring(2, 3)
                Dim bc As String = CNPJ.Substring(5, 3)

                CnpjImp = ba & "." & bb & "-" & bc
            Else
                ''faz Cpf 
                Dim bc As String = CNPJ.Substring(0, 3)
                Dim ac As String = CNPJ.Substring(3, 3)
                Dim bd As String = CNPJ.Substring(6, 3)
                Dim be As String = CNPJ.Substring(9, 2)

                CnpjImp = bc & "." & ac & "." & bd & "-" & be
            End If
        Catch ex2 As Exception

        End Try

        Return CnpjImp
    End Function

    Private Function VerificarUniNFe()
        Try
            If VerificarConexao_Web_Cliente() Then
                Dim nome As String = BuscarNomeExe(My.Settings.PastaUniNFe)
                Dim p() As Process = Process.GetProcessesByName(nome)
                If p.Length > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If ''VerificarConexao_Web_Cliente()
        Catch ex2 As Exception

        End Try
        Return False
    End Function

    Private Function BuscarNomeExe(ByVal pasta)
        Dim nome As String = ""
        Try
            Dim arquivos As String() = Directory.GetFiles(pasta, "*.exe")

            For Each item As String In arquivos
                Dim nomeProgram As String = Replace(item, "" & pasta & "", "")
                nomeProgram = Replace(nomeProgram, ".exe", "")
                nomeProgram = Replace(nomeProgram, "\", "")

                If nomeProgram = "uninfeservico" Then
                    Continue For
                ElseIf nomeProgram = "unins000" Then
                    Continue For
                ElseIf nomeProgram = "uninfe" Then

                    nome = nomeProgram
                    Dim processos() As Process
                    Dim nomeProcesso As String = nomeProgram
                    processos = Process.GetProcessesByName(nomeProcesso)
                    If processos.Length > 0 Then
                    Else
                        ' Starts from My.Settings.PastaUniNFe, not from the pasta argument;
                        ' VerificarUniNFe passes that same setting.
                        Process.Start(My.Settings.PastaUniNFe & "\" & nomeProcesso & ".exe")
                    End If

                End If
            Next
        Catch ex As Exception

        End Try

        ' Is "uninfe" only when that executable was found, otherwise empty.
        Return nome
    End Function

    Private Function VerificarConexao_Web_Cliente()
        Try
            If VerificaConexao.VerificaConexao_WebClient = True Then
                Return True
            Else
                Return False
            End If
        Catch ex2 As Exception

        End Try
        Return False
    End Function

End Module
