''' <summary>
''' Plain data classes for a guide service: request and response shapes with no logic beyond one
''' constructor. Each operation pairs an input class, which names a guide by IdentificadorGuia or a
''' taxpayer number, with an output class that inherits Result and usually carries a Guia. Guia and
''' GuiaInput create their nested parts when constructed, so a caller can fill a fresh object in
''' place without creating those parts itself. The input shapes are slimmer than the output shapes:
''' outputs add names, descriptions and Date-typed times that inputs hold as strings or leave out.
''' </summary>
Public Class ConsultaLocaisRecolhaResult
    Inherits Result
    Public LocaisRecolha As List(Of LocalRecolhaRetomaGuia)
    ''' <summary>
    ''' Starts as a success with no error code, empty text and an empty list, so a result that
    ''' is never filled still reads as an empty success and LocaisRecolha can be enumerated
    ''' without a null check.
    ''' </summary>
    Sub New()
        ResTipo = Result.EnumResultType.success
        ResErro = 0
        ResMensagem = ""
        Nif = ""
        Nome = ""
        LocaisRecolha = New List(Of LocalRecolhaRetomaGuia)
    End Sub
    ''' <summary>
    ''' Nif and Nome are fields that the constructor sets to empty strings, so they start as ""
    ''' rather than Nothing, unlike the same-named properties on ConsultaEstabelecimentosResult and
    ''' ConsultaDadosTransportadorResult.
    ''' </summary>
    Public Nif As String
    Public Nome As String
End Class

''' <summary>
''' The full record of a collection place. LocalRecolhaRetoma further down keeps only CodigoInterno
''' and Descricao, so the other fields are lost if one is copied into the other.
''' </summary>
Public Class LocalRecolhaRetomaGuia
    Public Property CodigoAPA As String
    Public Property CodigoFluxo As String
    Public Property CodigoInterno As String
    Public Property CodigoPostal As String
    Public Property CodigoTipoPonto As String
    Public Property Descricao As String
    ''' <summary>
    ''' Coordinates are held as text. Nothing here parses them or checks that they are numbers.
    ''' </summary>
    Public Property Latitude As String
    Public Property Localidade As String
    Public Property Longitude As String
    Public Property Morada As String
    Public Property Nif As String
End Class

''' <summary>
''' Guides are named by the NumeroGuia and CodigoVerificacao pair. The other per-guide inputs below
''' use the same IdentificadorGuia shape.
''' </summary>
Public Class ConsultaGuiaDetalheInput
    ''' <summary>
    ''' Each input gets its own identifier, so setting it never changes another input's.
    ''' </summary>
    Public Property IdGuia As New IdentificadorGuia
End Class

Public Class ConsultaGuiaDetalheOutput
    Inherits Result
    ''' <summary>
    ''' A field rather than a property, unlike the Guia members on the other outputs. It still gets
    ''' a new, fully built Guia for each instance.
    ''' </summary>
    Public Guia As New Guia
End Class

Public Class CorrigirGuiaInput
    Public Property NifInterveniente As String
    Public Property IdGuia As New IdentificadorGuia
    Public Property DadosCorrigidos As New DadosCorrigidos
    ''' <summary>
    ''' Held as a string, so this class enforces no date format.
    ''' </summary>
    Public Property DataHoraFimTransporte As String
End Class

Public Class CorrigirGuiaOutput
    Inherits Result
    Public Property Guia As New Guia
End Class

''' <summary>
''' The editable subset of the waste data. Each field except ComentarioDestinatario has a
''' counterpart in ResiduoCorrigido with a Corrigido suffix. There is no Matricula here, although
''' ResiduoCorrigido has MatriculaCorrigida.
''' </summary>
Public Class DadosCorrigidos
    Public Property CodigoResiduoLer As String
    Public Property CodigoOperacao As String
    ''' <summary>
    ''' A Double defaults to 0, so an unset corrected quantity cannot be told apart from an
    ''' explicit zero.
    ''' </summary>
    Public Property Quantidade As Double
    Public Property CodigoGrupo As String
    Public Property NumPgl As String
    Public Property ComentarioDestinatario As String
End Class

