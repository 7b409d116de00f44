' Exposes a COM-creatable class whose public methods each pass their arguments unchanged to one
' CWEgar object made in the constructor and return its result as is. Every call goes through that
' single shared instance, and this class adds no checks or error handling of its own.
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
    ''' The interface and events GUIDs are bound through ComClass in the same way as ClassId, so
    ''' changing either breaks compiled clients just as changing ClassId does.
    ''' </summary>
    Public Const InterfaceId As String = "19fc1a89-a536-4694-861e-b70e5177a08a"
    Public Const EventsId As String = "9b54f670-7880-4fcc-b853-b71c6d4aac7e"

    ''' <summary>
    ''' Set once in the constructor and never replaced, so every method on one wrapper object works
    ''' on the same CWEgar instance.
    ''' </summary>
    Private mEg As CWEgar

    ''' <summary>
    ''' COM can create the class only through a public parameterless constructor, so the CWEgar must
    ''' be built here rather than passed in.
    ''' </summary>
    Public Sub New()
        mEg = New lanlaZa.CWEgar
    End Sub

    ''' <summary>
    ''' All ten parameters are strings passed on by position, so reordering them here or in CWEgar
    ''' would compile yet silently swap values.
    ''' </summary>
    Public Function Configuracao(t As String, u As String, p As String, BDServer As String, BDBaseDados As String, BDUser As String, BDPassword As String, Nif As String, folderspfds As String, seriepdfs As String) As CWResult
        Return mEg.Configuracao(t, u, p, BDServer, BDBaseDados, BDUser, BDPassword, Nif, folderspfds, seriepdfs)
    End Function

    Public Function Sincronizar() As CWResult
        Return mEg.Sincronizar()
    End Function

    Public Function ConsultaEstabelecimentos(p As CWConsEstabsInput) As CWConsEstabsResult
        Return mEg.ConsultaEstabelecimentos(p)
    End Function

    Public Function ConsultaDadosTransportador(p As CWConsultaDadosTransportadorInput) As CWConsultaDadosTransportadorResult
        Return mEg.ConsultaDadosTransportador(p)
    End Function

    Public Function ConsultaLocaisRecolha(p As CWConsultaLocaisRecolhaInput) As CWConsultaLocaisRecolhaResult
        Return mEg.ConsultaLocaisRecolha(p)
    End Function

    Public Function ConsultaGuias(p As CWConsultaGuiasInput) As CWConsultaGuiasOutput
        Return mEg.ConsultaGuias(p)
    End Function

    ''' <summary>
    ''' Takes the extended input type but returns the same output type as ConsultaGuias.
    ''' </summary>
    Public Function ConsultaGuiasSync(p As CWConsultaGuiasInputEx) As CWConsultaGuiasOutput
        Return mEg.ConsultaGuiasSync(p)
    End Function

    Public Function EmitirGuia(p As CWEmitirGuiaInput) As CWEmitirGuiaOutput
        Return mEg.EmitirGuia(p)
    End Function


    Public Function CorrigirGuia(p As CWCorrigirGuiaInput) As CWCorrigirGuiaOutput
        Return mEg.CorrigirGuia(p)
    End Function


    Public Function AceitarGuia(p As CWAceitarGuiaInput) As CWAceitarGuiaOutput
        Return mEg.AceitarGuia(p)
    End Function


    Public Function AnularGuia(p As CWAnularGuiaInput) As CWAnularGuiaOutput
        Return mEg.AnularGuia(p)
    End Function


    Public Function AutorizarGuia(p As CWAutorizarGuiaInput) As CWAutorizarGuiaOutput
        Return mEg.AutorizarGuia(p)
    End Function


    Public Function RejeitarGuia(p As CWRejeitarGuiaInput) As CWRejeitarGuiaOutput
        Return mEg.RejeitarGuia(p)
    End Function

    Public Function ConfirmarCorrecaoGuia(p As CWConfirmarCorrecaoGuiaInput) As CWConfirmarCorrecaoGuiaOutput
        Return mEg.ConfirmarCorrecaoGuia(p)
    End Function


    Public Function NegarCorrecaoGuia(p As CWNegarCorrecaoGuiaInput) As CWNegarCorrecaoGuiaOutput
        Return mEg.NegarCorrecaoGuia(p)
    End Function

    Public Function ConsultarDetalheGuia(p As CWConsultaGuiaDetalheInput) As CWConsultaGuiaDetalheOutput
        Return mEg.ConsultarDetalheGuia(p)
    End Function


    ''' <summary>
    ''' Like every other method here, a null argument is passed straight on to CWEgar.
    ''' </summary>
    Public Function AssociarGuia(p As CWAssociarGuiaInput) As CWAssociarGuiaOutput
        Return mEg.AssociarGuia(p)
    End Function

End Class
