''' <summary>
''' Extends Result with a Guia created up front, and its implicit constructor calls Result's
''' parameterless one, so it starts as success.
''' </summary>
Public Class NegarCorrecaoGuiaOutput
    Inherits Result
    Public Property Guia As New Guia
End Class
