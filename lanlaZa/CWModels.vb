Imports System.Runtime.InteropServices

''' <summary>
''' AutoDual builds a class interface from the member order, so adding, removing or reordering
''' members here or in any class below changes what compiled COM clients bind to.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWTransporteMateriasPerigosas
    ''' <summary>
    ''' Categoria, Classe, CodigoEtiqueta and CodigoRestricaoTuneis exist only on this output type.
    ''' CWTransporteMateriasPerigosasInput carries only the UN number, packing group, the two
    ''' observation lines and the volumes.
    ''' </summary>
    Public Property Categoria As String

    Public Property Classe As String

    Public Property CodigoEtiqueta As String

    Public Property CodigoRestricaoTuneis As String

    Public Property GrupoEmbalagem As String

    Public Property NumeroOnu As String

    Public Property ObservacoesDois As String

    Public Property ObservacoesUm As String

    ''' <summary>
    ''' Volumes is a String here and in the input type. A count therefore travels as text, and a
    ''' client that needs a number has to parse it.
    ''' </summary>
    Public Property Volumes As String

End Class

''' <summary>
''' Corrected counterpart of CWResiduo, returned as CWGuia.ResiduoTransportadoCorrigido alongside
''' the original ResiduoTransportado. It keeps the codes, descriptions and plate but has no
''' Designacao.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWResiduoCorrigido

    Public Property CodigoGrupoCorrigido As String

    Public Property CodigoOperacaoCorrigido As String

    Public Property CodigoResiduoLerCorrigido As String

    Public Property DescricaoGrupo As String

    Public Property DescricaoOperacao As String

    Public Property DescricaoResiduo As String

    Public Property NumPglCorrigido As String

    ''' <summary>
    ''' Reads 0 when not set, the same as a real zero quantity.
    ''' </summary>
    Public Property QuantidadeCorrigido As Double

    ''' <summary>
    ''' This one ends in Corrigida, while the other corrected fields end in Corrigido, so a client
    ''' binding by name must use this exact spelling.
    ''' </summary>
    Public Property MatriculaCorrigida As String

End Class

''' <summary>
''' Output form of the waste. Compared with CWResiduoInput it adds DescricaoGrupo, DescricaoResiduo
''' and DescricaoOperacao next to the codes, which the input side never sends.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWResiduo
    Public Property Designacao As String

    Public Property CodigoResiduoLer As String

    Public Property CodigoOperacao As String

    ''' <summary>
    ''' A Double, so an unset quantity reads 0, just as QuantidadeCorrigido does.
    ''' </summary>
    Public Property Quantidade As Double

    Public Property CodigoGrupo As String

    Public Property DescricaoGrupo As String

    Public Property DescricaoResiduo As String

    Public Property DescricaoOperacao As String

    Public Property NumPgl As String

    Public Property Matricula As String

End Class

''' <summary>
''' Output form of a carrier. CWTransportadorInput sends the transport start as a String, but this
''' type returns it as a Date.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWTransportador

    ''' <summary>
    ''' Date is a value type, so an unset start or validity date reads as the minimum Date, never
    ''' Nothing.
    ''' </summary>
    Public Property DataHoraInicioTransporte As Date

    Public Property DataValidade As Date

    Public Property Matricula As String

    Public Property Nif As String

    Public Property Nome As String

End Class

''' <summary>
''' Adds no members, so it has the same fields and constructor as CWRemetente.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWDestinatarioGuia
    Inherits CWRemetente

End Class

