Imports System.Data.SqlClient
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts both stand-ins for one test: a new guide service (its own guides) and the SQL Server
''' stand-in with its catalogs in a new temporary folder, and hands out wrappers configured against
''' them the way the ERP configures one, with the credentials encoded by Egar.Encripta.
''' </summary>
Public Class StandIns
    Implements IDisposable

    Public Const Token As String = "TK-2026-STANDIN"
    Public Const DbUser As String = "sa"
    Public Const DbPassword As String = "db-2026"
    Public Const Norte As String = "501000001"
    Public Const Sul As String = "502000002"
    Public Const Centro As String = "503000003"

    ''' <summary>
    ''' Per-test temporary folder holding the SQL catalogs and, under PdfFolder, the guide PDFs;
    ''' Dispose deletes it.
    ''' </summary>
    Public ReadOnly Folder As String
    Public ReadOnly PdfFolder As String
    Public ReadOnly Sql As SqlServerStandIn.TdsServer
    Public ReadOnly Service As EgarServiceStandIn.ServiceServer
    Private ReadOnly mEgar As New selriVo.Egar

    Public Sub New()
        ' A GUID in the folder name keeps repeated runs from reusing an earlier folder.
        Folder = Path.Combine(Path.GetTempPath(), "egar-tests-" & Guid.NewGuid.ToString("N"))
        PdfFolder = Path.Combine(Folder, "pdfs")
        Directory.CreateDirectory(PdfFolder)
        Sql = New SqlServerStandIn.TdsServer(0, Folder, DbUser, DbPassword)
        Sql.Start()
        Service = New EgarServiceStandIn.ServiceServer(0, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dados.xml"))
        Service.Start()
        ' The address goes into a process-wide environment variable, which is one reason test
        ' parallelization is disabled for the assembly.
        Environment.SetEnvironmentVariable("EGAR_URL", Service.Url)
    End Sub

    ''' <summary>
    ''' Each known NIF has its own service password; any other NIF, unknown ones included, gets
    ''' Centro's.
    ''' </summary>
    Public Shared Function PasswordOf(nif As String) As String
        Select Case nif
            Case Norte : Return "norte-2026"
            Case Sul : Return "sul-2026"
            Case Else : Return "centro-2026"
        End Select
    End Function

    ''' <summary>
    ''' Passing password overrides only the service password and dbPassword only the database one,
    ''' so tests can make either login fail alone.
    ''' </summary>
    Public Function Configure(w As ComWrapEgar, nif As String, Optional catalog As String = "egar", Optional password As String = Nothing, Optional dbPassword As String = DbPassword) As CWResult
        ' Token, NIF, service password and database password are encoded with Encripta, while
        ' server, catalog, user and plain NIF are passed as they are; the PDF folder gets a
        ' trailing "/".
        Return w.Configuracao(mEgar.Encripta(Token), mEgar.Encripta(nif), mEgar.Encripta(If(password, PasswordOf(nif))),
                              "127.0.0.1," & Sql.Port, catalog, DbUser, mEgar.Encripta(dbPassword), nif, PdfFolder & "/", "A")
    End Function

    ''' <summary>A wrapper configured for the party with that NIF, failing the test when it is not.</summary>
    Public Function Party(nif As String, Optional catalog As String = "egar") As ComWrapEgar
        Dim w As New ComWrapEgar
        Dim r = Configure(w, nif, catalog)
        ' Failing here stops the test at setup instead of letting later calls fail with a less
        ' clear message.
        Assert.True(r.ResTipo = CWResult.EnumResultType.success, r.ResMensagem)
        Return w
    End Function

    ''' <summary>Runs a query through the SQL Server stand-in; the values are the parameters @p0, @p1...</summary>
    Public Function Query(catalog As String, sql As String, ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, String.Format("data source=127.0.0.1,{0};initial catalog={1};user id={2};password={3};", Me.Sql.Port, catalog, DbUser, DbPassword))
            ' Values bind in order, so the first value is @p0, the second @p1 and so on.
            For i = 0 To values.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
            Next
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>Issues a guide of 12.5 t of plastic packaging from Norte's factory to Sul's sorting centre.</summary>
    Public Shared Function Issue(w As ComWrapEgar, issuer As String, Optional sender As String = Norte, Optional senderApa As String = "APA00000001",
                                 Optional recipient As String = Sul, Optional recipientApa As String = "APA00000010", Optional carrier As String = Centro,
                                 Optional numeroOnu As String = Nothing) As CWEmitirGuiaOutput
        Dim p As New CWEmitirGuiaInput
        p.NifInterveniente = issuer
        ' The issuer is "P" when it is the sender itself and "T" otherwise, which is how a guide
        ' issued on the sender's behalf ends up pending authorization.
        p.TipoInterveniente = If(issuer = sender, "P", "T")
        With p.Guia
            .Remetente.Nif = sender
            .Remetente.TipoRemetente = "PRODUTOR"
            .Remetente.CodigoApaEstabelecimento = senderApa
            .Destinatario.Nif = recipient
            .Destinatario.CodigoApa = recipientApa
            .Transportadores.Nif = carrier
            .Transportadores.Matricula = "12-AB-34"
            .Transportadores.DataHoraInicioTransporte = "2026-12-16T08:30:00"
            .ResiduoTransportado.Designacao = "Filme plástico d'embalagem"
            .ResiduoTransportado.CodigoResiduoLer = "150102"
            .ResiduoTransportado.CodigoOperacao = "R3"
            .ResiduoTransportado.Quantidade = 12.5
            .TipoProdutor = "PRODUTOR"
            .TransporteMateriasPerigosas.NumeroOnu = numeroOnu
            ' A packing group is sent only with a UN number, so ordinary guides carry no
            ' dangerous-goods group.
            .TransporteMateriasPerigosas.GrupoEmbalagem = If(numeroOnu Is Nothing, Nothing, "II")
            .TransporteMateriasPerigosas.Volumes = "4"
        End With
        ' Asserting success here lets tests use the returned guide directly.
        Dim r = w.EmitirGuia(p)
        Assert.True(r.ResTipo = CWResult.EnumResultType.success, r.ResMensagem)
        Return r
    End Function

    ''' <summary>
    ''' A guide is addressed by its number together with its CodigoGuia, which the input carries as
    ''' the verification code.
    ''' </summary>
    Public Shared Function Id(g As CWGuia) As CWIdentificadorGuia
        Return New CWIdentificadorGuia With {.NumeroGuia = g.NumeroGuia, .CodigoVerificacao = g.CodigoGuia}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Stop()
        Sql.Stop()
        Directory.Delete(Folder, True)
    End Sub

End Class
