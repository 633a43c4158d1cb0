Imports System.Reflection
Imports NFe_NFCe_BelsaRia.My

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the program's settings, the folder the program runs in, and a call to a
''' private member of the program, the way its own event handlers reach it.
''' </summary>
Friend Module Ambiente

    ''' <summary>
    ''' The runner starts in its own folder; the program runs in the one tests/run.sh prepared.
    ''' </summary>
    Public ReadOnly Property Configuracoes As MySettings
        Get
            Environment.CurrentDirectory = Environment.GetEnvironmentVariable("NFE_PASTA_TESTES")
            Return MySettings.Default
        End Get
    End Property

    Public Function Chamar(ByVal alvo As Object, ByVal nome As String, ParamArray argumentos() As Object) As Object
        Dim tipo As Type = If(TypeOf alvo Is Type, CType(alvo, Type), alvo.GetType)
        Dim metodo = tipo.GetMethod(nome, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public)
        Return metodo.Invoke(If(TypeOf alvo Is Type, Nothing, alvo), argumentos)
    End Function

End Module
