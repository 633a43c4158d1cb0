Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts each value of the database access file into one line of text (AES, with a random IV
''' in front of the cipher text, all in Base64) and decrypts such a line back to the exact text.
''' </summary>
Module CriptografiaDoSistema

    Private ReadOnly Sal As Byte() = Encoding.UTF8.GetBytes("NFe_NFCe_BelsaRia.AcessoBancoDados")
    Private Const Frase As String = "Acesso ao banco de dados do emissor NFC-e / NF-e"

    Private Function CriarAes() As Aes
        Dim algoritmo As Aes = Aes.Create()
        Using derivacao As New Rfc2898DeriveBytes(Frase, Sal, 1000)
            algoritmo.Key = derivacao.GetBytes(32)
        End Using
        Return algoritmo
    End Function

    Public Function CriptografarArquivo(ByVal texto As String) As String
        Using algoritmo As Aes = CriarAes()
            algoritmo.GenerateIV()
            Dim dados As Byte() = Encoding.UTF8.GetBytes(If(texto, ""))
            Using encriptador As ICryptoTransform = algoritmo.CreateEncryptor()
                Dim cifrado As Byte() = encriptador.TransformFinalBlock(dados, 0, dados.Length)
                Return Convert.ToBase64String(algoritmo.IV.Concat(cifrado).ToArray())
            End Using
        End Using
    End Function

    Public Function Descriptografar(ByVal linha As String) As String
        Dim dados As Byte() = Convert.FromBase64String(linha)
        Using algoritmo As Aes = CriarAes()
            algoritmo.IV = dados.Take(16).ToArray()
            Using decriptador As ICryptoTransform = algoritmo.CreateDecryptor()
                Return Encoding.UTF8.GetString(decriptador.TransformFinalBlock(dados, 16, dados.Length - 16))
            End Using
        End Using
    End Function

End Module
