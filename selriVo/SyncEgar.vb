' Keeps a local SQL Server copy of guias read through an Egar client, along with their PDFs.
' Configuracao must run first: it stores the connection and file settings that every database
' helper reads through DbSysBuildConnectionString, and it creates any of the three
' velvovo_EgarSync tables that are missing. Sincronizar pages through ConsultaGuias for each
' interveniente code and moves the single-row control table forward to the newest DataEstado seen.
' SincronizarGuia stores one guia, copies its previous state into the history table, and downloads
' its PDF into the configured folder. Each helper opens its own connection; the Result-returning
' helpers report failures in the Result, while the DataTable and Boolean readers let exceptions
' escape.
Imports System.Data.SqlClient
Imports System.IO
Imports lanvoTix
Imports lanvoTix.Result
Imports System.Net

Public Class SyncEgar

    ''' <summary>
    ''' Read one character at a time by SincronizarGuias, so each character is a separate
    ''' interveniente code queried in order; this value gives three passes.
    ''' </summary>
    Private Const MileriaTipoInterveniente = "PTD"
    ''' <summary>
    ''' Default NIF sent as NifInterveniente; Configuracao replaces it with the caller's value.
    ''' </summary>
    Private MileriaNif As String = "500000000"

    ''' <summary>
    ''' Composite-format template: {0} server, {1} database, {2} user, {3} password, filled by
    ''' DbSysBuildConnectionString from the four mBD fields.
    ''' </summary>
    Private mConnstr As String = "data source={0};initial catalog={1};persist security info=True;user id={2};password={3};"
    Private mBDBaseDados As String
    Private mBDUser As String
    Private mBDPassword As String
    Private mBDServer As String

    ''' <summary>
    ''' True only while Sincronizar is running; EmSincronizacao exposes it so callers can tell a
    ''' sync is in progress.
    ''' </summary>
    Private mEmSincronizacao As Boolean

    ''' <summary>
    ''' Default target folder for downloaded PDFs; Configuracao overwrites it with a path that
    ''' always ends in a backslash.
    ''' </summary>
    Private mFolderPdfs As String = "H:\DEV\VELVOVO\DOTNET-PROJECTOS\Aplicações\Mileria\E-Gar Connector 2017.01\E-Gar PDFS\"
    ''' <summary>
    ''' The default has no surrounding underscores; Configuracao normalizes the value to the form
    ''' "_x_" before any PDF name is built.
    ''' </summary>
    Private mSeriePdfs As String = "0"


    Public Function EmSincronizacao() As Boolean
        EmSincronizacao = mEmSincronizacao
    End Function
    ''' <summary>
    ''' Must be called before any other public member, because the connection string is built from
    ''' the fields set here; its result is the result of the table check and creation.
    ''' </summary>
    Public Function Configuracao(ByVal BDServer As String, ByVal BDBaseDados As String, ByVal BDUser As String, ByVal BDPassword As String, Nif As String, folderspfds As String, seriepdfs As String) As Result
        Configuracao = New Result
        Me.mBDBaseDados = BDBaseDados
        Me.mBDUser = BDUser
        Me.mBDPassword = BDPassword
        Me.mBDServer = BDServer
        Me.MileriaNif = Nif


        ' Adds the trailing backslash that SincronizarGuiaEmPDF relies on when it concatenates the
        ' file name. An empty argument becomes "\" because Right("", 1) is "".
        Me.mFolderPdfs = IIf(Right(folderspfds, 1) = "\", folderspfds, folderspfds & "\")
        ' These two steps wrap the series in underscores: "7" becomes "7_" and then "_7_"; "_7"
        ' becomes "_7_"; an empty string becomes "_" and stays "_".
        Me.mSeriePdfs = IIf(Right(seriepdfs, 1) = "_", seriepdfs, seriepdfs & "_")
        Me.mSeriePdfs = IIf(Left(Me.mSeriePdfs, 1) = "_", Me.mSeriePdfs, "_" & Me.mSeriePdfs)

        Configuracao = Me.CriarTabelasHistorico
        Me.mEmSincronizacao = False
    End Function
    ''' <summary>
    ''' Sets the busy flag for the whole run and clears it afterwards; SincronizarGuias catches its
    ''' own exceptions, so the flag is reset even when the web call fails.
    ''' </summary>
    Public Function Sincronizar(ByVal eg As Egar) As Result
        Sincronizar = New Result

        Me.mEmSincronizacao = True

        ' SincronizarGuias runs only when the freshly created Result reports success; its outcome
        ' becomes the return value.
        If Sincronizar.ResTipo = EnumResultType.success Then Sincronizar = SincronizarGuias(eg)
        Me.mEmSincronizacao = False
    End Function
    ''' <summary>
    ''' Upserts one guia. An existing row is updated and its old DataEstado and XmlResponse go to
    ''' history; a new guia is inserted. After either path succeeds, the PDF is downloaded and PdfOk
    ''' is set.
    ''' </summary>
    Public Function SincronizarGuia(ByVal NumeroGuia As String, ByVal url As String, NifProdutor As String, ByVal ano As String, ByVal Estado As String, ByVal DataEstado As String, ByVal PendenteAutorizacao As Integer, ByVal XmlResponse As String) As Result
        SincronizarGuia = New Result
        Dim r As Result = New Result

        Dim DatadestadoVelho As String = String.Empty
        Dim XmlResponsevelho As String = String.Empty
        Dim Xmlresponsenew As String = String.Empty
        ' Each single quote is stored as "$$$" ("a'b" becomes "a$$$b"), so readers of XmlResponse
        ' get that marker back instead of the quote.
        Xmlresponsenew = XmlResponse.Replace("'", "$$$")
        ' This call has no Try around it and the helper rethrows, so a database error here escapes
        ' SincronizarGuia as an exception rather than as a Result.
        Dim dta As DataTable = DbTableGuiasByNumberGet(NumeroGuia)
        If dta.Rows.Count > 0 Then

            Dim drw As DataRow = dta.Rows(0)
            ' The old values are read before the update overwrites them, so history receives the
            ' state being replaced, not the incoming one.
            DatadestadoVelho = drw("DataEstado").ToString
            XmlResponsevelho = drw("XmlResponse").ToString

            SincronizarGuia = Me.DbTableGuiasUpdate(NumeroGuia, Estado, DataEstado, PendenteAutorizacao, Xmlresponsenew)
            If SincronizarGuia.ResTipo = EnumResultType.success Then
                ' History runs only after a successful update. Its primary key (NumeroGuia,
                ' DataEstado) means resending an unchanged DataEstado hits a duplicate key, which
                ' the helper ignores.
                SincronizarGuia = Me.DbTableGuiasHistInsert(NumeroGuia, DatadestadoVelho, XmlResponsevelho)
            End If
        Else
            ' A first-seen guia gets no history row, because there is no earlier state to keep.
            SincronizarGuia = Me.DbTableGuiasInsert(NumeroGuia, Estado, DataEstado, PendenteAutorizacao, Xmlresponsenew)
        End If

        If SincronizarGuia.ResTipo = EnumResultType.success Then
            ' The download runs only when the row was stored. Its outcome and the PdfOk update are
            ' kept in r and not returned, so a failed download leaves PdfOk at 0 while the method
            ' still reports the database result.
            r = Me.SincronizarGuiaEmPDF(url, NifProdutor, NumeroGuia, ano)
            If r.ResTipo = EnumResultType.success Then
                ' -1 marks the PDF as present; insert and update both set 0, so PdfOk shows
                ' whether the latest state has its file.
                r = Me.DbTableGuiasPdfUpdate(NumeroGuia, -1)
            End If
        End If
    End Function
    ''' <summary>
    ''' Passes filters straight to DbTableGuiasGet: an empty Estado or DataEstado, or
    ''' PendenteAutorizacao -2, disables that filter. Database errors reach the caller as
    ''' exceptions.
    ''' </summary>
    Public Function GuiasSincronizadas(ByVal Estado As String, ByVal DataEstado As String, ByVal PendenteAutorizacao As Integer) As DataTable
        GuiasSincronizadas = New DataTable
        Try
            GuiasSincronizadas = DbTableGuiasGet(Estado, DataEstado, PendenteAutorizacao)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Walks every result page for each interveniente code and records the greatest DataEstado seen
    ''' in the control table, so the next run queries from that point.
    ''' </summary>
    Private Function SincronizarGuias(ByVal eg As Egar) As Result
        SincronizarGuias = New Result
        Dim Res As Result
        Dim DataControlo As String
        Dim DataGuia As String
        Dim TabTmp As DataTable
        Dim Dr As DataRow

        Try
            DataControlo = String.Empty
            DataGuia = String.Empty

            'Obter data da ultima leitura
            TabTmp = Me.DbTableControloGet
            If TabTmp.Rows.Count > 0 Then
                Dr = TabTmp.Rows(0)
                ' ToString already turns a DBNull into an empty string, so NotNull only matters if
                ' the value is Nothing.
                DataControlo = Me.NotNull(Of String)(Dr("DataControlo").ToString, "")
            End If

            Dim Input = New ConsultaGuiasInput
            Input.NifInterveniente = Me.MileriaNif
            Input.DataEstado = DataControlo
            Input.PaginaPesquisar = 1

            'Por cada tipo de interveniente
            For i As Integer = 1 To MileriaTipoInterveniente.Length
                ' For i = 1..Length, Substring(i - 1, 1) takes the i-th character, so the three
                ' passes query with the first, second and third characters in turn.
                Input.Interveniente = MileriaTipoInterveniente.Substring(i - 1, 1)
                ' Paging restarts at 1 for each interveniente code, since the page counter is
                ' shared on the same Input object.
                Input.PaginaPesquisar = 1

                Dim TodasLidas As Boolean = False
                Do While (Not TodasLidas)
                    Dim Output As ConsultaGuiasOutput = eg.ConsultaGuias(Input)
                    If Output.ResTipo = EnumResultType.success Then
                        For Each Guia In Output.Guias
                            ' This is a plain string comparison, not a date comparison. Any
                            ' non-empty DataEstado beats the initial empty DataGuia, and after
                            ' that the lexically greater string is kept, across all pages and all
                            ' interveniente codes.
                            DataGuia = IIf(DataGuia > Guia.DataEstado, DataGuia, Guia.DataEstado)
                        Next

                        ' Nothing inside the success branch changes SincronizarGuias, so this
                        ' check does not stop paging by itself; the page count decides.
                        If SincronizarGuias.ResTipo = EnumResultType.success Then
                            Input.PaginaPesquisar += 1
                            ' With NumeroTotalPaginas 3, pages 1, 2 and 3 are requested, and the
                            ' loop ends once the reply reports NumeroPagina 3.
                            TodasLidas = (Output.NumeroPagina >= Output.NumeroTotalPaginas)
                        End If
                    Else
                        TodasLidas = True
                        ' On a failed call, the web result's type, message and error code are
                        ' copied into the method result, and paging for this code stops.
                        SincronizarGuias.ResTipo = Output.ResTipo
                        SincronizarGuias.ResMensagem = Output.ResMensagem
                        SincronizarGuias.ResErro = Output.ResErro
                    End If
                Loop
                If SincronizarGuias.ResTipo <> EnumResultType.success Then
                    ' The first failing code ends the outer loop, so later interveniente codes are
                    ' not queried on this run.
                    Exit For
                End If
            Next

            ' Keeps the control date from moving backwards: if nothing newer was read (DataGuia
            ' still "" or smaller than DataControlo), the stored value is written back unchanged.
            DataGuia = IIf(DataGuia > DataControlo, DataGuia, DataControlo)
            ' This runs after an Exit For as well, so dates from pages read before an error are
            ' still saved. Res is not merged into the returned result.
            Res = Me.DbTableControloUpdate(DataGuia)

        Catch ex As Exception
            SincronizarGuias.ResTipo = EnumResultType.Error
            SincronizarGuias.ResMensagem = "SincronizarGuias :: " + ex.Message
            SincronizarGuias.ResErro = ex.HResult
        End Try
    End Function
    ''' <summary>
    ''' Builds the file name as folder, producer NIF, "_GAR_", guia number, series, year and ".Pdf";
    ''' with series "_0_", NIF N, guia G and year A, it is N_GAR_G_0_A.Pdf. Any download or file
    ''' error comes back as an Error result.
    ''' </summary>
    Private Function SincronizarGuiaEmPDF(ByVal url As String, nifprodutor As String, ByVal NumeroGuia As String, ByVal ano As String) As Result
        SincronizarGuiaEmPDF = New Result
        Dim pdfname As String = String.Empty
        Try

            pdfname = Me.mFolderPdfs & nifprodutor & "_GAR_" & NumeroGuia & Me.mSeriePdfs & ano & ".Pdf"

            Using client As WebClient = New WebClient
                client.DownloadFile(url, pdfname)
            End Using

        Catch ex As Exception
            SincronizarGuiaEmPDF.ResTipo = EnumResultType.Error
            SincronizarGuiaEmPDF.ResMensagem = "DownLoadGuiaEmPDF :: " + ex.Message
            SincronizarGuiaEmPDF.ResErro = ex.HResult
        End Try
    End Function


    ''' <summary>
    ''' Each table is checked on its own, so a run that failed part-way creates only the tables
    ''' still missing next time. A failed creation stops the later steps.
    ''' </summary>
    Private Function CriarTabelasHistorico() As Result
        CriarTabelasHistorico = New Result

        Try
            If Not Me.DbTableExists("velvovo_EgarSyncControlo") Then CriarTabelasHistorico = DbTableControloCreate()
            If CriarTabelasHistorico.ResTipo = EnumResultType.success Then
                If Not Me.DbTableExists("velvovo_EgarSyncGuias") Then CriarTabelasHistorico = DbTableGuiasCreate()
            End If
            If CriarTabelasHistorico.ResTipo = EnumResultType.success Then
                If Not Me.DbTableExists("velvovo_EgarSyncGuiasHist") Then CriarTabelasHistorico = DbTableGuiasHistCreate()
            End If

        Catch ex As Exception
            CriarTabelasHistorico.ResTipo = EnumResultType.Error
            CriarTabelasHistorico.ResMensagem = "CriarTabelasHistorico :: " + ex.Message
            CriarTabelasHistorico.ResErro = ex.HResult
        End Try
    End Function

    ''' <summary>
    ''' Reads the single control row with Id 1. There is no Try, so connection or query errors reach
    ''' the caller; a missing row gives an empty table.
    ''' </summary>
    Private Function DbTableControloGet() As DataTable
        DbTableControloGet = New DataTable()

        Dim sql As String = String.Empty
        Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
            sql = "SELECT [Id], [DataControlo] FROM [velvovo_EgarSyncControlo]" &
                   " WHERE (Id=1) "
            cn.Open()
            Using da As SqlDataAdapter = New SqlDataAdapter(sql, cn)
                da.Fill(DbTableControloGet)
            End Using
            cn.Close()
        End Using
    End Function
    ''' <summary>
    ''' Rewrites the only control row. If row 1 is absent, the UPDATE changes nothing and still
    ''' reports success.
    ''' </summary>
    Private Function DbTableControloUpdate(ByVal NovaData As String) As Result
        DbTableControloUpdate = New Result
        Dim sql As String = String.Empty

        Try
            sql += "UPDATE   [velvovo_EgarSyncControlo]  " + vbCrLf
            sql += "SET      [DataControlo] = @DataControlo  " + vbCrLf
            sql += "WHERE    [Id] = 1" + vbCrLf

            Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
                cn.Open()
                Using cmd = New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@DataControlo", If(NovaData, String.Empty))
                    cmd.ExecuteScalar()
                End Using
                cn.Close()
            End Using

        Catch ex As Exception
            DbTableControloUpdate.ResTipo = EnumResultType.Error
            DbTableControloUpdate.ResMensagem = "DbTableControloUpdate :: " + ex.Message
            DbTableControloUpdate.ResErro = ex.HResult
        End Try
    End Function
    Private Function DbTableControloCreate() As Result
        DbTableControloCreate = New Result
        Dim sql As String = String.Empty

        Try
            sql += "CREATE TABLE [dbo].[velvovo_EgarSyncControlo](     " + vbCrLf
            sql += "	[Id] [int] Not NULL,     " + vbCrLf
            ' nvarchar(24) limits the stored control date; a longer DataEstado makes
            ' DbTableControloUpdate fail with an Error result.
            sql += "	[DataControlo] [nvarchar](24) Not NULL,  " + vbCrLf
            sql += " CONSTRAINT [PK_velvovo_EgarSyncControlo] PRIMARY KEY CLUSTERED    " + vbCrLf
            sql += "(  " + vbCrLf
            sql += "	[Id] ASC     " + vbCrLf
            sql += ")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]  " + vbCrLf
            sql += ") ON [PRIMARY]     " + vbCrLf
            sql += ";" + vbCrLf
            ' Seeds the Id 1 row, with an empty date, that DbTableControloGet and
            ' DbTableControloUpdate both address; it is created in the same batch as the table.
            sql += "INSERT INTO [velvovo_EgarSyncControlo] ([Id],[DataControlo]) VALUES (1,'') " + vbCrLf

            Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
                cn.Open()
                Using cmd = New SqlCommand(sql, cn)
                    cmd.ExecuteScalar()
                End Using
                cn.Close()
            End Using

        Catch ex As Exception
            DbTableControloCreate.ResTipo = EnumResultType.Error
            DbTableControloCreate.ResMensagem = "DbTableControloCreate :: " + ex.Message
            DbTableControloCreate.ResErro = ex.HResult
        End Try
    End Function

    ''' <summary>
    ''' Returns zero or one row, because NumeroGuia is the primary key of the table.
    ''' </summary>
    Private Function DbTableGuiasByNumberGet(ByVal NumeroGuia As String) As DataTable
        DbTableGuiasByNumberGet = New DataTable()

        Try
            Dim sql As String = "SELECT [NumeroGuia],[Estado],[DataEstado],[PdfOk],[PendenteAutorizacao],[XmlResponse] FROM [velvovo_EgarSyncGuias] WHERE NumeroGuia=@NumeroGuia "
            Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
                cn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter(sql, cn)
                    da.SelectCommand.Parameters.AddWithValue("@NumeroGuia", If(NumeroGuia, String.Empty))
                    da.Fill(DbTableGuiasByNumberGet)
                End Using
                cn.Close()
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Reader behind GuiasSincronizadas. Exceptions are rethrown instead of being wrapped in a
    ''' Result.
    ''' </summary>
    Private Function DbTableGuiasGet(ByVal Estado As String, ByVal DataEstado As String, ByVal PendenteAutorizacao As Integer) As DataTable
        DbTableGuiasGet = New DataTable()
        Dim sql As String = String.Empty

        Try
            sql += "SELECT	 [NumeroGuia]           " + vbCrLf
            sql += "		    ,[Estado]               " + vbCrLf
            sql += "		    ,[DataEstado]           " + vbCrLf
            sql += "		    ,[PdfOk]                " + vbCrLf
            sql += "		    ,[PendenteAutorizacao]  " + vbCrLf
            sql += "		    ,[XmlResponse]          " + vbCrLf
            sql += "FROM	    [velvovo_EgarSyncGuias]     " + vbCrLf
            ' Each condition is skipped by its sentinel: Estado "", DataEstado "" or
            ' PendenteAutorizacao -2. Calling with ("", "", -2) returns every row, and DataEstado
            ' >= is compared as text by the column collation.
            sql += "WHERE    ((@Estado='') OR  ([Estado]=@Estado )) AND   " + vbCrLf
            sql += "		    ((@DataEstado='') OR  ([DataEstado]>=@DataEstado )) AND   " + vbCrLf
            sql += "		    ((@PendenteAutorizacao=-2) OR  ([PendenteAutorizacao]=@PendenteAutorizacao))   " + vbCrLf

            Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
                cn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter(sql, cn)
                    da.SelectCommand.Parameters.AddWithValue("@Estado", If(Estado, String.Empty))
                    da.SelectCommand.Parameters.AddWithValue("@DataEstado", If(DataEstado, String.Empty))
                    da.SelectCommand.Parameters.AddWithValue("@PendenteAutorizacao", PendenteAutorizacao)
                    da.Fill(DbTableGuiasGet)
                End Using
                cn.Close()
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Logs every argument, including the full XML, before inserting. A repeated NumeroGuia
    ''' violates the primary key and comes back as an Error result, which is why SincronizarGuia
    ''' looks the guia up first.
    ''' </summary>
    Private Function DbTableGuiasInsert(ByVal NumeroGuia As String, ByVal Estado As String, ByVal DataEstado As String, ByVal PendenteAutorizacao As Integer, ByVal XmlResponse As String) As Result
        DbTableGuiasInsert = New Result
        Dim sql As String = String.Empty

        Try
            Log("", "DbTableGuiasInsert NumeroGuia <" + NumeroGuia + ">")
            Log("", "DbTableGuiasInsert Estado <" + Estado + ">")
            Log("", "DbTableGuiasInsert DataEstado <" + DataEstado + ">")
            Log("", "DbTableGuiasInsert PendenteAutorizacao <" + PendenteAutorizacao.ToString + ">")
            Log("", "DbTableGuiasInsert XmlResponse <" + XmlResponse + ">")

            sql += "INSERT INTO  [velvovo_EgarSyncGuias]  " + vbCrLf
            sql += "         ([NumeroGuia]  " + vbCrLf
            sql += "         ,[Estado]  " + vbCrLf
            sql += "         ,[DataEstado]  " + vbCrLf
            sql += "		    ,[PdfOk]                " + vbCrLf
            sql += "         ,[PendenteAutorizacao]  " + vbCrLf
            sql += "         ,[XmlResponse])  " + vbCrLf
            sql += "VALUES  " + vbCrLf
            sql += "         (@NumeroGuia   " + vbCrLf
            sql += "         ,@Estado " + vbCrLf
            sql += "         ,@DataEstado " + vbCrLf
            ' New rows start with PdfOk 0 until SincronizarGuiaEmPDF succeeds and
            ' DbTableGuiasPdfUpdate sets -1.
            sql += "         ,0" + vbCrLf
            sql += "         ,@PendenteAutorizacao  " + vbCrLf
            sql += "         ,@XmlResponse )" + vbCrLf

            Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
                cn.Open()
                Using cmd = New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@NumeroGuia", If(NumeroGuia, String.Empty))
                    cmd.Parameters.AddWithValue("@Estado", If(Estado, String.Empty))
                    cmd.Parameters.AddWithValue("@DataEstado", If(DataEstado, String.Empty))
                    cmd.Parameters.AddWithValue("@PendenteAutorizacao", PendenteAutorizacao)
                    cmd.Parameters.AddWithValue("@XmlResponse", If(XmlResponse, String.Empty))
                    cmd.ExecuteScalar()
                End Using
                cn.Close()
            End Using

        Catch ex As Exception
            DbTableGuiasInsert.ResTipo = EnumResultType.Error
            DbTableGuiasInsert.ResMensagem = "DbTableGuiasInsert :: " + ex.Message
            DbTableGuiasInsert.ResErro = ex.HResult
            Log("", "DbTableGuiasInsert Erro <" + DbTableGuiasInsert.ResMensagem + ">")
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the current state of one guia. A NumeroGuia with no row updates nothing and still
    ''' reports success.
    ''' </summary>
    Private Function DbTableGuiasUpdate(ByVal NumeroGuia As String, ByVal Estado As String, ByVal DataEstado As String, ByVal PendenteAutorizacao As Integer, ByVal XmlResponse As String) As Result
        DbTableGuiasUpdate = New Result
        Dim sql As String = String.Empty

        Try
            Log("", "DbTableGuiasUpdate NumeroGuia <" + NumeroGuia + ">")
            Log("", "DbTableGuiasUpdate Estado <" + Estado + ">")
            Log("", "DbTableGuiasUpdate DataEstado <" + DataEstado + ">")
            Log("", "DbTableGuiasUpdate PendenteAutorizacao <" + PendenteAutorizacao.ToString + ">")
            Log("", "DbTableGuiasUpdate XmlResponse <" + XmlResponse + ">")

            sql += "UPDATE   [velvovo_EgarSyncGuias]  " + vbCrLf
            sql += "SET      [Estado] = @Estado  " + vbCrLf
            sql += "        ,[DataEstado] =@DataEstado " + vbCrLf
            ' Resetting PdfOk means a changed guia counts as lacking its PDF until the new
            ' download succeeds.
            sql += "        ,[PdfOk] = 0 " + vbCrLf
            sql += "        ,[PendenteAutorizacao] = @PendenteAutorizacao  " + vbCrLf
            sql += "        ,[XmlResponse] = @XmlResponse " + vbCrLf
            sql += "WHERE NumeroGuia =@NumeroGuia  " + vbCrLf

            Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
                cn.Open()
                Using cmd = New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@Estado", If(Estado, String.Empty))
                    cmd.Parameters.AddWithValue("@DataEstado", If(DataEstado, String.Empty))
                    cmd.Parameters.AddWithValue("@PendenteAutorizacao", PendenteAutorizacao)
                    cmd.Parameters.AddWithValue("@XmlResponse", If(XmlResponse, String.Empty))
                    cmd.Parameters.AddWithValue("@NumeroGuia", If(NumeroGuia, String.Empty))
                    cmd.ExecuteScalar()
                End Using
                cn.Close()
            End Using

        Catch ex As Exception
            DbTableGuiasUpdate.ResTipo = EnumResultType.Error
            DbTableGuiasUpdate.ResMensagem = "DbTableGuiasUpdate :: " + ex.Message
            DbTableGuiasUpdate.ResErro = ex.HResult
            Log("", "DbTableGuiasUpdate Erro <" + DbTableGuiasUpdate.ResMensagem + ">")
        End Try
    End Function
    ''' <summary>
    ''' Sets only the PdfOk flag for one guia; its errors are tagged with the DbTableGuiasUpdate
    ''' prefix.
    ''' </summary>
    Private Function DbTableGuiasPdfUpdate(ByVal NumeroGuia As String, ByVal pdfok As Integer) As Result
        DbTableGuiasPdfUpdate = New Result
        Dim sql As String = String.Empty

        Try
            sql += "UPDATE   [velvovo_EgarSyncGuias]  " + vbCrLf
            sql += "SET      [PdfOk] = @PdfOk" + vbCrLf
            sql += "WHERE NumeroGuia =@NumeroGuia  " + vbCrLf

            Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
                cn.Open()
                Using cmd = New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@PdfOk", pdfok)
                    cmd.Parameters.AddWithValue("@NumeroGuia", If(NumeroGuia, String.Empty))
                    cmd.ExecuteScalar()
                End Using
                cn.Close()
            End Using

        Catch ex As Exception
            DbTableGuiasPdfUpdate.ResTipo = EnumResultType.Error
            DbTableGuiasPdfUpdate.ResMensagem = "DbTableGuiasUpdate :: " + ex.Message
            DbTableGuiasPdfUpdate.ResErro = ex.HResult
        End Try
    End Function
    Private Function DbTableGuiasCreate() As Result
        DbTableGuiasCreate = New Result
        Dim sql As String = String.Empty

        Try
            sql += "CREATE TABLE [dbo].[velvovo_EgarSyncGuias](   " + vbCrLf
            sql += "	[NumeroGuia] [nvarchar](100) Not NULL,  " + vbCrLf
            ' Estado holds at most two characters and DataEstado 24; longer values make the insert
            ' or update fail with a truncation error, returned as an Error result.
            sql += "	[Estado] [nvarchar](2) Not NULL,    " + vbCrLf
            sql += "	[DataEstado] [nvarchar](24) Not NULL,   " + vbCrLf
            sql += "	[PdfOk] int Not NULL,   " + vbCrLf
            sql += "	[PendenteAutorizacao] [int] Not NULL,   " + vbCrLf
            sql += "	[XmlResponse] [nvarchar](max) Not NULL, " + vbCrLf
            sql += " CONSTRAINT [PK_velvovo_EgarSyncGuias] PRIMARY KEY CLUSTERED  " + vbCrLf
            sql += "( " + vbCrLf
            sql += "	[NumeroGuia] ASC    " + vbCrLf
            sql += ")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] " + vbCrLf
            sql += ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] " + vbCrLf

            Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
                cn.Open()
                Using cmd = New SqlCommand(sql, cn)
                    cmd.ExecuteScalar()
                End Using
                cn.Close()
            End Using

        Catch ex As Exception
            DbTableGuiasCreate.ResTipo = EnumResultType.Error
            DbTableGuiasCreate.ResMensagem = "DbTableGuiasCreate :: " + ex.Message
            DbTableGuiasCreate.ResErro = ex.HResult
        End Try
    End Function

    ''' <summary>
    ''' Declared with no return type, so it returns Object that holds a Result; the ResTipo check in
    ''' SincronizarGuia binds late.
    ''' </summary>
    Private Function DbTableGuiasHistInsert(ByVal NumeroGuia As String, ByVal DataEstado As String, ByVal XmlResponse As String)
        DbTableGuiasHistInsert = New Result
        Dim sql As String = String.Empty

        Try
            Log("", "DbTableGuiasHistInsert NumeroGuia <" + NumeroGuia + ">")
            Log("", "DbTableGuiasHistInsert DataEstado <" + DataEstado + ">")
            Log("", "DbTableGuiasHistInsert XmlResponse <" + XmlResponse + ">")

            sql += "INSERT INTO [velvovo_EgarSyncGuiasHist]    " + vbCrLf
            sql += "      ([NumeroGuia]     " + vbCrLf
            sql += "      ,[DataEstado]     " + vbCrLf
            sql += "      ,[XmlResponse])   " + vbCrLf
            sql += "VALUES  " + vbCrLf
            sql += "      (@NumeroGuia " + vbCrLf
            sql += "      ,@DataEstado " + vbCrLf
            sql += "      ,@XmlResponse )" + vbCrLf

            Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
                cn.Open()
                Using cmd = New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@NumeroGuia", If(NumeroGuia, String.Empty))
                    cmd.Parameters.AddWithValue("@DataEstado", If(DataEstado, String.Empty))
                    cmd.Parameters.AddWithValue("@XmlResponse", If(XmlResponse, String.Empty))
                    cmd.ExecuteScalar()
                End Using
                cn.Close()
            End Using

        Catch ex As Exception
            ' A duplicate key (this old DataEstado is already in history) is dropped and the method
            ' still returns success, so the caller goes on to the PDF download.
            If TypeOf ex Is SqlException AndAlso CType(ex, SqlException).Number = 2627 Then

            Else
                DbTableGuiasHistInsert.ResTipo = EnumResultType.Error
                DbTableGuiasHistInsert.ResMensagem = "DbTableGuiasHistInsert :: " + ex.Message
                DbTableGuiasHistInsert.ResErro = ex.HResult
                Log("", "DbTableGuiasHistInsert Erro <" + DbTableGuiasHistInsert.ResMensagem + ">")
            End If
        End Try
    End Function
    Private Function DbTableGuiasHistCreate() As Result
        DbTableGuiasHistCreate = New Result
        Dim sql As String = String.Empty

        Try
            sql += "CREATE TABLE [dbo].[velvovo_EgarSyncGuiasHist](   " + vbCrLf
            sql += "	[NumeroGuia] [nvarchar](100) Not NULL,  " + vbCrLf
            sql += "	[DataEstado] [nvarchar](24) Not NULL,   " + vbCrLf
            sql += "	[XmlResponse] [nvarchar](max) Not NULL, " + vbCrLf
            sql += " CONSTRAINT [PK_velvovo_EgarSyncGuiasHist] PRIMARY KEY CLUSTERED  " + vbCrLf
            sql += "( " + vbCrLf
            ' The composite key lets a guia keep one history row per distinct DataEstado;
            ' SqlException 2627 below is the duplicate-key error of this key.
            sql += "	[NumeroGuia] ASC,   " + vbCrLf
            sql += "    [DataEstado] ASC  " + vbCrLf
            sql += ")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] " + vbCrLf
            sql += ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] " + vbCrLf

            Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
                cn.Open()
                Using cmd = New SqlCommand(sql, cn)
                    cmd.ExecuteScalar()
                End Using
                cn.Close()
            End Using

        Catch ex As Exception
            DbTableGuiasHistCreate.ResTipo = EnumResultType.Error
            DbTableGuiasHistCreate.ResMensagem = "DbTableGuiasHistCreate :: " + ex.Message
            DbTableGuiasHistCreate.ResErro = ex.HResult
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a user table with this name exists in the dbo schema. Query errors are
    ''' rethrown, which Configuracao catches through CriarTabelasHistorico.
    ''' </summary>
    Private Function DbTableExists(ByVal sName As String) As Boolean
        DbTableExists = False

        Dim Dta As DataTable = New DataTable
        Try
            ' The bracketed name is assembled in SQL from the parameter, so OBJECT_ID resolves
            ' only dbo tables; type 'U' limits the match to user tables.
            Dim sSql As String = "SELECT * FROM sys.objects " +
                "WHERE object_id = OBJECT_ID(N'[dbo].[' + @sName + N']') AND type in (N'U') "
            Using cn As SqlConnection = New SqlConnection(Me.DbSysBuildConnectionString)
                cn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter(sSql, cn)
                    da.SelectCommand.Parameters.AddWithValue("@sName", If(sName, String.Empty))
                    da.Fill(Dta)
                End Using
                cn.Close()
            End Using

            DbTableExists = (Dta.Rows.Count > 0)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns DefaultValue when the value is Nothing or DBNull, and otherwise returns the value
    ''' unchanged.
    ''' </summary>
    Private Function NotNull(Of T)(ByVal Value As T, ByVal DefaultValue As T) As T
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Return DefaultValue
        Else
            Return Value
        End If
    End Function
    Private Function DbSysBuildConnectionString() As String
        ' Built again on every call, so it always reflects the last Configuracao; before that call
        ' the four fields are Nothing and fill the template with empty text.
        DbSysBuildConnectionString = String.Format(mConnstr, Me.mBDServer, Me.mBDBaseDados, Me.mBDUser, Me.mBDPassword)

    End Function
    ''' <summary>
    ''' Appends to a fixed file with the date and the time as separate fields. A file that cannot
    ''' be written is skipped, so the log never turns a save into an error.
    ''' </summary>
    Private Sub Log(ByVal sFile As String, ByVal sTxt As String)

        Dim path As String = "C:\ISIDEBUG.TXT"

        Try
            Using sw As StreamWriter = File.AppendText(path)
                sw.WriteLine("{0} {1} :{2}", DateTime.Now.ToString("dd-MM-yyyy"), DateTime.Now.ToString("HH:mm:ss"), sTxt)
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try

    End Sub

End Class
