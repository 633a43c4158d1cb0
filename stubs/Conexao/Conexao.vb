' Conexao: a stand-in for the internet address that the program requests before each document
' (its setting EnderecoVerificaConexao), for running and testing it here, where there is no
' internet. It answers every HTTP request on 127.0.0.1:<port> with 200 OK and an empty body.
'
' Usage: mono Conexao.exe [port]   (default 8081; runs until killed)
Imports System.Net

Module Conexao

    Sub Main(ByVal args As String())
        Dim porta As String = If(args.Length > 0, args(0), "8081")
        Dim ouvinte As New HttpListener()
        ouvinte.Prefixes.Add("http://127.0.0.1:" & porta & "/")
        ouvinte.Start()
        Do
            Dim contexto As HttpListenerContext = ouvinte.GetContext()
            contexto.Response.StatusCode = 200
            contexto.Response.Close()
        Loop
    End Sub

End Module
