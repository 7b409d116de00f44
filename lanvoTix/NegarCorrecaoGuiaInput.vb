''' <summary>
''' Holds two plain strings plus an IdGuia that starts as a new IdentificadorGuia instead of
''' Nothing.
''' </summary>
Public Class NegarCorrecaoGuiaInput
    Public Property NifInterveniente As String
    Public Property IdGuia As New IdentificadorGuia
    Public Property ComentarioRemetente As String


End Class