''' <summary>
''' Output form of the sender, and through CWDestinatarioGuia of the recipient as well.
''' CWRemetenteInput gives the establishment and the local code as flat strings, while this type
''' holds the establishment and the pickup point as nested objects.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWRemetente

    Public Property CodigoPostal As String

    Public Property Estabelecimento As CWEstabelecimento

    Public Property LocalRecolhaRetoma As CWLocalRecolhaRetoma

    Public Property Localidade As String

    Public Property Morada As String

    Public Property Nif As String

    Public Property Nome As String

    Public Property TipoRemetente As String

    ''' <summary>
    ''' Nested objects are created up front so a COM client can set their fields directly. A client
    ''' can still assign Nothing, so code reading these properties should not assume they are set.
    ''' </summary>
    Public Sub New()
        Estabelecimento = New CWEstabelecimento
        LocalRecolhaRetoma = New CWLocalRecolhaRetoma
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWEstabelecimento

    Public Property CodigoAPA As String

    Public Property NomeEstabelecimento As String

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWLocalRecolhaRetoma

    Public Property CodigoInterno As String

    Public Property Descricao As String

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWEmitirGuiaInput

    Public Property NifInterveniente As String

    Public Property Guia As CWGuiaInput

    Public Property TipoInterveniente As String

    ''' <summary>
    ''' Created here so a new request already carries a guide for the client to fill.
    ''' </summary>
    Public Sub New()
        Guia = New CWGuiaInput
    End Sub

End Class

''' <summary>
''' Like every class here whose name ends in Output, it inherits CWResult, so the outcome fields
''' come from the base and this class adds only the guide.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWEmitirGuiaOutput
    Inherits CWResult

    Public Property Guia As CWGuia

    ''' <summary>
    ''' Visual Basic runs CWResult's parameterless constructor before this body. A new output
    ''' therefore already reads success, an empty message and error 0 before Guia is created.
    ''' Because Guia is never Nothing on a fresh object, its presence alone says nothing about the
    ''' outcome.
    ''' </summary>
    Public Sub New()
        Guia = New CWGuia
    End Sub

End Class

''' <summary>
''' Input shape of a guide. Compared with CWGuia it has no number, code, state, dates or comments,
''' and it carries one carrier object instead of a CWLst.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWGuiaInput

#Region "Properties"

    Public Property Remetente As CWRemetenteInput

    ''' <summary>
    ''' Only Nif and CodigoApa are sent for the recipient. The returned CWDestinatarioGuia, by
    ''' contrast, has the full address and nested objects inherited from CWRemetente.
    ''' </summary>
    Public Property Destinatario As CWDestinatarioGuiaInput

    ''' <summary>
    ''' Holds a single CWTransportadorInput, not a collection.
    ''' </summary>
    Public Property Transportadores As CWTransportadorInput

    Public Property ResiduoTransportado As CWResiduoInput

    Public Property TransporteMateriasPerigosas As CWTransporteMateriasPerigosasInput

    Public Property TipoProdutor As String

#End Region

#Region "Constructors"

    ''' <summary>
    ''' After construction every part of the guide exists. In an empty request each nested object
    ''' still has Nothing strings.
    ''' </summary>
    Public Sub New()
        Remetente = New CWRemetenteInput
        Destinatario = New CWDestinatarioGuiaInput
        Transportadores = New CWTransportadorInput
        ResiduoTransportado = New CWResiduoInput
        TransporteMateriasPerigosas = New CWTransporteMateriasPerigosasInput
    End Sub

#End Region

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWRemetenteInput

#Region "Properties"

    Public Property Nif As String

    Public Property TipoRemetente As String

    ''' <summary>
    ''' The establishment is given by its APA code alone, as a plain string, instead of the
    ''' CWEstabelecimento object used on output.
    ''' </summary>
    Public Property CodigoApaEstabelecimento As String

    Public Property Morada As String

    Public Property CodigoPostal As String

    Public Property Localidade As String

    ''' <summary>
    ''' Also a plain string; on output the pickup point comes back as a CWLocalRecolhaRetoma object.
    ''' </summary>
    Public Property CodigoLocal As String

#End Region

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWDestinatarioGuiaInput

#Region "Properties"

    Public Property Nif As String

    Public Property CodigoApa As String

#End Region

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWResult

    ''' <summary>
    ''' The values are fixed explicitly. Because success is 0, an enum field that was never assigned
    ''' would also read success. Error needs brackets because it is a Visual Basic keyword.
    ''' </summary>
    Public Enum EnumResultType
        success = 0
        [error] = 1
        warning = 2
    End Enum

    Public Property ResTipo As EnumResultType

    Public Property ResMensagem As String

    Public Property ResErro As Int64

    Public Sub New()
        ResTipo = EnumResultType.success
        ' A fresh result's message is an empty string, not Nothing.
        ResMensagem = String.Empty
        ' Int64, wider than the Integer counters elsewhere. The constructor's 0 together with
        ' success is the starting state of every result.
        ResErro = 0
    End Sub

End Class

''' <summary>
''' A list a COM client can walk. The wrapper adds each item with List.Add(item, Nothing).
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWLst

    ''' <summary>
    ''' This is Microsoft.VisualBasic.Collection, which indexes from 1, not 0. Items are added with
    ''' a Nothing key, so they can be reached only by position or enumeration, never by key. Items
    ''' are typed as Object, so the reader must know which type each list holds.
    ''' </summary>
    Public Property List As Collection

    Public Sub New()
        List = New Collection
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConsEstabsInput

    Public Property NifInterveniente As String

    Public Property CodigoApa As String

