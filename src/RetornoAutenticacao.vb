''' <summary>
''' Adds user name, login and session token to the error fields.
''' </summary>
Public Class RetornoAutenticacao
    Inherits RetornoBasico

    Public nome As String
    Public login As String
    Public sessao As String
End Class
