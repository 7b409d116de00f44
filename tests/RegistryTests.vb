Public Class RegistryTests

    <Fact>
    Public Sub ConsultaEstabelecimentosListsTheEntityAndFiltersByApaCode()
        Using s As New StandIns
            Dim w = s.Party(StandIns.Norte)
            Dim r = w.ConsultaEstabelecimentos(New CWConsEstabsInput With {.NifInterveniente = StandIns.Norte})
            Assert.Equal(CWResult.EnumResultType.success, r.ResTipo)
            Assert.Equal("Produtora do Norte, Lda", r.Nome)
            ' Norte has two establishments; the lists are indexed from 1, so List(2) is the
            ' second.
            Assert.Equal(2, r.Ests.List.Count)
            Dim e As CWEstabelecimentoGuia = r.Ests.List(2)
            Assert.Equal("APA00000002", e.CodigoApa)
            Assert.Equal("Guimarães", e.LocalidadeSede)
            ' The second establishment does not authorize issuing guides, which the service
            ' reports per establishment.
            Assert.False(e.AutorizaEmissao)
            ' Filtering by APA code narrows the list to the one matching establishment.
            r = w.ConsultaEstabelecimentos(New CWConsEstabsInput With {.NifInterveniente = StandIns.Norte, .CodigoApa = "APA00000002"})
            Assert.Equal(1, r.Ests.List.Count)
            Assert.Equal("Armazém de Guimarães", r.Ests.List(1).Nome)
        End Using
    End Sub

    <Fact>
    Public Sub ConsultaDadosTransportadorGivesTheCarriersName()
        Using s As New StandIns
            ' The carrier lookup takes only a NIF and needs no party relationship with the caller.
            Dim r = s.Party(StandIns.Norte).ConsultaDadosTransportador(New CWConsultaDadosTransportadorInput With {.Nif = StandIns.Centro})
            Assert.Equal(CWResult.EnumResultType.success, r.ResTipo)
            Assert.Equal(StandIns.Centro, r.Nif)
            Assert.Equal("Transportes do Centro, Lda", r.Nome)
        End Using
    End Sub

    <Fact>
    Public Sub ConsultaLocaisRecolhaFiltersByInternalAndApaCode()
        Using s As New StandIns
            Dim w = s.Party(StandIns.Norte)
            Dim r = w.ConsultaLocaisRecolha(New CWConsultaLocaisRecolhaInput With {.Nif = StandIns.Norte})
            Assert.Equal("Produtora do Norte, Lda", r.Nome)
            Assert.Equal(3, r.LocaisRecolha.List.Count)
            ' Collection points can be filtered by the establishment's APA code (two of three
            ' here) or by their own internal code (one).
            r = w.ConsultaLocaisRecolha(New CWConsultaLocaisRecolhaInput With {.Nif = StandIns.Norte, .CodigoAPA = "APA00000001"})
            Assert.Equal(2, r.LocaisRecolha.List.Count)
            r = w.ConsultaLocaisRecolha(New CWConsultaLocaisRecolhaInput With {.Nif = StandIns.Norte, .CodigoInterno = "LR02"})
            Dim l As CWLocalRecolhaRetomaGuia = r.LocaisRecolha.List(1)
            Assert.Equal(1, r.LocaisRecolha.List.Count)
            Assert.Equal("Ecocentro de Guimarães", l.Descricao)
            ' Coordinates come back as text, exactly as the service sends them.
            Assert.Equal("-8.2918", l.Longitude)
            Assert.Equal("REE", l.CodigoFluxo)
        End Using
    End Sub

    <Fact>
    Public Sub AServiceErrorComesBackWithItsCodeAndMessage()
        Using s As New StandIns
            Dim w As New ComWrapEgar
            ' Only the service password is wrong; the database login still works, so configuration
            ' itself is not checked and the failure shows on the first service call.
            s.Configure(w, StandIns.Norte, password:="not-the-password")
            Dim r = w.ConsultaEstabelecimentos(New CWConsEstabsInput With {.NifInterveniente = StandIns.Norte})
            Assert.Equal(CWResult.EnumResultType.error, r.ResTipo)
            Assert.Equal(401L, r.ResErro)
            Assert.False(String.IsNullOrEmpty(r.ResMensagem))
            ' On error the establishment list is empty, not Nothing, so callers can read its count
            ' safely.
            Assert.Equal(0, r.Ests.List.Count)
            ' A carrier NIF unknown to the service gives 404.
            Dim t = s.Party(StandIns.Norte).ConsultaDadosTransportador(New CWConsultaDadosTransportadorInput With {.Nif = "599999999"})
            Assert.Equal(CWResult.EnumResultType.error, t.ResTipo)
            Assert.Equal(404L, t.ResErro)
        End Using
    End Sub

End Class