End Class

''' <summary>
''' Ests is created empty in the constructor, so a fresh result has a list with Count 0 rather than
''' Nothing.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConsEstabsResult
    Inherits CWResult

    Public Property Nif As String

    Public Property Nome As String

    Public Property Ests As CWLst

    Public Sub New()
        Ests = New CWLst
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWEstabelecimentoGuia

    ''' <summary>
    ''' A Boolean, so an establishment whose flag was never set reads False.
    ''' </summary>
    Public Property AutorizaEmissao As Boolean

    Public Property CodigoApa As String

    Public Property CodPostalSede As String

    Public Property LocalidadeSede As String

    Public Property MoradaSede As String

    Public Property Nif As String

    Public Property Nome As String

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConsultaDadosTransportadorInput

    Public Property Nif As String

End Class

''' <summary>
''' Adds only Nif and Nome to the CWResult fields; unlike the other consultation results, it has no
''' list.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConsultaDadosTransportadorResult
    Inherits CWResult

    Public Property Nif As String

    Public Property Nome As String

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConsultaLocaisRecolhaInput

    Public Property Nif As String

    Public Property CodigoAPA As String

    Public Property CodigoInterno As String

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConsultaLocaisRecolhaResult
    Inherits CWResult

    Public Property Nif As String

    Public Property Nome As String

    Public Property LocaisRecolha As CWLst

    ''' <summary>
    ''' LocaisRecolha starts as an empty CWLst, the same way Ests does in CWConsEstabsResult.
    ''' </summary>
    Public Sub New()
        LocaisRecolha = New CWLst
    End Sub

End Class

''' <summary>
''' Richer than CWLocalRecolhaRetoma, which holds only CodigoInterno and Descricao. Latitude and
''' Longitude are strings, so coordinates arrive as text, not numbers.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWLocalRecolhaRetomaGuia

    Public Property CodigoAPA As String

    Public Property CodigoFluxo As String

    Public Property CodigoInterno As String

    Public Property CodigoPostal As String

    Public Property CodigoTipoPonto As String

    Public Property Descricao As String

    Public Property Latitude As String

    Public Property Localidade As String

    Public Property Longitude As String

    Public Property Morada As String

    Public Property Nif As String

End Class

''' <summary>
''' Here PendentesAutorizacao is a Boolean, so it can express only two of the three filters that
''' CWConsultaGuiasInputEx encodes as integers.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConsultaGuiasInput

    Public Property CodApaEstabelecimento As String

    Public Property CodigoEstado As String

    Public Property CodInternoLocalRecolhaRetoma As String

    Public Property DataEstado As String

    Public Property Interveniente As String

    Public Property NifInterveniente As String

    ''' <summary>
    ''' The page size is an Integer but the page to fetch, PaginaPesquisar, is a String. An unset
    ''' NumeroElementos reads 0.
    ''' </summary>
    Public Property NumeroElementos As Integer

    Public Property PaginaPesquisar As String

    Public Property PendentesAutorizacao As Boolean

End Class

''' <summary>
''' PendentesAutorizacao: -2 all guides, -1 pending authorization, 0 not pending.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConsultaGuiasInputEx

    Public Property CodApaEstabelecimento As String

    Public Property CodigoEstado As String

    Public Property CodInternoLocalRecolhaRetoma As String

    Public Property DataEstado As String

    Public Property Interveniente As String

    Public Property NifInterveniente As String

    Public Property NumeroElementos As Integer

    Public Property PaginaPesquisar As String

    ''' <summary>
    ''' An unset Integer reads 0, which under the codes above selects guides that are not pending,
    ''' not all guides. To ask for every guide, the client must set -2 explicitly.
    ''' </summary>
    Public Property PendentesAutorizacao As Integer

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConsultaGuiasOutput
    Inherits CWResult

    ''' <summary>
    ''' NumeroPagina, NumeroTotal and NumeroTotalPaginas all read 0 on a fresh output, the same
    ''' values an empty search would give.
    ''' </summary>
    Public Property NumeroPagina As Integer

    Public Property NumeroTotal As Integer

    Public Property NumeroTotalPaginas As Integer

    Public Property Guias As CWLst

    Public Sub New()
        Guias = New CWLst
    End Sub

