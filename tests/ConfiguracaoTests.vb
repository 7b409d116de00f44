Public Class ConfiguracaoTests

    <Fact>
    Public Sub ConfiguracaoCreatesTheSyncTablesOnceAndSeedsTheControlRow()
        Using s As New StandIns
            Dim w As New ComWrapEgar
            Assert.Equal(CWResult.EnumResultType.success, s.Configure(w, StandIns.Norte).ResTipo)
            ' A second wrapper configured on the same catalog must also succeed without adding
            ' another control row.
            Assert.Equal(CWResult.EnumResultType.success, s.Configure(New ComWrapEgar, StandIns.Norte).ResTipo)
            Dim ctl = s.Query("egar", "SELECT Id, DataControlo FROM velvovo_EgarSyncControlo")
            Assert.Equal(1, ctl.Rows.Count)
            Assert.Equal("1", ctl.Rows(0)("Id").ToString)
            Assert.Equal("", ctl.Rows(0)("DataControlo").ToString)
            Assert.Equal(0, s.Query("egar", "SELECT * FROM velvovo_EgarSyncGuias").Rows.Count)
            Assert.Equal(0, s.Query("egar", "SELECT * FROM velvovo_EgarSyncGuiasHist").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ConfiguracaoReportsARefusedLogin()
        Using s As New StandIns
            ' Only the database password is wrong, so the refusal comes from the SQL login, not
            ' from the guide service.
            Dim r = s.Configure(New ComWrapEgar, StandIns.Norte, dbPassword:="wrong")
            Assert.Equal(CWResult.EnumResultType.error, r.ResTipo)
            Assert.Contains("Login failed", r.ResMensagem)
        End Using
    End Sub

End Class
