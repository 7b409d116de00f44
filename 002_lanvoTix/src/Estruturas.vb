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
    Public Nif As String
    Public Nome As String
End Class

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

Public Class ConsultaGuiaDetalheInput
    ''' <summary>
    ''' Each input gets its own identifier, so setting it never changes another input's.
    ''' </summary>
    Public Property IdGuia As New IdentificadorGuia
End Class

Public Class ConsultaGuiaDetalheOutput
    Inherits Result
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

Public Class IdentificadorGuia
    Public Property NumeroGuia As String
    Public Property CodigoVerificacao As String
End Class

Public Class EmitirGuiaInput
    Public Property NifInterveniente As String
    Public Property Guia As New GuiaInput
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
    Public Property Destinatario As New DestinatarioGuia
    Public Property Transportadores As New List(Of Transportador)
    Public Property ResiduoTransportado As New Residuo
    Public Property ResiduoTransportadoCorrigido As New ResiduoCorrigido
    Public Property TransporteMateriasPerigosas As New TransporteMateriasPerigosas
    Public Property TipoProdutor As String
    Public Property CodigoEstado As String
    Public Property DescricaoEstado As String
    Public Property DataEstado As String
    Public Property ComentarioDestinatario As String
    Public Property ComentarioRemetente As String
    Public Property ComentarioEstado As String
    Public Property PendenteAutorizacao As Boolean
    Public Property DataFimTransporte As String
    Public Property NifIntervinienteCriacao As String
    Public Property PdfOk As Boolean
End Class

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