End Class

''' <summary>
''' CWGuia is the type of the Guia property on every output class here that has one; all ten of them
''' create an empty instance in their constructor.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWGuia

    Public Property NumeroGuia As String

    Public Property CodigoGuia As String

    Public Property Url As String

    Public Property Remetente As CWRemetente

    Public Property Destinatario As CWDestinatarioGuia

    ''' <summary>
    ''' A CWLst, unlike the single CWTransportadorInput on the input side, so a returned guide can
    ''' hold several carriers.
    ''' </summary>
    Public Property Transportadores As CWLst

    Public Property ResiduoTransportado As CWResiduo

    Public Property ResiduoTransportadoCorrigido As CWResiduoCorrigido

    Public Property TransporteMateriasPerigosas As CWTransporteMateriasPerigosas

    Public Property TipoProdutor As String

    Public Property CodigoEstado As String

    Public Property DescricaoEstado As String

    ''' <summary>
    ''' DataEstado and DataFimTransporte are strings here, while CWTransportador returns its dates
    ''' as Date values.
    ''' </summary>
    Public Property DataEstado As String

    Public Property ComentarioDestinatario As String

    Public Property ComentarioRemetente As String

    Public Property ComentarioEstado As String

    ''' <summary>
    ''' A Boolean on the guide, while CWConsultaGuiasInputEx filters on an Integer
    ''' PendentesAutorizacao with three codes.
    ''' </summary>
    Public Property PendenteAutorizacao As Boolean

    Public Property DataFimTransporte As String

    Public Property NifIntervinienteCriacao As String

    Public Property PdfOk As Boolean

    ''' <summary>
    ''' Builds every nested object, two levels deep through CWRemetente's constructor. On a fresh
    ''' guide, a chain such as Remetente.Estabelecimento.CodigoAPA or
    ''' Destinatario.LocalRecolhaRetoma.Descricao reads Nothing at the end rather than throwing.
    ''' </summary>
    Public Sub New()
        Remetente = New CWRemetente
        Destinatario = New CWDestinatarioGuia
        Transportadores = New CWLst
        ResiduoTransportado = New CWResiduo
        ResiduoTransportadoCorrigido = New CWResiduoCorrigido
        TransporteMateriasPerigosas = New CWTransporteMateriasPerigosas
    End Sub

End Class

''' <summary>
''' Pair of guide number and verification code. Nine request classes below create one in their
''' constructor, so IdGuia is never Nothing on a fresh request.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWIdentificadorGuia

    Public Property NumeroGuia As String

    Public Property CodigoVerificacao As String

End Class

''' <summary>
''' Correction payload of CWCorrigirGuiaInput. It repeats the codes, quantity and NumPgl of
''' CWResiduoInput but not Designacao or Matricula, even though CWResiduoCorrigido returns a
''' MatriculaCorrigida.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWDadosCorrigidos

    Public Property CodigoResiduoLer As String

    Public Property CodigoOperacao As String

    ''' <summary>
    ''' A Double, so an unset corrected quantity reads 0 and cannot be told apart from a correction
    ''' to zero.
    ''' </summary>
    Public Property Quantidade As Double

    Public Property CodigoGrupo As String

    Public Property NumPgl As String

    Public Property ComentarioDestinatario As String

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWTransportadorInput

    Public Property Nif As String

    Public Property Matricula As String

    Public Property DataHoraInicioTransporte As String

    ''' <summary>
    ''' An Integer, so an order number that was never set reads 0.
    ''' </summary>
    Public Property NumeroOrdem As Integer

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWResiduoInput

    Public Property Designacao As String

    Public Property CodigoResiduoLer As String

    Public Property CodigoOperacao As String

    Public Property Quantidade As Double

    Public Property CodigoGrupo As String

    Public Property NumPgl As String

    Public Property Matricula As String

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWTransporteMateriasPerigosasInput

    Public Property NumeroOnu As String

    Public Property GrupoEmbalagem As String

    Public Property ObservacoesUm As String

    Public Property ObservacoesDois As String

    Public Property Volumes As String

