' =============================================================================================
' uninfe.exe - STAND-IN FOR UniNFe, for running and testing the invoicing program here.
'
' It does NOT sign anything and does NOT transmit anything to any tax authority (SEFAZ).
' It watches <its folder>/<CNPJ>/Envio, checks each request file the program drops there, and
' answers it the way UniNFe's reply files would, in <CNPJ>/Retorno (and, for authorized
' documents, in <CNPJ>/Backup/Autorizados/<yyyyMM>). Every answer is computed from the request
' and from what this stand-in wrote before (its Backup records and its protocol counter);
' there are no canned answers.
'
' Requests and replies (see Pedidos.vb):
'   <key>-nfe.xml      -> Retorno/<key>-pro-rec.xml (cStat 104 + protNFe cStat 100) and
'                         Backup/Autorizados/<yyyyMM>/<key>-nfe.xml, <key>-procNFe.xml;
'                         a document that fails its checks -> Retorno/<key>-nfe.err
'   <key>-ped-sit.txt  -> Retorno/<key>-sit.xml (100 authorized, 101 cancelled, 217 unknown)
'   <base>-ped-eve.xml -> Retorno/<base>-eve.xml (128 + retEvento 135), bad XML -> -eve.err
'   <base>-ped-inu.xml -> Retorno/<base>-inu.xml (102), bad XML -> -inu.err
'   anything else      -> moved to <CNPJ>/Erro
'
' Usage: mono uninfe.exe [folder]. Without an argument the folder is the one holding uninfe.exe
' (the program starts it with no arguments and an unknown working directory). Runs until killed.
' Under Mono on Linux it restarts itself once through a copy of the Mono runtime named "uninfe"
' (<folder>/.uninfe-mono/uninfe), so that Process.GetProcessesByName("uninfe") finds it.
' =============================================================================================
Option Explicit On
Option Strict Off

Imports System.Diagnostics
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Module Programa

    Public Const VerAplic As String = "UNINFE-STANDIN_1.0"
    Public ReadOnly NFE As XNamespace = "http://www.portalfiscal.inf.br/nfe"
    Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ' Folder that holds uninfe.exe (or the one given as the first argument).
    Public PastaBase As String = ""

    Private Const IntervaloMs As Integer = 250
    ' How long a file must keep the same size and date before a non-parsing XML counts as
    ' malformed, or a text file counts as complete.
    Private ReadOnly EsperaXmlRuim As TimeSpan = TimeSpan.FromSeconds(2)
    Private ReadOnly EsperaTexto As TimeSpan = TimeSpan.FromMilliseconds(600)

    ' What was last seen of each request file: size, date and since when unchanged.
    Private Class Visto
        Public Tamanho As Long
        Public Data As DateTime
        Public Desde As DateTime
    End Class

    Private Vistos As New Dictionary(Of String, Visto)
    ' Files answered but that could not be removed from Envio (path|size|date), so they are
    ' not answered twice.
    Private JaAtendidos As New HashSet(Of String)

    Public Function Main(ByVal args As String()) As Integer
        Try
            If args IsNot Nothing AndAlso args.Length > 0 AndAlso args(0).Trim <> "" Then
                PastaBase = Path.GetFullPath(args(0))
            Else
                PastaBase = Path.GetDirectoryName(Path.GetFullPath(Assembly.GetExecutingAssembly().Location))
            End If
            Directory.CreateDirectory(PastaBase)
        Catch ex As Exception
            Console.Error.WriteLine("uninfe: pasta invalida: " & ex.Message)
            Return 1
        End Try

        ' Under Mono the process must be seen by the name "uninfe" (see IniciarComoUninfe).
        If IniciarComoUninfe(args) Then Return 0
        If Not SerInstanciaUnica() Then Return 0

        Log("Iniciado (stand-in, nao assina nem transmite). Pasta: " & PastaBase & ", pid " & Process.GetCurrentProcess().Id)

        Do
            Try
                VarrerPastas()
            Catch ex As Exception
                Log("ERRO na varredura: " & ex.Message)
            End Try
            Thread.Sleep(IntervaloMs)
        Loop
    End Function

    ' ------------------------------------------------------------------ process name under Mono

    <DllImport("libc", SetLastError:=True)>
    Private Function readlink(ByVal caminho As String, ByVal buf As Byte(), ByVal tamanho As IntPtr) As IntPtr
    End Function

    <DllImport("libc", SetLastError:=True)>
    Private Function link(ByVal origem As String, ByVal destino As String) As Integer
    End Function

    <DllImport("libc", SetLastError:=True)>
    Private Function chmod(ByVal caminho As String, ByVal modo As UInteger) As Integer
    End Function

    ' The program checks Process.GetProcessesByName("uninfe"). On Linux, Mono names a process
    ' after the file its /proc/<pid>/exe points to, i.e. "mono-sgen" for every managed exe. So,
    ' on Unix, when this process is not yet called "uninfe", it copies the Mono runtime it runs
    ' on to <PastaBase>/.uninfe-mono/uninfe, starts itself again through that copy (so the new
    ' process is named "uninfe") and returns True: the caller then exits. On Windows, or if any
    ' step fails, it returns False and this process goes on by itself.
    ' Set UNINFE_NO_REEXEC=1 to skip this.
    Private Function IniciarComoUninfe(ByVal args As String()) As Boolean
        Try
            If Environment.OSVersion.Platform <> PlatformID.Unix Then Return False
            If Environment.GetEnvironmentVariable("UNINFE_NO_REEXEC") = "1" Then Return False
            If Environment.GetEnvironmentVariable("UNINFE_REEXEC") = "1" Then Return False
            ' What Mono's GetProcessesByName will see: the name of the file /proc/<pid>/exe
            ' points to (Process.GetCurrentProcess().ProcessName says "uninfe" even when it is not).
            Dim buf(4095) As Byte
            Dim n As Integer = readlink("/proc/self/exe", buf, New IntPtr(buf.Length)).ToInt32()
            If n <= 0 Then Return False
            Dim exeAtual As String = Encoding.UTF8.GetString(buf, 0, n)
            If Path.GetFileName(exeAtual) = "uninfe" Then Return False
            If OutraInstancia() <> 0 Then
                Log("Outra instancia ja em execucao (pid " & OutraInstancia() & "); esta termina.")
                Return True
            End If

            Dim runtime As String = Path.Combine(Path.Combine(PastaBase, ".uninfe-mono"), "uninfe")
            Dim origem As New FileInfo(exeAtual)
            Dim atual As New FileInfo(runtime)
            If Not atual.Exists OrElse atual.Length <> origem.Length Then
                Directory.CreateDirectory(Path.GetDirectoryName(runtime))
                Dim tmp As String = runtime & "." & Process.GetCurrentProcess().Id & ".tmp"
                File.Copy(origem.FullName, tmp, True)
                chmod(tmp, &O755UI)
                ' Only an outdated copy is removed, and link() (atomic, never replaces) puts the
                ' new one in place: a copy removed under a running stand-in would turn that
                ' process's name into "uninfe (deleted)".
                If atual.Exists Then File.Delete(runtime)
                link(tmp, runtime)
                File.Delete(tmp)
            End If

            Dim argumentos As String = """" & Assembly.GetExecutingAssembly().Location & """"
            If args IsNot Nothing AndAlso args.Length > 0 Then argumentos &= " """ & PastaBase & """"
            Dim psi As New ProcessStartInfo(runtime, argumentos) With {.UseShellExecute = False, .WorkingDirectory = PastaBase}
            psi.EnvironmentVariables("UNINFE_REEXEC") = "1"
            Dim filho As Process = Process.Start(psi)
            Console.WriteLine("uninfe: reiniciado como processo 'uninfe', pid " & filho.Id)
            Return True
        Catch ex As Exception
            Log("Aviso: nao foi possivel iniciar como processo 'uninfe' (" & ex.Message & "); seguindo assim mesmo.")
            Return False
        End Try
    End Function

    ' Pid of another live stand-in recorded in uninfe.pid, or 0.
    Private Function OutraInstancia() As Integer
        Try
            Dim arquivo As String = Path.Combine(PastaBase, "uninfe.pid")
            If Not File.Exists(arquivo) Then Return 0
            Dim pid As Integer = 0
            If Not Integer.TryParse(File.ReadAllText(arquivo).Trim(), pid) Then Return 0
            If pid = Process.GetCurrentProcess().Id OrElse pid <= 0 Then Return 0
            Dim cmdline As String = "/proc/" & pid & "/cmdline"
            If File.Exists(cmdline) Then
                Return If(File.ReadAllText(cmdline).IndexOf("uninfe", StringComparison.OrdinalIgnoreCase) >= 0, pid, 0)
            End If
            Return If(Process.GetProcessById(pid).ProcessName.ToLowerInvariant() = "uninfe", pid, 0)
        Catch
            Return 0
        End Try
    End Function

    ' The program may start uninfe.exe again before it sees this one: only one may work.
    ' Writes uninfe.pid, waits a little and reads it back (the last writer wins).
    Private Function SerInstanciaUnica() As Boolean
        Dim meu As Integer = Process.GetCurrentProcess().Id
        If OutraInstancia() <> 0 Then
            Log("Outra instancia ja em execucao (pid " & OutraInstancia() & "); esta termina.")
            Return False
        End If
        Try
            GravarAtomico(Path.Combine(PastaBase, "uninfe.pid"), Encoding.ASCII.GetBytes(meu.ToString()))
            Thread.Sleep(400)
            If OutraInstancia() <> 0 Then
                Log("Outra instancia iniciada ao mesmo tempo (pid " & OutraInstancia() & "); esta termina.")
                Return False
            End If
        Catch ex As Exception
            Log("Aviso: uninfe.pid: " & ex.Message)
        End Try
        Return True
    End Function

    ' ------------------------------------------------------------------ polling

    ' One pass: every <PastaBase>/<CNPJ>/Envio.
    Private Sub VarrerPastas()
        Dim atuais As New HashSet(Of String)
        For Each pastaCnpj As String In Directory.GetDirectories(PastaBase)
            Dim envio As String = Path.Combine(pastaCnpj, "Envio")
            If Not Directory.Exists(envio) Then Continue For
            Dim arquivos As String() = {}
            Try
                arquivos = Directory.GetFiles(envio)
            Catch ex As Exception
                Continue For
            End Try
            Array.Sort(arquivos, StringComparer.Ordinal)
            For Each arquivo As String In arquivos
                atuais.Add(arquivo)
                Try
                    ExaminarArquivo(pastaCnpj, arquivo)
                Catch ex As Exception
                    Log("ERRO em " & arquivo & ": " & ex.Message)
                End Try
            Next
        Next
        ' Forget files that are gone.
        For Each k As String In Vistos.Keys.ToList()
            If Not atuais.Contains(k) Then Vistos.Remove(k)
        Next
        JaAtendidos.RemoveWhere(Function(s) Not atuais.Contains(s.Split("|"c)(0)))
    End Sub

    Private Sub ExaminarArquivo(ByVal pastaCnpj As String, ByVal arquivo As String)
        Dim info As New FileInfo(arquivo)
        If Not info.Exists Then Exit Sub
        Dim marca As String = arquivo & "|" & info.Length & "|" & info.LastWriteTimeUtc.Ticks
        If JaAtendidos.Contains(marca) Then Exit Sub

        ' How long the file has been unchanged.
        Dim v As Visto = Nothing
        If Not Vistos.TryGetValue(arquivo, v) OrElse v.Tamanho <> info.Length OrElse v.Data <> info.LastWriteTimeUtc Then
            v = New Visto With {.Tamanho = info.Length, .Data = info.LastWriteTimeUtc, .Desde = DateTime.UtcNow}
            Vistos(arquivo) = v
        End If
        Dim parado As TimeSpan = DateTime.UtcNow - v.Desde

        Dim nome As String = info.Name
        Dim tipo As String = TipoPedido(nome)
        Dim atendido As Boolean = False

        Select Case tipo
            Case "-nfe.xml", "-ped-eve.xml", "-ped-inu.xml", "-ped-sit.xml"
                Dim doc As XDocument = Nothing
                Dim erro As String = ""
                If Not LerXml(arquivo, doc, erro) Then
                    ' Maybe still being written: only malformed once it stopped changing.
                    If parado < EsperaXmlRuim Then Exit Sub
                    doc = Nothing
                End If
                Dim base As String = nome.Substring(0, nome.Length - tipo.Length)
                Select Case tipo
                    Case "-nfe.xml" : Pedidos.AtenderNFe(pastaCnpj, arquivo, base, doc, erro)
                    Case "-ped-eve.xml" : Pedidos.AtenderEvento(pastaCnpj, base, doc, erro)
                    Case "-ped-inu.xml" : Pedidos.AtenderInutilizacao(pastaCnpj, base, doc, erro)
                    Case "-ped-sit.xml"
                        Dim chave As String = ""
                        If doc IsNot Nothing Then chave = Campo(doc.Root, "chNFe")
                        Pedidos.AtenderSituacao(pastaCnpj, base, chave, If(doc Is Nothing, "", Campo(doc.Root, "tpAmb")), erro)
                End Select
                atendido = True

            Case "-ped-sit.txt"
                If parado < EsperaTexto Then Exit Sub
                Dim campos As Dictionary(Of String, String) = LerCamposTexto(arquivo)
                Dim base As String = nome.Substring(0, nome.Length - tipo.Length)
                Dim chave As String = If(campos.ContainsKey("chnfe"), campos("chnfe"), "")
                Dim tpAmb As String = If(campos.ContainsKey("tpamb"), campos("tpamb"), "")
                Pedidos.AtenderSituacao(pastaCnpj, base, chave, tpAmb, If(campos.ContainsKey("chnfe"), "", "campo chNFe ausente"))
                atendido = True

            Case Else
                If nome.EndsWith(".tmp", StringComparison.OrdinalIgnoreCase) Then Exit Sub
                If parado < EsperaXmlRuim Then Exit Sub
                Dim pastaErro As String = Path.Combine(pastaCnpj, "Erro")
                Directory.CreateDirectory(pastaErro)
                Dim destino As String = Path.Combine(pastaErro, nome)
                If File.Exists(destino) Then File.Delete(destino)
                File.Move(arquivo, destino)
                Log(Path.GetFileName(pastaCnpj) & " " & nome & " -> tipo de pedido desconhecido, movido para Erro")
                Vistos.Remove(arquivo)
                Exit Sub
        End Select

        If atendido Then
            ' UniNFe consumes the request.
            Vistos.Remove(arquivo)
            Try
                File.Delete(arquivo)
            Catch ex As Exception
                JaAtendidos.Add(marca)
                Log("Aviso: nao foi possivel remover " & arquivo & ": " & ex.Message)
            End Try
        End If
    End Sub

    ' The request kind, from the end of the file name (case-insensitive).
    Private Function TipoPedido(ByVal nome As String) As String
        Dim n As String = nome.ToLowerInvariant()
        For Each t As String In {"-ped-sit.txt", "-ped-sit.xml", "-ped-eve.xml", "-ped-inu.xml", "-nfe.xml"}
            If n.EndsWith(t) AndAlso n.Length > t.Length Then Return t
        Next
        Return ""
    End Function

    ' ------------------------------------------------------------------ reading helpers

    Public Function LerBytes(ByVal arquivo As String) As Byte()
        Using fs As New FileStream(arquivo, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Using ms As New MemoryStream()
                fs.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ' True when the file is well-formed XML; otherwise the parser's message goes in erro.
    Private Function LerXml(ByVal arquivo As String, ByRef doc As XDocument, ByRef erro As String) As Boolean
        Try
            Dim dados As Byte() = LerBytes(arquivo)
            If dados.Length = 0 Then
                erro = "arquivo vazio"
                Return False
            End If
            Dim cfg As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
            Using ms As New MemoryStream(dados)
                Using r As XmlReader = XmlReader.Create(ms, cfg)
                    doc = XDocument.Load(r)
                End Using
            End Using
            erro = ""
            Return True
        Catch ex As Exception
            erro = ex.Message
            Return False
        End Try
    End Function

    ' Lines "field|value" (the -ped-sit.txt request). Field names are kept in lower case.
    Private Function LerCamposTexto(ByVal arquivo As String) As Dictionary(Of String, String)
        Dim campos As New Dictionary(Of String, String)
        Dim texto As String = New UTF8Encoding(False).GetString(LerBytes(arquivo)).TrimStart(ChrW(&HFEFF))
        For Each linha As String In texto.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim p As Integer = linha.IndexOf("|"c)
            If p <= 0 Then Continue For
            Dim campo As String = linha.Substring(0, p).Trim().ToLowerInvariant()
            If Not campos.ContainsKey(campo) Then campos(campo) = linha.Substring(p + 1).Trim().TrimEnd("|"c)
        Next
        Return campos
    End Function

    ' First element named nome (any namespace) at or below el.
    Public Function Elemento(ByVal el As XElement, ByVal nome As String) As XElement
        If el Is Nothing Then Return Nothing
        Return el.DescendantsAndSelf().FirstOrDefault(Function(x) x.Name.LocalName = nome)
    End Function

    ' Trimmed text of the first element named nome (any namespace) at or below el, or "".
    Public Function Campo(ByVal el As XElement, ByVal nome As String) As String
        Dim x As XElement = Elemento(el, nome)
        If x Is Nothing Then Return ""
        Return x.Value.Trim()
    End Function

    ' ------------------------------------------------------------------ writing helpers

    ' An element in the NF-e namespace (serialized as the default namespace, no prefix).
    Public Function E(ByVal nome As String, ByVal ParamArray conteudo As Object()) As XElement
        Return New XElement(NFE + nome, conteudo)
    End Function

    ' Writes the whole file under a temporary ".tmp" name, then renames it into place, so the
    ' program (which reads any *.xml / *.err it sees) never reads half a file.
    Public Sub GravarAtomico(ByVal destino As String, ByVal dados As Byte())
        Directory.CreateDirectory(Path.GetDirectoryName(destino))
        Dim tmp As String = destino & "." & Process.GetCurrentProcess().Id & ".tmp"
        File.WriteAllBytes(tmp, dados)
        If File.Exists(destino) Then File.Delete(destino)
        File.Move(tmp, destino)
    End Sub

    Public Sub GravarXml(ByVal destino As String, ByVal raiz As XElement)
        Dim cfg As New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = True}
        Using ms As New MemoryStream()
            Using w As XmlWriter = XmlWriter.Create(ms, cfg)
                Dim d As New XDocument(New XDeclaration("1.0", "utf-8", Nothing), raiz)
                d.Save(w)
            End Using
            GravarAtomico(destino, ms.ToArray())
        End Using
    End Sub

    Public Sub GravarTexto(ByVal destino As String, ByVal texto As String)
        GravarAtomico(destino, New UTF8Encoding(False).GetBytes(texto & vbCrLf))
    End Sub

    ' Copy of an element with its namespace declarations dropped, so that inside a reply it
    ' takes the reply's default namespace instead of bringing prefixes along.
    Public Function CopiaSemPrefixos(ByVal el As XElement) As XElement
        Dim c As New XElement(el)
        For Each x As XElement In c.DescendantsAndSelf()
            x.Attributes().Where(Function(a) a.IsNamespaceDeclaration).Remove()
        Next
        Return c
    End Function

    ' ------------------------------------------------------------------ keys, times, numbers

    ' Check digit of a 43-digit key: mod 11, weights 2..9 from the rightmost digit.
    Public Function DigitoChave(ByVal chave43 As String) As Integer
        Dim soma As Integer = 0
        Dim peso As Integer = 2
        For i As Integer = chave43.Length - 1 To 0 Step -1
            soma += (AscW(chave43(i)) - AscW("0"c)) * peso
            peso = If(peso = 9, 2, peso + 1)
        Next
        Dim resto As Integer = soma Mod 11
        Return If(resto < 2, 0, 11 - resto)
    End Function

    Public Function SoDigitos(ByVal s As String, ByVal tamanho As Integer) As Boolean
        Return s IsNot Nothing AndAlso s.Length = tamanho AndAlso s.All(Function(c) c >= "0"c AndAlso c <= "9"c)
    End Function

    ' "" when the access key is valid; otherwise cStat (490 length, 236 check digit) and reason.
    Public Function ValidarChave(ByVal chave As String, ByRef cStat As String) As String
        If Not SoDigitos(chave, 44) Then
            cStat = "490"
            Return "Rejeicao: Chave de Acesso invalida (deve ter 44 digitos numericos)"
        End If
        If DigitoChave(chave.Substring(0, 43)) <> AscW(chave(43)) - AscW("0"c) Then
            cStat = "236"
            Return "Rejeicao: Chave de Acesso com digito verificador invalido"
        End If
        cStat = ""
        Return ""
    End Function

    ' Now in Brasilia time (UTC-03:00), as SEFAZ stamps its replies.
    Public Function AgoraSefaz() As String
        Return DateTime.UtcNow.AddHours(-3).ToString("yyyy-MM-dd'T'HH:mm:ss", Inv) & "-03:00"
    End Function

    ' Month folder, as the program computes it (local time of this machine).
    Public Function MesAtual() As String
        Return DateTime.Now.ToString("yyyyMM", Inv)
    End Function

    Public Function PastaAutorizados(ByVal pastaCnpj As String) As String
        Return Path.Combine(Path.Combine(pastaCnpj, "Backup"), "Autorizados")
    End Function

    ' Files matching padrao in any Backup/Autorizados/<yyyyMM> folder of this CNPJ.
    Public Function Registros(ByVal pastaCnpj As String, ByVal padrao As String) As String()
        Dim pasta As String = PastaAutorizados(pastaCnpj)
        If Not Directory.Exists(pasta) Then Return New String() {}
        Dim r As String() = Directory.GetFiles(pasta, padrao, SearchOption.AllDirectories)
        Array.Sort(r, StringComparer.Ordinal)
        Return r
    End Function

    ' New 15-digit protocol number: tpAmb(1) cUF(2) yy(2) sequence(10). The sequence lives in
    ' uninfe-nprot.txt beside the exe, so numbers never repeat across restarts.
    Public Function NovoProtocolo(ByVal tpAmb As String, ByVal cUF As String) As String
        Dim contador As String = Path.Combine(PastaBase, "uninfe-nprot.txt")
        Dim seq As Long = 0
        If File.Exists(contador) Then Long.TryParse(File.ReadAllText(contador).Trim(), seq)
        seq += 1
        GravarAtomico(contador, Encoding.ASCII.GetBytes(seq.ToString(Inv)))
        If tpAmb <> "1" Then tpAmb = "2"
        If Not SoDigitos(cUF, 2) Then cUF = "99"
        Return tpAmb & cUF & DateTime.Now.ToString("yy", Inv) & (seq Mod 10000000000L).ToString("D10", Inv)
    End Function

    Public Function Amb(ByVal tpAmb As String) As String
        Return If(tpAmb = "1", "1", "2")
    End Function

    ' One line per handled request, to the console and to uninfe.log beside the exe.
    Public Sub Log(ByVal texto As String)
        Dim linha As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Inv) & "  " & texto
        Console.WriteLine(linha)
        Try
            File.AppendAllText(Path.Combine(PastaBase, "uninfe.log"), linha & Environment.NewLine)
        Catch
        End Try
    End Sub

End Module
