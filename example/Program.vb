''' <summary>
''' Does the ERP's part: creates the COM class, encodes the credentials as the ERP does, configures
''' it against the database and the guide service, then runs a few jobs and prints their results.
''' Usage: Example.exe [database server] [NIF] [service password] [PDF folder]; the service address
''' is taken from EGAR_URL. The defaults fit the two stand-ins in stubs/ as the README starts them.
''' </summary>
Module Program

    Sub Main(args As String())
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Dim dbServer = Arg(args, 0, "127.0.0.1,14330")
        Dim nif = Arg(args, 1, "501000001")
        Dim password = Arg(args, 2, "norte-2026")
        Dim pdfs = Arg(args, 3, IO.Path.Combine(IO.Path.GetTempPath(), "egar-pdfs") & "/")
        IO.Directory.CreateDirectory(pdfs)
        Dim eg As New selriVo.Egar
        Dim erp As New lanlaZa.ComWrapEgar

        Show("Configuracao", erp.Configuracao(eg.Encripta("TK-2026-STANDIN"), eg.Encripta(nif), eg.Encripta(password),
                                              dbServer, "egar", "sa", eg.Encripta("db-2026"), nif, pdfs, "A"))

        Dim ests = erp.ConsultaEstabelecimentos(New lanlaZa.CWConsEstabsInput With {.NifInterveniente = nif})
        Show("ConsultaEstabelecimentos", ests, ests.Nome)
        For Each e As lanlaZa.CWEstabelecimentoGuia In ests.Ests.List
            Console.WriteLine("    {0} {1}, {2}", e.CodigoApa, e.Nome, e.LocalidadeSede)
        Next

        Dim p As New lanlaZa.CWEmitirGuiaInput With {.NifInterveniente = nif, .TipoInterveniente = "P"}
        With p.Guia
            .Remetente.Nif = nif
            .Remetente.TipoRemetente = "PRODUTOR"
            .Remetente.CodigoApaEstabelecimento = "APA00000001"
            .Destinatario.Nif = "502000002"
            .Destinatario.CodigoApa = "APA00000010"
            .Transportadores.Nif = "503000003"
            .Transportadores.Matricula = "12-AB-34"
            .Transportadores.DataHoraInicioTransporte = Date.Now.ToString("yyyy-MM-ddTHH:mm:ss")
            .ResiduoTransportado.Designacao = "Filme plástico"
            .ResiduoTransportado.CodigoResiduoLer = "150102"
            .ResiduoTransportado.CodigoOperacao = "R3"
            .ResiduoTransportado.Quantidade = 2.5
            .TipoProdutor = "PRODUTOR"
        End With
        Dim issued = erp.EmitirGuia(p)
        Show("EmitirGuia", issued, issued.Guia.NumeroGuia & " " & issued.Guia.DescricaoEstado & " " & issued.Guia.Url)

        Show("Sincronizar", erp.Sincronizar())

        Dim stored = erp.ConsultaGuiasSync(New lanlaZa.CWConsultaGuiasInputEx With {.Interveniente = "P", .PendentesAutorizacao = -2})
        Show("ConsultaGuiasSync", stored, stored.NumeroTotal & " guides stored")
        For Each g As lanlaZa.CWGuia In stored.Guias.List
            Console.WriteLine("    {0} {1} {2} {3} t, PDF {4}", g.NumeroGuia, g.CodigoEstado, g.Destinatario.Nome, g.ResiduoTransportado.Quantidade, If(g.PdfOk, "downloaded", "missing"))
        Next
    End Sub

    Private Function Arg(args As String(), i As Integer, fallback As String) As String
        Return If(args.Length > i, args(i), fallback)
    End Function

    Private Sub Show(job As String, r As lanlaZa.CWResult, Optional detail As String = "")
        Console.WriteLine("{0}: {1} {2} {3} {4}", job, r.ResTipo, r.ResErro, r.ResMensagem, detail)
    End Sub

End Module
