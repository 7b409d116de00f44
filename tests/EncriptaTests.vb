Imports Xunit

Public Class EncriptaTests

    <Fact>
    Public Sub DesencriptaGivesBackWhatEncriptaEncoded()
        Dim eg As New selriVo.Egar
        ' Encoding must change the text, and decoding must restore it exactly, symbols included.
        Dim encoded = eg.Encripta("Pass-Word_123")
        Assert.NotEqual("Pass-Word_123", encoded)
        Assert.Equal("Pass-Word_123", eg.Desencripta(encoded))
    End Sub

End Class
