''' <summary>
''' Reports an outcome as a type, a message and a numeric error code. The parameterless constructor
''' gives success with an empty message and code 0. The two-argument constructor also leaves ResErro
''' at 0, so among the constructors only the three-argument form sets a code.
''' </summary>
Public Class Result
    Public Enum EnumResultType
        success = 0
        [error] = 1
        warning = 2
    End Enum

    Public Property ResTipo As EnumResultType
    Public Property ResMensagem As String
    Public Property ResErro As Int64



    Public Sub New(ByVal Type As EnumResultType, ByVal Message As String)

        ResTipo = Type
        ResMensagem = Message
        ResErro = 0
    End Sub

    Public Sub New(ByVal Type As EnumResultType, ByVal Message As String, ByVal Erro As Int64)
        ResTipo = Type
        ResMensagem = Message
        ResErro = Erro
    End Sub

    Public Sub New()
        ResTipo = EnumResultType.success
        ResMensagem = String.Empty
        ResErro = 0
    End Sub

End Class
