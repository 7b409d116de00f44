Imports System.IO

Public Class SyncTests

    ''' <summary>
    ''' Issues, through wrappers on another catalog, four guides Norte sends (two pages), one Norte
    ''' receives and one Norte carries.
    ''' </summary>
    Private Shared Function IssueForNorte(s As StandIns) As List(Of CWGuia)
        Dim issued As New List(Of CWGuia)
        ' Issuing through the "issuer" catalog leaves the "erp" catalog empty, so only Sincronizar
        ' can put guides there.
        Dim norte = s.Party(StandIns.Norte, "issuer")
        For i = 1 To 4
            issued.Add(StandIns.Issue(norte, StandIns.Norte).Guia)
        Next
        Dim sul = s.Party(StandIns.Sul, "issuer")
        ' Index 4 is the guide Norte receives from Sul.
        issued.Add(StandIns.Issue(sul, StandIns.Sul, sender:=StandIns.Sul, senderApa:="APA00000011", recipient:=StandIns.Norte, recipientApa:="APA00000001").Guia)
        ' Index 5 is Sul's own guide carried by Norte; the four before it are Norte's as sender.
        issued.Add(StandIns.Issue(sul, StandIns.Sul, sender:=StandIns.Sul, senderApa:="APA00000011", carrier:=StandIns.Norte).Guia)
        Return issued
    End Function

    ''' <summary>
    ''' Reads the guides stored in the wrapper's sync tables. In these tests -1 keeps pending
    ''' guides, 0 keeps the others, and -2 or 5 keep both; estado filters by state code.
    ''' </summary>
    Private Shared Function Stored(w As ComWrapEgar, who As String, Optional pending As Integer = -2, Optional estado As String = Nothing) As CWConsultaGuiasOutput
        Dim r = w.ConsultaGuiasSync(New CWConsultaGuiasInputEx With {.Interveniente = who, .PendentesAutorizacao = pending, .CodigoEstado = estado})
        Assert.True(r.ResTipo = CWResult.EnumResultType.success, r.ResMensagem)
        Return r
    End Function

    <Fact>
    Public Sub SincronizarStoresEveryPartysGuidesWithTheirPdfs()
        Using s As New StandIns
            Dim issued = IssueForNorte(s)
            Dim erp = s.Party(StandIns.Norte, "erp")
            ' One synchronization must bring in guides where Norte is sender, recipient or
            ' carrier, across both pages of the sender list.
            Dim r = erp.Sincronizar()
            Assert.True(r.ResTipo = CWResult.EnumResultType.success, r.ResMensagem)
            Dim rows = s.Query("erp", "SELECT NumeroGuia, PdfOk FROM velvovo_EgarSyncGuias")
            Assert.Equal(6, rows.Rows.Count)
            ' Every stored guide has its PDF flag at -1 because its PDF was downloaded during the
            ' sync.
            Assert.All(rows.Rows.Cast(Of DataRow), Sub(row) Assert.Equal("-1", row("PdfOk").ToString))
            ' The control date advances to the latest DataEstado among the synchronized guides, so
            ' the next sync can start from there.
            Assert.Equal(issued.Max(Function(g) g.DataEstado), s.Query("erp", "SELECT DataControlo FROM velvovo_EgarSyncControlo").Rows(0)(0))
            For Each g In issued
                ' PDFs are named after the sender's NIF, so the guides Sul sent are filed under
                ' Sul's NIF even in Norte's sync.
                Assert.True(File.Exists(Path.Combine(s.PdfFolder, "\" & g.Remetente.Nif & "_GAR_" & g.NumeroGuia & "_A_" & g.NumeroGuia.Substring(2, 4) & ".Pdf")))
            Next
            ' Norte is sender of the first four guides, so "P" finds four.
            Dim p = Stored(erp, "P")
            Assert.Equal(4, p.NumeroTotal)
            Dim first As CWGuia = p.Guias.List(1)
            Assert.True(first.PdfOk)
            ' Stored guides keep fields such as the waste designation, apostrophe included, not
            ' just number and state.
            Assert.Equal("Filme plástico d'embalagem", first.ResiduoTransportado.Designacao)
            Assert.Equal(issued(4).NumeroGuia, Stored(erp, "D").Guias.List(1).NumeroGuia)
            Assert.Equal(issued(5).NumeroGuia, Stored(erp, "T").Guias.List(1).NumeroGuia)
        End Using
    End Sub

    <Fact>
    Public Sub ASecondSincronizarUpdatesTheRowAndKeepsTheOldStateInHistory()
        Using s As New StandIns
            Dim issued = IssueForNorte(s)
            Dim erp = s.Party(StandIns.Norte, "erp")
            erp.Sincronizar()
            Dim g = issued(0)
            ' Acceptance happens through another catalog, so the erp tables learn of it only on
            ' the next Sincronizar.
            Dim accepted = s.Party(StandIns.Sul, "issuer").AceitarGuia(New CWAceitarGuiaInput With {.NifInterveniente = StandIns.Sul, .IdGuia = StandIns.Id(g), .DataHoraFimTransporte = "2026-12-16T11:00:00"}).Guia
            Dim r = erp.Sincronizar()
            Assert.True(r.ResTipo = CWResult.EnumResultType.success, r.ResMensagem)
            ' The second sync updates the existing row instead of adding one, keeping six rows.
            Assert.Equal(6, s.Query("erp", "SELECT * FROM velvovo_EgarSyncGuias").Rows.Count)
            Assert.Equal("AC", s.Query("erp", "SELECT Estado FROM velvovo_EgarSyncGuias WHERE NumeroGuia=@p0", g.NumeroGuia).Rows(0)(0))
            ' The state before the update is copied to the history table under the guide number
            ' and the old DataEstado.
            Assert.Equal(1, s.Query("erp", "SELECT * FROM velvovo_EgarSyncGuiasHist WHERE NumeroGuia=@p0 AND DataEstado=@p1", g.NumeroGuia, g.DataEstado).Rows.Count)
            ' The acceptance is now the latest change, so the control date moves to its
            ' DataEstado.
            Assert.Equal(accepted.DataEstado, s.Query("erp", "SELECT DataControlo FROM velvovo_EgarSyncControlo").Rows(0)(0))
            ' Filtering stored guides by state finds only the accepted one.
            Dim p = Stored(erp, "P", estado:="AC")
            Assert.Equal(1, p.NumeroTotal)
            Assert.Equal(g.NumeroGuia, p.Guias.List(1).NumeroGuia)
        End Using
    End Sub

    <Fact>
    Public Sub ConsultaGuiasSyncFiltersPendingAuthorization()
        Using s As New StandIns
            ' Issued by Centro with Norte as sender, this guide is pending Norte's authorization
            ' when synchronized.
            Dim pending = StandIns.Issue(s.Party(StandIns.Centro, "issuer"), StandIns.Centro).Guia
            Dim own = StandIns.Issue(s.Party(StandIns.Norte, "issuer"), StandIns.Norte).Guia
            Dim erp = s.Party(StandIns.Norte, "erp")
            erp.Sincronizar()
            Assert.Equal(2, Stored(erp, "P").NumeroTotal)
            Dim onlyPending = Stored(erp, "P", -1), notPending = Stored(erp, "P", 0)
            Assert.Equal(1, onlyPending.NumeroTotal)
            Assert.Equal(pending.NumeroGuia, onlyPending.Guias.List(1).NumeroGuia)
            Assert.Equal(1, notPending.NumeroTotal)
            Assert.Equal(own.NumeroGuia, notPending.Guias.List(1).NumeroGuia)
            ' A value other than -1 or 0 applies no pending filter here, so both guides count.
            Assert.Equal(2, Stored(erp, "P", 5).NumeroTotal)
            ' Neither guide has Norte as recipient, so "D" finds none.
            Assert.Equal(0, Stored(erp, "D").NumeroTotal)
        End Using
    End Sub

    <Fact>
    Public Sub GuidesAreIssuedAndStoredWhenTheLogFileCannotBeWritten()
        Dim log = "C:\ISIDEBUG.TXT"
        File.Delete(log)
        ' A folder at the log file's path makes writing the log fail, while the guides must still
        ' be issued and stored.
        Directory.CreateDirectory(log)
        Try
            Using s As New StandIns
                IssueForNorte(s)
                Dim r = s.Party(StandIns.Norte, "erp").Sincronizar()
                Assert.True(r.ResTipo = CWResult.EnumResultType.success, r.ResMensagem)
                Assert.Equal(6, s.Query("erp", "SELECT * FROM velvovo_EgarSyncGuias").Rows.Count)
            End Using
        Finally
            ' Removes the blocking folder even when the test fails, so later runs can write the
            ' log again.
            Directory.Delete(log)
        End Try
    End Sub

    <Fact>
    Public Sub SincronizarReportsAFailureAtTheService()
        Using s As New StandIns
            Dim erp As New ComWrapEgar
            ' Configuration against the erp catalog works, but the wrong service password makes
            ' Sincronizar fail with 401.
            s.Configure(erp, StandIns.Norte, "erp", password:="not-the-password")
            Dim r = erp.Sincronizar()
            Assert.Equal(CWResult.EnumResultType.error, r.ResTipo)
            Assert.Equal(401L, r.ResErro)
            ' A failed sync leaves the control date empty, so the next successful sync starts from
            ' the beginning.
            Assert.Equal("", s.Query("erp", "SELECT DataControlo FROM velvovo_EgarSyncControlo").Rows(0)(0))
        End Using
    End Sub

End Class
