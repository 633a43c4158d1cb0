Imports System.IO

''' <summary>
''' Creates the folders the program works in, parents included. Neither member throws.
''' </summary>
Module Criar_Pasta_Uso_Sistema

    Public Sub ConferirPasta_Criar_OU_Abrir_Pasta(ByVal pasta)
        Try
            If Not Directory.Exists(pasta) Then
                Directory.CreateDirectory(pasta)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns whether the folder exists once the creation was tried.
    ''' </summary>
    Public Function ConferirMultiplasPastas_Criar_OU_Abrir_Pasta(ByVal pasta) As Boolean
        ConferirPasta_Criar_OU_Abrir_Pasta(pasta)
        Try
            Return Directory.Exists(pasta)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
