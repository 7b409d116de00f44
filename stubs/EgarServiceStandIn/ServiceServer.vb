' ServiceServer.vb: the HTTP side of a small stand-in that plays the waste-transport guide web
' service for this project's tests and example (not the real service). It listens on 127.0.0.1
' only, takes SOAP posts at the real URL's path and serves each guide's PDF.

Public Class ServiceServer
    Private Const Caminho As String = "/services/egar/GuiaAcompanhamentoWs/v2"
    Private Const CaminhoPdf As String = "/services/egar/pdf/"
    Private ReadOnly servico As Servico
    Private ReadOnly portaPedida As Integer
    Private porta As Integer
    Private escuta As HttpListener
    Private ativo As Boolean

    ''' <summary>port 0 picks a free loopback port; an empty dataFile means dados.xml beside this assembly.</summary>
    Public Sub New(port As Integer, dataFile As String)
        If String.IsNullOrEmpty(dataFile) Then
            dataFile = Path.Combine(Path.GetDirectoryName(GetType(ServiceServer).Assembly.Location), "dados.xml")
        End If
        servico = New Servico(dataFile, Me)
        portaPedida = port
        porta = If(port = 0, PortaLivre(), port)
    End Sub

    ''' <summary>What EGAR_URL must be set to.</summary>
    Public ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & porta & Caminho
        End Get
    End Property

    Friend Function UrlPdf(numeroGuia As String) As String
        Return "http://127.0.0.1:" & porta & CaminhoPdf & numeroGuia
    End Function

    ''' <summary>Starts serving in the background and returns at once.</summary>
    Public Sub Start()
        ' A requested port of 0 gets up to ten tries, because the free port found by PortaLivre
        ' can be taken before Start binds it. A fixed port gets one try, and its failure leaves
        ' Start.
        For tentativa = 1 To 10
            escuta = New HttpListener()
            escuta.Prefixes.Add("http://127.0.0.1:" & porta & "/")
            Try
                escuta.Start()
                Exit For
            Catch ex As Exception When portaPedida = 0 AndAlso tentativa < 10
                escuta.Close()
                porta = PortaLivre()
            End Try
        Next
        ativo = True
        Dim t As New Thread(AddressOf Ciclo) With {.IsBackground = True, .Name = "EgarServiceStandIn"}
        t.Start()
    End Sub

    Public Sub [Stop]()
        ativo = False
        Try
            escuta.Stop()
            escuta.Close()
        Catch
        End Try
    End Sub

    Private Shared Function PortaLivre() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Private Sub Ciclo()
        While ativo
            Dim ctx As HttpListenerContext
            Try
                ctx = escuta.GetContext()
            Catch
                If Not ativo OrElse Not escuta.IsListening Then Exit While
                Continue While
            End Try
            ' Each request runs on a pool thread. Servico.Tratar and Servico.Pdf serialise them
            ' under its own lock.
            ThreadPool.QueueUserWorkItem(Sub(o) Atender(ctx))
        End While
    End Sub

    Private Sub Atender(ctx As HttpListenerContext)
        Try
            Dim p = ctx.Request.Url.AbsolutePath
            If ctx.Request.HttpMethod = "POST" AndAlso p.TrimEnd("/"c) = Caminho Then
                Dim pedido As String
                Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    pedido = r.ReadToEnd()
                End Using
                ' Every SOAP answer, success or error, is HTTP 200.
                Enviar(ctx, 200, "text/xml; charset=utf-8", servico.Tratar(pedido))
            ElseIf ctx.Request.HttpMethod = "GET" AndAlso p.StartsWith(CaminhoPdf) Then
                Dim pdf = servico.Pdf(Uri.UnescapeDataString(p.Substring(CaminhoPdf.Length)))
                If pdf Is Nothing Then
                    Enviar(ctx, 404, "text/plain; charset=utf-8", Encoding.UTF8.GetBytes("Guia não encontrada"))
                Else
                    Enviar(ctx, 200, "application/pdf", pdf)
                End If
            Else
                Enviar(ctx, 404, "text/plain; charset=utf-8", Encoding.UTF8.GetBytes("Not found (guide web service stand-in)"))
            End If
        Catch ex As Exception
            Try
                ctx.Response.Abort()
            Catch
            End Try
        End Try
    End Sub

    Private Shared Sub Enviar(ctx As HttpListenerContext, estado As Integer, tipo As String, corpo As Byte())
        ctx.Response.StatusCode = estado
        ctx.Response.ContentType = tipo
        ctx.Response.ContentLength64 = corpo.Length
        ctx.Response.OutputStream.Write(corpo, 0, corpo.Length)
        ctx.Response.OutputStream.Close()
    End Sub
End Class

''' <summary>Writes a one-page PDF with the given lines (Helvetica, WinAnsi; other characters become "?").</summary>
Friend Module Pdf
    Public Function Gerar(linhas As IEnumerable(Of String)) As Byte()
        Dim c As New StringBuilder("BT /F1 11 Tf 50 800 Td 16 TL")
        For Each l In linhas
            c.Append(" (").Append(l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbCr, " ").Replace(vbLf, " ")).Append(") Tj T*")
        Next
        c.Append(" ET")
        Dim objs = {"<</Type/Catalog/Pages 2 0 R>>",
                    "<</Type/Pages/Kids[3 0 R]/Count 1>>",
                    "<</Type/Page/Parent 2 0 R/MediaBox[0 0 595 842]/Resources<</Font<</F1 4 0 R>>>>/Contents 5 0 R>>",
                    "<</Type/Font/Subtype/Type1/BaseFont/Helvetica/Encoding/WinAnsiEncoding>>",
                    "<</Length " & c.Length & ">>" & vbLf & "stream" & vbLf & c.ToString() & vbLf & "endstream"}
        Dim s As New StringBuilder("%PDF-1.4" & vbLf & "%" & ChrW(226) & ChrW(227) & ChrW(207) & ChrW(211) & vbLf)
        Dim posicoes As New List(Of Integer)
        For i = 0 To objs.Length - 1
            posicoes.Add(s.Length)
            s.Append((i + 1).ToString() & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = s.Length
        s.Append("xref" & vbLf & "0 " & objs.Length + 1 & vbLf & "0000000000 65535 f " & vbLf)
        For Each p In posicoes
            s.Append(p.ToString("D10") & " 00000 n " & vbLf)
        Next
        s.Append("trailer" & vbLf & "<</Size " & objs.Length + 1 & "/Root 1 0 R>>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Dim b(s.Length - 1) As Byte
        For i = 0 To s.Length - 1
            Dim ch = AscW(s(i))
            b(i) = CByte(If(ch < 256, ch, 63))
        Next
        Return b
    End Function
End Module
