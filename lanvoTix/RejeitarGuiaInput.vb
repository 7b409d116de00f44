''' <summary>
''' Holds two plain strings plus an IdGuia that starts as a new IdentificadorGuia instead of
''' Nothing.
''' </summary>
Public Class RejeitarGuiaInput
    Public Property NifInterveniente As String
    Public Property IdGuia As New IdentificadorGuia
    Public Property Comentariodestinatario As String


End Class