''' <summary>
''' Both parts start as Nothing, so an input whose IdGuia is never filled still sends an identifier
''' object, but with no values in it.
''' </summary>
Public Class IdentificadorGuia
    Public Property NumeroGuia As String
    Public Property CodigoVerificacao As String
End Class

Public Class EmitirGuiaInput
    Public Property NifInterveniente As String
    Public Property Guia As New GuiaInput
    ''' <summary>
    ''' Held as a free string; no values are checked here.
    ''' </summary>
    Public Property TipoInterveniente As String
End Class

Public Class EmitirGuiaOutput
    Inherits Result
    Public Property Guia As New Guia
End Class

''' <summary>
''' Every nested object and the carrier list are created per instance, so a new guide has no
''' null parts unless a caller assigns Nothing. PendenteAutorizacao and PdfOk start as False.
''' </summary>
Public Class Guia
    Public Property NumeroGuia As String
    Public Property CodigoGuia As String
    Public Property Url As String
    Public Property Remetente As New Remetente
    ''' <summary>
    ''' DestinatarioGuia inherits everything from Remetente, so the recipient also has
    ''' TipoRemetente, Estabelecimento and LocalRecolhaRetoma.
    ''' </summary>
    Public Property Destinatario As New DestinatarioGuia
    Public Property Transportadores As New List(Of Transportador)
    Public Property ResiduoTransportado As New Residuo
    ''' <summary>
    ''' Every guide is built with this object, so whether it is Nothing says nothing about a
    ''' correction having been made. Only its field values can show that.
    ''' </summary>
    Public Property ResiduoTransportadoCorrigido As New ResiduoCorrigido
    Public Property TransporteMateriasPerigosas As New TransporteMateriasPerigosas
    Public Property TipoProdutor As String
    Public Property CodigoEstado As String
    Public Property DescricaoEstado As String
    ''' <summary>
    ''' Dates on Guia are strings, while Transportador holds its times as Date. Code that moves
    ''' values between the two has to convert them.
    ''' </summary>
    Public Property DataEstado As String
    Public Property ComentarioDestinatario As String
    Public Property ComentarioRemetente As String
    Public Property ComentarioEstado As String
    ''' <summary>
    ''' True and False here correspond to -1 and 0 in ConsultaGuiasInputEx.PendentesAutorizacao.
    ''' </summary>
    Public Property PendenteAutorizacao As Boolean
    Public Property DataFimTransporte As String
    Public Property NifIntervinienteCriacao As String
    Public Property PdfOk As Boolean
End Class

''' <summary>
''' Extends TransporteMateriasPerigosasInput with Categoria, Classe, CodigoEtiqueta and
''' CodigoRestricaoTuneis, which the input shape cannot carry.
''' </summary>
Public Class TransporteMateriasPerigosas
    Public Property Categoria As String
    Public Property Classe As String
    Public Property CodigoEtiqueta As String
    Public Property CodigoRestricaoTuneis As String
    Public Property GrupoEmbalagem As String
    Public Property NumeroOnu As String
    Public Property ObservacoesDois As String
    Public Property ObservacoesUm As String
    Public Property Volumes As String
End Class

Public Class ConsultaEstabelecimentosInput
    Public Property NifInterveniente As String
    Public Property CodigoApa As String
End Class

Public Class ConsultaEstabelecimentosResult
    Inherits Result
    Public Property Nif As String
    Public Property Nome As String
    Public Property Estabelecimentos As New List(Of EstabelecimentoGuia)
End Class

Public Class EstabelecimentoGuia
    ''' <summary>
    ''' A Boolean defaults to False, so an establishment built without this flag reads as not
    ''' authorizing issue.
    ''' </summary>
    Public Property AutorizaEmissao As Boolean
    Public Property CodigoApa As String
    Public Property CodPostalSede As String
    Public Property LocalidadeSede As String
    Public Property MoradaSede As String
    Public Property Nif As String
    Public Property Nome As String
End Class

Public Class ConsultaDadosTransportadorInput
    Public Property Nif As String
End Class

Public Class ConsultaDadosTransportadorResult
    Inherits Result
    Public Property Nif As String
    Public Property Nome As String
End Class

Public Class ConsultaLocaisRecolhaInput
    Public Property Nif As String
    Public Property CodigoAPA As String
    Public Property CodigoInterno As String
