''' <summary>
''' Wraps the selriVo.Egar object held in mEgar, translating each request from the CW-prefixed types
''' into the matching lanvoTix types and each reply back again. Every Friend method follows the same
''' path: fill a lanvoTix input, call one mEgar method, copy ResErro, ResTipo and ResMensagem, then
''' copy the payload. Most methods copy the payload only when ResTipo equals
''' CWResult.EnumResultType.success, while ConsultaEstabelecimentos and ConsultaDadosTransportador
''' copy it unconditionally. The private CopyFrom helpers do the field-by-field mapping by writing
''' into nested objects the destination already holds. All calls on one CWEgar share a single mEgar,
''' so Configuracao reaches the same object the later calls use.
''' </summary>
Friend Class CWEgar

    ''' <summary>
    ''' Created with the CWEgar and never replaced, so every method of this instance talks to the
    ''' same Egar object.
    ''' </summary>
    Dim mEgar As New selriVo.Egar

    ''' <summary>
    ''' Passes all ten strings through unchanged and returns only the status triple; no data payload
    ''' comes back from this call.
    ''' </summary>
    Friend Function Configuracao(t As String, u As String, p As String, BDServer As String, BDBaseDados As String, BDUser As String, BDPassword As String, Nif As String, folderspfds As String, seriepdfs As String) As CWResult
        Dim resp As New CWResult
        Dim r As lanvoTix.Result
        r = mEgar.Configuracao(t, u, p, BDServer, BDBaseDados, BDUser, BDPassword, Nif, folderspfds, seriepdfs)
        resp.ResErro = r.ResErro
        resp.ResTipo = r.ResTipo
        resp.ResMensagem = r.ResMensagem
        Return resp
    End Function

    ''' <summary>
    ''' Takes no input and, like Configuracao, returns only ResErro, ResTipo and ResMensagem copied
    ''' from the lanvoTix.Result.
    ''' </summary>
    Friend Function Sincronizar() As CWResult
        Dim resp As New CWResult
        Dim r As lanvoTix.Result
        r = mEgar.Sincronizar()
        resp.ResErro = r.ResErro
        resp.ResTipo = r.ResTipo
        resp.ResMensagem = r.ResMensagem
        Return resp
    End Function

    ''' <summary>
    ''' Sends only NifInterveniente and CodigoApa. Unlike the guia queries, the establishment list
    ''' and the Nif and Nome are copied before and regardless of ResTipo, so a failed reply still
    ''' has its Estabelecimentos walked.
    ''' </summary>
    Friend Function ConsultaEstabelecimentos(p As CWConsEstabsInput) As CWConsEstabsResult
        Dim pp As New lanvoTix.ConsultaEstabelecimentosInput
        Dim r As lanvoTix.ConsultaEstabelecimentosResult
        Dim resDt As New CWConsEstabsResult
        pp.NifInterveniente = p.NifInterveniente
        pp.CodigoApa = p.CodigoApa
        r = mEgar.ConsultaEstabelecimentos(pp)
        resDt.Nif = r.Nif
        resDt.Nome = r.Nome
        ' Builds one CWEstabelecimentoGuia per returned establishment and appends it to
        ' resDt.Ests, giving the same count as r.Estabelecimentos; an empty list leaves Ests as
        ' the new result created it.
        For Each d As lanvoTix.EstabelecimentoGuia In r.Estabelecimentos
            Dim t As New CWEstabelecimentoGuia
            With t
                .AutorizaEmissao = d.AutorizaEmissao
                .CodigoApa = d.CodigoApa
                .CodPostalSede = d.CodPostalSede
                .LocalidadeSede = d.LocalidadeSede
                .MoradaSede = d.MoradaSede
                .Nif = d.Nif
                .Nome = d.Nome
            End With
            resDt.Ests.List.Add(t, Nothing)
        Next
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        Return resDt
    End Function

    ''' <summary>
    ''' Single-field lookup by Nif; Nif and Nome are copied whatever ResTipo is, so on failure they
    ''' hold whatever the lanvoTix result carried.
    ''' </summary>
    Friend Function ConsultaDadosTransportador(p As CWConsultaDadosTransportadorInput) As CWConsultaDadosTransportadorResult
        Dim pp As New lanvoTix.ConsultaDadosTransportadorInput
        Dim r As lanvoTix.ConsultaDadosTransportadorResult
        Dim resDt As New CWConsultaDadosTransportadorResult
        pp.Nif = p.Nif
        r = mEgar.ConsultaDadosTransportador(pp)
        resDt.Nif = r.Nif
        resDt.Nome = r.Nome
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        Return resDt
    End Function

    ''' <summary>
    ''' Status fields are copied first so that the success test below reads the value just taken
    ''' from r. On any other ResTipo, Nif, Nome and LocaisRecolha keep the defaults of a fresh
    ''' CWConsultaLocaisRecolhaResult.
    ''' </summary>
    Friend Function ConsultaLocaisRecolha(p As CWConsultaLocaisRecolhaInput) As CWConsultaLocaisRecolhaResult
        Dim pp As New lanvoTix.ConsultaLocaisRecolhaInput
        Dim r As lanvoTix.ConsultaLocaisRecolhaResult
        Dim resDt As New CWConsultaLocaisRecolhaResult
        pp.Nif = p.Nif
        pp.CodigoAPA = p.CodigoAPA
        pp.CodigoInterno = p.CodigoInterno
        ' The wrapper name differs from the mEgar method it calls: ConsultaLocaisRecolhaRetoma.
        r = mEgar.ConsultaLocaisRecolhaRetoma(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            resDt.Nif = r.Nif
            resDt.Nome = r.Nome
            ' Each returned location, coordinates included, becomes one CWLocalRecolhaRetomaGuia
            ' appended to resDt.LocaisRecolha.
            For Each l As lanvoTix.LocalRecolhaRetomaGuia In r.LocaisRecolha
                Dim lr As New CWLocalRecolhaRetomaGuia
                With lr
                    .CodigoAPA = l.CodigoAPA
                    .CodigoFluxo = l.CodigoFluxo
                    .CodigoInterno = l.CodigoInterno
                    .CodigoPostal = l.CodigoPostal
                    .CodigoTipoPonto = l.CodigoTipoPonto
                    .Descricao = l.Descricao
                    .Latitude = l.Latitude
                    .Localidade = l.Localidade
                    .Longitude = l.Longitude
                    .Morada = l.Morada
                    .Nif = l.Nif
                End With
                resDt.LocaisRecolha.List.Add(lr, Nothing)
            Next
        End If
        Return resDt
    End Function

    ''' <summary>
    ''' Identical in mapping to ConsultaGuias below; the only differences are the input type and
    ''' calling mEgar.ConsultaGuiasSync. Paging values travel unchanged: asking for PaginaPesquisar
    ''' 2 with NumeroElementos 50 sends exactly 2 and 50, and the reply's NumeroPagina, NumeroTotal
    ''' and NumeroTotalPaginas are copied back as given.
    ''' </summary>
    Friend Function ConsultaGuiasSync(p As CWConsultaGuiasInputEx) As CWConsultaGuiasOutput
        Dim pp As New lanvoTix.ConsultaGuiasInputEx
        Dim r As lanvoTix.ConsultaGuiasOutput
        Dim resDt As New CWConsultaGuiasOutput
        With pp
            .CodApaEstabelecimento = p.CodApaEstabelecimento
            .CodigoEstado = p.CodigoEstado
            .CodInternoLocalRecolhaRetoma = p.CodInternoLocalRecolhaRetoma
            .DataEstado = p.DataEstado
            .Interveniente = p.Interveniente
            .NifInterveniente = p.NifInterveniente
            .NumeroElementos = p.NumeroElementos
            .PaginaPesquisar = p.PaginaPesquisar
            .PendentesAutorizacao = p.PendentesAutorizacao
        End With
        r = mEgar.ConsultaGuiasSync(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        ' On a non-success ResTipo the paging counters stay at their defaults and Guias stays
        ' empty, so callers must check ResTipo before trusting NumeroTotal.
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            resDt.NumeroPagina = r.NumeroPagina
            resDt.NumeroTotal = r.NumeroTotal
            resDt.NumeroTotalPaginas = r.NumeroTotalPaginas
            ' Each lanvoTix.Guia is copied into a new CWGuia through CopyFromGuiaToCWGuia, which
            ' fills the CWGuia's nested members in place.
            For Each g As lanvoTix.Guia In r.Guias
                Dim gd As New CWGuia
                CopyFromGuiaToCWGuia(g, gd)
                resDt.Guias.List.Add(gd, Nothing)
            Next
        End If
        Return resDt

    End Function

    ''' <summary>
    ''' Same fields and same success-gated copy as ConsultaGuiasSync, but sent through
    ''' mEgar.ConsultaGuias with a lanvoTix.ConsultaGuiasInput.
    ''' </summary>
    Friend Function ConsultaGuias(p As CWConsultaGuiasInput) As CWConsultaGuiasOutput
        Dim pp As New lanvoTix.ConsultaGuiasInput
        Dim r As lanvoTix.ConsultaGuiasOutput
        Dim resDt As New CWConsultaGuiasOutput
        With pp
            .CodApaEstabelecimento = p.CodApaEstabelecimento
            .CodigoEstado = p.CodigoEstado
            .CodInternoLocalRecolhaRetoma = p.CodInternoLocalRecolhaRetoma
            .DataEstado = p.DataEstado
            .Interveniente = p.Interveniente
            .NifInterveniente = p.NifInterveniente
            .NumeroElementos = p.NumeroElementos
            .PaginaPesquisar = p.PaginaPesquisar
            .PendentesAutorizacao = p.PendentesAutorizacao
        End With
        r = mEgar.ConsultaGuias(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            resDt.NumeroPagina = r.NumeroPagina
            resDt.NumeroTotal = r.NumeroTotal
            resDt.NumeroTotalPaginas = r.NumeroTotalPaginas
            For Each g As lanvoTix.Guia In r.Guias
                Dim gd As New CWGuia
                CopyFromGuiaToCWGuia(g, gd)
                resDt.Guias.List.Add(gd, Nothing)
            Next
        End If
        Return resDt
    End Function

    ''' <summary>
    ''' Sends a guia plus the issuing party's NIF and type; on success the returned guia is copied
    ''' into resDt.Guia, which must already exist because the copy writes into it.
    ''' </summary>
    Friend Function EmitirGuia(p As CWEmitirGuiaInput) As CWEmitirGuiaOutput
        Dim pp As New lanvoTix.EmitirGuiaInput
        Dim r As lanvoTix.EmitirGuiaOutput
        Dim resDt As New CWEmitirGuiaOutput
        With pp
            ' Inside the With block, .Guia is the GuiaInput already held by pp; the helper fills
            ' it in place, so pp must create it and its nested members.
            CopyFromCWGuiaToGuia(p.Guia, .Guia)
            .NifInterveniente = p.NifInterveniente
            .TipoInterveniente = p.TipoInterveniente
        End With
        r = mEgar.EmitirGuia(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        ' The returned guia is mapped only on success; otherwise resDt.Guia keeps whatever the new
        ' CWEmitirGuiaOutput gave it.
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            CopyFromGuiaToCWGuia(r.Guia, resDt.Guia)
        End If
        Return resDt
    End Function

    ''' <summary>
    ''' Builds the request from three parts: corrected data, the transport end time and the guia
    ''' identifier, then the NIF. Both helpers write into objects pp already holds.
    ''' </summary>
    Friend Function CorrigirGuia(p As CWCorrigirGuiaInput) As CWCorrigirGuiaOutput
        Dim pp As New lanvoTix.CorrigirGuiaInput
        Dim r As lanvoTix.CorrigirGuiaOutput
        Dim resDt As New CWCorrigirGuiaOutput
        With pp
            ' Only six corrected values are forwarded, from group and operation codes to quantity
            ' and the destinatario comment.
            CopyFromCWDadosCorrigidosToDadosCorrigidos(p.DadosCorrigidos, .DadosCorrigidos)
            .DataHoraFimTransporte = p.DataHoraFimTransporte
            CopyFromCWIdGuiaToIdGuia(p.IdGuia, .IdGuia)
            .NifInterveniente = p.NifInterveniente
        End With
        r = mEgar.CorrigirGuia(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            CopyFromGuiaToCWGuia(r.Guia, resDt.Guia)
        End If
        Return resDt

    End Function

    ''' <summary>
    ''' Identifies the guia by NumeroGuia and CodigoVerificacao and adds the transport end time; the
    ''' reply guia is copied only on success.
    ''' </summary>
    Friend Function AceitarGuia(p As CWAceitarGuiaInput) As CWAceitarGuiaOutput

        Dim pp As New lanvoTix.AceitarGuiaInput
        Dim r As lanvoTix.AceitarGuiaOutput
        Dim resDt As New CWAceitarGuiaOutput
        With pp
            .DataHoraFimTransporte = p.DataHoraFimTransporte
            CopyFromCWIdGuiaToIdGuia(p.IdGuia, .IdGuia)
            .NifInterveniente = p.NifInterveniente
        End With
        r = mEgar.AceitarGuia(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            CopyFromGuiaToCWGuia(r.Guia, resDt.Guia)
        End If
        Return resDt
    End Function

    ''' <summary>
    ''' The Observacoes text travels with the identifier and NIF; on success the guia as returned by
    ''' mEgar replaces the contents of resDt.Guia.
    ''' </summary>
    Friend Function AnularGuia(p As CWAnularGuiaInput) As CWAnularGuiaOutput
        Dim pp As New lanvoTix.AnularGuiaInput
        Dim r As lanvoTix.AnularGuiaOutput
        Dim resDt As New CWAnularGuiaOutput
        With pp
            .Observacoes = p.Observacoes
            CopyFromCWIdGuiaToIdGuia(p.IdGuia, .IdGuia)
            .NifInterveniente = p.NifInterveniente
        End With
        r = mEgar.AnularGuia(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            CopyFromGuiaToCWGuia(r.Guia, resDt.Guia)
        End If
        Return resDt
    End Function

    ''' <summary>
    ''' Needs only the identifier and NIF; the rest follows the shared status-then-payload pattern.
    ''' </summary>
    Friend Function AutorizarGuia(p As CWAutorizarGuiaInput) As CWAutorizarGuiaOutput
        Dim pp As New lanvoTix.AutorizarGuiaInput
        Dim r As lanvoTix.AutorizarGuiaOutput
        Dim resDt As New CWAutorizarGuiaOutput
        With pp
            CopyFromCWIdGuiaToIdGuia(p.IdGuia, .IdGuia)
            .NifInterveniente = p.NifInterveniente
        End With
        r = mEgar.AutorizarGuia(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            CopyFromGuiaToCWGuia(r.Guia, resDt.Guia)
        End If
        Return resDt
    End Function

    ''' <summary>
    ''' Carries the destinatario's comment alongside the identifier; note the field name
    ''' Comentariodestinatario as the input types spell it.
    ''' </summary>
    Friend Function RejeitarGuia(p As CWRejeitarGuiaInput) As CWRejeitarGuiaOutput
        Dim pp As New lanvoTix.RejeitarGuiaInput
        Dim r As lanvoTix.RejeitarGuiaOutput
        Dim resDt As New CWRejeitarGuiaOutput
        With pp
            CopyFromCWIdGuiaToIdGuia(p.IdGuia, .IdGuia)
            .NifInterveniente = p.NifInterveniente
            .Comentariodestinatario = p.Comentariodestinatario
        End With
        r = mEgar.RejeitarGuia(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            CopyFromGuiaToCWGuia(r.Guia, resDt.Guia)
        End If
        Return resDt

    End Function

    ''' <summary>
    ''' Same shape as AutorizarGuia: identifier plus NIF in, status plus the guia on success out.
    ''' </summary>
    Friend Function ConfirmarCorrecaoGuia(p As CWConfirmarCorrecaoGuiaInput) As CWConfirmarCorrecaoGuiaOutput
        Dim pp As New lanvoTix.ConfirmarCorrecaoGuiaInput
        Dim r As lanvoTix.ConfirmarCorrecaoGuiaOutput
        Dim resDt As New CWConfirmarCorrecaoGuiaOutput
        With pp
            CopyFromCWIdGuiaToIdGuia(p.IdGuia, .IdGuia)
            .NifInterveniente = p.NifInterveniente
        End With
        r = mEgar.ConfirmarCorrecaoGuia(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            CopyFromGuiaToCWGuia(r.Guia, resDt.Guia)
        End If
        Return resDt
    End Function

    ''' <summary>
    ''' Like ConfirmarCorrecaoGuia, with ComentarioRemetente added to the request.
    ''' </summary>
    Friend Function NegarCorrecaoGuia(p As CWNegarCorrecaoGuiaInput) As CWNegarCorrecaoGuiaOutput
        Dim pp As New lanvoTix.NegarCorrecaoGuiaInput
        Dim r As lanvoTix.NegarCorrecaoGuiaOutput
        Dim resDt As New CWNegarCorrecaoGuiaOutput
        With pp
            CopyFromCWIdGuiaToIdGuia(p.IdGuia, .IdGuia)
            .NifInterveniente = p.NifInterveniente
            .ComentarioRemetente = p.ComentarioRemetente
        End With
        r = mEgar.NegarCorrecaoGuia(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            CopyFromGuiaToCWGuia(r.Guia, resDt.Guia)
        End If
        Return resDt
    End Function

    ''' <summary>
    ''' Sends only the identifier, with no NIF, and calls mEgar.ConsultaDetalheGuia; the full guia
    ''' comes back through the same CopyFromGuiaToCWGuia mapping.
    ''' </summary>
    Friend Function ConsultarDetalheGuia(p As CWConsultaGuiaDetalheInput) As CWConsultaGuiaDetalheOutput
        Dim pp As New lanvoTix.ConsultaGuiaDetalheInput
        Dim r As lanvoTix.ConsultaGuiaDetalheOutput
        Dim resDt As New CWConsultaGuiaDetalheOutput
        With pp
            CopyFromCWIdGuiaToIdGuia(p.IdGuia, .IdGuia)
        End With
        r = mEgar.ConsultaDetalheGuia(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            CopyFromGuiaToCWGuia(r.Guia, resDt.Guia)
        End If
        Return resDt
    End Function

    ''' <summary>
    ''' Adds NumeroGuiaAssociada to the identifier and NIF; the reply guia is mapped only on
    ''' success.
    ''' </summary>
    Friend Function AssociarGuia(p As CWAssociarGuiaInput) As CWAssociarGuiaOutput
        Dim pp As New lanvoTix.AssociarGuiaInput
        Dim r As lanvoTix.AssociarGuiaOutput
        Dim resDt As New CWAssociarGuiaOutput
        With pp
            CopyFromCWIdGuiaToIdGuia(p.IdGuia, .IdGuia)
            .NifInterveniente = p.NifInterveniente
            .NumeroGuiaAssociada = p.NumeroGuiaAssociada
        End With
        r = mEgar.AssociarGuia(pp)
        resDt.ResErro = r.ResErro
        resDt.ResTipo = r.ResTipo
        resDt.ResMensagem = r.ResMensagem
        If resDt.ResTipo = CWResult.EnumResultType.success Then
            CopyFromGuiaToCWGuia(r.Guia, resDt.Guia)
        End If
        Return resDt

    End Function

    ''' <summary>
    ''' Reply-side mapping shared by every guia operation. Scalars are copied directly, and the six
    ''' nested parts are handed to helpers that fill gd's existing sub-objects, so gd.Remetente,
    ''' Destinatario, Transportadores, both residuo members and TransporteMateriasPerigosas must all
    ''' be non-Nothing.
    ''' </summary>
    Private Sub CopyFromGuiaToCWGuia(g As lanvoTix.Guia, gd As CWGuia)
        gd.NumeroGuia = g.NumeroGuia
        gd.CodigoGuia = g.CodigoGuia
        gd.Url = g.Url
        CopyFromRemetenteToCWRemetente(g.Remetente, gd.Remetente)
        CopyFromDestinatarioToCWDestinatario(g.Destinatario, gd.Destinatario)
        ' Transportadores are appended, not replaced; a CWGuia reused across calls would
        ' accumulate entries from each copy.
        CopyFromTransportadoresToCWTransportadores(g.Transportadores, gd.Transportadores)
        CopyFromResiduoTransToCWResiduoTrans(g.ResiduoTransportado, gd.ResiduoTransportado)
        CopyFromResiduoCorrigToCWResiduoCorrig(g.ResiduoTransportadoCorrigido, gd.ResiduoTransportadoCorrigido)
        CopyFromMateriasPerigToCWMateriasPerig(g.TransporteMateriasPerigosas, gd.TransporteMateriasPerigosas)
        gd.TipoProdutor = g.TipoProdutor
        gd.CodigoEstado = g.CodigoEstado
        gd.DescricaoEstado = g.DescricaoEstado
        gd.DataEstado = g.DataEstado
        gd.ComentarioDestinatario = g.ComentarioDestinatario
        gd.ComentarioRemetente = g.ComentarioRemetente
        gd.ComentarioEstado = g.ComentarioEstado
        gd.PendenteAutorizacao = g.PendenteAutorizacao
        gd.DataFimTransporte = g.DataFimTransporte
        gd.NifIntervinienteCriacao = g.NifIntervinienteCriacao
        gd.PdfOk = g.PdfOk

    End Sub

    ''' <summary>
    ''' Copies the sender's address fields, then fills its Estabelecimento and LocalRecolhaRetoma
    ''' sub-objects in place through the two small helpers below.
    ''' </summary>
    Private Sub CopyFromRemetenteToCWRemetente(r As lanvoTix.Remetente, rd As CWRemetente)
        rd.CodigoPostal = r.CodigoPostal
        rd.Localidade = r.Localidade
        rd.Morada = r.Morada
        rd.Nif = r.Nif
        rd.Nome = r.Nome
        rd.TipoRemetente = r.TipoRemetente
        CopyFromEstabelecimentoToCWEstabelecimento(r.Estabelecimento, rd.Estabelecimento)
        CopyFromLocalRecolhaToCWLocalRecolha(r.LocalRecolhaRetoma, rd.LocalRecolhaRetoma)
    End Sub

    ''' <summary>
    ''' Reused by both the remetente and the destinatario mappings; only CodigoAPA and
    ''' NomeEstabelecimento are carried.
    ''' </summary>
    Private Sub CopyFromEstabelecimentoToCWEstabelecimento(e As lanvoTix.Estabelecimento, ed As CWEstabelecimento)
        ed.CodigoAPA = e.CodigoAPA
        ed.NomeEstabelecimento = e.NomeEstabelecimento
    End Sub

    Private Sub CopyFromLocalRecolhaToCWLocalRecolha(l As lanvoTix.LocalRecolhaRetoma, ld As CWLocalRecolhaRetoma)
        ld.CodigoInterno = l.CodigoInterno
        ld.Descricao = l.Descricao
    End Sub

    ''' <summary>
    ''' Same sub-object helpers as the remetente mapping, so both parties end up with identically
    ''' shaped Estabelecimento and LocalRecolhaRetoma data.
    ''' </summary>
    Private Sub CopyFromDestinatarioToCWDestinatario(d As lanvoTix.DestinatarioGuia, dd As CWDestinatarioGuia)
        dd.CodigoPostal = d.CodigoPostal
        CopyFromEstabelecimentoToCWEstabelecimento(d.Estabelecimento, dd.Estabelecimento)
        dd.Localidade = d.Localidade
        CopyFromLocalRecolhaToCWLocalRecolha(d.LocalRecolhaRetoma, dd.LocalRecolhaRetoma)
        dd.Morada = d.Morada
        dd.Nif = d.Nif
        dd.Nome = d.Nome
        dd.TipoRemetente = d.TipoRemetente
    End Sub

    ''' <summary>
    ''' Walks the source list in order, creating one CWTransportador per entry; three carriers in ts
    ''' add three items to tsd after whatever it already holds.
    ''' </summary>
    Private Sub CopyFromTransportadoresToCWTransportadores(ts As List(Of lanvoTix.Transportador), tsd As CWLst)
        For Each t As lanvoTix.Transportador In ts
            Dim td As New CWTransportador
            CopyFromTransportadorToCWTransportador(t, td)
            tsd.List.Add(td, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Reply-side carrier record includes DataValidade and Nome, which the request-side
    ''' CWTransportadorInput mapping does not send.
    ''' </summary>
    Private Sub CopyFromTransportadorToCWTransportador(t As lanvoTix.Transportador, td As CWTransportador)
        td.DataHoraInicioTransporte = t.DataHoraInicioTransporte
        td.DataValidade = t.DataValidade
        td.Matricula = t.Matricula
        td.Nif = t.Nif
        td.Nome = t.Nome
    End Sub

    ''' <summary>
    ''' Plain field copy of the transported residuo, including the group, operation and residue
    ''' descriptions supplied by the reply.
    ''' </summary>
    Private Sub CopyFromResiduoTransToCWResiduoTrans(r As lanvoTix.Residuo, rd As CWResiduo)
        rd.CodigoGrupo = r.CodigoGrupo
        rd.CodigoOperacao = r.CodigoOperacao
        rd.CodigoResiduoLer = r.CodigoResiduoLer
        rd.DescricaoGrupo = r.DescricaoGrupo
        rd.DescricaoOperacao = r.DescricaoOperacao
        rd.DescricaoResiduo = r.DescricaoResiduo
        rd.Designacao = r.Designacao
        rd.NumPgl = r.NumPgl
        rd.Quantidade = r.Quantidade
        rd.Matricula = r.Matricula
    End Sub

    ''' <summary>
    ''' Kept separate from the original residuo so a guia can hold both the declared and the
    ''' corrected values side by side.
    ''' </summary>
    Private Sub CopyFromResiduoCorrigToCWResiduoCorrig(r As lanvoTix.ResiduoCorrigido, rd As CWResiduoCorrigido)
        rd.CodigoOperacaoCorrigido = r.CodigoOperacaoCorrigido
        rd.CodigoGrupoCorrigido = r.CodigoGrupoCorrigido
        rd.CodigoResiduoLerCorrigido = r.CodigoResiduoLerCorrigido
        rd.DescricaoGrupo = r.DescricaoGrupo
        rd.DescricaoOperacao = r.DescricaoOperacao
        rd.DescricaoResiduo = r.DescricaoResiduo
        rd.NumPglCorrigido = r.NumPglCorrigido
        rd.QuantidadeCorrigido = r.QuantidadeCorrigido
        rd.MatriculaCorrigida = r.MatriculaCorrigida
    End Sub

    ''' <summary>
    ''' Nine dangerous-goods fields are copied back, including Categoria, Classe, CodigoEtiqueta and
    ''' CodigoRestricaoTuneis, which the request mapping does not send.
    ''' </summary>
    Private Sub CopyFromMateriasPerigToCWMateriasPerig(m As lanvoTix.TransporteMateriasPerigosas, md As CWTransporteMateriasPerigosas)
        md.Categoria = m.Categoria
        md.Classe = m.Classe
        md.CodigoEtiqueta = m.CodigoEtiqueta
        md.CodigoRestricaoTuneis = m.CodigoRestricaoTuneis
        md.GrupoEmbalagem = m.GrupoEmbalagem
        md.NumeroOnu = m.NumeroOnu
        md.ObservacoesDois = m.ObservacoesDois
        md.ObservacoesUm = m.ObservacoesUm
        md.Volumes = m.Volumes
    End Sub

    ''' <summary>
    ''' Request-side mapping for EmitirGuia. Each helper writes into gd's existing nested objects,
    ''' so the GuiaInput's Destinatario, Remetente, ResiduoTransportado, Transportadores list and
    ''' TransporteMateriasPerigosas must already be created.
    ''' </summary>
    Private Sub CopyFromCWGuiaToGuia(g As CWGuiaInput, gd As lanvoTix.GuiaInput)
        CopyFromCWDestinatarioToDestinatario(g.Destinatario, gd.Destinatario)
        CopyFromCWRemetenteToRemetente(g.Remetente, gd.Remetente)
        CopyFromCWResiduoTransToResiduoTrans(g.ResiduoTransportado, gd.ResiduoTransportado)
        gd.TipoProdutor = g.TipoProdutor
        CopyFromCWTransportadoresToTransportadores(g.Transportadores, gd.Transportadores)
        CopyFromCWMateriasPerigToMateriasPerig(g.TransporteMateriasPerigosas, gd.TransporteMateriasPerigosas)
    End Sub

    ''' <summary>
    ''' The destinatario is identified by CodigoApa and Nif only; its name and address come back in
    ''' the reply.
    ''' </summary>
    Private Sub CopyFromCWDestinatarioToDestinatario(d As CWDestinatarioGuiaInput, dd As lanvoTix.DestinatarioGuiaInput)
        dd.CodigoApa = d.CodigoApa
        dd.Nif = d.Nif
    End Sub

    ''' <summary>
    ''' Unlike the reply side, the sender is given by CodigoApaEstabelecimento and CodigoLocal codes
    ''' rather than nested establishment objects.
    ''' </summary>
    Private Sub CopyFromCWRemetenteToRemetente(r As CWRemetenteInput, rd As lanvoTix.RemetenteInput)
        rd.CodigoApaEstabelecimento = r.CodigoApaEstabelecimento
        rd.CodigoLocal = r.CodigoLocal
        rd.CodigoPostal = r.CodigoPostal
        rd.Localidade = r.Localidade
        rd.Morada = r.Morada
        rd.Nif = r.Nif
        rd.TipoRemetente = r.TipoRemetente
    End Sub

    Private Sub CopyFromCWResiduoTransToResiduoTrans(r As CWResiduoInput, rd As lanvoTix.ResiduoInput)
        rd.CodigoGrupo = r.CodigoGrupo
        rd.CodigoOperacao = r.CodigoOperacao
        rd.CodigoResiduoLer = r.CodigoResiduoLer
        rd.Designacao = r.Designacao
        rd.NumPgl = r.NumPgl
        rd.Quantidade = r.Quantidade
        rd.Matricula = r.Matricula

    End Sub

    ''' <summary>
    ''' Takes a single CWTransportadorInput, not a collection. Each call appends exactly one new
    ''' TransportadorInput and leaves existing entries, so calling it twice on one list yields two
    ''' carriers.
    ''' </summary>
    Private Sub CopyFromCWTransportadoresToTransportadores(ts As CWTransportadorInput, tsd As List(Of lanvoTix.TransportadorInput))
        Dim td As New lanvoTix.TransportadorInput
        CopyFromCWTransportadorToTransportador(ts, td)
        tsd.Add(td)
    End Sub

    ''' <summary>
    ''' NumeroOrdem is sent here but has no counterpart in the reply-side carrier mapping.
    ''' </summary>
    Private Sub CopyFromCWTransportadorToTransportador(t As CWTransportadorInput, td As lanvoTix.TransportadorInput)
        td.DataHoraInicioTransporte = t.DataHoraInicioTransporte
        td.Matricula = t.Matricula
        td.Nif = t.Nif
        td.NumeroOrdem = t.NumeroOrdem
    End Sub

    Private Sub CopyFromCWMateriasPerigToMateriasPerig(m As CWTransporteMateriasPerigosasInput, md As lanvoTix.TransporteMateriasPerigosasInput)
        md.GrupoEmbalagem = m.GrupoEmbalagem
        md.NumeroOnu = m.NumeroOnu
        md.ObservacoesDois = m.ObservacoesDois
        md.ObservacoesUm = m.ObservacoesUm
        md.Volumes = m.Volumes
    End Sub

    ''' <summary>
    ''' The pair NumeroGuia and CodigoVerificacao is the whole identifier every guia action sends;
    ''' the target object is filled in place, so it must already exist.
    ''' </summary>
    Private Sub CopyFromCWIdGuiaToIdGuia(i As CWIdentificadorGuia, id As lanvoTix.IdentificadorGuia)
        id.CodigoVerificacao = i.CodigoVerificacao
        id.NumeroGuia = i.NumeroGuia
    End Sub

    ''' <summary>
    ''' Forwards the six editable values used by CorrigirGuia; the corrected fields returned later
    ''' arrive through ResiduoTransportadoCorrigido instead.
    ''' </summary>
    Private Sub CopyFromCWDadosCorrigidosToDadosCorrigidos(d As CWDadosCorrigidos, dd As lanvoTix.DadosCorrigidos)
        dd.CodigoGrupo = d.CodigoGrupo
        dd.CodigoOperacao = d.CodigoOperacao
        dd.CodigoResiduoLer = d.CodigoResiduoLer
        dd.ComentarioDestinatario = d.ComentarioDestinatario
        dd.NumPgl = d.NumPgl
        dd.Quantidade = d.Quantidade
    End Sub

End Class
