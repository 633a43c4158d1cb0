' Answers to each kind of request, for the UniNFe stand-in (see UniNFe.vb).
' Nothing is signed or transmitted: each answer is computed from the request and from the
' records this stand-in keeps in <CNPJ>/Backup/Autorizados/<yyyyMM>:
'   <key>-nfe.xml, <key>-procNFe.xml                 authorized documents
'   <key>_<tpEvento>_<nSeq>-procEventoNFe.xml        registered events
'   ID<cUF><ano><CNPJ><mod><serie><ini><fim>-procInutNFe.xml   voided number ranges
' All reply elements are in the NF-e namespace as the default namespace (no prefixes), because
' the program's reader flattens the text and matches bare element names.
Option Explicit On
Option Strict Off

Public Module Pedidos

    Private Function PastaRetorno(ByVal pastaCnpj As String) As String
        Return Path.Combine(pastaCnpj, "Retorno")
    End Function

    Private Function PastaMes(ByVal pastaCnpj As String) As String
        Return Path.Combine(PastaAutorizados(pastaCnpj), MesAtual())
    End Function

    ' An element only when it has a value (Nothing is skipped by XElement).
    Private Function Opc(ByVal nome As String, ByVal valor As String) As XElement
        If valor Is Nothing OrElse valor = "" Then Return Nothing
        Return E(nome, valor)
    End Function

    Private Function Registro(ByVal arquivo As String) As XElement
        Try
            Return XElement.Load(arquivo)
        Catch
            Return Nothing
        End Try
    End Function

    ' ============================================================ 1. <key>-nfe.xml
    Public Sub AtenderNFe(ByVal pastaCnpj As String, ByVal arquivo As String, ByVal chave As String,
                          ByVal doc As XDocument, ByVal erroXml As String)
        Dim cnpj As String = Path.GetFileName(pastaCnpj)
        Dim infNFe As XElement = Nothing
        Dim cStat As String = ""
        Dim motivo As String = ""

        If doc Is Nothing Then
            motivo = "Rejeicao: XML mal formado: " & erroXml
        Else
            infNFe = Elemento(doc.Root, "infNFe")
            motivo = ValidarChave(chave, cStat)
            If motivo <> "" Then
                motivo = motivo & " (nome do arquivo: " & chave & "-nfe.xml)"
            ElseIf infNFe Is Nothing Then
                motivo = "Rejeicao: elemento infNFe nao encontrado no documento"
            ElseIf CStr(infNFe.Attribute("Id")) <> "NFe" & chave Then
                motivo = "Rejeicao: Id do infNFe (" & CStr(infNFe.Attribute("Id")) & ") difere de NFe + chave de acesso do nome do arquivo (" & chave & ")"
            ElseIf chave.Substring(20, 2) <> "55" AndAlso chave.Substring(20, 2) <> "65" Then
                motivo = "Rejeicao: modelo na chave de acesso (" & chave.Substring(20, 2) & ") diferente de 55 e 65"
            End If
        End If

        If motivo <> "" Then
            GravarTexto(Path.Combine(PastaRetorno(pastaCnpj), chave & "-nfe.err"), motivo)
            Log(cnpj & " " & chave & "-nfe.xml -> " & chave & "-nfe.err: " & motivo)
            Exit Sub
        End If

        ' A key this stand-in already authorized is answered again with the same protocol.
        Dim tpAmb As String = Amb(Campo(infNFe, "tpAmb"))
        Dim prot As XElement = Nothing
        For Each anterior As String In Registros(pastaCnpj, chave & "-procNFe.xml")
            Dim p As XElement = Elemento(Registro(anterior), "protNFe")
            If p IsNot Nothing AndAlso Campo(p, "cStat") = "100" Then prot = CopiaSemPrefixos(p)
        Next
        Dim repetida As Boolean = prot IsNot Nothing
        If Not repetida Then
            ' The protocol number is generated locally; with the real service nProt is assigned by
            ' SEFAZ.
            Dim nProt As String = NovoProtocolo(tpAmb, chave.Substring(0, 2))
            prot = E("protNFe", New XAttribute("versao", "4.00"),
                     E("infProt", New XAttribute("Id", "ID" & nProt),
                       E("tpAmb", tpAmb),
                       E("verAplic", VerAplic),
                       E("chNFe", chave),
                       E("dhRecbto", AgoraSefaz()),
                       E("nProt", nProt),
                       E("cStat", "100"),
                       E("xMotivo", "Autorizado o uso da NF-e")))
        End If

        ' First the reply: its own cStat 104 first, so the last cStat is the protocol's 100, and
        ' exactly one chNFe (inside infProt)...
        Dim infProt As XElement = Elemento(prot, "infProt")
        GravarXml(Path.Combine(PastaRetorno(pastaCnpj), chave & "-pro-rec.xml"),
                  E("retConsReciNFe", New XAttribute("versao", "4.00"),
                    E("tpAmb", tpAmb),
                    E("verAplic", VerAplic),
                    E("cStat", "104"),
                    E("xMotivo", "Lote processado"),
                    E("cUF", chave.Substring(0, 2)),
                    E("dhRecbto", Campo(infProt, "dhRecbto")),
                    New XElement(prot)))
        ' ...then the authorized documents (the program looks for both in the current month,
        ' once a reply with cStat 100 for this key was read; the reply carries the protocol
        ' number that the program records for an NF-e).
        Dim mes As String = PastaMes(pastaCnpj)
        GravarAtomico(Path.Combine(mes, chave & "-nfe.xml"), LerBytes(arquivo))
        Dim nfe As XElement
        If infNFe.Parent IsNot Nothing AndAlso infNFe.Parent.Name.LocalName = "NFe" Then
            nfe = CopiaSemPrefixos(infNFe.Parent)
        Else
            nfe = E("NFe", CopiaSemPrefixos(infNFe))
        End If
        GravarXml(Path.Combine(mes, chave & "-procNFe.xml"),
                  E("nfeProc", New XAttribute("versao", "4.00"), nfe, prot))

        Log(cnpj & " " & chave & "-nfe.xml (mod " & chave.Substring(20, 2) & ") -> " & chave &
            "-pro-rec.xml cStat 100 nProt " & Campo(infProt, "nProt") & If(repetida, " (ja autorizada antes: mesmo protocolo)", ""))
    End Sub

    ' ============================================================ 2. <key>-ped-sit.txt
    Public Sub AtenderSituacao(ByVal pastaCnpj As String, ByVal base As String, ByVal chave As String,
                               ByVal tpAmb As String, ByVal erro As String)
        Dim cnpj As String = Path.GetFileName(pastaCnpj)
        Dim pedido As String = base & "-ped-sit"
        If chave = "" Then
            Dim texto As String = "Rejeicao: pedido de consulta sem chNFe" & If(erro <> "", ": " & erro, "")
            GravarTexto(Path.Combine(PastaRetorno(pastaCnpj), base & "-sit.err"), texto)
            Log(cnpj & " " & pedido & " -> " & base & "-sit.err: " & texto)
            Exit Sub
        End If
        tpAmb = Amb(tpAmb)

        Dim cStat As String = ""
        Dim motivo As String = ValidarChave(chave, cStat)
        Dim prot As XElement = Nothing
        If motivo = "" Then
            Dim autorizadas As String() = Registros(pastaCnpj, chave & "-procNFe.xml")
            If autorizadas.Length = 0 Then
                cStat = "217"
                motivo = "Rejeicao: NF-e nao consta na base de dados da SEFAZ"
            ElseIf Registros(pastaCnpj, chave & "_110111_*-procEventoNFe.xml").Length > 0 Then
                ' Cancelled by an event this stand-in registered. The protNFe (cStat 100) is left
                ' out on purpose: the program takes the last cStat of the file.
                cStat = "101"
                motivo = "Cancelamento de NF-e homologado"
            Else
                cStat = "100"
                motivo = "Autorizado o uso da NF-e"
                Dim p As XElement = Elemento(Registro(autorizadas.Last()), "protNFe")
                If p IsNot Nothing Then prot = CopiaSemPrefixos(p)
            End If
        End If

        GravarXml(Path.Combine(PastaRetorno(pastaCnpj), base & "-sit.xml"),
                  E("retConsSitNFe", New XAttribute("versao", "4.00"),
                    E("tpAmb", tpAmb),
                    E("verAplic", VerAplic),
                    E("cStat", cStat),
                    E("xMotivo", motivo),
                    If(SoDigitos(Left(chave, 2), 2), E("cUF", Left(chave, 2)), Nothing),
                    E("dhRecbto", AgoraSefaz()),
                    E("chNFe", chave),
                    prot))
        Log(cnpj & " " & pedido & " chNFe " & chave & " -> " & base & "-sit.xml cStat " & cStat)
    End Sub

    ' ============================================================ 3. <base>-ped-eve.xml
    Public Sub AtenderEvento(ByVal pastaCnpj As String, ByVal base As String, ByVal doc As XDocument, ByVal erroXml As String)
        Dim cnpj As String = Path.GetFileName(pastaCnpj)
        Dim inf As XElement = If(doc Is Nothing, Nothing, Elemento(doc.Root, "infEvento"))
        If inf Is Nothing Then
            Dim texto As String = If(doc Is Nothing, "Rejeicao: XML mal formado: " & erroXml,
                                     "Rejeicao: elemento infEvento nao encontrado no pedido de evento")
            GravarTexto(Path.Combine(PastaRetorno(pastaCnpj), base & "-eve.err"), texto)
            Log(cnpj & " " & base & "-ped-eve.xml -> " & base & "-eve.err: " & texto)
            Exit Sub
        End If

        Dim chave As String = Campo(inf, "chNFe")
        Dim tpEvento As String = Campo(inf, "tpEvento")
        Dim tpAmb As String = Amb(Campo(inf, "tpAmb"))
        Dim nSeq As Integer = 1
        If Not Integer.TryParse(Campo(inf, "nSeqEvento"), nSeq) OrElse nSeq < 1 Then nSeq = 1
        Dim cOrgao As String = If(SoDigitos(Left(chave, 2), 2), Left(chave, 2), Campo(inf, "cOrgao"))
        Dim xEvento As String = ""
        Select Case tpEvento
            Case "110111" : xEvento = "Cancelamento"
            Case "110110" : xEvento = "Carta de Correcao"
        End Select

        Dim cStat As String = ""
        Dim motivo As String = ValidarChave(chave, cStat)
        If motivo = "" AndAlso xEvento = "" Then
            cStat = "491"
            motivo = "Rejeicao: tpEvento nao atendido por este servico (" & tpEvento & ")"
        End If

        Dim nProt As String = ""
        Dim dhReg As String = AgoraSefaz()
        Dim repetido As Boolean = False
        Dim nomeRegistro As String = chave & "_" & tpEvento & "_" & nSeq.ToString("00") & "-procEventoNFe.xml"
        If motivo = "" Then
            ' The same event (key, type, sequence) registered before is answered again alike.
            For Each anterior As String In Registros(pastaCnpj, nomeRegistro)
                Dim r As XElement = Elemento(Elemento(Registro(anterior), "retEvento"), "infEvento")
                If r IsNot Nothing AndAlso Campo(r, "nProt") <> "" Then
                    nProt = Campo(r, "nProt")
                    dhReg = Campo(r, "dhRegEvent")
                    repetido = True
                End If
            Next
            If Not repetido Then nProt = NovoProtocolo(tpAmb, cOrgao)
            cStat = "135"
            motivo = "Evento registrado e vinculado a NF-e"
        End If

        Dim retEvento As XElement =
            E("retEvento", New XAttribute("versao", "1.00"),
              E("infEvento", If(nProt <> "", New XAttribute("Id", "ID" & nProt), Nothing),
                E("tpAmb", tpAmb),
                E("verAplic", VerAplic),
                Opc("cOrgao", cOrgao),
                E("cStat", cStat),
                E("xMotivo", motivo),
                Opc("chNFe", chave),
                Opc("tpEvento", tpEvento),
                Opc("xEvento", xEvento),
                E("nSeqEvento", nSeq.ToString()),
                E("dhRegEvent", dhReg),
                Opc("nProt", nProt)))

        If nProt <> "" AndAlso Not repetido Then
            Dim evento As XElement = Elemento(doc.Root, "evento")
            GravarXml(Path.Combine(PastaMes(pastaCnpj), nomeRegistro),
                      E("procEventoNFe", New XAttribute("versao", "1.00"),
                        CopiaSemPrefixos(If(evento, inf)), New XElement(retEvento)))
        End If

        ' The root must not be retEvento: the program reads the root's retEvento children.
        GravarXml(Path.Combine(PastaRetorno(pastaCnpj), base & "-eve.xml"),
                  E("retEnvEvento", New XAttribute("versao", "1.00"),
                    Opc("idLote", Campo(doc.Root, "idLote")),
                    E("tpAmb", tpAmb),
                    E("verAplic", VerAplic),
                    Opc("cOrgao", cOrgao),
                    E("cStat", "128"),
                    E("xMotivo", "Lote de evento processado"),
                    retEvento))
        Log(cnpj & " " & base & "-ped-eve.xml (" & tpEvento & " seq " & nSeq & ", chNFe " & chave & ") -> " &
            base & "-eve.xml cStat " & cStat & If(nProt <> "", " nProt " & nProt, "") & If(repetido, " (repetido)", ""))
    End Sub

    ' ============================================================ 4. <base>-ped-inu.xml
    Public Sub AtenderInutilizacao(ByVal pastaCnpj As String, ByVal base As String, ByVal doc As XDocument, ByVal erroXml As String)
        Dim cnpj As String = Path.GetFileName(pastaCnpj)
        If doc Is Nothing Then
            Dim texto As String = "Rejeicao: XML mal formado: " & erroXml
            GravarTexto(Path.Combine(PastaRetorno(pastaCnpj), base & "-inu.err"), texto)
            Log(cnpj & " " & base & "-ped-inu.xml -> " & base & "-inu.err: " & texto)
            Exit Sub
        End If
        Dim inf As XElement = If(Elemento(doc.Root, "infInut"), doc.Root)

        Dim tpAmb As String = Amb(Campo(inf, "tpAmb"))
        Dim cUF As String = Campo(inf, "cUF")
        Dim ano As String = Campo(inf, "ano")
        Dim cnpjEmit As String = Campo(inf, "CNPJ")
        Dim modelo As String = Campo(inf, "mod")
        Dim serie As String = Campo(inf, "serie")
        Dim txtIni As String = Campo(inf, "nNFIni")
        Dim txtFim As String = Campo(inf, "nNFFin")
        Dim xJust As String = Campo(inf, "xJust")

        Dim cStat As String = ""
        Dim motivo As String = ""
        Dim ini As Long = 0, fim As Long = 0
        ' Field formats (as the schema: cUF 2, ano 2, CNPJ 14, mod 2, serie up to 3, nNF up to 9 digits).
        Dim formatos As New List(Of Tuple(Of String, String, Integer, Integer)) From {
            Tuple.Create("cUF", cUF, 2, 2), Tuple.Create("ano", ano, 2, 2), Tuple.Create("CNPJ", cnpjEmit, 14, 14),
            Tuple.Create("mod", modelo, 2, 2), Tuple.Create("serie", serie, 1, 3),
            Tuple.Create("nNFIni", txtIni, 1, 9), Tuple.Create("nNFFin", txtFim, 1, 9)}
        For Each f In formatos
            If f.Item2.Length < f.Item3 OrElse f.Item2.Length > f.Item4 OrElse Not SoDigitos(f.Item2, f.Item2.Length) Then
                cStat = "225"
                motivo = "Rejeicao: Falha no Schema XML da inutilizacao (" & f.Item1 & " ausente ou invalido: '" & f.Item2 & "')"
                Exit For
            End If
        Next
        If motivo = "" Then
            ini = CLng(txtIni)
            fim = CLng(txtFim)
            If modelo <> "55" AndAlso modelo <> "65" Then
                cStat = "225" : motivo = "Rejeicao: Falha no Schema XML da inutilizacao (mod deve ser 55 ou 65)"
            ElseIf ini < 1 OrElse fim < ini Then
                cStat = "225" : motivo = "Rejeicao: Faixa de numeracao invalida (nNFIni " & ini & " maior que nNFFin " & fim & " ou zero)"
            ElseIf xJust.Length < 15 OrElse xJust.Length > 255 Then
                cStat = "225" : motivo = "Rejeicao: Falha no Schema XML da inutilizacao (xJust deve ter de 15 a 255 caracteres)"
            End If
        End If

        Dim idInut As String = ""
        Dim serie3 As String = ""
        Dim nProt As String = ""
        Dim dhRecbto As String = AgoraSefaz()
        Dim repetido As Boolean = False
        If motivo = "" Then
            serie3 = CInt(serie).ToString("000")
            idInut = "ID" & cUF & ano & cnpjEmit & modelo & serie3 & ini.ToString("000000000") & fim.ToString("000000000")
            ' A number this stand-in authorized for this CNPJ, model and series cannot be voided.
            For Each proc As String In Registros(pastaCnpj, "*-procNFe.xml")
                Dim k As String = Path.GetFileName(proc)
                k = k.Substring(0, k.Length - "-procNFe.xml".Length)
                If Not SoDigitos(k, 44) Then Continue For
                Dim n As Long = CLng(k.Substring(25, 9))
                If k.Substring(6, 14) = cnpjEmit AndAlso k.Substring(20, 2) = modelo AndAlso
                   k.Substring(22, 3) = serie3 AndAlso n >= ini AndAlso n <= fim Then
                    cStat = "241"
                    motivo = "Rejeicao: Um numero da faixa ja foi utilizado (NF-e " & n & " autorizada, chave " & k & ")"
                    Exit For
                End If
            Next
        End If
        If motivo = "" Then
            ' Ranges voided before: the same range is answered again alike, an overlap is refused.
            For Each reg As String In Registros(pastaCnpj, "ID*-procInutNFe.xml")
                Dim id As String = Path.GetFileName(reg)
                id = id.Substring(0, id.Length - "-procInutNFe.xml".Length)
                If id.Length <> 43 OrElse Not SoDigitos(id.Substring(2), 41) Then Continue For
                If id = idInut Then
                    Dim r As XElement = Elemento(Elemento(Registro(reg), "retInutNFe"), "infInut")
                    If r IsNot Nothing AndAlso Campo(r, "nProt") <> "" Then
                        nProt = Campo(r, "nProt")
                        dhRecbto = Campo(r, "dhRecbto")
                        repetido = True
                    End If
                ElseIf id.Substring(6, 14) = cnpjEmit AndAlso id.Substring(20, 2) = modelo AndAlso id.Substring(22, 3) = serie3 AndAlso
                       CLng(id.Substring(25, 9)) <= fim AndAlso CLng(id.Substring(34, 9)) >= ini Then
                    cStat = "256"
                    motivo = "Rejeicao: Uma NF-e da faixa ja esta inutilizada na Base de dados da SEFAZ (" &
                             CLng(id.Substring(25, 9)) & " a " & CLng(id.Substring(34, 9)) & ")"
                    nProt = ""
                    Exit For
                End If
            Next
        End If
        If motivo = "" Then
            ' As with authorizations and events, the protocol number for a new voided range is
            ' generated locally instead of being issued by SEFAZ.
            If Not repetido Then nProt = NovoProtocolo(tpAmb, cUF)
            cStat = "102"
            motivo = "Inutilizacao de numero homologado"
        End If

        Dim ret As XElement =
            E("retInutNFe", New XAttribute("versao", "4.00"),
              E("infInut", If(nProt <> "", New XAttribute("Id", "ID" & nProt), Nothing),
                E("tpAmb", tpAmb),
                E("verAplic", VerAplic),
                E("cStat", cStat),
                E("xMotivo", motivo),
                Opc("cUF", cUF), Opc("ano", ano), Opc("CNPJ", cnpjEmit), Opc("mod", modelo), Opc("serie", serie),
                Opc("nNFIni", txtIni), Opc("nNFFin", txtFim),
                E("dhRecbto", dhRecbto),
                Opc("nProt", nProt)))

        If cStat = "102" AndAlso Not repetido Then
            Dim pedido As XElement = If(Elemento(doc.Root, "inutNFe"), doc.Root)
            GravarXml(Path.Combine(PastaMes(pastaCnpj), idInut & "-procInutNFe.xml"),
                      E("procInutNFe", New XAttribute("versao", "4.00"), CopiaSemPrefixos(pedido), New XElement(ret)))
        End If
        GravarXml(Path.Combine(PastaRetorno(pastaCnpj), base & "-inu.xml"), ret)
        Log(cnpj & " " & base & "-ped-inu.xml (mod " & modelo & " serie " & serie & " " & txtIni & "-" & txtFim & ") -> " &
            base & "-inu.xml cStat " & cStat & If(nProt <> "", " nProt " & nProt, "") & If(repetido, " (repetido)", ""))
    End Sub

    Private Function Left(ByVal s As String, ByVal n As Integer) As String
        If s Is Nothing Then Return ""
        Return If(s.Length <= n, s, s.Substring(0, n))
    End Function

End Module
