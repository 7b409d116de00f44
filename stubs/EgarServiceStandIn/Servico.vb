' Servico.vb: the logic of a small stand-in that plays the waste-transport guide web service for
' this project's tests and example (not the real service). It reads the SOAP requests Egar.vb builds,
' checks them against its data file and the guides it keeps in memory, and answers with the element
' names Egar.vb reads: return/result/codigo (200 or an error code) and return/erroList on errors.

''' <summary>A refused request: the code goes to return/result/codigo and erroList/codigo.</summary>
Friend Class Falha
    Inherits Exception
    Public ReadOnly Codigo As Integer
    Public Sub New(codigo As Integer, mensagem As String)
        MyBase.New(mensagem)
        Me.Codigo = codigo
    End Sub
End Class

Friend Class Servico
    Private Const WSSE As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"
    Private Const SOAP As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const TamanhoPagina As Integer = 3
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly Estados As New Dictionary(Of String, String) From {
        {"EM", "Emitida"}, {"AC", "Aceite"}, {"RJ", "Rejeitada"}, {"CR", "Corrigida"},
        {"CC", "Correção confirmada"}, {"CN", "Correção negada"}, {"AN", "Anulada"}}
    ' Steps on a guide: who may take it (D recipient, P sender, A sender or issuer, X any party),
    ' the state it needs ("" any) and the state it leads to ("" unchanged).
    Private Shared ReadOnly Passos As New Dictionary(Of String, String()) From {
        {"aceitarGuia", {"D", "EM", "AC"}}, {"rejeitarGuia", {"D", "EM", "RJ"}}, {"corrigirGuia", {"D", "EM", "CR"}},
        {"confirmarCorrecaoGuia", {"P", "CR", "CC"}}, {"negarCorrecaoGuia", {"P", "CR", "CN"}},
        {"anularGuia", {"A", "EM", "AN"}}, {"autorizarGuia", {"P", "EM", ""}}, {"associarGuia", {"X", "", ""}}}
    Private Shared ReadOnly Quem As New Dictionary(Of String, String) From {
        {"D", "o destinatário"}, {"P", "o remetente"}, {"A", "o remetente ou quem a emitiu"}, {"X", "o remetente, o destinatário ou um transportador"}}

    Private ReadOnly dados As New XmlDocument()
    Private ReadOnly loja As New XmlDocument()          ' owns the guide elements
    Private ReadOnly guias As New SortedDictionary(Of String, XmlElement)(StringComparer.Ordinal)
    Private ReadOnly associadas As New Dictionary(Of String, List(Of String))
    Private ReadOnly servidor As ServiceServer
    Private ReadOnly aleatorio As New Random()
    Private sequencia As Integer
    Private ultimaData As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Set by Autenticar and read by Interveniente within the same locked Tratar call. This is why
    ''' every request is handled under SyncLock Me.
    ''' </summary>
    Private autenticado As String                      ' NIF of the request being handled (under the lock)

    Public Sub New(ficheiro As String, srv As ServiceServer)
        dados.Load(ficheiro)
        servidor = srv
    End Sub

    ' ---------- request / answer ----------

    Public Function Tratar(pedido As String) As Byte()
        Dim resp As New XmlDocument()
        Dim corpo = resp.AppendChild(resp.CreateElement("soap", "Envelope", SOAP)).AppendChild(resp.CreateElement("soap", "Body", SOAP))
        Dim ret = resp.CreateElement("return")
        Dim operacao = "pedido"
        SyncLock Me
            Try
                Dim req As New XmlDocument()
                Try
                    req.LoadXml(pedido)
                Catch ex As XmlException
                    Throw New Falha(400, "Pedido SOAP inválido: " & ex.Message)
                End Try
                Dim b = req.GetElementsByTagName("Body", SOAP)
                Dim op = If(b.Count > 0, Filho(b(0), Nothing), Nothing)
                Exige(op IsNot Nothing, 400, "Pedido SOAP sem operação")
                operacao = op.LocalName
                Dim arg = Filho(op, Nothing)
                Exige(arg IsNot Nothing, 400, "Falta o elemento arg0")
                Autenticar(req, arg)
                Select Case operacao
                    Case "consultaEstabelecimentos" : ConsultaEstabelecimentos(arg, ret)
                    Case "consultaDadosTransportador"
                        Dim t = Transportador(Txt(arg, "nif"))
                        Adds(Add(ret, "transportador"), "nif", t.GetAttribute("nif"), "nome", t.GetAttribute("nome"))
                    Case "consultaLocaisRecolhaRetoma" : ConsultaLocais(arg, ret)
                    Case "emitirGuia" : EmitirGuia(arg, ret)
                    Case "consultarGuias" : ConsultarGuias(arg, ret)
                    Case "consultarGuiaDetalhe" : Devolve(ret, GuiaPedida(arg))
                    Case Else
                        Exige(Passos.ContainsKey(operacao), 400, "Operação desconhecida: " & operacao)
                        Passo(operacao, arg, ret)
                End Select
                Dim r = resp.CreateElement("result")
                Adds(r, "codigo", "200", "descResultado", "Pedido processado com sucesso")
                ret.PrependChild(r)
            Catch ex As Exception
                ' Any exception that is not a Falha is answered as code 500. In both cases ret is
                ' emptied first, so no partial answer goes out with the error.
                Dim f = If(TryCast(ex, Falha), New Falha(500, "Erro interno do stand-in: " & ex.Message))
                ret.RemoveAll()
                Adds(Add(ret, "result"), "codigo", f.Codigo.ToString(), "descResultado", "Pedido não processado")
                Adds(Add(ret, "erroList"), "codigo", f.Codigo.ToString(), "descErro", f.Message)
            End Try
        End SyncLock
        corpo.AppendChild(resp.CreateElement("ns2", operacao & "Response", "http://pt.apa.guiaacompanhamento/v2")).AppendChild(ret)
        Return New UTF8Encoding(False).GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?>" & resp.OuterXml)
    End Function

    Private Sub Autenticar(req As XmlDocument, arg As XmlElement)
        Dim u = req.GetElementsByTagName("Username", WSSE), p = req.GetElementsByTagName("Password", WSSE)
        Dim ent = If(u.Count > 0, Entidade(u(0).InnerText.Trim()), Nothing)
        Exige(ent IsNot Nothing AndAlso p.Count > 0 AndAlso ent.GetAttribute("password") = p(0).InnerText, 401,
              "Autenticação falhou: utilizador (NIF) ou palavra-passe inválidos")
        Exige(Procura(dados.DocumentElement, "token", "valor", Txt(arg, "tokenCertificacao")) IsNot Nothing, 401, "Token de certificação inválido")
        autenticado = ent.GetAttribute("nif")
    End Sub

    ' ---------- registry queries ----------

    Private Sub ConsultaEstabelecimentos(arg As XmlElement, ret As XmlElement)
        Dim e = EntidadeExigida(Txt(arg, "nif"), "Entidade"), apa = Txt(arg, "codigoAPA")
        Adds(ret, "nif", e.GetAttribute("nif"), "nome", e.GetAttribute("nome"))
        For Each s As XmlElement In e.SelectNodes("estabelecimento")
            If apa <> "" AndAlso s.GetAttribute("codigoApa") <> apa Then Continue For
            Dim x = Copia(Add(ret, "estabelecimentos"), s, "autorizaEmissao codPostalSede codigoApa localidadeSede moradaSede")
            Adds(x, "nif", e.GetAttribute("nif"), "nome", s.GetAttribute("nome"))
        Next
        If apa <> "" Then Estabelecimento(e, apa)   ' 404 for an unknown code
    End Sub

    Private Sub ConsultaLocais(arg As XmlElement, ret As XmlElement)
        Dim e = EntidadeExigida(Txt(arg, "nif"), "Entidade")
        Dim interno = Txt(arg, "codigoInterno"), apa = Txt(arg, "codigoAPA")
        Adds(ret, "nif", e.GetAttribute("nif"), "nome", e.GetAttribute("nome"))
        For Each l As XmlElement In e.SelectNodes("localRecolhaRetoma")
            If (interno = "" OrElse l.GetAttribute("codigoInterno") = interno) AndAlso (apa = "" OrElse l.GetAttribute("codigoAPA") = apa) Then
                Add(Copia(Add(ret, "locaisRecolhaRetoma"), l, "codigoAPA codigoFluxo codigoInterno codigoPostal codigoTipoPonto descricao latitude localidade longitude morada"),
                    "nif", e.GetAttribute("nif"))
            End If
        Next
    End Sub

    ' ---------- guides ----------

    Private Sub EmitirGuia(arg As XmlElement, ret As XmlElement)
        Dim nifI = Interveniente(arg)
        Exige("P T D".Split(" "c).Contains(Txt(arg, "tipoInterveniente").ToUpperInvariant()), 400, "tipoInterveniente inválido (P, T ou D): " & Txt(arg, "tipoInterveniente"))
        Dim gi = Filho(arg, "guia")
        Dim r = Filho(gi, "remetente"), d = Filho(gi, "destinatario"), w = Filho(gi, "residuoTransportado")
        Exige(r IsNot Nothing AndAlso d IsNot Nothing AndAlso w IsNot Nothing, 400, "A guia precisa de remetente, destinatario e residuoTransportado")
        Dim tipoRem = Exigido(r, "tipoRemetente"), remApa = Txt(r, "codigoApaEstabelecimento")
        Dim obras = tipoRem.ToUpperInvariant() = "OBRAS_RCD"
        Dim eR = EntidadeExigida(Txt(r, "nif"), "Remetente")
        Dim sR As XmlElement = Nothing
        If remApa <> "" OrElse Not obras Then
            sR = Estabelecimento(eR, remApa)
            Exige(sR.GetAttribute("autorizaEmissao") = "true", 403, "O estabelecimento " & remApa & " não está autorizado a emitir guias")
        End If
        ' the address: the construction site's (OBRAS_RCD) or the establishment's
        Dim morada = If(obras, Exigido(r, "morada"), sR.GetAttribute("moradaSede"))
        Dim cp = If(obras, Exigido(r, "codigoPostal"), sR.GetAttribute("codPostalSede"))
        Dim localidade = If(obras, Txt(r, "localidade"), sR.GetAttribute("localidadeSede"))
        Dim eD = EntidadeExigida(Txt(d, "nif"), "Destinatário")
        Dim sD = Estabelecimento(eD, Txt(d, "codigoApa"))
        Dim trs = Filhos(gi, "transportadores")
        Exige(trs.Count > 0, 400, "A guia precisa de um transportador")
        Dim inicios = trs.Select(Function(t) DataIso(Txt(t, "dataHoraInicioTransporte"), "dataHoraInicioTransporte", False)).ToList()
        Dim nomesT = trs.Select(Function(t) Transportador(Txt(t, "nif")).GetAttribute("nome")).ToList()
        Dim ler = Txt(w, "codigoResiduoLer"), oper = Txt(w, "codigoOperacao")
        Dim descLer = Descricao("residuo", ler, "Código LER"), descOp = Descricao("operacao", oper, "Código de operação")
        Dim qtd = Quantidade(Txt(w, "quantidade"))
        Exige(nifI = eR.GetAttribute("nif") OrElse nifI = eD.GetAttribute("nif") OrElse trs.Any(Function(t) Txt(t, "nif") = nifI), 403,
              "O NIF " & nifI & " não é remetente, transportador nem destinatário desta guia")

        ' All of EmitirGuia's checks come before this point, so a refused issue takes no number.
        sequencia += 1
        Dim num = "PT" & DateTime.Now.Year & sequencia.ToString("D8")
        Dim codigo = New String(Enumerable.Range(0, 8).Select(Function(i) "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"(aleatorio.Next(32))).ToArray())
        Dim g = loja.CreateElement("guia")
        Adds(g, "numeroGuia", num, "codigoGuia", codigo, "url", servidor.UrlPdf(num))
        Dim x = Add(g, "remetente")
        Adds(x, "codigoPostal", cp)
        Adds(Add(x, "estabelecimento"), "codigoAPA", remApa, "nomeEstabelecimento", sR?.GetAttribute("nome"))
        Adds(x, "localidade", localidade, "morada", morada, "nif", eR.GetAttribute("nif"), "nome", eR.GetAttribute("nome"), "tipoRemetente", tipoRem)
        x = Add(g, "destinatario")
        Adds(x, "codigoPostal", sD.GetAttribute("codPostalSede"))
        Adds(Add(x, "estabelecimento"), "codigoAPA", sD.GetAttribute("codigoApa"), "nomeEstabelecimento", sD.GetAttribute("nome"))
        Adds(x, "localidade", sD.GetAttribute("localidadeSede"), "morada", sD.GetAttribute("moradaSede"), "nif", eD.GetAttribute("nif"), "nome", eD.GetAttribute("nome"))
        For i = 0 To trs.Count - 1
            Adds(Add(g, "transportadores"), "dataHoraInicioTransporte", inicios(i), "dataValidade", DateTime.Today.AddDays(30).ToString("yyyy-MM-dd", Inv),
                 "matricula", Txt(trs(i), "matricula"), "nif", Txt(trs(i), "nif"), "nome", nomesT(i))
        Next
        Adds(Add(g, "residuoTransportado"), "designacao", Txt(w, "designacao"), "codigoResiduoLer", ler, "codigoOperacao", oper, "quantidade", qtd,
             "codigoGrupo", Txt(w, "codigoGrupo"), "descricaoResiduo", descLer, "descricaoOperacao", descOp, "numPgl", Txt(w, "numPgl"), "matricula", Txt(w, "matricula"))
        Dim mp = Filho(gi, "transporteMateriasPerigosas")
        If mp IsNot Nothing Then
            x = Add(g, "transporteMateriasPerigosas")
            For Each n In "grupoEmbalagem numeroOnu observacoesDois observacoesUm volumes".Split(" "c)
                Add(x, n, Txt(mp, n))
            Next
        End If
        Add(g, "tipoProdutor", Txt(gi, "tipoProdutor"))
        MudaEstado(g, "EM")
        ' When the issuer is not the sender, the guide waits for autorizarGuia. Until then,
        ' recipient steps are refused (see Passo).
        Adds(g, "pendenteAutorizacao", If(nifI <> eR.GetAttribute("nif"), "true", "false"), "nifIntervinienteCriacao", nifI)
        guias(num) = g
        associadas(num) = New List(Of String)
        Devolve(ret, g)
    End Sub

    Private Sub ConsultarGuias(arg As XmlElement, ret As XmlElement)
        Dim nif = Interveniente(arg)
        Dim papel = Txt(arg, "interveniente").ToUpperInvariant()
        Exige("P T D".Split(" "c).Contains(papel), 400, "interveniente inválido (P, T ou D): " & papel)
        Dim pagina = 1, txtPagina = Txt(arg, "paginaPesquisar")
        ' A page that cannot be parsed is set to 0, so it fails the same check as a page below 1.
        If txtPagina <> "" AndAlso Not Integer.TryParse(txtPagina, NumberStyles.Integer, Inv, pagina) Then pagina = 0
        Exige(pagina >= 1, 400, "paginaPesquisar inválida (a primeira página é 1): " & txtPagina)
        Dim estado = Txt(arg, "codigoEstado"), desde = Txt(arg, "dataEstado"), pendentes = Txt(arg, "pendentesAutorizacao").ToLowerInvariant()
        Exige(pendentes = "" OrElse pendentes = "true" OrElse pendentes = "false", 400, "pendentesAutorizacao inválido: " & pendentes)
        ' The string comparison on dataEstado works because NovaDataEstado writes fixed-width,
        ' sortable stamps.
        Dim lista = guias.Values.Where(Function(g) Parte(g, nif, papel) AndAlso (estado = "" OrElse Txt(g, "codigoEstado") = estado) AndAlso
                                           (desde = "" OrElse String.CompareOrdinal(Txt(g, "dataEstado"), desde) >= 0) AndAlso
                                           (pendentes <> "true" OrElse Txt(g, "pendenteAutorizacao") = "true")).ToList()
        Adds(ret, "numeroPagina", pagina.ToString(), "numeroTotal", lista.Count.ToString(), "numeroTotalPaginas", ((lista.Count + TamanhoPagina - 1) \ TamanhoPagina).ToString())
        For Each g In lista.Skip((pagina - 1) * TamanhoPagina).Take(TamanhoPagina)
            Devolve(ret, g, "guias")
        Next
    End Sub

    ''' <summary>A step on an existing guide, checked against the Passos table, then its own data.</summary>
    Private Sub Passo(op As String, arg As XmlElement, ret As XmlElement)
        Dim g = GuiaPedida(arg)
        Dim nif = Interveniente(arg)
        Dim p = Passos(op), estado = Txt(g, "codigoEstado"), pendente = Txt(g, "pendenteAutorizacao") = "true"
        Dim pode = Parte(g, nif, p(0))
        If p(0) = "A" Then pode = Parte(g, nif, "P") OrElse nif = Txt(g, "nifIntervinienteCriacao")
        If p(0) = "X" Then pode = Parte(g, nif, "P") OrElse Parte(g, nif, "D") OrElse Parte(g, nif, "T")
        Exige(pode, 403, "Só " & Quem(p(0)) & " da guia pode executar " & op)
        Exige(p(1) = "" OrElse estado = p(1), 409, "Estado da guia não permite a operação: " & op & " exige " & p(1) & " e a guia está em " & estado & " - " & Estados(estado))
        If p(0) = "D" Then Exige(Not pendente, 409, "A guia está pendente de autorização do remetente")
        Select Case op
            Case "aceitarGuia"
                PoeValor(g, "dataFimTransporte", DataIso(Txt(arg, "dataHoraFimTransporte"), "dataHoraFimTransporte", True))
            Case "rejeitarGuia"
                PoeValor(g, "comentarioDestinatario", Exigido(arg, "comentarioDestinatario"))
            Case "corrigirGuia"
                Dim c = Filho(arg, "dadosCorrigidos")
                Dim ler = Txt(c, "codigoResiduoLer"), oper = Txt(c, "codigoOperacao")
                Dim descLer = Descricao("residuo", ler, "Código LER"), descOp = Descricao("operacao", oper, "Código de operação")
                Dim qtd = Quantidade(Txt(c, "quantidade")), fim = DataIso(Txt(arg, "dataHoraFimTransporte"), "dataHoraFimTransporte", True)
                Dim x = Filho(g, "residuoTransportadoCorrigido")
                If x IsNot Nothing Then g.RemoveChild(x)
                Adds(Add(g, "residuoTransportadoCorrigido"), "codigoResiduoLerCorrigido", ler, "codigoOperacaoCorrigido", oper, "quantidadeCorrigido", qtd,
                     "codigoGrupoCorrigido", Txt(c, "codigoGrupo"), "descricaoResiduo", descLer, "descricaoOperacao", descOp, "numPglCorrigido", Txt(c, "numPgl"))
                If Txt(c, "comentarioDestinatario") <> "" Then PoeValor(g, "comentarioDestinatario", Txt(c, "comentarioDestinatario"))
                PoeValor(g, "dataFimTransporte", fim)
            Case "negarCorrecaoGuia"
                PoeValor(g, "comentarioRemetente", Exigido(arg, "comentarioRemetente"))
            Case "anularGuia"
                If Txt(arg, "observacoes") <> "" Then PoeValor(g, "comentarioEstado", Txt(arg, "observacoes"))
            Case "autorizarGuia"
                Exige(pendente, 409, "A guia não está pendente de autorização")
                PoeValor(g, "pendenteAutorizacao", "false")
                PoeValor(g, "dataEstado", NovaDataEstado())
            Case "associarGuia"
                Dim outra = Exigido(arg, "numeroGuiaAssociada"), lista = associadas(Txt(g, "numeroGuia"))
                Exige(outra <> Txt(g, "numeroGuia"), 400, "Uma guia não pode ser associada a si própria")
                Exige(guias.ContainsKey(outra), 404, "Guia a associar não encontrada: " & outra)
                If Not lista.Contains(outra) Then lista.Add(outra)
        End Select
        If p(2) <> "" Then MudaEstado(g, p(2))
        Devolve(ret, g)
    End Sub

    ''' <summary>The PDF of a guide from its current data, or Nothing for an unknown number.</summary>
    Public Function Pdf(numero As String) As Byte()
        SyncLock Me
            Dim g As XmlElement = Nothing
            If Not guias.TryGetValue(numero, g) Then Return Nothing
            Dim T = Function(c As String) Txt(g, c)
            Dim l As New List(Of String) From {
                "Guia de acompanhamento de resíduos - stand-in de teste (não é o serviço real)", "", "Número: " & numero,
                "Estado: " & T("codigoEstado") & " - " & T("descricaoEstado") & " em " & T("dataEstado"),
                "Pendente de autorização: " & If(T("pendenteAutorizacao") = "true", "sim", "não") & " - emitida por " & T("nifIntervinienteCriacao"),
                "Remetente: " & T("remetente/nif") & " " & T("remetente/nome") & " - " & T("remetente/estabelecimento/nomeEstabelecimento"),
                "    " & T("remetente/morada") & ", " & T("remetente/codigoPostal") & " " & T("remetente/localidade"),
                "Destinatário: " & T("destinatario/nif") & " " & T("destinatario/nome") & " - " & T("destinatario/estabelecimento/nomeEstabelecimento")}
            For Each x In Filhos(g, "transportadores")
                l.Add("Transportador: " & Txt(x, "nif") & " " & Txt(x, "nome") & " " & Txt(x, "matricula") & " " & Txt(x, "dataHoraInicioTransporte"))
            Next
            For Each r In {"residuoTransportado", "residuoTransportadoCorrigido"}
                Dim c = If(r = "residuoTransportado", "", "Corrigido")
                If Filho(g, r) IsNot Nothing Then l.Add(If(c = "", "Resíduo: ", "Correção: ") & T(r & "/codigoResiduoLer" & c) & " " & T(r & "/descricaoResiduo") &
                                                        " - operação " & T(r & "/codigoOperacao" & c) & " - quantidade " & T(r & "/quantidade" & c))
            Next
            For Each n In "dataFimTransporte comentarioDestinatario comentarioRemetente comentarioEstado".Split(" "c)
                If T(n) <> "" Then l.Add(n & ": " & T(n))
            Next
            If associadas(numero).Count > 0 Then l.Add("Guias associadas: " & String.Join(", ", associadas(numero)))
            Return Gerar(l)
        End SyncLock
    End Function

    ' ---------- checks and lookups ----------

    Private Shared Sub Exige(condicao As Boolean, codigo As Integer, mensagem As String)
        If Not condicao Then Throw New Falha(codigo, mensagem)
    End Sub

    Private Function Interveniente(arg As XmlElement) As String
        Dim nif = Txt(arg, "nifInterveniente")
        Exige(nif = autenticado, 403, "nifInterveniente (" & nif & ") não é o NIF autenticado (" & autenticado & ")")
        Return nif
    End Function

    Private Function GuiaPedida(arg As XmlElement) As XmlElement
        Dim num = Exigido(arg, "idGuia/numeroGuia"), g As XmlElement = Nothing
        Exige(guias.TryGetValue(num, g), 404, "Guia não encontrada: " & num)
        Exige(Txt(g, "codigoGuia") = Txt(arg, "idGuia/codigoVerificacao"), 404, "Código de verificação inválido para a guia " & num)
        Return g
    End Function

    Private Shared Function Parte(g As XmlElement, nif As String, papel As String) As Boolean
        If papel = "P" Then Return Txt(g, "remetente/nif") = nif
        If papel = "D" Then Return Txt(g, "destinatario/nif") = nif
        Return Filhos(g, "transportadores").Any(Function(t) Txt(t, "nif") = nif)
    End Function

    Private Function Entidade(nif As String) As XmlElement
        Return Procura(dados.DocumentElement, "entidade", "nif", nif)
    End Function

    Private Function EntidadeExigida(nif As String, oQue As String) As XmlElement
        Exige(nif <> "", 400, oQue & ": falta o NIF")
        Dim e = Entidade(nif)
        Exige(e IsNot Nothing, 404, oQue & ": NIF não encontrado: " & nif)
        Return e
    End Function

    Private Shared Function Estabelecimento(e As XmlElement, apa As String) As XmlElement
        Exige(apa <> "", 400, "Falta o código APA do estabelecimento")
        Dim s = Procura(e, "estabelecimento", "codigoApa", apa)
        Exige(s IsNot Nothing, 404, "Estabelecimento " & apa & " não encontrado para o NIF " & e.GetAttribute("nif"))
        Return s
    End Function

    Private Function Transportador(nif As String) As XmlElement
        Exige(nif <> "", 400, "Falta o NIF do transportador")
        Dim t = Procura(dados.DocumentElement, "transportador", "nif", nif)
        Exige(t IsNot Nothing, 404, "Transportador não registado: " & nif)
        Return t
    End Function

    Private Function Descricao(tipo As String, codigo As String, oQue As String) As String
        Dim e = Procura(dados.DocumentElement, tipo, "codigo", codigo)
        Exige(e IsNot Nothing, 400, oQue & " desconhecido: " & codigo)
        Return e.GetAttribute("descricao")
    End Function

    Private Shared Function Quantidade(s As String) As String
        Dim q As Decimal
        Exige(Decimal.TryParse(s, NumberStyles.Float, Inv, q), 400, "Quantidade inválida: " & s)
        Exige(q > 0, 400, "A quantidade tem de ser maior que zero: " & s)
        Return q.ToString(Inv)
    End Function

    Private Shared Function Exigido(n As XmlElement, caminho As String) As String
        Dim v = Txt(n, caminho)
        Exige(v <> "", 400, "Falta " & caminho)
        Return v
    End Function

    ''' <summary>A date/time from the client, as ISO "yyyy-MM-ddTHH:mm:ss"; "" when absent and optional.</summary>
    Private Shared Function DataIso(s As String, campo As String, obrigatoria As Boolean) As String
        If s = "" AndAlso Not obrigatoria Then Return ""
        Dim d As DateTime
        Exige(DateTime.TryParse(s, Inv, DateTimeStyles.None, d) OrElse DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d),
              400, "Data inválida em " & campo & ": '" & s & "'")
        Return d.ToString("yyyy-MM-dd'T'HH:mm:ss", Inv)
    End Function

    ''' <summary>Fixed-width, sortable and strictly increasing across every change this stand-in makes.</summary>
    Private Function NovaDataEstado() As String
        Dim agora = DateTime.Now
        agora = agora.AddTicks(-(agora.Ticks Mod TimeSpan.TicksPerMillisecond))
        ' Two changes in the same millisecond still get distinct, increasing stamps. For example,
        ' if the last stamp was .123 and now rounds down to .123 again, the new one is .124.
        If agora <= ultimaData Then agora = ultimaData.AddMilliseconds(1)
        ultimaData = agora
        Return agora.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", Inv)
    End Function

    Private Sub MudaEstado(g As XmlElement, estado As String)
        PoeValor(g, "codigoEstado", estado)
        PoeValor(g, "descricaoEstado", Estados(estado))
        PoeValor(g, "dataEstado", NovaDataEstado())
    End Sub

    ' ---------- XML helpers ----------

    ''' <summary>The first child element with this local name (any element when nome is Nothing).</summary>
    Private Shared Function Filho(n As XmlNode, nome As String) As XmlElement
        If n Is Nothing Then Return Nothing
        Return n.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(c) nome Is Nothing OrElse c.LocalName = nome)
    End Function

    Private Shared Function Filhos(n As XmlNode, nome As String) As List(Of XmlElement)
        Return n.ChildNodes.OfType(Of XmlElement)().Where(Function(c) c.LocalName = nome).ToList()
    End Function

    ''' <summary>Trimmed text at a path of local names such as "idGuia/numeroGuia"; "" when absent.</summary>
    Private Shared Function Txt(n As XmlNode, caminho As String) As String
        For Each nome In caminho.Split("/"c)
            n = Filho(n, nome)
            If n Is Nothing Then Return ""
        Next
        Return n.InnerText.Trim()
    End Function

    Private Shared Function Procura(pai As XmlNode, tag As String, atributo As String, valor As String) As XmlElement
        If pai Is Nothing OrElse valor = "" Then Return Nothing
        Return pai.SelectNodes(tag).OfType(Of XmlElement)().FirstOrDefault(Function(e) e.GetAttribute(atributo) = valor)
    End Function

    ''' <summary>Appends an unqualified child element; InnerText escapes the text.</summary>
    Private Shared Function Add(pai As XmlElement, nome As String, Optional valor As String = Nothing) As XmlElement
        Dim e = pai.OwnerDocument.CreateElement(nome)
        If Not String.IsNullOrEmpty(valor) Then e.InnerText = valor
        Return CType(pai.AppendChild(e), XmlElement)
    End Function

    ''' <summary>Appends name/value pairs as children, leaving out empty values.</summary>
    Private Shared Sub Adds(pai As XmlElement, ParamArray pares() As String)
        For i = 0 To pares.Length - 2 Step 2
            If Not String.IsNullOrEmpty(pares(i + 1)) Then Add(pai, pares(i), pares(i + 1))
        Next
    End Sub

    Private Shared Sub PoeValor(g As XmlElement, nome As String, valor As String)
        Dim e = If(Filho(g, nome), Add(g, nome))
        e.InnerText = valor
    End Sub

    Private Shared Function Copia(destino As XmlElement, origem As XmlElement, atributos As String) As XmlElement
        For Each a In atributos.Split(" "c)
            Add(destino, a, origem.GetAttribute(a))
        Next
        Return destino
    End Function

    Private Shared Sub Devolve(ret As XmlElement, g As XmlElement, Optional nome As String = "guia")
        Dim x = Add(ret, nome)
        For Each c As XmlNode In g.ChildNodes
            x.AppendChild(ret.OwnerDocument.ImportNode(c, True))
        Next
    End Sub
End Class
