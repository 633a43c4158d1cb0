Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Threading
Imports NFe_NFCe_BelsaRia.My

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the folder the program runs in, the SQL Server stand-in holding a
''' database made from db/schema.sql, an address that answers the connection check, the
''' program's settings pointing at them, and a call to a private member of the program, the way
''' its own event handlers reach it.
''' </summary>
Friend Module Ambiente

    Public Const Servidor As String = "127.0.0.1,14331"
    Public Const NomeBanco As String = "BelsaRiaTeste"
    Public Const Usuario As String = "sa"
    Public Const Senha As String = "Senha#Teste1"

    Public ReadOnly Pasta As String = Environment.GetEnvironmentVariable("NFE_PASTA_TESTES")
    Public ReadOnly Repositorio As String = Environment.GetEnvironmentVariable("NFE_REPOSITORIO")
    Public ReadOnly Stubs As String = Environment.GetEnvironmentVariable("NFE_STUBS")

    Private iniciado As Boolean
    Private servidorSql As Process

    ''' <summary>
    ''' The program's settings, once the stand-ins run and the settings point at them. The
    ''' program's modules build their connection strings when first used, so this comes first.
    ''' </summary>
    Public ReadOnly Property Configuracoes As MySettings
        Get
            Environment.CurrentDirectory = Pasta
            If Not iniciado Then
                iniciado = True
                IniciarServidorSql()
                IniciarConexaoWeb()
                With MySettings.Default
                    .Sat_Local_Servidor = Servidor
                    .Sat_Nome_Banco = NomeBanco
                    .Sat_Usuario_Banco = Usuario
                    .Sat_Senha_Banco = Senha
                    .Usar_BancoDados_Diferentes = ""
                    .CodTaxaEntrega = TaxaEntrega
                End With
                ' The program's modules build their connection strings once, from the settings
                ' of that moment, as a started program does with its saved settings.
                For Each modulo In GetType(Form1).Assembly.GetTypes().Where(Function(t) t.IsDefined(GetType(CompilerServices.StandardModuleAttribute), False))
                    Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(modulo.TypeHandle)
                Next
            End If
            Return MySettings.Default
        End Get
    End Property

    Private Sub IniciarServidorSql()
        Dim exe As String = Path.Combine(Stubs, "SqlServer", "SqlServer.exe")
        Dim dados As String = Path.Combine(Pasta, "sql")
        Executar("mono", String.Format("""{0}"" --data ""{1}"" --create {2} --script ""{3}""", exe, dados, NomeBanco, Path.Combine(Repositorio, "db", "schema.sql")))
        servidorSql = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" --port 14331 --user {1} --password ""{2}"" --data ""{3}"" --log ""{4}""", exe, Usuario, Senha, dados, Path.Combine(Pasta, "sql.log"))) With {.UseShellExecute = False})
        File.WriteAllText(Path.Combine(Pasta, "sql.pid"), servidorSql.Id.ToString)
        Dim limite As Date = Now.AddSeconds(20)
        Do
            Try
                Using con As New SqlConnection(TextoConexao())
                    con.Open()
                End Using
                Exit Do
            Catch ex As SqlException When Now < limite
                Thread.Sleep(200)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Answers the program's connection check, since there is no internet here.
    ''' </summary>
    Private Sub IniciarConexaoWeb()
        Dim conexao = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Stubs, "Conexao", "Conexao.exe") & """ 18081") With {.UseShellExecute = False})
        File.WriteAllText(Path.Combine(Pasta, "conexao.pid"), conexao.Id.ToString)
        MySettings.Default("EnderecoVerificaConexao") = "http://127.0.0.1:18081/"
    End Sub

    Public Sub Executar(ByVal programa As String, ByVal argumentos As String)
        Using processo = Process.Start(New ProcessStartInfo(programa, argumentos) With {.UseShellExecute = False})
            processo.WaitForExit()
        End Using
    End Sub

    Public Function TextoConexao() As String
        Return "server = " & Servidor & ";database = " & NomeBanco & "; uid = " & Usuario & "; pwd = " & Senha
    End Function

    Public Function Chamar(ByVal alvo As Object, ByVal nome As String, ParamArray argumentos() As Object) As Object
        Dim tipo As Type = If(TypeOf alvo Is Type, CType(alvo, Type), alvo.GetType)
        Dim metodo = tipo.GetMethod(nome, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public)
        Return metodo.Invoke(If(TypeOf alvo Is Type, Nothing, alvo), argumentos)
    End Function

End Module
