Imports System.Runtime.InteropServices

''' <summary>
''' AutoDual builds a class interface from the member order, so adding, removing or reordering
''' members here or in any class below changes what compiled COM clients bind to.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWTransporteMateriasPerigosas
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

    Public Property MatriculaCorrigida As String

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWResiduo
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

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWEmitirGuiaOutput
    Inherits CWResult

    Public Property Guia As CWGuia

    Public Sub New()
        Guia = New CWGuia
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CWGuiaInput

#Region "Properties"

    Public Property Remetente As CWRemetenteInput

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

    Public Property CodigoApaEstabelecimento As String

    Public Property Morada As String

    Public Property CodigoPostal As String

    Public Property Localidade As String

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
