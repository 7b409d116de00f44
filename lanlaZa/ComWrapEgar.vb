Imports System.Runtime.InteropServices

''' <summary>
''' ComClass gives the class ClassId as its GUID. Registered COM clients find this class by that
''' value, so changing it breaks clients until they are re-registered or rebuilt.
''' </summary>
<ComClass(ComWrapEgar.ClassId, ComWrapEgar.InterfaceId, ComWrapEgar.EventsId)>
Public Class ComWrapEgar

    ' ***** GUIDs for COM Support *****
    Public Const ClassId As String = "181dc941-5c53-4b87-9657-e3f1fc718ee1"
    ''' <summary>
    ''' Early-bound clients compile against this interface GUID. Keep it fixed unless the public
    ''' method list changes.
    ''' </summary>
    Public Const InterfaceId As String = "19fc1a89-a536-4694-861e-b70e5177a08a"
    Public Const EventsId As String = "9b54f670-7880-4fcc-b853-b71c6d4aac7e"

    ''' <summary>
    ''' Each COM instance owns its own CWEgar, so calls on one wrapper object share it. A second
    ''' wrapper object gets a separate instance.
    ''' </summary>
    Private mEg As CWEgar

    ''' <summary>
    ''' COM activation needs a public parameterless constructor, so setup that takes arguments goes
    ''' through Configuracao instead.
    ''' </summary>
    Public Sub New()
        mEg = New lanlaZa.CWEgar
    End Sub

    Public Function Configuracao(t As String, u As String, p As String, BDServer As String, BDBaseDados As String, BDUser As String, BDPassword As String, Nif As String, folderspfds As String, seriepdfs As String) As CWResult
        Dim r = New CWResult

        r = mEg.Configuracao(t, u, p, BDServer, BDBaseDados, BDUser, BDPassword, Nif, folderspfds, seriepdfs)
        Return r
    End Function

    Public Function Sincronizar() As CWResult
        Dim r = New CWResult

        r = mEg.Sincronizar()
        Return r
    End Function

    Public Function ConsultaEstabelecimentos(p As CWConsEstabsInput) As CWConsEstabsResult

        Dim r = mEg.ConsultaEstabelecimentos(p)

        ConsultaEstabelecimentos = r

    End Function

    Public Function ConsultaDadosTransportador(p As CWConsultaDadosTransportadorInput) As CWConsultaDadosTransportadorResult

        Dim r = mEg.ConsultaDadosTransportador(p)

        ConsultaDadosTransportador = r

    End Function

    Public Function ConsultaLocaisRecolha(p As CWConsultaLocaisRecolhaInput) As CWConsultaLocaisRecolhaResult

        Dim r = mEg.ConsultaLocaisRecolha(p)

        ConsultaLocaisRecolha = r

    End Function

    Public Function ConsultaGuias(p As CWConsultaGuiasInput) As CWConsultaGuiasOutput

        Dim r = mEg.ConsultaGuias(p)

        ConsultaGuias = r

    End Function

    ''' <summary>
    ''' This takes the extended input type but returns the same output type as ConsultaGuias.
    ''' </summary>
    Public Function ConsultaGuiasSync(p As CWConsultaGuiasInputEx) As CWConsultaGuiasOutput

        Dim r = mEg.ConsultaGuiasSync(p)

        ConsultaGuiasSync = r

    End Function

    Public Function EmitirGuia(p As CWEmitirGuiaInput) As CWEmitirGuiaOutput

        Dim r = mEg.EmitirGuia(p)

        EmitirGuia = r

    End Function


    Public Function CorrigirGuia(p As CWCorrigirGuiaInput) As CWCorrigirGuiaOutput

        Dim r = mEg.CorrigirGuia(p)

        Return r

    End Function


    Public Function AceitarGuia(p As CWAceitarGuiaInput) As CWAceitarGuiaOutput

        Dim r = mEg.AceitarGuia(p)

        Return r

    End Function


    Public Function AnularGuia(p As CWAnularGuiaInput) As CWAnularGuiaOutput

        Dim r = mEg.AnularGuia(p)

        Return r

    End Function


    Public Function AutorizarGuia(p As CWAutorizarGuiaInput) As CWAutorizarGuiaOutput

        Dim r = mEg.AutorizarGuia(p)

        Return r

    End Function


    Public Function RejeitarGuia(p As CWRejeitarGuiaInput) As CWRejeitarGuiaOutput

        Dim r = mEg.RejeitarGuia(p)

        Return r

    End Function

    Public Function ConfirmarCorrecaoGuia(p As CWConfirmarCorrecaoGuiaInput) As CWConfirmarCorrecaoGuiaOutput

        Dim r = mEg.ConfirmarCorrecaoGuia(p)

        Return r

    End Function


    Public Function NegarCorrecaoGuia(p As CWNegarCorrecaoGuiaInput) As CWNegarCorrecaoGuiaOutput

        Dim r = mEg.NegarCorrecaoGuia(p)

        Return r

    End Function

    Public Function ConsultarDetalheGuia(p As CWConsultaGuiaDetalheInput) As CWConsultaGuiaDetalheOutput

        Dim r = mEg.ConsultarDetalheGuia(p)

        Return r

    End Function


    Public Function AssociarGuia(p As CWAssociarGuiaInput) As CWAssociarGuiaOutput

        Dim r = mEg.AssociarGuia(p)

        Return r

    End Function

End Class
