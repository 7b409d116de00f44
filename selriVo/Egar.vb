Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports lanvoTix

''' <summary>
''' Egar is the client for the guide web service. Each public operation builds a SOAP envelope from
''' its input, posts it with BuildRequest, and maps the reply into its own result type through a
''' matching ExtraiResults_ function. Errors come back inside the result object rather than being
''' thrown. Configuracao must run first, because the credentials and the SyncEg store it sets are
''' read by almost every path.
''' </summary>
Public Class Egar

    ''' <summary>
    ''' Set by Configuracao through Desencripta. It is sent as tokenCertificacao inside the body of
    ''' every request this class builds.
    ''' </summary>
    Private MileriaTokenCertificacao As String = String.Empty
    ''' <summary>
    ''' Configuracao replaces this default with its Nif argument. The value is the WS-Security
    ''' username in SoapEnvelop_BuildCommon and the NIF that ConsultaGuiasSync compares against
    ''' remetente, transportador or destinatario.
    ''' </summary>
    Private MileriaNif As String = "999999990"
    Private MileriaUserId As String = String.Empty
    ''' <summary>
    ''' Set by Configuracao through Desencripta. SoapEnvelop_BuildCommon places it in the header
    ''' with the PasswordText type, so the decoded text itself travels in every envelope.
    ''' </summary>
    Private MileriaPassword As String = String.Empty
    ''' <summary>
    ''' If the EGAR_URL environment variable is set, it wins over the built-in endpoint. The
    ''' variable is read once, when an instance is created, so changing it later does not affect an
    ''' existing Egar.
    ''' </summary>
    Private MileriaEgarUrl As String = If(Environment.GetEnvironmentVariable("EGAR_URL"), "https://siliamb.apambiente.pt/services/egar/GuiaAcompanhamentoWs/v2")
    ''' <summary>
    ''' Stays Nothing until Configuracao runs. Sincronizar, ConsultaGuiasSync,
    ''' SoapEnvelop_BuildConsultaGuias and every parse with bSincroniza True dereference it, so
    ''' calling any of them first raises a null reference.
    ''' </summary>
    Private SyncEg As SyncEgar

    ''' <summary>
    ''' Decodes the credentials into the fields, creates a fresh SyncEgar and passes the database
    ''' settings to it. The Result comes from SyncEgar.Configuracao alone; decoding here cannot fail
    ''' visibly except through an exception from Desencripta.
    ''' </summary>
    Public Function Configuracao(t As String, u As String, p As String, BDServer As String, BDBaseDados As String, BDUser As String, BDPassword As String, Nif As String, folderspfds As String, seriepdfs As String) As Result
        Dim res As Result
        ' t, u and p arrive in the form Encripta produces. Passing plain text would shift every
        ' character down by 13 and corrupt the credentials.
        MileriaTokenCertificacao = Desencripta(t)
        MileriaUserId = Desencripta(u)
        MileriaPassword = Desencripta(p)
        ' Calling Configuracao again replaces the previous SyncEgar instance; any state held in
        ' the old one is no longer reachable from this object.
        SyncEg = New SyncEgar
        ' Of the database settings, only BDPassword is decoded. Server, database, user, NIF and
        ' the PDF folder and series are passed through unchanged.
        res = SyncEg.Configuracao(BDServer, BDBaseDados, BDUser, Desencripta(BDPassword), Nif, folderspfds, seriepdfs)
        ' The NIF is stored after the store is configured and whatever res reports. A failed
        ' SyncEgar.Configuracao still leaves the new NIF in place for the SOAP header.
        MileriaNif = Nif
        Return res
    End Function

    Public Function Sincronizar() As Result
        ' Hands this instance to SyncEgar so the sync process can call the public SOAP operations
        ' back. There is no guard: without a prior Configuracao, SyncEg is Nothing and this call
        ' throws.
        Return SyncEg.Sincronizar(Me)
    End Function

    ''' <summary>
    ''' Gives the shared request pattern used by every web operation below. It builds the body,
    ''' posts it, parses an HTTP 200 reply and turns any other outcome into an error-typed result
    ''' whose message is prefixed with the operation name.
    ''' </summary>
    Public Function ConsultaEstabelecimentos(p As ConsultaEstabelecimentosInput) As ConsultaEstabelecimentosResult
        Dim res As ConsultaEstabelecimentosResult
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            ' A new request object is needed for each call, because an HttpWebRequest can be sent
            ' only once.
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            ' The envelope is encoded as UTF-8 to match the charset declared in BuildRequest's
            ' ContentType.
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildConsultaEstabelecimentos(p))
            ' The length must be set before GetRequestStream and counts bytes, not characters. A
            ' body with one ç has one more byte than characters, and a wrong length would cut off
            ' or stall the post.
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            ' Closing the request stream completes the body; GetResponse can only follow after
            ' that.
            requestStream.Close()
            ' For 4xx and 5xx statuses, including SOAP faults sent as HTTP 500, GetResponse throws
            ' a WebException. Those cases reach the Catch, not the Else branch.
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            ' Only exactly 200 is parsed. Another success code such as 202 falls to the Else
            ' branch and is reported as an error.
            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                ' The reply is loaded as a whole XmlDocument, so a malformed body throws here and
                ' is reported through the Catch.
                xmlresponse.Load(readStream)

                ' ExtraiResults_ConsultaEstabelecimentos decides success from the service's own
                ' result code. An HTTP 200 can therefore still yield an error-typed result.
                res = ExtraiResults_ConsultaEstabelecimentos(xmlresponse)
            Else
                res = New ConsultaEstabelecimentosResult
                res.ResTipo = Result.EnumResultType.[error]
                ' The & operator renders the status enum as its number, giving text like
                ' "ConsultaEstabelecimentos :: 202 Accepted".
                res.ResMensagem = "ConsultaEstabelecimentos :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            ' Any exception, whether network, TLS, HTTP error status, XML parsing or a null input
            ' property, is folded into a new error result, so callers never see a throw from this
            ' method.
            res = New ConsultaEstabelecimentosResult
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "ConsultaEstabelecimentos :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                ' The inner exception text is appended on a new line, because for WebException the
                ' useful detail is often there.
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            ' Closing the response releases the connection and also its stream, which the
            ' StreamReader above reads without disposing. response is initialised to Nothing so
            ' this check works when the failure came before GetResponse.
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern for the carrier lookup. Its body is built by
    ''' SoapEnvelop_BuildConsultaDadosTransportador and its reply is read from the transportador
    ''' element rather than from return.
    ''' </summary>
    Public Function ConsultaDadosTransportador(p As ConsultaDadosTransportadorInput) As ConsultaDadosTransportadorResult
        Dim res As ConsultaDadosTransportadorResult
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildConsultaDadosTransportador(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                ' Only the nif and nome of the carrier are taken from the reply, and only when the
                ' service result code is 200.
                res = ExtraiResults_ConsultaDadosTransportador(xmlresponse)
            Else
                res = New ConsultaDadosTransportadorResult
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "ConsultaDadosTransportador :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New ConsultaDadosTransportadorResult
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "ConsultaDadosTransportador :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern for the collection and take-back locations of a NIF. The
    ''' builder fills a missing CodigoAPA or CodigoInterno on the caller's input object with an
    ''' empty string before sending.
    ''' </summary>
    Public Function ConsultaLocaisRecolhaRetoma(p As ConsultaLocaisRecolhaInput) As ConsultaLocaisRecolhaResult
        Dim res As ConsultaLocaisRecolhaResult
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildConsultaLocaisRecolhaRetoma(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                ' Each locaisRecolhaRetoma element in the reply becomes one LocalRecolhaRetomaGuia
                ' in res.LocaisRecolha.
                res = ExtraiResults_ConsultaLocaisRecolhaRetoma(xmlresponse)
            Else
                res = New ConsultaLocaisRecolhaResult
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "ConsultaLocaisRecolhaRetoma :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New ConsultaLocaisRecolhaResult
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "ConsultaLocaisRecolhaRetoma :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Answers a guide query from the local store filled during synchronisation rather than calling
    ''' the web service. It reparses each stored guide and keeps those where the configured NIF
    ''' plays the role named by p.Interveniente. The output always reports a single page holding
    ''' every match.
    ''' </summary>
    Public Function ConsultaGuiasSync(p As ConsultaGuiasInputEx) As ConsultaGuiasOutput
        Dim res As ConsultaGuiasOutput = New ConsultaGuiasOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Try
            ' The flag is narrowed to -2, -1 or 0. For example, 1 or 5 become -2, while -1 and 0
            ' pass through. The -1 and 0 values match what ExtraiResults_CommonGuia stores through
            ' CInt of a Boolean.
            Dim pendenteAutorizacao As Integer = p.PendentesAutorizacao
            ' In Visual Basic, Not binds more loosely than =, so each test reads as Not (value =
            ' -2). The whole condition is true only for values outside the three allowed ones.
            If Not p.PendentesAutorizacao = -2 And Not p.PendentesAutorizacao = -1 And p.PendentesAutorizacao <> 0 Then
                pendenteAutorizacao = -2
            End If
            ' This writes back into the caller's input, so after the call a Nothing DataEstado is
            ' seen as an empty string.
            If IsNothing(p.DataEstado) Then p.DataEstado = ""

            ' Filtering by state, date and pending flag happens in SyncEgar. This method only does
            ' the role filtering on the rows it receives.
            Dim dtGuias As DataTable = SyncEg.GuiasSincronizadas(p.CodigoEstado, p.DataEstado, pendenteAutorizacao)
            For Each rdr As DataRow In dtGuias.Rows
                ' Each row holds the inner markup of one guide as captured during sync, plus a
                ' PdfOk column.
                Dim xmlstr As String = rdr("XmlResponse").ToString
                Dim pdfOK As Integer = 0
                ' A PdfOk value that is not an integer leaves pdfOK at 0, so the guide reports
                ' PdfOk as False.
                Integer.TryParse(rdr("PdfOk").ToString, pdfOK)
                ' Every $$$ in the stored text becomes an apostrophe before parsing. Without this,
                ' the markup would not match what the service returned.
                xmlstr = xmlstr.Replace("$$$", "'")
                ' The stored text is only the children of a guide, so it is wrapped in a Guia root
                ' to make one well-formed document whose root children are what
                ' ExtraiResults_CommonGuia expects.
                xmlstr = "<Guia>" & xmlstr & "</Guia>"
                ' The same XmlDocument is reused for each row; LoadXml discards the previous row's
                ' content.
                xmlresponse.LoadXml(xmlstr)
                ' "//Guia" matches the wrapper root, and also any element named Guia inside the
                ' stored markup, so one row normally gives one guide.
                Dim xnodes As XmlNodeList = xmlresponse.SelectNodes("//Guia")

                For Each ncguia As XmlNode In xnodes
                    ' Passing False keeps this read from writing the guide back into the store it
                    ' came from.
                    Dim g As Guia = ExtraiResults_CommonGuia(ncguia, False)

                    g.PdfOk = pdfOK <> 0
                    ' An unrecognised role letter matches no Case, so nothing is added. A Nothing
                    ' Interveniente makes ToUpper throw, which the Catch turns into an error
                    ' result.
                    Select Case p.Interveniente.ToUpper
                        Case "P"
                            If g.Remetente.Nif = MileriaNif Then
                                res.Guias.Add(g)
                            End If
                        ' For a carrier, the guide is kept when any listed transporter has the
                        ' configured NIF.
                        Case "T"
                            For Each tr As Transportador In g.Transportadores
                                If tr.Nif = MileriaNif Then
                                    res.Guias.Add(g)
                                    ' Leaving the inner loop after the first match stops a guide
                                    ' with two matching transporters from being added twice.
                                    Exit For
                                End If
                            Next
                        Case "D"
                            If g.Destinatario.Nif = MileriaNif Then
                                res.Guias.Add(g)
                            End If
                    End Select
                Next
            Next

            ' The store is not paged, so the output always reports page 1 of 1, with the total
            ' equal to the number of guides kept.
            res.NumeroPagina = 1
            res.NumeroTotalPaginas = 1
            res.NumeroTotal = res.Guias.Count
        Catch ex As Exception
            ' The result is replaced, not amended, so guides collected before the failure are
            ' discarded and the caller gets an empty error result.
            res = New ConsultaGuiasOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "ConsultaGuiasSync :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally

        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern for the paged guide search. Its builder reads SyncEg, so
    ''' this needs Configuracao first even though it talks to the service. Every guide in a
    ''' successful reply is also written to the local store during parsing.
    ''' </summary>
    Public Function ConsultaGuias(p As ConsultaGuiasInput) As ConsultaGuiasOutput
        Dim res As ConsultaGuiasOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try

            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildConsultaGuias(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                ' ExtraiResults_ConsultaGuias parses each returned guide with bSincroniza True, so
                ' a successful search also updates the store that ConsultaGuiasSync later reads.
                res = ExtraiResults_ConsultaGuias(xmlresponse)
            Else
                res = New ConsultaGuiasOutput
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "ConsultaGuias :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New ConsultaGuiasOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "ConsultaGuias :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern to issue a new guide from p.Guia. The builder needs
    ''' Remetente, Destinatario, at least one Transportador, ResiduoTransportado and
    ''' TransporteMateriasPerigosas to be present; a missing one throws and comes back as an error
    ''' result.
    ''' </summary>
    Public Function EmitirGuia(p As EmitirGuiaInput) As EmitirGuiaOutput
        Dim res As EmitirGuiaOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildEmitirGuia(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                ' On success, the issued guide returned by the service is parsed and also recorded
                ' in the local store.
                res = ExtraiResults_EmitirGuia(xmlresponse)
            Else
                res = New EmitirGuiaOutput
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "EmitirGuia :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New EmitirGuiaOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "EmitirGuia :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern to send corrected waste data for an existing guide,
    ''' identified by number and verification code. On success, the guide in the reply is recorded
    ''' in the store.
    ''' </summary>
    Public Function CorrigirGuia(p As CorrigirGuiaInput) As CorrigirGuiaOutput
        Dim res As CorrigirGuiaOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildCorrigirGuia(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                res = ExtraiResults_CorrigirGuia(xmlresponse)
            Else
                res = New CorrigirGuiaOutput
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "CorrigirGuia :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New CorrigirGuiaOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "CorrigirGuia :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern to accept a guide, optionally giving the transport end
    ''' time. On success, the updated guide is recorded in the store.
    ''' </summary>
    Public Function AceitarGuia(p As AceitarGuiaInput) As AceitarGuiaOutput
        Dim res As AceitarGuiaOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildAceitarGuia(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                res = ExtraiResults_AceitarGuia(xmlresponse)
            Else
                res = New AceitarGuiaOutput
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "AceitarGuia :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New AceitarGuiaOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "AceitarGuia :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern to cancel a guide with free-text observations. On success,
    ''' the returned guide is recorded in the store.
    ''' </summary>
    Public Function AnularGuia(p As AnularGuiaInput) As AnularGuiaOutput
        Dim res As AnularGuiaOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildAnularGuia(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                res = ExtraiResults_AnularGuia(xmlresponse)
            Else
                res = New AnularGuiaOutput
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "AnularGuia :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New AnularGuiaOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "AnularGuia :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern to authorise a guide identified by number and verification
    ''' code. On success, the returned guide is recorded in the store.
    ''' </summary>
    Public Function AutorizarGuia(p As AutorizarGuiaInput) As AutorizarGuiaOutput
        Dim res As AutorizarGuiaOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildAutorizarGuia(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                res = ExtraiResults_AutorizarGuia(xmlresponse)
            Else
                res = New AutorizarGuiaOutput
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "AutorizarGuia :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New AutorizarGuiaOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "AutorizarGuia :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern to reject a guide with a recipient comment. On success, the
    ''' returned guide is recorded in the store.
    ''' </summary>
    Public Function RejeitarGuia(p As RejeitarGuiaInput) As RejeitarGuiaOutput
        Dim res As RejeitarGuiaOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildRejeitarGuia(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                res = ExtraiResults_RejeitarGuia(xmlresponse)
            Else
                res = New RejeitarGuiaOutput
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "RejeitarGuia :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New RejeitarGuiaOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "RejeitarGuia :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern to confirm a correction another party proposed. On success,
    ''' the returned guide is recorded in the store.
    ''' </summary>
    Public Function ConfirmarCorrecaoGuia(p As ConfirmarCorrecaoGuiaInput) As ConfirmarCorrecaoGuiaOutput
        Dim res As ConfirmarCorrecaoGuiaOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildConfirmarCorrecaoGuia(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                res = ExtraiResults_ConfirmarCorrecaoGuia(xmlresponse)
            Else
                res = New ConfirmarCorrecaoGuiaOutput
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "ConfirmarCorrecaoGuia :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New ConfirmarCorrecaoGuiaOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "ConfirmarCorrecaoGuia :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern to refuse a proposed correction with a sender comment. On
    ''' success, the returned guide is recorded in the store.
    ''' </summary>
    Public Function NegarCorrecaoGuia(p As NegarCorrecaoGuiaInput) As NegarCorrecaoGuiaOutput
        Dim res As NegarCorrecaoGuiaOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildNegarCorrecaoGuia(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                res = ExtraiResults_NegarCorrecaoGuia(xmlresponse)
            Else
                res = New NegarCorrecaoGuiaOutput
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "NegarCorrecaoGuia :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New NegarCorrecaoGuiaOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "NegarCorrecaoGuia :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern to fetch one guide in full. Unlike the other guide
    ''' operations, the parsed guide is not written to the local store.
    ''' </summary>
    Public Function ConsultaDetalheGuia(p As ConsultaGuiaDetalheInput) As ConsultaGuiaDetalheOutput
        Dim res As ConsultaGuiaDetalheOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildConsultaDetalheGuia(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                res = ExtraiResults_ConsultaDetalheGuia(xmlresponse)
            Else
                res = New ConsultaGuiaDetalheOutput
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "ConsultaDetalheGuia :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New ConsultaGuiaDetalheOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "ConsultaDetalheGuia :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same request pattern to link a guide to another guide number. On success, the
    ''' returned guide is recorded in the store.
    ''' </summary>
    Public Function AssociarGuia(p As AssociarGuiaInput) As AssociarGuiaOutput
        Dim res As AssociarGuiaOutput
        Dim xmlresponse As XmlDocument = New XmlDocument
        Dim request As HttpWebRequest
        Dim response As WebResponse = Nothing
        Dim httpResponse As HttpWebResponse
        Dim readStream As StreamReader

        Try
            request = BuildRequest()

            Dim encoder As New UTF8Encoding()
            Dim postBytes As Byte() = encoder.GetBytes(SoapEnvelop_BuildAssociarGuia(p))
            request.ContentLength = postBytes.Length
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()
            response = request.GetResponse()
            httpResponse = CType(response, HttpWebResponse)

            If httpResponse.StatusCode = HttpStatusCode.OK Then

                readStream = New StreamReader(httpResponse.GetResponseStream())
                xmlresponse.Load(readStream)

                res = ExtraiResults_AssociarGuia(xmlresponse)
            Else
                res = New AssociarGuiaOutput
                res.ResTipo = Result.EnumResultType.[error]
                res.ResMensagem = "AssociarGuia :: " & httpResponse.StatusCode & " " & httpResponse.StatusDescription
            End If

        Catch ex As Exception
            res = New AssociarGuiaOutput
            res.ResTipo = Result.EnumResultType.[error]
            res.ResMensagem = "AssociarGuia :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.ResMensagem += vbCrLf + ex.InnerException.Message
            End If
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Gives each call a new POST request to the configured endpoint, with the SOAP 1.1 headers the
    ''' envelope needs.
    ''' </summary>
    Private Function BuildRequest() As HttpWebRequest
        ' SecurityProtocol is process-wide, so each call forces TLS 1.2 for every later connection
        ' in the process, not only this one.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim request As HttpWebRequest
        request = WebRequest.Create(MileriaEgarUrl)
        ' An empty SOAPAction header is still sent, because SOAP 1.1 over HTTP expects the header
        ' to be present.
        request.Headers.Add("SOAPAction", "")
        request.ContentType = "text/xml; charset=utf-8"
        request.Accept = "text/xml"
        request.Method = "POST"
        Return request
    End Function

    ''' <summary>
    ''' Wraps a ready body in the envelope and adds a WS-Security UsernameToken with MileriaNif as
    ''' username and MileriaPassword as plain-text password. The body is passed as a format
    ''' argument, not joined into the format string, so braces inside body values are inserted as
    ''' they are and never read as placeholders.
    ''' </summary>
    Private Function SoapEnvelop_BuildCommon(sBody As String) As String
        Dim res As String = String.Empty
        res &= "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:v2=""http://pt.apa.guiaacompanhamento/v2"">"
        res &= "   <soapenv:Header>"
        res &= "      <wsse:Security soapenv:mustUnderstand=""1"" xmlns:wsse=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"" xmlns:wsu=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"">"
        res &= "          <wsse:UsernameToken>"
        res &= "              <wsse:Username>{0}</wsse:Username>"
        res &= "              <wsse:Password Type=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0#PasswordText"">{1}</wsse:Password>"
        res &= "          </wsse:UsernameToken>"
        res &= "      </wsse:Security>"
        res &= "   </soapenv:Header>"
        res &= "   {2} "
        res &= "</soapenv:Envelope>"
        ' Only {0}, {1} and {2} in this template are placeholders. A username or password
        ' containing XML special characters is inserted without escaping.
        res = String.Format(res, MileriaNif, MileriaPassword, sBody)
        Return res
    End Function

    ''' <summary>
    ''' Builds the establishment query for p.NifInterveniente. Only placeholders in the template are
    ''' interpreted; the token and NIF values are inserted as given and must already be XML-safe.
    ''' </summary>
    Private Function SoapEnvelop_BuildConsultaEstabelecimentos(p As ConsultaEstabelecimentosInput) As String
        Dim sBody As String = String.Empty
        ' A missing code is sent as an empty codigoAPA element. The default is written into the
        ' caller's input object.
        p.CodigoApa = IIf(IsNothing(p.CodigoApa), "", p.CodigoApa)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:consultaEstabelecimentos>"
        ' The Optional markers are XML comments kept in the request; the service ignores them.
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nif>{1}</nif>"
        sBody &= "                          <codigoAPA>{2}</codigoAPA>"
        sBody &= "                          <!--Optional:-->"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:consultaEstabelecimentos>"
        sBody &= "       </soapenv:Body>"
        sBody = String.Format(sBody, MileriaTokenCertificacao, p.NifInterveniente, p.CodigoApa)
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the carrier lookup with only the token and p.Nif. A Nothing Nif is formatted as an
    ''' empty element.
    ''' </summary>
    Private Function SoapEnvelop_BuildConsultaDadosTransportador(p As ConsultaDadosTransportadorInput) As String
        Dim sBody As String = String.Empty
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:consultaDadosTransportador>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nif>{1}</nif>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:consultaDadosTransportador>"
        sBody &= "       </soapenv:Body>"
        sBody = String.Format(sBody, MileriaTokenCertificacao, p.Nif)
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the location query. Note the argument order in the Format call: {2} is codigoInterno
    ''' and {3} is codigoAPA, the reverse of how the two properties are defaulted above.
    ''' </summary>
    Private Function SoapEnvelop_BuildConsultaLocaisRecolhaRetoma(p As ConsultaLocaisRecolhaInput) As String
        Dim sBody As String = String.Empty
        p.CodigoAPA = IIf(IsNothing(p.CodigoAPA), "", p.CodigoAPA)
        p.CodigoInterno = IIf(IsNothing(p.CodigoInterno), "", p.CodigoInterno)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:consultaLocaisRecolhaRetoma>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nif>{1}</nif>"
        sBody &= "                          <codigoInterno>{2}</codigoInterno>"
        sBody &= "                          <codigoAPA>{3}</codigoAPA>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:consultaLocaisRecolhaRetoma>"
        sBody &= "       </soapenv:Body>"
        sBody = String.Format(sBody, MileriaTokenCertificacao, p.Nif, p.CodigoInterno, p.CodigoAPA)
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the paged guide search. The dataEstado element and the optional pendentesAutorizacao
    ''' fragment change which placeholder numbers exist, so the template and the Format call must be
    ''' chosen by the same DataEstado test.
    ''' </summary>
    Private Function SoapEnvelop_BuildConsultaGuias(p As ConsultaGuiasInput) As String
        Dim sBody As String = String.Empty
        p.Interveniente = IIf(IsNothing(p.Interveniente), "", p.Interveniente)
        ' A missing page number defaults to "1", so a search without a page asks for the first
        ' page.
        p.PaginaPesquisar = IIf(IsNothing(p.PaginaPesquisar), "1", p.PaginaPesquisar)
        p.CodigoEstado = IIf(IsNothing(p.CodigoEstado), "", p.CodigoEstado)
        p.DataEstado = IIf(IsNothing(p.DataEstado), "", p.DataEstado)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:consultarGuias>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nifInterveniente>{1}</nifInterveniente>"
        sBody &= "                          <codigoEstado>{2}</codigoEstado>"
        sBody &= "                          <interveniente>{3}</interveniente>"
        sBody &= "                          <paginaPesquisar>{4}</paginaPesquisar>"
        ' With a date the template ends in {5} date and {6} pending fragment; without one it ends
        ' in {5} pending fragment. For example, DataEstado "" sends the fragment as the sixth
        ' argument.
        If p.DataEstado <> "" Then
            sBody &= "                          <dataEstado>{5}</dataEstado>"
            sBody &= "                          {6} "
        Else
            sBody &= "                          {5} "
        End If
        sBody &= "                      </arg0>"
        sBody &= "           </v2:consultarGuias>"
        sBody &= "       </soapenv:Body>"
        Dim pendsinc As String = String.Empty
        ' While SyncEgar reports that it is synchronising, pendentesAutorizacao is left out
        ' entirely, so the sync run queries guides without that filter.
        If Not SyncEg.EmSincronizacao Then
            ' The value is lowered after ToString, so a Boolean True is sent as true, the form XML
            ' Boolean fields expect.
            If Not IsNothing(p.PendentesAutorizacao) Then pendsinc = String.Format("<pendentesAutorizacao>{0}</pendentesAutorizacao>", p.PendentesAutorizacao.ToString.ToLower)
        End If
        If p.DataEstado <> "" Then
            sBody = String.Format(sBody, MileriaTokenCertificacao, p.NifInterveniente, p.CodigoEstado, p.Interveniente, p.PaginaPesquisar, p.DataEstado, pendsinc)
        Else
            sBody = String.Format(sBody, MileriaTokenCertificacao, p.NifInterveniente, p.CodigoEstado, p.Interveniente, p.PaginaPesquisar, pendsinc)
        End If
        ' An empty state code leaves an empty codigoEstado element after formatting; the
        ' exact-text Replace removes it. This only works while the template keeps no spaces
        ' between the two tags.
        If p.CodigoEstado = "" Then
            sBody = sBody.Replace("<codigoEstado></codigoEstado>", "")
        End If
        Return SoapEnvelop_BuildCommon(sBody)

    End Function

    ''' <summary>
    ''' Builds the issue request from five XML fragments (sender, recipient, first transporter,
    ''' waste and optional dangerous-goods block), each formatted separately, then drops them into
    ''' the body as format arguments. Several defaults are written back into the caller's input.
    ''' </summary>
    Private Function SoapEnvelop_BuildEmitirGuia(p As EmitirGuiaInput) As String
        Dim sBody As String = String.Empty

        Dim sRemetente As String = String.Empty
        Dim sDestinatario As String = String.Empty
        Dim sTransportador As String = String.Empty
        Dim sResiduos As String = String.Empty
        Dim sMateriasPerigosas As String = String.Empty

        Dim rdr As RemetenteInput
        rdr = p.Guia.Remetente
        sRemetente = "<remetente> " &
            "   <nif>{0}</nif> " &
            "   <tipoRemetente>{1}</tipoRemetente> " &
            "   <codigoApaEstabelecimento>{2}</codigoApaEstabelecimento> "
        ' ToUpperInvariant makes the match case-insensitive, so "obras_rcd" also adds the address
        ' fields. A Nothing TipoRemetente throws here and EmitirGuia reports it as an error.
        If rdr.TipoRemetente.ToUpperInvariant = "OBRAS_RCD" Then
            sRemetente &= "   <morada>{3}</morada> " &
            "   <codigoPostal>{4}</codigoPostal> " &
            "   <!--Optional:--> " &
            "   <localidade>{5}</localidade> " &
            "   <!--Optional:--> " &
            "   <codigoLocal>{6}</codigoLocal> "
        End If
        sRemetente &= "</remetente> "
        ' The Format call must use the same test as the template: seven arguments for the longer
        ' remetente, three for the short one.
        If rdr.TipoRemetente.ToUpperInvariant = "OBRAS_RCD" Then
            sRemetente = String.Format(sRemetente, rdr.Nif, rdr.TipoRemetente, rdr.CodigoApaEstabelecimento, rdr.Morada, rdr.CodigoPostal, rdr.Localidade, rdr.CodigoLocal)
        Else
            sRemetente = String.Format(sRemetente, rdr.Nif, rdr.TipoRemetente, rdr.CodigoApaEstabelecimento)
        End If
        rdr = Nothing

        sDestinatario = "<destinatario> " &
            "   <nif>{0}</nif> " &
            "   <codigoApa>{1}</codigoApa> " &
            "</destinatario> "
        Dim rdrD As DestinatarioGuiaInput
        rdrD = p.Guia.Destinatario
        sDestinatario = String.Format(sDestinatario, rdrD.Nif, rdrD.CodigoApa)
        rdrD = Nothing

        Dim rdrT As TransportadorInput
        ' Only the first transporter is sent; any others in the list are ignored. An empty list
        ' throws an out-of-range error, which EmitirGuia reports.
        rdrT = p.Guia.Transportadores(0)
        With rdrT
            .DataHoraInicioTransporte = IIf(IsNothing(.DataHoraInicioTransporte), "", .DataHoraInicioTransporte)
            .Matricula = IIf(IsNothing(.Matricula), "", .Matricula)
            .Nif = IIf(IsNothing(.Nif), "", .Nif)
            ' The order number is always forced to 1, overwriting the caller's value, because only
            ' one transporter is ever included.
            .NumeroOrdem = 1
        End With
        sTransportador = "<transportadores> " &
            "   <nif>{0}</nif> " &
            "   <matricula>{1}</matricula> " &
            "   <!--Optional:--> " &
            "   <dataHoraInicioTransporte>{2}</dataHoraInicioTransporte> " &
            "   <!--Optional:--> " &
            "   <numeroOrdem>{3}</numeroOrdem> " &
            "</transportadores> "
        With rdrT
            sTransportador = String.Format(sTransportador, .Nif, .Matricula, .DataHoraInicioTransporte, .NumeroOrdem.ToString)
        End With
        rdrT = Nothing

        Dim rdrR As ResiduoInput
        rdrR = p.Guia.ResiduoTransportado
        With rdrR
            .CodigoOperacao = IIf(IsNothing(.CodigoOperacao), "", .CodigoOperacao)
            .CodigoResiduoLer = IIf(IsNothing(.CodigoResiduoLer), "", .CodigoResiduoLer)
            .Designacao = IIf(IsNothing(.Designacao), "", .Designacao)
            ' Quantidade is defaulted to 0 when IsNothing reports it missing.
            .Quantidade = IIf(IsNothing(.Quantidade), 0, .Quantidade)
        End With
        sResiduos = "<residuoTransportado> " &
            "   <designacao>{0}</designacao> " &
            "   <codigoResiduoLer>{1}</codigoResiduoLer> " &
            "   <codigoOperacao>{2}</codigoOperacao> " &
            "   <quantidade>{3}</quantidade> "

        ' The three optional waste fields are added only when present, and are trimmed. Nothing
        ' gives no element at all, while an empty string still gives an empty element.
        If IsNothing(rdrR.CodigoGrupo) Then
        Else
            sResiduos &= "   <codigoGrupo>" & rdrR.CodigoGrupo.Trim & "</codigoGrupo> "
        End If
        If IsNothing(rdrR.NumPgl) Then
        Else
            sResiduos &= "   <numPgl>" & rdrR.NumPgl.Trim & "</numPgl> "
        End If
        If IsNothing(rdrR.Matricula) Then
        Else
            sResiduos &= "   <matricula>" & rdrR.Matricula.Trim & "</matricula> "
        End If

        sResiduos &= "</residuoTransportado> "

        Dim qtd As String
        With rdrR
            ' The quantity is turned into text in the current culture and then any comma becomes a
            ' dot. For example, 12,5 in a comma-decimal culture is sent as 12.5.
            qtd = .Quantidade.ToString.Trim
        End With
        qtd = qtd.Replace(",", ".")

        sResiduos = String.Format(sResiduos, rdrR.Designacao, rdrR.CodigoResiduoLer, rdrR.CodigoOperacao, qtd)
        rdrR = Nothing

        Dim rdrM As TransporteMateriasPerigosasInput
        rdrM = p.Guia.TransporteMateriasPerigosas
        With rdrM
            ' The dangerous-goods block is built only when both NumeroOnu and GrupoEmbalagem
            ' exist. Otherwise sMateriasPerigosas stays empty and its placeholder in the body is
            ' left blank.
            If Not IsNothing(.NumeroOnu) And Not IsNothing(.GrupoEmbalagem) Then
                .ObservacoesUm = IIf(IsNothing(.ObservacoesUm), "", .ObservacoesUm)
                .ObservacoesDois = IIf(IsNothing(.ObservacoesDois), "", .ObservacoesDois)
                .Volumes = IIf(IsNothing(.Volumes), "", .Volumes)

                sMateriasPerigosas = "<transporteMateriasPerigosas> " &
            "   <numeroOnu>{0}</numeroOnu> " &
            "   <grupoEmbalagem>{1}</grupoEmbalagem> " &
            "   <observacoesUm>{2}</observacoesUm> " &
            "   <observacoesDois>{3}</observacoesDois> " &
            "   <volumes>{4}</volumes> " &
            "</transporteMateriasPerigosas> "

                ' Only the two observation texts go through SecurityElement.Escape, so characters
                ' such as & or < in them become entities. The other values are inserted as given.
                sMateriasPerigosas = String.Format(sMateriasPerigosas, rdrM.NumeroOnu, rdrM.GrupoEmbalagem, SecurityElement.Escape(rdrM.ObservacoesUm), SecurityElement.Escape(rdrM.ObservacoesDois), rdrM.Volumes)
            End If
        End With
        rdrM = Nothing

        ' A Nothing NifInterveniente is sent as an empty element and written back into the
        ' caller's input.
        p.NifInterveniente = IIf(IsNothing(p.NifInterveniente), "", p.NifInterveniente)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:emitirGuia>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nifInterveniente>{1}</nifInterveniente>"
        sBody &= "                          <guia>"
        sBody &= "                               {2} "
        sBody &= "                               {3} "
        sBody &= "                               {4} "
        sBody &= "                               {5} "
        sBody &= "                               {6} "
        sBody &= "                               <tipoProdutor>{7}</tipoProdutor>"
        sBody &= "                          </guia>"
        sBody &= "                          <tipoInterveniente>{8}</tipoInterveniente>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:emitirGuia>"
        sBody &= "       </soapenv:Body>"
        With p
            ' Arguments {2} through {6} are the prebuilt fragments. Because they are arguments,
            ' their own content is not reparsed as a format string.
            sBody = String.Format(sBody, MileriaTokenCertificacao, .NifInterveniente, sRemetente, sDestinatario, sTransportador, sResiduos, sMateriasPerigosas, p.Guia.TipoProdutor, p.TipoInterveniente)
        End With
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the correction request. Identifiers, group code and PGL number are defaulted to empty
    ''' when missing. Other Nothing values, such as the LER code, operation or end time, simply
    ''' format as empty elements.
    ''' </summary>
    Private Function SoapEnvelop_BuildCorrigirGuia(p As CorrigirGuiaInput) As String
        Dim sBody As String = String.Empty
        p.NifInterveniente = IIf(IsNothing(p.NifInterveniente), "", p.NifInterveniente)
        p.IdGuia.NumeroGuia = IIf(IsNothing(p.IdGuia.NumeroGuia), "", p.IdGuia.NumeroGuia)
        p.IdGuia.CodigoVerificacao = IIf(IsNothing(p.IdGuia.CodigoVerificacao), "", p.IdGuia.CodigoVerificacao)
        p.DadosCorrigidos.CodigoGrupo = IIf(IsNothing(p.DadosCorrigidos.CodigoGrupo), "", p.DadosCorrigidos.CodigoGrupo)
        p.DadosCorrigidos.NumPgl = IIf(IsNothing(p.DadosCorrigidos.NumPgl), "", p.DadosCorrigidos.NumPgl)

        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:corrigirGuia>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nifInterveniente>{1}</nifInterveniente>"
        sBody &= "                          <idGuia>"
        sBody &= "                               <numeroGuia>{2}</numeroGuia>"
        sBody &= "                               <codigoVerificacao>{3}</codigoVerificacao>"
        sBody &= "                          </idGuia>"
        sBody &= "                          <dadosCorrigidos>"
        sBody &= "                               <codigoResiduoLer>{4}</codigoResiduoLer>"
        sBody &= "                               <codigoOperacao>{5}</codigoOperacao>"
        sBody &= "                               <quantidade>{6}</quantidade>"
        sBody &= "                               <codigoGrupo>{7}</codigoGrupo>"
        sBody &= "                               <numPgl>{8}</numPgl>"
        sBody &= "                               <comentarioDestinatario>{9}</comentarioDestinatario>"
        sBody &= "                          </dadosCorrigidos>"
        sBody &= "                          <dataHoraFimTransporte>{10}</dataHoraFimTransporte>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:corrigirGuia>"
        sBody &= "       </soapenv:Body>"

        Dim qtd As String
        With p
            ' The corrected quantity gets the same comma-to-dot treatment as in the issue request,
            ' so 3,75 is sent as 3.75.
            qtd = .DadosCorrigidos.Quantidade.ToString
            qtd = qtd.Replace(",", ".")

            ' SecurityElement.Escape returns Nothing for a Nothing comment, which Format writes as
            ' an empty comentarioDestinatario element.
            sBody = String.Format(sBody, MileriaTokenCertificacao, .NifInterveniente, .IdGuia.NumeroGuia, .IdGuia.CodigoVerificacao, .DadosCorrigidos.CodigoResiduoLer, .DadosCorrigidos.CodigoOperacao, qtd, .DadosCorrigidos.CodigoGrupo, .DadosCorrigidos.NumPgl, SecurityElement.Escape(.DadosCorrigidos.ComentarioDestinatario), .DataHoraFimTransporte)
        End With
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the acceptance request. A missing end time is defaulted to empty and sent as an empty
    ''' dataHoraFimTransporte element.
    ''' </summary>
    Private Function SoapEnvelop_BuildAceitarGuia(p As AceitarGuiaInput) As String
        Dim sBody As String = String.Empty
        p.NifInterveniente = IIf(IsNothing(p.NifInterveniente), "", p.NifInterveniente)
        p.IdGuia.NumeroGuia = IIf(IsNothing(p.IdGuia.NumeroGuia), "", p.IdGuia.NumeroGuia)
        p.IdGuia.CodigoVerificacao = IIf(IsNothing(p.IdGuia.CodigoVerificacao), "", p.IdGuia.CodigoVerificacao)
        p.DataHoraFimTransporte = IIf(IsNothing(p.DataHoraFimTransporte), "", p.DataHoraFimTransporte)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:aceitarGuia>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nifInterveniente>{1}</nifInterveniente>"
        sBody &= "                          <idGuia>"
        sBody &= "                               <numeroGuia>{2}</numeroGuia>"
        sBody &= "                               <codigoVerificacao>{3}</codigoVerificacao>"
        sBody &= "                          </idGuia>"
        sBody &= "                          <dataHoraFimTransporte>{4}</dataHoraFimTransporte>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:aceitarGuia>"
        sBody &= "       </soapenv:Body>"
        With p
            sBody = String.Format(sBody, MileriaTokenCertificacao, .NifInterveniente, .IdGuia.NumeroGuia, .IdGuia.CodigoVerificacao, p.DataHoraFimTransporte)
        End With
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the cancellation request. Observacoes is defaulted before escaping, so the escape
    ''' always receives a string.
    ''' </summary>
    Private Function SoapEnvelop_BuildAnularGuia(p As AnularGuiaInput) As String
        Dim sBody As String = String.Empty
        p.NifInterveniente = IIf(IsNothing(p.NifInterveniente), "", p.NifInterveniente)
        p.IdGuia.NumeroGuia = IIf(IsNothing(p.IdGuia.NumeroGuia), "", p.IdGuia.NumeroGuia)
        p.IdGuia.CodigoVerificacao = IIf(IsNothing(p.IdGuia.CodigoVerificacao), "", p.IdGuia.CodigoVerificacao)
        p.Observacoes = IIf(IsNothing(p.Observacoes), "", p.Observacoes)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:anularGuia>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nifInterveniente>{1}</nifInterveniente>"
        sBody &= "                          <idGuia>"
        sBody &= "                               <numeroGuia>{2}</numeroGuia>"
        sBody &= "                               <codigoVerificacao>{3}</codigoVerificacao>"
        sBody &= "                          </idGuia>"
        sBody &= "                          <observacoes>{4}</observacoes>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:anularGuia>"
        sBody &= "       </soapenv:Body>"
        With p
            sBody = String.Format(sBody, MileriaTokenCertificacao, .NifInterveniente, .IdGuia.NumeroGuia, .IdGuia.CodigoVerificacao, SecurityElement.Escape(p.Observacoes))
        End With
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the authorisation request from the interveniente NIF and the guide's number and
    ''' verification code only.
    ''' </summary>
    Private Function SoapEnvelop_BuildAutorizarGuia(p As AutorizarGuiaInput) As String
        Dim sBody As String = String.Empty
        p.NifInterveniente = IIf(IsNothing(p.NifInterveniente), "", p.NifInterveniente)
        p.IdGuia.NumeroGuia = IIf(IsNothing(p.IdGuia.NumeroGuia), "", p.IdGuia.NumeroGuia)
        p.IdGuia.CodigoVerificacao = IIf(IsNothing(p.IdGuia.CodigoVerificacao), "", p.IdGuia.CodigoVerificacao)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:autorizarGuia>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nifInterveniente>{1}</nifInterveniente>"
        sBody &= "                          <idGuia>"
        sBody &= "                               <numeroGuia>{2}</numeroGuia>"
        sBody &= "                               <codigoVerificacao>{3}</codigoVerificacao>"
        sBody &= "                          </idGuia>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:autorizarGuia>"
        sBody &= "       </soapenv:Body>"
        With p
            sBody = String.Format(sBody, MileriaTokenCertificacao, .NifInterveniente, .IdGuia.NumeroGuia, .IdGuia.CodigoVerificacao)
        End With
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the rejection request. The recipient comment is escaped but not defaulted; a Nothing
    ''' comment is sent as an empty element.
    ''' </summary>
    Private Function SoapEnvelop_BuildRejeitarGuia(p As RejeitarGuiaInput) As String
        Dim sBody As String = String.Empty
        p.NifInterveniente = IIf(IsNothing(p.NifInterveniente), "", p.NifInterveniente)
        p.IdGuia.NumeroGuia = IIf(IsNothing(p.IdGuia.NumeroGuia), "", p.IdGuia.NumeroGuia)
        p.IdGuia.CodigoVerificacao = IIf(IsNothing(p.IdGuia.CodigoVerificacao), "", p.IdGuia.CodigoVerificacao)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:rejeitarGuia>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nifInterveniente>{1}</nifInterveniente>"
        sBody &= "                          <idGuia>"
        sBody &= "                               <numeroGuia>{2}</numeroGuia>"
        sBody &= "                               <codigoVerificacao>{3}</codigoVerificacao>"
        sBody &= "                          </idGuia>"
        sBody &= "                          <comentarioDestinatario>{4}</comentarioDestinatario>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:rejeitarGuia>"
        sBody &= "       </soapenv:Body>"
        With p
            sBody = String.Format(sBody, MileriaTokenCertificacao, .NifInterveniente, .IdGuia.NumeroGuia, .IdGuia.CodigoVerificacao, SecurityElement.Escape(.Comentariodestinatario))
        End With
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the correction-confirmation request from the interveniente NIF and the guide
    ''' identifiers.
    ''' </summary>
    Private Function SoapEnvelop_BuildConfirmarCorrecaoGuia(p As ConfirmarCorrecaoGuiaInput) As String
        Dim sBody As String = String.Empty
        p.NifInterveniente = IIf(IsNothing(p.NifInterveniente), "", p.NifInterveniente)
        p.IdGuia.NumeroGuia = IIf(IsNothing(p.IdGuia.NumeroGuia), "", p.IdGuia.NumeroGuia)
        p.IdGuia.CodigoVerificacao = IIf(IsNothing(p.IdGuia.CodigoVerificacao), "", p.IdGuia.CodigoVerificacao)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:confirmarCorrecaoGuia>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nifInterveniente>{1}</nifInterveniente>"
        sBody &= "                          <idGuia>"
        sBody &= "                               <numeroGuia>{2}</numeroGuia>"
        sBody &= "                               <codigoVerificacao>{3}</codigoVerificacao>"
        sBody &= "                          </idGuia>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:confirmarCorrecaoGuia>"
        sBody &= "       </soapenv:Body>"
        With p
            sBody = String.Format(sBody, MileriaTokenCertificacao, .NifInterveniente, .IdGuia.NumeroGuia, .IdGuia.CodigoVerificacao)
        End With
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the correction-refusal request. The sender comment is escaped, and a Nothing comment
    ''' is sent as an empty element.
    ''' </summary>
    Private Function SoapEnvelop_BuildNegarCorrecaoGuia(p As NegarCorrecaoGuiaInput) As String
        Dim sBody As String = String.Empty
        p.NifInterveniente = IIf(IsNothing(p.NifInterveniente), "", p.NifInterveniente)
        p.IdGuia.NumeroGuia = IIf(IsNothing(p.IdGuia.NumeroGuia), "", p.IdGuia.NumeroGuia)
        p.IdGuia.CodigoVerificacao = IIf(IsNothing(p.IdGuia.CodigoVerificacao), "", p.IdGuia.CodigoVerificacao)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:negarCorrecaoGuia>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nifInterveniente>{1}</nifInterveniente>"
        sBody &= "                          <idGuia>"
        sBody &= "                               <numeroGuia>{2}</numeroGuia>"
        sBody &= "                               <codigoVerificacao>{3}</codigoVerificacao>"
        sBody &= "                          </idGuia>"
        sBody &= "                          <comentarioRemetente>{4}</comentarioRemetente>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:negarCorrecaoGuia>"
        sBody &= "       </soapenv:Body>"
        With p
            sBody = String.Format(sBody, MileriaTokenCertificacao, .NifInterveniente, .IdGuia.NumeroGuia, .IdGuia.CodigoVerificacao, SecurityElement.Escape(.ComentarioRemetente))
        End With
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the detail request. It has no NIF element, so the guide identifiers take placeholders
    ''' {1} and {2}.
    ''' </summary>
    Private Function SoapEnvelop_BuildConsultaDetalheGuia(p As ConsultaGuiaDetalheInput) As String
        Dim sBody As String = String.Empty
        p.IdGuia.NumeroGuia = IIf(IsNothing(p.IdGuia.NumeroGuia), "", p.IdGuia.NumeroGuia)
        p.IdGuia.CodigoVerificacao = IIf(IsNothing(p.IdGuia.CodigoVerificacao), "", p.IdGuia.CodigoVerificacao)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:consultarGuiaDetalhe>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <idGuia>"
        sBody &= "                               <numeroGuia>{1}</numeroGuia>"
        sBody &= "                               <codigoVerificacao>{2}</codigoVerificacao>"
        sBody &= "                          </idGuia>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:consultarGuiaDetalhe>"
        sBody &= "       </soapenv:Body>"
        sBody = String.Format(sBody, MileriaTokenCertificacao, p.IdGuia.NumeroGuia, p.IdGuia.CodigoVerificacao)
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Builds the association request. A missing associated number is sent as an empty
    ''' numeroGuiaAssociada element.
    ''' </summary>
    Private Function SoapEnvelop_BuildAssociarGuia(p As AssociarGuiaInput) As String
        Dim sBody As String = String.Empty
        p.NifInterveniente = IIf(IsNothing(p.NifInterveniente), "", p.NifInterveniente)
        p.IdGuia.NumeroGuia = IIf(IsNothing(p.IdGuia.NumeroGuia), "", p.IdGuia.NumeroGuia)
        p.IdGuia.CodigoVerificacao = IIf(IsNothing(p.IdGuia.CodigoVerificacao), "", p.IdGuia.CodigoVerificacao)
        p.NumeroGuiaAssociada = IIf(IsNothing(p.NumeroGuiaAssociada), "", p.NumeroGuiaAssociada)
        sBody &= "       <soapenv:Body>"
        sBody &= "           <v2:associarGuia>"
        sBody &= "                      <!--Optional:--> "
        sBody &= "                      <arg0> "
        sBody &= "                          <tokenCertificacao>{0}</tokenCertificacao>"
        sBody &= "                          <nifInterveniente>{1}</nifInterveniente>"
        sBody &= "                          <idGuia>"
        sBody &= "                               <numeroGuia>{2}</numeroGuia>"
        sBody &= "                               <codigoVerificacao>{3}</codigoVerificacao>"
        sBody &= "                          </idGuia>"
        sBody &= "                          <numeroGuiaAssociada>{4}</numeroGuiaAssociada>"
        sBody &= "                      </arg0>"
        sBody &= "           </v2:associarGuia>"
        sBody &= "       </soapenv:Body>"
        With p
            sBody = String.Format(sBody, MileriaTokenCertificacao, .NifInterveniente, .IdGuia.NumeroGuia, .IdGuia.CodigoVerificacao, p.NumeroGuiaAssociada)
        End With
        Return SoapEnvelop_BuildCommon(sBody)
    End Function

    ''' <summary>
    ''' Turns the reply's result block into a Result, which every ExtraiResults_ function copies
    ''' into its own output before deciding whether to read further. The XPath expressions use no
    ''' namespace prefixes, so they match return and its children only while these are unqualified
    ''' elements.
    ''' </summary>
    Private Function ExtraiResults_CommonResult(xmlresponse As XmlDocument) As Result
        'variáveis
        Dim res As Result = New Result(Result.EnumResultType.[error], String.Empty)
        'Código retorno
        Dim nresult As XmlNode
        Dim sValue As String = "//return/result/"
        ' Starting from error means a reply without a codigo, or with one that is not a number,
        ' stays an error with ResErro 0.
        Dim codigoretorno As Integer = 0
        nresult = xmlresponse.SelectSingleNode(sValue & "codigo")
        If Not IsNothing(nresult) Then
            Integer.TryParse(nresult.InnerText, codigoretorno)
            res.ResErro = codigoretorno
            ' Only a code of exactly 200 counts as success. Any other number, such as 400, is kept
            ' in ResErro with the type left as error.
            If res.ResErro = 200 Then res.ResTipo = Result.EnumResultType.success
        End If
        'Descrição
        nresult = xmlresponse.SelectSingleNode(sValue & "descResultado")
        If Not IsNothing(nresult) Then res.ResMensagem = nresult.InnerText
        'erro
        If res.ResTipo <> Result.EnumResultType.success Then
            nresult = xmlresponse.SelectSingleNode("//return/erroList")
            Dim arrnodes = xmlresponse.SelectNodes("//return/erroList")
            ' Every erroList entry is visited in document order, and each codigo or descErro
            ' overwrites the previous one. For entries with codes 10 then 20, the result ends with
            ' ResErro 20 and the last description.
            For Each nresult In arrnodes
                For Each nchild As XmlNode In nresult.ChildNodes
                    Select Case nchild.Name
                        Case "codigo"
                            codigoretorno = 0
                            Integer.TryParse(nchild.InnerText, codigoretorno)
                            res.ResErro = codigoretorno
                        Case "descErro"
                            res.ResMensagem = nchild.InnerText
                    End Select
                Next
            Next
        End If
        Return res
    End Function

    ''' <summary>
    ''' Maps one guide element into a Guia by switching on each direct child's name; unknown
    ''' children are ignored. With bSincroniza True, it also stores the guide's key data and raw
    ''' inner markup through SyncEg. ConsultaGuiasSync later rebuilds guides from that markup.
    ''' </summary>
    Private Function ExtraiResults_CommonGuia(nguia As XmlNode, bSincroniza As Boolean) As Guia
        Dim res As Guia = New Guia
        Dim nresult As XmlNode
        Dim svalor As String = String.Empty
        ' A Nothing node, as when the reply lacks return/guia, throws here; the calling operation
        ' turns that into an error result.
        For Each nresult In nguia.ChildNodes
            Select Case nresult.Name
                Case "numeroGuia"
                    res.NumeroGuia = nresult.InnerText
                Case "codigoGuia"
                    res.CodigoGuia = nresult.InnerText
                Case "url"
                    res.Url = nresult.InnerText
                Case "remetente"
                    For Each nchild As XmlNode In nresult.ChildNodes
                        Select Case nchild.Name
                            Case "codigoPostal"
                                res.Remetente.CodigoPostal = nchild.InnerText
                            Case "estabelecimento"
                                For Each nchild2 As XmlNode In nchild.ChildNodes
                                    Select Case nchild2.Name
                                        Case "codigoAPA"
                                            res.Remetente.Estabelecimento.CodigoAPA = nchild2.InnerText
                                        Case "nomeEstabelecimento"
                                            res.Remetente.Estabelecimento.NomeEstabelecimento = nchild2.InnerText
                                    End Select
                                Next
                            Case "localidade"
                                res.Remetente.Localidade = nchild.InnerText
                            Case "morada"
                                res.Remetente.Morada = nchild.InnerText
                            Case "nif"
                                res.Remetente.Nif = nchild.InnerText
                            Case "nome"
                                res.Remetente.Nome = nchild.InnerText
                            Case "tipoRemetente"
                                res.Remetente.TipoRemetente = nchild.InnerText
                        End Select
                    Next
                Case "destinatario"
                    For Each nchild As XmlNode In nresult.ChildNodes
                        Select Case nchild.Name
                            Case "codigoPostal"
                                res.Destinatario.CodigoPostal = nchild.InnerText
                            Case "estabelecimento"
                                For Each nchild2 As XmlNode In nchild.ChildNodes
                                    Select Case nchild2.Name
                                        Case "codigoAPA"
                                            res.Destinatario.Estabelecimento.CodigoAPA = nchild2.InnerText
                                        Case "nomeEstabelecimento"
                                            res.Destinatario.Estabelecimento.NomeEstabelecimento = nchild2.InnerText
                                    End Select
                                Next
                            Case "localidade"
                                res.Destinatario.Localidade = nchild.InnerText
                            Case "morada"
                                res.Destinatario.Morada = nchild.InnerText
                            Case "nif"
                                res.Destinatario.Nif = nchild.InnerText
                            Case "nome"
                                res.Destinatario.Nome = nchild.InnerText
                        End Select
                    Next
                ' Each transportadores element produces its own Transportador, so a guide with
                ' several carriers gets several list entries in document order.
                Case "transportadores"
                    Dim tr As Transportador = New Transportador
                    For Each nchild As XmlNode In nresult.ChildNodes
                        Select Case nchild.Name
                            Case "dataHoraInicioTransporte"
                                ' CDate parses in the current culture and throws on text it cannot
                                ' read, which aborts the whole parse through the caller's Catch.
                                tr.DataHoraInicioTransporte = CDate(nchild.InnerText)
                            Case "dataValidade"
                                tr.DataValidade = CDate(nchild.InnerText)
                            Case "matricula"
                                tr.Matricula = nchild.InnerText
                            Case "nif"
                                tr.Nif = nchild.InnerText
                            Case "nome"
                                tr.Nome = nchild.InnerText
                        End Select
                    Next
                    res.Transportadores.Add(tr)
                Case "residuoTransportado"
                    For Each nchild As XmlNode In nresult.ChildNodes
                        Select Case nchild.Name
                            Case "designacao"
                                res.ResiduoTransportado.Designacao = nchild.InnerText
                            Case "codigoResiduoLer"
                                res.ResiduoTransportado.CodigoResiduoLer = nchild.InnerText
                            Case "codigoOperacao"
                                res.ResiduoTransportado.CodigoOperacao = nchild.InnerText
                            Case "quantidade"
                                res.ResiduoTransportado.Quantidade = 0
                                ' Dots are turned into commas before TryParse, which uses the
                                ' current culture. This expects a comma decimal separator: 12.5
                                ' becomes 12,5. A value that fails to parse stays at the 0 set
                                ' just before.
                                svalor = nchild.InnerText.Replace(".", ",")
                                Double.TryParse(svalor, res.ResiduoTransportado.Quantidade)
                            Case "codigoGrupo"
                                res.ResiduoTransportado.CodigoGrupo = nchild.InnerText
                            Case "descricaoGrupo"
                                res.ResiduoTransportado.DescricaoGrupo = nchild.InnerText
                            Case "descricaoResiduo"
                                res.ResiduoTransportado.DescricaoResiduo = nchild.InnerText
                            Case "descricaoOperacao"
                                res.ResiduoTransportado.DescricaoOperacao = nchild.InnerText
                            Case "numPgl"
                                res.ResiduoTransportado.NumPgl = nchild.InnerText
                            Case "matricula"
                                res.ResiduoTransportado.Matricula = nchild.InnerText
                        End Select
                    Next
                Case "residuoTransportadoCorrigido"
                    For Each nchild As XmlNode In nresult.ChildNodes
                        Select Case nchild.Name
                            Case "codigoResiduoLerCorrigido"
                                res.ResiduoTransportadoCorrigido.CodigoResiduoLerCorrigido = nchild.InnerText
                            Case "codigoOperacaoCorrigido"
                                res.ResiduoTransportadoCorrigido.CodigoOperacaoCorrigido = nchild.InnerText
                            Case "quantidadeCorrigido"
                                res.ResiduoTransportadoCorrigido.QuantidadeCorrigido = 0
                                ' The corrected quantity uses the same dot-to-comma conversion and
                                ' falls back to 0 when it cannot be parsed.
                                svalor = nchild.InnerText.Replace(".", ",")
                                Double.TryParse(svalor, res.ResiduoTransportadoCorrigido.QuantidadeCorrigido)
                            Case "codigoGrupoCorrigido"
                                res.ResiduoTransportadoCorrigido.CodigoGrupoCorrigido = nchild.InnerText
                            Case "descricaoGrupo"
                                res.ResiduoTransportadoCorrigido.DescricaoGrupo = nchild.InnerText
                            Case "descricaoResiduo"
                                res.ResiduoTransportadoCorrigido.DescricaoResiduo = nchild.InnerText
                            Case "descricaoOperacao"
                                res.ResiduoTransportadoCorrigido.DescricaoOperacao = nchild.InnerText
                            Case "numPglCorrigido"
                                res.ResiduoTransportadoCorrigido.NumPglCorrigido = nchild.InnerText
                            Case "matriculaCorrigido"
                                res.ResiduoTransportadoCorrigido.MatriculaCorrigida = nchild.InnerText
                        End Select
                    Next
                Case "transporteMateriasPerigosas"
                    For Each nchild As XmlNode In nresult.ChildNodes
                        Select Case nchild.Name
                            Case "categoria"
                                res.TransporteMateriasPerigosas.Categoria = nchild.InnerText
                            Case "classe"
                                res.TransporteMateriasPerigosas.Classe = nchild.InnerText
                            Case "codigoEtiqueta"
                                res.TransporteMateriasPerigosas.CodigoEtiqueta = nchild.InnerText
                            Case "codigoRestricaoTuneis"
                                res.TransporteMateriasPerigosas.CodigoRestricaoTuneis = nchild.InnerText
                            Case "grupoEmbalagem"
                                res.TransporteMateriasPerigosas.GrupoEmbalagem = nchild.InnerText
                            Case "numeroOnu"
                                res.TransporteMateriasPerigosas.NumeroOnu = nchild.InnerText
                            Case "observacoesDois"
                                res.TransporteMateriasPerigosas.ObservacoesDois = nchild.InnerText
                            Case "observacoesUm"
                                res.TransporteMateriasPerigosas.ObservacoesUm = nchild.InnerText
                            Case "volumes"
                                res.TransporteMateriasPerigosas.Volumes = nchild.InnerText
                        End Select
                    Next
                Case "tipoProdutor"
                    res.TipoProdutor = nresult.InnerText
                Case "codigoEstado"
                    res.CodigoEstado = nresult.InnerText
                Case "descricaoEstado"
                    res.DescricaoEstado = nresult.InnerText
                Case "dataEstado"
                    res.DataEstado = nresult.InnerText
                Case "comentarioDestinatario"
                    res.ComentarioDestinatario = nresult.InnerText
                Case "comentarioRemetente"
                    res.ComentarioRemetente = nresult.InnerText
                Case "comentarioEstado"
                    res.ComentarioEstado = nresult.InnerText
                Case "dataFimTransporte"
                    res.DataFimTransporte = nresult.InnerText
                Case "pendenteAutorizacao"
                    ' CBool accepts the XML text true or false; any other text throws.
                    res.PendenteAutorizacao = CBool(nresult.InnerText)
                Case "nifIntervinienteCriacao"
                    res.NifIntervinienteCriacao = nresult.InnerText
            End Select
        Next
        ' Only guides that carry bSincroniza True are written to the store. ConsultaDetalheGuia
        ' and ConsultaGuiasSync pass False.
        If bSincroniza Then
            'atualiza dados sincro
            SyncEg.SincronizarGuia(res.NumeroGuia, res.Url, res.Remetente.Nif, res.NumeroGuia.Substring(2, 4), res.CodigoEstado, res.DataEstado, CInt(res.PendenteAutorizacao), nguia.InnerXml)
        End If
        Return res
    End Function

    ' Fim Funcoes comuns parse xml

    Private Function ExtraiResults_ConsultaEstabelecimentos(xmlresponse As XmlDocument) As ConsultaEstabelecimentosResult

        'variáveis
        Dim res As ConsultaEstabelecimentosResult = New ConsultaEstabelecimentosResult
        Dim resfinal As Result
        Dim nresult As XmlNode
        Dim lsNodes As XmlNodeList
        Dim estab As EstabelecimentoGuia
        ' The service result comes first. The establishment data is read only when that result is
        ' success, so an error reply returns an empty list.
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then

            nresult = xmlresponse.SelectSingleNode("//return/nif")
            If Not IsNothing(nresult) Then
                res.Nif = nresult.InnerText
            End If

            nresult = xmlresponse.SelectSingleNode("//return/nome")
            If Not IsNothing(nresult) Then
                res.Nome = nresult.InnerText
            End If

            ' Each estabelecimentos element becomes one EstabelecimentoGuia. An autorizaEmissao
            ' text that CBool cannot convert throws and is reported by ConsultaEstabelecimentos.
            lsNodes = xmlresponse.SelectNodes("//return/estabelecimentos")
            For Each nresult In lsNodes
                estab = New EstabelecimentoGuia
                For Each nchild In nresult.ChildNodes
                    Select Case nchild.Name
                        Case "autorizaEmissao"
                            estab.AutorizaEmissao = CBool(nchild.InnerText)
                        Case "codPostalSede"
                            estab.CodPostalSede = nchild.InnerText
                        Case "codigoApa"
                            estab.CodigoApa = nchild.InnerText
                        Case "localidadeSede"
                            estab.LocalidadeSede = nchild.InnerText
                        Case "moradaSede"
                            estab.MoradaSede = nchild.InnerText
                        Case "nif"
                            estab.Nif = nchild.InnerText
                        Case "nome"
                            estab.Nome = nchild.InnerText
                    End Select
                Next
                res.Estabelecimentos.Add(estab)
            Next
        End If

        Return res
    End Function

    Private Function ExtraiResults_ConsultaDadosTransportador(xmlresponse As XmlDocument) As ConsultaDadosTransportadorResult

        'variáveis
        Dim res As ConsultaDadosTransportadorResult = New ConsultaDadosTransportadorResult
        Dim resfinal As Result
        Dim nresult As XmlNode
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then

            ' The carrier fields are searched anywhere in the document under a transportador
            ' element, not under return as in the other parsers.
            nresult = xmlresponse.SelectSingleNode("//transportador/nif")
            If Not IsNothing(nresult) Then
                res.Nif = nresult.InnerText
            End If

            nresult = xmlresponse.SelectSingleNode("//transportador/nome")
            If Not IsNothing(nresult) Then
                res.Nome = nresult.InnerText
            End If

        End If

        Return res
    End Function

    Private Function ExtraiResults_ConsultaLocaisRecolhaRetoma(xmlresponse As XmlDocument) As ConsultaLocaisRecolhaResult

        'variáveis
        Dim res As ConsultaLocaisRecolhaResult = New ConsultaLocaisRecolhaResult
        Dim resfinal As Result
        Dim nresult As XmlNode
        Dim lsNodes As XmlNodeList
        Dim localRecolha As LocalRecolhaRetomaGuia
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            nresult = xmlresponse.SelectSingleNode("//return/nif")
            If Not IsNothing(nresult) Then
                res.Nif = nresult.InnerText
            End If

            nresult = xmlresponse.SelectSingleNode("//return/nome")
            If Not IsNothing(nresult) Then
                res.Nome = nresult.InnerText
            End If

            ' Latitude and longitude are copied as text with no numeric parsing, so their format
            ' is whatever the service sent.
            lsNodes = xmlresponse.SelectNodes("//return/locaisRecolhaRetoma")
            For Each nresult In lsNodes
                localRecolha = New LocalRecolhaRetomaGuia
                For Each nchild In nresult.ChildNodes
                    Select Case nchild.Name
                        Case "codigoAPA"
                            localRecolha.CodigoAPA = nchild.InnerText
                        Case "codigoFluxo"
                            localRecolha.CodigoFluxo = nchild.InnerText
                        Case "codigoInterno"
                            localRecolha.CodigoInterno = nchild.InnerText
                        Case "codigoPostal"
                            localRecolha.CodigoPostal = nchild.InnerText
                        Case "codigoTipoPonto"
                            localRecolha.CodigoTipoPonto = nchild.InnerText
                        Case "descricao"
                            localRecolha.Descricao = nchild.InnerText
                        Case "latitude"
                            localRecolha.Latitude = nchild.InnerText
                        Case "localidade"
                            localRecolha.Localidade = nchild.InnerText
                        Case "longitude"
                            localRecolha.Longitude = nchild.InnerText
                        Case "morada"
                            localRecolha.Morada = nchild.InnerText
                        Case "nif"
                            localRecolha.Nif = nchild.InnerText
                    End Select
                Next
                res.LocaisRecolha.Add(localRecolha)
            Next
        End If

        Return res
    End Function

    Private Function ExtraiResults_ConsultaGuias(xmlresponse As XmlDocument) As ConsultaGuiasOutput
        'variáveis
        Dim res As ConsultaGuiasOutput = New ConsultaGuiasOutput
        Dim resfinal As Result
        Dim nresult As XmlNode
        Dim lsNodes As XmlNodeList
        Dim lsguia As Guia
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            ' Each page counter is reset to 0 before TryParse, so a counter that is present but
            ' not numeric reads as 0. A missing counter keeps the output's initial value.
            nresult = xmlresponse.SelectSingleNode("//return/numeroPagina")
            If Not IsNothing(nresult) Then
                res.NumeroPagina = 0
                Integer.TryParse(nresult.InnerText, res.NumeroPagina)
            End If

            nresult = xmlresponse.SelectSingleNode("//return/numeroTotal")
            If Not IsNothing(nresult) Then
                res.NumeroTotal = 0
                Integer.TryParse(nresult.InnerText, res.NumeroTotal)
            End If

            nresult = xmlresponse.SelectSingleNode("//return/numeroTotalPaginas")
            If Not IsNothing(nresult) Then
                res.NumeroTotalPaginas = 0
                Integer.TryParse(nresult.InnerText, res.NumeroTotalPaginas)
            End If
            ' Every guias element is parsed with bSincroniza True, so each search result is also
            ' written to the local store.
            lsNodes = xmlresponse.SelectNodes("//return/guias")
            For Each nresult In lsNodes
                lsguia = ExtraiResults_CommonGuia(nresult, True)
                res.Guias.Add(lsguia)
            Next
        End If

        Return res
    End Function

    Private Function ExtraiResults_EmitirGuia(xmlresponse As XmlDocument) As EmitirGuiaOutput
        Dim res As EmitirGuiaOutput = New EmitirGuiaOutput
        Dim resfinal As Result
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            ' A success reply without return/guia leaves nresult Nothing; ExtraiResults_CommonGuia
            ' then throws, and EmitirGuia reports it.
            Dim nresult As XmlNode = xmlresponse.SelectSingleNode("//return/guia")
            res.Guia = ExtraiResults_CommonGuia(nresult, True)
        End If
        Return res
    End Function

    Private Function ExtraiResults_CorrigirGuia(xmlresponse As XmlDocument) As CorrigirGuiaOutput
        Dim res As CorrigirGuiaOutput = New CorrigirGuiaOutput
        Dim resfinal As Result
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            Dim nresult As XmlNode = xmlresponse.SelectSingleNode("//return/guia")
            res.Guia = ExtraiResults_CommonGuia(nresult, True)
        End If
        Return res
    End Function

    Private Function ExtraiResults_AceitarGuia(xmlresponse As XmlDocument) As AceitarGuiaOutput
        Dim res As AceitarGuiaOutput = New AceitarGuiaOutput
        Dim resfinal As Result
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            Dim nresult As XmlNode = xmlresponse.SelectSingleNode("//return/guia")
            res.Guia = ExtraiResults_CommonGuia(nresult, True)
        End If
        Return res
    End Function

    Private Function ExtraiResults_AnularGuia(xmlresponse As XmlDocument) As AnularGuiaOutput
        Dim res As AnularGuiaOutput = New AnularGuiaOutput
        Dim resfinal As Result
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            Dim nresult As XmlNode = xmlresponse.SelectSingleNode("//return/guia")
            res.Guia = ExtraiResults_CommonGuia(nresult, True)
        End If
        Return res
    End Function

    Private Function ExtraiResults_AutorizarGuia(xmlresponse As XmlDocument) As AutorizarGuiaOutput
        Dim res As AutorizarGuiaOutput = New AutorizarGuiaOutput
        Dim resfinal As Result
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            Dim nresult As XmlNode = xmlresponse.SelectSingleNode("//return/guia")
            res.Guia = ExtraiResults_CommonGuia(nresult, True)
        End If
        Return res
    End Function

    Private Function ExtraiResults_RejeitarGuia(xmlresponse As XmlDocument) As RejeitarGuiaOutput
        Dim res As RejeitarGuiaOutput = New RejeitarGuiaOutput
        Dim resfinal As Result
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            Dim nresult As XmlNode = xmlresponse.SelectSingleNode("//return/guia")
            res.Guia = ExtraiResults_CommonGuia(nresult, True)
        End If
        Return res
    End Function

    Private Function ExtraiResults_ConfirmarCorrecaoGuia(xmlresponse As XmlDocument) As ConfirmarCorrecaoGuiaOutput
        Dim res As ConfirmarCorrecaoGuiaOutput = New ConfirmarCorrecaoGuiaOutput
        Dim resfinal As Result
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            Dim nresult As XmlNode = xmlresponse.SelectSingleNode("//return/guia")
            res.Guia = ExtraiResults_CommonGuia(nresult, True)
        End If
        Return res
    End Function

    Private Function ExtraiResults_NegarCorrecaoGuia(xmlresponse As XmlDocument) As NegarCorrecaoGuiaOutput
        Dim res As NegarCorrecaoGuiaOutput = New NegarCorrecaoGuiaOutput
        Dim resfinal As Result
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            Dim nresult As XmlNode = xmlresponse.SelectSingleNode("//return/guia")
            res.Guia = ExtraiResults_CommonGuia(nresult, True)
        End If
        Return res
    End Function

    Private Function ExtraiResults_ConsultaDetalheGuia(xmlresponse As XmlDocument) As ConsultaGuiaDetalheOutput
        Dim res As ConsultaGuiaDetalheOutput = New ConsultaGuiaDetalheOutput
        Dim resfinal As Result
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            Dim nresult As XmlNode = xmlresponse.SelectSingleNode("//return/guia")
            ' Passing False keeps a detail lookup from writing to the local store, unlike every
            ' other guide operation.
            res.Guia = ExtraiResults_CommonGuia(nresult, False)
        End If
        Return res
    End Function

    Private Function ExtraiResults_AssociarGuia(xmlresponse As XmlDocument) As AssociarGuiaOutput
        Dim res As AssociarGuiaOutput = New AssociarGuiaOutput
        Dim resfinal As Result
        resfinal = ExtraiResults_CommonResult(xmlresponse)
        res.ResTipo = resfinal.ResTipo
        res.ResErro = resfinal.ResErro
        res.ResMensagem = resfinal.ResMensagem
        If resfinal.ResTipo = Result.EnumResultType.success Then
            Dim nresult As XmlNode = xmlresponse.SelectSingleNode("//return/guia")
            res.Guia = ExtraiResults_CommonGuia(nresult, True)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Reverses Encripta character by character. Each character code is lowered by 5, turned back
    ''' into a character, then lowered by 8, a total of 13. For example, "4" (52) gives 47, then 39,
    ''' which is an apostrophe. Empty or Nothing input gives an empty string, because Len returns 0
    ''' and the loop does not run.
    ''' </summary>
    Function Desencripta(texto As String) As String

        Dim Caracter As String = ""
        Dim Pass As String = ""

        Dim longcont As Integer = Len(texto)

        For j = 1 To longcont
            Caracter = Mid(texto, j, 1)
            ' Caracter is a String used to hold numbers too: Asc returns an Integer that is stored
            ' as its text, and the subtraction converts it back, relying on Visual Basic's
            ' implicit conversions.
            Caracter = Asc(Caracter)
            Caracter = Caracter - 10 + 5
            ' Chr needs a code that is in range. A character whose code is below 13 would drive
            ' the value negative and make Chr throw.
            Caracter = Chr(Caracter)
            Caracter = Asc(Caracter)
            Caracter = Caracter - 10 + 2
            Caracter = Chr(Caracter)
            Pass = Pass & Caracter
        Next j

        Desencripta = Pass

    End Function

    ''' <summary>
    ''' Raises each character code by 5 and then by 8, the exact inverse of Desencripta. For
    ''' example, "A" (65) becomes 70, then 78, which is "N". Desencripta then turns "N" back into
    ''' "A".
    ''' </summary>
    Function Encripta(Valor As String) As String

        Dim Caracter As String = ""
        Dim Pass As String = ""

        Dim longcont As Integer = Len(Valor)

        For j = 1 To longcont
            Caracter = Mid(Valor, j, 1)
            Caracter = Asc(Caracter)
            Caracter = Caracter + 10 - 5
            Caracter = Chr(Caracter)
            Caracter = Asc(Caracter)
            Caracter = Caracter + 10 - 2
            Caracter = Chr(Caracter)
            Pass = Pass & Caracter
        Next j

        Return Pass
    End Function

End Class
