Imports System.Xml

Partial Module FuncoesNFCe_UniNFe_TempoBusca

    ''' <summary>
    ''' Parses an authorized NFC-e return, whose top-level children include NFe and protNFe. It
    ''' fills the module-level receipt parts and then assembles Texto_Impressao. Produtos and
    ''' Pagamentos are only appended to, so they must be empty before the call for the receipt to
    ''' list just this document. Consumidor is also checked for empty at the end. Every exception is
    ''' caught and discarded, so a failed parse leaves whatever the fields held before.
    ''' </summary>
    Private Sub LerXMLRetorno(XmlRetorno)
        ' The outer Try guards the steps that sit outside the per-node loop: loading the whole
        ' return, the Consumidor default, and the final assembly of Texto_Impressao and Impressao.
        ' A failure in any of those ends the method without a message, and assignments already
        ' made stay in place. A failure while reading one top-level child never reaches this
        ' Catch, because the inner Try around each child absorbs it first.
        Try

            ' These hold ide values until the protNFe block builds the protocol lines.
            Dim nNF As String = ""
            Dim Serie As String = ""
            Dim dhEmi As String = ""
            ' The three variables above wait for ide. dhRecebimento is different: it is filled
            ' inside the protNFe walk itself, and the NumeroProtocolo line that prints it is built
            ' after that walk ends, so its value does not depend on whether NFe comes first. All
            ' four are locals, so each call starts them empty. The module-level blocks such as
            ' Produtos and Pagamentos do not reset this way.
            Dim dhRecebimento As String = ""

            ' Only this document holds the whole return. Every nested XmlDocument below is loaded
            ' from a string copy of one fragment. Nothing done to those copies affects this
            ' document, and each copy is dropped when its branch ends.
            Dim XmlDocumento As New XmlDocument
            ' If XmlRetorno is not well-formed XML, the outer Catch ends the method here. Nothing
            ' is assigned, not even Texto_Impressao.
            XmlDocumento.LoadXml(XmlRetorno)

            ' The loop below examines only the direct children of this root, so NFe and protNFe
            ' must sit exactly one level under it. If the root is itself NFe, or the return nests
            ' them deeper, neither test matches. The receipt is then built only from whatever the
            ' module fields already held, with the Consumidor default applied.
            Dim Nodes1 As XmlNode = XmlDocumento.DocumentElement
            ' ClienteTransportador is local to this call and is filled only by the transp branch.
            Dim ClienteTransportador As String = ""
            ' This is declared outside every loop, so it counts prod elements across all NFe nodes
            ' in the return.
            Dim contador_Produtos As Integer = 0

            ' Only nodes named exactly NFe or protNFe are used. Names are compared with Name,
            ' which includes any prefix, so a prefixed element would not match any test in this
            ' method.
            For Each nodePrincipal As XmlNode In Nodes1.ChildNodes

                ' This Try covers one top-level node. Any exception inside NFe ends the rest of
                ' that NFe's walk without a message, but a following protNFe is still read. Fields
                ' already assigned keep their values.
                Try
                    ' Name is what every test below compares. TEXT, the node's markup without its
                    ' own tag, is what gets re-parsed to reach the next level down. InnerXml
                    ' serializes the children back to a string, so a subtree nested several levels
                    ' deep is parsed again once for each level it passes through.
                    Dim NODE As String = nodePrincipal.Name
                    Dim VALOR As String = nodePrincipal.InnerText
                    Dim TEXT As String = nodePrincipal.InnerXml
                    Dim Tipo As String = nodePrincipal.NodeType
                    Dim Ltl As String = nodePrincipal.LocalName

                    ' Each NFe found is walked in full. Produtos and Pagamentos are appended to,
                    ' so they collect items from every NFe in the return. Blocks that are
                    ' assigned, such as Emitente, Consumidor and InformacaoTotais, end up holding
                    ' the values of the last NFe read.
                    If NODE = "NFe" Then
                        Dim NFe As New XmlDocument()
                        ' NFe's inner XML holds several sibling elements, which LoadXml rejects
                        ' without a single root. Wrapping it in a made-up root element makes it
                        ' loadable. The root's name is never checked, only its children's names.
                        Dim nfeteste As String = "<infNFe>" & TEXT & "</infNFe>"
                        ' If TEXT is empty, as for a self-closing NFe, the wrapper is an empty
                        ' element. The loop below then runs zero times and every field stays as it
                        ' was.
                        NFe.LoadXml(nfeteste)

                        Dim NFe_nodes As XmlNode = NFe.DocumentElement

                        ' Each pass takes one direct child of NFe. The tag tests below compare
                        ' that child's own children, never the child itself. A tag placed directly
                        ' under NFe is therefore never matched by name.
                        For Each NFe_Principal As XmlNode In NFe_nodes.ChildNodes

                            Dim NFe_NODE As String = NFe_Principal.Name
                            Dim NFe_VALOR As String = NFe_Principal.InnerText
                            Dim NFe_TEXT As String = NFe_Principal.InnerXml
                            Dim NFe_Tipo As String = NFe_Principal.NodeType
                            Dim NFe_Ltl As String = NFe_Principal.LocalName


                            Dim infNFe__ As New XmlDocument()
                            ' Each NFe child is unwrapped a second time, so the loop below sees
                            ' grandchildren of NFe. It sees ide, emit, dest, det, total, transp,
                            ' pag and infAdic from infNFe, qrCode and urlChave from infNFeSupl,
                            ' and SignedInfo, SignatureValue and KeyInfo from Signature. That is
                            ' why tags from different parents are tested side by side here.
                            Dim infNFeteste As String = "<infNFe>" & NFe_TEXT & "</infNFe>"
                            ' A grandchild whose name matches none of the tests below is passed
                            ' over without effect. Unknown or added groups in infNFe are ignored
                            ' rather than rejected.
                            infNFe__.LoadXml(infNFeteste)

                            Dim infNFe_nodes As XmlNode = infNFe__.DocumentElement

                            For Each infNFe_Principal As XmlNode In infNFe_nodes.ChildNodes

                                Dim infNFe_NODE As String = infNFe_Principal.Name
                                Dim infNFe_VALOR As String = infNFe_Principal.InnerText
                                Dim infNFe_TEXT As String = infNFe_Principal.InnerXml
                                Dim infNFe_Tipo As String = infNFe_Principal.NodeType
                                Dim infNFe_Ltl As String = infNFe_Principal.LocalName

                                ' infAdic is tested here and again in the ElseIf chain below. Both
                                ' write infCpl to Tributos, so the value is the last infCpl text
                                ' read.
                                If infNFe_NODE = "infAdic" Then

                                    Dim infAdic As New XmlDocument()
                                    Dim infAdICteste As String = "<" & infNFe_NODE & ">" & infNFe_TEXT & "</" & infNFe_NODE & ">"
                                    infAdic.LoadXml(infAdICteste)

                                    Dim infAdic_nodes As XmlNode = infAdic.DocumentElement

                                    For Each infAdic_Principal As XmlNode In infAdic_nodes.ChildNodes

                                        Dim infAdic_NODE As String = infAdic_Principal.Name
                                        Dim infAdic_VALOR As String = infAdic_Principal.InnerText
                                        Dim infAdic_TEXT As String = infAdic_Principal.InnerXml
                                        Dim infAdic_Tipo As String = infAdic_Principal.NodeType
                                        Dim infAdic_Ltl As String = infAdic_Principal.LocalName

                                        ' Only infCpl is taken from infAdic, and its whole inner
                                        ' text is stored as one string. The line wrapping applied
                                        ' to Tributos happens later, when the print text is
                                        ' assembled.
                                        If infAdic_NODE = "infCpl" Then
                                            Tributos = infAdic_VALOR
                                        End If

                                    Next
                                End If

                                If infNFe_NODE = "KeyInfo" Then
                                End If

                                If infNFe_NODE = "SignatureValue" Then
                                End If

                                If infNFe_NODE = "SignedInfo" Then
                                End If

                                ' urlChave and qrCode belong to infNFeSupl, a sibling of infNFe.
                                ' They are reachable at this level because of the double
                                ' unwrapping above.
                                If infNFe_NODE = "urlChave" Then
                                    ' The URL is stored as read. During assembly it is printed on
                                    ' its own "ct-" line, between the fixed "Consulte pela chave
                                    ' de acesso em" line and the access key.
                                    LinkChave = infNFe_VALOR
                                End If

                                If infNFe_NODE = "qrCode" Then
                                    ' QRCodeNFCe is stored for the caller. The print text itself
                                    ' carries only the "qrcode" marker line.
                                    QRCodeNFCe = infNFe_VALOR
                                End If

                                ' From here down the tests form a single If/ElseIf chain, so each
                                ' grandchild is handled by at most one of the branches below. The
                                ' separate If tests above run first and independently of this
                                ' chain.
                                If infNFe_NODE = "ide" Then

                                    Dim ide As New XmlDocument()
                                    Dim detelindo As String = "<ide>" & infNFe_TEXT & "</ide>"
                                    ide.LoadXml(detelindo)

                                    ' ide is walked only one level down. A nested group inside ide
                                    ' would fall through the chain below without matching any
                                    ' name.
                                    Dim ide_nodes As XmlNode = ide.DocumentElement
                                    For Each ide_Principal As XmlNode In ide_nodes.ChildNodes

                                        Dim ide_NODE As String = ide_Principal.Name
                                        Dim ide_VALOR As String = ide_Principal.InnerText
                                        Dim ide_TEXT As String = ide_Principal.InnerXml
                                        Dim ide_Tipo As String = ide_Principal.NodeType
                                        Dim ide_Ltl As String = ide_Principal.LocalName

                                        ' Of the ide tags listed, only serie, nNF and dhEmi change
                                        ' anything. The other names land in empty branches, which
                                        ' has the same effect as a tag that matches no name at
                                        ' all.
                                        If ide_NODE = "cUF" Then

                                        ElseIf ide_NODE = "cNF" Then

                                        ElseIf ide_NODE = "natOp" Then

                                        ElseIf ide_NODE = "mod" Then

                                        ElseIf ide_NODE = "serie" Then
                                            ' Serie and nNF are kept as raw text, with no padding
                                            ' or numeric conversion. The protocol line shows them
                                            ' exactly as they appear in the XML, for example "1"
                                            ' and "123".
                                            Serie = ide_VALOR
                                        ElseIf ide_NODE = "nNF" Then
                                            nNF = ide_VALOR
                                        ElseIf ide_NODE = "dhEmi" Then
                                            ' The conversion and the "/" in the format string both
                                            ' follow the current culture, because "/" in a custom
                                            ' date format is the culture's date separator. If the
                                            ' value cannot be converted, the exception goes to the
                                            ' per-node Catch. Since ide comes first in infNFe,
                                            ' that leaves emit, dest, det, total and pag of this
                                            ' NFe unread.
                                            dhEmi = CType(ide_VALOR, Date).ToString("dd/MM/yyyy HH:mm:ss")
                                        ElseIf ide_NODE = "tpNF" Then

                                        ElseIf ide_NODE = "idDest" Then

                                        ElseIf ide_NODE = "cMunFG" Then

                                        ElseIf ide_NODE = "tpImp" Then

                                        ElseIf ide_NODE = "tpEmis" Then

                                        ElseIf ide_NODE = "cDV" Then

                                        ElseIf ide_NODE = "tpAmb" Then

                                        ElseIf ide_NODE = "finNFe" Then

                                        ElseIf ide_NODE = "indFinal" Then

                                        ElseIf ide_NODE = "indPres" Then

                                        ElseIf ide_NODE = "procEmi" Then

                                        End If

                                    Next

                                ElseIf infNFe_NODE = "emit" Then

                                    ' The emit branch reuses the names det, det_nodes and
                                    ' det_Principal from the item branch; here they hold the
                                    ' children of emit. Each emit resets its locals below, so a
                                    ' second NFe with a sparser emit does not inherit address
                                    ' parts from the first.
                                    Dim det As New XmlDocument()
                                    Dim emit As String = "<emit>" & infNFe_TEXT & "</emit>"
                                    det.LoadXml(emit)

                                    ' These start empty so that any tag missing from emit prints
                                    ' as blank text instead of failing the concatenation.
                                    Dim fone, CRT, CNPJ, xNome, nro, xFant, IE, xLgr, xBairro, CEP, xMun, UF, cMun, cPais, xPais As String
                                    CNPJ = ""
                                    xNome = ""
                                    xFant = ""
                                    xLgr = ""
                                    nro = ""
                                    xBairro = ""
                                    cMun = ""
                                    xMun = ""
                                    UF = ""
                                    CEP = ""
                                    cPais = ""
                                    xPais = ""
                                    fone = ""
                                    IE = ""
                                    CRT = ""

                                    Dim det_nodes As XmlNode = det.DocumentElement
                                    For Each det_Principal As XmlNode In det_nodes.ChildNodes

                                        Dim det_NODE As String = det_Principal.Name
                                        Dim det_VALOR As String = det_Principal.InnerText
                                        Dim det_TEXT As String = det_Principal.InnerXml
                                        Dim det_Tipo As String = det_Principal.NodeType
                                        Dim det_Ltl As String = det_Principal.LocalName


                                        ' Only a CNPJ element identifies the emitter here. If emit
                                        ' has no CNPJ element, CNPJ stays as the empty text set
                                        ' above, and that text is what goes to
                                        ' CNPJPadraoImpressao.
                                        If det_NODE = "CNPJ" Then
                                            CNPJ = det_VALOR
                                        ElseIf det_NODE = "xNome" Then
                                            xNome = det_VALOR
                                        ElseIf det_NODE = "xFant" Then
                                            xFant = det_VALOR
                                        ElseIf det_NODE = "enderEmit" Then

                                            ' enderEmit is the only group inside emit that is
                                            ' opened. Its children fill the address locals, and
                                            ' any address tag not in the list below is skipped.
                                            Dim enderEmit As New XmlDocument()
                                            Dim enderEmitteste As String = "<" & det_NODE & ">" & det_TEXT & "</" & det_NODE & ">"
                                            enderEmit.LoadXml(enderEmitteste)

                                            Dim enderEmit_nodes As XmlNode = enderEmit.DocumentElement
                                            For Each enderEmit_Principal As XmlNode In enderEmit_nodes.ChildNodes

                                                Dim enderEmit_NODE As String = enderEmit_Principal.Name
                                                Dim enderEmit_VALOR As String = enderEmit_Principal.InnerText
                                                Dim enderEmit_TEXT As String = enderEmit_Principal.InnerXml
                                                Dim enderEmit_Tipo As String = enderEmit_Principal.NodeType
                                                Dim enderEmit_Ltl As String = enderEmit_Principal.LocalName

                                                If enderEmit_NODE = "xLgr" Then
                                                    xLgr = enderEmit_VALOR
                                                ElseIf enderEmit_NODE = "nro" Then
                                                    nro = enderEmit_VALOR
                                                ElseIf enderEmit_NODE = "xBairro" Then
                                                    xBairro = enderEmit_VALOR
                                                ElseIf enderEmit_NODE = "cMun" Then
                                                    cMun = enderEmit_VALOR
                                                ElseIf enderEmit_NODE = "xMun" Then
                                                    xMun = enderEmit_VALOR
                                                ElseIf enderEmit_NODE = "UF" Then
                                                    UF = enderEmit_VALOR
                                                ElseIf enderEmit_NODE = "CEP" Then
                                                    CEP = enderEmit_VALOR
                                                ElseIf enderEmit_NODE = "cPais" Then
                                                    cPais = enderEmit_VALOR
                                                ElseIf enderEmit_NODE = "xPais" Then
                                                    xPais = enderEmit_VALOR
                                                ElseIf enderEmit_NODE = "fone" Then
                                                    fone = enderEmit_VALOR
                                                End If

                                            Next
                                        ElseIf det_NODE = "IE" Then
                                            IE = det_VALOR
                                        ElseIf det_NODE = "CRT" Then
                                            CRT = det_VALOR
                                        End If

                                    Next

                                    ' The address parts are joined with ", " whether or not they
                                    ' are present. For example, with no nro the line reads "Rua A,
                                    ' , Centro, ...". IE, fone, CEP and xFant are read but not
                                    ' printed.
                                    Emitente = "CNPJ: " & CNPJPadraoImpressao(CNPJ) & " " & vbNewLine & xNome & vbNewLine & xLgr & ", " & nro & ", " & xBairro & ", " & xMun & ", " & UF

                                ElseIf infNFe_NODE = "dest" Then
                                    ' dest is read like emit, with two differences. A CPF is
                                    ' accepted where a CNPJ would be, and the result goes to
                                    ' Consumidor instead of Emitente. Its locals are reset for
                                    ' each dest, so no part of an earlier customer leaks into a
                                    ' later one.
                                    Dim dest As New XmlDocument()
                                    Dim teste As String = "<" & infNFe_NODE & ">" & infNFe_TEXT & "</" & infNFe_NODE & ">"
                                    dest.LoadXml(teste)

                                    Dim fone, CNPJ, xNome, xFant, nro, IE, xLgr, xBairro, CEP, xMun, UF, cMun, cPais, xPais As String
                                    CNPJ = ""
                                    xNome = ""
                                    xFant = ""
                                    xLgr = ""
                                    nro = ""
                                    xBairro = ""
                                    cMun = ""
                                    xMun = ""
                                    UF = ""
                                    CEP = ""
                                    cPais = ""
                                    xPais = ""
                                    fone = ""
                                    Dim enderDest As String = ""
                                    IE = ""

                                    Dim dest_nodes As XmlNode = dest.DocumentElement
                                    For Each det_Principal As XmlNode In dest_nodes.ChildNodes

                                        Dim det_NODE As String = det_Principal.Name
                                        Dim det_VALOR As String = det_Principal.InnerText
                                        Dim det_TEXT As String = det_Principal.InnerXml
                                        Dim det_Tipo As String = det_Principal.NodeType
                                        Dim det_Ltl As String = det_Principal.LocalName


                                        ' If a dest held both CNPJ and CPF, the one appearing
                                        ' later in the XML would win. Both branches write the same
                                        ' variable, and the loop runs in document order.
                                        If det_NODE = "CNPJ" Then
                                            CNPJ = det_VALOR
                                        ElseIf det_NODE = "CPF" Then
                                            ' A CPF is kept in the same variable as a CNPJ, so
                                            ' both print under the one "CPF/CNPJ" label through
                                            ' the same formatter.
                                            CNPJ = det_VALOR
                                        ElseIf det_NODE = "xNome" Then
                                            xNome = det_VALOR
                                        ElseIf det_NODE = "enderDest" Then
                                            ' The address children fill the same locals that the
                                            ' Consumidor line reads. A tag absent from enderDest
                                            ' stays as the empty string set above.
                                            Dim enderDest_ As New XmlDocument()
                                            Dim enderEmitteste As String = "<" & det_NODE & ">" & det_TEXT & "</" & det_NODE & ">"
                                            enderDest_.LoadXml(enderEmitteste)

                                            Dim enderDest_nodes As XmlNode = enderDest_.DocumentElement
                                            For Each enderDest_Principal As XmlNode In enderDest_nodes.ChildNodes

                                                Dim enderDest_NODE As String = enderDest_Principal.Name
                                                Dim enderDest_VALOR As String = enderDest_Principal.InnerText
                                                Dim enderDest_TEXT As String = enderDest_Principal.InnerXml
                                                Dim enderDest_Tipo As String = enderDest_Principal.NodeType
                                                Dim EnderDest_Ltl As String = enderDest_Principal.LocalName

                                                If enderDest_NODE = "xLgr" Then
                                                    xLgr = enderDest_VALOR
                                                ElseIf enderDest_NODE = "nro" Then
                                                    nro = enderDest_VALOR
                                                ElseIf enderDest_NODE = "xBairro" Then
                                                    xBairro = enderDest_VALOR
                                                ElseIf enderDest_NODE = "cMun" Then
                                                    cMun = enderDest_VALOR
                                                ElseIf enderDest_NODE = "xMun" Then
                                                    xMun = enderDest_VALOR
                                                ElseIf enderDest_NODE = "UF" Then
                                                    UF = enderDest_VALOR
                                                ElseIf enderDest_NODE = "CEP" Then
                                                    CEP = enderDest_VALOR
                                                ElseIf enderDest_NODE = "cPais" Then
                                                    cPais = enderDest_VALOR
                                                ElseIf enderDest_NODE = "xPais" Then
                                                    xPais = enderDest_VALOR
                                                ElseIf enderDest_NODE = "fone" Then
                                                    fone = enderDest_VALOR
                                                End If
                                            Next

                                            enderDest = det_VALOR

                                        ElseIf det_NODE = "IE" Then
                                            IE = det_VALOR
                                        ElseIf det_NODE = "" Then


                                        End If
                                    Next

                                    ' This assigns rather than appends, so the last dest read sets
                                    ' the customer block. The address line is added only when xLgr
                                    ' is present, so a customer without a street prints name and
                                    ' document only.
                                    Consumidor = "CONSUMIDOR CPF/CNPJ : " & CNPJPadraoImpressao(CNPJ) & vbNewLine & xNome
                                    If xLgr <> "" Then
                                        ' Example: with xLgr "Rua A", nro "10", xBairro "Centro",
                                        ' xMun "Cidade" and UF "SP", the line reads "Rua
                                        ' A,10,Centro-Cidade-SP-CEP " followed by the formatted
                                        ' CEP. The separators are bare commas and hyphens, unlike
                                        ' the ", " used in the emitter block. The CEP goes through
                                        ' the same CNPJPadraoImpressao call as the document
                                        ' number.
                                        Consumidor = Consumidor + vbNewLine & xLgr & "," & nro & "," & xBairro & "-" & xMun & "-" & UF & "-CEP " & CNPJPadraoImpressao(CEP) & ""
                                    End If


                                ElseIf infNFe_NODE = "det" Then

                                    ' Every det appends exactly one pd/pv pair below, even a det
                                    ' with no prod child. Such a pair carries the reset values, a
                                    ' blank code and description with zero amounts, and
                                    ' contador_Produtos is not incremented for it.
                                    Dim det As New XmlDocument()
                                    Dim teste As String = "<" & infNFe_NODE & ">" & infNFe_TEXT & "</" & infNFe_NODE & ">"
                                    det.LoadXml(teste)


                                    ' These are reset for every det, so a tag missing from one
                                    ' item prints as blank text or zero instead of carrying over
                                    ' from the previous item.
                                    Dim prod_cProd, prod_cEAN, prod_xProd, prod_NCM, prod_CFOP, prod_uCom, prod_cEANTrib, prod_uTrib, prod_qTrib, prod_vUnTrib As String
                                    ' Only these three item values are converted to numbers,
                                    ' because only they are formatted with N3 or N2 when the item
                                    ' lines are built. The other item fields stay as text.
                                    Dim prod_qCom, prod_vUnCom, prod_vProd As Double
                                    Dim prod_indTot As String
                                    Dim prod_xPed As String
                                    Dim prod_nItemPed As String

                                    prod_cProd = ""
                                    prod_cEAN = ""
                                    prod_xProd = ""
                                    prod_NCM = ""
                                    prod_CFOP = ""
                                    prod_uCom = ""
                                    ' Because of these zero defaults, an item missing qCom prints
                                    ' "0,000" under a comma-decimal culture, and missing amounts
                                    ' print "0,00".
                                    prod_qCom = 0
                                    prod_vUnCom = 0
                                    prod_vProd = 0
                                    prod_cEANTrib = ""
                                    prod_uTrib = ""
                                    prod_qTrib = 0
                                    prod_vUnTrib = 0
                                    prod_indTot = ""
                                    prod_xPed = ""
                                    prod_nItemPed = ""


                                    ' Within one det, only prod and imposto are tested. Any other
                                    ' child of an item is skipped.
                                    Dim det_nodes As XmlNode = det.DocumentElement
                                    For Each det_Principal As XmlNode In det_nodes.ChildNodes

                                        Dim det_NODE As String = det_Principal.Name
                                        Dim det_VALOR As String = det_Principal.InnerText
                                        Dim det_TEXT As String = det_Principal.InnerXml
                                        Dim det_Tipo As String = det_Principal.NodeType
                                        Dim det_Ltl As String = det_Principal.LocalName


                                        ' The counter goes up before the prod children are parsed.
                                        ' If one of this item's numbers then fails to convert, the
                                        ' item is still counted. Its pd/pv pair is never written,
                                        ' because the exception leaves this NFe before the append
                                        ' below.
                                        If det_NODE = "prod" Then
                                            contador_Produtos = contador_Produtos + 1


                                            Dim prod As New XmlDocument()
                                            Dim prod_teste As String = "<" & det_NODE & ">" & det_TEXT & "</" & det_NODE & ">"
                                            prod.LoadXml(prod_teste)

                                            Dim prod_nodes As XmlNode = prod.DocumentElement
                                            For Each prod_Principal As XmlNode In prod_nodes.ChildNodes

                                                Dim prod_NODE As String = prod_Principal.Name
                                                Dim prod_VALOR As String = prod_Principal.InnerText
                                                Dim prod_TEXT As String = prod_Principal.InnerXml
                                                Dim prod_Tipo As String = prod_Principal.NodeType
                                                Dim prod_Ltl As String = prod_Principal.LocalName


                                                If prod_NODE = "cProd" Then
                                                    prod_cProd = prod_VALOR
                                                ElseIf prod_NODE = "cEAN" Then
                                                    prod_cEAN = prod_VALOR
                                                ElseIf prod_NODE = "xProd" Then
                                                    prod_xProd = prod_VALOR
                                                ElseIf prod_NODE = "NCM" Then
                                                    prod_NCM = prod_VALOR
                                                ElseIf prod_NODE = "CFOP" Then
                                                    prod_CFOP = prod_VALOR
                                                ElseIf prod_NODE = "uCom" Then
                                                    prod_uCom = prod_VALOR
                                                ElseIf prod_NODE = "qCom" Then
                                                    ' The XML number uses "." as the decimal mark. It is
                                                    ' swapped for "," before a conversion that follows
                                                    ' the current culture, so this expects a
                                                    ' comma-decimal culture such as pt-BR. For example,
                                                    ' "1.500" becomes "1,500", which is 1.5 under pt-BR
                                                    ' but 1500 under en-US, where the comma is a group
                                                    ' separator.
                                                    prod_qCom = CType(prod_VALOR.Replace(".", ","), Double)
                                                ElseIf prod_NODE = "vUnCom" Then
                                                    prod_vUnCom = CType(prod_VALOR.Replace(".", ","), Double)
                                                ElseIf prod_NODE = "vProd" Then
                                                    ' The printed line total is vProd as given in the
                                                    ' XML, not quantity times unit price recomputed, so
                                                    ' the columns need not multiply out. For example,
                                                    ' qCom "3", vUnCom "1.99" and vProd "5.97" print as
                                                    ' 3,000, 1,99 and 5,97 under pt-BR.
                                                    prod_vProd = CType(prod_VALOR.Replace(".", ","), Double)
                                                ElseIf prod_NODE = "cEANTrib" Then
                                                    prod_cEANTrib = prod_VALOR
                                                ElseIf prod_NODE = "uTrib" Then
                                                    prod_uTrib = prod_VALOR
                                                ElseIf prod_NODE = "qTrib" Then
                                                    ' qTrib and vUnTrib are kept as the raw XML text,
                                                    ' with no decimal-mark swap.
                                                    prod_qTrib = prod_VALOR
                                                ElseIf prod_NODE = "vUnTrib" Then
                                                    prod_vUnTrib = prod_VALOR
                                                ElseIf prod_NODE = "indTot" Then
                                                    prod_indTot = prod_VALOR
                                                ElseIf prod_NODE = "xPed" Then
                                                    prod_xPed = prod_VALOR
                                                ElseIf prod_NODE = "nItemPed" Then
                                                    prod_nItemPed = prod_VALOR
                                                End If
                                            Next

                                        ElseIf det_NODE = "imposto" Then

                                            Dim imposto As New XmlDocument()
                                            ' imposto is opened, and each of its ICMS, PIS, IPI
                                            ' and COFINS groups is loaded in turn. Any other tax
                                            ' group is passed over.
                                            imposto.LoadXml("<" & det_NODE & ">" & det_TEXT & "</" & det_NODE & ">")

                                            Dim imposto_nodes As XmlNode = imposto.DocumentElement
                                            For Each imposto_Principal As XmlNode In imposto_nodes.ChildNodes

                                                Dim imposto_NODE As String = imposto_Principal.Name
                                                Dim imposto_VALOR As String = imposto_Principal.InnerText
                                                Dim imposto_TEXT As String = imposto_Principal.InnerXml
                                                Dim imposto_Tipo As String = imposto_Principal.NodeType
                                                Dim imposto_Ltl As String = imposto_Principal.LocalName

                                                'ICMS
                                                If imposto_NODE = "ICMS" Then

                                                    Dim ICMS As New XmlDocument()
                                                    ' Each tax group is reloaded under a root named
                                                    ' after det_NODE, which at this point is always
                                                    ' "imposto" because of the ElseIf above. Only the
                                                    ' group's children are walked.
                                                    ICMS.LoadXml("<" & det_NODE & ">" & imposto_TEXT & "</" & det_NODE & ">")

                                                    Dim ICMS_nodes As XmlNode = ICMS.DocumentElement
                                                    For Each ICMS_Principal As XmlNode In ICMS_nodes.ChildNodes

                                                        Dim ICMS_NODE As String = ICMS_Principal.Name
                                                        Dim ICMS_VALOR As String = ICMS_Principal.InnerText
                                                        Dim ICMS_TEXT As String = ICMS_Principal.InnerXml
                                                        Dim ICMS_Tipo As String = ICMS_Principal.NodeType
                                                        Dim ICMS_Ltl As String = ICMS_Principal.LocalName

                                                        If ICMS_NODE = "aqui" Then

                                                        End If
                                                    Next
                                                ElseIf imposto_NODE = "PIS" Then
                                                    Dim PIS As New XmlDocument()
                                                    PIS.LoadXml("<" & det_NODE & ">" & imposto_TEXT & "</" & det_NODE & ">")

                                                    Dim PIS_nodes As XmlNode = PIS.DocumentElement
                                                    For Each PIS_Principal As XmlNode In PIS_nodes.ChildNodes

                                                        Dim PIS_NODE As String = PIS_Principal.Name
                                                        Dim PIS_VALOR As String = PIS_Principal.InnerText
                                                        Dim PIS_TEXT As String = PIS_Principal.InnerXml
                                                        Dim PIS_Tipo As String = PIS_Principal.NodeType
                                                        Dim PIS_Ltl As String = PIS_Principal.LocalName

                                                        If PIS_NODE = "aqui" Then

                                                        End If
                                                    Next
                                                ElseIf imposto_NODE = "IPI" Then
                                                    Dim IPI As New XmlDocument()
                                                    IPI.LoadXml("<" & det_NODE & ">" & imposto_TEXT & "</" & det_NODE & ">")

                                                    Dim IPI_nodes As XmlNode = IPI.DocumentElement
                                                    For Each IPI_Principal As XmlNode In IPI_nodes.ChildNodes

                                                        Dim IPI_NODE As String = IPI_Principal.Name
                                                        Dim IPI_VALOR As String = IPI_Principal.InnerText
                                                        Dim IPI_TEXT As String = IPI_Principal.InnerXml
                                                        Dim IPI_Tipo As String = IPI_Principal.NodeType
                                                        Dim IPI_Ltl As String = IPI_Principal.LocalName

                                                        If IPI_NODE = "aqui" Then

                                                        End If
                                                    Next
                                                ElseIf imposto_NODE = "COFINS" Then
                                                    Dim cofins As New XmlDocument()
                                                    cofins.LoadXml("<" & det_NODE & ">" & imposto_TEXT & "</" & det_NODE & ">")

                                                    Dim cofins_nodes As XmlNode = cofins.DocumentElement
                                                    For Each cofins_Principal As XmlNode In cofins_nodes.ChildNodes

                                                        Dim cofins_NODE As String = cofins_Principal.Name
                                                        Dim cofins_VALOR As String = cofins_Principal.InnerText
                                                        Dim cofins_TEXT As String = cofins_Principal.InnerXml
                                                        Dim cofins_Tipo As String = cofins_Principal.NodeType
                                                        Dim cofins_Ltl As String = cofins_Principal.LocalName

                                                        If cofins_NODE = "aqui" Then

                                                        End If
                                                    Next
                                                End If

                                            Next

                                        End If

                                    Next

                                    ' The first item also writes the column header line. Every
                                    ' item then adds a "pd-" line (code|description) and a "pv-"
                                    ' line (quantity|unit|unit price|line total), with "|"
                                    ' separating the columns.
                                    If Produtos = "" Then
                                        ' N3 and N2 use the current culture's separators. For
                                        ' example, a quantity of 1.5 prints "1,500" and 1234.5
                                        ' prints "1.234,50" under pt-BR.
                                        Produtos = "pc-Código|Descrição|Qtd UN|V.Unit|V.Tot" & vbNewLine & "pd" & "-" & prod_cProd & "|" & prod_xProd & vbNewLine & "pv" & "-" & prod_qCom.ToString("N3") & "|" & prod_uCom & "|" & prod_vUnCom.ToString("N2") & "|" & prod_vProd.ToString("N2") & ""
                                    Else
                                        ' Later items are added after a line break with no new
                                        ' header. The header appears once, provided Produtos was
                                        ' empty when the first det was read.
                                        Produtos = Produtos & vbNewLine & "pd" & "-" & prod_cProd & "|" & prod_xProd & vbNewLine & "pv" & "-" & prod_qCom.ToString("N3") & "|" & prod_uCom & "|" & prod_vUnCom.ToString("N2") & "|" & prod_vProd.ToString("N2") & ""
                                    End If


                                ElseIf infNFe_NODE = "total" Then

                                    Dim total As New XmlDocument()
                                    total.LoadXml("<" & infNFe_NODE & ">" & infNFe_TEXT & "</" & infNFe_NODE & ">")

                                    ' These totals are locals reset each time a total element is
                                    ' met, so one NFe's totals never carry into the next.
                                    ' InformacaoTotais is then overwritten with the latest set.
                                    Dim total_vBC, total_vICMS, total_vICMSDeson, total_vFCP, total_vBCST, total_vST, total_vFCPST, total_vFCPSTRet, total_vProd, total_vFrete, total_vSeg, total_vDesc, total_vII, total_vIPI, total_vIPIDevol, total_vPIS, total_vCOFINS, total_vOutro, total_vNF, total_vTotTrib As Double
                                    total_vBC = 0
                                    total_vICMS = 0
                                    total_vICMSDeson = 0
                                    total_vFCP = 0
                                    total_vBCST = 0
                                    total_vST = 0
                                    total_vFCPST = 0
                                    total_vFCPSTRet = 0
                                    total_vProd = 0
                                    total_vFrete = 0
                                    total_vSeg = 0
                                    total_vDesc = 0
                                    total_vII = 0
                                    total_vIPI = 0
                                    total_vIPIDevol = 0
                                    total_vPIS = 0
                                    total_vCOFINS = 0
                                    total_vOutro = 0
                                    total_vNF = 0
                                    total_vTotTrib = 0

                                    Dim total_nodes As XmlNode = total.DocumentElement
                                    For Each total_Principal As XmlNode In total_nodes.ChildNodes

                                        Dim total_NODE As String = total_Principal.Name
                                        Dim total_VALOR As String = total_Principal.InnerText
                                        Dim total_TEXT As String = total_Principal.InnerXml
                                        Dim total_Tipo As String = total_Principal.NodeType
                                        Dim total_Ltl As String = total_Principal.LocalName

                                        ' Only ICMSTot is read. Any other group inside total
                                        ' leaves every total at 0.
                                        If total_NODE = "ICMSTot" Then
                                            'ICMSTot
                                            Dim ICMSTot As New XmlDocument()
                                            ' ICMSTot's children are read one level down. Each
                                            ' recognised tag overwrites its own total, so if a tag
                                            ' appeared twice the later value would stand.
                                            ICMSTot.LoadXml("<" & total_NODE & ">" & total_TEXT & "</" & total_NODE & ">")

                                            Dim ICMSTot_nodes As XmlNode = ICMSTot.DocumentElement
                                            For Each ICMSTot_Principal As XmlNode In ICMSTot_nodes.ChildNodes

                                                Dim ICMSTot_NODE As String = ICMSTot_Principal.Name
                                                Dim ICMSTot_VALOR As String = ICMSTot_Principal.InnerText
                                                Dim ICMSTot_TEXT As String = ICMSTot_Principal.InnerXml
                                                Dim ICMSTot_Tipo As String = ICMSTot_Principal.NodeType
                                                Dim ICMSTot_Ltl As String = ICMSTot_Principal.LocalName

                                                If ICMSTot_NODE = "vBC" Then
                                                    ' The same decimal-mark swap and culture rule apply
                                                    ' as for the item values. A tag missing from ICMSTot
                                                    ' prints as 0,00.
                                                    total_vBC = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vICMS" Then
                                                    total_vICMS = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vICMSDeson" Then
                                                    total_vICMSDeson = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vFCP" Then
                                                    total_vFCP = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vBCST" Then
                                                    total_vBCST = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vST" Then
                                                    total_vST = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vFCPST" Then
                                                    total_vFCPST = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vFCPSTRet" Then
                                                    total_vFCPSTRet = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vProd" Then
                                                    ' This vProd, and not a sum of the printed item
                                                    ' lines, is what the receipt shows as "Valor total".
                                                    total_vProd = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vFrete" Then
                                                    total_vFrete = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vSeg" Then
                                                    total_vSeg = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vDesc" Then
                                                    total_vDesc = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vII" Then
                                                    total_vII = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vIPI" Then
                                                    total_vIPI = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vIPIDevol" Then
                                                    total_vIPIDevol = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vPIS" Then
                                                    total_vPIS = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vCOFINS" Then
                                                    total_vCOFINS = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vOutro" Then
                                                    total_vOutro = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vNF" Then
                                                    ' "Valor a pagar" is vNF as given; the code does not
                                                    ' derive it from the other totals. With vProd
                                                    ' 100,00, vDesc 10,00 and vFrete 5,00, the receipt
                                                    ' prints whatever vNF holds, which is 95,00 only if
                                                    ' the XML says so.
                                                    total_vNF = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                ElseIf ICMSTot_NODE = "vTotTrib" Then
                                                    total_vTotTrib = CType(ICMSTot_VALOR.Replace(".", ","), Double)
                                                End If
                                            Next

                                        End If

                                    Next

                                    ' The item count is read at the moment total is parsed. It is
                                    ' complete only because det elements come before total in
                                    ' infNFe. The count is the number of prod lines, not the sum
                                    ' of quantities: two lines of 3 units each print 2.
                                    InformacaoTotais = "vt-Qtde. total de itens|" & contador_Produtos & vbNewLine & "vt-Valor total R$|" & total_vProd.ToString("N2") & vbNewLine & "vt-Desconto R$|" & total_vDesc.ToString("N2") & vbNewLine & "vt-Frete R$|" & total_vFrete.ToString("N2") & vbNewLine & "vt-Valor a pagar R$|" & total_vNF.ToString("N2") & ""

                                ElseIf infNFe_NODE = "transp" Then

                                    Dim transp As New XmlDocument()
                                    transp.LoadXml("<" & infNFe_NODE & ">" & infNFe_TEXT & "</" & infNFe_NODE & ">")

                                    Dim transp_nodes As XmlNode = transp.DocumentElement
                                    ' Unlike the other branches, this loop takes every child of
                                    ' transp whatever its name. Each child adds its InnerText on
                                    ' its own line. For a child with nested tags, InnerText runs
                                    ' their texts together with no separator, so
                                    ' "<a><b>1</b><c>2</c></a>" adds "12".
                                    For Each transp_Principal As XmlNode In transp_nodes.ChildNodes

                                        Dim transp_NODE As String = transp_Principal.Name
                                        Dim transp_VALOR As String = transp_Principal.InnerText
                                        Dim transp_TEXT As String = transp_Principal.InnerXml
                                        Dim transp_Tipo As String = transp_Principal.NodeType
                                        Dim transp_Ltl As String = transp_Principal.LocalName

                                        If ClienteTransportador = "" Then
                                            ClienteTransportador = transp_VALOR
                                        Else
                                            ClienteTransportador = ClienteTransportador + vbNewLine + transp_VALOR
                                        End If
                                    Next

                                ElseIf infNFe_NODE = "pag" Then

                                    Dim pag As New XmlDocument()
                                    pag.LoadXml("<" & infNFe_NODE & ">" & infNFe_TEXT & "</" & infNFe_NODE & ">")

                                    Dim pag_nodes As XmlNode = pag.DocumentElement
                                    For Each pag_Principal As XmlNode In pag_nodes.ChildNodes

                                        Dim pag_NODE As String = pag_Principal.Name
                                        Dim pag_VALOR As String = pag_Principal.InnerText
                                        Dim pag_TEXT As String = pag_Principal.InnerXml
                                        Dim pag_Tipo As String = pag_Principal.NodeType
                                        Dim pag_Ltl As String = pag_Principal.LocalName

                                        ' Only detPag children of pag are used, and each one
                                        ' yields one payment line. A payment split over two detPag
                                        ' elements therefore prints two fp lines, and other
                                        ' children of pag are skipped.
                                        If pag_NODE = "detPag" Then
                                            Dim detPag1 As New XmlDocument()
                                            detPag1.LoadXml("<" & pag_NODE & ">" & pag_TEXT & "</" & pag_NODE & ">")

                                            ' These are reset for each detPag, so one payment's
                                            ' label or amount never carries into the next.
                                            Dim tPag As String = ""
                                            Dim vPag As Double = 0
                                            Dim DefFormaPagto As String = ""

                                            Dim detPag1_nodes As XmlNode = detPag1.DocumentElement
                                            For Each detPag1_Principal As XmlNode In detPag1_nodes.ChildNodes

                                                Dim detPag1_NODE As String = detPag1_Principal.Name
                                                Dim detPag1_VALOR As String = detPag1_Principal.InnerText
                                                Dim detPag1_TEXT As String = detPag1_Principal.InnerXml
                                                Dim detPag1_Tipo As String = detPag1_Principal.NodeType
                                                Dim detPag1_Ltl As String = detPag1_Principal.LocalName

                                                If detPag1_NODE = "tPag" Then
                                                    ' The code is compared as an exact string, so it
                                                    ' must be two digits with a leading zero where
                                                    ' needed. A value of "1" would not match "01" and
                                                    ' would print with an empty label.
                                                    tPag = detPag1_VALOR
                                                    ' A code not in this list leaves DefFormaPagto
                                                    ' empty, so the line prints as "fp-|" followed by
                                                    ' the amount.
                                                    If tPag = "01" Then
                                                        DefFormaPagto = "Dinheiro"
                                                    ElseIf tPag = "02" Then
                                                        DefFormaPagto = "Cheque"
                                                    ElseIf tPag = "03" Then
                                                        DefFormaPagto = "Cartão de Crédito"
                                                    ElseIf tPag = "04" Then
                                                        DefFormaPagto = "Cartão de Débito"
                                                    ElseIf tPag = "05" Then
                                                        DefFormaPagto = "Crédito Loja"
                                                    ElseIf tPag = "10" Then
                                                        DefFormaPagto = "Vale Alimentação"
                                                    ElseIf tPag = "11" Then
                                                        DefFormaPagto = "Vale Refeição"
                                                    ElseIf tPag = "12" Then
                                                        DefFormaPagto = "Vale Presente"
                                                    ElseIf tPag = "13" Then
                                                        DefFormaPagto = "Vale Combustível"
                                                    ElseIf tPag = "15" Then
                                                        DefFormaPagto = "Boleto Bancário"
                                                    ElseIf tPag = "16" Then
                                                        DefFormaPagto = "Depósito Bancário"
                                                    ElseIf tPag = "17" Then
                                                        DefFormaPagto = "Pagamento Instantâneo (PIX)"
                                                    ElseIf tPag = "18" Then
                                                        DefFormaPagto = "Transferência bancária"
                                                    ElseIf tPag = "19" Then
                                                        DefFormaPagto = "Programa de fidelidade"
                                                    ElseIf tPag = "90" Then
                                                        DefFormaPagto = "Sem pagamento"
                                                    ElseIf tPag = "99" Then
                                                        DefFormaPagto = "Outros"
                                                    End If
                                                ElseIf detPag1_NODE = "vPag" Then
                                                    ' vPag starts at 0 for each detPag, so a payment
                                                    ' with no vPag prints 0,00.
                                                    vPag = CType(detPag1_VALOR.Replace(".", ","), Double)
                                                End If

                                            Next

                                            ' This length is measured on the label plus the amount
                                            ' formatted exactly as in the fp line, and it drives
                                            ' letras_pagamento below.
                                            Dim total_DefFormaPagto As Integer

                                            ' Count over a String counts its characters. For
                                            ' example, "Dinheiro" plus "150,00" gives 14.
                                            total_DefFormaPagto = (DefFormaPagto & vPag.ToString("N2")).Count

                                            ' The header below is "FORMA PAGAMENTO" (15
                                            ' characters), then this many spaces, then "VALOR PAGO
                                            ' R$" (13 characters). With 40 - 29 = 11 spaces, that
                                            ' makes a 39-column line.
                                            Dim qtd_Espaco As Integer = (Convert.ToInt16("40") - 29)

                                            ' This goes negative when the payment label plus the
                                            ' formatted value is longer than 40 characters. Space
                                            ' throws on a negative count, so such a payment lands
                                            ' in the per-node Catch and the rest of this NFe is
                                            ' skipped.
                                            Dim letras_pagamento As Integer = (Convert.ToInt16("40") - total_DefFormaPagto)


                                            Dim result1 As String = Space(qtd_Espaco)
                                            Dim result2 As String = Space(letras_pagamento)

                                            ' The first payment writes the header line. Each
                                            ' detPag then adds one "fp-" line (label|amount).
                                            If Pagamentos = "" Then
                                                Pagamentos = "FORMA PAGAMENTO" & result1 & "VALOR PAGO R$" & vbNewLine & "fp" & "-" & DefFormaPagto & "|" & vPag.ToString("N2") & ""
                                            Else
                                                Pagamentos = Pagamentos & vbNewLine & "fp" & "-" & DefFormaPagto & "|" & vPag.ToString("N2") & ""
                                            End If

                                        End If

                                    Next

                                ElseIf infNFe_NODE = "infAdic" Then

                                    Dim infAdic As New XmlDocument()
                                    infAdic.LoadXml("<" & infNFe_NODE & ">" & infNFe_TEXT & "</" & infNFe_NODE & ">")

                                    Dim infAdic_nodes As XmlNode = infAdic.DocumentElement
                                    For Each infAdic_Principal As XmlNode In infAdic_nodes.ChildNodes

                                        Dim infAdic_NODE As String = infAdic_Principal.Name
                                        Dim infAdic_VALOR As String = infAdic_Principal.InnerText
                                        Dim infAdic_TEXT As String = infAdic_Principal.InnerXml
                                        Dim infAdic_Tipo As String = infAdic_Principal.NodeType
                                        Dim infAdic_Ltl As String = infAdic_Principal.LocalName

                                        If infAdic_NODE = "infCpl" Then
                                            Tributos = infAdic_VALOR
                                        End If

                                    Next

                                End If

                            Next

                        Next
                    End If

                    ' protNFe is a sibling of NFe at the top level, not inside it. That is why it
                    ' is tested at this level.
                    If NODE = "protNFe" Then


                        Dim protNFe As New XmlDocument()
                        ' protNFe is unwrapped once, under a root with its own name. Its direct
                        ' children are tested, and infProt is then opened in turn.
                        protNFe.LoadXml("<" & NODE & ">" & TEXT & "</" & NODE & ">")

                        Dim protNFe_nodes As XmlNode = protNFe.DocumentElement
                        For Each protNFe_Principal As XmlNode In protNFe_nodes.ChildNodes

                            Dim protNFe_NODE As String = protNFe_Principal.Name
                            Dim protNFe_VALOR As String = protNFe_Principal.InnerText
                            Dim protNFe_TEXT As String = protNFe_Principal.InnerXml
                            Dim protNFe_Tipo As String = protNFe_Principal.NodeType
                            Dim protNFe_Ltl As String = protNFe_Principal.LocalName


                            ' Only infProt is read. A protNFe without it leaves NumeroProtocolo
                            ' and InformacoesChave as they were before the call, since both are
                            ' assigned only inside this branch.
                            If protNFe_NODE = "infProt" Then

                                Dim infProt As New XmlDocument()
                                infProt.LoadXml("<" & protNFe_NODE & ">" & protNFe_TEXT & "</" & protNFe_NODE & ">")

                                ' These locals are reset for each infProt. A protocol missing
                                ' nProt therefore prints an empty number instead of one from an
                                ' earlier protocol in the same return.
                                Dim infProt_tpAmb, infProt_verAppl, infProt_chNFe, infProt_dhRecbto, infProt_nProt, infProt_digVal, infProt_cStat, infProt_xMotivo As String
                                infProt_tpAmb = ""
                                infProt_verAppl = ""
                                infProt_chNFe = ""
                                infProt_dhRecbto = ""
                                infProt_nProt = ""
                                infProt_digVal = ""
                                infProt_cStat = ""
                                infProt_xMotivo = ""

                                Dim infProt_nodes As XmlNode = infProt.DocumentElement
                                For Each infProt_Principal As XmlNode In infProt_nodes.ChildNodes

                                    Dim infProt_NODE As String = infProt_Principal.Name
                                    Dim infProt_VALOR As String = infProt_Principal.InnerText
                                    Dim infProt_TEXT As String = infProt_Principal.InnerXml
                                    Dim infProt_Tipo As String = infProt_Principal.NodeType
                                    Dim infProt_Ltl As String = infProt_Principal.LocalName

                                    If infProt_NODE = "tpAmb" Then
                                        infProt_tpAmb = infProt_VALOR
                                    ElseIf infProt_NODE = "verAplic" Then
                                        infProt_verAppl = infProt_VALOR
                                    ElseIf infProt_NODE = "chNFe" Then
                                        infProt_chNFe = infProt_VALOR

                                        ' The access key printed on the receipt comes from the
                                        ' protocol, not from the Id attribute of infNFe.
                                        InformacoesChave = infProt_VALOR

                                    ElseIf infProt_NODE = "dhRecbto" Then
                                        ' This conversion follows the same culture rules as dhEmi.
                                        ' A value that cannot be converted stops the protocol walk
                                        ' before NumeroProtocolo is built.
                                        dhRecebimento = CType(infProt_VALOR, Date).ToString("dd/MM/yyyy HH:mm:ss")
                                    ElseIf infProt_NODE = "nProt" Then
                                        infProt_nProt = infProt_VALOR
                                        ' The protocol number is also kept in nProt_NFe for use
                                        ' outside this method.
                                        nProt_NFe = infProt_nProt
                                    ElseIf infProt_NODE = "digVal" Then
                                        infProt_digVal = infProt_VALOR
                                    ElseIf infProt_NODE = "cStat" Then
                                        ' cStat and xMotivo are stored only, and no branch here
                                        ' depends on them. The receipt is built the same way
                                        ' whatever status the protocol reports.
                                        infProt_cStat = infProt_VALOR
                                    ElseIf infProt_NODE = "xMotivo" Then
                                        infProt_xMotivo = infProt_VALOR

                                    End If

                                Next

                                ' nNF, Serie and dhEmi were captured from ide while walking NFe.
                                ' They are filled here only if NFe comes before protNFe in the
                                ' document; otherwise those parts of the line stay empty.
                                NumeroProtocolo = "pr" & "-" & "Numero: " & nNF & " Serie: " & Serie & vbNewLine & "pr" & "-" & "Data emissao: " & dhEmi & vbNewLine & "pr" & "-" & "Protocolo de autorização: " & infProt_nProt & vbNewLine & "pr" & "-" & "Data de autorização: " & dhRecebimento & ""

                            End If

                        Next

                    End If

                Catch ex As Exception

                End Try

            Next

            ' This applies when no dest was read, and also when a failure occurred before
            ' Consumidor was set.
            If Consumidor = "" Then
                ' Consumidor is module-level and gets this default only when it is empty. If an
                ' earlier call left a customer block in it and this return has no dest, that
                ' earlier block is printed instead of this default.
                Consumidor = "CONSUMIDOR NÃO IDENTFICADO"
            End If

            ' This is the receipt width in characters. Tributos and the observation are wrapped at
            ' colunas + 20, that is 60 characters. Emitente is wrapped at 40, and the other blocks
            ' are not wrapped here.
            Dim colunas As Integer = "40"

            ' The bare keyword lines ("logo", "cabecalho:", "produtos:", "qrcode" and the rest)
            ' separate the receipt sections. Their order sets the order of the printed blocks. The
            ' "qrcode" line carries no data, and the QR content is in QRCodeNFCe.
            Texto_Impressao = "logo" & vbNewLine & "cabecalho:" & vbNewLine & LimiteQuarentaLetrasLinha.LimitarCaracterPorLinha(Emitente, colunas) & vbNewLine & "cabecalho:" & vbNewLine & "CT-Documento Auxiliar da Nota Fiscal" & vbNewLine & "CT-de Consumidor Eletronica" & vbNewLine & "produtos:" & vbNewLine & Produtos & vbNewLine & "valorestotais:" & vbNewLine & "" & InformacaoTotais & vbNewLine & "pagamentos:" & vbNewLine & "" & Pagamentos & vbNewLine & "DadosdoCliente:" & vbNewLine & Consumidor & vbNewLine & "tributos:" & vbNewLine & LimiteQuarentaLetrasLinha.LimitarCaracterPorLinha(Tributos, colunas + 20) & vbNewLine & "chaveacesso:" & vbNewLine & "ct-Consulte pela chave de acesso em" & vbNewLine & "ct-" & LinkChave & vbNewLine & "ct-" & InformacoesChave & vbNewLine & "qrcode" & vbNewLine & "" & NumeroProtocolo & vbNewLine & "rodapé:" & vbNewLine & "PDV: " & My.Settings.NumCadCaixa & " Operador: NFCe_Automatico" & vbNewLine & LimiteQuarentaLetrasLinha.LimitarCaracterPorLinha("Obs: " & Observacao, colunas + 20)

            ' Texto_Impressao is set for every caller. For these four Solicitante values,
            ' Impressao is left unchanged; for any other value it receives the text.
            If Solicitante = "Vendas" Or Solicitante = "Automatico" Or Solicitante = "Caixa" Or Solicitante = "Crediario" Then

            Else
                ' Impressao receives the same string that was just built. Nothing later in this
                ' method reads it back.
                Impressao = Texto_Impressao
            End If

        Catch ex As Exception

        End Try

    End Sub


End Module