End Class

''' <summary>
''' PendentesAutorizacao is a Boolean, so this shape can only ask for pending or non-pending guides.
''' The "all" choice exists only in ConsultaGuiasInputEx. NumeroElementos starts at 0 while the page
''' is a string.
''' </summary>
Public Class ConsultaGuiasInput
    Public Property CodApaEstabelecimento As String
    Public Property CodigoEstado As String
    Public Property CodInternoLocalRecolhaRetoma As String
    Public Property DataEstado As String
    Public Property Interveniente As String
    Public Property NifInterveniente As String
    Public Property NumeroElementos As Integer
    Public Property PaginaPesquisar As String
    Public Property PendentesAutorizacao As Boolean
End Class

''' <summary>
''' The query on the local sync table. PendentesAutorizacao is -2 for all guides, -1 for those
''' pending authorization and 0 for those that are not.
''' </summary>
Public Class ConsultaGuiasInputEx
    Public Property CodApaEstabelecimento As String
    Public Property CodigoEstado As String
    Public Property CodInternoLocalRecolhaRetoma As String
    Public Property DataEstado As String
    Public Property Interveniente As String
    Public Property NifInterveniente As String
    Public Property NumeroElementos As Integer
    Public Property PaginaPesquisar As String
    ''' <summary>
    ''' In Visual Basic, CInt(True) is -1 and CInt(False) is 0, so the Boolean from
    ''' ConsultaGuiasInput converts straight into the pending and non-pending codes, and -2 lies
    ''' outside that range. For example, a new instance left unset holds 0 and so selects only
    ''' guides that are not pending, not all guides.
    ''' </summary>
    Public Property PendentesAutorizacao As Integer
End Class

''' <summary>
''' A new output reports page 0 of 0 with a total of 0 and an empty Guias list, which matches an
''' empty result set.
''' </summary>
Public Class ConsultaGuiasOutput
    Inherits Result
    Public Property NumeroPagina As Integer
    Public Property NumeroTotal As Integer
    Public Property NumeroTotalPaginas As Integer
    Public Property Guias As New List(Of Guia)
End Class

Public Class AceitarGuiaInput
    Public Property NifInterveniente As String
    Public Property IdGuia As New IdentificadorGuia
    ''' <summary>
    ''' Held as a string, like the same field on CorrigirGuiaInput.
    ''' </summary>
    Public Property DataHoraFimTransporte As String
End Class

Public Class AceitarGuiaOutput
    Inherits Result
    Public Property Guia As New Guia
End Class

Public Class AnularGuiaInput
    Public Property NifInterveniente As String
    Public Property IdGuia As New IdentificadorGuia
    ''' <summary>
    ''' Free text. Its length and content are not checked here.
    ''' </summary>
    Public Property Observacoes As String
End Class

Public Class AnularGuiaOutput
    Inherits Result
    Public Property Guia As New Guia
End Class

Public Class AutorizarGuiaInput
    Public Property NifInterveniente As String
    Public Property IdGuia As New IdentificadorGuia
End Class

Public Class AutorizarGuiaOutput
    Inherits Result
    Public Property Guia As New Guia
End Class

Public Class ConfirmarCorrecaoGuiaInput
    Public Property NifInterveniente As String
    Public Property IdGuia As New IdentificadorGuia
End Class

Public Class ConfirmarCorrecaoGuiaOutput
    Inherits Result
    Public Property Guia As New Guia
End Class

Public Class AssociarGuiaInput
    Public Property NifInterveniente As String
    Public Property IdGuia As New IdentificadorGuia
    ''' <summary>
    ''' Unlike IdGuia, the associated guide is named by its number alone, with no verification code.
    ''' </summary>
    Public Property NumeroGuiaAssociada As String
End Class

Public Class AssociarGuiaOutput
    Inherits Result
    Public Property Guia As New Guia
End Class

''' <summary>
''' The guide as it is sent to be issued. Every part and the carrier list exist from construction,
''' because the wrapper fills them in place.
''' </summary>
Public Class GuiaInput
    Public Property Remetente As New RemetenteInput
    Public Property Destinatario As New DestinatarioGuiaInput
    Public Property Transportadores As New List(Of TransportadorInput)
    Public Property ResiduoTransportado As New ResiduoInput
    Public Property TransporteMateriasPerigosas As New TransporteMateriasPerigosasInput
    Public Property TipoProdutor As String
