Imports System.IO

Public Class GuideTests

    ''' <summary>
    ''' Puts the error code and message into the failure text, so a failed call shows why the
    ''' service refused it.
    ''' </summary>
    Private Shared Sub AssertSuccess(r As CWResult)
        Assert.True(r.ResTipo = CWResult.EnumResultType.success, r.ResErro & " " & r.ResMensagem)
    End Sub

    ''' <summary>
    ''' A refusal must carry the expected numeric code and a non-empty message, not just an error
    ''' type.
    ''' </summary>
    Private Shared Sub AssertRefused(r As CWResult, code As Long)
        Assert.Equal(CWResult.EnumResultType.error, r.ResTipo)
        Assert.Equal(code, r.ResErro)
        Assert.False(String.IsNullOrEmpty(r.ResMensagem))
    End Sub

    <Fact>
    Public Sub EmitirGuiaReturnsTheIssuedGuideSyncedWithItsPdf()
        Using s As New StandIns
            Dim g = StandIns.Issue(s.Party(StandIns.Norte), StandIns.Norte, numeroOnu:="1950").Guia
            Assert.Matches("^PT" & Date.Now.Year & "\d{8}$", g.NumeroGuia)
            Assert.Equal("EM", g.CodigoEstado)
            Assert.False(g.PendenteAutorizacao)
            Assert.Equal("Fábrica de Braga", g.Remetente.Estabelecimento.NomeEstabelecimento)
            Assert.Equal("Rua das Flores 10", g.Remetente.Morada)
            Assert.Equal("Recicladora do Sul, SA", g.Destinatario.Nome)
            Assert.Equal("Centro de Triagem de Setúbal", g.Destinatario.Estabelecimento.NomeEstabelecimento)
            Dim t As CWTransportador = g.Transportadores.List(1)
            Assert.Equal("Transportes do Centro, Lda", t.Nome)
            Assert.Equal(New Date(2026, 12, 16, 8, 30, 0), t.DataHoraInicioTransporte)
            Assert.Equal(12.5, g.ResiduoTransportado.Quantidade)
            Assert.Equal("Embalagens de plástico", g.ResiduoTransportado.DescricaoResiduo)
            Assert.Equal("1950", g.TransporteMateriasPerigosas.NumeroOnu)
            Assert.Equal("II", g.TransporteMateriasPerigosas.GrupoEmbalagem)
            ' Issuing also writes the guide into the sync table of the wrapper's catalog, with the
            ' same state and state timestamp the service returned.
            Dim row = s.Query("egar", "SELECT Estado, DataEstado, PdfOk, PendenteAutorizacao FROM velvovo_EgarSyncGuias WHERE NumeroGuia=@p0", g.NumeroGuia).Rows(0)
            Assert.Equal("EM", row("Estado"))
            Assert.Equal(g.DataEstado, row("DataEstado"))
            ' The PDF flag reads back as -1, VB's integer value of True, once the PDF was saved;
            ' the pending flag is 0 because the sender issued the guide itself.
            Assert.Equal("-1", row("PdfOk").ToString)
            Assert.Equal("0", row("PendenteAutorizacao").ToString)
            Dim pdf = Path.Combine(s.PdfFolder, "\" & StandIns.Norte & "_GAR_" & g.NumeroGuia & "_A_" & g.NumeroGuia.Substring(2, 4) & ".Pdf")
            Assert.StartsWith("%PDF", File.ReadAllText(pdf))
        End Using
    End Sub

    <Fact>
    Public Sub AceitarGuiaByTheRecipientOnlyOnce()
        Using s As New StandIns
            Dim g = StandIns.Issue(s.Party(StandIns.Norte), StandIns.Norte).Guia
            ' The recipient accepts and closes the transport by giving the end time of the trip.
            Dim p As New CWAceitarGuiaInput With {.NifInterveniente = StandIns.Sul, .IdGuia = StandIns.Id(g), .DataHoraFimTransporte = "2026-12-16T11:00:00"}
            Dim sul = s.Party(StandIns.Sul)
            Dim r = sul.AceitarGuia(p)
            AssertSuccess(r)
            Assert.Equal("AC", r.Guia.CodigoEstado)
            Assert.Equal(g.NumeroGuia, r.Guia.NumeroGuia)
            Assert.StartsWith("2026-12-16T11:00", r.Guia.DataFimTransporte)
            ' Each state change gives the guide a later DataEstado, which the sync code compares
            ' against its control date.
            Assert.True(r.Guia.DataEstado > g.DataEstado)
            Assert.Equal("AC", s.Query("egar", "SELECT Estado FROM velvovo_EgarSyncGuias WHERE NumeroGuia=@p0", g.NumeroGuia).Rows(0)(0))
            ' Accepting the same guide again is refused with 409 because it is no longer in a
            ' state that can be accepted.
            AssertRefused(sul.AceitarGuia(p), 409)
        End Using
    End Sub

    <Fact>
    Public Sub RejeitarGuiaKeepsTheRecipientsComment()
        Using s As New StandIns
            Dim g = StandIns.Issue(s.Party(StandIns.Norte), StandIns.Norte).Guia
            Dim r = s.Party(StandIns.Sul).RejeitarGuia(New CWRejeitarGuiaInput With {.NifInterveniente = StandIns.Sul, .IdGuia = StandIns.Id(g), .Comentariodestinatario = "Carga não conforme"})
            AssertSuccess(r)
            Assert.Equal("RJ", r.Guia.CodigoEstado)
            Assert.Equal("Carga não conforme", r.Guia.ComentarioDestinatario)
        End Using
    End Sub

    ''' <summary>
    ''' Issues a guide of 12.5 and has the recipient correct it to another waste code, operation and
    ''' quantity of 11.75; several tests start from this corrected guide.
    ''' </summary>
    Private Shared Function Corrected(s As StandIns) As CWCorrigirGuiaOutput
        Dim g = StandIns.Issue(s.Party(StandIns.Norte), StandIns.Norte).Guia
        Dim p As New CWCorrigirGuiaInput With {.NifInterveniente = StandIns.Sul, .IdGuia = StandIns.Id(g), .DataHoraFimTransporte = "2026-12-16T12:00:00"}
        p.DadosCorrigidos.CodigoResiduoLer = "150101"
        p.DadosCorrigidos.CodigoOperacao = "R12"
        p.DadosCorrigidos.Quantidade = 11.75
        p.DadosCorrigidos.ComentarioDestinatario = "Pesagem à chegada"
        Return s.Party(StandIns.Sul).CorrigirGuia(p)
    End Function

    <Fact>
    Public Sub CorrigirGuiaReturnsTheCorrectedWaste()
        Using s As New StandIns
            Dim r = Corrected(s)
            AssertSuccess(r)
            Assert.Equal("CR", r.Guia.CodigoEstado)
            Assert.Equal("150101", r.Guia.ResiduoTransportadoCorrigido.CodigoResiduoLerCorrigido)
            Assert.Equal("R12", r.Guia.ResiduoTransportadoCorrigido.CodigoOperacaoCorrigido)
            Assert.Equal(11.75, r.Guia.ResiduoTransportadoCorrigido.QuantidadeCorrigido)
            ' The corrected values go into their own section, so the issued quantity of 12.5 stays
            ' unchanged beside the corrected 11.75.
            Assert.Equal(12.5, r.Guia.ResiduoTransportado.Quantidade)
            Assert.Equal("Pesagem à chegada", r.Guia.ComentarioDestinatario)
        End Using
    End Sub

    <Fact>
    Public Sub ConfirmarCorrecaoGuiaBySender()
        Using s As New StandIns
            Dim g = Corrected(s).Guia
            Dim p As New CWConfirmarCorrecaoGuiaInput With {.NifInterveniente = StandIns.Sul, .IdGuia = StandIns.Id(g)}
            ' Only the sender may confirm a correction; the recipient that made it is refused with
            ' 403.
            AssertRefused(s.Party(StandIns.Sul).ConfirmarCorrecaoGuia(p), 403)
            p.NifInterveniente = StandIns.Norte
            Dim r = s.Party(StandIns.Norte).ConfirmarCorrecaoGuia(p)
            AssertSuccess(r)
            Assert.Equal("CC", r.Guia.CodigoEstado)
        End Using
    End Sub

    <Fact>
    Public Sub NegarCorrecaoGuiaKeepsTheSendersComment()
        Using s As New StandIns
            Dim g = Corrected(s).Guia
            Dim r = s.Party(StandIns.Norte).NegarCorrecaoGuia(New CWNegarCorrecaoGuiaInput With {.NifInterveniente = StandIns.Norte, .IdGuia = StandIns.Id(g), .ComentarioRemetente = "Quantidade pesada à saída"})
            AssertSuccess(r)
            Assert.Equal("CN", r.Guia.CodigoEstado)
            Assert.Equal("Quantidade pesada à saída", r.Guia.ComentarioRemetente)
        End Using
    End Sub

    <Fact>
    Public Sub AnularGuiaKeepsTheObservations()
        Using s As New StandIns
            Dim norte = s.Party(StandIns.Norte)
            Dim g = StandIns.Issue(norte, StandIns.Norte).Guia
            Dim r = norte.AnularGuia(New CWAnularGuiaInput With {.NifInterveniente = StandIns.Norte, .IdGuia = StandIns.Id(g), .Observacoes = "Viatura avariada"})
            AssertSuccess(r)
            Assert.Equal("AN", r.Guia.CodigoEstado)
            ' Observations given when cancelling come back as the guide's state comment.
            Assert.Equal("Viatura avariada", r.Guia.ComentarioEstado)
        End Using
    End Sub

    <Fact>
    Public Sub AGuideIssuedOnTheSendersBehalfWaitsForAutorizarGuia()
        Using s As New StandIns
            ' Centro issues a guide whose sender is Norte, so Issue sends TipoInterveniente "T"
            ' and the guide waits for the sender's authorization.
            Dim g = StandIns.Issue(s.Party(StandIns.Centro), StandIns.Centro).Guia
            Assert.True(g.PendenteAutorizacao)
            Assert.Equal(StandIns.Centro, g.NifIntervinienteCriacao)
            Dim accept As New CWAceitarGuiaInput With {.NifInterveniente = StandIns.Sul, .IdGuia = StandIns.Id(g), .DataHoraFimTransporte = "2026-12-16T11:00:00"}
            Dim sul = s.Party(StandIns.Sul)
            ' While authorization is pending the recipient cannot accept, and the service answers
            ' 409.
            AssertRefused(sul.AceitarGuia(accept), 409)
            Dim r = s.Party(StandIns.Norte).AutorizarGuia(New CWAutorizarGuiaInput With {.NifInterveniente = StandIns.Norte, .IdGuia = StandIns.Id(g)})
            AssertSuccess(r)
            Assert.False(r.Guia.PendenteAutorizacao)
            ' Authorizing also updates the pending flag in the sync table, from -1 to 0.
            Assert.Equal("0", s.Query("egar", "SELECT PendenteAutorizacao FROM velvovo_EgarSyncGuias WHERE NumeroGuia=@p0", g.NumeroGuia).Rows(0)(0).ToString)
            ' The same acceptance input that was refused now succeeds, so the authorization alone
            ' unblocked it.
            AssertSuccess(sul.AceitarGuia(accept))
        End Using
    End Sub

    <Fact>
    Public Sub ConsultarDetalheGuiaNeedsTheVerificationCode()
        Using s As New StandIns
            Dim norte = s.Party(StandIns.Norte)
            Dim g = StandIns.Issue(norte, StandIns.Norte).Guia
            ' The detail query has no party NIF; the guide number together with its verification
            ' code is enough to find it.
            Dim p As New CWConsultaGuiaDetalheInput With {.IdGuia = StandIns.Id(g)}
            Dim r = norte.ConsultarDetalheGuia(p)
            AssertSuccess(r)
            Assert.Equal(g.NumeroGuia, r.Guia.NumeroGuia)
            Assert.Equal("Recicladora do Sul, SA", r.Guia.Destinatario.Nome)
            ' With a wrong verification code the guide is treated as not found (404), and the
            ' output still holds an empty guide rather than Nothing.
            p.IdGuia.CodigoVerificacao = "WRONG"
            Dim e = norte.ConsultarDetalheGuia(p)
            AssertRefused(e, 404)
            Assert.Null(e.Guia.NumeroGuia)
        End Using
    End Sub

    <Fact>
    Public Sub AssociarGuiaNeedsAnExistingOtherGuide()
        Using s As New StandIns
            Dim norte = s.Party(StandIns.Norte)
            Dim g = StandIns.Issue(norte, StandIns.Norte).Guia
            Dim other = StandIns.Issue(norte, StandIns.Norte).Guia
            ' Associating needs a second guide that really exists; both guides here are Norte's
            ' own.
            Dim p As New CWAssociarGuiaInput With {.NifInterveniente = StandIns.Norte, .IdGuia = StandIns.Id(g), .NumeroGuiaAssociada = other.NumeroGuia}
            Dim r = norte.AssociarGuia(p)
            AssertSuccess(r)
            Assert.Equal(g.NumeroGuia, r.Guia.NumeroGuia)
            ' A number the service never issued is refused with 404.
            p.NumeroGuiaAssociada = "PT209900000000"
            AssertRefused(norte.AssociarGuia(p), 404)
        End Using
    End Sub

    <Fact>
    Public Sub ConsultaGuiasPagesAndFiltersByPartyAndPendingAuthorization()
        Using s As New StandIns
            Dim norte = s.Party(StandIns.Norte)
            ' Norte ends up as sender of five guides: these four plus the one Centro issues on its
            ' behalf below.
            For i = 1 To 4
                StandIns.Issue(norte, StandIns.Norte)
            Next
            ' Sul sends this one to Norte, making it the only guide where Norte is recipient.
            StandIns.Issue(s.Party(StandIns.Sul), StandIns.Sul, sender:=StandIns.Sul, senderApa:="APA00000011", recipient:=StandIns.Norte, recipientApa:="APA00000001")
            Dim pending = StandIns.Issue(s.Party(StandIns.Centro), StandIns.Centro).Guia
            Dim q = Function(w As ComWrapEgar, nif As String, who As String, page As String, pend As Boolean) w.ConsultaGuias(
                New CWConsultaGuiasInput With {.NifInterveniente = nif, .Interveniente = who, .PaginaPesquisar = page, .PendentesAutorizacao = pend})
            ' "P" lists guides where the party is sender; with five matches the service returns
            ' three per page, giving two pages.
            Dim r = q(norte, StandIns.Norte, "P", "1", False)
            AssertSuccess(r)
            Assert.Equal(3, r.Guias.List.Count)
            Assert.Equal(5, r.NumeroTotal)
            Assert.Equal(2, r.NumeroTotalPaginas)
            r = q(norte, StandIns.Norte, "P", "2", False)
            Assert.Equal(2, r.NumeroPagina)
            Assert.Equal(2, r.Guias.List.Count)
            ' "D" selects guides where the party is recipient, so only Sul's guide counts.
            Assert.Equal(1, q(norte, StandIns.Norte, "D", "1", False).NumeroTotal)
            ' Centro is the default carrier of all six guides, so "T" finds every one.
            Assert.Equal(6, q(s.Party(StandIns.Centro), StandIns.Centro, "T", "1", False).NumeroTotal)
            ' With PendentesAutorizacao set only the guide Centro issued, still awaiting Norte,
            ' remains.
            r = q(norte, StandIns.Norte, "P", "1", True)
            Assert.Equal(1, r.Guias.List.Count)
            Assert.Equal(pending.NumeroGuia, r.Guias.List(1).NumeroGuia)
        End Using
    End Sub

End Class