End Class

''' <summary>
''' Carries the corrected data and a transport end time. CWAceitarGuiaInput has the same end-time
''' string but no DadosCorrigidos.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWCorrigirGuiaInput

    Public Property NifInterveniente As String

    Public Property IdGuia As CWIdentificadorGuia

    Public Property DadosCorrigidos As CWDadosCorrigidos

    Public Property DataHoraFimTransporte As String

    Public Sub New()
        IdGuia = New CWIdentificadorGuia
        DadosCorrigidos = New CWDadosCorrigidos
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWCorrigirGuiaOutput
    Inherits CWResult

    Public Property Guia As CWGuia

    Public Sub New()
        Guia = New CWGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWAceitarGuiaInput

    Public Property NifInterveniente As String

    Public Property IdGuia As CWIdentificadorGuia

    Public Property DataHoraFimTransporte As String

    Public Sub New()
        IdGuia = New CWIdentificadorGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWAceitarGuiaOutput
    Inherits CWResult

    Public Property Guia As CWGuia

    Public Sub New()
        Guia = New CWGuia
    End Sub

End Class

''' <summary>
''' Observacoes is free text with no length or format rule in this type.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWAnularGuiaInput

    Public Property NifInterveniente As String

    Public Property IdGuia As CWIdentificadorGuia

    Public Property Observacoes As String

    Public Sub New()
        IdGuia = New CWIdentificadorGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWAnularGuiaOutput
    Inherits CWResult

    Public Property Guia As CWGuia

    Public Sub New()
        Guia = New CWGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWAutorizarGuiaInput

    Public Property NifInterveniente As String

    Public Property IdGuia As CWIdentificadorGuia

    Public Sub New()
        IdGuia = New CWIdentificadorGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWAutorizarGuiaOutput
    Inherits CWResult

    Public Property Guia As CWGuia

    Public Sub New()
        Guia = New CWGuia
    End Sub

End Class

''' <summary>
''' The rejection comment goes in Comentariodestinatario, while CWNegarCorrecaoGuiaInput uses
''' ComentarioRemetente; CWGuia keeps the two comments in separate fields.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWRejeitarGuiaInput

    Public Property NifInterveniente As String

    Public Property IdGuia As CWIdentificadorGuia

    Public Property Comentariodestinatario As String

    Public Sub New()
        IdGuia = New CWIdentificadorGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWRejeitarGuiaOutput
    Inherits CWResult

    Public Property Guia As CWGuia

    Public Sub New()
        Guia = New CWGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConfirmarCorrecaoGuiaInput

    Public Property NifInterveniente As String

    Public Property IdGuia As CWIdentificadorGuia

    Public Sub New()
        IdGuia = New CWIdentificadorGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConfirmarCorrecaoGuiaOutput
    Inherits CWResult

    Public Property Guia As CWGuia

    Public Sub New()
        Guia = New CWGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWNegarCorrecaoGuiaInput

    Public Property NifInterveniente As String

    Public Property IdGuia As CWIdentificadorGuia

    Public Property ComentarioRemetente As String

    Public Sub New()
        IdGuia = New CWIdentificadorGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWNegarCorrecaoGuiaOutput
    Inherits CWResult

    Public Property Guia As CWGuia

    Public Sub New()
        Guia = New CWGuia
    End Sub

End Class

''' <summary>
''' The only request here with an IdGuia but no NifInterveniente, so the guide is identified by its
''' number and verification code alone.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConsultaGuiaDetalheInput

    Public Property IdGuia As CWIdentificadorGuia

    Public Sub New()
        IdGuia = New CWIdentificadorGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWConsultaGuiaDetalheOutput
    Inherits CWResult

    Public Property Guia As CWGuia

    Public Sub New()
        Guia = New CWGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWAssociarGuiaInput

    Public Property NifInterveniente As String

    Public Property IdGuia As CWIdentificadorGuia

    ''' <summary>
    ''' The associated guide is given by number only, as a String with no verification code, unlike
    ''' the IdGuia of the guide being changed.
    ''' </summary>
    Public Property NumeroGuiaAssociada As String

    Public Sub New()
        IdGuia = New CWIdentificadorGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWAssociarGuiaOutput
    Inherits CWResult

    Public Property Guia As CWGuia

    Public Sub New()
        Guia = New CWGuia
    End Sub

End Class