End Class

Public Class RemetenteInput
    Public Property Nif As String
    ''' <summary>
    ''' The input sender has a flat CodigoApaEstabelecimento and CodigoLocal, where the output
    ''' Remetente nests them in Estabelecimento and LocalRecolhaRetoma objects that also carry
    ''' names.
    ''' </summary>
    Public Property TipoRemetente As String
    Public Property CodigoApaEstabelecimento As String
    Public Property Morada As String
    Public Property CodigoPostal As String
    Public Property Localidade As String
    Public Property CodigoLocal As String
End Class

Public Class DestinatarioGuiaInput
    Public Property Nif As String
    Public Property CodigoApa As String
End Class

''' <summary>
''' NumeroOrdem defaults to 0 when unset. The output Transportador has no such field, and its start
''' time is a Date rather than this string.
''' </summary>
Public Class TransportadorInput
    Public Property DataHoraInicioTransporte As String
    Public Property Matricula As String
    Public Property Nif As String
    Public Property NumeroOrdem As Integer
End Class

''' <summary>
''' Residuo adds DescricaoGrupo, DescricaoResiduo and DescricaoOperacao to this shape. The input
''' carries only codes.
''' </summary>
Public Class ResiduoInput
    Public Property Designacao As String
    Public Property CodigoResiduoLer As String
    Public Property CodigoOperacao As String
    Public Property Quantidade As Double
    Public Property CodigoGrupo As String
    Public Property NumPgl As String
    Public Property Matricula As String
End Class

Public Class TransporteMateriasPerigosasInput
    Public Property GrupoEmbalagem As String
    Public Property NumeroOnu As String
    Public Property ObservacoesDois As String
    Public Property ObservacoesUm As String
    Public Property Volumes As String
End Class

Public Class Remetente
    Public Property CodigoPostal As String
    Public Property Estabelecimento As New Estabelecimento
    Public Property LocalRecolhaRetoma As New LocalRecolhaRetoma
    Public Property Localidade As String
    Public Property Morada As String
    Public Property Nif As String
    Public Property Nome As String
    Public Property TipoRemetente As String
End Class

''' <summary>
''' Adds no members, so code written for Remetente handles a recipient unchanged.
''' </summary>
Public Class DestinatarioGuia
    Inherits Remetente
End Class

Public Class Estabelecimento
    Public Property CodigoAPA As String
    Public Property NomeEstabelecimento As String
End Class

Public Class LocalRecolhaRetoma
    Public Property CodigoInterno As String
    Public Property Descricao As String
End Class

Public Class Transportador
    ''' <summary>
    ''' Unset Date values hold Date.MinValue, not Nothing, so a missing time cannot be told from
    ''' that value.
    ''' </summary>
    Public Property DataHoraInicioTransporte As Date
    Public Property DataValidade As Date
    Public Property Matricula As String
    Public Property Nif As String
    Public Property Nome As String
End Class

Public Class Residuo
    Public Property Designacao As String
    Public Property CodigoResiduoLer As String
    Public Property CodigoOperacao As String
    Public Property Quantidade As Double
    Public Property CodigoGrupo As String
    Public Property DescricaoGrupo As String
    Public Property DescricaoResiduo As String
    Public Property DescricaoOperacao As String
    Public Property NumPgl As String
    Public Property Matricula As String
End Class

''' <summary>
''' The three description fields keep their plain names without the Corrigido suffix, matching those
''' on Residuo.
''' </summary>
Public Class ResiduoCorrigido
    Public Property CodigoResiduoLerCorrigido As String
    Public Property CodigoOperacaoCorrigido As String
    Public Property QuantidadeCorrigido As Double
    Public Property CodigoGrupoCorrigido As String
    Public Property DescricaoGrupo As String
    Public Property DescricaoResiduo As String
    Public Property DescricaoOperacao As String
    Public Property NumPglCorrigido As String
    Public Property MatriculaCorrigida As String
End Class
