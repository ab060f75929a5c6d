''' <summary>
''' Base reply: an error flag, a message and a numeric error code.
''' </summary>
Public Class RetornoBasico
    Public erro As Boolean
    Public mensagem As String
    Public codigoErro As Integer
End Class
